Imports System.IO
Imports System.Windows.Forms
Imports ExcelHost
Imports velvatix.BO.SQLBuilder
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in's Excel event handlers (selection, open, typing, double-click) and its template-design
''' launchers, driven in the host as a user does them, logged in.
''' </summary>
Public Class AddinEventTests

    ''' <summary>
    ''' A template workbook: sheet Report, and &lt;#Config&gt; with the user table T (accounts: code,
    ''' name; described as Accounts) in row 10 and the variable Customer in M12:N12. Report is active.
    ''' </summary>
    Private Shared Function Template(host As Host) As Excel.Worksheet
        Dim report = host.Application.ActiveWorkbook.Worksheets(1)
        report.Name = "Report"
        ' Adding the config sheet after Report keeps Report as Worksheets(1), so the report stays
        ' the first sheet.
        Dim config = host.Application.ActiveWorkbook.Worksheets.Add(After:=report)
        config.Name = "<#Config>"
        config.Range("A1").Value = "Variable"
        ' Row 10 holds table T: its name in A10 and its USER TABLE query in B10. E10 holds the
        ' description that the designer shows as "T - Accounts".
        UserTable(config, 10, "T", "CA\ACCNT_CODE", "CA\ACCNT_NAME")
        config.Range("E10").Value = "Accounts"
        ' The variable's name goes in M12 and its description in N12. The double-click test
        ' expects to land on M12, and the designer lists the variable as "Customer - The
        ' customer".
        config.Range("M12").Value = "Customer"
        config.Range("N12").Value = "The customer"
        ' Worksheets.Add makes the new sheet active, so Report is activated again. The tests take
        ' the report from ActiveSheet and type their tags into it.
        report.Activate()
        Return config
    End Function

    ''' <summary>A user table in &lt;#Config&gt;: its name in A, its query (XML of the fields) in B.</summary>
    Private Shared Sub UserTable(config As Excel.Worksheet, row As Integer, name As String, ParamArray fields() As String)
        ' The query is named after the table and has AnalQ0 set to CA. The fields are added in
        ' argument order, and that order is the column order the tests expect back, e.g.
        ' ACCNT_CODE before ACCNT_NAME.
        Dim q = QD.BlankQD(name)
        q.AnalQ0 = "CA"
        For Each f In fields
            q.AddSelectedField(f)
        Next
        config.Cells(row, 1).Value = name
        ' DisableFormatting keeps the whole XML on one line, so column B holds a single USER
        ' TABLE(...) text.
        config.Cells(row, 2).Value = "USER TABLE(" & q.ToXElement().ToString(SaveOptions.DisableFormatting) & ")"
    End Sub

    <Fact>
    Public Sub SelectingCellsWhileADialogBoxHasTheFocusWritesTheirAddressAndNamesTheRange()
        Dim host = AddinTests.StartLoggedIn()
        ' The sheet is renamed so the address written back into the dialog reads Data!C2:C3.
        host.Application.ActiveSheet.Name = "Data"
        ' Import's field map (targets of MapData.txt, put back after): the picked field's box takes the cells, named f__<field>.
        VELSARIA.ImportTarget.GetTargets() ' writes the file when there is none
        ' The file's current text is kept in before so the Finally block can put it back.
        Dim map = Path.Combine(velvatix.Helper.FileRepository.GetAppFolder(), "Lanletec", "MapData.txt"), before = File.ReadAllText(map)
        ' The file now holds one target with two rows, Account and Amount, and the dialog's grid
        ' lists them in that order.
        File.WriteAllText(map, "<Targets><target id=""Budget (BUD)""><row id=""Account"" required=""Y""/><row id=""Amount""/></target></Targets>")
        Try
            Assert.True(host.Click("Import"))
            Dim dlg = DirectCast(host.AddinModule, SoldeLio.AddinModule).MDlg
            dlg.TargetTextBox.Text = "Budget (BUD)"
            ' ValidateChildren with no constraints runs every child's validation, as leaving the
            ' box would, so the grid is filled for the typed target.
            dlg.ValidateChildren(ValidationConstraints.None)
            Dim grid = Ctl(Of DataGridView)(dlg, "Grid")
            ' Rows(1) is the second row, Amount, so the selected cells are mapped to that field
            ' and the name becomes f__Amount.
            grid.CurrentCell = grid.Rows(1).Cells(0)
            host.SelectRange("C2:C3")
            Assert.Equal("Data!C2:C3", Ctl(Of Control)(dlg, "txtMapTo").Text)
            Assert.Equal("$C$2:$C$3", host.Application.Range("f__Amount").Address)
            dlg.Close()
        Finally
            ' The restore runs even when an assertion fails, so later tests do not read the
            ' replaced targets.
            File.WriteAllText(map, before)
            VELSARIA.ImportTarget.GetTargets() ' the targets read last are what it writes to a missing file
        End Try
        ' Formula Link's From box (for B2): a reference fixed on what differs from B2.
        host.SelectRange("B2")
        Assert.True(host.Click("Formula Link"))
        ' Using disposes the dialog when the block ends.
        Using f = Application.OpenForms.OfType(Of VELSARIA.XLBUI).Single
            Dim from = Ctl(Of Control)(f, "txtFrom")
            ' The From box must have the focus for the selection change to be written into it.
            from.Focus()
            host.SelectRange("B7")
            ' B7 is in the same column as B2 and only its row differs, so only the row is fixed:
            ' B$7. D2 is the opposite case, so the column is fixed: $D2.
            Assert.Equal("B$7", from.Text)
            host.SelectRange("D2")
            Assert.Equal("$D2", from.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookOpenSetsTheCalculationForTheSession()
        Dim host = AddinTests.StartLoggedIn()
        Dim dir = Folder("open"), book = host.Application.ActiveWorkbook
        ' After each SaveAs the workbook takes the new name, so debug.xls and out.xls are left as
        ' files to open.
        For Each f In {"debug.xls", "out.xls", "open.xls"} ' the last stays open
            book.SaveAs(Path.Combine(dir, f))
        Next
        Dim app = host.Application
        ' Debug mode is on only while debug.xls opens and is switched off in Finally, so no other
        ' step runs with it set.
        VELSARIA.SettingsProvider._debugMode = True
        Try
            app.Workbooks.Open(Path.Combine(dir, "debug.xls"))
        Finally
            VELSARIA.SettingsProvider._debugMode = False
        End Try
        ' Opened while logged in, the workbook leaves the application on manual calculation with
        ' CalculateBeforeSave off.
        Assert.Equal({Excel.XlCalculation.xlCalculationManual, False}, {app.Calculation, app.CalculateBeforeSave})
        Assert.True(host.Click("LogOut"))
        app.Workbooks.Open(Path.Combine(dir, "out.xls"))
        ' Once logged out, opening a workbook gives automatic calculation and CalculateBeforeSave
        ' on.
        Assert.Equal({Excel.XlCalculation.xlCalculationAutomatic, True}, {app.Calculation, app.CalculateBeforeSave})
    End Sub

    <Fact>
    Public Sub TypingMarkersInATemplateExpandsTheUserTableColumns()
        Dim host = AddinTests.StartLoggedIn()
        Dim config = Template(host), report = host.Application.ActiveSheet
        ' The marker expands to one marker per column of T, written across the row from A2, and A2
        ' is given the name __T__.
        host.Edit("A2", "<#T.*>")
        Assert.Equal({"<#T.ACCNT_CODE>", "<#T.ACCNT_NAME>"}, {report.Range("A2").Value, report.Range("B2").Value})
        Assert.Equal("$A$2", host.Application.Range("__T__").Address)
        host.Edit("A5", "<#T.*>") ' already expanded (the name __T__ exists): left as typed
        Assert.Equal({"<#T.*>", Nothing}, {report.Range("A5").Value, report.Range("B5").Value})
        ' With three stars each column marker is wrapped in List(...).
        host.Edit("A3", "<#T.***>")
        Assert.Equal({"<#List(T.ACCNT_CODE)>", "<#List(T.ACCNT_NAME)>"}, {report.Range("A3").Value, report.Range("B3").Value})
        ' B4 is filled first to show that the two-star form leaves the neighbouring cell alone.
        report.Range("B4").Value = "kept"
        host.Edit("A4", "<#T.**>")
        Assert.Equal({"ACCNT_CODE", "kept"}, {report.Range("A4").Value, report.Range("B4").Value})
        ' DISTINCT in <#Config>: the picked table and columns become a grouped user table.
        config.Activate()
        ' Each dialog is answered by its title: the "Select User Table" picker gets T, and the
        ' other picker gets the two columns.
        Answering(Sub(f) Pick(f, If(f.Text = "Select User Table", {"T"}, {"ACCNT_CODE", "ACCNT_NAME"})), Sub() host.Edit("A11", "DISTINCT(field1; field2)"))
        ' The new row's name is the table, _GRBY_, and the picked columns joined with underscores.
        ' The placeholders field1 and field2 are replaced by those columns, separated by
        ' semicolons.
        Assert.Equal({"T_GRBY_ACCNT_CODE_ACCNT_NAME", "T", "DISTINCT(ACCNT_CODE;ACCNT_NAME)"}, {config.Range("A11").Value, config.Range("B11").Value, config.Range("C11").Value})
    End Sub

    <Fact>
    Public Sub RelationshipTypedInConfigIsWrittenByItsDialogAndEditedOnDoubleClick()
        Dim host = AddinTests.StartLoggedIn()
        Dim config = Template(host)
        ' Table L in row 11 has the same two fields, so a field of T can be paired with a field of
        ' L.
        UserTable(config, 11, "L", "CA\ACCNT_CODE", "CA\ACCNT_NAME")
        config.Activate()
        ' The dialog is filled as a user would fill it: master T, detail L, and one field pair
        ' matching ACCNT_CODE to ACCNT_CODE.
        Answering(Sub(f)
                      Ctl(Of ComboBox)(f, "txtMaster").Text = "T"
                      Ctl(Of ComboBox)(f, "txtDetail").Text = "L"
                      Ctl(Of ComboBox)(f, "txtM1").Text = "ACCNT_CODE"
                      Ctl(Of ComboBox)(f, "txtD1").Text = "ACCNT_CODE"
                      Ctl(Of Button)(f, "btnOK").PerformClick()
                  End Sub, Sub() host.Edit("A14", "RELATIONSHIP T->L"))
        Assert.Equal({"RELATIONSHIP", "T->L", "ACCNT_CODE->ACCNT_CODE"}, {config.Range("A14").Value, config.Range("B14").Value, config.Range("C14").Value})
        ' Double-click: the dialog opens on the row's link; a second field pair is added.
        Dim opened As String = Nothing
        Assert.Empty(Answering(Sub(f)
                                   ' What the dialog shows is recorded before it is changed, to
                                   ' check that it opens on the pair already written in row 14.
                                   opened = Ctl(Of ComboBox)(f, "txtMaster").Text & "/" & Ctl(Of ComboBox)(f, "txtM1").Text
                                   Ctl(Of ComboBox)(f, "txtM2").Text = "ACCNT_NAME"
                                   Ctl(Of ComboBox)(f, "txtD2").Text = "ACCNT_NAME"
                                   Ctl(Of Button)(f, "btnOK").PerformClick()
                               End Sub, Sub() Assert.True(host.DoubleClick("A14"))))
        Assert.Equal("T/ACCNT_CODE", opened)
        ' Field pairs are written in order and separated by semicolons.
        Assert.Equal("ACCNT_CODE->ACCNT_CODE;ACCNT_NAME->ACCNT_NAME", config.Range("C14").Value)
        ' Double-click again: the first pair is cleared, so only the second one is written.
        Assert.Empty(Answering(Sub(f)
                                   Ctl(Of ComboBox)(f, "txtM1").Text = ""
                                   Ctl(Of Button)(f, "btnOK").PerformClick()
                               End Sub, Sub() Assert.True(host.DoubleClick("A14"))))
        Assert.Equal("ACCNT_NAME->ACCNT_NAME", config.Range("C14").Value)
    End Sub

    <Fact>
    Public Sub DoubleClickOnAVariableTagGoesToItsRowInConfig()
        Dim host = AddinTests.StartLoggedIn()
        Template(host)
        ' The variable's tag is typed first; double-clicking it looks the name up in <#Config>,
        ' where it sits in M12.
        host.Edit("C1", "<#Customer>")
        Assert.True(host.DoubleClick("C1"))
        Assert.Equal("<#Config>", host.Application.ActiveSheet.Name)
        Assert.Equal("$M$12", host.Application.ActiveCell.Address)
    End Sub

    <Fact>
    Public Sub DesignShowsTheDictionaryOfConfigReloadsItAndSelectsATablesBand()
        Dim host = AddinTests.StartLoggedIn()
        Dim config = Template(host)
        ' The name marks A2:B2 as T's band, as the typing test's expansion would.
        host.Application.Range("Report!A2:B2").Name = "__T__"
        Assert.True(host.Click("Design"))
        Dim designer = Application.OpenForms.OfType(Of VELSARIA.ReportDesigner).Single
        Dim tree = Ctl(Of TreeView)(designer, "tvDictionary")
        Dim tables = tree.Nodes("Tables")
        ' Table nodes read "name - description", the description coming from column E of the
        ' table's row.
        Assert.Equal({"T - Accounts"}, tables.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"ACCNT_CODE", "ACCNT_NAME"}, tables.Nodes("T").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"Customer - The customer"}, tree.Nodes("Variables").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        ' Picking a table selects its band.
        config.Activate()
        tree.SelectedNode = tables.Nodes("T")
        Assert.Equal({"Report", "$A$2:$B$2"}, {host.Application.ActiveSheet.Name, host.Application.Selection.Address})
        ' Reload: a table added to <#Config> since is in the new dictionary.
        UserTable(config, 11, "L", "CA\ACCNT_NAME")
        Ctl(Of Button)(designer, "btnReload").PerformClick()
        ' Reload disposes the current designer and opens a new one, so the new one is looked up
        ' again.
        Assert.True(designer.IsDisposed)
        Using reloaded = Application.OpenForms.OfType(Of VELSARIA.ReportDesigner).Single
            ' Node names follow the tables' row order in <#Config>: T in row 10, L in row 11.
            Assert.Equal({"T", "L"}, Ctl(Of TreeView)(reloaded, "tvDictionary").Nodes("Tables").Nodes.Cast(Of TreeNode).Select(Function(n) n.Name))
        End Using
    End Sub

    <Fact>
    Public Sub PreviewMappedDataShowsTheNamedRangeOfTheSavedFile()
        Dim host = AddinTests.StartLoggedIn()
        Dim s = host.Application.ActiveSheet
        s.Range("A1:B1").Value = {"Code", "Rate"}
        s.Range("A2:B2").Value = {"EUR", 1.5}
        s.Range("A3:B3").Value = {"USD", 1}
        s.Range("A1:B3").Name = "Rates"
        ' The named range Rates is saved into the file that the preview reads.
        host.Application.ActiveWorkbook.SaveAs(Path.Combine(Folder("preview"), "Rates.xls"))
        ' The value is changed after saving, so an expected 1.5 in B2 shows that the preview reads
        ' the saved file and not the open sheet.
        s.Range("B2").Value = 9 ' not saved
        Dim rows As New List(Of String)
        ' The preview form's rows are collected as cell values joined by "="; any other form is a
        ' prompt and gets the range name.
        Answering(Sub(f)
                      If f.Name = "PreviewGrid" Then
                          rows.AddRange(Ctl(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("=", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)))))
                          f.Close()
                      Else
                          Enter(f, "Rates")
                      End If
                  End Sub, Sub() Assert.True(host.Click("PreviewMappedData")))
        ' Only two rows come back, so the range's first row, Code and Rate, is not among the grid
        ' rows.
        Assert.Equal({"EUR=1.5", "USD=1"}, rows)
    End Sub

    <Fact>
    Public Sub ReportDesignLaunchersShowAndHideTheTemplateDesignGroup()
        Dim host = AddinTests.StartLoggedIn()
        Dim design = host.RibbonControls.Single(Function(c) c.Caption = "Design")
        Assert.True(host.IsAvailable(design))
        ' While the group is hidden, Template Design reports False when launched again.
        Assert.True(host.Launch("Template Design")) ' hide designer
        Assert.False(host.IsAvailable(design))
        Assert.False(host.Launch("Template Design"))
        ' The other launcher toggles the group: it shows it once and hides it the next time.
        Assert.True(host.Launch("Lanletec Link")) ' report design: toggles
        Assert.True(host.IsAvailable(design))
        Assert.True(host.Launch("Lanletec Link"))
        Assert.False(host.IsAvailable(design))
    End Sub
End Class
