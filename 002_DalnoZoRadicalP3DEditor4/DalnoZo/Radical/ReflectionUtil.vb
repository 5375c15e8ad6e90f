Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace DalnoZo.Radical
    ''' <summary>
    ''' Marks a member whose value is raw data, shown and saved as bytes (Byte() members are data
    ''' without it).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class DataAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a number member that is shown and saved in hexadecimal.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class HexAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a number member that holds four characters (a FourCC).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class FourCCAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' What the value editors and the XML export need to know of the members of chunk classes.
    ''' Members are hidden with Browsable(False) and renamed with DisplayName.
    ''' </summary>
    Public Module ReflectionUtil
        Public Function IsMemberData(Member As MemberInfo) As Boolean
            Return Member.IsDefined(GetType(DataAttribute), True) OrElse GetMemberType(Member) Is GetType(Byte())
        End Function

        Public Function IsMemberHex(Member As MemberInfo) As Boolean
            Return Member.IsDefined(GetType(HexAttribute), True)
        End Function

        Public Function IsMemberFourCC(Member As MemberInfo) As Boolean
            Return Member.IsDefined(GetType(FourCCAttribute), True)
        End Function

        Public Function IsMemberHidden(Member As MemberInfo) As Boolean
            Dim Browsable As BrowsableAttribute = Member.GetCustomAttribute(Of BrowsableAttribute)(True)
            Return Browsable IsNot Nothing AndAlso Not Browsable.Browsable
        End Function

        Private Function GetMemberType(Member As MemberInfo) As Type
            If TypeOf Member Is FieldInfo Then Return DirectCast(Member, FieldInfo).FieldType
            If TypeOf Member Is PropertyInfo Then Return DirectCast(Member, PropertyInfo).PropertyType
            Return Nothing
        End Function

        ''' <summary>
        ''' "Word Word" from a name such as WordWord when Spaces is set.
        ''' </summary>
        Private Function SpaceName(Name As String, Spaces As Boolean) As String
            Return If(Spaces, Text.RegularExpressions.Regex.Replace(Name, "(?<=[a-z])(?=[A-Z0-9])|(?<=[0-9]|[A-Z0-9][A-Z])(?=[A-Z][a-z])", " "), Name)
        End Function

        ''' <summary>
        ''' The member's DisplayName if it has one, else its name. No member has a name of its
        ''' own for legacy names, so LegacyNames changes nothing here.
        ''' </summary>
        Public Function GetMemberDisplayName(Member As MemberInfo, Spaces As Boolean, LegacyNames As Boolean) As String
            Dim DisplayName As DisplayNameAttribute = Member.GetCustomAttribute(Of DisplayNameAttribute)(True)
            Return If(DisplayName IsNot Nothing, DisplayName.DisplayName, SpaceName(Member.Name, Spaces))
        End Function

        ''' <summary>
        ''' The display name of the enum member with this value, or Nothing if none has it.
        ''' </summary>
        Public Function GetEnumValueDisplayName(EnumType As Type, Value As Object, Spaces As Boolean, LegacyNames As Boolean) As String
            Dim Name As String = [Enum].GetName(EnumType, Value)
            If Name Is Nothing Then Return Nothing
            Return GetMemberDisplayName(EnumType.GetField(Name), Spaces, LegacyNames)
        End Function

        ''' <summary>
        ''' The element type of an array or generic list.
        ''' </summary>
        <Extension>
        Public Function GetListItemType(ListType As Type) As Type
            If ListType.IsArray Then Return ListType.GetElementType()
            Dim ListInterface As Type = ListType.GetInterfaces().Concat({ListType}).FirstOrDefault(Function(I) I.IsGenericType AndAlso I.GetGenericTypeDefinition() Is GetType(IList(Of )))
            Return If(ListInterface Is Nothing, GetType(Object), ListInterface.GetGenericArguments()(0))
        End Function

        ''' <summary>
        ''' The value type of a generic dictionary; KeyType gets its key type.
        ''' </summary>
        <Extension>
        Public Function GetDictionaryItemType(DictionaryType As Type, ByRef KeyType As Type) As Type
            Dim DictionaryInterface As Type = DictionaryType.GetInterfaces().Concat({DictionaryType}).FirstOrDefault(Function(I) I.IsGenericType AndAlso I.GetGenericTypeDefinition() Is GetType(IDictionary(Of ,)))
            If DictionaryInterface Is Nothing Then
                KeyType = GetType(Object)
                Return GetType(Object)
            End If
            KeyType = DictionaryInterface.GetGenericArguments()(0)
            Return DictionaryInterface.GetGenericArguments()(1)
        End Function
    End Module
End Namespace
