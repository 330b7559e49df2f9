<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmulationForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.open_file = New System.Windows.Forms.Button
        Me.change_disk = New System.Windows.Forms.Button
        Me.close_emu = New System.Windows.Forms.Button
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.set_eject = New System.Windows.Forms.Button
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.save_file = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.MakeBlank = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'open_file
        '
        Me.open_file.Location = New System.Drawing.Point(376, 12)
        Me.open_file.Name = "open_file"
        Me.open_file.Size = New System.Drawing.Size(36, 23)
        Me.open_file.TabIndex = 0
        Me.open_file.Text = ". . ."
        Me.open_file.UseVisualStyleBackColor = True
        '
        'change_disk
        '
        Me.change_disk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.change_disk.Location = New System.Drawing.Point(93, 47)
        Me.change_disk.Name = "change_disk"
        Me.change_disk.Size = New System.Drawing.Size(75, 23)
        Me.change_disk.TabIndex = 1
        Me.change_disk.Text = "ChangeDisk"
        Me.change_disk.UseVisualStyleBackColor = True
        '
        'close_emu
        '
        Me.close_emu.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.close_emu.Location = New System.Drawing.Point(336, 47)
        Me.close_emu.Name = "close_emu"
        Me.close_emu.Size = New System.Drawing.Size(75, 23)
        Me.close_emu.TabIndex = 2
        Me.close_emu.Text = "Close"
        Me.close_emu.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(74, 14)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(300, 19)
        Me.TextBox1.TabIndex = 3
        '
        'set_eject
        '
        Me.set_eject.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.set_eject.Location = New System.Drawing.Point(12, 47)
        Me.set_eject.Name = "set_eject"
        Me.set_eject.Size = New System.Drawing.Size(75, 23)
        Me.set_eject.TabIndex = 4
        Me.set_eject.Text = "Set"
        Me.set_eject.UseVisualStyleBackColor = True
        '
        'BackgroundWorker1
        '
        '
        'save_file
        '
        Me.save_file.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.save_file.Location = New System.Drawing.Point(174, 47)
        Me.save_file.Name = "save_file"
        Me.save_file.Size = New System.Drawing.Size(75, 23)
        Me.save_file.TabIndex = 7
        Me.save_file.Text = "Save"
        Me.save_file.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(10, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 12)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Image File"
        '
        'MakeBlank
        '
        Me.MakeBlank.Location = New System.Drawing.Point(255, 47)
        Me.MakeBlank.Name = "MakeBlank"
        Me.MakeBlank.Size = New System.Drawing.Size(75, 23)
        Me.MakeBlank.TabIndex = 9
        Me.MakeBlank.Text = "MakeBlank"
        Me.MakeBlank.UseVisualStyleBackColor = True
        '
        'EmulationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 82)
        Me.Controls.Add(Me.MakeBlank)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.save_file)
        Me.Controls.Add(Me.set_eject)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.close_emu)
        Me.Controls.Add(Me.change_disk)
        Me.Controls.Add(Me.open_file)
        Me.Name = "EmulationForm"
        Me.Text = "DriveEmulation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents open_file As System.Windows.Forms.Button
    Friend WithEvents change_disk As System.Windows.Forms.Button
    Friend WithEvents close_emu As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents set_eject As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents save_file As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents MakeBlank As System.Windows.Forms.Button
End Class
