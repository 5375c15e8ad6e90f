' Draws a ground collision chunk as flat-coloured triangles, with the colour picked by the chunk's
' surface type. Render reads the chunk's index and position lists and sets the lighting, blending
' and texture-stage state. It then builds one vertex per index with a per-triangle normal, draws a
' triangle list, and adds to the viewer's triangle count. Drawing happens only in the pass whose
' Joints flag matches JointPosition. GetMatrix returns identity, the same world transform Render
' sets.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Pure3D.Chunks
Imports SlimDX
Imports SlimDX.Direct3D9
Imports System.Math, System.Drawing, System.Drawing.Imaging, System.Runtime.InteropServices, System.Text.RegularExpressions

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

#Region " Props "
    Partial Public Class GroundCollisionProp2
        Inherits Prop

        Public Overrides Sub Render(ByVal ViewProj As Matrix, ByVal RenderMode As RenderMode, ByVal Joints As Boolean, ByVal Shader As ShaderChunk)
            ' The prop draws only in the pass whose Joints flag equals JointPosition and skips the
            ' other pass.
            If Joints <> JointPosition Then Exit Sub

            Dim IndexList As IndexListChunk = GroundCollision.GetChildOfType(Of IndexListChunk)(Chunk.Types.IndexList, False)
            If IndexList Is Nothing Then Exit Sub

            Dim PositionList As PositionListChunk = GroundCollision.GetChildOfType(Of PositionListChunk)(Chunk.Types.PositionList, False)
            If PositionList Is Nothing Then Exit Sub

            ' An empty index list draws nothing and leaves the device state unchanged.
            If IndexList.Indices.Count <= 0 Then Exit Sub

            ModelChunkViewer.D3DDevice.SetTransform(TransformState.World, Matrix.Identity)
            Dim TintColour As Color = Color.FromArgb(255, 255, 255, 255)
            ' Lighting is on only outside Alpha mode, and only when shader preview or the lighting
            ' menu item is on.
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.Lighting, RenderMode <> RenderMode.Alpha AndAlso (ModelChunkViewer.ShaderPreview OrElse ModelChunkViewer.LightingToolStripMenuItem.Checked))
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaTestEnable, False)
            ' With the opaque white tint above, blending is switched off; an alpha below 255 would
            ' select source-alpha blending.
            If TintColour.A < 255 Then
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.SourceBlend, Blend.SourceAlpha)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.DestinationBlend, Blend.InverseSourceAlpha)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.BlendOperation, BlendOperation.Add)
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaBlendEnable, True)
            Else
                ModelChunkViewer.D3DDevice.SetRenderState(RenderState.AlphaBlendEnable, False)
            End If
            ' Each channel is divided by 255 and multiplied back, so the factor equals the tint;
            ' for example, A=255 stays 255.
            ModelChunkViewer.D3DDevice.SetRenderState(RenderState.TextureFactor, Color.FromArgb(CByte((TintColour.A / 255.0R) * 255.0R), CByte((TintColour.R / 255.0R) * 255.0R), CByte((TintColour.G / 255.0R) * 255.0R), CByte((TintColour.B / 255.0R) * 255.0R)).ToArgb)
            ' Stage 0 multiplies the tint factor by the vertex diffuse colour and alpha, and stage
            ' 1 is disabled, so with a white tint the output is the vertex colour.
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorOperation, TextureOperation.Modulate)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorArg1, TextureArgument.TFactor)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.ColorArg2, TextureArgument.Diffuse)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaOperation, TextureOperation.Modulate)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg1, TextureArgument.TFactor)
            ModelChunkViewer.D3DDevice.SetTextureStageState(0, TextureStage.AlphaArg2, TextureArgument.Diffuse)
            ModelChunkViewer.D3DDevice.SetTextureStageState(1, TextureStage.ColorOperation, TextureOperation.Disable)
            ModelChunkViewer.D3DDevice.SetTextureStageState(1, TextureStage.AlphaOperation, TextureOperation.Disable)

            ' Vertices are not shared: each index gets its own vertex, and only whole triangles
            ' are filled.
            Dim Vertices(IndexList.Indices.Count - 1) As OldPrimGroupVertex

            Dim Normal As Vector3

            ' Leftover indices that do not fill a triangle are not drawn, as below.
            For VertexIdx As Integer = 0 To IndexList.Indices.Count \ 3 * 3 - 1
                ' The loop ends at the last whole triangle; for example, 7 indices run 0 to 5. Any
                ' out-of-range index returns before the draw call, so nothing is drawn.
                If VertexIdx >= IndexList.Indices.Length Then Return
                If IndexList.Indices(VertexIdx) >= PositionList.Positions.Length Then Return
                ' The normal is computed at each triangle's first vertex and reused for the next
                ' two, giving flat shading; indices +1 and +2 are checked first so the lookup
                ' stays in bounds.
                If VertexIdx Mod 3 = 0 Then
                    If IndexList.Indices(VertexIdx + 1) >= PositionList.Positions.Length OrElse IndexList.Indices(VertexIdx + 2) >= PositionList.Positions.Length Then Return
                    Normal = Util.GetTriangleNormal(PositionList.Positions(IndexList.Indices(VertexIdx)), PositionList.Positions(IndexList.Indices(VertexIdx + 1)), PositionList.Positions(IndexList.Indices(VertexIdx + 2)))
                End If
                Vertices(VertexIdx).Position = PositionList.Positions(IndexList.Indices(VertexIdx))
                Vertices(VertexIdx).Normal = Normal
                Dim clr As Color
                ' The surface type is chunk-wide, so every vertex gets the same colour: 0 gray, 1
                ' green, 2 brown, 3 blue, anything else white.
                Select Case GroundCollision.SurfaceType
                    Case 0 : clr = Color.Gray
                    Case 1 : clr = Color.Green
                    Case 2 : clr = Color.Brown
                    Case 3 : clr = Color.Blue
                    Case Else : clr = Color.White
                End Select
                Vertices(VertexIdx).Colour = clr.ToArgb
                Vertices(VertexIdx).Colour2 = clr.ToArgb
                ' UV is zeroed because no texture stage samples a texture.
                Vertices(VertexIdx).UV.X = 0
                Vertices(VertexIdx).UV.Y = 0
            Next

            ' Primitive count is Count \ 3; for example, 7 indices draw 2 triangles from the first
            ' 6 vertices.
            ModelChunkViewer.D3DDevice.DrawUserPrimitives(Of OldPrimGroupVertex)(PrimitiveType.TriangleList, IndexList.Indices.Count \ 3, Vertices)
            ' Adds to the viewer's running triangle total.
            ModelChunkViewer.Triangles += IndexList.Indices.Count \ 3
        End Sub

        Public Overrides Function GetMatrix() As Matrix
            Return Matrix.Identity
        End Function
    End Class
#End Region

End Class
