Imports Csla
Imports velvatix.Helper.Context

''' <summary>The user table definitions (velvatix_RFMSC, table code TBD) of the current entity, cached.</summary>
<Serializable()>
Public Class TBDInfoList
    Inherits ReadOnlyListBase(Of TBDInfoList, TBDInfo)

    Private Shared _list As TBDInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared ReadOnly _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetTBDInfoList() As TBDInfoList
        SyncLock _lockObj
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                ' The entity code is saved before fetching because DataPortal_Fetch filters rows
                ' by _DTB, so these two lines must stay in this order.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of TBDInfoList)(New Criteria)
            End If
            Return _list
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears the cache without taking the lock; the next GetTBDInfoList call reloads it.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function GetTBDInfo(ByVal pTbdCode As String) As TBDInfo
        Dim info As TBDInfo = Nothing
        ContainsCode(pTbdCode, info)
        Return info
    End Function

    Public Shared Function ContainsCode(ByVal pTbdCode As String, Optional ByRef RetInfo As TBDInfo = Nothing) As Boolean
        ' A null code counts as empty. On a miss, RetInfo is set to EmptyTBDInfo for the trimmed
        ' code, so only the returned Boolean tells a miss apart.
        Dim code As String = If(pTbdCode, String.Empty).Trim
        RetInfo = GetTBDInfoList.FirstOrDefault(Function(i) i.CompareTo(code) = 0)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = TBDInfo.EmptyTBDInfo(code)
        Return False
    End Function

    <Serializable()>
    Private Class Criteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Change events stay off and the list stays writable only while rows are added. Both are
        ' restored afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = TBD.xx Order By r.KEY_FIELDS
                Add(TBDInfo.GetTBDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
