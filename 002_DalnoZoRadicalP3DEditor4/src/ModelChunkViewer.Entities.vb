' Turns a selected Pure3D chunk into viewer entities and sorts them into three caller-supplied
' lists: sky, world geometry and collision shapes. AddEntities is the single dispatcher. It tests
' the chunk's type, hands the chunk to a matching Create or Add helper that builds a renderable,
' wraps any non-Nothing result in a new Entity owned by this viewer, and appends that entity to
' the right list. The collision-object helpers below are shared with that dispatcher, so a
' collision object is built the same way whether it is selected directly or found through a
' composite drawable's name. CreateCollisionSphere builds a sphere prop by scaling a named mesh
' taken from the editor's open file.
Imports System
Imports SlimDX
Imports SlimDX.Direct3D9
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports DalnoZo.Radical.Pure3D
Imports System.Collections.Generic
Imports DalnoZo.Radical.Simpsons.HitAndRun.Util

Partial Friend Class ModelChunkViewer : Inherits Direct3DControl : Implements MainWindow.IChunkEditor, Pure3D.IChunkListener, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener

#Region " Fields "

#End Region

#Region " Properties "

#End Region

    ''' <summary>
    ''' Runs at most one branch per call, tested top to bottom, so the order decides which builder
    ''' wins when a chunk could pass several tests; for example, the IsAssignableFrom interface
    ''' tests on the runtime type run before the type-code tests. The three lists are only appended
    ''' to and never cleared, so the caller owns their contents across calls. A chunk that matches
    ''' no test adds nothing, and most branches add nothing when their builder returns Nothing.
    ''' </summary>
    Public Sub AddEntities(ByVal Chunk As Chunk, ByVal SkyEntities As List(Of Entity), ByVal WorldEntities As List(Of Entity), ByVal CollisionEntities As List(Of Entity))

        ' The root chunk stands for the whole file, so it goes to AddWorld with all three lists;
        ' the early return stops the per-type branches below from also running for it.
        If Chunk.IsRoot Then
            AddWorld(SkyEntities, WorldEntities, CollisionEntities, Chunk)
            Return
        End If

        ' Matches any chunk class that implements IMeshChunk rather than one type code. A mesh
        ' that is also a skin can yield two world entities: the mesh itself and, below, its
        ' skeleton.
        If GetType(IMeshChunk).IsAssignableFrom(Chunk.GetType) Then
            Dim m As PrimitiveGroupsProp = CreatePrimitiveGroups(Nothing, False, Chunk, Matrix.Identity, Wheels.Unknown)
            If Not m Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = m
                WorldEntities.Add(e)
            End If

            If GetType(ISkinChunk).IsAssignableFrom(Chunk.GetType) Then
                Dim sc As ISkinChunk = DirectCast(Chunk, ISkinChunk)
                ' The skin names its skeleton through SkeletonName, and either skeleton type code
                ' is accepted; if no skeleton is found, the skin still shows as the plain mesh
                ' added above.
                Dim s As SkeletonChunk = GetReferencedChunk(Of SkeletonChunk)(Chunk, New Chunk.Types() {Chunk.Types.Skeleton, Chunk.Types.Skeleton2}, sc.SkeletonName)
                If Not s Is Nothing Then
                    Dim l As New RenderableList(Me, Nothing, False, Nothing)
                    CreateSkeleton(s, l, Matrix.Identity)
                    ' The skeleton entity is only added when CreateSkeleton put at least one
                    ' renderable into the list, so a skeleton that yields nothing drawable adds no
                    ' entity.
                    If Not l Is Nothing AndAlso l.Renderables.Count > 0 Then
                        Dim e As New Entity(Me, Nothing)
                        e.Renderable = l
                        WorldEntities.Add(e)
                    End If
                End If
            End If
        ElseIf GetType(IOldPrimGroupChunk).IsAssignableFrom(Chunk.GetType) Then
            Dim pg As Chunk = Chunk
            ' Old-style primitive groups are built alone under the identity transform, with no
            ' skeleton or wheel information.
            Dim g As PrimitiveGroupProp = CreatePrimitiveGroup(Nothing, False, pg, Matrix.Identity)
            If Not g Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = g
                WorldEntities.Add(e)
            End If
        ElseIf GetType(CompositeDrawableChunk).IsAssignableFrom(Chunk.GetType) Then
            Dim cd As CompositeDrawableChunk = DirectCast(Chunk, CompositeDrawableChunk)
            ' A composite drawable can give two entities: the drawable itself in the world list
            ' and, when a matching collision object exists, its collision volume in the collision
            ' list.
            Dim rl As RenderableList = CreateCompositeDrawable(Nothing, False, cd, Matrix.Identity, Nothing, False)
            If Not rl Is Nothing Then
                Dim rle As New Entity(Me, Nothing)
                rle.Renderable = rl
                WorldEntities.Add(rle)
            End If

            ' The collision object is searched from the file's root chunk, first by the drawable's
            ' name with "BV" appended and then by the bare name; a drawable named "tree" tries
            ' "treeBV" and only falls back to "tree" when the first lookup returns Nothing.
            Dim co As CollisionObjectChunk = Chunk.File.RootChunk.GetChildOfType(Of CollisionObjectChunk)(Chunk.Types.CollisionObject, cd.Name & "BV", True)
            If co Is Nothing Then co = Chunk.File.RootChunk.GetChildOfType(Of CollisionObjectChunk)(Chunk.Types.CollisionObject, cd.Name, True)
            If Not co Is Nothing Then
                Dim e As Entity = CreateCollisionObjectEntity(co)
                If Not e Is Nothing Then
                    CollisionEntities.Add(e)
                End If
            End If
        ElseIf Chunk.IsType(Chunk.Types.StaticWorldMesh, GetType(StaticWorldMeshChunk)) Then
            Dim swm As StaticWorldMeshChunk = Chunk
            Dim e As Entity = CreateStaticWorldMeshEntity(swm)
            If Not e Is Nothing Then
                WorldEntities.Add(e)
            End If

        ElseIf Chunk.IsType(Chunk.Types.CompositeDrawableProp, GetType(CompositeDrawablePropChunk)) AndAlso Chunk.ParentChunk.Type = Chunk.Types.CompositeDrawablePropList AndAlso Chunk.ParentChunk.ParentChunk.IsType(Chunk.Types.CompositeDrawable, GetType(CompositeDrawableChunk)) Then
            ' A prop is only drawn when it sits in a prop list directly under a composite
            ' drawable, because its skeleton comes from that grandparent's SkeletonName, and only
            ' the first skeleton type code is searched here. Without a skeleton, nothing is added;
            ' a prop anywhere else falls through to the later tests.
            Dim cd As CompositeDrawableChunk = DirectCast(Chunk.ParentChunk.ParentChunk, CompositeDrawableChunk)
            Dim s As SkeletonChunk = GetReferencedChunk(Of SkeletonChunk)(cd, New Chunk.Types() {Chunk.Types.Skeleton}, cd.SkeletonName)
            If Not s Is Nothing Then
                Dim cdp As CompositeDrawablePropChunk = Chunk
                Dim cdps As Prop = CreateCompositeDrawableProp(cdp, s, Matrix.Identity)
                If Not cdps Is Nothing Then
                    Dim e As New Entity(Me, Nothing)
                    e.Renderable = cdps
                    WorldEntities.Add(e)
                End If
            End If
        ElseIf Chunk.Type = Chunk.Types.CompositeDrawablePropList AndAlso Chunk.ParentChunk.IsType(Chunk.Types.CompositeDrawable, GetType(CompositeDrawableChunk)) Then
            ' Same skeleton rule as a single prop, taken from the parent composite drawable; every
            ' prop in the list is gathered into one RenderableList, and the entity is added only
            ' if at least one renderable resulted.
            Dim cd As CompositeDrawableChunk = DirectCast(Chunk.ParentChunk, CompositeDrawableChunk)
            Dim s As SkeletonChunk = GetReferencedChunk(Of SkeletonChunk)(cd, New Chunk.Types() {Chunk.Types.Skeleton}, cd.SkeletonName)
            If Not s Is Nothing Then
                Dim rl As New RenderableList(Me, Nothing, False, Nothing)
                AddCompositeDrawablePropList(rl, Chunk, s, Matrix.Identity, Nothing)
                If rl.Renderables.Count > 0 Then
                    Dim e As New Entity(Me, Nothing)
                    e.Renderable = rl
                    WorldEntities.Add(e)
                End If
            End If
        ElseIf Chunk.IsType(Chunk.Types.CompositeDrawableSkin, GetType(CompositeDrawableSkinChunk)) Then
            ' A skin is built from its own chunk alone; unlike props, no skeleton is looked up or
            ' passed here.
            Dim cd As CompositeDrawableSkinChunk = Chunk
            Dim cdps As PrimitiveGroupsProp = CreateCompositeDrawableSkin(cd, Matrix.Identity)
            If Not cdps Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = cdps
                WorldEntities.Add(e)
            End If
        ElseIf Chunk.Type = Chunk.Types.CompositeDrawableSkinList Then
            ' Every skin in the list is collected into one RenderableList, which becomes a world
            ' entity only if it ended up non-empty.
            Dim rl As New RenderableList(Me, Nothing, False, Nothing)
            AddCompositeDrawableSkinList(rl, Chunk, Matrix.Identity, Nothing)
            If rl.Renderables.Count > 0 Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = rl
                WorldEntities.Add(e)
            End If
        ElseIf Chunk.IsType(Chunk.Types.CompositeDrawablePrimitive, GetType(CompositeDrawablePrimitiveChunk)) Then
            ' The skeleton is optional here. s is Nothing when the parent is not a
            ' CompositeDrawable2 or when no Skeleton2 with its SkeletonName is found, and the
            ' primitive is still built with that Nothing skeleton.
            Dim cd2 As CompositeDrawable2Chunk = If(Chunk.ParentChunk.IsType(Chunk.Types.CompositeDrawable2, GetType(CompositeDrawable2Chunk)), DirectCast(Chunk.ParentChunk, CompositeDrawable2Chunk), Nothing)
            Dim s As Skeleton2Chunk = If(Not cd2 Is Nothing, GetReferencedChunk(Of Skeleton2Chunk)(cd2, New Chunk.Types() {Chunk.Types.Skeleton2}, cd2.SkeletonName), Nothing)

            Dim cdp As CompositeDrawablePrimitiveChunk = Chunk
            Dim p3pr As PrimitiveGroupsProp = CreateCompositeDrawablePrimitive(cdp, s, Matrix.Identity)
            If Not p3pr Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = p3pr
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.WorldSky Then
            ' WorldSky is the only chunk handled in this method that fills SkyEntities; every
            ' other branch fills the world or collision list.
            Dim e As Entity = CreateWorldSkyEntity(Chunk)
            If Not e Is Nothing Then SkyEntities.Add(e)
        ElseIf Chunk.IsType(Chunk.Types.BreakableWorldProp, GetType(StaticWorldMeshChunk)) _
        OrElse Chunk.IsType(Chunk.Types.StaticWorldProp, GetType(StaticWorldMeshChunk)) _
        OrElse Chunk.IsType(Chunk.Types.BreakableWorldProp2, GetType(StaticWorldMeshChunk)) _
        OrElse Chunk.IsType(Chunk.Types.StaticCollisionlessWorldProp, GetType(StaticWorldMeshChunk)) Then
            ' All four world-prop type codes share one builder, provided the chunk is a
            ' StaticWorldMeshChunk instance.
            Dim swm As StaticWorldMeshChunk = Chunk
            Dim e As Entity = CreateBreakableWorldPropEntity(swm)
            If Not e Is Nothing Then
                WorldEntities.Add(e)
            End If
        ElseIf Chunk.Type = Chunk.Types.PropInstanceList Then
            ' Prop instance lists and scenegraphs each build their own RenderableList and are
            ' skipped when the builder returns Nothing.
            Dim rl As RenderableList = CreatePropInstanceList(Nothing, False, Chunk)
            If Not rl Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = rl
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.Scenegraph Then
            Dim rl As RenderableList = CreateScenegraph(Nothing, False, Chunk)
            If Not rl Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = rl
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.OldScenegraphRoot Then
            ' For old scenegraph nodes, the entity is created first with an empty list, which the
            ' Add helper fills in place; the entity is added even if the list stays empty. A root
            ' uses AddScenegraphRoot, while branch and visibility nodes use AddScenegraphNode
            ' starting from the identity matrix.
            Dim re As New Entity(Me, Nothing)
            re.Renderable = New RenderableList(Me, Nothing, False, Nothing)

            AddScenegraphRoot(DirectCast(re.Renderable, RenderableList), Chunk)

            WorldEntities.Add(re)
        ElseIf Chunk.Type = Chunk.Types.OldScenegraphBranch Then
            Dim re As New Entity(Me, Nothing)
            re.Renderable = New RenderableList(Me, Nothing, False, Nothing)

            AddScenegraphNode(DirectCast(re.Renderable, RenderableList), Chunk, Matrix.Identity)

            WorldEntities.Add(re)
        ElseIf Chunk.IsType(Chunk.Types.OldScenegraphTransform, GetType(OldScenegraphTransformChunk)) Then
            ' A transform node also starts from the identity matrix as its parent transform and
            ' follows the same always-add rule as the root and branch nodes.
            Dim sgtc As OldScenegraphTransformChunk = Chunk
            Dim re As New Entity(Me, Nothing)
            re.Renderable = New RenderableList(Me, Nothing, False, Nothing)

            AddScenegraphTransform(DirectCast(re.Renderable, RenderableList), sgtc, Matrix.Identity)

            WorldEntities.Add(re)
        ElseIf Chunk.IsType(Chunk.Types.OldScenegraphDrawable, GetType(OldScenegraphDrawableChunk)) Then
            Dim sgdp As OldScenegraphDrawableChunk = Chunk
            ' A scenegraph drawable returns a general Renderable rather than a list, and it is
            ' added only when non-Nothing.
            Dim p3m As Renderable = CreateScenegraphDrawable(sgdp, Matrix.Identity)
            If Not p3m Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = p3m
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.OldScenegraphVisibility Then
            Dim re As New Entity(Me, Nothing)
            re.Renderable = New RenderableList(Me, Nothing, False, Nothing)

            ' Visibility nodes reuse the same node walk as branches.
            AddScenegraphNode(DirectCast(re.Renderable, RenderableList), Chunk, Matrix.Identity)

            WorldEntities.Add(re)
        ElseIf Chunk.IsType(Chunk.Types.DynamicWorldMesh, GetType(StaticWorldMeshChunk)) _
        OrElse Chunk.IsType(Chunk.Types.WorldMesh, GetType(StaticWorldMeshChunk)) Then
            Dim swm As StaticWorldMeshChunk = Chunk
            ' One builder returns the world entity and may also hand back a collision entity
            ' through co. co starts as Nothing, so if the builder leaves it unset no collision
            ' entity is added, and each of the two results is added independently of the other.
            Dim co As Entity = Nothing
            Dim re As Entity = CreateDynamicWorldMeshEntity(swm, co)
            If Not re Is Nothing Then
                WorldEntities.Add(re)
            End If
            If Not co Is Nothing Then
                CollisionEntities.Add(co)
            End If
        ElseIf Chunk.Type = Chunk.Types.BreakableDrawable Then
            ' BreakableDrawable and BreakableDrawable2 have separate builders; both yield a
            ' RenderableList that is skipped when Nothing.
            Dim bd As RenderableList = CreateBreakableDrawable(Nothing, False, Chunk, Matrix.Identity)
            If Not bd Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = bd
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.BreakableDrawable2 Then
            Dim bd As RenderableList = CreateBreakableDrawable2(Nothing, False, Chunk, Matrix.Identity)
            If Not bd Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = bd
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.Type = Chunk.Types.ExplosionEffectType Then
            ' ExplosionEffectType chunks are built with the same builder as BreakableDrawable.
            Dim bd As RenderableList = CreateBreakableDrawable(Nothing, False, Chunk, Matrix.Identity)
            If Not bd Is Nothing Then
                Dim re As New Entity(Me, Nothing)
                re.Renderable = bd
                WorldEntities.Add(re)
            End If
        ElseIf Chunk.IsType(Chunk.Types.GroundCollision, GetType(GroundCollisionChunk)) Then
            ' Both ground collision kinds go through overloads of CreateGroundCollisionEntity, and
            ' their results go to the collision list.
            Dim gc As GroundCollisionChunk = Chunk
            Dim re As Entity = CreateGroundCollisionEntity(gc)
            If Not re Is Nothing Then
                CollisionEntities.Add(re)
            End If
        ElseIf Chunk.IsType(Chunk.Types.GroundCollision3, GetType(GroundCollision3Chunk)) Then
            Dim gc As GroundCollision3Chunk = Chunk
            Dim re As Entity = CreateGroundCollisionEntity(gc)
            If Not re Is Nothing Then
                CollisionEntities.Add(re)
            End If
        ElseIf Chunk.IsType(Chunk.Types.GroundCollision2, GetType(GroundCollision2Chunk)) Then
            Dim gc2 As GroundCollision2Chunk = Chunk
            ' GroundCollision2 acts as a container: each GroundCollision3 child becomes its own
            ' collision entity, children of other types are skipped, and a container with no such
            ' children adds nothing.
            For Each Child As Chunk In gc2.Children
                If Child.IsType(Chunk.Types.GroundCollision3, GetType(GroundCollision3Chunk)) Then
                    Dim re As Entity = CreateGroundCollisionEntity(DirectCast(Child, GroundCollision3Chunk))
                    If Not re Is Nothing Then
                        CollisionEntities.Add(re)
                    End If
                End If
            Next
        ElseIf Chunk.IsType(Chunk.Types.AnimatedObject, GetType(AnimatedObjectChunk)) Then
            Dim ac As AnimatedObjectChunk = Chunk
            ' An animated object becomes one world entity holding the list its builder returns.
            Dim re As RenderableList = CreateAnimatedObjectDrawable(Nothing, False, ac, Matrix.Identity)
            If Not re Is Nothing Then
                Dim rle As New Entity(Me, Nothing)
                rle.Renderable = re
                WorldEntities.Add(rle)
            End If
        ElseIf Chunk.IsType(Chunk.Types.StatePropDataV1, GetType(StatePropDataV1Chunk)) Then
            Dim sp As StatePropDataV1Chunk = Chunk
            ' A state prop is drawn through the composite drawable named by its ObjectFactoryName,
            ' of either composite type code; nothing is added when that drawable is not found.
            Dim cd As CompositeDrawableChunk = GetReferencedChunk(Of CompositeDrawableChunk)(sp, New Chunk.Types() {Chunk.Types.CompositeDrawable, Chunk.Types.CompositeDrawable2}, sp.ObjectFactoryName)
            If Not cd Is Nothing Then
                Dim rl As RenderableList = CreateCompositeDrawable(Nothing, False, cd, Matrix.Identity, Nothing, False)
                If Not rl Is Nothing Then
                    Dim rle As New Entity(Me, Nothing)
                    rle.Renderable = rl
                    WorldEntities.Add(rle)
                End If
            End If
        ElseIf Chunk.Type = Chunk.Types.StatePropStateDataV1 AndAlso Chunk.ParentChunk.IsType(Chunk.Types.StatePropDataV1, GetType(StatePropDataV1Chunk)) Then
            Dim sp As StatePropDataV1Chunk = Chunk.ParentChunk
            Dim cd As CompositeDrawableChunk = GetReferencedChunk(Of CompositeDrawableChunk)(sp, New Chunk.Types() {Chunk.Types.CompositeDrawable, Chunk.Types.CompositeDrawable2}, sp.ObjectFactoryName)
            If Not cd Is Nothing Then
                ' A single state is drawn through its parent state prop's drawable, but the state
                ' chunk itself is passed as the fifth argument, where the whole-prop branch passes
                ' Nothing.
                Dim rl As RenderableList = CreateCompositeDrawable(Nothing, False, cd, Matrix.Identity, Chunk, False)
                If Not rl Is Nothing Then
                    Dim rle As New Entity(Me, Nothing)
                    rle.Renderable = rl
                    WorldEntities.Add(rle)
                End If
            End If

        ElseIf Chunk.IsType(Chunk.Types.CollisionObject, GetType(CollisionObjectChunk)) Then
            Dim co As CollisionObjectChunk = Chunk
            ' A collision object selected directly uses the same helper as the name lookup in the
            ' composite drawable branch.
            Dim e As Entity = CreateCollisionObjectEntity(co)
            If Not e Is Nothing Then CollisionEntities.Add(e)
        ElseIf Chunk.IsType(Chunk.Types.CollisionVolume, GetType(CollisionVolumeChunk)) Then
            ' A bare collision volume has no owning collision object, so Nothing is passed for the
            ' skeleton.
            Dim p3m As RenderableList = CreateCollisionVolume(DirectCast(Chunk, CollisionVolumeChunk), Nothing)
            If Not p3m Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = p3m
                CollisionEntities.Add(ce)
            End If
        ElseIf Chunk.IsType(Chunk.Types.Ph, GetType(Pure3D.PhChunk)) Then
            Dim co As Pure3D.PhChunk = Chunk
            ' Ph chunks use the Ph overload of the helper, which does no skeleton lookup.
            Dim e As Entity = CreateCollisionObjectEntity(co)
            If Not e Is Nothing Then CollisionEntities.Add(e)
        ElseIf Chunk.IsType(Chunk.Types.PhVolume, GetType(Pure3D.PhVolumeChunk)) Then
            Dim p3m As RenderableList = CreateCollisionVolume(DirectCast(Chunk, PhVolumeChunk))
            If Not p3m Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = p3m
                CollisionEntities.Add(ce)
            End If
        ElseIf Chunk.IsType(Chunk.Types.CollisionOBB, GetType(CollisionOBBChunk)) _
        OrElse Chunk.IsType(Chunk.Types.PhOBB, GetType(CollisionOBBChunk)) Then
            ' PhOBB chunks are accepted when they are CollisionOBBChunk instances, so both codes
            ' share one builder under the identity transform.
            Dim obs As CollisionOBBChunk = Chunk
            Dim cobb As PrimitiveGroupsProp = CreateCollisionOBB(obs, Matrix.Identity, Wheels.Unknown)
            If Not cobb Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = cobb
                CollisionEntities.Add(e)
            End If

        ElseIf Chunk.IsType(Chunk.Types.CollisionCylinder, GetType(CollisionCylinderChunk)) Then
            Dim cc2 As CollisionCylinderChunk = Chunk
            ' Both cylinder kinds use overloads of CreateCollisionCylinder with the same identity
            ' and Wheels.Unknown arguments.
            Dim ccc As RenderableList = CreateCollisionCylinder(cc2, Matrix.Identity, Wheels.Unknown)
            If Not ccc Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = ccc
                CollisionEntities.Add(ce)
            End If
        ElseIf Chunk.IsType(Chunk.Types.PhCylinder, GetType(PhCylinderChunk)) Then
            Dim cc2 As PhCylinderChunk = Chunk
            Dim ccc As RenderableList = CreateCollisionCylinder(cc2, Matrix.Identity, Wheels.Unknown)
            If Not ccc Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = ccc
                CollisionEntities.Add(ce)
            End If
        ElseIf Chunk.Type = Chunk.Types.StaticMeshCollision Then
            ' The lookup of the CollisionObject child is left to CreateStaticMeshCollisionEntity,
            ' which returns Nothing when there is none.
            Dim e As Entity = CreateStaticMeshCollisionEntity(Chunk)
            If Not e Is Nothing Then
                CollisionEntities.Add(e)
            End If
        ElseIf Chunk.IsType(Chunk.Types.CollisionSphere, GetType(CollisionSphereChunk)) Then
            Dim cs As CollisionSphereChunk = Chunk
            ' A collision sphere chunk is built through another CreateCollisionSphere overload
            ' with the identity transform.
            Dim csp As PrimitiveGroupsProp = CreateCollisionSphere(cs, Matrix.Identity, Wheels.Unknown)
            If Not csp Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = csp
                CollisionEntities.Add(e)
            End If
        ElseIf GetType(SkeletonChunk).IsAssignableFrom(Chunk.GetType) Then
            ' A skeleton selected on its own is drawn as a world entity. JointPosition is cleared
            ' on every renderable CreateSkeleton produced, each iterated as a RenderableProp.
            ' Unlike the skin branch, the entity is added even when the list is empty.
            Dim s As SkeletonChunk = Chunk
            Dim l As New RenderableList(Me, Nothing, False, Nothing)
            CreateSkeleton(s, l, Matrix.Identity)
            For Each iProp As RenderableProp In l.Renderables
                iProp.JointPosition = False
            Next
            If Not l Is Nothing Then
                Dim e As New Entity(Me, Nothing)
                e.Renderable = l
                WorldEntities.Add(e)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a collision entity from the object's CollisionVolume child. The skeleton is looked up
    ''' by the collision object's own Name under either skeleton type code, may be Nothing, and is
    ''' passed along with the volume. Returns Nothing when there is no volume child or the volume
    ''' builds nothing, and every caller in this document checks for that before adding.
    ''' </summary>
    Public Function CreateCollisionObjectEntity(ByVal CollisionObjectChunk As CollisionObjectChunk) As Entity
        Dim sk As SkeletonChunk = GetReferencedChunk(Of SkeletonChunk)(CollisionObjectChunk, New Chunk.Types() {Chunk.Types.Skeleton, Chunk.Types.Skeleton2}, CollisionObjectChunk.Name)
        Dim cv As CollisionVolumeChunk = CollisionObjectChunk.GetChildOfType(Of CollisionVolumeChunk)(Chunk.Types.CollisionVolume, False)
        If Not cv Is Nothing Then
            Dim p3m As RenderableList = CreateCollisionVolume(cv, sk)
            If Not p3m Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = p3m
                Return ce
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Counterpart for Ph chunks: it reads the PhVolume child, skips any skeleton lookup, and
    ''' follows the same rules for returning Nothing.
    ''' </summary>
    Public Function CreateCollisionObjectEntity(ByVal PhChunk As PhChunk) As Entity
        Dim cv As PhVolumeChunk = PhChunk.GetChildOfType(Of PhVolumeChunk)(Chunk.Types.PhVolume, False)
        If Not cv Is Nothing Then
            Dim p3m As RenderableList = CreateCollisionVolume(cv)
            If Not p3m Is Nothing Then
                Dim ce As New Entity(Me, Nothing)
                ce.Renderable = p3m
                Return ce
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reduces a chunk whose collision is held in a CollisionObject child to that child's collision
    ''' entity, or Nothing when there is no such child.
    ''' </summary>
    Public Function CreateStaticMeshCollisionEntity(ByVal Chunk As Chunk) As Entity
        Dim co As CollisionObjectChunk = Chunk.GetChildOfType(Of CollisionObjectChunk)(Chunk.Types.CollisionObject, False)
        If Not co Is Nothing Then
            Return CreateCollisionObjectEntity(co)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes a collision sphere by scaling an existing mesh named by MeshName instead of generating
    ''' sphere geometry.
    ''' </summary>
    Public Function CreateCollisionSphere(ByVal Radius As Single, ByVal Matrix As Matrix, ByVal Wheel As Wheels, ByVal MeshName As String) As PrimitiveGroupsProp
        Dim Mat As New Matrix()
        ' Scales by the diameter on all three axes before the given Matrix, in SlimDX's row-vector
        ' order, so a mesh one unit across becomes 2×Radius across; Radius 1.5 gives a scale of 3,
        ' and the result is then placed by Matrix.
        Mat = SlimDX.Matrix.Scaling(Radius * 2, Radius * 2, Radius * 2) * Matrix
        ' The mesh is searched from the root of MainWindow.EditorFile, the editor's open file, not
        ' the file of any collision chunk being shown.
        Dim m As MeshChunk = Global.DalnoZo.Radical.P3DEditor4.MainWindow.EditorFile.RootChunk.GetChildOfType(Of MeshChunk)(Chunk.Types.Mesh, MeshName, True)
        Dim csp As PrimitiveGroupsProp = CreatePrimitiveGroups(Nothing, False, m, Mat, Wheel)
        ' After the build, the bounding sphere is overwritten with its centre at the origin and
        ' the given Radius, replacing whatever CreatePrimitiveGroups had set.
        csp.BoundingSphereCentre = New Vector3(0, 0, 0)
        csp.BoundingSphereRadius = Radius
        Return csp
    End Function

End Class
