' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
' Values are those of Direct3D 9.

Namespace SlimDX.Direct3D9

    Public Enum RenderState
        ZEnable = 7
        ZWriteEnable = 14
        AlphaTestEnable = 15
        SourceBlend = 19
        DestinationBlend = 20
        CullMode = 22
        AlphaBlendEnable = 27
        TextureFactor = 60
        Lighting = 137
        NormalizeNormals = 143
        BlendOperation = 171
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
        MagFilter = 5
        MinFilter = 6
    End Enum

    Public Enum TextureFilter
        None = 0
        Linear = 2
    End Enum

    Public Enum TextureStage
        ColorOperation = 1
        ColorArg1 = 2
        ColorArg2 = 3
        AlphaOperation = 4
        AlphaArg1 = 5
        AlphaArg2 = 6
    End Enum

    Public Enum TextureOperation
        Disable = 1
        Modulate = 4
    End Enum

    Public Enum TextureArgument
        Diffuse = 0
        TFactor = 3
    End Enum

    Public Enum Blend
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendOperation
        Add = 1
    End Enum

    <Flags>
    Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum PrimitiveType
        TriangleList = 4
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
