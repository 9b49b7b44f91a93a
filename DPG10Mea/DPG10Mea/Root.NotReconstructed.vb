Namespace DPG10Mea
''' <summary>
''' Routines that only MesswerteAufbereiten calls. No run reaches them: the constructor stops at
''' the string pool, and the firmware checks before them compare against blanked strings. Their
''' rounding and evaluation rules are not in the files, so they are not reconstructed.
''' </summary>
Partial Public Class Root

    Private Const NotReconstructed As String = " is not reconstructed: its evaluation is not in the sources, and no run can reach it."

    Private Sub RundeIDiff(ByRef pDezimalstellen As Integer)
        Throw New NotSupportedException(NameOf(RundeIDiff) & NotReconstructed)
    End Sub

    Private Sub RundeSUdtDiff(ByRef pDezimalstellen As Integer)
        Throw New NotSupportedException(NameOf(RundeSUdtDiff) & NotReconstructed)
    End Sub

    Private Sub RundeIAmp(ByRef pDezimalstellen As Integer)
        Throw New NotSupportedException(NameOf(RundeIAmp) & NotReconstructed)
    End Sub

    Private Sub RundeSUdtAmp(ByRef pDezimalstellen As Integer)
        Throw New NotSupportedException(NameOf(RundeSUdtAmp) & NotReconstructed)
    End Sub

    Private Sub RundePsiCo(ByRef pDezimalStellen_I_FuerPsi As Integer, ByRef pDezimalStellen_I_FuerCo As Integer)
        Throw New NotSupportedException(NameOf(RundePsiCo) & NotReconstructed)
    End Sub

    Private Sub Berechnung_normiert_S2_S4_8Pkt_UA(ByVal pTabelement As WaveformData, ByVal pTabelement_0 As WaveformData, ByVal pPeak As ProcessingLimits, ByRef pInduktionDezFaktor As Integer, ByRef pPermeabilitaetDezFaktor As Integer)
        Throw New NotSupportedException(NameOf(Berechnung_normiert_S2_S4_8Pkt_UA) & NotReconstructed)
    End Sub

End Class
End Namespace
