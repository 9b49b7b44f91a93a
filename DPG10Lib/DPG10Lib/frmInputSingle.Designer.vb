Namespace DPG10Lib
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class frmInputSingle
        Inherits System.Windows.Forms.Form

        'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        'Wird vom Windows Form-Designer benötigt.
        Private components As System.ComponentModel.IContainer

        'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
        'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
        'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.Label1 = New System.Windows.Forms.Label
            Me.txtWiderstand = New System.Windows.Forms.TextBox
            Me.Label2 = New System.Windows.Forms.Label
            Me.Label3 = New System.Windows.Forms.Label
            Me.btnOk = New System.Windows.Forms.Button
            Me.SuspendLayout()
            '
            'Label1
            '
            Me.Label1.AllowDrop = True
            Me.Label1.Location = New System.Drawing.Point(21, 23)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(511, 16)
            Me.Label1.TabIndex = 0
            Me.Label1.Text = "Spannung =  "
            '
            'txtWiderstand
            '
            Me.txtWiderstand.Location = New System.Drawing.Point(236, 68)
            Me.txtWiderstand.MaxLength = 6
            Me.txtWiderstand.Name = "txtWiderstand"
            Me.txtWiderstand.Size = New System.Drawing.Size(65, 23)
            Me.txtWiderstand.TabIndex = 1
            '
            'Label2
            '
            Me.Label2.AllowDrop = True
            Me.Label2.Location = New System.Drawing.Point(157, 71)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(73, 16)
            Me.Label2.TabIndex = 2
            Me.Label2.Text = "Messwert ="
            '
            'Label3
            '
            Me.Label3.AllowDrop = True
            Me.Label3.Location = New System.Drawing.Point(307, 71)
            Me.Label3.Name = "Label3"
            Me.Label3.Size = New System.Drawing.Size(35, 16)
            Me.Label3.TabIndex = 3
            Me.Label3.Text = "[ mV ]"
            '
            'btnOk
            '
            Me.btnOk.Enabled = False
            Me.btnOk.Location = New System.Drawing.Point(217, 119)
            Me.btnOk.Name = "btnOk"
            Me.btnOk.Size = New System.Drawing.Size(105, 32)
            Me.btnOk.TabIndex = 4
            Me.btnOk.Text = "Ok"
            Me.btnOk.UseVisualStyleBackColor = True
            '
            'frmInputSingle
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(544, 181)
            Me.Controls.Add(Me.btnOk)
            Me.Controls.Add(Me.Label3)
            Me.Controls.Add(Me.Label2)
            Me.Controls.Add(Me.txtWiderstand)
            Me.Controls.Add(Me.Label1)
            Me.Font = New System.Drawing.Font("Courier New", 9.75!)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmInputSingle"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents txtWiderstand As System.Windows.Forms.TextBox
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label
        Friend WithEvents btnOk As System.Windows.Forms.Button
    End Class
End Namespace
