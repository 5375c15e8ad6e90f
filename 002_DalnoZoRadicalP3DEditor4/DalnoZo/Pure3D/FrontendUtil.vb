Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' Frontend projects, screens and pages as XML documents. Each chunk is an element named after
    ''' its type ("Chunk" with a Type attribute for a type without a name), its fields are
    ''' attributes (an array field is one element per item, named after the field, except byte
    ''' arrays, which are Base64 attributes), its children are child elements. A project document
    ''' names its pages and screens only, in their order: each is a document of its own, in the
    ''' project's page or screen folder.
    ''' </summary>
    Public Module FrontendUtil
        Public Function CreateWriterSettings() As XmlWriterSettings
            Return New XmlWriterSettings With {.Indent = True, .IndentChars = vbTab}
        End Function

        Public Sub WriteProjectDocument(Writer As XmlWriter, Chunk As FrontendProjectChunk)
            WriteDocument(Writer, Chunk)
        End Sub

        Public Sub WriteScreenDocument(Writer As XmlWriter, Chunk As FrontendScreenChunk)
            WriteDocument(Writer, Chunk)
        End Sub

        Public Sub WritePageDocument(Writer As XmlWriter, Chunk As FrontendPageChunk)
            WriteDocument(Writer, Chunk)
        End Sub

        ''' <summary>
        ''' Reads the project document, then each page and screen document it names (from the
        ''' folders the project gives, under the project document's folder) in place of the
        ''' project's children.
        ''' </summary>
        Public Sub UpdateFrontendProjectChunk(Chunk As FrontendProjectChunk, FileName As String, Reason As ChangeReasons)
            Dim Element As XmlElement = LoadDocument(FileName)
            Dim Folder As String = Path.GetDirectoryName(FileName)
            Dim Pages As HashSet(Of String) = GetPageNames(Element)
            ReadFields(Chunk, Element)
            ReadChildren(Chunk, Element, Reason, Sub(ChildElement)
                                                     Dim Name As String = ChildElement.GetAttribute("Name")
                                                     If ChildElement.Name = GetElementName(Pure3D.Chunk.Types.FrontendPage) Then
                                                         ReadPage(Chunk, Folder, Name, -1, Reason)
                                                     Else
                                                         Dim Screen As New FrontendScreenChunk(Chunk.File, Pure3D.Chunk.Types.FrontendScreen)
                                                         UpdateFrontendScreenChunk(Screen, LoadDocument(Path.Combine(Folder, Chunk.ScreenPath.Replace("\"c, Path.DirectorySeparatorChar), Path.GetFileName(Name.Replace("\"c, Path.DirectorySeparatorChar)))), Chunk, Folder, Pages, -1, Reason)
                                                         Screen.Add(Chunk, -1, Reason)
                                                     End If
                                                 End Sub)
            Chunk.OnDataChanged(Reason)
        End Sub

        ''' <summary>
        ''' Reads the screen from its document. With a Project (in a project import), each page
        ''' the screen names that is not in Pages (the pages the project document names, or read
        ''' already) and whose document is there is read too and put into the project at Index
        ''' (-1 appends); the index after them is returned.
        ''' </summary>
        Public Function UpdateFrontendScreenChunk(Chunk As FrontendScreenChunk, Element As XmlElement, Project As FrontendProjectChunk, Folder As String, Pages As HashSet(Of String), Index As Integer, Reason As ChangeReasons) As Integer
            ReadFields(Chunk, Element)
            ReadChildren(Chunk, Element, Reason, Nothing)
            Chunk.OnDataChanged(Reason)
            If Project IsNot Nothing Then
                For Each PageName As String In Chunk.PageNames
                    If Not Pages.Contains(PageName) AndAlso IO.File.Exists(GetPagePath(Project, Folder, PageName)) Then
                        Pages.Add(PageName)
                        Index = ReadPage(Project, Folder, PageName, Index, Reason)
                    End If
                Next
            End If
            Return Index
        End Function

        ''' <summary>
        ''' Reads the page and its children from its document.
        ''' </summary>
        Public Sub UpdateFrontendPageChunk(Chunk As FrontendPageChunk, Element As XmlElement, Reason As ChangeReasons)
            ReadFields(Chunk, Element)
            ReadChildren(Chunk, Element, Reason, Nothing)
            Chunk.OnDataChanged(Reason)
        End Sub

        Private Function ReadPage(Project As FrontendProjectChunk, Folder As String, Name As String, Index As Integer, Reason As ChangeReasons) As Integer
            Dim Page As New FrontendPageChunk(Project.File, Pure3D.Chunk.Types.FrontendPage)
            UpdateFrontendPageChunk(Page, LoadDocument(GetPagePath(Project, Folder, Name)), Reason)
            Page.Add(Project, Index, Reason)
            Return If(Index = -1, -1, Index + 1)
        End Function

        Private Function GetPagePath(Project As FrontendProjectChunk, Folder As String, Name As String) As String
            Return Path.Combine(Folder, (Project.PagePath & Name).Replace("\"c, Path.DirectorySeparatorChar))
        End Function

        Private Function GetPageNames(Element As XmlElement) As HashSet(Of String)
            Return New HashSet(Of String)(Element.ChildNodes.OfType(Of XmlElement)().Where(Function(Child) Child.Name = GetElementName(Pure3D.Chunk.Types.FrontendPage)).Select(Function(Child) Child.GetAttribute("Name")))
        End Function

        ''' <summary>
        ''' The document's element. With no resolver, DTDs and external entities are not fetched.
        ''' </summary>
        Private Function LoadDocument(FileName As String) As XmlElement
            Dim Document As New XmlDocument With {.XmlResolver = Nothing}
            Document.Load(FileName)
            Return Document.DocumentElement
        End Function

        Private Function GetElementName(Type As Pure3D.Chunk.Types) As String
            Return If([Enum].IsDefined(GetType(Pure3D.Chunk.Types), Type), Type.ToString(), "Chunk")
        End Function

        ''' <summary>
        ''' The public fields of the chunk's class below Chunk, those of the base classes first.
        ''' </summary>
        Private Function GetFields(Chunk As Chunk) As List(Of FieldInfo)
            Dim Fields As New List(Of FieldInfo)
            Dim Type As Type = Chunk.GetType()
            While Type IsNot GetType(Pure3D.Chunk)
                Fields.InsertRange(0, Type.GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly))
                Type = Type.BaseType
            End While
            Return Fields
        End Function

        Private Function IsList(Field As FieldInfo) As Boolean
            Return Field.FieldType.IsArray AndAlso Field.FieldType IsNot GetType(Byte())
        End Function

        Private Sub WriteDocument(Writer As XmlWriter, Chunk As Chunk)
            Writer.WriteStartDocument()
            WriteChunk(Writer, Chunk, False)
            Writer.WriteEndDocument()
        End Sub

        ''' <summary>
        ''' Writes the chunk's element; NameOnly writes only its name (a project's page or screen).
        ''' </summary>
        Private Sub WriteChunk(Writer As XmlWriter, Chunk As Chunk, NameOnly As Boolean)
            Writer.WriteStartElement(GetElementName(Chunk.Type))
            If GetElementName(Chunk.Type) = "Chunk" Then Writer.WriteAttributeString("Type", ToText(CUInt(Chunk.Type)))
            Dim Fields As List(Of FieldInfo) = GetFields(Chunk).Where(Function(Field) Not NameOnly OrElse Field.Name = "Name").ToList()
            For Each Field As FieldInfo In Fields.Where(Function(F) Not IsList(F))
                Writer.WriteAttributeString(Field.Name, ToText(Field.GetValue(Chunk)))
            Next
            For Each Field As FieldInfo In Fields.Where(AddressOf IsList)
                For Each Item As Object In DirectCast(Field.GetValue(Chunk), Array)
                    Writer.WriteElementString(Field.Name, ToText(Item))
                Next
            Next
            If Not NameOnly Then
                For Each Child As Chunk In Chunk.Children
                    WriteChunk(Writer, Child, TypeOf Chunk Is FrontendProjectChunk AndAlso (Child.IsType(Pure3D.Chunk.Types.FrontendPage, GetType(FrontendPageChunk)) OrElse Child.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk))))
                Next
            End If
            Writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Sets the chunk's fields from the element; a field without an attribute keeps its value.
        ''' </summary>
        Private Sub ReadFields(Chunk As Chunk, Element As XmlElement)
            If Element.Name <> GetElementName(Chunk.Type) Then Throw New InvalidDataException(String.Format("The element <{0}> is not a {1}.", Element.Name, GetElementName(Chunk.Type)))
            For Each Field As FieldInfo In GetFields(Chunk)
                If IsList(Field) Then
                    Dim Items As XmlElement() = Element.ChildNodes.OfType(Of XmlElement)().Where(Function(Child) Child.Name = Field.Name).ToArray()
                    Dim Values As Array = Array.CreateInstance(Field.FieldType.GetElementType(), Items.Length)
                    For i As Integer = 0 To Items.Length - 1
                        Values.SetValue(FromText(Items(i).InnerText, Field.FieldType.GetElementType()), i)
                    Next
                    Field.SetValue(Chunk, Values)
                ElseIf Element.HasAttribute(Field.Name) Then
                    Field.SetValue(Chunk, FromText(Element.GetAttribute(Field.Name), Field.FieldType))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Replaces the chunk's children with those of the element's child elements that are not
        ''' items of its array fields; ReadReference, if given, reads a project's page or screen.
        ''' </summary>
        Private Sub ReadChildren(Chunk As Chunk, Element As XmlElement, Reason As ChangeReasons, ReadReference As Action(Of XmlElement))
            For Each Child As Chunk In Chunk.Children.ToArray()
                Child.Remove(Reason)
            Next
            Dim ListNames As String() = GetFields(Chunk).Where(AddressOf IsList).Select(Function(Field) Field.Name).ToArray()
            For Each ChildElement As XmlElement In Element.ChildNodes.OfType(Of XmlElement)().Where(Function(Child) Not ListNames.Contains(Child.Name))
                If ReadReference IsNot Nothing AndAlso (ChildElement.Name = GetElementName(Pure3D.Chunk.Types.FrontendPage) OrElse ChildElement.Name = GetElementName(Pure3D.Chunk.Types.FrontendScreen)) Then
                    ReadReference(ChildElement)
                Else
                    ReadChunk(Chunk.File, ChildElement).Add(Chunk, -1, Reason)
                End If
            Next
        End Sub

        Private Function ReadChunk(File As File, Element As XmlElement) As Chunk
            Dim Type As Pure3D.Chunk.Types = If(Element.Name = "Chunk", CType(UInteger.Parse(Element.GetAttribute("Type"), CultureInfo.InvariantCulture), Pure3D.Chunk.Types), CType([Enum].Parse(GetType(Pure3D.Chunk.Types), Element.Name), Pure3D.Chunk.Types))
            Dim Chunk As Chunk = CreateChunk(File, Type)
            ReadFields(Chunk, Element)
            ReadChildren(Chunk, Element, ChangeReasons.Create, Nothing)
            Return Chunk
        End Function

        Private Function ToText(Value As Object) As String
            If TypeOf Value Is Byte() Then Return Convert.ToBase64String(DirectCast(Value, Byte()))
            If TypeOf Value Is Color Then Return DirectCast(Value, Color).ToArgb().ToString("X8")
            If TypeOf Value Is Single Then Return XmlConvert.ToString(CSng(Value))
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function

        Private Function FromText(Text As String, Type As Type) As Object
            If Type Is GetType(Byte()) Then Return Convert.FromBase64String(Text)
            If Type Is GetType(Color) Then Return Color.FromArgb(Integer.Parse(Text, NumberStyles.HexNumber, CultureInfo.InvariantCulture))
            If Type Is GetType(Single) Then Return XmlConvert.ToSingle(Text)
            If Type.IsEnum Then Return [Enum].Parse(Type, Text)
            Return Convert.ChangeType(Text, Type, CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
