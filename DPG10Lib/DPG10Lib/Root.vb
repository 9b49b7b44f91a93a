' Option Compare Text makes the string = and <> tests below, such as the empty device-model
' checks, ignore case. Root is the public entry point. The constructor stores the script target
' and dialog mode in RuntimeSettings and creates the DPG10Mea.Root held in ApiRoot. Init then
' loads pending items and checks the log once. RunMeasurement and RunMeasurement3Ph first ask
' MeasurementRunner whether a run is possible, then validate current, voltage and pulse duration,
' and load the measurement, returning 0 for success and 1 otherwise. GetInternalValue and
' SetInternalValue route numbered requests to shared state in AppGlobals and RuntimeSettings or to
' ApiRoot.
Option Compare Text

Imports App.Shared

Namespace DPG10Lib
''' <summary>
''' Messages go back to the caller through a late-bound call on RuntimeSettings.ScriptTarget, so the
''' constructor must have set that target before any check fails.
''' </summary>
Public Class Root

#Region "Vars"
    ''' <summary>
    ''' Set only at the end of Init, so a later Init call does nothing.
    ''' </summary>
    Private initialized As Boolean
#End Region

#Region "Init"
    ' Constructor
    Public Sub New(ByVal pMsgDest As Object, Optional ByVal pLanguage As String = "english", Optional ByVal pUseModalDialogs As Boolean = True)

        ' Vars holen, um spaeter als Parameter uebergeben zu koennen
        RuntimeSettings.ScriptTarget = pMsgDest
        ' ScriptTarget receives every ShowMessage call. The modal-dialog flag is stored here and
        ' also handed to the ApiRoot constructor on the next step.
        RuntimeSettings.IsInteractive = pUseModalDialogs

        ' Sub die sich um die Messung zu kuemmern hat, erstellen
        RuntimeSettings.ApiRoot = New DPG10Mea.Root(RuntimeSettings.ScriptTarget, pLanguage, pUseModalDialogs)

        ' An empty device model makes the first CheckCurrent call CheckLog before it checks limits.
        AppGlobals.DeviceModel = ""

    End Sub

    ''' <summary>
    ''' The method name is read from a resource string and invoked late-bound with one string
    ''' argument, so the target object must expose a public method of that name.
    ''' </summary>
    Private Sub ShowMessage(ByVal pMessage As String)
        ' Message senden.
        CallByName(RuntimeSettings.ScriptTarget, ResourceStrings.ReadResourceString(535), CallType.Method, pMessage)
    End Sub

    ' Initialisieren der DLL
    Public Sub Init()
        If initialized Then Exit Sub

        ' Fills RuntimeSettings.PendingItems in place before the log check runs.
        RuntimeSettings.FillCollection(RuntimeSettings.PendingItems, True)

        ' CheckLog runs only when the resource check succeeds, so an instance that fails the check
        ' is still marked initialized.
        If RuntimeSettings.CheckResources() Then MeasurementRunner.CheckLog(True)

        initialized = True
    End Sub
#End Region

#Region "Checks Parameter"
    ''' <summary>
    ''' Returns True only when a device model is known, the borders were obtained and the value lies
    ''' between them.
    ''' </summary>
    Private Function CheckCurrent(ByVal pMaxCurrent As Single, _
                                  ByVal pIsThreePhase As Boolean) As Boolean
        Dim lCatchBordersMaxCurrent As Single ' Buffervariable
        Dim lCatchBordersMinCurrent As Single ' Buffervariable
        Dim lMsg As String

        ' An unknown model gets one CheckLog(True) attempt. If the device model is still empty
        ' afterwards, the method shows a message and returns False.
        If AppGlobals.DeviceModel = "" Then MeasurementRunner.CheckLog(True)

        ' After the possible CheckLog call, an empty model ends the check with the message from
        ' resource 7310.
        If AppGlobals.DeviceModel <> "" Then
            ' The helper is asked for the upper and lower border. When it fails, the method
            ' returns False without showing a message itself.
            If Not RuntimeSettings.TryGetCurrentBorders(lCatchBordersMaxCurrent, lCatchBordersMinCurrent) Then Return False
        Else
            lMsg = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7310))
            If lMsg IsNot Nothing Then ShowMessage(lMsg)
            Return False
        End If

        ' The Single is turned into text and parsed again, and parsing failure skips the range
        ' test.
        CheckCurrent = SystemHelpers.TryParseSingle(CStr(pMaxCurrent), False)

        ' All three comparisons must hold: the value is within the inclusive borders, and the
        ' upper border itself must not exceed ProtocolConstants.DefaultLimit.
        If CheckCurrent Then
            ' Grenzen abpruefen
            CheckCurrent = lCatchBordersMinCurrent <= pMaxCurrent And pMaxCurrent <= lCatchBordersMaxCurrent And lCatchBordersMaxCurrent <= ProtocolConstants.DefaultLimit
        End If

        ' With borders 1 and 16, a current of 20 fails, and the message is formatted with "1" and
        ' "16" as its two arguments.
        If Not CheckCurrent Then
            ' Fehlermeldung ausgeben
            lMsg = RuntimeSettings.FormatText(ResourceStrings.ReadResourceString(7456), {CStr(lCatchBordersMinCurrent), CStr(lCatchBordersMaxCurrent)})
            If lMsg IsNot Nothing Then ShowMessage(lMsg)
        End If
    End Function

    Private Function CheckVoltage(ByVal pVoltage As Integer) As Boolean
        Dim lMsg As String

        ' The Integer is converted to text and parsed again before the range test.
        CheckVoltage = SystemHelpers.TryParseInt(CStr(pVoltage), True)

        ' The range is inclusive: 10 and 400 pass, while 9 and 401 fail and show the message from
        ' resource 7612.
        If CheckVoltage Then
            ' Grenzen abpruefen
            CheckVoltage = 10 <= pVoltage And pVoltage <= 400
        End If

        If Not CheckVoltage Then
            ' Fehlermeldung ausgeben
            lMsg = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7612))
            If lMsg IsNot Nothing Then ShowMessage(lMsg)
        End If

    End Function

    Private Function CheckPulseDuration(ByVal pPulseDuration As Integer) As Boolean
        Dim lMsg As String

        ' This uses the same round-trip parse as CheckVoltage.
        CheckPulseDuration = SystemHelpers.TryParseInt(CStr(pPulseDuration), True)

        ' The range is inclusive, from 3 to 70000: 3 passes and 2 fails.
        If CheckPulseDuration Then
            ' Grenzen abpruefen
            CheckPulseDuration = 3 <= pPulseDuration And pPulseDuration <= 70000
        End If

        If Not CheckPulseDuration Then
            ' Fehlermeldung ausgeben
            lMsg = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7768))
            If lMsg IsNot Nothing Then ShowMessage(lMsg)
        End If
    End Function

    ''' <summary>
    ''' Checks run in the order current, voltage, pulse duration and stop at the first failure, so
    ''' at most one error message appears per call. The current check may call CheckLog as a side
    ''' effect.
    ''' </summary>
    Private Function CheckParameters(ByVal pMaxCurrent As Single, _
                                     ByVal pVoltage As Integer, _
                                     ByVal pPulseDuration As Integer, _
                                     ByVal pIsThreePhase As Boolean) As Boolean
        ' Wenn Parameter falsch
        If Not CheckCurrent(pMaxCurrent, pIsThreePhase) Then Return False
        If Not CheckVoltage(pVoltage) Then Return False
        If Not CheckPulseDuration(pPulseDuration) Then Return False

        Return True
    End Function
#End Region

#Region "Measure"
    Public Function RunMeasurement(ByVal pMaxCurrent As Single, _
                                    ByVal pVoltage As Integer, _
                                    ByVal pPulseDuration As Integer, _
                                    ByRef pMeasurement As Measurement, _
                                    Optional ByVal pProgressbar As System.Windows.Forms.ProgressBar = Nothing) As Integer

        Dim lState As Integer
        Dim lStartThisSoft As Boolean

        ' AndAlso binds tighter than OrElse. The run is refused when TryRunMeasurement fails, or
        ' when the state is below 151 and not 147. For example, 147 and 151 go on, while 150 is
        ' refused.
        If Not MeasurementRunner.TryRunMeasurement(lState, False, lStartThisSoft) OrElse _
            lState < 151 AndAlso lState <> 147 Then
            ' The message box appears only when TryRunMeasurement reports lStartThisSoft.
            ' Otherwise the refusal is silent.
            If lStartThisSoft Then
                ' Fehlermeldung
                Dim msg As String
                msg = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7930))
                SystemHelpers.ShowMessage(msg, RuntimeSettings.GetText(ResourceStrings.ReadResourceString(8033)), MsgBoxStyle.OkOnly)
            End If
            Return 1
        End If

        ' Parameter pruefen
        If CheckParameters(pMaxCurrent, pVoltage, pPulseDuration, False) Then

            ' Without a progress bar, AppGlobals.IsBusy and ProgressGauge are not touched.
            If pProgressbar IsNot Nothing Then
                AppGlobals.IsBusy = True
                AppGlobals.ProgressGauge = pProgressbar
            End If

            ' Messung starten
            Return CInt(IIf(MeasurementRunner.LoadCurrentMeasurement(pMaxCurrent, pVoltage, pPulseDuration, pMeasurement, False), 0, 1))
        End If

        ' Wenn die Parameter falsch sind, die Messung abbrechen
        Return 1

    End Function

    ''' <summary>
    ''' This follows the same gate and parameter order as RunMeasurement. It passes True as the
    ''' three-phase flag and forwards the frequency correction and stack factor to the three-phase
    ''' loader.
    ''' </summary>
    Public Function RunMeasurement3Ph(ByVal pMaxCurrent As Single, _
                                    ByVal pVoltage As Integer, _
                                    ByVal pPulseDuration As Integer, _
                                    ByRef pMeasurement As Measurement, _
                                    ByVal pFrequencyKorrection As Integer, _
                                    ByVal pStackfactor As Single, _
                                    Optional ByVal pProgressbar As System.Windows.Forms.ProgressBar = Nothing) As Integer

        Dim lState As Integer
        Dim lStartThisSoft As Boolean

        ' The state gate matches RunMeasurement: the run is refused when TryRunMeasurement fails
        ' or the state is below 151 other than 147.
        If Not MeasurementRunner.TryRunMeasurement(lState, False, lStartThisSoft) OrElse _
            lState < 151 AndAlso lState <> 147 Then
            If lStartThisSoft Then
                ' Fehlermeldung
                Dim msg As String
                msg = RuntimeSettings.GetText(ResourceStrings.ReadResourceString(7930))
                SystemHelpers.ShowMessage(msg, RuntimeSettings.GetText(ResourceStrings.ReadResourceString(8033)), MsgBoxStyle.OkOnly)
            End If
            Return 1
        End If

        ' Parameter pruefen
        If CheckParameters(pMaxCurrent, pVoltage, pPulseDuration, True) Then

            If pProgressbar IsNot Nothing Then
                AppGlobals.IsBusy = True
                AppGlobals.ProgressGauge = pProgressbar
            End If

            ' Messung starten
            Return CInt(IIf(MeasurementRunner.LoadThreePhaseMeasurement(pMaxCurrent, pVoltage, pPulseDuration, pMeasurement, pFrequencyKorrection, pStackfactor, False), 0, 1))

        End If

        ' Wenn die Parameter falsch sind, die Messung abbrechen
        Return 1

    End Function
#End Region

#Region "InternalValues"
    ''' <summary>
    ''' Dispatches on pNr, with pValue used both for input and output. lResult starts False, so only
    ''' branches that set it report True, and a number without a case leaves pValue unchanged.
    ''' </summary>
    Public Function GetInternalValue(ByVal pNr As Integer, _
                                     ByRef pValue As Object, _
                                     Optional ByVal pParam1 As Object = Nothing, _
                                     Optional ByVal pParam2 As Object = Nothing, _
                                     Optional ByVal pParam3 As Object = Nothing) As Boolean
        Dim lResult As Boolean
        Dim lStartThisSoft As Boolean
        Dim lScaleRange As AppGlobals.ScaleRange
        Dim m As Measurement
        Dim lHasTemp As Boolean
        Dim lTemp As Single
        Dim lIntTemp As Integer
        Dim lBytein As Byte
        Dim lMask As Byte

        Select Case pNr

            Case 1
                lResult = True
                lResult = RuntimeSettings.ApiRoot.GetInternalValue(pNr, pValue, pParam1)

            ' CBool(Nothing) is False, so an omitted pParam2 skips CheckLog and leaves lResult
            ' False.
            Case 2
                ' pParam2 decides whether CheckLog runs. The device model is returned either way.
                lHasTemp = CBool(pParam2)
                If lHasTemp Then lResult = MeasurementRunner.CheckLog(CBool(pParam1))
                pValue = AppGlobals.DeviceModel

            Case 3
                ' pValue supplies the starting state as an Integer and receives the state written
                ' back by TryRunMeasurement.
                lIntTemp = CInt(pValue)
                lResult = MeasurementRunner.TryRunMeasurement(lIntTemp, CBool(pParam1), lStartThisSoft)
                pValue = lIntTemp

            Case 4
                lTemp = CSng(pValue)
                lResult = MeasurementRunner.TryMeasureResistance(lTemp)
                pValue = lTemp

            Case 5
                lResult = True
                m = CType(pParam1, Measurement)
                ' pValue must be an indexable object with at least six slots, and pParam1 must be
                ' a Measurement.
                pValue(0) = m.IncrementRowL
                pValue(1) = m.IncrementRowPsi
                pValue(2) = m.IncrementRowLSUdt
                pValue(3) = m.IncrementRowCo
                pValue(4) = m.SecondaryRowL
                pValue(5) = m.SecondaryRowLSUdt

            Case 6
                lResult = True
                RuntimeSettings.ApiRoot.GetInternalValue(pNr, pValue)

            Case 7
                lResult = True
                ' This picks plain lookup or formatting with one or two arguments. With pParam3
                ' set and pParam2 Nothing, CStr gives an empty string for the first argument.
                If pParam3 Is Nothing Then
                    If pParam2 Is Nothing Then
                        pValue = RuntimeSettings.GetText(CStr(pParam1))
                    Else
                        pValue = RuntimeSettings.FormatText(CStr(pParam1), {CStr(pParam2)})
                    End If
                Else
                    pValue = RuntimeSettings.FormatText(CStr(pParam1), {CStr(pParam2), CStr(pParam3)})
                End If

            Case 8
                lResult = True
                pValue = AppGlobals.HasSpecialPrefix()

            Case 9
                lResult = True
                ' Element 1 is the input, and element 0 receives the match.
                pValue(0) = AppGlobals.FindMatchingLine(pValue(1))

            Case 10
                lResult = True
                pValue = RuntimeSettings.CheckResources()

            Case 11
                lResult = True
                ' The caller's Collection is filled in place and returned through pValue.
                Dim lCollection As Collection = CType(pValue, Collection)
                RuntimeSettings.FillCollection(lCollection, True)
                pValue = lCollection

            Case 12
                lResult = True
                pValue(0) = AppGlobals.ModeSetting

                ' Element 1 keeps its previous content when there is no connection.
                If AppGlobals.Connection IsNot Nothing Then
                    pValue(1) = AppGlobals.Connection
                End If

            Case 13
                lResult = True
                ' The local range is passed to ApplyScaleRange, and its six fields are then copied
                ' into pValue(0) through pValue(5).
                AppGlobals.ApplyScaleRange(lScaleRange)
                pValue(0) = lScaleRange.Minimum
                pValue(1) = lScaleRange.LowLimit
                pValue(2) = lScaleRange.MidLimit
                pValue(3) = lScaleRange.HighLimit
                pValue(4) = lScaleRange.UpperLimit
                pValue(5) = lScaleRange.MaxLimit

            Case 14
                lResult = True
                m = CType(pParam1, Measurement)
                pValue(0) = m.Row3Ph
                pValue(1) = m.Row3PhAngle

            Case 15
                lResult = True
                ' The board is read only while the mode helper reports off. In every other mode
                ' the result is False with no hardware access.
                If SystemHelpers.IsModeOff() Then
                    TransferHelper.AcquireHandle()
                    BoardDriver.ReadPins(TransferHelper.GetNativeHandle(), lBytein)

                    ' Busy= Bit2 und 3 gesetzt
                    lMask = 12

                    ' Mask 12 keeps bits 2 and 3. The result is True only when exactly one of them
                    ' is set: a byte of 4 or 8 gives True, while 12 or 0 gives False.
                    If (lBytein And lMask) = 4 Or _
                        (lBytein And lMask) = 8 Then
                        pValue = True
                    Else
                        pValue = False
                    End If

                    ' The handle acquired before ReadPins is released here.
                    TransferHelper.ReleaseHandle()
                Else
                    pValue = False
                End If

            Case 16
                RuntimeSettings.ApiRoot.GetInternalValue(16, pValue)
        End Select

        Return lResult
    End Function

    ''' <summary>
    ''' Always returns True. Numbers other than 16 and 17 are ignored.
    ''' </summary>
    Public Function SetInternalValue(ByVal pNr As Integer, ByRef pValue As Object) As Boolean

        Select Case pNr
            Case 16
                RuntimeSettings.ApiRoot.SetInternalValue(16, pValue)
            Case 17
                ' Replacing the script target redirects every later ShowMessage call to the new
                ' object.
                RuntimeSettings.ScriptTarget = pValue
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Builds a short version string from the referenced assembly whose full name starts with
    ''' "DPG10Mea".
    ''' </summary>
    Public Function GetMeaVersion() As String

        Dim asm As Reflection.Assembly
        Dim Name As String
        Dim refAssemblies() As Reflection.AssemblyName
        Dim Counter As Integer
        Dim text() As String
        Dim temptext As String

        asm = Reflection.Assembly.GetExecutingAssembly()
        refAssemblies = asm.GetReferencedAssemblies()

        For Each assembl In refAssemblies

            Name = assembl.FullName

            ' Only the first matching reference is used, and "" is returned when none matches.
            If Name.StartsWith("DPG10Mea") Then

                Counter = Name.IndexOf("Version=")
                Counter = Counter + Len("Version=")

                ' Collects digits and dots after "Version=" and stops at the comma that follows
                ' the version in an assembly full name.
                Do While Char.IsDigit(Name.Chars(Counter)) Or Name.Chars(Counter) = "."

                    temptext = temptext + Name.Chars(Counter)
                    Counter = Counter + 1

                Loop

                text = temptext.Split("."c)

                Return text(0) + "_" + text(1) + "_" + text(3)
            End If
        Next
        Return ""
    End Function
#End Region

End Class
End Namespace
