' Extension methods that build a SqlCommand for plain SQL text with the shared database timeout,
' from either a raw SqlConnection or a ConnectionManager's open connection.
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports Csla.Data
Imports Csla
Imports System.Data

Namespace DataAccess
Friend Module DataPortalExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function CreateSQLCommand(ByVal cn As SqlClient.SqlConnection) As SqlClient.SqlCommand

        Dim resCmd As SqlClient.SqlCommand = cn.CreateCommand
        resCmd.CommandType = CommandType.Text
        ' Every command made here takes its timeout from Database.SqlTimeOut, so a change there
        ' affects all callers.
        resCmd.CommandTimeout = Database.SqlTimeOut
        Return resCmd
    End Function

    ''' <summary>The same command on the manager's connection.</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function CreateSQLCommand(ByVal cm As ConnectionManager) As SqlClient.SqlCommand
        Return cm.Connection.CreateSQLCommand
    End Function

End Module
End Namespace
