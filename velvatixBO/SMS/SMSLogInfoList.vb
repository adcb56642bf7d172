' Caches the log rows of the current business-entity table in one shared read-only list, and
' serves lookups, exports and reports from it. GetSMSLogInfoList reloads the list when the cache
' has been cleared or when the business-entity code has changed since the last load. ContainsCode,
' ContainsID and GetSMSLogInfo search this cached list by the "code:keys" identity.
' GetSMSLogInfoListBySMD skips the cache and fetches only the rows for one SMS code.
Imports Csla
Imports Csla.Data

Namespace SMS

  <Serializable()> _
Public Class SMSLogInfoList : Inherits Csla.ReadOnlyListBase(Of SMSLogInfoList, SMSLogInfo)
    ''' <summary>
    ''' Shared cache; Nothing means the next GetSMSLogInfoList call fetches again.
    ''' </summary>
    Private Shared _list As SMSLogInfoList
    ''' <summary>
    ''' Shared, so every fetch uses the suffix last set, either by GetSMSLogInfoList or by the
    ''' constructor.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Exports the cached items whose Code (the keys value) lies between Code_From and Code_To
    ''' inclusive; for example, "A" to "M" keeps "K9" and drops "Z1". If a listed status column is
    ''' absent, Remove throws, the empty Catch ignores it, and the removals after it are skipped.
    ''' Columns map to XML attributes, so each row is written as one element, and the result is the
    ''' row count.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(SMSLog).ToString)
        Dim oOA As New Csla.Data.ObjectAdapter
        Dim x As SMSLogInfo
        For Each x In SMSLogInfoList.GetSMSLogInfoList()
            Dim Valid As Integer = If(x.Code < Code_From OrElse x.Code > Code_To, 0, 1)
            If Valid Then
                oOA.Fill(dt, x)
            End If
        Next
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each cl As DataColumn In dt.Columns
            cl.ColumnMapping = System.Data.MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Clears the cache first, so the report always reads current rows, then returns a list holding
    ''' one table.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim sList = (GetSMSLogInfoList()).ToList
        Dim so As New ObjectShredder(Of SMSLogInfo)()
        Dim DataTables As New List(Of DataTable)
        DataTables.Add(so.Shred(sList, Nothing, LoadOption.OverwriteChanges))
        Return DataTables
    End Function

    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' The probe's ToString supplies the "code:keys" ID. ContainsID replaces RetInfo with the
    ''' cached match. With no match, it substitutes a blank item whose code and keys are empty
    ''' rather than the requested ones.
    ''' </summary>
    Public Shared Function GetSMSLogInfo(ByVal pSMSCode As String, ByVal pKeys As String) As SMSLogInfo
        Dim RetInfo As SMSLogInfo = SMSLogInfo.EmptySMSLogInfo(pSMSCode, pKeys)
        Dim ID As String = RetInfo.ToString
        SMSLogInfoList.ContainsID(ID, RetInfo)
        Return RetInfo
    End Function

    Public Shared Function GetSMSLogInfoList() As SMSLogInfoList

        If _list Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode Then
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of SMSLogInfoList)(New FilterCriteria(String.Empty))
        End If

        Return _list

    End Function

    Public Shared Function GetSMSLogInfoListBySMD(ByVal pSMDCode As String) As SMSLogInfoList
        Return DataPortal.Fetch(Of SMSLogInfoList)(New FilterCriteria(pSMDCode))
    End Function

#Region " Standard Function - DO NOT change this! "

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns the first cached item whose identity equals the pair. With no match, RetInfo is the
    ''' probe, so it still carries the requested code and keys.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pSMSCode As String, ByVal pKeys As String, Optional ByRef RetInfo As SMSLogInfo = Nothing) As Boolean
        Dim sInfo As SMSLogInfo = SMSLogInfo.EmptySMSLogInfo(pSMSCode, pKeys)
        For Each Info As SMSLogInfo In _
          (From infos In SMSLogInfoList.GetSMSLogInfoList() _
           Where infos.CompareTo(sInfo.ToString) = 0)
            RetInfo = Info
            Return True
        Next
        RetInfo = sInfo
        Return False
    End Function
    ''' <summary>
    ''' ID must have the "code:keys" form, because each item's CompareTo splits it at colons.
    ''' </summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As SMSLogInfo = Nothing) As Boolean

        Dim sInfo As SMSLogInfo = SMSLogInfo.EmptySMSLogInfo
        For Each Info As SMSLogInfo In _
         (From infos In SMSLogInfoList.GetSMSLogInfoList() Where infos.CompareTo(ID) = 0)
            RetInfo = Info
            Return True
        Next
        RetInfo = sInfo
        Return False
    End Function
#End Region

#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
        Friend _SMSCode As String = String.Empty

        Public Sub New(ByVal pSMSCode As String)
            _SMSCode = pSMSCode
        End Sub
    End Class

    ''' <summary>
    ''' List-changed events are off and the list is writable only while rows are added; both
    ''' settings are then restored. A null or empty SMS code loads every row of the table; any other
    ''' value filters SMS_CODE through a parameter.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

                If String.IsNullOrEmpty(criteria._SMSCode) Then
                    cm.CommandText = _
                  <script>SELECT * FROM velvatix_SMS<%= _DTB %></script>.Value.Trim

                Else
                    cm.CommandText = _
                  <script>SELECT * FROM velvatix_SMS<%= _DTB %> WHERE SMS_CODE=@SMS_CODE</script>.Value.Trim
                    cm.Parameters.AddWithValue("@SMS_CODE", criteria._SMSCode)

                End If

                Using dr As New SafeDataReader(cm.ExecuteReader())
                    Dim info As SMSLogInfo
                    While dr.Read()
                        info = SMSLogInfo.GetSMSLogInfo(dr)
                        Me.Add(info)
                    End While
                End Using
            End Using

        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
