Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context

''' <summary>
''' The forms (velvatix_FORM_DESIGN) of the current entity, cached until InvalidateCache or an
''' entity change.
''' </summary>
<Serializable()>
Public Class PBFInfoList
    Inherits ReadOnlyListBase(Of PBFInfoList, PBFInfo)

    Private Shared _list As PBFInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared ReadOnly _lockObj As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Unlike the PB lists, the check and the reload both run inside the lock. A stale cache is
    ''' therefore fetched once, and every read waits for any reload in progress.
    ''' </summary>
    Public Shared Function GetPBFInfoList() As PBFInfoList
        SyncLock _lockObj
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of PBFInfoList)(New Criteria)
            End If
            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        ' Clears without taking the lock; the next GetPBFInfoList reloads.
        _list = Nothing
    End Sub

    ''' <summary>The form, else an empty info carrying the code.</summary>
    Public Shared Function GetPBFInfo(ByVal pPbfCode As String) As PBFInfo
        Dim info As PBFInfo = Nothing
        ContainsCode(pPbfCode, info)
        Return info
    End Function

    ''' <summary>
    ''' RetInfo is optional, so callers can test existence alone. Null is treated as empty, both
    ''' sides are trimmed, and a miss returns an empty info carrying the code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPbfCode As String, Optional ByRef RetInfo As PBFInfo = Nothing) As Boolean
        Dim code As String = If(pPbfCode, String.Empty).Trim
        RetInfo = GetPBFInfoList.FirstOrDefault(Function(i) i.PbfCode.Trim = code)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = PBFInfo.EmptyPBFInfo(code)
        Return False
    End Function

    ''' <summary>The codes, quoted for a SQL IN list, of the forms whose access group the user may use.</summary>
    Public Shared Function GetAccessibleFormTypes() As List(Of String)
        ' Keeps only forms whose DAG passes UsrMan.DAG.CanAccess. Single quotes inside a code are
        ' doubled and each code is wrapped in quotes, ready to join into an IN list.
        Dim res = (From i In GetPBFInfoList() Where UsrMan.DAG.CanAccess(i.DAG) Select "'" & i.PbfCode.Trim.Replace("'", "''") & "'").ToList
        ' With no accessible form the list holds "''", so a joined IN list is never empty and
        ' matches only an empty code.
        If res.Count = 0 Then res.Add("''")
        Return res
    End Function

    <Serializable()>
    Private Class Criteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_FORM_DESIGN WHERE DTB=@DTB ORDER BY PBF_CODE"
                ' The filter uses the entity that GetPBFInfoList recorded before the fetch.
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(PBFInfo.GetPBFInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
