' Provides tools that edit the normal of a wall collision chunk. The tool can be chosen either on
' that chunk or on a container that holds one. The public OnClick resolves a container to its wall
' collision child and then calls the protected overload, so subclasses always receive the
' WallCollisionChunk itself. One subclass negates the stored normal. The other rebuilds the normal
' from the wall's start and end points on the X/Z plane, keeping whichever side the old normal
' faced. Both call OnDataChanged afterwards with ChangeReasons.Edit.
Imports DalnoZo.Radical.Pure3D
Imports SlimDX

Friend MustInherit Class WallCollisionTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    ''' <summary>
    ''' Subclasses do their edit here, on an already resolved wall collision chunk.
    ''' </summary>
    Protected MustOverride Sub OnClick(Chunk2 As WallCollisionChunk)

    Public Overridable Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        Else
            ' A container counts only when it has a wall collision child, and a bare chunk counts
            ' when its class is WallCollisionChunk or derives from it.
            If Chunk2.Type = Pure3D.Chunk.Types.WallCollisionContainer AndAlso Chunk2.GetChildOfType(Of WallCollisionChunk)(Pure3D.Chunk.Types.WallCollision, False) IsNot Nothing Then
                Return True
            ElseIf GetType(WallCollisionChunk).IsAssignableFrom(Chunk2.GetType) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' IsAvailable has already made sure that a container holds a wall collision child, so the
    ''' lookup here finds that child for the overload.
    ''' </summary>
    Public Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        If Chunk2.Type = Pure3D.Chunk.Types.WallCollisionContainer Then
            ' The argument's type picks the protected overload, not this public one, so the call
            ' does not recurse.
            Me.OnClick(Chunk2.GetChildOfType(Of WallCollisionChunk)(Pure3D.Chunk.Types.WallCollision, False))
            Return
        End If

        OnClick(DirectCast(Chunk2, WallCollisionChunk))
    End Sub

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.WallCollision
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class

Friend Class FlipWallCollisionTool : Inherits WallCollisionTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Flip " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollision) & " Normal"
    End Function

    Protected Overrides Sub OnClick(Chunk2 As WallCollisionChunk)
        ' Negating the vector turns all three components around, so the wall faces the opposite
        ' way.
        Chunk2.Normal = -Chunk2.Normal
        Chunk2.OnDataChanged(ChangeReasons.Edit)
    End Sub

End Class

Friend Class UpdateWallCollisionNormalTool : Inherits WallCollisionTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Update " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.WallCollision) & " Normal"
    End Function

    Protected Overrides Sub OnClick(Chunk2 As WallCollisionChunk)
        ' Only X and Z of the start and end points are used, so the wall's height plays no part
        ' and the result lies flat.
        Dim LineNormal = Util.GetLineNormal(New Vector2(Chunk2.Start.X, Chunk2.Start.Z), New Vector2(Chunk2.End.X, Chunk2.End.Z))
        Dim Sign = Vector2.Dot(LineNormal, New Vector2(Chunk2.Normal.X, Chunk2.Normal.Z))
        ' The sign of the dot product keeps the new normal on the old normal's side. For example,
        ' an old normal facing away from LineNormal gives Sign = -1, so LineNormal is flipped. A
        ' zero dot product counts as the same side.
        If Sign < 0.0F Then
            Sign = -1.0F
        Else
            Sign = 1.0F
        End If
        ' The 2D result is lifted back to 3D with Y set to 0. For example, LineNormal (1, 0) with
        ' Sign -1 gives the normal (-1, 0, 0).
        Chunk2.Normal = New Vector3(LineNormal.X, 0.0F, LineNormal.Y) * Sign
        Chunk2.OnDataChanged(ChangeReasons.Edit)
    End Sub

End Class
