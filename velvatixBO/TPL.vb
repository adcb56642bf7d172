' Defines TPL, a CSLA editable business object for a template record identified by a type and an
' id, stored as one row in the velvatix_RFMSCs table. That row is selected by the current BE code,
' the table tag "TPL" and a key string that ClassSchema builds from both identifiers. The shared
' factories either build a new object (blank, from a sample object, or through DataPortal.Create)
' or load one through DataPortal.Fetch. Save and the data-portal callbacks write the row back
' through an insert-or-update procedure and invalidate the TPLInfoList cache. Strings of the form
' "type:id" connect GetIdValue, CompareTo, GetBO, NewBO and CloneBO.
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

<Serializable()> _
Public Class TPL
  Inherits Csla.BusinessBase(Of TPL)
  Implements IGenPartObject, IComparable
#Region " Business Properties "
  ''' <summary>
  ''' Both values are read from velvatixContext in the constructor, so an instance keeps the BE code
  ''' it was created under, and every query and write made by this instance uses that code as the
  ''' VELVATIX_DB filter.
  ''' </summary>
  Private _DTB As String = String.Empty
  Private _SITE As String = String.Empty
  ''' <summary>
  ''' Table tag written to VELVATIX_TB, and also the root element name of the XML stored in
  ''' PSM_DATA.
  ''' </summary>
  Private Const xr As String = "TPL"

  Private _tplType As String = String.Empty
  ''' <summary>
  ''' Read-only for callers; it is assigned only by NewTPLFromSample, DataPortal_Create,
  ''' DataPortal_Fetch and CloneTPL.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property TplType() As String
    Get
      Return _tplType
    End Get
  End Property
  Private _tplId As String = String.Empty
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property TplId() As String
    Get
      Return _tplId
    End Get
  End Property
  Private _descriptn As String = String.Empty
  Public Property Descriptn() As String
    Get
      Return _descriptn
    End Get
    Set(ByVal value As String)
      ' With True as the second argument, CSLA throws instead of returning False when the current
      ' user may not write the property.
      CanWriteProperty("Descriptn", True)
      ' Turning Nothing into an empty string keeps the field non-null, so Equals never runs on
      ' Nothing, and the object is marked dirty only when the value really changes.
      If value Is Nothing Then value = String.Empty
      If Not _descriptn.Equals(value) Then
        _descriptn = value
        PropertyHasChanged("Descriptn")
      End If
    End Set
  End Property
  Private _key1 As String = String.Empty
  Public Property Key1() As String
    Get
      Return _key1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Key1", True)
      If value Is Nothing Then value = String.Empty
      If Not _key1.Equals(value) Then
        _key1 = value
        PropertyHasChanged("Key1")
      End If
    End Set
  End Property
  Private _key2 As String = String.Empty
  Public Property Key2() As String
    Get
      Return _key2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Key2", True)
      If value Is Nothing Then value = String.Empty
      If Not _key2.Equals(value) Then
        _key2 = value
        PropertyHasChanged("Key2")
      End If
    End Set
  End Property
  Private _key3 As String = String.Empty
  Public Property Key3() As String
    Get
      Return _key3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Key3", True)
      If value Is Nothing Then value = String.Empty
      If Not _key3.Equals(value) Then
        _key3 = value
        PropertyHasChanged("Key3")
      End If
    End Set
  End Property
  Private _descKey1 As String = String.Empty
  Public Property DescKey1() As String
    Get
      Return _descKey1
    End Get
    Set(ByVal value As String)
      ' Unlike Key1 to Key3, the DescKey setters do no authorization check; NewTPLFromSample also
      ' writes the backing fields directly, so no change notification is raised there.
      If value Is Nothing Then value = String.Empty
      If Not _descKey1.Equals(value) Then
        _descKey1 = value
        PropertyHasChanged("DescKey1")
      End If
    End Set
  End Property
  Private _descKey2 As String = String.Empty
  Public Property DescKey2() As String
    Get
      Return _descKey2
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _descKey2.Equals(value) Then
        _descKey2 = value
        PropertyHasChanged("DescKey2")
      End If
    End Set
  End Property
  Private _descKey3 As String = String.Empty
  Public Property DescKey3() As String
    Get
      Return _descKey3
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _descKey3.Equals(value) Then
        _descKey3 = value
        PropertyHasChanged("DescKey3")
      End If
    End Set
  End Property
  Private _currentNo As String = String.Empty
  Public Property CurrentNo() As String
    Get
      Return _currentNo
    End Get
    Set(ByVal value As String)
      ' The <> comparison is a plain string comparison, so setting the same text again raises no
      ' PropertyHasChanged.
      value = Nz(value, String.Empty)
      If _currentNo <> value Then
        _currentNo = value
        PropertyHasChanged("CurrentNo")
      End If
    End Set
  End Property
  'serializing the sample object
  Private _sampleData As String = String.Empty

#End Region

#Region " Validation Rules "

  ''' <summary>
  ''' Produces "type:id" with both parts trimmed, e.g. type "12" and id "A1" give "12:A1"; CompareTo
  ''' and the ID-based factories parse this same format.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _tplType.Trim(), _tplId.Trim())
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
    Dim criteria As String = IDObject.ToString()
    ' The first alternative matches each segment that follows a colon, and the second matches the
    ' text before the first colon; "12:A1" gives "12" and "A1". An input with no colon gives a
    ' single match, so indexing tmp(1) needs at least one colon.
    Dim tmp As MatchCollection = Regex.Matches(criteria, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim tmpDesc As String
    ' The type part is compared as an integer, so CInt must be able to convert it; "9" therefore
    ' sorts before "12", which a string comparison would not do.
    Dim tmpTplType As Integer = CInt(Nz(tmp(0).Value.Trim(), 0))
    tmpDesc = tmp(1).Value.Trim()
    If CInt(Nz(_tplType.Trim(), 0)) < tmpTplType Then Return -1
    If CInt(Nz(_tplType.Trim(), 0)) > tmpTplType Then Return 1
    ' Only when the types are equal does the id decide the order, and it is compared as a string.
    If _tplId.Trim() < tmpDesc Then Return -1
    If _tplId.Trim() > tmpDesc Then Return 1
    Return 0
  End Function


  Private Sub AddSharedCommonRules()
  End Sub

  ''' <summary>
  ''' Rules come from the ClassSchema field list: StringRequired at priority 0, RegExMatch at
  ''' priority 1, and a live-code lookup at priority 2 for fields that CATMAPInfoList maps to a
  ''' code.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()
    For Each LKC As ClassField In ClassSchema(Of TPL)._fieldList
      'validation rules from Schema
      If LKC.Required Then
        ' MANDATORY field: use Csla common rule
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, LKC.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(LKC.RegexPattern) Then
        ' common rule "pattern matching"
        ' defined in Schema
        ValidationRules.AddRule( _
        AddressOf Csla.Validation.CommonRules.RegExMatch, _
        New Csla.Validation.CommonRules.RegExRuleArgs _
        (LKC.FieldName, LKC.RegexPattern), 1)
      End If
      'lookup rules from Schema
      If CATMAPInfoList.ContainsCode(LKC.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, LKC.FieldName, 2)
    Next
    ' The base call runs after the schema rules have been registered.
    MyBase.AddBusinessRules()
  End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "
  ''' <summary>
  ''' Private, so instances come only from the shared factories, the data portal or Clone.
  ''' </summary>
  Private Sub New()
    _DTB = Context.velvatixContext.CurrentBECode()
    _SITE = Context.velvatixContext.MySite()
  End Sub
  Public Shared Function BlankTPL() As TPL
    Return New TPL()
  End Function
  ''' <summary>
  ''' Stores the sample as a Base64 string and takes the type from the hash code of the sample's
  ''' type name, so samples of the same type give the same TplType. TplId stays empty.
  ''' </summary>
  Public Shared Function NewTPLFromSample(sample As Object) As TPL
    Dim templ As New TPL
    templ._sampleData = spcExtensions.Base64Serializer(sample)
    ' The hash can be negative, e.g. "-1234"; CompareTo still handles it because it converts the
    ' type with CInt.
    templ._tplType = sample.GetType.ToString.GetHashCode.ToString
    templ.Descriptn = ResStr(sample.GetType.ToString.Leaf)
    Dim keys As List(Of String) = BOFactory.GetKeys(sample.GetType, False)
    ' Only the first three key names are mapped, to Key1 to Key3, and the loop exits at index 3.
    ' Each value is read by property name through CallByName and turned into text with ToString.
    For i As Integer = 0 To keys.Count - 1
      If i = 0 Then
        templ.Key1 = CallByName(sample, keys(i), CallType.Get).ToString
        templ._descKey1 = keys(i)
      Else
        If i = 1 Then
          templ.Key2 = CallByName(sample, keys(i), CallType.Get).ToString
          templ._descKey2 = keys(i)
        Else
          If i = 2 Then
            templ.Key3 = CallByName(sample, keys(i), CallType.Get).ToString
            templ._descKey3 = keys(i)
          Else
            Exit For
          End If
        End If
      End If
    Next
    Return templ
  End Function

  Public Shared Function NewTPL(ByVal pTplType As String, ByVal pTplId As String) As TPL
    ' A duplicate key is checked against the database through ExistsCommand before creation and is
    ' reported as a SecurityException that uses the NOACCESS resource text.
    If KeyDuplicated(pTplType, pTplId) Then
      Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("TPL")))
    End If
    Return DataPortal.Create(Of TPL)(New Criteria(pTplType, pTplId))
  End Function
  Public Shared Function NewBO(ByVal ID As String) As TPL
    ' Splits "type:id" with the same pattern as CompareTo; any segments after the second are
    ' ignored.
    Dim tmp As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim tmpTplType As String = tmp(0).Value.Trim()
    Dim tmpTplId As String
    tmpTplId = tmp(1).Value.Trim()
    Return TPL.NewTPL(tmpTplType, tmpTplId)
  End Function

  Public Shared Function GetTPL(ByVal pTplType As String, ByVal pTplId As String) As TPL
    Return DataPortal.Fetch(Of TPL)(New Criteria(pTplType, pTplId))
  End Function

  Public Shared Function GetBO(ByVal ID As String) As TPL
    Dim tmp As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim tmpTplType As String = tmp(0).Value.Trim()
    Dim tmpTplId As String
    tmpTplId = tmp(1).Value.Trim()
    Return GetTPL(tmpTplType, tmpTplId)
  End Function

  Public Shared Sub DeleteTPL(ByVal pTplType As String, ByVal pTplId As String)
    DataPortal.Delete(New Criteria(pTplType, pTplId))
  End Sub

#End Region

  ''' <summary>
  ''' Throws when nothing has changed or when validation rules are broken, so the caller gets a
  ''' ValidationException instead of a silent no-op.
  ''' </summary>
  Public Overloads Overrides Function Save() As TPL
    If Not IsDirty Then
      Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
    End If
    If Not IsSavable Then
      Throw New Csla.Validation.ValidationException _
      (String.Format(ResStr("INVALID"), ResStr("TPL")))
    End If
    ApplyEdit()
    ' Clears the cached list on the calling side; DataPortal_OnDataPortalInvokeComplete does the
    ' same on the server.
    TPLInfoList.InvalidateCache()
    Return MyBase.Save
  End Function

  Public Function CloneTPL(ByVal ID As String) As TPL
    Dim result As TPL = Me.Clone()
    Dim tmp As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim tmpTplType As String = tmp(0).Value.Trim()
    Dim tmpTplId As String
    tmpTplId = tmp(1).Value.Trim()
    Return CloneTPL(tmpTplType, tmpTplId)
  End Function
  ''' <summary>
  ''' Copies every field, including CurrentNo and the sample data, and then replaces only the two
  ''' key parts.
  ''' </summary>
  Public Function CloneTPL(ByVal pTplType As String, ByVal pTplId As String) As TPL
    Dim result As TPL = Me.Clone()
    result._tplType = pTplType
    result._tplId = pTplId
    ' MarkNew makes the next Save go through DataPortal_Insert for the new key and not update the
    ' source record.
    result.MarkNew()
    ' Rules are rechecked because the key change happens without property setters, so no rule was
    ' triggered by it.
    result.ValidationRules.CheckRules()
    result.ApplyEdit()
    Return result
  End Function

#Region " Data Access "
  ' called to create a new Object
  <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)
    _tplType = criteria._tplType
    _tplId = criteria._tplId
    ValidationRules.CheckRules()
  End Sub
  ' called to fetch an existing Object
  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using ctx As ContextManager(Of REF_DATADataContext) = _
    ContextManager(Of REF_DATADataContext).GetDataContext()
      ' Matches BE code, table tag and the key string from Criteria.MyKey, which must be built the
      ' same way as the key written in DataPortal_Insert.
      Dim tmp = From mTPL In ctx.DataContext.velvatix_RFMSCs _
          Where mTPL.VELVATIX_DB = _DTB AndAlso mTPL.VELVATIX_TB = xr _
          AndAlso mTPL.KEY_FIELDS = criteria.MyKey() Select mTPL
      ' Only the first matching row is read, because of the Exit For below; when no row matches,
      ' the fields keep their empty defaults and no exception is raised.
      For Each rs As velvatix_RFMSC In tmp
        _tplType = ClassSchema(Of TPL).GetSubData("_tplType", rs.KEY_FIELDS).Trim
        _tplId = ClassSchema(Of TPL).GetSubData("_tplId", rs.KEY_FIELDS).Trim
        _currentNo = rs.LOOKUP.Trim
        Dim SubString As String = rs.PSM_DATA.Trim
        ' A PSM_DATA value that cannot be parsed as XML is ignored, so the key fields and
        ' CurrentNo still load while the XML-held fields keep their defaults.
        Try
          Dim tmpItem As XElement = XElement.Parse(SubString)
          ' The VB Value extension on a sequence returns the first matching element's value, or
          ' Nothing when the element is missing; DNz then supplies the empty-string default.
          _descriptn = DNz(tmpItem.Descendants("_descriptn").Value, String.Empty).Trim
          _key1 = DNz(tmpItem.Descendants("_key1").Value, String.Empty).Trim
          _key2 = DNz(tmpItem.Descendants("_key2").Value, String.Empty).Trim
          _key3 = DNz(tmpItem.Descendants("_key3").Value, String.Empty).Trim
          _descKey1 = DNz(tmpItem.Descendants("_descKey1").Value, String.Empty).Trim
          _descKey2 = DNz(tmpItem.Descendants("_descKey2").Value, String.Empty).Trim
          _descKey3 = DNz(tmpItem.Descendants("_descKey3").Value, String.Empty).Trim
          _sampleData = DNz(tmpItem.Descendants("_sampleData").Value, String.Empty).Trim
        Catch ex As Exception
        End Try
        Exit For
      Next
    End Using
  End Sub
  ' called to insert an new Object
  Protected Overrides Sub DataPortal_Insert()
    ' Builds the key string from both key parts, serializes every other field except CurrentNo
    ' into an XML element named after xr, and passes everything to the insert-or-update procedure.
    Using ctx As ContextManager(Of REF_DATADataContext) = _
    ContextManager(Of REF_DATADataContext).GetDataContext()
      Dim DataString As String
      Dim KeyString As String = String.Empty
      ClassSchema(Of TPL).SetSubData("_tplType", _tplType, KeyString)
      ClassSchema(Of TPL).SetSubData("_tplId", _tplId, KeyString)
      Dim sx As New XElement(XName.Get(xr, ""))
      sx.Add(New XElement(XName.Get("_descriptn", ""), _descriptn))
      sx.Add(New XElement(XName.Get("_key1", ""), _key1))
      sx.Add(New XElement(XName.Get("_key2", ""), _key2))
      sx.Add(New XElement(XName.Get("_key3", ""), _key3))
      sx.Add(New XElement(XName.Get("_descKey1", ""), _descKey1))
      sx.Add(New XElement(XName.Get("_descKey2", ""), _descKey2))
      sx.Add(New XElement(XName.Get("_descKey3", ""), _descKey3))
      sx.Add(New XElement(XName.Get("_sampleData", ""), _sampleData))
      DataString = sx.ToString
      ' CurrentNo goes to the LOOKUP column, which is where DataPortal_Fetch reads it from.
      ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, xr, KeyString, _currentNo, Today.ToSunDate, DataString)
    End Using
  End Sub
  ' called to update an modified Object
  Protected Overrides Sub DataPortal_Update()
    ' The stored procedure both inserts and updates, so an update simply repeats the insert path.
    DataPortal_Insert()
  End Sub
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_tplType, _tplId))
  End Sub

  ''' <summary>
  ''' Removes every row matching the key, then commits with SubmitChanges.
  ''' </summary>
  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using ctx As ContextManager(Of REF_DATADataContext) = _
    ContextManager(Of REF_DATADataContext).GetDataContext()
      Dim userToDelete = From mTPL In ctx.DataContext.velvatix_RFMSCs _
        Where mTPL.VELVATIX_DB = _DTB AndAlso mTPL.VELVATIX_TB = xr _
        AndAlso mTPL.KEY_FIELDS = criteria.MyKey() Select mTPL
      ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(userToDelete)
      ctx.DataContext.SubmitChanges()
    End Using
  End Sub

  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete _
  (ByVal e As Csla.DataPortalEventArgs)
    ' Runs only where the data-portal call executes on the server, so the server-side cache is
    ' also refreshed after a create, fetch, update or delete.
    If Csla.ApplicationContext.ExecutionLocation = _
Csla.ApplicationContext.ExecutionLocations.Server Then
      TPLInfoList.InvalidateCache()
    End If
  End Sub

  ''' <summary>
  ''' Checks the cached TPLInfoList, whereas KeyDuplicated queries the database.
  ''' </summary>
  Public Shared Function Exists(ID As String) As Boolean
    Return TPLInfoList.ContainsID(ID, Nothing)
  End Function
  ''' <summary>
  ''' Runs ExistsCommand through the data portal and reads the Exists result from the returned
  ''' command object.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pTplType As String, ByVal pTplId As String) As Boolean
    Dim cmd As ExistsCommand = DataPortal.Execute(New ExistsCommand(pTplType, pTplId))
    Return cmd.Exists
  End Function 'KeyDuplicated 

#End Region

#Region "IGenPartObject Support"
  ''' <summary>
  ''' newId uses the "type:id" format; the work is done by CloneTPL(type, id), which returns a new
  ''' object ready to insert.
  ''' </summary>
  Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
    Dim result As TPL = Me.Clone()
    Dim tmp As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim tmpTplType As String = tmp(0).Value.Trim()
    Dim tmpTplId As String
    tmpTplId = tmp(1).Value.Trim()
    Return CloneTPL(tmpTplType, tmpTplId)
  End Function

  Public Function getBO1(ByVal id As String) As Object
    Return GetBO(id)
  End Function
  Private Function IGenPartObject_GetBO(ByVal ID As String) As Object Implements IGenPartObject.GetBO
    Return getBO1(ID)
  End Function

  Public Function myCommands() As String() Implements IGenPartObject.myCommands
    Return Helper.Action.StandardReferenceCommands()
  End Function

  Public Function myFullName() As String Implements IGenPartObject.myFullName
    Return GetType(TPL).ToString
  End Function

  Public Function myName() As String Implements IGenPartObject.myName
    Return GetType(TPL).ToString.Leaf
  End Function

  ''' <summary>
  ''' Lists only the templates that share this object's TplType.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    Return TPLInfoList.GetTPLInfoListOf(_tplType)
  End Function

#End Region

#Region " CRITERIA "
  ''' <summary>
  ''' Serializable so it can be passed through the data portal to DataPortal_Create,
  ''' DataPortal_Fetch and DataPortal_Delete.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _tplType As String = String.Empty
    Public _tplId As String = String.Empty

    Public Sub New(ByVal pTplType As String, ByVal pTplId As String)
      _tplType = pTplType
      _tplId = pTplId
    End Sub

    ''' <summary>
    ''' Produces the same KEY_FIELDS text as DataPortal_Insert, with both parts placed by
    ''' ClassSchema.SetSubData.
    ''' </summary>
    Public Function MyKey() As String
      Dim ret As String = String.Empty
      ClassSchema(Of TPL).SetSubData("_tplId", _tplId, ret)
      ClassSchema(Of TPL).SetSubData("_tplType", _tplType, ret)
      Return ret
    End Function
  End Class
#End Region

#Region " Existance Check "
  ''' <summary>
  ''' A CSLA command that runs a count query wherever the data portal executes it and returns the
  ''' answer in mExists.
  ''' </summary>
  <Serializable()> _
  Private Class ExistsCommand
    Inherits Csla.CommandBase

    Public _DTB As String = String.Empty
    Public _tplType As String = String.Empty
    Public _tplId As String = String.Empty

    Private mExists As Boolean
    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists
      End Get
    End Property

    Public Sub New(ByVal pTplType As String, ByVal pTplId As String)
      ' The BE code is captured when the command is constructed on the calling side and travels
      ' with the serialized command.
      _DTB = Context.velvatixContext.CurrentBECode()
      _tplType = pTplType
      _tplId = pTplId
    End Sub
    Public Function MyKey() As String
      Dim ret As String = String.Empty
      ClassSchema(Of TPL).SetSubData("_tplId", _tplId, ret)
      ClassSchema(Of TPL).SetSubData("_tplType", _tplType, ret)
      Return ret
    End Function
    ' called to check if an Object exists
    Protected Overrides Sub DataPortal_Execute()
      Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
        Dim tmp = From mTPL In ctx.DataContext.velvatix_RFMSCs _
          Where mTPL.VELVATIX_DB = _DTB AndAlso mTPL.VELVATIX_TB = xr _
          AndAlso mTPL.KEY_FIELDS = MyKey() Select mTPL
        ' True when at least one row has the same BE code, table tag and key.
        mExists = (tmp.Count > 0)
      End Using
    End Sub
  End Class
#End Region

End Class
