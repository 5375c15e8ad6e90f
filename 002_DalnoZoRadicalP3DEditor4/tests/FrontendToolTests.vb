Imports DalnoZo
Imports HitAndRun = DalnoZo.Radical.Simpsons.HitAndRun

''' <summary>
''' The frontend, frontend language, character and pickup tools, run from the Tools menu on the
''' selected chunk, with their file dialog and rename window answered.
''' </summary>
Public Class FrontendToolTests
    ''' <summary>
    ''' Creates the chunk for the parent's File, names it only when a name is given, then attaches
    ''' it. The double cast lets a value typed as the generic T reach NamedChunk, so passing a name
    ''' for a chunk that is not a NamedChunk fails the cast.
    ''' </summary>
    Private Shared Function Add(Of T As Chunk)(Parent As Chunk, Type As Chunk.Types, Optional Name As String = Nothing) As T
        Dim Child As T = DirectCast(CreateChunk(Parent.File, Type), T)
        If Name IsNot Nothing Then DirectCast(DirectCast(Child, Chunk), NamedChunk).Name = Name
        Child.Add(Parent)
        Return Child
    End Function

    ''' <summary>
    ''' Saves through the window to a new temp file, asserts the save succeeded, and loads the
    ''' result into a fresh File. Assertions on the returned root therefore check what was written
    ''' to disk, not the in-memory chunks.
    ''' </summary>
    Private Shared Function Reload(Window As MainWindow, LoadedFile As MainWindow.LoadedFile, Name As String) As Chunk
        Dim FilePath As String = WriteTempFile(Name, {})
        Assert.True(Window.SaveFile(LoadedFile, FilePath))
        Dim File As New File(Nothing)
        File.Load(FilePath)
        Return File.RootChunk
    End Function

    ''' <summary>
    ''' Runs the tool named ItemText on the chunk, typing NewName into the first rename window it
    ''' shows, or cancelling that window when NewName is Nothing.
    ''' </summary>
    Private Shared Sub Rename(Window As MainWindow, Chunk As Chunk, ItemText As String, NewName As String)
        ' The flag makes only the first rename window get answered; any later window returns at
        ' once. It also lets the final assert prove that a window appeared at all.
        Dim Answered As Boolean = False
        AnswerWindows(Of RenameCarWindow)(Sub(RenameWindow)
                                              If Answered Then Return
                                              Answered = True
                                              ' A cancelled rename still gets text, so a name that
                                              ' stays unchanged shows the cancel was honoured
                                              ' rather than the text being empty.
                                              RenameWindow.TextBox1.Text = If(NewName, "ignored")
                                              If NewName Is Nothing Then RenameWindow.CancelButton2.PerformClick() Else RenameWindow.OKButton.PerformClick()
                                          End Sub, Sub() Assert.Empty(RunTool(Window, Chunk, ItemText)))
        Assert.True(Answered)
    End Sub

    Private Shared Sub ClickFileTool(Window As MainWindow, Chunk As Chunk, ItemText As String, FileName As String)
        ' The file dialog the tool opens is answered with FileName, and the tool must show no
        ' messages.
        Assert.Empty(RunTool(Window, Chunk, ItemText, FileName))
    End Sub

    <Fact>
    Public Sub ExportsAFrontendProjectAndImportsItIntoAnotherFile()
        ' The folder of a throwaway temp file serves as the export folder.
        Dim Folder As String = IO.Path.GetDirectoryName(WriteTempFile("x", {}))
        Dim ProjectPath As String = IO.Path.Combine(Folder, "frontend.prj")
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Original As MainWindow.LoadedFile = Window.NewFile()
                          Dim Project As FrontendProjectChunk = Add(Of FrontendProjectChunk)(Original.File.RootChunk, Chunk.Types.FrontendProject, "frontend.prj")
                          Project.Version = 1 : Project.ResolutionX = 640 : Project.ResolutionY = 480
                          ' PagePath and ScreenPath are relative folders. Export puts page
                          ' documents under Folder\pages, as the asserts after the export check.
                          Project.Platform = "PC" : Project.PagePath = "pages\" : Project.ResourcePath = "resource\" : Project.ScreenPath = "screens\"
                          Dim Page As FrontendPageChunk = Add(Of FrontendPageChunk)(Project, Chunk.Types.FrontendPage, "main.pag")
                          Page.ResolutionX = 640 : Page.ResolutionY = 480
                          Add(Of FrontendImageResourceChunk)(Page, Chunk.Types.FrontendImageResource, "logo.png").Filename = "art\logo.png"
                          Dim Layer As UnknownChunk = Add(Of UnknownChunk)(Page, Chunk.Types.FrontendLayer)
                          ' The layer has no typed class here, so its bytes are carried as raw
                          ' data that the export and import must carry through unchanged.
                          Layer.Data = {4, 1, 2, 3, 0}
                          Dim Sprite As FrontendMultiSpriteChunk = Add(Of FrontendMultiSpriteChunk)(Layer, Chunk.Types.FrontendMultiSprite, "Logo")
                          ' A negative position, a fractional rotation, a colour with alpha and
                          ' two image names are values a text round trip has to keep exactly.
                          Sprite.PositionX = -10 : Sprite.RotationValue = 0.1F : Sprite.Colour = Drawing.Color.FromArgb(&H80FF4020) : Sprite.ImageNames = {"logo.png", "logo2.png"}
                          Dim Text As FrontendMultiTextChunk = Add(Of FrontendMultiTextChunk)(Layer, Chunk.Types.FrontendMultiText, "Title")
                          Text.TextStyleName = "Style" : Text.ShadowOffsetY = -2
                          Add(Of FrontendPageChunk)(Project, Chunk.Types.FrontendPage, "back.pag")
                          Add(Of FrontendScreenChunk)(Project, Chunk.Types.FrontendScreen, "menus\main.scr").PageNames = {"main.pag", "back.pag"}

                          ClickFileTool(Window, Project, "Export Project...", ProjectPath)
                          Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "pages", "main.pag")))
                          Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "pages", "back.pag")))
                          Assert.Contains("<FrontendMultiSprite Name=""Logo""", IO.File.ReadAllText(IO.Path.Combine(Folder, "pages", "main.pag")))

                          ' The import goes into an empty project in a second file. Both files are
                          ' then saved, reloaded and compared byte for byte, so every field the
                          ' export wrote must be rebuilt.
                          Dim Imported As MainWindow.LoadedFile = Window.NewFile()
                          Dim Empty As FrontendProjectChunk = Add(Of FrontendProjectChunk)(Imported.File.RootChunk, Chunk.Types.FrontendProject, "new.prj")
                          ClickFileTool(Window, Empty, "Import Project...", ProjectPath)
                          Assert.Equal(Bytes(Reload(Window, Original, "original.p3d")), Bytes(Reload(Window, Imported, "imported.p3d")))
                          ' Children come back in the original order, pages first and then the
                          ' screen.
                          Assert.Equal({"main.pag", "back.pag", "menus\main.scr"}, Empty.Children.Select(Function(C) DirectCast(C, NamedChunk).Name))
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub AProjectNamingOnlyAScreenGetsThoseOfItsPagesThatHaveDocuments()
        ' The project document lists only a screen and no pages, so any pages have to be found
        ' through the screen's own document.
        Dim Folder As String = IO.Path.GetDirectoryName(WriteTempFile("frontend.prj", Text.Encoding.UTF8.GetBytes("<FrontendProject Name=""frontend.prj"" PagePath=""pages\"" ScreenPath=""screens\""><FrontendScreen Name=""main.scr"" /></FrontendProject>")))
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "screens"))
        ' The screen names two pages, but only main.pag gets a document below. The expected
        ' children show that the page with no document is left out.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "screens", "main.scr"), "<FrontendScreen Name=""main.scr""><PageNames>main.pag</PageNames><PageNames>gone.pag</PageNames></FrontendScreen>")
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "pages"))
        IO.File.WriteAllText(IO.Path.Combine(Folder, "pages", "main.pag"), "<FrontendPage Name=""main.pag"" ResolutionX=""640"" />")
        Dim Project As New FrontendProjectChunk(New File(Nothing), Chunk.Types.FrontendProject)
        ' The project is updated straight from the file path, without the window.
        UpdateFrontendProjectChunk(Project, IO.Path.Combine(Folder, "frontend.prj"), ChangeReasons.Edit)
        ' The page found through the screen is placed before the screen.
        Assert.Equal({"main.pag", "main.scr"}, Project.Children.Select(Function(C) DirectCast(C, NamedChunk).Name))
        ' 640 comes from the page document, so the page's contents are loaded, not only its name.
        Assert.Equal(640UI, DirectCast(Project.Children(0), FrontendPageChunk).ResolutionX)
    End Sub

    <Fact>
    Public Sub ImportingAScreenOrPageFromAFileThatIsNotXMLShowsTheError()
        Dim BadPath As String = WriteTempFile("bad.scr", Text.Encoding.ASCII.GetBytes("not xml"))
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Project As FrontendProjectChunk = Add(Of FrontendProjectChunk)(Window.NewFile().File.RootChunk, Chunk.Types.FrontendProject, "frontend.prj")
                          Dim Screen As FrontendScreenChunk = Add(Of FrontendScreenChunk)(Project, Chunk.Types.FrontendScreen, "main.scr")
                          Screen.PageNames = {"main.pag"}
                          ' A file that is not XML produces exactly one message.
                          Assert.Single(RunTool(Window, Screen, "Import Screen...", BadPath))
                          ' The failed import leaves the screen's existing page list untouched.
                          Assert.Equal({"main.pag"}, Screen.PageNames)
                          Assert.Single(RunTool(Window, Add(Of FrontendPageChunk)(Project, Chunk.Types.FrontendPage, "main.pag"), "Import Page...", BadPath))
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub ExportsALanguageAsINIAndImportsAnEditedINI()
        Dim IniPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(WriteTempFile("x", {})), "english.ini")
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.NewFile()
                          Dim Language As FrontendLanguageChunk = Add(Of FrontendLanguageChunk)(LoadedFile.File.RootChunk, Chunk.Types.FrontendLanguage, "english")
                          Language.Modulo = 65521
                          Dim Greeting As UInteger = Language.GetNameHash("GREETING")
                          Dim Farewell As UInteger = Language.GetNameHash("FAREWELL")
                          Language.Hashes = {Greeting, Farewell}
                          ' In UTF-16, "Hello" plus its null is 6 characters, which is 12 bytes,
                          ' so the second string starts at byte offset 12.
                          Language.Offsets = {0, 12}
                          Language.Buffer = Text.Encoding.Unicode.GetBytes("Hello" & vbNullChar & "Bye" & vbLf & "now" & vbNullChar)
                          ' Only GREETING has a known name; FAREWELL is written as its hash.
                          HitAndRun.Util.TextEntries(Greeting) = New HitAndRun.Util.TextEntry With {.Name = "GREETING"}
                          ' TextEntries is shared state. The Finally removes the added name even
                          ' when the export fails, so other tests do not see it.
                          Try
                              ClickFileTool(Window, Language, "Export Language...", IniPath)
                          Finally
                              HitAndRun.Util.TextEntries.Remove(Greeting)
                          End Try
                          ' A hash with no known name is written as 0x followed by its hexadecimal
                          ' value, and the line feed in the string is written as \n.
                          Dim FarewellKey As String = "0x" & Hex(Farewell)
                          Assert.Equal({"[CustomText]", "GREETING=Hello", FarewellKey & "=Bye\nnow"}, IO.File.ReadAllLines(IniPath, Text.Encoding.Unicode))

                          ' The edited INI has a comment, a value with a trailing space, a blank
                          ' line and a second [CustomText] section adding EXTRA. All of these must
                          ' be read as part of the one language.
                          IO.File.WriteAllLines(IniPath, {"; edited", "[CustomText]", "GREETING=Hi there ", FarewellKey & "=Bye\nnow", "", "[CustomText]", "EXTRA=New"}, Text.Encoding.Unicode)
                          ClickFileTool(Window, Language, "Import Language...", IniPath)
                          Dim Saved As New HitAndRun.FrontendLanguage
                          ' The language is read back from the reloaded file, so the check covers
                          ' what the import saved.
                          Saved.Load(Reload(Window, LoadedFile, "language.p3d").GetChildOfType(Of FrontendLanguageChunk)(Chunk.Types.FrontendLanguage))
                          ' The new EXTRA entry follows the two existing ones, under the hash
                          ' GetNameHash gives for its name.
                          Assert.Equal({Greeting, Farewell, Language.GetNameHash("EXTRA")}, Saved.Entries.Select(Function(E) E.Hash))
                          ' The trailing space is kept, and \n is turned back into a line feed.
                          Assert.Equal({"Hi there ", "Bye" & vbLf & "now", "New"}, Saved.Entries.Select(Function(E) E.String))
                          Window.Close()
                      End Sub)
    End Sub

    ''' <summary>
    ''' Builds a character named homer whose name is also held as a reference by the drawable's and
    ''' skin's skeleton fields, two frame controllers (PTRN and TEX) and a scenegraph drawable
    ''' nested under a branch.
    ''' </summary>
    Private Shared Sub AddCharacterChunks(Root As Chunk)
        Add(Of SkeletonChunk)(Root, Chunk.Types.Skeleton, "homer")
        Add(Of CompositeDrawableChunk)(Root, Chunk.Types.CompositeDrawable, "homer_h").SkeletonName = "homer"
        Add(Of MultiControllerChunk)(Root, Chunk.Types.MultiController, "homer")
        Add(Of SkinChunk)(Root, Chunk.Types.Skin, "homer_skin").SkeletonName = "homer"
        Dim Walk As OldFrameControllerChunk = Add(Of OldFrameControllerChunk)(Root, Chunk.Types.OldFrameController, "walk")
        Walk.Type2 = "PTRN" : Walk.HierarchyName = "homer"
        Dim Shade As OldFrameControllerChunk = Add(Of OldFrameControllerChunk)(Root, Chunk.Types.OldFrameController, "shade")
        Shade.Type2 = "TEX" : Shade.HierarchyName = "homer"
        Dim SceneRoot As Chunk = Add(Of UnknownChunk)(Add(Of UnknownChunk)(Root, Chunk.Types.Scenegraph), Chunk.Types.OldScenegraphRoot)
        Add(Of OldScenegraphDrawableChunk)(Add(Of OldScenegraphBranchChunk)(SceneRoot, Chunk.Types.OldScenegraphBranch, "root"), Chunk.Types.OldScenegraphDrawable, "homer").DrawableName = "homer"
    End Sub

    ''' <summary>
    ''' Lists the root's named children, then the drawable's and skin's skeleton names, the
    ''' scenegraph drawable's name and drawable, then each frame controller's hierarchy. The
    ''' scenegraph drawable is searched for below the root's children, and unnamed children such as
    ''' the scenegraph are skipped.
    ''' </summary>
    Private Shared Function Names(Root As Chunk) As String()
        Dim Scene As OldScenegraphDrawableChunk = Root.GetChildOfType(Of OldScenegraphDrawableChunk)(Chunk.Types.OldScenegraphDrawable, True)
        Return Root.Children.OfType(Of NamedChunk)().Select(Function(C) C.Name).Concat({Root.GetChildOfType(Of CompositeDrawableChunk)(Chunk.Types.CompositeDrawable).SkeletonName,
            Root.GetChildOfType(Of SkinChunk)(Chunk.Types.Skin).SkeletonName, Scene.Name, Scene.DrawableName}).
            Concat(Root.GetChildrenOfType(Of OldFrameControllerChunk)(Chunk.Types.OldFrameController).Select(Function(F) F.HierarchyName)).ToArray()
    End Function

    <Fact>
    Public Sub RenamesACharacterAndWhatRefersToIt()
        Dim Root As Chunk = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.NewFile()
                          AddCharacterChunks(LoadedFile.File.RootChunk)
                          Rename(Window, LoadedFile.File.RootChunk, "Rename Character...", "bart")
                          Root = Reload(Window, LoadedFile, "character.p3d")
                          Window.Close()
                      End Sub)
        ' Skeleton, drawable, controller, skin, controllers; the drawable's skeleton, the skin's
        ' skeleton, the scenegraph drawable's name and drawable; the hierarchies (TEX keeps its).
        Assert.Equal({"bart", "bart_h", "bart", "homer_skin", "walk", "shade", "bart", "bart", "bart", "bart", "bart", "homer"}, Names(Root))
    End Sub

    <Fact>
    Public Sub CancellingTheRenameLeavesEveryNameUnchanged()
        Dim Before As String() = Nothing
        Dim After As String() = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.NewFile()
                          AddCharacterChunks(LoadedFile.File.RootChunk)
                          ' Before is taken from the chunks in memory and After from the saved and
                          ' reloaded file, so equal lists mean the cancel changed nothing on disk.
                          Before = Names(LoadedFile.File.RootChunk)
                          Rename(Window, LoadedFile.File.RootChunk, "Rename Character...", Nothing)
                          After = Names(Reload(Window, LoadedFile, "character.p3d"))
                          Window.Close()
                      End Sub)
        Assert.Equal(Before, After)
    End Sub

    <Fact>
    Public Sub RenamesAPickupAndWhatRefersToIt()
        Dim Root As Chunk = Nothing
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim LoadedFile As MainWindow.LoadedFile = Window.NewFile()
                          Dim FileRoot As Chunk = LoadedFile.File.RootChunk
                          ' The pickup is named coin, and its controller's name starts with that
                          ' name.
                          Add(Of CompositeDrawableChunk)(FileRoot, Chunk.Types.CompositeDrawable, "coin").SkeletonName = "coin"
                          Add(Of MultiControllerChunk)(FileRoot, Chunk.Types.MultiController, "coin_controller")
                          Dim Spin As OldFrameControllerChunk = Add(Of OldFrameControllerChunk)(FileRoot, Chunk.Types.OldFrameController, "spin")
                          Spin.Type2 = "PTRN" : Spin.HierarchyName = "coin"
                          Rename(Window, LoadedFile.File.RootChunk, "Rename...", "gem")
                          Root = Reload(Window, LoadedFile, "pickup.p3d")
                          Window.Close()
                      End Sub)
        ' The controller's name changes along with the pickup's, the frame controller keeps its
        ' own name, and its hierarchy below follows the rename.
        Assert.Equal({"gem", "gem_controller", "spin"}, Root.Children.OfType(Of NamedChunk)().Select(Function(C) C.Name))
        Assert.Equal("gem", Root.GetChildOfType(Of OldFrameControllerChunk)(Chunk.Types.OldFrameController).HierarchyName)
    End Sub

    <Fact>
    Public Sub INIFileKeepsDuplicateSectionsAndKeysAndSavesThemBack()
        Dim Lines As String() = {"top=1", "[A]", "; a comment", "k=v1", "k=v2", "not a property", "", "[a]", "x\=y=line\none", "[B]"}
        Dim Load As Func(Of Boolean, INIFile) = Function(SkipInvalidLines)
                                                    Dim INI As New INIFile
                                                    INI.Load(New IO.StringReader(String.Join(vbLf, Lines)), INIFile.DuplicatePropertyKeyAction.Separate, INIFile.DuplicateSectionNameAction.Separate,
                                                             False, False, True, False, True, True, SkipInvalidLines, True)
                                                    Return INI
                                                End Function
        Dim File As INIFile = Load(True)
        Dim A As INIFile.Section = File.GetSection("A", False, False)
        Assert.Equal({"k=v1", "k=v2"}, A.Properties.Select(Function(P) P.Key & "=" & P.Value))
        ' The loaded [a] is the duplicate that follows A, and it holds the unescaped key and
        ' value.
        Dim A2 As INIFile.Section = A.GetNextDuplicateSection(False)
        Assert.Equal("x=y", A2.Properties.Single().Key)
        Assert.Equal("line" & vbLf & "one", A2.Properties.Single().Value)
        Assert.Null(A2.GetNextDuplicateSection(False))
        Assert.Null(A.GetNextDuplicateSection(True))
        ' A section that does not exist gives Nothing rather than an exception.
        Assert.Null(File.GetSection("C", False, False))

        ' The line break is set to vbLf so the output can be compared with a string joined by
        ' vbLf.
        Dim Writer As New IO.StringWriter With {.NewLine = vbLf}
        File.Save(Writer, False, False, True, True, True, True, False)
        ' The key that came before any section is saved under an empty [] section. The comment and
        ' the invalid line are dropped, each section is followed by a blank line, [a] keeps its
        ' own case, and the escapes are written again.
        Assert.Equal(String.Join(vbLf, {"[]", "top=1", "", "[A]", "k=v1", "k=v2", "", "[a]", "x\=y=line\none", "", "[B]", ""}), Writer.ToString())

        Dim Ex As IO.InvalidDataException = Assert.Throws(Of IO.InvalidDataException)(Sub() Load(False))
        ' Without skipping invalid lines, loading fails, and the message names the line that is
        ' not a property.
        Assert.Contains("Line 6", Ex.Message)
    End Sub
End Class
