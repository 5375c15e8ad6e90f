' Provides a base menu tool that writes a chunk tree to a .p3dxml file, with each subclass
' choosing which top-level children go into it. The tool is offered only outside the context menu,
' and only when at least one direct child of the chunk passes ShouldIncludeRootChunk. On click it
' asks for a path and hands the chunk to P3DXML.Export.Write with a filter built from that same
' test.
Imports DalnoZo.Radical.Pure3D
Imports System.IO

Friend MustInherit Class ExportAllP3DXMLTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType

    ''' <summary>
    ''' Subclasses decide here which top-level children are included. IsAvailable and OnClick share
    ''' this one test, so the menu entry appears only when at least one child would be tested and
    ''' kept.
    ''' </summary>
    Protected MustOverride Function ShouldIncludeRootChunk(Chunk As Chunk) As Boolean

    Public Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False
        ' Returns True at the first child that passes the test, so a chunk with no children, or
        ' with none that pass, hides the tool.
        For Each Child In Chunk2.Children
            If ShouldIncludeRootChunk(Child) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using d As New SaveFileDialog
            d.DefaultExt = "p3dxml"
            d.Filter = "Meldara' Pure3D Editor Pure3D XML File (*.p3dxml)|*.p3dxml"
            d.RestoreDirectory = True
            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                ' A child whose parent has its own parent sits below the top level and is always
                ' kept. Only children of a parentless chunk are put to ShouldIncludeRootChunk, so
                ' nested data under a kept child is never filtered out.
                P3DXML.Export.Write(Chunk2, d.FileName, MainWindow.XMLDefaultEditorVersion, True, Function(Child) If(Child.ParentChunk.ParentChunk IsNot Nothing, True, ShouldIncludeRootChunk(Child)))
            End If
        End Using
    End Sub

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
