<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrontendLanguageChunkEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.HexTextBox1 = New DalnoZo.Radical.HexTextBox
        Me.ExplorerThemedListView1 = New DalnoZo.Radical.P3DEditor4.ExplorerThemedListView
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(0, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Language:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Modulo:"
        '
        'ComboBox1
        '
        Me.ComboBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Items.AddRange(New Object() {"Dutch", "English", "French", "German", "Italian", "Spanish"})
        Me.ComboBox1.Location = New System.Drawing.Point(64, 0)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(672, 21)
        Me.ComboBox1.TabIndex = 1
        '
        'HexTextBox1
        '
        Me.HexTextBox1.Location = New System.Drawing.Point(64, 27)
        Me.HexTextBox1.Name = "HexTextBox1"
        Me.HexTextBox1.Size = New System.Drawing.Size(672, 20)
        Me.HexTextBox1.TabIndex = 3
        Me.HexTextBox1.Text = "0x0"
        Me.HexTextBox1.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'ExplorerThemedListView1
        '
        Me.ExplorerThemedListView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExplorerThemedListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2, Me.ColumnHeader1})
        Me.ExplorerThemedListView1.FullRowSelect = True
        Me.ExplorerThemedListView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ExplorerThemedListView1.Location = New System.Drawing.Point(0, 53)
        Me.ExplorerThemedListView1.Name = "ExplorerThemedListView1"
        Me.ExplorerThemedListView1.Size = New System.Drawing.Size(736, 545)
        Me.ExplorerThemedListView1.TabIndex = 4
        Me.ExplorerThemedListView1.UseCompatibleStateImageBehavior = False
        Me.ExplorerThemedListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Name"
        Me.ColumnHeader2.Width = 175
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "String"
        Me.ColumnHeader1.Width = 525
        '
        'FrontendLanguageChunkEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.HexTextBox1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ExplorerThemedListView1)
        Me.Name = "FrontendLanguageChunkEditor"
        Me.Size = New System.Drawing.Size(736, 598)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ExplorerThemedListView1 As DalnoZo.Radical.P3DEditor4.ExplorerThemedListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents HexTextBox1 As DalnoZo.Radical.HexTextBox
End Class
