' Character tools act on the characters that Util.LoadCharacters finds under the selected chunk.
' CharacterTool adapts the MainWindow.ITool menu interface to a per-character action. With more
' than one character it offers one sub-item per character. A click maps the chosen sub-item back
' to a Character and passes it to the abstract OnClick overload. RenameCharacterTool uses this to
' rename a character's skeleton, composite drawable and multi-controller, then scans the root's
' direct children and repoints the kinds of reference it checks from the old name to the new one.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo

Friend MustInherit Class CharacterTool
    Implements MainWindow.ITool

    Public MustOverride Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
    Public MustOverride Sub OnClick(ByVal Chunk As Pure3D.Chunk, ByVal Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character)

    ''' <summary>
    ''' Hidden in context menus. Otherwise it is shown only when at least one loaded character
    ''' passes the per-character IsAvailable overload, so zero characters gives False.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then
            Return False
        End If

        For Each Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character In DalnoZo.Radical.Simpsons.HitAndRun.Util.LoadCharacters(Chunk2)
            If IsAvailable(Character) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Per-character filter that subclasses may override; the base accepts every character.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' SubItemIndex is -1 when no sub-items were offered, which GetSubItemNames does for a single
    ''' character, so -1 maps to the first character. Characters are reloaded here rather than kept,
    ''' so the index relies on LoadCharacters returning the same order as when the sub-item names
    ''' were built.
    ''' </summary>
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Dim Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character = DalnoZo.Radical.Simpsons.HitAndRun.Util.LoadCharacters(Chunk2)(If(SubItemIndex = -1, 0, SubItemIndex))
        OnClick(Chunk2, Character)
    End Sub

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Character
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for zero or one character, so the tool shows as a single item. With two or
    ''' more characters, each name gets a trailing "...".
    ''' </summary>
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Dim Characters As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character() = DalnoZo.Radical.Simpsons.HitAndRun.Util.LoadCharacters(Chunk2)

        If Characters.Count() > 1 Then
            Dim Names As New List(Of String)
            For Each Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character In Characters
                Names.Add(Character.Name & "...")
            Next
            Return Names.ToArray()
        Else
            Return Nothing
        End If
    End Function

    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class

Friend Class RenameCharacterTool
    Inherits CharacterTool

    ''' <summary>
    ''' Renames drawables among RootChunk's direct children only; nested branches are not visited. A
    ''' drawable's own name and its DrawableName reference are checked separately, so one node can
    ''' have both changed.
    ''' </summary>
    Public Sub UpdateScenegraph(ByVal RootChunk As Chunk, ByVal OldName As String, ByVal NewName As String)
        Dim sdc As OldScenegraphDrawableChunk

        For Each sdc2 As Chunk In RootChunk.Children
            If sdc2.IsType(Chunk.Types.OldScenegraphDrawable, GetType(OldScenegraphDrawableChunk)) Then
                sdc = CType(sdc2, OldScenegraphDrawableChunk)
                If sdc.Name = OldName Then
                    sdc.SetName(NewName, ChangeReasons.Edit)
                End If
                If sdc.DrawableName = OldName Then
                    sdc.DrawableName = NewName
                    sdc.OnDataChanged(ChangeReasons.Edit)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans Root's direct children for references to the old name. Composite drawables and skins
    ''' are matched by SkeletonName, frame controllers by HierarchyName only when Type2 is "PTRN",
    ''' and scenegraphs through their root branch.
    ''' </summary>
    Public Sub UpdateRoot(ByVal Root As Chunk, ByVal OldName As String, ByVal NewName As String)
        Dim hc As CompositeDrawableChunk
        Dim sc As SkinChunk
        Dim fc As OldFrameControllerChunk

        For Each Child As Chunk In Root.Children
            If Child.IsType(Chunk.Types.CompositeDrawable, GetType(CompositeDrawableChunk)) Then
                hc = CType(Child, CompositeDrawableChunk)
                If hc.SkeletonName = OldName Then
                    hc.SkeletonName = NewName
                    hc.OnDataChanged(ChangeReasons.Edit)
                End If
            ElseIf Child.IsType(Chunk.Types.Skin, GetType(SkinChunk)) Then
                sc = CType(Child, SkinChunk)
                If sc.SkeletonName = OldName Then
                    sc.SkeletonName = NewName
                    sc.OnDataChanged(ChangeReasons.Edit)
                End If
            ElseIf Child.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then
                fc = CType(Child, OldFrameControllerChunk)
                If fc.Type2 = "PTRN" AndAlso _
                    fc.HierarchyName = OldName Then
                    fc.HierarchyName = NewName
                    fc.OnDataChanged(ChangeReasons.Edit)
                End If

#Region "OldScenegraphDrawables"
            ElseIf Child.Type = Chunk.Types.Scenegraph Then
                ' Steps from the scenegraph to its OldScenegraphRoot child, then to the branch
                ' named "root". Only the drawables directly under that branch are updated.
                Dim RootBranch As OldScenegraphBranchChunk = Child.GetChildOfType(Of Chunk)(Chunk.Types.OldScenegraphRoot, False).GetChildOfType(Of OldScenegraphBranchChunk)(Chunk.Types.OldScenegraphBranch, "root", False)
                UpdateScenegraph(RootBranch, OldName, NewName)
#End Region
            End If
        Next
    End Sub

    ''' <summary>
    ''' With exactly one character the click opens the rename dialog directly, hence the ellipsis
    ''' here. Otherwise the ellipsis is on each sub-item name instead.
    ''' </summary>
    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        If DalnoZo.Radical.Simpsons.HitAndRun.Util.LoadCharacters(Chunk2).Length = 1 Then
            Return "Rename Character..."
        Else
            Return "Rename Character"
        End If
    End Function

    Public Overrides Sub OnClick(ByVal Chunk As Chunk, ByVal Character As DalnoZo.Radical.Simpsons.HitAndRun.Util.Character)
        Dim OldName As String = Character.Name

        Using rcw As New RenameCarWindow
            rcw.Text = "Rename"
            ' &H7FFF allows names of up to 32767 characters.
            rcw.TextBox1.MaxLength = &H7FFF
            rcw.TextBox1.Text = OldName

            If rcw.ShowDialog = DialogResult.OK Then
                Dim NewName As String = rcw.TextBox1.Text
                ' Nothing changes unless the dialog returns OK. Example: renaming to "homer" sets
                ' the skeleton and multi-controller to "homer" and the composite drawable to
                ' "homer_h". Each part is skipped when the character lacks it.
                Character.Name = NewName
                If Character.SkeletonChunk IsNot Nothing Then Character.SkeletonChunk.SetName(NewName, ChangeReasons.Edit)
                If Character.CompositeDrawableChunk IsNot Nothing Then Character.CompositeDrawableChunk.SetName(NewName & "_h", ChangeReasons.Edit)
                If Character.MultiControllerChunk IsNot Nothing Then Character.MultiControllerChunk.SetName(NewName, ChangeReasons.Edit)

                ' OldName was captured before Character.Name changed, so references still holding
                ' it can be found and repointed.
                UpdateRoot(Chunk, OldName, NewName)
            End If
        End Using
    End Sub
End Class
