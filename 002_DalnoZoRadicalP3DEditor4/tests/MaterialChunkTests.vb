Imports System.Drawing
Imports SlimDX

''' <summary>
''' The shader, texture, font, skeleton, composite drawable, scenegraph and animation chunk
''' classes: files of them load into their classes and save to the same bytes, and their rules.
''' </summary>
Public Class MaterialChunkTests
    ''' <summary>
    ''' AddTypes runs once, before any test in the class loads or creates chunks.
    ''' </summary>
    Shared Sub New()
        AddTypes()
    End Sub

    ''' <summary>
    ''' Chunk data from values: strings as Pure3D strings, Byte() as they are, numbers as their
    ''' little-endian bytes (Integer, UInteger, UShort, Single), Single() as floats (vectors, matrices).
    ''' </summary>
    Private Shared Function Data(ParamArray Values As Object()) As Byte()
        Using Stream As New IO.MemoryStream(), Writer As New IO.BinaryWriter(Stream)
            For Each Value As Object In Values
                If TypeOf Value Is String Then
                    Dim Bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(CStr(Value))
                    ' A string's length is rounded up to a multiple of 4 and written in one byte,
                    ' then zero-padded. For example, "brick.bmp" has 9 bytes, so the length
                    ' becomes 12 with 3 zeros, "hero" stays 4 with no padding, and "" writes only
                    ' a 0. Above 252 characters the rounded length reaches 256 and CByte throws an
                    ' OverflowException.
                    Dim Length As Integer = (Bytes.Length + 3) And Not 3
                    Writer.Write(CByte(Length))
                    Writer.Write(Bytes)
                    ' The array's upper bound is Length - Bytes.Length - 1, so it holds exactly
                    ' the padding count, and it is empty when no padding is needed.
                    Writer.Write(New Byte(Length - Bytes.Length - 1) {})
                ElseIf TypeOf Value Is Byte() Then
                    Writer.Write(DirectCast(Value, Byte()))
                ElseIf TypeOf Value Is Single() Then
                    For Each Number As Single In DirectCast(Value, Single())
                        Writer.Write(Number)
                    Next
                ElseIf TypeOf Value Is UShort Then
                    Writer.Write(CUShort(Value))
                ElseIf TypeOf Value Is Single Then
                    Writer.Write(CSng(Value))
                ElseIf TypeOf Value Is Integer Then
                    Writer.Write(CInt(Value))
                Else
                    Writer.Write(CUInt(Value))
                End If
            Next
            ' Flushing ensures every written byte is in the stream before ToArray copies it.
            Writer.Flush()
            Return Stream.ToArray()
        End Using
    End Function

    Private Shared Function FourCC(Value As String) As Byte()
        ' The value is padded with NUL characters to 4, so "TEX" becomes four bytes ending in a
        ' zero. Longer values are not cut. The loaded chunks read "TEX" back without the padding.
        Return System.Text.Encoding.ASCII.GetBytes(Value.PadRight(4, ChrW(0)))
    End Function

    ''' <summary>
    ''' A row-major 4×4 identity rotation whose last row carries the translation (1.5, 2, -3). The
    ''' tests read it back as M41 = 1.5 and M43 = -3.
    ''' </summary>
    Private Shared ReadOnly Pose As Single() = {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 1.5F, 2, -3, 1}

    Private Shared Function PNGBytes(Bitmap As Bitmap) As Byte()
        Using Stream As New IO.MemoryStream()
            ' The PNG bytes are embedded as image data, and TextureChunk.GetBitmap decodes them
            ' again.
            Bitmap.Save(Stream, Imaging.ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    Private Shared Function SampleBitmap() As Bitmap
        ' Only two pixels are set: (0,0) and (2,1), the last column of the second row. The
        ' Direct3D test checks these two pixels at their byte offsets.
        Dim Bitmap As New Bitmap(3, 2, Imaging.PixelFormat.Format32bppArgb)
        Bitmap.SetPixel(0, 0, Color.FromArgb(255, 10, 20, 30))
        Bitmap.SetPixel(2, 1, Color.FromArgb(255, 200, 100, 50))
        Return Bitmap
    End Function

    Private Shared Function TextureBytes(Name As String, Png As Byte()) As Byte()
        ' This writes a texture with an image child, which in turn holds an image-data child. The
        ' image data is the PNG's length as a UInt32 followed by the PNG bytes, and the same
        ' header values are used for every texture.
        Return ChunkBytes(Chunk.Types.Texture, Data(Name, 14000UI, 3UI, 2UI, 32UI, 8UI, 1UI, 0UI, 0UI, 0UI),
                          ChunkBytes(Chunk.Types.Image, Data(Name, 14000UI, 3UI, 2UI, 32UI, 0UI, 1UI, 1UI),
                                     ChunkBytes(Chunk.Types.ImageData, Data(CUInt(Png.Length), Png))))
    End Function

    <Fact>
    Public Sub MaterialChunksLoadAndSaveTheSameBytes()
        Dim Png As Byte()
        Using Bitmap As Bitmap = SampleBitmap()
            Png = PNGBytes(Bitmap)
        End Using
        ' The shader's last UInt32, 4, matches its four param children. The shader-param test
        ' shows this count follows the children when it is saved. Each param is a FourCC name
        ' followed by its value.
        Dim Bytes As Byte() = FileBytes(
            ChunkBytes(Chunk.Types.Shader, Data("brick_m", 0UI, "lightmap", 1UI, 4UI, 7UI, 4UI),
                       ChunkBytes(Chunk.Types.ShaderTextureParam, Data(FourCC("TEX"), "brick.bmp")),
                       ChunkBytes(Chunk.Types.ShaderIntParam, Data(FourCC("BLMD"), 1UI)),
                       ChunkBytes(Chunk.Types.ShaderColourParam, Data(FourCC("DIFF"), &HFF8040C0UI)),
                       ChunkBytes(Chunk.Types.ShaderFloatParam, Data(FourCC("SHIN"), 0.25F))),
            TextureBytes("brick.bmp", Png),
            ChunkBytes(Chunk.Types.RandomTexture, Data("grass"), TextureBytes("grass1.bmp", Png)),
            ChunkBytes(Chunk.Types.Sprite, Data("logo.png", 3UI, 2UI, "", 3UI, 2UI, 1UI, 0UI),
                       ChunkBytes(Chunk.Types.Image, Data("logo.png", 14000UI, 3UI, 2UI, 32UI, 0UI, 1UI, 1UI), ChunkBytes(Chunk.Types.ImageData, Data(CUInt(Png.Length), Png)))),
            ChunkBytes(Chunk.Types.TextureFont, Data("font", 0UI, "font_m", 20.0F, 16.0F, 24.0F, 18.0F, 1UI),
                       TextureBytes("font0", Png),
                       ChunkBytes(Chunk.Types.TextureGlyphList, Data(2UI, 0UI, New Single() {0, 0.5F, 0.25F, 1, 1, 2, 10, 13}, 65UI,
                                                                     0UI, New Single() {0.25F, 0.5F, 0.5F, 1, 0, 1, 9, 10}, 66UI))))
        Dim File As File = LoadBytes(Bytes)

        Dim Shader As ShaderChunk = Assert.IsType(Of ShaderChunk)(File.RootChunk.Children(0))
        Assert.Equal("lightmap", Shader.PddiShaderName)
        Assert.Equal(1UI, Shader.HasTranslucency)
        Assert.Equal("brick.bmp", Shader.GetTextureParam("TEX", ""))
        Assert.Equal("brick.bmp", Shader.GetParam(Of ShaderTextureParamChunk)("TEX").Value)
        ' The int param 1 written for BLMD reads back as BlendModes.Alpha.
        Assert.Equal(BlendModes.Alpha, CType(Shader.GetIntParam("BLMD", 0), BlendModes))
        ' The colour param &HFF8040C0 is read as ARGB: alpha FF, red 80, green 40, blue C0. The
        ' colours are compared through ToArgb because Color equality also looks at how the value
        ' was built, not only its ARGB.
        Assert.Equal(Color.FromArgb(&HFF, &H80, &H40, &HC0).ToArgb(), Shader.GetColourParam("DIFF", Color.White).ToArgb())
        Assert.Equal(0.25F, Shader.GetParam(Of ShaderFloatParamChunk)("SHIN").Value)
        Assert.All(Shader.Children, Sub(Child) Assert.IsAssignableFrom(Of ShaderParamChunk)(Child))

        Dim Texture As TextureChunk = Assert.IsType(Of TextureChunk)(File.RootChunk.Children(1))
        Assert.Equal({3UI, 2UI, 32UI, 8UI}, {Texture.Width, Texture.Height, Texture.Bpp, Texture.AlphaDepth})
        Assert.IsType(Of ImageChunk)(Texture.Children(0))
        Assert.IsType(Of ImageDataChunk)(Texture.Children(0).Children(0))
        Using Bitmap As Bitmap = Texture.GetBitmap()
            Assert.Equal(Color.FromArgb(255, 10, 20, 30), Bitmap.GetPixel(0, 0))
        End Using
        ' The image-data chunk is cast to IImageChunk, and its PNG decodes to the 3×2 sample size.
        Using Bitmap As Bitmap = DirectCast(Texture.Children(0).Children(0), IImageChunk).GetBitmap()
            Assert.Equal(New Size(3, 2), Bitmap.Size)
        End Using

        Dim Random As RandomTextureChunk = Assert.IsType(Of RandomTextureChunk)(File.RootChunk.Children(2))
        Assert.Equal("grass1.bmp", Random.GetRandomTexture().Name)
        Dim Sprite As SpriteChunk = Assert.IsType(Of SpriteChunk)(File.RootChunk.Children(3))
        Assert.Equal(3UI, Sprite.NativeX)

        Dim Font As TextureFontChunk = Assert.IsType(Of TextureFontChunk)(File.RootChunk.Children(4))
        Assert.Equal({20.0F, 16.0F, 24.0F, 18.0F}, {Font.FontSize, Font.FontWidth, Font.FontHeight, Font.FontBaseLine})
        Dim Glyphs As TextureGlyphListChunk = Font.GetChildOfType(Of TextureGlyphListChunk)(Chunk.Types.TextureGlyphList)
        ' Glyphs are keyed by character code, in the order they were written.
        Assert.Equal({65, 66}, Glyphs.Glyphs.Keys.ToArray())
        Dim Glyph As TextureGlyphListChunk.Glyph = Glyphs.Glyphs.Values(1)
        Assert.Equal(New Vector2(0.25F, 0.5F), Glyph.BottomLeft)
        Assert.Equal({0.0F, 1.0F, 9.0F, 10.0F}, {Glyph.LeftBearing, Glyph.RightBearing, Glyph.Width, Glyph.Advance})

        ' Saving must give back all five root chunks byte for byte, including the raw PNG bytes.
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    ''' <summary>
    ''' Records what a file's listener hears.
    ''' </summary>
    Private Class Recorder
        Implements IChunkListener

        ''' <summary>
        ''' Holds one line per event, the kind, then the chunk type, then the reason, for example
        ''' "Added ShaderIntParam Create".
        ''' </summary>
        Public ReadOnly Heard As New List(Of String)

        Public Sub OnChunkAdded(Chunk As Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
            Heard.Add("Added " & Chunk.Type.ToString() & " " & Reason.ToString())
        End Sub
        Public Sub OnChunkChanged(Chunk As Chunk, Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
            Heard.Add("Changed " & Chunk.Type.ToString() & " " & Reason.ToString())
        End Sub
        ''' <summary>
        ''' Created, removed and renamed events are ignored, so they never appear in Heard.
        ''' </summary>
        Public Sub OnChunkCreated(Chunk As Chunk) Implements IChunkListener.OnChunkCreated
        End Sub
        Public Sub OnChunkRemoved(Chunk As Chunk, ParentChunk As Chunk, Index As Integer, Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        End Sub
        Public Sub OnChunkRenamed(Chunk As Chunk, OldName As String, Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
        End Sub
    End Class

    <Fact>
    Public Sub SettingAShaderParamAddsOrUpdatesItsChildAndTheCountFollows()
        Dim Listener As New Recorder()
        Dim File As New File(Listener)
        Dim Shader As ShaderChunk = CreateChunk(File, Chunk.Types.Shader)
        Shader.Add(File.RootChunk)
        ' Reading a missing param returns the default without adding a child. The later count of 3
        ' shows that neither DIFF nor LIT was added here.
        Assert.Equal(Color.White, Shader.GetColourParam("DIFF", Color.White))
        Assert.Equal(7UI, Shader.GetIntParam("LIT", 7UI))
        ' The shader's own addition to the root is cleared here, so only the events from the Set
        ' calls that follow are compared.
        Listener.Heard.Clear()

        Shader.SetIntParam("BLMD", BlendModes.Additive)
        ' A second Set for the same name edits the existing child rather than adding one, which is
        ' heard as "Changed … Edit".
        Shader.SetIntParam("BLMD", BlendModes.Subtractive)
        Shader.SetTextureParam("TEX", "a.bmp")
        Shader.SetColourParam("DIFF", Color.Red)

        Assert.Equal({"Added ShaderIntParam Create", "Changed ShaderIntParam Edit", "Added ShaderTextureParam Create", "Added ShaderColourParam Create"}, Listener.Heard.ToArray())
        Assert.Equal(3, Shader.Children.Count)
        Assert.Equal(CUInt(BlendModes.Subtractive), Shader.GetIntParam("BLMD", 0))
        Assert.Equal("a.bmp", Shader.GetTextureParam("TEX", ""))
        ' CreateChunk leaves the shader's names empty and its numbers 0, except the param count,
        ' which is written as 3 from the children. Subtractive is saved as the int 3, and the
        ' colour is saved as its signed ARGB Integer.
        Assert.Equal(FileBytes(ChunkBytes(Chunk.Types.Shader, Data("", 0UI, "", 0UI, 0UI, 0UI, 3UI),
                                          ChunkBytes(Chunk.Types.ShaderIntParam, Data(FourCC("BLMD"), 3UI)),
                                          ChunkBytes(Chunk.Types.ShaderTextureParam, Data(FourCC("TEX"), "a.bmp")),
                                          ChunkBytes(Chunk.Types.ShaderColourParam, Data(FourCC("DIFF"), Color.Red.ToArgb())))), SaveBytes(File))
    End Sub

    <Fact>
    Public Sub ATextureFromABitmapHoldsItAsPNGAndMakesADirect3DTexture()
        Dim File As New File(Nothing)
        Dim Texture As TextureChunk
        Using Bitmap As Bitmap = SampleBitmap()
            Texture = New TextureChunk(File, Bitmap, "a.png")
        End Using
        ' A 32-bit ARGB bitmap gives bpp 32, alpha depth 8 and a single mip level.
        Assert.Equal({3UI, 2UI, 32UI, 8UI, 1UI}, {Texture.Width, Texture.Height, Texture.Bpp, Texture.AlphaDepth, Texture.NumMipMaps})
        Dim Image As ImageChunk = Assert.IsType(Of ImageChunk)(Assert.Single(Texture.Children))
        Assert.Equal({ImageChunk.PNGFormat, 1UI}, {Image.Format, Image.HasAlpha})
        Dim Data As ImageDataChunk = Assert.IsType(Of ImageDataChunk)(Assert.Single(Image.Children))
        ' The stored data starts with the first four bytes of the PNG signature, so the bitmap is
        ' kept as PNG rather than as raw pixels.
        Assert.Equal({&H89, &H50, &H4E, &H47}, Data.Data.Take(4).Select(Function(B) CInt(B)).ToArray())

        Using Direct3D As Direct3D9.Texture = Texture.CreateD3DTexture(Nothing, Direct3D9.Usage.None, Direct3D9.Pool.Managed)
            Assert.Equal({3, 2}, {Direct3D.Width, Direct3D.Height})
            Dim Locked As DataRectangle = Direct3D.LockRectangle(0, Direct3D9.LockFlags.ReadOnly)
            ' The buffer covers two rows of Pitch bytes each, which is the whole 3×2 texture
            ' including any row padding.
            Dim Pixels(Locked.Pitch * 2 - 1) As Byte
            Locked.Data.Read(Pixels, 0, Pixels.Length)
            ' Texture bytes come in B, G, R, A order, so the pixel (R 10, G 20, B 30) reads back
            ' as 30, 20, 10, 255.
            Assert.Equal(New Byte() {30, 20, 10, 255}, Pixels.Take(4).ToArray())
            ' Pixel (2,1) starts one Pitch into the buffer, for row 1, plus 8 bytes, for column 2
            ' at 4 bytes per pixel.
            Assert.Equal(New Byte() {50, 100, 200, 255}, Pixels.Skip(Locked.Pitch + 8).Take(4).ToArray())
        End Using

        ' With bytes that are not a valid image, GetBitmap and CreateD3DTexture both return
        ' Nothing instead of throwing.
        Data.Data = {1, 2, 3}
        Assert.Null(Texture.GetBitmap())
        Assert.Null(Texture.CreateD3DTexture(Nothing, Direct3D9.Usage.None, Direct3D9.Pool.Managed))
    End Sub

    <Fact>
    Public Sub SkeletonChunksLoadAndSaveTheSameBytes()
        Dim Bytes As Byte() = FileBytes(
            ChunkBytes(Chunk.Types.Skeleton, Data("hero", 0UI, 2UI),
                       ChunkBytes(Chunk.Types.SkeletonJoint, Data("Motion_Root", 0UI, 0, -1, -1, -1, -1, Pose),
                                  ChunkBytes(Chunk.Types.SkeletonJointMirrorMap, Data(0UI, 1.0F, 1.0F, -1.0F)),
                                  ChunkBytes(Chunk.Types.SkeletonJointBonePreserve, Data(1UI))),
                       ChunkBytes(Chunk.Types.SkeletonJoint, Data("Pelvis", 0UI, 7, 1, 2, 3, 4, Pose))),
            ChunkBytes(Chunk.Types.Skeleton2, Data("hero2", 1UI, 1UI, 5UI),
                       ChunkBytes(Chunk.Types.SkeletonJoint2, Data("Root", 0UI, Pose))))
        Dim File As File = LoadBytes(Bytes)

        Dim Skeleton As SkeletonChunk = Assert.IsType(Of SkeletonChunk)(File.RootChunk.Children(0))
        ' GetJoints returns only the joint children, in file order.
        Dim Joints As Chunk() = Skeleton.GetJoints()
        Assert.Equal(2, Joints.Length)
        Dim Pelvis As SkeletonJointChunk = Assert.IsType(Of SkeletonJointChunk)(Joints(1))
        Assert.Equal({7, 1, 2, 3, 4}, {Pelvis.DOF, Pelvis.FreeAxis, Pelvis.PrimaryAxis, Pelvis.SecondaryAxis, Pelvis.TwistAxis})
        Dim Joint As ISkeletonJointChunk = Pelvis
        Assert.Equal("Pelvis", Joint.Name)
        Assert.Equal(-3.0F, Joint.RestPose.M43)
        ' The mirror map and bone-preserve chunks are children of the first joint, not of the
        ' skeleton.
        Dim Mirror As SkeletonJointMirrorMapChunk = Assert.IsType(Of SkeletonJointMirrorMapChunk)(Joints(0).Children(0))
        Assert.Equal(-1.0F, Mirror.ZAxisMap)
        Assert.Equal(1UI, Assert.IsType(Of SkeletonJointBonePreserveChunk)(Joints(0).Children(1)).PreserveBoneLengths)

        Dim Skeleton2 As Skeleton2Chunk = Assert.IsType(Of Skeleton2Chunk)(File.RootChunk.Children(1))
        Assert.Equal({1UI, 5UI}, {Skeleton2.Version, Skeleton2.Unknown})
        Assert.IsType(Of SkeletonJoint2Chunk)(Assert.Single(Skeleton2.GetJoints()))
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub ASkeletonWritesTheNumberOfItsJoints()
        ' As the skeleton conversion builds one: joints made from the interface, added later.
        Dim File As New File(Nothing)
        ' The skeleton is created with a joint count of 0, and its joints are added only
        ' afterwards.
        Dim Skeleton As New Skeleton2Chunk(File, "hero", 0, 0)
        Skeleton.Add(File.RootChunk)
        Dim Source As New SkeletonJointChunk(File, "Root", 0UI, -1, -1, -1, -1, -1, Matrix.Identity)
        Dim Joint As ISkeletonJointChunk = Source
        ' Setting Parent through the interface changes the source chunk itself, as the check on
        ' Source.Parent below shows.
        Joint.Parent = 3UI
        Call New SkeletonJoint2Chunk(File, Joint.Name, Joint.Parent, Joint.RestPose).Add(Skeleton, -1, ChangeReasons.Create)
        Call New SkeletonJoint2Chunk(File, "Pelvis", 0UI, Matrix.Identity).Add(Skeleton, -1, ChangeReasons.Create)
        Assert.Equal(3UI, Source.Parent)

        Dim Saved As Byte() = SaveBytes(File)
        ' The count is found by skipping the 12-byte file header, the 12-byte chunk header, the
        ' 5-byte name "hero" (a length byte and 4 characters) and the 4-byte version. Reading 2
        ' there shows the count is taken from the children at save time, not from the
        ' constructor's 0.
        Assert.Equal(2UI, BitConverter.ToUInt32(Saved, 12 + 12 + 5 + 4))
        Dim Loaded As Skeleton2Chunk = LoadBytes(Saved).RootChunk.Children(0)
        ' The parent value copied from the interface survives a save and a reload.
        Assert.Equal(3UI, DirectCast(Loaded.GetJoints()(0), ISkeletonJointChunk).Parent)
    End Sub

    <Fact>
    Public Sub CompositeDrawableChunksLoadAndSaveTheSameBytes()
        ' Each list's UInt32 matches its number of children. In the skin and prop data, the value
        ' after the name reads back as IsTranslucent, 1 for the skin and 0 for the prop, and the
        ' prop's next value, 2, reads back as its joint ID.
        Dim Bytes As Byte() = FileBytes(
            ChunkBytes(Chunk.Types.CompositeDrawable, Data("car", "car_skel"),
                       ChunkBytes(Chunk.Types.CompositeDrawableSkinList, Data(1UI),
                                  ChunkBytes(Chunk.Types.CompositeDrawableSkin, Data("body", 1UI))),
                       ChunkBytes(Chunk.Types.CompositeDrawablePropList, Data(1UI),
                                  ChunkBytes(Chunk.Types.CompositeDrawableProp, Data("wheel", 0UI, 2UI),
                                             ChunkBytes(Chunk.Types.CompositeDrawableSortOrder, Data(0.5F))))),
            ChunkBytes(Chunk.Types.CompositeDrawable2, Data("tree", "tree_skel"),
                       ChunkBytes(Chunk.Types.CompositeDrawablePrimitive, Data("trunk", 4UI))))
        Dim File As File = LoadBytes(Bytes)

        Dim Drawable As CompositeDrawableChunk = Assert.IsType(Of CompositeDrawableChunk)(File.RootChunk.Children(0))
        Assert.Equal("car_skel", Drawable.SkeletonName)
        ' A version-1 composite drawable without a primitive list child returns Nothing here.
        Assert.Null(Drawable.GetPrimitiveList())
        Assert.True(Assert.IsType(Of CompositeDrawableSkinChunk)(Drawable.GetSkinList().Children(0)).IsTranslucent)
        Dim Prop As CompositeDrawablePropChunk = Assert.IsType(Of CompositeDrawablePropChunk)(Drawable.GetPropList().Children(0))
        Assert.Equal({"wheel", "False", "2"}, {Prop.Name, Prop.IsTranslucent.ToString(), Prop.SkeletonJointID.ToString()})
        Assert.Equal(0.5F, Assert.IsType(Of CompositeDrawableSortOrderChunk)(Prop.Children(0)).SortOrder)

        Dim Drawable2 As CompositeDrawable2Chunk = Assert.IsType(Of CompositeDrawable2Chunk)(File.RootChunk.Children(1))
        ' A CompositeDrawable2 holds its primitives directly, so it returns itself as its
        ' primitive list.
        Assert.Same(Drawable2, Drawable2.GetPrimitiveList())
        Assert.Equal(4UI, Assert.IsType(Of CompositeDrawablePrimitiveChunk)(Drawable2.Children(0)).SkeletonJointID)
        Assert.Equal(Bytes, SaveBytes(File))

        ' A new prop, as the New Chunk window makes one, is counted in its list.
        Dim NewProp As New CompositeDrawablePropChunk(File, 0, 0, "")
        ' The sort order is attached to the new prop before the prop joins the list, as the New
        ' Chunk window builds it.
        Call New CompositeDrawableSortOrderChunk(File, 0.5F).Add(NewProp, -1, ChangeReasons.Create)
        NewProp.Add(Drawable.GetPropList())
        ' After a save and a reload, the prop list has two children: the loaded wheel and the new
        ' prop.
        Assert.Equal(2UI, LoadBytes(SaveBytes(File)).RootChunk.Children(0).GetChildOfType(Of Chunk)(Chunk.Types.CompositeDrawablePropList).Children.Count)
    End Sub

    <Fact>
    Public Sub ScenegraphAndAnimationChunksLoadAndSaveTheSameBytes()
        Dim Bytes As Byte() = FileBytes(
            ChunkBytes(Chunk.Types.Scenegraph, Data("pickup", 0UI),
                       ChunkBytes(Chunk.Types.OldScenegraphRoot, {},
                                  ChunkBytes(Chunk.Types.OldScenegraphBranch, Data("root", 2UI),
                                             ChunkBytes(Chunk.Types.OldScenegraphTransform, Data("move", 1UI, Pose),
                                                        ChunkBytes(Chunk.Types.OldScenegraphDrawable, Data("coin", "coin_m", 1UI),
                                                                   ChunkBytes(Chunk.Types.OldScenegraphSortOrder, Data(0.75F)))),
                                             ChunkBytes(Chunk.Types.OldScenegraphVisibility, Data("show", 0UI, 0UI))))),
            ChunkBytes(Chunk.Types.OldBillboardQuadGroup, Data(2UI, "glow", "glow_m", 1UI, 0UI, 1UI, 1UI),
                       ChunkBytes(Chunk.Types.OldBillboardQuad, Data(2UI, "quad", FourCC("SPRT"), New Single() {1, 2, 3}, &HFFFFFFFFUI, New Single() {0, 0, 1, 0, 1, 1, 0, 1, 2, 2, 0, 0, 0})),
                       ChunkBytes(Chunk.Types.OldBillboardDisplayInfo, Data(0UI, New Single() {0, 0, 0.5F, 1}, FourCC("NONE"), New Single() {0, 0, 1, 2}))),
            ChunkBytes(Chunk.Types.OldFrameController, Data(0UI, "coin_fc", FourCC("PTRN"), 0.0F, "coin", "coin_spin")),
            ChunkBytes(Chunk.Types.MultiController, Data("coin_controller", 0UI, 30.0F, 30.0F, 1UI),
                       ChunkBytes(Chunk.Types.MultiControllerTracks, Data(1UI, "coin_fc", 0.0F, 30.0F, 1.0F))),
            ChunkBytes(Chunk.Types.Animation, Data(0UI, "coin_spin", FourCC("PTRN"), 30.0F, 30.0F, 1UI),
                       ChunkBytes(Chunk.Types.EntityChannel, Data(0UI, FourCC("TEX"), 2UI, CUShort(0), CUShort(15), "coin1.bmp", "coin2.bmp")),
                       ChunkBytes(Chunk.Types.Vector3DOFChannel, Data(0UI, FourCC("TRAN"), 1UI, CUShort(0), New Single() {1, 2, 3}))),
            ChunkBytes(Chunk.Types.AnimatedObject, Data(0UI, "door", "door_cd", 0UI)),
            ChunkBytes(Chunk.Types.StatePropDataV1, Data(0UI, "crate", "crate_cd", 1UI),
                       ChunkBytes(Chunk.Types.StatePropStateDataV1, Data("intact", 0UI, 0UI, 1UI, 0UI, 0UI, 0UI, 0.0F),
                                  ChunkBytes(Chunk.Types.StatePropVisibilitiesData, Data("lid", 0UI)))),
            ChunkBytes(Chunk.Types.History, Data(CUShort(2), "Exported by hand", "Edited")),
            ChunkBytes(Chunk.Types.ExportInfo, Data("info"),
                       ChunkBytes(Chunk.Types.ExportInfoNamedString, Data("Tool", "p3dexp")),
                       ChunkBytes(Chunk.Types.ExportInfoNamedInt, Data("Build", 42UI))))
        Dim File As File = LoadBytes(Bytes)
        Dim Root As Chunk = File.RootChunk

        ' The branch is found by type and by the name "root", two levels under the scenegraph.
        Dim Branch As OldScenegraphBranchChunk = Root.Children(0).Children(0).GetChildOfType(Of OldScenegraphBranchChunk)(Chunk.Types.OldScenegraphBranch, "root", False)
        Dim Transform As OldScenegraphTransformChunk = Assert.IsType(Of OldScenegraphTransformChunk)(Branch.Children(0))
        ' The transform matrix is the Pose array, so its translation X, M41, is 1.5.
        Assert.Equal(1.5F, Transform.Transform.M41)
        Dim Drawable As OldScenegraphDrawableChunk = Assert.IsType(Of OldScenegraphDrawableChunk)(Transform.Children(0))
        Assert.Equal({"coin_m", "True"}, {Drawable.DrawableName, Drawable.IsTranslucent.ToString()})
        Assert.Equal(0.75F, Drawable.GetChildOfType(Of OldScenegraphSortOrderChunk)(Chunk.Types.OldScenegraphSortOrder).SortOrder)
        ' The visibility chunk's zero values read back as not visible.
        Assert.False(Assert.IsType(Of OldScenegraphVisibilityChunk)(Branch.Children(1)).IsVisible)

        Dim Group As OldBillboardQuadGroupChunk = Assert.IsType(Of OldBillboardQuadGroupChunk)(Root.Children(1))
        Assert.Equal({"glow", "glow_m"}, {Group.Name, Group.Shader})
        Assert.Equal(New Vector3(1, 2, 3), Assert.IsType(Of OldBillboardQuadChunk)(Group.Children(0)).Translation)
        Assert.Equal(New Quaternion(0, 0, 0.5F, 1), Assert.IsType(Of OldBillboardDisplayInfoChunk)(Group.Children(1)).Rotation)

        Dim Controller As OldFrameControllerChunk = Assert.IsType(Of OldFrameControllerChunk)(Root.Children(2))
        ' Type2 is the FourCC "PTRN" without its padding NUL.
        Assert.Equal({"coin_fc", "PTRN", "coin", "coin_spin"}, {Controller.Name, Controller.Type2, Controller.HierarchyName, Controller.AnimationName})
        Assert.IsType(Of MultiControllerChunk)(Root.Children(3))
        Assert.Equal("coin_fc", Assert.IsType(Of MultiControllerTracksChunk)(Root.Children(3).Children(0)).Tracks.Single().Name)
        Dim Animation As AnimationChunk = Assert.IsType(Of AnimationChunk)(Root.Children(4))
        Assert.Equal("coin_spin", Animation.Name)
        Dim Channel As EntityChannelChunk = Assert.IsType(Of EntityChannelChunk)(Animation.Children(0))
        Assert.Equal({"TEX", "coin1.bmp", "coin2.bmp"}, {Channel.Param}.Concat(Channel.Values).ToArray())
        Assert.Equal(New Vector3(1, 2, 3), Assert.IsType(Of Vector3DOFChannelChunk)(Animation.Children(1)).Values.Single())
        Assert.Equal("door_cd", Assert.IsType(Of AnimatedObjectChunk)(Root.Children(5)).FactoryName)
        Assert.Equal("crate_cd", Assert.IsType(Of StatePropDataV1Chunk)(Root.Children(6)).ObjectFactoryName)
        ' The state's visibility child named "lid" is found by name, and its 0 reads back as not
        ' visible.
        Assert.False(Root.Children(6).Children(0).GetChildOfType(Of StatePropVisibilitiesDataChunk)(Chunk.Types.StatePropVisibilitiesData, "lid", False).Visible)
        Assert.Equal({"Exported by hand", "Edited"}, Assert.IsType(Of HistoryChunk)(Root.Children(7)).History.ToArray())
        Assert.IsType(Of ExportInfoChunk)(Root.Children(8))
        Assert.Equal("p3dexp", Assert.IsType(Of ExportInfoNamedStringChunk)(Root.Children(8).Children(0)).Value)
        Assert.Equal(42UI, Assert.IsType(Of ExportInfoNamedIntChunk)(Root.Children(8).Children(1)).Value)

        ' Saving must reproduce all nine root chunks and their nested children byte for byte.
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

End Class
