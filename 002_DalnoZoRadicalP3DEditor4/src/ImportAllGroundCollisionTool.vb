' OnClick reads an OBJ model, deletes the GroundCollision children of the chosen chunk, and
' rebuilds them from the model's triangles. IntersectGroup.AddTriangle receives each triangle,
' finds the 20 by 20 grid cells its bounding box covers, and clips it against the four side planes
' of each of those cells through nested ClipTriangle calls. Pieces that survive collect in one
' Intersect per cell. CreateChunk turns each Intersect into index, point, normal and surface type
' arrays for a new GroundCollisionChunk. BoundingBoxBuilder supplies each triangle's box, and
' GetTriangleNormal supplies the normals that FixVertexOrder compares so that clipped pieces face
' the same way as their source.
Imports SlimDX

''' <summary>
''' Automatically builds <see cref="Pure3D.GroundCollisionChunk"/>s out of an .OBJ file.
''' </summary>
Friend Class ImportAllGroundCollisionTool
    Implements MainWindow.ITool

    ''' <summary>
    ''' Slack in world units by which AddTriangle shrinks a triangle's box before it picks cells, so
    ''' a triangle that reaches no more than this distance past a cell edge is not given the
    ''' neighbouring cell.
    ''' </summary>
    Private Const Tolerance As Single = 0.02F

    Private Class BoundingBoxBuilder

        Public BoundingBox As BoundingBox
        ''' <summary>
        ''' True until the first Add, and also the value IsEmpty returns; while it is True, Add
        ''' copies the incoming box outright instead of comparing against it.
        ''' </summary>
        Private First As Boolean = True

        ''' <summary>
        ''' EmptyInfinite gives a box spanning the full Single range, and otherwise the box is
        ''' zero-sized at the origin; either way the first Add replaces it.
        ''' </summary>
        Public Sub New(Optional ByVal EmptyInfinite As Boolean = False)
            If EmptyInfinite Then
                Me.BoundingBox = New BoundingBox(New Vector3(Single.MinValue, Single.MinValue, Single.MinValue), New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue))
            Else
                Me.BoundingBox = New BoundingBox(Vector3.Zero, Vector3.Zero)
            End If
        End Sub

        ''' <summary>
        ''' Each component widens on its own; e.g. a box (0,0,0)-(1,1,1) after adding the point
        ''' (2,-1,0.5) becomes (0,-1,0)-(2,1,1).
        ''' </summary>
        Public Sub Add(ByVal BoundingBox As BoundingBox)
            If First OrElse BoundingBox.Minimum.X < Me.BoundingBox.Minimum.X Then Me.BoundingBox.Minimum.X = BoundingBox.Minimum.X
            If First OrElse BoundingBox.Minimum.Y < Me.BoundingBox.Minimum.Y Then Me.BoundingBox.Minimum.Y = BoundingBox.Minimum.Y
            If First OrElse BoundingBox.Minimum.Z < Me.BoundingBox.Minimum.Z Then Me.BoundingBox.Minimum.Z = BoundingBox.Minimum.Z
            If First OrElse BoundingBox.Maximum.X > Me.BoundingBox.Maximum.X Then Me.BoundingBox.Maximum.X = BoundingBox.Maximum.X
            If First OrElse BoundingBox.Maximum.Y > Me.BoundingBox.Maximum.Y Then Me.BoundingBox.Maximum.Y = BoundingBox.Maximum.Y
            If First OrElse BoundingBox.Maximum.Z > Me.BoundingBox.Maximum.Z Then Me.BoundingBox.Maximum.Z = BoundingBox.Maximum.Z
            First = False
        End Sub

        ''' <summary>
        ''' A point is added as a zero-size box.
        ''' </summary>
        Public Sub Add(ByVal Position As Vector3)
            Me.Add(New BoundingBox(Position, Position))
        End Sub

        Public Function IsEmpty() As Boolean
            Return First
        End Function

    End Class

    ''' <summary>
    ''' Collects the triangle pieces for one grid cell, together with the distinct Vertex objects
    ''' they use, and writes them out as one collision chunk.
    ''' </summary>
    Private Class Intersect

        ''' <summary>
        ''' Vertex is a class with no Equals override, so lists compare vertices by identity: two
        ''' Vertex objects at the same position stay distinct.
        ''' </summary>
        Public Class Vertex
            Public Position As Vector3

            Public Overrides Function ToString() As String
                Return Me.Position.ToString
            End Function

            Public Sub New(ByVal Position As Vector3)
                Me.Position = Position
            End Sub
        End Class

        Public Class Triangle
            Public Vertices As Vertex()
            Public Normal As Vector3
            Public SurfaceType As Byte
            Public BoundingBox As BoundingBox

            ''' <summary>
            ''' Clip pieces use this constructor to inherit the source triangle's normal, which
            ''' FixVertexOrder then checks their winding against.
            ''' </summary>
            Public Sub New(ByVal Vertices As Vertex(), ByVal Normal As Vector3, ByVal SurfaceType As Byte)
                Me.New(Vertices, SurfaceType)
                Me.Normal = Normal
            End Sub

            Public Sub New(ByVal Vertices As Vertex(), ByVal SurfaceType As Byte)
                Dim BoundingBoxBuilder As New BoundingBoxBuilder
                Me.Vertices = Vertices
                For Each Vertex In Vertices
                    BoundingBoxBuilder.Add(Vertex.Position)
                Next
                Me.BoundingBox = BoundingBoxBuilder.BoundingBox
                Me.SurfaceType = SurfaceType
            End Sub

            Public Sub UpdateNormal()
                ' Passing the vertices in reverse makes the normal (V0 - V2) × (V1 - V2),
                ' normalised; e.g. vertices (0,0,0), (1,0,0), (0,0,1) give (0,-1,0).
                Me.Normal = GetTriangleNormal(Vertices(2).Position, Vertices(1).Position, Vertices(0).Position)
            End Sub

            ''' <summary>
            ''' Recomputes the winding normal from the current vertex order and reverses the order
            ''' when it points into the opposite half-space from Normal; Normal itself is never
            ''' changed. False, returned when the recomputed normal is the zero vector, tells
            ''' ClipTriangle to drop the piece.
            ''' </summary>
            Public Function FixVertexOrder() As Boolean
                Dim NewNormal As Vector3 = GetTriangleNormal(Vertices(2).Position, Vertices(1).Position, Vertices(0).Position)

                If NewNormal = Vector3.Zero Then Return False

                If Vector3.Dot(NewNormal, Me.Normal) < 0 Then
                    Me.Vertices = {Vertices(2), Vertices(1), Vertices(0)}
                End If

                Return True
            End Function

            ''' <summary>
            ''' Reverses the winding and negates the normal together, so the two stay consistent.
            ''' </summary>
            Public Sub Flip()
                Me.Vertices = {Vertices(2), Vertices(1), Vertices(0)}
                Me.Normal = -Me.Normal
            End Sub

        End Class

        ''' <summary>
        ''' Distinct vertices in first-use order; their positions become the chunk's points, and
        ''' their places in this list become the indices.
        ''' </summary>
        Public Vertices As New List(Of Vertex)
        Public Triangles As New List(Of Triangle)

        ''' <summary>
        ''' Deduplication is by reference, and each Contains call scans the whole list. OBJ vertices
        ''' are shared objects, so faces that meet in one cell store them once. Intersection
        ''' vertices that ClipTriangle creates separately for neighbouring triangles stay separate
        ''' points even where they coincide.
        ''' </summary>
        Public Sub AddTriangle(ByVal Triangle As Triangle)
            For Each Vertex In Triangle.Vertices
                If Not Vertices.Contains(Vertex) Then Vertices.Add(Vertex)
            Next
            Triangles.Add(Triangle)
        End Sub

        ''' <summary>
        ''' Each triangle gets three index entries found by looking up its vertices in Vertices, so
        ''' triangle i fills Indices(3i) to Indices(3i+2); e.g. the second triangle fills entries 3,
        ''' 4 and 5.
        ''' </summary>
        Public Function CreateChunk(ByVal File As Pure3D.File) As Pure3D.GroundCollisionChunk

            Dim Indices(Triangles.Count * 3 - 1) As UInteger
            Dim Points(Vertices.Count - 1) As Vector3
            Dim NormalVectors(Triangles.Count - 1) As Vector3
            Dim SurfaceTypes(Triangles.Count - 1) As Byte
            Dim HasSurfaceTypes As Boolean = False

            For Index = 0 To Triangles.Count - 1
                Indices(Index * 3 + 0) = CUInt(Vertices.IndexOf(Triangles(Index).Vertices(0)))
                Indices(Index * 3 + 1) = CUInt(Vertices.IndexOf(Triangles(Index).Vertices(1)))
                Indices(Index * 3 + 2) = CUInt(Vertices.IndexOf(Triangles(Index).Vertices(2)))
                NormalVectors(Index) = Triangles(Index).Normal
                SurfaceTypes(Index) = Triangles(Index).SurfaceType

                ' A surface type list is written only when at least one triangle has a non-zero
                ' type; a model whose types are all zero gets none.
                If SurfaceTypes(Index) <> 0UI Then HasSurfaceTypes = True
            Next
            For Index = 0 To Vertices.Count - 1
                Points(Index) = Vertices(Index).Position
            Next

            Dim Chunk As New Pure3D.GroundCollisionChunk(File, Indices, Points, NormalVectors)

            ' ActualIndex is the child slot passed to UpdateBounds: 1 when the surface type list
            ' has been placed at slot 0, otherwise 0.
            Dim ActualIndex As Integer = 0
            If HasSurfaceTypes Then
                Dim SurfaceTypeListChunk As New Pure3D.SurfaceTypeListChunk(File, 0UI, SurfaceTypes)
                SurfaceTypeListChunk.Add(Chunk, ActualIndex, Pure3D.ChangeReasons.Create)
                ActualIndex += 1
            End If

            Chunk.UpdateBounds(ActualIndex)

            Return Chunk
        End Function

    End Class

    ''' <summary>
    ''' Splits triangles across a sparse grid on the X/Z plane, ignoring Y, and keeps one Intersect
    ''' per occupied cell.
    ''' </summary>
    Private Class IntersectGroup

        ''' <summary>
        ''' Cell (X, Z) spans X*CellSizeX to (X+1)*CellSizeX on X, and likewise on Z.
        ''' </summary>
        Public CellSizeX As Single
        Public CellSizeZ As Single

        Private Class Cell
            Public X As Integer
            Public Entity As Intersect = Nothing

            Public Sub New(ByVal X As Integer)
                Me.X = X
            End Sub
        End Class

        Private Class Row

            Public Z As Integer
            Public Cells As New Dictionary(Of Integer, Cell)

            Public Sub New(ByVal Z As Integer)
                Me.Z = Z
            End Sub

        End Class

        ''' <summary>
        ''' Rows are keyed by Z cell index and hold cells keyed by X index, so only cells that
        ''' receive a piece are created, and negative indices work.
        ''' </summary>
        Private Rows As New Dictionary(Of Integer, Row)
        ''' <summary>
        ''' One Intersect per cell that has received at least one piece, in the order cells were
        ''' first filled; OnClick turns each into a chunk.
        ''' </summary>
        Public Entities As New List(Of Intersect)

#Region "Ray-plane intersection"

        ''' <summary>
        ''' Signed distance from Start to the plane along the unit direction: (n·P - n·Start) /
        ''' (n·dir). When the segment runs parallel to the plane, the segment's full length is
        ''' returned, so GetPointOnPlane yields End.
        ''' </summary>
        Private Shared Function GetDistanceBetweenRayAndPlane(ByVal Start As Vector3, ByVal [End] As Vector3, ByVal PlanePoint As Vector3, ByVal PlaneNormal As Vector3) As Single
            Dim PlaneD As Single = Vector3.Dot(PlaneNormal, PlanePoint)

            Dim RayDirection As Vector3 = [End] - Start
            Dim RayNormal As Vector3 = Vector3.Normalize(RayDirection)
            Dim RayD As Single = Vector3.Dot(PlaneNormal, RayNormal)

            If RayD = 0.0F Then
                Return RayDirection.Length
            Else
                ' Distance to plane.
                Return (PlaneD - Vector3.Dot(Start, PlaneNormal)) / RayD
            End If
        End Function

        ''' <summary>
        ''' E.g. Start (0,0,0), End (10,0,0) and a plane through (4,0,0) with normal (1,0,0): PlaneD
        ''' is 4, RayD is 1, the distance is 4, and the point is (4,0,0).
        ''' </summary>
        Private Shared Function GetPointOnPlane(ByVal Start As Vector3, ByVal [End] As Vector3, ByVal PlanePoint As Vector3, ByVal PlaneNormal As Vector3) As Vector3
            Dim RayDirection As Vector3 = Vector3.Normalize([End] - Start)
            Dim Distance As Single = GetDistanceBetweenRayAndPlane(Start, [End], PlanePoint, PlaneNormal)

            Return RayDirection * Distance + Start
        End Function

#End Region

#Region "Triangle clipping"

        ' Returns 0 for no intersection (no triangles)
        ' Returns 1 for 1-vertex-on-positive-side (3 triangles)
        ' Returns 2 for 2-vertices-on-positive-side (3 triangles)
        ' Returns 3 for all-vertices-on-positive-side (1 triangle)
        Private Shared Function ClipTriangle(ByVal Triangle As Intersect.Triangle, ByVal Triangles As Intersect.Triangle(), ByVal PlanePoint As Vector3, ByVal PlaneNormal As Vector3) As Integer
            ' A vertex counts as in front when n·v < n·P, that is, on the side the normal points
            ' away from. A vertex exactly on the plane counts as positive, so a triangle lying
            ' along a cell edge is kept whole.
            Dim PlaneD As Single = Vector3.Dot(PlaneNormal, PlanePoint)

            Dim Ray1 As Single = Vector3.Dot(PlaneNormal, Triangle.Vertices(0).Position)
            Dim Ray2 As Single = Vector3.Dot(PlaneNormal, Triangle.Vertices(1).Position)
            Dim Ray3 As Single = Vector3.Dot(PlaneNormal, Triangle.Vertices(2).Position)

            Dim NumOnFront As Integer = 0
            Dim Ray1Front As Boolean = PlaneD - Ray1 > 0.0F
            Dim Ray2Front As Boolean = PlaneD - Ray2 > 0.0F
            Dim Ray3Front As Boolean = PlaneD - Ray3 > 0.0F
            If Ray1Front Then NumOnFront += 1
            If Ray2Front Then NumOnFront += 1
            If Ray3Front Then NumOnFront += 1

            ' No vertex in front means the triangle lies wholly on the positive side and is passed
            ' on unchanged; all three in front means it lies wholly on the negative side.
            If NumOnFront = 0 Then
                Return 3
            ElseIf NumOnFront = 3 Then
                Return 0
            ElseIf NumOnFront = 1 Then
                Dim V1 As Intersect.Vertex
                Dim V2 As Intersect.Vertex
                Dim V3 As Intersect.Vertex

                ' V1 is the lone vertex in front, and V2 and V3 are the other two. This
                ' relabelling can reverse the source winding, which FixVertexOrder then repairs on
                ' each piece.
                If Ray1Front Then
                    V1 = Triangle.Vertices(0)
                    V2 = Triangle.Vertices(1)
                    V3 = Triangle.Vertices(2)
                ElseIf Ray2Front Then
                    V1 = Triangle.Vertices(1)
                    V2 = Triangle.Vertices(0)
                    V3 = Triangle.Vertices(2)
                Else
                    V1 = Triangle.Vertices(2)
                    V2 = Triangle.Vertices(1)
                    V3 = Triangle.Vertices(0)
                End If

                ' Points where edges V1-V2 and V1-V3 cross the plane; e.g. V1 at x = -5 and V2 at
                ' x = 5 against the plane x = 0 put Vertex12 at x = 0.
                Dim Vertex12 As New Intersect.Vertex(GetPointOnPlane(V1.Position, V2.Position, PlanePoint, PlaneNormal))
                Dim Vertex13 As New Intersect.Vertex(GetPointOnPlane(V1.Position, V3.Position, PlanePoint, PlaneNormal))

                ' Pieces 0 and 1 split the positive quad V2, V3, Vertex13, Vertex12 along
                ' V2-Vertex13, and piece 2 is the negative corner at V1. A piece whose normal
                ' collapses to zero is left as Nothing.
                Triangles(0) = New Intersect.Triangle({V2, Vertex13, V3}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(0).FixVertexOrder() Then Triangles(0) = Nothing

                Triangles(1) = New Intersect.Triangle({V2, Vertex12, Vertex13}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(1).FixVertexOrder() Then Triangles(1) = Nothing

                Triangles(2) = New Intersect.Triangle({V1, Vertex12, Vertex13}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(2).FixVertexOrder() Then Triangles(2) = Nothing

                Return 2
            Else
                Dim V1 As Intersect.Vertex
                Dim V2 As Intersect.Vertex
                Dim V3 As Intersect.Vertex

                ' V3 is the only vertex not in front, and V1 and V2 are the two in front.
                If Not Ray1Front Then
                    V1 = Triangle.Vertices(1)
                    V2 = Triangle.Vertices(2)
                    V3 = Triangle.Vertices(0)
                ElseIf Not Ray2Front Then
                    V1 = Triangle.Vertices(0)
                    V2 = Triangle.Vertices(2)
                    V3 = Triangle.Vertices(1)
                Else
                    V1 = Triangle.Vertices(0)
                    V2 = Triangle.Vertices(1)
                    V3 = Triangle.Vertices(2)
                End If

                Dim Vertex23 As New Intersect.Vertex(GetPointOnPlane(V2.Position, V3.Position, PlanePoint, PlaneNormal))
                Dim Vertex13 As New Intersect.Vertex(GetPointOnPlane(V1.Position, V3.Position, PlanePoint, PlaneNormal))

                ' Piece 0 is the positive corner at V3. Pieces 1 and 2 split the negative quad
                ' along V1–Vertex23.
                Triangles(0) = New Intersect.Triangle({V3, Vertex23, Vertex13}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(0).FixVertexOrder() Then Triangles(0) = Nothing

                Triangles(1) = New Intersect.Triangle({V2, V1, Vertex23}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(1).FixVertexOrder() Then Triangles(1) = Nothing

                Triangles(2) = New Intersect.Triangle({V1, Vertex23, Vertex13}, Triangle.Normal, Triangle.SurfaceType)
                If Not Triangles(2).FixVertexOrder() Then Triangles(2) = Nothing

                Return 1
            End If
        End Function

        ''' <summary>
        ''' Wraps the array form with callbacks: pieces on the positive side go to
        ''' PositiveTriangleCallback and the rest go to NegativeTriangleCallback. A Nothing callback
        ''' discards its side, and pieces set to Nothing by FixVertexOrder are skipped.
        ''' </summary>
        Private Shared Sub ClipTriangle(ByVal Triangle As Intersect.Triangle, ByVal PositiveTriangleCallback As Action(Of Intersect.Triangle), ByVal NegativeTriangleCallback As Action(Of Intersect.Triangle), ByVal Plane As Plane)
            Dim NewTriangles(2) As Intersect.Triangle
            ' With the plane equation Normal·x + D = 0, the point -Normal*D lies on the plane
            ' whenever Normal has unit length, as it does for every plane AddTriangle builds.
            Dim Result As Integer = ClipTriangle(Triangle, NewTriangles, -Plane.Normal * Plane.D, Plane.Normal)

            If Result = 0 Then ' no intersect
                If NegativeTriangleCallback IsNot Nothing Then NegativeTriangleCallback(Triangle)
            ElseIf Result = 1 Then ' 1-on-positive
                If NewTriangles(0) IsNot Nothing AndAlso PositiveTriangleCallback IsNot Nothing Then PositiveTriangleCallback(NewTriangles(0))
                If NegativeTriangleCallback IsNot Nothing Then
                    If NewTriangles(1) IsNot Nothing Then NegativeTriangleCallback(NewTriangles(1))
                    If NewTriangles(2) IsNot Nothing Then NegativeTriangleCallback(NewTriangles(2))
                End If
            ElseIf Result = 2 Then ' 2-on-positive
                If PositiveTriangleCallback IsNot Nothing Then
                    If NewTriangles(0) IsNot Nothing Then PositiveTriangleCallback(NewTriangles(0))
                    If NewTriangles(1) IsNot Nothing Then PositiveTriangleCallback(NewTriangles(1))
                End If
                If NewTriangles(2) IsNot Nothing AndAlso NegativeTriangleCallback IsNot Nothing Then NegativeTriangleCallback(NewTriangles(2))
            ElseIf Result = 3 Then ' 3-on-positive
                If PositiveTriangleCallback IsNot Nothing Then PositiveTriangleCallback(Triangle)
            End If
        End Sub

#End Region

        Public Sub New(ByVal CellSizeX As Single, ByVal CellSizeZ As Single)
            Me.CellSizeX = CellSizeX
            Me.CellSizeZ = CellSizeZ
        End Sub

        ''' <summary>
        ''' Creates the row and the cell on first request, so later calls for the same (X, Z) return
        ''' the same Cell.
        ''' </summary>
        Private Function GetCell(ByVal X As Integer, ByVal Z As Integer) As Cell
            Dim Row As Row = Nothing
            If Not Rows.TryGetValue(Z, Row) Then
                Row = New Row(Z)
                Rows.Add(Z, Row)
            End If

            Dim Cell As Cell = Nothing
            If Not Row.Cells.TryGetValue(X, Cell) Then
                Cell = New Cell(X)
                Row.Cells.Add(X, Cell)
            End If

            Return Cell
        End Function

        ''' <summary>
        ''' Adds a triangle to the intersect group.
        ''' </summary>
        Public Sub AddTriangle(ByVal Triangle As Intersect.Triangle)
            ' The box is shrunk by Tolerance on each side before being mapped to cells. E.g. with
            ' cells 20 wide, X from 19.99 to 40 gives Left = Floor(20.01 / 20) = 1 and Right =
            ' Ceiling(39.98 / 20) = 2, a single column, whereas without the shrink the range would
            ' start at column 0. Clipping uses no tolerance, so the 0.01 strip left of X = 20 is
            ' dropped.
            Dim Left As Integer = CInt(Math.Floor((Triangle.BoundingBox.Minimum.X + ImportAllGroundCollisionTool.Tolerance) / Me.CellSizeX))
            Dim Top As Integer = CInt(Math.Floor((Triangle.BoundingBox.Minimum.Z + ImportAllGroundCollisionTool.Tolerance) / Me.CellSizeZ))
            Dim Right As Integer = CInt(Math.Ceiling((Triangle.BoundingBox.Maximum.X - ImportAllGroundCollisionTool.Tolerance) / Me.CellSizeX))
            Dim Bottom As Integer = CInt(Math.Ceiling((Triangle.BoundingBox.Maximum.Z - ImportAllGroundCollisionTool.Tolerance) / Me.CellSizeZ))
            ' A triangle narrower than twice Tolerance across a cell boundary, such as a wall
            ' standing on X = 0, gets no column above; it goes in the cell its minimum lies in.
            If Right <= Left Then Left = CInt(Math.Floor(Triangle.BoundingBox.Minimum.X / Me.CellSizeX)) : Right = Left + 1
            If Bottom <= Top Then Top = CInt(Math.Floor(Triangle.BoundingBox.Minimum.Z / Me.CellSizeZ)) : Bottom = Top + 1

            ' Right and Bottom are exclusive bounds.
            For TZ = Top To Bottom - 1
                For TX = Left To Right - 1
                    ' Declared inside the loop body so each iteration's lambdas get their own cell
                    ' coordinates and Cell cache; the lambdas run synchronously within
                    ' ClipTriangle.
                    Dim CellX As Integer = TX, CellZ As Integer = TZ
                    Dim Cell As Cell = Nothing
                    Dim CellPosition As New Vector3(TX * Me.CellSizeX, 0, TZ * Me.CellSizeZ)
                    Dim CellPositionEnd As New Vector3((TX + 1) * Me.CellSizeX, 0, (TZ + 1) * Me.CellSizeZ)

                    ' Nested clips, outermost first, keep the parts with X >= the cell's start,
                    ' then X <= its end, then Z >= its start, then Z <= its end, and each Nothing
                    ' negative callback discards what lies outside. Only pieces that survive all
                    ' four reach the innermost lambda, which creates the Cell and its Intersect
                    ' lazily, so a cell left with no piece after clipping gets no chunk.
                    ClipTriangle(Triangle, Sub(Triangle2) ClipTriangle(Triangle2, Sub(Triangle3) ClipTriangle(Triangle3, Sub(Triangle4) ClipTriangle(Triangle4, Sub(Triangle5)
                                                         If Cell Is Nothing Then
                                                             Cell = Me.GetCell(CellX, CellZ)
                                                         End If

                                                         If Cell.Entity Is Nothing Then
                                                             Cell.Entity = New Intersect
                                                             Me.Entities.Add(Cell.Entity)
                                                         End If

                                                         Cell.Entity.AddTriangle(Triangle5)
                                                     End Sub, Nothing, New Plane(New Vector3(0, 0, CellPositionEnd.Z), New Vector3(0, 0, -1))), Nothing, New Plane(New Vector3(0, 0, CellPosition.Z), New Vector3(0, 0, 1))), Nothing, New Plane(New Vector3(CellPositionEnd.X, 0, 0), New Vector3(-1, 0, 0))), Nothing, New Plane(New Vector3(CellPosition.X, 0, 0), New Vector3(1, 0, 0)))

                Next TX
            Next TZ
        End Sub

    End Class

#Region "Actual command implementation"

    ''' <summary>
    ''' Returns (P3 - P1) × (P2 - P1), normalised and written out per component. E.g. P1 (0,0,0), P2
    ''' (1,0,0), P3 (0,0,1) gives Y = 1·1 - 0·0 = 1 and the normal (0,1,0).
    ''' </summary>
    Private Shared Function GetTriangleNormal(ByVal Vertex1Position As Vector3, ByVal Vertex2Position As Vector3, ByVal Vertex3Position As Vector3) As Vector3
        Dim Result As Vector3

        Result.X = (Vertex3Position.Y - Vertex1Position.Y) * (Vertex2Position.Z - Vertex1Position.Z) - (Vertex2Position.Y - Vertex1Position.Y) * (Vertex3Position.Z - Vertex1Position.Z)
        Result.Y = (Vertex3Position.Z - Vertex1Position.Z) * (Vertex2Position.X - Vertex1Position.X) - (Vertex2Position.Z - Vertex1Position.Z) * (Vertex3Position.X - Vertex1Position.X)
        Result.Z = (Vertex3Position.X - Vertex1Position.X) * (Vertex2Position.Y - Vertex1Position.Y) - (Vertex2Position.X - Vertex1Position.X) * (Vertex3Position.Y - Vertex1Position.Y)
        Result.Normalize()

        Return Result
    End Function

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Import All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.GroundCollision) & "..."
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.GroundCollision
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        ' The tool is listed only outside the context menu.
        Return Not InContextMenu
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using OpenFileDialog As New OpenFileDialog
            OpenFileDialog.DefaultExt = "obj"
            OpenFileDialog.RestoreDirectory = True
            OpenFileDialog.Filter = "OBJ Files (*.obj)|*.obj|All Files (*.*)|*.*"
            If DalnoZo.Util.ShowFileDialogue(OpenFileDialog, Nothing) = DialogResult.OK Then
                Dim Model As New Model
                ' The OBJ is loaded before BeginUpdate, so a load failure throws before any chunk
                ' is deleted and needs no EndUpdate.
                Model.LoadOBJ(OpenFileDialog.FileName)

                ' The Finally block pairs EndUpdate with this call even when deleting or building
                ' throws.
                MainWindow.BeginUpdate()

                Try
                    ' All existing GroundCollision children are removed first. The index only
                    ' advances past children that are kept, which relies on Util.DeleteChunk
                    ' taking the deleted child out of Chunk2.Children so the next child shifts
                    ' into the same slot.
                    Dim Index As Integer = 0
                    While Index < Chunk2.Children.Count
                        If Chunk2.Children(Index).Type = Pure3D.Chunk.Types.GroundCollision Then
                            Util.DeleteChunk(Chunk2.Children(Index))
                        Else
                            Index += 1
                        End If
                    End While

                    ' The face loop below reads only the first three vertices of each face.
                    Model.ConvertFacesToTriangles()

                    ' Each occupied 20 by 20 cell becomes one collision chunk.
                    Dim IntersectGroup As New IntersectGroup(20, 20)

                    ' One shared Vertex per OBJ position, with positions passed through FlipZ, so
                    ' every face that uses the same position index shares that object.
                    Dim AllVertices(Model.VertexPositions.Count - 1) As Intersect.Vertex
                    For Index = 0 To Model.VertexPositions.Count - 1
                        AllVertices(Index) = New Intersect.Vertex(Model.VertexPositions(Index).Position.FlipZ)
                    Next

                    For Each Face In Model.Faces
                        ' OBJ indices are 1-based, hence the -1. Face vertices are taken in
                        ' reverse order (2, 1, 0), which sets the winding that UpdateNormal turns
                        ' into the normal.
                        Dim V1 = AllVertices(Face.Vertices(2).PositionIndex - 1)
                        Dim V2 = AllVertices(Face.Vertices(1).PositionIndex - 1)
                        Dim V3 = AllVertices(Face.Vertices(0).PositionIndex - 1)

                        Dim SurfaceType As Byte
                        ' The first group name, parsed as a whole number from 0 to 255 in the
                        ' invariant culture, is the surface type; e.g. group "7" gives 7, while
                        ' "grass", "300" or no group at all give 0.
                        If Face.Groups.Count < 1 OrElse Not Byte.TryParse(Face.Groups(0), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, SurfaceType) Then SurfaceType = 0UI

                        Dim Triangle As New Intersect.Triangle({V1, V2, V3}, SurfaceType)
                        ' The whole triangle's normal is set before clipping, so every piece
                        ' inherits it and FixVertexOrder orients each piece to match.
                        Triangle.UpdateNormal()

                        IntersectGroup.AddTriangle(Triangle)
                    Next

                    ' Each new chunk is appended after Chunk2's existing children, in the order
                    ' the cells were first filled.
                    For Each Intersect In IntersectGroup.Entities
                        Dim NewChunk As Pure3D.GroundCollisionChunk = Intersect.CreateChunk(Chunk2.File)
                        NewChunk.Add(Chunk2, Chunk2.Children.Count, Pure3D.ChangeReasons.Create)
                    Next
                Finally
                    MainWindow.EndUpdate()
                End Try

            End If
        End Using
    End Sub

    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

#End Region

#Region "Sub-items"

    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

#End Region

End Class
