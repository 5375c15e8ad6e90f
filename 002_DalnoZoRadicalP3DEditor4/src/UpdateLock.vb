''' <summary>
''' A counter of nested locks that keeps change handlers from acting on changes that code makes
''' itself; it is locked while the count is above zero.
''' </summary>
Public Class UpdateLock
    Private Count As Integer

    Public Sub New(Optional InitialCount As Integer = 0)
        Count = InitialCount
    End Sub

    Public Sub Lock()
        Count += 1
    End Sub

    Public Sub Unlock()
        Count -= 1
    End Sub

    Public Function IsLocked() As Boolean
        Return Count > 0
    End Function
End Class
