Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Namespace DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport
    ''' <summary>
    ''' Sends messages to a hack of the Mod Launcher in the running game. The game's state
    ''' (Memory.GetStatePath) names the launcher's Version, its enabled Hacks and the loopback Port
    ''' it listens on. Send opens the connection and writes the hack's name; the message's data
    ''' then goes through Writer; Dispose waits until the game has taken the message.
    ''' </summary>
    Public Class InterprocessCommunication : Implements IDisposable
        Private ReadOnly ProcessId As Integer
        Private Client As TcpClient
        Public Writer As BinaryWriter

        Public Sub New(ProcessId As Integer)
            Me.ProcessId = ProcessId
            If Not File.Exists(Memory.GetStatePath(ProcessId)) Then Throw New Exception("Could not find the Mod Launcher in your running instance of The Simpsons: Hit & Run.")
        End Sub

        ''' <summary>
        ''' Throws unless the launcher is the given version and has the hack enabled.
        ''' </summary>
        Public Sub CheckVersionAndHack(Version As String, HackName As String)
            If Memory.Read(ProcessId, "Version")(0) <> Version Then Throw New Exception("This needs version " & Version & " of the Mod Launcher.")
            If Not Memory.Read(ProcessId, "Hacks").Contains(HackName) Then Throw New Exception("This needs the " & HackName & " hack enabled in the Mod Launcher.")
        End Sub

        Public Sub Send(Name As String)
            Client = New TcpClient()
            Client.Connect(IPAddress.Loopback, Integer.Parse(Memory.Read(ProcessId, "Port")(0)))
            Writer = New BinaryWriter(Client.GetStream())
            Writer.Write(Name)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Client Is Nothing Then Return
            Writer.Flush()
            Client.Client.Shutdown(SocketShutdown.Send)
            ' The game closes its end once it has applied the message.
            Client.GetStream().Read(New Byte(0) {}, 0, 1)
            Client.Close()
            Client = Nothing
        End Sub
    End Class
End Namespace
