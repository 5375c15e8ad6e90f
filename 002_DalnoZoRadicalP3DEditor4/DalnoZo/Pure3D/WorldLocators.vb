Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        ''' <summary>
        ''' Each identifier maps to its own class here, unlike the collision list, where several
        ''' identifiers share one class.
        ''' </summary>
        Private Sub AddLocatorTypes()
            AddType(Chunk.Types.Locator2, GetType(Locator2Chunk))
            AddType(Chunk.Types.Locator2Matrix, GetType(Locator2MatrixChunk))
            AddType(Chunk.Types.Trigger, GetType(TriggerChunk))
            AddType(Chunk.Types.PedNode, GetType(PedNodeChunk))
            AddType(Chunk.Types.IntersectionLocatorNode, GetType(IntersectionLocatorNodeChunk))
            AddType(Chunk.Types.RoadNode, GetType(RoadNodeChunk))
            AddType(Chunk.Types.RoadNodeSegment, GetType(RoadNodeSegmentChunk))
            AddType(Chunk.Types.CubeShape, GetType(CubeShapeChunk))
        End Sub
    End Module

    ''' <summary>
    ''' A locator. Data: name, locator type, the number of 32-bit words of type data, the type
    ''' data (see the Locator2TypeNData classes; strings in it end with a zero byte and are
    ''' padded to 4 bytes), position, the number of Trigger children.
    ''' </summary>
    Public Class Locator2Chunk
        Inherits NamedChunk

        ''' <summary>
        ''' GetEncoding(1252) gives a single-byte encoding, so one character is one byte and byte
        ''' counts equal string lengths. ReadDataString, WriteDataString and DynaLoadData all share
        ''' it.
        ''' </summary>
        Private Shared ReadOnly Encoding As Text.Encoding = Text.Encoding.GetEncoding(1252)

        ''' <summary>
        ''' The data of one locator type; it reads exactly the data's bytes.
        ''' </summary>
        <P3DXMLValues>
        Public MustInherit Class Locator2Data
            ''' <summary>
            ''' Reader sits on a MemoryStream holding only this locator's type data from offset 0,
            ''' so Length is that data's size and BaseStream.Position is the number of bytes
            ''' consumed. Locator2Chunk.ReadData throws unless Read ends exactly at Length.
            ''' </summary>
            Friend MustOverride Sub Read(Reader As BinaryReader, Length As Integer)
            ''' <summary>
            ''' WriteData stores the output length divided by 4 (integer division) as the word
            ''' count, so the bytes written here are expected to fill whole 32-bit words.
            ''' </summary>
            Friend MustOverride Sub Write(Writer As BinaryWriter)

            ''' <summary>
            ''' Position is compared with Length directly, which relies on the stream starting at 0.
            ''' The text stops at the first zero byte or at the end of the data; if there is no
            ''' zero, the rest of the data becomes the string.
            ''' </summary>
            Protected Shared Function ReadDataString(Reader As BinaryReader, Length As Integer) As String
                Dim Bytes As New List(Of Byte)
                Do While Reader.BaseStream.Position < Length
                    Dim Value As Byte = Reader.ReadByte()
                    If Value = 0 Then Exit Do
                    Bytes.Add(Value)
                Loop
                ' Padding is counted from the start of the type data. For example, "abcd" plus its
                ' zero leaves Position at 5, so three bytes are skipped to reach 8; "abc" plus its
                ' zero already ends at 4 and skips nothing.
                Do While Reader.BaseStream.Position Mod 4 <> 0 AndAlso Reader.BaseStream.Position < Length
                    Reader.ReadByte()
                Loop
                Return Encoding.GetString(Bytes.ToArray())
            End Function

            ''' <summary>
            ''' A Nothing value is written as empty. The zero array has upper bound 3 - n Mod 4, so
            ''' it holds 4 - n Mod 4 bytes, always 1 to 4. For example, "abc" gets 1 zero (4 bytes
            ''' in all), "abcd" gets 4 (8 bytes), and "" gets 4 zero bytes.
            ''' </summary>
            Protected Shared Sub WriteDataString(Writer As BinaryWriter, Value As String)
                Dim Bytes As Byte() = Encoding.GetBytes(If(Value, ""))
                Writer.Write(Bytes)
                Writer.Write(New Byte(3 - Bytes.Length Mod 4) {})
            End Sub
        End Class

        ''' <summary>
        ''' Event: the event, then an optional parameter.
        ''' </summary>
        Public Class Locator2Type0Data
            Inherits Locator2Data

            Public Unknown As UInteger
            ''' <summary>
            ''' Nothing means the second word is absent, so Write emits 4 bytes instead of 8.
            ''' </summary>
            Public Unknown2 As UInteger?

            Public Sub New()
            End Sub

            Public Sub New(Unknown As UInteger, Unknown2 As UInteger?)
                Me.Unknown = Unknown
                Me.Unknown2 = Unknown2
            End Sub

            ''' <summary>
            ''' The second word is read only when the data is longer than 4 bytes. With 12 bytes the
            ''' third word stays unread and ReadData rejects the locator.
            ''' </summary>
            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                Unknown = Reader.ReadUInt32()
                Unknown2 = If(Length > 4, Reader.ReadUInt32(), New UInteger?())
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                Writer.Write(Unknown)
                If Unknown2.HasValue Then Writer.Write(Unknown2.Value)
            End Sub
        End Class

        ''' <summary>
        ''' Script: a string.
        ''' </summary>
        Public Class Locator2Type1Data
            Inherits Locator2Data

            Public Unknown As String = ""

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                Unknown = ReadDataString(Reader, Length)
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                WriteDataString(Writer, Unknown)
            End Sub
        End Class

        ''' <summary>
        ''' Generic: no data.
        ''' </summary>
        Public Class Locator2Type2Data
            Inherits Locator2Data

            ''' <summary>
            ''' Nothing is consumed, so this type, Spline and Breakable camera all accept only
            ''' zero-length data; any other length fails the check in ReadData.
            ''' </summary>
            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
            End Sub
        End Class

        ''' <summary>
        ''' Car start: rotation about Y (radians), then optionally whether a car is parked there,
        ''' then optionally the name of a free car (which needs the parked value before it).
        ''' </summary>
        Public Class Locator2Type3Data
            Inherits Locator2Data

            Public Rotation As Single
            ''' <summary>
            ''' Nothing means the value is absent from the data.
            ''' </summary>
            Public ParkedCar As UInteger?
            ''' <summary>
            ''' Nothing means no string at all, which differs from "": an empty string still writes
            ''' 4 zero bytes.
            ''' </summary>
            Public FreeCar As String

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The parameters take FreeCar before ParkedCar, unlike the order in the data.
            ''' </summary>
            Public Sub New(Rotation As Single, FreeCar As String, ParkedCar As UInteger?)
                Me.Rotation = Rotation
                Me.FreeCar = FreeCar
                Me.ParkedCar = ParkedCar
            End Sub

            ''' <summary>
            ''' The data length picks the form. With 4 bytes only Rotation is read; with 8 bytes
            ''' Rotation and ParkedCar; with more, the string from byte 8 to its zero and padding.
            ''' </summary>
            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                Rotation = Reader.ReadSingle()
                ParkedCar = If(Length > 4, Reader.ReadUInt32(), New UInteger?())
                FreeCar = If(Length > 8, ReadDataString(Reader, Length), Nothing)
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                Writer.Write(Rotation)
                ' The string sits after the parked word, so that word is written whenever a string
                ' follows, as 0 if ParkedCar is Nothing. Reading it back then gives 0 rather than
                ' Nothing.
                If ParkedCar.HasValue OrElse FreeCar IsNot Nothing Then Writer.Write(ParkedCar.GetValueOrDefault())
                If FreeCar IsNot Nothing Then WriteDataString(Writer, FreeCar)
            End Sub
        End Class

        ''' <summary>
        ''' Spline: no data.
        ''' </summary>
        Public Class Locator2Type4Data
            Inherits Locator2Type2Data
        End Class

        ''' <summary>
        ''' Dynamic loading zone: a string of what to load and unload, kept as its raw bytes.
        ''' </summary>
        Public Class Locator2Type5Data
            Inherits Locator2Data

            ''' <summary>
            ''' Four zero bytes are what WriteDataString produces for an empty string, so the
            ''' default is an empty, terminated value.
            ''' </summary>
            Private Data As Byte() = {0, 0, 0, 0}

            ''' <summary>
            ''' The bytes, zero-padded to a multiple of 4.
            ''' </summary>
            Public ReadOnly Property DynaLoadDataData As Byte()
                Get
                    Return Data
                End Get
            End Property

            ''' <summary>
            ''' The text up to the first zero byte; setting it keeps any zero characters in the
            ''' value and ends it with at least one zero byte.
            ''' </summary>
            Public Property DynaLoadData As String
                Get
                    ' All stored bytes are decoded, padding included, and the text is then cut at
                    ' the first zero character.
                    Dim Text As String = Encoding.GetString(Data)
                    Dim Index As Integer = Text.IndexOf(ChrW(0))
                    Return If(Index < 0, Text, Text.Substring(0, Index))
                End Get
                Set(Value As String)
                    ' The value goes through WriteDataString, so Data always gets the same
                    ' terminated, 4-byte-aligned layout that other string fields are written with.
                    Using Stream As New MemoryStream()
                        WriteDataString(New BinaryWriter(Stream), Value)
                        Data = Stream.ToArray()
                    End Using
                End Set
            End Property

            ''' <summary>
            ''' The bytes are kept as read, so Read always consumes exactly Length and never fails
            ''' the position check, and Write reproduces them unchanged.
            ''' </summary>
            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                Data = Reader.ReadBytes(Length)
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                Writer.Write(Data)
            End Sub
        End Class

        ''' <summary>
        ''' Occlusion: 32-bit values of unknown meaning.
        ''' </summary>
        Public Class Locator2Type6Data
            Inherits Locator2Data

            ''' <summary>
            ''' One element per 32-bit word of the data.
            ''' </summary>
            Public Unknown As UInteger() = {}

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                ' Length is always the word count times 4 (see ReadData), so Length \ 4 words
                ' consume every byte. Locator2UnknownData inherits this, which lets any
                ' unrecognised locator type round-trip.
                Unknown = Enumerable.Range(0, Length \ 4).Select(Function(I) Reader.ReadUInt32()).ToArray()
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                For Each Value As UInteger In Unknown
                    Writer.Write(Value)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Interior entrance: the interior's name, then the orientation as 3 rows (right, up,
        ''' front).
        ''' </summary>
        Public Class Locator2Type7Data
            Inherits Locator2Data

            Public InteriorName As String = ""
            ''' <summary>
            ''' The default rows form the identity orientation.
            ''' </summary>
            Public Matrix As Vector3() = {New Vector3(1, 0, 0), New Vector3(0, 1, 0), New Vector3(0, 0, 1)}

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                InteriorName = ReadDataString(Reader, Length)
                ' The three rows take 36 bytes after the padded name. If the name has no zero byte
                ' it runs to the end of the data, and these reads then throw EndOfStreamException.
                Matrix = {Reader.ReadVector3(), Reader.ReadVector3(), Reader.ReadVector3()}
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                WriteDataString(Writer, InteriorName)
                ' Every element of the array is written, so the data length follows the array's
                ' length.
                For Each Row As Vector3 In Matrix
                    Writer.Write(Row)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Directional: the orientation as 3 rows (right, up, front).
        ''' </summary>
        Public Class Locator2Type8Data
            Inherits Locator2Data

            Public Matrix As Vector3() = {New Vector3(1, 0, 0), New Vector3(0, 1, 0), New Vector3(0, 0, 1)}

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                ' The data is exactly three vectors, 36 bytes, with nothing after them.
                Matrix = {Reader.ReadVector3(), Reader.ReadVector3(), Reader.ReadVector3()}
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                For Each Row As Vector3 In Matrix
                    Writer.Write(Row)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Action: 3 strings (object, joint, action), then 32-bit values (button input and
        ''' others).
        ''' </summary>
        Public Class Locator2Type9Data
            Inherits Locator2Data

            Public Unknown As String() = {"", "", ""}
            Public Unknown2 As UInteger() = {}

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                ' Each string is read to its zero and padded to 4 bytes before the next one
                ' starts. For example, "ab", "cd" and "ef" take 4 bytes each, leaving Position at
                ' 12.
                Unknown = {ReadDataString(Reader, Length), ReadDataString(Reader, Length), ReadDataString(Reader, Length)}
                ' Position is absolute within the type data, so Length - Position is what remains.
                ' With Length 24 and Position 12, three words are read.
                Unknown2 = Enumerable.Range(0, CInt(Length - Reader.BaseStream.Position) \ 4).Select(Function(I) Reader.ReadUInt32()).ToArray()
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                For Each Value As String In Unknown
                    WriteDataString(Writer, Value)
                Next
                For Each Value As UInteger In Unknown2
                    Writer.Write(Value)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Field of view: the FOV, the time and the rate of the change.
        ''' </summary>
        Public Class Locator2Type10Data
            Inherits Locator2Data

            Public FOV As Single
            Public Time As Single
            Public Rate As Single

            ''' <summary>
            ''' Three floats, 12 bytes.
            ''' </summary>
            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                FOV = Reader.ReadSingle()
                Time = Reader.ReadSingle()
                Rate = Reader.ReadSingle()
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                Writer.Write(FOV)
                Writer.Write(Time)
                Writer.Write(Rate)
            End Sub
        End Class

        ''' <summary>
        ''' Breakable camera: no data.
        ''' </summary>
        Public Class Locator2Type11Data
            Inherits Locator2Type2Data
        End Class

        ''' <summary>
        ''' Static camera: target position, FOV, target lag, follow player (0 or 1), then optional
        ''' 32-bit values (transition rate, flags and others).
        ''' </summary>
        Public Class Locator2Type12Data
            Inherits Locator2Data

            ''' <summary>
            ''' TargetPosition, FOV, TargetLag and FollowPlayer make a fixed 24-byte part; the rest
            ''' of the data becomes Unknown.
            ''' </summary>
            Public TargetPosition As Vector3
            Public FOV As Single
            Public TargetLag As Single
            Public FollowPlayer As UInteger
            Public Unknown As UInteger() = {}

            Friend Overrides Sub Read(Reader As BinaryReader, Length As Integer)
                TargetPosition = Reader.ReadVector3()
                FOV = Reader.ReadSingle()
                TargetLag = Reader.ReadSingle()
                FollowPlayer = Reader.ReadUInt32()
                ' With Length 32, Position is 24 after the fixed part, so (32 - 24) \ 4 gives 2
                ' trailing words.
                Unknown = Enumerable.Range(0, CInt(Length - Reader.BaseStream.Position) \ 4).Select(Function(I) Reader.ReadUInt32()).ToArray()
            End Sub

            Friend Overrides Sub Write(Writer As BinaryWriter)
                Writer.Write(TargetPosition)
                Writer.Write(FOV)
                Writer.Write(TargetLag)
                Writer.Write(FollowPlayer)
                For Each Value As UInteger In Unknown
                    Writer.Write(Value)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' The data of the other locator types: 32-bit values.
        ''' </summary>
        Public Class Locator2UnknownData
            Inherits Locator2Type6Data
        End Class

        ''' <summary>
        ''' When reading, CreateData uses this value to pick the Data class. WriteData writes
        ''' LocatorType and Data independently, so code that sets one must keep the other matching.
        ''' </summary>
        Public LocatorType As UInteger
        ''' <summary>
        ''' The default data class matches the default LocatorType of 0.
        ''' </summary>
        Public Data As Locator2Data = New Locator2Type0Data()
        Public Position As Vector3

        Public Sub New(File As File, Type As Types)
            ' The chunk type comes from the caller; the other constructor always builds a Locator2
            ' chunk.
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, LocatorType As UInteger, Data As Locator2Data, Position As Vector3)
            MyBase.New(File, Types.Locator2, Name)
            Me.LocatorType = LocatorType
            Me.Data = Data
            Me.Position = Position
        End Sub

        ''' <summary>
        ''' New data of the class for the locator type, with default values.
        ''' </summary>
        Public Shared Function CreateData(LocatorType As UInteger) As Locator2Data
            ' Types 4 and 11 get their own classes even though they behave like type 2.
            Select Case LocatorType
                Case 0 : Return New Locator2Type0Data()
                Case 1 : Return New Locator2Type1Data()
                Case 2 : Return New Locator2Type2Data()
                Case 3 : Return New Locator2Type3Data()
                Case 4 : Return New Locator2Type4Data()
                Case 5 : Return New Locator2Type5Data()
                Case 6 : Return New Locator2Type6Data()
                Case 7 : Return New Locator2Type7Data()
                Case 8 : Return New Locator2Type8Data()
                Case 9 : Return New Locator2Type9Data()
                Case 10 : Return New Locator2Type10Data()
                Case 11 : Return New Locator2Type11Data()
                Case 12 : Return New Locator2Type12Data()
                ' Every other value, including anything above 12, keeps the data as raw 32-bit
                ' words.
                Case Else : Return New Locator2UnknownData()
            End Select
        End Function

        ''' <summary>
        ''' The order is name, type, word count, type data, position, then a trigger count that is
        ''' read and dropped.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            LocatorType = Reader.ReadUInt32()
            ' The count is in 32-bit words, so 3 means 12 bytes. ReadBytes returns fewer bytes if
            ' the stream ends early, and Read then sees that shorter length.
            Dim Bytes As Byte() = Reader.ReadBytes(CInt(Reader.ReadUInt32()) * 4)
            ' A separate stream starts the type data at position 0, so Read cannot run into the
            ' position vector that follows.
            Using Stream As New MemoryStream(Bytes)
                Data = CreateData(LocatorType)
                Data.Read(New BinaryReader(Stream), Bytes.Length)
                ' A Read that stops short or runs on rejects the whole chunk with both byte counts
                ' in the message.
                If Stream.Position <> Bytes.Length Then Throw New InvalidDataException(String.Format("The data of the type {0} locator has {1} bytes, not {2}.", LocatorType, Bytes.Length, Stream.Position))
            End Using
            Position = Reader.ReadVector3()
            ' The stored trigger count is not kept, because WriteData counts the Trigger children
            ' instead.
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(LocatorType)
            ' The data is written to memory first, because its length has to be written before it.
            Using Stream As New MemoryStream()
                Data.Write(New BinaryWriter(Stream))
                ' For example, 12 bytes of data are written as a count of 3.
                Writer.Write(CUInt(Stream.Length \ 4))
                Writer.Write(Stream.ToArray())
            End Using
            Writer.Write(Position)
            ' The count is taken when writing, so adding or removing Trigger children updates it.
            Writer.Write(CUInt(Children.Where(Function(Child) Child.Type = Types.Trigger).Count()))
        End Sub
    End Class

    ''' <summary>
    ''' The orientation of its parent locator. Data: a matrix.
    ''' </summary>
    Public Class Locator2MatrixChunk
        Inherits Chunk

        ''' <summary>
        ''' Identity until data is read.
        ''' </summary>
        Public Matrix As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' 64 bytes in row order, via VectorIO.
            Matrix = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Matrix)
        End Sub
    End Class

    ''' <summary>
    ''' A trigger volume of its parent locator. Data: name, shape (0 sphere, 1 box), half
    ''' extents, matrix.
    ''' </summary>
    Public Class TriggerChunk
        Inherits NamedChunk

        Public IsRect As UInteger
        Public HalfExtents As Vector3
        ''' <summary>
        ''' Identity until data is read.
        ''' </summary>
        Public Matrix As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, IsRect As UInteger, HalfExtents As Vector3, Matrix As Matrix)
            MyBase.New(File, Types.Trigger, Name)
            Me.IsRect = IsRect
            Me.HalfExtents = HalfExtents
            Me.Matrix = Matrix
        End Sub

        ''' <summary>
        ''' After the name come 4 bytes of shape, 12 bytes of half extents and 64 bytes of matrix.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            IsRect = Reader.ReadUInt32()
            HalfExtents = Reader.ReadVector3()
            Matrix = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(IsRect)
            Writer.Write(HalfExtents)
            Writer.Write(Matrix)
        End Sub
    End Class

    ''' <summary>
    ''' A pedestrian path. Data: count, then the points.
    ''' </summary>
    Public Class PedNodeChunk
        Inherits Chunk

        ''' <summary>
        ''' One point per element; the count written is the array length.
        ''' </summary>
        Public Positions As Vector3() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The count word is followed by 12 bytes per point; with a count of 0 the array is
            ' empty.
            Positions = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) Reader.ReadVector3()).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Positions.Length))
            For Each Position As Vector3 In Positions
                Writer.Write(Position)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A road intersection. Data: name, centre, radius, traffic behaviour.
    ''' </summary>
    Public Class IntersectionLocatorNodeChunk
        Inherits NamedChunk

        Public Position As Vector3
        Public Radius As Single
        Public TrafficBehaviour As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' After the name come 12 bytes of centre, 4 of radius and 4 of behaviour.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Position = Reader.ReadVector3()
            Radius = Reader.ReadSingle()
            TrafficBehaviour = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Position)
            Writer.Write(Radius)
            Writer.Write(TrafficBehaviour)
        End Sub
    End Class

    ''' <summary>
    ''' A road between two intersections; its RoadNodeSegment children are its pieces. Data: name,
    ''' road type, start and end intersection names, maximum cars, then speed, difficulty,
    ''' shortcut flag and one more byte.
    ''' </summary>
    Public Class RoadNodeChunk
        Inherits NamedChunk

        Public RoadType As UInteger
        ''' <summary>
        ''' This and the next field hold names, stored with ReadString and WriteString like the
        ''' chunk name.
        ''' </summary>
        Public StartIntersectionLocatorNode As String = ""
        Public EndIntersectionLocatorNode As String = ""
        Public MaximumCars As UInteger
        Public Speed As Byte
        Public Difficulty As Byte
        Public IsShortcut As Byte
        Public Unknown As Byte

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            RoadType = Reader.ReadUInt32()
            StartIntersectionLocatorNode = ReadString(Reader)
            EndIntersectionLocatorNode = ReadString(Reader)
            MaximumCars = Reader.ReadUInt32()
            ' The four single bytes follow the maximum-cars word in this order, and WriteData
            ' writes them back as one 4-byte array.
            Speed = Reader.ReadByte()
            Difficulty = Reader.ReadByte()
            IsShortcut = Reader.ReadByte()
            Unknown = Reader.ReadByte()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(RoadType)
            WriteString(Writer, StartIntersectionLocatorNode)
            WriteString(Writer, EndIntersectionLocatorNode)
            Writer.Write(MaximumCars)
            ' The array keeps the read order: Speed, Difficulty, IsShortcut, then Unknown.
            Writer.Write({Speed, Difficulty, IsShortcut, Unknown})
        End Sub
    End Class

    ''' <summary>
    ''' A piece of a road: a CubeShape placed by a transform and a scale. Data: name, the cube
    ''' shape's name, transform matrix, scale matrix.
    ''' </summary>
    Public Class RoadNodeSegmentChunk
        Inherits NamedChunk

        ''' <summary>
        ''' Holds the name of a CubeShape chunk, not a reference to one.
        ''' </summary>
        Public CubeShape As String = ""
        Public Transform As Matrix = Matrix.Identity
        Public Scale As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' After the names come two 64-bit-per-row matrices, 128 bytes in all, Transform first.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            CubeShape = ReadString(Reader)
            Transform = Reader.ReadMatrix()
            Scale = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, CubeShape)
            Writer.Write(Transform)
            Writer.Write(Scale)
        End Sub
    End Class

    ''' <summary>
    ''' The shape of road pieces. Data: name, shape type, lane count, has-shoulder flag, direction,
    ''' top and bottom vectors.
    ''' </summary>
    Public Class CubeShapeChunk
        Inherits NamedChunk

        Public ShapeType As UInteger
        Public Lanes As UInteger
        Public HasShoulder As UInteger
        Public Direction As Vector3
        Public Top As Vector3
        Public Bottom As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' After the name come three 32-bit values and then three vectors, 48 bytes in all.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            ShapeType = Reader.ReadUInt32()
            Lanes = Reader.ReadUInt32()
            HasShoulder = Reader.ReadUInt32()
            Direction = Reader.ReadVector3()
            Top = Reader.ReadVector3()
            Bottom = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(ShapeType)
            Writer.Write(Lanes)
            Writer.Write(HasShoulder)
            Writer.Write(Direction)
            Writer.Write(Top)
            Writer.Write(Bottom)
        End Sub
    End Class
End Namespace
