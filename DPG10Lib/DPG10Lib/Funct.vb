Namespace DPG10Lib
''' <summary>
''' The board calls of the LED control, through the same driver entry points as
''' App.Shared.BoardDriver.
''' </summary>
Friend Module Funct

    Friend Declare Function DLLReadFromBoard Lib "fbusb.dll" Alias "FB_ReadPins" (ByVal handle As IntPtr, ByRef pins As Byte) As Integer

    Friend Declare Function DLLWriteToBoard Lib "fbusb.dll" Alias "FB_WritePins" (ByVal handle As IntPtr, ByVal mask As Integer, ByVal value As Integer) As Integer

    ''' <summary>
    ''' Stands for the Windows call of the same name, in managed code.
    ''' </summary>
    Friend Sub Sleep(ByVal milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub

End Module
End Namespace
