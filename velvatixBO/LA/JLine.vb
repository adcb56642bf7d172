Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>
''' One line of a ledger journal (J): a row of SA{L}FLDG{entity} and its _EXT row. Text setters
''' take "." for the value of the line above; Amount and OtherAmt also take "J" for the amount
''' that balances the journal. Amounts are kept unsigned with their side in D_C (SAmount is
''' signed, debit positive); the ledger stores them with the opposite sign.
''' </summary>
<Serializable()> _
Public Class JLine
    Inherits BusinessBase(Of JLine)
    Implements BO.ICurrencyConvertable

    Public Prompt As String = String.Empty
    Public _SuppressPreset As Boolean
    ''' <summary>
    ''' Lines flagged here are left out of OtherLinesBalance, so a "J" entry on another line does
    ''' not balance against them.
    ''' </summary>
    Public _isBaseLine As Boolean
    Public _Touched As Boolean

    ''' <summary>
    ''' Journal number and line number together form the identity (GetIdValue) and the key that
    ''' DeleteSelf removes by. Insert overwrites _jrnalNo with the parent journal's number.
    ''' </summary>
    Friend _jrnalNo As Integer
    Friend _jrnalLine As Integer
    Friend _holdRef As Integer
    Private _accntCode As String = String.Empty
    Private _period As New SmartPeriod
    Private _transDate As SmartDate
    ''' <summary>
    ''' Amount and SAmount both take the absolute value of this field, so its own sign is never
    ''' relied on; the side comes only from _dc.
    ''' </summary>
    Private _amount As SmartFloat
    Private _dc As String = String.Empty
    Private _allocRef As Integer
    Private _allocDate As SmartDate
    Private _allocPeriod As New SmartPeriod
    Private _allocation As String = String.Empty
    Private _jrnalType As String = String.Empty
    Private _jrnalSrce As String = String.Empty
    Private _treference As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _entryDate As SmartDate
    Private _entryPrd As Integer
    Private _dueDate As SmartDate
    Private _assetInd As String = String.Empty
    Private _assetCode As String = String.Empty
    Private _assetSub As String = String.Empty
    Private _convCode As String = String.Empty
    ''' <summary>
    ''' The public ConvRate reports the absolute value of this field, while the setters and the
    ''' converters work with the stored value.
    ''' </summary>
    Private _convRate As Decimal
    Private _otherAmt As SmartFloat
    Private _otherDp As String = String.Empty
    Private _cleardown As String = String.Empty
    Private _reversal As String = String.Empty
    Private _lossGain As String = String.Empty
    Private _roughFlag As String = String.Empty
    Private _inUseFlag As String = String.Empty
    ''' <summary>
    ''' Ten analysis codes, ANAL_T0 to ANAL_T9. The constructor sets every slot to String.Empty.
    ''' </summary>
    Private _analT(9) As String
    Private _postingDate As Integer
    Private _allocInProgress As String = String.Empty
    Private _holdOpId As String = String.Empty
    ' _EXT row
    Private _reportRate As Decimal
    Private _reportOperator As String = String.Empty
    Private _reportAmt As Decimal
    Private _memoAmt As Decimal
    Private _cv4Amt As Decimal
    Private _cv4ConvRate As Decimal
    Private _cv4Operator As String = String.Empty
    Private _cv4Dp As String = String.Empty
    Private _cv5ConvCode As String = String.Empty
    Private _cv5Amt As Decimal
    Private _cv5ConvRate As Decimal
    Private _cv5Operator As String = String.Empty
    Private _cv5Dp As String = String.Empty
    Private _splitOrigLine As Integer
    Private _vchrNum As String = String.Empty
    Private _allocId As String = String.Empty
    ''' <summary>
    ''' Fetch and Insert read and write the document dates and number prefixes at indices 1 to 4.
    ''' </summary>
    Private _docDatetime(4) As SmartDate
    Private _docNumPref(4) As String
    Friend _docNumber1, _docNumber2, _docNumber3, _docNumber4 As SmartInt32
    Private _extDesc(4) As String
    Friend _extDate0, _extDate1, _extDate2, _extDate3, _extDate4 As SmartDate
    ''' <summary>
    ''' Created on demand by GetMyESR or set by AssignESR. SaveESR does nothing while it is Nothing.
    ''' </summary>
    Private _esr As ESR

#Region " Helpers "
    ''' <summary>The line above this one in the journal; for a line not yet in it, the last line.</summary>
    Private Function PrevLine() As JLine
        ' Parent is the owning JLines collection. A line not attached to one has no line above it.
        Dim lines As JLines = TryCast(Parent, JLines)
        If lines Is Nothing Then Return Nothing
        Dim idx As Integer = lines.IndexOf(Me)
        ' A line not yet in the list gets idx = Count, so the last line is returned: with three
        ' lines, lines(2). The first line (idx 0) gets Nothing.
        If idx < 0 Then idx = lines.Count
        Return If(idx > 0, lines(idx - 1), Nothing)
    End Function

    Private Sub SetText(ByRef field As String, ByVal value As String, ByVal above As Func(Of JLine, String), ByVal name As String)
        If value Is Nothing Then value = String.Empty
        If value = "." Then
            Dim p As JLine = PrevLine()
            ' "." copies the value of the line above. With no line above, value becomes the
            ' current field value, so the comparison below changes nothing.
            value = If(p Is Nothing, field, above(p))
        End If
        ' PropertyHasChanged runs only on a real change, so entering the same text again neither
        ' marks the line dirty nor reruns that property's rules.
        If Not field.Equals(value) Then
            field = value
            PropertyHasChanged(name)
        End If
    End Sub

    Private Sub SetDate(ByRef field As SmartDate, ByVal value As String, ByVal above As Func(Of JLine, SmartDate), ByVal name As String)
        If value Is Nothing Then value = String.Empty
        If value = "." Then
            Dim p As JLine = PrevLine()
            ' Unlike SetText, a "." with no line above returns at once and leaves the date
            ' untouched.
            If p Is Nothing Then Return
            ' The date above is copied through its DBValue, with Nothing mapped to empty, and then
            ' assigned through Text like typed input.
            value = StrUtilities.DNz(above(p).DBValue, String.Empty)
        End If
        If Not field.Equals(value) Then
            field.Text = value
            PropertyHasChanged(name)
        End If
    End Sub

    Private Shared Function Signed(ByVal dc As String, ByVal value As Decimal) As Decimal
        ' The side is trimmed and upper-cased. ("C", 120) gives -120 and (" d", -5) gives 5; any
        ' other side, including empty, returns the value with its own sign.
        Select Case If(dc, String.Empty).Trim.ToUpper
            Case "D" : Return Math.Abs(value)
            Case "C" : Return -Math.Abs(value)
            Case Else : Return value
        End Select
    End Function

    ''' <summary>Signed totals of the other lines of the journal.</summary>
    Private Sub OtherLinesBalance(ByRef baseTotal As Decimal, ByRef otherTotal As Decimal)
        Dim lines As JLines = TryCast(Parent, JLines)
        ' Totals are added into the caller's variables, so callers pass zeros. Without a parent
        ' nothing is added and both totals stay as passed.
        If lines Is Nothing Then Return
        For Each l As JLine In lines
            ' Debit lines of 100 and 30 plus a credit line of 50 among the others give baseTotal
            ' 100 + 30 - 50 = 80.
            If l Is Me OrElse l._isBaseLine Then Continue For
            baseTotal += l.SAmount
            otherTotal += l.SOtherAmt
        Next
    End Sub
#End Region

#Region " Properties "
    Public Property AccntCode() As String Implements BO.ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            ' The code is trimmed before SetText, so " . " still means "copy the line above" and
            ' surrounding spaces never reach the field.
            SetText(_accntCode, If(value, String.Empty).Trim, Function(p) p._accntCode, "AccntCode")
        End Set
    End Property
    Public Function AccntInfo() As CAInfo
        Return CAInfoList.GetCAInfo(_accntCode)
    End Function
    ''' <summary>The client or supplier whose ledger account this line posts to.</summary>
    Public Function GetClientInfo() As CLInfo
        ' The cached client list is searched for the line's account first. When nothing matches,
        ' the account code is passed to CLInfoList.GetCLInfo.
        Return If(CLInfoList.GetCLInfoList.FirstOrDefault(Function(c) c.AccntCode = _accntCode), CLInfoList.GetCLInfo(_accntCode))
    End Function
    Public Function JrnalTypeInfo() As JDInfo
        Return JDInfoList.GetJDInfo(_jrnalType)
    End Function
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            ' "." copies the period of the line above. With no line above, the setter returns and
            ' the period is unchanged.
            If value = "." Then
                Dim p As JLine = PrevLine()
                If p Is Nothing Then Return
                value = p._period.Text
            End If
            ' SmartPeriod.Equals compares against the text, so entering the current period again
            ' raises no change.
            If Not _period.Equals(If(value, String.Empty)) Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property
    Public Function SPeriod() As SmartPeriod Implements BO.ICurrencyConvertable.SPeriod
        Return _period
    End Function
    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_transDate, value, Function(p) p._transDate, "TransDate")
        End Set
    End Property
    Public Function SDate() As SmartDate Implements BO.ICurrencyConvertable.SDate
        Return _transDate
    End Function
    Public ReadOnly Property JrnalNo() As Integer
        Get
            Return _jrnalNo
        End Get
    End Property
    Public ReadOnly Property JrnalLine() As Integer
        Get
            Return _jrnalLine
        End Get
    End Property
    ''' <summary>Position of the line among the lines of its transaction reference (1 for the
    ''' first).</summary>
    Public Function ReferenceLine() As Integer
        ' Lines whose reference equals this line's are counted up to and including this line. For
        ' references T1, T2, T1, T1, the last line gets 3.
        Dim lines As JLines = TryCast(Parent, JLines)
        If lines Is Nothing Then Return 1
        Dim n As Integer = 0
        For Each l As JLine In lines
            If l._treference = _treference Then n += 1
            If l Is Me Then Return n
        Next
        ' Reached only when the line is not in the list: it is then numbered one past every line
        ' that has its reference.
        Return n + 1
    End Function
    ''' <summary>The BaseLineNo-th line (by ReferenceLine) of the reference, other than this one.</summary>
    Public Function GetBaseLine(ByVal Tref As String, ByVal BaseLineNo As Integer) As JLine
        Dim lines As JLines = TryCast(Parent, JLines)
        If lines Is Nothing Then Return Nothing
        ' ReferenceLine rescans the whole list for every candidate, so this lookup grows with the
        ' square of the line count.
        Return lines.FirstOrDefault(Function(l) l IsNot Me AndAlso l._treference = Tref AndAlso l.ReferenceLine = BaseLineNo)
    End Function

    ''' <summary>Unsigned, in the entity's finance format. Set: a number (its sign is dropped, D_C
    ''' keeps the side), "." or "J" (the balance of the other lines, which also sets D_C).</summary>
    Public Property Amount() As String
        Get
            Return Math.Abs(_amount.Float).ToFinancialAmountStr
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            Dim amt As Decimal
            ' Trimming and upper-casing serve only the match, so "j" and " . " are accepted. A
            ' number is parsed from the original text by SmartFloat.
            Select Case value.Trim.ToUpper
                Case "."
                    Dim p As JLine = PrevLine()
                    If p Is Nothing Then Return
                    ' Only the magnitude above is copied; this line keeps its own D_C.
                    amt = Math.Abs(p._amount.Float)
                Case "J"
                    Dim bal, oBal As Decimal
                    OtherLinesBalance(bal, oBal)
                    ' The side balances the others: net debits of 80 on the other lines (bal 80)
                    ' make this a credit of 80. A zero balance gives D with 0.
                    _dc = If(bal > 0, "C", "D")
                    amt = Math.Abs(bal)
                Case Else
                    Dim f As New SmartFloat
                    f.Text = value
                    ' The sign of a typed number is dropped, so "-50" stores 50 and D_C alone
                    ' decides the side.
                    amt = Math.Abs(f.Float)
            End Select
            ' Rounding happens before the comparison, so an entry that rounds to the stored amount
            ' changes nothing.
            amt = amt.RoundBA
            If _amount.Float <> amt Then
                _amount.Float = amt
                ' With an other amount present, the rate is derived from the two signed amounts
                ' and the other amount is kept. Otherwise, when the line has a currency, the other
                ' amount is converted from the base amount at the current rate and rounded to that
                ' currency's decimals.
                If _otherAmt.Float <> 0 Then
                    _convRate = GetCurrencyConverter.SpotRate(SAmount, SOtherAmt)
                ElseIf Not String.IsNullOrEmpty(_convCode) Then
                    _otherAmt.Float = Math.Abs(GetCurrencyConverter.Convert2OtherAmount(SAmount, _convRate)).RoundOA(_convCode)
                End If
                ' D_C is reported as well because the "J" branch may have changed _dc.
                PropertyHasChanged("Amount")
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property
    Public ReadOnly Property SAmount() As Decimal
        Get
            Return Signed(_dc, _amount.Float)
        End Get
    End Property
    Public Property D_C() As String
        Get
            Return _dc
        End Get
        Set(ByVal value As String)
            ' Upper-casing stores "d" as "D", which the ^[DC]$ rule expects. "." copies the side
            ' of the line above.
            SetText(_dc, If(value, String.Empty).Trim.ToUpper, Function(p) p._dc, "D_C")
        End Set
    End Property
    Public Sub Normalize_DC()
        ' The side comes from the other amount when it is nonzero, else from the base amount.
        ' Amount -40 with other 0 gives C 40; amount -40 with other 25 gives D, and both amounts
        ' become positive.
        Dim sign As Decimal = If(_otherAmt.Float <> 0, _otherAmt.Float, _amount.Float)
        ' When both amounts are zero, neither D_C nor the amounts change.
        If sign = 0 Then Return
        D_C = If(sign > 0, "D", "C")
        ' The side is set through D_C, so it is reported and revalidated. The amounts are written
        ' directly with no change notification.
        _amount.Float = Math.Abs(_amount.Float)
        _otherAmt.Float = Math.Abs(_otherAmt.Float)
    End Sub
    Public Function IsZero() As Boolean
        Return _amount.Float = 0 AndAlso _otherAmt.Float = 0
    End Function
    Public Property Allocation() As String
        Get
            Return _allocation
        End Get
        Set(ByVal value As String)
            SetText(_allocation, value, Function(p) p._allocation, "Allocation")
        End Set
    End Property
    Public Property AllocRef() As Integer
        Get
            Return _allocRef
        End Get
        Set(ByVal value As Integer)
            If _allocRef <> value Then
                _allocRef = value
                PropertyHasChanged("AllocRef")
            End If
        End Set
    End Property
    Public Property AllocDate() As String
        Get
            Return _allocDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_allocDate, value, Function(p) p._allocDate, "AllocDate")
        End Set
    End Property
    Public Property AllocPeriod() As String
        Get
            Return _allocPeriod.Text
        End Get
        Set(ByVal value As String)
            If Not _allocPeriod.Equals(If(value, String.Empty)) Then
                _allocPeriod.Text = value
                PropertyHasChanged("AllocPeriod")
            End If
        End Set
    End Property
    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property
    Public Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
        Set(ByVal value As String)
            SetText(_jrnalSrce, value, Function(p) p._jrnalSrce, "JrnalSrce")
        End Set
    End Property
    Public Property Treference() As String
        Get
            Return _treference
        End Get
        Set(ByVal value As String)
            SetText(_treference, value, Function(p) p._treference, "Treference")
        End Set
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            SetText(_descriptn, value, Function(p) p._descriptn, "Descriptn")
        End Set
    End Property
    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_dueDate, value, Function(p) p._dueDate, "DueDate")
        End Set
    End Property
    ''' <summary>The due date as yyyymmdd, empty when there is none.</summary>
    Public Function SDueDate() As String
        Return If(_dueDate.IsEmpty, String.Empty, CStr(_dueDate.DBValueInt))
    End Function
    Public Property AssetInd() As String
        Get
            Return _assetInd
        End Get
        Set(ByVal value As String)
            SetText(_assetInd, value, Function(p) p._assetInd, "AssetInd")
        End Set
    End Property
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            SetText(_assetCode, value, Function(p) p._assetCode, "AssetCode")
        End Set
    End Property
    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal value As String)
            SetText(_assetSub, value, Function(p) p._assetSub, "AssetSub")
        End Set
    End Property

    ''' <summary>Journal types without conversion, and lines without a currency, convert nothing.</summary>
    Public Function GetCurrencyConverter() As ICurrencyConverter
        ' A line without a currency code, or whose journal type has Conversion off, gets an
        ' EmptyConverter. Journal type "SYSTM" skips the flag check and uses the currency's
        ' converter whenever a code is set.
        If String.IsNullOrEmpty(_convCode) OrElse (_jrnalType <> "SYSTM" AndAlso Not JrnalTypeInfo.Conversion) Then Return New EmptyConverter(_convCode)
        Return CNInfoList.GetConverter(_convCode, Me)
    End Function
    ''' <summary>A new currency takes its default rate.</summary>
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            ' The old code is kept so the default rate is applied only when the code really
            ' changed, including through ".". The rate is assigned directly and no ConvRate change
            ' is raised.
            Dim old As String = _convCode
            SetText(_convCode, If(value, String.Empty).Trim.ToUpper, Function(p) p._convCode, "ConvCode")
            If old <> _convCode Then _convRate = GetCurrencyConverter.DefaultRate
        End Set
    End Property
    Public Property ConvRate() As Decimal
        Get
            Return Math.Abs(_convRate)
        End Get
        Set(ByVal value As Decimal)
            ' Setting the rate here reconverts neither amount; ConvRateStr does.
            If _convRate <> value Then
                _convRate = value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property
    ''' <summary>The rate as text; a new rate converts the other amount into the base amount again.</summary>
    Public Property ConvRateStr() As String
        Get
            Return ConvRate.ToDec5Str
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            Dim rate As Decimal
            If value = "." Then
                Dim p As JLine = PrevLine()
                If p Is Nothing Then Return
                ' "." takes the line above's stored rate, not its absolute ConvRate.
                rate = p._convRate
            Else
                Dim f As New SmartFloat
                f.Text = value
                rate = f.Float
            End If
            If _convRate <> rate Then
                _convRate = rate
                ' The base amount is recomputed from the signed other amount at the new rate, then
                ' stored unsigned and rounded. D_C is unchanged.
                _amount.Float = Math.Abs(GetCurrencyConverter.Convert2BaseAmount(SOtherAmt, rate)).RoundBA
                PropertyHasChanged("ConvRate")
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property
    ''' <summary>Unsigned, with the currency's decimals. Set like Amount; with a currency the base
    ''' amount is converted from it at the line's rate.</summary>
    Public Property OtherAmt() As String
        Get
            Return Math.Abs(_otherAmt.Float).ToOtherAmountString(_convCode)
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            Dim amt As Decimal
            Select Case value.Trim.ToUpper
                Case "."
                    Dim p As JLine = PrevLine()
                    If p Is Nothing Then Return
                    amt = Math.Abs(p._otherAmt.Float)
                Case "J"
                    Dim bal, oBal As Decimal
                    OtherLinesBalance(bal, oBal)
                    ' This works like "J" in Amount but uses the other-amount totals: other lines
                    ' netting -25 give D with 25.
                    _dc = If(oBal > 0, "C", "D")
                    amt = Math.Abs(oBal)
                Case Else
                    Dim f As New SmartFloat
                    f.Text = value
                    amt = Math.Abs(f.Float)
            End Select
            ' The amount is rounded to the currency's decimals before the comparison, so the
            ' stored value already has them.
            amt = amt.RoundOA(_convCode)
            If _otherAmt.Float <> amt Then
                _otherAmt.Float = amt
                ' With a currency, the base amount follows from the other amount at the current
                ' rate. Without one, the base amount is left alone.
                If Not String.IsNullOrEmpty(_convCode) Then _amount.Float = Math.Abs(GetCurrencyConverter.Convert2BaseAmount(SOtherAmt, _convRate)).RoundBA
                PropertyHasChanged("OtherAmt")
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property
    Public ReadOnly Property SOtherAmt() As Decimal
        Get
            Return Signed(_dc, _otherAmt.Float)
        End Get
    End Property
    ''' <summary>Stored as ROUGH_FLAG "Y".</summary>
    Public Property isRough() As Boolean
        Get
            Return _roughFlag = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' False stores an empty flag, not "N", so only "Y" reads back as rough.
            _roughFlag = If(value, "Y", String.Empty)
        End Set
    End Property
    Public Property HoldRef() As Integer
        Get
            Return _holdRef
        End Get
        Set(ByVal value As Integer)
            _holdRef = value
        End Set
    End Property

    Public Property AnalT0() As String
        Get
            Return _analT(0)
        End Get
        Set(ByVal value As String)
            ' Each AnalTn setter writes slot n through SetText, so "." copies slot n of the line
            ' above. Analysis codes are not trimmed here.
            SetText(_analT(0), value, Function(p) p._analT(0), "AnalT0")
        End Set
    End Property
    Public Property AnalT1() As String
        Get
            Return _analT(1)
        End Get
        Set(ByVal value As String)
            SetText(_analT(1), value, Function(p) p._analT(1), "AnalT1")
        End Set
    End Property
    Public Property AnalT2() As String
        Get
            Return _analT(2)
        End Get
        Set(ByVal value As String)
            SetText(_analT(2), value, Function(p) p._analT(2), "AnalT2")
        End Set
    End Property
    Public Property AnalT3() As String
        Get
            Return _analT(3)
        End Get
        Set(ByVal value As String)
            SetText(_analT(3), value, Function(p) p._analT(3), "AnalT3")
        End Set
    End Property
    Public Property AnalT4() As String
        Get
            Return _analT(4)
        End Get
        Set(ByVal value As String)
            SetText(_analT(4), value, Function(p) p._analT(4), "AnalT4")
        End Set
    End Property
    Public Property AnalT5() As String
        Get
            Return _analT(5)
        End Get
        Set(ByVal value As String)
            SetText(_analT(5), value, Function(p) p._analT(5), "AnalT5")
        End Set
    End Property
    Public Property AnalT6() As String
        Get
            Return _analT(6)
        End Get
        Set(ByVal value As String)
            SetText(_analT(6), value, Function(p) p._analT(6), "AnalT6")
        End Set
    End Property
    Public Property AnalT7() As String
        Get
            Return _analT(7)
        End Get
        Set(ByVal value As String)
            SetText(_analT(7), value, Function(p) p._analT(7), "AnalT7")
        End Set
    End Property
    Public Property AnalT8() As String
        Get
            Return _analT(8)
        End Get
        Set(ByVal value As String)
            SetText(_analT(8), value, Function(p) p._analT(8), "AnalT8")
        End Set
    End Property
    Public Property AnalT9() As String
        Get
            Return _analT(9)
        End Get
        Set(ByVal value As String)
            SetText(_analT(9), value, Function(p) p._analT(9), "AnalT9")
        End Set
    End Property

    Public Property ExtDesc0() As String
        Get
            Return _extDesc(0)
        End Get
        Set(ByVal value As String)
            ' ExtDesc0 to ExtDesc4 follow the same "." rule as the other text fields and keep
            ' their spaces as entered.
            SetText(_extDesc(0), value, Function(p) p._extDesc(0), "ExtDesc0")
        End Set
    End Property
    Public Property ExtDesc1() As String
        Get
            Return _extDesc(1)
        End Get
        Set(ByVal value As String)
            SetText(_extDesc(1), value, Function(p) p._extDesc(1), "ExtDesc1")
        End Set
    End Property
    Public Property ExtDesc2() As String
        Get
            Return _extDesc(2)
        End Get
        Set(ByVal value As String)
            SetText(_extDesc(2), value, Function(p) p._extDesc(2), "ExtDesc2")
        End Set
    End Property
    Public Property ExtDesc3() As String
        Get
            Return _extDesc(3)
        End Get
        Set(ByVal value As String)
            SetText(_extDesc(3), value, Function(p) p._extDesc(3), "ExtDesc3")
        End Set
    End Property
    Public Property ExtDesc4() As String
        Get
            Return _extDesc(4)
        End Get
        Set(ByVal value As String)
            SetText(_extDesc(4), value, Function(p) p._extDesc(4), "ExtDesc4")
        End Set
    End Property
    Public Property ExtDate0() As String
        Get
            Return _extDate0.Text
        End Get
        Set(ByVal value As String)
            ' The extended dates go through SetDate, so "." with no line above leaves the date
            ' untouched.
            SetDate(_extDate0, value, Function(p) p._extDate0, "ExtDate0")
        End Set
    End Property
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal value As String)
            SetDate(_extDate1, value, Function(p) p._extDate1, "ExtDate1")
        End Set
    End Property
    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal value As String)
            SetDate(_extDate2, value, Function(p) p._extDate2, "ExtDate2")
        End Set
    End Property
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal value As String)
            SetDate(_extDate3, value, Function(p) p._extDate3, "ExtDate3")
        End Set
    End Property
    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal value As String)
            SetDate(_extDate4, value, Function(p) p._extDate4, "ExtDate4")
        End Set
    End Property
    Public Property DocNumPref1() As String
        Get
            Return _docNumPref(1)
        End Get
        Set(ByVal value As String)
            ' Only prefixes 1 to 4 have properties, matching the DOC_NUM_PREF_1 to _4 columns that
            ' Fetch and Insert use.
            SetText(_docNumPref(1), value, Function(p) p._docNumPref(1), "DocNumPref1")
        End Set
    End Property
    Public Property DocNumPref2() As String
        Get
            Return _docNumPref(2)
        End Get
        Set(ByVal value As String)
            SetText(_docNumPref(2), value, Function(p) p._docNumPref(2), "DocNumPref2")
        End Set
    End Property
    Public Property DocNumPref3() As String
        Get
            Return _docNumPref(3)
        End Get
        Set(ByVal value As String)
            SetText(_docNumPref(3), value, Function(p) p._docNumPref(3), "DocNumPref3")
        End Set
    End Property
    Public Property DocNumPref4() As String
        Get
            Return _docNumPref(4)
        End Get
        Set(ByVal value As String)
            SetText(_docNumPref(4), value, Function(p) p._docNumPref(4), "DocNumPref4")
        End Set
    End Property
    Private Sub SetDocNumber(ByRef field As SmartInt32, ByVal value As String, ByVal above As Func(Of JLine, SmartInt32), ByVal name As String)
        If value = "." Then
            Dim p As JLine = PrevLine()
            If p Is Nothing Then Return
            value = above(p).Text
        End If
        ' The text forms are compared, so an entry that formats the same as the stored number
        ' raises no change. A Nothing value compares as empty.
        If Not field.Text.Equals(If(value, String.Empty)) Then
            field.Text = value
            PropertyHasChanged(name)
        End If
    End Sub
    Public Property DocNumber1() As String
        Get
            Return _docNumber1.Text
        End Get
        Set(ByVal value As String)
            SetDocNumber(_docNumber1, value, Function(p) p._docNumber1, "DocNumber1")
        End Set
    End Property
    Public Property DocNumber2() As String
        Get
            Return _docNumber2.Text
        End Get
        Set(ByVal value As String)
            SetDocNumber(_docNumber2, value, Function(p) p._docNumber2, "DocNumber2")
        End Set
    End Property
    Public Property DocNumber3() As String
        Get
            Return _docNumber3.Text
        End Get
        Set(ByVal value As String)
            SetDocNumber(_docNumber3, value, Function(p) p._docNumber3, "DocNumber3")
        End Set
    End Property
    Public Property DocNumber4() As String
        Get
            Return _docNumber4.Text
        End Get
        Set(ByVal value As String)
            SetDocNumber(_docNumber4, value, Function(p) p._docNumber4, "DocNumber4")
        End Set
    End Property
    Public Property Doc1Datetime() As String
        Get
            Return _docDatetime(1).Text
        End Get
        Set(ByVal value As String)
            SetDate(_docDatetime(1), value, Function(p) p._docDatetime(1), "Doc1Datetime")
        End Set
    End Property
    Public Property Doc2Datetime() As String
        Get
            Return _docDatetime(2).Text
        End Get
        Set(ByVal value As String)
            SetDate(_docDatetime(2), value, Function(p) p._docDatetime(2), "Doc2Datetime")
        End Set
    End Property
    Public Property Doc3Datetime() As String
        Get
            Return _docDatetime(3).Text
        End Get
        Set(ByVal value As String)
            SetDate(_docDatetime(3), value, Function(p) p._docDatetime(3), "Doc3Datetime")
        End Set
    End Property
    Public Property Doc4Datetime() As String
        Get
            Return _docDatetime(4).Text
        End Get
        Set(ByVal value As String)
            SetDate(_docDatetime(4), value, Function(p) p._docDatetime(4), "Doc4Datetime")
        End Set
    End Property

    Public ReadOnly Property EntryDate() As String
        Get
            Return _entryDate.Text
        End Get
    End Property
    Public ReadOnly Property EntryPrd() As String
        Get
            ' _entryPrd holds the Sun-format period integer set by NewJLine or Fetch; it is turned
            ' into display text on each read.
            Return New SmartPeriod(_entryPrd).Text
        End Get
    End Property
    Public ReadOnly Property PostingDate() As String
        Get
            ' A posting date of 0 means not posted and shows as empty; otherwise the integer is
            ' parsed as a SmartDate.
            Return If(_postingDate = 0, String.Empty, New SmartDate(CStr(_postingDate)).Text)
        End Get
    End Property
    Public ReadOnly Property OtherDp() As String
        Get
            Return _otherDp
        End Get
    End Property
    Public ReadOnly Property Cleardown() As String
        Get
            Return _cleardown
        End Get
    End Property
    ''' <summary>True on a line that reverses another in the next period.</summary>
    Public ReadOnly Property Reversal() As Boolean
        Get
            Return _reversal = "Y"
        End Get
    End Property
    Public ReadOnly Property LossGain() As String
        Get
            Return _lossGain
        End Get
    End Property
    Public ReadOnly Property InUseFlag() As String
        Get
            Return _inUseFlag
        End Get
    End Property
    Public ReadOnly Property AllocInProgress() As String
        Get
            Return _allocInProgress
        End Get
    End Property
    Public ReadOnly Property VchrNum() As String
        Get
            Return _vchrNum
        End Get
    End Property
    Public ReadOnly Property SReportAmt() As Decimal
        Get
            Return Signed(_dc, _reportAmt)
        End Get
    End Property
    Public ReadOnly Property SMemoAmt() As Decimal
        Get
            Return Signed(_dc, _memoAmt)
        End Get
    End Property
    ''' <summary>The extended descriptions of the line; a blank set when none are assigned.</summary>
    Public Function GetMyESR() As ESR
        ' The blank set is kept, so repeated calls return the same object and edits made to it
        ' reach SaveESR.
        If _esr Is Nothing Then _esr = ESR.BlankESR()
        Return _esr
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalNo, _jrnalLine)
    End Function
#End Region

#Region " Methods "
    ''' <summary>Writes a sequence number into the analysis field named by the category ("T0"
    ''' to "T9"); any other category takes it as the voucher number.</summary>
    Friend Sub Fill_SequenceNumber(ByVal Category As String, ByVal value As String)
        ' The match is exact and case-sensitive: "T3" fills slot 3, while "t3", "T10" or Nothing
        ' fill the voucher number.
        Dim m As Match = Regex.Match(If(Category, String.Empty), "^T([0-9])$")
        If m.Success Then
            _analT(CInt(m.Groups(1).Value)) = If(value, String.Empty)
        Else
            _vchrNum = If(value, String.Empty)
        End If
        ' MarkDirty makes the line savable but, unlike the property setters, runs no validation
        ' rules.
        MarkDirty()
    End Sub

    Public Sub CheckValidation()
        ValidationRules.CheckRules()
    End Sub

    Friend Sub SetAsNew()
        MarkNew()
    End Sub

    ''' <summary>A copy appended to the same journal as a new line, without allocation.</summary>
    Public Function CloneLine() As JLine
        ' Clone gives a deep copy. Marking it new and a child makes Update stage it through Insert
        ' as another line of the parent journal.
        Dim copy As JLine = Clone()
        copy.MarkNew()
        copy.MarkAsChild()
        ' The allocation marker, reference, date and period are reset so the copy is not tied to
        ' this line's allocation.
        copy._allocation = String.Empty
        copy._allocRef = 0
        copy._allocDate = New SmartDate
        copy._allocPeriod = New SmartPeriod
        ' This line must belong to a JLines; AddNewLine appends the copy there.
        CType(Parent, JLines).AddNewLine(copy)
        copy.ApplyEdit()
        Return copy
    End Function

    ''' <summary>A copy on the other side in the next period, appended to the journal, that
    ''' reverses this line there.</summary>
    Public Sub CloneReverseLineInNextPeriod()
        Dim copy As JLine = CloneLine()
        ' The side is flipped through the D_C setter, so it is validated. Any side other than "D"
        ' becomes "D".
        copy.D_C = If(_dc = "D", "C", "D")
        ' The period is one after this line's period, set through the Period setter so it is
        ' reported and checked.
        copy.Period = New SmartPeriod(_period).PeriodSpan(1).Text
        ' Written directly so Reversal reads True on the copy.
        copy._reversal = "Y"
    End Sub

    Public Sub AssignESR(ByVal pESR As ESR)
        _esr = pESR
    End Sub

    ''' <summary>Saves the extended descriptions assigned to the line under its posted journal
    ''' number. A failure is logged: the journal itself is already saved.</summary>
    Public Sub SaveESR(ByVal pJrnalNo As Integer, ByVal pLedger As String)
        If _esr Is Nothing Then Return
        Try
            ' The descriptions are cloned onto the posted journal number and ledger, using this
            ' line's account, reference and line number. The clone is saved only when it reports
            ' IsSavable.
            Dim target As ESR = _esr.CloneESR(_accntCode, _treference, pJrnalNo, _jrnalLine, pLedger)
            If target.IsSavable Then target.Save()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Function ToXMLRow() As XElement
        ' The amounts are written signed (debit positive) and D_C is written too, so GetJLine can
        ' take the side from either. ConvRate is written as an absolute value.
        Return <row AccntCode=<%= _accntCode %> Period=<%= _period.DBValue %> TransDate=<%= _transDate.DBValue %>
                   JrnalLine=<%= _jrnalLine %> Amount=<%= SAmount %> D_C=<%= _dc %> Allocation=<%= _allocation %>
                   JrnalType=<%= _jrnalType %> JrnalSrce=<%= _jrnalSrce %> Treference=<%= _treference %>
                   Descriptn=<%= _descriptn %> DueDate=<%= _dueDate.DBValue %> AssetInd=<%= _assetInd %>
                   AssetCode=<%= _assetCode %> AssetSub=<%= _assetSub %> ConvCode=<%= _convCode %>
                   ConvRate=<%= ConvRate %> OtherAmt=<%= SOtherAmt %>
                   AnalT0=<%= _analT(0) %> AnalT1=<%= _analT(1) %> AnalT2=<%= _analT(2) %> AnalT3=<%= _analT(3) %>
                   AnalT4=<%= _analT(4) %> AnalT5=<%= _analT(5) %> AnalT6=<%= _analT(6) %> AnalT7=<%= _analT(7) %>
                   AnalT8=<%= _analT(8) %> AnalT9=<%= _analT(9) %>
                   ExtDesc0=<%= _extDesc(0) %> ExtDesc1=<%= _extDesc(1) %> ExtDesc2=<%= _extDesc(2) %>
                   ExtDesc3=<%= _extDesc(3) %> ExtDesc4=<%= _extDesc(4) %>/>
    End Function
#End Region

#Region " Validation "
    ''' <summary>An analysis code is checked only when the account or the journal type asks for
    ''' its category and the category is validated.</summary>
    Private Shared Function TValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim line As JLine = CType(Target, JLine)
        ' AnalRuleArg carries the category, "T0" to "T9", that the rule for AnalTn checks.
        Dim cat As String = CType(e, AnalRuleArg).AnalysisCategory
        ' Unknown categories and those marked non-validated always pass.
        If Not NDInfoList.ContainsCode(cat) OrElse NDInfoList.NonValidated(cat) Then Return True
        Dim need As Integer = line.AccntInfo.NeedT(cat)
        ' The account's answer decides first: 0 passes, and a positive value goes on to the check.
        ' A negative value defers to the journal type, which must list the category in one of its
        ' slots for the check to run.
        If need = 0 OrElse (need < 0 AndAlso Not line.JrnalTypeInfo.NeedT(cat)) Then Return True
        ' Only now must the code exist and be live, as NCInfoList decides for the property named
        ' in e.
        Return NCInfoList.ContainsLiveCode(Target, e)
    End Function

    Private Shared Function ConvCodeValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        ' A line with no currency passes; a given code must exist in the currency list.
        If String.IsNullOrEmpty(CType(Target, JLine)._convCode) Then Return True
        Return CNInfoList.ContainsCode(Target, e)
    End Function

    Protected Overrides Sub AddBusinessRules()
        ' Priority-0 rules such as "required" run before the priority-1 rules. Under CSLA's
        ' default processing, the latter are skipped once an earlier rule fails, so an empty
        ' account is not also reported as unknown.
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "AccntCode", 0)
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "AccntCode", 1)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "D_C", 0)
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("D_C", "^[DC]$"), 1)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Period", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TransDate", 0)
        ' An empty or whitespace-only asset indicator passes this pattern.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("AssetInd", "^[I,D,V]$|^[\s]*$"), 0)
        ValidationRules.AddRule(AddressOf ConvCodeValidator, "ConvCode", 1)
        For i As Integer = 0 To 9
            ' Each AnalTn property gets a rule for category Tn, added without a priority.
            ValidationRules.AddRule(AddressOf TValidator, New AnalRuleArg("AnalT" & i, "T" & i))
        Next
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Factory "
    Private Sub New()
        For i As Integer = 0 To 9
            ' All slots start as String.Empty: SetText calls field.Equals, which would fail on
            ' Nothing.
            _analT(i) = String.Empty
        Next
        For i As Integer = 0 To 4
            _docNumPref(i) = String.Empty
            _extDesc(i) = String.Empty
        Next
        ' The line is saved through its parent journal, not on its own.
        MarkAsChild()
    End Sub

    ''' <summary>A new line of the journal type, entered today by the current user.</summary>
    Public Shared Function NewJLine(ByVal pJrnalType As String) As JLine
        Dim line As New JLine
        line._jrnalType = If(pJrnalType, String.Empty)
        ' The source is the current user's code, and the entry date and period are today and the
        ' current period.
        line._jrnalSrce = Context.velvatixContext.CurrentUserCode
        line._entryDate = New SmartDate(Today)
        line._entryPrd = SmartPeriod.CurrentPeriod.toSunPeriod
        ' Rules run at once, so a blank line already reports its missing account, side, period and
        ' date.
        line.ValidationRules.CheckRules()
        Return line
    End Function

    ''' <summary>A new line from a simple ledger transaction.</summary>
    Public Shared Function MakeJLine(ByVal trans As SimpleLedgerTrans) As JLine
        ' Values go through the public setters and are validated one by one. The new line has no
        ' parent, so "." copies nothing and "J" balances against zero. D_C is set before Amount,
        ' so a numeric amount keeps that side.
        Dim line As JLine = NewJLine(trans.JrnalType)
        With line
            .AccntCode = trans.AccntCode
            .Period = trans.Period
            .TransDate = trans.TransDate
            .Treference = trans.Treference
            .Descriptn = trans.Descriptn
            .D_C = trans.D_C
            .Amount = trans.Amount
            .AnalT0 = trans.AnalT0
            .AnalT1 = trans.AnalT1
            .AnalT2 = trans.AnalT2
            .AnalT3 = trans.AnalT3
            .AnalT4 = trans.AnalT4
            .AnalT5 = trans.AnalT5
            .AnalT6 = trans.AnalT6
            .AnalT7 = trans.AnalT7
            .AnalT8 = trans.AnalT8
            .AnalT9 = trans.AnalT9
        End With
        Return line
    End Function

    ''' <summary>A new line from a ToXMLRow element; signed amounts give the side when D_C is
    ''' missing.</summary>
    Public Shared Function GetJLine(ByVal xele As XElement) As JLine
        Dim line As JLine = NewJLine(StrUtilities.DNz(xele.@JrnalType, String.Empty))
        With line
            .AccntCode = StrUtilities.DNz(xele.@AccntCode, String.Empty)
            .Period = StrUtilities.DNz(xele.@Period, String.Empty)
            .TransDate = StrUtilities.DNz(xele.@TransDate, String.Empty)
            .Treference = StrUtilities.DNz(xele.@Treference, String.Empty)
            .Descriptn = StrUtilities.DNz(xele.@Descriptn, String.Empty)
            .DueDate = StrUtilities.DNz(xele.@DueDate, String.Empty)
            .Allocation = StrUtilities.DNz(xele.@Allocation, String.Empty)
            ' Asset and currency fields are written straight to the fields. The ConvCode setter
            ' would replace the rate with the currency's default, and the amount setters would
            ' drop the sign and reconvert.
            ._assetInd = StrUtilities.DNz(xele.@AssetInd, String.Empty)
            ._assetCode = StrUtilities.DNz(xele.@AssetCode, String.Empty)
            ._assetSub = StrUtilities.DNz(xele.@AssetSub, String.Empty)
            ._convCode = StrUtilities.DNz(xele.@ConvCode, String.Empty)
            ._convRate = CDec(StrUtilities.Nz(xele.@ConvRate, "0"))
            ._otherAmt.Text = StrUtilities.Nz(xele.@OtherAmt, "0")
            ' The amounts are loaded as the signed text from the XML, before the side is settled
            ' below.
            ._amount.Text = StrUtilities.Nz(xele.@Amount, "0")
            Dim dc As String = StrUtilities.DNz(xele.@D_C, String.Empty).Trim.ToUpper
            ' With an explicit side only the magnitudes are kept. Without one, Normalize_DC reads
            ' the side from the signs: Amount "-80" and no D_C gives C 80.
            If dc = "D" OrElse dc = "C" Then
                .D_C = dc
                ._amount.Float = Math.Abs(._amount.Float)
                ._otherAmt.Float = Math.Abs(._otherAmt.Float)
            Else
                .Normalize_DC()
            End If
            For i As Integer = 0 To 9
                ' Analysis codes and extended descriptions are also set directly, untrimmed and
                ' without rules.
                ._analT(i) = StrUtilities.DNz(xele.Attribute("AnalT" & i), String.Empty)
            Next
            For i As Integer = 0 To 4
                ._extDesc(i) = StrUtilities.DNz(xele.Attribute("ExtDesc" & i), String.Empty)
            Next
            ' The rules run once more because the direct field writes above ran none.
            .ValidationRules.CheckRules()
        End With
        Return line
    End Function

    Friend Shared Function GetJLine(ByVal dr As SafeDataReader) As JLine
        Dim line As New JLine
        ' The line is filled from the current row of the reader; the caller positions the reader.
        line.Fetch(dr)
        Return line
    End Function
#End Region

#Region " Data Access "
    ''' <summary>Columns of the ledger row and, when there is one, of its _EXT row.</summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        _accntCode = dr.GetString("ACCNT_CODE").Trim
        _period = New SmartPeriod(dr.GetInt32("PERIOD"))
        ' Dates are stored as integers and parsed through Text.
        _transDate.Text = CStr(dr.GetInt32("TRANS_DATE"))
        _jrnalNo = dr.GetInt32("JRNAL_NO")
        _jrnalLine = dr.GetInt32("JRNAL_LINE")
        ' AMOUNT and OTHER_AMT are read as stored; the amount getters take absolute values and use
        ' D_C for the side.
        _amount.Float = dr.GetDecimal("AMOUNT")
        _dc = dr.GetString("D_C").Trim
        _allocRef = dr.GetInt32("ALLOC_REF")
        _allocDate.Text = CStr(dr.GetInt32("ALLOC_DATE"))
        _allocPeriod = New SmartPeriod(dr.GetInt32("ALLOC_PERIOD"))
        _allocation = dr.GetString("ALLOCATION").Trim
        _jrnalType = dr.GetString("JRNAL_TYPE").Trim
        _jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
        ' Reference, description, extended descriptions and document prefixes are only
        ' right-trimmed, keeping any leading spaces, while codes and flags are fully trimmed.
        _treference = dr.GetString("TREFERENCE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _entryDate.Text = CStr(dr.GetInt32("ENTRY_DATE"))
        _entryPrd = dr.GetInt32("ENTRY_PRD")
        _dueDate.Text = CStr(dr.GetInt32("DUE_DATE"))
        _assetInd = dr.GetString("ASSET_IND").Trim
        _assetCode = dr.GetString("ASSET_CODE").Trim
        _assetSub = dr.GetString("ASSET_SUB").Trim
        _convCode = dr.GetString("CONV_CODE").Trim
        _convRate = dr.GetDecimal("CONV_RATE")
        _otherAmt.Float = dr.GetDecimal("OTHER_AMT")
        _otherDp = dr.GetString("OTHER_DP").Trim
        _cleardown = dr.GetString("CLEARDOWN").Trim
        _reversal = dr.GetString("REVERSAL").Trim
        _lossGain = dr.GetString("LOSS_GAIN").Trim
        _roughFlag = dr.GetString("ROUGH_FLAG").Trim
        _inUseFlag = dr.GetString("IN_USE_FLAG").Trim
        For i As Integer = 0 To 9
            _analT(i) = dr.GetString("ANAL_T" & i).Trim
        Next
        _postingDate = dr.GetInt32("POSTING_DATE")
        _allocInProgress = dr.GetString("ALLOC_IN_PROGRESS").Trim
        _holdRef = dr.GetInt32("HOLD_REF")
        _holdOpId = dr.GetString("HOLD_OP_ID").Trim
        _reportRate = dr.GetDecimal("REPORT_RATE")
        _reportOperator = dr.GetString("REPORT_OPERATOR").Trim
        _reportAmt = dr.GetDecimal("REPORT_AMT")
        _memoAmt = dr.GetDecimal("MEMO_AMT")
        _cv4Amt = dr.GetDecimal("CV4_AMT")
        _cv4ConvRate = dr.GetDecimal("CV4_CONV_RATE")
        _cv4Operator = dr.GetString("CV4_OPERATOR").Trim
        _cv4Dp = dr.GetString("CV4_DP").Trim
        _cv5ConvCode = dr.GetString("CV5_CONV_CODE").Trim
        _cv5Amt = dr.GetDecimal("CV5_AMT")
        _cv5ConvRate = dr.GetDecimal("CV5_CONV_RATE")
        _cv5Operator = dr.GetString("CV5_OPERATOR").Trim
        _cv5Dp = dr.GetString("CV5_DP").Trim
        _splitOrigLine = dr.GetInt32("SPLIT_ORIG_LINE")
        _vchrNum = dr.GetString("VCHR_NUM").Trim
        _allocId = dr.GetString("ALLOC_ID").Trim
        For i As Integer = 1 To 4
            _docDatetime(i).Text = CStr(dr.GetInt32("DOC_" & i & "_DATETIME"))
            _docNumPref(i) = dr.GetString("DOC_NUM_PREF_" & i).TrimEnd
        Next
        _docNumber1.Int = dr.GetInt32("DOC_NUMBER_1")
        _docNumber2.Int = dr.GetInt32("DOC_NUMBER_2")
        _docNumber3.Int = dr.GetInt32("DOC_NUMBER_3")
        _docNumber4.Int = dr.GetInt32("DOC_NUMBER_4")
        For i As Integer = 0 To 4
            _extDesc(i) = dr.GetString("EXT_DESC" & i).TrimEnd
        Next
        _extDate0.Text = CStr(dr.GetInt32("EXT_DATE0"))
        _extDate1.Text = CStr(dr.GetInt32("EXT_DATE1"))
        _extDate2.Text = CStr(dr.GetInt32("EXT_DATE2"))
        _extDate3.Text = CStr(dr.GetInt32("EXT_DATE3"))
        _extDate4.Text = CStr(dr.GetInt32("EXT_DATE4"))
        ' A fetched line is neither new nor dirty, so Update skips it until a property changes.
        MarkOld()
    End Sub

    ''' <summary>Stages the line (and its _EXT row) under the journal's number in the user's
    ''' staging tables; LedgerPosting moves it into the ledger. Lines of held journals carry the
    ''' holding user, posted lines the posting date and no lock.</summary>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parent As J)
        ' The journal number comes from the parent J, so lines get the number the journal holds at
        ' save time.
        _jrnalNo = parent.JrnalNo
        ' In the hold ledger ("H"), the current user is recorded as holder. In any other ledger,
        ' the hold, in-use and allocation-in-progress markers are cleared and today's Sun date
        ' becomes the posting date.
        If parent._LDG = "H" Then
            _holdOpId = Context.velvatixContext.CurrentUserCode
        Else
            _holdOpId = String.Empty
            _inUseFlag = String.Empty
            _allocInProgress = String.Empty
            _postingDate = Today.ToSunDate
        End If
        Dim user As String = Context.velvatixContext.CurrentUserCode
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            ' The procedures are named per user: user ABC calls velvatix_TEMPLDGABC_Insert here
            ' and velvatix_TEMPLDGABC_EXT_Insert below.
            cm.CommandText = String.Format("velvatix_TEMPLDG{0}_Insert", user)
            With cm.Parameters
                .AddWithValue("@ACCNT_CODE", _accntCode)
                .AddWithValue("@PERIOD", _period.DBValue)
                .AddWithValue("@TRANS_DATE", _transDate.DBValue)
                .AddWithValue("@JRNAL_NO", _jrnalNo)
                .AddWithValue("@JRNAL_LINE", _jrnalLine)
                ' The signs are flipped for storage: a debit of 100 (SAmount 100) is sent as -100
                ' and a credit of 100 as 100. OTHER_AMT is sent the same way.
                .AddWithValue("@AMOUNT", -1 * SAmount)
                .AddWithValue("@D_C", _dc)
                .AddWithValue("@ALLOC_REF", _allocRef)
                .AddWithValue("@ALLOC_DATE", _allocDate.DBValue)
                .AddWithValue("@ALLOC_PERIOD", _allocPeriod.DBValue)
                .AddWithValue("@ALLOCATION", _allocation)
                .AddWithValue("@JRNAL_TYPE", _jrnalType)
                .AddWithValue("@JRNAL_SRCE", _jrnalSrce)
                .AddWithValue("@TREFERENCE", _treference)
                .AddWithValue("@DESCRIPTN", _descriptn)
                .AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
                .AddWithValue("@ENTRY_PRD", _entryPrd)
                .AddWithValue("@DUE_DATE", _dueDate.DBValue)
                .AddWithValue("@ASSET_IND", _assetInd)
                .AddWithValue("@ASSET_CODE", _assetCode)
                .AddWithValue("@ASSET_SUB", _assetSub)
                .AddWithValue("@CONV_CODE", _convCode)
                .AddWithValue("@CONV_RATE", _convRate)
                .AddWithValue("@OTHER_AMT", -1 * SOtherAmt)
                .AddWithValue("@OTHER_DP", _otherDp)
                .AddWithValue("@CLEARDOWN", _cleardown)
                .AddWithValue("@REVERSAL", _reversal)
                .AddWithValue("@LOSS_GAIN", _lossGain)
                .AddWithValue("@ROUGH_FLAG", _roughFlag)
                .AddWithValue("@IN_USE_FLAG", _inUseFlag)
                For i As Integer = 0 To 9
                    .AddWithValue("@ANAL_T" & i, _analT(i))
                Next
                .AddWithValue("@POSTING_DATE", _postingDate)
                .AddWithValue("@ALLOC_IN_PROGRESS", _allocInProgress)
                .AddWithValue("@HOLD_REF", _holdRef)
                .AddWithValue("@HOLD_OP_ID", _holdOpId)
            End With
            cm.ExecuteNonQuery()
        End Using
        ' The _EXT row carries the same account, period, date, journal and line values as the main
        ' row on the same connection.
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_TEMPLDG{0}_EXT_Insert", user)
            With cm.Parameters
                .AddWithValue("@ACCNT_CODE", _accntCode)
                .AddWithValue("@PERIOD", _period.DBValue)
                .AddWithValue("@TRANS_DATE", _transDate.DBValue)
                .AddWithValue("@JRNAL_NO", _jrnalNo)
                .AddWithValue("@JRNAL_LINE", _jrnalLine)
                .AddWithValue("@REPORT_RATE", _reportRate)
                .AddWithValue("@REPORT_OPERATOR", _reportOperator)
                .AddWithValue("@REPORT_AMT", _reportAmt)
                .AddWithValue("@MEMO_AMT", _memoAmt)
                .AddWithValue("@CV4_AMT", _cv4Amt)
                .AddWithValue("@CV4_CONV_RATE", _cv4ConvRate)
                .AddWithValue("@CV4_OPERATOR", _cv4Operator)
                .AddWithValue("@CV4_DP", _cv4Dp)
                .AddWithValue("@CV5_CONV_CODE", _cv5ConvCode)
                .AddWithValue("@CV5_AMT", _cv5Amt)
                .AddWithValue("@CV5_CONV_RATE", _cv5ConvRate)
                .AddWithValue("@CV5_OPERATOR", _cv5Operator)
                .AddWithValue("@CV5_DP", _cv5Dp)
                .AddWithValue("@SPLIT_ORIG_LINE", _splitOrigLine)
                .AddWithValue("@VCHR_NUM", _vchrNum)
                .AddWithValue("@ALLOC_ID", _allocId)
                For i As Integer = 1 To 4
                    .AddWithValue("@DOC_" & i & "_DATETIME", _docDatetime(i).DBValue)
                    .AddWithValue("@DOC_NUM_PREF_" & i, _docNumPref(i))
                Next
                .AddWithValue("@DOC_NUMBER_1", _docNumber1.Int)
                .AddWithValue("@DOC_NUMBER_2", _docNumber2.Int)
                .AddWithValue("@DOC_NUMBER_3", _docNumber3.Int)
                .AddWithValue("@DOC_NUMBER_4", _docNumber4.Int)
                For i As Integer = 0 To 4
                    .AddWithValue("@EXT_DESC" & i, _extDesc(i))
                Next
                .AddWithValue("@EXT_DATE0", _extDate0.DBValue)
                .AddWithValue("@EXT_DATE1", _extDate1.DBValue)
                .AddWithValue("@EXT_DATE2", _extDate2.DBValue)
                .AddWithValue("@EXT_DATE3", _extDate3.DBValue)
                .AddWithValue("@EXT_DATE4", _extDate4.DBValue)
                ' Both timestamps are set to Now every time the line is staged, including when
                ' Update re-stages a changed line.
                .AddWithValue("@LAST_CHANGE_DATETIME", Now)
                .AddWithValue("@ORIGINATED_DATETIME", Now)
            End With
            cm.ExecuteNonQuery()
        End Using
        ' The line counts as stored once both rows are staged.
        MarkOld()
    End Sub

    ''' <summary>A changed line is staged like a new one and replaces the stored row when the
    ''' journal is committed.</summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As J)
        ' Unchanged lines are not staged.
        If IsDirty Then Insert(cn, parent)
    End Sub

    ''' <summary>Removes the stored row and its _EXT row of a line taken out of the journal.</summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection, ByVal parent As J)
        ' A new line has no stored row to remove.
        If IsNew Then Return
        ' Ledger "A" maps to the "L" table, and "]" is doubled to stay inside the bracketed name.
        ' Ledger A in entity XYZ gives [SALFLDGXYZ] and [SALFLDGXYZ_EXT].
        Dim table As String = "[SA" & parent._LDG.Replace("A", "L").Replace("]", "]]") & "FLDG" & parent._DTB.Replace("]", "]]")
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = "DELETE FROM " & table & "] WHERE JRNAL_NO=@JRNAL_NO AND JRNAL_LINE=@JRNAL_LINE" & vbNewLine & _
                             "DELETE FROM " & table & "_EXT] WHERE JRNAL_NO=@JRNAL_NO AND JRNAL_LINE=@JRNAL_LINE"
            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            cm.ExecuteNonQuery()
        End Using
        ' Marked new again, so if the line is saved later it is inserted rather than updated.
        MarkNew()
    End Sub
#End Region
End Class
End Namespace
