Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        ''' <summary>
        ''' The box from the lowest to the highest coordinates of the positions (at least one), and
        ''' the sphere round the box centre through the farthest position.
        ''' </summary>
        Friend Sub GetBounds(Positions As Vector3(), ByRef Low As Vector3, ByRef High As Vector3, ByRef Centre As Vector3, ByRef Radius As Single)
            ' Bounds for a set of positions, and the chunks that store such data. GetBounds turns
            ' positions into a box and a sphere, the same values BoundingBoxChunk and
            ' BoundingSphereChunk hold, and PositionListChunk holds the positions themselves. Each
            ' chunk class reads its data in ReadData and writes the same layout back in WriteData.
            ' The interface gives code a primitive group's vertex lists without depending on its
            ' class.
            Low = New Vector3(Positions.Min(Function(P) P.X), Positions.Min(Function(P) P.Y), Positions.Min(Function(P) P.Z))
            High = New Vector3(Positions.Max(Function(P) P.X), Positions.Max(Function(P) P.Y), Positions.Max(Function(P) P.Z))
            Dim BoxCentre As New Vector3((Low.X + High.X) / 2, (Low.Y + High.Y) / 2, (Low.Z + High.Z) / 2)
            ' The radius is measured from the box centre, not from a separately fitted sphere.
            ' Positions (0,0,0) and (2,4,0) give centre (1,2,0) and a radius of the square root of
            ' 5, about 2.24.
            Radius = Positions.Max(Function(P) (P - BoxCentre).Length())
            Centre = BoxCentre
        End Sub
    End Module

    ''' <summary>
    ''' A primitive group: its vertex lists are its children (Nothing where a list is absent).
    ''' GetIndexList gives a chunk that implements IIndexListChunk.
    ''' </summary>
    Public Interface IOldPrimGroupChunk
        ReadOnly Property PrimitiveType As OldPrimGroupChunk.PrimitiveTypes
        ReadOnly Property VertexType As VertexTypes
        ReadOnly Property NumVertices As UInteger
        ReadOnly Property NumIndices As UInteger
        Function GetPositionList() As PositionListChunk
        Function GetNormalList() As NormalListChunk
        Function GetUVLists() As UVListChunk()
        Function GetColourList() As ColourListChunk
        Function GetMatrixList() As MatrixListChunk
        Function GetWeightList() As WeightListChunk
        Function GetMatrixPalette() As MatrixPaletteChunk
        Function GetIndexList() As Chunk
    End Interface

    ''' <summary>
    ''' Data: a count, then that many positions (3 floats each).
    ''' </summary>
    Public Class PositionListChunk
        Inherits Chunk

        Public Positions As Vector3() = {}

        ''' <summary>
        ''' This constructor is used when a chunk of this type is read from a file. The other
        ''' constructor makes a new chunk whose type is fixed to the list type.
        ''' </summary>
        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Positions As Vector3())
            MyBase.New(File, Types.PositionList)
            Me.Positions = Positions
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' ToArray runs the lambda once per index, so the positions are read in order right
            ' after the count. A count above Int32.MaxValue makes CInt throw an OverflowException.
            Positions = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            ' The count is written first, because ReadData reads it before the positions.
            Writer.Write(CUInt(Positions.Length))
            For Each Position As Vector3 In Positions
                Writer.Write(Position)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: the low and the high corner.
    ''' </summary>
    Public Class BoundingBoxChunk
        Inherits Chunk

        Public Low As Vector3
        Public High As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Low As Vector3, High As Vector3)
            MyBase.New(File, Types.BBox)
            Me.Low = Low
            Me.High = High
        End Sub

        ''' <summary>
        ''' These are six floats, low corner first. Any data bytes after them are kept by Chunk.Read
        ''' and written back after WriteData's output.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Low = Reader.ReadVector3()
            High = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Low)
            Writer.Write(High)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the centre and the radius.
    ''' </summary>
    Public Class BoundingSphereChunk
        Inherits Chunk

        Public Centre As Vector3
        Public Radius As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Centre As Vector3, Radius As Single)
            MyBase.New(File, Types.BSphere)
            Me.Centre = Centre
            Me.Radius = Radius
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Centre = Reader.ReadVector3()
            Radius = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Centre)
            Writer.Write(Radius)
        End Sub
    End Class
End Namespace
