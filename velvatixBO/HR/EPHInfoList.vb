Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Namespace HR

    ''' <summary>
    ''' Cached read-only list of the event processor headers (velvatix_RFMSC rows of table EPH) of
    ''' the current business entity; callers see only the headers of data access groups they may
    ''' access.
    ''' </summary>
    <Serializable()> _
    Public Class EPHInfoList
        Inherits ReadOnlyListBase(Of EPHInfoList, EPHInfo)

        ''' <summary>
        ''' Shared by all callers. It holds every header of entity _DTB, whatever the caller's data
        ''' access groups, because the DAG filter runs per call in GetEPHInfoList.
        ''' </summary>
        Private Shared _list As EPHInfoList
        ''' <summary>
        ''' The entity code the cached list was loaded for. DataPortal_Fetch also filters on it, so
        ''' it must be set before a fetch.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        ''' <summary>
        ''' _DTB is shared, so creating any instance resets it to the current entity code. That
        ''' includes the filtered copy that GetEPHInfoList builds on every call.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetEPHInfoList() As EPHInfoList
            ' A reload happens when nothing is cached or the current entity differs from the one
            ' loaded. Otherwise the cached list is reused.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    ' _DTB is updated before the fetch because DataPortal_Fetch selects rows by
                    ' it.
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of EPHInfoList)(New FilterCriteria)
                End SyncLock
            End If
            ' Callers never get the cached list itself. Each call builds a new list holding only
            ' headers whose group DAG.CanAccess allows: with 5 cached headers and access to 3, the
            ' result has 3.
            Dim result As New EPHInfoList
            ' The copy is unlocked and its change events muted while items are added. Both are
            ' restored afterwards, so callers receive a read-only list.
            result.RaiseListChangedEvents = False
            result.IsReadOnly = False
            For Each info As EPHInfo In _list
                If DAG.CanAccess(info.Dag) Then result.Add(info)
            Next
            result.IsReadOnly = True
            result.RaiseListChangedEvents = True
            Return result
        End Function

        ''' <summary>
        ''' Only the list is cleared. The next GetEPHInfoList call reloads even when the entity is
        ''' unchanged.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        ''' <summary>Never Nothing: a miss gives a placeholder holding the code and sub.</summary>
        Public Shared Function GetEPHInfo(ByVal pEphCode As String, ByVal pEphSub As String) As EPHInfo
            ' The placeholder is built first. Its ToString supplies the ID for the search.
            Dim info As EPHInfo = EPHInfo.EmptyEPHInfo(pEphCode, pEphSub)
            ' ContainsID assigns info through ByRef. On a hit it becomes the cached header.
            ContainsID(info.ToString, info)
            Return info
        End Function

        ''' <summary>ID is "code:sub"; RetInfo becomes an empty placeholder on a miss.</summary>
        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As EPHInfo = Nothing) As Boolean
            ID = Nz(ID, ":")
            ' The search runs over the access-filtered list. A header in a group the caller cannot
            ' access is reported as not found.
            For Each info As EPHInfo In GetEPHInfoList()
                ' EPHInfo.CompareTo decides the match against the ID string, and the first match
                ' in KEY_FIELDS order wins.
                If info.CompareTo(ID) = 0 Then
                    RetInfo = info
                    Return True
                End If
            Next
            RetInfo = EPHInfo.EmptyEPHInfo()
            Return False
        End Function

        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Rows are those of entity _DTB whose table is EPH.STR_EPH, sorted by KEY_FIELDS.
                ' That sort order is the list order.
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                                  Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = EPH.STR_EPH Order By r.KEY_FIELDS
                    Add(EPHInfo.GetEPHInfo(row))
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
