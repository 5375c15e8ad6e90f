' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.

Namespace SlimDX

    Public Structure Plane
        Public Normal As Vector3
        Public D As Single

        Public Sub New(ByVal Point As Vector3, ByVal Normal As Vector3)
            Dim Result As New SharpDX.Plane(Point.ToSharp(), Normal.ToSharp())
            Me.Normal = Vector3.FromSharp(Result.Normal)
            D = Result.D
        End Sub
    End Structure

    Public Structure BoundingBox
        Public Minimum As Vector3
        Public Maximum As Vector3

        Public Sub New(ByVal Minimum As Vector3, ByVal Maximum As Vector3)
            Me.Minimum = Minimum
            Me.Maximum = Maximum
        End Sub
    End Structure

    Public Structure Color4
        Public Red As Single
        Public Green As Single
        Public Blue As Single
        Public Alpha As Single

        Public Shared Widening Operator CType(ByVal Value As System.Drawing.Color) As Color4
            Return New Color4 With {.Red = Value.R / 255.0F, .Green = Value.G / 255.0F, .Blue = Value.B / 255.0F, .Alpha = Value.A / 255.0F}
        End Operator
    End Structure

End Namespace
