Imports SlimDX

''' <summary>
''' Drives the Pure3D XML export and import tools through the main window's Tools menu, or calls
''' P3DXML.Import.Read directly, then compares chunk bytes, tree labels or resulting files.
''' </summary>
Public Class P3DXMLTests
    ''' <summary>
    ''' Runs once, before the class is first used, so AddTypes has run before any chunk is built or
    ''' read.
    ''' </summary>
    Shared Sub New()
        AddTypes()
    End Sub

    ''' <summary>
    ''' Clicks the tool (or its sub item) on the file's root chunk, answering its file dialog with
    ''' Path; returns the messages it showed.
    ''' </summary>
    Private Shared Function ClickTool(Window As MainWindow, File As File, Path As String, Name As String, Optional SubItem As String = Nothing) As List(Of String)
        ' Path is passed on as the answer to the file dialog; note that RunTool takes Name before
        ' the path.
        Return RunTool(Window, File.RootChunk, Name, Path, SubItem)
    End Function

    ''' <summary>
    ''' Attaches the chunks to a fresh File's root in the order given. WriteTempFile creates an
    ''' empty file in a new folder named by a GUID, which File.Save then fills, so each call lands
    ''' in its own folder.
    ''' </summary>
    Private Shared Function SaveTempFile(Name As String, ParamArray Chunks As Chunk()) As String
        Dim File As New File(Nothing)
        For Each Chunk As Chunk In Chunks
            Chunk.Add(File.RootChunk)
        Next
        Dim FilePath As String = WriteTempFile(Name, {})
        File.Save(FilePath)
        Return FilePath
    End Function

    <Fact>
    Public Sub ExportsAChunkTreeAndImportsItIntoAnotherFile()
        Dim Locator As New Locator2Chunk(Nothing, "car start", 3, New Locator2Chunk.Locator2Type3Data(1.5F, "famil_v", 1UI), New Vector3(1, 2, 3))
        ' Call is needed to begin a statement with New. The matrix and trigger become children of
        ' the locator, so the export has to carry nested chunks.
        Call New Locator2MatrixChunk(Nothing, Chunk.Types.Locator2Matrix) With {.Matrix = Matrix.RotationY(0.5F)}.Add(Locator)
        Call New TriggerChunk(Nothing, "trigger", 1, New Vector3(4, 5, 6), Matrix.Translation(7, 8, 9)).Add(Locator)
        Dim Camera As New Locator2Chunk(Nothing, "camera", 12, New Locator2Chunk.Locator2Type12Data With {.TargetPosition = New Vector3(1, 0, -1), .FOV = 0.8F, .Unknown = {4UI, 2UI}}, Vector3.Zero)
        Dim PedNode As New PedNodeChunk(Nothing, Chunk.Types.PedNode) With {.Positions = {New Vector3(1, 2, 3), New Vector3(-4, 5.25F, 6)}}
        Dim Topology As New TopologyChunk(Nothing) With {.Topology2 = New List(Of TopologyChunk.Topology) From {New TopologyChunk.Topology(0, 1, 2, 3, 4, 5)}}
        Dim Glyphs As New TextureGlyphListChunk(Nothing, Chunk.Types.TextureGlyphList) With {.Glyphs = New Dictionary(Of Integer, TextureGlyphListChunk.Glyph) From {{65, New TextureGlyphListChunk.Glyph With {.Code = 65, .Width = 8, .TopRight = New Vector2(0.5F, 1)}}}}
        ' Two unknown types, one nested in the other, check that raw data and children of
        ' unregistered chunks survive the XML.
        Dim Data As New UnknownChunk(Nothing, CType(&H12345678UI, Chunk.Types)) With {.Data = {1, 2, 3, 0}}
        Call New UnknownChunk(Nothing, CType(&H12345679UI, Chunk.Types)) With {.Data = {4}}.Add(Data)
        ' The order of the chunks here is the tree order asserted after the import.
        Dim FilePath As String = SaveTempFile("tree.p3d", Locator, Camera, PedNode, Topology, Glyphs, Data)
        ' The XML and the target file sit in tree.p3d's own temp folder.
        Dim XMLPath As String = IO.Path.ChangeExtension(FilePath, "p3dxml")
        Dim TargetPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(FilePath), "target.p3d")
        ' The window is created inside the STA thread, so all UI work stays on that thread.
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          ClickTool(Window, Window.OpenFile(FilePath).File, XMLPath, "Export Pure3D XML...")
                          Dim Target As MainWindow.LoadedFile = Window.NewFile()
                          ClickTool(Window, Target.File, XMLPath, "Import Pure3D XML", "Append...")
                          ' The labels of the root's tree node show that the chunks were appended
                          ' in their original order, with the unknown chunk named by its hex type.
                          Assert.Equal({"Locator 2: car start", "Locator 2: camera", "Ped Node", "Topology", "Texture Glyph List", "Unknown (0x12345678)"},
                                       DirectCast(Target.File.RootChunk.Tag, MainWindow.ChunkTag).Node.Nodes.Cast(Of TreeNode)().Select(Function(Node) Node.Text))
                          Assert.True(Window.SaveFile(Target, TargetPath))
                          Window.Close()
                      End Sub)
        ' Matching bytes show that export followed by import lost no field of any chunk.
        Assert.Equal(IO.File.ReadAllBytes(FilePath), IO.File.ReadAllBytes(TargetPath))
    End Sub

    <Fact>
    Public Sub ExportsAllPedNodesRoadsAndWallCollisionAndImportsThemIntoACopyWithoutThem()
        Dim Other As New UnknownChunk(Nothing, CType(&H12345678UI, Chunk.Types)) With {.Data = {1, 2, 3, 4}}
        Dim Arrows As New UnknownChunk(Nothing, CType(&H12345679UI, Chunk.Types))
        ' The copy also holds this unknown chunk with its world mesh, so it is not among what the
        ' import has to add.
        Call New StaticWorldMeshChunk(Nothing, Chunk.Types.WorldMesh) With {.Name = "warrow"}.Add(Arrows)
        Dim Intersection As New IntersectionLocatorNodeChunk(Nothing, Chunk.Types.IntersectionLocatorNode) With {.Name = "int1", .Position = New Vector3(1, 2, 3), .Radius = 5}
        Dim Shape As New CubeShapeChunk(Nothing, Chunk.Types.CubeShape) With {.Name = "shape", .Lanes = 2, .Direction = New Vector3(0, 0, 1)}
        ' The road names the intersection at both ends, and its segment names the cube shape, so
        ' these chunks are linked by name.
        Dim Road As New RoadNodeChunk(Nothing, Chunk.Types.RoadNode) With {.Name = "road", .StartIntersectionLocatorNode = "int1", .EndIntersectionLocatorNode = "int1", .Speed = 50}
        Call New RoadNodeSegmentChunk(Nothing, Chunk.Types.RoadNodeSegment) With {.Name = "segment", .CubeShape = "shape", .Transform = Matrix.Translation(1, 0, 0)}.Add(Road)
        Dim PedNodes As PedNodeChunk() = {New PedNodeChunk(Nothing, Chunk.Types.PedNode) With {.Positions = {New Vector3(1, 0, 0)}}, New PedNodeChunk(Nothing, Chunk.Types.PedNode) With {.Positions = {New Vector3(2, 0, 0), New Vector3(3, 0, 0)}}}
        Dim Walls As New UnknownChunk(Nothing, Chunk.Types.WallCollisionContainer)
        Call New WallCollisionChunk(Nothing, Chunk.Types.WallCollision) With {.Start = New Vector3(0, 0, 0), .End = New Vector3(4, 0, 0), .Normal = New Vector3(0, 0, 1)}.Add(Walls)
        Dim FilePath As String = SaveTempFile("level.p3d", Other, Intersection, Shape, Road, Arrows, PedNodes(0), PedNodes(1), Walls)
        ' The copy lacks the roads and the walls and holds an old ped node, which the import replaces.
        Dim CopyPath As String = SaveTempFile("copy.p3d", Other.Clone(Nothing), Arrows.Clone(Nothing), New PedNodeChunk(Nothing, Chunk.Types.PedNode) With {.Positions = {New Vector3(9, 9, 9)}})
        Dim Folder As String = IO.Path.GetDirectoryName(FilePath)
        Dim PedNodesPath As String = IO.Path.Combine(Folder, "pednodes.p3dxml")
        Dim RoadsPath As String = IO.Path.Combine(Folder, "roads.p3dxml")
        Dim WallsPath As String = IO.Path.Combine(Folder, "walls.p3dxml")
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Level As File = Window.OpenFile(FilePath).File
                          ClickTool(Window, Level, PedNodesPath, "Export All Ped Node...")
                          ClickTool(Window, Level, RoadsPath, "Export All Roads...")
                          ClickTool(Window, Level, WallsPath, "Export All Wall Collision Container...")
                          Dim Copy As MainWindow.LoadedFile = Window.OpenFile(CopyPath)
                          ' The imports run in a different order from the exports. Because the
                          ' whole files are compared at the end, the imported chunks must still
                          ' end up where level.p3d has them.
                          ClickTool(Window, Copy.File, RoadsPath, "Import All Roads...")
                          ClickTool(Window, Copy.File, PedNodesPath, "Import All Ped Node...")
                          ClickTool(Window, Copy.File, WallsPath, "Import All Wall Collision Container...")
                          ' ClickTool selects the root node of the chunk it works on, so the copy
                          ' is the selected file here.
                          Window.SaveSelectedFile()
                          Window.Close()
                      End Sub)
        Assert.Equal(IO.File.ReadAllBytes(FilePath), IO.File.ReadAllBytes(CopyPath))
    End Sub

    <Fact>
    Public Sub ImportsXMLOfOlderEditorVersionsThroughTheCompatibilityRules()
        ' Before 4.3 export info chunks were written as named data; before 4.4.1 so were
        ' Skeleton2 chunks.
        Dim Older As String = "<Pure3DChunks MeldaraPure3DEditorVersion=""4.2"">" &
            "<Chunk Type=""0x7032""><Value Name=""Name"" Value=""Version"" /><Value Name=""Data"" Value=""BwAAAA=="" /></Chunk>" &
            "<Chunk Type=""0x23000""><Value Name=""Name"" Value=""skel"" /><Value Name=""Data"" Value=""AwAAAAAAAAAFAAAA"" /></Chunk></Pure3DChunks>"
        ' In 4.4 the export info chunk already has a Value entry, while the Skeleton2 chunk still
        ' uses Data.
        Dim Old As String = "<Pure3DChunks MeldaraPure3DEditorVersion=""4.4"">" &
            "<Chunk Type=""0x7032""><Value Name=""Value"" Value=""7"" /><Value Name=""Name"" Value=""Version"" /></Chunk>" &
            "<Chunk Type=""0x23000""><Value Name=""Name"" Value=""skel"" /><Value Name=""Data"" Value=""AwAAAAAAAAAFAAAA"" /></Chunk></Pure3DChunks>"
        ' Both documents must produce chunks whose written bytes equal those of chunks built
        ' directly with these field values.
        Dim Expected As Byte()() = {Bytes(New ExportInfoNamedIntChunk(Nothing, Chunk.Types.ExportInfoNamedInt) With {.Name = "Version", .Value = 7}), Bytes(New Skeleton2Chunk(Nothing, "skel", 3, 5))}
        For Each XML As String In {Older, Old}
            ' Each document is read into its own new File.
            Dim Chunks As Chunk() = P3DXML.Import.Read(New IO.StringReader(XML), New File(Nothing))
            Assert.IsType(Of ExportInfoNamedIntChunk)(Chunks(0))
            Assert.IsType(Of Skeleton2Chunk)(Chunks(1))
            ' Comparing the written bytes, and not just the types, checks that every field was
            ' converted.
            Assert.Equal(Expected, Chunks.Select(Function(Chunk) Bytes(Chunk)))
        Next
    End Sub

    <Fact>
    Public Sub AChunkItsClassCannotReadBecomesAnErrorChunkAndIsShown()
        ' The broken document is a single unclosed tag. Only its folder is kept, and old.p3dxml is
        ' written beside it.
        Dim Folder As String = IO.Path.GetDirectoryName(WriteTempFile("broken.p3dxml", Text.Encoding.UTF8.GetBytes("<Pure3DChunk Type=""0x1""")))
        ' The Skeleton2 chunk's data, written as named data by 4.2, ends inside its version.
        Dim XMLPath As String = IO.Path.Combine(Folder, "old.p3dxml")
        IO.File.WriteAllText(XMLPath, "<Pure3DChunk Type=""0x12345678"" MeldaraPure3DEditorVersion=""4.2""><Value Name=""Data"" Value=""AQID"" />" &
                                      "<Chunk Type=""0x23000""><Value Name=""Name"" Value=""skel"" /><Value Name=""Data"" Value=""AwA="" /></Chunk></Pure3DChunk>")
        Dim Messages As List(Of String) = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Target As MainWindow.LoadedFile = Window.NewFile()
                          ' Only the messages of the broken import are kept, and the last
                          ' assertion expects exactly one; that import must append nothing.
                          Messages = ClickTool(Window, Target.File, IO.Path.Combine(Folder, "broken.p3dxml"), "Import Pure3D XML", "Append...")
                          Assert.Empty(Target.File.RootChunk.Children)
                          ClickTool(Window, Target.File, XMLPath, "Import Pure3D XML", "Append...")
                          ' The outer unknown chunk is appended alone, and its one child must be
                          ' the error chunk.
                          Dim Parent As Chunk = Target.File.RootChunk.Children.Single()
                          Dim Unread As ErrorChunk = Assert.IsType(Of ErrorChunk)(Parent.Children.Single())
                          Assert.Equal(Chunk.Types.Skeleton2, Unread.Type)
                          Assert.IsType(Of IO.EndOfStreamException)(Unread.Exception)
                          ' The error chunk writes back the Skeleton2 type with the raw data it
                          ' was given, so what could not be parsed is still saved unchanged.
                          Assert.Equal(ChunkBytes(&H23000UI, {4, 115, 107, 101, 108, 3, 0}), Bytes(Unread))
                          ' The tree opens the way to the chunk that could not be read.
                          Assert.True(DirectCast(Parent.Tag, MainWindow.ChunkTag).Node.IsExpanded)
                          Window.Close()
                      End Sub)
        Assert.Single(Messages)
    End Sub
End Class
