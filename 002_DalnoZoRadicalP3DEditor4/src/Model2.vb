' Holds a skinned model (skeleton joints, shaders and meshes split into per-shader groups) that is
' built from Pure3D chunks and saved to or restored from XML. AddSkeletonChunk fills the joint
' lists, GetShader loads model shaders on demand, and Mesh.AddOldPrimGroupChunk decodes each
' primitive group into Vertex and Primitive objects inside a Mesh.Shader group. A joint's position
' in Joints is its index everywhere: Joint.Parent and Vertex.Matrix.JointIndex point into that
' list. The XML stores joint names instead, which Load resolves through JointsByName, so joints
' must be read before meshes. Write emits joints, then shaders, then meshes, and Load reads them
' back in document order.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo

Friend Class Model2

	''' <summary>
	''' Written only when not Nothing, and read back as Nothing when the attribute is absent.
	''' </summary>
	Public SkeletonName As String
	''' <summary>
	''' A joint's position in this list is the index stored in Parent and Matrix.JointIndex, so
	''' reordering or removing entries changes what existing meshes point at.
	''' </summary>
	Public Joints As New List(Of Joint)
	''' <summary>
	''' Name lookup used by Matrix.Load to turn XML joint names back into indices; when names repeat
	''' during XML Load, the first joint of that name keeps the entry.
	''' </summary>
	Public JointsByName As New Dictionary(Of String, Joint)
	''' <summary>
	''' Keyed by shader name; filled on demand by GetShader or from Shader elements in Load.
	''' </summary>
	Public Shaders As New Dictionary(Of String, Shader)
	Public Meshes As New List(Of Mesh)

	Public Class Joint
		Public Model As Model2

		Public Name As String
		''' <summary>
		''' Index into Model.Joints, or Nothing for the root; Write stores the parent's name rather
		''' than this number.
		''' </summary>
		Public Parent As Nullable(Of UInt32)
		''' <summary>
		''' Write splits this into scale, rotation and translation and omits each part that is at
		''' its identity value.
		''' </summary>
		Public RestPose As Nullable(Of SlimDX.Matrix)
		''' <summary>
		''' Nothing for SkeletonJoint2Chunk joints and for joints loaded from XML.
		''' </summary>
		Public PreserveBoneLengths As Nullable(Of Boolean)

		Public Sub New(ByVal Model As Model2)
			Me.Model = Model

		End Sub

		Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
			XMLWriter.WriteStartElement("Joint")
			XMLWriter.WriteAttributeString("Name", Name)
			' Parent must be a valid index into Model.Joints, or the lookup of the parent's name
			' throws.
			If Parent.HasValue = True Then XMLWriter.WriteAttributeString("Parent", Model.Joints(CInt(Parent.Value)).Name)
			If PreserveBoneLengths.HasValue = True Then XMLWriter.WriteAttributeString("PreserveBoneLengths", System.Xml.XmlConvert.ToString(PreserveBoneLengths.Value))
			If RestPose.HasValue Then
				Dim Scale As SlimDX.Vector3
				Dim Rotation As SlimDX.Quaternion
				Dim Translation As SlimDX.Vector3
				' Example: a pose that only moves the joint to (2, 0, 0) decomposes to scale (1,
				' 1, 1), rotation (0, 0, 0, 1) and translation (2, 0, 0), so only a Translation
				' element is written.
				RestPose.Value.Decompose(Scale, Rotation, Translation)

				' Scale is written when any axis differs from 1 according to IsZero.
				If IsZero(Scale.X - 1) = False OrElse IsZero(Scale.Y - 1) = False OrElse IsZero(Scale.Z - 1) = False Then
					XMLWriter.WriteStartElement("Scale")
					XMLWriter.WriteAttributeString("X", System.Xml.XmlConvert.ToString(Scale.X))
					XMLWriter.WriteAttributeString("Y", System.Xml.XmlConvert.ToString(Scale.Y))
					XMLWriter.WriteAttributeString("Z", System.Xml.XmlConvert.ToString(Scale.Z))
					XMLWriter.WriteEndElement()
				End If

				' The identity quaternion is (0, 0, 0, 1), so W is compared against 1 and X, Y and
				' Z against 0.
				If IsZero(Rotation.X) = False OrElse IsZero(Rotation.Y) = False OrElse IsZero(Rotation.Z) = False OrElse IsZero(Rotation.W - 1) = False Then
					XMLWriter.WriteStartElement("Rotation")
					XMLWriter.WriteAttributeString("X", System.Xml.XmlConvert.ToString(Rotation.X))
					XMLWriter.WriteAttributeString("Y", System.Xml.XmlConvert.ToString(Rotation.Y))
					XMLWriter.WriteAttributeString("Z", System.Xml.XmlConvert.ToString(Rotation.Z))
					XMLWriter.WriteAttributeString("W", System.Xml.XmlConvert.ToString(Rotation.W))
					XMLWriter.WriteEndElement()
				End If

				If IsZero(Translation.X) = False OrElse IsZero(Translation.Y) = False OrElse IsZero(Translation.Z) = False Then
					XMLWriter.WriteStartElement("Translation")
					XMLWriter.WriteAttributeString("X", System.Xml.XmlConvert.ToString(Translation.X))
					XMLWriter.WriteAttributeString("Y", System.Xml.XmlConvert.ToString(Translation.Y))
					XMLWriter.WriteAttributeString("Z", System.Xml.XmlConvert.ToString(Translation.Z))
					XMLWriter.WriteEndElement()
				End If
			End If
			XMLWriter.WriteEndElement()
		End Sub

		''' <summary>
		''' First marks the root joint: its parent value from the chunk is ignored and Parent is
		''' left as Nothing.
		''' </summary>
		Public Sub Load(ByVal SkeletonJointChunk As Pure3D.Chunk, ByVal First As Boolean)
			Dim JointChunk As ISkeletonJointChunk = DirectCast(SkeletonJointChunk, ISkeletonJointChunk)

			Name = JointChunk.Name
			If First = False Then
				Parent = JointChunk.Parent
			Else
				Parent = Nothing
			End If
			RestPose = JointChunk.RestPose
			' Bone preservation is read from a SkeletonJointBonePreserve child only for joint
			' chunks that are not SkeletonJoint2Chunk or a subtype of it.
			If GetType(SkeletonJoint2Chunk).IsAssignableFrom(SkeletonJointChunk.GetType) = False Then
				Dim SkeletonJointBonePreserveChunk As SkeletonJointBonePreserveChunk = SkeletonJointChunk.GetChildOfType(Of SkeletonJointBonePreserveChunk)(Chunk.Types.SkeletonJointBonePreserve, False)
				' CBool turns any nonzero value into True.
				PreserveBoneLengths = CBool(SkeletonJointBonePreserveChunk.PreserveBoneLengths)
			Else
				PreserveBoneLengths = Nothing
			End If
		End Sub

		''' <summary>
		''' Only the name is restored from XML; Parent, RestPose and PreserveBoneLengths are cleared
		''' even when the element carried attributes or child elements for them.
		''' </summary>
		Public Sub Load(ByVal Element As System.Xml.XmlElement)
			Name = Element.Attributes("Name").Value
			Parent = Nothing
			RestPose = Nothing
			PreserveBoneLengths = Nothing
		End Sub

	End Class

	Public Class Shader

		Public Name As String
		Public TextureName As String
		''' <summary>
		''' Nothing when loaded from XML without colour attributes; when loaded from a chunk,
		''' GetColourParam is given white as its fallback.
		''' </summary>
		Public Colour As Nullable(Of System.Drawing.Color)

		Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
			XMLWriter.WriteStartElement("Shader")
			XMLWriter.WriteAttributeString("Name", Name)
			XMLWriter.WriteAttributeString("TextureName", TextureName)
			' The colour is stored as four separate byte attributes; Load rebuilds it, defaulting
			' alpha to 255.
			If Colour.HasValue = True Then
				XMLWriter.WriteAttributeString("Red", System.Xml.XmlConvert.ToString(Colour.Value.R))
				XMLWriter.WriteAttributeString("Green", System.Xml.XmlConvert.ToString(Colour.Value.G))
				XMLWriter.WriteAttributeString("Blue", System.Xml.XmlConvert.ToString(Colour.Value.B))
				XMLWriter.WriteAttributeString("Alpha", System.Xml.XmlConvert.ToString(Colour.Value.A))
			End If
			XMLWriter.WriteEndElement()
		End Sub

		Public Sub Load(ByVal ShaderChunk As Pure3D.ShaderChunk)
			Name = ShaderChunk.Name
			' Reads the "TEX" texture parameter and the "DIFF" colour parameter, with an empty
			' name and white as fallbacks.
			TextureName = ShaderChunk.GetTextureParam("TEX", "")
			Colour = ShaderChunk.GetColourParam("DIFF", System.Drawing.Color.White)
		End Sub

		Public Sub Load(ByVal Element As System.Xml.XmlElement)
			Dim TextureNameV As System.Xml.XmlAttribute = Element.Attributes("TextureName")
			Dim RedV As System.Xml.XmlAttribute = Element.Attributes("Red")
			Dim AlphaV As System.Xml.XmlAttribute = Element.Attributes("Alpha")

			Name = Element.Attributes("Name").Value
			TextureName = If(TextureNameV Is Nothing, Nothing, TextureNameV.Value)
			' The Red attribute alone decides whether a colour exists; once it is present, Green
			' and Blue are required.
			If RedV Is Nothing Then
				Colour = Nothing
			Else
				' FromArgb takes alpha first; a component outside 0 to 255 makes it throw
				' ArgumentException.
				Colour = System.Drawing.Color.FromArgb(If(AlphaV Is Nothing, 255, System.Xml.XmlConvert.ToInt32(AlphaV.Value)), System.Xml.XmlConvert.ToInt32(RedV.Value), System.Xml.XmlConvert.ToInt32(Element.Attributes("Green").Value), System.Xml.XmlConvert.ToInt32(Element.Attributes("Blue").Value))
			End If
		End Sub

	End Class

	''' <summary>
	''' One named mesh, with its vertices and triangles split into groups by shader name.
	''' </summary>
	Public Class Mesh
		Public Model As Model2
		Public Name As String
		Public Shaders As New Dictionary(Of String, Shader)
		''' <summary>
		''' Group for primitive groups that carry no shader name, and for every group when loading
		''' in shadow mode.
		''' </summary>
		Public UnnamedShader As Shader = Nothing
		Public JointName As String
		''' <summary>
		''' Totals across all groups, raised by AddVertex and AddFace; XML Load takes them from
		''' attributes instead of recounting.
		''' </summary>
		Public VertexCount As Int32 = 0
		Public PrimitiveCount As Int32 = 0

		Public Sub New(ByVal Model As Model2)
			Me.Model = Model
		End Sub

		Public Sub AddOldPrimGroupChunk(ByVal OldPrimGroupChunk As Pure3D.Chunk, ByVal Skin As Boolean, Optional ByVal VertexPrimitives As Boolean = False)
			' A chunk that is not an OldPrimGroupChunk gets no shader name and ends up in
			' UnnamedShader.
			Dim OldPrimGroupChunk2 As OldPrimGroupChunk = TryCast(OldPrimGroupChunk, OldPrimGroupChunk)
			Dim ShaderName As String = If(OldPrimGroupChunk2 Is Nothing, Nothing, OldPrimGroupChunk2.ShaderName)
			' May be Nothing when no shader chunk of that name is found; the group is still keyed
			' by the name, with ModelShader left as Nothing.
			Dim Shader As Model2.Shader = Model.GetShader(ShaderName)
			Dim MeshShader As Mesh.Shader

			' Groups with the same shader name are merged into one Mesh.Shader. Chunks with no
			' shader name all go to UnnamedShader.
			If ShaderName IsNot Nothing Then
				MeshShader = Nothing
				If Not Shaders.TryGetValue(ShaderName, MeshShader) Then
					MeshShader = New Mesh.Shader(Me, Shader, ShaderName)
					Shaders.Add(ShaderName, MeshShader)
				End If
			Else
				If UnnamedShader Is Nothing Then UnnamedShader = New Mesh.Shader(Me, Nothing, Nothing)
				MeshShader = UnnamedShader
			End If

			MeshShader.AddOldPrimGroupChunk(OldPrimGroupChunk, Skin, VertexPrimitives)
		End Sub

		Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
			XMLWriter.WriteStartElement("Mesh")
			XMLWriter.WriteAttributeString("Name", Name)
			XMLWriter.WriteAttributeString("VertexCount", System.Xml.XmlConvert.ToString(VertexCount))
			XMLWriter.WriteAttributeString("PrimitiveCount", System.Xml.XmlConvert.ToString(PrimitiveCount))
			If JointName IsNot Nothing Then XMLWriter.WriteAttributeString("JointName", JointName)
			' The unnamed group is written without a Name attribute. Load sends any such element
			' back to UnnamedShader.
			If UnnamedShader IsNot Nothing Then UnnamedShader.Write(XMLWriter)
			For Each Shader As Shader In Shaders.Values
				Shader.Write(XMLWriter)
			Next
			XMLWriter.WriteEndElement()
		End Sub

		''' <summary>
		''' Shadow makes every Shader element go to UnnamedShader whatever its Name, and Model.Load
		''' also skips model shaders in that mode.
		''' </summary>
		Public Sub Load(ByVal Element As System.Xml.XmlElement, ByVal Skin As Boolean, ByVal Shadow As Boolean, ByVal VertexPrimitives As Boolean)
			Dim NameV As System.Xml.XmlAttribute = Element.Attributes("Name")
			Dim JointNameV As System.Xml.XmlAttribute = Element.Attributes("JointName")

			' A missing Name becomes an empty string, while VertexCount and PrimitiveCount are
			' required.
			Name = If(NameV Is Nothing, "", NameV.Value)
			VertexCount = System.Xml.XmlConvert.ToInt32(Element.Attributes("VertexCount").Value)
			PrimitiveCount = System.Xml.XmlConvert.ToInt32(Element.Attributes("PrimitiveCount").Value)
			JointName = If(JointNameV Is Nothing, Nothing, JointNameV.Value)
			For Each N As System.Xml.XmlNode In Element.ChildNodes
				If N.NodeType = Xml.XmlNodeType.Element AndAlso String.Equals(N.Name, "Shader", StringComparison.InvariantCulture) = True Then
					Dim NameA As System.Xml.XmlAttribute = If(Shadow = True, Nothing, N.Attributes("Name"))
					If NameA Is Nothing Then
						If UnnamedShader Is Nothing Then UnnamedShader = New Mesh.Shader(Me, Nothing, Nothing)
						UnnamedShader.Load(DirectCast(N, System.Xml.XmlElement), Skin, VertexPrimitives)
					Else
						Dim ShaderName As String = NameA.Value
						' Write emits model shaders before meshes, so this name was loaded first
						' unless its shader chunk was not found when writing: the name then gets a
						' model shader of its own. A repeated name makes Shaders.Add throw.
						Dim Shader As Model2.Shader = Nothing
						If Not Model.Shaders.TryGetValue(ShaderName, Shader) Then Shader = New Model2.Shader With {.Name = ShaderName} : Model.Shaders.Add(ShaderName, Shader)
						Dim MeshShader As New Mesh.Shader(Me, Shader, ShaderName)
						MeshShader.Load(DirectCast(N, System.Xml.XmlElement), Skin, VertexPrimitives)
						Shaders.Add(ShaderName, MeshShader)
					End If
				End If
			Next
		End Sub

		''' <summary>
		''' The vertices and triangles of one mesh that share a shader.
		''' </summary>
		Public Class Shader
			Public Mesh As Mesh
			''' <summary>
			''' May be Nothing, both for the unnamed group and for a name with no shader chunk.
			''' </summary>
			Public ModelShader As Model2.Shader
			Public ShaderName As String
			''' <summary>
			''' Each vertex's position here equals its Index when it was added, and Write stores
			''' primitive corners as positions in this list.
			''' </summary>
			Public Vertices As New List(Of Vertex)
			Public Primitives As New List(Of Primitive)

			Public Sub New(ByVal Mesh As Mesh, ByVal Shader As Model2.Shader, ByVal ShaderName As String)
				Me.Mesh = Mesh
				Me.ModelShader = Shader
				Me.ShaderName = ShaderName
			End Sub

			''' <summary>
			''' The new vertex's Index is the list count before the add, so it matches its position;
			''' the mesh-wide VertexCount is raised as well.
			''' </summary>
			Public Function AddVertex(ByVal Position As SlimDX.Vector3, ByVal Normal As Nullable(Of SlimDX.Vector3), ByVal UV As Nullable(Of SlimDX.Vector2), ByVal UV2 As Nullable(Of SlimDX.Vector2), ByVal UV3 As Nullable(Of SlimDX.Vector2), ByVal UV4 As Nullable(Of SlimDX.Vector2), ByVal Colour As Nullable(Of System.Drawing.Color)) As Vertex
				Dim V As New Vertex(Position, Normal, UV, UV2, UV3, UV4, Colour, Vertices.Count)
				Vertices.Add(V)
				Mesh.VertexCount += 1
				Return V
			End Function

			Public Sub AddFace(ByVal Vertex1 As Vertex, ByVal Vertex2 As Vertex, ByVal Vertex3 As Vertex, ByVal VertexPrimitives As Boolean)
				Primitives.Add(New Primitive(Vertex1, Vertex2, Vertex3, VertexPrimitives))
				Mesh.PrimitiveCount += 1
			End Sub

			''' <summary>
			''' Shadow meshes use the slot byte directly as the joint index; other meshes map it
			''' through the palette, e.g. palette {7, 3, 12} and slot 2 give joint 12.
			''' </summary>
			Private Shared Function GetJointIndex(ByVal Shadow As Boolean, ByVal MatrixPaletteChunk As MatrixPaletteChunk, ByVal Index As Byte) As UInt32
				If Shadow = True Then
					Return Index
				Else
					Return MatrixPaletteChunk.Matrices(Index)
				End If
			End Function

			''' <summary>
			''' Only triangle lists and strips are decoded; other primitive types add nothing.
			''' Vertices come either from a packed memory image or from separate per-attribute
			''' lists, and triangles then index into the vertices of this group alone.
			''' </summary>
			Public Sub AddOldPrimGroupChunk(ByVal OldPrimGroupChunk As Pure3D.Chunk, ByVal Skin As Boolean, ByVal VertexPrimitives As Boolean)
				Dim C As IOldPrimGroupChunk = DirectCast(OldPrimGroupChunk, IOldPrimGroupChunk)

				If C.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleList OrElse C.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
					Dim PrimGroupMemoryImageVertexChunk As PrimGroupMemoryImageVertexChunk = OldPrimGroupChunk.GetChildOfType(Of PrimGroupMemoryImageVertexChunk)(Chunk.Types.PrimGroupMemoryImageVertex, False)
					' Maps the group's local vertex numbers to the new Vertex objects, since the
					' group's indices start at 0 for its own vertices.
					Dim Vertices2(0 To CInt(C.NumVertices) - 1) As Model2.Mesh.Shader.Vertex
					If PrimGroupMemoryImageVertexChunk IsNot Nothing Then
						If PrimGroupMemoryImageVertexChunk.MemoryImageVertex.Length Mod C.NumVertices <> 0 Then Stop
						' Stride is the image length divided by the vertex count.
						Dim VertexSize As Integer = CInt(PrimGroupMemoryImageVertexChunk.MemoryImageVertex.Length \ C.NumVertices)
						Dim VertexSize0 As Integer = 0
						' Expected stride: 12 bytes of position, plus 8 for UV, 4 for a packed
						' normal and 4 for colour; UV with RGBA gives 24.
						VertexSize0 += 12
						If (C.VertexType And VertexTypes.UV) = VertexTypes.UV Then VertexSize0 += 8
						If (C.VertexType And VertexTypes.Normal) = VertexTypes.Normal Then VertexSize0 += 4
						If (C.VertexType And VertexTypes.RGBA) = VertexTypes.RGBA Then VertexSize0 += 4
						If VertexSize0 <> VertexSize Then Stop
						Using MemoryStream2 As New System.IO.MemoryStream(PrimGroupMemoryImageVertexChunk.MemoryImageVertex)
							Dim BinaryReader2 As New System.IO.BinaryReader(MemoryStream2)
							' Within each vertex the read order is position, colour as B, G, R, A
							' bytes, the packed normal, then UV.
							For I As Integer = 0 To C.NumVertices - 1
								Dim Position2 As SlimDX.Vector3 = BinaryReader2.ReadVector3
								Dim Colour2 As System.Drawing.Color = Nothing
								Dim UV2 As SlimDX.Vector2 = Nothing
								If (C.VertexType And VertexTypes.RGBA) = VertexTypes.RGBA Then
									Dim Blue As Byte = BinaryReader2.ReadByte
									Dim Green As Byte = BinaryReader2.ReadByte
									Dim Red As Byte = BinaryReader2.ReadByte
									Dim Alpha As Byte = BinaryReader2.ReadByte
									Colour2 = System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue)
								End If
								' The packed normal is read only to skip it, so vertices from a
								' memory image have no Normal and the winding check further down
								' does not apply to them.
								If (C.VertexType And VertexTypes.Normal) = VertexTypes.Normal Then BinaryReader2.ReadUInt32()
								If (C.VertexType And VertexTypes.UV) = VertexTypes.UV Then UV2 = BinaryReader2.ReadVector2
								' UV and colour are passed only when their flags are set; this
								' path adds no joint weights.
								Vertices2(I) = AddVertex(Position2, Nothing, If((C.VertexType And VertexTypes.UV) = VertexTypes.UV, New Nullable(Of SlimDX.Vector2)(UV2), Nothing), Nothing, Nothing, Nothing, If((C.VertexType And VertexTypes.RGBA) = VertexTypes.RGBA, New Nullable(Of System.Drawing.Color)(Colour2), Nothing))
							Next
						End Using
					Else
						' Every list is indexed by the same vertex number A, and the position
						' count drives the loop, so the other lists must be at least that long.
						Dim PositionListChunk As PositionListChunk = C.GetPositionList
						Dim NormalListChunk As NormalListChunk = C.GetNormalList
						' Up to four UV sets are used; any beyond the fourth are ignored.
						Dim UVListChunks() As UVListChunk = C.GetUVLists
						Dim UVListChunk As UVListChunk = If(UVListChunks.Length >= 1, UVListChunks(0), Nothing)
						Dim UVListChunk2 As UVListChunk = If(UVListChunks.Length >= 2, UVListChunks(1), Nothing)
						Dim UVListChunk3 As UVListChunk = If(UVListChunks.Length >= 3, UVListChunks(2), Nothing)
						Dim UVListChunk4 As UVListChunk = If(UVListChunks.Length >= 4, UVListChunks(3), Nothing)
						Dim ColourListChunk As ColourListChunk = C.GetColourList()
						Dim MatrixListChunk As MatrixListChunk = Nothing
						Dim WeightListChunk As WeightListChunk = Nothing
						Dim MatrixPaletteChunk As MatrixPaletteChunk = Nothing

						Dim Shadow As Boolean = GetType(ShadowMeshChunk).IsAssignableFrom(OldPrimGroupChunk.GetType)
						' Joint data is read only for skins; shadow meshes have no matrix palette,
						' and GetJointIndex uses their slot bytes directly.
						If Skin = True Then
							MatrixListChunk = C.GetMatrixList
							WeightListChunk = C.GetWeightList
							If Shadow = False Then MatrixPaletteChunk = C.GetMatrixPalette
						End If

						For A As Int32 = 0 To PositionListChunk.Positions.Length - 1
							Dim Position2 As SlimDX.Vector3 = PositionListChunk.Positions(A)
							Dim Normal2 As Nullable(Of SlimDX.Vector3) = If(NormalListChunk Is Nothing, Nothing, New Nullable(Of SlimDX.Vector3)(NormalListChunk.Normals(A)))
							Dim UV2 As Nullable(Of SlimDX.Vector2) = If(UVListChunk Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(UVListChunk.UVs(A)))
							Dim UV22 As Nullable(Of SlimDX.Vector2) = If(UVListChunk2 Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(UVListChunk2.UVs(A)))
							Dim UV32 As Nullable(Of SlimDX.Vector2) = If(UVListChunk3 Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(UVListChunk3.UVs(A)))
							Dim UV42 As Nullable(Of SlimDX.Vector2) = If(UVListChunk4 Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(UVListChunk4.UVs(A)))
							Dim Colour2 As Nullable(Of System.Drawing.Color) = If(ColourListChunk Is Nothing, Nothing, New Nullable(Of System.Drawing.Color)(ColourListChunk.Colours(A)))
							Dim Vertex As Model2.Mesh.Shader.Vertex = AddVertex(Position2, Normal2, UV2, UV22, UV32, UV42, Colour2)

							If Skin = True Then
								' The four joint slots arrive packed in a Color: A, R and G pair
								' with weights X, Y and Z, and B pairs with the remaining weight.
								Dim Slots As System.Drawing.Color = MatrixListChunk.Matrices(A)
								If WeightListChunk IsNot Nothing Then
									' The fourth weight is whatever X, Y and Z leave out of 1,
									' e.g. 0.5, 0.3 and 0.2 leave 0. Each influence is added only
									' when IsZero says its weight is not zero.
									Dim Weight4 As Single = 1 - WeightListChunk.Weights(A).X - WeightListChunk.Weights(A).Y - WeightListChunk.Weights(A).Z
									If Not IsZero(WeightListChunk.Weights(A).X) Then Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(Mesh, GetJointIndex(Shadow, MatrixPaletteChunk, Slots.A), WeightListChunk.Weights(A).X))
									If Not IsZero(WeightListChunk.Weights(A).Y) Then Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(Mesh, GetJointIndex(Shadow, MatrixPaletteChunk, Slots.R), WeightListChunk.Weights(A).Y))
									If Not IsZero(WeightListChunk.Weights(A).Z) Then Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(Mesh, GetJointIndex(Shadow, MatrixPaletteChunk, Slots.G), WeightListChunk.Weights(A).Z))
									If Not IsZero(Weight4) Then Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(Mesh, GetJointIndex(Shadow, MatrixPaletteChunk, Slots.B), Weight4))
									If Vertex.Matrices.Count < 1 Then Stop
								Else
									' With no weight list, the joint in slot A gets the full
									' weight of 1.
									Vertex.Matrices.Add(New Model2.Mesh.Shader.Vertex.Matrix(Mesh, GetJointIndex(Shadow, MatrixPaletteChunk, Slots.A), 1))
								End If
							End If
							' The position count must not exceed NumVertices, since Vertices2 is
							' sized by NumVertices.
							Vertices2(A) = Vertex
						Next
					End If

					' Index source in order of precedence: the packed memory image, then the index
					' list, else the implicit order 0, 1, 2 and so on.
					Dim PrimGroupMemoryImageIndexChunk As PrimGroupMemoryImageIndexChunk = OldPrimGroupChunk.GetChildOfType(Of PrimGroupMemoryImageIndexChunk)(Chunk.Types.PrimGroupMemoryImageIndex, False)
					Dim IndexList As Chunk = C.GetIndexList
					' DirectCast of Nothing yields Nothing; IndexList2 is used only in the branch
					' where IndexList exists.
					Dim IndexList2 As Pure3D.IIndexListChunk = DirectCast(IndexList, Pure3D.IIndexListChunk)
					Dim IndexCount As Integer
					If IndexList IsNot Nothing OrElse PrimGroupMemoryImageIndexChunk IsNot Nothing Then
						IndexCount = CInt(C.NumIndices)
					Else
						IndexCount = CInt(C.NumVertices)
					End If

					Dim CountB As Int32
					' A strip of n indices gives n - 2 triangles and a list gives n \ 3, so 7
					' indices give 5 strip triangles or 2 list triangles, with the leftover index
					' dropped.
					If C.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
						CountB = IndexCount - 2
					Else
						CountB = IndexCount \ 3
					End If

					Dim B As Integer = 0
					Do Until B >= CountB
						Dim Index1 As Integer
						Dim Index2 As Integer
						Dim Index3 As Integer
						If C.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
							' Every odd strip triangle is read in reverse, so triangle 1 uses
							' positions 3, 2, 1 and keeps the same winding as its neighbours.
							If B Mod 2 = 1 Then
								Index1 = B + 2
								Index2 = B + 1
								Index3 = B + 0
							Else
								Index1 = B + 0
								Index2 = B + 1
								Index3 = B + 2
							End If
						Else
							Index1 = (B * 3) + 0
							Index2 = (B * 3) + 1
							Index3 = (B * 3) + 2
						End If

						Dim Face1 As UInt32
						Dim Face2 As UInt32
						Dim Face3 As UInt32
						If PrimGroupMemoryImageIndexChunk IsNot Nothing Then
							' Packed indices are two bytes each, read with BitConverter at byte
							' offset position * 2.
							Face1 = BitConverter.ToUInt16(PrimGroupMemoryImageIndexChunk.MemoryImageIndex, Index1 * 2)
							Face2 = BitConverter.ToUInt16(PrimGroupMemoryImageIndexChunk.MemoryImageIndex, Index2 * 2)
							Face3 = BitConverter.ToUInt16(PrimGroupMemoryImageIndexChunk.MemoryImageIndex, Index3 * 2)
						ElseIf IndexList IsNot Nothing Then
							Face1 = IndexList2.GetIndexAt(Index1)
							Face2 = IndexList2.GetIndexAt(Index2)
							Face3 = IndexList2.GetIndexAt(Index3)
						Else
							' Without any index data, the positions themselves are the vertex
							' numbers.
							Face1 = CUInt(Index1)
							Face2 = CUInt(Index2)
							Face3 = CUInt(Index3)
						End If

						If C.PrimitiveType = Pure3D.OldPrimGroupChunk.PrimitiveTypes.TriangleStrip Then
							' Strip triangles with a repeated index (zero area) are skipped, but B
							' still advances, so the odd and even order stays in step.
							If Face1 = Face2 OrElse Face1 = Face3 OrElse Face2 = Face3 Then
								B += 1
								Continue Do
							End If
						End If

						' When all three corners have normals, their sum is compared with the face
						' normal from the positions; if they point in opposite directions
						' (negative dot product), corners 1 and 3 are swapped to flip the winding.
						If Vertices2(Face1).Normal IsNot Nothing AndAlso Vertices2(Face2).Normal IsNot Nothing AndAlso Vertices2(Face3).Normal IsNot Nothing Then
							Dim Normal As SlimDX.Vector3 = Vertices2(Face1).Normal.Value + Vertices2(Face2).Normal.Value + Vertices2(Face3).Normal.Value
							Normal.Normalize()
							Dim Normal2 As SlimDX.Vector3 = Util.GetTriangleNormal(Vertices2(Face1).Position, Vertices2(Face2).Position, Vertices2(Face3).Position)
							If SlimDX.Vector3.Dot(Normal, Normal2) < 0 Then
								Dim Face As UInt32
								Face = Face1
								Face1 = Face3
								Face3 = Face
							End If
						End If
						AddFace(Vertices2(Face1), Vertices2(Face2), Vertices2(Face3), VertexPrimitives)

						B += 1
					Loop
				End If
			End Sub

			Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
				XMLWriter.WriteStartElement("Shader")
				If ShaderName IsNot Nothing Then XMLWriter.WriteAttributeString("Name", ShaderName)
				For Each Vertex As Vertex In Vertices
					Vertex.Write(XMLWriter)
				Next
				For Each Primitive As Primitive In Primitives
					XMLWriter.WriteStartElement("Primitive")
					' IndexOf searches the list for each corner, so writing takes time
					' proportional to primitives times vertices; a corner not in this group is
					' written as -1.
					XMLWriter.WriteAttributeString("Vertex1", System.Xml.XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex1)))
					XMLWriter.WriteAttributeString("Vertex2", System.Xml.XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex2)))
					XMLWriter.WriteAttributeString("Vertex3", System.Xml.XmlConvert.ToString(Vertices.IndexOf(Primitive.Vertex3)))
					XMLWriter.WriteEndElement()
				Next
				XMLWriter.WriteEndElement()
			End Sub

			''' <summary>
			''' Children are handled in document order, and Primitive corners index the vertices
			''' loaded so far, which is why Write emits all vertices first. VertexCount and
			''' PrimitiveCount are not raised here.
			''' </summary>
			Public Sub Load(ByVal Element As System.Xml.XmlElement, ByVal Skin As Boolean, ByVal VertexPrimitives As Boolean)
				For Each N As System.Xml.XmlNode In Element.ChildNodes
					If N.NodeType = Xml.XmlNodeType.Element Then
						If String.Equals(N.Name, "Vertex", StringComparison.InvariantCulture) = True Then
							Dim V As New Vertex(Mesh, Vertices.Count)
							V.Load(DirectCast(N, System.Xml.XmlElement), Skin)
							Vertices.Add(V)
						ElseIf String.Equals(N.Name, "Primitive", StringComparison.InvariantCulture) = True Then
							Dim Primitive As New Primitive(Me)
							Primitive.Load(DirectCast(N, System.Xml.XmlElement), VertexPrimitives)
							Primitives.Add(Primitive)
						End If
					End If
				Next
			End Sub

			Public Class Vertex
				Public Mesh As Mesh
				Public Position As SlimDX.Vector3
				Public Normal As Nullable(Of SlimDX.Vector3)
				Public UV As Nullable(Of SlimDX.Vector2)
				Public UV2 As Nullable(Of SlimDX.Vector2)
				Public UV3 As Nullable(Of SlimDX.Vector2)
				Public UV4 As Nullable(Of SlimDX.Vector2)
				Public Colour As Nullable(Of System.Drawing.Color)
				''' <summary>
				''' Joint influences of this vertex; CheckMatrices allows from one to four.
				''' </summary>
				Public Matrices As New List(Of Matrix)
				Public Index As Int32
				''' <summary>
				''' Maps each primitive using this vertex to the corner it fills (0, 1 or 2); it is
				''' filled only when primitives are built with VertexPrimitives set.
				''' </summary>
				Public PrimitiveIndices As New Dictionary(Of Model2.Mesh.Shader.Primitive, Int32)

				''' <summary>
				''' Throws when there are more than four influences or none; a weight sum that
				''' IsZero does not accept as 1 only adds a warning listing each weight with its
				''' joint name, and the function then returns True.
				''' </summary>
				Public Function CheckMatrices(ByVal Warnings As List(Of String)) As Boolean
					If Matrices.Count > 4 Then Throw New Exception("Vertex " & Index.ToString & " in '" & Mesh.Name & "' has " & Matrices.Count & " weights.")
					If Matrices.Count < 1 Then Throw New Exception("Vertex " & Index.ToString & " in '" & Mesh.Name & "' has no weights.")
					Dim WeightTotal As Single = 0
					For Each Matrix In Matrices
						WeightTotal += Matrix.Weight
					Next

					If IsZero(WeightTotal - 1) = False Then
						Dim W As String = "Vertex " & Index.ToString & " at (" & Position.X.ToString & ", " & Position.Y.ToString & ", " & Position.Z.ToString & ") in '" & Mesh.Name & "' weights add up to " & WeightTotal.ToString & " ("
						Dim First As Boolean = True
						For Each Matrix In Matrices
							If First = True Then
								First = False
							Else
								W &= " + "
							End If
							W &= Matrix.Weight.ToString & " (" & Mesh.Model.Joints(CInt(Matrix.JointIndex)).Name & ")"
						Next
						W &= ")."
						Warnings.Add(W)
					End If
					Return True
				End Function

				''' <summary>
				''' Appends each joint index this vertex uses that is neither in MatrixPalette nor
				''' already in the given list, so repeated calls over many vertices build a list
				''' with no duplicates. The parameter Matrices shadows the field, which is reached
				''' as Me.Matrices.
				''' </summary>
				Public Sub AddMatrices(ByVal MatrixPalette As List(Of UInt32), ByVal Matrices As List(Of UInt32))
					For Each Matrix In Me.Matrices
						If MatrixPalette.Contains(Matrix.JointIndex) = False AndAlso Matrices.Contains(Matrix.JointIndex) = False Then
							Matrices.Add(Matrix.JointIndex)
						End If
					Next
				End Sub

				''' <summary>
				''' Each optional attribute group is written only when it has a value; Load uses the
				''' first attribute of each group to decide whether the rest must be present.
				''' </summary>
				Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
					XMLWriter.WriteStartElement("Vertex")
					XMLWriter.WriteAttributeString("PositionX", System.Xml.XmlConvert.ToString(Position.X))
					XMLWriter.WriteAttributeString("PositionY", System.Xml.XmlConvert.ToString(Position.Y))
					XMLWriter.WriteAttributeString("PositionZ", System.Xml.XmlConvert.ToString(Position.Z))
					If Normal.HasValue = True Then
						XMLWriter.WriteAttributeString("NormalX", System.Xml.XmlConvert.ToString(Normal.Value.X))
						XMLWriter.WriteAttributeString("NormalY", System.Xml.XmlConvert.ToString(Normal.Value.Y))
						XMLWriter.WriteAttributeString("NormalZ", System.Xml.XmlConvert.ToString(Normal.Value.Z))
					End If
					If UV.HasValue = True Then
						XMLWriter.WriteAttributeString("U", System.Xml.XmlConvert.ToString(UV.Value.X))
						XMLWriter.WriteAttributeString("V", System.Xml.XmlConvert.ToString(UV.Value.Y))
					End If
					If UV2.HasValue = True Then
						XMLWriter.WriteAttributeString("U2", System.Xml.XmlConvert.ToString(UV2.Value.X))
						XMLWriter.WriteAttributeString("V2", System.Xml.XmlConvert.ToString(UV2.Value.Y))
					End If
					If UV3.HasValue = True Then
						XMLWriter.WriteAttributeString("U3", System.Xml.XmlConvert.ToString(UV3.Value.X))
						XMLWriter.WriteAttributeString("V3", System.Xml.XmlConvert.ToString(UV3.Value.Y))
					End If
					If UV4.HasValue = True Then
						XMLWriter.WriteAttributeString("U4", System.Xml.XmlConvert.ToString(UV4.Value.X))
						XMLWriter.WriteAttributeString("V4", System.Xml.XmlConvert.ToString(UV4.Value.Y))
					End If
					If Colour.HasValue = True Then
						XMLWriter.WriteAttributeString("Red", System.Xml.XmlConvert.ToString(Colour.Value.R))
						XMLWriter.WriteAttributeString("Green", System.Xml.XmlConvert.ToString(Colour.Value.G))
						XMLWriter.WriteAttributeString("Blue", System.Xml.XmlConvert.ToString(Colour.Value.B))
						XMLWriter.WriteAttributeString("Alpha", System.Xml.XmlConvert.ToString(Colour.Value.A))
					End If
					For Each M As Matrix In Matrices
						M.Write(XMLWriter)
					Next
					XMLWriter.WriteEndElement()
				End Sub

				''' <summary>
				''' Used by AddVertex; Mesh is not assigned by this constructor.
				''' </summary>
				Public Sub New(ByVal Position As SlimDX.Vector3, ByVal Normal As Nullable(Of SlimDX.Vector3), ByVal UV As Nullable(Of SlimDX.Vector2), ByVal UV2 As Nullable(Of SlimDX.Vector2), ByVal UV3 As Nullable(Of SlimDX.Vector2), ByVal UV4 As Nullable(Of SlimDX.Vector2), ByVal Colour As Nullable(Of System.Drawing.Color), ByVal Index As Int32)
					Me.Position = Position
					Me.Normal = Normal
					Me.UV = UV
					Me.UV2 = UV2
					Me.UV3 = UV3
					Me.UV4 = UV4
					Me.Colour = Colour
					Me.Index = Index
				End Sub

				''' <summary>
				''' Used by XML loading; the other fields are set by Load.
				''' </summary>
				Public Sub New(ByVal Mesh As Mesh, ByVal Index As Integer)
					Me.Mesh = Mesh
					Me.Index = Index
				End Sub

				''' <summary>
				''' Position is required; each optional group is keyed off its first attribute
				''' (NormalX, U, U2, U3, U4, Red), after which its partner attributes are required.
				''' </summary>
				Public Sub Load(ByVal Element As System.Xml.XmlElement, ByVal Skin As Boolean)
					Position = New SlimDX.Vector3(System.Xml.XmlConvert.ToSingle(Element.Attributes("PositionX").Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("PositionY").Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("PositionZ").Value))
					Dim NormalXV As System.Xml.XmlAttribute = Element.Attributes("NormalX")
					Normal = If(NormalXV Is Nothing, Nothing, New Nullable(Of SlimDX.Vector3)(New SlimDX.Vector3(System.Xml.XmlConvert.ToSingle(NormalXV.Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("NormalY").Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("NormalZ").Value))))
					Dim UVUV As System.Xml.XmlAttribute = Element.Attributes("U")
					UV = If(UVUV Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(New SlimDX.Vector2(System.Xml.XmlConvert.ToSingle(UVUV.Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("V").Value))))
					Dim UV2UV As System.Xml.XmlAttribute = Element.Attributes("U2")
					UV2 = If(UV2UV Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(New SlimDX.Vector2(System.Xml.XmlConvert.ToSingle(UV2UV.Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("V2").Value))))
					Dim UV3UV As System.Xml.XmlAttribute = Element.Attributes("U3")
					UV3 = If(UV3UV Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(New SlimDX.Vector2(System.Xml.XmlConvert.ToSingle(UV3UV.Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("V3").Value))))
					Dim UV4UV As System.Xml.XmlAttribute = Element.Attributes("U4")
					UV4 = If(UV4UV Is Nothing, Nothing, New Nullable(Of SlimDX.Vector2)(New SlimDX.Vector2(System.Xml.XmlConvert.ToSingle(UV4UV.Value), System.Xml.XmlConvert.ToSingle(Element.Attributes("V4").Value))))
					Dim ColourRed As System.Xml.XmlAttribute = Element.Attributes("Red")
					Dim ColourAlpha As System.Xml.XmlAttribute = Element.Attributes("Alpha")
					Colour = If(ColourRed Is Nothing, Nothing, New Nullable(Of System.Drawing.Color)(System.Drawing.Color.FromArgb(If(ColourAlpha Is Nothing, 255, System.Xml.XmlConvert.ToInt32(ColourAlpha.Value)), System.Xml.XmlConvert.ToInt32(ColourRed.Value), System.Xml.XmlConvert.ToInt32(Element.Attributes("Green").Value), System.Xml.XmlConvert.ToInt32(Element.Attributes("Blue").Value))))

					' Matrix children are read only for skins, and zero weights are dropped, just
					' as the chunk path skips weights that IsZero treats as zero.
					For Each N2 As System.Xml.XmlNode In Element.ChildNodes
						If Skin = True AndAlso String.Equals(N2.Name, "Matrix", StringComparison.InvariantCulture) = True Then
							Dim Matrix2 As New Matrix(Mesh)
							Matrix2.Load(DirectCast(N2, System.Xml.XmlElement))
							If Matrix2.Weight <> 0 Then Matrices.Add(Matrix2)
						End If
					Next
				End Sub

				''' <summary>
				''' One joint influence on a vertex: an index into Model.Joints and its weight.
				''' </summary>
				Public Class Matrix
					Public Mesh As Mesh
					Public JointIndex As UInt32
					Public Weight As Single

					Public Sub New(ByVal Mesh As Mesh)
						Me.Mesh = Mesh
					End Sub

					Public Sub New(ByVal Mesh As Mesh, ByVal JointIndex As UInt32, ByVal Weight As Single)
						Me.Mesh = Mesh
						Me.JointIndex = JointIndex
						Me.Weight = Weight
					End Sub

					Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
						XMLWriter.WriteStartElement("Matrix")
						' The joint is written by name, so a saved file does not depend on joint
						' order as long as names stay unique.
						XMLWriter.WriteAttributeString("Name", Mesh.Model.Joints(CInt(JointIndex)).Name)
						XMLWriter.WriteAttributeString("Weight", System.Xml.XmlConvert.ToString(Weight))
						XMLWriter.WriteEndElement()
					End Sub

					''' <summary>
					''' The name is resolved through JointsByName and then through its position in
					''' Joints, so joints must already be loaded; an unknown name throws.
					''' </summary>
					Public Sub Load(ByVal Element As System.Xml.XmlElement)
						Dim Joint As Model2.Joint = Nothing
						Dim JointName As String = Element.Attributes("Name").Value
						If Mesh.Model.JointsByName.TryGetValue(JointName, Joint) Then
							JointIndex = CUInt(Mesh.Model.Joints.IndexOf(Joint))
						Else
							Throw New Exception("Joint '" & JointName & "' in '" & Mesh.Name & "' not found.")
						End If
						Weight = System.Xml.XmlConvert.ToSingle(Element.Attributes("Weight").Value)
					End Sub

				End Class

			End Class

			Public Class Primitive
				Public Shader As Model2.Mesh.Shader
				Public Vertex1 As Model2.Mesh.Shader.Vertex
				Public Vertex2 As Model2.Mesh.Shader.Vertex
				Public Vertex3 As Model2.Mesh.Shader.Vertex
				Public Primitive1 As Primitive = Nothing
				Public Primitive2 As Primitive = Nothing
				Public Primitive3 As Primitive = Nothing

				Public Sub New(ByVal Shader As Model2.Mesh.Shader)
					Me.Shader = Shader
				End Sub

				''' <summary>
				''' Checks the corners in order and stops at the first False; since
				''' Vertex.CheckMatrices returns True or throws, the result is True unless an
				''' exception escapes.
				''' </summary>
				Public Function CheckMatrices(ByVal Warnings As List(Of String)) As Boolean
					If Vertex1.CheckMatrices(Warnings) = False Then
						Return False
					ElseIf Vertex2.CheckMatrices(Warnings) = False Then
						Return False
					ElseIf Vertex3.CheckMatrices(Warnings) = False Then
						Return False
					Else
						Return True
					End If
				End Function

				''' <summary>
				''' Dictionary.Add throws if this primitive is already registered on a vertex, e.g.
				''' a triangle whose corners are the same Vertex object.
				''' </summary>
				Private Sub AddToVertices()
					Vertex1.PrimitiveIndices.Add(Me, 0)
					Vertex2.PrimitiveIndices.Add(Me, 1)
					Vertex3.PrimitiveIndices.Add(Me, 2)
				End Sub

				''' <summary>
				''' Null checks are needed because a fresh primitive has no corners yet when Load
				''' first unregisters it.
				''' </summary>
				Private Sub RemoveFromVertices()
					If Vertex1 IsNot Nothing Then Vertex1.PrimitiveIndices.Remove(Me)
					If Vertex2 IsNot Nothing Then Vertex2.PrimitiveIndices.Remove(Me)
					If Vertex3 IsNot Nothing Then Vertex3.PrimitiveIndices.Remove(Me)
				End Sub

				Public Sub New(ByVal Vertex1 As Model2.Mesh.Shader.Vertex, ByVal Vertex2 As Model2.Mesh.Shader.Vertex, ByVal Vertex3 As Model2.Mesh.Shader.Vertex, ByVal VertexPrimitives As Boolean)
					Me.Vertex1 = Vertex1
					Me.Vertex2 = Vertex2
					Me.Vertex3 = Vertex3
					If VertexPrimitives = True Then Me.AddToVertices()
				End Sub

				Public Sub New()

				End Sub

				''' <summary>
				''' True when any corner has more than one joint influence, i.e. the triangle needs
				''' blended skinning instead of a single joint.
				''' </summary>
				Public Function HasWeights() As Boolean
					If Vertex1.Matrices.Count > 1 Then
						Return True
					ElseIf Vertex2.Matrices.Count > 1 Then
						Return True
					ElseIf Vertex3.Matrices.Count > 1 Then
						Return True
					Else
						Return False
					End If
				End Function

				''' <summary>
				''' The primitive is removed from its old corners before they are replaced and added
				''' to the new ones afterwards, so PrimitiveIndices never keeps a stale entry.
				''' Corner numbers are positions in Shader.Vertices.
				''' </summary>
				Public Sub Load(ByVal Element As System.Xml.XmlElement, ByVal VertexPrimitives As Boolean)
					If VertexPrimitives = True Then Me.RemoveFromVertices()
					Vertex1 = Shader.Vertices(System.Xml.XmlConvert.ToInt32(Element.Attributes("Vertex1").Value))
					Vertex2 = Shader.Vertices(System.Xml.XmlConvert.ToInt32(Element.Attributes("Vertex2").Value))
					Vertex3 = Shader.Vertices(System.Xml.XmlConvert.ToInt32(Element.Attributes("Vertex3").Value))
					If VertexPrimitives = True Then Me.AddToVertices()
				End Sub

			End Class

		End Class

	End Class

	''' <summary>
	''' A name of Nothing returns Nothing. Otherwise the cached shader is returned, or a Shader
	''' chunk of that name is looked up and loaded; when none is found, Nothing is returned and
	''' nothing is cached, so a later call searches again.
	''' </summary>
	Public Function GetShader(ByVal Name As String) As Shader
		If Name Is Nothing Then
			Return Nothing
		Else
			Dim Shader As Shader = Nothing
			If Shaders.TryGetValue(Name, Shader) = False Then
				Dim ShaderChunk As ShaderChunk = GetReferencedChunk(Of ShaderChunk)(Nothing, New Chunk.Types() {Chunk.Types.Shader}, Name)
				If ShaderChunk IsNot Nothing Then
					Shader = New Shader
					Shader.Load(ShaderChunk)
					Shaders.Add(Name, Shader)
				End If
			End If
			Return Shader
		End If
	End Function

	''' <summary>
	''' The first joint-type child is taken as the root. The order of the children sets the joint
	''' indices used by parents and weights. A repeated joint name makes JointsByName.Add throw.
	''' </summary>
	Public Sub AddSkeletonChunk(ByVal SkeletonChunk As Pure3D.SkeletonChunk)
		' Only the first joint child counts as the root; other child types do not use up this
		' flag.
		Dim First As Boolean = True
		For Each Chunk As Chunk In SkeletonChunk.Children
			If GetType(ISkeletonJointChunk).IsAssignableFrom(Chunk.GetType) = True Then
				Dim JointChunk As ISkeletonJointChunk = DirectCast(Chunk, ISkeletonJointChunk)
				Dim J As New Joint(Me)
				J.Load(Chunk, First)
				First = False
				Joints.Add(J)
				JointsByName.Add(JointChunk.Name, J)
			End If
		Next
	End Sub

	''' <summary>
	''' Joints come before meshes because Matrix.Load resolves joint names while meshes are read.
	''' </summary>
	Public Sub Write(ByVal XMLWriter As System.Xml.XmlWriter)
		XMLWriter.WriteStartDocument()
		XMLWriter.WriteStartElement("Model")
		If SkeletonName IsNot Nothing Then XMLWriter.WriteAttributeString("SkeletonName", SkeletonName)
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
	''' Adds to the existing lists without clearing them, and passes Skin, Shadow and
	''' VertexPrimitives down to every mesh.
	''' </summary>
	Public Sub Load(ByVal Document As System.Xml.XmlDocument, ByVal Skin As Boolean, Optional ByVal Shadow As Boolean = False, Optional ByVal VertexPrimitives As Boolean = False)
		Dim SkeletonNameV As System.Xml.XmlAttribute = Document.DocumentElement.Attributes("SkeletonName")

		SkeletonName = If(SkeletonNameV Is Nothing, Nothing, SkeletonNameV.Value)
		For Each N As System.Xml.XmlNode In Document.DocumentElement.ChildNodes
			If N.NodeType = Xml.XmlNodeType.Element Then
				If String.Equals(N.Name, "Joint", StringComparison.InvariantCulture) = True Then
					Dim Joint As New Joint(Me)
					Joint.Load(DirectCast(N, System.Xml.XmlElement))
					Joints.Add(Joint)
					' A joint of the same name from AddSkeletonChunk keeps its index.
					If Not JointsByName.ContainsKey(Joint.Name) Then JointsByName.Add(Joint.Name, Joint)
				ElseIf String.Equals(N.Name, "Shader", StringComparison.InvariantCulture) = True Then
					' In shadow mode model shaders are skipped, and meshes put all their groups
					' into UnnamedShader.
					If Shadow = False Then
						Dim S As New Shader
						S.Load(DirectCast(N, System.Xml.XmlElement))
						' Shaders.Add throws on a duplicate name, including a name already added
						' to Shaders before Load was called.
						Shaders.Add(S.Name, S)
					End If
				ElseIf String.Equals(N.Name, "Mesh", StringComparison.InvariantCulture) = True Then
					Dim Mesh As New Mesh(Me)
					Mesh.Load(DirectCast(N, System.Xml.XmlElement), Skin, Shadow, VertexPrimitives)
					Meshes.Add(Mesh)
				End If
			End If
		Next
	End Sub

End Class
