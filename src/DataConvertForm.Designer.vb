<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataConvertForm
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
        Me.RawToFDS = New System.Windows.Forms.Button
        Me.FDSToRaw = New System.Windows.Forms.Button
        Me.MergeFDS = New System.Windows.Forms.Button
        Me.SplitFDS = New System.Windows.Forms.Button
        Me.RawToQDF = New System.Windows.Forms.Button
        Me.QDFToRaw = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'RawToFDS
        '
        Me.RawToFDS.Location = New System.Drawing.Point(12, 12)
        Me.RawToFDS.Name = "RawToFDS"
        Me.RawToFDS.Size = New System.Drawing.Size(85, 23)
        Me.RawToFDS.TabIndex = 0
        Me.RawToFDS.Text = "Raw→FDS"
        Me.RawToFDS.UseVisualStyleBackColor = True
        '
        'FDSToRaw
        '
        Me.FDSToRaw.Location = New System.Drawing.Point(117, 12)
        Me.FDSToRaw.Name = "FDSToRaw"
        Me.FDSToRaw.Size = New System.Drawing.Size(85, 23)
        Me.FDSToRaw.TabIndex = 1
        Me.FDSToRaw.Text = "FDS→Raw"
        Me.FDSToRaw.UseVisualStyleBackColor = True
        '
        'MergeFDS
        '
        Me.MergeFDS.Location = New System.Drawing.Point(222, 12)
        Me.MergeFDS.Name = "MergeFDS"
        Me.MergeFDS.Size = New System.Drawing.Size(85, 23)
        Me.MergeFDS.TabIndex = 2
        Me.MergeFDS.Text = "MergeFDS"
        Me.MergeFDS.UseVisualStyleBackColor = True
        '
        'SplitFDS
        '
        Me.SplitFDS.Location = New System.Drawing.Point(327, 12)
        Me.SplitFDS.Name = "SplitFDS"
        Me.SplitFDS.Size = New System.Drawing.Size(85, 23)
        Me.SplitFDS.TabIndex = 3
        Me.SplitFDS.Text = "SplitFDS"
        Me.SplitFDS.UseVisualStyleBackColor = True
        '
        'RawToQDF
        '
        Me.RawToQDF.Location = New System.Drawing.Point(12, 45)
        Me.RawToQDF.Name = "RawToQDF"
        Me.RawToQDF.Size = New System.Drawing.Size(85, 23)
        Me.RawToQDF.TabIndex = 4
        Me.RawToQDF.Text = "Raw→QDF"
        Me.RawToQDF.UseVisualStyleBackColor = True
        '
        'QDFToRaw
        '
        Me.QDFToRaw.Location = New System.Drawing.Point(117, 45)
        Me.QDFToRaw.Name = "QDFToRaw"
        Me.QDFToRaw.Size = New System.Drawing.Size(85, 23)
        Me.QDFToRaw.TabIndex = 5
        Me.QDFToRaw.Text = "QDF→Raw"
        Me.QDFToRaw.UseVisualStyleBackColor = True
        '
        'DataConvertForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 82)
        Me.Controls.Add(Me.QDFToRaw)
        Me.Controls.Add(Me.RawToQDF)
        Me.Controls.Add(Me.SplitFDS)
        Me.Controls.Add(Me.MergeFDS)
        Me.Controls.Add(Me.FDSToRaw)
        Me.Controls.Add(Me.RawToFDS)
        Me.Name = "DataConvertForm"
        Me.Text = "DataConvert"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RawToFDS As System.Windows.Forms.Button
    Friend WithEvents FDSToRaw As System.Windows.Forms.Button
    Friend WithEvents MergeFDS As System.Windows.Forms.Button
    Friend WithEvents SplitFDS As System.Windows.Forms.Button
    Friend WithEvents RawToQDF As System.Windows.Forms.Button
    Friend WithEvents QDFToRaw As System.Windows.Forms.Button
End Class
