

''' <summary>
''' Tests that drive the editor's main window inside RunOnUIThread. They cover starting with a file
''' on the command line, saving an unchanged file byte for byte, new, save-as, close and the
''' recent-files menu, error messages for damaged and missing files, and the tree following chunk
''' edits. Values captured inside the UI lambda, such as Shown, Texts and Messages, are checked only
''' after RunOnUIThread returns. Each test writes its input with WriteTempFile, and tests that check
''' recent files first reset the "Recent Files" setting, which would otherwise carry over from
''' earlier runs.
''' </summary>
Public Class MainWindowTests
    ''' <summary>
    ''' Returns the texts of one level of nodes, in display order, without descending into children.
    ''' </summary>
    Private Shared Function NodeTexts(Nodes As TreeNodeCollection) As String()
        Return Nodes.Cast(Of TreeNode)().Select(Function(Node) Node.Text).ToArray()
    End Function

    <Fact>
    Public Sub StartsAndOpensTheFileOnTheCommandLine()
        Dim FilePath As String = WriteTempFile("sample.p3d", SampleFileBytes())
        Dim Shown As Boolean = False
        Dim Texts As String() = Nothing
        RunOnUIThread(Sub()
                          ' The Idle handler is attached before Program.Main is called so it can
                          ' inspect the window once it is shown. Idle fires repeatedly, so the
                          ' Shown flag limits the capture and the Close call to the first time the
                          ' window is visible.
                          AddHandler Application.Idle, Sub()
                                                           Dim Window As MainWindow = Editor.Forms.MainWindow
                                                           If Shown OrElse Not Window.Visible Then Return
                                                           Shown = True
                                                           ' The file node comes first, followed by the nodes
                                                           ' of the file's root chunk children.
                                                           Texts = NodeTexts(Window.TreeView1.Nodes).Concat(NodeTexts(Window.TreeView1.Nodes(0).Nodes)).ToArray()
                                                           Window.Close()
                                                       End Sub
                          Program.Main({FilePath})
                      End Sub)
        Assert.True(Shown)
        Assert.Equal({"sample.p3d", "Unknown (0x12345678)", "BBox"}, Texts)
    End Sub

    <Fact>
    Public Sub SavesAnUnchangedFileByteForByte()
        Dim Bytes As Byte() = SampleFileBytes()
        Dim FilePath As String = WriteTempFile("sample.p3d", Bytes)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Window.OpenFile(FilePath)
                          ' The file is deleted after it is loaded, so the final comparison can
                          ' only pass if SaveSelectedFile writes it again from the loaded chunks.
                          IO.File.Delete(FilePath)
                          Window.SaveSelectedFile()
                          Window.Close()
                      End Sub)
        Assert.Equal(Bytes, IO.File.ReadAllBytes(FilePath))
    End Sub

    <Fact>
    Public Sub NewSaveAsCloseAndRecentFiles()
        Dim FilePath As String = WriteTempFile("sample.p3d", SampleFileBytes())
        Dim NewPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(FilePath), "new.p3d")
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          ' The recent list is emptied so the order checked below depends only on
                          ' this test's opens and saves.
                          Editor.Application.P3DEditorSettings.Set(Nothing, "Recent Files", New String() {})
                          Window.OpenFile(FilePath)
                          Dim NewFile As MainWindow.LoadedFile = Window.NewFile()
                          ' A new file is shown as "Untitled" until it is saved, and then it takes
                          ' the saved file's name.
                          Assert.Equal({"sample.p3d", "Untitled"}, NodeTexts(Window.TreeView1.Nodes))
                          Assert.True(Window.SaveFile(NewFile, NewPath))
                          Assert.Equal({"sample.p3d", "new.p3d"}, NodeTexts(Window.TreeView1.Nodes))
                          Window.CloseFile(NewFile)
                          Window.CloseFile(Window.LoadedFiles(0))
                          Assert.Empty(Window.TreeView1.Nodes)

                          Window.FileToolStripMenuItem.ShowDropDown()
                          Dim Items As ToolStripItem() = Window.RecentFilesToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().ToArray()
                          ' The most recent file is listed first: NewPath was saved after FilePath
                          ' was opened.
                          Assert.Equal({NewPath, FilePath}, Items.Take(2).Select(Function(Item) Item.Text))
                          Items(0).PerformClick()
                          ' Clicking a recent entry opens only that file, since both files were
                          ' closed before.
                          Assert.Equal(NewPath, Window.LoadedFiles.Single().Path)
                          Window.Close()
                      End Sub)
        ' The file created with NewFile holds no chunks, so it saves as the bytes FileBytes makes
        ' with no arguments.
        Assert.Equal(FileBytes(), IO.File.ReadAllBytes(NewPath))
    End Sub

    <Fact>
    Public Sub ReportsADamagedFileAndAMissingRecentFile()
        Dim Bytes As Byte() = SampleFileBytes()
        ' The last five bytes are cut off, so the file is shorter than its own sizes claim.
        Dim FilePath As String = WriteTempFile("damaged.p3d", Bytes.Take(Bytes.Length - 5).ToArray())
        Dim MissingPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(FilePath), "missing.p3d")
        Dim Messages As List(Of String) = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Editor.Application.P3DEditorSettings.Set(Nothing, "Recent Files", {MissingPath})
                          ' Both failed opens return Nothing and show one message each, which
                          ' AnswerMessages collects. The damaged file's message comes first.
                          Messages = AnswerMessages(Sub()
                                                        Assert.Null(Window.OpenFile(FilePath))
                                                        Assert.Null(Window.OpenFile(MissingPath))
                                                    End Sub)
                          Assert.Empty(Window.LoadedFiles)
                          ' This BBox has less data than the six floats a box holds in the
                          ' geometry tests, but the file still opens. The tree marks the chunk's
                          ' node red and expands its parent.
                          Dim ShortBox As TreeNode = Window.OpenFile(WriteTempFile("short.p3d", FileBytes(ChunkBytes(&H12345678UI, {}, ChunkBytes(Chunk.Types.BBox, {1, 2, 3}))))).File.RootChunk.Children(0).Children(0).Tag.Node
                          Assert.Equal(Drawing.Color.Red, ShortBox.ForeColor)
                          Assert.True(ShortBox.Parent.IsExpanded)
                          ' A recent file that fails to open is removed from the recent list.
                          Assert.DoesNotContain(MissingPath, Util.GetRecentFiles())
                          Window.Close()
                      End Sub)
        Assert.Equal(2, Messages.Count)
        Assert.StartsWith("The file '" & FilePath & "' could not be opened", Messages(0))
    End Sub

    <Fact>
    Public Sub TheTreeFollowsChunkChanges()
        Dim FilePath As String = WriteTempFile("sample.p3d", SampleFileBytes())
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim File As File = Window.OpenFile(FilePath).File
                          Dim Root As TreeNode = Window.TreeView1.Nodes(0)
                          Dim Named As New NamedChunk(Nothing, Chunk.Types.Texture, "a")
                          ' The texture is inserted at index 1 of a loaded file, and the tree
                          ' shows it between the two existing children.
                          Named.Add(File.RootChunk, 1, ChangeReasons.Create)
                          Assert.Equal({"Unknown (0x12345678)", "Texture: a", "BBox"}, NodeTexts(Root.Nodes))
                          Named.SetName("b", ChangeReasons.Edit)
                          Assert.Equal("Texture: b", Root.Nodes(1).Text)
                          ' Removing the first child takes its node out, and the other nodes keep
                          ' their order.
                          File.RootChunk.Children(0).Remove(ChangeReasons.Delete)
                          Assert.Equal({"Texture: b", "BBox"}, NodeTexts(Root.Nodes))
                          Window.Close()
                      End Sub)
    End Sub
End Class
