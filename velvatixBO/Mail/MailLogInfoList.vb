' Provides a read-only, cached list of mail log entries for the current business entity, loaded
' from a database table whose name ends in that entity's code. GetMailLogInfoList keeps one shared
' copy and fetches again when the cache has been cleared or the current entity code differs from
' the one recorded in _DTB. The lookup, export and reporting methods all read through it. Fetching
' goes through the CSLA data portal into DataPortal_Fetch, which fills the list and then locks it.
Imports System.Xml.Linq

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess

Namespace Mail
<Serializable()> _
Public Class MailLogInfoList
    Inherits ReadOnlyListBase(Of MailLogInfoList, MailLogInfo)

#Region " Business Methods "
    ''' <summary>
    ''' Shared across all callers in the process; holds the last full fetch until InvalidateCache or
    ''' a change of entity clears it.
    ''' </summary>
    Private Shared _list As MailLogInfoList
    ''' <summary>
    ''' Entity code that the cache and the table name were built for; the constructor also sets it,
    ''' so every fetch records the code that was current at that moment.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
#End Region
#Region " Find "
    ''' <summary>
    ''' Export the items whose Code lies between Code_From and Code_To to an XML file
    ''' </summary>
    ''' <returns>Return number of rows exported</returns>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' Reads through the shared cache rather than querying the database again.
        Dim Collection As MailLogInfoList = GetMailLogInfoList()

        'Create a icollecton datatable
        Dim dt As New DataTable(GetType(MailLog).ToString)
        Dim Adapter As New ObjectAdapter
        'fill DataTable
        For Each Info As MailLogInfo In Collection
            ' Keeps codes inside the range, inclusive at both ends, compared as strings: with From
            ' "A" and To "C", "B" and "C" are kept, while "C1" and "D" sort above To and are
            ' dropped.
            If Not (Info.Code < Code_From OrElse Info.Code > Code_To) Then
                Adapter.Fill(dt, Info)
            End If
        Next

        'Remove the unwanted Columns'
        Try
            ' The adapter turns public properties into columns, including the CSLA state ones.
            ' These removals run in sequence inside one Try, so if one column is absent, those
            ' after it stay and no error surfaces.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        'Change ColumnMapping
        For Each oCol As DataColumn In dt.Columns
            ' Attribute mapping makes WriteXml write each row as a single element that carries its
            ' values as attributes.
            oCol.ColumnMapping = MappingType.Attribute
        Next

        'Save to XML file
        dt.WriteXml(FileName)

        ' Counts only the rows that passed the range filter.
        Return dt.Rows.Count
    End Function
#End Region
#Region " Reporting "
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clearing first forces a fresh database read, so the report reflects current data.
        InvalidateCache()
        Dim colInfo As List(Of MailLogInfo) = GetMailLogInfoList.ToList
        Dim coll As New List(Of System.Data.DataTable)
        Dim shredder As New ObjectShredder(Of MailLogInfo)()
        ' The report gets one table, with its columns shaped from MailLogInfo's properties.
        coll.Add(shredder.Shred(colInfo, Nothing, LoadOption.OverwriteChanges))

        Return coll
    End Function
#End Region
    ''' <summary>
    ''' get MailLogInfo object in local MailLogInfoList 
    ''' </summary>
    Public Shared Function GetMailLogInfo(ByVal pMcdCode As String, ByVal pKeys As String) As MailLogInfo
        ' Builds a blank entry from the two codes only to get its key string. ContainsID then
        ' replaces oInfo by reference with the cached match, or with a blank entry made from empty
        ' codes when nothing matches.
        Dim oInfo As MailLogInfo = MailLogInfo.EmptyMailLogInfo(pMcdCode, pKeys)
        Dim rval As String = oInfo.ToString
        ContainsID(rval, oInfo)
        Return oInfo
    End Function

#Region " Factory Methods "

    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetMailLogInfoList() As MailLogInfoList
        ' Fetches again when nothing is cached or the current business entity differs from the one
        ' last fetched. An empty code selects every row.
        If _list Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of MailLogInfoList)(New FilterCriteria(""))
        End If
        Return _list
    End Function
    Public Shared Function GetMailLogInfoListByMcd(ByVal pMcdCode As String) As MailLogInfoList
        ' Drops the cache when the entity has changed, so the next GetMailLogInfoList reloads. The
        ' filtered result itself is not cached, and constructing it moves _DTB to the current
        ' code.
        If _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then _list = Nothing
        Return DataPortal.Fetch(Of MailLogInfoList)(New FilterCriteria(pMcdCode))
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
        Friend _mcdCode As String = String.Empty
        Public Sub New(ByVal pMcdCode As String)
            _mcdCode = pMcdCode
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Unlocks the list and silences change notifications while rows are added; both are
        ' restored at the end, so consumers get a read-only list.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                If String.IsNullOrEmpty(criteria._mcdCode) Then
                    ' The table name takes the entity code held in _DTB as a suffix, so each
                    ' entity reads its own mail table.
                    cm.CommandText = (<script>SELECT * FROM velvatix_MAIL<%= _DTB %></script>.Value).Trim
                Else
                    cm.CommandText = (<script>SELECT * FROM velvatix_MAIL<%= _DTB %> WHERE MCD_CODE=@MCD_CODE</script>.Value).Trim
                    ' The code is passed as a parameter rather than spliced into the command text.
                    cm.Parameters.AddWithValue("@MCD_CODE", criteria._mcdCode)
                End If

                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    Dim oInfo As MailLogInfo
                    While dr.Read
                        oInfo = MailLogInfo.GetMailLogInfo(dr)
                        Me.Add(oInfo)
                    End While
                End Using
            End Using

        End Using
        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Contains Code, ContainsID "
    ''' <summary>
    ''' true nếu có tồn tại trong danh sách Code đang chọn
    ''' </summary>
    ''' <param name="pMcdCode">Code truyền vào để so sánh</param>
    ''' <param name="RetInfo">Trả về đối tượng Info nếu tìm thấy <paramref name="pMcdCode"/>></param>
    Public Shared Function ContainsCode(ByVal pMcdCode As String, ByVal pKeys As String, Optional ByRef RetInfo As MailLogInfo = Nothing) As Boolean
        Dim compInfo As MailLogInfo = MailLogInfo.EmptyMailLogInfo(pMcdCode, pKeys)
        ' A match depends on MailLogInfo.CompareTo against the key string of a blank entry built
        ' from the same codes; the first match ends the loop.
        Dim qr = From info In GetMailLogInfoList Where info.CompareTo(compInfo.ToString) = 0

        For Each item As MailLogInfo In qr
            RetInfo = item
            Return True
        Next

        ' On a miss the caller gets the blank entry carrying the requested codes, whereas
        ' ContainsID returns one built from empty codes.
        RetInfo = compInfo
        Return False
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As MailLogInfo = Nothing) As Boolean
        Dim qr = From info In GetMailLogInfoList Where info.CompareTo(ID) = 0
        Dim compInfo As MailLogInfo
        compInfo = MailLogInfo.EmptyMailLogInfo("", "")
        For Each item As MailLogInfo In qr
            RetInfo = item
            Return True
        Next
        RetInfo = compInfo
        Return False
    End Function

#End Region

End Class
End Namespace
