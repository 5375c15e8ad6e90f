' The editor's own models and shaders, which the model viewer and the shader editor draw with.
Partial Friend Class MainWindow
    Private Shared _EditorFile As Pure3D.File

    ''' <summary>
    ''' The "Editor" resource: the meshes the viewer draws collision shapes with (Cube, Sphere,
    ''' CylinderClosed, CylinderOpen, HemisphereTop, HemisphereBottom, each one unit across), the
    ''' Arrow composite drawable and JointX/Y/Z shaders of skeleton joints, the Shadow shader and
    ''' the Shader mesh of the shader preview. Read on first use; no editor window lists it.
    ''' </summary>
    Public Shared ReadOnly Property EditorFile As Pure3D.File
        Get
            If _EditorFile Is Nothing Then
                Dim File As New Pure3D.File(Nothing)
                Using Stream As New IO.MemoryStream(My.Resources.Editor)
                    File.Load(Stream)
                End Using
                _EditorFile = File
            End If
            Return _EditorFile
        End Get
    End Property
End Class
