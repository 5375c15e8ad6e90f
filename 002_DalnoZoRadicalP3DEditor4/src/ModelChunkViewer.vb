#Region " Imports "

Imports System.ComponentModel
Imports System.Math
Imports SlimDX
Imports SlimDX.Direct3D9
Imports DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport.InterprocessCommunication
Imports DalnoZo

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ModelChunkViewer
    Inherits DalnoZo.Radical.P3DEditor4.Direct3DControl
    Implements MainWindow.IChunkEditor, Pure3D.IChunkListener, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Dispose still runs if disposing the container
        ' throws.
        Try
            ' Only on an explicit Dispose. The container owns ContextMenuStrip1 and Timer1, since
            ' both were built with Me.components, so this also disposes the menu and the timer.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Control Designer
    'It can be modified using the Control Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MSAAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator
        Me.LightingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.VertexColoursToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DiffuseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator
        Me.TexturesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ShininessToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DepthToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BackfacesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.DamagedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FrontWheelsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BackWheelsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CarColoursToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ModelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.GroundCollisionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SkeletonJointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator
        Me.CameraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PreviewInGameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CreateCameraChunkToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SetBackgroundColourToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator
        Me.SelectRandomTexturesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Test2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MSAAToolStripMenuItem, Me.ToolStripMenuItem4, Me.LightingToolStripMenuItem, Me.VertexColoursToolStripMenuItem, Me.DiffuseToolStripMenuItem, Me.ToolStripMenuItem2, Me.TexturesToolStripMenuItem, Me.ShininessToolStripMenuItem, Me.DepthToolStripMenuItem, Me.BackfacesToolStripMenuItem, Me.ToolStripMenuItem1, Me.DamagedToolStripMenuItem, Me.FrontWheelsToolStripMenuItem, Me.BackWheelsToolStripMenuItem, Me.CarColoursToolStripMenuItem, Me.ModelToolStripMenuItem, Me.GroundCollisionToolStripMenuItem, Me.SkeletonJointsToolStripMenuItem, Me.ToolStripMenuItem3, Me.CameraToolStripMenuItem, Me.PreviewInGameToolStripMenuItem, Me.CreateCameraChunkToolStripMenuItem, Me.ViewportToolStripMenuItem, Me.SetBackgroundColourToolStripMenuItem, Me.ToolStripMenuItem5, Me.SelectRandomTexturesToolStripMenuItem, Me.SaveImageToolStripMenuItem, Me.ToolStripMenuItem6, Me.TestToolStripMenuItem, Me.Test2ToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(211, 568)
        '
        'MSAAToolStripMenuItem
        '
        Me.MSAAToolStripMenuItem.Checked = True
        Me.MSAAToolStripMenuItem.CheckOnClick = True
        Me.MSAAToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MSAAToolStripMenuItem.Name = "MSAAToolStripMenuItem"
        Me.MSAAToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.MSAAToolStripMenuItem.Text = "Multisample Anti-aliasing"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(207, 6)
        '
        'LightingToolStripMenuItem
        '
        Me.LightingToolStripMenuItem.Checked = True
        Me.LightingToolStripMenuItem.CheckOnClick = True
        Me.LightingToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.LightingToolStripMenuItem.Name = "LightingToolStripMenuItem"
        Me.LightingToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.LightingToolStripMenuItem.Text = "Lighting"
        '
        'VertexColoursToolStripMenuItem
        '
        Me.VertexColoursToolStripMenuItem.Checked = True
        Me.VertexColoursToolStripMenuItem.CheckOnClick = True
        Me.VertexColoursToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.VertexColoursToolStripMenuItem.Name = "VertexColoursToolStripMenuItem"
        Me.VertexColoursToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.VertexColoursToolStripMenuItem.Text = "Vertex Colours"
        '
        'DiffuseToolStripMenuItem
        '
        Me.DiffuseToolStripMenuItem.Checked = True
        Me.DiffuseToolStripMenuItem.CheckOnClick = True
        Me.DiffuseToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DiffuseToolStripMenuItem.Name = "DiffuseToolStripMenuItem"
        Me.DiffuseToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.DiffuseToolStripMenuItem.Text = "Diffuse"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(207, 6)
        '
        'TexturesToolStripMenuItem
        '
        Me.TexturesToolStripMenuItem.Checked = True
        Me.TexturesToolStripMenuItem.CheckOnClick = True
        Me.TexturesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TexturesToolStripMenuItem.Name = "TexturesToolStripMenuItem"
        Me.TexturesToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.TexturesToolStripMenuItem.Text = "Textures"
        '
        'ShininessToolStripMenuItem
        '
        Me.ShininessToolStripMenuItem.Checked = True
        Me.ShininessToolStripMenuItem.CheckOnClick = True
        Me.ShininessToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShininessToolStripMenuItem.Name = "ShininessToolStripMenuItem"
        Me.ShininessToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ShininessToolStripMenuItem.Text = "Environment Maps"
        '
        'DepthToolStripMenuItem
        '
        Me.DepthToolStripMenuItem.Checked = True
        Me.DepthToolStripMenuItem.CheckOnClick = True
        Me.DepthToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DepthToolStripMenuItem.Name = "DepthToolStripMenuItem"
        Me.DepthToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.DepthToolStripMenuItem.Text = "Depth"
        '
        'BackfacesToolStripMenuItem
        '
        Me.BackfacesToolStripMenuItem.Checked = True
        Me.BackfacesToolStripMenuItem.CheckOnClick = True
        Me.BackfacesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.BackfacesToolStripMenuItem.Name = "BackfacesToolStripMenuItem"
        Me.BackfacesToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.BackfacesToolStripMenuItem.Text = "Back-faces"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(207, 6)
        '
        'DamagedToolStripMenuItem
        '
        Me.DamagedToolStripMenuItem.CheckOnClick = True
        Me.DamagedToolStripMenuItem.Name = "DamagedToolStripMenuItem"
        Me.DamagedToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.DamagedToolStripMenuItem.Text = "Damage Textures"
        '
        'FrontWheelsToolStripMenuItem
        '
        Me.FrontWheelsToolStripMenuItem.Checked = True
        Me.FrontWheelsToolStripMenuItem.CheckOnClick = True
        Me.FrontWheelsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.FrontWheelsToolStripMenuItem.Name = "FrontWheelsToolStripMenuItem"
        Me.FrontWheelsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.FrontWheelsToolStripMenuItem.Text = "Front Wheels"
        '
        'BackWheelsToolStripMenuItem
        '
        Me.BackWheelsToolStripMenuItem.Checked = True
        Me.BackWheelsToolStripMenuItem.CheckOnClick = True
        Me.BackWheelsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.BackWheelsToolStripMenuItem.Name = "BackWheelsToolStripMenuItem"
        Me.BackWheelsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.BackWheelsToolStripMenuItem.Text = "Back Wheels"
        '
        'CarColoursToolStripMenuItem
        '
        Me.CarColoursToolStripMenuItem.Name = "CarColoursToolStripMenuItem"
        Me.CarColoursToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.CarColoursToolStripMenuItem.Text = "Car Colours"
        '
        'ModelToolStripMenuItem
        '
        Me.ModelToolStripMenuItem.Checked = True
        Me.ModelToolStripMenuItem.CheckOnClick = True
        Me.ModelToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ModelToolStripMenuItem.Name = "ModelToolStripMenuItem"
        Me.ModelToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ModelToolStripMenuItem.Text = "Model"
        '
        'GroundCollisionToolStripMenuItem
        '
        Me.GroundCollisionToolStripMenuItem.CheckOnClick = True
        Me.GroundCollisionToolStripMenuItem.Name = "GroundCollisionToolStripMenuItem"
        Me.GroundCollisionToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.GroundCollisionToolStripMenuItem.Text = "Collision"
        '
        'SkeletonJointsToolStripMenuItem
        '
        Me.SkeletonJointsToolStripMenuItem.CheckOnClick = True
        Me.SkeletonJointsToolStripMenuItem.Name = "SkeletonJointsToolStripMenuItem"
        Me.SkeletonJointsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SkeletonJointsToolStripMenuItem.Text = "Skeleton Joints"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(207, 6)
        '
        'CameraToolStripMenuItem
        '
        Me.CameraToolStripMenuItem.Name = "CameraToolStripMenuItem"
        Me.CameraToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.CameraToolStripMenuItem.Text = "Camera..."
        '
        'PreviewInGameToolStripMenuItem
        '
        Me.PreviewInGameToolStripMenuItem.Name = "PreviewInGameToolStripMenuItem"
        Me.PreviewInGameToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.PreviewInGameToolStripMenuItem.Text = "Preview In Game"
        '
        'CreateCameraChunkToolStripMenuItem
        '
        Me.CreateCameraChunkToolStripMenuItem.Name = "CreateCameraChunkToolStripMenuItem"
        Me.CreateCameraChunkToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.CreateCameraChunkToolStripMenuItem.Text = "Create Camera Chunk"
        '
        'ViewportToolStripMenuItem
        '
        Me.ViewportToolStripMenuItem.Name = "ViewportToolStripMenuItem"
        Me.ViewportToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ViewportToolStripMenuItem.Text = "Viewport..."
        '
        'SetBackgroundColourToolStripMenuItem
        '
        Me.SetBackgroundColourToolStripMenuItem.Name = "SetBackgroundColourToolStripMenuItem"
        Me.SetBackgroundColourToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SetBackgroundColourToolStripMenuItem.Text = "Set Background Colour..."
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(207, 6)
        '
        'SelectRandomTexturesToolStripMenuItem
        '
        Me.SelectRandomTexturesToolStripMenuItem.Name = "SelectRandomTexturesToolStripMenuItem"
        Me.SelectRandomTexturesToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SelectRandomTexturesToolStripMenuItem.Text = "Random Textures..."
        '
        'SaveImageToolStripMenuItem
        '
        Me.SaveImageToolStripMenuItem.Name = "SaveImageToolStripMenuItem"
        Me.SaveImageToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SaveImageToolStripMenuItem.Text = "Save Image..."
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(207, 6)
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.TestToolStripMenuItem.Text = "Spin"
        '
        'Test2ToolStripMenuItem
        '
        Me.Test2ToolStripMenuItem.Name = "Test2ToolStripMenuItem"
        Me.Test2ToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.Test2ToolStripMenuItem.Text = "Save Spin Frames..."
        '
        'Timer1
        '
        Me.Timer1.Interval = 17
        '
        'ModelChunkViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "ModelChunkViewer"
        Me.Size = New System.Drawing.Size(660, 1075)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Items appear in the order of the AddRange array in InitializeComponent, not the order of
    ''' these declarations, so to move an item, edit that array.
    ''' </summary>
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' This item starts checked and toggles its own check state on click.
    ''' </summary>
    Friend WithEvents MSAAToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Like most toggles in this menu, it starts checked and flips its own check state on each
    ''' click; no code here links the check mark to rendering.
    ''' </summary>
    Friend WithEvents LightingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VertexColoursToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This item's menu text is "Environment Maps", not "Shininess".
    ''' </summary>
    Friend WithEvents ShininessToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TexturesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The separators' numbers don't follow the menu order: the menu shows 4 first, then 2, 1, 3, 5
    ''' and 6.
    ''' </summary>
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Unlike most toggles, this one starts unchecked, as do the Collision and Skeleton Joints
    ''' items.
    ''' </summary>
    Friend WithEvents DamagedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' Both wheel toggles start checked, and each flips independently.
    ''' </summary>
    Friend WithEvents FrontWheelsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackWheelsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This item has no CheckOnClick, so clicking it never toggles a check mark.
    ''' </summary>
    Friend WithEvents CarColoursToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Clicking this item and the other plain command items (Camera, Viewport, Save Image, Random
    ''' Textures, Preview In Game, Create Camera Chunk) shows no check mark.
    ''' </summary>
    Friend WithEvents SetBackgroundColourToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DiffuseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveImageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectRandomTexturesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This item's menu text is "Spin".
    ''' </summary>
    Friend WithEvents TestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Its interval is 17 ms, about 59 ticks a second (1000 / 17 ≈ 58.8). It is not enabled at
    ''' design time, so it only ticks once code starts it.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' This item's menu text is "Save Spin Frames...".
    ''' </summary>
    Friend WithEvents Test2ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CameraToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ViewportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Depth and Back-faces also start checked.
    ''' </summary>
    Friend WithEvents DepthToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This item's menu text is "Collision".
    ''' </summary>
    Friend WithEvents GroundCollisionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SkeletonJointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewInGameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackfacesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Because these fields are WithEvents, any Handles clause bound to one follows whichever
    ''' object is assigned to it, so InitializeComponent must run before handlers can fire.
    ''' </summary>
    Friend WithEvents CreateCameraChunkToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

#Region " Fields "

    ''' <summary>
    ''' Public and Nothing until some caller assigns a chunk.
    ''' </summary>
    Public LoadedChunk As Pure3D.Chunk

    ''' <summary>
    ''' Its type, Camera, is a different thing from the public Matrix field also named Camera below.
    ''' </summary>
    Private _Camera As Camera
    Private _RandomTextures As RandomTextures

    ''' <summary>
    ''' RaiseEvent on either event does nothing while no handler is attached.
    ''' </summary>
    Public Event ZoomChanged As ZoomChangedEventHandler
    Public Event RotationChanged As RotationChangedEventHandler

    ''' <summary>
    ''' SlimDX.Matrix is a structure, so until assigned this is the all-zero matrix, not the
    ''' identity.
    ''' </summary>
    Public Camera As SlimDX.Matrix
    ''' <summary>
    ''' Starts as the zero vector.
    ''' </summary>
    Public LookOffset As SlimDX.Vector3

    ''' <summary>
    ''' These four Singles all start at 0 until other code sets them.
    ''' </summary>
    Public Near As Single
    Public Far As Single
    Public SkyNear As Single
    Public SkyFar As Single

    Public Centre As SlimDX.Vector3
    Public Rotation As SlimDX.Vector2
    ''' <summary>
    ''' Zoom and FOV start at 0; nothing in this class gives them other starting values.
    ''' </summary>
    Public Zoom As Single
    Public FOV As Single
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Public Movable As Boolean

    ''' <summary>
    ''' All four speeds start at 0.
    ''' </summary>
    Public ZoomSpeed As Single
    Public MoveSpeed As Single
    Public RotateSpeedX As Single
    Public RotateSpeedY As Single

    ''' <summary>
    ''' Both flags start False.
    ''' </summary>
    Public UseLookAt As Boolean
    Public ShaderPreview As Boolean

    ''' <summary>
    ''' An enum field starts at its zero value, MultisampleType.None, until code stores another
    ''' value.
    ''' </summary>
    Private BestMultisample As SlimDX.Direct3D9.MultisampleType

    ''' <summary>
    ''' These two declarations are not added to the components container, so Dispose does not
    ''' release them through components.Dispose.
    ''' </summary>
    Public OldPrimGroupVertexDeclaration As SlimDX.Direct3D9.VertexDeclaration
    Public OldPrimGroupVertexDeclarationNoVertexColours As SlimDX.Direct3D9.VertexDeclaration

    ''' <summary>
    ''' Sprite and DebugFont are likewise not in the components container and are Nothing until
    ''' created.
    ''' </summary>
    Private Sprite As SlimDX.Direct3D9.Sprite
    Private DebugFont As SlimDX.Direct3D9.Font

    ''' <summary>
    ''' Starts at 0.
    ''' </summary>
    Public Frame As Integer

#End Region

End Class
