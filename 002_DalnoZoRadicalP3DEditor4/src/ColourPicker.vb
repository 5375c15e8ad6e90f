''' <summary>
''' Picks a Colour: a swatch, a button that opens a ColorDialog and, when Alpha is on, a number box
''' for the alpha (0 to 255). Dark draws the swatch over black instead of white, which shows
''' through a translucent colour.
''' </summary>
Public Class ColourPicker
    Inherits UserControl

    Private _Colour As Color = Color.White
    Private _Alpha As Boolean
    Private _Dark As Boolean
    Private ReadOnly Setting As New UpdateLock
    Private ReadOnly Swatch As New Panel With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly AlphaBox As New NumericTextBox With {.Dock = DockStyle.Right, .Width = 50, .Value = 255, .Visible = False}
    ' A small font lets Mono draw the button's text at the designers' height of 20.
    Private ReadOnly PickButton As New Button With {.Dock = DockStyle.Right, .Width = 30, .Text = "...", .Font = New Font(DefaultFont.FontFamily, 6.5F)}

    Public Event ColourChanged(sender As ColourPicker)

    Public Sub New()
        Height = 20
        ' Docking starts from the last control added: the button is rightmost, the swatch fills the rest.
        Controls.AddRange({Swatch, AlphaBox, PickButton})
        AddHandler Swatch.Paint, AddressOf Swatch_Paint
        AddHandler AlphaBox.ValueChange, AddressOf AlphaBox_ValueChange
        AddHandler AlphaBox.ValueChanged, AddressOf AlphaBox_ValueChanged
        AddHandler PickButton.Click, AddressOf PickButton_Click
    End Sub

    ''' <summary>
    ''' Setting it raises ColourChanged when the ARGB value differs.
    ''' </summary>
    Public Property Colour As Color
        Get
            Return _Colour
        End Get
        Set(NewColour As Color)
            Dim Changed As Boolean = NewColour.ToArgb() <> _Colour.ToArgb()
            _Colour = NewColour
            Setting.Lock()
            Try
                AlphaBox.Value = NewColour.A
            Finally
                Setting.Unlock()
            End Try
            Swatch.Invalidate()
            If Changed Then RaiseEvent ColourChanged(Me)
        End Set
    End Property

    Public Property Alpha As Boolean
        Get
            Return _Alpha
        End Get
        Set(Show As Boolean)
            _Alpha = Show
            AlphaBox.Visible = Show
            Swatch.Invalidate()
        End Set
    End Property

    Public Property Dark As Boolean
        Get
            Return _Dark
        End Get
        Set(IsDark As Boolean)
            _Dark = IsDark
            Swatch.Invalidate()
        End Set
    End Property

    Private Sub Swatch_Paint(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(If(_Dark, Color.Black, Color.White))
        Using Brush As New SolidBrush(If(_Alpha, _Colour, Color.FromArgb(255, _Colour)))
            e.Graphics.FillRectangle(Brush, Swatch.ClientRectangle)
        End Using
    End Sub

    Private Sub AlphaBox_ValueChange(sender As NumericTextBox, ByRef Value As Decimal, ByRef Cancel As Boolean)
        Cancel = Value < 0 OrElse Value > 255 OrElse Value <> Decimal.Truncate(Value)
    End Sub

    Private Sub AlphaBox_ValueChanged(sender As NumericTextBox)
        If Not Setting.IsLocked Then Colour = Color.FromArgb(CInt(AlphaBox.Value), _Colour)
    End Sub

    ''' <summary>
    ''' The dialog picks the red, green and blue; the alpha is kept.
    ''' </summary>
    Private Sub PickButton_Click(sender As Object, e As EventArgs)
        Using Dialog As New ColorDialog With {.Color = _Colour, .FullOpen = True}
            If Dialog.ShowDialog(Me) = DialogResult.OK Then Colour = Color.FromArgb(_Colour.A, Dialog.Color)
        End Using
    End Sub
End Class
