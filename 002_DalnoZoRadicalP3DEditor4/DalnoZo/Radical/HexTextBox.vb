Imports System.Globalization
Imports System.Windows.Forms

Namespace DalnoZo.Radical
    ''' <summary>
    ''' A text box holding a whole Decimal Value shown in hex ("0xFF"); typing a hex number, with or
    ''' without "0x", takes it as the Value.
    ''' </summary>
    Public Class HexTextBox
        Inherits TextBox

        Private _Value As Decimal
        Private Showing As Boolean

        Public Event ValueChanged(sender As Object)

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

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Dim Digits As String = Text.Trim(), Typed As Long
            If Digits.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Digits = Digits.Substring(2)
            If Showing OrElse Not Long.TryParse(Digits, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, Typed) OrElse Typed = _Value Then Return
            _Value = Typed
            RaiseEvent ValueChanged(Me)
        End Sub

        ''' <summary>
        ''' Leaving shows the Value again, which drops text that is no hex number.
        ''' </summary>
        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            ShowValue()
        End Sub

        Private Sub ShowValue()
            Showing = True
            Text = "0x" & Hex(CLng(Decimal.Truncate(_Value)))
            Showing = False
        End Sub
    End Class
End Namespace
