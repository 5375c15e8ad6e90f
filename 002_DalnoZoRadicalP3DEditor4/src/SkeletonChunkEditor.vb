' Shows the joints of a loaded skeleton chunk as a tree, built from each joint's parent index, and
' lets the user rename a joint in place or double-click it to select the matching node in the main
' window. LoadChunk stores the chunk and calls UpdateData, which rebuilds the whole tree. The
' listener callbacks call UpdateData again when a joint that is a direct child of the loaded chunk
' is added, created, removed or renamed. Renames made here hold UpdateLock, so OnChunkRenamed
' skips its rebuild while the lock is held. Each joint's ChunkTag keeps its tree node and each
' tree node's Tag keeps its chunk, linking them both ways.
Imports DalnoZo.Radical.Pure3D
Imports System.Windows.Forms
Imports System.Drawing

Friend Class SkeletonChunkEditor
    Implements MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener

    Public LoadedChunk As Pure3D.SkeletonChunk = Nothing
    ''' <summary>
    ''' Joint children in child order, so a joint's position here is its joint index. Parent indices
    ''' are resolved against this list.
    ''' </summary>
    Public SkeletonJointChunks As New List(Of Pure3D.Chunk)

    ''' <summary>
    ''' While locked, every listener callback in this class returns without rebuilding.
    ''' </summary>
    Public UpdateLock As New UpdateLock(0)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Function ToString() As String
        Return "Skeleton Hierarchy Viewer"
    End Function

    ''' <summary>
    ''' True only for a SkeletonChunk or a subclass of it. Nothing gives False.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then
            Return False
        End If
        If GetType(Pure3D.SkeletonChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the tree from scratch and needs LoadedChunk to be set. Children that are not joints
    ''' are skipped and take no joint index.
    ''' </summary>
    Public Sub UpdateData()
        SkeletonJointChunks.Clear()
        ' EndUpdate sits in Finally, so painting resumes even if the rebuild throws.
        Me.TreeView1.BeginUpdate()
        Try
            Me.TreeView1.Nodes.Clear()
            For Each Chunk As Pure3D.Chunk In LoadedChunk.Children
                If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
                    Dim SkelChunk As Pure3D.ISkeletonJointChunk = Chunk
                    Dim ChunkTag As MainWindow.ChunkTag = Chunk.Tag
                    ' A parent index equal to the joint's own index marks a root. For example, the
                    ' first joint with Parent 0 becomes a plain root.
                    If SkeletonJointChunks.Count = SkelChunk.Parent Then
                        ChunkTag.JointNode = Me.TreeView1.Nodes.Add(SkelChunk.Name)
                        ' A nonzero count reads as True, so any self-parented joint after the
                        ' first is also a root but is colored red.
                        If SkeletonJointChunks.Count Then
                            ChunkTag.JointNode.BackColor = Color.Red
                        End If
                    ElseIf SkelChunk.Parent >= SkeletonJointChunks.Count Then
                        ChunkTag.JointNode = Me.TreeView1.Nodes.Add(SkelChunk.Name)
                        ChunkTag.JointNode.BackColor = Color.Red
                    Else
                        ' The parent index is lower, so the parent's node already exists and this
                        ' joint nests under it.
                        Dim ParentTag As MainWindow.ChunkTag = SkeletonJointChunks(SkelChunk.Parent).Tag
                        ChunkTag.JointNode = ParentTag.JointNode.Nodes.Add(SkelChunk.Name)
                    End If
                    ChunkTag.JointNode.Tag = Chunk
                    SkeletonJointChunks.Add(Chunk)
                End If
            Next
            Me.TreeView1.ExpandAll()
        Finally
            Me.TreeView1.EndUpdate()
        End Try
    End Sub

    Public Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        UpdateData()
        Return True
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save

    End Sub

    Private Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        Dim C As Pure3D.Chunk = e.Node.Tag
        ' A Nothing label means the edit was cancelled or the text was left unchanged.
        If e.Label Is Nothing Then Return
        Me.UpdateLock.Lock()
        Try
            ' Renames the underlying chunk with reason Edit. The TreeView keeps the new label text
            ' itself.
            CType(C, Pure3D.NamedChunk).SetName(e.Label, ChangeReasons.Edit)
        Finally
            Me.UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' The hand cursor shows only over a node's label bounds, not the whole row.
    ''' </summary>
    Private Sub TreeView1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseMove
        Dim Node As TreeNode = Me.TreeView1.GetNodeAt(e.Location)
        If Not Node Is Nothing Then
            If Node.Bounds.Contains(e.Location) Then
                Me.TreeView1.Cursor = Cursors.Hand
                Return
            End If
        End If
        Me.TreeView1.Cursor = Cursors.Default
    End Sub

    Private Sub SkeletonChunkEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.TreeView1.SetExplorerTheme
    End Sub

    ''' <summary>
    ''' Rebuilds only when unlocked and the new chunk is a joint directly under the loaded chunk.
    ''' </summary>
    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
        If Not Me.UpdateLock.IsLocked Then
            If Chunk.ParentChunk Is Me.LoadedChunk Then
                If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
                    UpdateData()
                End If
            End If
        End If
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged

    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
        If Not Me.UpdateLock.IsLocked Then
            If Chunk.ParentChunk Is Me.LoadedChunk Then
                If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
                    UpdateData()
                End If
            End If
        End If
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
        If Not Me.UpdateLock.IsLocked Then
            ' Uses the ParentChunk argument rather than the chunk's own ParentChunk property.
            If ParentChunk Is Me.LoadedChunk Then
                If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
                    UpdateData()
                End If
            End If
        End If
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
        If Not Me.UpdateLock.IsLocked Then
            If Chunk.ParentChunk Is Me.LoadedChunk Then
                If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) Then
                    UpdateData()
                End If
            End If
        End If
    End Sub

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent

    End Sub

    ''' <summary>
    ''' Only the reference is cleared. The tree and SkeletonJointChunks keep their contents until
    ''' the next load.
    ''' </summary>
    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Private Sub TreeView1_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        ' Node.Tag holds the chunk set in UpdateData. Its ChunkTag gives the main window's node
        ' for that chunk.
        MainWindow.TreeView1.SelectedNode = CType(CType(e.Node.Tag, Pure3D.Chunk).Tag, MainWindow.ChunkTag).Node
    End Sub
End Class
