Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddWorldTypes()
            For Each Identifier As Chunk.Types In {Chunk.Types.StaticWorldMesh, Chunk.Types.BreakableWorldProp, Chunk.Types.StaticWorldProp, Chunk.Types.BreakableWorldProp2,
                                                   Chunk.Types.StaticCollisionlessWorldProp, Chunk.Types.DynamicWorldMesh, Chunk.Types.WorldMesh}
                AddType(Identifier, GetType(StaticWorldMeshChunk))
            Next
            AddType(Chunk.Types.SurfaceTypeList, GetType(SurfaceTypeListChunk))
            AddType(Chunk.Types.GroundCollision, GetType(GroundCollisionChunk))
            AddType(Chunk.Types.GroundCollision2, GetType(GroundCollision2Chunk))
            AddType(Chunk.Types.GroundCollision3, GetType(GroundCollision3Chunk))
            AddType(Chunk.Types.SectorList, GetType(SectorListChunk))
            AddType(Chunk.Types.SectorContainer, GetType(SectorContainerChunk))
            AddType(Chunk.Types.Sector, GetType(SectorChunk))
            AddType(Chunk.Types.Grid, GetType(GridChunk))
            AddType(Chunk.Types.GridCell, GetType(GridCellChunk))
            AddType(Chunk.Types.Camera, GetType(CameraChunk))
            AddCollisionTypes()
            AddLocatorTypes()
        End Sub
    End Module

    ''' <summary>
    ''' A world mesh or prop (one class for all the world entity types). Data: name, version,
    ''' render order (1 for meshes drawn with blending).
    ''' </summary>
    Public Class StaticWorldMeshChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public RenderOrder As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Version As UInteger, RenderOrder As UInteger)
            MyBase.New(File, Types.StaticWorldMesh, Name)
            Me.Version = Version
            Me.RenderOrder = RenderOrder
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            RenderOrder = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(RenderOrder)
        End Sub
    End Class

    ''' <summary>
    ''' The surface type of each triangle of its ground collision. Data: version, count, one byte
    ''' per triangle.
    ''' </summary>
    Public Class SurfaceTypeListChunk
        Inherits Chunk

        Public Version As UInteger
        Public SurfaceTypes As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Version As UInteger, SurfaceTypes As Byte())
            MyBase.New(File, Types.SurfaceTypeList)
            Me.Version = Version
            Me.SurfaceTypes = SurfaceTypes
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            SurfaceTypes = Reader.ReadBytes(Count)
            If SurfaceTypes.Length < Count Then Throw New EndOfStreamException()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            Writer.Write(CUInt(SurfaceTypes.Length))
            Writer.Write(SurfaceTypes)
        End Sub
    End Class

    ''' <summary>
    ''' Ground triangles. Data: index count and indices (3 per triangle), position count and
    ''' positions, normal count and normals (one per triangle). Children: SurfaceTypeList,
    ''' BBox, BSphere.
    ''' </summary>
    Public Class GroundCollisionChunk
        Inherits Chunk

        Public Indices As UInteger() = {}
        Public Positions As Vector3() = {}
        Public Normals As Vector3() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Indices As UInteger(), Positions As Vector3(), Normals As Vector3())
            MyBase.New(File, Types.GroundCollision)
            Me.Indices = Indices
            Me.Positions = Positions
            Me.Normals = Normals
        End Sub

        ''' <summary>
        ''' Replaces the BBox and BSphere children with ones around the positions (the sphere
        ''' centred on the box), put at ChildIndex (-1 appends). Nothing is added without
        ''' positions.
        ''' </summary>
        Public Sub UpdateBounds(ChildIndex As Integer)
            For Each Child As Chunk In Children.ToArray()
                If Child.GetType() Is GetType(BoundingBoxChunk) OrElse Child.GetType() Is GetType(BoundingSphereChunk) Then Child.Remove(ChangeReasons.Delete)
            Next
            If Positions.Length = 0 Then Return
            Dim Low, High, Centre As Vector3, Radius As Single
            GetBounds(Positions, Low, High, Centre, Radius)
            Call New BoundingBoxChunk(File, Low, High).Add(Me, ChildIndex, ChangeReasons.Create)
            Call New BoundingSphereChunk(File, Centre, Radius).Add(Me, If(ChildIndex = -1, -1, ChildIndex + 1), ChangeReasons.Create)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Indices = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadUInt32()).ToArray()
            Positions = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
            Normals = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Indices.Length))
            For Each Index As UInteger In Indices
                Writer.Write(Index)
            Next
            For Each List As Vector3() In {Positions, Normals}
                Writer.Write(CUInt(List.Length))
                For Each Vector As Vector3 In List
                    Writer.Write(Vector)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A group of GroundCollision3 children (later games). No data.
    ''' </summary>
    Public Class GroundCollision2Chunk
        Inherits Chunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub
    End Class

    ''' <summary>
    ''' Ground triangles of one surface type (later games); IndexList and PositionList children.
    ''' Data: the surface type.
    ''' </summary>
    Public Class GroundCollision3Chunk
        Inherits Chunk

        Public SurfaceType As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            SurfaceType = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(SurfaceType)
        End Sub
    End Class

    ''' <summary>
    ''' The world's sector tree. Data: the number of sector containers, the low and the high
    ''' corner of the world. Children: SectorContainer.
    ''' </summary>
    Public Class SectorListChunk
        Inherits Chunk

        Public NumSectorContainers As UInteger
        Public Low As Vector3
        Public High As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            NumSectorContainers = Reader.ReadUInt32()
            Low = Reader.ReadVector3()
            High = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(NumSectorContainers)
            Writer.Write(Low)
            Writer.Write(High)
        End Sub
    End Class

    ''' <summary>
    ''' A node of the sector tree. Data: its number of child nodes, the offset to its parent (0 for
    ''' the root, else negative: how many containers back). Child: Sector.
    ''' </summary>
    Public Class SectorContainerChunk
        Inherits Chunk

        Public NumChildren As UInteger
        Public ParentOffset As Integer

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            NumChildren = Reader.ReadUInt32()
            ParentOffset = Reader.ReadInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(NumChildren)
            Writer.Write(ParentOffset)
        End Sub
    End Class

    ''' <summary>
    ''' The split of a sector tree node. Data: split axis (signed byte, -1 none), split position,
    ''' then how many entities of each kind the sector holds (8 values).
    ''' </summary>
    Public Class SectorChunk
        Inherits Chunk

        Public Enum Axes As SByte
            None = -1
            X = 0
            Y = 1
            Z = 2
        End Enum

        Public Axis As Axes = Axes.None
        Public Position As Single
        Public StaticWorldMeshLimit As UInteger
        Public StaticWorldPropLimit As UInteger
        Public GroundCollisionLimit As UInteger
        Public DynamicWorldMeshLimit As UInteger
        Public WallCollisionLimit As UInteger
        Public RoadNodeSegmentLimit As UInteger
        Public PedNodeLimit As UInteger
        Public WorldMeshLimit As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Axis = CType(Reader.ReadSByte(), Axes)
            Position = Reader.ReadSingle()
            StaticWorldMeshLimit = Reader.ReadUInt32()
            StaticWorldPropLimit = Reader.ReadUInt32()
            GroundCollisionLimit = Reader.ReadUInt32()
            DynamicWorldMeshLimit = Reader.ReadUInt32()
            WallCollisionLimit = Reader.ReadUInt32()
            RoadNodeSegmentLimit = Reader.ReadUInt32()
            PedNodeLimit = Reader.ReadUInt32()
            WorldMeshLimit = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CSByte(Axis))
            Writer.Write(Position)
            For Each Limit As UInteger In {StaticWorldMeshLimit, StaticWorldPropLimit, GroundCollisionLimit, DynamicWorldMeshLimit, WallCollisionLimit, RoadNodeSegmentLimit, PedNodeLimit, WorldMeshLimit}
                Writer.Write(Limit)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The world grid (later games): its GridCell children name the entities of each cell. No
    ''' data.
    ''' </summary>
    Public Class GridChunk
        Inherits Chunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub
    End Class

    ''' <summary>
    ''' A cell of the world grid (later games). Data: count, then the name of each entity in it.
    ''' </summary>
    Public Class GridCellChunk
        Inherits Chunk

        <P3DXMLValues>
        Public Class Entity
            Public Name As String = ""
        End Class

        Public Entities As New List(Of Entity)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Entities = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) New Entity With {.Name = ReadString(Reader)}).ToList()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Entities.Count))
            For Each Item As Entity In Entities
                WriteString(Writer, Item.Name)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, field of view (radians), aspect ratio, near and far clip, position,
    ''' look direction, up direction.
    ''' </summary>
    Public Class CameraChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public FOV As Single
        Public AspectRatio As Single
        Public NearClip As Single
        Public FarClip As Single
        Public Position As Vector3
        Public Look As Vector3
        Public Up As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Version As UInteger, FOV As Single, AspectRatio As Single, NearClip As Single, FarClip As Single, Position As Vector3, Look As Vector3, Up As Vector3)
            MyBase.New(File, Types.Camera, Name)
            Me.Version = Version
            Me.FOV = FOV
            Me.AspectRatio = AspectRatio
            Me.NearClip = NearClip
            Me.FarClip = FarClip
            Me.Position = Position
            Me.Look = Look
            Me.Up = Up
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            FOV = Reader.ReadSingle()
            AspectRatio = Reader.ReadSingle()
            NearClip = Reader.ReadSingle()
            FarClip = Reader.ReadSingle()
            Position = Reader.ReadVector3()
            Look = Reader.ReadVector3()
            Up = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(FOV)
            Writer.Write(AspectRatio)
            Writer.Write(NearClip)
            Writer.Write(FarClip)
            Writer.Write(Position)
            Writer.Write(Look)
            Writer.Write(Up)
        End Sub
    End Class
End Namespace
