' Provides a base menu tool that replaces a chosen set of top-level children with those read from
' a .p3dxml file. One type predicate, ShouldIncludeRootChunk, does two jobs: it filters which
' roots the read returns, and it picks which existing children are deleted. The steps run in a
' fixed order: read, then delete, then add. A failed read therefore leaves the tree untouched.
Imports DalnoZo.Radical.Pure3D
Imports System.IO

Friend MustInherit Class ImportAllP3DXMLTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType

    ''' <summary>
    ''' The predicate takes a chunk type, not a chunk, so that it can be passed as it stands to
    ''' P3DXML.Import.Read.
    ''' </summary>
    Protected MustOverride Function ShouldIncludeRootChunk(Type As Chunk.Types) As Boolean

    Public Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' Offered only when InContextMenu is False.
        If InContextMenu Then Return False
        Return True
    End Function

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    ''' <summary>
    ''' Gives the insertion index passed to P3DXML.Import.Add. Subclasses may override it to place
    ''' the imported chunks somewhere specific.
    ''' </summary>
    Protected Overridable Function GetIndex(Chunk As Pure3D.Chunk) As Integer
        Return -1
    End Function

    Public Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using d As New OpenFileDialog
            d.DefaultExt = "p3dxml"
            d.RestoreDirectory = True
            d.Filter = "Meldara' Pure3D Editor Pure3D XML Files (*.p3dxml)|*.p3dxml|All Files (*.*)|*.*"
            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                Dim Imported() As Pure3D.Chunk
                ' Read errors are shown in a message box, and the method returns before any child
                ' is deleted.
                Try
                    Imported = P3DXML.Import.Read(d.FileName, Chunk2.File, Nothing, False, AddressOf Me.ShouldIncludeRootChunk)
                Catch ex As Exception
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                    Exit Sub
                End Try
                Dim i = 0
                ' The index advances only when a child is kept, because each deletion shifts the
                ' next child into slot i. For example, with children [A included, B kept, C
                ' included], A is deleted at 0, B then sits at 0 and is kept, i becomes 1, and C
                ' is deleted there.
                Do While i < Chunk2.Children.Count
                    If ShouldIncludeRootChunk(Chunk2.Children(i).Type) Then
                        Util.DeleteChunk(Chunk2.Children(i))
                    Else
                        i += 1
                    End If
                Loop
                ' The imported chunks go in only after the old matching children are gone, so the
                ' chunk never holds both sets at once.
                P3DXML.Import.Add(Imported, Chunk2, GetIndex(Chunk2), False)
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
