''' <summary>
''' Chooses the target drive, FDS or MZ. OK stores the choice in MainForm.Target.
''' </summary>
Public Class TargetSelectForm

    Private Sub TargetSelectForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        FDSButton.Checked = (MainForm.Target = MainForm.FDS)
        MZButton.Checked = (MainForm.Target = MainForm.MZ)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If MZButton.Checked Then
            MainForm.Target = MainForm.MZ
        Else
            MainForm.Target = MainForm.FDS
        End If
    End Sub

End Class
