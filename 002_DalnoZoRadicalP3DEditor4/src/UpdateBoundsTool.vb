' Recomputes the bounds of the selected mesh, prim group or shadow mesh. Prim groups and shadow
' meshes are handled by Util.UpdatePrimGroupBounds. Meshes are handled by MeshChunk.UpdateBounds.
' For a mesh with old prim groups and a RenderStatus child, the existing direct bounding box and
' sphere children are deleted first, and the RenderStatus position is then passed to UpdateBounds.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class UpdateBoundsTool : Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Update Bounds"
    End Function
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False

        If GetType(Pure3D.MeshChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        ElseIf Chunk2.IsType(Pure3D.Chunk.Types.PrimGroup, GetType(Pure3D.OldPrimGroupChunk)) Then
            Return True
        ElseIf GetType(Pure3D.ShadowMeshChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        Return False
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' Anything not caught here was admitted by IsAvailable as a MeshChunk.
        If Chunk2.Type = Pure3D.Chunk.Types.PrimGroup OrElse GetType(Pure3D.ShadowMeshChunk).IsAssignableFrom(Chunk2.GetType) Then
            Util.UpdatePrimGroupBounds(Chunk2, -1)
        Else
            Dim MeshChunk As Pure3D.MeshChunk = Chunk2

            Dim RenderStatusChunkIndex As Integer
            If Not IsMeshNonOldPrimGroup(MeshChunk) Then
                Dim RenderStatusChunk As Pure3D.Chunk = MeshChunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.RenderStatus, False)
                If RenderStatusChunk IsNot Nothing Then
                    Dim Index As Integer = 0
                    ' Index advances only when nothing was removed, because a removal shifts the
                    ' later children down.
                    While Index < MeshChunk.Children.Count
                        ' The exact type comparison with Is means subclasses of these bounds
                        ' classes are kept.
                        If MeshChunk.Children(Index).GetType Is GetType(Pure3D.BoundingBoxChunk) Or MeshChunk.Children(Index).GetType Is GetType(Pure3D.BoundingSphereChunk) Then
                            MeshChunk.Children(Index).Remove(ChangeReasons.Delete)
                        Else
                            Index += 1
                        End If
                    End While
                    ' The index is read after the removals, so it reflects the shifted position.
                    ' For example, children [BBox, BSphere, RenderStatus] leave RenderStatus at
                    ' index 0.
                    RenderStatusChunkIndex = MeshChunk.Children.IndexOf(RenderStatusChunk)
                Else
                    ' Without a RenderStatus child, no bounds are deleted and -1 is passed.
                    RenderStatusChunkIndex = -1
                End If
            Else
                ' Meshes with non-old prim groups keep their existing bounds children and also
                ' receive -1.
                RenderStatusChunkIndex = -1
            End If
            MeshChunk.UpdateBounds(RenderStatusChunkIndex)
        End If
    End Sub
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub
    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function
    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class
