Namespace App.Shared
''' <summary>
''' The board's USB driver. ReadPins and WritePins reach the same entry points as
''' DPG10Lib.Funct's DLLReadFromBoard and DLLWriteToBoard.
''' </summary>
Friend Module BoardDriver

    ''' <summary>
    ''' The handle is written through ByRef. TransferHelper.AcquireHandle keeps it in its shared
    ''' field and treats a return of 0 as success.
    ''' </summary>
    Friend Declare Function FB_Open Lib "fbusb.dll" (ByRef handle As IntPtr) As Integer

    Friend Declare Function FB_Close Lib "fbusb.dll" (ByVal handle As IntPtr) As Integer

    ''' <summary>
    ''' TransferHelper.SendText reports a failure unless the return is 0 and bytesSent equals the
    ''' message length. The overlapped argument it passes is a zero IntPtr.
    ''' </summary>
    Friend Declare Function FB_USB_Send Lib "fbusb.dll" (ByVal handle As IntPtr, ByVal buffer() As Byte, ByVal count As UInteger, ByRef bytesSent As UInteger, ByVal overlapped As IntPtr) As Integer

    ''' <summary>
    ''' rxBytes is the number of bytes waiting. TransferHelper polls it every 10 ms and ignores
    ''' txBytes.
    ''' </summary>
    Friend Declare Function FB_GetStatus Lib "fbusb.dll" (ByVal handle As IntPtr, ByRef rxBytes As UInteger, ByRef txBytes As UInteger) As Integer

    Friend Declare Function FB_USB_Recv Lib "fbusb.dll" (ByVal handle As IntPtr, ByVal buffer() As Byte, ByVal count As UInteger, ByRef bytesRead As UInteger, ByVal overlapped As IntPtr) As Integer

    Friend Declare Function ReadPins Lib "fbusb.dll" Alias "FB_ReadPins" (ByVal handle As IntPtr, ByRef pins As Byte) As Integer

    Friend Declare Function WritePins Lib "fbusb.dll" Alias "FB_WritePins" (ByVal handle As IntPtr, ByVal mask As Integer, ByVal value As Integer) As Integer

End Module
End Namespace
