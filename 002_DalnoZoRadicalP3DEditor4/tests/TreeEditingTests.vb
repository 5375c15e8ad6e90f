Imports System.Drawing

''' <summary>
''' Each test writes its own sample file, then drives a fresh MainWindow on the UI thread and closes
''' it at the end. Most check the result both in the live tree and after a save and reopen.
''' </summary>
Public Class TreeEditingTests
    ''' <summary>
    ''' A file with a shader, the texture it names and a mesh.
    ''' </summary>
    Private Shared Function WriteSampleFile() As String
        ' Runs before any chunk is made, including the ones made through CreateChunk below.
        AddTypes()
        Dim File As New File(Nothing)
        Dim Shader As ShaderChunk = CreateChunk(File, Chunk.Types.Shader)
        Shader.Name = "shader"
        Shader.Add(File.RootChunk)
        ' The parameter names "tex", the texture added next, and that link is what FindReferences
        ' reports. The reference test expects the parameter as the shader's first child.
        Shader.SetTextureParam("TEX", "tex")
        ' A 4 by 4 bitmap. The copy test checks this width after pasting into another file and
        ' reopening it.
        Call New TextureChunk(File, New Bitmap(4, 4), "tex").Add(File.RootChunk)
        ' Root order is Shader (0), Texture (1), Mesh (2), and the tests index children by these
        ' positions.
        Call New MeshChunk(File, "mesh", 0).Add(File.RootChunk)
        Dim FilePath As String = WriteTempFile("sample.p3d", {})
        File.Save(FilePath)
        Return FilePath
    End Function

    Private Shared Function Names(Chunk As Chunk) As String()
        ' Display names of direct children only, such as "Texture: tex", in tree order.
        Return Chunk.Children.Select(Function(Child) MainWindow.GetChunkDisplayName(Child)).ToArray()
    End Function

    ''' <summary>
    ''' Saves, closes and opens the same path again, then replaces Root through ByRef. Later
    ''' assertions therefore read what was written to disk, not the edited tree in memory.
    ''' </summary>
    Private Shared Sub Reopen(Window As MainWindow, LoadedFile As MainWindow.LoadedFile, ByRef Root As Chunk)
        Window.SaveFile(LoadedFile)
        Window.CloseFile(LoadedFile)
        Root = Window.OpenFile(LoadedFile.Path).File.RootChunk
    End Sub

    <Fact>
    Public Sub CopyAndPasteInsideAnotherFile()
        Dim FilePath As String = WriteSampleFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Source As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim Target As MainWindow.LoadedFile = Window.NewFile()
                          ' The new file is first saved beside the sample, so it has a path that
                          ' Reopen can save to and open again.
                          Assert.True(Window.SaveFile(Target, IO.Path.Combine(IO.Path.GetDirectoryName(FilePath), "target.p3d")))
                          Assert.True(Util.CopyChunk(Source.Children(1), True))
                          Assert.True(Util.PasteInsideChunk(Target.File.RootChunk))
                          Dim Root As Chunk = Nothing
                          Reopen(Window, Target, Root)
                          Assert.Equal({"Texture: tex"}, Names(Root))
                          ' The 4 pixel width shows that the bitmap data came across with the
                          ' chunk, not just its name.
                          Assert.Equal(4, DirectCast(Root.Children(0), TextureChunk).GetBitmap().Width)
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub DuplicateCutPasteBeforeDeleteAndRename()
        Dim FilePath As String = WriteSampleFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.OpenFile(FilePath)
                          Dim Root As Chunk = LoadedFile.File.RootChunk
                          ' Duplicating the mesh at index 2 adds a second mesh right after it, as
                          ' the next assertion shows.
                          Util.DuplicateChunk(Root.Children(2))
                          Assert.Equal({"Shader: shader", "Texture: tex", "Mesh: mesh", "Mesh: mesh"}, Names(Root))
                          ' Trace: moving index 3 before the shader gives Mesh, Shader, Texture,
                          ' Mesh. Deleting index 3 then removes the other mesh, and index 2 is the
                          ' texture that gets renamed.
                          Assert.True(Util.CutChunk(Root.Children(3), True))
                          Assert.True(Util.PasteBeforeChunk(Root.Children(0)))
                          Util.DeleteChunk(Root.Children(3))
                          Window.RenameChunk(Root.Children(2), "brick")
                          ' The nodes under the file's node must already show the new order and
                          ' name before anything is saved.
                          Dim Nodes As TreeNodeCollection = Window.TreeView1.Nodes(0).Nodes
                          Assert.Equal({"Mesh: mesh", "Shader: shader", "Texture: brick"}, Nodes.Cast(Of TreeNode)().Select(Function(Node) Node.Text))
                          Reopen(Window, LoadedFile, Root)
                          Assert.Equal({"Mesh: mesh", "Shader: shader", "Texture: brick"}, Names(Root))
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub FindReferencesListsTheShaderThatNamesTheTexture()
        Dim FilePath As String = WriteSampleFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Window.FindReferences(Root.Children(1))
                          Dim References As FindReferencesWindow = Util.GetFindReferencesWindow(Root.Children(1))
                          ' Each entry gives the file name, then the path from the referencing
                          ' chunk down to the parameter.
                          Assert.Equal({"sample.p3d: Shader: shader > Shader Texture Param"}, References.ListBox1.Items.Cast(Of String)())
                          References.ListBox1.SelectedIndex = 0
                          ' ListBox has no public way to raise a double click, so the protected
                          ' OnDoubleClick is invoked by reflection, with the first entry selected.
                          References.ListBox1.GetType().GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(References.ListBox1, {EventArgs.Empty})
                          Assert.Same(Root.Children(0).Children(0), Window.GetSelectedChunk())
                          Util.DeleteChunk(Root.Children(1))
                          ' Deleting the referenced texture closes its references window.
                          Assert.True(References.IsDisposed)
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub PastingIsRefusedWithoutChunksOrWhereTheyMayNotGo()
        Dim FilePath As String = WriteSampleFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          ' Starting from an empty clipboard makes the first refusal one for
                          ' having no data at all.
                          Clipboard.Clear()
                          Assert.False(Util.PasteInsideChunk(Root))
                          ' Another program's data of the chunk format, a stream, holds no chunks.
                          Clipboard.SetData("Pure3DChunk", New IO.MemoryStream({1, 2, 3, 4}))
                          Assert.False(Util.PasteInsideChunk(Root))
                          ' Nodes(2) under the file node is the mesh. The Edit drop-down is shown
                          ' before the Enabled state of Paste Inside is read.
                          Window.TreeView1.SelectedNode = Window.TreeView1.Nodes(0).Nodes(2)
                          Window.EditToolStripMenuItem.ShowDropDown()
                          Dim Paste As ToolStripItem = Window.EditToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().First(Function(Item) Item.Text = "&Paste Inside")
                          Assert.False(Paste.Enabled)
                          ' The clipboard now holds the texture, so the refusal below comes from
                          ' pasting it inside the mesh, even with Show All Chunks on.
                          Util.CopyChunk(Root.Children(1), True)
                          Window.ShowAllChunksToolStripMenuItem.PerformClick()
                          Try
                              Window.TreeView1.SelectedNode = Window.TreeView1.Nodes(0).Nodes(2)
                              Window.EditToolStripMenuItem.ShowDropDown()
                              Paste = Window.EditToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().First(Function(Item) Item.Text = "&Paste Inside")
                              Assert.False(Paste.Enabled)
                          Finally
                              ' Show All Chunks is a toggle, so clicking it again in Finally
                              ' restores it even when the assertion fails.
                              Window.ShowAllChunksToolStripMenuItem.PerformClick()
                          End Try
                          Window.Close()
                      End Sub)
    End Sub

    ''' <summary>
    ''' Runs New Chunk on Parent, choosing the entry named Name and typing DialogPath into the
    ''' file dialog that entry may show; returns the entries offered.
    ''' </summary>
    Private Shared Function NewChunk(Window As MainWindow, Parent As Chunk, Name As String, Optional DialogPath As String = Nothing) As String()
        ' Stays Nothing if no chooser window is shown.
        Dim Offered As String() = Nothing
        ' AnswerWindows handles the NewChunkWindow that Window.NewChunk shows in the last lambda.
        ' AnswerFileDialogs feeds DialogPath to any file dialog that call opens.
        AnswerWindows(Of NewChunkWindow)(Sub(Chooser)
                                             Offered = Chooser.ListView1.Items.Cast(Of ListViewItem)().Select(Function(Item) Item.Text).ToArray()
                                             ' The offered names are read before anything is
                                             ' chosen. If Name is not among them, nothing is
                                             ' selected, yet Button1 is still clicked.
                                             Dim Chosen As ListViewItem = Chooser.ListView1.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(Item) Item.Text = Name)
                                             If Chosen IsNot Nothing Then Chosen.Selected = True
                                             Chooser.Button1.PerformClick()
                                         End Sub, Sub() AnswerFileDialogs(DialogPath, Sub() Window.NewChunk(Parent)))
        Return Offered
    End Function

    <Fact>
    Public Sub NewChunkAddsATextureFromAPNGAndALocator()
        Dim FilePath As String = WriteSampleFile()
        Dim PngPath As String = WriteTempFile("grass.png", {})
        Using Bitmap As New Bitmap(8, 4)
            ' An 8 by 4 image with one red pixel at (1, 2). It is checked after reopening to show
            ' the pixels were read from the PNG.
            Bitmap.SetPixel(1, 2, Color.Red)
            Bitmap.Save(PngPath, Imaging.ImageFormat.Png)
        End Using
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.OpenFile(FilePath)
                          Dim Root As Chunk = LoadedFile.File.RootChunk
                          ' Adds "Texture: grass.png" at index 3 and returns the offered entries,
                          ' which are used to check the locator entry.
                          Dim Offered As String() = NewChunk(Window, Root, "Texture", PngPath)
                          Assert.Contains("Locator 2 Type 3", Offered)
                          NewChunk(Window, Root, "Locator 2 Type 3")
                          NewChunk(Window, Root, "Locator 2 Type 0", Nothing)
                          ' The last chunk added, the type 0 locator at index 5, is left selected.
                          Assert.Same(Root.Children(5), Window.GetSelectedChunk())
                          Reopen(Window, LoadedFile, Root)
                          Assert.Equal({"Shader: shader", "Texture: tex", "Mesh: mesh", "Texture: grass.png", "Locator 2: ", "Locator 2: "}, Names(Root))
                          Assert.Equal(Color.Red.ToArgb(), DirectCast(Root.Children(3), TextureChunk).GetBitmap().GetPixel(1, 2).ToArgb())
                          ' The locator types follow the chosen entries: 3 at index 4 and 0 at
                          ' index 5.
                          Assert.Equal({3UI, 0UI}, {DirectCast(Root.Children(4), Locator2Chunk).LocatorType, DirectCast(Root.Children(5), Locator2Chunk).LocatorType})
                          Window.Close()
                      End Sub)
    End Sub
End Class
