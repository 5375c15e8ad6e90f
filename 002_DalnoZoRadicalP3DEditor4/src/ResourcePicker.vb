' Provides a user control that lists, in ComboBox1, the names of chunks of the chosen types that
' Chunk can reference, with Button1 selecting the named chunk's node in the main tree. The list is
' rebuilt lazily. Every request sets ItemsChanged, but the rebuild runs only while the picker is
' current, enabled and outside a batch update. OnEndUpdate, OnBecomeCurrent and EnabledChanged
' then catch up through EnsureItemsUpdated. Chunk and file listener callbacks request a rebuild
' when listed types or loaded files change.
Imports System.ComponentModel

Friend Class ResourcePicker
    Implements Pure3D.IChunkListener
    Implements MainWindow.IFileListener
    Implements MainWindow.IUpdateListener

    ''' <summary>
    ''' Starts empty, so the chunk listener callbacks match nothing until types are assigned.
    ''' </summary>
    Private _Identifiers() As Pure3D.Chunk.Types = {}
    Private _Chunk As Pure3D.Chunk = Nothing
    Private _IncludeOtherFiles As Boolean = True

    Public Property Identifiers() As Pure3D.Chunk.Types()
        Get
            Return _Identifiers
        End Get
        Set(ByVal value() As Pure3D.Chunk.Types)
            ' Each setter requests a rebuild, so setting all three properties while current can
            ' rebuild the list three times.
            _Identifiers = value
            UpdateItems()
        End Set
    End Property

    Public Property Chunk() As Pure3D.Chunk
        Get
            Return _Chunk
        End Get
        Set(ByVal value As Pure3D.Chunk)
            _Chunk = value
            UpdateItems()
        End Set
    End Property

    Public Property IncludeOtherFiles() As Boolean
        Get
            Return _IncludeOtherFiles
        End Get
        Set(ByVal value As Boolean)
            _IncludeOtherFiles = value
            UpdateItems()
        End Set
    End Property

    ''' <summary>
    ''' Starts False, so no list is built until OnBecomeCurrent runs.
    ''' </summary>
    Private Current As Boolean = False
    Private ItemsChanged As Boolean = False

    Private Function IsUpdatingNotCurrentOrDisabled() As Boolean
        If Me.Updating Then Return True
        If Not Me.Current Then Return True
        If Not Me.Enabled Then Return True
        Return False
    End Function

    Public Sub UpdateItems()
        If Me.DesignMode Then Exit Sub

        Me.ItemsChanged = True

        ' ItemsChanged is set before this guard so a deferred request is remembered. It is cleared
        ' only after a completed rebuild.
        If Me.IsUpdatingNotCurrentOrDisabled Then Exit Sub

        Me.ComboBox1.Items.Clear()

        Dim Names() As String = Nothing
        ' Names starts as Nothing and is handed straight to AddRange, so this call must fill it.
        References.GetReferenceableChunks(Of Pure3D.NamedChunk)( _
            Me._Chunk, Me._Identifiers, _
            Names, Me.IncludeOtherFiles)

        Me.ComboBox1.Items.AddRange(Names)

        Me.ItemsChanged = False
    End Sub

    Public Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
        ' Additions made while children are being read are skipped. Only chunks of a listed type
        ' trigger a refresh.
        If Reason <> Pure3D.ChangeReasons.ReadChildren AndAlso Me._Identifiers.Contains(Chunk.Type) Then
            Me.UpdateItems()
        End If
    End Sub

    Public Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged

    End Sub

    Public Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated

    End Sub

    Public Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
        ' Unlike additions and renames, removals of a listed type refresh for every reason.
        If Me._Identifiers.Contains(Chunk.Type) Then
            Me.UpdateItems()
        End If
    End Sub

    Public Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
        ' Renames during Load are ignored, and others refresh because the listed names change.
        If Reason <> Pure3D.ChangeReasons.Load AndAlso Me._Identifiers.Contains(Chunk.Type) Then
            Me.UpdateItems()
        End If
    End Sub

    Public Sub LoadedFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.LoadedFiles
        ' Loading or unloading files changes which chunks can be referenced, mainly when
        ' IncludeOtherFiles is True.
        Me.UpdateItems()
    End Sub

    Public Sub UnloadFiles(ByVal Files() As MainWindow.LoadedFile) Implements MainWindow.IFileListener.UnloadFiles
        Me.UpdateItems()
    End Sub

    Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As System.Windows.Forms.BoundsSpecified)
        ' The requested height is ignored and replaced by Button1.Bottom, so the control always
        ' ends at its button's lower edge.
        MyBase.SetBoundsCore(x, y, width, Me.Button1.Bottom, specified)
    End Sub

#Region " Editing Wrapper "
    ''' <summary>
    ''' This shadows the base event so that edits in ComboBox1 surface as this control's
    ''' TextChanged, raised from ComboBox1_TextChanged.
    ''' </summary>
    <Browsable(True)> Public Shadows Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)

    <EditorBrowsable(EditorBrowsableState.Always)> <Browsable(True)> <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> <Bindable(True)> Public Overrides Property Text() As String
        Get
            Return Me.ComboBox1.Text
        End Get
        Set(ByVal Value As String)
            Me.ComboBox1.Text = Value
        End Set
    End Property


#End Region

    Private Sub ComboBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.TextChanged
        RaiseEvent TextChanged(Me, New EventArgs)

        Dim Chunk As Pure3D.NamedChunk = Me.GetReferencedChunk
        ' The button is enabled only if the typed text resolves to a chunk, that chunk's file (its
        ' Tag as a LoadedFile) is among the listed files, and the chunk is visible. For example, a
        ' matching name in an unlisted file leaves the button disabled.
        Me.Button1.Enabled = (Chunk IsNot Nothing _
            AndAlso MainWindow.ListedFiles.Contains(CType(Chunk.File.Tag, DalnoZo.Radical.P3DEditor4.MainWindow.LoadedFile)) _
            AndAlso MainWindow.IsChunkVisible(Chunk))
    End Sub

    Public Function GetReferencedChunk() As Pure3D.NamedChunk
        ' The text is resolved against the same Chunk and Identifiers that fill the list.
        Return References.GetReferencedChunk(Of Pure3D.NamedChunk)( _
            Me.Chunk, Me.Identifiers, Me.ComboBox1.Text)
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Chunk As Pure3D.NamedChunk = Me.GetReferencedChunk
        ' This navigates by selecting the tree node stored in the chunk's ChunkTag.
        MainWindow.TreeView1.SelectedNode = CType(Chunk.Tag, DalnoZo.Radical.P3DEditor4.MainWindow.ChunkTag).Node
    End Sub

    Private Sub EnsureItemsUpdated()
        If Me.IsUpdatingNotCurrentOrDisabled Then Exit Sub

        ' The rebuild runs only if a change was requested while rebuilding was deferred.
        If Me.ItemsChanged Then Me.UpdateItems()
    End Sub

    Private Updating As Boolean = False

    Public Sub OnBeginUpdate() Implements MainWindow.IUpdateListener.OnBeginUpdate
        Me.Updating = True
    End Sub

    Public Sub OnEndUpdate() Implements MainWindow.IUpdateListener.OnEndUpdate
        ' Updating must be cleared first, or the guard inside EnsureItemsUpdated would skip the
        ' catch-up.
        Me.Updating = False
        Me.EnsureItemsUpdated()
    End Sub

    Public Sub OnBecomeCurrent()
        Me.Current = True
        Me.EnsureItemsUpdated()
    End Sub

    Public Sub OnBecomeNotCurrent()
        ' The current items stay as they are, and later change requests are only flagged.
        Me.Current = False
    End Sub

    Private Sub ResourcePicker_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        ' Re-enabling applies pending changes, while disabling stops at the guard.
        Me.EnsureItemsUpdated()
    End Sub
End Class
