' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Globalization

Namespace SlimDX

    Public Structure Quaternion
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal W As Single)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
            Me.W = W
        End Sub

        Friend Function ToSharp() As SharpDX.Quaternion
            Return New SharpDX.Quaternion(X, Y, Z, W)
        End Function

        Friend Shared Function FromSharp(ByVal Value As SharpDX.Quaternion) As Quaternion
            Return New Quaternion(Value.X, Value.Y, Value.Z, Value.W)
        End Function

        Public Shared Function RotationMatrix(ByVal Value As Matrix) As Quaternion
            Return FromSharp(SharpDX.Quaternion.RotationMatrix(Value.ToSharp()))
        End Function

        Public Shared Operator =(ByVal Left As Quaternion, ByVal Right As Quaternion) As Boolean
            Return Left.X = Right.X AndAlso Left.Y = Right.Y AndAlso Left.Z = Right.Z AndAlso Left.W = Right.W
        End Operator

        Public Shared Operator <>(ByVal Left As Quaternion, ByVal Right As Quaternion) As Boolean
            Return Not Left = Right
        End Operator

        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            Return TypeOf Obj Is Quaternion AndAlso Me = DirectCast(Obj, Quaternion)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToSharp().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.CurrentCulture, "X:{0} Y:{1} Z:{2} W:{3}", X, Y, Z, W)
        End Function
    End Structure

End Namespace
