' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Globalization
Imports System.Linq

Namespace SlimDX

    <Serializable>
    Public Structure Matrix
        Public M11, M12, M13, M14 As Single
        Public M21, M22, M23, M24 As Single
        Public M31, M32, M33, M34 As Single
        Public M41, M42, M43, M44 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return FromSharp(SharpDX.Matrix.Identity)
            End Get
        End Property

        Friend Function ToSharp() As SharpDX.Matrix
            Return New SharpDX.Matrix(M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44)
        End Function

        Friend Shared Function FromSharp(ByVal Value As SharpDX.Matrix) As Matrix
            Dim Result As New Matrix
            Result.Assign(Value)
            Return Result
        End Function

        Private Sub Assign(ByVal Value As SharpDX.Matrix)
            M11 = Value.M11 : M12 = Value.M12 : M13 = Value.M13 : M14 = Value.M14
            M21 = Value.M21 : M22 = Value.M22 : M23 = Value.M23 : M24 = Value.M24
            M31 = Value.M31 : M32 = Value.M32 : M33 = Value.M33 : M34 = Value.M34
            M41 = Value.M41 : M42 = Value.M42 : M43 = Value.M43 : M44 = Value.M44
        End Sub

        Public Sub Invert()
            Assign(SharpDX.Matrix.Invert(ToSharp()))
        End Sub

        Public Shared Function Invert(ByVal Value As Matrix) As Matrix
            Return FromSharp(SharpDX.Matrix.Invert(Value.ToSharp()))
        End Function

        Public Function Decompose(ByRef Scale As Vector3, ByRef Rotation As Quaternion, ByRef Translation As Vector3) As Boolean
            Dim S, T As SharpDX.Vector3
            Dim R As SharpDX.Quaternion
            Dim Result As Boolean = ToSharp().Decompose(S, R, T)
            Scale = Vector3.FromSharp(S)
            Rotation = Quaternion.FromSharp(R)
            Translation = Vector3.FromSharp(T)
            Return Result
        End Function

        Public Shared Function LookAtLH(ByVal Eye As Vector3, ByVal Target As Vector3, ByVal Up As Vector3) As Matrix
            Return FromSharp(SharpDX.Matrix.LookAtLH(Eye.ToSharp(), Target.ToSharp(), Up.ToSharp()))
        End Function

        Public Shared Function PerspectiveFovLH(ByVal Fov As Single, ByVal Aspect As Single, ByVal ZNear As Single, ByVal ZFar As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.PerspectiveFovLH(Fov, Aspect, ZNear, ZFar))
        End Function

        Public Shared Function RotationX(ByVal Angle As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.RotationX(Angle))
        End Function

        Public Shared Function RotationY(ByVal Angle As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.RotationY(Angle))
        End Function

        Public Shared Function RotationZ(ByVal Angle As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.RotationZ(Angle))
        End Function

        Public Shared Function RotationQuaternion(ByVal Rotation As Quaternion) As Matrix
            Return FromSharp(SharpDX.Matrix.RotationQuaternion(Rotation.ToSharp()))
        End Function

        Public Shared Function Scaling(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.Scaling(X, Y, Z))
        End Function

        Public Shared Function Translation(ByVal Amount As Vector3) As Matrix
            Return FromSharp(SharpDX.Matrix.Translation(Amount.ToSharp()))
        End Function

        Public Shared Function Translation(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Matrix
            Return FromSharp(SharpDX.Matrix.Translation(X, Y, Z))
        End Function

        Public Shared Operator *(ByVal Left As Matrix, ByVal Right As Matrix) As Matrix
            Return FromSharp(Left.ToSharp() * Right.ToSharp())
        End Operator

        ''' <summary>
        ''' SequenceEqual compares with Single.Equals, so NaN entries in the same place count as
        ''' equal, unlike SlimDX, which compares each element with the = operator, where NaN never
        ''' equals anything.
        ''' </summary>
        Public Shared Operator =(ByVal Left As Matrix, ByVal Right As Matrix) As Boolean
            Return Left.ToSharp().ToArray().SequenceEqual(Right.ToSharp().ToArray())
        End Operator

        Public Shared Operator <>(ByVal Left As Matrix, ByVal Right As Matrix) As Boolean
            Return Not Left = Right
        End Operator

        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            Return TypeOf Obj Is Matrix AndAlso Me = DirectCast(Obj, Matrix)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToSharp().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.CurrentCulture, "[M11:{0} M12:{1} M13:{2} M14:{3}] [M21:{4} M22:{5} M23:{6} M24:{7}] [M31:{8} M32:{9} M33:{10} M34:{11}] [M41:{12} M42:{13} M43:{14} M44:{15}]",
                M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44)
        End Function
    End Structure

End Namespace
