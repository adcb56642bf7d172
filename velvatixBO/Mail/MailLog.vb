' Edits one row of the per-business-entity mail log table, keyed by MCD_CODE and KEYS, holding a
' creation stamp and five date/sender pairs. The constructor captures the current business-entity
' code in _DTB. Fetch, insert and delete append it to the table or procedure name, so each
' instance works against the table of the context it was constructed in. Factory methods go
' through the CSLA data portal, Save checks dirtiness and validity first, and updates reuse the
' insert procedure. Log adds an entry only when KeyDuplicated finds none for the pair.
Option Strict On
Imports System
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Common
Imports velvatix.BO.DataAccess


Namespace Mail
<Serializable()> _
Public Class MailLog
    Inherits BusinessBase(Of MailLog)
    Implements IComparable

#Region " Business Methods "

    ''' <summary>
    ''' Table-name suffix set in the constructor. KeyDuplicated reads the context directly instead
    ''' of using it.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _mcdCode As String = String.Empty
  ''' <summary>
  ''' Marks the key for data-binding tools. There is no setter, so only fetch and the shared methods
  ''' inside the class assign it.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property McdCode() As String
    Get
      Return _mcdCode
    End Get
  End Property
    Private _keys As String = String.Empty
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property Keys() As String
    Get
      Return _keys
    End Get
  End Property
    Private _created As DateTime
  ''' <summary>
  ''' Each setter assigns and calls PropertyHasChanged only on a real change, so writing the same
  ''' value does not mark the object dirty.
  ''' </summary>
  Public Property [Created]() As DateTime
    Get
      Return _created
    End Get
    Set(ByVal value As DateTime)
      If _created.Equals(value) = False Then
        _created = value
        PropertyHasChanged("Created")
      End If
    End Set
  End Property
    Private _createdBy As String = String.Empty
  Public Property [CreatedBy]() As String
    Get
      Return _createdBy
    End Get
    Set(ByVal value As String)
      ' Nothing is stored as empty, so Equals is never called on Nothing and the Trim calls made
      ' when saving always get a string.
      If value Is Nothing Then value = String.Empty
      If _createdBy.Equals(value) = False Then
        _createdBy = value
        PropertyHasChanged("CreatedBy")
      End If
    End Set
  End Property
    Private _date1 As DateTime
  ''' <summary>
  ''' The default DateTime value stands for "no date", and AddInsertParameters sends it as DBNull.
  ''' </summary>
  Public Property [Date1]() As DateTime
    Get
      Return _date1
    End Get
    Set(ByVal value As DateTime)
      If _date1.Equals(value) = False Then
        _date1 = value
        PropertyHasChanged("Date1")
      End If
    End Set
  End Property
    ''' <summary>
    ''' Each SenderN pairs with DateN, and all five pairs follow the same pattern.
    ''' </summary>
    Private _sender1 As String = String.Empty
  Public Property [Sender1]() As String
    Get
      Return _sender1
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If _sender1.Equals(value) = False Then
        _sender1 = value
        PropertyHasChanged("Sender1")
      End If
    End Set
  End Property
    Private _date2 As DateTime
  Public Property [Date2]() As DateTime
    Get
      Return _date2
    End Get
    Set(ByVal value As DateTime)
      If _date2.Equals(value) = False Then
        _date2 = value
        PropertyHasChanged("Date2")
      End If
    End Set
  End Property
    Private _sender2 As String = String.Empty
  Public Property [Sender2]() As String
    Get
      Return _sender2
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If _sender2.Equals(value) = False Then
        _sender2 = value
        PropertyHasChanged("Sender2")
      End If
    End Set
  End Property
    Private _date3 As DateTime
  Public Property [Date3]() As DateTime
    Get
      Return _date3
    End Get
    Set(ByVal value As DateTime)
      If _date3.Equals(value) = False Then
        _date3 = value
        PropertyHasChanged("Date3")
      End If
    End Set
  End Property
    Private _sender3 As String = String.Empty
  Public Property [Sender3]() As String
    Get
      Return _sender3
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If _sender3.Equals(value) = False Then
        _sender3 = value
        PropertyHasChanged("Sender3")
      End If
    End Set
  End Property
    Private _date4 As DateTime
  Public Property [Date4]() As DateTime
    Get
      Return _date4
    End Get
    Set(ByVal value As DateTime)
      If _date4.Equals(value) = False Then
        _date4 = value
        PropertyHasChanged("Date4")
      End If
    End Set
  End Property
    Private _sender4 As String = String.Empty
  Public Property [Sender4]() As String
    Get
      Return _sender4
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If _sender4.Equals(value) = False Then
        _sender4 = value
        PropertyHasChanged("Sender4")
      End If
    End Set
  End Property
    Private _date5 As DateTime
  Public Property [Date5]() As DateTime
    Get
      Return _date5
    End Get
    Set(ByVal value As DateTime)
      If _date5.Equals(value) = False Then
        _date5 = value
        PropertyHasChanged("Date5")
      End If
    End Set
  End Property
    Private _sender5 As String = String.Empty
  Public Property [Sender5]() As String
    Get
      Return _sender5
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If _sender5.Equals(value) = False Then
        _sender5 = value
        PropertyHasChanged("Sender5")
      End If
    End Set
  End Property


  ''' <summary>
  ''' Identity is the two trimmed keys joined by a colon: McdCode "M01" and Keys "INV-7" give
  ''' "M01:INV-7". CompareTo and Exists parse this form.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _mcdCode.Trim, _keys.Trim)
  End Function

  ''' <summary>
  ''' Orders by McdCode, then by Keys, using the VB string operators, after parsing the other
  ''' object's ToString as code:keys.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
    Dim IDString As String = IDObject.ToString
    ' The second alternative matches from the start up to the first colon, and the first matches
    ' each segment after a colon, so "M01:INV-7" gives "M01" and "INV-7". Without a colon there is
    ' no second match and matches(1) throws. "A:B:C" yields Keys "B".
    Dim matches As MatchCollection = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim pMcdCode As String = matches(0).Value.Trim
    Dim pKeys As String = matches(1).Value.Trim
    If _mcdCode.Trim < pMcdCode Then
      Return -1
    ElseIf _mcdCode.Trim > pMcdCode Then
      Return 1
    Else
      If _keys.Trim < pKeys Then
        Return -1
      ElseIf _keys.Trim > pKeys Then
        Return 1
      Else
        Return 0
      End If
    End If
  End Function

#End Region

#Region " Factory Methods "

  Private Sub New()
    _DTB = Context.velvatixContext.CurrentBECode
    ' require use of factory methods
  End Sub
  ''' <summary>
  ''' Constructs the object directly, bypassing the data portal, so DataPortal_Create and its rule
  ''' check do not run. The key fields start empty.
  ''' </summary>
  Public Shared Function BlankMailLog() As MailLog
    Return New MailLog()
  End Function

  ''' <summary>
  ''' When no row matches, FetchObject is not called and the returned object keeps empty fields.
  ''' </summary>
  Public Shared Function GetMailLog(ByVal pMcdCode As String, ByVal pKeys As String) As MailLog
    Return DataPortal.Fetch(Of MailLog)(New Criteria(pMcdCode, pKeys))
  End Function

    ''' <summary>
    ''' Deletes by key without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteMailLog(ByVal pMcdCode As String, ByVal pKeys As String)
        DataPortal.Delete(New Criteria(pMcdCode, pKeys))
    End Sub

  ''' <summary>
  ''' Throws a localized ValidationException when nothing changed or the object is not savable.
  ''' ApplyEdit commits any pending undo levels before the base Save runs.
  ''' </summary>
  Public Overrides Function Save() As MailLog
    If [IsDirty] = False Then Throw _
        New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))

    If Me.IsSavable = False Then Throw _
        New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("MailLog")))

    ApplyEdit()
    Return MyBase.Save
  End Function

  ''' <summary>
  ''' Carries the key pair to the data portal methods. Its fields may be Nothing, which fetch and
  ''' delete turn into empty strings.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _mcdCode As String = String.Empty
    Public _keys As String = String.Empty

    Public Sub New(ByVal pMcdCode As String, ByVal pKeys As String)
      _mcdCode = pMcdCode
      _keys = pKeys
    End Sub
  End Class
  ''' <summary>
  ''' Runs on the client. Sets the key from the criteria and then checks the rules.
  ''' </summary>
  <RunLocal()> _
  Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    _mcdCode = criteria._mcdCode
    _keys = criteria._keys
    ValidationRules.CheckRules()
  End Sub

  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using cn As New SqlConnection(Database.LanletecConnection)
      cn.Open()
      Using cm As SqlCommand = cn.CreateSQLCommand()
        ' Key values travel as parameters; only the table suffix is concatenated into the text.
        cm.CommandText = <script><![CDATA[SELECT * FROM velvatix_MAIL]]><%= _DTB %><![CDATA[ WHERE MCD_CODE=@MCD_CODE AND KEYS=@KEYS]]></script>.Value.Trim
        cm.Parameters.AddWithValue("@MCD_CODE", If(criteria._mcdCode, String.Empty))
        cm.Parameters.AddWithValue("@KEYS", If(criteria._keys, String.Empty))
        Using dr As New SafeDataReader(cm.ExecuteReader)
          If dr.Read() Then
            FetchObject(dr)
          End If
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' SafeDataReader returns empty strings and the default DateTime for null columns, and TrimEnd
  ''' drops trailing spaces. A null DATEn therefore loads as the default value and is written back
  ''' as DBNull.
  ''' </summary>
  Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
    _mcdCode = dr.GetString("MCD_CODE").TrimEnd
    _keys = dr.GetString("KEYS").TrimEnd
    _created = dr.GetDateTime("CREATED")
    _createdBy = dr.GetString("CREATED_BY").TrimEnd
    _date1 = dr.GetDateTime("DATE1")
    _sender1 = dr.GetString("SENDER1").TrimEnd
    _date2 = dr.GetDateTime("DATE2")
    _sender2 = dr.GetString("SENDER2").TrimEnd
    _date3 = dr.GetDateTime("DATE3")
    _sender3 = dr.GetString("SENDER3").TrimEnd
    _date4 = dr.GetDateTime("DATE4")
    _sender4 = dr.GetString("SENDER4").TrimEnd
    _date5 = dr.GetDateTime("DATE5")
    _sender5 = dr.GetString("SENDER5").TrimEnd
  End Sub

  ''' <summary>
  ''' Calls the per-entity _InsertUpdate procedure. DataPortal_Update calls this method too, so one
  ''' procedure handles both new and existing rows.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()
    Using cn As New SqlConnection(Database.LanletecConnection)
      cn.Open()
      Using cm As SqlCommand = cn.CreateSQLCommand()
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = <Script><![CDATA[velvatix_MAIL]]><%= _DTB %><![CDATA[_InsertUpdate]]></Script>.Value.Trim
        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using

  End Sub

  Private Sub AddInsertParameters(ByVal cm As SqlCommand)
    cm.Parameters.AddWithValue("@MCD_CODE", _mcdCode.Trim)
    cm.Parameters.AddWithValue("@KEYS", _keys.Trim)
    cm.Parameters.AddWithValue("@CREATED", _created)
    cm.Parameters.AddWithValue("@CREATED_BY", _createdBy.Trim)
    If _date1 = Nothing Then
            cm.Parameters.AddWithValue("@DATE1", System.DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE1", _date1)
        End If
        If _date2 = Nothing Then
            cm.Parameters.AddWithValue("@DATE2", System.DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE2", _date2)
        End If
        If _date3 = Nothing Then
            cm.Parameters.AddWithValue("@DATE3", System.DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE3", _date3)
        End If
        If _date4 = Nothing Then
            cm.Parameters.AddWithValue("@DATE4", System.DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE4", _date4)
        End If
        If _date5 = Nothing Then
            cm.Parameters.AddWithValue("@DATE5", System.DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE5", _date5)
        End If
        ' Senders are always sent trimmed, never as null.
        cm.Parameters.AddWithValue("@SENDER1", _sender1.Trim)
        cm.Parameters.AddWithValue("@SENDER2", _sender2.Trim)
        cm.Parameters.AddWithValue("@SENDER3", _sender3.Trim)
        cm.Parameters.AddWithValue("@SENDER4", _sender4.Trim)
        cm.Parameters.AddWithValue("@SENDER5", _sender5.Trim)
    End Sub

  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

  ''' <summary>
  ''' Deletes by the object's own current key.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_mcdCode, _keys))
  End Sub

  ''' <summary>
  ''' Gets its connection from ConnectionManager, rather than opening a new SqlConnection as fetch
  ''' and insert do.
  ''' </summary>
  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using cn As ConnectionManager = ConnectionManager.GetManager()
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
        cm.CommandText = <SqlText><![CDATA[DELETE velvatix_MAIL]]><%= _DTB %><![CDATA[ WHERE MCD_CODE=@MCD_CODE AND KEYS=@KEYS]]></SqlText>.Value.Trim
        cm.Parameters.AddWithValue("@MCD_CODE", If(criteria._mcdCode, String.Empty))
        cm.Parameters.AddWithValue("@KEYS", If(criteria._keys, String.Empty))
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

#End Region

#Region "Extented"
  ''' <summary>
  ''' ID must be in the code:keys form that GetIdValue produces. Without a colon, matches(1) throws.
  ''' </summary>
  Public Shared Function Exists(ByVal ID As String) As Boolean
    Dim matches As MatchCollection = _
                    Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim pMcdCode As String = matches(0).Value.Trim
    Dim pKeys As String = matches(1).Value.Trim
    Return KeyDuplicated(pMcdCode, pKeys)
  End Function

  ''' <summary>
  ''' Builds the SQL text directly, doubling any single quotes in both values. KEYS is compared as
  ''' an N'' Unicode literal and MCD_CODE as a plain literal. The table suffix comes from the
  ''' current context. Returns True when the count is above zero.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pMcdCode As String, ByVal pKeys As String) As Boolean
    Dim sql As String = <SqlText><![CDATA[SELECT COUNT(KEYS) FROM velvatix_MAIL]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ WHERE MCD_CODE=']]><%= If(pMcdCode, String.Empty).Replace("'", "''") %><![CDATA[' AND KEYS=N']]><%= If(pKeys, String.Empty).Replace("'", "''") %><![CDATA[']]></SqlText>.Value.Trim
    Return SQLCommander.GetScalarInteger(sql, String.Empty) > 0
  End Function

  ''' <summary>
  ''' Does nothing when the pair already exists; otherwise saves a new entry stamped with the
  ''' current time and user. The key fields and Created are set directly, while CreatedBy goes
  ''' through its setter. Dates and senders stay empty.
  ''' </summary>
  Public Shared Sub Log(ByVal pMcdCode As String, ByVal pKey As String)
    If KeyDuplicated(pMcdCode, pKey) Then Exit Sub
    Dim entry = BlankMailLog()

    With entry
      ._mcdCode = pMcdCode
      ._keys = pKey
      ._created = Now
      .CreatedBy = Context.velvatixContext.CurrentUserCode
      .Save()
    End With
  End Sub
#End Region
End Class
End Namespace
