' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Globalization

Namespace SlimDX

    Public Structure Vector4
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

        Public Sub New(ByVal Value As Vector3, ByVal W As Single)
            Me.New(Value.X, Value.Y, Value.Z, W)
        End Sub

        Friend Function ToSharp() As SharpDX.Vector4
            Return New SharpDX.Vector4(X, Y, Z, W)
        End Function

        Public Shared Function Transform(ByVal Vector As Vector4, ByVal Transformation As Matrix) As Vector4
            Dim Result As SharpDX.Vector4 = SharpDX.Vector4.Transform(Vector.ToSharp(), Transformation.ToSharp())
            Return New Vector4(Result.X, Result.Y, Result.Z, Result.W)
        End Function

        Public Shared Operator =(ByVal Left As Vector4, ByVal Right As Vector4) As Boolean
            Return Left.X = Right.X AndAlso Left.Y = Right.Y AndAlso Left.Z = Right.Z AndAlso Left.W = Right.W
        End Operator

        Public Shared Operator <>(ByVal Left As Vector4, ByVal Right As Vector4) As Boolean
            Return Not Left = Right
        End Operator

        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            Return TypeOf Obj Is Vector4 AndAlso Me = DirectCast(Obj, Vector4)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToSharp().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.CurrentCulture, "X:{0} Y:{1} Z:{2} W:{3}", X, Y, Z, W)
        End Function
    End Structure

End Namespace
