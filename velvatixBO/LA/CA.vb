' Holds one account row of the SSRFACC table, keyed by SUN_DB and ACCNT_CODE, as a CSLA editable
' business object. Each setter checks write permission, turns null into an empty string and calls
' PropertyHasChanged only when the value really differs, which marks the object dirty and reruns
' its rules. Shared factories go through DataPortal: Create only sets the key, while Fetch reads
' the row in FetchObject and splits the packed ENTER_ANAL and USER_AREA columns into separate
' fields through ClassSchema. On save, AddInsertParameters packs those fields back, and one stored
' procedure serves both insert and update. The validation rules come from ClassSchema's field
' list, and the CAInfoList cache is cleared on Save and after server-side portal calls.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace LA

<Serializable()> _
Partial Public Class CA
    Inherits BusinessBase(Of CA)
    Implements velvatix.Helper.IGenPartObject
    Implements velvatix.BO.IDocLink

#Region "Business Properties and Methods"

    Private _DTB As String, _accntCode As String, _lookup As String, _updated As Helper.SmartDate, _accntName As String, _accntType As String, _balnceOpn As String, _suspend As String
    Private _convCntrl As String, _convCode As String, _suppReval As String
    Private _commitAcc As String, _comments As String
    ''' <summary>
    ''' _enterAnal keeps the raw ENTER_ANAL column. The ten _requiredT fields are slices of it:
    ''' FetchObject splits them out and AddInsertParameters folds them back in before the column is
    ''' written.
    ''' </summary>
    Private _enterAnal As String, _addCode As String
    Private _directDb As String, _priority As String, _payMethod As String
    Private _creditLim As Decimal, _paymntDay As Short, _paymntTrm As String, _discDays As Short, _discount As Decimal, _discDays2 As Short, _discount2 As Decimal
    Private _lastTrans As Helper.SmartDate
    Private _transPres As String, _accBalnce As Decimal, _ordBalnce As Decimal
    Private _allocProg As String
    ''' <summary>
    ''' _userArea keeps the raw USER_AREA column, and _esrTemplate is a sub-field packed inside it
    ''' in the same way.
    ''' </summary>
    Private _userArea As String
    Private _analA0 As String, _analA1 As String, _analA2 As String
    Private _analA3 As String, _analA4 As String, _analA5 As String
    Private _analA6 As String, _analA7 As String, _analA8 As String, _analA9 As String
    Private _taxCode As String
    Private _data1 As String
    Private _settlement As String, _linkAcc As String, _defBankCode As String, _overTolInd As String, _tolDays As Short
    Private _esrTemplate As String
    ''' <summary>
    ''' Each RequiredT field corresponds to one slot of _enterAnal, looked up in ClassSchema by this
    ''' exact field name, so renaming a field changes which slot it maps to.
    ''' </summary>
    Private _requiredT0 As String, _requiredT1 As String, _requiredT2 As String, _requiredT3 As String, _requiredT4 As String
    Private _requiredT5 As String, _requiredT6 As String, _requiredT7 As String, _requiredT8 As String, _requiredT9 As String

    ''' <summary>
    ''' The attribute marks AccntCode as the key, and not an identity column, for data-bound
    ''' designers. The key has no setter; it is assigned only by DataPortal_Create, FetchObject and
    ''' CloneCA.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property

    Public Property Lookup() As String
        Get
            Return _lookup
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty(True) throws rather than returning False when writing is not
            ' allowed. Null is turned into String.Empty so stored strings never become Nothing
            ' through this setter. The comparison calls Equals on the stored field, so that field
            ' must already hold a string, as it does after FetchObject.
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                ' With no argument, PropertyHasChanged works out the property name from the
                ' calling setter, marks the object dirty and rechecks the rules attached to that
                ' name.
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The date is read and written through the SmartDate's Text, so the comparison is textual. The
    ''' stored UPDATED column does not take this value: AddInsertParameters always sends today's
    ''' date.
    ''' </summary>
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Text.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AccntName() As String
        Get
            Return _accntName
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _accntName.Equals(value) Then
                _accntName = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AccntType() As String
        Get
            Return _accntType
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' The comparison ignores case, so changing "m" to "M" is not a change and raises no
            ' rule.
            If Not _accntType.Equals(value, StringComparison.OrdinalIgnoreCase) Then
                ' A type change is blocked only when the account has transactions (TransPres "Y")
                ' and either the old or the new type is "M". For example, with TransPres "Y", "B"
                ' to "M" stops, "M" to "B" stops, and "B" to "P" is allowed. With TransPres empty,
                ' any change passes.
                If _transPres.Equals("Y", StringComparison.OrdinalIgnoreCase) _
                AndAlso (value.Equals("M", StringComparison.OrdinalIgnoreCase) _
                    OrElse _accntType.Equals("M", StringComparison.OrdinalIgnoreCase)) _
                Then
                    ExceptionThower.BusinessRuleStop("You cannot change account type from / to Memo type when account has transactions")
                End If
                ' The type is stored in upper case so later comparisons and the saved ACCNT_TYPE
                ' agree. AddInsertParameters upper-cases it again.
                _accntType = value.ToUpper
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property BalnceOpn() As String
        Get
            Return _balnceOpn
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _balnceOpn.Equals(value) Then
                _balnceOpn = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the CONV_CNTRL text as a Boolean, where only the exact text "Y" reads as True.
    ''' </summary>
    Public Property ConvCntrl() As Boolean
        Get
            CanReadProperty(True)
            Return _convCntrl = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty(True)
            ' The value is rewritten only when the Boolean actually flips. A fetched "N" reads
            ' False, and setting False leaves "N" untouched. Setting True writes "Y", and setting
            ' False from "Y" writes an empty string.
            If (_convCntrl = "Y") <> value Then
                If value Then _convCntrl = "Y" Else _convCntrl = String.Empty
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property SuppReval() As String
        Get
            Return _suppReval
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _suppReval.Equals(value) Then
                _suppReval = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property CommitAcc() As String
        Get
            Return _commitAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _commitAcc.Equals(value) Then
                _commitAcc = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AddCode() As String
        Get
            Return _addCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _addCode.Equals(value) Then
                _addCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property DirectDb() As String
        Get
            Return _directDb
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _directDb.Equals(value) Then
                _directDb = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return _priority
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _priority.Equals(value) Then
                _priority = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property PayMethod() As String
        Get
            Return _payMethod
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _payMethod.Equals(value) Then
                _payMethod = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Numeric properties need no null handling. They compare with Equals so that an unchanged
    ''' value does not dirty the object.
    ''' </summary>
    Public Property CreditLim() As Decimal
        Get
            Return _creditLim
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _creditLim.Equals(value) Then
                _creditLim = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property PaymntDay() As Short
        Get
            Return _paymntDay
        End Get
        Set(ByVal value As Short)
            CanWriteProperty(True)
            If Not _paymntDay.Equals(value) Then
                _paymntDay = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property PaymntTrm() As String
        Get
            Return _paymntTrm
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _paymntTrm.Equals(value) Then
                _paymntTrm = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property DiscDays() As Short
        Get
            Return _discDays
        End Get
        Set(ByVal value As Short)
            CanWriteProperty(True)
            If Not _discDays.Equals(value) Then
                _discDays = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Discount() As Decimal
        Get
            Return _discount
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _discount.Equals(value) Then
                _discount = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property DiscDays2() As Short
        Get
            Return _discDays2
        End Get
        Set(ByVal value As Short)
            CanWriteProperty(True)
            If Not _discDays2.Equals(value) Then
                _discDays2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Discount2() As Decimal
        Get
            Return _discount2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _discount2.Equals(value) Then
                _discount2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' LastTrans and TransPres are read-only. FetchObject loads them and CloneCA clears them, and
    ''' TransPres drives the guards in AccntType and DeleteCA.
    ''' </summary>
    Public ReadOnly Property LastTrans() As String
        Get
            Return _lastTrans.Text
        End Get
    End Property

    Public ReadOnly Property TransPres() As String
        Get
            Return _transPres
        End Get
    End Property

    Public Property AccBalnce() As Decimal
        Get
            Return _accBalnce
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _accBalnce.Equals(value) Then
                _accBalnce = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property OrdBalnce() As Decimal
        Get
            Return _ordBalnce
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _ordBalnce.Equals(value) Then
                _ordBalnce = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AllocProg() As String
        Get
            Return _allocProg
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _allocProg.Equals(value) Then
                _allocProg = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property EsrTemplate() As String
        Get
            Return _esrTemplate
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _esrTemplate.Equals(value) Then
                _esrTemplate = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA0() As String
        Get
            Return _analA0
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA0.Equals(value) Then
                _analA0 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA1() As String
        Get
            Return _analA1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA1.Equals(value) Then
                _analA1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA2() As String
        Get
            Return _analA2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA2.Equals(value) Then
                _analA2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA3() As String
        Get
            Return _analA3
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA3.Equals(value) Then
                _analA3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA4() As String
        Get
            Return _analA4
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA4.Equals(value) Then
                _analA4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA5() As String
        Get
            Return _analA5
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA5.Equals(value) Then
                _analA5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA6() As String
        Get
            Return _analA6
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA6.Equals(value) Then
                _analA6 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA7() As String
        Get
            Return _analA7
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA7.Equals(value) Then
                _analA7 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA8() As String
        Get
            Return _analA8
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA8.Equals(value) Then
                _analA8 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalA9() As String
        Get
            Return _analA9
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _analA9.Equals(value) Then
                _analA9 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property TaxCode() As String
        Get
            Return _taxCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _taxCode.Equals(value) Then
                _taxCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property is named DataAccessGroup but is backed by _data1 and the DATA_1 column.
    ''' Authorization and change notification use the explicit name "Data1", not the property's own
    ''' name.
    ''' </summary>
    Public Property DataAccessGroup() As String
        Get
            Return _data1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Data1", True)
            If value Is Nothing Then value = String.Empty
            If Not _data1.Equals(value) Then
                _data1 = value
                PropertyHasChanged("Data1")
            End If
        End Set
    End Property

    Public Property Settlement() As String
        Get
            Return _settlement
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _settlement.Equals(value) Then
                _settlement = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property LinkAcc() As String
        Get
            Return _linkAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _linkAcc.Equals(value) Then
                _linkAcc = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property DefBankCode() As String
        Get
            Return _defBankCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _defBankCode.Equals(value) Then
                _defBankCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property OverTolInd() As String
        Get
            Return _overTolInd
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _overTolInd.Equals(value) Then
                _overTolInd = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property TolDays() As Short
        Get
            Return _tolDays
        End Get
        Set(ByVal value As Short)
            CanWriteProperty(True)
            If Not _tolDays.Equals(value) Then
                _tolDays = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA's BusinessBase uses this value for object equality, hashing and ToString, so two
    ''' instances with the same account code compare equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _accntCode
    End Function

    Public Property RequiredT0() As String
        Get
            Return _requiredT0
        End Get
        Set(ByVal value As String)
            ' RequiredT0 through RequiredT9 pass their names explicitly; the names match the
            ' property names, so rules registered under them run on change.
            CanWriteProperty("RequiredT0", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT0.Equals(value) Then
                _requiredT0 = value
                PropertyHasChanged("RequiredT0")
            End If
        End Set
    End Property

    Public Property RequiredT1() As String
        Get
            Return _requiredT1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT1", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT1.Equals(value) Then
                _requiredT1 = value
                PropertyHasChanged("RequiredT1")
            End If
        End Set
    End Property

    Public Property RequiredT2() As String
        Get
            Return _requiredT2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT2", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT2.Equals(value) Then
                _requiredT2 = value
                PropertyHasChanged("RequiredT2")
            End If
        End Set
    End Property

    Public Property RequiredT3() As String
        Get
            Return _requiredT3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT3", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT3.Equals(value) Then
                _requiredT3 = value
                PropertyHasChanged("RequiredT3")
            End If
        End Set
    End Property

    Public Property RequiredT4() As String
        Get
            Return _requiredT4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT4", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT4.Equals(value) Then
                _requiredT4 = value
                PropertyHasChanged("RequiredT4")
            End If
        End Set
    End Property

    Public Property RequiredT5() As String
        Get
            Return _requiredT5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT5", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT5.Equals(value) Then
                _requiredT5 = value
                PropertyHasChanged("RequiredT5")
            End If
        End Set
    End Property

    Public Property RequiredT6() As String
        Get
            Return _requiredT6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT6", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT6.Equals(value) Then
                _requiredT6 = value
                PropertyHasChanged("RequiredT6")
            End If
        End Set
    End Property

    Public Property RequiredT7() As String
        Get
            Return _requiredT7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT7", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT7.Equals(value) Then
                _requiredT7 = value
                PropertyHasChanged("RequiredT7")
            End If
        End Set
    End Property

    Public Property RequiredT8() As String
        Get
            Return _requiredT8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT8", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT8.Equals(value) Then
                _requiredT8 = value
                PropertyHasChanged("RequiredT8")
            End If
        End Set
    End Property

    Public Property RequiredT9() As String
        Get
            Return _requiredT9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredT9", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredT9.Equals(value) Then
                _requiredT9 = value
                PropertyHasChanged("RequiredT9")
            End If
        End Set
    End Property

#Region "Business Rules"

    ''' <summary>
    ''' Adds the data access group check from DAInfoList.ContainsDAG against the DataAccessGroup
    ''' property. AddBusinessRules calls it first.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' DATA ACCESS GROUP
        ValidationRules.AddRule(AddressOf velvatix.UsrMan.DAInfoList.ContainsDAG, "DataAccessGroup")
    End Sub

    ''' <summary>
    ''' Builds the rules from metadata, not from hard-coded lists, so adding or changing a field in
    ''' ClassSchema changes validation without touching this class.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        'COMMON RULES
        For Each field In ClassSchema(Of CA)._fieldList
            ' Required fields get the CSLA StringRequired rule at priority 0, so emptiness is
            ' checked before pattern or code checks on the same field.
            If field.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName, 0)
            ' Fields with a regex pattern get RegExMatch at priority 1, carrying both field name
            ' and pattern in RegExRuleArgs.
            If Not String.IsNullOrEmpty(field.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            ' Fields for which CATMAPInfoList.ContainsCode returns True also get
            ' LKUInfoList.ContainsLiveCode at priority 2, the last check in order.
            If CATMAPInfoList.ContainsCode(field, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
        Next

        ' The base rules are added after this class's own rules.
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' No authorization rules are declared, so CanReadProperty and CanWriteProperty find no role
    ''' restrictions and allow every caller.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

    ''' <summary>
    ''' Builds an object directly, with no DataPortal call, no key and no duplicate check. Checking
    ''' rules at once fills the broken-rules list, so the blank object reports itself invalid until
    ''' required fields are filled.
    ''' </summary>
    Public Shared Function BlankCA() As CA
        Dim cl As CA
        cl = New CA
        cl.ValidationRules.CheckRules()
        Return cl
    End Function

    Public Shared Function NewCA(ByVal accntCode As String) As CA
        ' Refuses a code that already exists in the current business entity and throws with the
        ' NOACCESS resource text and the code as argument. Only then is the create routed through
        ' DataPortal.
        If KeyDuplicated(accntCode) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), accntCode)
        Return DataPortal.Create(Of CA)(New Criteria(accntCode))
    End Function

    ''' <summary>
    ''' NewBO and GetBO are thin aliases for NewCA and GetCA.
    ''' </summary>
    Public Shared Function NewBO(ByVal accntCode As String) As CA
        Return NewCA(accntCode)
    End Function

    Public Shared Function GetCA(ByVal accntCode As String) As CA
        ' Runs DataPortal_Fetch. If no row matches, the object comes back with its fields left
        ' unloaded rather than raising an error.
        Return DataPortal.Fetch(Of CA)(New Criteria(accntCode))
    End Function

    Public Shared Function GetBO(ByVal accntCode As String) As CA
        Return GetCA(accntCode)
    End Function

    Public Shared Sub DeleteCA(ByVal accntCode As String)
        ' Fetches the account first so its TransPres flag can be tested. Trim and ToUpper make "
        ' y" count the same as "Y". An account with transactions is never deleted through this
        ' path.
        If GetCA(accntCode).TransPres.Trim.ToUpper = "Y" Then
            ExceptionThower.BusinessRuleStop("Account {0} has transaction(s). You can not delete it", accntCode)
        End If
        ' The criteria-based delete runs DataPortal_Delete with the same code.
        DataPortal.Delete(New Criteria(accntCode))
    End Sub

    Public Overrides Function Save() As CA
        ' An unchanged object makes Save throw rather than return quietly, so callers must check
        ' IsDirty themselves if they want a no-op.
        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is False when any rule is broken. The message formats the INVALID resource
        ' with the CA resource text.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CA")))
        End If
        ' The cached CAInfoList is cleared before the save, and
        ' DataPortal_OnDataPortalInvokeComplete clears it again on the server afterwards.
        CAInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

#End Region

    ''' <summary>
    ''' Copies this account under a new code. The new code is checked for duplicates in the current
    ''' business entity before any copying happens.
    ''' </summary>
    Public Function CloneCA(ByVal CloningCode As String) As CA
        Dim cl As CA
        If (KeyDuplicated(CloningCode)) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), CloningCode)
        ' MyBase.Clone is CSLA's deep copy, so the clone shares no field objects with the source.
        cl = MyBase.Clone
        cl._accntCode = CloningCode
        ' The clone must not inherit the source's transaction state. Otherwise AccntType and
        ' DeleteCA would treat a fresh account as having transactions.
        cl._transPres = String.Empty 'Just to make sure clone will never copy the TRANS_PRES flag
        cl._lastTrans = Nothing 'Same as above
        ' MarkNew makes the clone a new, dirty object, so the next Save goes through
        ' DataPortal_Insert and Save's IsDirty check passes.
        cl.MarkNew()
        ' Rules are rechecked because the key and flags changed after the copy.
        cl.ValidationRules.CheckRules()
        cl.ApplyEdit()
        Return cl
    End Function


#End Region

#Region "Data Access - Create, Fetch, Update and Delete"

    ''' <summary>
    ''' The criteria are marked Serializable so the account code can travel to the data portal
    ''' server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public AccntCode As String
        Public Sub New(ByVal accntCode As String)
            Me.AccntCode = accntCode
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps the create on the client with no database access. Only the key is set, so all
    ''' other fields stay at their initial values until assigned.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _accntCode = criteria.AccntCode
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' The connection manager is disposed by the Using block, which closes the connection when
        ' the fetch ends.
        Using cm = ConnectionManager.GetManager()

            Using sqlCommand = cm.Connection.CreateSQLCommand

                sqlCommand.CommandText = _
           "SELECT * FROM SSRFACC " & _
           "WHERE SUN_DB=@SUN_DB AND ACCNT_CODE=@ACCNT_CODE"
                ' The If(..., String.Empty) coalescing ensures each parameter carries a value even
                ' when the source string is Nothing.
                sqlCommand.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                sqlCommand.Parameters.AddWithValue("@ACCNT_CODE", If(criteria.AccntCode, String.Empty))

                Using dr As New SafeDataReader(sqlCommand.ExecuteReader())
                    ' Only the first row is read; the key pair is expected to identify at most one
                    ' row. When there is no row, FetchObject is not called.
                    If dr.Read Then
                        FetchObject(dr)
                    End If
                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Copies one SSRFACC row into the fields. Most string columns are trimmed so the values
    ''' compare cleanly with the untrimmed input that setters receive.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        ' fields from table -----------------
        _accntCode = dr.GetString("ACCNT_CODE").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _updated.Text = dr.GetString("UPDATED").Trim
        _accntName = dr.GetString("ACCNT_NAME").Trim
        _accntType = dr.GetString("ACCNT_TYPE").Trim
        _balnceOpn = dr.GetString("BALNCE_OPN").Trim
        _suspend = dr.GetString("SUSPEND").Trim
        _convCntrl = dr.GetString("CONV_CNTRL").Trim
        _convCode = dr.GetString("CONV_CODE").Trim
        _suppReval = dr.GetString("SUPP_REVAL").Trim
        _commitAcc = dr.GetString("COMMIT_ACC").Trim
        _comments = dr.GetString("COMMENTS").Trim

        'ENTER_ANAL--------------------------------------------
        _enterAnal = dr.GetString("ENTER_ANAL")
        ' ENTER_ANAL is kept untrimmed in _enterAnal. Each RequiredT value is cut out of it by
        ' ClassSchema.GetSubData using the field's name, and only the extracted piece is trimmed.
        _requiredT0 = ClassSchema(Of CA).GetSubData("_requiredT0", _enterAnal).Trim
        _requiredT1 = ClassSchema(Of CA).GetSubData("_requiredT1", _enterAnal).Trim
        _requiredT2 = ClassSchema(Of CA).GetSubData("_requiredT2", _enterAnal).Trim
        _requiredT3 = ClassSchema(Of CA).GetSubData("_requiredT3", _enterAnal).Trim
        _requiredT4 = ClassSchema(Of CA).GetSubData("_requiredT4", _enterAnal).Trim
        _requiredT5 = ClassSchema(Of CA).GetSubData("_requiredT5", _enterAnal).Trim
        _requiredT6 = ClassSchema(Of CA).GetSubData("_requiredT6", _enterAnal).Trim
        _requiredT7 = ClassSchema(Of CA).GetSubData("_requiredT7", _enterAnal).Trim
        _requiredT8 = ClassSchema(Of CA).GetSubData("_requiredT8", _enterAnal).Trim
        _requiredT9 = ClassSchema(Of CA).GetSubData("_requiredT9", _enterAnal).Trim
        ' -----------------------------------------------------

        _addCode = dr.GetString("ADD_CODE").Trim
        _directDb = dr.GetString("DIRECT_DB").Trim
        _priority = dr.GetString("PRIORITY").Trim
        _payMethod = dr.GetString("PAY_METHOD").Trim
        _creditLim = dr.GetDecimal("CREDIT_LIM")
        ' The SMALLINT-style day and term fields are read as Int16 to match their Short fields.
        _paymntDay = dr.GetInt16("PAYMNT_DAY")
        _paymntTrm = dr.GetString("PAYMNT_TRM").Trim
        _discDays = dr.GetInt16("DISC_DAYS")
        _discount = dr.GetDecimal("DISCOUNT")
        _discDays2 = dr.GetInt16("DISC_DAYS2")
        _discount2 = dr.GetDecimal("DISCOUNT_2")
        ' LAST_TRANS is read as text into the SmartDate, matching how LastTrans exposes it.
        _lastTrans.Text = dr.GetString("LAST_TRANS").Trim
        _transPres = dr.GetString("TRANS_PRES").Trim
        _accBalnce = dr.GetDecimal("ACC_BALNCE")
        _ordBalnce = dr.GetDecimal("ORD_BALNCE")
        _allocProg = dr.GetString("ALLOC_PROG").Trim
        _userArea = dr.GetString("USER_AREA").Trim
        ' The ESR template is extracted from the already trimmed _userArea by the same GetSubData
        ' lookup.
        _esrTemplate = ClassSchema(Of CA).GetSubData("_esrTemplate", _userArea).Trim
        _analA0 = dr.GetString("ANAL_A0").Trim
        _analA1 = dr.GetString("ANAL_A1").Trim
        _analA2 = dr.GetString("ANAL_A2").Trim
        _analA3 = dr.GetString("ANAL_A3").Trim
        _analA4 = dr.GetString("ANAL_A4").Trim
        _analA5 = dr.GetString("ANAL_A5").Trim
        _analA6 = dr.GetString("ANAL_A6").Trim
        _analA7 = dr.GetString("ANAL_A7").Trim
        _analA8 = dr.GetString("ANAL_A8").Trim
        _analA9 = dr.GetString("ANAL_A9").Trim
        _taxCode = dr.GetString("TAX_CODE").Trim
        ' DATA_1 backs the DataAccessGroup property.
        _data1 = dr.GetString("DATA_1").Trim
        _settlement = dr.GetString("SETTLEMENT").Trim
        _linkAcc = dr.GetString("LINK_ACC").Trim
        _defBankCode = dr.GetString("DEF_BANK_CODE").Trim
        _overTolInd = dr.GetString("OVER_TOL_IND").Trim
        _tolDays = dr.GetInt16("TOL_DAYS")

    End Sub

    ''' <summary>
    ''' Insert and update share this body: both call the stored procedure velvatix_CA_InsertUpdate,
    ''' so the procedure itself decides between inserting and updating the row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cm = ConnectionManager.GetManager()
            Using sqlCommand = cm.Connection.CreateSQLCommand
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.CommandText = "velvatix_CA_InsertUpdate"
                AddInsertParameters(sqlCommand)
                sqlCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds every parameter of the stored procedure from the current fields. Several text values
    ''' are upper-cased on the way out, so the stored row may differ in case from what the
    ''' properties showed.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim())
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        ' UPDATED is always today's date converted by ToSunDate, whatever the Updated property
        ' holds.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@ACCNT_NAME", _accntName)
        cm.Parameters.AddWithValue("@ACCNT_TYPE", _accntType.ToUpper)
        cm.Parameters.AddWithValue("@BALNCE_OPN", _balnceOpn.ToUpper)
        cm.Parameters.AddWithValue("@SUSPEND", _suspend.ToUpper)
        cm.Parameters.AddWithValue("@CONV_CNTRL", _convCntrl)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode)
        cm.Parameters.AddWithValue("@SUPP_REVAL", _suppReval)
        cm.Parameters.AddWithValue("@COMMIT_ACC", _commitAcc)
        cm.Parameters.AddWithValue("@COMMENTS", _comments)

        ' These ten SetSubData calls fold each RequiredT value back into _enterAnal under its
        ' field name. They sit before the @ENTER_ANAL parameter so that the parameter carries the
        ' rebuilt value.
        ClassSchema(Of CA).SetSubData("_requiredT0", _requiredT0, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT1", _requiredT1, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT2", _requiredT2, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT3", _requiredT3, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT4", _requiredT4, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT5", _requiredT5, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT6", _requiredT6, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT7", _requiredT7, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT8", _requiredT8, _enterAnal)
        ClassSchema(Of CA).SetSubData("_requiredT9", _requiredT9, _enterAnal)
        ' The rebuilt analysis string is sent upper-cased.
        cm.Parameters.AddWithValue("@ENTER_ANAL", _enterAnal.ToUpper)

        cm.Parameters.AddWithValue("@ADD_CODE", _addCode)
        cm.Parameters.AddWithValue("@DIRECT_DB", _directDb)
        cm.Parameters.AddWithValue("@PRIORITY", _priority)
        cm.Parameters.AddWithValue("@PAY_METHOD", _payMethod)
        cm.Parameters.AddWithValue("@CREDIT_LIM", _creditLim)
        cm.Parameters.AddWithValue("@PAYMNT_DAY", _paymntDay)
        cm.Parameters.AddWithValue("@PAYMNT_TRM", _paymntTrm)
        cm.Parameters.AddWithValue("@DISC_DAYS", _discDays)
        cm.Parameters.AddWithValue("@DISCOUNT", _discount)
        cm.Parameters.AddWithValue("@DISC_DAYS2", _discDays2)
        cm.Parameters.AddWithValue("@DISCOUNT_2", _discount2)
        ' DBValue is used for the date, not Text, so the SmartDate decides what database value an
        ' empty date becomes.
        cm.Parameters.AddWithValue("@LAST_TRANS", _lastTrans.DBValue)
        cm.Parameters.AddWithValue("@TRANS_PRES", _transPres)
        cm.Parameters.AddWithValue("@ACC_BALNCE", _accBalnce)
        cm.Parameters.AddWithValue("@ORD_BALNCE", _ordBalnce)
        cm.Parameters.AddWithValue("@ALLOC_PROG", _allocProg)
        ' _esrTemplate is folded back into _userArea before @USER_AREA is added, mirroring the
        ' order used for _enterAnal.
        ClassSchema(Of CA).SetSubData("_esrTemplate", _esrTemplate, _userArea)
        cm.Parameters.AddWithValue("@USER_AREA", _userArea)
        cm.Parameters.AddWithValue("@ANAL_A0", _analA0)
        cm.Parameters.AddWithValue("@ANAL_A1", _analA1)
        cm.Parameters.AddWithValue("@ANAL_A2", _analA2)
        cm.Parameters.AddWithValue("@ANAL_A3", _analA3)
        cm.Parameters.AddWithValue("@ANAL_A4", _analA4)
        cm.Parameters.AddWithValue("@ANAL_A5", _analA5)
        cm.Parameters.AddWithValue("@ANAL_A6", _analA6)
        cm.Parameters.AddWithValue("@ANAL_A7", _analA7)
        cm.Parameters.AddWithValue("@ANAL_A8", _analA8)
        cm.Parameters.AddWithValue("@ANAL_A9", _analA9)
        cm.Parameters.AddWithValue("@TAX_CODE", _taxCode)
        cm.Parameters.AddWithValue("@DATA_1", _data1)
        cm.Parameters.AddWithValue("@SETTLEMENT", _settlement)
        cm.Parameters.AddWithValue("@LINK_ACC", _linkAcc)
        cm.Parameters.AddWithValue("@DEF_BANK_CODE", _defBankCode)
        cm.Parameters.AddWithValue("@OVER_TOL_IND", _overTolInd)
        cm.Parameters.AddWithValue("@TOL_DAYS", _tolDays)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Updates reuse the insert path, since the same stored procedure handles both.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deleting a loaded object reuses the criteria delete with its own current key.
        DataPortal_Delete(New Criteria(_accntCode))
    End Sub

    ''' <summary>
    ''' Deletes by SUN_DB and account code. It does not check TransPres itself; only DeleteCA does
    ''' that before reaching here.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cm = ConnectionManager.GetManager()
            Using sqlCommand = cm.Connection.CreateSQLCommand
                sqlCommand.CommandText = _
                        "DELETE SSRFACC " & _
                        "WHERE SUN_DB=@SUN_DB AND ACCNT_CODE=@ACCNT_CODE"
                sqlCommand.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                sqlCommand.Parameters.AddWithValue("@ACCNT_CODE", If(criteria.AccntCode, String.Empty))
                sqlCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' This runs after every data portal operation, but the cache is cleared only when CSLA
        ' reports the Server execution location. On that side the list reflects the insert, update
        ' or delete just made.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            CAInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region "FastSearch"

    ''' <summary>
    ''' Answers from CAInfoList, not from the table, so it reflects the list cache and can differ
    ''' from KeyDuplicated, which queries the database directly.
    ''' </summary>
    Public Shared Function Exists(ByVal accntCode As String) As Boolean
        Return CAInfoList.ContainsCode(accntCode, Nothing)
    End Function

    ''' <summary>
    ''' Counts SSRFACC rows for the business entity in velvatixContext.CurrentBECode, not _DTB. Any
    ''' count above zero means the code is taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pAccntCode As String) As Boolean
        Dim sql As String
        ' Single quotes in the code are doubled before being placed in the SQL text. For example,
        ' O'NEIL becomes 'O''NEIL' inside the statement.
        sql = _
            "SELECT COUNT(ACCNT_CODE) FROM SSRFACC " & _
            "WHERE SUN_DB='" & velvatixContext.CurrentBECode & "' AND ACCNT_CODE='" & Replace(pAccntCode, "'", "''") & "'"
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

#End Region

#Region " IGenPartObject "

    ''' <summary>
    ''' The IGenPartObject members route to the typed CloneCA and GetCA factories and return them as
    ''' Object.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneCA(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetCA(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands followed by two extra entries, "|" and "AQ".
    ''' </summary>
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Dim ActionCommnadCount As Integer
        ActionCommnadCount = Helper.Action.StandardReferenceCommands.Length
        ' A VB array bound is the last index, so ActionCommnadCount + 1 gives ActionCommnadCount +
        ' 2 slots. With 5 standard commands, slots 0 to 4 hold them, slot 5 holds "|" and slot 6
        ' holds "AQ".
        Dim cmd(ActionCommnadCount + 1) As String
        For i = 0 To ActionCommnadCount - 1
            cmd(i) = Helper.Action.StandardReferenceCommands(i)
        Next
        cmd(ActionCommnadCount) = "|"
        cmd(ActionCommnadCount + 1) = "AQ"
        Return cmd
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(CA).ToString
    End Function

    ''' <summary>
    ''' myName and Get_TransType both return Helper.Leaf of the full type name, so they always
    ''' agree.
    ''' </summary>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return Helper.Leaf(GetType(CA).ToString)
    End Function

    ''' <summary>
    ''' Returns the cached CAInfoList that Save and the data portal hook invalidate.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return CAInfoList.GetCAInfoList
    End Function

#End Region

#Region "DOL Support"

    ''' <summary>
    ''' Builds the document-link reference as the Get_TransType result, a "#" and the account code.
    ''' For code 1000 it is that result followed by "#1000".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType, _accntCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return Helper.Leaf(GetType(CA).ToString)
    End Function


#End Region


End Class

End Namespace
