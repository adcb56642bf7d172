Imports System.Data.SqlClient
Imports velvatix.Helper

Partial Public Class TBDInfo

    ''' <summary>Stops the import, listing every failing row, when a value breaks its column's
    ''' pattern or lookup (only columns present in the data are checked).</summary>
    Private Sub CheckData(ByVal data As DataTable)
        If data Is Nothing Then Exit Sub
        Dim msg As String = String.Empty
        Dim cols = MyColumnValidators().Where(Function(c) data.Columns.Contains(c.ColName)).ToList
        For i As Integer = 0 To data.Rows.Count - 1
            For Each col In cols
                col.Validate(data.Rows(i), msg, i)
            Next
        Next
        If Not String.IsNullOrEmpty(msg) Then ExceptionThower.BusinessRuleStop(msg)
    End Sub

    ''' <summary>
    ''' Writes the rows into the entity's table through its procedure (insert-update, insert only
    ''' or update only, as the mode allows); stored values stay for columns the data lacks.
    ''' Returns the number of rows written.
    ''' </summary>
    Private Function ReadDataTable(ByVal data As DataTable) As Integer
        If data Is Nothing OrElse data.Rows.Count = 0 Then Return 0
        If Not _insert AndAlso Not _update Then Return 0
        Dim sourceCols As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In data.Columns
            sourceCols(c.ColumnName) = c.Ordinal
            If Not sourceCols.ContainsKey(c.ColumnName.PascalConv) Then sourceCols(c.ColumnName.PascalConv) = c.Ordinal
        Next
        Dim target As DataTable = SQLCommander.Extract(String.Format("SELECT * FROM [dbo].[{0}] WHERE 1 = 0", MyTable), "", 0)
        For Each row As DataRow In data.Rows
            InsertUpdateRow(row, sourceCols, target)
        Next
        Dim sp As String = If(_insert AndAlso _update, MySP_InsertUpdate(), If(_insert, MySP_Insert(), MySP_Update()))
        If Not DBO.SPExists(sp) Then CreateSP()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            For Each row As DataRow In target.Rows
                Using cm As SqlCommand = cn.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = sp
                    For Each c As DataColumn In target.Columns
                        cm.Parameters.AddWithValue("@" & c.ColumnName, row(c))
                    Next
                    cm.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return target.Rows.Count
    End Function
End Class
