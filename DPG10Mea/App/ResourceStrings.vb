' Creates a resource manager over this assembly's resources on first use and keeps it for later
' lookups. It also holds an optional culture that lookups can use in place of the thread's UI
' culture.
Namespace App

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module ResourceStrings

        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        'Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name comes from literal-table entry 317, and resources are looked
                    ' up in the assembly that contains this module.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(LiteralTable.GetText(317), GetType(ResourceStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        'Overrides the current thread's CurrentUICulture property for all
        'resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Returns Nothing until a culture has been assigned.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace
