Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports SlimDX

Namespace DalnoZo
    Public Module Util
        Public Function IsPowerOfTwo(Value As Integer) As Boolean
            Return Value > 0 AndAlso (Value And (Value - 1)) = 0
        End Function

        ''' <summary>
        ''' Shows a file dialogue, starting in the folder of its current file name if it has one.
        ''' </summary>
        Public Function ShowFileDialogue(Dialog As FileDialog, Optional Owner As IWin32Window = Nothing) As DialogResult
            If Not String.IsNullOrEmpty(Dialog.FileName) AndAlso String.IsNullOrEmpty(Dialog.InitialDirectory) Then
                Dialog.InitialDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Dialog.FileName))
                Dialog.FileName = IO.Path.GetFileName(Dialog.FileName)
            End If
            Return Dialog.ShowDialog(Owner)
        End Function

        ''' <summary>
        ''' Opens the file browser on the file's folder with the file selected.
        ''' </summary>
        Public Sub OpenFolderAndSelectItems(Path As String)
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("explorer.exe", "/select,""" & Path & """") With {.UseShellExecute = False})
        End Sub

        Public Sub ShowError(Message As String)
            TaskMessage.Show(Nothing, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, Message)
        End Sub

        ''' <summary>
        ''' The version without its trailing zero parts past the second, e.g. "4.3" for 4.3.0.0.
        ''' </summary>
        Public Function FormatVersion(Version As Version) As String
            Dim Parts As New List(Of Integer) From {Version.Major, Version.Minor, Math.Max(Version.Build, 0), Math.Max(Version.Revision, 0)}
            While Parts.Count > 2 AndAlso Parts(Parts.Count - 1) = 0
                Parts.RemoveAt(Parts.Count - 1)
            End While
            Return String.Join(".", Parts)
        End Function

        Public Function IsZero(Value As Single) As Boolean
            Return Math.Abs(Value) < 0.00001F
        End Function

        ''' <summary>
        ''' The remainder of Value / Divisor with the divisor's sign, e.g. Modulo(-1, 360) = 359.
        ''' </summary>
        Public Function Modulo(Value As Single, Divisor As Single) As Single
            Return Value - Divisor * CSng(Math.Floor(Value / Divisor))
        End Function

        ''' <summary>
        ''' The string up to its first zero character.
        ''' </summary>
        <Extension>
        Public Function ZeroTerminate(Value As String) As String
            Dim Index As Integer = Value.IndexOf(ControlChars.NullChar)
            Return If(Index < 0, Value, Value.Substring(0, Index))
        End Function

        <Extension>
        Public Function GetPosition(Matrix As Matrix) As Vector3
            Return New Vector3(Matrix.M41, Matrix.M42, Matrix.M43)
        End Function

        <Extension>
        Public Function ToVector4(Vector As Vector3, W As Single) As Vector4
            Return New Vector4(Vector, W)
        End Function

        <Extension>
        Public Function ToVector4(Vector As Vector2, Z As Single, W As Single) As Vector4
            Return New Vector4(Vector.X, Vector.Y, Z, W)
        End Function

        <Extension>
        Public Function ToVector3(Vector As Vector4) As Vector3
            Return New Vector3(Vector.X, Vector.Y, Vector.Z)
        End Function

        <Extension>
        Public Function ToVector2(Vector As Vector4) As Vector2
            Return New Vector2(Vector.X, Vector.Y)
        End Function

        ''' <summary>
        ''' The vector mirrored in the XY plane (Z negated), between left- and right-handed space.
        ''' </summary>
        <Extension>
        Public Function FlipZ(Vector As Vector3) As Vector3
            Return New Vector3(Vector.X, Vector.Y, -Vector.Z)
        End Function

        ''' <summary>
        ''' A rotation by Euler angles in radians: Z first, then X, then Y (roll, pitch, yaw).
        ''' </summary>
        Public Function CreateMatrix(EulerRadians As Vector3) As Matrix
            Return Matrix.RotationZ(EulerRadians.Z) * Matrix.RotationX(EulerRadians.X) * Matrix.RotationY(EulerRadians.Y)
        End Function

        ''' <summary>
        ''' The Euler angles in radians of a rotation matrix, as CreateMatrix takes them.
        ''' </summary>
        <Extension>
        Public Function GetEulerAngles(Matrix As Matrix) As Vector3
            Dim X As Single = CSng(Math.Asin(Math.Max(-1, Math.Min(1, -Matrix.M32))))
            If Math.Abs(Matrix.M32) > 0.99999F Then
                Return New Vector3(X, CSng(Math.Atan2(-Matrix.M13, Matrix.M11)), 0)
            End If
            Return New Vector3(X, CSng(Math.Atan2(Matrix.M31, Matrix.M33)), CSng(Math.Atan2(Matrix.M12, Matrix.M22)))
        End Function

        ''' <summary>
        ''' Gives a tree view the look of the Explorer's folder tree.
        ''' </summary>
        <Extension>
        Public Sub SetExplorerTheme(TreeView As TreeView)
            TreeView.ShowLines = False
            TreeView.HotTracking = True
        End Sub
    End Module
End Namespace
