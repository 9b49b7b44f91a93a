' Helpers around the single serial port held in AppGlobals.Connection, which every routine fetches
' through GetPort, so settings made by one call persist for the others. ConfigurePort opens the
' port and sets DTR, speed, read timeout and line ending. SendText reopens the port before
' writing. Each Receive routine clears pending input, polls briefly for the expected byte count,
' then reads that count into the caller's string, reporting failures through
' RuntimeSettings.SendToTarget. EndSerialWait closes the port after an exchange.
Option Compare Text
Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Forms

Namespace App.[Shared]

Friend Module SerialLink

''' <summary>
''' Poll count for ReceiveReplyWithProgress at 10 ms per poll; the default 30 allows about 300 ms.
''' </summary>
Public MaxAttempts As Integer = 30


#Region "SerialPortMain"
''' <summary>
''' Read fresh on each call, so replacing AppGlobals.Connection takes effect at once.
''' </summary>
Friend Function GetPort() As SerialPort
    GetPort = AppGlobals.Connection
End Function

Friend Sub ConfigurePort()
  GetPort().Open()
  GetPort().DtrEnable = True
  GetPort().BaudRate = 115200
  ' Milliseconds that Read and ReadByte in the receive routines block before throwing
  ' TimeoutException.
  GetPort().ReadTimeout = 3000
  GetPort().NewLine = ResourceStrings.ReadResourceString(8146)
End Sub

Friend Sub SetNewLine(NewLine As String)
  GetPort().NewLine = NewLine
End Sub

Friend Function GetNewLine() As String
    GetNewLine = GetPort().NewLine
End Function

Friend Sub SetTimeout(intRseponTime As Integer)
    GetPort().ReadTimeout = intRseponTime
End Sub

''' <summary>
''' Sets WriteTimeout, not an echo setting.
''' </summary>
Friend Sub SetParameter(intEchoTime As Integer)
    GetPort().WriteTimeout = intEchoTime
End Sub

Friend Sub SendText(Newnum As String, Optional frm As Form = Nothing)
    ' Closing and reopening before each write starts the send on a freshly opened port; earlier
    ' settings stay on the SerialPort object.
    GetPort().Close()

    GetPort().Open()
    ' Both checks only show a message; the write still happens.
    If GetPort().Parity <> 0 Then SystemHelpers.ShowMessage(ResourceStrings.ReadResourceString(8228), "", MsgBoxStyle.OkOnly)
    If GetPort().BytesToRead <> 0 Then SystemHelpers.ShowMessage(ResourceStrings.ReadResourceString(8301), "", MsgBoxStyle.OkOnly)

    GetPort().Write(Newnum)

End Sub

''' <summary>
''' The incoming length of strRecive sets how many bytes to read; for example, "0000" reads 4 bytes
''' and the string is replaced by them.
''' </summary>
Friend Sub ReceiveReply(ByRef strRecive As String, strSendCommand As String, Optional ReplyIfFail As Boolean = False)
    Dim intStrSendLenth As Integer, i As Integer, PortName As String
    Dim iByteReadToNum() As Byte
    Dim strErrMsg As String = Nothing
    Dim blnResult As Boolean
    Dim iInputSize As Integer
    If strSendCommand <> "" Then RuntimeSettings.NoOperation(strSendCommand)

    ' Dropping stale input lets the count check below see only the reply.
    GetPort().DiscardInBuffer()


    intStrSendLenth = Len(strRecive)
    ' ReDim (n) makes indices 0 to n; reading at offset 1 fills 1 to n, matching the 1-based loop.
    ' With n = 4, bytes land in elements 1 to 4.
    ReDim iByteReadToNum(intStrSendLenth)
    strRecive = ""
    iInputSize = GetPort().BytesToRead
    ' Waits at most about 100 ms for exactly the expected count, then reads anyway, blocking up to
    ' ReadTimeout.
    For i = 1 To 10
      If iInputSize = intStrSendLenth Then Exit For
      Thread.Sleep(10)
      iInputSize = GetPort().BytesToRead
    Next i

    Try
        GetPort().Read(iByteReadToNum, 1, intStrSendLenth)
        For i = 1 To intStrSendLenth
            strRecive = strRecive & Chr(iByteReadToNum(i))
        Next i
    Catch ex As TimeoutException
        PortName = GetPort().PortName
        ' ReplyIfFail only silences timeouts; other exceptions are always reported.
        If ReplyIfFail = False Then
            RuntimeSettings.SendToTarget(PortName, False)
            strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex.Message
            blnResult = False
        End If
    Catch ex1 As Exception
        PortName = GetPort().PortName
        RuntimeSettings.SendToTarget(PortName, False)
        strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex1.Message
        blnResult = False
    End Try

    ' On success strErrMsg stays Nothing, and VB treats Nothing as equal to "", so nothing is
    ' sent.
    If strErrMsg <> "" Then
        RuntimeSettings.SendToTarget(ResourceStrings.ReadResourceString(521) & strErrMsg, False)
    End If

End Sub

''' <summary>
''' Same flow as ReceiveReply, with MaxAttempts polls and an optional progress callback; it returns
''' the requested length, not the count actually read.
''' </summary>
Friend Function ReceiveReplyWithProgress(ByRef strRecive As String, strSendCommand As String, Optional CmdIfFail As Object = Nothing) As Integer
    Dim PortName As String, intStrSendLenth As Integer, i As Integer
    Dim strErrMsg As String = Nothing
    Dim blnResult As Boolean
    Dim iInputSize As Integer

    If strSendCommand <> "" Then RuntimeSettings.NoOperation(strSendCommand)

    GetPort().DiscardInBuffer()

    intStrSendLenth = Len(strRecive)
    Dim iByteReadToNum(intStrSendLenth) As Byte
    strRecive = ""
    iInputSize = GetPort().BytesToRead
    Dim iCountWait As Integer = 0
    For i = 1 To MaxAttempts
        If iInputSize = intStrSendLenth Then Exit For
        Thread.Sleep(10)
        ' Totals the milliseconds slept; three polls give 30.
        iCountWait = iCountWait + 10
        iInputSize = GetPort().BytesToRead
    Next i


    ' Late-bound call of a method named by a resource string on CmdIfFail, carrying the command
    ' and the wait time. It runs whenever CmdIfFail is given, before the read and whatever its
    ' outcome.
    If Not CmdIfFail Is Nothing Then
        CallByName(CmdIfFail, ResourceStrings.ReadResourceString(8372), CallType.Method,
                   ResourceStrings.ReadResourceString(521) & strSendCommand & ResourceStrings.ReadResourceString(365) & iCountWait &
                   ResourceStrings.ReadResourceString(8393))
    End If

    Try
        GetPort().Read(iByteReadToNum, 1, intStrSendLenth)
        For i = 1 To intStrSendLenth
            strRecive = strRecive & Chr(iByteReadToNum(i))
        Next i
    Catch ex As TimeoutException
        PortName = GetPort().PortName
        RuntimeSettings.SendToTarget(PortName, False)
        strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex.Message
        blnResult = False
    Catch ex1 As Exception
        PortName = GetPort().PortName
        RuntimeSettings.SendToTarget(PortName, False)
        strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex1.Message
        blnResult = False
    End Try

    If strErrMsg <> "" Then
        RuntimeSettings.SendToTarget(ResourceStrings.ReadResourceString(521) & strErrMsg, False)
    End If
    Return intStrSendLenth

End Function

''' <summary>
''' Reads one byte at a time, each under ReadTimeout, so a timeout leaves the bytes already received
''' in strRecive.
''' </summary>
Friend Sub ReceiveReplyBytewise(ByRef strRecive As String, strSendCommand As String,
                           Optional ReplyIfFail As Boolean = False)

    Dim intStrSendLenth As Integer, i As Integer, PortName As String
    Dim bytRead As Byte
    Dim strErrMsg As String = Nothing
    Dim blnResult As Boolean
    Dim iInputSize As Integer

    If strSendCommand <> "" Then RuntimeSettings.NoOperation(strSendCommand)
    GetPort().DiscardInBuffer()

    intStrSendLenth = Len(strRecive)
    strRecive = ""
    iInputSize = GetPort().BytesToRead
    For i = 1 To 10
        If iInputSize = intStrSendLenth Then Exit For
        Thread.Sleep(10)
        iInputSize = GetPort().BytesToRead
    Next i

    PortName = ""
    Try
        For i = 1 To intStrSendLenth
            bytRead = CByte(GetPort().ReadByte())
            strRecive = strRecive & Chr(bytRead)
        Next i
    Catch ex As TimeoutException
        PortName = GetPort().PortName
        If ReplyIfFail = False Then
            RuntimeSettings.SendToTarget(PortName, False)
            strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex.Message
            blnResult = False
        End If
    Catch ex1 As Exception
        PortName = GetPort().PortName
        RuntimeSettings.SendToTarget(PortName, False)
        strErrMsg = strSendCommand & ResourceStrings.ReadResourceString(365) & ex1.Message
        blnResult = False
    End Try

    If strErrMsg <> "" Then
        RuntimeSettings.SendToTarget(ResourceStrings.ReadResourceString(521) & strErrMsg, False)
    End If

End Sub

''' <summary>
''' Writes one character straight to the open port, without the close and reopen that SendText does.
''' </summary>
Friend Sub SendByte(bytCommand As Byte, Optional frm As Form = Nothing)
    GetPort().Write(Chr(bytCommand))
End Sub

''' <summary>
''' Opens and configures the port for one exchange, as TransferHelper.AcquireHandle does for USB;
''' EndSerialWait closes it again.
''' </summary>
Friend Sub BeginSerialWait(ByVal waitText As String)
    RuntimeSettings.Initialize()
End Sub

''' <summary>
''' Closes the shared port; the next ConfigurePort or SendText opens it again.
''' </summary>
Friend Sub EndSerialWait(ByVal waitText As String)
    GetPort().Close()
End Sub

#End Region


End Module
End Namespace
