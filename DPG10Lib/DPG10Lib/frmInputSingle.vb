' Modal dialog that asks for one Single within inclusive limits. OfDialog stores the limits, fills
' the prompt labels and shows the form. Each text change re-parses the box into mInput and enables
' OK only for a valid in-range number. The OK click marks acceptance so OfDialog can hand mInput
' back.
Option Compare Text

Namespace DPG10Lib
    Public Class frmInputSingle

        Private mOkClicked As Boolean
        Private mInput As Single
        Private mLowerLimit As Single, mUpperLimit As Single
        Private mFlag As Boolean

        Friend Function OfDialog(ByVal pLowerLimit As Single, _
                                 ByVal pUpperLimit As Single, _
                                 ByRef pResultPar As Single) As Boolean

            mLowerLimit = pLowerLimit
            mUpperLimit = pUpperLimit

            ' The designer text of Label1 serves as the format string, so its {0} and {1}
            ' placeholders receive the lower and upper limit.
            Label1.Text = String.Format(Label1.Text, New String() {CStr(pLowerLimit), CStr(pUpperLimit)})
            Label2.Text = String.Format(Label2.Text)

            ShowDialog()

            ' mOkClicked is set only by the OK click; closing the window any other way returns False
            ' and leaves pResultPar unchanged.
            If mOkClicked Then
                pResultPar = mInput
            End If
            Return mOkClicked
        End Function

        Private Sub btnOk_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnOk.Click
            mOkClicked = True
            Close()
        End Sub

        Private Sub txtWiderstand_TextChanged(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs) Handles txtWiderstand.TextChanged
            If ParseSingle(txtWiderstand.Text, mInput) Then
                With txtWiderstand
                    For ndx As Int32 = 0 To .Text.Length - 1
                        ' Text that TryParse accepts but that holds anything other than digits and
                        ' the decimal separator still disables OK, so "-3" or "1e2" is refused.
                        If Not ("0" <= CStr(.Text.Chars(ndx)) And CStr(.Text.Chars(ndx)) <= "9" Or _
                                CStr(.Text.Chars(ndx)) = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) Then
                            btnOk.Enabled = False
                            Exit Sub
                        End If
                    Next
                End With

                ' Both bounds are inclusive: with limits 0 and 10, the text "10" enables OK.
                btnOk.Enabled = mLowerLimit <= mInput And mInput <= mUpperLimit
            Else
                btnOk.Enabled = False
            End If

        End Sub

        Private Function ParseSingle(ByVal text As String, ByRef value As Single) As Boolean
            Return Single.TryParse(text, value)
        End Function

    End Class
End Namespace
