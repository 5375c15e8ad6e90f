' Builds an in-memory skinned model from Pure3D chunks and saves or restores it as XML. The model
' holds joints, shaders, and meshes whose triangles are grouped per shader. Skeleton chunks fill
' the Joints list and the JointsByName lookup. Primitive group chunks pass through Mesh into
' per-shader groups that decode triangle lists or strips into vertices and faces, and each vertex
' carries joint indices with weights. Shaders are resolved once by name through GetShader and the
' same object is shared by every mesh that uses it. Vertex weights refer to joints by position in
' Skin.Joints, so joints must exist before meshes are built, and Load expects Joint and Shader
' elements before Mesh elements, the order Write emits.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Pure3D.Chunk.Types

Imports System.Math
Imports System.Xml
Imports System.Drawing

Imports SlimDX

Class Skin

    Public SkeletonName As String
    ''' <summary>
    ''' Order matters: Joint.Parent and every vertex Matrix.JointIndex are positions in this list,
    ''' so reordering or removing joints changes which joint they name.
    ''' </summary>
    Public Joints As New List(Of Joint)
    ''' <summary>
    ''' AddSkeletonChunk uses Add, so a repeated joint name there throws; Load keeps the first joint
    ''' under a repeated name while still appending every joint to Joints.
    ''' </summary>
    Public JointsByName As New Dictionary(Of String, Joint)
    ''' <summary>
    ''' Keyed by shader name; Mesh.Load resolves each named Shader element through this dictionary,
    ''' so shaders must be loaded first.
    ''' </summary>
    Public Shaders As New Dictionary(Of String, Shader)
    Public Meshes As New List(Of Mesh)

    ''' <summary>
    ''' Returns the cached shader for Name, creating it on first request from the referenced shader
    ''' chunk. The instance is cached even when no chunk is found, so repeat calls give the same
    ''' object, which matters because Mesh.Shaders is keyed by it.
    ''' </summary>
    Public Function GetShader(ByVal Name As String) As Skin.Shader

        Dim Shader As Skin.Shader = Nothing

        If Not Shaders.TryGetValue(Name, Shader) Then
            Dim ShaderChunk As ShaderChunk = References.GetReferencedChunk(Of ShaderChunk)(Nothing, { Types.Shader }, Name)
            Shader = New Skin.Shader
            ' A shader chunk that is not found leaves just the name.
            If ShaderChunk IsNot Nothing Then Shader.Load(ShaderChunk) Else Shader.Name = Name

            ' Caching here is what lets several primitive groups with one shader name merge into a
            ' single Mesh.Shader group.
            Shaders.Add(Name, Shader)
        End If

        Return Shader

    End Function

    ''' <summary>
    ''' Only SkeletonJoint children become joints; other child chunks are skipped, and joints are
    ''' appended in chunk order so their indices match the chunk's parent indices.
    ''' </summary>
    Public Sub AddSkeletonChunk(ByVal SkeletonChunk As SkeletonChunk)

        Dim First As Boolean = True

        For Each Chunk As Chunk In SkeletonChunk.Children
            If Chunk.IsType(Types.SkeletonJoint, GetType(SkeletonJointChunk)) Then

                Dim SkeletonJointChunk As SkeletonJointChunk = DirectCast(Chunk, SkeletonJointChunk)
                Dim Joint As New Joint(Me)
                ' The first joint read is treated as the root and gets no Parent, whatever parent
                ' value its chunk holds.
                Joint.Load(SkeletonJointChunk, First)
                First = False

                Joints.Add(Joint)
                JointsByName.Add(SkeletonJointChunk.Name, Joint)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Emits joints, then shaders, then meshes; Load depends on this order because mesh data refers
    ''' back to shaders and joints by name.
    ''' </summary>
    Public Sub Write(ByVal XMLWriter As XmlWriter)

        XMLWriter.WriteStartDocument()
        XMLWriter.WriteStartElement("Skin")
        XMLWriter.WriteAttributeString("SkeletonName", SkeletonName)

        For Each Joint As Joint In Joints
            Joint.Write(XMLWriter)
        Next

        For Each Shader As Shader In Shaders.Values
            Shader.Write(XMLWriter)
        Next

        For Each Mesh As Mesh In Meshes
            Mesh.Write(XMLWriter)
        Next

        XMLWriter.WriteEndElement()
        XMLWriter.WriteEndDocument()

    End Sub

    ''' <summary>
    ''' Appends to the existing lists rather than replacing them, and ignores elements with other
    ''' names; a missing SkeletonName attribute gives an empty name.
    ''' </summary>
    Public Sub Load(ByVal Document As xmlDocument)

        Dim SkeletonNameAttribute As XmlAttribute = Document.DocumentElement.Attributes("SkeletonName")
        SkeletonName = If(SkeletonNameAttribute Is Nothing, "", SkeletonNameAttribute.Value)

        For Each Node As XmlNode In Document.DocumentElement.ChildNodes
            If Node.NodeType = XmlNodeType.Element Then
                If String.Equals(Node.Name, "Joint", StringComparison.InvariantCulture) Then

                    Dim Joint As New Joint(Me)
                    Joint.Load(DirectCast(Node, XmlElement))
                    Joints.Add(Joint)
                    If Not JointsByName.ContainsKey(Joint.Name) Then
                        JointsByName.Add(Joint.Name, Joint)
                    End If

                ElseIf String.Equals(Node.Name, "Shader", StringComparison.InvariantCulture) Then

                    Dim Shader As New Shader
                    Shader.Load(DirectCast(Node, XmlElement))
                    ' Shaders.Add throws if two Shader elements share a name.
                    Shaders.Add(Shader.Name, Shader)

                ElseIf String.Equals(Node.Name, "Mesh", StringComparison.InvariantCulture) Then

                    Dim Mesh As New Mesh(Me)
                    Mesh.Load(DirectCast(Node, XmlElement))
                    Meshes.Add(Mesh)

                End If
            End If
        Next

    End Sub

#Region "Joint"

    ''' <summary>
    ''' One skeleton joint: Parent is an index into the owning Skin.Joints (Nothing for the root),
    ''' and each nullable field is written only when it has a value.
    ''' </summary>
    Public Class Joint

        Public Skin As Skin
        Public Name As String
        Public Parent As UInteger?
        Public RestPose As Matrix?
        Public PreserveBoneLengths As Boolean?

        Public Sub New(ByVal Skin As Skin)
            Me.Skin = Skin
        End Sub

        Public Sub Write(ByVal XMLWriter As XMLWriter)

            XMLWriter.WriteStartElement("Joint")

            XMLWriter.WriteAttributeString("Name", Name)

            If Parent IsNot Nothing Then
                ' The parent is stored as the parent joint's name, looked up by index, so Parent
                ' must be a valid position in Skin.Joints.
                XMLWriter.WriteAttributeString("Parent", Skin.Joints(CInt(Parent.Value)).Name)
            End If

            If PreserveBoneLengths IsNot Nothing Then
                XMLWriter.WriteAttributeString("PreserveBoneLengths",
                    XmlConvert.ToString(PreserveBoneLengths.Value))
            End If

            If RestPose IsNot Nothing Then

                Dim Scale, Translation As Vector3
                Dim Rotation As Quaternion
                ' The rest pose is split into scale, rotation and translation, and each part is
                ' written only if it differs from identity as judged by IsZero: scale (1,1,1),
                ' rotation (0,0,0,1), translation (0,0,0). For example scale (1,1,2) writes a
                ' Scale element with all three values.
                RestPose.Value.Decompose(Scale, Rotation, Translation)

                If Not (IsZero(Scale.X - 1) AndAlso IsZero(Scale.Y - 1) AndAlso IsZero(Scale.Z - 1)) Then

                    XMLWriter.WriteStartElement("Scale")

                    XMLWriter.WriteAttributeString("X", XMLConvert.ToString(Scale.X))
                    XMLWriter.WriteAttributeString("Y", XMLConvert.ToString(Scale.Y))
                    XMLWriter.WriteAttributeString("Z", XMLConvert.ToString(Scale.Z))

                    XMLWriter.WriteEndElement()

                End If

                If Not (
                        IsZero(Rotation.X) AndAlso
                        IsZero(Rotation.Y) AndAlso
                        IsZero(Rotation.Z) AndAlso
                        IsZero(Rotation.W - 1)
                    ) Then

                    XMLWriter.WriteStartElement("Rotation")

                    XMLWriter.WriteAttributeString("X", XMLConvert.ToString(Rotation.X))
                    XMLWriter.WriteAttributeString("Y", XMLConvert.ToString(Rotation.Y))
                    XMLWriter.WriteAttributeString("Z", XMLConvert.ToString(Rotation.Z))
                    XMLWriter.WriteAttributeString("W", XMLConvert.ToString(Rotation.W))

                    XMLWriter.WriteEndElement()

                End If

                If Not (
                        IsZero(Translation.X) AndAlso
                        IsZero(Translation.Y) AndAlso
                        IsZero(Translation.Z)
                    ) Then

                    XMLWriter.WriteStartElement("Translation")

                    XMLWriter.WriteAttributeString("X", XMLConvert.ToString(Translation.X))
                    XMLWriter.WriteAttributeString("Y", XMLConvert.ToString(Translation.Y))
                    XMLWriter.WriteAttributeString("Z", XMLConvert.ToString(Translation.Z))

                    XMLWriter.WriteEndElement()

                End If

            End If

            XMLWriter.WriteEndElement()

        End Sub

        ''' <summary>
        ''' First forces Parent to Nothing for the root joint. PreserveBoneLengths becomes True for
        ''' any nonzero value in the bone-preserve child chunk.
        ''' </summary>
        Public Sub Load(ByVal SkeletonJointChunk As SkeletonJointChunk, First As Boolean)

            Dim SkeletonJointBonePreserveChunk As SkeletonJointBonePreserveChunk =
                SkeletonJointChunk.GetChildOfType(Of SkeletonJointBonePreserveChunk)(Types.SkeletonJointBonePreserve, False)

            Name = SkeletonJointChunk.Name
            Parent = If(First, CType(Nothing, UInteger?), SkeletonJointChunk.Parent)
            RestPose = SkeletonJointChunk.RestPose
            PreserveBoneLengths = SkeletonJointBonePreserveChunk.PreserveBoneLengths <> 0

        End Sub

        ''' <summary>
        ''' Only the name is read back; Parent, RestPose and PreserveBoneLengths are cleared, so a
        ''' later Write omits those attributes and elements.
        ''' </summary>
        Public Sub Load(ByVal Element As XmlElement)

            Name = Element.Attributes("Name").Value
            Parent = Nothing
            RestPose = Nothing
            PreserveBoneLengths = Nothing

        End Sub

    End Class

#End Region

#Region "Shader"

    ''' <summary>
    ''' A named shader with the texture it uses; TextureName comes from the chunk's TEX parameter,
    ''' defaulting to an empty string.
    ''' </summary>
    Public Class Shader

        Public Name As String
        Public TextureName As String

        Public Sub Write(ByVal XMLWriter As XmlWriter)

            XMLWriter.WriteStartElement("Shader")
            XMLWriter.WriteAttributeString("Name", Name)
            XMLWriter.WriteAttributeString("TextureName", TextureName)
            XMLWriter.WriteEndElement()

        End Sub

        Public Sub Load(ByVal ShaderChunk As ShaderChunk)
            Name = ShaderChunk.Name
            TextureName = ShaderChunk.GetTextureParam("TEX", "")
        End Sub

        Public Sub Load(ByVal Element As XmlElement)
            Dim TextureNameAttribute As XmlAttribute = Element.Attributes("TextureName")
            Name = Element.Attributes("Name").Value
            ' A missing TextureName attribute leaves TextureName as Nothing rather than an empty
            ' string.
            TextureName = If(TextureNameAttribute Is Nothing, Nothing, TextureNameAttribute.Value)
        End Sub

    End Class

#End Region

#Region "Mesh"

    ''' <summary>
    ''' One mesh whose triangles are split into groups per Skin.Shader instance, plus an optional
    ''' group with no shader. VertexCount and PrimitiveCount are totals over all groups, raised by
    ''' AddVertex and AddFace.
    ''' </summary>
    Public Class Mesh

        Public Skin As Skin
        Public Name As String
        Public Shaders As New Dictionary(Of Skin.Shader, Mesh.Shader)
        Public UnnamedShader As Mesh.Shader = Nothing
        Public VertexCount As Integer = 0
        Public PrimitiveCount As Integer = 0

        Public Sub New(ByVal Skin As Skin)
            Me.Skin = Skin
        End Sub

        ''' <summary>
        ''' Several primitive groups that resolve to the same shader are merged into one Mesh.Shader
        ''' group.
        ''' </summary>
        Public Sub AddOldPrimGroupChunk(ByVal OldPrimGroupChunk As OldPrimGroupChunk)

            Dim Shader As Skin.Shader = Skin.GetShader(OldPrimGroupChunk.ShaderName)
            Dim MeshShader As Mesh.Shader = Nothing

            If Not Shaders.TryGetValue(Shader, MeshShader) Then
                MeshShader = New Mesh.Shader(Me, Shader)
                Shaders.Add(Shader, MeshShader)
            End If

            MeshShader.AddOldPrimGroupChunk(OldPrimGroupChunk)

        End Sub

        ''' <summary>
        ''' The unnamed group is written before the named ones.
        ''' </summary>
        Public Sub Write(ByVal XMLWriter As XmlWriter)

            XMLWriter.WriteStartElement("Mesh")
            XMLWriter.WriteAttributeString("Name", Name)

            XMLWriter.WriteAttributeString("VertexCount", XmlConvert.ToString(VertexCount))
            XMLWriter.WriteAttributeString("PrimitiveCount", XmlConvert.ToString(PrimitiveCount))

            If UnnamedShader IsNot Nothing Then
                UnnamedShader.Write(XMLWriter)
            End If

            For Each KeyValue As KeyValuePair(Of Skin.Shader, Mesh.Shader) In Shaders
                KeyValue.Value.Write(XMLWriter)
            Next

            XMLWriter.WriteEndElement()

        End Sub

        ''' <summary>
        ''' VertexCount and PrimitiveCount are read from the attributes, not recounted, because
        ''' loading groups does not go through AddVertex or AddFace. Both attributes must be present
        ''' and parse as integers.
        ''' </summary>
        Public Sub Load(ByVal Element As XmlElement)

            Dim NameAttribute As XmlAttribute = Element.Attributes("Name")
            Name = If(NameAttribute Is Nothing, "", NameAttribute.Value)
            VertexCount = XmlConvert.ToInt32(Element.Attributes("VertexCount").Value)
            PrimitiveCount = XmlConvert.ToInt32(Element.Attributes("PrimitiveCount").Value)

            For Each Node As XmlNode In Element.ChildNodes
                If Node.NodeType = XmlNodeType.Element Then
                    If (String.Equals(Node.Name, "Shader", StringComparison.InvariantCulture)) Then

                        Dim ShaderNameAttribute As XmlAttribute = Node.Attributes("Name")
                        If ShaderNameAttribute IsNot Nothing Then

                            Dim ShaderName As String = ShaderNameAttribute.Value
                            ' The shader name must already be a key in Skin.Shaders, otherwise the
                            ' dictionary lookup throws; a second group with the same shader throws
                            ' at Shaders.Add.
                            Dim Shader As Skin.Shader = Me.Skin.Shaders(ShaderName)
                            Dim MeshShader As New Mesh.Shader(Me, Shader)
                            MeshShader.Load(DirectCast(Node, XmlElement))

                            Shaders.Add(Shader, MeshShader)
                        Else
                            ' Several Shader elements without a Name all load into the one unnamed
                            ' group, since its Load appends.
                            If UnnamedShader Is Nothing Then
                                UnnamedShader = New Mesh.Shader(Me, Nothing)
                            End If
                            UnnamedShader.Load(DirectCast(Node, XmlElement))
                        End If


                    End If
                End If
            Next

        End Sub

#Region "Shader"

        ''' <summary>
        ''' The vertices and triangles of one mesh that use one shader. Primitives hold Vertex
        ''' objects; Write turns them into positions in this group's Vertices.
        ''' </summary>
        Public Class Shader

            Public Mesh As Mesh
            Public Shader As Skin.Shader
            Public Vertices As New List(Of Vertex)
            Public Primitives As New List(Of Primitive)

            Public Sub New(ByVal Mesh As Mesh, ByVal Shader As Skin.Shader)
                Me.Mesh = Mesh
                Me.Shader = Shader
            End Sub

            ''' <summary>
            ''' Index is the vertex's position in this group's list, not a mesh-wide index; the
            ''' mesh's VertexCount is kept in step.
            ''' </summary>
            Public Function AddVertex(ByVal Position As Vector3, ByVal Normal As Vector3, ByVal UV As Vector2) As Shader.Vertex
                Dim Vertex As New Vertex(Position, Normal, UV, Vertices.Count)
                Vertices.Add(Vertex)
                Mesh.VertexCount += 1
                Return Vertex
            End Function

            Public Sub AddFace(ByVal Vertex1 As Shader.Vertex, ByVal Vertex2 As Shader.Vertex, ByVal Vertex3 As Shader.Vertex)
                Primitives.Add(New Primitive(Vertex1, Vertex2, Vertex3))
                Mesh.PrimitiveCount += 1
            End Sub

            ''' <summary>
            ''' Only triangle lists and strips are decoded; other primitive types add nothing. Each
            ''' position becomes one new vertex. Its matrix-list entry packs up to four palette
            ''' slots in the A, R, G, B channels of a Color, and the matrix palette maps each slot
            ''' to a joint index. The weight list stores three weights and the fourth is 1 minus
            ''' their sum. For example weights (0.5, 0.3, 0) give a fourth of 0.2, so matrices are
            ''' added for slots A (0.5), R (0.3) and B (0.2), while G is skipped as zero.
            ''' </summary>
            Public Sub AddOldPrimGroupChunk(ByVal OldPrimGroupChunk As OldPrimGroupChunk)

                If OldPrimGroupChunk.PrimitiveType = OldPrimGroupChunk.PrimitiveTypes.TriangleList OrElse
                   OldPrimGroupChunk.PrimitiveType = OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then

                    Dim PositionListChunk As PositionListChunk = OldPrimGroupChunk.GetPositionList()
                    Dim NormalListChunk As NormalListChunk = OldPrimGroupChunk.GetNormalList()
                    Dim UVListChunk As UVListChunk = OldPrimGroupChunk.GetUVList()
                    Dim MatrixListChunk As MatrixListChunk = OldPrimGroupChunk.GetMatrixList()
                    Dim WeightListChunk As WeightListChunk = OldPrimGroupChunk.GetWeightList()
                    Dim MatrixPaletteChunk As MatrixPaletteChunk = OldPrimGroupChunk.GetMatrixPalette()
                    ' Maps each chunk-local vertex number to the Vertex created for it, so the
                    ' index list can be resolved after all vertices exist.
                    Dim Vertices(PositionListChunk.Positions.Length - 1) As Shader.Vertex

                    For j As Integer = 0 To PositionListChunk.Positions.Length - 1
                        Dim Matrix As Color = MatrixListChunk.Matrices(j)

                        Dim Vertex As Shader.Vertex = AddVertex(PositionListChunk.Positions(j), NormalListChunk.Normals(j), UVListChunk.UVs(j))

                        If WeightListChunk IsNot Nothing Then

                            Dim WeightFourth = 1 - WeightListChunk.Weights(j).X - WeightListChunk.Weights(j).Y - WeightListChunk.Weights(j).Z
                            If Not IsZero(WeightListChunk.Weights(j).X) Then Vertex.Matrices.Add(New Shader.Vertex.Matrix(Mesh, MatrixPaletteChunk.Matrices(Matrix.A), WeightListChunk.Weights(j).X))
                            If Not IsZero(WeightListChunk.Weights(j).Y) Then Vertex.Matrices.Add(New Shader.Vertex.Matrix(Mesh, MatrixPaletteChunk.Matrices(Matrix.R), WeightListChunk.Weights(j).Y))
                            If Not IsZero(WeightListChunk.Weights(j).Z) Then Vertex.Matrices.Add(New Shader.Vertex.Matrix(Mesh, MatrixPaletteChunk.Matrices(Matrix.G), WeightListChunk.Weights(j).Z))
                            If Not IsZero(WeightFourth) Then Vertex.Matrices.Add(New Shader.Vertex.Matrix(Mesh, MatrixPaletteChunk.Matrices(Matrix.B), WeightFourth))

                            If Vertex.Matrices.Count < 1 Then
                                Debugger.Break()
                            End If
                        Else
                            ' Without a weight list the vertex is bound fully to the joint in slot
                            ' A with weight 1.
                            Vertex.Matrices.Add(New Shader.Vertex.Matrix(Mesh, MatrixPaletteChunk.Matrices(Matrix.A), 1))
                        End If

                        Vertices(j) = Vertex
                    Next

                    Dim IndexList As IndexListChunk = OldPrimGroupChunk.GetIndexList()
                    ' Without an index list the vertices are used in order. A strip of n indices
                    ' yields n - 2 triangles and a list yields n \ 3; for example a 6-index strip
                    ' gives 4 triangles and a 7-index list gives 2, with the last index unused.
                    Dim IndexCount As Integer = If(IndexList IsNot Nothing, IndexList.Indices.Count, PositionListChunk.Positions.Count)
                    Dim TriangleCount As Integer = If(OldPrimGroupChunk.PrimitiveType = OldPrimGroupChunk.PrimitiveTypes.TriangleStrip, IndexCount - 2, IndexCount \ 3)
                    Dim i As Integer = 0
                    While i < TriangleCount

                        Dim VertexIndex1 As Integer
                        Dim VertexIndex2 As Integer
                        Dim VertexIndex3 As Integer

                        If OldPrimGroupChunk.PrimitiveType = OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
                            ' Every odd strip triangle is read in reverse so all faces keep the
                            ' same winding. For example i = 1 uses positions 3, 2, 1 while i = 2
                            ' uses 2, 3, 4.
                            If i Mod 2 = 1 Then
                                VertexIndex1 = i + 2
                                VertexIndex2 = i + 1
                                VertexIndex3 = i + 0
                            Else
                                VertexIndex1 = i + 0
                                VertexIndex2 = i + 1
                                VertexIndex3 = i + 2
                            End If
                        Else
                            VertexIndex1 = i * 3 + 0
                            VertexIndex2 = i * 3 + 1
                            VertexIndex3 = i * 3 + 2
                        End If

                        Dim Index1 As UInteger
                        Dim Index2 As UInteger
                        Dim Index3 As UInteger

                        If IndexList IsNot Nothing Then
                            Index1 = IndexList.Indices(VertexIndex1)
                            Index2 = IndexList.Indices(VertexIndex2)
                            Index3 = IndexList.Indices(VertexIndex3)
                        Else
                            Index1 = CUInt(VertexIndex1)
                            Index2 = CUInt(VertexIndex2)
                            Index3 = CUInt(VertexIndex3)
                        End If

                        ' Strip triangles that repeat an index are degenerate and skipped. For
                        ' example strip indices 0,1,2,2,3,4 at i = 1 read 2,2,1, which is dropped.
                        ' Triangle lists keep such faces.
                        If OldPrimGroupChunk.PrimitiveType = OldPrimGroupChunk.PrimitiveTypes.TriangleStrip AndAlso (Index1 = Index2 OrElse Index1 = Index3 OrElse Index2 = Index3) Then
                            ' The counter must advance here because Continue While skips the
                            ' increment at the bottom of the loop.
                            i += 1
                            Continue While
                        Else
                            AddFace(Vertices(CInt(Index1)), Vertices(CInt(Index2)), Vertices(CInt(Index3)))
                        End If

                        i += 1
                    End While

                End If

            End Sub

            ''' <summary>
            ''' Primitive vertices are written as positions found with IndexOf in this group's list,
            ''' a linear search per vertex, so each face vertex must belong to this group or it is
            ''' written as -1.
            ''' </summary>
            Public Sub Write(ByVal XMLWriter As XmlWriter)

                XMLWriter.WriteStartElement("Shader")
                ' The unnamed group (UnnamedShader) is written without a Name, and Load sends it back there.
                If Shader IsNot Nothing Then XMLWriter.WriteAttributeString("Name", Shader.Name)

                For Each Vertex As Vertex In Vertices
                    Vertex.Write(XMLWriter)
                Next

                For Each Primitive As Primitive In Primitives
                    XMLWriter.WriteStartElement("Primitive")
                    XMLWriter.WriteAttributeString("Vertex1", XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex1)))
                    XMLWriter.WriteAttributeString("Vertex2", XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex2)))
                    XMLWriter.WriteAttributeString("Vertex3", XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex3)))
                    XMLWriter.WriteEndElement()
                Next

                XMLWriter.WriteEndElement()

            End Sub

            ''' <summary>
            ''' Primitive elements index into Vertices as loaded so far, so every vertex a primitive
            ''' names must come before it, as Write emits them.
            ''' </summary>
            Public Sub Load(ByVal Element As XmlElement)

                For Each Node As XmlNode In Element.ChildNodes
                    If Node.NodeType = XmlNodeType.Element Then
                        If String.Equals(Node.Name, "Vertex", StringComparison.InvariantCulture) Then

                            Dim Vertex As New Vertex(Me.Mesh, Vertices.Count)
                            Vertex.Load(DirectCast(Node, XmlElement))
                            Vertices.Add(Vertex)

                        ElseIf String.Equals(Node.Name, "Primitive", StringComparison.InvariantCulture) Then

                            Dim Primitive As New Primitive(Me)
                            Primitive.Load(DirectCast(Node, XmlElement))
                            Primitives.Add(Primitive)

                        End If
                    End If
                Next

            End Sub

#Region "Vertex"

            ''' <summary>
            ''' One vertex with position, normal, UV and the list of joint/weight pairs that bind
            ''' it; Index is its position within its group.
            ''' </summary>
            Public Class Vertex

                Public Mesh As Mesh
                Public Position As Vector3
                Public Normal As Vector3
                Public UV As Vector2
                Public Matrices As New List(Of Matrix)
                Public Index As Integer

                ''' <summary>
                ''' Throws when the vertex has no weights or more than four. When the weights do not
                ''' sum to 1 per IsZero, it adds a warning listing each weight with its joint name,
                ''' such as a sum of 0.9 from 0.5 + 0.4. It returns True whenever it does not throw.
                ''' </summary>
                Public Function CheckMatrices(ByVal Warnings As List(Of String)) As Boolean

                    If Matrices.Count > 4 Then
                        Throw New Exception("Vertex " & Index.ToString & " in '" & Mesh.Name & "' has " & Matrices.Count & " weights.")
                    ElseIf Matrices.Count < 1 Then
                        Throw New Exception("Vertex " & Index.ToString & " in '" & Mesh.Name & "' has no weights.")
                    End If

                    Dim TotalWeight As Single = 0
                    For Each Matrix As Matrix In Matrices
                        TotalWeight += Matrix.Weight
                    Next

                    If Not IsZero(TotalWeight - 1) Then

                        Dim Message As String = ("Vertex " & Index.ToString & " at (" & Position.X.ToString & ", " & Position.Y.ToString & ", " & Position.Z.ToString & ") in '" & Mesh.Name & "' weights add up to " & TotalWeight.ToString & " (")
                        Dim First As Boolean = True

                        For Each Matrix As Matrix In Matrices
                            If First Then
                                First = False
                            Else
                                Message += " + "
                            End If
                            ' Matrix.JointIndex is an index into Skin.Joints.
                            Message += Matrix.Weight.ToString & " (" & Mesh.Skin.Joints(CInt(Matrix.JointIndex)).Name & ")"
                        Next

                        Message += ")."
                        Warnings.Add(Message)
                    End If

                    Return True

                End Function

                ''' <summary>
                ''' Collects, without duplicates, the joint indices this vertex uses that are not
                ''' yet in MatrixPalette. The parameter Matrices hides the field, hence the explicit
                ''' Me.Matrices in the loop.
                ''' </summary>
                Public Sub AddMatrices(ByVal MatrixPalette As List(Of UInteger), ByVal Matrices As List(Of UInteger))

                    For Each Matrix As Matrix In Me.Matrices
                        If Not MatrixPalette.Contains(Matrix.JointIndex) Then

                            If Not Matrices.Contains(Matrix.JointIndex) Then
                                Matrices.Add(Matrix.JointIndex)
                            End If

                        End If
                    Next

                End Sub

                Public Sub Write(ByVal XMLWriter As XmlWriter)

                    XMLWriter.WriteStartElement("Vertex")
                    XMLWriter.WriteAttributeString("PositionX", XmlConvert.ToString(Position.X))
                    XMLWriter.WriteAttributeString("PositionY", XmlConvert.ToString(Position.Y))
                    XMLWriter.WriteAttributeString("PositionZ", XmlConvert.ToString(Position.Z))
                    XMLWriter.WriteAttributeString("NormalX", XmlConvert.ToString(Normal.X))
                    XMLWriter.WriteAttributeString("NormalY", XmlConvert.ToString(Normal.Y))
                    XMLWriter.WriteAttributeString("NormalZ", XmlConvert.ToString(Normal.Z))
                    XMLWriter.WriteAttributeString("U", XmlConvert.ToString(UV.X))
                    XMLWriter.WriteAttributeString("V", XmlConvert.ToString(UV.Y))

                    For Each Matrix As Matrix In Matrices
                        Matrix.Write(XMLWriter)
                    Next

                    XMLWriter.WriteEndElement()

                End Sub

                ''' <summary>
                ''' Each Position, Normal and UV attribute must parse as a number.
                ''' GetElementsByTagName also finds Matrix elements nested at any depth below the
                ''' vertex, not only direct children.
                ''' </summary>
                Public Sub Load(ByVal Element As XmlElement)

                    Position = New Vector3(XmlConvert.ToSingle(Element.GetAttribute("PositionX")), XmlConvert.ToSingle(Element.GetAttribute("PositionY")), XmlConvert.ToSingle(Element.GetAttribute("PositionZ")))
                    Normal = New Vector3(XmlConvert.ToSingle(Element.GetAttribute("NormalX")), XmlConvert.ToSingle(Element.GetAttribute("NormalY")), XmlConvert.ToSingle(Element.GetAttribute("NormalZ")))
                    UV = New Vector2(XmlConvert.ToSingle(Element.GetAttribute("U")), XmlConvert.ToSingle(Element.GetAttribute("V")))

                    For Each MatrixElement As XmlElement In Element.GetElementsByTagName("Matrix")
                        Dim Matrix As New Matrix(Mesh)
                        Matrix.Load(MatrixElement)
                        Matrices.Add(Matrix)
                    Next

                End Sub

                ''' <summary>
                ''' Used by AddVertex when decoding chunks.
                ''' </summary>
                Public Sub New(ByVal Position As Vector3, ByVal Normal As Vector3, ByVal UV As Vector2, ByVal Index As Integer)
                    Me.Position = Position
                    Me.Normal = Normal
                    Me.UV = UV
                    Me.Index = Index
                End Sub

                ''' <summary>
                ''' Used when loading from XML, where position, normal and UV are filled in by Load
                ''' afterwards.
                ''' </summary>
                Public Sub New(ByVal Mesh As Mesh, ByVal Index As Integer)
                    Me.Mesh = Mesh
                    Me.Index = Index
                End Sub

#Region "Matrix"

                ''' <summary>
                ''' One joint influence on a vertex: JointIndex is a position in Skin.Joints,
                ''' written to XML as the joint's name and resolved back to an index on load.
                ''' </summary>
                Public Class Matrix

                    Public Mesh As Mesh
                    Public JointIndex As UInteger
                    Public Weight As Single

                    Public Sub New(ByVal Mesh As Mesh)
                        Me.Mesh = Mesh
                    End Sub

                    Public Sub New(ByVal Mesh As Mesh, ByVal JointIndex As UInteger, ByVal Weight As Single)
                        Me.Mesh = Mesh
                        Me.JointIndex = JointIndex
                        Me.Weight = Weight
                    End Sub

                    Public Sub Write(ByVal XMLWriter As XmlWriter)

                        XMLWriter.WriteStartElement("Matrix")
                        XMLWriter.WriteAttributeString("Name", Mesh.Skin.Joints(CInt(JointIndex)).Name)
                        XMLWriter.WriteAttributeString("Weight", XmlConvert.ToString(Weight))
                        XMLWriter.WriteEndElement()

                    End Sub

                    ''' <summary>
                    ''' The name is resolved through JointsByName and then to a position with
                    ''' IndexOf, so joints must already be loaded; with a repeated name the first
                    ''' joint wins, and an unknown name throws.
                    ''' </summary>
                    Public Sub Load(ByVal Element As XmlElement)

                        Dim Joint As Joint = Nothing
                        Dim JointName As String = Element.Attributes("Name").Value

                        If Mesh.Skin.JointsByName.TryGetValue(JointName, Joint) Then
                            JointIndex = CUInt(Mesh.Skin.Joints.IndexOf(Joint))
                        Else
                            Throw New Exception("Joint '" & JointName & "' in '" & Mesh.Name & "' not found.")
                        End If
                        Weight = XmlConvert.ToSingle(Element.Attributes("Weight").Value)

                    End Sub

                End Class

#End Region

            End Class

#End Region

#Region "Primitive"

            ''' <summary>
            ''' One triangle referring to three Vertex objects of the same group.
            ''' </summary>
            Public Class Primitive

                Public Shader As Shader
                Public Vertex1 As Shader.Vertex
                Public Vertex2 As Shader.Vertex
                Public Vertex3 As Shader.Vertex

                ''' <summary>
                ''' Used when loading from XML; Load needs Shader to resolve vertex positions, and
                ''' the three-vertex constructor leaves it unset.
                ''' </summary>
                Public Sub New(ByVal Shader As Shader)
                    Me.Shader = Shader
                End Sub

                ''' <summary>
                ''' Vertex.CheckMatrices either throws or returns True, so in practice all three
                ''' vertices are checked and each may add its own warning.
                ''' </summary>
                Public Function CheckMatrices(ByVal Warnings As List(Of String)) As Boolean

                    If Not Vertex1.CheckMatrices(Warnings) Then Return False
                    If Not Vertex2.CheckMatrices(Warnings) Then Return False
                    If Not Vertex3.CheckMatrices(Warnings) Then Return False

                    Return True

                End Function

                Public Sub New(ByVal Vertex1 As Shader.Vertex, ByVal Vertex2 As Shader.Vertex, ByVal Vertex3 As Shader.Vertex)
                    Me.Vertex1 = Vertex1
                    Me.Vertex2 = Vertex2
                    Me.Vertex3 = Vertex3
                End Sub

                ''' <summary>
                ''' True only when some vertex is blended from more than one joint; a vertex bound
                ''' to a single joint does not count.
                ''' </summary>
                Public Function HasWeights() As Boolean
                    If Vertex1.Matrices.Count > 1 Then Return True
                    If Vertex2.Matrices.Count > 1 Then Return True
                    If Vertex3.Matrices.Count > 1 Then Return True
                    Return False
                End Function

                ''' <summary>
                ''' The attributes are positions in the owning group's Vertices, as written by
                ''' Mesh.Shader.Write.
                ''' </summary>
                Public Sub Load(ByVal Element As XmlElement)

                    Vertex1 = Shader.Vertices(XmlConvert.ToInt32(Element.Attributes("Vertex1").Value))
                    Vertex2 = Shader.Vertices(XmlConvert.ToInt32(Element.Attributes("Vertex2").Value))
                    Vertex3 = Shader.Vertices(XmlConvert.ToInt32(Element.Attributes("Vertex3").Value))

                End Sub

            End Class

#End Region

        End Class

#End Region

    End Class

#End Region

End Class
