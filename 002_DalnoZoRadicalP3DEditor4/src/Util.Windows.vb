Imports System.Windows.Forms

Imports Pure3D

' The part of Util that finds and closes the chunk editor windows; moved out of Util.vb so that
' Util.vb builds before ChunkEditorWindow does.
Partial Module Util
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
