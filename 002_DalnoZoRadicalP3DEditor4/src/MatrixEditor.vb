''' <summary>
''' Edits a SlimDX.Matrix as four rows of four number boxes: the X, Y and Z axes and the position.
''' </summary>
Public Class MatrixEditor
    Inherits NumberGridEditor

    Private _YUp As Boolean

    Public Event ValueChanged(sender As MatrixEditor)

    Public Sub New()
        MyBase.New(4, 4, 70)
        YUp = True
    End Sub

    Public Property Value As SlimDX.Matrix
        Get
            Return New SlimDX.Matrix With {
                .M11 = Cell(0, 0), .M12 = Cell(0, 1), .M13 = Cell(0, 2), .M14 = Cell(0, 3),
                .M21 = Cell(1, 0), .M22 = Cell(1, 1), .M23 = Cell(1, 2), .M24 = Cell(1, 3),
                .M31 = Cell(2, 0), .M32 = Cell(2, 1), .M33 = Cell(2, 2), .M34 = Cell(2, 3),
                .M41 = Cell(3, 0), .M42 = Cell(3, 1), .M43 = Cell(3, 2), .M44 = Cell(3, 3)}
        End Get
        Set(M As SlimDX.Matrix)
            SetValues(M.M11, M.M12, M.M13, M.M14, M.M21, M.M22, M.M23, M.M24,
                      M.M31, M.M32, M.M33, M.M34, M.M41, M.M42, M.M43, M.M44)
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
            SetLabels(AxisLabels(Up).Concat({"Position"}).ToArray())
        End Set
    End Property

    Protected Overrides Sub RaiseValueChanged()
        RaiseEvent ValueChanged(Me)
    End Sub
End Class
