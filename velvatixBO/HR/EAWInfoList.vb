Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace HR

    Partial Public Class EAWInfo
        ''' <summary>The email of the assigned employee, looked up in the cached employee list.</summary>
        Public ReadOnly Property Email() As String
            Get
                ' Nothing is stored on this object; each read of Email calls GetEmpInfo again.
                Return GetEmpInfo().Email
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Read-only list of employee-at-location assignments (velvatix_HR_EMP_AT_WLO) of the current
    ''' business entity, cached and reloaded when the entity changes; lists by employee or location
    ''' are taken from the cache.
    ''' </summary>
    <Serializable()> _
    Public Class EAWInfoList
        Inherits ReadOnlyListBase(Of EAWInfoList, EAWInfo)

        ''' <summary>
        ''' Shared cache of all assignments for the entity code in _DTB; the by-employee and
        ''' by-location lists are carved out of it.
        ''' </summary>
        Private Shared _list As EAWInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetEAWInfoList() As EAWInfoList
            ' Reload when nothing is cached or the current entity differs from _DTB; _DTB is set
            ' before the fetch because the query reads it.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of EAWInfoList)(New FilterCriteria)
                End SyncLock
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            ' Clears the cache, so the next lookup reads the database again.
            _list = Nothing
        End Sub

        ''' <summary>A new list holding the cached rows that match.</summary>
        Private Shared Function Filtered(ByVal match As Func(Of EAWInfo, Boolean)) As EAWInfoList
            ' The result is a separate list that shares the cached EAWInfo objects, and the cache
            ' itself is left unchanged.
            Dim result As New EAWInfoList
            result.RaiseListChangedEvents = False
            ' The new list is unlocked for Add with events off, then locked again before it is
            ' returned.
            result.IsReadOnly = False
            For Each info As EAWInfo In GetEAWInfoList()
                If match(info) Then result.Add(info)
            Next
            result.IsReadOnly = True
            result.RaiseListChangedEvents = True
            Return result
        End Function

        Public Shared Function GetEAWInfoListByEMP(ByVal pEmplCode As String) As EAWInfoList
            ' For example, with cached rows for employees E1, E2 and E1, the call for 'E1' returns
            ' a two-row list in LINE_ID order.
            Return Filtered(Function(i) i.EmplCode = pEmplCode)
        End Function

        Public Shared Function GetEAWInfoListByWLO(ByVal pWloId As String) As EAWInfoList
            Return Filtered(Function(i) i.WloId = pWloId)
        End Function

        ''' <summary>The first assignment of the employee to the location, or an empty one.</summary>
        Public Shared Function GetEAWInfo(ByVal pEmplCode As String, ByVal pWloId As String) As EAWInfo
            For Each info As EAWInfo In GetEAWInfoList()
                ' Both codes must match, and when several rows match, the one with the lowest
                ' LINE_ID is returned.
                If info.EmplCode = pEmplCode AndAlso info.WloId = pWloId Then Return info
            Next
            ' The empty fallback carries LineId 0, which ContainsCombination reads as not found.
            Return EAWInfo.EmptyEAWInfo(0)
        End Function

        Public Shared Function ContainsCombination(ByVal pEmplCode As String, ByVal pWloId As String) As Boolean
            Return GetEAWInfo(pEmplCode, pWloId).LineId <> 0
        End Function

        Public Shared Function ContainsCode(ByVal pLineId As Integer, Optional ByRef RetInfo As EAWInfo = Nothing) As Boolean
            ' RetInfo is preset to an empty row holding pLineId and is only overwritten by a
            ' match, so a miss still leaves a usable object.
            RetInfo = EAWInfo.EmptyEAWInfo(pLineId)
            For Each info As EAWInfo In GetEAWInfoList()
                If info.LineId = pLineId Then
                    RetInfo = info
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Distinct, non-empty emails of the employees in this list.</summary>
        Public Function GetMyMailinglist() As List(Of String)
            ' Works on this instance, such as a list from GetEAWInfoListByWLO; employees assigned
            ' more than once, or sharing an email, give one entry, and Nothing or empty emails are
            ' dropped.
            Return (From i In Me Let m = i.Email Where Not String.IsNullOrEmpty(m) Select m).Distinct.ToList
        End Function

        ''' <summary>Distinct, non-empty cell phone numbers of the employees in this list.</summary>
        Public Function GetMyMobileNoList() As List(Of String)
            ' Works the same way as the mailing list but on CellPhone, calling GetEmpInfo once per
            ' row.
            Return (From i In Me Let m = i.GetEmpInfo.CellPhone Where Not String.IsNullOrEmpty(m) Select m).Distinct.ToList
        End Function

        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Change events are off and the list is writable only while the rows are added.
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    ' Rows are ordered by LINE_ID, which is the order every lookup and filtered
                    ' list above sees.
                    cm.CommandText = "SELECT * FROM velvatix_HR_EMP_AT_WLO WHERE DTB=@DTB ORDER BY LINE_ID"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Add(EAWInfo.GetEAWInfo(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
