' Shows the given text in a modal window, blocking until closed.
Namespace DPG10Mea
Public Class frmTextWindow


    Friend Sub ShowText(ByVal str As String)
        Txt.Text = str
        Me.ShowDialog()
    End Sub

End Class
End Namespace
