''' <summary>
''' Edits any chunk that implements ISkeletonJointChunk, showing its rest pose in MatrixEditor1 and
''' its parent index in NumericUpDown1. LoadChunk stores the chunk and UpdateData fills both
''' controls while UpdateLock is held. Each control's ValueChanged handler writes its field back to
''' the chunk and then raises the chunk's change notification under the same lock. OnChunkChanged
''' refreshes the controls when another editor changes the same chunk.
''' </summary>
Friend Class SkeletonJointChunkEditor
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener

    ''' <summary>
    ''' Typed as the base Chunk and cast to ISkeletonJointChunk where it is used; Nothing when no
    ''' chunk is loaded.
    ''' </summary>
    Public LoadedChunk As Pure3D.Chunk = Nothing
    ''' <summary>
    ''' Guards the two-way sync between the chunk and the two controls, as in the handlers below.
    ''' </summary>
    Public UpdateLock As New UpdateLock(0)

    Public Overrides Function ToString() As String
        Return "Skeleton Joint Editor"
    End Function

    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        ' Accepted by interface rather than by chunk type code, so any chunk class that implements
        ' ISkeletonJointChunk qualifies.
        If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub UpdateData()
        UpdateLock.Lock()
        Try
            ' Implicit cast; it holds because IsAvailable only accepted ISkeletonJointChunk
            ' implementers.
            Dim Chunk As Pure3D.ISkeletonJointChunk = LoadedChunk
            MatrixEditor1.Value = Chunk.RestPose
            ' NumericUpDown throws if Parent lies outside the control's Minimum to Maximum range.
            NumericUpDown1.Value = Chunk.Parent
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        UpdateData()
        Return True
    End Function

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub

    ''' <summary>
    ''' Only the matrix control is flushed; the parent index is written on each change of
    ''' NumericUpDown1.
    ''' </summary>
    Public Sub Save() Implements MainWindow.IChunkEditor.Save
        MatrixEditor1.UpdateValue(False)
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

#Region "IChunkListener"

    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged
        ' Returns early on the notification raised from this editor's own handlers.
        If UpdateLock.IsLocked Then Exit Sub
        If Chunk Is LoadedChunk Then
            UpdateData()
        End If
    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
    End Sub

#End Region

    Private Sub MatrixEditor1_ValueChanged(ByVal sender As MatrixEditor) Handles MatrixEditor1.ValueChanged
        ' Locked while UpdateData fills the controls, so loading a chunk does not write it back.
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        CType(LoadedChunk, Pure3D.ISkeletonJointChunk).RestPose = MatrixEditor1.Value
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub SkeletonJointChunkEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        ' CUInt rounds a fractional decimal to the nearest whole number, halves to even, so 2.5
        ' gives 2.
        CType(LoadedChunk, Pure3D.ISkeletonJointChunk).Parent = CUInt(NumericUpDown1.Value)
        ' The field is already set; the lock only keeps this editor's OnChunkChanged from
        ' reloading it.
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try

    End Sub
End Class
