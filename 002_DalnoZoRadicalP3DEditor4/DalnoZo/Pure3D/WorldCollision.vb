Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddCollisionTypes()
            AddType(Chunk.Types.CollisionObject, GetType(CollisionObjectChunk))
            AddType(Chunk.Types.CollisionVolume, GetType(CollisionVolumeChunk))
            AddType(Chunk.Types.CollisionSphere, GetType(CollisionSphereChunk))
            AddType(Chunk.Types.PhSphere, GetType(CollisionSphereChunk))
            AddType(Chunk.Types.CollisionCylinder, GetType(CollisionCylinderChunk))
            AddType(Chunk.Types.PhCylinder, GetType(PhCylinderChunk))
            AddType(Chunk.Types.CollisionOBB, GetType(CollisionOBBChunk))
            AddType(Chunk.Types.PhOBB, GetType(CollisionOBBChunk))
            AddType(Chunk.Types.CollisionVector, GetType(CollisionVectorChunk))
            AddType(Chunk.Types.PhVector, GetType(CollisionVectorChunk))
            AddType(Chunk.Types.Ph, GetType(PhChunk))
            AddType(Chunk.Types.PhVolume, GetType(PhVolumeChunk))
            AddType(Chunk.Types.WallCollision, GetType(WallCollisionChunk))
        End Sub
    End Module

    ''' <summary>
    ''' The collision shapes of an object (named like its skeleton or drawable). Data: name,
    ''' version, a string, the number of sub-objects, the number of owners. Child: CollisionVolume.
    ''' </summary>
    Public Class CollisionObjectChunk
        Inherits NamedChunk

        Public Version As UInteger
        Public StringData As String = ""
        Public NumSubObjects As UInteger
        Public NumOwners As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            StringData = ReadString(Reader)
            NumSubObjects = Reader.ReadUInt32()
            NumOwners = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            WriteString(Writer, StringData)
            Writer.Write(NumSubObjects)
            Writer.Write(NumOwners)
        End Sub
    End Class

    ''' <summary>
    ''' A group of collision shapes placed at a skeleton joint. Data: joint index, owner index,
    ''' number of sub-volumes. Children: CollisionVolume, CollisionSphere/Cylinder/OBB/AABB.
    ''' </summary>
    Public Class CollisionVolumeChunk
        Inherits Chunk

        Public ObjectReferenceIndex As UInteger
        Public OwnerIndex As Integer
        Public NumSubVolumes As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            ObjectReferenceIndex = Reader.ReadUInt32()
            OwnerIndex = Reader.ReadInt32()
            NumSubVolumes = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(ObjectReferenceIndex)
            Writer.Write(OwnerIndex)
            Writer.Write(NumSubVolumes)
        End Sub
    End Class

    ''' <summary>
    ''' A sphere (also PhSphere). Data: the radius. Child: CollisionVector (the centre).
    ''' </summary>
    Public Class CollisionSphereChunk
        Inherits Chunk

        Public SphereRadius As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            SphereRadius = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(SphereRadius)
        End Sub
    End Class

    ''' <summary>
    ''' A capsule (PhCylinder). Data: radius, half length of the shaft. Children: vectors for the
    ''' centre and the axis.
    ''' </summary>
    Public Class PhCylinderChunk
        Inherits Chunk

        Public CylinderRadius As Single
        Public Length As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            CylinderRadius = Reader.ReadSingle()
            Me.Length = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CylinderRadius)
            Writer.Write(Length)
        End Sub
    End Class

    ''' <summary>
    ''' A cylinder: the PhCylinder data, then a 16-bit flag, 1 for flat ends (else round ends).
    ''' </summary>
    Public Class CollisionCylinderChunk
        Inherits PhCylinderChunk

        Public FlatEnd As Boolean

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            FlatEnd = Reader.ReadUInt16() <> 0
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(CUShort(If(FlatEnd, 1, 0)))
        End Sub
    End Class

    ''' <summary>
    ''' An oriented box (also PhOBB). Data: the three half extents. Children: vectors for the
    ''' centre and the three axes.
    ''' </summary>
    Public Class CollisionOBBChunk
        Inherits Chunk

        Public Length1 As Single
        Public Length2 As Single
        Public Length3 As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Length1 = Reader.ReadSingle()
            Length2 = Reader.ReadSingle()
            Length3 = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Length1)
            Writer.Write(Length2)
            Writer.Write(Length3)
        End Sub
    End Class

    ''' <summary>
    ''' A point or direction of a collision shape (also PhVector). Data: the vector.
    ''' </summary>
    Public Class CollisionVectorChunk
        Inherits Chunk

        Public Vector As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Vector = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Vector)
        End Sub
    End Class

    ''' <summary>
    ''' A physics object of the later games; its shapes are in its PhVolume child. No data.
    ''' </summary>
    Public Class PhChunk
        Inherits Chunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub
    End Class

    ''' <summary>
    ''' A group of physics shapes: PhVolume, PhSphere, PhCylinder, PhOBB, PhAABB children. No data.
    ''' </summary>
    Public Class PhVolumeChunk
        Inherits Chunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub
    End Class

    ''' <summary>
    ''' A wall line of a WallCollisionContainer. Data: start, end, normal (the side it faces).
    ''' </summary>
    Public Class WallCollisionChunk
        Inherits Chunk

        Public Start As Vector3
        Public [End] As Vector3
        Public Normal As Vector3

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Start = Reader.ReadVector3()
            [End] = Reader.ReadVector3()
            Normal = Reader.ReadVector3()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(Start)
            Writer.Write([End])
            Writer.Write(Normal)
        End Sub
    End Class
End Namespace
