Imports FlexCel.XlsAdapter
Imports velvatix.Helper

Partial Public Class ExcelReader

    ''' <summary>
    ''' The cells of a rectangle as a table: the first row gives the column names (a blank or
    ''' repeated one gets the next free name), each further row one record; formula cells give
    ''' their results, recalculated first when _burnDownFormula is set.
    ''' </summary>
    Public Function ReadExcelRange(ByVal sheetIdx As Integer, ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, Optional ByVal tableName As String = "") As DataTable
        If _burnDownFormula Then _xls.Recalc(True)
        Dim dt As New DataTable(tableName)
        For col As Integer = left To right
            dt.Columns.Add(NextColName(StrUtilities.DNz(ReadCell(sheetIdx, col, top, String.Empty), "Column").Trim, dt))
        Next
        For row As Integer = top + 1 To bottom
            Dim values(right - left) As Object
            For col As Integer = left To right
                values(col - left) = ReadCell(sheetIdx, col, row, String.Empty)
            Next
            dt.Rows.Add(values)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The values of the field map (names d__, f__, fn__, fd__ ... of the data group, or of all
    ''' groups) as a table, one column per field. The driver fields (d__) give the number of rows:
    ''' as many as their first run of filled cells; without drivers the tallest field does, and
    ''' rows with no value are left out.
    ''' </summary>
    Public Function ReadMappingRanges(ByVal pDataGroup As String) As DataTable
        Dim all As List(Of FieldReader) = GetMapFields(pDataGroup)
        Dim fields = all.Where(Function(f) Not f._isIgnoreField).ToList
        Dim dt As DataTable = BuildEmptyTable(fields)
        Dim drivers = all.Where(Function(f) f.IsDriverField).ToList
        Dim rowCount As Integer = 0
        If drivers.Count > 0 Then
            For Each d In drivers
                Dim n As Integer = 0
                While n < d.Height AndAlso Not String.IsNullOrEmpty(d.ReadOffset(n, 0))
                    n += 1
                End While
                rowCount = Math.Max(rowCount, n)
            Next
        ElseIf fields.Count > 0 Then
            rowCount = fields.Max(Function(f) f.Height)
        End If
        For i As Integer = 0 To rowCount - 1
            Dim row As DataRow = dt.NewRow
            Dim filled As Boolean = False
            For Each f In fields
                Dim s As String = f.ReadOffset(i, 0)
                If String.IsNullOrEmpty(s) Then Continue For
                Dim col As DataColumn = dt.Columns(f.MapToField.Leaf)
                Try
                    If col.DataType Is GetType(Decimal) Then
                        row(col) = s.ToDecimal
                    ElseIf col.DataType Is GetType(Date) Then
                        row(col) = SmartDate.StringToDate(s)
                    Else
                        row(col) = s
                    End If
                Catch ex As Exception
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Row {0}: value '{1}' does not fit field {2}"), i + 1, s, f.MapToField)
                End Try
                filled = True
            Next
            If filled OrElse drivers.Count > 0 Then dt.Rows.Add(row)
        Next
        Return dt
    End Function
End Class
