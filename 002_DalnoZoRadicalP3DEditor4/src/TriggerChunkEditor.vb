' Edits a trigger chunk's transform matrix and half-extents through two editor controls, keeping
' the chunk and the controls in step both ways. LoadChunk stores the chunk and copies its values
' into the controls. The controls' ValueChanged handlers write edits back into the chunk and raise
' OnDataChanged. OnChunkChanged refreshes the controls when the chunk changes elsewhere. One
' UpdateLock is shared by both paths, so a write in one direction is not echoed back as a new
' edit. Two buttons move the matrix translation to the running game's player position or to the
' parent locator's position.
Imports DalnoZo.Radical, DalnoZo.Radical.Pure3D, SlimDX
Class TriggerChunkEditor
    Implements MainWindow.IChunkEditor, IChunkListener

    Public LoadedChunk As TriggerChunk = Nothing
    ''' <summary>
    ''' Held while values are copied in either direction; each handler that sees it locked returns
    ''' at once, which breaks the control-to-chunk-to-control loop.
    ''' </summary>
    Public UpdateLock As UpdateLock = New UpdateLock(0)

    Public Overrides Function ToString() As String
        If Not MainWindow.ShouldUseLegacyNames Then Return "Trigger Volume Editor" Else Return "Trigger Editor"
    End Function

    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        If Chunk.IsType(Chunk.Types.Trigger, GetType(TriggerChunk)) Then Return True
        Return False
    End Function

    Public Sub UpdateData()
        UpdateLock.Lock()
        Try
            MatrixEditor1.Value = LoadedChunk.Matrix
            ' The vector control holds a Vector4, so the three half-extents are widened with a
            ' zero fourth component; VectorEditor1_ValueChanged drops it again with ToVector3.
            VectorEditor1.Value = LoadedChunk.HalfExtents.ToVector4(0)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = CType(Chunk, TriggerChunk)
        UpdateData()
        ' Button1_Click casts the parent to Locator2Chunk without checking, so the button is
        ' enabled only when that cast will succeed.
        Button1.Enabled = LoadedChunk.ParentChunk IsNot Nothing AndAlso GetType(Locator2Chunk).IsAssignableFrom(LoadedChunk.ParentChunk.GetType)
        Return True
    End Function

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub

    Public Sub Save() Implements MainWindow.IChunkEditor.Save
        ' Save only asks the two controls to update their values; any write into the chunk goes
        ' through their ValueChanged handlers below.
        VectorEditor1.UpdateValue(False)
        MatrixEditor1.UpdateValue(False)
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged
        ' A held lock means this editor is itself pushing the change, so the controls already show
        ' it.
        If UpdateLock.IsLocked Then Exit Sub
        If Chunk Is LoadedChunk Then UpdateData()
    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
    End Sub

    Private Sub MatrixEditor1_ValueChanged(ByVal sender As MatrixEditor) Handles MatrixEditor1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        ' After UnloadChunk there is no chunk to write into.
        If LoadedChunk Is Nothing Then Exit Sub
        LoadedChunk.Matrix = MatrixEditor1.Value
        ' The lock stays held through OnDataChanged so the resulting OnChunkChanged callback does
        ' not reload the controls mid-edit.
        UpdateLock.Lock()
        Try : LoadedChunk.OnDataChanged(ChangeReasons.Edit) : Finally : UpdateLock.Unlock() : End Try
    End Sub

    Private Sub VectorEditor1_ValueChanged(ByVal sender As VectorEditor) Handles VectorEditor1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        LoadedChunk.HalfExtents = VectorEditor1.Value.ToVector3
        UpdateLock.Lock()
        Try : LoadedChunk.OnDataChanged(ChangeReasons.Edit) : Finally : UpdateLock.Unlock() : End Try
    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click
        Try
            Dim GameProcess As Process = Simpsons.HitAndRun.Util.GetGameProcess()
            If GameProcess Is Nothing Then
                Throw New Exception("Could not find a running instance of The Simpsons: Hit & Run.")
            End If
            Dim Game As New Simpsons.HitAndRun.Memory(GameProcess)
            Dim PlayerCharacter As UInteger = Game.Player(Game.CharacterManager)
            ' A zero pointer is treated as no player character.
            If PlayerCharacter = 0 Then
                Throw New Exception("Could not find a player character in your running instance of The Simpsons: Hit & Run.")
            End If
            ' In a car, the whole car matrix, rotation included, replaces the value. On foot, only
            ' the translation row (M41 to M43) is overwritten, so a rotation of 90 degrees already
            ' in the matrix is kept.
            If Game.CharacterInCar(PlayerCharacter) Then
                Dim MyCar As UInteger = Game.CharacterCar(PlayerCharacter)
                MatrixEditor1.Value = Game.CarMatrix(MyCar)
            Else
                Dim NewMatrix As SlimDX.Matrix = MatrixEditor1.Value
                Dim PlayerPosition As SlimDX.Vector3 = Game.CharacterPosition(PlayerCharacter)

                NewMatrix.M41 = PlayerPosition.X
                NewMatrix.M42 = PlayerPosition.Y
                NewMatrix.M43 = PlayerPosition.Z

                MatrixEditor1.Value = NewMatrix
            End If
        Catch ex As Exception
            ' Any failure, including the two thrown above, is reported to the user as an error
            ' message instead of propagating.
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message)
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim NewMatrix As SlimDX.Matrix = MatrixEditor1.Value
        ' Only the position is copied; the existing rotation and scale in the matrix stay as they
        ' are.
        NewMatrix.M41 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.X
        NewMatrix.M42 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.Y
        NewMatrix.M43 = CType(LoadedChunk.ParentChunk, Locator2Chunk).Position.Z
        MatrixEditor1.Value = NewMatrix
    End Sub
End Class
