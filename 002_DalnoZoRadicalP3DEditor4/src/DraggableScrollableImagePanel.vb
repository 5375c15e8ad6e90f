''' <summary>
''' Shows an Image at its own size; the user drags it with the left mouse button to scroll. An
''' image smaller than the panel is centred; Dark gives a dark background.
''' </summary>
Public Class DraggableScrollableImagePanel
    Inherits Panel

    Private _Image As Bitmap
    Private _ScrollPosition As Point
    Private _Dark As Boolean
    Private DragStart As Point, DragScroll As Point

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Public Property Image As Bitmap
        Get
            Return _Image
        End Get
        Set(NewImage As Bitmap)
            _Image = NewImage
            ScrollPosition = _ScrollPosition
        End Set
    End Property

    ''' <summary>
    ''' The image pixel shown at the panel's top left corner; it is kept within what can be
    ''' scrolled.
    ''' </summary>
    Public Property ScrollPosition As Point
        Get
            Return _ScrollPosition
        End Get
        Set(Position As Point)
            Dim Range As Size = If(_Image Is Nothing, Size.Empty, _Image.Size - ClientSize)
            _ScrollPosition = New Point(Math.Max(0, Math.Min(Range.Width, Position.X)), Math.Max(0, Math.Min(Range.Height, Position.Y)))
            Invalidate()
        End Set
    End Property

    Public Property Dark As Boolean
        Get
            Return _Dark
        End Get
        Set(IsDark As Boolean)
            _Dark = IsDark
            BackColor = If(IsDark, Color.FromArgb(32, 32, 32), SystemColors.Control)
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _Image Is Nothing Then Return
        Dim X As Integer = If(_Image.Width < ClientSize.Width, (ClientSize.Width - _Image.Width) \ 2, -_ScrollPosition.X)
        Dim Y As Integer = If(_Image.Height < ClientSize.Height, (ClientSize.Height - _Image.Height) \ 2, -_ScrollPosition.Y)
        e.Graphics.DrawImage(_Image, X, Y, _Image.Width, _Image.Height)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        DragStart = e.Location
        DragScroll = _ScrollPosition
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then ScrollPosition = DragScroll + New Size(DragStart.X - e.X, DragStart.Y - e.Y)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ScrollPosition = _ScrollPosition
    End Sub
End Class
