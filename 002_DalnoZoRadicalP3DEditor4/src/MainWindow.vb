Imports DalnoZo

Partial Friend Class MainWindow
    Implements IChunkListener

    ''' <summary>
    ''' Each entry of Tools fulfils this: AddToolItems asks GetToolType, IsAvailable, GetName,
    ''' ShortcutKeyDisplayString and GetSubItemNames while building a menu, then IsTicked, IsEnabled
    ''' and OnClick with -1 for a plain item or the sub-item's position; MainWindow_KeyDown offers
    ''' keys to OnKeyDown.
    ''' </summary>
    Public Interface ITool
        Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String
        Function GetToolType() As ToolType
        Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean
        Function IsTicked(SubItemIndex As Integer) As Boolean
        Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer)
        Sub OnKeyDown(e As KeyEventArgs)
        Function ShortcutKeyDisplayString() As String
        ''' <summary>
        ''' Nothing makes one clickable item; an array makes a submenu with one item per name, whose
        ''' index is passed back to IsTicked, IsEnabled and OnClick.
        ''' </summary>
        Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String()
        Function IsEnabled(SubItemIndex As Integer) As Boolean
    End Interface

    ''' <summary>
    ''' The groups of the Tools menu, in menu order.
    ''' </summary>
    Public Enum ToolType
        Model
        Skin
        Skeleton
        Character
        Car
        Pickup
        EditValues
        GroundCollision
        WallCollision
        PedNode
        Road
        Frontend
        FrontendLanguage
        P3DXML
        Miscellaneous
    End Enum

    Public Interface IChunkEditor
        Function IsAvailable(Chunk As Pure3D.Chunk) As Boolean
        Function LoadChunk(Chunk As Pure3D.Chunk) As Boolean
        Sub Save()
        Sub OnBecomeCurrent()
        Sub OnBecomeNotCurrent()
        Sub UnloadChunk()
        Function NeedsBorder() As Boolean
    End Interface

    Public Interface IChunkEditorHost
        Sub Initialise()
        Sub OnEditorBecomeUnavailable(Editor As IChunkEditor)
    End Interface

    ''' <summary>
    ''' Each open chunk editor window is sent these by OnFilesLoaded and OnFileUnloaded, with a
    ''' one-element array per call.
    ''' </summary>
    Public Interface IFileListener
        Sub LoadedFiles(Files() As LoadedFile)
        Sub UnloadFiles(Files() As LoadedFile)
    End Interface

    ''' <summary>
    ''' OnImageChanged calls this once per image chunk met on the way up from the changed chunk to
    ''' the root.
    ''' </summary>
    Public Interface IImageListener
        Sub OnImageChanged(Chunk As Pure3D.IImageChunk)
    End Interface

    ''' <summary>
    ''' Every open form implementing this hears OnBeginUpdate and OnEndUpdate only from the
    ''' outermost BeginUpdate and EndUpdate of a nested batch.
    ''' </summary>
    Public Interface IUpdateListener
        Sub OnBeginUpdate()
        Sub OnEndUpdate()
    End Interface

    Public Interface IRefreshListener
        Sub Refresh()
    End Interface

    ''' <summary>
    ''' A file open in the editor; Path is Nothing until a new file is saved.
    ''' </summary>
    Public Class LoadedFile
        ''' <summary>
        ''' AddLoadedFile sets File.Tag to this object, which GetSelectedFile and
        ''' GetChunkDisplayName read back.
        ''' </summary>
        Public File As Pure3D.File
        Public Path As String

        ''' <summary>
        ''' E.g. a Path of "maps\level.p3d" gives "level.p3d", or the whole path when FullPath is
        ''' True.
        ''' </summary>
        Public Function GetDisplayName(FullPath As Boolean) As String
            If Path Is Nothing Then Return "Untitled"
            Return If(FullPath, Path, IO.Path.GetFileName(Path))
        End Function
    End Class

    ''' <summary>
    ''' What the editor keeps in a chunk's Tag: its tree nodes.
    ''' </summary>
    Public Class ChunkTag
        ''' <summary>
        ''' Replaced each time CreateNode builds a node for the chunk; GetNode reads it, and it may
        ''' still point at a node that was removed from the tree.
        ''' </summary>
        Public Node As TreeNode
        Public JointNode As TreeNode
        Public SectorContainerNode As TreeNode
        Public SectorContainerDepth As Integer
    End Class

    Public Shared ReadOnly XMLDefaultEditorVersion As Version = My.Application.Info.Version

    ''' <summary>
    ''' The tools of the Tools menu.
    ''' </summary>
    Public ReadOnly Tools As New List(Of ITool) From {
        New ExportModelTool(), New ExportAllStaticWorldMeshModelsTool(), New ExportAllRoadRageWorldModelsTool(),
        New AddMissingRenderStatusChunksTool(), New MakeWireframeTool(), New UpdateBoundsTool(),
        New ImportModelXMLTool(), New ImportSkinTool(), New ExportSkinTool(),
        New ExportAllStaticWorldMeshModelXMLsTool(), New ImportAllStaticWorldMeshModelXMLsTool(),
        New ConvertToSkeletonTool(), New ImportSkeletonModelXML(), New ExportSkeletonModelXML(),
        New RenameCharacterTool(), New RenamePickupTool(),
        New EditPositionTool(), New EditRotationTool(), New OffsetPositionsTool(),
        New ExportAllGroundCollisionTool(), New ImportAllGroundCollisionTool(),
        New FlipAllWallCollisionTool(), New UpdateAllWallCollisionNormalsTool(), New FlipWallCollisionTool(), New UpdateWallCollisionNormalTool(),
        New ExportAllWallCollisionTool(), New ImportAllWallCollisionTool(),
        New ExportAllPedNodesTool(), New ImportAllPedNodesTool(), New ExportAllRoadsTool(), New ImportAllRoadsTool(),
        New ImportFrontendTool(), New ExportFrontendTool(), New ExportFrontendLanguageTool(), New ImportFrontendLanguageTool(),
        New ExportP3DXMLTool(), New ImportP3DXMLTool(),
        New ShowInExplorerTool(), New TeleportToTool()}
    ''' <summary>
    ''' Files in the order they were added, which is also the order of their root nodes in the tree.
    ''' </summary>
    Public ReadOnly LoadedFiles As New List(Of LoadedFile)
    Public Pasting As Integer = 0
    ' The View options, kept here from the settings since the tree asks for them at every node.
    Private Shared ShowAllChunks As Boolean = True
    ''' <summary>
    ''' Changing it redraws nothing; only display names built afterwards, at a later rename, change
    ''' or rebuild, use the new setting.
    ''' </summary>
    Private Shared LegacyNames As Boolean = False
    ''' <summary>
    ''' Nesting depth of BeginUpdate calls not yet matched by EndUpdate.
    ''' </summary>
    Private UpdateCount As Integer = 0

    ''' <summary>
    ''' Every loaded file is edited and listed; none is loaded only to be shared.
    ''' </summary>
    Public ReadOnly Property EditingFiles As List(Of LoadedFile)
        Get
            ' The same list object as LoadedFiles and ListedFiles, not a copy, so a change through
            ' one is seen through all.
            Return LoadedFiles
        End Get
    End Property

    Public ReadOnly Property ListedFiles As List(Of LoadedFile)
        Get
            Return LoadedFiles
        End Get
    End Property

    Public ReadOnly Property SharedFiles As LoadedFile()
        Get
            ' A new empty array on each call.
            Return New LoadedFile() {}
        End Get
    End Property

    Public Sub Initialise(CommandLine As List(Of String))
        Text = My.Application.Info.Title
        ' Read before any file opens, so the first trees already use these settings.
        ShowAllChunks = My.Application.P3DEditorSettings.GetBoolean(Nothing, "Show All Chunks", True)
        LegacyNames = My.Application.P3DEditorSettings.GetBoolean(Nothing, "Legacy Names", False)
        ShowAllChunksToolStripMenuItem.Checked = ShowAllChunks
        LegacyNamesToolStripMenuItem.Checked = LegacyNames
        OnGamePathChanged()
        ' Each argument is opened as a path; one that fails is reported and the rest still open.
        For Each Argument As String In CommandLine
            OpenFile(Argument)
        Next
    End Sub

    Public Sub OnGamePathChanged()
        ' The tooltip falls back to the text when no game path is set.
        BrowseForGameToolStripMenuItem.ToolTipText = If(My.Application.GameEXEPath, "No game chosen")
    End Sub

    Public Shared Function ShouldUseLegacyNames() As Boolean
        Return LegacyNames
    End Function

    ''' <summary>
    ''' The type's name with spaces between its words, e.g. "Static World Mesh"; a type without
    ''' a name shows its identifier.
    ''' </summary>
    Public Shared Function GetChunkTypeName(Type As Pure3D.Chunk.Types) As String
        ' E.g. a value with no display name, such as 0x12345, shows as "Unknown (0x12345)"; the
        ' hex is not padded.
        Return If(GetEnumValueDisplayName(GetType(Pure3D.Chunk.Types), Type, True, ShouldUseLegacyNames()), "Unknown (0x" & CUInt(Type).ToString("X") & ")")
    End Function

    ''' <summary>
    ''' The chunk's type name followed by its name, if it has one; a root chunk shows its file.
    ''' X, when not -1, is added as a number.
    ''' </summary>
    Public Shared Function GetChunkDisplayName(Chunk As Pure3D.Chunk, Optional X As Integer = -1) As String
        Dim DisplayName As String
        ' Only the root of a file tagged with a LoadedFile shows the file name; any other root
        ' falls through to the type branches.
        If Chunk.IsRoot AndAlso TypeOf Chunk.File.Tag Is LoadedFile Then
            DisplayName = DirectCast(Chunk.File.Tag, LoadedFile).GetDisplayName(False)
        ElseIf TypeOf Chunk Is NamedChunk Then
            DisplayName = GetChunkTypeName(Chunk.Type) & ": " & DirectCast(Chunk, NamedChunk).Name
        Else
            DisplayName = GetChunkTypeName(Chunk.Type)
        End If
        ' X = 2 turns "A: b" into "A: b 2".
        Return If(X = -1, DisplayName, DisplayName & " " & X)
    End Function

    ''' <summary>
    ''' Whether a chunk of the type is shown under the parent: always with Show All Chunks,
    ''' otherwise only where Util.IsSimpleChunk allows it.
    ''' </summary>
    Public Shared Function IsChunkVisible(Type As Pure3D.Chunk.Types, ParentChunk As Pure3D.Chunk) As Boolean
        ' IsSimpleChunk is consulted only when Show All Chunks is off.
        Return ShowAllChunks OrElse Util.IsSimpleChunk(Type, ParentChunk)
    End Function

    Public Shared Function IsChunkVisible(Chunk As Pure3D.Chunk) As Boolean
        ' The root is always visible and its parent is never asked about.
        Return Chunk.IsRoot OrElse IsChunkVisible(Chunk.Type, Chunk.ParentChunk)
    End Function

    Public Shared Function AreChunksVisible(Chunks As IList(Of Pure3D.Chunk)) As Boolean
        ' An empty list counts as visible.
        Return Chunks.All(Function(Chunk) IsChunkVisible(Chunk))
    End Function

    ''' <summary>
    ''' Batches many changes: the tree stops redrawing and the open windows that listen for
    ''' updates are told, until the matching EndUpdate.
    ''' </summary>
    Public Sub BeginUpdate()
        UpdateCount += 1
        ' Only the outermost call, taking the count from 0 to 1, stops the tree and tells
        ' listeners; inner calls just count.
        If UpdateCount > 1 Then Return
        TreeView1.BeginUpdate()
        ' The open forms are copied with ToArray so a listener that opens or closes a form does
        ' not break the loop.
        For Each Listener As IUpdateListener In My.Application.OpenForms.OfType(Of IUpdateListener)().ToArray()
            Listener.OnBeginUpdate()
        Next
    End Sub

    Public Sub EndUpdate()
        UpdateCount -= 1
        ' Each BeginUpdate needs exactly one EndUpdate; the tree redraws and listeners hear only
        ' when the count falls back to 0.
        If UpdateCount > 0 Then Return
        TreeView1.EndUpdate()
        For Each Listener As IUpdateListener In My.Application.OpenForms.OfType(Of IUpdateListener)().ToArray()
            Listener.OnEndUpdate()
        Next
    End Sub

#Region "Files"

    Public Function GetSelectedChunk() As Pure3D.Chunk
        ' CreateNode stores the chunk in every node's Tag.
        Return If(TreeView1.SelectedNode Is Nothing, Nothing, DirectCast(TreeView1.SelectedNode.Tag, Pure3D.Chunk))
    End Function

    Public Function GetSelectedFile() As LoadedFile
        Dim Chunk As Pure3D.Chunk = GetSelectedChunk()
        Return If(Chunk Is Nothing, Nothing, DirectCast(Chunk.File.Tag, LoadedFile))
    End Function

    Private Function AddLoadedFile(File As Pure3D.File, Path As String) As LoadedFile
        Dim LoadedFile As New LoadedFile With {.File = File, .Path = Path}
        ' The Tag is set before CreateNode so the root node already shows the file's name rather
        ' than its type.
        File.Tag = LoadedFile
        LoadedFiles.Add(LoadedFile)
        Dim Node As TreeNode = CreateNode(File.RootChunk)
        TreeView1.Nodes.Add(Node)
        ExpandNodes(Node)
        TreeView1.SelectedNode = Node
        ' Open editor windows hear of the file only after its node exists and is selected.
        OnFilesLoaded(LoadedFile)
        Return LoadedFile
    End Function

    Public Function NewFile() As LoadedFile
        ' A new file has no path, so it shows as "Untitled" and SaveSelectedFile sends its first
        ' save through SaveFileAs.
        Return AddLoadedFile(New Pure3D.File(Me), Nothing)
    End Function

    ''' <summary>
    ''' Opens a file and shows its chunks; a file that cannot be read is reported and Nothing is
    ''' returned.
    ''' </summary>
    Public Function OpenFile(Path As String) As LoadedFile
        Dim File As New Pure3D.File(Nothing)
        Try
            File.Load(Path)
        Catch ex As Exception
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, "The file '" & Path & "' could not be opened: " & ex.Message, Nothing, False, False)
            ' A missing file or folder also drops the path from the recent list; any other error
            ' keeps it there.
            If TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is IO.DirectoryNotFoundException Then Util.RemoveFromRecentFiles(Path)
            Return Nothing
        End Try
        ' The window becomes the file's listener, and the path enters the recent list, only once
        ' Load has succeeded.
        File.Listener = Me
        Util.AddToRecentFiles(Path)
        Return AddLoadedFile(File, Path)
    End Function

    ''' <summary>
    ''' Saves to Path, or to the file's own path when Path is Nothing; returns False after
    ''' reporting a failure.
    ''' </summary>
    Public Function SaveFile(LoadedFile As LoadedFile, Optional Path As String = Nothing) As Boolean
        ' SaveSelectedFile never calls this with neither path set; a pathless file goes through
        ' SaveFileAs instead.
        If Path Is Nothing Then Path = LoadedFile.Path
        Try
            LoadedFile.File.Save(Path)
        Catch ex As Exception
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, "The file '" & Path & "' could not be saved: " & ex.Message, Nothing, False, False)
            Return False
        End Try
        ' VB compares Nothing as an empty string, so an untitled file's first save counts as a new
        ' path; the path is then stored, listed as recent and shown on the root node, e.g.
        ' "Untitled" becomes "level.p3d".
        If LoadedFile.Path <> Path Then
            LoadedFile.Path = Path
            Util.AddToRecentFiles(Path)
            DirectCast(LoadedFile.File.RootChunk.Tag, ChunkTag).Node.Text = GetChunkDisplayName(LoadedFile.File.RootChunk)
        End If
        Return True
    End Function

    Public Function SaveFileAs(LoadedFile As LoadedFile) As Boolean
        ' The dialog starts from the current path, or blank for an untitled file.
        Using Dialog As New SaveFileDialog With {.Filter = "Pure3D File (*.p3d)|*.p3d|All Files (*.*)|*.*", .DefaultExt = "p3d", .FileName = If(LoadedFile.Path, "")}
            If ShowFileDialogue(Dialog, Me) <> DialogResult.OK Then Return False
            Return SaveFile(LoadedFile, Dialog.FileName)
        End Using
    End Function

    ''' <summary>
    ''' Saves the selected file, asking for a path if it has none.
    ''' </summary>
    Public Sub SaveSelectedFile()
        Dim LoadedFile As LoadedFile = GetSelectedFile()
        If LoadedFile Is Nothing Then Return
        If LoadedFile.Path Is Nothing Then
            SaveFileAs(LoadedFile)
        Else
            SaveFile(LoadedFile)
        End If
    End Sub

    Public Sub CloseFile(LoadedFile As LoadedFile)
        ' Editor windows are closed and told first, while the file is still listed and its nodes
        ' exist; the listener is detached last so later changes to its chunks no longer reach this
        ' window.
        OnFileUnloaded(LoadedFile)
        LoadedFiles.Remove(LoadedFile)
        TreeView1.Nodes.Remove(DirectCast(LoadedFile.File.RootChunk.Tag, ChunkTag).Node)
        LoadedFile.File.Listener = Nothing
    End Sub

    Private Sub NewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewToolStripMenuItem.Click
        NewFile()
    End Sub

    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click
        Using Dialog As New OpenFileDialog With {.Filter = "Pure3D File (*.p3d)|*.p3d|All Files (*.*)|*.*", .Multiselect = True}
            If ShowFileDialogue(Dialog, Me) <> DialogResult.OK Then Return
            ' Each selected file opens on its own, so one that fails does not stop the others.
            For Each FileName As String In Dialog.FileNames
                OpenFile(FileName)
            Next
        End Using
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        SaveSelectedFile()
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        Dim LoadedFile As LoadedFile = GetSelectedFile()
        If LoadedFile IsNot Nothing Then SaveFileAs(LoadedFile)
    End Sub

    Private Sub CloseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloseToolStripMenuItem.Click
        Dim LoadedFile As LoadedFile = GetSelectedFile()
        If LoadedFile IsNot Nothing Then CloseFile(LoadedFile)
    End Sub

    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles FileToolStripMenuItem.DropDownOpening
        Dim HasFile As Boolean = GetSelectedFile() IsNot Nothing
        SaveToolStripMenuItem.Enabled = HasFile
        SaveAsToolStripMenuItem.Enabled = HasFile
        CloseToolStripMenuItem.Enabled = HasFile
        RecentFilesToolStripMenuItem.DropDownItems.Clear()
        For Each Path As String In Util.GetRecentFiles()
            ' Each item captures its own Path, so it opens the file it shows.
            RecentFilesToolStripMenuItem.DropDownItems.Add(Path, Nothing, Sub() OpenFile(Path))
        Next
        ' An empty recent list leaves the submenu disabled.
        RecentFilesToolStripMenuItem.Enabled = RecentFilesToolStripMenuItem.DropDownItems.Count > 0
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Close()
    End Sub

#End Region

#Region "View, Settings and Tools"

    Private Sub ShowAllChunksToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowAllChunksToolStripMenuItem.Click
        ShowAllChunks = ShowAllChunksToolStripMenuItem.Checked
        My.Application.P3DEditorSettings.Set(Nothing, "Show All Chunks", ShowAllChunks)
        For Each LoadedFile As LoadedFile In LoadedFiles
            ' Each file's tree is rebuilt with the new visibility and put at its old node's index,
            ' so file order stays. CreateNode repoints the Tags of chunks still shown; chunks now
            ' hidden keep pointing at nodes of the removed tree, which is why SelectChunk also
            ' checks for a node outside the tree.
            Dim OldNode As TreeNode = DirectCast(LoadedFile.File.RootChunk.Tag, ChunkTag).Node
            Dim Node As TreeNode = CreateNode(LoadedFile.File.RootChunk)
            TreeView1.Nodes.Insert(OldNode.Index, Node)
            OldNode.Remove()
            ExpandNodes(Node)
        Next
    End Sub

    Private Sub LegacyNamesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LegacyNamesToolStripMenuItem.Click
        ' Stored in the settings, to be read again by Initialise at the next start.
        LegacyNames = LegacyNamesToolStripMenuItem.Checked
        My.Application.P3DEditorSettings.Set(Nothing, "Legacy Names", LegacyNames)
    End Sub

    Private Sub BrowseForGameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BrowseForGameToolStripMenuItem.Click
        My.Application.BrowseForGame(True)
    End Sub

    ''' <summary>
    ''' Fills Items with the tools available for Chunk, grouped by tool type; InContextMenu tells the
    ''' tools whether they are offered in the chunk's context menu rather than in the Tools menu.
    ''' </summary>
    Private Sub AddToolItems(Items As ToolStripItemCollection, InContextMenu As Boolean, Chunk As Pure3D.Chunk)
        ' Cleared first since the same collection is refilled each time the menu opens.
        Items.Clear()
        Dim LastToolType As ToolType? = Nothing
        ' Sorted by ToolType, whose value order is the menu order; OrderBy is stable, so tools of
        ' one type keep their order in Tools. A separator goes in at each change of type, never
        ' before the first item.
        For Each Tool As ITool In Tools.OrderBy(Function(T) T.GetToolType())
            ' A Nothing chunk skips every tool, which leaves only the disabled "(No Tools)" item.
            If Chunk Is Nothing OrElse Not Tool.IsAvailable(InContextMenu, Chunk) Then Continue For
            If LastToolType.HasValue AndAlso LastToolType.Value <> Tool.GetToolType() Then Items.Add(New ToolStripSeparator())
            LastToolType = Tool.GetToolType()
            Dim Item As New ToolStripMenuItem(Tool.GetName(InContextMenu, Chunk)) With {.ShortcutKeyDisplayString = Tool.ShortcutKeyDisplayString()}
            Dim SubItemNames As String() = Tool.GetSubItemNames(InContextMenu, Chunk)
            If SubItemNames Is Nothing Then
                Item.Checked = Tool.IsTicked(-1)
                Item.Enabled = Tool.IsEnabled(-1)
                AddHandler Item.Click, Sub() Tool.OnClick(InContextMenu, Chunk, -1)
            Else
                For I As Integer = 0 To SubItemNames.Length - 1
                    ' Each click handler keeps its own copy of the index, so the second sub-item
                    ' always passes 1.
                    Dim SubItemIndex As Integer = I
                    Dim SubItem As New ToolStripMenuItem(SubItemNames(I)) With {.Checked = Tool.IsTicked(I), .Enabled = Tool.IsEnabled(I)}
                    AddHandler SubItem.Click, Sub() Tool.OnClick(InContextMenu, Chunk, SubItemIndex)
                    Item.DropDownItems.Add(SubItem)
                Next
            End If
            Items.Add(Item)
        Next
        If Items.Count = 0 Then Items.Add(New ToolStripMenuItem("(No Tools)") With {.Enabled = False})
    End Sub

    Private Sub ToolsToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles ToolsToolStripMenuItem.DropDownOpening
        AddToolItems(ToolsToolStripMenuItem.DropDownItems, False, GetSelectedChunk())
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Tools are offered the key in list order, and the first to set Handled stops the rest.
        For Each Tool As ITool In Tools
            Tool.OnKeyDown(e)
            If e.Handled Then Return
        Next
    End Sub

#End Region

#Region "Tree"

    ''' <summary>
    ''' A node for the chunk and its visible children, kept in the chunks' Tags.
    ''' </summary>
    Private Function CreateNode(Chunk As Pure3D.Chunk) As TreeNode
        ' The node and chunk point at each other: the node's Tag holds the chunk and the chunk's
        ' ChunkTag holds the node.
        Dim Node As New TreeNode(GetChunkDisplayName(Chunk)) With {.Tag = Chunk}
        ' A chunk its class could not read is shown in red, one read with warnings in orange.
        If TypeOf Chunk Is ErrorChunk Then
            Node.ForeColor = Color.Red
        ElseIf Chunk.Warnings.Count > 0 Then
            Node.ForeColor = Color.DarkOrange
        End If
        ' An existing ChunkTag is reused so its other fields survive a rebuild; only Node is
        ' replaced.
        If TypeOf Chunk.Tag Is ChunkTag Then
            DirectCast(Chunk.Tag, ChunkTag).Node = Node
        Else
            Chunk.Tag = New ChunkTag With {.Node = Node}
        End If
        ' A hidden child is skipped with all its descendants, none of which get nodes.
        For Each Child As Pure3D.Chunk In Chunk.Children
            If IsChunkVisible(Child) Then Node.Nodes.Add(CreateNode(Child))
        Next
        Return Node
    End Function

    Private Sub ExpandNodes(Node As TreeNode)
        ' Applies to every node of the subtree, so a child can be expanded inside a collapsed
        ' parent and shows so once the parent opens.
        If Util.ShouldChunkStartExpanded(DirectCast(Node.Tag, Pure3D.Chunk)) Then Node.Expand()
        For Each Child As TreeNode In Node.Nodes
            ExpandNodes(Child)
        Next
    End Sub

    Private Shared Function GetNode(Chunk As Pure3D.Chunk) As TreeNode
        ' A chunk never given a node, or whose Tag holds something else, gives Nothing.
        Dim Tag As ChunkTag = TryCast(Chunk.Tag, ChunkTag)
        Return If(Tag Is Nothing, Nothing, Tag.Node)
    End Function

    Public Sub OnChunkAdded(Chunk As Pure3D.Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
        ' Editors hear first, then image chunks from the parent up, and the tree changes last.
        ForwardChunkEvent(Sub(Listener) Listener.OnChunkAdded(Chunk, Index, Reason))
        OnImageChanged(Chunk.ParentChunk)
        Dim ParentNode As TreeNode = GetNode(Chunk.ParentChunk)
        ' No node is made when the parent has none, as for a hidden parent, or when the chunk
        ' itself is hidden.
        If ParentNode Is Nothing OrElse Not IsChunkVisible(Chunk) Then Return
        ' Index counts all children, but node positions count only visible ones: with sibling A
        ' shown and B hidden before it, a chunk at Index 2 gets node position 1.
        Dim NodeIndex As Integer = Chunk.ParentChunk.Children.Take(Index).Count(Function(Sibling) IsChunkVisible(Sibling))
        Dim Node As TreeNode = CreateNode(Chunk)
        ParentNode.Nodes.Insert(NodeIndex, Node)
        ExpandNodes(Node)
    End Sub

    Public Sub OnChunkChanged(Chunk As Pure3D.Chunk, Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        ForwardChunkEvent(Sub(Listener) Listener.OnChunkChanged(Chunk, Reason))
        ' The walk starts at the chunk itself, since its own picture may have changed.
        OnImageChanged(Chunk)
        Dim Node As TreeNode = GetNode(Chunk)
        If Node IsNot Nothing Then Node.Text = GetChunkDisplayName(Chunk)
    End Sub

    Public Sub OnChunkCreated(Chunk As Pure3D.Chunk) Implements IChunkListener.OnChunkCreated
        ' The tree is untouched here; only OnChunkAdded puts a node in it.
        ForwardChunkEvent(Sub(Listener) Listener.OnChunkCreated(Chunk))
    End Sub

    Public Sub OnChunkRemoved(Chunk As Pure3D.Chunk, ParentChunk As Pure3D.Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        ForwardChunkEvent(Sub(Listener) Listener.OnChunkRemoved(Chunk, ParentChunk, Index, Reason))
        ' Only a Delete closes find-reference windows on the chunk; other removals keep them open.
        If Reason = ChangeReasons.Delete Then Util.CloseFindReferencesWindows(Chunk)
        OnImageChanged(ParentChunk)
        Dim Node As TreeNode = GetNode(Chunk)
        If Node Is Nothing Then Return
        ' Windows selects another node when the selected one goes, Mono none; its parent is taken.
        If Node.IsSelected Then TreeView1.SelectedNode = Node.Parent
        ' Removing the node removes its whole subtree of child nodes.
        Node.Remove()
    End Sub

    Public Sub OnChunkRenamed(Chunk As Pure3D.Chunk, OldName As String, Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
        ForwardChunkEvent(Sub(Listener) Listener.OnChunkRenamed(Chunk, OldName, Reason))
        Dim Node As TreeNode = GetNode(Chunk)
        ' The display name includes the chunk's name, so the node text follows the rename.
        If Node IsNot Nothing Then Node.Text = GetChunkDisplayName(Chunk)
    End Sub

#End Region

End Class
