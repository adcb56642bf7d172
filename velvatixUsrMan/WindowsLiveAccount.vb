''' <summary>A signed-in Windows Live account: its address and display name.</summary>
<Serializable()> _
Public Class WindowsLiveAccount

    Public name As String
    Private ReadOnly _account As String

    Public Sub New(ByVal account As String, ByVal name As String)
        _account = account
        Me.name = name
    End Sub

    Public Function GetAccount() As String
        Return _account
    End Function

End Class
