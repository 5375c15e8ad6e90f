Imports SlimDX
Imports DalnoZo.Radical.Simpsons.HitAndRun

''' <summary>
''' The game link through the game's stand-in (stubs/Game, built beside the tests as Simpsons.exe)
''' and Show In File Explorer through the file browser's stand-in (explorer.exe, beside it too).
''' </summary>
Public Class GameLinkTests
    Private Shared ReadOnly StandInFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly GameEXEPath As String = IO.Path.Combine(StandInFolder, "Simpsons.exe")

    ''' <summary>
    ''' Starts the game stand-in from the "Game EXE Path" with the given state lines over a player
    ''' on foot at 1 2 3, and waits until it shows its state.
    ''' </summary>
    Private Shared Function StartGame(ParamArray Lines As String()) As Process
        ' Defaults describe a player on foot at 1 2 3, in game, with both hacks on. A given line
        ' replaces the default sharing its first word, so StartGame("InCar True") drops "InCar
        ' False".
        Dim Defaults As String() = {"Version 1.17.1", "Hacks DebugCommunication DebugTest", "InGame True", "CharacterManager 100", "Player 200", "Position 1 2 3", "Rotation 0", "InCar False", "Car 300", "CarMatrix 1 0 0 0 0 1 0 0 0 0 1 0 0 0 0 1", "CarHalfHeight 0.5"}
        Dim StatePath As String = WriteTempFile("state.txt", {})
        IO.File.WriteAllLines(StatePath, Lines.Concat(Defaults.Where(Function(Line) Not Lines.Any(Function(Given) Given.Split(" "c)(0) = Line.Split(" "c)(0)))))
        ' The state path is quoted because a temp path can contain spaces. Standard output is
        ' redirected and is not read here.
        Dim Game As Process = Process.Start(New ProcessStartInfo(GameEXEPath, """" & StatePath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Waited As Integer = 0
        Do Until IO.File.Exists(Memory.GetStatePath(Game.Id)) OrElse Waited > 20000
            Threading.Thread.Sleep(100) : Waited += 100
        Loop
        Return Game
    End Function

    Private Shared Function ReadGameState(Game As Process) As Dictionary(Of String, String)
        ' Each state line becomes a key, its first word, mapped to the rest of the line.
        Return IO.File.ReadAllLines(Memory.GetStatePath(Game.Id)).ToDictionary(Function(Line) Line.Split(" "c)(0), Function(Line) Line.Substring(Line.IndexOf(" "c) + 1))
    End Function

    ''' <summary>
    ''' Starts the editor with the game's path set and a saved file holding a car start locator at
    ''' 10 20 30 turned by a quarter, which is selected.
    ''' </summary>
    Private Shared Function StartWithLocator() As MainWindow
        Dim Window As MainWindow = StartMainWindow()
        Editor.Application.SharedSettings.Set(Nothing, "Game EXE Path", GameEXEPath)
        Dim File As New File(Nothing)
        ' The locator is type 3 with a rotation of pi/2 at 10 20 30. The statement starts with
        ' Call because a Visual Basic statement cannot begin with New.
        Call New Locator2Chunk(File, "start", 3, New Locator2Chunk.Locator2Type3Data(CSng(Math.PI / 2), Nothing, Nothing), New Vector3(10, 20, 30)).Add(File.RootChunk)
        Dim FilePath As String = WriteTempFile("locator.p3d", {})
        File.Save(FilePath)
        ' The file is saved and opened so the locator belongs to a loaded file with a tree node.
        ' Selecting that node makes it the selected chunk the tools act on.
        Window.TreeView1.SelectedNode = Window.OpenFile(FilePath).File.RootChunk.Children(0).Tag.Node
        Return Window
    End Function

    <Fact>
    Public Sub BrowseForGameSavesThePathForTheNextStart()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          ' The saved setting and the in-memory path are both cleared, so only the
                          ' browse can supply the path.
                          Editor.Application.SharedSettings.Set(Nothing, "Game EXE Path", "")
                          Editor.Application.GameEXEPath = Nothing
                          AnswerFileDialogs(GameEXEPath, Sub() Window.BrowseForGameToolStripMenuItem.PerformClick())
                          Assert.Equal(GameEXEPath, Window.BrowseForGameToolStripMenuItem.ToolTipText)
                          ' Clearing the path again and rereading settings shows the browsed path
                          ' was saved, not just kept in memory.
                          Editor.Application.GameEXEPath = Nothing
                          Editor.Application.InitialiseSettings()
                          Assert.Equal(GameEXEPath, Editor.Application.GameEXEPath)
                          ' GamePath is the executable's folder. BaseDirectory ends with a
                          ' separator, so it is trimmed for the comparison.
                          Assert.Equal(StandInFolder.TrimEnd(IO.Path.DirectorySeparatorChar), Editor.Application.GamePath)
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub TeleportMovesThePlayerOnFootAndTheCarWhenInOne()
        ' A fresh game process is started for each case: on foot, then in a car.
        For Each InCar As Boolean In {False, True}
            Dim Game As Process = StartGame("InCar " & InCar)
            Try
                RunOnUIThread(Sub()
                                  Dim Window As MainWindow = StartWithLocator()
                                  Assert.Empty(RunTool(Window, Window.GetSelectedChunk(), "Teleport To In Game"))
                                  Window.Close()
                              End Sub)
                Dim State As Dictionary(Of String, String) = ReadGameState(Game)
                If InCar Then
                    ' The car's base is put on the locator: raised by half its height.
                    Dim Expected As Matrix = Matrix.RotationY(CSng(Math.PI / 2)) * Matrix.Translation(10, 20.5, 30)
                    ' The 16 matrix values are written row by row in round-trip invariant form.
                    ' The translation row carries Y 20 + 0.5, the default CarHalfHeight, giving
                    ' 20.5.
                    Assert.Equal(String.Join(" ", {Expected.M11, Expected.M12, Expected.M13, Expected.M14, Expected.M21, Expected.M22, Expected.M23, Expected.M24, Expected.M31, Expected.M32, Expected.M33, Expected.M34, Expected.M41, Expected.M42, Expected.M43, Expected.M44}.Select(Function(Value) Value.ToString("R", Globalization.CultureInfo.InvariantCulture))), State("CarMatrix"))
                    ' In a car, only the car moves, and the player's own position stays at the
                    ' default.
                    Assert.Equal("1 2 3", State("Position"))
                    ' Read back as the editors' "from game" buttons read it.
                    Dim Position As Vector3, Rotation As Single
                    Util.GetLocationFromGame(Position, Rotation)
                    Assert.Equal({10.0F, 20.5F, 30.0F}, {Position.X, Position.Y, Position.Z})
                    ' The rotation is compared to five decimal places because it comes back
                    ' through single precision.
                    Assert.Equal(Math.PI / 2, Rotation, 5)
                Else
                    Assert.Equal("10 20 30", State("Position"))
                    Assert.Equal(CSng(Math.PI / 2).ToString("R", Globalization.CultureInfo.InvariantCulture), State("Rotation"))
                End If
            Finally
                ' The game is killed in Finally so a failed assertion does not leave the process
                ' running.
                Game.Kill()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub TeleportIsOfferedOnlyWithTheGameInGameAndItsHack()
        Dim Messages As List(Of String) = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartWithLocator()
                          ' With no game running, the menu lacks the teleport item, and reading
                          ' the location from the game throws.
                          Assert.DoesNotContain("Teleport To In Game", MenuTexts(Window, Window.GetSelectedChunk()))
                          Dim Position As Vector3, Rotation As Single
                          Assert.Equal("Could not find a running instance of The Simpsons: Hit & Run.", Assert.ThrowsAny(Of Exception)(Sub() Util.GetLocationFromGame(Position, Rotation)).Message)
                          Window.Close()
                      End Sub)
        ' "Hacks DebugTest" drops DebugCommunication, which hides the item. "InGame False" keeps
        ' the item, but running it only shows a message.
        For Each Line As String In {"Hacks DebugTest", "InGame False"}
            Dim Game As Process = StartGame(Line)
            Try
                RunOnUIThread(Sub()
                                  Dim Window As MainWindow = StartWithLocator()
                                  If Line.StartsWith("Hacks") Then
                                      Assert.DoesNotContain("Teleport To In Game", MenuTexts(Window, Window.GetSelectedChunk()))
                                  Else
                                      Messages = RunTool(Window, Window.GetSelectedChunk(), "Teleport To In Game")
                                  End If
                                  Window.Close()
                              End Sub)
                ' In both cases the player stays at the default 1 2 3.
                Assert.Equal("1 2 3", ReadGameState(Game)("Position"))
            Finally
                Game.Kill()
            End Try
        Next
        ' Messages is set only in the InGame False pass.
        Assert.Equal({"You must be in game in your running instance of The Simpsons: Hit & Run."}, Messages)
    End Sub

    <Fact>
    Public Sub ShowInFileExplorerShowsTheSavedFileInItsFolder()
        Dim RecordPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "explorer.txt")
        Dim FilePath As String = WriteTempFile("shown.p3d", SampleFileBytes())
        Environment.SetEnvironmentVariable("PATH", StandInFolder & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          ' A new file that was never saved offers no Show In item.
                          Assert.DoesNotContain(MenuTexts(Window, Window.NewFile().File.RootChunk), Function(Text) Text.StartsWith("Show In "))
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          ' The item is found by its prefix, since the rest of its text is not
                          ' fixed here.
                          RunTool(Window, Root, MenuTexts(Window, Root).Single(Function(Text) Text.StartsWith("Show In ")))
                          Window.Close()
                      End Sub)
        Dim Expected As String = IO.Path.GetDirectoryName(FilePath) & vbTab & FilePath
        Dim Waited As Integer = 0
        Do Until (IO.File.Exists(RecordPath) AndAlso IO.File.ReadAllLines(RecordPath).Contains(Expected)) OrElse Waited > 20000
            Threading.Thread.Sleep(100) : Waited += 100
        Loop
        Assert.Contains(Expected, IO.File.ReadAllLines(RecordPath))
    End Sub
End Class
