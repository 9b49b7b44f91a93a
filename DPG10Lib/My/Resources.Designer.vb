Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  The messages of My/Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property USB_SEND_TIMEOUT1() As String
            Get
                Return ResourceManager.GetString("USB_SEND_TIMEOUT1")
            End Get
        End Property

        Friend ReadOnly Property USB_SEND_TIMEOUT3() As String
            Get
                Return ResourceManager.GetString("USB_SEND_TIMEOUT3")
            End Get
        End Property

        Friend ReadOnly Property USB_SEND_TIMEOUT4() As String
            Get
                Return ResourceManager.GetString("USB_SEND_TIMEOUT4")
            End Get
        End Property
    End Module
End Namespace
