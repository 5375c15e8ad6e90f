' Supplies the model viewer's lazily built helper windows, its debug output, its display name and
' the test that reports which chunks it handles. Each helper window keeps a link back to this
' viewer, and a fresh window replaces one that has been disposed. IsAvailable is a chain of early
' returns. A null chunk gives false and the root gives true. Mesh, prop, collision, skeleton and
' physics chunks give true, and anything unmatched falls through to false.
Imports DalnoZo.Radical.Simpsons.HitAndRun

Imports System.Math

Imports SlimDX

Partial Class ModelChunkViewer
    Inherits Direct3DControl
    Implements MainWindow.IChunkEditor, Pure3D.IChunkListener, MainWindow.IFileListener, MainWindow.IImageListener, MainWindow.IUpdateListener, MainWindow.IRefreshListener

#Region " Controls "
#End Region

#Region " Members "
#End Region

#Region " New "
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' The camera window is created on first use. It is also rebuilt whenever the cached one has
    ''' been disposed, so callers never receive a disposed instance and can reopen it after it is
    ''' closed.
    ''' </summary>
    Public ReadOnly Property CameraWindow() As Camera
        Get
            If (_Camera Is Nothing) OrElse (_Camera.IsDisposed) Then
                _Camera = New Camera
                ' The link is set on every new instance, because a replacement window would
                ' otherwise have no reference back to the viewer that owns it.
                _Camera.ModelChunkViewer = Me
            End If
            Return _Camera
        End Get
    End Property
    Public ReadOnly Property RandomTextures() As RandomTextures
        Get
            ' Same rule as CameraWindow: a missing or disposed picker is replaced, and the replacement
            ' is linked back to this viewer.
            If (_RandomTextures Is Nothing) OrElse (_RandomTextures.IsDisposed) Then
                _RandomTextures = New RandomTextures
                _RandomTextures.ModelChunkViewer = Me
            End If
            Return _RandomTextures
        End Get
    End Property
#End Region

#Region " Output() "
    ''' <summary>
    ''' Every message is tagged with the fixed label "Model Viewer", the same text ToString returns,
    ''' so output from this viewer can be told apart from other callers of Util.DebugOutput.
    ''' </summary>
    Public Sub Output(ByVal Text As String)
        Util.DebugOutput("Model Viewer", Text)
    End Sub
#End Region

#Region " Overridden Sub ToString() "
    Public Overrides Function ToString() As String
        Return "Model Viewer"
    End Function
#End Region

#Region " IsAvailable() "
    ''' <summary>
    ''' Every test after the first two only returns True, so the order of the checks never changes
    ''' the result. Adding a supported kind means adding one more early return before the final
    ''' False. The null test comes first so that no member is read from a missing chunk.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        ' The root chunk is always accepted, whatever its type code.
        If Chunk.IsRoot Then Return True

        'models
        If Chunk.Type = Pure3D.Chunk.Types.Mesh Then
            Return True
        End If
        ' Unlike the plain Type comparisons, this test and the others like it pass both a type
        ' code and a chunk class to Chunk.IsType.
        If Chunk.IsType(Pure3D.Chunk.Types.ShadowMesh, GetType(Pure3D.ShadowMeshChunk)) Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.StaticWorldMesh Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.WorldSky Then
            Return True
        End If
        ' This test checks the chunk's runtime class rather than its type code. Any chunk
        ' implementing IMeshChunk or deriving from CompositeDrawableChunk qualifies, even if its
        ' type code appears nowhere in this list.
        If GetType(Pure3D.IMeshChunk).IsAssignableFrom(Chunk.GetType) OrElse GetType(Pure3D.CompositeDrawableChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        End If

        'props
        If Chunk.Type = Pure3D.Chunk.Types.Scenegraph Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.OldScenegraphRoot Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.OldScenegraphBranch Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.OldScenegraphDrawable Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.OldScenegraphVisibility Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.BreakableWorldProp Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.StaticWorldProp Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.StaticCollisionlessWorldProp Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.BreakableWorldProp2 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.WorldMesh Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.CompositeDrawableSkin Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.CompositeDrawablePropList Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.CompositeDrawableSkinList Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.DynamicWorldMesh Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.PropInstanceList Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.BreakableDrawable Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.BreakableDrawable2 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.ExplosionEffectType Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.GroundCollision Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.GroundCollision3 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.GroundCollision2 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.AnimatedObject Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.StatePropDataV1 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.StatePropStateDataV1 Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.CollisionObject Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.CollisionVolume Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.CollisionOBB, GetType(Pure3D.CollisionOBBChunk)) Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.CollisionCylinder, GetType(Pure3D.CollisionCylinderChunk)) Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.OldBillboardQuadGroup, GetType(Pure3D.OldBillboardQuadGroupChunk)) Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.OldBillboardQuad, GetType(Pure3D.OldBillboardQuadChunk)) Then
            Return True
        End If

        'mics
        If Chunk.Type = Pure3D.Chunk.Types.StaticMeshCollision Then
            Return True
        End If

        'hzones
        If Chunk.IsType(Pure3D.Chunk.Types.CollisionSphere, GetType(Pure3D.CollisionSphereChunk)) Then
            Return True
        End If

        'skeletons
        If GetType(Pure3D.SkeletonChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        End If

        'physics
        If Chunk.Type = Pure3D.Chunk.Types.Ph Then
            Return True
        End If
        If Chunk.Type = Pure3D.Chunk.Types.PhVolume Then
            Return True
        End If
        ' The physics OBB and physics sphere tests pair their type codes with CollisionOBBChunk
        ' and CollisionSphereChunk, while the physics cylinder test uses PhCylinderChunk.
        If Chunk.IsType(Pure3D.Chunk.Types.PhOBB, GetType(Pure3D.CollisionOBBChunk)) Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.PhCylinder, GetType(Pure3D.PhCylinderChunk)) Then
            Return True
        End If
        If Chunk.IsType(Pure3D.Chunk.Types.PhSphere, GetType(Pure3D.CollisionSphereChunk)) Then
            Return True
        End If

        ' Reached only when none of the tests above matched, for example an unlisted type code on
        ' a chunk that is neither a mesh, composite drawable nor skeleton class.
        Return False
    End Function
#End Region
End Class
