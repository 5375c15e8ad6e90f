Imports SlimDX

''' <summary>
''' The model viewer's camera as numbers: the point it turns round, its rotation in degrees, its
''' distance from that point, its field of view in degrees and its clip range. A changed box
''' moves the viewer's camera at once; UpdateFromViewer shows the viewer's current camera.
''' </summary>
Friend Class Camera
    Inherits Form

    Public ModelChunkViewer As ModelChunkViewer
    Private ReadOnly UpdateLock As New UpdateLock(1)
    Private ReadOnly Boxes As New Dictionary(Of String, NumericUpDown)

    Public Sub New()
        Text = "Camera"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim Table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        For Each Name As String In {"Centre X", "Centre Y", "Centre Z", "Rotation X", "Rotation Y", "Zoom", "Field Of View", "Near", "Far"}
            Dim Box As New NumericUpDown With {.DecimalPlaces = 3, .Minimum = -1000000000, .Maximum = 1000000000, .Width = 100}
            AddHandler Box.ValueChanged, AddressOf Box_ValueChanged
            Table.Controls.Add(New Label With {.Text = Name & ":", .AutoSize = True, .Anchor = AnchorStyles.Left})
            Table.Controls.Add(Box)
            Boxes(Name) = Box
        Next
        Boxes("Rotation X").Increment = 5 : Boxes("Rotation Y").Increment = 5
        Boxes("Field Of View").Minimum = 1 : Boxes("Field Of View").Maximum = 179 : Boxes("Field Of View").Increment = 5
        Controls.Add(Table)
        UpdateLock.Unlock()
    End Sub

    ''' <summary>
    ''' Steps the arrows by the viewer's own move and zoom speeds, which are set for the loaded
    ''' model's size.
    ''' </summary>
    Public Sub Initialise()
        For Each Name As String In {"Centre X", "Centre Y", "Centre Z"}
            Boxes(Name).Increment = CDec(Math.Max(ModelChunkViewer.MoveSpeed * 10, 0.001))
        Next
        Boxes("Zoom").Increment = CDec(Math.Max(ModelChunkViewer.ZoomSpeed, 0.001))
        Boxes("Near").Increment = Boxes("Zoom").Increment : Boxes("Far").Increment = Boxes("Zoom").Increment
    End Sub

    Private Sub SetValue(Name As String, Value As Double)
        Dim Box As NumericUpDown = Boxes(Name)
        Box.Value = Math.Min(Box.Maximum, Math.Max(Box.Minimum, CDec(Math.Round(Value, 3))))
    End Sub

    Public Sub UpdateFromViewer()
        UpdateLock.Lock()
        Try
            With ModelChunkViewer
                SetValue("Centre X", .Centre.X) : SetValue("Centre Y", .Centre.Y) : SetValue("Centre Z", .Centre.Z)
                SetValue("Rotation X", .Rotation.X * 180 / Math.PI) : SetValue("Rotation Y", .Rotation.Y * 180 / Math.PI)
                SetValue("Zoom", .Zoom) : SetValue("Field Of View", .FOV * 180 / Math.PI)
                SetValue("Near", .Near) : SetValue("Far", .Far)
            End With
        Finally
            UpdateLock.Unlock()
        End Try
    End Sub

    Private Sub Box_ValueChanged(sender As Object, e As EventArgs)
        If UpdateLock.IsLocked Then Return
        With ModelChunkViewer
            .Centre = New Vector3(Boxes("Centre X").Value, Boxes("Centre Y").Value, Boxes("Centre Z").Value)
            .Rotation = New Vector2(CSng(Boxes("Rotation X").Value * Math.PI / 180), CSng(Boxes("Rotation Y").Value * Math.PI / 180))
            .Zoom = Boxes("Zoom").Value : .FOV = CSng(Boxes("Field Of View").Value * Math.PI / 180)
            .Near = Boxes("Near").Value : .Far = Boxes("Far").Value
            .Process()
        End With
    End Sub
End Class
