' Editable business object for one icon entry, keyed by a column code and an icon number and
' stored as a row of the shared velvatix_RFMSC table under table code ICO and the current
' business-entity code. Factory methods and their string-ID overloads go through CSLA's
' DataPortal. Its Create, Fetch, Insert/Update and Delete handlers pack the two key parts into
' KEY_FIELDS, and the regex value and icon key into PSM_DATA, through ClassSchema(Of ICON). Save
' and the server-side portal completion both invalidate the ICONInfoList cache. String IDs take
' the form colCode:iconNo, as GetIdValue produces, and each method that accepts one splits it with
' the same regex.
Imports System.Data.Linq
Imports System.Linq
Imports Csla
Imports Csla.Validation
Imports System.Text.RegularExpressions
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.Context
Imports velvatix.Helper
Imports System.Xml.Linq
Imports Csla.Serialization

<Serializable> _
Public Class ICON
  Inherits BusinessBase(Of ICON)

  Implements velvatix.Helper.IGenPartObject
  Implements System.IComparable
#Region " Private Fields "

  ''' <summary>
  ''' Business-entity code captured in the constructor; every fetch, insert and delete is limited to
  ''' rows whose VELVATIX_DB equals it.
  ''' </summary>
  Private _DTB As String = String.Empty
  Private _SITE As String = String.Empty

  ''' <summary>
  ''' Value written to VELVATIX_TB; queries filter on it to separate icon rows from other rows
  ''' sharing the table.
  ''' </summary>
  Public Const ICO As String = "ICO"

  Private _colCode As String = String.Empty
  Private _iconNo As String = String.Empty
  Private _regexValue As String = String.Empty
  Private _iconKey As String = String.Empty

#End Region

#Region " Properties "
  <ComponentModel.DataObjectFieldAttribute(True, False)> _
   Public ReadOnly Property ColCode() As String
    Get
      Return _colCode
    End Get
  End Property
  <ComponentModel.DataObjectFieldAttribute(True, False)> _
   Public ReadOnly Property IconNo() As String
    Get
      Return _iconNo
    End Get
  End Property
  Public Property RegexValue() As String
    Get
      Return _regexValue
    End Get
    Set(ByVal value As String)
      ' With True, CanWriteProperty throws when the current user may not write this property, so
      ' nothing below runs.
      CanWriteProperty("RegexValue", True)
      ' Nothing becomes an empty string so Equals never sees Nothing; assigning the current value
      ' does not mark the object dirty.
      If value Is Nothing Then value = String.Empty
      If Not _regexValue.Equals(value) Then
        _regexValue = value
        PropertyHasChanged("RegexValue")
      End If
    End Set
  End Property
  Public Property IconKey() As String
    Get
      Return _iconKey
    End Get
    Set(ByVal value As String)
      CanWriteProperty("IconKey", True)
      If value Is Nothing Then value = String.Empty
      If Not _iconKey.Equals(value) Then
        _iconKey = value
        PropertyHasChanged("IconKey")
      End If
    End Set
  End Property

  Public ReadOnly Property Picture() As Image
    Get
      ' Resolved from resources on every read, so it always follows the current IconKey, including
      ' unsaved edits.
      Return velvatix.Helper.SatResourceProxy.ResImg(_iconKey)
    End Get
  End Property

#End Region


#Region " Common "

  Protected Overrides Function GetIdValue() As Object
    ' Both parts are trimmed, so " AB " and "12" give "AB:12"; the colon is the separator every
    ' ID-parsing method splits on.
    Return String.Format("{0}:{1}", _colCode.Trim, _iconNo.Trim)
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim ID As String = IDObject.ToString
    ' The first alternative matches the text before the first colon and the second matches each
    ' run after a colon, so "AB:12" yields "AB" and "12"; further parts are ignored, and an ID
    ' with no colon has no second match for Item(1).
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim

    ' Column code decides the order and icon number only breaks ties; these are string
    ' comparisons, so "10" sorts before "9".
    If _colCode.Trim < _colCode_ Then
      Return -1
    ElseIf _colCode.Trim > _colCode_ Then
      Return 1
    End If
    If _iconNo.Trim < _iconNo_ Then
      Return -1
    ElseIf _iconNo.Trim > _iconNo_ Then
      Return 1
    End If
    Return 0
  End Function

#End Region

#Region " Validation Rules "

  Private Sub AddSharedCommonRules()

  End Sub

  ''' <summary>
  ''' Rules come from the field list in ClassSchema(Of ICON), so adding a required flag, pattern or
  ''' lookup code there changes validation without touching this class.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()
    ' call the FieldSpecifications
    For Each FDS As ClassField In ClassSchema(Of ICON)._fieldList
      ' Priorities 0, 1 and 2 order the checks: required first, then pattern match, then lookup
      ' code.
      If FDS.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, FDS.FieldName, 0)
      If Not String.IsNullOrEmpty(FDS.RegexPattern) Then
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
          New CommonRules.RegExRuleArgs(FDS.FieldName, FDS.RegexPattern), 1)
      End If
      ' The live-code lookup rule is added only for fields that CATMAPInfoList reports as code
      ' fields.
      If CATMAPInfoList.ContainsCode(FDS.FieldName) Then
        ValidationRules.AddRule(AddressOf LOOKUPInfoList.ContainsLiveCode, FDS.FieldName, 2)
      End If
    Next
    MyBase.AddBusinessRules()
  End Sub

#End Region

#Region " Factory Methods "
  Private Sub New()
    ' Private so objects come only from the factories and DataPortal; the BE code is fixed at
    ' construction.
    _DTB = velvatixContext.CurrentBECode
  End Sub
  Public Shared Function BlankICON() As ICON
    Return New ICON
  End Function
  Public Shared Function NewICON(ByVal pColCode As String, ByVal pIconNo As String) As ICON
    ' Creation is refused with a SecurityException, using the NOACCESS message, when a row with
    ' this key already exists for the current BE code.
    If KeyDuplicated(pColCode, pIconNo) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("ICON")))
    Return DataPortal.Create(Of ICON)(New Criteria(pColCode, pIconNo))
  End Function
  Public Shared Function NewBO(ByVal ID As String) As ICON
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim
    Return NewICON(_colCode_, _iconNo_)
  End Function
  Public Shared Function GetICON(ByVal pColCode As String, ByVal pIconNo As String) As ICON
    Return DataPortal.Fetch(Of ICON)(New Criteria(pColCode, pIconNo))
  End Function
  Public Shared Function GetBO(ByVal ID As String) As ICON
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim
    Return GetICON(_colCode_, _iconNo_)
  End Function
  Public Shared Sub DeleteICON(ByVal pColCode As String, ByVal pIconNo As String)
    DataPortal.Delete(New Criteria(pColCode, pIconNo))
  End Sub
  ''' <summary>
  ''' Saving requires unsaved changes and a savable state; each failure raises ValidationException
  ''' with its own resource message.
  ''' </summary>
  Public Overrides Function Save() As ICON
    If Not IsDirty Then
      Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    End If
    If Not IsSavable() Then
      Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ICON")))
    End If
    ApplyEdit()
    ' The list cache is cleared before the save so later list reads reload from the table.
    ICONInfoList.InvalidateCache()
    Return MyBase.Save()
  End Function
  Public Function CloneICON(ByVal ID As String) As ICON
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim
    Return CloneICON(_colCode_, _iconNo_)
  End Function
  Public Function CloneICON(ByVal pColCode As String, ByVal pIconNo As String) As ICON
    ' The clone copies every field, including regex value and icon key; only the two key parts are
    ' replaced.
    Dim ICONClone As ICON = MyBase.Clone()
    ICONClone._colCode = pColCode
    ICONClone._iconNo = pIconNo
    ' MarkNew also marks the clone dirty, so Save accepts it and treats it as a new row.
    ICONClone.MarkNew()
    ICONClone.ApplyEdit()
    Return ICONClone
  End Function
#End Region

#Region " Criteria "

  ''' <summary>
  ''' Key packs the two parts exactly as DataPortal_Insert builds KEY_FIELDS, so queries can match
  ''' the whole packed string.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria

    Public _colCode As String = String.Empty
    Public _iconNo As String = String.Empty
    Public Sub New(ByVal pColCode As String, ByVal pIconNo As String)
      _colCode = pColCode
      _iconNo = pIconNo
    End Sub
    Public Function Key() As String
      Dim k As String = String.Empty
      ClassSchema(Of ICON).SetSubData("_colCode", _colCode, k)
      ClassSchema(Of ICON).SetSubData("_iconNo", _iconNo, k)
      Return k
    End Function
  End Class

#End Region

#Region " Data Access Region - Create, Fetch, Update, Delete "
  ''' <summary>
  ''' RunLocal keeps creation on the calling side; CheckRules makes a new object report required and
  ''' pattern failures at once.
  ''' </summary>
  <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    _colCode = criteria._colCode
    _iconNo = criteria._iconNo

    ValidationRules.CheckRules()
  End Sub
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

    Using CM = ContextManager(Of REF_DATADataContext).GetDataContext

      Dim q = From _ICON In CM.DataContext.velvatix_RFMSCs _
              Where _ICON.VELVATIX_DB = Me._DTB _
                AndAlso _ICON.VELVATIX_TB = ICO _
                AndAlso (_ICON.KEY_FIELDS = criteria.Key)

      Dim datarec As velvatix_RFMSC
      ' With no matching row the fields keep their empty defaults and no error is raised; if
      ' several rows matched, the last one's values remain.
      For Each datarec In q
        With datarec
          Dim PSM_DATA = .PSM_DATA.TrimEnd
          Dim KEY_FIELDS = .KEY_FIELDS.TrimEnd
          _colCode = ClassSchema(Of ICON).GetSubData("_colCode", KEY_FIELDS).TrimEnd
          _iconNo = ClassSchema(Of ICON).GetSubData("_iconNo", KEY_FIELDS).TrimEnd
          _regexValue = ClassSchema(Of ICON).GetSubData("_regexValue", PSM_DATA).TrimEnd
          _iconKey = ClassSchema(Of ICON).GetSubData("_iconKey", PSM_DATA).TrimEnd
        End With
      Next

    End Using
  End Sub
  Protected Overrides Sub DataPortal_Insert()
    Using CM = ContextManager(Of REF_DATADataContext).GetDataContext

      Dim PSM_DATA As String
      PSM_DATA = String.Empty
      ClassSchema(Of ICON).SetSubData("_regexValue", _regexValue, PSM_DATA)
      ClassSchema(Of ICON).SetSubData("_iconKey", _iconKey, PSM_DATA)
      Dim KEY_FIELDS As String = String.Empty
      ClassSchema(Of ICON).SetSubData("_colCode", _colCode, KEY_FIELDS)
      ClassSchema(Of ICON).SetSubData("_iconNo", _iconNo, KEY_FIELDS)

      ' Insert and update both write through this one data-context method with the packed key and
      ' data strings.
      CM.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ICO, KEY_FIELDS, _colCode.Root, Today.ToSunDate, PSM_DATA)

    End Using
  End Sub
  Protected Overrides Sub DataPortal_Update()
    ' Update reuses Insert because both persist through the same call.
    DataPortal_Insert()
  End Sub
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_colCode, _iconNo))
  End Sub
  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using CM = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim q = From _ico In CM.DataContext.velvatix_RFMSCs _
              Where _ico.VELVATIX_DB = Me._DTB _
                AndAlso _ico.VELVATIX_TB = ICO _
                AndAlso (_ico.KEY_FIELDS = criteria.Key)

      ' Deletes every row matching the packed key; when none match, SubmitChanges has nothing to
      ' remove and no error is raised.
      CM.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(q)
      CM.DataContext.SubmitChanges()
    End Using
  End Sub

  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
    ' Runs only where the portal executes on the server, so the server's list cache is cleared too
    ' when the portal is remote.
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      ICONInfoList.InvalidateCache()
    End If
  End Sub
#End Region

#Region " IsExists "

  Public Shared Function Exists(ByVal ID As String) As Boolean
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim
    Return KeyDuplicated(_colCode_, _iconNo_)
  End Function
  Public Shared Function KeyDuplicated(ByVal pColCode As String, ByVal pIconNo As String) As Boolean
    Dim sTemp As String
    ' The XElement works as a text builder: each Add appends text and Value returns it
    ' concatenated.
    Dim systemNamespace As XNamespace = ""
    Dim sqlName As XName = systemNamespace.GetName("SqlText")

    sTemp = String.Empty
    ClassSchema(Of ICON).SetSubData("_colCode", pColCode, sTemp)
    ClassSchema(Of ICON).SetSubData("_iconNo", pIconNo, sTemp)

    Dim _SQL As XElement = New XElement(sqlName)
    _SQL.Add("SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='")
    ' Single quotes are doubled inside the literals; this shared method has no _DTB, so it reads
    ' the current BE code directly.
    _SQL.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode.Replace("'", "''"))
    _SQL.Add("' AND VELVATIX_TB='")
    _SQL.Add(ICO)
    _SQL.Add("' AND KEY_FIELDS='")
    _SQL.Add(sTemp.Replace("'", "''"))
    _SQL.Add("'")
    Dim SQL As String = _SQL.Value.Trim

    ' True when at least one row holds this packed key for the current BE code and table code.
    Return SQLCommander.GetScalarInteger(SQL) > 0

  End Function

#End Region

#Region " IGenPartObject Interface "

  ''' <summary>
  ''' These interface members let generic code load, name, list and offer commands for ICON objects
  ''' by ID without knowing the type.
  ''' </summary>
  Private Function IGenPartObject_getBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.getBO
    Return ICON.GetBO(id)
  End Function

  Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
    Return velvatix.Helper.Action.StandardReferenceCommands
  End Function

  Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
    Return GetType(ICON).ToString
  End Function

  Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
    Return GetType(ICON).ToString.Leaf
  End Function

  Function myQueryList() As IList Implements velvatix.Helper.IGenPartObject.myQueryList
    Return ICONInfoList.GetICONInfoList()
  End Function

#End Region

End Class
