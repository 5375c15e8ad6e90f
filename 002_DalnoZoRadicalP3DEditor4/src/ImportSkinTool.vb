' Imports a skin's geometry from an XML file the user picks and replaces the primitive groups of
' the selected skin chunk with it. OnClick loads the file into a Skin, adding the skeleton the
' skin names. It then regroups each mesh's shaders through Skin2 and shows any warnings. All of
' this happens before the chunk is touched, so a failure, a refused shader or a cancelled warning
' leaves it as it was. The other ITool members give a fixed name, the Skin tool type, availability
' for skin chunks and no sub-items.
Partial Friend Class ImportSkinTool
    Implements MainWindow.ITool
    Public Sub New()
    End Sub
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Import Skin"
    End Function
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skin
    End Function
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False
        ' IsAssignableFrom also accepts subclasses of SkinChunk.
        If GetType(Pure3D.SkinChunk).IsAssignableFrom(Chunk2.GetType()) Then Return True
        Return False
    End Function
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Dim Name As String
        ' The chunk's name is offered as the dialog's file name; chunks without a name leave it
        ' blank.
        If GetType(Pure3D.NamedChunk).IsAssignableFrom(Chunk2.GetType()) Then
            Name = DirectCast(Chunk2, Pure3D.NamedChunk).Name
        Else
            Name = Nothing
        End If
        Using FileDialog As New Windows.Forms.OpenFileDialog()
            If Name IsNot Nothing Then FileDialog.FileName = Name
            FileDialog.DefaultExt = "xml"
            FileDialog.RestoreDirectory = True
            FileDialog.Filter = "Meldara' Pure3D Editor Skin XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            If FileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim Document As New Xml.XmlDocument
                ' With no resolver, the document does not fetch external resources such as DTDs
                ' while loading.
                Document.XmlResolver = Nothing
                Dim Skin As New Skin
                Dim SkinChunk As Pure3D.SkinChunk = DirectCast(Chunk2, Pure3D.SkinChunk)
                ' The skeleton is looked up by the skin's SkeletonName among Skeleton chunks; Skin
                ' gets it only when one is found, before Load reads the document.
                Dim SkeletonChunk As Pure3D.SkeletonChunk = References.GetReferencedChunk(Of Pure3D.SkeletonChunk)(Chunk2, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Skeleton}, SkinChunk.SkeletonName)
                If SkeletonChunk IsNot Nothing Then Skin.AddSkeletonChunk(SkeletonChunk)
                Dim Skin2 As New Skin2
                Try
                    Document.Load(FileDialog.FileName)
                    Skin.Load(Document)
                    Dim Warnings As New List(Of String)
                    For Each Mesh As Skin.Mesh In Skin.Meshes
                        If Mesh.UnnamedShader IsNot Nothing Then
                            ' A False from AddShader ends the import at once, without showing the
                            ' collected warnings and before any child is removed.
                            If Not Skin2.AddShader(Mesh.UnnamedShader, Warnings) Then Exit Sub
                        End If
                        For Each Shader As KeyValuePair(Of Skin.Shader, Skin.Mesh.Shader) In Mesh.Shaders
                            If Not Skin2.AddShader(Shader.Value, Warnings) Then Exit Sub
                        Next
                    Next
                    If Warnings.Count > 0 Then
                        Dim Message As String
                        ' One warning is shown by itself; with two or more, a heading line is
                        ' followed by a blank line and one warning per line.
                        If Warnings.Count > 1 Then
                            Message = "The following warnings occurred when attempting to import the skin:" & ControlChars.NewLine
                            For Each Warning As String In Warnings
                                Message &= ControlChars.NewLine & Warning
                            Next
                        Else
                            Message = Warnings(0)
                        End If
                        ' Cancel abandons the import with the chunk unchanged; OK goes on to
                        ' replace the groups.
                        If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OKCancel, Message, Nothing, False, False) = TaskMessage.TaskMessageResult.Cancel Then Exit Sub
                    End If
                Catch ex As Exception
                    ' Any exception from loading, parsing or regrouping is reported by its
                    ' message, and the chunk is left unchanged.
                    TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                    Exit Sub
                End Try
                Dim I As Int32 = 0
                While I < SkinChunk.Children.Count
                    ' The types are matched exactly with Is, so subclasses of these two chunk
                    ' types are kept.
                    If SkinChunk.Children(I).GetType() Is GetType(Pure3D.OldPrimGroupChunk) Or SkinChunk.Children(I).GetType() Is GetType(Pure3D.PrimGroupChunk) Then
                        SkinChunk.Children(I).Remove(Pure3D.ChangeReasons.Delete)
                    Else
                        I += 1
                    End If
                End While
                ' Groups are added in a set order: the unnamed shader's first, then each named
                ' shader's, plain groups before weighted ones.
                If Skin2.UnnamedShader IsNot Nothing Then
                    For Each PrimitiveGroup As Skin2.Shader.PrimitiveGroup In Skin2.UnnamedShader.PrimitiveGroups
                        AddPrimitiveGroup(SkinChunk, Skin2.UnnamedShader, PrimitiveGroup)
                    Next
                    For Each PrimitiveGroup As Skin2.Shader.PrimitiveGroup In Skin2.UnnamedShader.WeightedPrimitiveGroups
                        AddPrimitiveGroup(SkinChunk, Skin2.UnnamedShader, PrimitiveGroup)
                    Next
                End If
                For Each Shader As Skin2.Shader In Skin2.Shaders.Values
                    For Each PrimitiveGroup As Skin2.Shader.PrimitiveGroup In Shader.PrimitiveGroups
                        AddPrimitiveGroup(SkinChunk, Shader, PrimitiveGroup)
                    Next
                    For Each PrimitiveGroup As Skin2.Shader.PrimitiveGroup In Shader.WeightedPrimitiveGroups
                        AddPrimitiveGroup(SkinChunk, Shader, PrimitiveGroup)
                    Next
                Next
                ' Bounds are recomputed once after all groups are added, followed by a single Edit
                ' notification for the whole replacement.
                SkinChunk.UpdateBounds()
                SkinChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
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
