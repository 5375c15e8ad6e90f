Imports System.Drawing
Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' Data: a count, then that many normals (3 floats each).
    ''' </summary>
    Public Class NormalListChunk
        Inherits Chunk

        Public Normals As Vector3() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Normals As Vector3())
            MyBase.New(File, Types.NormalList)
            Me.Normals = Normals
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Normals = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Normals.Length))
            For Each Normal As Vector3 In Normals
                Writer.Write(Normal)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One set of texture coordinates. Data: a count, the channel (0 for the first set, 1 for the
    ''' second ...), then that many UVs (2 floats each).
    ''' </summary>
    Public Class UVListChunk
        Inherits Chunk

        Public Channel As UInteger
        Public UVs As Vector2() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Channel As UInteger, UVs As Vector2())
            MyBase.New(File, Types.UVList)
            Me.Channel = Channel
            Me.UVs = UVs
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            Channel = Reader.ReadUInt32()
            UVs = Enumerable.Range(0, Count).Select(Function(I) Reader.ReadVector2()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(UVs.Length))
            Writer.Write(Channel)
            For Each UV As Vector2 In UVs
                Writer.Write(UV)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: a count, then that many vertex colours (ARGB UInt32 each).
    ''' </summary>
    Public Class ColourListChunk
        Inherits Chunk

        Public Colours As Color() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Colours As Color())
            MyBase.New(File, Types.ColourList)
            Me.Colours = Colours
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Colours = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadColour()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Colours.Length))
            For Each Colour As Color In Colours
                Writer.Write(Colour)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: a count, then that many vertex indices (UInt32 each).
    ''' </summary>
    Public Class IndexListChunk
        Inherits Chunk
        Implements IIndexListChunk

        Public Indices As UInteger() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Indices As UInteger())
            MyBase.New(File, Types.IndexList)
            Me.Indices = Indices
        End Sub

        Public Function GetIndexAt(Index As Integer) As UInteger Implements IIndexListChunk.GetIndexAt
            Return Indices(Index)
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Indices = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadUInt32()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Indices.Length))
            For Each Index As UInteger In Indices
                Writer.Write(Index)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The matrix palette slots of each vertex, up to four packed as the A, R, G and B bytes of a
    ''' colour (A for the first weight). Data: a count, then that many ARGB UInt32s.
    ''' </summary>
    Public Class MatrixListChunk
        Inherits Chunk

        Public Matrices As Color() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Matrices As Color())
            MyBase.New(File, Types.MatrixList)
            Me.Matrices = Matrices
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Matrices = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadColour()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Matrices.Length))
            For Each Matrix As Color In Matrices
                Writer.Write(Matrix)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The skeleton joint of each matrix palette slot. Data: a count, then that many joint
    ''' indices (UInt32 each).
    ''' </summary>
    Public Class MatrixPaletteChunk
        Inherits Chunk

        Public Matrices As UInteger() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Matrices As UInteger())
            MyBase.New(File, Types.MatrixPalette)
            Me.Matrices = Matrices
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Matrices = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadUInt32()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Matrices.Length))
            For Each Matrix As UInteger In Matrices
                Writer.Write(Matrix)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The first three matrix weights of each vertex (the fourth is 1 minus their sum). Data: a
    ''' count, then that many 3-float weights.
    ''' </summary>
    Public Class WeightListChunk
        Inherits Chunk

        Public Weights As Vector3() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Weights As Vector3())
            MyBase.New(File, Types.WeightList)
            Me.Weights = Weights
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Weights = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Weights.Length))
            For Each Weight As Vector3 In Weights
                Writer.Write(Weight)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The triangles of a shadow mesh with their neighbours. Data: a count, then per triangle
    ''' its three vertex indices and the indices of the triangles across its edges V1-V2, V2-V3
    ''' and V3-V1 (UInt32 each). As an index list it gives the triangles' corners in order.
    ''' </summary>
    Public Class TopologyChunk
        Inherits Chunk
        Implements IIndexListChunk

        <P3DXMLValues>
        Public Class Topology
            Public V1 As UInteger
            Public V2 As UInteger
            Public V3 As UInteger
            Public Adjacent1 As UInteger
            Public Adjacent2 As UInteger
            Public Adjacent3 As UInteger

            Public Sub New()
            End Sub

            Public Sub New(V1 As UInteger, V2 As UInteger, V3 As UInteger, Adjacent1 As UInteger, Adjacent2 As UInteger, Adjacent3 As UInteger)
                Me.V1 = V1
                Me.V2 = V2
                Me.V3 = V3
                Me.Adjacent1 = Adjacent1
                Me.Adjacent2 = Adjacent2
                Me.Adjacent3 = Adjacent3
            End Sub
        End Class

        Public Topology2 As New List(Of Topology)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File)
            MyBase.New(File, Types.Topology)
        End Sub

        Public Function GetIndexAt(Index As Integer) As UInteger Implements IIndexListChunk.GetIndexAt
            Dim Triangle As Topology = Topology2(Index \ 3)
            Return {Triangle.V1, Triangle.V2, Triangle.V3}(Index Mod 3)
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Topology2 = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) New Topology(Reader.ReadUInt32(), Reader.ReadUInt32(), Reader.ReadUInt32(), Reader.ReadUInt32(), Reader.ReadUInt32(), Reader.ReadUInt32())).ToList()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Topology2.Count))
            For Each Triangle As Topology In Topology2
                For Each Value As UInteger In {Triangle.V1, Triangle.V2, Triangle.V3, Triangle.Adjacent1, Triangle.Adjacent2, Triangle.Adjacent3}
                    Writer.Write(Value)
                Next
            Next
        End Sub
    End Class
End Namespace
