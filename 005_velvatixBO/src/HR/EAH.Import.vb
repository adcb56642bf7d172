Imports velvatix.Helper

Namespace HR

Partial Public Class EAH

    ''' <summary>Both tables must exist and carry the join column (AppraisalNo).</summary>
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        If header Is Nothing OrElse detail Is Nothing OrElse Not header.Columns.Contains(_joinCol) OrElse Not detail.Columns.Contains(_joinCol) Then
            ExceptionThower.BusinessRuleStop("Importing to Appraisal table requires that both header and detail table have a joint column named: {0}", _joinCol)
        End If
    End Sub

    ''' <summary>
    ''' The detail rows whose join column holds pJoin become new lines of this appraisal, numbered
    ''' 0, -1, -2... like lines built from a sample; their columns are read by property name.
    ''' </summary>
    Friend Sub ImportDetailTable(ByVal detail As DataTable, ByVal pJoin As String)
        For Each row As DataRow In detail.Rows
            If StrUtilities.DNz(row(_joinCol), String.Empty).Trim <> pJoin Then Continue For
            Dim line As EAD = EAD.NewEAD(CStr(-Lines.Count))
            HRImport.MapRow(row, line, _joinCol)
            Lines.Add(line)
        Next
    End Sub

End Class

End Namespace
