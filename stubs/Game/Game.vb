' Stand-in for the running game (The Simpsons: Hit & Run with its Mod Launcher), which these
' machines lack. Start it with the player's state file: mono Simpsons.exe state.txt
' It keeps that state, with the loopback port it listens on, in HitAndRun.<process id>.txt in the
' temp folder, where the editor's Memory and InterprocessCommunication find it, and applies the
' messages the editor sends (teleport the player or the car, set or restore the camera) to it.
' The state file has one "Key values..." line each: Version, Hacks, InGame, CharacterManager,
' Player (0: none), Position, Rotation, InCar, Car, CarMatrix (16 values), CarHalfHeight.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Game
    Private ReadOnly State As New Dictionary(Of String, String())
    Private ReadOnly StatePath As String = Path.Combine(Path.GetTempPath(), "HitAndRun." & Process.GetCurrentProcess().Id & ".txt")

    Sub Main(Arguments As String())
        For Each Line As String In File.ReadAllLines(Arguments(0))
            Dim Parts As String() = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length > 0 Then State(Parts(0)) = Parts.Skip(1).ToArray()
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        State("Port") = {DirectCast(Listener.LocalEndpoint, IPEndPoint).Port.ToString()}
        Save()
        AddHandler Console.CancelKeyPress, Sub() File.Delete(StatePath)
        Console.WriteLine("Running; the state is in " & StatePath)
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Reader As New BinaryReader(Client.GetStream())
                Try
                    Apply(Reader)
                Catch ex As EndOfStreamException
                    ' A connection that ends before a whole message changes nothing.
                End Try
            End Using
        Loop
    End Sub

    Private Sub Save()
        File.WriteAllLines(StatePath, State.Select(Function(Entry) Entry.Key & " " & String.Join(" ", Entry.Value)))
    End Sub

    Private Function ReadSingles(Reader As BinaryReader, Count As Integer) As String()
        Return Enumerable.Range(0, Count).Select(Function(I) Reader.ReadSingle().ToString("R", CultureInfo.InvariantCulture)).ToArray()
    End Function

    ''' <summary>
    ''' One message: the hack's name, a command, then the command's data.
    ''' </summary>
    Private Sub Apply(Reader As BinaryReader)
        Dim Hack As String = Reader.ReadString()
        Dim Command As UInteger = Reader.ReadUInt32()
        If Not State("Hacks").Contains(Hack) Then Return
        Select Case Hack & " " & Command
            Case "DebugCommunication 2" ' a car, then its new matrix
                Dim Car As String = Reader.ReadUInt32().ToString()
                Dim Matrix As String() = ReadSingles(Reader, 16)
                If Car = State("Car")(0) Then State("CarMatrix") = Matrix
            Case "DebugCommunication 4" ' a character, its position, its turn about Y, then a byte
                Dim Character As String = Reader.ReadUInt32().ToString()
                Dim Position As String() = ReadSingles(Reader, 3), Rotation As String() = ReadSingles(Reader, 1)
                Reader.ReadByte()
                If Character = State("Player")(0) Then State("Position") = Position : State("Rotation") = Rotation
            Case "DebugTest 0" ' the camera's position, target and up
                State("Camera") = ReadSingles(Reader, 9)
            Case "DebugTest 1" ' back to the game's own camera
                State.Remove("Camera")
            Case Else
                Return
        End Select
        Save()
        Console.WriteLine(Hack & " " & Command & " applied")
    End Sub
End Module
