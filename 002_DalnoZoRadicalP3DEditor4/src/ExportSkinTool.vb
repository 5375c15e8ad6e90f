''' <summary>
''' Exports a skin chunk, or one old prim group inside a skin, to an indented XML file chosen
''' through a save dialog. IsAvailable limits the tool to those two chunk shapes, and OnClick relies
''' on that when it casts without further checks. OnClick builds a Skin holding one Mesh from the
''' chosen prim groups, attaches the skeleton found by name, then writes the XML. The other
''' interface members report no sub-items, no shortcut, never ticked and always enabled.
''' </summary>
Friend Class ExportSkinTool
    Implements MainWindow.ITool
    Public Sub New()
    End Sub
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Export Skin"
    End Function
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skin
    End Function
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False
        If GetType(Pure3D.SkinChunk).IsAssignableFrom(Chunk2.GetType()) Then Return True
        ' A prim group qualifies only when its parent is a skin chunk, because OnClick casts
        ' ParentChunk to SkinChunk for such a group.
        If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk2.GetType()) AndAlso GetType(Pure3D.SkinChunk).IsAssignableFrom(Chunk2.ParentChunk.GetType()) Then Return True
        Return False
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Dim Name As String
        ' Only named chunks give the dialog a suggested file name; for any other chunk the name
        ' field starts empty.
        If GetType(Pure3D.NamedChunk).IsAssignableFrom(Chunk2.GetType()) Then
            Name = DirectCast(Chunk2, Pure3D.NamedChunk).Name
        Else
            Name = Nothing
        End If
        Using FileDialog As New SaveFileDialog()
            If Name IsNot Nothing Then FileDialog.FileName = Name
            FileDialog.DefaultExt = "xml"
            FileDialog.RestoreDirectory = True
            FileDialog.Filter = "Meldara' Pure3D Editor Skin XML File (*.xml)|*.xml"
            If FileDialog.ShowDialog() = DialogResult.OK Then
                Dim Skin As New Skin
                Dim Mesh As New Skin.Mesh(Skin)
                ' The export always holds exactly one mesh: a single prim group when that was
                ' clicked, otherwise every prim group of the skin.
                Skin.Meshes.Add(Mesh)
                Dim SkinChunk As Pure3D.SkinChunk
                ' The prim-group case is tested first; the other branch assumes the chunk is a
                ' SkinChunk, as IsAvailable ensures.
                If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk2.GetType) Then
                    Dim OldPrimGroup As Pure3D.OldPrimGroupChunk = DirectCast(Chunk2, Pure3D.OldPrimGroupChunk)
                    Mesh.AddOldPrimGroupChunk(OldPrimGroup)
                    SkinChunk = DirectCast(OldPrimGroup.ParentChunk, Pure3D.SkinChunk)
                Else
                    SkinChunk = DirectCast(Chunk2, Pure3D.SkinChunk)
                    For Each OldPrimGroup As Pure3D.OldPrimGroupChunk In SkinChunk.GetOldPrimGroups()
                        Mesh.AddOldPrimGroupChunk(OldPrimGroup)
                    Next
                End If
                ' The mesh takes the skin chunk's name even when only one of its prim groups is
                ' exported.
                Mesh.Name = SkinChunk.Name
                Skin.SkeletonName = SkinChunk.SkeletonName
                ' The skeleton is looked up from the clicked chunk by the skin's SkeletonName
                ' among Skeleton chunks; if none is found, SkeletonName is still written but no
                ' skeleton data is added.
                Dim SkeletonChunk As Pure3D.SkeletonChunk = References.GetReferencedChunk(Of Pure3D.SkeletonChunk)(Chunk2, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Skeleton}, SkinChunk.SkeletonName)
                If SkeletonChunk IsNot Nothing Then Skin.AddSkeletonChunk(SkeletonChunk)
                Using File As New System.IO.StreamWriter(FileDialog.FileName)
                    Using Writer As New Xml.XmlTextWriter(File)
                        ' Each nesting level is indented by one tab character.
                        Writer.Formatting = Xml.Formatting.Indented
                        Writer.Indentation = 1
                        Writer.IndentChar = ControlChars.Tab
                        Skin.Write(Writer)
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
