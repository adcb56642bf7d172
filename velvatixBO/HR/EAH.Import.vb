Imports velvatix.Helper

Namespace HR

Partial Public Class EAH

    ''' <summary>Both tables must exist and carry the join column (AppraisalNo).</summary>
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        TableImport.CheckJoin(header, detail, _joinCol, "Appraisal table")
    End Sub

    ''' <summary>
    ''' The detail rows whose join column holds pJoin become new lines of this appraisal, numbered
    ''' 0, -1, -2... like lines built from a sample; their columns are read by property name.
    ''' </summary>
    Friend Sub ImportDetailTable(ByVal detail As DataTable, ByVal pJoin As String)
        For Each row In TableImport.DetailRows(detail, _joinCol, pJoin)
            Dim line As EAD = EAD.NewEAD(CStr(-Lines.Count))
            TableImport.MapRow(row, line, _joinCol)
            Lines.Add(line)
        Next
    End Sub

End Class

End Namespace
