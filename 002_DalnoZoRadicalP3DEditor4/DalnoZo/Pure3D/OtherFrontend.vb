Imports System.Drawing
Imports System.IO

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' Data: name, version, resolution X and Y, platform, page path, resource path, screen path
    ''' (the paths are relative and end with a separator). Children: its pages and screens.
    ''' </summary>
    Public Class FrontendProjectChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public ResolutionX As UInteger
        Public ResolutionY As UInteger
        Public Platform As String = ""
        Public PagePath As String = ""
        Public ResourcePath As String = ""
        Public ScreenPath As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            ResolutionX = Reader.ReadUInt32()
            ResolutionY = Reader.ReadUInt32()
            Platform = ReadString(Reader)
            PagePath = ReadString(Reader)
            ResourcePath = ReadString(Reader)
            ScreenPath = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(ResolutionX)
            Writer.Write(ResolutionY)
            WriteString(Writer, Platform)
            WriteString(Writer, PagePath)
            WriteString(Writer, ResourcePath)
            WriteString(Writer, ScreenPath)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, a count, then that many page names.
    ''' </summary>
    Public Class FrontendScreenChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public PageNames As String() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            PageNames = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) ReadString(Reader)).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(CUInt(PageNames.Length))
            For Each PageName As String In PageNames
                WriteString(Writer, PageName)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, resolution X and Y. Children: its layers.
    ''' </summary>
    Public Class FrontendPageChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public ResolutionX As UInteger
        Public ResolutionY As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            ResolutionX = Reader.ReadUInt32()
            ResolutionY = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(ResolutionX)
            Writer.Write(ResolutionY)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, file name.
    ''' </summary>
    Public Class FrontendImageResourceChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public Filename As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Filename = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            WriteString(Writer, Filename)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, file name, inventory name (the name of the texture font it uses).
    ''' </summary>
    Public Class FrontendTextStyleResourceChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public Filename As String = ""
        Public InventoryName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Filename = ReadString(Reader)
            InventoryName = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            WriteString(Writer, Filename)
            WriteString(Writer, InventoryName)
        End Sub
    End Class

    ''' <summary>
    ''' The data a frontend sprite and text share: name, version, position X and Y (signed),
    ''' dimension X and Y, justification X and Y, colour (ARGB), translucency, rotation (a float).
    ''' </summary>
    Public MustInherit Class FrontendVisualChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public PositionX As Integer
        Public PositionY As Integer
        Public DimensionX As UInteger
        Public DimensionY As UInteger
        Public JustificationX As UInteger
        Public JustificationY As UInteger
        Public Colour As Color = Color.White
        Public Translucency As UInteger
        Public RotationValue As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            PositionX = Reader.ReadInt32()
            PositionY = Reader.ReadInt32()
            DimensionX = Reader.ReadUInt32()
            DimensionY = Reader.ReadUInt32()
            JustificationX = Reader.ReadUInt32()
            JustificationY = Reader.ReadUInt32()
            Colour = Reader.ReadColour()
            Translucency = Reader.ReadUInt32()
            RotationValue = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(PositionX)
            Writer.Write(PositionY)
            Writer.Write(DimensionX)
            Writer.Write(DimensionY)
            Writer.Write(JustificationX)
            Writer.Write(JustificationY)
            Writer.Write(Colour)
            Writer.Write(Translucency)
            Writer.Write(RotationValue)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the shared sprite and text data, a count, then that many image names (the names of
    ''' FrontendImageResource chunks).
    ''' </summary>
    Public Class FrontendMultiSpriteChunk
        Inherits FrontendVisualChunk

        Public ImageNames As String() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            ImageNames = Enumerable.Range(0, CInt(Reader.ReadUInt32())).Select(Function(I) ReadString(Reader)).ToArray()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(CUInt(ImageNames.Length))
            For Each ImageName As String In ImageNames
                WriteString(Writer, ImageName)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: the shared sprite and text data, text style name (a FrontendTextStyleResource),
    ''' shadow enabled (a byte), shadow colour (ARGB), shadow offset X and Y (signed), current
    ''' text index. Children: its strings.
    ''' </summary>
    Public Class FrontendMultiTextChunk
        Inherits FrontendVisualChunk

        Public TextStyleName As String = ""
        Public ShadowEnabled As Byte
        Public ShadowColour As Color = Color.Black
        Public ShadowOffsetX As Integer
        Public ShadowOffsetY As Integer
        Public CurrentText As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            TextStyleName = ReadString(Reader)
            ShadowEnabled = Reader.ReadByte()
            ShadowColour = Reader.ReadColour()
            ShadowOffsetX = Reader.ReadInt32()
            ShadowOffsetY = Reader.ReadInt32()
            CurrentText = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, TextStyleName)
            Writer.Write(ShadowEnabled)
            Writer.Write(ShadowColour)
            Writer.Write(ShadowOffsetX)
            Writer.Write(ShadowOffsetY)
            Writer.Write(CurrentText)
        End Sub
    End Class

    ''' <summary>
    ''' The strings of one language of a text bible. Data: name, language (a letter, one byte),
    ''' string count, modulo, buffer size in bytes, the hash of each string's name, the byte
    ''' offset of each string in the buffer, and the buffer: the strings in UTF-16 (little-endian),
    ''' each ended by a zero character.
    ''' </summary>
    Public Class FrontendLanguageChunk
        Inherits NamedChunk

        Public Enum Languages As Byte
            Dutch = 68
            English = 69
            French = 70
            German = 71
            Italian = 73
            Spanish = 83
        End Enum

        Public Language As Languages = Languages.English
        <Hex> Public Modulo As UInteger
        <Hex> Public Hashes As UInteger() = {}
        Public Offsets As UInteger() = {}
        Public Buffer As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' The number of strings: one per hash (Offsets has one entry per hash too).
        ''' </summary>
        Public ReadOnly Property NumStrings As UInteger
            Get
                Return CUInt(Hashes.Length)
            End Get
        End Property

        ''' <summary>
        ''' The string that starts at the string's offset and ends at the first zero character
        ''' (or at the end of the buffer).
        ''' </summary>
        Public Function GetStringFromIndex(Index As Integer) As String
            Dim Start As Integer = CInt(Math.Min(Offsets(Index), CUInt(Buffer.Length)))
            Dim [End] As Integer = Start
            While [End] + 1 < Buffer.Length AndAlso (Buffer([End]) <> 0 OrElse Buffer([End] + 1) <> 0)
                [End] += 2
            End While
            Return System.Text.Encoding.Unicode.GetString(Buffer, Start, [End] - Start)
        End Function

        ''' <summary>
        ''' The hash of a string's name: each character code added to 64 times the hash so far,
        ''' reduced modulo Modulo after each character (a Modulo of 0 keeps the low 32 bits).
        ''' </summary>
        Public Function GetNameHash(Name As String) As UInteger
            Dim Hash As ULong = 0
            For Each Character As Char In Name
                Hash = Hash * 64UL + CULng(AscW(Character))
                Hash = If(Modulo = 0, Hash And &HFFFFFFFFUL, Hash Mod Modulo)
            Next
            Return CUInt(Hash)
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Language = CType(Reader.ReadByte(), Languages)
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            Modulo = Reader.ReadUInt32()
            Dim BufferSize As Integer = CInt(Reader.ReadUInt32())
            Hashes = Enumerable.Range(0, Count).Select(Function(I) Reader.ReadUInt32()).ToArray()
            Offsets = Enumerable.Range(0, Count).Select(Function(I) Reader.ReadUInt32()).ToArray()
            Buffer = Reader.ReadBytes(BufferSize)
            If Buffer.Length < BufferSize Then Throw New EndOfStreamException("The string buffer is cut short.")
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            If Offsets.Length <> Hashes.Length Then Throw New InvalidDataException(String.Format("There are {0} hashes but {1} offsets.", Hashes.Length, Offsets.Length))
            MyBase.WriteData(Writer)
            Writer.Write(CByte(Language))
            Writer.Write(CUInt(Hashes.Length))
            Writer.Write(Modulo)
            Writer.Write(CUInt(Buffer.Length))
            For Each Hash As UInteger In Hashes
                Writer.Write(Hash)
            Next
            For Each Offset As UInteger In Offsets
                Writer.Write(Offset)
            Next
            Writer.Write(Buffer)
        End Sub
    End Class
End Namespace
