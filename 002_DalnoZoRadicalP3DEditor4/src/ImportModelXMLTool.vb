''' <summary>
''' Imports a model XML file into a selected mesh, skin or shadow mesh chunk and replaces its
''' geometry. OnClick asks for the file, loads it and passes it to Read. Read parses it through
''' Model2, groups it into Model3 shaders and primitive groups, and removes old geometry children
''' only after parsing and warnings have passed. For ordinary meshes, AddPrimitiveGroup turns each
''' primitive group into a prim group chunk with list chunks for the vertex data present. For shadow
''' meshes, SetShadowMesh writes positions, skin data and a topology of edge neighbours found by the
''' FindCommonPrimitive methods. If parsing, grouping or the neighbour search fails, the import
''' stops before the chunk is touched.
''' </summary>
Friend Class ImportModelXMLTool
    Implements MainWindow.ITool
#Region "ITool"
    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Import Model XML..."
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Skin
    End Function

    ''' <summary>
    ''' True for mesh or shadow mesh chunks, including subclasses, or for a static world mesh that
    ''' has a mesh child. AndAlso binds tighter than OrElse, so the child lookup applies only to the
    ''' static world case. Read relies on this and unwraps the static world mesh to that same child.
    ''' </summary>
    Public Shared Function CanRead(ByVal Chunk2 As Pure3D.Chunk) As Boolean
        Return GetType(Pure3D.MeshChunk).IsAssignableFrom(Chunk2.GetType) OrElse GetType(Pure3D.ShadowMeshChunk).IsAssignableFrom(Chunk2.GetType) OrElse Chunk2.Type = Pure3D.Chunk.Types.StaticWorldMesh AndAlso Chunk2.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh) IsNot Nothing
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' CanRead reads Chunk2's type, so an empty selection has to be rejected first.
        If Chunk2 Is Nothing Then Return False
        Return CanRead(Chunk2)
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    ''' <summary>
    ''' NonOld selects the newer prim group format, which also gets a vertex shader child and
    ''' bounding chunks. ChunkIndex is the insert position and is advanced after each insert, so
    ''' consecutive calls keep their order. At -1 it is passed to Add unchanged and is not advanced.
    ''' </summary>
    Public Shared Sub AddPrimitiveGroup(ByVal MeshChunk As Pure3D.MeshChunk, ByVal Shader As Model3.Shader, ByVal PrimitiveGroup As Model3.Shader.PrimitiveGroup, ByVal NonOld As Boolean, Optional ByRef ChunkIndex As Integer = -1)
        Dim Skin As Boolean = TypeOf MeshChunk Is Pure3D.SkinChunk
        Dim PrimGroupChunk As Pure3D.OldPrimGroupChunk
        If NonOld Then
            PrimGroupChunk = New Pure3D.PrimGroupChunk(MeshChunk.File, 0, If(Shader.VertexShader Is Nothing, "", Shader.VertexShader.Name), Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList, 0, 1, 0, 0)
        Else
            PrimGroupChunk = New Pure3D.OldPrimGroupChunk(MeshChunk.File, 0, If(Shader.VertexShader Is Nothing, "", Shader.VertexShader.Name), Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList)
        End If
        PrimGroupChunk.NumVertices = PrimitiveGroup.Vertices.Count
        ' Three indices per triangle, so 4 primitives give 12. The count is converted before the
        ' multiply, so the product is unsigned.
        PrimGroupChunk.NumIndices = CUInt(PrimitiveGroup.Primitives.Count) * 3UI
        PrimGroupChunk.NumMatrices = PrimitiveGroup.MatrixPalette.Count

        Dim Position(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector3
        Dim Normal(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector3
        Dim UV(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector2
        Dim UV2(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector2
        Dim UV3(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector2
        Dim UV4(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector2
        Dim Colour(0 To PrimitiveGroup.Vertices.Count - 1) As System.Drawing.Color
        ' Matrix and Weight stay Nothing for non-skin meshes and are only read under the same Skin
        ' test.
        Dim Matrix() As System.Drawing.Color = Nothing
        Dim Weight() As SlimDX.Vector3 = Nothing
        If Skin Then
            ReDim Matrix(0 To PrimitiveGroup.Vertices.Count - 1)
            ReDim Weight(0 To PrimitiveGroup.Vertices.Count - 1)
        End If
        ' Each Has flag turns true on the first vertex that carries that attribute. Vertices
        ' without it get zero (white for colour), so every list written still has exactly one
        ' entry per vertex.
        Dim MultiMatrix As Boolean = False, HasNormal As Boolean = False, IsHasColourSet As Boolean = False, IsHasUVSet As Boolean = False, ReindexedNeeded As Boolean = False, IsHasUV2Set As Boolean = False, IsHasUV3Set As Boolean = False, IsHasUV4Set As Boolean = False
        Dim MatrixPalette As UInt32() = PrimitiveGroup.MatrixPalette.ToArray
        Dim Index(0 To PrimitiveGroup.Primitives.Count * 3 - 1) As UInt32
        Dim i As Integer
        For i = 0 To PrimitiveGroup.Vertices.Count - 1
            Position(i) = PrimitiveGroup.Vertices(i).Position
            If PrimitiveGroup.Vertices(i).Normal.HasValue Then
                Normal(i) = PrimitiveGroup.Vertices(i).Normal.Value
                HasNormal = True
            Else
                Normal(i) = New SlimDX.Vector3(0, 0, 0)
            End If
            If PrimitiveGroup.Vertices(i).UV.HasValue Then
                UV(i) = PrimitiveGroup.Vertices(i).UV.Value
                IsHasUVSet = True
            Else
                UV(i) = New SlimDX.Vector2(0, 0)
            End If
            ' UV2 is taken only once a UV has been seen on this or an earlier vertex, and UV3 and
            ' UV4 chain on the previous set the same way. If no vertex has a UV, neither the UV
            ' nor the UV2 list is written, even when some vertices carry UV2.
            If IsHasUVSet AndAlso PrimitiveGroup.Vertices(i).UV2.HasValue Then
                UV2(i) = PrimitiveGroup.Vertices(i).UV2.Value
                IsHasUV2Set = True
            Else
                UV2(i) = New SlimDX.Vector2(0, 0)
            End If
            If IsHasUV2Set AndAlso PrimitiveGroup.Vertices(i).UV3.HasValue Then
                UV3(i) = PrimitiveGroup.Vertices(i).UV3.Value
                IsHasUV3Set = True
            Else
                UV3(i) = New SlimDX.Vector2(0, 0)
            End If
            If IsHasUV3Set AndAlso PrimitiveGroup.Vertices(i).UV4.HasValue Then
                UV4(i) = PrimitiveGroup.Vertices(i).UV4.Value
                IsHasUV4Set = True
            Else
                UV4(i) = New SlimDX.Vector2(0, 0)
            End If
            If PrimitiveGroup.Vertices(i).Colour.HasValue Then
                Colour(i) = PrimitiveGroup.Vertices(i).Colour.Value
                IsHasColourSet = True
            Else
                Colour(i) = System.Drawing.Color.White
            End If
            If Skin Then
                ' Joint indices are stored as positions in this group's matrix palette, packed
                ' into a colour as alpha, red, green, blue. A missing influence uses slot 0. A
                ' joint not in the palette gives -1, which FromArgb rejects with an exception, as
                ' it does any value above 255. Matrices(0) must exist for every skinned vertex.
                Dim M1 As Integer = PrimitiveGroup.MatrixPalette.IndexOf(PrimitiveGroup.Vertices(i).Matrices(0).JointIndex)
                Dim M2 As Integer = If(PrimitiveGroup.Vertices(i).Matrices.Count >= 2, PrimitiveGroup.MatrixPalette.IndexOf(PrimitiveGroup.Vertices(i).Matrices(1).JointIndex), 0)
                Dim M3 As Integer = If(PrimitiveGroup.Vertices(i).Matrices.Count >= 3, PrimitiveGroup.MatrixPalette.IndexOf(PrimitiveGroup.Vertices(i).Matrices(2).JointIndex), 0)
                Dim M4 As Integer = If(PrimitiveGroup.Vertices(i).Matrices.Count >= 4, PrimitiveGroup.MatrixPalette.IndexOf(PrimitiveGroup.Vertices(i).Matrices(3).JointIndex), 0)
                Matrix(i) = System.Drawing.Color.FromArgb(M1, M2, M3, M4)
                ' Only the first three weights are stored, so a vertex with four influences keeps
                ' its fourth joint in Matrix but has no fourth weight.
                Weight(i) = New SlimDX.Vector3(PrimitiveGroup.Vertices(i).Matrices(0).Weight, If(PrimitiveGroup.Vertices(i).Matrices.Count >= 2, PrimitiveGroup.Vertices(i).Matrices(1).Weight, 0), If(PrimitiveGroup.Vertices(i).Matrices.Count >= 3, PrimitiveGroup.Vertices(i).Matrices(2).Weight, 0))
                ' A weight list is written only when at least one vertex has more than one
                ' influence.
                If Not MultiMatrix AndAlso PrimitiveGroup.Vertices(i).Matrices.Count > 1 Then MultiMatrix = True
            End If
        Next i
        ' The index list can be left out only when there is exactly one vertex per corner, in
        ' order. Example: 2 triangles over 6 vertices whose corners resolve to 0,1,2,3,4,5 need no
        ' list. 2 triangles sharing an edge over 4 vertices fail the count test and get one.
        If Not ReindexedNeeded AndAlso PrimitiveGroup.Primitives.Count * 3 <> PrimitiveGroup.Vertices.Count Then ReindexedNeeded = True
        For i = 0 To PrimitiveGroup.Primitives.Count - 1
            ' Each corner is located with IndexOf in the group's vertex list, which gives its
            ' position in the position and attribute lists built above.
            Index(i * 3 + 0) = PrimitiveGroup.Vertices.IndexOf(PrimitiveGroup.Primitives(i).Vertex1)
            Index(i * 3 + 1) = PrimitiveGroup.Vertices.IndexOf(PrimitiveGroup.Primitives(i).Vertex2)
            Index(i * 3 + 2) = PrimitiveGroup.Vertices.IndexOf(PrimitiveGroup.Primitives(i).Vertex3)
            If Not ReindexedNeeded AndAlso (Index(i * 3 + 0) <> i * 3 + 0 OrElse Index(i * 3 + 1) <> i * 3 + 1 OrElse Index(i * 3 + 2) <> i * 3 + 2) Then ReindexedNeeded = True
        Next i
        ' Newer prim groups get a vertex shader child with an empty name before the data lists.
        If NonOld Then Dim VertexShaderChunk As New Pure3D.VertexShaderChunk(MeshChunk.File, "") : VertexShaderChunk.Add(PrimGroupChunk)
        Dim PositionListChunk As New Pure3D.PositionListChunk(MeshChunk.File, Position) : PositionListChunk.Add(PrimGroupChunk)
        If HasNormal Then Dim NormalListChunk As New Pure3D.NormalListChunk(MeshChunk.File, Normal) : NormalListChunk.Add(PrimGroupChunk)
        If IsHasUVSet Then Dim UVListChunk As New Pure3D.UVListChunk(MeshChunk.File, 0, UV) : UVListChunk.Add(PrimGroupChunk)
        If IsHasUV2Set Then Dim UV2ListChunk As New Pure3D.UVListChunk(MeshChunk.File, 1, UV2) : UV2ListChunk.Add(PrimGroupChunk)
        If IsHasUV3Set Then Dim UV3ListChunk As New Pure3D.UVListChunk(MeshChunk.File, 2, UV3) : UV3ListChunk.Add(PrimGroupChunk)
        If IsHasUV4Set Then Dim UV4ListChunk As New Pure3D.UVListChunk(MeshChunk.File, 3, UV4) : UV4ListChunk.Add(PrimGroupChunk)
        If IsHasColourSet Then Dim ColourListChunk As New Pure3D.ColourListChunk(MeshChunk.File, Colour) : ColourListChunk.Add(PrimGroupChunk)
        If Skin Then
            ' Skins always get the matrix list and the palette. The palette maps the small
            ' per-vertex positions back to joint indices.
            Dim MatrixListChunk As New Pure3D.MatrixListChunk(MeshChunk.File, Matrix) : MatrixListChunk.Add(PrimGroupChunk)
            If MultiMatrix Then Dim WeightListChunk As New Pure3D.WeightListChunk(MeshChunk.File, Weight) : WeightListChunk.Add(PrimGroupChunk)
            Dim MatrixPaletteChunk As New Pure3D.MatrixPaletteChunk(MeshChunk.File, MatrixPalette) : MatrixPaletteChunk.Add(PrimGroupChunk)
        End If
        If ReindexedNeeded Then Dim IndexListChunk As New Pure3D.IndexListChunk(MeshChunk.File, Index) : IndexListChunk.Add(PrimGroupChunk)
        ' Bounding chunks are added after all geometry lists are attached to the prim group.
        If NonOld Then Util.AddPrimGroupBoundingChunks(PrimGroupChunk)
        ' The prim group is inserted into MeshChunk only now, once complete, at ChunkIndex.
        PrimGroupChunk.Add(MeshChunk, ChunkIndex)
        If ChunkIndex <> -1 Then ChunkIndex += 1
    End Sub

    ''' <summary>
    ''' Returns every other primitive that shares the edge Vertex1 to Vertex2 walked the opposite
    ''' way. PrimitiveIndices maps each primitive using a vertex to that vertex's corner (0 to 2) in
    ''' it, and a match needs Vertex2 to sit just before Vertex1. Example: in the neighbour Vertex2
    ''' is corner 2 and Vertex1 is corner 0, and (2 + 1) Mod 3 = 0 matches. Triangles that share the
    ''' edge the same way round are not counted.
    ''' </summary>
    Private Shared Function FindCommonPrimitives(ByVal Primitive As Model2.Mesh.Shader.Primitive, ByVal Vertex1 As Model2.Mesh.Shader.Vertex, ByVal Vertex2 As Model2.Mesh.Shader.Vertex) As Model2.Mesh.Shader.Primitive()
        Dim CommonPrimitives As New List(Of Model2.Mesh.Shader.Primitive)
        For Each Pair As KeyValuePair(Of Model2.Mesh.Shader.Primitive, Integer) In Vertex1.PrimitiveIndices
            Dim Primitive2 As Model2.Mesh.Shader.Primitive = Pair.Key
            Dim Index1 As Integer = Pair.Value
            If Primitive2 Is Primitive Then Continue For
            Dim Index2 As Integer
            If Not Vertex2.PrimitiveIndices.TryGetValue(Primitive2, Index2) Then Continue For
            If (Index2 + 1) Mod 3 <> Index1 Then Continue For
            CommonPrimitives.Add(Primitive2)
        Next Pair
        Return CommonPrimitives.ToArray
    End Function

    ''' <summary>
    ''' Requires exactly one neighbour across the edge. Zero matches or several both throw. The
    ''' message gives both vertices' indices and positions and the primitive's index, so the user
    ''' can find the spot.
    ''' </summary>
    Private Shared Function FindCommonPrimitive(ByVal Primitive As Model2.Mesh.Shader.Primitive, ByVal Vertex1 As Model2.Mesh.Shader.Vertex, ByVal Vertex2 As Model2.Mesh.Shader.Vertex) As Model2.Mesh.Shader.Primitive
        Dim CommonPrimitives As Model2.Mesh.Shader.Primitive() = FindCommonPrimitives(Primitive, Vertex1, Vertex2)
        If CommonPrimitives.LongLength > 1 Then Throw New Exception("Vertices " & Vertex1.Index.ToString & " at (" & Vertex1.Position.X.ToString & ", " & Vertex1.Position.Y.ToString & ", " & Vertex1.Position.Z.ToString & ") and " & Vertex2.Index.ToString & " at (" & Vertex2.Position.X.ToString & ", " & Vertex2.Position.Y.ToString & ", " & Vertex2.Position.Z.ToString & ") in primitive " & CStr(Primitive.Shader.Primitives.IndexOf(Primitive)) & " have " & CommonPrimitives.LongLength.ToString & " other common primitives facing the same direction.")
        If CommonPrimitives.LongLength < 1 Then Throw New Exception("Vertices " & Vertex1.Index.ToString & " at (" & Vertex1.Position.X.ToString & ", " & Vertex1.Position.Y.ToString & ", " & Vertex1.Position.Z.ToString & ") and " & Vertex2.Index.ToString & " at (" & Vertex2.Position.X.ToString & ", " & Vertex2.Position.Y.ToString & ", " & Vertex2.Position.Z.ToString & ") in primitive " & CStr(Primitive.Shader.Primitives.IndexOf(Primitive)) & " have no other common primitives facing the same direction.")
        Return CommonPrimitives(0)
    End Function

    ''' <summary>
    ''' Fills each edge link (1-2, 2-3, 3-1) that is not yet set. Repeated calls keep the existing
    ''' links and do no extra search.
    ''' </summary>
    Private Shared Sub FindCommonPrimitives(ByVal Primitive As Model2.Mesh.Shader.Primitive)
        If Primitive.Primitive1 Is Nothing Then Primitive.Primitive1 = FindCommonPrimitive(Primitive, Primitive.Vertex1, Primitive.Vertex2)
        If Primitive.Primitive2 Is Nothing Then Primitive.Primitive2 = FindCommonPrimitive(Primitive, Primitive.Vertex2, Primitive.Vertex3)
        If Primitive.Primitive3 Is Nothing Then Primitive.Primitive3 = FindCommonPrimitive(Primitive, Primitive.Vertex3, Primitive.Vertex1)
    End Sub

    ''' <summary>
    ''' Runs the neighbour search for a whole group up front, inside Read's Try. Any edge without
    ''' exactly one opposite neighbour is then reported before the shadow mesh's children are
    ''' deleted.
    ''' </summary>
    Private Shared Sub FindCommonPrimitives(ByVal PrimitiveGroup As Model3.Shader.PrimitiveGroup)
        For Each Primitive As Model2.Mesh.Shader.Primitive In PrimitiveGroup.Primitives
            FindCommonPrimitives(Primitive)
        Next Primitive
    End Sub

    ''' <summary>
    ''' Fills an emptied shadow mesh chunk from one primitive group. It writes positions, then
    ''' matrix and weight lists for a shadow skin, then a topology that records each triangle's
    ''' three vertices and three neighbouring triangles, then a sort order and bounding chunks.
    ''' </summary>
    Private Shared Sub SetShadowMesh(ByVal ShadowMeshChunk As Pure3D.ShadowMeshChunk, ByVal PrimitiveGroup As Model3.Shader.PrimitiveGroup)
        Dim IsSkin As Boolean = TypeOf ShadowMeshChunk Is Pure3D.ShadowSkinChunk
        ShadowMeshChunk.NumVertices = PrimitiveGroup.Vertices.Count
        ShadowMeshChunk.NumTriangles = PrimitiveGroup.Primitives.Count
        Dim Position(0 To PrimitiveGroup.Vertices.Count - 1) As SlimDX.Vector3
        Dim Matrix() As System.Drawing.Color = Nothing
        Dim Weight() As SlimDX.Vector3 = Nothing
        If IsSkin Then
            ReDim Matrix(0 To PrimitiveGroup.Vertices.Count - 1)
            ReDim Weight(0 To PrimitiveGroup.Vertices.Count - 1)
        End If
        Dim MultiMatrix As Boolean = False
        For VertexIndex As Integer = 0 To PrimitiveGroup.Vertices.Count - 1
            Position(VertexIndex) = PrimitiveGroup.Vertices(VertexIndex).Position
            If IsSkin Then
                Dim M1 As Integer, M2 As Integer, M3 As Integer, M4 As Integer
                ' Unlike AddPrimitiveGroup, joint indices are stored directly, not as palette
                ' positions. Missing influences take the joint in palette slot 0, so the palette
                ' must not be empty when a vertex has fewer than four influences. Values still
                ' have to fit FromArgb's 0 to 255 range.
                M1 = PrimitiveGroup.Vertices(VertexIndex).Matrices(0).JointIndex
                M2 = If(PrimitiveGroup.Vertices(VertexIndex).Matrices.Count >= 2, PrimitiveGroup.Vertices(VertexIndex).Matrices(1).JointIndex, PrimitiveGroup.MatrixPalette(0))
                M3 = If(PrimitiveGroup.Vertices(VertexIndex).Matrices.Count >= 3, PrimitiveGroup.Vertices(VertexIndex).Matrices(2).JointIndex, PrimitiveGroup.MatrixPalette(0))
                M4 = If(PrimitiveGroup.Vertices(VertexIndex).Matrices.Count >= 4, PrimitiveGroup.Vertices(VertexIndex).Matrices(3).JointIndex, PrimitiveGroup.MatrixPalette(0))
                Matrix(VertexIndex) = System.Drawing.Color.FromArgb(M1, M2, M3, M4)
                Weight(VertexIndex) = New SlimDX.Vector3(PrimitiveGroup.Vertices(VertexIndex).Matrices(0).Weight, If(PrimitiveGroup.Vertices(VertexIndex).Matrices.Count >= 2, PrimitiveGroup.Vertices(VertexIndex).Matrices(1).Weight, 0), If(PrimitiveGroup.Vertices(VertexIndex).Matrices.Count >= 3, PrimitiveGroup.Vertices(VertexIndex).Matrices(2).Weight, 0))
                If Not MultiMatrix AndAlso PrimitiveGroup.Vertices(VertexIndex).Matrices.Count > 1 Then MultiMatrix = True
            End If
        Next VertexIndex
        Dim PositionListChunk As New Pure3D.PositionListChunk(ShadowMeshChunk.File, Position) : PositionListChunk.Add(ShadowMeshChunk)
        If IsSkin Then
            If MultiMatrix Then Dim WeightListChunk As New Pure3D.WeightListChunk(ShadowMeshChunk.File, Weight) : WeightListChunk.Add(ShadowMeshChunk)
            Dim MatrixListChunk As New Pure3D.MatrixListChunk(ShadowMeshChunk.File, Matrix) : MatrixListChunk.Add(ShadowMeshChunk)
        End If
        Dim TopologyChunk As New Pure3D.TopologyChunk(ShadowMeshChunk.File)
        For Each Primitive As Model2.Mesh.Shader.Primitive In PrimitiveGroup.Primitives
            ' Read's up-front pass has already set these links, so this call only completes
            ' anything still missing. IndexOf then turns the neighbour primitives into triangle
            ' numbers.
            FindCommonPrimitives(Primitive)
            TopologyChunk.Topology2.Add(New Pure3D.TopologyChunk.Topology(PrimitiveGroup.Vertices.IndexOf(Primitive.Vertex1), PrimitiveGroup.Vertices.IndexOf(Primitive.Vertex2), PrimitiveGroup.Vertices.IndexOf(Primitive.Vertex3), PrimitiveGroup.Primitives.IndexOf(Primitive.Primitive1), PrimitiveGroup.Primitives.IndexOf(Primitive.Primitive2), PrimitiveGroup.Primitives.IndexOf(Primitive.Primitive3)))
        Next Primitive
        TopologyChunk.Add(ShadowMeshChunk)
        Dim SortOrderChunk As New Pure3D.SortOrderChunk(ShadowMeshChunk.File, 0.5F) : SortOrderChunk.Add(ShadowMeshChunk)
        Util.AddPrimGroupBoundingChunks(ShadowMeshChunk)
    End Sub

    ''' <summary>
    ''' Replaces the geometry of Chunk2 with the model in Document. Parsing, grouping and, for
    ''' shadow meshes, the neighbour search all run before any child is removed, so every early
    ''' return leaves the chunk as it was.
    ''' </summary>
    Public Shared Sub Read(ByVal Chunk2 As Pure3D.Chunk, ByVal Document As System.Xml.XmlDocument)
        ' A static world mesh is edited through its mesh child, the same child CanRead checks for.
        If Chunk2.Type = Pure3D.Chunk.Types.StaticWorldMesh Then
            Chunk2 = Chunk2.GetChildOfType(Of Pure3D.MeshChunk)(Pure3D.Chunk.Types.Mesh)
        End If
        Dim Scene As New Model2
        Dim Chunk As Pure3D.Chunk = Chunk2
        Dim Mesh As Pure3D.IMeshChunk = DirectCast(Chunk, Pure3D.IMeshChunk)
        Dim SkinMesh As Boolean = TypeOf Chunk Is Pure3D.ISkinChunk
        ' For skins, the skeleton named by the chunk is looked up among both skeleton chunk types
        ' and given to the scene before Load. If none is found, loading goes ahead without one.
        If SkinMesh Then
            Dim SkinMeshChunk As Pure3D.ISkinChunk = DirectCast(Chunk, Pure3D.ISkinChunk)
            Dim SkeletonChunk As Pure3D.SkeletonChunk = References.GetReferencedChunk(Of Pure3D.SkeletonChunk)(Chunk, New Pure3D.Chunk.Types() {Pure3D.Chunk.Types.Skeleton, Pure3D.Chunk.Types.Skeleton2}, SkinMeshChunk.SkeletonName)
            If SkeletonChunk IsNot Nothing Then Scene.AddSkeletonChunk(SkeletonChunk)
        End If
        Dim CurrentModel As New Model3
        ' Shadow meshes always use the newer prim group format. Ordinary meshes use whatever Util
        ' reports for the existing chunk.
        Dim IsShadowMesh As Boolean = GetType(Pure3D.ShadowMeshChunk).IsAssignableFrom(Chunk2.GetType), NonOld As Boolean = IsShadowMesh OrElse Util.IsMeshNonOldPrimGroup(Chunk)
        Try
            Scene.Load(Document, SkinMesh, IsShadowMesh, IsShadowMesh)
            Dim Warnings As New List(Of String)
            For Each Mesh2 As Model2.Mesh In Scene.Meshes
                If Mesh2.UnnamedShader IsNot Nothing Then
                    ' A False from AddShader stops the import and leaves the chunk unchanged.
                    If Not CurrentModel.AddShader(Mesh2.UnnamedShader, Warnings, SkinMesh, NonOld) Then Return
                End If
                For Each Shader As KeyValuePair(Of String, Model2.Mesh.Shader) In Mesh2.Shaders
                    If Not CurrentModel.AddShader(Shader.Value, Warnings, SkinMesh, NonOld) Then Return
                Next Shader
            Next Mesh2
            ' A single warning is shown as it is, and several are joined under one heading.
            ' Choosing Cancel stops the import before any change.
            If Warnings.Count > 0 Then
                Dim Warning As String = Nothing
                If Warnings.Count > 1 Then
                    Warning = "The following warnings occurred when attempting to import the skin:" + vbCrLf
                    For Each Warning2 As String In Warnings
                        Warning += vbCrLf + Warning2
                    Next Warning2
                Else
                    Warning = Warnings(0)
                End If
                If TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OKCancel, Warning) = TaskMessage.TaskMessageResult.Cancel Then Return
            End If
        Catch ex As Exception
            TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message)
            Return
        End Try
        If IsShadowMesh Then
            Dim PrimitiveGroup As Model3.Shader.PrimitiveGroup
            Try
                ' Only the first group of UnnamedShader becomes the shadow mesh; other groups and
                ' shaders are ignored.
                If CurrentModel.UnnamedShader Is Nothing OrElse CurrentModel.UnnamedShader.PrimitiveGroups.Count < 1 Then Throw New Exception("Model has no primitives.")
                PrimitiveGroup = CurrentModel.UnnamedShader.PrimitiveGroups(0)
                If PrimitiveGroup.Primitives.Count < 1 Then Throw New Exception("Model has no primitives.")
                FindCommonPrimitives(PrimitiveGroup)
            Catch ex As Exception
                TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message)
                Return
            End Try
            ' ChildIndex is never advanced, so the loop ends only as each Remove takes the child
            ' out of Children. Every child is deleted here, not only prim groups.
            Dim ChildIndex As Integer = 0
            Do While ChildIndex < Chunk.Children.Count
                Chunk.Children(ChildIndex).Remove(Pure3D.ChangeReasons.Delete)
            Loop
            ' PrimitiveGroup is assigned inside the Try, and the Catch returns, so it is always
            ' set when this line runs.
            SetShadowMesh(DirectCast(Chunk, Pure3D.ShadowMeshChunk), PrimitiveGroup)
        Else
            Dim MeshChunk As Pure3D.MeshChunk = DirectCast(Chunk, Pure3D.MeshChunk)
            Dim ChildIndex As Integer = 0
            ' Only prim group children are deleted and other children stay. The index moves on
            ' only past a kept child, because a removed child's place is taken by the next one.
            Do While ChildIndex < Chunk.Children.Count
                If Chunk.Children(ChildIndex).GetType Is GetType(Pure3D.OldPrimGroupChunk) Or Chunk.Children(ChildIndex).GetType Is GetType(Pure3D.PrimGroupChunk) Then
                    Chunk.Children(ChildIndex).Remove(Pure3D.ChangeReasons.Delete)
                Else
                    ChildIndex += 1
                End If
            Loop
            ' New groups are inserted from position 0 in this order: the unnamed shader's groups,
            ' its weighted groups, then each named shader's groups and weighted groups. After the
            ' loops, ChunkIndex equals the number of groups added, and that count is passed to
            ' UpdateBounds.
            Dim ChunkIndex As Integer = 0
            If CurrentModel.UnnamedShader IsNot Nothing Then
                For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In CurrentModel.UnnamedShader.PrimitiveGroups
                    AddPrimitiveGroup(MeshChunk, CurrentModel.UnnamedShader, PrimitiveGroup, NonOld, ChunkIndex)
                Next PrimitiveGroup
                For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In CurrentModel.UnnamedShader.WeightedPrimitiveGroups
                    AddPrimitiveGroup(MeshChunk, CurrentModel.UnnamedShader, PrimitiveGroup, NonOld, ChunkIndex)
                Next PrimitiveGroup
            End If
            For Each Shader As Model3.Shader In CurrentModel.Shaders.Values
                For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Shader.PrimitiveGroups
                    AddPrimitiveGroup(MeshChunk, Shader, PrimitiveGroup, NonOld, ChunkIndex)
                Next PrimitiveGroup
                For Each PrimitiveGroup As Model3.Shader.PrimitiveGroup In Shader.WeightedPrimitiveGroups
                    AddPrimitiveGroup(MeshChunk, Shader, PrimitiveGroup, NonOld, ChunkIndex)
                Next PrimitiveGroup
            Next Shader
            MeshChunk.UpdateBounds(ChunkIndex)
        End If
        ' Raised once, after the rebuild, on both the shadow and the mesh path.
        Chunk.OnDataChanged()
    End Sub

    ''' <summary>
    ''' Prefills the file name from the chunk's name when it has one, then loads the XML and hands
    ''' it to Read. A load failure is shown and leaves the chunk unchanged.
    ''' </summary>
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Dim NamedChunk As String
        If GetType(Pure3D.NamedChunk).IsAssignableFrom(Chunk2.GetType) Then
            NamedChunk = DirectCast(Chunk2, Pure3D.NamedChunk).Name
        Else
            NamedChunk = Nothing
        End If
        Using dialogue As New System.Windows.Forms.OpenFileDialog() : With dialogue
            If NamedChunk IsNot Nothing Then .FileName = NamedChunk
            .DefaultExt = "xml"
            .RestoreDirectory = True
            .Filter = "Meldara' Pure3D Editor Model XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            If DalnoZo.Util.ShowFileDialogue(dialogue) = System.Windows.Forms.DialogResult.OK Then
                ' With no resolver, the document loader does not fetch external DTDs or entities
                ' that the file references.
                Dim Document As New System.Xml.XmlDocument : Document.XmlResolver = Nothing
                Try
                    Document.Load(.FileName)
                Catch ex As Exception
                    TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message)
                    Return
                End Try
                Read(Chunk2, Document)
            End If
        End With : End Using
    End Sub

    ''' <summary>
    ''' The remaining members are fixed: no key handling, no shortcut and no sub-items, and the
    ''' single entry is always enabled and never ticked.
    ''' </summary>
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
#End Region
End Class
