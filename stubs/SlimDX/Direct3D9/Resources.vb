' Stand-in for the SlimDX library: math handed on to SharpDX.Mathematics; the Direct3D9 part draws nothing.
' Surfaces and textures keep their pixels in byte buffers, 4 bytes a pixel (B, G, R, A).
Imports System.Drawing

Namespace SlimDX.Direct3D9

    ' Dispose releases nothing: the buffer goes with the garbage collector, and a surface the device
    ' still holds stays usable, as a released reference does in Direct3D.
    Public Class Surface
        Implements IDisposable

        Private ReadOnly Width As Integer
        Private ReadOnly Lockable As Boolean
        Private ReadOnly Pixels As Byte()

        Private Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal Lockable As Boolean)
            Me.Width = Width
            Me.Lockable = Lockable
            Pixels = New Byte(Width * Height * 4 - 1) {}
        End Sub

        ' A multisampled target cannot be locked, whatever Lockable says.
        Public Shared Function CreateRenderTarget(ByVal Device As Device, ByVal Width As Integer, ByVal Height As Integer, ByVal Format As Format, ByVal Multisample As MultisampleType, ByVal MultisampleQuality As Integer, ByVal Lockable As Boolean) As Surface
            Return New Surface(Width, Height, Lockable AndAlso Multisample = MultisampleType.None)
        End Function

        Public Shared Function CreateDepthStencil(ByVal Device As Device, ByVal Width As Integer, ByVal Height As Integer, ByVal Format As Format, ByVal Multisample As MultisampleType, ByVal MultisampleQuality As Integer, ByVal Discard As Boolean) As Surface
            ' Depth-stencil surfaces are never lockable in this stub, even in formats such as
            ' D16Lockable that Direct3D 9 allows to be locked.
            Return New Surface(Width, Height, False)
        End Function

        Public Function LockRectangle(ByVal Flags As LockFlags) As DataRectangle
            ' A surface created without lockability fails here with InvalidOperationException,
            ' whereas SlimDX reports a failed Direct3D call as its own Direct3D9Exception.
            If Not Lockable Then Throw New InvalidOperationException("The surface is not lockable.")
            ' The pitch is always Width * 4 whatever the format, while Direct3D returns a pitch
            ' that depends on the format and may include row padding.
            Return New DataRectangle(Width * 4, New DataStream(Pixels))
        End Function

        Public Sub UnlockRectangle()
        End Sub

        Friend Sub Fill(ByVal Color As Integer)
            Dim Pixel As Byte() = BitConverter.GetBytes(Color)
            For Index As Integer = 0 To Pixels.Length - 1
                Pixels(Index) = Pixel(Index Mod 4)
            Next
        End Sub

        ' Nearest-pixel copy from one rectangle to another.
        Friend Sub CopyFrom(ByVal Source As Surface, ByVal SourceRectangle As Rectangle, ByVal DestinationRectangle As Rectangle)
            For Y As Integer = 0 To DestinationRectangle.Height - 1
                For X As Integer = 0 To DestinationRectangle.Width - 1
                    Dim SourceX As Integer = SourceRectangle.X + X * SourceRectangle.Width \ DestinationRectangle.Width
                    Dim SourceY As Integer = SourceRectangle.Y + Y * SourceRectangle.Height \ DestinationRectangle.Height
                    Buffer.BlockCopy(Source.Pixels, (SourceY * Source.Width + SourceX) * 4, Pixels, ((DestinationRectangle.Y + Y) * Width + DestinationRectangle.X + X) * 4, 4)
                Next
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Texture
        Implements IDisposable

        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property LevelCount As Integer
        Private ReadOnly LevelData As Byte()()

        ' Levels = 0 asks for the whole chain down to 1x1.
        Public Sub New(ByVal Device As Device, ByVal Width As Integer, ByVal Height As Integer, ByVal Levels As Integer, ByVal Usage As Usage, ByVal Format As Format, ByVal Pool As Pool)
            Me.Width = Width
            Me.Height = Height
            If Levels = 0 Then
                Levels = 1
                Do While (Math.Max(Width, Height) >> Levels) > 0
                    Levels += 1
                Loop
            End If
            LevelCount = Levels
            LevelData = New Byte(Levels - 1)() {}
            For Level As Integer = 0 To Levels - 1
                LevelData(Level) = New Byte(Math.Max(1, Width >> Level) * Math.Max(1, Height >> Level) * 4 - 1) {}
            Next
        End Sub

        Public Function LockRectangle(ByVal Level As Integer, ByVal Flags As LockFlags) As DataRectangle
            ' Locks succeed here for any Pool and Usage, while Direct3D 9 refuses to lock a
            ' default-pool texture created without dynamic usage; the pitch is likewise fixed at 4
            ' bytes a pixel.
            Return New DataRectangle(Math.Max(1, Width >> Level) * 4, New DataStream(LevelData(Level)))
        End Function

        Public Sub UnlockRectangle(ByVal Level As Integer)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' A buffer keeps its bytes; a lock gives a stream over them (Size 0 for all from Offset on).
    Public Class VertexBuffer
        Implements IDisposable

        Friend ReadOnly Data As Byte()

        Public Sub New(ByVal Device As Device, ByVal SizeInBytes As Integer, ByVal Usage As Usage, ByVal Format As VertexFormat, ByVal Pool As Pool)
            Data = New Byte(SizeInBytes - 1) {}
        End Sub

        Public Function Lock(ByVal Offset As Integer, ByVal Size As Integer, ByVal Flags As LockFlags) As DataStream
            Return New DataStream(Data, Offset, If(Size = 0, Data.Length - Offset, Size))
        End Function

        Public Sub Unlock()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IndexBuffer
        Implements IDisposable

        Friend ReadOnly Data As Byte()
        Friend ReadOnly SixteenBit As Boolean

        Public Sub New(ByVal Device As Device, ByVal SizeInBytes As Integer, ByVal Usage As Usage, ByVal Pool As Pool, ByVal SixteenBit As Boolean)
            Data = New Byte(SizeInBytes - 1) {}
            Me.SixteenBit = SixteenBit
        End Sub

        Public Function Lock(ByVal Offset As Integer, ByVal Size As Integer, ByVal Flags As LockFlags) As DataStream
            Return New DataStream(Data, Offset, If(Size = 0, Data.Length - Offset, Size))
        End Function

        Public Sub Unlock()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure VertexElement
        Public Stream As Short
        Public Offset As Short
        Public Type As DeclarationType
        Public Method As DeclarationMethod
        Public Usage As DeclarationUsage
        Public UsageIndex As Byte

        Public Shared ReadOnly VertexDeclarationEnd As New VertexElement(255, 0, DeclarationType.Unused, DeclarationMethod.Default, DeclarationUsage.Position, 0)

        Public Sub New(ByVal Stream As Short, ByVal Offset As Short, ByVal Type As DeclarationType, ByVal Method As DeclarationMethod, ByVal Usage As DeclarationUsage, ByVal UsageIndex As Byte)
            Me.Stream = Stream
            Me.Offset = Offset
            Me.Type = Type
            Me.Method = Method
            Me.Usage = Usage
            Me.UsageIndex = UsageIndex
        End Sub
    End Structure

    Public Class VertexDeclaration
        Implements IDisposable

        Public ReadOnly Property Elements As VertexElement()

        Public Sub New(ByVal Device As Device, ByVal Elements As VertexElement())
            Me.Elements = Elements
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
