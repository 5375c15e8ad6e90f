Imports SlimDX

''' <summary>
''' Round-trip tests for mesh, skin, shadow skin and shadow mesh chunks. Most tests write a file's
''' bytes by hand, load them, check the typed chunks and expect saving to give back exactly the same
''' bytes, while the last two build chunks in memory instead.
''' </summary>
Public Class GeometryChunkTests
    Shared Sub New()
        ' AddTypes runs once, before any test in the class loads or creates chunks, through the
        ' shared constructor.
        AddTypes()
    End Sub

    ''' <summary>
    ''' Chunk data from values: strings as Pure3D strings, singles as floats, byte arrays as they
    ''' are, anything else as a UInt32.
    ''' </summary>
    Private Shared Function Data(ParamArray Values As Object()) As Byte()
        ' The Data helper's Else branch catches every untyped integer literal such as 0, 3 or
        ' &H2031, so each is written as a 4-byte UInt32. A negative Integer would make CUInt throw
        ' an OverflowException, so signed fields cannot be built with this helper.
        Using Stream As New IO.MemoryStream()
            Dim Writer As New IO.BinaryWriter(Stream)
            For Each Value As Object In Values
                If TypeOf Value Is String Then
                    WriteString(Writer, CStr(Value))
                ElseIf TypeOf Value Is Single Then
                    Writer.Write(CSng(Value))
                ElseIf TypeOf Value Is Byte() Then
                    Writer.Write(DirectCast(Value, Byte()))
                Else
                    Writer.Write(CUInt(Value))
                End If
            Next
            ' The writer is never flushed or disposed; the bytes are taken straight from the
            ' memory stream.
            Return Stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub AMeshWithAnOldPrimGroupRoundTrips()
        ' The bounds values are consistent with the three positions (0,0,0), (2,0,0) and (0,4,0):
        ' the box runs from (0,0,0) to (2,4,0), its centre is (1,2,0), and the sphere radius
        ' 2.236068 is half the box diagonal, the square root of 1 + 4. The colour &H800000FF is
        ' read as ARGB and comes back as FromArgb(128, 0, 0, 255).
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.Mesh, Data("Crate", 0, 1),
            ChunkBytes(Chunk.Types.OldPrimGroup, Data(0, "crate_m", 0, &H2031, 3, 3, 0),
                ChunkBytes(Chunk.Types.PositionList, Data(3, 0F, 0F, 0F, 2F, 0F, 0F, 0F, 4F, 0F)),
                ChunkBytes(Chunk.Types.NormalList, Data(3, 0F, 0F, 1F, 0F, 0F, 1F, 0F, 0F, 1F)),
                ChunkBytes(Chunk.Types.UVList, Data(3, 0, 0F, 0F, 1F, 0F, 0F, 1F)),
                ChunkBytes(Chunk.Types.ColourList, Data(3, &HFFFF0000UI, &HFF00FF00UI, &H800000FFUI)),
                ChunkBytes(Chunk.Types.IndexList, Data(3, 0, 2, 1))),
            ChunkBytes(Chunk.Types.BBox, Data(0F, 0F, 0F, 2F, 4F, 0F)),
            ChunkBytes(Chunk.Types.BSphere, Data(1F, 2F, 0F, 2.236068F)),
            ChunkBytes(Chunk.Types.RenderStatus, Data(1))))
        Dim File As File = LoadBytes(Bytes)
        ' The mesh is the first child of the root chunk, and its own children follow the written
        ' order: prim group, box, sphere, render status.
        Dim Mesh As MeshChunk = Assert.IsType(Of MeshChunk)(File.RootChunk.Children(0))
        Assert.Equal("Crate", Mesh.Name)
        Dim Group As OldPrimGroupChunk = Assert.IsType(Of OldPrimGroupChunk)(Assert.Single(Mesh.GetOldPrimGroups()))
        ' The vertex-type word &H2031 must read back as exactly the flags listed here, and the two
        ' 3s after it as the vertex and index counts.
        Assert.Equal({"crate_m", "TriangleList", "UV, Normal, RGBA, Position", "3", "3"}, {Group.ShaderName, Group.PrimitiveType.ToString(), Group.VertexType.ToString(), Group.NumVertices.ToString(), Group.NumIndices.ToString()})
        Assert.Equal(New Vector3(0, 4, 0), Group.GetPositionList().Positions(2))
        Assert.Equal(New Vector3(0, 0, 1), Group.GetNormalList().Normals(1))
        Assert.Equal(New Vector2(1, 0), Group.GetUVList().UVs(1))
        Assert.Equal(Drawing.Color.FromArgb(128, 0, 0, 255), Group.GetColourList().Colours(2))
        ' GetIndexList is called through the IOldPrimGroupChunk interface, the same way the shadow
        ' mesh test reaches its indices.
        Dim Indices As IIndexListChunk = DirectCast(Group, IOldPrimGroupChunk).GetIndexList()
        Assert.Equal(2UI, Indices.GetIndexAt(1))
        Assert.Equal(1UI, Assert.IsType(Of RenderStatusChunk)(Mesh.Children(3)).CastShadow)
        ' Saving the loaded file must reproduce every byte, so any field the loader skips or
        ' reorders fails this test.
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub SkinsAndShadowSkinsRoundTrip()
        ' The skin's prim group carries a vertex shader, matrix, weight and palette lists, and two
        ' memory-image chunks. Each memory-image chunk is a 4-byte length followed by that many
        ' raw bytes, and the weight list holds three floats per vertex.
        Dim Bytes As Byte() = FileBytes(
            ChunkBytes(Chunk.Types.Skin, Data("Hand", 3, "Hand_skel", 1),
                ChunkBytes(Chunk.Types.PrimGroup, Data(0, "skin_m", 1, &H2181, 2, 4, 2, 0, 1, 0, 0),
                    ChunkBytes(Chunk.Types.VertexShader, Data("vs_skin")),
                    ChunkBytes(Chunk.Types.PositionList, Data(2, 0F, 1F, 0F, 0F, 2F, 0F)),
                    ChunkBytes(Chunk.Types.MatrixList, Data(2, 0UI, &H10000UI)),
                    ChunkBytes(Chunk.Types.WeightList, Data(2, 1F, 0F, 0F, 0.25F, 0.75F, 0F)),
                    ChunkBytes(Chunk.Types.MatrixPalette, Data(2, 5, 7)),
                    ChunkBytes(Chunk.Types.PrimGroupMemoryImageVertex, Data(4, New Byte() {1, 2, 3, 4})),
                    ChunkBytes(Chunk.Types.PrimGroupMemoryImageIndex, Data(4, New Byte() {0, 0, 1, 0})))),
            ChunkBytes(Chunk.Types.ShadowSkin, Data("HandShadow", 0, "Hand_skel", 3, 1),
                ChunkBytes(Chunk.Types.PositionList, Data(3, 0F, 0F, 0F, 1F, 0F, 0F, 0F, 1F, 0F)),
                ChunkBytes(Chunk.Types.Topology, Data(1, 0, 2, 1, 0, 0, 0)),
                ChunkBytes(Chunk.Types.SortOrder, Data(0.5F))))
        Dim File As File = LoadBytes(Bytes)
        Dim Skin As SkinChunk = Assert.IsType(Of SkinChunk)(File.RootChunk.Children(0))
        Assert.Equal({"Hand", "3", "Hand_skel"}, {Skin.Name, Skin.Version.ToString(), DirectCast(Skin, ISkinChunk).SkeletonName})
        ' Only the first prim group is checked, through the same GetOldPrimGroups accessor that
        ' meshes use.
        Dim Group As PrimGroupChunk = Assert.IsType(Of PrimGroupChunk)(Skin.GetOldPrimGroups()(0))
        Assert.Equal({2UI, 1UI}, {Group.NumMatrices, Group.Optimised})
        Assert.Equal("vs_skin", Assert.IsType(Of VertexShaderChunk)(Group.Children(0)).Name)
        Assert.Equal(1, CInt(Group.GetMatrixList().Matrices(1).R))
        Assert.Equal(New Vector3(0.25F, 0.75F, 0), Group.GetWeightList().Weights(1))
        Assert.Equal(7UI, Group.GetMatrixPalette().Matrices(1))
        ' Child indices 5 and 6 are the two memory-image chunks, because the vertex shader is
        ' child 0.
        Assert.Equal({1, 2, 3, 4}, Assert.IsType(Of PrimGroupMemoryImageVertexChunk)(Group.Children(5)).MemoryImageVertex.Select(Function(B) CInt(B)))
        Assert.Equal(4, Assert.IsType(Of PrimGroupMemoryImageIndexChunk)(Group.Children(6)).MemoryImageIndex.Length)

        Dim Shadow As ShadowSkinChunk = Assert.IsType(Of ShadowSkinChunk)(File.RootChunk.Children(1))
        Assert.Equal({"HandShadow", "Hand_skel"}, {Shadow.Name, DirectCast(Shadow, ISkinChunk).SkeletonName})
        ' The shadow skin's sort order is its third child, after the position list and the
        ' topology.
        Assert.Equal(0.5F, Assert.IsType(Of SortOrderChunk)(Shadow.Children(2)).SortOrder)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub AShadowMeshIsItsOwnTriangleListWhoseIndicesAreItsTopology()
        ' A shadow mesh is built in memory without a file. Each topology entry starts with the
        ' three vertex indices of one triangle, so the triangles (0,1,2) and (2,1,3) give six
        ' indices in that order.
        Dim Shadow As New ShadowMeshChunk(Nothing, Chunk.Types.ShadowMesh) With {.NumVertices = 4, .NumTriangles = 2}
        ' Calling Add on a new chunk attaches it as a child of the chunk passed in.
        Call New PositionListChunk(Nothing, New Vector3(3) {}).Add(Shadow)
        Dim Topology As New TopologyChunk(Nothing)
        Topology.Topology2.Add(New TopologyChunk.Topology(0, 1, 2, 1, 1, 1))
        Topology.Topology2.Add(New TopologyChunk.Topology(2, 1, 3, 0, 0, 0))
        Topology.Add(Shadow)
        ' The shadow mesh acts as its own single prim group, so the same object comes back from
        ' GetOldPrimGroups.
        Assert.Same(Shadow, Assert.Single(DirectCast(Shadow, IMeshChunk).GetOldPrimGroups()))
        Dim Group As IOldPrimGroupChunk = Shadow
        Assert.Equal(OldPrimGroupChunk.PrimitiveTypes.TriangleList, Group.PrimitiveType)
        ' NumIndices is three per triangle: 2 triangles × 3 = 6.
        Assert.Equal(6UI, Group.NumIndices)
        Dim Indices As IIndexListChunk = Group.GetIndexList()
        Assert.Equal({0UI, 1UI, 2UI, 2UI, 1UI, 3UI}, Enumerable.Range(0, 6).Select(Function(I) Indices.GetIndexAt(I)))
    End Sub

    ''' <summary>
    ''' A mesh built as the model import builds it: its prim group count and its groups' vertex
    ''' type come from the children, and UpdateBounds adds bounds, then updates them in place.
    ''' </summary>
    <Fact>
    Public Sub ABuiltMeshGetsItsCountsVertexTypeAndBounds()
        Dim File As New File(Nothing)
        Dim Mesh As New MeshChunk(File, "Ramp", 0)
        ' The mesh is attached to the root chunk first, so later children are added to a chunk
        ' that is already in the file.
        Mesh.Add(File.RootChunk)
        Call New RenderStatusChunk(File, 1).Add(Mesh)
        Dim Group As New OldPrimGroupChunk(File, 0, "ramp_m", OldPrimGroupChunk.PrimitiveTypes.TriangleList) With {.NumVertices = 3, .NumIndices = 3}
        Dim Positions As New PositionListChunk(File, {New Vector3(0, 0, 0), New Vector3(4, 0, 0), New Vector3(0, 0, 2)})
        Positions.Add(Group)
        ' The UV lists are added as channel 1 before channel 0, yet GetUVLists returns them
        ' ordered 0 then 1.
        Call New UVListChunk(File, 1, New Vector2(2) {}).Add(Group)
        Call New UVListChunk(File, 0, New Vector2(2) {}).Add(Group)
        Call New NormalListChunk(File, New Vector3(2) {}).Add(Group)
        ' The group is inserted at index 0, ahead of the render status that was added first.
        Group.Add(Mesh, 0)
        Assert.Equal({0UI, 1UI}, Group.GetUVLists().Select(Function(List) List.Channel))
        ' Two UV lists give UV2. There is no colour list, so RGBA is absent from the vertex type.
        Assert.Equal(VertexTypes.UV2 Or VertexTypes.Normal Or VertexTypes.Position, DirectCast(Group, IOldPrimGroupChunk).VertexType)

        ' UpdateBounds(1) inserts the box and the sphere at index 1, giving the children group,
        ' box, sphere, render status. For the positions (0,0,0), (4,0,0) and (0,0,2), the box is
        ' (0,0,0) to (4,0,2), the centre is (2,0,1) and the radius is the square root of 2² + 1² =
        ' 5.
        Mesh.UpdateBounds(1)
        Dim Box As BoundingBoxChunk = Assert.IsType(Of BoundingBoxChunk)(Mesh.Children(1))
        Dim Sphere As BoundingSphereChunk = Assert.IsType(Of BoundingSphereChunk)(Mesh.Children(2))
        Assert.Equal({New Vector3(0, 0, 0), New Vector3(4, 0, 2), New Vector3(2, 0, 1)}, {Box.Low, Box.High, Sphere.Centre})
        Assert.Equal(CSng(Math.Sqrt(5)), Sphere.Radius, 5)
        Assert.IsType(Of RenderStatusChunk)(Mesh.Children(3))

        ' Positions(1) is indexed as an array element, so setting X changes the stored vector
        ' itself rather than a copy.
        Positions.Positions(1).X = 8
        ' Without an index, UpdateBounds adds no chunks; it rewrites the existing box, so the Box
        ' reference taken earlier sees the new High of (8,0,2).
        Mesh.UpdateBounds()
        Assert.Equal(4, Mesh.Children.Count)
        Assert.Equal(New Vector3(8, 0, 2), Box.High)

        Dim Reloaded As File = LoadBytes(SaveBytes(File))
        Dim Mesh2 As MeshChunk = Reloaded.RootChunk.Children(0)
        Assert.Single(Mesh2.GetOldPrimGroups())
        ' The first 24 bytes come before the mesh's data. The next 13 bytes are the name and two
        ' UInt32s, and the last of these is 1, the single prim group counted from the children
        ' rather than taken from the constructor.
        Assert.Equal(Data("Ramp", 0, 1), SaveBytes(Reloaded).Skip(24).Take(13))
        Assert.Equal(VertexTypes.UV2 Or VertexTypes.Normal Or VertexTypes.Position, DirectCast(Mesh2.GetOldPrimGroups()(0), OldPrimGroupChunk).VertexType)
    End Sub
End Class
