' Renames one pickup, chosen by PickupTool from the submenu index or as the first pickup. It sets
' the pickup's Name, renames its composite drawable, and renames its multi-controller to the new
' name plus "_controller". It then scans the selected chunk's direct children and replaces the old
' name in the root scenegraph branch and in PTRN frame controllers.
Imports DalnoZo.Radical.Pure3D
Imports System.Runtime.InteropServices
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class RenamePickupTool : Inherits PickupTool
    ''' <summary>
    ''' Only direct children of the given branch are visited. Name and DrawableName are compared
    ''' separately, so either one, or both, can be replaced on the same drawable.
    ''' </summary>
    Public Sub UpdateScenegraph(ByVal RootChunk As Chunk, ByVal OldName As String, ByVal NewName As String)
        For Each Chunk As Chunk In RootChunk.Children
            If Chunk.IsType(Chunk.Types.OldScenegraphDrawable, GetType(OldScenegraphDrawableChunk)) Then
                Dim OldScenegraphDrawableChunk As OldScenegraphDrawableChunk = Chunk
                If OldScenegraphDrawableChunk.Name = OldName Then
                    OldScenegraphDrawableChunk.SetName(NewName, ChangeReasons.Edit)
                End If
                If OldScenegraphDrawableChunk.DrawableName = OldName Then
                    OldScenegraphDrawableChunk.DrawableName = NewName
                    OldScenegraphDrawableChunk.OnDataChanged(ChangeReasons.Edit)
                End If
            End If
        Next
    End Sub
    Public Sub UpdateRoot(ByVal Root As Chunk, ByVal OldName As String, ByVal NewName As String)
        For Each Chunk As Chunk In Root.Children
            If Chunk.Type = Chunk.Types.Scenegraph Then
                ' Follows the path Scenegraph > OldScenegraphRoot > the OldScenegraphBranch named
                ' "root", each step looking only at direct children.
                Dim OldScenegraphBranchChunk As OldScenegraphBranchChunk = Chunk.GetChildOfType(Of Chunk)(Chunk.Types.OldScenegraphRoot, False).GetChildOfType(Of OldScenegraphBranchChunk)(Chunk.Types.OldScenegraphBranch, "root", False)
                UpdateScenegraph(OldScenegraphBranchChunk, OldName, NewName)
            ElseIf Chunk.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then
                Dim OldFrameControllerChunk As OldFrameControllerChunk = Chunk
                ' Only frame controllers whose Type2 is "PTRN" have their HierarchyName compared
                ' and replaced.
                If OldFrameControllerChunk.Type2 = "PTRN" Then
                    If OldFrameControllerChunk.HierarchyName = OldName Then
                        OldFrameControllerChunk.HierarchyName = NewName
                        OldFrameControllerChunk.OnDataChanged(ChangeReasons.Edit)
                    End If
                End If
            End If
        Next
    End Sub
    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        ' The label ends in "..." only when there is exactly one pickup. With two or more, the
        ' submenu entries carry the "..." instead.
        If Simpsons.HitAndRun.Util.LoadPickups(Chunk2).Length <> 1 Then Return "Rename"
        Return "Rename..."
    End Function
    Public Overrides Sub OnClick(ByVal Chunk As Chunk, ByVal Pickup As Simpsons.HitAndRun.Util.Pickup)
        ' The old name is captured before Pickup.Name changes, because UpdateRoot needs it to find
        ' the matching references.
        Dim Name As String = Pickup.Name
        Using d As New RenameCarWindow
            d.Text = "Rename"
            ' This allows names of up to 32767 characters.
            d.TextBox1.MaxLength = Short.MaxValue
            d.TextBox1.Text = Name
            If d.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim NewName As String = d.TextBox1.Text
                Pickup.Name = NewName
                Pickup.CompositeDrawableChunk.SetName(NewName, ChangeReasons.Edit)
                ' For example, renaming to "coin" sets the controller's name to "coin_controller".
                Pickup.MultiControllerChunk.SetName(NewName & "_controller", ChangeReasons.Edit)
                UpdateRoot(Chunk, Name, NewName)
            End If
        End Using
    End Sub
End Class
