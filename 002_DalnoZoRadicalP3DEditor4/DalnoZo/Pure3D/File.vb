Imports System.IO

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' A Pure3D file: a root chunk whose children are the file's chunks. Every change to its
    ''' chunks is told to its Listener.
    ''' </summary>
    Public Class File
        Public Listener As IChunkListener
        Public Tag As Object
        Public ReadOnly RootChunk As Chunk

        Public Sub New(Listener As IChunkListener)
            Me.Listener = Listener
            RootChunk = New Chunk(Me, Chunk.Types.Root)
        End Sub

        ''' <summary>
        ''' Reads the file's chunks into the (empty) root chunk; throws InvalidDataException when
        ''' the stream is not a Pure3D file or is cut short.
        ''' </summary>
        Public Sub Load(Stream As Stream)
            Dim Reader As New BinaryReader(Stream)
            If Stream.Length - Stream.Position < Chunk.HeaderSize OrElse Reader.ReadUInt32() <> Chunk.Types.Root Then
                Throw New InvalidDataException("This is not a Pure3D file.")
            End If
            RootChunk.Read(Stream, True, Stream.Length)
        End Sub

        Public Sub Load(Path As String)
            Using Stream As New MemoryStream(IO.File.ReadAllBytes(Path))
                Load(Stream)
            End Using
        End Sub

        Public Sub Save(Stream As Stream)
            RootChunk.Write(Stream)
        End Sub

        ''' <summary>
        ''' Writes the whole file to memory first, so a failure leaves the file on disk as it was.
        ''' </summary>
        Public Sub Save(Path As String)
            Using Stream As New MemoryStream()
                Save(Stream)
                IO.File.WriteAllBytes(Path, Stream.ToArray())
            End Using
        End Sub
    End Class
End Namespace
