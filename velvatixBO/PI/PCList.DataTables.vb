Namespace PI

Partial Public Class PCList

    ''' <summary>
    ''' Takes counted quantities from a table: each row names its line by a LineNo column, or by
    ''' ItemCode and LocationCode, and gives the count in CheckedQty. Rows matching no line are skipped.
    ''' </summary>
    Public Sub ReadDataTable(ByVal dt As System.Data.DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("CheckedQty") Then Exit Sub
        Dim byLine As Boolean = dt.Columns.Contains("LineNo")
        For Each row As System.Data.DataRow In dt.Rows
            Dim line As PC = Nothing
            If byLine Then
                Dim no As String = Nz(row("LineNo"), String.Empty).Trim
                line = Me.FirstOrDefault(Function(p) p.LineNo = no)
            ElseIf dt.Columns.Contains("ItemCode") AndAlso dt.Columns.Contains("LocationCode") Then
                Dim item As String = Nz(row("ItemCode"), String.Empty).Trim
                Dim loc As String = Nz(row("LocationCode"), String.Empty).Trim
                line = Me.FirstOrDefault(Function(p) p.ItemCode = item AndAlso p.LocationCode = loc)
            End If
            If line IsNot Nothing Then line.CheckedQty = Nz(row("CheckedQty"), String.Empty).Trim
        Next
    End Sub

End Class

''' <summary>Builds count lines from the book balances extracted for a count header (PCH.GetDataTable).</summary>
Public Module PCTablesExtensions

    ''' <summary>
    ''' One line per row: LOCATION, ITEM_CODE, UNIT_STOCK and BIN_NAME, with the book quantity QTY
    ''' and the standard, latest and average values STD, LAT and AVE as the original figures.
    ''' </summary>
    Public Function Build_PCs(ByVal dt As System.Data.DataTable) As List(Of PC)
        Dim result As New List(Of PC)
        If dt Is Nothing Then Return result
        For Each row As System.Data.DataRow In dt.Rows
            Dim line As PC = PC.NewPC(0)
            line._locationCode = Cell(row, "LOCATION")
            line._itemCode = Cell(row, "ITEM_CODE")
            line._unitOfStock = Cell(row, "UNIT_STOCK")
            line._originalQty = Num(row, "QTY")
            line._originalValue1 = Num(row, "STD")
            line._originalValue2 = Num(row, "LAT")
            line._originalValue3 = Num(row, "AVE")
            If row.Table.Columns.Contains("BIN_NAME") Then line.BinName = Cell(row, "BIN_NAME")
            result.Add(line)
        Next
        Return result
    End Function

    Private Function Cell(ByVal row As System.Data.DataRow, ByVal col As String) As String
        If Not row.Table.Columns.Contains(col) Then Return String.Empty
        Return Nz(row(col), String.Empty).Trim
    End Function

    Private Function Num(ByVal row As System.Data.DataRow, ByVal col As String) As Decimal
        If Not row.Table.Columns.Contains(col) OrElse IsDBNull(row(col)) Then Return 0
        Return CDec(row(col))
    End Function

End Module

End Namespace
