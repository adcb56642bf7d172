Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace HR

''' <summary>
''' Cached read-only list of the interview details (velvatix_HR_ITV_DETAIL) of the current business entity, reloaded when the entity
''' changes.
''' </summary>
<Serializable()> _
Public Class IVDInfoList
    Inherits ReadOnlyListBase(Of IVDInfoList, IVDInfo)

    ''' <summary>
    ''' The cached list shared by all callers, keyed only by the entity code in _DTB.
    ''' </summary>
    Private Shared _list As IVDInfoList
    ''' <summary>
    ''' The fetch reads this shared field. GetIVDInfoList sets it just before calling
    ''' DataPortal.Fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetIVDInfoList() As IVDInfoList
        ' The list is loaded again on first use and after any change of the current entity code.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of IVDInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Clears the cache. It does not fetch; the reload happens on the next GetIVDInfoList call.
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the cached row, or an empty one holding the key when none matches.</summary>
    Public Shared Function ContainsCode(ByVal pKey As String, Optional ByRef RetInfo As IVDInfo = Nothing) As Boolean
        ' Rows are scanned in LINE_NO order, and the first whose LineNo equals pKey is returned.
        For Each info As IVDInfo In GetIVDInfoList()
            If info.LineNo = pKey Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss, RetInfo still receives an empty row holding pKey, and the result is False.
        RetInfo = IVDInfo.EmptyIVDInfo(pKey)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are off and the list is writable only during the Add loop, then both are switched
        ' back.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                ' Only rows of the cached entity code are read, ordered by LINE_NO.
                cm.CommandText = "SELECT * FROM velvatix_HR_ITV_DETAIL WHERE DTB=@DTB ORDER BY LINE_NO"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(IVDInfo.GetIVDInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
