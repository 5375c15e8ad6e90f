Imports SlimDX

''' <summary>
''' Checks the world-related chunk classes against hand-built Pure3D bytes. Most tests assemble a
''' file from raw fields with Data and DataString, pass them through ChunkBytes and FileBytes, and
''' load the result with LoadBytes. They then check that each chunk comes back as the expected class
''' with the expected fields. Last, they require SaveBytes to return exactly the input bytes, so
''' reading and writing must keep every field, count and padding byte in the same order. The other
''' tests build chunks in code and inspect what saving or UpdateBounds produces, and children are
''' always checked by position, so the order of arguments to ChunkBytes and FileBytes matters.
''' </summary>
Public Class WorldChunkTests
    ''' <summary>
    ''' Calling AddTypes from the shared constructor means it has run before any test in this class
    ''' uses a member of the class.
    ''' </summary>
    Shared Sub New()
        AddTypes()
    End Sub

    ''' <summary>
    ''' Chunk data from values: a String as a Pure3D string, a Vector3 as 3 floats, a Byte() as it
    ''' is, other values by BinaryWriter.Write.
    ''' </summary>
    Private Shared Function Data(ParamArray Values As Object()) As Byte()
        Using Stream As New IO.MemoryStream()
            Dim W As New IO.BinaryWriter(Stream)
            For Each Value As Object In Values
                If TypeOf Value Is String Then
                    WriteString(W, Value)
                ElseIf TypeOf Value Is Vector3 Then
                    ' Vector3 needs its own branch because BinaryWriter has no overload for it, so
                    ' this Write must resolve to one that takes a Vector3.
                    W.Write(DirectCast(Value, Vector3))
                Else
                    ' Going through Object makes the Write call late-bound, so the overload is
                    ' chosen by the value's run-time type. 0UI and a plain Integer such as 0 or -1
                    ' write 4 bytes, CUShort writes 2, CByte and CSByte write 1, a Single writes
                    ' 4, and a Byte() is written raw with no length prefix.
                    Dim Writer As Object = W
                    Writer.Write(Value)
                End If
            Next
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A locator's data string: its bytes, then zero bytes up to a multiple of 4 (at least one).
    ''' </summary>
    Private Shared Function DataString(Value As String) As Byte()
        ' The array bound is 3 - Length Mod 4, so 4 - Length Mod 4 zero bytes follow. "cBlue" (5)
        ' gets 3 and takes 8 bytes in all; "abcd" (4) gets a full 4, so there is always at least
        ' one terminator.
        Return Text.Encoding.ASCII.GetBytes(Value).Concat(New Byte(3 - Value.Length Mod 4) {}).ToArray()
    End Function

    ''' <summary>
    ''' Covers one chunk of each world type. Every field written here must come back unchanged, down
    ''' to the last byte.
    ''' </summary>
    <Fact>
    Public Sub WorldChunksRoundTrip()
        Dim Mesh As Byte() = ChunkBytes(Chunk.Types.StaticWorldMesh, Data("road_m1", 0UI, 1UI), ChunkBytes(Chunk.Types.Mesh, Data("road_m1", 0UI, 0UI)))
        ' Counts come before each array: 3 indices, 3 positions, then 1 normal, which is how the
        ' asserts below read them back. In the child, 1UI is the count before the single surface
        ' byte 7.
        Dim Ground As Byte() = ChunkBytes(Chunk.Types.GroundCollision, Data(3UI, 0UI, 1UI, 2UI, 3UI, New Vector3(0, 0, 0), New Vector3(20, 0, 0), New Vector3(0, 1, 20), 1UI, New Vector3(0, 1, 0)),
                                          ChunkBytes(Chunk.Types.SurfaceTypeList, Data(0UI, 1UI, CByte(7))))
        ' The signed byte 2 reads back as Axes.Z, and the last of the eight UIntegers (8) reads
        ' back as WorldMeshLimit.
        Dim Sector As Byte() = ChunkBytes(Chunk.Types.Sector, Data(CSByte(2), 12.5F, 1UI, 2UI, 3UI, 4UI, 5UI, 6UI, 7UI, 8UI))
        ' The second 0 in the container's data is an Integer, so it is written as 4 bytes.
        Dim Sectors As Byte() = ChunkBytes(Chunk.Types.SectorList, Data(1UI, New Vector3(-100, -10, -100), New Vector3(100, 50, 100)),
                                           ChunkBytes(Chunk.Types.SectorContainer, Data(0UI, 0), Sector))
        Dim Cell As Byte() = ChunkBytes(Chunk.Types.GridCell, Data(2UI, "tree01", "fence02"))
        ' 4 / 3.0F is a Single division, so the aspect ratio is written as a 4-byte float like the
        ' other Single values.
        Dim Camera As Byte() = ChunkBytes(Chunk.Types.Camera, Data("cam1", 2UI, 1.2F, 4 / 3.0F, 0.1F, 1000.0F, New Vector3(1, 2, 3), New Vector3(0, 0, 1), New Vector3(0, 1, 0)))
        ' An empty data array gives GroundCollision2 no fields of its own, only its child chunk.
        Dim Ground2 As Byte() = ChunkBytes(Chunk.Types.GroundCollision2, {}, ChunkBytes(Chunk.Types.GroundCollision3, Data(3UI)))
        Dim Bytes As Byte() = FileBytes(Mesh, Ground, Sectors, Cell, Camera, Ground2)
        Dim Root As Chunk = LoadBytes(Bytes).RootChunk

        ' A clean parse shows up as no warnings on any top-level chunk, not just as the right
        ' types.
        Assert.All(Root.Children, Sub(Child) Assert.Empty(Child.Warnings))
        Dim WorldMesh = Assert.IsType(Of StaticWorldMeshChunk)(Root.Children(0))
        Assert.Equal("road_m1", WorldMesh.Name)
        Assert.Equal(1UI, WorldMesh.RenderOrder)
        Dim GroundCollision = Assert.IsType(Of GroundCollisionChunk)(Root.Children(1))
        Assert.Equal({0UI, 1UI, 2UI}, GroundCollision.Indices)
        Assert.Equal(New Vector3(0, 1, 20), GroundCollision.Positions(2))
        Assert.Equal(New Vector3(0, 1, 0), GroundCollision.Normals(0))
        Assert.Equal({CByte(7)}, Assert.IsType(Of SurfaceTypeListChunk)(GroundCollision.Children(0)).SurfaceTypes)
        Dim Container = Assert.IsType(Of SectorContainerChunk)(Assert.IsType(Of SectorListChunk)(Root.Children(2)).Children(0))
        Dim Split = Assert.IsType(Of SectorChunk)(Container.Children(0))
        Assert.Equal(SectorChunk.Axes.Z, Split.Axis)
        Assert.Equal(12.5F, Split.Position)
        Assert.Equal(8UI, Split.WorldMeshLimit)
        Assert.Equal({"tree01", "fence02"}, Assert.IsType(Of GridCellChunk)(Root.Children(3)).Entities.Select(Function(Entity) Entity.Name))
        Dim Cam = Assert.IsType(Of CameraChunk)(Root.Children(4))
        Assert.Equal(New Vector3(0, 0, 1), Cam.Look)
        Assert.Equal(1000.0F, Cam.FarClip)
        Assert.Equal(3UI, Assert.IsType(Of GroundCollision3Chunk)(Assert.IsType(Of GroundCollision2Chunk)(Root.Children(5)).Children(0)).SurfaceType)
        ' The round trip must be byte-identical, so any field a chunk class drops or reorders
        ' fails here.
        Assert.Equal(Bytes, SaveBytes(Root.File))
    End Sub

    <Fact>
    Public Sub CollisionChunksRoundTrip()
        ' Each collision vector is its own child chunk holding one Vector3.
        Dim Vector As Func(Of Single, Single, Single, Byte()) = Function(X, Y, Z) ChunkBytes(Chunk.Types.CollisionVector, Data(New Vector3(X, Y, Z)))
        Dim Sphere As Byte() = ChunkBytes(Chunk.Types.CollisionSphere, Data(0.5F), Vector(0, 1, 0))
        ' CUShort(1) writes a 2-byte field, and the 1 reads back as FlatEnd = True.
        Dim Cylinder As Byte() = ChunkBytes(Chunk.Types.CollisionCylinder, Data(0.3F, 1.5F, CUShort(1)), Vector(0, 0, 0), Vector(0, 1, 0))
        Dim Box As Byte() = ChunkBytes(Chunk.Types.CollisionOBB, Data(1.0F, 2.0F, 3.0F), Vector(0, 0, 0), Vector(1, 0, 0), Vector(0, 1, 0), Vector(0, 0, 1))
        ' -1 is an Integer here, so it takes 4 bytes between the two UIntegers.
        Dim Volume As Byte() = ChunkBytes(Chunk.Types.CollisionVolume, Data(4UI, -1, 3UI), Sphere, Cylinder, Box)
        Dim CollisionObject As Byte() = ChunkBytes(Chunk.Types.CollisionObject, Data("carBV", 1UI, "NoData", 1UI, 0UI), Volume)
        Dim PhSphere As Byte() = ChunkBytes(Chunk.Types.PhSphere, Data(2.0F), ChunkBytes(Chunk.Types.PhVector, Data(New Vector3(5, 6, 7))))
        Dim Ph As Byte() = ChunkBytes(Chunk.Types.Ph, {}, ChunkBytes(Chunk.Types.PhVolume, {}, PhSphere))
        Dim Wall As Byte() = ChunkBytes(Chunk.Types.WallCollisionContainer, {}, ChunkBytes(Chunk.Types.WallCollision, Data(New Vector3(0, 0, 0), New Vector3(10, 0, 0), New Vector3(0, 0, 1))))
        Dim Bytes As Byte() = FileBytes(CollisionObject, Ph, Wall)
        Dim Root As Chunk = LoadBytes(Bytes).RootChunk

        Dim ObjectChunk = Assert.IsType(Of CollisionObjectChunk)(Root.Children(0))
        Assert.Equal("carBV", ObjectChunk.Name)
        Dim VolumeChunk = Assert.IsType(Of CollisionVolumeChunk)(ObjectChunk.Children(0))
        Assert.Equal(4UI, VolumeChunk.ObjectReferenceIndex)
        Assert.Equal(0.5F, Assert.IsType(Of CollisionSphereChunk)(VolumeChunk.Children(0)).SphereRadius)
        Dim CylinderChunk = Assert.IsType(Of CollisionCylinderChunk)(VolumeChunk.Children(1))
        Assert.Equal({0.3F, 1.5F}, {CylinderChunk.CylinderRadius, CylinderChunk.Length})
        Assert.True(CylinderChunk.FlatEnd)
        ' Index 1 is the cylinder's second vector child, (0, 1, 0).
        Assert.Equal(New Vector3(0, 1, 0), CylinderChunk.GetChildrenOfType(Of CollisionVectorChunk)(Chunk.Types.CollisionVector)(1).Vector)
        Dim BoxChunk = Assert.IsType(Of CollisionOBBChunk)(VolumeChunk.Children(2))
        Assert.Equal({1.0F, 2.0F, 3.0F}, {BoxChunk.Length1, BoxChunk.Length2, BoxChunk.Length3})
        ' The Ph sphere and Ph vector chunks are read into the same CollisionSphereChunk and
        ' CollisionVectorChunk classes as the plain collision chunks.
        Dim PhSphereChunk = Assert.IsType(Of CollisionSphereChunk)(Assert.IsType(Of PhVolumeChunk)(Assert.IsType(Of PhChunk)(Root.Children(1)).Children(0)).Children(0))
        Assert.Equal(New Vector3(5, 6, 7), Assert.IsType(Of CollisionVectorChunk)(PhSphereChunk.Children(0)).Vector)
        Dim WallChunk = Assert.IsType(Of WallCollisionChunk)(Root.Children(2).Children(0))
        Assert.Equal({New Vector3(10, 0, 0), New Vector3(0, 0, 1)}, {WallChunk.End, WallChunk.Normal})
        Assert.Equal(Bytes, SaveBytes(Root.File))
    End Sub

    <Fact>
    Public Sub LocatorAndRoadChunksRoundTrip()
        ' The third field is the type data's length in 4-byte words, followed by the data, the
        ' position and the child count. For example, Data(5UI, 9UI) is 8 bytes, so 2 is written.
        Dim Locator As Func(Of String, UInteger, Byte(), Byte()(), Byte()) =
            Function(Name, LocatorType, TypeData, Children) ChunkBytes(Chunk.Types.Locator2, Data(Name, LocatorType, CUInt(TypeData.Length \ 4), TypeData, New Vector3(10, 2, -30), CUInt(Children.Length)), Children)
        Dim Identity As Object() = {1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F}
        ' Keeps the first three rows of the identity and puts 10, 2, -30 in the fourth. That is
        ' why the trigger's Matrix.M43 reads back as -30.
        Dim Transform As Object() = Identity.Take(12).Concat(New Object() {10.0F, 2.0F, -30.0F, 1.0F}).ToArray()
        Dim Trigger As Byte() = ChunkBytes(Chunk.Types.Trigger, Data(New Object() {"zone1Trigger", 1UI, New Vector3(5, 5, 5)}.Concat(Transform).ToArray()))
        Dim Segment As Byte() = ChunkBytes(Chunk.Types.RoadNodeSegment, Data(New Object() {"r1s0", "shape1"}.Concat(Transform).Concat(Identity).ToArray()))
        ' Word counts from the Locator helper: "carstart" has 4 + 4 + 8 = 16 bytes, or 4 words.
        ' "zone1" pads its 18-character string with 2 zeros to 20 bytes, or 5 words.
        Dim Bytes As Byte() = FileBytes(
            Locator("event", 0, Data(5UI, 9UI), {}),
            Locator("carstart", 3, Data(1.5F, 1UI, DataString("cBlue")), {}),
            Locator("zone1", 5, DataString("l1z1.p3d;l1r1.p3d;"), {Trigger}),
            Locator("interior", 7, Data(DataString("KwikE"), New Vector3(1, 0, 0), New Vector3(0, 1, 0), New Vector3(0, 0, 1)), {}),
            Locator("action", 9, Data(DataString("door"), DataString("joint"), DataString("PlayAnim"), 2UI, 0UI), {}),
            Locator("camera", 12, Data(New Vector3(1, 2, 3), 0.8F, 0.04F, 1UI), {}),
            ChunkBytes(Chunk.Types.PedNode, Data(2UI, New Vector3(0, 0, 0), New Vector3(1, 0, 1))),
            ChunkBytes(Chunk.Types.IntersectionLocatorNode, Data("i1", New Vector3(5, 0, 5), 8.0F, 1UI)),
            ChunkBytes(Chunk.Types.CubeShape, Data("shape1", 0UI, 2UI, 1UI, New Vector3(0, 0, 1), New Vector3(0, 1, 0), New Vector3(0, -1, 0))),
            ChunkBytes(Chunk.Types.RoadNode, Data("r1", 0UI, "i1", "i2", 4UI, New Byte() {50, 1, 0, 0}), Segment))
        Dim Root As Chunk = LoadBytes(Bytes).RootChunk
        ' Only the six Locator2 chunks are returned. The other four chunks stay at Root.Children
        ' indexes 6 to 9.
        Dim Locators As Locator2Chunk() = Root.GetChildrenOfType(Of Locator2Chunk)(Chunk.Types.Locator2)

        Assert.Equal(6, Locators.Length)
        Assert.Equal(New Vector3(10, 2, -30), Locators(0).Position)
        Dim Event0 = Assert.IsType(Of Locator2Chunk.Locator2Type0Data)(Locators(0).Data)
        ' Unknown2 is nullable, and filled here because the data holds a second value.
        Assert.Equal({5UI, 9UI}, {Event0.Unknown, Event0.Unknown2.Value})
        Dim CarStart = Assert.IsType(Of Locator2Chunk.Locator2Type3Data)(Locators(1).Data)
        Assert.Equal({1.5F, 1.0F}, {CarStart.Rotation, CSng(CarStart.ParkedCar.Value)})
        Assert.Equal("cBlue", CarStart.FreeCar)
        Assert.Equal("l1z1.p3d;l1r1.p3d;", Assert.IsType(Of Locator2Chunk.Locator2Type5Data)(Locators(2).Data).DynaLoadData)
        Dim Trig = Assert.IsType(Of TriggerChunk)(Locators(2).Children(0))
        Assert.Equal(New Vector3(5, 5, 5), Trig.HalfExtents)
        Assert.Equal(-30.0F, Trig.Matrix.M43)
        Dim Interior = Assert.IsType(Of Locator2Chunk.Locator2Type7Data)(Locators(3).Data)
        Assert.Equal("KwikE", Interior.InteriorName)
        Assert.Equal(New Vector3(0, 0, 1), Interior.Matrix(2))
        Assert.Equal({"door", "joint", "PlayAnim"}, Assert.IsType(Of Locator2Chunk.Locator2Type9Data)(Locators(4).Data).Unknown)
        Dim StaticCamera = Assert.IsType(Of Locator2Chunk.Locator2Type12Data)(Locators(5).Data)
        Assert.Equal(New Vector3(1, 2, 3), StaticCamera.TargetPosition)
        ' FollowPlayer was written as 1UI, and converts to 1.0 for the comparison.
        Assert.Equal({0.8F, 1.0F}, {StaticCamera.FOV, CSng(StaticCamera.FollowPlayer)})
        Assert.Equal(New Vector3(1, 0, 1), Assert.IsType(Of PedNodeChunk)(Root.Children(6)).Positions(1))
        Assert.Equal(8.0F, Assert.IsType(Of IntersectionLocatorNodeChunk)(Root.Children(7)).Radius)
        Assert.Equal(2UI, Assert.IsType(Of CubeShapeChunk)(Root.Children(8)).Lanes)
        Dim Road = Assert.IsType(Of RoadNodeChunk)(Root.Children(9))
        Assert.Equal({"i1", "i2"}, {Road.StartIntersectionLocatorNode, Road.EndIntersectionLocatorNode})
        Assert.Equal("shape1", Assert.IsType(Of RoadNodeSegmentChunk)(Road.Children(0)).CubeShape)
        Assert.Equal(Bytes, SaveBytes(Root.File))
    End Sub

    <Fact>
    Public Sub ALocatorCountsItsTriggersAndWritesOnlyTheDataItHas()
        Dim File As New File(Nothing)
        ' Parked car and free car are Nothing, so only the rotation should be written.
        Dim Locator As New Locator2Chunk(File, "start", 3, New Locator2Chunk.Locator2Type3Data(0.0!, Nothing, Nothing), New Vector3(1, 2, 3))
        Locator.Add(File.RootChunk)
        Call New TriggerChunk(File, "t", 0, New Vector3(1, 1, 1), Matrix.Identity).Add(Locator)
        ' The expected data has 1 word of type data (the 0.0 rotation alone) and a trigger count
        ' of 1 taken from the child added above, not from any stored field.
        Dim Expected As Byte() = Data("start", 3UI, 1UI, 0.0F, New Vector3(1, 2, 3), 1UI)
        ' Skip(24) steps past the bytes written before the locator's name.
        Assert.Equal(Expected, SaveBytes(File).Skip(24).Take(Expected.Length))

        Dim Zone As New Locator2Chunk.Locator2Type5Data With {.DynaLoadData = "abcd"}
        ' "abcd" fills a whole word, so four zero bytes are added, giving 8 bytes.
        Assert.Equal(DataString("abcd"), Zone.DynaLoadDataData)
        Assert.IsType(Of Locator2Chunk.Locator2Type12Data)(Locator2Chunk.CreateData(12))
    End Sub

    <Fact>
    Public Sub LocatorDataOfTheWrongLengthKeepsItsBytes()
        ' This type-2 locator declares 1 word of data and carries one 0UI.
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.Locator2, Data("l", 2UI, 1UI, 0UI, New Vector3(0, 0, 0), 0UI)))
        Dim File As File = LoadBytes(Bytes)
        ' The chunk fails to parse as a Locator2Chunk, yet the next line shows its bytes are still
        ' saved unchanged.
        Assert.IsType(Of ErrorChunk)(File.RootChunk.Children(0))
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub GroundCollisionBoundsGoWhereAsked()
        Dim Ground As New GroundCollisionChunk(New File(Nothing), {0UI, 1UI, 2UI}, {New Vector3(0, 0, 0), New Vector3(2, 0, 0), New Vector3(0, 4, 0)}, {New Vector3(0, 0, 1)})
        Call New SurfaceTypeListChunk(Ground.File, 0UI, {CByte(1)}).Add(Ground)
        ' Calling UpdateBounds twice still leaves three children, so a second call does not add a
        ' second box and sphere. Both bounds go at index 0, ahead of the surface type list.
        Ground.UpdateBounds(0)
        Ground.UpdateBounds(0)
        Assert.Equal(3, Ground.Children.Count)
        Dim Box = Assert.IsType(Of BoundingBoxChunk)(Ground.Children(0))
        ' The box is the per-axis minimum and maximum of the three positions: (0,0,0) to (2,4,0).
        Assert.Equal({New Vector3(0, 0, 0), New Vector3(2, 4, 0)}, {Box.Low, Box.High})
        Dim Sphere = Assert.IsType(Of BoundingSphereChunk)(Ground.Children(1))
        Assert.Equal(New Vector3(1, 2, 0), Sphere.Centre)
        ' √5 ≈ 2.23607 is half the box diagonal √(2²+4²), and also the distance from (1,2,0) to
        ' each of the three points. It is compared to 5 decimal places.
        Assert.Equal(Math.Sqrt(5), Sphere.Radius, 5)
        Assert.IsType(Of SurfaceTypeListChunk)(Ground.Children(2))
    End Sub
End Class
