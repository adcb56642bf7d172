' Reads a FlexCel workbook and turns its cells, panel ranges, table ranges, images and shapes into
' layout descriptions with pixel positions, colors, data types and lookup sources. GetPanelInfos
' orders the panel names and builds each panel through GetPanelInfo, which calls GetCellInfos for
' the panel's range and then ReadImages. Every cell goes through GetSingleCellInfo, which reads
' value, format and comment and then derives the data type, lookup, coordinates, colors and
' validation. Positions are measured from _baseRow/_baseCol, which each GetCellInfos call resets,
' and _cachedInfoList is shared by all lookups within one GetCellInfos pass. Several methods
' switch ActiveSheet temporarily and restore it afterwards.
Imports FlexCel.XlsAdapter
Imports FlexCel.Core
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace Forms
Public Class XlsInfoReader

    ''' <summary>
    ''' Workbook behind every read. Comments, merge bounds, column widths and validation are read
    ''' from whichever sheet is currently active, so ActiveSheet is switched around those calls.
    ''' </summary>
    Dim _xls As XlsFile
    ''' <summary>
    ''' Divisor that turns FlexCel column width units into display pixels. It is scaled by 100/dpi,
    ''' with 96 used when _dpiX is 0. At 120 dpi the divisor is smaller than at 96, so the same
    ''' width gives more pixels.
    ''' </summary>
    Private _ColMultDisplay As Decimal
    Private _RowMultDisplay As Decimal
    ''' <summary>
    ''' Origin column and row for GetX/GetY. A value of 1 measures from the sheet's first cell; a
    ''' named range moves the origin to its top-left corner.
    ''' </summary>
    Dim _baseRow As Integer = 1
    Dim _baseCol As Integer = 1

    Private _isReadonly As Boolean
    ''' <summary>
    ''' Shared by all instances and read only in the constructor, so it must be set before a reader
    ''' is created. Zero means 96 is used.
    ''' </summary>
    Public Shared _dpiX As Integer = 0
    Public Shared _dpiY As Integer = 0

    ''' <summary>
    ''' Lookup lists keyed by tag for the current GetCellInfos pass. A value can be a SimpleInfo
    ''' list, an IInfo list or Nothing when the tag resolved to a query instead of a list.
    ''' </summary>
    Private _cachedInfoList As Dictionary(Of String, IEnumerable) = New Dictionary(Of String, IEnumerable)

    Public Sub New(ByVal ExcelFile As XlsFile, ByVal ReadonlyMode As Boolean)
        _xls = ExcelFile
        _isReadonly = ReadonlyMode
        _ColMultDisplay = ExcelMetrics.ColMultDisplay(_xls) * 100 / If(_dpiX = 0, 96, _dpiX)
        _RowMultDisplay = ExcelMetrics.RowMultDisplay(_xls) * 100 / If(_dpiY = 0, 96, _dpiY)
    End Sub

    ''' <summary>
    ''' Visits only the cells the active sheet actually stores, so empty cells are skipped cheaply.
    ''' c is an index into the row's used cells, and ColFromIndex maps it to the real column. For
    ''' example, a row holding B and F gives ColCountInRow 2, and indexes 1 and 2 map to columns 2
    ''' and 6.
    ''' </summary>
    Public Function GetCellInfos() As List(Of Forms.CellInfo)

        Dim list As New List(Of CellInfo)

        Dim row_count As Integer = _xls.RowCount

        ' Coordinates for a whole-sheet read are measured from A1.
        _baseCol = 1
        _baseRow = 1

        ' Clears lookups from an earlier pass so they are rebuilt against the current workbook
        ' state.
        _cachedInfoList.Clear()

        For r As Integer = 1 To row_count
            For c As Integer = 1 To _xls.ColCountInRow(r)
                Dim actual_col As Integer = _xls.ColFromIndex(r, c)
                Dim info As CellInfo = GetSingleCellInfo(_xls.ActiveSheet, r, actual_col)
                If info IsNot Nothing AndAlso info.CanAccessCellInfo() Then
                    list.Add(info)
                End If
            Next
        Next

        ' Runs after the list is complete because it assigns groups by checking every collected
        ' cell against every group range.
        SetTabGroup(list)

        Return list

    End Function

    Public Function GetCellInfos(ByVal pNameRange As String) As List(Of Forms.CellInfo)

        Dim list As New List(Of CellInfo)

        Dim nr As TXlsNamedRange = _xls.GetNamedRange(pNameRange, 0)

        ' Cells are positioned relative to the range's top-left corner. A cell in the first column
        ' gets X1 = 0 because RealColWidth(base, base-1) sums nothing.
        _baseCol = nr.Left
        _baseRow = nr.Top

        ' The range's sheet stays active after this method returns. Later calls that depend on
        ' ActiveSheet, including GetSingleCellInfo's post-restore steps, therefore read this
        ' sheet.
        _xls.ActiveSheet = nr.SheetIndex

        _cachedInfoList.Clear()

        ' Visits every cell in the rectangle; GetSingleCellInfo returns Nothing for cells not
        ' worth showing.
        For r As Integer = nr.Top To nr.Bottom
            For c As Integer = nr.Left To nr.Right
                Dim info As CellInfo = GetSingleCellInfo(nr.SheetIndex, r, c)
                If info IsNot Nothing AndAlso info.CanAccessCellInfo() Then
                    list.Add(info)
                End If
            Next
        Next

        SetTabGroup(list)

        Return list

    End Function

    ''' <summary>
    ''' Resolves a name to its top-left cell. Any exception is logged and swallowed, and info is
    ''' returned as it stood at that point, which is Nothing if the name lookup failed.
    ''' </summary>
    Public Function GetSingleCellInfo(ByVal pCellName As String) As Forms.CellInfo

        Dim info As CellInfo = Nothing

        Try
            Dim nr As TXlsNamedRange = _xls.GetNamedRange(pCellName, 0)

            info = GetSingleCellInfo(nr.SheetIndex, nr.Top, nr.Left)

            If info IsNot Nothing AndAlso info.CanAccessCellInfo() Then
                ' The range name replaces both the generated name and the field mapping, so the
                ' cell binds by its defined name.
                info.Name = nr.Name
                info.MappedToField = nr.Name
            End If

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

        Return info

    End Function

    Public Function GetSingleCellInfo(ByVal sheet As Integer, ByVal row As Integer, ByVal col As Integer) As CellInfo

        If _xls Is Nothing Then Return Nothing

        Dim saved_sheet As Integer = _xls.ActiveSheet
        _xls.ActiveSheet = sheet

        Dim num_format_index As Integer
        ' num_format_index is filled by the call and later picks the number format used to render
        ' Text.
        Dim v As Object = _xls.GetCellValue(sheet, row, col, num_format_index)
        Dim comment As TRichString = _xls.GetComment(row, col)

        Dim format As TFlxFormat = ReadCellFormat(sheet, row, col)

        _xls.ActiveSheet = saved_sheet

        ' Keeps only the top-left cell of a merge (ReadCellFormat returns Nothing otherwise) that
        ' also has a non-empty value, is unlocked, carries a comment or holds a formula. An empty,
        ' locked cell with no comment yields Nothing.
        If format Is Nothing OrElse (StrUtilities.DNz(v, String.Empty).Length <> 0 OrElse format.Locked = False OrElse comment.Length <> 0 OrElse TypeOf v Is TFormula) = False Then
            Return Nothing
        End If

        Dim info As CellInfo = CellInfo.GetCellInfo(sheet, row, col, _isReadonly)

        'Conditional formatted
        Dim conditionalFormatCheck As TFlxFormat = _xls.ConditionallyModifyFormat(format, row, col)
        ' A non-Nothing result means a conditional rule changes the look, and that format replaces
        ' the base one. Colors and borders later come from info.Format, so they follow the
        ' conditional format.
        If conditionalFormatCheck IsNot Nothing Then
            info.Format = conditionalFormatCheck
            info._havingNewConditionalFormat = True
        Else
            info.Format = format
            info._havingNewConditionalFormat = False
        End If

        ' now we have the actual value of the cell.
        ' we need to check if it is a formula
        If TypeOf (v) Is TFormula Then
            Dim f As TFormula = v
            info._value = f.Result
            info.Formula = f.Text
        Else
            info._value = v
        End If

        Dim formatString As String = _xls.GetFormat(num_format_index).Format
        Dim hasDate As Boolean
        Dim hasTime As Boolean
        ' FormatValue renders the display text and also reports, through hasDate and hasTime,
        ' whether the number format shows date or time parts. The fallback branch below uses those
        ' flags.
        info.Text = TFlxNumberFormat.FormatValue(info._value, formatString, info._foreColor, _xls, hasDate, hasTime).ToString()

        ' An explicit number format string decides the type through the regex rules. Only when it
        ' is empty do the date/time flags decide, and then only for numeric values. If the string
        ' matches no rule, the type set by CellInfo.GetCellInfo is kept.
        If Not String.IsNullOrEmpty(info.Format.Format) Then
            DetectCellDataTypeBaseOnFormatString(info)
        Else
            If TypeOf (info._value) Is Double Then
                ' For example, a serial number whose format shows both a date and a time becomes
                ' Date; a date only becomes SDate.
                If hasDate AndAlso hasTime Then
                    info._cellDataType = CellDataType.Date
                ElseIf hasDate Then
                    info._cellDataType = CellDataType.SDate
                ElseIf hasTime Then
                    info._cellDataType = CellDataType.STime
                Else
                    info._cellDataType = CellDataType.Number
                End If
            Else
                info._cellDataType = CellDataType.Text
            End If
        End If

        ' Set before BuildLookupSourceFromComment, which parses the note text for lookup tags.
        info._notes = comment.ToString

        'Build Lookup information from cell comment
        BuildLookupSourceFromComment(info)

        SetCellCoordinate(info, row, col)

        SetCellColor(info)

        ' Runs last because it depends on the ControlType that the earlier steps leave on the
        ' cell.
        ReadValidation(info)

        Return info

    End Function

    ''' <summary>
    ''' Rules are tried in order and the first match wins. "hh:mm" becomes STime even though "mm"
    ''' would also match the date rule. "mm/yyyy" becomes SPeriod before the date rule can claim it.
    ''' "yyyy-mm-dd" fails the anchored period patterns and becomes SDate. "#,##0.00" becomes
    ''' Number, and "@" becomes Text.
    ''' </summary>
    Private Sub DetectCellDataTypeBaseOnFormatString(ByVal info As CellInfo)
        Dim format As String = info.Format.Format.Trim

        If format.MatchesRegExp("hh|ss", True) Then
            info._cellDataType = CellDataType.STime
            Return
        End If

        If format.MatchesRegExp("^yyyy\\[\-,\.,\/][m]{1,3}$|^[m]{1,3}\\[\-,\.,\/]yyyy|^[m]{1,3}[\-,\.,\/][y]{4}$|^[y]{4}[\-,\.,\/][m]{1,3}$", True) Then
            info._cellDataType = CellDataType.SPeriod
            Return
        End If

        If format.MatchesRegExp("dd|yy|mm", True) Then
            info._cellDataType = CellDataType.SDate
            Return
        End If

        If format.MatchesRegExp("\#|0|\%", True) Then
            info._cellDataType = CellDataType.Number
            Return
        End If

        ' Only an exact "@" marks text; a format string that matches no rule leaves the type
        ' unchanged.
        If format = "@" Then
            info._cellDataType = CellDataType.Text
        End If
    End Sub

    ''' <summary>
    ''' Read all the validation of the field and add it to the collection
    ''' </summary>
    ''' <param name="pCellInfo"></param>
    ''' <remarks></remarks>
    Private Sub ReadValidation(ByVal pCellInfo As CellInfo)
        ' Only text boxes and combos get data validation; other control types return at once.
        If (pCellInfo.ControlType <> CtrlType.TextBox AndAlso pCellInfo.ControlType <> CtrlType.Combo) Then
            Exit Sub
        End If

        ' Skips the per-cell validation lookup when the workbook has no validations at all.
        If _xls.DataValidationCount > 0 Then
            Dim validationValue As TDataValidationInfo = _xls.GetDataValidation(pCellInfo.Row, pCellInfo.Col)
            If Not validationValue Is Nothing Then
                pCellInfo._validationInfo = validationValue
                pCellInfo.CheckCellValidation(_xls, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Derives the lookup source for a cell from its comment. A tag naming a workbook range becomes
    ''' a list read from that range, or a query when the range has a definition comment above it.
    ''' Any other tag is resolved through LinkSources. With no tag, a URI-style address in the note
    ''' supplies the lookup code.
    ''' </summary>
    Private Sub BuildLookupSourceFromComment(ByVal info As CellInfo)

        Dim note As String = info.Notes

        If String.IsNullOrEmpty(note) Then Exit Sub

        'Check and get tag
        Dim tag As String = Regex.Match(note, "(?<=combo\?)[^&]+|(?<=multioption\?)[^&]+", RegexOptions.IgnoreCase).Value.Trim()

        If String.IsNullOrEmpty(tag) Then
            ' Fallback for tags without "?". For example, "combo=Countries" gives "=Countries",
            ' which the next line cleans.
            tag = Regex.Match(note, "(?<=combo)[^&]+|(?<=multioption)[^&]+", RegexOptions.IgnoreCase).Value.Trim()
        End If

        ' Drops everything up to the last "=" or a leading "?". For example, "src=Countries" gives
        ' "Countries".
        tag = Regex.Replace(tag, "^.*\=|^\?", String.Empty)

        Dim listInfo As List(Of SimpleInfo) = Nothing

        If Not String.IsNullOrEmpty(tag) Then
            ' The tag must equal a valid, non-built-in range name exactly; the comparison is
            ' case-sensitive.
            For Each nr As TXlsNamedRange In GetNameRanges()
                If String.Equals(nr.Name, tag) Then

                    If _cachedInfoList.ContainsKey(tag) AndAlso _cachedInfoList(tag) IsNot Nothing Then
                        listInfo = _cachedInfoList(tag)
                    Else
                        Dim ttVELSARIA_Tag As String = String.Empty


                        ' If the cell above the range has a comment starting "=TT_VELSARIA_EB", the
                        ' lookup becomes a resolved query and listInfo stays Nothing. The guard
                        ' stops this from reading above row 1.
                        If nr.Top > 1 AndAlso Found_ListDefinition_TT_VELSARIA_Tag(nr.SheetIndex, nr.Top - 1, nr.Left, ttVELSARIA_Tag) Then
                            ' The resolved query is stored on the cell, and listInfo stays
                            ' Nothing, so the code below treats the tag as a lookup code.
                            Dim query As String = FlexelReporter.ResolveFormula2Tag(_xls, ttVELSARIA_Tag)
                            info.CurrentLookupTag = query
                        Else
                            listInfo = ReadInfoListFromRange(tag)
                        End If

                        ' Nothing is cached for the query case as well, so later cells with the
                        ' same tag hit the cache instead of re-reading the comment.
                        If Not _cachedInfoList.ContainsKey(tag) Then
                            _cachedInfoList.Add(tag, listInfo)
                        End If

                    End If

                    Exit For
                End If

            Next


            ' Reached when the tag is not a range name or resolved to a query. The cached entry is
            ' used if present, even when it is Nothing; otherwise the tag is resolved through
            ' LinkSources and the result is cached for the rest of the pass.
            If listInfo Is Nothing Then
                info.LookupCode = tag

                If _cachedInfoList.ContainsKey(tag) Then
                    Dim list As List(Of IInfo) = _cachedInfoList(tag)
                    info.SetLookupIInfo(list)
                Else

                    Dim infoList As IEnumerable = LinkSources.DetectInfoListBySourceCode(tag)
                    If infoList IsNot Nothing Then
                        ' Each item is cast to IInfo, so a source returning non-IInfo items throws
                        ' here.
                        Dim list As List(Of IInfo) = infoList.Cast(Of Object)().Select(Function(_info) DirectCast(_info, IInfo)).ToList()
                        info.SetLookupIInfo(list)
                        _cachedInfoList.Add(tag, list)
                    End If

                End If

            Else
                info.SetLookup(listInfo)
            End If
        Else
            ' No combo tag was found, so the note is searched for a URI-style address, taking the
            ' text after "://" up to the first "?".
            Dim listAddress As String = Regex.Match(note, "(?<=lanletec\:\/\/)[^\?]+", RegexOptions.IgnoreCase).Value.Trim()

            If listAddress.MatchesRegExp("lookup|lookupset", True) Then
                ' For lookup addresses the code is the last "=" segment of the text after the
                ' first "?" in the note. For example, "…://lookup?code=Country&x" gives "Country".
                Dim smallTag As String = Regex.Match(note, "(?<=\?)[^&]+", RegexOptions.IgnoreCase).Value.Trim()
                info.LookupCode = Regex.Match(smallTag, "[^\=]+$").Value.Trim()
            Else
                info.LookupCode = listAddress
            End If
        End If

    End Sub

    ''' <summary>
    ''' The reader runs with _burnDownFormula off, and the range's table is converted into
    ''' SimpleInfo items.
    ''' </summary>
    Private Function ReadInfoListFromRange(ByVal comborange As String) As List(Of SimpleInfo)

        Dim listInfo As List(Of SimpleInfo) = Nothing

        Dim excelReader As New ExcelReader(_xls)
        excelReader._burnDownFormula = False

        Dim st As DataTable = excelReader.ReadExcelRange(comborange)
        listInfo = SimpleInfoLists.ReadInfoListFromDataTable(st)

        Return listInfo

    End Function

    ''' <summary>
    ''' Checks the comment of one cell on the given sheet and restores the active sheet before
    ''' testing it. On a match, the whole comment text is passed back through ttVELSARIA_Tag.
    ''' </summary>
    Private Function Found_ListDefinition_TT_VELSARIA_Tag(ByVal sh As Integer, ByVal row As Integer, ByVal col As Integer, ByRef ttVELSARIA_Tag As String) As Boolean
        Dim saved_sheet As Integer = _xls.ActiveSheet
        _xls.ActiveSheet = sh
        Dim s As TRichString = _xls.GetComment(row, col)

        _xls.ActiveSheet = saved_sheet

        If s IsNot Nothing AndAlso s.ToString.StartsWith("=TT_VELSARIA_EB") Then
            ttVELSARIA_Tag = s.ToString()

            Return True 'Found tag

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for cells inside a merged block that are not its top-left corner;
    ''' GetSingleCellInfo relies on this to skip them. For a merge, the bottom border comes from the
    ''' last row and the right border from the last column, so the block shows its outer edges. For
    ''' example, B2:D4 takes its bottom from B4 and its right from D2.
    ''' </summary>
    Private Function ReadCellFormat(ByVal sheet As Integer, ByVal row As Integer, ByVal col As Integer) As TFlxFormat

        Dim format As TFlxFormat = _xls.GetCellVisibleFormatDef(sheet, row, col)

        Dim _merged_region As TXlsCellRange = _xls.CellMergedBounds(row, col)
        If row <> _merged_region.Top OrElse col <> _merged_region.Left Then
            Return Nothing
        End If

        'Read Merge format
        If _merged_region.RowCount > 1 Then
            Dim bot_format As TFlxFormat = _xls.GetCellVisibleFormatDef(sheet, row + _merged_region.RowCount - 1, col)
            format.Borders.Bottom = bot_format.Borders.Bottom
            format.Borders.Bottom.Color = bot_format.Borders.Bottom.Color
        End If

        If _merged_region.ColCount > 1 Then
            Dim bot_format As TFlxFormat = _xls.GetCellVisibleFormatDef(sheet, row, col + _merged_region.ColCount - 1)
            format.Borders.Right = bot_format.Borders.Right
            format.Borders.Right.Color = bot_format.Borders.Right.Color
        End If

        Return format
    End Function

    Private Sub SetCellColor(ByRef info As CellInfo)
        Dim emptyColor As TUIColor
        Dim format As TFlxFormat = info.Format
        ' For the automatic pattern the background color is the fill color; for other patterns it
        ' is the foreground color.
        Dim color_c As TUIColor = If(format.FillPattern.Pattern = TFlxPatternStyle.Automatic, format.FillPattern.BgColor.ToColor(_xls), format.FillPattern.FgColor.ToColor(_xls))

        ' A background is applied only for automatic or solid fills that are not white. Otherwise
        ' the cell falls back to white, unless a color is already set.
        If (format.FillPattern.Pattern = TFlxPatternStyle.Automatic OrElse format.FillPattern.Pattern = TFlxPatternStyle.Solid) AndAlso color_c.ToArgb <> Colors.White.ToArgb Then
            info._backColor = ColorTranslator.FromHtml(THtmlColors.GetColor(color_c))
        Else
            If info._backColor.IsEmpty Then
                info._backColor = System.Drawing.Color.White
            End If
        End If

        ' Assigned unconditionally, replacing any color left in _foreColor earlier. Black stands
        ' in for an automatic font color.
        info._foreColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Font.Color.ToColor(_xls, Colors.Black)))

        ' The border color comes from the first styled side, checked in the order bottom, top,
        ' left, right. If no side has a style, _borderColor is left as it was.
        If format.Borders.Bottom.Style <> TFlxBorderStyle.None Then
            info._borderColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Borders.Bottom.Color.ToColor(_xls, emptyColor)))
        ElseIf format.Borders.Top.Style <> TFlxBorderStyle.None Then
            info._borderColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Borders.Top.Color.ToColor(_xls, emptyColor)))
        ElseIf format.Borders.Left.Style <> TFlxBorderStyle.None Then
            info._borderColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Borders.Left.Color.ToColor(_xls, emptyColor)))
        ElseIf format.Borders.Right.Style <> TFlxBorderStyle.None Then
            info._borderColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Borders.Right.Color.ToColor(_xls, emptyColor)))
        End If
    End Sub

    Private Sub SetCellCoordinate(ByRef info As CellInfo, ByVal row As Integer, ByVal col As Integer)
        Dim _merged_region As TXlsCellRange
        _merged_region = _xls.CellMergedBounds(row, col)

        ' Size covers the whole merged block. Width and height are negative-clamped to 0 and
        ' rounded up once over the summed units, not per column.
        info.Width = CInt(Math.Max(RealColWidth(_merged_region.Left, _merged_region.Right), 0))
        info.Height = CInt(Math.Max(RealRowHeight(_merged_region.Top, _merged_region.Bottom), 0))

        info.X1 = CInt(GetX(col))
        info.Y1 = CInt(GetY(row))
    End Sub

    Private Function GetTabGroupRanges() As List(Of TXlsNamedRange)
        ' Names like group_1 or group_12 are sorted as strings, so group_10 comes before group_2.
        ' Entries already present are skipped.
        Dim tabGroupRanges As List(Of TXlsNamedRange) = (From nr In GetNameRanges() Where nr.Name.MatchesRegExp("^group_[0-9]{1,}$", True) Order By nr.Name).ToList()
        Dim uniqueTabGroupRanges As New List(Of TXlsNamedRange)

        For Each nr As TXlsNamedRange In tabGroupRanges
            If uniqueTabGroupRanges.Contains(nr) = False Then
                uniqueTabGroupRanges.Add(nr)
            End If
        Next

        Return uniqueTabGroupRanges
    End Function

    Private Sub SetTabGroup(ByVal list As IEnumerable(Of CellInfo))
        Dim tabGroupRanges As List(Of TXlsNamedRange) = GetTabGroupRanges()

        If tabGroupRanges.Count = 0 Then Exit Sub


        For Each info As CellInfo In list
            For Each nr As TXlsNamedRange In tabGroupRanges
                ' The group number is the 1-based position in the sorted list, not the digits in
                ' the name. With group_1, group_10 and group_2, a cell in group_2 gets 3. A cell
                ' inside several groups keeps the last match.
                Dim groupNr As Integer = tabGroupRanges.IndexOf(nr) + 1
                If nr.HasCol(info.Col) AndAlso nr.HasRow(info.Row) Then
                    info._tabGroup = groupNr
                End If
            Next
        Next

    End Sub

    Public Function GetPanelInfos() As List(Of PanelInfo)
        Dim listReturned As New List(Of PanelInfo)
        Dim panelnames As List(Of String) = GetPanelNames()

        For Each nr As String In panelnames
            Dim pnlinfo As PanelInfo = Me.GetPanelInfo(nr)
            If pnlinfo IsNot Nothing Then
                listReturned.Add(pnlinfo)
            End If
        Next

        Return listReturned
    End Function

    Public Function GetPanelNames() As List(Of String)
        ' Orders the names ending in "_panel": top, bottom, left and right come first when
        ' present, then at most one other name, in workbook order.
        Dim names As List(Of String) = (From nr In GetNameRanges() Where nr.Name.MatchesRegExp("_panel$", True) Select nr.Name).ToList()

        Dim listRS As New List(Of String)

        Dim topPanel As IEnumerable(Of String) = From nr In names Where nr.MatchesRegExp("^top_panel$", True) Select nr
        If topPanel.Count > 0 Then
            listRS.Add(topPanel(0))
        End If

        Dim bottomPanel As IEnumerable(Of String) = From nr In names Where nr.MatchesRegExp("^bottom_panel$", True) Select nr
        If bottomPanel.Count > 0 Then
            listRS.Add(bottomPanel(0))
        End If

        Dim leftPanel As IEnumerable(Of String) = From nr In names Where nr.MatchesRegExp("^left_panel$", True) Select nr
        If leftPanel.Count > 0 Then
            listRS.Add(leftPanel(0))
        End If

        Dim rightPanel As IEnumerable(Of String) = From nr In names Where nr.MatchesRegExp("^right_panel$", True) Select nr
        If rightPanel.Count > 0 Then
            listRS.Add(rightPanel(0))
        End If

        For Each pnl As String In names
            If listRS.Contains(pnl) = False Then
                listRS.Add(pnl)
                ' Stops after the first remaining name, so any further custom panels are not
                ' returned.
                Exit For
            End If
        Next

        Return listRS
    End Function

    Private Function GetPanelInfo(ByVal pNameRange As String) As PanelInfo

        If _xls Is Nothing Then Return Nothing

        Dim info As New PanelInfo(pNameRange)
        Dim bgColor As TUIColor
        Dim nr As TXlsNamedRange = _xls.GetNamedRange(pNameRange, 0)

        ' Panel size is reduced by one pixel and clamped at 0.
        info.Width = CInt(Math.Max(RealColWidth(nr.Left, nr.Right) - 1, 0))
        info.Height = CInt(Math.Max(RealRowHeight(nr.Top, nr.Bottom) - 1, 0))

        ' Uses the base row and column left by the previous GetCellInfos call, because the panel's
        ' own GetCellInfos runs only afterwards.
        info.X1 = CInt(GetX(nr.Left))
        info.Y1 = CInt(GetY(nr.Top))

        Dim format As TFlxFormat = ReadCellFormat(nr.SheetIndex, nr.Top, nr.Left)
        bgColor = If(format.FillPattern.Pattern = TFlxPatternStyle.Automatic, format.FillPattern.BgColor.ToColor(_xls), format.FillPattern.FgColor.ToColor(_xls))

        If (format.FillPattern.Pattern = TFlxPatternStyle.Automatic OrElse format.FillPattern.Pattern = TFlxPatternStyle.Solid) AndAlso bgColor.ToArgb <> Colors.White.ToArgb Then
            info._backColor = ColorTranslator.FromHtml(THtmlColors.GetColor(bgColor))
        End If

        ' The border color comes from the top border, with the background color standing in for an
        ' automatic color.
        info._borderColor = ColorTranslator.FromHtml(THtmlColors.GetColor(format.Borders.Top.Color.ToColor(_xls, bgColor)))

        ' Resets the base to the panel's top-left, so cell positions and the images read next are
        ' relative to the panel.
        info._cellInfos = GetCellInfos(pNameRange)

        info._imageInfos = ReadImages(pNameRange)

        Return info
    End Function

    Public Function GetTableInfos(ByVal prefix As String) As List(Of TableRangeInfo)
        Dim list As New List(Of TableRangeInfo)

        ' prefix is used as a regular expression, not a literal start. For example, "^tbl_"
        ' restricts the match to names that begin with it.
        Dim listRange As List(Of TXlsNamedRange) = GetNameRanges().Where(Function(nr) nr.Name.MatchesRegExp(prefix, True)).ToList()
        Dim reader As New ExcelReader(_xls)
        reader._burnDownFormula = False

        For Each nr As TXlsNamedRange In listRange

            Dim info As New TableRangeInfo(nr)

            ' The top row is the header, so this checks whether the first data row below it is
            ' hidden.
            info._havingHiddenTopRow = _xls.GetRowHidden(nr.SheetIndex, nr.Top + 1)

            info.Columns = ReadColumnsInfo(nr.SheetIndex, nr.Top, nr.Left, nr.Right)
            ' Passes Bottom - 1 as the last row, so the range's final row is not part of the data
            ' read.
            info._data = reader.ReadExcelRange(nr.SheetIndex, nr.Left, nr.Top, nr.Right, nr.Bottom - 1, nr.Name)

            If info IsNot Nothing Then
                list.Add(info)
            End If

        Next

        Return list

    End Function

    ''' <summary>
    ''' Builds one column per sheet column in the range, naming it from the header cell in row. An
    ''' empty header becomes "Column" plus the actual column index. A repeated header is renamed
    ''' with GuessNextString applied to the highest matching name already used.
    ''' </summary>
    Friend Function ReadColumnsInfo(ByVal sheet As Integer, ByVal row As Long, ByVal ColIdx_Start As Integer, ByVal ColIdx_End As Integer) As List(Of ColumnInfo)
        Dim list As New List(Of ColumnInfo)
        Dim columnNames As New List(Of String)

        Dim saved_sheet As Integer = _xls.ActiveSheet
        _xls.ActiveSheet = sheet

        For c As Integer = ColIdx_Start To ColIdx_End

            ' find a reasonable name for us
            Dim dataTypeCode As Integer = 0
            Dim columnName As String = String.Empty
            Dim columnDataType As Type = GetType(String)
            Dim cname As String = _xls.GetStringFromCell(row, c).Value.Trim


            If String.IsNullOrEmpty(cname) Then
                columnName = [String].Format("Column{0}", c)
            Else
                If columnNames.Contains(cname) Then
                    ' Names that start with the header and optionally end in digits are sorted
                    ' descending as strings, and the first is taken. Names that merely begin with
                    ' the header text also match.
                    Dim singleColumns As List(Of String) = (From s In columnNames Where s.MatchesRegExp(String.Format("^{0}[0-9]*", Regex.Escape(cname)), True) Order By s Descending).ToList()
                    columnName = StrUtilities.GuessNextString(singleColumns(0))
                Else
                    columnName = cname
                End If
            End If

            columnNames.Add(columnName) ' book the column name we use.

            Dim col As New ColumnInfo With {.ColumnName = columnName, .ExcelColIdx = c}

            ' The first row below the header supplies the sample cell. When it is filtered out, a
            ' blank read-only CellInfo at the header position is used.
            Dim sampleInfo As CellInfo = Me.GetSingleCellInfo(sheet, row + 1, c)

            ' if Me.GetSingleCellInfo returns Nothing, create a blank one
            If sampleInfo Is Nothing Then
                sampleInfo = CellInfo.GetCellInfo(sheet, row, c, True)
            End If
            col.SampleCellInfo = sampleInfo

            list.Add(col)
        Next

        _xls.ActiveSheet = saved_sheet

        Return list
    End Function

    ''' <summary>
    ''' With no range name every image and named shape is returned. With a name, only those whose
    ''' top-left anchor lies inside the range are returned. Errors are logged, and whatever was
    ''' collected so far is returned.
    ''' </summary>
    Public Function ReadImages(Optional ByVal pNameRange As String = "") As List(Of ExcelUIInfo)

        Dim listReturned As New List(Of ExcelUIInfo)
        Dim img_count As Integer
        Dim shape_count As Integer

        Try
            If _xls Is Nothing Then
                Return Nothing
            End If

            img_count = _xls.ImageCount
            ' Images are walked from last to first, so the list holds them in reverse index order.
            For r As Integer = img_count To 1 Step -1
                Dim imgProperties As TImageProperties = _xls.GetImageProperties(r)

                If String.IsNullOrEmpty(pNameRange) Then
                    listReturned.Add(ReadImage(r, imgProperties))
                Else
                    Dim nr As TXlsNamedRange = _xls.GetNamedRange(pNameRange, 0)
                    If imgProperties.Anchor.Col1 >= nr.Left AndAlso imgProperties.Anchor.Row1 >= nr.Top _
                        AndAlso imgProperties.Anchor.Col1 <= nr.Right AndAlso imgProperties.Anchor.Row1 <= nr.Bottom Then

                        listReturned.Add(ReadImage(r, imgProperties))
                    Else
                        Continue For
                    End If

                End If
            Next

            shape_count = _xls.ObjectCount

            For i As Integer = 1 To _xls.ObjectCount
                Dim shapProp As TShapeProperties = _xls.GetObjectProperties(i, True)

                ' Pictures were already handled above and comment boxes are not shown; unnamed
                ' objects are skipped too.
                If shapProp.ObjectType = TObjectType.Picture OrElse shapProp.ObjectType = TObjectType.Comment Then
                    Continue For
                ElseIf String.IsNullOrEmpty(shapProp.ShapeName) Then
                    Continue For
                End If

                If String.IsNullOrEmpty(pNameRange) Then
                    Dim shape As TUIImage = _xls.RenderObject(i)
                    If shape IsNot Nothing Then
                        listReturned.Add(ReadShape(shape, shapProp))
                    End If
                Else
                    Dim nr As TXlsNamedRange = _xls.GetNamedRange(pNameRange, 0)
                    If shapProp.Anchor.Col1 >= nr.Left AndAlso shapProp.Anchor.Row1 >= nr.Top _
                        AndAlso shapProp.Anchor.Col1 <= nr.Right AndAlso shapProp.Anchor.Row1 <= nr.Bottom Then

                        Dim shape As TUIImage = _xls.RenderObject(i)
                        If shape IsNot Nothing Then
                            listReturned.Add(ReadShape(shape, shapProp))
                        End If

                    Else
                        Continue For
                    End If

                End If


            Next

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

        Return listReturned
    End Function

    Private Function ReadImage(ByVal idx As Integer, ByVal ImgProps As TImageProperties) As ExcelUIInfo

        Dim imageType As TXlsImgType = TXlsImgType.Unknown
        Dim np As Byte() = _xls.GetImage(idx, imageType)

        Dim info As ExcelUIInfo = ExcelUIInfo.GetImageInfo(Nothing)
        info.FileName = _xls.ActiveFileName
        info.Sheetname = _xls.ActiveSheet
        ' Position is the column or row offset from the base plus the anchor's pixel offset inside
        ' that cell. The size is the far anchor's position minus the start.
        info.X1 = CInt(GetX(ImgProps.Anchor.Col1) + CDec(ImgProps.Anchor.Dx1Pix(_xls)))
        info.Y1 = CInt(GetY(ImgProps.Anchor.Row1) + CDec(ImgProps.Anchor.Dy1Pix(_xls)))
        info.Width = CInt(GetX(ImgProps.Anchor.Col2) + CDec(ImgProps.Anchor.Dx2Pix(_xls)) - info.X1)
        info.Height = CInt(GetY(ImgProps.Anchor.Row2) + CDec(ImgProps.Anchor.Dy2Pix(_xls)) - info.Y1)

        Using ms As New System.IO.MemoryStream(np)

            Dim pngInfo As FlexCel.Pdf.TPngInformation = FlexCel.Pdf.TPdfPng.GetPngInfo(ms)
            ' PNG data is kept as raw bytes. Other formats are decoded into a Bitmap, and the
            ' position is rewound first because the PNG probe read from the stream.
            If Not pngInfo Is Nothing Then
                info._image = np
            Else
                ms.Position = 0 'move to origin

                Try

                    Using bmp As Image = Image.FromStream(ms)
                        ' Copying into a new Bitmap lets the stream be disposed, since an image
                        ' from Image.FromStream needs its stream to stay open. A decode failure
                        ' leaves both image fields unset.
                        info._shape = New Bitmap(bmp)
                    End Using

                Catch ex As Exception
                End Try
            End If
        End Using

        info.Name = ImgProps.ShapeName

        Return info

    End Function

    Private Function ReadShape(ByVal shape As TUIImage, ByVal ImgProps As TShapeProperties) As ExcelUIInfo

        Dim info As ExcelUIInfo = ExcelUIInfo.GetImageInfo(Nothing)
        info.X1 = CInt(GetX(ImgProps.Anchor.Col1) + CDec(ImgProps.Anchor.Dx1Pix(_xls)))
        info.Y1 = CInt(GetY(ImgProps.Anchor.Row1) + CDec(ImgProps.Anchor.Dy1Pix(_xls)))

        ' A shape's size comes from its rendered image, not from its anchors.
        info.Width = CInt(shape.Width)
        info.Height = CInt(shape.Height)

        info.Name = ImgProps.ShapeName
        info._shape = shape

        Return info

    End Function

    ''' <summary>
    ''' Sums the raw widths, with hidden columns counting as zero, then divides once and rounds up.
    ''' For example, widths 2000 and 2000 with a divisor of 30 give ceil(133.3) = 134. When c1 &gt;
    ''' c2 the loop sums nothing and the result is 0.
    ''' </summary>
    Private Function RealColWidth(ByVal c1 As Integer, ByVal c2 As Integer) As Decimal
        Dim w As Decimal = 0
        If c1 = c2 Then
            w = _xls.GetColWidth(c1, True)
        Else
            For c As Integer = c1 To c2
                w = w + _xls.GetColWidth(c, True)
            Next
        End If
        Return Math.Ceiling(w / _ColMultDisplay)
    End Function

    Private Function RealRowHeight(ByVal r1 As Integer, ByVal r2 As Integer) As Decimal
        Dim h As Decimal = 0
        If r1 = r2 Then
            h = _xls.GetRowHeight(r1, True)
        Else
            For r As Integer = r1 To r2
                h = h + _xls.GetRowHeight(r, True)
            Next
        End If
        Return Math.Ceiling(h / _RowMultDisplay)
    End Function

    ''' <summary>
    ''' Offset of column c from the base column: the width of columns _baseCol to c-1. With base 3
    ''' and c = 5, that is the width of columns C and D.
    ''' </summary>
    Private Function GetX(ByVal c As Integer) As Decimal
        If c <= 1 Then
            Return 0
        End If
        Return RealColWidth(_baseCol, c - 1)
    End Function

    Private Function GetY(ByVal r As Integer) As Decimal
        If r <= 1 Then
            Return 0
        End If
        Return RealRowHeight(_baseRow, r - 1)
    End Function

    ''' <summary>
    ''' Excludes built-in names and names whose formula contains #REF!. The list is rebuilt on every
    ''' call, including once per tagged cell during lookup parsing.
    ''' </summary>
    Private Function GetNameRanges() As List(Of TXlsNamedRange)
        Dim list As New List(Of TXlsNamedRange)

        If _xls IsNot Nothing Then
            Dim count As Integer = _xls.NamedRangeCount
            For r As Integer = 1 To count
                Dim nr As TXlsNamedRange = _xls.GetNamedRange(r)
                If Not nr.BuiltIn AndAlso Not nr.RangeFormula.MatchesRegExp("\#REF\!", True) Then
                    list.Add(nr)
                End If
            Next
        End If
        Return list
    End Function

    Private Function MyNameRanges() As List(Of String)

        Dim list As List(Of String)

        list = (From range In GetNameRanges() Where Not range.BuiltIn Select range.Name).ToList()

        Return list

    End Function

End Class
End Namespace
