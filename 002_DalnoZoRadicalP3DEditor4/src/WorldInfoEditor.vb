' Builds a tree view of the sector container children of a sector list chunk, nesting each
' container under the earlier container that its ParentOffset points back to. UpdateData clears
' and rebuilds both the tree and the SectorContainerChunks list in a single pass. It records each
' container's depth and tree node in the container's ChunkTag, and each node's Tag points back to
' its chunk. Adding, creating or removing a sector container directly under the loaded chunk
' triggers a full rebuild. Double-clicking a node selects the matching chunk node in the main
' window's tree.
Imports DalnoZo.Radical.Pure3D
Imports System.Collections.Generic

Friend Class WorldInfoEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener

#Region "Fields"
    Public LoadedChunk As SectorListChunk = Nothing
    ''' <summary>
    ''' Containers in the order they were placed during the last UpdateData; ParentOffset values are
    ''' resolved against this list, so it must be rebuilt together with the tree.
    ''' </summary>
    Public SectorContainerChunks As New List(Of SectorContainerChunk)

    Public UpdateLock As New UpdateLock(0)
#End Region

    Public Overrides Function ToString() As String
        If MainWindow.ShouldUseLegacyNames Then
            Return "Sector List Hierarchy Viewer"
        Else
            Return "Tree Hierarchy Viewer"
        End If
    End Function

    Public Function IsAvailable(ByVal Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False

        If Chunk.IsType(Chunk.Types.SectorList, GetType(SectorListChunk)) Then
            Return True
        End If

        Return False
    End Function

    Public Sub UpdateData()
        SectorContainerChunks.Clear()

        TreeView1.BeginUpdate()
        Try
            TreeView1.Nodes.Clear()

            ' Counts only sector container children, so node labels number the containers 0, 1, 2
            ' and skip other child types.
            Dim SectorContainerIndex As Integer = 0
            For Each Child As Chunk In LoadedChunk.Children
                If Child.IsType(Chunk.Types.SectorContainer, GetType(SectorContainerChunk)) Then
                    Dim NewSectorContainerChunk As SectorContainerChunk = DirectCast(Child, SectorContainerChunk)
                    Dim NewSectorChunk As SectorChunk = NewSectorContainerChunk.GetChildOfType(Of SectorChunk)(SectorChunk.Types.Sector, False)

                    Dim Tag As MainWindow.ChunkTag = DirectCast(NewSectorContainerChunk.Tag, MainWindow.ChunkTag)
                    Dim Parent As SectorContainerChunk
                    Dim ParentTag As MainWindow.ChunkTag = Nothing

                    ' ParentOffset 0 makes a root node, and a negative offset counts back from the
                    ' end of the list: with three containers listed, -1 gives index 2 and -3 gives
                    ' index 0. A positive offset stops the loop. An offset below -Count, such as
                    ' -4 with three listed, returns at once and leaves a partial tree; EndUpdate
                    ' still runs in the Finally block.
                    If NewSectorContainerChunk.ParentOffset = 0 Then
                        Parent = Nothing
                    ElseIf NewSectorContainerChunk.ParentOffset > 0 Then
                        Exit For
                    ElseIf NewSectorContainerChunk.ParentOffset < -SectorContainerChunks.Count Then
                        Return
                    Else
                        Parent = SectorContainerChunks(SectorContainerChunks.Count + NewSectorContainerChunk.ParentOffset)
                        ParentTag = DirectCast(Parent.Tag, MainWindow.ChunkTag)
                    End If

                    If Parent IsNot Nothing Then
                        ' The parent is always earlier in the list, so its tag already holds its
                        ' depth and node.
                        Tag.SectorContainerDepth = ParentTag.SectorContainerDepth + 1
                    Else
                        Tag.SectorContainerDepth = 0
                    End If

                    Dim Text As String = SectorContainerIndex.ToString
                    ' Label is the container index, followed by the sector's axis name and
                    ' position in parentheses unless Axis is None.
                    If NewSectorChunk.Axis <> SectorChunk.Axes.None Then Text &= " (" & NewSectorChunk.Axis.ToString & ": " & NewSectorChunk.Position & ")"
                    If Parent IsNot Nothing Then
                        Tag.SectorContainerNode = ParentTag.SectorContainerNode.Nodes.Add(Text)
                    Else
                        Tag.SectorContainerNode = TreeView1.Nodes.Add(Text)
                    End If
                    ' The node's Tag holds the container chunk, which the double-click handler
                    ' reads back.
                    Tag.SectorContainerNode.Tag = NewSectorContainerChunk

                    SectorContainerChunks.Add(NewSectorContainerChunk)

                    SectorContainerIndex += 1
                End If
            Next
        Finally
            TreeView1.EndUpdate()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As DalnoZo.Radical.Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk

        UpdateData()

        Return True
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save

    End Sub

    Private Sub TreeView1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseMove
        Dim Node As TreeNode = TreeView1.GetNodeAt(e.Location)
        If Node IsNot Nothing Then
            ' GetNodeAt can return a node when the point is beside its label, so the Bounds test
            ' limits the hand cursor to the label itself.
            If Node.Bounds.Contains(e.Location) Then
                TreeView1.Cursor = Cursors.Hand
                Return
            End If
        End If
        TreeView1.Cursor = Cursors.Default
    End Sub

    Private Sub WorldInfoEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        TreeView1.SetExplorerTheme()
    End Sub

    Public Sub OnChunkAdded(ByVal Chunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
        If Not UpdateLock.IsLocked Then
            If Chunk.ParentChunk Is LoadedChunk Then
                ' Only sector container children change the tree; other additions under the sector
                ' list are ignored.
                If Not Chunk.IsType(Chunk.Types.SectorContainer, GetType(SectorContainerChunk)) Then Return

                UpdateData()
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' Not handled, so the tree keeps the ParentOffset and axis values from the last rebuild until
    ''' a container is added, created or removed.
    ''' </summary>
    Public Sub OnChunkChanged(ByVal Chunk As Chunk, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged

    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Chunk) Implements IChunkListener.OnChunkCreated
        If Not UpdateLock.IsLocked Then
            If Chunk.ParentChunk Is LoadedChunk Then
                If Not Chunk.IsType(Chunk.Types.SectorContainer, GetType(SectorContainerChunk)) Then Return

                UpdateData()
                Return
            End If
        End If
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Chunk, ByVal ParentChunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        If Not UpdateLock.IsLocked Then
            If ParentChunk Is LoadedChunk Then
                ' Uses the ParentChunk argument rather than Chunk.ParentChunk, as the add and
                ' create handlers do.
                If Not Chunk.IsType(Chunk.Types.SectorContainer, GetType(SectorContainerChunk)) Then Return

                UpdateData()
                Return
            End If
        End If
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Chunk, ByVal OldName As String, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed

    End Sub

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent

    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        ' The tree and SectorContainerChunks are left as they were until the next LoadChunk.
        LoadedChunk = Nothing
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Private Sub TreeView1_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        ' Follows the node's Tag to the chunk, then the chunk's ChunkTag to its node in the main
        ' window tree, and selects that node.
        MainWindow.TreeView1.SelectedNode = DirectCast(DirectCast(e.Node.Tag, Chunk).Tag, MainWindow.ChunkTag).Node
    End Sub
End Class
