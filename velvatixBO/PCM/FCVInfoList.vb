Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Namespace PCM
  ''' <summary>
  ''' Read-only list of forecast entries (REC_TYPE "E") from velvatix_WBI_FORECAST for the current
  ''' business-entity code and site, held in a shared cache. GetFCVInfoList refills the cache when
  ''' it is empty or when the context's BE code changes. After each fill it copies WBS code, name
  ''' and analysis fields from WBIInfoList onto each item whose WbsId matches. ContainsCode,
  ''' GetBIVInfo and the validation rule search that cache, while GetFCVInfoListByScript returns an
  ''' uncached list from caller-supplied SQL. The list also exports matching FCVs to XML, produces a
  ''' report table and supplies worksheet metadata.
  ''' </summary>
  <Serializable()> _
  Public Class FCVInfoList
    Inherits ReadOnlyListBase(Of FCVInfoList, BIVInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Shared cache for the whole process; Nothing until first fetched or after InvalidateCache.
    ''' </summary>
    Private Shared _list As FCVInfoList
    ''' <summary>
    ''' BE code that the cache was built for, compared with the context to detect a switch; the
    ''' default LINQ fetch also filters on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Site filter for the default fetch, set only by the constructor.
    ''' </summary>
    Private Shared _SITE As String = String.Empty


    ''' <summary>
    ''' Loads each cached entry whose Code lies between Code_From and Code_To inclusive as a full
    ''' FCV, adds one row per entry, writes the XML and returns the row count. The bounds are
    ''' compared as strings, so with bounds "1" to "2" a code "10" is exported.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
      Dim dt As New DataTable(GetType(FCV).ToString)
      Dim adapter As New ObjectAdapter
      For Each info As BIVInfo In GetFCVInfoList()
        If info.Code >= Code_From AndAlso info.Code <= Code_To Then
          adapter.Fill(dt, FCV.GetBO(info.ToString))
        End If
      Next
      ' A single Try covers all six removals, so if one column is absent the columns after it stay
      ' in the table.
      Try
        dt.Columns.Remove("IsNew")
        dt.Columns.Remove("IsValid")
        dt.Columns.Remove("IsSavable")
        dt.Columns.Remove("IsDeleted")
        dt.Columns.Remove("IsDirty")
        dt.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try
      ' Each column becomes an XML attribute, so every row is written as one element.
      For Each col As DataColumn In dt.Columns
        col.ColumnMapping = MappingType.Attribute
      Next
      dt.WriteXml(FileName)

      Return dt.Rows.Count
    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
      ' Dropping the cache makes the report reflect the database as it is now.
      InvalidateCache()
      Return GetFCVInfoList.ToReportDataset()
    End Function
    ''' <summary>
    ''' Shreds the list's items into one DataTable and returns it as a one-element list.
    ''' </summary>
    Public Function ToReportDataset() As List(Of DataTable)
      Dim list = Enumerable.ToList(Me)
      Dim ds As New ObjectShredder(Of BIVInfo)()
      Dim dt As New List(Of DataTable)
      dt.Add(ds.Shred(list, Nothing, LoadOption.OverwriteChanges))
      Return dt
    End Function


    ''' <summary>
    ''' Every construction, including EmptyFCVInfoList, overwrites the shared _DTB and _SITE with
    ''' the current context values.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
      _DTB = velvatixContext.CurrentBECode
      _SITE = velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Returns either the matching cached entry or the empty placeholder that ContainsCode supplies
    ''' for pId.
    ''' </summary>
    Public Shared Function GetBIVInfo(pId As String) As BIVInfo
      Dim info = BIVInfo.EmptyBIVInfo(pId)
      ContainsCode(pId, info)
      Return info
    End Function

    Public Shared Function GetDescription(pId As String) As String
      Return GetBIVInfo(pId).Description
    End Function

    Public Shared Function EmptyFCVInfoList() As FCVInfoList
      Return New FCVInfoList()
    End Function

    Public Shared Function GetFCVInfoList() As FCVInfoList
      ' Rebuilds the cache if none exists or the user switched BE code, e.g. cached for "A" while
      ' the context now says "B".
      If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
        _DTB = velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of FCVInfoList)(New FilterCriteria())
        ' Clears WBIInfoList's cache first so the WBS fields copied below come from fresh data;
        ' items without a WBS match keep their fields as fetched.
        WBIInfoList.InvalidateCache()
        For Each item As BIVInfo In _list
          Dim WbsInfo As WBIInfo = Nothing
          If WBIInfoList.ContainsCode(item.WbsId, WbsInfo) Then
            item._wbsCode = WbsInfo.WbsCode
            item._wbsName = WbsInfo.WbsName
            item._analW0 = WbsInfo.AnalW0
            item._analW1 = WbsInfo.AnalW1
            item._analW2 = WbsInfo.AnalW2
            item._analW3 = WbsInfo.AnalW3
            item._analW4 = WbsInfo.AnalW4
            item._analW5 = WbsInfo.AnalW5
            item._analW6 = WbsInfo.AnalW6
            item._analW7 = WbsInfo.AnalW7
            item._analW8 = WbsInfo.AnalW8
            item._analW9 = WbsInfo.AnalW9
          End If
        Next
      End If

      Return _list
    End Function

    Private Shared Function SqlQuote(value As String) As String
      ' Doubles single quotes so the value can sit inside a SQL string literal; Nothing becomes an
      ' empty string.
      Return If(value, String.Empty).Replace("'", "''")
    End Function

    Public Shared Function GetFCVInfoListByWbsId(pWbsId As String) As FCVInfoList
      ' The XElement's Value concatenates its content pieces into the query text. The LIKE pattern
      ' is a prefix match, so WbsId "A1" finds "A1", "A10" and "A1.2".
      Dim script = New XElement("Script", "SELECT * FROM velvatix_WBI_FORECAST WHERE " & _
                  "DTB='", SqlQuote(velvatixContext.CurrentBECode), _
                  "' AND SITE='", SqlQuote(velvatixContext.MySite), _
                  "' AND REC_TYPE='", "E", _
                  "' AND WBS_ID LIKE '", SqlQuote(pWbsId), "%'").Value.Trim
      Return FCVInfoList.GetFCVInfoListByScript(script)
    End Function

    ''' <summary>
    ''' Bypasses the shared cache, so each call queries again, but it applies the same WBS
    ''' enrichment as GetFCVInfoList.
    ''' </summary>
    Public Shared Function GetFCVInfoListByScript(Script As String) As FCVInfoList
      Dim Criteria = New FCVInfoList.FilterCriteria
      Criteria._sqlText = Script
      Dim result = DataPortal.Fetch(Of FCVInfoList)(Criteria)
      WBIInfoList.InvalidateCache()
      For Each item As BIVInfo In result
        Dim WbsInfo As WBIInfo = Nothing
        If WBIInfoList.ContainsCode(item.WbsId, WbsInfo) Then
          item._wbsCode = WbsInfo.WbsCode
          item._wbsName = WbsInfo.WbsName
          item._analW0 = WbsInfo.AnalW0
          item._analW1 = WbsInfo.AnalW1
          item._analW2 = WbsInfo.AnalW2
          item._analW3 = WbsInfo.AnalW3
          item._analW4 = WbsInfo.AnalW4
          item._analW5 = WbsInfo.AnalW5
          item._analW6 = WbsInfo.AnalW6
          item._analW7 = WbsInfo.AnalW7
          item._analW8 = WbsInfo.AnalW8
          item._analW9 = WbsInfo.AnalW9
        End If
      Next
      Return result
    End Function

    Public Shared Sub InvalidateCache()
      _list = Nothing
    End Sub

    ''' <summary>
    ''' Searches the cached list, loading it if needed, and returns the first entry whose
    ''' CompareTo(pId) is 0. With no match, RetInfo gets an empty placeholder and the function
    ''' returns False by default.
    ''' </summary>
    Public Shared Function ContainsCode(pId As String, _
                                       Optional ByRef RetInfo As BIVInfo = Nothing) As Boolean
      Dim info = BIVInfo.EmptyBIVInfo(pId)
      For Each element In From el In GetFCVInfoList Where el.CompareTo(pId) = 0
        RetInfo = element
        Return True
      Next
      RetInfo = info
    End Function

    ''' <summary>
    ''' Validation rule that reads the named property late-bound. An empty value passes; an unknown
    ''' value fails with a localized message naming the FCV type and the value.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
      Dim value As String = CallByName(Target, e.PropertyName, CallType.Get)
      ' value not set so rule is ok
      If String.IsNullOrEmpty(value) Then Return True

      ' look for value in our list
      Dim retVal As BIVInfo = Nothing
      If ContainsCode(value, retVal) Then
        Return True
      Else
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), _
                                      SatResourceProxy.ResStr("FCV"), value)
        Return False
      End If
    End Function

    Private Overloads Sub DataPortal_Fetch(criteria As FilterCriteria)
      ' Events are muted and the read-only flag is lifted so Add works during the fill; both are
      ' restored at the end.
      RaiseListChangedEvents = False
      IsReadOnly = False
      ' A non-empty _sqlText runs as raw SQL against the database, while an empty one falls back
      ' to the LINQ query filtered by the shared _DTB and _SITE.
      If Not String.IsNullOrEmpty(criteria._sqlText) Then
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
          cn.Open()
          Using cmd = cn.CreateSQLCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = criteria._sqlText
            Using dr As New SafeDataReader(cmd.ExecuteReader)
              While dr.Read
                Dim info As BIVInfo
                info = BIVInfo.GetBIVInfo(dr)
                Me.Add(info)
              End While
            End Using
          End Using
        End Using
      Else
        Using ctx = ContextManager(Of PCMDataContext).GetDataContext
          Dim result = From p In ctx.DataContext.velvatix_WBI_FORECASTs _
                              Where p.DTB = _DTB AndAlso _
                              p.SITE = _SITE AndAlso _
                              p.REC_TYPE = "E"
          For Each obj In result
            Dim info As BIVInfo
            info = BIVInfo.GetFCVInfo(obj)
            Me.Add(info)
          Next
        End Using
      End If
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Its default empty _sqlText selects the LINQ path in DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
      Friend _sqlText As String = String.Empty
    End Class

#Region "IQueryWorkSheet"
    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
      Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
      Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
      Return "FCV"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
      Return "FCVList"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
      ' The entries are returned as they stand, with "|" strings placed between the command names.
      Return {"Examine", "Create", "Amend", _
              "Split", "Delete", "Report", _
             "|", PCMAction._Milestones, _
             "|", PCMAction._Finish}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
      Return GetType(FCV).ToString
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
      ' Always returns 0, whatever zPostOption is.
      Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
      ' Releases every lock held under the FCV type's full name.
      LOCK.UnLockClass(GetType(FCV).ToString)
    End Sub

#End Region

  End Class

End Namespace
