' Spells a report tag's number out in Russian words along with its currency and sub-currency
' names. Any error becomes the tag's text instead of propagating.
Imports velvatix.Data
Imports EkTableAdapters

Public Class Read_RU_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            ' Exactly three arguments are required, in the order number, currency and
            ' sub-currency; any other count fails here.
            If parameters Is Nothing OrElse parameters.Length <> 3 Then Throw New ArgumentException("Read_RU tag tag accept 3 parameter.Number, Currency, sub currency")
            Dim number = New Helper.SmartFloat(parameters(0).Value)
            Dim currency As String = parameters(1).Value
            Dim sub_currency As String = parameters(2).Value
            Return Helper.Number2Word.ToWord_RU(number.Float.RoundBV, currency, sub_currency)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
