' Renders the rows of a Janus GridEX grid as an HTML table, writes the result to a file and can
' open that file in an external program. ExportToHTML picks BuildColumnLayout or
' BuildColumnSetLayout from the root table's cell layout mode. Each builder appends to one shared
' StringBuilder, in order: a header block, an optional parameters table from the QD filters, the
' grid table and a footer. Every table cell comes from a Get...Style helper, which merges GridEX
' format styles through ExtractStyle and returns a TableCell whose HTMLOutput produces the TD
' markup. Header and footer text passes through DecoratePresetParams, which fills brace
' placeholders from company, context and report data.
Imports Janus.Windows.GridEX
Imports Microsoft.Win32
Imports System.Text
Imports velvatix.Helper
Imports System.IO
Imports velvatix.BO.SQLBuilder

''' <summary>
''' Utility class used to export data from GridEX objects to HTML file
''' </summary>
''' <remarks></remarks>
Public Class GridEXExporter

    ''' <summary>
    ''' Row open and close tags carry three tabs and a CRLF so the generated file stays indented;
    ''' every builder wraps each table row in this pair.
    ''' </summary>
    Private Const OpenRow As String = vbTab + vbTab + vbTab + "<TR>" + vbCrLf
    Private Const CloseRow As String = vbTab + vbTab + vbTab + "</TR>" + vbCrLf
    ''' <summary>
    ''' When set, these replace the generated header or footer wholesale in HeaderHTML and
    ''' FooterHTML, and they still go through placeholder substitution. A custom header has to open
    ''' HTML and BODY itself, because the builders always append the closing tags.
    ''' </summary>
    Public _headerHtml As String = String.Empty
    Public _footerHtml As String = String.Empty
    ''' <summary>
    ''' The report name is used for {REPORT_NAME} and the page title; when it is empty, ReportName
    ''' falls back to the root table caption. The sub name feeds {SUB_NAME} only.
    ''' </summary>
    Public _RName As String = String.Empty
    Public _RSubName As String = String.Empty
    ''' <summary>
    ''' Export without a QD: no parameters table is written and {REPORT_CODE} becomes an empty
    ''' string.
    ''' </summary>
    Public Sub New(ByVal RName As String, ByVal RSubName As String, ByRef aGridEx As GridEX)
        _RName = RName
        _RSubName = RSubName
        _GridEx = aGridEx
    End Sub

    ''' <summary>
    ''' Export tied to a QD: its Description becomes the report name, its QdId fills {REPORT_CODE},
    ''' and its Filters drive WriteParametersSection.
    ''' </summary>
    Public Sub New(ByRef aGridEx As GridEX, ByRef aQD As velvatix.BO.SQLBuilder.QD)
        _GridEx = aGridEx
        _QD = aQD
        _RName = aQD.Description
    End Sub

    ''' <summary>
    ''' Shared by all instances: when set, this command line opens every exported file and bypasses
    ''' the registry lookup for .htm and .xls names alike.
    ''' </summary>
    Public Shared _Open_Html_With As String = String.Empty

    ''' <summary>
    ''' Export data to HTML file
    ''' </summary>
    ''' <param name="OutputFile">Path to the output file. If null or empty, open a savefiledialog to let user specify</param>
    ''' <param name="LaunchBrowser">Open the file in the default web browser after export is done</param>
    ''' <remarks></remarks>
    Public Sub ExportToHTML(Optional ByVal OutputFile As String = Nothing, Optional ByVal LaunchBrowser As Boolean = True)
        ' Only Nothing opens the save dialog; an empty string is passed on to the write and fails
        ' there. Cancelling the dialog ends the export without writing anything.
        If IsNothing(OutputFile) Then
            Dim fileDia As New SaveFileDialog
            ' The filter offers .xls besides .htm and .html, but the same HTML is written either
            ' way; only the launcher chosen afterwards differs.
            fileDia.Filter = "Web Pages (*.htm; *.html)|*.htm;*.html|Excel File (*.xls)|*.xls"
            fileDia.DefaultExt = "htm"
            fileDia.AddExtension = True
            If fileDia.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
            OutputFile = fileDia.FileName
        End If

        ' Both builders append into this one buffer, and the file is written only after the whole
        ' document is built.
        Dim HTMLStream As New StringBuilder
        ' Only the two listed layout modes build anything; for any other value the buffer stays
        ' empty and an empty file is written.
        Select Case _GridEx.RootTable.CellLayoutMode
            Case Janus.Windows.GridEX.CellLayoutMode.ColumnLayout
                BuildColumnLayout(HTMLStream)
            Case Janus.Windows.GridEX.CellLayoutMode.ColumnSetLayout
                BuildColumnSetLayout(_RName, _GridEx.RootTable, HTMLStream, _SelectionOnly, _headerHtml)
        End Select
        ' A write failure shows its message and ends the export before the launch step.
        Try
            ' False overwrites an existing file instead of appending to it.
            My.Computer.FileSystem.WriteAllText(OutputFile, HTMLStream.ToString, False)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' Launch order: the shared override command if set, otherwise the registry open command of
        ' the class used for .xls and .xlsx names, otherwise the one for htmlfile. Chr(34) quotes
        ' around the path keep a path with spaces together as one argument.
        If LaunchBrowser Then
            Try
                If Not String.IsNullOrEmpty(_Open_Html_With) Then
                    Shell(_Open_Html_With & " " & Chr(34) & OutputFile & Chr(34), AppWinStyle.MaximizedFocus)
                ElseIf OutputFile.EndsWith(".xls") OrElse OutputFile.EndsWith(".xlsx") Then
                    Shell(GetLauncherPath("Excelhtmlfile") & " " & Chr(34) & OutputFile & Chr(34), AppWinStyle.MaximizedFocus)
                Else
                    Shell(GetLauncherPath("htmlfile") & " " & Chr(34) & OutputFile & Chr(34), AppWinStyle.MaximizedFocus)
                End If
            Catch ex As Exception
                ' Any launch failure lands here, including a missing registry key in
                ' GetLauncherPath. The user may retry with the htmlfile open command, and a second
                ' failure is shown and logged rather than rethrown.
                If ConfirmDialog.Confirm("Cannot open file {0} with program {1}. Opening with default browser ?", OutputFile, _Open_Html_With) = Windows.Forms.DialogResult.OK Then
                    Try
                        Shell(GetLauncherPath("htmlfile") & " " & Chr(34) & OutputFile & Chr(34), AppWinStyle.MaximizedFocus)
                    Catch ex1 As Exception
                        ConfirmDialog.ShowError(ex1)
                        TextLogger.Log(ex1)
                    End Try
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns QdId when the exporter was built from a QD, otherwise an empty string; only
    ''' {REPORT_CODE} uses it.
    ''' </summary>
    Private Function ReportCode() As String

        If Not IsNothing(_QD) Then
            Return _QD.QdId
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' _RName wins. The root table caption is the fallback, guarded against a missing grid or
    ''' table, and an empty string is returned when neither is available.
    ''' </summary>
    Private Function ReportName() As String
        If Not String.IsNullOrEmpty(_RName) Then
            Return _RName
        End If
        If Not IsNothing(_GridEx) AndAlso Not IsNothing(_GridEx.RootTable) Then
            Return _GridEx.RootTable.Caption
        End If
        Return String.Empty
    End Function
    Private Function ReportSubName() As String
        Return _RSubName
    End Function
    ''' <summary>
    ''' A non-empty _headerHtml is used instead of the built markup. The built version opens HTML,
    ''' HEAD with the report name as TITLE, and BODY, then appends the QuickReportHeader resource;
    ''' the closing BODY and HTML tags come from the builders.
    ''' </summary>
    Private Function HeaderHTML() As String
        If Not String.IsNullOrEmpty(_headerHtml) Then Return DecoratePresetParams(_headerHtml)
        Dim str As String = String.Empty
        str += String.Format("<HTML>{0}{1}<HEAD>{0}", vbCrLf, vbTab)
        str += String.Format("{2}{2}<TITLE>{0}</TITLE>{1}", ReportName(), vbCrLf, vbTab)
        str += String.Format("{1}</HEAD>{0}{1}<BODY>{0}", vbCrLf, vbTab)
        str += My.Resources.QuickReportHeader
        Return DecoratePresetParams(str)
    End Function
    ''' <summary>
    ''' A non-empty _footerHtml takes over; otherwise a small grey italic export stamp is built.
    ''' Both pass through DecoratePresetParams, so any brace in the stamp text would be stripped as
    ''' well.
    ''' </summary>
    Private Function FooterHTML() As String
        If Not String.IsNullOrEmpty(_footerHtml) Then Return DecoratePresetParams(_footerHtml)
        Dim str As String = String.Empty
        str += String.Format("{1}{1}<BR>{0}{1}{1}<FONT FACE=" + Chr(34) + "ARIAL" + Chr(34) + " SIZE=" + Chr(34) + "1" + Chr(34) + ">", vbCrLf, vbTab)
        ' Now is read three times, so the day, the date and the time each come from a separate
        ' clock read.
        str += String.Format("<i><span style='color:silver'> Exported on {0}, {1} at {2}</span></i>", Now.DayOfWeek, Now.ToShortDateString, Now.ToLongTimeString)
        Return DecoratePresetParams(str)
    End Function

    ''' <summary>
    ''' Substitutes placeholders in header or footer text. Company fields come from the first
    ''' NAInfoList entry with the fixed code below, or from an empty NAInfo when there is none.
    ''' Report fields come from ReportName, ReportSubName and ReportCode, and database, ledger, user
    ''' and CP values come from the current context. Because originalText is reassigned step by step
    ''' and any exception is swallowed, a failure part-way returns the text with earlier
    ''' placeholders filled and later ones, and the braces, left as they were.
    ''' </summary>
    Private Function DecoratePresetParams(ByVal originalText As String) As String
        'Replace parameters
        Try
            Dim infolist As velvatix.BO.LA.NAInfoList = velvatix.BO.LA.NAInfoList.GetNAInfoList
            ' Take(1) keeps only the first entry whose Code equals the fixed code.
            Dim cpyinfolist = (From info As velvatix.BO.LA.NAInfo In infolist Where info.Code = "0000000000").Take(1).ToList

            ' This empty default stays in place when no entry matches, so the company placeholders
            ' then take its field values.
            Dim companyInfo As velvatix.BO.LA.NAInfo = velvatix.BO.LA.NAInfo.EmptyNAInfo("")

            If cpyinfolist.Count > 0 Then
                companyInfo = cpyinfolist(0)
            End If

            ' {MY_COMPANY_NAME} takes Address1, and the remaining address placeholders map to
            ' Address2 to Address6 in turn.
            originalText = originalText.Replace("{MY_COMPANY_NAME}", companyInfo.Address1)

            originalText = originalText.Replace("{MY_ADDR_2}", companyInfo.Address2)
            originalText = originalText.Replace("{MY_ADDR_3}", companyInfo.Address3)
            originalText = originalText.Replace("{MY_ADDR_4}", companyInfo.Address4)
            originalText = originalText.Replace("{MY_ADDR_5}", companyInfo.Address5)
            originalText = originalText.Replace("{MY_ADDR_6}", companyInfo.Address6)
            ' An empty WebPage falls back to a built-in default through Nz.
            originalText = originalText.Replace("{HOME_PAGE}", velvatix.Helper.StrUtilities.Nz(companyInfo.WebPage, "http://www.vendorsite.example"))
            originalText = originalText.Replace("{REPORT_NAME}", ReportName)
            originalText = originalText.Replace("{SUB_NAME}", ReportSubName)
            originalText = originalText.Replace("{REPORT_CODE}", ReportCode)
            ' "{DTB}" includes its closing brace, so replacing it first leaves "{DTB_NAME}"
            ' untouched.
            originalText = originalText.Replace("{DTB}", Context.velvatixContext.CurrentBECode)
            originalText = originalText.Replace("{DTB_NAME}", Context.velvatixContext.CurrentBusinessEntity.Description)
            originalText = originalText.Replace("{LDG}", Context.velvatixContext.CurrentLDG)
            ' CP is read from the CSLA client context and cast to String.
            originalText = originalText.Replace("{CP}", CType(Csla.ApplicationContext.ClientContext.Item("CP"), String))
            originalText = originalText.Replace("{USER}", Context.velvatixContext.CurrentUserCode)
            originalText = originalText.Replace("{TODAY}", Today.ToString)
            originalText = originalText.Replace("{NOW}", Now.ToString)

            ' All remaining braces are removed, so an unknown placeholder such as "{FOO}" ends up
            ' as the plain text "FOO", and any literal brace in custom header or footer text
            ' disappears too.
            originalText = originalText.Replace("{", String.Empty)
            originalText = originalText.Replace("}", String.Empty)
        Catch ex As Exception
        End Try
        Return originalText
    End Function

    ''' <summary>
    ''' The grid being exported and the optional query definition; only the second constructor sets
    ''' _QD.
    ''' </summary>
    Private _GridEx As GridEX
    Private _QD As velvatix.BO.SQLBuilder.QD
    ''' <summary>
    ''' Read by both builders: when True, only rows whose Selected is True are written.
    ''' </summary>
    Private _SelectionOnly As Boolean

    ''' <summary>
    ''' Builds the full document for ColumnLayout: header, parameters, a table whose first row holds
    ''' the column captions, one or more table rows per grid row, then footer and closing tags.
    ''' Group nesting is drawn as one indent cell per group on the left, so every table row must
    ''' total Groups.Count + VisibleColumnCount cells in width; the separator rows use that same sum
    ''' as their COLSPAN.
    ''' </summary>
    Private Sub BuildColumnLayout(ByRef HTMLStream As StringBuilder)
        Dim tbl As GridEXTable = _GridEx.RootTable()
        ' Only visible columns with a position of 0 or more are counted. This number sizes the
        ' separator rows, the group captions and the preview cells.
        Dim VisibleColumnCount As Long = 0
        Dim col As GridEXColumn
        For Each col In _GridEx.RootTable.Columns
            If Not IsNothing(col) Then
                If col.Visible And col.Position >= 0 Then VisibleColumnCount += 1
            End If
        Next
        Dim ic As Integer
        Dim FirstColumn As Boolean
        HTMLStream.Append(HeaderHTML)
        WriteParametersSection(HTMLStream)

        ' The border colour comes from the grid line colour; ExtractColorString maps an ARGB of 0
        ' to white.
        HTMLStream.Append(String.Format("{2}{2}<TABLE CELLSPACING=0 CELLPADDING=2 BORDER=1PX BORDERCOLOR={0} STYLE=" + Chr(34) + "BORDER-COLLAPSE: COLLAPSE;" + Chr(34) + ">{1}", ExtractColorString(tbl.GridEX.GridLineColor), vbCrLf, vbTab))

        ' Any ColumnHeaders value other than False, including an inherited one, writes the caption
        ' row. Columns are walked by on-screen position through GetColumnInPosition so the HTML
        ' order matches the grid.
        If tbl.GridEX.ColumnHeaders <> InheritableBoolean.False Then
            HTMLStream.Append(OpenRow)
            FirstColumn = True
            For ic = 0 To tbl.Columns.Count - 1
                col = tbl.Columns.GetColumnInPosition(ic)
                If Not IsNothing(col) Then
                    If col.Visible And col.Position >= 0 Then
                        ' The first visible caption also spans the group indent columns: with 2
                        ' groups it gets COLSPAN 3 and 40 extra width.
                        HTMLStream.Append(GetHeaderStyle(col, FirstColumn).HTMLOutput())
                        FirstColumn = False
                    End If
                End If
            Next
            HTMLStream.Append(CloseRow)
            ' A 2-pixel white spacer row spanning all columns separates the captions from the
            ' data.
            HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=2 BGCOLOR=#FFFFFF></TD>{1}{2}{2}{2}</TR>{1}", VisibleColumnCount + tbl.Groups.Count, vbCrLf, vbTab))
        End If
        Dim grp As GridEXGroup
        Dim ir As Integer
        Dim cell As GridEXCell
        ' GetRow walks rows by index up to RowCount, and rows whose table key differs from the
        ' root table's key are skipped.
        For ir = 0 To tbl.GridEX.RowCount - 1
            Dim row As GridEXRow = tbl.GridEX.GetRow(ir)
            ' With _SelectionOnly False every row passes. And binds tighter than OrElse, so the
            ' test reads as not-selection-only, or selection-only and selected.
            If Not _SelectionOnly OrElse _SelectionOnly And row.Selected Then
                If row.Table.Key = tbl.Key Then
                    Select Case row.RowType
                        ' Group header: indent cells for outer groups, a blank cell for this
                        ' group's own level, then the caption spanning the rest. With 3 groups and
                        ' 5 visible columns, a header of group index 1 gets 1 indent cell, 1 blank
                        ' cell and a caption with COLSPAN 3-1-1+5 = 6, which totals 8 = 5+3.
                        Case RowType.GroupHeaderRow
                            HTMLStream.Append(OpenRow)
                            For Each grp In row.Table.Groups
                                If grp.Index < row.Group.Index Then
                                    ' BorderBottom draws the bottom edge in the cell's own
                                    ' background colour, so stacked indent cells read as one
                                    ' continuous band.
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                                End If
                            Next
                            ' This group's blank cell gets blended bottom and right borders, which
                            ' join it to the indent column below and to the caption on its right.
                            HTMLStream.Append(GetGroupStyle(row.Group, "&nbsp;", True, True, 1).HTMLOutput)
                            HTMLStream.Append(GetGroupStyle(row.Group, row.Group.HeaderCaption + ": " + row.GroupCaption, , , row.Table.Groups.Count - row.Group.Index - 1 + VisibleColumnCount).HTMLOutput)
                            HTMLStream.Append(CloseRow)
                        ' Record: one indent cell per group, then one cell per visible column in
                        ' position order, with an optional preview row below that spans the
                        ' visible columns.
                        Case RowType.Record
                            HTMLStream.Append(OpenRow)
                            For Each grp In row.Table.Groups
                                HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                            Next
                            For ic = 0 To row.Table.Columns.Count - 1
                                cell = row.Cells(row.Table.Columns.GetColumnInPosition(ic))
                                If Not IsNothing(cell) Then
                                    If cell.Column.Visible And cell.Column.Position >= 0 Then HTMLStream.Append(GetRecordStyle(cell).HTMLOutput())
                                End If
                            Next
                            HTMLStream.Append(CloseRow)
                            ' The preview row repeats the indent cells so its text lines up under
                            ' the record's columns.
                            If row.PreviewRowVisible Then
                                HTMLStream.Append(OpenRow)
                                For Each grp In row.Table.Groups
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                                Next
                                HTMLStream.Append(GetPreviewRowStyle(row, VisibleColumnCount).HTMLOutput)
                                HTMLStream.Append(CloseRow)
                            End If
                        ' Group footer: groups up to this group's level get indent cells, the
                        ' outer ones with a blended bottom border. Deeper levels get empty cells
                        ' styled like totals, and the total cells follow. With 3 groups, a footer
                        ' of group index 1 writes a bordered indent for group 0, a plain indent
                        ' for group 1 and an empty total-style cell for group 2.
                        Case RowType.GroupFooterRow
                            HTMLStream.Append(OpenRow)
                            For Each grp In row.Table.Groups
                                If grp.Index <= row.Group.Index Then
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", grp.Index < row.Group.Index, , 1).HTMLOutput)
                                Else
                                    ' Cell 0 is used only for styling. NoData replaces its text
                                    ' with "&nbsp;".
                                    HTMLStream.Append(GetGroupTotalStyle(row.Cells(0), True, False).HTMLOutput)
                                End If
                            Next
                            ' Total cells follow column position; invisible or unpositioned
                            ' columns are skipped, matching the caption row.
                            For ic = 0 To row.Table.Columns.Count - 1
                                cell = row.Cells(row.Table.Columns.GetColumnInPosition(ic))
                                If Not IsNothing(cell) Then
                                    If cell.Column.Visible And cell.Column.Position >= 0 Then HTMLStream.Append(GetGroupTotalStyle(cell).HTMLOutput())
                                End If
                            Next
                            HTMLStream.Append(CloseRow)
                        ' Grand total: a 4-pixel grey separator spanning all columns, then total
                        ' cells with no indent cells. As in the caption row, the first visible
                        ' total cell widens its COLSPAN by the group count instead.
                        Case RowType.TotalRow
                            HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=4 BGCOLOR=#C0C0C0></TD>{1}{2}{2}{2}</TR>{1}", VisibleColumnCount + row.Table.Groups.Count, vbCrLf, vbTab))
                            HTMLStream.Append(OpenRow)
                            FirstColumn = True
                            For ic = 0 To row.Table.Columns.Count - 1
                                cell = row.Cells(row.Table.Columns.GetColumnInPosition(ic))
                                If Not IsNothing(cell) Then
                                    If cell.Column.Visible And cell.Column.Position >= 0 Then
                                        HTMLStream.Append(GetTotalStyle(cell, FirstColumn).HTMLOutput())
                                        FirstColumn = False
                                    End If
                                End If
                            Next
                            HTMLStream.Append(CloseRow)
                    End Select
                End If
            End If
        Next
        HTMLStream.Append(vbTab + vbTab + "</TABLE>" + vbCrLf)
        HTMLStream.Append(FooterHTML)
        HTMLStream.Append(String.Format("{0}{1}</BODY>{0}</HTML>", vbCrLf, vbTab))
    End Sub

    ''' <summary>
    ''' Writes a three-column parameters table above the grid, but only when a QD with at least one
    ''' filter exists and the grid has a root table; otherwise nothing is appended. The cell styles
    ''' borrow the grid's header and row format styles.
    ''' </summary>
    Private Sub WriteParametersSection(ByRef HTMLStream As StringBuilder)
        If Not IsNothing(_QD) Then
            If IsNothing(_QD.Filters) Then Exit Sub
            If _QD.Filters.Count = 0 Then Exit Sub

            If Not IsNothing(_GridEx) Then
                If IsNothing(_GridEx.RootTable) Then Exit Sub

                Dim fields As QDFields = _QD.Filters
                Dim tbl As GridEXTable = _GridEx.RootTable()

                HTMLStream.Append(String.Format("{2}{2}<TABLE CELLSPACING=0 CELLPADDING=2 BORDER=1PX BORDERCOLOR={0} STYLE=" + Chr(34) + "BORDER-COLLAPSE: COLLAPSE;" + Chr(34) + ">{1}", ExtractColorString(tbl.GridEX.GridLineColor), vbCrLf, vbTab))
                HTMLStream.Append(OpenRow)
                HTMLStream.Append(GetParametersStyle(SatResourceProxy.ResStr("Parameters"), tbl).HTMLOutput)
                HTMLStream.Append(GetParametersStyle(SatResourceProxy.ResStr("FROM"), tbl).HTMLOutput)
                HTMLStream.Append(GetParametersStyle(SatResourceProxy.ResStr("TO"), tbl).HTMLOutput)
                HTMLStream.Append(CloseRow)
                ' White spacer row spanning the three parameter columns.
                HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=2 BGCOLOR=#FFFFFF></TD>{1}{2}{2}{2}</TR>{1}", 3, vbCrLf, vbTab))
                HTMLStream.Append(OpenRow)
                ' This row has only two cells, the label and the current BE code, which leaves the
                ' TO column empty.
                HTMLStream.Append(GetParametersValueStyle(SatResourceProxy.ResStr("DB"), tbl).HTMLOutput)
                HTMLStream.Append(GetParametersValueStyle(Context.velvatixContext.CurrentBECode, tbl).HTMLOutput)
                HTMLStream.Append(CloseRow)
                ' Each filter becomes one row of code, from and to, with each value passed through
                ' SatResourceProxy.ResStr before display.
                For Each fieldval As Field In fields
                    HTMLStream.Append(OpenRow)
                    HTMLStream.Append(GetParametersValueStyle(SatResourceProxy.ResStr(fieldval.MyCode), tbl).HTMLOutput)
                    HTMLStream.Append(GetParametersValueStyle(SatResourceProxy.ResStr(fieldval.FilterFrom), tbl).HTMLOutput)
                    HTMLStream.Append(GetParametersValueStyle(SatResourceProxy.ResStr(fieldval.FilterTo), tbl).HTMLOutput)
                    HTMLStream.Append(CloseRow)
                Next

                HTMLStream.Append(vbTab + vbTab + "</TABLE>" + vbCrLf)
                ' A line break separates this table from the grid table that follows.
                HTMLStream.Append(vbTab + vbTab + "<br/>" + vbCrLf)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the document for ColumnSetLayout, where each grid row occupies ColumnSetRowCount
    ''' table rows and a column may span several set slots. The grid of slots is walked with
    ''' colset(r, ir), and a column is written only at its top-left slot, where it differs from both
    ''' the slot to its left and the slot above. The emitted cell covers the remaining slots through
    ''' its COLSPAN and ROWSPAN.
    ''' </summary>
    Private Sub BuildColumnSetLayout(ByVal ReportName As String, ByRef tbl As GridEXTable, ByRef HTMLStream As StringBuilder, Optional ByVal SelectionOnly As Boolean = False, Optional ByVal HTMLHeader As String = "")
        ' The width in table columns is the sum of ColumnCount over visible, positioned column
        ' sets; sets of 3 and 2 give 5.
        Dim VisibleColumnCount As Long = 0
        Dim col As GridEXColumn
        Dim colset As GridEXColumnSet = Nothing
        For Each colset In tbl.ColumnSets
            If Not IsNothing(colset) Then
                If colset.Visible And colset.Position >= 0 Then VisibleColumnCount += colset.ColumnCount
            End If
        Next
        Dim ic As Integer, ir As Integer, r As Integer, irow As Integer
        Dim FirstColumn As Boolean
        HTMLStream.Append(HeaderHTML)
        WriteParametersSection(HTMLStream)
        HTMLStream.Append(String.Format("{2}{2}<TABLE CELLSPACING=0 CELLPADDING=2 BORDER=1PX BORDERCOLOR={0} STYLE=" + Chr(34) + "BORDER-COLLAPSE: COLLAPSE;" + Chr(34) + ">{1}", ExtractColorString(tbl.GridEX.GridLineColor), vbCrLf, vbTab))

        ' Caption rows: first one cell per column set spanning its ColumnCount, then
        ' ColumnSetRowCount rows of column captions.
        If tbl.GridEX.ColumnHeaders <> InheritableBoolean.False Then
            FirstColumn = True
            HTMLStream.Append(OpenRow)
            For ic = 0 To tbl.ColumnSets.Count - 1
                colset = tbl.ColumnSets.GetColumnSetInPosition(ic)
                If Not IsNothing(colset) Then
                    If colset.Visible And colset.Position >= 0 Then
                        HTMLStream.Append(GetColumnSetHeaderStyle(colset, FirstColumn).HTMLOutput())
                        FirstColumn = False
                    End If
                End If
            Next
            HTMLStream.Append(CloseRow)
            ' One caption row per set row. FirstColumn resets on each row so that the first
            ' caption written in each row absorbs the group indent columns.
            For r = 0 To tbl.ColumnSetRowCount - 1
                FirstColumn = True
                HTMLStream.Append(OpenRow)
                For ic = 0 To tbl.ColumnSets.Count - 1
                    colset = tbl.ColumnSets.GetColumnSetInPosition(ic)
                    If Not IsNothing(colset) Then
                        If colset.Visible And colset.Position >= 0 Then
                            For ir = 0 To colset.ColumnCount - 1
                                col = colset(r, ir)
                                ' Left-neighbour test: a column that occupies slots (0,0) and
                                ' (0,1) matches its neighbour at (0,1) and is skipped there. It is
                                ' therefore written once at (0,0), with COLSPAN 2 from
                                ' GetHeaderStyle.
                                If ir = 0 OrElse col IsNot colset(r, ir - 1) Then
                                    ' The slot above must also differ, so a column spanning two
                                    ' set rows is written only on the upper one.
                                    If r = 0 OrElse col IsNot colset(r - 1, ir) Then
                                        HTMLStream.Append(GetHeaderStyle(col, FirstColumn).HTMLOutput())
                                        FirstColumn = False
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
                HTMLStream.Append(CloseRow)
            Next
            ' A 2-pixel white spacer row spanning all indent and set columns.
            HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=2 BGCOLOR=#FFFFFF></TD>{1}{2}{2}{2}</TR>{1}", VisibleColumnCount + tbl.Groups.Count, vbCrLf, vbTab))
        End If
        Dim grp As GridEXGroup, cell As GridEXCell
        For irow = 0 To tbl.GridEX.RowCount - 1
            Dim row As GridEXRow = tbl.GridEX.GetRow(irow)
            ' Or evaluates both sides here, but the result matches the selection test in
            ' BuildColumnLayout.
            If Not SelectionOnly Or (SelectionOnly And row.Selected) Then
                If row.Table.Key = tbl.Key Then
                    Select Case row.RowType
                        Case RowType.GroupHeaderRow
                            HTMLStream.Append(OpenRow)
                            For Each grp In row.Table.Groups
                                If grp.Index < row.Group.Index Then
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                                End If
                            Next
                            HTMLStream.Append(GetGroupStyle(row.Group, "&nbsp;", True, True, 1).HTMLOutput)
                            HTMLStream.Append(GetGroupStyle(row.Group, row.Group.HeaderCaption + ": " + row.GroupCaption, , , row.Table.Groups.Count - row.Group.Index - 1 + VisibleColumnCount).HTMLOutput)
                            HTMLStream.Append(CloseRow)
                        Case RowType.Record
                            ' Record rows repeat the indent cells on each set row, then write only
                            ' the top-left slot of each column. An empty slot (Nothing) writes no
                            ' cell.
                            For r = 0 To colset.Table.ColumnSetRowCount - 1
                                HTMLStream.Append(OpenRow)
                                For Each grp In row.Table.Groups
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                                Next
                                For ic = 0 To row.Table.ColumnSets.Count - 1
                                    colset = row.Table.ColumnSets.GetColumnSetInPosition(ic)
                                    If Not IsNothing(colset) Then
                                        If colset.Visible And colset.Position >= 0 Then
                                            For ir = 0 To colset.ColumnCount - 1
                                                col = colset(r, ir)
                                                If Not IsNothing(col) Then
                                                    cell = row.Cells(col)
                                                    If ir = 0 OrElse col IsNot colset(r, ir - 1) Then
                                                        If r = 0 OrElse col IsNot colset(r - 1, ir) Then
                                                            HTMLStream.Append(GetRecordStyle(cell).HTMLOutput())
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                HTMLStream.Append(CloseRow)
                            Next
                            If row.PreviewRowVisible Then
                                HTMLStream.Append(OpenRow)
                                For Each grp In row.Table.Groups
                                    HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", True, , 1).HTMLOutput)
                                Next
                                HTMLStream.Append(GetPreviewRowStyle(row, VisibleColumnCount).HTMLOutput)
                                HTMLStream.Append(CloseRow)
                            End If
                        ' Group footer spread over the set rows. On every row but the last, the
                        ' indent and empty cells get a blended bottom border so the footer's
                        ' levels read as one block; on the last row, only outer groups keep that
                        ' border.
                        Case RowType.GroupFooterRow
                            For r = 0 To colset.Table.ColumnSetRowCount - 1
                                HTMLStream.Append(OpenRow)
                                For Each grp In row.Table.Groups
                                    If grp.Index <= row.Group.Index Then
                                        HTMLStream.Append(GetGroupStyle(grp, "&nbsp;", grp.Index < row.Group.Index Or r < row.Table.ColumnSetRowCount - 1, , 1).HTMLOutput)
                                    Else
                                        HTMLStream.Append(GetGroupTotalStyle(row.Cells(0), True, r < row.Table.ColumnSetRowCount - 1).HTMLOutput)
                                    End If
                                Next
                                For ic = 0 To row.Table.ColumnSets.Count - 1
                                    colset = row.Table.ColumnSets.GetColumnSetInPosition(ic)
                                    If Not IsNothing(colset) Then
                                        If colset.Visible And colset.Position >= 0 Then
                                            For ir = 0 To colset.ColumnCount - 1
                                                col = colset(r, ir)
                                                If Not IsNothing(col) Then cell = row.Cells(col)
                                                If Not IsNothing(col) AndAlso (ir = 0 OrElse col IsNot colset(r, ir - 1)) Then
                                                    If r = 0 OrElse col IsNot colset(r - 1, ir) Then
                                                        ' A total cell gets a blended bottom border when its
                                                        ' column ends above the last set row. With 3 set
                                                        ' rows, a column at row 0 spanning 1 gives 0+1 < 3,
                                                        ' so the border is drawn.
                                                        HTMLStream.Append(GetGroupTotalStyle(cell, False, col.ColumnSetRow + col.RowSpan < col.Table.ColumnSetRowCount).HTMLOutput)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                HTMLStream.Append(CloseRow)
                            Next
                        ' Grand total over the set rows: a grey separator, then the top-left total
                        ' cells of each set row. FirstColumn is reset on each row so the first
                        ' cell of every row absorbs the group indent width.
                        Case RowType.TotalRow
                            HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=4 BGCOLOR=#C0C0C0></TD>{1}{2}{2}{2}</TR>{1}", VisibleColumnCount + row.Table.Groups.Count, vbCrLf, vbTab))
                            For r = 0 To colset.Table.ColumnSetRowCount - 1
                                FirstColumn = True
                                HTMLStream.Append(OpenRow)
                                For ic = 0 To row.Table.ColumnSets.Count - 1
                                    colset = row.Table.ColumnSets.GetColumnSetInPosition(ic)
                                    If Not IsNothing(colset) Then
                                        If colset.Visible And colset.Position >= 0 Then
                                            For ir = 0 To colset.ColumnCount - 1
                                                col = colset(r, ir)
                                                If Not IsNothing(col) Then cell = row.Cells(col)
                                                If Not IsNothing(col) AndAlso (ir = 0 OrElse col IsNot colset(r, ir - 1)) Then
                                                    If r = 0 OrElse col IsNot colset(r - 1, ir) Then
                                                        HTMLStream.Append(GetTotalStyle(cell, FirstColumn).HTMLOutput())
                                                        FirstColumn = False
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                HTMLStream.Append(CloseRow)
                            Next
                    End Select
                End If
            End If
        Next
        HTMLStream.Append(vbTab + vbTab + "</TABLE>" + vbCrLf)
        HTMLStream.Append(FooterHTML)
        HTMLStream.Append(String.Format("{0}{1}</BODY>{0}</HTML>", vbCrLf, vbTab))
    End Sub

#Region "HTML Generation Helpers"

    ''' <summary>
    ''' Converts a colour to "#RRGGBB" and drops the alpha channel; an ARGB of 0, the empty colour,
    ''' gives white. For R=10, G=200, B=5, Hex gives "A", "C8" and "5", which are padded to "0A",
    ''' "C8" and "05", so the result is "#0AC805".
    ''' </summary>
    Private Shared Function ExtractColorString(ByVal c As System.Drawing.Color) As String
        If c.ToArgb = "0" Then Return "#FFFFFF"
        Return "#" + Hex(c.R).PadLeft(2, "0") + Hex(c.G).PadLeft(2, "0") + Hex(c.B).PadLeft(2, "0")
    End Function

    ''' <summary>
    ''' Uses HtmlTableCell's properties (ColSpan, RowSpan, Align, Style and so on) as a property
    ''' bag; the markup comes from HTMLOutput, not from control rendering.
    ''' </summary>
    Public Class TableCell
        Inherits System.Web.UI.HtmlControls.HtmlTableCell
        Public Sub New(ByVal InnerText As String)
            Me.InnerText = InnerText
        End Sub
        ''' <summary>
        ''' Writes a TD with only the attributes that are set. COLSPAN and ROWSPAN are written only
        ''' when above 1, so a -1 or 1 value adds nothing. Style entries are joined as "key: value;
        ''' " inside one STYLE attribute.
        ''' </summary>
        Public Function HTMLOutput() As String
            Dim str As String = vbTab + vbTab + vbTab + vbTab + "<TD"
            If ColSpan > 1 Then str += " COLSPAN=" & ColSpan
            If RowSpan > 1 Then str += " ROWSPAN=" & RowSpan
            If NoWrap Then str += " NOWRAP"
            If Not IsNothing(Align) AndAlso Align.Length > 0 Then str += " " + "ALIGN=" + Align
            If Not IsNothing(VAlign) AndAlso VAlign.Length > 0 Then str += " " + "VALIGN=" + VAlign
            If Not IsNothing(Width) AndAlso Width.Length > 0 Then str += " " + "WIDTH=" + Width
            If Not IsNothing(Height) AndAlso Height.Length > 0 Then str += " " + "HEIGHT=" + Height
            If Not IsNothing(BgColor) AndAlso BgColor.Length > 0 Then str += " " + "BGCOLOR=" + BgColor
            If Style.Count > 0 Then
                str += " " + "STYLE=" + Chr(34)
                For Each key As String In Style.Keys
                    str += key + ": " + Style(key) + "; "
                Next
                str += Chr(34)
            End If
            ' The literal "&nbsp;" passes through raw so empty cells keep their borders; any other
            ' text is HTML-encoded, so markup in cell values shows as plain text.
            If Me.InnerText = "&nbsp;" Then
                str += ">&nbsp;</TD>" + vbCrLf
            Else
                str += ">" + System.Web.HttpUtility.HtmlEncode(Me.InnerText) + "</TD>" + vbCrLf
            End If
            Return str
        End Function
    End Class

    ''' <summary>
    ''' Header cell for a column set caption; the first visible set also spans the group indent
    ''' columns. Height is RowHeight, or 15 when RowHeight is -1, times HeaderLines, so RowHeight -1
    ''' with 2 header lines gives 30.
    ''' </summary>
    Private Shared Function GetColumnSetHeaderStyle(ByRef cs As GridEXColumnSet, Optional ByVal FirstColumnSet As Boolean = False) As TableCell
        Dim TC As New TableCell(cs.Caption)
        Dim FormatStyle = ExtractStyle(cs.Table.GridEX, TC, False, cs.Table.GridEX.HeaderFormatStyle, cs.Table.HeaderFormatStyle, cs.HeaderStyle)
        Select Case cs.HeaderAlignment
            Case TextAlignment.Center
                TC.Align = "CENTER"
            Case TextAlignment.Far
                ' Far and Near flip with right-to-left: Far is RIGHT in a left-to-right grid and
                ' LEFT in a right-to-left one, and Default is handled like Near.
                TC.Align = CType(IIf(CType(cs.Table.GridEX, Control).RightToLeft, "LEFT", "RIGHT"), String)
            Case TextAlignment.Near
                TC.Align = CType(IIf(CType(cs.Table.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case TextAlignment.Default
                TC.Align = CType(IIf(CType(cs.Table.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case Else
        End Select
        With TC
            .ColSpan = cs.ColumnCount + IIf(FirstColumnSet, cs.Table.Groups.Count, 0)
            .NoWrap = False
            .Height = IIf(cs.Table.RowHeight = -1, 15, cs.Table.RowHeight) * cs.Table.HeaderLines
        End With
        Return TC
    End Function

    ''' <summary>
    ''' Parameter caption cell, styled from the grid and table header styles and always
    ''' left-aligned; a missing table yields an empty unstyled cell.
    ''' </summary>
    Private Shared Function GetParametersStyle(ByVal Content As String, ByVal tbl As GridEXTable) As TableCell
        If IsNothing(tbl) Then Return New TableCell("")
        Dim TC As New TableCell(Content)
        Dim FormatStyle = ExtractStyle(tbl.GridEX, TC, False, tbl.GridEX.HeaderFormatStyle, tbl.HeaderFormatStyle)
        TC.Align() = "LEFT"
        With TC
            .ColSpan = 1
            .RowSpan = 1
            .NoWrap = False
        End With
        Return TC
    End Function
    ''' <summary>
    ''' Parameter value cell, styled from the grid's row style only.
    ''' </summary>
    Private Shared Function GetParametersValueStyle(ByVal Content As String, ByVal tbl As GridEXTable) As TableCell
        If IsNothing(tbl) Then Return New TableCell("")
        Dim TC As New TableCell(Content)
        Dim FormatStyle = ExtractStyle(tbl.GridEX, TC, False, tbl.GridEX.RowFormatStyle)
        TC.Align() = "LEFT"
        With TC
            .ColSpan = 1
            .RowSpan = 1
            .NoWrap = False
        End With
        Return TC
    End Function

    ''' <summary>
    ''' Column caption cell. A ColSpan or RowSpan of -1 becomes 1. For the first visible column,
    ''' COLSPAN grows by the group count and WIDTH by 20 per group to cover the indent cells, so
    ''' width 100 with 2 groups gives COLSPAN 1+2 = 3 and WIDTH 140.
    ''' </summary>
    Private Shared Function GetHeaderStyle(ByRef col As GridEXColumn, Optional ByVal FirstColumn As Boolean = False) As TableCell
        If IsNothing(col) Then Return New TableCell("")
        Dim TC As New TableCell(col.Caption)
        Dim FormatStyle = ExtractStyle(col.GridEX, TC, False, col.GridEX.HeaderFormatStyle, col.Table.HeaderFormatStyle, col.HeaderStyle)
        Select Case col.HeaderAlignment
            Case TextAlignment.Center
                TC.Align = "CENTER"
            Case TextAlignment.Far
                TC.Align = CType(IIf(CType(col.GridEX, Control).RightToLeft, "LEFT", "RIGHT"), String)
            Case TextAlignment.Near
                TC.Align = CType(IIf(CType(col.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case TextAlignment.Default
                TC.Align = CType(IIf(CType(col.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case Else
        End Select
        With TC
            .ColSpan = IIf(col.ColSpan = -1, 1, col.ColSpan) + IIf(FirstColumn, col.Table.Groups.Count, 0)
            .RowSpan = IIf(col.RowSpan = -1, 1, col.RowSpan)
            .NoWrap = False
            .Width = CType(IIf(FirstColumn, col.Width + 20 * col.Table.Groups.Count, col.Width), String)
            .Height = IIf(col.Table.RowHeight = -1, 15, col.Table.RowHeight) * col.Table.HeaderLines
        End With
        Return TC
    End Function

    Private Shared Function GetRecordStyle(ByRef cell As GridEXCell) As TableCell
        ' "&nbsp;" keeps an empty cell's borders and height in browsers.
        Dim TC As New TableCell(NVL(cell.Text, "&nbsp;"))
        ' Styles are layered from broadest to narrowest, and later ones override the set values of
        ' earlier ones: grid row style, table row style, the first matching format condition, the
        ' column's cell style, then the cell's own style. White is the fallback background.
        Dim FormatStyle = ExtractStyle(cell.Row.GridEX, TC, True, cell.Row.GridEX.RowFormatStyle, cell.Row.Table.RowFormatStyle, GetConditionFormatStyle(cell), cell.Column.CellStyle, cell.FormatStyle)
        Select Case cell.Column.TextAlignment
            Case TextAlignment.Center
                TC.Align = "CENTER"
            Case TextAlignment.Far
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "LEFT", "RIGHT"), String)
            Case TextAlignment.Near
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case TextAlignment.Default
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case Else
        End Select
        With TC
            ' Height is written only when the table sets RowHeight; -1 leaves the height to the
            ' browser.
            If cell.Row.Table.RowHeight > -1 Then .Height = cell.Row.Table.RowHeight
            .NoWrap = Not cell.Column.WordWrap
            ' ColSpan and RowSpan are plain integers here, so NVL returns them unchanged. A -1
            ' produces no attribute, because HTMLOutput writes them only when above 1.
            .ColSpan = NVL(cell.Column.ColSpan, 1)
            .RowSpan = NVL(cell.Column.RowSpan, 1)
            ' In column layout, a record followed by a preview row gets a bottom border in its own
            ' background colour, so the line between record and preview blends in.
            If cell.Row.PreviewRowVisible And cell.Row.Table.CellLayoutMode = CellLayoutMode.ColumnLayout Then .Style.Add("BORDER-BOTTOM", ExtractColorString(FormatStyle.BackColor) + " 1px solid")
        End With
        Return TC
    End Function
    ''' <summary>
    ''' Preview text cell spanning VisibleColumnCount. The condition style is computed in preview
    ''' mode, so only conditions without a target column apply, and it is layered first so the
    ''' preview row styles override it.
    ''' </summary>
    Private Shared Function GetPreviewRowStyle(ByRef row As GridEXRow, Optional ByVal VisibleColumnCount As Integer = 1) As TableCell
        Dim TC As New TableCell(NVL(row.PreviewRowText, "&nbsp;"))
        Dim FormatStyle = ExtractStyle(row.GridEX, TC, True, GetConditionFormatStyle(row.Cells(0), True), row.GridEX.PreviewRowFormatStyle, row.Table.PreviewRowFormatStyle)
        With TC
            If row.Table.RowHeight > -1 Then .Height = row.Table.RowHeight
            .ColSpan = VisibleColumnCount
            .NoWrap = False
        End With
        Return TC
    End Function

    ''' <summary>
    ''' Cell for group indentation or group captions, styled from the grid, table and grouped
    ''' column's group row styles, and never wrapped. BorderBottom and BorderRight draw that edge in
    ''' the cell's background colour to hide the grid line there.
    ''' </summary>
    Private Shared Function GetGroupStyle(ByRef grp As GridEXGroup, ByVal InnerText As String, Optional ByVal BorderBottom As Boolean = False, Optional ByVal BorderRight As Boolean = False, Optional ByVal ColSpan As Integer = 1) As TableCell
        Dim TC As New TableCell(InnerText)
        Dim FormatStyle = ExtractStyle(grp.Table.GridEX, TC, False, grp.Table.GridEX.GroupRowFormatStyle, grp.Table.GroupRowFormatStyle, grp.Column.GroupRowStyle)
        With TC
            .ColSpan = ColSpan
            If grp.Table.RowHeight > -1 Then .Height = grp.Table.RowHeight
            .NoWrap = True
            If BorderBottom Then .Style.Add("BORDER-BOTTOM", ExtractColorString(FormatStyle.BackColor) + " 1px solid")
            If BorderRight Then .Style.Add("BORDER-RIGHT", ExtractColorString(FormatStyle.BackColor) + " 1px solid")
        End With
        Return TC
    End Function
    ''' <summary>
    ''' Cell for group footers. With NoData the text is "&amp;nbsp;" and the cell only contributes
    ''' style. The right edge is always blended with the background; the bottom edge is blended only
    ''' when BorderBottom is True.
    ''' </summary>
    Private Shared Function GetGroupTotalStyle(ByRef cell As GridEXCell, Optional ByVal NoData As Boolean = False, Optional ByVal BorderBottom As Boolean = False) As TableCell
        Dim TC As New TableCell(CType(IIf(NoData, "&nbsp;", NVL(cell.Text, "&nbsp;")), String))
        Dim FormatStyle = ExtractStyle(cell.Row.GridEX, TC, False, cell.Row.GridEX.GroupTotalRowFormatStyle, cell.Row.Table.GroupTotalRowFormatStyle, cell.Row.Group.Column.GroupRowStyle)
        Select Case cell.Column.TextAlignment
            Case TextAlignment.Center
                TC.Align = "CENTER"
            Case TextAlignment.Far
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "LEFT", "RIGHT"), String)
            Case TextAlignment.Near
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case TextAlignment.Default
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case Else
        End Select
        With TC
            If cell.Row.Table.RowHeight > -1 Then .Height = cell.Row.Table.RowHeight
            .NoWrap = Not cell.Column.WordWrap
            .ColSpan = NVL(cell.Column.ColSpan, 1)
            .RowSpan = NVL(cell.Column.RowSpan, 1)
            .Style.Add("BORDER-RIGHT", ExtractColorString(FormatStyle.BackColor) + " 1px solid")
            If BorderBottom Then .Style.Add("BORDER-BOTTOM", ExtractColorString(FormatStyle.BackColor) + " 1px solid")
        End With
        Return TC
    End Function
    ''' <summary>
    ''' Grand total cell. The grid's group total style is layered last, so its set values override
    ''' the two total row styles. As in GetHeaderStyle, the first visible cell widens its COLSPAN by
    ''' the group count.
    ''' </summary>
    Private Shared Function GetTotalStyle(ByRef cell As GridEXCell, Optional ByVal FirstColumn As Boolean = False) As TableCell
        Dim TC As New TableCell(NVL(cell.Text, "&nbsp;"))
        Dim FormatStyle = ExtractStyle(cell.Row.GridEX, TC, True, cell.Row.GridEX.TotalRowFormatStyle, cell.Row.Table.TotalRowFormatStyle, cell.Row.GridEX.GroupTotalRowFormatStyle)
        Select Case cell.Column.TextAlignment
            Case TextAlignment.Center
                TC.Align = "CENTER"
            Case TextAlignment.Far
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "LEFT", "RIGHT"), String)
            Case TextAlignment.Near
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case TextAlignment.Default
                TC.Align = CType(IIf(CType(cell.Row.GridEX, Control).RightToLeft, "RIGHT", "LEFT"), String)
            Case Else
        End Select
        With TC
            If cell.Row.Table.RowHeight > -1 Then .Height = cell.Row.Table.RowHeight
            .ColSpan = IIf(cell.Column.ColSpan = -1, 1, cell.Column.ColSpan) + IIf(FirstColumn, cell.Column.Table.Groups.Count, 0)
            .RowSpan = IIf(cell.Column.RowSpan = -1, 1, cell.Column.RowSpan)
            .NoWrap = Not cell.Column.WordWrap
        End With
        Return TC
    End Function

    ''' <summary>
    ''' Merges format styles in argument order, with later styles overriding earlier ones field by
    ''' field; Nothing entries are skipped entirely. A field counts as unset when a colour has ARGB
    ''' 0, a font name is empty, a font flag is Inherit, a size is 0 or less, or Font is Nothing.
    ''' Fields still unset afterwards take control defaults. The result is written to tc as BGCOLOR
    ''' and CSS, and it is also returned so callers can reuse its BackColor for blended borders.
    ''' </summary>
    Private Shared Function ExtractStyle(ByRef Grid As GridEX, ByRef tc As TableCell, ByVal UseWhiteBackColor As Boolean, ByVal ParamArray Styles() As GridEXFormatStyle) As GridEXFormatStyle
        Dim FinalStyle As New GridEXFormatStyle, fs As GridEXFormatStyle

        For Each fs In Styles
            If Not IsNothing(fs) Then
                ' A row style with a blue back colour followed by a cell style with no back colour
                ' leaves the blue in place.
                If fs.BackColor.ToArgb = "0" Then 'do nothing 
                Else
                    FinalStyle.BackColor = fs.BackColor
                End If
                If fs.ForeColor.ToArgb = "0" Then 'do nothing 
                Else
                    FinalStyle.ForeColor = fs.ForeColor
                End If
                If String.IsNullOrEmpty(fs.FontName) Then
                Else
                    FinalStyle.FontName = fs.FontName
                End If
                If fs.FontItalic = TriState.Inherit Then
                Else
                    FinalStyle.FontItalic = fs.FontItalic
                End If
                If fs.FontBold = TriState.Inherit Then
                Else
                    FinalStyle.FontBold = fs.FontBold
                End If
                If fs.FontStrikeout = TriState.Inherit Then
                Else
                    FinalStyle.FontStrikeout = fs.FontStrikeout
                End If
                If fs.FontUnderline = TriState.Inherit Then
                Else
                    FinalStyle.FontUnderline = fs.FontUnderline
                End If
                If fs.FontSize <= 0 Then 'do nothing 
                Else
                    FinalStyle.FontSize = fs.FontSize
                End If
                If IsNothing(fs.Font) Then
                Else
                    FinalStyle.Font = fs.Font
                End If
            End If
        Next
        If FinalStyle.BackColor.ToArgb = "0" Then
            ' UseWhiteBackColor is True for record, preview and total cells and False for header,
            ' parameter, group and group total cells.
            FinalStyle.BackColor = CType(IIf(UseWhiteBackColor, Color.White, Control.DefaultBackColor), System.Drawing.Color)
        End If
        If FinalStyle.ForeColor.ToArgb = "0" Then
            FinalStyle.ForeColor = Control.DefaultForeColor
        End If
        If FinalStyle.FontItalic = TriState.Inherit Then
            ' Boolean font flags are converted to Integer to fit the TriState fields.
            FinalStyle.FontItalic = CType(Control.DefaultFont.Italic, Integer)
        End If
        If FinalStyle.FontBold = TriState.Inherit Then
            FinalStyle.FontBold = CType(Control.DefaultFont.Bold, Integer)
        End If
        If FinalStyle.FontStrikeout = TriState.Inherit Then
            FinalStyle.FontStrikeout = CType(Control.DefaultFont.Strikeout, Integer)
        End If
        If FinalStyle.FontUnderline = TriState.Inherit Then
            FinalStyle.FontUnderline = CType(Control.DefaultFont.Underline, Integer)
        End If
        If FinalStyle.FontSize <= 0 Then
            FinalStyle.FontSize = Control.DefaultFont.Size
        End If
        ' An explicit FontName wins; otherwise the name of an assigned Font is used, and failing
        ' that, the control default.
        If FinalStyle.FontName = "" AndAlso Not FinalStyle.Font Is Nothing Then
            FinalStyle.FontName = FinalStyle.Font.Name
        End If
        If FinalStyle.FontName = "" Then
            FinalStyle.FontName = Control.DefaultFont.Name
        End If
        With tc
            .BgColor = ExtractColorString(FinalStyle.BackColor)
            .Style.Add("COLOR", ExtractColorString(FinalStyle.ForeColor))
            ' Font flags are tested as non-zero values.
            If FinalStyle.FontBold Then
                .Style.Add("FONT-WEIGHT", "BOLD")
            End If
            If FinalStyle.FontItalic Then
                .Style.Add("FONT-STYLE", "ITALIC")
            End If
            If FinalStyle.FontStrikeout Then
                .Style.Add("TEXT-DECORATION", "LINE-THROUGH")
            End If
            If FinalStyle.FontUnderline Then
                .Style.Add("TEXT-DECORATION", "UNDERLINE")
            End If
            .Style.Add("FONT-FAMILY", "'" + FinalStyle.FontName + "'")
            ' Replacing the comma keeps the CSS valid in cultures with a decimal comma, so 8,25
            ' becomes "8.25pt".
            .Style.Add("FONT-SIZE", FinalStyle.FontSize.ToString.Replace(",", ".") + "pt")
        End With
        Return FinalStyle
    End Function

    ''' <summary>
    ''' Emulates the table's format conditions for one cell and returns the FormatStyle of the first
    ''' condition that matches, or Nothing when none does; ExtractStyle skips Nothing. The tested
    ''' value comes from the condition's own column in the same row, which need not be the cell's
    ''' column.
    ''' </summary>
    Private Shared Function GetConditionFormatStyle(ByRef cell As GridEXCell, Optional ByVal isPreviewRow As Boolean = False) As GridEXFormatStyle
        'Simulate format condition
        Dim ConditionStyle As GridEXFormatStyle = Nothing
        For Each fc As Object In cell.Row.Table.FormatConditions
            Dim condition As GridEXFormatCondition = CType(fc, GridEXFormatCondition)
            ' A condition with a target column never applies to a preview row and otherwise
            ' applies only to its target column; conditions without a target apply to every cell.
            If Not IsNothing(condition.TargetColumn) And isPreviewRow Then Continue For
            If Not IsNothing(condition.TargetColumn) AndAlso (cell.Column IsNot condition.TargetColumn) Then Continue For
            Dim valuecell As GridEXCell = cell.Row.Cells(condition.Column.Key)
            ' Nothing and DBNull values match only IsNull and IsEmpty.
            If IsNothing(valuecell.Value) Or IsDBNull(valuecell.Value) Then
                Select Case condition.ConditionOperator
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsNull
                        ConditionStyle = condition.FormatStyle
                        Exit For
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsEmpty
                        ConditionStyle = condition.FormatStyle
                        Exit For
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsNotNull
                        'Not yet implemented
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsNotEmpty
                        'Not yet implemented
                End Select
            Else
                ' Non-null values are converted to String before each test, so the comparisons act
                ' on the value's text form.
                Select Case condition.ConditionOperator
                    Case Global.Janus.Windows.GridEX.ConditionOperator.BeginsWith
                        If CType(valuecell.Value, String).StartsWith(CType(condition.Value1, String)) Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.Between
                        If CType(valuecell.Value, String) >= condition.Value1 And CType(valuecell.Value, String) <= condition.Value2 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.Contains
                        If CType(valuecell.Value, String).IndexOf(condition.Value1) > -1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.EndsWith
                        If CType(valuecell.Value, String).EndsWith(CType(condition.Value1, String)) Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.Equal
                        If CType(valuecell.Value, String).Equals(condition.Value1) Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.Greater
                        If CType(valuecell.Value, String) > condition.Value1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.GreaterOrEqual
                        If CType(valuecell.Value, String) >= condition.Value1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsEmpty
                        If CType(valuecell.Value, String).Length = 0 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.Less
                        If CType(valuecell.Value, String) < condition.Value1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.LessOrEqual
                        If CType(valuecell.Value, String) <= condition.Value1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.NotBetween
                        If Not (CType(valuecell.Value, String) >= condition.Value1 And CType(valuecell.Value, String) <= condition.Value2) Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.NotContains
                        If CType(valuecell.Value, String).IndexOf(condition.Value1) = -1 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    Case Global.Janus.Windows.GridEX.ConditionOperator.NotEqual
                        If Not CType(valuecell.Value, String).Equals(condition.Value1) Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                    ' Any non-null value satisfies IsNotNull.
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsNotNull
                        ConditionStyle = condition.FormatStyle
                        Exit For
                    Case Global.Janus.Windows.GridEX.ConditionOperator.IsNotEmpty
                        If CType(valuecell.Value, String).Length > 0 Then
                            ConditionStyle = condition.FormatStyle
                            Exit For
                        Else
                        End If
                End Select
            End If
        Next
        Return ConditionStyle
    End Function

#End Region

    ''' <summary>
    ''' Reads the default value of the class's open command under HKEY_CLASSES_ROOT and removes the
    ''' "%1" placeholder so the caller can append its own quoted path. A missing key leaves rKey as
    ''' Nothing, and the next call then throws; ExportToHTML catches that exception.
    ''' </summary>
    Private Shared Function GetLauncherPath(ByVal ClassName As String) As String
        Dim rKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClassName + "\\shell\\open\\command", False)
        Dim vTempString As String = CType(rKey.GetValue(""), String)
        rKey.Close()
        vTempString = vTempString.Replace("%1", "")
        Return vTempString
    End Function

    ''' <summary>
    ''' Returns ValueIfNull for Nothing or DBNull and the expression otherwise. IIf evaluates both
    ''' branches, which is harmless here because both are plain values.
    ''' </summary>
    Private Shared Function NVL(ByVal Expression As Object, Optional ByVal ValueIfNull As Object = Nothing) As Object
        Return IIf(IsDBNull(Expression) OrElse IsNothing(Expression), ValueIfNull, Expression)
    End Function

End Class
