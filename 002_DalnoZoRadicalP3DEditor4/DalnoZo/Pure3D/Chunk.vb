Imports System.ComponentModel
Imports System.IO

Namespace DalnoZo.Radical.Pure3D
    Public Enum ChangeReasons
        None
        Create
        Delete
        Edit
        Load
        ReadChildren
    End Enum

    ''' <summary>
    ''' Hears of the changes to the chunks of a file; a File hands them to its Listener.
    ''' </summary>
    Public Interface IChunkListener
        Sub OnChunkAdded(Chunk As Chunk, Index As Integer, Reason As ChangeReasons)
        Sub OnChunkChanged(Chunk As Chunk, Reason As ChangeReasons)
        Sub OnChunkCreated(Chunk As Chunk)
        Sub OnChunkRemoved(Chunk As Chunk, ParentChunk As Chunk, Index As Integer, Reason As ChangeReasons)
        Sub OnChunkRenamed(Chunk As Chunk, OldName As String, Reason As ChangeReasons)
    End Interface

    ''' <summary>
    ''' A chunk that holds an image.
    ''' </summary>
    Public Interface IImageChunk
        Function GetBitmap() As Drawing.Bitmap
    End Interface

    ''' <summary>
    ''' A chunk: a 12-byte header (type, header and data size, total size with children, each a
    ''' little-endian UInt32), its data and its children. Subclasses read and write their data
    ''' in ReadData/WriteData; data bytes a class does not read are kept and written back.
    ''' </summary>
    Partial Public Class Chunk
        Public Const HeaderSize As Integer = 12

        Private ReadOnly _Children As New List(Of Chunk)
        Private ExtraData As Byte() = Nothing
        Private ChildData As Byte() = Nothing

        <Browsable(False)> Public ReadOnly Property Type As Types
        <Browsable(False)> Public ReadOnly Property File As File
        <Browsable(False)> Public ReadOnly Property ParentChunk As Chunk
        <Browsable(False)> Public Property Tag As Object
        Public Warnings As New List(Of String)
        Public Messages As New List(Of String)

        Public Sub New(File As File, Type As Types)
            Me.File = File
            Me.Type = Type
            If File IsNot Nothing AndAlso File.Listener IsNot Nothing Then File.Listener.OnChunkCreated(Me)
        End Sub

        <Browsable(False)> Public ReadOnly Property Children As IList(Of Chunk)
            Get
                Return _Children.AsReadOnly()
            End Get
        End Property

        <Browsable(False)> Public ReadOnly Property IsRoot As Boolean
            Get
                Return ParentChunk Is Nothing AndAlso Type = Types.Root
            End Get
        End Property

        Protected ReadOnly Property Listener As IChunkListener
            Get
                Return If(File Is Nothing, Nothing, File.Listener)
            End Get
        End Property

        Public Function IsType(Type As Types, ClassType As System.Type) As Boolean
            Return Me.Type = Type AndAlso ClassType.IsInstanceOfType(Me)
        End Function

        Private Iterator Function GetDescendants(Recursive As Boolean) As IEnumerable(Of Chunk)
            For Each Child As Chunk In _Children
                Yield Child
                If Recursive Then
                    For Each Descendant As Chunk In Child.GetDescendants(True)
                        Yield Descendant
                    Next
                End If
            Next
        End Function

        Public Function GetChildrenOfType(Of T As Chunk)(Type As Types, Optional Recursive As Boolean = False) As T()
            Return GetDescendants(Recursive).Where(Function(Child) Child.Type = Type AndAlso TypeOf Child Is T).Cast(Of T)().ToArray()
        End Function

        Public Function GetChildOfType(Of T As Chunk)(Type As Types, Optional Recursive As Boolean = False) As T
            Return GetChildrenOfType(Of T)(Type, Recursive).FirstOrDefault()
        End Function

        ''' <summary>
        ''' The first child (or, if Recursive, descendant) of the type that is a NamedChunk with
        ''' exactly this name.
        ''' </summary>
        Public Function GetChildOfType(Of T As Chunk)(Type As Types, Name As String, Recursive As Boolean) As T
            Return GetChildrenOfType(Of T)(Type, Recursive).FirstOrDefault(Function(Child) TypeOf Child Is NamedChunk AndAlso DirectCast(DirectCast(Child, Chunk), NamedChunk).Name = Name)
        End Function

        Private Sub SetFile(File As File)
            _File = File
            For Each Child As Chunk In _Children
                Child.SetFile(File)
            Next
        End Sub

        ''' <summary>
        ''' Puts this detached chunk under Parent at Index (-1 appends) and moves it and its
        ''' children into Parent's file.
        ''' </summary>
        Public Sub Add(Parent As Chunk, Optional Index As Integer = -1, Optional Reason As ChangeReasons = ChangeReasons.None)
            If ParentChunk IsNot Nothing Then Throw New InvalidOperationException("The chunk is already in another chunk.")
            If Index = -1 Then Index = Parent._Children.Count
            Parent._Children.Insert(Index, Me)
            _ParentChunk = Parent
            If File IsNot Parent.File Then SetFile(Parent.File)
            If Listener IsNot Nothing Then Listener.OnChunkAdded(Me, Index, Reason)
        End Sub

        ''' <summary>
        ''' Takes this chunk out of its parent; it keeps its file and its children.
        ''' </summary>
        Public Sub Remove(Optional Reason As ChangeReasons = ChangeReasons.None)
            Dim Parent As Chunk = ParentChunk
            Dim Index As Integer = Parent._Children.IndexOf(Me)
            Parent._Children.RemoveAt(Index)
            _ParentChunk = Nothing
            If Listener IsNot Nothing Then Listener.OnChunkRemoved(Me, Parent, Index, Reason)
        End Sub

        Public Sub OnDataChanged(Optional Reason As ChangeReasons = ChangeReasons.Edit)
            If Listener IsNot Nothing Then Listener.OnChunkChanged(Me, Reason)
        End Sub

        ''' <summary>
        ''' Reads the data; Length is the number of data bytes. The base class reads none.
        ''' </summary>
        Protected Overridable Sub ReadData(Reader As BinaryReader, Length As Integer)
        End Sub

        Protected Overridable Sub WriteData(Writer As BinaryWriter)
        End Sub

        ''' <summary>
        ''' Reads the rest of the chunk after its type: the sizes, the data and, if ReadChildren,
        ''' the children; otherwise the children's bytes are kept as they are.
        ''' </summary>
        Public Sub Read(Stream As Stream, ReadChildren As Boolean, ParentChunkEnd As Long)
            Dim Start As Long = Stream.Position - 4
            Dim Reader As New BinaryReader(Stream)
            Dim DataSize As Long = Reader.ReadUInt32()
            Dim TotalSize As Long = Reader.ReadUInt32()
            If DataSize < HeaderSize OrElse TotalSize < DataSize OrElse Start + TotalSize > ParentChunkEnd Then
                Throw New InvalidDataException(String.Format("The chunk at 0x{0:X} has sizes 0x{1:X} and 0x{2:X}, which do not fit in its parent (ends at 0x{3:X}).", Start, DataSize, TotalSize, ParentChunkEnd))
            End If
            Dim ChunkEnd As Long = Start + TotalSize
            Dim Data As Byte() = ReadBytes(Reader, CInt(DataSize - HeaderSize))
            Using DataStream As New MemoryStream(Data)
                ReadData(New BinaryReader(DataStream), Data.Length)
                ExtraData = If(DataStream.Position < Data.Length, ReadBytes(New BinaryReader(DataStream), CInt(Data.Length - DataStream.Position)), Nothing)
            End Using
            If ExtraData IsNot Nothing AndAlso Not TypeOf Me Is UnknownChunk Then
                Warnings.Add(String.Format("{0} bytes of data at the end were not understood; they are kept as they are.", ExtraData.Length))
            End If
            If ReadChildren Then
                While Stream.Position < ChunkEnd
                    LoadChunk(File, Stream, ChunkEnd).Add(Me, -1, ChangeReasons.ReadChildren)
                End While
            Else
                ChildData = ReadBytes(Reader, CInt(ChunkEnd - Stream.Position))
            End If
        End Sub

        Private Shared Function ReadBytes(Reader As BinaryReader, Count As Integer) As Byte()
            Dim Bytes As Byte() = Reader.ReadBytes(Count)
            If Bytes.Length < Count Then Throw New EndOfStreamException("The file ends inside a chunk.")
            Return Bytes
        End Function

        Private Function GetData() As Byte()
            Using DataStream As New MemoryStream()
                Dim Writer As New BinaryWriter(DataStream)
                WriteData(Writer)
                If ExtraData IsNot Nothing Then Writer.Write(ExtraData)
                Return DataStream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' The chunk's whole size in bytes: header, data and children.
        ''' </summary>
        Public Function GetSize() As Long
            Return HeaderSize + GetData().Length + If(ChildData Is Nothing, 0, ChildData.Length) + _Children.Sum(Function(Child) Child.GetSize())
        End Function

        ''' <summary>
        ''' Writes the chunk; its children are written first to memory, so that each chunk's data is
        ''' made once.
        ''' </summary>
        Public Sub Write(Stream As Stream)
            Dim Data As Byte() = GetData()
            Using ChildStream As New MemoryStream()
                If ChildData IsNot Nothing Then ChildStream.Write(ChildData, 0, ChildData.Length)
                For Each Child As Chunk In _Children
                    Child.Write(ChildStream)
                Next
                Dim Writer As New BinaryWriter(Stream)
                Writer.Write(CUInt(Type))
                Writer.Write(CUInt(HeaderSize + Data.Length))
                Writer.Write(CUInt(HeaderSize + Data.Length + ChildStream.Length))
                Writer.Write(Data)
                ChildStream.WriteTo(Stream)
                Writer.Flush()
            End Using
        End Sub

        ''' <summary>
        ''' A detached copy, made in File by writing this chunk and reading it back.
        ''' </summary>
        Public Function Clone(File As File) As Chunk
            Using Stream As New MemoryStream()
                Write(Stream)
                Stream.Position = 0
                Return LoadChunk(File, Stream, Stream.Length)
            End Using
        End Function
    End Class

    Public Class NamedChunk
        Inherits Chunk

        Public Name As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Type As Types, Name As String)
            MyBase.New(File, Type)
            Me.Name = Name
        End Sub

        Public Sub SetName(NewName As String, Reason As ChangeReasons)
            Dim OldName As String = Name
            Name = NewName
            If Listener IsNot Nothing Then Listener.OnChunkRenamed(Me, OldName, Reason)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Name = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            WriteString(Writer, Name)
        End Sub
    End Class

    ''' <summary>
    ''' A chunk whose type has no class: its data is kept as bytes.
    ''' </summary>
    Public Class UnknownChunk
        Inherits Chunk

        Public Data As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Data = Reader.ReadBytes(Length)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Data)
        End Sub
    End Class

    ''' <summary>
    ''' A named chunk whose other data is kept as bytes.
    ''' </summary>
    Public Class NamedDataChunk
        Inherits NamedChunk

        Public Data As Byte() = {}

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Data = Reader.ReadBytes(CInt(Length - Reader.BaseStream.Position))
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Data)
        End Sub
    End Class

    ''' <summary>
    ''' A chunk that its class could not read: its bytes are kept with the reason.
    ''' </summary>
    Public Class ErrorChunk
        Inherits UnknownChunk

        Public Exception As Exception

        Public Sub New(File As File, Type As Types, Exception As Exception)
            MyBase.New(File, Type)
            Me.Exception = Exception
        End Sub
    End Class
End Namespace
