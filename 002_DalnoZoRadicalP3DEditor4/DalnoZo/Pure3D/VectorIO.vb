Imports System.Drawing
Imports System.IO
Imports System.Runtime.CompilerServices
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' Reads and writes the values that chunk data is made of: vectors and matrices as 32-bit
    ''' floats, colours as a 32-bit ARGB value.
    ''' </summary>
    Public Module VectorIO
        ''' <summary>
        ''' BinaryReader reads each float little-endian. Visual Basic evaluates constructor
        ''' arguments left to right, so the first float read becomes X and the second Y, which is
        ''' the order the Vector2 Write overload emits.
        ''' </summary>
        <Extension>
        Public Function ReadVector2(Reader As BinaryReader) As Vector2
            Return New Vector2(Reader.ReadSingle(), Reader.ReadSingle())
        End Function

        <Extension>
        Public Function ReadVector3(Reader As BinaryReader) As Vector3
            Return New Vector3(Reader.ReadSingle(), Reader.ReadSingle(), Reader.ReadSingle())
        End Function

        <Extension>
        Public Function ReadQuaternion(Reader As BinaryReader) As Quaternion
            ' The four floats are read in X, Y, Z, W order, matching the order the Quaternion
            ' Write overload writes them, so a value read and written back keeps its bytes.
            Return New Quaternion(Reader.ReadSingle(), Reader.ReadSingle(), Reader.ReadSingle(), Reader.ReadSingle())
        End Function

        ''' <summary>
        ''' 16 floats, row by row.
        ''' </summary>
        <Extension>
        Public Function ReadMatrix(Reader As BinaryReader) As Matrix
            ' Initializer members are assigned in the listed order, so the sixteen reads run M11
            ' to M44 and each group of four floats in the file fills one matrix row.
            Return New Matrix With {.M11 = Reader.ReadSingle(), .M12 = Reader.ReadSingle(), .M13 = Reader.ReadSingle(), .M14 = Reader.ReadSingle(),
                                    .M21 = Reader.ReadSingle(), .M22 = Reader.ReadSingle(), .M23 = Reader.ReadSingle(), .M24 = Reader.ReadSingle(),
                                    .M31 = Reader.ReadSingle(), .M32 = Reader.ReadSingle(), .M33 = Reader.ReadSingle(), .M34 = Reader.ReadSingle(),
                                    .M41 = Reader.ReadSingle(), .M42 = Reader.ReadSingle(), .M43 = Reader.ReadSingle(), .M44 = Reader.ReadSingle()}
        End Function

        <Extension>
        Public Function ReadColour(Reader As BinaryReader) As Color
            ' The whole 32-bit value is taken as ARGB with alpha in the top byte. The Color Write
            ' overload stores ToArgb, so all four channels round-trip.
            Return Color.FromArgb(Reader.ReadInt32())
        End Function

        ''' <summary>
        ''' Visual Basic prefers instance methods over extension methods, so Writer.Write on a float
        ''' or an integer still calls BinaryWriter's own overloads. These Write overloads are
        ''' reached only for the SlimDX types and Color.
        ''' </summary>
        <Extension>
        Public Sub Write(Writer As BinaryWriter, Value As Vector2)
            Writer.Write(Value.X)
            Writer.Write(Value.Y)
        End Sub

        <Extension>
        Public Sub Write(Writer As BinaryWriter, Value As Vector3)
            Writer.Write(Value.X)
            Writer.Write(Value.Y)
            Writer.Write(Value.Z)
        End Sub

        <Extension>
        Public Sub Write(Writer As BinaryWriter, Value As Quaternion)
            Writer.Write(Value.X)
            Writer.Write(Value.Y)
            Writer.Write(Value.Z)
            Writer.Write(Value.W)
        End Sub

        <Extension>
        Public Sub Write(Writer As BinaryWriter, Value As Matrix)
            ' The array lists the cells row by row, the same order ReadMatrix fills them, so each
            ' matrix takes 64 bytes.
            For Each Cell As Single In {Value.M11, Value.M12, Value.M13, Value.M14, Value.M21, Value.M22, Value.M23, Value.M24,
                                        Value.M31, Value.M32, Value.M33, Value.M34, Value.M41, Value.M42, Value.M43, Value.M44}
                Writer.Write(Cell)
            Next
        End Sub

        <Extension>
        Public Sub Write(Writer As BinaryWriter, Value As Color)
            Writer.Write(Value.ToArgb())
        End Sub
    End Module
End Namespace
