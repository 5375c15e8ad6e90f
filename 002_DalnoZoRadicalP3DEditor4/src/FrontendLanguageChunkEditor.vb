' Shows a frontend language chunk's strings in a list, with names looked up from their hashes, and
' lets the user change the chunk's language, its modulo value and single strings. LoadChunk stores
' the chunk and calls UpdateData, which fills the combo box, hex box and list while UpdateLock is
' held, so the controls' change handlers ignore these updates. Language and modulo edits write
' straight into the chunk and raise OnDataChanged with the lock held, so this editor's own
' OnChunkChanged does not rebuild the view. String edits go through a FrontendLanguage object that
' is loaded from the chunk when first needed and saved back to it.
Imports DalnoZo.Radical.Pure3D
Imports System.Windows.Forms
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class FrontendLanguageChunkEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener

    Public Overrides Function ToString() As String
        Return "Frontend Language Editor"
    End Function

    Public Function IsAvailable(Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        If Chunk.IsType(Chunk.Types.FrontendLanguage, GetType(FrontendLanguageChunk)) Then Return True
        Return False
    End Function

    Public LoadedChunk As FrontendLanguageChunk = Nothing
    Public UpdateLock As New UpdateLock(0)

    Public Sub UpdateData()
        ' Dropping the cached FrontendLanguage makes EnsureFrontendLanguageCreated reload it from
        ' the chunk on the next string edit, so that edit starts from the data now shown.
        FrontendLanguage = Nothing

        ' While locked, the ComboBox1 and HexTextBox1 handlers return early, so setting their
        ' values here neither writes back into the chunk nor raises change notifications.
        UpdateLock.Lock()
        Try

            ' IndexOf returns -1 when the chunk's language is not in SupportedLanguages, which
            ' leaves the combo box with no selection.
            ComboBox1.SelectedIndex = Array.IndexOf(SupportedLanguages, LoadedChunk.Language)
            HexTextBox1.Value = LoadedChunk.Modulo

            ExplorerThemedListView1.BeginUpdate()
            ExplorerThemedListView1.Items.Clear()

            ' Row i pairs hash i with string i; the Entry stored in the row's Tag keeps i so an
            ' edit can find the same entry in FrontendLanguage.Entries.
            For i As Integer = 0 To CInt(LoadedChunk.NumStrings) - 1
                Dim hash As UInt32 = LoadedChunk.Hashes(i)

                Dim textEntry As Util.TextEntry = Nothing
                Dim itemName As String
                ' Known hashes show their registered name; others show as hex, e.g. hash 6699
                ' becomes 0x1A2B.
                If Util.TextEntries.TryGetValue(hash, textEntry) Then
                    itemName = textEntry.Name
                Else
                    itemName = "0x" & Hex(hash)
                End If

                Dim str = LoadedChunk.GetStringFromIndex(i)

                Dim item = ExplorerThemedListView1.Items.Add(itemName)
                item.Tag = New Entry(i, itemName, str)
                item.SubItems.Add(str)
            Next

            ExplorerThemedListView1.EndUpdate()

        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Function LoadChunk(Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        UpdateData()
        Return True
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save
        ' A SelectedIndex of -1 means nothing is selected, and the chunk keeps its current
        ' language.
        If ComboBox1.SelectedIndex <> -1 Then LoadedChunk.Language = SupportedLanguages(ComboBox1.SelectedIndex)
        LoadedChunk.Modulo = HexTextBox1.Value
    End Sub

    ''' <summary>
    ''' The combo box's SelectedIndex is used directly as a position in this array, both when
    ''' reading the chunk and when writing it back.
    ''' </summary>
    Public SupportedLanguages() As FrontendLanguageChunk.Languages = _
        {FrontendLanguageChunk.Languages.Dutch, _
         FrontendLanguageChunk.Languages.English, _
         FrontendLanguageChunk.Languages.French, _
         FrontendLanguageChunk.Languages.German, _
         FrontendLanguageChunk.Languages.Italian, _
         FrontendLanguageChunk.Languages.Spanish}

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        If UpdateLock.IsLocked Then Return
        LoadedChunk.Language = SupportedLanguages(ComboBox1.SelectedIndex)
        UpdateLock.Lock()
        Try
            ' The lock is held during the notification so OnChunkChanged returns early instead of
            ' reloading the controls in the middle of an edit.
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub HexTextBox1_ValueChanged(sender As NumericTextBox) Handles HexTextBox1.ValueChanged
        ' Returns when no chunk is loaded, for example after UnloadChunk has cleared it.
        If LoadedChunk Is Nothing Then Return
        If UpdateLock.IsLocked Then Return
        LoadedChunk.Modulo = HexTextBox1.Value
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public Sub OnChunkAdded(Chunk As Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
    End Sub
    Public Sub OnChunkChanged(Chunk As Chunk, Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        If UpdateLock.IsLocked Then Return
        ' Only notifications about the loaded chunk refresh the view.
        If Chunk IsNot LoadedChunk Then Return
        UpdateData()
    End Sub
    Public Sub OnChunkCreated(Chunk As Chunk) Implements IChunkListener.OnChunkCreated
    End Sub
    Public Sub OnChunkRemoved(Chunk As Chunk, ParentChunk As Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
    End Sub
    Public Sub OnChunkRenamed(Chunk As Chunk, OldName As String, Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
    End Sub


    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    ''' <summary>
    ''' Row record kept in each ListViewItem's Tag; ToString returns Name.
    ''' </summary>
    Private Class Entry
        Public Index As Integer
        Public Name, [String] As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
        Public Sub New(Index As Integer, Name As String, [String] As String)
            Me.Index = Index
            Me.Name = Name
            Me.String = [String]
        End Sub
    End Class

    Private Sub FrontendLanguageChunkEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private FrontendLanguage As FrontendLanguage = Nothing
    ''' <summary>
    ''' The chunk is loaded into FrontendLanguage only on first use after UpdateData; later edits
    ''' reuse the same object, so several string edits build up in it and each Save writes all of
    ''' them.
    ''' </summary>
    Private Sub EnsureFrontendLanguageCreated()
        If FrontendLanguage Is Nothing Then
            FrontendLanguage = New FrontendLanguage
            FrontendLanguage.Load(LoadedChunk)
        End If
    End Sub

    Private Sub EditValue()
        If ExplorerThemedListView1.SelectedItems.Count < 1 Then Return
        Dim item = ExplorerThemedListView1.SelectedItems(0)
        Dim selectedEntry = DirectCast(item.Tag, Entry)

        Dim obj As Object = selectedEntry.String

        ' A True result counts as an accepted edit, and the new text is read back from obj.
        If MainWindow.EditValue(obj, GetType(String), False, selectedEntry.Name, False) Then
            Dim Value As String = obj

            EnsureFrontendLanguageCreated()

            FrontendLanguage.Entries(selectedEntry.Index).String = Value

            ' If saving into the chunk raises a change notification, the lock makes OnChunkChanged
            ' ignore it, so UpdateData does not clear FrontendLanguage and rebuild the list.
            UpdateLock.Lock()
            Try
                FrontendLanguage.Save(LoadedChunk)
            Finally
                UpdateLock.Unlock()
            End Try

            ' Only the selected row is updated in place, so the list keeps its order and
            ' selection.
            selectedEntry.String = Value
            item.SubItems(1).Text = selectedEntry.String
        End If
    End Sub

    Private Sub ExplorerThemedListView1_DoubleClick(sender As Object, e As EventArgs) Handles ExplorerThemedListView1.DoubleClick
        EditValue()
    End Sub
End Class
