' Exports the selected model chunks to a Wavefront OBJ file with a companion MTL material file,
' and adds RenderStatus chunks to meshes that lack one. Each export tool follows the same path. It
' shows a save dialog, then gathers meshes into one Model through ConvertToOBJ, then writes the
' OBJ through SaveOBJ. Last, it writes one MTL entry for each material name that resolves to a
' shader chunk. The export tools differ only in which meshes they gather and in the chunk they
' pass as the starting point for the shader lookup. MTLLib must be set before SaveOBJ, so that the
' OBJ file names its material library.
Imports System.Globalization

Class ExportModelTool
    Inherits ModelTool

    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        Return "Export Model OBJ..."
    End Function

    Public Overrides Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer)
        Dim ChunkName As String
        ' IsAssignableFrom also accepts subclasses of NamedChunk. A chunk with no name leaves the
        ' dialog's file name blank.
        If GetType(Pure3D.NamedChunk).IsAssignableFrom(Chunk2.GetType()) Then
            ChunkName = DirectCast(Chunk2, Pure3D.NamedChunk).Name
        Else
            ChunkName = Nothing
        End If

        Using Dialogue As New SaveFileDialog()
            If ChunkName IsNot Nothing Then Dialogue.FileName = ChunkName
            Dialogue.DefaultExt = "obj"
            Dialogue.RestoreDirectory = True
            Dialogue.Filter = "OBJ File (*.obj)|*.obj"
            If ShowFileDialogue(Dialogue, Nothing) = DialogResult.OK Then
                'Export
                Dim Mdl As New Model()
                ' OldPrimGroupChunk is tested first and exported under the single material name
                ' "default". Otherwise a MeshChunk is converted directly. Any other chunk falls
                ' back to a Mesh-typed child found through GetChildOfType.
                If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk2.GetType()) Then
                    DirectCast(Chunk2, Pure3D.OldPrimGroupChunk).ConvertToOBJ(Mdl, New String() {"default"})
                ElseIf GetType(Pure3D.MeshChunk).IsAssignableFrom(Chunk2.GetType()) Then
                    DirectCast(Chunk2, Pure3D.MeshChunk).ConvertToOBJ(Mdl)
                Else
                    Chunk2.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, False).ConvertToOBJ(Mdl)
                End If
                If Dialogue.FilterIndex = 2 Then
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "TODO!: This", Nothing, False, False)
                Else
                    ' The MTL file sits beside the OBJ file with the same base name, so "car.obj"
                    ' gives "car.mtl". Only the bare file name goes into MTLLib, so the OBJ refers
                    ' to the library relative to its own folder.
                    Dim MTLFileName As String = IO.Path.ChangeExtension(Dialogue.FileName, "mtl")
                    Mdl.MTLLib = IO.Path.GetFileName(MTLFileName)
                    Mdl.SaveOBJ(Dialogue.FileName)
                    ' False overwrites any existing MTL file. Encoding.Default writes the names in
                    ' the system's default code page.
                    Using Writer As New IO.StreamWriter(MTLFileName, False, System.Text.Encoding.Default)
                        Dim Materials() As String = Mdl.GetMaterials(False)
                        For Each Mat As String In Materials
                            ' The shader is found by the material's name, with the lookup starting
                            ' from Chunk2. A name with no matching shader writes nothing, so its
                            ' material stays undefined in the MTL file.
                            Dim MTL As Pure3D.ShaderChunk = References.GetReferencedChunk(Of Pure3D.ShaderChunk)(Chunk2, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Shader}, Mat)
                            If MTL IsNot Nothing Then
                                ' A missing TEX parameter gives an empty string, which means no
                                ' map_Kd line. A missing DIFF parameter gives white, which writes
                                ' "Kd 1 1 1".
                                Dim TEXTparam As String = MTL.GetTextureParam("TEX", "")
                                Dim DIFFparam As System.Drawing.Color = MTL.GetColourParam("DIFF", Drawing.Color.White)
                                Writer.WriteLine("newmtl " & Mat)
                                ' Each byte channel is scaled to the range 0 to 1, so R=128 gives
                                ' 0.5019607843137255. The invariant culture keeps the decimal
                                ' point as "." whatever the user's locale.
                                Writer.WriteLine("Kd " & (DIFFparam.R / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.G / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.B / 255.0).ToString(CultureInfo.InvariantCulture))
                                ' The texture parameter plus ".png" becomes the diffuse map file,
                                ' so "brick" gives "map_Kd brick.png".
                                If Not TEXTparam = "" Then Writer.WriteLine("map_Kd " & TEXTparam & ".png")
                            End If
                        Next
                    End Using
                End If
            End If
        End Using
    End Sub

End Class

''' <summary>
''' Walks the chunk tree and attaches a RenderStatus chunk to each Mesh chunk that has no
''' RenderStatus child.
''' </summary>
Class AddMissingRenderStatusChunksTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Add Missing " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.RenderStatus) & " Chunks"
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function

    ''' <summary>
    ''' A Mesh chunk ends its branch of the search, so meshes nested inside a mesh are not visited.
    ''' The search returns True at the first mesh that has no RenderStatus child.
    ''' </summary>
    Private Function HasMeshesWithoutRenderStatusChunks(ByVal Chunk As Pure3D.Chunk) As Boolean
        If Chunk.Type = Pure3D.Chunk.Types.Mesh Then
            Return Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.RenderStatus, False) Is Nothing
        Else
            For Each ChildChunk As Pure3D.Chunk In Chunk.Children
                If HasMeshesWithoutRenderStatusChunks(ChildChunk) Then Return True
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Availability depends on there being work to do, so the tool stops being offered once every
    ''' reachable mesh has a RenderStatus child.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        Else
            Return HasMeshesWithoutRenderStatusChunks(Chunk2)
        End If
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Private Sub AddMissingRenderStatusChunks(ByVal Chunk As Pure3D.Chunk)
        If Chunk.Type = Pure3D.Chunk.Types.Mesh Then
            If Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.RenderStatus, False) Is Nothing Then
                ' A new RenderStatus chunk is built for the mesh's file, with 1UI passed to the
                ' constructor as given.
                Dim NewRenderStatusChunk As New Pure3D.RenderStatusChunk(Chunk.File, 1UI)
                ' The mesh is passed as the parent, with -1 as the position and Create as the
                ' change reason.
                NewRenderStatusChunk.Add(Chunk, -1, Pure3D.ChangeReasons.Create)
            End If
        Else
            ' This recursion mirrors HasMeshesWithoutRenderStatusChunks. When IsAvailable returns
            ' True, this adds at least one chunk.
            For Each ChildChunk As Pure3D.Chunk In Chunk.Children
                AddMissingRenderStatusChunks(ChildChunk)
            Next
        End If
    End Sub

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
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

''' <summary>
''' Merges the mesh of every StaticWorldMesh chunk found under the selection into a single OBJ and
''' MTL pair.
''' </summary>
Class ExportAllStaticWorldMeshModelsTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Export All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.StaticWorldMesh) & " Models OBJ..."
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' The tool is unavailable whenever InContextMenu is True.
        If InContextMenu Then Return False
        ' OnClick makes this same GetChildrenOfType call with the flag True, so the set that makes
        ' the tool available is the set it exports.
        Return (Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.StaticWorldMesh, True).Length > 0)
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using Dialogue As New SaveFileDialog()
            Dialogue.DefaultExt = "obj"
            Dialogue.RestoreDirectory = True
            Dialogue.Filter = "OBJ File (*.obj)|*.obj"
            If ShowFileDialogue(Dialogue, Nothing) = DialogResult.OK Then
                'Export
                Dim Mdl As New Model()
                ' Every world mesh goes into the same Model, so their geometry and material names
                ' end up in one OBJ file. The first Mesh-typed child of each StaticWorldMesh is
                ' the one converted.
                For Each StaticWorldMesh As Pure3D.Chunk In Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.StaticWorldMesh, True)
                    StaticWorldMesh.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, False).ConvertToOBJ(Mdl)
                Next
                If Dialogue.FilterIndex = 2 Then
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "TODO!: This", Nothing, False, False)
                Else
                    Dim MTLFileName As String = IO.Path.ChangeExtension(Dialogue.FileName, "mtl")
                    Mdl.MTLLib = IO.Path.GetFileName(MTLFileName)
                    Mdl.SaveOBJ(Dialogue.FileName)
                    Using Writer As New IO.StreamWriter(MTLFileName, False, System.Text.Encoding.Default)
                        Dim Materials() As String = Mdl.GetMaterials(False)
                        For Each Mat As String In Materials
                            ' Nothing is passed as the starting chunk, unlike ExportModelTool,
                            ' which starts the shader lookup from the selected chunk.
                            Dim MTL As Pure3D.ShaderChunk = References.GetReferencedChunk(Of Pure3D.ShaderChunk)(Nothing, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Shader}, Mat)
                            If MTL IsNot Nothing Then
                                Dim TEXTparam As String = MTL.GetTextureParam("TEX", "")
                                Dim DIFFparam As System.Drawing.Color = MTL.GetColourParam("DIFF", Drawing.Color.White)
                                Writer.WriteLine("newmtl " & Mat)
                                Writer.WriteLine("Kd " & (DIFFparam.R / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.G / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.B / 255.0).ToString(CultureInfo.InvariantCulture))
                                If Not TEXTparam = "" Then Writer.WriteLine("map_Kd " & TEXTparam & ".png")
                            End If
                        Next
                    End Using
                End If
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

''' <summary>
''' Exports into one OBJ every direct child Mesh chunk whose name Util.IsRoadRageWorldMesh accepts.
''' </summary>
Class ExportAllRoadRageWorldModelsTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Export All Road Rage World Models..."
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False
        For Each ChildChunk As Pure3D.Chunk In Chunk2.Children
            ' IsType checks both the chunk type and the .NET class, so the DirectCast below cannot
            ' fail. Only direct children are scanned, not deeper descendants.
            If ChildChunk.IsType(Pure3D.Chunk.Types.Mesh, GetType(Pure3D.MeshChunk)) Then
                If Util.IsRoadRageWorldMesh(DirectCast(ChildChunk, Pure3D.MeshChunk).Name) Then Return True
            End If
        Next
        Return False
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using Dialogue As New SaveFileDialog()
            Dialogue.DefaultExt = "obj"
            Dialogue.RestoreDirectory = True
            Dialogue.Filter = "OBJ File (*.obj)|*.obj"
            If ShowFileDialogue(Dialogue, Nothing) = DialogResult.OK Then
                'Export
                Dim Mdl As New Model()
                ' The filter here matches IsAvailable's filter, so the meshes exported are those
                ' that made the tool available.
                For Each ChildChunk As Pure3D.Chunk In Chunk2.Children
                    If ChildChunk.IsType(Pure3D.Chunk.Types.Mesh, GetType(Pure3D.MeshChunk)) Then
                        Dim Mesh As Pure3D.MeshChunk = DirectCast(ChildChunk, Pure3D.MeshChunk)
                        If Util.IsRoadRageWorldMesh(Mesh.Name) Then Mesh.ConvertToOBJ(Mdl)
                    End If
                Next
                If Dialogue.FilterIndex = 2 Then
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "TODO!: This", Nothing, False, False)
                Else
                    Dim MTLFileName As String = IO.Path.ChangeExtension(Dialogue.FileName, "mtl")
                    Mdl.MTLLib = IO.Path.GetFileName(MTLFileName)
                    Mdl.SaveOBJ(Dialogue.FileName)
                    Using Writer As New IO.StreamWriter(MTLFileName, False, System.Text.Encoding.Default)
                        Dim Materials() As String = Mdl.GetMaterials(False)
                        For Each Mat As String In Materials
                            Dim MTL As Pure3D.ShaderChunk = References.GetReferencedChunk(Of Pure3D.ShaderChunk)(Nothing, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Shader}, Mat)
                            If MTL IsNot Nothing Then
                                Dim TEXTparam As String = MTL.GetTextureParam("TEX", "")
                                Dim DIFFparam As System.Drawing.Color = MTL.GetColourParam("DIFF", Drawing.Color.White)
                                Writer.WriteLine("newmtl " & Mat)
                                Writer.WriteLine("Kd " & (DIFFparam.R / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.G / 255.0).ToString(CultureInfo.InvariantCulture) & " " & (DIFFparam.B / 255.0).ToString(CultureInfo.InvariantCulture))
                                If Not TEXTparam = "" Then Writer.WriteLine("map_Kd " & TEXTparam & ".png")
                            End If
                        Next
                    End Using
                End If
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
