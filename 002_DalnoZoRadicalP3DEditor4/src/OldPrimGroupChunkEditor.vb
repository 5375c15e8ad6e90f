' Shows a primitive group chunk in a 3D model viewer and lets the user edit its shader name
' through a resource picker. LoadChunk hands the chunk to the viewer and the picker, then
' UpdateData copies the shader name into the picker. Chunk, file and update notifications are all
' passed on to the picker, and changes to the loaded chunk or its direct children also refresh the
' picker text. UpdateLock stops loops: while it is held, picker edits are not written back and
' chunk notifications do not trigger a refresh.
Imports DalnoZo.Radical.Pure3D

Friend Class OldPrimGroupChunkEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener
    Implements MainWindow.IFileListener
    Implements MainWindow.IUpdateListener

#Region "Fields"
    Public LoadedChunk As OldPrimGroupChunk = Nothing

    ''' <summary>
    ''' Held whenever the editor pushes data into its own controls or raises a change notification
    ''' itself, so the resulting events are not handled a second time.
    ''' </summary>
    Public UpdateLock As New UpdateLock(0)

    Public ModelChunkViewer As ModelChunkViewer
#End Region

    Public Overrides Function ToString() As String
        Return "Primitive Group Editor"
    End Function

    Public Function IsAvailable(ByVal Chunk As DalnoZo.Radical.Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False

        ' IsAssignableFrom also accepts subclasses of OldPrimGroupChunk.
        If GetType(OldPrimGroupChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        End If

        Return False
    End Function

    Public Sub UpdateData()
        ' Locking first makes ResourcePicker1_TextChanged skip this programmatic text change
        ' instead of writing the same name back into the chunk.
        UpdateLock.Lock()
        Try
            ResourcePicker1.Text = LoadedChunk.ShaderName
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As DalnoZo.Radical.Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        ' Implicit conversion: a chunk that IsAvailable would reject cannot be converted here.
        LoadedChunk = Chunk
        ResourcePicker1.Chunk = LoadedChunk

        ' The viewer needs its chunk set before its entities are rebuilt, centred and processed,
        ' in that order.
        ModelChunkViewer.LoadedChunk = LoadedChunk
        ModelChunkViewer.UpdateEntities()
        ModelChunkViewer.CentreEntities()
        ModelChunkViewer.Process()

        UpdateData()

        Return True
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save

    End Sub

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
        ' Adding the viewer to Panel1 on each activation moves it here from any other container,
        ' since a WinForms control has only one parent.
        Panel1.Controls.Add(ModelChunkViewer)
        ModelChunkViewer.Dock = DockStyle.Fill

        ModelChunkViewer.OnBecomeCurrent()
        ResourcePicker1.OnBecomeCurrent()
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
        ModelChunkViewer.OnBecomeNotCurrent()
        ResourcePicker1.OnBecomeNotCurrent()
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
        ModelChunkViewer.UnloadChunk()
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Public Sub OnChunkAdded(ByVal Chunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
        ' The picker is notified even while the lock is held; only this editor's own refresh is
        ' suppressed.
        ResourcePicker1.OnChunkAdded(Chunk, Index, Reason)

        If Not UpdateLock.IsLocked AndAlso Chunk.ParentChunk Is LoadedChunk Then
            UpdateData()
            Return
        End If
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Chunk, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        ResourcePicker1.OnChunkChanged(Chunk, Reason)

        If Not UpdateLock.IsLocked Then
            If Chunk Is LoadedChunk Then
                UpdateData()
                Return
            End If

            ' A change to a direct child of the loaded chunk also refreshes the shader name, not
            ' just a change to the chunk itself.
            If Chunk.ParentChunk Is LoadedChunk Then
                UpdateData()
                Return
            End If
        End If
    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Chunk) Implements IChunkListener.OnChunkCreated
        ResourcePicker1.OnChunkCreated(Chunk)
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Chunk, ByVal ParentChunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        ResourcePicker1.OnChunkRemoved(Chunk, ParentChunk, Index, Reason)

        If Not UpdateLock.IsLocked AndAlso (ParentChunk Is LoadedChunk) Then
            UpdateData()
            Return
        End If
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Chunk, ByVal OldName As String, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
        ResourcePicker1.OnChunkRenamed(Chunk, OldName, Reason)
    End Sub


    Private Sub ResourcePicker1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResourcePicker1.TextChanged
        If Not UpdateLock.IsLocked Then
            ' The chunk is written first, then OnDataChanged runs under the lock, so
            ' OnChunkChanged for LoadedChunk skips UpdateData and the picker text is not reset
            ' while the user types.
            LoadedChunk.ShaderName = ResourcePicker1.Text
            UpdateLock.Lock()
            Try
                LoadedChunk.OnDataChanged(ChangeReasons.Edit)
            Finally
                UpdateLock.Unlock()
            End Try
        End If
    End Sub

    Public Sub LoadedFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.LoadedFiles
        ResourcePicker1.LoadedFiles(Files)
    End Sub

    Public Sub UnloadFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.UnloadFiles
        ResourcePicker1.UnloadFiles(Files)
    End Sub

    Public Sub OnBeginUpdate() Implements MainWindow.IUpdateListener.OnBeginUpdate
        ResourcePicker1.OnBeginUpdate()
    End Sub

    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        ResourcePicker1.OnEndUpdate()
    End Sub
End Class
