Imports System.Drawing
Imports System.Windows.Forms

Namespace DalnoZo
    ''' <summary>
    ''' A modal message dialog with an icon, a message and a row of buttons.
    ''' </summary>
    Public Class TaskMessage
        Inherits Form

        Public Enum TaskMessageIcon
            None
            [Error]
            Warning
            Information
        End Enum

        Public Enum TaskMessageButtons
            OK
            OKCancel
            YesNo
            Close
        End Enum

        Public Enum TaskMessageResult
            None
            OK
            Cancel
            Yes
            No
            Close
        End Enum

        Public ReadOnly Property Message As String
        Public ReadOnly Property MessageIcon As TaskMessageIcon
        ''' <summary>
        ''' Stays None until a button is clicked; Show relies on that to tell a button click from
        ''' closing the window any other way.
        ''' </summary>
        Public Property Result As TaskMessageResult = TaskMessageResult.None
        ''' <summary>
        ''' Holds the buttons in the order they appear from left to right, so index 0 is the first
        ''' button and the last index is the rightmost one.
        ''' </summary>
        Public ReadOnly Buttons As New List(Of Button)

        Private Sub New(Icon As TaskMessageIcon, Buttons As TaskMessageButtons, Message As String, Caption As String)
            Me.Message = Message
            Me.MessageIcon = Icon
            ' Only a null caption falls back to the product name; an empty caption gives an empty
            ' title bar.
            Text = If(Caption, Application.ProductName)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ' With GrowAndShrink, the form takes its size from the layout panel and cannot be
            ' resized by hand.
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Padding = New Padding(12)

            Dim Layout As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .RowCount = 2}
            Dim SystemIcon As Icon = GetSystemIcon(Icon)
            If SystemIcon IsNot Nothing Then
                Layout.Controls.Add(New PictureBox With {.Image = SystemIcon.ToBitmap(), .Size = New Size(32, 32), .Margin = New Padding(0, 0, 12, 0)}, 0, 0)
            End If
            ' UseMnemonic is off so an ampersand in the message shows as itself. A maximum width
            ' of 480 with height 0 wraps long text without limiting its height.
            Layout.Controls.Add(New Label With {.Text = Message, .UseMnemonic = False, .AutoSize = True, .MaximumSize = New Size(480, 0), .Margin = New Padding(0, 8, 0, 16)}, 1, 0)
            Dim ButtonPanel As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Right}
            ' The panel flows right to left, so the results are added in reverse. For OKCancel,
            ' Cancel is added first and sits rightmost, then OK goes to its left. Inserting each
            ' button at 0 brings Buttons back to [OK, Cancel].
            For Each ButtonResult As TaskMessageResult In GetButtonResults(Buttons).Reverse()
                ' The caption is the enum name, e.g. "Yes". The Tag carries the result that
                ' Button_Click reads back.
                Dim NewButton As New Button With {.Text = ButtonResult.ToString(), .Tag = ButtonResult}
                AddHandler NewButton.Click, AddressOf Button_Click
                ButtonPanel.Controls.Add(NewButton)
                Me.Buttons.Insert(0, NewButton)
            Next
            Layout.Controls.Add(ButtonPanel, 1, 1)
            Controls.Add(Layout)
            ' Enter clicks the first button and Escape the last. With one button, both keys click
            ' it. GetButtonResults always returns at least one result, so the indexing holds.
            AcceptButton = Me.Buttons(0)
            CancelButton = Me.Buttons(Me.Buttons.Count - 1)
        End Sub

        Private Shared Function GetButtonResults(Buttons As TaskMessageButtons) As TaskMessageResult()
            Select Case Buttons
                Case TaskMessageButtons.OKCancel
                    Return {TaskMessageResult.OK, TaskMessageResult.Cancel}
                Case TaskMessageButtons.YesNo
                    Return {TaskMessageResult.Yes, TaskMessageResult.No}
                Case TaskMessageButtons.Close
                    Return {TaskMessageResult.Close}
                ' Covers OK and any value outside the enum.
                Case Else
                    Return {TaskMessageResult.OK}
            End Select
        End Function

        Private Shared Function GetSystemIcon(Icon As TaskMessageIcon) As Icon
            Select Case Icon
                Case TaskMessageIcon.Error
                    Return SystemIcons.Error
                Case TaskMessageIcon.Warning
                    Return SystemIcons.Warning
                Case TaskMessageIcon.Information
                    Return SystemIcons.Information
                ' Returns Nothing for None, so no picture box is added and column 0 stays empty.
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Sub Button_Click(sender As Object, e As EventArgs)
            Result = DirectCast(DirectCast(sender, Button).Tag, TaskMessageResult)
            Close()
        End Sub

        ''' <summary>
        ''' Shows the message modally and returns the button pressed; closing the window returns
        ''' the last button's result (Cancel, No, Close or OK).
        ''' </summary>
        Public Overloads Shared Function Show(Owner As IWin32Window, Icon As TaskMessageIcon, Buttons As TaskMessageButtons, Message As String, Optional Caption As String = Nothing, Optional TopMost As Boolean = False, Optional ShowInTaskbar As Boolean = False) As TaskMessageResult
            Using Window As New TaskMessage(Icon, Buttons, Message, Caption)
                Window.TopMost = TopMost
                ' These settings replace the constructor's defaults, which are in place before the
                ' window is shown.
                Window.ShowInTaskbar = ShowInTaskbar
                Window.ShowDialog(Owner)
                ' Result is None when the window was closed without a button click, such as with
                ' the title-bar close box. The last button's result then stands in.
                If Window.Result = TaskMessageResult.None Then
                    Window.Result = DirectCast(Window.Buttons(Window.Buttons.Count - 1).Tag, TaskMessageResult)
                End If
                Return Window.Result
            End Using
        End Function
    End Class
End Namespace
