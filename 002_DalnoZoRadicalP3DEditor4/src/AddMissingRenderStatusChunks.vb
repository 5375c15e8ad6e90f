''' <summary>
''' Adds a RenderStatus chunk to each mesh chunk under the selected chunk that lacks one, as a model
''' tool in the editor's tool menus. IsAvailable and OnClick walk the tree the same way: recursion
''' goes through non-mesh chunks and stops at each mesh, so a mesh nested inside another mesh is
''' neither checked nor changed. The menu enables the tool only when this walk finds at least one
''' mesh to fix. The tool has no sub-items, shortcut or ticked state.
''' </summary>
Friend Class AddMissingRenderStatusChunks
    Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Add Missing " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.RenderStatus) & " Chunks"
    End Function
    Public Function GetToolType() As DalnoZo.Radical.P3DEditor4.MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function
    ''' <summary>
    ''' Stops at the first mesh found without a RenderStatus child. A subtree holding no mesh at all
    ''' yields False.
    ''' </summary>
    Private Function HasMeshesWithoutRenderStatusChunks(ByVal Chunk As Pure3D.Chunk) As Boolean
        If Chunk.Type = Pure3D.Chunk.Types.Mesh Then
            Return Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.RenderStatus, False) Is Nothing
        Else
            For Each C As Pure3D.Chunk In Chunk.Children
                If HasMeshesWithoutRenderStatusChunks(C) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' With no chunk selected the tool is not offered, which also keeps OnClick from receiving
        ' Nothing through the menu.
        If Chunk2 Is Nothing Then Return False
        Return HasMeshesWithoutRenderStatusChunks(Chunk2)
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Private Sub AddMissingRenderStatusChunks(ByVal Chunk As Pure3D.Chunk)
        If Chunk.Type = Pure3D.Chunk.Types.Mesh Then
            If Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.RenderStatus, False) Is Nothing Then
                ' The new chunk belongs to the same file as the mesh it is added to.
                Dim RenderStatus As New Pure3D.RenderStatusChunk(Chunk.File, 1)
                RenderStatus.Add(Chunk, -1, Pure3D.ChangeReasons.Create)
            End If
        Else
            For Each C As Pure3D.Chunk In Chunk.Children
                AddMissingRenderStatusChunks(C)
            Next
        End If
    End Sub
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' Expects a non-null chunk; a Nothing here would throw when the recursion reads its Type.
        AddMissingRenderStatusChunks(Chunk2)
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
