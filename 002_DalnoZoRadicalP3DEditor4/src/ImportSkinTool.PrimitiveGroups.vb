Partial Friend Class ImportSkinTool
    ''' <summary>
    ''' Builds one triangle-list old prim group from PrimitiveGroup and appends it to SkinChunk,
    ''' as ImportModelXMLTool.AddPrimitiveGroup does for a model: positions, normals, UVs, each
    ''' vertex's matrices as positions in the group's MatrixPalette, weights only when some vertex
    ''' has more than one matrix, the palette, and an index list unless the triangles use the
    ''' vertices 0, 1, 2, 3... in order.
    ''' </summary>
    Private Shared Sub AddPrimitiveGroup(ByVal SkinChunk As Pure3D.SkinChunk, ByVal Shader As Skin2.Shader, ByVal PrimitiveGroup As Skin2.Shader.PrimitiveGroup)
        Dim File As Pure3D.File = SkinChunk.File
        Dim Vertices As List(Of Skin.Mesh.Shader.Vertex) = PrimitiveGroup.Vertices
        Dim PrimGroupChunk As New Pure3D.OldPrimGroupChunk(File, 0, If(Shader.Shader Is Nothing, "", Shader.Shader.Name), Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList)
        PrimGroupChunk.NumVertices = CUInt(Vertices.Count)
        PrimGroupChunk.NumIndices = CUInt(PrimitiveGroup.Primitives.Count) * 3UI
        PrimGroupChunk.NumMatrices = CUInt(PrimitiveGroup.MatrixPalette.Count)
        ' Unused matrix slots take palette position 0 and weight 0; the fourth weight is not kept.
        Dim Slot As Func(Of Skin.Mesh.Shader.Vertex, Integer, Integer) = Function(Vertex, I) If(I < Vertex.Matrices.Count, PrimitiveGroup.MatrixPalette.IndexOf(Vertex.Matrices(I).JointIndex), 0)
        Dim Weight As Func(Of Skin.Mesh.Shader.Vertex, Integer, Single) = Function(Vertex, I) If(I < Vertex.Matrices.Count, Vertex.Matrices(I).Weight, 0)
        Dim Indices As UInteger() = PrimitiveGroup.Primitives.SelectMany(Function(Primitive) {Primitive.Vertex1, Primitive.Vertex2, Primitive.Vertex3}).Select(Function(Vertex) CUInt(Vertices.IndexOf(Vertex))).ToArray()

        Call New Pure3D.PositionListChunk(File, Vertices.Select(Function(Vertex) Vertex.Position).ToArray()).Add(PrimGroupChunk)
        Call New Pure3D.NormalListChunk(File, Vertices.Select(Function(Vertex) Vertex.Normal).ToArray()).Add(PrimGroupChunk)
        Call New Pure3D.UVListChunk(File, 0, Vertices.Select(Function(Vertex) Vertex.UV).ToArray()).Add(PrimGroupChunk)
        Call New Pure3D.MatrixListChunk(File, Vertices.Select(Function(Vertex) Color.FromArgb(Slot(Vertex, 0), Slot(Vertex, 1), Slot(Vertex, 2), Slot(Vertex, 3))).ToArray()).Add(PrimGroupChunk)
        If Vertices.Any(Function(Vertex) Vertex.Matrices.Count > 1) Then Call New Pure3D.WeightListChunk(File, Vertices.Select(Function(Vertex) New SlimDX.Vector3(Weight(Vertex, 0), Weight(Vertex, 1), Weight(Vertex, 2))).ToArray()).Add(PrimGroupChunk)
        Call New Pure3D.MatrixPaletteChunk(File, PrimitiveGroup.MatrixPalette.ToArray()).Add(PrimGroupChunk)
        If Indices.Length <> Vertices.Count OrElse Indices.Where(Function(Index, I) Index <> I).Any() Then Call New Pure3D.IndexListChunk(File, Indices).Add(PrimGroupChunk)
        PrimGroupChunk.Add(SkinChunk, -1, Pure3D.ChangeReasons.Create)
    End Sub
End Class
