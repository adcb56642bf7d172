Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports velvatix.BO.DataAccess

''' <summary>
''' Editable business object for one action button of a designed form, keyed by PBF_CODE and
''' ACTION_CODE within the database code held in _DTB. Its ID string has the form
''' "pbfCode:actionCode".
''' </summary>
<Serializable()> _
Public Class PFA
    Inherits BusinessBase(Of PFA)
    Implements velvatix.Helper.IGenPartObject, IComparable

#Region " Business Properties and Methods "

    '     Declare control VARIABLES with default values 
    Private _DTB As String = String.Empty
    Private _pbfCode As String = String.Empty
    Private _actionCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _buttonName As String = String.Empty
    Private _visibleIn As String = String.Empty
    Private _buttonCmd As String = String.Empty
    Private _suspend As String = String.Empty
    Private Shared _lockObj As New Object
    Private _permissionId As String = String.Empty
    Private _dag As String = String.Empty
    Private _img As String = String.Empty
    Private _flag1 As String = String.Empty
    Private _flag2 As String = String.Empty
    Private _flag3 As String = String.Empty
    Private _flag4 As String = String.Empty
    Private _flag5 As String = String.Empty
    Private _confirmation As String = String.Empty
    Private _followUpAction As String = String.Empty

    '     Declare Property functions for all DATA COLUMNS in table   
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PbfCode() As String
        Get
            Return _pbfCode
        End Get
            End Property
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ActionCode() As String
        Get
            Return _actionCode
        End Get
            End Property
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
    Public Property VisibleIn() As String
        Get
            Return _visibleIn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("VisibleIn", True)
            If value Is Nothing Then value = String.Empty
            If Not _visibleIn.Equals(value) Then
                _visibleIn = value
                PropertyHasChanged("VisibleIn")
            End If
        End Set
    End Property
    Public Property ButtonCmd() As String
        Get
            Return _buttonCmd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ButtonCmd", True)
            If value Is Nothing Then value = String.Empty
            If Not _buttonCmd.Equals(value) Then
                _buttonCmd = value
                PropertyHasChanged("ButtonCmd")
            End If
        End Set
    End Property
    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Suspend", True)
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property
    Public Property PermissionId() As String
        Get
            Return _permissionId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PermissionId", True)
            If value Is Nothing Then value = String.Empty
            If Not _permissionId.Equals(value) Then
                _permissionId = value
                PropertyHasChanged("PermissionId")
            End If
        End Set
    End Property
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property
    Public Property Img() As String
        Get
            Return _img
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Img", True)
            If value Is Nothing Then value = String.Empty
            If Not _img.Equals(value) Then
                _img = value
                PropertyHasChanged("Img")
            End If
        End Set
    End Property
    Public Property Flag1() As String
        Get
            Return _flag1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag1", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag1.Equals(value) Then
                _flag1 = value
                PropertyHasChanged("Flag1")
            End If
        End Set
    End Property
    Public Property Flag2() As String
        Get
            Return _flag2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag2", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag2.Equals(value) Then
                _flag2 = value
                PropertyHasChanged("Flag2")
            End If
        End Set
    End Property
    Public Property Flag3() As String
        Get
            Return _flag3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag3", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag3.Equals(value) Then
                _flag3 = value
                PropertyHasChanged("Flag3")
            End If
        End Set
    End Property
    Public Property Flag4() As String
        Get
            Return _flag4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag4", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag4.Equals(value) Then
                _flag4 = value
                PropertyHasChanged("Flag4")
            End If
        End Set
    End Property
    Public Property Flag5() As String
        Get
            Return _flag5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Flag5", True)
            If value Is Nothing Then value = String.Empty
            If Not _flag5.Equals(value) Then
                _flag5 = value
                PropertyHasChanged("Flag5")
            End If
        End Set
    End Property
    Public Property Confirmation() As String
        Get
            Return _confirmation
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _confirmation.Equals(value) Then
                _confirmation = value
                PropertyHasChanged("Confirmation")
            End If
        End Set
    End Property
    Public Property FollowUpAction() As String
        Get
            Return _followUpAction
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _followUpAction.Equals(value) Then
                _followUpAction = value
                PropertyHasChanged("FollowUpAction")
            End If
        End Set
    End Property

    '     Define the MANDATORY Function for all BO that use ID property  
    Protected Overrides Function GetIdValue() As Object
        ' Both key parts are trimmed, so " F01 " and "SAVE " give the ID "F01:SAVE".
        Return String.Format("{0}:{1}", _pbfCode.Trim(), _actionCode.Trim())
    End Function
    
         '========================  IMPLEMENT ICOMPARABLE INTERFACE  
    Function CompareTo(ByVal IDObject As Object) As Integer _
      Implements IComparable.CompareTo
        '     Pattern-match the token1:token2:... key pattern (even simple key):
        '     Use Regular Expression to distill 2 keys from the passing search string
        Dim VStr As String = IDObject.ToString()
        ' The first alternative takes the text before the first colon, and the second takes the
        ' text after each colon. For example, "F01:SAVE" gives "F01" and "SAVE", and "F01:" gives
        ' "F01" and an empty second match. The argument's string form must use this layout.
        Dim VColl As MatchCollection = Regex.Matches(VStr, "(?<=[\:])[^\:]*|^[^\:]*")
        ' The form code is compared first, and the action code only breaks ties between equal form
        ' codes.
        Dim vPbfCode As String = VColl(0).Value.Trim()
        ' A string with no colon yields a single match, so VColl(1) throws. Tokens after a second
        ' colon are ignored.
        Dim vActionCode As String = VColl(1).Value.Trim()

        '     Comparing logic for 2 keys:    
        If _pbfCode.Trim() < vPbfCode Then
            Return -1
        ElseIf _pbfCode.Trim() > vPbfCode Then
            Return 1
        Else '     for PFA only
            If _actionCode.Trim() < vActionCode Then
                Return -1
            ElseIf _actionCode.Trim() > vActionCode Then
                Return 1
            Else
                '     Ultimate determination: the 2 strings equal
                Return 0
            End If
        End If
    End Function
    
    Private Shared Function FollowUpActionValidation(ByVal target As Object, _
        ByVal e As Validation.RuleArgs) As Boolean
        Dim vPfa As PFA = DirectCast(target, PFA)
        ' An empty or whitespace-only follow-up action always passes.
        If String.IsNullOrEmpty(vPfa._followUpAction.Trim()) Then Return True
        ' This is an exact comparison against the untrimmed action code, so a value differing only
        ' in case or padding is accepted.
        If vPfa._followUpAction.Equals(vPfa._actionCode) Then
            e.Description = velvatix.Helper.SatResourceProxy.ResStr("Follow up action can not be the current action")
            Return False
        Else
            Return True
        End If
    End Function

    '      Define the common business rules for OrderBy Mode using Rule for the father class:
    Private Sub AddSharedCommonRules()
        '     RULE #:  
        ValidationRules.AddRule(AddressOf FollowUpActionValidation, "FollowUpAction")
    End Sub

    Protected Overrides Sub AddBusinessRules()
        '     Add specific CHECKING RULE for distinctive properties:       
        AddSharedCommonRules()


        '     Add custom business RULES on a fieldList which composed of:
        '     Required, RegexPattern and Code-Map rules
        For Each cf As ClassField In ClassSchema(Of PFA)._fieldList
            If cf.Required Then
                ' Priorities run in this order: required first (0), then pattern (1), then
                ' code-map (2).
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, cf.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            End If
            '     Class field contained Code-Map rule
            Dim map As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(cf, map) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
            End If
        Next
        '     Remember to include the base common rule ! 
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' The database code is captured when the object is built. Fetch, insert and delete all use
    ''' this captured value, even if the context changes later.
    ''' </summary>
    Private Sub New()
        '     Avoid useless null value and temp:
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    '     Clean way (decouple procedure) to create a concrete BO with updateable ID:
    '     Use Factory method to create internal instance
    Public Shared Function BlankPFA() As PFA
        Return New PFA()
    End Function

    Public Shared Function NewPFA(ByVal pPbfCode As String, ByVal pActionCode As String) As PFA
        '     Check Duplicated unique parent key first before creating
        If Not KeyDuplicated(pPbfCode, pActionCode) Then
            ' DataPortal_Create only copies the key and checks rules, so nothing is written until
            ' Save.
            Return DataPortal.Create(Of PFA)(New Criteria(pPbfCode, pActionCode))
        Else
            ' An existing key is reported as a SecurityException with the NOACCESS text, not as a
            ' validation failure.
            Throw New System.Security.SecurityException(String.Format( _
            velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), velvatix.Helper.SatResourceProxy.ResStr("PFA")))
        End If
    End Function

    Public Shared Function NewBO(ByVal ID As String) As PFA
        '     Pattern-match the token1:token2:... key pattern (even simple key):
        '     Use Regular Expression to distill 2 keys from the passing search string
        Dim VColl As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim vPbfCode As String = VColl(0).Value.Trim()
        Dim vActionCode As String = VColl(1).Value.Trim()
        Return NewPFA(vPbfCode, vActionCode)
    End Function

    Public Shared Function GetPFA(ByVal pPbfCode As String, ByVal pActionCode As String) As PFA
        Return DataPortal.Fetch(Of PFA)(New Criteria(pPbfCode, pActionCode))
    End Function

    ''' <summary>
    ''' An empty action code makes the fetch return the form's lowest ACTION_CODE.
    ''' </summary>
    Public Shared Function GetFirstPFA(ByVal pPbfCode As String) As PFA
        '     Fetch the first action of the form
        Return DataPortal.Fetch(Of PFA)(New Criteria(pPbfCode, String.Empty))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As PFA
        '     Pattern-match the token1:token2:... key pattern (even simple key):
        '     Use Regular Expression to distill 2 keys from the passing search string
        Dim VColl As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim vPbfCode As String = VColl(0).Value.Trim()
        Dim vActionCode As String = VColl(1).Value.Trim()

        ' A trailing colon, as in "F01:", leaves the action code empty, so this returns the form's
        ' first action.
        Return GetPFA(vPbfCode, vActionCode)
    End Function

    Public Shared Sub DeletePFA(ByVal pPbfCode As String, ByVal pActionCode As String)
        Dim crit As Criteria = New Criteria(pPbfCode, pActionCode)
        DataPortal.Delete(crit)
    End Sub

    '     Register with parent InfoList (readOnly) RunLocal of the concrete class :
    Public Overloads Overrides Function Save() As PFA
        ' Dirtiness is tested before validity, so an unchanged object reports NOTDIRTY even when
        ' it is also invalid.
        If Not Me.IsDirty Then
            Throw New ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr("PFA")))
        End If

        ApplyEdit()
        ' The cache is cleared before saving, so it is cleared even if the save then throws.
        PFAInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    '     Clone an Object, refresh some values of the field in table key:
    Public Function ClonePFA(ByVal ID As String) As PFA
        '     Pattern-match the token1:token2:... key pattern (even simple key):
        '     Use Regular Expression to distill 2 keys from the passing search string
        Dim VColl As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim vPbfCode As String = VColl(0).Value.Trim()
        Dim vActionCode As String = VColl(1).Value.Trim()

        Return ClonePFA(vPbfCode, vActionCode)
    End Function

    '     Clone an Object, passing parameters that refresh some values of the field comprise this object
    Public Function ClonePFA(ByVal pPbfCode As String, ByVal pActionCode As String) As PFA
        '     Clone a new instance of the object:
        Dim ret As PFA = MyBase.Clone()

        '     Alway mark new for the cloned object:       
        '     Parameter values to be given by the user through refresh input form:
        ret._pbfCode = pPbfCode
        ' The new key is assigned before rules are rechecked. The follow-up rule compares against
        ' _actionCode, so it must see the new value.
        ret._actionCode = pActionCode

        '     Define the prototype of cloned object dependant on the subclass type:
        ret.MarkNew()
        ' MarkNew precedes this, so the clone is saved through DataPortal_Insert.
        ret.ValidationRules.CheckRules()
        '     Return back ID-ready BO for UI setting as the proper cloning
        ret.ApplyEdit()
        Return ret
    End Function


    '     Notes:   as usual - RunLocal methods do not have to call ValidateRules() - called inside the method
    '     If there are many CreateNew() methods, ValidateRules() must be call before return
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        '     Basic logic here
        _pbfCode = criteria._pbfCode
        _actionCode = criteria._actionCode

        ValidationRules.CheckRules()
    End Sub

    '     Modify the RunLocal procedure, using the right required property for fetching PFA 
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                ' Without an action code, the query returns every action of the form ordered by
                ' ACTION_CODE, and only the first row is read.
                If String.IsNullOrEmpty(criteria._actionCode) Then
                    '     Build SQL Here:
                    cm.CommandText = "SELECT * FROM velvatix_FORM_DESIGN_ACTION WHERE DTB=@DTB AND PBF_CODE = @PBF_CODE ORDER BY ACTION_CODE"
                Else
                    '     Build SQL Here:
                    cm.CommandText = "SELECT * FROM velvatix_FORM_DESIGN_ACTION WHERE DTB=@DTB AND PBF_CODE = @PBF_CODE AND ACTION_CODE = @ACTION_CODE"
                    ' @ACTION_CODE is added only in this branch, because only this query text
                    ' refers to it.
                    cm.Parameters.AddWithValue("@ACTION_CODE", criteria._actionCode)
                End If
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@PBF_CODE", If(criteria._pbfCode, String.Empty))
                ' Use the SafeDataReader instead of the regular IDataReader
                Using dr As New SafeDataReader(cm.ExecuteReader())
                    ' With no matching row, nothing is loaded and MarkOld is not called. The
                    ' object keeps its empty constructor values, including empty key fields.
                    If dr.Read() Then
                        '     Refresh the current object:
                        FetchObject(dr)
                        '     Now mark it OLD
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub


    '     Refresh the properties with new value:
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        '     Refresh current object with new value:

        _pbfCode = dr.GetString("PBF_CODE").TrimEnd(Nothing)
        _actionCode = dr.GetString("ACTION_CODE").TrimEnd(Nothing)

        _descriptn = dr.GetString("DESCRIPTN").TrimEnd(Nothing)
        _buttonName = dr.GetString("BUTTON_NAME").TrimEnd(Nothing)
        ' VisibleIn has no column of its own. It is taken out of the button name, so it must be
        ' read after _buttonName.
        _visibleIn = ClassSchema(Of PFA).GetSubData("_visibleIn", _buttonName).Trim()

        _buttonCmd = dr.GetString("BUTTON_CMD").TrimEnd(Nothing)

        _suspend = dr.GetString("SUSPEND").TrimEnd(Nothing)
        _permissionId = dr.GetString("PERMISSION_ID").TrimEnd(Nothing)
        _dag = dr.GetString("DAG").TrimEnd(Nothing)
        _img = dr.GetString("IMG").TrimEnd(Nothing)
        ' IMG stores an XML element whose _confirmation and _followUpAction attributes back the
        ' Confirmation and FollowUpAction properties.
        If Not String.IsNullOrEmpty(_img) Then
            ' If IMG is not valid XML, the exception is swallowed and both properties keep their
            ' current values.
            Try
                Dim vImg As XElement = XElement.Parse(_img)
                _confirmation = DNz(vImg.@_confirmation, String.Empty)
                _followUpAction = DNz(vImg.@_followUpAction, String.Empty)
            Catch ex As Exception

            End Try
        End If
        _flag1 = dr.GetString("FLAG1").TrimEnd(Nothing)
        _flag2 = dr.GetString("FLAG2").TrimEnd(Nothing)
        _flag3 = dr.GetString("FLAG3").TrimEnd(Nothing)
        _flag4 = dr.GetString("FLAG4").TrimEnd(Nothing)
        _flag5 = dr.GetString("FLAG5").TrimEnd(Nothing)
    End Sub

    '     Choose the right level of concurrency if neccessary for type of application
    '     Insert application here ONLY for revision history, parent record of detail table:
    Protected Overrides Sub DataPortal_Insert()
        '     Cover many critical threads here IF applicable:
        SyncLock _lockObj
            ' The shared lock serializes inserts only within this process, not across servers.
            Using mgr As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                    ' The procedure both inserts and updates, which is why DataPortal_Update calls
                    ' this method too.
                    cm.CommandType = CommandType.StoredProcedure
                    '     Build SQL Here:
                    cm.CommandText = "velvatix_PFA1_InsertUpdate"
                    '     Standard add parameters here for update/insert command:

                    '     Add the related input parameters here-standard only:
                    AddInsertParameters(cm)

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@PBF_CODE", _pbfCode.Trim())
        cm.Parameters.AddWithValue("@ACTION_CODE", _actionCode.Trim())
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim())
        ' This runs before @BUTTON_NAME is added, so that parameter reads _buttonName after this
        ' call.
        ClassSchema(Of PFA).SetSubData("_visibleIn", _visibleIn, _buttonName)
        cm.Parameters.AddWithValue("@BUTTON_NAME", _buttonName.Trim())
        cm.Parameters.AddWithValue("@BUTTON_CMD", _buttonCmd.Trim())
        cm.Parameters.AddWithValue("@SUSPEND", _suspend)
        cm.Parameters.AddWithValue("@PERMISSION_ID", _permissionId.Trim())
        cm.Parameters.AddWithValue("@DAG", _dag.Trim())
        ' Img is rebuilt from Confirmation and FollowUpAction on every save, replacing any value
        ' assigned through the Img property. For example, empty values produce <data
        ' _confirmation="" _followUpAction="" />.
        _img = (New XElement("data", _
                            New XAttribute("_confirmation", _confirmation), _
                            New XAttribute("_followUpAction", _followUpAction))).ToString()
        cm.Parameters.AddWithValue("@IMG", _img.Trim())
        cm.Parameters.AddWithValue("@FLAG1", _flag1.Trim())
        cm.Parameters.AddWithValue("@FLAG2", _flag2.Trim())
        cm.Parameters.AddWithValue("@FLAG3", _flag3.Trim())
        cm.Parameters.AddWithValue("@FLAG4", _flag4.Trim())
        cm.Parameters.AddWithValue("@FLAG5", _flag5.Trim())
    End Sub

    '     Choose the right level of concurrency if neccessary for type of application
    '     Insert application here ONLY for revision history, parent record of detail table:
    Protected Overrides Sub DataPortal_Update()
        ' Insert and update share one stored procedure, so IsNew does not change which SQL runs.
        DataPortal_Insert()
    End Sub

    '     Define ID dependent on each BO application level, refresh the delete RunLocal and delete SP accordingly
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' The object's current key fields are used. For a clone, these are the new key, not the
        ' source key.
        DataPortal_Delete(New Criteria(_pbfCode, _actionCode))
    End Sub

    '     Define specific SQL here, need Criteria ID: 
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
                '     Build SQL Here:
                cm.CommandText = "DELETE velvatix_FORM_DESIGN_ACTION WHERE DTB=@DTB AND PBF_CODE = @PBF_CODE AND ACTION_CODE = @ACTION_CODE"
                ' The database code comes from the constructor of the instance running the delete,
                ' not from the criteria.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@PBF_CODE", If(criteria._pbfCode, String.Empty))
                cm.Parameters.AddWithValue("@ACTION_CODE", If(criteria._actionCode, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '     Register with parent InfoList (readOnly) RunLocal of the concrete class:
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Clearing is limited to server-side execution. In local mode, Save has already cleared
        ' the cache.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            '     For readOnly : only one InfoList contained in any BO level
            PFAInfoList.InvalidateCache()
        End If
    End Sub

    '     Define KEY EXISTED function:
    Public Shared Function Exists(ByVal ID As String) As Boolean
        '     Try to get the ID from the InfoList cache
        '     Implement by Collection.Contains()-DuplicatedKeyChecking()
        Dim objID As String = ID
        Dim findObj As PFAInfo = Nothing
        ' This checks the cached info list only, so a row added elsewhere since the cache was
        ' loaded is not seen. KeyDuplicated queries the database instead.
        Return PFAInfoList.ContainsID(objID, findObj)
    End Function

    '     Define KEY DUPLICATED function:
    '     Hitting DB as well as avoiding the 3-tier back-forth creating overhead !
    Public Shared Function KeyDuplicated(ByVal pPbfCode As String, ByVal pActionCode As String) As Boolean
        Dim temp As String
        ' Building the element only joins the pieces into one string, which .Value returns. A null
        ' form or action code counts as empty. Single quotes are doubled so they stay inside the
        ' SQL literals; for example, O'K becomes O''K.
        temp = (New XElement("SqlText", "SELECT COUNT(*) FROM velvatix_FORM_DESIGN_ACTION WHERE DTB='", _
            velvatix.Helper.Context.velvatixContext.CurrentBECode(), "' AND PBF_CODE = '", If(pPbfCode, String.Empty).Replace("'", "''"), _
            "' AND ACTION_CODE = '", If(pActionCode, String.Empty).Replace("'", "''"), "'")).Value.Trim()
        ' Any count above zero means the key is taken in the current database code.
        Return SQLCommander.GetScalarInteger(temp, String.Empty) > 0
    End Function


    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        ' newId must contain a colon. For example, "F02:SAVE" gives a new object keyed F02 and
        ' SAVE, copied from this one.
        Dim VColl As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim vPbfCode As String = VColl(0).Value.Trim()
        Dim vActionCode As String = VColl(1).Value.Trim()
        Return ClonePFA(vPbfCode, vActionCode)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(PFA).ToString()
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(PFA).ToString().Leaf()
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return PFAInfoList.GetPFAInfoList()
    End Function
    '     Define a simple Criteria class for passing ID parameters to the RunLocal:
    '     Serializable() is a necessary attribute:  
    <Serializable()> _
    Private Class Criteria
        ' ID1, ID2, ... , Token1, Token2...
        Public _pbfCode As String = String.Empty
        Public _actionCode As String = String.Empty

        '     Define a Public Construstor, Criteria Class define scope, quite open:
        Public Sub New(ByVal pPbfCode As String, ByVal pActionCode As String)
            '     Assign parameters to the class members:
            _pbfCode = pPbfCode
            _actionCode = pActionCode
        End Sub
    End Class

#End Region

End Class
