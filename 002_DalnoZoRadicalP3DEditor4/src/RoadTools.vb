' Road import and export reuse the generic P3D XML tools and only decide which chunks count as
' road data: intersection locator nodes, cube shapes and road nodes. The import tool also adjusts
' the index supplied by its base. It lowers that index to the position of any top-level chunk that
' contains a "warrow" or "darrow" world mesh, whichever comes first.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo

Friend Class ExportAllRoadsTool
    Inherits ExportAllP3DXMLTool

    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        Return "Export All Roads..."
    End Function

    Public Overrides Function GetToolType() As MainWindow.ToolType
        Return MainWindow.ToolType.Road
    End Function

    ''' <summary>
    ''' Matches the same three types that ImportAllRoadsTool.ShouldIncludeRootChunk accepts by type
    ''' value.
    ''' </summary>
    Protected Overrides Function ShouldIncludeRootChunk(ByVal Chunk As Chunk) As Boolean
        If Chunk.Type = Pure3D.Chunk.Types.IntersectionLocatorNode Then
            Return True
        ElseIf Chunk.Type = Pure3D.Chunk.Types.CubeShape Then
            Return True
        ElseIf Chunk.Type = Pure3D.Chunk.Types.RoadNode Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

Friend Class ImportAllRoadsTool
    Inherits ImportAllP3DXMLTool

    Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
        Return "Import All Roads..."
    End Function

    Public Overrides Function GetToolType() As MainWindow.ToolType
        Return MainWindow.ToolType.Road
    End Function

    ''' <summary>
    ''' Finds the "warrow" and "darrow" world meshes under Chunk and returns the smallest of their
    ''' top-level ancestors' indices and the base index, ignoring any that are -1.
    ''' </summary>
    Protected Overrides Function GetIndex(ByVal Chunk As Chunk) As Integer
        Dim nc1 As NamedChunk = Chunk.GetChildOfType(Of NamedChunk)(Pure3D.Chunk.Types.WorldMesh, "warrow", True)
        Dim nc2 As NamedChunk = Chunk.GetChildOfType(Of NamedChunk)(Pure3D.Chunk.Types.WorldMesh, "darrow", True)
        Dim c1 As Chunk = nc1
        Dim c2 As Chunk = nc2

        If c1 IsNot Nothing Then
            ' Climbs until the current chunk's parent has no parent, leaving the ancestor directly
            ' under the top chunk. IndexOf finds it in Chunk.Children only when Chunk is that top
            ' chunk; otherwise the result is -1.
            While c1.ParentChunk.ParentChunk IsNot Nothing
                c1 = c1.ParentChunk
            End While
        End If

        If c2 IsNot Nothing Then
            While c2.ParentChunk.ParentChunk IsNot Nothing
                c2 = c2.ParentChunk
            End While
        End If

        Dim index1 As Integer
        Dim index2 As Integer

        If c1 IsNot Nothing Then
            index1 = Chunk.Children.IndexOf(c1)
        Else
            index1 = -1
        End If

        If c2 IsNot Nothing Then
            index2 = Chunk.Children.IndexOf(c2)
        Else
            index2 = -1
        End If

        Dim basevalue As Integer = MyBase.GetIndex(Chunk)

        ' -1 means absent on either side, so the smallest real index wins. Example: a base of 7,
        ' warrow's ancestor at 3 and no darrow gives 3; a base of -1 with index1 at 5 gives 5.
        If index1 <> -1 Then
            If basevalue = -1 OrElse index1 < basevalue Then
                basevalue = index1
            End If
        End If

        If index2 <> -1 Then
            If basevalue = -1 OrElse index2 < basevalue Then
                basevalue = index2
            End If
        End If

        Return basevalue
    End Function

    Protected Overrides Function ShouldIncludeRootChunk(ByVal Type As Chunk.Types) As Boolean
        If Type = Chunk.Types.IntersectionLocatorNode Then
            Return True
        ElseIf Type = Chunk.Types.CubeShape Then
            Return True
        ElseIf Type = Chunk.Types.RoadNode Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
