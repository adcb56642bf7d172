' Editable CSLA business object for one mapping row, stored in the shared velvatix_RFMSC table
' under the current business-entity code and a fixed table code, and keyed by KEY_FIELDS. Callers
' get instances from the shared factories, which go through the data portal to the Create, Fetch
' and Delete handlers; Save goes to Insert or Update, and both write through one stored procedure.
' All non-key properties are packed by ClassSchema into the single PSM_DATA string on write and
' unpacked from it on read. Every database operation filters on _DTB, which is captured from
' velvatixContext when the object is constructed. The cached CATMAPInfoList is invalidated on save
' and after portal calls.
Imports System.Data.SqlClient
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Linq

<Serializable()> _
Public Class CATMAP
  Inherits Csla.BusinessBase(Of CATMAP)
  Implements IGenPartObject, IComparable

  ''' <summary>
  ''' Business-entity code captured at construction; every query and write filters on it, so an
  ''' object works against the entity that was current when it was built, not when it is saved.
  ''' </summary>
  Private _DTB As String = String.Empty
  ''' <summary>
  ''' Fixed table code that, together with _DTB and the key, identifies this class's rows in the
  ''' shared table.
  ''' </summary>
  Const _VELVATIX_TB As String = "CAM"

  #Region " Business Rules "
  ''' <summary>
  ''' LookupCategory is required whatever the schema field list says.
  ''' </summary>
  Private Sub AddSharedCommonRules()
    ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "LookupCategory")
  End Sub

  Protected Overrides Sub AddBusinessRules()

    'this is where I'm manually inserting specific validation rules for particular cases
    Me.AddSharedCommonRules()

    ' Adds rules from the ClassSchema field list: a required check for each field flagged
    ' Required, and a regex match at priority 1 for each field with a pattern, so pattern checks
    ' run after the default-priority required checks.
    For Each field As ClassField In ClassSchema(Of CATMAP)._fieldList
      If field.Required Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, field.FieldName)
      End If
      If Not String.IsNullOrEmpty(field.RegexPattern) Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
      End If
    Next

    MyBase.AddBusinessRules()
  End Sub
  #End Region

  #Region " Factory Methods "
  ''' <summary>
  ''' Private, so instances come only from the factories or the data portal; it reads the current
  ''' business-entity code into _DTB.
  ''' </summary>
  Private Sub New()
    _DTB = velvatixContext.CurrentBECode
  End Sub

  ''' <summary>
  ''' Returns an unsaved object with no id, without going through the data portal or running the
  ''' validation rules, unlike NewCATMAP.
  ''' </summary>
  Public Shared Function BlankCATMAP() As CATMAP
      Return New CATMAP
  End Function

  Public Shared Function NewCATMAP(ByVal pFieldId As String) As CATMAP
    ' Refuses the create when the key already has a row in the database, and reports this as a
    ' SecurityException built from the NOACCESS message.
    If KeyDuplicated(pFieldId) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CATMAP")))
    Return DataPortal.Create(Of CATMAP)(New Criteria(pFieldId))
  End Function

  ''' <summary>
  ''' Trims the id before creating, so " A1 " is checked and stored as "A1"; NewCATMAP itself does
  ''' not trim.
  ''' </summary>
  Public Shared Shadows Function NewBO(ByVal ID As String) As CATMAP
    Dim tempId As String = ID.Trim
    Return NewCATMAP(tempId)
  End Function

  ''' <summary>
  ''' When no row matches, DataPortal_Fetch assigns nothing, so the returned object has empty
  ''' properties rather than raising an error.
  ''' </summary>
  Public Shared Function GetCATMAP(ByVal pFieldId As String) As CATMAP
    Return DataPortal.Fetch(Of CATMAP)(New Criteria(pFieldId))
  End Function

  ''' <summary>
  ''' Trims the id before fetching, which matches how NewBO stores keys.
  ''' </summary>
  Public Shared Shadows Function GetBO(ByVal ID As String) As CATMAP
    Dim tempId As String = ID.Trim
    Return GetCATMAP(tempId)
  End Function

    ''' <summary>
    ''' Deletes by key without loading the object first; the portal runs DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteCATMAP(ByVal pFieldId As String)
        DataPortal.Delete(New Criteria(pFieldId))
    End Sub
  #End Region

  ''' <summary>
  ''' Applies pending edits and clears the info-list cache before handing off to the base Save; it
  ''' throws when the object is invalid or has no changes, so callers must check IsDirty before
  ''' saving an unchanged object.
  ''' </summary>
  Public Overrides Function Save() As CATMAP
    If Me.IsDirty Then
      If Me.IsSavable Then
        ApplyEdit()
        CATMAPInfoList.InvalidateCache()
        Return MyBase.Save
      Else
        Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("CATMAP")))
      End If
    Else
      Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
    End If
  End Function

  ''' <summary>
  ''' Copies every field, puts in the trimmed new id and marks the copy new, so saving it writes a
  ''' row under the new key.
  ''' </summary>
  Public Overloads Function CloneCATMAP(ByVal ID As String) As CATMAP
    Dim bo As CATMAP = MyBase.Clone()
    Dim tempId As String = ID.Trim()
    bo._fieldId = tempId
    bo.MarkNew()
    bo.ApplyEdit()
    Return bo
  End Function

  #Region " Properties "
  ''' <summary>
  ''' Marks FieldId as the key for data-bound designers; it is read-only and set only by create,
  ''' fetch or clone.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property FieldId() As String
    Get
      Return _fieldId
    End Get
  End Property
  Private _fieldId As String = String.Empty

  Public Property LookupCategory() As String
    Get
      Return _lookupCategory
    End Get
    Set(ByVal Value As String)
      ' Throws if the caller lacks write permission; a Nothing value is stored as empty, and the
      ' change event fires only when the text differs, so assigning the same value leaves IsDirty
      ' unchanged.
      CanWriteProperty("LookupCategory", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _lookupCategory.Equals(Value) Then
        _lookupCategory = Value
        PropertyHasChanged("LookupCategory")
      End If
    End Set
  End Property
  Private _lookupCategory As String = String.Empty

  Public Property FieldDescriptn() As String
    Get
      Return _fieldDescriptn
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("FieldDescriptn", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _fieldDescriptn.Equals(Value) Then
        _fieldDescriptn = Value
        PropertyHasChanged("FieldDescriptn")
      End If
    End Set
  End Property
  Private _fieldDescriptn As String = String.Empty

  Public Property FieldHeader() As String
    Get
      Return _fieldHeader
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("FieldHeader", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _fieldHeader.Equals(Value) Then
        _fieldHeader = Value
        PropertyHasChanged("FieldHeader")
      End If
    End Set
  End Property
  Private _fieldHeader As String = String.Empty

  Public Property NonValidated() As Boolean
    Get
      ' Stored as "Y" for true and empty for false; the read ignores case, so a "y" loaded from
      ' data also reads as true.
      Return _nonValidated.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal Value As Boolean)
      CanWriteProperty("NonValidated", True)
      ' Compares against the current boolean, not the raw text, so setting true on a stored "y"
      ' raises no change.
      If Not NonValidated = Value Then
        If Value Then _nonValidated = "Y" Else _nonValidated = String.Empty
        PropertyHasChanged("NonValidated")
      End If
    End Set
  End Property
  Private _nonValidated As String = String.Empty

  Public Property IsMultiValue() As Boolean
    Get
      Return _isMultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal Value As Boolean)
      CanWriteProperty("IsMultiValue", True)
      If Not IsMultiValue = Value Then
        If Value Then _isMultiValue = "Y" Else _isMultiValue = String.Empty
        PropertyHasChanged("IsMultiValue")
      End If
    End Set
  End Property
  Private _isMultiValue As String = String.Empty

  ''' <summary>
  ''' CSLA uses this id for the identity and equality of the business object.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _fieldId
  End Function

  ''' <summary>
  ''' Compares the trimmed id with the argument's trimmed ToString text; for example, id " B"
  ''' against "A " returns 1, and a Nothing argument throws.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim tmpStr As String = IDObject.ToString
    Dim tstr As String = tmpStr.Trim
    If Me._fieldId.Trim < tstr Then Return -1
    If Me._fieldId.Trim > tstr Then Return 1
    Return 0
  End Function
  #End Region

  #Region " Data Access "

  ''' <summary>
  ''' Carries the key across the data portal; it is serializable so it can travel to a remote
  ''' server.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _fieldId As String = String.Empty

    Public Sub New(ByVal pFieldId As String)
      _fieldId = pFieldId
    End Sub
  End Class

  #Region " Create "
  ''' <summary>
  ''' RunLocal keeps creation on the caller's side, since it only sets the key and runs the rules
  ''' without touching the database.
  ''' </summary>
  <RunLocal()> _
  Private Sub DataPortal_Create(ByVal criteria As Criteria)
    _fieldId = criteria._fieldId
    ValidationRules.CheckRules()
  End Sub
  #End Region

  #Region " Fetch "

  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

    ' Matches on the entity code, the table code and the criteria key as passed; only the first
    ' matching row is loaded, and each field is unpacked from PSM_DATA and trimmed.
    Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext

      Dim _list = From _CATMAP In CTX.DataContext.velvatix_RFMSCs _
                  Where _CATMAP.VELVATIX_DB = _DTB And _CATMAP.VELVATIX_TB = _VELVATIX_TB And _CATMAP.KEY_FIELDS = criteria._fieldId

      For Each _CATMAP In _list
        _fieldId = _CATMAP.KEY_FIELDS.Trim
        _lookupCategory = ClassSchema(Of CATMAP).GetSubData("_lookupCategory", _CATMAP.PSM_DATA).Trim
        _fieldHeader = ClassSchema(Of CATMAP).GetSubData("_fieldHeader", _CATMAP.PSM_DATA).Trim
        _fieldDescriptn = ClassSchema(Of CATMAP).GetSubData("_fieldDescriptn", _CATMAP.PSM_DATA).Trim
        _nonValidated = ClassSchema(Of CATMAP).GetSubData("_nonValidated", _CATMAP.PSM_DATA).Trim
        _isMultiValue = ClassSchema(Of CATMAP).GetSubData("_isMultiValue", _CATMAP.PSM_DATA).Trim
        Exit For
      Next

    End Using

  End Sub
  #End Region

  #Region " Insert "
  Protected Overrides Sub DataPortal_Insert()
    Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext

      ' Builds one PSM_DATA string by adding each property under its field-name key, the reverse
      ' of the unpacking in DataPortal_Fetch.
      Dim _s As String = ""
      ClassSchema(Of CATMAP).SetSubData("_lookupCategory", _lookupCategory.Trim, _s)
      ClassSchema(Of CATMAP).SetSubData("_fieldHeader", _fieldHeader.Trim, _s)
      ClassSchema(Of CATMAP).SetSubData("_fieldDescriptn", _fieldDescriptn, _s)
      ClassSchema(Of CATMAP).SetSubData("_nonValidated", _nonValidated.Trim, _s)
      ClassSchema(Of CATMAP).SetSubData("_isMultiValue", _isMultiValue.Trim, _s)

      ' Writes the row through the InsertUpdate stored procedure with today's date converted by
      ' ToSunDate and an empty fourth argument.
      CTX.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _VELVATIX_TB, _fieldId, "", Today.ToSunDate, _s)

    End Using

  End Sub
  #End Region

  #Region " Update "

  ''' <summary>
  ''' Updates reuse the insert path, since the same stored procedure is called for new and existing
  ''' rows.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub
  #End Region

  #Region " Delete "
  ''' <summary>
  ''' Deleting a loaded object uses the same key-based delete as the shared DeleteCATMAP.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_fieldId))
  End Sub

  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext

      ' Removes every row matching the entity code, table code and key, then commits them in one
      ' SubmitChanges.
      Dim _list = From _CATMAP In CTX.DataContext.velvatix_RFMSCs _
                  Where _CATMAP.VELVATIX_DB = _DTB And _CATMAP.VELVATIX_TB = _VELVATIX_TB And _CATMAP.KEY_FIELDS = criteria._fieldId

      CTX.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(_list)
      CTX.DataContext.SubmitChanges()

    End Using

  End Sub
  #End Region

    ''' <summary>
    ''' Runs after each portal operation; the cache is cleared on the server side so that the
    ''' server's cached list does not keep rows that a create, save or delete has changed.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If (ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server) Then
            CATMAPInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Checks the cached info list, so it can lag behind the database; KeyDuplicated queries the
    ''' database instead.
    ''' </summary>
    Public Shared Function Exists(ByVal pFieldId As String) As Boolean
        Return (CATMAPInfoList.ContainsCode(pFieldId))
    End Function

    Public Shared Function KeyDuplicated(ByVal pFieldId As String) As Boolean
        ' Runs ExistsCommand through the data portal, so the query executes wherever the portal is
        ' configured to run.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pFieldId))
        Return cmd.Exists
    End Function

    Public Function GetBOObject(ByVal id As String) As Object Implements IGenPartObject.getBO
        Return GetBO(id)
    End Function
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(CATMAP).ToString
    End Function
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(CATMAP).ToString.Leaf
    End Function
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return CATMAPInfoList.GetCATMAPInfoList
  End Function

  #End Region

  ''' <summary>
  ''' Command that checks whether the database holds any row for a key under the current entity
  ''' code.
  ''' </summary>
  <Serializable()> _
  Private Class ExistsCommand
    Inherits Csla.CommandBase

    Public _DTB As String = String.Empty
    Public _fieldId As String = String.Empty

    Private mExists As Boolean
    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists
      End Get
    End Property

    Public Sub New(ByVal pFieldId As String)
      ' Captures the entity code on the caller's side, so the value travels with the serialized
      ' command to the server.
      _DTB = velvatixContext.CurrentBECode
      _fieldId = pFieldId
    End Sub

    Protected Overrides Sub DataPortal_Execute()
      Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext

        Dim _list = From _CATMAP In CTX.DataContext.velvatix_RFMSCs _
                    Where _CATMAP.VELVATIX_DB = _DTB And _CATMAP.VELVATIX_TB = _VELVATIX_TB And _CATMAP.KEY_FIELDS = _fieldId

        ' True when at least one row matches.
        mExists = _list.Count > 0
      End Using

    End Sub

  End Class

End Class
