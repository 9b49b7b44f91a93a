Namespace DPG10Lib
Public Class Form1

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Private b As Byte
    Private hDLL As IntPtr
    Private res As Boolean
    Private Sub SetLeds()
        ' Bits 0 to 3 of b map to Lbl0 to Lbl3, so b = 5 shows 1, 0, 1, 0. Higher bits are never
        ' shown.
        If b And 1 Then
            Lbl0.Text = "1"
        Else
            Lbl0.Text = "0"
        End If
        If b And 2 Then
            Lbl1.Text = "1"
        Else
            Lbl1.Text = "0"
        End If
        If b And 4 Then
            Lbl2.Text = "1"
        Else
            Lbl2.Text = "0"
        End If
        If b And 8 Then
            Lbl3.Text = "1"
        Else
            Lbl3.Text = "0"
        End If


    End Sub

    Public Function RunForm(ByRef pHandle As IntPtr) As Boolean
        ' The handle is kept so the button handlers can reach the board while the dialog is open.
        hDLL = pHandle
        'Read out the current state of the Leds
        Funct.DLLReadFromBoard(pHandle, b)

        'Write the state into the new Form
        SetLeds()

        ' This blocks until the dialog closes.
        Me.ShowDialog()
        ' res stays False unless BtnOk was clicked, because it is only set there.
        Return res
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Funct.DLLWriteToBoard(hDLL, 1, 0)
        ' Wait one second before reading the state back.
        Funct.Sleep(1000)
        'Read out the current state of the Leds
        Funct.DLLReadFromBoard(hDLL, b)

        'Write the state into the new Form
        SetLeds()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Funct.DLLWriteToBoard(hDLL, 1, 1)
        Funct.Sleep(1000)
        'Read out the current state of the Leds
        Funct.DLLReadFromBoard(hDLL, b)

        'Write the state into the new Form
        SetLeds()
    End Sub

    Private Sub BtnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOk.Click
        res = True
        Me.Close()
    End Sub
End Class
End Namespace
