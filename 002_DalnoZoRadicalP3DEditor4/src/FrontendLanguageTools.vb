' Provides tools that move the strings of a frontend language chunk to and from an INI file.
' Export writes one CustomText section with one property per string. The key is the name from the
' known TextEntries table, or the hash in hex when the table lacks it. Import reverses this by
' turning each key back into a hash, collecting entries into a new FrontendLanguage and saving
' that into the chunk. Both directions share the base class below, whose availability check lets
' the subclasses cast the selected chunk without testing it again.
Imports System.Text
Imports DalnoZo.Radical.Pure3D
Imports System.IO
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Simpsons.HitAndRun.Util

''' <summary>
''' Handles availability, tool type and the fixed ITool answers for every language tool. Subclasses
''' give only the label and the click action.
''' </summary>
Friend MustInherit Class FrontendLanguageTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick

    Public Overridable Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        Else
            ' Both the chunk type code and the FrontendLanguageChunk class are checked, which is
            ' what lets the subclasses DirectCast Chunk2 without a further test.
            If Chunk2.IsType(Pure3D.Chunk.Types.FrontendLanguage, GetType(FrontendLanguageChunk)) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.FrontendLanguage
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(e As KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class

Friend Class ExportFrontendLanguageTool : Inherits FrontendLanguageTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Export Language..."
    End Function

    Public Overrides Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer)
        Using d As New SaveFileDialog
            Dim Chunk3 = DirectCast(Chunk2, FrontendLanguageChunk)
            ' Only the last path segment of the chunk name is offered as the default file name.
            d.FileName = Path.GetFileName(Chunk3.Name)
            d.DefaultExt = "ini"
            d.Filter = "INI File (*.ini)|*.ini"
            d.RestoreDirectory = True

            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                Dim INI As New INIFile
                Dim CustomText As New INIFile.Section(INI, "CustomText")
                INI.Sections.Add(CustomText)
                ' Strings are visited by index from 0 to NumStrings - 1, with Hashes and
                ' GetStringFromIndex read at the same index. A count of zero saves a file whose
                ' CustomText section has no properties.
                For i = 0 To CInt(Chunk3.NumStrings) - 1
                    Dim Hash = Chunk3.Hashes(i)
                    Dim Name As String
                    Dim Ent As New DalnoZo.Radical.Simpsons.HitAndRun.Util.TextEntry
                    ' A hash missing from the TextEntries table becomes "0x" plus its hex digits.
                    ' For example, hash 255 gives the key "0xFF", which the import tool parses
                    ' back to 255.
                    If DalnoZo.Radical.Simpsons.HitAndRun.Util.TextEntries.TryGetValue(Hash, Ent) Then
                        Name = Ent.Name
                    Else
                        Name = "0x" & Hex(Hash)
                    End If
                    Dim p As New INIFile.Section.Property(CustomText, Name, Chunk3.GetStringFromIndex(i))
                    CustomText.Properties.Add(p)
                Next
                ' The file is overwritten rather than appended to, and it is written as UTF-16
                ' (Encoding.Unicode).
                Using s As New StreamWriter(d.FileName, False, System.Text.Encoding.Unicode)
                    INI.Save(s, False, False, True, True, True, True, False)
                End Using
            End If
        End Using
    End Sub

End Class

Friend Class ImportFrontendLanguageTool : Inherits FrontendLanguageTool

    Public Overrides Function GetName(InContextMenu As Boolean, Chunk2 As Chunk) As String
        Return "Import Language..."
    End Function

    Public Overrides Sub OnClick(InContextMenu As Boolean, Chunk2 As Chunk, SubItemIndex As Integer)
        Using d As New OpenFileDialog
            Dim Chunk3 = DirectCast(Chunk2, FrontendLanguageChunk)
            d.FileName = Path.GetFileName(Chunk3.Name)
            d.DefaultExt = "ini"
            d.Filter = "INI Files (*.ini)|*.ini|All Files (*.*)|*.*"
            d.RestoreDirectory = True
            If Util.ShowFileDialogue(d, Nothing) = DialogResult.OK Then
                Dim INI As New INIFile
                ' Encoding.Default applies only when the file has no byte order mark. StreamReader
                ' detects the mark by default, so a UTF-16 file written by the export tool is
                ' still read correctly.
                Using s As New StreamReader(d.FileName, Encoding.Default)
                    ' Duplicate keys and duplicate sections are kept separate rather than merged,
                    ' so repeated CustomText sections survive loading and the loop below can walk
                    ' them one by one.
                    INI.Load(s,
                           INIFile.DuplicatePropertyKeyAction.Separate,
                           INIFile.DuplicateSectionNameAction.Separate,
                           False, False, True, False, True, True, True, True)
                End Using
                ' The new language is built only from the properties found in the INI. If no
                ' CustomText section is found, the loop does not run and a language with no
                ' entries is saved.
                Dim lang As New FrontendLanguage
                Dim CustomText = INI.GetSection("CustomText", False, False)
                Do While CustomText IsNot Nothing
                    For Each Property1 In CustomText.Properties
                        Dim Hash As UInt32
                        ' Keys starting with "0x" (ordinal, case-sensitive) are read as hex
                        ' hashes, matching the export format. For example, "0x1A" gives 26.
                        If Property1.Key.StartsWith("0x", StringComparison.Ordinal) Then
                            Hash = UInt32.Parse(Property1.Key.Substring(2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
                        Else
                            ' Any other key is turned into a hash by the chunk's own GetNameHash.
                            Hash = Chunk3.GetNameHash(Property1.Key)
                        End If
                        lang.Entries.Add(New FrontendLanguage.Entry(Hash, Property1.Value))
                    Next
                    ' Moves on to the next section that has the same name, and ends the loop when
                    ' there is none.
                    CustomText = CustomText.GetNextDuplicateSection(False)
                Loop
                lang.Save(Chunk3)
            End If
        End Using

    End Sub

End Class
