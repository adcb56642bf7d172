' Extension methods wrap FlexCel workbooks to list and read defined names, read and write cells,
' copy or delete template rows, round-trip workbooks through streams, strings and files, and
' export them to PDF or HTML. Many of the name helpers go through GetNameRanges, so built-in names
' and names whose formula contains #REF! are invisible to them. BandReader turns a named header
' band, possibly with merged cells stacked over several rows, into a tree of ColumnHead objects.
' It walks right across merged blocks and down into the rows under each block.
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports System.IO
Imports velvatix
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.Forms
Imports velvatix.BO.PS
Imports velvatix.UsrMan
Imports System.Text.RegularExpressions

Public Module XlsExtensions
	<Runtime.CompilerServices.Extension()> _
	Public Function GetNameRanges(_xls As XlsFile) As List(Of TXlsNamedRange)
		Dim l As New List(Of TXlsNamedRange)
		Dim ir As Integer
		Dim nr As TXlsNamedRange
		If Not _xls Is Nothing Then
			For ir = 1 To _xls.NamedRangeCount
				nr = _xls.GetNamedRange(ir)
				If nr.BuiltIn = False AndAlso nr.RangeFormula.MatchesRegExp("\#REF\!", True) = False Then
					l.Add(nr)
				End If
			Next
		End If
		Return l
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function GetNames(_xls As XlsFile) As List(Of String)
		Return (From nr In _xls.GetNameRanges Select nr.Name).ToList()
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function GetCellNames(_xls As XlsFile) As List(Of String)
		Return (From nr In _xls.GetNameRanges Where nr.IsOneCell = True Select nr.Name).ToList()
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function GetLookupNames(_xls As XlsFile) As List(Of String)
		Return (From nr In _xls.GetNameRanges Where nr.Name.MatchesRegExp("^lku__", True) Select nr.Name).ToList()
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function ReadCell(pXls As XlsFile, SheetNo As Integer, col As Integer, row As Integer) As String
		Dim outString As String = String.Empty
		Dim obj As Object
		Dim fmt As Integer = 0
		' fmt receives the cell's format index, which the Double branch uses to look up the number
		' format.
		obj = pXls.GetCellValue(SheetNo, row, col, fmt)
		If Not obj Is Nothing Then
			If TypeOf obj Is TFormula Then
				Dim fo As TFormula = CType(obj, TFormula)
				outString = fo.Result.ToString()

			ElseIf TypeOf obj Is Double Then
				Dim isDate As Boolean = False
				Dim isNumber As Boolean = False
				Dim theColor As New TUIColor
				' The formatted text is not kept; the call is made only so FormatValue fills
				' isDate and isNumber from the cell's number format.
				TFlxNumberFormat.FormatValue(obj, pXls.GetFormat(fmt).Format, theColor, pXls, isDate, isNumber).ToString()

				' A flagged value is taken as an OLE Automation date, so 45000.0 comes out as
				' 2023-03-15; an unflagged double keeps up to ten decimals, for example 1.5 gives
				' "1.5".
				If isDate OrElse isNumber Then
					Dim theDate As Date = Date.FromOADate(CType(obj, Double))

					outString = theDate.ToString("yyyy-MM-dd")
				Else
					outString = String.Format("{0:0.##########}", obj)
				End If
			Else
				outString = obj.ToString
			End If
		End If

		Return outString
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Sub WriteCellValue(_xls As XlsFile, CellName As String, value As String)
		Try
			' Only names passing GetNameRanges can be written; a multi-cell or unknown name is
			' silently ignored, and any exception is logged, not thrown.
			If Not _xls Is Nothing AndAlso _xls.GetNames().Contains(CellName) Then
				Dim nr As TXlsNamedRange = _xls.GetNamedRange(CellName, 0)
				If nr.IsOneCell Then
					_xls.SetCellValue(nr.SheetIndex, nr.Top, nr.Left, value)
				End If
			End If
		Catch ex As Exception
			TextLogger.Log(ex)
		End Try
	End Sub

	<Runtime.CompilerServices.Extension()>
	Public Function ReadColumnNames(_xls As XlsFile, NameRange As String) As List(Of String)
		Dim colRepeats As New List(Of String)
		If _xls Is Nothing Then Return colRepeats
		If Not _xls.GetNames().Contains(NameRange) Then Return colRepeats

		Dim nr As TXlsNamedRange = _xls.GetNamedRange(NameRange, 0)
		' The header row is the top row of the named range, and the columns span from its left
		' edge to its right edge.
		Return ReadColumnNames(_xls, nr.SheetIndex, nr.Top, nr.Left, nr.Right)
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function ReadColumnNames(_xls As XlsFile, sheet As Integer, row As Long, ColIdx_Start As Integer, ColIdx_End As Integer) As List(Of String)
		Dim colRepeats As New List(Of String)

		' Remember current active sheet
		Dim currSheet As Integer = _xls.ActiveSheet
		_xls.ActiveSheet = sheet
		For ir As Integer = ColIdx_Start To ColIdx_End
			Dim repeatItem As Integer = 0
			Dim andThen As String = String.Empty
			Dim it As Type = GetType(System.String)

			Dim colName As String = _xls.GetStringFromCell(CInt(row), ir).Value.Trim
			' An empty header becomes "Column" plus its column number, for example "Column5" for
			' column 5.
			If String.IsNullOrEmpty(colName) Then
				andThen = String.Format("Column{0}", ir)
			Else
				If colRepeats.Contains(colName) Then
					' Every name already taken that starts with the repeated header is collected
					' and sorted descending, and the first one seeds GuessNextString, so each
					' entry in the returned list stays unique.
					Dim similar As List(Of String) = (From s As String In colRepeats _
														Where s.MatchesRegExp(String.Format("^{0}[0-9]*", Regex.Escape(colName)), True) _
														Order By s Descending Select s).ToList
					andThen = StrUtilities.GuessNextString(similar(0))
				Else
					andThen = colName
				End If
			End If

			colRepeats.Add(andThen)
		Next
		_xls.ActiveSheet = currSheet

		Return colRepeats
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function ReadCellInfo(pReader As XlsInfoReader, pCellName As String) As CellInfo
		Return pReader.GetSingleCellInfo(pCellName)
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function ReadCellInfo(pReader As XlsInfoReader, sheet As Integer, row As Integer, col As Integer) As CellInfo
		Return pReader.GetSingleCellInfo(sheet, row, col)
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function ReadCellInfo(_xls As XlsFile, pCellName As String) As CellInfo
		' A new XlsInfoReader is built on every call; reading many cells through the XlsInfoReader
		' overloads avoids that repeated setup.
		Dim reader As New XlsInfoReader(_xls, False)
		Return reader.GetSingleCellInfo(pCellName)
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function ReadCellInfo(_xls As XlsFile, sheet As Integer, row As Integer, col As Integer) As CellInfo
		Dim reader As New XlsInfoReader(_xls, False)
		Return reader.GetSingleCellInfo(sheet, row, col)
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function CloneXls(_xls As XlsFile) As XlsFile
		Dim _newXls As XlsFile = New XlsFile(True)
		Using ms As New MemoryStream
			' Saving in the format the file was opened with, then reopening from the same stream,
			' yields a separate workbook object.
			_xls.Save(ms, _xls.FileFormatWhenOpened)
			ms.Position = 0
			_newXls.Open(ms)
		End Using
		Return _newXls
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function SerializeXls(_xls As XlsFile) As String
		If _xls Is Nothing Then Return String.Empty
		Dim _xlsString As String = String.Empty
		Using ms As New MemoryStream
			_xls.Save(ms)
			' An empty save result gives an empty string, the same value returned for a Nothing
			' workbook.
			If ms.Length = 0 Then Return String.Empty
			ms.Position = 0
			_xlsString = GZip.Compress(GZip.Stream2ByteArray(ms, CType(ms.Length, Integer)))
		End Using
		Return _xlsString
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function DeSerializeXls(_xlsString As String) As XlsFile
		Dim _xls As XlsFile = New XlsFile(True)

		Try
			' On failure the error is logged and the new empty workbook is still returned, so
			' callers never receive Nothing here.
			Using ms As New MemoryStream(Compressor.Decompress2Bytes(_xlsString))
				_xls.Open(ms)
			End Using
		Catch ex As Exception
			TextLogger.Log(ex)
		End Try

		Return _xls
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function SaveXlsToFile(_xls As XlsFile, filename As String, ForceFormat As FlexCel.Core.TFileFormats)

		' The returned name may differ from the one passed in, because the extension is rewritten
		' to match the format saved; callers must write to or read from the returned path.
		If ForceFormat = FlexCel.Core.TFileFormats.Automatic Then
			If _xls.FileFormatWhenOpened = FlexCel.Core.TFileFormats.Xlsx OrElse _
				_xls.FileFormatWhenOpened = FlexCel.Core.TFileFormats.Xlsm Then
				' Only a trailing .xls is replaced, ignoring case: "report.XLS" opened as Xlsx is
				' saved as "report.xlsx", while "report.xlsx" stays unchanged.
				filename = Text.RegularExpressions.Regex.Replace(filename, "\.xls$", ".xlsx", RegexOptions.IgnoreCase)
			Else
				' Any other opened format saves with .xls, so "out.xlsx" from a binary workbook
				' becomes "out.xls".
				filename = Text.RegularExpressions.Regex.Replace(filename, "\.xlsx$", ".xls", RegexOptions.IgnoreCase)
			End If
			_xls.Save(filename, _xls.FileFormatWhenOpened)
			Return filename
		End If

		If ForceFormat = FlexCel.Core.TFileFormats.Xlsx Then
			filename = Text.RegularExpressions.Regex.Replace(filename, "\.xls$", ".xlsx", RegexOptions.IgnoreCase)
			_xls.Save(filename, TFileFormats.Xlsx)
			Return filename
		End If

		If ForceFormat = FlexCel.Core.TFileFormats.Xls Then
			filename = Text.RegularExpressions.Regex.Replace(filename, "\.xlsx$", ".xls", RegexOptions.IgnoreCase)
			_xls.Save(filename, TFileFormats.Xls)
			Return filename
		End If

		' If ForceFormat is anything else
		_xls.Save(filename, _xls.FileFormatWhenOpened)
		Return filename
	End Function
	<Runtime.CompilerServices.Extension()> _
	Public Sub RemoveSoldeLioPrefixInFunctions(xls As XlsFile)
		Try
			If xls Is Nothing Then Exit Sub
			' The longer prefix is removed first; removing the shorter one first would leave
			' "_xll." stuck in front of each function name.
			xls.Replace("_xll.SoldeLio.Functions.", "", Nothing, True, True, False)
			xls.Replace("SoldeLio.Functions.", "", Nothing, True, True, False)

		Catch ex As Exception
			TextLogger.Log(ex)
		End Try

		' Recalculation runs even when a replace failed, so formulas reflect whatever text was
		' changed.
		xls.Recalc(True)
	End Sub

	<Runtime.CompilerServices.Extension()> _
	Public Sub InsertRows(_xls As XlsFile, InsertTo_RowIdx As Integer, SourceRowIdx As Integer)
		Dim rowCount As Integer = 1
		If SourceRowIdx <= 0 OrElse InsertTo_RowIdx <= 0 Then Exit Sub
		' The merged block at column 1 of the source row decides how many rows form the template,
		' so a record spanning several merged rows is copied whole.
		Dim theTemplateRowExcelRange As FlexCel.Core.TXlsCellRange = _xls.CellMergedBounds(SourceRowIdx, 1)
		Dim _originalRange As New FlexCel.Core.TXlsCellRange(String.Format("{0}:{1}", theTemplateRowExcelRange.Top, theTemplateRowExcelRange.Bottom))

		' The first call inserts the template rows and copies everything at the target, shifting
		' lower rows down; the second copies formats again onto the same rows without inserting.
		_xls.InsertAndCopyRange(_originalRange, InsertTo_RowIdx, 1, rowCount, TFlxInsertMode.ShiftRangeDown, TRangeCopyMode.AllIncludingDontMoveAndSizeObjects)
		_xls.InsertAndCopyRange(_originalRange, InsertTo_RowIdx, 1, rowCount, TFlxInsertMode.NoneDown, TRangeCopyMode.Formats)

		' Only the first inserted row is unhidden, which lets a hidden template row produce a
		' visible copy.
		_xls.SetRowHidden(InsertTo_RowIdx, False)
	End Sub

	<Runtime.CompilerServices.Extension()> _
	Public Sub DeleteRows(_xls As XlsFile, Deleting_RowIdx As Integer)
		' As in InsertRows, the merged block at column 1 sets the row span, and whole rows are
		' deleted with the rows below moving up.
		Dim theRowExcelRange As FlexCel.Core.TXlsCellRange = _xls.CellMergedBounds(Deleting_RowIdx, 1)
		Dim deletingRange As New FlexCel.Core.TXlsCellRange(String.Format("{0}:{1}", theRowExcelRange.Top, theRowExcelRange.Bottom))

		_xls.DeleteRange(deletingRange, TFlxInsertMode.ShiftRangeDown)

	End Sub

	<Runtime.CompilerServices.Extension()>
	Public Function GetSingleNameRange2Dic(pXls As XlsFile) As Dictionary(Of String, String)
		Dim dict As New Dictionary(Of String, String)
		If pXls Is Nothing Then Return dict
		For Each nr As TXlsNamedRange In pXls.GetNameRanges
			Try
				' With duplicate names the first one read is kept; names covering more than one
				' cell are skipped.
				If Not dict.ContainsKey(nr.Name) Then
					If nr.IsOneCell Then
						' A name with no positive sheet index stores its formula text; otherwise
						' the displayed value from ReadCell is stored, with DNz turning a null
						' into an empty string.
						If nr.SheetIndex <= 0 Then
							dict.Add(nr.Name, nr.RangeFormula)
						Else
							dict.Add(nr.Name, StrUtilities.DNz(pXls.ReadCell(nr.SheetIndex, nr.Left, nr.Top), String.Empty))
						End If
					End If
				End If
			Catch ex As Exception
				' A failure on one name is logged and the loop goes on with the next, so one bad
				' name does not lose the rest.
				TextLogger.Log("failed to read range {0}.{1}", nr.SheetIndex, nr.Name)
				TextLogger.Log(ex)
			End Try
		Next
		TextLogger.Flush()
		Return dict
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function SaveAsPdf(_xls As XlsFile, template As String, Optional previewRange As String = "") As String
		If String.IsNullOrEmpty(template) Then Return String.Empty

		' Formula markup and navigation tags are turned into hyperlinks before export so they
		' appear as links in the output.
		FlexelReporter.ConvertVELSARIAFormular2Hyperlink(_xls, DB.GetDB(velvatixContext.CurrentBECode).ReportServer)
		FlexelReporter.ConvertNavigationTag2Hyperlink(_xls)

		Dim outFilename As String = FlexcelRepository.GetReportPdfFileNameWithTimeStamp(template)
		Dim export As New FlexCel.Render.FlexCelPdfExport
		export.Workbook = _xls
		export.AllowOverwritingFiles = True
		export.Properties.Author = ODInfoList.GetName(velvatixContext.CurrentUserCode)
		export.Properties.Creator = "Lanletec Management Suite"
		export.Properties.Title = template
		' set print range
		If Not String.IsNullOrEmpty(previewRange) Then
			' If the preview name cannot be read, the error is logged and the export proceeds with
			' no print range set.
			Try
				Dim trange As TXlsNamedRange = _xls.GetNamedRange(previewRange, 0)
				export.PrintRangeTop = trange.Top
				export.PrintRangeBottom = trange.Bottom
				export.PrintRangeLeft = trange.Left
				export.PrintRangeRight = trange.Right
			Catch ex As Exception
				TextLogger.Log("Can not read named range: {0}", previewRange)
			End Try
		End If
		export.Compress = True

		' FileMode.Create overwrites an existing file of the same name; the time-stamped name from
		' FlexcelRepository keeps names apart between runs.
		Using stream As New FileStream(outFilename, FileMode.Create)
			export.BeginExport(stream)
			export.ExportAllVisibleSheets(True, outFilename)
			export.EndExport()
		End Using

		Return outFilename
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function SaveAsHtml(_xls As XlsFile, template As String) As String
		If String.IsNullOrEmpty(template) Then Return String.Empty

		FlexelReporter.ConvertVELSARIAFormular2Hyperlink(_xls, DB.GetDB(velvatixContext.CurrentBECode).ReportServer)
		FlexelReporter.ConvertNavigationTag2Hyperlink(_xls)


		Dim outFilename As String = FlexcelRepository.GetReportHtmFileNameWithTimeStamp(template)
		Dim export As New FlexCel.Render.FlexCelHtmlExport(_xls, True)
		export.AllowOverwritingFiles = True
		export.IgnoreSharingViolations = True
		' Images that the export produces go to the report image folder rather than next to the
		' HTML file.
		export.Export(outFilename, FlexcelRepository.GetReportImageFolder())

		Return outFilename
	End Function

	<Runtime.CompilerServices.Extension()>
	Public Function ReadDataFromExcel(Args As velvatixCmdArgs, xls As XlsFile)
		If xls Is Nothing Then Return Nothing

		Dim result = Nothing
		Try
			Dim reader As New ExcelReader(xls)
			reader._burnDownFormula = False
			result = reader.ReadToDataTable(Args.GetDictionary)
			' The table is stored on Args as well as returned; on failure or a Nothing workbook
			' the result is Nothing and Args is left unchanged.
			Args._bo = result
		Catch ex As Exception
			TextLogger.Log(ex)
		End Try
		Return result
	End Function
End Module


''' <summary>
''' The constructor captures the band's bounds once; GetHeaders then builds the header tree from
''' those fields without touching the named range again.
''' </summary>
Public Class BandReader
	Dim _xls As XlsFile
	Dim _headerRange As String
	Dim _sheetIdx As Integer
	Dim _StartRow As Integer
	Dim _StartCol As Integer
	Dim _maxRow As Integer
	Dim _maxCol As Integer
	Public Sub New(xls As XlsFile, nameRange As String)
		_xls = xls
		_headerRange = nameRange

		Try
			Dim rg As TXlsNamedRange = _xls.GetNamedRange(nameRange, 0)
			_sheetIdx = rg.SheetIndex
			_StartRow = rg.Top
			_StartCol = rg.Left
			' Reading starts at the top-left of the merged cell that holds the range's first cell,
			' while the max row and column come from the range's own size.
			Dim bounds = _xls.CellMergedBounds(_StartRow, _StartCol)
			_StartRow = bounds.Top
			_StartCol = bounds.Left

			_maxRow = rg.Top + rg.RowCount - 1
			_maxCol = rg.Left + rg.ColCount - 1
		Catch ex As Exception
			TextLogger.Log("Can not read named range: {0}", nameRange)
			TextLogger.Log(ex)

		End Try
	End Sub
	Public Function GetHeaders() As List(Of ColumnHead)
		Dim l As New List(Of ColumnHead)
		If Not _xls Is Nothing Then
			Dim head = ReadHeader(_StartCol, _StartRow)
			If Not head Is Nothing Then
				l.Add(head)
				Dim h1 = Nothing
				Do
					' Each step resumes from the last header found, so siblings are read left to
					' right until an empty cell or the band's right edge.
					h1 = GetNextHeaderOf(If(h1 Is Nothing, head, h1), _maxCol)
					If Not h1 Is Nothing Then
						l.Add(h1)
					End If
				Loop While Not h1 Is Nothing
			End If

		End If
		Return l
	End Function

	Private Function ReadHeader(ColIdx As Integer, RowIdx As Integer) As ColumnHead
		Dim hn = ReadCell(_xls, _sheetIdx, ColIdx, RowIdx)
		If Not String.IsNullOrEmpty(hn) Then
			Dim head As New ColumnHead(RowIdx, ColIdx) With {.Name = hn}
			Dim bounds = _xls.CellMergedBounds(RowIdx, ColIdx)
			' Children start on the first row below the whole merged block: a header in row 2
			' merged across rows 2 and 3 looks for children in row 4, if that is still inside the
			' band.
			Dim rowBelow = bounds.RowCount + RowIdx
			If rowBelow <= _maxRow Then
				' Children are limited to the parent's merged width, so a parent spanning B:D only
				' collects headers from columns B to D.
				Dim lh = GetHeaders(ColIdx, rowBelow, bounds.Right)
				If Not lh Is Nothing AndAlso lh.Count > 0 Then
					head.Children.AddRange(lh)
				End If
			End If

			Return head
		Else
			' An empty cell returns Nothing, which both ends the sibling walk and marks a leaf
			' with no header.
			Return Nothing
		End If
	End Function
	Private Function GetHeaders(col As Integer, row As Integer, maxcol As Integer) As List(Of ColumnHead)
		Dim l As New List(Of ColumnHead)
		Dim curr As ColumnHead = ReadHeader(col, row)
		If Not curr Is Nothing Then
			l.Add(curr)
			Dim h1 = Nothing
			Do
				h1 = GetNextHeaderOf(If(h1 Is Nothing, curr, h1), maxcol)
				If Not h1 Is Nothing Then
					l.Add(h1)
				End If
			Loop While Not h1 Is Nothing
		End If

		Return l
	End Function
	Private Function GetNextHeaderOf(head As ColumnHead, maxCol As Integer) As ColumnHead
		Dim b = _xls.CellMergedBounds(head._row, head._col)
		' The next header starts after the current merged block: a header at column 2 spanning
		' three columns leads to column 5, and Nothing is returned once that passes maxCol.
		Dim nextCol = b.ColCount + head._col
		If nextCol > maxCol Then
			Return Nothing
		End If
		Return ReadHeader(nextCol, head._row)
	End Function
End Class

Public Class ColumnHead
	''' <summary>
	''' Row and column are the header's sheet position, used by BandReader to find merged bounds and
	''' neighbours.
	''' </summary>
	Friend _row As Integer
	Friend _col As Integer
	Sub New(r As Integer, c As Integer)
		_row = r
		_col = c
	End Sub
	Public Property Name As String = String.Empty
	Public Property Children As New List(Of ColumnHead)

	Public Property ColumnNames As List(Of String)

	Public Overrides Function GetHashCode() As Integer
		' The hash depends only on Name, so two heads with the same text hash alike whatever their
		' position.
		Return Name.GetHashCode()
	End Function

	Public Overrides Function ToString() As String
		Return Name
	End Function
End Class
