Imports velvatix.Helper

Namespace PO

''' <summary>Header and detail tables imported together (orders, requisitions, requests for quotation).</summary>
Friend Module POImport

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
    ''' (converted to its type); the join column, other columns and empty cells are skipped.
    ''' </summary>
    Friend Sub MapRow(ByVal row As DataRow, ByVal target As Object, ByVal joinCol As String)
        For Each col As DataColumn In row.Table.Columns
            If col.ColumnName.Equals(joinCol, StringComparison.OrdinalIgnoreCase) OrElse Convert.IsDBNull(row(col)) Then Continue For
            Dim p = target.GetType.GetProperty(col.ColumnName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
            If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters.Length > 0 Then Continue For
            Csla.Data.DataMapper.SetPropertyValue(target, p.Name, row(col))
        Next
    End Sub

End Module

Partial Public Class POH
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        POImport.CheckJoin(header, detail, _joinCol, "PO table")
    End Sub

    ''' <summary>Each matching detail row becomes a new order line (numbered and set up as entered lines are).</summary>
    Friend Sub ImportDetailTable(ByVal detail As DataTable, ByVal pJoin As String)
        For Each row In DetailRows(detail, _joinCol, pJoin)
            MapRow(row, Lines.AddNew(), _joinCol)
        Next
    End Sub
End Class

Partial Public Class PRH
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        POImport.CheckJoin(header, detail, _joinCol, "PR table")
    End Sub

    ''' <summary>Each matching detail row becomes a new requisition line, numbered when it is saved.</summary>
    Friend Sub ImportDetailTable(ByVal detail As DataTable, ByVal pJoin As String)
        For Each row In DetailRows(detail, _joinCol, pJoin)
            Dim line As PRD = PRD.NewPRD(0)
            MapRow(row, line, _joinCol)
            line.UpdateChildPrNoBeforeImporting(pJoin)
            Lines.Add(line)
        Next
    End Sub
End Class

Partial Public Class RQH
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        POImport.CheckJoin(header, detail, _joinCol, "Request for quotation table")
    End Sub

    ''' <summary>Each matching detail row becomes a new quotation line, numbered when it is saved.</summary>
    Friend Sub ImportDetailTable(ByVal detail As DataTable, ByVal pJoin As String)
        For Each row In DetailRows(detail, _joinCol, pJoin)
            Dim line As RQD = RQD.NewRQD(0)
            MapRow(row, line, _joinCol)
            line.UpdateChildPrNoBeforeImporting(pJoin)
            Lines.Add(line)
        Next
    End Sub
End Class

End Namespace
