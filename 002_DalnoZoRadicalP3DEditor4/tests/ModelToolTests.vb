Imports System.Xml
Imports System.Drawing
Imports SlimDX

''' <summary>
''' The model, skin and skeleton tools, run from the Tools menu on a file open in the main window,
''' with their file dialogs and messages answered.
''' </summary>
Public Class ModelToolTests
    ''' <summary>
    ''' Builds a shader chunk with a TEX texture and an opaque DIFF colour of (255, 0, 51). The
    ''' exports expect "Kd 1 0 0.2" because each channel is divided by 255, so 51 / 255 = 0.2.
    ''' </summary>
    Private Shared Function Shader(File As File, Name As String, Texture As String) As ShaderChunk
        Dim Result As New ShaderChunk(File, Chunk.Types.Shader) With {.Name = Name}
        Result.SetTextureParam("TEX", Texture)
        Result.SetColourParam("DIFF", Color.FromArgb(255, 255, 0, 51))
        Return Result
    End Function

    ''' <summary>
    ''' These are the corners of a 2 by 2 quad whose far edge is raised to z = 1, so the bounds span
    ''' z 0 to 1 and the OBJ export's z sign flip shows in "v 0 2 -1".
    ''' </summary>
    Private Shared ReadOnly QuadPositions As Vector3() = {New Vector3(0, 0, 0), New Vector3(2, 0, 0), New Vector3(0, 2, 1), New Vector3(2, 2, 1)}

    ''' <summary>
    ''' A triangle-list primitive group of Positions (with UVs and normals), indexed by Indices or
    ''' in order; a skin's group also gets each vertex's matrices.
    ''' </summary>
    Private Shared Function PrimGroup(File As File, ShaderName As String, Positions As Vector3(), Optional Indices As UInteger() = Nothing, Optional Matrices As Color() = Nothing, Optional Weights As Vector3() = Nothing, Optional Palette As UInteger() = Nothing) As OldPrimGroupChunk
        ' NumIndices is the length of Indices when they are given. Otherwise it is the vertex
        ' count, because a non-indexed list draws its vertices in order. The indexed quad below
        ' gives 4 vertices and 6 indices.
        Dim Group As New OldPrimGroupChunk(File, 0, ShaderName, OldPrimGroupChunk.PrimitiveTypes.TriangleList) With {.NumVertices = CUInt(Positions.Length), .NumIndices = CUInt(If(Indices, Positions).Length)}
        ' "Call" lets a method be invoked on a New expression used as a statement. Add puts each
        ' new list chunk under Group, in the order written here.
        Call New PositionListChunk(File, Positions).Add(Group)
        ' Every normal is +Z. The OBJ export writes each one as "vn 0 0 -1", which shows the same
        ' z flip as the positions.
        Call New NormalListChunk(File, Positions.Select(Function(P) New Vector3(0, 0, 1)).ToArray()).Add(Group)
        ' Each UV is the position halved, so the 2-wide quad maps onto 0 to 1. For example, (2, 0,
        ' 0) gives UV (1, 0), which the OBJ export writes as "vt 1 1" because it flips V to 1 - V.
        Call New UVListChunk(File, 0, Positions.Select(Function(P) New Vector2(P.X / 2, P.Y / 2)).ToArray()).Add(Group)
        ' The matrix, weight and palette lists are added only for skin groups. The index list is
        ' added last, and only when indices are given.
        If Matrices IsNot Nothing Then Call New MatrixListChunk(File, Matrices).Add(Group)
        If Weights IsNot Nothing Then Call New WeightListChunk(File, Weights).Add(Group)
        If Palette IsNot Nothing Then Call New MatrixPaletteChunk(File, Palette).Add(Group)
        If Indices IsNot Nothing Then Call New IndexListChunk(File, Indices).Add(Group)
        Return Group
    End Function

    ''' <summary>
    ''' Children are added in argument order, so tests can pick them out by their index in Children.
    ''' </summary>
    Private Shared Function Mesh(File As File, Name As String, ParamArray Children As Chunk()) As MeshChunk
        Dim Result As New MeshChunk(File, Name, 0)
        For Each Child As Chunk In Children
            Child.Add(Result)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Joins the children's chunk types with spaces, so one string assertion checks both which
    ''' chunks exist and their order.
    ''' </summary>
    Private Shared Function TypeNames(Chunks As IEnumerable(Of Chunk)) As String
        Return String.Join(" ", Chunks.Select(Function(Child) Child.Type.ToString()))
    End Function

    Private Shared Function Lines(Path As String) As String()
        ' Blank lines are dropped, so the assertions do not depend on where the exporter puts
        ' empty separator lines.
        Return IO.File.ReadAllLines(Path).Where(Function(Line) Line <> "").ToArray()
    End Function

    <Fact>
    Public Sub ExportsAMeshToOBJAndMTL()
        Dim OBJPath As String = TempPath("box.obj")
        ' The shader is child 0, so Children(1) is the mesh the tool runs on, and OBJPath is the
        ' path it writes to.
        WithFile(Function(File) {Shader(File, "box_m", "box_t"), Mesh(File, "box", PrimGroup(File, "box_m", QuadPositions, {0, 1, 2, 2, 1, 3}))},
                 Sub(Window, File) RunTool(Window, File.RootChunk.Children(1), "Export Model OBJ...", OBJPath))
        ' Positions and normals have z negated and V is flipped. Each triangle is written 1-based
        ' with its winding reversed: indices 0, 1, 2 become "f 3 2 1", and 2, 1, 3 become "f 4 2
        ' 3".
        Assert.Equal({"mtllib box.mtl", "v 0 0 0", "v 2 0 0", "v 0 2 -1", "v 2 2 -1", "vt 0 1", "vt 1 1", "vt 0 0", "vt 1 0",
                      "vn 0 0 -1", "vn 0 0 -1", "vn 0 0 -1", "vn 0 0 -1", "g box", "usemtl box_m", "f 3/3/3 2/2/2 1/1/1", "f 4/4/4 2/2/2 3/3/3"}, Lines(OBJPath))
        ' The material file sits beside the OBJ under the same name with a .mtl extension. The
        ' shader's texture name gets ".png" added.
        Assert.Equal({"newmtl box_m", "Kd 1 0 0.2", "map_Kd box_t.png"}, Lines(IO.Path.ChangeExtension(OBJPath, "mtl")))
    End Sub

    <Fact>
    Public Sub ExportsAllStaticWorldMeshModelsAndRoadRageWorldModels()
        ' The first three quad corners make one triangle, so every mesh here adds exactly three
        ' vertices.
        Dim Triangle As Vector3() = QuadPositions.Take(3).ToArray()
        Dim AllPath As String = TempPath("world.obj"), RoadRagePath As String = TempPath("roadrage.obj")
        WithFile(Function(File)
                     ' Two static world meshes each wrap a mesh. Beside them sit two loose meshes,
                     ' one named "static_road" and one not, so each tool's choice of meshes can be
                     ' told apart.
                     Dim World1 As New StaticWorldMeshChunk(File, "w1", 0, 0), World2 As New StaticWorldMeshChunk(File, "w2", 0, 0)
                     Mesh(File, "w1", PrimGroup(File, "a_m", Triangle)).Add(World1)
                     Mesh(File, "w2", PrimGroup(File, "a_m", Triangle)).Add(World2)
                     Return {Shader(File, "a_m", "a_t"), World1, World2, Mesh(File, "static_road", PrimGroup(File, "a_m", Triangle)), Mesh(File, "other", PrimGroup(File, "a_m", Triangle))}
                 End Function,
                 Sub(Window, File)
                     RunTool(Window, File.RootChunk, "Export All Static World Mesh Models OBJ...", AllPath)
                     RunTool(Window, File.RootChunk, "Export All Road Rage World Models...", RoadRagePath)
                 End Sub)
        Dim Faces = Function(Path As String) Lines(Path).Where(Function(Line) Line.StartsWith("g ") OrElse Line.StartsWith("f ") OrElse Line.StartsWith("usemtl ")).ToArray()
        ' Six vertices means only the two world meshes' triangles were written, at three vertices
        ' each. The two loose meshes were left out.
        Assert.Equal(6, Lines(AllPath).Count(Function(Line) Line.StartsWith("v ")))
        ' Vertex numbering runs across the whole file, so w2's face refers to vertices 4 to 6.
        ' "usemtl" is not repeated for w2, which uses the same shader.
        Assert.Equal({"g w1", "usemtl a_m", "f 3/3/3 2/2/2 1/1/1", "g w2", "f 6/6/6 5/5/5 4/4/4"}, Faces(AllPath))
        ' This tool picks up only the loose mesh named static_road, and its indices start again
        ' from 1 in its own file.
        Assert.Equal({"g static_road", "usemtl a_m", "f 3/3/3 2/2/2 1/1/1"}, Faces(RoadRagePath))
        Assert.Equal({"newmtl a_m", "Kd 1 0 0.2", "map_Kd a_t.png"}, Lines(IO.Path.ChangeExtension(RoadRagePath, "mtl")))
    End Sub

    <Fact>
    Public Sub AddsMissingRenderStatusChunks()
        ' Mesh "a" has no render status chunk, while mesh "b" already has one with a value of 0.
        ' This tests both adding a missing chunk and leaving an existing one alone.
        Dim Saved As File = WithFile(Function(File) {Mesh(File, "a", PrimGroup(File, "m", QuadPositions)), Mesh(File, "b", New RenderStatusChunk(File, 0))},
                                     Sub(Window, File)
                                         ' Only one of the two versions of the tool is in the menu.
                                         Assert.Single(MenuTexts(Window, File.RootChunk), "Add Missing Render Status Chunks")
                                         ' The tool runs once on the root and covers every mesh
                                         ' below it.
                                         RunTool(Window, File.RootChunk, "Add Missing Render Status Chunks")
                                         ' Once no mesh lacks a render status chunk, the tool is
                                         ' no longer offered.
                                         Assert.DoesNotContain("Add Missing Render Status Chunks", MenuTexts(Window, File.RootChunk))
                                     End Sub)
        Dim A As Chunk = Saved.RootChunk.Children(0), B As Chunk = Saved.RootChunk.Children(1)
        ' The new render status chunk is appended after the primitive group.
        Assert.Equal("OldPrimGroup RenderStatus", TypeNames(A.Children))
        ' A newly added render status has CastShadow set to 1.
        Assert.Equal(1UI, DirectCast(A.Children(1), RenderStatusChunk).CastShadow)
        ' Mesh b keeps its own chunk with its value of 0 and gets no second one.
        Assert.Equal(0UI, DirectCast(Assert.Single(B.Children), RenderStatusChunk).CastShadow)
    End Sub

    <Fact>
    Public Sub MakesAMeshWireframe()
        ' RunTool returns the messages shown while the tool ran. They are captured here and
        ' checked after the file is saved.
        Dim Messages As List(Of String) = Nothing
        Dim Saved As File = WithFile(Function(File) {Mesh(File, "box", PrimGroup(File, "m", QuadPositions, {0, 1, 2, 2, 1, 3}))},
                                     Sub(Window, File)
                                         Messages = RunTool(Window, File.RootChunk.Children(0), "Convert To Wireframe")
                                         ' A mesh whose groups are already line lists is no longer
                                         ' offered the conversion.
                                         Assert.DoesNotContain("Convert To Wireframe", MenuTexts(Window, File.RootChunk.Children(0)))
                                     End Sub)
        ' The tool shows exactly one confirmation message before converting.
        Assert.StartsWith("This will convert mesh data for this chunk to wireframe.", Assert.Single(Messages))
        Dim Group As OldPrimGroupChunk = DirectCast(Saved.RootChunk.Children(0).Children(0), OldPrimGroupChunk)
        Assert.Equal(OldPrimGroupChunk.PrimitiveTypes.LineList, Group.PrimitiveType)
        ' The quad's five edges, the shared one once.
        Assert.Equal({0UI, 1, 1, 2, 2, 0, 1, 3, 3, 2}, Group.GetIndexList().Indices)
        ' Two triangles give six edges. Edge 2-1 of the second triangle repeats 1-2 of the first,
        ' which leaves 5 edges at 2 indices each, so 10 indices.
        Assert.Equal(10UI, Group.NumIndices)
    End Sub

    <Fact>
    Public Sub UpdatesAMeshsBoundsAfterItsPositionsChange()
        ' The bounding box and sphere start with placeholder values. They sit among other children
        ' so the test can check that they are updated in place.
        Dim Saved As File = WithFile(Function(File) {Mesh(File, "box", PrimGroup(File, "m", QuadPositions), New BoundingBoxChunk(File, Chunk.Types.BBox), New BoundingSphereChunk(File, Chunk.Types.BSphere), New RenderStatusChunk(File, 1))},
                                     Sub(Window, File)
                                         Dim Group As OldPrimGroupChunk = DirectCast(File.RootChunk.Children(0).Children(0), OldPrimGroupChunk)
                                         ' The positions are moved 10 along x after the file is
                                         ' built, so the stored bounds are now out of date.
                                         Group.GetPositionList().Positions = QuadPositions.Select(Function(P) P + New Vector3(10, 0, 0)).ToArray()
                                         RunTool(Window, File.RootChunk.Children(0), "Update Bounds")
                                     End Sub)
        Dim Children As Chunk() = Saved.RootChunk.Children(0).Children.ToArray()
        ' The child order is unchanged, which shows the existing bounds chunks were overwritten
        ' rather than new ones added.
        Assert.Equal("OldPrimGroup BBox BSphere RenderStatus", TypeNames(Children))
        ' The new box runs x 10 to 12, y 0 to 2 and z 0 to 1, taken from the shifted quad corners.
        Assert.Equal({New Vector3(10, 0, 0), New Vector3(12, 2, 1)}, {DirectCast(Children(1), BoundingBoxChunk).Low, DirectCast(Children(1), BoundingBoxChunk).High})
        ' The sphere's centre is the box's midpoint: (10 + 12) / 2, (0 + 2) / 2, (0 + 1) / 2.
        Assert.Equal(New Vector3(11, 1, 0.5F), DirectCast(Children(2), BoundingSphereChunk).Centre)
        ' The radius is the distance from the centre (11, 1, 0.5) to the corner (10, 0, 0): sqrt(1
        ' + 1 + 0.25) = 1.5.
        Assert.Equal(1.5F, DirectCast(Children(2), BoundingSphereChunk).Radius)
    End Sub

    Private Shared Function Skeleton(File As File, Name As String, ParamArray Joints As String()) As SkeletonChunk
        Dim Result As New SkeletonChunk(File, Name)
        For I As Integer = 0 To Joints.Length - 1
            Dim Joint As New SkeletonJointChunk(File, Joints(I), 0, 0, 0, 0, 0, 0, Matrix.Translation(I, 0, 0))
            Call New SkeletonJointBonePreserveChunk(File, 1).Add(Joint)
            Joint.Add(Result)
        Next
        Return Result
    End Function

    <Fact>
    Public Sub ExportsASkinToXMLAndImportsItBack()
        Dim XMLPath As String = TempPath("body.xml")
        Dim Document As New XmlDocument()
        Dim Saved As File = WithFile(Function(File)
                                         ' The skin names skeleton "sk", and the export looks up
                                         ' that skeleton to list the joints.
                                         Dim Skin As New SkinChunk(File, Chunk.Types.Skin) With {.Name = "body", .SkeletonName = "sk"}
                                         ' Three non-indexed vertices. Each Color carries palette
                                         ' slots: the alpha byte holds the slot for the x weight
                                         ' and the red byte the slot for the y weight. The palette
                                         ' {0, 1} maps slot 0 to joint 0 (root) and slot 1 to
                                         ' joint 1 (arm).
                                         PrimGroup(File, "skin_m", QuadPositions.Take(3).ToArray(), Nothing, {Color.FromArgb(0, 0, 0, 0), Color.FromArgb(1, 0, 0, 0), Color.FromArgb(0, 1, 0, 0)},
                                                   {New Vector3(1, 0, 0), New Vector3(1, 0, 0), New Vector3(0.25F, 0.75F, 0)}, {0UI, 1}).Add(Skin)
                                         Return {Skeleton(File, "sk", "root", "arm"), Shader(File, "skin_m", "skin_t"), Skin}
                                     End Function,
                                     Sub(Window, File)
                                         ' The skin is child 2, after the skeleton and the shader.
                                         RunTool(Window, File.RootChunk.Children(2), "Export Skin", XMLPath)
                                         Document.Load(XMLPath)
                                         ' The file is edited before it is imported back.
                                         DirectCast(Document.SelectSingleNode("/Skin/Mesh/Shader/Vertex"), XmlElement).SetAttribute("PositionX", "5")
                                         Document.Save(XMLPath)
                                         ' Importing reads the edited file back over the same skin
                                         ' chunk.
                                         RunTool(Window, File.RootChunk.Children(2), "Import Skin", XMLPath)
                                     End Sub)
        ' The joints are written from the skin's skeleton, in the skeleton's order.
        Assert.Equal({"root", "arm"}, Document.SelectNodes("/Skin/Joint/@Name").Cast(Of XmlNode)().Select(Function(Node) Node.Value))
        Assert.Equal("skin_t", Document.SelectSingleNode("/Skin/Shader[@Name='skin_m']/@TextureName").Value)
        ' Only non-zero weights are written. Vertex 0 has weights (1, 0, 0) and gives only "root
        ' 1". Vertex 2 has alpha slot 0 at 0.25 and red slot 1 at 0.75, giving root and arm.
        Assert.Equal({"root 1", "arm 1", "root 0.25", "arm 0.75"}, Document.SelectNodes("/Skin/Mesh[@Name='body']/Shader[@Name='skin_m']/Vertex/Matrix").Cast(Of XmlElement)().Select(Function(Element) Element.GetAttribute("Name") & " " & Element.GetAttribute("Weight")))
        Dim Imported As Chunk = Saved.RootChunk.Children(2)
        ' The import replaces the skin's children with one group and newly computed bounds.
        Assert.Equal("OldPrimGroup BBox BSphere", TypeNames(Imported.Children))
        Dim Group As OldPrimGroupChunk = DirectCast(Imported.Children(0), OldPrimGroupChunk)
        ' NumIndices is 3 because the group stays non-indexed. NumMatrices is 2, the palette size.
        Assert.Equal({"skin_m", "3", "3", "2"}, {Group.ShaderName, CStr(Group.NumVertices), CStr(Group.NumIndices), CStr(Group.NumMatrices)})
        ' Only the first vertex's x changed, from the edited attribute. The other positions came
        ' back unchanged.
        Assert.Equal({New Vector3(5, 0, 0), QuadPositions(1), QuadPositions(2)}, Group.GetPositionList().Positions)
        Assert.Equal({New Vector2(0, 0), New Vector2(1, 0), New Vector2(0, 1)}, Group.GetUVList().UVs)
        ' The slot bytes land back in their channels: alpha 1 is &H1000000 and red 1 is &H10000.
        Assert.Equal({0, &H1000000, &H10000}, Group.GetMatrixList().Matrices.Select(Function(Slots) Slots.ToArgb()))
        Assert.Equal({New Vector3(1, 0, 0), New Vector3(1, 0, 0), New Vector3(0.25F, 0.75F, 0)}, Group.GetWeightList().Weights)
        Assert.Equal({0UI, 1}, Group.GetMatrixPalette().Matrices)
        ' With no index list, the vertices are drawn in order.
        Assert.Null(Group.GetIndexList())
    End Sub

    <Fact>
    Public Sub ImportsAModelXMLAsAMesh()
        Dim XMLPath As String = TempPath("model.xml")
        ' The triangles use the vertices in the order 0, 2, 1, 3. Only the last vertex has an
        ' Alpha attribute.
        IO.File.WriteAllText(XMLPath, "<Model><Shader Name=""m1"" TextureName=""t1""/><Mesh Name=""x"" VertexCount=""4"" PrimitiveCount=""2""><Shader Name=""m1"">" &
            "<Vertex PositionX=""0"" PositionY=""0"" PositionZ=""0"" NormalX=""0"" NormalY=""1"" NormalZ=""0"" U=""0"" V=""0"" Red=""255"" Green=""0"" Blue=""0""/>" &
            "<Vertex PositionX=""4"" PositionY=""0"" PositionZ=""0"" NormalX=""0"" NormalY=""1"" NormalZ=""0"" U=""1"" V=""0"" Red=""0"" Green=""255"" Blue=""0""/>" &
            "<Vertex PositionX=""0"" PositionY=""0"" PositionZ=""4"" NormalX=""0"" NormalY=""1"" NormalZ=""0"" U=""0"" V=""1"" Red=""0"" Green=""0"" Blue=""255""/>" &
            "<Vertex PositionX=""4"" PositionY=""0"" PositionZ=""4"" NormalX=""0"" NormalY=""1"" NormalZ=""0"" U=""1"" V=""1"" Red=""9"" Green=""9"" Blue=""9"" Alpha=""9""/>" &
            "<Primitive Vertex1=""0"" Vertex2=""2"" Vertex3=""1""/><Primitive Vertex1=""1"" Vertex2=""2"" Vertex3=""3""/></Shader></Mesh></Model>")
        ' The mesh already has a group and a render status, so the test can check what the import
        ' replaces and what it keeps.
        Dim Saved As File = WithFile(Function(File) {Mesh(File, "x", PrimGroup(File, "old", QuadPositions), New RenderStatusChunk(File, 1))},
                                     Sub(Window, File) RunTool(Window, File.RootChunk.Children(0), "Import Model XML...", XMLPath))
        Dim Children As Chunk() = Saved.RootChunk.Children(0).Children.ToArray()
        ' The render status is kept, and new bounds chunks are placed between it and the group.
        Assert.Equal("OldPrimGroup BBox BSphere RenderStatus", TypeNames(Children))
        Dim Group As OldPrimGroupChunk = DirectCast(Children(0), OldPrimGroupChunk)
        ' NumIndices is 6 because there are two triangles at three indices each.
        Assert.Equal({"m1", "4", "6"}, {Group.ShaderName, CStr(Group.NumVertices), CStr(Group.NumIndices)})
        ' The vertices come in the order the triangles first use them.
        Assert.Equal({New Vector3(0, 0, 0), New Vector3(0, 0, 4), New Vector3(4, 0, 0), New Vector3(4, 0, 4)}, Group.GetPositionList().Positions)
        Assert.Equal(New Vector3(0, 1, 0), Group.GetNormalList().Normals(3))
        Assert.Equal(New Vector2(1, 1), Group.GetUVList().UVs(3))
        ' Colours follow the new vertex order: red, blue, green, then 9 in every channel. Vertices
        ' without an Alpha attribute come out fully opaque, with FF in the top byte.
        Assert.Equal({&HFFFF0000, &HFF0000FF, &HFF00FF00, &H9090909}, Group.GetColourList().Colours.Select(Function(Colour) Colour.ToArgb()))
        ' The file's vertex 2 became index 1 and its vertex 1 became index 2. So triangle 0, 2, 1
        ' becomes 0, 1, 2, and triangle 1, 2, 3 becomes 2, 1, 3.
        Assert.Equal({0UI, 1, 2, 2, 1, 3}, Group.GetIndexList().Indices)
        ' The box's top corner comes from the imported positions, not from the quad the mesh held
        ' before.
        Assert.Equal(New Vector3(4, 0, 4), DirectCast(Children(1), BoundingBoxChunk).High)
    End Sub

    <Fact>
    Public Sub ImportsASkinModelXMLWhoseSkeletonAndShaderAreNotLoaded()
        ' {0} sets each vertex's x. Every vertex is bound to joint "arm" alone, at weight 1.
        Dim Vertex As String = "<Vertex PositionX=""{0}"" PositionY=""0"" PositionZ=""0"" U=""0"" V=""0""><Matrix Name=""arm"" Weight=""1""/></Vertex>"
        ' Neither the skeleton "gone" nor the shader "lost_m" exists as a chunk in the open file.
        Dim XMLPath As String = WriteTempFile("skin.xml", System.Text.Encoding.ASCII.GetBytes("<Model SkeletonName=""gone""><Joint Name=""root""/><Joint Name=""arm""/>" &
            "<Mesh Name=""body"" VertexCount=""3"" PrimitiveCount=""1""><Shader Name=""lost_m"">" & String.Format(Vertex, 0) & String.Format(Vertex, 1) & String.Format(Vertex, 2) &
            "<Primitive Vertex1=""0"" Vertex2=""1"" Vertex3=""2""/></Shader></Mesh></Model>"))
        Dim Saved As File = WithFile(Function(File)
                                         Dim Skin As New SkinChunk(File, Chunk.Types.Skin) With {.Name = "body", .SkeletonName = "gone"}
                                         PrimGroup(File, "old", QuadPositions).Add(Skin)
                                         Return {Skin}
                                     End Function,
                                     Sub(Window, File) Assert.Empty(RunTool(Window, File.RootChunk.Children(0), "Import Model XML...", XMLPath)))
        ' The joints named in the file number the matrices, and the group keeps its shader name.
        Dim Group As OldPrimGroupChunk = DirectCast(Saved.RootChunk.Children(0).Children(0), OldPrimGroupChunk)
        Assert.Equal({"lost_m", "3"}, {Group.ShaderName, CStr(Group.NumVertices)})
        Assert.Equal({1UI}, Group.GetMatrixPalette().Matrices)
    End Sub

    <Fact>
    Public Sub ImportToolsShowAFileThatIsNotXMLAsAnError()
        ' The file's content cannot be parsed as XML.
        Dim BadPath As String = WriteTempFile("bad.xml", System.Text.Encoding.ASCII.GetBytes("not xml"))
        Dim Saved As File = WithFile(Function(File)
                                         Dim Skin As New SkinChunk(File, Chunk.Types.Skin) With {.Name = "body", .SkeletonName = "sk"}
                                         PrimGroup(File, "m", QuadPositions).Add(Skin)
                                         Return {Skin, Mesh(File, "box", PrimGroup(File, "m", QuadPositions))}
                                     End Function,
                                     Sub(Window, File)
                                         ' Each import shows one error message and changes
                                         ' nothing. This holds for a skin, for a mesh, and for the
                                         ' root's bulk import.
                                         Assert.Single(RunTool(Window, File.RootChunk.Children(0), "Import Skin", BadPath))
                                         Assert.Single(RunTool(Window, File.RootChunk.Children(1), "Import Model XML...", BadPath))
                                         Assert.Single(RunTool(Window, File.RootChunk, "Import All Static World Mesh Models XML...", BadPath))
                                     End Sub)
        ' No chunk was added or removed, and every group still holds the quad it started with.
        Assert.Equal("Skin Mesh", TypeNames(Saved.RootChunk.Children))
        Assert.All(Saved.RootChunk.Children, Sub(Model) Assert.Equal(QuadPositions, DirectCast(Model.Children(0), OldPrimGroupChunk).GetPositionList().Positions))
    End Sub

    <Fact>
    Public Sub ExportsAndImportsAllStaticWorldMeshModelXMLs()
        Dim XMLPath As String = TempPath("world.xml")
        Dim Document As New XmlDocument()
        Dim Saved As File = WithFile(Function(File)
                                         Dim World1 As New StaticWorldMeshChunk(File, "w1", 0, 0), World2 As New StaticWorldMeshChunk(File, "w2", 0, 0)
                                         ' w1 holds the indexed quad and w2 holds one non-indexed
                                         ' triangle, each with its own shader.
                                         Mesh(File, "w1", PrimGroup(File, "a_m", QuadPositions, {0, 1, 2, 2, 1, 3})).Add(World1)
                                         Mesh(File, "w2", PrimGroup(File, "b_m", QuadPositions.Take(3).ToArray())).Add(World2)
                                         Return {Shader(File, "a_m", "a_t"), Shader(File, "b_m", "b_t"), World1, World2}
                                     End Function,
                                     Sub(Window, File)
                                         ' Both the export and the import run on the root.
                                         RunTool(Window, File.RootChunk, "Export All Static World Mesh Models XML...", XMLPath)
                                         Document.Load(XMLPath)
                                         RunTool(Window, File.RootChunk, "Import All Static World Mesh Models XML...", XMLPath)
                                     End Sub)
        Assert.Equal({"a_m", "b_m"}, Document.SelectNodes("/Model/Shader/@Name").Cast(Of XmlNode)().Select(Function(Node) Node.Value))
        ' Each mesh lists its shader, vertices and primitives. w1 has 4 vertices and 2 triangles
        ' from six indices, and w2 has 3 vertices and 1 triangle.
        Assert.Equal({"w1 a_m 4 2", "w2 b_m 3 1"}, Document.SelectNodes("/Model/Mesh").Cast(Of XmlElement)().Select(Function(Element) Element.GetAttribute("Name") & " " &
            DirectCast(Element.SelectSingleNode("Shader"), XmlElement).GetAttribute("Name") & " " & Element.SelectNodes("Shader/Vertex").Count & " " & Element.SelectNodes("Shader/Primitive").Count))
        ' Each shader's primitives become one static world mesh named after the shader.
        Dim Worlds As StaticWorldMeshChunk() = Saved.RootChunk.GetChildrenOfType(Of StaticWorldMeshChunk)(Chunk.Types.StaticWorldMesh)
        ' Only the two new meshes are left, so w1 and w2 were replaced by them.
        Assert.Equal({"a_m", "b_m"}, Worlds.Select(Function(World) World.Name))
        Dim Meshes As MeshChunk() = Worlds.Select(Function(World) World.GetChildOfType(Of MeshChunk)(Chunk.Types.Mesh)).ToArray()
        ' Each new mesh gets bounds and a render status after its group.
        Assert.Equal("OldPrimGroup BBox BSphere RenderStatus", TypeNames(Meshes(0).Children))
        Dim Groups As OldPrimGroupChunk() = Meshes.Select(Function(Mesh) DirectCast(Mesh.Children(0), OldPrimGroupChunk)).ToArray()
        Assert.Equal(QuadPositions, Groups(0).GetPositionList().Positions)
        ' The quad's indices come back as they were exported.
        Assert.Equal({0UI, 1, 2, 2, 1, 3}, Groups(0).GetIndexList().Indices)
        Assert.Equal({"b_m", "3"}, {Groups(1).ShaderName, CStr(Groups(1).NumVertices)})
    End Sub

    Private Shared Function Joints(Skeleton As Chunk) As String()
        ' Formats each joint as name, parent and x translation, for example "arm 0 1".
        Return Skeleton.Children.Select(Function(Joint) DirectCast(Joint, ISkeletonJointChunk)).Select(Function(Joint) Joint.Name & " " & Joint.Parent & " " & Joint.RestPose.M41).ToArray()
    End Function

    <Fact>
    Public Sub ConvertsASkeletonAndBack()
        Dim Converted As File = Nothing
        Dim Saved As File = WithFile(Function(File) {Shader(File, "m", "t"), Skeleton(File, "sk", "root", "arm")},
                                     Sub(Window, File)
                                         ' The skeleton is child 1, after the shader.
                                         RunTool(Window, File.RootChunk.Children(1), "Convert To Skeleton 2")
                                         ' The converted skeleton is cloned into a separate File
                                         ' so the later conversion back does not change what is
                                         ' checked.
                                         Converted = New File(Nothing)
                                         File.RootChunk.Children(1).Clone(Converted).Add(Converted.RootChunk)
                                         RunTool(Window, File.RootChunk.Children(1), "Convert To Skeleton")
                                     End Sub)
        Dim Skeleton2 As Skeleton2Chunk = Assert.IsType(Of Skeleton2Chunk)(Converted.RootChunk.Children(0))
        ' The converted joints have no child chunks; "0 0" gives the child count of each joint.
        Assert.Equal({"sk", "0 0"}, {Skeleton2.Name, String.Join(" ", Skeleton2.Children.Select(Function(Joint) Joint.Children.Count))})
        Assert.Equal({"root 0 0", "arm 0 1"}, Joints(Skeleton2))
        ' Converting back leaves the root's children in the same order.
        Assert.Equal("Shader Skeleton", TypeNames(Saved.RootChunk.Children))
        Assert.Equal({"root 0 0", "arm 0 1"}, Joints(Saved.RootChunk.Children(1)))
        ' Back as a skeleton, each joint maps to itself and keeps its bone length.
        Assert.Equal({"0 1", "1 1"}, Saved.RootChunk.Children(1).Children.Select(Function(Joint) Joint.GetChildOfType(Of SkeletonJointMirrorMapChunk)(Chunk.Types.SkeletonJointMirrorMap).MappedJointIndex & " " & Joint.GetChildOfType(Of SkeletonJointBonePreserveChunk)(Chunk.Types.SkeletonJointBonePreserve).PreserveBoneLengths))
    End Sub

    <Fact>
    Public Sub ExportsAndImportsASkeletonModelXML()
        ' The test runs export and import on the same path.
        Dim XMLPath As String = TempPath("sk.p3dxml")
        Dim Text As String = Nothing
        Dim Saved As File = WithFile(Function(File) {Skeleton(File, "sk", "root", "arm"), Skeleton(File, "other", "hip")},
                                     Sub(Window, File)
                                         RunTool(Window, File.RootChunk.Children(0), "Export Skeleton 2 Model XML", XMLPath)
                                         Text = IO.File.ReadAllText(XMLPath)
                                         ' The file's skeleton replaces the "other" skeleton.
                                         RunTool(Window, File.RootChunk.Children(1), "Import Skeleton 2 Model XML", XMLPath)
                                         ' A file with no skeleton of the kind read leaves the selected one in place.
                                         IO.File.WriteAllText(XMLPath, Text.Replace("Type=""0x23000""", "Type=""0x4500"""))
                                         ' The skeleton "sk" is left as it is, because the file's
                                         ' chunk type was changed to one this import does not
                                         ' read.
                                         RunTool(Window, File.RootChunk.Children(0), "Import Skeleton 2 Model XML", XMLPath)
                                     End Sub)
        ' This chunk type is the one the earlier text replacement swaps out.
        Assert.Contains("<Pure3DChunk Type=""0x23000""", Text)
        Assert.Contains("Value=""arm""", Text)
        ' The other skeleton is replaced by the one in the file, as a skeleton again.
        Assert.Equal({"sk", "sk"}, Saved.RootChunk.Children.Select(Function(Skeleton) DirectCast(Skeleton, SkeletonChunk).Name))
        ' The replaced chunk is a skeleton, not a converted one.
        Assert.Equal("Skeleton Skeleton", TypeNames(Saved.RootChunk.Children))
        ' The copy keeps the joints' parents and rest poses.
        Assert.Equal({"root 0 0", "arm 0 1"}, Joints(Saved.RootChunk.Children(1)))
    End Sub

    <Fact>
    Public Sub ToolsAreOfferedOnlyOnChunksTheyFit()
        WithFile(Function(File)
                     Dim Skin As New SkinChunk(File, Chunk.Types.Skin) With {.Name = "body", .SkeletonName = "sk"}
                     PrimGroup(File, "m", QuadPositions).Add(Skin)
                     Dim World As New StaticWorldMeshChunk(File, "w", 0, 0)
                     Mesh(File, "w", PrimGroup(File, "m", QuadPositions), New RenderStatusChunk(File, 1)).Add(World)
                     ' The children are a shader, a skeleton, a skin, a world mesh that already
                     ' has a render status, and a mesh whose empty group is a line list.
                     Return {Shader(File, "m", "t"), Skeleton(File, "sk", "root"), Skin, World, Mesh(File, "line", New OldPrimGroupChunk(File, 0, "m", OldPrimGroupChunk.PrimitiveTypes.LineList))}
                 End Function,
                 Sub(Window, File)
                     Dim Root As Chunk = File.RootChunk
                     ' The model, skin and skeleton tools offered, less the one offered on every chunk.
                     Dim Offered = Function(Chunk As Chunk) String.Join(", ", MenuTexts(Window, Chunk).Intersect(Window.Tools.Where(Function(Tool) Tool.GetToolType() <= MainWindow.ToolType.Skeleton).Select(Function(Tool) Tool.GetName(False, Chunk))).Where(Function(Text) Text <> "Import All Static World Mesh Models XML..."))
                     ' A shader gets none of these tools.
                     Assert.Equal("", Offered(Root.Children(0)))
                     Assert.Equal("Convert To Skeleton 2, Import Skeleton 2 Model XML, Export Skeleton 2 Model XML", Offered(Root.Children(1)))
                     ' A skin gets the mesh tools and also the skin import and export.
                     Assert.Equal("Export Model OBJ..., Convert To Wireframe, Update Bounds, Import Model XML..., Import Skin, Export Skin", Offered(Root.Children(2)))
                     ' A group inside a skin gets the export and wireframe tools, but not update
                     ' bounds or import.
                     Assert.Equal("Export Model OBJ..., Convert To Wireframe, Export Skin", Offered(Root.Children(2).Children(0)))
                     ' The world mesh already has a render status, so it is not offered the tool
                     ' that adds one.
                     Assert.Equal("Export Model OBJ..., Convert To Wireframe, Import Model XML...", Offered(Root.Children(3)))
                     ' The line-list mesh is not offered wireframe conversion, but it is offered a
                     ' render status because it has none.
                     Assert.Equal("Export Model OBJ..., Add Missing Render Status Chunks, Update Bounds, Import Model XML...", Offered(Root.Children(4)))
                     Assert.Equal("Export Model OBJ..., Export All Static World Mesh Models OBJ..., Add Missing Render Status Chunks, Convert To Wireframe, Export All Static World Mesh Models XML...", Offered(Root))
                     ' With nothing selected no tool is asked.
                     Window.TreeView1.SelectedNode = Nothing
                     Window.ToolsToolStripMenuItem.ShowDropDown()
                     ' The menu then holds a single placeholder item.
                     Assert.Equal("(No Tools)", Window.ToolsToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().Single().Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ReadsOBJFacesAndSplitsThemIntoTriangles()
        ' Besides a comment, the text has a group line with two names and an "s off" line. It then
        ' has a quad, a face using negative and partly missing indices, a bare "g" and a bare
        ' "usemtl", a pentagon, and a face of two vertices.
        Dim OBJPath As String = WriteTempFile("faces.obj", System.Text.Encoding.ASCII.GetBytes(String.Join(vbLf, {"# made by hand", "mtllib faces.mtl",
            "v 0 0 0", "v 1 0 0", "v 1 1 0", "v 0 1 0", "v 0 2 0", "vt 0.5 0.25", "vn 0 0 1", "g wall 7", "usemtl brick", "s off",
            "f 1/1/1 2/1/1 3/1/1 4/1/1", "f -5 -4//-1 -1", "g", "usemtl", "f 1 2 3 4 5", "f 1 2"})))
        Dim OBJ As New Model()
        OBJ.LoadOBJ(OBJPath)
        ' The fifth position and the only texture coordinate are read as written.
        Assert.Equal({"faces.mtl", "0 2 0", "0.5 0.25"}, {OBJ.MTLLib, OBJ.VertexPositions(4).Position.X & " " & OBJ.VertexPositions(4).Position.Y & " " & OBJ.VertexPositions(4).Position.Z, OBJ.TextureCoordinates(0).X & " " & OBJ.TextureCoordinates(0).Y})
        ' The bare "usemtl" adds no material name.
        Assert.Equal({"brick"}, OBJ.GetMaterials(False))
        ' Faces are fanned from their first vertex, so the quad gives (1, 2, 3) and (1, 3, 4). In
        ' "f -5 -4//-1 -1", with five vertices and one normal, -5 is 1, -4 is 2, -1 is 5, and
        ' normal -1 is 1. Missing indices are 0. After the bare "g" and "usemtl", faces have no
        ' group or material.
        OBJ.ConvertFacesToTriangles()
        ' Negative indices count back from the last vertex read; a quad gives two triangles, a
        ' pentagon three, and a face of two vertices none.
        Assert.Equal({"1/1/1 2/1/1 3/1/1 wall 7 brick", "1/1/1 3/1/1 4/1/1 wall 7 brick", "1/0/0 2/0/1 5/0/0 wall 7 brick", "1/0/0 2/0/0 3/0/0  ", "1/0/0 3/0/0 4/0/0  ", "1/0/0 4/0/0 5/0/0  "},
                     OBJ.Faces.Select(Function(Face) String.Join(" ", Face.Vertices.Select(Function(Vertex) Vertex.PositionIndex & "/" & Vertex.TextureCoordinateIndex & "/" & Vertex.NormalIndex)) & " " & String.Join(" ", Face.Groups) & " " & Face.Material))
    End Sub

    <Fact>
    Public Sub Model3GroupsPrimitivesIntoMatrixPalettesOfAtMost25()
        Dim Source As New Model2()
        ' Thirty joints, j0 to j29, so a joint number maps straight to a palette entry.
        For I As Integer = 0 To 29
            Source.Joints.Add(New Model2.Joint(Source) With {.Name = "j" & I})
        Next
        Dim SkinMesh As New Model2.Mesh(Source) With {.Name = "body"}
        Dim Skin As New Model2.Mesh.Shader(SkinMesh, New Model2.Shader With {.Name = "s"}, "s")
        Dim Plain As New Model2.Mesh.Shader(SkinMesh, Nothing, Nothing)
        ' Each vertex is given a flat array of joint and weight pairs. For example, {26, 0.5F, 27,
        ' 0.4F} gives j26 at 0.5 and j27 at 0.4.
        Dim AddTriangle = Sub(Shader As Model2.Mesh.Shader, Matrices As Single()())
                              Dim Vertices As New List(Of Model2.Mesh.Shader.Vertex)
                              For Each VertexMatrices As Single() In Matrices
                                  Dim Vertex As New Model2.Mesh.Shader.Vertex(SkinMesh, Shader.Vertices.Count)
                                  For I As Integer = 0 To VertexMatrices.Length - 1 Step 2
                                      Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(SkinMesh, CUInt(VertexMatrices(I)), VertexMatrices(I + 1)))
                                  Next
                                  Shader.Vertices.Add(Vertex)
                                  Vertices.Add(Vertex)
                              Next
                              Shader.AddFace(Vertices(0), Vertices(1), Vertices(2), False)
                          End Sub
        ' Each of 13 triangles brings two joints of its own; then one that uses joints already in
        ' the first group, and one weighted triangle whose weights add up to 0.9.
        For K As Integer = 0 To 12
            ' Triangle K uses joints 2K and 2K + 1, so the thirteen triangles use joints 0 to 25.
            AddTriangle(Skin, {New Single() {2 * K, 1}, New Single() {2 * K + 1, 1}, New Single() {2 * K, 1}})
        Next
        ' This triangle's joints 0 and 1 are already in the first palette.
        AddTriangle(Skin, {New Single() {0, 1}, New Single() {1, 1}, New Single() {0, 1}})
        AddTriangle(Skin, {New Single() {26, 0.5F, 27, 0.4F}, New Single() {26, 1}, New Single() {27, 1}})
        ' The plain shader's vertices have no matrices.
        AddTriangle(Plain, {New Single() {}, New Single() {}, New Single() {}})

        Dim Grouped As New Model3()
        Dim Warnings As New List(Of String)
        Assert.True(Grouped.AddShader(Skin, Warnings, True, False))
        Assert.True(Grouped.AddShader(Plain, Nothing, False, False))
        ' Only the named skin shader is in Shaders. The plain one, built with no source shader, is
        ' kept apart as UnnamedShader.
        Dim SkinShader As Model3.Shader = Grouped.Shaders.Values.Single()
        Assert.Equal("s", SkinShader.VertexShader.Name)
        ' Twelve triangles fill 24 palette entries. Triangle 13 would make 26, over 25, so it
        ' starts a second group. The repeat of joints 0 and 1 fits the first group, which gives 13
        ' primitives with 24 joints, and 1 primitive with 2 joints.
        Assert.Equal({"13 24", "1 2"}, SkinShader.PrimitiveGroups.Select(Function(Group) Group.Primitives.Count & " " & Group.MatrixPalette.Count))
        ' The under-weighted triangle goes into a separate weighted group, whose palette holds
        ' only joints 26 and 27.
        Assert.Equal({26UI, 27}, SkinShader.WeightedPrimitiveGroups.Single().MatrixPalette.ToArray())
        ' The warning shows the sum and each weight with its joint's name: 0.5 + 0.4 = 0.9.
        Assert.Contains("weights add up to 0.9 (0.5 (j26) + 0.4 (j27))", Assert.Single(Warnings))
        Assert.Null(Grouped.UnnamedShader.SourceShader)
        ' The plain triangle gives one group of 3 vertices with an empty palette.
        Assert.Equal("1 3 0", Grouped.UnnamedShader.PrimitiveGroups.Select(Function(Group) Group.Primitives.Count & " " & Group.Vertices.Count & " " & Group.MatrixPalette.Count).Single())
    End Sub
End Class
