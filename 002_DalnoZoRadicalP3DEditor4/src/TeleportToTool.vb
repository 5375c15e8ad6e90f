' Moves the player in a running game instance to the selected Locator2's position. The tool is
' offered only when the selection is a Locator2, the game memory can be found, and the
' interprocess version check passes. Teleport reads the player. If the player is in a car, it
' sends the car a rotation-then-translation matrix, raised by half the car's height. Otherwise it
' sends the character a position and a Y rotation. Any failure is shown as an error message.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports System.Runtime.InteropServices
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport

Friend Class TeleportToTool : Implements MainWindow.ITool
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Teleport To In Game"
    End Function
    ''' <summary>
    ''' Any exception while finding the game or checking the version turns into False. This check
    ''' opens and closes a connection every time availability is queried.
    ''' </summary>
    Private Shared Function IsAvailable() As Boolean
        Try
            Dim Memory As Memory
            Dim MainWindowHandle As IntPtr
            Memory = Simpsons.HitAndRun.Util.GetGameMemory(MainWindowHandle)
            Using InterprocessCommunication As New InterprocessCommunication(Memory.Process.Id)
                ' The check fails by throwing, and the Catch below maps that to False.
                InterprocessCommunication.CheckVersionAndHack("1.17.1", "DebugCommunication")
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    Private Shared Sub TeleportCar(ByVal HitAndRunMemory As Memory, ByVal Car As UInteger, ByVal Pos As Vector3, ByVal Bottom As Boolean, ByVal RotationY As Single)
        Using InterprocessCommunication As New InterprocessCommunication(HitAndRunMemory.Process.Id)
            InterprocessCommunication.CheckVersionAndHack("1.17.1", "DebugCommunication")
            Simpsons.HitAndRun.Util.CheckInGame(HitAndRunMemory)

            ' After Send, the leading UInteger selects the command: the car path writes one value
            ' and the character path another, each followed by its own fields.
            InterprocessCommunication.Send("DebugCommunication")
            InterprocessCommunication.Writer.Write(2UI)
            InterprocessCommunication.Writer.Write(Car)
            If Bottom Then
                ' For example, a locator at Y = 10 with a half car height of 0.7 gives a
                ' translation Y of 10.7.
                Pos.Y += HitAndRunMemory.GetHalfOfCarHeight(Car)
            End If
            ' With SlimDX's row-vector matrices, RotationY * Translation rotates about the origin
            ' first and then moves to Pos.
            InterprocessCommunication.Writer.Write(Matrix.RotationY(RotationY) * Matrix.Translation(Pos))
        End Using
    End Sub
    Private Shared Sub TeleportCharacter(ByVal HitAndRunMemory As Memory, ByVal Character As UInteger, ByVal Pos As Vector3, ByVal RotationY As Single)
        Using InterprocessCommunication As New InterprocessCommunication(HitAndRunMemory.Process.Id)
            InterprocessCommunication.CheckVersionAndHack("1.17.1", "DebugCommunication")
            Simpsons.HitAndRun.Util.CheckInGame(HitAndRunMemory)

            InterprocessCommunication.Send("DebugCommunication")
            InterprocessCommunication.Writer.Write(4UI)
            InterprocessCommunication.Writer.Write(Character)
            InterprocessCommunication.Writer.Write(Pos)
            InterprocessCommunication.Writer.Write(RotationY)
            InterprocessCommunication.Writer.Write(CByte(3))
        End Using
    End Sub
    Private Shared Sub Teleport(ByVal Pos As Vector3, ByVal Bottom As Boolean, ByVal RotationY As Single)
        Try
            Dim HitAndRunMemory As Memory
            Dim MainWindowHandle As IntPtr
            HitAndRunMemory = Simpsons.HitAndRun.Util.GetGameMemory(MainWindowHandle)

            Simpsons.HitAndRun.Util.CheckInGame(HitAndRunMemory)

            Dim Player As UInteger = HitAndRunMemory.Player(HitAndRunMemory.CharacterManager)
            ' A Player value of 0 means no player was found. Throwing here sends control to the
            ' Catch, which shows this message.
            If Player = 0 Then Throw New Exception("Could not find a player character in your running instance of The Simpsons: Hit & Run.")

            ' Whether the player is in a car decides which object moves: the car carries the
            ' player with it, or the character moves alone.
            If HitAndRunMemory.CharacterInCar(Player) Then
                TeleportCar(HitAndRunMemory, HitAndRunMemory.CharacterCar(Player), Pos, Bottom, RotationY)
            Else
                TeleportCharacter(HitAndRunMemory, Player, Pos, RotationY)
            End If
        Catch ex As Exception
            ' Exceptions from TeleportCar and TeleportCharacter also land here. They are reported,
            ' not rethrown.
            TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message)
        End Try
    End Sub
    Private Shared Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean
        ' Only Locator2Chunk and its subclasses qualify.
        If GetType(Pure3D.Locator2Chunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The cheap type check runs first, so the game probe in IsAvailable() is reached only for
    ''' locators.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then Return False
        If Not IsAvailable(Chunk2) Then Return False
        If Not IsAvailable() Then Return False
        Return True
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' This conversion depends on IsAvailable having admitted only Locator2 chunks.
        Dim Locator2Chunk As Locator2Chunk = Chunk2
        Dim RotationY As Single = 0.0!
        ' Only Type3 locator data supplies a rotation; every other locator teleports with rotation
        ' 0.
        If GetType(Locator2Chunk.Locator2Type3Data).IsAssignableFrom(Locator2Chunk.Data.GetType) Then
            RotationY = DirectCast(Locator2Chunk.Data, Locator2Chunk.Locator2Type3Data).Rotation
        End If
        ' Bottom is always True from this tool, so a car target is always raised by half the car's
        ' height.
        Teleport(Locator2Chunk.Position, True, RotationY)
    End Sub
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Miscellaneous
    End Function
    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function
    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class
