Imports System.Drawing
Imports System.Reflection
Imports DalnoZo.Radical.P3DEditor4
Imports SlimDX

''' <summary>
''' The chunk editor window as the main window's Edit Chunk command opens it, and its editors: an
''' edit reaches the chunk and the saved file.
''' </summary>
Public Class EditorTests
    ''' <summary>
    ''' A file holding the chunks Fill adds under its root, saved to a new temporary path.
    ''' </summary>
    Private Shared Function SaveNewFile(Fill As Action(Of File)) As String
        Dim File As New File(Nothing)
        Fill(File)
        ' The temporary file is written with no bytes, so what ReadBack later finds comes from
        ' Save alone.
        Dim FilePath As String = WriteTempFile("editors.p3d", {})
        File.Save(FilePath)
        Return FilePath
    End Function

    ''' <summary>
    ''' Returns the chunk as its own type, so one call can both add it and keep it, as the locator,
    ''' skeleton and font setups do.
    ''' </summary>
    Private Shared Function Add(Of T As Chunk)(Chunk As T, Parent As Chunk) As T
        Chunk.Add(Parent)
        Return Chunk
    End Function

    ''' <summary>
    ''' The first chunk of the type in the file at FilePath, read back.
    ''' </summary>
    Private Shared Function ReadBack(Of T As Chunk)(FilePath As String, Type As Chunk.Types) As T
        Dim File As New File(Nothing)
        ' Loading into a fresh File means the asserts see what was saved, not the chunks the
        ' window edited in memory.
        File.Load(FilePath)
        ' True lets the search reach chunks below the root's direct children; the last test needs
        ' this for a prim group under a mesh.
        Return File.RootChunk.GetChildOfType(Of T)(Type, True)
    End Function

    ''' <summary>
    ''' Selects the chunk's node and runs Edit Chunk; returns the window it opened.
    ''' </summary>
    Private Shared Function EditChunk(Window As MainWindow, Chunk As Chunk) As ChunkEditorWindow
        ClickEditItem(Window, Chunk, "&Edit Chunk...")
        ' The window just opened is taken to be the last ChunkEditorWindow in
        ' Application.OpenForms.
        Return Application.OpenForms.OfType(Of ChunkEditorWindow)().Last()
    End Function

    ''' <summary>
    ''' Selects the chunk's node and clicks the Edit menu's item of that text.
    ''' </summary>
    Private Shared Sub ClickEditItem(Window As MainWindow, Chunk As Chunk, Text As String)
        ' Each chunk's Tag holds the main window's ChunkTag, whose Node is the chunk's tree node;
        ' selecting that node is what makes the Edit menu act on the chunk.
        Window.TreeView1.SelectedNode = DirectCast(Chunk.Tag, MainWindow.ChunkTag).Node
        Window.EditToolStripMenuItem.ShowDropDown()
        ' Items are matched on their full text, ampersand mnemonic included, and First throws if
        ' none matches.
        Window.EditToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem)().First(Function(Item) Item.Text = Text).PerformClick()
    End Sub

    ''' <summary>
    ''' Closes the main window and the windows it opened (Mono leaves owned windows open).
    ''' </summary>
    Private Shared Sub CloseWindows(Window As MainWindow)
        ' ToArray takes a copy first, because closing a form removes it from Application.OpenForms
        ' while the loop would still be walking it.
        For Each Form As Form In Application.OpenForms.Cast(Of Form)().Where(Function(F) F IsNot Window).ToArray()
            Form.Close()
        Next
        Window.Close()
    End Sub

    Private Shared Function EditorNames(EditorWindow As ChunkEditorWindow) As String()
        Return EditorWindow.ComboBox1.Items.Cast(Of String)().ToArray()
    End Function

    Private Shared Function CurrentEditor(Of T As Control)(EditorWindow As ChunkEditorWindow) As T
        ' Panel1 holds the editor chosen in ComboBox1; Single fails unless exactly one control of
        ' type T is there.
        Return EditorWindow.Panel1.Controls.OfType(Of T)().Single()
    End Function

    ''' <summary>
    ''' Raises a protected event method (OnKeyDown and the like) on a control, as its input would.
    ''' </summary>
    Private Shared Sub Raise(Control As Control, Method As String, e As EventArgs)
        ' The overload is picked by e's exact type among non-public instance methods, so OnKeyDown
        ' gets a KeyEventArgs. If none matches, GetMethod returns Nothing and the Invoke call
        ' throws.
        Control.GetType().GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {e.GetType()}, Nothing).Invoke(Control, {e})
    End Sub

    ''' <summary>
    ''' The setup is a type-3 locator holding a trigger, plus an unknown chunk with three data bytes
    ''' beside it under the root.
    ''' </summary>
    <Fact>
    Public Sub EditChunkOffersTheEditorsOfTheChunkAndClosesWithIt()
        Dim Locator As Locator2Chunk = Nothing
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Locator = Add(New Locator2Chunk(File, "loc", 3, New Locator2Chunk.Locator2Type3Data(0, Nothing, Nothing), Vector3.Zero), File.RootChunk)
                                                 Add(New TriggerChunk(File, "trig", 0, New Vector3(1, 1, 1), Matrix.Identity), Locator)
                                                 Add(New UnknownChunk(File, &H12345678UI) With {.Data = {1, 2, 3}}, File.RootChunk)
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim LocatorWindow As ChunkEditorWindow = EditChunk(Window, Root.Children(0))
                          ' Each list starts with the chunk's own editor, which is the one shown,
                          ' and ends with Value Editor. A chunk of unknown type gets Value Editor
                          ' alone and a title with its type in hex.
                          Assert.Equal({"Locator Editor", "Value Editor"}, EditorNames(LocatorWindow))
                          Assert.IsType(Of Locator2ChunkEditor)(CurrentEditor(Of Control)(LocatorWindow))
                          Dim TriggerWindow As ChunkEditorWindow = EditChunk(Window, Root.Children(0).Children(0))
                          Assert.Equal({"Trigger Volume Editor", "Value Editor"}, EditorNames(TriggerWindow))
                          Dim UnknownWindow As ChunkEditorWindow = EditChunk(Window, Root.Children(1))
                          Assert.Equal({"Value Editor"}, EditorNames(UnknownWindow))
                          Assert.Equal("Edit Unknown (0x12345678) (Experimental)", UnknownWindow.Text)

                          ' Deleting the locator must dispose the windows of it and of its trigger
                          ' child, but not the unknown chunk's window. Closing the file then
                          ' disposes that one too.
                          Root.Children(0).Remove(ChangeReasons.Delete)
                          Assert.True(LocatorWindow.IsDisposed)
                          Assert.True(TriggerWindow.IsDisposed)
                          Assert.False(UnknownWindow.IsDisposed)
                          Window.CloseFile(Window.LoadedFiles(0))
                          Assert.True(UnknownWindow.IsDisposed)
                          CloseWindows(Window)
                      End Sub)
    End Sub

    ''' <summary>
    ''' The value editor lists each field as "Name = value", and Enter on a selected line opens a
    ''' dialog for that value; the changed line must update at once and reach the saved file.
    ''' </summary>
    <Fact>
    Public Sub TheValueEditorEditsAValueAndShowsDataInHex()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Add(New BoundingBoxChunk(File, New Vector3(1, 2, 3), New Vector3(4, 5, 6)), File.RootChunk)
                                                 Add(New UnknownChunk(File, &H12345678UI) With {.Data = Enumerable.Range(0, 20).Select(Function(I) CByte(I)).ToArray()}, File.RootChunk)
                                                 Add(New OldPrimGroupChunk(File, 0, "", OldPrimGroupChunk.PrimitiveTypes.TriangleList) With {.VertexType = VertexTypes.UV Or VertexTypes.Normal}, File.RootChunk)
                                             End Sub)
        Dim HexText As String = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim Editor As ValueChunkEditor = CurrentEditor(Of ValueChunkEditor)(EditChunk(Window, Root.Children(0)))
                          Assert.Equal({"Low = 1, 2, 3", "High = 4, 5, 6"}, Editor.ListBox1.Items.Cast(Of String)())
                          ' Index 1 is High. The dialog's vector is set to (7,8,9) and OK is
                          ' clicked.
                          Editor.ListBox1.SelectedIndex = 1
                          AnswerWindows(Of EditValueWindow)(Sub(Dialog)
                                                                Dialog.VectorEditor1.Value = New Vector4(7, 8, 9, 0)
                                                                Dialog.Button1.PerformClick()
                                                            End Sub, Sub() Raise(Editor.ListBox1, "OnKeyDown", New KeyEventArgs(Keys.Enter)))
                          Assert.Equal("High = 7, 8, 9", Editor.ListBox1.Items(1))
                          ' This save, made before the other edits, is what ReadBack checks at the
                          ' end.
                          Window.SaveSelectedFile()

                          Editor = CurrentEditor(Of ValueChunkEditor)(EditChunk(Window, Root.Children(1)))
                          Editor.ListBox1.SelectedIndex = 0
                          ' Enter on the Data line opens a form titled "Data" whose only TextBox
                          ' holds the hex dump. Its text is kept so it can be checked after the UI
                          ' thread is done.
                          Raise(Editor.ListBox1, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                          HexText = Application.OpenForms.Cast(Of Form)().Single(Function(Form) Form.Text = "Data").Controls.OfType(Of TextBox)().Single().Text

                          ' A combination of flags is none of the dropdown's entries: OK keeps it.
                          Dim GroupWindow As ChunkEditorWindow = EditChunk(Window, Root.Children(2))
                          ' The prim group opens in its own editor, so the Value Editor is picked
                          ' by name.
                          GroupWindow.ComboBox1.SelectedItem = "Value Editor"
                          Editor = CurrentEditor(Of ValueChunkEditor)(GroupWindow)
                          Editor.ListBox1.SelectedItem = Editor.ListBox1.Items.Cast(Of String)().Single(Function(Item) Item.StartsWith("Vertex Type = "))
                          AnswerWindows(Of EditValueWindow)(Sub(Dialog) Dialog.Button1.PerformClick(), Sub() Raise(Editor.ListBox1, "OnKeyDown", New KeyEventArgs(Keys.Enter)))
                          Assert.Equal(VertexTypes.UV Or VertexTypes.Normal, DirectCast(Root.Children(2), OldPrimGroupChunk).VertexType)
                          CloseWindows(Window)
                      End Sub)
        Assert.Equal(New Vector3(7, 8, 9), ReadBack(Of BoundingBoxChunk)(FilePath, Chunk.Types.BBox).High)
        ' Twenty bytes 0 to 19 give one full line of sixteen at offset 00000000, then four more,
        ' 10 to 13, at offset 00000010, which is 16 in hex. Splitting on both CR and LF with
        ' empties dropped accepts either line ending.
        Assert.Equal({"00000000  00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F", "00000010  10 11 12 13"}, HexText.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    ''' <summary>
    ''' Box 1 of the position editor is Y, so (1,2,3) becomes (1,-20.5,3). The rotation box takes
    ''' degrees while the chunk keeps radians, so 90 is saved as pi/2.
    ''' </summary>
    <Fact>
    Public Sub TheLocatorEditorMovesAndTurnsTheLocator()
        Dim FilePath As String = SaveNewFile(Sub(File) Add(New Locator2Chunk(File, "loc", 3, New Locator2Chunk.Locator2Type3Data(0, Nothing, Nothing), New Vector3(1, 2, 3)), File.RootChunk))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim EditorWindow As ChunkEditorWindow = EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0))
                          Dim Editor As Locator2ChunkEditor = CurrentEditor(Of Locator2ChunkEditor)(EditorWindow)
                          Boxes(Editor.VectorEditor1)(1).Text = "-20.5"
                          Editor.NumericTextBox1.Text = "90"
                          ' The editor window is closed before the file is saved.
                          EditorWindow.Close()
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Locator As Locator2Chunk = ReadBack(Of Locator2Chunk)(FilePath, Chunk.Types.Locator2)
        Assert.Equal(New Vector3(1, -20.5, 3), Locator.Position)
        Assert.Equal(CSng(Math.PI / 2), DirectCast(Locator.Data, Locator2Chunk.Locator2Type3Data).Rotation)
    End Sub

    ''' <summary>
    ''' The X box takes "4" and refuses "4x", and box 12 of the matrix editor is M41, set to 10.
    ''' HalfExtents must already read (4,1,1) before any save.
    ''' </summary>
    <Fact>
    Public Sub TheTriggerEditorResizesTheTriggerAndRefusesALetter()
        Dim FilePath As String = SaveNewFile(Sub(File) Add(New TriggerChunk(File, "trig", 0, New Vector3(1, 1, 1), Matrix.Identity), File.RootChunk))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Trigger As TriggerChunk = Window.OpenFile(FilePath).File.RootChunk.Children(0)
                          Dim EditorWindow As ChunkEditorWindow = EditChunk(Window, Trigger)
                          Dim Editor As TriggerChunkEditor = CurrentEditor(Of TriggerChunkEditor)(EditorWindow)
                          Dim X As NumericTextBox = Boxes(Editor.VectorEditor1)(0)
                          X.Text = "4"
                          X.Text = "4x"
                          Boxes(Editor.MatrixEditor1)(12).Text = "10"
                          Assert.Equal(New Vector3(4, 1, 1), Trigger.HalfExtents)
                          ' Switching to the second editor must leave the X box showing the kept 4
                          ' rather than the refused "4x".
                          EditorWindow.ComboBox1.SelectedIndex = 1
                          Assert.Equal("4", X.Text)
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Saved As TriggerChunk = ReadBack(Of TriggerChunk)(FilePath, Chunk.Types.Trigger)
        Assert.Equal(New Vector3(4, 1, 1), Saved.HalfExtents)
        Assert.Equal(10.0F, Saved.Matrix.M41)
    End Sub

    ''' <summary>
    ''' With four boxes per row, box 5 is row 2 column 2, so M22 becomes 0.5.
    ''' </summary>
    <Fact>
    Public Sub TheLocatorMatrixEditorChangesTheMatrix()
        Dim FilePath As String = SaveNewFile(Sub(File) Add(New Locator2MatrixChunk(File, Chunk.Types.Locator2Matrix), File.RootChunk))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Editor As Locator2MatrixChunkEditor = CurrentEditor(Of Locator2MatrixChunkEditor)(EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0)))
                          Boxes(Editor.MatrixEditor1)(5).Text = "0.5"
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Assert.Equal(0.5F, ReadBack(Of Locator2MatrixChunk)(FilePath, Chunk.Types.Locator2Matrix).Matrix.M22)
    End Sub

    ''' <summary>
    ''' All three joints are made with parent 0, and the tree shows "root" with "spine" and "head"
    ''' under it. The label edit renames head to "neck", and the joint editor for the third joint
    ''' sets its parent to 1, spine. The saved joint must carry both changes.
    ''' </summary>
    <Fact>
    Public Sub TheSkeletonEditorsRenameAJointAndChangeItsParent()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Dim Skeleton As SkeletonChunk = Add(New SkeletonChunk(File, "skel"), File.RootChunk)
                                                 For Each Name As String In {"root", "spine", "head"}
                                                     Add(New SkeletonJointChunk(File, Name, 0, 0, 0, 0, 0, 0, Matrix.Identity), Skeleton)
                                                 Next
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Skeleton As Chunk = Window.OpenFile(FilePath).File.RootChunk.Children(0)
                          Dim Tree As TreeView = CurrentEditor(Of SkeletonChunkEditor)(EditChunk(Window, Skeleton)).TreeView1
                          Assert.Equal({"spine", "head"}, Tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(Node) Node.Text))
                          ' OnAfterLabelEdit is raised as the end of an in-place rename; the
                          ' second child node is head.
                          Raise(Tree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(Tree.Nodes(0).Nodes(1), "neck"))
                          Dim JointEditor As SkeletonJointChunkEditor = CurrentEditor(Of SkeletonJointChunkEditor)(EditChunk(Window, Skeleton.Children(2)))
                          JointEditor.NumericUpDown1.Value = 1
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Saved As SkeletonJointChunk = ReadBack(Of SkeletonChunk)(FilePath, Chunk.Types.Skeleton).Children(2)
        Assert.Equal("neck", Saved.Name)
        Assert.Equal(1UI, Saved.Parent)
    End Sub

    ''' <summary>
    ''' The text box's two lines, split at the CR LF, become the history entries "made" and
    ''' "edited". The editor window is closed before saving.
    ''' </summary>
    <Fact>
    Public Sub TheHistoryEditorKeepsTheTypedLinesWhenItsWindowCloses()
        Dim FilePath As String = SaveNewFile(Sub(File) Add(New HistoryChunk(File) With {.History = New List(Of String) From {"made"}}, File.RootChunk))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim EditorWindow As ChunkEditorWindow = EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0))
                          CurrentEditor(Of HistoryChunkEditor)(EditorWindow).TextBox1.Text = "made" & vbCrLf & "edited"
                          EditorWindow.Close()
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Assert.Equal({"made", "edited"}, ReadBack(Of HistoryChunk)(FilePath, Chunk.Types.History).History)
    End Sub

    ''' <summary>
    ''' The viewer must show the 4 by 2 texture. Texture.Children(0).Children(0) is the image data
    ''' under the texture's first child.
    ''' </summary>
    <Fact>
    Public Sub TheImageViewerShowsTheTextureFollowsItsImageAndGoesWhenItIsDeleted()
        Dim FilePath As String = SaveNewFile(Sub(File) Add(New TextureChunk(File, New Bitmap(4, 2), "tex.png"), File.RootChunk))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Texture As TextureChunk = Window.OpenFile(FilePath).File.RootChunk.Children(0)
                          Dim EditorWindow As ChunkEditorWindow = EditChunk(Window, Texture)
                          Dim Panel As DraggableScrollableImagePanel = CurrentEditor(Of ImageChunkViewer)(EditorWindow).DraggableScrollableImagePanel1
                          Assert.Equal(New Size(4, 2), Panel.Image.Size)
                          Dim ImageData As ImageDataChunk = Texture.Children(0).Children(0)
                          ' The new data is taken from a throwaway 8 by 8 ImageChunk, and
                          ' OnDataChanged is called after setting Data; the panel must then show 8
                          ' by 8.
                          ImageData.Data = New ImageChunk(Nothing, New Bitmap(8, 8), "").GetChildOfType(Of ImageDataChunk)(Chunk.Types.ImageData).Data
                          ImageData.OnDataChanged()
                          Assert.Equal(New Size(8, 8), Panel.Image.Size)
                          ' Deleting the texture's image chunk from the main window's Edit menu
                          ' must switch the open window to Value Editor, now the only editor
                          ' offered. The saved texture must then have no children.
                          ClickEditItem(Window, Texture.Children(0), "&Delete")
                          Assert.IsType(Of ValueChunkEditor)(CurrentEditor(Of Control)(EditorWindow))
                          Assert.Equal({"Value Editor"}, EditorNames(EditorWindow))
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Assert.Empty(ReadBack(Of TextureChunk)(FilePath, Chunk.Types.Texture).Children)
    End Sub

    ''' <summary>
    ''' The glyph list shows code 65 as "A (0x41)". Font size 12 is taken, but the height box
    ''' refuses 0, so the saved height stays 16.
    ''' </summary>
    <Fact>
    Public Sub TheTextureFontEditorSetsTheFontSizeAndRefusesAZeroHeight()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Dim Font As TextureFontChunk = Add(New TextureFontChunk(File, Chunk.Types.TextureFont) With {.Name = "font", .FontSize = 10, .FontHeight = 16}, File.RootChunk)
                                                 Add(New TextureChunk(File, New Bitmap(16, 16), "font.png"), Font)
                                                 Dim Glyphs As TextureGlyphListChunk = Add(New TextureGlyphListChunk(File, Chunk.Types.TextureGlyphList), Font)
                                                 Glyphs.Glyphs.Add(65, New TextureGlyphListChunk.Glyph With {.TopRight = New Vector2(0.5, 1), .Width = 8, .Advance = 8, .Code = 65})
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Editor As TextureFontChunkEditor = CurrentEditor(Of TextureFontChunkEditor)(EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0)))
                          Assert.Equal({"A (0x41)"}, Editor.ListBox2.Items.Cast(Of String)())
                          Editor.NumericTextBox1.Text = "12"
                          Editor.NumericTextBox3.Text = "0"
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Saved As TextureFontChunk = ReadBack(Of TextureFontChunk)(FilePath, Chunk.Types.TextureFont)
        Assert.Equal(12.0F, Saved.FontSize)
        Assert.Equal(16.0F, Saved.FontHeight)
    End Sub

    ''' <summary>
    ''' There are four sector containers with parent offsets 0, -1, -1 and -3, each holding a
    ''' sector. Read as steps back from each container's own index, container 1 goes under 0,
    ''' container 2 under 1, and container 3 under 3 - 3 = 0. That gives the asserted tree, with
    ''' container 0 on top.
    ''' </summary>
    <Fact>
    Public Sub TheWorldInfoEditorShowsTheSectorTreeAndFindsAContainer()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Dim List As Chunk = Add(New SectorListChunk(File, Chunk.Types.SectorList), File.RootChunk)
                                                 For Each Offset As Integer In {0, -1, -1, -3}
                                                     Add(New SectorChunk(File, Chunk.Types.Sector), Add(New SectorContainerChunk(File, Chunk.Types.SectorContainer) With {.ParentOffset = Offset}, List))
                                                 Next
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim List As Chunk = Window.OpenFile(FilePath).File.RootChunk.Children(0)
                          Dim Tree As TreeView = CurrentEditor(Of WorldInfoEditor)(EditChunk(Window, List)).TreeView1
                          Dim Node As TreeNode = Tree.Nodes.Cast(Of TreeNode)().Single()
                          Assert.Equal({"0", "1", "2"}, {Node.Text, Node.Nodes(0).Text, Node.Nodes(0).Nodes(0).Text})
                          Assert.Equal("3", Node.Nodes(1).Text)
                          ' Double-clicking node "3" must select the main window's tree node whose
                          ' Tag is the fourth container.
                          Raise(Tree, "OnNodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(Node.Nodes(1), MouseButtons.Left, 2, 0, 0))
                          Assert.Same(List.Children(3), Window.TreeView1.SelectedNode.Tag)
                          CloseWindows(Window)
                      End Sub)
    End Sub

    ''' <summary>
    ''' Two entries are written into the chunk by the language's own Save. Double-clicking the
    ''' selected second row opens a text dialog whose OK replaces "Goodbye" with "See you", and
    ''' dropdown index 2 sets French. The modulo box still shows 0x3F1 after that and is then
    ''' changed to 0x3F2. All three changes must survive the save.
    ''' </summary>
    <Fact>
    Public Sub TheFrontendLanguageEditorChangesAStringTheLanguageAndTheModulo()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Dim LanguageChunk As FrontendLanguageChunk = Add(New FrontendLanguageChunk(File, Chunk.Types.FrontendLanguage) With {.Name = "E", .Modulo = &H3F1UI}, File.RootChunk)
                                                 Dim Language As New Simpsons.HitAndRun.FrontendLanguage()
                                                 Language.Entries.AddRange({New Simpsons.HitAndRun.FrontendLanguage.Entry(1, "Hello"), New Simpsons.HitAndRun.FrontendLanguage.Entry(2, "Goodbye")})
                                                 Language.Save(LanguageChunk)
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Editor As FrontendLanguageChunkEditor = CurrentEditor(Of FrontendLanguageChunkEditor)(EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0)))
                          Dim List As ListView = Editor.ExplorerThemedListView1
                          Assert.Equal({"Hello", "Goodbye"}, List.Items.Cast(Of ListViewItem)().Select(Function(Item) Item.SubItems(1).Text))
                          List.Items(1).Selected = True
                          AnswerWindows(Of EditValueWindow)(Sub(Dialog)
                                                                Dialog.TextBox1.Text = "See you"
                                                                Dialog.Button1.PerformClick()
                                                            End Sub, Sub() Raise(List, "OnDoubleClick", EventArgs.Empty))
                          Assert.Equal("See you", List.Items(1).SubItems(1).Text)
                          Editor.ComboBox1.SelectedIndex = 2
                          Assert.Equal("0x3F1", Editor.HexTextBox1.Text)
                          Editor.HexTextBox1.Text = "0x3F2"
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Saved As FrontendLanguageChunk = ReadBack(Of FrontendLanguageChunk)(FilePath, Chunk.Types.FrontendLanguage)
        Assert.Equal({"Hello", "See you"}, {Saved.GetStringFromIndex(0), Saved.GetStringFromIndex(1)})
        Assert.Equal(FrontendLanguageChunk.Languages.French, Saved.Language)
        Assert.Equal(&H3F2UI, Saved.Modulo)
    End Sub

    ''' <summary>
    ''' The resource picker lists the file's one texture, and picking it sets the TEX parameter. The
    ''' second colour picker sets DIFF, and blend mode index 1 sets BLMD to 1. The saved shader also
    ''' reports HasTranslucency as 1.
    ''' </summary>
    <Fact>
    Public Sub TheShaderEditorSetsTheTextureColourAndBlendMode()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 Add(New TextureChunk(File, New Bitmap(4, 4), "ball.png"), File.RootChunk)
                                                 Add(New ShaderChunk(File, Chunk.Types.Shader) With {.Name = "ball_m", .PddiShaderName = "simple"}, File.RootChunk)
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Editor As ShaderChunkEditor = CurrentEditor(Of ShaderChunkEditor)(EditChunk(Window, Window.OpenFile(FilePath).File.RootChunk.Children(1)))
                          Dim Picker As ComboBox = Editor.ResourcePicker1.ComboBox1
                          Assert.Equal({"ball.png"}, Picker.Items.Cast(Of String)())
                          Picker.SelectedIndex = 0
                          Editor.ColourPicker2.Colour = Color.FromArgb(255, 200, 100, 50)
                          Editor.ComboBox2.SelectedIndex = 1
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Dim Saved As ShaderChunk = ReadBack(Of ShaderChunk)(FilePath, Chunk.Types.Shader)
        Assert.Equal("ball.png", Saved.GetTextureParam("TEX", Nothing))
        Assert.Equal(Color.FromArgb(255, 200, 100, 50).ToArgb(), Saved.GetColourParam("DIFF", Color.White).ToArgb())
        Assert.Equal(1UI, Saved.GetIntParam("BLMD", 0UI))
        Assert.Equal(1UI, Saved.HasTranslucency)
    End Sub

    ''' <summary>
    ''' Two shaders come first, so the mesh is Children(2). The prim group's own editor is listed
    ''' first, and its picker starts on the current shader "ball_m"; picking "box_m" must reach the
    ''' saved ShaderName.
    ''' </summary>
    <Fact>
    Public Sub ThePrimitiveGroupEditorChangesTheShaderName()
        Dim FilePath As String = SaveNewFile(Sub(File)
                                                 For Each Name As String In {"ball_m", "box_m"}
                                                     Add(New ShaderChunk(File, Chunk.Types.Shader) With {.Name = Name}, File.RootChunk)
                                                 Next
                                                 Add(New OldPrimGroupChunk(File, 0, "ball_m", OldPrimGroupChunk.PrimitiveTypes.TriangleList), Add(New MeshChunk(File, "ball", 0), File.RootChunk))
                                             End Sub)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Mesh As Chunk = Window.OpenFile(FilePath).File.RootChunk.Children(2)
                          Dim EditorWindow As ChunkEditorWindow = EditChunk(Window, Mesh.Children(0))
                          Assert.Equal("Primitive Group Editor", EditorNames(EditorWindow)(0))
                          Dim Picker As ComboBox = CurrentEditor(Of OldPrimGroupChunkEditor)(EditorWindow).ResourcePicker1.ComboBox1
                          Assert.Equal("ball_m", Picker.Text)
                          Picker.SelectedItem = "box_m"
                          Window.SaveSelectedFile()
                          CloseWindows(Window)
                      End Sub)
        Assert.Equal("box_m", ReadBack(Of OldPrimGroupChunk)(FilePath, Chunk.Types.OldPrimGroup).ShaderName)
    End Sub
End Class
