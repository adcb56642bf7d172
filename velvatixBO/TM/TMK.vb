' Records which keys of an external data type have been marked as interfaced, as rows in
' velvatix_TM_KEYS scoped by the DTB and SITE values from velvatixContext. TMK is the editable
' row, identified by a "type:keys" string that its factories and CompareTo split with one shared
' regular expression. TMKInfo is the read-only row exposed through TMKInfoList, whose cache saves
' and data-portal calls invalidate. Batch marking runs in stages: MarkingCommand writes rows under
' a "___:" prefixed type, CommitMarking strips that prefix, ClearTempMarking discards prefixed
' rows that were never committed, and DetectPostingInProgress checks both staged and committed
' rows for overlapping keys.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Data
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace TM

  <Serializable()> _
  Public Class TMK
    Inherits BusinessBase(Of TMK)
    Implements IComparable

    ''' <summary>
    ''' Captured from velvatixContext in the constructor, so an instance keeps the DTB and SITE that
    ''' were current when it was created; Fetch and Delete filter on these values rather than on the
    ''' context at call time.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    Private _extDataType As String = String.Empty
    Private _keys As String = String.Empty
    ''' <summary>
    ''' Holds the UPDATED column, which the marking workflow fills with a target id rather than a
    ''' date.
    ''' </summary>
    Private _updated As String = String.Empty
    Private _updatedBy As String = String.Empty

#Region " Business Properties and Methods "

    ''' <summary>
    ''' DataObjectField(True, False) flags this property as part of the primary key, but not as an
    ''' identity column; Keys carries the same flag, so the two together form the key.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ExtDataType() As String
      Get
        Return _extDataType
      End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Keys() As String
      Get
        Return _keys
      End Get
    End Property

    ''' <summary>
    ''' Builds the "type:keys" identity string from trimmed values, for example type "AR " and keys
    ''' "INV1" give "AR:INV1"; CompareTo, NewBO, GetBO and CloneTMK parse this same format.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object
      Return String.Format("{0}:{1}", _extDataType.Trim, _keys.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      'To compare to object the KEY needs be broken to two part and the condition then matched
      Dim ID As String = IDObject.ToString

      ' The first alternative matches the text up to the first colon, and the lookbehind
      ' alternative matches each run that follows a colon, so "AR:INV1" yields "AR" then "INV1";
      ' only the first two matches are used, so "A:B:C" compares as "A" and "B".
      Dim x As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

      Dim IDKeysVal As String = x(0).Value.Trim
      Dim IDLine_IDVal As String = x(1).Value.Trim

      ' Ordering is by the data type part first; the keys part only decides when the types are
      ' equal.
      If _extDataType.Trim < IDKeysVal Then
        Return -1
      ElseIf _extDataType.Trim > IDKeysVal Then
        Return 1
      End If

      Return _keys.Trim.CompareTo(IDLine_IDVal)

    End Function

#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' The data portal creates instances through this private constructor, so every TMK, whether
    ''' created, fetched or blank, picks up the DTB and SITE from the context.
    ''' </summary>
    Private Sub New()
      ' prevent direct creation
      _DTB = velvatixContext.CurrentBECode()
      _SITE = velvatixContext.MySite()

    End Sub

    ''' <summary>
    ''' Returns an instance that has not gone through DataPortal_Create, so validation rules have
    ''' not run and the type and keys are empty.
    ''' </summary>
    Public Shared Function BlankTMK() As TMK
      Return New TMK
    End Function

    Public Shared Function NewTMK(ByVal pExtDataType As String, ByVal pKeys As String) As TMK
      Return DataPortal.Create(Of TMK)(New Criteria(pExtDataType, pKeys))
    End Function

    ''' <summary>
    ''' Splits an id such as "AR:INV1" into type "AR" and keys "INV1" with the same pattern as
    ''' CompareTo, then creates a new object.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As TMK
      Dim x As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
      Dim IDKeysVal As String = x(0).Value.Trim
      Dim IDLine_IDVal As String = x(1).Value.Trim

      Return TMK.NewTMK(IDKeysVal, IDLine_IDVal)
    End Function

    Public Shared Function GetTMK(ByVal pExtDataType As String, ByVal pKeys As String) As TMK
      Return DataPortal.Fetch(Of TMK)(New Criteria(pExtDataType, pKeys))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As TMK
      Dim x As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
      Dim IDKeysVal As String = x(0).Value.Trim
      Dim IDLine_IDVal As String = x(1).Value.Trim

      Return TMK.GetTMK(IDKeysVal, IDLine_IDVal)
    End Function

    ''' <summary>
    ''' Deletion goes through the data portal with only a criteria object, so DataPortal_Delete
    ''' filters on the DTB and SITE captured by the instance the portal constructs.
    ''' </summary>
    Public Shared Sub DeleteTMK(ByVal pExtDataType As String, ByVal pKeys As String)
      DataPortal.Delete(New Criteria(pExtDataType, pKeys))
    End Sub

    ''' <summary>
    ''' Removes every marker of the given type for the current DTB and SITE, whatever its keys;
    ''' SqlText escapes the type so it can sit inside the quoted literal.
    ''' </summary>
    Public Shared Sub ResetTMK(ByVal pExtDataType As String)

      Dim sSQLcmd As String = <Script>DELETE FROM velvatix_TM_KEYS WHERE DTB='<%= velvatixContext.CurrentBECode()%>' AND SITE='<%= velvatixContext.MySite()%>' AND EXT_DATA_TYPE='<%= SqlText(pExtDataType) %>'</Script>.Value

      SQLCommander.RunInsertUpdate(sSQLcmd, "", 0)
    End Sub

    ''' <summary>
    ''' Unchanged or invalid objects come back as-is without touching the database; otherwise
    ''' pending edits are applied, the cached list is invalidated, and the base Save result is
    ''' returned, so callers should keep the returned reference.
    ''' </summary>
    Public Overrides Function Save() As TMK
      If Not IsDirty Then Return Me
      If Not IsSavable Then Return Me

      ApplyEdit()
      TMKInfoList.InvalidateCache()
      Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this object under a new "type:keys" id; MarkNew flags the copy as new and dirty, so a
    ''' later Save does not short-circuit on IsDirty and performs an insert.
    ''' </summary>
    Public Function CloneTMK(ByVal ID As String) As TMK
      Dim x As TMK = MyBase.Clone
      Dim y As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
      Dim IDKeysVal As String = y(0).Value.Trim
      Dim IDLine_IDVal As String = y(1).Value.Trim

      x._extDataType = IDKeysVal
      x._keys = IDLine_IDVal

      x.MarkNew()
      x.ApplyEdit()

      Return x
    End Function


#End Region

#Region " Data Access Portal "

    ''' <summary>
    ''' RunLocal makes creation run where it is called, without a round trip to the server, because
    ''' it only copies criteria values and checks rules.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
      _extDataType = criteria._extDataType
      _keys = criteria._keys
      ValidationRules.CheckRules()
    End Sub

#If Not Silverlight Then
    ''' <summary>
    ''' If no row matches, the fields keep their empty initial values, so a fetch of a missing
    ''' marker returns an object whose type and keys are empty rather than failing.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using cn As ConnectionManager = ConnectionManager.GetManager()
        Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand

          cm.CommandText = <Script>
                             SELECT * FROM velvatix_TM_KEYS WHERE DTB=@DTB AND 
                                                          SITE=@SITE AND
                                                          KEYS=@KEYS AND
                                                          EXT_DATA_TYPE=@EXT_DATA_TYPE
                                     </Script>.Value.Trim
          cm.Parameters.AddWithValue("@DTB", _DTB)
          cm.Parameters.AddWithValue("@SITE", _SITE)
          ' A Nothing criteria value is sent as an empty string, because a Nothing parameter value
          ' would not bind.
          cm.Parameters.AddWithValue("@KEYS", If(criteria._keys, String.Empty))
          cm.Parameters.AddWithValue("@EXT_DATA_TYPE", If(criteria._extDataType, String.Empty))
          Using dr As New SafeDataReader(cm.ExecuteReader)
            If dr.Read Then
              ' Trailing spaces from the stored columns are removed so the values compare with the
              ' trimmed ids produced by GetIdValue.
              _extDataType = dr.GetString("EXT_DATA_TYPE").TrimEnd
              _keys = dr.GetString("KEYS").TrimEnd
              _updated = dr.GetString("UPDATED").TrimEnd
              _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
            End If
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' The same stored procedure serves insert and update, so DataPortal_Update simply delegates
    ''' here.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
      Using cn As ConnectionManager = ConnectionManager.GetManager()
        Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "velvatix_TMK_InsertUpdate"
          AddInsertParameters(cm)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

      cm.Parameters.AddWithValue("@DTB", _DTB)
      cm.Parameters.AddWithValue("@SITE", _SITE)
      cm.Parameters.AddWithValue("@EXT_DATA_TYPE", _extDataType.Trim)
      cm.Parameters.AddWithValue("@KEYS", _keys.Trim)
      ' Each save stamps the current date and the current user, overwriting any UPDATED value that
      ' was loaded.
      cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
      cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
    End Sub

    Protected Overrides Sub DataPortal_Update()
      DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Rebuilds criteria from the object's own type and keys so that immediate deletion shares the
    ''' code path with DeleteTMK.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
      DataPortal_Delete(New Criteria(_extDataType, _keys))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

      Using cn As ConnectionManager = ConnectionManager.GetManager()
        Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand

          cm.CommandText = <Script>
                             DELETE velvatix_TM_KEYS WHERE DTB=@DTB AND 
                                                          SITE=@SITE AND
                                                          KEYS=@KEYS AND
                                                          EXT_DATA_TYPE=@EXT_DATA_TYPE
                                     </Script>.Value
          cm.Parameters.AddWithValue("@DTB", _DTB)
          cm.Parameters.AddWithValue("@SITE", _SITE)
          cm.Parameters.AddWithValue("@KEYS", If(criteria._keys, String.Empty))
          cm.Parameters.AddWithValue("@EXT_DATA_TYPE", If(criteria._extDataType, String.Empty))
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub
#End If

    ''' <summary>
    ''' On the server every data-portal operation clears the cached TMKInfoList, which complements
    ''' the client-side invalidation in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
      If (ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server) Then
        TMKInfoList.InvalidateCache()
      End If
    End Sub

    ''' <summary>
    ''' Answers from the cached TMKInfoList rather than from the database; the matched info returned
    ''' through rv is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
      Dim rv As TMKInfo = Nothing
      Return TMKInfoList.ContainsID(ID, rv)

    End Function

    ''' <summary>
    ''' True when at least one marker of this type, staged or committed rows are not distinguished
    ''' except by the exact type text, exists for the current DTB and SITE.
    ''' </summary>
    Public Shared Function HasOldMarker(ByVal pExtDataType As String) As Boolean
      Dim CommandString As String = <Script>
                               SELECT COUNT(*)FROM velvatix_TM_KEYS WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                                                         SITE='<%= velvatixContext.MySite %>' AND 
                                                         EXT_DATA_TYPE = '<%= SqlText(pExtDataType) %>'
                                     </Script>.Value

      Dim dimRecods As Integer = SQLCommander.GetScalarInteger(CommandString, "")
      Return (dimRecods > 0)
    End Function

    Public Shared Sub DetectPostingInProgress(ByVal pExtDataType As String, ByVal keys As IEnumerable(Of String))

      TextLogger.Log("Checking posting session of {0} in progress", pExtDataType)
      TextLogger.Flush()
      Dim dimRecods As Integer
      ' An empty key set skips the check entirely, so no error is raised.
      If keys.Count > 0 Then
        ' Builds an IN list of quoted keys with trailing spaces removed and quotes doubled,
        ' dropping duplicates; for example keys "A ", "B" and "A" give 'A','B'.
        Dim filter As String = String.Join(",", (From key In keys Select bci = String.Format("'{0}'", SqlText(key.TrimEnd))).Distinct().ToArray())

        ' Matches both the staged "___:" form of the type and the committed form, so a key that is
        ' part of an uncommitted run also counts as processed.
        Dim CommandString As String = <Script>
                              SELECT count(*) FROM velvatix_TM_KEYS WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                                                                     SITE='<%= velvatixContext.MySite %>' 
                                AND (EXT_DATA_TYPE = '___:<%= SqlText(pExtDataType) %>' OR EXT_DATA_TYPE = '<%= SqlText(pExtDataType) %>')
                                AND KEYS IN (<%= filter %>)
                                              </Script>.Value.Trim

        dimRecods = SQLCommander.GetScalarInteger(CommandString, "")
        ' Any overlap stops the run with a business-rule error before anything is written.
        If dimRecods > 0 Then
          ExceptionThower.BusinessRuleStop("Some of the keys has been processed. Refresh user interface and run again")
        End If
      End If

    End Sub

    ''' <summary>
    ''' Deletes only staged rows of this type, those still carrying the "___:" prefix, leaving
    ''' committed markers untouched.
    ''' </summary>
    Public Shared Sub ClearTempMarking(ByVal pExtDataType As String)
      TextLogger.Log("Clear last errorneous marking session of {0}", pExtDataType)
      TextLogger.Flush()
      Dim CommandString As String = <Script>
                               DELETE FROM velvatix_TM_KEYS WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                                                         SITE='<%= velvatixContext.MySite %>' AND 
                                                         EXT_DATA_TYPE = '___:<%= SqlText(pExtDataType) %>'
                                    </Script>.Value.Trim
      SQLCommander.RunInsertUpdate(CommandString, "", 0)

    End Sub

    ''' <summary>
    ''' Stages markers by writing them under the "___:" prefixed type; they stay staged until
    ''' CommitMarking renames them or ClearTempMarking removes them, and TargetId is stored in the
    ''' UPDATED column of each row.
    ''' </summary>
    Public Shared Sub MarkKeysAsInterfaced(ByVal pExtDataType As String, ByVal keys As IEnumerable(Of String), ByVal TargetId As String)
      TextLogger.Log("Mark datasource {0} as interfaced", pExtDataType)
      TextLogger.Flush()
      Dim command As New MarkingCommand
      command._ExtDataType = "___:" & pExtDataType
      command._keys = keys
      command._updated = TargetId

      DataPortal.Execute(command)
    End Sub

    ''' <summary>
    ''' Takes a single key and renames it to "Un_Mark_" plus a timestamp plus the old key instead of
    ''' deleting the row, so the key no longer matches later checks while the row remains.
    ''' </summary>
    Public Shared Sub UnMarkKeysAsInterfaced(ByVal pExtDataType As String, ByVal keys As String)
      Dim CommandString As String = <Script>UPDATE velvatix_TM_KEYS SET KEYS='Un_Mark_<%= Now.ToDateTimeString %>_<%= SqlText(keys) %>', UPDATED_BY='<%= velvatixContext.CurrentUserCode %>'
            WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                  SITE='<%= velvatixContext.MySite %>' AND 
                  EXT_DATA_TYPE = N'<%= SqlText(pExtDataType) %>'
                  AND KEYS='<%= SqlText(keys) %>' </Script>.Value
      SQLCommander.RunInsertUpdate(CommandString, "", 0)
    End Sub


    ''' <summary>
    ''' Commits every staged row of this type by stripping the four-character "___:" prefix: SQL
    ''' SUBSTRING starting at position 5 turns "___:AR" into "AR", keeping at most 25 characters.
    ''' </summary>
    Public Shared Sub CommitMarking(ByVal pExtDataType As String, Optional ByVal TargetId As String = "")
      TextLogger.Log("Commit marking {0} datasource as interfaced", pExtDataType)
      TextLogger.Flush()
      Dim CommandString As String
      If String.IsNullOrEmpty(TargetId) Then
        CommandString = <Script>
                          UPDATE velvatix_TM_KEYS SET EXT_DATA_TYPE=substring([EXT_DATA_TYPE],5,25) 
            WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                  SITE='<%= velvatixContext.MySite %>' AND 
                  EXT_DATA_TYPE = '___:<%= SqlText(pExtDataType) %>'
                                          </Script>.Value.Trim
      Else
        ' When TargetId is given, the commit also overwrites UPDATED on each row with it.
        CommandString = <Script>
                          UPDATE velvatix_TM_KEYS SET EXT_DATA_TYPE=substring([EXT_DATA_TYPE],5,25), UPDATED='<%= SqlText(TargetId) %>'  
            WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND 
                  SITE='<%= velvatixContext.MySite %>' AND 
                  EXT_DATA_TYPE = '___:<%= SqlText(pExtDataType) %>'
                                          </Script>.Value.Trim
      End If
      SQLCommander.RunInsertUpdate(CommandString, "", 0)
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can be embedded inside a '...' SQL literal; Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
      If value Is Nothing Then Return value
      Return value.Replace("'", "''")
    End Function

#End Region

#Region " Command Obvects "

    ''' <summary>
    ''' Command object that carries the staged type, the keys and the target id through the data
    ''' portal and writes one row per distinct key.
    ''' </summary>
    <Serializable()> _
    Private Class MarkingCommand
      Inherits CommandBase

      Private _DTB As String = String.Empty
      Private _SITE As String = String.Empty
      Private _user As String = String.Empty

      Public _updated As String = String.Empty


      Public _keys As IEnumerable(Of String)
      Public _ExtDataType As String = String.Empty

      ''' <summary>
      ''' Context values are read when the command is constructed, on the calling side, and travel
      ''' with the serialized command.
      ''' </summary>
      Public Sub New()
        _DTB = velvatixContext.CurrentBECode()
        _SITE = velvatixContext.MySite()
        _user = velvatixContext.CurrentUserCode
      End Sub

      Protected Overrides Sub DataPortal_Execute()
        Using cn As ConnectionManager = ConnectionManager.GetManager
          Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_TMK_InsertUpdate"
            ' The configured timeout is applied only when it is positive; otherwise the command
            ' keeps its default.
            If Database.SqlTimeOut > 0 Then
              cm.CommandTimeout = Database.SqlTimeOut
            End If
            ' One command object is reused for every key, so its parameters are added afresh and
            ' cleared after each execution; without the Clear, the second key would add duplicate
            ' parameter names.
            For Each k In Me._keys.Distinct
              cm.Parameters.AddWithValue("@DTB", _DTB)
              cm.Parameters.AddWithValue("@SITE", _SITE)
              cm.Parameters.AddWithValue("@EXT_DATA_TYPE", _ExtDataType.Trim)
              cm.Parameters.AddWithValue("@KEYS", k.TrimEnd)
              cm.Parameters.AddWithValue("@UPDATED", _updated)
              cm.Parameters.AddWithValue("@UPDATED_BY", _user)
              cm.ExecuteNonQuery()
              cm.Parameters.Clear()
            Next
          End Using
        End Using
      End Sub
    End Class


    ''' <summary>
    ''' Carries the type and keys values to the data-portal methods; Serializable lets it cross to
    ''' the server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
      Public _extDataType As String = String.Empty
      Public _keys As String = String.Empty

      Public Sub New(ByVal pExtDataType As String, ByVal pKeys As String)
        _extDataType = pExtDataType
        _keys = pKeys
      End Sub
    End Class

#End Region

  End Class

  ''' <summary>
  ''' Read-only projection of a velvatix_TM_KEYS row, built from a data reader for TMKInfoList.
  ''' </summary>
  <Serializable()> _
  Public Class TMKInfo
    Inherits ReadOnlyBase(Of TMKInfo)
    Implements IComparable, Helper.IInfo

    Private _extDataType As String = String.Empty
    Private _keys As String = String.Empty
    Private _updated As String = String.Empty
    Private _updatedBy As String = String.Empty

#Region " Business Properties and Methods "

    Public ReadOnly Property ExtDataType() As String
      Get
        Return _extDataType
      End Get
    End Property
    Public ReadOnly Property Keys() As String
      Get
        Return _keys
      End Get
    End Property
    Public ReadOnly Property Updated() As String
      Get
        Return _updated
      End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property
    Protected Overloads Overrides Function GetIdValue() As Object
      Return String.Format("{0}:{1}", _extDataType.Trim, _keys.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      'To compare to object the KEY needs be broken to two part and the condition then matched
      Dim ID As String = IDObject.ToString

      Dim x As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

      Dim IDKeysVal As String = x(0).Value.Trim
      Dim IDLine_IDVal As String = x(1).Value.Trim

      If _extDataType.Trim < IDKeysVal Then
        Return -1
      ElseIf _extDataType.Trim > IDKeysVal Then
        Return 1
      End If

      Return _keys.Trim.CompareTo(IDLine_IDVal)

    End Function

    ''' <summary>
    ''' The IInfo members map Code to the keys, LookUp to the data type, and Description to the
    ''' UPDATED value.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
      Get
        Return _keys
      End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
      Get
        Return _extDataType
      End Get
    End Property
    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
      Get
        Return _updated
      End Get
    End Property


#End Region

#Region " Factory Methods "

    Public Sub InvalidateCache()
      TMKInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetTMKInfo(ByVal dr As SafeDataReader) As TMKInfo
      Return New TMKInfo(dr)
    End Function

    ''' <summary>
    ''' Builds an info object from values alone, with UPDATED and UPDATED_BY left empty, without
    ''' reading the database.
    ''' </summary>
    Friend Shared Function EmptyTMKInfo(Optional ByVal pExtDataType As String = "", Optional ByVal pKeys As String = "") As TMKInfo
      Dim x As New TMKInfo
      With x
        ._extDataType = pExtDataType
        ._keys = pKeys
      End With
      Return x
    End Function

    ''' <summary>
    ''' Unlike TMK's fetch, which trims only the end, this trims both ends of every column.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
      ' prevent direct creation
      _extDataType = dr.GetString("EXT_DATA_TYPE").Trim
      _keys = dr.GetString("KEYS").Trim
      _updated = dr.GetString("UPDATED").Trim
      _updatedBy = dr.GetString("UPDATED_BY").Trim

    End Sub

    Private Sub New()
    End Sub

#End Region

  End Class


End Namespace
