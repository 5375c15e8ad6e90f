' Wall collision tools act on each WallCollisionContainer found under the selected chunk. One
' negates each wall's normal. Another rebuilds the normal from the wall's endpoints in the ground
' plane while keeping the side it faced. Two more plug the container type into the generic P3D XML
' export and import. Edit Rotation, also here, shows a chunk's rotation as Euler angles in
' degrees, rebuilds a matrix from the edited angles and writes back only the rotation part. Every
' edit here that opens a dialog applies only after OK and ends with OnDataChanged.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports DalnoZo

''' <summary>
''' Reverses the facing of the wall in each container found, so running it twice restores the
''' original normals.
''' </summary>
Friend Class FlipAllWallCollisionTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Flip All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollisionContainer) & " Normals"
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.WallCollision
    End Function

    ''' <summary>
    ''' Hidden from context menus. Otherwise it is offered when at least one container exists under
    ''' Chunk2.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then
            Return False
        Else
            Return Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.WallCollisionContainer, True).Length > 0
        End If
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' The same search as IsAvailable supplies the containers, and each is expected to hold a
        ' WallCollision child.
        For Each Container As Pure3D.Chunk In Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.WallCollisionContainer, True)
            Dim wc As WallCollisionChunk = Container.GetChildOfType(Of WallCollisionChunk)(Pure3D.Chunk.Types.WallCollision, False)
            ' Negation keeps the length and only reverses the direction; for example, (0.6, 0,
            ' -0.8) becomes (-0.6, 0, 0.8).
            wc.Normal = -wc.Normal
            wc.OnDataChanged(ChangeReasons.Edit)
        Next
    End Sub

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
End Class

''' <summary>
''' Replaces each wall normal with one perpendicular to its Start-End segment seen from above,
''' keeping whichever side the old normal pointed to.
''' </summary>
Friend Class UpdateAllWallCollisionNormalsTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Update All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollisionContainer) & " Normals"
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.WallCollision
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then
            Return False
        Else
            Return Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.WallCollisionContainer, True).Length > 0
        End If
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        For Each Container As Pure3D.Chunk In Chunk2.GetChildrenOfType(Of Pure3D.Chunk)(Pure3D.Chunk.Types.WallCollisionContainer, True)
            Dim wc As WallCollisionChunk = Container.GetChildOfType(Of WallCollisionChunk)(Pure3D.Chunk.Types.WallCollision, False)
            ' Y is dropped, since each Vector2 holds (X, Z), so the perpendicular is computed in
            ' the ground plane.
            Dim LineNormal As Vector2 = Util.GetLineNormal(New Vector2(wc.Start.X, wc.Start.Z), New Vector2(wc.[End].X, wc.[End].Z))
            ' The sign of the dot product shows whether the old normal lies on the same side as
            ' LineNormal; a dot of exactly 0 counts as positive.
            Dim Sign As Single = Vector2.Dot(LineNormal, New Vector2(wc.Normal.X, wc.Normal.Z))
            If Sign < 0 Then
                Sign = -1
            Else
                Sign = 1
            End If
            ' Vector2.Y maps back to Z and Y is forced to 0. Example: LineNormal (0.6, 0.8) with
            ' old normal (-0.5, 0.3, -0.7) gives a dot of -0.86, so Sign is -1 and the new normal
            ' is (-0.6, 0, -0.8).
            wc.Normal = New Vector3(LineNormal.X, 0, LineNormal.Y) * Sign
            wc.OnDataChanged(ChangeReasons.Edit)
        Next
    End Sub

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
End Class

Friend Class ExportAllWallCollisionTool
    Inherits ExportAllP3DXMLTool

    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        Return "Export All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollisionContainer) & "..."
    End Function

    Public Overrides Function GetToolType() As MainWindow.ToolType
        Return MainWindow.ToolType.WallCollision
    End Function

    ''' <summary>
    ''' Chooses only WallCollisionContainer chunks for the base exporter.
    ''' </summary>
    Protected Overrides Function ShouldIncludeRootChunk(ByVal Chunk As Chunk) As Boolean
        If Chunk.Type = Pure3D.Chunk.Types.WallCollisionContainer Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

Friend Class ImportAllWallCollisionTool
    Inherits ImportAllP3DXMLTool

    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        Return "Import All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollisionContainer) & "..."
    End Function

    Public Overrides Function GetToolType() As MainWindow.ToolType
        Return MainWindow.ToolType.WallCollision
    End Function

    ''' <summary>
    ''' The import side is given a type rather than a chunk and accepts only WallCollisionContainer,
    ''' matching the exporter.
    ''' </summary>
    Protected Overrides Function ShouldIncludeRootChunk(ByVal Type As Chunk.Types) As Boolean
        If Type = Chunk.Types.WallCollisionContainer Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Edits the orientation of transforms, joints, locators, billboards, cameras and collision boxes
''' and cylinders through one degree-based Euler angle dialog.
''' </summary>
Friend Class EditRotationTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Edit Rotation..."
    End Function

    ''' <summary>
    ''' Offered for seven chunk kinds, tested with IsAssignableFrom so derived types qualify too.
    ''' Joints are tested as SkeletonJointChunk here, while OnClick reads them through
    ''' ISkeletonJointChunk.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        End If

        If GetType(CollisionOBBChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(CollisionCylinderChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(OldScenegraphTransformChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(SkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(Locator2MatrixChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(OldBillboardDisplayInfoChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        If GetType(CameraChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using ev As New EditValueWindow
            ' Matrix2 is a structure: every branch below either sets all sixteen fields or assigns
            ' it whole.
            Dim Matrix2 As Matrix
            Dim v3 As Vector3

            ' For matrix-backed chunks the three rotation rows are copied and the translation row
            ' is replaced by 0, 0, 0, 1, so GetEulerAngles sees rotation only.
            If Chunk2.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
                Dim s As OldScenegraphTransformChunk = CType(Chunk2, OldScenegraphTransformChunk)
                Matrix2.M11 = s.Transform.M11
                Matrix2.M12 = s.Transform.M12
                Matrix2.M13 = s.Transform.M13
                Matrix2.M14 = s.Transform.M14

                Matrix2.M21 = s.Transform.M21
                Matrix2.M22 = s.Transform.M22
                Matrix2.M23 = s.Transform.M23
                Matrix2.M24 = s.Transform.M24

                Matrix2.M31 = s.Transform.M31
                Matrix2.M32 = s.Transform.M32
                Matrix2.M33 = s.Transform.M33
                Matrix2.M34 = s.Transform.M34

                Matrix2.M41 = 0
                Matrix2.M42 = 0
                Matrix2.M43 = 0
                Matrix2.M44 = 1
            ElseIf GetType(ISkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
                Dim m As Matrix = CType(Chunk2, ISkeletonJointChunk).RestPose
                Matrix2.M11 = m.M11
                Matrix2.M12 = m.M12
                Matrix2.M13 = m.M13
                Matrix2.M14 = m.M14

                Matrix2.M21 = m.M21
                Matrix2.M22 = m.M22
                Matrix2.M23 = m.M23
                Matrix2.M24 = m.M24

                Matrix2.M31 = m.M31
                Matrix2.M32 = m.M32
                Matrix2.M33 = m.M33
                Matrix2.M34 = m.M34

                Matrix2.M41 = 0
                Matrix2.M42 = 0
                Matrix2.M43 = 0
                Matrix2.M44 = 1
            ElseIf Chunk2.Type = Pure3D.Chunk.Types.Locator2Matrix Then
                Dim l2mc As Locator2MatrixChunk = CType(Chunk2, Locator2MatrixChunk)

                Matrix2.M11 = l2mc.Matrix.M11
                Matrix2.M12 = l2mc.Matrix.M12
                Matrix2.M13 = l2mc.Matrix.M13
                Matrix2.M14 = l2mc.Matrix.M14

                Matrix2.M21 = l2mc.Matrix.M21
                Matrix2.M22 = l2mc.Matrix.M22
                Matrix2.M23 = l2mc.Matrix.M23
                Matrix2.M24 = l2mc.Matrix.M24

                Matrix2.M31 = l2mc.Matrix.M31
                Matrix2.M32 = l2mc.Matrix.M32
                Matrix2.M33 = l2mc.Matrix.M33
                Matrix2.M34 = l2mc.Matrix.M34

                Matrix2.M41 = 0
                Matrix2.M42 = 0
                Matrix2.M43 = 0
                Matrix2.M44 = 1
            ElseIf Chunk2.Type = Pure3D.Chunk.Types.OldBillboardDisplayInfo Then
                Dim s As OldBillboardDisplayInfoChunk = CType(Chunk2, OldBillboardDisplayInfoChunk)
                ' The billboard stores a quaternion. It is turned into a matrix here and back with
                ' Quaternion.RotationMatrix on save.
                Matrix2 = Matrix.RotationQuaternion(s.Rotation)
            ElseIf Chunk2.Type = Pure3D.Chunk.Types.Camera Then
                Dim s As CameraChunk = CType(Chunk2, CameraChunk)
                ' LookAtLH from the origin gives a view matrix. Its inverse carries the camera's
                ' up vector in row 2 and its look direction in row 3, which is where the
                ' write-back reads them.
                Matrix2 = Matrix.Invert(Matrix.LookAtLH(Vector3.Zero, s.Look, s.Up))
            Else
                Dim CollisionVectors As CollisionVectorChunk()
                ' Collision shapes keep their orientation in CollisionVector children. A cylinder
                ' uses only index 1; a box uses indices 1 to 3 as the three matrix rows. Index 0
                ' is neither read nor written here.
                CollisionVectors = Chunk2.GetChildrenOfType(Of CollisionVectorChunk)(Pure3D.Chunk.Types.CollisionVector, False)

                If Chunk2.Type = Pure3D.Chunk.Types.CollisionCylinder Then
                    ' The cylinder's full matrix is derived from its single vector by
                    ' Util.CreateCylinderCollisionMatrix.
                    Matrix2 = Util.CreateCylinderCollisionMatrix(CollisionVectors(1).Vector)
                Else
                    Matrix2.M11 = CollisionVectors(1).Vector.X
                    Matrix2.M12 = CollisionVectors(1).Vector.Y
                    Matrix2.M13 = CollisionVectors(1).Vector.Z
                    Matrix2.M14 = 0

                    Matrix2.M21 = CollisionVectors(2).Vector.X
                    Matrix2.M22 = CollisionVectors(2).Vector.Y
                    Matrix2.M23 = CollisionVectors(2).Vector.Z
                    Matrix2.M24 = 0

                    Matrix2.M31 = CollisionVectors(3).Vector.X
                    Matrix2.M32 = CollisionVectors(3).Vector.Y
                    Matrix2.M33 = CollisionVectors(3).Vector.Z
                    Matrix2.M34 = 0

                    Matrix2.M41 = 0
                    Matrix2.M42 = 0
                    Matrix2.M43 = 0
                    Matrix2.M44 = 1
                End If
            End If

            ' Euler angles come out in radians and are shown in degrees; for example, π/2 becomes
            ' 90.
            v3 = Matrix2.GetEulerAngles

            ev.Text = "Edit Rotation"
            ev.Initialise(New Vector3(v3.X / Math.PI * 180, v3.Y / Math.PI * 180, v3.Z / Math.PI * 180), Nothing, False)

            If ev.ShowDialog = DialogResult.OK Then
                v3 = ev.GetValueVector3 ' This is in Rotations from 0.0 to 360.0

                ' Degrees go back to radians (90 becomes π/2), and CreateMatrix builds a fresh
                ' rotation from them.
                Matrix2 = DalnoZo.Util.CreateMatrix(New Vector3(v3.X / 180 * Math.PI, v3.Y / 180 * Math.PI, v3.Z / 180 * Math.PI))
                ' Only rows 1 to 3 are copied back, so the stored translation row, and with it the
                ' position, is kept.
                If Chunk2.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
                    Dim s As OldScenegraphTransformChunk = CType(Chunk2, OldScenegraphTransformChunk)
                    s.Transform.M11 = Matrix2.M11
                    s.Transform.M12 = Matrix2.M12
                    s.Transform.M13 = Matrix2.M13
                    s.Transform.M14 = Matrix2.M14

                    s.Transform.M21 = Matrix2.M21
                    s.Transform.M22 = Matrix2.M22
                    s.Transform.M23 = Matrix2.M23
                    s.Transform.M24 = Matrix2.M24

                    s.Transform.M31 = Matrix2.M31
                    s.Transform.M32 = Matrix2.M32
                    s.Transform.M33 = Matrix2.M33
                    s.Transform.M34 = Matrix2.M34
                ElseIf GetType(ISkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
                    Dim s As ISkeletonJointChunk = CType(Chunk2, ISkeletonJointChunk)
                    ' Copies, edits and reassigns the matrix, because RestPose returns a Matrix
                    ' structure.
                    Dim m As Matrix = s.RestPose
                    m.M11 = Matrix2.M11
                    m.M12 = Matrix2.M12
                    m.M13 = Matrix2.M13
                    m.M14 = Matrix2.M14

                    m.M21 = Matrix2.M21
                    m.M22 = Matrix2.M22
                    m.M23 = Matrix2.M23
                    m.M24 = Matrix2.M24

                    m.M31 = Matrix2.M31
                    m.M32 = Matrix2.M32
                    m.M33 = Matrix2.M33
                    m.M34 = Matrix2.M34
                    s.RestPose = m
                ElseIf Chunk2.Type = Pure3D.Chunk.Types.Locator2Matrix Then
                    Dim l2mc As Locator2MatrixChunk = CType(Chunk2, Locator2MatrixChunk)

                    l2mc.Matrix.M11 = Matrix2.M11
                    l2mc.Matrix.M12 = Matrix2.M12
                    l2mc.Matrix.M13 = Matrix2.M13
                    l2mc.Matrix.M14 = Matrix2.M14

                    l2mc.Matrix.M21 = Matrix2.M21
                    l2mc.Matrix.M22 = Matrix2.M22
                    l2mc.Matrix.M23 = Matrix2.M23
                    l2mc.Matrix.M24 = Matrix2.M24

                    l2mc.Matrix.M31 = Matrix2.M31
                    l2mc.Matrix.M32 = Matrix2.M32
                    l2mc.Matrix.M33 = Matrix2.M33
                    l2mc.Matrix.M34 = Matrix2.M34
                ElseIf Chunk2.Type = Pure3D.Chunk.Types.OldBillboardDisplayInfo Then
                    Dim s As OldBillboardDisplayInfoChunk = CType(Chunk2, OldBillboardDisplayInfoChunk)
                    s.Rotation = Quaternion.RotationMatrix(Matrix2)
                ElseIf Chunk2.Type = Pure3D.Chunk.Types.Camera Then
                    Dim s As CameraChunk = CType(Chunk2, CameraChunk)
                    ' Look and Up are taken from rows 3 and 2, mirroring the inverted LookAtLH
                    ' used when reading.
                    s.Look = New Vector3(Matrix2.M31, Matrix2.M32, Matrix2.M33)
                    s.Up = New Vector3(Matrix2.M21, Matrix2.M22, Matrix2.M23)
                Else
                    Dim CollisionVectors As CollisionVectorChunk()
                    CollisionVectors = Chunk2.GetChildrenOfType(Of CollisionVectorChunk)(Pure3D.Chunk.Types.CollisionVector, False)

                    ' A cylinder keeps only row 2 of the new matrix as its single vector; a box
                    ' takes all three rows.
                    If Chunk2.Type = Pure3D.Chunk.Types.CollisionCylinder Then
                        CollisionVectors(1).Vector.X = Matrix2.M21
                        CollisionVectors(1).Vector.Y = Matrix2.M22
                        CollisionVectors(1).Vector.Z = Matrix2.M23
                    Else
                        CollisionVectors(1).Vector.X = Matrix2.M11
                        CollisionVectors(1).Vector.Y = Matrix2.M12
                        CollisionVectors(1).Vector.Z = Matrix2.M13

                        CollisionVectors(2).Vector.X = Matrix2.M21
                        CollisionVectors(2).Vector.Y = Matrix2.M22
                        CollisionVectors(2).Vector.Z = Matrix2.M23

                        CollisionVectors(3).Vector.X = Matrix2.M31
                        CollisionVectors(3).Vector.Y = Matrix2.M32
                        CollisionVectors(3).Vector.Z = Matrix2.M33
                    End If
                End If

                ' One notification covers whichever branch ran.
                Chunk2.OnDataChanged(ChangeReasons.Edit)
            End If
        End Using
    End Sub

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.EditValues
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function
End Class
