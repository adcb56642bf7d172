Imports System.Data.SqlClient
Imports velvatix.Helper

Partial Public Class INSTALRepository

    ''' <summary>SSINSTAL has no lookup column: the value is saved and the lookup is not kept.</summary>
    Public Sub SaveToRepositoryWithLookup(ByVal key As String, ByVal value As String, Optional ByVal Encrypt As Boolean = False, Optional ByVal Lookup As String = "") Implements IRepository.SaveToRepositoryWithLookup
        ' Encrypt is forwarded as given, so the row written is the one SaveToRepository would
        ' write for this key and value.
        SaveToRepository(key, value, Encrypt)
    End Sub

    Public Function ReadLookup(ByVal key As String) As String Implements IRepository.ReadLookup
        ' Returns empty for every key, so a caller cannot use it to tell whether the key exists.
        Return String.Empty
    End Function

    Public Sub DeleteItem(ByVal key As String) Implements IRepository.DeleteItem
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateCommand
                ' Rows are matched on _TBL as well as the key, so the same key under another table
                ' value is left untouched; when no row matches, nothing is deleted and no error is
                ' raised.
                cm.CommandText = "DELETE FROM [dbo].[SSINSTAL] WHERE [INS_TB] = @tb AND [INS_KEY] = @key"
                cm.Parameters.AddWithValue("@tb", _TBL)
                cm.Parameters.AddWithValue("@key", If(key, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
