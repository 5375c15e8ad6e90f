' Shows a loaded Pure3D model chunk in a Direct3D 9 control and handles its input, menus, device
' lifetime and image export. Mouse handlers turn button drags into per-move deltas for
' OnMouseDrag, and the menu handlers mostly switch a display option and redraw through Process.
' The Direct3D textures, shaders and primitive groups are cached in dictionaries keyed by chunk.
' While an update is running or the view is not current, changes are only recorded in flags, and
' EnsureListsUpdated applies them and redraws once rendering is allowed again. SaveImage renders
' colour and opacity in separate passes and merges them into a PNG with an alpha channel.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports SlimDX
Imports SlimDX.Direct3D9


Partial Class ModelChunkViewer
    Inherits Direct3DControl
    Implements MainWindow.IChunkEditor, Pure3D.IChunkListener, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener




    Private Sub ModelChunkViewer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim Pos As Point
        Pos = System.Windows.Forms.Cursor.Position
        ' Index 0 of Dragging, OldCursorPos and StartCursorPos is the left button. Right, middle,
        ' XButton1 and XButton2 use indices 1 to 4.
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso Dragging(0) Then
            Dragging(0) = False
            ' RotationChanged is raised only when the cursor moved along an axis whose rotation
            ' speed is non-zero. Horizontal movement counts only with RotateSpeedY set, and
            ' vertical movement only with RotateSpeedX set.
            If (Pos.X <> StartCursorPos(0).X AndAlso RotateSpeedY <> 0) OrElse (Pos.Y <> StartCursorPos(0).Y AndAlso RotateSpeedX <> 0) Then RaiseEvent RotationChanged()
        End If
        If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso Dragging(1) Then
            ' A right release at the same screen point where the drag began counts as a click and
            ' opens the menu. When the view is not Movable, the menu opens even after a drag.
            If Not Movable OrElse StartCursorPos(1) = Pos Then ContextMenuStrip1.Show(Me, e.Location)
            Dragging(1) = False
        End If
        If e.Button = System.Windows.Forms.MouseButtons.Middle Then Dragging(2) = False
        If e.Button = System.Windows.Forms.MouseButtons.XButton1 Then Dragging(3) = False
        If e.Button = System.Windows.Forms.MouseButtons.XButton2 Then Dragging(4) = False
    End Sub

    Private Sub ModelChunkViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim Pos As Point
        ' Screen coordinates from Cursor.Position are used rather than e.Location, matching the
        ' positions stored in OldCursorPos and StartCursorPos.
        Pos = System.Windows.Forms.Cursor.Position
        If Dragging(0) Then
            ' The delta is measured from the previous move, not from the press. For example, old
            ' (100,50) and now (104,47) pass (4,-3). Storing Pos afterwards keeps each later delta
            ' incremental.
            OnMouseDrag(New SizeF(Pos) - New SizeF(OldCursorPos(0)), System.Windows.Forms.MouseButtons.Left)
            OldCursorPos(0) = Pos
        End If
        If Dragging(1) Then
            OnMouseDrag(New SizeF(Pos) - New SizeF(OldCursorPos(1)), System.Windows.Forms.MouseButtons.Right)
            OldCursorPos(1) = Pos
        End If
        If Dragging(2) Then
            OnMouseDrag(New SizeF(Pos) - New SizeF(OldCursorPos(2)), System.Windows.Forms.MouseButtons.Middle)
            OldCursorPos(2) = Pos
        End If
        If Dragging(3) Then
            OnMouseDrag(New SizeF(Pos) - New SizeF(OldCursorPos(3)), System.Windows.Forms.MouseButtons.XButton1)
            OldCursorPos(3) = Pos
        End If
        If Dragging(4) Then
            OnMouseDrag(New SizeF(Pos) - New SizeF(OldCursorPos(4)), System.Windows.Forms.MouseButtons.XButton2)
            OldCursorPos(4) = Pos
        End If
    End Sub

    Private Sub ModelChunkViewer_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        OnMouseWheelTurn(e.Delta)
    End Sub

    Public Overloads Sub Process()
        ' Drawing is skipped during an update, when the view is not current, before the window
        ' handle exists, while hidden, or when the base Process returns False.
        If Not IsUpdatingOrNotCurrent() AndAlso IsHandleCreated AndAlso Visible AndAlso MyBase.Process() Then
            D3DDevice.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, BackgroundColour.ToArgb(), 1.0F, 0)
            D3DDevice.BeginScene()
            ' The Finally ensures EndScene runs even if Render throws, so the device is not left
            ' inside a scene. Present is reached only after a normal return.
            Try
                Render(Width, Height, RenderMode.Normal)
            Finally
                D3DDevice.EndScene()
            End Try
            Present()
        End If
    End Sub

    Protected Overrides Sub OnDeviceReset(ByVal Initialise As Boolean)
        ' On first creation the declarations, sprite and font are built. On a later reset only the
        ' sprite and font get OnResetDevice, matching the OnLostDevice calls in OnDeviceLost.
        If Initialise Then
            ' The layout is position at byte 0 and normal at byte 12 (12 bytes each), a packed
            ' colour at byte 24 and texture coordinates with usage index 1 at byte 32.
            OldPrimGroupVertexDeclaration = New VertexDeclaration(D3DDevice, New VertexElement() {New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0), New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0), New VertexElement(0, 24, DeclarationType.Color, DeclarationMethod.Default, DeclarationUsage.Color, 0), New VertexElement(0, 32, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 1), VertexElement.VertexDeclarationEnd})
            ' This differs from the declaration above only in reading the colour from offset 28
            ' instead of 24.
            OldPrimGroupVertexDeclarationNoVertexColours = New VertexDeclaration(D3DDevice, New VertexElement() {New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0), New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0), New VertexElement(0, 28, DeclarationType.Color, DeclarationMethod.Default, DeclarationUsage.Color, 0), New VertexElement(0, 32, DeclarationType.Float2, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 1), VertexElement.VertexDeclarationEnd})
            Sprite = New Sprite(D3DDevice)
            DebugFont = New Font(D3DDevice, Font)
        Else
            Sprite.OnResetDevice()
            DebugFont.OnResetDevice()
        End If

        ' These states are set on every call, not only on first creation, because a Direct3D 9
        ' device reset returns render and sampler states to their defaults.
        D3DDevice.SetRenderState(RenderState.NormalizeNormals, True)
        D3DDevice.SetSamplerState(0, SamplerState.MinFilter, TextureFilter.Linear)
        D3DDevice.SetSamplerState(0, SamplerState.MagFilter, TextureFilter.Linear)

        ' Sample counts are tried from sixteen downwards, so a device supporting at most eight
        ' samples is probed at 16, 15 and so on down to 8. Failing at TwoSamples jumps straight to
        ' None and skips the non-maskable value.
        BestMultisample = MultisampleType.SixteenSamples
        Do While Not Manager.CheckDeviceMultisampleType(Adapter, DeviceType, PresentParameters.BackBufferFormat, PresentParameters.Windowed, BestMultisample)
            If BestMultisample = MultisampleType.TwoSamples Then
                BestMultisample = MultisampleType.None
                Exit Do
            End If
            BestMultisample -= 1
        Loop
        MSAAToolStripMenuItem.Enabled = (BestMultisample <> MultisampleType.None)
        ' The user's MSAA choice is applied before the base reset runs.
        Multisample = If(MSAAToolStripMenuItem.Checked, BestMultisample, MultisampleType.None)

        MyBase.OnDeviceReset(Initialise)
    End Sub

    Protected Overrides Sub OnDeviceLost(ByVal Uninitialise As Boolean)
        If Not DesignMode Then
            ' Uninitialise disposes everything, including every cached primitive group, shader and
            ' texture. A plain device loss only releases the sprite and font video memory.
            If Uninitialise Then
                OldPrimGroupVertexDeclaration.Dispose() : OldPrimGroupVertexDeclarationNoVertexColours.Dispose() : Sprite.Dispose() : DebugFont.Dispose()
                ' Nothing is passed here in place of a file list, whereas UnloadFiles passes the
                ' files being unloaded.
                DeleteAllPrimitiveGroups(Nothing)
                DeleteAllShaders(Nothing)
                DeleteAllD3DTextures(Nothing)
            Else
                Sprite.OnLostDevice() : DebugFont.OnLostDevice()
            End If
        End If
        MyBase.OnDeviceLost(Uninitialise)
    End Sub

    Private Sub ModelChunkViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Output("Loaded.")
        Rotation.Y = 0.0F
        ' The initial view is tilted by minus a quarter of pi, which is 45 degrees, about the X
        ' axis.
        Rotation.X = CSng(-Math.PI) / 4
        CarColoursToolStripMenuItem.Visible = False
        TestToolStripMenuItem.Visible = False
        Test2ToolStripMenuItem.Visible = False
        ToolStripMenuItem6.Visible = False
        ' UpdateLock is created with 1 and released here. Until then the MSAA handler ignores
        ' changes, including the one the constructor makes when it restores the saved setting.
        UpdateLock.Unlock()
    End Sub

    Private Sub ModelChunkViewer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Process()
    End Sub

    Public Sub UnloadFiles(ByVal Files As MainWindow.LoadedFile()) Implements MainWindow.IFileListener.UnloadFiles
        ' Each cache is cleared for the unloaded files and then its list-changed handler is
        ' called, in the order primitive groups, shaders, textures.
        DeleteAllPrimitiveGroups(Files)
        OnPrimitiveGroupListChanged()
        DeleteAllShaders(Files)
        OnShaderListChanged()
        DeleteAllD3DTextures(Files)
        OnD3DTextureListChanged()
    End Sub

    Public Sub OnImageChanged(ByVal Chunk As Pure3D.IImageChunk) Implements MainWindow.IImageListener.OnImageChanged
        ' Only texture chunks have a cached Direct3D texture, so other image chunks are ignored.
        If DirectCast(Chunk, Pure3D.Chunk).IsType(Pure3D.Chunk.Types.Texture, GetType(Pure3D.TextureChunk)) Then
            Dim Texture As Pure3D.TextureChunk
            Texture = DirectCast(Chunk, TextureChunk)
            DeleteD3DTexture(Texture)
        End If
    End Sub

    Public Sub LoadedFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.LoadedFiles
        OnD3DTextureListChanged()
        OnShaderListChanged()
        OnPrimitiveGroupListChanged()
    End Sub

    Private BackgroundColour As Color = Color.FromArgb(154, 194, 222)
    Public Triangles As Integer = 0
    Private ReadOnly UpdateLock As New UpdateLock(1)

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.ResizeRedraw, True)

        ' The saved setting is read with the designer's checked state as its default, under the
        ' same key that MSAA CheckedChanged writes.
        MSAAToolStripMenuItem.Checked = My.Application.P3DEditorSettings.GetBoolean(Nothing, "Multisample Anti-aliasing", MSAAToolStripMenuItem.Checked)
    End Sub

    Private Current As Boolean = False

    ''' <summary>
    ''' Direct3D resources are cached per chunk. They are removed per file by UnloadFiles and
    ''' entirely on device uninitialise.
    ''' </summary>
    Private D3DTextures As New Dictionary(Of Pure3D.TextureChunk, Direct3D9.Texture)
    Private Shaders As New Dictionary(Of Pure3D.ShaderChunk, Shader)
    Private PrimitiveGroups As New Dictionary(Of Pure3D.Chunk, PrimitiveGroup)

    ''' <summary>
    ''' These flags record changes that arrived while drawing was not allowed, so EnsureListsUpdated
    ''' can replay them later.
    ''' </summary>
    Private D3DTextureListChanged As Boolean = False
    Private ShaderListChanged As Boolean = False
    Private PrimitiveGroupListChanged As Boolean = False
    Private GroundCollisionChanged As Boolean = False
    Private CollisionChanged As Boolean = False

    Private SkyEntities As New List(Of Entity), WorldEntities As New List(Of Entity), CollisionEntities As New List(Of Entity), JointNames As New List(Of JointName)

    ''' <summary>
    ''' The arrays are declared with upper bound 4, giving five slots, one for each mouse button.
    ''' </summary>
    Private Dragging(4) As Boolean, OldCursorPos(4) As Point, StartCursorPos(4) As Point
    Private Updating As Boolean = False

    Public Sub OnBeginUpdate() Implements MainWindow.IUpdateListener.OnBeginUpdate
        Updating = True
    End Sub
    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        Updating = False
        ' Updating is cleared first so that the IsUpdatingOrNotCurrent check inside
        ' EnsureListsUpdated can pass.
        EnsureListsUpdated()
    End Sub
    ''' <summary>
    ''' Each pending list handler is run once, and then a single redraw covers all of them. Nothing
    ''' happens while an update is running or the view is not current, and the flags stay set until
    ''' then.
    ''' </summary>
    Private Sub EnsureListsUpdated()
        If Not IsUpdatingOrNotCurrent() Then
            If D3DTextureListChanged Then OnD3DTextureListChanged()
            If ShaderListChanged Then OnShaderListChanged()
            If PrimitiveGroupListChanged Then OnPrimitiveGroupListChanged()
            If GroundCollisionChanged Then OnGroundCollisionChanged()
            If CollisionChanged Then OnCollisionChanged()
            Process()
        End If
    End Sub


    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
        Current = True
        ' Becoming current replays any changes that were recorded while the view was hidden.
        EnsureListsUpdated()
    End Sub
    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
        Current = False
        CameraWindow.Close()
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
        RandomTextures.Close()
    End Sub

    Private Sub MSAAToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MSAAToolStripMenuItem.CheckedChanged
        If Not UpdateLock.IsLocked Then
            ' The best sample count is applied, the view is redrawn, and the choice is saved for
            ' the constructor to restore next time.
            Multisample = If(MSAAToolStripMenuItem.Checked, BestMultisample, MultisampleType.None)
            Process()
            My.Application.P3DEditorSettings.Set(Nothing, "Multisample Anti-aliasing", MSAAToolStripMenuItem.Checked)
        End If
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return True
    End Function

    Private Sub LightingToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LightingToolStripMenuItem.CheckedChanged
        Process()
    End Sub

    Private Sub VertexColoursToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles VertexColoursToolStripMenuItem.CheckedChanged
        Process()
    End Sub

    Private Sub ShininessToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShininessToolStripMenuItem.CheckedChanged
        Process()
    End Sub

    Private Sub TexturesToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TexturesToolStripMenuItem.CheckedChanged
        ShininessToolStripMenuItem.Enabled = TexturesToolStripMenuItem.Checked 'Don't draw the shininess when not drawing the texture
        Process()
    End Sub

    Public Sub SaveImage(ByVal Path As String)
        ' The two passes below use the control's current size, so the saved image matches the
        ' on-screen viewport.
        MyBase.Process()
        Dim Width As Integer = Me.Width, Height As Integer = Me.Height
        Dim SurfaceFormat As Direct3D9.Format = Direct3D9.Format.X8R8G8B8, SampleType As MultisampleType = Multisample, SampleQuality As Integer = MultisampleQuality
        ' Multisampled surfaces cannot be locked in Direct3D 9. They are rendered unlockable and
        ' later resolved into plain lockable surfaces.
        Dim Lockable As Boolean = (SampleType = MultisampleType.None)
        Dim renderTF, renderDS As Direct3D9.Surface, renderOF, renderO As Direct3D9.Surface, renderDSO As Direct3D9.Surface
        renderTF = Direct3D9.Surface.CreateRenderTarget(D3DDevice, Width, Height, SurfaceFormat, SampleType, SampleQuality, Lockable) : renderOF = Direct3D9.Surface.CreateRenderTarget(D3DDevice, Width, Height, SurfaceFormat, SampleType, SampleQuality, Lockable) : renderDSO = Direct3D9.Surface.CreateDepthStencil(D3DDevice, Width, Height, Direct3D9.Format.D24X8, SampleType, SampleQuality, True)
        ' The current target and depth surface are kept so they can be restored once both passes
        ' are done.
        renderO = D3DDevice.GetRenderTarget(0) : renderDS = D3DDevice.DepthStencilSurface
        D3DDevice.SetRenderTarget(0, renderTF) : D3DDevice.DepthStencilSurface = renderDSO
        ' Both passes clear to black rather than BackgroundColour, so the background does not leak
        ' into the transparent PNG. As in Process, the drawing lies inside one scene.
        D3DDevice.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black.ToArgb(), 1.0F, 0)
        D3DDevice.BeginScene()
        ' The colour pass goes into renderTF and the opacity pass into renderOF, sharing the depth
        ' surface renderDSO, which is cleared again before the second pass.
        Render(Width, Height, RenderMode.Colour)
        D3DDevice.SetRenderTarget(0, renderOF)
        D3DDevice.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black.ToArgb(), 1.0F, 0)
        Render(Width, Height, RenderMode.Alpha)
        D3DDevice.EndScene()

        Dim Pitch As Integer
        Dim Texture As DataRectangle, Opacity As DataRectangle
        Dim Bmp As Bitmap
        Dim Data As BitmapLock
        Dim TextureLine As Byte(), OpacityLine As Byte()
        Dim LineY As Integer

        If Not Lockable Then
            ' StretchRectangle resolves the multisampled colour surface into a single-sample
            ' lockable copy, which then replaces renderTF.
            Dim Resolved As Direct3D9.Surface = Direct3D9.Surface.CreateRenderTarget(D3DDevice, Width, Height, SurfaceFormat, Direct3D9.MultisampleType.None, 0, True) : D3DDevice.SetRenderTarget(0, Resolved)
            D3DDevice.StretchRectangle(renderTF, New Rectangle(0, 0, Width, Height), Resolved, New Rectangle(0, 0, Width, Height), Direct3D9.TextureFilter.None)
            renderTF.Dispose() : renderTF = Resolved
        End If
        If Not Lockable Then
            Dim Resolved As Direct3D9.Surface = Direct3D9.Surface.CreateRenderTarget(D3DDevice, Width, Height, SurfaceFormat, Direct3D9.MultisampleType.None, 0, True) : D3DDevice.SetRenderTarget(0, Resolved)
            D3DDevice.StretchRectangle(renderOF, New Rectangle(0, 0, Width, Height), Resolved, New Rectangle(0, 0, Width, Height), Direct3D9.TextureFilter.None)
            renderOF.Dispose() : renderOF = Resolved
        End If
        ' The saved target and depth surface are put back, and their references are released.
        D3DDevice.SetRenderTarget(0, renderO) : renderO.Dispose()
        D3DDevice.DepthStencilSurface = renderDS : renderDS.Dispose()

        Texture = renderTF.LockRectangle(LockFlags.ReadOnly)
        ' A row can be longer than Width times four bytes. Each Read below consumes one whole
        ' pitch, so the next Read starts at the next row.
        Pitch = Texture.Pitch

        Opacity = renderOF.LockRectangle(LockFlags.ReadOnly)
        Dim Pitch2 As Integer = Opacity.Pitch

        Bmp = New Bitmap(Width, Height)
        Data = New BitmapLock(Bmp, Imaging.ImageLockMode.WriteOnly)
        TextureLine = New Byte(Pitch - 1) {}
        OpacityLine = New Byte(Pitch2 - 1) {}

        For LineY = 0 To Height - 1
            Texture.Data.Read(TextureLine, 0, TextureLine.Length)
            Opacity.Data.Read(OpacityLine, 0, OpacityLine.Length)
            For LineX As Integer = 0 To Width - 1
                Dim LineData As Byte() = New Byte(3) {}

                'Original image format: [B][G][R][A]
                Dim A As Integer = TextureLine(LineX * 4 + 2), R As Integer = TextureLine(LineX * 4 + 1), G As Integer = TextureLine(LineX * 4 + 0), B As Integer = TextureLine(LineX * 4 + 3)
                ' Opacity comes from byte 2 of the same pixel in the opacity pass.
                B = OpacityLine(LineX * 4 + 2)

                ' For partial opacity, each colour byte is scaled by 255 divided by the opacity. A
                ' byte of 64 at opacity 128 becomes 16320 \ 128 = 127, and 200 becomes 398, which
                ' the next line clamps to 255. Fully opaque and fully transparent pixels are left
                ' unchanged.
                If B > 0 AndAlso B < 255 Then
                    A *= 255 : A \= B : R *= 255 : R \= B : G *= 255 : G \= B
                End If
                A = Math.Min(A, 255) : R = Math.Min(R, 255) : G = Math.Min(G, 255) : B = Math.Min(B, 255)

                ' The colour bytes are written back to their original positions 0 to 2, and the
                ' opacity goes into byte 3.
                LineData(0) = CByte(G) : LineData(1) = CByte(R) : LineData(2) = CByte(A) : LineData(3) = CByte(B)

                Data.SetData(LineX, LineY, LineData, 0, 1)
            Next
        Next
        Data.Dispose()


        ' A file that cannot be written still lets the bitmap and the surfaces go.
        Try
            Using Fs As New IO.FileStream(Path, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None) : Bmp.Save(Fs, Imaging.ImageFormat.Png) : End Using
        Finally
            Bmp.Dispose()

            ' The locks taken above are released before each surface is disposed.
            renderTF.UnlockRectangle() : renderTF.Dispose() : renderOF.UnlockRectangle() : renderOF.Dispose() : renderDSO.Dispose()
        End Try
    End Sub

    Private Sub SaveImageToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveImageToolStripMenuItem.Click
        Using sfd As New System.Windows.Forms.SaveFileDialog
            sfd.DefaultExt = "png"
            sfd.RestoreDirectory = True
            sfd.Filter = "Portable Network Graphics (*.png)|*.png|All Files (*.*)|*.*"
            ' A file is written only if the dialogue returns OK.
            If Util.ShowFileDialogue(sfd, Nothing) = System.Windows.Forms.DialogResult.OK Then SaveImage(sfd.FileName)
        End Using
    End Sub


    Private Sub DamagedToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DamagedToolStripMenuItem.CheckedChanged
        Process()
    End Sub
    Private Sub FrontWheelsToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FrontWheelsToolStripMenuItem.CheckedChanged
        Process()
    End Sub
    Private Sub BackWheelsToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BackWheelsToolStripMenuItem.CheckedChanged
        Process()
    End Sub
    Private Sub CarColoursToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CarColoursToolStripMenuItem.Click
        TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Information, TaskMessage.TaskMessageButtons.OK, "TODO!: This", Nothing, False, False)
    End Sub

    Private Sub SetBackgroundColourToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetBackgroundColourToolStripMenuItem.Click
        Using D As New ColorDialog
            ' The dialogue starts at the current colour. Process clears the target to the chosen
            ' colour.
            D.Color = BackgroundColour
            If D.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                BackgroundColour = D.Color
                Process()
            End If
        End Using
    End Sub

    Private Sub DiffuseToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DiffuseToolStripMenuItem.CheckedChanged
        Process()
    End Sub

    Private Sub SelectRandomTexturesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectRandomTexturesToolStripMenuItem.Click
        ' A single RandomTextures window is reused: it is focused if already open, otherwise shown
        ' owned by this control.
        If RandomTextures.Visible Then
            RandomTextures.Focus()
        Else
            RandomTextures.Show(Me)
        End If
    End Sub

    Private Function IsPreviewInGameAvailable() As Boolean
        ' The check passes only if the game memory can be found and the interprocess version check
        ' completes without throwing. Any exception is reported as False.
        Try
            Dim Game As Memory, HWnd As System.IntPtr : HWnd = Nothing
            Game = Simpsons.HitAndRun.Util.GetGameMemory(HWnd)
            Using ipc As New ModLauncherSupport.InterprocessCommunication(Game.Process.Id) : ipc.CheckVersionAndHack("1.17.1", "DebugTest") : End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub ContextMenuStrip1_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' The shader list is rebuilt from the cache each time the menu opens, so it reflects
        ' shaders loaded since the last opening.
        RandomTextures.Initialise()
        For Each kv As KeyValuePair(Of Pure3D.ShaderChunk, Shader) In Shaders
            RandomTextures.AddShader(kv.Value)
        Next
        SelectRandomTexturesToolStripMenuItem.Enabled = RandomTextures.Shaders.Count > 0

        ' The game is probed on every opening, and only when the view is Movable.
        PreviewInGameToolStripMenuItem.Visible = Movable AndAlso IsPreviewInGameAvailable()
        CameraToolStripMenuItem.Visible = Movable

        ' In shader preview the model-only display options are hidden.
        LightingToolStripMenuItem.Visible = Not ShaderPreview : VertexColoursToolStripMenuItem.Visible = Not ShaderPreview
        DiffuseToolStripMenuItem.Visible = Not ShaderPreview : ToolStripMenuItem2.Visible = Not ShaderPreview
        TexturesToolStripMenuItem.Visible = Not ShaderPreview : ShininessToolStripMenuItem.Visible = Not ShaderPreview
        FrontWheelsToolStripMenuItem.Visible = Not ShaderPreview : BackWheelsToolStripMenuItem.Visible = Not ShaderPreview
        GroundCollisionToolStripMenuItem.Visible = Not ShaderPreview : ModelToolStripMenuItem.Visible = Not ShaderPreview
        SkeletonJointsToolStripMenuItem.Visible = Not ShaderPreview

        CreateCameraChunkToolStripMenuItem.Visible = MainWindow.IsChunkVisible(Chunk.Types.Camera, MainWindow.EditingFiles(0).File.RootChunk)


    End Sub

    Private Sub TestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TestToolStripMenuItem.Click
        ' The menu tick mirrors whether the spin timer is running. A new spin starts from frame 0.
        Timer1.Enabled = Not Timer1.Enabled : TestToolStripMenuItem.Checked = Timer1.Enabled
        If Timer1.Enabled Then PrepareSpin()
    End Sub

    ''' <summary>
    ''' Frame is reset and the camera window synced. Then the first shader whose texture is a child
    ''' of a random-texture chunk is reset to that chunk's first child, and the loop stops there.
    ''' </summary>
    Public Sub PrepareSpin()
        Frame = 0 : CameraWindow.UpdateFromViewer()
        For Each kv As KeyValuePair(Of ShaderChunk, Shader) In Shaders
            If kv.Value.Texture IsNot Nothing AndAlso kv.Value.Texture.ParentChunk.Type = Chunk.Types.RandomTexture Then kv.Value.Texture = CType(kv.Value.Texture.ParentChunk.Children(0), TextureChunk) : Exit For
        Next
    End Sub
    Public Sub DoSpinFrame()
        ' One full turn takes 120 frames. For example, Frame 30 gives Scale 0.25 and Rotation.Y of
        ' minus pi over 2.
        Dim Scale As Single = (Frame / 120.0F) Mod 1.0F
        Rotation.Y = CSng(-Scale * Math.PI * 2)
        CameraWindow.UpdateFromViewer()
        For Each kv As KeyValuePair(Of ShaderChunk, Shader) In Shaders
            If kv.Value.Texture IsNot Nothing AndAlso kv.Value.Texture.ParentChunk.Type = Chunk.Types.RandomTexture Then
                ' Scale picks a child in proportion to the turn. With four children, Frame 30
                ' gives index 1 and Frame 119 gives index 3, and the Mod keeps the index inside
                ' the children. As in PrepareSpin, only the first matching shader changes.
                Dim RandomTexture As Integer = CInt(Math.Floor(Scale * kv.Value.Texture.ParentChunk.Children.Count)) Mod kv.Value.Texture.ParentChunk.Children.Count
                kv.Value.Texture = DirectCast(kv.Value.Texture.ParentChunk.Children(RandomTexture), TextureChunk) : Exit For
            End If
        Next
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The frame is set up and drawn before Frame advances, so the first tick draws frame 0.
        DoSpinFrame() : Process()
        Frame += 1
    End Sub

    Private Sub Test2ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Test2ToolStripMenuItem.Click
        Using sfd As New System.Windows.Forms.SaveFileDialog
            sfd.DefaultExt = "png"
            sfd.RestoreDirectory = True
            sfd.Filter = "Portable Network Graphics (*.png)|*.png|All Files (*.*)|*.*"
            If Util.ShowFileDialogue(sfd, Nothing) = System.Windows.Forms.DialogResult.OK Then
                Dim Path, Ext As String
                ' ChangeExtension with Nothing strips the extension so a frame number can be
                ' inserted before it.
                Path = System.IO.Path.ChangeExtension(sfd.FileName, Nothing)
                Ext = System.IO.Path.GetExtension(sfd.FileName)
                PrepareSpin()
                ' The loop variable is the same Frame that DoSpinFrame reads. The files are named
                ' with three padded digits, so spin.png gives spin000.png to spin119.png.
                For Frame = 0 To 120 - 1
                    DoSpinFrame()
                    SaveImage(Path & Frame.ToString(System.Globalization.CultureInfo.InvariantCulture).PadLeft(3, "0"c) & Ext)
                Next
            End If
        End Using
    End Sub

    Private Sub CameraToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CameraToolStripMenuItem.Click
        If CameraWindow.Visible Then
            CameraWindow.Focus()
        Else
            ' The camera window is initialised and synced with the viewer before it is shown.
            CameraWindow.Initialise() : CameraWindow.UpdateFromViewer() : CameraWindow.Show(Me)
        End If
    End Sub

    Private Sub ViewportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewportToolStripMenuItem.Click
        Using Form As New Viewport
            ' ToMe is the difference between the window size and this control's client size. For
            ' example, a window of 800x600 with a client of 780x540 gives 20x60, so entering
            ' 1024x768 sets the window to 1044x828.
            Dim Win As System.Windows.Forms.Form = DirectCast(TopLevelControl, System.Windows.Forms.Form), ToMe As Size = Win.Size - ClientSize
            ' The maximums are raised before the values are assigned, because a NumericUpDown
            ' rejects a value above its Maximum.
            Form.NumericUpDown1.Maximum = Integer.MaxValue : Form.NumericUpDown2.Maximum = Integer.MaxValue
            Form.NumericUpDown1.Value = ClientSize.Width : Form.NumericUpDown2.Value = ClientSize.Height
            If Form.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                ' The window is put in the normal state first so that the new size applies to a
                ' restored window.
                Win.WindowState = System.Windows.Forms.FormWindowState.Normal
                Win.Size = New Size(Convert.ToInt32(Form.NumericUpDown1.Value), Convert.ToInt32(Form.NumericUpDown2.Value)) + ToMe
            End If
        End Using
    End Sub

    Private Sub DepthToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DepthToolStripMenuItem.CheckedChanged
        Process()
    End Sub

    Private Sub GroundCollisionToolStripMenuItem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroundCollisionToolStripMenuItem.CheckedChanged
        ' If both ground collision and the model would be hidden, the model is switched back on so
        ' something stays visible. That branch does not call Process itself.
        If Not GroundCollisionToolStripMenuItem.Checked AndAlso Not ModelToolStripMenuItem.Checked Then
            ModelToolStripMenuItem.Checked = True
        Else
            Process()
        End If
    End Sub

    Private Sub SkeletonJointsToolStripMenuItem_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SkeletonJointsToolStripMenuItem.CheckedChanged
        Process()
    End Sub
End Class
