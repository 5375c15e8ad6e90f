' Lets the user view and edit the transform matrix of a locator matrix chunk, and fill it in from
' a running copy of The Simpsons: Hit & Run or from the parent locator's position. LoadChunk
' stores the chunk and UpdateData copies its matrix into MatrixEditor1. User edits flow back
' through MatrixEditor1_ValueChanged, which writes the chunk and raises its change notification.
' UpdateLock is shared by both directions so that neither echoes back into the other. Outside
' changes to the same chunk arrive through OnChunkChanged and refresh the control.
Imports DalnoZo.Radical
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports SlimDX

Friend Class Locator2MatrixChunkEditor
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener

    ''' <summary>
    ''' Chunk being edited, or Nothing after UnloadChunk; the change handlers return early while it
    ''' is Nothing.
    ''' </summary>
    Public LoadedChunk As Locator2MatrixChunk = Nothing
    ''' <summary>
    ''' Held while code writes in either direction; handlers that see it locked return early, so
    ''' that refreshing the control does not write the value back into the chunk.
    ''' </summary>
    Public UpdateLock As New UpdateLock(0)

    Public Overrides Function ToString() As String
        If Not MainWindow.ShouldUseLegacyNames() Then
            Return "Locator Matrix Editor"
        Else
            Return "Locator 2 Matrix Editor"
        End If
    End Function

    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        ' Needs both the Locator2Matrix type code and the Locator2MatrixChunk class, so the cast
        ' in LoadChunk holds.
        If Chunk.IsType(Pure3D.Chunk.Types.Locator2Matrix, GetType(Locator2MatrixChunk)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub UpdateData()
        ' MatrixEditor1_ValueChanged checks this lock, so the assignment below is not written back
        ' into the chunk as an edit.
        UpdateLock.Lock()
        Try
            MatrixEditor1.Value = LoadedChunk.Matrix
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        ' Implicit narrowing from Chunk; it relies on IsAvailable having accepted this chunk.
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
    ''' Flushes only MatrixEditor1; the chunk's matrix is already written on each ValueChanged.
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
        ' Skips the notification this editor raises itself from MatrixEditor1_ValueChanged.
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
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        LoadedChunk.Matrix = MatrixEditor1.Value
        ' The chunk is written before locking, and the lock covers only the notification, so
        ' OnChunkChanged here does not reload the same value.
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim Proc As Process
        Dim WindowHandle As IntPtr = Nothing
        Try
            ' WindowHandle is passed in and may be filled by the call; a Nothing process means no
            ' game instance was found.
            Proc = Util.GetGameProcess(WindowHandle)
            If Proc Is Nothing Then
                Throw New Exception("Could not find a running instance of The Simpsons: Hit & Run.")
            End If

            Dim Memory As New Memory(Proc)
            Dim Player As UInteger = Memory.Player(Memory.CharacterManager)
            ' Zero from Memory.Player means no player character.
            If Player = 0 Then
                Throw New Exception("Could not find a player character in your running instance of The Simpsons: Hit & Run.")
            Else
                ' In a car, the whole matrix, rotation included, is taken from the car; on foot,
                ' only the translation row is replaced and the current rotation is kept.
                If Memory.CharacterInCar(Player) Then
                    Dim Car As UInteger = Memory.CharacterCar(Player)
                    MatrixEditor1.Value = Memory.CarMatrix(Car)
                Else
                    Dim Mat As Matrix = MatrixEditor1.Value
                    Dim pos As Vector3 = Memory.CharacterPosition(Player)
                    ' M41, M42 and M43 are the translation row, so a position of (10, 2, -5) gives
                    ' M41 = 10, M42 = 2, M43 = -5.
                    Mat.M41 = pos.X
                    Mat.M42 = pos.Y
                    Mat.M43 = pos.Z
                    MatrixEditor1.Value = Mat
                End If
            End If
        Catch ex As Exception
            ' Each failure above, including the two thrown messages, ends here and is shown to the
            ' user instead of propagating.
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        ' Copies the parent locator's position into the translation row and keeps the rest of the
        ' matrix. If the parent is not a Locator2Chunk the cast throws, and with no chunk loaded
        ' LoadedChunk is Nothing.
        Dim Mat As Matrix = MatrixEditor1.Value
        Mat.M41 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.X
        Mat.M42 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.Y
        Mat.M43 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.Z
        MatrixEditor1.Value = Mat
    End Sub
End Class
