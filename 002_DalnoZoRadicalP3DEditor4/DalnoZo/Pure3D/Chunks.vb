Imports System.IO

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' The chunk classes known for each type, and reading chunks from a stream.
    ''' </summary>
    Partial Public Module Chunks
        Private ReadOnly SupportedTypes As New Dictionary(Of Chunk.Types, KeyValuePair(Of Type, Object()))
        Private ReadOnly Encoding As Text.Encoding = Text.Encoding.GetEncoding(1252)

        Private Sub AddType(Identifier As Chunk.Types, ChunkType As Type, ParamArray Arguments As Object())
            SupportedTypes(Identifier) = New KeyValuePair(Of Type, Object())(ChunkType, Arguments)
        End Sub

        ''' <summary>
        ''' Registers the class of each chunk type that has one; the others load as UnknownChunk.
        ''' </summary>
        Public Sub AddTypes()
            AddType(Chunk.Types.PositionList, GetType(PositionListChunk))
            AddType(Chunk.Types.BBox, GetType(BoundingBoxChunk))
            AddType(Chunk.Types.BSphere, GetType(BoundingSphereChunk))
            AddGeometryTypes()
            AddMaterialTypes()
            AddWorldTypes()
            AddOtherTypes()
        End Sub

        ''' <summary>
        ''' The class for a chunk type; Arguments gets the values its constructor takes after
        ''' (File, Chunk.Types).
        ''' </summary>
        Public Function GetChunkSupportedType(Identifier As Chunk.Types, ByRef Arguments As Object()) As Type
            Dim Supported As KeyValuePair(Of Type, Object()) = Nothing
            If SupportedTypes.TryGetValue(Identifier, Supported) Then
                Arguments = Supported.Value
                Return Supported.Key
            End If
            Arguments = New Object() {}
            Return GetType(UnknownChunk)
        End Function

        ''' <summary>
        ''' A new chunk of the type, with its class's default values.
        ''' </summary>
        Public Function CreateChunk(File As File, Identifier As Chunk.Types) As Chunk
            Dim Arguments As Object() = Nothing
            Dim ChunkType As Type = GetChunkSupportedType(Identifier, Arguments)
            Return DirectCast(Activator.CreateInstance(ChunkType, New Object() {File, Identifier}.Concat(Arguments).ToArray()), Chunk)
        End Function

        ''' <summary>
        ''' Reads one chunk, type first. A chunk its class cannot read becomes an ErrorChunk
        ''' holding its bytes; a chunk whose sizes do not fit ParentChunkEnd throws.
        ''' </summary>
        Public Function LoadChunk(File As File, Stream As Stream, ParentChunkEnd As Long) As Chunk
            Dim Identifier As Chunk.Types = CType(New BinaryReader(Stream).ReadUInt32(), Chunk.Types)
            Dim Start As Long = Stream.Position
            Dim Chunk As Chunk = CreateChunk(File, Identifier)
            Try
                Chunk.Read(Stream, True, ParentChunkEnd)
            Catch ex As Exception
                Stream.Position = Start
                Chunk = New ErrorChunk(File, Identifier, ex)
                Try
                    Chunk.Read(Stream, True, ParentChunkEnd)
                Catch
                    Stream.Position = Start
                    Chunk = New ErrorChunk(File, Identifier, ex)
                    Chunk.Read(Stream, False, ParentChunkEnd)
                End Try
            End Try
            Return Chunk
        End Function

        ''' <summary>
        ''' True when Chunk is a child, grandchild and so on of Container.
        ''' </summary>
        Public Function IsChunkInside(Chunk As Chunk, Container As Chunk) As Boolean
            Dim Parent As Chunk = If(Chunk Is Nothing, Nothing, Chunk.ParentChunk)
            While Parent IsNot Nothing
                If Parent Is Container Then Return True
                Parent = Parent.ParentChunk
            End While
            Return False
        End Function

        ''' <summary>
        ''' A string: a length byte, then that many bytes, cut at the first zero byte.
        ''' </summary>
        Public Function ReadString(Reader As BinaryReader) As String
            Dim Bytes As Byte() = Reader.ReadBytes(Reader.ReadByte())
            Dim Length As Integer = Array.IndexOf(Bytes, CByte(0))
            Return Encoding.GetString(Bytes, 0, If(Length < 0, Bytes.Length, Length))
        End Function

        ''' <summary>
        ''' Writes a string padded with zero bytes to a multiple of 4 bytes.
        ''' </summary>
        Public Sub WriteString(Writer As BinaryWriter, Value As String)
            Dim Bytes As Byte() = Encoding.GetBytes(If(Value, ""))
            Dim Length As Integer = (Bytes.Length + 3) And Not 3
            If Length > 255 Then Throw New ArgumentException("The string is longer than 252 bytes: " & Value)
            Writer.Write(CByte(Length))
            Writer.Write(Bytes)
            Writer.Write(New Byte(Length - Bytes.Length - 1) {})
        End Sub
    End Module
End Namespace
