' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.

Namespace SlimDX

    ' A stream over the locked pixels: reads and writes go straight into the owner's byte buffer.
    Public Class DataStream
        Inherits System.IO.MemoryStream

        Friend Sub New(ByVal Buffer As Byte())
            MyBase.New(Buffer, True)
        End Sub
    End Class

    Public Class DataRectangle
        Public ReadOnly Property Pitch As Integer
        Public ReadOnly Property Data As DataStream

        Public Sub New(ByVal Pitch As Integer, ByVal Data As DataStream)
            Me.Pitch = Pitch
            Me.Data = Data
        End Sub
    End Class

End Namespace
