' Holds one forecast row of the velvatix_WBI_FORECAST table, picked by DTB, SITE and the record
' type "E", as an editable CSLA business object. Its string properties sit over SmartDate,
' SmartPeriod and SmartFloat fields. Property setters mark the object dirty and re-run its rules,
' and FCV_PropertyChanged then keeps the period, the two amounts and the conversion rate in step.
' Rows have Day, Month or Year phasing levels: Month and Year rows are built in memory as headers,
' and a phasing amount entered on a header inside an FCVs parent becomes a new Day row. Rows are
' saved alone through the data portal or by a parent through the Friend Insert and Update methods,
' and both paths number new rows as MAX(ID)+1 within DTB and SITE.
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Namespace PCM
<Serializable()> Partial Public Class FCV
    Inherits BusinessBase(Of FCV)
    Implements IGenPartObject
    Implements IComparable
    Implements ICurrencyConvertable
    Implements IDocLink


#Region " Business Methods "


#Region " Methods :: Synchronized properties"

    ''' <summary>
    ''' Database and site keys copied from the fetched row. DataPortal_Fetch and DataPortal_Delete
    ''' fall back to the context's BE code and site when these are Nothing, while both insert paths
    ''' fall back to an empty string.
    ''' </summary>
    Dim _DTB As String
    Dim _SITE As String

    ''' <summary>
    ''' Sent with every insert and update and required by DataPortal_Fetch. The MAX(ID), delete and
    ''' KeyDuplicated queries do not filter on it, so ids are numbered across all record types of a
    ''' DTB and SITE.
    ''' </summary>
    Friend Const _REC_TYPE As String = "E"

    ''' <summary>
    ''' Row number within DTB and SITE: 0 for objects from NewFCV(0) and CloneFCV, negative for rows
    ''' made by SplitAmount and SplitTransAmount, and replaced by MAX(ID)+1 when a row is inserted.
    ''' </summary>
    Friend _id As Int32
    ''' <summary>
    ''' DataObjectField(True, True) tells data-binding tools that Id is the primary key and an
    ''' identity value.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property Id() As Int32
        Get
            Return _id
        End Get
    End Property


    Dim _wbsId As String
    Public Property WbsId() As String
        Get
            Return _wbsId
        End Get
        Set(ByVal value As String)
            ' Each string setter in this region follows one pattern. CanWriteProperty with True
            ' throws when the user may not write the property. Nothing is stored as an empty
            ' string. PropertyHasChanged runs only on a real change; it marks the object dirty,
            ' re-checks that property's rules and raises PropertyChanged for FCV_PropertyChanged.
            CanWriteProperty("WbsId", True)
            If value Is Nothing Then value = String.Empty
            If Not _wbsId.Equals(value) Then
                _wbsId = value
                PropertyHasChanged("WbsId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a table column. GetFCV, Convert_WBI_BudgetCode and NewPhasingMonth derive it from the
    ''' WBS info of _wbsId, and ValidateWbsCode requires it on Day rows.
    ''' </summary>
    Private _budgetCode As String

    Public Property BudgetCode() As String
        Get
            Return _budgetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BudgetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _budgetCode.Equals(value) Then
                _budgetCode = value
                PropertyHasChanged("BudgetCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looks up WBIInfoList by the current _wbsId; the callers in this class read WbsCode from the
    ''' result straight away.
    ''' </summary>
    Public Function GetWbsInfo() As WBIInfo
        Return WBIInfoList.GetWBIInfo(_wbsId)
    End Function


    Dim _referenceNo As String
    Public Property ReferenceNo() As String
        Get
            Return _referenceNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReferenceNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _referenceNo.Equals(value) Then
                _referenceNo = value
                PropertyHasChanged("ReferenceNo")
            End If
        End Set
    End Property


    Dim _descriptn As String
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property


    Dim _apprStatus As String
    ''' <summary>
    ''' Read-only from outside. MarkedAsDone sets it to "Done", ZClear and CloneFCV clear it, and
    ''' CheckStatusBeforeEditing refuses edits when it is "Done".
    ''' </summary>
    Public ReadOnly Property ApprStatus() As String
        Get
            Return _apprStatus
        End Get
    End Property


    Dim _apprDate As SmartDate
    ''' <summary>
    ''' Exposed only as text. FetchObject, both MarkedAsDone overloads, ZClear and CloneFCV are the
    ''' only writers.
    ''' </summary>
    Public ReadOnly Property ApprDate() As String
        Get
            Return _apprDate.Text
        End Get
    End Property


    Dim _finishDate As SmartDate
    Public Property FinishDate() As String
        Get
            Return _finishDate.Text
        End Get
        Set(ByVal value As String)
            ' FetchObject does not read _finishDate and AddInsertParameters does not send it.
            ' Setting it makes FCV_PropertyChanged overwrite Period from it, and the instance
            ' MarkedAsDone copies it into the approval date.
            CanWriteProperty("FinishDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _finishDate.Equals(value) Then
                _finishDate.Text = value
                PropertyHasChanged("FinishDate")
            End If
        End Set
    End Property


    Dim _apprNotes As String
    Public Property ApprNotes() As String
        Get
            Return _apprNotes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprNotes", True)
            If value Is Nothing Then value = String.Empty
            If Not _apprNotes.Equals(value) Then
                _apprNotes = value
                PropertyHasChanged("ApprNotes")
            End If
        End Set
    End Property


    Dim _apprBy As String
    Public ReadOnly Property ApprBy() As String
        Get
            Return _apprBy
        End Get
    End Property


    Dim _effectiveDate As SmartDate
    Public Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
        Set(ByVal value As String)
            ' EffectiveDate and ForecastDate both read and write _effectiveDate and differ only in
            ' the property name they raise; FCV_PropertyChanged handles both names alike.
            CanWriteProperty("EffectiveDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _effectiveDate.Equals(value) Then
                _effectiveDate.Text = value
                PropertyHasChanged("EffectiveDate")
            End If
        End Set
    End Property
    'innitial forecast date
    Public Property ForecastDate() As String
        Get
            Return _effectiveDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ForecastDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _effectiveDate.Equals(value) Then
                _effectiveDate.Text = value
                PropertyHasChanged("ForecastDate")
            End If
        End Set
    End Property


    Dim _period As SmartPeriod
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            ' Can be set directly, but FCV_PropertyChanged overwrites it after date changes; see
            ' that handler for when an existing period is kept.
            CanWriteProperty("Period", True)
            If value Is Nothing Then value = String.Empty
            If Not _period.Equals(value) Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property


    Dim _convCode As String
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Amount in the currency named by ConvCode. The setter rounds it with RoundOA for that
    ''' currency, and FCV_PropertyChanged then recomputes _amount from it.
    ''' </summary>
    Friend _transAmount As SmartFloat
    Public Property TransAmount() As String
        Get
            Return _transAmount.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransAmount", True)
            If value Is Nothing Then value = String.Empty
            If Not _transAmount.Equals(value) Then
                _transAmount.Text = value
                ' Rounding depends on ConvCode, so the currency must be set before the amount.
                ' Changing ConvCode afterwards zeroes both amounts in FCV_PropertyChanged.
                _transAmount.Float = _transAmount.Float.RoundOA(Me.ConvCode)
                PropertyHasChanged("TransAmount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Base amount, rounded by RoundBA and shown through ToDec3Str. FCV_PropertyChanged derives
    ''' TransAmount or ConvRate from it, depending on the parent and on whether TransAmount is zero.
    ''' </summary>
    Friend _amount As SmartFloat
    Public Property Amount() As String
        Get
            Return _amount.Float.ToDec3Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty
            If Not _amount.Equals(value) Then
                _amount.Text = value
                _amount.Float = _amount.Float.RoundBA
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The rate is kept non-negative on both write and read, and FCV_PropertyChanged applies
    ''' Math.Abs to each rate it derives. For example, setting -1.25 stores 1.25.
    ''' </summary>
    Dim _convRate As Decimal
    Public Property ConvRate() As Decimal
        Get
            Return Math.Abs(_convRate)
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ConvRate", True)
            If Not _convRate.Equals(value) Then
                _convRate = Math.Abs(value)
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Value1 to Value5 are not converted between currencies. They only count towards
    ''' AmountValidation, which the dependencies in AddSharedCommonRules re-run when one of them
    ''' changes.
    ''' </summary>
    Dim _value1 As SmartFloat
    Public Property Value1() As String
        Get
            Return _value1.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            If Not _value1.Equals(value) Then
                _value1.Text = value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    Dim _value2 As SmartFloat
    Public Property Value2() As String
        Get
            Return _value2.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2.Equals(value) Then
                _value2.Text = value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property

    Dim _value3 As SmartFloat
    Public Property Value3() As String
        Get
            Return _value3.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3.Equals(value) Then
                _value3.Text = value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property

    Dim _value4 As SmartFloat
    Public Property Value4() As String
        Get
            Return _value4.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4.Equals(value) Then
                _value4.Text = value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property

    Dim _value5 As SmartFloat
    Public Property Value5() As String
        Get
            Return _value5.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5.Equals(value) Then
                _value5.Text = value
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalB0 to AnalB9 are stored and saved trimmed. Any rule on them comes from the ClassSchema
    ''' loop in AddBusinessRules.
    ''' </summary>
    Dim _analB0 As String
    Public Property AnalB0() As String
        Get
            Return _analB0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB0.Equals(value) Then
                _analB0 = value
                PropertyHasChanged("AnalB0")
            End If
        End Set
    End Property

    Dim _analB1 As String
    Public Property AnalB1() As String
        Get
            Return _analB1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB1.Equals(value) Then
                _analB1 = value
                PropertyHasChanged("AnalB1")
            End If
        End Set
    End Property

    Dim _analB2 As String
    Public Property AnalB2() As String
        Get
            Return _analB2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB2.Equals(value) Then
                _analB2 = value
                PropertyHasChanged("AnalB2")
            End If
        End Set
    End Property

    Dim _analB3 As String
    Public Property AnalB3() As String
        Get
            Return _analB3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB3.Equals(value) Then
                _analB3 = value
                PropertyHasChanged("AnalB3")
            End If
        End Set
    End Property

    Dim _analB4 As String
    Public Property AnalB4() As String
        Get
            Return _analB4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB4.Equals(value) Then
                _analB4 = value
                PropertyHasChanged("AnalB4")
            End If
        End Set
    End Property

    Dim _analB5 As String
    Public Property AnalB5() As String
        Get
            Return _analB5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB5.Equals(value) Then
                _analB5 = value
                PropertyHasChanged("AnalB5")
            End If
        End Set
    End Property

    Dim _analB6 As String
    Public Property AnalB6() As String
        Get
            Return _analB6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB6.Equals(value) Then
                _analB6 = value
                PropertyHasChanged("AnalB6")
            End If
        End Set
    End Property

    Dim _analB7 As String
    Public Property AnalB7() As String
        Get
            Return _analB7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB7.Equals(value) Then
                _analB7 = value
                PropertyHasChanged("AnalB7")
            End If
        End Set
    End Property

    Dim _analB8 As String
    Public Property AnalB8() As String
        Get
            Return _analB8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB8.Equals(value) Then
                _analB8 = value
                PropertyHasChanged("AnalB8")
            End If
        End Set
    End Property

    Dim _analB9 As String
    Public Property AnalB9() As String
        Get
            Return _analB9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalB9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analB9.Equals(value) Then
                _analB9 = value
                PropertyHasChanged("AnalB9")
            End If
        End Set
    End Property


    Dim _entryBy As String
    Public Property EntryBy() As String
        Get
            Return _entryBy
        End Get
        Set(ByVal value As String)
            ' CloneFCV sets this to the current user code; otherwise it keeps the loaded or
            ' assigned value.
            CanWriteProperty("EntryBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _entryBy.Equals(value) Then
                _entryBy = value
                PropertyHasChanged("EntryBy")
            End If
        End Set
    End Property


    Dim _entryDate As SmartDate
    Public Property EntryDate() As String
        Get
            Return _entryDate.Text
        End Get
        Set(ByVal value As String)
            ' Loaded from ENTRY_DATE, but AddInsertParameters sends today's date instead of this
            ' field.
            CanWriteProperty("EntryDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _entryDate.Equals(value) Then
                _entryDate.Text = value
                PropertyHasChanged("EntryDate")
            End If
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The base class uses this as the object's identity value. The id is zero-padded to eight
    ''' digits, so id 42 gives "00000042".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0:00000000}", _id)
    End Function

    ''' <summary>
    ''' Orders by id number. The argument's ToString is trimmed and converted through Nz with 0 as
    ''' the fallback, so a padded string such as "00000012" against id 5 returns -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim aID As String = IDObject.ToString
        Dim bID As Integer = Nz(aID.Trim, 0)
        If _id < bID Then Return -1
        If _id > bID Then Return 1
        Return 0
    End Function

#Region "Sharing"
    ''' <summary>
    ''' Fails only when every amount field is zero. Absolute values stop opposite signs from
    ''' cancelling: Amount 50 with Value1 -50 gives absTotal 100 and passes, where a plain sum of 0
    ''' would fail.
    ''' </summary>
    Private Shared Function AmountValidation(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim felm As FCV = DirectCast(target, FCV)
        Dim absTotal As Decimal = Math.Abs(felm._amount.Float) + Math.Abs(felm._transAmount.Float) + Math.Abs(felm._phasingAmt.Float)
        absTotal += Math.Abs(felm._value1.Float) + Math.Abs(felm._value2.Float) + Math.Abs(felm._value3.Float) + Math.Abs(felm._value4.Float) + Math.Abs(felm._value5.Float)
        If absTotal = 0 Then
            e.Description = SatResourceProxy.ResStr("You must enter value to atleast one of value boxes.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The budget code, period and date rules apply only to Day rows, so Month and Year headers
    ''' with placeholder text always pass. A Day row needs a non-empty BudgetCode, which
    ''' WBIInfoList.ContainsBudgetCode then checks.
    ''' </summary>
    Private Shared Function ValidateWbsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

        Dim qEleme As FCV = DirectCast(Target, FCV)
        If qEleme._phasingLevel <> PhasingLevel.Day Then Return True

        If String.IsNullOrEmpty(qEleme.BudgetCode) Then
            e.Description = SatResourceProxy.ResStr("WBS Code is required")
            Return False
        End If
        Return WBIInfoList.ContainsBudgetCode(Target, e)

    End Function

    ''' <summary>
    ''' Skipped for header rows, like ValidateWbsCode. For Day rows the decision passes to
    ''' LDInfo.ContainsValidPeriod with the same target and rule arguments.
    ''' </summary>
    Private Shared Function ValidatePeriod(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim qEleme As FCV = DirectCast(Target, FCV)
        If qEleme._phasingLevel <> PhasingLevel.Day Then Return True

        Return LDInfo.ContainsValidPeriod(Target, e)
    End Function

    ''' <summary>
    ''' Same header skip; for Day rows LDInfo.ContainsValidDate decides.
    ''' </summary>
    Private Shared Function ValidateDate(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim qEleme As FCV = DirectCast(Target, FCV)
        If qEleme._phasingLevel <> PhasingLevel.Day Then Return True
        Return LDInfo.ContainsValidDate(Target, e)
    End Function
    ''' <summary>
    ''' Registers the rules particular to this class. AddBusinessRules calls it before adding the
    ''' schema-driven rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf ValidateWbsCode, "BudgetCode")
        ValidationRules.AddRule(AddressOf ValidatePeriod, "Period")
        ValidationRules.AddRule(AddressOf ValidateDate, "EffectiveDate")

        ValidationRules.AddRule(AddressOf AmountValidation, "Amount")
        ' AddDependantProperty(x, "Amount") makes a rule check on x also re-run the Amount rules.
        ' After entering Value3 or TransAmount, AmountValidation is therefore re-evaluated and its
        ' error clears. The link runs one way only.
        ValidationRules.AddDependantProperty("Value1", "Amount")
        ValidationRules.AddDependantProperty("Value2", "Amount")
        ValidationRules.AddDependantProperty("Value3", "Amount")
        ValidationRules.AddDependantProperty("Value4", "Amount")
        ValidationRules.AddDependantProperty("Value5", "Amount")
        ValidationRules.AddDependantProperty("TransAmount", "Amount")

    End Sub
#End Region


    ''' <summary>
    ''' Adds rules from ClassSchema for each field at rising priorities, which CSLA runs lowest
    ''' first. Priority 0 covers required strings, 1 regex patterns, and 2 lookups for fields whose
    ''' names CATMAPInfoList lists.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' other validations applied here
        AddSharedCommonRules()
        For Each fld As ClassField In ClassSchema(Of FCV)._fieldList
            If fld.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(fld.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Plain construction with no data portal call and no rule check. NewPhasingMonth and
    ''' NewPhasingYear fill in the fields themselves.
    ''' </summary>
    Public Shared Function BlankFCV() As FCV
        Return New FCV
    End Function

    ''' <summary>
    ''' Runs DataPortal_Create, which stores the id and checks rules, then checks rules again so
    ''' broken rules are known before any edit.
    ''' </summary>
    Public Shared Function NewFCV(ByVal pId As String) As FCV
        Dim item As FCV
        item = DataPortal.Create(Of FCV)(New Criteria(pId))
        item.ValidationRules.CheckRules()
        Return item
    End Function

    ''' <summary>
    ''' Only trims the id before passing it on, so a Nothing id fails at Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As FCV
        Dim pId As String = ID.Trim
        Return NewFCV(pId)
    End Function

    ''' <summary>
    ''' After the fetch, the budget code is filled from the WBS info by field rather than by
    ''' property, so the object stays clean and no rule or change handler runs.
    ''' </summary>
    Public Shared Function GetFCV(ByVal pId As String) As FCV
        Dim item As FCV = DataPortal.Fetch(Of FCV)(New Criteria(pId))
        Dim wbsInfo As WBIInfo = item.GetWbsInfo
        item._budgetCode = item.GetWbsInfo.WbsCode
        Return item
    End Function

    Public Shared Function GetBO(ByVal ID As String) As FCV
        Dim pId As String = ID.Trim
        Return GetFCV(pId)
    End Function

    ''' <summary>
    ''' The data portal calls DataPortal_Delete on a fresh instance, so DTB and SITE come from the
    ''' context. The cached FCVInfoList is then invalidated.
    ''' </summary>
    Public Shared Sub DeleteFCV(ByVal pId As String)
        DataPortal.Delete(New Criteria(pId))
        FCVInfoList.InvalidateCache()
    End Sub


    ''' <summary>
    ''' Keeps WbsId and BudgetCode in step before a save. A non-empty WbsId wins and overwrites the
    ''' budget code. Only when WbsId is empty is it looked up from the budget code, and an unknown
    ''' code leaves it empty. The final CheckRules re-runs all rules, because the fields were
    ''' written directly.
    ''' </summary>
    Private Sub Convert_WBI_BudgetCode()
        If Not String.IsNullOrEmpty(_wbsId) Then
            Dim wbsInfo As WBIInfo = GetWbsInfo()
            _budgetCode = wbsInfo.WbsCode
        ElseIf Not String.IsNullOrEmpty(_budgetCode) Then
            If WBIInfoList.GetWBICodeDic.ContainsKey(_budgetCode) Then
                _wbsId = WBIInfoList.GetWBICodeDic.Item(_budgetCode).WbsId
            End If
        End If
        ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' Order matters here. The codes are synced first, so the dirty and validity checks see the
    ''' final values. A clean object is refused with a NOTDIRTY ValidationException, and an invalid
    ''' one stops with the broken-rules text. ApplyEdit closes any open edit level, which CSLA's
    ''' Save would reject. The caller must use the object returned by the base Save.
    ''' </summary>
    Public Overrides Function Save() As FCV

        Convert_WBI_BudgetCode()
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then ExceptionThower.BusinessRuleStop(BrokenRulesCollection.ToString)

        ApplyEdit()
        FCVInfoList.InvalidateCache()

        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' Clone for another WBS. Only _wbsId changes, so BudgetCode keeps the source's code until Save
    ''' runs Convert_WBI_BudgetCode.
    ''' </summary>
    Public Function CloneFCV(ByVal pWbsId As String) As FCV
        Dim item As FCV = CloneFCV()
        item._wbsId = pWbsId
        Return item
    End Function

    ''' <summary>
    ''' Deep copy through CSLA's serialization clone, turned into a new unsaved Day row. The id
    ''' becomes 0 until insert, the approval fields are cleared, and EntryBy is set to the current
    ''' user. Amounts, dates, codes and the phasing amount carry over. MarkNew makes the next save
    ''' an insert, and ApplyEdit leaves no open edit level.
    ''' </summary>
    Public Function CloneFCV() As FCV

        Dim item As FCV = MyBase.Clone()
        item._phasingLevel = PhasingLevel.Day
        item._id = 0
        item._apprStatus = String.Empty
        item._apprNotes = String.Empty
        item._apprDate.Text = String.Empty
        item._apprBy = String.Empty

        item._entryBy = Context.velvatixContext.CurrentUserCode
        item.MarkNew()
        item.ValidationRules.CheckRules()
        item.ApplyEdit()
        Return item
    End Function

    Public Shared Function NewForecastValue(ByVal pWBI As String) As FCV
        Dim item As FCV = NewFCV(0)
        ' WbsId and BudgetCode are set through their properties, so the new row is dirty and both
        ' property rules run.
        item.WbsId = pWBI
        Dim qWbs As WBIInfo = item.GetWbsInfo
        item.BudgetCode = qWbs.WbsCode
        Return item
    End Function

#End Region

#Region "Criteria"

    ''' <summary>
    ''' Carries only the id. The String constructor converts it to Int32 implicitly, so "12" becomes
    ''' 12 and a non-numeric string throws InvalidCastException.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _id As Int32


        Public Sub New(ByVal pId As String)
            _id = pId
        End Sub
    End Class

#End Region

#Region " Data Access "

#Region " Create "

    ''' <summary>
    ''' RunLocal keeps creation on the client; it only stores the id and checks rules, with no
    ''' database access.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _id = criteria._id
        ValidationRules.CheckRules()
    End Sub
#End Region

#Region " Fetch "

    ''' <summary>
    ''' Reads the one row matching DTB, SITE, REC_TYPE and ID into this object through FetchObject.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_WBI_FORECAST WHERE DTB=@DTB AND SITE=@SITE AND REC_TYPE=@REC_TYPE AND ID=@ID"
                ' A new object takes DTB and SITE from the context when it is made. Should either
                ' be missing, the current context's BE code and site are used instead.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, If(Context.velvatixContext.CurrentBECode, String.Empty)))
                cm.Parameters.AddWithValue("@SITE", If(_SITE, If(Context.velvatixContext.MySite, String.Empty)))
                cm.Parameters.AddWithValue("@REC_TYPE", _REC_TYPE)
                cm.Parameters.AddWithValue("@ID", criteria._id)

                ' fill business object, FetchObject() is called to populate the properties
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    dr.Read()
                    FetchObject(dr)
                End Using
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Strings are trimmed as they load. Dates and the period arrive as Int32 and amounts as
    ''' Decimal, and each goes into its Smart type through Text. _budgetCode, _finishDate and the
    ''' phasing fields are not read here.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        _DTB = dr.GetString("DTB")
        _SITE = dr.GetString("SITE")

        _id = dr.GetInt32("ID")
        _wbsId = dr.GetString("WBS_ID").Trim
        _referenceNo = dr.GetString("REFERENCE_NO").Trim
        _descriptn = dr.GetString("DESCRIPTN").Trim
        _apprStatus = dr.GetString("APPR_STATUS").Trim
        _apprDate.Text = dr.GetInt32("APPR_DATE")
        _apprNotes = dr.GetString("APPR_NOTES").Trim
        _apprBy = dr.GetString("APPR_BY").Trim
        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
        _period.Text = dr.GetInt32("PERIOD")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").Trim
        _convRate = dr.GetDecimal("CONV_RATE")
        _value1.Text = dr.GetDecimal("VALUE_1")
        _value2.Text = dr.GetDecimal("VALUE_2")
        _value3.Text = dr.GetDecimal("VALUE_3")
        _value4.Text = dr.GetDecimal("VALUE_4")
        _value5.Text = dr.GetDecimal("VALUE_5")
        _analB0 = dr.GetString("ANAL_B0").Trim
        _analB1 = dr.GetString("ANAL_B1").Trim
        _analB2 = dr.GetString("ANAL_B2").Trim
        _analB3 = dr.GetString("ANAL_B3").Trim
        _analB4 = dr.GetString("ANAL_B4").Trim
        _analB5 = dr.GetString("ANAL_B5").Trim
        _analB6 = dr.GetString("ANAL_B6").Trim
        _analB7 = dr.GetString("ANAL_B7").Trim
        _analB8 = dr.GetString("ANAL_B8").Trim
        _analB9 = dr.GetString("ANAL_B9").Trim
        _entryBy = dr.GetString("ENTRY_BY").Trim
        _entryDate.Text = dr.GetInt32("ENTRY_DATE")

    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' Numbers the new row one above the highest ID for the same DTB and SITE: a maximum of 41
    ''' gives 42, and an empty table gives 1 because DNz turns the null MAX into 0.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                'get new numeric ID
                cm.CommandText = "SELECT MAX(ID) FROM velvatix_WBI_FORECAST WHERE DTB=@DTB AND SITE=@SITE"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                _id = CInt(DNz(cm.ExecuteScalar, 0)) + 1
                ' The same command is reused for the procedure, so the MAX query's @DTB and @SITE
                ' are cleared first; otherwise AddInsertParameters would add them a second time.
                cm.Parameters.Clear()
                'Insert Header Info
                cm.CommandType = CommandType.StoredProcedure
                ' Insert and update both call velvatix_FCV_InsertUpdate with identical parameters.
                cm.CommandText = "velvatix_FCV_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Builds the full parameter set for every insert and update path. Strings are trimmed and the
    ''' Smart types pass their DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@ID", _id)
        cm.Parameters.AddWithValue("@REC_TYPE", _REC_TYPE)
        cm.Parameters.AddWithValue("@WBS_ID", _wbsId.Trim)
        cm.Parameters.AddWithValue("@REFERENCE_NO", _referenceNo.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@APPR_STATUS", _apprStatus.Trim)
        cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
        cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
        cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
        cm.Parameters.AddWithValue("@EFFECTIVE_DATE", _effectiveDate.DBValue)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@TRANS_AMOUNT", _transAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
        cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
        cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
        cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
        cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
        cm.Parameters.AddWithValue("@ANAL_B0", _analB0.Trim)
        cm.Parameters.AddWithValue("@ANAL_B1", _analB1.Trim)
        cm.Parameters.AddWithValue("@ANAL_B2", _analB2.Trim)
        cm.Parameters.AddWithValue("@ANAL_B3", _analB3.Trim)
        cm.Parameters.AddWithValue("@ANAL_B4", _analB4.Trim)
        cm.Parameters.AddWithValue("@ANAL_B5", _analB5.Trim)
        cm.Parameters.AddWithValue("@ANAL_B6", _analB6.Trim)
        cm.Parameters.AddWithValue("@ANAL_B7", _analB7.Trim)
        cm.Parameters.AddWithValue("@ANAL_B8", _analB8.Trim)
        cm.Parameters.AddWithValue("@ANAL_B9", _analB9.Trim)
        cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy.Trim)
        ' Always today's date from ToSunDate rather than _entryDate, so each update rewrites the
        ' entry date with the date of that save.
        cm.Parameters.AddWithValue("@ENTRY_DATE", Today.ToSunDate)
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' Sends the same parameters as an insert to the same procedure, keeping the id as loaded.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                'Update Header Info
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_FCV_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " DeleteSelf "

    ''' <summary>
    ''' Deletes this object's own row, by its current id, through DataPortal_Delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_id))
    End Sub

#End Region

#Region " Delete "

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                'delete from main table 
                cm.CommandText = "DELETE velvatix_WBI_FORECAST WHERE DTB=@DTB AND SITE=@SITE AND ID=@ID"
                ' Deletes by DTB, SITE and ID without the record type; the context's values fill
                ' in when this instance has no DTB or SITE.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, If(Context.velvatixContext.CurrentBECode, String.Empty)))
                cm.Parameters.AddWithValue("@SITE", If(_SITE, If(Context.velvatixContext.MySite, String.Empty)))
                cm.Parameters.AddWithValue("@ID", criteria._id)
                cm.ExecuteNonQuery()

            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Clears the cached FCVInfoList after each data portal call that ran on the server.
    ''' Client-side runs skip this, which is why Save and DeleteFCV clear the cache themselves.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            FCVInfoList.InvalidateCache()
        End If
    End Sub


#End Region

#Region " Shared Methods"

    ''' <summary>
    ''' Answers from the cached FCVInfoList rather than the table, unlike KeyDuplicated.
    ''' </summary>
    Public Shared Function Exists(ByVal pId As String) As Boolean
        Return FCVInfoList.ContainsCode(pId)
    End Function

    ''' <summary>
    ''' Counts rows with this id straight from the table for the current context's DTB and SITE,
    ''' across all record types.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pId As String) As Boolean
        Dim idValue As Integer
        ' A non-numeric id leaves idValue at 0, so the query then asks about id 0.
        Integer.TryParse(pId, idValue)
        ' The SQL text comes from an XML literal. Single quotes in the context values are doubled
        ' so they stay inside their literals, and the id is embedded as an Integer.
        Dim smt As String = <Script>SELECT COUNT(*) FROM velvatix_WBI_FORECAST WHERE DTB='<%= If(Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND SITE='<%= If(Context.velvatixContext.MySite, String.Empty).Replace("'", "''") %>' AND ID='<%= idValue %>'</Script>.Value.Trim()
        Return SQLCommander.GetScalarInteger(smt, "") > 0
    End Function

#End Region

#Region " Synchronized methods "

    ''' <summary>
    ''' Ignores newId; the clone keeps id 0 until it is inserted.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return Me.CloneFCV
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return Me.getBO1(id)
    End Function

    ''' <summary>
    ''' Eleven command names at indexes 0 to 10, with "|" entries between groups and the finish
    ''' action taken from PCMAction._Finish.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim a(10) As String
        a(0) = "Create"
        a(1) = "Amend"
        a(2) = "Examine"
        a(3) = "Delete"
        a(4) = "Copy"
        a(5) = "TransferIn"
        a(6) = "TransferOut"
        a(7) = "|"
        a(8) = PCMAction._Finish
        a(9) = "|"
        a(10) = "Document"
        Return a
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(FCV).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(FCV).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return FCVInfoList.GetFCVInfoList
    End Function

    ''' <summary>
    ''' Always returns the fixed text "dummy"; the setter discards its value.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return "dummy"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The currency converter reads the row's date through SDate and its period through SPeriod.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _effectiveDate
    End Function

    ''' <summary>
    ''' Uses the effective date's period unless that date has year 1, as Date.MinValue does; then it
    ''' falls back to the stored period. Shadows hides a base member of the same name.
    ''' </summary>
    Public Shadows Function YearMonth() As String
        If SDate.Date.Year = 1 Then Return Me.SPeriod.toSunPeriod
        Return SDate.Date.ToSunPeriod
    End Function

    Public Function SPeriod() As velvatix.Helper.SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function


    ''' <summary>
    ''' Cached converter, rebuilt through CNInfoList.GetConverter when none exists or when its
    ''' CurrencyCode no longer matches _convCode after trimming. A converter for "USD" is replaced
    ''' once ConvCode becomes "EUR".
    ''' </summary>
    Private _converter As LA.ICurrencyConverter
    Public ReadOnly Property CurrencyConverter() As LA.ICurrencyConverter
        Get
            If _converter Is Nothing OrElse Not _convCode.Trim = _converter.CurrencyCode.Trim Then
                _converter = CNInfoList.GetConverter(_convCode, Me)
            End If
            Return _converter
        End Get
    End Property

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' The PropertyChanged handler is attached here when the object is deserialized, which happens
    ''' on every CSLA Clone.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf FCV_PropertyChanged
    End Sub

    ''' <summary>
    ''' Keeps derived values in step after a property change. Most writes go straight to fields and
    ''' raise no further PropertyChanged; Me.Period is the exception, raising "Period", which no
    ''' Case handles. SAmount and STransAmount raise their own names, which no Case handles either.
    ''' Any exception is logged and not rethrown, so the property set that triggered the handler
    ''' still completes.
    ''' </summary>
    Private Sub FCV_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try

            Select Case e.PropertyName
                Case "ForecastDate", "EffectiveDate"
                    ' The period is recomputed from the date unless the row already has a period
                    ' and sits in an FCVs parent; standalone rows always follow the date.
                    If _period.IsEmpty OrElse Me.Parent Is Nothing OrElse Not (TypeOf Me.Parent Is FCVs) Then Me.Period = _effectiveDate.Date.ToSunPeriod

                Case "FinishDate"
                    ' FinishDate overwrites the period whatever the parent.
                    Me.Period = _finishDate.Date.ToSunPeriod

                Case "ConvCode"
                    ' A new currency resets the rate to the converter's default and zeroes both
                    ' amounts, so amounts must be re-entered after the currency.
                    Me._convRate = Math.Abs(Me.CurrencyConverter.DefaultRate)
                    Me._amount.Float = 0
                    Me._transAmount.Float = 0

                Case "TransAmount"
                    ' TransAmount drives Amount: it is rounded for the currency, then converted to
                    ' base at the current rate.
                    _transAmount.Float = RoundOA(_transAmount.Float, _convCode)
                    Me._amount.Float = Me.CurrencyConverter.Convert2BaseAmount(_transAmount.Float, Me.ConvRate)

                Case "ConvRate"
                    ' If only Amount is known (non-zero Amount, zero TransAmount), the new rate
                    ' fills TransAmount. Otherwise TransAmount is kept and Amount is recomputed,
                    ' so with both amounts set a rate change moves Amount.
                    If Not _amount.Float = 0 AndAlso _transAmount.Float = 0 Then
                        _transAmount.Float = Me.CurrencyConverter.Convert2OtherAmount(_amount.Float, Me.ConvRate)
                    Else
                        Me._amount.Float = Me.CurrencyConverter.Convert2BaseAmount(_transAmount.Float, Me.ConvRate)
                    End If

                Case "Amount"
                    ' With no TransAmount, or inside an FCVs parent, TransAmount follows Amount at
                    ' the current rate. A standalone row that has both amounts keeps them and
                    ' takes its rate from SpotRate instead.
                    If Me._transAmount.Float = 0 Then
                        Me._transAmount.Float = Me.CurrencyConverter.Convert2OtherAmount(_amount.Float, Me.ConvRate)
                    ElseIf Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is FCVs Then
                        Me._transAmount.Float = Me.CurrencyConverter.Convert2OtherAmount(_amount.Float, Me.ConvRate)
                    Else
                        Me._convRate = Math.Abs(Me.CurrencyConverter.SpotRate(_amount.Float, _transAmount.Float))
                    End If

                Case "PhasingAmount"
                    ' A header row in an FCVs parent turns an entered phasing amount into a new
                    ' Day row. The clone carries the header's fields and phasing amount, takes the
                    ' parent's _wbsId and next id, and joins the parent. Entering 500 on a Month
                    ' header yields a Day row with PhasingAmount 500 and resets the header to 0.
                    If Not Me._phasingLevel = PhasingLevel.Day Then
                        If Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is FCVs Then
                            With DirectCast(Me.Parent, FCVs)
                                Dim itm As FCV = CloneFCV(._wbsId)
                                itm.ValidationRules.CheckRules()
                                ' The id from GetNextId replaces the 0 that CloneFCV set.
                                itm._id = .GetNextId
                                .Add(itm)
                                ' Written by field, so no second PhasingAmount event fires.
                                Me._phasingAmt.Text = 0
                            End With
                        End If

                    End If

            End Select


        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region

#Region " MarkedAsDone "

    ''' <summary>
    ''' Stops editing of rows already marked "Done" and of header rows that are not at Day level.
    ''' </summary>
    Public Sub CheckStatusBeforeEditing()
        If Me._apprStatus = "Done" Then
            ExceptionThower.BusinessRuleStop("Item has been marked as 'VOWD'. You can not edit it anymore")
        ElseIf Not Me._phasingLevel = PhasingLevel.Day Then
            ExceptionThower.BusinessRuleStop("This item is a header")
        End If
    End Sub



#Region " Sample contains information of Values "

    ''' <summary>
    ''' Marks the row "Done" under a LOCK. The approval date comes from the sample's FinishDate,
    ''' else the effective date. The period comes from the sample when it has one, and the approver
    ''' is the current user. Notes are copied only when the sample's are not blank. The fields are
    ''' written directly, so MarkDirty is needed for Save to pass its dirty check, and Finally
    ''' releases the lock even when the save fails.
    ''' </summary>
    Public Sub MarkedAsDone(ByVal Sample As FCV)
        If Sample Is Nothing Then ExceptionThower.BusinessRuleStop("No sample for marking as 'VOWD'")
        If Me._apprStatus = "Done" Then ExceptionThower.BusinessRuleStop("Done already") : Return
        Dim KeyOwner As String = String.Empty
        If LOCK.LockObject(Me, KeyOwner) Then
            Me._apprStatus = "Done"
            If Not String.IsNullOrEmpty(Sample.FinishDate) Then
                Me._apprDate.Text = Sample.FinishDate
            Else
                Me._apprDate.Date = Me._effectiveDate.Date
            End If

            If Not String.IsNullOrEmpty(Sample.Period) Then Me._period.Text = Sample.Period
            Me._apprBy = Context.velvatixContext.CurrentUserCode
            If Not String.IsNullOrEmpty(Sample.ApprNotes.Trim) Then Me._apprNotes = Sample.ApprNotes

            Try
                Me.MarkDirty()
                Me.Save()
            Finally
                LOCK.UnLock(Me)
            End Try
        Else
            ' LOCK.LockObject fills KeyOwner when the lock is held elsewhere, and that value fills
            ' the {0} in the message.
            ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", KeyOwner)
        End If

    End Sub
#End Region

#Region " Provide With number of Items for matching"

    ''' <summary>
    ''' Works like the instance overload on a row fetched by number, except the period always
    ''' follows the approval date. Notes are replaced only when pNotes is non-empty.
    ''' </summary>
    Public Shared Sub MarkedAsDone(ByVal LineNo As Integer, ByVal pActualDate As String, ByVal pNotes As String)
        Dim rowfc As FCV = GetFCV(LineNo)
        If rowfc._apprStatus = "Done" Then ExceptionThower.BusinessRuleStop("Done already") : Return
        Dim KeyOwner As String = String.Empty
        If LOCK.LockObject(rowfc, KeyOwner) Then
            rowfc._apprStatus = "Done"
            If Not String.IsNullOrEmpty(pActualDate) Then
                rowfc._apprDate.Text = pActualDate
            Else
                rowfc._apprDate.Date = rowfc._effectiveDate.Date
            End If

            rowfc._period.Text = rowfc._apprDate.Date.ToSunPeriod
            rowfc._apprBy = Context.velvatixContext.CurrentUserCode
            If Not String.IsNullOrEmpty(pNotes) Then rowfc._apprNotes = pNotes

            Try
                rowfc.MarkDirty()
                rowfc.Save()
            Finally
                LOCK.UnLock(rowfc)
            End Try
        Else
            ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", KeyOwner)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Undoes the approval under a lock. The status is cleared, the approval date set to today, the
    ''' approver to the current user and the notes to "Clear"; the row is then saved as in
    ''' MarkedAsDone.
    ''' </summary>
    Public Sub ZClear()
        Dim KeyOwner As String = String.Empty
        If LOCK.LockObject(Me, KeyOwner) Then
            Me._apprStatus = String.Empty
            Me._apprDate.Text = Today.ToSunDate
            Me._apprBy = Context.velvatixContext.CurrentUserCode
            Me._apprNotes = "Clear"

            Try
                Me.MarkDirty()
                Me.Save()
            Finally
                LOCK.UnLock(Me)
            End Try
        Else
            ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", KeyOwner)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Decimal access to Amount, used by SplitAmount. It rounds with RoundBA, skips
    ''' CanWriteProperty and raises "SAmount", which FCV_PropertyChanged ignores, so TransAmount is
    ''' not recomputed.
    ''' </summary>
    Public Property SAmount() As Decimal
        Get
            Return Me._amount.Float
        End Get
        Set(ByVal value As Decimal)
            If Not _amount.Equals(value) Then
                _amount.Float = value
                _amount.Float = RoundBA(_amount.Float)
                PropertyHasChanged("SAmount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counterpart for TransAmount: rounded with RoundOA for ConvCode and raising "STransAmount",
    ''' so Amount stays as set.
    ''' </summary>
    Public Property STransAmount() As Decimal
        Get
            Return Me._transAmount.Float
        End Get
        Set(ByVal value As Decimal)
            If Not _transAmount.Equals(value) Then
                _transAmount.Float = value
                _transAmount.Float = RoundOA(_transAmount.Float, ConvCode)
                PropertyHasChanged("STransAmount")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Splits off a new row whose Amount is splAmount with the source's sign, while its TransAmount
    ''' keeps the source's ratio. With source Amount -300, TransAmount -150, splAmount 100 and index
    ''' 2, mul is -1 and the result has id -2, Amount -100 and TransAmount -150*100/300 = -50. The
    ''' source is unchanged, and a zero Amount returns Nothing before any division.
    ''' </summary>
    Public Function SplitAmount(ByVal splAmount As Decimal, ByVal index As Integer) As FCV
        If Me._amount.Float = 0 Then Return Nothing
        splAmount = Math.Abs(splAmount)
        Dim mul As Integer = If(_amount.Float >= 0, 1, -1)
        Dim rs As FCV = Me.Clone
        rs.MarkNew()
        ' Negative ids keep split rows apart from stored ids until an insert assigns MAX(ID)+1.
        rs._id = index * -1
        rs.SAmount = splAmount * mul
        rs.STransAmount = _transAmount.Float * splAmount / Math.Abs(_amount.Float)
        Return rs
    End Function

    ''' <summary>
    ''' Mirror of SplitAmount driven by TransAmount. With TransAmount 80, Amount 160 and a split of
    ''' 20, the result has TransAmount 20 and Amount 160*20/80 = 40.
    ''' </summary>
    Public Function SplitTransAmount(ByVal splTransAmount As Decimal, ByVal index As Integer) As FCV
        If Me._transAmount.Float = 0 Then Return Nothing
        splTransAmount = Math.Abs(splTransAmount)
        Dim mul As Integer = If(_transAmount.Float >= 0, 1, -1)
        Dim rs As FCV = Me.Clone
        rs.MarkNew()
        rs._id = index * -1
        rs.STransAmount = splTransAmount * mul
        rs.SAmount = _amount.Float * splTransAmount / Math.Abs(_transAmount.Float)
        Return rs
    End Function

#Region " IDocLink "
    ''' <summary>
    ''' Joins the trans type and the reference number with "#", so reference "R-7" gives "FCV#R-7".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType, _referenceNo)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "FCV"
    End Function
#End Region

#Region " Phasing "

    ''' <summary>
    ''' Set by NewPhasingMonth, NewPhasingYear and CloneFCV. Neither this nor _phasingAmt is among
    ''' the columns FetchObject reads or AddInsertParameters sends.
    ''' </summary>
    Private _phasingLevel As PhasingLevel
    Friend _phasingAmt As SmartFloat

    ''' <summary>
    ''' Numeric value of the phasing level; LineValue counts the amount only at level 0.
    ''' </summary>
    ReadOnly Property Level() As Integer
        Get
            Return CInt(_phasingLevel)
        End Get
    End Property

    Public Property Day() As String
        Get
            ' Day of the month of the effective date.
            Return _effectiveDate.Date.Day
        End Get
        Set(ByVal value As String)
            Dim ngay As Integer
            ' Finds the last day of the period's month by taking the 1st, adding a month and
            ' subtracting a day, so a 30-day month gives 30. "T" means today's day and "E" the
            ' last day, and larger numbers are capped, so 31 becomes 30. SPeriod.Period serves as
            ' the month and must lie from 1 to 12 for the Date constructor.
            Dim ngaycuoi As New Date(Me.SPeriod.Year, Me.SPeriod.Period, 1)
            ngaycuoi = ngaycuoi.AddMonths(1)
            ngaycuoi = ngaycuoi.AddDays(-1)
            Dim numdays As Integer = ngaycuoi.Day
            If value.MatchesRegExp("T", True) Then value = Today.Day
            If value.MatchesRegExp("E", True) Then value = numdays
            ngay = Math.Min(value.ToInteger, numdays)
            If ngay <> Me.Day Then
                ' The date is set by field and EffectiveDate is then raised, so
                ' FCV_PropertyChanged and the date rule react as if EffectiveDate itself had been
                ' set.
                Me._effectiveDate.Date = New Date(Me.SPeriod.Year, Me.SPeriod.Period, ngay)
                Me.PropertyHasChanged("EffectiveDate")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Grouping key at the row's own level: the period for Month rows, its year for Year rows, and
    ''' the full effective date otherwise.
    ''' </summary>
    ReadOnly Property Calendar() As String
        Get
            If _phasingLevel = PhasingLevel.Month Then Return _period.ToString("yyyy-pp")
            If _phasingLevel = PhasingLevel.Year Then Return _period.ToString("yyyy")
            Return _effectiveDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    ''' <summary>
    ''' Key of the level above, in that level's Calendar format. A Day row gives the month-level
    ''' key, a Month row the year-level key, and a Year row an empty string.
    ''' </summary>
    ReadOnly Property ParentCalendar() As String
        Get
            If _phasingLevel = PhasingLevel.Day Then Return _period.ToString("yyyy-pp")
            If _phasingLevel = PhasingLevel.Month Then Return _period.ToString("yyyy")
            Return String.Empty
        End Get
    End Property

    Public Property PhasingAmount() As String
        Get
            Return _phasingAmt.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            ' An empty value becomes 0 through Nz. The amount is rounded with RoundBA, and a real
            ' change raises PhasingAmount, which FCV_PropertyChanged turns into a Day row when the
            ' header sits in an FCVs parent.
            value = Nz(value, 0)
            If Not _phasingAmt.Equals(value) Then
                _phasingAmt.Text = value
                _phasingAmt.Float = _phasingAmt.Float.RoundBA
                PropertyHasChanged("PhasingAmount")
            End If
        End Set
    End Property

    Public ReadOnly Property PhasingValue() As Decimal
        Get
            Return _phasingAmt.Float
        End Get
    End Property

    ''' <summary>
    ''' Only a level-0 row contributes its Amount. Other levels give 0, so their RevisedLineValue is
    ''' just the phasing amount.
    ''' </summary>
    Public ReadOnly Property LineValue() As Decimal
        Get
            If Level = 0 Then Return _amount.Float
            Return 0
        End Get
    End Property

    Public ReadOnly Property RevisedLineValue() As Decimal
        Get
            Return PhasingValue + LineValue
        End Get
    End Property


    ''' <summary>
    ''' Month header for one period and WBS, with placeholder "..." text. Its effective date is
    ''' built as the four-digit year, the two-digit period and "01". MarkOld clears both the new and
    ''' dirty flags in CSLA, so Insert and Update skip the row until it is edited.
    ''' </summary>
    Public Shared Function NewPhasingMonth(ByVal Period As String, ByVal pWbsId As String) As FCV
        Dim itm As FCV = BlankFCV()
        itm._wbsId = pWbsId
        itm._budgetCode = itm.GetWBSinfo.WbsCode
        itm._phasingLevel = PhasingLevel.Month
        itm._referenceNo = "..."
        itm._descriptn = "..."
        Dim pp As New SmartPeriod(Period)
        itm._effectiveDate.Text = String.Format("{0:0000}{1:00}01", pp.Year, pp.Period)
        itm._period.Text = pp.toSunPeriod
        itm.MarkOld()
        Return itm
    End Function


    ''' <summary>
    ''' Year header with no WBS. Its effective date is the four-digit year followed by "0101", using
    ''' the current period's year when none is given, and it is marked old like the month header.
    ''' </summary>
    Public Shared Function NewPhasingYear(ByVal Year As String) As FCV
        Dim itm As FCV = BlankFCV()
        itm._phasingLevel = PhasingLevel.Year
        itm._referenceNo = "..."
        itm._descriptn = "..."
        If String.IsNullOrEmpty(Year) Then Year = SmartPeriod.CurrentPeriod.Year.ToString
        itm._effectiveDate.Text = String.Format("{0:0000}0101", Year.ToInteger)
        itm.MarkOld()
        Return itm
    End Function


    ''' <summary>
    ''' Builds a child row from a list reader. BudgetCode is set through the property, which marks
    ''' the row dirty, so MarkClean restores the clean state of a freshly loaded row.
    ''' </summary>
    Friend Shared Function GetFCV(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As FCV
        Dim item As New FCV(dr, SuppressValidation)
        Dim _wbsCode As WBIInfo = item.GetWbsInfo
        item.BudgetCode = item.GetWbsInfo.WbsCode
        item.MarkClean()

        Return item
    End Function

    ''' <summary>
    ''' Called by a parent with its open connection, and skipped for clean rows. The new id is
    ''' MAX(ID)+1 for DTB and SITE as in DataPortal_Insert, and MarkOld after the insert sends later
    ''' saves through Update.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then Return

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandType = CommandType.Text


                'get new numeric ID
                .CommandText = "SELECT MAX(ID) FROM velvatix_WBI_FORECAST WHERE DTB=@DTB AND SITE=@SITE"
                .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                .Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                _id = CInt(DNz(.ExecuteScalar, 0)) + 1


            End With
        End Using

        ExecuteInsert(cn)
        MarkOld()
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandType = CommandType.StoredProcedure
                .CommandText = "velvatix_FCV_InsertUpdate"
                AddInsertParameters(cm)
                .ExecuteNonQuery()
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Clean rows are skipped. Otherwise the row goes to the same procedure with the same
    ''' parameters as an insert, and MarkOld then clears the dirty flag.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then Return
        ExecuteUpdate(cn)
        MarkOld()
    End Sub

    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandType = CommandType.StoredProcedure
                .CommandText = "velvatix_FCV_InsertUpdate"
                AddInsertParameters(cm)
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

End Class
End Namespace
