Imports System.IO
Imports SlimDX

Namespace DalnoZo.Radical.Pure3D
    Partial Public Module Chunks
        Private Sub AddSkeletonTypes()
            AddType(Chunk.Types.Skeleton, GetType(SkeletonChunk))
            AddType(Chunk.Types.Skeleton2, GetType(Skeleton2Chunk))
            AddType(Chunk.Types.SkeletonJoint, GetType(SkeletonJointChunk))
            AddType(Chunk.Types.SkeletonJoint2, GetType(SkeletonJoint2Chunk))
            AddType(Chunk.Types.SkeletonJointMirrorMap, GetType(SkeletonJointMirrorMapChunk))
            AddType(Chunk.Types.SkeletonJointBonePreserve, GetType(SkeletonJointBonePreserveChunk))
            AddType(Chunk.Types.CompositeDrawable, GetType(CompositeDrawableChunk))
            AddType(Chunk.Types.CompositeDrawable2, GetType(CompositeDrawable2Chunk))
            AddType(Chunk.Types.CompositeDrawablePropList, GetType(CompositeDrawableListChunk))
            AddType(Chunk.Types.CompositeDrawableSkinList, GetType(CompositeDrawableListChunk))
            AddType(Chunk.Types.CompositeDrawableEffectList, GetType(CompositeDrawableListChunk))
            AddType(Chunk.Types.CompositeDrawableProp, GetType(CompositeDrawablePropChunk))
            AddType(Chunk.Types.CompositeDrawableSkin, GetType(CompositeDrawableSkinChunk))
            AddType(Chunk.Types.CompositeDrawablePrimitive, GetType(CompositeDrawablePrimitiveChunk))
            AddType(Chunk.Types.CompositeDrawableSortOrder, GetType(CompositeDrawableSortOrderChunk))
        End Sub
    End Module

    ''' <summary>
    ''' A joint of a skeleton: Parent is the index of its parent among the skeleton's joints.
    ''' </summary>
    Public Interface ISkeletonJointChunk
        ReadOnly Property Name As String
        Property Parent As UInteger
        Property RestPose As Matrix
    End Interface

    ''' <summary>
    ''' Data: name, version, the number of joints (its ISkeletonJointChunk children).
    ''' </summary>
    Public Class SkeletonChunk
        Inherits NamedChunk

        Public Version As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String)
            MyBase.New(File, Types.Skeleton, Name)
        End Sub

        Protected Sub New(File As File, Type As Types, Name As String)
            MyBase.New(File, Type, Name)
        End Sub

        ''' <summary>
        ''' The joint children in order; a joint's index here is what Parent refers to.
        ''' </summary>
        Public Function GetJoints() As Chunk()
            Return Children.Where(Function(Child) TypeOf Child Is ISkeletonJointChunk).ToArray()
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Version = Reader.ReadUInt32()
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Version)
            Writer.Write(CUInt(GetJoints().Length))
        End Sub
    End Class

    ''' <summary>
    ''' The skeleton of the later games, with SkeletonJoint2 joints. Data: name, version, the
    ''' number of joints, a UInt32 of unknown use.
    ''' </summary>
    Public Class Skeleton2Chunk
        Inherits SkeletonChunk

        Public Unknown As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Version As UInteger, Unknown As UInteger)
            MyBase.New(File, Types.Skeleton2, Name)
            Me.Version = Version
            Me.Unknown = Unknown
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Unknown = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Unknown)
        End Sub
    End Class

    ''' <summary>
    ''' Data: name, parent index, degrees of freedom, free axis, primary axis, secondary axis,
    ''' twist axis (Int32 each), rest pose matrix (relative to the parent).
    ''' </summary>
    Public Class SkeletonJointChunk
        Inherits NamedChunk
        Implements ISkeletonJointChunk

        Public Parent As UInteger
        Public DOF As Integer
        Public FreeAxis As Integer
        Public PrimaryAxis As Integer
        Public SecondaryAxis As Integer
        Public TwistAxis As Integer
        Public RestPose As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Parent As UInteger, DOF As Integer, FreeAxis As Integer, PrimaryAxis As Integer, SecondaryAxis As Integer, TwistAxis As Integer, RestPose As Matrix)
            MyBase.New(File, Types.SkeletonJoint, Name)
            Me.Parent = Parent
            Me.DOF = DOF
            Me.FreeAxis = FreeAxis
            Me.PrimaryAxis = PrimaryAxis
            Me.SecondaryAxis = SecondaryAxis
            Me.TwistAxis = TwistAxis
            Me.RestPose = RestPose
        End Sub

        Private ReadOnly Property JointName As String Implements ISkeletonJointChunk.Name
            Get
                Return Name
            End Get
        End Property

        Private Property JointParent As UInteger Implements ISkeletonJointChunk.Parent
            Get
                Return Parent
            End Get
            Set(Value As UInteger)
                Parent = Value
            End Set
        End Property

        Private Property JointRestPose As Matrix Implements ISkeletonJointChunk.RestPose
            Get
                Return RestPose
            End Get
            Set(Value As Matrix)
                RestPose = Value
            End Set
        End Property

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Parent = Reader.ReadUInt32()
            DOF = Reader.ReadInt32()
            FreeAxis = Reader.ReadInt32()
            PrimaryAxis = Reader.ReadInt32()
            SecondaryAxis = Reader.ReadInt32()
            TwistAxis = Reader.ReadInt32()
            RestPose = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Parent)
            For Each Value As Integer In {DOF, FreeAxis, PrimaryAxis, SecondaryAxis, TwistAxis}
                Writer.Write(Value)
            Next
            Writer.Write(RestPose)
        End Sub
    End Class

    ''' <summary>
    ''' The joint of the later games. Data: name, parent index, rest pose matrix.
    ''' </summary>
    Public Class SkeletonJoint2Chunk
        Inherits NamedChunk
        Implements ISkeletonJointChunk

        Public Parent As UInteger
        Public RestPose As Matrix = Matrix.Identity

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, Name As String, Parent As UInteger, RestPose As Matrix)
            MyBase.New(File, Types.SkeletonJoint2, Name)
            Me.Parent = Parent
            Me.RestPose = RestPose
        End Sub

        Private ReadOnly Property JointName As String Implements ISkeletonJointChunk.Name
            Get
                Return Name
            End Get
        End Property

        Private Property JointParent As UInteger Implements ISkeletonJointChunk.Parent
            Get
                Return Parent
            End Get
            Set(Value As UInteger)
                Parent = Value
            End Set
        End Property

        Private Property JointRestPose As Matrix Implements ISkeletonJointChunk.RestPose
            Get
                Return RestPose
            End Get
            Set(Value As Matrix)
                RestPose = Value
            End Set
        End Property

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            Parent = Reader.ReadUInt32()
            RestPose = Reader.ReadMatrix()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(Parent)
            Writer.Write(RestPose)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the index of the mirrored joint, then the X, Y and Z axis maps (floats).
    ''' </summary>
    Public Class SkeletonJointMirrorMapChunk
        Inherits Chunk

        Public MappedJointIndex As UInteger
        Public XAxisMap As Single
        Public YAxisMap As Single
        Public ZAxisMap As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, MappedJointIndex As Integer, XAxisMap As Single, YAxisMap As Single, ZAxisMap As Single)
            MyBase.New(File, Types.SkeletonJointMirrorMap)
            Me.MappedJointIndex = CUInt(MappedJointIndex)
            Me.XAxisMap = XAxisMap
            Me.YAxisMap = YAxisMap
            Me.ZAxisMap = ZAxisMap
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MappedJointIndex = Reader.ReadUInt32()
            XAxisMap = Reader.ReadSingle()
            YAxisMap = Reader.ReadSingle()
            ZAxisMap = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(MappedJointIndex)
            Writer.Write(XAxisMap)
            Writer.Write(YAxisMap)
            Writer.Write(ZAxisMap)
        End Sub
    End Class

    ''' <summary>
    ''' Data: preserve bone lengths (UInt32, non-zero = yes).
    ''' </summary>
    Public Class SkeletonJointBonePreserveChunk
        Inherits Chunk

        Public PreserveBoneLengths As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, PreserveBoneLengths As Integer)
            MyBase.New(File, Types.SkeletonJointBonePreserve)
            Me.PreserveBoneLengths = CUInt(PreserveBoneLengths)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            PreserveBoneLengths = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(PreserveBoneLengths)
        End Sub
    End Class

    ''' <summary>
    ''' A drawable made of parts placed on the joints of a skeleton. Data: name, skeleton name.
    ''' Its parts are in CompositeDrawablePropList and CompositeDrawableSkinList children.
    ''' </summary>
    Public Class CompositeDrawableChunk
        Inherits NamedChunk

        Public SkeletonName As String = ""

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        ''' <summary>
        ''' The list child holding the props, or Nothing.
        ''' </summary>
        Public Function GetPropList() As Chunk
            Return GetChildOfType(Of Chunk)(Types.CompositeDrawablePropList)
        End Function

        ''' <summary>
        ''' The list child holding the skins, or Nothing.
        ''' </summary>
        Public Function GetSkinList() As Chunk
            Return GetChildOfType(Of Chunk)(Types.CompositeDrawableSkinList)
        End Function

        ''' <summary>
        ''' The chunk whose children are the CompositeDrawablePrimitive parts, or Nothing: only a
        ''' CompositeDrawable2 has them, as its own children.
        ''' </summary>
        Public Overridable Function GetPrimitiveList() As Chunk
            Return Nothing
        End Function

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            SkeletonName = ReadString(Reader)
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            WriteString(Writer, SkeletonName)
        End Sub
    End Class

    ''' <summary>
    ''' The composite drawable of the later games, whose CompositeDrawablePrimitive parts are its
    ''' children. Data: name, skeleton name.
    ''' </summary>
    Public Class CompositeDrawable2Chunk
        Inherits CompositeDrawableChunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Overrides Function GetPrimitiveList() As Chunk
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' A list of composite drawable props, skins or effects. Data: the number of its children.
    ''' </summary>
    Public Class CompositeDrawableListChunk
        Inherits Chunk

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(CUInt(Children.Count))
        End Sub
    End Class

    ''' <summary>
    ''' A prop: the mesh or billboard quad group of this name, placed on a joint. Data: name, is
    ''' translucent (UInt32), skeleton joint index.
    ''' </summary>
    Public Class CompositeDrawablePropChunk
        Inherits NamedChunk

        Public IsTranslucent As Boolean
        Public SkeletonJointID As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, IsTranslucent As Boolean, SkeletonJointID As UInteger, Name As String)
            MyBase.New(File, Types.CompositeDrawableProp, Name)
            Me.IsTranslucent = IsTranslucent
            Me.SkeletonJointID = SkeletonJointID
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            IsTranslucent = Reader.ReadUInt32() <> 0
            SkeletonJointID = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(If(IsTranslucent, 1UI, 0UI))
            Writer.Write(SkeletonJointID)
        End Sub
    End Class

    ''' <summary>
    ''' A skin: the skin of this name. Data: name, is translucent (UInt32).
    ''' </summary>
    Public Class CompositeDrawableSkinChunk
        Inherits NamedChunk

        Public IsTranslucent As Boolean

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            IsTranslucent = Reader.ReadUInt32() <> 0
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(If(IsTranslucent, 1UI, 0UI))
        End Sub
    End Class

    ''' <summary>
    ''' A part of a CompositeDrawable2: the mesh or skin of this name, placed on a joint. Data:
    ''' name, skeleton joint index.
    ''' </summary>
    Public Class CompositeDrawablePrimitiveChunk
        Inherits NamedChunk

        Public SkeletonJointID As UInteger

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            MyBase.ReadData(Reader, Length)
            SkeletonJointID = Reader.ReadUInt32()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            MyBase.WriteData(Writer)
            Writer.Write(SkeletonJointID)
        End Sub
    End Class

    ''' <summary>
    ''' Data: the sort order (float) of the prop or skin it is in.
    ''' </summary>
    Public Class CompositeDrawableSortOrderChunk
        Inherits Chunk

        Public SortOrder As Single

        Public Sub New(File As File, Type As Types)
            MyBase.New(File, Type)
        End Sub

        Public Sub New(File As File, SortOrder As Single)
            MyBase.New(File, Types.CompositeDrawableSortOrder)
            Me.SortOrder = SortOrder
        End Sub

        Protected Overrides Sub ReadData(Reader As BinaryReader, Length As Integer)
            SortOrder = Reader.ReadSingle()
        End Sub

        Protected Overrides Sub WriteData(Writer As BinaryWriter)
            Writer.Write(SortOrder)
        End Sub
    End Class
End Namespace
