Imports System.Windows.Forms
Imports System.Diagnostics
Imports SlimDX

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

        Public Enum Wheels
            Unknown
            FrontLeft
            FrontRight
            BackLeft
            BackRight
        End Enum

        ''' <summary>
        ''' The wheel a car skeleton's joint carries: the game's cars name their wheel joints w0 to
        ''' w3, back right, back left, front right, front left.
        ''' </summary>
        Public Function IdentifyWheel(JointName As String) As Wheels
            Select Case If(JointName, "").ToLowerInvariant()
                Case "w0" : Return Wheels.BackRight
                Case "w1" : Return Wheels.BackLeft
                Case "w2" : Return Wheels.FrontRight
                Case "w3" : Return Wheels.FrontLeft
            End Select
            Return Wheels.Unknown
        End Function

        ''' <summary>
        ''' The running process started from the "Game EXE Path" that BrowseForGame saved in the
        ''' shared settings, or Nothing.
        ''' </summary>
        Public Function GetGameProcess() As Process
            Dim GameEXEPath As String = New SubSettings(New RegistrySettings("DalnoZo"), "Meldara' Simpsons Hit & Run Tools").GetString(Nothing, "Game EXE Path")
            If Not IsValidGameEXEPath(GameEXEPath) Then Return Nothing
            GameEXEPath = IO.Path.GetFullPath(GameEXEPath)
            For Each Candidate As Process In Process.GetProcesses()
                Try
                    If String.Equals(GetEXEPath(Candidate), GameEXEPath, StringComparison.OrdinalIgnoreCase) Then Return Candidate
                Catch ex As Exception
                    ' A process that denies access (or has ended) is not the game.
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Under Mono a managed EXE runs inside the mono program, so its path is the first argument
        ''' of its command line that ends in .exe.
        ''' </summary>
        Private Function GetEXEPath(Process As Process) As String
            Dim CommandLinePath As String = "/proc/" & Process.Id & "/cmdline"
            If Type.GetType("Mono.Runtime") Is Nothing OrElse Not IO.File.Exists(CommandLinePath) Then Return Process.MainModule.FileName
            Return IO.File.ReadAllText(CommandLinePath).Split(ChrW(0)).FirstOrDefault(Function(Argument) Argument.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetGameProcess(ByRef MainWindowHandle As IntPtr) As Process
            Dim Process As Process = GetGameProcess()
            If Process IsNot Nothing Then MainWindowHandle = Process.MainWindowHandle
            Return Process
        End Function

        Public Function GetGameMemory(ByRef MainWindowHandle As IntPtr) As Memory
            Dim Process As Process = GetGameProcess(MainWindowHandle)
            If Process Is Nothing Then Throw New Exception("Could not find a running instance of The Simpsons: Hit & Run.")
            Return New Memory(Process)
        End Function

        ''' <summary>
        ''' Throws unless the game is in a level (not in its menus or loading).
        ''' </summary>
        Public Sub CheckInGame(Memory As Memory)
            If Not Memory.InGame Then Throw New Exception("You must be in game in your running instance of The Simpsons: Hit & Run.")
        End Sub

        ''' <summary>
        ''' The player's position and turn about Y: the car's when the player is in one.
        ''' </summary>
        Public Sub GetLocationFromGame(ByRef Position As Vector3, ByRef Rotation As Single)
            Dim Memory As Memory = GetGameMemory(Nothing)
            Dim Player As UInt32 = Memory.Player(Memory.CharacterManager)
            If Player = 0 Then Throw New Exception("Could not find a player character in your running instance of The Simpsons: Hit & Run.")
            If Memory.CharacterInCar(Player) Then
                Dim CarMatrix As Matrix = Memory.CarMatrix(Memory.CharacterCar(Player))
                Position = New Vector3(CarMatrix.M41, CarMatrix.M42, CarMatrix.M43)
                ' Matrix.RotationY(R) has Sin R and Cos R in its third row.
                Rotation = CSng(Math.Atan2(CarMatrix.M31, CarMatrix.M33))
            Else
                Position = Memory.CharacterPosition(Player)
                Rotation = Memory.CharacterRotation(Player)
            End If
        End Sub
    End Module
End Namespace
