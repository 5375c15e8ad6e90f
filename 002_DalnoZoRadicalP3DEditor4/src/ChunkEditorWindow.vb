' Hosts a window that edits one chunk through whichever registered editors can load it, and
' defines the entries used to create new chunks of given types. ChunkEditorWindow gets its full
' editor set once through Initialise. SetEditingChunk then saves the shown editor, unloads every
' loaded editor, and reloads the ones that accept the chunk into AvailableEditors and ComboBox1 in
' matching order, so the selected entry can be shown in Panel1. Chunk, image, update and file
' notifications are passed on to each editor that implements the matching interface, and an
' editor's exception goes to Application.OnThreadException so the rest still run. The
' CreatableChunk classes each name a chunk type and build a chunk array for a parent, some after
' asking the user for a file.
Imports DalnoZo.Radical.Pure3D

''' <summary>
''' Form whose AvailableEditors and ComboBox1.Items stay index-aligned: entry i in the combo box
''' names AvailableEditors(i). Every add and remove here touches both lists at the same position,
''' and UpdateCurrentEditor relies on that when it turns SelectedIndex back into an editor.
''' </summary>
Friend Class ChunkEditorWindow
    Implements IChunkListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IFileListener, MainWindow.IChunkEditorHost

    ''' <summary>
    ''' While locked, ComboBox1_SelectedIndexChanged returns at once, so selection changes made by
    ''' code neither save nor switch editors halfway through an update.
    ''' </summary>
    Private UpdateLock As UpdateLock = New UpdateLock(0)
    ''' <summary>
    ''' The editor whose control is currently inside Panel1, or Nothing when none is shown.
    ''' </summary>
    Private CurrentEditor As MainWindow.IChunkEditor = Nothing
    ''' <summary>
    ''' The editors from ChunkEditors that loaded the current chunk, in ChunkEditors order.
    ''' </summary>
    Private AvailableEditors As List(Of MainWindow.IChunkEditor) = New List(Of MainWindow.IChunkEditor)
    ''' <summary>
    ''' Every editor created for this window, filled once by AddChunkEditors; notifications are
    ''' filtered from this list, not from AvailableEditors.
    ''' </summary>
    Private ChunkEditors As List(Of MainWindow.IChunkEditor) = New List(Of MainWindow.IChunkEditor)


    ''' <summary>
    ''' The chunk being edited, set by SetEditingChunk and used for the title, for reloads on
    ''' refresh and for the deletion check.
    ''' </summary>
    Public Chunk As Chunk = Nothing

    ''' <summary>
    ''' MainWindow.AddChunkEditors fills ChunkEditors with this window as host; the two typed locals
    ''' are not used after the call.
    ''' </summary>
    Public Sub AddChunkEditors()
        Dim TempModelChunkViewer As ModelChunkViewer = Nothing
        Dim TempValueChunkEditor As ValueChunkEditor = Nothing
        MainWindow.AddChunkEditors(ChunkEditors, TempModelChunkViewer, TempValueChunkEditor, Me)
    End Sub

    ''' <summary>
    ''' Turns ComboBox1.SelectedIndex into an editor and swaps it into Panel1 only when the
    ''' reference differs, so re-selecting the same editor does nothing. The old editor is told
    ''' OnBecomeNotCurrent and removed before the new one is told OnBecomeCurrent and added. No save
    ''' happens here, so callers save first. When AvailableEditors is not empty, SelectedIndex must
    ''' be a valid index; -1 would make the list indexer throw.
    ''' </summary>
    Public Sub UpdateCurrentEditor()
        Dim NewEditor As MainWindow.IChunkEditor = If(AvailableEditors.Count > 0, AvailableEditors(ComboBox1.SelectedIndex), Nothing)
        If CurrentEditor IsNot NewEditor Then
            If CurrentEditor IsNot Nothing Then
                CurrentEditor.OnBecomeNotCurrent()
                Panel1.Controls.Remove(CurrentEditor)
            End If
            CurrentEditor = NewEditor
            If NewEditor IsNot Nothing Then
                NewEditor.OnBecomeCurrent()
                ' The panel draws a single border only for editors that ask for one through
                ' NeedsBorder.
                Panel1.BorderStyle = If(NewEditor.NeedsBorder, BorderStyle.FixedSingle, BorderStyle.None)
                Panel1.Controls.Add(NewEditor)
                CType(NewEditor, Control).Dock = DockStyle.Fill
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects index 0, which is the first editor in ChunkEditors order that loaded the chunk.
    ''' </summary>
    Private Sub SelectBestEditor(ByVal Chunk As Chunk)

        ComboBox1.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Must run before SetEditingChunk. Otherwise ChunkEditors is empty, no editor can load the
    ''' chunk and the window closes.
    ''' </summary>
    Public Sub Initialise() Implements MainWindow.IChunkEditorHost.Initialise
        AddChunkEditors()
    End Sub

    ''' <summary>
    ''' Loads a chunk into every editor that accepts it, then selects and shows one editor and sets
    ''' the title. Callers can rely on the window closing when no editor accepts the chunk.
    ''' </summary>
    Public Sub SetEditingChunk(ByVal Chunk As Chunk)
        Me.Chunk = Chunk

        ' The shown editor saves its pending edits before any editor is unloaded, so switching
        ' chunks does not drop them.
        If CurrentEditor IsNot Nothing Then
            CurrentEditor.Save()
        End If

        ' The loop runs over a copy, so AvailableEditors can change during an UnloadChunk call
        ' without breaking the enumeration.
        For Each Editor As MainWindow.IChunkEditor In AvailableEditors.ToArray()
            Editor.UnloadChunk()
        Next

        AvailableEditors.Clear()
        ComboBox1.Items.Clear()

        ' An editor is kept only if IsAvailable and then LoadChunk both return True. It is added
        ' to both lists at the same position. An exception from either call is reported, and that
        ' editor is skipped.
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            Try
                If Editor.IsAvailable(Chunk) Then
                    If Editor.LoadChunk(Chunk) Then
                        AvailableEditors.Add(Editor)
                        ComboBox1.Items.Add(Editor.ToString())
                    End If
                End If
            Catch ex As Exception
                Application.OnThreadException(ex)
            End Try
        Next

        If AvailableEditors.Count <= 0 Then
            Close()
        End If

        ' Setting SelectedIndex under the lock keeps the change handler from saving and switching.
        ' The switch is made once, by the explicit UpdateCurrentEditor call below.
        If AvailableEditors.Count > 0 Then
            UpdateLock.Lock()
            Try
                SelectBestEditor(Chunk)
            Finally
                UpdateLock.Unlock()
            End Try
        End If

        ' CurrentEditor may still be an editor from the previous chunk. The reference comparison
        ' inside UpdateCurrentEditor decides whether Panel1 changes.
        UpdateCurrentEditor()

        UpdateTitle()
    End Sub

    ''' <summary>
    ''' A user selection saves the outgoing editor's edits before the new editor is shown.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        If UpdateLock.IsLocked() Then
            Return
        End If
        If CurrentEditor IsNot Nothing Then
            CurrentEditor.Save()
        End If
        UpdateCurrentEditor()

    End Sub


    ''' <summary>
    ''' Editors that listen for file events always receive notifications, even when they did not
    ''' load the chunk; any other editor receives them only while it is in AvailableEditors.
    ''' </summary>
    Private Function ShouldTriggerChunkEvent(ByVal Editor As MainWindow.IChunkEditor) As Boolean
        Return GetType(MainWindow.IFileListener).isassignablefrom(Editor.GetType()) OrElse AvailableEditors.Contains(Editor)
    End Function


    ''' <summary>
    ''' Each notification handler follows the same pattern: it passes the call to every editor that
    ''' implements the listener interface and passes ShouldTriggerChunkEvent. Each call is wrapped
    ''' on its own so one editor's exception is reported without skipping the rest.
    ''' </summary>
    Public Sub OnChunkAdded(ByVal Chunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(IChunkListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, IChunkListener).OnChunkAdded(Chunk, Index, Reason)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub OnChunkChanged(ByVal Chunk As Chunk, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(IChunkListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, IChunkListener).OnChunkChanged(Chunk, Reason)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub OnChunkCreated(ByVal Chunk As Chunk) Implements IChunkListener.OnChunkCreated
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(IChunkListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, IChunkListener).OnChunkCreated(Chunk)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub OnChunkRemoved(ByVal Chunk As Chunk, ByVal ParentChunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(IChunkListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, IChunkListener).OnChunkRemoved(Chunk, ParentChunk, Index, Reason)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next

        'close the editor if the chunk or some child chunk of it has been deleted
        If Reason = ChangeReasons.Delete Then
            If Chunk Is Me.Chunk OrElse Pure3D.IsChunkInside(Me.Chunk, Chunk) Then
                Close()
            End If
        End If
    End Sub
    Public Sub OnChunkRenamed(ByVal Chunk As Chunk, ByVal OldName As String, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(IChunkListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, IChunkListener).OnChunkRenamed(Chunk, OldName, Reason)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
        ' Only an Edit rename of the edited chunk itself changes the title; renames of other
        ' chunks leave it as it is.
        If Reason = Pure3D.ChangeReasons.Edit AndAlso Chunk Is Me.Chunk Then
            UpdateTitle()
        End If
    End Sub

    Public Sub UpdateTitle()


        ' The title is "Edit ", then the display name MainWindow gives for the chunk with -1 as
        ' its second argument, then " (Experimental)".
        Text = "Edit " + MainWindow.GetChunkDisplayName(Chunk, -1) + " (Experimental)"
    End Sub


    Public Sub OnImageChanged(ByVal Chunk As IImageChunk) Implements MainWindow.IImageListener.OnImageChanged
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(MainWindow.IImageListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, MainWindow.IImageListener).OnImageChanged(Chunk)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub OnBeginUpdate() Implements MainWindow.IUpdateListener.OnBeginUpdate
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(MainWindow.IUpdateListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, MainWindow.IUpdateListener).OnBeginUpdate()
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(MainWindow.IUpdateListener).isassignablefrom(Editor.GetType) AndAlso ShouldTriggerChunkEvent(Editor) Then
                Try
                    CType(Editor, MainWindow.IUpdateListener).OnEndUpdate()
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' File notifications skip the ShouldTriggerChunkEvent filter and reach every file-listening
    ''' editor, whether or not it loaded the chunk.
    ''' </summary>
    Public Sub LoadedFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.LoadedFiles
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(MainWindow.IFileListener).isassignablefrom(Editor.GetType) Then
                Try
                    CType(Editor, MainWindow.IFileListener).LoadedFiles(Files)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub
    Public Sub UnloadFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.UnloadFiles
        For Each Editor As MainWindow.IChunkEditor In ChunkEditors
            If GetType(MainWindow.IFileListener).isassignablefrom(Editor.GetType) Then
                Try
                    CType(Editor, MainWindow.IFileListener).UnloadFiles(Files)
                Catch ex As Exception
                    Application.OnThreadException(ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called by an editor that can no longer edit the chunk. It is unloaded and removed from both
    ''' lists at the same index, so it must be in AvailableEditors; an index of -1 would make
    ''' RemoveAt throw. If the removal cleared the selection, the first remaining editor is selected
    ''' outside the lock. The change handler then runs and shows that editor, and the window closes
    ''' when none is left.
    ''' </summary>
    Public Sub OnEditorBecomeUnavailable(ByVal Editor As MainWindow.IChunkEditor) Implements MainWindow.IChunkEditorHost.OnEditorBecomeUnavailable
        Editor.UnloadChunk()
        Dim Index As Integer = AvailableEditors.IndexOf(Editor)
        ' Mono raises SelectedIndexChanged here when the selected item goes; the lock skips it.
        UpdateLock.Lock()
        Try
            ComboBox1.Items.RemoveAt(Index)
        Finally
            UpdateLock.Unlock()
        End Try
        AvailableEditors.RemoveAt(Index)
        If AvailableEditors.Count > 0 Then
            If ComboBox1.SelectedIndex = -1 Then
                ComboBox1.SelectedIndex = 0
            End If
        Else
            Close()
        End If
    End Sub

    Private Sub ChunkEditorWindow_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Ctrl+S first saves the editor's pending edits into the chunk, so the file that
        ' MainWindow then saves includes them. Marking the key as handled stops further processing
        ' of it.
        If e.KeyCode = Keys.S AndAlso e.Control Then
            If CurrentEditor IsNot Nothing Then CurrentEditor.Save()
            MainWindow.SaveSelectedFile()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Edits that the current editor holds back until Save reach the chunk when the window closes.
    ''' </summary>
    Private Sub ChunkEditorWindow_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If CurrentEditor IsNot Nothing Then CurrentEditor.Save()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim OldIndex As Integer = ComboBox1.SelectedIndex
        Dim I As Integer = 0
        Do While I < AvailableEditors.Count
            Dim Editor As MainWindow.IChunkEditor = AvailableEditors(I)
            If GetType(MainWindow.IRefreshListener).isassignablefrom(Editor.GetType) Then
                CType(Editor, MainWindow.IRefreshListener).Refresh()
            Else
                Editor.UnloadChunk()
                If Not Editor.LoadChunk(Chunk) Then
                    AvailableEditors.RemoveAt(I)
                    ComboBox1.Items.RemoveAt(I)
                    Continue Do
                End If
            End If
            I += 1
        Loop

        ' If the list changed, the old selection index is reused when it is still in range.
        ' Otherwise the first editor is chosen, and the window closes when none is left. For
        ' example, with OldIndex = 2 and two editors left, index 0 is chosen.
        If ComboBox1.SelectedIndex = -1 Then
            If OldIndex < ComboBox1.Items.Count Then
                ComboBox1.SelectedIndex = OldIndex
            ElseIf ComboBox1.Items.Count > 0 Then
                ComboBox1.SelectedIndex = 0
            Else
                Close()
            End If
        End If

    End Sub

End Class


''' <summary>
''' Base entry for a creatable chunk type. It names the type through MainWindow, has no image, and
''' is offered only under a non-Nothing parent where MainWindow.IsChunkVisible accepts the type.
''' Create returns an array of new chunks, and subclasses return Nothing when no chunk was made.
''' </summary>
Friend Class CreatableChunk
    Public Type As Chunk.Types

    Public Overridable Function GetName() As String
        Return MainWindow.GetChunkTypeName(Type)
    End Function

    Public Overridable Function GetImage() As Image
        Return Nothing
    End Function

    Public Overridable Function IsAvailable(ByVal ParentChunk As Chunk) As Boolean
        If ParentChunk Is Nothing Then
            Return False
        End If
        Return MainWindow.IsChunkVisible(Type, ParentChunk)
    End Function

    Public Sub New(ByVal Type As Chunk.Types)
        Me.Type = Type
    End Sub

    Public Overridable Function Create(ByVal ParentChunk As Chunk) As Chunk()
        ' The base creation passes Nothing as the first argument and ignores ParentChunk;
        ' subclasses below build from ParentChunk.File instead.
        Return New Chunk() {Pure3D.CreateChunk(Nothing, Type)}
    End Function
End Class

''' <summary>
''' Texture entry with an insert-picture icon; it asks the user for an image file and builds a
''' texture chunk named after the file.
''' </summary>
Friend Class CreatableTextureChunk
    Inherits CreatableChunk

    Public Overrides Function GetImage() As System.Drawing.Image
        Return My.Resources.InsertPictureHS
    End Function

    Public Sub New()
        MyBase.New(Chunk.Types.Texture)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Using OFD As New OpenFileDialog
            OFD.DefaultExt = "png"
            OFD.RestoreDirectory = True
            OFD.Filter = "Portable Network Graphics (*.png)|*.png|All Files (*.*)|*.*"
            ' The dialog reopens until a usable image is chosen or the user cancels. An image that
            ' fails CheckDimensions, or one that throws while loading, leads back to the dialog;
            ' the exception also shows its message first.
            Do While DalnoZo.Util.ShowFileDialogue(OFD, Nothing) = DialogResult.OK
                Try
                    Using Bitmap As New Bitmap(OFD.FileName)
                        ' Continue Do leaves the Using block, so the rejected bitmap is disposed
                        ' before the dialog shows again.
                        If Not Util.CheckDimensions(Bitmap, True) Then Continue Do
                        Return New Chunk() {New TextureChunk(ParentChunk.File, Bitmap, IO.Path.GetFileName(OFD.FileName))}
                    End Using
                Catch ex As Exception
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                End Try
            Loop
        End Using
        Return Nothing
    End Function
End Class

''' <summary>
''' Random-texture entry with no image; its chunk gets an empty name.
''' </summary>
Friend Class CreatableRandomTextureChunk
    Inherits CreatableChunk

    Public Overrides Function GetImage() As System.Drawing.Image
        Return Nothing
    End Function

    Public Sub New()
        MyBase.New(Chunk.Types.RandomTexture)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Return New Chunk() {New RandomTextureChunk(ParentChunk.File, "")}
    End Function
End Class

''' <summary>
''' Same flow as the texture entry, but it builds a sprite chunk and passes False rather than True
''' to CheckDimensions.
''' </summary>
Friend Class CreatableSpriteChunk
    Inherits CreatableChunk

    Public Sub New()
        MyBase.New(Chunk.Types.Sprite)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Using OFD As New OpenFileDialog
            OFD.DefaultExt = "png"
            OFD.RestoreDirectory = True
            OFD.Filter = "Portable Network Graphics (*.png)|*.png|All Files (*.*)|*.*"
            Do While DalnoZo.Util.ShowFileDialogue(OFD, Nothing) = DialogResult.OK
                Try
                    Using Bitmap As New Bitmap(OFD.FileName)
                        If Not Util.CheckDimensions(Bitmap, False) Then Continue Do
                        Return New Chunk() {New SpriteChunk(ParentChunk.File, Bitmap, IO.Path.GetFileName(OFD.FileName))}
                    End Using
                Catch ex As Exception
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                End Try
            Loop
        End Using
        Return Nothing
    End Function
End Class

Friend Class CreatableMeshChunk
    Inherits CreatableChunk

    Public Sub New()
        MyBase.New(Chunk.Types.Mesh)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()

        Using OFD As New OpenFileDialog
            OFD.DefaultExt = "obj"
            OFD.RestoreDirectory = True
            OFD.Filter = "OBJ Files (*.obj)|*.obj|All Files (*.*)|*.*"
            If DalnoZo.Util.ShowFileDialogue(OFD, Nothing) = DialogResult.OK Then
                TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "TODO!: This", Nothing, False, False)
                Return Nothing
            End If
        End Using
        Return Nothing
    End Function
End Class

''' <summary>
''' Base for locator entries: a subclass supplies the locator type number and its initial data. The
''' name gets " Type " and that number appended, for example " Type 3" for the type-3 entry. Create
''' makes one locator with an empty name at the origin.
''' </summary>
Friend MustInherit Class CreatableLocator2Chunk
    Inherits CreatableChunk
    Public MustOverride Function GetLocatorType() As UInteger
    Public MustOverride Function CreateData() As Locator2Chunk.Locator2Data
    Public Sub New()
        MyBase.New(Chunk.Types.Locator2)
    End Sub
    Public Overrides Function GetName() As String
        Return MyBase.GetName + " Type " + CStr(GetLocatorType())
    End Function
    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Return New Chunk() {New Locator2Chunk(ParentChunk.File, "", GetLocatorType, CreateData, New SlimDX.Vector3(0, 0, 0))}
    End Function
End Class

''' <summary>
''' Type-3 locator entry whose data starts from 0 and two Nothing values.
''' </summary>
Friend Class CreatableLocator2Type3Chunk
    Inherits CreatableLocator2Chunk
    Public Overrides Function CreateData() As Locator2Chunk.Locator2Data
        Return New Locator2Chunk.Locator2Type3Data(0.0!, Nothing, Nothing)
    End Function
    Public Overrides Function GetLocatorType() As UInteger
        Return 3
    End Function
End Class

''' <summary>
''' Type-0 locator entry whose data starts from 0 and Nothing.
''' </summary>
Friend Class CreatableLocator2Type0Chunk
    Inherits CreatableLocator2Chunk
    Public Overrides Function CreateData() As Locator2Chunk.Locator2Data
        Return New Locator2Chunk.Locator2Type0Data(0, Nothing)
    End Function
    Public Overrides Function GetLocatorType() As UInteger
        Return 0
    End Function
End Class

''' <summary>
''' Type-2 locator entry whose data comes from the parameterless constructor.
''' </summary>
Friend Class CreatableLocator2Type2Chunk
    Inherits CreatableLocator2Chunk
    Public Overrides Function CreateData() As Locator2Chunk.Locator2Data
        Return New Locator2Chunk.Locator2Type2Data
    End Function
    Public Overrides Function GetLocatorType() As UInteger
        Return 2
    End Function
End Class

Friend Class CreatableCompositeDrawablePropChunk
    Inherits CreatableChunk
    Public Sub New()
        MyBase.New(Chunk.Types.CompositeDrawableProp)
    End Sub
    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        ' A new sort-order chunk with value 0.5 is added under the new prop (Add attaches the
        ' chunk it is called on), and only the prop is returned to the caller.
        Dim NewChunk As New CompositeDrawablePropChunk(ParentChunk.File, 0, 0, "")
        Dim SortingChunk As New CompositeDrawableSortOrderChunk(ParentChunk.File, 0.5F)
        SortingChunk.Add(NewChunk, -1, ChangeReasons.Create)
        Return New Chunk() {NewChunk}
    End Function
End Class

''' <summary>
''' History entry; the new chunk is built only from the parent's file.
''' </summary>
Friend Class CreatableHistoryChunk
    Inherits CreatableChunk

    Public Sub New()
        MyBase.New(Chunk.Types.History)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Return New Chunk() {New HistoryChunk(ParentChunk.File)}
    End Function
End Class

''' <summary>
''' Trigger entry; the new trigger has an empty name, 0, a zero vector and an identity matrix.
''' </summary>
Friend Class CreatableTriggerChunk
    Inherits CreatableChunk

    Public Sub New()
        MyBase.New(Chunk.Types.Trigger)
    End Sub

    Public Overrides Function Create(ByVal ParentChunk As Chunk) As Chunk()
        Return New Chunk() {New TriggerChunk(ParentChunk.File, "", 0, SlimDX.Vector3.Zero, SlimDX.Matrix.Identity)}
    End Function
End Class
