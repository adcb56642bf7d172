Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Janus.Windows.GridEX
Imports velvatix.BO
Imports Xunit

''' <summary>
''' What a user does inside the Analyser family of dialogs (VELSARIA): the Analyser opened by the add-in's
''' Analyse on a TT_VELSARIA_EB cell, its toolbar, schema tree and grid context menu (cmsGridEx).
''' </summary>
Public Class AnalyserTests

    ''' <summary>The TT_VELSARIA_EB formula over the accounts from..to with these outputs.</summary>
    Private Shared Function Formula(from As String, [to] As String, ParamArray outputs() As String) As String
        Return String.Format("=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F={0},T={1},K=ACCNT_CODE,{2}"",$C$4)", from, [to], String.Concat(outputs.Select(Function(o) "E=,O=" & o & ",")))
    End Function

    ''' <summary>The add-in started and logged in, the formula typed in C4 and Analyse clicked: the Analyser it shows.</summary>
    Private Shared Function Analyse(ByRef host As ExcelHost.Host, formula As String) As VELSARIA.Analyser
        host = AddinTests.StartLoggedIn()
        host.Edit("C4", formula)
        Assert.True(host.Click("Analyse"))
        Dim frm = Application.OpenForms.OfType(Of VELSARIA.Analyser).Last
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Function Grid(f As Form) As GridEX
        Return Ctl(Of GridEX)(f, "GridEX1")
    End Function

    ''' <summary>The record rows of a grid, each as its column values joined by "|".</summary>
    Private Shared Function Rows(g As GridEX) As String()
        Dim keys = g.RootTable.Columns.Cast(Of GridEXColumn).Select(Function(c) c.Key).ToList
        Return Enumerable.Range(0, g.RowCount).Select(Function(i) g.GetRow(i)).Where(Function(r) r.RowType = RowType.Record).
            Select(Function(r) String.Join("|", keys.Select(Function(k) Convert.ToString(r.Cells(k).Value).Trim))).ToArray
    End Function

    ''' <summary>Opens the grid's context menu (cmsGridEx) and clicks the item with this name.</summary>
    Private Shared Sub MenuClick(g As GridEX, item As String)
        g.ContextMenuStrip.Show(g, 5, 5)
        Dim itm = Items(g.ContextMenuStrip.Items).Single(Function(i) i.Name = item)
        g.ContextMenuStrip.Close()
        itm.PerformClick()
    End Sub

    Private Shared Iterator Function Items(list As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        For Each i As ToolStripItem In list
            Yield i
            If TypeOf i Is ToolStripDropDownItem Then
                For Each s In Items(DirectCast(i, ToolStripDropDownItem).DropDownItems)
                    Yield s
                Next
            End If
        Next
    End Function

    Private Shared Function Values(g As GridEX, key As String) As String()
        Return Enumerable.Range(0, g.RowCount).Select(Function(i) Convert.ToString(g.GetRow(i).Cells(key).Value).Trim).ToArray
    End Function

    Private Shared Sub Press(f As Form, button As String)
        Ctl(Of ToolStrip)(f, "ToolStrip1").Items(button).PerformClick()
    End Sub

    <Fact>
    Public Sub DoubleClickOnASchemaFieldAddsItsColumn()
        TestDb.Accounts("AF-100=Cash", "AF-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula("AF-100", "AF-200", "ACCNT_CODE"))
            Dim tv = Ctl(Of TreeView)(frm, "TreeView1")
            Dim node = tv.Nodes.Find("ACCNT_NAME", True).First
            node.EnsureVisible()
            Application.DoEvents()
            Dim b = node.Bounds
            GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tv, {New MouseEventArgs(MouseButtons.Left, 2, b.X + 2, b.Y + 2, 0)})
            Assert.Equal({"AF-100|Cash", "AF-200|Bank"}, Rows(Grid(frm)))
        End Using
    End Sub

    <Fact>
    Public Sub HidingAColumnDropsItsField()
        TestDb.Accounts("AH-100=Cash", "AH-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula("AH-100", "AH-200", "ACCNT_CODE", "ACCNT_NAME"))
            Dim g = Grid(frm)
            MenuClick(g, "cmnShowHiddenColumn")
            Using chooser = Application.OpenForms.OfType(Of VELSARIA.FieldChooserDialog).Single
                Dim list = Ctl(Of CheckedListBox)(chooser, "GridEXFieldChooserControl1")
                list.SetItemChecked(list.Items.Cast(Of GridEXColumn).ToList.FindIndex(Function(c) c.Key = "ACCNT_NAME"), False)
            End Using
            Assert.Equal({"ACCNT_CODE"}, g.RootTable.Columns.Cast(Of GridEXColumn).Select(Function(c) c.Key).ToArray)
            Assert.Equal({"AH-100", "AH-200"}, Rows(g))
        End Using
    End Sub

    <Fact>
    Public Sub PivotPutsTheRowsOnANewSheetUnderAPivotTable()
        TestDb.Accounts("AP-100=Cash", "AP-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Dim frm = Analyse(host, Formula("AP-100", "AP-200", "ACCNT_CODE", "ACCNT_NAME"))
        Press(frm, "btnPivoting")
        Assert.True(frm.IsDisposed)
        Dim sheet = host.Application.ActiveSheet
        Dim cells = From r In {1, 2, 3} Select String.Join("|", From c In {1, 2} Select Convert.ToString(sheet.Cells(r, c).Value).Trim)
        Assert.Equal({"ACCNT_CODE|ACCNT_NAME", "AP-100|Cash", "AP-200|Bank"}, cells.ToArray)
        Dim cache = host.Application.ActiveWorkbook.PivotCaches.Single
        Assert.Equal(sheet.Name & "!$A$1:$B$3", cache.SourceData)
        Assert.True(cache.PivotTables.Single.WizardShown)
    End Sub

    <Fact>
    Public Sub DocumentsListsTheLinksOfTheCurrentRow()
        TestDb.Accounts("AD-100=Cash", "AD-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula("AD-100", "AD-200", "ACCNT_CODE", "ACCNT_NAME"))
            TestDb.Run("DELETE FROM velvatix_DOCLINK WHERE REFERENCE LIKE 'AD-%'")
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "velvatix-ad-" & Guid.NewGuid.ToString("N") & ".txt")
            IO.File.WriteAllText(file, "scan")
            For Each refTitle In {"AD-100=Contract", "AD-100=Invoice scan", "AD-200=Other"}
                Dim link = DM.DOL.NewDOL()
                link.DocId = DM.DOC.SubmitFile(file, False)
                link.Reference = refTitle.Split("="c)(0)
                link.Title = refTitle.Split("="c)(1)
                link.Save()
            Next
            Dim listed As String() = Nothing
            Grid(frm).Row = 0 ' the user clicks the first row
            Answering(Sub(f)
                          listed = Values(Grid(f), "Name")
                          f.Close()
                      End Sub, Sub() Press(frm, "btnDocument"))
            Assert.Equal({"Contract", "Invoice scan"}, listed)
            IO.File.Delete(file)
        End Using
    End Sub

    <Fact>
    Public Sub PrintWritesTheGridAsAnHtmlFile()
        TestDb.Accounts("AX-100=Cash", "AX-150=R&D", "AX-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "velvatix-ax-" & Guid.NewGuid.ToString("N") & ".htm")
        Using frm = Analyse(host, Formula("AX-100", "AX-200", "ACCNT_CODE", "ACCNT_NAME"))
            ' The save dialog takes the file name; the browser it then launches is not there, and its message is answered.
            Answering(Sub(f)
                          f.Controls.OfType(Of ComboBox).Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                          f.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
                      End Sub, Sub() MenuClick(Grid(frm), "cmnPrint"))
        End Using
        Dim html = IO.File.ReadAllText(file)
        Assert.Matches("AX-100[\s\S]*Cash[\s\S]*AX-200[\s\S]*Bank", html)
        ' Cell text is written as HTML text.
        Assert.Contains(">R&amp;D</TD>", html)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub PredefinedFilterAndTotalRowOfTheGridMenu()
        TestDb.Accounts("AT-100=Cash", "AT-200=Bank", "AT-300=Stock")
        TestDb.Run("UPDATE SSRFACC SET CREDIT_LIM = CASE ACCNT_CODE WHEN 'AT-100' THEN 50 WHEN 'AT-200' THEN 500 ELSE 1000 END WHERE SUN_DB = 'DEM' AND ACCNT_CODE LIKE 'AT-%'")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula("AT-100", "AT-300", "ACCNT_CODE", "CREDIT_LIM"))
            Dim g = Grid(frm)
            Dim limit = g.RootTable.Columns("CREDIT_LIM")
            ' A stored filter, as a grid layout carries it, is offered under the predefined filters.
            g.RootTable.StoredFilters.Add(New GridEXStoredFilter With {.Key = "Large", .Description = "Large limits", .FilterCondition = New GridEXFilterCondition(limit, ConditionOperator.Greater, 100)})
            MenuClick(g, "Large")
            Assert.Equal({"AT-200", "AT-300"}, Values(g, "ACCNT_CODE"))
            ' Total on the column the user is in: the row under the records shows the sum.
            g.CurrentColumn = limit
            MenuClick(g, "cmnTotal")
            Dim total = g.Rows(g.Rows.Count - 1).Cells.Cast(Of DataGridViewCell).Single(Function(c) c.OwningColumn.Tag Is limit).FormattedValue
            Assert.Equal(1500D, Convert.ToDecimal(total))
        End Using
    End Sub

    ''' <summary>
    ''' A stored query over the accounts, filtered on ACCNT_CODE = {P1}, and a drill (UDRL) on the
    ''' ACCNT_CODE column that opens it; an Analyser on the accounts whose row at rowIndex the user
    ''' clicks, then the drill in its grid menu: inside is run in the AnalyserUI it shows.
    ''' </summary>
    Private Shared Sub Drill(prefix As String, rowIndex As Integer, inside As Action(Of Form))
        TestDb.Accounts(prefix & "-100=Cash", prefix & "-200=Bank")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula(prefix & "-100", prefix & "-200", "ACCNT_CODE"))
            Dim q = SQLBuilder.QD.NewQD(prefix & "Q")
            q.AnalQ0 = "CA"
            q.Descriptn = "Account"
            q.AddFilter("ACCNT_CODE", "", "{P1}")
            q.AddSelectedField("ACCNT_CODE")
            q.AddSelectedField("ACCNT_NAME")
            q.Save()
            If SQLBuilder.UDRL.Exists(prefix & "D") Then SQLBuilder.UDRL.DeleteUDRL(prefix & "D")
            Dim u = SQLBuilder.UDRL.NewUDRL(prefix & "D")
            u.Name = "Account"
            u.DataColumn = "ACCNT_CODE"
            u.QdId = prefix & "Q"
            u.Save()
            Dim g = Grid(frm)
            g.Row = rowIndex
            Answering(Sub(f)
                          inside(f)
                          f.Close()
                      End Sub, Sub() MenuClick(g, prefix & "D"))
        End Using
    End Sub

    <Fact>
    Public Sub DrillOnAColumnOpensItsStoredQueryForTheRowValue()
        Dim shown As String() = Nothing, title As String = Nothing
        Drill("AU", 1, Sub(f)
                           shown = Rows(Grid(f))
                           title = f.Text
                       End Sub)
        Assert.Equal({"AU-200|Bank"}, shown)
        Assert.Contains("AU-200", title)
    End Sub

    <Fact>
    Public Sub SaveLoadAndResetLayoutOfTheDrilledQuery()
        Dim saved As String = Nothing, reset As String = Nothing, frozen As Integer
        Drill("AL", 0, Sub(f)
                           Dim g = Grid(f)
                           ' The grid's layout file is named after its data source (the query's table, unnamed).
                           Dim file = velvatix.Helper.FileRepository.FullLayoutFileName(g.DataSource.ToString)
                           g.CurrentColumn = g.RootTable.Columns("ACCNT_NAME")
                           MenuClick(g, "cmnFreezeColumn")
                           MenuClick(g, "cmnSaveLayout")
                           saved = SQLBuilder.QD.GetQD("ALQ").Layout & "|" & IO.File.Exists(file)
                           MenuClick(g, "cmnUnFreezeColumn")
                           MenuClick(g, "cmnLoadLayout")
                           frozen = g.FrozenColumns
                           MenuClick(g, "cmnResetLayout")
                           reset = SQLBuilder.QD.GetQD("ALQ").Layout
                       End Sub)
        Assert.Matches("^.+\|True$", saved)
        Assert.Equal(2, frozen)
        ' Reset clears the layout kept in the query (the file of an unnamed table is left: empty view codes are ignored).
        Assert.Equal("", reset)
    End Sub

    <Fact>
    Public Sub ExpressionBuilderDefinesACalculatedColumnOfTheList()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("AE-100=Cash", "AE-200=Bank")
        host.Edit("C4", Formula("AE-100", "AE-200", "ACCNT_CODE", "ACCNT_NAME"))
        Assert.True(host.Click("Formula Link"))
        Using xl = Application.OpenForms.OfType(Of VELSARIA.XLBUI).Single
            ' Double-clicking a field in the builder's list appends it to the expression.
            Answering(Sub(f)
                          Dim fields = Ctl(Of DataGridView)(f, "KryptonDataGridView1")
                          Dim pick = Sub(code As String)
                                         fields.CurrentCell = fields.Rows.Cast(Of DataGridViewRow).Single(Function(r) DirectCast(r.DataBoundItem, SQLBuilder.Field).MyCode = code).Cells(0)
                                         GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(fields, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
                                     End Sub
                          Ctl(Of Control)(f, "UDOName").Text = "LABEL"
                          pick("ACCNT_CODE")
                          Ctl(Of Control)(f, "ExpressionTextBox").Text &= " + ' / ' + "
                          pick("ACCNT_NAME")
                          Ctl(Of Button)(f, "btnOK").PerformClick()
                      End Sub, Sub() Ctl(Of Button)(xl, "btnExpression").PerformClick())
            Ctl(Of Button)(xl, "btnList").PerformClick()
        End Using
        Dim sheet = host.Application.ActiveSheet
        ' The list under C4: its header row, then the rows; the calculated column is the third.
        Dim cells = From r In {5, 6, 7} Select Convert.ToString(sheet.Cells(r, 5).Value)
        Assert.Equal({"LABEL", "AE-100 / Cash", "AE-200 / Bank"}, cells.ToArray)
    End Sub

    <Fact>
    Public Sub ConditionalFormatSetInThePropertiesDialogColoursMatchingCells()
        TestDb.Accounts("AC-100=Cash", "AC-200=Bank")
        TestDb.Run("UPDATE SSRFACC SET CREDIT_LIM = CASE ACCNT_CODE WHEN 'AC-100' THEN 50 ELSE 500 END WHERE SUN_DB = 'DEM' AND ACCNT_CODE LIKE 'AC-%'")
        Dim host As ExcelHost.Host = Nothing
        Using frm = Analyse(host, Formula("AC-100", "AC-200", "ACCNT_CODE", "CREDIT_LIM"))
            Dim g = Grid(frm)
            Dim limit = g.RootTable.Columns("CREDIT_LIM")
            g.CurrentColumn = limit
            ' In the property grid the user sets the condition (limit > 100) and its back colour.
            Answering(Sub(f)
                          Dim c = DirectCast(Ctl(Of PropertyGrid)(f, "PropertyGrid1").SelectedObject, GridEXFormatCondition)
                          c.ConditionOperator = ConditionOperator.Greater
                          c.Value1 = 100
                          c.FormatStyle.BackColor = Color.Red
                          f.Close()
                      End Sub, Sub() MenuClick(g, "cmnConditionalFormat"))
            Dim backs As New Dictionary(Of Integer, Color)
            AddHandler g.CellFormatting, Sub(s, e) If e.ColumnIndex >= 0 AndAlso g.Columns(e.ColumnIndex).Tag Is limit Then backs(e.RowIndex) = e.CellStyle.BackColor
            ' The record rows follow the filter row; showing a cell formats it.
            Dim shown = From i In Enumerable.Range(1, g.RowCount) Let v = g.Rows(i).Cells.Cast(Of DataGridViewCell).Single(Function(c) c.OwningColumn.Tag Is limit).FormattedValue Select backs(i) = Color.Red
            Assert.Equal({False, True}, shown.ToArray)
        End Using
    End Sub
End Class
