Imports System.Drawing

''' <summary>
''' Each test hand-builds chunk bytes in the layout the chunk classes read, checks the typed fields
''' that come out, and requires saving to reproduce the input byte for byte.
''' </summary>
Public Class OtherChunkTests
    ''' <summary>
    ''' A shared constructor runs once, before the class is first used, so AddTypes has run before
    ''' any test loads bytes.
    ''' </summary>
    Shared Sub New()
        AddTypes()
    End Sub

    ''' <summary>
    ''' Runs Write against a BinaryWriter over a fresh memory stream and returns everything written;
    ''' BinaryWriter writes numbers little-endian.
    ''' </summary>
    Private Shared Function Data(Write As Action(Of IO.BinaryWriter)) As Byte()
        Using Stream As New IO.MemoryStream()
            Write(New IO.BinaryWriter(Stream))
            Return Stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub FrontendChunksRoundTrip()
        ' The field order (name, version, resolution, then platform and the three paths) is the
        ' order the assertions below expect the project chunk to read.
        Dim Project As Byte() = Data(Sub(W)
                                         WriteString(W, "frontend.prj") : W.Write(1UI) : W.Write(640UI) : W.Write(480UI)
                                         WriteString(W, "PC") : WriteString(W, "pages\") : WriteString(W, "resource\") : WriteString(W, "screens\")
                                     End Sub)
        Dim Screen As Byte() = Data(Sub(W)
                                        ' The 2UI is the page count and is followed by exactly
                                        ' that many page names.
                                        WriteString(W, "main.scr") : W.Write(1UI) : W.Write(2UI) : WriteString(W, "main.pag") : WriteString(W, "back.pag")
                                    End Sub)
        Dim Page As Byte() = Data(Sub(W)
                                      WriteString(W, "main.pag") : W.Write(1UI) : W.Write(640UI) : W.Write(480UI)
                                  End Sub)
        ' Shared by the sprite and the text data. The positions are written as signed Integers so
        ' that -10 survives. &HFF804020 is an Integer literal, so four bytes are written, and it
        ' must read back as the ARGB colour checked below. The 100UI is what the text chunk
        ' reports as DimensionX.
        Dim Visual As Action(Of IO.BinaryWriter) = Sub(W)
                                                    W.Write(1UI) : W.Write(-10) : W.Write(20) : W.Write(100UI) : W.Write(50UI) : W.Write(2UI) : W.Write(3UI)
                                                    W.Write(&HFF804020) : W.Write(128UI) : W.Write(0.5F)
                                                End Sub
        Dim Sprite As Byte() = Data(Sub(W)
                                        ' After the shared visual fields comes an image count, 2,
                                        ' followed by that many names.
                                        WriteString(W, "Logo") : Visual(W) : W.Write(2UI) : WriteString(W, "logo.png") : WriteString(W, "logo2.png")
                                    End Sub)
        Dim Text As Byte() = Data(Sub(W)
                                      WriteString(W, "Title") : Visual(W) : WriteString(W, "Style")
                                      ' The single byte is read as ShadowEnabled, and the signed
                                      ' pair 2, -2 as the shadow offsets; the remaining values are
                                      ' only carried through to the save.
                                      W.Write(CByte(1)) : W.Write(&HFF000000) : W.Write(2) : W.Write(-2) : W.Write(1UI)
                                  End Sub)
        Dim Image As Byte() = Data(Sub(W)
                                       WriteString(W, "logo.png") : W.Write(1UI) : WriteString(W, "art\logo.png")
                                   End Sub)
        Dim Style As Byte() = Data(Sub(W)
                                       WriteString(W, "Style") : W.Write(1UI) : WriteString(W, "fonts\style.txt") : WriteString(W, "font.p3d")
                                   End Sub)
        ' The layer has typed children, yet the test expects the layer itself to load as an
        ' UnknownChunk, so the sprite and text must still be parsed beneath it.
        Dim Layer As Byte() = ChunkBytes(Chunk.Types.FrontendLayer, Data(Sub(W) WriteString(W, "Foreground")), ChunkBytes(Chunk.Types.FrontendMultiSprite, Sprite), ChunkBytes(Chunk.Types.FrontendMultiText, Text))
        ' ChunkBytes nests: the project holds the screen and the page, the page holds the layer,
        ' and the image and style resources sit beside the project under the root.
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.FrontendProject, Project, ChunkBytes(Chunk.Types.FrontendScreen, Screen), ChunkBytes(Chunk.Types.FrontendPage, Page, Layer)),
                                        ChunkBytes(Chunk.Types.FrontendImageResource, Image), ChunkBytes(Chunk.Types.FrontendTextStyleResource, Style))
        Dim File As File = LoadBytes(Bytes)

        Dim ProjectChunk As FrontendProjectChunk = Assert.IsType(Of FrontendProjectChunk)(File.RootChunk.Children(0))
        Assert.Equal({"frontend.prj", "PC", "pages\", "resource\", "screens\"}, {ProjectChunk.Name, ProjectChunk.Platform, ProjectChunk.PagePath, ProjectChunk.ResourcePath, ProjectChunk.ScreenPath})
        Assert.Equal({1UI, 640UI, 480UI}, {ProjectChunk.Version, ProjectChunk.ResolutionX, ProjectChunk.ResolutionY})
        Dim ScreenChunk As FrontendScreenChunk = Assert.IsType(Of FrontendScreenChunk)(ProjectChunk.Children(0))
        Assert.Equal({"main.pag", "back.pag"}, ScreenChunk.PageNames)
        Dim PageChunk As FrontendPageChunk = Assert.IsType(Of FrontendPageChunk)(ProjectChunk.Children(1))
        Assert.Equal("main.pag", PageChunk.Name)
        Assert.Equal(480UI, PageChunk.ResolutionY)
        Dim LayerChunk As UnknownChunk = Assert.IsType(Of UnknownChunk)(PageChunk.Children(0))
        Dim SpriteChunk As FrontendMultiSpriteChunk = Assert.IsType(Of FrontendMultiSpriteChunk)(LayerChunk.Children(0))
        Assert.Equal({"logo.png", "logo2.png"}, SpriteChunk.ImageNames)
        Assert.Equal({-10, 20}, {SpriteChunk.PositionX, SpriteChunk.PositionY})
        Assert.Equal(Color.FromArgb(255, 128, 64, 32).ToArgb(), SpriteChunk.Colour.ToArgb())
        Assert.Equal(0.5F, SpriteChunk.RotationValue)
        Dim TextChunk As FrontendMultiTextChunk = Assert.IsType(Of FrontendMultiTextChunk)(LayerChunk.Children(1))
        Assert.Equal("Style", TextChunk.TextStyleName)
        Assert.Equal(CByte(1), TextChunk.ShadowEnabled)
        Assert.Equal({2, -2}, {TextChunk.ShadowOffsetX, TextChunk.ShadowOffsetY})
        Assert.Equal(100UI, TextChunk.DimensionX)
        Assert.Equal("art\logo.png", Assert.IsType(Of FrontendImageResourceChunk)(File.RootChunk.Children(1)).Filename)
        Assert.Equal("font.p3d", Assert.IsType(Of FrontendTextStyleResourceChunk)(File.RootChunk.Children(2)).InventoryName)
        ' Only the typed chunks are checked for warnings; the layer, loaded as unknown, is left
        ' out.
        Assert.All(New Chunk() {ProjectChunk, ScreenChunk, PageChunk, SpriteChunk, TextChunk, File.RootChunk.Children(1), File.RootChunk.Children(2)}, Sub(C) Assert.Empty(C.Warnings))
        ' Any field that is read but not written back, or is written in a different order, fails
        ' this comparison.
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub FrontendLanguageRoundTripsAndReadsItsStrings()
        ' The strings are UTF-16 with a null after each. "Start" plus its null is 6 characters, or
        ' 12 bytes, so "Options" starts at offset 12, the second offset written below.
        Dim Buffer As Byte() = System.Text.Encoding.Unicode.GetBytes("Start" & vbNullChar & "Options" & vbNullChar)
        Dim Language As Byte() = Data(Sub(W)
                                          ' The layout is: language byte, string count 2, modulo
                                          ' 1000, buffer length, then one hash per string (226 and
                                          ' 531, the hashes of "AB" and "ABC" modulo 1000), one
                                          ' offset per string (0 and 12), and the buffer.
                                          WriteString(W, "srr2") : W.Write(CByte(AscW("F"c))) : W.Write(2UI) : W.Write(1000UI) : W.Write(CUInt(Buffer.Length))
                                          W.Write(226UI) : W.Write(531UI) : W.Write(0UI) : W.Write(12UI) : W.Write(Buffer)
                                      End Sub)
        ' The language chunk is a child of a text bible chunk named "srr2", which is why it is
        ' reached through Children(0).Children(0).
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.FrontendTextBible, Data(Sub(W) WriteString(W, "srr2")), ChunkBytes(Chunk.Types.FrontendLanguage, Language)))
        Dim File As File = LoadBytes(Bytes)
        Dim LanguageChunk As FrontendLanguageChunk = Assert.IsType(Of FrontendLanguageChunk)(File.RootChunk.Children(0).Children(0))
        ' The byte written as the character F must map to French.
        Assert.Equal(FrontendLanguageChunk.Languages.French, LanguageChunk.Language)
        Assert.Equal(1000UI, LanguageChunk.Modulo)
        Assert.Equal(2UI, LanguageChunk.NumStrings)
        Assert.Equal(531UI, LanguageChunk.Hashes(1))
        Assert.Equal({"Start", "Options"}, {LanguageChunk.GetStringFromIndex(0), LanguageChunk.GetStringFromIndex(1)})
        Assert.Empty(LanguageChunk.Warnings)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub NameHashIsTakenModuloModulo()
        ' No file is loaded; only Modulo is set, and GetNameHash is checked against it.
        Dim LanguageChunk As New FrontendLanguageChunk(Nothing, Chunk.Types.FrontendLanguage) With {.Modulo = 1000}
        ' "AB": 65 * 64 + 66 = 4226; "ABC": 4226 * 64 + 67 = 270531.
        Assert.Equal(226UI, LanguageChunk.GetNameHash("AB"))
        ' 270531 modulo 1000 leaves 531.
        Assert.Equal(531UI, LanguageChunk.GetNameHash("ABC"))
        ' With Modulo 0 the full hash comes back rather than a division by zero.
        LanguageChunk.Modulo = 0
        Assert.Equal(270531UI, LanguageChunk.GetNameHash("ABC"))
    End Sub

    <Fact>
    Public Sub OldSpriteEmitterRoundTrips()
        Dim Emitter As Byte() = Data(Sub(W)
                                         ' AngleMode and TextureAnimMode are fixed four-byte
                                         ' fields, and "L" is padded with zero bytes to fill its
                                         ' four.
                                         W.Write(0UI) : WriteString(W, "smoke") : WriteString(W, "smoke_m")
                                         W.Write(System.Text.Encoding.ASCII.GetBytes("ALGN")) : W.Write(0.25F) : W.Write(New Byte() {AscW("L"c), 0, 0, 0}) : W.Write(4UI) : W.Write(15UI)
                                     End Sub)
        ' The particle system and base emitter carry plain four-byte data; only the sprite emitter
        ' between them is checked, but all three must save unchanged.
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.OldParticleSystem, {1, 0, 0, 0}, ChunkBytes(Chunk.Types.OldSpriteEmitter, Emitter, ChunkBytes(Chunk.Types.OldBaseEmitter, {2, 0, 0, 0}))))
        Dim File As File = LoadBytes(Bytes)
        Dim EmitterChunk As OldSpriteEmitterChunk = Assert.IsType(Of OldSpriteEmitterChunk)(File.RootChunk.Children(0).Children(0))
        ' The padded field reads back as "L" without its zeros, yet the save at the end must
        ' rebuild all four bytes.
        Assert.Equal({"smoke", "smoke_m", "ALGN", "L"}, {EmitterChunk.Name, EmitterChunk.ShaderName, EmitterChunk.AngleMode, EmitterChunk.TextureAnimMode})
        Assert.Equal(0.25F, EmitterChunk.Angle)
        Assert.Equal({4UI, 15UI}, {EmitterChunk.NumTextureFrames, EmitterChunk.TextureFrameRate})
        Assert.Empty(EmitterChunk.Warnings)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub
End Class
