Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddWorldTypes()
        End Sub
    End Module
End Namespace
