' Edits a Locator2 chunk through a form. LoadChunk stores the chunk, and UpdateData copies its
' position and type-specific data into the controls. UpdateData shows only the panels whose data
' class the chunk's Data is assignable to, then sizes FlowLayoutPanel1 to fit them. Each control's
' change handler writes its new value back into the chunk and calls OnDataChanged with
' ChangeReasons.Edit while UpdateLock is held, so OnChunkChanged skips any notification raised
' during that call. Changes made elsewhere reach OnChunkChanged with the lock free and reload the
' controls.
Imports DalnoZo.Radical.Pure3D
Imports DalnoZo.Radical.Simpsons.HitAndRun

Friend Class Locator2ChunkEditor
    Implements MainWindow.IChunkEditor
    Implements IChunkListener


    ''' <summary>
    ''' The display name depends on MainWindow.ShouldUseLegacyNames; only the wording differs.
    ''' </summary>
    Public Overrides Function ToString() As String
        If MainWindow.ShouldUseLegacyNames Then
            Return "Locator 2 Editor"
        Else
            Return "Locator Editor"
        End If
    End Function
    ''' <summary>
    ''' Returns True only for a non-null chunk that IsType accepts as a Locator2 chunk backed by
    ''' Locator2Chunk; every other chunk is refused.
    ''' </summary>
    Public Function IsAvailable(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.IsAvailable
        If Chunk Is Nothing Then Return False
        If Chunk.IsType(Pure3D.Chunk.Types.Locator2, GetType(Locator2Chunk)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The chunk being edited, or Nothing after UnloadChunk. Handlers that don't test for Nothing
    ''' rely on their controls being reachable only while a chunk is loaded.
    ''' </summary>
    Public LoadedChunk As Locator2Chunk = Nothing
    Public UpdateLock As New UpdateLock(0)

    ''' <summary>
    ''' Requires LoadedChunk and its Data to be set. The type tests are independent, apart from the
    ''' Type7/Type8 pair, so a data class assignable to several types shows several panels. The lock
    ''' keeps the change handlers from writing the values back into the chunk while the controls are
    ''' being filled.
    ''' </summary>
    Sub UpdateData()
        Dim CurrentHeight As Integer
        Dim AllControls As List(Of Control)
        UpdateLock.Lock()
        Try
            ' Position is a three-component vector; the editor works on Vector4, so w is padded
            ' with 0 here and dropped again by ToVector3 in VectorEditor1_ValueChanged.
            VectorEditor1.Value = LoadedChunk.Position.ToVector4(0.0F)
            AllControls = New List(Of Control)
            AllControls.Add(Button1)
            If GetType(Locator2Chunk.Locator2Type3Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type3Data = LoadedChunk.Data
                ' Rotation is stored in radians and shown in degrees; for example, a stored π/2
                ' gives 90.
                NumericTextBox1.Value = data.Rotation / Math.PI * 180
                ' A FreeCar of Nothing means no free car, so the check box reflects presence
                ' rather than the text.
                CheckBox1.Checked = (data.FreeCar IsNot Nothing)
                ' ParkedCar is nullable; both an absent value and 0 leave the box unchecked.
                CheckBox2.Checked = (data.ParkedCar.HasValue AndAlso data.ParkedCar.Value <> 0)
                If data.FreeCar IsNot Nothing Then
                    TextBox3.Text = data.FreeCar
                Else
                    TextBox3.Text = ""
                End If
                GroupBox2.Visible = True
                AllControls.Add(GroupBox2)
                Panel2.Visible = True : AllControls.Add(Panel2)
            Else
                GroupBox2.Visible = False
                Panel2.Visible = False
            End If
            If GetType(Locator2Chunk.Locator2Type0Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type0Data = LoadedChunk.Data
                NumericUpDown1.Value = data.Unknown
                CheckBox4.Checked = data.Unknown2.HasValue
                ' When Unknown2 is absent, NumericUpDown2 keeps whatever value it showed before.
                If data.Unknown2.HasValue Then NumericUpDown2.Value = data.Unknown2.Value
                Panel6.Visible = True : AllControls.Add(Panel6)
            Else
                Panel6.Visible = False
            End If
            If GetType(Locator2Chunk.Locator2Type5Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type5Data = LoadedChunk.Data
                TextBox2.Text = data.DynaLoadData
                Panel1.Visible = True : AllControls.Add(Panel1)
            Else
                Panel1.Visible = False
            End If
            If GetType(Locator2Chunk.Locator2Type9Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type9Data = LoadedChunk.Data
                ' Reads elements 0 to 2 of Unknown, so the array must hold at least three entries.
                TextBox4.Text = data.Unknown(0)
                TextBox5.Text = data.Unknown(1)
                ComboBox1.Text = data.Unknown(2)
                Panel3.Visible = True : AllControls.Add(Panel3)
            Else
                Panel3.Visible = False
            End If
            If GetType(Locator2Chunk.Locator2Type12Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type12Data = LoadedChunk.Data
                VectorEditor2.Value = data.TargetPosition.ToVector4(0.0F)
                NumericTextBox2.Value = data.FOV
                CheckBox3.Checked = (data.FollowPlayer <> 0)
                GroupBox3.Visible = True : AllControls.Add(GroupBox3)
                Panel4.Visible = True : AllControls.Add(Panel4)
            Else
                GroupBox3.Visible = False
                Panel4.Visible = False
            End If
            ' Type7 and Type8 share MatrixEditor21. Type7 is tested first, so a class assignable
            ' to both gets the Type7 layout, including the interior name panel.
            If GetType(Locator2Chunk.Locator2Type7Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type7Data = LoadedChunk.Data
                TextBox6.Text = data.InteriorName
                MatrixEditor21.Value = data.Matrix
                Panel5.Visible = True : AllControls.Add(Panel5)
                MatrixEditor21.Visible = True : AllControls.Add(MatrixEditor21)
            ElseIf GetType(Locator2Chunk.Locator2Type8Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type8Data = LoadedChunk.Data
                MatrixEditor21.Value = data.Matrix
                Panel5.Visible = False
                MatrixEditor21.Visible = True : AllControls.Add(MatrixEditor21)
            Else
                Panel5.Visible = False
                MatrixEditor21.Visible = False
            End If
            If GetType(Locator2Chunk.Locator2Type1Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
                Dim data As Locator2Chunk.Locator2Type1Data = LoadedChunk.Data
                TextBox1.Text = data.Unknown
                Panel7.Visible = True : AllControls.Add(Panel7)
            Else
                Panel7.Visible = False
            End If
        Finally
            ' Released in Finally so that a failed cast or read cannot leave the editor locked and
            ' deaf to later changes.
            UpdateLock.Unlock()
        End Try
        ' The panel height is the largest bottom edge among the controls collected above, with
        ' Button1 always included; for example, bottoms of 30, 120 and 210 give a height of 210.
        CurrentHeight = 0
        For Each C As Control In AllControls
            If C.Bottom > CurrentHeight Then CurrentHeight = C.Bottom
        Next
        FlowLayoutPanel1.Height = CurrentHeight
    End Sub

    ''' <summary>
    ''' Assigns the chunk to a Locator2Chunk field, relying on IsAvailable having accepted it. The
    ''' result is always True.
    ''' </summary>
    Function LoadChunk(ByVal Chunk As Pure3D.Chunk) As Boolean Implements MainWindow.IChunkEditor.LoadChunk
        Me.LoadedChunk = Chunk
        UpdateData()
        Return True
    End Function

    ''' <summary>
    ''' The w component from the editor is discarded when the value is stored as Position.
    ''' </summary>
    Private Sub VectorEditor1_ValueChanged() Handles VectorEditor1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        LoadedChunk.Position = VectorEditor1.Value.ToVector3
        ' The lock is held only around OnDataChanged, so a notification that comes back during the
        ' call does not reload the controls mid-edit.
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Calls UpdateValue(False) on the five numeric, vector and matrix editors. The text boxes and
    ''' check boxes write through on every change and need no call here.
    ''' </summary>
    Sub Save() Implements MainWindow.IChunkEditor.Save
        VectorEditor1.UpdateValue(False)
        NumericTextBox1.UpdateValue(False)
        VectorEditor2.UpdateValue(False)
        NumericTextBox2.UpdateValue(False)
        MatrixEditor21.UpdateValue(False)
    End Sub

    Private Sub NumericTextBox1_ValueChanged(ByVal sender As DalnoZo.Radical.P3DEditor4.NumericTextBox) Handles NumericTextBox1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        ' Converts degrees back to radians; for example, 90 becomes 0.5π, about 1.5708. The cast
        ' assumes Type3 data, whose panel is the only one showing this control.
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type3Data).Rotation = Convert.ToDouble(NumericTextBox1.Value / 180) * Math.PI
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Takes the position, and for Type3 data the rotation, from Util.GetLocationFromGame. If that
    ''' call throws, an error message is shown and nothing is changed. Otherwise the values are
    ''' assigned to the editors, whose change handlers then write them to the chunk.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Position As SlimDX.Vector3
        Dim Rotation As Single
        Try
            Util.GetLocationFromGame(Position, Rotation)
        Catch ex As Exception
            TaskMessage.Show(Me, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
            Exit Sub
        End Try
        VectorEditor1.Value = Position.ToVector4(0.0F)
        ' The rotation arrives in radians and is converted to degrees for display; other data
        ' types ignore it.
        If GetType(Locator2Chunk.Locator2Type3Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then NumericTextBox1.Value = Rotation / Math.PI * 180
    End Sub

    Sub OnChunkAdded(ByVal Chunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkAdded
    End Sub

    ''' <summary>
    ''' Reloads only for the chunk being edited, and only when the change did not come from this
    ''' editor's own locked OnDataChanged call.
    ''' </summary>
    Sub OnChunkChanged(ByVal Chunk As Pure3D.Chunk, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkChanged
        If UpdateLock.IsLocked Then Exit Sub
        If Chunk IsNot LoadedChunk Then Exit Sub
        UpdateData()
    End Sub

    Sub OnChunkCreated(ByVal Chunk As Pure3D.Chunk) Implements Pure3D.IChunkListener.OnChunkCreated
    End Sub

    Sub OnChunkRemoved(ByVal Chunk As Pure3D.Chunk, ByVal ParentChunk As Pure3D.Chunk, ByVal Index As Integer, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRemoved
    End Sub

    Sub OnChunkRenamed(ByVal Chunk As Pure3D.Chunk, ByVal OldName As String, ByVal Reason As Pure3D.ChangeReasons) Implements Pure3D.IChunkListener.OnChunkRenamed
    End Sub

    Sub OnBecomeCurrent() Implements MainWindow.IChunkEditor.OnBecomeCurrent
    End Sub

    Sub OnBecomeNotCurrent() Implements MainWindow.IChunkEditor.OnBecomeNotCurrent
    End Sub

    ''' <summary>
    ''' Only drops the reference; the controls keep showing the last values until another chunk is
    ''' loaded.
    ''' </summary>
    Sub UnloadChunk() Implements MainWindow.IChunkEditor.UnloadChunk
        LoadedChunk = Nothing
    End Sub

    Function NeedsBorder() As Boolean Implements MainWindow.IChunkEditor.NeedsBorder
        Return False
    End Function

    ''' <summary>
    ''' Stretches each panel, group box and label to the full width of FlowLayoutPanel1, so each one
    ''' fills a row of the flow layout.
    ''' </summary>
    Private Sub FlowLayoutPanel1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlowLayoutPanel1.Resize
        For Each C As Control In FlowLayoutPanel1.Controls
            If GetType(Panel).IsAssignableFrom(C.GetType) OrElse _
               GetType(GroupBox).IsAssignableFrom(C.GetType) OrElse _
               GetType(Label).IsAssignableFrom(C.GetType) Then
                C.Width = FlowLayoutPanel1.Width
            End If
        Next
    End Sub

    ''' <summary>
    ''' TextBox3 is enabled before the lock test, so it follows the box during UpdateData as well.
    ''' On a user toggle, a missing ParkedCar is first set to 0. Checking the box stores the current
    ''' text as FreeCar; unchecking it stores Nothing, which UpdateData reads as no free car.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        TextBox3.Enabled = CheckBox1.Checked
        If UpdateLock.IsLocked Then Exit Sub
        Dim data = DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type3Data)
        If data.ParkedCar Is Nothing Then
            data.ParkedCar = 0
        End If
        data.FreeCar = If(CheckBox1.Checked, TextBox3.Text, Nothing)
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub FlowLayoutPanel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles FlowLayoutPanel1.Paint

    End Sub

    Private Sub VectorEditor1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VectorEditor1.Load

    End Sub

    ''' <summary>
    ''' Writes FreeCar on every keystroke; an empty text box stores an empty string, which still
    ''' counts as a free car being present.
    ''' </summary>
    Private Sub TextBox3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox3.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type3Data).FreeCar = TextBox3.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub TextBox2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type5Data).DynaLoadData = TextBox2.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Stores 1 when checked and 0 when unchecked, so ParkedCar always has a value after a user
    ''' edit.
    ''' </summary>
    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type3Data).ParkedCar = If(CheckBox2.Checked, 1UI, 0UI)
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' TextBox4, TextBox5 and ComboBox1 map to elements 0, 1 and 2 of Unknown; this handler writes
    ''' element 0.
    ''' </summary>
    Private Sub TextBox4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox4.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type9Data).Unknown(0) = TextBox4.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub TextBox5_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox5.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type9Data).Unknown(1) = TextBox5.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub ComboBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type9Data).Unknown(2) = ComboBox1.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the target from the game position and ignores the rotation. CheckBox3 is cleared
    ''' first, which sets FollowPlayer to 0 through its handler, before the target is assigned.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Position As SlimDX.Vector3
        Dim Rotation As Single
        Try
            Util.GetLocationFromGame(Position, Rotation)
        Catch ex As Exception
            TaskMessage.Show(MainWindow, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.OK, ex.Message, Nothing, False, False)
            Exit Sub
        End Try
        CheckBox3.Checked = False
        VectorEditor2.Value = Position.ToVector4(0.0F)
    End Sub

    Private Sub VectorEditor2_ValueChanged() Handles VectorEditor2.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        ' The w component is dropped when the value is stored as TargetPosition.
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type12Data).TargetPosition = VectorEditor2.Value.ToVector3
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub NumericTextBox2_ValueChanged(ByVal sender As DalnoZo.Radical.P3DEditor4.NumericTextBox) Handles NumericTextBox2.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type12Data).FOV = NumericTextBox2.Value
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        If UpdateLock.IsLocked Then Exit Sub
        ' Stores 1 when checked and 0 when unchecked; UpdateData treats any nonzero value as
        ' checked.
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type12Data).FollowPlayer = If(CheckBox3.Checked, 1UI, 0UI)
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Writes to whichever of Type7 or Type8 the data is, testing Type7 first to match UpdateData.
    ''' Any other data type hides this control.
    ''' </summary>
    Private Sub MatrixEditor21_ValueChanged(ByVal sender As DalnoZo.Radical.P3DEditor4.MatrixEditor2) Handles MatrixEditor21.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        If LoadedChunk Is Nothing Then Exit Sub
        If GetType(Locator2Chunk.Locator2Type7Data).IsAssignableFrom(LoadedChunk.Data.GetType) Then
            DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type7Data).Matrix = MatrixEditor21.Value
        Else
            DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type8Data).Matrix = MatrixEditor21.Value
        End If
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub TextBox6_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox6.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type7Data).InteriorName = TextBox6.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub MatrixEditor21_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MatrixEditor21.Load

    End Sub

    Private Sub NumericTextBox2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumericTextBox2.TextChanged

    End Sub

    Private Sub VectorEditor1_ValueChanged(ByVal sender As DalnoZo.Radical.P3DEditor4.VectorEditor) Handles VectorEditor1.ValueChanged

    End Sub

    Private Sub VectorEditor2_ValueChanged(ByVal sender As DalnoZo.Radical.P3DEditor4.VectorEditor) Handles VectorEditor2.ValueChanged

    End Sub

    ''' <summary>
    ''' NumericUpDown2 is enabled before the lock test, so it tracks the box during UpdateData too.
    ''' Checking the box stores the current number as Unknown2; unchecking it makes Unknown2 absent.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox4.CheckedChanged
        NumericUpDown2.Enabled = CheckBox4.Checked
        If UpdateLock.IsLocked Then Exit Sub
        Dim data = DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type0Data)
        If CheckBox4.Checked Then
            data.Unknown2 = NumericUpDown2.Value
        Else
            data.Unknown2 = Nothing
        End If
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Sets Unknown2 without looking at CheckBox4; the control is only enabled while that box is
    ''' checked.
    ''' </summary>
    Private Sub NumericUpDown2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown2.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        Dim data = DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type0Data)
        data.Unknown2 = NumericUpDown2.Value
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the number as Unknown; unlike Unknown2, this field has no presence check box.
    ''' </summary>
    Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If UpdateLock.IsLocked Then Exit Sub
        Dim data = DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type0Data)
        data.Unknown = NumericUpDown1.Value
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub Locator2ChunkEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Stores the text as the Unknown field of Type1 data, the only type whose panel shows
    ''' TextBox1.
    ''' </summary>
    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        If UpdateLock.IsLocked Then Exit Sub
        Dim data = DirectCast(LoadedChunk.Data, Locator2Chunk.Locator2Type1Data)
        data.Unknown = TextBox1.Text
        UpdateLock.Lock()
        Try
            LoadedChunk.OnDataChanged(ChangeReasons.Edit)
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

End Class
