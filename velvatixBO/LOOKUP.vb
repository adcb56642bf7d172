' LOOKUP is a CSLA editable object for one lookup entry, keyed by category plus code and scoped to
' the business-entity code read from velvatixContext when the object is built. Factory methods
' route through the data portal: create fills the key locally, fetch and delete use LINQ queries,
' and insert and update share one stored procedure. The ID string "category:code" from GetIdValue
' is what CompareTo, NewBO, GetBO and CloneLOOKUP split apart again. Saves and portal calls clear
' the LOOKUPInfoList cache so that the cached Exists checks and myQueryList see fresh data.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context

<Serializable()> _
Public Class LOOKUP
  Inherits BusinessBase(Of LOOKUP)
  Implements IGenPartObject, IComparable

  ''' <summary>
  ''' Business-entity code captured in the private constructor; every fetch, delete and insert
  ''' filters or writes on it, so one object only touches rows of the entity that was current when
  ''' it was built.
  ''' </summary>
  Private _DTB As String = String.Empty
  Private Const _SUNTB As String = ""

#Region "Business Properties and Methods"

  ''' <summary>
  ''' First key part, marked as a key field for data binding; it is read-only here and is only set
  ''' by the factories, the data portal and cloning.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property LookupCategory() As String
    Get
      Return _lookupCategory
    End Get
  End Property
  Private _lookupCategory As String = String.Empty

  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property Code() As String
    Get
      Return _code
    End Get
  End Property
  Private _code As String = String.Empty

  Public Property LookupAlt() As String
    Get
      Return _lookupAlt
    End Get
    Set(ByVal value As String)
      ' CanWriteProperty with True throws when the user may not write LookupAlt, so nothing below
      ' runs for such users.
      CanWriteProperty("LookupAlt", True)
      ' Nothing is turned into an empty string so the field never holds Nothing and the Equals
      ' call stays valid; setting the same value does not mark the object dirty.
      If value Is Nothing Then value = String.Empty
      If Not _lookupAlt.Equals(value) Then
        _lookupAlt = value
        PropertyHasChanged("LookupAlt")
      End If
    End Set
  End Property
  Private _lookupAlt As String = String.Empty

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

  Public Property Descriptn1() As String
    Get
      Return _descriptn1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Descriptn1", True)
      If value Is Nothing Then value = String.Empty
      If Not _descriptn1.Equals(value) Then
        _descriptn1 = value
        PropertyHasChanged("Descriptn1")
      End If
    End Set
  End Property
  Private _descriptn1 As String = String.Empty

  Public Property Status() As String
    Get
      Return _status
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Status", True)
      If value Is Nothing Then value = String.Empty
      If Not _status.Equals(value) Then
        _status = value
        PropertyHasChanged("Status")
      End If
    End Set
  End Property
  Private _status As String = String.Empty

  Public Property DataAccessGroup() As String
    Get
      Return _dag
    End Get
    Set(ByVal value As String)
      CanWriteProperty("DataAccessGroup", True)
      If value Is Nothing Then value = String.Empty
      If Not _dag.Equals(value) Then
        _dag = value
        PropertyHasChanged("DataAccessGroup")
      End If
    End Set
  End Property
  Private _dag As String = String.Empty

  ''' <summary>
  ''' Builds the trimmed identity "category:code", e.g. category " UNIT " and code "KG" give
  ''' "UNIT:KG"; the regex-based parsers elsewhere expect exactly this form.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _lookupCategory.Trim, _code.Trim)
  End Function

  ''' <summary>
  ''' IDObject's string form must hold at least one colon, or matches(1) is out of range and throws;
  ''' it orders by trimmed category first and only then by trimmed code.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim objcurrent As String = IDObject.ToString
    ' The second alternative matches the text before the first colon, and the first matches each
    ' run after a colon; "UNIT:KG" yields "UNIT" then "KG", and for "A:B:C" only "A" and "B" are
    ' used.
    Dim regex As Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<=[\:])[^\:]*|^[^\:]*")
    Dim matches As Text.RegularExpressions.MatchCollection = regex.Matches(objcurrent)
    Dim customerid As String = matches(0).Value.Trim
    Dim supplierid As String = matches(1).Value.Trim

    If _lookupCategory.Trim < customerid Then
      Return -1
    ElseIf _lookupCategory.Trim > customerid Then
      Return 1
    ElseIf _code.Trim < supplierid Then
      Return -1
    ElseIf _code.Trim > supplierid Then
      Return 1
    End If
    Return 0
  End Function

  ''' <summary>
  ''' Fails when the code is longer than the Len set for its category; with Len 3 the code "ABCD"
  ''' (4) is rejected, while a Len of 0 or less means no limit.
  ''' </summary>
  Private Shared Function LookupLenValidator( _
    ByVal Target As Object, _
    ByVal e As Validation.RuleArgs) As Boolean

    Dim m As LOOKUP = CType(Target, LOOKUP)

    Dim pKeyLen As Integer = CATEGORYInfoList.GetCATEGORYInfo(m.LookupCategory).Len
    If pKeyLen > 0 AndAlso m.Code.Length > pKeyLen Then
      e.Description = String.Format(SatResourceProxy.ResStr("Maximum lenght is {0} characters"), pKeyLen)
      Return False
    End If

    Return True
  End Function

#Region " Validation Rules "

  Private Sub AddSharedCommonRules()
    ValidationRules.AddRule(AddressOf LookupLenValidator, "Code")
    ' The data access group must pass UsrMan.DAInfoList.ContainsDAG.
    ValidationRules.AddRule(AddressOf UsrMan.DAInfoList.ContainsDAG, "DataAccessGroup")
  End Sub

  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()
    Dim fld As ClassField
    ' Rules come from the schema field list: required fields get StringRequired at priority 0 and
    ' fields with a pattern get RegExMatch at priority 1, so CSLA runs the required checks first.
    For Each fld In ClassSchema(Of LOOKUP)._fieldList
      If fld.Required Then
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
      End If

      If Not String.IsNullOrEmpty(fld.RegexPattern) Then
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
      End If

    Next
    MyBase.AddBusinessRules()
  End Sub

#End Region

#End Region

#Region " Construction "

  ''' <summary>
  ''' Private so objects come only from the factories, which fixes _DTB before any data access.
  ''' </summary>
  Private Sub New()
    _DTB = velvatixContext.CurrentBECode
  End Sub

#End Region

#Region " Factory Methods "

  ''' <summary>
  ''' Builds an object with no data portal call and no code; rules are checked at once so broken
  ''' rules show before the user types anything.
  ''' </summary>
  Public Shared Function BlankLOOKUP(Optional ByVal pCategory As String = "") As LOOKUP
    Dim blank As New LOOKUP
    blank._lookupCategory = pCategory
    blank.ValidationRules.CheckRules()
    Return blank
  End Function

  Public Shared Function NewLOOKUP(ByVal pCategory As String, ByVal pCode As String) As LOOKUP
    ' Asks the database, not the cache, whether the key exists, and refuses with a NOACCESS-style
    ' SecurityException instead of creating a duplicate.
    If KeyDuplicated(pCategory, pCode) Then
      Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LOOKUP")))
    End If

    Return DataPortal.Create(Of LOOKUP)(New Criteria(pCategory, pCode))
  End Function

  ''' <summary>
  ''' Splits an "category:code" ID as CompareTo does; an ID without a colon throws before NewLOOKUP
  ''' is reached.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As LOOKUP
    Dim objcurrent As String = ID
    Dim regex As Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<=[\:])[^\:]*|^[^\:]*")
    Dim matches As Text.RegularExpressions.MatchCollection = regex.Matches(objcurrent)
    Dim customerid As String = matches(0).Value.Trim
    Dim supplierid As String = matches(1).Value.Trim
    Return NewLOOKUP(customerid, supplierid)
  End Function

  Public Shared Function GetLOOKUP(ByVal pCategory As String, ByVal pCode As String) As LOOKUP
    Return DataPortal.Fetch(Of LOOKUP)(New Criteria(pCategory, pCode))
  End Function

  Public Shared Function GetBO(ByVal ID As String) As LOOKUP
    Dim objcurrent As String = ID
    Dim regex As Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<=[\:])[^\:]*|^[^\:]*")
    Dim matches As Text.RegularExpressions.MatchCollection = regex.Matches(objcurrent)
    Dim customerid As String = matches(0).Value.Trim
    Dim supplierid As String = matches(1).Value.Trim
    Return GetLOOKUP(customerid, supplierid)
  End Function

  Public Shared Sub DeleteLOOKUP(ByVal pCategory As String, ByVal pCode As String)
    DataPortal.Delete(New Criteria(pCategory, pCode))
  End Sub

  ''' <summary>
  ''' Both checks throw a ValidationException, so an unchanged or invalid object never reaches the
  ''' data portal.
  ''' </summary>
  Public Overrides Function Save() As LOOKUP
    If Not IsDirty Then
      Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    End If

    If Not IsSavable Then
      Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LOOKUP")))
    End If

    ' Commits pending edit levels so the base Save does not fail while an edit is still open.
    ApplyEdit()

    ' The cache is cleared before the save as well as on the server after it, so a client-side
    ' LOOKUPInfoList does not keep the old row.
    LOOKUPInfoList.InvalidateCache()

    Return MyBase.Save()
  End Function

#End Region

#Region " Clone "

  Public Function CloneLOOKUP(ByVal ID As String) As LOOKUP
    Dim objcurrent As String = ID
    Dim regex As Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<=[\:])[^\:]*|^[^\:]*")
    Dim matches As Text.RegularExpressions.MatchCollection = regex.Matches(objcurrent)
    Dim customerid As String = matches(0).Value.Trim
    Dim supplierid As String = matches(1).Value.Trim
    Return CloneLOOKUP(customerid, supplierid)
  End Function

  Public Function CloneLOOKUP(ByVal pCategory As String, ByVal pCode As String) As LOOKUP
    ' Copies this object, including _DTB and all values, then gives the copy the new key; MarkNew
    ' makes its next save an insert through the data portal.
    Dim cloned As LOOKUP = MyBase.Clone
    cloned._lookupCategory = pCategory
    cloned._code = pCode
    cloned.MarkNew()
    cloned.ApplyEdit()
    'return the new object
    Return cloned
  End Function

#End Region

#Region " Data Access "

#Region " Criteria "

  ''' <summary>
  ''' Carries the two key parts through the data portal, which may serialize it to a server.
  ''' </summary>
  <Serializable()> _
    Private Class Criteria
    Public _category As String = String.Empty
    Public _code As String = String.Empty
    Sub New(ByVal pCategory As String, _
            ByVal pCode As String)
      _category = pCategory
      _code = pCode
    End Sub
  End Class

#End Region

#Region " Create "

  ''' <summary>
  ''' RunLocal keeps creation on the client, because it only copies the key and checks rules without
  ''' reading data.
  ''' </summary>
  <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    _lookupCategory = criteria._category
    _code = criteria._code

    ValidationRules.CheckRules()
  End Sub

#End Region

#Region " Fetch "

  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using ctx = ContextManager(Of LOOKUPsDataContext).GetDataContext
      Dim result = From LOOKUP In ctx.DataContext.velvatix_LOOKUPs _
                   Where LOOKUP.DTB = _DTB AndAlso LOOKUP.LOOKUP_CATEGORY = criteria._category AndAlso LOOKUP.CODE = criteria._code
      ' At most one row is expected for DTB plus key; if none matches, every field keeps its empty
      ' default and no error is raised.
      For Each crow In result
        'Database fields read here.
        _lookupCategory = crow.LOOKUP_CATEGORY.Trim
        _code = crow.CODE.Trim
        _lookupAlt = crow.LOOKUP_ALT.Trim
        _descriptn = crow.DESCRIPTN.Trim
        _descriptn1 = crow.DESCRIPTN1.Trim

        ' STATUS holds packed sub-values: the data access group and the status are both pulled out
        ' of this one column through the class schema.
        Dim subval As String = crow.STATUS
        _dag = ClassSchema(Of LOOKUP).GetSubData("_dag", subval).Trim
        _status = ClassSchema(Of LOOKUP).GetSubData("_status", subval).Trim
      Next
    End Using
  End Sub

#End Region

#Region " Insert "

  Protected Overrides Sub DataPortal_Insert()
    Using mn = ConnectionManager.GetManager
      Using cm = mn.Connection.CreateCommand
        cm.CommandType = CommandType.StoredProcedure
        ' The same procedure serves inserts and updates, so it must decide by key whether the row
        ' exists.
        cm.CommandText = "velvatix_LOOKUP_InsertUpdate"
        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
    'velvatix fields
    cm.Parameters.AddWithValue("@DTB", _DTB)

    cm.Parameters.AddWithValue("@LOOKUP_CATEGORY", _lookupCategory.Trim)
    cm.Parameters.AddWithValue("@CODE", _code.Trim)
    cm.Parameters.AddWithValue("@LOOKUP_ALT", _lookupAlt.Trim)
    cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
    cm.Parameters.AddWithValue("@DESCRIPTN1", _descriptn1.Trim)

    ' SetSubData builds subval from _status and _dag, the reverse of the split in
    ' DataPortal_Fetch, and the result is sent as the single STATUS value.
    Dim subval As String = String.Empty
    ClassSchema(Of LOOKUP).SetSubData("_status", _status, subval)
    ClassSchema(Of LOOKUP).SetSubData("_dag", _dag, subval)
    'get status
    cm.Parameters.AddWithValue("@STATUS", subval)
  End Sub

#End Region

#Region " Update "

  Protected Overrides Sub DataPortal_Update()

    ' An update reuses the insert path unchanged.
    DataPortal_Insert()

  End Sub

#End Region

#Region " DeleteSelf "

  Protected Overrides Sub DataPortal_DeleteSelf()
    ' Deletes by the object's current key, scoped like the others to its _DTB.
    DataPortal_Delete(New Criteria(_lookupCategory, _code))
  End Sub

#End Region

#Region " Delete "

  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using ctx = ContextManager(Of LOOKUPsDataContext).GetDataContext
      Dim q = From LOOKUP In ctx.DataContext.velvatix_LOOKUPs _
              Where LOOKUP.DTB = _DTB AndAlso LOOKUP.LOOKUP_CATEGORY = criteria._category AndAlso LOOKUP.CODE = criteria._code
      ' Queues every matching row; SubmitChanges then runs the deletes, and a key with no row
      ' simply deletes nothing.
      ctx.DataContext.velvatix_LOOKUPs.DeleteAllOnSubmit(q)
      ctx.DataContext.SubmitChanges()
    End Using
  End Sub

#End Region

#End Region

#Region " ExistsCommand "

  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
    ' Runs only where the portal code executed on the server, so the server-side cache is cleared
    ' after each create, fetch, update or delete.
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      LOOKUPInfoList.InvalidateCache()
    End If
  End Sub

  ''' <summary>
  ''' Looks the ID up in the cached LOOKUPInfoList, not the database, so it can lag behind rows
  ''' changed elsewhere.
  ''' </summary>
  Public Shared Function Exists(ByVal ID As String) As Boolean
    Dim objcurrent As String = ID
    Dim info As LOOKUPInfo = Nothing
    Return LOOKUPInfoList.ContainsID(objcurrent, info)
  End Function

  Public Shared Function Exists(ByVal pCategory As String, _
                                ByVal pCode As String) As Boolean

    Dim obj As LOOKUPInfo = Nothing

    If LOOKUPInfoList.ContainsCode(pCategory, pCode, obj) Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Unlike Exists, this goes to the database through ExistsCommand on each call.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pCategory As String, _
                                       ByVal pCode As String) As Boolean
    Return DataPortal.Execute(Of ExistsCommand) _
                (New ExistsCommand(pCategory, pCode)).Exists
  End Function

  <Serializable()> _
Private Class ExistsCommand
    Inherits CommandBase

    Public _DTB As String = String.Empty
    Public _category As String = String.Empty
    Public _code As String = String.Empty
    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists
      End Get
    End Property
    Private mExists As Boolean

    Public Sub New(ByVal pCategory As String, _
                   ByVal pCode As String)

      ' The entity code is taken on the calling side and travels with the command, so the query
      ' uses the caller's context.
      _DTB = velvatixContext.CurrentBECode
      _category = pCategory
      _code = pCode

    End Sub

    Protected Overrides Sub DataPortal_Execute()

      Using ctx = ContextManager(Of LOOKUPsDataContext).GetDataContext
        Dim command = From row In ctx.DataContext.velvatix_LOOKUPs _
                      Where row.DTB = _DTB AndAlso row.LOOKUP_CATEGORY = _category AndAlso row.CODE = _code

        ' True when at least one row has this DTB, category and code.
        mExists = (command.Count > 0)

      End Using
    End Sub
  End Class

#End Region


  Public Function GetBusinessObject(ByVal id As String) As Object Implements IGenPartObject.getBO
    Return GetBO(id)
  End Function

  Public Function myCommands() As String() Implements IGenPartObject.myCommands
    Return velvatix.Helper.Action.StandardReferenceCommands
  End Function


  'Both are unnecessary as long as BO = DbName 
  Public Function myFullName() As String Implements IGenPartObject.myFullName
    Return GetType(LOOKUP).ToString
  End Function

  Public Function myName() As String Implements IGenPartObject.myName
    Return GetType(LOOKUP).ToString.Leaf
  End Function

  ''' <summary>
  ''' With no category every cached entry is returned; otherwise only entries whose category equals
  ''' this object's category exactly, using String.Equals.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    If String.IsNullOrEmpty(_lookupCategory) Then
      Return LOOKUPInfoList.GetLOOKUPInfoList
    End If
    Return (From info In LOOKUPInfoList.GetLOOKUPInfoList
           Where info.LookupCategory.Equals(_lookupCategory)).ToList
  End Function

End Class
