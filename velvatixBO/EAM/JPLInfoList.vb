Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>
''' Labour lines of the job plans of the current business entity. The full list is cached until
''' invalidated or the entity changes; the list of one plan is read afresh.
''' </summary>
<Serializable()> _
Public Class JPLInfoList
    Inherits ReadOnlyListBase(Of JPLInfoList, JPLInfo)

    ''' <summary>
    ''' Serves the labour lines of job plans for the current business entity in two ways.
    ''' GetJPLInfoList keeps one shared list for all plans, reread when it is empty or the entity
    ''' code changes. GetJPLInfoListByJobPlanNum reads just one plan on every call. Both go through
    ''' DataPortal_Fetch, which adds the JP_NUM filter only when the criteria carries a plan number,
    ''' and ContainsID searches the shared list.
    ''' </summary>
    Private Shared _list As JPLInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetJPLInfoList() As JPLInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' The code is recorded so the next call can tell whether the entity has changed; the
            ' query itself uses the code captured by the new criteria.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of JPLInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Function GetJPLInfoListByJobPlanNum(ByVal jpNum As String) As JPLInfoList
        ' A Nothing plan number is turned into String.Empty so the fetch still adds the JP_NUM
        ' filter instead of returning the lines of every plan.
        Return DataPortal.Fetch(Of JPLInfoList)(New FilterCriteria With {._jpNum = If(jpNum, String.Empty)})
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>ID is "JpNum:JpTask:Code", as GetIdValue gives it.</summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
        For Each info As JPLInfo In GetJPLInfoList()
            If info.CompareTo(ID) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' Unlike a hit, a miss hands back a summary built without the searched ID.
        RetInfo = JPLInfo.EmptyJPLInfo()
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
        Friend _DTB As String = velvatixContext.CurrentBECode
        Friend _jpNum As String
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBLABOR WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", criteria._DTB)
                ' The criteria of the full list leaves _jpNum as Nothing, which skips this clause.
                If criteria._jpNum IsNot Nothing Then
                    cm.CommandText &= " AND JP_NUM=@JP_NUM"
                    cm.Parameters.AddWithValue("@JP_NUM", criteria._jpNum)
                End If
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(JPLInfo.GetJPLInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
