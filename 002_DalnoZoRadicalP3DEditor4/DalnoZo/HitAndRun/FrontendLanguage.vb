Imports DalnoZo.Radical.Pure3D

Namespace DalnoZo.Radical.Simpsons.HitAndRun
    ''' <summary>
    ''' The strings of a FrontendLanguageChunk as a list of entries (name hash and string) that
    ''' can be edited and saved back.
    ''' </summary>
    Public Class FrontendLanguage
        Public Class Entry
            Public Hash As UInt32
            Public [String] As String

            Public Sub New(Hash As UInt32, [String] As String)
                Me.Hash = Hash
                Me.String = [String]
            End Sub
        End Class

        Public ReadOnly Entries As New List(Of Entry)

        ''' <summary>
        ''' Replaces the entries with the chunk's strings, in its order.
        ''' </summary>
        Public Sub Load(Chunk As FrontendLanguageChunk)
            Entries.Clear()
            For i As Integer = 0 To CInt(Chunk.NumStrings) - 1
                Entries.Add(New Entry(Chunk.Hashes(i), Chunk.GetStringFromIndex(i)))
            Next
        End Sub

        ''' <summary>
        ''' Replaces the chunk's strings with the entries (its language and modulo stay): each
        ''' string goes into the buffer in turn, ended by a zero character.
        ''' </summary>
        Public Sub Save(Chunk As FrontendLanguageChunk)
            Dim Buffer As New List(Of Byte)
            Dim Offsets As New List(Of UInt32)
            For Each Entry As Entry In Entries
                Offsets.Add(CUInt(Buffer.Count))
                Buffer.AddRange(Text.Encoding.Unicode.GetBytes(Entry.String & ControlChars.NullChar))
            Next
            Chunk.Hashes = Entries.Select(Function(Entry) Entry.Hash).ToArray()
            Chunk.Offsets = Offsets.ToArray()
            Chunk.Buffer = Buffer.ToArray()
            Chunk.OnDataChanged(ChangeReasons.Edit)
        End Sub
    End Class
End Namespace
