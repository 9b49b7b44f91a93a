' Converts raw current and voltage samples from a measuring card into a smoothed current, running
' voltage integrals and their ratio, and for a two-strand run it averages both strands and applies
' polynomial stacking and frequency corrections. MesswerteAufbereiten handles one strand and
' leaves its results in shared class-level arrays and window indices. MesswerteAufbereiten3Ph
' calls it once per strand, copies each result into a WaveformData, and resets the shared state
' between the two calls before handing the average to SubBerechnungen3Ph. The public scaling
' fields (maximum current and voltage, shunts, gains, lngTimeFaktor, sngWid) must be set before
' any processing call. GetInternalValue and SetInternalValue expose a few of these helpers through
' numbered requests.
Option Compare Text
Option Explicit On
Option Strict On
Imports App

Namespace DPG10Mea
Public Partial Class Root

#Region " Deklarationen und Eigenschaften"

    ''' <summary>
    ''' Picks the shunt range in MesswerteAufbereiten and is captured in ProcessingLimits by
    ''' MesswerteAufbereiten3Ph.
    ''' </summary>
    Public sngMaxCurr As Single         'maximaler Strom der Messkarte
    ''' <summary>
    ''' Sets the thresholds that locate the voltage pulse: 40% for its start, 30% for its end and
    ''' 25% for the recheck four samples later.
    ''' </summary>
    Public sngMaxVolt As Single         'maximale Spannung der Messkarte
    ''' <summary>
    ''' Divisors of the shunt factor, so the one used by the selected range must be nonzero;
    ''' sngShunt1 serves the highest current range and sngShunt3 the lowest.
    ''' </summary>
    Public sngShunt1 As Single
    Public sngShunt2 As Single
    Public sngShunt3 As Single
    ''' <summary>
    ''' Gains multiply the raw counts before the division by 4096 in MesswerteAufbereiten.
    ''' </summary>
    Public sngGainI As Single
    Public sngGainU As Single
    ''' <summary>
    ''' Length of one sample step; the code multiplies it by 1e-9 to get seconds and also divides
    ''' 160 by it, so it must be nonzero.
    ''' </summary>
    Public lngTimeFaktor As Long

    ' Messdaten-Arrays

    Private lngStartPos As Integer
    ''' <summary>
    ''' First and last index of the moving-average window of the smoothed current in sngI_neu;
    ''' FindZeroCrossingTime and the 3-phase averaging depend on them after MesswerteAufbereiten
    ''' returns.
    ''' </summary>
    Private lngI0_neu As Integer
    Private lngI1_neu As Integer
    ''' <summary>
    ''' Window of the fixed 5-point voltage average, two samples inside the pulse limits at each
    ''' end.
    ''' </summary>
    Private lngUdt0_neu As Integer
    Private lngUdt1_neu As Integer
    ''' <summary>
    ''' Smoothed current for indices 0 to 4100; it is zero outside lngI0_neu..lngI1_neu after
    ''' MesswerteAufbereiten.
    ''' </summary>
    Private sngI_neu(4100) As Single
    ''' <summary>
    ''' Window for the central derivative, narrower than the current window by the derivative
    ''' half-step at each end.
    ''' </summary>
    Private lngDiv0_neu As Integer
    Private lngDiv1_neu As Integer
    ''' <summary>
    ''' The resistance: its product with the current is subtracted from the voltage before
    ''' integrating and differentiating.
    ''' </summary>
    Public sngWid As Single
    ''' <summary>
    ''' Holds (voltage minus sngWid times current) divided by dI/dt over the derivative window.
    ''' </summary>
    Private sngDiff_neu(4100) As Single
    ''' <summary>
    ''' Running integral of the voltage from lngStartPos onward; each element builds on the one
    ''' before, so the element before lngStartPos must be zero.
    ''' </summary>
    Private sngB_neu(4100) As Single
    ''' <summary>
    ''' Running integral of the voltage minus the resistive drop, built the same way as sngB_neu.
    ''' </summary>
    Private sngWi_neu(4100) As Single
    ''' <summary>
    ''' Holds sngWi_neu divided by sngI_neu over the current window; MesswerteAufbereiten3Ph
    ''' averages it between the two strands.
    ''' </summary>
    Private sngMur_neu(4100) As Single
    ''' <summary>
    ''' ClearFuerMessung zeroes this table and the other current, induction and voltage tables
    ''' below.
    ''' </summary>
    Public sngCurrFiltTab(1000) As Single
    Public sngCurrFiltTab_Amp(1000) As Single
    Public sngIndITab(1000) As Single
    Public lngIndMultiplikator As Long
    Private sngI_Faktor As Single
    Private sngU_Faktor As Single
    Public sngUdtTab(1000) As Single
    Public sngIndUTab(1000) As Single
    Public sngIndITab_Amp(1000) As Single
    Public sngIndUTab_Amp(1000) As Single
    Public sngUdtTab_Amp(1000) As Single
    Public lngUdtMultiplikator As Integer


    ''' <summary>
    ''' These four tables are zeroed at the start of every MesswerteAufbereiten3Ph call.
    ''' </summary>
    Public sngL3ph_mTab(1000) As Single             'enthält die magnetische 3. harmonische Amplitude vor dem Glätten
    Public sngCurr_mTab(1000) As Single             'enthält den magnetischen Kern- und Wirbelstromanteil vor dem Glätten
    Public sngL3ph_aTab(1000) As Single             'enthält die anisotrope 3. harmonische Amplitude vor dem Glätten
    Public sngCurr_aTab(1000) As Single             'enthält den anisotropen Kern- und Wirbelstromanteil vor dem Glätten
    Public sngPsiITab(1000) As Single               'enthält den magnetischen Kern- und Wirbelstromanteil der Induktion
    Public lngPsiMultiplikator As Long
    Public sngCoITab(1000) As Single                'enthält den anisotropen Kern- und Wirbelstromanteil der Kleinstsignalkurve
    Public lngCoMultiplikator As Long

    Private strInfo As String


#End Region

    ' Konstruktor

    Public Sub New(ByVal pMsgDest As Object, ByVal pSprache As String, ByVal pUseModalDialogs As Boolean)
        ' Messages from the Dialogs helper go to this target; SetInternalValue request 17 can
        ' replace it later.
        Dialogs.Target = pMsgDest
        PageLoader.ImportPages("")
        If pSprache = "" Then
            Dialogs.Language = pSprache
        Else
            Dialogs.Language = ""
        End If
        ' Sets whether Dialogs may open modal message boxes during processing.
        Dialogs.IsInteractive = pUseModalDialogs
    End Sub


    ''' <summary>
    ''' Resets the window indices, factors and all per-strand arrays so the running integrals start
    ''' from zero at the next measurement.
    ''' </summary>
    Public Sub ClearFuerMessung()
        ' This also zeroes sngMaxVolt, sngMaxCurr and sngWid, so they must be set again
        ' before the next run. lngStartPos and the three-phase tables are not cleared here.
        sngI_Faktor = 0
        sngU_Faktor = 0
        lngI0_neu = 0
        lngI1_neu = 0
        lngUdt0_neu = 0
        lngUdt1_neu = 0
        lngDiv0_neu = 0
        lngDiv1_neu = 0
        lngIndMultiplikator = 0
        lngUdtMultiplikator = 0
        sngMaxVolt = 0
        sngMaxCurr = 0
        sngWid = 0

        ' Clearing sngB_neu and sngWi_neu matters most, because their integration reads the
        ' element just before lngStartPos.
        Array.Clear(sngDiff_neu, 0, sngDiff_neu.GetLength(0))
        Array.Clear(sngB_neu, 0, sngB_neu.GetLength(0))
        Array.Clear(sngWi_neu, 0, sngWi_neu.GetLength(0))
        Array.Clear(sngMur_neu, 0, sngMur_neu.GetLength(0))

        Array.Clear(sngI_neu, 0, sngI_neu.GetLength(0))

        Array.Clear(sngCurrFiltTab, 0, sngCurrFiltTab.GetLength(0))
        Array.Clear(sngCurrFiltTab_Amp, 0, sngCurrFiltTab_Amp.GetLength(0))
        Array.Clear(sngIndITab, 0, sngIndITab.GetLength(0))
        Array.Clear(sngIndITab_Amp, 0, sngIndITab_Amp.GetLength(0))
        Array.Clear(sngIndUTab, 0, sngIndUTab.GetLength(0))
        Array.Clear(sngIndUTab_Amp, 0, sngIndUTab_Amp.GetLength(0))
        Array.Clear(sngUdtTab, 0, sngUdtTab.GetLength(0))
        Array.Clear(sngUdtTab_Amp, 0, sngUdtTab_Amp.GetLength(0))

    End Sub


    ''' <summary>Bereitet die Messwerte für den UR-Frequenzgang auf</summary>
    ''' <returns>
    ''' 1 = Fehler beim Aufbereiten
    ''' </returns>
    Public Function MesswerteAufbereiten3Ph(ByVal pAnzWerte As Integer, ByVal pFirmware As String, ByVal sngCurrFaktor As Single, ByVal sngVoltFaktor As Single, ByVal sngCurrRoh_12() As Single, ByVal sngCurrRoh_23() As Single, ByVal sngVoltRoh_12() As Single, ByVal sngVoltRoh_23() As Single, ByRef pDezimalstellen_12 As Integer, ByRef pDezimalstellen_23 As Integer, ByVal pStackfactor As Single, ByVal psngF0 As Single) As Integer

        ' Starts each 3-phase call from zeroed tables, whatever an earlier call left in them.
        Array.Clear(sngL3ph_aTab, 0, sngL3ph_aTab.GetLength(0))
        Array.Clear(sngL3ph_mTab, 0, sngL3ph_mTab.GetLength(0))
        Array.Clear(sngCurr_aTab, 0, sngCurr_aTab.GetLength(0))
        Array.Clear(sngCurr_mTab, 0, sngCurr_mTab.GetLength(0))

        ' Takes a snapshot of the limits now; this works only if sngMaxCurr and sngMaxVolt are
        ' already set, because ClearFuerMessung zeroes them.
        Dim peak1 As New ProcessingLimits(sngMaxCurr, sngMaxVolt, psngF0)

        ' Für Strang 12 die Messwerte aufbereiten
        If Not MesswerteAufbereiten(True, pAnzWerte, pFirmware, sngCurrFaktor, sngVoltFaktor, 0, 0, sngCurrRoh_12, sngVoltRoh_12, 0, 0, 0, 0, 0, 0) Then Return 1

        ' Searches the smoothed current for its first upward crossing of the value at the end of
        ' the current window, and converts the microsecond result to seconds. Example: a crossing
        ' at index 1210 with lngStartPos 1000 and lngTimeFaktor 100 gives 210·100·1e-9·1e6 = 21
        ' µs, which becomes 2.1e-5 s.
        Dim Messtakt As Double = FindZeroCrossingTime(sngI_neu(lngI1_neu)) / 1000000.0

        ' Strom- und Spannungskurven speichern
        Dim TabElement_12 As New WaveformData(sngMur_neu, sngI_neu, CSng(Messtakt), sngWi_neu, lngI0_neu, lngI1_neu, lngDiv0_neu, lngDiv1_neu)

        ' Werte für den nächsten Strang zurücksetzen
        lngStartPos = 0
        ' The shared arrays and indices are reset so that strand 23's integrals start from zero.
        ' Otherwise, if its lngStartPos came later, it would build on strand 12's leftover values.
        ' TabElement_12 holds copies, so this does not affect it.
        lngI0_neu = 0
        lngI1_neu = 0
        lngUdt0_neu = 0
        lngUdt1_neu = 0
        Array.Clear(sngI_neu, 0, sngI_neu.GetLength(0))
        lngDiv0_neu = 0
        lngDiv1_neu = 0
        Array.Clear(sngDiff_neu, 0, sngDiff_neu.GetLength(0))
        Array.Clear(sngB_neu, 0, sngB_neu.GetLength(0))
        Array.Clear(sngWi_neu, 0, sngWi_neu.GetLength(0))
        Array.Clear(sngMur_neu, 0, sngMur_neu.GetLength(0))

        'Messwerte für Strang 23 aufbereiten
        If Not MesswerteAufbereiten(True, pAnzWerte, pFirmware, sngCurrFaktor, sngVoltFaktor, 0, 0, sngCurrRoh_23, sngVoltRoh_23, 0, 0, 0, 0, 0, 0) Then Return 1
        ' Same interval calculation for strand 23, based on its own windows and start position.
        Messtakt = FindZeroCrossingTime(sngI_neu(lngI1_neu)) / 1000000.0
        Dim TabElement_23 As New WaveformData(sngMur_neu, sngI_neu, CSng(Messtakt), sngWi_neu, lngI0_neu, lngI1_neu, lngDiv0_neu, lngDiv1_neu)

        ' Rohwerte der beiden Stränge vergleichen
        Dim i As Integer, Sprung As Integer = 0
        ' Compares the two strands' integrals (RawValues) at indices 1 to 4100, writing each
        ' difference and the total count to the console; the result goes nowhere else.
        For i = 1 To 4100
            If TabElement_23.RawValues(i) <> TabElement_12.RawValues(i) Then
                Console.WriteLine("", i, TabElement_23.RawValues(i), TabElement_12.RawValues(i))
                Sprung = Sprung + 1
            End If
        Next
        Console.WriteLine("", Sprung)

        ' Messtakt auf Identität prüfen
        Dim Uebereinstimmung As Boolean = False
        ' Exact floating-point equality, reported on the console only.
        If TabElement_23.SampleInterval = TabElement_12.SampleInterval Then
            Uebereinstimmung = True
        End If
        Console.WriteLine("", TabElement_12.SampleInterval, TabElement_23.SampleInterval, Uebereinstimmung)
        ' Mittelwert nur über den gemeinsamen Bereich bilden
        Dim posmin As Integer
        Dim posmax As Integer
        ' Uses the overlap of the two current windows, from the later start to the earlier end.
        ' Example: windows 1005..2990 and 1010..3000 give 1010..2990.
        If TabElement_12.StartIndex > TabElement_23.StartIndex Then
            posmin = TabElement_12.StartIndex
        Else
            posmin = TabElement_23.StartIndex
        End If
        If TabElement_12.EndIndex > TabElement_23.EndIndex Then
            posmax = TabElement_23.EndIndex
        Else
            posmax = TabElement_12.EndIndex
        End If

        ' Indices outside the overlap stay zero. If the windows don't overlap, the loop does not
        ' run.
        Dim sngCurrFiltTab_Mittel(4100) As Single

        For i = posmin To posmax
            sngCurrFiltTab_Mittel(i) = (TabElement_12.Values(i) + TabElement_23.Values(i)) / 2
        Next
        ' Combines the averaged ratio with strand 23's current, interval and integral (sngI_neu
        ' still holds strand 23). Each strand's derivative-window end is passed on separately
        ' through Step.
        Dim TabElement_mittel As New WaveformData(sngCurrFiltTab_Mittel, sngI_neu, TabElement_23.SampleInterval, TabElement_23.RawValues, posmin, posmax, 0, 0)

        ' Allgemeine Berechnungen

        Return SubBerechnungen3Ph(TabElement_mittel, peak1, TabElement_12.Step, TabElement_23.Step, pDezimalstellen_12, pDezimalstellen_23, pStackfactor)

    End Function

    ''' <summary>
    ''' Takes the peak of the averaged values, finds a left-side index, and forms the ratio
    ''' sngU_rel_sw. It turns that ratio into two stacking factors, scales the values and the
    ''' secondary values, optionally applies a frequency correction, and passes two corrected
    ''' waveforms to Berechnung_normiert_S2_S4_8Pkt_UA. It returns 0 after that call, 2 when the
    ''' ratio is exactly 1, and 1 when the frequency path rejects the input.
    ''' </summary>
    Private Function SubBerechnungen3Ph(ByVal pTabelement As WaveformData, ByVal pPeak As ProcessingLimits, ByVal pLngPosMin_12 As Integer, ByVal pLngPosMin_23 As Integer, ByRef pInduktionDezFaktor As Integer, ByRef pPermeabilitaetDezFaktor As Integer, ByVal psngVoltStacking As Single) As Integer
        Dim sngU_Faktor_sw As Single
        Dim i As Integer

        Dim sngStacking As Single = psngVoltStacking
        Dim sngMaxPosWid As Single = 0
        Dim posmax As Integer
        ' Only positive values can become the peak; if none are positive, posmax stays 0.
        For i = pTabelement.StartIndex To pTabelement.EndIndex
            If pTabelement.Values(i) > sngMaxPosWid Then
                sngMaxPosWid = pTabelement.Values(i)
                posmax = i
            End If
        Next

        ' posmaxA ist die linke Peakposition
        Dim posmaxA As Integer = posmax
        ' Finds the first index where RawValues steps from at or below 1.5 times the peak's raw
        ' value to above it. If no such step exists, posmaxA stays equal to posmax.
        For i = pTabelement.StartIndex To pTabelement.EndIndex - 1
            If pTabelement.RawValues(posmax) * 1.5 < pTabelement.RawValues(i + 1) And pTabelement.RawValues(posmax) * 1.5 >= pTabelement.RawValues(i) Then
                posmaxA = i
                Exit For
            End If
        Next
        Dim sngU_rel_sw As Single = pTabelement.Values(posmaxA) / pTabelement.Values(posmax)

        ' A ratio of exactly 1 occurs when no step was found above, because posmaxA then equals
        ' posmax. Returning 2 here stops before the polynomials.
        If sngU_rel_sw = 1 Then
            Return 2
        End If
        ' Two sixth-degree polynomials in the ratio, evaluated in Double and narrowed by CSng.
        ' Example: a ratio of 0.5 gives about 1.966 for sngStackFaktor90_SW and about 2.114 for
        ' sngStackFaktor0_SW.
        Dim sngStackFaktor90_SW As Single = CSng(-108.23 * (sngU_rel_sw ^ 6) + 455.07 * (sngU_rel_sw ^ 5) - 789.55 * (sngU_rel_sw ^ 4) + 723.83 * (sngU_rel_sw ^ 3) - 370.37 * (sngU_rel_sw ^ 2) + 100.66 * (sngU_rel_sw) - 9.4331)
        Dim sngStackFaktor0_SW As Single = CSng(94.891 * (sngU_rel_sw ^ 6) - 390.81 * (sngU_rel_sw ^ 5) + 667.52 * (sngU_rel_sw ^ 4) - 606.44 * (sngU_rel_sw ^ 3) + 310.41 * (sngU_rel_sw ^ 2) - 85.621 * (sngU_rel_sw) + 12.137)

        ' With a stacking value of 1 the exponent would be a power to 0, which is 1, and the
        ' factor would not change, so the step is skipped. Otherwise sngStackFaktor0_SW is moved
        ' by (f0/f90)^exponent·f90. Example: a ratio of 0.5 gives the base 481.3·0.5 − 167.5 =
        ' 73.15.
        If sngStacking <> 1 Then
            Dim exponent As Single = CSng((481.3 * sngU_rel_sw - 167.5) ^ (sngStacking - 1))
            sngStackFaktor0_SW = CSng((sngStackFaktor0_SW / sngStackFaktor90_SW) ^ exponent * sngStackFaktor90_SW)
        End If
        ' The voltage factors are 2.828 divided by each stacking factor. Example: 2.828 / 1.966 ≈
        ' 1.438.
        sngU_Faktor_sw = CSng(2.828 / sngStackFaktor90_SW)
        Dim sngU_Faktor0_sw As Single = CSng(2.828 / sngStackFaktor0_SW)
        Dim sngH_sw(4100) As Single
        Dim sngH0_sw(4100) As Single
        Dim sngB_sw(4100) As Single
        Dim sngB0_sw(4100) As Single
        Dim i2 As Integer
        ' H divides the values by the stacking factor, while B divides the secondary values by
        ' 2.828/factor, which multiplies them by factor/2.828.
        For i2 = pTabelement.StartIndex To pTabelement.EndIndex
            sngH_sw(i2) = pTabelement.Values(i2) / sngStackFaktor90_SW
            sngH0_sw(i2) = pTabelement.Values(i2) / sngStackFaktor0_SW
            sngB_sw(i2) = pTabelement.SecondaryValues(i2) / sngU_Faktor_sw
            sngB0_sw(i2) = pTabelement.SecondaryValues(i2) / sngU_Faktor0_sw
        Next

        Dim sngHn_sw(4100) As Single
        Dim sngBn_sw(4100) As Single
        Dim sngH0n_sw(4100) As Single
        Dim sngB0n_sw(4100) As Single

        ' The correction runs only when a nonzero frequency was given. Otherwise the array
        ' variables are pointed at the uncorrected arrays, with no copy.
        If pPeak.Frequency <> 0 Then
            Dim sngH_max, sngH0_max As Single
            sngH_max = 0
            sngH0_max = 0
            ' Peak H values feed the amplitude-dependent term below.
            For i = pTabelement.StartIndex To pTabelement.EndIndex
                If sngH_sw(i) > sngH_max Then sngH_max = sngH_sw(i)
                If sngH0_sw(i) > sngH0_max Then sngH0_max = sngH0_sw(i)
            Next


            Dim sngWs As Single
            Dim sngM10 As Single
            Dim sngM30, sngB_korr, sngF As Single
            ' Half the reciprocal of the sample interval. Example: 1e-4 s gives 5000, and then
            ' ln(5000) ≈ 8.517, so sngM30 ≈ 0.1535 and sngWs ≈ 0.7668.
            sngF = 1 / (2 * pTabelement.SampleInterval)
            sngM30 = CSng(1.38 - 0.144 * Math.Log(sngF))

            sngM10 = CSng(1.38 - 0.144 * Math.Log(pPeak.Frequency))
            ' Example: a ratio of 0.5 gives (1.5 − 1)/(0.5) = 1.
            sngB_korr = (3 * sngU_rel_sw - 1) / (1 - sngU_rel_sw)

            sngWs = CSng(1.38 - 0.072 * Math.Log(sngF))
            ' Rejects sngF of 13000 or more, for example an interval of 2.1e-5 s, which gives
            ' about 23810. Returning 1 here means the parameter calculation is not reached.
            If sngF >= 13000 Or sngU_rel_sw >= 1 Then Return 1
            For i = pTabelement.StartIndex To pTabelement.EndIndex
                ' At H near zero the scale is M10/M30. At H equal to its maximum the denominator
                ' becomes 1 + B_korr·M10, so the peak is scaled by (M10/M30)(1 + B_korr·M30)/(1 +
                ' B_korr·M10).
                sngHn_sw(i) = sngH_sw(i) * (sngM10 / sngM30) * (1 + sngB_korr * sngM30) / (1 + sngB_korr * (sngM30 + sngH_sw(i) / sngH_max * (sngM10 - sngM30)))
                sngH0n_sw(i) = sngH0_sw(i) * (sngM10 / sngM30) * (1 + sngB_korr * sngM30) / (1 + sngB_korr * (sngM30 + sngH0_sw(i) / sngH0_max * (sngM10 - sngM30)))
                ' Induction values only get the frequency factor sngWs, with no amplitude
                ' dependence.
                sngBn_sw(i) = sngB_sw(i) * sngWs
                sngB0n_sw(i) = sngB0_sw(i) * sngWs
            Next
        Else
            sngHn_sw = sngH_sw
            sngH0n_sw = sngH0_sw
            sngBn_sw = sngB_sw
            sngB0n_sw = sngB0_sw
        End If

        ' Both corrected waveforms share the window and integrals and differ in the stacking
        ' factor. Each carries its own strand's derivative-window end in Step.
        Dim TabElement_sw_korrigiert As New WaveformData(sngHn_sw, sngBn_sw, pTabelement.SampleInterval, pTabelement.RawValues, pTabelement.StartIndex, pTabelement.EndIndex, 0, pLngPosMin_12)
        Dim TabElement_sw_korrigiert_0 As New WaveformData(sngH0n_sw, sngB0n_sw, pTabelement.SampleInterval, pTabelement.RawValues, pTabelement.StartIndex, pTabelement.EndIndex, 0, pLngPosMin_23)

        ' Weitergabe der korrigierten Werte an die Parameterberechnung
        Berechnung_normiert_S2_S4_8Pkt_UA(TabElement_sw_korrigiert, TabElement_sw_korrigiert_0, pPeak, pInduktionDezFaktor, pPermeabilitaetDezFaktor)
        ' Returns 0 whatever the parameter calculation did.
        Return 0

    End Function

    ''' <summary>Bereitet die Messwerte für den UR-Frequenzgang auf</summary>
    Public Function MesswerteAufbereiten(ByVal p3Ph As Boolean, ByVal pAnzWerte As Integer, ByVal pFirmware As String, ByVal sngCurrFaktor As Single, ByVal sngVoltFaktor As Single, ByVal intBlockZahl As Integer, ByVal intBlocklaenge As Integer, ByVal sngCurrRoh() As Single, ByVal sngVoltRoh() As Single, ByRef pDezimalstellen_I_diff As Integer, ByRef pDezimalstellen_SUdt_diff As Integer, ByRef pDezimalstellen_I_amp As Integer, ByRef pDezimalstellen_SUdt_amp As Integer, ByRef pDezimalStellen_I_FuerPsi As Integer, ByRef pDezimalStellen_I_FuerCo As Integer) As Boolean

#Region " Deklarationen"

        ' Stays False unless the start search succeeds.
        Dim fand As Boolean
        Dim lng_StartBlock As Integer
        Dim lngPosMin As Integer
        ' The offsets start at 0 as locals and accumulate over the pre-pulse samples.
        Dim Ioffset As Single
        Dim sngShuntFaktor As Single
        Dim Uoffset As Single
        Dim ICount As Integer

        'Felder für Rohdaten
        Dim sngI_roh(4100) As Single
        ' Local working arrays of 4101 elements; indices read past pAnzWerte must stay within
        ' 4100.
        Dim sngUdt_roh(4100) As Single
        Dim sngU_norm(4100) As Single
        Dim sngDi_dt_diff(4100) As Single

#End Region

        ' The end search reads up to four samples past this count, so it must not exceed 4096.
        Dim mesAnzahlMessWerte As Integer = pAnzWerte
        'Kontrolle der Firmware
        If pFirmware = "" Or pFirmware = "" Then
            'Alte Messwerte
            Dialogs.WriteToLogFile(PageLoader.LookupMessage(""))
            ' Returns False after logging, before any scaling.
            Return False
        Else
            'neue Messwerte
            If Left(pFirmware, 2) = "" Then
                ' The lowest range is the default, and each later If overrides the earlier one, so
                ' the highest threshold reached wins. In 3-phase mode the current is scaled by 1.7
                ' first. Example: sngMaxCurr 0.7 gives 1.19 in 3-phase mode, selecting
                ' 0.3/sngShunt2, but stays on 3/sngShunt3 in single-phase mode.
                sngShuntFaktor = 3 / sngShunt3
                If p3Ph Then
                    If sngMaxCurr * 1.7 >= 1 Then sngShuntFaktor = 0.3F / sngShunt2
                    If sngMaxCurr * 1.7 >= 10 Then sngShuntFaktor = 0.03F / sngShunt1
                Else
                    If sngMaxCurr >= 1 Then sngShuntFaktor = 0.3F / sngShunt2
                    If sngMaxCurr >= 10 Then sngShuntFaktor = 0.03F / sngShunt1
                End If
            End If
            ' Second family of ranges with thresholds ten times higher and numerators ten times
            ' smaller. If neither family applies, sngShuntFaktor stays 0, every current becomes 0,
            ' and the peak check later reports no signal.
            If Left(pFirmware, 2) = "" Or Left(pFirmware, 2) = "" Then
                sngShuntFaktor = 0.3F / sngShunt3
                If p3Ph Then
                    If sngMaxCurr * 1.7 >= 10 Then sngShuntFaktor = 0.03F / sngShunt2
                    If sngMaxCurr * 1.7 >= 100 Then sngShuntFaktor = 0.003F / sngShunt1
                Else
                    If sngMaxCurr >= 10 Then sngShuntFaktor = 0.03F / sngShunt2
                    If sngMaxCurr >= 100 Then sngShuntFaktor = 0.003F / sngShunt1
                End If
            End If
            'I-Berechnung
            For ICount = 0 To mesAnzahlMessWerte - 1
                ' Scales raw counts to physical units. Example: count 2048 with gain 1, factor 10
                ' and shunt factor 3 gives 2048·1·10·3/4096 = 15.
                sngI_roh(ICount) = sngCurrRoh(ICount) * sngGainI * sngCurrFaktor * sngShuntFaktor / 4096
                sngUdt_roh(ICount) = sngVoltRoh(ICount) * sngGainU * sngVoltFaktor / 4096
            Next ICount
        End If
        ' Startposition ermitteln
        For ICount = 10 To mesAnzahlMessWerte - 1
            ' Three consecutive samples above 40% are required, so one spike cannot start the
            ' pulse. The integration block begins 160/lngTimeFaktor samples later. Example: ICount
            ' 500 with lngTimeFaktor 100 gives CInt(501.6) = 502.
            If sngUdt_roh(ICount) > sngMaxVolt * 0.4F And sngUdt_roh(ICount + 1) > sngMaxVolt * 0.4F And sngUdt_roh(ICount + 2) > sngMaxVolt * 0.4F Then
                lng_StartBlock = CInt(ICount + 160 / lngTimeFaktor)
                lngStartPos = ICount
                fand = True
                Exit For
            End If
        Next
        ' Without a start the offset and window steps have nothing to work on.
        If fand = False Then
            ShowNoSignalError()
            Return False
        End If
        ' Ende der Spannung suchen
        For ICount = lng_StartBlock + 10 To mesAnzahlMessWerte
            ' The first sample below 30% ends the pulse, and the sample before it becomes the last
            ' usable point. If no such sample is found, lngPosMin stays 4096, the value set on
            ' every pass that does not end the pulse.
            If sngUdt_roh(ICount) < sngMaxVolt * 0.3F Then
                'letzter voll sichtbarer Spannungspunkt
                lngPosMin = ICount - 1
                'Falsche U-Messung abfangen
                If sngUdt_roh(ICount + 4) > sngMaxVolt * 0.25F Then
                    ' The voltage rising back above 25% four samples later is treated as a faulty
                    ' voltage measurement.
                    Dialogs.ShowMessageBox(PageLoader.LookupMessage(""), PageLoader.LookupMessage(""), MsgBoxStyle.OkOnly)
                    Return False
                End If
                Exit For
            End If
            lngPosMin = 4096
        Next ICount

        ' t_mgn_end
        For ICount = lng_StartBlock To lngPosMin
            ' Stops the window at the first raw current count of 4094 or more, near the top of the
            ' count range.
            If sngCurrRoh(ICount) >= 4094 Then
                lngPosMin = ICount
                Exit For
            End If
        Next ICount

        ' Anzahl Punkte
        Dim pt_for_int As Integer
        pt_for_int = lngPosMin - lng_StartBlock
        ' Fewer than 150 points between start block and end abort processing.
        If pt_for_int < 150 Then
            Dialogs.ShowMessageBox(PageLoader.LookupMessage(""), PageLoader.LookupMessage(""), MsgBoxStyle.Exclamation)
            Return False
        End If

        'Offset
        For ICount = 10 To lng_StartBlock - 11
            ' Sums samples 10 to lng_StartBlock − 11, which is lng_StartBlock − 20 samples.
            ' Example: with start block 502, samples 10..491 give 482 = 502 − 20.
            Ioffset = Ioffset + sngI_roh(ICount)
            Uoffset = Uoffset + sngUdt_roh(ICount)
        Next ICount
        Ioffset = Ioffset / (lng_StartBlock - 20)
        Uoffset = Uoffset / (lng_StartBlock - 20)
        ' Example: a current factor of 10 tolerates a mean current offset up to 0.5.
        If Ioffset > sngCurrFaktor / 20 Or Uoffset > sngVoltFaktor / 20 Then
            Dialogs.WriteToLogFile(PageLoader.LookupMessage(""))
            Return False
        End If
        For ICount = 0 To mesAnzahlMessWerte - 1
            ' Subtracts the offsets from every sample, including those outside the pulse.
            sngI_roh(ICount) = sngI_roh(ICount) - Ioffset
            sngUdt_roh(ICount) = sngUdt_roh(ICount) - Uoffset
        Next ICount

        ' Glättung

        Dim avr_i_abgl As Integer
        ' Voltage always uses a centred 5-point average.
        avr_i_abgl = 5
        Dim int_i_abl As Integer
        Dim int_diffAvr As Integer
        int_i_abl = CInt(pt_for_int / 50)
        ' Odd window width, twice pt_for_int/50 plus one. Example: 500 points give 21, so
        ' lngI0_neu = start + 10 and lngI1_neu = end − 10, and the average never reads outside the
        ' pulse. CInt rounds halves to even, so 525 points give 10 and a width of 21.
        int_i_abl = int_i_abl * 2 + 1                                    'Anzahl Punkte für die Mittelung
        lngI0_neu = CInt(lng_StartBlock + (int_i_abl - 1) / 2)
        lngI1_neu = CInt(lngPosMin - (int_i_abl - 1) / 2)
        lngUdt0_neu = CInt(lng_StartBlock + (avr_i_abgl - 1) / 2)
        lngUdt1_neu = CInt(lngPosMin - (avr_i_abgl - 1) / 2)
        For ICount = lngI0_neu To lngI1_neu
            sngI_neu(ICount) = 0
            ' Centred mean from −(n−1)/2 to +(n−1)/2 around ICount.
            For int_diffAvr = CInt((0 - int_i_abl + 1) / 2) To CInt((int_i_abl - 1) / 2)
                sngI_neu(ICount) = sngI_neu(ICount) + sngI_roh(ICount + int_diffAvr)
            Next int_diffAvr
            sngI_neu(ICount) = sngI_neu(ICount) / int_i_abl

        Next ICount

        For ICount = lngUdt0_neu To lngUdt1_neu
            sngU_norm(ICount) = 0
            For int_diffAvr = CInt((0 - avr_i_abgl + 1) / 2) To CInt((avr_i_abgl - 1) / 2)
                sngU_norm(ICount) = sngU_norm(ICount) + sngUdt_roh(ICount + int_diffAvr)
            Next int_diffAvr
            sngU_norm(ICount) = sngU_norm(ICount) / avr_i_abgl

        Next ICount


        'restliches Feld mit 0 überschreiben
        For ICount = 0 To lngI0_neu - 1
            sngI_neu(ICount) = 0
            If ICount < lngUdt0_neu Then sngU_norm(ICount) = 0
        Next ICount

        ' Runs to 4100, the last index of sngI_neu.
        For ICount = lngI1_neu + 1 To 4100
            sngI_neu(ICount) = 0
            If ICount > lngUdt1_neu Then sngU_norm(ICount) = 0
        Next ICount

        Dim iFaktor_AndH_MaxAbl As Integer = 25

        ' Derivative half-step of pt_for_int/50. Example: 500 points give 10, so the derivative
        ' window is 10 samples inside the current window at each end and reads only smoothed
        ' values.
        Dim faktor_AndH As Integer = CInt(pt_for_int / (2 * iFaktor_AndH_MaxAbl))
        lngDiv0_neu = lngI0_neu + faktor_AndH
        lngDiv1_neu = lngI1_neu - faktor_AndH

        'Ableitungen
        For ICount = lngDiv0_neu To lngDiv1_neu
            ' Central difference over 2·faktor_AndH samples, each lngTimeFaktor·1e-9 s long.
            ' Example: a rise from 1.0 to 1.2 across ±10 samples at 100 gives 0.2/(20·100e-9) =
            ' 1e5 per second.
            sngDi_dt_diff(ICount) = (sngI_neu(ICount + faktor_AndH) - sngI_neu(ICount - faktor_AndH)) / (2 * faktor_AndH * lngTimeFaktor * 0.000000001F)
        Next ICount


        'Maximalstrom bestimmen
        Dim sngIMax As Single = 0
        ' Peak current is taken only within the derivative window.
        For ICount = lngDiv0_neu To lngDiv1_neu
            If sngI_neu(ICount) > sngIMax Then sngIMax = sngI_neu(ICount)
        Next

        ' The no-signal test must come first, since anything below 1/50 of sngCurrFaktor is also
        ' below 1/5. Example: with sngCurrFaktor 10, a peak below 0.2 is no signal, and from 0.2
        ' up to 2 it is reported as too low.
        If sngIMax < sngCurrFaktor / 50 Then
            ShowNoSignalError()
            Return False
        End If
        If sngIMax < sngCurrFaktor / 5 Then
            ShowLowCurrentError()
            Return False
        End If


        'I_diff berechnen
        For ICount = lngDiv0_neu To lngDiv1_neu
            ' Removes the resistive drop from the smoothed voltage before dividing by the current
            ' slope.
            sngDiff_neu(ICount) = (sngU_norm(ICount) - sngWid * sngI_neu(ICount)) / sngDi_dt_diff(ICount)

                'maximal erlaubter Spannungsanteil über den Widerstand: 50%
            If sngWid * sngI_neu(ICount - 2) > 0.5F * sngU_norm(ICount - 2) And sngWid * sngI_neu(ICount - 1) > 0.5F * sngU_norm(ICount - 1) And sngWid * sngI_neu(ICount) > 0.5F * sngU_norm(ICount) Then
                ' Aborts only when three consecutive samples carry more than half their voltage
                ' across sngWid. Indices ICount − 2 and ICount − 1 stay inside the smoothed window
                ' because the derivative window starts later.
                Dialogs.ShowMessageBox(PageLoader.LookupMessage(""), PageLoader.LookupMessage(""), MsgBoxStyle.Exclamation)
                Return False
            End If
        Next ICount

        'Integralkurve der Spannung
        For ICount = lngStartPos To lngUdt0_neu - 1
            ' Uses the raw voltage from lngStartPos until the smoothed voltage window begins.
            ' Example: 10 V at step 100 adds 1e-6 per sample.
            sngB_neu(ICount) = sngB_neu(ICount - 1) + sngUdt_roh(ICount) * lngTimeFaktor * 0.000000001F
        Next

        For ICount = lngUdt0_neu To lngUdt1_neu
            ' Continues the same sum with the smoothed voltage. Values past lngUdt1_neu are not
            ' written.
            sngB_neu(ICount) = sngB_neu(ICount - 1) + sngU_norm(ICount) * lngTimeFaktor * 0.000000001F
        Next

        ' Integral über den Eisenweg (Wi_neu)
        For ICount = lngStartPos To lngI0_neu - 1
            ' Uses raw values before the current window and smoothed ones inside it, so the
            ' integral links up with sngI_neu's range.
            sngWi_neu(ICount) = sngWi_neu(ICount - 1) + (sngUdt_roh(ICount) - sngWid * sngI_roh(ICount)) * lngTimeFaktor * 0.000000001F
        Next ICount
        For ICount = lngI0_neu To lngI1_neu
            sngWi_neu(ICount) = sngWi_neu(ICount - 1) + (sngU_norm(ICount) - sngWid * sngI_neu(ICount)) * lngTimeFaktor * 0.000000001F
        Next

        'mue_r bestimmen
        For ICount = lngI0_neu To lngI1_neu
            ' Ratio is only computed within the current window; elsewhere sngMur_neu keeps its
            ' cleared zeros.
            sngMur_neu(ICount) = sngWi_neu(ICount) / sngI_neu(ICount)
        Next

        ' Decimal-place counts go ByRef into the rounding calls, so what those calls write reaches
        ' this method's caller.
        RundeIDiff(pDezimalstellen_I_diff)
        RundeSUdtDiff(pDezimalstellen_SUdt_diff)

        RundeIAmp(pDezimalstellen_I_amp)
        RundeSUdtAmp(pDezimalstellen_SUdt_amp)

        RundePsiCo(pDezimalStellen_I_FuerPsi, pDezimalStellen_I_FuerCo)
        Return True
    End Function

    'Gibt die Anzahl Messpunkte zurück
    Private Function IMesNumPtsCalc(ByVal FirmWare As String, ByVal sngCurrFaktor As Single, ByRef Diffpktnum As Integer) As Long
        Dim Difpunknum As Integer

        Select Case FirmWare
            Case "", ""
                sngI_Faktor = 0.001F
                Difpunknum = 3
                If sngCurrFaktor > 0.1F Then sngI_Faktor = 0.002F : Difpunknum = 3
                If sngCurrFaktor > 0.2F Then sngI_Faktor = 0.005F : Difpunknum = 3
                If sngCurrFaktor > 0.5F Then sngI_Faktor = 0.01F : Difpunknum = 2
                If sngCurrFaktor > 1 Then sngI_Faktor = 0.02F : Difpunknum = 2
                If sngCurrFaktor > 2 Then sngI_Faktor = 0.05F : Difpunknum = 2
                If sngCurrFaktor > 5 Then sngI_Faktor = 0.1F : Difpunknum = 1
                If sngCurrFaktor > 10 Then sngI_Faktor = 0.2F : Difpunknum = 1
                If sngCurrFaktor > 20 Then sngI_Faktor = 0.5F : Difpunknum = 1
                If sngCurrFaktor > 50 Then sngI_Faktor = 1 : Difpunknum = 0
                If sngCurrFaktor > 100 Then sngI_Faktor = 2 : Difpunknum = 0
                If sngCurrFaktor > 200 Then sngI_Faktor = 5 : Difpunknum = 0
                If sngCurrFaktor > 500 Then sngI_Faktor = 10 : Difpunknum = 0
                If sngCurrFaktor > 1000 Then sngI_Faktor = 20 : Difpunknum = 0
                Diffpktnum = Difpunknum

            Case "", ""
                sngU_Faktor = 0.0000001F
                Dim Udiffpktnum As Integer = 1
                Dim int_u_abl As Long = 1000000
                ' Example: a factor of 0.003 gives a voltage step of 0.00005, 2 digits and a
                ' return of 1000.
                If sngCurrFaktor > 0.00001F Then sngU_Faktor = 0.0000002F : Udiffpktnum = 1 : int_u_abl = 1000000
                If sngCurrFaktor > 0.00002F Then sngU_Faktor = 0.0000005F : Udiffpktnum = 1 : int_u_abl = 1000000
                If sngCurrFaktor > 0.00005F Then sngU_Faktor = 0.000001F : Udiffpktnum = 0 : int_u_abl = 1000000
                If sngCurrFaktor > 0.0001F Then sngU_Faktor = 0.000002F : Udiffpktnum = 0 : int_u_abl = 1000000
                If sngCurrFaktor > 0.0002F Then sngU_Faktor = 0.000005F : Udiffpktnum = 0 : int_u_abl = 1000000
                If sngCurrFaktor > 0.0005F Then sngU_Faktor = 0.00001F : Udiffpktnum = 0 : int_u_abl = 1000000
                If sngCurrFaktor > 0.001F Then sngU_Faktor = 0.00002F : Udiffpktnum = 2 : int_u_abl = 1000
                If sngCurrFaktor > 0.002F Then sngU_Faktor = 0.00005F : Udiffpktnum = 2 : int_u_abl = 1000
                If sngCurrFaktor > 0.005F Then sngU_Faktor = 0.0001F : Udiffpktnum = 1 : int_u_abl = 1000
                If sngCurrFaktor > 0.01F Then sngU_Faktor = 0.0002F : Udiffpktnum = 1 : int_u_abl = 1000
                If sngCurrFaktor > 0.02F Then sngU_Faktor = 0.0005F : Udiffpktnum = 1 : int_u_abl = 1000
                If sngCurrFaktor > 0.05F Then sngU_Faktor = 0.001F : Udiffpktnum = 0 : int_u_abl = 1000
                If sngCurrFaktor > 0.1F Then sngU_Faktor = 0.002F : Udiffpktnum = 0 : int_u_abl = 1000
                If sngCurrFaktor > 0.2F Then sngU_Faktor = 0.005F : Udiffpktnum = 0 : int_u_abl = 1000
                If sngCurrFaktor > 0.5F Then sngU_Faktor = 0.01F : Udiffpktnum = 0 : int_u_abl = 1000
                If sngCurrFaktor > 1 Then sngU_Faktor = 0.02F : Udiffpktnum = 2 : int_u_abl = 1
                If sngCurrFaktor > 2 Then sngU_Faktor = 0.05F : Udiffpktnum = 2 : int_u_abl = 1
                If sngCurrFaktor > 5 Then sngU_Faktor = 0.1F : Udiffpktnum = 1 : int_u_abl = 1
                If sngCurrFaktor > 10 Then sngU_Faktor = 0.2F : Udiffpktnum = 1 : int_u_abl = 1
                If sngCurrFaktor > 20 Then sngU_Faktor = 0.5F : Udiffpktnum = 1 : int_u_abl = 1
                If sngCurrFaktor > 50 Then sngU_Faktor = 1 : Udiffpktnum = 0 : int_u_abl = 1

                Diffpktnum = Udiffpktnum

                Return int_u_abl

            Case "", ""
                sngI_Faktor = 0.001F
                Difpunknum = 3
                If sngCurrFaktor > 0.1F Then sngI_Faktor = 0.002F : Difpunknum = 3
                If sngCurrFaktor > 0.2F Then sngI_Faktor = 0.005F : Difpunknum = 3
                If sngCurrFaktor > 0.5F Then sngI_Faktor = 0.01F : Difpunknum = 2
                If sngCurrFaktor > 1 Then sngI_Faktor = 0.02F : Difpunknum = 2
                If sngCurrFaktor > 2 Then sngI_Faktor = 0.05F : Difpunknum = 2
                If sngCurrFaktor > 5 Then sngI_Faktor = 0.1F : Difpunknum = 1
                If sngCurrFaktor > 10 Then sngI_Faktor = 0.2F : Difpunknum = 1
                If sngCurrFaktor > 20 Then sngI_Faktor = 0.5F : Difpunknum = 1
                If sngCurrFaktor > 50 Then sngI_Faktor = 1 : Difpunknum = 0
                If sngCurrFaktor > 100 Then sngI_Faktor = 2 : Difpunknum = 0
                If sngCurrFaktor > 200 Then sngI_Faktor = 5 : Difpunknum = 0
                If sngCurrFaktor > 500 Then sngI_Faktor = 10 : Difpunknum = 0
                If sngCurrFaktor > 1000 Then sngI_Faktor = 20 : Difpunknum = 0
                Diffpktnum = Difpunknum
            Case Else
                ' An unmatched firmware string only shows a message, and the function returns 0.
                Dialogs.ShowMessageBox("", "", MsgBoxStyle.OkOnly)
        End Select
    End Function

    ''' <summary>
    ''' ptes drops by one for each decade of the factor, and groups of three decades map to 1, 1000,
    ''' 1e6 or 1e9. Example: 0.05 gives ptes 5, so the result is 1000; anything below 1e-6 gives
    ''' 1e9.
    ''' </summary>
    Private Function CoStromPkteAnzahlCalc(ByVal StromFaktor As Single) As Long

        Dim ptes As Integer = 10
        If StromFaktor >= 0.000001F Then ptes = 9
        If StromFaktor >= 0.00001F Then ptes = 8
        If StromFaktor >= 0.0001F Then ptes = 7
        If StromFaktor >= 0.001F Then ptes = 6
        If StromFaktor >= 0.01F Then ptes = 5
        If StromFaktor >= 0.1F Then ptes = 4
        If StromFaktor >= 1 Then ptes = 3
        If StromFaktor >= 10 Then ptes = 2
        If StromFaktor >= 100 Then ptes = 1
        If StromFaktor >= 1000 Then ptes = 0
        Select Case ptes
            Case 0
                CoStromPkteAnzahlCalc = 1
            Case 1
                CoStromPkteAnzahlCalc = 1
            Case 2
                CoStromPkteAnzahlCalc = 1
            Case 3
                CoStromPkteAnzahlCalc = 1
            Case 4
                CoStromPkteAnzahlCalc = 1000
            Case 5
                CoStromPkteAnzahlCalc = 1000
            Case 6
                CoStromPkteAnzahlCalc = 1000
            Case 7
                CoStromPkteAnzahlCalc = 1000000
            Case 8
                CoStromPkteAnzahlCalc = 1000000
            Case 9
                CoStromPkteAnzahlCalc = 1000000
            Case 10
                CoStromPkteAnzahlCalc = 1000000000
        End Select
    End Function

    ''' <summary>
    ''' Uses sngI_neu, the derivative window and lngStartPos left by the last MesswerteAufbereiten
    ''' call. If no crossing is found, the loop ends with i = lngDiv1_neu and the time to that index
    ''' is returned.
    ''' </summary>
    Friend Function FindZeroCrossingTime(ByVal Bmin As Single) As Integer
        Dim i As Integer
        For i = lngDiv0_neu To lngDiv1_neu - 1
            If sngI_neu(i) < Bmin And sngI_neu(i + 1) >= Bmin Then
                Exit For
            End If
        Next
        FindZeroCrossingTime = CInt((i - lngStartPos) * lngTimeFaktor * 0.000000001 * 1000000)    'Messzeit in Mikrosekunden als Integer
    End Function
    ''' <summary>
    ''' Same ladder as the current branch of IMesNumPtsCalc, and it also stores the result in
    ''' sngI_Faktor. Example: 3 gives 0.05.
    ''' </summary>
    Friend Function GetCurrentResolution(ByVal Stromfaktor As Single) As Single
        sngI_Faktor = 0.001F
        If Stromfaktor > 0.1F Then sngI_Faktor = 0.002F
        If Stromfaktor > 0.2F Then sngI_Faktor = 0.005F
        If Stromfaktor > 0.5F Then sngI_Faktor = 0.01F
        If Stromfaktor > 1 Then sngI_Faktor = 0.02F
        If Stromfaktor > 2 Then sngI_Faktor = 0.05F
        If Stromfaktor > 5 Then sngI_Faktor = 0.1F
        If Stromfaktor > 10 Then sngI_Faktor = 0.2F
        If Stromfaktor > 20 Then sngI_Faktor = 0.5F
        If Stromfaktor > 50 Then sngI_Faktor = 1
        If Stromfaktor > 100 Then sngI_Faktor = 2
        If Stromfaktor > 200 Then sngI_Faktor = 5
        If Stromfaktor > 500 Then sngI_Faktor = 10
        If Stromfaktor > 1000 Then sngI_Faktor = 20
        Return sngI_Faktor

    End Function
    ''' <summary>
    ''' Shows the message and writes the first looked-up text to the log file.
    ''' </summary>
    Friend Sub ShowNoSignalError()
        Dim s As String = PageLoader.LookupMessage("")
        Dialogs.ShowMessage(PageLoader.LookupMessage(""), PageLoader.LookupMessage(""), MsgBoxStyle.Exclamation)

        Dialogs.WriteToLogFile(s)
    End Sub

    Friend Sub ShowLowCurrentError()
        Dim s As String = PageLoader.LookupMessage("")
        Dialogs.ShowMessage(PageLoader.LookupMessage(""), PageLoader.LookupMessage(""), MsgBoxStyle.Exclamation)

        Dialogs.WriteToLogFile(s)
    End Sub
#Region " Inteface zum messprogramm"
    ''' <summary>
    ''' Requests 1, 6 and 7 return True. Request 16 fills pValue but returns False, and other
    ''' numbers return False with pValue unchanged. pParam1 is converted with CSng or CStr.
    ''' </summary>
    Public Function GetInternalValue(ByVal pNr As Integer, ByRef pValue As Object, Optional ByVal pParam1 As Object = Nothing) As Boolean
        Select Case pNr
            Case 1
                GetInternalValue = True
                pValue = Me.GetCurrentResolution(CSng(pParam1))
            Case 6
                GetInternalValue = True
                pValue = FindZeroCrossingTime(CSng(pParam1))
            Case 7
                GetInternalValue = True
                pValue = PageLoader.LookupMessage(CStr(pParam1))
            Case 16
                pValue = Dialogs.Language
        End Select
    End Function
    ''' <summary>
    ''' Returns True for every number, including ones it ignores.
    ''' </summary>
    Public Function SetInternalValue(ByVal pNr As Integer, ByRef pValue As Object) As Boolean
        Select Case pNr

            Case 16
                Dialogs.Language = CStr(pValue)
            Case 17
                Dialogs.Target = pValue
        End Select

        Return True
    End Function
    ''' <summary>
    ''' The attribute stops the JIT from inlining or optimising this method.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function GetVersion() As String

        ' Joins the major, minor and build parts of the application version, with s(1) and s(3) as
        ' separators.
        Dim s(4) As String

        s(0) = CStr(My.Application.Info.Version.Major)
        s(1) = ""
        s(2) = CStr(My.Application.Info.Version.Minor)
        s(3) = ""
        s(4) = CStr(My.Application.Info.Version.Build)

        Return String.Concat(s)
    End Function
#End Region

    ''' <summary>
    ''' Immutable holder for the limits. SubBerechnungen3Ph reads Frequency to decide whether to
    ''' apply its frequency correction.
    ''' </summary>
    Private Class ProcessingLimits
        Public ReadOnly MaxCurrent As Single
        Public ReadOnly MaxVoltage As Single
        Public ReadOnly Frequency As Single

        Public Sub New(ByVal pMaxCurrent As Single, ByVal pMaxVoltage As Single, ByVal pFrequency As Single)
            MaxCurrent = pMaxCurrent
            MaxVoltage = pMaxVoltage
            Frequency = pFrequency
        End Sub
    End Class

    Private Class WaveformData
        ''' <summary>
        ''' The field initialisers allocate 4101 elements, but the constructor replaces them with
        ''' clones, so each length follows its source. ReadOnly prevents reassignment, not writes to
        ''' elements.
        ''' </summary>
        Public ReadOnly Values(4100) As Single
        Public ReadOnly SecondaryValues(4100) As Single
        Public ReadOnly SampleInterval As Single
        Public ReadOnly RawValues(4100) As Single
        Public ReadOnly StartIndex As Integer
        Public ReadOnly EndIndex As Integer
        ''' <summary>
        ''' Set to 0 or to lngDiv0_neu by the callers shown.
        ''' </summary>
        Public ReadOnly Offset As Integer
        ''' <summary>
        ''' Holds lngDiv1_neu in per-strand elements; MesswerteAufbereiten3Ph passes it on to
        ''' SubBerechnungen3Ph.
        ''' </summary>
        Public ReadOnly [Step] As Integer

        Public Sub New(ByVal pValues() As Single, ByVal pSecondaryValues() As Single, ByVal pSampleInterval As Single, ByVal pRawValues() As Single, ByVal pStartIndex As Integer, ByVal pEndIndex As Integer, ByVal pOffset As Integer, ByVal pStep As Integer)
            ' The arrays are copied, so later changes to the caller's arrays don't reach them.
            Values = DirectCast(pValues.Clone(), Single())
            SecondaryValues = DirectCast(pSecondaryValues.Clone(), Single())
            SampleInterval = pSampleInterval
            RawValues = DirectCast(pRawValues.Clone(), Single())
            StartIndex = pStartIndex
            EndIndex = pEndIndex
            Offset = pOffset
            [Step] = pStep
        End Sub
    End Class

End Class
End Namespace
