' Edit Position opens a vector dialog for a chunk's position and writes the edited value back.
' Where the position is read from depends on the chunk. A scenegraph transform and a skeleton
' joint's rest pose keep it in their matrix's translation row; any other chunk is treated as a
' collision vector and uses its Vector. Changes are applied only on OK and are followed by
' OnDataChanged.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports DalnoZo

Friend Class EditPositionTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Edit Position..."
    End Function

    ''' <summary>
    ''' IsAvailable accepts only CollisionVectorChunk and types derived from it, while OnClick also
    ''' has branches for scenegraph transforms and skeleton joints.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        End If

        If GetType(CollisionVectorChunk).IsAssignableFrom(Chunk2.GetType) Then
            Return True
        End If

        Return False
    End Function

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        Using ev As New EditValueWindow

            Dim v3 As Vector3
            ' create the vector
            If Chunk2.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
                Dim s As OldScenegraphTransformChunk = CType(Chunk2, OldScenegraphTransformChunk)
                ' M41, M42 and M43 form the translation row of the row-major matrix.
                v3.X = s.Transform.M41
                v3.Y = s.Transform.M42
                v3.Z = s.Transform.M43
            ElseIf GetType(ISkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
                Dim m As Matrix = CType(Chunk2, ISkeletonJointChunk).RestPose
                v3.X = m.M41
                v3.Y = m.M42
                v3.Z = m.M43
            Else
                ' Any chunk that is neither a transform nor a joint is cast to
                ' CollisionVectorChunk, and the cast throws if it is not one.
                v3 = CType(Chunk2, CollisionVectorChunk).Vector
            End If

            ev.Text = "Edit Position"
            ev.Initialise(v3, Nothing, False)

            If ev.ShowDialog() = DialogResult.OK Then
                v3 = ev.GetValueVector3

                If Chunk2.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
                    Dim s As OldScenegraphTransformChunk = CType(Chunk2, OldScenegraphTransformChunk)
                    s.Transform.M41 = v3.X
                    s.Transform.M42 = v3.Y
                    s.Transform.M43 = v3.Z
                ElseIf GetType(ISkeletonJointChunk).IsAssignableFrom(Chunk2.GetType) Then
                    Dim s As ISkeletonJointChunk = CType(Chunk2, ISkeletonJointChunk)
                    ' Matrix is a structure, so RestPose hands back a copy. It is edited as a
                    ' local and assigned back, because editing it in place would not reach the
                    ' chunk.
                    Dim m As Matrix = s.RestPose
                    m.M41 = v3.X
                    m.M42 = v3.Y
                    m.M43 = v3.Z
                    s.RestPose = m
                Else
                    CType(Chunk2, CollisionVectorChunk).Vector = v3
                End If
                ' One notification covers whichever of the three branches ran.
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
