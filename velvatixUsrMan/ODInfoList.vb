Imports Csla
Imports velvatix.Helper

''' <summary>
''' A user: SSINSTAL record with INS_TB 'POD', user code in INS_KEY 1-5; SUN_DATA holds the name
''' at 1-50, the role (operator group) at 107-111, the e-mail at 301-350, the employee code at
''' 351-365 and the default dashboard at 507-521.
''' </summary>
<Serializable()> _
Public Class ODInfo
    Inherits ReadOnlyBase(Of ODInfo)

    Public ReadOnly Property Code As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property RoleId As String
    Public ReadOnly Property Email As String
    Public ReadOnly Property EmplCode As String
    Public ReadOnly Property DefaultDashboard As String

    Friend Sub New(ByVal key As String, ByVal data As String)
        Code = Field(key, 1, 5)
        Name = Field(data, 1, 50)
        RoleId = Field(data, 107, 5)
        Email = Field(data, 301, 50)
        EmplCode = Field(data, 351, 15)
        DefaultDashboard = Field(data, 507, 15)
    End Sub

    Protected Overrides Function GetIdValue() As Object
        Return Code
    End Function

End Class

''' <summary>All users, read once and kept until InvalidateCache.</summary>
<Serializable()> _
Public Class ODInfoList
    Inherits ReadOnlyListBase(Of ODInfoList, ODInfo)

    Private Shared _list As ODInfoList
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetODInfoList() As ODInfoList
        SyncLock _lock
            If _list Is Nothing Then
                Dim l As New ODInfoList
                l.IsReadOnly = False
                ForEachInstal("POD", Sub(key, data) l.Add(New ODInfo(key, data)))
                l.IsReadOnly = True
                _list = l
            End If
            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Finds a user by code (trimmed, any case).</summary>
    Public Shared Function ContainsCode(ByVal code As String, ByRef info As ODInfo) As Boolean
        Dim key As String = StrUtilities.Nz(code).Trim()
        info = GetODInfoList().FirstOrDefault(Function(i) String.Equals(i.Code, key, StringComparison.OrdinalIgnoreCase))
        Return info IsNot Nothing
    End Function

    ''' <summary>The user's record; an unknown code (such as the built-in VELVATIX) gives an empty one.</summary>
    Public Shared Function GetODInfo(ByVal code As String) As ODInfo
        Dim info As ODInfo = Nothing
        If ContainsCode(code, info) Then Return info
        Return New ODInfo(StrUtilities.Nz(code).Trim(), String.Empty)
    End Function

    Public Shared Function GetName(ByVal code As String) As String
        Return GetODInfo(code).Name
    End Function

End Class
