' Provides an editor panel for a texture font chunk. It shows four font metrics in numeric boxes,
' lists the glyphs of the font's glyph-list child, and previews the selected glyph cut out of the
' font's texture bitmaps. LoadChunk stores the chunk, and UpdateData finds the glyph list,
' rebuilds the bitmaps and refreshes the controls. The listener callbacks rerun UpdateData when
' the font, its glyph list or one of its textures changes, and they tell the host the editor is
' unavailable if the glyph list is gone. UpdateLock is held while the editor fills its own
' controls or raises its own change notification, so the resulting callbacks return early instead
' of looping.
Imports DalnoZo.Radical.Pure3D

Friend Class TextureFontChunkEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener
    Implements MainWindow.IImageListener

    Public LoadedChunk As TextureFontChunk = Nothing
    Public TextureGlyphListChunk As TextureGlyphListChunk
    ''' <summary>
    ''' Holds one decoded bitmap per texture child, in child order, and glyph texture numbers index
    ''' into it. The editor owns these bitmaps and disposes them on reload and unload.
    ''' </summary>
    Public Textures As New List(Of Bitmap)
    Public UpdateLock As New UpdateLock(0)
    Public ChunkEditorHost As MainWindow.IChunkEditorHost

    Public Overrides Function ToString() As String
        Return "Texture Font Editor"
    End Function

#Region " Event handlers "
    Public Sub UpdateSelectedFont()
        ' Setting the boxes raises their ValueChanged handlers, and holding the lock keeps those
        ' handlers from writing the same values back into the chunk.
        UpdateLock.Lock()
        Try
            NumericTextBox1.Value = LoadedChunk.FontSize
            NumericTextBox2.Value = LoadedChunk.FontWidth
            NumericTextBox3.Value = LoadedChunk.FontHeight
            NumericTextBox4.Value = LoadedChunk.FontBaseLine
        Finally
            UpdateLock.Unlock()
        End Try

        ListBox2.Items.Clear()
        ' Adds one entry per glyph, in the dictionary's enumeration order. Control characters show
        ' only their hex code, so code 65 gives "A (0x41)" and code 10 gives " (0xA)".
        For Each Key As KeyValuePair(Of Integer, TextureGlyphListChunk.Glyph) In TextureGlyphListChunk.Glyphs
            Dim Character As Char = ChrW( Key.Value.Code )
            ListBox2.Items.Add(If( Char.IsControl( Character ), "", Character ) & " (0x" & Hex(Key.Value.Code) & ")")
        Next
        UpdateSelectedCharacter()
    End Sub

    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBox2.SelectedIndexChanged
        UpdateSelectedCharacter()
    End Sub

    Public Sub UpdateSelectedCharacter()
        UpdateCharacterPreview()
    End Sub

    Private Sub UpdateCharacterPreview()
        If ListBox2.SelectedIndex <> -1 Then
            ' Maps the list position to the glyph with the same position in Glyphs.Values. This
            ' works only because the list was filled from the same collection in the same order.
            Dim Glyph As TextureGlyphListChunk.Glyph = TextureGlyphListChunk.Glyphs.Values(ListBox2.SelectedIndex)

            ' Clears the top bit of TextureNum before indexing, so &H80000001 selects texture 1.
            Dim T As Bitmap = Textures( CInt( Glyph.TextureNum And &H7FFFFFFFUL ) )

            Dim B As Bitmap 
            ' The preview is Advance pixels wide and FontHeight pixels high. A non-positive
            ' advance, or a failing Bitmap constructor, leaves B as Nothing, and the preview is
            ' then hidden.
            If Glyph.Advance > 0 Then
                Try
                    B = New Bitmap(CInt(Glyph.Advance), CInt(LoadedChunk.FontHeight))
                Catch Ex As Exception
                    B = Nothing
                End Try
            Else
                B = Nothing
            End If

            If B IsNot Nothing Then

                Using G As Graphics = Graphics.FromImage(B)
                    ' Paints the left and right bearings red, the glyph cell black, and the
                    ' baseline aqua. The baseline draw sits in its own Try so that a failure there
                    ' does not stop the glyph from being drawn.
                    G.FillRectangle( Brushes.Red, New RectangleF(0, 0, Glyph.LeftBearing, LoadedChunk.FontHeight) )
                    G.FillRectangle( Brushes.Red, New RectangleF(Glyph.LeftBearing + Glyph.Width, 0, Glyph.RightBearing, LoadedChunk.FontHeight) )
                    G.FillRectangle( Brushes.Black, New RectangleF(Glyph.LeftBearing, 0, Glyph.Width, LoadedChunk.FontHeight) )

                    Try
                        G.DrawLine( Pens.Aqua, New PointF(0, LoadedChunk.FontBaseLine), New PointF(Glyph.Advance, LoadedChunk.FontBaseLine) )
                    Catch Ex As Exception

                    End Try

                    ' Glyph corners are fractions of the texture with Y counted from the bottom,
                    ' so Y is flipped. For a texture 256 pixels high, BottomLeft.Y 0.25 gives 192
                    ' and TopRight.Y 0.5 gives 128, so the source rectangle starts at 128 and is
                    ' 64 pixels tall.
                    Dim P1 As New PointF(Glyph.BottomLeft.X * T.Width, (1 - Glyph.BottomLeft.Y) * T.Height)
                    Dim P2 As New PointF(Glyph.TopRight.X * T.Width, (1 - Glyph.TopRight.Y) * T.Height)
                    Dim Src As New RectangleF(P1.X, P2.Y, P2.X - P1.X, P1.Y - P2.Y)

                    ' Stretches the source region into the glyph cell, which is Width wide and the
                    ' full font height tall.
                    G.DrawImage(T, New RectangleF(Glyph.LeftBearing, 0, Glyph.Width, LoadedChunk.FontHeight), Src, GraphicsUnit.Pixel)
                End Using

            End If

            PictureBox1.Visible = ( B IsNot Nothing )
            If B IsNot Nothing Then
                ' Disposes the previous image only when a new one replaces it. When the preview is
                ' hidden, the old image stays assigned.
                If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
                PictureBox1.Image = B
            End If
        Else
            PictureBox1.Visible = False
        End If
    End Sub
#End Region

#Region "IChunkEditor"
    ''' <summary>
    ''' The editor offers itself only for a texture font chunk that has a glyph-list child, since
    ''' the preview needs that child.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then
            Return False
        End If

        If Not Chunk.IsType(Pure3D.Chunk.Types.TextureFont, GetType(TextureFontChunk)) Then
            Return False
        End If

        If Chunk.GetChildOfType(Of TextureGlyphListChunk)(Pure3D.Chunk.Types.TextureGlyphList, False) Is Nothing Then
            Return False
        End If

        Return True
    End Function

    Public Function UpdateData() As Boolean 
        ' Returns False before touching Textures when the glyph list is missing. Callers then
        ' report the editor unavailable.
        TextureGlyphListChunk = LoadedChunk.GetChildOfType(Of TextureGlyphListChunk)(Pure3D.Chunk.Types.TextureGlyphList, False) 
        If TextureGlyphListChunk Is Nothing Then
            Return False
        End If

        ' Disposes the old bitmaps before decoding fresh ones, so that repeated reloads do not
        ' pile up undisposed images.
        For Each T As Bitmap In Textures
            T.Dispose()
        Next
        Textures.Clear()
        For Each TC As TextureChunk In LoadedChunk.GetChildrenOfType(Of TextureChunk)( Chunk.Types.Texture, False )
            Textures.Add(TC.GetBitmap())
        Next

        UpdateSelectedFont()
        Return True
    End Function

    Public Function LoadChunk(ByVal Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = Chunk
        Return UpdateData()
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save
        NumericTextBox1.UpdateValue(False)
        NumericTextBox2.UpdateValue(False)
        NumericTextBox3.UpdateValue(False)
        NumericTextBox4.UpdateValue(False)
    End Sub

    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
        For Each T As Bitmap In Textures
            T.Dispose()
        Next
        Textures.Clear()
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function
#End Region

#Region "IChunkListener"
    Public Sub OnChunkAdded(ByVal Chunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
        ' A held lock means the change came from this editor's own edit, so no reload is needed.
        If UpdateLock.IsLocked Then
            Return
        End If

        ' Only a glyph list added directly under the loaded font triggers a reload.
        If Chunk.IsType(Pure3D.Chunk.Types.TextureGlyphList, GetType(TextureGlyphListChunk)) AndAlso Chunk.ParentChunk Is LoadedChunk Then
            If Not UpdateData() Then
                ChunkEditorHost.OnEditorBecomeUnavailable(Me)
            End If
        End If
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Chunk, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        If UpdateLock.IsLocked Then
            Return
        End If

        ' A change to the font itself or to its direct glyph-list child reloads everything.
        If Chunk Is LoadedChunk Then
            If Not UpdateData() Then
                ChunkEditorHost.OnEditorBecomeUnavailable(Me)
            End If
        ElseIf Chunk.IsType(Pure3D.Chunk.Types.TextureGlyphList, GetType(TextureGlyphListChunk)) AndAlso Chunk.ParentChunk Is LoadedChunk Then
            If Not UpdateData() Then
                ChunkEditorHost.OnEditorBecomeUnavailable(Me)
            End If
        End If
    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Chunk) Implements IChunkListener.OnChunkCreated
    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Chunk, ByVal ParentChunk As Chunk, ByVal Index As Integer,
                              ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
        If UpdateLock.IsLocked Then
            Return
        End If

        ' The parent is taken from the ParentChunk argument rather than from the removed chunk. A
        ' failed reload here is the usual way the editor becomes unavailable.
        If Chunk.IsType(Pure3D.Chunk.Types.TextureGlyphList, GetType(TextureGlyphListChunk)) AndAlso ParentChunk Is LoadedChunk Then
            If Not UpdateData() Then
                ChunkEditorHost.OnEditorBecomeUnavailable(Me)
            End If
        End If
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Chunk, ByVal OldName As String,
                              ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
    End Sub
#End Region

#Region "Change handlers"
    Private Sub NumericTextBox1_ValueChanged( sender As NumericTextBox ) Handles NumericTextBox1.ValueChanged
        If UpdateLock.IsLocked OrElse LoadedChunk Is Nothing Then
            Return
        End If

        ' Writes the value first, then raises the change notification under the lock, so this
        ' editor's own OnChunkChanged returns early instead of rebuilding the controls mid-edit.
        LoadedChunk.FontSize = CType( NumericTextBox1.Value, Single )
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub NumericTextBox2_ValueChanged( sender As NumericTextBox ) Handles NumericTextBox2.ValueChanged
        If UpdateLock.IsLocked OrElse LoadedChunk Is Nothing Then
            Return
        End If

        LoadedChunk.FontWidth = CType( NumericTextBox2.Value, Single )
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub NumericTextBox3_ValueChange( ByVal sender As NumericTextBox, ByRef Value As Decimal, ByRef Cancel As Boolean ) Handles NumericTextBox3.ValueChange
        ' Cancels zero or negative heights, because FontHeight becomes the preview bitmap's
        ' height.
        If Value <= 0 Then
            Cancel = True
        End If
    End Sub

    Private Sub NumericTextBox3_ValueChanged( sender As NumericTextBox ) Handles NumericTextBox3.ValueChanged
        If UpdateLock.IsLocked OrElse LoadedChunk Is Nothing Then
            Return
        End If

        LoadedChunk.FontHeight = CType( NumericTextBox3.Value, Single )
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try

        ' Height and baseline change the preview drawing, so it is redrawn here. The size and
        ' width handlers do not redraw.
        UpdateCharacterPreview()
    End Sub

    Private Sub NumericTextBox4_ValueChanged( sender As NumericTextBox ) Handles NumericTextBox4.ValueChanged
        If UpdateLock.IsLocked OrElse LoadedChunk Is Nothing Then
            Return
        End If

        LoadedChunk.FontBaseLine = CType( NumericTextBox4.Value, Single )
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try

        UpdateCharacterPreview()
    End Sub
#End Region

    Public Sub OnImageChanged( Chunk As IImageChunk ) Implements MainWindow.IImageListener.OnImageChanged
        If UpdateLock.IsLocked Then
            Return
        End If

        ' A change to a texture under the loaded font reloads all bitmaps, not just the changed
        ' one.
        If CType( Chunk, Pure3D.Chunk ).IsType(Pure3D.Chunk.Types.Texture, GetType(TextureChunk)) AndAlso CType( Chunk, TextureChunk ).ParentChunk Is LoadedChunk Then
            If Not UpdateData() Then
                ChunkEditorHost.OnEditorBecomeUnavailable(Me)
            End If
        End If
    End Sub
End Class
