' Provides two menu tools: one exports a chunk tree to a Pure3D XML file and one imports such a
' file into the open document. A shared abstract base supplies the common ITool answers:
' available, never ticked, enabled, with no shortcut and no key handling. Each tool supplies only
' its name and click action. Both tools take a default file name from the loaded file's path for
' the root chunk, or from a named chunk's name, before showing the dialog through
' ShowFileDialogue. Import reads the file, picks a target from the chosen sub-item, adds the
' chunks while MainWindow.Pasting is raised, and then updates the tree view.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.P3DEditor4.MainWindow
Friend MustInherit Class P3DXMLTool
	Implements ITool
	Public Overridable Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
		Return True
	End Function
	Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
		Return ToolType.P3DXML
	End Function
	Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
		Return Nothing
	End Function
	Public Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown
	End Sub
	Public Function IsTicked(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
		Return False
	End Function
	Public MustOverride Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String Implements ITool.GetName
	Public MustOverride Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer) Implements ITool.OnClick
	''' <summary>
	''' Nothing means the tool has no sub-items; Import overrides this, and its OnClick reads
	''' SubItemIndex in the order of those names.
	''' </summary>
	Public Overridable Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String() Implements ITool.GetSubItemNames
		Return Nothing
	End Function
	Public Function IsEnabled(ByVal SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
		Return True
	End Function
End Class
Friend Class ExportP3DXMLTool : Inherits P3DXMLTool
	Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
		Return "Export Pure3D XML..."
	End Function
	Public Overrides Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean
		If Not MyBase.IsAvailable(InContextMenu, Chunk2) Then Return False

		Return True
	End Function
	Public Overrides Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer)
		Using d As New SaveFileDialog
			' For the root chunk the default name is the loaded file's name with its extension
			' replaced, so "level.p3d" becomes "level.p3dxml". A root with no path gets no default
			' name.
			If Chunk2.Type = Pure3D.Chunk.Types.Root Then
				If DirectCast(Chunk2.File.Tag, LoadedFile).Path IsNot Nothing Then
					d.FileName = IO.Path.GetFileNameWithoutExtension(DirectCast(Chunk2.File.Tag, LoadedFile).Path) + ".p3dxml"
				End If
			ElseIf TypeOf Chunk2 Is NamedChunk Then
				' Other named chunks suggest their own name; an unnamed non-root chunk gets no
				' default.
				d.FileName = DirectCast(Chunk2, NamedChunk).Name + ".p3dxml"
			End If
			d.DefaultExt = "p3dxml"
			d.Filter = "Meldara' Pure3D Editor Pure3D XML File (*.p3dxml)|*.p3dxml"
			d.RestoreDirectory = True
			' The file is written only on OK, so cancelling writes nothing.
			If ShowFileDialogue(d, Nothing) = DialogResult.OK Then
				P3DXML.Export.Write(Chunk2, d.FileName, XMLDefaultEditorVersion, True, Nothing)
			End If
		End Using
	End Sub
End Class
Friend Class ImportP3DXMLTool : Inherits P3DXMLTool
	Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
		Return "Import Pure3D XML"
	End Function
	Public Overrides Function IsAvailable(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As Boolean
		If Not MyBase.IsAvailable(InContextMenu, Chunk2) Then Return False

		Return True
	End Function
	Public Overrides Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer)
		Using d As New OpenFileDialog
			If Chunk2.Type = Pure3D.Chunk.Types.Root Then
				If DirectCast(Chunk2.File.Tag, LoadedFile).Path IsNot Nothing Then
					d.FileName = IO.Path.GetFileNameWithoutExtension(DirectCast(Chunk2.File.Tag, LoadedFile).Path) + ".p3dxml"
				End If
			ElseIf TypeOf Chunk2 Is NamedChunk Then
				d.FileName = DirectCast(Chunk2, NamedChunk).Name + ".p3dxml"
			End If
			d.DefaultExt = "p3dxml"
			d.RestoreDirectory = True
			d.Filter = "Meldara' Pure3D Editor Pure3D XML Files (*.p3dxml)|*.p3dxml|All Files (*.*)|*.*"
			If ShowFileDialogue(d, Nothing) = DialogResult.OK Then
				Dim Imported() As Pure3D.Chunk
				Try
					' Reading happens before the tree is touched, so an unreadable file shows its
					' message and returns with the document unchanged.
					Imported = P3DXML.Import.Read(d.FileName, Chunk2.File, Nothing, False, Nothing)
				Catch ex As Exception
					TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
					Exit Sub
				End Try
				Dim OutputTo As Pure3D.Chunk
				Dim OutputIndex As Integer
				Dim Replaced As Boolean
				' With a parent the sub-items are Before (0), Inside (1) and Replace (2). Before
				' inserts at Chunk2's own index in its parent, placing the imported chunks ahead
				' of it.
				If Chunk2.ParentChunk IsNot Nothing AndAlso SubItemIndex = 0 Then
					OutputTo = Chunk2.ParentChunk
					OutputIndex = Chunk2.ParentChunk.Children.IndexOf(Chunk2)
					Replaced = False
				Else
					Select Case SubItemIndex
						' The case value shifts with the parent: without one, index 0 means
						' Inside/Append, and with one, index 1 means Inside. Either way Chunk2 is
						' the target, with index -1 instead of a position.
						Case 0 + If(Chunk2.ParentChunk Is Nothing, 0, 1)
							OutputTo = Chunk2
							OutputIndex = -1
							Replaced = False
						Case Else
							If Chunk2.ParentChunk IsNot Nothing Then
								OutputTo = Chunk2.ParentChunk
								' The index is taken before Chunk2 is removed, so the imported
								' chunks go into the slot it held.
								OutputIndex = Chunk2.ParentChunk.Children.IndexOf(Chunk2)
								Replaced = True
								Chunk2.Remove(Pure3D.ChangeReasons.Delete)
							Else
								' Replacing at the root removes the children last to first until
								' none remain, and keeps the root itself as the target.
								While Chunk2.Children.Count > 0
									Chunk2.Children(Chunk2.Children.Count - 1).Remove(Pure3D.ChangeReasons.Delete)
								End While
								OutputTo = Chunk2
								OutputIndex = -1
								Replaced = False
							End If
					End Select
				End If
				' Finally lowers the counter again even if Add throws, so it returns to its
				' earlier value.
				MainWindow.Pasting += 1
				Try
					P3DXML.Import.Add(Imported, OutputTo, OutputIndex, False)
				Finally
					MainWindow.Pasting -= 1
				End Try
				' After a replace, the first imported node becomes selected; otherwise it is only
				' scrolled into view. An empty import just expands the target node.
				If Imported.Count > 0 Then
					If Replaced Then
						MainWindow.TreeView1.SelectedNode = DirectCast(Imported(0).Tag, ChunkTag).Node
					Else
						DirectCast(Imported(0).Tag, ChunkTag).Node.EnsureVisible()
					End If
				Else
					DirectCast(OutputTo.Tag, ChunkTag).Node.Expand()
				End If
			End If
		End Using
	End Sub
	Public Overrides Function GetSubItemNames(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String()
		If Chunk2.ParentChunk IsNot Nothing Then
			Return New String() {"Before...", "Inside...", "Replace..."}
		Else
			' The root has no Before option, so only two names are returned. Context-menu and
			' main-menu wording differ, but the indices match.
			Return New String() {If(InContextMenu, "Inside...", "Append..."), If(InContextMenu, "Replace Children...", "Replace Chunks...")}
		End If
	End Function
End Class
