Imports SlimDX

''' <summary>
''' The collision and position tools, run from the Tools menu on a file open in the main window.
''' </summary>
Public Class CollisionToolTests
    ''' <summary>
    ''' The OBJ is a 10 by 10 square at Y = 0 split into two triangles of group "3". After import,
    ''' the ground chunk must hold six indices over four positions, with every normal pointing
    ''' straight up. After export, the OBJ read back must give two triangles of group "3" at the
    ''' same four corners.
    ''' </summary>
    <Fact>
    Public Sub ExportsAllGroundCollisionAndImportsAnOBJAsGroundCollision()
        ' OBJ face indices count from 1, and both faces use vertices 2 and 3, so four positions
        ' rather than six are expected once each shared corner is stored once.
        Dim ObjPath As String = WriteTempFile("ground.obj", Text.Encoding.ASCII.GetBytes(String.Join(vbLf, "v 0 0 0", "v 10 0 0", "v 0 0 10", "v 10 0 10", "g 3", "f 1 3 2", "f 2 3 4")))
        Dim ExportPath As String = TempPath("export.obj")
        ' An unknown chunk already sits under the root, so the imported ground chunk is looked up
        ' by its type below rather than by its place among the root's children.
        Dim Saved As File = WithFile(Function(File) {New UnknownChunk(File, CType(&H12345678UI, Chunk.Types))},
                                     Sub(Window, File)
                                         ' The import's result must be empty; the export's result
                                         ' is not checked, only the file it writes.
                                         Assert.Empty(RunTool(Window, File.RootChunk, "Import All Ground Collision...", ObjPath))
                                         ' The export runs after the import in the same session,
                                         ' so it writes out the collision that was just imported.
                                         RunTool(Window, File.RootChunk, "Export All Ground Collision...", ExportPath)
                                     End Sub)
        Dim Ground As GroundCollisionChunk = Saved.RootChunk.GetChildOfType(Of GroundCollisionChunk)(Chunk.Types.GroundCollision)
        ' Six indices are two triangles of three corners each.
        Assert.Equal(6, Ground.Indices.Length)
        Assert.Equal(4, Ground.Positions.Length)
        Assert.All(Ground.Normals, Sub(Normal) Assert.Equal(New Vector3(0, 1, 0), Normal))
        Dim Box As BoundingBoxChunk = Ground.GetChildOfType(Of BoundingBoxChunk)(Chunk.Types.BBox)
        ' The OBJ's Z runs from 0 to 10 but the box's runs from -10 to 0, so the stored Z is the
        ' OBJ's Z negated; X keeps 0 to 10 and Y stays at 0.
        Assert.Equal(New Vector3(0, 0, -10), Box.Low)
        Assert.Equal(New Vector3(10, 0, 0), Box.High)
        Dim Exported As New Model
        Exported.LoadOBJ(ExportPath)
        ' Faces are converted to triangles before counting, so the count is in triangles whatever
        ' polygons the export wrote.
        Exported.ConvertFacesToTriangles()
        Assert.Equal(2, Exported.Faces.Count)
        ' Groups(0) is the first group name of the first face; the input's "g 3" line must come
        ' back as "3".
        Assert.Equal("3", Exported.Faces(0).Groups(0))
        ' Both sides are sorted by X * 100 + Z, which gives the four corners the distinct keys 0,
        ' 1000, 10 and 1010, so the positions are compared as a set whatever order the export
        ' wrote them in. Since the Z signs match the input again, the export undoes the negation
        ' seen in the bounding box.
        Assert.Equal({New Vector3(0, 0, 0), New Vector3(10, 0, 0), New Vector3(0, 0, 10), New Vector3(10, 0, 10)}.OrderBy(Function(V) V.X * 100 + V.Z), Exported.VertexPositions.Select(Function(V) V.Position).OrderBy(Function(V) V.X * 100 + V.Z))
    End Sub

    ''' <summary>
    ''' A triangle standing upright in the plane X = 0, 5 high and 10 long along Z, must be imported
    ''' whole: all three indices kept and every position still at X = 0.
    ''' </summary>
    <Fact>
    Public Sub AWallStandingOnACellBoundaryIsImported()
        Dim ObjPath As String = WriteTempFile("wall.obj", Text.Encoding.ASCII.GetBytes(String.Join(vbLf, "v 0 0 0", "v 0 5 0", "v 0 0 10", "f 1 2 3")))
        ' The root starts with no children, so the ground chunk created by the import is the one
        ' GetChildOfType finds.
        Dim Saved As File = WithFile(Function(File) {},
                                     Sub(Window, File) Assert.Empty(RunTool(Window, File.RootChunk, "Import All Ground Collision...", ObjPath)))
        Dim Ground As GroundCollisionChunk = Saved.RootChunk.GetChildOfType(Of GroundCollisionChunk)(Chunk.Types.GroundCollision)
        Assert.Equal(3, Ground.Indices.Length)
        Assert.All(Ground.Positions, Sub(Position) Assert.Equal(0, Position.X))
    End Sub

    ''' <summary>
    ''' Builds a wall chunk with no parent; callers either hand it to WithFile as a root child or
    ''' add it to a container themselves.
    ''' </summary>
    Private Shared Function Wall(File As File, Start As Vector3, [End] As Vector3, Normal As Vector3) As WallCollisionChunk
        Return New WallCollisionChunk(File, Chunk.Types.WallCollision) With {.Start = Start, .End = [End], .Normal = Normal}
    End Function

    ''' <summary>
    ''' Update must replace the first wall's normal (0,1,0) by (0,0,1), which is horizontal and
    ''' perpendicular to the wall's direction (2,5,0). Flip must negate the second wall's (1,0,0) to
    ''' (-1,0,0) and leave the first wall alone.
    ''' </summary>
    <Fact>
    Public Sub FlipsAndUpdatesOneWallsNormal()
        Dim Saved As File = WithFile(Function(File) {Wall(File, New Vector3(0, 0, 0), New Vector3(2, 5, 0), New Vector3(0, 1, 0)), Wall(File, New Vector3(0, 0, 0), New Vector3(0, 0, 2), New Vector3(1, 0, 0))},
                                     Sub(Window, File)
                                         RunTool(Window, File.RootChunk.Children(0), "Update Wall Collision Normal")
                                         RunTool(Window, File.RootChunk.Children(1), "Flip Wall Collision Normal")
                                         ' The flip command is offered for a wall chunk but not
                                         ' for the root chunk.
                                         Assert.DoesNotContain("Flip Wall Collision Normal", MenuTexts(Window, File.RootChunk))
                                     End Sub)
        Assert.Equal(New Vector3(0, 0, 1), DirectCast(Saved.RootChunk.Children(0), WallCollisionChunk).Normal)
        Assert.Equal(New Vector3(-1, 0, 0), DirectCast(Saved.RootChunk.Children(1), WallCollisionChunk).Normal)
    End Sub

    ''' <summary>
    ''' Runs the Offset Positions tool on Chunk, answering its window with Offset (from an old
    ''' point to a new one), or cancelling it when Cancel is set.
    ''' </summary>
    Private Shared Sub OffsetPositions(Window As MainWindow, Chunk As Chunk, Offset As Vector3, Optional Cancel As Boolean = False)
        AnswerWindows(Of OffsetWindow)(Sub(Offsets)
                                           ' The old point is (1,1,1) and the new one is (1,1,1) +
                                           ' Offset, so their difference is Offset; for (1,2,3)
                                           ' the new point is (2,3,4). W is unused.
                                           Offsets.VectorEditor1.Value = New Vector4(1, 1, 1, 0)
                                           Offsets.VectorEditor2.Value = New Vector4(1 + Offset.X, 1 + Offset.Y, 1 + Offset.Z, 0)
                                           If Cancel Then Offsets.Button2.PerformClick() Else Offsets.Button1.PerformClick()
                                       End Sub, Sub() RunTool(Window, Chunk, "Offset Positions..."))
    End Sub

    ''' <summary>
    ''' Each top-level chunk is moved by (1,2,3) once, then a cancelled move of (9,9,9) must change
    ''' nothing. The prim group's list (0,0,0),(2,2,2) becomes (1,2,3),(3,4,5), its box top (2,2,2)
    ''' becomes (3,4,5), and its sphere centre, the midpoint (1,1,1), becomes (2,3,4). The lone list
    ''' (5,5,5) becomes (6,7,8), and the lone box low and sphere centre at the origin both become
    ''' (1,2,3).
    ''' </summary>
    <Fact>
    Public Sub OffsetsPositionListsPrimGroupsWithTheirBoundsBoxesAndSpheres()
        Dim Offset As New Vector3(1, 2, 3)
        Dim Saved As File = WithFile(Function(File)
                                         Dim PrimGroup As Chunk = CreateChunk(File, Chunk.Types.OldPrimGroup)
                                         ' The list is created and added under the prim group in
                                         ' one statement; the bounding chunks added next sit after
                                         ' it, at Children(1) and Children(2) as the asserts
                                         ' expect.
                                         Call New PositionListChunk(File, {New Vector3(0, 0, 0), New Vector3(2, 2, 2)}).Add(PrimGroup)
                                         Util.AddPrimGroupBoundingChunks(PrimGroup)
                                         Return {PrimGroup, New PositionListChunk(File, {New Vector3(5, 5, 5)}), New BoundingBoxChunk(File, New Vector3(0, 0, 0), New Vector3(1, 1, 1)), New BoundingSphereChunk(File, New Vector3(0, 0, 0), 4)}
                                     End Function,
                                     Sub(Window, File)
                                         ' The tool runs on the prim group itself, not on its
                                         ' children, so its box and sphere have to move along with
                                         ' its positions.
                                         For Each Child As Chunk In File.RootChunk.Children
                                             OffsetPositions(Window, Child, Offset)
                                         Next
                                         ' Cancelling must leave the lone list at (6,7,8).
                                         OffsetPositions(Window, File.RootChunk.Children(1), New Vector3(9, 9, 9), True)
                                         ' The tool is not offered on the root chunk.
                                         Assert.DoesNotContain("Offset Positions...", MenuTexts(Window, File.RootChunk))
                                     End Sub)
        Dim Children As IList(Of Chunk) = Saved.RootChunk.Children
        Assert.Equal({New Vector3(1, 2, 3), New Vector3(3, 4, 5)}, DirectCast(Children(0).Children(0), PositionListChunk).Positions)
        Assert.Equal(New Vector3(3, 4, 5), DirectCast(Children(0).Children(1), BoundingBoxChunk).High)
        Assert.Equal(New Vector3(2, 3, 4), DirectCast(Children(0).Children(2), BoundingSphereChunk).Centre)
        Assert.Equal({New Vector3(6, 7, 8)}, DirectCast(Children(1), PositionListChunk).Positions)
        Assert.Equal(New Vector3(1, 2, 3), DirectCast(Children(2), BoundingBoxChunk).Low)
        Assert.Equal(New Vector3(1, 2, 3), DirectCast(Children(3), BoundingSphereChunk).Centre)
    End Sub

    ''' <summary>
    ''' Each wall sits in its own container under the root, and both are reached from commands on
    ''' the root. Update gives each wall a horizontal normal perpendicular to it: (0,0,1) for the
    ''' wall along X and (1,0,0) for the wall along Z. Flip then negates both. The second wall's
    ''' starting (0.5,0,0.5) shows that update does not simply keep the old normal.
    ''' </summary>
    <Fact>
    Public Sub FlipsAndUpdatesAllWallNormals()
        Dim Saved As File = WithFile(Function(File)
                                         Dim Containers As Chunk() = {CreateChunk(File, Chunk.Types.WallCollisionContainer), CreateChunk(File, Chunk.Types.WallCollisionContainer)}
                                         Wall(File, New Vector3(0, 0, 0), New Vector3(2, 0, 0), New Vector3(0, 0, 1)).Add(Containers(0))
                                         Wall(File, New Vector3(0, 0, 0), New Vector3(0, 0, 2), New Vector3(0.5F, 0, 0.5F)).Add(Containers(1))
                                         Return Containers
                                     End Function,
                                     Sub(Window, File)
                                         ' Update runs first and flip second, so the expected
                                         ' values are the updated normals negated.
                                         RunTool(Window, File.RootChunk, "Update All Wall Collision Container Normals")
                                         RunTool(Window, File.RootChunk, "Flip All Wall Collision Container Normals")
                                     End Sub)
        Assert.Equal(New Vector3(0, 0, -1), DirectCast(Saved.RootChunk.Children(0).Children(0), WallCollisionChunk).Normal)
        Assert.Equal(New Vector3(-1, 0, 0), DirectCast(Saved.RootChunk.Children(1).Children(0), WallCollisionChunk).Normal)
    End Sub

    ''' <summary>
    ''' Runs the tool named Name on Chunk, typing Value into the vector of the edit window it
    ''' shows, or cancelling it when Cancel is set.
    ''' </summary>
    Private Shared Sub EditVector(Window As MainWindow, Chunk As Chunk, Name As String, Value As Vector3, Optional Cancel As Boolean = False)
        AnswerWindows(Of EditValueWindow)(Sub(Edit)
                                              ' W is set to 0; only X, Y and Z of the typed value
                                              ' are used.
                                              Edit.VectorEditor1.Value = New Vector4(Value, 0)
                                              If Cancel Then Edit.Button2.PerformClick() Else Edit.Button1.PerformClick()
                                          End Sub, Sub() RunTool(Window, Chunk, Name))
    End Sub

    ''' <summary>
    ''' The rotation (0,90,0) is in degrees about Y. (1,0,0) turned 90 degrees about Y is (0,0,-1),
    ''' and moving that by the kept translation (1,2,3) gives the asserted (1,2,2), so the rotation
    ''' edit keeps the translation. Four decimal places absorb the float error of cos 90°.
    ''' </summary>
    <Fact>
    Public Sub EditsAPositionAndARotation()
        Dim Saved As File = WithFile(Function(File) {New CollisionVectorChunk(File, Chunk.Types.CollisionVector), New OldScenegraphTransformChunk(File, Chunk.Types.OldScenegraphTransform) With {.Transform = Matrix.Translation(1, 2, 3)}},
                                     Sub(Window, File)
                                         EditVector(Window, File.RootChunk.Children(0), "Edit Position...", New Vector3(4, 5, 6))
                                         EditVector(Window, File.RootChunk.Children(1), "Edit Rotation...", New Vector3(0, 90, 0))
                                         ' A cancelled edit must leave the position at (4,5,6),
                                         ' and the position command must not be offered for the
                                         ' transform chunk.
                                         EditVector(Window, File.RootChunk.Children(0), "Edit Position...", New Vector3(7, 7, 7), True)
                                         Assert.DoesNotContain("Edit Position...", MenuTexts(Window, File.RootChunk.Children(1)))
                                     End Sub)
        Assert.Equal(New Vector3(4, 5, 6), DirectCast(Saved.RootChunk.Children(0), CollisionVectorChunk).Vector)
        Dim Transform As Matrix = DirectCast(Saved.RootChunk.Children(1), OldScenegraphTransformChunk).Transform
        Dim Turned As Vector3 = Vector3.TransformCoordinate(New Vector3(1, 0, 0), Transform)
        Assert.Equal(1, Turned.X, 4)
        Assert.Equal(2, Turned.Y, 4)
        Assert.Equal(2, Turned.Z, 4)
    End Sub
End Class
