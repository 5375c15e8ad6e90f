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
        ''' Replaces the sections with those read. Escapes are \\, \r, \n, \t and a backslash before
        ''' any other character (e.g. \= in a key); comments are whole lines starting with ; or #,
        ''' or with InlineComments anything from a ; on. A line that is no section, property,
        ''' comment or blank line is skipped with SkipInvalidLines, else throws, and so does a
        ''' property before the first section unless AllowPropertiesBeforeFirstSection (which puts
        ''' it in a section named "").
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
                If Trimmed = "" OrElse (AllowComments AndAlso (Trimmed.StartsWith(";") OrElse Trimmed.StartsWith("#"))) Then Continue Do
                If Trimmed.StartsWith("[") AndAlso Trimmed.EndsWith("]") Then
                    Current = New Section(Me, Trimmed.Substring(1, Trimmed.Length - 2))
                    Sections.Add(Current)
                    Continue Do
                End If
                If InlineComments Then Line = Line.Split(";"c)(0)
                Dim EqualsIndex As Integer = FindEquals(Line, UnescapeKeys)
                If EqualsIndex < 0 OrElse (Current Is Nothing AndAlso Not AllowPropertiesBeforeFirstSection) Then
                    If SkipInvalidLines Then Continue Do
                    Throw New InvalidDataException(String.Format("Line {0} is not a section, a property or a comment: {1}", LineNumber, Line))
                End If
                If Current Is Nothing Then
                    Current = New Section(Me, "")
                    Sections.Add(Current)
                End If
                Dim Key As String = Line.Substring(0, EqualsIndex)
                Dim Value As String = Line.Substring(EqualsIndex + 1)
                If TrimSpacesAroundEquals Then
                    Key = Key.TrimEnd()
                    Value = Value.TrimStart()
                End If
                If UnquoteValues AndAlso Value.Length >= 2 AndAlso Value.StartsWith("""") AndAlso Value.EndsWith("""") Then Value = Value.Substring(1, Value.Length - 2)
                Current.Properties.Add(New Section.Property(Current, If(UnescapeKeys, Unescape(Key), Key), If(UnescapeValues, Unescape(Value), Value)))
            Loop
        End Sub

        ''' <summary>
        ''' Writes the sections in order, each property as Key=Value (see Load for the escapes).
        ''' </summary>
        Public Sub Save(Writer As TextWriter, SpacesAroundEquals As Boolean, QuoteValues As Boolean, EscapeKeys As Boolean, EscapeValues As Boolean,
                        BlankLineBetweenSections As Boolean, WriteEmptySections As Boolean, SortProperties As Boolean)
            Dim First As Boolean = True
            For Each Section As Section In Sections
                If Section.Properties.Count = 0 AndAlso Not WriteEmptySections Then Continue For
                If Not First AndAlso BlankLineBetweenSections Then Writer.WriteLine()
                First = False
                Writer.WriteLine("[" & Section.Name & "]")
                For Each [Property] As Section.Property In If(SortProperties, Section.Properties.OrderBy(Function(P) P.Key, StringComparer.Ordinal), Section.Properties)
                    Dim Value As String = If(EscapeValues, Escape([Property].Value, False), [Property].Value)
                    If QuoteValues Then Value = """" & Value & """"
                    Writer.WriteLine(If(EscapeKeys, Escape([Property].Key, True), [Property].Key) & If(SpacesAroundEquals, " = ", "=") & Value)
                Next
            Next
        End Sub

        ''' <summary>
        ''' The index of the first "=" (not one escaped by a backslash when Escaped), or -1.
        ''' </summary>
        Private Shared Function FindEquals(Line As String, Escaped As Boolean) As Integer
            Dim i As Integer = 0
            While i < Line.Length
                If Line(i) = "="c Then Return i
                i += If(Escaped AndAlso Line(i) = "\"c, 2, 1)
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
