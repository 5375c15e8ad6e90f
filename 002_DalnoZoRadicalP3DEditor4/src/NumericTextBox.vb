Imports System.Globalization

''' <summary>
''' A text box holding a Decimal Value: typing a valid number takes it as the Value, unless a
''' ValueChange handler cancels it.
''' </summary>
Public Class NumericTextBox
    Inherits TextBox

    Private _Value As Decimal
    Private Showing As Boolean

    ''' <summary>
    ''' Raised before a typed number is taken; a handler may change Value, and Cancel keeps the old
    ''' one.
    ''' </summary>
    Public Event ValueChange(sender As NumericTextBox, ByRef Value As Decimal, ByRef Cancel As Boolean)
    Public Event ValueChanged(sender As NumericTextBox)

    Public Sub New()
        ShowValue()
    End Sub

    ''' <summary>
    ''' Setting it shows the number and raises ValueChanged when the number differs.
    ''' </summary>
    Public Property Value As Decimal
        Get
            Return _Value
        End Get
        Set(NewValue As Decimal)
            Dim Changed As Boolean = NewValue <> _Value
            _Value = NewValue
            ShowValue()
            If Changed Then RaiseEvent ValueChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Takes the typed text as typing does, then shows the Value again, which drops text that is
    ''' no number or was cancelled. Callers pass Silent False; it is not used.
    ''' </summary>
    Public Sub UpdateValue(Silent As Boolean)
        TakeText()
        ShowValue()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If Not Showing Then TakeText()
    End Sub

    Protected Overrides Sub OnLeave(e As EventArgs)
        MyBase.OnLeave(e)
        UpdateValue(False)
    End Sub

    Private Sub TakeText()
        Dim Typed As Decimal, Cancel As Boolean
        If Not TryParse(Text, Typed) OrElse Typed = _Value Then Return
        RaiseEvent ValueChange(Me, Typed, Cancel)
        If Cancel Then Return
        _Value = Typed
        RaiseEvent ValueChanged(Me)
    End Sub

    Private Sub ShowValue()
        Showing = True
        Text = ToText(_Value)
        Showing = False
    End Sub

    ''' <summary>
    ''' How Text reads as a number and how a Value is shown; HexTextBox reads and shows hex.
    ''' </summary>
    Protected Overridable Function TryParse(Text As String, ByRef Value As Decimal) As Boolean
        Return Decimal.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Value)
    End Function

    Protected Overridable Function ToText(Value As Decimal) As String
        Return Value.ToString("0.############################", CultureInfo.InvariantCulture)
    End Function
End Class
