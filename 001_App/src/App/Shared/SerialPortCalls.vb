Imports System.IO.Ports

Namespace App.Shared
''' <summary>
''' The port calls SerialLink makes, each one member of the SerialPort it is handed.
''' </summary>
Friend Module SerialPortCalls

    Friend Sub LibSerialPortOpen(ByVal port As SerialPort, ByVal open As Boolean)
        If open Then port.Open()
    End Sub

    Friend Sub PowerDN(ByVal port As SerialPort, ByVal enable As Boolean)
        port.DtrEnable = enable
    End Sub

    Friend Sub LibSerialPortBaudRateSet(ByVal port As SerialPort, ByVal baudRate As Integer)
        port.BaudRate = baudRate
    End Sub

    Friend Sub PortTimeOutSet(ByVal port As SerialPort, ByVal timeout As Integer)
        port.ReadTimeout = timeout
    End Sub

    Friend Sub PortEchoTimeChange(ByVal port As SerialPort, ByVal timeout As Integer)
        port.WriteTimeout = timeout
    End Sub

    Friend Function GetCrcCheckBit(ByVal port As SerialPort) As Integer
        Return port.Parity
    End Function

    Friend Sub PortNumChange(ByVal port As SerialPort, ByVal line As String)
        port.NewLine = line
    End Sub

    Friend Function PortReadLine(ByVal port As SerialPort) As String
        Return port.NewLine
    End Function

    Friend Function PortNum(ByVal port As SerialPort) As String
        Return port.PortName
    End Function

    Friend Sub PortName_BeforeOpenCom(ByVal port As SerialPort)
        port.Close()
    End Sub

    Friend Sub PortOpenProcess(ByVal port As SerialPort)
        port.Open()
    End Sub

    Friend Function GetInputSize(ByVal port As SerialPort) As Integer
        Return port.BytesToRead
    End Function

    Friend Sub LibSendCommand(ByVal port As SerialPort, ByVal text As String)
        port.Write(text)
    End Sub

    Friend Sub PurgeInPutput()
        SerialLink.GetPort().DiscardInBuffer()
    End Sub

    Friend Function PortReadToBuffFromCount(ByVal port As SerialPort, ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Return port.Read(buffer, offset, count)
    End Function

    Friend Function PortReadByte(ByVal port As SerialPort) As Integer
        Return port.ReadByte()
    End Function

End Module
End Namespace
