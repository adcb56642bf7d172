' Holds one ledger-settings record as a CSLA editable object. Every setting lives as a slice of a
' single fixed-layout text value, stored in an SSRFMSC row whose SUN_DB and KEY_FIELDS equal _DTB
' and whose SUN_TB is "LDG". GetBD goes through the data portal to DataPortal_Fetch, which reads
' the first matching row, cuts each field out with ClassSchema(Of BD).GetSubData and keeps the
' whole record in _data. Property setters normalise input and raise PropertyHasChanged, so CSLA
' re-runs the rules registered in AddSharedCommonRules. Save refuses clean or invalid objects,
' clears two caches and publishes the current period; DataPortal_Insert or DataPortal_Update then
' writes each field back into _data with PopulateFields and sends the whole record to one
' insert-or-update procedure.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DBMAP


Namespace PI
<Serializable()> _
Partial Public Class BD
    Inherits BusinessBase(Of BD)
    Implements velvatix.Helper.IGenPartObject

    ''' <summary>
    ''' Value matched against SUN_TB. Together with _DTB in SUN_DB and KEY_FIELDS, it picks the
    ''' record that Fetch reads, Insert and Update write, and ExistsCommand counts.
    ''' </summary>
    Public Const TBL As String = "LDG"
    ''' <summary>
    ''' Resource keys that are looked up through SatResourceProxy when validation, saving or a
    ''' period change fails.
    ''' </summary>
    Private Const STR_TOLERANCEOVER100 As String = "TOLERANCEOVER100"
    Private Const STR_BDPI As String = "BDPI"
    ' to avoid cross-loop, do not use SatResource in the CSLA objects
    Private Const STR_ChangePeriodNotAllowed As String = "ChangePeriodNotAllowed"
    Private Const STR_CannotChangePeriod As String = "CannotChangePeriod"

    ''' <summary>
    ''' Key of the record: Fetch, Insert, Update and GetIdValue all use it, and DTBName shows it
    ''' with the description from PS.DB.
    ''' </summary>
    Private _DTB As String
    ' LDG details
    Private _currentPeriod As Helper.SmartPeriod
    Private _maxPeriod, _fromPeriod, _toPeriod, _fromDate, _toDate, _convCode As String   'LDG
    Private _integerQty, _lockBalance As String
    ''' <summary>
    ''' SmartFloat values expose both Text and Float. Setters and Fetch assign Text, while
    ''' PopulateFields and the tolerance validator read Float.
    ''' </summary>
    Private _StkTakePerYear As Helper.SmartFloat
    Private _DefaultStkTakeCycle As Helper.SmartFloat
    Private _StkTakeTolerance As Helper.SmartFloat
    Private _StkTakeApproval, _AllocationType As String
    ''' <summary>
    ''' Whole record text from the last fetch, with trailing spaces trimmed. PopulateFields rewrites
    ''' only the mapped slices, so any part of the record not mapped here is sent back as it was
    ''' read.
    ''' </summary>
    Private _data As String
    Private _rdDefaultLayout As String
    ''' <summary>
    ''' One field behind the four LedgerPost/LedgerHold flags: blank means manual, and "P", "R" and
    ''' "H" select the other three modes.
    ''' </summary>
    Private _ledgerPostingMode As String
    Private _rvsReceiving As String
    Private _rvsIssuing As String
    Private _lockClosedPeriod As String

    Public Property RDDefaultLayout() As String
        Get
            Return _rdDefaultLayout
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rdDefaultLayout.Equals(value) Then
                _rdDefaultLayout = value
                PropertyHasChanged("RDDefaultLayout")
            End If
        End Set
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property DTBName() As String
        Get
            ' The description is looked up on every read. With _DTB "X" and a description "Main",
            ' the result is "X - Main".
            Dim tmp As PS.DB = PS.DB.GetDB(_DTB)
            Return _DTB & " - " & tmp.Description
        End Get
    End Property

    Public Property CurrentPeriod() As String
        Get
            Return _currentPeriod.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CurrentPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _currentPeriod.Equals(value) Then
                _currentPeriod.Text = value
                PropertyHasChanged("CurrentPeriod")
            End If
        End Set
    End Property

    Public Property MaxPeriod() As String
        Get
            CanReadProperty("MaxPeriod", True)
            Return _maxPeriod
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MaxPeriod", True)
            ' The raw value is compared before padding, so "7" against a stored "007" still counts
            ' as a change. After the set, "7" and " 7 " both become "007".
            If Not _maxPeriod.Equals(value) Then
                _maxPeriod = value.Trim.PadLeft(3, "0"c)
                PropertyHasChanged("MaxPeriod")
            End If
        End Set
    End Property

    Public Property FromPeriod() As String
        Get
            CanReadProperty("FromPeriod", True)
            Return _fromPeriod
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FromPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _fromPeriod.Equals(value) Then
                _fromPeriod = value
                PropertyHasChanged("FromPeriod")
            End If
        End Set
    End Property

    Public Property ToPeriod() As String
        Get
            CanReadProperty("ToPeriod", True)
            Return _toPeriod
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ToPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _toPeriod.Equals(value) Then
                _toPeriod = value
                PropertyHasChanged("ToPeriod")
            End If
        End Set
    End Property

    Public Property FromDate() As String
        Get
            CanReadProperty("FromDate", True)
            Return _fromDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FromDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _fromDate.Equals(value) Then
                _fromDate = value
                PropertyHasChanged("FromDate")
            End If
        End Set
    End Property

    Public Property ToDate() As String
        Get
            CanReadProperty("ToDate", True)
            Return _toDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ToDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _toDate.Equals(value) Then
                _toDate = value
                PropertyHasChanged("ToDate")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            CanReadProperty("ConvCode", True)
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

    Public Property IntegerQty() As Boolean
        Get
            ' Stored as "Y" or empty. The getter also accepts "y", and the setter writes "Y" for
            ' True and an empty string for False.
            Return _integerQty.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("IntegerQty", True)
            ' Compares with the current Boolean, so assigning the same value raises no change.
            If Not IntegerQty.Equals(value) Then
                If value Then _integerQty = "Y" Else _integerQty = String.Empty
                PropertyHasChanged("IntegerQty")
            End If
        End Set
    End Property

    Public Property LockBalance() As Boolean
        Get
            Return _lockBalance.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("LockBalance", True)
            If Not LockBalance.Equals(value) Then
                If value Then _lockBalance = "Y" Else _lockBalance = String.Empty
                PropertyHasChanged("LockBalance")
            End If
        End Set
    End Property

    Public Property StkTakePerYear() As String
        Get
            CanReadProperty("StkTakePerYear", True)
            ' Minus signs are dropped from the text, so "-4" reads as "4". PopulateFields also
            ' writes only the magnitude.
            Return _StkTakePerYear.Text.Replace("-", String.Empty)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StkTakePerYear", True)
            If value Is Nothing Then value = String.Empty
            If Not _StkTakePerYear.Equals(value) Then
                _StkTakePerYear.Text = value
                PropertyHasChanged("StkTakePerYear")
            End If
        End Set
    End Property

    Public Property DefaultStkTakeCycle() As String
        Get
            CanReadProperty("DefaultStkTakeCycle", True)
            Return _DefaultStkTakeCycle.Text.Replace("-", String.Empty)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DefaultStkTakeCycle", True)
            If value Is Nothing Then value = String.Empty
            If Not _DefaultStkTakeCycle.Equals(value) Then
                _DefaultStkTakeCycle.Text = value
                PropertyHasChanged("DefaultStkTakeCycle")
            End If
        End Set
    End Property

    Public Property StkTakeTolerance() As String
        Get
            CanReadProperty("StkTakeTolerance", True)

            ' Shows the tolerance with up to three decimals: 12.5 reads as "12.5", and zero gives
            ' an empty string because every digit placeholder is optional.
            Return _StkTakeTolerance.Float.ToString("##.###")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StkTakeTolerance", True)
            If value Is Nothing Then value = String.Empty
            If Not _StkTakeTolerance.Equals(value) Then
                _StkTakeTolerance.Text = value
                PropertyHasChanged("StkTakeTolerance")
            End If
        End Set
    End Property


    Public Property StkTakeApproval() As String
        Get
            CanReadProperty("StkTakeApproval", True)
            Return _StkTakeApproval
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StkTakeApproval", True)
            If value Is Nothing Then value = String.Empty
            If Not _StkTakeApproval.Equals(value) Then
                _StkTakeApproval = value
                PropertyHasChanged("StkTakeApproval")
            End If
        End Set
    End Property

    Public Property AllocationType() As String
        Get
            CanReadProperty("AllocationType", True)
            Return _AllocationType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AllocationType", True)
            If value Is Nothing Then value = String.Empty
            If Not _AllocationType.Equals(value) Then
                _AllocationType = value
                PropertyHasChanged("AllocationType")
            End If
        End Set
    End Property

    Public Property LedgerPost_Manual() As Boolean
        Get
            ' Manual posting is a blank or whitespace-only mode value.
            Return String.IsNullOrEmpty(_ledgerPostingMode) OrElse _ledgerPostingMode.Trim = String.Empty
        End Get
        Set(ByVal value As Boolean)
            ' Only a True assignment that changes the state acts. Setting any of these four flags
            ' to False does nothing, so switching modes means setting another flag to True.
            If Me.LedgerPost_Manual <> value AndAlso value Then
                _ledgerPostingMode = String.Empty
                PropertyHasChanged("LedgerPost_Manual")
            End If
        End Set
    End Property
    Public Property LedgerPost_Immediately() As Boolean
        Get
            Return _ledgerPostingMode.Equals("P", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Me.LedgerPost_Immediately <> value AndAlso value Then
                ' Writing the shared field clears whichever flag was True before, but only the
                ' property set here raises PropertyHasChanged.
                _ledgerPostingMode = "P"
                PropertyHasChanged("LedgerPost_Immediately")
            End If
        End Set
    End Property
    Public Property LedgerPostRough_Immediately() As Boolean
        Get
            Return _ledgerPostingMode.Equals("R", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Me.LedgerPostRough_Immediately <> value AndAlso value Then
                _ledgerPostingMode = "R"
                PropertyHasChanged("LedgerPostRough_Immediately")
            End If
        End Set
    End Property
    Public Property LedgerHold_Immediately() As Boolean
        Get
            Return _ledgerPostingMode.Equals("H", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Me.LedgerHold_Immediately <> value AndAlso value Then
                _ledgerPostingMode = "H"
                PropertyHasChanged("LedgerHold_Immediately")
            End If
        End Set
    End Property

    Public Property RvsReceiving() As String
        Get
            Return _rvsReceiving
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' A change here triggers RvsReceivingValidator, which is registered under this
            ' property name.
            If Not _rvsReceiving.Equals(value) Then
                _rvsReceiving = value
                PropertyHasChanged("RvsReceiving")
            End If
        End Set
    End Property

    Public Property RvsIssuing() As String
        Get
            Return _rvsIssuing
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _rvsIssuing.Equals(value) Then
                _rvsIssuing = value
                PropertyHasChanged("RvsIssuing")
            End If
        End Set
    End Property

    Public Property LockClosedPeriod() As String
        Get
            Return _lockClosedPeriod
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _lockClosedPeriod.Equals(value) Then
                _lockClosedPeriod = value
                PropertyHasChanged("LockClosedPeriod")
            End If
        End Set
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this as the object's identity, so two BD objects with the same _DTB compare as
        ' the same record.
        Return String.Format("BD-{0}", _DTB)
    End Function

    ' BD validation
    Private Shared Function stkTakeToleranceValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Reads the stored decimal directly rather than the formatted property. Exactly 100
        ' passes, and anything above fails with the TOLERANCEOVER100 text.
        Dim tmp As BD = CType(target, BD)
        Dim intValue As Decimal = tmp._StkTakeTolerance.Float
        If intValue > 100 Then
            e.Description = Helper.SatResourceProxy.ResStr(STR_TOLERANCEOVER100)
            Return False
        End If
        Return True
    End Function

    Private Shared Function RvsReceivingValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim tmp As BD = CType(target, BD)
        Dim MdCode As String = tmp.RvsReceiving
        ' A blank code is allowed.
        If String.IsNullOrEmpty(MdCode) Then Return True

        ' MdCode is not empty, must have valid RRID
        Dim tmpMdInfo As MDInfo = MDInfo.EmptyMDInfo
        ' A code not found in MDInfoList fails with the NOSUCHITEM message built from the code. A
        ' found code fails only when its Rit is "R".
        If MDInfoList.ContainsCode(MdCode, tmpMdInfo) Then
            If tmpMdInfo.Rit = "R" Then
                e.Description = Helper.SatResourceProxy.ResStr("Please select an Issue Type")
                Return False
            Else
                Return True
            End If
        Else
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("MD"), MdCode)
            Return False
        End If

    End Function

    Private Shared Function RvsIssuingValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim tmp As BD = CType(target, BD)
        Dim MdCode As String = tmp.RvsIssuing
        If String.IsNullOrEmpty(MdCode) Then Return True

        ' MdCode is not empty, must have valid RRID
        Dim tmpMdInfo As MDInfo = MDInfo.EmptyMDInfo
        If MDInfoList.ContainsCode(MdCode, tmpMdInfo) Then
            ' Mirrors RvsReceivingValidator with the opposite type: here a Rit of "I" is rejected,
            ' and any other found code passes.
            If tmpMdInfo.Rit = "I" Then
                e.Description = Helper.SatResourceProxy.ResStr("Please select an Receiving Type")
                Return False
            Else
                Return True
            End If
        Else
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("MD"), MdCode)
            Return False
        End If

    End Function

    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf RvsReceivingValidator, "RvsReceiving")
        ValidationRules.AddRule(AddressOf RvsIssuingValidator, "RvsIssuing")

        ' Accepts period text as one to three digits, a separator and two to four digits (e.g.
        ' "3/2024"), or four digits, a separator and one to three digits ("2024.003"), or seven
        ' digits ("2024003"), or blank. The bracket class also admits a comma as separator.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("CurrentPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[0-9]{7}$|^\s*$"))
        ' MaxPeriod must be non-empty and at most three digits. The setter's padding stores a
        ' typed "12" as "012".
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "MaxPeriod")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("MaxPeriod", "^[0-9]{0,3}$"))
        ' Accepts the same period shapes as CurrentPeriod except the seven-digit form, plus a
        ' signed offset such as "+2" or "-1" and the literal "C".
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("FromPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("ToPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
        ' Accepts dates as one or two digits, a separator, one or two digits, a separator and two
        ' to four digits (e.g. "5/12/24"), or a signed offset such as "-7", the literal "T", or
        ' blank.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("FromDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs("ToDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))

        ' Adds rules from the schema field list too: required checks at priority 0 and patterns at
        ' priority 1, so a field's required check ranks ahead of its pattern.
        For Each item As velvatix.BO.BusinessRules.ClassField In velvatix.BO.BusinessRules.ClassSchema(Of BD)._fieldList
            If item.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, item.FieldName, 0)
            If Not String.IsNullOrEmpty(item.RegexPattern) Then ValidationRules.AddRule _
                     (AddressOf Csla.Validation.CommonRules.RegExMatch, _
                      New Csla.Validation.CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), 1)
        Next
        ValidationRules.AddRule(AddressOf stkTakeToleranceValidator, "StkTakeTolerance")
    End Sub

    Protected Overrides Sub AddBusinessRules()
        ' Shared rules are added before the base class adds its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ' Business Methods

    Public Shared Function BlankBD() As BD
        ' Builds the object without the data portal, so DataPortal_Create and its rule check do
        ' not run.
        Return New BD
    End Function

    Public Shared Function NewBD() As BD
        ' Runs DataPortal_Create, which is marked RunLocal. The empty Criteria only selects that
        ' method.
        Return DataPortal.Create(Of BD)(New Criteria)
    End Function
    ' New method names should be used
    ' The method names below are for backward compatibility only
    Public Shared Function NewBO() As BD
        Return NewBD()
    End Function

    Public Shared Function GetBD() As BD
        ' Fetch ignores the Criteria contents; the record is chosen by _DTB.
        Return DataPortal.Fetch(Of BD)(New Criteria)
    End Function
    ' New method names should be used
    ' The method names below are for backward compatibility only
    Public Shared Function GetBO() As BD
        Return GetBD()
    End Function

    Public Shared Sub DeleteBD()
    End Sub

    Public Overrides Function Save() As BD
        ' A clean object is rejected with NOTDIRTY instead of reaching MyBase.Save, and an invalid
        ' one gets the INVALID message naming BDPI.
        If Me.IsDirty = False Then Throw New Csla.Validation.ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        If Me.IsSavable = False Then Throw New Csla.Validation.ValidationException(String.Format(Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr(STR_BDPI)))
        ' invalidate cache
        BDInfo.InvalidateCache()
        ' Both caches are dropped before the save runs, so they are cleared even if the save later
        ' fails.
        LA.LDInfo.InvalidateCache()

        ' save current period to context
        ApplicationContext.ClientContext.Item("CP") = _currentPeriod.DBValue

        ' ClientContext travels with data portal calls, so the period DBValue stored just above
        ' reaches the data portal along with this save. ApplyEdit commits any open edit level
        ' first.
        ApplyEdit()
        Return MyBase.Save()
    End Function

    Public Shared Sub NewPeriod(ByVal newPeriod As String)
        ' A Nothing or empty period is ignored without error.
        If String.IsNullOrEmpty(newPeriod) Then Exit Sub

        ' Permission is checked before anything is fetched, and a refusal raises SecurityException
        ' with ChangePeriodNotAllowed.
        If Not LA.LD.CanChangePeriod Then
            Throw New Security.SecurityException(Helper.SatResourceProxy.ResStr(STR_ChangePeriodNotAllowed))
        End If
        Try
            Dim tmp As BD = BD.GetBD
            tmp.CurrentPeriod = newPeriod
            ' Any failure from the fetch, the property set or the save is rethrown as
            ' SecurityException with CannotChangePeriod and the original as inner exception. This
            ' includes Save's NOTDIRTY when the set leaves the object clean.
            tmp.Save()
        Catch ex As Exception
            Throw New Security.SecurityException(Helper.SatResourceProxy.ResStr(STR_CannotChangePeriod), ex)
        End Try

    End Sub

#Region " Data Access "

    ''' <summary>
    ''' Carries no data. It only lets the data portal route to DataPortal_Create and
    ''' DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

    End Class

    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Checks all rules at creation, so required fields such as MaxPeriod show as broken at
        ' once.
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim result = From _row In ctx.DataContext.SSRFMSCs _
                Where _row.SUN_DB = _DTB _
                And _row.KEY_FIELDS = _DTB _
                And _row.SUN_TB = TBL
            ' Only the first matching row is used. With no match, no field is assigned here and
            ' _data stays as it was.
            For Each _row As SSRFMSC In result
                _currentPeriod.Text = BusinessRules.ClassSchema(Of BD).GetSubData("_currentPeriod", _row.SUN_DATA).Trim
                _maxPeriod = BusinessRules.ClassSchema(Of BD).GetSubData("_maxPeriod", _row.SUN_DATA).Trim
                _fromPeriod = BusinessRules.ClassSchema(Of BD).GetSubData("_fromPeriod", _row.SUN_DATA).Trim
                _toPeriod = BusinessRules.ClassSchema(Of BD).GetSubData("_toPeriod", _row.SUN_DATA).Trim
                _fromDate = BusinessRules.ClassSchema(Of BD).GetSubData("_fromDate", _row.SUN_DATA).Trim
                _toDate = BusinessRules.ClassSchema(Of BD).GetSubData("_toDate", _row.SUN_DATA).Trim
                _convCode = BusinessRules.ClassSchema(Of BD).GetSubData("_convCode", _row.SUN_DATA).Trim
                _integerQty = BusinessRules.ClassSchema(Of BD).GetSubData("_integerQty", _row.SUN_DATA).Trim
                _lockBalance = BusinessRules.ClassSchema(Of BD).GetSubData("_lockBalance", _row.SUN_DATA).Trim
                _StkTakePerYear.Text = BusinessRules.ClassSchema(Of BD).GetSubData("_stkTakePerYear", _row.SUN_DATA).Trim
                _DefaultStkTakeCycle.Text = BusinessRules.ClassSchema(Of BD).GetSubData("_defaultStkTakeCycle", _row.SUN_DATA).Trim
                _StkTakeTolerance.Text = BusinessRules.ClassSchema(Of BD).GetSubData("_stkTakeTolerance", _row.SUN_DATA).Trim
                ' The record holds the tolerance in thousandths, so "12500" becomes 12.5.
                _StkTakeTolerance.Float = _StkTakeTolerance.Float / 1000
                _StkTakeApproval = BusinessRules.ClassSchema(Of BD).GetSubData("_stkTakeApproval", _row.SUN_DATA).Trim
                _AllocationType = BusinessRules.ClassSchema(Of BD).GetSubData("_allocationType", _row.SUN_DATA).Trim
                _ledgerPostingMode = BusinessRules.ClassSchema(Of BD).GetSubData("_ledgerPostingMode", _row.SUN_DATA).Trim
                _rvsReceiving = BusinessRules.ClassSchema(Of BD).GetSubData("_rvsReceiving", _row.SUN_DATA).Trim
                _rvsIssuing = BusinessRules.ClassSchema(Of BD).GetSubData("_rvsIssuing", _row.SUN_DATA).Trim
                _lockClosedPeriod = BusinessRules.ClassSchema(Of BD).GetSubData("_lockClosedPeriod", _row.SUN_DATA).Trim
                _data = _row.SUN_DATA.TrimEnd
                Exit For
            Next

        End Using
    End Sub
    Private Sub PopulateFields()
        ' The period is right-aligned to eight characters, so "3/2024" is written as "  3/2024".
        BusinessRules.ClassSchema(Of BD).SetSubData("_currentPeriod", _currentPeriod.Text.PadLeft(8, " "c), _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_maxPeriod", _maxPeriod, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_fromPeriod", _fromPeriod, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_toPeriod", _toPeriod, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_fromDate", _fromDate, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_toDate", _toDate, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_convCode", _convCode, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_integerQty", _integerQty, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_lockBalance", _lockBalance, _data)
        ' All three format sections are "000", so the value is written as at least three digits
        ' without a sign: 12 becomes "012", -4 becomes "004", and 2.6 rounds to "003".
        BusinessRules.ClassSchema(Of BD).SetSubData("_stkTakePerYear", String.Format("{0:000;000;000}", _StkTakePerYear.Float), _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_defaultStkTakeCycle", String.Format("{0:000;000;000}", _DefaultStkTakeCycle.Float), _data)

        ' Converts back to thousandths, so 12.5 is written as "12500". The negative section drops
        ' the sign, and the empty zero section writes an empty string for 0.
        BusinessRules.ClassSchema(Of BD).SetSubData("_stkTakeTolerance", String.Format("{0:00000;00000;}", _StkTakeTolerance.Float * 1000), _data)

        BusinessRules.ClassSchema(Of BD).SetSubData("_stkTakeApproval", _StkTakeApproval, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_allocationType", _AllocationType, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_ledgerPostingMode", _ledgerPostingMode, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_rvsReceiving", _rvsReceiving, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_rvsIssuing", _rvsIssuing, _data)
        BusinessRules.ClassSchema(Of BD).SetSubData("_lockClosedPeriod", _lockClosedPeriod, _data)

    End Sub
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' PopulateFields must run before the call so that _data carries the current property
            ' values.
            PopulateFields()
            ' Insert and Update send the same arguments to one insert-or-update procedure, so
            ' either path writes the full record under the same key.
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, TBL, _DTB, String.Empty, Now.ToSunDate, _data)

        End Using

    End Sub

    Protected Overrides Sub DataPortal_Update()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            PopulateFields()
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, TBL, _DTB, String.Empty, Now.ToSunDate, _data)

        End Using

    End Sub

    Public Shared Function Exists() As Boolean
        ' Runs ExistsCommand through the data portal and returns its flag.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Private _DTB As String = String.Empty
        Public CurrentPeriod As String
        Sub New()
            ' The key is read from the current context when the command is built, before it
            ' travels through the data portal.
            _DTB = Helper.Context.velvatixContext.CurrentBECode()
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim result = (From _row In ctx.DataContext.SSRFMSCs _
                    Where _row.SUN_DB = _DTB _
                    And _row.KEY_FIELDS = _DTB _
                    And _row.SUN_TB = TBL).Count
                ' True when at least one row has this key; Fetch reads only the first of them.
                mExists = result > 0
            End Using
        End Sub

    End Class

#End Region

    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        ' Returns this same instance; newId is not used.
        Return Me
    End Function

    Public Function GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        ' Ignores id and fetches the record through GetBD.
        Return GetBD()
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        ' Offers a single command, "Amend".
        Dim tmp(0) As String
        tmp(0) = "Amend"
        Return tmp
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        ' No query list is provided for this object.
        Return Nothing
    End Function
End Class
End Namespace
