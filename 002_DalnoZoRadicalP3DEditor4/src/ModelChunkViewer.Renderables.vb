' Defines the scene objects the model viewer draws and the menu handlers that drive its camera
' preview, layer toggles, camera-chunk creation and refresh. Renderable is the base: it culls
' against the view frustum using an optional bounding-sphere chunk and sorts by an optional sort
' order, then by depth along the camera's forward row. RenderableList draws its opaque children at
' once and its translucent children afterwards, sorted back to front. The Prop subclasses set the
' device world transform and either hand a chunk to the viewer's primitive-group drawing or build
' ground-collision triangles themselves. The shared state is on the owning ModelChunkViewer:
' D3DDevice, Camera, the Triangles counter and the menu items.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports SlimDX.Direct3D9
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Simpsons.HitAndRun.Util

Partial Class ModelChunkViewer
    Inherits Direct3DControl
    Implements MainWindow.IChunkEditor, IChunkListener, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener

#Region " Fields "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Turning preview off unchecks the item before RestoreCam runs, so the item stays off even if
    ''' restoring throws. Turning it on checks the item only after PreviewCam succeeds.
    ''' </summary>
    Private Sub PreviewInGameToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviewInGameToolStripMenuItem.Click
        If PreviewInGameToolStripMenuItem.Checked Then
            PreviewInGameToolStripMenuItem.Checked = False
            Try
                RestoreCam()
            Catch ex As Exception
                TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
            End Try
        Else
            Try
                PreviewCam()
            Catch ex As Exception
                TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
                ' Returning here skips the check below, so a failed preview leaves the item
                ' unchecked.
                Return
            End Try
            PreviewInGameToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub ModelToolStripMenuItem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModelToolStripMenuItem.CheckedChanged
        ' Keeps at least one of model and ground collision visible. Unchecking the model while
        ' ground collision is off turns ground collision back on instead of calling Process here.
        If Not ModelToolStripMenuItem.Checked AndAlso Not GroundCollisionToolStripMenuItem.Checked Then
            GroundCollisionToolStripMenuItem.Checked = True
        Else
            Process()
        End If
    End Sub

    Private Sub BackfacesToolStripMenuItem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackfacesToolStripMenuItem.CheckedChanged
        Process()
    End Sub
    Private Sub CreateCameraChunkToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CreateCameraChunkToolStripMenuItem.Click
        ' Builds a camera from the current view. The position comes from the camera matrix, the
        ' third row (M31 to M33) is the look direction and the second row is up. The aspect ratio
        ' is fixed at 4/3, and FOV, Near and Far are taken from the viewer. The chunk is created
        ' in the first editing file.
        Dim Camera As New CameraChunk(MainWindow.EditingFiles(0).File, "", 2UI, FOV, 4 / 3, Near, Far, GetPosition(Me.Camera), New Vector3(Me.Camera.M31, Me.Camera.M32, Me.Camera.M33), New Vector3(Me.Camera.M21, Me.Camera.M22, Me.Camera.M23))

        ' The cast on the next line expects the chunk's Tag to hold a MainWindow.ChunkTag once it
        ' has been added to the root, and its tree node is then opened for editing.
        Camera.Add(MainWindow.EditingFiles(0).File.RootChunk, -1, ChangeReasons.Create)

        Dim Node As TreeNode = DirectCast(Camera.Tag, MainWindow.ChunkTag).Node

        MainWindow.EditNode(Node)
    End Sub

    Private Sub IRefreshListener_Refresh() Implements MainWindow.IRefreshListener.Refresh
        ' Entities are rebuilt before Process runs, so Process works on the current set.
        UpdateEntities()
        Process()
    End Sub
#End Region

    ''' <summary>
    ''' A plain centre and radius pair; Renderable culling reads BoundingSphereChunk, not this
    ''' class.
    ''' </summary>
    Public Class BoundingSphere
        Public Centre As Vector3
        Public Radius As Single
        Public Sub New(ByVal Centre As Vector3, ByVal Radius As Single)
            Me.Centre = Centre
            Me.Radius = Radius
        End Sub
    End Class

    ''' <summary>
    ''' Holds resolved shader settings; the constructor sets only ShaderChunk and every other field
    ''' is left for the caller to fill.
    ''' </summary>
    Public Class Shader
        Public ShaderChunk As ShaderChunk
        Public Texture As TextureChunk
        Public DamageTexture As TextureChunk
        Public ReflectionTexture As TextureChunk
        Public AlphaTest As Boolean
        Public BlendMode As BlendModes
        Public UVMode As UVModes
        Public FilterMode As FilterModes
        Public Lit As Boolean
        Public EnvironmentColour As Color
        Public TwoSided As Boolean
        Public Diffuse As Color
        Public Sub New(ByVal ShaderChunk As ShaderChunk)
            Me.ShaderChunk = ShaderChunk
        End Sub
    End Class

    ''' <summary>
    ''' Owns a device vertex buffer and index buffer, together with the counts and primitive type
    ''' needed to draw them.
    ''' </summary>
    Public Class PrimitiveGroup
        Implements IDisposable

        Public VertexBuffer As VertexBuffer = Nothing
        Public IndexBuffer As IndexBuffer = Nothing
        Public PrimitiveCount As Integer
        Public VertexCount As Integer
        Public PrimitiveType As PrimitiveType
        Public Shader As ShaderChunk

        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' disposedValue stops the buffers being released twice. They are released only when
            ' disposing is True, which the public Dispose passes.
            If Not Me.disposedValue Then
                If disposing Then
                    If VertexBuffer IsNot Nothing Then VertexBuffer.Dispose()
                    If IndexBuffer IsNot Nothing Then IndexBuffer.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    Public MustInherit Class Renderable
        Implements IComparable(Of Renderable)

        Public ModelChunkViewer As ModelChunkViewer
        ''' <summary>
        ''' When both items being compared have a value, a higher SortOrder sorts first; otherwise
        ''' the comparison falls through to depth.
        ''' </summary>
        Public SortOrder As Single?
        Public IsTranslucent As Boolean
        Public BoundingSphere As BoundingSphereChunk
        ''' <summary>
        ''' These fields are separate from the BoundingSphere chunk. ShouldRender and GetCentre read
        ''' only the chunk, and GroundCollisionProp2 fills these fields.
        ''' </summary>
        Public BoundingSphereCentre As Vector3?
        Public BoundingSphereRadius As Single
        ''' <summary>
        ''' With no sphere chunk the item always renders. A NaN centre X hides it. The frustum is
        ''' built from the item's own matrix times ViewProj, so the sphere is tested in model space.
        ''' Joints is not used at this level.
        ''' </summary>
        Public Overridable Function ShouldRender(ByVal ViewProj As Matrix, ByVal Joints As Boolean) As Boolean
            If BoundingSphere IsNot Nothing Then
                If Single.IsNaN(BoundingSphere.Centre.X) Then Return False
                Dim Frustum As New Frustum
                Frustum.SetModelViewProj(GetMatrix() * ViewProj)
                If Not Frustum.ContainsSphere(BoundingSphere.Centre, BoundingSphere.Radius) Then Return False
            End If
            Return True
        End Function
        Public MustOverride Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As ShaderChunk)
        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal SortOrder As Single?, ByVal IsTranslucent As Boolean, ByVal BoundingSphere As BoundingSphereChunk)
            Me.ModelChunkViewer = ModelChunkViewer
            Me.SortOrder = SortOrder
            Me.IsTranslucent = IsTranslucent
            Me.BoundingSphere = BoundingSphere
        End Sub
        Public Function GetCentre() As Vector3
            ' With no sphere, the centre is the translation part of the item's matrix; otherwise
            ' the sphere centre is transformed into world space.
            If BoundingSphere Is Nothing Then Return GetPosition(GetMatrix())
            Return Vector3.TransformCoordinate(BoundingSphere.Centre, GetMatrix)
        End Function
        Public MustOverride Function GetMatrix() As Matrix

        ''' <summary>
        ''' The comparison is descending in both keys. Depth is the dot product of (centre minus
        ''' camera position) with the camera's forward row. Example: this item has depth 5 and the
        ''' other has depth 10, so OtherDot.CompareTo(ThisDot) returns 1 and this item sorts after
        ''' the other. The farther item is drawn first.
        ''' </summary>
        Public Function CompareTo(ByVal other As Renderable) As Integer Implements IComparable(Of Renderable).CompareTo
            If SortOrder IsNot Nothing AndAlso other.SortOrder IsNot Nothing Then
                Dim SortCompare = other.SortOrder.Value.CompareTo(SortOrder.Value)
                If SortCompare <> 0 Then Return SortCompare
            End If
            Dim ThisDot = Vector3.Dot(GetCentre() - GetPosition(ModelChunkViewer.Camera), New Vector3(ModelChunkViewer.Camera.M31, ModelChunkViewer.Camera.M32, ModelChunkViewer.Camera.M33))
            Dim OtherDot = Vector3.Dot(other.GetCentre() - GetPosition(ModelChunkViewer.Camera), New Vector3(ModelChunkViewer.Camera.M31, ModelChunkViewer.Camera.M32, ModelChunkViewer.Camera.M33))
            Dim Compare = OtherDot.CompareTo(ThisDot)
            If Compare <> 0 Then Return Compare

            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Groups renderables under an identity matrix. Its own sphere, when given, lets a caller cull
    ''' the whole group at once.
    ''' </summary>
    Public Class RenderableList
        Inherits Renderable

        Public Renderables As New List(Of Renderable)
        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal SortOrder As Single?, ByVal IsTranslucent As Boolean, ByVal BoundingSphere As BoundingSphereChunk)
            MyBase.New(ModelChunkViewer, SortOrder, IsTranslucent, BoundingSphere)
        End Sub
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As ShaderChunk)
            ' Opaque children draw immediately in list order. Translucent ones are collected,
            ' sorted through CompareTo, and drawn after every opaque child so they blend over it.
            Dim Translucent As New List(Of Renderable)
            For Each Item In Renderables
                If Item.ShouldRender(ViewProj, Joints) Then
                    If Item.IsTranslucent Then
                        Translucent.Add(Item)
                    Else
                        Item.Render(ViewProj, RenderMode, Joints, Shader)
                    End If
                End If
            Next
            Translucent.Sort()

            For Each Item In Translucent
                Item.Render(ViewProj, RenderMode, Joints, Shader)
            Next
        End Sub
        Public Overrides Function GetMatrix() As Matrix
            Return Matrix.Identity
        End Function
    End Class

    Public MustInherit Class Prop
        Inherits Renderable
        Public Wheel As Wheels
        Public Overrides Function ShouldRender(ByVal ViewProj As Matrix, ByVal Joints As Boolean) As Boolean
            If Not MyBase.ShouldRender(ViewProj, Joints) Then Return False
            ' Back wheels are hidden when the back-wheels menu item is off, and front wheels when
            ' the front-wheels item is off. Any other Wheel value is not affected.
            If (Wheel = Wheels.BackRight OrElse Wheel = Wheels.BackLeft) AndAlso Not ModelChunkViewer.BackWheelsToolStripMenuItem.Checked Then Return False
            If (Wheel = Wheels.FrontLeft OrElse Wheel = Wheels.FrontRight) AndAlso Not ModelChunkViewer.FrontWheelsToolStripMenuItem.Checked Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Subclass Render methods draw only in the pass whose Joints flag equals this value. The
        ''' default False means they draw in the non-joint pass.
        ''' </summary>
        Public JointPosition As Boolean = False
        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal SortOrder As Single?, ByVal IsTranslucent As Boolean, ByVal BoundingSphere As BoundingSphereChunk)
            MyBase.New(ModelChunkViewer, SortOrder, IsTranslucent, BoundingSphere)
        End Sub

        ''' <summary>
        ''' The base prop draws nothing.
        ''' </summary>
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As Pure3D.ShaderChunk)

        End Sub
    End Class

    ''' <summary>
    ''' Sorts by RenderOrder ascending. When either side has no RenderOrder, the two compare as
    ''' equal.
    ''' </summary>
    Public Class Entity
        Implements IComparable(Of Entity)

        Public ModelChunkViewer As ModelChunkViewer
        Public RenderOrder As UInteger?
        Public Renderable As Renderable
        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal RenderOrder As UInteger?)
            Me.ModelChunkViewer = ModelChunkViewer
            Me.RenderOrder = RenderOrder
        End Sub
        Public Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As ShaderChunk)
            ' The entity culls its renderable first. A RenderableList then culls each child again
            ' inside its own Render.
            If Not Renderable.ShouldRender(ViewProj, Joints) Then Return
            Renderable.Render(ViewProj, RenderMode, Joints, Shader)
        End Sub

        Public Function CompareTo(ByVal other As Entity) As Integer Implements IComparable(Of Entity).CompareTo
            If RenderOrder IsNot Nothing AndAlso other.RenderOrder IsNot Nothing Then
                Dim Compare = RenderOrder.Value.CompareTo(other.RenderOrder.Value)
                If Compare <> 0 Then Return Compare
            End If
            Return 0
        End Function
    End Class
    Public Class PrimitiveGroupsProp
        Inherits Prop

        Public Chunk As Chunk
        Public Matrix As Matrix

        Public Shader As Pure3D.ShaderChunk = Nothing

        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal SortOrder As Single?, ByVal IsTranslucent As Boolean, ByVal BoundingSphere As BoundingSphereChunk, ByVal Chunk As Chunk, ByVal Matrix As Matrix, ByVal Wheel As Wheels)
            MyBase.New(ModelChunkViewer, SortOrder, IsTranslucent, BoundingSphere)
            Me.Chunk = Chunk
            Me.Matrix = Matrix
            Me.Wheel = Wheel
        End Sub
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As Pure3D.ShaderChunk)
            If Joints <> JointPosition Then Return
            ModelChunkViewer.D3DDevice.SetTransform(TransformState.World, Matrix)
            ' The primitive-group flag is True only for a SkinChunk of version 3. A shader passed
            ' in by the caller overrides this prop's own Shader.
            ModelChunkViewer.RenderPrimitiveGroups(Chunk, RenderMode, (GetType(SkinChunk).IsAssignableFrom(Chunk.GetType) AndAlso DirectCast(Chunk, SkinChunk).Version = 3UI), If(Shader Is Nothing, Me.Shader, Shader))
        End Sub
        Public Overrides Function GetMatrix() As Matrix
            Return Matrix
        End Function
    End Class
    Public Class PrimitiveGroupProp
        Inherits Prop

        Public OldPrimGroupChunk As Chunk
        Public Matrix As Matrix

        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal SortOrder As Single?, ByVal IsTranslucent As Boolean, ByVal BoundingSphere As BoundingSphereChunk, ByVal OldPrimGroupChunk As Chunk, ByVal Matrix As Matrix)
            MyBase.New(ModelChunkViewer, SortOrder, IsTranslucent, BoundingSphere)
            Me.OldPrimGroupChunk = OldPrimGroupChunk
            Me.Matrix = Matrix
        End Sub
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As Pure3D.ShaderChunk)
            If Joints <> JointPosition Then Return
            ModelChunkViewer.D3DDevice.SetTransform(TransformState.World, Matrix)
            ' The caller's Shader is passed through as is, with no fallback, and the flag is
            ' always False.
            ModelChunkViewer.RenderPrimitiveGroup(OldPrimGroupChunk, RenderMode, False, Shader)
        End Sub
        Public Overrides Function GetMatrix() As Matrix
            Return Matrix
        End Function
    End Class
    ''' <summary>
    ''' Wraps another renderable and copies its sort order, translucency and sphere chunk. Culling
    ''' still uses an identity matrix here, whatever matrix the inner item has.
    ''' </summary>
    Public Class RenderableProp
        Inherits Prop

        Public Renderable As ModelChunkViewer.Renderable

        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal Renderable As ModelChunkViewer.Renderable)
            MyBase.New(ModelChunkViewer, Renderable.SortOrder, Renderable.IsTranslucent, Renderable.BoundingSphere)
            Me.Renderable = Renderable
        End Sub
        Public Overrides Function GetMatrix() As Matrix
            Return Matrix.Identity
        End Function
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As Pure3D.ShaderChunk)
            If Joints <> JointPosition Then Return
            ' The inner renderable is always told Joints is False, whichever pass this prop drew
            ' in, and the caller's shader overrides this prop's Shader.
            Renderable.Render(ViewProj, RenderMode, False, If(Shader Is Nothing, Me.Shader, Shader))
        End Sub

        Public Shader As Pure3D.ShaderChunk = Nothing
    End Class
    Public Class GroundCollisionProp
        Inherits Prop

        Public GroundCollision As GroundCollisionChunk

        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal GroundCollision As GroundCollisionChunk)
            MyBase.New(ModelChunkViewer, Nothing, False, Nothing)
            Me.GroundCollision = GroundCollision
        End Sub
        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As Pure3D.ShaderChunk)
            If Joints <> JointPosition Then Return
            ' An empty index list draws nothing and adds nothing to the triangle count.
            If GroundCollision.Indices.Length <= 0 Then Return

            ModelChunkViewer.D3DDevice.SetTransform(TransformState.World, Matrix.Identity)

            ' The colour is fixed opaque white. With alpha 255 the next branch takes the path that
            ' disables alpha blending.
            Dim PrimitiveColour As Color = Color.FromArgb(255, 255, 255, 255)

            ' Lighting is off in Alpha render mode. Otherwise it is on only when shader preview or
            ' the lighting menu item is on.
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.Lighting, RenderMode <> ModelChunkViewer.RenderMode.Alpha AndAlso (ModelChunkViewer.ShaderPreview OrElse ModelChunkViewer.LightingToolStripMenuItem.Checked))
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaTestEnable, False)
            If PrimitiveColour.A < 255 Then
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.SourceBlend, Blend.SourceAlpha)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.DestinationBlend, Blend.InverseSourceAlpha)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.BlendOperation, BlendOperation.Add)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaBlendEnable, True)
            Else
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaBlendEnable, False)
            End If
            ' Each channel is divided by 255 and multiplied back, so white gives a texture factor
            ' with every channel at 255.
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.TextureFactor, Color.FromArgb(CByte((PrimitiveColour.A / 255) * 255), CByte((PrimitiveColour.R / 255) * 255), CByte((PrimitiveColour.G / 255) * 255), CByte((PrimitiveColour.B / 255) * 255)).ToArgb)
            ' Stage 0 multiplies the texture factor by the vertex diffuse colour for both colour
            ' and alpha. Stage 1 is disabled, so no texture affects the result.
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorOperation, TextureOperation.Modulate)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorArg1, TextureArgument.TFactor)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorArg2, TextureArgument.Diffuse)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaOperation, TextureOperation.Modulate)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg1, TextureArgument.TFactor)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg2, TextureArgument.Diffuse)
            ModelChunkViewer.D3DDevice.SetTextureStageState(1, TextureStage.ColorOperation, TextureOperation.Disable)
            ModelChunkViewer.D3DDevice.SetTextureStageState(1, TextureStage.AlphaOperation, TextureOperation.Disable)

            ' The indexed mesh is expanded into one vertex per index. Each triangle's three
            ' vertices share one normal, taken from Normals at i \ 3.
            Dim Verts(GroundCollision.Indices.Count - 1) As OldPrimGroupVertex
            Dim i As Integer
            ' Only whole triangles are filled. With 10 indices the loop fills 9 vertices and
            ' leaves the tenth at its default value.
            For i = 0 To GroundCollision.Indices.Count \ 3 * 3 - 1
                ' Any out-of-range index, or a whole triangle without a normal, returns before
                ' drawing, so the whole mesh is skipped rather than just the bad triangle.
                If i >= GroundCollision.Indices.Length OrElse i \ 3 >= GroundCollision.Normals.Length OrElse CLng(GroundCollision.Indices(i)) >= GroundCollision.Positions.Length Then Return
                Verts(i).Position = GroundCollision.Positions(CInt(GroundCollision.Indices(i)))
                Verts(i).Normal = GroundCollision.Normals(i \ 3)
                Dim Colour As Color = Color.White
                Verts(i).Colour = Colour.ToArgb
                Verts(i).Colour2 = Colour.ToArgb
                Verts(i).UV.X = 0
                Verts(i).UV.Y = 0
            Next

            ' The draw covers Indices.Count \ 3 triangles, so 3 for 10 indices, and the same
            ' figure is added to the viewer's Triangles counter.
            ModelChunkViewer.D3DDevice.DrawUserPrimitives(Of OldPrimGroupVertex)(PrimitiveType.TriangleList, GroundCollision.Indices.Count \ 3, Verts)
            ModelChunkViewer.Triangles += GroundCollision.Indices.Count \ 3
        End Sub
        Public Overrides Function GetMatrix() As Matrix
            Return Matrix.Identity
        End Function
    End Class
    Partial Public Class GroundCollisionProp2
        Inherits Prop

        Public GroundCollision As GroundCollision3Chunk

        ''' <summary>
        ''' Computes a bounding sphere from the PositionList child: the centre of the axis-aligned
        ''' box and, as the radius, the distance to the farthest position. Example: the positions
        ''' (0,0,0), (4,0,0) and (0,2,0) give a box from (0,0,0) to (4,2,0) and a centre of (2,1,0).
        ''' Each point lies sqrt 5 from it, about 2.24, and that is the radius.
        ''' </summary>
        Public Sub New(ByVal ModelChunkViewer As ModelChunkViewer, ByVal GroundCollision As GroundCollision3Chunk)
            MyBase.New(ModelChunkViewer, Nothing, False, Nothing)
            Me.GroundCollision = GroundCollision
            Dim PositionList = GroundCollision.GetChildOfType(Of PositionListChunk)(Pure3D.Chunk.Types.PositionList, False)
            If PositionList IsNot Nothing Then
                Dim Minimum, Maximum As Vector3
                ' First seeds both minimum and maximum from the first position, so no sentinel
                ' values are needed.
                Dim First As Boolean = True
                For Each Position In PositionList.Positions
                    If First OrElse Position.X < Minimum.X Then Minimum.X = Position.X
                    If First OrElse Position.Y < Minimum.Y Then Minimum.Y = Position.Y
                    If First OrElse Position.Z < Minimum.Z Then Minimum.Z = Position.Z

                    If First OrElse Position.X > Maximum.X Then Maximum.X = Position.X
                    If First OrElse Position.Y > Maximum.Y Then Maximum.Y = Position.Y
                    If First OrElse Position.Z > Maximum.Z Then Maximum.Z = Position.Z

                    First = False
                Next
                ' With an empty position list, First is still True and the box collapses to zero.
                If First Then Minimum = Vector3.Zero
                If First Then Maximum = Vector3.Zero

                Dim Centre As Vector3 = New Vector3((Minimum.X + Maximum.X) / 2, (Minimum.Y + Maximum.Y) / 2, (Minimum.Z + Maximum.Z) / 2)
                First = True
                Dim Radius As Single
                For Each Position In PositionList.Positions
                    Dim Distance As Single = (Position - Centre).Length
                    If First OrElse Distance > Radius Then
                        Radius = Distance
                    End If
                    First = False
                Next
                ' An empty list gives radius 0.
                If First Then Radius = 0
                ' The sphere goes into the nullable fields, not the BoundingSphere chunk. The
                ' chunk was passed as Nothing, so the base ShouldRender never culls this prop.
                BoundingSphereCentre = Centre
                BoundingSphereRadius = Radius
            End If
        End Sub
    End Class
End Class
