''' <summary>
''' The base of VectorEditor, MatrixEditor and MatrixEditor2: labelled rows of number boxes over a
''' grid of Singles. A Single keeps its exact value until its own box is typed in (the boxes show
''' only 7 digits).
''' </summary>
Public MustInherit Class NumberGridEditor
    Inherits UserControl

    Protected Const RowHeight As Integer = 24
    Private ReadOnly Labels As Label()
    Private ReadOnly Boxes As NumericTextBox(,)
    Private ReadOnly Values As Single(,)
    Private ReadOnly Shown As Boolean()
    Private ReadOnly LabelWidth As Integer
    Private ReadOnly Setting As New UpdateLock

    Protected Sub New(Rows As Integer, Columns As Integer, LabelWidth As Integer)
        SuspendLayout()
        Me.LabelWidth = LabelWidth
        Labels = New Label(Rows - 1) {}
        Boxes = New NumericTextBox(Rows - 1, Columns - 1) {}
        Values = New Single(Rows - 1, Columns - 1) {}
        Shown = Enumerable.Repeat(True, Rows).ToArray()
        For Row As Integer = 0 To Rows - 1
            Labels(Row) = New Label With {.TextAlign = ContentAlignment.MiddleLeft}
            Controls.Add(Labels(Row))
            For Column As Integer = 0 To Columns - 1
                Boxes(Row, Column) = New NumericTextBox With {.Tag = New Point(Column, Row)}
                AddHandler Boxes(Row, Column).ValueChanged, AddressOf Box_ValueChanged
                Controls.Add(Boxes(Row, Column))
            Next
        Next
        Height = Rows * RowHeight
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Raises the control's own ValueChanged event.
    ''' </summary>
    Protected MustOverride Sub RaiseValueChanged()

    Protected Function Cell(Row As Integer, Column As Integer) As Single
        Return Values(Row, Column)
    End Function

    ''' <summary>
    ''' Takes new values, row by row, and shows them; raises ValueChanged once if any differs.
    ''' </summary>
    Protected Sub SetValues(ParamArray NewValues As Single())
        Dim Changed As Boolean = False
        Setting.Lock()
        Try
            For i As Integer = 0 To NewValues.Length - 1
                Dim Row As Integer = i \ Values.GetLength(1), Column As Integer = i Mod Values.GetLength(1)
                Changed = Changed OrElse Not NewValues(i).Equals(Values(Row, Column))
                Values(Row, Column) = NewValues(i)
                ' Decimal holds no NaN or infinity, and nothing past about 7.9E+28.
                Boxes(Row, Column).Value = If(Single.IsNaN(NewValues(i)), 0D, CDec(Math.Max(-7.9E+28F, Math.Min(7.9E+28F, NewValues(i)))))
            Next
        Finally
            Setting.Unlock()
        End Try
        If Changed Then RaiseValueChanged()
    End Sub

    Protected Sub SetLabels(ParamArray Texts As String())
        For Row As Integer = 0 To Texts.Length - 1
            Labels(Row).Text = Texts(Row)
        Next
    End Sub

    ''' <summary>
    ''' The labels of the three axis rows: Y or Z is the up axis.
    ''' </summary>
    Protected Shared Function AxisLabels(YUp As Boolean) As String()
        Return {"X (right)", If(YUp, "Y (up)", "Y (front)"), If(YUp, "Z (front)", "Z (up)")}
    End Function

    ''' <summary>
    ''' Shows or hides a row; the control's Height follows the number of rows shown.
    ''' </summary>
    Protected Sub ShowRow(Row As Integer, Show As Boolean)
        Shown(Row) = Show
        Labels(Row).Visible = Show
        For Column As Integer = 0 To Boxes.GetLength(1) - 1
            Boxes(Row, Column).Visible = Show
        Next
        Height = Shown.Count(Function(S) S) * RowHeight
        PerformLayout()
    End Sub

    Protected Function IsRowShown(Row As Integer) As Boolean
        Return Shown(Row)
    End Function

    ''' <summary>
    ''' Commits what is typed in every box (see NumericTextBox.UpdateValue); Silent is not used.
    ''' </summary>
    Public Sub UpdateValue(Silent As Boolean)
        For Each Box As NumericTextBox In Boxes
            Box.UpdateValue(False)
        Next
    End Sub

    Private Sub Box_ValueChanged(sender As NumericTextBox)
        If Setting.IsLocked Then Return
        Dim Position As Point = sender.Tag
        Values(Position.Y, Position.X) = CSng(sender.Value)
        RaiseValueChanged()
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' UserControl's constructor lays out before the rows exist.
        If Boxes Is Nothing Then Return
        Dim Columns As Integer = Boxes.GetLength(1), Top As Integer = 0
        Dim BoxWidth As Integer = Math.Max(24, (ClientSize.Width - LabelWidth) \ Columns)
        For Row As Integer = 0 To Labels.Length - 1
            If Not Shown(Row) Then Continue For
            Labels(Row).SetBounds(0, Top, LabelWidth, RowHeight - 4)
            For Column As Integer = 0 To Columns - 1
                Boxes(Row, Column).SetBounds(LabelWidth + Column * BoxWidth, Top, BoxWidth - 4, RowHeight - 4)
            Next
            Top += RowHeight
        Next
    End Sub
End Class
