' Shows an image chunk's bitmap in a draggable, scrollable panel and keeps it current as the image
' changes. LoadChunk stores the chunk and calls UpdateData, which fetches the bitmap, checks
' whether the chunk sits inside a texture font, and sets the panel's Dark flag and image. Change
' notifications for the loaded chunk redraw at once, except between OnBeginUpdate and OnEndUpdate,
' when they only set ImageChanged and OnEndUpdate redraws once. If a redraw finds no bitmap, the
' host is told this editor is unavailable.
Imports DalnoZo.Radical.Pure3D

Partial Friend Class ImageChunkViewer
    Inherits System.Windows.Forms.UserControl
    Implements MainWindow.IChunkEditor, MainWindow.IImageListener, MainWindow.IUpdateListener

    Public LoadedChunk As IImageChunk = Nothing
    Public ChunkEditorHost As MainWindow.IChunkEditorHost
    ''' <summary>
    ''' Set by a change that arrives while Updating is True, so OnEndUpdate knows to redraw.
    ''' </summary>
    Public ImageChanged As Boolean = False
    Public Updating As Boolean = False

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub Output(ByVal Text As String)
        Util.DebugOutput("Image Viewer", Text)
    End Sub

    Public Overrides Function ToString() As String
        Return "Image Viewer"
    End Function

    Public Function IsAvailable(ByVal Chunk As Chunk) As Boolean _
        Implements MainWindow.IChunkEditor.IsAvailable

        If Chunk Is Nothing Then Return False

        ' Accepts any chunk whose runtime type implements IImageChunk, not just one exact type.
        If GetType(IImageChunk).IsAssignableFrom(Chunk.GetType) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Needs LoadedChunk set; when GetBitmap returns Nothing it returns False and leaves the panel
    ''' showing its previous image.
    ''' </summary>
    Public Function UpdateData() As Boolean
        Dim NewImage As System.Drawing.Bitmap = LoadedChunk.GetBitmap

        If NewImage Is Nothing Then Return False
        ' Determine if image is inside a font

        Dim ContainedWithinFont As Boolean

        Dim ImageBaseChunk As Pure3D.Chunk = CType(LoadedChunk, Pure3D.Chunk)

        ' The font ancestor sits at a depth that depends on the chunk type: the parent for
        ' Texture, the grandparent for Image, the great-grandparent for ImageData. Each level is
        ' checked for Nothing before its own parent is read.
        If ImageBaseChunk.Type = Chunk.Types.Texture AndAlso _
            Not ImageBaseChunk.ParentChunk Is Nothing AndAlso _
            ImageBaseChunk.ParentChunk.Type = Pure3D.Chunk.Types.TextureFont Then
            ContainedWithinFont = True
        ElseIf ImageBaseChunk.Type = Chunk.Types.Image AndAlso _
            Not ImageBaseChunk.ParentChunk Is Nothing AndAlso _
            Not ImageBaseChunk.ParentChunk.ParentChunk Is Nothing AndAlso _
            ImageBaseChunk.ParentChunk.ParentChunk.Type = Pure3D.Chunk.Types.TextureFont Then
            ContainedWithinFont = True
        ElseIf ImageBaseChunk.Type = Chunk.Types.ImageData AndAlso _
            Not ImageBaseChunk.ParentChunk Is Nothing AndAlso _
            Not ImageBaseChunk.ParentChunk.ParentChunk Is Nothing AndAlso _
            Not ImageBaseChunk.ParentChunk.ParentChunk.ParentChunk Is Nothing AndAlso _
            ImageBaseChunk.ParentChunk.ParentChunk.ParentChunk.Type = Pure3D.Chunk.Types.TextureFont Then
            ContainedWithinFont = True
        Else
            ContainedWithinFont = False
        End If

        ' Images inside a texture font are shown with the panel's Dark setting.
        DraggableScrollableImagePanel1.Dark = ContainedWithinFont
        DraggableScrollableImagePanel1.Image = NewImage

        Return True
    End Function

    Public Function LoadChunk(ByVal Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        LoadedChunk = CType(Chunk, IImageChunk)

        Return UpdateData()
    End Function

    Public Sub Save() Implements MainWindow.IChunkEditor.Save

    End Sub

    Public Sub OnImageChanged()
        If Updating Then
            ImageChanged = True
            Exit Sub
        End If

        Output("Loaded image changed.")

        If Not UpdateData() Then
            ChunkEditorHost.OnEditorBecomeUnavailable(Me)
        End If
    End Sub

    Public Sub OnImageChanged(ByVal Chunk As IImageChunk) _
        Implements MainWindow.IImageListener.OnImageChanged

        ' Compares by reference, so notifications about any other image chunk are ignored.
        If Chunk Is LoadedChunk Then OnImageChanged()
    End Sub

    Public Sub OnBecomeCurrent() _
        Implements MainWindow.IChunkEditor.OnBecomeCurrent

    End Sub

    Public Sub OnBecomeNotCurrent() _
        Implements MainWindow.IChunkEditor.OnBecomeNotCurrent

    End Sub

    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Public Function NeedsBorder() As Boolean _
        Implements MainWindow.IChunkEditor.NeedsBorder
        Return True
    End Function

    Public Sub OnBeginUpdate() _
        Implements MainWindow.IUpdateListener.OnBeginUpdate

        ' Clearing the flag here means only changes made during this update are replayed.
        ImageChanged = False
        Updating = True
    End Sub

    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        Updating = False

        ' However many changes arrived during the update, this redraws at most once.
        If ImageChanged Then
            OnImageChanged()
        End If
    End Sub
End Class
