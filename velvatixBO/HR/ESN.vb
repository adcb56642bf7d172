' Defines an editable CSLA business object for one employee social-networking contact row, and a
' read-only info class built from the same LINQ row type. Create runs locally and only checks
' rules. Fetch reads the first matching row through a LINQ data context. Insert, update and delete
' run SQL commands on a ConnectionManager connection. Each of these reads or writes is scoped by
' the code that CurrentBECode returned when the object was constructed, together with the line
' number, which is the object's identity. Save, and each data-portal call that runs on the server,
' clears the ESNInfoList cache so list readers see current rows.
#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient

Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Serialization

Imports velvatix.Helper

#End Region

Namespace HR

  ''' <summary>
  ''' tbl06 - ESN: Employee Social Networking
  ''' </summary>
  <Serializable()> _
  Public Class ESN _
               : Inherits BusinessBase(Of ESN) _
               : Implements IGenPartObject _
               : Implements IComparable _
               : Implements IDocLink

#Region " Business Methods "

    ''' <summary>
    ''' Captured once in the constructor and reused by fetch, the insert line-number query, update
    ''' and delete. Each row this object touches must therefore match the context's current code at
    ''' the time the object was built, not at the time it is saved.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Object identity, returned by GetIdValue and compared by CompareTo. A value set by create or
    ''' clone is replaced on insert with the next free number.
    ''' </summary>
    Private _lineNo As Integer


    ''' <summary>
    ''' Marks LineNo as the primary key but not an identity column for data-bound designers. The
    ''' number is assigned by DataPortal_Insert, not by the database.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
      Get
        Return _lineNo
      End Get
    End Property

    Private _emplCode As String = String.Empty
    Public Property EmplCode() As String
      Get
        Return _emplCode
      End Get
      Set(ByVal value As String)
        ' With the second argument True, CSLA throws when the current user may not write the
        ' property. All string setters in this class share the same pattern: Nothing becomes an
        ' empty string so Equals is never called on Nothing, and PropertyHasChanged (which marks
        ' the object dirty and reruns this property's rules) runs only when the value really
        ' differs.
        CanWriteProperty("EmplCode", True)
        If value Is Nothing Then value = ""
        If Not _emplCode.Equals(value) Then
          _emplCode = value
          PropertyHasChanged("EmplCode")
        End If
      End Set
    End Property

    Private _cntType As String = String.Empty
    Public Property CntType() As String
      Get
        Return _cntType
      End Get
      Set(ByVal value As String)
        CanWriteProperty("CntType", True)
        If value Is Nothing Then value = ""
        If Not _cntType.Equals(value) Then
          _cntType = value
          PropertyHasChanged("CntType")
        End If
      End Set
    End Property

    Private _contactId As String = String.Empty
    Public Property ContactId() As String
      Get
        Return _contactId
      End Get
      Set(ByVal value As String)
        CanWriteProperty("ContactId", True)
        If value Is Nothing Then value = ""
        If Not _contactId.Equals(value) Then
          _contactId = value
          PropertyHasChanged("ContactId")
        End If
      End Set
    End Property

    Private _contactName As String = String.Empty
    Public Property ContactName() As String
      Get
        Return _contactName
      End Get
      Set(ByVal value As String)
        CanWriteProperty("ContactName", True)
        If value Is Nothing Then value = ""
        If Not _contactName.Equals(value) Then
          _contactName = value
          PropertyHasChanged("ContactName")
        End If
      End Set
    End Property

    Private _nickName As String = String.Empty
    Public Property NickName() As String
      Get
        Return _nickName
      End Get
      Set(ByVal value As String)
        CanWriteProperty("NickName", True)
        If value Is Nothing Then value = ""
        If Not _nickName.Equals(value) Then
          _nickName = value
          PropertyHasChanged("NickName")
        End If
      End Set
    End Property

    Private _occupation As String = String.Empty
    Public Property Occupation() As String
      Get
        Return _occupation
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Occupation", True)
        If value Is Nothing Then value = ""
        If Not _occupation.Equals(value) Then
          _occupation = value
          PropertyHasChanged("Occupation")
        End If
      End Set
    End Property

    Private _address As String = String.Empty
    Public Property Address() As String
      Get
        Return _address
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Address", True)
        If value Is Nothing Then value = ""
        If Not _address.Equals(value) Then
          _address = value
          PropertyHasChanged("Address")
        End If
      End Set
    End Property

    Private _phone1 As String = String.Empty
    Public Property Phone1() As String
      Get
        Return _phone1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Phone1", True)
        If value Is Nothing Then value = ""
        If Not _phone1.Equals(value) Then
          _phone1 = value
          PropertyHasChanged("Phone1")
        End If
      End Set
    End Property

    Private _web As String = String.Empty
    Public Property Web() As String
      Get
        Return _web
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Web", True)
        If value Is Nothing Then value = ""
        If Not _web.Equals(value) Then
          _web = value
          PropertyHasChanged("Web")
        End If
      End Set
    End Property

    Private _email As String = String.Empty
    Public Property Email() As String
      Get
        Return _email
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Email", True)
        If value Is Nothing Then value = ""
        If Not _email.Equals(value) Then
          _email = value
          PropertyHasChanged("Email")
        End If
      End Set
    End Property

    Private _im As String = String.Empty
    Public Property Im() As String
      Get
        Return _im
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Im", True)
        If value Is Nothing Then value = ""
        If Not _im.Equals(value) Then
          _im = value
          PropertyHasChanged("Im")
        End If
      End Set
    End Property

    ''' <summary>
    ''' The date is held in a SmartDate and exposed as text. Fetch fills it with CStr of the DOB
    ''' column, and insert or update sends its DBValue rather than the text.
    ''' </summary>
    Private _dob As New velvatix.Helper.SmartDate()
    Public Property Dob() As String
      Get
        Return _dob.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Dob", True)
        If value Is Nothing Then value = ""
        If Not _dob.Equals(value) Then
          _dob.Text = value
          PropertyHasChanged("Dob")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Stored as "Y" or an empty string, never "N", and defaults to "Y" so a new contact starts as
    ''' alive. Reading is case-insensitive, so a fetched "y" also reads True.
    ''' </summary>
    Private _alive As String = "Y"
    Public Property Alive() As Boolean
      Get
        Return (_alive.Equals("Y", StringComparison.OrdinalIgnoreCase))
      End Get
      Set(ByVal value As Boolean)
        CanWriteProperty("Alive", True)
        ' Compares through the getter, so setting True on a stored "y" changes nothing and does
        ' not mark the object dirty.
        If Alive <> value Then
          If value Then _alive = "Y" Else _alive = String.Empty
          PropertyHasChanged("Alive")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Same "Y"-or-empty encoding as Alive, but defaults to empty, so a new contact is not an
    ''' emergency contact.
    ''' </summary>
    Private _isEmergency As String = String.Empty
    Public Property IsEmergency() As Boolean
      Get
        Return (_isEmergency.Equals("Y", StringComparison.OrdinalIgnoreCase))
      End Get
      Set(ByVal value As Boolean)
        CanWriteProperty("IsEmergency", True)
        If IsEmergency <> value Then
          If value Then _isEmergency = "Y" Else _isEmergency = String.Empty
          PropertyHasChanged("IsEmergency")
        End If
      End Set
    End Property

    Private _relEmplCode As String = String.Empty
    Public Property RelEmplCode() As String
      Get
        Return _relEmplCode
      End Get
      Set(ByVal value As String)
        CanWriteProperty("RelEmplCode", True)
        If value Is Nothing Then value = ""
        If Not _relEmplCode.Equals(value) Then
          _relEmplCode = value
          PropertyHasChanged("RelEmplCode")
        End If
      End Set
    End Property

    Private _notes As String = String.Empty
    Public Property Notes() As String
      Get
        Return _notes
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Notes", True)
        If value Is Nothing Then value = ""
        If Not _notes.Equals(value) Then
          _notes = value
          PropertyHasChanged("Notes")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Filled only by fetch. Insert and update write the current time and user instead of this
    ''' field and UpdatedBy, and neither field is changed on this object by a save.
    ''' </summary>
    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
      Get
        Return _updated
      End Get
    End Property

    Private _updatedBy As String = String.Empty
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
      Return _lineNo
    End Function

    ''' <summary>
    ''' Compares this line number with any object whose trimmed text is a number. For example, with
    ''' a line number of 5, the argument " 12 " gives 12 and returns -1, and "5" returns 0. Calling
    ''' ToString on a Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
      Dim idv As String = IDObject.ToString.Trim()
      Dim ID As Integer = CInt(Nz(idv, 0))
      If _lineNo < ID Then
        Return -1
      ElseIf _lineNo > ID Then
        Return 1
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' Builds the rules from the class schema's field list. Required fields get StringRequired at
    ''' priority 0 and fields with a pattern get RegExMatch at priority 1. CSLA runs rules in
    ''' ascending priority, so required checks run before pattern and lookup checks.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      For Each itm As ClassField In ClassSchema(Of ESN)._fieldList
        If itm.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, itm.FieldName, 0)
        If Not String.IsNullOrEmpty(itm.RegexPattern) Then _
           ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(itm.FieldName, itm.RegexPattern), 1)
        Dim x As CATMAPInfo = Nothing
        ' Fields that CATMAPInfoList recognises are checked against live lookup codes. Only when
        ' EmplCode is not recognised there does it fall back to an employee-list membership check,
        ' so a field never gets both rules. The returned CATMAPInfo in x is not used.
        If CATMAPInfoList.ContainsCode(itm, x) Then
          ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, itm.FieldName, 2)
        ElseIf itm.FieldName = "EmplCode" Then
          ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
        End If
      Next

      MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Private so that instances come only from the factories and the data portal.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
      _DTB = Context.velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Builds an object without the data portal and runs every rule at once, so the blank object
    ''' has line number 0 and reports its broken required-field rules immediately.
    ''' </summary>
    Public Overloads Shared Function BlankESN() As ESN
      Dim bo As New ESN
      bo.ValidationRules.CheckRules()
      Return bo
    End Function

    ''' <summary>
    ''' DataPortal_Create is marked RunLocal, so this never reaches a remote server. The number
    ''' passed here is replaced when the object is inserted.
    ''' </summary>
    Public Shared Function NewESN(ByVal pLineNo As Integer) As ESN
      Return DataPortal.Create(Of ESN)(New Criteria(pLineNo))
    End Function

    ''' <summary>
    ''' Converts the ID text to an integer before delegating to NewESN. Because insert reassigns the
    ''' number, the ID only matters until the first save.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ESN
      Dim key As Integer = CInt(Nz(DNz(ID, 0).Trim(), 0))
      Return NewESN(key)
    End Function

    Public Shared Function GetESN(ByVal pLineNo As Integer) As ESN
      Return DataPortal.Fetch(Of ESN)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As ESN
      Dim key As Integer = CInt(ID.Trim())
      Return GetESN(key)
    End Function

    ''' <summary>
    ''' Deletes immediately through DataPortal_Delete without fetching the object first. The row's
    ''' scope comes from the constructor of the object that the portal creates.
    ''' </summary>
    Public Shared Sub DeleteESN(ByVal pLineNo As Integer)
      DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Refuses to save an unchanged object or one with broken rules, using localized messages.
    ''' ApplyEdit commits pending edit levels, because CSLA will not save an object that is still
    ''' being edited. The cache is cleared on the calling side here, and
    ''' DataPortal_OnDataPortalInvokeComplete clears it again on the server.
    ''' </summary>
    Public Overrides Function Save() As ESN
      If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
      If Not Me.IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ESN")))
      ApplyEdit()
      ESNInfoList.InvalidateCache()
      Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field, sets the line number from the ID text, and calls MarkNew, which in CSLA
    ''' also marks the object dirty. As a result the clone is savable without further edits and its
    ''' save runs DataPortal_Insert rather than DataPortal_Update.
    ''' </summary>
    Public Function CloneESN(ByVal ID As String) As ESN
      Dim bo As ESN = MyBase.Clone()
      Dim key As Integer = CInt(ID.Trim())
      bo._lineNo = key
      bo.MarkNew()
      bo.ApplyEdit()
      Return bo
    End Function


#Region " Data Access "

    ''' <summary>
    ''' Carries only the line number through the data portal. It must be serializable to cross to
    ''' the server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
      Public _lineNo As Integer
      Public Sub New(ByVal pLineNo As Integer)
        _lineNo = pLineNo
      End Sub
    End Class

    <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
      _lineNo = criteria._lineNo

      ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' If no row matches the current scope and line number, no exception is raised and the fields
    ''' keep their constructor defaults: line number 0, empty strings and Alive set to "Y".
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using ctx = ContextManager(Of HRMDataContext).GetDataContext()
        For Each dr As velvatix_HR_ESN In ctx.DataContext.velvatix_HR_ESNs.Where(Function(_ESN) _ESN.DTB = Me._DTB AndAlso _ESN.LINE_NO = criteria._lineNo)
          ' Transfer native embedded data to properties
          _lineNo = dr.LINE_NO
          _emplCode = dr.EMPL_CODE.Trim()
          _cntType = dr.CNT_TYPE.Trim()
          _contactId = dr.CONTACT_ID.Trim()
          _contactName = dr.CONTACT_NAME.Trim()
          _nickName = dr.NICK_NAME.Trim()
          _occupation = dr.OCCUPATION.Trim()
          _address = dr.ADDRESS.Trim()
          _phone1 = dr.PHONE1.Trim()
          _web = dr.WEB.Trim()
          _email = dr.EMAIL.Trim()
          _im = dr.IM.Trim()
          _dob.Text = CStr(dr.DOB)
          _alive = dr.ALIVE.Trim()
          _isEmergency = dr.IS_EMERGENCY.Trim()
          _relEmplCode = dr.REL_EMPL_CODE.Trim()
          _notes = dr.NOTES.Trim()
          _updated = dr.UPDATED
          _updatedBy = dr.UPDATED_BY.Trim()

          ' Only the first matching row is copied, so duplicate rows for one scope and line number
          ' never overwrite each other's values.
          Exit For ' just take the first occurence
        Next
      End Using
    End Sub

    ''' <summary>
    ''' Both commands use the same ConnectionManager connection. The first command picks the line
    ''' number and the second writes the row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
      Using mgr As ConnectionManager = ConnectionManager.GetManager()
        Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
          cm.CommandType = CommandType.Text
          cm.CommandText = <SqlText>SELECT MAX(LINE_NO) FROM velvatix_HR_EMPL_SOCIAL_NETWORK WHERE DTB=@DTB </SqlText>.Value.Trim()
          cm.Parameters.AddWithValue("@DTB", _DTB)
          ' MAX is NULL when no row exists for the current scope. The result is passed through DNz
          ' with 0 as the fallback before conversion.
          Dim ln As String = DNz(cm.ExecuteScalar(), 0)
          ' The next line number is one above the current highest for this scope. For example, if
          ' the highest is 41, this row gets 42, whatever number create or clone assigned.
          _lineNo = CInt(CDbl(ln) + 1)
        End Using

        ' add parameters from instance variables
        Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "velvatix_ESN_InsertUpdate"
          AddInsertParameters(cm)
          ' execute the SPROC
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update so that both send the same parameter set to the one stored
    ''' procedure. Strings are trimmed again, DOB goes as the SmartDate's DBValue, and the audit
    ''' pair is taken from the current time (converted by ToSunDate) and the current user code.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
      cm.Parameters.AddWithValue("@DTB", _DTB)
      cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
      cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim())
      cm.Parameters.AddWithValue("@CNT_TYPE", _cntType.Trim())
      cm.Parameters.AddWithValue("@CONTACT_ID", _contactId.Trim())
      cm.Parameters.AddWithValue("@CONTACT_NAME", _contactName.Trim())
      cm.Parameters.AddWithValue("@NICK_NAME", _nickName.Trim())
      cm.Parameters.AddWithValue("@OCCUPATION", _occupation.Trim())
      cm.Parameters.AddWithValue("@ADDRESS", _address.Trim())
      cm.Parameters.AddWithValue("@PHONE1", _phone1.Trim())
      cm.Parameters.AddWithValue("@WEB", _web.Trim())
      cm.Parameters.AddWithValue("@EMAIL", _email.Trim())
      cm.Parameters.AddWithValue("@IM", _im.Trim())
      cm.Parameters.AddWithValue("@DOB", _dob.DBValue)
      cm.Parameters.AddWithValue("@ALIVE", _alive.Trim())
      cm.Parameters.AddWithValue("@IS_EMERGENCY", _isEmergency.Trim())
      cm.Parameters.AddWithValue("@REL_EMPL_CODE", _relEmplCode.Trim())
      cm.Parameters.AddWithValue("@NOTES", _notes.Trim())
      cm.Parameters.AddWithValue("@UPDATED", Date.Now.ToSunDate())
      cm.Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode())
    End Sub

    ''' <summary>
    ''' Uses the same stored procedure and parameters as insert but keeps the line number already
    ''' held, so the row is addressed by the stored scope and the fetched line number.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
      Using mgr As ConnectionManager = ConnectionManager.GetManager()
        ' add parameters from instance variables
        Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "velvatix_ESN_InsertUpdate"
          AddInsertParameters(cm)
          ' execute the SPROC
          cm.ExecuteNonQuery()
        End Using

      End Using
    End Sub

    ''' <summary>
    ''' CSLA calls this when a deleted object is saved. It reuses the criteria-based delete with
    ''' this object's own line number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
      DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
      Using mgr As ConnectionManager = ConnectionManager.GetManager()
        Using cm As SqlCommand = mgr.Connection.CreateSQLCommand()
          ' CommandType is left at its default of Text, which this plain DELETE statement needs.
          ' The scope comes from this instance's field, not from the criteria.
          cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_SOCIAL_NETWORK WHERE DTB=@DTB AND LINE_NO=@LINE_NO</SqlText>.Value.Trim()
          cm.Parameters.AddWithValue("@DTB", _DTB)
          cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Runs after every data-portal call, but clears the info-list cache only when executing on the
    ''' server, so the server process's cached list does not return stale rows.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
      If (ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server) Then
        ESNInfoList.InvalidateCache()
      End If
    End Sub

#End Region ' Data Access

    ''' <summary>
    ''' Answers from the cached ESNInfoList, not from the database, so a row inserted by another
    ''' process may not be seen until that cache is rebuilt.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
      Dim key As Integer = pLineNo.ToInteger()
      Dim x As ESNInfo = Nothing
      Return ESNInfoList.ContainsCode(key, x)
    End Function

    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
      ' Queries the database directly, unlike Exists. The current scope code is embedded as a
      ' quoted literal with its single quotes doubled, and the line number is embedded as an
      ' integer. Any count above zero means the key is taken.
      Dim sSQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_SOCIAL_NETWORK WHERE DTB='<%= If(Context.velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''") %>' AND LINE_NO=<%= pLineNo %></SqlText>.Value.Trim()
      Dim cnt As Integer = SQLCommander.GetScalarInteger(sSQL, String.Empty)
      Return (cnt > 0)
    End Function

#End Region ' Business Methods

    ''' <summary>
    ''' Gives the generic part framework the same cloning as CloneESN, including its numeric ID
    ''' requirement.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
      Return CloneESN(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
      Return GetBO(id)
    End Function

    ''' <summary>
    ''' Routes the interface call through getBO1 to GetBO, so the ID must be numeric text.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
      Return getBO1(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
      Return Action.StandardReferenceCommands
    End Function

    ' tên đầy đủ - has no meaning here
    Function myFullName() As String Implements IGenPartObject.myFullName
      Return GetType(ESN).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
      Return GetType(ESN).ToString.Leaf
    End Function

    ''' <summary>
    ''' Hands the generic framework the shared info list rather than a fresh query.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
      Return ESNInfoList.GetESNInfoList()
    End Function

#Region " IDNamePair Impelement "

    ''' <summary>
    ''' The reference joins the Leaf of the type name, "#", and the employee code. Because it uses
    ''' the employee code rather than the line number, all contacts of one employee share the same
    ''' reference.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
      Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _emplCode)
    End Function

    ''' <summary>
    ''' With no placeholders, String.Format returns the Leaf of the type name unchanged.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
      Return String.Format(Me.GetType.ToString.Leaf)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' tbl06 - ESN: Employee Social Networking
  ''' </summary>
  <Serializable()> _
   Public Class ESNInfo _
                 : Inherits ReadOnlyBase(Of ESNInfo) _
                 : Implements IComparable _
                 : Implements IInfo

#Region " Business Methods "

    Private _lineNo As Integer
    Public ReadOnly Property LineNo() As Integer
      Get
        Return _lineNo
      End Get
    End Property

    Private _emplCode As String = String.Empty
    Public ReadOnly Property EmplCode() As String
      Get
        Return _emplCode
      End Get
    End Property

    ''' <summary>
    ''' Looked up through EMPInfoList on every read rather than being stored when the row is loaded.
    ''' </summary>
    Public ReadOnly Property EmplName() As String
      Get
        Return EMPInfoList.GetDescription(_emplCode)
      End Get
    End Property

    Private _cntType As String = String.Empty
    Public ReadOnly Property CntType() As String
      Get
        Return _cntType
      End Get
    End Property

    Private _contactId As String = String.Empty
    Public ReadOnly Property ContactId() As String
      Get
        Return _contactId
      End Get
    End Property

    Private _contactName As String = String.Empty
    Public ReadOnly Property ContactName() As String
      Get
        Return _contactName
      End Get
    End Property

    Private _nickName As String = String.Empty
    Public ReadOnly Property NickName() As String
      Get
        Return _nickName
      End Get
    End Property

    Private _occupation As String = String.Empty
    Public ReadOnly Property Occupation() As String
      Get
        Return _occupation
      End Get
    End Property

    Private _address As String = String.Empty
    Public ReadOnly Property Address() As String
      Get
        Return _address
      End Get
    End Property

    Private _phone1 As String = String.Empty
    Public ReadOnly Property Phone1() As String
      Get
        Return _phone1
      End Get
    End Property

    Private _web As String = String.Empty
    Public ReadOnly Property Web() As String
      Get
        Return _web
      End Get
    End Property

    Private _email As String = String.Empty
    Public ReadOnly Property Email() As String
      Get
        Return _email
      End Get
    End Property

    Private _im As String = String.Empty
    Public ReadOnly Property Im() As String
      Get
        Return _im
      End Get
    End Property

    Private _dob As New velvatix.Helper.SmartDate()
    ''' <summary>
    ''' Formatted as year-month-day text, unlike ESN, which returns the SmartDate's Text.
    ''' </summary>
    Public ReadOnly Property Dob() As String
      Get
        Return _dob.ToString("yyyy-MM-dd")
      End Get
    End Property

    ''' <summary>
    ''' Defaults to empty, unlike ESN's "Y", so an info object built by EmptyESNInfo reports Alive
    ''' as False.
    ''' </summary>
    Private _alive As String = String.Empty
    Public ReadOnly Property Alive() As Boolean
      Get
        Return _alive.Equals("Y", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    Private _isEmergency As String = String.Empty
    Public ReadOnly Property IsEmergency() As Boolean
      Get
        Return _isEmergency.Equals("Y", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    Private _relEmplCode As String = String.Empty
    Public ReadOnly Property RelEmplCode() As String
      Get
        Return _relEmplCode
      End Get
    End Property

    Private _notes As String = String.Empty
    Public ReadOnly Property Notes() As String
      Get
        Return _notes
      End Get
    End Property

    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
      Get
        Return _updated
      End Get
    End Property

    Private _updatedBy As String = String.Empty
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
      Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
      Dim idv As String = IDObject.ToString.Trim()
      Dim ID As Integer = CInt(Nz(idv, 0))
      If _lineNo < ID Then
        Return -1
      ElseIf _lineNo > ID Then
        Return 1
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' The integer line number is converted to text on return, for example 42 becomes "42". LookUp
    ''' gives the employee code and Description gives the contact name for generic pickers.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
      Get
        Return _lineNo
      End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
      Get
        Return _emplCode
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
      Get
        Return _contactName
      End Get
    End Property

    ''' <summary>
    ''' An instance method that clears the shared list cache, affecting every reader of ESNInfoList,
    ''' not just this item.
    ''' </summary>
    Public Sub InvalidateCache()
      ESNInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Friend so that only code in this assembly, such as the list loader, can build items from
    ''' LINQ rows.
    ''' </summary>
    Friend Shared Function GetESNInfo(ByVal dr As velvatix_HR_ESN) As ESNInfo
      Return New ESNInfo(dr)
    End Function

    ''' <summary>
    ''' Produces a placeholder that carries only a line number, with every other field at its
    ''' default.
    ''' </summary>
    Friend Shared Function EmptyESNInfo(Optional ByVal pLineNo As Integer = 0) As ESNInfo
      Dim c As New ESNInfo()
      With c
        ._lineNo = pLineNo
      End With
      Return c
    End Function

    ''' <summary>
    ''' Copies a row the same way ESN's fetch does, trimming every text column, so the editable and
    ''' read-only forms hold identical values for the same row.
    ''' </summary>
    Private Sub New(ByVal _row As velvatix_HR_ESN)
      _lineNo = _row.LINE_NO
      _emplCode = _row.EMPL_CODE.Trim()
      _cntType = _row.CNT_TYPE.Trim()
      _contactId = _row.CONTACT_ID.Trim()
      _contactName = _row.CONTACT_NAME.Trim()
      _nickName = _row.NICK_NAME.Trim()
      _occupation = _row.OCCUPATION.Trim()
      _address = _row.ADDRESS.Trim()
      _phone1 = _row.PHONE1.Trim()
      _web = _row.WEB.Trim()
      _email = _row.EMAIL.Trim()
      _im = _row.IM.Trim()
      _dob.Text = CStr(_row.DOB)
      _alive = _row.ALIVE.Trim()
      _isEmergency = _row.IS_EMERGENCY.Trim()
      _relEmplCode = _row.REL_EMPL_CODE.Trim()
      _notes = _row.NOTES.Trim()
      _updated = _row.UPDATED
      _updatedBy = _row.UPDATED_BY.Trim()
    End Sub

    ''' <summary>
    ''' Used only by EmptyESNInfo, which then sets the line number itself.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

  End Class

End Namespace
