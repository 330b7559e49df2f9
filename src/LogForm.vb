''' <summary>
''' The log window. MainForm owns it and appends every log line to TextBox1.
''' </summary>
Public Class LogForm

    Private Sub LogForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Stands to the right of its owner, so none of the owner's buttons, nor the forms that
        ' dock below it, are covered.
        If Me.Owner IsNot Nothing Then
            Me.Location = New Point(Me.Owner.Right, Me.Owner.Top)
        End If
    End Sub

End Class
