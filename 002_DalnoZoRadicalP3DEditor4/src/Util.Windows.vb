Imports System.Windows.Forms

Imports Pure3D

' The parts of Util that find and close the editor's windows; moved out of Util.vb so that
' Util.vb builds before ChunkEditorWindow and FindReferencesWindow do.
Partial Module Util
    ''' <summary>
    ''' With Chunk Nothing, returns every open FindReferencesWindow; otherwise the windows for Chunk
    ''' and for all its descendants. Each level rescans OpenForms, so the cost grows with
    ''' descendants times open forms.
    ''' </summary>
    Public Function GetFindReferencesWindows(ByVal Chunk As Chunk) As FindReferencesWindow()
        Dim Windows As New List(Of FindReferencesWindow)

        For Each Window As Form In My.Application.OpenForms
            If GetType(FindReferencesWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As FindReferencesWindow = DirectCast(Window, FindReferencesWindow)
                If Chunk Is Nothing OrElse FoundWindow.Chunk Is Chunk Then
                    Windows.Add(FoundWindow)
                End If
            End If
        Next

        If Chunk IsNot Nothing Then
            For Each ChildChunk As Chunk In Chunk.Children
                Windows.AddRange(GetFindReferencesWindows(ChildChunk))
            Next
        End If

        Return Windows.ToArray()
    End Function

    ''' <summary>
    ''' Matches Chunk by reference only and ignores descendants; returns the first match or Nothing.
    ''' </summary>
    Public Function GetFindReferencesWindow(ByVal Chunk As Chunk) As FindReferencesWindow
        For Each Window As Form In My.Application.OpenForms
            If GetType(FindReferencesWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As FindReferencesWindow = DirectCast(Window, FindReferencesWindow)
                If FoundWindow.Chunk Is Chunk Then
                    Return FoundWindow
                End If
            End If
        Next

        Return Nothing
    End Function

    Public Sub CloseFindReferencesWindows(ByVal Chunk As Chunk)
        ' The array is a snapshot, so closing windows, which removes them from OpenForms, does not
        ' disturb this loop.
        For Each Window As FindReferencesWindow In GetFindReferencesWindows(Chunk)
            Window.Close()
        Next
    End Sub

    ''' <summary>
    ''' Same rule as GetFindReferencesWindows: Nothing selects every ChunkEditorWindow, otherwise
    ''' Chunk and its descendants.
    ''' </summary>
    Public Function GetChunkEditorWindows(ByVal Chunk As Chunk) As ChunkEditorWindow()
        Dim Windows As New List(Of ChunkEditorWindow)

        For Each Window As Form In My.Application.OpenForms
            If GetType(ChunkEditorWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As ChunkEditorWindow = DirectCast(Window, ChunkEditorWindow)
                If Chunk Is Nothing OrElse FoundWindow.Chunk Is Chunk Then
                    Windows.Add(FoundWindow)
                End If
            End If
        Next

        If Chunk IsNot Nothing Then
            For Each ChildChunk As Chunk In Chunk.Children
                Windows.AddRange(GetChunkEditorWindows(ChildChunk))
            Next
        End If

        Return Windows.ToArray()
    End Function

    Public Sub CloseChunkEditorWindows(ByVal Chunk As Chunk)
        For Each Window As ChunkEditorWindow In GetChunkEditorWindows(Chunk)
            Window.Close()
        Next
    End Sub

End Module
