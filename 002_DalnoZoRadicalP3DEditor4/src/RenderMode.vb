' Lists the render modes; None shares Normal's value, so the two compare equal.
Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

    Public Enum RenderMode
        Normal
        Colour
        Alpha
        None = Normal
    End Enum

End Class
