' Declares two parameterless delegate types for rotation and zoom change notifications.
Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl

    Public Delegate Sub RotationChangedEventHandler()
    Public Delegate Sub ZoomChangedEventHandler()

End Class
