Imports System.Reflection
Imports System.Windows.Forms
Imports VELSARIA
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Formula Link dialog's (XLBUI) outputs other than the formula, the User Tables dialog, and the
''' flag / return-to-cell commands, run in the host as a user does them; read back from the workbook.
''' </summary>
Public Class AddinQueryTests

    ''' <summary>The open Formula Link dialog.</summary>
    Private Shared Function Dialog() As XLBUI
        ' Single throws unless exactly one Formula Link dialog is open.
        Return Application.OpenForms.OfType(Of XLBUI).Single
    End Function

    ''' <summary>In the dialog: the data source, a filter on field from..to (when given), the output fields (double-clicked).</summary>
    Private Shared Sub Define(f As XLBUI, source As String, outputs As String(), Optional filter As String = Nothing, Optional from As String = Nothing, Optional [to] As String = Nothing)
        f.txtSource.Text = source
        ' Validation runs after the source is set; this fills tvFields, whose nodes the filter and
        ' outputs below select.
        f.ValidateChildren(ValidationConstraints.None)
        If filter IsNot Nothing Then
            f.tvFields.SelectedNode = f.tvFields.Nodes(filter)
            ' Add Filter takes the selected field, and its range is then typed into From and To.
            f.btnAddFilter.PerformClick()
            f.txtFrom.Text = from
            f.txtTo.Text = [to]
        End If
        For Each o In outputs
            ' OnNodeMouseDoubleClick is protected, so it is called through reflection with
            ' NonPublic binding. The left button and a click count of 2 act as a user's
            ' double-click, and each output is added in the order given.
            GetType(TreeView).GetMethod("OnNodeMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.tvFields, {New TreeNodeMouseClickEventArgs(f.tvFields.Nodes(o), MouseButtons.Left, 2, 0, 0)})
        Next
    End Sub

    <Fact>
    Public Sub FormulaLinkWritesTheDefinitionAsHiddenCommentThenAsTag()
        Dim host = AddinTests.StartLoggedIn()
        ' SelectRange returns the selected range, and the checks below read that range's comment
        ' and value.
        Dim cell = host.SelectRange("B3")
        Assert.True(host.Click("Formula Link"))
        Assert.Empty(Answering(Sub()
                                   Using f = Dialog()
                                       Define(f, "CA", {"ACCNT_NAME"}, "ACCNT_CODE", "FC-100", "FC-199")
                                       f.btnComment.PerformClick()
                                   End Using
                               End Sub))
        Const definition = "0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=FC-100,T=FC-199,K=CA\ACCNT_CODE,E=,O=CA\ACCNT_NAME,"
        ' The comment is a formula text: the definition, then the cell's absolute address,
        ' separated by a comma.
        Assert.Equal("=TT_VELSARIA_EB(""" & definition & """,$B$3)", cell.Comment.Text)
        ' The comment is hidden and the cell itself stays empty.
        Assert.False(cell.Comment.Visible)
        Assert.Null(cell.Value)
        ' A double-click on the comment opens the dialog on its definition; the tag written from it holds the same.
        Assert.True(host.DoubleClick("B3"))
        Assert.Empty(Answering(Sub()
                                   Using f = Dialog()
                                       Assert.Equal("CA", f.txtSource.Text)
                                       f.btnCreateTag.PerformClick()
                                   End Using
                               End Sub))
        ' The tag carries the same definition and address as the comment, but separated by a
        ' semicolon and wrapped in <#...>.
        Assert.Equal("<#TT_VELSARIA_EB(""" & definition & """;$B$3)>", cell.Value)
    End Sub

    <Fact>
    Public Sub UserTablesWriteTheDefinitionIntoTheConfigSheet()
        Dim host = AddinTests.StartLoggedIn()
        Dim data = host.Application.ActiveSheet
        ' The added sheet is placed before the active one and becomes active, so B10 is selected
        ' on <#Config>.
        host.Application.ActiveWorkbook.Worksheets.Add().Name = "<#Config>"
        Dim cell = host.SelectRange("B10")
        Const definition = "0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,E=,O=CA\ACCNT_CODE,E=,O=CA\ACCNT_NAME,"
        Assert.True(host.Click("User Tables"))
        Assert.Empty(Answering(Sub()
                                   Using f = Dialog()
                                       ' In User Tables mode the user-table output button is the
                                       ' only one of the four that is visible.
                                       Assert.Equal({False, False, False, True}, {f.btnCreateFormula.Visible, f.btnComment.Visible, f.btnCreateTag.Visible, f.btnUDOutput.Visible})
                                       Define(f, "CA", {"ACCNT_CODE", "ACCNT_NAME"})
                                       f.btnUDOutput.PerformClick()
                                       Assert.Equal("USER TABLE(""" & definition & """;$B$10)", cell.Value)
                                       f.chkXML.Checked = True
                                       ' With XML checked, a second output replaces B10 with the
                                       ' query as XML.
                                       f.btnUDOutput.PerformClick()
                                   End Using
                               End Sub))
        Dim xml = CStr(cell.Value)
        ' The line breaks are removed first because "." in the pattern does not match a newline.
        Assert.Matches("^USER TABLE\(<QD .*</QD>\)$", xml.Replace(vbLf, ""))
        ' "USER TABLE(" is 11 characters and ")" is one, so Substring(11, Length - 12) leaves only
        ' the XML.
        Dim qd = XElement.Parse(xml.Substring(11, xml.Length - 12))
        Assert.Equal({"CA", "DEM"}, {qd.@AnalQ0, qd.@DTB})
        Assert.Equal({"CA\ACCNT_CODE", "CA\ACCNT_NAME"}, qd.<Selection>.Select(Function(x) x.@Code))
        ' A double-click on the USER TABLE(<QD ..>) cell opens the dialog on its query again.
        Assert.True(host.DoubleClick("B10"))
        Using f = Dialog()
            ' The reopened dialog lists the two selected fields, with only the user-table output
            ' available.
            Assert.Equal({"CA", "2", "True", "False"}, {f.txtSource.Text, CStr(f.gridSelected.Rows.Count), CStr(f.btnUDOutput.Visible), CStr(f.btnCreateFormula.Visible)})
        End Using
        ' So does one on a cell whose comment holds the query; written outside <#Config>!B the user is warned.
        data.Activate()
        ' The comment holds the same query as XML, taken from the parsed element.
        data.Range("D2").AddComment(qd.ToString)
        Assert.True(host.DoubleClick("D2"))
        Dim warned = Answering(Sub()
                                   Using f = Dialog()
                                       f.btnUDOutput.PerformClick()
                                   End Using
                               End Sub)
        Assert.Equal({"User Table Tag is supposed to insert to column B of the <#Config> sheet."}, warned)
        ' The value is still written after the warning, using the text form and D2's own address.
        Assert.Equal("USER TABLE(""" & definition & """;$D$2)", data.Range("D2").Value)
    End Sub

    <Fact>
    Public Sub FormulaLinkListsTheRowsBelowTheCellAndPivotsThem()
        Dim host = AddinTests.StartLoggedIn()
        ' XQ-300 lies outside the XQ-100..XQ-199 filter, so only two accounts are expected.
        TestDb.Accounts("XQ-100=Cash", "XQ-150=Bank", "XQ-300=Stock")
        Dim sheet = host.Application.ActiveSheet
        Dim cell = host.SelectRange("B3")
        ' For rows first to last, the lambda reads the cells in column col and col + 1 and joins
        ' them with "|", e.g. rows(sheet, 2, 3, 7) reads B3:C7.
        Dim rows = Function(s As Excel.Worksheet, col As Integer, first As Integer, last As Integer) Enumerable.Range(first, last - first + 1).Select(Function(r) s.Cells(r, col).Value & "|" & s.Cells(r, col + 1).Value).ToArray
        Assert.True(host.Click("Formula Link"))
        Assert.Empty(Answering(Sub()
                                   Using f = Dialog()
                                       Define(f, "CA", {"ACCNT_CODE", "ACCNT_NAME"}, "ACCNT_CODE", "XQ-100", "XQ-199")
                                       f.btnList.PerformClick()
                                       ' Rows 3 and 4 both hold the column names, the two matching
                                       ' accounts follow, and row 7 is empty.
                                       Assert.Equal({"ACCNT_CODE|ACCNT_NAME", "ACCNT_CODE|ACCNT_NAME", "XQ-100|Cash", "XQ-150|Bank", "|"}, rows(sheet, 2, 3, 7))
                                       Assert.Equal("=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=XQ-100,T=XQ-199,K=CA\ACCNT_CODE,E=,O=CA\ACCNT_CODE,E=,O=CA\ACCNT_NAME,"",$B$3)", cell.Comment.Text)
                                       ' Listed again, narrower, with the query kept as XML: the old rows are cleared first.
                                       f.txtTo.Text = "XQ-100"
                                       f.chkXML.Checked = True
                                       f.btnList.PerformClick()
                                       ' Row 6 is empty, so XQ-150 from the first listing was
                                       ' cleared.
                                       Assert.Equal({"XQ-100|Cash", "|"}, rows(sheet, 2, 5, 6))
                                       Assert.Equal("Extracted '1' rows", host.Application.StatusBar)
                                       ' The comment is now XML, and its filter carries the new
                                       ' upper bound.
                                       Assert.Equal("XQ-100", XElement.Parse(cell.Comment.Text).<Filter>.Single.@FilterTo)
                                       ' Pivot: the rows go to a new sheet, the pivot table wizard is started on them.
                                       f.btnPivot.PerformClick()
                                   End Using
                               End Sub))
        Dim pivot = host.Application.ActiveSheet
        Assert.NotSame(sheet, pivot)
        ' The new sheet starts at A1 with the column names and the one listed row; row 3 is empty.
        Assert.Equal({"ACCNT_CODE|ACCNT_NAME", "XQ-100|Cash", "|"}, rows(pivot, 1, 1, 3))
        Dim cache = Assert.Single(host.Application.ActiveWorkbook.PivotCaches)
        ' The pivot source covers exactly A1:B2: the header row and one data row.
        Assert.Equal(pivot.Name & "!$A$1:$B$2", cache.SourceData)
        Assert.True(Assert.Single(cache.PivotTables).WizardShown)
    End Sub

    <Fact>
    Public Sub FlaggedCellIsSelectedAgainOnItsSheet()
        Dim host = AddinTests.StartLoggedIn()
        host.SelectRange("C5")
        ' C5 is flagged, the selection moves to D7, and selecting the flagged cell must bring the
        ' active cell back to C5.
        Assert.Empty(Answering(Sub() LanletecCmd(host, "lanletec://action.FlagCurrentCell")))
        host.SelectRange("D7")
        Assert.Empty(Answering(Sub() LanletecCmd(host, "lanletec://action.SelectFlaggedCell")))
        Assert.Equal("$C$5", host.Application.ActiveCell.Address)
    End Sub
End Class
