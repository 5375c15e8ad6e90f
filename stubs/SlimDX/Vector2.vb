' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Globalization

Namespace SlimDX

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal X As Single, ByVal Y As Single)
            Me.X = X
            Me.Y = Y
        End Sub

        Friend Function ToSharp() As SharpDX.Vector2
            Return New SharpDX.Vector2(X, Y)
        End Function

        Public Shared Function Dot(ByVal Left As Vector2, ByVal Right As Vector2) As Single
            Return SharpDX.Vector2.Dot(Left.ToSharp(), Right.ToSharp())
        End Function

        ''' <summary>
        ''' Through SharpDX, a vector whose length is below about one millionth stays as it is,
        ''' while SlimDX skips only an exact zero length and scales every other vector to length
        ''' one.
        ''' </summary>
        Public Sub Normalize()
            Dim Result As SharpDX.Vector2 = ToSharp()
            Result.Normalize()
            X = Result.X
            Y = Result.Y
        End Sub

        Public Shared Operator -(ByVal Left As Vector2, ByVal Right As Vector2) As Vector2
            Return New Vector2(Left.X - Right.X, Left.Y - Right.Y)
        End Operator

        Public Shared Operator =(ByVal Left As Vector2, ByVal Right As Vector2) As Boolean
            Return Left.X = Right.X AndAlso Left.Y = Right.Y
        End Operator

        Public Shared Operator <>(ByVal Left As Vector2, ByVal Right As Vector2) As Boolean
            Return Not Left = Right
        End Operator

        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            Return TypeOf Obj Is Vector2 AndAlso Me = DirectCast(Obj, Vector2)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToSharp().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.CurrentCulture, "X:{0} Y:{1}", X, Y)
        End Function
    End Structure

End Namespace
