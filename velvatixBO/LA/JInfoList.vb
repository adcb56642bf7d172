Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.SQLBuilder

Namespace LA
''' <summary>One held journal: its number and the operator who holds it (HOLD_OP_ID).</summary>
<Serializable()> _
Public Class JInfo
    Private _jrnalNo As Integer
    Private _description As String = String.Empty

    Public ReadOnly Property JrnalNo() As Integer
        Get
            Return _jrnalNo
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Friend Sub New(ByVal row As DataRow)
        _jrnalNo = CInt(row("JRNAL_NO"))
        _description = StrUtilities.DNz(row("HOLD_OP_ID"), String.Empty).Trim
    End Sub
End Class

''' <summary>Journal list of the hold ledger of the current business entity (one row per journal,
''' as QDFactory.Ledger.JInfoList selects it), cached until InvalidateCache is called.</summary>
Public NotInheritable Class JInfoTable
    Private Shared _table As DataTable
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Friend Shared Function GetJInfoTable() As DataTable
        If _table Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            Dim sql As String = QDFactory.Ledger.JInfoList(False).Replace("{XXX}", _DTB).Replace("{LLL}", "H")
            _table = SQLCommander.Extract(sql, "", 0)
        End If
        Return _table
    End Function

    Public Shared Sub InvalidateCache()
        _table = Nothing
    End Sub
End Class

''' <summary>Held journals and the locks the operators keep on ledger lines.</summary>
Public NotInheritable Class JInfoList
    Private Sub New()
    End Sub

    Public Shared Function GetJInfoList() As List(Of JInfo)
        Return (From r As DataRow In JInfoTable.GetJInfoTable.Rows Select New JInfo(r)).ToList
    End Function

    ''' <summary>Releases every line of the current ledger the user holds in use or in
    ''' allocation.</summary>
    Public Shared Sub UnlockTransForUser(ByVal UserID As String)
        HPInfoList.UnlockTransForUser(UserID)
    End Sub
End Class
End Namespace
