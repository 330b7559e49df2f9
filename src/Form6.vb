''' <summary>
''' The version dialog: the program's name and version, and the firmware version it expects.
''' </summary>
Public Class Form6

    Private Sub Form6_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Label1.Text = My.Application.Info.ProductName & " Version " & My.Application.Info.Version.ToString() _
            & vbNewLine & "Firmware Version " & MainForm.FirmwareVer.ToString("0.00")
    End Sub

End Class
