Imports System.Windows.Forms

Namespace DalnoZo.Radical.Simpsons.HitAndRun
    Public Module Util
        ''' <summary>
        ''' True when the path names an existing executable file.
        ''' </summary>
        Public Function IsValidGameEXEPath(GameEXEPath As String) As Boolean
            Return Not String.IsNullOrEmpty(GameEXEPath) AndAlso IO.File.Exists(GameEXEPath) AndAlso String.Equals(IO.Path.GetExtension(GameEXEPath), ".exe", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Asks for the game's EXE; on OK sets both paths (GamePath is its folder) and returns True.
        ''' </summary>
        Public Function BrowseForGame(ByRef GamePath As String, ByRef GameEXEPath As String, Owner As IWin32Window) As Boolean
            Using Dialog As New OpenFileDialog With {.Title = "Browse For Game", .Filter = "Game EXE (*.exe)|*.exe", .FileName = GameEXEPath}
                If DalnoZo.Util.ShowFileDialogue(Dialog, Owner) <> DialogResult.OK OrElse Not IsValidGameEXEPath(Dialog.FileName) Then Return False
                GameEXEPath = Dialog.FileName
                GamePath = IO.Path.GetDirectoryName(GameEXEPath)
                Return True
            End Using
        End Function
    End Module
End Namespace
