' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Collections.Generic
Imports System.Drawing

Namespace SlimDX.Direct3D9

    Public Class Direct3D
        Implements IDisposable

        ' Only single sampling is reported as supported, so callers settle on no multisampling.
        Public Function CheckDeviceMultisampleType(ByVal Adapter As Integer, ByVal DeviceType As DeviceType, ByVal SurfaceFormat As Format, ByVal Windowed As Boolean, ByVal Type As MultisampleType) As Boolean
            Return Type = MultisampleType.None
        End Function

        ''' <summary>
        ''' Disposing does nothing in this stub, whereas SlimDX releases the underlying Direct3D
        ''' object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PresentParameters
        Public Property BackBufferWidth As Integer = 640
        Public Property BackBufferHeight As Integer = 480
        Public Property BackBufferFormat As Format = Format.X8R8G8B8
        Public Property Windowed As Boolean = True
        Public Property Multisample As MultisampleType = MultisampleType.None
        Public Property MultisampleQuality As Integer
        Public Property EnableAutoDepthStencil As Boolean = True
        Public Property AutoDepthStencilFormat As Format = Format.D24X8
    End Class

    Public Structure Light
        Public Type As LightType
        Public Diffuse As Color4
        Public Ambient As Color4
        Public Specular As Color4
        Public Direction As Vector3
    End Structure

    ' Keeps every state, transform, light and target it is given; draws nothing.
    Public Class Device
        Implements IDisposable

        Private ReadOnly RenderStates As New Dictionary(Of RenderState, Integer)
        Private ReadOnly TextureStageStates As New Dictionary(Of KeyValuePair(Of Integer, TextureStage), Integer)
        Private ReadOnly SamplerStates As New Dictionary(Of KeyValuePair(Of Integer, SamplerState), Integer)
        Private ReadOnly Transforms As New Dictionary(Of TransformState, Matrix)
        Private ReadOnly Lights As New Dictionary(Of Integer, Light)
        Private ReadOnly EnabledLights As New HashSet(Of Integer)
        Private ReadOnly RenderTargets As New Dictionary(Of Integer, Surface)
        Private ReadOnly Textures As New Dictionary(Of Integer, Texture)
        Private ReadOnly StreamSources As New Dictionary(Of Integer, VertexBuffer)
        Private InScene As Boolean

        Public Property DepthStencilSurface As Surface
        Public Property VertexDeclaration As VertexDeclaration
        Public Property Indices As IndexBuffer

        Public Sub New(ByVal Direct3D As Direct3D, ByVal Adapter As Integer, ByVal DeviceType As DeviceType, ByVal ControlHandle As IntPtr, ByVal CreateFlags As CreateFlags, ByVal PresentParameters As PresentParameters)
            ' The adapter, device type, window handle and creation flags are ignored here, while
            ' Direct3D creates the device for that adapter and window.
            Reset(PresentParameters)
        End Sub

        ' As in Direct3D, a reset drops all states and makes a new back buffer and depth buffer.
        Public Sub Reset(ByVal PresentParameters As PresentParameters)
            RenderStates.Clear() : TextureStageStates.Clear() : SamplerStates.Clear() : Transforms.Clear()
            Lights.Clear() : EnabledLights.Clear() : RenderTargets.Clear() : Textures.Clear() : StreamSources.Clear() : Indices = Nothing
            Dim Width As Integer = Math.Max(1, PresentParameters.BackBufferWidth), Height As Integer = Math.Max(1, PresentParameters.BackBufferHeight)
            RenderTargets(0) = Surface.CreateRenderTarget(Me, Width, Height, PresentParameters.BackBufferFormat, PresentParameters.Multisample, PresentParameters.MultisampleQuality, False)
            DepthStencilSurface = If(PresentParameters.EnableAutoDepthStencil, Surface.CreateDepthStencil(Me, Width, Height, PresentParameters.AutoDepthStencilFormat, PresentParameters.Multisample, PresentParameters.MultisampleQuality, True), Nothing)
        End Sub

        Private Shared Function Lookup(Of TKey, TValue)(ByVal Table As Dictionary(Of TKey, TValue), ByVal Key As TKey, ByVal Fallback As TValue) As TValue
            Dim Value As TValue = Nothing
            Return If(Table.TryGetValue(Key, Value), Value, Fallback)
        End Function

        Public Sub SetRenderState(ByVal State As RenderState, ByVal Value As Boolean)
            RenderStates(State) = If(Value, 1, 0)
        End Sub

        Public Sub SetRenderState(ByVal State As RenderState, ByVal Value As Integer)
            RenderStates(State) = Value
        End Sub

        Public Sub SetTextureStageState(ByVal Stage As Integer, ByVal State As TextureStage, ByVal Value As Integer)
            TextureStageStates(New KeyValuePair(Of Integer, TextureStage)(Stage, State)) = Value
        End Sub

        Public Sub SetSamplerState(ByVal Sampler As Integer, ByVal State As SamplerState, ByVal Value As Integer)
            SamplerStates(New KeyValuePair(Of Integer, SamplerState)(Sampler, State)) = Value
        End Sub

        Public Sub SetTransform(ByVal State As TransformState, ByVal Value As Matrix)
            Transforms(State) = Value
        End Sub

        Public Function GetTransform(ByVal State As TransformState) As Matrix
            Return Lookup(Transforms, State, Matrix.Identity)
        End Function

        Public Sub SetTexture(ByVal Sampler As Integer, ByVal Texture As Texture)
            Textures(Sampler) = Texture
        End Sub

        ''' <summary>
        ''' The offset and stride are dropped and only the buffer is kept, unlike Direct3D, which
        ''' uses both when drawing.
        ''' </summary>
        Public Sub SetStreamSource(ByVal Stream As Integer, ByVal Buffer As VertexBuffer, ByVal OffsetInBytes As Integer, ByVal Stride As Integer)
            StreamSources(Stream) = Buffer
        End Sub

        Public Sub SetLight(ByVal Index As Integer, ByVal Light As Light)
            Lights(Index) = Light
        End Sub

        Public Sub EnableLight(ByVal Index As Integer, ByVal Enable As Boolean)
            If Enable Then EnabledLights.Add(Index) Else EnabledLights.Remove(Index)
        End Sub

        Public Sub SetRenderTarget(ByVal Index As Integer, ByVal Target As Surface)
            RenderTargets(Index) = Target
        End Sub

        Public Function GetRenderTarget(ByVal Index As Integer) As Surface
            Return Lookup(RenderTargets, Index, Nothing)
        End Function

        ' Clearing the target fills render target 0 with the colour; depth and stencil hold no data.
        Public Sub Clear(ByVal Flags As ClearFlags, ByVal Color As Integer, ByVal ZDepth As Single, ByVal Stencil As Integer)
            Dim Target As Surface = GetRenderTarget(0)
            If (Flags And ClearFlags.Target) <> 0 AndAlso Target IsNot Nothing Then Target.Fill(Color)
        End Sub

        Public Sub StretchRectangle(ByVal Source As Surface, ByVal SourceRectangle As Rectangle, ByVal Destination As Surface, ByVal DestinationRectangle As Rectangle, ByVal Filter As TextureFilter)
            Destination.CopyFrom(Source, SourceRectangle, DestinationRectangle)
        End Sub

        Public Sub BeginScene()
            If InScene Then Throw New InvalidOperationException("BeginScene called twice without EndScene.")
            InScene = True
        End Sub

        Public Sub EndScene()
            If Not InScene Then Throw New InvalidOperationException("EndScene called without BeginScene.")
            InScene = False
        End Sub

        ' As in Direct3D, drawing is only taken between BeginScene and EndScene.
        Public Sub DrawUserPrimitives(Of T As Structure)(ByVal PrimitiveType As PrimitiveType, ByVal PrimitiveCount As Integer, ByVal Data As T())
            If Not InScene Then Throw New InvalidOperationException("Drawing outside BeginScene and EndScene.")
            ' This check assumes three vertices per primitive whatever the primitive type. A line
            ' list of N lines with 2N vertices, valid in Direct3D, throws here.
            If Data Is Nothing OrElse Data.Length < PrimitiveCount * 3 Then Throw New ArgumentException("Too few vertices for the triangle list.", NameOf(Data))
        End Sub

        ' As in Direct3D, the indices drawn must lie in the index buffer set.
        Public Sub DrawIndexedPrimitives(ByVal PrimitiveType As PrimitiveType, ByVal BaseVertexIndex As Integer, ByVal MinimumVertexIndex As Integer, ByVal NumberOfVertices As Integer, ByVal StartIndex As Integer, ByVal PrimitiveCount As Integer)
            If Not InScene Then Throw New InvalidOperationException("Drawing outside BeginScene and EndScene.")
            If Lookup(StreamSources, 0, Nothing) Is Nothing OrElse Indices Is Nothing Then Throw New InvalidOperationException("No vertex or index buffer is set.")
            Dim IndexCount As Integer = If(PrimitiveType = PrimitiveType.TriangleStrip, PrimitiveCount + 2, If(PrimitiveType = PrimitiveType.LineList, PrimitiveCount * 2, PrimitiveCount * 3))
            If (StartIndex + IndexCount) * If(Indices.SixteenBit, 2, 4) > Indices.Data.Length Then Throw New ArgumentException("The primitives run past the index buffer.")
        End Sub

        ''' <summary>
        ''' Present shows nothing in this stub, unlike Direct3D, which puts the back buffer on the
        ''' window.
        ''' </summary>
        Public Sub Present()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
