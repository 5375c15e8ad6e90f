' Provides tools that act on a selected skeleton chunk of either kind, Skeleton or Skeleton2.
' CreateSkeletonChunk is shared by all three tools. It builds a fresh skeleton of the requested
' kind with the same name and joints. Converting replaces the selected chunk with that copy.
' Importing reads skeletons of the other kind from a .p3dxml file, rebuilds them as the selected
' kind and swaps them in. Exporting writes a copy of the selected skeleton rebuilt as the other
' kind and leaves the tree unchanged.
Imports DalnoZo.Radical.Pure3D

''' <summary>
''' Handles availability and the fixed ITool answers. Subclasses give only the label and the click
''' action.
''' </summary>
Friend MustInherit Class SkeletonTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skeleton
    End Function

    Public Overridable Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        Else
            ' Both checks must pass, the type code being Skeleton or Skeleton2 and the object
            ' being a SkeletonChunk. This is what lets every subclass DirectCast Chunk2 to
            ' SkeletonChunk.
            If Chunk2.Type = Pure3D.Chunk.Types.Skeleton OrElse Chunk2.Type = Pure3D.Chunk.Types.Skeleton2 Then
                If GetType(SkeletonChunk).IsAssignableFrom(Chunk2.GetType) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class

Friend Class ConvertToSkeletonTool : Inherits SkeletonTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        ' The label names the other kind of skeleton.
        Return "Convert To " & MainWindow.GetChunkTypeName(If(Chunk2.Type = Pure3D.Chunk.Types.Skeleton2, Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2))
    End Function

    ''' <summary>
    ''' Builds a new skeleton in the same file and with the same name. It holds one new joint per
    ''' source joint, carrying the joint's name, parent and rest pose, and the source skeleton is
    ''' not changed.
    ''' </summary>
    Public Shared Function CreateSkeletonChunk(SkeletonChunk As SkeletonChunk, Skeleton2 As Boolean) As SkeletonChunk
        Dim n As SkeletonChunk
        If Skeleton2 Then
            n = New Skeleton2Chunk(SkeletonChunk.File, SkeletonChunk.Name, 0, 0)
        Else
            n = New SkeletonChunk(SkeletonChunk.File, SkeletonChunk.Name)
        End If

        ' Joints are appended in the order GetJoints returns them, and each one is cast to
        ' ISkeletonJointChunk to read its shared fields.
        For Each jc In SkeletonChunk.GetJoints
            Dim jc2 = DirectCast(jc, ISkeletonJointChunk)
            Dim p As Chunk
            If Skeleton2 Then
                p = New SkeletonJoint2Chunk(SkeletonChunk.File, jc2.Name, jc2.Parent, jc2.RestPose)
            Else
                p = New SkeletonJointChunk(SkeletonChunk.File, jc2.Name, jc2.Parent, -1, -1, -1, -1, -1, jc2.RestPose)
            End If
            ' Only the plain Skeleton kind gets these extra children on each joint.
            ' n.Children.Count is read before the joint is added, so it equals that joint's
            ' position. For example, the third joint sees a count of 2.
            If n.Type = Chunk.Types.Skeleton Then
                Dim mm As New SkeletonJointMirrorMapChunk(SkeletonChunk.File, n.Children.Count, 1.0F, 1.0F, 1.0F)
                mm.Add(p, -1, ChangeReasons.Create)
                Dim bp As New SkeletonJointBonePreserveChunk(SkeletonChunk.File, 1)
                bp.Add(p, -1, ChangeReasons.Create)
            End If
            ' The joint's own children are attached first, and then the joint is added to the new
            ' skeleton.
            p.Add(n, -1, ChangeReasons.Create)
        Next

        Return n
    End Function

    Public Overrides Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer)
        ' Passing c.Type <> Skeleton2 asks for the opposite kind, so a Skeleton becomes a
        ' Skeleton2 and the reverse.
        Dim c = DirectCast(Chunk2, SkeletonChunk)
        Dim Converted = ConvertToSkeletonTool.CreateSkeletonChunk(c, c.Type <> Pure3D.Chunk.Types.Skeleton2)
        Dim p = c.ParentChunk
        Dim i = p.Children.IndexOf(c)
        ' The copy is inserted right after the original, and then the original is removed, so the
        ' copy ends at the original's position. For example, an original at index 3 puts the copy
        ' at 4, and after the removal the copy is at 3.
        Converted.Add(p, i + 1, ChangeReasons.Create)
        c.Remove(ChangeReasons.Delete)
    End Sub

End Class

Friend Class ImportSkeletonModelXML : Inherits SkeletonTool

    ''' <summary>
    ''' The label names the other kind, which is the kind of skeleton the chosen file is expected to
    ''' hold.
    ''' </summary>
    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Import " & MainWindow.GetChunkTypeName(If(Chunk2.Type = Pure3D.Chunk.Types.Skeleton2, Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2)) & " Model XML"
    End Function

    Public Overrides Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer)
        Using d As New OpenFileDialog
            Dim Selected = DirectCast(Chunk2, SkeletonChunk)
            ' The default file name is the skeleton's name with the .p3dxml extension.
            d.FileName = Selected.Name & ".p3dxml"
            d.DefaultExt = "p3dxml"
            d.RestoreDirectory = True
            d.Filter = "Meldara' Pure3D Editor Pure3D XML Files (*.p3dxml)|*.p3dxml|All Files (*.*)|*.*"

            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                ' The read keeps only roots of the other kind, the one chosen by
                ' Skeleton2. Each root must be a SkeletonChunk, and it is rebuilt through
                ' CreateSkeletonChunk.
                Dim Skeleton2 = Selected.Type = Pure3D.Chunk.Types.Skeleton2
                Dim Chunks() As Pure3D.Chunk
                Try
                    ' Read errors are shown in a message box, and the method returns before the
                    ' tree is changed.
                    Chunks = P3DXML.Import.Read(d.FileName, Selected.File, Nothing, False, Function(Type) Type = If(Skeleton2, Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2))
                Catch ex As Exception
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                    Exit Sub
                End Try
                For j = 0 To Chunks.Length - 1
                    ' Each element is replaced in place with its rebuilt copy, so the array then
                    ' holds skeletons of the selected kind.
                    Chunks(j) = ConvertToSkeletonTool.CreateSkeletonChunk(DirectCast(Chunks(j), SkeletonChunk), Skeleton2)
                Next

                ' The imported skeletons are inserted after the selected one, which is then
                ' removed. A file holding none leaves the selected one in place.
                Dim p = Selected.ParentChunk
                Dim i = p.Children.IndexOf(Selected)
                P3DXML.Import.Add(Chunks, p, i + 1, False)

                If Chunks.Length > 0 Then Selected.Remove(ChangeReasons.Delete)
            End If
        End Using
    End Sub

End Class

Friend Class ExportSkeletonModelXML : Inherits SkeletonTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Export " & MainWindow.GetChunkTypeName(If(Chunk2.Type = Pure3D.Chunk.Types.Skeleton2, Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2)) & " Model XML"
    End Function

    Public Overrides Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer)
        Using d As New SaveFileDialog
            Dim c = DirectCast(Chunk2, SkeletonChunk)
            ' The default file name is the skeleton's name with the .p3dxml extension.
            d.FileName = c.Name & ".p3dxml"
            d.DefaultExt = "p3dxml"
            d.Filter = "Meldara' Pure3D Editor Pure3D XML File (*.p3dxml)|*.p3dxml"
            d.RestoreDirectory = True
            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                ' The rebuilt copy is written with no filter, and the selected chunk in the tree
                ' is left unchanged.
                P3DXML.Export.Write(ConvertToSkeletonTool.CreateSkeletonChunk(c, c.Type <> Pure3D.Chunk.Types.Skeleton2), d.FileName, MainWindow.XMLDefaultEditorVersion, True, Nothing)
            End If
        End Using
    End Sub

End Class
