''' <summary>
''' Dialog form whose only shown handler closes it with an OK result.
''' </summary>
Public Class OffsetWindow

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' On a modal form, setting DialogResult closes it and returns OK from ShowDialog.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
