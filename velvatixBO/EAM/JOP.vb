' Represents one row of velvatix_EAM_JOBPLAN as an editable CSLA object, keyed by JpNum together
' with the current context code held in the DTB column. NewJOP first rejects a key that
' KeyDuplicated finds in the table. GetJOP runs DataPortal_Fetch, which fills fields through
' FetchObject. Save checks dirtiness and validity and clears the JOPInfoList cache, then reaches
' DataPortal_Insert or DataPortal_Update; both call the same insert-or-update stored procedure.
' Each setter checks write permission, treats null as empty, and calls PropertyHasChanged only on
' a real change. Validation rules are built from the ClassSchema field list.
Option Explicit On

Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Security.Principal
Imports Csla.Validation
Imports System.IO
Imports System.Security
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.spcExtensions


Namespace EAM

<Serializable()>
Public Class JOP
    inherits BusinessBase(of JOP)
    Implements Helper.IGenPartObject, IComparable
    #Region " Business Properties and Methods "

        ' if you rename this data, 
        ' you also need to change it in the Criteria's constructor values
        Private _jpNum As String = String.Empty ' PK
        Private _DTB As String
    Private _descriptn As String = string.Empty
    ''' <summary>
    ''' Smart* fields keep their value behind a Text string, which the matching properties read and
    ''' write, while AddInsertParameters sends their DBValue to the database.
    ''' </summary>
    Private _jpDuration As New Helper.SmartDuration
    Private _laborCode As String = string.Empty
    Private _interruptable As String = string.Empty
    Private _downTime As String = string.Empty
    Private _supervisor As String = string.Empty
    Private _calendar As String = string.Empty
    Private _priority As New Helper.SmartInt32
    Private _crewId As String = string.Empty
    Private _jpExtDesc1 As String = string.Empty
    Private _jpExtDesc2 As String = string.Empty
    Private _jpExtDesc3 As String = string.Empty
    Private _jpValue1 As Decimal
    Private _jpValue2 As Decimal
    Private _jpValue3 As Decimal
    Private _jpExtDate1 As New Helper.SmartDate
    Private _jpExtDate2 As New Helper.SmartDate
    Private _jpExtDate3 As New Helper.SmartDate
    ''' <summary>
    ''' Shared by every JOP in the process, so DataPortal_Insert runs at most one insert-or-update
    ''' at a time within one process; it does not coordinate separate processes.
    ''' </summary>
    Private Shared _lockObj As Object = New Object()

    ''' <summary>
    ''' Marks JpNum to data-binding designers as the primary key and not an identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, false)>
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Public Property Descriptn( ) As string
        Get
            Return _Descriptn
        End Get
        set
            ' Passing True makes CanWriteProperty throw when the current user may not write, so
            ' the field is left untouched in that case.
            Me.CanWriteProperty("Descriptn", true)
            if Value is nothing then Value = string.empty
            ' String.Equals is ordinal and case-sensitive, so changing "abc" to "ABC" counts as a
            ' change and marks the object dirty.
            if ( not _Descriptn.Equals( value)) then
                _Descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property JpDuration( ) As string
        Get
            Return _JpDuration.Text
        End Get
        set
            Me.CanWriteProperty("JpDuration", true)
            ' Null handling here goes through StrUtilities.Nz rather than the Is Nothing test used
            ' by the other setters.
            value = StrUtilities.Nz( value, String.Empty)
            If not _jpDuration.Equals (value) Then
               _JpDuration.Text =value
                PropertyHasChanged("JpDuration")
            End If
        End Set
    End Property

    Public Property LaborCode( ) As string
        Get
            Return _LaborCode
        End Get
        set
            Me.CanWriteProperty("LaborCode", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _LaborCode.Equals(Value) then
                _LaborCode = Value
                PropertyHasChanged("LaborCode")
            End If
        End Set
    End Property

    Public Property Interruptable( ) As string
        Get
            Return _Interruptable
        End Get
        set
            Me.CanWriteProperty("Interruptable", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _Interruptable.Equals(Value) then
                _Interruptable = Value
                PropertyHasChanged("Interruptable")
            End If
        End Set
    End Property

    Public Property DownTime( ) As string
        Get
            Return _DownTime
        End Get
        set
            Me.CanWriteProperty("DownTime", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _DownTime.Equals(Value) then
                _DownTime = Value
                PropertyHasChanged("DownTime")
            End If
        End Set
    End Property

    Public Property Supervisor( ) As string
        Get
            Return _Supervisor
        End Get
        set
            Me.CanWriteProperty("Supervisor", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _Supervisor.Equals(Value) then
                _Supervisor = Value
                PropertyHasChanged("Supervisor")
            End If
        End Set
    End Property

    Public Property Calendar( ) As string
        Get
            Return _Calendar
        End Get
        set
            Me.CanWriteProperty("Calendar", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _Calendar.Equals(Value) then
                _Calendar = Value
                PropertyHasChanged("Calendar")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is held in a SmartInt32 but read and written as text, e.g. "5", through its Text
    ''' property.
    ''' </summary>
    Public Property Priority( ) As string
        Get
            Return _Priority.Text
        End Get
        set
            Me.CanWriteProperty("Priority", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _Priority.Equals(Value) then
                _Priority.Text = Value
                PropertyHasChanged("Priority")
            End If
        End Set
    End Property

    Public Property CrewId( ) As string
        Get
            Return _CrewId
        End Get
        set
            Me.CanWriteProperty("CrewId", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _CrewId.Equals(Value) then
                _CrewId = Value
                PropertyHasChanged("CrewId")
            End If
        End Set
    End Property

    Public Property JpExtDesc1( ) As string
        Get
            Return _JpExtDesc1
        End Get
        set
            Me.CanWriteProperty("JpExtDesc1", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDesc1.Equals(Value) then
                _JpExtDesc1 = Value
                PropertyHasChanged("JpExtDesc1")
            End If
        End Set
    End Property

    Public Property JpExtDesc2( ) As string
        Get
            Return _JpExtDesc2
        End Get
        set
            Me.CanWriteProperty("JpExtDesc2", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDesc2.Equals(Value) then
                _JpExtDesc2 = Value
                PropertyHasChanged("JpExtDesc2")
            End If
        End Set
    End Property

    Public Property JpExtDesc3( ) As string
        Get
            Return _JpExtDesc3
        End Get
        set
            Me.CanWriteProperty("JpExtDesc3", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDesc3.Equals(Value) then
                _JpExtDesc3 = Value
                PropertyHasChanged("JpExtDesc3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal is a value type, so there is no null step; Decimal.Equals compares numerically, so
    ''' setting 1.00 over 1.0 raises no change.
    ''' </summary>
    Public Property JpValue1( ) As decimal
        Get
            Return _JpValue1
        End Get
        set
            Me.CanWriteProperty("JpValue1", true)
            If Not _JpValue1.Equals(Value) then
                _JpValue1 = Value
                PropertyHasChanged("JpValue1")
            End If
        End Set
    End Property

    Public Property JpValue2( ) As decimal
        Get
            Return _JpValue2
        End Get
        set
            Me.CanWriteProperty("JpValue2", true)
            If Not _JpValue2.Equals(Value) then
                _JpValue2 = Value
                PropertyHasChanged("JpValue2")
            End If
        End Set
    End Property

    Public Property JpValue3( ) As decimal
        Get
            Return _JpValue3
        End Get
        set
            Me.CanWriteProperty("JpValue3", true)
            If Not _JpValue3.Equals(Value) then
                _JpValue3 = Value
                PropertyHasChanged("JpValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The date is exposed as text, and the SmartDate field is assigned through its Text property.
    ''' </summary>
    Public Property JpExtDate1( ) As string
        Get
            Return _JpExtDate1.Text
        End Get
        set
            Me.CanWriteProperty("JpExtDate1", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDate1.Equals(Value) then
                _JpExtDate1.Text = Value
                PropertyHasChanged("JpExtDate1")
            End If
        End Set
    End Property

    Public Property JpExtDate2( ) As string
        Get
            Return _JpExtDate2.Text
        End Get
        set
            Me.CanWriteProperty("JpExtDate2", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDate2.Equals(Value) then
                _JpExtDate2.Text = Value
                PropertyHasChanged("JpExtDate2")
            End If
        End Set
    End Property

    Public Property JpExtDate3( ) As string
        Get
            Return _JpExtDate3.Text
        End Get
        set
            Me.CanWriteProperty("JpExtDate3", true)
            If Value Is Nothing Then Value = String.Empty
            If Not _JpExtDate3.Equals(Value) then
                _JpExtDate3.Text = Value
                PropertyHasChanged("JpExtDate3")
            End If
        End Set
    End Property
    #End Region

    #Region " Validation "
    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two JOP instances with the same JpNum are
    ''' treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _jpNum
    End Function

    ''' <summary>
    ''' IDObject is turned into text with ToString and both sides are trimmed, so " P1 " against
    ''' "P1" returns 0; a null IDObject throws on ToString.
    ''' </summary>
    Public Function CompareTo(IDObject as object) as Integer Implements IComparable.CompareTo
        Dim ID as string =IDObject.ToString
        Dim _ID as string = ID.Trim
        if _jpNum.Trim < _ID then return -1
        if _jpNum.Trim > _ID then return 1
        return 0
    End Function

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' For each schema field, the third argument sets rule priority: the required check is 0, the
    ''' regex pattern 1, and the live-code lookup 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules
        dim fl as velvatix.BO.BusinessRules.ClassField 
        For Each fl In velvatix.BO.BusinessRules.ClassSchema(of JOP)._fieldList
            If fl.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fl.FieldName, 0)
            If not String.IsNullOrEmpty(fl.RegexPattern) then  ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fl.FieldName, fl.RegexPattern), 1) 
            ' The lookup rule is added only when CATMAPInfoList lists the field name itself as a
            ' code.
            If CATMAPInfoList.ContainsCode( fl.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fl.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub
    #End Region

    #Region " Factory Methods "

    ''' <summary>
    ''' Builds the object without DataPortal_Create, so JpNum stays empty and rules are not checked
    ''' until something triggers them.
    ''' </summary>
    Public Shared Function BlankJOP() As JOP
        Return New JOP()
    End Function

    Public Shared Function NewJOP(pJpNum As String) As JOP
        ' The key is tested against the table before creation; when a row already exists, a
        ' SecurityException with the formatted NOACCESS resource text is thrown.
        If KeyDuplicated(pJpNum) Then Throw New security.SecurityException( String.Format( SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("JOP")))
        Return DataPortal.Create(Of JOP)(New Criteria(pJpNum))
    End Function

    ''' <summary>
    ''' Trims the id first, e.g. "  A1 " becomes "A1"; NewJOP and GetJOP pass the key through
    ''' untrimmed.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As JOP
        Dim  _ID as string = ID.Trim
        Return NewJOP(_ID)
    End Function

    Public Shared Function GetJOP(pJpNum As String) As JOP
        Return DataPortal.Fetch(Of JOP)(New Criteria(pJpNum))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As JOP
        Dim  _ID as string = ID.Trim
        Return GetJOP(_ID)
    End Function

    ''' <summary>
    ''' Deletes by key directly through DataPortal_Delete without fetching the object first.
    ''' </summary>
    Public Shared Sub DeleteJOP(pJpNum As String)
        Csla.DataPortal.Delete(New Criteria(pJpNum))
    End Sub

    ''' <summary>
    ''' The order matters: a clean object raises NOTDIRTY and an invalid one raises INVALID before
    ''' anything is sent. ApplyEdit commits any open BeginEdit level so the base Save can proceed.
    ''' Callers must keep the returned instance, as CSLA's Save returns a new object.
    ''' </summary>
    Public Overrides Function Save() As JOP
        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("JOP")))
        ApplyEdit
        ' Clears the list cache in the calling process; DataPortal_OnDataPortalInvokeComplete
        ' clears it again on the server side.
        JOPInfoList.InvalidateCache
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Clone copies every field, then the copy receives the trimmed new key and is marked new and
    ''' dirty. Unlike NewJOP, the new key is not checked with KeyDuplicated.
    ''' </summary>
    Public Function CloneJOP(ByVal ID As String) As JOP
        Dim p as JOP = MyBase.Clone()
        Dim _ID as string = ID.Trim
        p._jpNum =_ID
        p.MarkNew
        ' Re-runs all rules so the copy reports broken rules for its new state.
        p.ValidationRules.CheckRules
        p.ApplyEdit()
        Return p
    End Function
	
	''' <summary>
	''' These related lists are looked up by the current JpNum, so on a BlankJOP they are queried
	''' with an empty key.
	''' </summary>
	Public Function GetMyTasks() As JOTInfoList
        Return JOTInfoList.GetJOTInfoListByJobPlanNum(JpNum)
    End Function
    Public Function GetMyLabors() As JPLInfoList
        Return JPLInfoList.GetJPLInfoListByJobPlanNum(JpNum)
    End Function
    Public Function GetMyMaterials() As JPMInfoList
        Return JPMInfoList.GetJPMInfoListByJobPlanNum(JpNum)
    End Function
    Public Function GetMyTools() As JPTInfoList
        Return JPTInfoList.GetJPTInfoListByJobPlanNum(JpNum)
    End Function

    #Region " Data Access "

    ''' <summary>
    ''' Carries the key through the data portal, which is why it must be serializable.
    ''' </summary>
    <Serializable()>
    Private class Criteria
        Public _jpNum As String = String.Empty
        Public Sub New(pJpNum As String)
            _jpNum = pJpNum
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation in the calling process; it only stores the key and checks every rule
    ''' so a new object shows its broken rules at once.
    ''' </summary>
    <RunLocal()>
    Private Sub DataPortal_Create(criteria As Criteria)
        _jpNum = criteria._jpNum
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Rows are matched on both the context code and the key, with null values sent as empty
    ''' strings. When no row matches, MarkOld is skipped and the object keeps its default fields and
    ''' stays new.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As Criteria)
        Using cn = ConnectionManager.GetManager
            Using cm = CreateSqlCommand( cn.Connection)
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBPLAN WHERE DTB=@DTB AND JP_NUM = @JP_NUM"
                cm.Parameters.AddWithValue("@DTB", If(velvatixContext.CurrentBECode(), String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader() )
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld
                    End If
                End Using
            End Using
        End Using
    End Sub 

    Private Sub FetchObject(dr as Csla.Data.SafeDataReader )
        ' TrimEnd removes trailing padding from fixed-width columns, e.g. "PUMP  " becomes "PUMP";
        ' leading spaces are kept.
        _jpNum = dr.GetString("JP_NUM").TrimEnd()
        _Descriptn = dr.GetString("DESCRIPTN").TrimEnd()
        ' The decimal duration and, below, the integer priority and date columns are converted to
        ' strings as they are assigned to the Smart* Text properties.
        _JpDuration.Text = dr.GetDecimal("JP_DURATION")
        _LaborCode = dr.GetString("LABOR_CODE").TrimEnd()
        _Interruptable = dr.GetString("INTERRUPTABLE").TrimEnd()
        _DownTime = dr.GetString("DOWN_TIME").TrimEnd()
        _Supervisor = dr.GetString("SUPERVISOR").TrimEnd()
        _Calendar = dr.GetString("CALENDAR").TrimEnd()
        _Priority.Text = dr.GetInt32("PRIORITY")
        _CrewId = dr.GetString("CREW_ID").TrimEnd()
        _JpExtDesc1 = dr.GetString("JP_EXT_DESC1").TrimEnd()
        _JpExtDesc2 = dr.GetString("JP_EXT_DESC2").TrimEnd()
        _JpExtDesc3 = dr.GetString("JP_EXT_DESC3").TrimEnd()
        _JpValue1 = dr.GetDecimal("JP_VALUE1")
        _JpValue2 = dr.GetDecimal("JP_VALUE2")
        _JpValue3 = dr.GetDecimal("JP_VALUE3")
        _JpExtDate1.Text = dr.GetInt32("JP_EXT_DATE1")
        _JpExtDate2.Text = dr.GetInt32("JP_EXT_DATE2")
        _JpExtDate3.Text = dr.GetInt32("JP_EXT_DATE3")

    End Sub

    ''' <summary>
    ''' Inserts and updates share one stored procedure, so the same parameter set serves both paths.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn = ConnectionManager.GetManager
                Using cm = CreateSqlCommand(cn.Connection)
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "velvatix_EAM_JOP_InsertUpdate"
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parameter names must match the stored procedure's. String fields are trimmed at both ends
    ''' here, whereas FetchObject trims only the end.
    ''' </summary>
    Private Sub AddInsertParameters(cm As SqlCommand)
        cm.Parameters.AddWithValue("@DTB", If(velvatixContext.CurrentBECode(), String.Empty))
        cm.Parameters.AddWithValue("@JP_NUM", _JpNum.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _Descriptn.Trim)
        cm.Parameters.AddWithValue("@JP_DURATION", _JpDuration.DBValue)
        cm.Parameters.AddWithValue("@LABOR_CODE", _LaborCode.Trim)
        cm.Parameters.AddWithValue("@INTERRUPTABLE", _Interruptable.Trim)
        cm.Parameters.AddWithValue("@DOWN_TIME", _DownTime.Trim)
        cm.Parameters.AddWithValue("@SUPERVISOR", _Supervisor.Trim)
        cm.Parameters.AddWithValue("@CALENDAR", _Calendar.Trim)
        cm.Parameters.AddWithValue("@PRIORITY", _Priority.DBValue)
        cm.Parameters.AddWithValue("@CREW_ID", _CrewId.Trim)
        cm.Parameters.AddWithValue("@JP_EXT_DESC1", _JpExtDesc1.Trim)
        cm.Parameters.AddWithValue("@JP_EXT_DESC2", _JpExtDesc2.Trim)
        cm.Parameters.AddWithValue("@JP_EXT_DESC3", _JpExtDesc3.Trim)
        cm.Parameters.AddWithValue("@JP_VALUE1", _JpValue1)
        cm.Parameters.AddWithValue("@JP_VALUE2", _JpValue2)
        cm.Parameters.AddWithValue("@JP_VALUE3", _JpValue3)
        cm.Parameters.AddWithValue("@JP_EXT_DATE1", _JpExtDate1.DBValue)
        cm.Parameters.AddWithValue("@JP_EXT_DATE2", _JpExtDate2.DBValue)
        cm.Parameters.AddWithValue("@JP_EXT_DATE3", _JpExtDate3.DBValue)
     End Sub

    ''' <summary>
    ''' Updates reuse the insert path, which calls the same insert-or-update procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert
    End Sub

    ''' <summary>
    ''' CSLA calls this when a fetched object marked for deletion is saved; it deletes by the
    ''' object's own key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_jpNum))
    End Sub

    ''' <summary>
    ''' When no row matches the context code and key, ExecuteNonQuery affects no rows and no error
    ''' is raised.
    ''' </summary>
    Private Sub DataPortal_Delete(criteria As Criteria)
        Using cn = ConnectionManager.GetManager
            Using cm = CreateSqlCommand(cn.Connection)
                cm.CommandText = "DELETE velvatix_EAM_JOBPLAN WHERE DTB=@DTB AND JP_NUM = @JP_NUM"
                cm.Parameters.AddWithValue("@DTB", If(velvatixContext.CurrentBECode(), String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As Csla.DataPortalEventArgs)
        ' The cache is cleared only when the call runs on the server side of the data portal.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then JOPInfoList.InvalidateCache()
    End Sub
    #End Region
    #End Region

    ''' <summary>
    ''' Answers from the cached JOPInfoList, whereas KeyDuplicated counts rows in the table itself.
    ''' </summary>
    Public shared function Exists(pJpNum as string) as Boolean
        return JOPInfoList.ContainsCode( pJpNum, Nothing)
    End Function

    Public shared function KeyDuplicated(pJpNum as string) as Boolean
        ' XElement joins its text parts, and Value returns the resulting SQL string. Single quotes
        ' in the key are doubled, so O'Neil becomes O''Neil. Any count above zero means the key is
        ' taken.
        return (SQLCommander.GetScalarInteger( new XElement("SqlText","SELECT COUNT(*) FROM velvatix_EAM_JOBPLAN WHERE DTB='", velvatixContext.CurrentBECode(), "' AND JP_NUM = '", If(pJpNum, String.Empty).Replace("'", "''") ,"'").Value.Trim, "" ) > 0)
    End Function

#region " Partial Class Implementations "
    ''' <summary>
    ''' Interface entry point for cloning; delegates to CloneJOP, which trims the new id.
    ''' </summary>
    Public Function CloneBO(newId As string) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneJOP(newId)
    End Function

    Public Function getBO1(id As String) As Object
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' The interface method is private and reaches the public GetBO through getBO1, so the id is
    ''' trimmed before fetching.
    ''' </summary>
    Private Function IGenPartObject_GetBO(id As String) As Object Implements Helper.IGenPartObject.GetBO
        return getBO1(id)
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return [Helper].Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(JOP).ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(JOP).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the whole JOPInfoList rather than one object.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return JOPInfoList.GetJOPInfoList
    End Function
#end region

End Class
End Namespace
