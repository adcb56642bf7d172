Imports Csla
Imports velvatix.Helper.Context

Namespace TM

    ''' <summary>
    ''' Cached read-only list of the ratio definitions (velvatix_RFMSC rows of table TMR) of the
    ''' current business entity, reloaded when the entity changes.
    ''' </summary>
    <Serializable()> _
    Public Class TMRInfoList
        Inherits ReadOnlyListBase(Of TMRInfoList, TMRInfo)

        ''' <summary>
        ''' The VELVATIX_TB value that selects ratio definitions in DataPortal_Fetch.
        ''' </summary>
        Private Const bcm As String = "TMR"
        Private Shared _list As TMRInfoList
        ''' <summary>
        ''' The entity code the cached list belongs to, which DataPortal_Fetch also filters on.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetTMRInfoList() As TMRInfoList
            ' The list reloads when it is empty or was loaded for a different business entity.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    ' _DTB must be set first because the fetch filters on it.
                    _list = DataPortal.Fetch(Of TMRInfoList)(New FilterCriteria)
                End SyncLock
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            ' The next GetTMRInfoList call fetches again.
            _list = Nothing
        End Sub

        ''' <summary>RetInfo is the ratio, or an empty one holding the code on a miss.</summary>
        Public Shared Function ContainsCode(ByVal pTmrCode As String, Optional ByRef RetInfo As TMRInfo = Nothing) As Boolean
            For Each info As TMRInfo In GetTMRInfoList()
                ' The comparison is exact and case-sensitive on untrimmed codes.
                If info.TmrCode = pTmrCode Then
                    RetInfo = info
                    Return True
                End If
            Next
            ' A miss still gives RetInfo an empty ratio holding the requested code.
            RetInfo = TMRInfo.EmptyTMRInfo(pTmrCode)
            Return False
        End Function

        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only rows of the cached entity and of table TMR are loaded, in KEY_FIELDS order.
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                                  Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = bcm Order By r.KEY_FIELDS
                    Add(TMRInfo.GetTMRInfo(row))
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
