''' <summary>
''' Lists the chunks of all loaded files that refer to Chunk; choosing one selects it in the main
''' window's tree.
''' </summary>
Friend Class FindReferencesWindow
    Inherits Form

    Public Chunk As Pure3D.Chunk
    Public ReadOnly ListBox1 As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly Referrers As New List(Of Pure3D.Chunk)

    Public Sub New(Chunk As Pure3D.Chunk)
        Me.Chunk = Chunk
        Text = "References to " & MainWindow.GetChunkDisplayName(Chunk)
        ClientSize = New Size(480, 320)
        ShowInTaskbar = False
        Controls.Add(ListBox1)
        AddHandler ListBox1.DoubleClick, AddressOf ListBox1_DoubleClick
        For Each LoadedFile As MainWindow.LoadedFile In My.Forms.MainWindow.LoadedFiles
            AddReferrers(LoadedFile.File.RootChunk)
        Next
        If Referrers.Count = 0 Then ListBox1.Items.Add("(No References)")
    End Sub

    Private Sub AddReferrers(Parent As Pure3D.Chunk)
        For Each Child As Pure3D.Chunk In Parent.Children
            If Child IsNot Chunk AndAlso References.IsReferencedByChunk(Chunk, Child) Then
                Referrers.Add(Child)
                ListBox1.Items.Add(DirectCast(Child.File.Tag, MainWindow.LoadedFile).GetDisplayName(False) & ": " & GetChunkPath(Child))
            End If
            AddReferrers(Child)
        Next
    End Sub

    ''' <summary>
    ''' The display names of the chunk and its parents below the root, e.g. "Shader: a > Shader
    ''' Texture Param".
    ''' </summary>
    Private Shared Function GetChunkPath(Chunk As Pure3D.Chunk) As String
        Dim Path As String = MainWindow.GetChunkDisplayName(Chunk)
        While Not Chunk.ParentChunk.IsRoot
            Chunk = Chunk.ParentChunk
            Path = MainWindow.GetChunkDisplayName(Chunk) & " > " & Path
        End While
        Return Path
    End Function

    Private Sub ListBox1_DoubleClick(sender As Object, e As EventArgs)
        If ListBox1.SelectedIndex < 0 OrElse ListBox1.SelectedIndex >= Referrers.Count Then Return
        My.Forms.MainWindow.SelectChunk(Referrers(ListBox1.SelectedIndex))
    End Sub
End Class
