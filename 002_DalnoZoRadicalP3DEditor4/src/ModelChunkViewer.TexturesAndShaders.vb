' Works out the combined bounds of the loaded entities to place the camera, and keeps per-chunk
' caches of Direct3D textures, shaders and primitive-group shader links. LoadChunk calls
' UpdateEntities and then CentreEntities, which walks collision and world entities down through
' AddEntityToBounds, AddRenderableToBounds and AddPropToBounds. These share one Min/Max pair, a
' First flag passed ByRef and a growing list of spheres. The D3DTextures, Shaders and
' PrimitiveGroups dictionaries are filled by the Create/Get methods and emptied by the Delete
' methods. The change handlers walk every loaded file's chunk tree to re-resolve links and then
' call Process.
Imports SlimDX
Imports SlimDX.Direct3D9
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports DalnoZo.Radical.P3DEditor4.MainWindow

Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Pure3D.ShaderChunk

Partial Friend Class ModelChunkViewer
    Inherits Direct3DControl
    Implements IChunkEditor, IChunkListener, IFileListener, IImageListener, IUpdateListener, IRefreshListener

    ''' <summary>
    ''' Chooses one bounding sphere per prop, in this order: an explicit centre, a BoundingSphere
    ''' object, spheres computed from primitive-group or ground-collision positions, or delegation
    ''' for renderable props. The sphere's axis-aligned box then widens Min/Max and the sphere is
    ''' appended to BoundingSpheres.
    ''' </summary>
    Public Sub AddPropToBounds(ByVal Prop As Prop, ByRef Min As Vector3, ByRef Max As Vector3, ByRef First As Boolean, ByVal BoundingSpheres As List(Of BoundingSphere))
        Dim BoundingSphere As BoundingSphere

        ' The centre is moved into place by the prop's matrix, but the radius is used as stored
        ' and is not scaled by that matrix.
        If Prop.BoundingSphereCentre.HasValue Then
            BoundingSphere = New BoundingSphere(Vector3.TransformCoordinate(Prop.BoundingSphereCentre.Value, Prop.GetMatrix), Prop.BoundingSphereRadius)
        ElseIf Prop.BoundingSphere IsNot Nothing Then
            ' A NaN centre marks the sphere as unusable, so the prop adds nothing to the bounds or
            ' the sphere list.
            If Single.IsNaN(Prop.BoundingSphere.Centre.X) Then Return
            BoundingSphere = New BoundingSphere(Vector3.TransformCoordinate(Prop.BoundingSphere.Centre, Prop.GetMatrix), Prop.BoundingSphere.Radius)
        ElseIf GetType(PrimitiveGroupProp).IsAssignableFrom(Prop.GetType) Then
            Dim PrimitiveGroupProp As PrimitiveGroupProp = Prop

            ' A missing position list, or a first position with a NaN X, leaves the prop out. An
            ' empty list passes this check; the loops below then never run, giving a zero-radius
            ' sphere at the local origin.
            Dim PositionListChunk As PositionListChunk = CType(PrimitiveGroupProp.OldPrimGroupChunk, IOldPrimGroupChunk).GetPositionList
            If PositionListChunk Is Nothing OrElse (PositionListChunk.Positions.Length > 0 AndAlso Single.IsNaN(PositionListChunk.Positions(0).X)) Then Return

            ' The first pass builds the local axis-aligned box. FirstPos makes the first point
            ' seed both Min and Max, so the zero initial values never win.
            Dim MinPos As New Vector3
            Dim MaxPos As New Vector3
            Dim FirstPos As Boolean = True

            Dim P As Vector3
            For Each P In PositionListChunk.Positions
                If FirstPos OrElse P.X < MinPos.X Then MinPos.X = P.X
                If FirstPos OrElse P.Y < MinPos.Y Then MinPos.Y = P.Y
                If FirstPos OrElse P.Z < MinPos.Z Then MinPos.Z = P.Z

                If FirstPos OrElse P.X > MaxPos.X Then MaxPos.X = P.X
                If FirstPos OrElse P.Y > MaxPos.Y Then MaxPos.Y = P.Y
                If FirstPos OrElse P.Z > MaxPos.Z Then MaxPos.Z = P.Z

                FirstPos = False
            Next

            ' The centre is the box midpoint, not the smallest enclosing sphere's centre. For
            ' example, points (0,0,0) and (4,2,0) give centre (2,1,0).
            Dim Centre As New Vector3((MinPos.X + MaxPos.X) / 2, (MinPos.Y + MaxPos.Y) / 2, (MinPos.Z + MaxPos.Z) / 2)

            Dim Radius As Single = 0

            ' The radius is the distance to the farthest point from that midpoint. The example
            ' above gives sqrt(4+1) ≈ 2.236, which covers every point.
            For Each P In PositionListChunk.Positions
                Dim Dist As Single = (Centre - P).Length
                If Dist > Radius Then Radius = Dist
            Next

            ' Here the centre is transformed by the group prop's Matrix, not GetMatrix, and the
            ' radius stays in local units.
            BoundingSphere = New BoundingSphere(Vector3.TransformCoordinate(Centre, PrimitiveGroupProp.Matrix), Radius)
        ElseIf GetType(GroundCollisionProp).IsAssignableFrom(Prop.GetType) Then
            Dim GroundCollisionProp As GroundCollisionProp = Prop

            Dim MinPos As New Vector3
            Dim MaxPos As New Vector3
            Dim FirstPos As Boolean = True

            Dim P As Vector3
            ' Same two-pass midpoint-and-farthest-point computation, over the ground collision
            ' positions.
            For Each P In GroundCollisionProp.GroundCollision.Positions
                If FirstPos OrElse P.X < MinPos.X Then MinPos.X = P.X
                If FirstPos OrElse P.Y < MinPos.Y Then MinPos.Y = P.Y
                If FirstPos OrElse P.Z < MinPos.Z Then MinPos.Z = P.Z

                If FirstPos OrElse P.X > MaxPos.X Then MaxPos.X = P.X
                If FirstPos OrElse P.Y > MaxPos.Y Then MaxPos.Y = P.Y
                If FirstPos OrElse P.Z > MaxPos.Z Then MaxPos.Z = P.Z

                FirstPos = False
            Next

            Dim Centre As New Vector3((MinPos.X + MaxPos.X) / 2, (MinPos.Y + MaxPos.Y) / 2, (MinPos.Z + MaxPos.Z) / 2)

            Dim Radius As Single = 0

            For Each P In GroundCollisionProp.GroundCollision.Positions
                Dim Dist As Single = (Centre - P).Length
                If Dist > Radius Then Radius = Dist
            Next

            ' The ground collision centre is used without any matrix transform.
            BoundingSphere = New BoundingSphere(Centre, Radius)
        ElseIf GetType(RenderableProp).IsAssignableFrom(Prop.GetType) Then
            ' Renderable props hand their contents to AddRenderableToBounds, which adds its own
            ' spheres. Returning here skips the widening below, so nothing is counted twice.
            AddRenderableToBounds(CType(Prop, RenderableProp).Renderable, Min, Max, First, BoundingSpheres)

            Return
        Else
            ' Props of any other type contribute nothing to the bounds.
            Return
        End If

        ' The box of a sphere is centre ± radius on every axis. For example, centre (2,1,0) with
        ' radius 2 gives Min (0,-1,-2) and Max (4,3,2).
        Dim MinSphere As New Vector3(BoundingSphere.Centre.X - BoundingSphere.Radius, BoundingSphere.Centre.Y - BoundingSphere.Radius, BoundingSphere.Centre.Z - BoundingSphere.Radius)
        Dim MaxSphere As New Vector3(BoundingSphere.Centre.X + BoundingSphere.Radius, BoundingSphere.Centre.Y + BoundingSphere.Radius, BoundingSphere.Centre.Z + BoundingSphere.Radius)

        ' While First is True, the first sphere overwrites the zero-initialised Min/Max instead of
        ' being compared with them.
        If First OrElse MinSphere.X < Min.X Then Min.X = MinSphere.X
        If First OrElse MinSphere.Y < Min.Y Then Min.Y = MinSphere.Y
        If First OrElse MinSphere.Z < Min.Z Then Min.Z = MinSphere.Z

        If First OrElse MaxSphere.X > Max.X Then Max.X = MaxSphere.X
        If First OrElse MaxSphere.Y > Max.Y Then Max.Y = MaxSphere.Y
        If First OrElse MaxSphere.Z > Max.Z Then Max.Z = MaxSphere.Z

        ' First is ByRef and shared across the whole recursive walk, so only the very first
        ' contributing prop seeds the box.
        First = False

        BoundingSpheres.Add(BoundingSphere)
    End Sub

    ''' <summary>
    ''' A renderable is tested as a Prop and as a RenderableList separately, so a type that is both
    ''' gets both treatments. List children are visited depth-first with the same Min, Max, First
    ''' and sphere list.
    ''' </summary>
    Public Sub AddRenderableToBounds(ByVal Renderable As Renderable, ByRef Min As Vector3, ByRef Max As Vector3, ByRef First As Boolean, ByVal BoundingSpheres As List(Of BoundingSphere))
        If GetType(Prop).IsAssignableFrom(Renderable.GetType) Then
            AddPropToBounds(Renderable, Min, Max, First, BoundingSpheres)
        End If

        If GetType(RenderableList).IsAssignableFrom(Renderable.GetType) Then
            Dim List As RenderableList = Renderable

            Dim SubRenderable As Renderable
            For Each SubRenderable In List.Renderables
                AddRenderableToBounds(SubRenderable, Min, Max, First, BoundingSpheres)
            Next
        End If
    End Sub

    ''' <summary>
    ''' An entity contributes only through its Renderable.
    ''' </summary>
    Public Sub AddEntityToBounds(ByVal Entity As Entity, ByRef Min As Vector3, ByRef Max As Vector3, ByRef First As Boolean, ByVal BoundingSpheres As List(Of BoundingSphere))
        AddRenderableToBounds(Entity.Renderable, Min, Max, First, BoundingSpheres)
    End Sub

    ''' <summary>
    ''' Frames the camera on collision and world entities; sky entities are not measured. Example:
    ''' spheres at (0,0,0) and (10,0,0), each with radius 1, give a box from -1 to 11, centre
    ''' (5,0,0) and radius 6.
    ''' </summary>
    Public Sub CentreEntities()
        Dim Min As New Vector3
        Dim Max As New Vector3
        Dim First As Boolean = True

        Dim BoundingSpheres As New List(Of BoundingSphere)

        Dim Entity As Entity
        For Each Entity In CollisionEntities
            AddEntityToBounds(Entity, Min, Max, First, BoundingSpheres)
        Next

        For Each Entity In WorldEntities
            AddEntityToBounds(Entity, Min, Max, First, BoundingSpheres)
        Next

        Dim Centre As New Vector3((Min.X + Max.X) / 2, (Min.Y + Max.Y) / 2, (Min.Z + Max.Z) / 2)
        Dim Radius As Single = 0

        ' The radius reaches the far surface of each sphere, so every sphere fits inside it. With
        ' no spheres, Radius stays 0 and Centre stays at the origin.
        For Each BoundingSphere As BoundingSphere In BoundingSpheres
            Dim Dist As Single = (Centre - BoundingSphere.Centre).Length + BoundingSphere.Radius
            If Dist > Radius Then Radius = Dist
        Next

        ' Near is the radius capped at 1. For radius 6 this gives Near 1, Far max(80, 24) = 80,
        ' Zoom 6 × 2.5 + 1 = 16, ZoomSpeed 3 and MoveSpeed 0.075.
        Near = Radius
        Near = Math.Min(Near, 1)

        Far = Radius * 4
        Far = Math.Max(80, Far)

        ' The sky planes are fixed and do not depend on the model's size.
        SkyNear = 20
        SkyFar = 8000

        Me.Centre = Centre

        Zoom = Radius * 2.5 + Near
        FOV = PI / 4

        Movable = True
        ZoomSpeed = Radius / 2
        ZoomSpeed = Math.Min(ZoomSpeed, 12)
        MoveSpeed = Radius / 80
        MoveSpeed = Math.Min(MoveSpeed, 0.2F)
        RotateSpeedX = 0.01
        RotateSpeedY = 0.01

        ' Loading a model leaves look-at mode and shader preview switched off.
        UseLookAt = False
        ShaderPreview = False
    End Sub

    ''' <summary>
    ''' Returns False and clears LoadedChunk when UpdateEntities finds no world, sky or collision
    ''' entities, so the chunk is not kept as loaded.
    ''' </summary>
    Public Function LoadChunk(ByVal Chunk As Chunk) As Boolean Implements IChunkEditor.LoadChunk
        LoadedChunk = Chunk

        UpdateEntities()

        If WorldEntities.Count <= 0 AndAlso SkyEntities.Count <= 0 AndAlso CollisionEntities.Count <= 0 Then
            LoadedChunk = Nothing
            Return False
        End If

        ' The camera values are set before CameraWindow.UpdateFromViewer and Process run.
        CentreEntities()
        CameraWindow.UpdateFromViewer()
        Process()

        Return True
    End Function

    Public Sub Save() Implements IChunkEditor.Save
    End Sub

    ''' <summary>
    ''' Called before texture creation so that the control has a window handle; creating one here is
    ''' logged.
    ''' </summary>
    Public Sub EnsureHandleCreated()
        If Not IsHandleCreated Then
            Output("Handle not created.")

            CreateHandle()
        End If
    End Sub

    ''' <summary>
    ''' Picks singular or plural wording: a count of 1 gives "There is now 1 D3D texture.", while 3
    ''' gives "There are now 3 D3D textures.".
    ''' </summary>
    Public Sub OutputD3DTextureCount()
        Output("There " & If(D3DTextures.Count = 1, "is", "are") & " now " & D3DTextures.Count & " D3D texture" & If(D3DTextures.Count = 1, "", "s") & ".")
    End Sub

    Public Sub OutputShaderCount()
        Output("There " & If(Shaders.Count = 1, "is", "are") & " now " & Shaders.Count & " shader" & If(Shaders.Count = 1, "", "s") & ".")
    End Sub

    Public Sub OutputPrimitiveGroupCount()
        Output("There " & If(PrimitiveGroups.Count = 1, "is", "are") & " now " & PrimitiveGroups.Count & " primitive group" & If(PrimitiveGroups.Count = 1, "", "s") & ".")
    End Sub

    ''' <summary>
    ''' Change handlers use this to skip work while the viewer is updating or is not the current
    ''' one.
    ''' </summary>
    Private Function IsUpdatingOrNotCurrent() As Boolean
        If Updating Then Return True
        If Not Current Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The flag is set before the early return, so a skipped change stays recorded. It is cleared
    ''' only after every loaded file's shaders have had their textures re-resolved and Process has
    ''' run.
    ''' </summary>
    Public Sub OnD3DTextureListChanged()
        D3DTextureListChanged = True
        If IsUpdatingOrNotCurrent() Then Return

        Output("D3D texture list may have changed.")
        OutputD3DTextureCount()

        Dim File As LoadedFile
        For Each File In MainWindow.LoadedFiles
            UpdateShadersTextures(File.File.RootChunk)
        Next

        Process()

        D3DTextureListChanged = False
    End Sub

    ''' <summary>
    ''' With Update True, this only refreshes an existing entry and returns Nothing if there is
    ''' none. If creation fails, Nothing is still stored under the chunk, so the chunk then counts
    ''' as present in D3DTextures.
    ''' </summary>
    Public Function CreateD3DTexture(ByVal TextureChunk As TextureChunk, ByVal Update As Boolean) As Texture
        Dim CurrentD3DTexture As Texture = Nothing
        Dim Exists As Boolean = GetD3DTexture(TextureChunk, False, CurrentD3DTexture)

        If Exists Then
            Output("Updating D3D texture '" & TextureChunk.Name & "'...")
        Else
            If Update Then Return Nothing

            Output("Creating D3D texture '" & TextureChunk.Name & "'...")
        End If

        EnsureHandleCreated()

        ' Managed-pool textures are created through the chunk's own CreateD3DTexture using this
        ' control's device.
        Dim Texture As Texture = TextureChunk.CreateD3DTexture(D3DDevice, Usage.None, Pool.Managed)
        If Texture Is Nothing Then Output("Failed to create D3D texture '" & TextureChunk.Name & "'...")

        If Exists Then
            ' The old texture is disposed only after the new one has been built, and its slot is
            ' reused.
            If CurrentD3DTexture IsNot Nothing Then CurrentD3DTexture.Dispose()
            D3DTextures.Item(TextureChunk) = Texture
        Else
            D3DTextures.Add(TextureChunk, Texture)
        End If

        Return Texture
    End Function

    ''' <summary>
    ''' Returns True when the texture was cached, or whenever Create is True, even if creation
    ''' failed and Texture is Nothing. Callers must check Texture itself.
    ''' </summary>
    Public Function GetD3DTexture(ByVal TextureChunk As TextureChunk, ByVal Create As Boolean, ByRef Texture As Texture) As Boolean
        Dim CurrentTexture As Texture = Nothing
        If D3DTextures.TryGetValue(TextureChunk, CurrentTexture) Then
            Texture = CurrentTexture
            Return True
        ElseIf Create Then
            Texture = CreateD3DTexture(TextureChunk, False)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does nothing for a chunk with no cache entry; otherwise it disposes any texture and then
    ''' removes the key.
    ''' </summary>
    Public Sub DeleteD3DTexture(ByVal TextureChunk As TextureChunk)
        Dim CurrentD3DTexture As Texture = Nothing
        If Not GetD3DTexture(TextureChunk, False, CurrentD3DTexture) Then Return

        Output("Deleting D3D texture '" & TextureChunk.Name & "'...")

        If CurrentD3DTexture IsNot Nothing Then CurrentD3DTexture.Dispose()
        D3DTextures.Remove(TextureChunk)
    End Sub

    ''' <summary>
    ''' Walks the subtree post-order, children first. It returns True if any texture chunk was
    ''' found, even when that chunk had no cached texture to delete.
    ''' </summary>
    Public Function DeleteD3DTextures(ByVal Chunk As Chunk) As Boolean
        Dim C As Chunk

        Dim Deleted As Boolean = False

        For Each C In Chunk.Children
            If DeleteD3DTextures(C) Then Deleted = True
        Next

        If Chunk.IsType(Chunk.Types.Texture, GetType(TextureChunk)) Then
            Dim TextureChunk As TextureChunk = Chunk

            DeleteD3DTexture(TextureChunk)
            Deleted = True
        End If

        Return Deleted
    End Function

    ''' <summary>
    ''' Files Nothing means every cached texture. Otherwise names are joined as 'A' and 'B' for two
    ''' files, or 'A', 'B' and 'C' for three.
    ''' </summary>
    Public Sub DeleteAllD3DTextures(ByVal Files() As LoadedFile)
        If Files Is Nothing Then
            Output("Deleting all D3D textures...")
        Else
            Dim FileDisplayNames As String = ""
            For I As Integer = 0 To Files.Count - 1
                If I > 0 Then
                    If I >= Files.Count - 1 Then
                        FileDisplayNames &= " and "
                    Else
                        FileDisplayNames &= ", "
                    End If
                End If

                FileDisplayNames &= "'" & Files(I).GetDisplayName(False) & "'"
            Next
            Output("Deleting all D3D textures in the file" & If(Files.Count = 1, "", "s") & " " & FileDisplayNames & "...")
        End If

        Dim I2 As Integer = 0
        ' I2 advances only when an entry is kept, because removing a key shifts the later entries
        ' down into the same index. Each entry's file is found through its chunk's File.Tag.
        While I2 < D3DTextures.Count
            If Files Is Nothing OrElse Files.Contains(CType(D3DTextures.Keys(I2).File.Tag, LoadedFile)) Then
                If D3DTextures.Values(I2) IsNot Nothing Then D3DTextures.Values(I2).Dispose()
                D3DTextures.Remove(D3DTextures.Keys(I2))
            Else
                I2 += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Resolves a name as either a Texture or a RandomTexture reference relative to Chunk. A random
    ''' texture yields whichever texture GetRandomTexture returns, and any other type gives Nothing.
    ''' </summary>
    Public Function GetTextureChunk(ByVal Chunk As Chunk, ByVal Name As String) As TextureChunk
        Dim TextureChunk As NamedChunk = References.GetReferencedChunk(Of NamedChunk)(Chunk, New Chunk.Types() {Chunk.Types.Texture, Chunk.Types.RandomTexture}, Name)

        If TextureChunk Is Nothing Then
            Return Nothing
        ElseIf TextureChunk.IsType(Chunk.Types.Texture, GetType(TextureChunk)) Then
            Return TextureChunk
        ElseIf TextureChunk.IsType(Chunk.Types.RandomTexture, GetType(RandomTextureChunk)) Then
            Return CType(TextureChunk, RandomTextureChunk).GetRandomTexture
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Re-resolves the main, damage and reflection textures of one shader from its chunk. Each one
    ''' is set to Nothing when its parameter is missing or empty, or its name cannot be resolved.
    ''' </summary>
    Public Sub UpdateShaderTextures(ByVal ShaderChunk As ShaderChunk, ByVal Shader As Shader)
        Me.RandomTextures.Close()

        Dim TextureShaderParamChunk As ShaderTextureParamChunk = ShaderChunk.GetParam(Of ShaderTextureParamChunk)("TEX")
        If TextureShaderParamChunk Is Nothing OrElse TextureShaderParamChunk.Value = "" Then
            Shader.Texture = Nothing
        Else
            Dim TextureChunk As TextureChunk = GetTextureChunk(TextureShaderParamChunk, TextureShaderParamChunk.Value)

            If TextureChunk IsNot Nothing Then
                Shader.Texture = TextureChunk
            Else
                Shader.Texture = Nothing
            End If
        End If

        ' Damage textures are found by name: the suffix is cut off and a damage file name is
        ' appended. For example, "CarBackNorm_m" loses its 10-character "BackNorm_m" and becomes
        ' "CarBackDam.bmp"; the Door cases cut 11 characters. No context chunk is passed for this
        ' lookup.
        If ShaderChunk.Name.EndsWith("BackNorm_m") Then
            Dim DamageTexture As String = ShaderChunk.Name.Substring(0, ShaderChunk.Name.Length - 10) & "BackDam.bmp"

            Dim TextureChunk As TextureChunk = GetTextureChunk(Nothing, DamageTexture)

            If TextureChunk IsNot Nothing Then
                Shader.DamageTexture = TextureChunk
            Else
                Shader.DamageTexture = Nothing
            End If
        ElseIf ShaderChunk.Name.EndsWith("HoodNorm_m") Then
            Dim DamageTexture As String = ShaderChunk.Name.Substring(0, ShaderChunk.Name.Length - 10) & "HoodDam.bmp"

            Dim TextureChunk As TextureChunk = GetTextureChunk(Nothing, DamageTexture)

            If TextureChunk IsNot Nothing Then
                Shader.DamageTexture = TextureChunk
            Else
                Shader.DamageTexture = Nothing
            End If
        ElseIf ShaderChunk.Name.EndsWith("DoorPNorm_m") Then
            Dim DamageTexture As String = ShaderChunk.Name.Substring(0, ShaderChunk.Name.Length - 11) & "DoorPDam.bmp"

            Dim TextureChunk As TextureChunk = GetTextureChunk(Nothing, DamageTexture)

            If TextureChunk IsNot Nothing Then
                Shader.DamageTexture = TextureChunk
            Else
                Shader.DamageTexture = Nothing
            End If
        ElseIf ShaderChunk.Name.EndsWith("DoorDNorm_m") Then
            Dim DamageTexture As String = ShaderChunk.Name.Substring(0, ShaderChunk.Name.Length - 11) & "DoorDDam.bmp"

            Dim TextureChunk As TextureChunk = GetTextureChunk(Nothing, DamageTexture)

            If TextureChunk IsNot Nothing Then
                Shader.DamageTexture = TextureChunk
            Else
                Shader.DamageTexture = Nothing
            End If
        Else
            ' Shaders without one of these suffixes use their main texture as the damage texture.
            Shader.DamageTexture = Shader.Texture
        End If

        ' The REFL parameter is read only for the environment and spheremap PDDI shaders; all
        ' others have their reflection texture cleared.
        If ShaderChunk.PddiShaderName = "environment" OrElse ShaderChunk.PddiShaderName = "spheremap" Then
            Dim ReflectionTextureShaderParamChunk As ShaderTextureParamChunk = ShaderChunk.GetParam(Of ShaderTextureParamChunk)("REFL")
            If ReflectionTextureShaderParamChunk IsNot Nothing AndAlso ReflectionTextureShaderParamChunk.Value <> "" Then
                Dim TextureChunk As TextureChunk = GetTextureChunk(ReflectionTextureShaderParamChunk, ReflectionTextureShaderParamChunk.Value)
                If TextureChunk IsNot Nothing Then
                    Shader.ReflectionTexture = TextureChunk
                Else
                    Shader.ReflectionTexture = Nothing
                End If
            Else
                Shader.ReflectionTexture = Nothing
            End If
        Else
            Shader.ReflectionTexture = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only shaders already in the cache are refreshed; uncached chunks are skipped rather than
    ''' created.
    ''' </summary>
    Public Sub UpdateShaderTextures(ByVal ShaderChunk As ShaderChunk)
        Dim Shader As Shader = Nothing
        If Shaders.TryGetValue(ShaderChunk, Shader) Then
            UpdateShaderTextures(ShaderChunk, Shader)
        End If
    End Sub

    ''' <summary>
    ''' Recurses depth-first through the descendants; the chunk passed in is not itself checked.
    ''' </summary>
    Public Sub UpdateShadersTextures(ByVal Chunk As Chunk)
        Dim C As Chunk

        For Each C In Chunk.Children
            If C.IsType(Chunk.Types.Shader, GetType(ShaderChunk)) Then
                Dim ShaderChunk As ShaderChunk = C
                UpdateShaderTextures(ShaderChunk)
            End If

            UpdateShadersTextures(C)
        Next
    End Sub

    ''' <summary>
    ''' Also defers while a shader preview is active. ShaderListChanged then stays True until a
    ''' later call completes.
    ''' </summary>
    Public Sub OnShaderListChanged()
        ShaderListChanged = True
        If IsUpdatingOrNotCurrent() OrElse ShaderPreview Then Return

        Output("Shader list may have changed.")
        OutputShaderCount()

        Dim File As LoadedFile
        For Each File In MainWindow.LoadedFiles
            UpdatePrimitiveGroupShaders(File.File.RootChunk)
        Next

        Process()

        ShaderListChanged = False
    End Sub

    ''' <summary>
    ''' Builds a Shader from its chunk, with every integer parameter defaulting to 0. Unrecognised
    ''' blend, UV or filter modes are logged but kept as read. GetShader calls this only for chunks
    ''' not yet in Shaders.
    ''' </summary>
    Public Function CreateShader(ByVal ShaderChunk As ShaderChunk) As Shader
        Output("Creating shader '" & ShaderChunk.Name & "'...")

        Dim Shader As New Shader(ShaderChunk)

        UpdateShaderTextures(ShaderChunk, Shader)

        Shader.AlphaTest = ShaderChunk.GetIntParam("ATST", 0)
        Shader.BlendMode = ShaderChunk.GetIntParam("BLMD", 0)
        Shader.UVMode = ShaderChunk.GetIntParam("UVMD", 0)
        Shader.FilterMode = ShaderChunk.GetIntParam("FIMD", 0)

        If Shader.BlendMode <> 0 AndAlso
            Shader.BlendMode <> BlendModes.Alpha AndAlso
            Shader.BlendMode <> BlendModes.Additive AndAlso
            Shader.BlendMode <> BlendModes.Subtractive Then
            Output("Unrecognised blend mode '" & Shader.BlendMode.ToString & "'.")
        End If

        If Shader.UVMode <> 0 AndAlso
            Shader.UVMode <> UVModes.Clamp Then
            Output("Unrecognised UV mode '" & Shader.UVMode.ToString & "'.")
        End If

        If Shader.FilterMode <> 0 AndAlso
            Shader.FilterMode <> FilterModes.Linear AndAlso
            Shader.FilterMode <> FilterModes.NearestNeighbourMipNearestNeighbour AndAlso
            Shader.FilterMode <> FilterModes.LinearMipNearestNeighbour AndAlso
            Shader.FilterMode <> FilterModes.LinearMipLinear Then
            Output("Unrecognised filter mode '" & Shader.FilterMode.ToString & "'.")
        End If

        ' Only the value 1 turns lighting on; any other value, including other non-zero values,
        ' leaves it off. The 2SID flag below follows the same rule.
        Shader.Lit = ShaderChunk.GetIntParam("LIT", 0) = 1

        If ShaderChunk.PddiShaderName = "environment" OrElse ShaderChunk.PddiShaderName = "spheremap" Then
            ' ENVB defaults to mid-grey (128,128,128) and is set only for environment and
            ' spheremap shaders.
            Shader.EnvironmentColour = ShaderChunk.GetColourParam("ENVB", Color.FromArgb(128, 128, 128))
        End If

        Shader.TwoSided = ShaderChunk.GetIntParam("2SID", 0) = 1

        ' The diffuse colour defaults to white when DIFF is absent.
        Shader.Diffuse = ShaderChunk.GetColourParam("DIFF", Color.White)

        Shaders.Add(ShaderChunk, Shader)

        Return Shader
    End Function

    ''' <summary>
    ''' Returns the cached shader, creates one when Create is True, or otherwise returns Nothing.
    ''' </summary>
    Public Function GetShader(ByVal ShaderChunk As ShaderChunk, ByVal Create As Boolean) As Shader
        Dim CurrentShader As Shader = Nothing
        If Shaders.TryGetValue(ShaderChunk, CurrentShader) Then
            Return CurrentShader
        ElseIf Create Then
            Return CreateShader(ShaderChunk)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Removes the cache entry only; unlike the texture deletion, nothing is disposed here.
    ''' </summary>
    Public Sub DeleteShader(ByVal ShaderChunk As ShaderChunk)
        Dim CurrentShader As Shader = GetShader(ShaderChunk, False)
        If CurrentShader Is Nothing Then Return

        Output("Deleting shader '" & ShaderChunk.Name & "'...")

        Shaders.Remove(ShaderChunk)
    End Sub

    ''' <summary>
    ''' Post-order walk like DeleteD3DTextures; it returns True if any shader chunk was in the
    ''' subtree, cached or not.
    ''' </summary>
    Public Function DeleteShaders(ByVal Chunk As Chunk) As Boolean
        Dim C As Chunk

        Dim Deleted As Boolean = False

        For Each C In Chunk.Children
            If DeleteShaders(C) Then Deleted = True
        Next

        If Chunk.IsType(Chunk.Types.Shader, GetType(ShaderChunk)) Then
            Dim ShaderChunk As ShaderChunk = Chunk

            DeleteShader(ShaderChunk)
            Deleted = True
        End If

        Return Deleted
    End Function

    ''' <summary>
    ''' Same name listing and index-stepping removal loop as DeleteAllD3DTextures, without disposing
    ''' anything.
    ''' </summary>
    Public Sub DeleteAllShaders(ByVal Files() As LoadedFile)
        If Files Is Nothing Then
            Output("Deleting all shaders...")
        Else
            Dim FileDisplayNames As String = ""
            For I As Integer = 0 To Files.Count - 1
                If I > 0 Then
                    If I >= Files.Count - 1 Then
                        FileDisplayNames &= " and "
                    Else
                        FileDisplayNames &= ", "
                    End If
                End If

                FileDisplayNames &= "'" & Files(I).GetDisplayName(False) & "'"
            Next
            Output("Deleting all shaders in the file" & If(Files.Count = 1, "", "s") & " " & FileDisplayNames & "...")
        End If

        Dim I2 As Integer = 0
        While I2 < Shaders.Count
            If Files Is Nothing OrElse Files.Contains(CType(Shaders.Keys(I2).File.Tag, LoadedFile)) Then
                Shaders.Remove(Shaders.Keys(I2))
            Else
                I2 += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Shadow mesh chunks always get the "Shadow" shader chunk from the editor file's root,
    ''' ignoring any name of their own. Other groups resolve their ShaderName relative to their own
    ''' chunk, and get Nothing when the name is empty or unresolved.
    ''' </summary>
    Public Sub UpdatePrimitiveGroupShader(ByVal OldPrimGroupChunk As Chunk, ByVal PrimitiveGroup As PrimitiveGroup)
        If GetType(ShadowMeshChunk).IsAssignableFrom(OldPrimGroupChunk.GetType) Then
            PrimitiveGroup.Shader = MainWindow.EditorFile.RootChunk.GetChildOfType(Of ShaderChunk)(Chunk.Types.Shader, "Shadow", True)
            Return
        End If

        Dim ShaderName As String = CType(OldPrimGroupChunk, Pure3D.OldPrimGroupChunk).ShaderName
        If ShaderName <> "" Then
            Dim ShaderChunk As ShaderChunk = References.GetReferencedChunk(Of ShaderChunk)(OldPrimGroupChunk, New Chunk.Types() {Chunk.Types.Shader}, ShaderName)
            If ShaderChunk IsNot Nothing Then
                PrimitiveGroup.Shader = ShaderChunk
            Else
                PrimitiveGroup.Shader = Nothing
            End If
        Else
            PrimitiveGroup.Shader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only groups already cached in PrimitiveGroups are updated.
    ''' </summary>
    Public Sub UpdatePrimitiveGroupShader(ByVal OldPrimGroupChunk As Chunk)
        Dim PrimitiveGroup As PrimitiveGroup = Nothing
        If PrimitiveGroups.TryGetValue(OldPrimGroupChunk, PrimitiveGroup) Then
            UpdatePrimitiveGroupShader(OldPrimGroupChunk, PrimitiveGroup)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk that re-links every cached primitive group below the chunk; the chunk
    ''' passed in is not itself checked.
    ''' </summary>
    Public Sub UpdatePrimitiveGroupShaders(ByVal Chunk As Chunk)
        Dim C As Chunk

        For Each C In Chunk.Children
            If GetType(Pure3D.OldPrimGroupChunk).IsAssignableFrom(C.GetType) Then
                Dim OldPrimGroupChunk As Chunk = C
                UpdatePrimitiveGroupShader(OldPrimGroupChunk)
            End If

            UpdatePrimitiveGroupShaders(C)
        Next
    End Sub

End Class
