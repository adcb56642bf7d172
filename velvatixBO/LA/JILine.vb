' Holds one journal import line as a CSLA child business object. It is filled from a DataRow or an
' XML element, kept to one debit/credit sign convention by Normalize_DC and ReverseMe, and checked
' by the rules that AddBusinessRules registers. Most string setters turn Nothing into an empty
' string and raise PropertyHasChanged only when the value differs, which makes CSLA re-run the
' rules registered for that property name. Insert and Update write the line through two stored
' procedures named after the current user, drawing on the private fields and the signed S*
' amounts. ToXMLRow and GetVariable expose the same fields to XML output and to an expression
' evaluator.
Imports CSLA
Imports CSLA.Validation
Imports System.Xml.Linq
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace LA
<Serializable()> _
Partial Public Class JILine
    Inherits BusinessBase(Of JILine)
    Implements Helper.IXML
    Implements ICurrencyConvertable
    Implements Helper.iVariableBag
    Public _Touched As Boolean 'a flag to indicator if the line has been touched by anything
    ''' <summary>
    ''' Set by both Fetch overloads from the IMPORT_KEY column or attribute, trimmed. It is a public
    ''' field, so assigning it raises no change event and runs no rule.
    ''' </summary>
    Public _importkey As String
    Public _isImportBaseAmount As Boolean


    'Before Change the order of the following declaration, study "To Insert" method carefully. Make sure the order of those declaraion matches with the order of interm table structure
    'Party 0
    Friend _accntCode As String

    'Party A
    Friend _period As SmartPeriod
    Friend _transDate As SmartDate
    ''' <summary>
    ''' Line number within the journal. GetIdValue returns it as the CSLA identity. The main insert
    ''' sends it padded to eight digits through JrnalLine, while the extension insert sends the
    ''' plain integer.
    ''' </summary>
    Friend _jrnalLine As Integer
    ''' <summary>
    ''' Base amount. The stored sign is set by Normalize_DC and ReverseMe. The Amount property shows
    ''' it without a sign, and SAmount, Debit and Credit derive their signs from D_C.
    ''' </summary>
    Private _amount As SmartFloat
    ''' <summary>
    ''' Debit/credit letter, "D" or "C" once Normalize_DC has run. AddInsertParameters fills it from
    ''' the sign of SAmount if it is still empty at insert time.
    ''' </summary>
    Private _dc As String
    ''' <summary>
    ''' The XML Fetch sets this only when the attribute is exactly one character matching ^[0-9,W]$.
    ''' Otherwise it keeps its existing value.
    ''' </summary>
    Private _allocation As String

    'Party B
    Private _jrnalType As String
    ''' <summary>
    ''' Both Fetch overloads overwrite this with the current user code, whatever the source row or
    ''' element holds.
    ''' </summary>
    Friend _jrnalSrce As String
    ''' <summary>
    ''' Leading spaces are kept. Only trailing spaces are trimmed on fetch, on read through
    ''' Treference and on insert.
    ''' </summary>
    Friend _treference As String

    'Party C
    Private _descriptn As String
    ''' <summary>
    ''' Both Fetch overloads set the entry date and period to today and the current period.
    ''' AddInsertParameters recomputes both at insert time instead of sending these fields, while
    ''' ToXMLRow writes these stored values.
    ''' </summary>
    Private _entryDate As SmartDate
    Private _entryPrd As SmartPeriod
    Private _dueDate As SmartDate
    ''' <summary>
    ''' Neither Fetch fills the allocation reference, date or period. AddInsertParameters sends them
    ''' as they stand, the period converted with toSunPeriod.
    ''' </summary>
    Private _allocRef As Integer
    Public _allocDate As SmartDate
    Public _allocPeriod As SmartPeriod
    Private _assetInd As String
    Friend _assetCode As String
    Private _assetSub As String
    'Party D
    Friend _convCode As String
    ''' <summary>
    ''' Reset to the converter's default rate every time ConvCode is assigned. The XML Fetch reads
    ''' it directly from the ConvRate attribute; the DataRow Fetch does not touch it.
    ''' </summary>
    Private _convRate As Decimal
    ''' <summary>
    ''' Amount in the conversion currency. When it is non-zero, its sign alone decides D_C in
    ''' Normalize_DC, and the base amount is forced to the same sign.
    ''' </summary>
    Private _otherAmt As SmartFloat
    Private _otherDp As String
    ''' <summary>
    ''' Recomputed in every AddInsertParameters call from the parent's status: "Y" when the parent
    ''' is set to post rough, otherwise empty.
    ''' </summary>
    Private _roughFlag As String

    'Party E
    Friend _analT0 As String
    Friend _analT1 As String
    Friend _analT2 As String
    Friend _analT3 As String
    Friend _analT4 As String
    Friend _analT5 As String
    Friend _analT6 As String
    Friend _analT7 As String
    Friend _analT8 As String
    Friend _analT9 As String

    'Party F
    Friend _postingDate As SmartDate
    Friend _holdRef As Integer
    Private _holdOpId As String
    Private _updateBudget As Boolean
    ''' <summary>
    ''' Converter cached by GetCurrencyConverter. It is reused until the trimmed conversion code no
    ''' longer matches the converter's own code.
    ''' </summary>
    Private _converter As ICurrencyConverter

    Private _extDescriptn1 As String
    Private _extDescriptn2 As String
    Private _extDescriptn3 As String
    Private _extDescriptn4 As String
    Private _extDescriptn5 As String
    Private _extDescriptn6 As String

    ''' <summary>
    ''' Plain holders set by callers through SourceAmount and RatioValue. No rule, fetch or insert
    ''' in this class reads them.
    ''' </summary>
    Private _sourceAmount As Decimal
    Private _ratioValue As Decimal
    Friend _ratioFilter As String
    Private _allocationOption As String
    Friend _relativePeriod As String
    Friend _relativeTransDate As String
    ''' <summary>
    ''' When True, each custom validator in this class returns True at once. CheckRules sets it back
    ''' to False. The CommonRules checks registered by AddSharedCommonRules do not look at it.
    ''' </summary>
    Private _suppressValidation As Boolean

    'Added since 20081219
    'Party G
    Friend _reportRate As Decimal
    Friend _reportOperator As String
    Private _reportAmt As SmartFloat
    Public _isImportReportAmt As Boolean
    Private _memoAmt As SmartFloat
    ''' <summary>
    ''' The fourth and fifth conversion amounts are flipped by ReverseMe and signed from D_C by
    ''' SCv4Amt and SCv5Amt. Normalize_DC ignores them when choosing the letter.
    ''' </summary>
    Private _cv4Amt As SmartFloat
    Private _cv4ConvRate As Decimal
    Private _cv4Operator As String
    Private _cv4Dp As String
    Private _cv5ConvCode As String
    Private _cv5Amt As SmartFloat
    Private _cv5ConvRate As Decimal
    Private _cv5Operator As String
    Private _cv5Dp As String
    Private _splitOrigLine As Integer
    ''' <summary>
    ''' Besides VchrNum, Fill_TCode writes here for any category other than T0 to T9.
    ''' </summary>
    Private _vchrNum As String
    Private _allocId As String
    ''' <summary>
    ''' Only the XML Fetch fills the four document datetimes. The extension insert sends them
    ''' through DBValueTime rather than DBValue.
    ''' </summary>
    Private _doc1Datetime As SmartDate
    Private _doc2Datetime As SmartDate
    Private _doc3Datetime As SmartDate
    Private _doc4Datetime As SmartDate
    Private _docNumPref1 As String
    Private _docNumPref2 As String
    Private _docNumPref3 As String
    Private _docNumPref4 As String
    ''' <summary>
    ''' The document numbers are parsed with ToInteger from the source, defaulting to "0" when
    ''' missing. They are sent as integers by the extension insert.
    ''' </summary>
    Friend _docNumber1 As SmartInt32
    Friend _docNumber2 As SmartInt32
    Friend _docNumber3 As SmartInt32
    Friend _docNumber4 As SmartInt32
    Private _extDesc0 As String
    Private _extDesc1 As String
    Private _extDesc2 As String
    Private _extDesc3 As String
    Private _extDesc4 As String
    Friend _extDate0 As SmartDate
    Friend _extDate1 As SmartDate
    Friend _extDate2 As SmartDate
    Friend _extDate3 As SmartDate
    Friend _extDate4 As SmartDate

    ''' <summary>
    ''' AddInsertExtParameters sends Now for both change and origin timestamps instead of these
    ''' fields.
    ''' </summary>
    Private _lastChangeDatetime As SmartDate
    Private _originatedDatetime As SmartDate

#Region "Properties"

    ''' <summary>
    ''' Gets Account Code of the Journal Import Line
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' The comparison uses the trimmed value, but the untrimmed value is stored. With the
            ' field "AB", assigning "AB " raises no change. With the field "AB ", assigning "AB "
            ' stores it again and raises a change, since "AB" differs from "AB ".
            If Not _accntCode = value.Trim Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets Account Info of the Journal Import Line. It is readonly
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AccntInfo() As CAInfo
        ' Looked up on every call and not cached, so it always reflects the current account code.
        ' Validators and GetVariable call it repeatedly.
        Return CAInfoList.GetCAInfo(_accntCode)
    End Function

    ''' <summary>
    ''' Gets or Sets Period of the Journal Import Line in yyyy-ppp format
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Period() As String
        Get
            Return _period.ToString("yyyy-ppp")
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _period.Equals(value) Then
                ' The text is parsed into a new SmartPeriod rather than assigned to the existing
                ' one. TransDate, by contrast, sets Text on its existing SmartDate.
                _period = SmartPeriod.StringToPeriod(value)
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Tranaction Date in yyyymmdd string format
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransDate() As String
        Get
            ' Returns the database form of the date converted to a string, not the text that was
            ' assigned. DueDate, by contrast, returns Text.
            Return _transDate.DBValue.ToString
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _transDate.Equals(value) Then
                _transDate.Text = value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    Public ReadOnly Property JrnalLine() As String
        Get
            Return _jrnalLine.ToString("00000000")
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets Amount
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Amount() As String
        Get
            ' Always non-negative because of Math.Abs; the sign lives in D_C. Use SAmount, Debit
            ' or Credit when a signed value is needed.
            Return Math.Abs(_amount.Float).ToFinancialAmountStr
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _amount.Equals(value) Then
                _amount.Text = value
                ' The text is parsed first, then rounded with RoundBA. The stored float therefore
                ' already carries base-amount rounding when the change event triggers the rules.
                _amount.Float = _amount.Float.RoundBA

                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets D_C which is either "D" for debit or "C" for credit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property D_C() As String
        Get
            Return _dc
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' The change test runs on the raw input before the letter replacements below. So an
            ' input that maps to the current letter still passes this test, gets stored and raises
            ' a change.
            If Not _dc.Equals(Nz(value, String.Empty)) Then
                'Sys D for NL Locale
                value = System.Text.RegularExpressions. _
                        Regex.Replace(value, "N|Ä", "D", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                'sys C for Nl locale
                value = System.Text.RegularExpressions. _
                        Regex.Replace(value, "Ñ", "C", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' Traced: "ñ " becomes "C " after the replacements, then "C" after ToUpper and
                ' Trim. "n" and "Ä" both become "D". Anything else is kept upper-cased, and the
                ' ^[DC]$ rule then rejects it.
                _dc = value.ToUpper.Trim()
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Allocation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Allocation() As String
        Get
            Return _allocation
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _allocation.Equals(value) Then
                _allocation = value
                PropertyHasChanged("Allocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Journal Type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Like AccntCode, the comparison is against the trimmed input, but the untrimmed value
            ' is what gets stored.
            If Not _jrnalType.Equals(value.Trim) Then
                _jrnalType = value
                PropertyHasChanged("JrnalType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns JDInfo object of Journal Type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJrnalTypeInfo() As JDInfo
        ' Looked up on every call. The validators, NeedT and GetCurrencyConverter all depend on
        ' this lookup for the current journal type.
        Return JDInfoList.GetJDInfo(_jrnalType)
    End Function

    ''' <summary>
    ''' Gets or sets Journal Source
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _jrnalSrce.Equals(value) Then
                _jrnalSrce = value
                PropertyHasChanged("JrnalSrce")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Transaction Reference
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Treference() As String
        Get
            Return _treference.TrimEnd
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Only a new line accepts a reference change. On a line already marked old, the
            ' assignment is dropped silently and no event is raised.
            If Not _treference.Equals(value) AndAlso IsNew Then
                _treference = value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Description
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Due Date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal value As String)
            ' Uses Nz instead of the Nothing test the other setters use. An absent value still
            ' ends up as an empty string before the comparison.
            value = Nz(value, String.Empty)
            If Not _dueDate.Equals(value) Then
                _dueDate.Text = value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Asset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AssetInd() As String
        Get
            Return _assetInd
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _assetInd.Equals(value) Then
                _assetInd = value
                PropertyHasChanged("AssetInd")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Asset Code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Asset Sub
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _assetSub.Equals(value) Then
                _assetSub = value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property

    Public Function GetCurrencyConverter() As ICurrencyConverter
        ' When the journal type does not convert currencies, a fresh EmptyConverter for the
        ' current code is returned each time. The cached converter is left untouched.
        If Not GetJrnalTypeInfo.Conversion Then Return New EmptyConverter(_convCode)
        ' The converter is rebuilt only when none is cached or when the trimmed codes differ. "EUR
        ' " and "EUR" therefore reuse the same cached converter.
        If _converter Is Nothing OrElse Not _convCode.Trim = _converter.CurrencyCode.Trim Then
            ' Passes the line itself, so the converter list can use the line's own data when
            ' building the converter.
            _converter = CNInfoList.GetConverter(_convCode, Me)
        End If
        Return _converter
    End Function

    ''' <summary>
    ''' Gets or sets Conversion Code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            ' Unlike the other setters, this one always resets the rate to the converter default
            ' and raises change events for both ConvCode and ConvRate, even when the code is
            ' unchanged. Assigning ConvRate after ConvCode keeps a custom rate; the reverse order
            ' loses it.
            _convCode = Nz(value, String.Empty)
            _convRate = GetCurrencyConverter.DefaultRate
            PropertyHasChanged("ConvCode")
            PropertyHasChanged("ConvRate")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Conversion Rate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal value As Decimal)
            ' Changing the rate fires the ConvRate rules, including RateToleranceValidator,
            ' against the current converter default.
            If Not _convRate.Equals(value) Then
                _convRate = value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Other Amount
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtherAmt() As String
        Get
            ' Shown without a sign and formatted according to the current conversion code, so
            ' changing ConvCode can change the text shown for the same stored amount.
            Return ToOtherAmountString(Math.Abs(_otherAmt.Float), _convCode)
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _otherAmt.Equals(value) Then
                _otherAmt.Text = value
                ' RoundOA uses whatever conversion code is in place at that moment. The XML Fetch
                ' therefore reads ConvCode before assigning OtherAmt, so the imported code governs
                ' the rounding.
                _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                PropertyHasChanged("OtherAmt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal value As String)
            ' The AnalT0 to AnalT9 setters all follow this pattern. A real change raises
            ' PropertyHasChanged with the property name, which runs the TValidator rule registered
            ' for that slot.
            If value Is Nothing Then value = String.Empty
            If Not _analT0.Equals(value) Then
                _analT0 = value
                PropertyHasChanged("AnalT0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T1
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT1() As String
        Get
            Return _analT1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT1.Equals(value) Then
                _analT1 = value
                PropertyHasChanged("AnalT1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T2
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT2() As String
        Get
            Return _analT2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT2.Equals(value) Then
                _analT2 = value
                PropertyHasChanged("AnalT2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T3
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT3() As String
        Get
            Return _analT3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT3.Equals(value) Then
                _analT3 = value
                PropertyHasChanged("AnalT3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T4
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT4() As String
        Get
            Return _analT4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT4.Equals(value) Then
                _analT4 = value
                PropertyHasChanged("AnalT4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T5
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT5() As String
        Get
            Return _analT5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT5.Equals(value) Then
                _analT5 = value
                PropertyHasChanged("AnalT5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T6
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT6() As String
        Get
            Return _analT6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT6.Equals(value) Then
                _analT6 = value
                PropertyHasChanged("AnalT6")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T7
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT7() As String
        Get
            Return _analT7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT7.Equals(value) Then
                _analT7 = value
                PropertyHasChanged("AnalT7")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T8
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT8() As String
        Get
            Return _analT8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT8.Equals(value) Then
                _analT8 = value
                PropertyHasChanged("AnalT8")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Analysis Code: T9
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AnalT9() As String
        Get
            Return _analT9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT9.Equals(value) Then
                _analT9 = value
                PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property
#End Region

    Protected Overrides Function GetIdValue() As Object
        ' The line number alone serves as the CSLA identity value, so it must be assigned before
        ' lines are compared or tracked by id.
        Return _jrnalLine
    End Function

    Public Function GetJISignature() As String
        ' The signature is just the account code. Lines with the same account share one signature,
        ' whatever their amounts or analysis codes.
        Return _accntCode
    End Function

    Public ReadOnly Property Debit() As Decimal
        Get
            ' Reads the stored float without taking its absolute value. After Normalize_DC a
            ' credit line holds a negative amount, so stored -50 with "C" gives Credit = -50 and
            ' Debit = 0.
            Return CDec(IIf(_dc.Trim.ToUpper = "D", _amount.Float, 0))
        End Get
    End Property

    Public ReadOnly Property Credit() As Decimal
        Get
            Return CDec(IIf(_dc.Trim.ToUpper = "C", _amount.Float, 0))
        End Get
    End Property

    Public Property ExtDescriptn1() As String
        Get
            Return _extDescriptn1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' The six ExtDescriptn setters share one pattern: Nothing becomes empty, and an event
            ' is raised only on a real change. Both Fetch overloads trim these values.
            If Not _extDescriptn1.Equals(value) Then
                _extDescriptn1 = value
                PropertyHasChanged("ExtDescriptn1")
            End If
        End Set
    End Property

    Public Property ExtDescriptn2() As String
        Get
            Return _extDescriptn2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn2.Equals(value) Then
                _extDescriptn2 = value
                PropertyHasChanged("ExtDescriptn2")
            End If
        End Set
    End Property

    Public Property ExtDescriptn3() As String
        Get
            Return _extDescriptn3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn3.Equals(value) Then
                _extDescriptn3 = value
                PropertyHasChanged("ExtDescriptn3")
            End If
        End Set
    End Property
    Public Property ExtDescriptn4() As String
        Get
            Return _extDescriptn4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn4.Equals(value) Then
                _extDescriptn4 = value
                PropertyHasChanged("ExtDescriptn4")
            End If
        End Set
    End Property
    Public Property ExtDescriptn5() As String
        Get
            Return _extDescriptn5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn5.Equals(value) Then
                _extDescriptn5 = value
                PropertyHasChanged("ExtDescriptn5")
            End If
        End Set
    End Property
    Public Property ExtDescriptn6() As String
        Get
            Return _extDescriptn6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn6.Equals(value) Then
                _extDescriptn6 = value
                PropertyHasChanged("ExtDescriptn6")
            End If
        End Set
    End Property

    Public Function IsZero() As Boolean
        ' Checks the signed base, other, report and memo amounts. All four must be zero; the
        ' fourth and fifth conversion amounts are not part of the test.
        Return SAmount = 0 AndAlso SOtherAmt = 0 AndAlso _
               SReportAmt = 0 AndAlso SMemoAmt = 0
    End Function

    Friend Sub SetAsNew()
        ' Exposes MarkNew to the assembly, so the next Insert writes this line even if it was
        ' saved before, provided it is dirty.
        MarkNew()
    End Sub

    Public Function CloneLine() As JILine
        ' The CSLA Clone copies the object with its field values. The copy is then marked new and
        ' as a child, so the parent's next save inserts it.
        Dim oJILine As JILine = MyBase.Clone
        oJILine.MarkNew()
        oJILine.MarkAsChild()
        ' Requires Parent to be a JI; the cast throws otherwise. The clone is added to the
        ' parent's lines before ApplyEdit is called on it.
        CType(Me.Parent, JI).AddLine(oJILine)
        oJILine.ApplyEdit()
        Return oJILine
    End Function


    ''' <summary>
    ''' The sign comes from D_C, not from the stored value: "D" gives +|x| and "C" gives -|x|, while
    ''' any other letter returns the stored float unchanged. For example, stored 120 with D_C "C"
    ''' yields -120. SAmount, SMemoAmt, SCv4Amt, SCv5Amt and SReportAmt follow the same rule.
    ''' </summary>
    Public ReadOnly Property SOtherAmt() As Decimal 'Signed OtherAmount
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_otherAmt.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_otherAmt.Float)
            Else
                Return _otherAmt.Float
            End If
        End Get
    End Property

    Public ReadOnly Property SAmount() As Decimal
        Get
            ' The insert negates this value, and GetVariable exposes it under BA, AMT and AMOUNT.
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_amount.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_amount.Float)
            Else
                Return _amount.Float
            End If
        End Get
    End Property

    Public ReadOnly Property SMemoAmt() As Decimal
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_memoAmt.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_memoAmt.Float)
            Else
                Return _memoAmt.Float
            End If
        End Get
    End Property
    Public ReadOnly Property SCv4Amt() As Decimal
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_cv4Amt.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_cv4Amt.Float)
            Else
                Return _cv4Amt.Float
            End If
        End Get
    End Property
    Public ReadOnly Property SCv5Amt() As Decimal
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_cv5Amt.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_cv5Amt.Float)
            Else
                Return _cv5Amt.Float
            End If
        End Get
    End Property

    Public Function SPeriod() As SmartPeriod
        Return _period
    End Function

    Public Function SunPeriod() As Integer
        Return _period.toSunPeriod
    End Function

    Public Function SDate() As SmartDate
        Return _transDate
    End Function

    Public Function NeedT(ByVal TCategory As String) As Boolean
        ' Categories unknown to the category list are never required, and the account is not
        ' consulted for them.
        If Not NDInfoList.ContainsCode(TCategory) Then Return False

        ' The account setting decides first: 1 means required and 0 means not required. Any other
        ' value defers to the journal type's setting for the same category.
        Select Case AccntInfo.NeedT(TCategory)
            Case 1
                Return True
            Case 0
                Return False
            Case Else
                Return GetJrnalTypeInfo.NeedT(TCategory)
        End Select
    End Function

    Friend Sub Fill_TCode(ByVal Category As String, ByVal value As String)
        ' Writes the fields directly, so no change event fires and no rule runs. A category
        ' outside "T0".."T9", including an empty one, goes to the voucher number instead.
        Select Case Category
            Case "T0"
                _analT0 = Nz(value, String.Empty)
            Case "T1"
                _analT1 = Nz(value, String.Empty)
            Case "T2"
                _analT2 = Nz(value, String.Empty)
            Case "T3"
                _analT3 = Nz(value, String.Empty)
            Case "T4"
                _analT4 = Nz(value, String.Empty)
            Case "T5"
                _analT5 = Nz(value, String.Empty)
            Case "T6"
                _analT6 = Nz(value, String.Empty)
            Case "T7"
                _analT7 = Nz(value, String.Empty)
            Case "T8"
                _analT8 = Nz(value, String.Empty)
            Case "T9"
                _analT9 = Nz(value, String.Empty)
            Case Else
                _vchrNum = Nz(value, String.Empty)
        End Select
    End Sub

    Friend Sub CheckRules()
        ' Returns early when the line is already invalid, so only lines without broken rules are
        ' re-checked. A line that fails once keeps its broken rules until something else clears
        ' them.
        If Not IsValid Then Return
        ' Clearing the flag makes the custom validators really run for the properties listed
        ' below, in this order.
        _suppressValidation = False
        ValidationRules.CheckRules("JrnalType")
        ValidationRules.CheckRules("D_C")
        ValidationRules.CheckRules("AssetInd")
        ValidationRules.CheckRules("Period")
        ValidationRules.CheckRules("TransDate")
        ValidationRules.CheckRules("AccntCode")
        ValidationRules.CheckRules("AssetCode")
        ValidationRules.CheckRules("ConvCode")
        ValidationRules.CheckRules("ConvRate")
        ValidationRules.CheckRules("OtherAmt")
        ValidationRules.CheckRules("AnalT0")
        ValidationRules.CheckRules("AnalT1")
        ValidationRules.CheckRules("AnalT2")
        ValidationRules.CheckRules("AnalT3")
        ValidationRules.CheckRules("AnalT4")
        ValidationRules.CheckRules("AnalT5")
        ValidationRules.CheckRules("AnalT6")
        ValidationRules.CheckRules("AnalT7")
        ValidationRules.CheckRules("AnalT8")
        ValidationRules.CheckRules("AnalT9")
    End Sub

    Private Shared Function OtherAmtValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            ' When validation is suppressed the rule passes. Otherwise a zero other amount never
            ' needs a code, while any non-zero other amount with an empty code fails.
            If ._suppressValidation Then Return True

            'No CVT code against Other Amount(Conversion Code)
            If Not ._otherAmt.Float = 0 AndAlso String.IsNullOrEmpty(._convCode) Then
                e.Description = Helper.SatResourceProxy.ResStr("Missing conversion code")
                Return False
            End If
        End With


        Return True
    End Function

    Private Shared Function isMCAccount(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            ' Journal type "SYSTM" passes in any letter case here. JTypeValidator compares it
            ' case-sensitively instead.
            If .JrnalType.Equals("SYSTM", StringComparison.OrdinalIgnoreCase) Then Return True

            ' Fails only when the account is under conversion control and the journal type does
            ' not convert. Every other combination passes.
            If Not .AccntInfo.ConvCntrl = True OrElse _
                    .GetJrnalTypeInfo.Conversion Then Return True

            e.Description = String.Format(Helper.SatResourceProxy.ResStr("MC_ACC_NOT_MC_JD"), .AccntInfo.Code, ._jrnalType)
            Return False
        End With
    End Function

    Private Shared Function AssetValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True
            ' Uses And rather than AndAlso, so the journal type lookup and the empty-code test are
            ' both evaluated. The asset list is consulted only when both are true.
            If .GetJrnalTypeInfo.AssetEntry And Not String.IsNullOrEmpty(._assetCode) Then
                Return BO.FA.ARInfoList.ContainsCode(Target, e)
            End If
            Return True
        End With
    End Function

    Private Shared Function AccountValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            ' An empty account code fails with its own message. Any other code must pass the
            ' live-code check of the account list.
            If String.IsNullOrEmpty(._accntCode) Then
                e.Description = Helper.SatResourceProxy.ResStr("Account code required")
                Return False
            Else
                Return CAInfoList.ContainsLiveCode(Target, e)
            End If
        End With
    End Function

    Private Shared Function TValidator(Of T As JILine, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            ' The AnalRuleArg registered for the slot supplies the category, such as "T3" for
            ' AnalT3.
            Dim TCategory As String = e.AnalysisCategory

            ' A slot the line does not need, per NeedT, passes even if it holds a value.
            If Not Target.NeedT(TCategory) Then Return True

            Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

            ' Categories flagged as not validated accept any value. All others must be a live code
            ' in the analysis list.
            If NDInfoList.NonValidated(TCategory) Then Return True

            Return BO.CATMInfoList.ContainsLiveCode(Target, e)


        End With
    End Function

    Private Shared Function JTypeValidator(Of T As JILine)(ByVal Target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            'SYSTM is used to mark start/end of a batch, not a good Journal Type to be used for real life transaction
            If ._jrnalType = "SYSTM" Then Return True

            ' When the type's info does not suppress import, the journal type list's ContainsCode
            ' rule decides. Otherwise the line fails with the message below.
            If Not CType(Target, JILine).GetJrnalTypeInfo.SuppressJournalImport Then Return JDInfoList.ContainsCode(Target, e)

            e.Description = String.Format(Helper.SatResourceProxy.ResStr("Journal Type {0} cannot be used with Journal Import"), CType(Target, JILine)._jrnalType)
            Return False
        End With

    End Function

    Public Shared Function ConvCodeValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            ' Case-sensitive match on "SYSTM", unlike isMCAccount.
            If .JrnalType.Equals("SYSTM") Then Return True

            ' With no code, only a conversion-controlled account fails. A code given on a journal
            ' type that does not convert fails next.
            If String.IsNullOrEmpty(._convCode.Trim) Then
                If .AccntInfo.ConvCntrl Then
                    e.Description = String.Format(Helper.SatResourceProxy.ResStr("You must enter conversion code against account {0}"), ._accntCode)
                    Return False
                Else
                    Return True
                End If
            End If

            If Not .GetJrnalTypeInfo.Conversion Then
                e.Description = String.Format(Helper.SatResourceProxy.ResStr("Journal Type {0} is not multicurrency, but import data contains currency code {1}"), CType(Target, JILine).JrnalType, CType(Target, JILine).ConvCode)
                Return False
            End If

            ' Starts from an empty info for the code and hands it to ContainsCode. Its UseDaily
            ' flag is read afterwards to pick a converter source.
            Dim cn As CNInfo = CNInfo.EmptyCNInfo(._convCode)
            If Not CNInfoList.ContainsCode(._convCode.Trim, cn) Then
                ' For a code that is not found, the list's own ContainsCode rule supplies the
                ' result and its message.
                Return CNInfoList.ContainsCode(Target, e)
            End If
            Try
                ' Daily rates are looked up by transaction date; other codes are looked up by
                ' period. The converter itself is discarded; only whether it can be built matters.
                If cn.UseDaily Then
                    DCInfoList.GetConverter(._convCode, CType(Target, JILine).SDate, CType(Target, JILine).AccntCode)
                    Return True
                End If

                CVInfoList.GetConverter(._convCode, CType(Target, JILine).SPeriod, CType(Target, JILine).AccntCode)
                Return True
            Catch ex As Exception
                ' Any exception thrown while building a converter becomes the broken-rule text, so
                ' the user sees that message directly.
                e.Description = ex.Message
                Return False
            End Try
        End With
    End Function

    Public Shared Function RateToleranceValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, JILine)
            If ._suppressValidation Then Return True

            If Not CType(Target, JILine).GetJrnalTypeInfo.Conversion OrElse _
               CType(Target, JILine).JrnalType.Equals("SYSTM") Then Return True

            ' The tolerance is a percentage of the expected default rate. The rule is skipped when
            ' the tolerance is 0 or less, or when the entered rate is 0.
            Dim expectedRate As Decimal = .GetCurrencyConverter.DefaultRate
            Dim RateTolerance As Decimal = LDInfo.GetLDInfo().ConvTolerance

            If RateTolerance <= 0 Then Return True
            If .ConvRate = 0 Then Return True

            ' Example: expected 1.25, entered 1.30, tolerance 3 gives 0.05 × 100 / 1.25 = 4, which
            ' exceeds 3, so the rule fails. Entering 1.27 gives 1.6 and passes. An expected rate
            ' of 0 always passes, which also avoids dividing by zero.
            If expectedRate <> 0 AndAlso Math.Abs(.ConvRate - expectedRate) * 100 / expectedRate > RateTolerance Then
                e.Description = String.Format(Helper.SatResourceProxy.ResStr("RATE_OVER_TOLERANCE"), RateTolerance)
                Return False
            End If
            Return True
        End With
    End Function

    Private Sub AddSharedCustomRules()
        ' Most custom rules are registered at priority 1. In CSLA, once a priority-0 rule for a
        ' property is broken, the higher-priority rules for that property are not run, so for
        ' example JTypeValidator never sees an empty journal type.
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period", 1)
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate", 1)

        ValidationRules.AddRule(Of JILine)(AddressOf JTypeValidator(Of JILine), "JrnalType", 1)
        ' AccountValidator is registered at the default priority, so it runs alongside
        ' isMCAccount's lower-priority gate for AccntCode.
        ValidationRules.AddRule(AddressOf AccountValidator, "AccntCode")
        ValidationRules.AddRule(AddressOf isMCAccount, "AccntCode", 1)
        ValidationRules.AddRule(AddressOf AssetValidator, "AssetCode", 1)
        ValidationRules.AddRule(AddressOf ConvCodeValidator, "ConvCode", 1)
        ValidationRules.AddRule(AddressOf RateToleranceValidator, "ConvRate", 1)
        ValidationRules.AddRule(AddressOf OtherAmtValidator, "OtherAmt")
        ' One TValidator registration per slot. Each AnalRuleArg pairs a property name with its
        ' category.
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT0", "T0"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT1", "T1"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT2", "T2"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT3", "T3"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT4", "T4"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT5", "T5"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT6", "T6"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT7", "T7"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT8", "T8"))
        ValidationRules.AddRule(Of JILine, AnalRuleArg)(AddressOf TValidator(Of JILine, AnalRuleArg), New AnalRuleArg("AnalT9", "T9"))
    End Sub

    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "JrnalType", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "D_C", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TransDate", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Period", 0)
        ' D_C must be exactly one "D" or "C", so this rule rejects any other letter left by the
        ' D_C setter.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("D_C", "^[DC]$"), 0)
        ' AssetInd must be a single character from the class [I,D,V], or be empty or whitespace
        ' only.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("AssetInd", "^[I,D,V]$|^[\s]*$"), 0)
    End Sub

    Protected Overrides Sub AddBusinessRules()
        ' The common rules are added first, then the custom rules, then the base class rules.
        AddSharedCommonRules()

        AddSharedCustomRules()
        MyBase.AddBusinessRules()
    End Sub

    Friend Shared Function NewJILine(ByVal pLQ As LQ, ByVal pJrnalType As String) As JILine
        Dim oJI As New JILine(pLQ)
        ' Written to the field directly, so no change event and no JrnalType rule runs here. An
        ' empty argument leaves the type at its existing value.
        If Not String.IsNullOrEmpty(pJrnalType) Then oJI._jrnalType = pJrnalType
        Return oJI
    End Function

    Public Shared Function NewJILine(ByVal pJrnalType As String, Optional ByVal SuppressValidation As Boolean = False) As JILine
        Return New JILine(pJrnalType, SuppressValidation)
    End Function

    Public Shared Function NewJILine(ByVal pSJILine As SJILine) As JILine
        Return New JILine(pSJILine)
    End Function

    Friend Shared Function GetJILine(ByVal xele As XElement) As JILine
        Return New JILine(xele)
    End Function

    ''' <summary>
    ''' Passing SuppressValidation as True skips the final rule check in Fetch, leaving a later
    ''' CheckRules call to validate the line.
    ''' </summary>
    Friend Shared Function GetJILine(ByVal dr As DataRow, Optional ByVal SuppressValidation As Boolean = False) As JILine
        Return New JILine(dr, SuppressValidation)
    End Function

    Private Sub Fetch(ByVal dr As DataRow, Optional ByVal SuppressValidation As Boolean = False)
        Try
            ' Each column name must exist in the row, otherwise the indexer throws, the error is
            ' logged and rethrown.
            _importkey = DNz(dr("IMPORT_KEY"), String.Empty).Trim
            _jrnalType = DNz(dr("JrnalType"), String.Empty).Trim
            _treference = DNz(dr("Treference"), String.Empty).TrimEnd
            _period.Text = DNz(dr("Period"), String.Empty).Trim
            _transDate.Text = DNz(dr("TransDate"), String.Empty).Trim
            _descriptn = DNz(dr("Descriptn"), String.Empty).TrimEnd
            _accntCode = DNz(dr("AccntCode"), String.Empty).Trim
            _dueDate.Text = DNz(dr("DueDate"), String.Empty).Trim
            _assetCode = DNz(dr("AssetCode"), String.Empty).Trim
            _assetInd = DNz(dr("AssetInd"), String.Empty).Trim
            _assetSub = DNz(dr("AssetSub"), String.Empty).Trim
            _convCode = DNz(dr("ConvCode"), String.Empty).Trim
            ' Amounts are assigned through Text, not through the Amount and OtherAmt setters, so
            ' RoundBA and RoundOA are not applied here, unlike in the XML Fetch.
            _otherAmt.Text = Nz(DNz(dr("OtherAmt"), CStr(0)).Trim, CStr(0))
            _amount.Text = Nz(DNz(dr("Amount"), CStr(0)).Trim, CStr(0))

            ' The source letter is kept aside before Normalize_DC overwrites D_C from the signs of
            ' the amounts.
            Dim sDC As String = DNz(dr("D_C"), String.Empty).Trim
            'even if sDC is given, it might not what is expected. For example, 30 is expected but -30 is given
            'no need to test if Conv Code is empty/null. We test for Exception Cases. When things work as they supposed to, 
            'we not obliged to test conversion code, no CV account JE with import data with D_C as null/missing

            'code in smarter rules : if conv code is not given, use the D_C no matter what sign is there

            Normalize_DC()

            ' The pattern is not anchored, so any value containing D, C or R (or a comma)
            ' qualifies. Traced: Amount 30, OtherAmt 0, source "C". Normalizing gives "D", which
            ' differs from "C", so ReverseMe makes the amount -30 and D_C becomes "C". A source
            ' "R" never equals the normalized letter, so it always reverses.
            If Not String.IsNullOrEmpty(sDC) AndAlso sDC.MatchesRegExp("[D,C,R,d,c,r]", True) Then
                If Not sDC.Equals(_dc, StringComparison.OrdinalIgnoreCase) Then
                    ReverseMe()
                End If
            End If

            ' Source, entry date and entry period are set from the current user and today,
            ' whatever the row holds.
            _jrnalSrce = Context.velvatixContext.CurrentUserCode
            _entryDate.Text = Date.Today.ToSunDate
            _entryPrd = SmartPeriod.CurrentPeriod

            _analT0 = DNz(dr("AnalT0"), String.Empty).Trim
            _analT1 = DNz(dr("AnalT1"), String.Empty).Trim
            _analT2 = DNz(dr("AnalT2"), String.Empty).Trim
            _analT3 = DNz(dr("AnalT3"), String.Empty).Trim
            _analT4 = DNz(dr("AnalT4"), String.Empty).Trim
            _analT5 = DNz(dr("AnalT5"), String.Empty).Trim
            _analT6 = DNz(dr("AnalT6"), String.Empty).Trim
            _analT7 = DNz(dr("AnalT7"), String.Empty).Trim
            _analT8 = DNz(dr("AnalT8"), String.Empty).Trim
            _analT9 = DNz(dr("AnalT9"), String.Empty).Trim

            _extDescriptn1 = DNz(dr("ExtDescriptn1"), String.Empty).Trim
            _extDescriptn2 = DNz(dr("ExtDescriptn2"), String.Empty).Trim
            _extDescriptn3 = DNz(dr("ExtDescriptn3"), String.Empty).Trim
            _extDescriptn4 = DNz(dr("ExtDescriptn4"), String.Empty).Trim
            _extDescriptn5 = DNz(dr("ExtDescriptn5"), String.Empty).Trim
            _extDescriptn6 = DNz(dr("ExtDescriptn6"), String.Empty).Trim


            ' Memo is read as text with no rounding. Report amount and the document datetimes are
            ' not read from the row at all, unlike in the XML Fetch.
            _memoAmt.Text = DNz(dr("MemoAmt"), CStr(0)).Trim

            _extDesc0 = DNz(dr("ExtDesc0"), String.Empty).Trim
            _extDesc1 = DNz(dr("ExtDesc1"), String.Empty).Trim
            _extDesc2 = DNz(dr("ExtDesc2"), String.Empty).Trim
            _extDesc3 = DNz(dr("ExtDesc3"), String.Empty).Trim
            _extDesc4 = DNz(dr("ExtDesc4"), String.Empty).Trim
            _extDate0.Text = DNz(dr("ExtDate0"), String.Empty).Trim
            _extDate1.Text = DNz(dr("ExtDate1"), String.Empty).Trim
            _extDate2.Text = DNz(dr("ExtDate2"), String.Empty).Trim
            _extDate3.Text = DNz(dr("ExtDate3"), String.Empty).Trim
            _extDate4.Text = DNz(dr("ExtDate4"), String.Empty).Trim

            ' Missing document numbers default to "0" before ToInteger.
            _docNumber1.Int = DNz(dr("DocNumber1"), CStr(0)).ToInteger
            _docNumPref1 = DNz(dr("DocNumPref1"), String.Empty).Trim
            _docNumber2.Int = DNz(dr("DocNumber2"), CStr(0)).ToInteger
            _docNumPref2 = DNz(dr("DocNumPref2"), String.Empty).Trim
            _docNumber3.Int = DNz(dr("DocNumber3"), CStr(0)).ToInteger
            _docNumPref3 = DNz(dr("DocNumPref3"), String.Empty).Trim
            _docNumber4.Int = DNz(dr("DocNumber4"), CStr(0)).ToInteger
            _docNumPref4 = DNz(dr("DocNumPref4"), String.Empty).Trim

        Catch ex As Exception
            TextLogger.Log("Fetch JI Line from datarow failed.Do you remember to decorate LILineInfo.BuildQD?")
            TextLogger.Log(ex.Message)
            Throw
        End Try
        ' Outside the Try, so it runs only when every column was read. Fields were written
        ' directly and raised no events, so this full check is the only validation the row gets.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

    Private Sub Fetch(ByVal xele As XElement)
        Try
            ' A missing attribute yields Nothing from the @ axis, and Nz turns it into the given
            ' default.
            _importkey = Helper.StrUtilities.Nz(xele.@IMPORT_KEY, String.Empty).Trim
            _jrnalType = Nz(xele.@JrnalType, String.Empty).Trim
            _treference = Nz(xele.@Treference, String.Empty).TrimEnd
            _period.Text = Nz(xele.@Period, String.Empty).Trim
            _transDate.Text = Nz(xele.@TransDate, String.Empty).Trim
            _descriptn = Nz(xele.@Descriptn, String.Empty).TrimEnd
            _accntCode = Nz(xele.@AccntCode, String.Empty).Trim
            _dueDate.Text = Nz(xele.@DueDate, String.Empty).Trim
            _assetCode = Nz(xele.@AssetCode, String.Empty).Trim
            _assetInd = Nz(xele.@AssetInd, String.Empty).Trim
            _assetSub = Nz(xele.@AssetSub, String.Empty).Trim
            _convCode = Nz(xele.@ConvCode, String.Empty).Trim
            ' CDec throws on non-numeric text, which lands in the catch below, is logged and
            ' rethrown.
            _convRate = CDec(Nz(xele.@ConvRate, CStr(0)).Trim)

            Dim alloc As String = Nz(xele.@Allocation, String.Empty).Trim
            If alloc.MatchesRegExp("^[0-9,W]$", True) Then _allocation = alloc
            'OtherAmt and Amount are "String" of the subject-delegate's Convertible User Friendly Property
            Dim sDC As String = Nz(xele.@D_C, String.Empty).Trim


            ' These two go through the property setters, so they are rounded and raise change
            ' events. OtherAmt is set after ConvCode, which its rounding reads, and before Amount.
            OtherAmt = Nz(xele.@OtherAmt, "0").Trim
            Amount = Nz(xele.@Amount, "0").Trim

            'even if sDC is given, it might not what is expected. For example, 30 is expected but -30 is given
            'no need to test if Conv Code is empty/null. We test for Exception Cases. When things work as they supposed to, 
            'we not obliged to test conversion code, no CV account JE with import data with D_C as null/missing

            'code in smarter rules : If conv code is not given, use the D_C no matter what sign is there

            Normalize_DC()

            If Not String.IsNullOrEmpty(sDC) AndAlso sDC.MatchesRegExp("[D,C,R,d,c,r]", True) Then
                If Not sDC.Equals(_dc, StringComparison.OrdinalIgnoreCase) Then
                    ReverseMe()
                End If
            End If

            _jrnalSrce = Context.velvatixContext.CurrentUserCode
            _entryDate.Text = Date.Today.ToSunDate
            _entryPrd = SmartPeriod.CurrentPeriod

            _analT0 = Nz(xele.@AnalT0, String.Empty).Trim
            _analT1 = Nz(xele.@AnalT1, String.Empty).Trim
            _analT2 = Nz(xele.@AnalT2, String.Empty).Trim
            _analT3 = Nz(xele.@AnalT3, String.Empty).Trim
            _analT4 = Nz(xele.@AnalT4, String.Empty).Trim
            _analT5 = Nz(xele.@AnalT5, String.Empty).Trim
            _analT6 = Nz(xele.@AnalT6, String.Empty).Trim
            _analT7 = Nz(xele.@AnalT7, String.Empty).Trim
            _analT8 = Nz(xele.@AnalT8, String.Empty).Trim
            _analT9 = Nz(xele.@AnalT9, String.Empty).Trim

            _extDescriptn1 = Nz(xele.@ExtDescriptn1, String.Empty).Trim
            _extDescriptn2 = Nz(xele.@ExtDescriptn2, String.Empty).Trim
            _extDescriptn3 = Nz(xele.@ExtDescriptn3, String.Empty).Trim
            _extDescriptn4 = Nz(xele.@ExtDescriptn4, String.Empty).Trim
            _extDescriptn5 = Nz(xele.@ExtDescriptn5, String.Empty).Trim
            _extDescriptn6 = Nz(xele.@ExtDescriptn6, String.Empty).Trim

            ' The XML Fetch also reads the report amount, the document datetimes and the doc
            ' number prefixes alongside the numbers.
            _reportAmt.Text = Nz(xele.@ReportAmt, CStr(0)).Trim
            _memoAmt.Text = Nz(xele.@MemoAmt, CStr(0)).Trim

            _extDate0.Text = Nz(xele.@ExtDate0, String.Empty).Trim
            _extDate1.Text = Nz(xele.@ExtDate1, String.Empty).Trim
            _extDate2.Text = Nz(xele.@ExtDate2, String.Empty).Trim
            _extDate3.Text = Nz(xele.@ExtDate3, String.Empty).Trim
            _extDate4.Text = Nz(xele.@ExtDate4, String.Empty).Trim

            _extDesc0 = Nz(xele.@ExtDesc0, String.Empty).Trim
            _extDesc1 = Nz(xele.@ExtDesc1, String.Empty).Trim
            _extDesc2 = Nz(xele.@ExtDesc2, String.Empty).Trim
            _extDesc3 = Nz(xele.@ExtDesc3, String.Empty).Trim
            _extDesc4 = Nz(xele.@ExtDesc4, String.Empty).Trim

            _doc1Datetime.Text = Nz(xele.@Doc1Datetime, String.Empty).Trim
            _doc2Datetime.Text = Nz(xele.@Doc2Datetime, String.Empty).Trim
            _doc3Datetime.Text = Nz(xele.@Doc3Datetime, String.Empty).Trim
            _doc4Datetime.Text = Nz(xele.@Doc4Datetime, String.Empty).Trim
            _docNumPref1 = Nz(xele.@DocNumPref1, String.Empty).Trim
            _docNumPref2 = Nz(xele.@DocNumPref2, String.Empty).Trim
            _docNumPref3 = Nz(xele.@DocNumPref3, String.Empty).Trim
            _docNumPref4 = Nz(xele.@DocNumPref4, String.Empty).Trim

            _docNumber1.Int = Nz(xele.@DocNumber1, CStr(0)).ToInteger
            _docNumber2.Int = Nz(xele.@DocNumber2, CStr(0)).ToInteger
            _docNumber3.Int = Nz(xele.@DocNumber3, CStr(0)).ToInteger
            _docNumber4.Int = Nz(xele.@DocNumber4, CStr(0)).ToInteger

        Catch ex As Exception
            TextLogger.Log(ex)
            Throw
        End Try
        ' The XML Fetch always runs every rule; there is no suppression option on this path.
        ValidationRules.CheckRules()
    End Sub

    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parent As JI)
        ' Clean lines are skipped. MarkOld is reached only after both procedures succeed, so a
        ' line that throws stays dirty and new.
        If Not IsDirty Then Return
        ExecuteInsert(cn, parent)
        MarkOld()
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal parent As JI)
        Dim cm As SqlCommand = cn.CreateSQLCommand
        Try
            cm.CommandType = CommandType.StoredProcedure
            ' The procedure name embeds the current user code; for user ABC it is
            ' velvatix_TEMPLDGABC_Insert. The parameter order below must match the target
            ' structure.
            cm.CommandText = String.Format("velvatix_TEMPLDG{0}_Insert", Context.velvatixContext.CurrentUserCode)
            'Before Change the order of the following statement, study "To Insert" method carefully. Make sure the order of those declaraion matches with the order of interm table structure
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()

        Finally
            If Not cm Is Nothing Then cm.Dispose()
        End Try

        ' The extension row goes through a second, separate procedure on the same connection. If
        ' this call throws, the main row has already been executed.
        Dim cmExt As SqlCommand = cn.CreateSQLCommand
        Try
            cmExt.CommandType = CommandType.StoredProcedure
            cmExt.CommandText = String.Format("velvatix_TEMPLDG{0}_EXT_Insert", Context.velvatixContext.CurrentUserCode)
            'Before Change the order of the following statement, study "To Insert" method carefully. Make sure the order of those declaraion matches with the order of interm table structure
            AddInsertExtParameters(cmExt, parent)
            cmExt.ExecuteNonQuery()
        Finally
            If Not cmExt Is Nothing Then cmExt.Dispose()
        End Try


    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand, ByVal parent As JI)
        ' The account code is trimmed here, although the field itself keeps any spaces the setter
        ' allowed.
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        cm.Parameters.AddWithValue("@JRNAL_NO", parent.JrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", JrnalLine)
        ' Amounts are sent negated: a debit of 100 (SAmount +100) goes as -100, and a credit of
        ' 100 goes as +100.
        cm.Parameters.AddWithValue("@AMOUNT", -1 * SAmount)
        ' When the letter is still empty, SAmount returns the stored float, so stored -40 sends
        ' @AMOUNT 40 and then sets _dc to "C"; zero or positive gives "D". The field is changed
        ' directly, with no event.
        If String.IsNullOrEmpty(_dc) Then
            If SAmount >= 0 Then
                _dc = "D"
            Else
                _dc = "C"
            End If
        End If
        cm.Parameters.AddWithValue("@D_C", _dc)
        cm.Parameters.AddWithValue("@ALLOCATION", _allocation)
        cm.Parameters.AddWithValue("@JRNAL_TYPE", _jrnalType)
        cm.Parameters.AddWithValue("@JRNAL_SRCE", _jrnalSrce)
        cm.Parameters.AddWithValue("@TREFERENCE", _treference.TrimEnd)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.TrimEnd)
        ' Entry date, entry period and posting date come from today at insert time, not from the
        ' fields set during fetch.
        cm.Parameters.AddWithValue("@ENTRY_DATE", Date.Today.ToSunDate)
        cm.Parameters.AddWithValue("@ENTRY_PRD", SmartPeriod.CurrentPeriod.DBValue)
        cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
        cm.Parameters.AddWithValue("@ALLOC_DATE", _allocDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_PERIOD", _allocPeriod.toSunPeriod)
        cm.Parameters.AddWithValue("@ASSET_IND", _assetInd)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@OTHER_AMT", -1 * SOtherAmt)
        cm.Parameters.AddWithValue("@OTHER_DP", _otherDp)
        ' Clear-down, reversal, loss/gain, in-use and allocation-in-progress are always sent as
        ' fixed 0 or empty values.
        cm.Parameters.AddWithValue("@CLEARDOWN", 0)
        cm.Parameters.AddWithValue("@REVERSAL", String.Empty)
        cm.Parameters.AddWithValue("@LOSS_GAIN", String.Empty)
        If parent._status = JStatus.toPostRough Then
            _roughFlag = "Y"
        Else
            _roughFlag = String.Empty
        End If
        cm.Parameters.AddWithValue("@ROUGH_FLAG", _roughFlag)
        cm.Parameters.AddWithValue("@IN_USE_FLAG", String.Empty)
        cm.Parameters.AddWithValue("@ANAL_T0", _analT0)
        cm.Parameters.AddWithValue("@ANAL_T1", _analT1)
        cm.Parameters.AddWithValue("@ANAL_T2", _analT2)
        cm.Parameters.AddWithValue("@ANAL_T3", _analT3)
        cm.Parameters.AddWithValue("@ANAL_T4", _analT4)
        cm.Parameters.AddWithValue("@ANAL_T5", _analT5)
        cm.Parameters.AddWithValue("@ANAL_T6", _analT6)
        cm.Parameters.AddWithValue("@ANAL_T7", _analT7)
        cm.Parameters.AddWithValue("@ANAL_T8", _analT8)
        cm.Parameters.AddWithValue("@ANAL_T9", _analT9)
        cm.Parameters.AddWithValue("@POSTING_DATE", Date.Today.ToSunDate)
        cm.Parameters.AddWithValue("@ALLOC_IN_PROGRESS", String.Empty)
        cm.Parameters.AddWithValue("@HOLD_REF", _holdRef)
        cm.Parameters.AddWithValue("@HOLD_OP_ID", _holdOpId)
    End Sub

    Private Sub AddInsertExtParameters(ByVal cm As SqlCommand, ByVal parent As JI)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        ' The period is sent with toSunPeriod and the line number as a raw integer. The main
        ' insert uses DBValue and the padded JrnalLine string for the same columns.
        cm.Parameters.AddWithValue("@PERIOD", _period.toSunPeriod)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        cm.Parameters.AddWithValue("@JRNAL_NO", parent.JrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        cm.Parameters.AddWithValue("@REPORT_RATE", _reportRate)
        cm.Parameters.AddWithValue("@REPORT_OPERATOR", _reportOperator.Trim)
        ' The report, memo and conversion amounts are negated the same way as the base amount.
        cm.Parameters.AddWithValue("@REPORT_AMT", -1 * SReportAmt)
        cm.Parameters.AddWithValue("@MEMO_AMT", -1 * SMemoAmt)

        cm.Parameters.AddWithValue("@CV4_AMT", -1 * SCv4Amt)
        cm.Parameters.AddWithValue("@CV4_CONV_RATE", _cv4ConvRate)
        cm.Parameters.AddWithValue("@CV4_OPERATOR", _cv4Operator.Trim)
        cm.Parameters.AddWithValue("@CV4_DP", _cv4Dp.Trim)
        cm.Parameters.AddWithValue("@CV5_CONV_CODE", _cv5ConvCode.Trim)
        cm.Parameters.AddWithValue("@CV5_AMT", -1 * SCv5Amt)
        cm.Parameters.AddWithValue("@CV5_CONV_RATE", _cv5ConvRate)
        cm.Parameters.AddWithValue("@CV5_OPERATOR", _cv5Operator.Trim)
        cm.Parameters.AddWithValue("@CV5_DP", _cv5Dp.Trim)

        cm.Parameters.AddWithValue("@SPLIT_ORIG_LINE", _splitOrigLine)
        cm.Parameters.AddWithValue("@VCHR_NUM", _vchrNum.Trim)
        cm.Parameters.AddWithValue("@ALLOC_ID", _allocId.Trim)
        cm.Parameters.AddWithValue("@DOC_1_DATETIME", _doc1Datetime.DBValueTime)
        cm.Parameters.AddWithValue("@DOC_2_DATETIME", _doc2Datetime.DBValueTime)
        cm.Parameters.AddWithValue("@DOC_3_DATETIME", _doc3Datetime.DBValueTime)
        cm.Parameters.AddWithValue("@DOC_4_DATETIME", _doc4Datetime.DBValueTime)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_1", _docNumPref1.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_1", _docNumber1.Int)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_2", _docNumPref2.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_2", _docNumber2.Int)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_3", _docNumPref3.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_3", _docNumber3.Int)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_4", _docNumPref4.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_4", _docNumber4.Int)
        cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
        cm.Parameters.AddWithValue("@EXT_DATE0", _extDate0.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
        cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
        cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", Now)
    End Sub

    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As JI)
        ' Runs the same two insert procedures as Insert, but neither checks IsDirty nor calls
        ' MarkOld.
        ExecuteInsert(cn, parent)
    End Sub

    Public Function ToXMLRow() As XElement Implements Helper.IXML.ToXMLRow
        ' Normalizing first can change _dc and the sign of the stored amount, and raises a D_C
        ' change through the setter.
        Normalize_DC()

        ' Amount and MemoAmt are written as signed stored floats. OtherAmt goes through its
        ' property and is unsigned formatted text. JrnalNo requires Parent to be a JI.
        Dim tmpEle As XElement = <row
                                     AccntCode=<%= _accntCode %>
                                     Period=<%= _period.DBValue %>
                                     TransDate=<%= _transDate.DBValue %>
                                     JrnalNo=<%= CType(Me.Parent, JI).JrnalNo %>
                                     JrnalLine=<%= JrnalLine %>
                                     Amount=<%= _amount.Float %>
                                     D_C=<%= _dc %>
                                     Allocation=<%= _allocation %>
                                     JrnalType=<%= _jrnalType %>
                                     JrnalSrce=<%= _jrnalSrce %>
                                     Treference=<%= _treference %>
                                     Descriptn=<%= _descriptn %>
                                     EntryDate=<%= _entryDate.DBValue %>
                                     EntryPrd=<%= _entryPrd.DBValue %>
                                     DueDate=<%= _dueDate.DBValue %>
                                     AssetInd=<%= _assetInd %>
                                     AssetCode=<%= _assetCode %>
                                     AssetSub=<%= _assetSub %>
                                     ConvCode=<%= _convCode %>
                                     ConvRate=<%= ConvRate %>
                                     OtherAmt=<%= OtherAmt %>
                                     AnalT0=<%= _analT0 %>
                                     AnalT1=<%= _analT1 %>
                                     AnalT2=<%= _analT2 %>
                                     AnalT3=<%= _analT3 %>
                                     AnalT4=<%= _analT4 %>
                                     AnalT5=<%= _analT5 %>
                                     AnalT6=<%= _analT6 %>
                                     AnalT7=<%= _analT7 %>
                                     AnalT8=<%= _analT8 %>
                                     AnalT9=<%= _analT9 %>
                                     MemoAmt=<%= _memoAmt.Float %>
                                     ExtDesc0=<%= _extDesc0 %>
                                     ExtDesc1=<%= _extDesc1 %>
                                     ExtDesc2=<%= _extDesc2 %>
                                     ExtDesc3=<%= _extDesc3 %>
                                     ExtDesc4=<%= _extDesc4 %>
                                     ExtDate0=<%= _extDate0.DBValue %>
                                     ExtDate1=<%= _extDate1.DBValue %>
                                     ExtDate2=<%= _extDate2.DBValue %>
                                     ExtDate3=<%= _extDate3.DBValue %>
                                     ExtDate4=<%= _extDate4.DBValue %>
                                     DocNumPref1=<%= _docNumPref1 %>
                                     DocNumPref2=<%= _docNumPref2 %>
                                     DocNumPref3=<%= _docNumPref3 %>
                                     DocNumPref4=<%= _docNumPref4 %>
                                     DocNumber1=<%= _docNumber1.DBValue %>
                                     DocNumber2=<%= _docNumber2.DBValue %>
                                     DocNumber3=<%= _docNumber3.DBValue %>
                                     DocNumber4=<%= _docNumber4.DBValue %>
                                     ExtDescriptn1=<%= _extDescriptn1 %>
                                     ExtDescriptn2=<%= _extDescriptn2 %>
                                     ExtDescriptn3=<%= _extDescriptn3 %>
                                     ExtDescriptn4=<%= _extDescriptn4 %>
                                     ExtDescriptn5=<%= _extDescriptn5 %>
                                     ExtDescriptn6=<%= _extDescriptn6 %>
                                 />

        Return tmpEle
    End Function

    Public Sub ReverseMe()
        ' Flips all six stored amounts, then re-derives the letter. For example, amount 50 with
        ' "D" and other amount 0 becomes -50 and "C".
        _otherAmt.Float *= -1
        _amount.Float *= -1
        _reportAmt.Float *= -1
        _memoAmt.Float *= -1

        _cv4Amt.Float *= -1
        _cv5Amt.Float *= -1

        Normalize_DC()
    End Sub

    Public Sub Normalize_DC()
        ' Precedence: the other amount's sign wins and forces the base amount to the same sign.
        ' Otherwise the base amount's sign decides, then the memo amount, and all zeros gives "D".
        ' Example: other -10 and amount 25 become amount -25 with "C".
        If _otherAmt.Float > 0 Then
            _amount.Float = Math.Abs(_amount.Float)
            ' Assigned through the D_C property, so the NL replacements and the change event
            ' apply.
            D_C = "D"
        ElseIf _otherAmt.Float < 0 Then
            _amount.Float = -Math.Abs(_amount.Float)
            D_C = "C"
        ElseIf _amount.Float > 0 Then
            D_C = "D"
        ElseIf _amount.Float < 0 Then
            D_C = "C"
        ElseIf _memoAmt.Float >= 0 Then
            D_C = "D"
        Else
            D_C = "C"
        End If
    End Sub

    Public Property SourceAmount() As Decimal
        Get
            Return _sourceAmount
        End Get
        Set(ByVal value As Decimal)
            _sourceAmount = value
        End Set
    End Property

    Public Property RatioValue() As Decimal
        Get
            Return _ratioValue
        End Get
        Set(ByVal value As Decimal)
            _ratioValue = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; the Friend field is set elsewhere in the assembly.
    ''' </summary>
    Public ReadOnly Property RatioFilter() As String
        Get
            Return _ratioFilter
        End Get
    End Property

    Public Property AllocationOption() As String
        Get
            Return _allocationOption
        End Get
        Set(ByVal value As String)
            _allocationOption = value
        End Set
    End Property
    Public Function GetVariable(ByVal varname As String) As Helper.iEvalValue Implements Helper.iVariableBag.GetVariable
        ' Names are matched after ToUpper, so "amount" and "AMOUNT" resolve alike.
        Dim varnameUpper As String = varname.ToUpper
        Select Case varnameUpper
            Case "AC", "ACCOUNT"
                Return New EvalVariable(_accntCode, GetType(String))
            Case "BA", "AMT", "AMOUNT"
                ' Amounts are returned signed through SAmount and SOtherAmt, so a credit of 100
                ' evaluates as -100.
                Return New EvalVariable(SAmount, GetType(Decimal))
            Case "OA", "OTHER", "OTHERAMOUNT"
                Return New EvalVariable(SOtherAmt, GetType(Decimal))
            Case "TR", "TREF", "TREFERENCE"
                Return New EvalVariable(_treference, GetType(String))
            Case "DESC", "DESCRIPTN"
                Return New EvalVariable(_descriptn, GetType(String))
            Case "JT", "JD", "JRNALTYPE"
                Return New EvalVariable(_jrnalType, GetType(String))
            Case "PRD", "PERIOD"
                ' The period is returned as the toSunPeriod integer converted to text, not in the
                ' yyyy-ppp form.
                Dim oSunPeriod As Integer = _period.toSunPeriod
                Return New EvalVariable(oSunPeriod.ToString, GetType(String))
            Case "T0" 'Legacy Code for Analysis Code 0
                Return New EvalVariable(_analT0, GetType(String))
            Case "T1" 'Legacy Code for Analysis Code 1
                Return New EvalVariable(_analT1, GetType(String))
            Case "T2" 'Legacy Code for Analysis Code 2
                Return New EvalVariable(_analT2, GetType(String))
            Case "T3" 'Legacy Code for Analysis Code 3
                Return New EvalVariable(_analT3, GetType(String))
            Case "T4" 'Legacy Code for Analysis Code 4
                Return New EvalVariable(_analT4, GetType(String))
            Case "T5" 'Legacy Code for Analysis Code 5
                Return New EvalVariable(_analT5, GetType(String))
            Case "T6" 'Legacy Code for Analysis Code 6
                Return New EvalVariable(_analT6, GetType(String))
            Case "T7" 'Legacy Code for Analysis Code 7
                Return New EvalVariable(_analT7, GetType(String))
            Case "T8" 'Legacy Code for Analysis Code 8
                Return New EvalVariable(_analT8, GetType(String))
            Case "T9" 'Legacy Code for Analysis Code 9
                Return New EvalVariable(_analT9, GetType(String))
            Case "A0" 'New syntax for Analysis Code 0 - defined by account
                ' The A0 to A9 values come from the account's record and may differ from the
                ' line's own T0 to T9 codes.
                Return New EvalVariable(AccntInfo.AnalA0, GetType(String))
            Case "A1" 'New syntax for Analysis Code 1 - defined by account
                Return New EvalVariable(AccntInfo.AnalA1, GetType(String))
            Case "A2" 'New syntax for Analysis Code 2 - defined by account
                Return New EvalVariable(AccntInfo.AnalA2, GetType(String))
            Case "A3" 'New syntax for Analysis Code 3 - defined by account
                Return New EvalVariable(AccntInfo.AnalA3, GetType(String))
            Case "A4" 'New syntax for Analysis Code 4 - defined by account
                Return New EvalVariable(AccntInfo.AnalA4, GetType(String))
            Case "A5" 'New syntax for Analysis Code 5 - defined by account
                Return New EvalVariable(AccntInfo.AnalA5, GetType(String))
            Case "A6" 'New syntax for Analysis Code 6 - defined by account
                Return New EvalVariable(AccntInfo.AnalA6, GetType(String))
            Case "A7" 'New syntax for Analysis Code 7 - defined by account
                Return New EvalVariable(AccntInfo.AnalA7, GetType(String))
            Case "A8" 'New syntax for Analysis Code 8 - defined by account
                Return New EvalVariable(AccntInfo.AnalA8, GetType(String))
            Case "A9" 'New syntax for Analysis Code 9 - defined by account
                Return New EvalVariable(AccntInfo.AnalA9, GetType(String))
            Case Else
                ' An unknown name evaluates to an empty string rather than raising an error.
                Return New EvalVariable(String.Empty, GetType(String))
        End Select
    End Function
    Public Property ReportAmt() As String
        Get
            ' Unlike Amount, this returns the stored value with its sign and is not rounded on
            ' set.
            Return _reportAmt.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _reportAmt.Equals(value) Then
                _reportAmt.Text = value
                PropertyHasChanged("ReportAmt")
            End If
        End Set
    End Property
    Public ReadOnly Property SReportAmt() As Decimal
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_reportAmt.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_reportAmt.Float)
            Else
                Return _reportAmt.Float
            End If
        End Get
    End Property

    Public Property MemoAmt() As String
        Get
            Return _memoAmt.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws when authorization denies the write. The setters
            ' from here down all check this before changing anything.
            Me.CanWriteProperty("MemoAmt", True)
            If value Is Nothing Then value = String.Empty
            If Not _memoAmt.Equals(value) Then
                _memoAmt.Text = value
                PropertyHasChanged("MemoAmt")
            End If
        End Set
    End Property

    Public Property Cv4Amt() As String
        Get
            Return _cv4Amt.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Cv4Amt", True)
            If value Is Nothing Then value = String.Empty
            If Not _cv4Amt.Equals(value) Then
                _cv4Amt.Text = value
                PropertyHasChanged("Cv4Amt")
            End If
        End Set
    End Property
    Public ReadOnly Property Cv4Operator() As String
        Get
            Return _cv4Operator
        End Get
    End Property

    Public ReadOnly Property Cv4Dp() As String
        Get
            Return _cv4Dp
        End Get
    End Property

    Public Property Cv5ConvCode() As String
        Get
            Return _cv5ConvCode
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Cv5ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _cv5ConvCode.Equals(value) Then
                _cv5ConvCode = value
                ' The secondary conversion code is stored as given. Only the extension insert
                ' trims it.
                PropertyHasChanged("Cv5ConvCode")
            End If
        End Set
    End Property

    Public Property Cv5Amt() As String
        Get
            Return _cv5Amt.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Cv5Amt", True)
            If value Is Nothing Then value = String.Empty
            If Not _cv5Amt.Equals(value) Then
                _cv5Amt.Text = value
                PropertyHasChanged("Cv5Amt")
            End If
        End Set
    End Property

    Public ReadOnly Property Cv5Operator() As String
        Get
            Return _cv5Operator
        End Get
    End Property

    Public ReadOnly Property Cv5Dp() As String
        Get
            Return _cv5Dp
        End Get
    End Property

    Public ReadOnly Property SplitOrigLine() As Integer
        Get
            Return _splitOrigLine
        End Get
    End Property

    Public Property VchrNum() As String
        Get
            Return _vchrNum
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Fill_TCode writes the same field without this change event.
            If Not _vchrNum.Equals(value) Then
                _vchrNum = value
                PropertyHasChanged("VchrNum")
            End If
        End Set
    End Property

    Public ReadOnly Property AllocId() As String
        Get
            Return _allocId
        End Get
    End Property

    Public Property Doc1Datetime() As String
        Get
            Return _doc1Datetime.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Doc1Datetime", True)
            If value Is Nothing Then value = String.Empty
            If Not _doc1Datetime.Equals(value) Then
                _doc1Datetime.Text = value
                PropertyHasChanged("Doc1Datetime")
            End If
        End Set
    End Property

    Public Property Doc2Datetime() As String
        Get
            Return _doc2Datetime.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Doc2Datetime", True)
            If value Is Nothing Then value = String.Empty
            If Not _doc2Datetime.Equals(value) Then
                _doc2Datetime.Text = value
                PropertyHasChanged("Doc2Datetime")
            End If
        End Set
    End Property

    Public Property Doc3Datetime() As String
        Get
            Return _doc3Datetime.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Doc3Datetime", True)
            If value Is Nothing Then value = String.Empty
            If Not _doc3Datetime.Equals(value) Then
                _doc3Datetime.Text = value
                PropertyHasChanged("Doc3Datetime")
            End If
        End Set
    End Property

    Public Property Doc4Datetime() As String
        Get
            Return _doc4Datetime.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Doc4Datetime", True)
            If value Is Nothing Then value = String.Empty
            If Not _doc4Datetime.Equals(value) Then
                _doc4Datetime.Text = value
                PropertyHasChanged("Doc4Datetime")
            End If
        End Set
    End Property

    Public Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumPref1", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref1.Equals(value) Then
                _docNumPref1 = value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property

    Public Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumPref2", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref2.Equals(value) Then
                _docNumPref2 = value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property

    Public Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumPref3", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref3.Equals(value) Then
                _docNumPref3 = value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property

    Public Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumPref4", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref4.Equals(value) Then
                _docNumPref4 = value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property

    Public Property DocNumber1() As String
        Get
            Return _docNumber1.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumber1", True)
            ' Nothing defaults to "0" rather than empty, so a cleared document number reads back
            ' as zero.
            value = Nz(value, CStr(0))
            If Not _docNumber1.Equals(value) Then
                _docNumber1.Text = value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property

    Public Property DocNumber2() As String
        Get
            Return _docNumber2.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumber2", True)
            value = Nz(value, CStr(0))
            If Not _docNumber2.Equals(value) Then
                _docNumber2.Text = value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property

    Public Property DocNumber3() As String
        Get
            Return _docNumber3.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumber3", True)
            value = Nz(value, CStr(0))
            If Not _docNumber3.Equals(value) Then
                _docNumber3.Text = value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property

    Public Property DocNumber4() As String
        Get
            Return _docNumber4.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DocNumber4", True)
            value = Nz(value, CStr(0))
            If Not _docNumber4.Equals(value) Then
                _docNumber4.Text = value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property

    Public Property ExtDesc0() As String
        Get
            Return _extDesc0
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc0.Equals(value) Then
                _extDesc0 = value
                PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property

    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc1.Equals(value) Then
                _extDesc1 = value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc2.Equals(value) Then
                _extDesc2 = value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc3.Equals(value) Then
                _extDesc3 = value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc4.Equals(value) Then
                _extDesc4 = value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property

    Public Property ExtDate0() As String
        Get
            Return _extDate0.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDate0", True)
            ' The ExtDate setters store text into SmartDate. The inserts and ToXMLRow send the
            ' DBValue form.
            If value Is Nothing Then value = String.Empty
            If Not _extDate0.Equals(value) Then
                _extDate0.Text = value
                PropertyHasChanged("ExtDate0")
            End If
        End Set
    End Property

    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate1.Equals(value) Then
                _extDate1.Text = value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate2.Equals(value) Then
                _extDate2.Text = value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate3.Equals(value) Then
                _extDate3.Text = value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExtDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate4.Equals(value) Then
                _extDate4.Text = value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property

End Class
End Namespace
