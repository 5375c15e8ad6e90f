' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
Imports System.Globalization

Namespace SlimDX

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property

        Friend Function ToSharp() As SharpDX.Vector3
            Return New SharpDX.Vector3(X, Y, Z)
        End Function

        Friend Shared Function FromSharp(ByVal Value As SharpDX.Vector3) As Vector3
            Return New Vector3(Value.X, Value.Y, Value.Z)
        End Function

        Public Function Length() As Single
            Return ToSharp().Length()
        End Function

        Public Sub Normalize()
            Dim Result As Vector3 = Normalize(Me)
            X = Result.X
            Y = Result.Y
            Z = Result.Z
        End Sub

        ''' <summary>
        ''' The work is done by SharpDX, so a vector shorter than about one millionth comes back
        ''' unchanged, while SlimDX leaves only an exact zero length unnormalized; the instance
        ''' Normalize above goes through here too.
        ''' </summary>
        Public Shared Function Normalize(ByVal Vector As Vector3) As Vector3
            Return FromSharp(SharpDX.Vector3.Normalize(Vector.ToSharp()))
        End Function

        Public Shared Function Dot(ByVal Left As Vector3, ByVal Right As Vector3) As Single
            Return SharpDX.Vector3.Dot(Left.ToSharp(), Right.ToSharp())
        End Function

        Public Shared Function Cross(ByVal Left As Vector3, ByVal Right As Vector3) As Vector3
            Return FromSharp(SharpDX.Vector3.Cross(Left.ToSharp(), Right.ToSharp()))
        End Function

        Public Shared Function TransformCoordinate(ByVal Coordinate As Vector3, ByVal Transform As Matrix) As Vector3
            Return FromSharp(SharpDX.Vector3.TransformCoordinate(Coordinate.ToSharp(), Transform.ToSharp()))
        End Function

        Public Shared Operator +(ByVal Left As Vector3, ByVal Right As Vector3) As Vector3
            Return New Vector3(Left.X + Right.X, Left.Y + Right.Y, Left.Z + Right.Z)
        End Operator

        Public Shared Operator -(ByVal Left As Vector3, ByVal Right As Vector3) As Vector3
            Return New Vector3(Left.X - Right.X, Left.Y - Right.Y, Left.Z - Right.Z)
        End Operator

        Public Shared Operator -(ByVal Value As Vector3) As Vector3
            Return New Vector3(-Value.X, -Value.Y, -Value.Z)
        End Operator

        Public Shared Operator *(ByVal Value As Vector3, ByVal Scale As Single) As Vector3
            Return New Vector3(Value.X * Scale, Value.Y * Scale, Value.Z * Scale)
        End Operator

        Public Shared Operator *(ByVal Scale As Single, ByVal Value As Vector3) As Vector3
            Return Value * Scale
        End Operator

        Public Shared Operator =(ByVal Left As Vector3, ByVal Right As Vector3) As Boolean
            Return Left.X = Right.X AndAlso Left.Y = Right.Y AndAlso Left.Z = Right.Z
        End Operator

        Public Shared Operator <>(ByVal Left As Vector3, ByVal Right As Vector3) As Boolean
            Return Not Left = Right
        End Operator

        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            Return TypeOf Obj Is Vector3 AndAlso Me = DirectCast(Obj, Vector3)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToSharp().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.CurrentCulture, "X:{0} Y:{1} Z:{2}", X, Y, Z)
        End Function
    End Structure

End Namespace
