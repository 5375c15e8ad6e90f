' Lists every public field and property of a Pure3D chunk, recursively, as text lines in ListBox1,
' and lets the user edit them in place. The Values list runs parallel to ListBox1.Items, and each
' entry is a chain of Value accessors. ObjectValue reads a member of an object, ValueValue reads a
' member of a struct, and ListValue and DictionaryValue index into a collection fetched from their
' parent. LoadChunk and the change and rename notifications call UpdateData, which clears both
' lists and rebuilds them through ListObjectMembers and ListItem. Double-click or Enter calls
' EditValue, which opens a hex view or writes an edit back through the chain.
Imports DalnoZo.Radical
Imports SlimDX
Imports DalnoZo.Radical.Pure3D
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Index i of ListBox1.Items and index i of Values always describe the same entry, because AddValue
''' is the only place either list grows and UpdateData clears both together; EditValue depends on
''' this pairing.
''' </summary>
Friend Class ValueChunkEditor : Implements MainWindow.IChunkEditor, IChunkListener
    ''' <summary>
    ''' Set by LoadChunk and reset to Nothing when loading lists nothing or when the chunk is
    ''' unloaded.
    ''' </summary>
    Public LoadedChunk As Chunk = Nothing
    Public Values As New List(Of Value)

    ''' <summary>
    ''' A Value stores no value of its own; each call reads again through its parent chain, so reads
    ''' and writes always reach the current state of the chunk.
    ''' </summary>
    Public MustInherit Class Value
        Public MustOverride Function GetDisplayName() As String
        Public MustOverride Function GetValue() As Object
        Public MustOverride Function GetValueType() As Type
        Public MustOverride Function IsWritable() As Boolean
        Public MustOverride Sub SetValue(ByVal Value As Object)
        Public MustOverride Function GetMember() As MemberInfo
        ''' <summary>
        ''' EditValue uses this to choose the hex viewer over normal editing; collection members
        ''' report the member of the collection that holds them.
        ''' </summary>
        Public Function IsData() As Boolean
            Return IsMemberData(GetMember())
        End Function
    End Class

    ''' <summary>
    ''' The root link of every chain, reading a member straight off a held object; Prefix comes from
    ''' ListObjectMembers and is "" for the chunk itself.
    ''' </summary>
    Public Class ObjectValue : Inherits Value
        Public Member As MemberInfo
        Public [Object] As Object
        Public Prefix As String

        Public Sub New(ByVal Member As MemberInfo, ByVal [Object] As Object, ByVal Prefix As String)
            Me.Member = Member
            Me.Object = [Object]
            Me.Prefix = Prefix
        End Sub

        Public Overrides Function GetDisplayName() As String
            Return Prefix + GetMemberDisplayName(Member, True, MainWindow.ShouldUseLegacyNames())
        End Function
        Public Overrides Function GetValue() As Object
            ' Any member that is not a PropertyInfo is cast as a field; only fields and properties
            ' are ever wrapped here.
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Return DirectCast(Member, PropertyInfo).GetValue(Me.Object, New Object() {})
            Else
                Return DirectCast(Member, FieldInfo).GetValue(Me.Object)
            End If
        End Function
        Public Overrides Function GetValueType() As Type
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Return DirectCast(Member, PropertyInfo).PropertyType
            Else
                Return DirectCast(Member, FieldInfo).FieldType
            End If
        End Function
        Public Overrides Function IsWritable() As Boolean
            ' LocatorType on Locator2Chunk is always reported read-only, whatever its accessors
            ' allow.
            If Member.DeclaringType Is GetType(Locator2Chunk) AndAlso Member.Name = "LocatorType" Then
                Return False
            ElseIf GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Return DirectCast(Member, PropertyInfo).CanWrite
            Else
                Return True
            End If
        End Function
        Public Overrides Sub SetValue(ByVal Value As Object)
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                DirectCast(Member, PropertyInfo).SetValue(Me.Object, Value, New Object() {})
            Else
                DirectCast(Member, FieldInfo).SetValue(Me.Object, Value)
            End If
        End Sub
        Public Overrides Function GetMember() As MemberInfo
            Return Member
        End Function
    End Class

    ''' <summary>
    ''' A member of a struct returned by the parent Value; since the parent hands back a boxed copy,
    ''' changes must be written back through the parent.
    ''' </summary>
    Public Class ValueValue : Inherits Value
        Public Value As Value
        Public Member As MemberInfo

        Public Sub New(ByVal Value As Value, ByVal Member As MemberInfo)
            Me.Value = Value
            Me.Member = Member
        End Sub

        Public Overrides Function GetDisplayName() As String
            Return Value.GetDisplayName + " " + GetMemberDisplayName(Member, True, MainWindow.ShouldUseLegacyNames())
        End Function
        Public Overrides Function GetValue() As Object
            Dim ValueValue As Object = Value.GetValue
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Return DirectCast(Member, PropertyInfo).GetValue(ValueValue, New Object() {})
            Else
                Return DirectCast(Member, FieldInfo).GetValue(ValueValue)
            End If
        End Function
        Public Overrides Function GetValueType() As Type
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                Return DirectCast(Member, PropertyInfo).PropertyType
            Else
                Return DirectCast(Member, FieldInfo).FieldType
            End If
        End Function
        Public Overrides Function IsWritable() As Boolean
            ' Writable only when this member has a setter (or is a field) and the parent chain is
            ' also writable, because SetValue ends by writing through the parent.
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) AndAlso Not DirectCast(Member, PropertyInfo).CanWrite Then Return False
            If Not Value.IsWritable Then Return False
            Return True
        End Function
        ''' <summary>
        ''' The boxed copy is kept as a System.ValueType reference so the reflection set below
        ''' changes that same box. For example, editing X of a Vector3 field Position reads a boxed
        ''' copy of Position, sets X on it, then stores the whole box back into Position; without
        ''' the last step only the copy would change.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal Value As Object)
            Dim ValueValue As System.ValueType = Me.Value.GetValue
            If GetType(PropertyInfo).IsAssignableFrom(Member.GetType) Then
                DirectCast(Member, PropertyInfo).SetValue(ValueValue, Value, New Object() {})
            Else
                DirectCast(Member, FieldInfo).SetValue(ValueValue, Value)
            End If
            Me.Value.SetValue(ValueValue)
        End Sub
        Public Overrides Function GetMember() As MemberInfo
            Return Member
        End Function
    End Class

    ''' <summary>
    ''' An element of an IList held by the parent; the list is fetched again on each call, so Index
    ''' must still be in range when the value is read or written.
    ''' </summary>
    Public Class ListValue : Inherits Value
        Public Value As Value
        Public Index As Integer

        Public Sub New(ByVal Value As Value, ByVal Index As Integer)
            Me.Value = Value
            Me.Index = Index
        End Sub

        Public Overrides Function GetDisplayName() As String
            ' The first element gets no number and later ones are numbered from 1, so Index 0
            ' shows "Foo List Member" and Index 2 shows "Foo List Member 3".
            Return Me.Value.GetDisplayName() + " List Member" + If(Index > 0, " " + (Index + 1).ToString(), "")
        End Function
        Public Overrides Function GetValue() As Object
            Return DirectCast(Me.Value.GetValue(), IList).Item(Index)
        End Function
        Public Overrides Function GetValueType() As Type
            Return Value.GetValueType().GetListItemType
        End Function
        Public Overrides Function IsWritable() As Boolean
            ' GetMember returns the collection's member, so elements of Chunk's Warnings and
            ' Messages lists stay read-only even inside nested lists.
            If GetMember.DeclaringType Is GetType(Chunk) Then
                If GetMember.Name = "Warnings" OrElse GetMember.Name = "Messages" Then Return False
            End If
            Return True
        End Function
        Public Overrides Sub SetValue(ByVal Value As Object)
            ' The list object returned by the parent is changed in place; the parent member itself
            ' is not reassigned.
            DirectCast(Me.Value.GetValue(), IList)(Index) = Value
        End Sub
        Public Overrides Function GetMember() As MemberInfo
            Return Value.GetMember
        End Function
    End Class

    ''' <summary>
    ''' A dictionary entry addressed by Key, looked up again on each read and write.
    ''' </summary>
    Public Class DictionaryValue : Inherits Value
        Public Value As Value
        Public Key As Object

        Public Sub New(ByVal Value As Value, ByVal Key As Object)
            Me.Value = Value
            Me.Key = Key
        End Sub

        Public Overrides Function GetDisplayName() As String
            Return Me.Value.GetDisplayName() + " Dictionary Member " + Key.ToString()
        End Function
        Public Overrides Function GetValue() As Object
            Return DirectCast(Me.Value.GetValue(), IDictionary).Item(Key)
        End Function
        Public Overrides Function GetValueType() As Type
            Return Value.GetValueType().GetDictionaryItemType(Nothing)
        End Function
        Public Overrides Function IsWritable() As Boolean
            Return True
        End Function
        Public Overrides Sub SetValue(ByVal Value As Object)
            DirectCast(Me.Value.GetValue(), IDictionary).Item(Key) = Value
        End Sub
        Public Overrides Function GetMember() As MemberInfo
            Return Value.GetMember()
        End Function
    End Class

    Public Overrides Function ToString() As String
        Return "Value Editor"
    End Function
    ''' <summary>
    ''' Any non-null chunk can be shown.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        Return Chunk IsNot Nothing
    End Function

    ''' <summary>Append an item to the list.</summary>
    Public Sub AddValue(ByVal DisplayName As String, ByVal Value As Value)
        Me.ListBox1.Items.Add(DisplayName)
        Values.Add(Value)
        ' AndAlso binds tighter than OrElse, so this selects the line when it is either the first
        ' Warnings element of a Chunk or the Exception member of an ErrorChunk; if both appear,
        ' the one added later stays selected.
        If TypeOf Value Is ListValue AndAlso Value.GetMember.DeclaringType Is GetType(Chunk) AndAlso Value.GetMember.Name = "Warnings" AndAlso DirectCast(Value, ListValue).Index = 0 OrElse Value.GetMember.DeclaringType Is GetType(ErrorChunk) AndAlso Value.GetMember.Name = "Exception" Then ListBox1.SelectedIndex = ListBox1.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Adds lines for one value and reports whether anything was added. The checks run in a fixed
    ''' order: data members, enums, lists, dictionaries, strings, colour and vector types,
    ''' exceptions, then structs and objects expanded member by member. A single ToString or hex
    ''' line is used only when expansion adds nothing.
    ''' </summary>
    Public Function ListItem(ByVal Value As Value) As Boolean
        If Value.IsData Then
            AddValue(Value.GetDisplayName(), Value)
            Return True
        Else
            Dim ItemValue As Object
            Dim ItemType As Type
            Try
                ' Members whose getter throws are skipped and count as nothing added.
                ItemValue = Value.GetValue()
            Catch x As Exception
                Return False
            End Try
            ' Null values still get a line and stay selectable for editing.
            If ItemValue Is Nothing Then
                AddValue(Value.GetDisplayName() + " = Null", Value)
                Return True
            Else
                ItemType = ItemValue.GetType
                If ItemType.IsEnum Then
                    If ItemType.GetCustomAttributes(GetType(FlagsAttribute), True).Length > 0 Then
                        ' This enum has the [Flags] attribute applied to it.
                        Dim RemainingValue As UInteger = CType(ItemValue, UInteger)
                        Dim TotalText As String = ""
                        For Each Field As FieldInfo In ItemType.GetFields
                            ' Skips the enum's special-name field that holds the underlying value,
                            ' so only the named constants are matched.
                            If Not Field.IsSpecialName Then
                                Dim Constant As UInteger = CType(Field.GetRawConstantValue(), UInteger)
                                ' Constants are taken greedily in declaration order, and leftover
                                ' bits are shown as a number. For example, with A = 1 and B = 2, a
                                ' value of 7 reads "A Or B Or 4". A constant of 0 is shown only
                                ' for a value of 0.
                                If (RemainingValue And Constant) = Constant AndAlso (Constant <> 0 OrElse CType(ItemValue, UInteger) = 0) Then
                                    RemainingValue = RemainingValue And (Not Constant)
                                    If TotalText.Length > 0 Then TotalText += " Or "
                                    TotalText += GetMemberDisplayName(Field, True, MainWindow.ShouldUseLegacyNames())
                                End If
                            End If
                        Next
                        ' Leftover bits are shown in decimal. A value of 0 in an enum with no zero
                        ' constant leaves both parts empty and shows as "Name = ".
                        If RemainingValue > 0 Then
                            If TotalText.Length > 0 Then TotalText += " Or "
                            TotalText += RemainingValue.ToString()
                        End If
                        AddValue(Value.GetDisplayName + " = " + TotalText, Value)
                    Else
                        ' This enum does not have the [Flags] attribute applied to it.
                        Dim EnumValueDisplayName As String = GetEnumValueDisplayName(ItemType, ItemValue, True, MainWindow.ShouldUseLegacyNames())
                        ' When no display name is returned for the value, it falls back to the
                        ' enum's own ToString.
                        If EnumValueDisplayName IsNot Nothing Then
                            AddValue(Value.GetDisplayName() & " = " & EnumValueDisplayName, Value)
                        Else
                            AddValue(Value.GetDisplayName() & " = " & ItemValue.ToString, Value)
                        End If
                    End If
                    Return True
                ElseIf GetType(IList).IsAssignableFrom(ItemType) Then
                    Dim ItemList As IList = CType(ItemValue, IList)

                    ' Empty lists add no line and return False, so they don't appear at all.
                    If ItemList.Count < 1 Then
                        Return False
                    Else
                        ' Each element is listed recursively, so a list of lists produces names
                        ' such as "Foo List Member 2 List Member".
                        For Index As Integer = 0 To ItemList.Count - 1
                            Dim ListValue As New ListValue(Value, Index)
                            ListItem(ListValue)
                        Next
                        Return True
                    End If
                ElseIf GetType(IDictionary).IsAssignableFrom(ItemType) Then
                    Dim Dictionary As IDictionary = DirectCast(ItemValue, IDictionary)

                    If Dictionary.Count < 1 Then
                        Return False
                    Else
                        ' Lines follow the dictionary's own key order.
                        For Each Key As Object In Dictionary.Keys
                            Dim DictionaryMemberValue As New DictionaryValue(Value, Key)
                            ListItem(DictionaryMemberValue)
                        Next
                        Return True
                    End If
                ElseIf GetType(String).IsAssignableFrom(ItemType) Then
                    AddValue(Value.GetDisplayName + " = """ + CStr(ItemValue) + """", Value)
                    Return True
                ElseIf GetType(Color).IsAssignableFrom(ItemType) Then
                    Dim Color As Color = CType(ItemValue, Color)
                    ' Components are shown in R, G, B, A order.
                    AddValue(Value.GetDisplayName & " = " & Color.R & ", " & Color.G & ", " & Color.B & ", " & Color.A, Value)
                    Return True
                ElseIf GetType(Quaternion).IsAssignableFrom(ItemType) Then
                    Dim Quaternion As Quaternion = CType(ItemValue, Quaternion)
                    AddValue(Value.GetDisplayName & " = " & Quaternion.X & ", " & Quaternion.Y & ", " & Quaternion.Z & ", " & Quaternion.W, Value)
                    Return True
                ElseIf GetType(Vector3).IsAssignableFrom(ItemType) Then
                    Dim Vector3 As Vector3 = CType(ItemValue, Vector3)
                    AddValue(Value.GetDisplayName & " = " & Vector3.X & ", " & Vector3.Y & ", " & Vector3.Z, Value)
                    Return True
                ElseIf GetType(Vector2).IsAssignableFrom(ItemType) Then
                    Dim Vector2 As Vector2 = CType(ItemValue, Vector2)
                    AddValue(Value.GetDisplayName & " = " & Vector2.X & ", " & Vector2.Y, Value)
                    Return True
                ElseIf GetType(Matrix).IsAssignableFrom(ItemType) Then
                    Dim Matrix As Matrix = CType(ItemValue, Matrix)
                    ' All sixteen elements are shown row by row, M11 through M44.
                    AddValue(Value.GetDisplayName & " = " & Matrix.M11 & ", " & Matrix.M12 & ", " & Matrix.M13 & ", " & Matrix.M14 & ", " & Matrix.M21 & ", " & Matrix.M22 & ", " & Matrix.M23 & ", " & Matrix.M24 & ", " & Matrix.M31 & ", " & Matrix.M32 & ", " & Matrix.M33 & ", " & Matrix.M34 & ", " & Matrix.M41 & ", " & Matrix.M42 & ", " & Matrix.M43 & ", " & Matrix.M44, Value)
                    Return True
                ElseIf GetType(Exception).IsAssignableFrom(ItemType) Then
                    Dim Exception As Exception = CType(ItemValue, Exception)
                    AddValue(Value.GetDisplayName + " = " + Exception.Message, Value)
                    Return True
                ElseIf ItemValue.GetType.IsValueType Then
                    If ListValueMembers(Value) Then Return True
                ElseIf ListObjectMembers(ItemValue, Value.GetDisplayName + " ") Then
                    Return True
                End If
                ' Members marked as hex show with Hex(), so 255 reads "0xFF".
                If IsMemberHex(Value.GetMember()) Then
                    AddValue(Value.GetDisplayName + " = " + "0x" + Hex(ItemValue), Value)
                    Return True
                Else
                    AddValue(Value.GetDisplayName + " = " + ItemValue.ToString, Value)
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Wraps each public field and property of the struct in a ValueValue, so a write rebuilds the
    ''' struct and stores it back through Value; hidden members are skipped.
    ''' </summary>
    Public Function ListValueMembers(ByVal Value As Value) As Boolean
        Dim AddedAnything As Boolean = False
        For Each Member As MemberInfo In Value.GetValue.GetType.GetMembers(BindingFlags.Instance Or BindingFlags.Public)
            If CBool(Member.MemberType And MemberTypes.Field) OrElse CBool(Member.MemberType And MemberTypes.Property) Then
                If IsMemberHidden(Member) Then Continue For
                Dim MemberValue As New ValueValue(Value, Member)
                If ListItem(MemberValue) Then AddedAnything = True
            End If
        Next
        Return AddedAnything
    End Function

    ''' <summary>
    ''' Wraps each public instance field and property of the object in an ObjectValue with the given
    ''' prefix; hidden members are skipped and methods and events are ignored.
    ''' </summary>
    Public Function ListObjectMembers(ByVal [Object] As Object, ByVal Prefix As String) As Boolean
        Dim AddedAnything As Boolean = False
        For Each MemberInfo As MemberInfo In [Object].GetType.GetMembers(BindingFlags.Instance Or BindingFlags.Public)
            If CBool(MemberInfo.MemberType And MemberTypes.Field) OrElse CBool(MemberInfo.MemberType And MemberTypes.Property) Then
                If IsMemberHidden(MemberInfo) Then Continue For
                Dim ObjectMember As New ObjectValue(MemberInfo, [Object], Prefix)
                If ListItem(ObjectMember) Then AddedAnything = True
            End If
        Next
        Return AddedAnything
    End Function

    ''' <summary>
    ''' Rebuilds both lists from LoadedChunk with redrawing paused; returns False when the chunk
    ''' yields no lines.
    ''' </summary>
    Public Function UpdateData() As Boolean
        ' List the chunk's stuff.
        ListBox1.BeginUpdate()
        ListBox1.Items.Clear()
        Values.Clear()
        Dim Result As Boolean = ListObjectMembers(LoadedChunk, "")
        ListBox1.EndUpdate()
        Return Result
    End Function

    Public Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        ' Set and show the chunk.
        LoadedChunk = Chunk
        ' A chunk that lists nothing is refused and LoadedChunk is cleared again, leaving an empty
        ' list box.
        If Not UpdateData() Then
            LoadedChunk = Nothing
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Edits are written to the chunk as EditValue makes them, so Save has nothing left to store.
    ''' </summary>
    Public Sub Save() Implements MainWindow.IChunkEditor.Save
    End Sub

    Public Sub OnChunkAdded(ByVal Chunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkAdded
    End Sub
    Public Sub OnChunkChanged(ByVal Chunk As Chunk, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkChanged
        ' A full rebuild clears the selection; only the auto-selected warning or exception line is
        ' chosen again.
        If Chunk Is LoadedChunk Then UpdateData()
    End Sub
    Public Sub OnChunkCreated(ByVal Chunk As Chunk) Implements IChunkListener.OnChunkCreated
    End Sub
    Public Sub OnChunkRemoved(ByVal Chunk As Chunk, ByVal ParentChunk As Chunk, ByVal Index As Integer, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRemoved
    End Sub
    Public Sub OnChunkRenamed(ByVal Chunk As Chunk, ByVal OldName As String, ByVal Reason As ChangeReasons) Implements IChunkListener.OnChunkRenamed
        If Chunk Is LoadedChunk Then UpdateData()
    End Sub
    Public Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub
    Public Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub
    ''' <summary>
    ''' Only the reference is cleared; the lines and Values from the last rebuild remain until the
    ''' next load.
    ''' </summary>
    Public Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Public Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    ''' <summary>
    ''' Does nothing when no line is selected; otherwise acts on the Value at the selected index.
    ''' </summary>
    Private Sub EditValue()
        If ListBox1.SelectedIndex <> -1 Then
            Dim Value As Value = Values(ListBox1.SelectedIndex)
            ' Data members are only shown in the hex view; nothing is written back from it.
            If Value.IsData Then
                Dim ValueValue As Object = Value.GetValue()
                Dim Data() As Byte
                ' Byte arrays open as they are. Anything else is converted with CStr and shown as
                ' UTF-16 little-endian, two bytes per character, so "AB" becomes 41 00 42 00. No
                ' value opens as no bytes.
                If TypeOf ValueValue Is Byte() Then
                    Data = DirectCast(ValueValue, Byte())
                Else
                    Data = System.Text.Encoding.Unicode.GetBytes(If(CStr(ValueValue), ""))
                End If
                MainWindow.ShowHex(Data, Value.GetDisplayName())
            Else
                ' Read-only values are ignored without any message.
                If Value.IsWritable Then
                    Dim ValueValue As Object = Value.GetValue
                    Dim ValueType As Type = Value.GetValueType
                    ' Only when MainWindow.EditValue returns True is the value then held in
                    ' ValueValue stored through the chain and the chunk told it changed by an
                    ' edit.
                    If MainWindow.EditValue(ValueValue, ValueType, IsMemberHex(Value.GetMember), Value.GetDisplayName, IsMemberFourCC(Value.GetMember)) Then Value.SetValue(ValueValue) : LoadedChunk.OnDataChanged(Pure3D.ChangeReasons.Edit)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-click and Enter both lead to the same edit path.
    ''' </summary>
    Private Sub ListBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.DoubleClick
        EditValue()
    End Sub

    Private Sub ListBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListBox1.KeyDown
        If e.KeyCode = Keys.Enter Then EditValue()
    End Sub
End Class
