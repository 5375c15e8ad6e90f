Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        ''' <summary>
        ''' Maps each chunk type identifier to the class used for chunks of that type; every class
        ''' registered here has the (File, Types) constructor that the chunk classes in these files
        ''' share.
        ''' </summary>
        Private Sub AddOtherTypes()
            AddType(Chunk.Types.FrontendProject, GetType(FrontendProjectChunk))
            AddType(Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk))
            AddType(Chunk.Types.FrontendPage, GetType(FrontendPageChunk))
            AddType(Chunk.Types.FrontendImageResource, GetType(FrontendImageResourceChunk))
            AddType(Chunk.Types.FrontendTextStyleResource, GetType(FrontendTextStyleResourceChunk))
            AddType(Chunk.Types.FrontendMultiSprite, GetType(FrontendMultiSpriteChunk))
            AddType(Chunk.Types.FrontendMultiText, GetType(FrontendMultiTextChunk))
            AddType(Chunk.Types.FrontendLanguage, GetType(FrontendLanguageChunk))
            AddType(Chunk.Types.OldSpriteEmitter, GetType(OldSpriteEmitterChunk))
        End Sub
    End Module

    ''' <summary>
    ''' A sprite emitter of a particle system. Data: version, name, shader name, angle mode (a
    ''' four-character code), angle (a float), texture animation mode (a four-character code),
    ''' texture frame count, texture frame rate. Child: its base emitter.
    ''' </summary>
    Public Class OldSpriteEmitterChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public ShaderName As String = ""
        Public AngleMode As String = ""
        Public Angle As Single
        Public TextureAnimMode As String = ""
        Public NumTextureFrames As UInteger
        Public TextureFrameRate As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' Unlike the frontend chunks, this does not call MyBase.ReadData and reads Name itself,
        ''' because in this layout the version comes before the name; WriteData keeps the same
        ''' order, so a change on one side needs the same change on the other.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Version = Reader.ReadUInt32()
            Name = ReadString(Reader)
            ShaderName = ReadString(Reader)
            AngleMode = ReadFourCC(Reader)
            Angle = Reader.ReadSingle()
            TextureAnimMode = ReadFourCC(Reader)
            NumTextureFrames = Reader.ReadUInt32()
            TextureFrameRate = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Version)
            WriteString(Writer, Name)
            WriteString(Writer, ShaderName)
            WriteFourCC(Writer, AngleMode)
            Writer.Write(Angle)
            WriteFourCC(Writer, TextureAnimMode)
            Writer.Write(NumTextureFrames)
            Writer.Write(TextureFrameRate)
        End Sub

        ''' <summary>
        ''' Four bytes, cut at the first zero byte.
        ''' </summary>
        Private Shared Function ReadFourCC(Reader As BinaryReader) As String
            Dim Bytes As Byte() = Reader.ReadBytes(4)
            ' ReadBytes returns fewer than four bytes at the end of the stream instead of
            ' throwing, so the short read is turned into an exception here.
            If Bytes.Length < 4 Then Throw New EndOfStreamException()
            ' For the bytes 'A', 'B', 0, 0 the first zero is at 2 and the code is "AB"; with no
            ' zero byte all four characters are kept. Bytes after the first zero are dropped, so
            ' writing the code back always pads with zeros even where the read bytes were not
            ' zero.
            Dim Length As Integer = Array.IndexOf(Bytes, CByte(0))
            Return Text.Encoding.ASCII.GetString(Bytes, 0, If(Length < 0, 4, Length))
        End Function

        ''' <summary>
        ''' Four bytes, padded with zero bytes.
        ''' </summary>
        Private Shared Sub WriteFourCC(Writer As BinaryWriter, Value As String)
            ' Nothing is written like an empty string, which gives four zero bytes; ASCII encoding
            ' turns each non-ASCII character into '?'.
            Dim Bytes As Byte() = Text.Encoding.ASCII.GetBytes(If(Value, ""))
            If Bytes.Length > 4 Then Throw New ArgumentException("A four-character code has more than four characters: " & Value)
            Writer.Write(Bytes)
            ' New Byte(3 - n) has 4 - n elements, so "AB" gets two zero bytes and a four-character
            ' code gets New Byte(-1), an empty array.
            Writer.Write(New Byte(3 - Bytes.Length) {})
        End Sub
    End Class
End Namespace
