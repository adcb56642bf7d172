Imports Csla
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Namespace HR

''' <summary>
''' Cached read-only list of the timesheet presets (velvatix_RFMSC rows of table TPH) of the
''' current business entity; callers see only the presets of data access groups they may access.
''' </summary>
<Serializable()> _
Public Class TPHInfoList
    Inherits ReadOnlyListBase(Of TPHInfoList, TPHInfo)

    ''' <summary>
    ''' Holds every preset of the entity, before any access filtering.
    ''' </summary>
    Private Shared _list As TPHInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetTPHInfoList() As TPHInfoList
        ' Reloads from the database when nothing is cached or the current entity code differs from
        ' _DTB.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of TPHInfoList)(New FilterCriteria)
            End SyncLock
        End If
        ' A new list is built on every call from the cached rows, so filtering follows the
        ' caller's access at call time. Creating it also sets _DTB to the current entity code
        ' again.
        Dim result As New TPHInfoList
        result.RaiseListChangedEvents = False
        result.IsReadOnly = False
        For Each info As TPHInfo In _list
            ' Presets whose DataAccessGroup fails DAG.CanAccess are left out of the returned list.
            If DAG.CanAccess(info.DataAccessGroup) Then result.Add(info)
        Next
        result.IsReadOnly = True
        result.RaiseListChangedEvents = True
        Return result
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the preset, or an empty one holding the code on a miss.</summary>
    Public Shared Function ContainsCode(ByVal pPresetCode As String, Optional ByRef RetInfo As TPHInfo = Nothing) As Boolean
        ' Searches the filtered list, so a preset in a group the caller cannot access counts as
        ' missing and yields an empty TPHInfo.
        For Each info As TPHInfo In GetTPHInfoList()
            If info.PresetCode = pPresetCode Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = TPHInfo.EmptyTPHInfo(pPresetCode)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are off and the list is writable only while rows are added, then restored.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Reads only velvatix_RFMSC rows of the cached entity whose table is TPH.ModuleName,
            ' ordered by KEY_FIELDS.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = TPH.ModuleName Order By r.KEY_FIELDS
                Add(TPHInfo.GetTPHInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
