' Converts a tree of Pure3D chunks to and from an XML document by reflecting over each chunk's
' public fields and properties. On export, Write emits a container or chunk element, a
' display-name comment and one Value element per writable member, then recurses into the children;
' WriteValueValue picks an XML encoding from the runtime type of the value. On import, Read parses
' the editor version from the root element, and ReadChunk builds each chunk, fills its members
' through ReadValue and attaches nested chunks in document order. Both directions pass the editor
' version to ChunkSpecialCases, which can swap in an older chunk type or handle a member
' specially, so a document is read with the same rules that wrote it.
Imports System.Xml
Imports DalnoZo.Radical
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports DalnoZo.Radical.Pure3D

Friend Class P3DXML

    ''' <summary>
    ''' Holds the member-level and type-level exceptions that both Export and Import consult, so a
    ''' special case added here applies to both directions.
    ''' </summary>
    Private Class ChunkSpecialCases

        ''' <summary>
        ''' Version hooks: each takes the editor version of the document and returns what that
        ''' version used, or the current answer when nothing differs.
        ''' </summary>
        Public Class BackwardsCompatibility

            ''' <summary>
            ''' Returns the chunk class that documents from the given editor version used for an
            ''' identifier, or the passed ChunkType when no rule matches. Example: at version 4.4, a
            ''' Skeleton2 identifier skips the first block (4.4 is not below 4.3) but matches the
            ''' second (4.4 is below 4.4.1), so NamedDataChunk is returned.
            ''' </summary>
            Public Shared Function GetChunkType(Identifier As Chunk.Types, ChunkType As Type, EditorVersion As Version) As Type
                ' Documents older than 4.3 stored the export-info chunks as generic named data, so
                ' their members have to be read and written in that shape.
                If EditorVersion < New Version(4, 3) Then
                    If Identifier = Chunk.Types.ExportInfo Then
                        Return GetType(NamedDataChunk)
                    ElseIf Identifier = Chunk.Types.ExportInfoNamedString Then
                        Return GetType(NamedDataChunk)
                    ElseIf Identifier = Chunk.Types.ExportInfoNamedInt Then
                        Return GetType(NamedDataChunk)
                    End If
                End If

                ' The two blocks are checked in order, and each identifier appears in only one of
                ' them, so a version below 4.3 can still reach this block for the other
                ' identifiers.
                If EditorVersion < New Version(4, 4, 1) Then
                    If Identifier = Chunk.Types.Skeleton2 Then
                        Return GetType(NamedDataChunk)
                    ElseIf Identifier = Chunk.Types.CompositeDrawable2 Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.MeshStats Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.SortOrder Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.CompositeDrawablePrimitive Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.VertexCompressionHint Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.SkeletonJoint2 Then
                        Return GetType(NamedDataChunk)
                    ElseIf Identifier = Chunk.Types.ShadowSkin Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.Topology Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.Unknown10022 Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.Unknown10023 Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.ShadowMesh Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.LoadObject Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.RendererCharacter Then
                        Return GetType(UnknownChunk)
                    ElseIf Identifier = Chunk.Types.RendererVehicle Then
                        Return GetType(UnknownChunk)
                    End If
                End If
                ' No rule applied, so the current supported type stands and callers see no change.
                Return ChunkType
            End Function


            ''' <summary>
            ''' Hook for renaming a Value element on export; it currently returns the member name
            ''' unchanged, and GetValueMemberName is its mirror on import.
            ''' </summary>
            Public Shared Function GetValueName(Member As Reflection.MemberInfo, EditorVersion As Version) As String
                Return Member.Name
            End Function

            ''' <summary>
            ''' Maps a Value element's Name attribute back to a member name; it currently passes the
            ''' name through unchanged.
            ''' </summary>
            Public Shared Function GetValueMemberName(Type As Type, Name As String, EditorVersion As Version) As String
                Return Name
            End Function

        End Class


        ''' <summary>
        ''' Returns a replacement string for a string member, or Nothing so the caller falls back to
        ''' CStr of the value. Only the DynaLoadData member of Locator2Type5Data is replaced: the
        ''' string is rebuilt from its DynaLoadDataData bytes with trailing zero bytes dropped.
        ''' </summary>
        Public Shared Function GetStringValueValue(Member As Reflection.MemberInfo, [Object] As Object, Value As Object, EditorVersion As Version) As String
            If Member.DeclaringType Is GetType(Locator2Chunk.Locator2Type5Data) AndAlso Member.Name = "DynaLoadData" Then
                Dim Locator2Type5Data = DirectCast([Object], Locator2Chunk.Locator2Type5Data)

                ' The trailing zeros are trimmed by shrinking Length. Example: bytes 61 62 00 00
                ' give Length 4, then 3, then 2, so only the first two bytes are decoded; an
                ' all-zero or empty array gives an empty string.
                Dim Length As Integer = Locator2Type5Data.DynaLoadDataData.Length
                While (Length > 0) AndAlso (Locator2Type5Data.DynaLoadDataData(Length - 1) = 0)
                    Length -= 1
                End While

                ' Code page 1252 maps each byte to one character, so the result has exactly Length
                ' characters.
                Return System.Text.Encoding.GetEncoding(1252).GetString(Locator2Type5Data.DynaLoadDataData, 0, Length)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Asks P3DXMLAttributes whether the type is written as a nested set of Value elements; the
        ''' version is accepted but no version rule exists yet.
        ''' </summary>
        Public Shared Function CanWriteValueValues(Type As Type, EditorVersion As Version) As Boolean
            If P3DXMLAttributes.CanWriteValueValues(Type) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Lets P3DXMLAttributes exclude a member from export; WriteValues checks this only after
        ''' the hidden, Warnings/Messages and no-setter filters.
        ''' </summary>
        Public Shared Function ShouldWriteValue(Member As Reflection.MemberInfo, EditorVersion As Version) As Boolean
            If Not P3DXMLAttributes.ShouldWriteValue(Member) Then
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Creates an empty instance for Import to fill with ReadValues, or returns Nothing when
        ''' the type is not written as nested values, and the caller then tries its other cases.
        ''' </summary>
        Public Shared Function CreateValuesValue(Type As Type, [Object] As Object, EditorVersion As Version) As Object
            If Not CanWriteValueValues(Type, EditorVersion) Then
                Return Nothing
            ElseIf GetType(Locator2Chunk.Locator2Data).IsAssignableFrom(Type) Then
                ' Locator data subclasses are built by Locator2Chunk.CreateData from the owning
                ' chunk's LocatorType, so [Object] must be the Locator2Chunk being read, and that
                ' chunk's LocatorType must already be set.
                Return Locator2Chunk.CreateData(DirectCast([Object], Locator2Chunk).LocatorType)
            Else
                ' Any other nested-value type needs a public parameterless constructor.
                Return Activator.CreateInstance(Type)
            End If
        End Function

        ''' <summary>
        ''' Returns True when it has stored the value itself, so ReadValue skips the reflection
        ''' setter. Only NamedChunk.Name is handled, through SetName with ChangeReasons.Create
        ''' rather than the property.
        ''' </summary>
        Public Shared Function SetValue(Member As Reflection.MemberInfo, [Object] As Object, Value As Object) As Boolean
            If Member.DeclaringType Is GetType(Pure3D.NamedChunk) AndAlso Member.Name = "Name" Then
                DirectCast([Object], Pure3D.NamedChunk).SetName(CStr(Value), Pure3D.ChangeReasons.Create)
                Return True
            Else
                Return False
            End If
        End Function

    End Class

    ''' <summary>
    ''' Builds a chunk of ChunkType through the constructor whose parameters are File, Chunk.Types
    ''' and then the runtime types of the extra Arguments, in that order.
    ''' </summary>
    Private Shared Function CreateChunk(File As File, Identifier As Chunk.Types, ChunkType As Type, Arguments As Object()) As Chunk
        ' The constructor is matched on exact runtime types, so every extra argument must be
        ' non-Nothing; Arguments itself is enumerated, so it must be an array, possibly empty.
        Dim ArgumentTypes As New List(Of Type)({GetType(File), GetType(Chunk.Types)})
        For Each Argument In Arguments
            ArgumentTypes.Add(Argument.GetType)
        Next

        Dim Arguments2 As New List(Of Object)({File, Identifier})
        Arguments2.AddRange(Arguments)

        ' GetConstructor returns Nothing when no overload matches, and the Invoke call then fails.
        Return DirectCast(ChunkType.GetConstructor(ArgumentTypes.ToArray()).Invoke(Arguments2.ToArray()), Chunk)
    End Function

    ''' <summary>
    ''' Serializes chunks to XML; the public Write overloads differ only in the target (text writer,
    ''' stream or path), and each disposes the writer it creates.
    ''' </summary>
    Public Class Export

        ''' <summary>
        ''' Formats a single so that ParseSingle reads back the same bits.
        ''' </summary>
        Private Shared Function SingleToString(Value As Single) As String
            ' A NaN compares unequal to every value, Single.NaN included, so every NaN takes this
            ' branch and is written as its raw bit pattern in hex, which keeps the exact bits.
            ' Infinities and ordinary numbers use the XML Schema form from XmlConvert.
            If Single.IsNaN(Value) AndAlso Value <> Single.NaN Then
                Return "0x" & BitConverter.ToUInt32(BitConverter.GetBytes(Value), 0).ToString("X", Globalization.CultureInfo.InvariantCulture)
            Else
                Return XmlConvert.ToString(Value)
            End If
        End Function

        ''' <summary>
        ''' Writes one value into the current element as attributes, or as child elements for lists,
        ''' dictionaries and nested objects. The branch is chosen by Type, and their order matters:
        ''' the data check comes first, and the attribute-driven nested case comes before Boolean
        ''' and dictionaries.
        ''' </summary>
        Private Shared Sub WriteValueValue(Writer As Xml.XmlWriter, [Object] As Object, Member As Reflection.MemberInfo, Value As Object, Type As Type, EditorVersion As Version)
            ' A member marked as data is always written as base64 in a single Value attribute,
            ' whatever its declared type.
            If ReflectionUtil.IsMemberData(Member) Then
                Dim Data As Byte()
                If GetType(Byte()).IsAssignableFrom(Value.GetType()) Then
                    Data = DirectCast(Value, Byte())
                Else
                    ' A non-byte value is treated as a string and encoded as UTF-16;
                    ' ReadValueValue decodes it with the same encoding when the member type is
                    ' String.
                    Data = System.Text.Encoding.Unicode.GetBytes(CStr(Value))
                End If

                Writer.WriteAttributeString("Value", Convert.ToBase64String(Data))

            ElseIf GetType(IList).IsAssignableFrom(Type) Then
                Dim List As IList = DirectCast(Value, IList)
                For Each Entry In List
                    Writer.WriteStartElement("Item")
                    WriteValueValue(Writer, [Object], Member, Entry, EditorVersion)
                    Writer.WriteEndElement()
                Next

            ElseIf Type Is GetType(UInt32) Then
                Dim Value_UInteger As UInteger = CUInt(Value)
                ' Members marked as hex get a "0x" prefix; for example 255 is written as 0xFF, and
                ' ParseUInt32 accepts both forms.
                If ReflectionUtil.IsMemberHex(Member) Then
                    Writer.WriteAttributeString("Value", "0x" & Value_UInteger.ToString("X", Globalization.CultureInfo.InvariantCulture))
                Else
                    Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_UInteger))
                End If

            ElseIf Type Is GetType(Single) Then
                Dim Value_Single As Single = CSng(Value)
                Writer.WriteAttributeString("Value", SingleToString(Value_Single))

            ElseIf Type Is GetType(SlimDX.Vector3) Then
                Dim Value_Vector3 As SlimDX.Vector3 = DirectCast(Value, SlimDX.Vector3)
                Writer.WriteAttributeString("X", SingleToString(Value_Vector3.X))
                Writer.WriteAttributeString("Y", SingleToString(Value_Vector3.Y))
                Writer.WriteAttributeString("Z", SingleToString(Value_Vector3.Z))

            ElseIf Type Is GetType(String) Then
                ' The special case supplies the string first; only when it returns Nothing is the
                ' member's own value used.
                Dim Value_String As String = ChunkSpecialCases.GetStringValueValue(Member, [Object], Value, EditorVersion)
                If Value_String Is Nothing Then
                    Value_String = CStr(Value)
                End If
                Dim Data As Byte() = Nothing
                ' From 4.3.1 on, a string containing a NUL also stores its full content in a Data
                ' attribute, because XML attributes cannot hold a NUL character. Example: "abc"
                ' NUL "xyz" gives Value="abc" and Data holding the base64 of all 7 code page 1252
                ' bytes.
                If EditorVersion >= New Version(4, 3, 1) Then
                    Dim Index As Integer = Value_String.IndexOf(vbNullChar)
                    If Index <> -1 Then
                        ' The bytes are taken before Value_String is cut, so Data keeps everything
                        ' after the first NUL.
                        Data = System.Text.Encoding.GetEncoding(1252).GetBytes(Value_String)
                        Value_String = Value_String.Substring(0, Index)
                    End If
                End If

                Writer.WriteAttributeString("Value", Value_String)
                If Data IsNot Nothing Then
                    Writer.WriteAttributeString("Data", Convert.ToBase64String(Data))
                End If

            ElseIf Type.IsEnum Then
                ' An enum is written as its underlying integer by re-entering this method with the
                ' underlying type.
                Dim EnumType As Type = [Enum].GetUnderlyingType(Type)
                WriteValueValue(Writer, [Object], Member, Value, EnumType, EditorVersion)

            ElseIf Type Is GetType(Drawing.Color) Then
                Dim Value_Color As Drawing.Color = DirectCast(Value, Drawing.Color)

                ' Opaque colours leave out Alpha, and ReadValueValue restores 255 when it is
                ' absent. Example: ARGB 128,10,20,30 gives Alpha="128" Red="10" Green="20"
                ' Blue="30".
                If Value_Color.A <> 255 Then
                    Writer.WriteAttributeString("Alpha", XmlConvert.ToString(Value_Color.A))
                End If

                Writer.WriteAttributeString("Red", XmlConvert.ToString(Value_Color.R))
                Writer.WriteAttributeString("Green", XmlConvert.ToString(Value_Color.G))
                Writer.WriteAttributeString("Blue", XmlConvert.ToString(Value_Color.B))

            ElseIf Type Is GetType(Int32) Then
                Dim Value_Integer As Integer = CInt(Value)

                Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_Integer))
            ElseIf Type Is GetType(SlimDX.Matrix) Then
                Dim Value_Matrix As SlimDX.Matrix = DirectCast(Value, SlimDX.Matrix)

                Writer.WriteAttributeString("M11", SingleToString(Value_Matrix.M11))
                Writer.WriteAttributeString("M12", SingleToString(Value_Matrix.M12))
                Writer.WriteAttributeString("M13", SingleToString(Value_Matrix.M13))
                Writer.WriteAttributeString("M14", SingleToString(Value_Matrix.M14))
                Writer.WriteAttributeString("M21", SingleToString(Value_Matrix.M21))
                Writer.WriteAttributeString("M22", SingleToString(Value_Matrix.M22))
                Writer.WriteAttributeString("M23", SingleToString(Value_Matrix.M23))
                Writer.WriteAttributeString("M24", SingleToString(Value_Matrix.M24))
                Writer.WriteAttributeString("M31", SingleToString(Value_Matrix.M31))
                Writer.WriteAttributeString("M32", SingleToString(Value_Matrix.M32))
                Writer.WriteAttributeString("M33", SingleToString(Value_Matrix.M33))
                Writer.WriteAttributeString("M34", SingleToString(Value_Matrix.M34))
                Writer.WriteAttributeString("M41", SingleToString(Value_Matrix.M41))
                Writer.WriteAttributeString("M42", SingleToString(Value_Matrix.M42))
                Writer.WriteAttributeString("M43", SingleToString(Value_Matrix.M43))
                Writer.WriteAttributeString("M44", SingleToString(Value_Matrix.M44))

            ElseIf Type Is GetType(SlimDX.Vector2) Then
                Dim Value_Vector As SlimDX.Vector2 = DirectCast(Value, SlimDX.Vector2)

                Writer.WriteAttributeString("X", SingleToString(Value_Vector.X))
                Writer.WriteAttributeString("Y", SingleToString(Value_Vector.Y))

            ElseIf Type Is GetType(SlimDX.Quaternion) Then
                Dim Value_Quaternion As SlimDX.Quaternion = DirectCast(Value, SlimDX.Quaternion)

                Writer.WriteAttributeString("X", SingleToString(Value_Quaternion.X))
                Writer.WriteAttributeString("Y", SingleToString(Value_Quaternion.Y))
                Writer.WriteAttributeString("Z", SingleToString(Value_Quaternion.Z))
                Writer.WriteAttributeString("W", SingleToString(Value_Quaternion.W))

            ElseIf Type Is GetType(UInt16) Then
                Dim Value_UShort As UShort = CUShort(Value)

                Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_UShort))

            ElseIf Type Is GetType(Byte) Then
                Dim Value_Byte As Byte = CByte(Value)

                Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_Byte))

            ElseIf Type Is GetType(SByte) Then
                Dim Value_ByteSigned As SByte = CSByte(Value)

                Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_ByteSigned))

            ElseIf ChunkSpecialCases.CanWriteValueValues(Type, EditorVersion) Then
                WriteValues(Writer, Value, EditorVersion)

            ElseIf Type Is GetType(Boolean) Then
                Dim Value_Boolean As Boolean = CBool(Value)
                Writer.WriteAttributeString("Value", XmlConvert.ToString(Value_Boolean))

            ElseIf GetType(IDictionary).IsAssignableFrom(Type) Then
                Dim Dictionary As IDictionary = DirectCast(Value, IDictionary)
                For Each Entry In Dictionary
                    Dim Entry2 As DictionaryEntry = DirectCast(Entry, DictionaryEntry)

                    Writer.WriteStartElement("Entry")
                    Writer.WriteStartElement("Key")
                    WriteValueValue(Writer, [Object], Member, Entry2.Key, EditorVersion)
                    Writer.WriteEndElement()
                    Writer.WriteStartElement("Value")
                    WriteValueValue(Writer, [Object], Member, Entry2.Value, EditorVersion)
                    Writer.WriteEndElement()
                    Writer.WriteEndElement()
                Next

            Else
                ' Any other type is refused rather than written in a form Import could not read.
                Throw New NotImplementedException
            End If
        End Sub

        ''' <summary>
        ''' Entry point for a single value: Nothing writes no attributes or children at all, so the
        ''' element stays empty, and Import then sees missing attributes.
        ''' </summary>
        Private Shared Sub WriteValueValue(Writer As Xml.XmlWriter, [Object] As Object, Member As Reflection.MemberInfo, Value As Object, EditorVersion As Version)
            If Value IsNot Nothing Then
                Dim Type As Type = Value.GetType()

                WriteValueValue(Writer, [Object], Member, Value, Type, EditorVersion)
            End If
        End Sub

        ''' <summary>
        ''' Wraps the value in a Value element whose Name attribute is the member name, after the
        ''' backward-compatibility hook.
        ''' </summary>
        Private Shared Sub WriteValue(Writer As Xml.XmlWriter, [Object] As Object, Member As Reflection.MemberInfo, Value As Object, EditorVersion As Version)
            Writer.WriteStartElement("Value")
            Writer.WriteAttributeString("Name", ChunkSpecialCases.BackwardsCompatibility.GetValueName(Member, EditorVersion))
            WriteValueValue(Writer, [Object], Member, Value, EditorVersion)
            Writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Reads the member's current value from the object through its property or field getter.
        ''' </summary>
        Private Shared Sub WriteValue(Writer As Xml.XmlWriter, [Object] As Object, Member As Reflection.MemberInfo, EditorVersion As Version)
            Dim Value As Object
            If GetType(Reflection.PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Value = DirectCast(Member, Reflection.PropertyInfo).GetValue([Object])
            Else
                Value = DirectCast(Member, Reflection.FieldInfo).GetValue([Object])
            End If

            WriteValue(Writer, [Object], Member, Value, EditorVersion)
        End Sub

        ''' <summary>
        ''' Writes one Value element per public instance field or property of [Object], in the order
        ''' reflection returns them.
        ''' </summary>
        Private Shared Sub WriteValues(Writer As Xml.XmlWriter, [Object] As Object, EditorVersion As Version)
            For Each Member In [Object].GetType.GetMembers(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If CBool(Member.MemberType And Reflection.MemberTypes.Field) OrElse CBool(Member.MemberType And Reflection.MemberTypes.Property) Then
                    If Not ReflectionUtil.IsMemberHidden(Member) Then
                        ' The base Chunk's Warnings and Messages members are left out of the
                        ' document.
                        If Not ((Member.DeclaringType Is GetType(Chunk)) AndAlso (Member.Name = "Warnings" OrElse Member.Name = "Messages")) Then
                            ' Properties without a public setter are skipped, because ReadValue
                            ' could not assign them on import.
                            If CBool(Member.MemberType And Reflection.MemberTypes.Property) AndAlso (DirectCast(Member, Reflection.PropertyInfo).GetSetMethod() Is Nothing) Then
                                'NOTHING
                            ElseIf ChunkSpecialCases.ShouldWriteValue(Member, EditorVersion) Then
                                WriteValue(Writer, [Object], Member, EditorVersion)
                            End If
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The callback filters every child at every depth, because it is passed on into each
        ''' recursive Write; children are written as Chunk elements, not as roots.
        ''' </summary>
        Private Shared Sub WriteChildren(Writer As Xml.XmlWriter, Chunk As Chunk, EditorVersion As Version, Optional ShouldIncludeChunkCallback As Func(Of Chunk, Boolean) = Nothing)
            For Each ChildChunk In Chunk.Children
                If (ShouldIncludeChunkCallback Is Nothing) OrElse (ShouldIncludeChunkCallback(ChildChunk)) Then
                    Write(Writer, ChildChunk, False, EditorVersion, True, ShouldIncludeChunkCallback)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads one binary chunk whose 4-byte identifier starts at the stream's position and
        ''' builds it as ChunkType. If reading fails, it rewinds and reads the same bytes again as
        ''' an ErrorChunk.
        ''' </summary>
        Private Shared Function LoadChunk(File As File, Stream As IO.Stream, ParentChunkEnd As Long, ChunkType As Type, Arguments As Object()) As Chunk
            ' The BinaryReader is not disposed, because disposing it would also close the stream
            ' that is still needed.
            Dim Identifier As Chunk.Types = CType(New IO.BinaryReader(Stream).ReadUInt32(), Chunk.Types)
            Dim Chunk As Chunk = CreateChunk(File, Identifier, ChunkType, Arguments)

            Dim Start As Long = Stream.Position
            Try
                Chunk.Read(Stream, True, ParentChunkEnd)
            Catch ex As Exception
                ' Rewinding to just after the identifier lets the ErrorChunk read the same bytes
                ' that failed.
                Stream.Seek(Start, IO.SeekOrigin.Begin)
                Chunk = New ErrorChunk(File, Identifier, ex)
                Try
                    Chunk.Read(Stream, True, ParentChunkEnd)
                Catch ex2 As Exception
                    ' If the ErrorChunk's first read also fails, a last read is made with the
                    ' second argument False, and the resulting chunk is returned.
                    Stream.Seek(Start, IO.SeekOrigin.Begin)
                    Chunk = New ErrorChunk(File, Identifier, ex)
                    Chunk.Read(Stream, False, ParentChunkEnd)
                End Try
            End Try

            Return Chunk
        End Function

        ''' <summary>
        ''' Converts a chunk to another class by writing it to binary and reading the bytes back as
        ''' ChunkType with the given constructor arguments.
        ''' </summary>
        Private Shared Function Clone(Chunk As Chunk, File As File, ChunkType As Type, Arguments As Object()) As Chunk
            Dim Copy As Chunk
            ' The stream's initial capacity is taken from GetSize; it grows if Write produces
            ' more.
            Using Stream As New IO.MemoryStream(CInt(Chunk.GetSize()))
                Chunk.Write(Stream)
                Stream.Seek(0, IO.SeekOrigin.Begin)

                ' The stream length is passed as the parent end, so the read is bounded by the
                ' bytes just written.
                Copy = LoadChunk(File, Stream, Stream.Length(), ChunkType, Arguments)
            End Using
            Return Copy
        End Function

        ''' <summary>
        ''' Writes one chunk element, its values and its children. Root marks the outermost element,
        ''' which also carries the editor version. File chooses between the file and chunks
        ''' container for a parentless Root chunk.
        ''' </summary>
        Private Shared Sub Write(Writer As Xml.XmlWriter, Chunk As Chunk, Root As Boolean, EditorVersion As Version, Optional File As Boolean = True, Optional ShouldIncludeChunkCallback As Func(Of Chunk, Boolean) = Nothing)
            Dim IsContainer As Boolean = False
            ' A parentless Root chunk is the whole file: when exporting chunks rather than a file
            ' and it has exactly one child, that child is written instead of the Root chunk;
            ' otherwise a container element is used.
            If (Chunk.ParentChunk Is Nothing) AndAlso (Chunk.Type = Chunk.Types.Root) Then
                If (Not File) AndAlso (Chunk.Children.Count = 1) Then
                    Chunk = Chunk.Children(0)
                ElseIf File Then
                    ' Pure3DFile, and Pure3DChunks below, are the root names that Import.Read
                    ' recognises as containers.
                    Writer.WriteStartElement("Pure3DFile")
                    IsContainer = True
                Else
                    Writer.WriteStartElement("Pure3DChunks")
                    IsContainer = True
                End If
            End If

            If Not IsContainer Then
                If Root Then
                    Writer.WriteStartElement("Pure3DChunk")
                Else
                    Writer.WriteStartElement("Chunk")
                End If
                ' The identifier is written in hex, for example 0x...; ParseUInt32 on import reads
                ' the "0x" form.
                Writer.WriteAttributeString("Type", "0x" & CUInt(Chunk.Type).ToString("X", Globalization.CultureInfo.InvariantCulture))
            End If

            If Root Then
                ' Only the outermost element records the editor version, and Read requires this
                ' attribute when loading.
                Writer.WriteAttributeString("MeldaraPure3DEditorVersion", DalnoZo.Util.FormatVersion(EditorVersion))
            End If

            Dim DisplayName As String = MainWindow.GetChunkDisplayName(Chunk, -1)
            ' XML comments may not contain "--" or end with "-", so names containing "--" get no
            ' comment and a trailing "-" is followed by a space.
            If Not DisplayName.Contains("--") Then
                If DisplayName.EndsWith("-") Then
                    DisplayName &= " "
                End If
                Writer.WriteComment(DisplayName)
            End If

            Dim Identifier As Chunk.Types = Chunk.Type
            Dim Arguments As Object() = Nothing
            ' GetChunkSupportedType may also return constructor arguments through Arguments, and
            ' Clone needs them.
            Dim ChunkType As Type = GetChunkSupportedType(Identifier, Arguments)

            Dim CompatibilityChunkType As Type = ChunkSpecialCases.BackwardsCompatibility.GetChunkType(Identifier, ChunkType, EditorVersion)

            ' When this version expects an older class, the chunk is converted first, and from
            ' here on the clone supplies both the values and the children; the Type attribute and
            ' comment above still come from the original.
            If CompatibilityChunkType IsNot ChunkType Then
                Chunk = Clone(Chunk, Chunk.File, CompatibilityChunkType, Arguments)
            End If

            WriteValues(Writer, Chunk, EditorVersion)

            ' Children are written after all Value elements, matching the single pass
            ' ReadValuesAndChildren makes over child nodes.
            WriteChildren(Writer, Chunk, EditorVersion, ShouldIncludeChunkCallback)
            Writer.WriteEndElement()
        End Sub

        Public Shared Sub Write(Chunk As Chunk, Writer As IO.TextWriter, EditorVersion As Version, Optional File As Boolean = True, Optional ShouldIncludeChunkCallback As Func(Of Chunk, Boolean) = Nothing)
            ' Output is indented with one tab per level.
            Using XmlWriter As New XmlTextWriter(Writer)
                XmlWriter.Formatting = Xml.Formatting.Indented
                XmlWriter.Indentation = 1
                XmlWriter.IndentChar = ControlChars.Tab

                XmlWriter.WriteStartDocument()
                ' The document starts with a comment naming the application and its version, ahead
                ' of the root element.
                XmlWriter.WriteComment("Saved with " & My.Application.Info.Title & " " & My.Application.FormatVersion())
                Write(XmlWriter, Chunk, True, EditorVersion, File, ShouldIncludeChunkCallback)
                XmlWriter.WriteEndDocument()
            End Using
        End Sub

        Public Shared Sub Write(Chunk As Chunk, Stream As IO.Stream, EditorVersion As Version, Optional File As Boolean = True, Optional ShouldIncludeChunkCallback As Func(Of Chunk, Boolean) = Nothing)
            ' Disposing the StreamWriter also closes the caller's stream.
            Using StreamWriter As New IO.StreamWriter(Stream)
                Write(Chunk, StreamWriter, EditorVersion, File, ShouldIncludeChunkCallback)
            End Using
        End Sub

        Public Shared Sub Write(Chunk As Chunk, Path As String, EditorVersion As Version, Optional File As Boolean = True, Optional ShouldIncludeChunkCallback As Func(Of Chunk, Boolean) = Nothing)
            ' File.Create truncates an existing file at Path.
            Using FileStream As IO.FileStream = IO.File.Create(Path)
                Write(Chunk, FileStream, EditorVersion, File, ShouldIncludeChunkCallback)
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Rebuilds chunks from documents written by Export, using the editor version stored in the
    ''' document to pick compatible chunk types.
    ''' </summary>
    Public Class Import

        ''' <summary>
        ''' Accepts the "0x" hex form written for hex members and chunk types, and otherwise plain
        ''' decimal; the prefix check is case-sensitive.
        ''' </summary>
        Private Shared Function ParseUInt32([String] As String) As UInt32
            If [String].StartsWith("0x") Then
                Return UInt32.Parse([String].Substring(2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
            Else
                Return UInt32.Parse([String], Globalization.CultureInfo.InvariantCulture)
            End If
        End Function

        Private Shared Function ParseSingle([String] As String) As Single
            ' The literal "NaN" is accepted, though SingleToString writes every NaN in hex.
            If [String] = "NaN" Then
                Return Single.NaN
            ElseIf [String].StartsWith("0x") Then
                ' Reinterprets the 32 hex bits as a single, which restores the exact bits written
                ' by SingleToString.
                Return BitConverter.ToSingle(BitConverter.GetBytes(UInt32.Parse([String].Substring(2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)), 0)
            Else
                Return XmlConvert.ToSingle([String])
            End If
        End Function

        ''' <summary>
        ''' Creates a list of Type and adds one entry per Item child, each read as ElementType;
        ''' other child nodes, including comments, are ignored.
        ''' </summary>
        Private Shared Function ReadValueListValue(Element As Xml.XmlElement, [Object] As Object, Member As Reflection.MemberInfo, ElementType As Type, Type As Type, EditorVersion As Version) As Object
            Dim List As Object = Activator.CreateInstance(Type)
            Dim List2 As IList = DirectCast(List, IList)

            For Each Child As Xml.XmlNode In Element.ChildNodes
                If [String].Equals(Child.Name, "Item", StringComparison.InvariantCulture) Then
                    Dim Entry As Object = ReadValueValue(DirectCast(Child, Xml.XmlElement), [Object], Member, ElementType, EditorVersion)
                    List2.Add(Entry)
                End If
            Next

            Return List
        End Function

        ''' <summary>
        ''' Arrays are read through a List(Of ElementType) and then copied out with its ToArray
        ''' method, found through reflection.
        ''' </summary>
        Private Shared Function ReadValueArrayValue(Element As Xml.XmlElement, [Object] As Object, Member As Reflection.MemberInfo, ElementType As Type, EditorVersion As Version) As Object
            Dim ListType As Type = GetType(List(Of )).MakeGenericType({ElementType})
            Dim List As Object = ReadValueListValue(Element, [Object], Member, ElementType, ListType, EditorVersion)
            Return ListType.GetMethod("ToArray").Invoke(List, New Object() {})
        End Function

        ''' <summary>
        ''' Creates a dictionary of Type and adds one pair per Entry child, reading its Key and
        ''' Value child elements with the given key and value types.
        ''' </summary>
        Private Shared Function ReadValueDictionaryValue(Element As Xml.XmlElement, [Object] As Object, Member As Reflection.MemberInfo, KeyType As Type, ValueType As Type, Type As Type, EditorVersion As Version) As Object
            Dim Dictionary As Object = Activator.CreateInstance(Type)
            Dim Dictionary2 As IDictionary = DirectCast(Dictionary, IDictionary)

            For Each Child As Xml.XmlNode In Element.ChildNodes
                If [String].Equals(Child.Name, "Entry", StringComparison.InvariantCulture) Then
                    Dim Key As Xml.XmlNode = Child.SelectSingleNode("Key")
                    Dim Value As Xml.XmlNode = Child.SelectSingleNode("Value")

                    Dim Key2 As Object = ReadValueValue(DirectCast(Key, Xml.XmlElement), [Object], Member, KeyType, EditorVersion)
                    Dim Value2 As Object = ReadValueValue(DirectCast(Value, Xml.XmlElement), [Object], Member, ValueType, EditorVersion)
                    ' IDictionary.Add rejects a repeated key, so a document with two equal keys
                    ' fails here.
                    Dictionary2.Add(Key2, Value2)
                End If
            Next

            Return Dictionary
        End Function

        ''' <summary>
        ''' Reads one value of the given Type from an element, mirroring WriteValueValue's choices.
        ''' For most scalar types a missing attribute returns Nothing rather than throwing.
        ''' </summary>
        Private Shared Function ReadValueValue(Element As Xml.XmlElement, [Object] As Object, Member As Reflection.MemberInfo, Type As Type, EditorVersion As Version) As Object
            ' The data check comes first as on export: base64 bytes, decoded as UTF-16 text when
            ' the member is a String.
            If ReflectionUtil.IsMemberData(Member) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Dim Bytes As Byte() = Convert.FromBase64String(ValueAttribute.Value)
                    If Type Is GetType(String) Then
                        Return System.Text.Encoding.Unicode.GetString(Bytes)
                    Else
                        Return Bytes
                    End If
                End If

            ElseIf Type.IsArray Then
                Dim ElementType As Type = Type.GetElementType()
                Return ReadValueArrayValue(Element, [Object], Member, ElementType, EditorVersion)

            ElseIf Type.IsGenericType AndAlso (Type.GetGenericTypeDefinition Is GetType(List(Of ))) Then
                Dim ElementType As Type = Type.GetGenericArguments()(0)
                Return ReadValueListValue(Element, [Object], Member, ElementType, Type, EditorVersion)

            ElseIf Type Is GetType(UInt32) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return ParseUInt32(ValueAttribute.Value)
                End If

            ElseIf Type Is GetType(Single) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return ParseSingle(ValueAttribute.Value)
                End If

            ElseIf Type Is GetType(SlimDX.Vector3) Then
                ' Only X decides whether the vector is present; once it is, Y and Z must exist.
                Dim XAttribute As Xml.XmlAttribute = Element.Attributes("X")
                If XAttribute Is Nothing Then
                    Return Nothing
                Else
                    Dim X As Single = ParseSingle(XAttribute.Value)
                    Dim Y As Single = ParseSingle(Element.Attributes("Y").Value)
                    Dim Z As Single = ParseSingle(Element.Attributes("Z").Value)
                    Return New SlimDX.Vector3(X, Y, Z)
                End If

            ElseIf Type Is GetType(String) Then
                Dim StringValue As String
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    StringValue = Nothing
                Else
                    StringValue = ValueAttribute.Value
                End If

                ' Data is only honoured for 4.3.1 and later documents, the same version from which
                ' Export writes it.
                If EditorVersion >= New Version(4, 3, 1) Then
                    Dim DataAttribute As Xml.XmlAttribute = Element.Attributes("Data")
                    If DataAttribute IsNot Nothing Then
                        Dim Data As Byte() = Convert.FromBase64String(DataAttribute.Value)
                        Dim DataString As String = System.Text.Encoding.GetEncoding(1252).GetString(Data)
                        ' Data's full string is used when Value is absent or when Data after
                        ' ZeroTerminate equals Value; if they differ, Value is returned, so an
                        ' edited Value takes precedence over stale Data.
                        If (StringValue Is Nothing) OrElse (DataString.ZeroTerminate() = StringValue) Then
                            Return DataString
                        End If
                    End If
                End If

                Return StringValue

            ElseIf Type.IsEnum Then
                ' The underlying integer is read through the same branches used for plain numbers.
                Dim EnumType As Type = [Enum].GetUnderlyingType(Type)
                Return ReadValueValue(Element, [Object], Member, EnumType, EditorVersion)

            ElseIf Type Is GetType(Drawing.Color) Then
                Dim RedAttribute As Xml.XmlAttribute = Element.Attributes("Red")
                If RedAttribute Is Nothing Then
                    Return Nothing
                Else
                    ' Alpha is optional and defaults to 255, matching Export, which leaves it out
                    ' for opaque colours.
                    Dim AlphaAttribute As Xml.XmlAttribute = Element.Attributes("Alpha")
                    Dim Alpha As Integer
                    If AlphaAttribute Is Nothing Then
                        Alpha = 255
                    Else
                        Alpha = XmlConvert.ToInt32(AlphaAttribute.Value)
                    End If

                    Dim Red As Integer = XmlConvert.ToInt32(RedAttribute.Value)
                    Dim Green As Integer = XmlConvert.ToInt32(Element.Attributes("Green").Value)
                    Dim Blue As Integer = XmlConvert.ToInt32(Element.Attributes("Blue").Value)

                    Return Drawing.Color.FromArgb(Alpha, Red, Green, Blue)

                End If

            ElseIf Type Is GetType(Int32) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return XmlConvert.ToInt32(ValueAttribute.Value)
                End If

            ElseIf Type Is GetType(SlimDX.Matrix) Then
                ' M11 decides presence; once it is found, all sixteen M attributes must exist.
                Dim M11Attribute As Xml.XmlAttribute = Element.Attributes("M11")
                If M11Attribute Is Nothing Then
                    Return Nothing
                Else
                    Return New SlimDX.Matrix With {
                        .M11 = ParseSingle(M11Attribute.Value), .M12 = ParseSingle(Element.Attributes("M12").Value), .M13 = ParseSingle(Element.Attributes("M13").Value), .M14 = ParseSingle(Element.Attributes("M14").Value),
                        .M21 = ParseSingle(Element.Attributes("M21").Value), .M22 = ParseSingle(Element.Attributes("M22").Value), .M23 = ParseSingle(Element.Attributes("M23").Value), .M24 = ParseSingle(Element.Attributes("M24").Value),
                        .M31 = ParseSingle(Element.Attributes("M31").Value), .M32 = ParseSingle(Element.Attributes("M32").Value), .M33 = ParseSingle(Element.Attributes("M33").Value), .M34 = ParseSingle(Element.Attributes("M34").Value),
                        .M41 = ParseSingle(Element.Attributes("M41").Value), .M42 = ParseSingle(Element.Attributes("M42").Value), .M43 = ParseSingle(Element.Attributes("M43").Value), .M44 = ParseSingle(Element.Attributes("M44").Value)
                    }
                End If

            ElseIf Type Is GetType(SlimDX.Vector2) Then
                Dim XAttribute As Xml.XmlAttribute = Element.Attributes("X")
                If XAttribute Is Nothing Then
                    Return Nothing
                Else
                    Dim X As Single = ParseSingle(XAttribute.Value)
                    Dim Y As Single = ParseSingle(Element.Attributes("Y").Value)
                    Return New SlimDX.Vector2(X, Y)
                End If

            ElseIf Type Is GetType(SlimDX.Quaternion) Then
                Dim XAttribute As Xml.XmlAttribute = Element.Attributes("X")
                If XAttribute Is Nothing Then
                    Return Nothing
                Else
                    Dim X As Single = ParseSingle(XAttribute.Value)
                    Dim Y As Single = ParseSingle(Element.Attributes("Y").Value)
                    Dim Z As Single = ParseSingle(Element.Attributes("Z").Value)
                    Dim W As Single = ParseSingle(Element.Attributes("W").Value)
                    Return New SlimDX.Quaternion(X, Y, Z, W)
                End If

            ElseIf Type Is GetType(UInt16) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return XmlConvert.ToUInt16(ValueAttribute.Value)
                End If

            ElseIf Type Is GetType(Byte) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return XmlConvert.ToByte(ValueAttribute.Value)
                End If

            ElseIf Type Is GetType(SByte) Then
                Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                If ValueAttribute Is Nothing Then
                    Return Nothing
                Else
                    Return XmlConvert.ToSByte(ValueAttribute.Value)
                End If

            Else
                ' Attribute-driven nested types are tried before the remaining cases, and the new
                ' instance is filled from this element's own Value children.
                Dim NewValue As Object = ChunkSpecialCases.CreateValuesValue(Type, [Object], EditorVersion)
                If NewValue IsNot Nothing Then
                    ReadValues(Element, NewValue, EditorVersion)
                    Return NewValue
                ElseIf Type.IsGenericType AndAlso (Type.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then
                    Dim Type2 As Type = Type.GetGenericArguments()(0)
                    Return ReadValueValue(Element, [Object], Member, Type2, EditorVersion)

                ElseIf Type Is GetType(Boolean) Then
                    Dim ValueAttribute As Xml.XmlAttribute = Element.Attributes("Value")
                    If ValueAttribute Is Nothing Then
                        Return Nothing
                    Else
                        Return XmlConvert.ToBoolean(ValueAttribute.Value)
                    End If

                ElseIf Type.IsGenericType AndAlso (Type.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,))) Then
                    Dim KeyType As Type = Type.GetGenericArguments()(0)
                    Dim ValueType As Type = Type.GetGenericArguments()(1)

                    Return ReadValueDictionaryValue(Element, [Object], Member, KeyType, ValueType, Type, EditorVersion)

                Else
                    ' Types that Export cannot write are refused here too.
                    Throw New NotImplementedException
                End If
            End If
        End Function

        ''' <summary>
        ''' Takes the target type from the member's declared type, not from any runtime value, since
        ''' the member may currently hold Nothing.
        ''' </summary>
        Private Shared Function ReadValueValue(Element As Xml.XmlElement, [Object] As Object, Member As Reflection.MemberInfo, EditorVersion As Version) As Object
            Dim Type As Type
            If GetType(Reflection.PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Type = DirectCast(Member, Reflection.PropertyInfo).PropertyType
            Else
                Type = DirectCast(Member, Reflection.FieldInfo).FieldType
            End If

            Return ReadValueValue(Element, [Object], Member, Type, EditorVersion)
        End Function

        ''' <summary>
        ''' Reads one Value element into the member it names, on a chunk or on a nested object.
        ''' </summary>
        Private Shared Sub ReadValue(Element As Xml.XmlElement, [Object] As Object, EditorVersion As Version)
            Dim Type As Type = [Object].GetType()

            Dim MemberName As String = ChunkSpecialCases.BackwardsCompatibility.GetValueMemberName(Type, Element.Attributes("Name").Value, EditorVersion)
            ' The first member with that name is used; the name must match a member of the
            ' object's runtime type.
            Dim Member As Reflection.MemberInfo = Type.GetMember(MemberName)(0)
            Dim Value As Object = ReadValueValue(Element, [Object], Member, EditorVersion)

            ' The special-case setter runs first, and the reflection setter runs only when it
            ' declines.
            If Not ChunkSpecialCases.SetValue(Member, [Object], Value) Then
                If GetType(Reflection.PropertyInfo).IsAssignableFrom(Member.GetType) Then
                    DirectCast(Member, Reflection.PropertyInfo).SetValue([Object], Value)
                Else
                    DirectCast(Member, Reflection.FieldInfo).SetValue([Object], Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Used for nested objects: only Value children count, and Chunk elements are not expected
        ''' here.
        ''' </summary>
        Private Shared Sub ReadValues(Element As Xml.XmlElement, [Object] As Object, EditorVersion As Version)
            For Each Child As Xml.XmlNode In Element.ChildNodes
                If [String].Equals(Child.Name, "Value", StringComparison.InvariantCulture) Then
                    ReadValue(DirectCast(Child, Xml.XmlElement), [Object], EditorVersion)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Processes Value and Chunk children in document order, so values come before children
        ''' when the file follows Export's layout.
        ''' </summary>
        Private Shared Sub ReadValuesAndChildren(Element As Xml.XmlElement, Chunk As Chunk, EditorVersion As Version)
            For Each Child As Xml.XmlNode In Element.ChildNodes
                If [String].Equals(Child.Name, "Value", StringComparison.InvariantCulture) Then
                    ReadValue(DirectCast(Child, Xml.XmlElement), Chunk, EditorVersion)
                ElseIf [String].Equals(Child.Name, "Chunk", StringComparison.InvariantCulture) Then
                    ' Nested chunks are never filtered, because the callback only applies to
                    ' top-level chunks, and each one is attached to the end of this chunk with the
                    ' ReadChildren reason.
                    ReadChunk(DirectCast(Child, Xml.XmlElement), Chunk.File, EditorVersion, Nothing).Add(Chunk, -1, ChangeReasons.ReadChildren)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reports the current supported type through ChunkType, but builds the chunk as the class
        ''' this editor version used.
        ''' </summary>
        Private Shared Function CreateChunk(File As File, Identifier As Chunk.Types, ByRef ChunkType As Type, EditorVersion As Version) As Chunk
            Dim Arguments As Object() = Nothing
            ChunkType = GetChunkSupportedType(Identifier, Arguments)

            Dim CompatibilityChunkType As Type = ChunkSpecialCases.BackwardsCompatibility.GetChunkType(Identifier, ChunkType, EditorVersion)

            Return P3DXML.CreateChunk(File, Identifier, CompatibilityChunkType, Arguments)
        End Function

        ''' <summary>
        ''' Returns Nothing when the callback rejects the top-level identifier, before any object is
        ''' built.
        ''' </summary>
        Private Shared Function ReadChunk(Element As Xml.XmlElement, File As File, EditorVersion As Version, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk
            Dim Identifier As Chunk.Types = CType(ParseUInt32(Element.Attributes("Type").Value), Chunk.Types)

            If (ShouldIncludeRootChunkCallback IsNot Nothing) AndAlso (Not ShouldIncludeRootChunkCallback(Identifier)) Then
                Return Nothing
            Else
                Dim ChunkType As Type = Nothing
                Dim Chunk As Chunk = CreateChunk(File, Identifier, ChunkType, EditorVersion)
                ReadValuesAndChildren(Element, Chunk, EditorVersion)

                ' When an older class was used for reading, the chunk goes through Clone against
                ' its file before it is returned.
                If Chunk.GetType IsNot ChunkType Then
                    Chunk = Chunk.Clone(Chunk.File)
                End If

                Return Chunk
            End If
        End Function

        ''' <summary>
        ''' Reads the root element and reports its editor version and whether it was a whole file.
        ''' The version attribute must be present because every later choice depends on it.
        ''' </summary>
        Private Shared Function Read(Element As Xml.XmlElement, File As File, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef IsWholeFile As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            EditorVersion = New Version(Element.Attributes("MeldaraPure3DEditorVersion").Value)

            ' Container names are compared case-insensitively, while Chunk child names are
            ' compared exactly.
            IsWholeFile = [String].Equals(Element.Name, "Pure3DFile", StringComparison.OrdinalIgnoreCase)
            If IsWholeFile OrElse [String].Equals(Element.Name, "Pure3DChunks", StringComparison.OrdinalIgnoreCase) Then
                Dim Chunks As New List(Of Chunk)
                ' Only Chunk children of a container are read; the filter can drop some, so the
                ' array may be shorter than the number of children, or empty.
                For Each Child As Xml.XmlNode In Element.ChildNodes
                    If [String].Equals(Child.Name, "Chunk", StringComparison.InvariantCulture) Then
                        Dim Chunk As Chunk = ReadChunk(DirectCast(Child, Xml.XmlElement), File, EditorVersion, ShouldIncludeRootChunkCallback)
                        If Chunk IsNot Nothing Then
                            Chunks.Add(Chunk)
                        End If
                    End If
                Next

                Return Chunks.ToArray()
            Else
                ' Any other root name is taken as a single chunk element, giving an array of zero
                ' or one chunk.
                Dim Chunk As Chunk = ReadChunk(Element, File, EditorVersion, ShouldIncludeRootChunkCallback)
                If Chunk Is Nothing Then
                    Return {}
                Else
                    Return {Chunk}
                End If
            End If
        End Function

        Public Shared Function Read(Document As Xml.XmlDocument, File As File, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef IsWholeFile As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Return Read(Document.DocumentElement, File, EditorVersion, IsWholeFile, ShouldIncludeRootChunkCallback)
        End Function

        ''' <summary>
        ''' Setting XmlResolver to Nothing stops external DTDs and entities from being fetched while
        ''' the document loads.
        ''' </summary>
        Public Shared Function Read(Reader As IO.TextReader, File As File, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef IsWholeFile As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Dim Document As New Xml.XmlDocument
            Document.XmlResolver = Nothing
            Document.Load(Reader)
            Return Read(Document, File, EditorVersion, IsWholeFile, ShouldIncludeRootChunkCallback)
        End Function

        Public Shared Function Read(Stream As IO.Stream, File As File, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef IsWholeFile As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            ' Disposing the StreamReader also closes the caller's stream.
            Using StreamReader As New IO.StreamReader(Stream)
                Return Read(StreamReader, File, EditorVersion, IsWholeFile, ShouldIncludeRootChunkCallback)
            End Using
        End Function

        Public Shared Function Read(Path As String, File As File, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef IsWholeFile As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Using FileStream As IO.FileStream = IO.File.OpenRead(Path)
                Return Read(FileStream, File, EditorVersion, IsWholeFile, ShouldIncludeRootChunkCallback)
            End Using
        End Function

        ''' <summary>
        ''' Attaches chunks to Parent in order. A real Index advances by one per chunk so they stay
        ''' consecutive (for example 3, 4, 5 for three chunks); -1 is passed unchanged to every
        ''' call.
        ''' </summary>
        Public Shared Sub Add(Chunks As Chunk(), Parent As Chunk, Index As Integer, Optional Load As Boolean = False)
            For Each Chunk In Chunks
                ' Load selects ChangeReasons.Load; otherwise the enum's default value is passed.
                Chunk.Add(Parent, Index, If(Load, ChangeReasons.Load, Nothing))
                If Index <> -1 Then
                    Index += 1
                End If
            Next
        End Sub


        ''' <summary>
        ''' Reads chunks into Parent's file and then attaches them to Parent at Index; here File
        ''' returns the whole-file flag.
        ''' </summary>
        Public Shared Function Read(Parent As Chunk, Index As Integer, Reader As IO.TextReader, Optional Load As Boolean = False, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef File As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Dim Chunks As Chunk() = Read(Reader, Parent.File, EditorVersion, File, ShouldIncludeRootChunkCallback)
            Add(Chunks, Parent, Index, Load)
            Return Chunks
        End Function

        ''' <summary>
        ''' The StreamReader is disposed after reading, which closes the stream.
        ''' </summary>
        Public Shared Function Read(Parent As Chunk, Index As Integer, Stream As IO.Stream, Optional Load As Boolean = False, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef File As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Using StreamReader As New IO.StreamReader(Stream)
                Return Read(Parent, Index, StreamReader, Load, EditorVersion, File, ShouldIncludeRootChunkCallback)
            End Using
        End Function

        ''' <summary>
        ''' Opens the path read-only and closes it after the chunks are attached.
        ''' </summary>
        Public Shared Function Read(Parent As Chunk, Index As Integer, Path As String, Optional Load As Boolean = False, Optional ByRef EditorVersion As Version = Nothing, Optional ByRef File As Boolean = False, Optional ShouldIncludeRootChunkCallback As Func(Of Chunk.Types, Boolean) = Nothing) As Chunk()
            Using FileStream As IO.FileStream = IO.File.OpenRead(Path)
                Return Read(Parent, Index, FileStream, Load, EditorVersion, File, ShouldIncludeRootChunkCallback)
            End Using
        End Function

    End Class

End Class
