' Keeps a read-only, shared cache of ABInfo records for the current entity code. The cache is
' loaded through the CSLA data portal from SSRFFBR rows and then filled in with name, status and
' analysis fields from ARInfoList. The shared lookups filter that cached list by ledger code, by
' optional asset codes or by identity. TransferOut writes full AB objects for a code range to an
' XML file. The cache is rebuilt when the entity code changes or after InvalidateCache, and the
' class also answers IQueryWorkSheet queries.
Imports velvatix.Helper
Imports System.Data.SqlClient
Namespace FA
<Serializable()>
Public Class ABInfoList
    Inherits Csla.ReadOnlyListBase(Of ABInfoList, ABInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Cached list shared by every caller of GetABInfoList, so the filtered lists below hold the
    ''' same ABInfo objects.
    ''' </summary>
    Private Shared _list As ABInfoList
    ''' <summary>
    ''' Entity code the cache was loaded for; DataPortal_Fetch reads it, so it must be set before a
    ''' fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Loads an AB for each cached code in the inclusive range and returns the number of rows
    ''' written; for example, From "A100" To "A200" includes "A1999" because codes compare as
    ''' strings.
    ''' </summary>
    Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
        Dim DtTemp As New DataTable(GetType(AB).ToString)
        Dim ObjectAdapter As New Csla.Data.ObjectAdapter
        For Each info As ABInfo In ABInfoList.GetABInfoList
            If (info.Code < Code_From OrElse info.Code > Code_To) Then
            Else
                ObjectAdapter.Fill(DtTemp, AB.GetBO(info.ToString))
            End If
        Next
        ' When no code falls in the range the table has no columns, so Remove throws and the
        ' exception is ignored.
        Try
            DtTemp.Columns.Remove("IsNew")
            DtTemp.Columns.Remove("IsValid")
            DtTemp.Columns.Remove("IsSavable")
            DtTemp.Columns.Remove("IsDeleted")
            DtTemp.Columns.Remove("IsDirty")
            DtTemp.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        ' Mapping columns as attributes writes each AB as one XML element with its values as
        ' attributes.
        For Each col As DataColumn In DtTemp.Columns
            col.ColumnMapping = MappingType.Attribute
        Next
        DtTemp.WriteXml(FileName)
        Return DtTemp.Rows.Count
    End Function

    ''' <summary>
    ''' A new instance sets _DTB to the current entity only while nothing is cached, and
    ''' DataPortal_Fetch filters by it.
    ''' </summary>
    Private Sub New()
        If _list Is Nothing Then
            _DTB = Context.velvatixContext.CurrentBECode
        End If
    End Sub

    '-----------------------------------------------------------------
    Public Shared Function GetABInfo(pAssetCode As String, pBudget As String) As ABInfo

        'Create empty object and initialise
        Dim RetInfo As ABInfo = ABInfo.EmptyABInfo(pAssetCode, pBudget)
        ' ContainsID replaces RetInfo, so on a miss the caller gets EmptyABInfo("", "") rather
        ' than an empty record with the requested codes.
        Dim zID As String = RetInfo.ToString
        ContainsID(zID, RetInfo)
        Return RetInfo
    End Function

    Public Shared Function EmptyList() As ABInfoList
        Return New ABInfoList
    End Function
    Public Shared Function GetABInfoList() As ABInfoList
        ' A changed entity code forces a reload, so one process never serves one entity's assets
        ' for another.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of ABInfoList)(New FilterCriteria)
            ' List events stay off while the loop below writes fields directly, and are turned
            ' back on afterwards.
            _list.RaiseListChangedEvents = False
            For Each Abinfo As ABInfo In _list
                Dim Arinfo As ARInfo = ARInfoList.GetARInfo(Abinfo.Code)
                Abinfo._name = Arinfo.Name
                Abinfo._status = Arinfo.Status
                Abinfo._analF0 = Arinfo.AnalF0
                Abinfo._analF1 = Arinfo.AnalF1
                Abinfo._analF2 = Arinfo.AnalF2
                Abinfo._analF3 = Arinfo.AnalF3
                Abinfo._analF4 = Arinfo.AnalF4
                Abinfo._analF5 = Arinfo.AnalF5
                Abinfo._analF6 = Arinfo.AnalF6
                Abinfo._analF7 = Arinfo.AnalF7
                Abinfo._analF8 = Arinfo.AnalF8
                Abinfo._analF9 = Arinfo.AnalF9
            Next
            _list.RaiseListChangedEvents = True
        End If
        Return _list
    End Function
    ''' <summary>
    ''' Returns assets in the ledger (matched case-insensitively) whose status is D and whose
    ''' Disposed value is not Y; a list such as "A1, A2" limits them to codes A1 and A2.
    ''' </summary>
    Public Shared Function GetDisposableListByLedgerCode(LedgerCode As String, Optional pAssetIds As String = "") As ABInfoList
        Dim list As ABInfoList = ABInfoList.EmptyList
        list.RaiseListChangedEvents = False
        ' The list must be writable for Add and is made read-only again before it is returned.
        list.IsReadOnly = False
        Dim lstCode As New List(Of String)
        If Not String.IsNullOrEmpty(pAssetIds) Then
            lstCode = pAssetIds.Split(CChar(",")).Select(Function(itm) itm.Trim()).ToList
        End If
        For Each info As ABInfo In GetABInfoList.Where(Function(itm) itm.Budget.Equals(LedgerCode, StringComparison.OrdinalIgnoreCase) _
            AndAlso itm.Status.Equals("D", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not itm.Disposed.Equals("Y", StringComparison.OrdinalIgnoreCase))
            ' Asset codes must match exactly, including case, unlike the ledger and status tests.
            If lstCode.Count > 0 AndAlso Not lstCode.Contains(info.Code) Then
            Else
                ' The flag is set on the cached object itself, so it also shows through
                ' GetABInfoList until the cache is reloaded.
                info._DisposeInprogress = True
                list.Add(info)
            End If
        Next
        list.RaiseListChangedEvents = True
        list.IsReadOnly = True
        Return list
    End Function
    ''' <summary>
    ''' Same filtering as GetDisposableListByLedgerCode, but with no status or disposal test and no
    ''' flag set.
    ''' </summary>
    Public Shared Function GetABInfoListByLedgerCode(LedgerCode As String, Optional pAssetIds As String = "") As ABInfoList
        Dim list As New ABInfoList
        list.RaiseListChangedEvents = False
        list.IsReadOnly = False
        Dim lstCode As New List(Of String)
        If Not String.IsNullOrEmpty(pAssetIds) Then
            lstCode = pAssetIds.Split(CChar(",")).Select(Function(itm) itm.Trim()).ToList
        End If
        Dim lst1 = GetABInfoList.Where(Function(info) info.Budget.Equals(LedgerCode, StringComparison.OrdinalIgnoreCase))
        For Each info As ABInfo In lst1
            If lstCode.Count > 0 AndAlso Not lstCode.Contains(info.Code) Then
            Else
                list.Add(info)
            End If
        Next
        list.RaiseListChangedEvents = True
        list.IsReadOnly = True
        Return list
    End Function
    ''' <summary>
    ''' The next GetABInfoList call fetches again.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    ''' <summary>
    ''' Returns the first cached item equal to an empty record built from the two codes; on a miss
    ''' RetInfo is that empty record, carrying the requested codes.
    ''' </summary>
    Public Shared Function ContainsCode(pAssetCode As String, pBudget As String, Optional ByRef RetInfo As ABInfo = Nothing) As Boolean
        Dim info As ABInfo = ABInfo.EmptyABInfo(pAssetCode, pBudget)
        Dim lst1 = GetABInfoList.Where(Function(i) i.CompareTo(info) = 0)
        For Each i2 As ABInfo In lst1
            RetInfo = i2
            Return True
        Next
        RetInfo = info
        Return False
    End Function
    Public Shared Function ContainsID(ID As String, Optional ByRef RetInfo As ABInfo = Nothing) As Boolean
        Dim info As ABInfo = ABInfo.EmptyABInfo("", "")
        Dim lst1 = GetABInfoList.Where(Function(i) i.CompareTo(ID) = 0)
        For Each i2 As ABInfo In lst1
            RetInfo = i2
            Return True
        Next
        RetInfo = info
        Return False
    End Function
#Region " Data Access "
    <Serializable()>
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' Loads one ABInfo for each SSRFFBR row whose SUN_DB equals _DTB.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using Ctx As ContextManager(Of FADataContext) = ContextManager(Of FADataContext).GetDataContext()
            For Each o As SSRFFBR In (From _row In Ctx.DataContext.SSRFFBRs
                                              Where _row.SUN_DB = _DTB _
                                              Select _row)
                Dim info As ABInfo = ABInfo.GetABInfo(o)
                Me.Add(info)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

#Region " CommandOf ,ExtendedDescriptn "

    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        ' A one-character shortcut such as "d" maps to Dispose; every other shortcut is resolved
        ' by Action.CommandOf.
        If shortcut.MatchesRegExp("^[D,d]$", True) Then
            Return "Dispose"
        Else
            Return Action.CommandOf(shortcut)
        End If
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "AR"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "ABinfolist"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return {"Mark4Disposal"}
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Nothing is posted; the method always returns 0.
    ''' </summary>
    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub
#End Region

End Class

End Namespace
