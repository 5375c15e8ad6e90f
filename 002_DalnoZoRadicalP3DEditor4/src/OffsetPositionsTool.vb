' Shifts the positional data of the selected chunk by a vector. The vector is the second value
' entered in OffsetWindow minus the first. Position lists, prim groups, bounding boxes and
' bounding spheres are moved in place. A prim group moves its PositionList child and also any
' direct bounding box or sphere children. Each edited chunk raises one Edit change notification
' after its values are updated.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class OffsetPositionsTool : Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Offset Positions..."
    End Function
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False

        ' IsAssignableFrom also accepts subclasses of each listed chunk class.
        If GetType(Vector3DOFChannelChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf GetType(SkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf GetType(CollisionVectorChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf GetType(PositionListChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If
        ' A prim group qualifies only if it has a direct PositionList child, which is the child
        ' OffsetOldPrimGroupPositions will edit.
        If Chunk2.Type = Pure3D.Chunk.Types.OldPrimGroup OrElse Chunk2.Type = Pure3D.Chunk.Types.PrimGroup Then
            If Chunk2.GetChildOfType(Of PositionListChunk)(Pure3D.Chunk.Types.PositionList, False) IsNot Nothing Then Return True
        End If
        If GetType(BoundingBoxChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf GetType(BoundingSphereChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf Chunk2.Type = Pure3D.Chunk.Types.Mesh Then
            Return True
        End If
        Return False
    End Function
    Private Sub OffsetPositions(ByVal PositionListChunk As PositionListChunk, ByVal Offset As Vector3)
        ' Each position is moved by the same vector. For example, (1, 2, 3) + (10, 0, -1) = (11,
        ' 2, 2).
        For Index As Integer = 0 To PositionListChunk.Positions.Length - 1
            PositionListChunk.Positions(Index) += Offset
        Next
        ' The notification is raised once, after the whole array has been shifted, not once per
        ' position.
        PositionListChunk.OnDataChanged(ChangeReasons.Edit)
    End Sub
    Private Sub OffsetOldPrimGroupPositions(ByVal OldPrimGroupChunk As Chunk, ByVal Offset As Vector3)
        OffsetPositions(OldPrimGroupChunk.GetChildOfType(Of PositionListChunk)(Chunk.Types.PositionList, False), Offset)
    End Sub
    Private Sub OffsetPositions(ByVal BoundingBoxChunk As BoundingBoxChunk, ByVal Offset As Vector3)
        ' Both corners move by the same vector, so the box keeps its size and only moves.
        BoundingBoxChunk.Low += Offset
        BoundingBoxChunk.High += Offset
        BoundingBoxChunk.OnDataChanged(ChangeReasons.Edit)
    End Sub
    Private Sub OffsetPositions(ByVal BoundingSphereChunk As BoundingSphereChunk, ByVal Offset As Vector3)
        ' Only the centre moves; the radius is left unchanged.
        BoundingSphereChunk.Centre += Offset
        BoundingSphereChunk.OnDataChanged(ChangeReasons.Edit)
    End Sub
    Private Sub OffsetPrimGroupPositions(ByVal PrimGroupChunk As Chunk, ByVal Offset As Vector3)
        ' The position list is shifted first. Then the direct children matching both the bounds
        ' type code and class are shifted, so the group's bounds move with its vertices.
        OffsetOldPrimGroupPositions(PrimGroupChunk, Offset)

        For Each Chunk As Chunk In PrimGroupChunk.Children
            If Chunk.IsType(Chunk.Types.BBox, GetType(BoundingBoxChunk)) Then
                OffsetPositions(CType(Chunk, BoundingBoxChunk), Offset)
            ElseIf Chunk.IsType(Chunk.Types.BSphere, GetType(BoundingSphereChunk)) Then
                OffsetPositions(CType(Chunk, BoundingSphereChunk), Offset)
            End If
        Next
    End Sub
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using Window As New OffsetWindow
            If Window.ShowDialog(MainWindow) <> DialogResult.OK Then Return
            ' Offset is target minus source. For example, entering (2, 0, 0) then (5, 1, 0) gives
            ' an offset of (3, 1, 0).
            Dim Offset As Vector3 = Window.VectorEditor2.Value.ToVector3() - Window.VectorEditor1.Value.ToVector3()
            ' PositionListChunk is tested before the prim group type codes. Each selection
            ' therefore takes exactly one branch.
            If TypeOf Chunk2 Is PositionListChunk Then
                OffsetPositions(DirectCast(Chunk2, PositionListChunk), Offset)
            ElseIf Chunk2.Type = Pure3D.Chunk.Types.OldPrimGroup OrElse Chunk2.Type = Pure3D.Chunk.Types.PrimGroup Then
                OffsetPrimGroupPositions(Chunk2, Offset)
            ElseIf TypeOf Chunk2 Is BoundingBoxChunk Then
                OffsetPositions(DirectCast(Chunk2, BoundingBoxChunk), Offset)
            ElseIf TypeOf Chunk2 Is BoundingSphereChunk Then
                OffsetPositions(DirectCast(Chunk2, BoundingSphereChunk), Offset)
            Else
                ShowError("Not implemented.")
            End If
        End Using
    End Sub
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.EditValues
    End Function
    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function
    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class
