Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>
''' Tool lines of the job plans of the current business entity. The full list is cached until
''' invalidated or the entity changes; the list of one plan is read afresh.
''' </summary>
<Serializable()> _
Public Class JPTInfoList
    Inherits ReadOnlyListBase(Of JPTInfoList, JPTInfo)

    ''' <summary>
    ''' Serves the tool lines of job plans for the current business entity. GetJPTInfoList keeps one
    ''' shared list for all plans, reread through the data portal when it is empty or the entity
    ''' code changes. GetJPTInfoListByJobPlanNum reads one plan on each call. ContainsID only
    ''' reports whether the shared list holds a line with the given id, so it may trigger the full
    ''' read.
    ''' </summary>
    Private Shared _list As JPTInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetJPTInfoList() As JPTInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of JPTInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Function GetJPTInfoListByJobPlanNum(ByVal jpNum As String) As JPTInfoList
        ' Turning Nothing into String.Empty keeps the JP_NUM clause in the query, so a by-plan
        ' call never falls back to all lines.
        Return DataPortal.Fetch(Of JPTInfoList)(New FilterCriteria With {._jpNum = If(jpNum, String.Empty)})
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>ID is "JpNum:JpTask:Code", as GetIdValue gives it.</summary>
    Public Shared Function ContainsID(ByVal ID As String) As Boolean
        For Each info As JPTInfo In GetJPTInfoList()
            ' This uses JPTInfo.CompareTo, which trims the argument and matches ordinally.
            If info.CompareTo(ID) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
        Friend _DTB As String = velvatixContext.CurrentBECode
        Friend _jpNum As String
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        ' The list is writable only while rows are added, and list-changed events are held back
        ' until loading ends.
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBTOOL WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", criteria._DTB)
                ' Only the by-plan criteria sets _jpNum; the full list leaves it Nothing and reads
                ' every plan.
                If criteria._jpNum IsNot Nothing Then
                    cm.CommandText &= " AND JP_NUM=@JP_NUM"
                    cm.Parameters.AddWithValue("@JP_NUM", criteria._jpNum)
                End If
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(JPTInfo.GetJPTInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
