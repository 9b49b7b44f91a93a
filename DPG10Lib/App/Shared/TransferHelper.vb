Option Compare Text
Imports System.Windows.Forms


Namespace App.[Shared]
	Friend Module TransferHelper
		''' <summary>
		''' This handle is shared by all send and receive routines in this module.
		''' </summary>
		Private m_hSend As IntPtr

		Friend Function GetNativeHandle() As IntPtr
			Return m_hSend
		End Function

		''' <summary>
		''' Opens the USB connection into the shared handle that ReleaseHandle closes. True when the
		''' driver reports success.
		''' </summary>
		Friend Function AcquireHandle() As Boolean
			Return BoardDriver.FB_Open(m_hSend) = 0
		End Function

		''===================================================================================================================================================
		''		Name:		  ReleaseHandle()
		''
		''		Inputs:		  None
		''
		''		Returns:	  None
		'' 
		''		Comments:	  Closes the USB connection and clears the handle.
		''
		''===================================================================================================================================================
		Friend Sub ReleaseHandle()
			Static callCount As Integer = 0
			callCount += 1

			BoardDriver.FB_Close(m_hSend)
			' The handle is zeroed whatever FB_Close returns, so every later call here uses a zero
			' handle.
			m_hSend = New IntPtr(0)

		End Sub


		''=============================================================================================================
		''	Name:		[SendText()]
		''
		''	Inputs:		[message]:  the text to send
		''
		''	Returns:	[None]
		''
		''	Comments:	Sends a text message to the target over the USB port.
		''=============================================================================================================
		Friend Sub SendText(ByVal message As String, Optional ByVal frm As Form = Nothing)

			Dim NumberOfWords As Integer = Len(message)
			Dim pList(NumberOfWords - 1) As Byte

			' Copy String into Byte Array
			Dim i As Integer
			Dim errMsg As String
			For i = 0 To Len(message) - 1
				' Each character must fit in one byte (0 to 255), or CByte raises an
				' OverflowException.
				pList(i) = CByte(Asc(message.Chars(i)))
			Next i

			' Perform a Send Operation to USB Port

			Dim status As Integer
			Dim ulTxBytes As UInteger
			Dim pHandle As IntPtr
			status = BoardDriver.FB_USB_Send(m_hSend, pList, CUInt(Len(message)), ulTxBytes, pHandle)

			System.Threading.Thread.Sleep(10)

			' ensure data has been sent AND all bytes have been sent
			If status <> 0 Or ulTxBytes <> Len(message) Then
				errMsg = My.Resources.USB_SEND_TIMEOUT1
				RuntimeSettings.SendToTarget(errMsg, False)
			End If

		End Sub

		''=============================================================================================================
		''	Name:		[ReceiveTimed()]
		''
		''	Inputs:		message
		''				source
		''
		''	Returns:	[number of bytes read]
		''
		''	Comments:	Looks for a response from the target over the USB port. Stores the message if valid.
		''=============================================================================================================
		Friend Function ReceiveTimed(ByRef message As String, ByVal source As String, Optional ByVal context As Object = Nothing) As Integer


			Dim swTimer As New Stopwatch


			Dim pResponse As Byte()
			Dim ulBytesRead As UInteger
			Dim iNumberOfFoundBytes As Integer
			Dim errMsg As String
			Dim status As Integer
			Dim pHandle As IntPtr
			Dim s As String
			Dim sJunk As UInteger
			Dim ulRxBytes As UInteger


			' The length of the incoming message is the number of bytes expected, so callers must
			' pass a string of the reply's length.
			s = "context: NumberOfWordsToRead(" & CStr(Len(message)) & " bytes)"


			' Perform a Receive Operation from USB Port

			swTimer.Reset()
			swTimer.Start()

			Do
				status = BoardDriver.FB_GetStatus(m_hSend, ulRxBytes, sJunk)
				' Only an exact byte count ends the wait successfully. More bytes than expected
				' keep it polling until the limit, and then USB_SEND_TIMEOUT3 is reported.
				If Not (status = 0 And ulRxBytes <> Len(message)) Then Exit Do
				System.Threading.Thread.Sleep(10)

				iNumberOfFoundBytes = iNumberOfFoundBytes + 1

			Loop Until ulRxBytes = Len(message) Or iNumberOfFoundBytes >= RuntimeSettings.DefaultDelay / 10

			swTimer.Stop()

			s = s & " msg iter#[" & CStr(iNumberOfFoundBytes) & "] took " & CStr(swTimer.ElapsedMilliseconds) & " ms to receive."


			If status <> 0 Or ulRxBytes <> Len(message) Then
				errMsg = My.Resources.USB_SEND_TIMEOUT3
				RuntimeSettings.SendToTarget(errMsg, False)
			Else

				' VB array bounds are upper limits, so this holds ulRxBytes + 1 bytes; only the
				' first ulRxBytes are requested and copied.
				pResponse = New Byte(CInt(ulRxBytes)) {}

				swTimer.Reset()
				swTimer.Start()

				status = BoardDriver.FB_USB_Recv(m_hSend, pResponse, ulRxBytes, ulBytesRead, pHandle)

				swTimer.Stop()
				s = s & " read took " & CStr(swTimer.ElapsedMilliseconds) & " ms to receive."


				If status <> 0 Or ulBytesRead <> ulRxBytes Then
					errMsg = My.Resources.USB_SEND_TIMEOUT4
					RuntimeSettings.SendToTarget(errMsg, False)
				Else

					' Copy Byte Array into String
					message = ""
					For iNumberOfFoundBytes = 0 To CInt(ulBytesRead - 1)
						' Chr maps each byte through the current ANSI code page.
						message &= Chr(pResponse(iNumberOfFoundBytes))
					Next iNumberOfFoundBytes

				End If

			End If

			swTimer.Stop()
			' This is 0 when the wait fails, because no read took place; message then keeps its
			' input value.
			Return CInt(ulBytesRead)
		End Function

		''=============================================================================================================
		''	Name:		[ReceiveTimedLoop()]
		''
		''	Inputs:		message
		''				source
		''
		''	Returns:	[number of bytes read]
		''
		''	Comments:	Looks for a response from the target over the USB port. Stores the message if valid.
		''=============================================================================================================
		Friend Function ReceiveTimedLoop(ByRef message As String, ByVal source As String,
		                                 Optional ByVal context As Object = Nothing) As Integer


			Dim pResponse As Byte()
			Dim ulBytesRead As UInteger
			Dim iNumberOfFoundBytes As Integer
			Dim errMsg As String
			Dim status As Integer
			Dim pHandle As IntPtr
			Dim s As String
			Dim sJunk As UInteger
			Dim swTimer As New Stopwatch
			Dim ulRxBytes As UInteger


			s = "context: NumberOfWordsToRead(" & CStr(Len(message)) & " bytes)"

			' Perform a Receive Operation from USB Port

			swTimer.Reset()
			swTimer.Start()

			Do
				status = BoardDriver.FB_GetStatus(m_hSend, ulRxBytes, sJunk)
				' Unlike ReceiveTimed, reaching or passing the expected count ends the wait, and
				' every pending byte is read, so message can come back longer than it went in.
				If Not (status = 0 And ulRxBytes < Len(message)) Then Exit Do

				System.Threading.Thread.Sleep(10)
				iNumberOfFoundBytes = iNumberOfFoundBytes + 1


			Loop Until ulRxBytes >= Len(message) Or iNumberOfFoundBytes >= RuntimeSettings.DefaultDelay / 10

			swTimer.Stop()

			s = s & " msg iter#[" & CStr(iNumberOfFoundBytes) & "] took " & CStr(swTimer.ElapsedMilliseconds) & " ms to receive."

			If status <> 0 Or ulRxBytes < Len(message) Then
				errMsg = My.Resources.USB_SEND_TIMEOUT3
				RuntimeSettings.SendToTarget(errMsg, False)
			Else

				pResponse = New Byte(CInt(ulRxBytes)) {}

				swTimer.Reset()
				swTimer.Start()

				status = BoardDriver.FB_USB_Recv(m_hSend, pResponse, ulRxBytes, ulBytesRead, pHandle)

				swTimer.Stop()

				s = s & " read took " & CStr(swTimer.ElapsedMilliseconds) & " ms to receive."

				If status <> 0 Or ulBytesRead <> ulRxBytes Then
					errMsg = My.Resources.USB_SEND_TIMEOUT4
					RuntimeSettings.SendToTarget(errMsg, False)
				Else

					' Copy Byte Array into String
					message = ""
					For iNumberOfFoundBytes = 0 To CInt(ulBytesRead - 1)
						message &= Chr(pResponse(iNumberOfFoundBytes))
					Next iNumberOfFoundBytes

				End If

			End If

			swTimer.Stop()

			Return CInt(ulBytesRead)
		End Function

		Friend Sub ReceiveSimple(ByRef message As String, ByVal source As String, Optional ByVal quiet As Boolean = False)

			' The byte count is discarded. Failures surface only through SendToTarget.
			ReceiveTimedLoop(message, source)
		End Sub
		Friend Sub ReceiveQuiet(ByRef message As String, ByVal source As String, Optional ByVal quiet As Boolean = False)

			ReceiveTimedLoop(message, source)
		End Sub

		''=============================================================================================================
		''	Name:		[SendByte()]
		''
		''	Inputs:		[value]:  the byte to send
		''
		''	Returns:	[None]
		''
		''	Comments:	Sends a single byte to the target as a one-character message.
		''=============================================================================================================
		Friend Sub SendByte(ByVal value As Byte, Optional ByVal frm As Form = Nothing)

			SendText(Chr(value), Form.ActiveForm)
		End Sub

	End Module
End Namespace
