Namespace DalnoZo.Radical.Pure3D
    Partial Public Class Chunk
        ''' <summary>
        ''' The chunk type identifiers of the format.
        ''' </summary>
        Public Enum Types As UInteger
            ''' <summary>
            ''' The underlying type is UInteger and Root is the only value with the top bit set, so
            ''' it needs the UI suffix: without it the hex literal is a negative Integer and does
            ''' not fit the enum. It is also the largest value here.
            ''' </summary>
            Root = &HFF443350UI

            ' Geometry
            Mesh = &H10000
            ''' <summary>
            ''' The order of members in this enum means nothing to the code; only the values count,
            ''' and members are matched to chunks by value.
            ''' </summary>
            Skin = &H10001
            ''' <summary>
            ''' MeshChunk.ConvertToOBJ walks the children of this type, and each of them adds its
            ''' vertices and faces to the shared OBJ model.
            ''' </summary>
            OldPrimGroup = &H10002
            BBox = &H10003
            BSphere = &H10004
            PositionList = &H10005
            NormalList = &H10006
            UVList = &H10007
            ColourList = &H10008
            ''' <summary>
            ''' Values in a block are not contiguous (&amp;H10009 is skipped here), so a new
            ''' identifier cannot be taken as one more than its neighbour without checking the whole
            ''' enum.
            ''' </summary>
            IndexList = &H1000A
            MatrixList = &H1000B
            WeightList = &H1000C
            MatrixPalette = &H1000D
            VertexShader = &H10011
            PrimGroupMemoryImageVertex = &H10012
            PrimGroupMemoryImageIndex = &H10013
            RenderStatus = &H10017
            ShadowSkin = &H10019
            ShadowMesh = &H1001A
            Topology = &H1001B
            MeshStats = &H1001D
            SortOrder = &H1001E
            PrimGroup = &H10020
            VertexCompressionHint = &H10021
            ''' <summary>
            ''' Every value in this enum is distinct; a duplicate would make the name that ToString
            ''' gives for that value ambiguous.
            ''' </summary>
            Unknown10022 = &H10022
            Unknown10023 = &H10023

            ' Materials and images
            Shader = &H11000
            ''' <summary>
            ''' The shader parameter types follow Shader at consecutive values; &amp;H11001 has no
            ''' name.
            ''' </summary>
            ShaderTextureParam = &H11002
            ShaderIntParam = &H11003
            ShaderFloatParam = &H11004
            ShaderColourParam = &H11005
            Light = &H13000
            OldBillboardQuad = &H17001
            OldBillboardQuadGroup = &H17002
            OldBillboardDisplayInfo = &H17003
            Texture = &H19000
            Image = &H19001
            ImageData = &H19002
            Sprite = &H19005
            ''' <summary>
            ''' TextureFont and its glyph list sit in their own &amp;H22000 block, apart from the
            ''' texture and image types.
            ''' </summary>
            TextureFont = &H22000
            TextureGlyphList = &H22001

            ' Frontend
            FrontendProject = &H18000
            FrontendScreen = &H18001
            FrontendPage = &H18002
            FrontendLayer = &H18003
            FrontendGroup = &H18004
            FrontendMultiSprite = &H18006
            FrontendMultiText = &H18007
            FrontendPure3DObject = &H18008
            FrontendPolygon = &H18009
            FrontendStringTextBible = &H1800B
            FrontendStringHardCoded = &H1800C
            FrontendTextBible = &H1800D
            FrontendLanguage = &H1800E
            ''' <summary>
            ''' The two resource types start at &amp;H18100, apart from the run from &amp;H18000 to
            ''' &amp;H1800E; FrontendMultiSprite and FrontendMultiText name their resources by chunk
            ''' name, not by type.
            ''' </summary>
            FrontendImageResource = &H18100
            FrontendTextStyleResource = &H18104

            ' Skeletons, drawables and animation
            Camera = &H2200
            LightGroup = &H2380
            ''' <summary>
            ''' These values lie below the geometry block at &amp;H10000 even though they are listed
            ''' after it.
            ''' </summary>
            Skeleton = &H4500
            SkeletonJoint = &H4501
            SkeletonJointMirrorMap = &H4503
            SkeletonJointBonePreserve = &H4504
            CompositeDrawable = &H4512
            CompositeDrawableSkinList = &H4513
            CompositeDrawablePropList = &H4514
            CompositeDrawableSkin = &H4515
            CompositeDrawableProp = &H4516
            CompositeDrawableEffectList = &H4517
            CompositeDrawableEffect = &H4518
            CompositeDrawableSortOrder = &H4519
            MultiController = &H48A0
            MultiControllerTracks = &H48A1
            History = &H7000
            ExportInfo = &H7030
            ExportInfoNamedString = &H7031
            ExportInfoNamedInt = &H7032
            AnimatedObject = &H20001
            ''' <summary>
            ''' Skeleton2 and SkeletonJoint2 use a block of their own at &amp;H23000 rather than the
            ''' &amp;H4500 values of Skeleton and SkeletonJoint.
            ''' </summary>
            Skeleton2 = &H23000
            SkeletonJoint2 = &H23001
            CompositeDrawable2 = &H23100
            CompositeDrawablePrimitive = &H23101
            OldParticleSystem = &H58001
            OldBaseEmitter = &H58100
            ''' <summary>
            ''' AddOtherTypes registers OldSpriteEmitterChunk for this value; its base emitter child
            ''' is of the type one below it.
            ''' </summary>
            OldSpriteEmitter = &H58101
            Scenegraph = &H120100
            OldScenegraphRoot = &H120101
            OldScenegraphBranch = &H120102
            OldScenegraphTransform = &H120103
            OldScenegraphVisibility = &H120104
            OldScenegraphDrawable = &H120107
            OldScenegraphSortOrder = &H12010A
            Animation = &H121000
            AnimationGroup = &H121001
            AnimationGroupList = &H121002
            ''' <summary>
            ''' The channel types run from &amp;H121100, with gaps at &amp;H121106 and from
            ''' &amp;H12110A to &amp;H121110.
            ''' </summary>
            Float1Channel = &H121100
            Float2Channel = &H121101
            Vector1DOFChannel = &H121102
            Vector2DOFChannel = &H121103
            Vector3DOFChannel = &H121104
            QuaternionChannel = &H121105
            EntityChannel = &H121107
            BoolChannel = &H121108
            ColourChannel = &H121109
            CompressedQuaternionChannel = &H121111
            OldFrameController = &H121200

            ' World, roads and locators
            WallCollision = &H3000000
            RoadNodeSegment = &H3000002
            RoadNode = &H3000003
            IntersectionLocatorNode = &H3000004
            Locator2 = &H3000005
            Trigger = &H3000006
            PropInstanceList = &H3000008
            CubeShape = &H3000009
            Locator2Matrix = &H300000C
            PedNode = &H3000010
            CarCameraData = &H3000100
            StaticWorldMesh = &H3F00000
            StaticWorldProp = &H3F00001
            DynamicWorldMesh = &H3F00002
            ''' <summary>
            ''' GroundCollisionChunk.ConvertToOBJ handles chunks of this type and looks for a
            ''' SurfaceTypeList child by its value.
            ''' </summary>
            GroundCollision = &H3F00003
            SectorList = &H3F00004
            SectorContainer = &H3F00005
            Sector = &H3F00006
            WallCollisionContainer = &H3F00007
            StaticCollisionlessWorldProp = &H3F00008
            BreakableWorldProp = &H3F00009
            WorldSky = &H3F0000B
            WorldEffect = &H3F0000D
            BreakableWorldProp2 = &H3F0000E
            WorldMesh = &H3F0000F
            ExplosionEffectType = &H3F00010
            StaticMeshCollision = &H3F00011

            ' Collision and physics
            CollisionObject = &H7010000
            CollisionVolume = &H7010001
            CollisionAABB = &H7010003
            CollisionOBB = &H7010004
            CollisionCylinder = &H7010005
            CollisionSphere = &H7010006
            CollisionVector = &H7010007
            CollisionVolumeOwner = &H7010021
            PhysicsObject = &H7011001
            StatePropDataV1 = &H8020000
            StatePropStateDataV1 = &H8020001
            StatePropVisibilitiesData = &H8020002

            ' Types of later games whose identifiers are not known here: values of their own,
            ' outside the ranges above
            Ph = &H7F000001
            ''' <summary>
            ''' This block counts up from &amp;H7F000001 and leaves gaps between groups (&amp;H10,
            ''' &amp;H20, &amp;H30 and so on), so each group can grow without meeting the next;
            ''' every value stays below Root.
            ''' </summary>
            PhVolume = &H7F000002
            PhSphere = &H7F000003
            PhCylinder = &H7F000004
            PhOBB = &H7F000005
            PhAABB = &H7F000006
            PhVector = &H7F000007
            GroundCollision2 = &H7F000010
            GroundCollision3 = &H7F000011
            BreakableDrawable = &H7F000020
            BreakableDrawable2 = &H7F000021
            Grid = &H7F000030
            GridCell = &H7F000031
            LoadObject = &H7F000040
            RendererCharacter = &H7F000041
            RendererVehicle = &H7F000042
            RandomTexture = &H7F000050
            ''' <summary>
            ''' When a ground collision chunk has no child of this type, each of its triangles goes
            ''' into group 0. When it has one, the list is indexed by triangle number, so it must
            ''' hold at least one entry per triangle, that is Indices.Length \ 3.
            ''' </summary>
            SurfaceTypeList = &H7F000060
        End Enum
    End Class
End Namespace
