' Rebuilds the StaticWorldMeshes directly under the selected chunk from a model XML file. The file
' is parsed into Model2, and every shader is converted into Model3. Only after all of that
' succeeds are the existing direct StaticWorldMesh children deleted. Then one new StaticWorldMesh
' > Mesh subtree is created for each primitive group. A load error, or an AddShader call returning
' False, leaves the chunk tree exactly as it was.
Imports System.Xml
Imports System.IO
Imports DalnoZo.Radical.Pure3D
Imports System.Runtime.InteropServices
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class ImportAllStaticWorldMeshModelXMLsTool : Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Import All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.StaticWorldMesh) & " Models XML..."
    End Function
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skin
    End Function
    ''' <summary>
    ''' Hidden when InContextMenu is True, otherwise always offered, even when there is nothing to
    ''' replace.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False

        Return True
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    ''' <summary>
    ''' Builds a complete StaticWorldMesh &gt; Mesh &gt; RenderStatus subtree for one primitive
    ''' group and appends it to Chunk. Both new chunks take the shader's source name, so a shader
    ''' with several groups produces several StaticWorldMeshes with the same name.
    ''' </summary>
    Private Sub AddStaticWorldMesh(ByVal Chunk As Pure3D.Chunk, ByVal Shader As Model3.Shader, ByVal PrimitiveGroup As Model3.Shader.PrimitiveGroup, ByVal NonOld As Boolean)
        Dim BSP1 As UInteger = 0
        ' The shader is searched for by name at any depth below Chunk. If it is not found, BSP1
        ' stays 0.
        Dim ShaderChunk As ShaderChunk = Chunk.GetChildOfType(Of ShaderChunk)(Pure3D.Chunk.Types.Shader, Shader.SourceShader.Name, True)
        If ShaderChunk IsNot Nothing Then
            ' Any nonzero BLMD value sets BSP1 to 1; a missing BLMD parameter counts as 0. For
            ' example, BLMD 2 gives BSP1 = 1, and BLMD 0 gives BSP1 = 0.
            If ShaderChunk.GetIntParam("BLMD", 0) <> 0 Then BSP1 = 1
        End If

        Dim StaticWorldMeshChunk As New Pure3D.StaticWorldMeshChunk(Chunk.File, Shader.SourceShader.Name, 0, BSP1)

        Dim MeshChunk As New MeshChunk(Chunk.File, Shader.SourceShader.Name, 0)
        ' The geometry is added before UpdateBounds so that the computed bounds cover it.
        ImportModelXMLTool.AddPrimitiveGroup(MeshChunk, Shader, PrimitiveGroup, NonOld, -1)
        MeshChunk.UpdateBounds(-1)

        ' The RenderStatus chunk is created only after the bounds are computed. That is why
        ' UpdateBounds above receives -1: there is no RenderStatus index in the mesh yet.
        Dim RenderStatusChunk As New RenderStatusChunk(Chunk.File, 1)
        RenderStatusChunk.Add(MeshChunk, -1, ChangeReasons.Create)

        ' Attachment runs from the inside out: Mesh goes into StaticWorldMesh, and only then does
        ' StaticWorldMesh go into Chunk. The subtree is therefore complete before it enters the
        ' document.
        MeshChunk.Add(StaticWorldMeshChunk, -1, ChangeReasons.Create)
        StaticWorldMeshChunk.Add(Chunk, -1, ChangeReasons.Create)
    End Sub
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
       Using d As New OpenFileDialog
            d.DefaultExt = "xml"
            d.RestoreDirectory = True
            d.Filter = "Meldara' Pure3D Editor Model XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            If ShowFileDialogue(d, Nothing) = Windows.Forms.DialogResult.OK Then
                Dim XDocument As New XmlDocument

                Dim Model2 As New Model2
                Dim IsSkin As Boolean = False
                Dim Model3 As New Model3
                ' The same NonOld value goes to every AddShader and AddStaticWorldMesh call, so
                ' all created groups use one form.
                Dim NonOld As Boolean = False
                Try
                    XDocument.Load(d.FileName)
                    Model2.Load(XDocument, IsSkin, False, False)

                    ' These meshes are not skins, so AddShader checks no matrices and needs no warning list.
                    Dim Warnings As List(Of String) = Nothing
                    For Each Mesh As Model2.Mesh In Model2.Meshes
                        If Mesh.UnnamedShader IsNot Nothing Then
                            ' Exit Sub here leaves before the deletion loop below runs, so a
                            ' rejected shader changes nothing in the tree.
                            If Not Model3.AddShader(Mesh.UnnamedShader, Warnings, IsSkin, NonOld) Then Exit Sub
                        End If
                        For Each Shader As KeyValuePair(Of String, Model2.Mesh.Shader) In Mesh.Shaders
                            If Not Model3.AddShader(Shader.Value, Warnings, IsSkin, NonOld) Then Exit Sub
                        Next
                    Next
                Catch ex As Exception
                    ' Any exception from loading, parsing or conversion is reported and the import
                    ' stops, with no chunk deleted or added.
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                    Exit Sub
                End Try

                ' Only direct children are removed. ChildIndex advances only when nothing was deleted,
                ' because a deletion shifts the later children down. This relies on DeleteChunk
                ' taking the child out of Children.
                Dim ChildIndex As Integer = 0
                While ChildIndex < Chunk2.Children.Count
                    If Chunk2.Children(ChildIndex).Type = Pure3D.Chunk.Types.StaticWorldMesh Then
                        DeleteChunk(Chunk2.Children(ChildIndex))
                    Else
                        ChildIndex += 1
                    End If
                End While

                ' Groups are added in this order: UnnamedShader first, then each named shader in
                ' dictionary order. Within each shader, PrimitiveGroups come before
                ' WeightedPrimitiveGroups.
                If Model3.UnnamedShader IsNot Nothing Then
                    For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Model3.UnnamedShader.PrimitiveGroups
                        AddStaticWorldMesh(Chunk2, Model3.UnnamedShader, PrimitiveGroup, NonOld)
                    Next
                    For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Model3.UnnamedShader.WeightedPrimitiveGroups
                        AddStaticWorldMesh(Chunk2, Model3.UnnamedShader, PrimitiveGroup, NonOld)
                    Next
                End If

                ' Named shaders follow the unnamed one, and each group of each shader becomes a
                ' separate StaticWorldMesh under Chunk2.
                For Each Shader As Model3.Shader In Model3.Shaders.Values
                    For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Shader.PrimitiveGroups
                        AddStaticWorldMesh(Chunk2, Shader, PrimitiveGroup, NonOld)
                    Next
                    For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Shader.WeightedPrimitiveGroups
                        AddStaticWorldMesh(Chunk2, Shader, PrimitiveGroup, NonOld)
                    Next
                Next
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
