' Keeps one record, a code plus a description and three selection, regex-flag and name triples, as
' a row in a shared settings table. Rows are filtered by business entity code, the blp type marker
' and the key. PBD is the editable object: the data portal methods pack every field but the code
' into the PSM_DATA block with ClassSchema SetSubData and unpack it with GetSubData. Setting a
' Selection property raises PropertyChanged, and PBD_PropertyChanged then fills the matching Name
' through DetectName. PBDInfo is the read-only snapshot built from the same row. Saves and portal
' calls clear the PBDInfoList cache so list readers reload.
#If Not SILVERLIGHT Then

Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports velvatix.Helper
Imports velvatix.Helper.Constants
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA



Namespace PB

<Serializable()> _
Public Class PBD
  Inherits BusinessBase(Of PBD)
  Implements velvatix.Helper.IGenPartObject, System.IComparable

  ''' <summary>
  ''' Business entity code taken once in the constructor; every fetch, insert and delete filters the
  ''' VELVATIX_DB column by it, so an object keeps using the entity that was current when it was
  ''' built.
  ''' </summary>
  Private _DTB As String = String.Empty

#Region " Business Properties and Methods "

#Region " Properties "

  ''' <summary>
  ''' Marks this entry type's rows in the shared settings table, through the VELVATIX_TB column.
  ''' </summary>
  Public Const blp As String = "PBD"

  ' internal data
  Private _pbCode As String = String.Empty
  ''' <summary>
  ''' Every value is held as a string; the three regex flags hold "Y" for true and an empty string
  ''' for false.
  ''' </summary>
  Private _descriptn As String = String.Empty
  Private _selection1 As String = String.Empty
  ''' <summary>
  ''' Setting a flag stores an upper-case "Y", while reading also accepts a stored lower-case "y" as
  ''' true.
  ''' </summary>
  Private _isRegex1 As String = String.Empty
  Private _selection2 As String = String.Empty
  Private _name1 As String = String.Empty
  Private _name2 As String = String.Empty
  Private _name3 As String = String.Empty
  Private _isRegex2 As String = String.Empty
  Private _selection3 As String = String.Empty
  Private _isRegex3 As String = String.Empty

  ' --------------------------------
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property PbCode() As String
    Get
      Return _pbCode
    End Get
  End Property


  ''' <summary>
  ''' Each string setter maps Nothing to empty, so fields are never Nothing and Equals is safe.
  ''' PropertyHasChanged runs only on a real change; it marks the object dirty, rechecks that
  ''' property's rules and raises PropertyChanged. CanWriteProperty with True throws when the user
  ''' may not write the property.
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


  ''' <summary>
  ''' Changing this value raises PropertyChanged, and PBD_PropertyChanged then overwrites _name1
  ''' with the name DetectName finds for the new selection.
  ''' </summary>
  Public Property Selection1() As String
    Get
      Return _selection1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Selection1", True)
      If value Is Nothing Then value = String.Empty
      If Not _selection1.Equals(value) Then
        _selection1 = value
        PropertyHasChanged("Selection1")
      End If
    End Set
  End Property


  Public Property IsRegex1() As Boolean
    Get
      Return _isRegex1.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      CanWriteProperty("IsRegex1", True)
      ' Not applies to the whole comparison, so the flag is rewritten only when "stored value is
      ' Y" differs from the new value.
      If Not (_isRegex1 = "Y") = value Then
        If value Then
          _isRegex1 = "Y"
        Else
          _isRegex1 = String.Empty
        End If
        PropertyHasChanged("IsRegex1")
      End If
    End Set
  End Property


  Public Property Selection2() As String
    Get
      Return _selection2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Selection2", True)
      If value Is Nothing Then value = String.Empty
      If Not _selection2.Equals(value) Then
        _selection2 = value
        PropertyHasChanged("Selection2")
      End If
    End Set
  End Property


  ''' <summary>
  ''' A name set here is replaced the next time Selection1 changes, so set it after the selection to
  ''' keep a custom name.
  ''' </summary>
  Public Property Name1() As String
    Get
      Return _name1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Name1", True)
      If value Is Nothing Then value = String.Empty
      If Not _name1.Equals(value) Then
        _name1 = value
        PropertyHasChanged("Name1")
      End If
    End Set
  End Property


  Public Property Name2() As String
    Get
      Return _name2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Name2", True)
      If value Is Nothing Then value = String.Empty
      If Not _name2.Equals(value) Then
        _name2 = value
        PropertyHasChanged("Name2")
      End If
    End Set
  End Property


  Public Property Name3() As String
    Get
      Return _name3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Name3", True)
      If value Is Nothing Then value = String.Empty
      If Not _name3.Equals(value) Then
        _name3 = value
        PropertyHasChanged("Name3")
      End If
    End Set
  End Property


  Public Property IsRegex2() As Boolean
    Get
      Return _isRegex2.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      CanWriteProperty("IsRegex2", True)
      If Not (_isRegex2 = "Y") = value Then
        If value Then
          _isRegex2 = "Y"
        Else
          _isRegex2 = String.Empty
        End If
        PropertyHasChanged("IsRegex2")
      End If
    End Set
  End Property


  Public Property Selection3() As String
    Get
      Return _selection3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Selection3", True)
      If value Is Nothing Then value = String.Empty
      If Not _selection3.Equals(value) Then
        _selection3 = value
        PropertyHasChanged("Selection3")
      End If
    End Set
  End Property


  Public Property IsRegex3() As Boolean
    Get
      Return _isRegex3.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      CanWriteProperty("IsRegex3", True)
      If Not (_isRegex3 = "Y") = value Then
        If value Then
          _isRegex3 = "Y"
        Else
          _isRegex3 = String.Empty
        End If
        PropertyHasChanged("IsRegex3")
      End If
    End Set
  End Property


  ''' <summary>
  ''' Used to return value for internal equality and hashcode generation
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _pbCode
  End Function

  ''' <summary>
  ''' Both sides are trimmed and compared with VB string operators, so "AB " and " AB" give 0. The
  ''' argument is read through ToString, so a plain code string works and Nothing throws.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim IDObj As String = IDObject.ToString
    Dim stringID = IDObj.Trim
    If _pbCode.Trim < stringID Then
      Return -1
    ElseIf _pbCode.Trim > stringID Then
      Return 1
    Else
      Return 0
    End If
  End Function

#End Region

#Region " Validation Rules "

  Private Sub AddSharedCommonRules()
  End Sub

  ''' <summary>
  ''' Rules come from the ClassSchema field list: required fields get StringRequired at priority 0,
  ''' fields with a pattern get RegExMatch at priority 1, and fields whose name is a CATMAP code get
  ''' a live-code lookup at priority 2.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()

    AddSharedCommonRules()


    For Each _classF As BusinessRules.ClassField In ClassSchema(Of PBD)._FieldList
      If _classF.Required Then
        Me.ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, _
                                    _classF.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(_classF.RegexPattern) Then
        Me.ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                    New Csla.Validation.CommonRules.RegExRuleArgs(_classF.FieldName, _
                                                                  _classF.RegexPattern), 1)
      End If
      Dim cm As CATMAPInfo = Nothing
      If CATMAPInfoList.ContainsCode(_classF.FieldName, cm) Then _
        Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _
                                   _classF.FieldName, 2)

    Next

    MyBase.AddBusinessRules()


  End Sub

#End Region

#End Region

#Region " Common Methods "

  ''' <summary>
  ''' Private so that instances come only from the factories or the data portal; this is where the
  ''' entity code is fixed.
  ''' </summary>
  Private Sub New()

    _DTB = velvatixContext.CurrentBECode

  End Sub

  ''' <summary>
  ''' Bypasses the data portal, so the result has an empty code and no rule check has run yet.
  ''' </summary>
  Public Shared Function BlankPBD() As PBD
    Return New PBD()
  End Function

  ''' <summary>
  ''' The database is queried first through KeyDuplicated; an existing row for this key under the
  ''' current entity throws before any object is built. The key is passed on untrimmed.
  ''' </summary>
  Public Shared Function NewPBD(ByVal pPbCode As String) As PBD

    If KeyDuplicated(pPbCode) Then
      Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), _
                                          ResStr("PBD")))
    End If
    Return DataPortal.Create(Of PBD)(New Criteria(pPbCode))
  End Function

  ''' <summary>
  ''' Trims the id before delegating; a Nothing id throws here.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As PBD
    Dim stringID = ID.Trim
    Return NewPBD(stringID)
  End Function

  ''' <summary>
  ''' If no row matches, DataPortal_Fetch assigns nothing, so the object returned has empty fields,
  ''' including an empty PbCode.
  ''' </summary>
  Public Shared Function GetPBD(ByVal pPbCode As String) As PBD
    Return DataPortal.Fetch(Of PBD)(New Criteria(pPbCode))
  End Function

  Public Shared Function GetBO(ByVal ID As String) As PBD
    Dim stringID = ID.Trim
    Return GetPBD(stringID)
  End Function

  Public Shared Sub DeletePBD(ByVal pPbCode As String)
    DataPortal.Delete(New Criteria(pPbCode))
  End Sub

  ''' <summary>
  ''' Throws when there is nothing to save or the rules are broken. ApplyEdit commits any open edit
  ''' level before the base Save, and the cache is cleared on the calling side here;
  ''' DataPortal_OnDataPortalInvokeComplete clears it on the server.
  ''' </summary>
  Public Overrides Function Save() As PBD
    If Not MyBase.IsDirty Then
      Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
    End If
    If Not Me.IsSavable Then
      Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), _
                                          ResStr("PBD")))
    End If
    Me.ApplyEdit()
    PBDInfoList.InvalidateCache()
    Return MyBase.Save()


  End Function

  ''' <summary>
  ''' Clone copies the whole object; OnDeserialized then reattaches the selection handler to the
  ''' copy. MarkNew sends the next save through DataPortal_Insert. No duplicate-key check runs,
  ''' unlike NewPBD.
  ''' </summary>
  Public Function ClonePBD(ByVal ID As String) As PBD
    Dim child As PBD = MyBase.Clone()
    Dim stringID = ID.Trim
    child._pbCode = stringID
    child.MarkNew()
    child.ApplyEdit()
    Return child
  End Function


#End Region

#Region " Data Access "

  ''' <summary>
  ''' Serializable so the key can travel to the server through the data portal.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _pbCode As String = String.Empty
    Public Sub New(ByVal pPbCode As String)
      _pbCode = pPbCode
    End Sub
  End Class

  ''' <summary>
  ''' RunLocal keeps creation on the client. CheckRules is needed so a new object reports broken
  ''' rules, for example an empty required field, before the user edits it.
  ''' </summary>
  <RunLocal()> _
  Private Sub DataPortal_Create(ByVal criteria As Criteria)
    ' mark values here
    _pbCode = criteria._pbCode

    ' side-effects -needs this
    ValidationRules.CheckRules()

  End Sub

  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
    ' criteria parameters two types.
    '
    ' Type 1 : a column value to be put in KEY_FIELDS
    '
    ' Type 2 : default value of PSM_DATA(optional)

    Using _ctx = ContextManager(Of velvatix.BO.REF_DATADataContext).GetDataContext

      ' Matches the current entity, this type's marker and the exact key string, so a key with
      ' different padding finds nothing.
      Dim _PBDs = From cc In _ctx.DataContext.velvatix_RFMSCs _
      Where cc.VELVATIX_DB = _DTB AndAlso cc.VELVATIX_TB = blp _
       AndAlso cc.KEY_FIELDS = criteria._pbCode _
       Select cc


      ' With several matching rows the last one read wins; with none, the fields keep their
      ' defaults.
      For Each _cevt In _PBDs
        Dim _DABlck = _cevt.PSM_DATA.TrimEnd

        ' The code is parsed out of KEY_FIELDS, every other field out of the PSM_DATA block, and
        ' each value loses trailing spaces; the field-name strings must match those used in
        ' DataPortal_Insert and in PBDInfo.
        _pbCode = ClassSchema(Of PBD).GetSubData("_pbCode", _cevt.KEY_FIELDS).TrimEnd  'do this for every property
        _descriptn = ClassSchema(Of PBD).GetSubData("_descriptn", _DABlck).TrimEnd
        _selection1 = ClassSchema(Of PBD).GetSubData("_selection1", _DABlck).TrimEnd
        _isRegex1 = ClassSchema(Of PBD).GetSubData("_isRegex1", _DABlck).TrimEnd
        _selection2 = ClassSchema(Of PBD).GetSubData("_selection2", _DABlck).TrimEnd
        _isRegex2 = ClassSchema(Of PBD).GetSubData("_isRegex2", _DABlck).TrimEnd
        _selection3 = ClassSchema(Of PBD).GetSubData("_selection3", _DABlck).TrimEnd
        _isRegex3 = ClassSchema(Of PBD).GetSubData("_isRegex3", _DABlck).TrimEnd
        _name1 = ClassSchema(Of PBD).GetSubData("_name1", _DABlck).TrimEnd
        _name2 = ClassSchema(Of PBD).GetSubData("_name2", _DABlck).TrimEnd
        _name3 = ClassSchema(Of PBD).GetSubData("_name3", _DABlck).TrimEnd


      Next

    End Using

  End Sub


  Protected Overrides Sub DataPortal_Insert()
    ' insert row here

    Using _ctx = velvatix.BO.ContextManager(Of velvatix.BO.REF_DATADataContext).GetDataContext

      ' The block starts empty and each SetSubData call writes one named value into it by
      ' reference; a field left out here is lost on the next save.
      Dim keyCode As String = _pbCode
      Dim _DABlck As String = String.Empty

      ClassSchema(Of PBD).SetSubData("_descriptn", _descriptn, _DABlck)
      ClassSchema(Of PBD).SetSubData("_selection1", _selection1, _DABlck)
      ClassSchema(Of PBD).SetSubData("_isRegex1", _isRegex1, _DABlck)
      ClassSchema(Of PBD).SetSubData("_selection2", _selection2, _DABlck)
      ClassSchema(Of PBD).SetSubData("_isRegex2", _isRegex2, _DABlck)
      ClassSchema(Of PBD).SetSubData("_selection3", _selection3, _DABlck)
      ClassSchema(Of PBD).SetSubData("_isRegex3", _isRegex3, _DABlck)
      ClassSchema(Of PBD).SetSubData("_name1", _name1, _DABlck)
      ClassSchema(Of PBD).SetSubData("_name2", _name2, _DABlck)
      ClassSchema(Of PBD).SetSubData("_name3", _name3, _DABlck)

      ' Insert and update both go through this one InsertUpdate call, which receives the entity,
      ' type marker, key, an empty fourth value, today's date converted by ToSunDate and the
      ' packed block.
      _ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, blp, keyCode, String.Empty, Today.ToSunDate, _DABlck)
    End Using


  End Sub

  ''' <summary>
  ''' Reuses the insert path, because the InsertUpdate call serves both cases.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()

    DataPortal_Insert()



  End Sub

  ''' <summary>
  ''' Deletes by the object's own code through the same path as the shared DeletePBD.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_pbCode))
  End Sub

  Private Sub DataPortal_Delete(ByVal criteria As Criteria)

    ' Uses a plain SQL command rather than the data context, with parameters; Nothing values
    ' become empty strings so each parameter has a value.
    Using ctx = ConnectionManager.GetManager
      Using cmd = ctx.Connection.CreateSQLCommand

        cmd.CommandType = CommandType.Text
        cmd.CommandText = <Script>
                            DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS
                          </Script>.Value.Trim
        cmd.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
        cmd.Parameters.AddWithValue("@VELVATIX_TB", blp)
        cmd.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._pbCode, String.Empty))

        cmd.ExecuteNonQuery()

      End Using
    End Using

  End Sub

  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

    ' Runs only where the portal executes on the server, clearing that process's copy of the list
    ' cache after every create, fetch, update or delete.
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      ' update PBDInfo cache
      PBDInfoList.InvalidateCache()
    End If


  End Sub

#End Region

#Region "Shared Methods and Functions"

  ''' <summary>
  ''' Answers from the cached PBDInfoList, while KeyDuplicated asks the database, so the two can
  ''' differ until the cache is reloaded.
  ''' </summary>
  Public Shared Function Exists(ByVal pPbCode As String) As Boolean

    Dim info As PBDInfo = Nothing
    Return PBDInfoList.ContainsCode(pPbCode, info)

  End Function

  Public Shared Function KeyDuplicated(ByVal pPbCode As String) As Boolean

    ' Values are embedded straight into the SQL text; only the key has its single quotes doubled,
    ' so a key A'B is sent as A''B. The entity code comes from the current context, not from any
    ' object's _DTB.
    Dim sqlCmd As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode %>' AND VELVATIX_TB = '<%= PBD.blp %>' AND KEY_FIELDS ='<%= If(pPbCode, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim()

    ' Any count above zero, including more than one row, counts as a duplicate.
    Return SQLCommander.GetScalarInteger(sqlCmd, "") > 0
  End Function

#End Region

#Region " IGenPartBO methods"


  ''' <summary>
  ''' Generic entry point; the id is trimmed in ClonePBD and the copy comes back marked new.
  ''' </summary>
  Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
    Return ClonePBD(newId)
  End Function

  Public Function getBO1(ByVal id As String) As Object
    Return GetBO(id)
  End Function

  ''' <summary>
  ''' Routes the interface call through getBO1 and GetBO, which trims the id before fetching.
  ''' </summary>
  Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
    Return getBO1(id)
  End Function

  Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
    Return StandardReferenceCommands()
  End Function

  Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
    Return GetType(PBD).ToString
  End Function

  Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
    Return GetType(PBD).ToString.Leaf
  End Function

  ''' <summary>
  ''' Hands generic callers the same cached list that Exists reads.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
    Return PBDInfoList.GetPBDInfoList
  End Function


#End Region

  Protected Overrides Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
    MyBase.OnDeserialized(context)


    ' The Handles clause is wired during construction, which deserialization and Clone skip, so
    ' the handler is attached again here or selection changes would stop refreshing the names.
    AddHandler PropertyChanged, AddressOf PBD_PropertyChanged


  End Sub

  ''' <summary>
  ''' Writes the name fields directly, bypassing their setters, so no PropertyChanged is raised for
  ''' Name1 to Name3 and no write check runs.
  ''' </summary>
  Private Sub PBD_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
    If e.PropertyName = "Selection1" Then
      _name1 = DetectName(_selection1)
    ElseIf e.PropertyName = "Selection2" Then
      _name2 = DetectName(_selection2)
    ElseIf e.PropertyName = "Selection3" Then
      _name3 = DetectName(_selection3)
    End If

  End Sub

  ''' <summary>
  ''' Tries, in order: a CATMAP code, giving its FieldHeader; an extracted letter-digit analysis
  ''' code, giving the NDInfo description when its category is set; an exact string code in
  ''' CDInfoList; and finally the resource string for the lookup itself.
  ''' </summary>
  Private Function DetectName(lookup As String) As String
    lookup = lookup.Trim

    Dim cm As CATMAPInfo = Nothing
    If CATMAPInfoList.ContainsCode(lookup, cm) Then
      Return cm.FieldHeader
    Else

      ' Takes the first match of: a letter and digit after ANAL_, ANAL, Anal or AnalDesc at the
      ' end; a letter and digit between slashes or after a final slash; or a whole value starting
      ' with Nc or NC and ending in a digit. For example, "ANAL_T3" gives "T3" and "x/B2/y" gives
      ' "B2"; with no match ToString returns empty.
      Dim ndAnalX As String = Regex.Match(lookup, "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$").ToString
      ' Falls back to the whole lookup when it is itself just one letter followed by one digit,
      ' such as "T3".
      If String.IsNullOrEmpty(ndAnalX) AndAlso _
         lookup.MatchesRegExp("^[A-Z][0-9]$", True) Then
        ndAnalX = lookup
      End If
      If Not String.IsNullOrEmpty(ndAnalX) Then
        Dim nn As NDInfo = NDInfoList.GetNDInfo(ndAnalX)
        If nn.Category <> String.Empty Then _
                  Return nn.Description
      End If

      For Each sip In CDInfoList.StringCodes
        If sip.Code.Equals(lookup) Then
          Return sip.Description
        End If
      Next

      Return ResStr(lookup)

    End If

  End Function

End Class

''' <summary>
''' Read-only snapshot of one row, built by PBDInfo's own parsing of the same row; Description
''' exposes the field PBD calls Descriptn.
''' </summary>
<Serializable()> _
Public Class PBDInfo
  Inherits ReadOnlyBase(Of PBDInfo)
  Implements System.IComparable
  Implements velvatix.Helper.IInfo

#Region " Properties and Methods "

#Region " Properties "

  ' internal data
  Private _pbCode As String = String.Empty
  ''' <summary>
  ''' Holds the same string forms as PBD, including "Y" or empty for each regex flag.
  ''' </summary>
  Private _descriptn As String = String.Empty
  Private _selection1 As String = String.Empty
  Private _isRegex1 As String = String.Empty
  Private _selection2 As String = String.Empty
  Private _isRegex2 As String = String.Empty
  Private _selection3 As String = String.Empty
  Private _isRegex3 As String = String.Empty
  Private _name1 As String = String.Empty
  Private _name2 As String = String.Empty
  Private _name3 As String = String.Empty

  ' -------------------------------------
  Public ReadOnly Property PbCode() As String
    Get
      Return _pbCode
    End Get
  End Property


  Public ReadOnly Property Description() As String
    Get
      Return _descriptn
    End Get
  End Property


  Public ReadOnly Property Selection1() As String
    Get
      Return _selection1
    End Get
  End Property


  Public ReadOnly Property IsRegex1() As Boolean
    Get
      Return _isRegex1.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property


  Public ReadOnly Property Selection2() As String
    Get
      Return _selection2
    End Get
  End Property


  Public ReadOnly Property IsRegex2() As Boolean
    Get
      Return _isRegex2.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property


  Public ReadOnly Property Selection3() As String
    Get
      Return _selection3
    End Get
  End Property


  Public ReadOnly Property IsRegex3() As Boolean
    Get
      Return _isRegex3.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property


  Public ReadOnly Property Name1() As String
    Get
      Return _name1
    End Get
  End Property


  Public ReadOnly Property Name2() As String
    Get
      Return _name2
    End Get
  End Property


  Public ReadOnly Property Name3() As String
    Get
      Return _name3
    End Get
  End Property


  ''' <summary>
  ''' Used to return value for internal equality and hashcode generation
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _pbCode
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim IDObj As String = IDObject.ToString
    Dim stringID = IDObj.Trim
    If _pbCode.Trim < stringID Then
      Return -1
    ElseIf _pbCode.Trim > stringID Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Code is the key used by IInfo consumers; LookUp is always empty for this type.
  ''' </summary>
  Public ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
    Get
      Return _pbCode
    End Get
  End Property

  Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
    Get
      Return String.Empty
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Clears the shared list cache, not just this item, so every PBDInfo reader reloads.
  ''' </summary>
  Public Sub InvalidateCache()

    PBDInfoList.InvalidateCache()

  End Sub

  Friend Shared Function GetPBDInfo(ByVal dr As velvatix_RFMSC) As PBDInfo
    Return New PBDInfo(dr)
  End Function

  ''' <summary>
  ''' Builds a placeholder carrying only a code, with every other value empty and every flag false.
  ''' </summary>
  Friend Shared Function EmptyPBDInfo(Optional pPbCode As String = "") As PBDInfo

    Return New PBDInfo() With {._pbCode = pPbCode}

  End Function

  ''' <summary>
  ''' Parses with PBD's schema and the same field names as DataPortal_Fetch; unlike the fetch, the
  ''' block itself is not trimmed first, though each value still loses trailing spaces.
  ''' </summary>
  Private Sub New(ByVal _pbd As velvatix_RFMSC)

    Dim _DABlck = _pbd.PSM_DATA

    _pbCode = ClassSchema(Of PBD).GetSubData("_pbCode", _pbd.KEY_FIELDS).TrimEnd  'do this for every property
    _descriptn = ClassSchema(Of PBD).GetSubData("_descriptn", _DABlck).TrimEnd
    _selection1 = ClassSchema(Of PBD).GetSubData("_selection1", _DABlck).TrimEnd
    _isRegex1 = ClassSchema(Of PBD).GetSubData("_isRegex1", _DABlck).TrimEnd
    _selection2 = ClassSchema(Of PBD).GetSubData("_selection2", _DABlck).TrimEnd
    _isRegex2 = ClassSchema(Of PBD).GetSubData("_isRegex2", _DABlck).TrimEnd
    _selection3 = ClassSchema(Of PBD).GetSubData("_selection3", _DABlck).TrimEnd
    _isRegex3 = ClassSchema(Of PBD).GetSubData("_isRegex3", _DABlck).TrimEnd
    _name1 = ClassSchema(Of PBD).GetSubData("_name1", _DABlck).TrimEnd
    _name2 = ClassSchema(Of PBD).GetSubData("_name2", _DABlck).TrimEnd
    _name3 = ClassSchema(Of PBD).GetSubData("_name3", _DABlck).TrimEnd
  End Sub

  Private Sub New()
    ' require use of factory method 
  End Sub


#End Region

End Class

End Namespace
#End If
