' Answers reference questions between named chunks of loaded Pure3D files. AreReferencesSupported
' decides whether a chunk kind can be referenced at all. IsReferencedByChunk tests one candidate
' referrer against one referenced chunk by comparing a name field on the referrer with the
' referenced chunk's name. GetReferencedChunk and GetReferenceableChunks resolve names the other
' way, searching chunks that come before a starting chunk: first among earlier siblings at each
' ancestor level, then in the root children of files loaded before the starting chunk's file in
' MainWindow.LoadedFiles.
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Pure3D

Friend Class References
  ''' <summary>
  ''' Returns True for each chunk kind that IsReferencedByChunk has a branch for, and a Nothing
  ''' chunk gives False. Kinds are checked by both type identifier and class, except Skeleton and
  ''' ShadowMesh, which accept any subclass.
  ''' </summary>
  Public Shared Function AreReferencesSupported(ByVal Chunk As Chunk) As Boolean
    If Chunk Is Nothing Then Return False

    ' A Texture inside a RandomTexture is excluded here, while the RandomTexture holding it is
    ' accepted by the next check.
    If Chunk.IsType(Chunk.Types.Texture, GetType(TextureChunk)) AndAlso Chunk.ParentChunk.Type <> Chunk.Types.RandomTexture Then Return True
    If Chunk.IsType(Chunk.Types.RandomTexture, GetType(RandomTextureChunk)) Then Return True

#Region "Mesh"
    If Chunk.IsType(Chunk.Types.Mesh, GetType(MeshChunk)) Then Return True
    If Chunk.IsType(Chunk.Types.OldBillboardQuadGroup, GetType(OldBillboardQuadGroupChunk)) Then Return True
#End Region

#Region "Skin"
    If Chunk.IsType(Chunk.Types.Skin, GetType(SkinChunk)) Then Return True
#End Region

#Region "Shader"
    If Chunk.IsType(Chunk.Types.Shader, GetType(ShaderChunk)) Then Return True
#End Region

#Region "Skeleton"
    If GetType(SkeletonChunk).IsAssignableFrom(Chunk.GetType) Then Return True
#End Region

#Region "Sprite"
    If Chunk.IsType(Chunk.Types.Sprite, GetType(SpriteChunk)) Then Return True
#End Region

#Region "FrontendImageResource"
    If Chunk.IsType(Chunk.Types.FrontendImageResource, GetType(FrontendImageResourceChunk)) Then Return True
#End Region

#Region "TextureFont"
    If Chunk.IsType(Chunk.Types.TextureFont, GetType(TextureFontChunk)) Then Return True
#End Region

#Region "FrontendTextStyleResource"
    If Chunk.IsType(Chunk.Types.FrontendTextStyleResource, GetType(FrontendTextStyleResourceChunk)) Then Return True
#End Region

#Region "FrontendPage"
    If Chunk.IsType(Chunk.Types.FrontendPage, GetType(FrontendPageChunk)) Then Return True
#End Region

#Region "Animation, OldFrameController"
    If Chunk.IsType(Chunk.Types.Animation, GetType(AnimationChunk)) Then Return True
    If Chunk.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then Return True
#End Region

#Region "Grids"
    ' Any named chunk counts when a Grid chunk is found from the file's root, because grid cells
    ' reference entities by name whatever their chunk kind (see the fallback in
    ' IsReferencedByChunk).
    If TypeOf Chunk Is NamedChunk Then
      If Chunk.File.RootChunk.GetChildOfType(Of GridChunk)(Chunk.Types.Grid, True) IsNot Nothing Then Return True
    End If
#End Region

#Region "IntersectionLocatorNode"
    If Chunk.IsType(Chunk.Types.IntersectionLocatorNode, GetType(IntersectionLocatorNodeChunk)) Then Return True
#End Region

#Region "CubeShape"
    If Chunk.IsType(Chunk.Types.CubeShape, GetType(CubeShapeChunk)) Then Return True
#End Region

#Region "ShadowMesh"
    If GetType(ShadowMeshChunk).IsAssignableFrom(Chunk.GetType) Then Return True
#End Region
    Return False
  End Function
  ''' <summary>
  ''' Chunk is the possibly referenced chunk and Chunk2 the possible referrer. The outer If chain
  ''' picks a branch by Chunk's kind, and inside it the referrer's kind decides which name field is
  ''' compared. String.Compare with False is case-sensitive, so "Wheel" does not match "wheel".
  ''' Every path that does not return True reaches ReturnFalse, where the grid-cell check runs for
  ''' any named chunk.
  ''' </summary>
  Public Shared Function IsReferencedByChunk(ByVal Chunk As Chunk, ByVal Chunk2 As Chunk) As Boolean
#Region "Texture"
    ' Both texture kinds only need to be a NamedChunk here, so a RandomTexture is matched by the
    ' same referrers as a plain Texture.
    If Chunk.IsType(Chunk.Types.Texture, GetType(NamedChunk)) OrElse Chunk.IsType(Chunk.Types.RandomTexture, GetType(NamedChunk)) Then
      Dim Referenced As NamedChunk = Chunk

#Region "ShaderTextureParam"
      If Chunk2.IsType(Chunk.Types.ShaderTextureParam, GetType(ShaderTextureParamChunk)) Then
        ' A mismatch jumps to the grid-cell fallback instead of returning False at once. Branches
        ' without the jump reach the same label by falling out of the If chain.
        If Not String.Compare(DirectCast(Chunk2, ShaderTextureParamChunk).Value, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "EntityChannel"
      If Chunk2.IsType(Chunk.Types.EntityChannel, GetType(EntityChannelChunk)) Then
        Dim Referrer As EntityChannelChunk = Chunk2
        ' Only channels whose Param is "TEX" list texture names, and the first value equal to the
        ' texture name is enough.
        If Referrer.Param = "TEX" Then
          For Each Name As String In Referrer.Values
            If String.Compare(Name, Referenced.Name, False) = 0 Then Return True
          Next Name
        End If
      End If
#End Region
#End Region

#Region "CDPDrawable"
    ElseIf Chunk.IsType(Chunk.Types.Mesh, GetType(MeshChunk)) OrElse Chunk.IsType(Chunk.Types.OldBillboardQuadGroup, GetType(OldBillboardQuadGroupChunk)) Then
      ' Meshes and billboard quad groups are referenced by composite drawable props and primitives
      ' carrying the same name.
      Dim Referenced As NamedChunk = Chunk

#Region "CompositeDrawableProp"
      If Chunk2.IsType(Chunk.Types.CompositeDrawableProp, GetType(CompositeDrawablePropChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, CompositeDrawablePropChunk).Name, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "CompositeDrawablePrimitive"
      If Chunk2.IsType(Chunk.Types.CompositeDrawablePrimitive, GetType(CompositeDrawablePrimitiveChunk)) Then
        If String.Compare(DirectCast(Chunk2, CompositeDrawablePrimitiveChunk).Name, Referenced.Name, False) = 0 Then Return True
      End If
#End Region
#End Region

#Region "Skin"
    ElseIf Chunk.IsType(Chunk.Types.Skin, GetType(SkinChunk)) Then
      Dim Referenced As SkinChunk = Chunk

#Region "CompositeDrawableSkin"
      If Chunk2.IsType(Chunk.Types.CompositeDrawableSkin, GetType(CompositeDrawableSkinChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, CompositeDrawableSkinChunk).Name, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "CompositeDrawablePrimitive"
      If Chunk2.IsType(Chunk.Types.CompositeDrawablePrimitive, GetType(CompositeDrawablePrimitiveChunk)) Then
        If String.Compare(DirectCast(Chunk2, CompositeDrawablePrimitiveChunk).Name, Referenced.Name, False) = 0 Then Return True
      End If
#End Region
#End Region

#Region "Shader"
    ElseIf Chunk.IsType(Chunk.Types.Shader, GetType(ShaderChunk)) Then
      Dim Referenced As ShaderChunk = Chunk

#Region "OldPrimGroup"
      If GetType(OldPrimGroupChunk).IsAssignableFrom(Chunk2.GetType) Then
        If Not String.Compare(DirectCast(Chunk2, OldPrimGroupChunk).ShaderName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "OldFrameController"
      If Chunk2.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then
        Dim Referrer As OldFrameControllerChunk = Chunk2
        ' A frame controller refers to a shader only when Type2 is "TEX", and then HierarchyName
        ' must equal the shader name. Type2 "TEX" with HierarchyName "glass" against shader
        ' "glass" gives True, while any other Type2 skips to the fallback.
        If (Referrer.Type2 <> "TEX") OrElse Not (String.Compare(Referrer.HierarchyName, Referenced.Name, False) = 0) Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "OldBillboardQuadGroup"
      If Chunk2.IsType(Chunk.Types.OldBillboardQuadGroup, GetType(OldBillboardQuadGroupChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, OldBillboardQuadGroupChunk).Shader, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "OldSpriteEmitterChunk"
      If Chunk2.IsType(Chunk.Types.OldSpriteEmitter, GetType(OldSpriteEmitterChunk)) Then
        If String.Compare(DirectCast(Chunk2, OldSpriteEmitterChunk).ShaderName, Referenced.Name, False) = 0 Then Return True
      End If
#End Region
#End Region

#Region "Skeleton"
    ElseIf GetType(SkeletonChunk).IsAssignableFrom(Chunk.GetType) Then
      ' Skeletons are matched by class, so subclasses of SkeletonChunk take this branch. Skins,
      ' composite drawables and shadow skins refer to them through SkeletonName.
      Dim Referenced As SkeletonChunk = Chunk

#Region "Skin"
      If Chunk2.IsType(Chunk.Types.Skin, GetType(SkinChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, SkinChunk).SkeletonName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region

#Region "CompositeDrawable"
      If GetType(CompositeDrawableChunk).IsAssignableFrom(Chunk2.GetType) Then
        With DirectCast(Chunk2, CompositeDrawableChunk)
          If Not String.Compare(.SkeletonName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
          Return True
        End With
      End If
#End Region

#Region "Shadow Skin"
      If Chunk2.IsType(Chunk.Types.ShadowSkin, GetType(ShadowSkinChunk)) Then
        If String.Compare(DirectCast(Chunk2, ShadowSkinChunk).SkeletonName, Referenced.Name, False) = 0 Then Return True
      End If
#End Region
#End Region

#Region "Sprite"
    ElseIf Chunk.IsType(Chunk.Types.Sprite, GetType(SpriteChunk)) Then
      Dim Referenced As SpriteChunk = Chunk

#Region "FrontendImageResource"
      If Chunk2.IsType(Chunk.Types.FrontendImageResource, GetType(FrontendImageResourceChunk)) Then
        ' Only the file name part of the resource's Filename is compared, so a Filename of
        ' "art\logo.png" matches a sprite named "logo.png" whatever the folder.
        If Not String.Compare(IO.Path.GetFileName(DirectCast(Chunk2, FrontendImageResourceChunk).Filename), Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region
#End Region

#Region "TextureFont"
    ElseIf Chunk.IsType(Chunk.Types.TextureFont, GetType(TextureFontChunk)) Then
      Dim Referenced As TextureFontChunk = Chunk

#Region "FrontendTextStyleResource"
      If Chunk2.IsType(Chunk.Types.FrontendTextStyleResource, GetType(FrontendTextStyleResourceChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, FrontendTextStyleResourceChunk).InventoryName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region
#End Region

#Region "FrontendImageResource"
    ElseIf Chunk.IsType(Chunk.Types.FrontendImageResource, GetType(FrontendImageResourceChunk)) Then
      Dim Referenced As FrontendImageResourceChunk = Chunk

#Region "FrontendMultiSprite"
      ' A multi-sprite references the image resource if any entry in its ImageNames matches.
      If Chunk2.IsType(Chunk.Types.FrontendMultiSprite, GetType(FrontendMultiSpriteChunk)) Then
        With DirectCast(Chunk2, FrontendMultiSpriteChunk)
          For Each Name As String In .ImageNames
            If String.Compare(Name, Referenced.Name, False) = 0 Then Return True
          Next Name
        End With
      End If
#End Region
#End Region

#Region "FrontendTextStyleResource"
    ElseIf Chunk.IsType(Chunk.Types.FrontendTextStyleResource, GetType(FrontendTextStyleResourceChunk)) Then
      Dim Referenced As FrontendTextStyleResourceChunk = Chunk

#Region "FrontendMultiText"
      If Chunk2.IsType(Chunk.Types.FrontendMultiText, GetType(FrontendMultiTextChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, FrontendMultiTextChunk).TextStyleName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region
#End Region

#Region "FrontendPage"
    ElseIf Chunk.IsType(Chunk.Types.FrontendPage, GetType(FrontendPageChunk)) Then
      Dim Referenced As FrontendPageChunk = Chunk

#Region "FrontendScreen"
      If Chunk2.IsType(Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
        With DirectCast(Chunk2, FrontendScreenChunk)
          For Each Name As String In .PageNames
            If String.Compare(Name, Referenced.Name, False) = 0 Then Return True
          Next Name
        End With
      End If
#End Region
#End Region

#Region "Animation"
    ElseIf Chunk.IsType(Chunk.Types.Animation, GetType(AnimationChunk)) Then
      Dim Referenced As AnimationChunk = Chunk

#Region "OldFrameController"
      If Chunk2.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, OldFrameControllerChunk).AnimationName, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region
#End Region

#Region "OldFrameController"
    ElseIf Chunk.IsType(Chunk.Types.OldFrameController, GetType(OldFrameControllerChunk)) Then
      Dim Referenced As OldFrameControllerChunk = Chunk

#Region "MultiControllerTracks"
      If Chunk2.IsType(Chunk.Types.MultiControllerTracks, GetType(MultiControllerTracksChunk)) Then
        With DirectCast(Chunk2, MultiControllerTracksChunk)
          ' Each track's Name is compared, so one MultiControllerTracks chunk can reference
          ' several frame controllers.
          For Each Track As MultiControllerTracksChunk.Track In .Tracks
            If String.Compare(Track.Name, Referenced.Name, False) = 0 Then Return True
          Next Track
        End With
      End If
#End Region
#End Region

#Region "IntersectionLocatorNode"
    ElseIf Chunk.IsType(Chunk.Types.IntersectionLocatorNode, GetType(IntersectionLocatorNodeChunk)) Then
      Dim Referenced As IntersectionLocatorNodeChunk = Chunk

#Region "RoadNode"
      If Chunk2.IsType(Chunk.Types.RoadNode, GetType(RoadNodeChunk)) Then
        With DirectCast(Chunk2, RoadNodeChunk)
          ' A road node references the locator at either end. With Start "A" and End "B", a
          ' locator named "B" fails the first test and passes the second.
          If String.Compare(.StartIntersectionLocatorNode, Referenced.Name, False) = 0 Then Return True
          If Not String.Compare(.EndIntersectionLocatorNode, Referenced.Name, False) = 0 Then GoTo ReturnFalse
          Return True
        End With
      End If
#End Region
#End Region

#Region "CubeShape"
    ElseIf Chunk.IsType(Chunk.Types.CubeShape, GetType(CubeShapeChunk)) Then
      Dim Referenced As CubeShapeChunk = Chunk

#Region "RoadNodeSegment"
      If Chunk2.IsType(Chunk.Types.RoadNodeSegment, GetType(RoadNodeSegmentChunk)) Then
        If Not String.Compare(DirectCast(Chunk2, RoadNodeSegmentChunk).CubeShape, Referenced.Name, False) = 0 Then GoTo ReturnFalse
        Return True
      End If
#End Region
#End Region

#Region "ShadowMesh"
    ElseIf GetType(ShadowMeshChunk).IsAssignableFrom(Chunk.GetType) Then
      Dim Referenced As ShadowMeshChunk = Chunk

#Region "CompositeDrawablePrimitive"
      If Chunk2.IsType(Chunk.Types.CompositeDrawablePrimitive, GetType(CompositeDrawablePrimitiveChunk)) Then
        If String.Compare(DirectCast(Chunk2, CompositeDrawablePrimitiveChunk).Name, Referenced.Name, False) = 0 Then Return True
      End If
#End Region
#End Region
    End If

ReturnFalse:
#Region "NamedChunk"
    ' Reached by every branch that did not return True. A GridCell referrer references any named
    ' chunk whose name appears among its Entities.
    If TypeOf Chunk Is NamedChunk Then
      Dim Referenced As NamedChunk = Chunk

#Region "Grid Cell Entity"
      If Chunk2.IsType(Chunk.Types.GridCell, GetType(GridCellChunk)) Then
        With DirectCast(Chunk2, GridCellChunk)
          For Each Entity As GridCellChunk.Entity In .Entities
            ' Unlike the comparisons above, this one is ordinal, and it is also case-sensitive.
            If String.Equals(Entity.Name, Referenced.Name, StringComparison.Ordinal) Then Return True
          Next Entity
        End With
      End If
#End Region
    End If
#End Region

    Return False
  End Function

  ''' <summary>
  ''' Resolves Name to the nearest earlier chunk of type T whose type identifier is in Identifiers.
  ''' At each level it scans the siblings that precede the current chunk, stopping at the chunk
  ''' itself, then moves up to the parent. A match earlier in the same parent therefore wins over
  ''' one among an ancestor's siblings. Descendants of earlier siblings are not examined, and
  ''' Nothing is returned when no match is found.
  ''' </summary>
  Public Shared Function GetReferencedChunk(Of T As NamedChunk)(ByVal Chunk As Chunk, ByVal Identifiers() As Chunk.Types, ByVal Name As String) As T
    If Chunk IsNot Nothing Then
      While Chunk.ParentChunk IsNot Nothing
        For Each Chunk2 As Chunk In Chunk.ParentChunk.Children
          ' Only chunks before the current one at this level are candidates.
          If Chunk2 Is Chunk Then
            Exit For
          ElseIf Identifiers.Contains(Chunk2.Type) AndAlso GetType(T).IsAssignableFrom(Chunk2.GetType) Then
            With DirectCast(Chunk2, T)
              If .Name = Name Then Return DirectCast(Chunk2, T)
            End With
          End If
        Next Chunk2
        ' When the loop ends, Chunk is the file's root, whose File.Tag gives its position in
        ' LoadedFiles.
        Chunk = Chunk.ParentChunk
      End While
    End If

    ' Files loaded before the current one are searched next, from the nearest backward and only at
    ' root level. A Nothing start chunk begins from Count, so all loaded files are searched from
    ' last to first. If the file's tag is not in LoadedFiles, IndexOf gives -1 and no other file
    ' is searched.
    Dim Index As Integer = If(Chunk IsNot Nothing, My.Forms.MainWindow.LoadedFiles.IndexOf(CType(Chunk.File.Tag, MainWindow.LoadedFile)), My.Forms.MainWindow.LoadedFiles.Count)
    While Index > 0
      Index -= 1
      For Each Chunk2 As Chunk In My.Forms.MainWindow.LoadedFiles(Index).File.RootChunk.Children
        If Identifiers.Contains(Chunk2.Type) AndAlso GetType(T).IsAssignableFrom(Chunk2.GetType) Then
          With DirectCast(Chunk2, T)
            If .Name = Name Then Return DirectCast(Chunk2, T)
          End With
        End If
      Next Chunk2
    End While
    Return Nothing
  End Function
  ''' <summary>
  ''' Collects every chunk of type T with an identifier in Identifiers that a reference from Chunk
  ''' could name, in the same search order as GetReferencedChunk. Only the first chunk found for
  ''' each name is kept, so a nearer chunk shadows a farther one of the same name. Names receives
  ''' the kept names in the same order as the returned array.
  ''' </summary>
  Public Shared Function GetReferenceableChunks(Of T As NamedChunk)(ByVal Chunk As Chunk, ByVal Identifiers() As Chunk.Types, ByRef Names() As String, ByVal IncludeOtherFiles As Boolean) As T()
    Dim Chunks As New List(Of T)
    Dim _Names As New List(Of String)

    If Chunk IsNot Nothing Then
      While Chunk.ParentChunk IsNot Nothing
        For Each Chunk2 As Chunk In Chunk.ParentChunk.Children
          If Chunk2 Is Chunk Then
            Exit For
          ElseIf Identifiers.Contains(Chunk2.Type) AndAlso GetType(T).IsAssignableFrom(Chunk2.GetType) Then
            With DirectCast(Chunk2, T)
              ' Membership is tested with List.Contains, so names differing only in case count as
              ' different.
              If Not _Names.Contains(.Name) Then Chunks.Add(DirectCast(Chunk2, T)) : _Names.Add(.Name)
            End With
          End If
        Next Chunk2
        Chunk = Chunk.ParentChunk
      End While
    End If

    ' When False, only the current file's earlier chunks are listed. With a Nothing start chunk
    ' and False, both lists come back empty.
    If IncludeOtherFiles Then
      Dim Index As Integer = If(Chunk IsNot Nothing, My.Forms.MainWindow.LoadedFiles.IndexOf(CType(Chunk.File.Tag, MainWindow.LoadedFile)), My.Forms.MainWindow.LoadedFiles.Count)
      While Index > 0
        Index -= 1
        For Each Chunk2 As Chunk In My.Forms.MainWindow.LoadedFiles(Index).File.RootChunk.Children
          If Identifiers.Contains(Chunk2.Type) AndAlso GetType(T).IsAssignableFrom(Chunk2.GetType) Then
            With DirectCast(Chunk2, T)
              If Not _Names.Contains(.Name) Then Chunks.Add(DirectCast(Chunk2, T)) : _Names.Add(.Name)
            End With
          End If
        Next Chunk2
      End While
    End If

    Names = _Names.ToArray
    Return Chunks.ToArray
  End Function
End Class
