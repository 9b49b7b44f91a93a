Imports DPG10Lib

Public Class FrmInputSingleTests

    <Fact>
    Public Sub OkIsEnabledOnlyForDigitsAndTheDecimalSeparatorWithinTheLimits()
        ' The entries use the current culture's decimal separator, so the test holds under any
        ' culture.
        Dim separator As String = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        ' Against limits of -10 to 10, "10" shows the upper bound is inclusive, "-5" is refused
        ' though it is in range, and "5 " and "abc" fail on their characters.
        Dim entries As String() = {"5" & separator & "5", "10", "-5", "5 ", "10" & separator & "5", "abc", ""}
        Dim enabled As New List(Of Boolean)
        Dim dialog As New frmInputSingle
        AddHandler dialog.Shown, Sub()
                                     For Each entry As String In entries
                                         dialog.txtWiderstand.Text = entry
                                         ' Enabled is read right after each Text assignment, so
                                         ' the test relies on the button state updating as soon as
                                         ' the text changes.
                                         enabled.Add(dialog.btnOk.Enabled)
                                     Next
                                     dialog.txtWiderstand.Text = "7" & separator & "25"
                                     dialog.btnOk.PerformClick()
                                 End Sub
        Dim value As Single

        Assert.True(dialog.OfDialog(-10, 10, value))

        Assert.Equal(7.25F, value)
        Assert.Equal({True, True, False, False, False, False, False}, enabled.ToArray())
    End Sub

    <Fact>
    Public Sub ClosingWithoutOkReturnsFalseAndKeepsTheValue()
        Dim dialog As New frmInputSingle
        AddHandler dialog.Shown, Sub()
                                     dialog.txtWiderstand.Text = "5"
                                     dialog.Close()
                                 End Sub
        Dim value As Single = 3

        ' The ByRef value is written only when OK is pressed, so closing leaves 3 in place.
        Assert.False(dialog.OfDialog(1, 10, value))

        Assert.Equal(3.0F, value)
    End Sub

End Class
