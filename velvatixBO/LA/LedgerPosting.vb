Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>
''' Ledger lines are first written to the user's own staging tables (velvatix_TEMPLDG{user} and
''' its _EXT, through the velvatix_TEMPLDG{user}_Insert procedures) and then moved in one step
''' into the ledger tables SA{ledger, "A" read as "L"}FLDG{entity} and _EXT.
''' </summary>
Public Module LedgerPosting

    Private Function StagingTable() As String
        Return "velvatix_TEMPLDG" & velvatixContext.CurrentUserCode
    End Function

    Private Function Quoted(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>Installs the user's staging tables when they are missing and empties them, so a
    ''' posting starts from nothing left over by an earlier failed one.</summary>
    Public Sub CheckTemporaryTable()
        If Not DBO.TableExists(StagingTable) OrElse Not DBO.TableExists(StagingTable() & "_EXT") Then
            DBO.Install_Entity_DBOs_If_Needed(velvatixContext.CurrentBECode)
        End If
        SQLCommander.RunInsertUpdate(String.Format("DELETE FROM {0}" & vbNewLine & "DELETE FROM {1}", _
                                                   Quoted(StagingTable), Quoted(StagingTable() & "_EXT")), "", 0)
    End Sub

    ''' <summary>Appends the staged lines to the ledger and empties the staging tables.</summary>
    Public Sub CommitInsert(ByVal DTB As String, ByVal LDG As String, ByVal cn As SqlConnection)
        Commit(DTB, LDG, cn, False)
    End Sub

    ''' <summary>Writes the staged lines over the ledger lines with the same journal number and
    ''' line number, adds the others, and empties the staging tables.</summary>
    Public Sub CommitInsertUpdate(ByVal DTB As String, ByVal LDG As String, ByVal cn As SqlConnection)
        Commit(DTB, LDG, cn, True)
    End Sub

    Private Sub Commit(ByVal DTB As String, ByVal LDG As String, ByVal cn As SqlConnection, ByVal replaceExisting As Boolean)
        Dim ledgerTable As String = "SA" & If(LDG, String.Empty).Replace("A", "L") & "FLDG" & DTB
        Dim script As New Text.StringBuilder
        For Each suffix As String In {"", "_EXT"}
            Dim target As String = Quoted(ledgerTable & suffix), staged As String = Quoted(StagingTable() & suffix)
            If replaceExisting Then
                script.AppendFormat("DELETE FROM {0} WHERE EXISTS (SELECT 1 FROM {1} IU WHERE IU.JRNAL_NO = {0}.JRNAL_NO AND IU.JRNAL_LINE = {0}.JRNAL_LINE)", target, staged).AppendLine()
            End If
            script.AppendFormat("INSERT INTO {0} SELECT * FROM {1}", target, staged).AppendLine()
            script.AppendFormat("DELETE FROM {0}", staged).AppendLine()
        Next
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = script.ToString
            cm.ExecuteNonQuery()
        End Using
    End Sub
End Module
End Namespace
