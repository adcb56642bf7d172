' Holds one read-only currency conversion row, which FetchObject fills from a data reader, and
' does the conversion arithmetic from that row's operator and rates. A row is keyed by code,
' period, from account and to account. GetIdValue joins these with colons, and CompareTo parses
' the same layout back to order rows by that key. Every conversion method branches on the stored
' operator: "*" and "/" pick the direction, and any other value leaves the result at zero. The
' non-realised account properties also read CNInfoList, and cache invalidation goes through the
' shared CVInfoList.
Imports Csla
Imports Csla.Data
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace LA

<Serializable()> _
Partial Public Class CVInfo
    Inherits ReadOnlyBase(Of CVInfo)
    Implements ICurrencyConverter
    Implements IInfo
    Implements IComparable

    Private _sunDb As String
    Private _code As String
    Private _period As SmartPeriod
    Private _fromAcct As String
    Private _toAcct As String
    Private _name As String
    Private _operator As String
    Private _rate As Decimal
    ''' <summary>
    ''' _rate2 to _rate6 are SmartFloat holders. Their public properties expose the Decimal in
    ''' .Float, and FetchObject writes through that same member.
    ''' </summary>
    Private _rate2 As SmartFloat
    Private _rate3 As SmartFloat
    Private _rate4 As SmartFloat
    Private _rate5 As SmartFloat
    Private _rate6 As SmartFloat
    Private _currency As String
    Private _netAcctReal As String
    Private _lossAcctReal As String
    Private _gainAcctReal As String
    Private _netAcctNonReal As String
    Private _lossAcctNonReal As String
    Private _gainAcctNonReal As String
    Private _euroRate As Decimal
    Private _decPlaces As String

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return Me._code
        End Get
    End Property

    ''' <summary>
    ''' DataObjectField(True, False) marks Period, FromAcct and ToAcct as primary-key, non-identity
    ''' fields for data-bound designers. Code is also part of the key used by GetIdValue but has no
    ''' such attribute.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Period() As SmartPeriod
        Get
            Return Me._period
        End Get
    End Property

    ''' <summary>
    ''' LookUp is built from the period alone, so rows with the same period but different codes or
    ''' accounts return the same text.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _period.ToString("yyyy-ppp")
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property FromAcct() As String
        Get
            Return Me._fromAcct
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ToAcct() As String
        Get
            Return Me._toAcct
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me._name
        End Get
    End Property

    ''' <summary>
    ''' Returns the same name as Name so that the row satisfies IInfo.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return Me._name
        End Get
    End Property

    Public ReadOnly Property Rate() As Decimal
        Get
            Return Me._rate
        End Get
    End Property

    Public ReadOnly Property Rate2() As Decimal
        Get
            Return Me._rate2.Float
        End Get
    End Property

    Public ReadOnly Property Rate3() As Decimal
        Get
            Return Me._rate3.Float
        End Get
    End Property

    Public ReadOnly Property Rate4() As Decimal
        Get
            Return Me._rate4.Float
        End Get
    End Property

    Public ReadOnly Property Rate5() As Decimal
        Get
            Return Me._rate5.Float
        End Get
    End Property

    Public ReadOnly Property Rate6() As Decimal
        Get
            Return Me._rate6.Float
        End Get
    End Property

    Public ReadOnly Property Currency() As String
        Get
            Return Me._currency
        End Get
    End Property

    Public ReadOnly Property NetAcctReal() As String
        Get
            Return Me._netAcctReal
        End Get
    End Property

    Public ReadOnly Property LossAcctReal() As String
        Get
            Return Me._lossAcctReal
        End Get
    End Property

    Public ReadOnly Property GainAcctReal() As String
        Get
            Return Me._gainAcctReal
        End Get
    End Property

    Public ReadOnly Property NetAcctNonReal() As String
        Get
            ' The stored value and the same-named property of the CNInfoList entry for this row's
            ' code are both passed to Nz. Because both arguments are evaluated first, the
            ' CNInfoList lookup runs on every read.
            Return Nz(Me._netAcctNonReal, CNInfoList.GetCNInfo(Me._code).NetAcctNonReal)
        End Get
    End Property

    Public ReadOnly Property LossAcctNonReal() As String
        Get
            Return Nz(Me._lossAcctNonReal, CNInfoList.GetCNInfo(Me._code).LossAcctNonReal)
        End Get
    End Property

    Public ReadOnly Property GainAcctNonReal() As String
        Get
            Return Nz(Me._gainAcctNonReal, CNInfoList.GetCNInfo(Me._code).GainAcctNonReal)
        End Get
    End Property

    Public ReadOnly Property EuroRate() As Decimal
        Get
            Return Me._euroRate
        End Get
    End Property

    Public ReadOnly Property DecPlaces() As String
        Get
            Return Me._decPlaces
        End Get
    End Property

#Region " Properties and Methods "

    ''' <summary>
    ''' Joins the four key fields with colons. For example, code C1, period text 7 and accounts 1000
    ''' and 1999 give "C1:7:1000:1999". CompareTo relies on this layout.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}", Me._code, Me._period.Text, Me._fromAcct, Me._toAcct)

    End Function

    ''' <summary>
    ''' Splits the argument's ToString in the GetIdValue layout and compares field by field: code,
    ''' then period, then from account, then to account. Every field except the period uses string
    ''' ordering.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        Dim cod, frAc, toAc As String
        Dim JustID As String = ID.ToString
        Dim per As String

        ' The pattern matches the text before the first colon and then each run after a colon, so
        ' each NextMatch gives the next field. For "C1:7:1000:1999" the results are C1, 7, 1000
        ' and 1999. A missing field comes back as an empty string.
        cod = Regex.Match(JustID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        per = Regex.Match(JustID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        frAc = Regex.Match(JustID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
        toAc = Regex.Match(JustID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString

        If Me._code < cod Then
            Return -1
        ElseIf Me._code > cod Then
            Return 1
        ElseIf _period.CompareTo(per) = 1 Then
            Return 1
        ElseIf _period.CompareTo(per) = -1 Then
            Return -1
        ElseIf Me._fromAcct < frAc Then
            Return -1
        ElseIf Me._fromAcct > frAc Then
            Return 1
        ElseIf Me._toAcct < toAc Then
            Return -1
        ElseIf Me._toAcct > toAc Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Clears the shared list for every instance, not just this row, so the next
    ''' CVInfoList.GetCVInfoList call fetches again.
    ''' </summary>
    Public Sub InvalidateCache()
        CVInfoList.InvalidateCache()
    End Sub

    Public Function ConvOperator() As String Implements ICurrencyConverter.ConvOperator
        Return Me._operator
    End Function

    ' *************Bo procedure 

    Public Function Convert2BaseAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2BaseAmount
        Dim fBAmount As Decimal

        ' "*" means base = other × rate and "/" means base = other ÷ rate, then RoundBA rounds the
        ' result. For example, 100 at rate 1.5 gives 150 under "*" and 66.666… before rounding
        ' under "/". A zero rate under "/", or any other operator, leaves the default 0.
        Select Case Me._operator
            Case "*"
                fBAmount = (otherAmount * spotRate).RoundBA
            Case "/"
                If spotRate = 0 Then
                Else
                    fBAmount = (otherAmount / spotRate).RoundBA
                End If

            Case Else

        End Select

        Return fBAmount

    End Function

    Public Function Convert2ReportAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2ReportAmount
        Dim fBAmount As Decimal

        ' Uses the same direction rules as Convert2BaseAmount but rounds with RoundRA. A zero rate
        ' under "/", or an unrecognised operator, returns 0.
        Select Case Me._operator
            Case "*"
                fBAmount = (otherAmount * spotRate).RoundRA
            Case "/"
                If spotRate = 0 Then
                Else
                    fBAmount = (otherAmount / spotRate).RoundRA
                End If

            Case Else

        End Select

        Return fBAmount

    End Function

    Public Function Convert2OtherAmount(ByVal BaseAmount As Decimal, ByVal pSpotRate As Decimal) As Decimal Implements ICurrencyConverter.Convert2OtherAmount
        Dim fAmount As Decimal
        ' Reverses Convert2BaseAmount: under "/" the base amount is multiplied and under "*" it is
        ' divided, then RoundOA rounds it for this code. For example, base 150 at rate 1.5 under
        ' "*" returns 100, undoing 100 × 1.5. A zero rate under "*" returns 0.
        Select Case Me._operator
            Case "/"
                fAmount = (BaseAmount * pSpotRate).RoundOA(Me._code)
            Case "*"
                If pSpotRate = 0 Then
                Else
                    fAmount = (BaseAmount / pSpotRate).RoundOA(Me._code)
                End If
            Case Else

        End Select

        Return fAmount

    End Function

    Public Function SpotRate(ByVal BaseAmount As Decimal, ByVal otherAmount As Decimal) As Decimal Implements ICurrencyConverter.SpotRate
        Dim SRate As Decimal

        ' Derives the rate that the matching conversion direction would use and makes it positive
        ' with Math.Abs. Under "*", base 150 and other 100 give 1.5; under "/", other 150 and base
        ' 100 also give 1.5. A zero divisor or an unknown operator returns 0.
        Select Case Me._operator
            Case "*"
                If otherAmount = 0 Then
                Else
                    SRate = Math.Abs(BaseAmount / otherAmount)
                End If
            Case "/"
                If BaseAmount = 0 Then
                Else
                    SRate = Math.Abs(otherAmount / BaseAmount)
                End If
            Case Else

        End Select

        Return SRate

    End Function

    ''' <summary>
    ''' DefaultRate returns the RATE column, and ReportingRate below returns EURO_RATE.
    ''' </summary>
    Public Function DefaultRate() As Decimal Implements ICurrencyConverter.DefaultRate
        Return Me._rate
    End Function

    Public Function ReportingRate() As Decimal Implements ICurrencyConverter.ReportingRate
        Return Me._euroRate
    End Function

    Public Function CurrencyCode() As String Implements ICurrencyConverter.CurrencyCode
        Return Me._code
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' CVInfoList.ExecuteFetch calls this factory once for each reader row.
    ''' </summary>
    Friend Shared Function GetCVInfo(ByVal dr As SafeDataReader) As CVInfo
        Return New CVInfo(dr)
    End Function

    ''' <summary>
    ''' Returns an unfilled instance, which CVInfoList.GetConverter hands back when no row matches.
    ''' </summary>
    Friend Shared Function EmptyCVInfo() As CVInfo
        Return New CVInfo()
    End Function

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
    End Sub

    ''' <summary>
    ''' Reads one row by column name and trims every string column, so key fields compared elsewhere
    ''' carry no padding. PERIOD is read as an integer and set through the period's Text.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' value of properties
        With dr
            Me._code = .GetString("CODE").Trim
            Me._period.Text = .GetInt32("PERIOD")
            Me._fromAcct = .GetString("FROM_ACCT").Trim
            Me._toAcct = .GetString("TO_ACCT").Trim
            Me._name = .GetString("NAME").Trim
            Me._operator = .GetString("OPERATOR").Trim
            Me._rate = .GetDecimal("RATE")
            Me._decPlaces = .GetString("DEC_PLACES").Trim
            Me._netAcctReal = .GetString("NET_ACCT_REAL").Trim
            Me._lossAcctReal = .GetString("LOSS_ACCT_REAL").Trim
            Me._gainAcctReal = .GetString("GAIN_ACCT_REAL").Trim
            Me._rate2.Float = .GetDecimal("RATE_2")
            Me._rate3.Float = .GetDecimal("RATE_3")
            Me._rate4.Float = .GetDecimal("RATE_4")
            Me._rate5.Float = .GetDecimal("RATE_5")
            Me._rate6.Float = .GetDecimal("RATE_6")
            Me._currency = .GetString("CURRENCY").Trim
            Me._netAcctNonReal = .GetString("NET_ACCT_NON_REAL").Trim
            Me._lossAcctNonReal = .GetString("LOSS_ACCT_NON_REAL").Trim
            Me._gainAcctNonReal = .GetString("GAIN_ACCT_NON_REAL").Trim
            Me._euroRate = .GetDecimal("EURO_RATE")
        End With

    End Sub

#End Region

End Class

End Namespace
