' Represents one workflow task row as a CSLA editable business object, stored in a table whose
' name is the prefix velvatix_WF_TSK plus the current business-entity code. The factory methods
' route through DataPortal to the DataPortal_Create, Fetch, Insert, Update and Delete handlers.
' Fetch fills fields through FetchObject, and Insert and Update build their parameters through
' shared helper subs. The entity code is captured in _DTB when the object is constructed, and the
' shared _isIdentity flag, set only by CheckTableIsIdentity, decides how a new TASK_ID is
' obtained. The workflow helpers at the end query earlier tasks of the same workflow item, check
' release conditions, and approve and route the task through its step definition.
#Region " Imports... "
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.WF
Imports System.Windows.Forms
Imports velvatix.Helper.StrUtilities.ExplodeOptions
Imports EK.Drawing.Blueprint
Imports EK.Drawing.Blueprint.Objects
Imports System.Xml.Linq
#End Region

Namespace WF

<Serializable()> _
Public Class WFT
    Inherits BusinessBase(Of WFT)
    Implements IGenPartObject, IComparable

#Region " Deprecated Methods "
    ''' <summary>
    ''' Asks SQL Server whether the current entity's task table has an identity column and caches a
    ''' positive answer in the shared _isIdentity flag. The flag is shared by every entity code, so
    ''' once any table reports identity the check is skipped for all of them. A 0 result leaves the
    ''' flag False, so the next call queries again. It does nothing when no entity code is set.
    ''' </summary>
    Public Shared Sub CheckTableIsIdentity()
        If _isIdentity Then Exit Sub
        Dim la_Bcode As String = Context.velvatixContext.CurrentBECode
        If String.IsNullOrEmpty(la_Bcode) Then Exit Sub
        ' The XElement concatenates its text nodes, so Value yields the joined SQL. For entity
        ' code "AB" it becomes SELECT OBJECTPROPERTY(object_id('velvatix_WF_TSKAB'),
        ' 'TableHasIdentity').
        Dim lo_script As New XElement("Script")
        lo_script.Add("SELECT OBJECTPROPERTY(object_id('velvatix_WF_TSK")
        lo_script.Add(la_Bcode)
        lo_script.Add("'), 'TableHasIdentity')")


        Dim ls_sql As String = lo_script.Value.Trim
        Dim li_identity As Integer = SQLCommander.GetScalarInteger(ls_sql, String.Empty)
        ' Only a scalar of exactly 1 turns the flag on. Any other result leaves insert on the
        ' code-generated key path.
        If li_identity = 1 Then
            _isIdentity = True
        End If
    End Sub
    ''' <summary>
    ''' Read by DataPortal_Insert and AddInsertParameters. While False, new keys are computed as
    ''' MAX(TASK_ID)+1 and passed in, and when True the key comes back from the stored procedure as
    ''' an output parameter.
    ''' </summary>
    Private Shared _isIdentity As Boolean
#End Region

#Region " Business Properties and Methods "

    '[TASK_ID                      ] [int]                   NOT NULL ,
    '[WORKFLOW_ITEM                ] [int]                   NOT NULL ,
    '[TASK_DATE                    ] [int]                       NULL ,
    '[DUE_DATE                     ] [int]                       NULL ,
    '[DESCRIPTN                    ] [varchar] (  50)            NULL ,
    '[ASSIGNED_TO                  ] [varchar] (  15)            NULL ,
    '[WF_CODE                      ] [varchar] (  15)            NULL ,
    '[WF_STEP                      ] [varchar] (  15)            NULL ,
    '[TASK_STATUS                  ] [varchar] (  15)            NULL ,
    '[PROCESSED_BY                 ] [varchar] (  15)            NULL ,
    '[PROCESSED_DATE               ] [int]                       NULL ,
    '[NOTES                        ] [varchar] ( 100)            NULL ,
    '[EXT_DATE1                    ] [int]                       NULL ,
    '[EXT_DATE2                    ] [int]                       NULL ,
    '[EXT_DATE3                    ] [int]                       NULL ,
    '[EXT_DATE4                    ] [int]                       NULL ,
    '[ENTRY_TIME                   ] [int]                       NULL ,
    '[PROCESSED_TIME               ] [int]                       NULL ,
    '[TAGS                         ] [varchar] ( 100)            NULL ,
    '[IMPORTANT                    ] [varchar] (  15)            NULL ,


    Private _DTB As String = String.Empty

    Public _onBehaflOf As String = String.Empty

    ''' <summary>
    ''' Marks TaskId as the primary key and as not an identity column for data-binding consumers.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property TaskId() As Int32
        Get
            Return _taskId
        End Get
    End Property
    Private _taskId As Int32


    Public ReadOnly Property WorkflowItem() As Int32
        Get
            Return _workflowItem
        End Get
    End Property
    ''' <summary>
    ''' Friend, so other code in the assembly can set the workflow item directly. Within this class
    ''' it is only filled from the reader.
    ''' </summary>
    Friend _workflowItem As Int32


    ''' <summary>
    ''' Lazily loaded by GetWorkflowForm and excluded from serialization, so after a DataPortal
    ''' round trip it is reloaded on first use. Save clears it on this instance so the next call
    ''' reads it again.
    ''' </summary>
    <NonSerialized()> Private _workflowForm As PFD = Nothing
    Public Function GetWorkflowForm() As PFD
        If _workflowForm Is Nothing Then
            _workflowForm = PFD.GetPFD(_workflowItem)
        End If
        Return _workflowForm
    End Function
    ''' <summary>
    ''' Unlike GetWorkflowForm, nothing is cached here. Each call goes back to PFDInfoList.
    ''' </summary>
    Public Function GetWorkflowFormInfo() As PFDInfo
        Return PFDInfoList.GetPFDInfo(_workflowItem)
    End Function


    ''' <summary>
    ''' Exposes the SmartDate as yyyy-MM-dd text. The setter hands the raw string to SmartDate.Text
    ''' for parsing, turns Nothing into an empty string, and raises PropertyHasChanged only when
    ''' SmartDate.Equals reports a difference. CanWriteProperty with True throws when the user may
    ''' not write the property.
    ''' </summary>
    Public Property TaskDate() As String
        Get
            Return _taskDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaskDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _taskDate.Equals(value) Then
                _taskDate.Text = value
                PropertyHasChanged("TaskDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the date in the helper SmartDate type. It is loaded from an int column in FetchObject
    ''' and written back through DBValue.
    ''' </summary>
    Private _taskDate As New velvatix.Helper.SmartDate


    Public Property DueDate() As String
        Get
            Return _dueDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DueDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _dueDate.Equals(value) Then
                _dueDate.Text = value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property
    Private _dueDate As New velvatix.Helper.SmartDate


    ''' <summary>
    ''' All string setters follow the same pattern: Nothing becomes an empty string, and the object
    ''' is only marked dirty on a real change. Assigning the current value therefore leaves IsDirty
    ''' unchanged, and Save would then throw NOTDIRTY.
    ''' </summary>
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
    Private _descriptn As String = String.Empty


    Public Property AssignedTo() As String
        Get
            Return _assignedTo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssignedTo", True)
            If value Is Nothing Then value = String.Empty
            If Not _assignedTo.Equals(value) Then
                _assignedTo = value
                PropertyHasChanged("AssignedTo")
            End If
        End Set
    End Property
    Private _assignedTo As String = String.Empty


    ''' <summary>
    ''' WfCode also carries the WHDInfoList.ContainsCode rule added in AddSharedCommonRules, so an
    ''' unknown workflow code makes the object invalid.
    ''' </summary>
    Public Property WfCode() As String
        Get
            Return _wfCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WfCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _wfCode.Equals(value) Then
                _wfCode = value
                PropertyHasChanged("WfCode")
            End If
        End Set
    End Property
    Private _wfCode As String = String.Empty


    Public Property WfStep() As String
        Get
            Return _wfStep
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WfStep", True)
            If value Is Nothing Then value = String.Empty
            If Not _wfStep.Equals(value) Then
                _wfStep = value
                PropertyHasChanged("WfStep")
            End If
        End Set
    End Property
    Private _wfStep As String = String.Empty
    ''' <summary>
    ''' Resolves the step definition for the pair (WfCode, WfStep). RouteMe and IsReadyForApproval
    ''' both depend on this returning the current step's routing and release rules.
    ''' </summary>
    Public Function GetWfStepInfo() As WDTInfo
        Dim li_temp As WDTInfoList = WDTInfoList.GetWDTInfoListByWHD(_wfCode)
        Return WDTInfoList.GetWDTInfo(_wfCode, _wfStep)
    End Function


    Public Property TaskStatus() As String
        Get
            Return _taskStatus
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaskStatus", True)
            If value Is Nothing Then value = String.Empty
            If Not _taskStatus.Equals(value) Then
                _taskStatus = value
                PropertyHasChanged("TaskStatus")
            End If
        End Set
    End Property
    Private _taskStatus As String = String.Empty


    Public Property ProcessedBy() As String
        Get
            Return _processedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProcessedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _processedBy.Equals(value) Then
                _processedBy = value
                PropertyHasChanged("ProcessedBy")
            End If
        End Set
    End Property
    Private _processedBy As String = String.Empty


    Public Property ProcessedDate() As String
        Get
            Return _processedDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProcessedDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _processedDate.Equals(value) Then
                _processedDate.Text = value
                PropertyHasChanged("ProcessedDate")
            End If
        End Set
    End Property
    Private _processedDate As New velvatix.Helper.SmartDate


    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property
    Private _notes As String = String.Empty


    ''' <summary>
    ''' Unlike TaskDate, DueDate and ProcessedDate, the four extension dates return SmartDate.Text
    ''' unformatted, so their display follows whatever text SmartDate holds.
    ''' </summary>
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate1.Equals(value) Then
                _extDate1.Text = value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property
    Private _extDate1 As New velvatix.Helper.SmartDate


    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate2.Equals(value) Then
                _extDate2.Text = value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property
    Private _extDate2 As New velvatix.Helper.SmartDate


    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate3.Equals(value) Then
                _extDate3.Text = value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property
    Private _extDate3 As New velvatix.Helper.SmartDate


    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate4.Equals(value) Then
                _extDate4.Text = value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property
    Private _extDate4 As New velvatix.Helper.SmartDate


    ''' <summary>
    ''' Read-only: it is filled from the reader on fetch. Insert sends the current clock time
    ''' instead, and update resends this stored value unchanged.
    ''' </summary>
    Public ReadOnly Property EntryTime() As Int32
        Get
            Return _entryTime
        End Get
    End Property
    Private _entryTime As Int32


    ''' <summary>
    ''' Set only from the reader. Update_Status writes PROCESSED_TIME directly in SQL, so a loaded
    ''' object sees a new value only after it is fetched again.
    ''' </summary>
    Public ReadOnly Property ProcessedTime() As Int32
        Get
            Return _processedTime
        End Get
    End Property
    Private _processedTime As Int32


    ''' <summary>
    ''' Tags, Important, FromEmp and WloId skip the CanWriteProperty check that the earlier setters
    ''' make, so they are writable without an authorization check.
    ''' </summary>
    Public Property Tags() As String
        Get
            Return _tags
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _tags.Equals(value) Then
                _tags = value
                PropertyHasChanged("Tags")
            End If
        End Set
    End Property
    Private _tags As String = String.Empty


    Public Property Important() As String
        Get
            Return _important
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _important.Equals(value) Then
                _important = value
                PropertyHasChanged("Important")
            End If
        End Set
    End Property
    Private _important As String = String.Empty

    ''' <summary>
    ''' GetOriginator reads this column from the earliest earlier task of the same workflow item.
    ''' </summary>
    Public Property FromEmp() As String
        Get
            Return _fromEmp
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _fromEmp.Equals(value) Then
                _fromEmp = value
                PropertyHasChanged("FromEmp")
            End If
        End Set
    End Property
    Private _fromEmp As String = String.Empty

    ''' <summary>
    ''' GetPrecedentWfLocs collects this column from earlier tasks on other steps.
    ''' </summary>
    Public Property WloId() As String
        Get
            Return _wloId
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _wloId.Equals(value) Then
                _wloId = value
                PropertyHasChanged("WloId")
            End If
        End Set
    End Property
    Private _wloId As String = String.Empty

#End Region

#Region " Csla Id Value / CompareTo IGenPartObject implementation "

    ''' <summary>
    ''' CSLA uses this id for object identity and equality, so two instances with the same TASK_ID
    ''' compare as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _taskId

    End Function


    ''' <summary>
    ''' Parses the argument's string form as an integer, so a number, a numeric string or another
    ''' WFT (whose CSLA ToString is its id) can be compared. For example, task 7 against "12 "
    ''' returns -1. A Nothing argument fails on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim lsKey As String = IDObject.ToString
        Dim liKey As Integer = lsKey.Trim.ToInteger

        If _taskId < liKey Then Return -1
        If _taskId > liKey Then Return 1
        Return 0
    End Function


#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Priority 1 places the workflow-code lookup after the priority-0 required checks.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf WHDInfoList.ContainsCode, "WfCode", 1)

    End Sub
    ''' <summary>
    ''' Builds the rules from the schema for WFT. A required field gets StringRequired at priority
    ''' 0, a regex pattern gets RegExMatch at priority 1, and a field mapped to a lookup category
    ''' gets LKUInfoList.ContainsLiveCode at priority 2. CSLA runs the lower priorities first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each cf As velvatix.BO.BusinessRules.ClassField In BusinessRules.ClassSchema(Of WFT)._fieldList
            If cf.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, cf.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            End If
            Dim lo_map As CATMAPInfo = Nothing
            ' ContainsCode fills lo_map through its ByRef argument, but only the Boolean result
            ' decides whether the lookup rule is attached.
            If CATMAPInfoList.ContainsCode(cf, lo_map) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
            End If

        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Captures the entity code once at construction. Fetch, insert, update and delete all use this
    ''' _DTB. KeyDuplicated, Update_Status and the workflow queries read the context code at call
    ''' time instead, so the two can differ if the context changes after creation.
    ''' </summary>
    Private Sub New() ' require use of factory methods
        _DTB = Context.velvatixContext.CurrentBECode

    End Sub

    ''' <summary>
    ''' Bypasses DataPortal_Create, so the task id stays 0 and no validation rules have been checked
    ''' yet.
    ''' </summary>
    Public Shared Function BlankWFT() As WFT
        Return New WFT()
    End Function

    ''' <summary>
    ''' Refuses an id that already has a row, throwing a SecurityException built from the NOACCESS
    ''' resource text. Otherwise it creates the object locally with that id.
    ''' </summary>
    Public Shared Function NewWFT(ByVal pTaskId As Int32) As WFT
        If KeyDuplicated(pTaskId) Then Throw New _
             System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WFT")))
        Return DataPortal.Create(Of WFT)(New Criteria(pTaskId))
    End Function
    ''' <summary>
    ''' CType trims and converts, so "  42 " yields task 42, while a non-numeric string throws a
    ''' cast exception before any database access.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As WFT
        Dim lo_ID As Int32 = CType(ID.Trim, Int32)
        Return NewWFT(lo_ID)
    End Function

    ''' <summary>
    ''' When no row matches, FetchObject leaves every field at its default, so the caller receives
    ''' an object with TaskId 0 rather than Nothing.
    ''' </summary>
    Public Shared Function GetWFT(ByVal pTaskId As Int32) As WFT
        Return DataPortal.Fetch(Of WFT)(New Criteria(pTaskId))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As WFT
        Dim lo_ID As Int32 = CType(ID.Trim, Int32)
        Return GetWFT(lo_ID)
    End Function
    Public Shared Sub DeleteWFT(ByVal pTaskId As Int32)
        DataPortal.Delete(New Criteria(pTaskId))
    End Sub

    ''' <summary>
    ''' Checks dirtiness first, then validity, raising different resource messages for each.
    ''' ApplyEdit brings the edit level to zero, which CSLA requires before a save. The list cache
    ''' is then invalidated, and the cached form is cleared on this instance. Callers should
    ''' continue with the returned object.
    ''' </summary>
    Public Overrides Function Save() As WFT
        If Not IsDirty Then Throw New _
                 ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WFT")))
        End If


        Dim lbisNew As Boolean = IsNew
        ApplyEdit()
        Dim obj As WFT = MyBase.Save()
        WFTInfoList.InvalidateCache()
        '------ Cache Problem ------
        _workflowForm = Nothing
        Return obj

    End Function

    ''' <summary>
    ''' Clones the object, gives the clone the new id, and marks it new so its next save inserts
    ''' rather than updates, then re-runs the rules. While _isIdentity is False, DataPortal_Insert
    ''' replaces this id with MAX(TASK_ID)+1.
    ''' </summary>
    Public Function CloneWFT(ByVal ID As String) As WFT
        Dim clon As WFT
        clon = MyBase.Clone()
        Dim li_objID As Integer = CType(ID.Trim, Int32)
        clon._taskId = li_objID
        clon.MarkNew()
        clon.ApplyEdit()
        clon.ValidationRules.CheckRules()
        Return clon
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the key and optional complete SQL. When _sqlText is set, the fetch runs it as given
    ''' and ignores _taskId, which is why the workflow queries pass Criteria(0).
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _taskId As Int32
        Public _sqlText As String = String.Empty

        Public Sub New(ByVal pTaskId As Int32)
            _taskId = pTaskId

        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client with no database call. Only the id is set, and rules
    ''' are checked at once so required-field errors appear immediately.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _taskId = criteria._taskId
        '---- From RunLocal decoration, the fields are configured with their default values

        '-----
        ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Opens a managed connection and runs either the supplied SQL or the default key lookup. Only
    ''' the first returned row is loaded, so ordered custom queries pick their top row.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                If Not String.IsNullOrEmpty(criteria._sqlText) Then
                    cm.CommandText = criteria._sqlText
                Else
                    ' For _DTB "AB" and id 5 this yields SELECT * FROM velvatix_WF_TSKAB  WHERE
                    ' TASK_ID = 5.
                    cm.CommandText = New XElement("SqlText",
                                                  "SELECT * FROM velvatix_WF_TSK", _DTB,
                                                  "  WHERE TASK_ID = ", criteria._taskId
                                                  ).Value.Trim
                End If
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    FetchObject(dr)
                End Using

            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Copies one row into the fields. If no row is read, nothing changes. TrimEnd drops trailing
    ''' padding from char columns. The int date columns are assigned into SmartDate.Text, and CSLA's
    ''' SafeDataReader gives 0 or an empty string for database nulls.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        '---- No need for Child objects. No child/parent/list pattern


        If dr.Read() Then
            _taskId = dr.GetInt32("TASK_ID")
            _workflowItem = dr.GetInt32("WORKFLOW_ITEM")
            _taskDate.Text = dr.GetInt32("TASK_DATE")
            _dueDate.Text = dr.GetInt32("DUE_DATE")
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _assignedTo = dr.GetString("ASSIGNED_TO").TrimEnd
            _wfCode = dr.GetString("WF_CODE").TrimEnd
            _wfStep = dr.GetString("WF_STEP").TrimEnd
            ' FROM_EMP and WLO_ID are read by name, so the table must have both columns for the
            ' fetch to succeed.
            _fromEmp = dr.GetString("FROM_EMP").TrimEnd
            _wloId = dr.GetString("WLO_ID").TrimEnd
            _taskStatus = dr.GetString("TASK_STATUS").TrimEnd
            _processedBy = dr.GetString("PROCESSED_BY").TrimEnd
            _processedDate.Text = dr.GetInt32("PROCESSED_DATE")
            _notes = dr.GetString("NOTES").TrimEnd
            _extDate1.Text = dr.GetInt32("EXT_DATE1")
            _extDate2.Text = dr.GetInt32("EXT_DATE2")
            _extDate3.Text = dr.GetInt32("EXT_DATE3")
            _extDate4.Text = dr.GetInt32("EXT_DATE4")
            _entryTime = dr.GetInt32("ENTRY_TIME")
            _processedTime = dr.GetInt32("PROCESSED_TIME")
            _tags = dr.GetString("TAGS").TrimEnd
            _important = dr.GetString("IMPORTANT").TrimEnd

        End If
    End Sub


    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            '---- If the table doesn't have an Identity attribute, the line below must be placed inside "if block".
            '     In this situation the Id field is assigned to the new BO by code.
            If Not _isIdentity Then

                ' The next id is taken on the same connection just before the insert command is
                ' built.
                _taskId = GetNextID(cn.Connection)
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = New XElement("Script", "velvatix_WFT2", _DTB, "_InsertUpdate")
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()

                End Using

            Else
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = String.Format("velvatix_WFT{0}_Insert", _DTB)
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()

                        ' The output parameter is only populated after ExecuteNonQuery, so this
                        ' read must follow execution.
                        _taskId = CType(.Parameters("@TASK_ID").Value, Int32)

                    End With
                End Using
            End If

        End Using
    End Sub
    ''' <summary>
    ''' Returns one more than the highest TASK_ID in the entity table. An empty table gives NULL,
    ''' which DNz turns into 0, so the first id is 1. If the maximum is 41, the result is 42.
    ''' </summary>
    Private Function GetNextID(ByVal cn As SqlConnection) As Int32
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandText = New XElement("Script", "SELECT MAX(TASK_ID) FROM velvatix_WF_TSK", _DTB).Value.Trim
            Return (StrUtilities.DNz(cm.ExecuteScalar, 0)).ToInteger + 1
        End Using

    End Function
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        '---- fix Identity field before executing command 
        If _isIdentity Then
            cm.Parameters.AddWithValue("@TASK_ID", _taskId).Direction = ParameterDirection.Output
        Else
            cm.Parameters.AddWithValue("@TASK_ID", _taskId)
        End If
        AddInsertUpdateParameters(cm)
        cm.Parameters.AddWithValue("@ENTRY_TIME", String.Format("{0:HHmmss}", DateAndTime.Now))
    End Sub

    ''' <summary>
    ''' Update resends the stored ENTRY_TIME, so an edit never changes the original entry time.
    ''' </summary>
    Private Sub AddUpdateParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@TASK_ID", _taskId)
        AddInsertUpdateParameters(cm)

        cm.Parameters.AddWithValue("@ENTRY_TIME", _entryTime)

    End Sub
    ''' <summary>
    ''' Parameters shared by insert and update. Most strings are trimmed, but Tags and Important are
    ''' sent as they are. Dates go through SmartDate.DBValue to match the int columns.
    ''' </summary>
    Private Sub AddInsertUpdateParameters(ByVal cm As SqlCommand)
        With cm
            .Parameters.AddWithValue("@WORKFLOW_ITEM", _workflowItem)
            .Parameters.AddWithValue("@TASK_DATE", _taskDate.DBValue)
            .Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
            .Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            .Parameters.AddWithValue("@ASSIGNED_TO", _assignedTo.Trim)
            .Parameters.AddWithValue("@WF_CODE", _wfCode.Trim)
            .Parameters.AddWithValue("@WF_STEP", _wfStep.Trim)
            .Parameters.AddWithValue("@FROM_EMP", _fromEmp.Trim)
            .Parameters.AddWithValue("@WLO_ID", _wloId.Trim)

            .Parameters.AddWithValue("@TASK_STATUS", _taskStatus.Trim)
            .Parameters.AddWithValue("@PROCESSED_BY", _processedBy.Trim)
            .Parameters.AddWithValue("@PROCESSED_DATE", _processedDate.DBValue)
            .Parameters.AddWithValue("@NOTES", _notes.Trim)
            .Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
            .Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
            .Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
            .Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
            .Parameters.AddWithValue("@PROCESSED_TIME", _processedTime)
            .Parameters.AddWithValue("@TAGS", _tags)
            .Parameters.AddWithValue("@IMPORTANT", _important)

        End With
    End Sub
    ''' <summary>
    ''' Saves changes through the entity-specific _Update procedure. For _DTB "AB" the name is
    ''' velvatix_WFTAB_Update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand()

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = New XElement("Script", "velvatix_WFT", _DTB, "_Update")
                AddUpdateParameters(cm)


                cm.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes using this object's current id through the criteria-based handler.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_taskId))
    End Sub
    ''' <summary>
    ''' Issues a direct DELETE by key. If no row matches, nothing is removed and no error is raised.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandText = New XElement("SqlText",
                                              "DELETE velvatix_WF_TSK", _DTB,
                                              "  WHERE TASK_ID = ", criteria._taskId
                                              ).Value.Trim
                cm.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs after every DataPortal operation, fetches included, but clears the WFTInfoList cache
    ''' only when executing on the server side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            WFTInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Exists, Factory Methods  "

    ''' <summary>
    ''' Converts the string key with ToInteger and reports whether a row with that key exists.
    ''' </summary>
    Public Shared Function Exists(ByVal pTaskId As String) As Boolean
        Return KeyDuplicated(pTaskId.ToInteger)
    End Function

    ''' <summary>
    ''' Counts rows with this key in the table for the current context's entity code, which NewWFT
    ''' and Approve use as an existence test.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pTaskId As Int32) As Boolean
        Dim lo_script As New XElement("SqlText")
        lo_script.Add("SELECT COUNT(*) FROM velvatix_WF_TSK")
        lo_script.Add(Context.velvatixContext.CurrentBECode)
        lo_script.Add(" WHERE TASK_ID = ")
        lo_script.Add(pTaskId)
        Dim ls_sql As String = lo_script.Value.Trim

        Return SQLCommander.GetScalarInteger(ls_sql, String.Empty) > 0
    End Function
    ''' <summary>
    ''' The IGenPartObject members let generic code clone, load, list and name this object type
    ''' without knowing WFT directly.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneWFT(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(WFT).ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        ' Returns the Leaf of the full type name, as opposed to the full name returned by
        ' myFullName.
        Return GetType(WFT).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        ' Returns the cached info list that Save and DataPortal_OnDataPortalInvokeComplete
        ' invalidate.
        Return WFTInfoList.GetWFTInfoList
    End Function
#End Region


#Region " Selection of ALL Tasks of this workflow item"
#End Region
    ''' <summary>
    ''' Loads the earliest task of the same workflow item with a smaller TASK_ID, since NOT TASK_ID
    ''' &gt;= n means TASK_ID &lt; n and the order is ascending. With tasks 3, 7 and 9 and current
    ''' task 9, it returns task 3. If there is none, the result has TaskId 0.
    ''' </summary>
    Public Function GetFirstInitialTask() As WFT
        Dim lo_script As New XElement("Script")
        lo_script.Add("SELECT * FROM velvatix_WF_TSK")
        lo_script.Add(Context.velvatixContext.CurrentBECode)
        lo_script.Add(" WHERE WORKFLOW_ITEM=")
        lo_script.Add(_workflowItem)
        lo_script.Add(" AND NOT TASK_ID >= ")
        lo_script.Add(_taskId)
        lo_script.Add(" ORDER BY TASK_ID ASC ")
        Dim ls_sql As String = lo_script.Value.Trim()

        Dim lo_WFT As WFT
        Dim lo_crit As New WFT.Criteria(0)
        lo_crit._sqlText = ls_sql
        lo_WFT = DataPortal.Fetch(Of WFT)(lo_crit)

        Return lo_WFT
    End Function

    ''' <summary>
    ''' Writes status, notes, processed date, processed time and processor straight to the row
    ''' without loading the object. Status and notes are fitted to 15 and 100 characters, and quotes
    ''' are doubled. The processor defaults to the current employee code when pOnBehalf is empty.
    ''' The WHERE clause skips rows already holding that status, so repeating a call keeps the first
    ''' processing stamp.
    ''' </summary>
    Public Shared Sub Update_Status(ByVal pTaskId As Int32, ByVal pStatus As String, ByVal pNotes As String, Optional ByVal pOnBehalf As String = "")
        pStatus = StrUtilities.FitRight(pStatus, 15).Trim
        pNotes = StrUtilities.FitRight(pNotes, 100).Trim
        Dim ls_onBehalfOf As String = StrUtilities.Nz(pOnBehalf, Context.velvatixContext.EmplCode)
        Dim ls_script As String = New XElement("Script",
                                               "UPDATE velvatix_WF_TSK", Context.velvatixContext.CurrentBECode, " ", vbLf,
                                               "        SET TASK_STATUS='", pStatus.Replace("'", "''"), "', ",
                                               "PROCESSED_DATE=", Today.ToSunDate, ", ",
                                               "PROCESSED_BY='", ls_onBehalfOf.Replace("'", "''"), "',",
                                               "NOTES='", pNotes.Replace("'", "''"), "', ",
                                               "PROCESSED_TIME=", String.Format("{0:HHmmss}", Now), vbLf,
                                               "        WHERE TASK_ID=", pTaskId, " AND NOT TASK_STATUS='", pStatus.Replace("'", "''"), "'"
                                               ).Value.Trim
        SQLCommander.RunInsertUpdate(ls_script)


    End Sub

    ''' <summary>
    ''' Finds the most recent earlier task of the same workflow item that is on a different step and
    ''' not rejected. For current task 9 on step B, with task 8 on step B, task 7 on step A
    ''' (rejected) and task 5 on step A, it returns task 5.
    ''' </summary>
    Public Function GetPrecedentWfStep() As WFT
        Dim lo_script As New XElement("Script")
        lo_script.Add("SELECT * FROM velvatix_WF_TSK")
        lo_script.Add(Context.velvatixContext.CurrentBECode)
        lo_script.Add(" WHERE NOT TASK_STATUS='REJECT' AND NOT WF_STEP='")
        lo_script.Add(_wfStep.Replace("'", "''"))
        lo_script.Add("' AND WORKFLOW_ITEM=")
        lo_script.Add(_workflowItem)
        lo_script.Add(" AND NOT TASK_ID >= ")
        lo_script.Add(_taskId)
        lo_script.Add(" ORDER BY TASK_ID DESC ")
        Dim ls_sql As String = lo_script.Value.Trim

        Dim lo_WFT As WFT
        Dim lo_crit As New WFT.Criteria(0)
        lo_crit._sqlText = ls_sql
        lo_WFT = DataPortal.Fetch(Of WFT)(lo_crit)

        Return lo_WFT
    End Function

    ''' <summary>
    ''' Uses the same filter as GetPrecedentWfStep but returns every matching WLO_ID, newest first,
    ''' with nulls turned into empty strings.
    ''' </summary>
    Public Function GetPrecedentWfLocs() As List(Of String)
        Dim lo_script As New XElement("Script")
        lo_script.Add("SELECT WLO_ID FROM velvatix_WF_TSK")
        lo_script.Add(Context.velvatixContext.CurrentBECode)
        lo_script.Add(" WHERE NOT TASK_STATUS='REJECT' AND NOT WF_STEP='")
        lo_script.Add(_wfStep.Replace("'", "''"))
        lo_script.Add("' AND WORKFLOW_ITEM=")
        lo_script.Add(_workflowItem)
        lo_script.Add(" AND NOT TASK_ID >= ")
        lo_script.Add(_taskId)
        lo_script.Add(" ORDER BY TASK_ID DESC ")
        Dim ls_sql As String = lo_script.Value.Trim
        Dim lo_dt As DataTable = SQLCommander.Extract(ls_sql)
        Dim lo_list As New List(Of String)

        For Each dr As DataRow In lo_dt.Rows
            lo_list.Add(StrUtilities.DNz(dr(0), String.Empty))
        Next
        Return lo_list

    End Function

    ''' <summary>
    ''' Returns FROM_EMP of the earliest earlier task of the same workflow item. For the first task
    ''' of an item there is no earlier row to read.
    ''' </summary>
    Public Function GetOriginator() As String
        Dim lo_script As New XElement("Script")
        lo_script.Add("SELECT FROM_EMP FROM velvatix_WF_TSK")
        lo_script.Add(Context.velvatixContext.CurrentBECode)
        lo_script.Add(" WHERE WORKFLOW_ITEM=")
        lo_script.Add(_workflowItem)
        lo_script.Add(" AND NOT TASK_ID >= ")
        lo_script.Add(_taskId)
        lo_script.Add(" ORDER BY TASK_ID ASC ")
        Dim ls_sql As String = lo_script.Value.Trim
        Return SQLCommander.GetScalarString(ls_sql)
    End Function

#Region " Utility Properties "
    ''' <summary>
    ''' The patterns have no anchors, so any status containing one of the words matches. For
    ''' example, RELEASED and REJECTED both count as done.
    ''' </summary>
    Public ReadOnly Property IsDone As Boolean
        Get
            Return _taskStatus.MatchesRegExp("DONE|APPROVED|REJECT|RELEASE", True)
        End Get
    End Property

    Public ReadOnly Property IsApproved As Boolean
        Get
            Return _taskStatus.MatchesRegExp("APPROVED|RELEASED?", True)
        End Get
    End Property
    Public ReadOnly Property IsRejected As Boolean
        Get
            Return _taskStatus.MatchesRegExp("REJECT", True)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Routing is delegated to the current step definition, which receives this task and the
    ''' approval decision.
    ''' </summary>
    Public Sub RouteMe(ByVal IsApproved As Boolean)
        GetWfStepInfo.RouteTask(Me, IsApproved)
    End Sub

    ''' <summary>
    ''' Evaluates the step's release conditions 1 to 5 in order and skips empty ones. It stops at
    ''' the first failing condition and appends only that condition's message to warnings. Because
    ''' warnings is ByRef and is appended to, the caller's earlier text is kept.
    ''' </summary>
    Public Function IsReadyForApproval(ByRef warnings As String) As Boolean
        Dim lo_step As WDTInfo = GetWfStepInfo()
        Dim lo_bo As WFT = Me
        If Not String.IsNullOrEmpty(lo_step.ReleaseCondition1) Then
            If Not WDEInfoList.GetWDEInfo(lo_step.ReleaseCondition1).Evaluate(lo_bo) Then
                warnings &= lo_step.Message1 & Environment.NewLine
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(lo_step.ReleaseCondition2) Then
            If Not WDEInfoList.GetWDEInfo(lo_step.ReleaseCondition2).Evaluate(lo_bo) Then
                warnings &= lo_step.Message2 & Environment.NewLine
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(lo_step.ReleaseCondition3) Then
            If Not WDEInfoList.GetWDEInfo(lo_step.ReleaseCondition3).Evaluate(lo_bo) Then
                warnings &= lo_step.Message3 & Environment.NewLine
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(lo_step.ReleaseCondition4) Then
            If Not WDEInfoList.GetWDEInfo(lo_step.ReleaseCondition4).Evaluate(lo_bo) Then
                warnings &= lo_step.Message4 & Environment.NewLine
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(lo_step.ReleaseCondition5) Then
            If Not WDEInfoList.GetWDEInfo(lo_step.ReleaseCondition5).Evaluate(lo_bo) Then
                warnings &= lo_step.Message5 & Environment.NewLine
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stops through BusinessRuleStop if the task is already done. It acts only when the row
    ''' exists: it sets notes and processor, routes as approved while the old status is still in
    ''' place, then marks the task RELEASE. The status is written directly with Update_Status rather
    ''' than Save, and the workflow form's status is updated with the current step.
    ''' </summary>
    Public Sub Approve(ByVal pNotes As String)
        _notes = pNotes
        If IsDone Then
            ExceptionThower.BusinessRuleStop("Workflow Task has been processed already")
            Exit Sub
        End If


        If TaskId > 0 AndAlso KeyDuplicated(TaskId) Then
            With Me
                .Notes = pNotes
                .ProcessedBy = velvatix.Helper.Context.velvatixContext.EmplCode
                .RouteMe(True)
            End With
            ' Set after RouteMe so that routing sees the previous status. From here on, IsDone is
            ' True for this instance.
            _taskStatus = "RELEASE"

            Update_Status(_taskId, _taskStatus, pNotes)
            PFDInfo.Update_Status(_workflowItem, WfStep)
        End If
    End Sub


End Class

End Namespace
