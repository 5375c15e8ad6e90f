
Imports System.Threading
Imports DalnoZo

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs UI code on its own STA thread (which gets its own default MainWindow), builds chunk
''' bytes and answers the message dialogs that the code under test shows.
''' </summary>
Module TestUtil
    Public Sub RunOnUIThread(Action As Action)
        Dim Failure As Exception = Nothing
        Dim Thread As New Thread(Sub()
                                     Try
                                         Action()
                                     Catch ex As Exception
                                         Failure = ex
                                     End Try
                                 End Sub)
        Thread.SetApartmentState(ApartmentState.STA)
        Thread.Start()
        Thread.Join()
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ''' <summary>
    ''' A chunk's bytes: type, header and data size, total size, data, children.
    ''' </summary>
    Public Function ChunkBytes(Type As UInteger, Data As Byte(), ParamArray Children As Byte()()) As Byte()
        Dim ChildBytes As Byte() = Children.SelectMany(Function(Child) Child).ToArray()
        Return BitConverter.GetBytes(Type).Concat(BitConverter.GetBytes(CUInt(12 + Data.Length))).Concat(BitConverter.GetBytes(CUInt(12 + Data.Length + ChildBytes.Length))).Concat(Data).Concat(ChildBytes).ToArray()
    End Function

    Public Function FileBytes(ParamArray Children As Byte()()) As Byte()
        Return ChunkBytes(Chunk.Types.Root, {}, Children)
    End Function

    ''' <summary>
    ''' A file with an unknown chunk holding a child, and a bounding box.
    ''' </summary>
    Public Function SampleFileBytes() As Byte()
        Return FileBytes(ChunkBytes(&H12345678UI, {1, 2, 3}, ChunkBytes(&H12345679UI, {4})), ChunkBytes(Chunk.Types.BBox, New Byte(23) {}))
    End Function

    Public Function LoadBytes(Bytes As Byte()) As File
        Dim File As New File(Nothing)
        File.Load(New IO.MemoryStream(Bytes))
        Return File
    End Function

    Public Function SaveBytes(File As File) As Byte()
        Using Stream As New IO.MemoryStream()
            File.Save(Stream)
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A chunk's bytes as it writes them.
    ''' </summary>
    Public Function Bytes(Chunk As Chunk) As Byte()
        Using Stream As New IO.MemoryStream()
            Chunk.Write(Stream)
            Return Stream.ToArray()
        End Using
    End Function

    Public Function WriteTempFile(Name As String, Bytes As Byte()) As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "P3DEditorTests", Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(Folder)
        Dim FilePath As String = IO.Path.Combine(Folder, Name)
        IO.File.WriteAllBytes(FilePath, Bytes)
        Return FilePath
    End Function

    ''' <summary>
    ''' Runs Action while a timer gives Answer each visible window of type T that is open.
    ''' </summary>
    Public Sub AnswerWindows(Of T As Form)(Answer As Action(Of T), Action As Action)
        Using Timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler Timer.Tick, Sub()
                                       For Each Shown As T In Application.OpenForms.OfType(Of T)().Where(Function(Form) Form.Visible).ToArray()
                                           Answer(Shown)
                                       Next
                                   End Sub
            Timer.Start()
            Action()
        End Using
    End Sub

    ''' <summary>
    ''' Runs Action while answering each message dialog it shows with its first button; returns
    ''' the messages shown.
    ''' </summary>
    Public Function AnswerMessages(Action As Action) As List(Of String)
        Dim Messages As New List(Of String)
        AnswerWindows(Of TaskMessage)(Sub(Message)
                                          Messages.Add(Message.Message)
                                          Message.Buttons(0).PerformClick()
                                      End Sub, Action)
        Return Messages
    End Function

    ''' <summary>
    ''' Starts the editor's settings and chunk types and shows the main window, as the start does.
    ''' </summary>
    Public Function StartMainWindow(ParamArray Arguments As String()) As MainWindow
        Dim StartupEventArgs As New ApplicationServices.StartupEventArgs(New ObjectModel.ReadOnlyCollection(Of String)(Arguments))
        Editor.Application.MyApplication_Startup(Editor.Application, StartupEventArgs)
        Assert.False(StartupEventArgs.Cancel)
        Dim Window As MainWindow = Editor.Forms.MainWindow
        Window.Show()
        Return Window
    End Function
    Public Function AllControls(Control As Control) As IEnumerable(Of Control)
        Return Control.Controls.Cast(Of Control)().SelectMany(Function(Child) {Child}.Concat(AllControls(Child)))
    End Function

    ''' <summary>
    ''' The number boxes of a vector or matrix editor, row by row.
    ''' </summary>
    Public Function Boxes(Editor As Control) As NumericTextBox()
        Return Editor.Controls.OfType(Of NumericTextBox)().ToArray()
    End Function

    Public Function MenuTexts(Window As MainWindow, Chunk As Chunk) As String()
        Window.TreeView1.SelectedNode = DirectCast(Chunk.Tag, MainWindow.ChunkTag).Node
        Window.ToolsToolStripMenuItem.ShowDropDown()
        Window.ToolsToolStripMenuItem.HideDropDown()
        Return Window.ToolsToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().Select(Function(Item) Item.Text).ToArray()
    End Function

    ''' <summary>
    ''' Selects Chunk, opens the Tools menu and clicks the item named Name, typing DialogPath into
    ''' the file dialog it shows (under Mono a form of its own) and answering each message with
    ''' its first button; returns the messages.
    ''' </summary>
    Public Function RunTool(Window As MainWindow, Chunk As Chunk, Name As String, Optional DialogPath As String = Nothing, Optional SubItem As String = Nothing) As List(Of String)
        Assert.Contains(Name, MenuTexts(Window, Chunk))
        Dim Item As ToolStripMenuItem = Window.ToolsToolStripMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = Name)
        If SubItem IsNot Nothing Then Item = Item.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(I) I.Text = SubItem)
        Return AnswerFileDialogs(DialogPath, Sub() Item.PerformClick())
    End Function

    ''' <summary>
    ''' Runs Action while typing DialogPath into each file dialog it shows (under Mono a form of
    ''' its own) and answering each message with its first button; returns the messages.
    ''' </summary>
    Public Function AnswerFileDialogs(DialogPath As String, Action As Action) As List(Of String)
        Return AnswerMessages(Sub() AnswerWindows(Of Form)(Sub(Dialog)
                                                               If Dialog.GetType().Name <> "DialogForm" Then Return
                                                               AllControls(Dialog).OfType(Of ComboBox)().Single(Function(Box) Box.GetType() Is GetType(ComboBox) AndAlso Box.DropDownStyle = ComboBoxStyle.DropDown).Text = DialogPath
                                                               Dialog.AcceptButton.PerformClick()
                                                           End Sub, Action))
    End Function

    ''' <summary>
    ''' Saves a file of Chunks, opens it in a new main window, runs Test on it, saves it and
    ''' returns it as read back from the disk.
    ''' </summary>
    Public Function WithFile(Chunks As Func(Of File, Chunk()), Test As Action(Of MainWindow, File)) As File
        Dim Made As New File(Nothing)
        For Each Chunk As Chunk In Chunks(Made)
            Chunk.Add(Made.RootChunk)
        Next
        Dim FilePath As String = WriteTempFile("model.p3d", {})
        Made.Save(FilePath)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Loaded As MainWindow.LoadedFile = Window.OpenFile(FilePath)
                          Test(Window, Loaded.File)
                          Assert.True(Window.SaveFile(Loaded))
                          Window.Close()
                      End Sub)
        Dim Saved As New File(Nothing)
        Saved.Load(FilePath)
        Return Saved
    End Function

    Public Function TempPath(Name As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(WriteTempFile("x", {})), Name)
    End Function
End Module
