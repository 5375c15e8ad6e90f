Imports System.IO

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' A primitive group of a mesh: its vertex lists, index list and bounds are its children.
    ''' Data: version, shader name, primitive type, vertex type, vertex count, index count, matrix
    ''' count. A vertex type of None is written as the one its lists describe.
    ''' </summary>
    Public Class OldPrimGroupChunk
        Inherits Chunk
        Implements IOldPrimGroupChunk

        Public Enum PrimitiveTypes As UInteger
            TriangleList
            TriangleStrip
            LineList
        End Enum

        Public Version As UInteger
        Public ShaderName As String = ""
        Public PrimitiveType As PrimitiveTypes
        Public VertexType As VertexTypes
        Public NumVertices As UInteger
        Public NumIndices As UInteger
        Public NumMatrices As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Version As UInteger, ShaderName As String, PrimitiveType As PrimitiveTypes)
            MyBase.New(File, Types.OldPrimGroup)
            Me.Version = Version
            Me.ShaderName = ShaderName
            Me.PrimitiveType = PrimitiveType
        End Sub

        Private ReadOnly Property IOldPrimGroupChunk_PrimitiveType As PrimitiveTypes Implements IOldPrimGroupChunk.PrimitiveType
            Get
                Return PrimitiveType
            End Get
        End Property

        Private ReadOnly Property IOldPrimGroupChunk_VertexType As VertexTypes Implements IOldPrimGroupChunk.VertexType
            Get
                Return If(VertexType = VertexTypes.None, GetListVertexType(Me), VertexType)
            End Get
        End Property

        Private ReadOnly Property IOldPrimGroupChunk_NumVertices As UInteger Implements IOldPrimGroupChunk.NumVertices
            Get
                Return NumVertices
            End Get
        End Property

        Private ReadOnly Property IOldPrimGroupChunk_NumIndices As UInteger Implements IOldPrimGroupChunk.NumIndices
            Get
                Return NumIndices
            End Get
        End Property

        Public Function GetPositionList() As PositionListChunk Implements IOldPrimGroupChunk.GetPositionList
            Return PrimGroupLists.GetPositionList(Me)
        End Function

        Public Function GetNormalList() As NormalListChunk Implements IOldPrimGroupChunk.GetNormalList
            Return PrimGroupLists.GetNormalList(Me)
        End Function

        ''' <summary>
        ''' The UV lists in the order of their channels.
        ''' </summary>
        Public Function GetUVLists() As UVListChunk() Implements IOldPrimGroupChunk.GetUVLists
            Return PrimGroupLists.GetUVLists(Me)
        End Function

        Public Function GetUVList() As UVListChunk
            Return GetUVLists().FirstOrDefault()
        End Function

        Public Function GetColourList() As ColourListChunk Implements IOldPrimGroupChunk.GetColourList
            Return PrimGroupLists.GetColourList(Me)
        End Function

        Public Function GetMatrixList() As MatrixListChunk Implements IOldPrimGroupChunk.GetMatrixList
            Return PrimGroupLists.GetMatrixList(Me)
        End Function

        Public Function GetWeightList() As WeightListChunk Implements IOldPrimGroupChunk.GetWeightList
            Return PrimGroupLists.GetWeightList(Me)
        End Function

        Public Function GetMatrixPalette() As MatrixPaletteChunk Implements IOldPrimGroupChunk.GetMatrixPalette
            Return PrimGroupLists.GetMatrixPalette(Me)
        End Function

        Public Function GetIndexList() As IndexListChunk
            Return GetChildOfType(Of IndexListChunk)(Types.IndexList)
        End Function

        Private Function IOldPrimGroupChunk_GetIndexList() As Chunk Implements IOldPrimGroupChunk.GetIndexList
            Return GetIndexList()
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            ShaderName = ReadString(Reader)
            PrimitiveType = CType(Reader.ReadUInt32(), PrimitiveTypes)
            VertexType = CType(Reader.ReadUInt32(), VertexTypes)
            NumVertices = Reader.ReadUInt32()
            NumIndices = Reader.ReadUInt32()
            NumMatrices = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, ShaderName)
            Writer.Write(CUInt(PrimitiveType))
            Writer.Write(CUInt(If(VertexType = VertexTypes.None, GetListVertexType(Me), VertexType)))
            Writer.Write(NumVertices)
            Writer.Write(NumIndices)
            Writer.Write(NumMatrices)
        End Sub
    End Class

    ''' <summary>
    ''' The newer primitive group (it may hold a vertex shader and bounds). Data: as an old
    ''' primitive group, then the memory-imaged, optimised and vertex-animated flags and the
    ''' vertex animation mask (UInt32 each).
    ''' </summary>
    Public Class PrimGroupChunk
        Inherits OldPrimGroupChunk

        Public MemoryImaged As UInteger
        Public Optimised As UInteger
        Public VertexAnimated As UInteger
        Public VertexAnimationMask As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Version As UInteger, ShaderName As String, PrimitiveType As PrimitiveTypes, MemoryImaged As UInteger, Optimised As UInteger, VertexAnimated As UInteger, VertexAnimationMask As UInteger)
            MyBase.New(File, Types.PrimGroup)
            Me.Version = Version
            Me.ShaderName = ShaderName
            Me.PrimitiveType = PrimitiveType
            Me.MemoryImaged = MemoryImaged
            Me.Optimised = Optimised
            Me.VertexAnimated = VertexAnimated
            Me.VertexAnimationMask = VertexAnimationMask
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            MemoryImaged = Reader.ReadUInt32()
            Optimised = Reader.ReadUInt32()
            VertexAnimated = Reader.ReadUInt32()
            VertexAnimationMask = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(MemoryImaged)
            Writer.Write(Optimised)
            Writer.Write(VertexAnimated)
            Writer.Write(VertexAnimationMask)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the name of the vertex shader of a primitive group.
    ''' </summary>
    Public Class VertexShaderChunk
        Inherits NamedChunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String)
            MyBase.New(File, Types.VertexShader, Name)
        End Sub
    End Class

    ''' <summary>
    ''' A primitive group's vertices as the platform draws them (per vertex: position, colour as
    ''' BGRA, packed normal, UV, as its vertex type says). Data: byte count, bytes.
    ''' </summary>
    Public Class PrimGroupMemoryImageVertexChunk
        Inherits Chunk

        Public MemoryImageVertex As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MemoryImageVertex = ReadMemoryImage(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(MemoryImageVertex.Length))
            Writer.Write(MemoryImageVertex)
        End Sub
    End Class

    ''' <summary>
    ''' A primitive group's indices as the platform draws them (UInt16 each). Data: byte count,
    ''' bytes.
    ''' </summary>
    Public Class PrimGroupMemoryImageIndexChunk
        Inherits Chunk

        Public MemoryImageIndex As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MemoryImageIndex = ReadMemoryImage(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(MemoryImageIndex.Length))
            Writer.Write(MemoryImageIndex)
        End Sub
    End Class

    Partial Public Module Chunks
        ''' <summary>
        ''' A UInt32 byte count, then that many bytes; throws when the data ends first.
        ''' </summary>
        Friend Function ReadMemoryImage(Reader As BinaryReader) As Byte()
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            Dim Bytes As Byte() = Reader.ReadBytes(Count)
            If Bytes.Length < Count Then Throw New EndOfStreamException("The data ends inside a block of bytes.")
            Return Bytes
        End Function
    End Module

    ''' <summary>
    ''' The vertex lists of a primitive group (an OldPrimGroupChunk or a ShadowMeshChunk): the
    ''' first child list of each type, Nothing where there is none; all UV lists in channel order.
    ''' </summary>
    Friend Module PrimGroupLists
        Function GetPositionList(Group As Chunk) As PositionListChunk
            Return Group.GetChildOfType(Of PositionListChunk)(Chunk.Types.PositionList)
        End Function

        Function GetNormalList(Group As Chunk) As NormalListChunk
            Return Group.GetChildOfType(Of NormalListChunk)(Chunk.Types.NormalList)
        End Function

        Function GetUVLists(Group As Chunk) As UVListChunk()
            Return Group.GetChildrenOfType(Of UVListChunk)(Chunk.Types.UVList).OrderBy(Function(List) List.Channel).ToArray()
        End Function

        Function GetColourList(Group As Chunk) As ColourListChunk
            Return Group.GetChildOfType(Of ColourListChunk)(Chunk.Types.ColourList)
        End Function

        Function GetMatrixList(Group As Chunk) As MatrixListChunk
            Return Group.GetChildOfType(Of MatrixListChunk)(Chunk.Types.MatrixList)
        End Function

        Function GetWeightList(Group As Chunk) As WeightListChunk
            Return Group.GetChildOfType(Of WeightListChunk)(Chunk.Types.WeightList)
        End Function

        Function GetMatrixPalette(Group As Chunk) As MatrixPaletteChunk
            Return Group.GetChildOfType(Of MatrixPaletteChunk)(Chunk.Types.MatrixPalette)
        End Function
    End Module
End Namespace
