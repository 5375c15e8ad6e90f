Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        ''' <summary>
        ''' Registers each material chunk class with AddType under its chunk type, then adds the
        ''' skeleton and animation types. Each class reads its fields in data order in ReadData and
        ''' writes them back in the same order in WriteData. Where the data holds a count of child
        ''' chunks, reading drops it and writing recounts the children actually present. Pictures
        ''' pass down a chain: a Texture or Sprite holds an Image, which holds an ImageData with the
        ''' encoded bytes. GetBitmap walks that chain back up to a decoded bitmap, and
        ''' CreateD3DTexture copies that bitmap into a Direct3D texture. ShaderChunk gives typed
        ''' lookups and edits of its parameter children.
        ''' </summary>
        Private Sub AddMaterialTypes()
            AddType(Chunk.Types.Shader, GetType(ShaderChunk))
            AddType(Chunk.Types.ShaderTextureParam, GetType(ShaderTextureParamChunk))
            AddType(Chunk.Types.ShaderIntParam, GetType(ShaderIntParamChunk))
            AddType(Chunk.Types.ShaderFloatParam, GetType(ShaderFloatParamChunk))
            AddType(Chunk.Types.ShaderColourParam, GetType(ShaderColourParamChunk))
            AddType(Chunk.Types.Texture, GetType(TextureChunk))
            AddType(Chunk.Types.Image, GetType(ImageChunk))
            AddType(Chunk.Types.ImageData, GetType(ImageDataChunk))
            AddType(Chunk.Types.RandomTexture, GetType(RandomTextureChunk))
            AddType(Chunk.Types.Sprite, GetType(SpriteChunk))
            AddType(Chunk.Types.TextureFont, GetType(TextureFontChunk))
            AddType(Chunk.Types.TextureGlyphList, GetType(TextureGlyphListChunk))
            AddSkeletonTypes()
            AddAnimationTypes()
        End Sub
    End Module

    ''' <summary>
    ''' The BLMD shader parameter.
    ''' </summary>
    Public Enum BlendModes
        ''' <summary>
        ''' Members take the values 0 to 3 in this order.
        ''' </summary>
        None
        Alpha
        Additive
        Subtractive
    End Enum

    ''' <summary>
    ''' The FIMD shader parameter.
    ''' </summary>
    Public Enum FilterModes
        ''' <summary>
        ''' Members take the values 0 to 4 in this order.
        ''' </summary>
        NearestNeighbour
        Linear
        NearestNeighbourMipNearestNeighbour
        LinearMipNearestNeighbour
        LinearMipLinear
    End Enum

    ''' <summary>
    ''' The UVMD shader parameter.
    ''' </summary>
    Public Enum UVModes
        ''' <summary>
        ''' Tile is 0 and Clamp is 1.
        ''' </summary>
        Tile
        Clamp
    End Enum

    ''' <summary>
    ''' Data: name, version, pddi shader name, has translucency, vertex needs, vertex mask, the
    ''' number of parameters (its ShaderParamChunk children).
    ''' </summary>
    Public Class ShaderChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public PddiShaderName As String = ""
        ''' <summary>
        ''' HasTranslucency, VertexNeeds and VertexMask are kept as raw UInt32 values and written
        ''' back unchanged; nothing in this class interprets them.
        ''' </summary>
        Public HasTranslucency As UInteger
        Public VertexNeeds As UInteger
        Public VertexMask As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' The first parameter child of class T named Name, or Nothing.
        ''' </summary>
        Public Function GetParam(Of T As ShaderParamChunk)(Name As String) As T
            ' OfType skips children of other classes, so a lookup for a texture parameter does not
            ' find an int parameter of the same name. With several matches, the earliest child
            ' wins.
            Return Children.OfType(Of T)().FirstOrDefault(Function(Param) Param.Param = Name)
        End Function

        ''' <summary>
        ''' The three getters return Default when no child of the matching class carries Name, so a
        ''' missing parameter and one stored under another value class read alike.
        ''' </summary>
        Public Function GetTextureParam(Name As String, [Default] As String) As String
            Dim Param As ShaderTextureParamChunk = GetParam(Of ShaderTextureParamChunk)(Name)
            Return If(Param Is Nothing, [Default], Param.Value)
        End Function

        Public Function GetIntParam(Name As String, [Default] As UInteger) As UInteger
            Dim Param As ShaderIntParamChunk = GetParam(Of ShaderIntParamChunk)(Name)
            Return If(Param Is Nothing, [Default], Param.Value)
        End Function

        Public Function GetColourParam(Name As String, [Default] As Color) As Color
            Dim Param As ShaderColourParamChunk = GetParam(Of ShaderColourParamChunk)(Name)
            Return If(Param Is Nothing, [Default], Param.Value)
        End Function

        ''' <summary>
        ''' Sets the value of the parameter child, which is added if there is none; its listeners
        ''' hear of it as a change of the child or as an added child.
        ''' </summary>
        Public Sub SetTextureParam(Name As String, Value As String)
            SetParam(Name, Function() New ShaderTextureParamChunk(File, Name, Value), Sub(Param As ShaderTextureParamChunk) Param.Value = Value)
        End Sub

        Public Sub SetIntParam(Name As String, Value As UInteger)
            SetParam(Name, Function() New ShaderIntParamChunk(File, Name, Value), Sub(Param As ShaderIntParamChunk) Param.Value = Value)
        End Sub

        Public Sub SetColourParam(Name As String, Value As Color)
            SetParam(Name, Function() New ShaderColourParamChunk(File, Name, Value), Sub(Param As ShaderColourParamChunk) Param.Value = Value)
        End Sub

        ''' <summary>
        ''' Create runs only when no child of class T has Name. Otherwise only the first match is
        ''' changed, so a later duplicate of the same name keeps its old value.
        ''' </summary>
        Private Sub SetParam(Of T As ShaderParamChunk)(Name As String, Create As Func(Of T), SetValue As Action(Of T))
            Dim Param As T = GetParam(Of T)(Name)
            If Param Is Nothing Then
                Create().Add(Me, -1, ChangeReasons.Create)
            Else
                SetValue(Param)
                Param.OnDataChanged(ChangeReasons.Edit)
            End If
        End Sub

        ''' <summary>
        ''' The name comes first through MyBase.ReadData, then the fields in the order WriteData
        ''' writes them.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            PddiShaderName = ReadString(Reader)
            HasTranslucency = Reader.ReadUInt32()
            VertexNeeds = Reader.ReadUInt32()
            VertexMask = Reader.ReadUInt32()
            ' The stored parameter count is dropped because WriteData counts the ShaderParamChunk
            ' children instead, so a count that disagrees with the children is corrected on the
            ' next save.
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            WriteString(Writer, PddiShaderName)
            Writer.Write(HasTranslucency)
            Writer.Write(VertexNeeds)
            Writer.Write(VertexMask)
            ' Every ShaderParamChunk child counts, float ones included: two texture parameters and
            ' one int parameter give 3.
            Writer.Write(CUInt(Children.OfType(Of ShaderParamChunk)().Count()))
        End Sub
    End Class

    ''' <summary>
    ''' A shader parameter. Data: the parameter name as four characters, then the value.
    ''' </summary>
    Public MustInherit Class ShaderParamChunk
        Inherits Chunk

        ''' <summary>
        ''' GetParam compares this with =, so a lookup must use the same four characters as stored.
        ''' </summary>
        <FourCC> Public Param As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' Subclasses call this first, so the parameter name always precedes the value in the data.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Param = FourCharacterCode.Read(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            FourCharacterCode.Write(Writer, Param)
        End Sub
    End Class

    ''' <summary>
    ''' Data: parameter name, texture name.
    ''' </summary>
    Public Class ShaderTextureParamChunk
        Inherits ShaderParamChunk

        Public Value As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' SetTextureParam uses this to create a missing parameter; the chunk type is fixed to
        ''' ShaderTextureParam whatever the caller wants.
        ''' </summary>
        Public Sub New(File As File, Param As String, Value As String)
            MyBase.New(File, Types.ShaderTextureParam)
            Me.Param = Param
            Me.Value = Value
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Value = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, Value)
        End Sub
    End Class

    ''' <summary>
    ''' Data: parameter name, UInt32 value.
    ''' </summary>
    Public Class ShaderIntParamChunk
        Inherits ShaderParamChunk

        Public Value As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' SetIntParam uses this to create a missing parameter, with the type fixed to
        ''' ShaderIntParam.
        ''' </summary>
        Public Sub New(File As File, Param As String, Value As UInteger)
            MyBase.New(File, Types.ShaderIntParam)
            Me.Param = Param
            Me.Value = Value
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Value = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Value)
        End Sub
    End Class

    ''' <summary>
    ''' Data: parameter name, float value.
    ''' </summary>
    Public Class ShaderFloatParamChunk
        Inherits ShaderParamChunk

        Public Value As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Value = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Value)
        End Sub
    End Class

    ''' <summary>
    ''' Data: parameter name, ARGB colour.
    ''' </summary>
    Public Class ShaderColourParamChunk
        Inherits ShaderParamChunk

        Public Value As Color

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' SetColourParam uses this to create a missing parameter, with the type fixed to
        ''' ShaderColourParam.
        ''' </summary>
        Public Sub New(File As File, Param As String, Value As Color)
            MyBase.New(File, Types.ShaderColourParam)
            Me.Param = Param
            Me.Value = Value
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Value = Reader.ReadColour()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Value)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, width, height, bits per pixel, alpha depth, mip-map count, texture
    ''' type, usage, priority. Its Image child holds the picture.
    ''' </summary>
    Public Class TextureChunk
        Inherits NamedChunk
        Implements IImageChunk

        ''' <summary>
        ''' Defaults to the same version number that new images get.
        ''' </summary>
        Public Version As UInteger = ImageChunk.CurrentVersion
        Public Width As UInteger
        Public Height As UInteger
        Public Bpp As UInteger
        Public AlphaDepth As UInteger
        Public NumMipMaps As UInteger
        Public TextureType As UInteger
        Public Usage As UInteger
        Public Priority As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' A texture of one mip level holding the bitmap as PNG.
        ''' </summary>
        Public Sub New(File As File, Bitmap As Bitmap, Name As String)
            MyBase.New(File, Types.Texture, Name)
            Dim Image As New ImageChunk(File, Bitmap, Name)
            Width = Image.Width
            Height = Image.Height
            Bpp = Image.Bpp
            ' AlphaDepth is only ever 8 or 0 here. A Format32bppArgb bitmap of 64 by 32 gives
            ' Width 64, Height 32, Bpp 32 and AlphaDepth 8; a Format24bppRgb one gives Bpp 24 and
            ' AlphaDepth 0.
            AlphaDepth = If(Image.HasAlpha <> 0, 8UI, 0UI)
            NumMipMaps = 1
            ' The sizes are copied from the image before it is attached; GetBitmap later finds it
            ' by its Image type.
            Image.Add(Me, -1, ChangeReasons.Create)
        End Sub

        ''' <summary>
        ''' The picture of the Image child, or Nothing if there is none or it cannot be decoded.
        ''' </summary>
        Public Function GetBitmap() As Bitmap Implements IImageChunk.GetBitmap
            ' The Image child in turn decodes its ImageData child, and each call yields a new
            ' bitmap that the caller owns and must dispose.
            Dim Image As ImageChunk = GetChildOfType(Of ImageChunk)(Types.Image)
            Return If(Image Is Nothing, Nothing, Image.GetBitmap())
        End Function

        ''' <summary>
        ''' A Direct3D texture of one level holding the picture (A8R8G8B8), or Nothing on failure.
        ''' </summary>
        Public Function CreateD3DTexture(Device As Direct3D9.Device, Usage As Direct3D9.Usage, Pool As Direct3D9.Pool) As Direct3D9.Texture
            ' Any exception, whether from decoding, creating or locking the texture, makes the
            ' result Nothing.
            Try
                ' The bitmap is a fresh decode, so it is disposed here once its pixels are in the
                ' texture.
                Using Bitmap As Bitmap = GetBitmap()
                    If Bitmap Is Nothing Then Return Nothing
                    ' Only level 0 is created, whatever NumMipMaps says.
                    Dim Texture As New Direct3D9.Texture(Device, Bitmap.Width, Bitmap.Height, 1, Usage, Direct3D9.Format.A8R8G8B8, Pool)
                    ' Locking with Format32bppArgb gives 4 bytes per pixel whatever the bitmap's
                    ' own format. Those bytes are in the same B, G, R, A order that A8R8G8B8 uses
                    ' in memory, so no swizzling is needed.
                    Dim Bits As BitmapData = Bitmap.LockBits(New Rectangle(0, 0, Bitmap.Width, Bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                    Try
                        Dim Locked As DataRectangle = Texture.LockRectangle(0, Direct3D9.LockFlags.None)
                        ' Rows are copied one at a time because the bitmap's Stride and the
                        ' texture's Pitch can differ. With Width 3 each row is 12 bytes, and a
                        ' Pitch of 16 would leave the last 4 bytes of each texture row untouched.
                        Dim Row(Bitmap.Width * 4 - 1) As Byte
                        For Y As Integer = 0 To Bitmap.Height - 1
                            Marshal.Copy(IntPtr.Add(Bits.Scan0, Y * Bits.Stride), Row, 0, Row.Length)
                            ' Each row starts at Y times Pitch in the locked data, not where the
                            ' previous write ended.
                            Locked.Data.Position = Y * Locked.Pitch
                            Locked.Data.Write(Row, 0, Row.Length)
                        Next
                        Texture.UnlockRectangle(0)
                    Finally
                        ' UnlockBits sits in Finally so the bitmap is unlocked even when the
                        ' texture copy throws.
                        Bitmap.UnlockBits(Bits)
                    End Try
                    Return Texture
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The fields follow the name in this order, the same list WriteData writes.
        ''' </summary>
        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Width = Reader.ReadUInt32()
            Height = Reader.ReadUInt32()
            Bpp = Reader.ReadUInt32()
            AlphaDepth = Reader.ReadUInt32()
            NumMipMaps = Reader.ReadUInt32()
            TextureType = Reader.ReadUInt32()
            Usage = Reader.ReadUInt32()
            Priority = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            ' The array literal fixes the write order, which must match ReadData field for field.
            For Each Value As UInteger In {Version, Width, Height, Bpp, AlphaDepth, NumMipMaps, TextureType, Usage, Priority}
                Writer.Write(Value)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, width, height, bits per pixel, palettized, has alpha, format (1 =
    ''' PNG). Its ImageData child holds the encoded picture.
    ''' </summary>
    Public Class ImageChunk
        Inherits NamedChunk
        Implements IImageChunk

        ''' <summary>
        ''' This is also the default Version of TextureChunk.
        ''' </summary>
        Friend Const CurrentVersion As UInteger = 14000
        ''' <summary>
        ''' The Bitmap constructor sets Format to this value.
        ''' </summary>
        Public Const PNGFormat As UInteger = 1

        Public Version As UInteger = CurrentVersion
        Public Width As UInteger
        Public Height As UInteger
        Public Bpp As UInteger
        Public Palettized As UInteger
        Public HasAlpha As UInteger
        Public Format As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' An image holding the bitmap as PNG in an ImageData child.
        ''' </summary>
        Public Sub New(File As File, Bitmap As Bitmap, Name As String)
            MyBase.New(File, Types.Image, Name)
            Width = CUInt(Bitmap.Width)
            Height = CUInt(Bitmap.Height)
            ' Bpp follows only from whether the pixel format has alpha. An 8-bit indexed bitmap
            ' without alpha is recorded as 24 bits and Palettized stays 0, while the bytes are
            ' always written as PNG.
            HasAlpha = If(Drawing.Image.IsAlphaPixelFormat(Bitmap.PixelFormat), 1UI, 0UI)
            Bpp = If(HasAlpha <> 0, 32UI, 24UI)
            Format = PNGFormat
            Using Stream As New MemoryStream()
                ' The encoded PNG becomes the ImageData child; ToArray copies the bytes out before
                ' the stream is disposed.
                Bitmap.Save(Stream, ImageFormat.Png)
                Call New ImageDataChunk(File, Stream.ToArray()).Add(Me, -1, ChangeReasons.Create)
            End Using
        End Sub

        Public Function GetBitmap() As Bitmap Implements IImageChunk.GetBitmap
            ' The result is Nothing when there is no ImageData child. Format is not checked, so
            ' decoding relies on GDI+ recognising the bytes.
            Dim Data As ImageDataChunk = GetChildOfType(Of ImageDataChunk)(Types.ImageData)
            Return If(Data Is Nothing, Nothing, Data.GetBitmap())
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Width = Reader.ReadUInt32()
            Height = Reader.ReadUInt32()
            Bpp = Reader.ReadUInt32()
            Palettized = Reader.ReadUInt32()
            HasAlpha = Reader.ReadUInt32()
            Format = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            For Each Value As UInteger In {Version, Width, Height, Bpp, Palettized, HasAlpha, Format}
                Writer.Write(Value)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Data: a byte count, then the encoded picture (PNG or another format).
    ''' </summary>
    Public Class ImageDataChunk
        Inherits Chunk
        Implements IImageChunk

        ''' <summary>
        ''' Starts empty, so a chunk that was never read writes a count of 0 and no bytes.
        ''' </summary>
        Public Data As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Data As Byte())
            MyBase.New(File, Types.ImageData)
            Me.Data = Data
        End Sub

        ''' <summary>
        ''' The decoded picture (32 bits ARGB), or Nothing if the data is not a format GDI+ reads.
        ''' </summary>
        Public Function GetBitmap() As Bitmap Implements IImageChunk.GetBitmap
            Try
                ' GDI+ needs the source stream to stay open for the life of a bitmap made from it.
                ' The decoded picture is therefore copied into a new Bitmap before the stream and
                ' the first bitmap are disposed.
                Using Stream As New MemoryStream(Data), Decoded As New Bitmap(Stream)
                    Return New Bitmap(Decoded)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ' A count above Int32.MaxValue makes CInt throw an OverflowException.
            Dim Count As Integer = CInt(Reader.ReadUInt32())
            Data = Reader.ReadBytes(Count)
            ' ReadBytes returns fewer bytes at the end of the stream instead of throwing, so a
            ' short read is turned into an error here.
            If Data.Length < Count Then Throw New EndOfStreamException("The image data is cut short.")
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            ' The count is taken from the array, so it always matches the bytes that follow.
            Writer.Write(CUInt(Data.Length))
            Writer.Write(Data)
        End Sub
    End Class

    ''' <summary>
    ''' A set of textures (its children) of which the game picks one. Data: name.
    ''' </summary>
    Public Class RandomTextureChunk
        Inherits NamedChunk

        ''' <summary>
        ''' One generator is shared by every instance. Random is not safe for concurrent use, hence
        ''' the SyncLock around Next.
        ''' </summary>
        Private Shared ReadOnly Random As New Random()

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String)
            MyBase.New(File, Types.RandomTexture, Name)
        End Sub

        ''' <summary>
        ''' One of the Texture children at random, or Nothing if there is none.
        ''' </summary>
        Public Function GetRandomTexture() As TextureChunk
            ' Only children of Texture type count. With three of them, Random.Next(3) picks index
            ' 0, 1 or 2.
            Dim Textures As TextureChunk() = GetChildrenOfType(Of TextureChunk)(Types.Texture)
            If Textures.Length = 0 Then Return Nothing
            SyncLock Random
                Return Textures(Random.Next(Textures.Length))
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Data: name, native width, native height, shader name, image width, image height, the
    ''' number of images (its Image children), blit border.
    ''' </summary>
    Public Class SpriteChunk
        Inherits NamedChunk

        ''' <summary>
        ''' The Bitmap constructor sets NativeX and NativeY from the bitmap width and height, and
        ''' ImageWidth and ImageHeight to the same values.
        ''' </summary>
        Public NativeX As UInteger
        Public NativeY As UInteger
        Public ShaderName As String = ""
        Public ImageWidth As UInteger
        Public ImageHeight As UInteger
        Public BlitBorder As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' A sprite of one image holding the bitmap as PNG.
        ''' </summary>
        Public Sub New(File As File, Bitmap As Bitmap, Name As String)
            MyBase.New(File, Types.Sprite, Name)
            NativeX = CUInt(Bitmap.Width)
            NativeY = CUInt(Bitmap.Height)
            ImageWidth = NativeX
            ImageHeight = NativeY
            ' The image takes the sprite's name, and its PNG holds the whole bitmap.
            Call New ImageChunk(File, Bitmap, Name).Add(Me, -1, ChangeReasons.Create)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            NativeX = Reader.ReadUInt32()
            NativeY = Reader.ReadUInt32()
            ShaderName = ReadString(Reader)
            ImageWidth = Reader.ReadUInt32()
            ImageHeight = Reader.ReadUInt32()
            ' The stored image count is dropped; WriteData counts the Image children instead.
            Reader.ReadUInt32()
            BlitBorder = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(NativeX)
            Writer.Write(NativeY)
            WriteString(Writer, ShaderName)
            Writer.Write(ImageWidth)
            Writer.Write(ImageHeight)
            ' Only Image children count, so children of any other type leave the number unchanged.
            Writer.Write(CUInt(GetChildrenOfType(Of Chunk)(Types.Image).Length))
            Writer.Write(BlitBorder)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, version, shader name, font size, width, height, base line (floats), the
    ''' number of textures (its Texture children).
    ''' </summary>
    Public Class TextureFontChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public ShaderName As String = ""
        Public FontSize As Single
        Public FontWidth As Single
        Public FontHeight As Single
        Public FontBaseLine As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            ShaderName = ReadString(Reader)
            FontSize = Reader.ReadSingle()
            FontWidth = Reader.ReadSingle()
            FontHeight = Reader.ReadSingle()
            FontBaseLine = Reader.ReadSingle()
            ' The stored texture count is dropped here and recomputed from the Texture children
            ' when writing.
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            WriteString(Writer, ShaderName)
            Writer.Write(FontSize)
            Writer.Write(FontWidth)
            Writer.Write(FontHeight)
            Writer.Write(FontBaseLine)
            Writer.Write(CUInt(GetChildrenOfType(Of Chunk)(Types.Texture).Length))
        End Sub
    End Class

    ''' <summary>
    ''' Data: a count, then per glyph: texture number, bottom left and top right (UV, Y from the
    ''' bottom), left bearing, right bearing, width, advance, character code. Glyphs are keyed by
    ''' their code, in file order.
    ''' </summary>
    Public Class TextureGlyphListChunk
        Inherits Chunk

        <P3DXMLValues>
        Public Class Glyph
            Public TextureNum As UInteger
            Public BottomLeft As Vector2
            Public TopRight As Vector2
            Public LeftBearing As Single
            Public RightBearing As Single
            Public Width As Single
            Public Advance As Single
            Public Code As UInteger
        End Class

        ''' <summary>
        ''' Keyed by each glyph's Code as Integer, so there is one entry per code.
        ''' </summary>
        Public Glyphs As New Dictionary(Of Integer, Glyph)

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Dim Count As UInteger = Reader.ReadUInt32()
            ' A fresh dictionary replaces any earlier glyphs, so reading twice does not mix two
            ' lists.
            Glyphs = New Dictionary(Of Integer, Glyph)
            ' With Count 0 the loop body never runs and the list stays empty.
            For Index As UInteger = 1 To Count
                ' Object initializers run in the order written, which is the order of the glyph's
                ' fields in the data.
                Dim Read As New Glyph With {.TextureNum = Reader.ReadUInt32(), .BottomLeft = Reader.ReadVector2(), .TopRight = Reader.ReadVector2(),
                                            .LeftBearing = Reader.ReadSingle(), .RightBearing = Reader.ReadSingle(), .Width = Reader.ReadSingle(),
                                            .Advance = Reader.ReadSingle(), .Code = Reader.ReadUInt32()}
                ' A repeated code overwrites the earlier glyph. For codes 0x41, 0x42, 0x41, one
                ' warning is added and two glyphs remain, so the next write stores a count of 2,
                ' not 3.
                If Glyphs.ContainsKey(CInt(Read.Code)) Then Warnings.Add(String.Format("The glyph of code 0x{0:X} is there twice; the last one is kept.", Read.Code))
                Glyphs(CInt(Read.Code)) = Read
            Next
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            ' The count comes from the dictionary, so it matches the glyphs written after it.
            Writer.Write(CUInt(Glyphs.Count))
            For Each Written As Glyph In Glyphs.Values
                Writer.Write(Written.TextureNum)
                Writer.Write(Written.BottomLeft)
                Writer.Write(Written.TopRight)
                Writer.Write(Written.LeftBearing)
                Writer.Write(Written.RightBearing)
                Writer.Write(Written.Width)
                Writer.Write(Written.Advance)
                Writer.Write(Written.Code)
            Next
        End Sub
    End Class
End Namespace
