' Defines the vertex layout passed to DrawUserPrimitives: position, normal, two packed ARGB
' colours and UV.
Imports SlimDX

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

    Public Structure OldPrimGroupVertex
        Public Position As Vector3
        Public Normal As Vector3
        Public Colour As Integer
        Public Colour2 As Integer
        Public UV As Vector2
    End Structure

End Class
