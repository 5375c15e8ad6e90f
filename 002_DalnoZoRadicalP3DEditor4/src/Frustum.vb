Imports SlimDX

''' <summary>
''' The six planes of the volume a world-view-projection matrix shows (row vectors, depth 0 to 1
''' as in Direct3D), each as (A, B, C, D) with A, B, C a unit normal pointing inwards.
''' </summary>
Friend Class Frustum
    Private ReadOnly Planes(5) As Vector4

    Public Sub SetModelViewProj(M As Matrix)
        Planes(0) = New Vector4(M.M14 + M.M11, M.M24 + M.M21, M.M34 + M.M31, M.M44 + M.M41) ' left
        Planes(1) = New Vector4(M.M14 - M.M11, M.M24 - M.M21, M.M34 - M.M31, M.M44 - M.M41) ' right
        Planes(2) = New Vector4(M.M14 + M.M12, M.M24 + M.M22, M.M34 + M.M32, M.M44 + M.M42) ' bottom
        Planes(3) = New Vector4(M.M14 - M.M12, M.M24 - M.M22, M.M34 - M.M32, M.M44 - M.M42) ' top
        Planes(4) = New Vector4(M.M13, M.M23, M.M33, M.M43) ' near
        Planes(5) = New Vector4(M.M14 - M.M13, M.M24 - M.M23, M.M34 - M.M33, M.M44 - M.M43) ' far
        For I As Integer = 0 To 5
            Dim Length As Single = New Vector3(Planes(I).X, Planes(I).Y, Planes(I).Z).Length()
            If Length > 0 Then Planes(I) = New Vector4(Planes(I).X / Length, Planes(I).Y / Length, Planes(I).Z / Length, Planes(I).W / Length)
        Next
    End Sub

    ''' <summary>
    ''' True unless the sphere lies wholly outside one of the planes; a sphere that crosses a
    ''' plane counts as inside.
    ''' </summary>
    Public Function ContainsSphere(Centre As Vector3, Radius As Single) As Boolean
        For Each Plane As Vector4 In Planes
            If Plane.X * Centre.X + Plane.Y * Centre.Y + Plane.Z * Centre.Z + Plane.W < -Radius Then Return False
        Next
        Return True
    End Function
End Class
