' Holds one commitment line against a purchase order and loads, saves, deletes, approves, versions
' and reports on it in the velvatix_WBI_COMMITMENT table. Each row is keyed by the context's
' business-entity code and site plus PO number and line. Public factories go through the CSLA data
' portal to the DataPortal_* methods, and Save first derives the WBS/budget-code pair. After
' deserialization, a PropertyChanged handler keeps the base amount, transaction amount and
' conversion rate consistent through the cached currency converter. Approval, clearing and new
' revisions work on the whole PO through direct SQL, inside an object lock where one is taken.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports sc = System.ComponentModel
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.spcExtensions
Imports System.ComponentModel

Namespace PCM
    <Serializable()> _
    Public Class CMM
        Inherits BusinessBase(Of CMM)
        Implements IGenPartObject
        Implements IComparable
        Implements ICurrencyConvertable
        Implements IDocLink

#Region " Business Methods "

        ''' <summary>
        ''' Business-entity code and site are captured from the context when the instance is
        ''' constructed, and every query, insert and delete uses them as the leading key columns.
        ''' </summary>
        Private _DTB As String = velvatixContext.CurrentBECode
        Private _SITE As String = velvatixContext.MySite
        Private _poNo As String = String.Empty
        Private _poLine As Integer
        Private _wbsId As String = String.Empty
        Private _budgetCode As String = String.Empty
        ''' <summary>
        ''' Dates and periods are held as SmartDate/SmartPeriod so the string properties can accept
        ''' typed text while FetchObject and AddInsertParameters work with the integer database form
        ''' (Text in, DBValue out).
        ''' </summary>
        Private _transDate As New Helper.SmartDate
        Private _period As New Helper.SmartPeriod
        Private _descriptn As String = String.Empty
        Private _apprStatus As String = String.Empty
        Private _apprDate As New Helper.SmartDate
        Private _apprNotes As String = String.Empty
        Private _apprBy As String = String.Empty
        Private _convCode As String = String.Empty
        ''' <summary>
        ''' Transaction-currency amount, which is rounded by RoundOA for the currency in _convCode.
        ''' _amount is the base-currency amount, rounded by RoundBA, and _convRate links the two
        ''' through the event handler below.
        ''' </summary>
        Private _transAmount As New Helper.SmartFloat
        Private _convRate As Decimal
        Private _amount As New Helper.SmartFloat
        Private _value1 As New Helper.SmartFloat
        Private _value2 As New Helper.SmartFloat
        Private _value3 As New Helper.SmartFloat
        Private _value4 As New Helper.SmartFloat
        Private _value5 As New Helper.SmartFloat
        Private _analN0 As String = String.Empty
        Private _analN1 As String = String.Empty
        Private _analN2 As String = String.Empty
        Private _analN3 As String = String.Empty
        Private _analN4 As String = String.Empty
        Private _analN5 As String = String.Empty
        Private _analN6 As String = String.Empty
        Private _analN7 As String = String.Empty
        Private _analN8 As String = String.Empty
        Private _analN9 As String = String.Empty
        Private _entryBy As String = String.Empty
        ''' <summary>
        ''' Integer date in the form produced by ToSunDate, stamped by CloneCMM and NewVersion and
        ''' otherwise only read from the row.
        ''' </summary>
        Private _entryDate As Integer
        Private _version As String = String.Empty
        ''' <summary>
        ''' Has no public property; it is read in FetchObject and written back unchanged by
        ''' AddInsertParameters.
        ''' </summary>
        Private _isCurrentVer As String = String.Empty

        ''' <summary>
        ''' Together with PoLine this forms the key used by GetIdValue, Criteria and every WHERE
        ''' clause; it has no setter, so it is fixed once the object is created or fetched.
        ''' </summary>
        <sc.DataObjectField(True, False)> _
         Public ReadOnly Property PoNo() As String
            Get
                Return _poNo
            End Get
        End Property
        <sc.DataObjectField(True, False)> _
         Public ReadOnly Property PoLine() As Integer
            Get
                Return _poLine
            End Get
        End Property
        ''' <summary>
        ''' Changing the WBS id does not change BudgetCode right away; Convert_WBI_BudgetCode
        ''' derives the budget code from it when Save runs.
        ''' </summary>
        Public Property WbsId() As String
            Get
                Return _wbsId
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("WbsId", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _wbsId.Equals(Value) Then
                    _wbsId = Value
                    PropertyHasChanged("WbsId")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Resolves the current _wbsId through WBIInfoList on every call, so WbsName and GetCMM see
        ''' the lookup's current data rather than a cached copy.
        ''' </summary>
        Public Function GetWbsInfo() As WBIInfo
            Return WBIInfoList.GetWBIInfo(_wbsId)
        End Function
        Public ReadOnly Property WbsName() As String
            Get
                Return GetWbsInfo.WbsName
            End Get
        End Property
        ''' <summary>
        ''' After deserialization, setting this raises PropertyChanged, and BIV_PropertyChanged
        ''' clears _wbsId. At save time the WBS id is then looked up again from this code instead of
        ''' overriding it.
        ''' </summary>
        Public Property BudgetCode() As String
            Get
                Return _budgetCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("BudgetCode", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _budgetCode.Equals(Value) Then
                    _budgetCode = Value
                    PropertyHasChanged("BudgetCode")
                End If
            End Set
        End Property


        ''' <summary>
        ''' When the PropertyChanged handler is attached and Period is empty, setting the date also
        ''' fills Period with the period derived from it through ToSunPeriod.
        ''' </summary>
        Public Property TransDate() As String
            Get
                Return _transDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("TransDate", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _transDate.Equals(Value) Then
                    _transDate.Text = Value

                    PropertyHasChanged("TransDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Validated by LDInfo.ContainsValidPeriod, registered in AddSharedCommonRules.
        ''' </summary>
        Public Property Period() As String
            Get
                Return _period.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Period", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _period.Equals(Value) Then
                    _period.Text = Value

                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

    

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Descriptn", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _descriptn.Equals(Value) Then
                    _descriptn = Value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Approve and CheckStatusBeforeEditing compare this with the exact text "Approved"; any
        ''' other value, including empty, counts as not approved.
        ''' </summary>
        Public Property ApprStatus() As String
            Get
                Return _apprStatus
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ApprStatus", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _apprStatus.Equals(Value) Then
                    _apprStatus = Value
                    PropertyHasChanged("ApprStatus")
                End If
            End Set
        End Property

        Public Property ApprDate() As String
            Get
                Return _apprDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ApprDate", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _apprDate.Equals(Value) Then
                    _apprDate.Text = Value

                    PropertyHasChanged("ApprDate")
                End If
            End Set
        End Property

        Public Property ApprNotes() As String
            Get
                Return _apprNotes
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ApprNotes", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _apprNotes.Equals(Value) Then
                    _apprNotes = Value
                    PropertyHasChanged("ApprNotes")
                End If
            End Set
        End Property

        Public Property ApprBy() As String
            Get
                Return _apprBy
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ApprBy", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _apprBy.Equals(Value) Then
                    _apprBy = Value
                    PropertyHasChanged("ApprBy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' With the handler attached, a change of currency code resets the rate to the converter's
        ''' default and zeroes both amounts, so the user must enter the amounts again in the new
        ''' currency.
        ''' </summary>
        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ConvCode", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _convCode.Equals(Value) Then
                    _convCode = Value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is rounded for the current ConvCode as soon as it is set. For example, if
        ''' RoundOA uses two decimals for the currency, "10.005" would be stored as a two-decimal
        ''' figure before PropertyChanged fires. The handler then recomputes Amount from it.
        ''' </summary>
        Public Property TransAmount() As String
            Get
                Return _transAmount.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("TransAmount", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _transAmount.Equals(Value) Then
                    _transAmount.Text = Value
                    _transAmount.Float = _transAmount.Float.RoundOA(_convCode)
                    PropertyHasChanged("TransAmount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A Decimal with no string wrapper. A change lets the handler recompute one amount from
        ''' the other; see the ConvRate case in BIV_PropertyChanged.
        ''' </summary>
        Public Property ConvRate() As Decimal
            Get
                Return _convRate
            End Get
            Set(ByVal Value As Decimal)
                CanWriteProperty("ConvRate", True)
                If Not _convRate.Equals(Value) Then
                    _convRate = Value
                    PropertyHasChanged("ConvRate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Base-currency amount, rounded with RoundBA. With the handler attached, setting it either
        ''' derives TransAmount when that is zero or otherwise recomputes the rate from the two
        ''' amounts.
        ''' </summary>
        Public Property Amount() As String
            Get
                Return _amount.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Amount", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _amount.Equals(Value) Then
                    _amount.Text = Value
                    _amount.Float = _amount.Float.RoundBA
                    PropertyHasChanged("Amount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Value1 to Value5 are plain numeric fields with no rounding. Each is a dependant of
        ''' Amount, so changing one re-runs AmountValidation.
        ''' </summary>
        Public Property Value1() As String
            Get
                Return _value1.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Value1", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _value1.Equals(Value) Then
                    _value1.Text = Value

                    PropertyHasChanged("Value1")
                End If
            End Set
        End Property

        Public Property Value2() As String
            Get
                Return _value2.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Value2", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _value2.Equals(Value) Then
                    _value2.Text = Value
                    PropertyHasChanged("Value2")
                End If
            End Set
        End Property

        Public Property Value3() As String
            Get
                Return _value3.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Value3", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _value3.Equals(Value) Then
                    _value3.Text = Value

                    PropertyHasChanged("Value3")
                End If
            End Set
        End Property

        Public Property Value4() As String
            Get
                Return _value4.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Value4", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _value4.Equals(Value) Then
                    _value4.Text = Value

                    PropertyHasChanged("Value4")
                End If
            End Set
        End Property

        Public Property Value5() As String
            Get
                Return _value5.Float.ToFormatedStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Value5", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _value5.Equals(Value) Then
                    _value5.Text = Value
                    PropertyHasChanged("Value5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalN0 to AnalN9 are analysis codes. A live-code rule is attached to an AnalN field only
        ''' when NDInfoList knows its code; see InsertAnalysisValidation.
        ''' </summary>
        Public Property AnalN0() As String
            Get
                Return _analN0
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN0", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN0.Equals(Value) Then
                    _analN0 = Value
                    PropertyHasChanged("AnalN0")
                End If
            End Set
        End Property

        Public Property AnalN1() As String
            Get
                Return _analN1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN1", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN1.Equals(Value) Then
                    _analN1 = Value
                    PropertyHasChanged("AnalN1")
                End If
            End Set
        End Property

        Public Property AnalN2() As String
            Get
                Return _analN2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN2", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN2.Equals(Value) Then
                    _analN2 = Value
                    PropertyHasChanged("AnalN2")
                End If
            End Set
        End Property

        Public Property AnalN3() As String
            Get
                Return _analN3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN3", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN3.Equals(Value) Then
                    _analN3 = Value
                    PropertyHasChanged("AnalN3")
                End If
            End Set
        End Property

        Public Property AnalN4() As String
            Get
                Return _analN4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN4", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN4.Equals(Value) Then
                    _analN4 = Value
                    PropertyHasChanged("AnalN4")
                End If
            End Set
        End Property

        Public Property AnalN5() As String
            Get
                Return _analN5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN5", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN5.Equals(Value) Then
                    _analN5 = Value
                    PropertyHasChanged("AnalN5")
                End If
            End Set
        End Property

        Public Property AnalN6() As String
            Get
                Return _analN6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN6", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN6.Equals(Value) Then
                    _analN6 = Value
                    PropertyHasChanged("AnalN6")
                End If
            End Set
        End Property

        Public Property AnalN7() As String
            Get
                Return _analN7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN7", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN7.Equals(Value) Then
                    _analN7 = Value
                    PropertyHasChanged("AnalN7")
                End If
            End Set
        End Property

        Public Property AnalN8() As String
            Get
                Return _analN8
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN8", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN8.Equals(Value) Then
                    _analN8 = Value
                    PropertyHasChanged("AnalN8")
                End If
            End Set
        End Property

        Public Property AnalN9() As String
            Get
                Return _analN9
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalN9", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analN9.Equals(Value) Then
                    _analN9 = Value
                    PropertyHasChanged("AnalN9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' EntryBy, EntryDate and Version have no setters. They change only through FetchObject,
        ''' CloneCMM or the SQL in NewVersion.
        ''' </summary>
        Public ReadOnly Property EntryBy() As String
            Get
                Return _entryBy
            End Get
        End Property

        Public ReadOnly Property EntryDate() As Integer
            Get
                Return _entryDate
            End Get
        End Property

        Public ReadOnly Property Version() As String
            Get
                Return _version
            End Get
        End Property


        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1:00000}", _poNo.Trim, _poLine)
        End Function

        ''' <summary>
        ''' Orders by trimmed PO number using VB string comparison, then by line. The argument's
        ''' ToString must have the "poNo:line" form.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim IDString As String
            IDString = IDObject.ToString
            Dim DotX As MatchCollection
            ' The pattern yields the text before the first colon and the text after each colon.
            ' "PO123:00005" gives "PO123" and "00005". A string with no colon gives a single
            ' match, so the Item(1) access below would fail.
            DotX = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim ComparingPoNo As String: ComparingPoNo = DotX.Item(0).Value.Trim
            Dim ComparingPoLine As Integer: ComparingPoLine = Nz(DotX.Item(1).Value, 0)
            If _poNo.Trim < ComparingPoNo Then
                Return -1
            ElseIf _poNo.Trim > ComparingPoNo Then
                Return 1
            Else
                If _poLine < ComparingPoLine Then
                    Return -1
                ElseIf _poLine > ComparingPoLine Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Fails when every amount and value field is zero. Absolute values are summed, so a single
        ''' negative entry such as Value3 = -5 makes the sum 5 and passes. On failure it sets the
        ''' message and reaches End Function, which returns the default False.
        ''' </summary>
        Private Shared Function AmountValidation(ByVal target As Object, _
                               ByVal e As Validation.RuleArgs) As Boolean
            Dim moBO As CMM = CType(target, CMM)
            If Math.Abs(moBO._amount.Float) + Math.Abs(moBO._transAmount.Float) + _
                Math.Abs(moBO._value1.Float) + Math.Abs(moBO._value2.Float) + _
                Math.Abs(moBO._value3.Float) + Math.Abs(moBO._value4.Float) + _
                Math.Abs(moBO._value5.Float) = 0 Then
                e.Description = SatResourceProxy.ResStr("You must enter value to atleast one of value boxes.")
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Strips "Anal" from the property name, so "AnalN3" is looked up as "N3". The live-code
        ''' rule is added with priority 2 only if NDInfoList contains that code, which lets
        ''' unconfigured analysis fields go unchecked.
        ''' </summary>
        Private Sub InsertAnalysisValidation(ByVal NCode As String)
            If velvatix.BO.LA.NDInfoList.ContainsCode(NCode.Replace("Anal", String.Empty)) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, NCode, 2)
            End If
        End Sub
        ''' <summary>
        ''' Rules common to every instance. BudgetCode must be present and must exist in the WBS
        ''' list, while Period and TransDate must be valid in LDInfo. PoNo is limited to 15
        ''' characters.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf StringRequired, "BudgetCode")
            ValidationRules.AddRule(AddressOf WBIInfoList.ContainsBudgetCode, "BudgetCode")
            ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period")
            ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate")
            ValidationRules.AddRule(AddressOf StringMaxLength, New MaxLengthRuleArgs("PoNo", 15))
            ValidationRules.AddRule(AddressOf AmountValidation, "Amount")
            ' These dependencies make any change to Value1-5 or TransAmount re-check the Amount
            ' rules, so the error raised by AmountValidation clears as soon as one value box
            ' becomes non-zero.
            ValidationRules.AddDependantProperty("Value1", "Amount")
            ValidationRules.AddDependantProperty("Value2", "Amount")
            ValidationRules.AddDependantProperty("Value3", "Amount")
            ValidationRules.AddDependantProperty("Value4", "Amount")
            ValidationRules.AddDependantProperty("Value5", "Amount")
            ValidationRules.AddDependantProperty("TransAmount", "Amount")
            InsertAnalysisValidation("AnalN0")
            InsertAnalysisValidation("AnalN1")
            InsertAnalysisValidation("AnalN2")
            InsertAnalysisValidation("AnalN3")
            InsertAnalysisValidation("AnalN4")
            InsertAnalysisValidation("AnalN5")
            InsertAnalysisValidation("AnalN6")
            InsertAnalysisValidation("AnalN7")
            InsertAnalysisValidation("AnalN8")
            InsertAnalysisValidation("AnalN9")
        End Sub

        ''' <summary>
        ''' Adds the fixed rules first, then rules driven by the class schema for each field.
        ''' Required fields get an Error rule and fields with a pattern get a Warning regex rule.
        ''' Fields mapped in CATMAPInfoList get an Information-level live-code rule, except
        ''' AnalN0-9, which InsertAnalysisValidation already covered.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each f As ClassField In ClassSchema(Of CMM)._fieldList
                If f.Required Then ValidationRules.AddRule(AddressOf StringRequired, f.FieldName, RuleSeverity.Error)
                If Not String.IsNullOrEmpty(f.RegexPattern) Then ValidationRules.AddRule(AddressOf RegExMatch, New RegExRuleArgs(f.FieldName, f.RegexPattern) With {.Severity = RuleSeverity.Warning})
                If CATMAPInfoList.ContainsCode(f.FieldName, Nothing) AndAlso Not f.FieldName.MatchesRegExp("AnalN[0-9]", True) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, New RuleArgs(f.FieldName) With {.Severity = RuleSeverity.Information})
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private so instances come only from the shared factories, the data portal or cloning.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub
        ''' <summary>
        ''' Returns an instance built without the data portal: no keys are set and no rules have
        ''' been checked yet.
        ''' </summary>
        Public Shared Function BlankCMM() As CMM
            Return New CMM()
        End Function

        ''' <summary>
        ''' Goes through DataPortal_Create, which runs locally, sets the key fields and checks the
        ''' rules. Nothing is read from the database.
        ''' </summary>
        Public Shared Function NewCMM(ByVal pPoNo As String, ByVal pPoLine As Integer) As CMM
            Return DataPortal.Create(Of CMM)(New Criteria(pPoNo, pPoLine))
        End Function

        Public Shared Function NewBO(ByVal ID As String) As CMM
            Dim DotX As MatchCollection
            DotX = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pPoNo As String: pPoNo = DotX.Item(0).Value.Trim
            Dim pPoLine As Integer: pPoLine = DotX.Item(1).Value.Trim
            Return NewCMM(pPoNo, pPoLine)
        End Function

        ''' <summary>
        ''' Fetches the row. If no row matches, the returned object keeps its defaults, with empty
        ''' keys, and still goes through the WBS lookup below.
        ''' </summary>
        Public Shared Function GetCMM(ByVal pPoNo As String, ByVal pPoLine As Integer) As CMM
            Dim bo As CMM = DataPortal.Fetch(Of CMM)(New Criteria(pPoNo, pPoLine))
            ' BUDGET_CODE is not read from the row; it is derived from the WBS item. It is written
            ' to the field directly, so no PropertyChanged is raised and the object stays clean;
            ' rules are then re-checked for the new value.
            Dim wbsInfo = bo.GetWbsInfo
            bo._budgetCode = wbsInfo.WbsCode
            bo.ValidationRules.CheckRules()
            Return bo
        End Function

        ''' <summary>
        ''' Same ID parsing as NewBO, but it fetches the existing row instead of creating one.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As CMM
            Dim DotX As MatchCollection
            DotX = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pPoNo As String: pPoNo = DotX.Item(0).Value.Trim
            Dim pPoLine As Integer: pPoLine = DotX.Item(1).Value.Trim
            Return GetCMM(pPoNo, pPoLine)
        End Function

        ''' <summary>
        ''' Deletes directly through the data portal without loading the object first.
        ''' </summary>
        Public Shared Sub DeleteCMM(ByVal pPoNo As String, ByVal pPoLine As Integer)
            DataPortal.Delete(New Criteria(pPoNo, pPoLine))
        End Sub

#End Region

#Region "Data Access"
        ''' <summary>
        ''' Doubles each single quote so the value can sit inside a quoted SQL literal in the
        ''' statements built from XML literals below. Nothing yields an empty string.
        ''' </summary>
        Private Shared Function SqlSafe(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Keeps WbsId and BudgetCode in step before saving. A WBS id, when present, wins and sets
        ''' the budget code. Otherwise the budget code is looked up in the WBI code dictionary to
        ''' recover the id, and an unknown code leaves the id empty. Fields are written directly, so
        ''' nothing is marked dirty; the rules are re-checked because BudgetCode may have changed.
        ''' </summary>
        Private Sub Convert_WBI_BudgetCode()
            If Not String.IsNullOrEmpty(_wbsId) Then
                Dim wbi As WBIInfo = GetWbsInfo()
                _budgetCode = wbi.WbsCode
            ElseIf Not String.IsNullOrEmpty(_budgetCode) Then
                If WBIInfoList.GetWBICodeDic.ContainsKey(_budgetCode) Then _wbsId = WBIInfoList.GetWBICodeDic.Item(_budgetCode).WbsId
            End If
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The conversion runs before the dirty and savable checks so the validation result
        ''' reflects the derived budget code. The cached info list is cleared before the base Save
        ''' so later list reads reload.
        ''' </summary>
        Public Overloads Overrides Function Save() As CMM
            Convert_WBI_BudgetCode()
            If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CMM")))
            ApplyEdit()
            CMMInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Copies this line as a new line of the same PO. The line number is given a placeholder
        ''' that DataPortal_Insert replaces with the next free line. Approval data is cleared and
        ''' the entry stamp is set to the current user and today. MarkNew makes the next Save insert
        ''' rather than update. Version and IS_CURRENT_VER are carried over unchanged.
        ''' </summary>
        Public Function CloneCMM() As CMM
            Dim Result = MyBase.Clone()
            Result._poNo = PoNo
            Result._poLine = Integer.MinValue
            Result._apprStatus = String.Empty
            Result._apprNotes = String.Empty
            Result._apprDate.Text = String.Empty
            Result._apprBy = String.Empty
            Result._entryBy = velvatixContext.CurrentUserCode
            Result._entryDate = Today.ToSunDate
            Result.MarkNew()
            Result.ApplyEdit()
            Return Result
        End Function

        ''' <summary>
        ''' Serializable so it can travel through the data portal. It carries only the PO number and
        ''' line; the entity and site come from the object's own fields.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _poNo As String = String.Empty
            Public _poLine As Integer
            Public Sub New(ByVal pPoNo As String, ByVal pPoLine As Integer)
                _poNo = pPoNo
                _poLine = pPoLine
            End Sub
        End Class

        ''' <summary>
        ''' RunLocal keeps creation on the client, since it needs no database access.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _poNo = criteria._poNo
            _poLine = criteria._poLine
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Opens its own SqlConnection instead of the ConnectionManager used by the write methods.
        ''' Only the first matching row is loaded, and the rules are checked whether or not a row
        ''' was found.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using Cn As New SqlConnection(Database.LanletecConnection)
                Cn.Open()
                Using Cm As SqlCommand = Cn.CreateSQLCommand
                    Cm.CommandType = CommandType.Text
                    Cm.CommandText = <Script>SELECT * FROM velvatix_WBI_COMMITMENT WHERE DTB=@DTB AND SITE=@SITE AND PO_NO=@PO_NO AND PO_LINE=@PO_LINE </Script>.Value.Trim
                    Cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    Cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    Cm.Parameters.AddWithValue("@PO_NO", If(criteria._poNo, String.Empty))
                    Cm.Parameters.AddWithValue("@PO_LINE", criteria._poLine)
                    Using Dr As SafeDataReader = New SafeDataReader(Cm.ExecuteReader())
                        If Dr.Read Then
                            FetchObject(Dr)
                        End If
                        ValidationRules.CheckRules()
                    End Using
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Maps columns by name, so the SELECT * in DataPortal_Fetch must return these column
        ''' names. String columns are trimmed, and integer dates and decimals are assigned through
        ''' Text for the Smart types to convert.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            _poNo = dr.GetString("PO_NO").Trim
            _poLine = dr.GetInt32("PO_LINE")
            _wbsId = dr.GetString("WBS_ID").Trim
            _transDate.Text = dr.GetInt32("TRANS_DATE")
            _period.Text = dr.GetInt32("PERIOD")
            _descriptn = dr.GetString("DESCRIPTN").Trim
            _apprStatus = dr.GetString("APPR_STATUS").Trim
            _apprDate.Text = dr.GetInt32("APPR_DATE")
            _apprNotes = dr.GetString("APPR_NOTES").Trim
            _apprBy = dr.GetString("APPR_BY").Trim
            _amount.Text = dr.GetDecimal("AMOUNT")
            _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
            _convCode = dr.GetString("CONV_CODE").Trim
            _convRate = dr.GetDecimal("CONV_RATE")
            _value1.Text = dr.GetDecimal("VALUE_1")
            _value2.Text = dr.GetDecimal("VALUE_2")
            _value3.Text = dr.GetDecimal("VALUE_3")
            _value4.Text = dr.GetDecimal("VALUE_4")
            _value5.Text = dr.GetDecimal("VALUE_5")
            _analN0 = dr.GetString("ANAL_N0").Trim
            _analN1 = dr.GetString("ANAL_N1").Trim
            _analN2 = dr.GetString("ANAL_N2").Trim
            _analN3 = dr.GetString("ANAL_N3").Trim
            _analN4 = dr.GetString("ANAL_N4").Trim
            _analN5 = dr.GetString("ANAL_N5").Trim
            _analN6 = dr.GetString("ANAL_N6").Trim
            _analN7 = dr.GetString("ANAL_N7").Trim
            _analN8 = dr.GetString("ANAL_N8").Trim
            _analN9 = dr.GetString("ANAL_N9").Trim
            _entryBy = dr.GetString("ENTRY_BY").Trim
            _entryDate = dr.GetInt32("ENTRY_DATE")
            _version = dr.GetString("VERSION").Trim
            _isCurrentVer = dr.GetString("IS_CURRENT_VER").Trim
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using Cm As SqlCommand = cn.Connection.CreateSQLCommand
                    Cm.CommandType = CommandType.Text
                    Cm.CommandText = <Script>SELECT MAX(PO_LINE) FROM velvatix_WBI_COMMITMENT WHERE DTB=@DTB AND SITE=@SITE AND PO_NO=@PO_NO </Script>.Value.Trim
                    Cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    Cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    Cm.Parameters.AddWithValue("@PO_NO", If(_poNo, String.Empty))
                    _poLine = CInt(DNz(Cm.ExecuteScalar, 0)) + 1
                End Using
                ' The same stored procedure serves insert and update, so it receives the full key
                ' and every column.
                Using Cm As SqlCommand = cn.Connection.CreateSQLCommand
                    Cm.CommandType = CommandType.StoredProcedure
                    Cm.CommandText = "velvatix_CMM_InsertUpdate"
                    AddInsertParameters(Cm)
                    Cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared by DataPortal_Insert and DataPortal_Update. Text fields are trimmed, and the
        ''' Smart types supply their database form through DBValue. Unlike the query methods, the
        ''' entity and site are passed without a null fallback.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@PO_NO", _poNo.Trim)
            cm.Parameters.AddWithValue("@PO_LINE", _poLine)
            cm.Parameters.AddWithValue("@WBS_ID", _wbsId.Trim)
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@APPR_STATUS", _apprStatus.Trim)
            cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
            cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
            cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
            cm.Parameters.AddWithValue("@TRANS_AMOUNT", _transAmount.DBValue)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
            cm.Parameters.AddWithValue("@ANAL_N0", _analN0.Trim)
            cm.Parameters.AddWithValue("@ANAL_N1", _analN1.Trim)
            cm.Parameters.AddWithValue("@ANAL_N2", _analN2.Trim)
            cm.Parameters.AddWithValue("@ANAL_N3", _analN3.Trim)
            cm.Parameters.AddWithValue("@ANAL_N4", _analN4.Trim)
            cm.Parameters.AddWithValue("@ANAL_N5", _analN5.Trim)
            cm.Parameters.AddWithValue("@ANAL_N6", _analN6.Trim)
            cm.Parameters.AddWithValue("@ANAL_N7", _analN7.Trim)
            cm.Parameters.AddWithValue("@ANAL_N8", _analN8.Trim)
            cm.Parameters.AddWithValue("@ANAL_N9", _analN9.Trim)
            cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy.Trim)
            cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate)
            cm.Parameters.AddWithValue("@VERSION", _version.Trim)
            cm.Parameters.AddWithValue("@IS_CURRENT_VER", _isCurrentVer)
        End Sub

        ''' <summary>
        ''' Uses the in-memory PoLine as it is, so the row updated is the one the object was fetched
        ''' or inserted as.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_CMM_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes using the object's current key, so a deleted object goes through the same path
        ''' as DeleteCMM.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_poNo, _poLine))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = <Script>DELETE velvatix_WBI_COMMITMENT WHERE DTB=@DTB AND SITE=@SITE AND PO_NO=@PO_NO AND PO_LINE=@PO_LINE</Script>.Value.Trim
                    cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    cm.Parameters.AddWithValue("@PO_NO", If(criteria._poNo, String.Empty))
                    cm.Parameters.AddWithValue("@PO_LINE", criteria._poLine)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Clears the CMMInfoList cache after any data portal call that runs on the server side, so
        ''' cached lists do not show stale lines. Save also clears it on the calling side.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                CMMInfoList.InvalidateCache()
            End If
        End Sub

        ''' <summary>
        ''' Answers from CMMInfoList rather than querying the table, so the result depends on that
        ''' list's contents.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Return CMMInfoList.ContainsID(ID, Nothing)
        End Function
        ''' <summary>
        ''' Counts rows for the key in the current entity and site, using a SQL text built with
        ''' SqlSafe-escaped literals; a count above zero means the key is taken.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pPoNo As String, ByVal pPoLine As Integer) As Boolean
            Dim SQLStm As String
            SQLStm = <Script>SELECT COUNT(*) FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(velvatixContext.CurrentBECode) %>' AND SITE='<%= SqlSafe(velvatixContext.MySite) %>' AND PO_NO='<%= SqlSafe(pPoNo) %>' AND PO_LINE='<%= pPoLine %>'</Script>.Value.Trim
            Return SQLCommander.GetScalarInteger(SQLStm, "") > 0
        End Function

        ''' <summary>
        ''' The newId argument is ignored; the copy always keeps this object's PO number and gets a
        ''' new line on insert.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneCMM()
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Command names offered for this object type, in display order, with "|" entries between
        ''' the groups.
        ''' </summary>
        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            Return {"Create", "Amend", "Delete", "Copy", "|", "TransferIn", "TransferOut", "|", "Approve", "NewRevision", "|", "Document"}
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(CMM).ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            Return Leaf(GetType(CMM).ToString)
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            Return CMMInfoList.GetCMMInfoList
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Always reports the fixed text "dummy" and discards any value assigned, so conversion
        ''' code that reads it gets no account from this object.
        ''' </summary>
        Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
            Get
                Return "dummy"
            End Get
            Set(ByVal value As String)
                'Do nothing
            End Set
        End Property

        ''' <summary>
        ''' SDate and SPeriod hand the converter the live date and period objects, not copies made
        ''' here.
        ''' </summary>
        Public Function SDate() As Helper.SmartDate Implements ICurrencyConvertable.SDate
            Return _transDate
        End Function

        Public Function SPeriod() As Helper.SmartPeriod Implements ICurrencyConvertable.SPeriod
            Return _period
        End Function

        ''' <summary>
        ''' Cached converter, rebuilt only when the trimmed currency code no longer matches the
        ''' converter's CurrencyCode. For example, changing ConvCode from one currency to another
        ''' makes the next read fetch a new converter from CNInfoList.
        ''' </summary>
        Private _converter As ICurrencyConverter
        Public ReadOnly Property CurrencyConverter() As velvatix.BO.LA.ICurrencyConverter
            Get
                If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then
                    _converter = CNInfoList.GetConverter(_convCode, Me)
                End If
                Return _converter
            End Get
        End Property

#End Region

#Region "Event handling"

        ''' <summary>
        ''' The PropertyChanged handler is attached here after deserialization, so the amount and
        ''' rate recalculations below run only on instances that went through serialization, such as
        ''' those returned by the data portal.
        ''' </summary>
        Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.OnDeserialized(context)
            AddHandler PropertyChanged, New PropertyChangedEventHandler(AddressOf BIV_PropertyChanged)
        End Sub
        ''' <summary>
        ''' Writes to the fields directly so PropertyChanged is not raised again, which avoids loops
        ''' between the amount and rate cases. The exception is Period, which is set through its
        ''' property. Any exception is logged and swallowed, so a failed conversion leaves the
        ''' fields partly updated without telling the caller.
        ''' </summary>
        Private Sub BIV_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                Select Case e.PropertyName
                    Case "BudgetCode"
                        _wbsId = String.Empty
                    Case "TransDate"
                        ' Derives the period from the date only when none was entered, so a period
                        ' the user typed is kept.
                        If String.IsNullOrEmpty(Period) Then Period = _transDate.Date.ToSunPeriod
                    Case "ConvCode"
                        ' Rates are stored as absolute values here and in the Amount case, so a
                        ' negative rate from the converter becomes positive.
                        _convRate = Math.Abs(CurrencyConverter.DefaultRate)
                        _amount.Float = 0
                        _transAmount.Float = 0
                    Case "TransAmount"
                        _transAmount.Float = _transAmount.Float.RoundOA(_convCode)
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                    Case "ConvRate"
                        ' If only the base amount is known, the transaction amount is derived from
                        ' it. Otherwise, including when both are set, the base amount is
                        ' recomputed from the transaction amount, so the transaction amount takes
                        ' precedence.
                        If _amount.Float <> 0 AndAlso _transAmount.Float = 0 Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                        End If
                    Case "Amount"
                        ' With no transaction amount, one is derived at the current rate. When
                        ' both amounts exist, the rate is recomputed from them instead. For
                        ' example, base 200 and transaction 100 give the spot rate SpotRate
                        ' returns for that pair, stored as an absolute value.
                        If _transAmount.Float = 0 Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _convRate = Math.Abs(CurrencyConverter.SpotRate(_amount.Float, _transAmount.Float))
                        End If

                End Select
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

#End Region

#Region "Object specific operators"

        ''' <summary>
        ''' Callers run this before editing; it stops the edit with a business-rule error once the
        ''' line's status is exactly "Approved".
        ''' </summary>
        Public Sub CheckStatusBeforeEditing()
            If _apprStatus = "Approved" Then
                ExceptionThower.BusinessRuleStop("Commitment has been approved. You can not edit it anymore")
            End If
        End Sub

        ''' <summary>
        ''' Approves every line of the PO whose status is not yet "Approved", in one SQL update
        ''' under the object lock. Notes are fitted to 100 characters with FitRight. The fields of
        ''' this instance are not refreshed, so it must be fetched again to show the new status.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String)
            If _apprStatus = "Approved" Then
                ExceptionThower.BusinessRuleStop("PO has been approved already")
            Else
                Dim strMess As String = String.Empty
                If LOCK.LockObject(Me, strMess) Then
                    Dim SQLStm As String
                    SQLStm = <Script>
UPDATE velvatix_WBI_COMMITMENT 
SET APPR_STATUS='Approved', APPR_DATE=<%= Today.ToSunDate %>, APPR_BY='<%= SqlSafe(velvatixContext.CurrentUserCode) %>',APPR_NOTES='<%= SqlSafe(StrUtilities.FitRight(pNotes, 100, " "c)) %>'
WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>' AND APPR_STATUS &lt;&gt;'Approved'</Script>.Value.Trim
                    SQLCommander.RunInsertUpdate(SQLStm, "", 0)
                    LOCK.UnLock(Me)
                Else
                    ' When the lock is held elsewhere, strMess carries the holder's identity into
                    ' the message.
                    ExceptionThower.BusinessRuleStop("PO is locked for editing by {0}. Please wait until he/she finish", strMess)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clears the approval of this one line and records who cleared it and when, with "Clear"
        ''' as the note. MarkDirty makes Save accept the object even with no property change. Unlock
        ''' is in Finally, so the lock is released even if Save throws, for example when validation
        ''' fails.
        ''' </summary>
        Public Sub ZClear()
            Dim strMess As String = String.Empty
            If LOCK.LockObject(Me, strMess) Then
                _apprStatus = String.Empty
                _apprDate.Text = Today.ToSunDate
                _apprBy = velvatixContext.CurrentUserCode
                _apprNotes = "Clear"
                MarkDirty()
                Try
                    Save()
                Finally
                    LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", strMess)
            End If
        End Sub

        ''' <summary>
        ''' Starts a new revision of the whole PO. The current lines are snapshotted into the
        ''' version table, then every line gets the next version number, empty approval fields and a
        ''' fresh entry stamp. When no version is stored, "0001" is used as the base for
        ''' GuessNextString. The new version string is returned, but the fields of this instance are
        ''' not changed.
        ''' </summary>
        Public Function NewVersion() As String
            Dim CurrentVersion As String
            Dim NextVersion As String
            Dim SQLStm As String
            SQLStm = <Script>
SELECT MAX(VERSION) FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>'
                         </Script>.Value.Trim
            CurrentVersion = SQLCommander.GetScalarString(SQLStm, "")
            If String.IsNullOrEmpty(CurrentVersion) Then CurrentVersion = "0001"
            NextVersion = StrUtilities.GuessNextString(CurrentVersion)

            ' Existing snapshot rows for the versions about to be copied are removed first so a repeat run
            ' does not duplicate them. The copy uses SELECT *, so both tables must keep the same
            ' column layout.
            SQLStm = <Script>
DELETE velvatix_WBI_COMMITMENT_VER WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>' AND VERSION IN (SELECT VERSION FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>')

INSERT INTO velvatix_WBI_COMMITMENT_VER SELECT * FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>'
                         </Script>.Value.Trim
            SQLCommander.RunInsertUpdate(SQLStm, "", 0)

            ' Runs as a separate statement after the snapshot, so the version table keeps the
            ' pre-revision approval data while the live rows are reset for the new version.
            SQLStm = <Script>
UPDATE velvatix_WBI_COMMITMENT 
SET APPR_STATUS='', APPR_BY='',APPR_NOTES='', VERSION='<%= SqlSafe(NextVersion) %>',ENTRY_BY='<%= SqlSafe(velvatixContext.CurrentUserCode) %>',ENTRY_DATE=<%= Today.ToSunDate %>

FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>'
                         </Script>.Value.Trim
            SQLCommander.RunInsertUpdate(SQLStm, "", 0)
            Return NextVersion
        End Function

        ''' <summary>
        ''' Returns three tables in a fixed order: "header" with the distinct PO number, "data" with
        ''' the live lines joined to their WBS rows, and "Revisions" with the snapshot lines ordered
        ''' by version. The two joined queries go through SecureSQLCommander with this type's name.
        ''' </summary>
        Public Function GetMyReportDataset() As List(Of DataTable)
            Dim Myds As New List(Of DataTable)
            Dim SqlStm As String
            SqlStm = <Script>SELECT DISTINCT [PO_NO] FROM velvatix_WBI_COMMITMENT WHERE DTB='<%= SqlSafe(_DTB) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND PO_NO='<%= SqlSafe(_poNo) %>'</Script>.Value.Trim
            Dim dtH As DataTable = SQLCommander.Extract(SqlStm, "", 0)
            dtH.TableName = "header"
            Myds.Add(dtH)
            ' The LEFT OUTER JOIN keeps lines whose WBS id has no matching WBS row; their WBS
            ' columns come back null.
            SqlStm = <Script>SELECT c.*, w.* FROM velvatix_WBI_COMMITMENT c LEFT OUTER JOIN velvatix_WBI w ON c.DTB=w.DTB AND c.SITE=w.SITE AND c.WBS_ID = w.WBS_ID 
 WHERE c.DTB='<%= SqlSafe(_DTB) %>' AND c.SITE='<%= SqlSafe(_SITE) %>' AND c.PO_NO='<%= SqlSafe(_poNo) %>' ORDER BY c.PO_NO,c.PO_LINE</Script>.Value.Trim
            Dim dt As DataTable = SecureSQLCommander.Extract(SqlStm, GetType(CMM).ToString, "")
            dt.TableName = "data"
            Myds.Add(dt)

            SqlStm = <Script>SELECT c.*, w.* FROM velvatix_WBI_COMMITMENT_VER c LEFT OUTER JOIN velvatix_WBI w ON c.DTB=w.DTB AND c.SITE=w.SITE AND c.WBS_ID = w.WBS_ID 
WHERE c.DTB='<%= SqlSafe(_DTB) %>' AND c.SITE='<%= SqlSafe(_SITE) %>' AND c.PO_NO='<%= SqlSafe(_poNo) %>' ORDER BY c.PO_NO,c.VERSION</Script>.Value.Trim
            Dim Revisions As DataTable = SecureSQLCommander.Extract(SqlStm, GetType(CMM).ToString, "")
            Revisions.TableName = "Revisions"
            Myds.Add(Revisions)

            Return Myds
        End Function

        ''' <summary>
        ''' Builds the document-link reference from the transaction type and the PO number, for
        ''' example "CMM#PO123". All lines of one PO therefore share the same reference.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType, _poNo)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "CMM"
        End Function

#End Region

    End Class
End Namespace
