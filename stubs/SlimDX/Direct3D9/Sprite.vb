' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Drawing

Namespace SlimDX.Direct3D9

    Public Class Sprite
        Implements IDisposable

        Public Sub New(ByVal Device As Device)
        End Sub

        Public Sub Begin(ByVal Flags As SpriteFlags)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub OnLostDevice()
        End Sub

        Public Sub OnResetDevice()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' Text is measured with System.Drawing so that layouts get plausible sizes; nothing is drawn.
    Public Class Font
        Implements IDisposable

        Private ReadOnly DrawingFont As System.Drawing.Font

        Public Sub New(ByVal Device As Device, ByVal Font As System.Drawing.Font)
            DrawingFont = Font
        End Sub

        ''' <summary>
        ''' Format and the sprite are ignored, so wrapping or alignment flags never change the size,
        ''' unlike SlimDX, whose measuring honours the format flags.
        ''' </summary>
        Public Function MeasureString(ByVal Sprite As Sprite, ByVal Text As String, ByVal Format As DrawTextFormat) As Rectangle
            Using Image As New Bitmap(1, 1), Canvas As Graphics = Graphics.FromImage(Image)
                Dim Size As SizeF = Canvas.MeasureString(Text, DrawingFont)
                Return New Rectangle(0, 0, CInt(Math.Ceiling(Size.Width)), CInt(Math.Ceiling(Size.Height)))
            End Using
        End Function

        Public Sub DrawString(ByVal Sprite As Sprite, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Color As Integer)
        End Sub

        Public Sub OnLostDevice()
        End Sub

        Public Sub OnResetDevice()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
