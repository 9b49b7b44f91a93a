Imports DPG10Mea

Public Class FrmTextWindowTests

    <Fact>
    Public Sub ShowTextShowsTheTextItIsGiven()
        Dim shown As String = Nothing
        Dim window As New frmTextWindow
        ' ShowText blocks in ShowDialog, so the text is captured and the window closed from Shown,
        ' or the call would never return.
        AddHandler window.Shown, Sub()
                                     shown = window.Txt.Text
                                     window.Close()
                                 End Sub

        window.ShowText("first line" & vbCrLf & "second line")

        Assert.Equal("first line" & vbCrLf & "second line", shown)
    End Sub

End Class
