' Turns collision chunks (spheres, oriented boxes, cylinders and nested volumes) into renderables
' by stretching and placing named meshes from the editor file's root chunk, each placed by a world
' matrix that may come from a skeleton joint. Render draws one frame: it rebuilds the Camera
' matrix from orbit or look-at state, can mirror it into the running game over interprocess
' communication, then draws sky, world and collision entities, an optional joint pass, and sprite
' text. Mouse handlers change Rotation, Centre and Zoom, then call CameraWindow.UpdateFromViewer
' and Process. UpdateEntities must run after LoadedChunk changes so the lists Render walks are
' current.
Imports System.Math
Imports SlimDX
Imports SlimDX.Direct3D9
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Simpsons.HitAndRun.Util
Imports DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl
    Implements MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener
    Implements MainWindow.IFileListener
    Implements MainWindow.IImageListener
    Implements MainWindow.IUpdateListener
    Implements MainWindow.IRefreshListener

#Region "Create Renderables"
    ''' <summary>
    ''' Reads the sphere's centre from a child vector chunk, trying CollisionVector children first
    ''' and PhVector second, and returns Nothing when neither kind exists.
    ''' </summary>
    Public Function CreateCollisionSphere(ByVal CollisionSphereChunk As Pure3D.CollisionSphereChunk, ByVal Matrix As Matrix, ByVal Wheel As Wheels) As PrimitiveGroupsProp
        Dim CollisionVectorChunk As Pure3D.CollisionVectorChunk

        CollisionVectorChunk = CollisionSphereChunk.GetChildOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.CollisionVector, False)
        If CollisionVectorChunk Is Nothing Then
            CollisionVectorChunk = CollisionSphereChunk.GetChildOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.PhVector, False)
            If CollisionVectorChunk Is Nothing Then
                Return Nothing
            End If
        End If

        ' SlimDX uses row vectors, so Translation(centre) * Matrix moves to the local centre first
        ' and then applies the parent transform; e.g. centre (0,1,0) under an unrotated joint at
        ' (5,0,0) lands at (5,1,0).
        Return CreateCollisionSphere(CollisionSphereChunk.SphereRadius, Matrix.Translation(CollisionVectorChunk.Vector) * Matrix, Wheel, "Sphere")
    End Function

    ''' <summary>
    ''' Needs at least four vector children: index 0 is the box centre and 1 to 3 are its axes. If
    ''' fewer than four CollisionVector children exist, PhVector children are tried, and if those
    ''' are also short, Nothing is returned.
    ''' </summary>
    Public Function CreateCollisionOBB(ByVal CollisionOBBChunk As Pure3D.CollisionOBBChunk, ByVal Matrix As Matrix, ByVal Wheel As Wheels) As PrimitiveGroupsProp
        Dim CollisionVectorChunks As Pure3D.CollisionVectorChunk()
        CollisionVectorChunks = CollisionOBBChunk.GetChildrenOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.CollisionVector, False)
        If CollisionVectorChunks.Length < 4 Then
            CollisionVectorChunks = CollisionOBBChunk.GetChildrenOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.PhVector, False)
            If CollisionVectorChunks.Length < 4 Then
                Return Nothing
            End If
        End If

        ' The three axis vectors become the rotation rows as stored, with no normalising, and the
        ' fourth row carries no translation.
        Dim RotationMatrix As Matrix
        RotationMatrix.M11 = CollisionVectorChunks(1).Vector.X
        RotationMatrix.M12 = CollisionVectorChunks(1).Vector.Y
        RotationMatrix.M13 = CollisionVectorChunks(1).Vector.Z
        RotationMatrix.M14 = 0.0F
        RotationMatrix.M21 = CollisionVectorChunks(2).Vector.X
        RotationMatrix.M22 = CollisionVectorChunks(2).Vector.Y
        RotationMatrix.M23 = CollisionVectorChunks(2).Vector.Z
        RotationMatrix.M24 = 0.0F
        RotationMatrix.M31 = CollisionVectorChunks(3).Vector.X
        RotationMatrix.M32 = CollisionVectorChunks(3).Vector.Y
        RotationMatrix.M33 = CollisionVectorChunks(3).Vector.Z
        RotationMatrix.M34 = 0.0F
        RotationMatrix.M41 = 0.0F
        RotationMatrix.M42 = 0.0F
        RotationMatrix.M43 = 0.0F
        RotationMatrix.M44 = 1.0F

        ' Length1 to Length3 are treated as half-extents, so doubling gives the full edge lengths
        ' applied to the Cube mesh; e.g. Length1 = 1.5 scales X by 3.
        Dim ScaleX As Single = CollisionOBBChunk.Length1 * 2.0F
        Dim ScaleY As Single = CollisionOBBChunk.Length2 * 2.0F
        Dim ScaleZ As Single = CollisionOBBChunk.Length3 * 2.0F
        ' Order matters: scale in mesh space, rotate onto the box axes, move to the centre, then
        ' apply the parent transform.
        Dim BoxMatrix As Matrix = Matrix.Scaling(ScaleX, ScaleY, ScaleZ) * RotationMatrix * Matrix.Translation(CollisionVectorChunks(0).Vector) * Matrix

        ' The Cube mesh is searched recursively by name in the loaded editor file, so the box's
        ' shape depends on that file holding it.
        Dim Mesh As Pure3D.MeshChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, "Cube", True)
        Dim PrimitiveGroups As PrimitiveGroupsProp = CreatePrimitiveGroups(Nothing, False, Mesh, BoxMatrix, Wheel)

        ' The bounding sphere sits at the local origin with radius equal to the largest
        ' half-extent times sqrt 3, the half-diagonal of a cube of that size; e.g. half-extents 1,
        ' 2 and 0.5 give 2 * 1.732, about 3.46, which encloses the whole box.
        PrimitiveGroups.BoundingSphereCentre = New Vector3(0.0F, 0.0F, 0.0F)
        Dim LargestLength As Single = Max(CollisionOBBChunk.Length1, Max(CollisionOBBChunk.Length2, CollisionOBBChunk.Length3))
        PrimitiveGroups.BoundingSphereRadius = LargestLength * Sqrt(3.0F)

        Return PrimitiveGroups
    End Function

    ''' <summary>
    ''' Shared by the cylinder overloads: Radius is doubled into a diameter for X and Z and Length
    ''' is doubled along Y, so Length acts as a half-length from the centre. MeshName picks the mesh
    ''' to stretch, and this overload always tags the result with Wheels.Unknown.
    ''' </summary>
    Public Function CreateCollisionCylinder(ByVal Radius As Single, ByVal Length As Single, ByVal Rotation As Matrix, ByVal Position As Vector3, ByVal Matrix As Matrix, ByVal MeshName As String) As PrimitiveGroupsProp
        Dim Diameter As Single = Radius * 2.0F
        Dim ScaleD As Single = Length * 2.0F
        Dim ShaftMatrix As Matrix = Matrix.Scaling(Diameter, ScaleD, Diameter) * Rotation * Matrix.Translation(Position) * Matrix
        Dim Mesh As Pure3D.MeshChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, MeshName, True)
        Dim PrimitiveGroups As PrimitiveGroupsProp = CreatePrimitiveGroups(Nothing, False, Mesh, ShaftMatrix, Wheels.Unknown)

        PrimitiveGroups.BoundingSphereCentre = New Vector3(0.0F, 0.0F, 0.0F)
        ' Length + Radius reaches the tip of a rounded cap past each half-length; e.g. radius 0.5
        ' and half-length 2 give 2.5, and Max keeps at least Radius when Length is negative.
        PrimitiveGroups.BoundingSphereRadius = Max(Radius, Length + Radius)

        Return PrimitiveGroups
    End Function

    ''' <summary>
    ''' Needs two vector children: index 0 is the centre and index 1 the axis direction. With
    ''' FlatEnd the closed mesh is drawn alone; otherwise an open shaft and two hemisphere caps are
    ''' grouped into one RenderableList, giving a capsule.
    ''' </summary>
    Public Function CreateCollisionCylinder(ByVal PhCylinderChunk As Pure3D.PhCylinderChunk, ByVal FlatEnd As Boolean, ByVal Matrix As Matrix, ByVal Wheel As Wheels) As RenderableList
        Dim CollisionVectorChunks As Pure3D.CollisionVectorChunk()
        CollisionVectorChunks = PhCylinderChunk.GetChildrenOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.CollisionVector, False)
        If CollisionVectorChunks.Length < 2 Then
            CollisionVectorChunks = PhCylinderChunk.GetChildrenOfType(Of Pure3D.CollisionVectorChunk)(Pure3D.Chunk.Types.PhVector, False)
            If CollisionVectorChunks.Length < 2 Then
                Return Nothing
            End If
        End If

        ' The rotation built from the axis is shared by the shaft and both caps so the three
        ' pieces line up.
        Dim RotationMatrix As Matrix = Util.CreateCylinderCollisionMatrix(CollisionVectorChunks(1).Vector)
        Dim RenderableList As New RenderableList(Me, Nothing, False, Nothing)

        RenderableList.Renderables.Add(CreateCollisionCylinder(PhCylinderChunk.CylinderRadius, PhCylinderChunk.Length, RotationMatrix, CollisionVectorChunks(0).Vector, Matrix, If(FlatEnd, "CylinderClosed", "CylinderOpen")))
        If Not FlatEnd Then
            ' Caps sit at centre plus and minus axis * Length, the two ends of the shaft; e.g.
            ' centre (0,0,0), axis (0,1,0) and Length 2 put them at y = 2 and y = -2. They keep
            ' the caller's wheel tag while the shaft does not.
            Dim HemisphereTop As PrimitiveGroupsProp = CreateCollisionSphere(PhCylinderChunk.CylinderRadius, RotationMatrix * Matrix.Translation(CollisionVectorChunks(0).Vector + CollisionVectorChunks(1).Vector * PhCylinderChunk.Length) * Matrix, Wheel, "HemisphereTop")
            Dim HemisphereBottom As PrimitiveGroupsProp = CreateCollisionSphere(PhCylinderChunk.CylinderRadius, RotationMatrix * Matrix.Translation(CollisionVectorChunks(0).Vector - CollisionVectorChunks(1).Vector * PhCylinderChunk.Length) * Matrix, Wheel, "HemisphereBottom")

            RenderableList.Renderables.Add(HemisphereTop)
            RenderableList.Renderables.Add(HemisphereBottom)
        End If

        Return RenderableList
    End Function

    Public Function CreateCollisionCylinder(ByVal CollisionCylinderChunk As Pure3D.CollisionCylinderChunk, ByVal Matrix As Matrix, ByVal Wheel As Wheels) As RenderableList
        ' Collision cylinders pass their own FlatEnd flag through.
        Return CreateCollisionCylinder(CollisionCylinderChunk, CollisionCylinderChunk.FlatEnd, Matrix, Wheel)
    End Function

    Public Function CreateCollisionCylinder(ByVal PhCylinderChunk As Pure3D.PhCylinderChunk, ByVal Matrix As Matrix, ByVal Wheel As Wheels) As RenderableList
        ' Ph cylinders always pass FlatEnd = False, so they always draw as a shaft with two
        ' hemisphere caps.
        Return CreateCollisionCylinder(PhCylinderChunk, False, Matrix, Wheel)
    End Function

    ''' <summary>
    ''' Walks a collision volume's children and groups their renderables. When a skeleton is given
    ''' and ObjectReferenceIndex resolves to a joint, every shape directly in this volume is placed
    ''' in that joint's absolute frame and tagged with the wheel named by the joint; otherwise
    ''' identity and Unknown are used.
    ''' </summary>
    Public Function CreateCollisionVolume(ByVal CollisionVolumeChunk As Pure3D.CollisionVolumeChunk, ByVal SkeletonChunk As Pure3D.SkeletonChunk) As RenderableList
        Dim Matrix As Matrix = Matrix.Identity
        Dim Wheel As Wheels = Wheels.Unknown
        If SkeletonChunk IsNot Nothing Then
            Dim SkeletonJoint As Pure3D.Chunk = GetSkeletonJoint(SkeletonChunk, CollisionVolumeChunk.ObjectReferenceIndex)
            If SkeletonJoint IsNot Nothing Then
                Dim Joint As Pure3D.ISkeletonJointChunk = SkeletonJoint

                Matrix = GetSkeletonJointAbsoluteMatrix(SkeletonChunk, SkeletonJoint, CollisionVolumeChunk.ObjectReferenceIndex) * Matrix
                Wheel = IdentifyWheel(Joint.Name)
            End If
        End If

        Dim RenderableList As New RenderableList(Me, Nothing, False, Nothing)
        For Each Chunk As Pure3D.Chunk In CollisionVolumeChunk.Children
            ' Axis-aligned bounding boxes are skipped so only the detailed shapes appear; child
            ' types not listed below are ignored as well.
            If Chunk.Type <> Chunk.Types.CollisionAABB Then
                If Chunk.IsType(Pure3D.Chunk.Types.CollisionVolume, GetType(Pure3D.CollisionVolumeChunk)) Then
                    ' Nested volumes recurse with the same skeleton, so each resolves its own
                    ' joint rather than inheriting this one's matrix.
                    Dim Renderable As RenderableList = CreateCollisionVolume(Chunk, SkeletonChunk)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.IsType(Pure3D.Chunk.Types.CollisionSphere, GetType(Pure3D.CollisionSphereChunk)) Then
                    Dim Renderable As PrimitiveGroupsProp = CreateCollisionSphere(Chunk, Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.Type = Pure3D.Chunk.Types.CollisionCylinder Then
                    Dim Renderable As RenderableList = CreateCollisionCylinder(CType(Chunk, Pure3D.CollisionCylinderChunk), Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.Type = Pure3D.Chunk.Types.CollisionOBB Then
                    Dim Renderable As PrimitiveGroupsProp = CreateCollisionOBB(Chunk, Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                End If
            End If
        Next
        ' Returning Nothing for an empty group lets the parent's null checks drop volumes that
        ' produced nothing drawable.
        If RenderableList.Renderables.Count < 1 Then
            Return Nothing
        End If

        Return RenderableList
    End Function

    ''' <summary>
    ''' Same walk for Ph volumes but with no skeleton, so every shape uses the identity matrix and
    ''' the Unknown wheel and is drawn at its stored position.
    ''' </summary>
    Public Function CreateCollisionVolume(ByVal PhVolumeChunk As Pure3D.PhVolumeChunk) As RenderableList
        Dim Matrix As Matrix = Matrix.Identity
        Dim Wheel As Wheels = Wheels.Unknown
        Dim RenderableList As New RenderableList(Me, Nothing, False, Nothing)
        For Each Chunk As Pure3D.Chunk In PhVolumeChunk.Children
            If Chunk.Type <> Chunk.Types.PhAABB Then
                If Chunk.IsType(Pure3D.Chunk.Types.PhVolume, GetType(Pure3D.PhVolumeChunk)) Then
                    Dim Renderable As RenderableList = CreateCollisionVolume(Chunk)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.IsType(Pure3D.Chunk.Types.PhSphere, GetType(Pure3D.CollisionSphereChunk)) Then
                    Dim Renderable As PrimitiveGroupsProp = CreateCollisionSphere(Chunk, Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.Type = Pure3D.Chunk.Types.PhCylinder Then
                    Dim Renderable As RenderableList = CreateCollisionCylinder(CType(Chunk, Pure3D.PhCylinderChunk), Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                ElseIf Chunk.Type = Pure3D.Chunk.Types.PhOBB Then
                    Dim Renderable As PrimitiveGroupsProp = CreateCollisionOBB(Chunk, Matrix, Wheel)
                    If Renderable IsNot Nothing Then
                        RenderableList.Renderables.Add(Renderable)
                    End If
                End If
            End If
        Next
        If RenderableList.Renderables.Count < 1 Then
            Return Nothing
        End If

        Return RenderableList
    End Function
#End Region

#Region "Hierarchy"

    ''' <summary>
    ''' Clears the three entity lists and the joint labels before refilling from LoadedChunk, so a
    ''' Nothing LoadedChunk leaves an empty scene. Sorting WorldEntities here fixes the order Render
    ''' draws them in.
    ''' </summary>
    Public Sub UpdateEntities()
        SkyEntities.Clear()
        WorldEntities.Clear()
        CollisionEntities.Clear()
        JointNames.Clear()

        If LoadedChunk IsNot Nothing Then
            AddEntities(LoadedChunk, SkyEntities, WorldEntities, CollisionEntities)
        End If
        WorldEntities.Sort()
    End Sub
#End Region

#Region "Rendering"
    ''' <summary>
    ''' Sky entities use only the camera's rotation: zeroing the translation row before inverting
    ''' keeps the sky centred on the viewer however far the camera moves.
    ''' </summary>
    Public Sub RenderSkyEntities(ByVal SkyEntities As List(Of Entity), ByVal Projection As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean)
        Dim View As Matrix = Camera
        View.M41 = 0.0F
        View.M42 = 0.0F
        View.M43 = 0.0F
        Dim View2 As Matrix = Matrix.Invert(View)

        D3DDevice.SetTransform(TransformState.View, View2)

        ' Depth testing and writing are off so the sky neither hides nor is hidden by geometry
        ' drawn later in the frame.
        D3DDevice.SetRenderState(RenderState.ZWriteEnable, False)
        D3DDevice.SetRenderState(RenderState.ZEnable, False)
        Dim ViewProjection2 As Matrix = View2 * Projection
        For Each Entity As Entity In SkyEntities
            Entity.Render(ViewProjection2, RenderMode, Joints, Nothing)
        Next
    End Sub

    Public Sub RenderEntities(ByVal Entities As List(Of Entity), ByVal Projection As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean)
        ' Camera holds the camera's world matrix, so its inverse is the view matrix.
        Dim View As Matrix = Matrix.Invert(Camera)

        D3DDevice.SetTransform(TransformState.View, View)

        ' Depth follows the Depth menu item, so unchecking it draws entities in list order with no
        ' occlusion.
        D3DDevice.SetRenderState(RenderState.ZWriteEnable, DepthToolStripMenuItem.Checked)
        D3DDevice.SetRenderState(RenderState.ZEnable, DepthToolStripMenuItem.Checked)
        Dim ViewProjection2 As Matrix = View * Projection
        For Each Entity As Entity In Entities
            Entity.Render(ViewProjection2, RenderMode, Joints, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Sets one white directional light aimed along the camera's third row, its forward axis, so
    ''' surfaces facing the viewer are lit; it runs only when shader preview or the Lighting item is
    ''' on.
    ''' </summary>
    Private Sub SetLights(ByVal Collision As Boolean)
        If ShaderPreview OrElse LightingToolStripMenuItem.Checked Then
            Dim Direction As Vector3
            Direction = New Vector3(Camera.M31, Camera.M32, Camera.M33)
            Dim Light As Light

            Light = New Light
            Light.Type = LightType.Directional
            Light.Diffuse = Drawing.Color.White
            Light.Ambient = Drawing.Color.White
            Light.Specular = Drawing.Color.White
            Light.Direction = Direction
            D3DDevice.SetLight(0, Light)
            D3DDevice.EnableLight(0, True)
        End If
    End Sub

    ''' <summary>
    ''' Finds the game process through GetGameMemory, calls CheckVersionAndHack and CheckInGame,
    ''' then sends the command and writes its payload. Any exception here reaches the caller; Render
    ''' catches it and unchecks the preview item.
    ''' </summary>
    Private Sub PreviewCam(ByVal Pos As Vector3, ByVal Look As Vector3, ByVal Up As Vector3)
        Dim Game As Memory
        Dim HWnd As IntPtr

        Game = GetGameMemory(HWnd)
        Using Communication As New InterprocessCommunication(Game.Process.Id)
            Communication.CheckVersionAndHack("1.17.1", "DebugTest")
            CheckInGame(Game)
            Communication.Send("DebugTest")

            ' Selector 0 is followed by position, look-at point and up vector, while RestoreCam
            ' writes 1 alone, so the selector separates the two requests.
            Communication.Writer.Write(CUInt(0))
            Communication.Writer.Write(Pos)
            Communication.Writer.Write(Look)
            Communication.Writer.Write(Up)
        End Using
    End Sub

    ''' <summary>
    ''' Takes position from the matrix's fourth row and forward from its third, then aims at a point
    ''' Zoom units ahead, which in orbit mode is Centre; e.g. Zoom 10, no rotation and Centre at the
    ''' origin give position (0,0,-10) and target (0,0,0). Up is snapped to plus or minus Y by the
    ''' sign of the up row's Y.
    ''' </summary>
    Private Sub PreviewCam(ByVal Matrix As Matrix)
        Dim Pos As Vector3 = New Vector3(Matrix.M41, Matrix.M42, Matrix.M43)
        Dim Look As Vector3 = New Vector3(Matrix.M31, Matrix.M32, Matrix.M33)
        Dim Up As Vector3 = New Vector3(Matrix.M21, Matrix.M22, Matrix.M23)

        If Up.Y < 0.0F Then
            Up = New Vector3(0.0F, -1.0F, 0.0F)
        Else
            Up = New Vector3(0.0F, 1.0F, 0.0F)
        End If
        PreviewCam(Pos, Pos + Look * Zoom, Up)
    End Sub

    Private Sub PreviewCam()
        PreviewCam(Camera)
    End Sub

    ''' <summary>
    ''' Writes selector 1 over the same channel after the same checks, with no vectors.
    ''' </summary>
    Private Sub RestoreCam()
        Dim Game As Memory
        Dim HWnd As IntPtr

        Game = GetGameMemory(HWnd)
        Using Communication As New InterprocessCommunication(Game.Process.Id)
            Communication.CheckVersionAndHack("1.17.1", "DebugTest")
            CheckInGame(Game)
            Communication.Send("DebugTest")

            Communication.Writer.Write(CUInt(1))
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Draws one frame in a fixed order: the camera is rebuilt first because preview, lights and
    ''' every pass read it; sky comes first with its own near and far range; then world and
    ''' collision; then, if joints are shown, depth is cleared and everything is drawn again with
    ''' Joints = True; sprite text comes last.
    ''' </summary>
    Public Sub Render(ByVal Width As Integer, ByVal Height As Integer, ByVal RenderMode As RenderMode)
        If BackfacesToolStripMenuItem.Checked Then
            D3DDevice.SetRenderState(RenderState.CullMode, Cull.None)
        Else
            D3DDevice.SetRenderState(RenderState.CullMode, Cull.Counterclockwise)
        End If

        ' Reset each frame; the overlay at the end prints whatever it holds after all passes.
        Triangles = 0
        ' Height must be non-zero, or the aspect ratio becomes infinite.
        Dim Aspect As Single = CSng(Width) / CSng(Height)
        Dim Projection As Matrix = Matrix.PerspectiveFovLH(FOV, Aspect, Near, Far)
        Dim SkyProjection As Matrix = Matrix.PerspectiveFovLH(FOV, Aspect, SkyNear, SkyFar)

        Dim DrawNonCollision As Boolean
        Dim DrawCollision As Boolean

        ' Look-at mode orbits the eye around Centre with the same rotation as orbit mode, aims at
        ' Centre + LookOffset with world up, and inverts the result because LookAtLH yields a view
        ' matrix while Camera stores a world matrix.
        If UseLookAt Then
            Dim Position As Vector3 = Centre + Vector3.TransformCoordinate( _
                New Vector3(0.0F, 0.0F, -Zoom), _
                Matrix.RotationX(-Rotation.X) * Matrix.RotationY(-Rotation.Y))
            Camera = Matrix.LookAtLH( _
                Position, Centre + LookOffset, New Vector3(0.0F, 1.0F, 0.0F))
            Camera.Invert()
        Else
            ' Orbit mode backs off Zoom along -Z, pitches, yaws, then moves to Centre; e.g. Zoom
            ' 10, no rotation and Centre (1,0,0) put the eye at (1,0,-10) looking down +Z.
            Camera = _
                Matrix.Translation(0.0F, 0.0F, -Zoom) * _
                Matrix.RotationX(-Rotation.X) * Matrix.RotationY(-Rotation.Y) * _
                Matrix.Translation(Centre)
        End If

        ' A failed preview unchecks the item, so one error stops the attempts that would otherwise
        ' repeat every frame until the user turns it back on.
        If Movable AndAlso PreviewInGameToolStripMenuItem.Checked Then
            Try
                PreviewCam()
            Catch ex As Exception
                PreviewInGameToolStripMenuItem.Checked = False
            End Try
        End If

        SetLights(False)

        ' Alpha mode never uses vertex colours; other modes follow the Vertex Colours item.
        If RenderMode <> ModelChunkViewer.RenderMode.Alpha AndAlso VertexColoursToolStripMenuItem.Checked Then
            D3DDevice.VertexDeclaration = OldPrimGroupVertexDeclaration
        Else
            D3DDevice.VertexDeclaration = OldPrimGroupVertexDeclarationNoVertexColours
        End If
        D3DDevice.SetTransform(TransformState.Projection, SkyProjection)

        RenderSkyEntities(SkyEntities, SkyProjection, RenderMode, False)

        D3DDevice.SetTransform(TransformState.Projection, Projection)

        ' Each kind is forced on when the other list is empty, so a model with only collision or
        ' only visual entities still shows something with its menu item off.
        DrawNonCollision = CollisionEntities.Count = 0 OrElse ModelToolStripMenuItem.Checked
        DrawCollision = WorldEntities.Count = 0 OrElse GroundCollisionToolStripMenuItem.Checked

        If DrawNonCollision Then
            RenderEntities(WorldEntities, Projection, RenderMode, False)
        End If

        If DrawCollision Then
            SetLights(True)
            RenderEntities(CollisionEntities, Projection, RenderMode, False)
        End If

        If SkeletonJointsToolStripMenuItem.Checked Then
            ' Clearing only depth keeps the finished image while letting the joint pass draw on
            ' top of the meshes.
            D3DDevice.Clear(ClearFlags.ZBuffer, 0, 1.0F, 0)

            D3DDevice.SetTransform(TransformState.Projection, SkyProjection)

            RenderSkyEntities(SkyEntities, SkyProjection, RenderMode, True)

            D3DDevice.SetTransform(TransformState.Projection, Projection)

            If DrawNonCollision Then
                RenderEntities(WorldEntities, Projection, RenderMode, True)
            End If

            If DrawCollision Then
                RenderEntities(CollisionEntities, Projection, RenderMode, True)
            End If
        End If

        ' The sprite pass is needed for joint labels or for the primitive count, which appears
        ' only in RenderMode.None.
        If SkeletonJointsToolStripMenuItem.Checked OrElse RenderMode = ModelChunkViewer.RenderMode.None Then
            Sprite.Begin(SpriteFlags.AlphaBlend)

            If SkeletonJointsToolStripMenuItem.Checked Then
                For Each JointName As JointName In JointNames
                    Dim Position As Vector4
                    ' Each joint goes through view and projection, and positive Z keeps only
                    ' joints in front of the camera. Dividing by W gives -1..1 device coordinates,
                    ' which are halved, shifted to 0..1 and flipped in Y for screen rows; e.g.
                    ' (0.5, 0.5) becomes (0.75, 0.25), 75% across and 25% down.
                    Position = Vector4.Transform(New Vector4(JointName.Position, 1.0F), Matrix.Invert(Camera) * Projection)
                    If Position.Z > 0.0F Then
                        Position.X /= Position.W
                        Position.Y /= Position.W
                        Position.X /= 2.0F
                        Position.Y /= 2.0F
                        Position.X += 0.5F
                        Position.Y += 0.5F
                        Position.Y = 1.0F - Position.Y
                        Dim Text As String = JointName.Name
                        Dim Box As Rectangle = DebugFont.MeasureString(Sprite, Text, DrawTextFormat.Left)

                        ' Labels are centred on the joint by subtracting half the measured box,
                        ' and the first draw, one pixel down and right, acts as a shadow.
                        DebugFont.DrawString(Sprite, Text, CInt(Position.X * Width) - Box.Width \ 2 + 1, CInt(Position.Y * Height) - Box.Height \ 2 + 1, If(RenderMode <> ModelChunkViewer.RenderMode.Alpha, Color.Black.ToArgb, Color.White.ToArgb))
                        DebugFont.DrawString(Sprite, Text, CInt(Position.X * Width) - Box.Width \ 2, CInt(Position.Y * Height) - Box.Height \ 2, If(RenderMode <> ModelChunkViewer.RenderMode.Alpha, Color.White.ToArgb, Color.White.ToArgb))
                    End If
                Next
            End If

            If RenderMode = ModelChunkViewer.RenderMode.None Then
                Dim Text As String

                Text = "Primitives Rendered: " & Triangles

                DebugFont.DrawString(Sprite, Text, 1, 1, Color.Black.ToArgb)
                DebugFont.DrawString(Sprite, Text, 0, 0, Color.White.ToArgb)
            End If

            Sprite.End()
        End If
    End Sub

#Region "Input Events"
    ''' <summary>
    ''' A wheel notch reports 120, so Delta / 120 counts notches; e.g. Delta 240 with ZoomSpeed 5
    ''' cuts Zoom by 10. Zoom stays at least Near, and ZoomChanged fires only when the value moved,
    ''' so not when already clamped.
    ''' </summary>
    Public Sub OnMouseWheelTurn(ByVal Delta As Integer)
        Dim OldZoom As Single = Zoom

        Zoom -= Delta / 120.0F * ZoomSpeed
        If Zoom < Near Then
            Zoom = Near
        End If
        CameraWindow.UpdateFromViewer()
        Process()

        If Zoom <> OldZoom Then
            RaiseEvent ZoomChanged()
        End If
    End Sub

    ''' <summary>
    ''' Left drag changes yaw from horizontal motion and pitch from vertical motion, each wrapped by
    ''' Modulo over 2π. Right and middle drags pan only when Movable is set.
    ''' </summary>
    Public Sub OnMouseDrag(ByVal Delta As SizeF, ByVal Button As MouseButtons)
        If Button = Windows.Forms.MouseButtons.Left Then
            Rotation.Y -= Delta.Width * RotateSpeedY
            Rotation.X -= Delta.Height * RotateSpeedX

            Rotation.Y = Modulo(Rotation.Y, 2.0F * PI)
            Rotation.X = Modulo(Rotation.X, 2.0F * PI)

            CameraWindow.UpdateFromViewer()
            Process()
        ElseIf Movable AndAlso Button = Windows.Forms.MouseButtons.Right Then
            ' With yaw a, the camera's flat forward is (-sin a, cos a) and its right is (cos a,
            ' sin a) in X and Z, so dragging down moves Centre forward and dragging sideways
            ' shifts it against the cursor.
            Dim za, xa As Single

            za = Sin(Rotation.Y)
            xa = Cos(Rotation.Y)

            Centre.X -= za * Delta.Height * MoveSpeed
            Centre.Z += xa * Delta.Height * MoveSpeed
            Centre.X -= xa * Delta.Width * MoveSpeed
            Centre.Z -= za * Delta.Width * MoveSpeed

            CameraWindow.UpdateFromViewer()
            Process()
        ElseIf Movable AndAlso Button = Windows.Forms.MouseButtons.Middle Then
            Dim za, xa As Single

            za = Sin(Rotation.Y)
            xa = Cos(Rotation.Y)

            ' Middle drag keeps the sideways pan but maps vertical motion straight onto world Y.
            Centre.X -= xa * Delta.Width * MoveSpeed
            Centre.Z -= za * Delta.Width * MoveSpeed

            Centre.Y += Delta.Height * MoveSpeed

            CameraWindow.UpdateFromViewer()
            Process()
        End If
    End Sub

    ''' <summary>
    ''' Stores the press position in both the previous and start slots for each button (0 left, 1
    ''' right, 2 middle, 3 and 4 the extra buttons) and marks that slot as dragging, so each
    ''' button's drag is tracked on its own.
    ''' </summary>
    Private Sub ModelChunkViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim Pos As Point = Windows.Forms.Cursor.Position

        If e.Button = Windows.Forms.MouseButtons.Left Then
            OldCursorPos(0) = Pos
            StartCursorPos(0) = Pos
            Dragging(0) = True
        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then
            OldCursorPos(1) = Pos
            StartCursorPos(1) = Pos
            Dragging(1) = True
        End If

        If e.Button = Windows.Forms.MouseButtons.Middle Then
            OldCursorPos(2) = Pos
            StartCursorPos(2) = Pos
            Dragging(2) = True
        End If

        If e.Button = Windows.Forms.MouseButtons.XButton1 Then
            OldCursorPos(3) = Pos
            StartCursorPos(3) = Pos
            Dragging(3) = True
        End If

        If e.Button = Windows.Forms.MouseButtons.XButton2 Then
            OldCursorPos(4) = Pos
            StartCursorPos(4) = Pos
            Dragging(4) = True
        End If
    End Sub

#End Region

End Class
