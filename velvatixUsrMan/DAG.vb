Imports velvatix.Helper
Imports velvatix.Helper.Context

''' <summary>
''' Data access groups: records carry a group code (DAG); the current user sees a record when its
''' group is empty or mapped to the user's operator group in velvatix_DAOG (DAG, OG). The built-in
''' VELVATIX account sees all.
''' </summary>
Public NotInheritable Class DAG

    Private Shared _user As String
    Private Shared _groups As HashSet(Of String)
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared Function CanAccess(ByVal dag As String) As Boolean
        Dim code As String = If(dag, String.Empty).Trim()
        If code = String.Empty Then Return True
        Dim user As String = velvatixContext.CurrentUserCode
        If user = String.Empty Then Return False
        If user = SuperUser Then Return True
        SyncLock _lock
            If _groups Is Nothing OrElse _user <> user Then
                Dim s As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Query("SELECT [DAG] FROM [dbo].[velvatix_DAOG] WHERE [OG] = @p0", Sub(r) s.Add(Convert.ToString(r(0)).Trim()), RoleOf(user))
                _groups = s
                _user = user
            End If
            Return _groups.Contains(code)
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        SyncLock _lock
            _groups = Nothing
        End SyncLock
    End Sub

End Class

''' <summary>The defined data access groups (velvatix_DA, column DAG), read once and kept until InvalidateCache.</summary>
Public NotInheritable Class DAInfoList

    Private Shared _codes As HashSet(Of String)
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared Sub InvalidateCache()
        SyncLock _lock
            _codes = Nothing
        End SyncLock
    End Sub

    ''' <summary>Validation rule: the property holds no group or a defined one.</summary>
    Public Shared Function ContainsDAG(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim code As String = StrUtilities.Nz(CallByName(target, e.PropertyName, CallType.Get)).Trim()
        If code = String.Empty Then Return True
        SyncLock _lock
            If _codes Is Nothing Then
                Dim s As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Query("SELECT [DAG] FROM [dbo].[velvatix_DA]", Sub(r) s.Add(Convert.ToString(r(0)).Trim()))
                _codes = s
            End If
            If _codes.Contains(code) Then Return True
        End SyncLock
        e.Description = String.Format(SatResourceProxy.ResStr("{0} is not a valid data access group"), code)
        Return False
    End Function

End Class
