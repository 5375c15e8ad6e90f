' The Edit menu and the tree's context menu: the clipboard, duplicate, delete, rename and find
' references, each offered only where Util allows it.
Partial Friend Class MainWindow
    ''' <summary>
    ''' Set only by BeginRename and cleared in TreeView1_AfterLabelEdit; while it is False,
    ''' TreeView1_BeforeLabelEdit cancels every label edit, so a node's text can only be edited
    ''' through the Rename command.
    ''' </summary>
    Private Renaming As Boolean = False

    ''' <summary>
    ''' The Action is kept in Tag as well as wired to Click, so TreeView1_KeyDown can run the same
    ''' command; the shortcut text is only shown, and those keys are handled there.
    ''' </summary>
    Private Shared Function EditItem(Text As String, Image As Image, Shortcut As String, Enabled As Boolean, Action As Action) As ToolStripMenuItem
        Dim Item As New ToolStripMenuItem(Text, Image) With {.ShortcutKeyDisplayString = Shortcut, .Enabled = Enabled, .Tag = Action}
        AddHandler Item.Click, Sub() Action()
        Return Item
    End Function

    ''' <summary>
    ''' True when the clipboard's chunks may all go under Parent.
    ''' </summary>
    Private Shared Function CanPaste(Identifiers As Pure3D.Chunk.Types(), Parent As Pure3D.Chunk) As Boolean
        ' Every clipboard type must be visible under Parent; a Nothing parent or a Nothing array
        ' refuses, while an empty array passes because All is True on no elements.
        Return Parent IsNot Nothing AndAlso Identifiers IsNot Nothing AndAlso Identifiers.All(Function(Identifier) IsChunkVisible(Identifier, Parent))
    End Function

    Private Function CreateEditItems(Chunk As Pure3D.Chunk) As ToolStripItem()
        Dim Identifiers As Pure3D.Chunk.Types() = Nothing
        ' Identifiers starts as Nothing, and if ClipboardHasChunks leaves it so, CanPaste turns
        ' both paste items off.
        Util.ClipboardHasChunks(Identifiers)
        Dim HasChunk As Boolean = Chunk IsNot Nothing
        ' Built afresh on each use, so the enabled states match the clipboard and chunk at that
        ' moment. Chunk may be Nothing: HasChunk guards the items that would use it, CanPaste
        ' refuses a Nothing parent, and Rename's AndAlso stops before Chunk.IsRoot. Paste Before
        ' asks about the parent, where the paste lands.
        Return {EditItem("&Edit Chunk...", Nothing, "Ctrl+E", HasChunk, Sub() EditNode(GetNode(Chunk))),
                New ToolStripSeparator(),
                EditItem("Cu&t", My.Resources.CutHS, "Ctrl+X", Util.CanCopyChunk(Chunk) AndAlso Util.CanDeleteChunk(Chunk), Sub() Util.CutChunk(Chunk, True)),
                EditItem("&Copy", My.Resources.CopyHS, "Ctrl+C", Util.CanCopyChunk(Chunk), Sub() Util.CopyChunk(Chunk, True)),
                EditItem("Copy C&hildren", Nothing, Nothing, Util.CanCopyChildChunks(Chunk), Sub() Util.CopyChunks(Chunk.Children, True)),
                EditItem("Paste &Before", My.Resources.PasteHS, "Ctrl+Shift+V", HasChunk AndAlso CanPaste(Identifiers, Chunk.ParentChunk), Sub() Util.PasteBeforeChunk(Chunk)),
                EditItem("&Paste Inside", My.Resources.PasteHS, "Ctrl+V", CanPaste(Identifiers, Chunk), Sub() Util.PasteInsideChunk(Chunk)),
                EditItem("D&uplicate", Nothing, "Ctrl+D", Util.CanCopyChunk(Chunk), Sub() Util.DuplicateChunk(Chunk)),
                EditItem("&Delete", My.Resources.DeleteHS, "Delete", Util.CanDeleteChunk(Chunk), Sub() Util.DeleteChunk(Chunk)),
                EditItem("&Rename", My.Resources.RenameFolderHS, "F2", TypeOf Chunk Is NamedChunk AndAlso Not Chunk.IsRoot, Sub() BeginRename(Chunk)),
                New ToolStripSeparator(),
                EditItem("&New Chunk...", My.Resources.NewDocumentHS, Nothing, HasChunk, Sub() NewChunk(Chunk)),
                EditItem("&Find References...", Nothing, Nothing, References.AreReferencesSupported(Chunk), Sub() FindReferences(Chunk))}
    End Function

    Private Sub EditToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles EditToolStripMenuItem.DropDownOpening
        EditToolStripMenuItem.DropDownItems.Clear()
        EditToolStripMenuItem.DropDownItems.AddRange(CreateEditItems(GetSelectedChunk()))
    End Sub

    ''' <summary>
    ''' The chunk's edit commands, then the tools offered on the chunk itself.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' A right-click does not select a tree node by itself, so the node under the cursor is
        ' selected first; over empty space the current selection stays.
        Dim Node As TreeNode = TreeView1.GetNodeAt(TreeView1.PointToClient(Cursor.Position))
        If Node IsNot Nothing Then TreeView1.SelectedNode = Node
        Dim Chunk As Pure3D.Chunk = GetSelectedChunk()
        If Chunk Is Nothing Then
            e.Cancel = True
            Return
        End If
        Dim ToolItems As New ToolStripMenuItem("&Tools")
        AddToolItems(ToolItems.DropDownItems, True, Chunk)
        ContextMenuStrip1.Items.Clear()
        ContextMenuStrip1.Items.AddRange(CreateEditItems(Chunk))
        ContextMenuStrip1.Items.Add(New ToolStripSeparator())
        ' The tool items are built in a throwaway drop-down and moved across; adding an item to
        ' another collection takes it out of its old one, so the list is copied with ToArray
        ' before AddRange.
        ContextMenuStrip1.Items.AddRange(ToolItems.DropDownItems.Cast(Of ToolStripItem)().ToArray())
    End Sub

    ''' <summary>
    ''' The edit commands' keys, as their menu items show them.
    ''' </summary>
    Private Sub TreeView1_KeyDown(sender As Object, e As KeyEventArgs) Handles TreeView1.KeyDown
        If Not (e.Control OrElse e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.F2) Then Return
        ' Built in the same form as the menu text: Ctrl, Shift and V give "Ctrl+Shift+V" (Paste
        ' Before), Delete alone gives "Delete"; Shift+Delete gives "Shift+Delete", which no item
        ' shows, so it is ignored.
        Dim Shortcut As String = If(e.Control, "Ctrl+", "") & If(e.Shift, "Shift+", "") & e.KeyCode.ToString()
        Dim Item As ToolStripItem = CreateEditItems(GetSelectedChunk()).FirstOrDefault(Function(Candidate) TypeOf Candidate Is ToolStripMenuItem AndAlso DirectCast(Candidate, ToolStripMenuItem).ShortcutKeyDisplayString = Shortcut)
        If Item Is Nothing Then Return
        ' A matching key is marked handled even when its item is disabled, in which case nothing
        ' runs.
        e.Handled = True
        If Item.Enabled Then DirectCast(Item.Tag, Action)()
    End Sub

    ''' <summary>
    ''' Lets the user type the chunk's new name in its tree node.
    ''' </summary>
    Private Sub BeginRename(Chunk As Pure3D.Chunk)
        ' Callers pass a NamedChunk that has a node; the Rename item is enabled only for non-root
        ' named chunks.
        Dim Node As TreeNode = GetNode(Chunk)
        ' Renaming must be True before BeginEdit, since TreeView1_BeforeLabelEdit decides from it
        ' whether the edit may start.
        Renaming = True
        ' The node normally shows the type before the name, so the bare name is put in first and
        ' the edit box holds only what can change.
        Node.Text = DirectCast(Chunk, NamedChunk).Name
        Node.BeginEdit()
    End Sub

    Private Sub TreeView1_BeforeLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles TreeView1.BeforeLabelEdit
        e.CancelEdit = Not Renaming
    End Sub

    Private Sub TreeView1_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        Renaming = False
        e.CancelEdit = True
        RenameChunk(DirectCast(e.Node.Tag, NamedChunk), e.Label)
    End Sub

    ''' <summary>
    ''' Renames through SetName, so every listener hears of it; Nothing keeps the old name.
    ''' </summary>
    Public Sub RenameChunk(Chunk As NamedChunk, NewName As String)
        ' e.Label is Nothing when the edit is cancelled; then, or when the name is unchanged, the
        ' node gets back its full display name in place of the bare name BeginRename put there.
        If NewName IsNot Nothing AndAlso NewName <> Chunk.Name Then
            Chunk.SetName(NewName, ChangeReasons.Edit)
        Else
            GetNode(Chunk).Text = GetChunkDisplayName(Chunk)
        End If
    End Sub

    Public Sub FindReferences(Chunk As Pure3D.Chunk)
        ' At most one window per chunk is opened here; an existing one is reused and brought
        ' forward.
        Dim Window As FindReferencesWindow = Util.GetFindReferencesWindow(Chunk)
        If Window Is Nothing Then
            Window = New FindReferencesWindow(Chunk)
            Window.Show(Me)
        End If
        Window.Activate()
    End Sub

    ''' <summary>
    ''' Selects the chunk's node, or its nearest shown parent's.
    ''' </summary>
    Public Sub SelectChunk(Chunk As Pure3D.Chunk)
        ' Hidden chunks have no node, and a chunk whose node was dropped in a rebuild still points
        ' at a node outside the tree; both climb to the nearest ancestor shown, relying on some
        ' ancestor, such as the file's root, having one.
        While GetNode(Chunk) Is Nothing OrElse GetNode(Chunk).TreeView Is Nothing
            Chunk = Chunk.ParentChunk
        End While
        TreeView1.SelectedNode = GetNode(Chunk)
        Activate()
    End Sub

    ''' <summary>
    ''' What New Chunk offers: the entries with their own way of making a chunk, then a plain entry
    ''' for every other type.
    ''' </summary>
    Public ReadOnly CreatableChunks As List(Of CreatableChunk) = MakeCreatableChunks()

    Private Shared Function MakeCreatableChunks() As List(Of CreatableChunk)
        Dim Chunks As New List(Of CreatableChunk) From {New CreatableTextureChunk(), New CreatableSpriteChunk(), New CreatableRandomTextureChunk(), New CreatableLocator2Type0Chunk(), New CreatableLocator2Type2Chunk(), New CreatableLocator2Type3Chunk(), New CreatableCompositeDrawablePropChunk(), New CreatableHistoryChunk(), New CreatableTriggerChunk()}
        For Each Type As Pure3D.Chunk.Types In [Enum].GetValues(GetType(Pure3D.Chunk.Types))
            ' Root is never offered, and a type that already has an entry of its own gets no
            ' second, plain one.
            If Type <> Pure3D.Chunk.Types.Root AndAlso Not Chunks.Any(Function(Creatable) Creatable.Type = Type) Then Chunks.Add(New CreatableChunk(Type))
        Next
        Return Chunks
    End Function

    ''' <summary>
    ''' Adds the chunks that the entry chosen in NewChunkWindow makes inside Parent.
    ''' </summary>
    Public Sub NewChunk(Parent As Pure3D.Chunk)
        Using Window As New NewChunkWindow
            Dim Entry As CreatableChunk = Window.ChooseChunk(Me, CreatableChunks, Parent)
            Dim NewChunks As Pure3D.Chunk() = If(Entry Is Nothing, Nothing, Entry.Create(Parent))
            If NewChunks Is Nothing Then Return
            For Each NewChunk As Pure3D.Chunk In NewChunks
                ' Each new chunk goes at the end of Parent in the array's order, and the first one
                ' is then selected.
                NewChunk.Add(Parent, -1, ChangeReasons.Create)
            Next
            SelectChunk(NewChunks(0))
        End Using
    End Sub
End Class
