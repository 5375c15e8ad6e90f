''' <summary>
''' Converts the triangle-list and triangle-strip primitive groups under the selected chunk into
''' line lists of their unique edges, changing the chunks in place. IsAvailable reports whether any
''' such group exists. OnClick asks for confirmation and then runs MakeWireframe, which recurses
''' down to each group. For each group, the triangles are rebuilt from the index list, or from
''' vertex order if there is none. Their edges are deduplicated through ContainsLine and written
''' into the existing or a new IndexList chunk. Last, the group is switched to LineList with
''' NumIndices updated, so a converted group no longer counts as available.
''' </summary>
Class MakeWireframeTool
    Implements MainWindow.ITool

    Public Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
        Return "Convert To Wireframe"
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Model
    End Function

    ''' <summary>
    ''' The recursion stops at any OldPrimGroupChunk. Groups of other primitive types, including
    ''' LineList after conversion, return False, and their children are not searched.
    ''' </summary>
    Private Function HasNonWireframeOldPrimitiveGroups(ByVal Chunk As Pure3D.Chunk) As Boolean
        If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            Dim PrimChunk As Pure3D.OldPrimGroupChunk = DirectCast(Chunk, Pure3D.OldPrimGroupChunk)
            If PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList Then
                Return True
            ElseIf PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                Return True
            End If
        Else
            For Each ChildChunk As Pure3D.Chunk In Chunk.Children
                If HasNonWireframeOldPrimitiveGroups(ChildChunk) Then Return True
            Next
        End If
        Return False
    End Function

    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        Else
            Return HasNonWireframeOldPrimitiveGroups(Chunk2)
        End If
    End Function

    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    ''' <summary>
    ''' The list is read as consecutive pairs, each pair being one edge, and a match counts in
    ''' either direction. For {0,1,1,2}, the call ContainsLine(2,1) matches the pair (1,2) and
    ''' returns True. Each check is a linear scan, so the total cost grows with the square of the
    ''' edge count.
    ''' </summary>
    Private Shared Function ContainsLine(ByVal Indices As List(Of UInt32), ByVal Index As UInt32, ByVal Index2 As UInt32) As Boolean
        For I As Integer = 0 To (Indices.Count + 1) \ 2 - 1
            If (Indices(I * 2 + 0) = Index AndAlso Indices(I * 2 + 1) = Index2) OrElse (Indices(I * 2 + 0) = Index2 AndAlso Indices(I * 2 + 1) = Index) Then Return True
        Next
        Return False
    End Function

    Private Sub MakeWireframe(ByVal Chunk As Pure3D.Chunk)
        If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(Chunk.GetType()) Then
            Dim PrimChunk As Pure3D.OldPrimGroupChunk = DirectCast(Chunk, Pure3D.OldPrimGroupChunk)
            If PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList OrElse PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                'Old primitive group chunk code
                Dim IndexListChunk As Pure3D.IndexListChunk = PrimChunk.GetIndexList()
                Dim IndicesCount As Integer
                If IndexListChunk IsNot Nothing Then
                    IndicesCount = IndexListChunk.Indices.Count
                Else
                    ' With no index list, the vertices are used in their stored order, so the
                    ' position count serves as the index count.
                    IndicesCount = PrimChunk.GetPositionList().Positions.Count
                End If
                Dim TriangleCount As Integer
                If PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                    ' A strip of n indices holds n-2 triangles, so 5 indices give 3. A list holds
                    ' n\3 triangles, so 7 indices give 2 and the leftover index is dropped.
                    TriangleCount = IndicesCount - 2
                Else
                    TriangleCount = IndicesCount \ 3
                End If
                Dim NewIndices As New List(Of UInt32)
                For TriangleIndex As Integer = 0 To TriangleCount - 1
                    Dim Index0, Index1, Index2 As Integer
                    If PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                        ' Odd-numbered strip triangles take their indices in reverse order, so
                        ' triangle 1 uses positions 3, 2 and 1. Triangle 2 uses positions 2, 3 and
                        ' 4.
                        If TriangleIndex Mod 2 = 1 Then
                            Index0 = TriangleIndex + 2
                            Index1 = TriangleIndex + 1
                            Index2 = TriangleIndex + 0
                        Else
                            Index0 = TriangleIndex + 0
                            Index1 = TriangleIndex + 1
                            Index2 = TriangleIndex + 2
                        End If
                    Else
                        ' In a list, triangle t uses positions 3t to 3t+2, so t=2 uses 6, 7 and 8.
                        Index0 = TriangleIndex * 3 + 0
                        Index1 = TriangleIndex * 3 + 1
                        Index2 = TriangleIndex * 3 + 2
                    End If
                    Dim Index0I, Index1I, Index2I As UInt32
                    ' Positions map to vertex indices through the index list. With no index list,
                    ' the position itself is the vertex index.
                    If IndexListChunk IsNot Nothing Then
                        Index0I = IndexListChunk.Indices(Index0)
                        Index1I = IndexListChunk.Indices(Index1)
                        Index2I = IndexListChunk.Indices(Index2)
                    Else
                        Index0I = CUInt(Index0)
                        Index1I = CUInt(Index1)
                        Index2I = CUInt(Index2)
                    End If

                    If PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                        ' A strip triangle with a repeated vertex index is skipped, which keeps
                        ' zero-length lines out of the result. Triangle lists are not checked this
                        ' way.
                        If Index0I = Index1I OrElse Index0I = Index2I OrElse Index1I = Index2I Then
                            Continue For
                        End If
                    End If

                    ' Each of the three edges is added only if it is not already present in either
                    ' direction. For triangles (0,1,2) then (2,1,3), the second triangle skips 2-1
                    ' and adds 1-3 and 3-2. That leaves 5 edges, or 10 indices.
                    If Not ContainsLine(NewIndices, Index0I, Index1I) Then
                        NewIndices.Add(Index0I)
                        NewIndices.Add(Index1I)
                    End If
                    If Not ContainsLine(NewIndices, Index1I, Index2I) Then
                        NewIndices.Add(Index1I)
                        NewIndices.Add(Index2I)
                    End If
                    If Not ContainsLine(NewIndices, Index2I, Index0I) Then
                        NewIndices.Add(Index2I)
                        NewIndices.Add(Index0I)
                    End If
                Next
                ' An existing index list has its array replaced and raises an Edit change.
                ' Otherwise a new IndexList chunk holding the edges is created and added under the
                ' group with Create.
                If IndexListChunk IsNot Nothing Then
                    'Modifying existing indices
                    IndexListChunk.Indices = NewIndices.ToArray()
                    IndexListChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
                Else
                    'Adding a new index list
                    IndexListChunk = New Pure3D.IndexListChunk(PrimChunk.File, Pure3D.Chunk.Types.IndexList)
                    IndexListChunk.Indices = NewIndices.ToArray()
                    IndexListChunk.Add(PrimChunk, -1, Pure3D.ChangeReasons.Create)
                End If
                ' Setting LineList and NumIndices (two per edge) keeps the group's header in step
                ' with its index list. It also makes HasNonWireframeOldPrimitiveGroups skip this
                ' group from now on.
                PrimChunk.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.LineList
                PrimChunk.NumIndices = CUInt(NewIndices.Count)
                PrimChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
            End If
        Else
            ' Chunks that are not primitive groups pass the work on to their children.
            For Each ChildChunk As Pure3D.Chunk In Chunk.Children
                MakeWireframe(ChildChunk)
            Next
        End If
    End Sub

    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' A root chunk, one with no parent, is described as the entire file. Only a No answer
        ' cancels the conversion.
        If TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.YesNo, "This will convert mesh data for " & If(Chunk2.ParentChunk Is Nothing, "the entire file", "this chunk") & " to wireframe." & vbCrLf & vbCrLf & "This action is irreversible and you should not run it on your only copy of " & If(Chunk2.ParentChunk Is Nothing, "a file", "this chunk") & "." & vbCrLf & vbCrLf & "Are you sure you'd like to proceed?", Nothing, False, False) = TaskMessage.TaskMessageResult.No Then Exit Sub

        MakeWireframe(Chunk2)
    End Sub

    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class
