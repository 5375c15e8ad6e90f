' Keeps a most-recent-first list of up to nine file paths in the application settings, and a table
' of which chunk types may sit under which parent types. It finds and closes open editor and
' find-references windows for a chunk and its subtree, and handles cut, copy, paste and duplicate
' of chunks through the clipboard. Copy writes each chunk's bytes into a "Pure3DChunk" clipboard
' entry; paste reads those arrays back, loads each into a chunk and adds it under a parent at a
' running index. The warning and error checks recurse over Children, so a problem deep in a
' subtree affects prompts and how the tree first expands. The rest builds collision and bounding
' geometry with SlimDX vectors and matrices.
Imports System.Windows.Forms

Imports DalnoZo.Radical.Pure3D
Imports SlimDX
Imports System.Drawing

Partial Module Util
    Public Function GetRecentFiles() As String()
        ' The settings store returns Nothing when no list has been saved yet, so callers get an
        ' empty array instead and can iterate without a null check.
        Dim Files() As String = My.Application.P3DEditorSettings.GetStrings(Nothing, "Recent Files")
        If Files Is Nothing Then
            Return New String() {}
        Else
            Return Files
        End If
    End Function

    Public Sub SetRecentFiles(ByVal RecentFiles() As String)
        ' Replaces the whole stored list; the order of the array is the order shown, newest first.
        My.Application.P3DEditorSettings.Set(Nothing, "Recent Files", RecentFiles)
    End Sub

    Public Sub AddToRecentFiles(ByVal Path As String)
        ' Removing the path first keeps each path in the list once, so reopening a file moves it
        ' to the top instead of adding a second copy.
        RemoveFromRecentFiles(Path)

        Dim Files As New List(Of String)(GetRecentFiles())
        Files.Insert(0, Path)

        ' Caps the list at nine entries by dropping the oldest from the end. For example, a full
        ' list of nine plus a new path gives ten, and the last one is removed; a path already in
        ' the list was removed above, so 8 + 1 stays at nine and nothing is trimmed.
        While (Files.Count > 9)
            Files.RemoveAt(Files.Count - 1)
        End While

        Util.SetRecentFiles(Files.ToArray())
    End Sub

    Public Sub RemoveFromRecentFiles(ByVal Path As String)
        Dim Files As New List(Of String)(GetRecentFiles())
        ' List.Remove drops only the first equal entry and does nothing when the path is absent,
        ' so an unknown path still rewrites the list unchanged.
        Files.Remove(Path)
        SetRecentFiles(Files.ToArray())
    End Sub

    ''' <summary>
    ''' Answers a lookup of (parent type, child type) pairs: each ElseIf selects the parent, and the
    ''' child type must be one of the types listed under it. A parent type with no branch here, or a
    ''' child not listed under its parent, falls through to False.
    ''' </summary>
    Public Function IsSimpleChunk(ByVal Identifier As Chunk.Types, ByVal ParentChunk As Chunk) As Boolean
        'in the context of P3DMC, simple chunks:
        'are all not chunk lists or nested chunks
        'most list chunks can only contain one type of particular chunk, except these:
        'OldFrameControllerChunk chunks will be lists; not nested, but not exactly "simple"

        If ParentChunk Is Nothing Then
            ' With no parent to check against, any type counts as simple.
            Return True

            'checking root
        ElseIf ParentChunk.IsRoot Then
            ' Root-level types; a type such as Mesh is accepted here and also under some parents
            ' below, so the same child type can be simple in one place and not in another.
            If Identifier = Chunk.Types.Texture Then Return True

            If Identifier = Chunk.Types.Locator2 Then Return True

            If Identifier = Chunk.Types.WallCollisionContainer Then Return True
            If Identifier = Chunk.Types.GroundCollision Then Return True

            If Identifier = Chunk.Types.Sprite Then Return True

            If Identifier = Chunk.Types.FrontendProject Then Return True
            If Identifier = Chunk.Types.CarCameraData Then Return True

            If Identifier = Chunk.Types.Shader Then Return True

            If Identifier = Chunk.Types.Skeleton Then Return True
            If Identifier = Chunk.Types.Skeleton2 Then Return True

            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.Skin Then Return True

            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.CompositeDrawable2 Then Return True

            If Identifier = Chunk.Types.PhysicsObject Then Return True
            If Identifier = Chunk.Types.CollisionObject Then Return True

            If Identifier = Chunk.Types.StaticWorldMesh Then Return True
            If Identifier = Chunk.Types.WorldMesh Then Return True
            If Identifier = Chunk.Types.WorldSky Then Return True

            If Identifier = Chunk.Types.BreakableWorldProp Then Return True
            If Identifier = Chunk.Types.BreakableWorldProp2 Then Return True
            If Identifier = Chunk.Types.StaticWorldProp Then Return True

            If Identifier = Chunk.Types.TextureFont Then Return True

            If Identifier = Chunk.Types.Light Then Return True
            If Identifier = Chunk.Types.LightGroup Then Return True

            If Identifier = Chunk.Types.FrontendTextBible Then Return True

            If Identifier = Chunk.Types.OldFrameController Then Return True

            If Identifier = Chunk.Types.Animation Then Return True
            If Identifier = Chunk.Types.MultiController Then Return True

            If Identifier = Chunk.Types.ExplosionEffectType Then Return True
            If Identifier = Chunk.Types.Scenegraph Then Return True
            If Identifier = Chunk.Types.DynamicWorldMesh Then Return True
            If Identifier = Chunk.Types.StaticMeshCollision Then Return True
            If Identifier = Chunk.Types.StaticCollisionlessWorldProp Then Return True
            If Identifier = Chunk.Types.RandomTexture Then Return True
            If Identifier = Chunk.Types.OldBillboardQuadGroup Then Return True
            If Identifier = Chunk.Types.PedNode Then Return True
            If Identifier = Chunk.Types.OldParticleSystem Then Return True
            If Identifier = Chunk.Types.WorldEffect Then Return True
            If Identifier = Chunk.Types.SectorList Then Return True
            If Identifier = Chunk.Types.ShadowSkin Then Return True
            If Identifier = Chunk.Types.ShadowMesh Then Return True
            If Identifier = Chunk.Types.LoadObject Then Return True
            If Identifier = Chunk.Types.RendererCharacter Then Return True
            If Identifier = Chunk.Types.RendererVehicle Then Return True

            'checking children as well
        ElseIf ParentChunk.Type = Chunk.Types.FrontendProject Then
            If Identifier = Chunk.Types.FrontendPage Then Return True
            If Identifier = Chunk.Types.FrontendScreen Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.FrontendPage Then
            If Identifier = Chunk.Types.FrontendLayer Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.FrontendLayer OrElse ParentChunk.Type = Chunk.Types.FrontendGroup Then
            If Identifier = Chunk.Types.FrontendPolygon Then Return True
            If Identifier = Chunk.Types.FrontendPure3DObject Then Return True
            If Identifier = Chunk.Types.FrontendMultiSprite Then Return True
            If Identifier = Chunk.Types.FrontendMultiText Then Return True
            If Identifier = Chunk.Types.FrontendGroup Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.FrontendMultiText Then
            If Identifier = Chunk.Types.FrontendStringHardCoded Then Return True
            If Identifier = Chunk.Types.FrontendStringTextBible Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.WorldSky Then
            If Identifier = Chunk.Types.Skeleton Then Return True
            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.Animation Then Return True
            If Identifier = Chunk.Types.OldBillboardQuadGroup Then Return True
            If Identifier = Chunk.Types.OldFrameController Then Return True
            If Identifier = Chunk.Types.MultiController Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CompositeDrawable Then
            If Identifier = Chunk.Types.CompositeDrawableSkinList Then Return True
            If Identifier = Chunk.Types.CompositeDrawablePropList Then Return True
            If Identifier = Chunk.Types.CompositeDrawableEffectList Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CompositeDrawable2 Then
            If Identifier = Chunk.Types.CompositeDrawablePrimitive Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CompositeDrawableSkinList Then
            If Identifier = Chunk.Types.CompositeDrawableSkin Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CompositeDrawablePropList Then
            If Identifier = Chunk.Types.CompositeDrawableProp Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CompositeDrawableEffectList Then
            If Identifier = Chunk.Types.CompositeDrawableEffect Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.StaticWorldMesh Then
            If Identifier = Chunk.Types.Mesh Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Mesh OrElse ParentChunk.Type = Chunk.Types.Skin Then
            If Identifier = Chunk.Types.OldPrimGroup Then Return True
            If Identifier = Chunk.Types.PrimGroup Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.FrontendTextBible Then
            If Identifier = Chunk.Types.FrontendLanguage Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Skeleton Then
            If Identifier = Chunk.Types.SkeletonJoint Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Skeleton2 Then
            If Identifier = Chunk.Types.SkeletonJoint2 Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.MultiController Then
            If Identifier = Chunk.Types.MultiControllerTracks Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Locator2 Then
            If Identifier = Chunk.Types.Trigger Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.BreakableWorldProp2 Then
            If Identifier = Chunk.Types.BreakableDrawable Then Return True
            If Identifier = Chunk.Types.BreakableDrawable2 Then Return True
            If Identifier = Chunk.Types.PropInstanceList Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.BreakableDrawable Then
            If Identifier = Chunk.Types.Skeleton Then Return True
            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.CollisionObject Then Return True
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.AnimatedObject Then Return True
            If Identifier = Chunk.Types.Animation Then Return True
            If Identifier = Chunk.Types.OldBillboardQuadGroup Then Return True
            If Identifier = Chunk.Types.OldFrameController Then Return True
            If Identifier = Chunk.Types.MultiController Then Return True
            If Identifier = Chunk.Types.StatePropDataV1 Then Return True
            If Identifier = Chunk.Types.PhysicsObject Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.StatePropDataV1 Then
            If Identifier = Chunk.Types.StatePropStateDataV1 Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.BreakableDrawable2 Then
            If Identifier = Chunk.Types.Skeleton Then Return True
            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.CollisionObject Then Return True
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.AnimatedObject Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Scenegraph Then
            If Identifier = Chunk.Types.OldScenegraphRoot Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.OldScenegraphRoot Then
            If Identifier = Chunk.Types.OldScenegraphBranch Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.OldScenegraphBranch OrElse ParentChunk.Type = Chunk.Types.OldScenegraphTransform OrElse ParentChunk.Type = Chunk.Types.OldScenegraphVisibility Then
            If Identifier = Chunk.Types.OldScenegraphTransform Then Return True
            If Identifier = Chunk.Types.OldScenegraphDrawable Then Return True
            If Identifier = Chunk.Types.OldScenegraphVisibility Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.DynamicWorldMesh Then
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.CollisionObject Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.StaticMeshCollision Then
            If Identifier = Chunk.Types.CollisionObject Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.BreakableWorldProp OrElse ParentChunk.Type = Chunk.Types.StaticWorldProp Then
            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.PropInstanceList Then Return True
            If Identifier = Chunk.Types.CollisionObject Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.PropInstanceList Then
            If Identifier = Chunk.Types.Scenegraph Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.RandomTexture Then
            If Identifier = Chunk.Types.Texture Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CollisionObject Then
            If Identifier = Chunk.Types.CollisionVolume Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CollisionVolume Then
            If Identifier = Chunk.Types.CollisionVolume Then Return True
            If Identifier = Chunk.Types.CollisionCylinder Then Return True
            If Identifier = Chunk.Types.CollisionOBB Then Return True
            If Identifier = Chunk.Types.CollisionSphere Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.OldParticleSystem Then
            If Identifier = Chunk.Types.OldSpriteEmitter Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.OldSpriteEmitter Then
            If Identifier = Chunk.Types.OldBaseEmitter Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.Animation Then
            If Identifier = Chunk.Types.AnimationGroupList Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.AnimationGroupList Then
            If Identifier = Chunk.Types.AnimationGroup Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.AnimationGroup Then
            If Identifier = Chunk.Types.Vector3DOFChannel Then Return True
            If Identifier = Chunk.Types.QuaternionChannel Then Return True
            If Identifier = Chunk.Types.Float1Channel Then Return True
            If Identifier = Chunk.Types.Float2Channel Then Return True
            If Identifier = Chunk.Types.BoolChannel Then Return True
            If Identifier = Chunk.Types.ColourChannel Then Return True
            If Identifier = Chunk.Types.EntityChannel Then Return True
            If Identifier = Chunk.Types.CompressedQuaternionChannel Then Return True
            If Identifier = Chunk.Types.Vector2DOFChannel Then Return True
            If Identifier = Chunk.Types.Vector1DOFChannel Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.ExplosionEffectType Then
            If Identifier = Chunk.Types.Animation Then Return True
            If Identifier = Chunk.Types.Skeleton Then Return True
            If Identifier = Chunk.Types.Mesh Then Return True
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.AnimatedObject Then Return True
            If Identifier = Chunk.Types.OldFrameController Then Return True
            If Identifier = Chunk.Types.MultiController Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.WorldMesh Then
            If Identifier = Chunk.Types.OldBillboardQuadGroup Then Return True
            If Identifier = Chunk.Types.CompositeDrawable Then Return True
            If Identifier = Chunk.Types.OldFrameController Then Return True
            If Identifier = Chunk.Types.MultiController Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.OldBillboardQuadGroup Then
            If Identifier = Chunk.Types.OldBillboardQuad Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.SectorList Then
            If Identifier = Chunk.Types.SectorContainer Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.SectorContainer Then
            If Identifier = Chunk.Types.Sector Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CollisionOBB Then
            If Identifier = Chunk.Types.CollisionVector Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CollisionCylinder Then
            If Identifier = Chunk.Types.CollisionVector Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.CollisionSphere Then
            If Identifier = Chunk.Types.CollisionVector Then Return True

        ElseIf ParentChunk.Type = Chunk.Types.TextureFont Then
            If Identifier = Chunk.Types.Texture Then Return True

        End If

        ' Reached for any pair not matched above, including every parent type that has no branch
        ' of its own.
        Return False
    End Function

    ''' <summary>
    ''' Passing Nothing returns every open find-references window once, with no recursion. Passing a
    ''' chunk returns the windows for that chunk and, through the recursion below, for every
    ''' descendant, each pass rescanning all open forms.
    ''' </summary>
    Public Function GetFindReferencesWindows(ByVal Chunk As Chunk) As FindReferencesWindow()
        Dim Windows As New List(Of FindReferencesWindow)

        For Each Window As Form In My.Application.OpenForms
            ' IsAssignableFrom also accepts forms derived from FindReferencesWindow, not only that
            ' exact type.
            If GetType(FindReferencesWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As FindReferencesWindow = DirectCast(Window, FindReferencesWindow)
                ' Chunks are matched by reference, so a window is tied to one chunk instance and
                ' not to an equal copy of it.
                If Chunk Is Nothing OrElse FoundWindow.Chunk Is Chunk Then
                    Windows.Add(FoundWindow)
                End If
            End If
        Next

        If Chunk IsNot Nothing Then
            For Each ChildChunk As Chunk In Chunk.Children
                Windows.AddRange(GetFindReferencesWindows(ChildChunk))
            Next
        End If

        ' The result is a separate array, so callers can close windows while looping over it
        ' without changing OpenForms under the loop.
        Return Windows.ToArray()
    End Function

    ''' <summary>
    ''' Returns only the first window bound to this exact chunk instance and does not look at
    ''' descendants; with Nothing it matches a window whose Chunk is Nothing.
    ''' </summary>
    Public Function GetFindReferencesWindow(ByVal Chunk As Chunk) As FindReferencesWindow
        For Each Window As Form In My.Application.OpenForms
            If GetType(FindReferencesWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As FindReferencesWindow = DirectCast(Window, FindReferencesWindow)
                If FoundWindow.Chunk Is Chunk Then
                    Return FoundWindow
                End If
            End If
        Next

        Return Nothing
    End Function

    Public Sub CloseFindReferencesWindows(ByVal Chunk As Chunk)
        ' Closing through the array built by GetFindReferencesWindows, not OpenForms itself,
        ' avoids changing the forms collection while it is being enumerated; descendants' windows
        ' are closed too.
        For Each Window As FindReferencesWindow In GetFindReferencesWindows(Chunk)
            Window.Close()
        Next
    End Sub

    ''' <summary>
    ''' Same search as GetFindReferencesWindows for chunk editor windows: Nothing gives every open
    ''' editor, and a chunk gives editors for it and all its descendants.
    ''' </summary>
    Public Function GetChunkEditorWindows(ByVal Chunk As Chunk) As ChunkEditorWindow()
        Dim Windows As New List(Of ChunkEditorWindow)

        For Each Window As Form In My.Application.OpenForms
            If GetType(ChunkEditorWindow).IsAssignableFrom(Window.GetType()) Then
                Dim FoundWindow As ChunkEditorWindow = DirectCast(Window, ChunkEditorWindow)
                If Chunk Is Nothing OrElse FoundWindow.Chunk Is Chunk Then
                    Windows.Add(FoundWindow)
                End If
            End If
        Next

        If Chunk IsNot Nothing Then
            For Each ChildChunk As Chunk In Chunk.Children
                Windows.AddRange(GetChunkEditorWindows(ChildChunk))
            Next
        End If

        Return Windows.ToArray()
    End Function

    Public Sub CloseChunkEditorWindows(ByVal Chunk As Chunk)
        ' Used before a chunk goes away so that no editor stays open on it or on any of its
        ' children.
        For Each Window As ChunkEditorWindow In GetChunkEditorWindows(Chunk)
            Window.Close()
        Next
    End Sub

    ''' <summary>
    ''' Decides the starting expanded state of a chunk's tree node: the root, a fixed set of
    ''' container types, two parent-dependent cases, and any chunk whose descendants carry warnings
    ''' or errors.
    ''' </summary>
    Public Function ShouldChunkStartExpanded(ByVal Chunk As Chunk) As Boolean
        ' Handling the root first guarantees ParentChunk is not Nothing in the branches below that
        ' read ParentChunk.Type.
        If Chunk.ParentChunk Is Nothing Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.FrontendProject Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.FrontendLayer Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.FrontendGroup Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.OldScenegraphRoot Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.OldScenegraphBranch Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.OldScenegraphTransform Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.OldScenegraphVisibility Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.CollisionVolume Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.CompositeDrawableEffectList Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.CompositeDrawablePropList Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.CompositeDrawableSkinList Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.FrontendTextBible Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.Scenegraph AndAlso Chunk.ParentChunk.Type = Pure3D.Chunk.Types.PropInstanceList Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.Mesh AndAlso Chunk.ParentChunk.Type = Pure3D.Chunk.Types.StaticWorldMesh Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.CollisionVolumeOwner Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.WallCollisionContainer Then
            Return True

        ElseIf Chunk.Type = Pure3D.Chunk.Types.SectorContainer Then
            Return True

        ElseIf AnyWarnings(Chunk.Children) Then
            Return True

        ElseIf AnyErrors(Chunk.Children) Then
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the clipboard has no "Pure3DChunk" data, or holds it as a stream of
    ''' unknown layout rather than the chunks' byte arrays; TryCast gives Nothing for both.
    ''' </summary>
    Private Function GetClipboardChunkByteArrays() As Byte()()
        ' Clipboard.GetData gives Nothing when no "Pure3DChunk" entry is present.
        Dim Data As Object = Clipboard.GetData("Pure3DChunk")
        If TypeOf Data Is IO.MemoryStream Then
            Data = Clipboard.GetData("Pure3DChunk")
        End If
        Return TryCast(Data, Byte()())
    End Function

    ''' <summary>
    ''' Identifiers is set only when True is returned; on False the caller's array is left as it
    ''' was. Each entry is the first four bytes of a chunk's data read as a little-endian UInt32,
    ''' which is how BinaryReader reads.
    ''' </summary>
    Public Function ClipboardHasChunks(ByRef Identifiers() As Chunk.Types) As Boolean
        Dim ChunkData As Byte()() = GetClipboardChunkByteArrays()

        If ChunkData IsNot Nothing Then
            Dim IdentifierList As New List(Of Chunk.Types)
            ' An empty array of chunks still returns True, with Identifiers empty.
            For Each Data As Byte() In ChunkData
                Using Stream As New IO.MemoryStream(Data)
                    Dim Reader As New IO.BinaryReader(Stream)
                    ' A byte array shorter than four bytes makes ReadUInt32 throw
                    ' EndOfStreamException.
                    Dim Identifier As Chunk.Types = CType(Reader.ReadUInt32(), Chunk.Types)
                    IdentifierList.Add(Identifier)
                End Using
            Next

            Identifiers = IdentifierList.ToArray()

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Everything but the root and Nothing can be copied.
    ''' </summary>
    Public Function CanCopyChunk(ByVal Chunk As Chunk) As Boolean
        If Chunk Is Nothing Then
            Return False

        ElseIf Chunk.IsRoot Then
            Return False

        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Child chunks can be copied only when there is at least one and MainWindow.AreChunksVisible
    ''' accepts the list.
    ''' </summary>
    Public Function CanCopyChildChunks(ByVal Chunk As Chunk) As Boolean
        If Chunk Is Nothing Then
            Return False

        ElseIf Chunk.Children.Count <= 0 Then
            Return False

        ElseIf Not MainWindow.AreChunksVisible(Chunk.Children) Then
            Return False

        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Loads one chunk from the whole stream and inserts it under ParentChunk at Index; ParentChunk
    ''' must not be Nothing.
    ''' </summary>
    Public Sub AddChunk(ByVal Stream As IO.Stream, ByVal ParentChunk As Chunk, ByVal Index As Integer)
        ' An index equal to the child count means "after the last child" and is turned into -1,
        ' the value Add receives elsewhere in this module to append.
        If Index = ParentChunk.Children.Count Then
            Index = -1
        End If

        ' Stream.Length is passed as the size, so the whole stream from its current position is
        ' read as this one chunk.
        Dim NewChunk As Chunk = LoadChunk(ParentChunk.File, Stream, Stream.Length)

        ' Pasting is raised only while Add runs and lowered right after; the two lines must stay
        ' paired so the counter returns to its earlier value.
        My.Forms.MainWindow.Pasting += 1
        NewChunk.Add(ParentChunk, Index, ChangeReasons.Create)
        My.Forms.MainWindow.Pasting -= 1
    End Sub

    Public Sub AddChunk(ByVal Pure3DChunkData() As Byte, ByVal ParentChunk As Chunk, ByVal Index As Integer)
        ' The Using disposes the wrapping stream once the chunk has been loaded and added.
        Using Stream As New IO.MemoryStream(Pure3DChunkData)
            AddChunk(Stream, ParentChunk, Index)
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the arrays in order from Index, so the pasted chunks keep their clipboard order.
    ''' </summary>
    Public Sub AddChunks(ByVal Pure3DChunkData()() As Byte, ByVal ParentChunk As Chunk, ByVal Index As Integer)
        For I As Integer = 0 To Pure3DChunkData.Length - 1
            AddChunk(Pure3DChunkData(I), ParentChunk, Index)
            ' Advancing by one keeps later chunks after earlier ones. For example, with five
            ' children and Index 5: the first chunk sees 5 = 5, goes to -1 and is appended; the
            ' count becomes 6 and Index becomes 6, which again matches and appends.
            Index += 1
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the clipboard holds no usable chunk data, and then adds nothing.
    ''' </summary>
    Public Function PasteChunks(ByVal ParentChunk As Chunk, ByVal Index As Integer) As Boolean
        ' BeginUpdate is paired with EndUpdate in the Finally, so the window leaves update mode on
        ' a successful paste, on the False path and if loading throws.
        My.Forms.MainWindow.BeginUpdate()

        Try
            Dim ChunkData As Byte()() = GetClipboardChunkByteArrays()

            If ChunkData IsNot Nothing Then
                AddChunks(ChunkData, ParentChunk, Index)
                ' Returning inside the Try still runs the Finally, so EndUpdate is not skipped
                ' here.
                Return True
            End If

        Finally
            My.Forms.MainWindow.EndUpdate()
        End Try

        Return False
    End Function

    Public Function PasteBeforeChunk(ByVal Chunk As Chunk) As Boolean
        ' The pasted chunks take the target's index, pushing the target and its later siblings
        ' after them; Chunk must have a parent.
        Return PasteChunks(Chunk.ParentChunk, Chunk.ParentChunk.Children.IndexOf(Chunk))
    End Function

    Public Function PasteInsideChunk(ByVal Chunk As Chunk) As Boolean
        ' Chunk.Tag must hold a MainWindow.ChunkTag, or DirectCast throws before anything is
        ' pasted.
        Dim Tag As MainWindow.ChunkTag = DirectCast(Chunk.Tag, MainWindow.ChunkTag)
        ' Passing the child count makes AddChunk append, so the pasted chunks become the last
        ' children.
        Dim Pasted As Boolean = PasteChunks(Chunk, Chunk.Children.Count)

        ' The node is expanded whether or not anything was pasted.
        Tag.Node.Expand()

        Return Pasted
    End Function

    ''' <summary>
    ''' Returns False only when the chunk's subtree has warnings and the user answers No; otherwise
    ''' the copy is inserted.
    ''' </summary>
    Public Function DuplicateChunk(ByVal Chunk As Chunk) As Boolean
        If AnyWarnings(Chunk) Then
            If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.YesNo, "There were warnings when loading this chunk or its children; duplicating it will most likely result in the duplicate being corrupt. Are you sure you wish to continue?", Nothing, False, False) = TaskMessage.TaskMessageResult.No Then
                Return False
            End If
        End If

        ' The clone goes in right after the original, at its index + 1, in the same file and under
        ' the same parent.
        Chunk.Clone(Chunk.File).Add(Chunk.ParentChunk, Chunk.ParentChunk.Children.IndexOf(Chunk) + 1, ChangeReasons.Create)

        Return True
    End Function

    Public Function CanDeleteChunk(ByVal Chunk As Chunk) As Boolean
        If Chunk Is Nothing Then
            Return False

        Else
            ' Only chunks with a parent can be deleted, which rules out the root.
            Return Chunk.ParentChunk IsNot Nothing
        End If
    End Function

    ''' <summary>
    ''' The chunk is deleted only after CopyChunk reports success, so declining the warning prompt
    ''' leaves both the clipboard and the tree unchanged.
    ''' </summary>
    Public Function CutChunk(ByVal Chunk As Chunk, ByVal CheckWarnings As Boolean) As Boolean
        If Not CopyChunk(Chunk, CheckWarnings) Then
            Return False
        End If

        DeleteChunk(Chunk)

        Return True
    End Function

    ''' <summary>
    ''' Chunks must hold at least one chunk, and the first one must have a parent, because the
    ''' second clipboard format reads Chunks(0).ParentChunk.Type.
    ''' </summary>
    Public Function CopyChunks(ByVal Chunks As IList(Of Chunk), ByVal CheckWarnings As Boolean) As Boolean
        If CheckWarnings AndAlso Not CheckCopyWarnings(Chunks, True) Then
            Return False
        End If

        'this "dataarray" system is ridiculous but necessary for compatibility
        Dim PureDataArray As New List(Of Byte())
        For Each Chunk As Chunk In Chunks
            ' GetSize sets the starting capacity so each chunk can usually be written without
            ' regrowing the buffer; each chunk gets its own byte array.
            Using BinaryStream As New IO.MemoryStream(CInt(Chunk.GetSize()))
                Chunk.Write(BinaryStream)
                PureDataArray.Add(BinaryStream.ToArray())
            End Using
        Next

        Dim DataObject As New DataObject()
        ' The "Pure3DChunk" entry holds the array of byte arrays that GetClipboardChunkByteArrays
        ' and ClipboardHasChunks read back.
        DataObject.SetData("Pure3DChunk", PureDataArray.ToArray())

        Dim ClipboardFile As New File(Nothing)

        For Each Data() As Byte In PureDataArray
            Using Stream As New IO.MemoryStream(Data)
                LoadChunk(ClipboardFile, Stream, Stream.Length).Add(ClipboardFile.RootChunk, -1, ChangeReasons.Create)
            End Using
        Next

        ' The "Pure3D Explorer Chunk" entry is the parent's type as a 4-byte UInt32 followed by
        ' the first chunk only; any other chunks in the list are not in this format.
        Dim P3DStream As New IO.MemoryStream(CInt(4 + Chunks(0).GetSize()))
        Dim Writer As New IO.BinaryWriter(P3DStream)
        Writer.Write(CUInt(Chunks(0).ParentChunk.Type))
        Chunks(0).Write(P3DStream)
        DataObject.SetData("Pure3D Explorer Chunk", P3DStream)

        ' Passing True asks Windows Forms to leave the data on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(DataObject, True)

        Return True
    End Function

    ''' <summary>
    ''' Returns False only when Confirm is True and the user answers No. With Confirm False the
    ''' warning is shown with just OK and the result is True whatever the user does.
    ''' </summary>
    Public Function CheckCopyWarnings(ByVal Chunk As Chunk, ByVal Confirm As Boolean) As Boolean
        If AnyWarnings(Chunk) Then
            If Confirm Then
                If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.YesNo, "There were warnings when loading this chunk or one or more of its children; copying it will most likely result in the copy being corrupt. Are you sure you wish to continue?", Nothing, False, False) = TaskMessage.TaskMessageResult.No Then
                    Return False
                End If
            Else
                TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OK, "There were warnings when loading this chunk or one or more of its children; copying it will most likely result in the copy being corrupt.", Nothing, False, False)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' List form of the check above, with plural wording; the warning search covers every chunk in
    ''' the list and all their descendants.
    ''' </summary>
    Public Function CheckCopyWarnings(ByVal Chunks As IList(Of Chunk), ByVal Confirm As Boolean) As Boolean
        If AnyWarnings(Chunks) Then
            If Confirm Then
                If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.YesNo, "There were warnings when loading one or more of these chunks or one or more of their children; copying them will most likely result in the copy being corrupt. Are you sure you wish to continue?", Nothing, False, False) = TaskMessage.TaskMessageResult.No Then
                    Return False
                End If
            Else
                TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OK, "There were warnings when loading one or more of these chunks or one or more of their children; copying them will most likely result in the copy being corrupt.", Nothing, False, False)
            End If
        End If

        Return True
    End Function

    Public Function CopyChunk(ByVal Chunk As Chunk, ByVal CheckWarnings As Boolean) As Boolean
        ' The single-chunk prompt runs here, and False is passed to CopyChunks so the user is not
        ' asked a second time.
        If CheckWarnings AndAlso Not CheckCopyWarnings(Chunk, True) Then
            Return False
        End If

        CopyChunks(New Chunk() {Chunk}, False)

        Return True
    End Function

    Public Sub DeleteChunk(ByVal Chunk As Chunk)
        ' ChangeReasons.Delete is passed here, while chunks added in this module use
        ' ChangeReasons.Create.
        Chunk.Remove(ChangeReasons.Delete)
    End Sub

    ''' <summary>
    ''' Depth-first search of the subtree for an ErrorChunk instance; it stops at the first one
    ''' found.
    ''' </summary>
    Public Function AnyErrors(ByVal Chunk As Chunk) As Boolean
        If TypeOf Chunk Is ErrorChunk Then
            Return True

        ElseIf AnyErrors(Chunk.Children) Then
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when this chunk or any descendant has at least one entry in Warnings; it stops at the
    ''' first one found.
    ''' </summary>
    Public Function AnyWarnings(ByVal Chunk As Chunk) As Boolean
        If Chunk.Warnings.Count > 0 Then
            Return True

        ElseIf AnyWarnings(Chunk.Children) Then
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An empty list gives False.
    ''' </summary>
    Public Function AnyWarnings(ByVal Chunks As IList(Of Chunk)) As Boolean
        For Each Chunk As Chunk In Chunks
            If AnyWarnings(Chunk) Then Return True
        Next

        Return False
    End Function

    Public Function AnyErrors(ByVal Chunks As IList(Of Chunk)) As Boolean
        For Each Chunk As Chunk In Chunks
            If AnyErrors(Chunk) Then Return True
        Next

        Return False
    End Function

    Public Sub DebugOutput(ByVal Category As String, ByVal Text As String)
        ' Debugger.Log delivers the message only when a debugger is attached and logging; the
        ' category is also prefixed to the text so it shows in plain output.
        Debugger.Log(0, Category, Category & ": " & Text & ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Each check warns with OK and Cancel: OK goes on and Cancel returns False, so an image that
    ''' breaks a rule can still be accepted. For example, a 4096x256 image triggers the size
    ''' warning, and a 300x256 image with RequirePowersOfTwo triggers the power-of-two warning.
    ''' </summary>
    Public Function CheckDimensions(ByVal Image As Drawing.Image, ByVal RequirePowersOfTwo As Boolean) As Boolean
        If Image.Width > 2048 OrElse Image.Height > 2048 Then
            If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OKCancel, "Only images with widths and heights less than 2048 are supported.", Nothing, False, False) = TaskMessage.TaskMessageResult.Cancel Then
                Return False
            End If
        End If

        If RequirePowersOfTwo Then
            If Not DalnoZo.Util.IsPowerOfTwo(Image.Width) OrElse Not DalnoZo.Util.IsPowerOfTwo(Image.Height) Then
                If TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Warning, TaskMessage.TaskMessageButtons.OKCancel, "Only images with widths and heights of powers of two are supported.", Nothing, False, False) = TaskMessage.TaskMessageResult.Cancel Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    Public Function IsRoadRageWorldMesh(ByVal Name As String) As Boolean
        ' True when Name begins with any of the nine listed prefixes; StartsWith here compares
        ' case-sensitively, and a Nothing Name throws.
        Return Name.StartsWith("static_") OrElse Name.StartsWith("seh2h_") OrElse Name.StartsWith("smmm_") OrElse Name.StartsWith("smtmm_") OrElse Name.StartsWith("sppmm_") OrElse Name.StartsWith("smtrr_") OrElse Name.StartsWith("smh2h_") OrElse Name.StartsWith("spph2h_") OrElse Name.StartsWith("sdrr_")
    End Function

    ''' <summary>
    ''' Builds a rotation that, with SlimDX's row-vector convention, carries the local Y axis onto
    ''' Direction. For example, Direction (1,0,0) is negated to (-1,0,0); the rows become (-1,0,0),
    ''' (0,1,0) and (0,0,-1); and (0,1,0) times RotationZ(π/2) gives (-1,0,0), which M turns into
    ''' (1,0,0).
    ''' </summary>
    Public Function CreateCylinderCollisionMatrix(ByVal Direction As Vector3) As Matrix
        Dim Up As New Vector3(0, 1, 0)

        ' Negation happens before the basis is built, and the final RotationZ(π/2) undoes it for
        ' the Y axis as shown above; changing either step alone breaks that mapping.
        Direction = -Direction

        Dim M As New Matrix()

        ' Direction -> Up
        Dim Z As Vector3 = Vector3.Normalize(Direction)
        M.M11 = Z.X
        M.M12 = Z.Y
        M.M13 = Z.Z
        M.M14 = 0

        ' Perpendicular
        Dim X As Vector3 = Vector3.Cross(Direction, Up)

        ' The cross product is zero when Direction is parallel to Up or is the zero vector, so no
        ' perpendicular axis can be built and fixed results are returned.
        If X.Length() = 0 Then

            ' Direction is already negated, so this branch is taken when the original vector
            ' points down, and a half turn about Z sends Y to -Y; an upward or zero vector gets
            ' the identity, where Y already points up.
            If -Vector3.Dot(Direction, Up) < 0 Then
                Return Matrix.RotationZ(Math.PI)
            Else
                Return Matrix.Identity
            End If

        End If

        X = Vector3.Normalize(X)

        M.M31 = X.X
        M.M32 = X.Y
        M.M33 = X.Z
        M.M34 = 0

        ' Up
        Dim Y As Vector3 = Vector3.Normalize(Vector3.Cross(X, Direction))
        M.M21 = Y.X
        M.M22 = Y.Y
        M.M23 = Y.Z
        M.M24 = 0

        M.M41 = 0
        M.M42 = 0
        M.M43 = 0
        M.M44 = 1

        Return Matrix.RotationZ(Math.PI / 2.0F) * M
    End Function

    ''' <summary>
    ''' Rotates the segment's direction a quarter turn, (dx, dy) to (-dy, dx), and scales it to unit
    ''' length. For example, (0,0) to (2,0) gives direction (2,0), then (0,2), normalized to (0,1).
    ''' </summary>
    Public Function GetLineNormal(ByVal StartPosition As Vector2, ByVal EndPosition As Vector2) As Vector2
        Dim Direction As Vector2 = EndPosition - StartPosition
        Dim Normal As New Vector2(-Direction.Y, Direction.X)

        Normal.Normalize()

        Return Normal
    End Function

    ''' <summary>
    ''' Only direct children are checked; True as soon as one is a PrimGroup, False for a chunk with
    ''' no children.
    ''' </summary>
    Function IsMeshNonOldPrimGroup(ByVal Chunk As Chunk) As Boolean
        For Each ChildChunk As Chunk In Chunk.Children
            If ChildChunk.Type = Pure3D.Chunk.Types.PrimGroup Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' PrimGroupChunk must implement IOldPrimGroupChunk, or DirectCast throws. The box and sphere
    ''' are inserted at ChunkIndex and the index after it, and because ChunkIndex is ByRef the
    ''' caller's value ends two places further on; -1 appends both and is left as -1.
    ''' </summary>
    Public Sub AddPrimGroupBoundingChunks(ByVal PrimGroupChunk As Chunk, Optional ByRef ChunkIndex As Integer = -1)
        Dim OldPrimGroupChunk As IOldPrimGroupChunk = DirectCast(PrimGroupChunk, Pure3D.IOldPrimGroupChunk)

        Dim MinimumPoint As New Vector3(0, 0, 0)
        Dim MaximumPoint As New Vector3(0, 0, 0)
        Dim CenterPoint As New Vector3(0, 0, 0)
        Dim Radius As Single = 0
        ' First makes the first position set every component of both corners, so the zero starting
        ' values never take part in the min and max.
        Dim First As Boolean = True

        Dim PositionList As PositionListChunk = OldPrimGroupChunk.GetPositionList()

        For Each Position As Vector3 In PositionList.Positions
            If First OrElse Position.X < MinimumPoint.X Then
                MinimumPoint.X = Position.X
            End If

            If First OrElse Position.Y < MinimumPoint.Y Then
                MinimumPoint.Y = Position.Y
            End If

            If First OrElse Position.Z < MinimumPoint.Z Then
                MinimumPoint.Z = Position.Z
            End If

            If First OrElse Position.X > MaximumPoint.X Then
                MaximumPoint.X = Position.X
            End If

            If First OrElse Position.Y > MaximumPoint.Y Then
                MaximumPoint.Y = Position.Y
            End If

            If First OrElse Position.Z > MaximumPoint.Z Then
                MaximumPoint.Z = Position.Z
            End If

            First = False
        Next

        ' The center is the middle of the box, not the mean of the positions. For example,
        ' positions (0,0,0), (2,0,0) and (0,4,0) give box (0,0,0)-(2,4,0), center (1,2,0), and
        ' each point lies √5 ≈ 2.236 away, so the radius is √5.
        CenterPoint.X = (MinimumPoint.X + MaximumPoint.X) / 2
        CenterPoint.Y = (MinimumPoint.Y + MaximumPoint.Y) / 2
        CenterPoint.Z = (MinimumPoint.Z + MaximumPoint.Z) / 2

        ' The radius is the largest distance from the box center to any position, so every
        ' position lies inside the sphere.
        For Each Position As Vector3 In PositionList.Positions
            Dim Distance As Single = (Position - CenterPoint).Length()

            If Distance > Radius Then
                Radius = Distance
            End If
        Next

        ' First is still True only when the position list was empty; then no bounding chunks are
        ' added and ChunkIndex is not changed.
        If Not First Then
            Dim NewBoundingBoxChunk As New BoundingBoxChunk(PrimGroupChunk.File, MinimumPoint, MaximumPoint)
            Dim NewBoundingSphereChunk As New BoundingSphereChunk(PrimGroupChunk.File, CenterPoint, Radius)

            NewBoundingBoxChunk.Add(PrimGroupChunk, ChunkIndex, ChangeReasons.Create)
            If ChunkIndex <> -1 Then
                ChunkIndex += 1
            End If

            NewBoundingSphereChunk.Add(PrimGroupChunk, ChunkIndex, ChangeReasons.Create)
            If ChunkIndex <> -1 Then
                ChunkIndex += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the PrimGroup's bounding chunks with ones recomputed from its current positions;
    ''' ChunkIndex refers to positions after the old bounding chunks are removed.
    ''' </summary>
    Public Sub UpdatePrimGroupBounds(ByVal PrimGroupChunk As Chunk, Optional ByRef ChunkIndex As Integer = -1)
        Dim I As Integer = 0

        While I < PrimGroupChunk.Children.Count
            ' The exact-type test removes only chunks whose type is BoundingBoxChunk or
            ' BoundingSphereChunk, not types derived from them.
            If PrimGroupChunk.Children(I).GetType() Is GetType(BoundingBoxChunk) Or PrimGroupChunk.Children(I).GetType() Is GetType(BoundingSphereChunk) Then
                PrimGroupChunk.Children(I).Remove(ChangeReasons.Delete)
            Else
                I += 1
            End If
        End While

        ' New bounds are added after removal so the PrimGroup is left with one box and one sphere
        ' when its position list is not empty, and none when it is.
        AddPrimGroupBoundingChunks(PrimGroupChunk, ChunkIndex)
    End Sub

End Module
