' Represents one editable CV page of an employee, stored as a row of velvatix_HR_EMPL_CV keyed by
' the business-entity code in _DTB plus PAGE_NO, and wraps it in the CSLA editable-object life
' cycle. The shared factories build Criteria objects and go through DataPortal, which dispatches
' to the DataPortal_* handlers below. A new row receives its page number only at insert time, as
' MAX(PAGE_NO)+1 within the same entity code. Insert and update both call the same stored
' procedure with the same parameter set. Validation rules come from the class schema, and both
' Save and server-side portal calls clear the cached ECVInfoList.
Option Strict Off
Imports System.ComponentModel
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace HR
<Serializable()> Public Class ECV
  Inherits Csla.BusinessBase(Of ECV)

  Implements Helper.IGenPartObject
  Implements IComparable
  Implements IDocLink

#Region " Business Methods "
#Region "Propreties"

  ''' <summary>
  ''' Filled from the current business-entity code in the constructor and never reassigned, so
  ''' fetch, insert and delete stay bound to the entity that was current when the object was built,
  ''' even if the context changes later.
  ''' </summary>
  Private _DTB As String = String.Empty
  ''' <summary>
  ''' Identity of the object; only DataPortal_Create, DataPortal_Fetch, DataPortal_Insert and
  ''' CloneECV assign it.
  ''' </summary>
  Private _pageNo As Integer
  'NOT EDITABLE CAND PAGE_NO
  <DataObjectField(True, False)> _
  Public ReadOnly Property PageNo() As Integer
    Get
      Return _pageNo
    End Get

  End Property


  Private _emplCode As String = String.Empty
  Public Property EmplCode() As String

    Get
      Return _emplCode
    End Get
    Set(ByVal Value As String)

      ' With throwOnFalse set to True a denied write raises an exception before any state changes;
      ' Nothing is turned into an empty string so stored text is never Nothing, and
      ' PropertyHasChanged runs only on a real change, so re-assigning the same text leaves
      ' IsDirty untouched.
      CanWriteProperty("EmplCode", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _emplCode.Equals(Value) Then
        _emplCode = Value
        PropertyHasChanged("EmplCode")
      End If

    End Set

  End Property


  Private _fromDate As Helper.SmartDate
  Public Property FromDate() As String

    Get
      Return _fromDate.Text
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("FromDate", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _fromDate.Equals(Value) Then
        ' Parsing of the text is left to SmartDate; the value reaches the database through DBValue
        ' in AddInsertParameters.
        _fromDate.Text = Value
        PropertyHasChanged("FromDate")
      End If

    End Set

  End Property


  Private _toDate As Helper.SmartDate
  Public Property ToDate() As String

    Get
      Return _toDate.Text
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("ToDate", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _toDate.Equals(Value) Then
        _toDate.Text = Value
        PropertyHasChanged("ToDate")
      End If

    End Set

  End Property


  Private _workPosition As String = String.Empty
  Public Property WorkPosition() As String

    Get
      Return _workPosition
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("WorkPosition", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _workPosition.Equals(Value) Then
        _workPosition = Value
        PropertyHasChanged("WorkPosition")
      End If

    End Set

  End Property


  Private _company As String = String.Empty
  Public Property Company() As String

    Get
      Return _company
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("Company", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _company.Equals(Value) Then
        _company = Value
        PropertyHasChanged("Company")
      End If

    End Set

  End Property


  Private _project As String = String.Empty
  Public Property Project() As String

    Get
      Return _project
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("Project", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _project.Equals(Value) Then
        _project = Value
        PropertyHasChanged("Project")
      End If

    End Set

  End Property


  Private _achivements As String = String.Empty
  Public Property Achivements() As String

    Get
      Return _achivements
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("Achivements", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _achivements.Equals(Value) Then
        _achivements = Value
        PropertyHasChanged("Achivements")
      End If

    End Set

  End Property


  Private _reference As String = String.Empty
  Public Property Reference() As String

    Get
      Return _reference
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("Reference", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _reference.Equals(Value) Then
        _reference = Value
        PropertyHasChanged("Reference")
      End If

    End Set

  End Property


  Private _notes As String = String.Empty
  Public Property Notes() As String

    Get
      Return _notes
    End Get
    Set(ByVal Value As String)

      CanWriteProperty("Notes", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _notes.Equals(Value) Then
        _notes = Value
        PropertyHasChanged("Notes")
      End If

    End Set

  End Property


  'NOT EDITABLE UPDATED
  Private _updated As Integer
  ''' <summary>
  ''' Set only by DataPortal_Fetch; a save writes a fresh timestamp and the current user but does
  ''' not copy them back here, so these keep the fetched values until the next fetch.
  ''' </summary>
  Public ReadOnly Property Updated() As Integer
    Get
      Return _updated
    End Get

  End Property


  'NOT EDITABLE UPDATED_BY
  Private _updatedBy As String = String.Empty
  Public ReadOnly Property UpdatedBy() As String
    Get
      Return _updatedBy
    End Get

  End Property


#End Region

  Protected Overrides Function GetIdValue() As Object

    Return _pageNo

  End Function

  ''' <summary>
  ''' The argument is trimmed, turned into an integer through Nz with a fallback of 0, and compared
  ''' with the page number; for example, page 5 compared with " 7 " gives -1, and with "5" gives 0.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim strID As String = IDObject.ToString.Trim
    Dim intID As Integer = Helper.StrUtilities.Nz(strID, 0)
    If _pageNo < intID Then
      Return -1
    ElseIf _pageNo > intID Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Rules are driven by the schema field list, with the last argument as the rule priority:
  ''' required check at 0, regex at 1, lookup-code check at 2.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    Dim oField As BusinessRules.ClassField
    For Each oField In BO.BusinessRules.ClassSchema(Of ECV)._fieldList
      If oField.Required Then
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, oField.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(oField.RegexPattern) Then
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(oField.FieldName, oField.RegexPattern), 1)
      End If
      ' Because of ElseIf, a field mapped to lookup codes gets only the live-code check, and the
      ' employee-code check applies only when EmplCode is not itself a mapped field.
      If CATMAPInfoList.ContainsCode(oField) Then
        ValidationRules.AddRule(AddressOf BO.LKUInfoList.ContainsLiveCode, oField.FieldName, 2)
      ElseIf oField.FieldName = "EmplCode" Then
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)

      End If
    Next
    MyBase.AddBusinessRules()
  End Sub
#End Region
#Region " Factory Methods "

  ''' <summary>
  ''' Private, so instances come only from the factories, the data portal or cloning.
  ''' </summary>
  Private Sub New()
    _DTB = Helper.Context.velvatixContext.CurrentBECode
  End Sub
  ''' <summary>
  ''' Builds an object without the data portal, with page 0, and runs the rules at once so broken
  ''' rules show immediately.
  ''' </summary>
  Public Shared Function BlankECV() As ECV

    Dim newECV As New ECV
    newECV.ValidationRules.CheckRules()
    Return newECV

  End Function


  ''' <summary>
  ''' Refuses a page number that already exists for the current entity code; otherwise
  ''' DataPortal.Create reaches DataPortal_Create with the requested number.
  ''' </summary>
  Public Shared Function NewECV(ByVal pPageNo As Integer) As ECV
    If KeyDuplicated(pPageNo) Then
      Throw New System.Security.SecurityException(String.Format(Helper.SatResourceProxy.ResStr("NOACCESS"), Helper.SatResourceProxy.ResStr("ECV")))
    End If
    Return (DataPortal.Create(Of ECV)(New Criteria(pPageNo)))
  End Function
  ''' <summary>
  ''' The string ID is trimmed and converted through Nz with a fallback of 0 before delegating;
  ''' GetBO follows the same path for fetching.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As ECV
    Dim intID As Integer = Helper.StrUtilities.Nz(ID.Trim, 0)
    Return NewECV(intID)

  End Function
  Public Shared Function GetECV(ByVal pPageNo As Integer) As ECV

    Return (DataPortal.Fetch(Of ECV)(New Criteria(pPageNo)))

  End Function
  Public Shared Function GetBO(ByVal ID As String) As ECV
    Dim intID As Integer = Helper.StrUtilities.Nz(ID.Trim, 0)
    Return GetECV(intID)


  End Function

  Public Shared Sub DeleteECV(ByVal pPageNo As Integer)

    DataPortal.Delete(New Criteria(pPageNo))

  End Sub

  ''' <summary>
  ''' Order matters: a clean object and an invalid object each get their own message before any edit
  ''' is committed; the cache is cleared before MyBase.Save, so it is dropped even if the save then
  ''' fails.
  ''' </summary>
  Public Overloads Overrides Function Save() As ECV
    If Not IsDirty Then
      Throw New Csla.Validation.ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
    End If
    If Not IsSavable Then
      Throw New Csla.Validation.ValidationException(String.Format(Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("ECV")))
    End If
    Me.ApplyEdit()
    ECVInfoList.InvalidateCache()
    Return MyBase.Save()
  End Function
  ''' <summary>
  ''' The copy's page number is reset to 0 and MarkNew is called, so saving it goes through
  ''' DataPortal_Insert, which assigns a fresh page number instead of overwriting the source row.
  ''' </summary>
  Public Function CloneECV(ByVal ID As String) As ECV
    Dim pECV As ECV = MyBase.Clone()
    Dim blank As Integer = 0
    pECV._pageNo = blank
    pECV.MarkNew()
    pECV.ApplyEdit()
    Return pECV
  End Function
#Region "DataPortal"

  ''' <summary>
  ''' Serializable so it can travel with the data portal call; carries only the page number, while
  ''' the entity code comes from the object's own _DTB.
  ''' </summary>
  <Serializable()> _
Private Class Criteria

    Public _pageNo As Integer

    Public Sub New(ByVal pPageNo As Integer)

      _pageNo = pPageNo

    End Sub

  End Class


  ''' <summary>
  ''' RunLocal keeps creation in the calling process; nothing is read from the database, only the
  ''' page is set and the rules run.
  ''' </summary>
  <RunLocal()> _
Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

    _pageNo = criteria._pageNo
    ValidationRules.CheckRules()

  End Sub

  ''' <summary>
  ''' Reads through the LINQ data context, filtering on both the entity code and the page.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

    Using CTX As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext
      Dim dq = From _ECV In CTX.DataContext.velvatix_HR_EMPL_CVs
             Where _ECV.DTB = _DTB AndAlso _ECV.PAGE_NO = criteria._pageNo _
             Select _ECV
      For Each r In dq
        _pageNo = r.PAGE_NO
        _emplCode = r.EMPL_CODE.Trim
        _fromDate.Text = r.FROM_DATE
        _toDate.Text = r.TO_DATE
        _workPosition = r.WORK_POSITION.Trim
        _company = r.COMPANY.Trim
        _project = r.PROJECT.Trim
        _achivements = r.ACHIVEMENTS.Trim
        _reference = r.REFERENCE.Trim
        _notes = r.NOTES.Trim
        _updated = r.UPDATED
        _updatedBy = r.UPDATED_BY.Trim
        ' Only the first matching row is copied; if none matches, the fields keep their defaults
        ' and the page stays 0.
        Exit For
      Next
    End Using

  End Sub

  ''' <summary>
  ''' Uses two commands on one connection manager: the first finds the next free page number, and
  ''' the second writes the row with it.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()

    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.Text
        cm.CommandText = <SqlText>SELECT MAX(PAGE_NO) FROM velvatix_HR_EMPL_CV WHERE DTB=@DTB</SqlText>.Value.Trim
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        ' An empty result becomes 0 through DNz, so the first page for an entity is 1; a highest
        ' page of 41 gives 42.
        Dim strPage_No = Helper.StrUtilities.DNz(cm.ExecuteScalar, 0)
        _pageNo = CDbl(strPage_No) + 1
      End Using
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_ECV_InsertUpdate"
        Me.AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Shared by insert and update; text fields are trimmed, dates go through DBValue, and the audit
  ''' columns come from the clock and the current user rather than from the object.
  ''' </summary>
  Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

    cm.Parameters.AddWithValue("@DTB", _DTB)
    cm.Parameters.AddWithValue("@PAGE_NO", _pageNo)
    cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
    cm.Parameters.AddWithValue("@FROM_DATE", _fromDate.DBValue)
    cm.Parameters.AddWithValue("@TO_DATE", _toDate.DBValue)
    cm.Parameters.AddWithValue("@WORK_POSITION", _workPosition.Trim)
    cm.Parameters.AddWithValue("@COMPANY", _company.Trim)
    cm.Parameters.AddWithValue("@PROJECT", _project.Trim)
    cm.Parameters.AddWithValue("@ACHIVEMENTS", _achivements.Trim)
    cm.Parameters.AddWithValue("@REFERENCE", _reference.Trim)
    cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
    cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
    cm.Parameters.AddWithValue("@UPDATED_BY", Helper.Context.velvatixContext.CurrentUserCode)

  End Sub

  ''' <summary>
  ''' Calls the same procedure and parameters as insert but keeps the existing page number, so the
  ''' row with that page is the one written.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()

    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_ECV_InsertUpdate"
        Me.AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Reuses the criteria-based delete with the object's own page number.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()

    Me.DataPortal_Delete(New Criteria(_pageNo))

  End Sub

  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        ' No CommandType is set, so the default text command type runs this statement, scoped by
        ' both entity code and page.
        cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_CV WHERE DTB=@DTB AND PAGE_NO=@PAGE_NO</SqlText>.Value.Trim
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        cm.Parameters.AddWithValue("@PAGE_NO", criteria._pageNo)
        cm.ExecuteNonQuery()
      End Using
    End Using

  End Sub

#End Region
  ''' <summary>
  ''' Runs only where the portal executes on the server, clearing the server-side cache in addition
  ''' to the clear done in Save.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)

    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      ECVInfoList.InvalidateCache()
    End If

  End Sub

#End Region

#Region " Validation "
  ''' <summary>
  ''' Checks the cached ECVInfoList rather than the database, so the answer depends on how fresh
  ''' that cache is.
  ''' </summary>
  Public Shared Function Exists(ByVal pPageNo As String) As Boolean
    Dim _pPageNo As Integer = pPageNo.ToInteger
    Return ECVInfoList.ContainsCode(_pPageNo)


  End Function

  ''' <summary>
  ''' Queries the database directly and uses the context's current entity code, not an object's
  ''' _DTB; more than zero rows means the page is taken.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pPageNo As Integer) As Boolean
    ' Single quotes in the entity code are doubled inside the literal, and the page number goes in
    ' as an integer.
    Dim countSQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_CV WHERE DTB='<%= If(Helper.Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND PAGE_NO=<%= pPageNo %></SqlText>.Value.Trim
    Dim countresult As Integer = SQLCommander.GetScalarInteger(countSQL, "")
    Return countresult > 0

  End Function
#End Region

#Region " IPartObject "

  ''' <summary>
  ''' The new ID is passed on to CloneECV, which does not use it; the copy still gets its page at
  ''' insert time.
  ''' </summary>
  Function CloneBO(ByVal newId As String) As Object Implements Helper.IPartObject.CloneBO
    Return CloneECV(newId)
  End Function

  Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
    Return GetBO(id)
  End Function

  Function myCommands() As String() Implements Helper.IPartObject.myCommands
    Return Helper.Action.StandardReferenceCommands
  End Function

  Function myFullName() As String Implements Helper.IPartObject.myFullName
    Return GetType(ECV).ToString
  End Function

  Function myName() As String Implements Helper.IPartObject.myName
    ' The full type name is passed through Leaf to give the short name.
    Return GetType(ECV).ToString.Leaf
  End Function

  Function myQueryList() As System.Collections.IList Implements Helper.IPartObject.myQueryList
    Return ECVInfoList.GetECVInfoList()
  End Function

#End Region

#Region " IDocLink "

  ''' <summary>
  ''' Keyed by the employee code, not the page number, so every CV page of one employee yields the
  ''' same reference string.
  ''' </summary>
  Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
    Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _emplCode)
  End Function

  Public Function Get_TransType() As String Implements IDocLink.Get_TransType
    Return String.Format(Me.GetType.ToString.Leaf)

  End Function

#End Region

End Class
End Namespace
