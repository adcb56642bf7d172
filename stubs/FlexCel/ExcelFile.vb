' Stand-in for FlexCel (TMS, not served here): ExcelFile / XlsFile, the workbook API, handing .xls and .xlsx on to NPOI.
Imports System.IO
Imports System.Text.RegularExpressions
Imports NPOI.SS.Formula
Imports NPOI.SS.Formula.PTG
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Namespace FlexCel.Core

    ''' <summary>A workbook. Sheets, rows and columns count from 1 (NPOI counts from 0).</summary>
    Public MustInherit Class ExcelFile
        Private _wb As IWorkbook
        Private _ev As IFormulaEvaluator
        Private _active As Integer = 1
        Private _fmt As TFileFormats = TFileFormats.Xlsx
        ' Changed since opened or last recalculated.
        Private _dirty As Boolean
        Private ReadOnly _dateStyles As New Dictionary(Of Short, ICellStyle)

        Public Property AllowOverwritingFiles As Boolean
        Public Property ActiveFileName As String = ""

        Protected Sub New(allowOverwriting As Boolean)
            AllowOverwritingFiles = allowOverwriting
        End Sub

        ' The workbook; a new one with one empty sheet when nothing was opened.
        Friend ReadOnly Property Wb As IWorkbook
            Get
                If _wb Is Nothing Then
                    Dim w As New XSSFWorkbook()
                    w.CreateSheet("Sheet1")
                    SetWorkbook(w, TFileFormats.Xlsx)
                End If
                Return _wb
            End Get
        End Property

        Private Sub SetWorkbook(w As IWorkbook, fmt As TFileFormats)
            w.AddToolPack(New UdfLookup(Me))
            _wb = w : _fmt = fmt : _ev = Nothing : _dateStyles.Clear() : _dirty = False
            _active = w.ActiveSheetIndex + 1
        End Sub

        Friend ReadOnly Property Evaluator As IFormulaEvaluator
            Get
                If _ev Is Nothing Then _ev = Wb.GetCreationHelper().CreateFormulaEvaluator()
                Return _ev
            End Get
        End Property

        Public ReadOnly Property FileFormatWhenOpened As TFileFormats
            Get
                Return _fmt
            End Get
        End Property

        ''' <summary>Functions that formulas of every file may call (registration is global).</summary>
        Public Sub AddUserDefinedFunction(scope As TUserDefinedFunctionScope, location As TUserDefinedFunctionLocation, fn As TUserDefinedFunction)
            ' The scope and location arguments are ignored, and every function goes into one table
            ' shared by all files. In FlexCel, a local scope keeps the function to the one
            ' workbook it was added to.
            SyncLock UdfLookup.Functions
                UdfLookup.Functions(fn.Name) = fn
            End SyncLock
        End Sub

#Region "Open and save"
        Public Sub Open(fileName As String)
            Using fs = File.OpenRead(fileName)
                Open(fs)
            End Using
            ActiveFileName = fileName
            If fileName.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) Then _fmt = TFileFormats.Xlsm
        End Sub

        Public Sub Open(stream As Stream)
            Dim ms As New MemoryStream()
            stream.CopyTo(ms)
            ms.Position = 0
            Dim w = WorkbookFactory.Create(ms)
            SetWorkbook(w, If(TypeOf w Is HSSFWorkbook, TFileFormats.Xls, TFileFormats.Xlsx))
            ActiveFileName = ""
        End Sub

        ''' <summary>The format follows the extension (.xlsx/.xlsm or else .xls).</summary>
        Public Sub Save(fileName As String)
            Save(fileName, TFileFormats.Automatic)
        End Sub

        Public Sub Save(fileName As String, fileFormat As TFileFormats)
            If File.Exists(fileName) AndAlso Not AllowOverwritingFiles Then Throw New IOException(String.Format("File ""{0}"" already exists.", fileName))
            If fileFormat = TFileFormats.Automatic Then fileFormat = If(Regex.IsMatch(fileName, "\.xls[xm]$", RegexOptions.IgnoreCase), TFileFormats.Xlsx, TFileFormats.Xls)
            Using fs As New FileStream(fileName, FileMode.Create)
                Save(fs, fileFormat)
            End Using
            ActiveFileName = fileName
        End Sub

        ''' <summary>Saves in the format the workbook has.</summary>
        Public Sub Save(stream As Stream)
            Save(stream, TFileFormats.Automatic)
        End Sub

        Public Sub Save(stream As Stream, fileFormat As TFileFormats)
            Recalc(False)
            Dim w = Wb
            Dim isXls = TypeOf w Is HSSFWorkbook
            Dim wantXls = If(fileFormat = TFileFormats.Automatic, isXls, fileFormat = TFileFormats.Xls)
            If wantXls <> isXls Then w = Converted(wantXls)
            w.SetActiveSheet(_active - 1)
            w.Write(stream, True)
        End Sub

        ' A copy in the other file kind: values, formulas, formats, sizes, merges and names.
        Private Function Converted(toXls As Boolean) As IWorkbook
            Dim w As IWorkbook = If(toXls, CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
            w.AddToolPack(New UdfLookup(Me))
            Dim styles As New Dictionary(Of Short, ICellStyle)
            For s = 0 To Wb.NumberOfSheets - 1
                Dim src = Wb.GetSheetAt(s), dst = w.CreateSheet(src.SheetName)
                w.SetSheetHidden(s, If(Wb.IsSheetVeryHidden(s), SheetState.VeryHidden, If(Wb.IsSheetHidden(s), SheetState.Hidden, SheetState.Visible)))
                For c = 0 To MaxCol(src)
                    dst.SetColumnWidth(c, Math.Min(src.GetColumnWidth(c), 255 * 256))
                    dst.SetColumnHidden(c, src.IsColumnHidden(c))
                Next
                For Each r As IRow In src
                    Dim nr = dst.CreateRow(r.RowNum)
                    nr.Height = r.Height : nr.ZeroHeight = r.ZeroHeight
                    For Each c In r.Cells
                        Dim k = c.CellStyle.Index
                        If Not styles.ContainsKey(k) Then
                            Dim st = w.CreateCellStyle()
                            st.WrapText = c.CellStyle.WrapText
                            ApplyFormat(w, st, FormatOf(Wb, c.CellStyle), c.CellStyle.GetFont(Wb))
                            styles(k) = st
                        End If
                        Dim nc = nr.CreateCell(c.ColumnIndex)
                        nc.CellStyle = styles(k)
                        Try
                            PutValue(nc, ValueOf(c))
                        Catch ex As FormulaParseException
                            PutValue(nc, CType(ValueOf(c), TFormula).Result)
                        End Try
                        If c.CellComment IsNot Nothing Then
                            Dim a = w.GetCreationHelper().CreateClientAnchor()
                            a.Col1 = c.ColumnIndex + 1 : a.Col2 = c.ColumnIndex + 4 : a.Row1 = r.RowNum : a.Row2 = r.RowNum + 4
                            nc.CellComment = If(dst.DrawingPatriarch, dst.CreateDrawingPatriarch()).CreateCellComment(a)
                            nc.CellComment.String = w.GetCreationHelper().CreateRichTextString(c.CellComment.String.String)
                        End If
                        If c.Hyperlink IsNot Nothing Then
                            Dim hl = w.GetCreationHelper().CreateHyperlink(HyperlinkType.Url)
                            hl.Address = c.Hyperlink.Address
                            nc.Hyperlink = hl
                        End If
                    Next
                Next
                For Each m In src.MergedRegions
                    dst.AddMergedRegion(m)
                Next
            Next
            For Each n In Wb.GetAllNames()
                If IsBuiltIn(n) OrElse n.IsFunctionName Then Continue For
                Try
                    Dim nn = w.CreateName()
                    If n.SheetIndex >= 0 Then nn.SheetIndex = n.SheetIndex
                    nn.NameName = n.NameName
                    nn.RefersToFormula = n.RefersToFormula
                Catch ex As Exception
                End Try
            Next
            RecalcBook(w, w.GetCreationHelper().CreateFormulaEvaluator())
            Return w
        End Function
#End Region

#Region "Sheets"
        Friend Function Sheet(index As Integer) As ISheet
            Return Wb.GetSheetAt(index - 1)
        End Function

        Private ReadOnly Property Cur As ISheet
            Get
                Return Sheet(ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property SheetCount As Integer
            Get
                Return Wb.NumberOfSheets
            End Get
        End Property

        Public Property ActiveSheet As Integer
            Get
                If _wb Is Nothing Then Return 1
                Return _active
            End Get
            Set(value As Integer)
                If value < 1 OrElse value > SheetCount Then Throw New ArgumentOutOfRangeException("ActiveSheet", value, "Invalid sheet index")
                _active = value
            End Set
        End Property

        Public Property ActiveSheetByName As String
            Get
                Return Cur.SheetName
            End Get
            Set(value As String)
                ActiveSheet = GetSheetIndex(value)
            End Set
        End Property

        Public Property SheetName As String
            Get
                Return Cur.SheetName
            End Get
            Set(value As String)
                Wb.SetSheetName(ActiveSheet - 1, value)
            End Set
        End Property

        Public Property SheetVisible As TXlsSheetVisible
            Get
                Dim i = ActiveSheet - 1
                Return CType(If(Wb.IsSheetVeryHidden(i), SheetState.VeryHidden, If(Wb.IsSheetHidden(i), SheetState.Hidden, SheetState.Visible)), TXlsSheetVisible)
            End Get
            Set(value As TXlsSheetVisible)
                Wb.SetSheetHidden(ActiveSheet - 1, CType(CInt(value), SheetState))
            End Set
        End Property

        Public Function GetSheetIndex(name As String) As Integer
            Dim i = Wb.GetSheetIndex(name)
            If i < 0 Then Throw New ArgumentException(String.Format("Sheet ""{0}"" does not exist.", name))
            Return i + 1
        End Function

        ''' <summary>Copies sheet source (0: an empty sheet) count times, placed from position dest on.</summary>
        Public Sub InsertAndCopySheets(source As Integer, dest As Integer, count As Integer)
            For i = 0 To count - 1
                Dim sh As ISheet
                If source > 0 Then
                    sh = Wb.CloneSheet(source - 1)
                Else
                    Dim k = Wb.NumberOfSheets + 1
                    While Wb.GetSheetIndex("Sheet" & k) >= 0
                        k += 1
                    End While
                    sh = Wb.CreateSheet("Sheet" & k)
                End If
                Wb.SetSheetOrder(sh.SheetName, Math.Min(dest - 1 + i, Wb.NumberOfSheets - 1))
            Next
        End Sub

        Friend Sub DeleteSheet(index As Integer)
            Wb.RemoveSheetAt(index - 1)
            If _active > index OrElse _active > SheetCount Then _active -= 1
        End Sub
#End Region

#Region "Cells"
        Private Shared Function GetCell(sh As ISheet, row As Integer, col As Integer, create As Boolean) As ICell
            Dim r = sh.GetRow(row - 1)
            If r Is Nothing Then
                If Not create Then Return Nothing
                r = sh.CreateRow(row - 1)
            End If
            Dim c = r.GetCell(col - 1)
            If c Is Nothing AndAlso create Then c = r.CreateCell(col - 1)
            Return c
        End Function

        Friend Function CellAt(sheetIndex As Integer, row As Integer, col As Integer, create As Boolean) As ICell
            Return GetCell(Sheet(sheetIndex), row, col, create)
        End Function

        ''' <summary>Double, String, Boolean, TFormula, TFlxFormulaErrorValue or Nothing.</summary>
        Friend Shared Function ValueOf(c As ICell) As Object
            If c Is Nothing Then Return Nothing
            If c.CellType = CellType.Formula Then Return New TFormula("=" & c.CellFormula, Plain(c, c.CachedFormulaResultType))
            Return Plain(c, c.CellType)
        End Function

        Private Shared Function Plain(c As ICell, t As CellType) As Object
            Select Case t
                Case CellType.Numeric : Return c.NumericCellValue
                Case CellType.String : Return c.StringCellValue
                Case CellType.Boolean : Return c.BooleanCellValue
                Case CellType.Error : Return CType(CInt(c.ErrorCellValue), TFlxFormulaErrorValue)
            End Select
            Return Nothing
        End Function

        Private Sub PutValue(c As ICell, value As Object)
            _dirty = True
            If c.CellType = CellType.Formula AndAlso Not TypeOf value Is TFormula Then c.SetCellType(CellType.Blank)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                c.SetBlank()
            ElseIf TypeOf value Is TFormula Then
                c.SetCellFormula(CType(value, TFormula).Text.Substring(1))
            ElseIf TypeOf value Is TFlxFormulaErrorValue Then
                c.SetCellErrorValue(CByte(value))
            ElseIf TypeOf value Is Boolean Then
                c.SetCellValue(CBool(value))
            ElseIf TypeOf value Is Date Then
                c.SetCellValue(CDate(value).ToOADate())
                If Not DateUtil.IsADateFormat(c.CellStyle.DataFormat, c.CellStyle.GetDataFormatString()) Then c.CellStyle = DateStyle(c.CellStyle)
            ElseIf TypeOf value Is String OrElse TypeOf value Is TRichString OrElse TypeOf value Is Char Then
                c.SetCellValue(value.ToString())
            ElseIf Type.GetTypeCode(value.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal Then
                c.SetCellValue(CDbl(value))
            Else
                c.SetCellValue(value.ToString())
            End If
        End Sub

        ' The cell's style with a short-date number format (a date written into a General cell shows as a date).
        Private Function DateStyle(st As ICellStyle) As ICellStyle
            If Not _dateStyles.ContainsKey(st.Index) Then
                Dim d = Wb.CreateCellStyle()
                d.CloneStyleFrom(st)
                d.DataFormat = 14
                _dateStyles(st.Index) = d
            End If
            Return _dateStyles(st.Index)
        End Function

        Public Function GetCellValue(row As Integer, col As Integer) As Object
            Return GetCellValue(ActiveSheet, row, col, 0)
        End Function

        Public Function GetCellValue(row As Integer, col As Integer, ByRef xf As Integer) As Object
            Return GetCellValue(ActiveSheet, row, col, xf)
        End Function

        Public Function GetCellValue(sheet As Integer, row As Integer, col As Integer, ByRef xf As Integer) As Object
            Dim c = CellAt(sheet, row, col, False)
            xf = If(c Is Nothing, 0, c.CellStyle.Index)
            Return ValueOf(c)
        End Function

        ''' <summary>Value of the index-th (1-based) cell that exists in the row.</summary>
        Public Function GetCellValueIndexed(row As Integer, index As Integer, ByRef xf As Integer) As Object
            Dim c = Cur.GetRow(row - 1).Cells(index - 1)
            xf = c.CellStyle.Index
            Return ValueOf(c)
        End Function

        Public Sub SetCellValue(row As Integer, col As Integer, value As Object)
            SetCellValue(ActiveSheet, row, col, value)
        End Sub

        Public Sub SetCellValue(sheet As Integer, row As Integer, col As Integer, value As Object)
            PutValue(CellAt(sheet, row, col, True), value)
        End Sub

        ''' <summary>The cell as it is shown (number format applied).</summary>
        Public Function GetStringFromCell(row As Integer, col As Integer) As TRichString
            Return New TRichString(CellText(CellAt(ActiveSheet, row, col, False)))
        End Function

        Friend Function CellText(c As ICell) As String
            If c Is Nothing Then Return ""
            Return TFlxNumberFormat.FormatValue(ValueOf(c), c.CellStyle.GetDataFormatString(), Nothing, Me, False, False).Value
        End Function

        ''' <summary>Last used row of the active sheet (0 when empty).</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                Dim sh = Cur
                Return If(sh.PhysicalNumberOfRows = 0, 0, sh.LastRowNum + 1)
            End Get
        End Property

        Public Function ColCountInRow(row As Integer) As Integer
            Dim r = Cur.GetRow(row - 1)
            Return If(r Is Nothing, 0, r.Cells.Count)
        End Function

        ''' <summary>Column of the index-th (1-based) cell that exists in the row.</summary>
        Public Function ColFromIndex(row As Integer, index As Integer) As Integer
            Dim r = Cur.GetRow(row - 1)
            If r Is Nothing OrElse index < 1 OrElse index > r.Cells.Count Then Return 0
            Return r.Cells(index - 1).ColumnIndex + 1
        End Function

        Public Function IsEmptyRow(row As Integer) As Boolean
            Return ColCountInRow(row) = 0
        End Function

        Friend Shared Function MaxCol(sh As ISheet) As Integer
            Dim m = -1
            For Each r As IRow In sh
                m = Math.Max(m, r.LastCellNum - 1)
            Next
            Return m
        End Function

        ''' <summary>Replaces text in cell values (and in formulas and names when searchInFormulas) on every sheet; returns how many cells changed.</summary>
        Public Function Replace(search As String, replaceWith As String, range As TXlsCellRange, caseInsensitive As Boolean, searchInFormulas As Boolean, wholeCellContents As Boolean) As Integer
            Dim opt = If(caseInsensitive, RegexOptions.IgnoreCase, RegexOptions.None)
            Dim pattern = If(wholeCellContents, "^" & Regex.Escape(search) & "$", Regex.Escape(search))
            Dim n = 0
            _dirty = True
            For s = 0 To Wb.NumberOfSheets - 1
                For Each r As IRow In Wb.GetSheetAt(s)
                    For Each c In r.Cells
                        If range IsNot Nothing AndAlso Not (range.HasRow(r.RowNum + 1) AndAlso range.HasCol(c.ColumnIndex + 1)) Then Continue For
                        If c.CellType = CellType.String AndAlso Regex.IsMatch(c.StringCellValue, pattern, opt) Then
                            c.SetCellValue(Regex.Replace(c.StringCellValue, pattern, replaceWith.Replace("$", "$$"), opt)) : n += 1
                        ElseIf searchInFormulas AndAlso c.CellType = CellType.Formula AndAlso Regex.IsMatch(c.CellFormula, pattern, opt) Then
                            Try
                                c.SetCellFormula(Regex.Replace(c.CellFormula, pattern, replaceWith.Replace("$", "$$"), opt)) : n += 1
                            Catch ex As FormulaParseException
                            End Try
                        End If
                    Next
                Next
            Next
            If searchInFormulas Then
                For Each nm In Wb.GetAllNames()
                    If Not nm.IsFunctionName AndAlso nm.RefersToFormula IsNot Nothing AndAlso Regex.IsMatch(nm.RefersToFormula, pattern, opt) Then
                        Try
                            nm.RefersToFormula = Regex.Replace(nm.RefersToFormula, pattern, replaceWith.Replace("$", "$$"), opt)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            Return n
        End Function
#End Region

#Region "Recalculation"
        ''' <summary>Recalculates every formula (unless forced, only when the file changed); a formula that cannot be evaluated keeps its last result.</summary>
        Public Sub Recalc(forced As Boolean)
            If _wb Is Nothing OrElse Not (forced OrElse _dirty) Then Return
            Evaluator.ClearAllCachedResultValues()
            RecalcBook(_wb, Evaluator)
            _dirty = False
        End Sub

        Private Shared Sub RecalcBook(w As IWorkbook, ev As IFormulaEvaluator)
            ' Listed first: a user function may write cells while it runs.
            Dim formulas As New List(Of ICell)
            For s = 0 To w.NumberOfSheets - 1
                For Each r As IRow In w.GetSheetAt(s)
                    formulas.AddRange(r.Cells.Where(Function(c) c.CellType = CellType.Formula))
                Next
            Next
            For Each c In formulas
                Try
                    ev.EvaluateFormulaCell(c)
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>Value of a formula ("=A1*2") evaluated on the active sheet.</summary>
        Public Function RecalcExpression(formula As String) As Object
            Dim sh = Cur
            Dim v = Wb.SpreadsheetVersion
            Dim r = If(sh.GetRow(v.LastRowIndex), sh.CreateRow(v.LastRowIndex))
            Dim c = r.CreateCell(v.LastColumnIndex)
            Try
                c.SetCellFormula(formula.Trim().TrimStart("="c))
                Evaluator.ClearAllCachedResultValues()
                Dim cv = Evaluator.Evaluate(c)
                If cv Is Nothing Then Return Nothing
                Select Case cv.CellType
                    Case CellType.Numeric : Return cv.NumberValue
                    Case CellType.String : Return cv.StringValue
                    Case CellType.Boolean : Return cv.BooleanValue
                    Case CellType.Error : Return CType(CInt(cv.ErrorValue), TFlxFormulaErrorValue)
                End Select
                Return Nothing
            Finally
                r.RemoveCell(c)
                If r.Cells.Count = 0 Then sh.RemoveRow(r)
                Evaluator.ClearAllCachedResultValues()
            End Try
        End Function
#End Region

#Region "Names"
        Public ReadOnly Property NamedRangeCount As Integer
            Get
                Return Wb.NumberOfNames
            End Get
        End Property

        Public Function GetNamedRange(index As Integer) As TXlsNamedRange
            Return NamedOf(Wb.GetNameAt(index - 1))
        End Function

        Public Function GetNamedRange(name As String) As TXlsNamedRange
            Return GetNamedRange(name, 0)
        End Function

        ''' <summary>The name local to refersToSheetIndex (0: the global one) or else any with that name; Nothing if none.</summary>
        Public Function GetNamedRange(name As String, refersToSheetIndex As Integer) As TXlsNamedRange
            Dim all = Wb.GetAllNames().Where(Function(n) String.Equals(n.NameName, name, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim hit = If(all.FirstOrDefault(Function(n) n.SheetIndex = refersToSheetIndex - 1), all.FirstOrDefault())
            Return If(hit Is Nothing, Nothing, NamedOf(hit))
        End Function

        Private Shared Function IsBuiltIn(n As IName) As Boolean
            Return Regex.IsMatch(n.NameName, "^(_xlnm\.|Print_Area$|Print_Titles$|_FilterDatabase$)", RegexOptions.IgnoreCase)
        End Function

        Private Function NamedOf(n As IName) As TXlsNamedRange
            Dim f = If(n.IsFunctionName, "", If(n.RefersToFormula, ""))
            Dim nr As New TXlsNamedRange(n.NameName, n.SheetIndex + 1, 0, 0, 0, 0, 0, 0, "=" & f) With {.Comment = n.Comment, .BuiltIn = IsBuiltIn(n)}
            Try
                If Not f.Contains("#REF") AndAlso AreaReference.IsContiguous(f) Then
                    Dim a As New AreaReference(f, Wb.SpreadsheetVersion)
                    Dim sn = a.FirstCell.SheetName
                    nr.SheetIndex = If(sn Is Nothing, n.SheetIndex + 1, Wb.GetSheetIndex(sn) + 1)
                    ' whole rows / columns come with -1 for the missing part
                    Dim v = Wb.SpreadsheetVersion
                    nr.Top = If(a.FirstCell.Row < 0, 1, a.FirstCell.Row + 1) : nr.Left = If(a.FirstCell.Col < 0, 1, a.FirstCell.Col + 1)
                    nr.Bottom = If(a.LastCell.Row < 0, v.MaxRows, a.LastCell.Row + 1) : nr.Right = If(a.LastCell.Col < 0, v.MaxColumns, a.LastCell.Col + 1)
                End If
            Catch ex As Exception
                nr.SheetIndex = 0
            End Try
            Return nr
        End Function

        Friend Function AreaFormula(sheetIndex As Integer, top As Integer, left As Integer, bottom As Integer, right As Integer) As String
            Dim n = Sheet(sheetIndex).SheetName
            If Not Regex.IsMatch(n, "^[A-Za-z_][A-Za-z0-9_.]*$") Then n = "'" & n.Replace("'", "''") & "'"
            If left = 1 AndAlso right = Wb.SpreadsheetVersion.MaxColumns Then Return String.Format("{0}!${1}:${2}", n, top, bottom)
            Return String.Format("{0}!${1}${2}:${3}${4}", n,
                                 CellReference.ConvertNumToColString(left - 1), top, CellReference.ConvertNumToColString(right - 1), bottom)
        End Function

        ''' <summary>Adds or replaces a name; its RangeFormula, when given, wins over sheet and coordinates.</summary>
        Public Sub SetNamedRange(nr As TXlsNamedRange)
            Dim f = If(String.IsNullOrEmpty(nr.RangeFormula), AreaFormula(nr.SheetIndex, nr.Top, nr.Left, nr.Bottom, nr.Right), nr.RangeFormula).TrimStart("="c)
            Dim n = Wb.GetAllNames().FirstOrDefault(Function(x) String.Equals(x.NameName, nr.Name, StringComparison.OrdinalIgnoreCase) AndAlso x.SheetIndex = nr.NameSheetIndex - 1)
            If n Is Nothing Then
                n = Wb.CreateName()
                If nr.NameSheetIndex > 0 Then n.SheetIndex = nr.NameSheetIndex - 1
                n.NameName = nr.Name
            End If
            n.RefersToFormula = f
            _dirty = True
        End Sub
#End Region

#Region "Comments and hyperlinks"
        Public Function GetComment(row As Integer, col As Integer) As TRichString
            Dim cm = Cur.GetCellComment(New CellAddress(row - 1, col - 1))
            Return New TRichString(If(cm Is Nothing OrElse cm.String Is Nothing, "", cm.String.String))
        End Function

        Public Sub SetComment(row As Integer, col As Integer, text As String)
            Dim sh = Cur
            Dim c = GetCell(sh, row, col, True)
            Dim cm = c.CellComment
            Dim h = Wb.GetCreationHelper()
            If cm Is Nothing Then
                Dim a = h.CreateClientAnchor()
                a.Col1 = col : a.Col2 = col + 3 : a.Row1 = row - 1 : a.Row2 = row + 3
                cm = If(sh.DrawingPatriarch, sh.CreateDrawingPatriarch()).CreateCellComment(a)
                c.CellComment = cm
            End If
            cm.String = h.CreateRichTextString(text)
        End Sub

        Private Function CommentsIn(row As Integer) As List(Of IComment)
            Return Cur.GetCellComments().Values.Where(Function(cm) cm.Row = row - 1).OrderBy(Function(cm) cm.Column).ToList()
        End Function

        ''' <summary>Last row that has a comment on the active sheet.</summary>
        Public ReadOnly Property CommentRowCount As Integer
            Get
                Dim all = Cur.GetCellComments()
                Return If(all.Count = 0, 0, all.Values.Max(Function(cm) cm.Row) + 1)
            End Get
        End Property

        Public Function CommentCountRow(row As Integer) As Integer
            Return CommentsIn(row).Count
        End Function

        Public Function GetCommentRow(row As Integer, index As Integer) As TRichString
            Return New TRichString(CommentsIn(row)(index - 1).String.String)
        End Function

        Public Function GetCommentRowCol(row As Integer, index As Integer) As Integer
            Return CommentsIn(row)(index - 1).Column + 1
        End Function

        Public Sub AddHyperLink(range As TXlsCellRange, link As THyperLink)
            For r = range.Top To range.Bottom
                For c = range.Left To range.Right
                    ' Every link is made as a URL from link.Text, and the link's type and other
                    ' fields are not used. FlexCel keeps the link type, so a link to a cell in the
                    ' same workbook or to a local file stays one.
                    Dim hl = Wb.GetCreationHelper().CreateHyperlink(HyperlinkType.Url)
                    hl.Address = link.Text
                    GetCell(Cur, r, c, True).Hyperlink = hl
                Next
            Next
        End Sub
#End Region

#Region "Formats"
        Public Function GetFormat(xf As Integer) As TFlxFormat
            Return FormatOf(Wb, Wb.GetCellStyleAt(xf))
        End Function

        Public Function GetCellVisibleFormatDef(row As Integer, col As Integer) As TFlxFormat
            Return GetCellVisibleFormatDef(ActiveSheet, row, col)
        End Function

        Public Function GetCellVisibleFormatDef(sheet As Integer, row As Integer, col As Integer) As TFlxFormat
            Dim sh = Me.Sheet(sheet)
            Dim c = GetCell(sh, row, col, False)
            Dim r = sh.GetRow(row - 1)
            Dim st = If(c IsNot Nothing, c.CellStyle, If(If(r IsNot Nothing, r.RowStyle, Nothing), If(sh.GetColumnStyle(col - 1), Wb.GetCellStyleAt(0))))
            Return FormatOf(Wb, st)
        End Function

        ''' <summary>Adds the format to the file and returns its index.</summary>
        Public Function AddFormat(f As TFlxFormat) As Integer
            ' A new style is created on every call, even when an equal format already exists in
            ' the file. FlexCel's AddFormat returns the index of the existing format instead.
            Dim st = Wb.CreateCellStyle()
            Dim baseFont = Wb.GetFontAt(0)
            If f.Source IsNot Nothing Then
                Try
                    st.CloneStyleFrom(f.Source)
                    baseFont = st.GetFont(Wb)
                Catch ex As Exception
                End Try
            End If
            ApplyFormat(Wb, st, f, baseFont)
            Return st.Index
        End Function

        Public Sub SetCellFormat(row As Integer, col As Integer, xf As Integer)
            SetCellFormat(row, col, row, col, xf)
        End Sub

        Public Sub SetCellFormat(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, xf As Integer)
            Dim st = Wb.GetCellStyleAt(xf)
            For r = row1 To row2
                For c = col1 To col2
                    GetCell(Cur, r, c, True).CellStyle = st
                Next
            Next
        End Sub

        ''' <summary>Conditional formats are not evaluated: always Nothing (no rule applies).</summary>
        Public Function ConditionallyModifyFormat(format As TFlxFormat, row As Integer, col As Integer) As TFlxFormat
            ' FlexCel evaluates the sheet's conditional formats for the cell and returns the
            ' changed format when a rule applies. This stub never does, whatever rules the sheet
            ' holds.
            Return Nothing
        End Function

        Private Shared Function ColorOf(w As IWorkbook, x As XSSFColor, index As Short) As TExcelColor
            Dim rgb As Byte() = Nothing
            If TypeOf w Is HSSFWorkbook Then
                If index <> 64 AndAlso index <> &H7FFF Then
                    Dim hc = CType(w, HSSFWorkbook).GetCustomPalette().GetColor(index)
                    If hc IsNot Nothing Then rgb = hc.RGB
                End If
            ElseIf x IsNot Nothing AndAlso Not x.IsAuto Then
                rgb = x.RGBWithTint
                If rgb Is Nothing Then rgb = x.RGB
            End If
            If rgb Is Nothing Then Return Nothing
            Return Color.FromArgb(rgb(rgb.Length - 3), rgb(rgb.Length - 2), rgb(rgb.Length - 1))
        End Function

        Friend Shared Function FormatOf(w As IWorkbook, st As ICellStyle) As TFlxFormat
            Dim f As New TFlxFormat With {.Source = st}
            Dim fs = st.GetDataFormatString()
            f.Format = If(fs Is Nothing OrElse fs = "General", "", fs)
            f.HAlignment = CType(CInt(st.Alignment), THFlxAlignment)
            f.VAlignment = CType(CInt(st.VerticalAlignment), TVFlxAlignment)
            f.Locked = st.IsLocked : f.Hidden = st.IsHidden
            Dim fn = st.GetFont(w)
            f.Font.Size20 = CInt(fn.FontHeight)
            ' Only the font's height, bold flag and colour reach the returned format. Name,
            ' italic, underline and strikeout are not read here, unlike FlexCel, whose format
            ' carries the whole font.
            f.Font.Style = If(fn.IsBold, TFlxFontStyles.Bold, CType(0, TFlxFontStyles))
            Dim x = TryCast(st, XSSFCellStyle)
            f.Font.Color = ColorOf(w, If(TypeOf fn Is XSSFFont, CType(fn, XSSFFont).GetXSSFColor(), Nothing), fn.Color)
            f.Borders.Left = New TFlxOneBorder With {.Style = CType(CInt(st.BorderLeft), TFlxBorderStyle), .Color = ColorOf(w, x?.LeftBorderXSSFColor, st.LeftBorderColor)}
            f.Borders.Top = New TFlxOneBorder With {.Style = CType(CInt(st.BorderTop), TFlxBorderStyle), .Color = ColorOf(w, x?.TopBorderXSSFColor, st.TopBorderColor)}
            f.Borders.Right = New TFlxOneBorder With {.Style = CType(CInt(st.BorderRight), TFlxBorderStyle), .Color = ColorOf(w, x?.RightBorderXSSFColor, st.RightBorderColor)}
            f.Borders.Bottom = New TFlxOneBorder With {.Style = CType(CInt(st.BorderBottom), TFlxBorderStyle), .Color = ColorOf(w, x?.BottomBorderXSSFColor, st.BottomBorderColor)}
            f.FillPattern.Pattern = If(st.FillPattern = FillPattern.NoFill, TFlxPatternStyle.Automatic, CType(CInt(st.FillPattern) + 1, TFlxPatternStyle))
            f.FillPattern.FgColor = ColorOf(w, x?.FillForegroundXSSFColor, st.FillForegroundColor)
            f.FillPattern.BgColor = ColorOf(w, x?.FillBackgroundXSSFColor, st.FillBackgroundColor)
            Return f
        End Function

        ' Writes a colour: an HSSF palette index or an XSSF RGB colour; unset means automatic.
        Private Shared Sub PutColor(w As IWorkbook, c As TExcelColor, setIndex As Action(Of Short), setRgb As Action(Of XSSFColor))
            If Not c.IsSet Then
                setIndex(64)
                Return
            End If
            Dim k = Color.FromArgb(c.Argb)
            If TypeOf w Is HSSFWorkbook Then
                setIndex(CType(w, HSSFWorkbook).GetCustomPalette().FindSimilarColor(k.R, k.G, k.B).Indexed)
            Else
                setRgb(New XSSFColor(New Byte() {k.R, k.G, k.B}))
            End If
        End Sub

        Friend Shared Sub ApplyFormat(w As IWorkbook, st As ICellStyle, f As TFlxFormat, baseFont As IFont)
            st.DataFormat = w.CreateDataFormat().GetFormat(If(String.IsNullOrEmpty(f.Format), "General", f.Format))
            st.Alignment = CType(CInt(f.HAlignment), HorizontalAlignment)
            st.VerticalAlignment = CType(CInt(f.VAlignment), VerticalAlignment)
            st.IsLocked = f.Locked : st.IsHidden = f.Hidden
            Dim x = TryCast(st, XSSFCellStyle)
            st.BorderLeft = CType(CInt(f.Borders.Left.Style), BorderStyle)
            st.BorderTop = CType(CInt(f.Borders.Top.Style), BorderStyle)
            st.BorderRight = CType(CInt(f.Borders.Right.Style), BorderStyle)
            st.BorderBottom = CType(CInt(f.Borders.Bottom.Style), BorderStyle)
            PutColor(w, f.Borders.Left.Color, Sub(i) st.LeftBorderColor = i, Sub(c) x.SetLeftBorderColor(c))
            PutColor(w, f.Borders.Top.Color, Sub(i) st.TopBorderColor = i, Sub(c) x.SetTopBorderColor(c))
            PutColor(w, f.Borders.Right.Color, Sub(i) st.RightBorderColor = i, Sub(c) x.SetRightBorderColor(c))
            PutColor(w, f.Borders.Bottom.Color, Sub(i) st.BottomBorderColor = i, Sub(c) x.SetBottomBorderColor(c))
            st.FillPattern = If(f.FillPattern.Pattern = TFlxPatternStyle.Automatic, FillPattern.NoFill, CType(CInt(f.FillPattern.Pattern) - 1, FillPattern))
            PutColor(w, f.FillPattern.FgColor, Sub(i) st.FillForegroundColor = i, Sub(c) x.SetFillForegroundColor(c))
            PutColor(w, f.FillPattern.BgColor, Sub(i) st.FillBackgroundColor = i, Sub(c) x.SetFillBackgroundColor(c))
            Dim fn = w.CreateFont()
            ' These font properties come from baseFont, not from the format passed in. So a name,
            ' italic, underline or strikeout set on f.Font has no effect in this stub, while
            ' FlexCel applies them.
            fn.FontName = baseFont.FontName : fn.IsItalic = baseFont.IsItalic
            fn.Underline = baseFont.Underline : fn.IsStrikeout = baseFont.IsStrikeout
            fn.FontHeight = f.Font.Size20
            fn.IsBold = (f.Font.Style And TFlxFontStyles.Bold) <> 0
            PutColor(w, f.Font.Color, Sub(i) fn.Color = i, Sub(c) CType(fn, XSSFFont).SetColor(c))
            st.SetFont(fn)
        End Sub
#End Region

#Region "Rows, columns and merged cells"
        ''' <summary>The merged block holding the cell, or the cell itself.</summary>
        Public Function CellMergedBounds(row As Integer, col As Integer) As TXlsCellRange
            For Each m In Cur.MergedRegions
                If m.IsInRange(row - 1, col - 1) Then Return New TXlsCellRange(m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1)
            Next
            Return New TXlsCellRange(row, col, row, col)
        End Function

        ''' <summary>Copies the rows of range count times to destRow (whole rows); ShiftRangeDown inserts room for them first.</summary>
        Public Sub InsertAndCopyRange(range As TXlsCellRange, destRow As Integer, destCol As Integer, count As Integer, insertMode As TFlxInsertMode, copyMode As TRangeCopyMode)
            ' destCol is ignored and whole rows are always copied. Only the Formats copy mode is
            ' told apart, and any insert mode other than ShiftRangeDown overwrites the destination
            ' rows. FlexCel copies just the range's columns to destCol and shifts cells the way
            ' the mode says.
            Dim h = range.RowCount, top = range.Top
            If insertMode = TFlxInsertMode.ShiftRangeDown Then
                InsertRows(ActiveSheet, destRow, h * count)
                If destRow <= top Then top += h * count
            End If
            For i = 0 To count - 1
                CopyRows(ActiveSheet, top, top + h - 1, destRow + i * h, copyMode = TRangeCopyMode.Formats)
            Next
        End Sub

        ''' <summary>Deletes the whole rows of range; rows below move up.</summary>
        Public Sub DeleteRange(range As TXlsCellRange, insertMode As TFlxInsertMode)
            ' insertMode is ignored, and the whole rows are always removed and the rows below
            ' moved up. FlexCel deletes only the cells of the range and shifts the remaining cells
            ' up or left as the mode says.
            DeleteRows(ActiveSheet, range.Top, range.RowCount)
        End Sub

        ''' <summary>Moves rows from row on down by count (NPOI moves formulas, names and merges with them).</summary>
        Friend Sub InsertRows(sheetIndex As Integer, row As Integer, count As Integer)
            Dim sh = Sheet(sheetIndex)
            _dirty = True
            If count > 0 AndAlso sh.PhysicalNumberOfRows > 0 AndAlso row - 1 <= sh.LastRowNum Then sh.ShiftRows(row - 1, sh.LastRowNum, count, True, False)
        End Sub

        Friend Sub DeleteRows(sheetIndex As Integer, row As Integer, count As Integer)
            Dim sh = Sheet(sheetIndex)
            _dirty = True
            For i = sh.NumMergedRegions - 1 To 0 Step -1
                Dim m = sh.GetMergedRegion(i)
                If m.FirstRow >= row - 1 AndAlso m.LastRow <= row + count - 2 Then sh.RemoveMergedRegion(i)
            Next
            For r = row - 1 To row + count - 2
                Dim x = sh.GetRow(r)
                If x IsNot Nothing Then sh.RemoveRow(x)
            Next
            If sh.PhysicalNumberOfRows > 0 AndAlso row + count - 1 <= sh.LastRowNum Then sh.ShiftRows(row + count - 1, sh.LastRowNum, -count, True, False)
        End Sub

        ''' <summary>Copies rows srcTop..srcBottom to dstTop: styles, heights, merges and (unless formatsOnly) values, formulas moved along.</summary>
        Friend Sub CopyRows(sheetIndex As Integer, srcTop As Integer, srcBottom As Integer, dstTop As Integer, formatsOnly As Boolean)
            Dim sh = Sheet(sheetIndex), d = dstTop - srcTop
            For r = srcTop - 1 To srcBottom - 1
                Dim src = sh.GetRow(r)
                If src Is Nothing Then Continue For
                Dim dst = If(sh.GetRow(r + d), sh.CreateRow(r + d))
                dst.Height = src.Height
                For Each c In src.Cells.ToList()
                    Dim nc = If(dst.GetCell(c.ColumnIndex), dst.CreateCell(c.ColumnIndex))
                    nc.CellStyle = c.CellStyle
                    If formatsOnly Then Continue For
                    Dim v = ValueOf(c)
                    If TypeOf v Is TFormula Then v = New TFormula(MovedFormula(CType(v, TFormula).Text, sheetIndex, d))
                    Try
                        PutValue(nc, v)
                    Catch ex As FormulaParseException
                        PutValue(nc, CType(v, TFormula).Result)
                    End Try
                Next
            Next
            If formatsOnly Then Return
            For Each m In sh.MergedRegions.Where(Function(x) x.FirstRow >= srcTop - 1 AndAlso x.LastRow <= srcBottom - 1).ToList()
                sh.AddMergedRegion(New CellRangeAddress(m.FirstRow + d, m.LastRow + d, m.FirstColumn, m.LastColumn))
            Next
        End Sub

        Private Function EvalBook() As Object
            If TypeOf Wb Is HSSFWorkbook Then Return HSSFEvaluationWorkbook.Create(Wb)
            Return XSSFEvaluationWorkbook.Create(Wb)
        End Function

        ''' <summary>Formula text with its relative row references moved by rows (as Excel does when copying).</summary>
        Friend Function MovedFormula(text As String, sheetIndex As Integer, rows As Integer) As String
            Return EditFormula(text, sheetIndex,
                Sub(p)
                    If TypeOf p Is RefPtgBase AndAlso CType(p, RefPtgBase).IsRowRelative Then CType(p, RefPtgBase).Row += rows
                    If TypeOf p Is AreaPtgBase Then
                        Dim a = CType(p, AreaPtgBase)
                        If a.IsFirstRowRelative Then a.FirstRow += rows
                        If a.IsLastRowRelative Then a.LastRow += rows
                    End If
                End Sub)
        End Function

        ''' <summary>Runs edit on each token of the formula and renders it again; the text is kept when it cannot be parsed.</summary>
        Friend Function EditFormula(text As String, sheetIndex As Integer, edit As Action(Of Ptg)) As String
            Try
                Dim book = EvalBook()
                Dim ptgs = FormulaParser.Parse(text.TrimStart("="c), CType(book, IFormulaParsingWorkbook), FormulaType.Cell, sheetIndex - 1)
                For Each p In ptgs
                    edit(p)
                Next
                Return "=" & FormulaRenderer.ToFormulaString(CType(book, IFormulaRenderingWorkbook), ptgs)
            Catch ex As Exception
                Return text
            End Try
        End Function

        Public Sub SetRowHidden(row As Integer, hidden As Boolean)
            Dim sh = Cur
            Dim r = If(sh.GetRow(row - 1), sh.CreateRow(row - 1))
            r.ZeroHeight = hidden
        End Sub

        Public Function GetRowHidden(sheet As Integer, row As Integer) As Boolean
            Dim r = Me.Sheet(sheet).GetRow(row - 1)
            Return r IsNot Nothing AndAlso r.ZeroHeight
        End Function

        ''' <summary>Width in 1/256 of a character.</summary>
        Public Function GetColWidth(col As Integer, hiddenIsZero As Boolean) As Integer
            Dim sh = Cur
            If hiddenIsZero AndAlso sh.IsColumnHidden(col - 1) Then Return 0
            Return CInt(sh.GetColumnWidth(col - 1))
        End Function

        ''' <summary>Height in 1/20 of a point.</summary>
        Public Function GetRowHeight(row As Integer, hiddenIsZero As Boolean) As Integer
            Dim sh = Cur
            Dim r = sh.GetRow(row - 1)
            If r Is Nothing Then Return sh.DefaultRowHeight
            If hiddenIsZero AndAlso r.ZeroHeight Then Return 0
            Return r.Height
        End Function

        Public Sub SetAutoFilter(row As Integer, col1 As Integer, col2 As Integer)
            Cur.SetAutoFilter(New CellRangeAddress(row - 1, row - 1, col1 - 1, col2 - 1))
        End Sub
#End Region

#Region "Data validation"
        Public ReadOnly Property DataValidationCount As Integer
            Get
                Return Cur.GetDataValidations().Count
            End Get
        End Property

        ''' <summary>The validation rule of the cell, or Nothing.</summary>
        Public Function GetDataValidation(row As Integer, col As Integer) As TDataValidationInfo
            For Each dv In Cur.GetDataValidations()
                If Not dv.Regions.CellRangeAddresses.Any(Function(a) a.IsInRange(row - 1, col - 1)) Then Continue For
                Dim k = dv.ValidationConstraint
                Dim list = k.ExplicitListValues
                Return New TDataValidationInfo With {
                    .ValidationType = CType(k.GetValidationType(), TDataValidationDataType),
                    .Condition = CType(k.Operator, TDataValidationConditionType),
                    .ExplicitList = list IsNot Nothing,
                    .FirstFormula = If(list IsNot Nothing, """" & String.Join(",", list) & """", DvFormula(k, False)),
                    .SecondFormula = DvFormula(k, True),
                    .IgnoreEmptyCells = dv.EmptyCellAllowed, .ShowErrorBox = dv.ShowErrorBox,
                    .InputBoxCaption = dv.PromptBoxTitle, .InputBoxText = dv.PromptBoxText,
                    .ErrorBoxCaption = dv.ErrorBoxTitle, .ErrorBoxText = dv.ErrorBoxText}
            Next
            Return Nothing
        End Function

        ' A rule's formula with "=" (an .xls rule may hold a plain number instead).
        Private Shared Function DvFormula(k As IDataValidationConstraint, second As Boolean) As String
            Dim f = If(second, k.Formula2, k.Formula1)
            If f IsNot Nothing Then Return "=" & f
            Dim d = TryCast(k, DVConstraint)
            If d Is Nothing Then Return Nothing
            Dim v = If(second, d.Value2, d.Value1)
            Return If(Double.IsNaN(v), Nothing, "=" & v.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function
#End Region

#Region "Images and objects"
        Private Function Pictures() As List(Of IPicture)
            Dim d = Cur.DrawingPatriarch
            If TypeOf d Is XSSFDrawing Then Return CType(d, XSSFDrawing).GetShapes().OfType(Of IPicture)().ToList()
            If TypeOf d Is HSSFPatriarch Then Return CType(d, HSSFPatriarch).Children.OfType(Of IPicture)().ToList()
            Return New List(Of IPicture)
        End Function

        ''' <summary>Pictures on the active sheet.</summary>
        Public ReadOnly Property ImageCount As Integer
            Get
                Return Pictures().Count
            End Get
        End Property

        Public Function GetImage(index As Integer, ByRef imageType As TXlsImgType) As Byte()
            ' imageType is never assigned here, so the caller keeps the value it passed in.
            ' FlexCel sets it to the type of the picture it returns.
            Return Pictures()(index - 1).PictureData.Data
        End Function

        Public Function GetImageProperties(index As Integer) As TImageProperties
            Dim p = Pictures()(index - 1)
            Dim a = p.ClientAnchor
            Dim ca As New TClientAnchor With {.Col1 = a.Col1 + 1, .Row1 = a.Row1 + 1, .Col2 = a.Col2 + 1, .Row2 = a.Row2 + 1}
            If TypeOf p Is XSSFPicture Then
                ' offsets in EMU
                ca.Dx1 = a.Dx1 \ 9525 : ca.Dy1 = a.Dy1 \ 9525 : ca.Dx2 = a.Dx2 \ 9525 : ca.Dy2 = a.Dy2 \ 9525
            Else
                ' offsets in 1/1024 of the column width and 1/256 of the row height
                ca.Dx1 = CInt(a.Dx1 / 1024.0 * GetColWidth(ca.Col1, True) * 7 / 256) : ca.Dx2 = CInt(a.Dx2 / 1024.0 * GetColWidth(ca.Col2, True) * 7 / 256)
                ca.Dy1 = CInt(a.Dy1 / 256.0 * GetRowHeight(ca.Row1, True) / 15) : ca.Dy2 = CInt(a.Dy2 / 256.0 * GetRowHeight(ca.Row2, True) / 15)
            End If
            Return New TImageProperties With {.Anchor = ca, .ShapeName = If(TypeOf p Is XSSFPicture, CType(p, XSSFPicture).Name, CType(p, HSSFPicture).ShapeName)}
        End Function

        ''' <summary>Drawing objects other than pictures are not read: always 0.</summary>
        Public ReadOnly Property ObjectCount As Integer
            Get
                ' Pictures and other drawing objects are not counted here. FlexCel counts every
                ' drawing object on the sheet, pictures included.
                Return 0
            End Get
        End Property

        Public Function GetObjectProperties(index As Integer, getShapeOptions As Boolean) As TShapeProperties
            ' Every index throws here, while FlexCel returns the properties of the object at a
            ' valid index. RenderObject below behaves the same way.
            Throw New ArgumentOutOfRangeException("index")
        End Function

        Public Function RenderObject(index As Integer) As TUIImage
            Throw New ArgumentOutOfRangeException("index")
        End Function
#End Region
    End Class

End Namespace

Namespace FlexCel.XlsAdapter

    ''' <summary>An Excel file (.xls or .xlsx) read and written through NPOI.</summary>
    Public Class XlsFile
        Inherits FlexCel.Core.ExcelFile

        Public Sub New()
            MyBase.New(False)
        End Sub

        Public Sub New(allowOverwritingFiles As Boolean)
            MyBase.New(allowOverwritingFiles)
        End Sub
    End Class

End Namespace
