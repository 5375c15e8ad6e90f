Imports System.IO
Imports System.Reflection

Namespace DalnoZo.Radical.Pure3D
    ''' <summary>
    ''' Marks a class whose objects, held in a member of a chunk class (e.g. a list of glyphs),
    ''' are written to Pure3D XML as nested values (their own public fields and properties).
    ''' Subclasses of a marked class are marked too.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct, Inherited:=True)>
    Public Class P3DXMLValuesAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a member of a chunk class that is not written to Pure3D XML.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class P3DXMLIgnoreAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' What the Pure3D XML export and import learn from the attributes of the chunk classes.
    ''' </summary>
    Public Module P3DXMLAttributes
        ''' <summary>
        ''' True for the classes marked P3DXMLValues (or deriving from one).
        ''' </summary>
        Public Function CanWriteValueValues(Type As Type) As Boolean
            Return Type IsNot Nothing AndAlso Type.IsDefined(GetType(P3DXMLValuesAttribute), True)
        End Function

        ''' <summary>
        ''' False for the members marked P3DXMLIgnore.
        ''' </summary>
        Public Function ShouldWriteValue(Member As MemberInfo) As Boolean
            Return Not Member.IsDefined(GetType(P3DXMLIgnoreAttribute), True)
        End Function
    End Module

    ''' <summary>
    ''' A four-character code (e.g. a shader parameter name) as 4 bytes, padded with zero bytes.
    ''' </summary>
    Friend NotInheritable Class FourCharacterCode
        Private Shared ReadOnly Encoding As Text.Encoding = Text.Encoding.GetEncoding(1252)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The characters before the first zero byte.
        ''' </summary>
        Public Shared Function Read(Reader As BinaryReader) As String
            Dim Bytes As Byte() = Reader.ReadBytes(4)
            If Bytes.Length < 4 Then Throw New EndOfStreamException("The chunk ends inside a four-character code.")
            Dim Length As Integer = Array.IndexOf(Bytes, CByte(0))
            Return Encoding.GetString(Bytes, 0, If(Length < 0, 4, Length))
        End Function

        Public Shared Sub Write(Writer As BinaryWriter, Value As String)
            Dim Bytes As Byte() = Encoding.GetBytes(If(Value, ""))
            If Bytes.Length > 4 Then Throw New ArgumentException("A four-character code is longer than 4 characters: " & Value)
            Writer.Write(Bytes)
            Writer.Write(New Byte(3 - Bytes.Length) {})
        End Sub
    End Class
End Namespace
