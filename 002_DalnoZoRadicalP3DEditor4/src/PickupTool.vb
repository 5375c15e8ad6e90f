Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun

''' <summary>
''' Base class for tools that act on one pickup loaded from the selected chunk. Subclasses supply
''' the name and the action, and may narrow which pickups qualify.
''' </summary>
Friend MustInherit Class PickupTool : Implements MainWindow.ITool
    ' The pickups the submenu was last built from, which IsEnabled checks one by one.
    Private SubItemPickups As Simpsons.HitAndRun.Util.Pickup()
    Public MustOverride Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName
    Public MustOverride Sub OnClick(ByVal Chunk As Chunk, ByVal Pickup As Simpsons.HitAndRun.Util.Pickup)
    ''' <summary>
    ''' Shown only if InContextMenu is False and at least one pickup passes the per-pickup check.
    ''' With no pickups the tool is hidden.
    ''' </summary>
    Public Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If InContextMenu Then Return False

        For Each Pickup As Simpsons.HitAndRun.Util.Pickup In Simpsons.HitAndRun.Util.LoadPickups(Chunk2)
            If IsAvailable(Pickup) Then
                Return True
            End If
        Next

        Return False
    End Function
    Public Overridable Function IsAvailable(ByVal Pickup As Simpsons.HitAndRun.Util.Pickup) As Boolean
        Return True
    End Function
    Public Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
        ' SubItemIndex -1 means no submenu was used, so the first pickup is taken. Sub-item
        ' indexes rely on LoadPickups returning the same order here as in GetSubItemNames.
        Dim Pickup As Simpsons.HitAndRun.Util.Pickup = Simpsons.HitAndRun.Util.LoadPickups(Chunk2)(If(SubItemIndex = -1, 0, SubItemIndex))
        OnClick(Chunk2, Pickup)
    End Sub
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Pickup
    End Function
    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function
    Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
    End Sub
    Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function
    Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Dim Pickups As Simpsons.HitAndRun.Util.Pickup() = Simpsons.HitAndRun.Util.LoadPickups(Chunk2)
        SubItemPickups = Pickups
        ' A submenu appears only with two or more pickups. It lists every pickup; those the
        ' per-pickup IsAvailable rejects are disabled by IsEnabled.
        If Pickups.Count > 1 Then
            Dim Result As New List(Of String)
            For Each Pickup As Simpsons.HitAndRun.Util.Pickup In Pickups
                Result.Add(Pickup.Name & "...")
            Next
            Return Result.ToArray
        Else
            Return Nothing
        End If
    End Function
    Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return SubItemIndex = -1 OrElse IsAvailable(SubItemPickups(SubItemIndex))
    End Function
End Class
