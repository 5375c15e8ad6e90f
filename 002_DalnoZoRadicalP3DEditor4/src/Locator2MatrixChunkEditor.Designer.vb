<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Locator2MatrixChunkEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Locator2MatrixChunkEditor))
        Me.MatrixEditor1 = New DalnoZo.Radical.P3DEditor4.MatrixEditor
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'MatrixEditor1
        '
        Me.MatrixEditor1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MatrixEditor1.Location = New System.Drawing.Point(0, 0)
        Me.MatrixEditor1.Name = "MatrixEditor1"
        Me.MatrixEditor1.Size = New System.Drawing.Size(843, 406)
        Me.MatrixEditor1.TabIndex = 0
        Me.MatrixEditor1.YUp = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(0, 412)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "From Game"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(81, 412)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(98, 23)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "From Locator"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Locator2MatrixChunkEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.MatrixEditor1)
        Me.Name = "Locator2MatrixChunkEditor"
        Me.Size = New System.Drawing.Size(843, 658)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MatrixEditor1 As DalnoZo.Radical.P3DEditor4.MatrixEditor
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button

End Class
