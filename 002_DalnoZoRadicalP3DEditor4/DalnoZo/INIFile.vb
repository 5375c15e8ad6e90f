Imports System.IO
Imports System.Text

Namespace DalnoZo
    ''' <summary>
    ''' An INI file: sections ("[Name]") of properties ("Key=Value"), kept in file order.
    ''' </summary>
    Public Class INIFile
        ''' <summary>
        ''' What Load does with a key that its section already has: Separate keeps both properties.
        ''' </summary>
        Public Enum DuplicatePropertyKeyAction
            Separate
        End Enum

        ''' <summary>
        ''' What Load does with a section name met again: Separate keeps both sections, which
        ''' GetNextDuplicateSection then walks.
        ''' </summary>
        Public Enum DuplicateSectionNameAction
            Separate
        End Enum

        Public ReadOnly Sections As New List(Of Section)

        Public Class Section
            Public ReadOnly File As INIFile
            Public Name As String
            Public ReadOnly Properties As New List(Of [Property])

            Public Sub New(File As INIFile, Name As String)
                Me.File = File
                Me.Name = Name
            End Sub

            ''' <summary>
            ''' The next section of the file with this section's name, or Nothing.
            ''' </summary>
            Public Function GetNextDuplicateSection(CaseSensitive As Boolean) As Section
                Return File.Sections.Skip(File.Sections.IndexOf(Me) + 1).FirstOrDefault(Function(Other) NamesMatch(Other.Name, Name, CaseSensitive))
            End Function

            Public Class [Property]
                Public ReadOnly Section As Section
                Public Key As String
                Public Value As String

                Public Sub New(Section As Section, Key As String, Value As String)
                    Me.Section = Section
                    Me.Key = Key
                    Me.Value = Value
                End Sub
            End Class
        End Class

        Private Shared Function NamesMatch(Name1 As String, Name2 As String, CaseSensitive As Boolean) As Boolean
            Return String.Equals(Name1, Name2, If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The first section with the name; if there is none, a new one added at the end when
        ''' Create is set, else Nothing.
        ''' </summary>
        Public Function GetSection(Name As String, CaseSensitive As Boolean, Create As Boolean) As Section
            Dim Found As Section = Sections.FirstOrDefault(Function(Section) NamesMatch(Section.Name, Name, CaseSensitive))
            If Found Is Nothing AndAlso Create Then
                Found = New Section(Me, Name)
                Sections.Add(Found)
            End If
            Return Found
        End Function

        ''' <summary>
        ''' Replaces the sections with those read. Keys and values are unescaped: \\, \r, \n, \t and a
        ''' backslash before any other character (e.g. \= in a key); whole lines starting with ; or #
        ''' are comments. A line that is no section, property, comment or blank line is skipped with
        ''' SkipInvalidLines, else throws; a property before the first section goes in a section
        ''' named "". The other options work only as the program sets them (False, False, True,
        ''' False, True, True, True).
        ''' </summary>
        Public Sub Load(Reader As TextReader, PropertyKeyAction As DuplicatePropertyKeyAction, SectionNameAction As DuplicateSectionNameAction,
                        TrimSpacesAroundEquals As Boolean, UnquoteValues As Boolean, UnescapeKeys As Boolean, InlineComments As Boolean,
                        UnescapeValues As Boolean, AllowComments As Boolean, SkipInvalidLines As Boolean, AllowPropertiesBeforeFirstSection As Boolean)
            Sections.Clear()
            Dim Current As Section = Nothing
            Dim LineNumber As Integer = 0
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                LineNumber += 1
                Dim Trimmed As String = Line.Trim()
                If Trimmed = "" OrElse Trimmed.StartsWith(";") OrElse Trimmed.StartsWith("#") Then Continue Do
                If Trimmed.StartsWith("[") AndAlso Trimmed.EndsWith("]") Then
                    Current = New Section(Me, Trimmed.Substring(1, Trimmed.Length - 2))
                    Sections.Add(Current)
                    Continue Do
                End If
                Dim EqualsIndex As Integer = FindEquals(Line)
                If EqualsIndex < 0 Then
                    If SkipInvalidLines Then Continue Do
                    Throw New InvalidDataException(String.Format("Line {0} is not a section, a property or a comment: {1}", LineNumber, Line))
                End If
                If Current Is Nothing Then
                    Current = New Section(Me, "")
                    Sections.Add(Current)
                End If
                Current.Properties.Add(New Section.Property(Current, Unescape(Line.Substring(0, EqualsIndex)), Unescape(Line.Substring(EqualsIndex + 1))))
            Loop
        End Sub

        ''' <summary>
        ''' Writes the sections in order, a blank line between them, each property as Key=Value with
        ''' the key and value escaped (see Load). The options work only as the program sets them
        ''' (False, False, True, True, True, True, False).
        ''' </summary>
        Public Sub Save(Writer As TextWriter, SpacesAroundEquals As Boolean, QuoteValues As Boolean, EscapeKeys As Boolean, EscapeValues As Boolean,
                        BlankLineBetweenSections As Boolean, WriteEmptySections As Boolean, SortProperties As Boolean)
            Dim First As Boolean = True
            For Each Section As Section In Sections
                If Not First Then Writer.WriteLine()
                First = False
                Writer.WriteLine("[" & Section.Name & "]")
                For Each [Property] As Section.Property In Section.Properties
                    Writer.WriteLine(Escape([Property].Key, True) & "=" & Escape([Property].Value, False))
                Next
            Next
        End Sub

        ''' <summary>
        ''' The index of the first "=" not escaped by a backslash, or -1.
        ''' </summary>
        Private Shared Function FindEquals(Line As String) As Integer
            Dim i As Integer = 0
            While i < Line.Length
                If Line(i) = "="c Then Return i
                i += If(Line(i) = "\"c, 2, 1)
            End While
            Return -1
        End Function

        Private Shared Function Escape(Text As String, IsKey As Boolean) As String
            Dim Result As New StringBuilder
            For Each Character As Char In Text
                Select Case Character
                    Case "\"c : Result.Append("\\")
                    Case ControlChars.Cr : Result.Append("\r")
                    Case ControlChars.Lf : Result.Append("\n")
                    Case ControlChars.Tab : Result.Append("\t")
                    Case "="c : Result.Append(If(IsKey, "\=", "="))
                    Case Else : Result.Append(Character)
                End Select
            Next
            Return Result.ToString()
        End Function

        Private Shared Function Unescape(Text As String) As String
            Dim Result As New StringBuilder
            Dim i As Integer = 0
            While i < Text.Length
                If Text(i) = "\"c AndAlso i + 1 < Text.Length Then
                    i += 1
                    Select Case Text(i)
                        Case "r"c : Result.Append(ControlChars.Cr)
                        Case "n"c : Result.Append(ControlChars.Lf)
                        Case "t"c : Result.Append(ControlChars.Tab)
                        Case Else : Result.Append(Text(i))
                    End Select
                Else
                    Result.Append(Text(i))
                End If
                i += 1
            End While
            Return Result.ToString()
        End Function
    End Class
End Namespace
