' Keeps the model viewer in step with edits to the loaded Pure3D chunk tree, and builds the
' renderables for composite drawables, skeletons, static world meshes and world skies. The chunk
' listener callbacks sort each changed, added, removed or renamed chunk by kind. They then refresh
' or delete the shader, texture or primitive-group objects it affects, rebuild entities, report
' list changes and call Process. Building starts at CreateCompositeDrawable, which resolves its
' skeleton by name and walks the prop, skin and primitive lists. Each entry there finds the chunk
' it draws by its own name, is placed through the joint's absolute rest-pose matrix and ends in
' CreatePrimitiveGroups. Skeleton display reuses CreateCompositeDrawable on an "Arrow" drawable
' for every joint and fills the shared JointNames list.
Imports SlimDX
Imports SlimDX.Direct3D9

Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Pure3D

Partial Class ModelChunkViewer
    Inherits Direct3DControl
    Implements MainWindow.IChunkEditor, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener

#Region " IChunkEditor Members "

    ''' <summary>
    ''' Each of the three If blocks runs at most one branch, but the blocks are independent, so one
    ''' change can, for example, both delete a primitive group and re-run Process. An edit to a
    ''' texture parameter re-binds the shader's textures through UpdateShaderTextures. Any other
    ''' parameter edit, or an edit of the shader itself, goes to DeleteShader instead.
    ''' </summary>
    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged
        If Chunk.IsType(Pure3D.Chunk.Types.ShaderTextureParam, GetType(Pure3D.ShaderTextureParamChunk)) AndAlso Chunk.ParentChunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
            Dim ShaderChunk As Pure3D.ShaderChunk = Chunk.ParentChunk
            UpdateShaderTextures(ShaderChunk)
            Process()
        ElseIf GetType(Pure3D.ShaderParamChunk).IsAssignableFrom(Chunk.GetType()) AndAlso Chunk.ParentChunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
            Dim ShaderChunk As Pure3D.ShaderChunk = Chunk.ParentChunk
            DeleteShader(ShaderChunk)
            Process()
        ElseIf GetType(Pure3D.ShaderChunk).IsAssignableFrom(Chunk.GetType()) Then
            Dim ShaderChunk As Pure3D.ShaderChunk = Chunk
            DeleteShader(ShaderChunk)
            Process()
        ElseIf GetType(Pure3D.IOldPrimGroupChunk).IsAssignableFrom(Chunk.ParentChunk.GetType()) Then
            DeletePrimitiveGroup(Chunk.ParentChunk)
        ElseIf GetType(Pure3D.IOldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            DeletePrimitiveGroup(Chunk)
        ElseIf GetType(Pure3D.GroundCollisionChunk).IsAssignableFrom(Chunk.ParentChunk.GetType()) Then
            OnGroundCollisionChanged()
        End If

        ' This runs after any DeletePrimitiveGroup above, so the shader of a concrete
        ' OldPrimGroupChunk is updated once its group has been handled.
        If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            Dim PrimGroupChunk As Pure3D.OldPrimGroupChunk = Chunk
            UpdatePrimitiveGroupShader(PrimGroupChunk)
        End If

        ' When the changed chunk is itself a primitive group, Process runs here, after the
        ' deletion and shader update. A change to one of its children deletes the group without
        ' reaching this call.
        If GetType(Pure3D.IOldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            Process()
        End If

        ' Composite drawables and skeleton joints decide where entities are placed, so entities
        ' are rebuilt before Process. Collision shapes below only trigger the collision refresh.
        If GetType(Pure3D.CompositeDrawableChunk).IsAssignableFrom(Chunk.GetType()) OrElse GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType()) Then
            UpdateEntities()
            Process()
        ElseIf Chunk.IsType(Pure3D.Chunk.Types.GroundCollision, GetType(Pure3D.GroundCollisionChunk)) Then
            OnGroundCollisionChanged()
        ElseIf Chunk.IsType(Pure3D.Chunk.Types.CollisionCylinder, GetType(Pure3D.CollisionCylinderChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.CollisionOBB, GetType(Pure3D.CollisionOBBChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.CollisionSphere, GetType(Pure3D.CollisionSphereChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.CollisionVector, GetType(Pure3D.CollisionVectorChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.CollisionVolume, GetType(Pure3D.CollisionVolumeChunk)) Then
            OnCollisionChanged()
        ElseIf Chunk.IsType(Pure3D.Chunk.Types.PhCylinder, GetType(Pure3D.PhCylinderChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.PhOBB, GetType(Pure3D.CollisionOBBChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.PhSphere, GetType(Pure3D.CollisionSphereChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.PhVector, GetType(Pure3D.CollisionVectorChunk)) OrElse _
            Chunk.IsType(Pure3D.Chunk.Types.PhVolume, GetType(Pure3D.PhVolumeChunk)) Then
            ' The Ph kinds are matched by type code together with the class types listed beside
            ' them, and they get the same refresh as the collision shapes.
            OnCollisionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Creation alone changes nothing the viewer shows; it reacts once the chunk is attached,
    ''' through OnChunkAdded.
    ''' </summary>
    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
    End Sub

    ''' <summary>
    ''' An added chunk changes its parent as an edit of it would, and textures, shaders and meshes
    ''' found by name may now resolve to it: as OnChunkRemoved does, the texture and shader lists
    ''' are reported only when the added chunk or one under it is of their kind.
    ''' </summary>
    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
        ' Treating the addition as a change of the new chunk lets the parent-based branches of
        ' OnChunkChanged act. For example, a parameter added to a shader sends that shader to
        ' DeleteShader.
        OnChunkChanged(Chunk, Reason)
        ' Holds tests the added chunk and, with the True flag, the chunks below it. Adding a
        ' subtree that contains a texture or shader therefore still reports the matching list.
        Dim Holds = Function(Type As Pure3D.Chunk.Types, ClassType As Type) Chunk.IsType(Type, ClassType) OrElse Chunk.GetChildrenOfType(Of Pure3D.Chunk)(Type, True).Any(Function(C) C.IsType(Type, ClassType))
        If Holds(Pure3D.Chunk.Types.Texture, GetType(TextureChunk)) OrElse Holds(Pure3D.Chunk.Types.RandomTexture, GetType(RandomTextureChunk)) Then OnD3DTextureListChanged()
        If Holds(Pure3D.Chunk.Types.Shader, GetType(ShaderChunk)) Then OnShaderListChanged()
        ' The primitive-group list is reported on every addition, whatever was added.
        OnPrimitiveGroupListChanged()
    End Sub

    ''' <summary>
    ''' ParentChunk is the chunk the removed one was taken from. The first block mirrors the
    ''' parent-based branches of OnChunkChanged, using this parent instead of Chunk.ParentChunk.
    ''' </summary>
    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
        If Chunk.IsType(Pure3D.Chunk.Types.ShaderTextureParam, GetType(Pure3D.ShaderTextureParamChunk)) AndAlso ParentChunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
            Dim ShaderChunk As Pure3D.ShaderChunk = ParentChunk
            UpdateShaderTextures(ShaderChunk)
            Process()
        ElseIf GetType(Pure3D.ShaderParamChunk).IsAssignableFrom(Chunk.GetType()) AndAlso ParentChunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
            Dim ShaderChunk As Pure3D.ShaderChunk = ParentChunk
            DeleteShader(ShaderChunk)
            Process()
        ElseIf GetType(Pure3D.IOldPrimGroupChunk).IsAssignableFrom(ParentChunk.GetType()) Then
            DeletePrimitiveGroup(ParentChunk)
        End If

        ' The shader and texture lists are reported only when DeleteShaders or DeleteD3DTextures
        ' returns True. The primitive-group list is reported on every removal, after
        ' DeletePrimitiveGroups has been given the removed chunk.
        If DeleteShaders(Chunk) Then OnShaderListChanged()
        If DeleteD3DTextures(Chunk) Then OnD3DTextureListChanged()

        DeletePrimitiveGroups(Chunk)
        OnPrimitiveGroupListChanged()
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
        ' Only renames with the Edit reason are logged or acted on; renames with any other reason
        ' are ignored entirely.
        If Reason = Pure3D.ChangeReasons.Edit Then
            ' A texture whose parent is a random texture is excluded here, so renaming one of its
            ' inner textures neither logs nor reports the texture list. Renaming the random
            ' texture itself does both.
            If Chunk.IsType(Pure3D.Chunk.Types.Texture, GetType(Pure3D.TextureChunk)) AndAlso Chunk.ParentChunk.Type <> Pure3D.Chunk.Types.RandomTexture Then
                Dim TextureChunk As Pure3D.TextureChunk = Chunk
                Output("Texture '" & OldName & "' renamed to '" & TextureChunk.Name & "'.")
                OnD3DTextureListChanged()
            ElseIf Chunk.IsType(Pure3D.Chunk.Types.RandomTexture, GetType(Pure3D.RandomTextureChunk)) Then
                Dim RandomTextureChunk As Pure3D.RandomTextureChunk = Chunk
                Output("Random texture '" & OldName & "' renamed to '" & RandomTextureChunk.Name & "'.")
                OnD3DTextureListChanged()
            ElseIf Chunk.IsType(Pure3D.Chunk.Types.Shader, GetType(Pure3D.ShaderChunk)) Then
                Dim ShaderChunk As Pure3D.ShaderChunk = Chunk
                Output("Shader '" & OldName & "' renamed to '" & ShaderChunk.Name & "'.")
                OnShaderListChanged()
            End If

            ' Props and primitives find the mesh, skin or billboard they draw by their own Name,
            ' so renaming one changes what it draws and the entities are rebuilt. A prop counts
            ' only inside a prop list under a CompositeDrawable. A primitive counts only as a
            ' direct child of a CompositeDrawable2.
            If Chunk.IsType(Pure3D.Chunk.Types.CompositeDrawableProp, GetType(Pure3D.CompositeDrawablePropChunk)) AndAlso Chunk.ParentChunk.Type = Pure3D.Chunk.Types.CompositeDrawablePropList AndAlso Chunk.ParentChunk.ParentChunk.IsType(Pure3D.Chunk.Types.CompositeDrawable, GetType(Pure3D.CompositeDrawableChunk)) Then
                Dim CompositeDrawablePropChunk As Pure3D.CompositeDrawablePropChunk = Chunk
                Output("Composite drawable prop '" & OldName & "' renamed to '" & CompositeDrawablePropChunk.Name & "'.")
                UpdateEntities()
                Process()
            ElseIf Chunk.IsType(Pure3D.Chunk.Types.CompositeDrawablePrimitive, GetType(Pure3D.CompositeDrawablePrimitiveChunk)) AndAlso Chunk.ParentChunk.IsType(Pure3D.Chunk.Types.CompositeDrawable2, GetType(Pure3D.CompositeDrawable2Chunk)) Then
                Dim CompositeDrawablePrimitiveChunk As Pure3D.CompositeDrawablePrimitiveChunk = Chunk
                Output("Composite drawable primitive '" & OldName & "' renamed to '" & CompositeDrawablePrimitiveChunk.Name & "'.")
                UpdateEntities()
                Process()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the child whose position among the ISkeletonJointChunk children equals
    ''' SkeletonJointID, or Nothing when there are not that many joints. JointID advances only on
    ''' joints, so the ID is a joint index, not a child index. For children [joint A, other, joint
    ''' B], ID 0 gives A and ID 1 gives B.
    ''' </summary>
    Public Function GetSkeletonJoint(ByVal SkeletonChunk As SkeletonChunk, ByVal SkeletonJointID As UInt32) As Pure3D.Chunk
        Dim Index As Integer = 0
        Dim JointID As Integer = 0

        While Index < SkeletonChunk.Children.Count
            If GetType(Pure3D.ISkeletonJointChunk).IsAssignableFrom(SkeletonChunk.Children(Index).GetType()) Then
                If JointID = SkeletonJointID Then
                    Return SkeletonChunk.Children(Index)
                Else
                    JointID += 1
                End If
            End If
            Index += 1
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks from the joint toward the root, multiplying rest poses child first. SkeletonJointID
    ''' must be the joint's own index as GetSkeletonJoint counts it, because the root is the joint
    ''' whose Parent equals the current index. Take joints 0 (Parent 0), 1 (Parent 0) and 2 (Parent
    ''' 1): ID 2 gives R2 * R1 * R0, the local pose followed by each parent pose under SlimDX's
    ''' row-vector order.
    ''' </summary>
    Public Function GetSkeletonJointAbsoluteMatrix(ByVal SkeletonChunk As SkeletonChunk, ByVal SkeletonJointChunk As Pure3D.Chunk, ByVal SkeletonJointID As UInt32) As Matrix
        Dim SkeletonJoint As Pure3D.ISkeletonJointChunk = SkeletonJointChunk
        Dim Mat As Matrix = Matrix.Identity

        ' List records every joint already multiplied in. Reaching one again means the Parent
        ' indices form a cycle, which is thrown as StackOverflowException so the walk ends instead
        ' of looping forever.
        Dim List As New HashSet(Of Pure3D.Chunk)

        While SkeletonJoint.Parent <> SkeletonJointID
            List.Add(SkeletonJointChunk)
            Mat *= SkeletonJoint.RestPose
            SkeletonJointID = SkeletonJoint.Parent
            ' A Parent index with no matching joint makes this Nothing, and the next Parent read
            ' in the loop condition then raises NullReferenceException. CreateSkeleton catches
            ' both exceptions.
            SkeletonJointChunk = GetSkeletonJoint(SkeletonChunk, SkeletonJointID)
            SkeletonJoint = SkeletonJointChunk
            If List.Contains(SkeletonJointChunk) Then Throw New StackOverflowException()
        End While

        ' The root's own rest pose is applied here, outside the loop, because the loop stops as
        ' soon as it reaches the root.
        Mat *= SkeletonJoint.RestPose
        Return Mat
    End Function

    Public Function CreatePrimitiveGroup(ByVal SortOrder As System.Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal OldPrimGroupChunk As Pure3D.Chunk, ByVal Matrix As Matrix) As ModelChunkViewer.PrimitiveGroupProp
        ' A primitive group without a position list has nothing to draw, so no prop is made and
        ' Nothing is returned.
        If CType(OldPrimGroupChunk, Pure3D.IOldPrimGroupChunk).GetPositionList() Is Nothing Then Return Nothing

        Return New PrimitiveGroupProp(Me, SortOrder, IsTranslucent, OldPrimGroupChunk.GetChildOfType(Of Pure3D.BoundingSphereChunk)(Pure3D.Chunk.Types.BSphere, False), OldPrimGroupChunk, Matrix)
    End Function

    Public Function CreatePrimitiveGroups(ByVal SortOrder As System.Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal Chunk As Pure3D.Chunk, ByVal Matrix As Matrix, ByVal Wheel As Util.Wheels) As ModelChunkViewer.PrimitiveGroupsProp
        ' The chunk must implement IMeshChunk. One prop covers the whole mesh or skin and is made
        ' as soon as any primitive group has a position list. With none, or with no groups at all,
        ' Nothing is returned.
        Dim OldPrimGroups As Chunk() = CType(Chunk, Pure3D.IMeshChunk).GetOldPrimGroups()
        For Each OldPrimGroupChunk As Pure3D.Chunk In OldPrimGroups
            If CType(OldPrimGroupChunk, Pure3D.IOldPrimGroupChunk).GetPositionList() IsNot Nothing Then Return New PrimitiveGroupsProp(Me, SortOrder, IsTranslucent, Chunk.GetChildOfType(Of BoundingSphereChunk)(Pure3D.Chunk.Types.BSphere, False), Chunk, Matrix, Wheel)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the joint or the referenced chunk is missing, or when that chunk is of
    ''' neither supported kind. SkeletonChunk must not be Nothing; CreateCompositeDrawable only
    ''' calls the prop path once a skeleton is found.
    ''' </summary>
    Public Function CreateCompositeDrawableProp(ByVal CompositeDrawablePropChunk As Pure3D.CompositeDrawablePropChunk, ByVal SkeletonChunk As SkeletonChunk, ByVal Matrix As Matrix) As ModelChunkViewer.Prop
        ' An empty Nullable means the prop carries no sort order of its own.
        Dim SortOrder As System.Nullable(Of Single)
        Dim SortOrderChunk As CompositeDrawableSortOrderChunk = CompositeDrawablePropChunk.GetChildOfType(Of CompositeDrawableSortOrderChunk)(Pure3D.Chunk.Types.CompositeDrawableSortOrder, False)
        If SortOrderChunk IsNot Nothing Then
            SortOrder = SortOrderChunk.SortOrder
        Else
            SortOrder = New System.Nullable(Of Single)
        End If

        Dim JointChunk As Pure3D.Chunk = GetSkeletonJoint(SkeletonChunk, CompositeDrawablePropChunk.SkeletonJointID)
        If JointChunk IsNot Nothing Then
            Dim JointInterface As Pure3D.ISkeletonJointChunk = JointChunk
            ' The joint's absolute rest pose comes first, then the drawable's matrix. The prop is
            ' thus set in joint space and then moved with the drawable as a whole.
            Dim PropMatrix As Matrix = GetSkeletonJointAbsoluteMatrix(SkeletonChunk, JointChunk, CompositeDrawablePropChunk.SkeletonJointID) * Matrix
            ' The prop's own name picks the Mesh or OldBillboardQuadGroup chunk it draws.
            Dim PropChunk As Pure3D.NamedChunk = References.GetReferencedChunk(Of Pure3D.NamedChunk)(CompositeDrawablePropChunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Mesh, Pure3D.Chunk.Types.OldBillboardQuadGroup}, CompositeDrawablePropChunk.Name)
            If PropChunk IsNot Nothing Then
                If PropChunk.Type = Pure3D.Chunk.Types.Mesh Then
                    ' The joint's name is classified by Util.IdentifyWheel, and the result is
                    ' handed on with the prop.
                    Return CreatePrimitiveGroups(SortOrder, CompositeDrawablePropChunk.IsTranslucent, PropChunk, PropMatrix, Util.IdentifyWheel(JointInterface.Name))
                ElseIf PropChunk.IsType(Pure3D.Chunk.Types.OldBillboardQuadGroup, GetType(OldBillboardQuadGroupChunk)) Then
                    Dim OldBillboardQuadGroupChunk As OldBillboardQuadGroupChunk = PropChunk
                    Return CreateBillboardQuadGroup(OldBillboardQuadGroupChunk, PropMatrix, Util.IdentifyWheel(JointInterface.Name))
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Entries are visible by default: with no state data, or no StatePropVisibilitiesData child of
    ''' that name, they are shown. Only a matching entry with Visible False hides one.
    ''' </summary>
    Public Function GetStatePropVisibility(ByVal StatePropStateDataV1Chunk As Pure3D.Chunk, ByVal Name As String) As Boolean
        If StatePropStateDataV1Chunk Is Nothing Then Return True

        Dim StatePropVisibilitiesDataChunk As StatePropVisibilitiesDataChunk = StatePropStateDataV1Chunk.GetChildOfType(Of StatePropVisibilitiesDataChunk)(Pure3D.Chunk.Types.StatePropVisibilitiesData, Name, False)
        If StatePropVisibilitiesDataChunk Is Nothing Then Return True

        Return StatePropVisibilitiesDataChunk.Visible
    End Function

    ''' <summary>
    ''' Skins are not tied to a joint, so the matrix passed in is used unchanged and the wheel stays
    ''' Unknown.
    ''' </summary>
    Public Function CreateCompositeDrawableSkin(ByVal CompositeDrawableSkinChunk As CompositeDrawableSkinChunk, ByVal Matrix As Matrix) As ModelChunkViewer.PrimitiveGroupsProp
        Dim SortOrder As System.Nullable(Of Single)
        Dim SortOrderChunk As CompositeDrawableSortOrderChunk = CompositeDrawableSkinChunk.GetChildOfType(Of CompositeDrawableSortOrderChunk)(Pure3D.Chunk.Types.CompositeDrawableSortOrder, False)
        If SortOrderChunk IsNot Nothing Then
            SortOrder = SortOrderChunk.SortOrder
        Else
            SortOrder = New System.Nullable(Of Single)
        End If

        Dim DrawableChunk As Pure3D.NamedChunk = References.GetReferencedChunk(Of Pure3D.NamedChunk)(CompositeDrawableSkinChunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Skin}, CompositeDrawableSkinChunk.Name)
        If DrawableChunk IsNot Nothing Then
            Return CreatePrimitiveGroups(SortOrder, CompositeDrawableSkinChunk.IsTranslucent, DrawableChunk, Matrix, Util.Wheels.Unknown)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Anything implementing ISkinChunk is placed by the matrix alone. Meshes and shadow meshes
    ''' need both the skeleton and the joint named by SkeletonJointID; without either, Nothing is
    ''' returned.
    ''' </summary>
    Public Function CreateCompositeDrawablePrimitive(ByVal CompositeDrawablePrimitiveChunk As CompositeDrawablePrimitiveChunk, ByVal SkeletonChunk As SkeletonChunk, ByVal Matrix As Matrix) As ModelChunkViewer.PrimitiveGroupsProp
        Dim DrawableChunk As NamedChunk = References.GetReferencedChunk(Of NamedChunk)(CompositeDrawablePrimitiveChunk, New Chunk.Types() {Chunk.Types.Skin, Chunk.Types.Mesh, Chunk.Types.ShadowSkin, Chunk.Types.ShadowMesh}, CompositeDrawablePrimitiveChunk.Name)
        If DrawableChunk IsNot Nothing Then
            Dim DrawableIsSkinChunk As Boolean = GetType(ISkinChunk).IsAssignableFrom(DrawableChunk.GetType())
            If Not DrawableIsSkinChunk AndAlso SkeletonChunk Is Nothing Then Return Nothing

            ' VB's If operator evaluates only the chosen branch. GetSkeletonJoint and
            ' JointInterface.Name are therefore never reached for skins, where JointChunk and
            ' JointInterface stay Nothing.
            Dim JointChunk As Chunk = If(DrawableIsSkinChunk, Nothing, GetSkeletonJoint(SkeletonChunk, CompositeDrawablePrimitiveChunk.SkeletonJointID))
            If DrawableIsSkinChunk OrElse JointChunk IsNot Nothing Then
                Dim JointInterface As ISkeletonJointChunk = JointChunk
                Dim PrimitiveMatrix As Matrix = If(DrawableIsSkinChunk, Matrix, GetSkeletonJointAbsoluteMatrix(SkeletonChunk, JointChunk, CompositeDrawablePrimitiveChunk.SkeletonJointID) * Matrix)
                Dim SortOrder As System.Nullable(Of Single)
                ' Unlike props and skins, the sort order comes from a SortOrder child of the
                ' referenced drawable, not from the composite entry. Translucency is always passed
                ' as False on this path.
                Dim SortOrderChunk As SortOrderChunk = DrawableChunk.GetChildOfType(Of SortOrderChunk)(Pure3D.Chunk.Types.SortOrder, False)
                If SortOrderChunk IsNot Nothing Then
                    SortOrder = SortOrderChunk.SortOrder
                Else
                    SortOrder = New System.Nullable(Of Single)
                End If
                Return CreatePrimitiveGroups(SortOrder, False, DrawableChunk, PrimitiveMatrix, If(DrawableIsSkinChunk, Util.Wheels.Unknown, Util.IdentifyWheel(JointInterface.Name)))
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The parameter Chunk is reused as the loop variable. Children is read once when the loop
    ''' starts, so the reassignment does not change what is walked. Other child types are skipped,
    ''' hidden entries are left out, and props that cannot be built add nothing.
    ''' </summary>
    Public Sub AddCompositeDrawablePropList(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal Chunk As Pure3D.Chunk, ByVal SkeletonChunk As SkeletonChunk, ByVal Matrix As Matrix, ByVal StatePropStateDataV1Chunk As Pure3D.Chunk)
        For Each Chunk In Chunk.Children
            If Chunk.IsType(Pure3D.Chunk.Types.CompositeDrawableProp, GetType(Pure3D.CompositeDrawablePropChunk)) Then
                Dim CompositeDrawablePropChunk As Pure3D.CompositeDrawablePropChunk = Chunk
                If GetStatePropVisibility(StatePropStateDataV1Chunk, CompositeDrawablePropChunk.Name) Then
                    Dim Prop As ModelChunkViewer.Prop = CreateCompositeDrawableProp(CompositeDrawablePropChunk, SkeletonChunk, Matrix)
                    If Prop IsNot Nothing Then RenderableList.Renderables.Add(Prop)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as the prop list, over skin entries, with no skeleton involved.
    ''' </summary>
    Public Sub AddCompositeDrawableSkinList(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal Chunk As Pure3D.Chunk, ByVal Matrix As Matrix, ByVal StatePropStateDataV1Chunk As Pure3D.Chunk)
        For Each Chunk In Chunk.Children
            If Chunk.IsType(Pure3D.Chunk.Types.CompositeDrawableSkin, GetType(Pure3D.CompositeDrawableSkinChunk)) Then
                Dim CompositeDrawableSkinChunk As Pure3D.CompositeDrawableSkinChunk = Chunk
                If GetStatePropVisibility(StatePropStateDataV1Chunk, CompositeDrawableSkinChunk.Name) Then
                    Dim PrimitiveGroupsProp As ModelChunkViewer.PrimitiveGroupsProp = CreateCompositeDrawableSkin(CompositeDrawableSkinChunk, Matrix)
                    If PrimitiveGroupsProp IsNot Nothing Then RenderableList.Renderables.Add(PrimitiveGroupsProp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk over primitive entries. SkeletonChunk may be Nothing here, which
    ''' CreateCompositeDrawablePrimitive accepts for skins only.
    ''' </summary>
    Public Sub AddCompositeDrawablePrimitiveList(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal Chunk As Pure3D.Chunk, ByVal SkeletonChunk As SkeletonChunk, ByVal Matrix As Matrix, ByVal StatePropStateDataV1Chunk As Pure3D.Chunk)
        For Each Chunk In Chunk.Children
            If Chunk.IsType(Pure3D.Chunk.Types.CompositeDrawablePrimitive, GetType(Pure3D.CompositeDrawablePrimitiveChunk)) Then
                Dim CompositeDrawablePrimitiveChunk As Pure3D.CompositeDrawablePrimitiveChunk = Chunk
                If GetStatePropVisibility(StatePropStateDataV1Chunk, CompositeDrawablePrimitiveChunk.Name) Then
                    Dim PrimitiveGroupsProp As ModelChunkViewer.PrimitiveGroupsProp = CreateCompositeDrawablePrimitive(CompositeDrawablePrimitiveChunk, SkeletonChunk, Matrix)
                    If PrimitiveGroupsProp IsNot Nothing Then RenderableList.Renderables.Add(PrimitiveGroupsProp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds three axis arrows per joint, built from the file's "Arrow" composite drawable, each
    ''' with the JointX, JointY or JointZ shader set on it. It also records each joint's name and
    ''' position in JointNames.
    ''' </summary>
    Public Sub CreateSkeleton(ByVal SkeletonChunk As Pure3D.SkeletonChunk, ByVal RenderableList As RenderableList, ByVal Matrix As Matrix)
        ' All four chunks are looked up by name anywhere under the editor file's root, so they
        ' come from the loaded file itself.
        Dim ArrowDrawableChunk As CompositeDrawableChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.CompositeDrawableChunk)(Pure3D.Chunk.Types.CompositeDrawable, "Arrow", True)
        Dim XArrowShaderChunk As ShaderChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.ShaderChunk)(Pure3D.Chunk.Types.Shader, "JointX", True)
        Dim YArrowShaderChunk As ShaderChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.ShaderChunk)(Pure3D.Chunk.Types.Shader, "JointY", True)
        Dim ZArrowShaderChunk As ShaderChunk = MainWindow.EditorFile.RootChunk.GetChildOfType(Of Pure3D.ShaderChunk)(Pure3D.Chunk.Types.Shader, "JointZ", True)

        ' The arrow model is scaled to 2.5 percent of its size before it is rotated and placed at
        ' the joint.
        Dim ArrowScalingMatrix As Matrix = Matrix.Scaling(0.025F, 0.025F, 0.025F)
        Dim JointChunks As Pure3D.Chunk() = SkeletonChunk.GetJoints()

        For Each JointChunk As Pure3D.Chunk In JointChunks
            Dim JointInterface As Pure3D.ISkeletonJointChunk = JointChunk
            Dim JointAbsoluteMatrix As Matrix
            Try
                ' The joint's position in the GetJoints array is used as its ID, so GetJoints must
                ' list joints in the same order that GetSkeletonJoint counts them.
                JointAbsoluteMatrix = GetSkeletonJointAbsoluteMatrix(SkeletonChunk, JointChunk, CUInt(Array.IndexOf(JointChunks, JointChunk)))
            Catch e As NullReferenceException
                Continue For
            Catch e As StackOverflowException
                Continue For
            End Try

            ' The factors apply left to right: scale, then turn, then joint pose, then the
            ' caller's matrix. The Y arrow is left unrotated. A turn of -π/2 about Z maps +Y to
            ' +X, and π/2 about X maps +Y to +Z, so an arrow model pointing along +Y ends up on
            ' each joint axis.
            Dim XArrowMatrix As Matrix = ArrowScalingMatrix * Matrix.RotationZ(-Math.PI / 2) * JointAbsoluteMatrix * Matrix
            ' OmitSkeleton keeps the arrow drawable from building arrows for its own skeleton. It
            ' also leaves JointNames untouched.
            Dim XArrowPropList As RenderableList = CreateCompositeDrawable(Nothing, False, ArrowDrawableChunk, XArrowMatrix, Nothing, True)
            Dim XArrowRenderableProp As New RenderableProp(Me, XArrowPropList)
            ' JointPosition and Shader are set on the wrapping RenderableProp, not on the arrow
            ' list, so one arrow drawable serves all three axes with different shaders.
            XArrowRenderableProp.JointPosition = True
            XArrowRenderableProp.Shader = XArrowShaderChunk
            RenderableList.Renderables.Add(XArrowRenderableProp)

            Dim YArrowMatrix As Matrix = ArrowScalingMatrix * JointAbsoluteMatrix * Matrix
            Dim YArrowPropList As RenderableList = CreateCompositeDrawable(Nothing, False, ArrowDrawableChunk, YArrowMatrix, Nothing, True)
            Dim YArrowRenderableProp As New RenderableProp(Me, YArrowPropList)
            YArrowRenderableProp.JointPosition = True
            YArrowRenderableProp.Shader = YArrowShaderChunk
            RenderableList.Renderables.Add(YArrowRenderableProp)

            Dim ZArrowMatrix As Matrix = ArrowScalingMatrix * Matrix.RotationX(Math.PI / 2) * JointAbsoluteMatrix * Matrix
            Dim ZArrowPropList As RenderableList = CreateCompositeDrawable(Nothing, False, ArrowDrawableChunk, ZArrowMatrix, Nothing, True)
            Dim ZArrowRenderableProp As New RenderableProp(Me, ZArrowPropList)
            ZArrowRenderableProp.JointPosition = True
            ZArrowRenderableProp.Shader = ZArrowShaderChunk
            RenderableList.Renderables.Add(ZArrowRenderableProp)

            ' The label position comes from the joint's absolute matrix alone, without the Matrix
            ' passed in.
            JointNames.Add(New JointName(JointInterface.Name, JointAbsoluteMatrix.GetPosition()))
        Next
    End Sub

    ''' <summary>
    ''' Entries are added in a fixed order: props, skeleton arrows, skins, then primitives. Props
    ''' and arrows need the Skeleton or Skeleton2 chunk named by SkeletonName, while skins never do.
    ''' Primitives receive the skeleton even when it is Nothing. When StatePropStateDataV1Chunk is
    ''' given, it hides the entries its visibility records switch off.
    ''' </summary>
    Public Function CreateCompositeDrawable(ByVal SortOrder As System.Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal CompositeDrawableChunk As CompositeDrawableChunk, ByVal Matrix As Matrix, ByVal StatePropStateDataV1Chunk As Pure3D.Chunk, Optional ByVal OmitSkeleton As Boolean = False) As ModelChunkViewer.RenderableList
        Dim RenderableList As New ModelChunkViewer.RenderableList(Me, SortOrder, IsTranslucent, Nothing)
        Dim SkeletonChunk As SkeletonChunk = References.GetReferencedChunk(Of SkeletonChunk)(CompositeDrawableChunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2}, CompositeDrawableChunk.SkeletonName)

        If SkeletonChunk IsNot Nothing Then
            Dim PropListChunk As Pure3D.Chunk = CompositeDrawableChunk.GetPropList()
            If PropListChunk IsNot Nothing Then AddCompositeDrawablePropList(RenderableList, PropListChunk, SkeletonChunk, Matrix, StatePropStateDataV1Chunk)
            If Not OmitSkeleton Then CreateSkeleton(SkeletonChunk, RenderableList, Matrix)
        End If

        Dim SkinListChunk As Pure3D.Chunk = CompositeDrawableChunk.GetSkinList()
        If SkinListChunk IsNot Nothing Then AddCompositeDrawableSkinList(RenderableList, SkinListChunk, Matrix, StatePropStateDataV1Chunk)

        Dim PrimitiveListChunk As Pure3D.Chunk = CompositeDrawableChunk.GetPrimitiveList()
        If PrimitiveListChunk IsNot Nothing Then AddCompositeDrawablePrimitiveList(RenderableList, PrimitiveListChunk, SkeletonChunk, Matrix, StatePropStateDataV1Chunk)

        ' An empty list becomes Nothing, so callers test for Nothing, as CreateWorldSkyEntity
        ' does, rather than for an empty list.
        Return If(RenderableList.Renderables.Count < 1, Nothing, RenderableList)
    End Function

    ''' <summary>
    ''' Draws the Mesh child at the identity matrix with no sort order, and the entity takes the
    ''' chunk's RenderOrder. With no Mesh child, or nothing drawable in it, Nothing is returned.
    ''' </summary>
    Public Function CreateStaticWorldMeshEntity(ByVal StaticWorldMeshChunk As StaticWorldMeshChunk) As ModelChunkViewer.Entity
        Dim MeshChunk As MeshChunk = StaticWorldMeshChunk.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh, False)
        If MeshChunk IsNot Nothing Then
            Dim PrimitiveGroupsProp As PrimitiveGroupsProp = CreatePrimitiveGroups(Nothing, False, MeshChunk, Matrix.Identity, Util.Wheels.Unknown)
            If PrimitiveGroupsProp IsNot Nothing Then Return New ModelChunkViewer.Entity(Me, StaticWorldMeshChunk.RenderOrder) With {.Renderable = PrimitiveGroupsProp}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first CompositeDrawable child is used, placed at the identity matrix with no state
    ''' data. The entity gets Nothing where a static world mesh passes its render order.
    ''' </summary>
    Public Function CreateWorldSkyEntity(ByVal Chunk As Pure3D.Chunk) As ModelChunkViewer.Entity
        Dim CompositeDrawableChunk As Pure3D.CompositeDrawableChunk = Chunk.GetChildOfType(Of Pure3D.CompositeDrawableChunk)(Pure3D.Chunk.Types.CompositeDrawable, False)
        If CompositeDrawableChunk IsNot Nothing Then
            Dim Renderable As ModelChunkViewer.Renderable = CreateCompositeDrawable(Nothing, False, CompositeDrawableChunk, Matrix.Identity, Nothing)
            If Renderable Is Nothing Then Return Nothing
            Return New ModelChunkViewer.Entity(Me, Nothing) With {.Renderable = Renderable}
        End If

        Return Nothing
    End Function

End Class
