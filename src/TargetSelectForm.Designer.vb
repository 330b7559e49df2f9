<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TargetSelectForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FDSButton = New System.Windows.Forms.RadioButton()
        Me.MZButton = New System.Windows.Forms.RadioButton()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'FDSButton
        '
        Me.FDSButton.AutoSize = True
        Me.FDSButton.Location = New System.Drawing.Point(20, 16)
        Me.FDSButton.Name = "FDSButton"
        Me.FDSButton.TabIndex = 0
        Me.FDSButton.Text = "FDS"
        '
        'MZButton
        '
        Me.MZButton.AutoSize = True
        Me.MZButton.Location = New System.Drawing.Point(20, 44)
        Me.MZButton.Name = "MZButton"
        Me.MZButton.TabIndex = 1
        Me.MZButton.Text = "MZ"
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(120, 28)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 2
        Me.OK_Button.Text = "OK"
        '
        'TargetSelectForm
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(216, 80)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.MZButton)
        Me.Controls.Add(Me.FDSButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TargetSelectForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Target"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FDSButton As System.Windows.Forms.RadioButton
    Friend WithEvents MZButton As System.Windows.Forms.RadioButton
    Friend WithEvents OK_Button As System.Windows.Forms.Button
End Class
