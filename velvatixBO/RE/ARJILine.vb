' Keeps one journal line of a parent RE.ARJI as a CSLA business object. The factory methods load a
' line from an XML row or from a DataRow. Each Fetch trims the values, settles the amount signs
' through Normalize_DC and ReverseMe, stamps the entry user, date and period, and then checks the
' rules. Amounts are held signed, with D_C kept in step with them: Amount and OtherAmt show
' absolute values, while SAmount, SOtherAmt and SMemoAmt give the signed view. ExecuteInsert and
' ExecuteInsert_Ext write the main and the extension columns through two stored procedures, and
' ToXMLRow writes the same data out as an XML row.
#Region " Imports "

Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports QDBO
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.BO.LA
Imports velvatix.BO.DataAccess
Imports System.ComponentModel
Imports System.Text.RegularExpressions


#End Region

Namespace RE
    <Serializable()> _
Partial Public Class ARJILine
    Inherits BusinessBase(Of ARJILine)
    Implements ICurrencyConvertable

#Region " Declarations "
    Public _Touched As Boolean
    ''' <summary>
    ''' Filled from the IMPORT_KEY value, trimmed, by both Fetch overloads.
    ''' </summary>
    Public _importkey As String

    Public _isImportBaseAmount As Boolean
    Friend _accntCode As String
    ''' <summary>
    ''' Held as a SmartPeriod. The Period property converts it to and from text, and SPeriod and
    ''' SunPeriod hand out this value, for the currency-conversion interface and as an integer.
    ''' </summary>
    Friend _period As SmartPeriod
    Private _transDate As SmartDate
    ''' <summary>
    ''' Line number within the journal. It is also the CSLA identity returned by GetIdValue and the
    ''' JRNAL_LINE value sent with both inserts, so the main and extension rows share it.
    ''' </summary>
    Friend _jrnalLine As Integer
    ''' <summary>
    ''' Base amount, kept signed: after Normalize_DC it is negative for credit lines. The Amount
    ''' getter hides the sign, so read SAmount when the sign matters.
    ''' </summary>
    Private _amount As SmartFloat
    ''' <summary>
    ''' Expected to hold "D" or "C". Normalize_DC keeps it consistent with the signs of the amounts,
    ''' and Debit, Credit and the S-prefixed amount properties branch on it.
    ''' </summary>
    Private _dc As String
    Private _allocation As String
    Private _jrnalType As String 'inherit from parent
    Friend _jrnalSrce As String
    Friend _treference As String
    Private _descriptn As String
    Private _entryDate As SmartDate
    Private _entryPrd As SmartPeriod
    Private _dueDate As SmartDate
    Private _allocRef As Integer
    Public _allocDate As SmartDate
    Public _allocPeriod As SmartPeriod
    Private _assetInd As String
    Friend _assetCode As String
    Private _assetSub As String
    ''' <summary>
    ''' Currency code. GetCurrencyConverter compares it with the cached converter's code, and the
    ''' rounding and formatting of OtherAmt depend on it.
    ''' </summary>
    Friend _convCode As String
    Private _convRate As Decimal
    ''' <summary>
    ''' Amount in the conversion currency, signed like _amount. When it is non-zero, its sign
    ''' decides D_C in Normalize_DC.
    ''' </summary>
    Private _otherAmt As SmartFloat
    Private _otherDp As String
    ''' <summary>
    ''' Recomputed from the parent's status on every insert, so any value held before the insert is
    ''' overwritten.
    ''' </summary>
    Private _roughFlag As String

    ' these fields will be saved to DB
    Friend _AnalR0 As String
    Friend _AnalR1 As String
    Friend _AnalR2 As String
    Friend _AnalR3 As String
    Friend _AnalR4 As String
    Friend _AnalR5 As String
    Friend _AnalR6 As String
    Friend _AnalR7 As String
    Friend _AnalR8 As String
    Friend _AnalR9 As String

    Friend _postingDate As SmartDate
    Private _holdRef As Integer
    Private _holdOpId As String
    Private _updateBudget As Boolean
    Private _bs As BS  'Transaction Set the object stored is per line

    Private _clientId As String
    Private _agentId As String
    Private _propertyId As String
    Private _contractId As String
    Private _profInvNo As String
    Friend _profInvDate As SmartDate
    Private _invoiceNo As String
    Friend _invoiceDate As SmartDate
    ''' <summary>
    ''' Cache for GetCurrencyConverter. It is replaced whenever _convCode no longer matches its
    ''' CurrencyCode.
    ''' </summary>
    Private _converter As ICurrencyConverter
    ''' <summary>
    ''' Exposed through InstallmentNo and written to the CLEARDOWN parameter on insert.
    ''' </summary>
    Friend _cleardown As String
    ''' <summary>
    ''' When this is set, each custom validator in the Rules region returns True at once. CheckRules
    ''' clears it before rechecking.
    ''' </summary>
    Private _suppressValidation
#End Region

#Region " Common Property "
    ''' <summary>
    ''' Every setter in this region follows one pattern. The write permission is checked with
    ''' throwOnFalse True, so a refusal throws instead of returning. Nothing becomes an empty
    ''' string. The field changes, and PropertyHasChanged fires, only when the new value differs.
    ''' </summary>
    Public Property ClientId() As String
        Get
            Return _clientId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ClientId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _clientId.Equals(Value) Then
                _clientId = Value
                PropertyHasChanged("ClientId")
            End If
        End Set
    End Property

    Public Property AgentId() As String
        Get
            Return _agentId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AgentId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _agentId.Equals(Value) Then
                _agentId = Value
                PropertyHasChanged("AgentId")
            End If
        End Set
    End Property

    Public Property PropertyId() As String
        Get
            Return _propertyId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PropertyId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _propertyId.Equals(Value) Then
                _propertyId = Value
                PropertyHasChanged("PropertyId")
            End If
        End Set
    End Property

    Public Property ContractId() As String
        Get
            Return _contractId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ContractId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _contractId.Equals(Value) Then
                _contractId = Value
                PropertyHasChanged("ContractId")
            End If
        End Set
    End Property

    Public Property ProfInvNo() As String
        Get
            Return _profInvNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ProfInvNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _profInvNo.Equals(Value) Then
                _profInvNo = Value
                PropertyHasChanged("ProfInvNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The string is parsed into a SmartDate. The getter returns that date's text form, not the
    ''' string as it was passed in.
    ''' </summary>
    Public Property ProfInvDate() As String
        Get
            Return _profInvDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ProfInvDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _profInvDate.Equals(Value) Then
                _profInvDate.Text = Value
                PropertyHasChanged("ProfInvDate")
            End If
        End Set
    End Property

    Public Property InvoiceNo() As String
        Get
            Return _invoiceNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("InvoiceNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _invoiceNo.Equals(Value) Then
                _invoiceNo = Value
                PropertyHasChanged("InvoiceNo")
            End If
        End Set
    End Property

    Public Property InvoiceDate() As String
        Get
            Return _invoiceDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("InvoiceDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _invoiceDate.Equals(Value) Then
                _invoiceDate.Text = Value
                PropertyHasChanged("InvoiceDate")
            End If
        End Set
    End Property


#End Region

#Region " Properties "
    ''' <summary>
    ''' Marked as the key field for data binding. Unlike the Common Property setters, this one has
    ''' no write-permission check. The incoming value is trimmed only for the comparison, so "ABC "
    ''' against a stored "ABC" counts as unchanged and raises no event.
    ''' </summary>
    <DataObjectField(True)> _
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode = Value.Trim Then
                _accntCode = Value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter formats the period with the "yyyy-ppp" pattern, and the setter parses text with
    ''' SmartPeriod.StringToPeriod. The rules on "Period" first require a value (priority 0) and
    ''' then check it with LDInfo.ContainsValidPeriod (priority 1).
    ''' </summary>
    Public Property Period() As String
        Get
            Return _period.ToString("yyyy-ppp")
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _period.Equals(Value) Then
                _period = SmartPeriod.StringToPeriod(Value)
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the SmartDate's database value as a string, unlike the other date
    ''' properties, which return the SmartDate text.
    ''' </summary>
    Public Property TransDate() As String
        Get
            Return _transDate.DBValue.ToString
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _transDate.Equals(Value) Then
                _transDate.Text = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    <DataObjectField(True, False)> _
    Public ReadOnly Property JrnalLine() As String
        Get
            Return String.Format("{0:00000000}", _jrnalLine)
        End Get
    End Property

    ''' <summary>
    ''' The getter shows the absolute value, so the sign lives only in D_C. The setter parses the
    ''' text into the SmartFloat and then rounds it with RoundBA before raising the change.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return Math.Abs(_amount.Float).ToFinancialAmountStr
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                _amount.Text = Value
                _amount.Float = _amount.Float.RoundBA
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Accepts look-alike letters, ignoring case: N and Ä become D, and Ñ becomes C. The result is
    ''' then upper-cased and trimmed, so " n " is stored as "D". The comparison runs before this
    ''' mapping, so assigning "N" while "D" is stored still counts as a change and raises the event.
    ''' </summary>
    Public Property D_C() As String
        Get
            Return _dc
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _dc.Equals(Nz(Value, String.Empty)) Then
                Value = Regex.Replace(Value, "N|Ä", "D", RegexOptions.IgnoreCase)
                Value = Regex.Replace(Value, "Ñ", "C", RegexOptions.IgnoreCase)
                _dc = Value.ToUpper.Trim
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property

    Public Property Allocation() As String
        Get
            Return _allocation
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _allocation.Equals(Value) Then
                _allocation = Value
                PropertyHasChanged("Allocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Compared after trimming. The rules require a value and check it with
    ''' JDInfoList.ContainsLiveCode.
    ''' </summary>
    Public Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _jrnalType.Equals(Value.Trim) Then
                _jrnalType = Value
                PropertyHasChanged("JrnalType")
            End If
        End Set
    End Property

    Public Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _jrnalSrce.Equals(Value) Then
                _jrnalSrce = Value
                PropertyHasChanged("JrnalSrce")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter trims only trailing spaces. The setter takes effect only while IsNew is true;
    ''' once the line is no longer new, assignments are ignored without any error.
    ''' </summary>
    Public Property Treference() As String
        Get
            Return _treference.TrimEnd
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _treference.Equals(Value) AndAlso IsNew Then
                _treference = Value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _dueDate.Equals(Value) Then
                _dueDate.Text = Value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property

    Public Property AssetInd() As String
        Get
            Return _assetInd
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetInd.Equals(Value) Then
                _assetInd = Value
                PropertyHasChanged("AssetInd")
            End If
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetCode.Equals(Value) Then
                _assetCode = Value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetSub.Equals(Value) Then
                _assetSub = Value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the cached converter while its trimmed CurrencyCode still equals the trimmed
    ''' _convCode. Otherwise it asks CNInfoList.GetConverter for a new converter, passing this line
    ''' as context, and caches it. After ConvCode changes, the next call therefore loads a fresh
    ''' converter.
    ''' </summary>
    Public Function GetCurrencyConverter() As LA.ICurrencyConverter
        If _converter IsNot Nothing AndAlso _convCode.Trim = _converter.CurrencyCode.Trim Then
        Else
            _converter = CNInfoList.GetConverter(_convCode, Me)
        End If
        Return _converter
    End Function
    ''' <summary>
    ''' There is no equality check here. Every assignment, even of the same code, resets ConvRate to
    ''' the converter's default rate and raises change events for both properties. Set ConvCode
    ''' before ConvRate, or a rate entered by hand is lost.
    ''' </summary>
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal Value As String)
            _convCode = Nz(Value, String.Empty)
            _convRate = GetCurrencyConverter.DefaultRate
            PropertyHasChanged("ConvCode")
            PropertyHasChanged("ConvRate")
        End Set
    End Property

    ''' <summary>
    ''' RateToleranceValidator checks this rate against the default rate of the current converter.
    ''' </summary>
    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal Value As Decimal)
            If Not _convRate.Equals(Value) Then
                _convRate = Value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like Amount, the getter shows the absolute value. The setter rounds with RoundOA for the
    ''' current _convCode, so the currency code must be in place before the amount is set, as
    ''' Fetch(XElement) does.
    ''' </summary>
    Public Property OtherAmt() As String
        Get
            Return Math.Abs(_otherAmt.Float).ToOtherAmountString(_convCode)
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _otherAmt.Equals(Value) Then
                _otherAmt.Text = Value
                _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                PropertyHasChanged("OtherAmt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalR0 to AnalR9 share one pattern. Nothing becomes empty, a change raises
    ''' PropertyHasChanged, and each field is validated by RValidator against its category, R0 to
    ''' R9. Fill_TCode writes the same fields without raising changes.
    ''' </summary>
    Public Property AnalR0() As String
        Get
            Return _AnalR0
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR0.Equals(Value) Then
                _AnalR0 = Value
                PropertyHasChanged("AnalR0")
            End If
        End Set
    End Property
    Public Property AnalR1() As String
        Get
            Return _AnalR1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR1.Equals(Value) Then
                _AnalR1 = Value
                PropertyHasChanged("AnalR1")
            End If
        End Set
    End Property
    Public Property AnalR2() As String
        Get
            Return _AnalR2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR2.Equals(Value) Then
                _AnalR2 = Value
                PropertyHasChanged("AnalR2")
            End If
        End Set
    End Property
    Public Property AnalR3() As String
        Get
            Return _AnalR3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR3.Equals(Value) Then
                _AnalR3 = Value
                PropertyHasChanged("AnalR3")
            End If
        End Set
    End Property
    Public Property AnalR4() As String
        Get
            Return _AnalR4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR4.Equals(Value) Then
                _AnalR4 = Value
                PropertyHasChanged("AnalR4")
            End If
        End Set
    End Property
    Public Property AnalR5() As String
        Get
            Return _AnalR5
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR5.Equals(Value) Then
                _AnalR5 = Value
                PropertyHasChanged("AnalR5")
            End If
        End Set
    End Property
    Public Property AnalR6() As String
        Get
            Return _AnalR6
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR6.Equals(Value) Then
                _AnalR6 = Value
                PropertyHasChanged("AnalR6")
            End If
        End Set
    End Property
    Public Property AnalR7() As String
        Get
            Return _AnalR7
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR7.Equals(Value) Then
                _AnalR7 = Value
                PropertyHasChanged("AnalR7")
            End If
        End Set
    End Property
    Public Property AnalR8() As String
        Get
            Return _AnalR8
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR8.Equals(Value) Then
                _AnalR8 = Value
                PropertyHasChanged("AnalR8")
            End If
        End Set
    End Property
    Public Property AnalR9() As String
        Get
            Return _AnalR9
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _AnalR9.Equals(Value) Then
                _AnalR9 = Value
                PropertyHasChanged("AnalR9")
            End If
        End Set
    End Property


#End Region

#Region " Base "

    ''' <summary>
    ''' CSLA uses this value as the line's identity, so it is the journal line number and not any
    ''' other field.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _jrnalLine
    End Function

    ''' <summary>
    ''' The signature is the account code alone, so two lines on the same account return the same
    ''' signature.
    ''' </summary>
    Public Function GetJISignature() As String
        Return _accntCode
    End Function

    ''' <summary>
    ''' Returns the stored amount when D_C is "D" and 0 otherwise, and the IIf result is converted
    ''' to Decimal. The amount goes through as stored, without Math.Abs.
    ''' </summary>
    Public ReadOnly Property Debit() As Decimal
        Get
            Return IIf(_dc.Trim.ToUpper = "D", _amount.Float, 0)
        End Get
    End Property

    Public ReadOnly Property Credit() As Decimal
        Get
            Return IIf(_dc.Trim.ToUpper = "C", _amount.Float, 0)
        End Get
    End Property

    ''' <summary>
    ''' A plain wrapper over _cleardown: it has no permission check and no change tracking, and
    ''' Nothing becomes empty.
    ''' </summary>
    Public Property InstallmentNo() As String
        Get
            Return _cleardown
        End Get
        Set(ByVal Value As String)
            _cleardown = Nz(Value, String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' True only when both signed amounts are zero. The memo amount is not part of the test.
    ''' </summary>
    Public Function IsZero() As Boolean
        Return SAmount = 0 AndAlso SOtherAmt = 0
    End Function

    ''' <summary>
    ''' Exposes CSLA MarkNew to the rest of the assembly.
    ''' </summary>
    Friend Sub SetAsNew()
        MyBase.MarkNew()
    End Sub

    ''' <summary>
    ''' Copies the line through the base Clone, marks the copy as a new child, adds it to this
    ''' line's parent, and then calls ApplyEdit on the copy. Parent must be an RE.ARJI, or the CType
    ''' cast throws. The copy keeps every field of the source, including _jrnalLine.
    ''' </summary>
    Public Function CloneLine() As ARJILine
        Dim ln As ARJILine = MyBase.Clone
        ln.MarkNew()
        ln.MarkAsChild()
        CType(Parent, RE.ARJI).AddLine(ln)
        ln.ApplyEdit()
        Return ln
    End Function

#End Region

#Region " Single Column Info "
    ''' <summary>
    ''' The signed other amount: positive for D, negative for C, and the raw stored value when D_C
    ''' is neither. A stored -40 with D_C "D" gives 40.
    ''' </summary>
    Public ReadOnly Property SOtherAmt() As Decimal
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
    ''' <summary>
    ''' Same sign rule applied to the base amount. ExecuteInsert sends this value negated, and
    ''' ToXMLRow writes it as it is.
    ''' </summary>
    Public ReadOnly Property SAmount() As Decimal
        Get
            If D_C.ToUpper.Trim.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                Return Math.Abs(_amount.Float)
            ElseIf D_C.ToUpper.Trim.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                Return -Math.Abs(_amount.Float)
            Else
                Return _amount.Float
            End If
        End Get
    End Property
    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function
    ''' <summary>
    ''' Integer form of the period from toSunPeriod. The insert uses the same conversion for
    ''' ENTRY_PRD, applied to the current period.
    ''' </summary>
    Public Function SunPeriod() As Integer
        Return _period.toSunPeriod
    End Function
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _transDate
    End Function

#End Region

#Region " TC..TH Validate/Fill for IL.. utility "
    ''' <summary>
    ''' Writes an analysis field by its category code, "R0" to "R9", bypassing the property setter.
    ''' That means no change event, no dirty mark and no rule check. Any other category is silently
    ''' ignored, and Nothing becomes empty. CheckRules can be called afterwards to validate the
    ''' written fields.
    ''' </summary>
    Friend Sub Fill_TCode(ByVal Category As String, ByVal value As String)
        Select Case Category
            Case "R0"
                _AnalR0 = Nz(value, String.Empty)
            Case "R1"
                _AnalR1 = Nz(value, String.Empty)
            Case "R2"
                _AnalR2 = Nz(value, String.Empty)
            Case "R3"
                _AnalR3 = Nz(value, String.Empty)
            Case "R4"
                _AnalR4 = Nz(value, String.Empty)
            Case "R5"
                _AnalR5 = Nz(value, String.Empty)
            Case "R6"
                _AnalR6 = Nz(value, String.Empty)
            Case "R7"
                _AnalR7 = Nz(value, String.Empty)
            Case "R8"
                _AnalR8 = Nz(value, String.Empty)
            Case "R9"
                _AnalR9 = Nz(value, String.Empty)
        End Select
    End Sub
    ''' <summary>
    ''' Rechecks only the listed properties; ClientId, ContractId, AccntCode and Amount are not
    ''' among them. It returns at once when the line is already invalid, so the recheck runs only on
    ''' a line that currently passes. Clearing _suppressValidation first makes the custom validators
    ''' do real work from then on.
    ''' </summary>
    Friend Sub CheckRules()
        If Not IsValid Then Return
        _suppressValidation = False
        ValidationRules.CheckRules("JrnalType")
        ValidationRules.CheckRules("D_C")
        ValidationRules.CheckRules("Period")
        ValidationRules.CheckRules("TransDate")
        ValidationRules.CheckRules("ConvCode")
        ValidationRules.CheckRules("ConvRate")
        ValidationRules.CheckRules("OtherAmt")
        ValidationRules.CheckRules("AnalR0")
        ValidationRules.CheckRules("AnalR1")
        ValidationRules.CheckRules("AnalR2")
        ValidationRules.CheckRules("AnalR3")
        ValidationRules.CheckRules("AnalR4")
        ValidationRules.CheckRules("AnalR5")
        ValidationRules.CheckRules("AnalR6")
        ValidationRules.CheckRules("AnalR7")
        ValidationRules.CheckRules("AnalR8")
        ValidationRules.CheckRules("AnalR9")
    End Sub
#End Region

#Region " Rules "

    ''' <summary>
    ''' Fails with "Missing conversion code" when there is a non-zero other amount but an empty
    ''' currency code. A zero other amount with no code passes.
    ''' </summary>
    Private Shared Function OtherAmtValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim tgt As ARJILine = DirectCast(Target, ARJILine)
        If tgt._suppressValidation Then Return True
        If tgt._otherAmt.Float <> 0 AndAlso String.IsNullOrEmpty(tgt._convCode) Then
            e.Description = ResStr("Missing conversion code")
            Return False
        End If
        Return True
    End Function
  
    ''' <summary>
    ''' Unless validation is suppressed, the decision is left to FA.ARInfoList.ContainsCode.
    ''' </summary>
    Private Shared Function AssetValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim tgt As ARJILine = CType(Target, ARJILine)
        If tgt._suppressValidation Then Return True
        Return FA.ARInfoList.ContainsCode(Target, e)
    End Function
    ''' <summary>
    ''' Generic rule for the analysis fields. The AnalRuleArg carries both the property name and the
    ''' category. Any category for which NDInfoList.NonValidated is true passes. Otherwise
    ''' CATMInfoList.ContainsLiveCode decides, using the same rule arguments.
    ''' </summary>
    Private Shared Function RValidator(Of T As ARJILine, _
                                       R As AnalRuleArg)(target As T, e As R) As Boolean
        Dim tgt As ARJILine = CType(target, ARJILine)
        If tgt._suppressValidation Then Return True
        Dim analysisCategory As String = e.AnalysisCategory
        Dim code As String = CallByName(target, e.PropertyName, CallType.Get)
        If NDInfoList.NonValidated(analysisCategory) Then Return True
        Return CATMInfoList.ContainsLiveCode(target, e)
    End Function
    ''' <summary>
    ''' Measures how far the entered rate is from the converter's default rate, as a percentage of
    ''' the default, and fails when that exceeds the tolerance from LDInfo. With default 1.25, rate
    ''' 1.30 and tolerance 3: 0.05 * 100 / 1.25 = 4, which is above 3, so the rule fails. A rate of
    ''' 1.28 gives 2.4 and passes.
    ''' </summary>
    Public Shared Function RateToleranceValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim tgt As ARJILine = CType(Target, ARJILine)
        If tgt._suppressValidation Then Return True
        Dim defaultCurrencyConvRate As Decimal = tgt.GetCurrencyConverter.DefaultRate
        Dim convToler As Decimal = LDInfo.GetLDInfo.ConvTolerance
        ' A tolerance of zero or less turns the check off, and a zero rate always passes.
        If convToler <= 0 Then Return True
        If tgt._convRate = 0 Then Return True

        ' A zero default rate passes the rule, which keeps the percentage from dividing by zero.
        If defaultCurrencyConvRate <> 0 Then
            If Math.Abs(tgt._convRate - defaultCurrencyConvRate) * 100 / defaultCurrencyConvRate > convToler Then
                e.Description = String.Format(ResStr("RATE_OVER_TOLERANCE"), convToler)
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
  
    End Function
    ''' <summary>
    ''' Registers the rules shared by every line. Priority 0 holds the required fields and the D_C
    ''' pattern. Priority 1 holds the lookups for period, date, currency code and rate tolerance,
    ''' which CSLA runs after the lower priority. Rules added without a priority get the default of
    ''' 0.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ClientId", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "JrnalType", 0)
        ValidationRules.AddRule(AddressOf JDInfoList.ContainsLiveCode, "JrnalType")
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "D_C", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TransDate", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Period", 0)
        ' Only one character passes, so the D_C setter has to leave the value trimmed and in upper
        ' case.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("D_C", "^[DC]$"), 0)
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period", 1)
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate", 1)
        ValidationRules.AddRule(AddressOf CNInfoList.ContainsCode, "ConvCode", 1)
        ValidationRules.AddRule(AddressOf RateToleranceValidator, "ConvRate", 1)
        ValidationRules.AddRule(AddressOf OtherAmtValidator, "OtherAmt")
        ' One RValidator per analysis field, each naming its property and category. Adding an
        ' analysis field needs a field, a property, a Fill_TCode case, a CheckRules line and a
        ' rule here.
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR0", "R0"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR1", "R1"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR2", "R2"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR3", "R3"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR4", "R4"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR5", "R5"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR6", "R6"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR7", "R7"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR8", "R8"))
        ValidationRules.AddRule(Of ARJILine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR9", "R9"))
    End Sub

    ''' <summary>
    ''' ContractId and ClientId each get one of two lookup rules. When CATMAPInfoList holds a
    ''' mapping for the plain name or the "ARJUI."-prefixed name, the mapped lookup
    ''' LKUInfoList.ContainsLiveCode is added at priority 2. Otherwise the direct list check is
    ''' added at the default priority. The choice is made at the moment the rules are added.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        Dim ctrCodeCATMAP As Boolean
        ctrCodeCATMAP = CATMAPInfoList.ContainsCode("ContractId", Nothing) OrElse CATMAPInfoList.ContainsCode("ARJUI.ContractId", Nothing)
        If ctrCodeCATMAP Then
            ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, "ContractId", 2)
        Else
            ValidationRules.AddRule(AddressOf CTRInfoList.ContainsCode, "ContractId")
        End If

        Dim clCodeCATMAP As Boolean
        clCodeCATMAP = CATMAPInfoList.ContainsCode("ClientId", Nothing) OrElse CATMAPInfoList.ContainsCode("ARJUI.ClientId", Nothing)
        If clCodeCATMAP Then
            ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, "ClientId", 2)
        Else
            ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, "ClientId")
        End If
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Creates a new line for the given journal type and passes the SuppressValidation flag to the
    ''' constructor.
    ''' </summary>
    Public Shared Function NewJILine(ByVal pJrnalType As String, Optional SuppressValidation As Boolean = False) As ARJILine
        Return New ARJILine(pJrnalType, SuppressValidation)
    End Function
    Friend Shared Function GetJILine(ByVal xele As XElement) As ARJILine
        Return New ARJILine(xele)
    End Function
    Friend Shared Function GetJILine(ByVal dr As DataRow, Optional SuppressValidation As Boolean = False) As ARJILine
        Return New ARJILine(dr, SuppressValidation)
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Loads a line from an XElement whose attribute names follow the property names; a missing
    ''' attribute becomes an empty string or zero. Order matters here. ConvCode is read before
    ''' OtherAmt, so RoundOA rounds for the right currency. Both amounts are set before Normalize_DC
    ''' derives D_C from their signs.
    ''' </summary>
    Private Sub Fetch(ByVal xele As XElement)
        Try
            _importkey = Nz(xele.@IMPORT_KEY, String.Empty).Trim
            _agentId = Nz(xele.@_agentId, String.Empty).Trim
            _clientId = Nz(xele.@ClientId, String.Empty).Trim
            _propertyId = Nz(xele.@PropertyId, String.Empty).Trim
            _contractId = Nz(xele.@ContractId, String.Empty).Trim
            _profInvNo = Nz(xele.@ProfInvNo, String.Empty).Trim
            _profInvDate.Text = Nz(xele.@ProfInvDate, String.Empty).Trim
            _invoiceNo = Nz(xele.@InvoiceNo, String.Empty).Trim
            _invoiceDate.Text = Nz(xele.@InvoiceDate, String.Empty).Trim
            _cleardown = Nz(xele.@InstallmentNo, String.Empty).Trim()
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
            ' ConvRate is read from the attribute instead of being reset to the converter's
            ' default, which the ConvCode property setter would do.
            _convRate = Nz(xele.@ConvRate, 0).Trim 'we haven't to get ConvRate  if it is empty
            Dim exNumStr As String
            exNumStr = Nz(xele.@Allocation, String.Empty).Trim
            ' Allocation is kept only when it is a single character that is a digit, a comma or W.
            ' "5" is kept; "12" is dropped and leaves _allocation unchanged.
            If exNumStr.MatchesRegExp("^[0-9,W]$", True) Then _allocation = exNumStr

            Dim exCntStr As String
            exCntStr = Nz(xele.@D_C, String.Empty).Trim
            
            ' These go through the property setters, so the values are rounded and change events
            ' fire. The DataRow load sets the amount text directly instead.
            OtherAmt = Nz(xele.@OtherAmt, "0").Trim
            Amount = Nz(xele.@Amount, "0").Trim
            Normalize_DC()
            ' Normalize_DC has already set D_C from the signs; when the source D_C disagrees,
            ' ReverseMe flips both amounts. Example: Amount "100", OtherAmt "0", D_C "C"
            ' normalizes to D, "C" differs, so the amount becomes -100 with D_C C. The pattern is
            ' not anchored, so any value containing D, C, R or a comma qualifies. "R" never equals
            ' a normalized D or C, so it always flips.
            If Not String.IsNullOrEmpty(exCntStr) AndAlso exCntStr.MatchesRegExp("[D,C,R,d,c,r]", True) Then
                If Not exCntStr.Equals(_dc, StringComparison.OrdinalIgnoreCase) Then ReverseMe()
            End If
            ' The entry user, date and period always come from the current context and today,
            ' never from the source.
            _jrnalSrce = velvatixContext.CurrentUserCode
            _entryDate.Text = Today.ToSunDate
            _entryPrd = SmartPeriod.CurrentPeriod
            _AnalR0 = Nz(xele.@AnalR0, String.Empty).Trim
            _AnalR1 = Nz(xele.@AnalR1, String.Empty).Trim
            _AnalR2 = Nz(xele.@AnalR2, String.Empty).Trim
            _AnalR3 = Nz(xele.@AnalR3, String.Empty).Trim
            _AnalR4 = Nz(xele.@AnalR4, String.Empty).Trim
            _AnalR5 = Nz(xele.@AnalR5, String.Empty).Trim
            _AnalR6 = Nz(xele.@AnalR6, String.Empty).Trim
            _AnalR7 = Nz(xele.@AnalR7, String.Empty).Trim
            _AnalR8 = Nz(xele.@AnalR8, String.Empty).Trim
            _AnalR9 = Nz(xele.@AnalR9, String.Empty).Trim
            _memoAmt.Text = Nz(xele.@_memoAmt, 0).Trim
            _extDate0.Text = Nz(xele.@_extDate0, String.Empty).Trim
            _extDate1.Text = Nz(xele.@_extDate1, String.Empty).Trim
            _extDate2.Text = Nz(xele.@_extDate2, String.Empty).Trim
            _extDate3.Text = Nz(xele.@_extDate3, String.Empty).Trim
            _extDate4.Text = Nz(xele.@_extDate4, String.Empty).Trim
            _extDesc0 = Nz(xele.@_extDesc0, String.Empty).Trim
            _extDesc1 = Nz(xele.@_extDesc1, String.Empty).Trim
            _extDesc2 = Nz(xele.@_extDesc2, String.Empty).Trim
            _extDesc3 = Nz(xele.@_extDesc3, String.Empty).Trim
            _extDesc4 = Nz(xele.@_extDesc4, String.Empty).Trim
            _docNumPref1 = Nz(xele.@_docNumPref1, String.Empty).Trim
            _docNumPref2 = Nz(xele.@_docNumPref2, String.Empty).Trim
            _docNumPref3 = Nz(xele.@_docNumPref3, String.Empty).Trim
            _docNumPref4 = Nz(xele.@_docNumPref4, String.Empty).Trim
            _docNumber1.Int = Nz(xele.@_docNumber1, 0).ToInteger
            _docNumber2.Int = Nz(xele.@_docNumber2, 0).ToInteger
            _docNumber3.Int = Nz(xele.@_docNumber3, 0).ToInteger
            _docNumber4.Int = Nz(xele.@_docNumber4, 0).ToInteger
        Catch ex As Exception
            ' Any failure is logged and rethrown, so a partly loaded line is never returned.
            TextLogger.Log(ex)
            Throw
        End Try
        ' One full rule check after the load. The setters that ran during the load checked their
        ' own rules while other fields were still unset.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The same load from a DataRow whose columns are named like the properties, with DNz turning
    ''' DBNull into the default. A column missing from the table makes the indexer throw, which
    ''' reaches the catch below. The SuppressValidation parameter, not the _suppressValidation
    ''' field, decides only whether the final rule check runs.
    ''' </summary>
    Private Sub Fetch(ByVal dr As DataRow, Optional SuppressValidation As Boolean = False)
        Try
            _importkey = DNz(dr("IMPORT_KEY"), String.Empty).Trim
            _agentId = DNz(dr("AgentId"), String.Empty).Trim
            _clientId = DNz(dr("ClientId"), String.Empty).Trim
            _propertyId = DNz(dr("PropertyId"), String.Empty).Trim
            _contractId = DNz(dr("ContractId"), String.Empty).Trim
            _profInvNo = DNz(dr("ProfInvNo"), String.Empty).Trim
            _profInvDate.Text = DNz(dr("ProfInvDate"), String.Empty).Trim
            _invoiceNo = DNz(dr("InvoiceNo"), String.Empty).Trim
            _invoiceDate.Text = DNz(dr("InvoiceDate"), String.Empty).Trim
            _cleardown = DNz(dr("InstallmentNo"), String.Empty).Trim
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
            ' Unlike the XML load, the amounts are written straight into the SmartFloat text,
            ' without the RoundOA and RoundBA rounding and without change events.
            _otherAmt.Text = Nz(DNz(dr("OtherAmt"), 0).Trim, 0)  'loosely read amount as SI can contain formatted value
            _amount.Text = Nz(DNz(dr("Amount"), 0).Trim, 0) 'loosely read amount as SI can contain formatted value
            Dim exCntStr As String = DNz(dr("D_C"), String.Empty).Trim
            ' Same sign reconciliation as the XML load: derive D_C from the amounts, then flip
            ' both when the source D_C differs.
            Normalize_DC()
            If Not String.IsNullOrEmpty(exCntStr) AndAlso exCntStr.MatchesRegExp("[D,C,R,d,c,r]", True) Then
                If Not exCntStr.Equals(_dc, StringComparison.OrdinalIgnoreCase) Then ReverseMe()
            End If
            _jrnalSrce = velvatixContext.CurrentUserCode
            _entryDate.Text = Today.ToSunDate
            _entryPrd = SmartPeriod.CurrentPeriod
            _AnalR0 = DNz(dr("AnalR0"), String.Empty).Trim
            _AnalR1 = DNz(dr("AnalR1"), String.Empty).Trim
            _AnalR2 = DNz(dr("AnalR2"), String.Empty).Trim
            _AnalR3 = DNz(dr("AnalR3"), String.Empty).Trim
            _AnalR4 = DNz(dr("AnalR4"), String.Empty).Trim
            _AnalR5 = DNz(dr("AnalR5"), String.Empty).Trim
            _AnalR6 = DNz(dr("AnalR6"), String.Empty).Trim
            _AnalR7 = DNz(dr("AnalR7"), String.Empty).Trim
            _AnalR8 = DNz(dr("AnalR8"), String.Empty).Trim
            _AnalR9 = DNz(dr("AnalR9"), String.Empty).Trim
            _memoAmt.Text = DNz(dr("MemoAmt"), 0).Trim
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
            _docNumber1.Int = DNz(dr("DocNumber1"), 0).ToInteger
            _docNumPref1 = DNz(dr("DocNumPref1"), String.Empty).Trim
            _docNumber2.Int = DNz(dr("DocNumber2"), 0).ToInteger
            _docNumPref2 = DNz(dr("DocNumPref2"), String.Empty).Trim
            _docNumber3.Int = DNz(dr("DocNumber3"), 0).ToInteger
            _docNumPref3 = DNz(dr("DocNumPref3"), String.Empty).Trim
            _docNumber4.Int = DNz(dr("DocNumber4"), 0).ToInteger
            _docNumPref4 = DNz(dr("DocNumPref4"), String.Empty).Trim

        Catch ex As Exception
            ' Load failures are logged and rethrown, so the caller never receives a partly filled
            ' line.
            TextLogger.Log("Fetch JI Line from datarow failed.Do you remember to decorate LILineInfo.BuildQD?")
            TextLogger.Log(ex.Message)
            Throw
        End Try

        ' When validation is suppressed, the broken-rule state is whatever the setters and earlier
        ' checks left behind.
        If Not SuppressValidation Then ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Runs the main insert procedure on the caller's connection, which must already be open for
    ''' ExecuteNonQuery. The Using block disposes the command. The parent supplies the journal
    ''' number and the status that sets the rough flag.
    ''' </summary>
    Friend Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection, ByVal parent As RE.ARJI)
        Using cm = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_ARJLine_Insert"
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Maps the fields to procedure parameters, trimming strings and sending dates and periods as
    ''' DBValue. SITE, REVERSAL, LOSS_GAIN, IN_USE_FLAG and ALLOC_IN_PROGRESS always go as empty
    ''' strings.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand, ByVal parent As RE.ARJI)
        cm.Parameters.AddWithValue("@SITE", String.Empty)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        ' The journal number comes from the parent, not from the line.
        cm.Parameters.AddWithValue("@JRNAL_NO", parent.JrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        ' The signed amount is negated on the way to the database: a 100 debit (SAmount 100) is
        ' written as -100, and a 100 credit as 100.
        cm.Parameters.AddWithValue("@AMOUNT", -1 * SAmount)
        cm.Parameters.AddWithValue("@D_C", _dc.Trim)
        cm.Parameters.AddWithValue("@ALLOCATION", _allocation.Trim)
        cm.Parameters.AddWithValue("@JRNAL_TYPE", _jrnalType.Trim)
        cm.Parameters.AddWithValue("@JRNAL_SRCE", _jrnalSrce.Trim)
        cm.Parameters.AddWithValue("@TREFERENCE", _treference.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
        ' ENTRY_PRD is the current period at the time of saving, not the _entryPrd captured when
        ' the line was loaded.
        cm.Parameters.AddWithValue("@ENTRY_PRD", SmartPeriod.CurrentPeriod.toSunPeriod)
        cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
        cm.Parameters.AddWithValue("@ALLOC_DATE", _allocDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_PERIOD", _allocPeriod.DBValue)
        cm.Parameters.AddWithValue("@ASSET_IND", _assetInd.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub.Trim)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@OTHER_AMT", -1 * SOtherAmt) '2009-04-24
        ' OTHER_AMT, just above, is negated in the same way as AMOUNT.
        cm.Parameters.AddWithValue("@OTHER_DP", _otherDp.Trim)
        cm.Parameters.AddWithValue("@CLEARDOWN", _cleardown)
        cm.Parameters.AddWithValue("@REVERSAL", "")
        cm.Parameters.AddWithValue("@LOSS_GAIN", "")
        ' The rough flag follows the parent: "Y" when its status is ARJStatus.PostRough and empty
        ' otherwise, and the field keeps that value after the insert.
        If parent._status = ARJStatus.PostRough Then _roughFlag = "Y" Else _roughFlag = String.Empty
        cm.Parameters.AddWithValue("@ROUGH_FLAG", _roughFlag.Trim)
        cm.Parameters.AddWithValue("@IN_USE_FLAG", "")
        cm.Parameters.AddWithValue("@ANAL_R0", _AnalR0.Trim)
        cm.Parameters.AddWithValue("@ANAL_R1", _AnalR1.Trim)
        cm.Parameters.AddWithValue("@ANAL_R2", _AnalR2.Trim)
        cm.Parameters.AddWithValue("@ANAL_R3", _AnalR3.Trim)
        cm.Parameters.AddWithValue("@ANAL_R4", _AnalR4.Trim)
        cm.Parameters.AddWithValue("@ANAL_R5", _AnalR5.Trim)
        cm.Parameters.AddWithValue("@ANAL_R6", _AnalR6.Trim)
        cm.Parameters.AddWithValue("@ANAL_R7", _AnalR7.Trim)
        cm.Parameters.AddWithValue("@ANAL_R8", _AnalR8.Trim)
        cm.Parameters.AddWithValue("@ANAL_R9", _AnalR9.Trim)

        cm.Parameters.AddWithValue("@POSTING_DATE", _postingDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_IN_PROGRESS", "")
        cm.Parameters.AddWithValue("@HOLD_REF", _holdRef)
        cm.Parameters.AddWithValue("@HOLD_OP_ID", _holdOpId.Trim)
    End Sub

    ''' <summary>
    ''' A second insert, for the extension columns, keyed by the same journal number and line.
    ''' Nothing here ties the two inserts together; the caller decides whether both run and in what
    ''' order.
    ''' </summary>
    Friend Sub ExecuteInsert_Ext(ByVal cn As SqlClient.SqlConnection, ByVal parent As RE.ARJI)
        Using cm = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_ARJLine_EXT_Insert"
            AddInsertParameters_Ext(cm, parent)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters_Ext(ByVal cm As SqlClient.SqlCommand, ByVal parent As RE.ARJI)
        cm.Parameters.AddWithValue("@SITE", String.Empty)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@JRNAL_NO", parent.JrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        ' MEMO_AMT uses the signed SMemoAmt, negated like the amounts in the main insert.
        cm.Parameters.AddWithValue("@MEMO_AMT", -1 * SMemoAmt)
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
        ' Both timestamps come from the local clock at the time the parameters are built.
        cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
        cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", Now)
    End Sub

    ''' <summary>
    ''' Update runs the same insert procedure as a new line; no update statement is issued.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlClient.SqlConnection, ByVal parent As RE.ARJI)
        ExecuteInsert(cn, parent)
    End Sub

    ''' <summary>
    ''' Flips the sign of both amounts and derives D_C again, so a 100 debit becomes a 100 credit.
    ''' The memo amount itself is not flipped, but SMemoAmt takes its sign from D_C, so its signed
    ''' value flips too.
    ''' </summary>
    Public Sub ReverseMe()
        _otherAmt.Float = _otherAmt.Float * -1
        _amount.Float = _amount.Float * -1
        Normalize_DC()
    End Sub

    ''' <summary>
    ''' When the other amount is non-zero, its sign wins and the base amount is forced to match.
    ''' Only when it is zero does the base amount's sign decide, and zero counts as a debit. For
    ''' example, other amount -50 with amount 200 gives amount -200 and D_C C. D_C is set through
    ''' its property, so change events and rules fire.
    ''' </summary>
    Public Sub Normalize_DC()
        If _otherAmt.Float > 0 Then
            _amount.Float = Math.Abs(_amount.Float)
            D_C = "D"
        ElseIf _otherAmt.Float < 0 Then
            _amount.Float = -Math.Abs(_amount.Float)
            D_C = "C"
        Else
            If _amount.Float >= 0 Then
                D_C = "D"
            Else
                D_C = "C"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the line as a single row element whose attribute names follow the property names.
    ''' Amounts are signed but not negated, unlike in the insert. A credit of 100 is written as -100
    ''' with D_C "C"; read back, Normalize_DC gives C, which matches, so nothing flips. JrnalNo is
    ''' always written as 0, and the extension dates use DBValueInt.
    ''' </summary>
    Friend Function ToXMLRow() As XElement
        Dim xele = <row ClientId=<%= _clientId %>
                       AgentId=<%= _agentId %>
                       PropertyId=<%= _propertyId %>
                       ContractId=<%= _contractId %>
                       ProfInvNo=<%= _profInvNo %>
                       ProfInvDate=<%= _profInvDate.DBValue %>
                       InvoiceNo=<%= _invoiceNo %>
                       InvoiceDate=<%= _invoiceDate.DBValue %>
                       AccntCode=<%= _accntCode %>
                       Period=<%= _period.DBValue %>
                       TransDate=<%= _transDate.DBValue %>
                       JrnalNo=<%= 0 %>
                       JrnalLine=<%= JrnalLine %>
                       Amount=<%= SAmount %>
                       D_C=<%= _dc %>
                       Allocation=<%= _allocation %>
                       JrnalType=<%= _jrnalType %>
                       JrnalSrce=<%= _jrnalSrce %>
                       Treference=<%= _treference %>
                       Descriptn=<%= _descriptn %>
                       EntryDate=<%= _entryDate.DBValue %>
                       EntryPrd=<%= _entryPrd %>
                       DueDate=<%= _dueDate.DBValue %>
                       AssetInd=<%= _assetInd %>
                       AssetCode=<%= _assetCode %>
                       AssetSub=<%= _assetSub %>
                       ConvCode=<%= _convCode %>
                       ConvRate=<%= ConvRate %>
                       OtherAmt=<%= SOtherAmt %>
                       InstallmentNo=<%= _cleardown %>
                       AnalR0=<%= _AnalR0 %>
                       AnalR1=<%= _AnalR1 %>
                       AnalR2=<%= _AnalR2 %>
                       AnalR3=<%= _AnalR3 %>
                       AnalR4=<%= _AnalR4 %>
                       AnalR5=<%= _AnalR5 %>
                       AnalR6=<%= _AnalR6 %>
                       AnalR7=<%= _AnalR7 %>
                       AnalR8=<%= _AnalR8 %>
                       AnalR9=<%= _AnalR9 %>
                       MemoAmt=<%= _memoAmt.Float %>
                       DocNumPref1=<%= _docNumPref1 %>
                       DocNumber1=<%= _docNumber1.Text %>
                       DocNumPref2=<%= _docNumPref2 %>
                       DocNumber2=<%= _docNumber2.Text %>
                       DocNumPref3=<%= _docNumPref3 %>
                       DocNumber3=<%= _docNumber3.Text %>
                       DocNumPref4=<%= _docNumPref4 %>
                       DocNumber4=<%= _docNumber4.Text %>
                       ExtDate0=<%= _extDate0.DBValueInt %>
                       ExtDate1=<%= _extDate1.DBValueInt %>
                       ExtDate2=<%= _extDate2.DBValueInt %>
                       ExtDate3=<%= _extDate3.DBValueInt %>
                       ExtDate4=<%= _extDate4.DBValueInt %>
                       ExtDesc0=<%= _extDesc0 %>
                       ExtDesc1=<%= _extDesc1 %>
                       ExtDesc2=<%= _extDesc2 %>
                       ExtDesc3=<%= _extDesc3 %>
                       ExtDesc4=<%= _extDesc4 %>/>
        Return xele
    End Function


#End Region

#Region " Rule Data from EXT "

    ''' <summary>
    ''' Memo amount for the extension columns. Unlike Amount, its getter keeps the sign, and its
    ''' setter does not round.
    ''' </summary>
    Private _memoAmt As SmartFloat
    Public Property MemoAmt() As String
        Get
            Return _memoAmt.Float.ToBusinessAmountStr
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MemoAmt", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _memoAmt.Equals(Value) Then
                _memoAmt.Text = Value
                PropertyHasChanged("MemoAmt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same sign rule as SAmount, applied to the memo amount, so the result follows D_C and not the
    ''' stored sign.
    ''' </summary>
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

    ''' <summary>
    ''' The four prefix and number pairs are written by ExecuteInsert_Ext and ToXMLRow, and read
    ''' back by both Fetch overloads.
    ''' </summary>
    Private _docNumPref1 As String
    Public Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref1.Equals(Value) Then
                _docNumPref1 = Value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property

    Private _docNumPref2 As String
    Public Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref2.Equals(Value) Then
                _docNumPref2 = Value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property

    Private _docNumPref3 As String
    Public Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref3.Equals(Value) Then
                _docNumPref3 = Value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property

    Private _docNumPref4 As String
    Public Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref4.Equals(Value) Then
                _docNumPref4 = Value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as a SmartInt32. Nothing becomes 0 through Nz, so clearing the number gives zero rather
    ''' than an empty value.
    ''' </summary>
    Private _docNumber1 As SmartInt32
    Public Property DocNumber1() As String
        Get
            Return _docNumber1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber1", True)
            Value = Nz(Value, 0)
            If Not _docNumber1.Equals(Value) Then
                _docNumber1.Text = Value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property

    Private _docNumber2 As SmartInt32
    Public Property DocNumber2() As String
        Get
            Return _docNumber2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber2", True)
            Value = Nz(Value, 0)
            If Not _docNumber2.Equals(Value) Then
                _docNumber2.Text = Value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property

    Private _docNumber3 As SmartInt32
    Public Property DocNumber3() As String
        Get
            Return _docNumber3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber3", True)
            Value = Nz(Value, 0)
            If Not _docNumber3.Equals(Value) Then
                _docNumber3.Text = Value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property

    Private _docNumber4 As SmartInt32
    Public Property DocNumber4() As String
        Get
            Return _docNumber4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber4", True)
            Value = Nz(Value, 0)
            If Not _docNumber4.Equals(Value) Then
                _docNumber4.Text = Value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The five extension descriptions follow the Common Property setter pattern and are trimmed on
    ''' load and on insert.
    ''' </summary>
    Private _extDesc0 As String
    Public Property ExtDesc0() As String
        Get
            Return _extDesc0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc0.Equals(Value) Then
                _extDesc0 = Value
                PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property

    Private _extDesc1 As String
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc1.Equals(Value) Then
                _extDesc1 = Value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Private _extDesc2 As String
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc2.Equals(Value) Then
                _extDesc2 = Value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Private _extDesc3 As String
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc3.Equals(Value) Then
                _extDesc3 = Value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Private _extDesc4 As String
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc4.Equals(Value) Then
                _extDesc4 = Value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The text is parsed into a SmartDate. ExecuteInsert_Ext writes its DBValue, while ToXMLRow
    ''' writes DBValueInt.
    ''' </summary>
    Private _extDate0 As SmartDate
    Public Property ExtDate0() As String
        Get
            Return _extDate0.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate0.Equals(Value) Then
                _extDate0.Text = Value
                PropertyHasChanged("ExtDate0")
            End If
        End Set
    End Property

    Private _extDate1 As SmartDate
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate1.Equals(Value) Then
                _extDate1.Text = Value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Private _extDate2 As SmartDate
    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate2.Equals(Value) Then
                _extDate2.Text = Value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Private _extDate3 As SmartDate
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate3.Equals(Value) Then
                _extDate3.Text = Value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Private _extDate4 As SmartDate
    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate4.Equals(Value) Then
                _extDate4.Text = Value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property

    Private _lastChangeDatetime As SmartDate
    Private _originatedDatetime As SmartDate

#End Region

End Class
End Namespace
