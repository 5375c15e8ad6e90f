''' <summary>
''' Edits a SlimDX.Vector4 with one number box per component; hiding the Z or W row shrinks the
''' control by one row.
''' </summary>
Public Class VectorEditor
    Inherits NumberGridEditor

    Public Event ValueChanged(sender As VectorEditor)

    Public Sub New()
        MyBase.New(4, 1, 20)
        SetLabels("X", "Y", "Z", "W")
        ShowRow(3, False)
    End Sub

    Public Property Value As SlimDX.Vector4
        Get
            Return New SlimDX.Vector4(Cell(0, 0), Cell(1, 0), Cell(2, 0), Cell(3, 0))
        End Get
        Set(NewValue As SlimDX.Vector4)
            SetValues(NewValue.X, NewValue.Y, NewValue.Z, NewValue.W)
        End Set
    End Property

    Public Property Z As Boolean
        Get
            Return IsRowShown(2)
        End Get
        Set(Show As Boolean)
            ShowRow(2, Show)
        End Set
    End Property

    Public Property W As Boolean
        Get
            Return IsRowShown(3)
        End Get
        Set(Show As Boolean)
            ShowRow(3, Show)
        End Set
    End Property

    Protected Overrides Sub RaiseValueChanged()
        RaiseEvent ValueChanged(Me)
    End Sub
End Class
