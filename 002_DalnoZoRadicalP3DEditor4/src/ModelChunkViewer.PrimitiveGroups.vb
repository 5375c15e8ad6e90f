Imports System.Runtime.InteropServices
Imports SlimDX
Imports SlimDX.Direct3D9

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

#Region "Primitive Groups"
    ''' <summary>
    ''' Builds the vertex and index buffers of a primitive group (any IOldPrimGroupChunk) and
    ''' caches them under the chunk; a group without positions has nothing to draw and gives
    ''' Nothing. Lists shorter than the positions leave the rest of the vertices at their defaults.
    ''' </summary>
    Private Function CreatePrimitiveGroupBuffers(ByVal OldPrimGroupChunk As Pure3D.Chunk) As PrimitiveGroup
        Dim PrimGroup As Pure3D.IOldPrimGroupChunk = OldPrimGroupChunk
        Dim Positions As Pure3D.PositionListChunk = PrimGroup.GetPositionList()
        If Positions Is Nothing OrElse Positions.Positions.Length = 0 Then Return Nothing

        Output("Creating primitive group...")
        EnsureHandleCreated()

        Dim Normals As Pure3D.NormalListChunk = PrimGroup.GetNormalList()
        Dim Colours As Pure3D.ColourListChunk = PrimGroup.GetColourList()
        Dim UVs As Pure3D.UVListChunk = PrimGroup.GetUVLists().FirstOrDefault()
        Dim Vertices(Positions.Positions.Length - 1) As OldPrimGroupVertex
        For I As Integer = 0 To Vertices.Length - 1
            ' Colour2 is the vertex colour's alpha on white, drawn when vertex colours are off.
            Dim Colour As Color = If(Colours IsNot Nothing AndAlso I < Colours.Colours.Length, Colours.Colours(I), Color.White)
            Vertices(I).Position = Positions.Positions(I)
            If Normals IsNot Nothing AndAlso I < Normals.Normals.Length Then Vertices(I).Normal = Normals.Normals(I)
            If UVs IsNot Nothing AndAlso I < UVs.UVs.Length Then Vertices(I).UV = UVs.UVs(I)
            Vertices(I).Colour = Colour.ToArgb()
            Vertices(I).Colour2 = Color.FromArgb(Colour.A, Color.White).ToArgb()
        Next

        ' Without an index list the vertices are drawn in order.
        Dim IndexList As Pure3D.Chunk = PrimGroup.GetIndexList()
        Dim Indices As UInteger()
        If IndexList Is Nothing Then
            Indices = Enumerable.Range(0, Vertices.Length).Select(Function(I) CUInt(I)).ToArray()
        ElseIf TypeOf IndexList Is Pure3D.IndexListChunk Then
            Indices = DirectCast(IndexList, Pure3D.IndexListChunk).Indices
        Else
            Indices = Enumerable.Range(0, CInt(PrimGroup.NumIndices)).Select(Function(I) DirectCast(IndexList, Pure3D.IIndexListChunk).GetIndexAt(I)).ToArray()
        End If

        Dim PrimitiveGroup As New PrimitiveGroup With {.VertexCount = Vertices.Length}
        Select Case PrimGroup.PrimitiveType
            Case Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip
                PrimitiveGroup.PrimitiveType = PrimitiveType.TriangleStrip : PrimitiveGroup.PrimitiveCount = Math.Max(Indices.Length - 2, 0)
            Case Pure3D.OldPrimGroupChunk.PrimitiveTypes.LineList
                PrimitiveGroup.PrimitiveType = PrimitiveType.LineList : PrimitiveGroup.PrimitiveCount = Indices.Length \ 2
            Case Else
                PrimitiveGroup.PrimitiveType = PrimitiveType.TriangleList : PrimitiveGroup.PrimitiveCount = Indices.Length \ 3
        End Select

        Dim VertexSize As Integer = Marshal.SizeOf(GetType(OldPrimGroupVertex))
        PrimitiveGroup.VertexBuffer = New VertexBuffer(D3DDevice, Vertices.Length * VertexSize, Usage.WriteOnly, VertexFormat.None, Pool.Managed)
        PrimitiveGroup.VertexBuffer.Lock(0, 0, LockFlags.None).WriteRange(Vertices)
        PrimitiveGroup.VertexBuffer.Unlock()
        If Indices.Length > 0 Then
            PrimitiveGroup.IndexBuffer = New IndexBuffer(D3DDevice, Indices.Length * 4, Usage.WriteOnly, Pool.Managed, False)
            PrimitiveGroup.IndexBuffer.Lock(0, 0, LockFlags.None).WriteRange(Indices)
            PrimitiveGroup.IndexBuffer.Unlock()
        End If

        UpdatePrimitiveGroupShader(OldPrimGroupChunk, PrimitiveGroup)
        PrimitiveGroups.Add(OldPrimGroupChunk, PrimitiveGroup)
        OutputPrimitiveGroupCount()
        Return PrimitiveGroup
    End Function

    Public Function GetPrimitiveGroup(ByVal OldPrimGroupChunk As Pure3D.Chunk, ByVal Create As Boolean) As PrimitiveGroup
        Dim CurrentPrimitiveGroup As PrimitiveGroup = Nothing
        If PrimitiveGroups.TryGetValue(OldPrimGroupChunk, CurrentPrimitiveGroup) Then Return CurrentPrimitiveGroup
        Return If(Create, CreatePrimitiveGroupBuffers(OldPrimGroupChunk), Nothing)
    End Function

    ''' <summary>
    ''' Releases the group's buffers; they are built again when it is next drawn.
    ''' </summary>
    Public Sub DeletePrimitiveGroup(ByVal OldPrimGroupChunk As Pure3D.Chunk)
        Dim CurrentPrimitiveGroup As PrimitiveGroup = GetPrimitiveGroup(OldPrimGroupChunk, False)
        If CurrentPrimitiveGroup Is Nothing Then Return

        Output("Deleting primitive group...")

        CurrentPrimitiveGroup.Dispose()
        PrimitiveGroups.Remove(OldPrimGroupChunk)
    End Sub

    ''' <summary>
    ''' Deletes the groups of the chunk and everything inside it; True when it held any.
    ''' </summary>
    Public Function DeletePrimitiveGroups(ByVal Chunk As Pure3D.Chunk) As Boolean
        Dim Deleted As Boolean = False
        For Each C As Pure3D.Chunk In Chunk.Children
            If DeletePrimitiveGroups(C) Then Deleted = True
        Next
        If GetType(Pure3D.IOldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            DeletePrimitiveGroup(Chunk)
            Deleted = True
        End If
        Return Deleted
    End Function

    ''' <summary>
    ''' Passing Nothing for Files deletes every group; otherwise those of the files' chunks.
    ''' </summary>
    Public Sub DeleteAllPrimitiveGroups(ByVal Files() As MainWindow.LoadedFile)
        Output("Deleting all primitive groups" & If(Files Is Nothing, "", " in " & Files.Length & " file" & If(Files.Length = 1, "", "s")) & "...")
        For Each OldPrimGroupChunk As Pure3D.Chunk In PrimitiveGroups.Keys.ToArray()
            If Files Is Nothing OrElse Files.Contains(CType(OldPrimGroupChunk.File.Tag, MainWindow.LoadedFile)) Then
                PrimitiveGroups(OldPrimGroupChunk).Dispose()
                PrimitiveGroups.Remove(OldPrimGroupChunk)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Meshes and props hold the chunks they draw, so they are built again; like the other list
    ''' changes, this waits while updating or not current.
    ''' </summary>
    Public Sub OnPrimitiveGroupListChanged()
        PrimitiveGroupListChanged = True
        If IsUpdatingOrNotCurrent() Then Return

        Output("Primitive group list may have changed.")
        OutputPrimitiveGroupCount()
        UpdateEntities()
        Process()

        PrimitiveGroupListChanged = False
    End Sub

    Public Sub OnGroundCollisionChanged()
        GroundCollisionChanged = True
        If IsUpdatingOrNotCurrent() Then Return
        UpdateEntities()
        Process()
        GroundCollisionChanged = False
    End Sub

    ''' <summary>
    ''' Collision shapes are placed when the entities are built, so they are built again.
    ''' </summary>
    Public Sub OnCollisionChanged()
        CollisionChanged = True
        If IsUpdatingOrNotCurrent() Then Return
        UpdateEntities()
        Process()
        CollisionChanged = False
    End Sub
#End Region

#Region "Rendering Primitive Groups"
    ''' <summary>
    ''' Draws every primitive group of a mesh (any IMeshChunk). Skin is True for a version 3 skin;
    ''' its vertices are drawn as stored, in the skin's rest pose, as a mesh's are.
    ''' </summary>
    Public Sub RenderPrimitiveGroups(ByVal Chunk As Pure3D.Chunk, ByVal RenderMode As RenderMode, ByVal Skin As Boolean, ByVal ShaderChunk As Pure3D.ShaderChunk)
        For Each OldPrimGroupChunk As Pure3D.Chunk In CType(Chunk, Pure3D.IMeshChunk).GetOldPrimGroups()
            RenderPrimitiveGroup(OldPrimGroupChunk, RenderMode, Skin, ShaderChunk)
        Next
    End Sub

    ''' <summary>
    ''' Draws one primitive group with ShaderChunk, or with its own shader when that is Nothing,
    ''' under the World transform already set.
    ''' </summary>
    Public Sub RenderPrimitiveGroup(ByVal OldPrimGroupChunk As Pure3D.Chunk, ByVal RenderMode As RenderMode, ByVal Skin As Boolean, ByVal ShaderChunk As Pure3D.ShaderChunk)
        Dim PrimitiveGroup As PrimitiveGroup = GetPrimitiveGroup(OldPrimGroupChunk, True)
        If PrimitiveGroup Is Nothing OrElse PrimitiveGroup.IndexBuffer Is Nothing OrElse PrimitiveGroup.PrimitiveCount <= 0 Then Return
        If ShaderChunk Is Nothing Then ShaderChunk = PrimitiveGroup.Shader

        SetShaderStates(If(ShaderChunk Is Nothing, Nothing, GetShader(ShaderChunk, True)), RenderMode)
        D3DDevice.SetStreamSource(0, PrimitiveGroup.VertexBuffer, 0, Marshal.SizeOf(GetType(OldPrimGroupVertex)))
        D3DDevice.Indices = PrimitiveGroup.IndexBuffer
        D3DDevice.DrawIndexedPrimitives(PrimitiveGroup.PrimitiveType, 0, 0, PrimitiveGroup.VertexCount, 0, PrimitiveGroup.PrimitiveCount)
        Triangles += PrimitiveGroup.PrimitiveCount
    End Sub

    ''' <summary>
    ''' Stage 0 gives the diffuse colour times the vertex colour, stage 1 multiplies in the texture
    ''' and stage 2 adds the environment map scaled by the environment colour. In Alpha mode each
    ''' stage passes on alpha in place of colour, and blending adds up coverage, so the frame holds
    ''' the image's opacity. Without a shader the group is drawn lit and white.
    ''' </summary>
    Private Sub SetShaderStates(ByVal Shader As Shader, ByVal RenderMode As RenderMode)
        Dim Diffuse As Color = If(Shader IsNot Nothing AndAlso (ShaderPreview OrElse DiffuseToolStripMenuItem.Checked), Shader.Diffuse, Color.White)
        Dim Texture As Pure3D.TextureChunk = Nothing
        If Shader IsNot Nothing AndAlso (ShaderPreview OrElse TexturesToolStripMenuItem.Checked) Then Texture = If(DamagedToolStripMenuItem.Checked, Shader.DamageTexture, Shader.Texture)
        Dim D3DTexture As Texture = Nothing
        If Texture IsNot Nothing Then GetD3DTexture(Texture, True, D3DTexture)
        Dim ReflectionTexture As Texture = Nothing
        If D3DTexture IsNot Nothing AndAlso Shader.ReflectionTexture IsNot Nothing AndAlso (ShaderPreview OrElse ShininessToolStripMenuItem.Checked) Then GetD3DTexture(Shader.ReflectionTexture, True, ReflectionTexture)
        Dim Replicate As TextureArgument = If(RenderMode = RenderMode.Alpha, TextureArgument.AlphaReplicate, 0)

        D3DDevice.SetRenderState(RenderState.Lighting, RenderMode <> RenderMode.Alpha AndAlso (ShaderPreview OrElse LightingToolStripMenuItem.Checked) AndAlso (Shader Is Nothing OrElse Shader.Lit))
        D3DDevice.SetRenderState(RenderState.CullMode, If(BackfacesToolStripMenuItem.Checked OrElse (Shader IsNot Nothing AndAlso Shader.TwoSided), Cull.None, Cull.Counterclockwise))
        D3DDevice.SetRenderState(RenderState.AlphaTestEnable, Shader IsNot Nothing AndAlso Shader.AlphaTest)
        D3DDevice.SetRenderState(RenderState.AlphaFunc, Compare.GreaterEqual)
        D3DDevice.SetRenderState(RenderState.AlphaRef, 128)

        Dim BlendMode As Pure3D.BlendModes = If(Shader Is Nothing, Pure3D.BlendModes.None, Shader.BlendMode)
        If BlendMode = Pure3D.BlendModes.None AndAlso Diffuse.A < 255 Then BlendMode = Pure3D.BlendModes.Alpha
        D3DDevice.SetRenderState(RenderState.AlphaBlendEnable, BlendMode <> Pure3D.BlendModes.None)
        D3DDevice.SetRenderState(RenderState.BlendOperation, If(BlendMode = Pure3D.BlendModes.Subtractive AndAlso RenderMode <> RenderMode.Alpha, BlendOperation.ReverseSubtract, BlendOperation.Add))
        If RenderMode = RenderMode.Alpha Then
            ' Additive and subtractive layers add no coverage.
            D3DDevice.SetRenderState(RenderState.SourceBlend, If(BlendMode = Pure3D.BlendModes.Alpha, Blend.One, Blend.Zero))
            D3DDevice.SetRenderState(RenderState.DestinationBlend, If(BlendMode = Pure3D.BlendModes.Alpha, Blend.InverseSourceAlpha, Blend.One))
        Else
            D3DDevice.SetRenderState(RenderState.SourceBlend, Blend.SourceAlpha)
            D3DDevice.SetRenderState(RenderState.DestinationBlend, If(BlendMode = Pure3D.BlendModes.Alpha, Blend.InverseSourceAlpha, Blend.One))
        End If

        D3DDevice.SetRenderState(RenderState.TextureFactor, Diffuse.ToArgb())
        D3DDevice.SetTextureStageState(0, TextureStage.ColorOperation, TextureOperation.Modulate)
        D3DDevice.SetTextureStageState(0, TextureStage.ColorArg1, TextureArgument.TFactor Or Replicate)
        D3DDevice.SetTextureStageState(0, TextureStage.ColorArg2, TextureArgument.Diffuse Or Replicate)
        D3DDevice.SetTextureStageState(0, TextureStage.AlphaOperation, TextureOperation.Modulate)
        D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg1, TextureArgument.TFactor)
        D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg2, TextureArgument.Diffuse)

        D3DDevice.SetTexture(1, D3DTexture)
        If D3DTexture Is Nothing Then
            D3DDevice.SetTextureStageState(1, TextureStage.ColorOperation, TextureOperation.Disable)
            D3DDevice.SetTextureStageState(1, TextureStage.AlphaOperation, TextureOperation.Disable)
        Else
            Dim Filter As TextureFilter = If(Shader.FilterMode = Pure3D.FilterModes.NearestNeighbour OrElse Shader.FilterMode = Pure3D.FilterModes.NearestNeighbourMipNearestNeighbour, TextureFilter.Point, TextureFilter.Linear)
            Dim Address As TextureAddress = If(Shader.UVMode = Pure3D.UVModes.Clamp, TextureAddress.Clamp, TextureAddress.Wrap)
            D3DDevice.SetSamplerState(1, SamplerState.MinFilter, Filter) : D3DDevice.SetSamplerState(1, SamplerState.MagFilter, Filter)
            D3DDevice.SetSamplerState(1, SamplerState.AddressU, Address) : D3DDevice.SetSamplerState(1, SamplerState.AddressV, Address)
            D3DDevice.SetTextureStageState(1, TextureStage.ColorOperation, TextureOperation.Modulate)
            D3DDevice.SetTextureStageState(1, TextureStage.ColorArg1, TextureArgument.Texture Or Replicate)
            D3DDevice.SetTextureStageState(1, TextureStage.ColorArg2, TextureArgument.Current)
            D3DDevice.SetTextureStageState(1, TextureStage.AlphaOperation, TextureOperation.Modulate)
            D3DDevice.SetTextureStageState(1, TextureStage.AlphaArg1, TextureArgument.Texture)
            D3DDevice.SetTextureStageState(1, TextureStage.AlphaArg2, TextureArgument.Current)
        End If

        D3DDevice.SetTexture(2, ReflectionTexture)
        If ReflectionTexture Is Nothing OrElse RenderMode = RenderMode.Alpha Then
            D3DDevice.SetTextureStageState(2, TextureStage.ColorOperation, TextureOperation.Disable)
        Else
            D3DDevice.SetTextureStageState(2, TextureStage.TexCoordIndex, TextureCoordinateIndex.CameraSpaceReflectionVector)
            D3DDevice.SetTextureStageState(2, TextureStage.Constant, Shader.EnvironmentColour.ToArgb())
            D3DDevice.SetTextureStageState(2, TextureStage.ColorOperation, TextureOperation.MultiplyAdd)
            D3DDevice.SetTextureStageState(2, TextureStage.ColorArg0, TextureArgument.Current)
            D3DDevice.SetTextureStageState(2, TextureStage.ColorArg1, TextureArgument.Texture)
            D3DDevice.SetTextureStageState(2, TextureStage.ColorArg2, TextureArgument.Constant)
        End If
        D3DDevice.SetTextureStageState(2, TextureStage.AlphaOperation, TextureOperation.Disable)
    End Sub
#End Region

End Class
