Imports velvatix.Helper

Namespace HR

    ''' <summary>Fills business objects from the rows of an imported table.</summary>
    Friend Module HRImport

        ''' <summary>
        ''' Every column named like a writable public property of the target sets that property
        ''' (converted to its type); other columns and empty cells are skipped.
        ''' </summary>
        Friend Sub MapRow(ByVal row As DataRow, ByVal target As Object, ParamArray skip() As String)
            For Each col As DataColumn In row.Table.Columns
                If skip.Contains(col.ColumnName) OrElse Convert.IsDBNull(row(col)) Then Continue For
                Dim p = target.GetType.GetProperty(col.ColumnName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
                If p Is Nothing OrElse Not p.CanWrite Then Continue For
                Csla.Data.DataMapper.SetPropertyValue(target, p.Name, row(col))
            Next
        End Sub

    End Module

End Namespace
