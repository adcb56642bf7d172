Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>Sequence number profiles (SSRFMSC rows with SUN_TB "SQN") of the current business
''' entity, cached until the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class SNInfoList
    Inherits ReadOnlyListBase(Of SNInfoList, SNInfo)

    ''' <summary>
    ''' Shared by every caller in the process; it holds the profiles of the business entity recorded
    ''' in _DTB.
    ''' </summary>
    Private Shared _list As SNInfoList
    ''' <summary>
    ''' The business entity the cached list belongs to. DataPortal_Fetch filters rows by this field,
    ''' not by the context directly.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetSNInfoList() As SNInfoList
        ' The list is fetched again when there is none yet or the current business entity no
        ' longer matches the one it was fetched for.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' This must be set before Fetch, because DataPortal_Fetch reads _DTB to pick the
                ' rows.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of SNInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>The profile of the code for the given ledger; RetInfo is an empty profile of that
    ''' code when there is none.</summary>
    Public Shared Function ContainsCode(ByVal Code As String, ByVal Ledger As String, ByRef RetInfo As SNInfo) As Boolean
        ' Nothing becomes empty, and both sides are trimmed, so " A1 " matches a stored "A1". Case
        ' still matters.
        Code = If(Code, String.Empty).Trim
        Ledger = If(Ledger, String.Empty).Trim
        ' The first profile matching both code and ledger is taken.
        For Each info As SNInfo In GetSNInfoList()
            If info.Code.Trim = Code AndAlso info.Ledger.Trim = Ledger Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss the caller gets an empty profile carrying the trimmed code and ledger, never
        ' Nothing.
        RetInfo = SNInfo.EmptySNInfo(Code, Ledger)
        Return False
    End Function

    ''' <summary>Same, for the current ledger.</summary>
    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As SNInfo) As Boolean
        Return ContainsCode(Code, velvatixContext.CurrentLDG, RetInfo)
    End Function

    Public Shared Function GetSNInfoByCode(ByVal Code As String) As SNInfo
        Dim info As SNInfo = Nothing
        ' The Boolean result is ignored, since info is set either way: the match, or an empty
        ' profile.
        ContainsCode(Code, info)
        Return info
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The list is read-only and raises change events. Both are switched off so Add can fill
        ' it, and switched back on afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' SN._SUNTB limits the rows to sequence number profiles.
            For Each row As SSRFMSC In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = SN._SUNTB
                Add(SNInfo.GetSNInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
