Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddGeometryTypes()
        End Sub
    End Module
End Namespace
