' Keeps one log row per pair of SMS code and key, in a table whose name is velvatix_SMS followed
' by the current business-entity code. Log returns early when KeyDuplicated already finds the
' pair; otherwise it builds a blank object, fills it and calls Save. Save sends new and existing
' objects alike through DataPortal_Insert and the same stored procedure. GetSMSLog and
' DeleteSMSLog wrap the key pair in Criteria for the CSLA data portal, which then calls
' DataPortal_Fetch or DataPortal_Delete. The table suffix is captured when an object is
' constructed, so each object keeps using the table that was current at that moment.
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess

Namespace SMS

  <Serializable()> _
  Public Class SMSLog : Inherits BusinessBase(Of SMSLog) : Implements IComparable

    ''' <summary>
    ''' Orders this object against the text of IDObject, which must have the "code:keys" form that
    ''' GetIdValue builds, since CSLA's ToString returns that identity text. The regex yields the
    ''' part before the first colon and each part after a colon, so "A01:K9" gives "A01" and "K9".
    ''' Objects compare by trimmed SMS code first, then by trimmed keys. Text with no colon gives
    ''' only one match, so reading idParts(1) throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim idText As String = IDObject.ToString

        Dim idParts As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(idText, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim sxID As String = idParts(0).Value.Trim
        Dim sxCode As String = idParts(1).Value.Trim

        If _SMSCode.Trim < sxID Then
            Return -1
        ElseIf _SMSCode.Trim > sxID Then
            Return 1
        Else
            If _keys.Trim < sxCode Then
                Return -1
            ElseIf _keys.Trim > sxCode Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Private so that callers go through the factory methods; the data portal also builds
    ''' instances through it. It copies the current business-entity code into _DTB, which becomes
    ''' the table suffix for fetch, insert and delete.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Builds the object directly, without the data portal, so DataPortal_Create and its rule check
    ''' do not run. Code and keys stay empty until code inside the class sets them, as Log does.
    ''' </summary>
    Public Shared Function BlankSMSLog() As SMSLog
        Return New SMSLog()
    End Function

    ''' <summary>
    ''' Returns an object even when no row matches; its fields then keep their empty defaults,
    ''' because DataPortal_Fetch fills them only when a row is read.
    ''' </summary>
    Public Shared Function GetSMSLog(ByVal pSMSCode As String, ByVal pKeys As String) As SMSLog
        Return DataPortal.Fetch(Of SMSLog)(New Criteria(pSMSCode, pKeys))
    End Function
    Public Shared Sub DeleteSMSLog(ByVal pSMSCode As String, ByVal pKeys As String)
        DataPortal.Delete(New Criteria(pSMSCode, pKeys))
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Table-name suffix; only the constructor sets it.
    ''' </summary>
    Private _DTB As String = String.Empty

    Private _SMSCode As String = String.Empty
    ''' <summary>
    ''' Marked as a key field and read-only, because only fetch, DataPortal_Create or Log assign it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property SMSCode() As String
        Get
            Return _SMSCode
        End Get
    End Property

    Private _keys As String = String.Empty
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Keys() As String
        Get
            Return _keys
        End Get
    End Property

    Private _created As Date
    Public Property Created() As Date
        Get
            Return _created
        End Get
        Set(ByVal value As Date)
            ' The Equals check skips unchanged values, so PropertyHasChanged, which marks the
            ' object dirty, runs only on a real change.
            If _created.Equals(value) = False Then
                _created = value
                PropertyHasChanged("Created")
            End If
        End Set
    End Property

    Private _createdBy As String = String.Empty
    Public Property CreatedBy() As String
        Get
            Return _createdBy
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so the later Trim and Equals calls on this
            ' field never meet a null.
            If value Is Nothing Then value = String.Empty
            If _createdBy.Equals(value) = False Then
                _createdBy = value
                PropertyHasChanged("CreatedBy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A date left at Date's default is sent to the database as NULL by AddInsertParameters.
    ''' SafeDataReader returns a NULL column as that same default, so an empty slot survives a save
    ''' and reload unchanged.
    ''' </summary>
    Private _date1 As Date
    Public Property Date1() As Date
        Get
            Return _date1
        End Get
        Set(ByVal value As Date)
            If _date1.Equals(value) = False Then
                _date1 = value
                PropertyHasChanged("Date1")
            End If
        End Set
    End Property

    Private _sender1 As String = String.Empty
    Public Property Sender1() As String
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

    Private _date2 As Date
    Public Property Date2() As Date
        Get
            Return _date2
        End Get
        Set(ByVal value As Date)
            If _date2.Equals(value) = False Then
                _date2 = value
                PropertyHasChanged("Date2")
            End If
        End Set
    End Property

    Private _sender2 As String = String.Empty
    Public Property Sender2() As String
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

    Private _date3 As Date
    Public Property Date3() As Date
        Get
            Return _date3
        End Get
        Set(ByVal value As Date)
            If _date3.Equals(value) = False Then
                _date3 = value
                PropertyHasChanged("Date3")
            End If
        End Set
    End Property

    Private _sender3 As String = String.Empty
    Public Property Sender3() As String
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

    Private _date4 As Date
    Public Property Date4() As Date
        Get
            Return _date4
        End Get
        Set(ByVal value As Date)
            If _date4.Equals(value) = False Then
                _date4 = value
                PropertyHasChanged("Date4")
            End If
        End Set
    End Property

    Private _sender4 As String = String.Empty
    Public Property Sender4() As String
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

    Private _date5 As Date
    Public Property Date5() As Date
        Get
            Return _date5
        End Get
        Set(ByVal value As Date)
            If _date5.Equals(value) = False Then
                _date5 = value
                PropertyHasChanged("Date5")
            End If
        End Set
    End Property

    Private _sender5 As String = String.Empty
    Public Property Sender5() As String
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


#End Region

#Region " Base Overrides "
    ''' <summary>
    ''' Identity is the trimmed "code:keys" text; for example, SMS code "A01 " with keys "K9" gives
    ''' "A01:K9". CompareTo and Exists split this text at colons, so each part reads back correctly
    ''' only when it holds no colon of its own.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _
                                  _SMSCode.Trim, _
                                  _keys.Trim)
    End Function
#End Region

    ''' <summary>
    ''' An unchanged object throws with the NOTDIRTY resource text. An object that cannot be saved
    ''' throws with the INVALID text, formatted with the SMSLog resource name. ApplyEdit runs before
    ''' the base Save passes the object to the data portal.
    ''' </summary>
    Public Overrides Function Save() As SMSLog
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable() Then
            Throw New Validation.ValidationException(String.Format( _
            Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("SMSLog")))
        End If

        Me.ApplyEdit()

        Return MyBase.Save()
    End Function

#Region " Data Access "
    ''' <summary>
    ''' Carries the key pair to the data portal; it is serializable so the portal can pass it across
    ''' a process boundary.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _SMSCode As String = String.Empty
        Public _keys As String = String.Empty

        Public Sub New(ByVal pSMSCode As String, ByVal pKeys As String)
            _SMSCode = pSMSCode
            _keys = pKeys
        End Sub
    End Class

    ''' <summary>
    ''' Runs on the client without a round trip to the data portal server. It copies the key pair
    ''' and then runs the validation rules, so the broken-rule state matches the new key.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' we're not loading static data from DB
        ' Primary Key(s) Assigning Value here
        _SMSCode = criteria._SMSCode
        _keys = criteria._keys
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads at most one row, the first one the reader returns for the key pair. A null key part is
    ''' sent as an empty string. When no row matches, no field is changed.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

                ' The table suffix from _DTB is spliced into the text, because SQL cannot take a
                ' table name as a parameter; the key values go as parameters.
                cm.CommandText = _
                <script>SELECT * FROM velvatix_SMS<%= _DTB %> WHERE SMS_CODE=@SMS_CODE AND KEYS=@KEYS</script>.Value.Trim
                cm.Parameters.AddWithValue("@SMS_CODE", If(criteria._SMSCode, String.Empty))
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
    ''' Column names must match the table. String values are TrimEnd-ed to drop trailing spaces, and
    ''' SafeDataReader turns NULL into an empty string or the default Date.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _SMSCode = dr.GetString("SMS_CODE").TrimEnd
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
    ''' Serves both insert and update, because DataPortal_Update calls it. Both paths therefore run
    ''' one stored procedure, whose name is built from the table suffix.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure


                cm.CommandText = _
                <Script>velvatix_SMS<%= _DTB %>_InsertUpdate</Script>.Value.Trim

                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Text values are trimmed before sending, and Created is always sent as it is. Each of the
    ''' five dates goes as NULL while it still holds Date's default. For example, a row written by
    ''' Log has only Created set, so DATE1 to DATE5 are all sent as NULL.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@SMS_CODE", _SMSCode.Trim)
        cm.Parameters.AddWithValue("@KEYS", _keys.Trim)
        cm.Parameters.AddWithValue("@CREATED", _created)
        cm.Parameters.AddWithValue("@CREATED_BY", _createdBy.Trim)
        If _date1 = Nothing Then
            cm.Parameters.AddWithValue("@DATE1", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE1", _date1)
        End If
        If _date2 = Nothing Then
            cm.Parameters.AddWithValue("@DATE2", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE2", _date2)
        End If
        If _date3 = Nothing Then
            cm.Parameters.AddWithValue("@DATE3", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE3", _date3)
        End If
        If _date4 = Nothing Then
            cm.Parameters.AddWithValue("@DATE4", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE4", _date4)
        End If
        If _date5 = Nothing Then
            cm.Parameters.AddWithValue("@DATE5", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@DATE5", _date5)
        End If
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
    ''' Removes the stored row for this object's current key pair, through the same delete that
    ''' DeleteSMSLog uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_SMSCode, _keys))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' Takes its connection from ConnectionManager.GetManager, unlike Fetch and Insert, which
        ' open their own SqlConnection.
        Using cn As ConnectionManager = ConnectionManager.GetManager()

            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandText = _
                <SqlText>DELETE velvatix_SMS<%= _DTB %> WHERE SMS_CODE=@SMS_CODE AND KEYS=@KEYS</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@SMS_CODE", If(criteria._SMSCode, String.Empty))
                cm.Parameters.AddWithValue("@KEYS", If(criteria._keys, String.Empty))

                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Splits ID the way CompareTo does, so "A01:K9" checks SMS code "A01" with keys "K9". ID must
    ''' contain a colon, or reading the second match throws.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim idParts As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim sxID As String = idParts(0).Value.Trim
        Dim sxCode As String = idParts(1).Value.Trim
        Return SMSLog.KeyDuplicated(sxID, sxCode)
    End Function
    ''' <summary>
    ''' Counts rows for the pair in the table of the business-entity code current at call time. The
    ''' values are written into the SQL as literals with single quotes doubled, and KEYS is compared
    ''' to an N-prefixed literal. Null inputs count as empty strings, and any count above zero
    ''' returns True.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pSMSCode As String, _
                                         ByVal pKeys As String) As Boolean
        Dim sSQL As String = <SqlText>SELECT COUNT(KEYS) FROM velvatix_SMS<%= Helper.Context.velvatixContext.CurrentBECode %> WHERE SMS_CODE='<%= If(pSMSCode, String.Empty).Replace("'", "''") %>' AND KEYS=N'<%= If(pKeys, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(sSQL, "") > 0
    End Function
#End Region

    ''' <summary>
    ''' Writes the pair at most once per call, returning as soon as KeyDuplicated finds it. Keys and
    ''' Created are written straight to the fields, so PropertyHasChanged does not run for them.
    ''' CreatedBy goes through its setter, which marks the object changed only when the user code is
    ''' not empty. Save throws if the object ends up not dirty or not savable.
    ''' </summary>
    Public Shared Sub Log(ByVal pSMSCode As String, ByVal pKey As String)
        If SMSLog.KeyDuplicated(pSMSCode, pKey) Then
            Exit Sub
        End If

        Dim z As SMSLog = SMSLog.BlankSMSLog
        z._SMSCode = pSMSCode
        z._keys = pKey
        z._created = Now
        z.CreatedBy = Helper.Context.velvatixContext.CurrentUserCode
        z.Save()
    End Sub

End Class
End Namespace
