Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Imports IWorkSheet = velvatix.BO.IQueryWorkSheet


Namespace PCM

    ''' <summary>
    ''' A read-only, cached list of FCA budget records that also acts as a query worksheet. It loads
    ''' rows of type "A" for the current business entity and site, then copies WBS fields from the
    ''' matching WBIInfoList entries onto each item. The shared cache is rebuilt when it has been
    ''' cleared or when the business entity code changes. The cached list backs XML export, report
    ''' tables, code lookup and a validation rule. Lists built from a caller's script or from a WBS
    ''' prefix are returned without being cached.
    ''' </summary>
    <Serializable()> _
    Public Class FCAInfoList
        Inherits ReadOnlyListBase(Of FCAInfoList, BIVInfo)
        Implements IQueryWorkSheet

        #Region " Shared Factory Methods "

        ''' <summary>
        ''' Process-wide cache, filled by GetFCAInfoList and cleared by InvalidateCache or by a
        ''' change of business entity.
        ''' </summary>
        Private Shared _list As FCAInfoList
        ''' <summary>
        ''' Business entity code the cache was loaded for, compared with the current context on
        ''' every access.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Site captured in the constructor and used only by the default fetch query.
        ''' </summary>
        Private Shared _SITE As String = String.Empty

    ''' <summary>
    ''' Export the items whose code lies in the given range to an XML file.
    ''' </summary>
    ''' <param name="Code_From">String - Code from</param>
    ''' <param name="Code_To">String - Code to</param>
    ''' <param name="FileName">String - File Name to export</param>
    ''' <returns>Integer - the number of record which are transfered</returns>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' The table is named after the full FCA type name, and the ObjectAdapter adds one column
        ' per FCA property on the first fill.
        Dim dt As New DataTable(GetType(FCA).ToString)
        Dim da As New Csla.Data.ObjectAdapter

        ' Bounds are inclusive string comparisons, so the range "A" to "B" includes "AB". Each
        ' match is reloaded as a full FCA object before it is added.
        For Each wbi As BIVInfo In GetFCAInfoList
            If wbi.Code >= Code_From AndAlso wbi.Code <= Code_To Then
                da.Fill(dt, FCA.GetBO(wbi.ToString))
            End If
        Next

        ' All removals share one Try, so a missing column (for example when no row was filled)
        ' stops the later removals and is ignored.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
             
        End Try

        ' Every remaining column is written as an XML attribute, giving one element per record.
        For Each col As DataColumn In dt.Columns
            col.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function


    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' The cache is cleared first so the report reflects the current database rows.
        InvalidateCache()
        Return GetFCAInfoList.ToReportDataset
    End Function

    Public Function ToReportDataset() As List(Of DataTable)
            ' The list is copied into a List so the shredder can turn BIVInfo properties into one
            ' DataTable, returned as a single-entry list.
            Dim InfoList As List(Of BIVInfo) = _
           (From ti In Me
            Select ti).ToList

        Dim shredder As New ObjectShredder(Of BIVInfo)
        Dim retList As New List(Of DataTable)
        retList.Add(shredder.Shred(InfoList, Nothing, LoadOption.OverwriteChanges))
        Return retList
    End Function

#End Region


    #Region "Constructur"
    Private Sub New()
        ' DataPortal creates an instance on every fetch, so a change of business entity here drops
        ' the stale shared cache.
        If _DTB <> velvatixContext.CurrentBECode Then _list = Nothing
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
    End Sub
#End Region


    #Region "Sub Collections"
    Public Shared Function GetBIVInfo(ByVal pId As String) As BIVInfo
        ' RetInfo starts as an empty info for pId, and ContainsCode always assigns it, so the
        ' caller gets the found item or an empty placeholder, never Nothing.
        Dim RetInfo As BIVInfo = BIVInfo.EmptyBIVInfo(pId)
        ContainsCode(pId, RetInfo)
        Return RetInfo

    End Function
    Public Shared Function GetDescription(ByVal pId As String) As String
        Return GetBIVInfo(pId).Description
    End Function
    Public Shared Function EmptyFCAInfoList() As FCAInfoList
        Return New FCAInfoList
    End Function

        Public Shared Function GetFCAInfoList() As FCAInfoList
            ' _DTB is updated before the fetch, so the constructor's comparison finds no change
            ' and keeps the list it is building.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of FCAInfoList)(New FilterCriteria)
                ' The WBS cache is cleared so the copied values are current. Items with no
                ' matching WBS keep the values they were loaded with.
                WBIInfoList.InvalidateCache()
                For Each fcaInfo As BIVInfo In _list
                    Dim WbsInfo As WBIInfo = Nothing
                    If WBIInfoList.ContainsCode(fcaInfo.WbsId, WbsInfo) Then
                        fcaInfo._wbsCode = WbsInfo.WbsCode
                        fcaInfo._wbsName = WbsInfo.WbsName
                        fcaInfo._analW0 = WbsInfo.AnalW0
                        fcaInfo._analW1 = WbsInfo.AnalW1
                        fcaInfo._analW2 = WbsInfo.AnalW2
                        fcaInfo._analW3 = WbsInfo.AnalW3
                        fcaInfo._analW4 = WbsInfo.AnalW4
                        fcaInfo._analW5 = WbsInfo.AnalW5
                        fcaInfo._analW6 = WbsInfo.AnalW6
                        fcaInfo._analW7 = WbsInfo.AnalW7
                        fcaInfo._analW8 = WbsInfo.AnalW8
                        fcaInfo._analW9 = WbsInfo.AnalW9
                    End If

                Next
            End If

            Return _list
        End Function

    Public Shared Function GetFCAInfoListByWbsId(ByVal pWbsId As String) As FCAInfoList
        Dim Script As String

        ' The XML literal embeds the context codes. A null pWbsId is treated as empty, single
        ' quotes are doubled, and the trailing % gives a prefix match: "A1" matches "A1" and
        ' "A10".
        Script = _
             <Script>SELECT * FROM velvatix_WBI_BUDGET WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND SITE='<%= velvatixContext.MySite %>' AND REC_TYPE='<%= "A" %>' AND WBS_ID LIKE '<%= If(pWbsId, String.Empty).Replace("'", "''") %>%'</Script>.Value.Trim

        Return GetFCAInfoListByScript(Script)
    End Function

    ''' <summary>
    ''' The caller's SQL runs as given. The result is enriched the same way as the cached list but
    ''' is not stored in _list.
    ''' </summary>
    Public Shared Function GetFCAInfoListByScript(ByVal Script As String) As FCAInfoList
        Dim crit As New FilterCriteria
        crit._sqlText = Script
        Dim fcaInfoList As FCAInfoList = DataPortal.Fetch(Of FCAInfoList)(crit)

        WBIInfoList.InvalidateCache()
        For Each fcaInfo As BIVInfo In fcaInfoList
            Dim WbsInfo As WBIInfo = Nothing
            If WBIInfoList.ContainsCode(fcaInfo.WbsId, WbsInfo) Then
                fcaInfo._wbsCode = WbsInfo.WbsCode
                fcaInfo._wbsName = WbsInfo.WbsName
                fcaInfo._analW0 = WbsInfo.AnalW0
                fcaInfo._analW1 = WbsInfo.AnalW1
                fcaInfo._analW2 = WbsInfo.AnalW2
                fcaInfo._analW3 = WbsInfo.AnalW3
                fcaInfo._analW4 = WbsInfo.AnalW4
                fcaInfo._analW5 = WbsInfo.AnalW5
                fcaInfo._analW6 = WbsInfo.AnalW6
                fcaInfo._analW7 = WbsInfo.AnalW7
                fcaInfo._analW8 = WbsInfo.AnalW8
                fcaInfo._analW9 = WbsInfo.AnalW9
            End If

        Next
        Return fcaInfoList
    End Function
    Public Shared Sub InvalidateCache()
        ' The next GetFCAInfoList call fetches again.
        _list = Nothing
    End Sub
    Public Shared Function ContainsCode( _
            ByVal pId As String, _
    Optional ByRef RetInfo As BIVInfo = Nothing _
    ) As Boolean

        Dim EmptyInfo As BIVInfo = BIVInfo.EmptyBIVInfo(pId)
        ' Searches the cached list, loading it if needed, and returns the first item whose
        ' CompareTo gives 0 for pId.
        Dim result = From info In GetFCAInfoList Where info.CompareTo(pId) = 0
        For Each info In result
            RetInfo = info
            Return True
        Next
        RetInfo = EmptyInfo
        Return False
    End Function
    Public Shared Function ContainsCode( _
         ByVal Target As Object, _
         ByVal e As RuleArgs) As Boolean
        ' This overload is used as a validation rule: it reads the named property from Target by
        ' late binding. An empty value passes, and an unknown code fails with a localized message.
        Dim pId As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(pId) Then Return True

        If ContainsCode(pId) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("FCA"), pId)
            Return False
        End If
    End Function
#End Region


#Region " Criteria "

        <Serializable()> _
        Private Class FilterCriteria

            ''' <summary>
            ''' An empty string selects the default query in DataPortal_Fetch, while any other text
            ''' is run as the query.
            ''' </summary>
            Friend _sqlText As String = String.Empty
            Public Sub New()
            End Sub

        End Class

        #End Region

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are suspended and the list is unlocked while rows are added; both are restored
        ' after loading.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        If Not String.IsNullOrEmpty(criteria._sqlText) Then
            Using connection = New SqlConnection(Database.LanletecConnection)
                connection.Open()
                Using command = connection.CreateSQLCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = criteria._sqlText

                    Using dr As New SafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Dim info As BIVInfo = BIVInfo.GetBIVInfo(dr)
                            Me.Add(info)
                        End While
                    End Using
                End Using
            End Using
        Else
            Using connection = New SqlConnection(Database.LanletecConnection)
                connection.Open()
                Using command = connection.CreateSQLCommand()
                    command.CommandType = CommandType.Text
                    ' Uses the shared _DTB and _SITE rather than reading the context again.
                    command.CommandText = _
                         <Script>SELECT * FROM velvatix_WBI_BUDGET WHERE DTB='<%= _DTB %>' AND SITE='<%= _SITE %>' AND REC_TYPE='<%= "A" %>'</Script>.Value.Trim

                    Using dr As New SafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Dim info As BIVInfo = BIVInfo.GetBIVInfo(dr)
                            Me.Add(info)
                        End While
                    End Using
                End Using
            End Using
        End If



        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

    Public Function CommandOf(shortcut As String) As String Implements IWorkSheet.CommandOf
        ' Commands are resolved by the shared Action helper, not by this list.
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IWorkSheet.IconName
        Return "FCA"
    End Function

    Public Function IsolatedFileName() As String Implements IWorkSheet.IsolatedFileName
        Return "FCAList"
    End Function

    Public Function myCommands() As String() Implements IWorkSheet.myCommands
        ' The commands offered by the worksheet, in display order.
        Return New String() {"Examine", "Create", "Amend", "Delete", "Report", "|", "Approve"}
    End Function

    Public Function myFullName() As String Implements IWorkSheet.myFullName
        Return GetType(FCA).ToString
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IWorkSheet.PostRevision
        ' Returns 0 whatever option is passed.
        Return 0
    End Function

    Public Sub UnlockAll() Implements IWorkSheet.UnlockAll
        ' Releases every lock held under the FCA type's full name.
        LOCK.UnLockClass(GetType(FCA).ToString)
    End Sub

    End Class
End Namespace
