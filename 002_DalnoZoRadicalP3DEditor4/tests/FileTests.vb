

''' <summary>
''' Checks that a P3D File writes and reads its chunk tree byte for byte. It covers sizes worked out
''' from headers, data and children, bytes a chunk's class leaves unread, chunks whose class fails
''' to read them, and input that is not Pure3D or is cut short. The shared constructor calls
''' AddTypes once before any test runs. The helpers LoadBytes, SaveBytes, FileBytes and ChunkBytes
''' move between File objects and raw bytes.
''' </summary>
Public Class FileTests
    Shared Sub New()
        AddTypes()
    End Sub

    <Fact>
    Public Sub WritesHeaderSizesWithDataAndChildren()
        Dim File As New File(Nothing)
        Dim Parent As New UnknownChunk(Nothing, CType(&H12345678UI, Chunk.Types)) With {.Data = {1, 2, 3}}
        Parent.Add(File.RootChunk)
        Dim Child As New UnknownChunk(Nothing, CType(&H12345679UI, Chunk.Types)) With {.Data = {4}}
        ' Attaching to a parent gives the child its parent's File, even though the child was
        ' created with Nothing.
        Child.Add(Parent)
        Assert.Same(File, Child.File)
        Assert.Equal(FileBytes(ChunkBytes(&H12345678UI, {1, 2, 3}, ChunkBytes(&H12345679UI, {4}))), SaveBytes(File))
        ' Each chunk header is 12 bytes. The root has no data (12), the parent adds its 3 data
        ' bytes (15) and the child its 1 byte (13), so the root's size covers all 40.
        Assert.Equal(12 + 15 + 13, File.RootChunk.GetSize())
    End Sub

    <Fact>
    Public Sub KeepsDataItsClassDoesNotRead()
        ' 28 data bytes are given. The one warning and the byte-identical save show that the class
        ' keeps the bytes it does not read.
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.BBox, Enumerable.Range(0, 28).Select(Function(I) CByte(I)).ToArray()))
        Dim File As File = LoadBytes(Bytes)
        Dim Box As BoundingBoxChunk = File.RootChunk.Children(0)
        Assert.Single(Box.Warnings)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub AChunkItsClassCannotReadBecomesAnErrorChunk()
        ' Eight zero bytes are too few for a bounding box, so reading runs out of data. The chunk
        ' is kept as an ErrorChunk holding its raw bytes and the exception.
        Dim Bytes As Byte() = FileBytes(ChunkBytes(Chunk.Types.BBox, New Byte(7) {}))
        Dim File As File = LoadBytes(Bytes)
        Dim Unread As ErrorChunk = Assert.IsType(Of ErrorChunk)(File.RootChunk.Children(0))
        Assert.IsType(Of IO.EndOfStreamException)(Unread.Exception)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub AChildThatOverrunsItsParentKeepsTheParentsBytes()
        Dim Child As Byte() = ChunkBytes(&H12345679UI, {4, 5})
        ' Raising byte 8 of the child's bytes by one makes its header claim more than the parent's
        ' data holds. The parent then becomes an ErrorChunk with no children that still saves back
        ' unchanged.
        Child(8) += CByte(1)
        Dim Bytes As Byte() = FileBytes(ChunkBytes(&H12345678UI, {1}, Child))
        Dim File As File = LoadBytes(Bytes)
        Dim Unread As ErrorChunk = Assert.IsType(Of ErrorChunk)(File.RootChunk.Children(0))
        Assert.Empty(Unread.Children)
        Assert.Equal(Bytes, SaveBytes(File))
    End Sub

    <Fact>
    Public Sub RefusesFilesThatAreNotPure3DOrAreCutShort()
        Dim Bytes As Byte() = SampleFileBytes()
        ' Twelve bytes that do not form a Pure3D header are rejected. So is the sample file with
        ' its last byte removed.
        Assert.Throws(Of IO.InvalidDataException)(Sub() LoadBytes({1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}))
        Assert.Throws(Of IO.InvalidDataException)(Sub() LoadBytes(Bytes.Take(Bytes.Length - 1).ToArray()))
    End Sub
End Class
