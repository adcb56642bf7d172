' Stand-in for Excel's file handling: a workbook is read from and written to an xls/xlsx file through NPOI.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Friend Module WorkbookFile

        ''' <summary>Sheets (visibility), values, formulas with their cached values, comments, hyperlinks and names.</summary>
        Friend Sub Load(wb As Workbook, path As String)
            Dim book As IWorkbook
            Using fs = System.IO.File.OpenRead(path)
                book = WorkbookFactory.Create(fs)
            End Using
            For i = 0 To book.NumberOfSheets - 1
                Dim sh = book.GetSheetAt(i)
                Dim ws = wb.Worksheets.Create(sh.SheetName, i)
                ws.Visible = Not book.IsSheetHidden(i)
                For Each row As IRow In sh
                    For Each c In row.Cells
                        Dim cell = ws.GetCell(c.RowIndex + 1, c.ColumnIndex + 1, True)
                        Dim t = c.CellType
                        If t = CellType.Formula Then cell.Formula = "=" & c.CellFormula : t = c.CachedFormulaResultType
                        Select Case t
                            Case CellType.Numeric : cell.Value = If(DateUtil.IsCellDateFormatted(c), CObj(c.DateCellValue), c.NumericCellValue)
                            Case CellType.String : cell.Value = c.StringCellValue
                            Case CellType.Boolean : cell.Value = c.BooleanCellValue
                            Case CellType.Error : cell.Value = FormulaError.ForInt(c.ErrorCellValue).String
                        End Select
                        If c.Hyperlink IsNot Nothing Then ws.Links.Add(New Hyperlink(New Range(ws, cell.Row, cell.Col, cell.Row, cell.Col), c.Hyperlink.Address))
                        ws.Drop(cell)
                    Next
                Next
                For Each kv In sh.GetCellComments()
                    Dim cell = ws.GetCell(kv.Key.Row + 1, kv.Key.Column + 1, True)
                    cell.Comment = New Comment(ws, cell, kv.Value.String.String) With {.Visible = kv.Value.Visible}
                Next
            Next
            For i = 0 To book.NumberOfNames - 1
                Dim n = book.GetNameAt(i)
                If n.IsFunctionName Then Continue For
                ' Every name is resolved against the first worksheet, and only names that come out
                ' as a range are kept. Sheet-scoped names therefore become global, and names for
                ' constants or formulas are dropped, whereas Excel keeps both.
                Dim r = If(n.RefersToFormula Is Nothing, Nothing, wb.Worksheets(1).Resolve(n.RefersToFormula))
                If r IsNot Nothing Then wb.Names.Define(n.NameName, r)
            Next
            wb.ActiveSheet = wb.Worksheets(Math.Min(book.ActiveSheetIndex, book.NumberOfSheets - 1) + 1)
        End Sub

        ''' <summary>Writes xls when the file name says so, else xlsx.</summary>
        Friend Sub Save(wb As Workbook, path As String)
            Dim book As IWorkbook = If(path.EndsWith(".xls", StringComparison.OrdinalIgnoreCase), New HSSFWorkbook(), CType(New XSSFWorkbook(), IWorkbook))
            Dim helper = book.GetCreationHelper()
            Dim dateStyle = book.CreateCellStyle()
            ' Every date is saved with this one fixed format, whatever number format the cell had
            ' in Excel.
            dateStyle.DataFormat = book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm:ss")
            For Each ws As Worksheet In wb.Worksheets
                Dim sh = book.CreateSheet(ws.Name)
                If Not ws.Visible Then book.SetSheetHidden(book.GetSheetIndex(sh), SheetState.Hidden)
                Dim drawing As IDrawing = Nothing
                For Each cell In ws.Store.Values.OrderBy(Function(x) x.Row).ThenBy(Function(x) x.Col)
                    Dim c = If(sh.GetRow(cell.Row - 1), sh.CreateRow(cell.Row - 1)).CreateCell(cell.Col - 1)
                    If cell.Formula IsNot Nothing Then c.SetCellFormula(cell.Formula.Substring(1))
                    If TypeOf cell.Value Is Double Then
                        c.SetCellValue(CDbl(cell.Value))
                    ElseIf TypeOf cell.Value Is Date Then
                        c.SetCellValue(CDate(cell.Value))
                        c.CellStyle = dateStyle
                    ElseIf TypeOf cell.Value Is Boolean Then
                        c.SetCellValue(CBool(cell.Value))
                    ElseIf cell.Value IsNot Nothing Then
                        c.SetCellValue(CStr(cell.Value))
                    End If
                    If cell.Comment IsNot Nothing Then
                        If drawing Is Nothing Then drawing = sh.CreateDrawingPatriarch()
                        Dim anchor = helper.CreateClientAnchor()
                        anchor.Col1 = c.ColumnIndex : anchor.Row1 = c.RowIndex : anchor.Col2 = c.ColumnIndex + 3 : anchor.Row2 = c.RowIndex + 4
                        Dim note = drawing.CreateCellComment(anchor)
                        note.String = helper.CreateRichTextString(cell.Comment.Text())
                        note.Visible = cell.Comment.Visible
                        c.CellComment = note
                    End If
                Next
                For Each h In ws.Links
                    Dim link = helper.CreateHyperlink(If(h.Address = "", HyperlinkType.Document, HyperlinkType.Url))
                    link.Address = If(h.Address = "", "'" & ws.Name.Replace("'", "''") & "'!" & h.Range.Address(False, False), h.Address)
                    Dim row = If(sh.GetRow(h.Range.Row - 1), sh.CreateRow(h.Range.Row - 1))
                    Dim c = If(row.GetCell(h.Range.Column - 1), row.CreateCell(h.Range.Column - 1))
                    c.Hyperlink = link
                Next
            Next
            For Each n As Name In wb.Names
                Dim nn = book.CreateName()
                nn.NameName = n.Name
                nn.RefersToFormula = n.RefersTo.Substring(1)
            Next
            If wb.ActiveSheet IsNot Nothing Then book.SetActiveSheet(wb.Worksheets.List.IndexOf(wb.ActiveSheet))
            Using fs = System.IO.File.Create(path)
                book.Write(fs)
            End Using
        End Sub

    End Module

End Namespace
