''' <summary>
''' Asks for the model viewer's size in pixels: NumericUpDown1 is the width, NumericUpDown2 the
''' height. It is in the root namespace so that it, not Direct3D's Viewport, is found by name.
''' </summary>
Friend Class Viewport
    Inherits Form

    Friend WithEvents NumericUpDown1 As New NumericUpDown With {.Minimum = 1, .Width = 80}
    Friend WithEvents NumericUpDown2 As New NumericUpDown With {.Minimum = 1, .Width = 80}

    Public Sub New()
        Text = "Viewport"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim OKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim CancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim Table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        Table.Controls.AddRange({New Label With {.Text = "Width:", .AutoSize = True, .Anchor = AnchorStyles.Left}, NumericUpDown1,
                                 New Label With {.Text = "Height:", .AutoSize = True, .Anchor = AnchorStyles.Left}, NumericUpDown2,
                                 OKButton, CancelButton})
        Controls.Add(Table)
        AcceptButton = OKButton
        Me.CancelButton = CancelButton
    End Sub
End Class
