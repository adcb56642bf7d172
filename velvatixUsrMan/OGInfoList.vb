Imports Csla
Imports velvatix.Helper

''' <summary>
''' An operator group (role): SSINSTAL record with INS_TB 'POG', group code in INS_KEY 1-5; SUN_DATA
''' holds the name at 1-50, the default business entity at 51-53, and "Y" at 54 / 55 when the group
''' may post into closed periods / closed dates.
''' </summary>
<Serializable()> _
Public Class OGInfo
    Inherits ReadOnlyBase(Of OGInfo)

    Friend ReadOnly Property Code As String
    Public ReadOnly Property DefaultEntity As String
    Public ReadOnly Property OverrideClosingPeriod As Boolean
    Public ReadOnly Property OverrideClosingDate As Boolean

    Friend Sub New(ByVal key As String, ByVal data As String)
        Code = Field(key, 1, 5)
        DefaultEntity = Field(data, 51, 3)
        OverrideClosingPeriod = Field(data, 54, 1).Equals("Y", StringComparison.OrdinalIgnoreCase)
        OverrideClosingDate = Field(data, 55, 1).Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Sub

    Protected Overrides Function GetIdValue() As Object
        Return Code
    End Function

End Class

''' <summary>All operator groups, read once and kept until InvalidateCache.</summary>
<Serializable()> _
Public Class OGInfoList
    Inherits ReadOnlyListBase(Of OGInfoList, OGInfo)

    Private Shared _list As OGInfoList
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Private Shared Function GetOGInfoList() As OGInfoList
        SyncLock _lock
            If _list Is Nothing Then
                Dim l As New OGInfoList
                l.IsReadOnly = False
                ForEachInstal("POG", Sub(key, data) l.Add(New OGInfo(key, data)))
                l.IsReadOnly = True
                _list = l
            End If
            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal code As String, ByRef info As OGInfo) As Boolean
        Dim key As String = StrUtilities.Nz(code).Trim()
        info = GetOGInfoList().FirstOrDefault(Function(i) String.Equals(i.Code, key, StringComparison.OrdinalIgnoreCase))
        Return info IsNot Nothing
    End Function

    ''' <summary>The group's record; an unknown or empty code gives one that overrides nothing.</summary>
    Public Shared Function GetOGInfo(ByVal code As String) As OGInfo
        Dim info As OGInfo = Nothing
        If ContainsCode(code, info) Then Return info
        Return New OGInfo(StrUtilities.Nz(code).Trim(), String.Empty)
    End Function

End Class
