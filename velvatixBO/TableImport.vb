Imports velvatix.Helper

''' <summary>Header and detail tables imported together (orders, requisitions, appraisals, sales and work orders ...).</summary>
Friend Module TableImport

    ''' <summary>Both tables must exist and carry the column that joins details to their header.</summary>
    Friend Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable, ByVal joinCol As String, ByVal what As String)
        If header Is Nothing OrElse detail Is Nothing OrElse Not header.Columns.Contains(joinCol) OrElse Not detail.Columns.Contains(joinCol) Then
            ExceptionThower.BusinessRuleStop("Importing to {0} requires that both header and detail table have a joint column named: {1}", what, joinCol)
        End If
    End Sub

    ''' <summary>The detail rows whose join column holds pJoin.</summary>
    Friend Function DetailRows(ByVal detail As DataTable, ByVal joinCol As String, ByVal pJoin As String) As IEnumerable(Of DataRow)
        Return detail.Rows.Cast(Of DataRow).Where(Function(r) StrUtilities.DNz(r(joinCol), String.Empty).Trim = pJoin)
    End Function

    ''' <summary>
    ''' Every column named like a writable public property of the target sets that property
    ''' (converted to its type); the skipped columns, other columns and empty cells are left out.
    ''' </summary>
    Friend Sub MapRow(ByVal row As DataRow, ByVal target As Object, ParamArray skip() As String)
        For Each col As DataColumn In row.Table.Columns
            If skip.Contains(col.ColumnName, StringComparer.OrdinalIgnoreCase) OrElse Convert.IsDBNull(row(col)) Then Continue For
            Dim p = target.GetType.GetProperty(col.ColumnName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
            If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters.Length > 0 Then Continue For
            Csla.Data.DataMapper.SetPropertyValue(target, p.Name, row(col))
        Next
    End Sub

End Module
