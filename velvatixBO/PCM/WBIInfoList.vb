Imports System.Linq
Imports Csla
Imports System.Collections.Generic
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Helper
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Imports System.Data.Linq
Imports System.Xml.Linq

Namespace PCM
    ''' <summary>
    ''' Read-only list of work breakdown items whose full list and two lookup dictionaries are
    ''' cached in shared fields for the whole process and tied to the current BE code; the shared
    ''' readers rebuild that cache when the code changes.
    ''' </summary>
    <Serializable()> _
    Public Class WBIInfoList
        Inherits ReadOnlyListBase(Of WBIInfoList, WBIInfo)
        Implements IQueryWorkSheet

        ''' <summary>
        ''' Full list for the BE code in _DTB; the two dictionaries below are built from it and are
        ''' cleared together with it by InvalidateCache.
        ''' </summary>
        Private Shared _list As WBIInfoList
        Private Shared _wbiDic As Dictionary(Of String, WBIInfo)
        Private Shared _wbiCodeDic As Dictionary(Of String, WBIInfo)
        ''' <summary>
        ''' BE code and site the cache belongs to, set by the constructor and used as the parameters
        ''' of the default fetch.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _SITE As String = String.Empty

        ''' <summary>
        ''' Writes every cached item whose Code lies between Code_From and Code_To inclusive, by
        ''' string comparison, to an XML file, loading each one as a full WBI object, and returns
        ''' the number of rows written.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim data As New DataTable(GetType(WBI).ToString)
            Dim adpt As New ObjectAdapter
            For Each wbiInfo As WBIInfo In WBIInfoList.GetWBIInfoList()
                If wbiInfo.Code >= Code_From AndAlso wbiInfo.Code <= Code_To Then
                    adpt.Fill(data, WBI.GetBO(wbiInfo.ToString))
                End If
            Next
            ' Drops the CSLA state columns; an exception from any Remove is swallowed, which also
            ' skips the removals listed after it.
            Try
                data.Columns.Remove("IsNew")
                data.Columns.Remove("IsValid")
                data.Columns.Remove("IsSavable")
                data.Columns.Remove("IsDeleted")
                data.Columns.Remove("IsDirty")
                data.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try
            ' Attribute mapping writes each row as one element with its values as attributes.
            For Each col As DataColumn In data.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            data.WriteXml(FileName)
            Return data.Rows.Count
        End Function

        ''' <summary>
        ''' Clears the cache first so the report is built from a fresh fetch.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            InvalidateCache()
            Return GetWBIInfoList().ToReportDataset
        End Function

        ''' <summary>
        ''' Shreds the items into a single DataTable through ObjectShredder and returns it as a
        ''' one-item list.
        ''' </summary>
        Public Function ToReportDataset() As List(Of DataTable)
            Dim retVal As New List(Of DataTable)

            Dim ol As List(Of WBIInfo) = Me.ToList
            Dim ss2 As New ObjectShredder(Of WBIInfo)
            retVal.Add(ss2.Shred(ol, Nothing, LoadOption.OverwriteChanges))

            Return retVal
        End Function

        ''' <summary>
        ''' Runs for every instance, including the one DataPortal.Fetch creates, so _DTB and _SITE
        ''' hold the current BE code and site before DataPortal_Fetch reads them. A changed BE code
        ''' clears the cache here, and GetWBIInfoList then refetches through its Nothing check even
        ''' though _DTB already matches.
        ''' </summary>
        Private Sub New()
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode()
            _SITE = Context.velvatixContext.MySite()
        End Sub


        ''' <summary>
        ''' An unknown id yields the placeholder from WBIInfo.EmptyWBIInfo(pWbsId) through
        ''' ContainsCode's ByRef result.
        ''' </summary>
        Public Shared Function GetWBIInfo(ByVal pWbsId As String) As WBIInfo
            Dim theObject As WBIInfo = WBIInfo.EmptyWBIInfo(pWbsId)
            ContainsCode(pWbsId, theObject)
            Return theObject
        End Function
        ''' <summary>
        ''' Same fallback, but the lookup is by WbsCode in the code dictionary, which keeps the
        ''' first item for a repeated code.
        ''' </summary>
        Public Shared Function GetWBIInfoByBudgetCode(ByVal pBudgetCode As String) As WBIInfo
            Dim theObject As WBIInfo = WBIInfo.EmptyWBIInfo(pBudgetCode)
            If GetWBICodeDic.ContainsKey(pBudgetCode) Then
                theObject = GetWBICodeDic()(pBudgetCode)
            End If
            Return theObject
        End Function
        Public Shared Function GetDescription(ByVal pWbsId As String) As String
            Return GetWBIInfo(pWbsId).Description
        End Function
        ''' <summary>
        ''' Constructing the list still clears the cache when the BE code has changed.
        ''' </summary>
        Public Shared Function EmptyWBIInfoList() As WBIInfoList
            Return New WBIInfoList()
        End Function
        ''' <summary>
        ''' Copies the budget items of the cached full list into a new list; the list is opened for
        ''' Add with change events off, then locked again.
        ''' </summary>
        Public Shared Function GetWBIInfoList_BI() As WBIInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then
                InvalidateCache()
            End If
            Dim wbilist As New WBIInfoList
            With wbilist
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each item As WBIInfo In WBIInfoList.GetWBIInfoList().Where(Function(info) info.IsBdgItem)
                    .Add(item)
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return wbilist
        End Function
        ''' <summary>
        ''' Same as GetWBIInfoList_BI, but keeps only the items that are not budget items.
        ''' </summary>
        Public Shared Function GetWBIInfoList_Non_BI() As WBIInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then
                InvalidateCache()
            End If
            Dim wbilist As New WBIInfoList
            With wbilist
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each item As WBIInfo In WBIInfoList.GetWBIInfoList().Where(Function(info) Not info.IsBdgItem)
                    .Add(item)
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return wbilist
        End Function
        ''' <summary>
        ''' Fetches only when nothing is cached or the BE code differs from _DTB; an empty
        ''' FilterCriteria selects the default DTB and SITE query, and the result is shared by every
        ''' later caller.
        ''' </summary>
        Public Shared Function GetWBIInfoList() As WBIInfoList
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                InvalidateCache()
                _DTB = Context.velvatixContext.CurrentBECode()
                _list = DataPortal.Fetch(Of WBIInfoList)(New FilterCriteria)
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Plain prefix match on WbsId over the cached list: "1.2" keeps "1.2", "1.2.3" and also
        ''' "1.20", and an empty id keeps every item.
        ''' </summary>
        Public Shared Function GetWBIInfoListByWbsId(ByVal pWbsId As String) As WBIInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then
                InvalidateCache()
            End If

            Dim wbilist As New WBIInfoList
            With wbilist
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each item As WBIInfo In WBIInfoList.GetWBIInfoList()
                    If item.WbsId.StartsWith(pWbsId) Then
                        .Add(item)
                    End If
                Next
                .RaiseListChangedEvents = True
                .IsReadOnly = True
            End With
            Return wbilist
        End Function

        ''' <summary>
        ''' Bypasses the cache and runs Script as the fetch command; rows are still filtered by data
        ''' access group unless IgnoreDAG is True.
        ''' </summary>
        Public Shared Function GetWBIInfoListByScript(ByVal Script As String, Optional ByVal IgnoreDAG As Boolean = False) As WBIInfoList
            Dim myCriteria As New FilterCriteria
            myCriteria._sqlText = Script
            myCriteria._ignoreDAG = IgnoreDAG
            Dim wbilist As WBIInfoList = DataPortal.Fetch(Of WBIInfoList)(myCriteria)
            Return wbilist
        End Function

        Public Shared Function GetChildrenOfWBI(ByVal pWbiId As String, Optional ByVal ignoreDAG As Boolean = False) As WBIInfoList
            Dim sqlText As String = String.Empty
            If String.IsNullOrEmpty(pWbiId) Then
                sqlText = <Script>SELECT * FROM velvatix_WBI WHERE DTB='<%= SqlQuote(Context.velvatixContext.CurrentBECode()) %>' AND SITE='<%= SqlQuote(Context.velvatixContext.MySite()) %>' ORDER BY WBS_ID ASC</Script>.Value.Trim
            Else
                sqlText = <Script>SELECT * FROM velvatix_WBI WHERE DTB='<%= SqlQuote(Context.velvatixContext.CurrentBECode()) %>' AND SITE='<%= SqlQuote(Context.velvatixContext.MySite()) %>' AND WBS_ID LIKE '<%= SqlQuote(pWbiId) %>.%' ORDER BY WBS_ID ASC</Script>.Value.Trim
            End If
            Return GetWBIInfoListByScript(sqlText, ignoreDAG)
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value stays inside the quoted SQL literal; Nothing becomes
        ''' an empty string.
        ''' </summary>
        Private Shared Function SqlQuote(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Leaves _DTB as it is; the next read of the list or of a dictionary refetches because the
        ''' fields are Nothing.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _wbiDic = Nothing
            _wbiCodeDic = Nothing
        End Sub

        ''' <summary>
        ''' RetInfo receives the cached item, or the EmptyWBIInfo placeholder when the id is
        ''' unknown, so callers get an object either way.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pWbsId As String, Optional ByRef RetInfo As WBIInfo = Nothing) As Boolean
            Dim theObject As WBIInfo = WBIInfo.EmptyWBIInfo(pWbsId)
            If GetWBIDic().ContainsKey(pWbsId) Then
                RetInfo = GetWBIDic()(pWbsId)
                Return True
            Else
                RetInfo = theObject
                Return False
            End If
        End Function
        ''' <summary>
        ''' CSLA rule handler that reads the checked property by name: an empty value passes, and an
        ''' unknown id fails with the NOSUCHITEM message.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            ' check rule
            Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            Dim theObject As WBIInfo = Nothing

            ' if no value then treat as valid
            If String.IsNullOrEmpty(value) Then Return True

            If ContainsCode(value, theObject) Then Return True

            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("WBI"), value)
            Return False
        End Function

        ''' <summary>
        ''' Rule handler for budget codes looked up by WbsCode. Status 1 fails as an error that
        ''' stops further rules, status 2 fails as a warning, and any other status passes; an
        ''' unknown code fails with NOSUCHITEM.
        ''' </summary>
        Public Shared Function ContainsBudgetCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            ' check rule
            Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            Dim theObject As WBIInfo

            ' if no value then treat as valid
            If String.IsNullOrEmpty(value) Then Return True

            If GetWBICodeDic.ContainsKey(value) Then
                theObject = GetWBICodeDic()(value)
                Select Case theObject.Status
                    Case 1
                        e.Description = String.Format(SatResourceProxy.ResStr("CLOSED"), SatResourceProxy.ResStr("WBI"), theObject.WbsCode)
                        e.Severity = RuleSeverity.Error
                        e.StopProcessing = True
                        Return False
                    Case 2
                        e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), SatResourceProxy.ResStr("WBI"), theObject.WbsCode)
                        e.Severity = RuleSeverity.Warning
                        Return False
                End Select
                Return True
            End If


            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("BudgetCode"), value)
            Return False
        End Function
        
#Region "DataPortal_XYZ"

        ''' <summary>
        ''' An empty _sqlText selects the default query on _DTB and _SITE; the class is marked
        ''' Serializable so it can cross the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
            Friend _sqlText As String = String.Empty
            Friend _ignoreDAG As Boolean = False
        End Class

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' The list is unlocked with change events off while rows are added, and both settings
            ' are restored at the end.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False

            ' The script runs exactly as given; the data access group check is skipped only when
            ' the criteria asks for it.
            If Not String.IsNullOrEmpty(criteria._sqlText) Then 'Re-write FETCH command
                Using cn As New SqlConnection(Helper.Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlCommand = cn.CreateSQLCommand()
                        cm.CommandType = CommandType.Text
                        cm.CommandText = criteria._sqlText
                        Using dr As New SafeDataReader(cm.ExecuteReader())
                            While dr.Read()
                                Dim theObject As WBIInfo = WBIInfo.GetWBIInfo(dr)
                                If criteria._ignoreDAG OrElse velvatix.UsrMan.DAG.CanAccess(theObject.DataAccessGroup) Then
                                    Me.Add(theObject)
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Else
                Using cn As New SqlConnection(Helper.Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlCommand = cn.CreateSQLCommand()
                        cm.CommandType = CommandType.Text
                        ' Parameters come from the shared _DTB and _SITE, which the constructor
                        ' has just set for this instance.
                        cm.CommandText = <Script>SELECT * FROM velvatix_WBI WHERE DTB=@DTB AND SITE=@SITE</Script>.Value.Trim
                        cm.Parameters.AddWithValue("@DTB", _DTB)
                        cm.Parameters.AddWithValue("@SITE", _SITE)
                        Using dr As New SafeDataReader(cm.ExecuteReader())
                            While dr.Read()
                                Dim theObject As WBIInfo = WBIInfo.GetWBIInfo(dr)
                                ' This default path applies the data access group check to every
                                ' row.
                                If velvatix.UsrMan.DAG.CanAccess(theObject.DataAccessGroup) Then
                                    Me.Add(theObject)
                                End If
                            End While
                        End Using
                    End Using
                End Using
            End If


            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region "IQueryWorkSheet"
        ''' <summary>
        ''' Resolves the L and UL shortcuts here and passes every other shortcut to
        ''' Action.CommandOf.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            If shortcut = "L" Then Return "Lock"
            If shortcut = "UL" Then Return "UnLock"
            Return Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function
        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "WBS"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "WBSList"
        End Function

        ''' <summary>
        ''' Fourteen entries; the "|" entries sit between the groups of commands.
        ''' </summary>
        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Dim commands(13) As String
            commands(0) = "Examine"
            commands(1) = "Create"
            commands(2) = "Amend"
            commands(3) = "Copy"
            commands(4) = "Delete"
            commands(5) = "|"
            commands(6) = "Lock"
            commands(7) = "|"
            commands(8) = PCMAction._Budget
            commands(9) = PCMAction._Commitment
            commands(10) = PCMAction._Forecast
            commands(11) = PCMAction._PhasingVOWD
            commands(12) = "|"
            commands(13) = "Document"
            Return commands
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return ToClassSchemaName(Me.GetType)
        End Function

        ''' <summary>
        ''' Returns 0 without posting anything.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
            'NOTHING DONE HERE
        End Sub
#End Region

        ''' <summary>
        ''' Clears the CMBD cache, reads the seven value figures keyed by WbsId and writes them into
        ''' this list's items; an item missing from a dictionary keeps its earlier value. Any
        ''' exception is logged, and the list is returned as far as it was filled.
        ''' </summary>
        Public Function FillValues() As WBIInfoList
            Try
                CMBDInfo.InvalidateCache()
                Dim objCMBD As CMBDInfo = CMBDInfo.GetCMBDInfo
                Dim budgetDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.Budget)
                Dim efcDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.EFC)
                Dim commitmentValDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.Commitment)
                Dim vowdValDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.VOWD)
                Dim forecastValDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.Forecast)
                Dim paymentValDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.Payment)
                Dim paidValDic As Dictionary(Of String, Decimal) = objCMBD.GetValueDic(QryType.Paid)

                For Each objWBI As WBIInfo In Me
                    If budgetDic.ContainsKey(objWBI.WbsId) Then objWBI._budget = budgetDic(objWBI.WbsId)
                    If efcDic.ContainsKey(objWBI.WbsId) Then objWBI._efc = efcDic(objWBI.WbsId)
                    If commitmentValDic.ContainsKey(objWBI.WbsId) Then objWBI._commitment = commitmentValDic(objWBI.WbsId)
                    If vowdValDic.ContainsKey(objWBI.WbsId) Then objWBI._vowd = vowdValDic(objWBI.WbsId)
                    If forecastValDic.ContainsKey(objWBI.WbsId) Then objWBI._forecast = forecastValDic(objWBI.WbsId)
                    If paymentValDic.ContainsKey(objWBI.WbsId) Then objWBI._payment = paymentValDic(objWBI.WbsId)
                    If paidValDic.ContainsKey(objWBI.WbsId) Then objWBI._paid = paidValDic(objWBI.WbsId)
                Next
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
            Return Me
        End Function

        ''' <summary>
        ''' Rebuilt from GetWBIInfoList when missing or when the BE code has changed; for a repeated
        ''' WbsId, the first item in list order is kept.
        ''' </summary>
        Public Shared Function GetWBIDic() As Dictionary(Of String, WBIInfo)
            If _wbiDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                Dim wbiList As WBIInfoList = GetWBIInfoList()
                _wbiDic = New Dictionary(Of String, WBIInfo)
                For Each item As WBIInfo In wbiList
                    If Not _wbiDic.ContainsKey(item.WbsId) Then
                        _wbiDic.Add(item.WbsId, item)
                    End If
                Next
            End If
            Return _wbiDic
        End Function

        ''' <summary>
        ''' Same as GetWBIDic, but keyed by WbsCode; GetWBIInfoByBudgetCode and ContainsBudgetCode
        ''' read from it.
        ''' </summary>
        Public Shared Function GetWBICodeDic() As Dictionary(Of String, WBIInfo)
            If _wbiCodeDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                Dim wbiList As WBIInfoList = GetWBIInfoList()
                _wbiCodeDic = New Dictionary(Of String, WBIInfo)
                For Each item As WBIInfo In wbiList
                    If Not _wbiCodeDic.ContainsKey(item.WbsCode) Then
                        _wbiCodeDic.Add(item.WbsCode, item)
                    End If
                Next
            End If
            Return _wbiCodeDic
        End Function
    End Class
End Namespace
