Imports System.Drawing
Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        ''' <summary>
        ''' Registers the scenegraph, billboard, animation, state prop, history and export info
        ''' chunk classes with AddType; AddMaterialTypes calls this. Each class reads its fields in
        ''' data order in ReadData and writes them in the same order in WriteData. Where the data
        ''' holds a child count, reading drops it and writing recounts the children present. Counts
        ''' not tied to children, such as NumTracks or NumDrawables, are kept as read. Classes whose
        ''' data starts with a version read and write the name themselves instead of through the
        ''' base class, and ChannelChunk takes its value reader and writer as delegates from each
        ''' subclass.
        ''' </summary>
        Private Sub AddAnimationTypes()
            AddType(Chunk.Types.OldScenegraphBranch, GetType(OldScenegraphBranchChunk))
            AddType(Chunk.Types.OldScenegraphTransform, GetType(OldScenegraphTransformChunk))
            AddType(Chunk.Types.OldScenegraphVisibility, GetType(OldScenegraphVisibilityChunk))
            AddType(Chunk.Types.OldScenegraphDrawable, GetType(OldScenegraphDrawableChunk))
            AddType(Chunk.Types.OldScenegraphSortOrder, GetType(OldScenegraphSortOrderChunk))
            AddType(Chunk.Types.OldBillboardQuad, GetType(OldBillboardQuadChunk))
            AddType(Chunk.Types.OldBillboardQuadGroup, GetType(OldBillboardQuadGroupChunk))
            AddType(Chunk.Types.OldBillboardDisplayInfo, GetType(OldBillboardDisplayInfoChunk))
            AddType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk))
            AddType(Chunk.Types.MultiController, GetType(MultiControllerChunk))
            AddType(Chunk.Types.MultiControllerTracks, GetType(MultiControllerTracksChunk))
            AddType(Chunk.Types.Animation, GetType(AnimationChunk))
            AddType(Chunk.Types.AnimatedObject, GetType(AnimatedObjectChunk))
            AddType(Chunk.Types.EntityChannel, GetType(EntityChannelChunk))
            AddType(Chunk.Types.Vector3DOFChannel, GetType(Vector3DOFChannelChunk))
            AddType(Chunk.Types.StatePropDataV1, GetType(StatePropDataV1Chunk))
            AddType(Chunk.Types.StatePropStateDataV1, GetType(StatePropStateDataV1Chunk))
            AddType(Chunk.Types.StatePropVisibilitiesData, GetType(StatePropVisibilitiesDataChunk))
            AddType(Chunk.Types.History, GetType(HistoryChunk))
            AddType(Chunk.Types.ExportInfo, GetType(ExportInfoChunk))
            AddType(Chunk.Types.ExportInfoNamedString, GetType(ExportInfoNamedStringChunk))
            AddType(Chunk.Types.ExportInfoNamedInt, GetType(ExportInfoNamedIntChunk))
        End Sub
    End Module

    ''' <summary>
    ''' A node of an old scenegraph. Data: name, the number of its children.
    ''' </summary>
    Public Class OldScenegraphBranchChunk
        Inherits NamedChunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            ' The stored child count is dropped; WriteData writes Children.Count, which counts
            ' children of every type.
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(CUInt(Children.Count))
        End Sub
    End Class

    ''' <summary>
    ''' A node that moves its children. Data: name, the number of its children, the transform
    ''' matrix.
    ''' </summary>
    Public Class OldScenegraphTransformChunk
        Inherits NamedChunk

        ''' <summary>
        ''' Identity by default, so a node that was never read leaves its children where they are.
        ''' </summary>
        Public Transform As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            ' The child count comes first and the matrix second, so the count must be consumed
            ' before the matrix is read.
            Reader.ReadUInt32()
            Transform = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(CUInt(Children.Count))
            Writer.Write(Transform)
        End Sub
    End Class

    ''' <summary>
    ''' A node that shows or hides its children. Data: name, the number of its children, is
    ''' visible (UInt32).
    ''' </summary>
    Public Class OldScenegraphVisibilityChunk
        Inherits NamedChunk

        Public IsVisible As Boolean = True

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Reader.ReadUInt32()
            ' Any nonzero value reads as True and is written back as 1, so a stored 2 becomes 1
            ' after a save.
            IsVisible = Reader.ReadUInt32() <> 0
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(CUInt(Children.Count))
            Writer.Write(If(IsVisible, 1UI, 0UI))
        End Sub
    End Class

    ''' <summary>
    ''' A node that draws the drawable of DrawableName. Data: name, drawable name, is translucent
    ''' (UInt32).
    ''' </summary>
    Public Class OldScenegraphDrawableChunk
        Inherits NamedChunk

        Public DrawableName As String = ""
        Public IsTranslucent As Boolean

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            DrawableName = ReadString(Reader)
            ' The same rule as IsVisible applies: nonzero reads as True, and only 1 or 0 is
            ' written.
            IsTranslucent = Reader.ReadUInt32() <> 0
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, DrawableName)
            Writer.Write(If(IsTranslucent, 1UI, 0UI))
        End Sub
    End Class

    ''' <summary>
    ''' Data: the sort order (float) of the drawable node it is in.
    ''' </summary>
    Public Class OldScenegraphSortOrderChunk
        Inherits Chunk

        Public SortOrder As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            SortOrder = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(SortOrder)
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, name, billboard mode (four characters), translation, colour, the four
    ''' corner UVs, width, height, distance, UV offset.
    ''' </summary>
    Public Class OldBillboardQuadChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public BillboardMode As String = ""
        Public Translation As Vector3
        Public Colour As Color = Color.White
        Public UV0 As Vector2
        Public UV1 As Vector2
        Public UV2 As Vector2
        Public UV3 As Vector2
        Public Width As Single
        Public Height As Single
        Public Distance As Single
        Public UVOffset As Vector2

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' Version comes before the name here, so the name is read directly instead of through
        ''' MyBase.ReadData; WriteData mirrors that.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            BillboardMode = FourCharacterCode.Read(Reader)
            Translation = Reader.ReadVector3()
            Colour = Reader.ReadColour()
            UV0 = Reader.ReadVector2()
            UV1 = Reader.ReadVector2()
            UV2 = Reader.ReadVector2()
            UV3 = Reader.ReadVector2()
            Width = Reader.ReadSingle()
            Height = Reader.ReadSingle()
            Distance = Reader.ReadSingle()
            UVOffset = Reader.ReadVector2()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            FourCharacterCode.Write(Writer, BillboardMode)
            Writer.Write(Translation)
            Writer.Write(Colour)
            Writer.Write(UV0)
            Writer.Write(UV1)
            Writer.Write(UV2)
            Writer.Write(UV3)
            Writer.Write(Width)
            Writer.Write(Height)
            Writer.Write(Distance)
            Writer.Write(UVOffset)
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, name, shader name, z test, z write, fog (UInt32 each), the number of quads
    ''' (its OldBillboardQuad children).
    ''' </summary>
    Public Class OldBillboardQuadGroupChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public Shader As String = ""
        Public ZTest As UInteger
        Public ZWrite As UInteger
        Public Fog As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' As in OldBillboardQuadChunk, the version precedes the name. The quad count at the end is
        ''' dropped.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            Shader = ReadString(Reader)
            ZTest = Reader.ReadUInt32()
            ZWrite = Reader.ReadUInt32()
            Fog = Reader.ReadUInt32()
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            WriteString(Writer, Shader)
            Writer.Write(ZTest)
            Writer.Write(ZWrite)
            Writer.Write(Fog)
            ' Only OldBillboardQuad children count; children of other types are left out.
            Writer.Write(CUInt(GetChildrenOfType(Of Chunk)(Types.OldBillboardQuad).Length))
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, rotation (quaternion), cut-off mode (four characters), UV offset range,
    ''' source range, edge range.
    ''' </summary>
    Public Class OldBillboardDisplayInfoChunk
        Inherits Chunk

        Public Version As UInteger
        ''' <summary>
        ''' Defaults to the identity rotation, with x, y and z at 0 and w at 1.
        ''' </summary>
        Public Rotation As New Quaternion(0, 0, 0, 1)
        Public CutOffMode As String = ""
        Public UVOffsetRange As Vector2
        Public SourceRange As Single
        Public EdgeRange As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' There is no name here because the class derives from Chunk, so the data starts with the
        ''' version.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Rotation = Reader.ReadQuaternion()
            CutOffMode = FourCharacterCode.Read(Reader)
            UVOffsetRange = Reader.ReadVector2()
            SourceRange = Reader.ReadSingle()
            EdgeRange = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            Writer.Write(Rotation)
            FourCharacterCode.Write(Writer, CutOffMode)
            Writer.Write(UVOffsetRange)
            Writer.Write(SourceRange)
            Writer.Write(EdgeRange)
        End Sub
    End Class

    ''' <summary>
    ''' Plays an animation on a hierarchy (a skeleton, or a shader for "TEX"). Data: version,
    ''' name, controller type (four characters, e.g. PTRN, TEX), frame offset, hierarchy name,
    ''' animation name.
    ''' </summary>
    Public Class OldFrameControllerChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public Type2 As String = ""
        Public FrameOffset As Single
        Public HierarchyName As String = ""
        Public AnimationName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' Version first, then name, so both are handled here rather than in the base class.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            Type2 = FourCharacterCode.Read(Reader)
            FrameOffset = Reader.ReadSingle()
            HierarchyName = ReadString(Reader)
            AnimationName = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            FourCharacterCode.Write(Writer, Type2)
            Writer.Write(FrameOffset)
            WriteString(Writer, HierarchyName)
            WriteString(Writer, AnimationName)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, length, frame rate (floats), the number of tracks.
    ''' </summary>
    Public Class MultiControllerChunk
        Inherits NamedChunk

        Public Version As UInteger
        ''' <summary>
        ''' A Single, unlike the Integer Length parameter of ReadData.
        ''' </summary>
        Public Length As Single
        Public FrameRate As Single
        Public NumTracks As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            ' Me. is needed because the parameter Length hides the field.
            Me.Length = Reader.ReadSingle()
            FrameRate = Reader.ReadSingle()
            ' NumTracks is kept as read and is not recomputed from any MultiControllerTracks
            ' child, so it has to be updated by hand when tracks change.
            NumTracks = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(Length)
            Writer.Write(FrameRate)
            Writer.Write(NumTracks)
        End Sub
    End Class

    ''' <summary>
    ''' Data: a count, then per track: frame controller name, start time, end time, scale.
    ''' </summary>
    Public Class MultiControllerTracksChunk
        Inherits Chunk

        <P3DXMLValues>
        Public Class Track
            Public Name As String = ""
            Public StartTime As Single
            Public EndTime As Single
            ''' <summary>
            ''' Defaults to 1 for tracks made in code.
            ''' </summary>
            Public Scale As Single = 1
        End Class

        Public Tracks As Track() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The Select lambda reads one whole track per index, in the order the initializer
            ' lists the fields. ToArray consumes the sequence at once, while the reader is still
            ' on the tracks. A count above Int32.MaxValue makes CInt throw.
            Tracks = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) New Track With {.Name = ReadString(Reader), .StartTime = Reader.ReadSingle(), .EndTime = Reader.ReadSingle(), .Scale = Reader.ReadSingle()}).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            ' The count comes from the array, so it always matches the tracks written.
            Writer.Write(CUInt(Tracks.Length))
            For Each Written As Track In Tracks
                WriteString(Writer, Written.Name)
                Writer.Write(Written.StartTime)
                Writer.Write(Written.EndTime)
                Writer.Write(Written.Scale)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, name, animation type (four characters), number of frames, frame rate
    ''' (floats), cyclic (UInt32).
    ''' </summary>
    Public Class AnimationChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public AnimationType As String = ""
        ''' <summary>
        ''' NumFrames is a float in the data, not an integer.
        ''' </summary>
        Public NumFrames As Single
        Public FrameRate As Single
        Public Cyclic As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The version precedes the name, so the base class's reading is not used.
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            AnimationType = FourCharacterCode.Read(Reader)
            NumFrames = Reader.ReadSingle()
            FrameRate = Reader.ReadSingle()
            Cyclic = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            FourCharacterCode.Write(Writer, AnimationType)
            Writer.Write(NumFrames)
            Writer.Write(FrameRate)
            Writer.Write(Cyclic)
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, name, factory name (the composite drawable it draws), start animation.
    ''' </summary>
    Public Class AnimatedObjectChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public FactoryName As String = ""
        Public StartAnimation As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The version precedes the name here too, so both are read directly.
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            FactoryName = ReadString(Reader)
            StartAnimation = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            WriteString(Writer, FactoryName)
            Writer.Write(StartAnimation)
        End Sub
    End Class

    ''' <summary>
    ''' Data: version, parameter (four characters), a frame count, the frames (UInt16 each), then
    ''' as many values. Frames and Values are written to the length of Frames, a missing value as
    ''' Nothing (an empty string, a zero vector).
    ''' </summary>
    Public MustInherit Class ChannelChunk(Of T)
        Inherits Chunk

        Public Version As UInteger
        <FourCC> Public Param As String = ""
        Public Frames As UShort() = {}
        Public Values As T() = {}
        ''' <summary>
        ''' The subclass constructor supplies ReadValue and WriteValue, which are called once per
        ''' value. They let the base class handle string and vector channels alike.
        ''' </summary>
        Private ReadOnly ReadValue As Func(Of BinaryReader, T)
        Private ReadOnly WriteValue As Action(Of BinaryWriter, T)

        Protected Sub New(File As File, Type As Types, ReadValue As Func(Of BinaryReader, T), WriteValue As Action(Of BinaryWriter, T))
            MyBase.New(File, Type)
            Me.ReadValue = ReadValue
            Me.WriteValue = WriteValue
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Param = FourCharacterCode.Read(Reader)
            ' A count above Int32.MaxValue makes CInt throw an OverflowException.
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            ' ToArray reads all Count frame numbers before any value, matching the data, where
            ' every frame precedes every value. A count of 3 takes 6 bytes of frames, then three
            ' values.
            Frames = Enumerable.Range(0, Count).Select(Function(I) Reader.ReadUInt16()).ToArray()
            Values = Enumerable.Range(0, Count).Select(Function(I) ReadValue(Reader)).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            FourCharacterCode.Write(Writer, Param)
            ' Frames.Length alone decides the count, and so how many values follow.
            Writer.Write(CUInt(Frames.Length))
            For Each Frame As UShort In Frames
                Writer.Write(Frame)
            Next
            For Index As Integer = 0 To Frames.Length - 1
                ' Values beyond Frames.Length are not written. With 3 frames and 4 values the
                ' fourth is dropped on save; with 2 values the third one written is Nothing.
                WriteValue(Writer, If(Index < Values.Length, Values(Index), Nothing))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Values are strings, read and written with the same ReadString and WriteString that the other
    ''' chunks use for names.
    ''' </summary>
    Public Class EntityChannelChunk
        Inherits ChannelChunk(Of String)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type, AddressOf ReadString, AddressOf WriteString)
        End Sub
    End Class

    ''' <summary>
    ''' Values are Vector3, read with ReadVector3 and written through the Vector3 overload of Write.
    ''' </summary>
    Public Class Vector3DOFChannelChunk
        Inherits ChannelChunk(Of Vector3)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type, Function(Reader) Reader.ReadVector3(), Sub(Writer, Value) Writer.Write(Value))
        End Sub
    End Class

    ''' <summary>
    ''' A state prop. Data: version, name, object factory name (the composite drawable it draws),
    ''' the number of states (its StatePropStateDataV1 children).
    ''' </summary>
    Public Class StatePropDataV1Chunk
        Inherits NamedChunk

        Public Version As UInteger
        Public ObjectFactoryName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The version precedes the name, so both are read here directly.
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            ObjectFactoryName = ReadString(Reader)
            ' The state count is dropped; WriteData counts StatePropStateDataV1 children instead.
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            WriteString(Writer, ObjectFactoryName)
            Writer.Write(CUInt(GetChildrenOfType(Of Chunk)(Types.StatePropStateDataV1).Length))
        End Sub
    End Class

    ''' <summary>
    ''' A state of a state prop. Data: name, auto transition, out state, the numbers of drawables,
    ''' frame controllers, events and callbacks (UInt32 each), out frame (float).
    ''' </summary>
    Public Class StatePropStateDataV1Chunk
        Inherits NamedChunk

        Public AutoTransition As UInteger
        Public OutState As UInteger
        ''' <summary>
        ''' NumDrawables, NumFrameControllers, NumEvents and NumCallbacks are kept as read; this
        ''' class never recounts them from children.
        ''' </summary>
        Public NumDrawables As UInteger
        Public NumFrameControllers As UInteger
        Public NumEvents As UInteger
        Public NumCallbacks As UInteger
        Public OutFrame As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The name comes first through the base class, then the fields in the order WriteData
            ' uses.
            MyBase.ReadData(Reader, Length)
            AutoTransition = Reader.ReadUInt32()
            OutState = Reader.ReadUInt32()
            NumDrawables = Reader.ReadUInt32()
            NumFrameControllers = Reader.ReadUInt32()
            NumEvents = Reader.ReadUInt32()
            NumCallbacks = Reader.ReadUInt32()
            OutFrame = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            ' The six UInt32 fields go through one loop. OutFrame is a Single and is written after
            ' it, matching ReadData's order.
            For Each Value As UInteger In {AutoTransition, OutState, NumDrawables, NumFrameControllers, NumEvents, NumCallbacks}
                Writer.Write(Value)
            Next
            Writer.Write(OutFrame)
        End Sub
    End Class

    ''' <summary>
    ''' Whether the drawable part of this name shows in its state. Data: name, is visible (UInt32).
    ''' </summary>
    Public Class StatePropVisibilitiesDataChunk
        Inherits NamedChunk

        Public Visible As Boolean = True

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            ' Any nonzero value reads as True; only 1 or 0 is written back.
            Visible = Reader.ReadUInt32() <> 0
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(If(Visible, 1UI, 0UI))
        End Sub
    End Class

    ''' <summary>
    ''' Notes on how the file was made. Data: a line count (UInt16), then the lines.
    ''' </summary>
    Public Class HistoryChunk
        Inherits Chunk

        ''' <summary>
        ''' Each read replaces the whole list.
        ''' </summary>
        Public History As New List(Of String)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' Makes a history of no lines, with its type set to History.
        ''' </summary>
        Public Sub New(File As File)
            MyBase.New(File, Types.History)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The count is a UInt16, so from 0 to 65535 lines are read, each with ReadString.
            Dim Count As Integer = Reader.ReadUInt16()
            History = Enumerable.Range(0, Count).Select(Function(I) ReadString(Reader)).ToList()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            ' The check runs before anything is written, so a history of 65536 lines writes
            ' nothing here and CUShort never overflows.
            If History.Count > UShort.MaxValue Then Throw New InvalidDataException("A history holds at most 65535 lines.")
            Writer.Write(CUShort(History.Count))
            For Each Line As String In History
                WriteString(Writer, Line)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Holds the exporter's named values as children. Data: name.
    ''' </summary>
    Public Class ExportInfoChunk
        Inherits NamedChunk

        ''' <summary>
        ''' Adds no fields, so only the name is read and written, by the base class; the named
        ''' values live in its children.
        ''' </summary>
        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, string value.
    ''' </summary>
    Public Class ExportInfoNamedStringChunk
        Inherits NamedChunk

        Public Value As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The name comes first through the base class, then the string value.
            MyBase.ReadData(Reader, Length)
            Value = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, Value)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, UInt32 value.
    ''' </summary>
    Public Class ExportInfoNamedIntChunk
        Inherits NamedChunk

        Public Value As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' The name comes first through the base class, then the UInt32 value.
            MyBase.ReadData(Reader, Length)
            Value = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Value)
        End Sub
    End Class
End Namespace
