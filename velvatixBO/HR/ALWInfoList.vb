Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace HR

''' <summary>
''' Cached read-only list of the contract allowances (velvatix_HR_EMPL_CONTRACT_ALLOWANCE) of the
''' current business entity, reloaded when the entity changes.
''' </summary>
<Serializable()> _
Public Class ALWInfoList
    Inherits ReadOnlyListBase(Of ALWInfoList, ALWInfo)

    ''' <summary>
    ''' One cached list is shared by all callers in the application domain until it is invalidated
    ''' or the entity changes.
    ''' </summary>
    Private Shared _list As ALWInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetALWInfoList() As ALWInfoList
        ' The cache is reloaded when it is empty or when the current entity code differs from
        ' _DTB, for example when it was cached for 'BE1' and the code is now 'BE2'.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB has to be updated before the fetch because the query filter reads it.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of ALWInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Dropping the list makes the next GetALWInfoList call reload it from the database.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' This empty criteria class only selects this class's DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        ' The list is opened for Add while loading and closed again at the end, with change events
        ' off so that no event fires for each row.
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_HR_EMPL_CONTRACT_ALLOWANCE WHERE DTB=@DTB ORDER BY CTR_NO, ALLOWANCE_CODE"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(ALWInfo.GetALWInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
