Imports System.Xml.Linq
Imports Csla
Imports velvatix.Helper

''' <summary>
''' Emulate an AuditLogger as a Business Object able to track an account of activity on other Business objects.
''' ALOG and ALOGInfo are special BOs. They implement only persistency and Logging capabilities into table VELVATIX_AUDLOG
''' Format is: Source [env/table name]e.g. 'velvatix/PSGI' ; TimeStamp
''' </summary>
<Serializable()> _
Public Class ALOG
    Inherits Csla.BusinessBase(Of ALOG)

#Region " Business Methods "
    'key
    Private _DTB As String = String.Empty
    Private _source As String = String.Empty
    Private _timeStamp As Integer
    Private _dataKey As String = String.Empty

    'attributes
    Private _operator As String = String.Empty
    Private _activity As String = String.Empty
    Private _workstation As String = String.Empty
    Private _auditData As String = String.Empty

    ''' <summary>
    ''' Define a key to all instances of this Object class
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetIdValue() As Object
        ' The key joins source, timestamp, data key and operator with colons after trimming.
        ' _timeStamp is never assigned in this class, so it always contributes 0.
        Return String.Format("{0}:{1}:{2}:{3}",
          _source.Trim, _timeStamp, _dataKey.Trim, [_operator].Trim)
    End Function

    ''' <summary>
    ''' DTB, workstation and operator are taken from the current context when the object is
    ''' built, so every Log call records the calling user and machine.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _workstation = My.Computer.Name
        _operator = Context.velvatixContext.CurrentUserCode
    End Sub
#End Region

#Region " Logging Methods "
    ''' <summary>
    ''' Log a transaction on an environment/table
    ''' Suit to OBJ2XML, don't support situations where source has none keys
    ''' </summary>
    ''' <param name="source">velvatix/PSGI, implies source as String</param>
    ''' <param name="pActivity">Delete, Edit, Insert, New, ..</param>
    ''' <remarks></remarks>
    Public Shared Sub Log(ByVal source As Object, ByVal pActivity As String, _
               Optional ByVal DTB As String = "")
        ' Nothing is ignored without logging. The catch below also calls source.ToString, so
        ' it must never be reached with Nothing.
        If source Is Nothing Then Return
        Try
            Dim logobj As New ALOG
            ' The DTB argument applies only when the context gave no code. An empty argument
            ' never overrides it.
            If logobj._DTB Is Nothing AndAlso Not String.IsNullOrEmpty(DTB) Then
                logobj._DTB = DTB
            End If
            logobj._activity = Nz(pActivity, "N/A")
            ' Only DataTable snapshots are compressed. Every other source is stored as plain
            ' XML text.
            logobj._auditData = CType(OBJ2XML.DoConvert(source), XNode).ToString
            If TypeOf (source) Is DataTable Then
                logobj._auditData = Compressor.Compress(logobj._auditData)
            End If
            ' DATA_KEY is the source's ToString, which is the value GetLogForRecord(Object)
            ' later looks up.
            logobj._dataKey = source.ToString()
            logobj._source = source.GetType.ToString
            ' A new object is not dirty until marked, and without that Save would skip the
            ' insert.
            logobj.MarkDirty()
            logobj.ApplyEdit()
            logobj.Save()
        Catch ex As Exception
            ' Failures are written to the text log and swallowed, so auditing never stops the
            ' caller's operation.
            TextLogger.Log("AuditLogging Failed for {0}-{1}", pActivity, source.ToString)
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Shared Sub Log(ByVal LogType As String, ByVal logKey As String, ByVal Msg As String, ByVal pActivity As String)
        Try
            Dim logobj As New ALOG
            logobj._activity = Nz(pActivity, "N/A")
            ' Msg goes into an attribute, so the XML literal escapes its quotes and angle
            ' brackets.
            logobj._auditData = <Audit log=<%= Msg %>></Audit>.ToString
            logobj._dataKey = logKey
            logobj._source = LogType
            logobj.MarkDirty()
            logobj.ApplyEdit()
            logobj.Save()
        Catch ex As Exception
            TextLogger.Log("AuditLogging Failed for {0}-{1}", pActivity, LogType)
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Overrides Function Save() As ALOG
        ' Under ASP.NET the client address replaces the machine name taken in the constructor.
        If System.Web.HttpContext.Current IsNot Nothing Then
            _workstation = System.Web.HttpContext.Current.Request.UserHostAddress
        End If
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Delete affected records
    ''' </summary>
    ''' <param name="pSource"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteALOG(ByVal pSource As String)
        DataPortal.Delete(New Criteria(pSource))
    End Sub

#End Region ' Logging Methods

#Region " Data Access "

    'no specific criteria, this BO class is created to serve LOG purposes only
    <Serializable()> _
    Private Class Criteria
        Public _source As String = String.Empty
        Public Sub New(ByVal pSource As String)
            _source = pSource
        End Sub
    End Class

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _source = criteria._source
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    End Sub

    ''' <summary>
    ''' Insert records velvatix_AUDLOG, PK(DTB, SOURCE, TIME_STAMP, OPERATOR, DATA Hash)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_AUDLOG_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@SOURCE", _source.Trim)
        ' The stored time is taken at insert, not from _timeStamp.
        cm.Parameters.AddWithValue("@TIME_STAMP", Now)
        cm.Parameters.AddWithValue("@DATA_KEY", _dataKey.Trim)
        cm.Parameters.AddWithValue("@OPERATOR", [_operator].Trim)
        cm.Parameters.AddWithValue("@ACTIVITY", [_activity].Trim)
        cm.Parameters.AddWithValue("@WORKSTATION", _workstation.Trim)
        cm.Parameters.AddWithValue("@AUDIT_DATA", _auditData.Trim)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' The stored procedure handles both insert and update, so an update makes the same
        ' call.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_source))
    End Sub

    ''' <summary>
    ''' Delete from velvatix_AUDLOG
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = "DELETE velvatix_AUDLOG WHERE [DTB]=@DTB AND [SOURCE]=@SOURCE"
                ' Deletion is limited to this instance's DTB and removes every entry for the
                ' source, not a single row.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@SOURCE", criteria._source.Trim)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region
End Class
