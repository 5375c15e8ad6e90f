' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.

Imports System.Runtime.InteropServices

Namespace SlimDX

    ' A stream over the locked pixels: reads and writes go straight into the owner's byte buffer.
    Public Class DataStream
        Inherits System.IO.MemoryStream

        Friend Sub New(ByVal Buffer As Byte())
            MyBase.New(Buffer, True)
        End Sub

        Friend Sub New(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
            MyBase.New(Buffer, Offset, Count, True)
        End Sub

        ' Writes the structures' bytes as they lie in memory.
        Public Sub WriteRange(Of T As Structure)(ByVal Data As T())
            Dim Bytes As Byte() = New Byte(Data.Length * Marshal.SizeOf(GetType(T)) - 1) {}
            Dim Handle As GCHandle = GCHandle.Alloc(Data, GCHandleType.Pinned)
            Try
                Marshal.Copy(Handle.AddrOfPinnedObject(), Bytes, 0, Bytes.Length)
            Finally
                Handle.Free()
            End Try
            Write(Bytes, 0, Bytes.Length)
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
