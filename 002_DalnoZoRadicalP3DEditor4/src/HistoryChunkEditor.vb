' Edits a history chunk's list of text lines in a multiline text box. UpdateData copies the lines
' into TextBox1 while UpdateLock is held, so the TextChanged this causes is ignored, and then
' clears Changed. Typing sets Changed. DoSave runs when the box loses focus or when Save is
' called, and writes the lines back only if Changed is set. It raises the change notification with
' the lock held so OnChunkChanged does not reload the text it just wrote.
Imports DalnoZo.Radical.Pure3D
Imports System.Windows.Forms

Friend Class HistoryChunkEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener

    Public Overrides Function ToString() As String
        Return "History Editor"
    End Function

    Public Function IsAvailable(Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        If Chunk.IsType(Chunk.Types.History, GetType(HistoryChunk)) Then Return True
        Return False
    End Function

    Public LoadedChunk As HistoryChunk
    Public UpdateLock As New UpdateLock(0)
    Private Changed As Boolean

    Public Sub UpdateData()
        UpdateLock.Lock()
        Try
            TextBox1.Lines = LoadedChunk.History.ToArray
        Finally
            UpdateLock.Unlock()
        End Try
        ' Cleared after the reload, so any unsaved typing is dropped when the chunk is refreshed
        ' from outside.
        Changed = False
    End Sub

    Public Function LoadChunk(Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        UpdateData()
        Return True
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save
        DoSave()
    End Sub

    Public Sub OnChunkAdded(Chunk As Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
    End Sub
    Public Sub OnChunkChanged(Chunk As Chunk, Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        If UpdateLock.IsLocked Then Return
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
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        If UpdateLock.IsLocked Then Return
        Changed = True
    End Sub

    Private Sub DoSave()
        If Changed Then
            ' Replaces the chunk's list with a new one built from the current lines instead of
            ' changing the old list.
            LoadedChunk.History = New List(Of String)(TextBox1.Lines)
            UpdateLock.Lock()
            Try
                LoadedChunk.OnDataChanged(ChangeReasons.Edit)
            Finally
                UpdateLock.Unlock()
            End Try
            Changed = False
        End If
    End Sub

    ''' <summary>
    ''' Saving on Leave commits typed changes when focus moves elsewhere, without waiting for an
    ''' explicit Save.
    ''' </summary>
    Private Sub TextBox1_Leave(sender As Object, e As EventArgs) Handles TextBox1.Leave
        DoSave()
    End Sub
End Class
