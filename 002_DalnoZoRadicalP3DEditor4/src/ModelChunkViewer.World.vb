' Turns Pure3D world and scenegraph chunks into viewer entities and renderable lists. AddWorld
' walks the children of a chunk and sorts the results into sky, world and collision entity lists
' that the caller supplies, and AddSharedWorld runs it over the root chunk of each shared file.
' Scenegraph data is entered through the branch named "root". It is then flattened into a single
' RenderableList by descending through transform and visibility nodes, multiplying matrices as it
' goes. Each drawable node is resolved by name through References and handed to the composite,
' animated-object, mesh or breakable builder that matches its chunk.
Imports SlimDX
Imports SlimDX.Direct3D9
Imports DalnoZo.Radical.Simpsons.HitAndRun

Partial Friend Class ModelChunkViewer
    Inherits DalnoZo.Radical.P3DEditor4.Direct3DControl
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IChunkEditor
    Implements Pure3D.IChunkListener
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IFileListener
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IImageListener
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IUpdateListener
    Implements DalnoZo.Radical.P3DEditor4.MainWindow.IRefreshListener

#Region "Class Variables"
#End Region

#Region "Shared Worlds"
    ''' <summary>
    ''' The lists are only appended to, never cleared, and they receive only non-Nothing entities.
    ''' At most one sky entity is added per call, from the WorldSky child that GetChildOfType
    ''' returns.
    ''' </summary>
    Public Sub AddWorld(ByVal SkyEntities As List(Of ModelChunkViewer.Entity), ByVal WorldEntities As List(Of ModelChunkViewer.Entity), ByVal CollisionEntities As List(Of ModelChunkViewer.Entity), ByVal Chunk As Pure3D.Chunk)
        Dim WorldSky As Pure3D.Chunk = Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.WorldSky, False)

        If WorldSky IsNot Nothing Then
            Dim SkyEntity As Entity = Me.CreateWorldSkyEntity(WorldSky)

            If SkyEntity IsNot Nothing Then
                SkyEntities.Add(SkyEntity)
            End If
        End If

        ' The branches are tested in order and the first match wins, so a child that matches none
        ' of them adds nothing. IsType checks both the type code and the .NET class. The
        ' StaticMeshCollision branch is the only one that checks the type code alone.
        For Each WorldChunk As Pure3D.Chunk In Chunk.Children
            If WorldChunk.IsType(Pure3D.Chunk.Types.StaticWorldMesh, GetType(Pure3D.StaticWorldMeshChunk)) Then
                ' Static World Mesh

                Dim StaticWorldMeshChunk As Pure3D.StaticWorldMeshChunk = CType(WorldChunk, Pure3D.StaticWorldMeshChunk)
                Dim WorldEntity As Entity = Me.CreateStaticWorldMeshEntity(StaticWorldMeshChunk)

                If WorldEntity IsNot Nothing Then
                    WorldEntities.Add(WorldEntity)
                End If

            ElseIf WorldChunk.IsType(Pure3D.Chunk.Types.BreakableWorldProp, GetType(Pure3D.StaticWorldMeshChunk)) OrElse _
                   WorldChunk.IsType(Pure3D.Chunk.Types.StaticWorldProp, GetType(Pure3D.StaticWorldMeshChunk)) OrElse _
                   WorldChunk.IsType(Pure3D.Chunk.Types.BreakableWorldProp2, GetType(Pure3D.StaticWorldMeshChunk)) OrElse _
                   WorldChunk.IsType(Pure3D.Chunk.Types.StaticCollisionlessWorldProp, GetType(Pure3D.StaticWorldMeshChunk)) Then
                ' Breakable World Prop

                Dim StaticWorldMeshChunk As Pure3D.StaticWorldMeshChunk = CType(WorldChunk, Pure3D.StaticWorldMeshChunk)
                Dim WorldEntity As Entity = Me.CreateBreakableWorldPropEntity(StaticWorldMeshChunk)

                If WorldEntity IsNot Nothing Then
                    WorldEntities.Add(WorldEntity)
                End If

            ElseIf WorldChunk.IsType(Pure3D.Chunk.Types.DynamicWorldMesh, GetType(Pure3D.StaticWorldMeshChunk)) OrElse _
                   WorldChunk.IsType(Pure3D.Chunk.Types.WorldMesh, GetType(Pure3D.StaticWorldMeshChunk)) Then
                ' Dynamic World Prop

                Dim StaticWorldMeshChunk As Pure3D.StaticWorldMeshChunk = CType(WorldChunk, Pure3D.StaticWorldMeshChunk)
                ' Passed ByRef and overwritten by CreateDynamicWorldMeshEntity, which resets it to
                ' Nothing first.
                Dim CollisionEntity As Entity = Nothing
                Dim WorldEntity As Entity = Me.CreateDynamicWorldMeshEntity(StaticWorldMeshChunk, CollisionEntity)

                If WorldEntity IsNot Nothing Then
                    WorldEntities.Add(WorldEntity)
                End If

                If CollisionEntity IsNot Nothing Then
                    CollisionEntities.Add(CollisionEntity)
                End If

            ElseIf WorldChunk.IsType(Pure3D.Chunk.Types.GroundCollision, GetType(Pure3D.GroundCollisionChunk)) Then
                Dim GroundCollisionChunk As Pure3D.GroundCollisionChunk = CType(WorldChunk, Pure3D.GroundCollisionChunk)
                Dim Entity As Entity = Me.CreateGroundCollisionEntity(GroundCollisionChunk)

                If Entity IsNot Nothing Then
                    CollisionEntities.Add(Entity)
                End If

            ElseIf WorldChunk.IsType(Pure3D.Chunk.Types.GroundCollision2, GetType(Pure3D.GroundCollision2Chunk)) Then
                ' GroundCollision2 only acts as a container. Each GroundCollision3 child produces
                ' one collision entity, and any other children are ignored.
                Dim GroundCollision2Chunk As Pure3D.GroundCollision2Chunk = CType(WorldChunk, Pure3D.GroundCollision2Chunk)

                For Each Child As Pure3D.Chunk In GroundCollision2Chunk.Children
                    If Child.IsType(Pure3D.Chunk.Types.GroundCollision3, GetType(Pure3D.GroundCollision3Chunk)) Then
                        Dim Entity As Entity = Me.CreateGroundCollisionEntity(CType(Child, Pure3D.GroundCollision3Chunk))

                        If Entity IsNot Nothing Then
                            CollisionEntities.Add(Entity)
                        End If
                    End If
                Next

            ElseIf WorldChunk.Type = Pure3D.Chunk.Types.StaticMeshCollision Then
                Dim Entity As Entity = Me.CreateStaticMeshCollisionEntity(WorldChunk)

                If Entity IsNot Nothing Then
                    CollisionEntities.Add(Entity)
                End If

            ElseIf WorldChunk.IsType(Pure3D.Chunk.Types.Mesh, GetType(Pure3D.MeshChunk)) Then
                Dim MeshChunk As Pure3D.MeshChunk = CType(WorldChunk, Pure3D.MeshChunk)

                ' A plain mesh becomes a world entity only when Util.IsRoadRageWorldMesh accepts
                ' its name. It is built at identity, with no sort order, not translucent, and with
                ' the Unknown wheel, and its entity has no render order.
                If Util.IsRoadRageWorldMesh(MeshChunk.Name) Then
                    Dim PrimitiveGroups As ModelChunkViewer.PrimitiveGroupsProp = Me.CreatePrimitiveGroups(Nothing, False, MeshChunk, Matrix.Identity, Util.Wheels.Unknown)

                    If PrimitiveGroups IsNot Nothing Then
                        Dim WorldEntity As New ModelChunkViewer.Entity(Me, Nothing)

                        WorldEntity.Renderable = PrimitiveGroups
                        WorldEntities.Add(WorldEntity)
                    End If
                End If
            End If
        Next
    End Sub
#End Region

#Region "Scenegraph"
    ''' <summary>
    ''' Multiplies the node's own transform by the incoming matrix, then walks the transform's
    ''' children with that result. For example, a transform T1 under the root walks its children
    ''' with T1 * Identity = T1, and a transform T2 nested inside it walks with T2 * T1.
    ''' </summary>
    Public Sub AddScenegraphTransform(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal OldScenegraphTransformChunk As Pure3D.OldScenegraphTransformChunk, ByVal Matrix As Matrix)
        ' ### DEPRECIATED ###

        Me.AddScenegraphNode(RenderableList, OldScenegraphTransformChunk, OldScenegraphTransformChunk.Transform * Matrix)
    End Sub

    Public Function CreateBillboardQuadGroup(ByVal OldBillboardQuadGroupChunk As Pure3D.OldBillboardQuadGroupChunk, ByVal Matrix As Matrix, ByVal Wheel As Util.Wheels) As ModelChunkViewer.Prop
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the drawable named by the animated object's FactoryName, accepting either
    ''' CompositeDrawable type code. It returns Nothing when that name does not resolve.
    ''' </summary>
    Public Function CreateAnimatedObjectDrawable(ByVal SortOrder As Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal AnimatedObjectChunk As Pure3D.AnimatedObjectChunk, ByVal Matrix As Matrix) As ModelChunkViewer.RenderableList
        Dim CompositeDrawableChunk As Pure3D.CompositeDrawableChunk = References.GetReferencedChunk(Of Pure3D.CompositeDrawableChunk)(AnimatedObjectChunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.CompositeDrawable, Pure3D.Chunk.Types.CompositeDrawable2}, AnimatedObjectChunk.FactoryName)

        If CompositeDrawableChunk IsNot Nothing Then
            Return Me.CreateCompositeDrawable(SortOrder, IsTranslucent, CompositeDrawableChunk, Matrix, Nothing, False)
        End If

        Return Nothing
    End Function

    Public Function CreateScenegraphDrawable(ByVal OldScenegraphDrawableChunk As Pure3D.OldScenegraphDrawableChunk, ByVal Matrix As Matrix) As ModelChunkViewer.Renderable
        Dim OldScenegraphSortOrderChunk As Pure3D.OldScenegraphSortOrderChunk = OldScenegraphDrawableChunk.GetChildOfType(Of Pure3D.OldScenegraphSortOrderChunk)(Pure3D.Chunk.Types.OldScenegraphSortOrder, False)
        ' SortOrder stays Nothing unless an OldScenegraphSortOrder child exists, and the value is
        ' handed unchanged to whichever builder is chosen below.
        Dim SortOrder As Nullable(Of Single)

        If OldScenegraphSortOrderChunk IsNot Nothing Then
            SortOrder = OldScenegraphSortOrderChunk.SortOrder
        End If

        ' The drawable is found by DrawableName among these seven type codes. A missing name, or a
        ' type that no branch below handles, makes the function return Nothing, so
        ' AddScenegraphNode adds nothing for that node.
        Dim Chunk As Pure3D.Chunk = References.GetReferencedChunk(Of Pure3D.NamedChunk)(OldScenegraphDrawableChunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.BreakableDrawable, _
                                                                                  Pure3D.Chunk.Types.BreakableDrawable2, _
                                                                                  Pure3D.Chunk.Types.AnimatedObject, _
                                                                                  Pure3D.Chunk.Types.CompositeDrawable, _
                                                                                  Pure3D.Chunk.Types.CompositeDrawable2, _
                                                                                  Pure3D.Chunk.Types.Mesh, _
                                                                                  Pure3D.Chunk.Types.OldBillboardQuadGroup}, OldScenegraphDrawableChunk.DrawableName)

        If Chunk IsNot Nothing Then
            ' The two breakable drawables are matched by type code alone, and their chunks are
            ' passed uncast.
            If Chunk.Type = Pure3D.Chunk.Types.BreakableDrawable Then
                Return Me.CreateBreakableDrawable(SortOrder, OldScenegraphDrawableChunk.IsTranslucent, Chunk, Matrix)

            ElseIf Chunk.Type = Pure3D.Chunk.Types.BreakableDrawable2 Then
                Return Me.CreateBreakableDrawable2(SortOrder, OldScenegraphDrawableChunk.IsTranslucent, Chunk, Matrix)

            ElseIf Chunk.IsType(Pure3D.Chunk.Types.AnimatedObject, GetType(Pure3D.AnimatedObjectChunk)) Then
                Return Me.CreateAnimatedObjectDrawable(SortOrder, OldScenegraphDrawableChunk.IsTranslucent, CType(Chunk, Pure3D.AnimatedObjectChunk), Matrix)

            ElseIf GetType(Pure3D.CompositeDrawableChunk).IsAssignableFrom(Chunk.GetType) Then
                Return Me.CreateCompositeDrawable(SortOrder, OldScenegraphDrawableChunk.IsTranslucent, CType(Chunk, Pure3D.CompositeDrawableChunk), Matrix, Nothing, False)

            ElseIf Chunk.IsType(Pure3D.Chunk.Types.Mesh, GetType(Pure3D.MeshChunk)) Then
                Return Me.CreatePrimitiveGroups(SortOrder, OldScenegraphDrawableChunk.IsTranslucent, CType(Chunk, Pure3D.MeshChunk), Matrix, Util.Wheels.Unknown)

            ElseIf Chunk.IsType(Pure3D.Chunk.Types.OldBillboardQuadGroup, GetType(Pure3D.OldBillboardQuadGroupChunk)) Then
                Return Me.CreateBillboardQuadGroup(CType(Chunk, Pure3D.OldBillboardQuadGroupChunk), Matrix, Util.Wheels.Unknown)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only three kinds of child are acted on. Transforms recurse with a combined matrix, drawables
    ''' are appended to the one flat RenderableList with their matrix already applied, and
    ''' visibility nodes recurse unchanged. Any other child type is skipped, so the hierarchy does
    ''' not survive into the output.
    ''' </summary>
    Public Sub AddScenegraphNode(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal Chunk As Pure3D.Chunk, ByVal Matrix As Matrix)
        ' OldScenegraphChunk
        ' OldScenegraphBranch
        ' OldScenegraphVisibility

        For Each SubChunk As Pure3D.Chunk In Chunk.Children
            If SubChunk.IsType(Pure3D.Chunk.Types.OldScenegraphTransform, GetType(Pure3D.OldScenegraphTransformChunk)) Then
                Dim OldScenegraphTransformChunk As Pure3D.OldScenegraphTransformChunk = CType(SubChunk, Pure3D.OldScenegraphTransformChunk)

                Me.AddScenegraphTransform(RenderableList, OldScenegraphTransformChunk, Matrix)

            ElseIf SubChunk.IsType(Pure3D.Chunk.Types.OldScenegraphDrawable, GetType(Pure3D.OldScenegraphDrawableChunk)) Then
                Dim OldScenegraphDrawableChunk As Pure3D.OldScenegraphDrawableChunk = CType(SubChunk, Pure3D.OldScenegraphDrawableChunk)
                Dim Renderable As Renderable = Me.CreateScenegraphDrawable(OldScenegraphDrawableChunk, Matrix)

                If Renderable IsNot Nothing Then
                    RenderableList.Renderables.Add(Renderable)
                End If

            ElseIf SubChunk.Type = Pure3D.Chunk.Types.OldScenegraphVisibility Then
                ' The children of a visibility node inherit the current matrix, because no
                ' transform is applied at this level.
                Me.AddScenegraphNode(RenderableList, SubChunk, Matrix)
            End If
        Next
    End Sub

    Public Sub AddScenegraphRoot(ByVal RenderableList As ModelChunkViewer.RenderableList, ByVal Chunk As Pure3D.Chunk)
        ' Only the branch named "root" is entered, and it starts from the identity matrix. If
        ' there is no branch with that name, the list stays empty.
        Dim SubChunk As Pure3D.Chunk = Chunk.GetChildOfType(Of Pure3D.NamedChunk)(Pure3D.Chunk.Types.OldScenegraphBranch, "root", False)

        If SubChunk IsNot Nothing Then
            Me.AddScenegraphNode(RenderableList, SubChunk, Matrix.Identity)
        End If
    End Sub

    Public Function CreateScenegraph(ByVal SortOrder As Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal Chunk As Pure3D.Chunk) As ModelChunkViewer.RenderableList
        ' The list is created before any lookup, so CreateScenegraph always returns a list, and an
        ' empty one when no OldScenegraphRoot child exists.
        Dim RenderableList As New ModelChunkViewer.RenderableList(Me, SortOrder, IsTranslucent, Nothing)
        Dim SubChunk As Pure3D.Chunk = Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.OldScenegraphRoot, False)

        If SubChunk IsNot Nothing Then
            Me.AddScenegraphRoot(RenderableList, SubChunk)
        End If

        Return RenderableList
    End Function

    Public Function CreatePropInstanceList(ByVal SortOrder As Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal Chunk As Pure3D.Chunk) As ModelChunkViewer.RenderableList
        ' PropInstanceListChunk
        ' OldScenegraphChunk

        Dim ScenegraphChunk As Pure3D.Chunk = Chunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.Scenegraph, False)

        ' Returns Nothing only when there is no Scenegraph child. An empty scenegraph still
        ' produces a list, so CreateBreakableWorldPropEntity then makes an entity with nothing to
        ' draw.
        If ScenegraphChunk IsNot Nothing Then
            Return Me.CreateScenegraph(SortOrder, IsTranslucent, ScenegraphChunk)
        End If

        Return Nothing
    End Function

    Public Function CreateBreakableWorldPropEntity(ByVal StaticWorldMeshChunk As Pure3D.StaticWorldMeshChunk) As ModelChunkViewer.Entity
        Dim ChildChunk As Pure3D.Chunk = StaticWorldMeshChunk.GetChildOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.PropInstanceList, False)

        If ChildChunk IsNot Nothing Then
            Dim RenderableList As ModelChunkViewer.RenderableList = Me.CreatePropInstanceList(Nothing, False, ChildChunk)

            If RenderableList IsNot Nothing Then
                ' The entity takes its render order from the world mesh chunk. This differs from
                ' ground collision and plain mesh entities, which are created with Nothing.
                Dim WorldEntity As New ModelChunkViewer.Entity(Me, StaticWorldMeshChunk.RenderOrder)

                WorldEntity.Renderable = RenderableList
                Return WorldEntity
            End If
        End If

        Return Nothing
    End Function
#End Region

#Region "World Prop"
    ''' <summary>
    ''' The drawable and the collision object are built independently of each other, and the
    ''' collision result goes back only through the ByRef argument. Only a child with the
    ''' CompositeDrawable type code is looked for here, not CompositeDrawable2.
    ''' </summary>
    Public Function CreateDynamicWorldMeshEntity(ByVal StaticWorldMeshChunk As Pure3D.StaticWorldMeshChunk, ByRef CollisionEntity As ModelChunkViewer.Entity) As ModelChunkViewer.Entity
        Dim WorldEntity As ModelChunkViewer.Entity = Nothing

        ' Cleared up front so that the caller sees Nothing whenever there is no CollisionObject
        ' child, or when building one fails.
        CollisionEntity = Nothing

        ' The composite is built at identity with no sort order and is not translucent, so any
        ' placement has to come from the composite itself.
        Dim CompositeDrawableChunk As Pure3D.CompositeDrawableChunk = StaticWorldMeshChunk.GetChildOfType(Of Pure3D.CompositeDrawableChunk)(Pure3D.Chunk.Types.CompositeDrawable, False)

        If CompositeDrawableChunk IsNot Nothing Then
            Dim RenderableList As ModelChunkViewer.RenderableList = Me.CreateCompositeDrawable(Nothing, False, CompositeDrawableChunk, Matrix.Identity, Nothing, False)

            If RenderableList IsNot Nothing Then
                WorldEntity = New ModelChunkViewer.Entity(Me, StaticWorldMeshChunk.RenderOrder)
                WorldEntity.Renderable = RenderableList
            End If
        End If

        Dim CollisionObjectChunk As Pure3D.CollisionObjectChunk = StaticWorldMeshChunk.GetChildOfType(Of Pure3D.CollisionObjectChunk)(Pure3D.Chunk.Types.CollisionObject, False)

        If CollisionObjectChunk IsNot Nothing Then
            Dim CollisionEntityBuffer As ModelChunkViewer.Entity = Me.CreateCollisionObjectEntity(CollisionObjectChunk)

            ' The caller adds it to the list it fills.
            If CollisionEntityBuffer IsNot Nothing Then
                CollisionEntity = CollisionEntityBuffer
            End If
        End If

        Return WorldEntity
    End Function

    ''' <summary>
    ''' Finds the AnimatedObject child of the breakable chunk and delegates to
    ''' CreateAnimatedObjectDrawable. It returns Nothing when there is no such child.
    ''' </summary>
    Public Function CreateBreakableDrawable(ByVal SortOrder As Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal Chunk As Pure3D.Chunk, ByVal Matrix As Matrix) As ModelChunkViewer.RenderableList
        ' ### DEPRECIATED ###
        Dim AnimatedObjectChunk As Pure3D.AnimatedObjectChunk = Chunk.GetChildOfType(Of Pure3D.AnimatedObjectChunk)(Pure3D.Chunk.Types.AnimatedObject, False)

        If AnimatedObjectChunk IsNot Nothing Then
            Return Me.CreateAnimatedObjectDrawable(SortOrder, IsTranslucent, AnimatedObjectChunk, Matrix)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Delegates to CreateCompositeDrawable with the CompositeDrawable child, passing the caller's
    ''' sort order, translucency and matrix through unchanged.
    ''' </summary>
    Public Function CreateBreakableDrawable2(ByVal SortOrder As Nullable(Of Single), ByVal IsTranslucent As Boolean, ByVal Chunk As Pure3D.Chunk, ByVal Matrix As Matrix) As ModelChunkViewer.RenderableList
        ' ### DEPRECIATED ###

        Dim CompositeDrawableChunk As Pure3D.CompositeDrawableChunk = Chunk.GetChildOfType(Of Pure3D.CompositeDrawableChunk)(Pure3D.Chunk.Types.CompositeDrawable, False)

        If CompositeDrawableChunk IsNot Nothing Then
            Return Me.CreateCompositeDrawable(SortOrder, IsTranslucent, CompositeDrawableChunk, Matrix, Nothing, False)
        End If

        Return Nothing
    End Function

#End Region

#Region "Ground Collision"
    ''' <summary>
    ''' Sky and world entities go into the lists the caller supplies, but collision from every
    ''' shared file goes into the viewer's own CollisionEntities. Files are processed in the order
    ''' of SharedFiles.
    ''' </summary>
    Public Sub AddSharedWorld(ByVal SkyEntities As List(Of ModelChunkViewer.Entity), ByVal WorldEntities As List(Of ModelChunkViewer.Entity))
        For Each LoadedFile As MainWindow.LoadedFile In My.Forms.MainWindow.SharedFiles
            Me.AddWorld(SkyEntities, WorldEntities, Me.CollisionEntities, LoadedFile.File.RootChunk)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The overload is chosen by the class of the argument, and this one handles the older ground
    ''' collision chunk. It always returns a new entity with no render order, so the Nothing checks
    ''' in AddWorld always pass for it.
    ''' </summary>
    Public Function CreateGroundCollisionEntity(ByVal GroundCollision As Pure3D.GroundCollisionChunk) As ModelChunkViewer.Entity
        Dim Entity As New ModelChunkViewer.Entity(Me, Nothing)

        Entity.Renderable = New ModelChunkViewer.GroundCollisionProp(Me, GroundCollision)
        Return Entity
    End Function

    ''' <summary>
    ''' Same pattern for a GroundCollision3 child taken from a GroundCollision2 container, with
    ''' GroundCollisionProp2 as the renderable.
    ''' </summary>
    Public Function CreateGroundCollisionEntity(ByVal GroundCollision As Pure3D.GroundCollision3Chunk) As ModelChunkViewer.Entity
        Dim Entity As New ModelChunkViewer.Entity(Me, Nothing)

        Entity.Renderable = New ModelChunkViewer.GroundCollisionProp2(Me, GroundCollision)
        Return Entity
    End Function

End Class
