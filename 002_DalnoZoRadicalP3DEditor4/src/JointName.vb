' Holds a joint's name and its 3D position as public fields, set once by the constructor.
Imports SlimDX

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

    Public Class JointName
        Public Name As String
        Public Position As Vector3

        Public Sub New(ByVal Name As String, ByVal Position As Vector3)
            Me.Name = Name
            Me.Position = Position
        End Sub
    End Class

End Class
