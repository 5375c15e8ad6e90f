Imports SlimDX

' The editor's files call these as Util.X, which binds to this module before any imported one.
Partial Module Util
    Public Function ShowFileDialogue(Dialog As FileDialog, Optional Owner As IWin32Window = Nothing) As DialogResult
        Return DalnoZo.Util.ShowFileDialogue(Dialog, Owner)
    End Function

    Public Function GetReferencedChunk(Of T As NamedChunk)(Chunk As Chunk, Identifiers As Chunk.Types(), Name As String) As T
        Return References.GetReferencedChunk(Of T)(Chunk, Identifiers, Name)
    End Function

    ''' <summary>
    ''' The unit normal of a triangle whose corners run clockwise seen from the front.
    ''' </summary>
    Public Function GetTriangleNormal(V1 As Vector3, V2 As Vector3, V3 As Vector3) As Vector3
        Return Vector3.Normalize(Vector3.Cross(V2 - V1, V3 - V1))
    End Function
End Module
