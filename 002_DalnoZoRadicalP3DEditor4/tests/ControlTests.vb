Imports DalnoZo.Radical
Imports DalnoZo.Radical.P3DEditor4
Imports SlimDX

''' <summary>
''' The editor's small controls: the update lock, the number boxes, the vector and matrix editors,
''' the colour picker and the image panel.
''' </summary>
Public Class ControlTests
    ''' <summary>
    ''' "2.50" is taken as 2.5, while "2.5x" is not a number and leaves the value at 2.5.
    ''' UpdateValue then rewrites the text from the value as "2.5". ValueChanged fires once, for the
    ''' first text only.
    ''' </summary>
    <Fact>
    Public Sub TypingANumberTakesItAndUpdateValueDropsTheRest()
        RunOnUIThread(Sub()
                          Dim Box As New NumericTextBox, Raised As Integer = 0
                          AddHandler Box.ValueChanged, Sub() Raised += 1
                          Box.Text = "2.50"
                          Box.Text = "2.5x"
                          Assert.Equal(2.5D, Box.Value)
                          Box.UpdateValue(False)
                          Assert.Equal("2.5", Box.Text)
                          Assert.Equal(1, Raised)
                      End Sub)
    End Sub

    <Fact>
    Public Sub ACancelledTypedNumberKeepsTheOldValue()
        RunOnUIThread(Sub()
                          ' Value is set to 4 before any handler is attached, so that change is
                          ' not counted.
                          Dim Box As New NumericTextBox With {.Value = 4}, Raised As Integer = 0
                          ' The handler vetoes any value of 0 or less through its ByRef Cancel. So
                          ' "0" leaves 4 and raises nothing, while "0.5" goes through and raises
                          ' the one counted event.
                          AddHandler Box.ValueChange, Sub(sender As NumericTextBox, ByRef Value As Decimal, ByRef Cancel As Boolean) Cancel = Value <= 0
                          AddHandler Box.ValueChanged, Sub() Raised += 1
                          Box.Text = "0"
                          Assert.Equal(4D, Box.Value)
                          Box.Text = "0.5"
                          Assert.Equal(0.5D, Box.Value)
                          Assert.Equal(1, Raised)
                      End Sub)
    End Sub

    <Fact>
    Public Sub HexTextBoxShowsAndTakesHex()
        RunOnUIThread(Sub()
                          ' 255 shows as "0xFF", with a 0x prefix and capital digits. "0x10" is
                          ' taken as 16, and "0xZ", which is not hex, leaves 16.
                          Dim Box As New HexTextBox With {.Value = 255}
                          Assert.Equal("0xFF", Box.Text)
                          Box.Text = "0x10"
                          Box.Text = "0xZ"
                          Assert.Equal(16D, Box.Value)
                      End Sub)
    End Sub

    ''' <summary>
    ''' A new editor shows Z. Hiding Z takes a row off its height, and showing W with Z back adds a
    ''' row of the same height, so Height - Three equals Three - Two.
    ''' </summary>
    <Fact>
    Public Sub VectorEditorGrowsAndShrinksByARowWithZAndW()
        RunOnUIThread(Sub()
                          Dim Editor As New VectorEditor
                          Dim Three As Integer = Editor.Height
                          Editor.Z = False
                          Dim Two As Integer = Editor.Height
                          Editor.Z = True
                          Editor.W = True
                          Assert.True(Two < Three)
                          Assert.Equal(Three - Two, Editor.Height - Three)
                      End Sub)
    End Sub

    <Fact>
    Public Sub VectorEditorChangesOnlyTheTypedComponentAndRaisesOncePerChange()
        RunOnUIThread(Sub()
                          Dim Editor As New VectorEditor, Raised As Integer = 0
                          AddHandler Editor.ValueChanged, Sub() Raised += 1
                          ' 1.00000012 needs more digits than the boxes show, and must survive.
                          Editor.Value = New Vector4(1.00000012F, 2, 3, 0)
                          ' Box 1 is Y. Typing there must leave X unchanged even though the boxes
                          ' show it with fewer digits. ValueChanged fires once for setting Value
                          ' and once for the typed text.
                          Boxes(Editor)(1).Text = "7"
                          Assert.Equal(New Vector4(1.00000012F, 7, 3, 0), Editor.Value)
                          Assert.Equal(2, Raised)
                      End Sub)
    End Sub

    <Fact>
    Public Sub MatrixEditorShowsItsRowsInTheBoxes()
        RunOnUIThread(Sub()
                          Dim Editor As New MatrixEditor With {.Value = Matrix.Identity}
                          ' MatrixEditor's boxes run row by row, four to a row, so box 12 is row 4
                          ' column 1, M41. The first six boxes of the identity read 1 0 0 0, then
                          ' 0 1.
                          Boxes(Editor)(12).Text = "5"
                          Assert.Equal({"1", "0", "0", "0", "0", "1"}, Boxes(Editor).Take(6).Select(Function(Box) Box.Text))
                          Assert.Equal(5.0F, Editor.Value.M41)
                          Dim Editor2 As New MatrixEditor2 With {.Value = {New Vector3(1, 2, 3), New Vector3(4, 5, 6), New Vector3(7, 8, 9)}}
                          ' MatrixEditor2 has three boxes per row, so box 5 is the Z of row 1
                          ' counting from 0: (4,5,6) becomes (4,5,-6).
                          Boxes(Editor2)(5).Text = "-6"
                          Assert.Equal(New Vector3(4, 5, -6), Editor2.Value(1))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ColourPickerAlphaBoxTakesOnlyZeroTo255()
        RunOnUIThread(Sub()
                          ' With Alpha on, the picker's alpha box is its only NumericTextBox,
                          ' hence Single. The colour is set before the handler is attached, so it
                          ' is not counted.
                          Dim Picker As New ColourPicker With {.Alpha = True, .Colour = Drawing.Color.FromArgb(255, 10, 20, 30)}, Raised As Integer = 0
                          AddHandler Picker.ColourChanged, Sub() Raised += 1
                          Dim AlphaBox As NumericTextBox = Boxes(Picker).Single()
                          AlphaBox.Text = "128"
                          ' "300" is outside 0 to 255 and is refused, leaving alpha 128 and a
                          ' single ColourChanged. Colours are compared by ToArgb because Color
                          ' equality also compares names and how the colour was made.
                          AlphaBox.Text = "300"
                          Assert.Equal(Drawing.Color.FromArgb(128, 10, 20, 30).ToArgb(), Picker.Colour.ToArgb())
                          Assert.Equal(1, Raised)
                      End Sub)
    End Sub

    ''' <summary>
    ''' Calls the protected mouse handlers directly: a left-button press at FromPoint, then a move
    ''' to ToPoint with the button still down and no release.
    ''' </summary>
    Private Class DragPanel
        Inherits DraggableScrollableImagePanel

        Public Sub Drag(FromPoint As Drawing.Point, ToPoint As Drawing.Point)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, FromPoint.X, FromPoint.Y, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, ToPoint.X, ToPoint.Y, 0))
        End Sub
    End Class

    ''' <summary>
    ''' The 40 by 40 panel over a 100 by 60 image can scroll 0 to 60 across and 0 to 20 down.
    ''' Dragging from (30,30) to (10,20) moves the pointer by (-20,-10) and the scroll position by
    ''' (20,10), opposite to the pointer. The second drag moves by (-130,70), past both limits, so
    ''' it is clamped to (60,0).
    ''' </summary>
    <Fact>
    Public Sub DraggingScrollsTheImageWithinItsEdges()
        RunOnUIThread(Sub()
                          Using Panel As New DragPanel With {.Size = New Drawing.Size(40, 40), .Image = New Drawing.Bitmap(100, 60)}
                              Panel.Drag(New Drawing.Point(30, 30), New Drawing.Point(10, 20))
                              Assert.Equal(New Drawing.Point(20, 10), Panel.ScrollPosition)
                              Panel.Drag(New Drawing.Point(30, 30), New Drawing.Point(-100, 100))
                              Assert.Equal(New Drawing.Point(60, 0), Panel.ScrollPosition)
                          End Using
                      End Sub)
    End Sub
End Class
