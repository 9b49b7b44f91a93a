' Drives a measuring device through a sequence of text commands and copies its replies and the
' tables on RuntimeSettings.ApiRoot into Measurement lists. Each command step sends a
' resource-string command through SendCommand and reads a fixed-width reply with ReceiveSimple
' between BeginWait and EndWait. A step passes when the reply starts with an echo of the command,
' and a marker in the reply goes to ShowDeviceError. Every transport call branches on
' SystemHelpers.IsModeOn, using SerialLink in one mode and TransferHelper in the other.
' CheckSerialInfo sets the device model and, through SetResistanceLimits, the limits that
' MeasureResistance and TryMeasureResistance test against, so it must run before a resistance is
' measured. Option Compare Text makes the Select Case matches and other plain text comparisons
' here ignore case.
Option Compare Text

Namespace App.[Shared]
Partial Module MeasurementRunner
    ''' <summary>
    ''' Stored by LoadCurrentMeasurement and LoadThreePhaseMeasurement from their udValue argument
    ''' and read by AdjustUd when useDefault is False, so one of those load calls must come first.
    ''' Otherwise AdjustUd computes from 0.
    ''' </summary>
    Private udSetpoint As Integer

#Region " Constants/Private variables "
    ''' <summary>
    ''' Filled only by SetResistanceLimits. Until it runs all three are 0, so TryMeasureResistance
    ''' rejects any resistance above 0 and manual entry accepts only 0.
    ''' </summary>
    Private resistanceNominal, resistanceMin, resistanceMax As Single
    Friend StatusText As String
    Friend SamplesPerStep As Integer
    ''' <summary>
    ''' Added to the raw four-character reading in MeasureResistance before gain and scale apply. It
    ''' is not assigned in this module.
    ''' </summary>
    Friend ZeroOffset As Integer
    Private sequenceTimer As Stopwatch = Stopwatch.StartNew
    Private pointTable(10, 2) As Single
    Private pointTableAmp(10, 2) As Single
#End Region


    ''' <summary>
    ''' Resets the shared gauge to the range 0 to maximum and makes it visible. Like SetProgress and
    ''' CompleteProgress, it does nothing while AppGlobals.ProgressGauge is Nothing.
    ''' </summary>
    Private Sub ShowProgress(ByVal maximum As Integer)
        If Not AppGlobals.ProgressGauge Is Nothing Then
            AppGlobals.ProgressGauge.Minimum = 0
            AppGlobals.ProgressGauge.Maximum = maximum
            AppGlobals.ProgressGauge.Value = 0
            AppGlobals.ProgressGauge.Visible = True
        End If
    End Sub

    Private Sub SetProgress(ByVal value As Integer)
        If Not AppGlobals.ProgressGauge Is Nothing Then
            AppGlobals.ProgressGauge.Value = value
        End If
    End Sub

    ''' <summary>
    ''' Sets the gauge to its maximum before hiding it, so it reads full at the end.
    ''' </summary>
    Private Sub CompleteProgress()
        If Not AppGlobals.ProgressGauge Is Nothing Then
            AppGlobals.ProgressGauge.Value = AppGlobals.ProgressGauge.Maximum
            AppGlobals.ProgressGauge.Visible = False
        End If
    End Sub

#Region " Test sequence: Write error message on screen/LogProt "
    'LogProtokoll
    Private Sub LogMessage(ByVal message As String)
        ' Builds the log line from a translated resource label, a second resource string and the
        ' message. ShowDeviceError, ReportSequenceError and TryMeasureResistance all log through
        ' here.
        RuntimeSettings.SendToTarget(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(791)) & ResourceStrings.ReadResourceString(365) & message, False)
    End Sub

    'Display error message on screen
    Private Sub ShowError(ByVal text As String, Optional ByVal caption As String = "", Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly)
        ' Caption defaults to empty and style to OK only. ShowDeviceError and ReportSequenceError
        ' both pass Exclamation.
        SystemHelpers.ShowMessage(text, caption, style)
    End Sub

    'Display error message on screen and in messagebuffer
    Private Sub ShowDeviceError(ByVal errorText As String)
        Dim componentIndex As Integer
        Dim errorCode As String
        Dim messageTemplate As String
        Dim componentArgs(0) As String 'single content
        Dim messageText As String

        ' Only the first five characters are kept. The same cut text is used to match the eight
        ' known codes and is written to the log, so callers may pass a longer slice; they pass ten
        ' characters.
        errorText = Mid(errorText, 1, 5)
        errorCode = errorText
        ' Under Option Compare Text these Case tests ignore case. A code matching the Nth entry
        ' gives N from 1 to 8. Any other text gives 0, which is still formatted into the message
        ' rather than rejected.
        Select Case errorCode
            Case ResourceStrings.ReadResourceString(804)
                componentIndex = 1
            Case ResourceStrings.ReadResourceString(815)
                componentIndex = 2
            Case ResourceStrings.ReadResourceString(826)
                componentIndex = 3
            Case ResourceStrings.ReadResourceString(837)
                componentIndex = 4
            Case ResourceStrings.ReadResourceString(848)
                componentIndex = 5
            Case ResourceStrings.ReadResourceString(859)
                componentIndex = 6
            Case ResourceStrings.ReadResourceString(870)
                componentIndex = 7
            Case ResourceStrings.ReadResourceString(881)
                componentIndex = 8
            Case Else
                componentIndex = 0
        End Select
        messageTemplate = ResourceStrings.ReadResourceString(892)
        componentArgs(0) = CStr(componentIndex)
        ' The component number is the template's only argument. For the third code in the list,
        ' the message is filled with "3".
        messageText = RuntimeSettings.FormatText(messageTemplate, componentArgs)
        ShowError(messageText, RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1013)), MsgBoxStyle.Exclamation)
        ' The log gets the five-character code, not the formatted message shown on screen.
        LogMessage(errorText)
    End Sub

#End Region

#Region " Test sequence "

    ''' <summary>
    ''' Sends one of two injection commands and checks the 8-character echo. It returns True only
    ''' when the echo matches and the reply has no marker.
    ''' </summary>
    Private Function AdjustInjectionLow(ByVal useDefault As Boolean) As Boolean
        Dim logText As String = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1338))
        Dim command As String
        Dim response As String

        RuntimeSettings.SendToTarget(logText, False)
        ' BeginWait runs before the send. In serial mode it empties both port buffers and sets the
        ' timeout to 2000, so bytes left over from an earlier exchange are not read as this reply.
        BeginWait(ResourceStrings.ReadResourceString(1395), 2000)
        If useDefault = True Then
            command = ResourceStrings.ReadResourceString(1428)
        Else
            ' The non-default command puts sngMaxVolt, formatted by a resource pattern, between a
            ' prefix and a terminator resource. The echo check compares only 8 characters against
            ' the whole command, so the built command must be exactly 8 characters long to pass.
            command = ResourceStrings.ReadResourceString(1445) & Format(RuntimeSettings.ApiRoot.sngMaxVolt, ResourceStrings.ReadResourceString(1454)) & ResourceStrings.ReadResourceString(1461)
        End If

        SendCommand(command)
        ' The buffer is pre-sized to 8 spaces, the echo length checked below. ReceiveSimple takes
        ' it ByRef.
        response = Space(8)

        ReceiveSimple(response, "", False)
        EndWait(ResourceStrings.ReadResourceString(1395))
        ' A mismatched echo goes to ReportSequenceError. When the echo matches but the
        ' resource-1493 marker appears anywhere in the reply, the ten characters after the echo go
        ' to ShowDeviceError.
        If String.Compare(Mid(response, 1, 8), command, True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1464)))
            AdjustInjectionLow = False
        ElseIf response.Contains(ResourceStrings.ReadResourceString(1493)) Then
            'Handbedienung
            ShowDeviceError(Mid(response, 9, 10))
            AdjustInjectionLow = False
        Else
            AdjustInjectionLow = True
        End If
    End Function


    ''' <summary>
    ''' Sends the test-current command and checks its 9-character echo. The non-default value
    ''' depends on sngMaxCurr and the model prefix.
    ''' </summary>
    Private Function SetTestCurrentLow( _
    ByVal useDefault As Boolean _
    ) As Boolean
        Dim currentSetting As Long
        Dim command As String
        Dim response As String

        ' The wait label is shared with SetTestCurrentHigh. Timeout is 1000.
        BeginWait(ResourceStrings.ReadResourceString(1500), 1000)

        'initialisation
        If useDefault = True Then
            command = ResourceStrings.ReadResourceString(1527)
        Else
            ' The same model prefix check gives the 29 to 3000 resistance range in
            ' SetResistanceLimits.
            ' currentSetting is a Long, so no fraction reaches the command.
            currentSetting = CLng(IIf(String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(1306), True) = 0, RuntimeSettings.ApiRoot.sngMaxCurr * 10, RuntimeSettings.ApiRoot.sngMaxCurr))
            ' CLng rounds half to even. So sngMaxCurr 1.25 on the matching model gives 12.5 and
            ' sends 12, and sngMaxCurr 2.5 on another model sends 2. The reply check compares 9
            ' characters, so this command must be 9 characters long to pass.
            command = ResourceStrings.ReadResourceString(1546) & Format(currentSetting, ResourceStrings.ReadResourceString(1555)) & ResourceStrings.ReadResourceString(1461)
        End If
        SendCommand(command)
        response = Space(9)

        ReceiveSimple(response, "", False)
        EndWait(ResourceStrings.ReadResourceString(1500))
        If String.Compare(Mid(response, 1, 9), command, True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1564)))
            Return False
        End If
        ' Tested only after the echo passes. Each failure returns at once, so one call shows at
        ' most one error.
        If response.Contains(ResourceStrings.ReadResourceString(1493)) Then
            'Handbedienung
            ShowDeviceError(Mid(response, 10, 10))
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same steps, default command, wait label and error texts as SetTestCurrentLow. The only
    ''' difference is that the non-default value is multiplied by ProtocolConstants.ScaleFactor
    ''' before the model-dependent factor of 10.
    ''' </summary>
    Private Function SetTestCurrentHigh(ByVal useDefault As Boolean) As Boolean
        Dim currentSetting As Long
        Dim command As String
        Dim response As String

        BeginWait(ResourceStrings.ReadResourceString(1500), 1000)

        'initialisation
        If useDefault = True Then
            command = ResourceStrings.ReadResourceString(1527)
        Else
            ' CLng applies after both multiplications, so any fraction left by ScaleFactor is
            ' rounded half to even, the same as in SetTestCurrentLow.
            currentSetting = CLng(IIf(String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(1306), True) = 0, RuntimeSettings.ApiRoot.sngMaxCurr * ProtocolConstants.ScaleFactor * 10, RuntimeSettings.ApiRoot.sngMaxCurr * ProtocolConstants.ScaleFactor))
            command = ResourceStrings.ReadResourceString(1546) & Format(currentSetting, ResourceStrings.ReadResourceString(1555)) & ResourceStrings.ReadResourceString(1461)
        End If
        SendCommand(command)
        response = Space(9)

        ReceiveSimple(response, "", False)
        EndWait(ResourceStrings.ReadResourceString(1500))
        If String.Compare(Mid(response, 1, 9), command, True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1564)))
            Return False
        End If
        If response.Contains(ResourceStrings.ReadResourceString(1493)) Then
            'Handbedienung
            ShowDeviceError(Mid(response, 10, 10))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends the UD command and accepts the reply only on an 11-character echo with no marker.
    ''' </summary>
    Private Function AdjustUd( _
    ByVal useDefault As Boolean _
    ) As Boolean
        Dim response As String
        Dim command As String

        BeginWait(ResourceStrings.ReadResourceString(1587), 1000)

        If useDefault = True Then
            command = ResourceStrings.ReadResourceString(1612)
        Else
            ' Worked value: udSetpoint 1000 gives 1000 / 1.08507 - 4 ≈ 917.6 before the resource
            ' format pattern applies. udSetpoint 0 gives -4.
            command = ResourceStrings.ReadResourceString(1635) & Format(udSetpoint / 1.08507 - 4, ResourceStrings.ReadResourceString(1644)) & ResourceStrings.ReadResourceString(1461)
        End If
        SendCommand(command)
        ' 11 spaces, matching the echo length compared below. The error slice starts right after
        ' it, at position 12.
        response = Space(11)

        ReceiveSimple(response, "", False)
        EndWait(ResourceStrings.ReadResourceString(1587))
        If String.Compare(Mid(response, 1, 11), command, True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1657)))
            AdjustUd = False
        ElseIf response.Contains(ResourceStrings.ReadResourceString(1493)) Then
            'Handbedienung
            ShowDeviceError(Mid(response, 12, 10))
            AdjustUd = False
        Else
            AdjustUd = True
        End If
    End Function

    ''' <summary>
    ''' Chooses one of three commands from testFunction, sends it and checks a 5-character echo.
    ''' TryMeasureResistance calls it with the resource-471 function just before MeasureResistance
    ''' reads the result frame.
    ''' </summary>
    Private Function SetMeasurementType( _
    ByVal testFunction As String _
    ) As Boolean
        Dim response, logText As String

        logText = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1678))
        ' The progress line is logged for every function except resource 1725. String.Compare with
        ' True makes this test ignore case.
        If String.Compare(testFunction, ResourceStrings.ReadResourceString(1725), True) <> 0 Then
            RuntimeSettings.SendToTarget(logText, False)
        End If

        Dim command As String
        ' Option Compare Text makes these Case matches ignore case.
        Select Case testFunction
            Case ResourceStrings.ReadResourceString(1728)
                command = ResourceStrings.ReadResourceString(1733)
            Case ResourceStrings.ReadResourceString(471)
                command = ResourceStrings.ReadResourceString(1744)
            Case ResourceStrings.ReadResourceString(1725)
                command = ResourceStrings.ReadResourceString(1755)
        End Select

        ' The timeout here is RuntimeSettings.PollInterval instead of a fixed number.
        BeginWait(ResourceStrings.ReadResourceString(1766), RuntimeSettings.PollInterval)
        SendCommand(command)

        ' 5 spaces for the 5-character echo. The error slice starts at position 6.
        response = Space(5)
        ReceiveSimple(response, "", False)
        EndWait(ResourceStrings.ReadResourceString(1766))
        If String.Compare(Mid(response, 1, 5), command, True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1793)))
            SetMeasurementType = False
        ElseIf response.Contains(ResourceStrings.ReadResourceString(1493)) Then
            'Handbedienung
            ShowDeviceError(Mid(response, 6, 10))
            SetMeasurementType = False
        Else
            SetMeasurementType = True
        End If
    End Function
#End Region

#Region " Overload prowin "
    ''' <summary>
    ''' Returns RunMeasurement's result unchanged, passing counter and aborted on by reference.
    ''' </summary>
    Friend Function TryRunMeasurement( _
    ByRef counter As Integer, _
    ByVal quiet As Boolean, _
    ByRef aborted As Boolean _
    ) As Boolean
        Return RunMeasurement(counter, quiet, aborted)
    End Function
    ''' <summary>
    ''' Each step runs only if the previous one returned True, so the first failure stops all later
    ''' commands. Every step reports its own error, and resistance is written only on success.
    ''' </summary>
    Friend Function TryMeasureResistance(ByRef resistance As Single) As Boolean
        Dim result As Boolean = False

        'L4N, L4.5N, adjust high current source UD, create new test trace Udcs
        If InitializeSequence(True) AndAlso _
                AdjustInjectionLow(True) AndAlso _
                SetTestCurrentLow(True) AndAlso _
                AdjustUd(True) AndAlso _
                SetMeasurementType(ResourceStrings.ReadResourceString(471)) Then
            ' Reached only after all five setup steps succeed, and each of them uses its default
            ' command. The value is stored in ApiRoot.sngWid first, and LoadCurrentMeasurement and
            ' LoadThreePhaseMeasurement later copy it from there.
            RuntimeSettings.ApiRoot.sngWid = MeasureResistance()
            ' A resistance equal to resistanceMax is accepted. The codes 9998 and 9999 from
            ' MeasureResistance exceed every resistanceMax SetResistanceLimits sets (at most 3000), so
            ' they fail here. sngWid keeps the value even when it is rejected.
            If Not (RuntimeSettings.ApiRoot.sngWid > resistanceMax) Then
                result = True
                resistance = RuntimeSettings.ApiRoot.sngWid
            End If
        End If

        ' Any failure, whether in setup or in the range test, adds this one log line on top of the
        ' error the failing step already showed.
        If Not result Then
            LogMessage(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(1993)))
        End If
        Return result
    End Function
#End Region

#Region " New Protools "
    ''' <summary>
    ''' Returns the device's resistance, 9998 when the reply frame fails its checks, or 9999 when the
    ''' operator declines or cancels or no dialog may be shown. Callers can tell these codes from
    ''' real resistances only by range.
    ''' </summary>
    Private Function MeasureResistance() As Single
        ' MeasureResistance sends no command of its own. It reads the result frame that follows
        ' the command SetMeasurementType sent, after letting pending UI messages run and pausing
        ' briefly.
        Application.DoEvents()
        Threading.Thread.Sleep(10)
        Dim doneText As String
        Dim scale As Single
        Dim rangePrompt As String
        Dim confirmPrompt As String
        Dim confirmTitle, inputTitle As String
        Dim savedLine, response As String
        Dim result As Single

        doneText = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(2040))
        ' Both prompts are built before the read from the current limits, so they show the values
        ' SetResistanceLimits stored.
        confirmPrompt = RuntimeSettings.FormatText(ResourceStrings.ReadResourceString(2079), CStr(resistanceNominal))
        rangePrompt = RuntimeSettings.FormatText(ResourceStrings.ReadResourceString(2879), CStr(resistanceMin), CStr(resistanceMax))
        confirmTitle = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(3047))
        inputTitle = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(3096))

        ' In this mode the port's NewLine is saved here, set to the frame's end marker and restored
        ' after the reply. Otherwise only the delay is raised for the receive.
        If SystemHelpers.IsModeOn() Then
            savedLine = SerialLink.GetNewLine()
            SerialLink.SetNewLine(ResourceStrings.ReadResourceString(3175))
        Else
            RuntimeSettings.DefaultDelay = RuntimeSettings.MediumDelay
        End If
        ' The read uses RuntimeSettings.ResponseTimeout, and the label opened here is the same
        ' text ReportSequenceError gets when the frame fails.
        BeginWait(ResourceStrings.ReadResourceString(3180), RuntimeSettings.ResponseTimeout)
        response = Space(18)
        ReceiveQuiet(response, "", False)
        response = response & ResourceStrings.ReadResourceString(3175)
        EndWait(ResourceStrings.ReadResourceString(3180))
        ' DefaultDelay is reset to ShortDelay in both modes, although only the non-serial branch
        ' raised it.
        RuntimeSettings.DefaultDelay = RuntimeSettings.ShortDelay

        If SystemHelpers.IsModeOn() Then
            SerialLink.SetNewLine(savedLine)
        End If

        ' The frame is checked by position: a 2-character header at 1, a 3-character tag at 10 and
        ' the end marker at 17. Or, not OrElse, is used, so all three comparisons are evaluated.
        ' The four characters at 13 hold the reading, and positions 3 to 9 hold the scale digits.
        If String.Compare(Mid(response, 1, 2), ResourceStrings.ReadResourceString(3217), True) <> 0 Or _
                String.Compare(Mid(response, 10, 3), ResourceStrings.ReadResourceString(3222), True) <> 0 Or _
                String.Compare(Mid(response, 17, 2), ResourceStrings.ReadResourceString(3175), True) <> 0 Then
            ReportSequenceError(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(3180)))
            result = 9998S
        ElseIf String.Compare(Mid(response, 13, 4), ResourceStrings.ReadResourceString(3229), True) = 0 Then
            'Handbedienung
            If RuntimeSettings.IsInteractive = True Then
                ' Answering No gives 9999. Yes opens the entry loop, where the prompt shows
                ' resistanceMin and resistanceMax.
                If MsgBox(confirmPrompt, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, confirmTitle) = MsgBoxResult.No Then
                    result = 9999S
                Else
                    ' Repeats until the entry is numeric and within resistanceMin to resistanceMax, both
                    ' ends included. An empty entry ends with 9999; non-numeric text asks again.
                    Do
                        ' InputBox returns an empty string for both an empty entry and Cancel, so
                        ' both end the loop with 9999.
                        response = InputBox(rangePrompt, inputTitle, "", -1, -1)
                        If String.Compare(response, "", True) = 0 Then
                            result = 9999S
                            Exit Do
                        End If
                        If IsNumeric(response) Then
                            result = CSng(response)
                            ' With limits 2.9 to 30, an entry of 30 or 2.9 is accepted, while 31
                            ' or 2.8 asks again. Non-numeric text skips this test and loops.
                            If Not (result > resistanceMax Or result < resistanceMin) Then
                                Exit Do
                            End If
                        End If
                    Loop
                End If
            Else
                ' Without an interactive session no confirm or input dialog opens. Only this
                ' notice is shown.
                SystemHelpers.ShowMessage(RuntimeSettings.GetText(ResourceStrings.ReadResourceString(3238)), "", MsgBoxStyle.OkOnly)
                result = 9999S
            End If
        Else
            ' scale starts at 0 and stays 0 when the model prefix matches neither branch, which
            ' makes the result 0.
            If String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(1306), True) = 0 Then
                ' Characters 3 to 4 and 6 to 9 are joined, skipping position 5. For example, "12"
                ' and "3456" give 123456 / 10000 = 12.3456.
                scale = CSng(Mid(response, 3, 2) & Mid(response, 6, 4)) / 10000S
            ElseIf String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3818), True) = 0 Or String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3823), True) = 0 Then
                ' Character 3 and characters 5 to 9 are joined, skipping position 4. For example,
                ' "1" and "23456" give 123456 / 100000 = 1.23456.
                scale = CSng(Mid(response, 3, 1) & Mid(response, 5, 5)) / 100000F
            End If
            ' result = (reading + ZeroOffset) × sngGainU × scale / 4096. A reading of 2048 with
            ' ZeroOffset 0, gain 1 and scale 12.3456 gives 0.5 × 12.3456 = 6.1728.
            result = (CSng(Mid(response, 13, 4)) + ZeroOffset) * RuntimeSettings.ApiRoot.sngGainU * scale / 4096S
            ' The done text is sent only on this computed path, not for 9998 or 9999.
            RuntimeSettings.SendToTarget(doneText, False)
            'X1-X4 zurueckparken
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End If
        Return result

    End Function

#End Region

#Region " Protools Create a trace "
    ''' <summary>
    ''' Stores the maxima and udSetpoint, reads the rows with ReadIncrementRows, and then fills
    ''' measurement's incremental, secondary, psi and co lists from ApiRoot tables. Each block
    ''' limits one table to its first and last nonzero entries and adds one value pair per point in
    ''' that range. It returns False without adding anything when the read fails.
    ''' </summary>
    Friend Function LoadCurrentMeasurement( _
    ByVal maxCurrent As Single, _
    ByVal maxVoltage As Integer, _
    ByVal udValue As Integer, _
    ByRef measurement As DPG10Lib.Measurement, _
    ByVal readAll As Boolean _
    ) As Boolean

        Dim incValue, psiValue As Single
        Dim firstIndex, lastIndex As Integer
        Dim secValue As Single
        Dim success As Boolean
        RuntimeSettings.ApiRoot.ClearFuerMessung() 'clear

        'representation data
        RuntimeSettings.ApiRoot.sngMaxCurr = maxCurrent
        ' These maxima and udSetpoint are what AdjustInjectionLow, SetTestCurrentLow,
        ' SetTestCurrentHigh and AdjustUd read when called with useDefault False.
        RuntimeSettings.ApiRoot.sngMaxVolt = maxVoltage
        udSetpoint = udValue
        ' The row settings and readAll go only to ReadIncrementRows. The same IncrementRow and
        ' SecondaryRow values are used below as Math.Round decimal counts.
        success = ReadIncrementRows(measurement.IncrementRowL, measurement.IncrementRowLSUdt, measurement.IncrementRowPsi, measurement.IncrementRowCo, measurement.SecondaryRowL, measurement.SecondaryRowLSUdt, readAll)

        If success = False Then
            Return False
        Else

#Region " Iw: direct output without filtering "
            ' The first and last nonzero entries of sngCurrFiltTab bound the points copied. A
            ' table 0, 0, 5, 7, 0 gives the range 2 to 3. If every entry is 0, both bounds stay 0
            ' and only point 0 is processed.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next
            With measurement
                .Multiplier_L = RuntimeSettings.ApiRoot.lngIndMultiplikator
                ' Each point adds exactly one entry to each of the two lists, so they stay aligned
                ' by index. A zero scaled value adds 0 to both instead of skipping, which keeps
                ' inner zeros in place.
                For point As Integer = firstIndex To lastIndex
                    incValue = RuntimeSettings.ApiRoot.sngIndITab(point) * .Multiplier_L
                    If incValue <> 0S Then
                        ' Math.Round uses IncrementRowL as the number of decimals, with
                        ' half-to-even rounding. IncrementRowL 2 turns 1.2345 into 1.23. The count
                        ' has to be 0 to 15 or Math.Round throws.
                        .I_inc_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurrFiltTab(point), measurement.IncrementRowL)) 'true PMU value
                        .LI_inc_Values.Add(incValue) 'True fehlerwert
                    Else
                        .I_inc_Values.Add(0)
                        .LI_inc_Values.Add(0)
                    End If
                Next
            End With

            ' Same bounds search as above, but on sngCurrFiltTab_Amp. The secondary lists can
            ' therefore start and end at other points than the incremental ones.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurrFiltTab_Amp.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab_Amp(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurrFiltTab_Amp.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab_Amp(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next

            With measurement
                .Multiplier_L = RuntimeSettings.ApiRoot.lngIndMultiplikator
                For point As Integer = firstIndex To lastIndex
                    secValue = RuntimeSettings.ApiRoot.sngIndITab_Amp(point) * .Multiplier_L
                    If secValue <> 0S Then
                        ' The secondary current is also rounded to IncrementRowL, not to a
                        ' secondary row setting.
                        .I_sec_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurrFiltTab_Amp(point), measurement.IncrementRowL)) 'true PMU value
                        .LI_sec_Values.Add(secValue) 'True fehlerwert
                    Else
                        .I_sec_Values.Add(0)
                        .LI_sec_Values.Add(0)
                    End If
                Next
            End With

#End Region

#Region " Upc: direct output without filtering "
            ' Bounds come from sngUdtTab. Within them, the stored voltage is sngUdtTab ×
            ' Multiplier_LSUdt rounded to IncrementRowLSUdt, while the value that decides zero or
            ' not is sngIndUTab × Multiplier_L, which the earlier blocks set.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngUdtTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngUdtTab(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngUdtTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngUdtTab(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next
            With measurement
                .Multiplier_LSUdt = RuntimeSettings.ApiRoot.lngUdtMultiplikator
                For point As Integer = firstIndex To lastIndex
                    incValue = RuntimeSettings.ApiRoot.sngIndUTab(point) * .Multiplier_L
                    If incValue <> 0S Then
                        .SUdt_inc_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngUdtTab(point) * .Multiplier_LSUdt, measurement.IncrementRowLSUdt)) 'true PMU value
                        .LSUdt_inc_Values.Add(incValue) 'True fehlerwert
                    Else
                        .SUdt_inc_Values.Add(0)
                        .LSUdt_inc_Values.Add(0)
                    End If
                Next
            End With

            ' Same as the block above, using the _Amp voltage and inductance tables and filling
            ' the secondary voltage lists.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngUdtTab_Amp.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngUdtTab_Amp(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngUdtTab_Amp.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngUdtTab_Amp(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next
            With measurement
                .Multiplier_LSUdt = RuntimeSettings.ApiRoot.lngUdtMultiplikator
                For point As Integer = firstIndex To lastIndex
                    secValue = RuntimeSettings.ApiRoot.sngIndUTab_Amp(point) * .Multiplier_L
                    If secValue <> 0S Then
                        .SUdt_sec_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngUdtTab_Amp(point) * .Multiplier_LSUdt, measurement.IncrementRowLSUdt)) 'true PMU value
                        .LSUdt_sec_Values.Add(secValue) 'True fehlerwert
                    Else
                        .SUdt_sec_Values.Add(0)
                        .LSUdt_sec_Values.Add(0)
                    End If
                Next
            End With
#End Region

#Region " W: direct output without filtering "
            ' sngWid holds what TryMeasureResistance last stored, including a rejected value or
            ' the code 9998 or 9999.
            measurement.Resistance = RuntimeSettings.ApiRoot.sngWid
            RuntimeSettings.ApiRoot.GetInternalValue(6, measurement.UsedPulseDuration, measurement.I_inc_Values(measurement.I_inc_Values.Count))

#End Region

#Region " psi direct output without filtering "
            ' Repeats the bounds search on sngCurrFiltTab from the first block, so the psi lists
            ' cover the same points as I_inc_Values. The current is rounded to SecondaryRowL.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next
            With measurement
                .Multiplier_Psi = RuntimeSettings.ApiRoot.lngPsiMultiplikator
                For point As Integer = firstIndex To lastIndex
                    psiValue = RuntimeSettings.ApiRoot.sngPsiITab(point) * .Multiplier_Psi
                    If psiValue <> 0S Then
                        .I_Psi_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurrFiltTab(point), measurement.SecondaryRowL)) 'true PMU value
                        .PsiI_Values.Add(psiValue) 'True fehlerwert
                    Else
                        .I_Psi_Values.Add(0)
                        .PsiI_Values.Add(0)
                    End If
                Next
            End With
#End Region

#Region " Co: direct output without filtering "
            ' Same bounds again on sngCurrFiltTab. The co value decides zero or not, and the
            ' current is rounded to SecondaryRowLSUdt.
            firstIndex = 0
            lastIndex = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurrFiltTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurrFiltTab(index) <> 0S Then
                    lastIndex = index  'letzte != 0
                    Exit For
                End If
            Next

            With measurement
                .Multiplier_Co = RuntimeSettings.ApiRoot.lngCoMultiplikator
                For point As Integer = firstIndex To lastIndex
                    incValue = RuntimeSettings.ApiRoot.sngCoITab(point) * .Multiplier_Co
                    If incValue <> 0S Then
                        .I_Co_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurrFiltTab(point), measurement.SecondaryRowLSUdt)) 'true PMU value
                        .CoI_Values.Add(incValue) 'True fehlerwert
                    Else
                        .I_Co_Values.Add(0)
                        .CoI_Values.Add(0)
                    End If
                Next
            End With
#End Region

        End If ' of success 

        Return success
    End Function

    ''' <summary>
    ''' Follows the pattern of LoadCurrentMeasurement for the three-phase tables. After
    ''' ReadThreePhaseRows succeeds, the m block bounds sngCurr_mTab by its first and last nonzero
    ''' entries and fills the m lists, the a block does the same with sngCurr_aTab, and Resistance
    ''' is copied from sngWid.
    ''' </summary>
    Friend Function LoadThreePhaseMeasurement( _
        ByVal maxCurrent As Single, _
        ByVal maxVoltage As Integer, _
        ByVal udValue As Integer, _
        ByRef measurement As DPG10Lib.Measurement, _
        ByVal phaseCount As Integer, _
        ByVal phaseAngle As Single, _
        ByVal readAll As Boolean _
        ) As Boolean

        Dim lastIndexA, lastIndexM As Integer
        Dim upperIndex As Integer
        Dim success As Boolean
        Dim firstIndex, firstIndexA As Integer
        Dim phaseValue As Single
        RuntimeSettings.ApiRoot.ClearFuerMessung() 'clear
        'representation data
        RuntimeSettings.ApiRoot.sngMaxCurr = maxCurrent
        RuntimeSettings.ApiRoot.sngMaxVolt = maxVoltage
        udSetpoint = udValue
        ' phaseCount and phaseAngle go only to ReadThreePhaseRows and are not used again here.
        success = ReadThreePhaseRows(measurement.Row3Ph, measurement.Row3PhAngle, phaseCount, phaseAngle)

        If success = False Then
            Return False
        Else

#Region " I_m direct output without filtering "
            firstIndex = 0
            lastIndexM = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurr_mTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurr_mTab(index) <> 0S Then
                    firstIndex = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurr_mTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurr_mTab(index) <> 0S Then
                    lastIndexM = index  'letzte != 0
                    Exit For
                End If
            Next
#End Region
#Region " delta_I_a direct output without filtering "
            'I a
            firstIndexA = 0
            lastIndexA = 0
            For index As Integer = 0 To RuntimeSettings.ApiRoot.sngCurr_aTab.GetLength(0) - 1
                If RuntimeSettings.ApiRoot.sngCurr_aTab(index) <> 0S Then
                    firstIndexA = index  'erste != 0
                    Exit For
                End If
            Next
            For index As Integer = RuntimeSettings.ApiRoot.sngCurr_aTab.GetLength(0) - 1 To 0 Step -1
                If RuntimeSettings.ApiRoot.sngCurr_aTab(index) <> 0S Then
                    lastIndexA = index  'letzte != 0
                    Exit For
                End If
            Next

            ' upperIndex takes lastIndexM here and lastIndexA before the a block. firstIndex and
            ' firstIndexA are kept apart, so the two tables may start and end at different points.
            upperIndex = lastIndexM

            With measurement
                .Multiplier_L = RuntimeSettings.ApiRoot.lngIndMultiplikator
                ' One pair is added per point, and a zero scaled value adds 0 to both lists. The
                ' current is rounded to Row3Ph decimals, while the a block rounds to Row3PhAngle.
                For point As Integer = firstIndex To upperIndex
                    phaseValue = RuntimeSettings.ApiRoot.sngL3ph_mTab(point) * .Multiplier_L
                    If phaseValue <> 0S Then
                        .I3Ph_m_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurr_mTab(point), measurement.Row3Ph)) 'true PMU value
                        .LI3Ph_m_Values.Add(phaseValue) 'True fehlerwert
                    Else
                        .I3Ph_m_Values.Add(0)
                        .LI3Ph_m_Values.Add(0)
                    End If
                Next
            End With

            'I_a direct output without filtering 
            upperIndex = lastIndexA

            With measurement
                .Multiplier_L = RuntimeSettings.ApiRoot.lngIndMultiplikator
                For point As Integer = firstIndexA To upperIndex
                    phaseValue = RuntimeSettings.ApiRoot.sngL3ph_aTab(point) * .Multiplier_L
                    If phaseValue <> 0S Then
                        .I3Ph_a_Values.Add(Math.Round(RuntimeSettings.ApiRoot.sngCurr_aTab(point), measurement.Row3PhAngle)) 'true PMU value
                        .LI3Ph_a_Values.Add(phaseValue) 'True fehlerwert
                    Else
                        .I3Ph_a_Values.Add(0)
                        .LI3Ph_a_Values.Add(0)
                    End If
                Next
            End With

#End Region

#Region " W: direct output without filtering "
            ' As in LoadCurrentMeasurement, this copies the last value TryMeasureResistance stored
            ' in sngWid.
            measurement.Resistance = RuntimeSettings.ApiRoot.sngWid
            RuntimeSettings.ApiRoot.GetInternalValue(6, measurement.UsedPulseDuration, measurement.I3Ph_a_Values(measurement.I3Ph_a_Values.Count))

#End Region

        End If ' of success 

        Return success
    End Function

#End Region

#Region " Temperary procedures "
    ''' <summary>
    ''' Both LED routines pass 1 as the second argument and differ only in the value, 0 here and 1
    ''' in SwitchLed0On.
    ''' </summary>
    Private Sub SwitchLed0Off()
        BoardDriver.WritePins(TransferHelper.GetNativeHandle(), 1, 0)
    End Sub
    Private Sub SwitchLed0On()
        BoardDriver.WritePins(TransferHelper.GetNativeHandle(), 1, 1)
    End Sub
#End Region

    ''' <summary>
    ''' Checks the header in slice (1, 11) and takes the device model from slice (12, 3). The info
    ''' is accepted only when the model prefix is one of three known values, and resistance limits
    ''' are set only then.
    ''' </summary>
    Private Function CheckSerialInfo(ByVal serialInfo As String, Optional ByVal quiet As Boolean = False) As Boolean
        ' quiet is not read, so errors are always reported.
        Dim infoValid As Boolean = True

        If String.Compare(Mid(serialInfo, 1, 11), ResourceStrings.ReadResourceString(6332), True) <> 0 Then
            ReportSequenceError(ResourceStrings.ReadResourceString(6355))
            infoValid = False
        Else
            Dim previousModel As String
            previousModel = AppGlobals.DeviceModel
            ' The model is stored before it is checked, so the previous model is kept. On
            ' rejection it is restored, and callers see either the new accepted model or the
            ' unchanged old one.
            AppGlobals.SetDeviceModel(Mid(serialInfo, 12, 3))
            If String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3823), True) <> 0 And _
                        String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3818), True) <> 0 And _
                        String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(1306), True) <> 0 Then
                'Serial info corrupt
                AppGlobals.SetDeviceModel(previousModel)
                ReportSequenceError(ResourceStrings.ReadResourceString(6386))
                infoValid = False
            Else
                ' Limits are set only for an accepted model, so a rejected serial info keeps the
                ' limits from before.
                SetResistanceLimits()
            End If
        End If

        Return infoValid
    End Function

    ''' <summary>
    ''' The two small-range prefixes and the fallback all give 2.9 to 30 with nominal 3. The
    ''' resource-1306 prefix gives 29 to 3000 with nominal 30; the same prefix multiplies the
    ''' current by 10 in SetTestCurrentLow and SetTestCurrentHigh and selects the /10000 scale in
    ''' MeasureResistance.
    ''' </summary>
    Private Sub SetResistanceLimits()
        If String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3823), True) = 0 Then
            resistanceMin = 2.9F
            resistanceMax = 30S
            resistanceNominal = 3S
        ElseIf String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(3818), True) = 0 Then
            resistanceMin = 2.9F
            resistanceMax = 30S
            resistanceNominal = 3S
        ElseIf String.Compare(Left(AppGlobals.DeviceModel, 2), ResourceStrings.ReadResourceString(1306), True) = 0 Then
            resistanceMin = 29S
            resistanceMax = 3000S
            resistanceNominal = 30S
        Else 'Serial info corrupt
            resistanceMin = 2.9F
            resistanceMax = 30S
            resistanceNominal = 3S
        End If
    End Sub

    ''' <summary>
    ''' Shows one exclamation dialog and writes one log line per call, both built from fixed
    ''' resource texts.
    ''' </summary>
    Private Sub ReportSequenceError(ByVal detail As String)
        Dim logText As String = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(6417))
        Dim errorText As String

        errorText = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(6476))
        ShowError(errorText, RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7226)), MsgBoxStyle.Exclamation)
        LogMessage(logText)
    End Sub


#Region " Misc "
    ''' <summary>
    ''' Every BeginWait in this module is paired with an EndWait with the same text after the
    ''' receive. In non-serial mode the timeout is ignored and only a handle is acquired.
    ''' </summary>
    Private Sub BeginWait(ByVal waitText As String, ByVal timeout As Integer)
        If SystemHelpers.IsModeOn() Then
            BeginSerialWait(waitText, timeout)
        Else
            TransferHelper.AcquireHandle()
        End If
    End Sub

    Private Sub EndWait(ByVal waitText As String)
        If SystemHelpers.IsModeOn() Then
            EndSerialWait(waitText)
        Else
            TransferHelper.ReleaseHandle()
        End If
    End Sub

    ''' <summary>
    ''' Pending input and output are discarded and the stream flushed before the command is sent, so
    ''' the reply read afterwards holds only this exchange. A timeout of -1 keeps the current
    ''' setting.
    ''' </summary>
    Private Sub BeginSerialWait(ByVal waitText As String, ByVal timeout As Integer)
        SerialLink.BeginSerialWait(waitText)
        SerialLink.GetPort().DiscardInBuffer()
        SerialLink.GetPort().DiscardOutBuffer()
        SerialLink.GetPort().BaseStream.Flush()
        If timeout <> -1 Then
            SetTimeout(timeout)
        End If
    End Sub

    Private Sub EndSerialWait( _
    ByVal waitText As String)
        SerialLink.EndSerialWait(waitText)
    End Sub

    Private Sub SetTimeout(ByVal timeout As Integer)
        SerialLink.SetTimeout(timeout)
    End Sub

    ''' <summary>
    ''' In serial mode the reply is read byte by byte. MeasureResistance uses this receive, and the
    ''' command steps use ReceiveSimple.
    ''' </summary>
    Private Sub ReceiveQuiet(ByRef buffer As String, ByVal target As String, Optional ByVal silent As Boolean = False)
        If SystemHelpers.IsModeOn() Then
            SerialLink.ReceiveReplyBytewise(buffer, target, silent)
        Else
            TransferHelper.ReceiveQuiet(buffer, target, silent)
        End If
    End Sub

    Private Sub ReceiveSimple(ByRef buffer As String, ByVal target As String, Optional ByVal silent As Boolean = False)
        If SystemHelpers.IsModeOn() Then
            SerialLink.ReceiveReply(buffer, target, silent)
        Else
            TransferHelper.ReceiveSimple(buffer, target, silent)
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever count the chosen transport returns and forwards progress unchanged.
    ''' </summary>
    Private Function ReceiveTimedLoop(ByRef buffer As String, ByVal target As String, Optional ByVal progress As Object = Nothing) As Integer
        If SystemHelpers.IsModeOn() Then
            Return SerialLink.ReceiveReplyWithProgress(buffer, target, progress)
        Else
            Return TransferHelper.ReceiveTimedLoop(buffer, target, progress)
        End If
    End Function

    ''' <summary>
    ''' Form.ActiveForm is passed as the owner window. It is Nothing when no form of the application
    ''' is active.
    ''' </summary>
    Private Sub SendCommand(ByVal command As String)
        If SystemHelpers.IsModeOn() Then
            SerialLink.SendText(command, Form.ActiveForm)
        Else
            TransferHelper.SendText(command, Form.ActiveForm)
        End If
    End Sub

    ''' <summary>
    ''' Routed the same way as SendCommand, for single values.
    ''' </summary>
    Private Sub SendByte(ByVal value As Integer)
        If SystemHelpers.IsModeOn() Then
            SerialLink.SendByte(value, Form.ActiveForm)
        Else
            TransferHelper.SendByte(value, Form.ActiveForm)
        End If
    End Sub
#End Region

End Module
End Namespace
