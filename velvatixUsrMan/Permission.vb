Imports velvatix.Helper.Context

''' <summary>
''' Whether the current user may do something: the permission id (e.g. "velvatix.BO.LA.J.Post",
''' any case) is granted to the user's operator group. The built-in VELVATIX account may do all.
''' </summary>
Public NotInheritable Class Permission

    Private Shared _user As String
    Private Shared _granted As HashSet(Of String)
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared Function isPermited(ByVal permission As String) As Boolean
        Dim user As String = velvatixContext.CurrentUserCode
        If user = String.Empty Then Return False
        If user = SuperUser Then Return True
        SyncLock _lock
            If _granted Is Nothing OrElse _user <> user Then
                _granted = OPInfoList.GrantedTo(RoleOf(user))
                _user = user
            End If
            Return _granted.Contains(If(permission, String.Empty).Trim())
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        SyncLock _lock
            _granted = Nothing
        End SyncLock
    End Sub

End Class

''' <summary>
''' The granted permissions: SSINSTAL records with INS_TB 'POP' whose INS_KEY is the operator group
''' in 1-5 followed by the permission id; a record grants it. Read once, kept until InvalidateCache.
''' </summary>
Public NotInheritable Class OPInfoList

    Private Shared _byGroup As Dictionary(Of String, HashSet(Of String))
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared Sub InvalidateCache()
        SyncLock _lock
            _byGroup = Nothing
        End SyncLock
    End Sub

    ''' <summary>The permission ids granted to an operator group (compared in any case).</summary>
    Friend Shared Function GrantedTo(ByVal group As String) As HashSet(Of String)
        SyncLock _lock
            If _byGroup Is Nothing Then
                Dim d As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
                ForEachInstal("POP", Sub(key, data)
                                         Dim og As String = Field(key, 1, 5)
                                         If Not d.ContainsKey(og) Then d(og) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                         d(og).Add(Field(key, 6, key.Length))
                                     End Sub)
                _byGroup = d
            End If
            Dim granted As HashSet(Of String) = Nothing
            If Not _byGroup.TryGetValue(group, granted) Then granted = New HashSet(Of String)
            Return granted
        End SyncLock
    End Function

End Class
