''' <summary>
''' Opens the system file browser with the loaded file selected, and labels the entry by Windows
''' version. The tool is offered only on a root chunk whose file has a path, so OnClick can pass
''' that path on without checking it. The other ITool members return fixed values.
''' </summary>
Friend Class ShowInExplorerTool : Implements MainWindow.ITool

    Public Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        ' Windows versions from 6.2 onward use the "File Explorer" label, and earlier ones use
        ' "Windows Explorer".
        Return "Show In " & If(Environment.OSVersion.Version >= New Version(6, 2), "File Explorer", "Windows Explorer")
    End Function

    Public Overridable Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' Only the root chunk represents the whole file on disk, so child chunks never show the
        ' entry.
        If Not Chunk2.IsRoot Then
            Return False
        End If

        ' The file's Tag is cast to MainWindow.LoadedFile. A Nothing path hides the tool.
        If DirectCast(Chunk2.File.Tag, MainWindow.LoadedFile).Path Is Nothing Then
            Return False
        End If

        Return True
    End Function

    Public Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Util.OpenFolderAndSelectItems(DirectCast(Chunk2.File.Tag, MainWindow.LoadedFile).Path)
    End Sub

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Miscellaneous
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class
