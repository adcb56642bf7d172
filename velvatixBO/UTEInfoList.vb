Imports velvatix.Helper

''' <summary>The entries of the user tables (velvatix_TB_&lt;entity&gt;_&lt;code&gt;), read once per table until InvalidateCache.</summary>
Public Class UTEInfoList
    Private Shared ReadOnly _tables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub InvalidateCache()
        SyncLock _tables
            _tables.Clear()
        End SyncLock
    End Sub

    ''' <summary>A copy of the rows of the user table with this code.</summary>
    Public Shared Function GetDataTable(ByVal tbdCode As String) As DataTable
        Dim info As TBDInfo = Nothing
        If Not TBDInfoList.ContainsCode(tbdCode, info) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOSUCHITEM"), "TBD", tbdCode)
        Dim key As String = Context.velvatixContext.CurrentBECode & ":" & info.TbdCode
        SyncLock _tables
            If Not _tables.ContainsKey(key) Then _tables(key) = SQLCommander.Extract(String.Format("SELECT * FROM [dbo].[{0}]", info.MyTable), "", 0)
            Return _tables(key).Copy
        End SyncLock
    End Function
End Class
