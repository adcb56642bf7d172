Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>
''' Job plans of the current business entity, cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class JOPInfoList
    Inherits ReadOnlyListBase(Of JOPInfoList, JOPInfo)

    ''' <summary>
    ''' Holds one cached list of job plan summaries per process, keyed by the business entity code
    ''' it was read for. GetJOPInfoList reads the list through the data portal when nothing is
    ''' cached or the current entity differs. ContainsCode searches that list, so a lookup can
    ''' trigger the database read. InvalidateCache drops the list so the next call rereads it.
    ''' </summary>
    Private Shared _list As JOPInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetJOPInfoList() As JOPInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' This is set before the fetch because DataPortal_Fetch takes its query parameter from
            ' this shared field, not from the criteria.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of JOPInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>RetInfo gets the first match, or on a miss the placeholder carrying only the code.</summary>
    Public Shared Function ContainsCode(ByVal pJpNum As String, Optional ByRef RetInfo As JOPInfo = Nothing) As Boolean
        ' A linear scan in load order; the first summary whose CompareTo gives 0 wins.
        For Each info As JOPInfo In GetJOPInfoList()
            If info.CompareTo(pJpNum) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = JOPInfo.EmptyJOPInfo(pJpNum)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are muted and the list is unlocked only while rows are added, then both are
        ' restored.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBPLAN WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(JOPInfo.GetJOPInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
