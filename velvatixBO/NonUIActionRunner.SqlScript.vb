Imports velvatix.Helper

Partial Public Class NonUIActionRunner

    ''' <summary>
    ''' Runs the statements in column Sql of the script table (column Descriptn names them) on the
    ''' command's connection, each logged with the command; the results go to the text log.
    ''' </summary>
    Private Shared Sub RunSqlScript(ByVal info As CMDInfo, ByVal ScriptData As DataTable)
        If Not CMDInfo.CanRunScript Then
            sendmsg(SatResourceProxy.ResStr("You have no permission to run script. Please contact System Administrator"))
            Return
        End If
        If ScriptData Is Nothing Then Return
        If Not ScriptData.Columns.Contains("Sql") Then
            sendmsg(SatResourceProxy.ResStr("SQL column is not defined yet. Check your transformation template"))
            Return
        End If
        Dim hasDescriptn As Boolean = ScriptData.Columns.Contains("Descriptn")
        For Each r As DataRow In ScriptData.Rows
            Dim descriptn As String = If(hasDescriptn, StrUtilities.DNz(r("Descriptn"), String.Empty), String.Empty)
            Try
                Dim cmd As String = StrUtilities.DNz(r("Sql"), String.Empty)
                info.Log(cmd)
                Dim effectRows As Integer = SQLCommander.RunInsertUpdate(cmd, CONInfo.Get_Connection(info.DbConnection), 0)
                sendmsg(String.Format(SatResourceProxy.ResStr("{0}. Affected {1} records"), descriptn, effectRows))
            Catch ex As Exception
                sendmsg(String.Format(SatResourceProxy.ResStr("Execute '{0}' failed: {1}"), descriptn, ex.Message))
                info.Log(ex.Message)
                TextLogger.Log(ex)
            End Try
        Next
    End Sub
End Class
