' Keeps one labor line of a work-order transaction table as an editable CSLA object, keyed by an
' integer line number, with most values held in date, time and number wrappers but exposed as
' strings. Every setter that changes a value calls PropertyHasChanged, which attaches
' WPL_PropertyChanged, and that handler recomputes related values: labor details from a labor
' code, regular hours from start and finish, line costs and base amount from hours and rates, and
' the conversion rate from an edited amount. A root object is created, fetched, saved and deleted
' through the DataPortal methods, and those build table and procedure names from the _DTB suffix.
' A child object is written by its parent through Insert, Update and DeleteSelf on a connection
' the parent supplies, and DeleteSelf and KeyDuplicated take their suffix from the current BE code
' instead. Inserts and updates both go through one _InsertUpdate stored procedure.
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Serialization
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA

Namespace EAM
<Serializable()> Partial Public Class WAL
    Inherits BusinessBase(Of WAL)
    Implements IComparable, ICurrencyConvertable

    ''' <summary>
    ''' Shared by every instance, so within one process only one DataPortal_Insert (and so one
    ''' DataPortal_Update) runs its stored procedure call at a time.
    ''' </summary>
    Private Shared _lockObj As Object = New Object()

#Region " Business Methods "
#Region "DB columns"
    ''' <summary>
    ''' Suffix added to the table and procedure names in the DataPortal fetch, insert and delete
    ''' paths. It is Friend, so code in the same assembly can assign it, but nothing in this class
    ''' ever does.
    ''' </summary>
    Friend _DTB As String
    Private _lineNo As Integer
    ''' <summary>
    ''' Primary key of the row, marked as the data-object key. It can be set only by
    ''' DataPortal_Create, FetchObject or CloneWAL, and GetIdValue returns it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property
    Friend _woNum As String
    ''' <summary>
    ''' Every string setter below follows this pattern: CanWriteProperty with True throws when the
    ''' user may not write the property, Nothing becomes an empty string, and only a real change
    ''' stores the value and calls PropertyHasChanged. String.Equals is ordinal, so "abc" to "ABC"
    ''' counts as a change and marks the object dirty.
    ''' </summary>
    Public Property WoNum() As String
        Get
            Return _woNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WoNum", True)
            If value Is Nothing Then value = String.Empty

            If Not _woNum.Equals(value) Then
                _woNum = value
                PropertyHasChanged("WoNum")

            End If

        End Set

    End Property
    Private _taskNum As String
    Public Property TaskNum() As String
        Get
            Return _taskNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaskNum", True)
            If value Is Nothing Then value = String.Empty

            If Not _taskNum.Equals(value) Then
                _taskNum = value
                PropertyHasChanged("TaskNum")

            End If

        End Set

    End Property
    Private _transType As String
    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransType", True)
            If value Is Nothing Then value = String.Empty

            If Not _transType.Equals(value) Then
                _transType = value
                PropertyHasChanged("TransType")

            End If

        End Set

    End Property
    Private _transDate As New SmartDate
    ''' <summary>
    ''' The date is kept in a SmartDate and read and written as its Text, so the wrapper does the
    ''' parsing and formatting. FetchObject loads it from an integer column, and AddInsertParameters
    ''' saves its DBValue.
    ''' </summary>
    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransDate", True)
            If value Is Nothing Then value = String.Empty

            If Not _transDate.Equals(value) Then
                _transDate.Text = value
                PropertyHasChanged("TransDate")

            End If

        End Set

    End Property
    Private _laborCode As String
    Public Property LaborCode() As String
        Get
            Return _laborCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborCode", True)
            If value Is Nothing Then value = String.Empty

            If Not _laborCode.Equals(value) Then
                _laborCode = value
                PropertyHasChanged("LaborCode")

            End If

        End Set

    End Property
    Private _laborName As String
    Public Property LaborName() As String
        Get
            Return _laborName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborName", True)
            If value Is Nothing Then value = String.Empty

            If Not _laborName.Equals(value) Then
                _laborName = value
                PropertyHasChanged("LaborName")

            End If

        End Set

    End Property
    Private _craft As String
    Public Property Craft() As String
        Get
            Return _craft
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Craft", True)
            If value Is Nothing Then value = String.Empty

            If Not _craft.Equals(value) Then
                _craft = value
                PropertyHasChanged("Craft")

            End If

        End Set

    End Property
    Private _payRate As New SmartFloat
    ''' <summary>
    ''' Nothing is replaced with "0" through StrUtilities.Nz, so the wrapper never receives a null.
    ''' A change here fires the cost recalculation in WPL_PropertyChanged.
    ''' </summary>
    Public Property PayRate() As String
        Get
            Return _payRate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PayRate", True)
            value = StrUtilities.Nz(value, CStr(0))

            If Not _payRate.Equals(value) Then
                _payRate.Text = value
                PropertyHasChanged("PayRate")

            End If

        End Set

    End Property
    ''' <summary>
    ''' Overtime multiplier, held as a plain Decimal rather than a wrapper. It scales overtime hours
    ''' into LineCost2 and is filled from the craft or labor lookup when LaborCode changes.
    ''' </summary>
    Private _otScale As Decimal
    Public Property OtScale() As Decimal
        Get
            Return _otScale
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("OtScale", True)

            If Not _otScale.Equals(value) Then
                _otScale = value
                PropertyHasChanged("OtScale")

            End If

        End Set

    End Property
    Private _eqNum As String
    Public Property EqNum() As String
        Get
            Return _eqNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EqNum", True)
            If value Is Nothing Then value = String.Empty

            If Not _eqNum.Equals(value) Then
                _eqNum = value
                PropertyHasChanged("EqNum")

            End If

        End Set

    End Property
    Private _regularHrs As New SmartFloat
    ''' <summary>
    ''' The getter formats the stored float to 2 decimals through ToFormatedStr. Setting it, whether
    ''' directly or through the date handler, recomputes LineCost, LineCost2 and Amount.
    ''' </summary>
    Public Property RegularHrs() As String
        Get
            Return spcExtensions.ToFormatedStr(_regularHrs.Float, 2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RegularHrs", True)
            value = StrUtilities.Nz(value, CStr(0))

            If Not _regularHrs.Equals(value) Then
                _regularHrs.Text = value
                PropertyHasChanged("RegularHrs")

            End If

        End Set

    End Property
    Private _otHrs As New SmartFloat
    Public Property OtHrs() As String
        Get
            Return spcExtensions.ToFormatedStr(_otHrs.Float, 2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtHrs", True)
            value = StrUtilities.Nz(value, CStr(0))

            If Not _otHrs.Equals(value) Then
                _otHrs.Text = value
                PropertyHasChanged("OtHrs")

            End If

        End Set

    End Property
    Private _lineCost As New SmartFloat
    ''' <summary>
    ''' Recomputed as regular hours times pay rate whenever hours, scale or rate change. For
    ''' example, 8 hours at 20 gives 160.
    ''' </summary>
    Public Property LineCost() As String
        Get
            Return spcExtensions.ToFormatedStr(_lineCost.Float, 2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LineCost", True)
            value = StrUtilities.Nz(value, CStr(0))

            If Not _lineCost.Equals(value) Then
                _lineCost.Text = value
                PropertyHasChanged("LineCost")

            End If

        End Set

    End Property
    Private _lineCost2 As New SmartFloat
    ''' <summary>
    ''' Overtime cost, computed as OT hours times OtScale times pay rate. For example, 2 hours at
    ''' scale 1.5 and rate 20 gives 60, so Amount is based on 160 + 60 = 220.
    ''' </summary>
    Public Property LineCost2() As String
        Get
            Return spcExtensions.ToFormatedStr(_lineCost2.Float, 2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LineCost2", True)
            value = StrUtilities.Nz(value, CStr(0))

            If Not _lineCost2.Equals(value) Then
                _lineCost2.Text = value
                PropertyHasChanged("LineCost2")

            End If

        End Set

    End Property
    Private _convCode As String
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
    Private _convRate As New SmartFloat
    ''' <summary>
    ''' Shown through ToDec5Str. Unlike the hour and cost setters, this setter turns Nothing into an
    ''' empty string, not "0". A user edit here recomputes Amount, which in turn re-derives this
    ''' rate through SpotRate.
    ''' </summary>
    Public Property ConvRate() As String
        Get
            Return spcExtensions.ToDec5Str(_convRate.Float)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvRate", True)
            If value Is Nothing Then value = String.Empty

            If Not _convRate.Equals(value) Then
                _convRate.Text = value
                PropertyHasChanged("ConvRate")

            End If

        End Set

    End Property
    Private _amount As New SmartFloat
    ''' <summary>
    ''' Base-currency total of LineCost plus LineCost2. When the user edits it, WPL_PropertyChanged
    ''' works backwards and sets ConvRate from it through SpotRate, and leaves the costs unchanged.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return spcExtensions.ToFormatedStr(_amount.Float, 2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty

            If Not _amount.Equals(value) Then
                _amount.Text = value
                PropertyHasChanged("Amount")

            End If

        End Set

    End Property
    Private _enterBy As String
    Public Property EnterBy() As String
        Get
            Return _enterBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EnterBy", True)
            If value Is Nothing Then value = String.Empty

            If Not _enterBy.Equals(value) Then
                _enterBy = value
                PropertyHasChanged("EnterBy")

            End If

        End Set

    End Property
    Private _enterDate As New SmartDate
    ''' <summary>
    ''' Read-only and filled only by FetchObject. AddInsertParameters always sends the current time
    ''' as ENTER_DATE, so this field is never written back to the table.
    ''' </summary>
    Public ReadOnly Property EnterDate() As String
        Get
            Return _enterDate.Text
        End Get
    End Property
    Private _walExtDesc1 As String
    Public Property WalExtDesc1() As String
        Get
            Return _walExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalExtDesc1", True)
            If value Is Nothing Then value = String.Empty

            If Not _walExtDesc1.Equals(value) Then
                _walExtDesc1 = value
                PropertyHasChanged("WalExtDesc1")

            End If

        End Set

    End Property
    Private _walExtDesc2 As String
    Public Property WalExtDesc2() As String
        Get
            Return _walExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalExtDesc2", True)
            If value Is Nothing Then value = String.Empty

            If Not _walExtDesc2.Equals(value) Then
                _walExtDesc2 = value
                PropertyHasChanged("WalExtDesc2")

            End If

        End Set

    End Property
    Private _walExtDesc3 As String
    Public Property WalExtDesc3() As String
        Get
            Return _walExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalExtDesc3", True)
            If value Is Nothing Then value = String.Empty

            If Not _walExtDesc3.Equals(value) Then
                _walExtDesc3 = value
                PropertyHasChanged("WalExtDesc3")

            End If

        End Set

    End Property
    Private _walExtDesc4 As String
    Public Property WalExtDesc4() As String
        Get
            Return _walExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalExtDesc4", True)
            If value Is Nothing Then value = String.Empty

            If Not _walExtDesc4.Equals(value) Then
                _walExtDesc4 = value
                PropertyHasChanged("WalExtDesc4")

            End If

        End Set

    End Property
    Private _walValue1 As New SmartFloat
    Public Property WalValue1() As String
        Get
            Return _walValue1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalValue1", True)
            If value Is Nothing Then value = String.Empty

            If Not _walValue1.Equals(value) Then
                _walValue1.Text = value
                PropertyHasChanged("WalValue1")

            End If

        End Set

    End Property
    Private _walValue2 As New SmartFloat
    Public Property WalValue2() As String
        Get
            Return _walValue2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalValue2", True)
            If value Is Nothing Then value = String.Empty

            If Not _walValue2.Equals(value) Then
                _walValue2.Text = value
                PropertyHasChanged("WalValue2")

            End If

        End Set

    End Property
    Private _walValue3 As New SmartFloat
    Public Property WalValue3() As String
        Get
            Return _walValue3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalValue3", True)
            If value Is Nothing Then value = String.Empty

            If Not _walValue3.Equals(value) Then
                _walValue3.Text = value
                PropertyHasChanged("WalValue3")

            End If

        End Set

    End Property
    Private _walValue4 As New SmartFloat
    Public Property WalValue4() As String
        Get
            Return _walValue4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalValue4", True)
            If value Is Nothing Then value = String.Empty

            If Not _walValue4.Equals(value) Then
                _walValue4.Text = value
                PropertyHasChanged("WalValue4")

            End If

        End Set

    End Property
    Private _walDate1 As New SmartDate
    Public Property WalDate1() As String
        Get
            Return _walDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalDate1", True)
            If value Is Nothing Then value = String.Empty

            If Not _walDate1.Equals(value) Then
                _walDate1.Text = value
                PropertyHasChanged("WalDate1")

            End If

        End Set

    End Property
    Private _walDate2 As New SmartDate
    Public Property WalDate2() As String
        Get
            Return _walDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WalDate2", True)
            If value Is Nothing Then value = String.Empty

            If Not _walDate2.Equals(value) Then
                _walDate2.Text = value
                PropertyHasChanged("WalDate2")

            End If

        End Set

    End Property
    Private _startDate As New SmartDate
    Public Property StartDate() As String
        Get
            Return _startDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StartDate", True)
            If value Is Nothing Then value = String.Empty

            If Not _startDate.Equals(value) Then
                _startDate.Text = value
                PropertyHasChanged("StartDate")

            End If

        End Set

    End Property
    Private _startTime As New SmartTime
    ''' <summary>
    ''' Combined with StartDate to form the start instant that the hours calculation uses. Only its
    ''' hour, minute and second are read.
    ''' </summary>
    Public Property StartTime() As String
        Get
            Return _startTime.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StartTime", True)
            If value Is Nothing Then value = String.Empty

            If Not _startTime.Equals(value) Then
                _startTime.Text = value
                PropertyHasChanged("StartTime")

            End If

        End Set

    End Property
    Private _finishDate As New SmartDate
    Public Property FinishDate() As String
        Get
            Return _finishDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FinishDate", True)
            If value Is Nothing Then value = String.Empty

            If Not _finishDate.Equals(value) Then
                _finishDate.Text = value
                PropertyHasChanged("FinishDate")

            End If

        End Set

    End Property
    Private _finishTime As New SmartTime
    Public Property FinishTime() As String
        Get
            Return _finishTime.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FinishTime", True)
            If value Is Nothing Then value = String.Empty

            If Not _finishTime.Equals(value) Then
                _finishTime.Text = value
                PropertyHasChanged("FinishTime")

            End If

        End Set

    End Property
    ''' <summary>
    ''' Stored as a flag string. IsOutSide treats only "Y" (in any case) as true.
    ''' </summary>
    Private _outSide As String ' Y/N
    Public Property OutSide() As String
        Get
            Return _outSide
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OutSide", True)
            If value Is Nothing Then value = String.Empty

            If Not _outSide.Equals(value) Then
                _outSide = value
                PropertyHasChanged("OutSide")

            End If

        End Set

    End Property
    Public ReadOnly Property IsOutSide() As Boolean
        Get
            ' OrdinalIgnoreCase makes "y" and "Y" both true. An empty string or "N" gives False.
            Return _outSide.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Private _memo As String
    Public Property Memo() As String
        Get
            Return _memo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Memo", True)
            If value Is Nothing Then value = String.Empty

            If Not _memo.Equals(value) Then
                _memo = value
                PropertyHasChanged("Memo")

            End If

        End Set

    End Property
    Private _accntCode As String
    ''' <summary>
    ''' Part of the ICurrencyConvertable contract, so the converter that CNInfoList.GetConverter
    ''' builds for this object can read the account code.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty

            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")

            End If

        End Set

    End Property
    Private _vendor As String
    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Vendor", True)
            If value Is Nothing Then value = String.Empty

            If Not _vendor.Equals(value) Then
                _vendor = value
                PropertyHasChanged("Vendor")

            End If

        End Set

    End Property
    Private _poNo As String
    Public Property PoNo() As String
        Get
            Return _poNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PoNo", True)
            If value Is Nothing Then value = String.Empty

            If Not _poNo.Equals(value) Then
                _poNo = value
                PropertyHasChanged("PoNo")

            End If

        End Set

    End Property
    Private _poLine As String
    Public Property PoLine() As String
        Get
            Return _poLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PoLine", True)
            If value Is Nothing Then value = String.Empty

            If Not _poLine.Equals(value) Then
                _poLine = value
                PropertyHasChanged("PoLine")

            End If

        End Set

    End Property
    Private _location As String
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty

            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")

            End If

        End Set

    End Property
#End Region

#End Region

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same line number
    ''' are treated as the same business object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _lineNo

    End Function

    ''' <summary>
    ''' Compares with a key value, not with another WAL: the argument's ToString is trimmed and
    ''' converted through ToInteger. For example, with _lineNo 5 and an argument " 12 ", 5 &lt; 12
    ''' and the result is -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        Dim targetStr As String = IDObject.ToString
        Dim target As Integer = targetStr.Trim.ToInteger
        If _lineNo < target Then
            Return -1
        ElseIf _lineNo > target Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Public entry point for rerunning every registered rule on demand, such as after values were
    ''' assigned without triggering rule checks.
    ''' </summary>
    Public Sub CheckRules()

        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Breaks only when both LaborCode and LaborName are empty, so either one alone satisfies it.
    ''' The message is looked up through the resource proxy.
    ''' </summary>
    Private Shared Function Labor_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim Tar As WAL = DirectCast(Target, WAL)

        If String.IsNullOrEmpty(Tar.LaborCode) AndAlso String.IsNullOrEmpty(Tar.LaborName) Then
            e.Description = SatResourceProxy.ResStr("Labor code or Labor Name must be entered")
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' The same validator is attached to both properties at priority 1. AddDependantProperty with
    ''' True links them both ways, so typing a LaborName rechecks LaborCode and clears a broken rule
    ''' shown on either one.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ValidationRules.AddRule(AddressOf Labor_Validator, "LaborCode", 1)
        ValidationRules.AddRule(AddressOf Labor_Validator, "LaborName", 1)
        ValidationRules.AddDependantProperty("LaborCode", "LaborName", True)

    End Sub
    ''' <summary>
    ''' Builds the rules from the class schema. Required fields get StringRequired at priority 0,
    ''' fields with a pattern get RegExMatch at priority 1, and lookup checks come at priority 2. A
    ''' field found in CATMAPInfoList is checked against live lookup codes, and LaborCode gets the
    ''' LBO code check only when it is not mapped that way.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        For Each fld As BusinessRules.ClassField In ClassSchema(Of WAL)._fieldList

            If fld.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                        New CommonRules.RegExRuleArgs(fld.FieldName, _
                                          fld.RegexPattern), 1)
            End If
            Dim catMap As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(fld.FieldName, catMap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            ElseIf fld.FieldName = "LaborCode" Then
                ValidationRules.AddRule(AddressOf LBOInfoList.ContainsCode, fld.FieldName, 2)
            End If

        Next
        MyBase.AddBusinessRules()

    End Sub
#Region "Factory Methods"

    ''' <summary>
    ''' Builds an object directly instead of through the DataPortal. No key is set and no rules are
    ''' checked, so LineNo stays 0.
    ''' </summary>
    Public Shared Function BlankWAL() As WAL

        Return New WAL()

    End Function

    ''' <summary>
    ''' Queries the table first. If the line number already exists, a SecurityException with the
    ''' NOACCESS message is thrown; otherwise DataPortal.Create runs DataPortal_Create locally.
    ''' </summary>
    Public Shared Function NewWAL(ByVal pLineNo As Integer) As WAL

        If KeyDuplicated(pLineNo) Then
            Throw New System.Security.SecurityException( _
            String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WAL")))
        Else
            Return DataPortal.Create(Of WAL)(New Criteria(pLineNo))
        End If

    End Function

    Public Shared Function NewBO(ByVal ID As String) As WAL

        ' The string key is trimmed and converted through ToInteger, so " 42 " becomes 42.
        Dim targetLineNo As Integer = ID.Trim.ToInteger
        Return NewWAL(targetLineNo)

    End Function

    Public Shared Function GetWAL(ByVal pLineNo As Integer) As WAL

        ' If no row matches, DataPortal_Fetch reads nothing and never calls MarkOld, so the object
        ' that comes back is still new rather than an error being raised.
        Return DataPortal.Fetch(Of WAL)(New Criteria(pLineNo))

    End Function
    Public Shared Function GetBO(ByVal ID As String) As WAL

        ' Same key conversion as NewBO, trim then ToInteger, before fetching.
        Dim targetLineNo As Integer = ID.Trim.ToInteger
        Return GetWAL(targetLineNo)

    End Function

    Public Shared Sub DeleteWAL(ByVal pLineNo As Integer)

        ' Deletes the row immediately by key through DataPortal_Delete, without loading an object.
        DataPortal.Delete(New Criteria(pLineNo))

    End Sub
#End Region

    ''' <summary>
    ''' Refuses to save an unchanged or invalid object and throws a ValidationException with a
    ''' localized message. ApplyEdit commits any open edit level before the CSLA save, and callers
    ''' must keep the object returned by Save.
    ''' </summary>
    Public Overrides Function Save() As WAL

        If Not IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WAL")))

        End If

        MyBase.ApplyEdit()
        Return MyBase.Save

    End Function

    ' Clone
    Public Function CloneWAL(ByVal ID As String) As WAL

        ' CSLA Clone makes a deep copy. The copy gets the new key, converted with CInt, so a
        ' non-numeric ID throws here, and MarkNew makes its next save an insert.
        Dim clone As WAL = MyBase.Clone()
        Dim targetLineNo As Integer = CInt(ID.Trim)
        clone._lineNo = targetLineNo
        clone.MarkNew()
        clone.ApplyEdit()

        Return clone

    End Function


#Region " Factory Methods "

    ''' <summary>
    ''' MarkAsChild makes the parent collection responsible for saving through Insert, Update and
    ''' DeleteSelf. The object is not created through the DataPortal, so no rules run here.
    ''' </summary>
    Friend Shared Function NewChildWAL() As WAL

        Dim wal As New WAL
        wal.MarkAsChild()
        Return wal

    End Function
    Friend Shared Function GetChildWAL(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As WAL

        ' Builds the child straight from the reader's current row. The flag is handed on to the
        ' constructor that takes a reader.
        Return New WAL(dr, SuppressValidation)

    End Function

    ''' <summary>
    ''' Lets the owning collection force the next save of this child to go through its insert path.
    ''' </summary>
    Friend Sub SetAsNew()

        MarkNew()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries only the line number through the DataPortal and must be serializable to cross it.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _lineNo As Integer

        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub

    End Class
    ' Create
    <RunLocal()> _
     Private Sub DataPortal_Create(ByVal criteria As Criteria)

        ' Runs locally, with no trip to the server. Rules are checked right away so a blank new
        ' line already shows broken rules, such as the missing labor code and name.
        Dim targetLineNo As Integer = criteria._lineNo
        _lineNo = targetLineNo
        ValidationRules.CheckRules()

    End Sub
    ' Fetch
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand

                ' The table name is the fixed prefix plus _DTB. Only the first row returned is
                ' loaded.
                cm.CommandText = _
                <SqlText><%= "SELECT * FROM velvatix_EAM_WAL" %><%= _DTB %>
                    <%= " WHERE LINE_NO=" %><%= criteria._lineNo %></SqlText>.Value.Trim

                Using dr As New SafeDataReader(cm.ExecuteReader)

                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ' Insert
    Protected Overrides Sub DataPortal_Insert()
        ' The same stored procedure handles both insert and update, so DataPortal_Update simply
        ' calls this method. The shared lock is held until the command finishes.
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = <script><%= "velvatix_EAM_WAL" %><%= _DTB %><%= "_InsertUpdate" %></script>
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Delegates to DataPortal_Insert because the _InsertUpdate procedure decides between
        ' insert and update itself.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()

        ' Builds Criteria from the object's own key so deleting the object and DeleteWAL share one
        ' code path.
        DataPortal_Delete(New Criteria(_lineNo))

    End Sub
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            ' Uses the _DTB suffix, like the fetch path, unlike the child DeleteSelf, which uses
            ' the current BE code.
            Dim sql As String = <Script><%= "DELETE velvatix_EAM_WAL" %><%= _DTB %><%= " WHERE LINE_NO=" %><%= criteria._lineNo %></Script>.Value
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = sql.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "Non Generated Codes"
    ' ---element check--- '

    Private Sub Fetch(ByVal dr As SafeDataReader)

        ' Loads the fields and then marks the object as existing in the table, so a later save is
        ' treated as an update.
        FetchObject(dr)
        MarkOld()

    End Sub
    ''' <summary>
    ''' Writes the backing fields directly, so no setter runs: nothing is marked dirty and no
    ''' recalculation fires. Strings are TrimEnd'ed to drop padding so later setter comparisons
    ''' match typed values. Integer date and time columns are assigned to the wrappers' Text.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _woNum = dr.GetString("WO_NUM").TrimEnd
        _taskNum = dr.GetString("TASK_NUM").TrimEnd
        _transType = dr.GetString("TRANS_TYPE").TrimEnd
        _transDate.Text = dr.GetInt32("TRANS_DATE")
        _laborCode = dr.GetString("LABOR_CODE").TrimEnd
        _laborName = dr.GetString("LABOR_NAME").TrimEnd
        _craft = dr.GetString("CRAFT").TrimEnd
        _payRate.Text = dr.GetDecimal("PAY_RATE")
        _otScale = dr.GetDecimal("OT_SCALE")
        _eqNum = dr.GetString("EQ_NUM").TrimEnd
        _regularHrs.Text = dr.GetDecimal("REGULAR_HRS")
        _otHrs.Text = dr.GetDecimal("OT_HRS")
        _lineCost.Text = dr.GetDecimal("LINE_COST")
        _lineCost2.Text = dr.GetDecimal("LINE_COST2")
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _convRate.Text = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _enterBy = dr.GetString("ENTER_BY").TrimEnd
        _enterDate.Text = dr.GetInt32("ENTER_DATE")
        _walExtDesc1 = dr.GetString("WAL_EXT_DESC1").TrimEnd
        _walExtDesc2 = dr.GetString("WAL_EXT_DESC2").TrimEnd
        _walExtDesc3 = dr.GetString("WAL_EXT_DESC3").TrimEnd
        _walExtDesc4 = dr.GetString("WAL_EXT_DESC4").TrimEnd
        _walValue1.Text = dr.GetDecimal("WAL_VALUE1")
        _walValue2.Text = dr.GetDecimal("WAL_VALUE2")
        _walValue3.Text = dr.GetDecimal("WAL_VALUE3")
        _walValue4.Text = dr.GetDecimal("WAL_VALUE4")
        _walDate1.Text = dr.GetInt32("WAL_DATE1")
        _walDate2.Text = dr.GetInt32("WAL_DATE2")
        _startDate.Text = dr.GetInt32("START_DATE")
        _startTime.Text = dr.GetInt32("START_TIME")
        _finishDate.Text = dr.GetInt32("FINISH_DATE")
        _finishTime.Text = dr.GetInt32("FINISH_TIME")
        _outSide = dr.GetString("OUT_SIDE").TrimEnd
        _memo = dr.GetString("MEMO").TrimEnd
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _vendor = dr.GetString("VENDOR").TrimEnd
        _poNo = dr.GetString("PO_NO").TrimEnd
        _poLine = dr.GetString("PO_LINE").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd

    End Sub

    Friend Sub Insert(ByVal cn As SqlClient.SqlConnection)

        ' A clean child is skipped, so saving the parent writes only the lines that changed.
        If Not MyBase.IsDirty Then Exit Sub

        ' Runs on the connection the parent passes in, so this write joins whatever transaction
        ' the parent's connection is in.
        ExecuteInsert(cn)
        MarkOld()

    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = <script><%= "velvatix_EAM_WAL" %><%= _DTB %><%= "_InsertUpdate" %></script>
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Strings are trimmed at both ends and wrappers send their DBValue. ENTER_DATE always gets
    ''' Now.ToSunDate, so each insert or update stamps the current time.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
        cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
        cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        cm.Parameters.AddWithValue("@LABOR_CODE", _laborCode.Trim)
        cm.Parameters.AddWithValue("@LABOR_NAME", _laborName.Trim)
        cm.Parameters.AddWithValue("@CRAFT", _craft.Trim)
        cm.Parameters.AddWithValue("@PAY_RATE", _payRate.DBValue)
        cm.Parameters.AddWithValue("@OT_SCALE", _otScale)
        cm.Parameters.AddWithValue("@EQ_NUM", _eqNum.Trim)
        cm.Parameters.AddWithValue("@REGULAR_HRS", _regularHrs.DBValue)
        cm.Parameters.AddWithValue("@OT_HRS", _otHrs.DBValue)
        cm.Parameters.AddWithValue("@LINE_COST", _lineCost.DBValue)
        cm.Parameters.AddWithValue("@LINE_COST2", _lineCost2.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate.DBValue)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@ENTER_BY", _enterBy.Trim)
        cm.Parameters.AddWithValue("@ENTER_DATE", Now.ToSunDate)
        cm.Parameters.AddWithValue("@WAL_EXT_DESC1", _walExtDesc1.Trim)
        cm.Parameters.AddWithValue("@WAL_EXT_DESC2", _walExtDesc2.Trim)
        cm.Parameters.AddWithValue("@WAL_EXT_DESC3", _walExtDesc3.Trim)
        cm.Parameters.AddWithValue("@WAL_EXT_DESC4", _walExtDesc4.Trim)
        cm.Parameters.AddWithValue("@WAL_VALUE1", _walValue1.DBValue)
        cm.Parameters.AddWithValue("@WAL_VALUE2", _walValue2.DBValue)
        cm.Parameters.AddWithValue("@WAL_VALUE3", _walValue3.DBValue)
        cm.Parameters.AddWithValue("@WAL_VALUE4", _walValue4.DBValue)
        cm.Parameters.AddWithValue("@WAL_DATE1", _walDate1.DBValue)
        cm.Parameters.AddWithValue("@WAL_DATE2", _walDate2.DBValue)
        cm.Parameters.AddWithValue("@START_DATE", _startDate.DBValue)
        cm.Parameters.AddWithValue("@START_TIME", _startTime.DBValue)
        cm.Parameters.AddWithValue("@FINISH_DATE", _finishDate.DBValue)
        cm.Parameters.AddWithValue("@FINISH_TIME", _finishTime.DBValue)
        cm.Parameters.AddWithValue("@OUT_SIDE", _outSide.Trim)
        cm.Parameters.AddWithValue("@MEMO", _memo.Trim)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@PO_NO", _poNo.Trim)
        cm.Parameters.AddWithValue("@PO_LINE", _poLine.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)

    End Sub

    Friend Sub Update(ByVal cn As SqlClient.SqlConnection)

        ' Updating is the same as inserting, because the _InsertUpdate procedure handles both
        ' cases.
        If Not MyBase.IsDirty Then Exit Sub

        Insert(cn)
        MarkOld()

    End Sub
    Friend Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection)

        ' CSLA marks deleted objects dirty, so only deleted children go past this check, and a new
        ' one has no row to remove.
        If Not IsDirty Then Exit Sub

        If IsNew Then Exit Sub

        Dim DBCode As String = Context.velvatixContext.CurrentBECode
        ' The table suffix comes from the current BE code here, not from _DTB.
        Dim sql As String = <Script><%= "DELETE velvatix_EAM_WAL" %><%= DBCode %><%= " WHERE LINE_NO=" %><%= _lineNo %></Script>.Value

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandText = sql.Trim
            cm.ExecuteNonQuery()
        End Using
        ' After the row is gone the object is marked new, so a later save would insert it again.
        MarkNew()
    End Sub

    Public Shared Function Exists(ByVal pLineNo As String) As Boolean

        ' Converts with CInt, so a non-numeric string throws instead of returning False.
        Return KeyDuplicated(CInt(pLineNo))

    End Function
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean

        Dim sql As String = _
              <SqlText><%= "SELECT COUNT(*) FROM velvatix_EAM_WAL" %><%= Context.velvatixContext.CurrentBECode %>
                  <%= " WHERE LINE_NO = " %><%= pLineNo %></SqlText>.Value.Trim

        ' True when at least one row has this line number. NewWAL uses it to refuse duplicate
        ' keys.
        Return SQLCommander.GetScalarInteger(sql, "") > 0

    End Function

    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)

        ' Removing the handler before adding it keeps exactly one subscription, even though this
        ' runs on every change. The handler is attached lazily, on the first change made through a
        ' setter.
        RemoveHandler PropertyChanged, AddressOf WPL_PropertyChanged
        AddHandler PropertyChanged, AddressOf WPL_PropertyChanged
        ' The base call raises PropertyChanged, so WPL_PropertyChanged runs after the new value is
        ' stored. Setters called inside it re-enter this method and cascade.
        MyBase.PropertyHasChanged(propertyName)

    End Sub

    Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)

        ' Any exception from a lookup, the converter or a date calculation is logged and
        ' swallowed, so a failed recalculation never undoes or blocks the user's edit.
        Try
            Dim mem As LBOInfo, Job As CRFInfo
            Select Case e.PropertyName
                ' The craft list is searched first. On a match it supplies name, rate and scale
                ' and leaves Craft as it was; otherwise a labor member match also fills Craft. The
                ' rate and scale go through setters, so line costs and Amount are recomputed next.
                Case "LaborCode"
                    Job = Nothing : mem = Nothing
                    If CRFInfoList.ContainsCode(LaborCode, Job) Then
                        LaborName = Job.Descriptn
                        PayRate = Job.PayRate
                        OtScale = CDec(Job.OtScale)

                    ElseIf LBOInfoList.ContainsCode(LaborCode, mem) Then
                        LaborName = mem.Descriptn
                        PayRate = mem.PayRate
                        OtScale = CDec(mem.OtScale)
                        Craft = mem.Craft

                    End If

                ' Reading CurrencyConverter rebuilds the converter for the new code. The rate is
                ' reset to the absolute default rate, and Amount is recomputed only when that rate
                ' differs from the current one. Fields are written directly, so no further events
                ' fire.
                Case "ConvCode"
                    If _convRate.Float <> Math.Abs(CurrencyConverter.DefaultRate) Then
                        _convRate.Float = Math.Abs(CurrencyConverter.DefaultRate)
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_lineCost.Float + _lineCost2.Float, _convRate.Float)
                    End If

                Case "StartDate", "StartTime", "FinishDate", "FinishTime"
                    ' A blank finish date takes the start date, so a same-day entry needs only its
                    ' start and finish times.
                    If (String.IsNullOrEmpty(FinishDate) AndAlso Not String.IsNullOrEmpty(StartDate)) Then _finishDate.Date = _startDate.Date

                    ' Date parts and time parts come from separate wrappers and are merged into
                    ' one instant for each end of the span.
                    Dim startDT As DateTime = New Date(_startDate.Date.Year, _startDate.Date.Month, _startDate.Date.Day, _startTime.Date.Hour, _startTime.Date.Minute, _startTime.Date.Second)
                    Dim finDT As DateTime = New Date(_finishDate.Date.Year, _finishDate.Date.Month, _finishDate.Date.Day, _finishTime.Date.Hour, _finishTime.Date.Minute, _finishTime.Date.Second)

                    ' Only a forward span updates hours, in whole hours through DateDiff. For
                    ' example, 08:00 to 16:00 on one day sets RegularHrs to "8", which fires the
                    ' cost recalculation.
                    If finDT > startDT Then RegularHrs = CStr(DateDiff(DateInterval.Hour, startDT, finDT))

                Case "RegularHrs", "OtHrs", "OtScale", "PayRate"
                    ' Costs are written to fields, not through properties, so this case does not
                    ' trigger the LineCost branch again. For example, 8×20 = 160 and 2×1.5×20 =
                    ' 60, and 220 is then converted with the current rate.
                    _lineCost.Float = _regularHrs.Float * _payRate.Float
                    _lineCost2.Float = _otHrs.Float * _otScale * _payRate.Float
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(_lineCost.Float + _lineCost2.Float, _convRate.Float)

                Case "LineCost", "LineCost2", "ConvRate"
                    ' Set through the property, so the "Amount" case runs next and re-derives
                    ' ConvRate from the amount it just computed.
                    Amount = CStr(CurrencyConverter.Convert2BaseAmount(_lineCost.Float + _lineCost2.Float, _convRate.Float))

                Case "Amount"
                    ' Works backwards from the edited amount to the rate that maps the summed
                    ' costs onto it. The field write ends the cascade.
                    _convRate.Float = CurrencyConverter.SpotRate(_amount.Float, _lineCost.Float + _lineCost2.Float)

            End Select

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    Public Sub CopyDataFromTask(ByVal task As TSK)
        ' A Nothing task is ignored.
        If task Is Nothing Then Exit Sub

        TaskNum = task.TaskNum
        With Me
            ' RegularHrs is set before the dates. The date setters then run the hours calculation,
            ' which replaces this estimate with the actual start-to-finish hours whenever the
            ' finish is later than the start.
            .RegularHrs = CStr(task.SEstDuration.TotalHours)
            .StartDate = task.ActStart
            .FinishDate = task.ActFinish
        End With

    End Sub
    Public Sub CopyDataFromWPL(ByVal plan As WPL)
        ' A Nothing plan is ignored.
        If plan Is Nothing Then Exit Sub

        TaskNum = plan.TaskNum
        With Me
            ' The plan's labor code goes into Craft, not LaborCode, so the labor lookup does not
            ' fire and overwrite the copied name and rate. Hours and Rate then recompute the
            ' costs.
            .Craft = plan.LaborCode
            .LaborName = plan.LaborName
            .RegularHrs = plan.Hours
            .PayRate = plan.Rate
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Cached converter that is rebuilt only when the trimmed currency code no longer matches. The
    ''' object passes itself so the converter can read AccntCode, SDate and SPeriod.
    ''' </summary>
    Private _converter As ICurrencyConverter
    Public ReadOnly Property CurrencyConverter() As ICurrencyConverter
        Get
            If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then
                _converter = CNInfoList.GetConverter(_convCode, Me)
            End If
            Return _converter
        End Get
    End Property

    ''' <summary>
    ''' The start date is the date the ICurrencyConvertable contract supplies to currency
    ''' conversion.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _startDate
    End Function

    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        ' The period is derived from the start date through ToSunPeriod, so conversion follows the
        ' period in which the work started.
        Dim smp As New SmartPeriod(_startDate.Date.ToSunPeriod)
        Return smp
    End Function

End Class
End Namespace
