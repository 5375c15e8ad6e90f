Imports HitAndRunUtil = DalnoZo.Radical.Simpsons.HitAndRun.Util

' The Hit & Run helpers that the editor's files call as Util.X: classes cannot be forwarded, so
' Car and TextEntry are the editor's own, made from the library's.
Partial Module Util
    Public Class Car : Inherits HitAndRunUtil.Car
    End Class

    Public Function LoadCars(Chunk As Chunk) As Car()
        Return HitAndRunUtil.LoadCars(Chunk).Select(Function(C) New Car With {.Name = C.Name}).ToArray()
    End Function

    Public Class TextEntry : Inherits HitAndRunUtil.TextEntry
    End Class

    Private _TextEntries As New Dictionary(Of UInt32, TextEntry)

    ''' <summary>
    ''' The library's known string names, made again whenever the library has added some.
    ''' </summary>
    Public ReadOnly Property TextEntries As Dictionary(Of UInt32, TextEntry)
        Get
            If _TextEntries.Count <> HitAndRunUtil.TextEntries.Count Then
                _TextEntries = HitAndRunUtil.TextEntries.ToDictionary(Function(Entry) Entry.Key, Function(Entry) New TextEntry With {.Name = Entry.Value.Name})
            End If
            Return _TextEntries
        End Get
    End Property
End Module
