' Supplies an ICurrencyConverter whose conversions and rates all come back as zero, with a "*"
' operator and an empty currency code, so code expecting a converter can be given one that yields
' zero amounts.
Imports System
Imports Csla
Imports Csla.Core
Imports Csla.Serialization
Imports Csla.Data
Imports velvatix.Helper
Imports System.Data.SqlClient
#If SILVERLIGHT = 0 Then
Imports Csla.Security

#End If

Namespace LA

    ''' <summary>
    ''' Serializable so an instance can be serialized along with any object graph that holds it.
    ''' </summary>
    <Serializable()> _
    Public Class EmptyConverter
        Implements ICurrencyConverter

        Dim _convCode As String = String.Empty
        ''' <summary>
        ''' Reports multiplication as the operator, yet every conversion method here returns zero.
        ''' </summary>
        Public Function ConvOperator() As String Implements ICurrencyConverter.ConvOperator
            Return "*"
        End Function
        ''' <summary>
        ''' Both inputs are ignored: 100 at a spot rate of 1.5 still gives 0, not 150.
        ''' </summary>
        Public Function Convert2BaseAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2BaseAmount
            Return Decimal.Zero
        End Function
        Public Function Convert2ReportAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2ReportAmount
            Return Decimal.Zero
        End Function
        Public Function Convert2OtherAmount(ByVal BaseAmount As Decimal, ByVal spotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2OtherAmount
            Return Decimal.Zero
        End Function
        Public Function CurrencyCode() As String Implements ICurrencyConverter.CurrencyCode
            Return String.Empty
        End Function
        Public Function DefaultRate() As Decimal Implements ICurrencyConverter.DefaultRate
            Return Decimal.Zero
        End Function

        Public Function ReportingRate() As Decimal Implements ICurrencyConverter.ReportingRate
            Return Decimal.Zero
        End Function
        ''' <summary>
        ''' Returns zero even for nonzero amounts, such as base 150 and other 100.
        ''' </summary>
        Public Function SpotRate(ByVal BaseAmount As Decimal, ByVal otherAmount As Decimal) As Decimal Implements ICurrencyConverter.SpotRate
            Return Decimal.Zero
        End Function
        Public Sub New(ByVal convCode As String)
            Me._convCode = convCode
        End Sub



    End Class
End Namespace
