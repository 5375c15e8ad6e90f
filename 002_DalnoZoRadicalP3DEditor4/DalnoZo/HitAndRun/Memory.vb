Imports System.Diagnostics
Imports System.Globalization
Imports SlimDX

Namespace DalnoZo.Radical.Simpsons.HitAndRun
    ''' <summary>
    ''' Reads the player's state from the running game. The game keeps its state in a text file
    ''' named after its process id (GetStatePath), one "Key values..." line each; the character
    ''' manager, the player and the car are the addresses that file gives.
    ''' </summary>
    Public Class Memory
        Public ReadOnly Process As Process

        Public Sub New(Process As Process)
            Me.Process = Process
            If Not IO.File.Exists(GetStatePath(Process.Id)) Then Throw New Exception("Could not read the memory of your running instance of The Simpsons: Hit & Run.")
        End Sub

        Public Shared Function GetStatePath(ProcessId As Integer) As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), "HitAndRun." & ProcessId & ".txt")
        End Function

        ''' <summary>
        ''' The values of the state's line for Key; read afresh each time, so a change shows at once.
        ''' </summary>
        Friend Shared Function Read(ProcessId As Integer, Key As String) As String()
            For Each Line As String In IO.File.ReadAllLines(GetStatePath(ProcessId))
                Dim Parts As String() = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Parts.Length > 0 AndAlso Parts(0) = Key Then Return Parts.Skip(1).ToArray()
            Next
            Throw New Exception("Could not read " & Key & " from your running instance of The Simpsons: Hit & Run.")
        End Function

        Private Function ReadSingles(Key As String) As Single()
            Return Read(Process.Id, Key).Select(Function(Value) Single.Parse(Value, CultureInfo.InvariantCulture)).ToArray()
        End Function

        Private Function ReadUInt32(Key As String) As UInt32
            Return UInt32.Parse(Read(Process.Id, Key)(0), CultureInfo.InvariantCulture)
        End Function

        Public ReadOnly Property InGame As Boolean
            Get
                Return Boolean.Parse(Read(Process.Id, "InGame")(0))
            End Get
        End Property

        Public ReadOnly Property CharacterManager As UInt32
            Get
                Return ReadUInt32("CharacterManager")
            End Get
        End Property

        ''' <summary>
        ''' The player character's address, 0 when none is loaded.
        ''' </summary>
        Public Function Player(CharacterManager As UInt32) As UInt32
            Return ReadUInt32("Player")
        End Function

        Public Function CharacterInCar(Character As UInt32) As Boolean
            Return Boolean.Parse(Read(Process.Id, "InCar")(0))
        End Function

        Public Function CharacterCar(Character As UInt32) As UInt32
            Return ReadUInt32("Car")
        End Function

        Public Function CharacterPosition(Character As UInt32) As Vector3
            Dim Values As Single() = ReadSingles("Position")
            Return New Vector3(Values(0), Values(1), Values(2))
        End Function

        ''' <summary>
        ''' The character's turn about Y in radians.
        ''' </summary>
        Public Function CharacterRotation(Character As UInt32) As Single
            Return ReadSingles("Rotation")(0)
        End Function

        Public Function CarMatrix(Car As UInt32) As Matrix
            Dim V As Single() = ReadSingles("CarMatrix")
            Return New Matrix With {.M11 = V(0), .M12 = V(1), .M13 = V(2), .M14 = V(3), .M21 = V(4), .M22 = V(5), .M23 = V(6), .M24 = V(7),
                                    .M31 = V(8), .M32 = V(9), .M33 = V(10), .M34 = V(11), .M41 = V(12), .M42 = V(13), .M43 = V(14), .M44 = V(15)}
        End Function

        Public Function GetHalfOfCarHeight(Car As UInt32) As Single
            Return ReadSingles("CarHalfHeight")(0)
        End Function
    End Class
End Namespace
