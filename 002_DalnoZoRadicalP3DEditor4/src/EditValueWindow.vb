' A dialog edits one value of a chosen type. The caller calls one Initialise overload, which sets
' the caption, shows the matching editor control and resizes the form, and then reads the result
' with the matching GetValue function once the dialog returns OK. Each getter reads its control
' whatever overload was used, so the caller must pair them. The dropdown path keeps its keys in a
' list parallel to the combo box items. Button3 fills a position or matrix from the player
' character or car of a running game process.
Imports SlimDX
Imports DalnoZo.Radical.Simpsons.HitAndRun
Imports System.Windows.Forms

Friend Class EditValueWindow
    ''' <summary>
    ''' Keys of the dropdown entries, in the same order as ComboBox1.Items, so a selected index maps
    ''' straight back to its key; only the dictionary overload fills it.
    ''' </summary>
    Private Values As New List(Of Object)
    ' The value the dropdown editor opened with, returned while no entry is chosen.
    Private InitialValue As Object

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Setting DialogResult on a form shown modally closes it and hands OK back to the caller,
        ' who then reads a GetValue function.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shared caption step for every overload: a title of "Position" gives "Edit Position", and
    ''' Nothing leaves the designer caption.
    ''' </summary>
    Private Sub Initialise(ByVal Title As String)
        If Title IsNot Nothing Then
            Me.Text = "Edit " + Title
        End If
    End Sub

    Public Sub Initialise(ByVal Value As String, ByVal Title As String, ByVal FourCC As Boolean)
        Me.Initialise(Title)

        Me.Label1.Visible = True
        ' MaxLength only limits typing; a longer Value assigned below is still shown in full.
        If FourCC Then
            Me.TextBox1.MaxLength = 4
        End If
        Me.TextBox1.Text = Value
        Me.TextBox1.Visible = True

        ' The form is laid out tall enough for VectorEditor1, so each smaller editor shrinks it by
        ' the difference: an 80-pixel vector editor and a 20-pixel text box take 60 pixels off.
        Me.Height -= Me.VectorEditor1.Height - Me.TextBox1.Height
    End Sub

    Public Sub Initialise(ByVal Value As Single, ByVal Title As String)
        Me.Initialise(Title)

        Me.Label1.Visible = True
        Me.NumericTextBox1.Value = Value
        Me.NumericTextBox1.Visible = True

        Me.Height -= Me.VectorEditor1.Height - Me.TextBox1.Height
    End Sub

    Public Sub Initialise(ByVal Value As Vector3, ByVal Title As String, ByVal Position As Boolean)
        Me.Initialise(Title)

        ' W is padded with 0 and the height is left as designed, since this is the editor the form
        ' is sized for.
        Me.VectorEditor1.Value = Value.ToVector4(0.0F)
        Me.VectorEditor1.Visible = True

        If Position Then
            Me.Button3.Visible = True
        End If
    End Sub

    Public Sub Initialise(ByVal Value As Vector2, ByVal Title As String)
        Me.Initialise(Title)

        ' Height is measured before and after hiding the Z row: 100 then 75 shrinks the form by
        ' 25.
        Dim Original As Integer = Me.VectorEditor1.Height
        Me.VectorEditor1.Z = False
        Dim NewHeight As Integer = Me.VectorEditor1.Height

        Me.VectorEditor1.Value = Value.ToVector4(0.0F, 0.0F)
        Me.VectorEditor1.Visible = True

        Me.Height -= Original - NewHeight
    End Sub

    Public Sub Initialise(ByVal Value As Quaternion, ByVal Title As String)
        Me.Initialise(Title)

        ' Showing the W row makes the editor taller, so Original - NewHeight is negative and the
        ' form grows.
        Dim Original As Integer = Me.VectorEditor1.Height
        Me.VectorEditor1.W = True
        Dim NewHeight As Integer = Me.VectorEditor1.Height

        Me.VectorEditor1.Value = New Vector4(Value.X, Value.Y, Value.Z, Value.W)
        Me.VectorEditor1.Visible = True

        Me.Height -= Original - NewHeight
    End Sub

    Public Sub Initialise(ByVal Value As Matrix, ByVal Title As String)
        Me.Initialise(Title)

        Me.MatrixEditor1.Value = Value
        Me.MatrixEditor1.Visible = True

        Me.Height -= Me.VectorEditor1.Height - Me.MatrixEditor1.Height

        Me.Button3.Visible = True
    End Sub

    ''' <summary>
    ''' Minimum and Maximum are set before Value because NumericUpDown throws when Value lies
    ''' outside its range. Selecting all the text lets the first keystroke replace the number.
    ''' </summary>
    Private Sub Initialise(ByVal Value As Decimal, ByVal Minimum As Decimal, ByVal Maximum As Decimal, ByVal Hex As Boolean, ByVal Title As String)
        Me.Initialise(Title)

        Me.Label1.Visible = True
        Me.NumericUpDown1.Minimum = Minimum
        Me.NumericUpDown1.Maximum = Maximum
        Me.NumericUpDown1.Value = Value
        Me.NumericUpDown1.Visible = True
        Me.NumericUpDown1.Hexadecimal = Hex
        Me.NumericUpDown1.Select(0, Me.NumericUpDown1.Text.Length)

        Me.Height -= Me.VectorEditor1.Height - Me.TextBox1.Height
    End Sub

    Public Sub Initialise(ByVal Value As Int32, ByVal Hex As Boolean, ByVal Title As String)
        Me.Initialise(Value, Int32.MinValue, Int32.MaxValue, Hex, Title)
    End Sub

    Public Sub Initialise(ByVal Value As UInt32, ByVal Hex As Boolean, ByVal Title As String)
        Me.Initialise(Value, 0, UInt32.MaxValue, Hex, Title)
    End Sub

    Public Sub Initialise(ByVal Value As UInt16, ByVal Hex As Boolean, ByVal Title As String)
        Me.Initialise(Value, 0, UInt16.MaxValue, Hex, Title)
    End Sub

    Public Sub Initialise(ByVal Value As Byte, ByVal Hex As Boolean, ByVal Title As String)
        Me.Initialise(Value, 0, Byte.MaxValue, Hex, Title)
    End Sub

    ''' <summary>
    ''' Equals is looked up on the runtime type of Value and called on each key with Value as its
    ''' argument. A Nothing Value fails at GetType.
    ''' </summary>
    Public Sub Initialise(ByVal Value As Object, ByVal Values As IDictionary(Of Object, String), ByVal Title As String)
        Me.Initialise(Title)

        Me.Label1.Visible = True
        Me.InitialValue = Value
        Dim Method As System.Reflection.MethodInfo = Value.GetType.GetMethod("Equals")
        For Each Item As KeyValuePair(Of Object, String) In Values
            Me.ComboBox1.Items.Add(Item.Value)
            Me.Values.Add(Item.Key)
            ' If several keys match, the last one stays selected. If none match, SelectedIndex
            ' stays -1 until the user picks an entry, and OK keeps the value it opened with.
            If CBool(Method.Invoke(Item.Key, New Object() {Value})) Then
                Me.ComboBox1.SelectedIndex = Me.ComboBox1.Items.Count - 1
            End If
        Next
        Me.ComboBox1.Visible = True

        Me.Height -= VectorEditor1.Height - Me.ComboBox1.Height
    End Sub

    Public Sub Initialise(ByVal Value As System.Drawing.Color, ByVal Title As String)
        Me.Initialise(Title)

        Me.Label2.Visible = True
        Me.ColourPicker2.Colour = Value
        Me.ColourPicker2.Visible = True

        Me.Height -= Me.VectorEditor1.Height - Me.ColourPicker2.Height
    End Sub

    Public Function GetValueString() As String
        Return Me.TextBox1.Text
    End Function

    Public Function GetValueSingle() As Single
        Return Me.NumericTextBox1.Value
    End Function

    Public Function GetValueInt32() As Int32
        ' When paired with the Int32 overload, the range set there keeps the Decimal inside Int32,
        ' so the conversion cannot overflow.
        Return Me.NumericUpDown1.Value
    End Function

    Public Function GetValueUInt32() As UInt32
        Return Me.NumericUpDown1.Value
    End Function

    Public Function GetValueUInt16() As UInt16
        Return Me.NumericUpDown1.Value
    End Function

    Public Function GetValueVector3() As Vector3
        ' The W component, always 0 for this editor, is dropped.
        Return Me.VectorEditor1.Value.ToVector3()
    End Function

    Public Function GetValueVector2() As Vector2
        Return Me.VectorEditor1.Value.ToVector2()
    End Function

    Public Function GetValueQuaternion() As Quaternion
        Return New Quaternion(Me.VectorEditor1.Value.X, Me.VectorEditor1.Value.Y, Me.VectorEditor1.Value.Z, Me.VectorEditor1.Value.W)
    End Function

    Public Function GetValueMatrix() As Matrix
        Return Me.MatrixEditor1.Value
    End Function

    Public Function GetValueByte() As Byte
        Return Me.NumericUpDown1.Value
    End Function

    Public Function GetValueEnum() As Object
        ' An index of -1 means no entry was ever selected, so the opening value comes back
        ' unchanged.
        Return If(Me.ComboBox1.SelectedIndex = -1, Me.InitialValue, Me.Values(Me.ComboBox1.SelectedIndex))
    End Function

    Public Function GetValueColour() As System.Drawing.Color
        Return Me.ColourPicker2.Colour
    End Function

    ''' <summary>
    ''' Both "not found" cases are thrown so they end in the same error message as any failure
    ''' reading game memory.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        Try
            Dim GameProcess As Process, WindowHandle As New IntPtr
            GameProcess = Util.GetGameProcess(WindowHandle)

            If GameProcess IsNot Nothing Then
                Dim Memory As New Memory(GameProcess)

                ' A result of 0 is treated as no player character being loaded.
                Dim [Char] As UInt32 = Memory.Player(Memory.CharacterManager)

                If [Char] <> 0 Then
                    If Memory.CharacterInCar([Char]) Then
                        ' While driving, the car's matrix is used rather than the character's, so
                        ' a matrix editor receives both rotation and position.
                        Dim Car As UInt32 = Memory.CharacterCar([Char]), Mrx As Matrix = Memory.CarMatrix(Car)

                        If Me.MatrixEditor1.Visible Then
                            Me.MatrixEditor1.Value = Mrx
                        Else
                            ' Only the translation part of the car matrix goes into a vector
                            ' editor, with W padded to 0.
                            Me.VectorEditor1.Value = Mrx.GetPosition.ToVector4(0.0F)
                        End If
                    Else
                        Dim Pos As Vector3 = Memory.CharacterPosition([Char])

                        If Me.MatrixEditor1.Visible Then
                            Dim Mrx As Matrix = Me.MatrixEditor1.Value
                            ' On foot, only the translation row M41 to M43 is replaced, keeping
                            ' whatever rotation the matrix editor already holds.
                            Mrx.M41 = Pos.X
                            Mrx.M42 = Pos.Y
                            Mrx.M43 = Pos.Z
                            Me.MatrixEditor1.Value = Mrx
                        Else
                            Me.VectorEditor1.Value = Pos.ToVector4(0.0F)
                        End If
                    End If
                Else
                    Throw New Exception("Could not find a player character in your running instance of The Simpsons: Hit & Run.")
                End If
            Else
                Throw New Exception("Could not find a running instance of The Simpsons: Hit & Run.")
            End If
        Catch ex As Exception
            ' Any exception, including the two above, is shown as an error message over this
            ' dialog, and the editors keep their previous values.
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
        End Try
    End Sub
End Class
