Imports System.Drawing
Imports DalnoZo
Imports SlimDX
Imports SlimDX.Direct3D9

''' <summary>
''' The tests open a file written by WriteModelFile and show one chunk in the Model Viewer of a
''' chunk editor window. They then inspect what the viewer built or drew; the last test checks
''' Frustum on its own.
''' </summary>
Public Class ViewerTests
    Private Shared Function AddMesh(File As File, Parent As Chunk, Mesh As MeshChunk) As MeshChunk
        ' Builds one triangle: three positions indexed 0, 1, 2 in a triangle list, so each mesh
        ' made here counts one primitive.
        Dim Group As New OldPrimGroupChunk(File, 0, "", OldPrimGroupChunk.PrimitiveTypes.TriangleList)
        Group.Add(Mesh)
        Call New PositionListChunk(File, {New Vector3(0, 0, 0), New Vector3(0, 1, 0), New Vector3(1, 0, 0)}).Add(Group)
        Call New IndexListChunk(File, {0UI, 1UI, 2UI}).Add(Group)
        ' The bounds are recomputed once the positions are in place, and only then is the finished
        ' mesh attached to its parent.
        Mesh.UpdateBounds()
        Mesh.Add(Parent)
        Return Mesh
    End Function

    ''' <summary>
    ''' A file of the kinds of chunk the viewer draws: a mesh, a skeleton with a skin, a composite
    ''' drawable with a prop on the skeleton's back right wheel joint, a static world mesh, ground
    ''' collision and a collision object holding a sphere. Each mesh is one triangle.
    ''' </summary>
    Private Shared Function WriteModelFile() As String
        AddTypes()
        Dim File As New File(Nothing)
        Dim Root As Chunk = File.RootChunk
        ' Root order, used by index in the tests: mesh (0), skeleton (1), skin (2), wheel (3), car
        ' (4), world (5), ground collision (6), collision object (7).
        AddMesh(File, Root, New MeshChunk(File, "mesh", 0))
        Dim Skeleton As New SkeletonChunk(File, "skeleton")
        Call New SkeletonJointChunk(File, "root", 0, 0, 0, 0, 0, 0, Matrix.Identity).Add(Skeleton)
        ' Two joints: the root at identity and w0 moved one unit along X.
        Call New SkeletonJointChunk(File, "w0", 0, 0, 0, 0, 0, 0, Matrix.Translation(1, 0, 0)).Add(Skeleton)
        Skeleton.Add(Root)
        Dim Skin As SkinChunk = CreateChunk(File, Chunk.Types.Skin)
        ' The skin and the car both refer to the skeleton above by its name.
        Skin.Name = "skin" : Skin.SkeletonName = "skeleton"
        AddMesh(File, Root, Skin)
        AddMesh(File, Root, New MeshChunk(File, "wheel", 0))
        Dim Drawable As CompositeDrawableChunk = CreateChunk(File, Chunk.Types.CompositeDrawable)
        Drawable.Name = "car" : Drawable.SkeletonName = "skeleton"
        Dim Props As Chunk = CreateChunk(File, Chunk.Types.CompositeDrawablePropList)
        ' The single prop draws the mesh named "wheel", and it is all the car shows.
        Call New CompositeDrawablePropChunk(File, False, 1, "wheel").Add(Props)
        Props.Add(Drawable)
        Drawable.Add(Root)
        Dim World As New StaticWorldMeshChunk(File, "world", 0, 0)
        ' The "ground" mesh sits inside the world chunk, not at the root, so the tests reach its
        ' group through World.Children(0).Children(0).
        AddMesh(File, World, New MeshChunk(File, "ground", 0))
        World.Add(Root)
        ' Ground collision made of one triangle lying in the XZ plane.
        Call New GroundCollisionChunk(File, {0UI, 1UI, 2UI}, {New Vector3(0, 0, 0), New Vector3(0, 0, 1), New Vector3(1, 0, 0)}, {New Vector3(0, 1, 0)}).Add(Root)
        Dim Collision As CollisionObjectChunk = CreateChunk(File, Chunk.Types.CollisionObject)
        Dim Volume As Chunk = CreateChunk(File, Chunk.Types.CollisionVolume)
        Dim Sphere As CollisionSphereChunk = CreateChunk(File, Chunk.Types.CollisionSphere)
        ' A sphere of radius 2 holding one collision vector. The viewer draws it with the editor's
        ' "Sphere" mesh.
        Sphere.SphereRadius = 2
        Call CreateChunk(File, Chunk.Types.CollisionVector).Add(Sphere)
        Sphere.Add(Volume) : Volume.Add(Collision) : Collision.Add(Root)
        Dim FilePath As String = WriteTempFile("model.p3d", {})
        File.Save(FilePath)
        Return FilePath
    End Function

    ''' <summary>
    ''' Opens the chunk in a chunk editor window, as a double click on its node does, and chooses
    ''' the model viewer there.
    ''' </summary>
    Private Shared Function OpenViewer(Window As MainWindow, Chunk As Chunk) As ModelChunkViewer
        ' EditNode opens an editor for the chunk's tree node, reached through the ChunkTag in Tag.
        ' The newest editor window is taken as the one just opened.
        Window.EditNode(DirectCast(Chunk.Tag, MainWindow.ChunkTag).Node)
        Dim EditorWindow As ChunkEditorWindow = Application.OpenForms.OfType(Of ChunkEditorWindow)().Last()
        EditorWindow.ComboBox1.SelectedItem = "Model Viewer"
        ' Pending window messages are handled before the viewer control is looked up. Single fails
        ' the test unless exactly one viewer is in the panel.
        Application.DoEvents()
        Return EditorWindow.Panel1.Controls.OfType(Of ModelChunkViewer)().Single()
    End Function

    ''' <summary>
    ''' The names of the meshes, in the file and in the editor's own file, whose primitive groups
    ''' the viewer has built to draw.
    ''' </summary>
    Private Shared Function DrawnMeshes(Viewer As ModelChunkViewer, Root As Chunk) As String()
        ' Takes meshes and skins at any depth, plus the editor file's own top level meshes such as
        ' "Arrow" and "Sphere". A mesh counts as drawn when the False lookup finds a group already
        ' built for its first child. Names are sorted, so expected lists are alphabetical.
        Return Root.GetChildrenOfType(Of MeshChunk)(Chunk.Types.Mesh, True).Concat(Root.GetChildrenOfType(Of MeshChunk)(Chunk.Types.Skin, True)).
            Concat(MainWindow.EditorFile.RootChunk.GetChildrenOfType(Of MeshChunk)(Chunk.Types.Mesh)).
            Where(Function(Mesh) Viewer.GetPrimitiveGroup(Mesh.Children(0), False) IsNot Nothing).Select(Function(Mesh) Mesh.Name).OrderBy(Function(Name) Name).ToArray()
    End Function

    <Fact>
    Public Sub DrawsAMeshOnTheDeviceAndReleasesItOnClose()
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Mesh As MeshChunk = Window.OpenFile(FilePath).File.RootChunk.Children(0)
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Mesh)
                          ' One frame is processed before the counts and transforms are read.
                          Viewer.Process()
                          Assert.Equal(1, Viewer.Triangles)
                          Assert.Equal(1, Viewer.GetPrimitiveGroup(Mesh.Children(0), False).PrimitiveCount)
                          ' The mesh is drawn at identity, and the view is the inverse of the
                          ' camera matrix.
                          Assert.Equal(Matrix.Identity, Viewer.D3DDevice.GetTransform(TransformState.World))
                          Assert.Equal(Matrix.Invert(Viewer.Camera), Viewer.D3DDevice.GetTransform(TransformState.View))
                          Viewer.FindForm().Close()
                          ' Closing the editor window releases the device and leaves D3DDevice as
                          ' Nothing.
                          Assert.Null(Viewer.D3DDevice)
                          Window.Close()
                      End Sub)
    End Sub

    ''' <summary>
    ''' Index picks a root child: 2 skin, 4 car, 5 world, 6 ground collision, 7 collision object.
    ''' Ground collision draws triangles from no mesh, and showing joints adds the editor's "Arrow"
    ''' mesh beside the skin.
    ''' </summary>
    <Theory>
    <InlineData(2, False, "skin")>
    <InlineData(2, True, "Arrow,skin")>
    <InlineData(4, False, "wheel")>
    <InlineData(5, False, "ground")>
    <InlineData(6, False, "")>
    <InlineData(7, False, "Sphere")>
    Public Sub DrawsWhatEachKindOfChunkHolds(Index As Integer, Joints As Boolean, Meshes As String)
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Root.Children(Index))
                          Viewer.SkeletonJointsToolStripMenuItem.Checked = Joints
                          ' RemoveEmptyEntries turns "" into an empty array for the ground
                          ' collision case.
                          Assert.Equal(Meshes.Split({","c}, StringSplitOptions.RemoveEmptyEntries), DrawnMeshes(Viewer, Root))
                          Assert.True(Viewer.Triangles > 0)
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub WheelsHideWithTheirMenuItem()
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Window.OpenFile(FilePath).File.RootChunk.Children(4))
                          ' The car's one triangle is its wheel prop, so hiding the back wheels
                          ' leaves nothing drawn.
                          Assert.Equal(1, Viewer.Triangles)
                          Viewer.BackWheelsToolStripMenuItem.PerformClick()
                          Assert.Equal(0, Viewer.Triangles)
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub CameraAndViewportWindowsChangeTheView()
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0))
                          Viewer.CameraToolStripMenuItem.PerformClick()
                          Assert.True(Viewer.CameraWindow.Visible)
                          ' The sixth NumericUpDown in the camera window's first control is the
                          ' zoom.
                          Dim Zoom As NumericUpDown = Viewer.CameraWindow.Controls(0).Controls.OfType(Of NumericUpDown)()(5)
                          Zoom.Value = 10
                          Assert.Equal(10, Viewer.Zoom)
                          ' Inverting the view gives the camera matrix back, and its translation
                          ' is the eye. The eye must sit 10 from Centre, to 3 decimal places.
                          Assert.Equal(10, (GetPosition(Matrix.Invert(Viewer.D3DDevice.GetTransform(TransformState.View))) - Viewer.Centre).Length(), 3)

                          ' The viewport dialog is answered with 200 by 150 and OK while its menu
                          ' item runs.
                          AnswerWindows(Of Viewport)(Sub(Dialog)
                                                         Dialog.NumericUpDown1.Value = 200 : Dialog.NumericUpDown2.Value = 150
                                                         Dialog.DialogResult = DialogResult.OK
                                                     End Sub, Sub() Viewer.ViewportToolStripMenuItem.PerformClick())
                          ' After a processed frame, both the control and the back buffer use the
                          ' new size.
                          Viewer.Process()
                          Assert.Equal(New Size(200, 150), Viewer.ClientSize)
                          Assert.Equal(200, Viewer.PresentParameters.BackBufferWidth)
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub CreatesACameraChunkAtTheView()
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Root.Children(0))
                          ' A left drag of 30 by 10 moves the view away from where it started
                          ' before the chunk is made.
                          Viewer.OnMouseDrag(New SizeF(30, 10), MouseButtons.Left)
                          Viewer.CreateCameraChunkToolStripMenuItem.PerformClick()
                          ' The camera chunk is appended as the root's last child.
                          Dim Camera As CameraChunk = Assert.IsType(Of CameraChunk)(Root.Children.Last())
                          Assert.Equal(GetPosition(Viewer.Camera), Camera.Position)
                          ' Look is the third row of the camera matrix, its Z axis.
                          Assert.Equal(New Vector3(Viewer.Camera.M31, Viewer.Camera.M32, Viewer.Camera.M33), Camera.Look)
                          ' The node text ends after the colon because the new camera has an empty
                          ' name.
                          Assert.Equal("Camera: ", Window.TreeView1.Nodes(0).LastNode.Text)
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub PrimitiveGroupsAreBuiltOnceAndDroppedWithTheirChunk()
        Dim FilePath As String = WriteModelFile()
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Root As Chunk = Window.OpenFile(FilePath).File.RootChunk
                          Dim World As Chunk = Root.Children(5)
                          ' World.Children(0) is the ground mesh, and its first child is the
                          ' primitive group.
                          Dim Group As Chunk = World.Children(0).Children(0)
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Root)
                          ' Taken after opening on the root. The next assertion shows that
                          ' processing a frame reuses this same object.
                          Dim Built As ModelChunkViewer.PrimitiveGroup = Viewer.GetPrimitiveGroup(Group, False)
                          Viewer.Process()
                          Assert.Same(Built, Viewer.GetPrimitiveGroup(Group, True))

                          Dim Positions As PositionListChunk = Group.Children(0)
                          Positions.Positions = {New Vector3(0, 0, 0), New Vector3(0, 2, 0), New Vector3(2, 0, 0)}
                          ' Editing the positions and raising a data change makes the next draw
                          ' rebuild the group as a new object.
                          Positions.OnDataChanged(ChangeReasons.Edit)
                          Viewer.Refresh()
                          Assert.NotSame(Built, Viewer.GetPrimitiveGroup(Group, False))
                          Assert.NotNull(Viewer.GetPrimitiveGroup(Group, False))

                          Util.DeleteChunk(World)
                          ' Deleting the world also drops the cached group of its mesh.
                          Assert.Null(Viewer.GetPrimitiveGroup(Group, False))
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub SavesTheViewAsAPNG()
        Dim FilePath As String = WriteModelFile(), ImagePath As String = TempPath("view.png")
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0))
                          AnswerFileDialogs(ImagePath, Sub() Viewer.SaveImageToolStripMenuItem.PerformClick())
                          Using Image As New Bitmap(ImagePath)
                              ' The saved PNG has the same size as the viewer control.
                              Assert.Equal(Viewer.Size, Image.Size)
                          End Using
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub ADynamicWorldMeshsCollisionBoxIsListedOnceWithASphereReachingItsCorners()
        AddTypes()
        Dim Made As New File(Nothing)
        Dim World As Chunk = CreateChunk(Made, Chunk.Types.DynamicWorldMesh)
        Dim Collision As Chunk = CreateChunk(Made, Chunk.Types.CollisionObject), Volume As Chunk = CreateChunk(Made, Chunk.Types.CollisionVolume)
        Dim Box As CollisionOBBChunk = CreateChunk(Made, Chunk.Types.CollisionOBB)
        Box.Length1 = 1.5F : Box.Length2 = 1.5F : Box.Length3 = 1.5F
        ' The four vectors are the origin followed by the three unit axes.
        For Each Vector As Vector3 In {New Vector3(0, 0, 0), New Vector3(1, 0, 0), New Vector3(0, 1, 0), New Vector3(0, 0, 1)}
            Dim VectorChunk As CollisionVectorChunk = CreateChunk(Made, Chunk.Types.CollisionVector)
            VectorChunk.Vector = Vector : VectorChunk.Add(Box)
        Next
        Box.Add(Volume) : Volume.Add(Collision) : Collision.Add(World) : World.Add(Made.RootChunk)
        Dim FilePath As String = WriteTempFile("world.p3d", {})
        Made.Save(FilePath)
        RunOnUIThread(Sub()
                          Dim Window As MainWindow = StartMainWindow()
                          Dim Viewer As ModelChunkViewer = OpenViewer(Window, Window.OpenFile(FilePath).File.RootChunk.Children(0))
                          ' CollisionEntities is private, so it is read by reflection.
                          ' Assert.Single shows the box is listed only once.
                          Dim Entities = DirectCast(GetType(ModelChunkViewer).GetField("CollisionEntities", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Viewer), List(Of ModelChunkViewer.Entity))
                          Dim Prop = DirectCast(DirectCast(Assert.Single(Entities).Renderable, ModelChunkViewer.RenderableList).Renderables.Single(), ModelChunkViewer.PrimitiveGroupsProp)
                          ' A sphere reaching corners 1.5 from the centre along each axis has
                          ' radius sqrt(3 × 1.5²) = 1.5 × sqrt(3), about 2.598, checked to 4
                          ' places.
                          Assert.Equal(1.5 * Math.Sqrt(3), Prop.BoundingSphereRadius, 4)
                          Viewer.FindForm().Close()
                          Window.Close()
                      End Sub)
    End Sub

    <Fact>
    Public Sub FrustumHoldsSpheresInsideOrCrossingItsPlanes()
        ' Camera at the origin looking along +Z; 90 degrees across, clip from 1 to 100.
        Dim Frustum As New Frustum()
        Frustum.SetModelViewProj(Matrix.PerspectiveFovLH(CSng(Math.PI / 2), 1, 1, 100))
        Assert.True(Frustum.ContainsSphere(New Vector3(0, 0, 50), 1))
        ' Behind the camera: even the sphere's far side, at z = -4, falls short of the near plane
        ' at 1.
        Assert.False(Frustum.ContainsSphere(New Vector3(0, 0, -5), 1))
        ' Beyond the far plane: the sphere's nearest point, at z = 105, lies past 100.
        Assert.False(Frustum.ContainsSphere(New Vector3(0, 0, 110), 5))
        ' At 90 degrees the left plane is x = -z. The centre lies 20/sqrt(2), about 14.1, outside
        ' it, which is more than the radius 5.
        Assert.False(Frustum.ContainsSphere(New Vector3(-30, 0, 10), 5))
        ' Here the centre is only 2/sqrt(2), about 1.4, outside the left plane, so the sphere
        ' crosses it and counts as inside.
        Assert.True(Frustum.ContainsSphere(New Vector3(-12, 0, 10), 5))
        ' The sphere's near side, at z = 98, is within the far plane, so crossing that plane also
        ' counts as inside.
        Assert.True(Frustum.ContainsSphere(New Vector3(0, 0, 103), 5))
    End Sub
End Class
