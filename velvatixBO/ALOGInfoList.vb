' Loads audit entries from VELVATIX_AUDLOG into a read-only list and can flatten them into a
' report table. Each shared query method builds SQL text with quotes doubled by SqlValue, and all
' but GetLogOfUser restrict rows to the current DTB code. GetLog wraps the text in FilterCriteria
' and sends it through DataPortal.Fetch, which runs DataPortal_Fetch and ExecuteFetch to add one
' ALOGInfo per row. GetReportDatasetOf works on an already-loaded list, keeping the entries of one
' source and turning the XML attributes of their audit data into columns.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Linq
Imports Csla
Imports velvatix.Helper

''' <summary>
''' List of entries in Logging for a given Source [table name e.g.PSGI] existing in
''' table VELVATIX_AUDLOG
''' ALOG and ALOGInfo are special BOs. They implement only persistency and logging capabilities into table VELVATIX_AUDLOG
''' </summary>
<Serializable()> _
Public Class ALOGInfoList
    Inherits Csla.ReadOnlyListBase(Of ALOGInfoList, ALOGInfo)

    ''' <summary>
    ''' This field is shared by all lists. It holds the DTB of whichever list was constructed
    ''' last; no query reads it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Public Function GetReportDatasetOf(ByVal pClassName As String, Optional ByVal tableName As String = "") As System.Data.DataTable

        Dim infoList As List(Of ALOGInfo) = Me.Where(Function(subinfo) subinfo.Source = pClassName).ToList

        Dim dt As DataTable = New DataTable(pClassName)
        If Not String.IsNullOrEmpty(tableName) Then
            dt.TableName = tableName
        End If

        dt.BeginLoadData()
        Dim cols As DataColumnCollection = dt.Columns

        '=========================================================================
        'Dynamically build empty table to hold audLog information for reporting
        'Columns: timestamp, operator, workstation, activity, ...
        'Data as passed by audLog[of a list of objects]
        '=========================================================================
        Dim DTCol As DataColumn = New DataColumn("TimeStamp")
        ' Typing the column as DateTime keeps TimeStamp values as dates; the other columns default
        ' to String.
        DTCol.DataType = Now.GetType
        cols.Add(DTCol)
        dt.Columns.Add("Operator")
        dt.Columns.Add("Workstation")
        dt.Columns.Add("Activity")
        Try
            ' The column layout is taken from the first entry alone; when no entry matched, First
            ' throws, the outer Catch logs it, and the table comes back with only the four fixed
            ' columns and no rows.
            Dim firstData As String = infoList.First.AuditData
            ' Audit data starting with this prefix is treated as compressed and expanded by
            ' Compressor.Decompress before parsing; ALOG.Log compresses the audit data of
            ' DataTable sources.
            If firstData.StartsWith("H4sIA") Then
                firstData = Compressor.Decompress(firstData)
            End If
            Dim info As XElement = XElement.Parse(firstData)

            '=========================================================================
            'check the original list of objects according to those possible attributes
            '=========================================================================

            Dim AttrList As List(Of XAttribute) =
                (
                   From attr As XAttribute
                            In info.Attributes()
                            Select attr).ToList

            For Each attr As XAttribute In AttrList
                dt.Columns.Add(attr.Name.ToString) 'audLog properties
            Next

            '=========================================================================
            'in the original list of objects
            '=========================================================================

            For Each subinfo As ALOGInfo In infoList
                Dim DR As DataRow = dt.NewRow
                DR("TimeStamp") = subinfo.TimeStamp
                DR("Operator") = subinfo.Operator
                DR("Workstation") = subinfo.Workstation
                DR("Activity") = subinfo.Activity

                '=========================================================================
                'add 'properties' into info xml
                '=========================================================================

                Try
                    ' If this entry's data fails to decompress or parse, the Catch below swallows
                    ' the error, and the row keeps only its timestamp, operator, workstation and
                    ' activity.
                    Dim x As String = subinfo.AuditData

                    If x.StartsWith("H4sIA") Then
                        x = Compressor.Decompress(x)
                    End If

                    Dim xel As XElement = XElement.Parse(x)

                    ' An attribute missing from this entry leaves only that column empty, and
                    ' the row is still added.
                    For Each attr As XAttribute In AttrList
                        ' Attributes that later entries carry but the first entry lacked have no
                        ' column and are dropped.
                        Dim entryAttr As XAttribute = xel.Attribute(attr.Name)
                        If entryAttr IsNot Nothing Then
                            DR(attr.Name.ToString) = entryAttr.Value
                        End If
                    Next
                Catch ex As Exception
                    'do nothing, in DR those attributes not present in other ALOGInfo, must be empty
                End Try

                dt.Rows.Add(DR)
            Next

            dt.EndLoadData()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

        Return dt
    End Function

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

#Region " Custom Methods "

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, e.g. it's becomes
    ''' it''s; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    Public Shared Function GetLogForCategory(ByVal Source As String) As ALOGInfoList

        Dim SqlText As String
        ' The XElement joins its string contents and Value returns them as one text, e.g. Source
        ' PSGI gives ...WHERE [SOURCE] = 'PSGI' AND DTB='current code' ORDER BY TIME_STAMP DESC,
        ' newest first.
        SqlText = New XElement("Script",
            "SELECT * FROM velvatix_AUDLOG WHERE [SOURCE] = '", SqlValue(Source),
            "' AND DTB='", SqlValue(Context.velvatixContext.CurrentBECode),
            "' ORDER BY TIME_STAMP DESC").Value
        Return GetLog(SqlText)
    End Function

    Public Shared Function GetLogForCategoryAndKey(ByVal Source As String, ByVal key As String) As ALOGInfoList

        Dim SqlText As String
        ' DATA_KEY is matched with LIKE, and SqlValue leaves % and _ untouched, so a key
        ' containing them acts as a pattern, while a plain key matches only equal values.
        SqlText = New XElement("Script",
            "SELECT * FROM velvatix_AUDLOG WHERE [SOURCE] = '", SqlValue(Source),
            "' AND DTB='", SqlValue(Context.velvatixContext.CurrentBECode),
            "' AND DATA_KEY like '", SqlValue(key),
            "' ORDER BY TIME_STAMP DESC").Value
        Return GetLog(SqlText)
    End Function

    Public Shared Function GetLoggedCategories() As List(Of SimpleInfo)
        Dim SqlText As String = New XElement("Script",
              "SELECT DISTINCT(SOURCE) FROM velvatix_AUDLOG WHERE DTB='",
                      SqlValue(Context.velvatixContext.CurrentBECode), "'").Value.Trim

        Dim res As New List(Of SimpleInfo)
        Dim dt As DataTable = SQLCommander.Extract(SqlText, "", 0)
        For Each row As DataRow In dt.Rows
            Dim nodeStr As String = DNz(row(0), String.Empty).Trim
            Dim node As New SimpleInfo
            node._Code = nodeStr
            node._Description = ResStr(nodeStr.Leaf)
            res.Add(node)
        Next
        Return res
    End Function

    Public Shared Function GetLogForRecord(ByVal Source As String, ByVal pKey As String) As ALOGInfoList
        ' Matches DATA_KEY exactly rather than with LIKE, and has no ORDER BY, so rows come back
        ' in database order.
        Dim SqlText As String = New XElement("Script", vbLf & "                         SELECT * FROM velvatix_AUDLOG WHERE [SOURCE] = '", SqlValue(Source),
            "' AND [DATA_KEY] = '", SqlValue(pKey),
            "' AND DTB='", SqlValue(Context.velvatixContext.CurrentBECode),
            "'" & vbLf & "                     ").Value
        Return GetLog(SqlText)
    End Function

    Public Shared Function GetLogForRecord(ByVal Obj As Object) As ALOGInfoList
        If Obj Is Nothing Then
            Return New ALOGInfoList
        End If
        ' The key passed is Obj.ToString, the same text that ALOG.Log stores, trimmed, as DATA_KEY
        ' for a logged object.
        Return GetLogForRecord(Obj.GetType.ToClassSchemaName.Leaf, Obj.ToString)
    End Function

    Public Shared Function GetLogOfUser(ByVal pUser As String) As ALOGInfoList
        ' Unlike the other queries, this one is not limited to the current DTB, so it returns a
        ' user's entries from every DTB, unordered.
        Dim SQLText As String = New XElement("Script", vbLf & "                         SELECT * FROM velvatix_AUDLOG WHERE [OPERATOR] = '", SqlValue(pUser),
              "'" & vbLf & "                     ").Value
        Return GetLog(SQLText)
    End Function

#End Region
#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
        Public _sqlText As String = String.Empty
    End Class

    Private Shared Function GetLog(ByVal pSQLText As String) As ALOGInfoList

        Dim criteria As New FilterCriteria
        criteria._sqlText = pSQLText
        ' DataPortal.Fetch picks DataPortal_Fetch(FilterCriteria) by the criteria's type, and the
        ' loaded list comes back as the result.
        Dim Info As ALOGInfoList = DataPortal.Fetch(Of ALOGInfoList)(criteria)

        Return Info
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' ReadOnlyListBase refuses Add while IsReadOnly is True, so the flag is lifted for the
        ' load and list-changed events are silenced so that none fire per row; both are restored
        ' once the connection closes.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New System.Data.SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Me.ExecuteFetch(cn, criteria)
        End Using
        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
        Using cm As SqlClient.SqlCommand = cn.CreateCommand
            cm.CommandType = CommandType.Text
            cm.CommandText = criteria._sqlText
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                While dr.Read
                    ' GetALOGInfo reads SOURCE, TIME_STAMP, DATA_KEY, OPERATOR, ACTIVITY,
                    ' WORKSTATION and AUDIT_DATA by name, so every query text must return those
                    ' columns; rows are added in the order the query yields them.
                    Dim Info As ALOGInfo = ALOGInfo.GetALOGInfo(dr)
                    Me.Add(Info)
                End While
            End Using
        End Using
    End Sub

#End Region
End Class
