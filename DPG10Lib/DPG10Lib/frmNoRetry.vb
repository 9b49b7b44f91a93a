Namespace DPG10Lib
Public Class frmNoRetry

    Friend Event Abbrechen()

    Private Sub frmNoRetry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Uebersetze("Kontakt unterbrochen")
        btnAbbrechen.Text = Uebersetze("Abbrechen")
    End Sub

    Private Sub btnAbbrechen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbbrechen.Click
        ' Disabling the button before raising Abbrechen means a second click cannot raise the
        ' event again.
        btnAbbrechen.Enabled = False
        Me.Text = Uebersetze("")
        RaiseEvent Abbrechen()
    End Sub

    ''' <summary>
    ''' Every caption on this form, including the empty title set on cancel, is passed through
    ''' RuntimeSettings.GetText before it is shown.
    ''' </summary>
    Private Function Uebersetze(ByVal text As String) As String
        Return App.Shared.RuntimeSettings.GetText(text)
    End Function

End Class
End Namespace
