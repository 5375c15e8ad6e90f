' Binds the controls of a shader editing form to the parameters of one loaded ShaderChunk and
' shows a live preview through a ModelChunkViewer. LoadChunk puts the shader on the first
' primitive group of a mesh named "Shader" from the editor file, prepares the viewer, then calls
' UpdateData to copy parameter values into the controls. Each control handler writes its value
' back to the chunk, and the chunk listener callbacks call UpdateData again when the loaded chunk
' or a direct child of it changes. UpdateLock serves both directions: it is held while the
' controls are filled, so the handlers ignore those changes, and while a handler writes, so the
' change notifications that follow do not refill the controls. File, update and chunk
' notifications are also passed on to the two resource pickers that hold the TEX and REFL texture
' names.
Imports DalnoZo.Radical.Pure3D

Friend Class ShaderChunkEditor
    Implements MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener
    Implements MainWindow.IFileListener
    Implements MainWindow.IUpdateListener

    Public Overrides Function ToString() As String
        Return "Shader Editor"
    End Function

    Public LoadedChunk As ShaderChunk = Nothing
    Public ModelChunkViewer As ModelChunkViewer

    ''' <summary>
    ''' Nothing gives False, and otherwise the answer is whatever IsType reports for the shader
    ''' chunk type and class.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        If Chunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies every shown parameter into its control, using the given default when a parameter is
    ''' absent. The lock makes each control's change handler return early, so filling the form never
    ''' writes back to the chunk.
    ''' </summary>
    Public Sub UpdateData()
        UpdateLock.Lock()
        Try
            ComboBox1.Text = LoadedChunk.PddiShaderName
            ResourcePicker1.Text = LoadedChunk.GetTextureParam("TEX", "")
            ResourcePicker2.Text = LoadedChunk.GetTextureParam("REFL", "")

            ' A value counts as checked only when it is exactly 1, so a stored 2 shows as
            ' unchecked.
            CheckBox1.Checked = (LoadedChunk.GetIntParam("LIT", 0UI) = 1)
            CheckBox2.Checked = (LoadedChunk.GetIntParam("ATST", 0UI) = 1)
            ColourPicker1.Colour = LoadedChunk.GetColourParam("ENVB", Color.FromArgb(128, 128, 128))
            ColourPicker2.Colour = LoadedChunk.GetColourParam("DIFF", Color.White)

            Dim Index As Integer = LoadedChunk.GetIntParam("BLMD", 0UI)
            ' A stored value beyond the list clears the selection. For example, BLMD = 5 with four
            ' items gives SelectedIndex -1, and the handler ignores that because the lock is held.
            ComboBox2.SelectedIndex = If(Index < ComboBox2.Items.Count, Index, -1)

            Index = LoadedChunk.GetIntParam("FIMD", 0UI)
            ComboBox3.SelectedIndex = If(Index < ComboBox3.Items.Count, Index, -1)

            Index = LoadedChunk.GetIntParam("UVMD", 0UI)
            ComboBox4.SelectedIndex = If(Index < ComboBox4.Items.Count, Index, -1)

            CheckBox3.Checked = (LoadedChunk.GetIntParam("2SID", 0UI) = 1)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Public UpdateLock As New UpdateLock
    ''' <summary>
    ''' The caller must pass a shader chunk, because it is assigned straight to a ShaderChunk field.
    ''' The editor file's root must also hold a mesh found under the name "Shader", since its first
    ''' primitive group is given this shader for the preview.
    ''' </summary>
    Public Function LoadChunk( _
        ByVal Chunk As Pure3D.Chunk _
    ) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        ResourcePicker1.Chunk = LoadedChunk
        ResourcePicker2.Chunk = LoadedChunk

        Dim Mesh As MeshChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of MeshChunk)(Pure3D.Chunk.Types.Mesh, "Shader", True)
        ' The shader goes on the primitive group before the viewer's entities are rebuilt and
        ' centred, so the preview is built with the loaded shader.
        ModelChunkViewer.GetPrimitiveGroup(Mesh.GetOldPrimGroups(0), True).Shader = LoadedChunk
        ModelChunkViewer.LoadedChunk = Mesh
        ModelChunkViewer.UpdateEntities()
        ModelChunkViewer.CentreEntities()
        ModelChunkViewer.ShaderPreview = True
        ModelChunkViewer.Movable = False

        ModelChunkViewer.Process()
        ' The form is filled last, after the preview is ready.
        UpdateData()
        Return True
    End Function

    Private Sub ComboBox1_TextChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
    ) Handles ComboBox1.TextChanged
        ' This runs before the lock check, so the group box follows the shader name both on user
        ' edits and while UpdateData fills the form.
        GroupBox1.Enabled = (ComboBox1.Text = "environment") _
            OrElse (ComboBox1.Text = "spheremap")

        ' The name is written only for user edits. The lock is then held around OnDataChanged so
        ' the listener callbacks this triggers do not call UpdateData.
        If Not UpdateLock.IsLocked Then
            LoadedChunk.PddiShaderName = ComboBox1.Text
            UpdateLock.Lock()
            Try
                LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
            Finally
                UpdateLock.Unlock()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Edits are written to the chunk as each control changes, so nothing is left to do here.
    ''' </summary>
    Public Sub Save() Implements MainWindow.IChunkEditor.Save
    End Sub

    Public Sub OnBecomeCurrent() Implements _
        MainWindow.IChunkEditor.OnBecomeCurrent
        ' Adding the viewer to Panel1 moves it into this form each time the editor becomes
        ' current; WinForms takes a control out of any previous container when it is added to a
        ' new one.
        Panel1.Controls.Add( _
            ModelChunkViewer _
        )
        ModelChunkViewer.Dock = DockStyle.Fill
        ModelChunkViewer.OnBecomeCurrent()
        ResourcePicker1.OnBecomeCurrent()
        ResourcePicker2.OnBecomeCurrent()
    End Sub
    Public Sub OnBecomeNotCurrent() Implements _
        MainWindow.IChunkEditor.OnBecomeNotCurrent
        ModelChunkViewer.OnBecomeNotCurrent()
        ResourcePicker1.OnBecomeNotCurrent()
        ResourcePicker2.OnBecomeNotCurrent()
    End Sub

    ''' <summary>
    ''' Clears the chunk reference and the preview viewer's chunk.
    ''' </summary>
    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
        ModelChunkViewer.UnloadChunk()
    End Sub
    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    ''' <summary>
    ''' The pickers are told first, even while locked, so they stay current during this editor's own
    ''' edits. The form is refreshed only for a chunk added directly under the loaded shader.
    ''' </summary>
    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
        ResourcePicker1.OnChunkAdded(Chunk, Index, Reason)
        ResourcePicker2.OnChunkAdded(Chunk, Index, Reason)

        If UpdateLock.IsLocked Then Return
        If Not Chunk.ParentChunk Is LoadedChunk Then Return

        UpdateData()
    End Sub
    ''' <summary>
    ''' Refreshes the form when the shader itself changes or when one of its direct children
    ''' changes.
    ''' </summary>
    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged
        ResourcePicker1.OnChunkChanged(Chunk, Reason)
        ResourcePicker2.OnChunkChanged(Chunk, Reason)

        If UpdateLock.IsLocked Then Return

        If Chunk Is LoadedChunk Then
            UpdateData()
        ElseIf Chunk.ParentChunk Is LoadedChunk Then
            UpdateData()
        End If
    End Sub
    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
        ResourcePicker1.OnChunkCreated(Chunk)
        ResourcePicker2.OnChunkCreated(Chunk)
    End Sub
    ''' <summary>
    ''' The parent is taken from the argument, and the form is refreshed only when that parent is
    ''' the loaded shader.
    ''' </summary>
    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
        ResourcePicker1.OnChunkRemoved(Chunk, ParentChunk, Index, Reason)
        ResourcePicker2.OnChunkRemoved(Chunk, ParentChunk, Index, Reason)

        If UpdateLock.IsLocked Then Return
        If ParentChunk IsNot LoadedChunk Then Return
        UpdateData()
    End Sub
    ''' <summary>
    ''' A rename is only passed on to the pickers; the form is not refreshed.
    ''' </summary>
    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
        ResourcePicker1.OnChunkRenamed(Chunk, OldName, Reason)
        ResourcePicker2.OnChunkRenamed(Chunk, OldName, Reason)
    End Sub

    Private Sub CheckBox1_CheckedChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
    ) Handles CheckBox1.CheckedChanged
        If UpdateLock.IsLocked Then Return
        UpdateLock.Lock()
        Try
            ' Stores 1 or 0, which matches the exact-1 test that UpdateData uses to read the value
            ' back.
            LoadedChunk.SetIntParam("LIT", CUInt(If(CheckBox1.Checked, 1, 0)))
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ColourPicker1_ColourChanged( _
        ByVal sender As DalnoZo.Radical.P3DEditor4.ColourPicker _
    ) Handles ColourPicker1.ColourChanged
        ' These colour handlers also return when no chunk is loaded.
        If UpdateLock.IsLocked OrElse (LoadedChunk Is Nothing) Then Return

        UpdateLock.Lock()
        Try
            LoadedChunk.SetColourParam("ENVB", ColourPicker1.Colour)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ColourPicker2_ColourChanged( _
        ByVal sender As DalnoZo.Radical.P3DEditor4.ColourPicker _
    ) Handles ColourPicker2.ColourChanged
        If UpdateLock.IsLocked OrElse (LoadedChunk Is Nothing) Then Return

        UpdateLock.Lock()
        Try
            LoadedChunk.SetColourParam("DIFF", ColourPicker2.Colour)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles ComboBox2.SelectedIndexChanged
        If UpdateLock.IsLocked Then Return

        ' The selected index is used directly as the blend mode value, so the list order must
        ' match the BlendModes values.
        Dim Mode As Pure3D.BlendModes = CType(ComboBox2.SelectedIndex, Pure3D.BlendModes)

        UpdateLock.Lock()
        Try
            LoadedChunk.SetIntParam("BLMD", Mode)
            ' Any blend mode other than None marks the shader as translucent (1); None clears it
            ' (0).
            LoadedChunk.HasTranslucency = If(Mode = BlendModes.None, 0UI, 1UI)
            ' The chunk change is announced under the lock, so this editor does not refresh itself
            ' in response.
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub CheckBox2_CheckedChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles CheckBox2.CheckedChanged
        If UpdateLock.IsLocked Then Return
        UpdateLock.Lock()
        Try
            LoadedChunk.SetIntParam("ATST", CUInt(If(CheckBox2.Checked, 1, 0)))
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ResourcePicker1_TextChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles ResourcePicker1.TextChanged
        If UpdateLock.IsLocked Then Return
        UpdateLock.Lock()
        Try
            ' Writes the picker's text as the TEX texture name; UpdateData reads it back with an
            ' empty-string default.
            LoadedChunk.SetTextureParam("TEX", ResourcePicker1.Text)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ResourcePicker2_TextChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles ResourcePicker2.TextChanged
        If UpdateLock.IsLocked Then Return
        UpdateLock.Lock()
        Try
            LoadedChunk.SetTextureParam("REFL", ResourcePicker2.Text)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' File and update notifications are only relayed to the two resource pickers.
    ''' </summary>
    Public Sub LoadedFiles( _
        ByVal Files() As MainWindow.LoadedFile _
    ) Implements MainWindow.IFileListener.LoadedFiles
        ResourcePicker1.LoadedFiles(Files)
        ResourcePicker2.LoadedFiles(Files)
    End Sub
    Public Sub UnloadFiles( _
        ByVal Files() As MainWindow.LoadedFile _
    ) Implements MainWindow.IFileListener.UnloadFiles
        ResourcePicker1.UnloadFiles(Files)
        ResourcePicker2.UnloadFiles(Files)
    End Sub
    Public Sub OnBeginUpdate() Implements MainWindow.IUpdateListener.OnBeginUpdate
        ResourcePicker1.OnBeginUpdate()
        ResourcePicker2.OnBeginUpdate()
    End Sub
    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        ResourcePicker1.OnEndUpdate()
        ResourcePicker2.OnEndUpdate()
    End Sub

    Private Sub ComboBox3_SelectedIndexChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles ComboBox3.SelectedIndexChanged
        If UpdateLock.IsLocked Then Return

        ' As with the blend mode, the index maps straight onto FilterModes, so the item order must
        ' match it.
        Dim Mode As FilterModes = CType(ComboBox3.SelectedIndex, FilterModes)
        UpdateLock.Lock()
        Try
            LoadedChunk.SetIntParam("FIMD", Mode)
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ComboBox4_SelectedIndexChanged( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs _
    ) Handles ComboBox4.SelectedIndexChanged
        If UpdateLock.IsLocked Then Return

        ' The index maps straight onto UVModes, and the value is stored under UVMD.
        Dim Mode As UVModes = CType(ComboBox4.SelectedIndex, UVModes)
        UpdateLock.Lock()
        Try
            LoadedChunk.SetIntParam("UVMD", Mode)
            LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        If UpdateLock.IsLocked Then Return
        UpdateLock.Lock()
        Try
            ' Stores the two-sided flag as 1 or 0, which CheckBox3 reads back in UpdateData.
            LoadedChunk.SetIntParam("2SID", CUInt(If(CheckBox3.Checked, 1, 0)))
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub
End Class
