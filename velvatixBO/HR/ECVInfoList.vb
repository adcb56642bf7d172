Imports Csla
Imports velvatix.Helper.Context

Namespace HR

''' <summary>
''' Cached read-only list of the employees' CV pages (velvatix_HR_EMPL_CV) of the current business entity, reloaded when the entity
''' changes.
''' </summary>
<Serializable()> _
Public Class ECVInfoList
    Inherits ReadOnlyListBase(Of ECVInfoList, ECVInfo)

    ''' <summary>
    ''' Process-wide cache. _DTB records the business entity it was filled for and is the filter
    ''' that DataPortal_Fetch uses.
    ''' </summary>
    Private Shared _list As ECVInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetECVInfoList() As ECVInfoList
        ' Reloads when nothing is cached or the current business entity differs from the one that
        ' was loaded. The fetch inside the lock runs without a second check.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' Set before the fetch because the query below filters on the shared _DTB.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of ECVInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the cached row, or an empty one holding the key when none matches.</summary>
    Public Shared Function ContainsCode(ByVal pKey As Integer, Optional ByRef RetInfo As ECVInfo = Nothing) As Boolean
        ' Clears the cache on an entity change before the lookup. GetECVInfoList would also reload
        ' in that case.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
        For Each info As ECVInfo In GetECVInfoList()
            ' Matches by integer page number. The first hit wins, and the list is ordered by
            ' PAGE_NO.
            If info.PageNo = pKey Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss RetInfo is a placeholder carrying pKey as its page number.
        RetInfo = ECVInfo.EmptyECVInfo(pKey)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' Reads through the HRMDataContext LINQ context rather than a SqlCommand. Only rows of the
        ' entity in _DTB are taken, sorted by PAGE_NO.
        Using ctx As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext()
            For Each row In ctx.DataContext.velvatix_HR_EMPL_CVs.Where(Function(r) r.DTB = _DTB).OrderBy(Function(r) r.PAGE_NO)
                Add(ECVInfo.GetECVInfo(row))
            Next
        End Using
        ' Restores read-only mode and change events after the list is filled.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
