Imports Csla
Imports Csla.Data
Imports velvatix.Helper.Context

''' <summary>The form actions (velvatix_FORM_DESIGN_ACTION) of the current entity, cached.</summary>
<Serializable()>
Public Class PFAInfoList
    Inherits ReadOnlyListBase(Of PFAInfoList, PFAInfo)

    ''' <summary>
    ''' Holds one list for the whole process, shared by every caller. GetPFAInfoList rebuilds it
    ''' when it is Nothing or when the current entity code differs from _DTB.
    ''' </summary>
    Private Shared _list As PFAInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared ReadOnly _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetPFAInfoList() As PFAInfoList
        SyncLock _lockObj
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                ' Set before the fetch because DataPortal_Fetch queries with _DTB. Switching the
                ' context from entity A to B reloads the list for B.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of PFAInfoList)(New Criteria)
            End If
            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        ' Clears the cache without taking _lockObj, so the next GetPFAInfoList call reloads it.
        _list = Nothing
    End Sub

    Public Shared Function GetPFAInfoListByFormId(ByVal pPbfCode As String) As List(Of PFAInfo)
        ' A Nothing code becomes empty. Both sides are trimmed, so " F1 " matches a stored "F1  ".
        Dim code As String = If(pPbfCode, String.Empty).Trim
        Return GetPFAInfoList.Where(Function(i) i.PbfCode.Trim = code).ToList
    End Function

    Public Shared Function ContainsCode(ByVal pPbfCode As String, ByVal pActionCode As String, Optional ByRef RetInfo As PFAInfo = Nothing) As Boolean
        Return ContainsID(String.Format("{0}:{1}", If(pPbfCode, String.Empty).Trim, If(pActionCode, String.Empty).Trim), RetInfo)
    End Function

    ''' <summary>id is "form:action", as PFAInfo gives it.</summary>
    Public Shared Function ContainsID(ByVal id As String, Optional ByRef RetInfo As PFAInfo = Nothing) As Boolean
        RetInfo = GetPFAInfoList.FirstOrDefault(Function(i) i.CompareTo(id) = 0)
        If RetInfo IsNot Nothing Then Return True
        ' The appended colon guarantees at least two parts: "F1" becomes "F1:", giving "F1" and
        ' "", and Nothing gives two empty parts. A miss therefore still hands back a non-Nothing
        ' empty info.
        Dim parts = (If(id, String.Empty) & ":").Split(":"c)
        RetInfo = PFAInfo.EmptyPFAInfo(parts(0).Trim, parts(1).Trim)
        Return False
    End Function

    <Serializable()>
    Private Class Criteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Add is refused while the list is read-only, so the list is opened for loading and closed
        ' again at the end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The ORDER BY makes GetPFAInfoListByFormId return actions sorted by action code.
                cm.CommandText = "SELECT * FROM velvatix_FORM_DESIGN_ACTION WHERE DTB=@DTB ORDER BY PBF_CODE, ACTION_CODE"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(PFAInfo.GetPFAInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
