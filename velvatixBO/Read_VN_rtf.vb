' Spells a report tag's number out in Vietnamese words with currency and sub-currency names. Any
' error or unparseable number comes back as text instead of an exception.
Imports velvatix.Data
Imports EkTableAdapters

Public Class Read_VN_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters Is Nothing OrElse parameters.Length <> 3 Then Throw New ArgumentException("Read_EN tag accept 3 parameter.Number, Currency, sub currency")
            Dim number As Double = 0
            ' The first argument's trimmed text is parsed with Double.TryParse; on failure a
            ' localized message naming that text is returned.
            If Double.TryParse(parameters(0).ToString.Trim, number) = False Then
                Return String.Format(Helper.SatResourceProxy.ResStr("Can not read {0} to word"), parameters(0).ToString.Trim)
            Else
                Dim currency As String = parameters(1).ToString
                Dim sub_currency As String = parameters(2).ToString
                ' Rounded to two decimals before wording, so 1234.5678 is read as 1234.57.
                Return Helper.Number2Word.ToWord_VN(Math.Round(number, 2), currency, sub_currency)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
