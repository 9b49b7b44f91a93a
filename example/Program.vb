' The host's part: opens the board, shows the LED control on its handle, then creates
' DPG10Lib.Root and calls Init, printing what stops it.
Module Program

    Declare Function FB_Open Lib "fbusb.dll" (ByRef handle As IntPtr) As Integer
    Declare Function FB_Close Lib "fbusb.dll" (ByVal handle As IntPtr) As Integer

    ''' <summary>
    ''' The message target. DPG10Lib calls it late-bound by a method name from its string pool.
    ''' </summary>
    Public Class MessageTarget
        Public Sub ShowMessage(ByVal text As String)
            Console.WriteLine(text)
        End Sub
    End Class

    Sub Main()
        Dim handle As IntPtr
        If FB_Open(handle) <> 0 Then
            Console.WriteLine("The board could not be opened.")
            Return
        End If
        Dim accepted As Boolean = New DPG10Lib.Form1().RunForm(handle)
        FB_Close(handle)
        Console.WriteLine("LED control closed; accepted: " & accepted)

        Try
            Dim root As New DPG10Lib.Root(New MessageTarget())
            root.Init()
            Console.WriteLine("DPG10Lib initialised.")
        Catch ex As Exception
            Console.WriteLine("DPG10Lib.Root stopped: " & ex.GetBaseException().Message)
        End Try
    End Sub

End Module
