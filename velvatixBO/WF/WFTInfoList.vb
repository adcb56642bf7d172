Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace WF
''' <summary>
''' Read-only CSLA list of WFTInfo rows, filled by DataPortal_Fetch from SQL text carried in
''' FilterCriteria. Its shared members form a per-process cache and query helpers, and the instance
''' members answer the SQLBuilder.IQueryWorkSheet interface.
''' </summary>
<Serializable()>
Public Class WFTInfoList
  Inherits Csla.ReadOnlyListBase(Of WFTInfoList, WFTInfo)
  Implements SQLBuilder.IQueryWorkSheet

  Private Const _SUNTB As String = ""
  Shared _list As WFTInfoList
  ''' <summary>
  ''' Lookup keyed by task Code. GetWFTDic builds it lazily from the pending list, InvalidateCache
  ''' clears it, and UpdateStatusFor changes entries in place.
  ''' </summary>
  Shared _wftDic As Dictionary(Of String, WFTInfo)


#Region " Business Methods "
  ''' <summary>
  ''' Shared by all instances and overwritten by every constructor call with the current BE code. It
  ''' is the table-name suffix for the default fetch, and GetWFTDic compares it with the current
  ''' code to notice a context change.
  ''' </summary>
  Shared _DTB As String = String.Empty
  ''' <summary>
  ''' Exports pending tasks whose TaskId lies in the inclusive range given by the two codes. For
  ''' example, "10" to "12" selects TaskIds 10, 11 and 12. Each selected task's full WFT is loaded
  ''' and written to FileName as XML, and the return value is the number of rows written.
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    Dim myDT As New DataTable(GetType(WFT).ToString)
    Dim oa As New Csla.Data.ObjectAdapter
    For Each oItem As WFTInfo In WFTInfoList.GetWFTInfoList
      If oItem.TaskId >= Code_From.ToInteger AndAlso oItem.TaskId <= Code_To.ToInteger Then
        oa.Fill(myDT, WFT.GetBO(oItem.ToString))
      End If
    Next
    '-----------------------------------------------------
    '  No need to keep these columns
    '-----------------------------------------------------
    Try

      ' All removals share one Try, so the first column that is missing skips the remaining
      ' removals, and the export carries on.
      myDT.Columns.Remove("IsNew")
      myDT.Columns.Remove("IsValid")
      myDT.Columns.Remove("IsSavable")
      myDT.Columns.Remove("IsDeleted")
      myDT.Columns.Remove("IsDirty")
      myDT.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception
      ' Do Nothing
    End Try

    ' With attribute mapping, WriteXml emits each row as one element whose column values are
    ' attributes.
    For Each c As DataColumn In myDT.Columns
      c.ColumnMapping = MappingType.Attribute
    Next
    myDT.WriteXml(FileName)
    Return myDT.Rows.Count
  End Function

  'Prepare BOList dataset for Report
  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    ' The cache is cleared first, but the list is then fetched directly. The result always holds
    ' exactly one table, shredded from the pending tasks.
    Call InvalidateCache()
    Dim myList As List(Of WFTInfo) = WFTInfoList.GetWFTInfoList.ToList
    Dim myShredder As New ObjectShredder(Of WFTInfo)
    Dim myTableList As New List(Of DataTable)
    myTableList.Add(myShredder.Shred(myList, Nothing, LoadOption.OverwriteChanges))
    Return myTableList
  End Function

  ''' <summary>
  ''' Construction captures velvatixContext.CurrentBECode() into the shared _DTB, so each new list,
  ''' including one created for a fetch, repoints the default table suffix.
  ''' </summary>
  Private Sub New() ' require use of factory methods
    _DTB = velvatixContext.CurrentBECode()
  End Sub
  Public Shared Function EmptyWFTInfoList() As WFTInfoList
    Return New WFTInfoList
  End Function

  ''' <summary>
  ''' Returns the first row matched by task ID. When nothing matches, it falls back to
  ''' WFTInfo.EmptyWFTInfo(pTaskId).
  ''' </summary>
  Public Shared Function GetWFTInfo(ByVal pTaskId As Integer) As WFTInfo
    Dim retVal As WFTInfo = WFTInfo.EmptyWFTInfo(pTaskId)
    Dim _qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildWFQD_ByTaskID(pTaskId)
    Dim mylist As WFTInfoList = GetWFTInfoListByQD(_qd)
    If mylist.Count > 0 Then
      retVal = mylist(0)
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' When several tasks share the PFD code, the one with the highest TaskId wins; for example,
  ''' TaskIds 5, 9 and 7 yield 9. The fallback is seeded with the PFD code.
  ''' </summary>
  Public Overloads Shared Function GetWFTInfo_By_PfdCode(ByVal pPfdCode As Integer) As WFTInfo
    Dim retVal As WFTInfo = WFTInfo.EmptyWFTInfo(pPfdCode)
    Dim _qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildWFQD_By_PFDCode(pPfdCode)
    Dim mylist As WFTInfoList = GetWFTInfoListByQD(_qd)
    If mylist.Count > 0 Then
      Return mylist.OrderByDescending(Function(itm) itm.TaskId).First
    Else
      Return retVal
    End If

  End Function

  Public Shared Function GetDescription(ByVal pTaskId As Integer) As String
    Return WFTInfoList.GetWFTInfo(pTaskId).Description
  End Function

  ''' <summary>
  ''' Every query-descriptor lookup ends here. The SQL is built with two empty arguments and sent
  ''' through DataPortal.Fetch into DataPortal_Fetch.
  ''' </summary>
  Public Shared Function GetWFTInfoListByQD(ByVal _qd As SQLBuilder.QD) As WFTInfoList
    'Answer QD to WFTInfoList
    Dim _SqlText As String = _qd.BuildSQL(String.Empty, String.Empty)
    Dim crit As New FilterCriteria
    crit._SqlText = _SqlText
    Return DataPortal.Fetch(Of WFTInfoList)(crit)
  End Function


  ''' <summary>
  ''' The caller's dictionary is changed: the keys "WLO_ID" and "wlo_id" are removed before the rest
  ''' become filters. Other casings pass through, and the fixed workflow-task filters are always
  ''' appended.
  ''' </summary>
  Public Shared Function GetMyWFTInfoList(ByVal pShowMode As String, ByVal pParams As Dictionary(Of String, String)) As WFTInfoList
    Dim _qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildWF_Base(pShowMode)
    If pParams IsNot Nothing Then
      If pParams.ContainsKey("WLO_ID") Then
        pParams.Remove("WLO_ID")
      End If
      If pParams.ContainsKey("wlo_id") Then
        pParams.Remove("wlo_id")
      End If
      _qd.AddFilterDictionary(pParams)
    End If
    SQLBuilder.QDFactory.AddFixedFilters_WorkFlowTask(_qd)
    Return GetWFTInfoListByQD(_qd)
  End Function

  ''' <summary>
  ''' Goes to the database on every call, returning the "PEN" list, and does not use the shared
  ''' cache.
  ''' </summary>
  Public Shared Function GetWFTInfoList() As WFTInfoList
    Return GetPendingWFTInfoList()
  End Function


#Region " Data Access "
  ''' <summary>
  ''' Returns 0 for an empty suffix or "***". The locs value is inserted verbatim into IN (...), so
  ''' it must already be a SQL value list such as "1,2,3".
  ''' </summary>
  Public Shared Function CountMyPendingTask(ByVal theDB As String, ByVal locs As String) As Integer
    If String.IsNullOrEmpty(theDB) OrElse theDB = "***" Then Return 0
    Dim mySQL As String = <script>
                             SELECT COUNT(*) FROM velvatix_WF_TSK<%= theDB %> WHERE WLO_ID IN (<%= locs %>) AND TASK_STATUS IN ('START','PENDING')
                         </script>.Value
    Return SQLCommander.GetScalarInteger(mySQL, "")
  End Function

  ''' <summary>
  ''' After this, the next GetWFTDic call rebuilds the lookup from a fresh fetch.
  ''' </summary>
  Public Shared Sub InvalidateCache()
    _list = Nothing
    _wftDic = Nothing
  End Sub

  ''' <summary>
  ''' True when at least one task row in the current BE's table references the form data id.
  ''' </summary>
  Public Shared Function ContainsDocument(ByVal pFormDataId As Integer) As Boolean
    Dim mySQL As String = <Script>SELECT COUNT(*) FROM velvatix_WF_TSK<%= velvatixContext.CurrentBECode() %> WHERE WORKFLOW_ITEM=<%= pFormDataId %></Script>.Value.Trim
    Return SQLCommander.GetScalarInteger(mySQL, "") > 0
  End Function

  ''' <summary>
  ''' RetInfo is always assigned: first an empty info, then the cached entry on a hit. The lookup
  ''' may trigger a fetch of the pending list.
  ''' </summary>
  Public Overloads Shared Function ContainsCode(ByVal pTaskId As Integer, Optional ByRef RetInfo As WFTInfo = Nothing) As Boolean 'check if this wftask in the list
    RetInfo = WFTInfo.EmptyWFTInfo(pTaskId)
    If GetWFTDic.ContainsKey(pTaskId) Then
      RetInfo = GetWFTDic(pTaskId)
      ContainsCode = True
    Else
      ContainsCode = False
    End If
  End Function

  ''' <summary>
  ''' A CSLA rule handler. An empty property value passes. Any other value is converted with CInt
  ''' and checked against the cache; a missing code fills e.Description from the localized
  ''' NOSUCHITEM format and fails the rule.
  ''' </summary>
  Public Overloads Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
    Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
    If String.IsNullOrEmpty(value) Then
      Return True
    Else
      Dim info As WFTInfo = Nothing
      If ContainsCode(CInt(value), info) Then
        Return True
      Else
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("WFT"), value)
        Return False
      End If
    End If
  End Function
#End Region

  ''' <summary>
  ''' Serializable so it can cross the data portal. An empty _SqlText selects the default query.
  ''' </summary>
  <Serializable()>
  Private Class FilterCriteria
    Public _SqlText As String = String.Empty
  End Class

  ''' <summary>
  ''' List-changed events and the read-only flag are suspended while rows are added, then restored.
  ''' </summary>
  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    RaiseListChangedEvents = False
    IsReadOnly = False
    '--------------------------

    Using cn As SqlConnection = New SqlConnection(Database.LanletecConnection)
      cn.Open()
      Using cm As SqlCommand = cn.CreateSQLCommand()
        If Not String.IsNullOrEmpty(criteria._SqlText) Then
          cm.CommandText = criteria._SqlText
        Else        '-------------------------------------------------
          ' Reads every row of the task table for the BE code captured when this instance was
          ' constructed.
          cm.CommandText = <SqlText>SELECT * FROM velvatix_WF_TSK<%= _DTB %></SqlText>.Value.Trim
          '-------------------------------------------------
        End If
        ' Each row becomes a WFTInfo through WFTInfo.GetWFTInfo, in reader order.
        Using dr As New SafeDataReader(cm.ExecuteReader)
          While dr.Read
            Dim newnm As WFTInfo = WFTInfo.GetWFTInfo(dr)
            Add(newnm)
          End While
        End Using
      End Using
    End Using

    '--------------------------
    IsReadOnly = True
    RaiseListChangedEvents = True
  End Sub


  Private Shared Function GetWFTDic() As Dictionary(Of String, WFTInfo)
    ' The lookup is rebuilt when absent or when the BE code has changed. The fetch's constructor
    ' then resets _DTB, so later calls reuse the rebuilt lookup. Because Add throws on a duplicate
    ' key, codes must be unique in the pending list.
    If _wftDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
      _wftDic = New Dictionary(Of String, WFTInfo)
      For Each itm As WFTInfo In WFTInfoList.GetWFTInfoList()
        _wftDic.Add(itm.Code, itm)
      Next
    End If
    Return _wftDic
  End Function

  Friend Shared Sub UpdateStatusFor(ByVal task As WFT)
    ' Never forces an initial load. It only patches a lookup already built, so cached rows show
    ' the saved status without a refetch.
    If _wftDic Is Nothing Then Return
    If GetWFTDic.ContainsKey(task.TaskId) Then
      GetWFTDic(task.TaskId)._taskStatus = task.TaskStatus
    End If
  End Sub

#End Region
#Region " IQueryWorkSheet"
  Function CommandOf(ByVal shortcut As String) As String Implements SQLBuilder.IQueryWorkSheet.CommandOf
    Return velvatix.Helper.Action.CommandOf(shortcut)
  End Function

  ''' <summary>
  ''' Fixed interface answers: no extended description, icon "WFT", isolated file "WFT_LIST",
  ''' PostRevision returns 0, and UnlockAll does nothing.
  ''' </summary>
  Function ExtendedDescriptn() As String Implements SQLBuilder.IQueryWorkSheet.ExtendedDescriptn
    Return String.Empty
  End Function

  Function IconName() As String Implements SQLBuilder.IQueryWorkSheet.IconName
    Return "WFT"
  End Function

  Function IsolatedFileName() As String Implements SQLBuilder.IQueryWorkSheet.IsolatedFileName
    Return "WFT_LIST"
  End Function

  Function myCommands() As String() Implements SQLBuilder.IQueryWorkSheet.myCommands
    Return New String() {"Examine", "Document", "Seperator", "Release", "Reject", "Seperator"}
  End Function

  Function myFullName() As String Implements SQLBuilder.IQueryWorkSheet.myFullName
    Return GetType(WFT).ToString
  End Function

  Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements SQLBuilder.IQueryWorkSheet.PostRevision
    Return 0
  End Function

  Sub UnlockAll() Implements SQLBuilder.IQueryWorkSheet.UnlockAll

  End Sub
#End Region

#Region " Pending Tasks "
  ''' <summary>
  ''' The user's inbox is the base query in "PEN" mode, without the fixed filters that
  ''' GetMyWFTInfoList adds.
  ''' </summary>
  Private Shared Function GetPendingWFTInfoList() As WFTInfoList
    ' Get user's inbox
    Dim _qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildWF_Base("PEN")
    Dim _SqlText As String = _qd.BuildSQL(String.Empty, String.Empty)
    Dim crit As New FilterCriteria
    crit._SqlText = _SqlText
    Return DataPortal.Fetch(Of WFTInfoList)(crit)
  End Function

  ''' <summary>
  ''' With no tasks given, the pending list is used. Each task's AutoApproval text is concatenated
  ''' without separators, then logged, flushed and returned; an empty list yields an empty string.
  ''' </summary>
  Public Shared Function AutoApproval(Optional ByVal pTasks As List(Of WFTInfo) = Nothing) As String
    If pTasks Is Nothing Then
      pTasks = (From itm As WFTInfo In GetPendingWFTInfoList).ToList
    End If
    Dim sTemp As String = String.Empty
    For Each task As WFTInfo In pTasks
      sTemp = sTemp + task.AutoApproval()
    Next
    TextLogger.Log(sTemp)
    TextLogger.Flush()
    Return sTemp
  End Function
#End Region
End Class
End Namespace
