' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
' Values are those of Direct3D 9.

Namespace SlimDX.Direct3D9

    ''' <summary>
    ''' These enums list only some of Direct3D 9's members, unlike SlimDX's complete sets, so code
    ''' naming any other member will not compile against this stub.
    ''' </summary>
    Public Enum RenderState
        ZEnable = 7
        ZWriteEnable = 14
        AlphaTestEnable = 15
        AlphaRef = 24
        AlphaFunc = 25
        SourceBlend = 19
        DestinationBlend = 20
        CullMode = 22
        AlphaBlendEnable = 27
        TextureFactor = 60
        Lighting = 137
        NormalizeNormals = 143
        BlendOperation = 171
    End Enum

    Public Enum Compare
        GreaterEqual = 7
    End Enum

    Public Enum Cull
        None = 1
        Counterclockwise = 3
    End Enum

    Public Enum TransformState
        View = 2
        Projection = 3
        World = 256
    End Enum

    Public Enum SamplerState
        AddressU = 1
        AddressV = 2
        MagFilter = 5
        MinFilter = 6
    End Enum

    Public Enum TextureFilter
        None = 0
        Point = 1
        Linear = 2
    End Enum

    Public Enum TextureAddress
        Wrap = 1
        Clamp = 3
    End Enum

    Public Enum TextureStage
        ColorOperation = 1
        ColorArg1 = 2
        ColorArg2 = 3
        AlphaOperation = 4
        AlphaArg1 = 5
        AlphaArg2 = 6
        TexCoordIndex = 11
        ColorArg0 = 26
        Constant = 32
    End Enum

    Public Enum TextureCoordinateIndex
        CameraSpaceReflectionVector = &H30000
    End Enum

    Public Enum TextureOperation
        Disable = 1
        Modulate = 4
        MultiplyAdd = 25
    End Enum

    <Flags>
    Public Enum TextureArgument
        Diffuse = 0
        Current = 1
        Texture = 2
        TFactor = 3
        Constant = 6
        AlphaReplicate = &H20
    End Enum

    Public Enum Blend
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendOperation
        Add = 1
        ReverseSubtract = 3
    End Enum

    <Flags>
    Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum PrimitiveType
        LineList = 2
        TriangleList = 4
        TriangleStrip = 5
    End Enum

    <Flags>
    Public Enum SpriteFlags
        AlphaBlend = 16
    End Enum

    <Flags>
    Public Enum DrawTextFormat
        Left = 0
    End Enum

    Public Enum LightType
        Directional = 3
    End Enum

    Public Enum MultisampleType
        None = 0
        NonMaskable = 1
        TwoSamples = 2
        ThreeSamples = 3
        FourSamples = 4
        FiveSamples = 5
        SixSamples = 6
        SevenSamples = 7
        EightSamples = 8
        NineSamples = 9
        TenSamples = 10
        ElevenSamples = 11
        TwelveSamples = 12
        ThirteenSamples = 13
        FourteenSamples = 14
        FifteenSamples = 15
        SixteenSamples = 16
    End Enum

    Public Enum Format
        A8R8G8B8 = 21
        X8R8G8B8 = 22
        D24X8 = 77
    End Enum

    <Flags>
    Public Enum LockFlags
        None = 0
        [ReadOnly] = 16
    End Enum

    <Flags>
    Public Enum Usage
        None = 0
        [WriteOnly] = 8
    End Enum

    <Flags>
    Public Enum VertexFormat
        None = 0
    End Enum

    Public Enum Pool
        Managed = 1
    End Enum

    Public Enum DeclarationType
        Float2 = 1
        Float3 = 2
        Color = 4
        Unused = 17
    End Enum

    Public Enum DeclarationMethod
        [Default] = 0
    End Enum

    Public Enum DeclarationUsage
        Position = 0
        Normal = 3
        TextureCoordinate = 5
        Color = 10
    End Enum

    Public Enum DeviceType
        Hardware = 1
        Reference = 2
    End Enum

    <Flags>
    Public Enum CreateFlags
        None = 0
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum

End Namespace
