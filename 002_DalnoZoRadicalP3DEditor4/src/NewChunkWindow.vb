Partial Friend Class NewChunkWindow
    Inherits Form

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The designer gives Button1 a Cancel result; this sets OK instead.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Public ReadOnly ListView1 As New ListView With {.Dock = DockStyle.Fill, .View = View.List, .MultiSelect = False, .HideSelection = False, .SmallImageList = New ImageList()}

    ''' <summary>
    ''' Lists the entries available under ParentChunk by name; returns the one chosen, or Nothing
    ''' when the window is cancelled or none is selected.
    ''' </summary>
    Public Function ChooseChunk(Owner As IWin32Window, Entries As IEnumerable(Of CreatableChunk), ParentChunk As Chunk) As CreatableChunk
        Panel1.Controls.Add(ListView1)
        AddHandler ListView1.DoubleClick, Sub() Button1.PerformClick()
        For Each Entry As CreatableChunk In Entries.Where(Function(Creatable) Creatable.IsAvailable(ParentChunk)).OrderBy(Function(Creatable) Creatable.GetName())
            Dim Image As Image = Entry.GetImage()
            If Image IsNot Nothing Then ListView1.SmallImageList.Images.Add(Image)
            ListView1.Items.Add(New ListViewItem(Entry.GetName(), If(Image Is Nothing, -1, ListView1.SmallImageList.Images.Count - 1)) With {.Tag = Entry})
        Next
        If ShowDialog(Owner) <> DialogResult.OK OrElse ListView1.SelectedItems.Count = 0 Then Return Nothing
        Return DirectCast(ListView1.SelectedItems(0).Tag, CreatableChunk)
    End Function
End Class
