<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TriggerChunkEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TriggerChunkEditor))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.VectorEditor1 = New DalnoZo.Radical.P3DEditor4.VectorEditor
        Me.MatrixEditor1 = New DalnoZo.Radical.P3DEditor4.MatrixEditor
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.VectorEditor1)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(652, 97)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Half Extents"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(0, 515)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 23)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "From Game"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(81, 515)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(98, 23)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "From Locator"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'VectorEditor1
        '
        Me.VectorEditor1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VectorEditor1.Location = New System.Drawing.Point(6, 19)
        Me.VectorEditor1.Name = "VectorEditor1"
        Me.VectorEditor1.Size = New System.Drawing.Size(640, 72)
        Me.VectorEditor1.TabIndex = 0
        Me.VectorEditor1.Value = New Global.SlimDX.Vector4(0!, 0!, 0!, 0!)
        Me.VectorEditor1.W = False
        Me.VectorEditor1.Z = True
        '
        'MatrixEditor1
        '
        Me.MatrixEditor1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MatrixEditor1.Location = New System.Drawing.Point(0, 103)
        Me.MatrixEditor1.Name = "MatrixEditor1"
        Me.MatrixEditor1.Size = New System.Drawing.Size(652, 406)
        Me.MatrixEditor1.TabIndex = 1
        Me.MatrixEditor1.Value = Global.SlimDX.Matrix.Identity
        Me.MatrixEditor1.YUp = True
        '
        'TriggerChunkEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.MatrixEditor1)
        Me.Name = "TriggerChunkEditor"
        Me.Size = New System.Drawing.Size(652, 676)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MatrixEditor1 As DalnoZo.Radical.P3DEditor4.MatrixEditor
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents VectorEditor1 As DalnoZo.Radical.P3DEditor4.VectorEditor
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
