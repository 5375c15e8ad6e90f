Imports System.Globalization
Imports SlimDX

' The OBJ export of the chunks that hold triangles. OBJ models are right-handed with V running up
' the texture, so Z and V are flipped and each triangle's corners are reversed to keep its front;
' the ground collision import undoes exactly this.
Namespace DalnoZo.Radical.Pure3D
    Partial Public Class MeshChunk
        ''' <summary>
        ''' Adds the triangles of every primitive group to Model, grouped under the mesh's name.
        ''' </summary>
        Public Sub ConvertToOBJ(Model As Model)
            For Each Group As OldPrimGroupChunk In GetOldPrimGroups()
                Group.ConvertToOBJ(Model, {Name})
            Next
        End Sub
    End Class

    Partial Public Class OldPrimGroupChunk
        ''' <summary>
        ''' Adds the group's vertices and its triangles (a list, or a strip without its joining
        ''' triangles) to Model as faces in Groups, with the shader's name as their material. Line
        ''' lists add vertices only.
        ''' </summary>
        Public Sub ConvertToOBJ(Model As Model, Groups As String())
            Dim PositionOffset As Integer = Model.VertexPositions.Count, UVOffset As Integer = Model.TextureCoordinates.Count, NormalOffset As Integer = Model.Normals.Count
            Dim Positions As Vector3() = GetPositionList().Positions
            Dim UVList As UVListChunk = GetUVList()
            Dim NormalList As NormalListChunk = GetNormalList()
            Model.VertexPositions.AddRange(Positions.Select(Function(Position) New Model.VertexPosition With {.Position = Position.FlipZ()}))
            If UVList IsNot Nothing Then Model.TextureCoordinates.AddRange(UVList.UVs.Select(Function(UV) New Vector2(UV.X, 1 - UV.Y)))
            If NormalList IsNot Nothing Then Model.Normals.AddRange(NormalList.Normals.Select(Function(Normal) Normal.FlipZ()))
            If PrimitiveType = PrimitiveTypes.LineList Then Return

            Dim IndexList As IndexListChunk = GetIndexList()
            Dim Indices As UInteger() = If(IndexList IsNot Nothing, IndexList.Indices, Enumerable.Range(0, Positions.Length).Select(Function(I) CUInt(I)).ToArray())
            Dim Strip As Boolean = PrimitiveType = PrimitiveTypes.TriangleStrip
            For Triangle As Integer = 0 To If(Strip, Indices.Length - 2, Indices.Length \ 3) - 1
                ' Every odd triangle of a strip runs the other way round.
                Dim Corners As UInteger() = If(Not Strip, {Indices(Triangle * 3), Indices(Triangle * 3 + 1), Indices(Triangle * 3 + 2)},
                    If(Triangle Mod 2 = 1, {Indices(Triangle + 2), Indices(Triangle + 1), Indices(Triangle)}, {Indices(Triangle), Indices(Triangle + 1), Indices(Triangle + 2)}))
                If Strip AndAlso Corners.Distinct().Count() < 3 Then Continue For
                Model.Faces.Add(New Model.Face With {.Groups = Groups.ToList(), .Material = ShaderName, .Vertices = Corners.Reverse().Select(Function(Corner) New Model.FaceVertex With {
                    .PositionIndex = PositionOffset + CInt(Corner) + 1,
                    .TextureCoordinateIndex = If(UVList Is Nothing, 0, UVOffset + CInt(Corner) + 1),
                    .NormalIndex = If(NormalList Is Nothing, 0, NormalOffset + CInt(Corner) + 1)}).ToList()})
            Next
        End Sub
    End Class

    Partial Public Class GroundCollisionChunk
        ''' <summary>
        ''' Adds the triangles to Model, each in a group named by its surface type (0 without a
        ''' surface type list).
        ''' </summary>
        Public Sub ConvertToOBJ(Model As Model)
            Dim Offset As Integer = Model.VertexPositions.Count
            Model.VertexPositions.AddRange(Positions.Select(Function(Position) New Model.VertexPosition With {.Position = Position.FlipZ()}))
            Dim SurfaceTypeList As SurfaceTypeListChunk = GetChildOfType(Of SurfaceTypeListChunk)(Types.SurfaceTypeList)
            For Triangle As Integer = 0 To Indices.Length \ 3 - 1
                Dim SurfaceType As Byte = If(SurfaceTypeList Is Nothing, CByte(0), SurfaceTypeList.SurfaceTypes(Triangle))
                Model.Faces.Add(New Model.Face With {.Groups = New List(Of String) From {SurfaceType.ToString(CultureInfo.InvariantCulture)},
                    .Vertices = {Indices(Triangle * 3 + 2), Indices(Triangle * 3 + 1), Indices(Triangle * 3)}.Select(Function(Index) New Model.FaceVertex With {.PositionIndex = Offset + CInt(Index) + 1}).ToList()})
            Next
        End Sub
    End Class
End Namespace
