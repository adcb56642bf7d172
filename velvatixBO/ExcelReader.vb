' Reads data out of a FlexCel workbook held in _xls, steered by the workbook's defined names.
' Named ranges can be listed as SimpleInfo entries, read one cell at a time with date detection,
' gathered into dictionaries, or scanned for cells whose comment or formula starts with
' =TT_VELSARIA. Names with prefixes such as d__, f__, fn__, fd__ or i__ become FieldReader mapping
' fields, and ReadToDataTable uses their families to choose between ReadMappingRanges and
' ReadExcelRange and to build a MasterDetailSet. One of the constructors must set _xls first,
' because every method reads through it.
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports velvatix.Helper
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Partial Public Class ExcelReader
    ''' <summary>
    ''' Workbook shared by every method; ReadDrillDownableCells changes its ActiveSheet, and that
    ''' change persists for later calls.
    ''' </summary>
    Dim _xls As XlsFile

    Public _burnDownFormula As Boolean = True
    Public _readHtmlText As Boolean = False
    ''' <summary>
    ''' Uses the caller's workbook object as is, so state such as the active sheet is shared with
    ''' the caller.
    ''' </summary>
    Sub New(ByVal pXls As XlsFile)
        _xls = pXls
    End Sub
    ''' <summary>
    ''' Opens the file by path; any error from Open propagates out of the constructor.
    ''' </summary>
    Sub New(ByVal ExcelFileName As String)
        _xls = New XlsFile
        _xls.Open(ExcelFileName)
    End Sub

    ''' <summary>
    ''' LookUp packs the range position into text; with FlexCel's 1-based indexes, a name covering
    ''' B3 on sheet 2 gives "Sheet2,Top3,Left2,Right2,Bottom3".
    ''' </summary>
    Public Function GetNameInfos() As List(Of SimpleInfo)
        Return _xls.GetNameRanges.Select(Function(nr) New SimpleInfo With
                                                {._Code = nr.Name, ._Description = nr.Comment,
                                                ._LookUp = String.Format("Sheet{0},Top{1},Left{2},Right{3},Bottom{4}", nr.SheetIndex, nr.Top, nr.Left, nr.Right, nr.Bottom)}).ToList
    End Function
    Public Function GetNameInfos_SingleCell() As List(Of SimpleInfo)
        ' Keeps only single-cell names tied to a sheet; names with SheetIndex 0 or less, which
        ' ReadCell treats as formula-only, are dropped.
        Return _xls.GetNameRanges.Where(Function(nr) nr.IsOneCell AndAlso nr.SheetIndex > 0).Select(Function(nr) New SimpleInfo With
                                       {._Code = nr.Name, ._Description = nr.Comment,
                                           ._LookUp = String.Format("Sheet{0},Top{1},Left{2},Right{3},Bottom{4}", nr.SheetIndex, nr.Top, nr.Left, nr.Right, nr.Bottom)}).ToList
    End Function
    Public Function GetNameInfos_FormControl() As List(Of SimpleInfo)
        ' Also drops names that start and end with an underscore and have at least one character
        ' between, so "_total_" is excluded while "_total" is kept.
        Return _xls.GetNameRanges.Where(Function(nr) nr.IsOneCell AndAlso nr.SheetIndex > 0 AndAlso Not nr.Name.MatchesRegExp("^_.+_$")).Select(Function(nr) New SimpleInfo With
                                       {._Code = nr.Name, ._Description = nr.Comment,
                                           ._LookUp = String.Format("Sheet{0},Top{1},Left{2},Right{3},Bottom{4}", nr.SheetIndex, nr.Top, nr.Left, nr.Right, nr.Bottom)}).ToList
    End Function
    Public Function HasNameRange(ByVal theNameRange As String) As Boolean
        Return _xls.GetNames.Contains(theNameRange)
    End Function
    ''' <summary>
    ''' Recurses until GuessNextString yields a name that is not yet a column of dt, so the result
    ''' never collides with an existing column.
    ''' </summary>
    Private Shared Function NextColName(ByVal colname As String, ByVal dt As DataTable) As String
        If dt.Columns.Contains(colname) Then
            Return NextColName(StrUtilities.GuessNextString(colname), dt)
        Else
            Return colname
        End If
    End Function
    Public Function ReadDrillDownableCells(ByVal NameRange As String) As Dictionary(Of String, Dictionary(Of Integer, String))
        ' Treats the range's top row as headers: each column becomes a key mapping the zero-based
        ' data-row offset to a compressed tag. For a range B5:C9, a tag found in row 7 is stored
        ' under 7 - 5 - 1 = 1. Returns an empty dictionary when there is no workbook or no such
        ' name.
        Dim _qdb As New Dictionary(Of String, Dictionary(Of Integer, String))

        If _xls Is Nothing Then Return _qdb
        If _xls.GetNames.Contains(NameRange) = False Then Return _qdb
        Try
            Dim nr As TXlsNamedRange = _xls.GetNamedRange(NameRange, 0)
            ' The GetStringFromCell, GetComment and GetCellValue overloads used below take no
            ' sheet index, so they read whichever sheet is active.
            _xls.ActiveSheet = nr.SheetIndex
            For col As Integer = nr.Left To nr.Right
                Dim theCol As String = String.Empty
                Dim gridcol As New Dictionary(Of Integer, String)
                ' This loop reads only the top row and then exits; gridcol is stored before it is
                ' filled, so later Adds reach the dictionary entry through the same reference.
                For row As Integer = nr.Top To nr.Bottom
                    Dim mycell As TRichString = _xls.GetStringFromCell(row, col)
                    ' Duplicate or blank headers still get distinct keys: a second "Qty" header
                    ' becomes whatever GuessNextString derives from "Qty".
                    theCol = NextColName(mycell.Value.Trim, _qdb)
                    _qdb.Add(theCol, gridcol)
                    Exit For
                Next
                For row As Integer = nr.Top + 1 To nr.Bottom
                    Dim mycm As TRichString = _xls.GetComment(row, col)
                    ' A cell comment starting with =TT_VELSARIA takes precedence over the cell's own
                    ' formula, and it is turned into a tag by Formula2Tag rather than
                    ' ResolveFormula2Tag.
                    If mycm IsNot Nothing AndAlso mycm.Value.MatchesRegExp("^=TT_VELSARIA") Then
                        Dim formula As String = mycm.Value
                        Dim theTag As String = FlexelReporter.Formula2Tag(_xls, formula)
                        gridcol.Add(row - nr.Top - 1, Compressor.Compress(theTag))
                    Else
                        ' Rows with no formula, or with a formula not starting with =TT_VELSARIA,
                        ' add nothing, so the offsets in gridcol can have gaps.
                        Dim inw As Integer = 0
                        Dim theCellValue As Object = _xls.GetCellValue(row, col, inw)
                        If theCellValue IsNot Nothing AndAlso TypeOf theCellValue Is FlexCel.Core.TFormula Then
                            Dim theFormula As FlexCel.Core.TFormula = theCellValue
                            If theFormula.Text.MatchesRegExp("^=TT_VELSARIA") Then
                                Dim formula As String = theFormula.Text
                                Dim theTag As String = FlexelReporter.ResolveFormula2Tag(_xls, formula)
                                gridcol.Add(row - nr.Top - 1, Compressor.Compress(theTag))
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Whatever columns and tags were added before the failure remain in the returned
            ' dictionary.
            TextLogger.Log("Read drilldownable query failed")
            TextLogger.Log(ex)
        End Try
        Return _qdb
    End Function
    Private Shared Function NextColName(ByVal colname As String, ByVal dt As Dictionary(Of String, Dictionary(Of Integer, String))) As String
        ' Same collision-avoiding rename as the DataTable overload, applied to dictionary keys.
        If dt.ContainsKey(colname) Then
            Return NextColName(StrUtilities.GuessNextString(colname), dt)
        Else
            Return colname
        End If
    End Function
    ''' <param name="pDataGroup">a string contains "." -> read field map from excel sheet only
    ''' mdp.master (Master Detail Table mdp in master data group) IndepentItem? (in a detail table)
    ''' or grid table only like gridtable
    ''' or leaf field groupTable.leaffield
    ''' If EmtyString or no parameter -> return all leaf field in the Map sheet
    ''' </param>
    ''' <returns>list of FieldMap declare in 1 sheet(Map)</returns>
    Public Function GetMapFields(Optional ByVal pDataGroup As String = "") As List(Of FieldReader)
        ' A name qualifies when it starts with d, f, fn, fd or i, optionally followed by digits,
        ' then "__", as in "f2__". With a data group, the name must also contain "__" + group +
        ' "." with the dots escaped, so "mdp.master" matches "f__mdp.master.qty". FieldReaders
        ' whose SheetNo falls outside 1..SheetCount are skipped.
        Dim _f As New List(Of FieldReader)
        For Each s As String In _xls.GetNames
            If s.MatchesRegExp("^d__|^d[0-9]*__") OrElse s.MatchesRegExp("^f__|^fn__|^fd__|^f[0-9]*__|^fn[0-9]*__|^fd[0-9]*__") OrElse s.MatchesRegExp("^i__|^i[0-9]*__") Then
                If String.IsNullOrEmpty(pDataGroup) Then

                    Dim m As New FieldReader(s, _xls)
                    If m.SheetNo <= _xls.SheetCount AndAlso m.SheetNo > 0 Then
                        _f.Add(m)
                    End If
                Else
                    If s.MatchesRegExp("__" & pDataGroup.Replace(".", "\.") & "\.") Then
                        Dim m As New FieldReader(s, _xls)
                        If m.SheetNo <= _xls.SheetCount AndAlso m.SheetNo > 0 Then
                            _f.Add(m)
                        End If
                    End If
                End If
            End If
        Next
        Return _f
    End Function

    ''' <summary>
    ''' Return list of data group ex: master data group, grid data group (m, g)
    ''' </summary>
    Public Function GetMapDataGroup() As List(Of SimpleInfo)
        ' Builds every FieldReader again on each call and returns one entry per distinct Family,
        ' keeping the order of first appearance.
        Dim l As List(Of String) = GetMapFields().Select(Function(map) _
        map.MapToField.Family).Distinct.ToList
        Return l.Select(Function(itm) New SimpleInfo With {._Code = itm,
                                                           ._Description = "Data group: " & itm}).ToList
    End Function

    ''' <summary>
    ''' Creates one typed, empty column per distinct leaf: FieldType "n" gives Decimal, "d" gives
    ''' DateTime, anything else gives String. When two readers share a leaf name, the first one
    ''' decides the column type.
    ''' </summary>
    Private Function BuildEmptyTable(readers As List(Of FieldReader)) As DataTable
        Dim dr As New DataTable("importdata")
        Dim lstLeaf As New List(Of String)
        Dim lstColName As New List(Of String)
        For Each _r As FieldReader In readers
            If Not lstLeaf.Contains(_r.MapToField) Then
                Dim dcol As New DataColumn
                dcol.ColumnName = _r.MapToField.Leaf

                If Not lstColName.Contains(dcol.ColumnName) Then
                    Select Case _r.FieldType.ToLower
                        Case "n"
                            dcol.DataType = GetType(Decimal)
                        Case "d"
                            dcol.DataType = GetType(DateTime)
                        Case Else
                            dcol.DataType = GetType(String)
                    End Select
                    dr.Columns.Add(dcol)
                    lstColName.Add(dcol.ColumnName)
                End If
                lstLeaf.Add(_r.MapToField)
            End If
        Next
        Return dr
    End Function

    ''' <summary>
    ''' Read a range in excel file to DataTable
    ''' </summary>
    Public Function ReadExcelRange(ByVal NameRange As String) As DataTable
        ' Both guards go through ExceptionThower.BusinessRuleStop, for a missing workbook and for
        ' an unknown name.
        If _xls Is Nothing Then
            ExceptionThower.BusinessRuleStop("No Excel File to read")
        End If
        If _xls.GetNames.Contains(NameRange) = False Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Name range {0} doesn't exists"), NameRange)
        End If
        Dim nr As TXlsNamedRange = _xls.GetNamedRange(NameRange, 0)
        ' Resolves the name to sheet and bounds, then reads by position, passing the name along.
        Return ReadExcelRange(nr.SheetIndex, nr.Left, nr.Top, nr.Right, nr.Bottom, NameRange)
    End Function

    ''' <summary>
    ''' Read data from excel sheet. Design Exl map must be declare map field to exactly excel cell because
    ''' server will not pass the file to client.
    ''' Return object[][row][colindex] using to insert into daTable if Map has identify key field
    ''' Else return Dictionary (key rdc, value object[][row][colindex] so that app can binding key field value
    ''' </summary>
    '''     range        range name
    '''     detail       begin of detail table name
    '''     detail_indepentItem -> Add indepent table here so that it will read indepent table also
    '''     header       header table name
    Public Function ReadToDataTable(ByVal dic As Dictionary(Of String, String)) As Object
        ' Returns Nothing when there is no workbook or nothing could be read. Otherwise it returns
        ' the single table read for "range", a MasterDetailSet, or the result of reading all
        ' mapping ranges.
        Dim _result As Object = Nothing
        If _xls IsNot Nothing Then
            Dim mapFields As List(Of FieldReader) = GetMapFields()
            Dim DataGroups As List(Of String) = mapFields.Select(Function(map) map.MapToField.Family.Trim).Distinct.ToList
            Dim readRange As String = String.Empty
            If dic.ContainsKey("range") Then
                readRange = dic("range")
            End If
            ' A "range" entry overrides every other key: a defined name is read as a plain range,
            ' and any other text is read as a mapping data group.
            If Not String.IsNullOrEmpty(readRange) Then
                If _xls.GetNames.Contains(readRange) Then
                    _result = ReadExcelRange(readRange)
                Else
                    _result = ReadMappingRanges(readRange)
                End If
            Else
                Dim _headerTable As String = String.Empty
                If dic.ContainsKey("header") Then
                    _headerTable = dic("header")
                End If

                Dim _detailTable As String = String.Empty
                If dic.ContainsKey("detail") Then
                    _detailTable = dic("detail")
                End If
                'detail_Item1 = rangeName_Item1
                'detail_Item2 = rangeName_Item2
                Dim dicd As New Dictionary(Of String, String)
                ' Collects extra tables from keys such as "detail_Item1", stored as "Item1";
                ' entries with an empty value or the bare key "detail_" are ignored, and the first
                ' value for a suffix wins.
                For Each d As KeyValuePair(Of String, String) In dic
                    If d.Key.StartsWith("detail_") AndAlso Not String.IsNullOrEmpty(d.Value) Then
                        Dim _key As String = Regex.Replace(d.Key, "^detail_", String.Empty)
                        If Not String.IsNullOrEmpty(_key) AndAlso Not dicd.ContainsKey(_key) Then
                            dicd.Add(_key, d.Value)
                        End If
                    End If
                Next
                'Return master table, detail table and multi indepent table
                Dim mdset As New MasterDetailSet
                Dim _masterTable As DataTable = Nothing
                If Not String.IsNullOrEmpty(_headerTable) Then
                    ' Here and for the detail tables, a value that is a mapping family is read
                    ' with ReadMappingRanges, and any other value is read as a named range.
                    If DataGroups.Contains(_headerTable) Then
                        _masterTable = ReadMappingRanges(_headerTable)
                    Else
                        _masterTable = ReadExcelRange(_headerTable)
                    End If
                    mdset._master = _masterTable
                End If
                Dim _detailtbl As DataTable = Nothing
                If Not String.IsNullOrEmpty(_detailTable) Then
                    If DataGroups.Contains(_detailTable) Then
                        _detailtbl = ReadMappingRanges(_detailTable)
                    Else
                        _detailtbl = ReadExcelRange(_detailTable)
                    End If
                    mdset._detail = _detailtbl
                End If
                ' Extra detail tables are read only when a header table is also named; otherwise
                ' the detail_ entries are ignored.
                If dicd.Count > 0 AndAlso Not String.IsNullOrEmpty(_headerTable) Then
                    For Each dd As KeyValuePair(Of String, String) In dicd
                        Dim dc As DataTable
                        If DataGroups.Contains(dd.Value) Then
                            dc = ReadMappingRanges(dd.Value)
                        Else
                            dc = ReadExcelRange(dd.Value)
                        End If
                        dc.TableName = dd.Key
                        mdset.AddDetailTable(dd.Key, dc)
                    Next
                End If
                ' When neither header nor detail produced data, it falls back to reading every
                ' mapping range with an empty group, but only if the workbook declares any map
                ' fields.
                If mdset.HasNoData Then
                    If mapFields.Count > 0 Then
                        _result = ReadMappingRanges(String.Empty)
                    Else
                        _result = Nothing
                    End If
                Else
                    _result = mdset
                End If
            End If
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Returns the distinct trimmed values of the range's left column in first-seen order. A
    ''' defined name is read on its own sheet; any other text is parsed as a cell reference on the
    ''' active sheet. Error values are skipped and empty cells add a single "", so the values "A",
    ''' empty, " A ", #N/A give ["A", ""].
    ''' </summary>
    Public Function ReadCellsInTheFirstColumn(ByVal range As String) As List(Of String)
        Dim rnd As New List(Of String)
        Dim col As Integer
        Dim sheetIdx As Integer = _xls.ActiveSheet
        Dim r As TXlsCellRange
        If _xls.GetNames.Contains(range) Then
            r = _xls.GetNamedRange(range, 0)
            sheetIdx = CType(r, TXlsNamedRange).SheetIndex
        Else
            r = New TXlsCellRange(range)
        End If
        Dim inw As Integer
        Dim theValue As Object
        For row As Integer = r.Top To r.Bottom
            col = r.Left
            theValue = _xls.GetCellValue(sheetIdx, row, col, inw)
            If TypeOf theValue Is TFlxFormulaErrorValue Then
            ElseIf theValue Is Nothing Then
                If rnd.Contains(String.Empty) = False Then rnd.Add(String.Empty)
            Else
                If rnd.Contains(theValue.ToString.Trim) = False Then
                    rnd.Add(theValue.ToString.Trim)
                End If
            End If
        Next
        Return rnd
    End Function
    Public Function ReadCell(ByVal range As String, Optional EmptyValue As String = "") As String
        TextLogger.Debug("Reading range {0}", range)
        ' Only a single-cell name with exactly this text is used; the first match wins. The Object
        ' from the private overload is converted to String on return.
        Dim myRanges As List(Of TXlsNamedRange) = _xls.GetNameRanges.Where(Function(nr) nr.IsOneCell AndAlso nr.Name = range).ToList
        If myRanges.Count > 0 Then
            Return ReadCell(myRanges(0), EmptyValue)
        Else
            Return EmptyValue
        End If

    End Function
    Private Function ReadCell(ByVal itm As TXlsNamedRange, Optional EmptyValue As String = "") As Object
        ' A name not tied to a sheet has no cell, so its formula text is returned, or EmptyValue
        ' when that is null.
        If itm.SheetIndex <= 0 Then
            Return Nz(itm.RangeFormula, EmptyValue)
        Else
            Return ReadCell(itm.SheetIndex, itm.Left, itm.Top, EmptyValue)
        End If
    End Function
    ''' <summary>
    ''' Takes the column before the row, unlike GetCellValue and ReadBackColor, so callers must pass
    ''' Left then Top. Empty and error cells give EmptyValue, and formulas give their cached Result
    ''' without date detection.
    ''' </summary>
    Private Function ReadCell(ByVal sheetIdx As Integer, ByVal cIndex As Integer, ByVal RowIdx As Integer, Optional EmptyValue As String = "") As Object
        Dim inw As Integer = 0
        Dim theValue As Object = _xls.GetCellValue(sheetIdx, RowIdx, cIndex, inw)
        TextLogger.Debug("Reading at sheet {0},col {1}, row {2}: {3}", sheetIdx, cIndex, RowIdx, DNz(theValue, "Nothing"))
        If theValue Is Nothing OrElse TypeOf theValue Is TFlxFormulaErrorValue Then
            Return EmptyValue
        ElseIf TypeOf theValue Is TFormula Then
            Dim f As TFormula = theValue
            Return f.Result

        ElseIf TypeOf theValue Is Double Then
            Dim isDate As Boolean
            Dim hasCurrency As Boolean
            ' The formatted text is thrown away; this call is made only for its isDate flag.
            TFlxNumberFormat.FormatValue(theValue, _xls.GetFormat(inw).Format, New TUIColor, _xls, isDate, hasCurrency).ToString()
            ' A serial number in a date-formatted cell comes back as "yyyy-MM-dd" text; other
            ' numbers stay Double.
            If isDate Then
                TextLogger.Debug("Return date {0}", Date.FromOADate(theValue).ToString("yyyy-MM-dd"))
                Return Date.FromOADate(theValue).ToString("yyyy-MM-dd")
            Else
                Return theValue
            End If
        Else
            Return theValue
        End If
    End Function
    Private Function ReadBackColor(ByVal sheetIdx As Integer, ByVal RowIdx As Integer, ByVal cIndex As Integer) As String
        ' Uses the visible format of the cell and returns the fill pattern's foreground color as
        ' an HTML color string; arguments are row before column.
        Dim theCellFormat As TFlxFormat = _xls.GetCellVisibleFormatDef(sheetIdx, RowIdx, cIndex)
        Return ColorTranslator.ToHtml(theCellFormat.FillPattern.FgColor.ToColor(_xls))
    End Function
    Private Function ReadForeColor(ByVal sheetIdx As Integer, ByVal RowIdx As Integer, ByVal cIndex As Integer) As String
        ' Same lookup as ReadBackColor, but returns the font color.
        Dim theCellFormat As TFlxFormat = _xls.GetCellVisibleFormatDef(sheetIdx, RowIdx, cIndex)
        Return ColorTranslator.ToHtml(theCellFormat.Font.Color.ToColor(_xls))
    End Function
    Public Function ReadToDictionary(Optional ByVal SingleCellOnly As Boolean = True) As Dictionary(Of String, Object)
        ' The first occurrence of a name wins when names repeat. Single cells are always read as
        ' values. Multi-cell ranges are turned into HTML text only when SingleCellOnly is False,
        ' the range lies on a sheet, the name has no mapping prefix, and it does not contain an
        ' underscore, one character, underscore, as "a_b_c" does.
        Dim theDic As New Dictionary(Of String, Object)
        For Each namedRange As TXlsNamedRange In _xls.GetNameRanges
            If Not theDic.ContainsKey(namedRange.Name) Then
                If namedRange.IsOneCell Then
                    theDic.Add(namedRange.Name, ReadCell(namedRange))
                Else
                    If SingleCellOnly OrElse namedRange.SheetIndex <= 0 OrElse namedRange.Name.MatchesRegExp("_[A-Za-z0-9,_,\.]_") OrElse namedRange.Name.MatchesRegExp("^d__|^d[0-9]*__") OrElse namedRange.Name.MatchesRegExp("^f__|^fn__|^fd__|^f[0-9]*__|^fn[0-9]*__|^fd[0-9]*__") OrElse namedRange.Name.MatchesRegExp("^i__|^i[0-9]*__") Then
                        'Skip
                    Else
                        'Read all range only what's in the input one sheet
                        Dim rtfValue As String = New Xls2Htm(_xls, String.Empty).ReadRangeTo_HtmlText(namedRange.Name)
                        theDic.Add(namedRange.Name, rtfValue)
                    End If
                End If
            End If
        Next
        Return theDic
    End Function
    Public Function ReadToDictionary(ByVal ReadingRanges As List(Of String)) As Dictionary(Of String, Object)
        ' Reads only the names listed in ReadingRanges, or every name when the list is Nothing;
        ' mapping prefixes are not filtered out here. Multi-cell ranges that are not tied to a
        ' sheet are skipped.
        Dim theDic As New Dictionary(Of String, Object)
        For Each namedRange As TXlsNamedRange In _xls.GetNameRanges
            If ReadingRanges Is Nothing OrElse ReadingRanges.Contains(namedRange.Name) Then
                If Not theDic.ContainsKey(namedRange.Name) Then
                    If namedRange.IsOneCell Then
                        theDic.Add(namedRange.Name, ReadCell(namedRange))
                    ElseIf namedRange.SheetIndex > 0 Then
                        Dim rtfValue As String = New Xls2Htm(_xls, String.Empty).ReadRangeTo_HtmlText(namedRange.Name)
                        theDic.Add(namedRange.Name, rtfValue)
                    End If
                End If
            End If

        Next
        Return theDic
    End Function
    Public Function ReadToDictionary_LowerCaseNameRange(ByVal ReadingRanges As List(Of String)) As Dictionary(Of String, Object)
        ' Matches and stores names in lower case, so ReadingRanges must hold lower-case entries;
        ' "Total" matches only "total". Names that differ only by case collapse into the first one
        ' found.
        Dim theDic As New Dictionary(Of String, Object)
        For Each namedRange As TXlsNamedRange In _xls.GetNameRanges
            If ReadingRanges Is Nothing OrElse ReadingRanges.Contains(namedRange.Name.ToLower) Then
                If Not theDic.ContainsKey(namedRange.Name.ToLower) Then
                    If namedRange.IsOneCell Then
                        theDic.Add(namedRange.Name.ToLower, ReadCell(namedRange))
                    ElseIf namedRange.SheetIndex > 0 Then
                        Dim rtfValue As String = New Xls2Htm(_xls, String.Empty).ReadRangeTo_HtmlText(namedRange.Name)
                        theDic.Add(namedRange.Name.ToLower, rtfValue)
                    End If
                End If
            End If

        Next
        Return theDic

    End Function
End Class
