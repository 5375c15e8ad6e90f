''' <summary>
''' Asks for a new name; TextBox1 holds it, OK or Enter accepts and Cancel or Escape cancels.
''' </summary>
Friend Class RenameCarWindow
    Inherits Form

    Friend WithEvents TextBox1 As New TextBox With {.Location = New Point(12, 12), .Width = 260, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
    Friend WithEvents OKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(116, 42), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    ''' <summary>
    ''' Named CancelButton2 because the form's own CancelButton property is set to it below.
    ''' </summary>
    Friend WithEvents CancelButton2 As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(197, 42), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        ' A width of 284 leaves 12-pixel margins: the text box spans 12 to 272, and Cancel at 197
        ' with the default 75-pixel button width also ends at 272.
        ClientSize = New Size(284, 77)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange({TextBox1, OKButton, CancelButton2})
        ' Together with the buttons' DialogResult values, Enter and Escape close a modal
        ' ShowDialog with OK or Cancel.
        AcceptButton = OKButton
        CancelButton = CancelButton2
    End Sub
End Class
