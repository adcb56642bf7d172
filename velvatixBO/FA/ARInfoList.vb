Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports System.Xml.Linq
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.SqlClient
Namespace FA
    ''' <summary>
    ''' Represents a read-only list of assets.
    ''' </summary>
    <Serializable()> _
    Public Class ARInfoList
        Inherits ReadOnlyListBase(Of ARInfoList, ARInfo)
        Implements IQueryWorkSheet
#Region " Business Methods "

        Private Const ASSET_SUSPENDED = "S"
        Private Const ASSET_DISPOSAL = "D"
        Private Const ASSET_DISPOSED = "Y"
        Private Const STR_MARKDISPOSED = "MARKDISPOSED"
        Private Const STR_MARKDISPOSAL = "MARKDISPOSAL"

        ''' <summary>
        ''' Exports every cached asset whose code falls in the inclusive range Code_From to Code_To,
        ''' compared as strings rather than numbers, so with a range of "A100" to "A199" the code
        ''' "A150" is exported but "A2" is not, because "A2" sorts after "A199". Each match is
        ''' reloaded as a full AR object before it is added to the table, and the return value is
        ''' the number of rows written.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, _
                                         ByVal Code_To As String, _
                                         ByVal FileName As String) As Integer

            Dim pDataTable As New DataTable(GetType(AR).ToString)
            Dim OA As New ObjectAdapter
            For Each item As ARInfo In GetARInfoList()
                If item.AssetCode >= Code_From And item.AssetCode <= Code_To Then
                    OA.Fill(pDataTable, AR.GetBO(item.ToString))
                End If
            Next

            ' Drops the business-object state columns that the adapter copied from AR so that only
            ' asset data reaches the file; an exception from any of these removals is caught and
            ' ignored.
            Try
                pDataTable.Columns.Remove("IsNew")
                pDataTable.Columns.Remove("IsValid")
                pDataTable.Columns.Remove("IsSavable")
                pDataTable.Columns.Remove("IsDeleted")
                pDataTable.Columns.Remove("IsDirty")
                pDataTable.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try

            ' Mapping every column as an attribute makes WriteXml emit each asset as a single
            ' element whose fields are attributes.
            For Each col As DataColumn In pDataTable.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            pDataTable.WriteXml(FileName)
            Return pDataTable.Rows.Count
        End Function

        ''' <summary>
        ''' The shared cache belongs to one business entity, so when the current entity code differs
        ''' from the recorded one the cache is cleared before the new code is stored.
        ''' </summary>
        Private Sub New()
            If (_DTB <> velvatixContext.CurrentBECode) Then InvalidateCache()
            _DTB = velvatixContext.CurrentBECode
        End Sub
        Public Shared Function EmptyList() As ARInfoList
            Return New ARInfoList()
        End Function
        ''' <summary>
        ''' Picks assets whose Status is "D" and whose Disposed flag is not "Y" (both compared
        ''' ignoring case). When pAssetIds is given, only those codes are kept: "A1, A2" becomes the
        ''' list "A1" and "A2" after trimming, and matching against AssetCode is exact and
        ''' case-sensitive.
        ''' </summary>
        Public Shared Function GetDisposableList(Optional ByVal pAssetIds As String = "") As ARInfoList
            '1 Suspended Asset)
            '2 Asset (Suspened) to be disposed
            '3 Asset (Suspended) disposed
            If (_DTB <> velvatixContext.CurrentBECode) Then InvalidateCache()

            Dim pList As ARInfoList = EmptyList()
            pList.RaiseListChangedEvents = False
            pList.IsReadOnly = False

            Dim pOriList As List(Of String) = New List(Of String)
            If Not String.IsNullOrEmpty(pAssetIds) Then
                pOriList = pAssetIds.Split(","c).Select(Function(itm) itm.Trim).ToList
            End If

            For Each vARInfo As ARInfo In GetARInfoList()
                If vARInfo.Status.Equals("D", StringComparison.OrdinalIgnoreCase) AndAlso _
                    Not vARInfo.Disposed.Equals("Y", StringComparison.OrdinalIgnoreCase) Then
                    If pOriList.Count = 0 OrElse pOriList.Contains(vARInfo.AssetCode) Then
                        ' Each selected item is flagged as having a disposal in progress before it
                        ' is added.
                        vARInfo._DisposeInprogress = True
                        pList.Add(vARInfo)
                    End If
                End If
            Next

            pList.RaiseListChangedEvents = True
            pList.IsReadOnly = True
            Return pList
        End Function
        ''' <summary>
        ''' Skips the shared cache and fetches a new list from the SQL built by the query
        ''' definition; the result is not stored in _list.
        ''' </summary>
        Public Shared Function GetARInfoListByQD(ByVal _qd As QD) As ARInfoList
            Dim strSQL As String = _qd.BuildSQL("", "")
            Dim pARInfoList As ARInfoList
            Dim pCriteria As New ARInfoList.FilterCriteria
            pCriteria._sqlText = strSQL
            pARInfoList = DataPortal.Fetch(Of ARInfoList)(pCriteria)
            Return pARInfoList
        End Function
        ''' <summary>
        ''' Also skips the cache, building its SQL from the given asset ids through the query
        ''' factory.
        ''' </summary>
        Public Shared Function GetARInfoList(ByVal Ids As String) As ARInfoList
            Dim strSQL As String = QDFactory.BuildLQByAsset(Ids).BuildSQL("", "")
            Dim pARInfoList As ARInfoList
            Dim pCriteria As New ARInfoList.FilterCriteria
            pCriteria._sqlText = strSQL
            pARInfoList = DataPortal.Fetch(Of ARInfoList)(pCriteria)
            Return pARInfoList
        End Function

        ''' <summary>
        ''' Business entity code that the cached _list and _arDic were loaded for; the rest of the
        ''' class compares it with the current context to detect a switch.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As Object = New Object

        ''' <summary>
        ''' Returns the shared cached list and reloads it when it is empty or the current entity has
        ''' changed. _DTB is set before the fetch because DataPortal_Fetch uses it as the SUN_DB
        ''' filter, and clearing _arDic makes the lookup dictionary rebuild from the new list.
        ''' </summary>
        Public Shared Function GetARInfoList() As ARInfoList
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of ARInfoList)(New FilterCriteria)
                    _arDic = Nothing
                End SyncLock
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Keeps only the cached assets that have at least one row in the ledger table, in the
        ''' order of the cached list.
        ''' </summary>
        Public Shared Function GetARWithTrans() As ARInfoList
            If (_DTB <> velvatixContext.CurrentBECode) Then InvalidateCache()

            Dim pList As ARInfoList = GetARInfoList()

            Dim strSQL As String
            ' The table name is made from the current LDG with "A" replaced by "L", then "FLDG"
            ' and the entity code; with an LDG of "A" this gives SALFLDG followed by _DTB.
            strSQL = <Script>SELECT DISTINCT ASSET_CODE FROM SA<%= velvatixContext.CurrentLDG.Replace("A", "L") %>FLDG<%= _DTB %> ORDER BY ASSET_CODE</Script>.Value

            Dim pDataTable As DataTable = SQLCommander.Extract(strSQL, "", 0)
            ' The dictionary serves only as a set of trimmed asset codes; the integer values are
            ' not read.
            Dim dic As New Dictionary(Of String, Integer)
            For Each row As DataRow In pDataTable.Rows
                dic.Add(row(0).ToString.Trim, 0)
            Next
            Dim TempARInfoList As New ARInfoList
            TempARInfoList.RaiseListChangedEvents = False
            TempARInfoList.IsReadOnly = False
            For Each ARInfo As ARInfo In pList
                If dic.ContainsKey(ARInfo.AssetCode) Then
                    TempARInfoList.Add(ARInfo)
                End If
            Next
            TempARInfoList.IsReadOnly = True
            TempARInfoList.RaiseListChangedEvents = True
            Return TempARInfoList
        End Function

        Private Shared _list As ARInfoList
        Private Shared _arDic As Dictionary(Of String, ARInfo)
        ''' <summary>
        ''' Clears both caches; the next GetARInfoList or GetARDic call reloads them from the
        ''' database.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _arDic = Nothing
        End Sub
        ''' <summary>
        ''' Looks up the trimmed code in the dictionary cache. On a miss, RetInfo is set to
        ''' EmptyARInfo rather than Nothing, so callers can read its members without a null check.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As ARInfo = Nothing) As Boolean
            Code = Code.Trim
            If (GetARDic.ContainsKey(Code)) Then
                RetInfo = GetARDic(Code)
                Return True
            Else
                RetInfo = ARInfo.EmptyARInfo
                Return False
            End If
        End Function
        ''' <summary>
        ''' True only when the code exists and its live status is Working; otherwise the function
        ''' returns Boolean's default, False.
        ''' </summary>
        Public Shared Function ContainsLiveCode(ByVal Code As String) As Boolean
            Dim pInfo As ARInfo = ARInfo.EmptyARInfo
            If ARInfoList.ContainsCode(Code.Trim, pInfo) Then
                Return pInfo.LiveStatus = AssetStatus.Working
            End If
        End Function
        ''' <summary>
        ''' Validation rule that passes when the property is empty and otherwise applies the
        ''' ContainsCode rule below.
        ''' </summary>
        Public Shared Function ContainsLiveCode(ByVal Target As Object, _
                                                ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(Code) Then Return True

            Return ARInfoList.ContainsCode(Target, e)
        End Function
        ''' <summary>
        ''' Validation rule that reads the named property by late binding. Disposed assets fail with
        ''' an error and stop further rules, suspended assets fail with only a warning, and assets
        ''' marked for disposal fail with an error; any other status passes.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, _
                                            ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            Dim Info As ARInfo = Nothing
            If ARInfoList.ContainsCode(Code, Info) Then
                Dim ul As AssetStatus = Info.LiveStatus
                Select Case ul
                    Case AssetStatus.Disposed
                        e.Description = String.Format(SatResourceProxy.ResStr(STR_MARKDISPOSED), Info.AssetCode)
                        e.Severity = Csla.Validation.RuleSeverity.Error
                        e.StopProcessing = True
                        Return False

                    Case AssetStatus.Suspended
                        e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), SatResourceProxy.ResStr("AR"), Info.AssetCode)
                        e.Severity = Csla.Validation.RuleSeverity.Warning
                        Return False

                    Case AssetStatus.Disposable
                        e.Description = String.Format(SatResourceProxy.ResStr(STR_MARKDISPOSAL), Info.AssetCode)
                        e.Severity = Csla.Validation.RuleSeverity.Error
                        Return False

                    Case Else
                        Return True
                End Select
            End If

            ' The code was not found, so the rule fails with the not-found message and leaves the
            ' severity unchanged.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("AR"), Code)
            Return False

        End Function
        ''' <summary>
        ''' Always returns an object: EmptyARInfo when the code is unknown, so GetDescription then
        ''' returns that object's Name.
        ''' </summary>
        Public Shared Function GetARInfo(ByVal ARCode As String) As ARInfo
            Dim pARInfo As ARInfo = ARInfo.EmptyARInfo
            ARInfoList.ContainsCode(ARCode, pARInfo)
            Return pARInfo
        End Function
        Public Shared Function GetDescription(ByVal ARCode As String) As String
            Return ARInfoList.GetARInfo(ARCode).Name
        End Function
        ''' <summary>
        ''' Rebuilds the code-to-asset map from the cached list when it is missing or the entity has
        ''' changed. Dictionary.Add throws on a duplicate AssetCode, so codes in the list must be
        ''' unique; keys are stored untrimmed while ContainsCode trims its input.
        ''' </summary>
        Private Shared Function GetARDic() As Dictionary(Of String, ARInfo)
            If (_arDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode) Then
                Dim pList As ARInfoList = ARInfoList.GetARInfoList
                _arDic = New Dictionary(Of String, ARInfo)
                For Each item As ARInfo In pList
                    _arDic.Add(item.AssetCode, item)
                Next
            End If
            Return _arDic
        End Function

#End Region

#Region " Data Access "
        <Serializable()> _
       Private Class FilterCriteria
            Friend _ids As String = String.Empty
            ''' <summary>
            ''' When this is empty the fetch uses the default entity query; otherwise this SQL is
            ''' run as given.
            ''' </summary>
            Friend _sqlText As String = String.Empty

            Public Sub New(ByVal AssetIds As String)
                _ids = AssetIds.Trim
            End Sub

            Public Sub New()

            End Sub

        End Class
        ''' <summary>
        ''' Loads rows into this list while it is temporarily writable, with change events turned
        ''' off so none fire during the load. The reader converts nulls to default values before
        ''' each row becomes an ARInfo.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using cn As New SqlConnection(Helper.Database.LanletecConnection)
                cn.Open()
                Using cmd As SqlCommand = cn.CreateSQLCommand
                    'do not use 'bookcode' to filter in case BookCode should be changed.
                    If String.IsNullOrEmpty(criteria._sqlText) Then
                        ' Filters only by the SUN_DB column, using _DTB, which the callers set
                        ' before fetching.
                        cmd.CommandText = <Script>SELECT * FROM SSRFFVR WHERE SUN_DB=@SUN_DB</Script>.Value.Trim
                        cmd.Parameters.AddWithValue("@SUN_DB", _DTB)
                    Else : cmd.CommandText = criteria._sqlText
                    End If

                    Using reader As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                        While reader.Read()
                            Dim info As ARInfo = ARInfo.GetARInfo(reader)
                            Add(info)
                        End While
                    End Using
                End Using
            End Using
            ' Restores read-only mode and change events after loading, matching the order used by
            ' the other builders.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub
#End Region

#Region " IQueryWorkSheet "

        Private Const CODE_DT_DISPOSE As String = "Dispose"

        ''' <summary>
        ''' A shortcut of exactly one character from the set D, comma or d maps to the Dispose
        ''' command; every other shortcut is resolved by Action.CommandOf.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements velvatix.BO.IQueryWorkSheet.CommandOf
            If shortcut.MatchesRegExp("^[D,d]$", True) Then
                Return CODE_DT_DISPOSE
            Else
                Return Action.CommandOf(shortcut)
            End If
        End Function
        Public Function ExtendedDescriptn() As String Implements velvatix.BO.IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function
        Public Function IconName() As String Implements velvatix.BO.IQueryWorkSheet.IconName
            Return "AR"
        End Function
        Public Function IsolatedFileName() As String Implements velvatix.BO.IQueryWorkSheet.IsolatedFileName
            Return "ARinfolist"
        End Function
        ''' <summary>
        ''' The worksheet exposes one extra command, Mark4Disposal.
        ''' </summary>
        Public Function myCommands() As String() Implements velvatix.BO.IQueryWorkSheet.myCommands
            Return New String() {"Mark4Disposal"}
        End Function
        Public Function myFullName() As String Implements velvatix.BO.IQueryWorkSheet.myFullName
            Return Me.GetType().ToString
        End Function
        ''' <summary>
        ''' Posting has no effect for this list and always returns 0.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements velvatix.BO.IQueryWorkSheet.PostRevision
            Return 0
        End Function
        Public Sub UnlockAll() Implements velvatix.BO.IQueryWorkSheet.UnlockAll

        End Sub

#End Region

    End Class
End Namespace
