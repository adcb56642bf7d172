Imports Csla

''' <summary>A user record (SSINSTAL 'POD', see ODInfo), read afresh from the database.</summary>
<Serializable()> _
Public Class OD
    Inherits BusinessBase(Of OD)

    Private _code As String = String.Empty
    Private _roleId As String = String.Empty

    Public ReadOnly Property RoleId() As String
        Get
            Return _roleId
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    Private Sub New()
    End Sub

    ''' <summary>The user's record; an unknown code gives one with an empty role.</summary>
    Public Shared Function GetOD(ByVal code As String) As OD
        Return DataPortal.Fetch(Of OD)(New Criteria(code))
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        _code = criteria.Code
        Query("SELECT [SUN_DATA] FROM [dbo].[SSINSTAL] WHERE [INS_TB] = 'POD' AND SUBSTRING([INS_KEY],1,5) = @p0",
              Sub(r) _roleId = Field(Convert.ToString(r(0)), 107, 5), _code)
    End Sub

    <Serializable()> _
    Private Class Criteria
        Public ReadOnly Code As String
        Public Sub New(ByVal code As String)
            Me.Code = If(code, String.Empty).Trim()
        End Sub
    End Class

End Class

''' <summary>An operator group (role) record (SSINSTAL 'POG', see OGInfo).</summary>
<Serializable()> _
Public Class OG
    Inherits BusinessBase(Of OG)

    Private _code As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    Private Sub New()
    End Sub

End Class
