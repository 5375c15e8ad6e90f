<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImageChunkViewer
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
        Me.DraggableScrollableImagePanel1 = New DalnoZo.Radical.P3DEditor4.DraggableScrollableImagePanel()
        Me.SuspendLayout()
        '
        'DraggableScrollableImagePanel1
        '
        Me.DraggableScrollableImagePanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
                    Or System.Windows.Forms.AnchorStyles.Left)  _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DraggableScrollableImagePanel1.Image = Nothing
        Me.DraggableScrollableImagePanel1.Location = New System.Drawing.Point(0, 0)
        Me.DraggableScrollableImagePanel1.Name = "DraggableScrollableImagePanel1"
        Me.DraggableScrollableImagePanel1.ScrollPosition = New System.Drawing.Point(0, 0)
        Me.DraggableScrollableImagePanel1.Size = New System.Drawing.Size(431, 427)
        Me.DraggableScrollableImagePanel1.TabIndex = 0
        '
        'ImageChunkEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DraggableScrollableImagePanel1)
        Me.Name = "ImageChunkEditor"
        Me.Size = New System.Drawing.Size(431, 427)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DraggableScrollableImagePanel1 As DalnoZo.Radical.P3DEditor4.DraggableScrollableImagePanel

End Class
