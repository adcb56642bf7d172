Imports velvatix.Helper

Namespace PO

Partial Public Class POH
    Private Shared Sub CheckJoin(ByVal header As DataTable, ByVal detail As DataTable)
        TableImport.CheckJoin(header, detail, _joinCol, "PO table")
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
        TableImport.CheckJoin(header, detail, _joinCol, "PR table")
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
        TableImport.CheckJoin(header, detail, _joinCol, "Request for quotation table")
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
