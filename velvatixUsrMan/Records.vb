Imports System.Data.SqlClient
Imports velvatix.Helper

''' <summary>
''' Reads the user-management records: SSINSTAL rows of one table code (users POD, groups POG,
''' permissions POP) whose fields sit at fixed 1-based offsets of SUN_DATA, and the data-access
''' tables velvatix_DA / velvatix_DAOG.
''' </summary>
Friend Module Records

    ''' <summary>The built-in administrator account: its user id is granted every permission and data-access group.</summary>
    Friend Const SuperUser As String = "VELVATIX"

    ''' <summary>Runs a query on LanletecConnection, its arguments passed as @p0, @p1, ...; read gets each row.</summary>
    Friend Sub Query(sql As String, read As Action(Of IDataRecord), ParamArray args() As Object)
        Using cn As New SqlConnection(Database.LanletecConnection), cm As SqlCommand = cn.CreateCommand
            cn.Open()
            cm.CommandText = sql
            For i As Integer = 0 To args.Length - 1
                cm.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Using dr As SqlDataReader = cm.ExecuteReader()
                While dr.Read()
                    read(dr)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Every SSINSTAL record of table code tb as (INS_KEY, SUN_DATA).</summary>
    Friend Sub ForEachInstal(tb As String, read As Action(Of String, String))
        Query("SELECT [INS_KEY], [SUN_DATA] FROM [dbo].[SSINSTAL] WHERE [INS_TB] = @p0",
              Sub(r) read(Convert.ToString(r(0)), Convert.ToString(r(1))), tb)
    End Sub

    ''' <summary>The trimmed field at 1-based position start of a packed record ("" past its end).</summary>
    Friend Function Field(data As String, start As Integer, length As Integer) As String
        If data Is Nothing OrElse data.Length < start Then Return String.Empty
        Return data.Substring(start - 1, Math.Min(length, data.Length - start + 1)).Trim()
    End Function

    ''' <summary>The role (operator group) of the user, "" for an unknown user or the super-user.</summary>
    Friend Function RoleOf(user As String) As String
        Return ODInfoList.GetODInfo(user).RoleId
    End Function

End Module
