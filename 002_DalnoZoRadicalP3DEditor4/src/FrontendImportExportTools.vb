' Two context-menu tools that move frontend project, screen and page chunks between the editor and
' files on disk. Both pick their label and dialog settings by testing the chunk's type in the same
' order: project first, then screen, and anything else is treated as a page. Import reads the
' chosen file and passes it to the FrontendUtil update routines, showing any exception in a
' message box. Export writes XML through the FrontendUtil writers. For a project, it also writes
' each child page and screen into folders relative to the project file, and GetPathInFolder keeps
' those paths inside the export folder.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Imports DalnoZo

Imports DalnoZo.Radical.Pure3D


Friend Class ImportFrontendTool
	Inherits FrontendTool

Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
	' The final Else covers every chunk that is neither a project nor a screen, and the page casts
	' in OnClick rely on this same test order.
	If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
		Return "Import Project..."
	ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
		Return "Import Screen..."
	Else
		Return "Import Page..."
	End If
End Function

Public Overrides Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer)
	Using Prompt As New OpenFileDialog
		If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
			Dim ProjectChunk As FrontendProjectChunk = Chunk2
			' GetFileName drops any directory part of the stored name so the dialog suggests a
			' bare file name; the page branch uses the name unchanged.
			Prompt.FileName = IO.Path.GetFileName(ProjectChunk.Name)
			Prompt.DefaultExt = "prj"
			Prompt.Filter = "PRJ Files (*.prj)|*.prj|XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
		ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
			Dim ScreenChunk As FrontendScreenChunk = Chunk2
			Prompt.FileName = IO.Path.GetFileName(ScreenChunk.Name)
			Prompt.DefaultExt = "scr"
			Prompt.Filter = "SCR Files (*.scr)|*.scr|XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
		Else
			Dim PageChunk As FrontendPageChunk = Chunk2
			Prompt.FileName = PageChunk.Name
			Prompt.DefaultExt = "pag"
			Prompt.Filter = "PAG Files (*.pag)|*.pag|XML Files (*.xml)|*.xml|All Files (*.*)|*.*"
		End If
		Prompt.RestoreDirectory = True

		' When the dialog is cancelled nothing else happens and the chunk is left untouched.
		If Util.ShowFileDialogue(Prompt, Nothing) = DialogResult.OK Then
			If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
				Dim ProjectChunk As FrontendProjectChunk = Chunk2
				Try
					' Only the file path is passed here, so reading and parsing the project file
					' happen inside UpdateFrontendProjectChunk rather than in this method.
					FrontendUtil.UpdateFrontendProjectChunk(ProjectChunk, Prompt.FileName, ChangeReasons.Edit)
				Catch Ex As Exception
					TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, Ex.Message, Nothing, False, False)
				End Try
			ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
				Dim ScreenChunk As FrontendScreenChunk = Chunk2
				Dim Doc As New XmlDocument
				' With no resolver, the document loader does not fetch external DTDs or entities
				' that the file references.
				Doc.XmlResolver = Nothing
				Try
					Doc.Load(Prompt.FileName)
					FrontendUtil.UpdateFrontendScreenChunk(ScreenChunk, Doc.DocumentElement, Nothing, Nothing, Nothing, 0, ChangeReasons.Edit)
				Catch Ex As Exception
					TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, Ex.Message, Nothing, False, False)
				End Try
			Else
				Dim PageChunk As FrontendPageChunk = Chunk2
				Dim Doc As New XmlDocument
				Doc.XmlResolver = Nothing
				Try
					Doc.Load(Prompt.FileName)
					FrontendUtil.UpdateFrontendPageChunk(PageChunk, Doc.DocumentElement, ChangeReasons.Edit)
				Catch Ex As Exception
					TaskMessage.Show(My.Forms.MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, Ex.Message, Nothing, False, False)
				End Try
			End If
		End If
	End Using
End Sub

End Class

Friend Class ExportFrontendTool
	Inherits FrontendTool

Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
	If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
		Return "Export Project..."
	ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
		Return "Export Screen..."
	Else
		Return "Export Page..."
	End If
End Function

Public Overrides Sub OnClick(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk, ByVal SubItemIndex As Integer)
	Using Prompt As New SaveFileDialog
		If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
			Dim ProjectChunk As FrontendProjectChunk = Chunk2
			Prompt.FileName = IO.Path.GetFileName(ProjectChunk.Name)
			Prompt.DefaultExt = "prj"
			Prompt.Filter = "PRJ File (*.prj)|*.prj|XML File (*.xml)|*.xml"
		ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
			Dim ScreenChunk As FrontendScreenChunk = Chunk2
			Prompt.FileName = IO.Path.GetFileName(ScreenChunk.Name)
			Prompt.DefaultExt = "scr"
			Prompt.Filter = "SCR File (*.scr)|*.scr|XML File (*.xml)|*.xml"
		Else
			Dim PageChunk As FrontendPageChunk = Chunk2
			Prompt.FileName = PageChunk.Name
			Prompt.DefaultExt = "pag"
			Prompt.Filter = "PAG File (*.pag)|*.pag|XML File (*.xml)|*.xml"
		End If
		Prompt.RestoreDirectory = True

		If Util.ShowFileDialogue(Prompt, Nothing) = DialogResult.OK Then
			If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
				Dim ProjectChunk As FrontendProjectChunk = Chunk2
				Dim Settings As XmlWriterSettings = FrontendUtil.CreateWriterSettings()
				Using Writer As XmlWriter = XmlWriter.Create(Prompt.FileName, Settings)
					FrontendUtil.WriteProjectDocument(Writer, ProjectChunk)
				End Using
				Dim Folder As String = IO.Path.GetDirectoryName(Prompt.FileName)
				' CreateDirectory does nothing when the folder already exists. An exception thrown
				' by GetPathInFolder is not caught in this method, so it propagates out of
				' OnClick.
				Directory.CreateDirectory(GetPathInFolder(Folder, ProjectChunk.ScreenPath))
				Directory.CreateDirectory(GetPathInFolder(Folder, ProjectChunk.PagePath))
				For Each C As Pure3D.Chunk In ProjectChunk.Children
					If C.IsType(Pure3D.Chunk.Types.FrontendPage, GetType(FrontendPageChunk)) Then
						Dim PageChunk As FrontendPageChunk = C
						' The page path and the page name are joined with no separator added. For
						' example, PagePath "pages\" and name "menu.pag" give
						' Folder\pages\menu.pag, so PagePath must end in a separator to act as a
						' subfolder.
						Using Writer As XmlWriter = XmlWriter.Create(GetPathInFolder(Folder, ProjectChunk.PagePath & PageChunk.Name), Settings)
							FrontendUtil.WritePageDocument(Writer, PageChunk)
						End Using
					ElseIf C.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
						Dim ScreenChunk As FrontendScreenChunk = C
						' Screen names may hold backslash-separated folders, and only the last
						' segment is kept. For example, "screens\main.scr" becomes "main.scr".
						' Children that are neither pages nor screens are skipped.
						Dim Name As String = IO.Path.GetFileName(ScreenChunk.Name.Replace("\"c, IO.Path.DirectorySeparatorChar))
						Using Writer As XmlWriter = XmlWriter.Create(GetPathInFolder(Folder, ProjectChunk.ScreenPath & Name), Settings)
							FrontendUtil.WriteScreenDocument(Writer, ScreenChunk)
						End Using
					End If
				Next
			ElseIf Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
				Dim ScreenChunk As FrontendScreenChunk = Chunk2
				' A single screen or page export writes only that chunk, to exactly the file
				' chosen in the dialog.
				Using Writer As XmlWriter = XmlWriter.Create(Prompt.FileName, FrontendUtil.CreateWriterSettings())
					FrontendUtil.WriteScreenDocument(Writer, ScreenChunk)
				End Using
			Else
				Dim PageChunk As FrontendPageChunk = Chunk2
				Using Writer As XmlWriter = XmlWriter.Create(Prompt.FileName, FrontendUtil.CreateWriterSettings())
					FrontendUtil.WritePageDocument(Writer, PageChunk)
				End Using
			End If
		End If
	End Using
End Sub

''' <summary>
''' Resolves Relative against Folder and throws if the result leaves that folder. With Folder
''' C:\out, "..\x" resolves to C:\x, which does not start with "C:\out\", so the method throws. An
''' empty Relative resolves to the folder itself and is allowed. Comparisons ignore case.
''' </summary>
Private Shared Function GetPathInFolder(ByVal Folder As String, ByVal Relative As String) As String
	' Trailing separators are trimmed so the prefix test can add exactly one separator. Without
	' it, C:\outside would match the base C:\out.
	Dim Base As String = IO.Path.GetFullPath(Folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
	Dim Full As String = IO.Path.GetFullPath(Folder & IO.Path.DirectorySeparatorChar & Relative.Replace("\"c, IO.Path.DirectorySeparatorChar))
	Dim Trimmed As String = Full.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
	If Not String.Equals(Trimmed, Base, StringComparison.OrdinalIgnoreCase) AndAlso Not Full.StartsWith(Base & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
		Throw New InvalidDataException("The path """ & Relative & """ lies outside the export folder.")
	End If
	Return Full
End Function

End Class
