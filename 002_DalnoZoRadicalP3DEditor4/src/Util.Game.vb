Imports SlimDX

' The game link as the editor's files call it (Util.X binds to this module first).
Partial Module Util
    ''' <summary>
    ''' Unknown is declared first, so it is 0 and the default value of an unset Wheels.
    ''' </summary>
    Public Enum Wheels
        Unknown
        FrontLeft
        FrontRight
        BackLeft
        BackRight
    End Enum

    Public Function IdentifyWheel(JointName As String) As Wheels
        Return Simpsons.HitAndRun.Util.IdentifyWheel(JointName)
    End Function

    ''' <summary>
    ''' MainWindowHandle is ByRef so the library call can hand back the window handle alongside the
    ''' process.
    ''' </summary>
    Public Function GetGameProcess(ByRef MainWindowHandle As IntPtr) As Process
        Return Simpsons.HitAndRun.Util.GetGameProcess(MainWindowHandle)
    End Function

    Public Sub GetLocationFromGame(ByRef Position As Vector3, ByRef Rotation As Single)
        Simpsons.HitAndRun.Util.GetLocationFromGame(Position, Rotation)
    End Sub

    ''' <summary>
    ''' Fully qualified, because an unqualified call inside this module would bind to this same
    ''' method.
    ''' </summary>
    Public Sub OpenFolderAndSelectItems(Path As String)
        DalnoZo.Util.OpenFolderAndSelectItems(Path)
    End Sub
End Module
