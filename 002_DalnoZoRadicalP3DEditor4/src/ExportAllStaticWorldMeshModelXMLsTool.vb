' Collects every StaticWorldMesh at any depth below the selected chunk and writes them out as a
' single tab-indented model XML file chosen by the user. For each StaticWorldMesh, the old
' primitive groups of its Mesh child are copied into one Model2 mesh, which takes its name from
' that Mesh. The chunk tree is only read, never changed. Cancelling the save dialog does nothing.
Imports System.Xml
Imports System.IO
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport

Friend Class ExportAllStaticWorldMeshModelXMLsTool : Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Export All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.StaticWorldMesh) & " Models XML..."
    End Function
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skin
    End Function
    ''' <summary>
    ''' Hidden when InContextMenu is True. Otherwise it is shown only if the recursive search
    ''' finds at least one StaticWorldMesh below Chunk2.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False

        Return Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.StaticWorldMesh, True).Length > 0
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using d As New SaveFileDialog

            d.DefaultExt = "xml"
            d.RestoreDirectory = True
            d.Filter = "Meldara' Pure3D Editor Model XML File (*.xml)|*.xml"

            If ShowFileDialogue(d, Nothing) = Windows.Forms.DialogResult.OK Then
                Dim ModelXML As New Model2
                ' Each StaticWorldMesh yields exactly one Model2 mesh, in the order the recursive
                ' search returns them. So three StaticWorldMeshes give three meshes in the file.
                For Each StaticWorldMeshChunk As Pure3D.Chunk In Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.StaticWorldMesh, True)
                    ' Only a direct Mesh child is looked at (False = no recursion), not deeper
                    ' descendants.
                    Dim MeshChunk As Pure3D.MeshChunk = StaticWorldMeshChunk.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, False)

                    Dim Mesh As New Model2.Mesh(ModelXML)
                    Mesh.JointName = Nothing
                    ' The mesh is added to ModelXML before it is filled. The list keeps the same
                    ' object, so the groups and name set below still end up in ModelXML.
                    ModelXML.Meshes.Add(Mesh)

                    For Each PrimGroupChunk As OldPrimGroupChunk In MeshChunk.GetOldPrimGroups
                        Mesh.AddOldPrimGroupChunk(PrimGroupChunk, False, False)
                    Next

                    ' The name comes from the Mesh chunk, not from its StaticWorldMesh parent.
                    Mesh.Name = MeshChunk.Name
                Next

                ' StreamWriter opened on a path replaces any existing file there.
                Using Writer As New StreamWriter(d.FileName)
                    Using XWriter As New XmlTextWriter(Writer)
                        ' Combined with the two lines below, this writes each nesting level as one
                        ' tab.
                        XWriter.Formatting = Formatting.Indented
                        XWriter.Indentation = 1
                        XWriter.IndentChar = vbTab

                        ModelXML.Write(XWriter)
                    End Using
                End Using
            End If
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
End Class
