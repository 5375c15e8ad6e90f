Imports Microsoft.Win32

Namespace DalnoZo
    ''' <summary>
    ''' Named values in sections. A Section of Nothing means the settings' own level.
    ''' </summary>
    Public MustInherit Class Settings
        ''' <summary>
        ''' Implementations return Nothing for a missing key. The typed getters below rely on that,
        ''' testing or casting the result rather than assuming its type.
        ''' </summary>
        Public MustOverride Function GetValue(Section As String, Key As String) As Object
        Public MustOverride Sub SetValue(Section As String, Key As String, Value As Object)

        Public Function GetString(Section As String, Key As String) As String
            ' TryCast gives Nothing when the value is missing or of another type, such as a string
            ' array stored under the same key.
            Return TryCast(GetValue(Section, Key), String)
        End Function

        Public Function GetStrings(Section As String, Key As String) As String()
            Return TryCast(GetValue(Section, Key), String())
        End Function

        Public Function GetBoolean(Section As String, Key As String, [Default] As Boolean) As Boolean
            Dim Value As Object = GetValue(Section, Key)
            ' Booleans are stored as the integers 1 and 0 by the Boolean Set overload, so any
            ' non-zero integer reads as True. A missing value, or one of another type such as the
            ' string "1", gives Default.
            Return If(TypeOf Value Is Integer, CInt(Value) <> 0, [Default])
        End Function

        Public Sub [Set](Section As String, Key As String, Value As String)
            SetValue(Section, Key, Value)
        End Sub

        Public Sub [Set](Section As String, Key As String, Value As String())
            SetValue(Section, Key, Value)
        End Sub

        Public Sub [Set](Section As String, Key As String, Value As Boolean)
            ' RegistryKey.SetValue stores an Integer as a DWORD, which reads back as an Integer,
            ' the type GetBoolean tests for.
            SetValue(Section, Key, If(Value, 1, 0))
        End Sub
    End Class

    ''' <summary>
    ''' Settings kept under HKEY_CURRENT_USER\Software\Name; each section is a subkey.
    ''' </summary>
    Public Class RegistrySettings
        Inherits Settings

        Private ReadOnly KeyPath As String

        Public Sub New(Name As String)
            KeyPath = "Software\" & Name
        End Sub

        Private Function GetKeyPath(Section As String) As String
            ' For example, section "View" gives Software\Name\View, and "View\Grid" gives a deeper
            ' subkey.
            Return If(Section Is Nothing, KeyPath, KeyPath & "\" & Section)
        End Function

        Public Overrides Function GetValue(Section As String, Key As String) As Object
            ' OpenSubKey opens the key read-only and returns Nothing when it does not exist, so
            ' reading never creates keys.
            Using RegistryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetKeyPath(Section))
                Return If(RegistryKey Is Nothing, Nothing, RegistryKey.GetValue(Key))
            End Using
        End Function

        Public Overrides Sub SetValue(Section As String, Key As String, Value As Object)
            ' CreateSubKey opens the key for writing, creating it and any missing parent keys
            ' first.
            Using RegistryKey As RegistryKey = Registry.CurrentUser.CreateSubKey(GetKeyPath(Section))
                RegistryKey.SetValue(Key, Value)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A named section of a parent's settings, whose own sections nest inside it.
    ''' </summary>
    Public Class SubSettings
        Inherits Settings

        Private ReadOnly Parent As Settings
        Private ReadOnly Name As String

        Public Sub New(Parent As Settings, Name As String)
            Me.Parent = Parent
            Me.Name = Name
        End Sub

        Private Function GetSection(Section As String) As String
            ' Nesting builds paths outward. For example,
            ' SubSettings(SubSettings(RegistrySettings("App"), "A"), "B") with section "C" passes
            ' "B\C" to the inner one, which passes "A\B\C", ending at Software\App\A\B\C.
            Return If(Section Is Nothing, Name, Name & "\" & Section)
        End Function

        Public Overrides Function GetValue(Section As String, Key As String) As Object
            Return Parent.GetValue(GetSection(Section), Key)
        End Function

        Public Overrides Sub SetValue(Section As String, Key As String, Value As Object)
            Parent.SetValue(GetSection(Section), Key, Value)
        End Sub
    End Class
End Namespace
