''' <summary>
''' Base for Model tools that work on one mesh: a primitive group, a mesh, or a chunk with a mesh
''' among its direct children (such as a static world mesh).
''' </summary>
MustInherit Class ModelTool
    Implements MainWindow.ITool

    ''' <summary>
    ''' Each subclass supplies its own menu text and click action; everything else below is shared.
    ''' </summary>
    Public MustOverride Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick

    ''' <summary>
    ''' Not overridable, so every subclass reports the Model tool type.
    ''' </summary>
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function

    ''' <summary>
    ''' Nothing is rejected first so the child lookup is never made on a missing chunk; a primitive
    ''' group or mesh passes without any child search.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False
        Return TypeOf Chunk2 Is Pure3D.OldPrimGroupChunk OrElse TypeOf Chunk2 Is Pure3D.MeshChunk OrElse Chunk2.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, False) IsNot Nothing
    End Function

    ''' <summary>
    ''' No sub-item is ever shown ticked.
    ''' </summary>
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    ''' <summary>
    ''' Key presses are ignored by every Model tool.
    ''' </summary>
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing here means the tool offers no sub-items.
    ''' </summary>
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    ''' <summary>
    ''' Every sub-item index counts as enabled.
    ''' </summary>
    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class
