Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddGeometryTypes()
            AddType(Chunk.Types.Mesh, GetType(MeshChunk))
            AddType(Chunk.Types.Skin, GetType(SkinChunk))
            AddType(Chunk.Types.OldPrimGroup, GetType(OldPrimGroupChunk))
            AddType(Chunk.Types.PrimGroup, GetType(PrimGroupChunk))
            AddType(Chunk.Types.NormalList, GetType(NormalListChunk))
            AddType(Chunk.Types.UVList, GetType(UVListChunk))
            AddType(Chunk.Types.ColourList, GetType(ColourListChunk))
            AddType(Chunk.Types.IndexList, GetType(IndexListChunk))
            AddType(Chunk.Types.MatrixList, GetType(MatrixListChunk))
            AddType(Chunk.Types.WeightList, GetType(WeightListChunk))
            AddType(Chunk.Types.MatrixPalette, GetType(MatrixPaletteChunk))
            AddType(Chunk.Types.VertexShader, GetType(VertexShaderChunk))
            AddType(Chunk.Types.PrimGroupMemoryImageVertex, GetType(PrimGroupMemoryImageVertexChunk))
            AddType(Chunk.Types.PrimGroupMemoryImageIndex, GetType(PrimGroupMemoryImageIndexChunk))
            AddType(Chunk.Types.RenderStatus, GetType(RenderStatusChunk))
            AddType(Chunk.Types.ShadowSkin, GetType(ShadowSkinChunk))
            AddType(Chunk.Types.ShadowMesh, GetType(ShadowMeshChunk))
            AddType(Chunk.Types.Topology, GetType(TopologyChunk))
            AddType(Chunk.Types.SortOrder, GetType(SortOrderChunk))
        End Sub

        ''' <summary>
        ''' The vertex type that the lists under Parent describe.
        ''' </summary>
        Friend Function GetListVertexType(Parent As Chunk) As VertexTypes
            Dim Result As VertexTypes = CType(Math.Min(Parent.GetChildrenOfType(Of Chunk)(Chunk.Types.UVList).Length, 15), VertexTypes)
            If Parent.GetChildOfType(Of Chunk)(Chunk.Types.NormalList) IsNot Nothing Then Result = Result Or VertexTypes.Normal
            If Parent.GetChildOfType(Of Chunk)(Chunk.Types.ColourList) IsNot Nothing Then Result = Result Or VertexTypes.RGBA
            If Parent.GetChildOfType(Of Chunk)(Chunk.Types.MatrixList) IsNot Nothing Then Result = Result Or VertexTypes.MatrixIndices
            If Parent.GetChildOfType(Of Chunk)(Chunk.Types.WeightList) IsNot Nothing Then Result = Result Or VertexTypes.Weights
            If Parent.GetChildOfType(Of Chunk)(Chunk.Types.PositionList) IsNot Nothing Then Result = Result Or VertexTypes.Position
            Return Result
        End Function
    End Module

    ''' <summary>
    ''' The parts a vertex of a primitive group has (the pddi vertex flags); the low 4 bits count
    ''' the UV sets.
    ''' </summary>
    <Flags>
    Public Enum VertexTypes As UInteger
        None = 0
        UV = &H1
        UV2 = &H2
        UV3 = &H3
        UV4 = &H4
        Normal = &H10
        RGBA = &H20
        MatrixIndices = &H80
        Weights = &H100
        Position = &H2000
    End Enum

    ''' <summary>
    ''' A chunk that draws as primitive groups (chunks that implement IOldPrimGroupChunk).
    ''' </summary>
    Public Interface IMeshChunk
        Function GetOldPrimGroups() As Chunk()
    End Interface

    ''' <summary>
    ''' A mesh bound to the joints of a skeleton.
    ''' </summary>
    Public Interface ISkinChunk
        ReadOnly Property SkeletonName As String
    End Interface

    ''' <summary>
    ''' A chunk that gives the vertex indices of a primitive group.
    ''' </summary>
    Public Interface IIndexListChunk
        Function GetIndexAt(Index As Integer) As UInteger
    End Interface

    ''' <summary>
    ''' A mesh: its primitive groups, bounds and render status are its children. Data: name,
    ''' version, number of primitive groups (written as the number of OldPrimGroup and PrimGroup
    ''' children).
    ''' </summary>
    Public Class MeshChunk
        Inherits NamedChunk
        Implements IMeshChunk

        Public Version As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Version As UInteger)
            MyBase.New(File, Types.Mesh, Name)
            Me.Version = Version
        End Sub

        Protected ReadOnly Property PrimGroupCount As UInteger
            Get
                Return CUInt(Children.Where(Function(Child) Child.Type = Types.OldPrimGroup OrElse Child.Type = Types.PrimGroup).Count())
            End Get
        End Property

        Public Function GetOldPrimGroups() As Chunk() Implements IMeshChunk.GetOldPrimGroups
            Return Children.Where(Function(Child) TypeOf Child Is OldPrimGroupChunk).ToArray()
        End Function

        ''' <summary>
        ''' Sets the bounding box and sphere children to the bounds of the primitive groups'
        ''' positions: the box from the lowest to the highest coordinates, the sphere round the
        ''' box centre through the farthest position. A missing box or sphere is added at
        ''' ChildIndex (-1 appends), the sphere after the box. Without positions nothing changes.
        ''' </summary>
        Public Sub UpdateBounds(Optional ChildIndex As Integer = -1)
            Dim Positions As Vector3() = GetOldPrimGroups().Select(Function(Group) DirectCast(Group, IOldPrimGroupChunk).GetPositionList()).
                Where(Function(List) List IsNot Nothing).SelectMany(Function(List) List.Positions).ToArray()
            If Positions.Length = 0 Then Return
            Dim Low, High, Centre As Vector3, Radius As Single
            GetBounds(Positions, Low, High, Centre, Radius)

            Dim Box As BoundingBoxChunk = GetChildOfType(Of BoundingBoxChunk)(Types.BBox)
            If Box Is Nothing Then
                Box = New BoundingBoxChunk(File, Low, High)
                Box.Add(Me, ChildIndex, ChangeReasons.Create)
                If ChildIndex <> -1 Then ChildIndex += 1
            Else
                Box.Low = Low
                Box.High = High
                Box.OnDataChanged()
            End If
            Dim Sphere As BoundingSphereChunk = GetChildOfType(Of BoundingSphereChunk)(Types.BSphere)
            If Sphere Is Nothing Then
                Sphere = New BoundingSphereChunk(File, Centre, Radius)
                Sphere.Add(Me, ChildIndex, ChangeReasons.Create)
            Else
                Sphere.Centre = Centre
                Sphere.Radius = Radius
                Sphere.OnDataChanged()
            End If
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(PrimGroupCount)
        End Sub
    End Class

    ''' <summary>
    ''' A skinned mesh. Data: name, version, skeleton name, number of primitive groups (written as
    ''' for a mesh).
    ''' </summary>
    Public Class SkinChunk
        Inherits MeshChunk
        Implements ISkinChunk

        Public SkeletonName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Private ReadOnly Property ISkinChunk_SkeletonName As String Implements ISkinChunk.SkeletonName
            Get
                Return SkeletonName
            End Get
        End Property

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Name = ReadString(Reader)
            Version = Reader.ReadUInt32()
            SkeletonName = ReadString(Reader)
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            WriteString(Writer, Name)
            Writer.Write(Version)
            WriteString(Writer, SkeletonName)
            Writer.Write(PrimGroupCount)
        End Sub
    End Class

    ''' <summary>
    ''' A shadow volume mesh, itself one triangle-list primitive group: its position (and for a
    ''' shadow skin matrix and weight) lists, topology, sort order and bounds are its children.
    ''' Data: name, version, vertex count, triangle count.
    ''' </summary>
    Public Class ShadowMeshChunk
        Inherits NamedChunk
        Implements IMeshChunk, IOldPrimGroupChunk

        Public Version As UInteger
        Public NumVertices As UInteger
        Public NumTriangles As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Function GetOldPrimGroups() As Chunk() Implements IMeshChunk.GetOldPrimGroups
            Return {Me}
        End Function

        Private ReadOnly Property IOldPrimGroupChunk_PrimitiveType As OldPrimGroupChunk.PrimitiveTypes Implements IOldPrimGroupChunk.PrimitiveType
            Get
                Return OldPrimGroupChunk.PrimitiveTypes.TriangleList
            End Get
        End Property

        Private ReadOnly Property IOldPrimGroupChunk_VertexType As VertexTypes Implements IOldPrimGroupChunk.VertexType
            Get
                Return GetListVertexType(Me)
            End Get
        End Property

        Private ReadOnly Property IOldPrimGroupChunk_NumVertices As UInteger Implements IOldPrimGroupChunk.NumVertices
            Get
                Return NumVertices
            End Get
        End Property

        ''' <summary>
        ''' Three per triangle: the indices are the topology's corners.
        ''' </summary>
        Private ReadOnly Property IOldPrimGroupChunk_NumIndices As UInteger Implements IOldPrimGroupChunk.NumIndices
            Get
                Return NumTriangles * 3UI
            End Get
        End Property

        Public Function GetPositionList() As PositionListChunk Implements IOldPrimGroupChunk.GetPositionList
            Return PrimGroupLists.GetPositionList(Me)
        End Function

        Public Function GetNormalList() As NormalListChunk Implements IOldPrimGroupChunk.GetNormalList
            Return PrimGroupLists.GetNormalList(Me)
        End Function

        Public Function GetUVLists() As UVListChunk() Implements IOldPrimGroupChunk.GetUVLists
            Return PrimGroupLists.GetUVLists(Me)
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

        ''' <summary>
        ''' The topology child, whose triangles give the indices.
        ''' </summary>
        Public Function GetIndexList() As Chunk Implements IOldPrimGroupChunk.GetIndexList
            Return GetChildOfType(Of TopologyChunk)(Types.Topology)
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            NumVertices = Reader.ReadUInt32()
            NumTriangles = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(NumVertices)
            Writer.Write(NumTriangles)
        End Sub
    End Class

    ''' <summary>
    ''' A shadow mesh bound to the joints of a skeleton. Data: name, version, skeleton name, vertex
    ''' count, triangle count.
    ''' </summary>
    Public Class ShadowSkinChunk
        Inherits ShadowMeshChunk
        Implements ISkinChunk

        Public SkeletonName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Private ReadOnly Property ISkinChunk_SkeletonName As String Implements ISkinChunk.SkeletonName
            Get
                Return SkeletonName
            End Get
        End Property

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Name = ReadString(Reader)
            Version = Reader.ReadUInt32()
            SkeletonName = ReadString(Reader)
            NumVertices = Reader.ReadUInt32()
            NumTriangles = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            WriteString(Writer, Name)
            Writer.Write(Version)
            WriteString(Writer, SkeletonName)
            Writer.Write(NumVertices)
            Writer.Write(NumTriangles)
        End Sub
    End Class

    ''' <summary>
    ''' Data: whether the mesh casts a shadow (UInt32).
    ''' </summary>
    Public Class RenderStatusChunk
        Inherits Chunk

        Public CastShadow As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ' Long, so that both 1 and 1UI widen to it rather than narrow to Types.
        Public Sub New(File As File, CastShadow As Long)
            MyBase.New(File, Types.RenderStatus)
            Me.CastShadow = CUInt(CastShadow)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            CastShadow = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CastShadow)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the drawing sort order (float).
    ''' </summary>
    Public Class SortOrderChunk
        Inherits Chunk

        Public SortOrder As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, SortOrder As Single)
            MyBase.New(File, Types.SortOrder)
            Me.SortOrder = SortOrder
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            SortOrder = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(SortOrder)
        End Sub
    End Class
End Namespace
