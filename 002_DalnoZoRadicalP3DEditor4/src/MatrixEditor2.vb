''' <summary>
''' Edits three SlimDX.Vector3 rows (the X, Y and Z axes of a rotation) as three rows of three
''' number boxes.
''' </summary>
Public Class MatrixEditor2
    Inherits NumberGridEditor

    Private _YUp As Boolean

    Public Event ValueChanged(sender As MatrixEditor2)

    Public Sub New()
        MyBase.New(3, 3, 70)
        YUp = True
    End Sub

    Public Property Value As SlimDX.Vector3()
        Get
            Return Enumerable.Range(0, 3).Select(Function(Row) New SlimDX.Vector3(Cell(Row, 0), Cell(Row, 1), Cell(Row, 2))).ToArray()
        End Get
        Set(Rows As SlimDX.Vector3())
            SetValues(Rows.SelectMany(Function(Row) {Row.X, Row.Y, Row.Z}).ToArray())
        End Set
    End Property

    ''' <summary>
    ''' Whether Y is the up axis (else Z); only the row labels follow it.
    ''' </summary>
    Public Property YUp As Boolean
        Get
            Return _YUp
        End Get
        Set(Up As Boolean)
            _YUp = Up
            SetLabels(AxisLabels(Up))
        End Set
    End Property

    Protected Overrides Sub RaiseValueChanged()
        RaiseEvent ValueChanged(Me)
    End Sub
End Class
