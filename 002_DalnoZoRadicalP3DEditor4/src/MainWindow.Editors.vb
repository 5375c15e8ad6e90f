Imports DalnoZo
Imports SlimDX

' The chunk editor windows: opening them, the editors they hold, the events they hear, and the
' value and hex windows of the value editor.
Partial Friend Class MainWindow

    ''' <summary>
    ''' Gives a new chunk editor window its editors, each made once for it. The specialised
    ''' editors come first, since the window shows the first available one; the value editor,
    ''' available for every chunk, comes last.
    ''' </summary>
    Public Sub AddChunkEditors(ChunkEditors As List(Of IChunkEditor), ByRef ModelChunkViewer As ModelChunkViewer, ByRef ValueChunkEditor As ValueChunkEditor, Host As IChunkEditorHost)
        ModelChunkViewer = New ModelChunkViewer()
        ValueChunkEditor = New ValueChunkEditor()
        ChunkEditors.AddRange(New IChunkEditor() {
            New ImageChunkViewer With {.ChunkEditorHost = Host},
            New TextureFontChunkEditor With {.ChunkEditorHost = Host},
            New ShaderChunkEditor With {.ModelChunkViewer = ModelChunkViewer},
            New OldPrimGroupChunkEditor With {.ModelChunkViewer = ModelChunkViewer},
            New SkeletonChunkEditor(), New SkeletonJointChunkEditor(),
            New Locator2ChunkEditor(), New Locator2MatrixChunkEditor(), New TriggerChunkEditor(),
            New HistoryChunkEditor(), New FrontendLanguageChunkEditor(), New WorldInfoEditor(),
            ModelChunkViewer, ValueChunkEditor})
    End Sub

    ''' <summary>
    ''' Selects the node and opens a chunk editor window on its chunk.
    ''' </summary>
    Public Sub EditNode(Node As TreeNode)
        TreeView1.SelectedNode = Node
        Dim Window As New ChunkEditorWindow()
        Window.Initialise()
        Window.Show(Me)
        Window.SetEditingChunk(DirectCast(Node.Tag, Pure3D.Chunk))
    End Sub

    Private Sub TreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        EditNode(e.Node)
    End Sub

    ''' <summary>
    ''' Hands a chunk event to every open chunk editor window.
    ''' </summary>
    Private Shared Sub ForwardChunkEvent(Send As Action(Of IChunkListener))
        For Each Window As ChunkEditorWindow In Util.GetChunkEditorWindows(Nothing)
            Send(Window)
        Next
    End Sub

    ''' <summary>
    ''' Tells the open chunk editor windows that the picture of Chunk, and of each image chunk
    ''' holding it, changed.
    ''' </summary>
    Private Shared Sub OnImageChanged(Chunk As Pure3D.Chunk)
        Do While Chunk IsNot Nothing
            If TypeOf Chunk Is Pure3D.IImageChunk Then
                For Each Window As ChunkEditorWindow In Util.GetChunkEditorWindows(Nothing)
                    Window.OnImageChanged(DirectCast(Chunk, Pure3D.IImageChunk))
                Next
            End If
            Chunk = Chunk.ParentChunk
        Loop
    End Sub

    Private Shared Sub OnFilesLoaded(LoadedFile As LoadedFile)
        For Each Window As ChunkEditorWindow In Util.GetChunkEditorWindows(Nothing)
            Window.LoadedFiles({LoadedFile})
        Next
    End Sub

    ''' <summary>
    ''' The windows editing the file's chunks close; the others hear that it is gone.
    ''' </summary>
    Private Shared Sub OnFileUnloaded(LoadedFile As LoadedFile)
        Util.CloseChunkEditorWindows(LoadedFile.File.RootChunk)
        Util.CloseFindReferencesWindows(LoadedFile.File.RootChunk)
        For Each Window As ChunkEditorWindow In Util.GetChunkEditorWindows(Nothing)
            Window.UnloadFiles({LoadedFile})
        Next
    End Sub

    ''' <summary>
    ''' Shows data bytes in hex, sixteen to a line after their offset.
    ''' </summary>
    Public Sub ShowHex(Data As Byte(), Title As String)
        Dim Lines As New Text.StringBuilder()
        For Offset As Integer = 0 To Data.Length - 1 Step 16
            Lines.AppendLine(Offset.ToString("X8") & "  " & String.Join(" ", Data.Skip(Offset).Take(16).Select(Function(B) B.ToString("X2"))))
        Next
        Dim Window As New Form With {.Text = Title, .ClientSize = New Size(480, 320), .ShowIcon = False, .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterParent}
        Window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9.0F), .Text = Lines.ToString()})
        Window.Show(Me)
    End Sub

    ''' <summary>
    ''' Asks for a new value of the type in an EditValueWindow; on OK, Value holds it and True is
    ''' returned. Types the window has no editor for are refused with a message.
    ''' </summary>
    Public Function EditValue(ByRef Value As Object, Type As Type, Hex As Boolean, Name As String, FourCC As Boolean) As Boolean
        Using Window As New EditValueWindow()
            Dim GetValue As Func(Of Object)
            If Type Is GetType(String) Then
                Window.Initialise(CStr(Value), Name, FourCC) : GetValue = Function() Window.GetValueString()
            ElseIf Type Is GetType(Single) Then
                Window.Initialise(CSng(Value), Name) : GetValue = Function() Window.GetValueSingle()
            ElseIf Type Is GetType(Int32) Then
                Window.Initialise(CInt(Value), Hex, Name) : GetValue = Function() Window.GetValueInt32()
            ElseIf Type Is GetType(UInt32) Then
                Window.Initialise(CUInt(Value), Hex, Name) : GetValue = Function() Window.GetValueUInt32()
            ElseIf Type Is GetType(UInt16) Then
                Window.Initialise(CUShort(Value), Hex, Name) : GetValue = Function() Window.GetValueUInt16()
            ElseIf Type Is GetType(Byte) Then
                Window.Initialise(CByte(Value), Hex, Name) : GetValue = Function() Window.GetValueByte()
            ElseIf Type Is GetType(Vector3) Then
                Window.Initialise(CType(Value, Vector3), Name, Name.Contains("Position")) : GetValue = Function() Window.GetValueVector3()
            ElseIf Type Is GetType(Vector2) Then
                Window.Initialise(CType(Value, Vector2), Name) : GetValue = Function() Window.GetValueVector2()
            ElseIf Type Is GetType(Quaternion) Then
                Window.Initialise(CType(Value, Quaternion), Name) : GetValue = Function() Window.GetValueQuaternion()
            ElseIf Type Is GetType(Matrix) Then
                Window.Initialise(CType(Value, Matrix), Name) : GetValue = Function() Window.GetValueMatrix()
            ElseIf Type Is GetType(Color) Then
                Window.Initialise(CType(Value, Color), Name) : GetValue = Function() Window.GetValueColour()
            ElseIf Type.IsEnum OrElse Type Is GetType(Boolean) Then
                Dim Names As New Dictionary(Of Object, String)
                If Type.IsEnum Then
                    For Each EnumValue As Object In [Enum].GetValues(Type)
                        Names(EnumValue) = If(GetEnumValueDisplayName(Type, EnumValue, True, ShouldUseLegacyNames()), EnumValue.ToString())
                    Next
                Else
                    Names.Add(True, "True") : Names.Add(False, "False")
                End If
                Window.Initialise(Value, Names, Name) : GetValue = Function() Window.GetValueEnum()
            Else
                TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "Values of type " & Type.Name & " cannot be edited.", Nothing, False, False)
                Return False
            End If
            If Window.ShowDialog() <> DialogResult.OK Then Return False
            Value = GetValue()
            Return True
        End Using
    End Function

End Class
