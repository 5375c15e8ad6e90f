Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' A bitmap's pixels locked as 32-bit ARGB (bytes B, G, R, A) until Dispose unlocks them.
''' </summary>
Friend Class BitmapLock
    Implements IDisposable

    Private ReadOnly Bitmap As Bitmap
    Private ReadOnly Data As BitmapData

    Public Sub New(Bitmap As Bitmap, Mode As ImageLockMode)
        Me.Bitmap = Bitmap
        Data = Bitmap.LockBits(New Rectangle(0, 0, Bitmap.Width, Bitmap.Height), Mode, PixelFormat.Format32bppArgb)
    End Sub

    ''' <summary>
    ''' Writes Count pixels, 4 bytes each from Bytes at Offset, from pixel (X, Y) on along its row.
    ''' </summary>
    Public Sub SetData(X As Integer, Y As Integer, Bytes As Byte(), Offset As Integer, Count As Integer)
        Marshal.Copy(Bytes, Offset, IntPtr.Add(Data.Scan0, Y * Data.Stride + X * 4), Count * 4)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Bitmap.UnlockBits(Data)
    End Sub
End Class
