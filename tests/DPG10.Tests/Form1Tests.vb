Imports App.Shared
Imports DPG10Lib

Public Class Form1Tests

    <Fact>
    Public Sub TheLabelsShowBitsZeroToThreeAndClosingWithoutOkReturnsFalse()
        Dim handle As IntPtr
        Assert.Equal(0, BoardDriver.FB_Open(handle))
        ' &H35 is binary 00110101, so bits zero to three read 1, 0, 1, 0, which matches the
        ' expected label texts.
        Funct.DLLWriteToBoard(handle, &HFF, &H35)
        Dim shown As String() = Nothing
        Dim form As New Form1
        ' RunForm blocks until the form closes, so the labels are read and the form is closed from
        ' inside Shown.
        AddHandler form.Shown, Sub()
                                   shown = {form.Lbl0.Text, form.Lbl1.Text, form.Lbl2.Text, form.Lbl3.Text}
                                   form.Close()
                               End Sub

        Assert.False(form.RunForm(handle))

        Assert.Equal({"1", "0", "1", "0"}, shown)
        BoardDriver.FB_Close(handle)
    End Sub

End Class
