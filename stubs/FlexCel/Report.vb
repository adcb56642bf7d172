' Stand-in for FlexCel (TMS, not served here): FlexCel.Report, filling the <#tags> of an Excel template from values, DataTables and user functions.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports FlexCel.Core
Imports NPOI.SS.Formula.PTG
Imports NPOI.SS.UserModel

Namespace FlexCel.Report

    Public Enum TDisposeMode
        DoNotDispose = 1
    End Enum

    ''' <summary>A function templates call as &lt;#Name(arg;arg...)&gt;.</summary>
    Public MustInherit Class TFlexCelUserFunction
        Public MustOverride Function Evaluate(parameters As Object()) As Object
    End Class

    Public Class UserTableEventArgs
        Inherits EventArgs
        Public ReadOnly Property TableName As String
        Public ReadOnly Property Parameters As String
        Friend Sub New(aTableName As String, aParameters As String)
            TableName = aTableName : Parameters = aParameters
        End Sub
    End Class

    Public Class GetImageDataEventArgs
        Inherits EventArgs
        Public Property ImageData As Byte()
    End Class

    ''' <summary>
    ''' Runs a template: in every sheet a name __T__ marks rows repeated once per record of table T (none: the rows go),
    ''' and cell text tags are replaced: &lt;#Var&gt;, &lt;#T.Field&gt;, &lt;#T.*&gt; (all fields, one per column) and &lt;#T.**&gt; (their captions),
    ''' &lt;#Fn(a;b)&gt; (user function), &lt;#Evaluate(formula)&gt;, &lt;#If(cond;a;b)&gt;, &lt;#format cell(Name)&gt; (the format of the
    ''' cell holding Name in the config sheet), &lt;#Column Width(Autofit)&gt;; &lt;#Row Height(..)&gt; is dropped.
    ''' The sheet "&lt;#Config&gt;" is read (each &lt;#User Table(params)&gt; or USER TABLE(params) raises UserTable with the name in the cell to its left) and removed.
    ''' </summary>
    Public Class FlexCelReport
        Private Shared ReadOnly NoValue As New Object
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _tables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _functions As New Dictionary(Of String, TFlexCelUserFunction)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _formats As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _current As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _autofit As New HashSet(Of Integer)
        Private _xls As ExcelFile

        ''' <summary>When True a failing tag writes its error into the cell instead of stopping the run.</summary>
        Public Property ErrorsInResultFile As Boolean
        Public Event UserTable(sender As Object, e As UserTableEventArgs)
        ' Images are not placed by this stand-in, so this is never raised.
        Public Event GetImageData(sender As Object, e As GetImageDataEventArgs)

        Public Sub New(allowOverwritingFiles As Boolean)
        End Sub

        Public Sub SetValue(name As String, value As Object)
            _values(name) = value
        End Sub

        Public Sub AddTable(tableName As String, table As DataTable)
            _tables(tableName) = table
        End Sub

        Public Sub AddTable(tableName As String, table As DataTable, disposeMode As TDisposeMode)
            AddTable(tableName, table)
        End Sub

        Public Sub SetUserFunction(name As String, fn As TFlexCelUserFunction)
            _functions(name) = fn
        End Sub

        Public Sub Run(xls As ExcelFile)
            _xls = xls
            Dim cfg = xls.Wb.GetSheetIndex("<#Config>") + 1
            If cfg > 0 Then ReadConfig(cfg)
            For s = 1 To xls.SheetCount
                If s <> cfg Then RunSheet(s)
            Next
            If cfg > 0 Then xls.DeleteSheet(cfg)
        End Sub

        Private Sub ReadConfig(cfg As Integer)
            For Each r As IRow In _xls.Sheet(cfg)
                For Each c In r.Cells.ToList()
                    If c.CellType <> CellType.String Then Continue For
                    Dim t = c.StringCellValue.Trim()
                    Dim m = Regex.Match(t, "^(?:<#\s*user\s+table\s*\((.*)\)\s*>|user\s+table\s*\((.*)\))$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    If m.Success Then
                        Dim name = If(c.ColumnIndex > 0, _xls.CellText(r.GetCell(c.ColumnIndex - 1)).Trim(), "")
                        Dim params = m.Groups(1).Value & m.Groups(2).Value
                        RaiseEvent UserTable(Me, New UserTableEventArgs(If(name = "", params, name), params))
                    ElseIf t <> "" AndAlso Not t.StartsWith("<#") AndAlso Not _formats.ContainsKey(t) Then
                        _formats(t) = c.CellStyle.Index
                    End If
                Next
            Next
        End Sub

        Private Function Table(name As String) As DataTable
            Dim dt As DataTable = Nothing
            If Not _tables.TryGetValue(name, dt) Then Throw New ArgumentException(String.Format("Table ""{0}"" was not added to the report.", name))
            Return dt
        End Function

        Private Sub RunSheet(s As Integer)
            Dim sh = _xls.Sheet(s)
            _autofit.Clear()
            ExpandStars(sh)
            ' Each band is filled with every row of its own table, working from the lowest band
            ' upward. Nothing here limits a band that lies inside another band to the rows related
            ' to the outer band's current record, whereas the library's master-detail reports show
            ' only the related detail rows.
            Dim bands = Enumerable.Range(1, _xls.NamedRangeCount).Select(Function(i) _xls.GetNamedRange(i)).
                Where(Function(n) n.SheetIndex = s AndAlso n.Top > 0 AndAlso Regex.IsMatch(n.Name, "^__.+__$")).OrderByDescending(Function(n) n.Top).ToList()
            For Each b In bands
                RunBand(s, b)
            Next
            FillRows(s, 1, sh.LastRowNum + 1)
            For Each c In _autofit
                Try
                    sh.AutoSizeColumn(c)
                Catch ex As Exception
                End Try
            Next
        End Sub

        ' <#T.*> and <#T.**> become one cell per field of T, to the right.
        Private Sub ExpandStars(sh As ISheet)
            For Each r As IRow In sh
                For Each c In r.Cells.ToList()
                    If c.CellType <> CellType.String Then Continue For
                    Dim text = c.StringCellValue
                    Dim m = Regex.Match(text, "<#([^<>#]+?)\.(\*\*?)>")
                    If Not m.Success OrElse Not _tables.ContainsKey(m.Groups(1).Value) Then Continue For
                    Dim dt = _tables(m.Groups(1).Value)
                    If dt.Columns.Count = 0 Then c.SetCellValue(text.Replace(m.Value, ""))
                    For i = 0 To dt.Columns.Count - 1
                        Dim col = dt.Columns(i)
                        Dim nc = If(r.GetCell(c.ColumnIndex + i), r.CreateCell(c.ColumnIndex + i))
                        nc.CellStyle = c.CellStyle
                        nc.SetCellValue(text.Replace(m.Value, If(m.Groups(2).Value = "**", col.Caption, "<#" & m.Groups(1).Value & "." & col.ColumnName & ">")))
                    Next
                Next
            Next
        End Sub

        Private Sub RunBand(s As Integer, band As TXlsNamedRange)
            Dim tn = band.Name.Substring(2, band.Name.Length - 4)
            Dim rows = Table(tn).DefaultView.Cast(Of DataRowView)().Select(Function(v) v.Row).ToList()
            Dim h = band.RowCount, top = band.Top
            If rows.Count = 0 Then
                _xls.DeleteRows(s, top, h)
                Return
            End If
            If rows.Count > 1 Then
                Dim delta = (rows.Count - 1) * h
                _xls.InsertRows(s, top + h, delta)
                ExtendRefs(s, top, top + h - 1, delta)
                For k = 1 To rows.Count - 1
                    _xls.CopyRows(s, top, top + h - 1, top + k * h, False)
                Next
            End If
            For k = 0 To rows.Count - 1
                _current(tn) = rows(k)
                FillRows(s, top + k * h, top + k * h + h - 1)
            Next
            _current.Remove(tn)
        End Sub

        ' Names and formulas of the sheet whose range ends inside the band (and starts at or above it) grow with the band.
        Private Sub ExtendRefs(s As Integer, top As Integer, bottom As Integer, delta As Integer)
            For i = 1 To _xls.NamedRangeCount
                Dim nr = _xls.GetNamedRange(i)
                If nr.SheetIndex = s AndAlso nr.Top > 0 AndAlso nr.Top <= top AndAlso nr.Bottom >= top AndAlso nr.Bottom <= bottom Then
                    _xls.Wb.GetNameAt(i - 1).RefersToFormula = _xls.AreaFormula(s, nr.Top, nr.Left, nr.Bottom + delta, nr.Right)
                End If
            Next
            For Each r As IRow In _xls.Sheet(s)
                If r.RowNum >= top - 1 AndAlso r.RowNum <= bottom - 1 Then Continue For
                For Each c In r.Cells
                    If c.CellType <> CellType.Formula OrElse Not c.CellFormula.Contains(":") Then Continue For
                    Dim changed = False
                    Dim f = _xls.EditFormula(c.CellFormula, s,
                        Sub(p)
                            Dim a = TryCast(p, AreaPtg)
                            If a IsNot Nothing AndAlso a.FirstRow <= top - 1 AndAlso a.LastRow >= top - 1 AndAlso a.LastRow <= bottom - 1 Then
                                a.LastRow += delta : changed = True
                            End If
                        End Sub)
                    If changed Then c.SetCellFormula(f.Substring(1))
                Next
            Next
        End Sub

        Private Sub FillRows(s As Integer, firstRow As Integer, lastRow As Integer)
            Dim sh = _xls.Sheet(s)
            For r = firstRow - 1 To lastRow - 1
                Dim row = sh.GetRow(r)
                If row Is Nothing Then Continue For
                For Each c In row.Cells.ToList()
                    If c.CellType <> CellType.String OrElse Not c.StringCellValue.Contains("<#") Then Continue For
                    Dim v As Object
                    Try
                        v = Expand(c.StringCellValue, c)
                    Catch ex As Exception
                        If Not ErrorsInResultFile Then Throw New InvalidOperationException(String.Format("Report error in cell {0}!{1}: {2}", sh.SheetName, New NPOI.SS.Util.CellReference(c).FormatAsString(), ex.Message), ex)
                        v = "#Error: " & ex.Message
                    End Try
                    _xls.SetCellValue(s, r + 1, c.ColumnIndex + 1, v)
                Next
            Next
        End Sub

#Region "Tags"
        ' Index of the ">" closing the tag that starts at p ("<#"); nested tags, quotes and parentheses are skipped.
        Private Shared Function TagEnd(s As String, p As Integer) As Integer
            Dim depth = 0, quoted = False, j = p + 2
            While j < s.Length
                Dim ch = s(j)
                If quoted Then
                    If ch = """"c Then quoted = False
                ElseIf ch = """"c Then
                    quoted = True
                ElseIf ch = "<"c AndAlso j + 1 < s.Length AndAlso s(j + 1) = "#"c Then
                    j = TagEnd(s, j)
                ElseIf ch = "("c Then
                    depth += 1
                ElseIf ch = ")"c Then
                    depth -= 1
                ElseIf ch = ">"c AndAlso depth <= 0 Then
                    Return j
                End If
                j += 1
            End While
            Throw New FormatException("Tag is not closed: " & s.Substring(p))
        End Function

        ' Text with its tags replaced; a text that is one tag alone keeps the tag's value type.
        Private Function Expand(text As String, cell As ICell, Optional literal As Func(Of Object, String) = Nothing) As Object
            Dim parts As New List(Of Object)
            Dim tags = 0, i = 0
            While i < text.Length
                Dim p = text.IndexOf("<#", i, StringComparison.Ordinal)
                If p < 0 Then
                    parts.Add(text.Substring(i))
                    Exit While
                End If
                If p > i Then parts.Add(text.Substring(i, p - i))
                Dim e = TagEnd(text, p)
                Dim v = Tag(text.Substring(p + 2, e - p - 2), cell)
                If v IsNot NoValue Then
                    parts.Add(If(literal Is Nothing, v, literal(v)))
                    tags += 1
                End If
                i = e + 1
            End While
            If parts.Count = 0 Then Return Nothing
            If parts.Count = 1 AndAlso tags = 1 AndAlso literal Is Nothing Then Return parts(0)
            Return String.Concat(parts.Select(Function(x) Convert.ToString(x, CultureInfo.CurrentCulture)))
        End Function

        Private Function Tag(inner As String, cell As ICell) As Object
            Dim t = inner.Trim()
            Dim m = Regex.Match(t, "^([A-Za-z_][\w ]*?)\s*\((.*)\)$", RegexOptions.Singleline)
            If m.Success Then
                Dim args = m.Groups(2).Value
                Select Case Regex.Replace(m.Groups(1).Value.Trim().ToLowerInvariant(), "\s+", " ")
                    Case "format cell"
                        Dim k As Integer
                        If _formats.TryGetValue(args.Trim(), k) Then cell.CellStyle = _xls.Wb.GetCellStyleAt(k)
                        Return NoValue
                    Case "column width"
                        If args.Trim().Equals("autofit", StringComparison.OrdinalIgnoreCase) Then _autofit.Add(cell.ColumnIndex)
                        Return NoValue
                    Case "row height", "user table"
                        Return NoValue
                    Case "evaluate"
                        Return _xls.RecalcExpression("=" & FormulaText(args, cell))
                    Case "if"
                        Dim a = SplitArgs(args)
                        Dim cond = _xls.RecalcExpression("=" & FormulaText(a(0), cell))
                        Dim yes = If(TypeOf cond Is Boolean, CBool(cond), TypeOf cond Is Double AndAlso CDbl(cond) <> 0)
                        Return If(yes, Arg(a(1), cell), If(a.Count > 2, Arg(a(2), cell), Nothing))
                End Select
                Dim fn As TFlexCelUserFunction = Nothing
                If _functions.TryGetValue(m.Groups(1).Value.Trim(), fn) Then Return fn.Evaluate(SplitArgs(args).Select(Function(a) Arg(a, cell)).ToArray())
                ' Any name that is not handled above and was not registered with SetUserFunction
                ' ends up here. So the library's other built-in tags, such as include, are
                ' reported as unknown functions instead of being run.
                Throw New ArgumentException(String.Format("Unknown function ""{0}"".", m.Groups(1).Value.Trim()))
            End If
            Dim dot = t.IndexOf("."c)
            If dot > 0 AndAlso _tables.ContainsKey(t.Substring(0, dot).Trim()) Then Return Field(t.Substring(0, dot).Trim(), t.Substring(dot + 1).Trim())
            Dim v As Object = Nothing
            If _values.TryGetValue(t, v) Then Return If(TypeOf v Is DBNull, Nothing, v)
            Throw New ArgumentException(String.Format("""{0}"" is neither a report variable nor a table field.", t))
        End Function

        ' Field of the band's current record, outside the band of the table's first record.
        Private Function Field(tableName As String, fieldName As String) As Object
            Dim row As DataRow = Nothing
            If Not _current.TryGetValue(tableName, row) Then
                Dim view = _tables(tableName).DefaultView
                If view.Count = 0 Then Return Nothing
                row = view(0).Row
            End If
            Dim col = row.Table.Columns(fieldName)
            If col Is Nothing Then Throw New ArgumentException(String.Format("Table ""{0}"" has no field ""{1}"".", tableName, fieldName))
            Dim v = row(col)
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Function

        ' Arguments are separated by ";" outside quotes, parentheses and nested tags.
        Private Shared Function SplitArgs(args As String) As List(Of String)
            Dim list As New List(Of String)
            Dim depth = 0, quoted = False, start = 0, j = 0
            While j < args.Length
                Dim ch = args(j)
                If quoted Then
                    If ch = """"c Then quoted = False
                ElseIf ch = """"c Then
                    quoted = True
                ElseIf ch = "<"c AndAlso j + 1 < args.Length AndAlso args(j + 1) = "#"c Then
                    j = TagEnd(args, j)
                ElseIf ch = "("c Then
                    depth += 1
                ElseIf ch = ")"c Then
                    depth -= 1
                ElseIf ch = ";"c AndAlso depth = 0 Then
                    list.Add(args.Substring(start, j - start))
                    start = j + 1
                End If
                j += 1
            End While
            list.Add(args.Substring(start))
            Return list
        End Function

        ' An argument: "quoted text", a tag expression, a number or plain text.
        Private Function Arg(a As String, cell As ICell) As Object
            a = a.Trim()
            If a.Length >= 2 AndAlso a.StartsWith("""") AndAlso a.EndsWith("""") AndAlso Not a.Substring(1, a.Length - 2).Replace("""""", "").Contains("""") Then
                Return a.Substring(1, a.Length - 2).Replace("""""", """")
            End If
            If a.Contains("<#") Then Return Expand(a, cell)
            Dim d As Double
            If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return a
        End Function

        ' Formula text with each tag replaced by its value written as a formula literal.
        Private Function FormulaText(text As String, cell As ICell) As String
            Return CStr(Expand(text, cell,
                Function(v)
                    If v Is Nothing Then Return """"""
                    If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
                    If TypeOf v Is Date Then v = CDate(v).ToOADate()
                    If TypeOf v Is String OrElse TypeOf v Is Char Then Return """" & v.ToString().Replace("""", """""") & """"
                    Return Convert.ToString(v, CultureInfo.InvariantCulture)
                End Function))
        End Function
#End Region
    End Class

End Namespace
