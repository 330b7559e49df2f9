<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.Init = New System.Windows.Forms.Button()
        Me.UpFW = New System.Windows.Forms.Button()
        Me.WD = New System.Windows.Forms.Button()
        Me.ConverData = New System.Windows.Forms.Button()
        Me.RD = New System.Windows.Forms.Button()
        Me.Reset = New System.Windows.Forms.Button()
        Me.Format = New System.Windows.Forms.Button()
        Me.Emulation = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ファイルToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.閉じるToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ヘルプToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.バージョン情報ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Init
        '
        Me.Init.Location = New System.Drawing.Point(23, 41)
        Me.Init.Name = "Init"
        Me.Init.Size = New System.Drawing.Size(82, 23)
        Me.Init.TabIndex = 8
        Me.Init.Text = "Init"
        Me.Init.UseVisualStyleBackColor = True
        '
        'UpFW
        '
        Me.UpFW.Location = New System.Drawing.Point(23, 76)
        Me.UpFW.Name = "UpFW"
        Me.UpFW.Size = New System.Drawing.Size(82, 23)
        Me.UpFW.TabIndex = 9
        Me.UpFW.Text = "Update FW"
        Me.UpFW.UseVisualStyleBackColor = True
        '
        'WD
        '
        Me.WD.Location = New System.Drawing.Point(219, 41)
        Me.WD.Name = "WD"
        Me.WD.Size = New System.Drawing.Size(82, 23)
        Me.WD.TabIndex = 10
        Me.WD.Text = "Write Disk"
        Me.WD.UseVisualStyleBackColor = True
        '
        'ConverData
        '
        Me.ConverData.Location = New System.Drawing.Point(317, 76)
        Me.ConverData.Name = "ConverData"
        Me.ConverData.Size = New System.Drawing.Size(82, 23)
        Me.ConverData.TabIndex = 11
        Me.ConverData.Text = "DataConvert"
        Me.ConverData.UseVisualStyleBackColor = True
        '
        'RD
        '
        Me.RD.Location = New System.Drawing.Point(121, 41)
        Me.RD.Name = "RD"
        Me.RD.Size = New System.Drawing.Size(82, 23)
        Me.RD.TabIndex = 12
        Me.RD.Text = "Read Disk"
        Me.RD.UseVisualStyleBackColor = True
        '
        'Reset
        '
        Me.Reset.Location = New System.Drawing.Point(121, 76)
        Me.Reset.Name = "Reset"
        Me.Reset.Size = New System.Drawing.Size(82, 23)
        Me.Reset.TabIndex = 24
        Me.Reset.Text = "Reset QDC"
        Me.Reset.UseVisualStyleBackColor = True
        '
        'Format
        '
        Me.Format.Location = New System.Drawing.Point(317, 41)
        Me.Format.Name = "Format"
        Me.Format.Size = New System.Drawing.Size(82, 23)
        Me.Format.TabIndex = 25
        Me.Format.Text = "Format Disk"
        Me.Format.UseVisualStyleBackColor = True
        '
        'Emulation
        '
        Me.Emulation.Location = New System.Drawing.Point(219, 76)
        Me.Emulation.Name = "Emulation"
        Me.Emulation.Size = New System.Drawing.Size(82, 23)
        Me.Emulation.TabIndex = 26
        Me.Emulation.Text = "Emulation"
        Me.Emulation.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.Menu
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ファイルToolStripMenuItem, Me.ヘルプToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(424, 26)
        Me.MenuStrip1.TabIndex = 28
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ファイルToolStripMenuItem
        '
        Me.ファイルToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.閉じるToolStripMenuItem})
        Me.ファイルToolStripMenuItem.Name = "ファイルToolStripMenuItem"
        Me.ファイルToolStripMenuItem.Size = New System.Drawing.Size(85, 22)
        Me.ファイルToolStripMenuItem.Text = "ファイル(&F)"
        '
        '閉じるToolStripMenuItem
        '
        Me.閉じるToolStripMenuItem.Name = "閉じるToolStripMenuItem"
        Me.閉じるToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.閉じるToolStripMenuItem.Text = "終了(&X)"
        '
        'ヘルプToolStripMenuItem
        '
        Me.ヘルプToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.バージョン情報ToolStripMenuItem})
        Me.ヘルプToolStripMenuItem.Name = "ヘルプToolStripMenuItem"
        Me.ヘルプToolStripMenuItem.Size = New System.Drawing.Size(75, 22)
        Me.ヘルプToolStripMenuItem.Text = "ヘルプ(&H)"
        '
        'バージョン情報ToolStripMenuItem
        '
        Me.バージョン情報ToolStripMenuItem.Name = "バージョン情報ToolStripMenuItem"
        Me.バージョン情報ToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.バージョン情報ToolStripMenuItem.Text = "バージョン情報(&A)"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ClientSize = New System.Drawing.Size(424, 112)
        Me.Controls.Add(Me.Emulation)
        Me.Controls.Add(Me.Format)
        Me.Controls.Add(Me.Reset)
        Me.Controls.Add(Me.RD)
        Me.Controls.Add(Me.ConverData)
        Me.Controls.Add(Me.WD)
        Me.Controls.Add(Me.UpFW)
        Me.Controls.Add(Me.Init)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MainForm"
        Me.Text = "QDC"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Init As System.Windows.Forms.Button
    Friend WithEvents UpFW As System.Windows.Forms.Button
    Friend WithEvents WD As System.Windows.Forms.Button
    Friend WithEvents ConverData As System.Windows.Forms.Button
    Friend WithEvents RD As System.Windows.Forms.Button
    Friend WithEvents Reset As System.Windows.Forms.Button
    Friend WithEvents Format As System.Windows.Forms.Button
    Friend WithEvents Emulation As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ファイルToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 閉じるToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ヘルプToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents バージョン情報ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
