Imports System.IO
Imports System.Windows.Forms
Imports ExcelHost
Imports velvatix.BO.SQLBuilder
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>The add-in's report, command and import jobs, run from its ribbon in the host stand-in.</summary>
Public Class AddinReportTests

    ''' <summary>
    ''' A report template as the designer leaves it: sheet Report with the band __T__ over row 2
    ''' (&lt;#T.ACCNT_CODE&gt;, &lt;#T.ACCNT_NAME&gt;), and &lt;#Config&gt; with the version in B2 and the user table T
    ''' (the accounts whose code starts with prefix, a query in XML) in A10:B10; saved as file.
    ''' </summary>
    Private Shared Sub Template(host As Host, file As String, prefix As String, version As Integer)
        Dim wb = host.Application.Workbooks.Add()
        Dim report = wb.Worksheets(1)
        report.Name = "Report"
        report.Range("A1").Value = "Accounts"
        report.Range("A2").Value = "<#T.ACCNT_CODE>"
        report.Range("B2").Value = "<#T.ACCNT_NAME>"
        ' The name between the double underscores, T, is the user table listed in A10 of the
        ' config sheet and the prefix of each placeholder in the band, so all three must agree for
        ' the band to be filled.
        report.Range("A2:B2").Name = "__T__"
        ' The config sheet goes after Report; the Run test expects the produced report to keep
        ' only the Report sheet, so this sheet is used while filling and left out of the output.
        Dim config = wb.Worksheets.Add(After:=report)
        config.Name = "<#Config>"
        config.Range("B2").Value = version
        ' The query is named T to match the band and the A10 entry; its base analysis is CA, it
        ' selects code and name, and it filters the code by the parameter placeholder {P1}.
        Dim q = QD.BlankQD("T")
        q.AnalQ0 = "CA"
        q.AddSelectedField("CA\ACCNT_CODE")
        q.AddSelectedField("CA\ACCNT_NAME")
        q.AddFilter("CA\ACCNT_CODE", "", "{P1}")
        ' The dictionary gives P1 the value ^= followed by the prefix; with prefix RT that is
        ' ^=RT, under which the Run test expects RT100 and RT200 but not RX300.
        q.DecorateFilters(New Dictionary(Of String, String) From {{"P1", "^=" & prefix}})
        config.Range("A10").Value = "T"
        ' DisableFormatting writes the XML without indentation or line breaks, so the whole query
        ' fits in one cell inside USER TABLE(...).
        config.Range("B10").Value = "USER TABLE(" & q.ToXElement().ToString(SaveOptions.DisableFormatting) & ")"
        ' Activating Report before saving makes it the sheet the file opens on; the Submit test
        ' expects the stored template's sheet to be Report, not the config sheet added last.
        report.Activate()
        wb.SaveAs(file)
    End Sub

    <Fact>
    Public Sub RunFillsTheTemplateBandFromItsUserTable()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("RT100=First", "RT200=Second", "RX300=Not in the report") ' the report keeps only the accounts the cached chart knows
        ' Version 1 goes in B2 of the config sheet; the report file asserted below is named
        ' Accounts, the template file name without .template.xls.
        Template(host, Path.Combine(Folder("run"), "Accounts.template.xls"), "RT", 1)
        ' Row 1 of <#Config> stays empty; the variable Title in P10:Q10 is on its last used row.
        host.Application.Range("Report!A1").Value = "<#Title>"
        ' A1 first held the heading Accounts and now holds the placeholder, and the variable's
        ' value is Accounts too, so the check on A1 passes only if the placeholder is replaced by
        ' that value.
        host.Application.Range("'<#Config>'!P10:Q10").Value = {"Title", "Accounts"}
        ' The user table A is the audit log of a category, whose entry is stored as plain XML.
        Dim audited = velvatix.BO.CATEGORY.NewCATEGORY("RTAUD")
        audited.Descriptn = "Audited"
        ' The category is only created here, never saved; the logged entry carries the activity
        ' Create and the description Audited that the A band is expected to show.
        velvatix.BO.ALOG.Log(audited, "Create")
        host.Application.Range("Report!A6:B6").Value = {"<#A.Activity>", "<#A.Descriptn>"}
        ' The A band sits in row 6, but its values are expected in row 7: the T band above yields
        ' two rows from its one template row, which moves everything below it down by one.
        host.Application.Range("Report!A6:B6").Name = "__A__"
        host.Application.Range("'<#Config>'!A11:B11").Value = {"A", "USER TABLE(Audit;velvatix.BO.CATEGORY;RTAUD)"}
        ' Answering collects the text of any messages shown while the click runs; an empty result
        ' means the run finished without a message box.
        Dim messages = Answering(Sub() Assert.True(host.Click("Run")))
        Assert.Empty(messages)
        Dim report = host.Application.ActiveWorkbook
        Assert.Equal(velvatix.BO.FlexcelRepository.GetReportFileName("Accounts"), report.FullName)
        Dim sheet = report.Worksheets(1)
        Assert.Equal({"Report"}, report.Worksheets.Cast(Of Excel.Worksheet).Select(Function(s) s.Name))
        Assert.Equal("Accounts", sheet.Range("A1").Value)
        ' RX300 is absent because of the ^=RT filter, and the empty A4 shows the band stopped
        ' after its two rows.
        Assert.Equal({"RT100", "First", "RT200", "Second", Nothing}, {sheet.Range("A2").Value, sheet.Range("B2").Value, sheet.Range("A3").Value, sheet.Range("B3").Value, sheet.Range("A4").Value})
        Assert.Equal({"Create", "Audited"}, {sheet.Range("A7").Value, sheet.Range("B7").Value})
    End Sub

    <Fact>
    Public Sub RunTakesTheFirstRowOfAVariableListedTwice()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("RT100=First")
        Template(host, Path.Combine(Folder("runtwice"), "Titled.template.xls"), "RT", 1)
        host.Application.Range("Report!A1").Value = "<#Title>"
        ' Title again on the next row, with spaces around the name.
        host.Application.Range("'<#Config>'!P10:Q11").Value = {{"Title", "Accounts"}, {" Title ", "Other"}}
        Assert.Empty(Answering(Sub() Assert.True(host.Click("Run"))))
        Assert.Equal("Accounts", host.Application.ActiveWorkbook.Worksheets(1).Range("A1").Value)
    End Sub

    <Fact>
    Public Sub SubmitTemplateStoresAVersionAboveTheLastAndCopiesItToTheTemplateFolder()
        Dim host = AddinTests.StartLoggedIn()
        TestSession.Grant("velvatix.BO.SQLBuilder.QD.SubmitTemplate")
        Dim file = Path.Combine(Folder("submit"), "Budget.template.xls")
        Template(host, file, "RT", 3)
        Assert.Empty(Answering(Sub() Assert.True(host.Click("Submit Template"))))
        ' The template is stored under Budget, the file name without .template.xls.
        Dim stored = New velvatix.BO.FlexcelRepository().LoadTemplate("Budget")
        Assert.Equal("Report", stored.SheetName) ' stored on the sheet it was saved on, not <#Config>
        stored.ActiveSheetByName = "<#Config>"
        ' Cell (2, 2) is B2, where Template wrote version 3.
        Assert.Equal(3, CInt(stored.GetCellValue(2, 2)))
        Dim local = velvatix.BO.FlexcelRepository.GetTemplateName("Budget")
        Assert.True(System.IO.File.Exists(local), local)
        Assert.Equal("Template has been copied to the Local template folder: " & local, host.Application.StatusBar)
        ' Submitting again with the same version 3 is refused with a single message naming the
        ' stored version, since a new version must be above the last.
        Dim refused = Answering(Sub() Assert.True(host.Click("Submit Template")))
        Assert.Contains("The current version number of the template 'Budget' is '3'.", Assert.Single(refused))
    End Sub

    <Fact>
    Public Sub CommandRunsTheScriptItsTemplateMakesFromTheWorkbook()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("CM100=Old name", "CM200=Old name")
        TestSession.Grant("velvatix.BO.CMD.RunScript")
        ' The transformation template: the range SCRIPT holds two statements built from the parameters.
        Dim t = host.Application.Workbooks.Add()
        Dim s = t.Worksheets(1)
        s.Range("A1").Value = "Descriptn"
        s.Range("B1").Value = "Sql"
        s.Range("A2").Value = "Rename"
        ' The <#ActiveSheet> placeholder is filled from the sheet that is active when the command
        ' runs; the Budget workbook added below makes that Budget, so CM100 is expected to read
        ' From Budget.
        s.Range("B2").Value = "UPDATE SSRFACC SET ACCNT_NAME = 'From <#ActiveSheet>' WHERE SUN_DB = 'DEM' AND ACCNT_CODE = 'CM100'"
        s.Range("A3").Value = "Rename too"
        s.Range("B3").Value = "UPDATE SSRFACC SET ACCNT_NAME = 'Too' WHERE SUN_DB = 'DEM' AND ACCNT_CODE = 'CM200'"
        s.Range("A1:B3").Name = "SCRIPT"
        ' The command's Template RENAME is found as the file CMD_RENAME in the template folder,
        ' the same prefix the group test uses.
        t.SaveAs(velvatix.BO.FlexcelRepository.GetTemplateName("CMD_RENAME"))
        host.Application.Workbooks.Add().Worksheets(1).Name = "Budget"
        Dim cmd = velvatix.BO.CMD.NewCMD("RENAME", "")
        cmd.Descriptn = "Rename from the sheet"
        cmd.CmdContext = "velvatix.BO.SoldeLio.Excel"
        cmd.Template = "RENAME"
        cmd.NameRange = "SCRIPT"
        cmd.CmdText = "lanletec://sql"
        cmd.Save()
        Dim suspended = cmd.CloneCMD("RENAMES", "")
        ' The copy is suspended with S, so the picker must offer only RENAME.
        suspended.Suspend = "S"
        suspended.Save()
        Dim offered As String() = Nothing
        Dim messages = Answering(Sub(f)
                                     ' The form handler reads the Code column of the picker grid
                                     ' before picking, so the offered codes are captured while the
                                     ' dialog is still open.
                                     offered = Ctl(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Code").Value)).ToArray
                                     Pick(f, "RENAME")
                                 End Sub, Sub() Assert.True(host.Click("Command")))
        Assert.Equal({"RENAME"}, offered) ' the suspended copy is not offered
        ' A single message lists each SCRIPT row's Descriptn with the number of records it
        ' changed, one row per line.
        Assert.Equal({"Rename. Affected 1 records" & Environment.NewLine & "Rename too. Affected 1 records"}, messages)
        Assert.Equal(2, velvatix.BO.CMDInfoList.GetCMDInfo("RENAME", "").GetAuditTrail().Rows.Count)
        Assert.Equal("From Budget", velvatix.Helper.SQLCommander.GetScalarString("SELECT ACCNT_NAME FROM SSRFACC WHERE SUN_DB = 'DEM' AND ACCNT_CODE = 'CM100'", "").Trim)
    End Sub
    <Fact>
    Public Sub VbaApiLooksUpListsRecalculatesAndTakesLanletecCommands()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("LIST100=Listed", "LIST150=Listed too", "LIST300=Beyond")
        Dim api = host.Application.COMAddIns.Item("SoldeLio.AddinModule").Object
        Dim picked As String = Nothing
        Answering(Sub(f) Pick(f, "DEM"), Sub() picked = api.Lookup("DB", ""))
        Assert.Equal("DEM", picked)
        Answering(Sub(f) Ctl(Of Button)(f, "btnOK").PerformClick(), Sub() picked = api.LookupSet("DB", "DEM"))
        Assert.Equal("DEM", picked)
        Dim sheet = host.Application.ActiveSheet
        ' List: the list definition in the comment of A5 is extracted below it.
        sheet.Range("A5").AddComment("=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=LIST100,T=LIST199,K=CA\ACCNT_CODE,E=,O=CA\ACCNT_CODE,E=,O=CA\ACCNT_NAME,"",A5)")
        sheet.Range("A20").Value = "Kept" ' unrelated data further down, first use: only the cell below is cleared
        ' The list is written below A5: captions in row 6, then LIST100 and LIST150 in rows 7 and
        ' 8; LIST300 is not among the expected rows.
        api.List("A5")
        Assert.Equal({"LIST100", "Listed", "LIST150", "Listed too", Nothing}, {CStr(sheet.Range("A7").Value)?.Trim, sheet.Range("B7").Value, CStr(sheet.Range("A8").Value)?.Trim, sheet.Range("B8").Value, sheet.Range("A9").Value})
        Assert.Equal("Kept", sheet.Range("A20").Value)
        ' Recal: the range is recalculated in manual mode.
        host.Application.Calculation = Excel.XlCalculation.xlCalculationManual
        sheet.Range("A1").Value = 7
        sheet.Range("B1").Formula = "=PadLeft(A1, 5, ""0"")"
        ' In manual mode the new value leaves B1 at 00007 until Recal asks for the range to be
        ' recalculated.
        sheet.Range("A1").Value = 42
        Assert.Equal("00007", sheet.Range("B1").Value)
        api.Recal("B1")
        Assert.Equal("00042", sheet.Range("B1").Value)
        ' LanletecCmd submitvalue: values into cells by sheet/row/column and by name.
        sheet.Range("D1").Name = "Total"
        ' s1_r3_c1 addresses sheet 1, row 3, column 1, which is A3; Total is written through the
        ' range name set just above.
        api.LanletecCmd("lanletec://submitvalue?v=s1_r3_c1=Hello&Total=42")
        Assert.Equal({"Hello", "42"}, {sheet.Range("A3").Value, CStr(sheet.Range("D1").Value)})
    End Sub
    <Fact>
    Public Sub ImportTransfersTheMappedRowsIntoTheTarget()
        Dim host = AddinTests.StartLoggedIn()
        TestSession.Grant("velvatix.BO.CATEGORY.TransferIn")
        ' The sheet with its field map: d__<key> and f__<property> over each column of values.
        Dim wb = host.Application.Workbooks.Add()
        Dim s = wb.Worksheets(1)
        For r = 2 To 3
            s.Cells(r, 1).Value = "TIMP" & (r - 1)
            s.Cells(r, 2).Value = If(r = 2, "First import", "Second import")
            s.Cells(r, 3).Value = "Imported"
            s.Cells(r, 4).Value = "6"
        Next
        ' d__ marks the key column and each f__ range a property set from its column, so rows 2
        ' and 3 become the categories TIMP1 and TIMP2.
        s.Range("A2:A3").Name = "d__LookupCategory"
        s.Range("B2:B3").Name = "f__Descriptn"
        s.Range("C2:C3").Name = "f__Header"
        s.Range("D2:D3").Name = "f__Len"
        wb.SaveAs(Path.Combine(Folder("import"), "Categories.xls"))
        Assert.True(host.Click("Import"))
        Dim dlg = DirectCast(host.AddinModule, SoldeLio.AddinModule).MDlg
        dlg.TargetTextBox.Text = "velvatix.BO.CATEGORY"
        Dim shown = Answering(Sub() Ctl(Of Button)(dlg, "btnTransferIn").PerformClick())
        Assert.Empty(shown)
        Using part = Parts().Last
            Ctl(Of Button)(part, "btnSave").PerformClick()
            Assert.Equal("2 records of type velvatix.BO.CATEGORY has been imported", part.Controls.Find("lblStatus", True).Single.Text)
        End Using
        dlg.Close()
        Dim back = CType(velvatix.BO.BOFactory.GetBO("velvatix.BO.CATEGORY", "TIMP2"), velvatix.BO.CATEGORY)
        Assert.Equal({"Second import", "Imported", "6"}, {back.Descriptn, back.Header, back.Len})
        ' The workbook is kept as a document (copied to the document storage).
        Dim url = velvatix.Helper.SQLCommander.GetScalarString("SELECT URL FROM velvatix_DOC WHERE TITLE = 'Categories.xls'", "")
        Assert.True(url.EndsWith("Categories.xls") AndAlso System.IO.File.Exists(url), url)
    End Sub
    <Fact>
    Public Sub ManualCalcHoldsFormulasUntilRangeOrBookIsRecalculated()
        Dim host = AddinTests.StartLoggedIn()
        Dim book = host.Application.ActiveWorkbook
        Dim first = book.Worksheets(1)
        Dim second = book.Worksheets.Add(After:=first)
        For Each s In {first, second}
            s.Range("A1").Value = 1
            s.Range("B1").Formula = "=PadLeft(A1, 3, ""0"")"
        Next
        first.Activate()
        ' The button is found by its first caption before the click, because clicking changes the
        ' caption to Manual.
        Dim mode = host.RibbonControls.OfType(Of AddinExpress.MSO.ADXRibbonButton).Single(Function(c) c.Caption = "Manual Calc")
        Assert.True(host.Click("Manual Calc"))
        Assert.Equal({"Manual", "True"}, {mode.Caption, CStr(mode.Pressed)})
        Assert.Equal(Excel.XlCalculation.xlCalculationManual, host.Application.Calculation)
        first.Range("A1").Value = 2
        second.Range("A1").Value = 3
        Assert.Equal({"001", "001"}, {first.Range("B1").Value, second.Range("B1").Value})
        ' Recalculate: the selected range only.
        host.SelectRange("B1")
        Assert.True(host.Click("Recalculate"))
        Assert.Equal({"002", "001"}, {first.Range("B1").Value, second.Range("B1").Value})
        ' Recalc Book: every sheet, then the first is active again.
        Assert.Equal({"Calculation workbook '" & book.Name & "' complete!!!"}, Answering(Sub() Assert.True(host.Click("Recalc Book"))))
        Assert.Equal("003", second.Range("B1").Value)
        Assert.Same(first, host.Application.ActiveSheet)
        ' The toggle back: automatic calculation again.
        Assert.True(host.Click("Manual"))
        Assert.Equal({"Automatic", "False"}, {mode.Caption, CStr(mode.Pressed)})
        first.Range("A1").Value = 4
        Assert.Equal("004", first.Range("B1").Value)
    End Sub

    <Fact>
    Public Sub ListLeavesTheCellsBesideAndBelowTheListAlone()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("LIST100=Listed", "LIST150=Listed too", "LIST300=Beyond")
        Dim api = host.Application.COMAddIns.Item("SoldeLio.AddinModule").Object
        Dim sheet = host.Application.ActiveSheet
        sheet.Range("A5").AddComment("=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=LIST100,T=LIST199,K=CA\ACCNT_CODE,E=,O=CA\ACCNT_CODE,E=,O=CA\ACCNT_NAME,"",A5)")
        ' The list takes A6:B8 (captions and two rows); a note beside it and one just below it.
        sheet.Range("C7").Value = "Beside"
        sheet.Range("A9").Value = "Below"
        api.List("A5")
        Assert.Equal({"LIST150", "Listed too"}, {CStr(sheet.Range("A8").Value)?.Trim, sheet.Range("B8").Value})
        Assert.Equal({"Beside", "Below"}, {sheet.Range("C7").Value, sheet.Range("A9").Value})
    End Sub
End Class
