Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace WF

    ''' <summary>
    ''' Cached read-only list of the workflow steps (velvatix_RFMSC rows of table WDT) of the
    ''' current business entity, reloaded when the entity changes.
    ''' </summary>
    <Serializable()> _
    Public Class WDTInfoList
        Inherits ReadOnlyListBase(Of WDTInfoList, WDTInfo)

        ''' <summary>
        ''' Shared cache built for the entity code held in _DTB; Nothing makes the next
        ''' GetWDTInfoList call fetch again.
        ''' </summary>
        Private Shared _list As WDTInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetWDTInfoList() As WDTInfoList
            ' The lock makes the check and the reload one step, so callers racing after an entity
            ' switch cause one fetch; _DTB is set first because DataPortal_Fetch filters by it.
            SyncLock _lockObj
                If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of WDTInfoList)(New FilterCriteria)
                End If
                Return _list
            End SyncLock
        End Function

        ''' <summary>The steps of one workflow, in step order.</summary>
        Public Shared Function GetWDTInfoListByWHD(ByVal pWfCode As String) As WDTInfoList
            ' A fresh list outside the cache; read-only and change events are lifted only while
            ' the matching steps are copied in.
            Dim result As New WDTInfoList
            result.RaiseListChangedEvents = False
            result.IsReadOnly = False
            For Each info As WDTInfo In GetWDTInfoList().Where(Function(i) i.WfCode = Nz(pWfCode).Trim).OrderBy(Function(i) i.WfStep)
                result.Add(info)
            Next
            result.IsReadOnly = True
            result.RaiseListChangedEvents = True
            Return result
        End Function

        ''' <summary>Never Nothing: a missing step gives the empty placeholder of code and step.</summary>
        Public Shared Function GetWDTInfo(ByVal pWfCode As String, ByVal pWfStep As String) As WDTInfo
            ' Returned unchanged when ContainsID misses; the lookup key is code and step, each
            ' passed through Nz and trimmed, joined as "code:step".
            Dim info As WDTInfo = WDTInfo.EmptyWDTInfo(pWfCode, pWfStep)
            ContainsID(String.Format("{0}:{1}", Nz(pWfCode).Trim, Nz(pWfStep).Trim), info)
            Return info
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        ''' <summary>ID is "code:step"; RetInfo is left as given on a miss.</summary>
        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As WDTInfo = Nothing) As Boolean
            ' Linear scan of the cached list, which may reload first; the first entry whose
            ' CompareTo against the ID gives 0 goes to RetInfo.
            For Each info As WDTInfo In GetWDTInfoList()
                If info.CompareTo(Nz(ID, ":")) = 0 Then
                    RetInfo = info
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Carries no data; it only selects the DataPortal_Fetch overload and is serializable so it
        ''' can pass through the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
        End Class

        ''' <summary>
        ''' Reached through DataPortal.Fetch; loads the rows for the entity in _DTB and table code
        ''' WDT.yz in KEY_FIELDS order, one WDTInfo per row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    cm.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@DTB AND VELVATIX_TB=@TB ORDER BY KEY_FIELDS"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@TB", WDT.yz)
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Add(WDTInfo.GetWDTInfo(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
