''' <summary>
''' Adds a main-window tool that exports every ground collision chunk found under the given chunk
''' into one OBJ file. IsAvailable offers it only outside the context menu, and only when a
''' recursive search finds at least one GroundCollision child. OnClick first asks for a save path,
''' and exits without exporting if the dialog does not return OK. It then creates a single Model,
''' passes it to ConvertToOBJ of each ground collision chunk in search order, and saves it once. The
''' tool has no sub-items or shortcut, is never ticked, is always enabled and ignores key presses.
''' </summary>
Friend Class ExportAllGroundCollisionTool
    Implements MainWindow.ITool

#Region " ITool Members "

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Export All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.GroundCollision) & "..."
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.GroundCollision
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False

        Return Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.GroundCollision, True).Length > 0
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using SFD As New SaveFileDialog
            SFD.DefaultExt = "obj"
            SFD.RestoreDirectory = True
            SFD.Filter = "OBJ File (*.obj)|*.obj"
            If Util.ShowFileDialogue(SFD, Nothing) <> Windows.Forms.DialogResult.OK Then Exit Sub

            Dim Model As New Model
            Dim GCs() As Pure3D.GroundCollisionChunk = Chunk2.GetChildrenOfType(Of Pure3D.GroundCollisionChunk)(Pure3D.Chunk.Types.GroundCollision, True)
            For Each GC As Pure3D.GroundCollisionChunk In GCs
                GC.ConvertToOBJ(Model)
            Next
            Model.SaveOBJ(SFD.FileName)
        End Using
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

#End Region

End Class
