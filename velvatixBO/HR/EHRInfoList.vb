Imports Csla
Imports velvatix.Helper.Context

Namespace HR

''' <summary>
''' Cached read-only list of the health check-up pages (velvatix_HR_EMPL_HEALTH) of the current business entity, reloaded when the entity
''' changes.
''' </summary>
<Serializable()> _
Public Class EHRInfoList
    Inherits ReadOnlyListBase(Of EHRInfoList, EHRInfo)

    ''' <summary>
    ''' Shared by every caller in the process and replaced as a whole on each reload, so one fetch
    ''' serves every lookup until the entity changes or InvalidateCache runs.
    ''' </summary>
    Private Shared _list As EHRInfoList
    ''' <summary>
    ''' Entity code the cache was loaded for; DataPortal_Fetch also reads it as its filter, so it
    ''' must hold the target code before a fetch starts.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        ' Each construction, including the one the data portal does for a fetch, records the
        ' entity that is current at that moment.
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetEHRInfoList() As EHRInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                ' _DTB is set on the line above first because DataPortal_Fetch filters rows on it.
                _list = DataPortal.Fetch(Of EHRInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the cached row, or an empty one holding the key when none matches.</summary>
    Public Shared Function ContainsCode(ByVal pKey As Integer, Optional ByRef RetInfo As EHRInfo = Nothing) As Boolean
        ' Clearing the cache here makes the next call reload rows for the current entity.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
        For Each info As EHRInfo In GetEHRInfoList()
            ' The first row whose PageNo equals the key wins; rows are loaded in PAGE_NO order.
            If info.PageNo = pKey Then
                RetInfo = info
                Return True
            End If
        Next
        ' A miss still gives a row: ContainsCode(7) with no page 7 sets RetInfo to an empty row
        ' keyed 7 and returns False.
        RetInfo = EHRInfo.EmptyEHRInfo(pKey)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The list is read-only, so it is opened for the bulk add with change events off, and both
        ' are restored at the end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext()
            For Each row In ctx.DataContext.velvatix_HR_EHRs.Where(Function(r) r.DTB = _DTB).OrderBy(Function(r) r.PAGE_NO)
                Add(EHRInfo.GetEHRInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
