Imports System.Globalization

Namespace Global.DalnoZo.Radical
    ''' <summary>
    ''' A NumericTextBox holding a whole Value shown in hex ("0xFF"); typing a hex number, with or
    ''' without "0x", takes it as the Value.
    ''' </summary>
    Public Class HexTextBox
        Inherits P3DEditor4.NumericTextBox

        Protected Overrides Function TryParse(Text As String, ByRef Value As Decimal) As Boolean
            Dim Digits As String = Text.Trim(), Typed As Long
            If Digits.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Digits = Digits.Substring(2)
            If Not Long.TryParse(Digits, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, Typed) Then Return False
            Value = Typed
            Return True
        End Function

        Protected Overrides Function ToText(Value As Decimal) As String
            Return "0x" & Hex(CLng(Decimal.Truncate(Value)))
        End Function
    End Class
End Namespace
