Namespace LA

''' <summary>
''' Converts between base, other (transaction currency) and report amounts for one currency code:
''' CVInfo (period rates), DCInfo (daily rates), EmptyConverter (no conversion).
''' </summary>
Public Interface ICurrencyConverter
    Function CurrencyCode() As String
    Function ConvOperator() As String
    Function DefaultRate() As Decimal
    Function ReportingRate() As Decimal
    Function Convert2BaseAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal
    Function Convert2OtherAmount(ByVal BaseAmount As Decimal, ByVal spotRate As Decimal) As Decimal
    Function Convert2ReportAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal
    Function SpotRate(ByVal BaseAmount As Decimal, ByVal otherAmount As Decimal) As Decimal
End Interface

End Namespace
