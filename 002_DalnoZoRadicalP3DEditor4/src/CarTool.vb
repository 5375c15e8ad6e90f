' Adapts the main window's tool interface to per-car tools. Each interface call loads the cars
' from the given chunk through Util.LoadCars, and concrete subclasses supply the tool name and the
' per-car action. When more than one car is loaded, the tool offers one sub-item per car, and the
' clicked sub-item index selects the car passed to the abstract OnClick.
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Pure3D

Friend MustInherit Class CarTool : Implements MainWindow.ITool
#Region "Custom"
  Public Overloads Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
    ' InContextMenu True always makes the tool unavailable. Otherwise it is available when at least one
    ' loaded car passes the per-car check, so a file with no cars gives False.
    If Not InContextMenu Then
      Dim Cars() As Util.Car = Util.LoadCars(Chunk2)
      For Each Car As Util.Car In Cars
        If IsAvailable(Car, Cars) Then Return True
      Next Car
    End If

    Return False
  End Function
  ''' <summary>
  ''' Per-car hook for subclasses, and the base accepts every car. Cars is the whole loaded set, so
  ''' an override can compare one car against the others.
  ''' </summary>
  Public Overridable Overloads Function IsAvailable(ByVal Car As Util.Car, ByVal Cars() As Util.Car) As Boolean
    Return True
  End Function

  Public Overloads Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Chunk, ByVal SubItemIndex As Integer) Implements MainWindow.ITool.OnClick
    Dim Cars() As Util.Car = Util.LoadCars(Chunk2)

    ' A sub-item index of -1 is mapped to the first car, so index 2 picks Cars(2) and -1 picks
    ' Cars(0).
    Dim Car As Util.Car = Cars(If(SubItemIndex = -1, 0, SubItemIndex))

    OnClick(Chunk2, Car, Cars)
  End Sub
  Public MustOverride Overloads Sub OnClick(ByVal Chunk As Chunk, ByVal Car As Util.Car, ByVal Cars() As Util.Car)
#End Region

#Region "ITool"
  Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
    Return MainWindow.ToolType.Car
  End Function
  Public MustOverride Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Chunk) As String Implements MainWindow.ITool.GetName

  Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
    Return Nothing
  End Function
  Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown : End Sub
  Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
    Return False
  End Function
  Public Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
    Dim Cars() As Util.Car = Util.LoadCars(Chunk2)

    ' With zero or one car the result is Nothing rather than a one-item list, and each name gets a
    ' trailing ellipsis.
    If Cars.Count > 1 Then
      ' Return the names

      Dim Names As New List(Of String)
      For Each Car As Util.Car In Cars : Names.Add(Car.Name & "...") : Next
      Return Names.ToArray
    End If

    Return Nothing
  End Function
  Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
    Return True
  End Function
#End Region
End Class
