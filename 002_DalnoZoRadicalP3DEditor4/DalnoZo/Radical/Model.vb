Imports System.Globalization
Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical
    ''' <summary>
    ''' A Wavefront OBJ model: vertex positions, texture coordinates and normals, and faces whose
    ''' vertices index them from 1 (0 for a texture coordinate or normal means none). Each face
    ''' keeps the groups ("g") and material ("usemtl") it was given.
    ''' </summary>
    Public Class Model
        Public Class VertexPosition
            Public Position As Vector3
        End Class

        Public Class FaceVertex
            Public PositionIndex As Integer
            Public TextureCoordinateIndex As Integer
            Public NormalIndex As Integer
        End Class

        Public Class Face
            Public Vertices As New List(Of FaceVertex)
            Public Groups As New List(Of String)
            Public Material As String
        End Class

        Public MTLLib As String
        Public VertexPositions As New List(Of VertexPosition)
        Public TextureCoordinates As New List(Of Vector2)
        Public Normals As New List(Of Vector3)
        Public Faces As New List(Of Face)

        Private Shared Function ParseSingle(Text As String) As Single
            Return Single.Parse(Text, NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' An index as written in a face: from 1, or negative to count back from the last one
        ''' read (-1 is the last); empty gives 0.
        ''' </summary>
        Private Shared Function ParseIndex(Text As String, Count As Integer) As Integer
            If Text = "" Then Return 0
            Dim Index As Integer = Integer.Parse(Text, CultureInfo.InvariantCulture)
            Return If(Index < 0, Count + 1 + Index, Index)
        End Function

        ''' <summary>
        ''' Adds the OBJ file's vertices and faces; lines of other kinds are skipped.
        ''' </summary>
        Public Sub LoadOBJ(Path As String)
            Dim Groups As New List(Of String)
            Dim Material As String = Nothing
            For Each Line As String In File.ReadAllLines(Path)
                Dim Parts As String() = Line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If Parts.Length = 0 Then Continue For
                Select Case Parts(0)
                    Case "v"
                        VertexPositions.Add(New VertexPosition With {.Position = New Vector3(ParseSingle(Parts(1)), ParseSingle(Parts(2)), ParseSingle(Parts(3)))})
                    Case "vt"
                        TextureCoordinates.Add(New Vector2(ParseSingle(Parts(1)), If(Parts.Length > 2, ParseSingle(Parts(2)), 0)))
                    Case "vn"
                        Normals.Add(New Vector3(ParseSingle(Parts(1)), ParseSingle(Parts(2)), ParseSingle(Parts(3))))
                    Case "f"
                        Dim Face As New Face With {.Groups = New List(Of String)(Groups), .Material = Material}
                        For Each Part As String In Parts.Skip(1)
                            Dim Indices As String() = Part.Split("/"c)
                            Face.Vertices.Add(New FaceVertex With {.PositionIndex = ParseIndex(Indices(0), VertexPositions.Count),
                                .TextureCoordinateIndex = If(Indices.Length > 1, ParseIndex(Indices(1), TextureCoordinates.Count), 0),
                                .NormalIndex = If(Indices.Length > 2, ParseIndex(Indices(2), Normals.Count), 0)})
                        Next
                        Faces.Add(Face)
                    Case "g"
                        Groups = Parts.Skip(1).ToList()
                    Case "usemtl"
                        Material = If(Parts.Length > 1, Parts(1), Nothing)
                    Case "mtllib"
                        MTLLib = String.Join(" ", Parts.Skip(1))
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Splits every face of more than three vertices into a fan of triangles round its first
        ''' vertex (a quad 1 2 3 4 gives 1 2 3 and 1 3 4); faces of fewer than three are dropped.
        ''' </summary>
        Public Sub ConvertFacesToTriangles()
            Dim Triangles As New List(Of Face)
            For Each Face As Face In Faces
                For I As Integer = 1 To Face.Vertices.Count - 2
                    Triangles.Add(New Face With {.Vertices = New List(Of FaceVertex) From {Face.Vertices(0), Face.Vertices(I), Face.Vertices(I + 1)}, .Groups = Face.Groups, .Material = Face.Material})
                Next
            Next
            Faces = Triangles
        End Sub

        ''' <summary>
        ''' The materials the faces use, each once, in the order first used or, if Sorted, by name.
        ''' </summary>
        Public Function GetMaterials(Sorted As Boolean) As String()
            Dim Materials As IEnumerable(Of String) = Faces.Select(Function(Face) Face.Material).Where(Function(Material) Material IsNot Nothing).Distinct()
            Return If(Sorted, Materials.OrderBy(Function(Material) Material, StringComparer.Ordinal), Materials).ToArray()
        End Function

        Private Shared Function Format(ParamArray Values As Single()) As String
            Return String.Join(" ", Values.Select(Function(Value) Value.ToString("R", CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>
        ''' Writes the model as an OBJ file: its MTL library, the vertices, then the faces with a
        ''' "g" line where the groups change and a "usemtl" line where the material changes.
        ''' </summary>
        Public Sub SaveOBJ(Path As String)
            Using Writer As New StreamWriter(Path)
                If MTLLib IsNot Nothing Then Writer.WriteLine("mtllib " & MTLLib)
                For Each Vertex As VertexPosition In VertexPositions
                    Writer.WriteLine("v " & Format(Vertex.Position.X, Vertex.Position.Y, Vertex.Position.Z))
                Next
                For Each UV As Vector2 In TextureCoordinates
                    Writer.WriteLine("vt " & Format(UV.X, UV.Y))
                Next
                For Each Normal As Vector3 In Normals
                    Writer.WriteLine("vn " & Format(Normal.X, Normal.Y, Normal.Z))
                Next
                Dim Groups As String = ""
                Dim Material As String = Nothing
                For Each Face As Face In Faces
                    If String.Join(" ", Face.Groups) <> Groups Then
                        Groups = String.Join(" ", Face.Groups)
                        Writer.WriteLine(If(Groups = "", "g", "g " & Groups))
                    End If
                    If Face.Material IsNot Nothing AndAlso Face.Material <> Material Then Writer.WriteLine("usemtl " & Face.Material)
                    Material = Face.Material
                    Writer.WriteLine("f " & String.Join(" ", Face.Vertices.Select(Function(Vertex) Vertex.PositionIndex &
                        If(Vertex.TextureCoordinateIndex = 0 AndAlso Vertex.NormalIndex = 0, "", "/" & If(Vertex.TextureCoordinateIndex = 0, "", CStr(Vertex.TextureCoordinateIndex)) &
                        If(Vertex.NormalIndex = 0, "", "/" & Vertex.NormalIndex)))))
                Next
            End Using
        End Sub
    End Class
End Namespace
