Imports System.IO
Imports System.Windows.Forms
Imports ExcelHost
Imports velvatix.BO
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Xunit

''' <summary>
''' The add-in's command dispatcher (RunURLCommand) as a user reaches it: the action box, a
''' lanletec:// hyperlink in the sheet, or LanletecCmd of the VBA API; each asserts on what the
''' command wrote or opened.
''' </summary>
Public Class AddinUrlTests
    Implements IDisposable

    Private Shared Function Rows(part As velvatix.UI.UIPart, ParamArray columns() As String) As String()
        ' Each grid row becomes the trimmed values of the listed columns joined by |; for example,
        ' DR100|Drilled for ACCNT_CODE and ACCNT_NAME.
        Return Ctl(Of DataGridView)(part, "grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", columns.Select(Function(c) CStr(r.Cells(c).Value).Trim))).ToArray
    End Function

    ''' <summary>Clicks the part's Save (or Post) button; returns the status it shows.</summary>
    Private Shared Function Save(part As velvatix.UI.UIPart) As String
        Ctl(Of Button)(part, "btnSave").PerformClick()
        Return Ctl(Of Control)(part, "lblStatus").Text
    End Function

    <Fact>
    Public Sub DebugmodeInTheActionBoxTurnsDebugModeOnAndOff()
        Dim host = AddinTests.StartLoggedIn()
        ' The flag is cleared first so that the first entry is known to turn it on.
        velvatixContext.DebugMode = False
        Assert.True(host.EnterText("Lanletec Command", "debugmode"))
        Assert.True(velvatixContext.DebugMode)
        Assert.Equal("Debug mode is ON", host.Application.StatusBar)
        ' The second entry differs only in case and toggles debug mode off again.
        Assert.True(host.EnterText("Lanletec Command", "Debugmode"))
        Assert.False(velvatixContext.DebugMode)
        Assert.Equal("Debug mode is OFF", host.Application.StatusBar)
    End Sub

    <Fact>
    Public Sub RefreshInTheActionBoxReloadsCachedListsAndEntitySettings()
        Dim host = AddinTests.StartLoggedIn()
        Assert.False(LA.CAInfoList.ContainsCode("RF100", Nothing))
        ' The account goes straight into the table, so the cached chart lacks it until refresh
        ' reloads it.
        TestDb.Run("INSERT INTO SSRFACC (SUN_DB, ACCNT_CODE, ACCNT_NAME) VALUES ('DEM', 'RF100', 'Added elsewhere')")
        ' A stale value is put into the client context so that the refresh can be seen to replace
        ' it with the entity's setting.
        Csla.ApplicationContext.ClientContext("CP") = "1999001"
        Assert.False(LA.CAInfoList.ContainsCode("RF100", Nothing))
        Assert.True(host.EnterText("Lanletec Command", "refresh"))
        Assert.True(LA.CAInfoList.ContainsCode("RF100", Nothing))
        Assert.Equal("2025001", CStr(Csla.ApplicationContext.ClientContext("CP")))
    End Sub

    <Fact>
    Public Sub MailInTheActionBoxOpensTheOutbox()
        Dim host = AddinTests.StartLoggedIn()
        Dim msg = Mail.MSGO.NewMSGO(0)
        msg.Receipient = "outbox@example.com"
        msg.Title = "Queued from the test"
        msg.Save()
        Assert.True(host.EnterText("Lanletec Command", "mail"))
        Using f = Assert.Single(Parts())
            Assert.Contains("outbox@example.com|Queued from the test", Rows(f.Part, "Receipient", "Title"))
        End Using
    End Sub

    <Fact>
    Public Sub DashboardLinkOpensTheDashboardWithItsParameters()
        Dim host = AddinTests.StartLoggedIn()
        Dim ddb = Gadget.DDB.NewDDB("")
        ddb.Description = "Sales dashboard"
        ' Save returns the stored object, and its DdbPage is then used as the link id.
        ddb = ddb.Save()
        ' The link's P1 and P2 are expected to reach the dashboard's own P1 and P2.
        LanletecCmd(host, "lanletec://DDB?id=" & ddb.DdbPage & "&P1=2025003&P2=North")
        Using f = Assert.Single(Parts())
            Dim shown = Assert.IsType(Of Gadget.DDB)(f.Part.Data)
            Assert.Equal({ddb.DdbPage, "Sales dashboard", "2025003", "North"}, {shown.DdbPage, shown.Description, shown.P1, shown.P2})
        End Using
    End Sub

    <Fact>
    Public Sub LocationLinkOfANewCodeSavesTheLocationUnderThatCode()
        Dim host = AddinTests.StartLoggedIn()
        For Each code In {"QLOC1", "QLOC2"}
            ' A code with no location yet opens a fresh one that carries the code; the loop then
            ' describes and saves it.
            LanletecCmd(host, "lanletec://LO?id=" & code)
            Using f = Assert.Single(Parts())
                Dim fresh = Assert.IsType(Of PB.LO)(f.Part.Data)
                Assert.Equal(code, fresh.LocationCode)
                fresh.Descriptn = "Store " & code
                Assert.Equal("Saved", Save(f.Part))
            End Using
        Next
        ' Reopening QLOC1 shows the saved description, while QLOC2 is read straight from the
        ' store.
        LanletecCmd(host, "lanletec://LO?id=QLOC1")
        Using f = Assert.Single(Parts())
            Dim shown = Assert.IsType(Of PB.LO)(f.Part.Data)
            Assert.Equal({"QLOC1", "Store QLOC1"}, {shown.LocationCode, shown.Descriptn})
        End Using
        Assert.Equal("Store QLOC2", PB.LO.GetLO("QLOC2").Descriptn)
    End Sub

    ''' <summary>
    ''' Accounts "code=name" of entity DEM (the chart cache reloaded), and the stored query id over
    ''' the accounts: code and name of those its parameter P1 selects.
    ''' </summary>
    Private Shared Sub AccountQuery(id As String, ParamArray accounts() As String)
        TestDb.Accounts(accounts)
        Dim q = QD.NewQD(id)
        q.AnalQ0 = "CA"
        q.AddSelectedField("CA\ACCNT_CODE")
        q.AddSelectedField("CA\ACCNT_NAME")
        ' The filter on the account code takes its value from the link parameter P1; the query is
        ' saved so that links can name it by id.
        q.AddFilter("CA\ACCNT_CODE", "", "{P1}")
        q.Save()
    End Sub

    <Fact>
    Public Sub DrillLinkShowsTheStoredQueryFilteredByItsParameters()
        Dim host = AddinTests.StartLoggedIn()
        AccountQuery("DRILLQ", "DR100=Drilled", "DR200=Drilled too", "DX300=Not drilled")
        ' P1 is ^=DR, so only codes starting with DR are expected and DX300 is left out.
        LanletecCmd(host, "lanletec://drill?q=DRILLQ&P1=^=DR")
        Using f = Assert.Single(Parts())
            Assert.Equal({"DR100|Drilled", "DR200|Drilled too"}, Rows(f.Part, "ACCNT_CODE", "ACCNT_NAME"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportLinkFillsTheQueryTemplateInExcelWordOrPdfOrShowsItsRows()
        Dim host = AddinTests.StartLoggedIn()
        AccountQuery("REPQ", "RP100=First", "RP200=Second", "UX300=Not reported")
        Dim wb = host.Application.Workbooks.Add()
        Dim s = wb.Worksheets(1)
        s.Range("A1").Value = "<#P1>"
        s.Range("A2").Value = "<#REPQ.ACCNT_CODE>"
        s.Range("B2").Value = "<#REPQ.ACCNT_NAME>"
        ' The range name __REPQ__ marks row 2 as the band for query REPQ, and A1 receives the P1
        ' value given in the link.
        s.Range("A2:B2").Name = "__REPQ__"
        wb.SaveAs(FlexcelRepository.GetTemplateName("REPQ"))
        ' The RTF template repeats its code=name line for each REPQ row between <#Each REPQ> and
        ' <#EndEach>.
        File.WriteAllText(RtfRepository.GetTemplateName("REPQ"), "{\rtf1\ansi <#P1>\par" & vbLf & "<#Each REPQ>\par" & vbLf & "<#ACCNT_CODE>=<#ACCNT_NAME>\par" & vbLf & "<#EndEach>\par" & vbLf & "}")
        Const link = "lanletec://report?q=REPQ&P1=^=RP"
        ' target chooses the output: excel fills the Excel template, word the RTF one, and pdf
        ' writes a new PDF file; with no target the rows are shown in a grid.
        LanletecCmd(host, link & "&target=excel")
        Dim report = host.Application.ActiveWorkbook.Worksheets(1)
        Assert.Equal({"^=RP", "RP100", "First", "RP200", "Second", Nothing}, {report.Range("A1").Value, CStr(report.Range("A2").Value).Trim, report.Range("B2").Value, CStr(report.Range("A3").Value).Trim, report.Range("B3").Value, report.Range("A4").Value})
        LanletecCmd(host, link & "&target=word")
        Dim rtf = File.ReadAllText(RtfRepository.GetReportFileName("REPQ"))
        Assert.Contains("RP100=First", rtf)
        Assert.Contains("RP200=Second", rtf)
        Assert.DoesNotContain("UX300", rtf)
        ' The PDF files already present are recorded so that Except leaves exactly the one this
        ' link created.
        Dim before = Directory.GetFiles(FlexcelRepository.GetReportFolder(), "REPQ_*.pdf")
        LanletecCmd(host, link & "&target=pdf")
        Dim pdf = File.ReadAllText(Assert.Single(Directory.GetFiles(FlexcelRepository.GetReportFolder(), "REPQ_*.pdf").Except(before)))
        Assert.Contains("RP200", pdf)
        LanletecCmd(host, link)
        Using f = Assert.Single(Parts())
            Assert.Equal({"RP100|First", "RP200|Second"}, Rows(f.Part, "ACCNT_CODE", "ACCNT_NAME"))
        End Using
    End Sub

    ''' <summary>
    ''' The active workbook saved (as name, in a folder of the run) with rows under a header in the
    ''' named range table, and a cell holding the lanletec:// link (its comment) as a hyperlink.
    ''' </summary>
    Private Shared Function SheetWithLink(host As Host, name As String, table As String, rows As Object(,), link As String) As String
        Dim book = host.Application.ActiveWorkbook, s = host.Application.ActiveSheet
        ' The last cell comes from the array's two dimensions: a 3 by 6 array gives F3, so the
        ' values and the range name cover A1:F3.
        Dim last = s.Cells(rows.GetLength(0), rows.GetLength(1))
        s.Range(s.Cells(1, 1), last).Value = rows
        s.Range(s.Cells(1, 1), last).Name = table
        ' The link cell is one blank row below the table, for example A5 under a three-row table.
        Dim cell = s.Cells(rows.GetLength(0) + 2, 1)
        cell.Value = "Go"
        cell.AddComment(link)
        cell.Hyperlinks.Add(cell, "")
        book.SaveAs(Path.Combine(Folder("url"), name))
        ' The address is returned without dollar signs, as in A5, and it is what FollowHyperlink
        ' is given.
        Return cell.Address(False, False)
    End Function

    <Fact>
    Public Sub PayrollLinkWithShowNPostsTheSheetRows()
        Dim host = AddinTests.StartLoggedIn()
        For Each code In {"UEP01", "UEP02"}
            Dim emp = HR.EMP.NewEMP(code)
            emp.LastName = code
            emp.Save()
        Next
        ' show=N is given, and the only message expected reports how many of the sheet rows were
        ' imported.
        Dim link = SheetWithLink(host, "Payroll.xls", "PAYROLL", New Object(,) {
            {"Treference", "TransDate", "Period", "AccntCode", "BaseSalary", "Value01"},
            {"UPAY1", "20250131", "2025001", "UEP01", "1000", "50"},
            {"UPAY1", "20250131", "2025001", "UEP02", "1200", "0"}}, "lanletec://epi?table=PAYROLL&show=N")
        Dim shown = Answering(Sub() Assert.True(host.FollowHyperlink(link)))
        Assert.Equal({"2/2 records has been imported"}, shown)
        ' The posted payroll rows are found by the sheet's Treference and read back one by one
        ' through their journal number and line.
        Dim posted = SQLCommander.Extract("SELECT JRNAL_NO, JRNAL_LINE FROM velvatix_HR_PAYROLLDEM WHERE TREFERENCE = 'UPAY1' ORDER BY JRNAL_LINE", "", 0).Rows.Cast(Of DataRow).
            Select(Function(r) HR.EPR.GetEPR(CInt(r(0)), CInt(r(1)))).Select(Function(e) e.EmplCode & "|" & e.BaseSalary & "|" & e.Value01)
        ' The amounts come back with thousands separators and two decimals, so 1000 reads
        ' 1,000.00.
        Assert.Equal({"UEP01|1,000.00|50.00", "UEP02|1,200.00|0.00"}, posted)
    End Sub

    <Fact>
    Public Sub MovementLinkOpensTheImportScreenThatPostsAndKeepsTheWorkbookAsDocument()
        Dim host = AddinTests.StartLoggedIn()
        Dim md = PI.MD.NewMD("UMR")
        md.Descriptn = "Receipt from the sheet"
        md.Rit = "R"
        md.PhBalance = True
        md.Save()
        Dim lo = PB.LO.NewLO("UML")
        lo.Descriptn = "Store UML"
        lo.Save()
        TestDb.Run("INSERT INTO SSRFITM (SUN_DB, ITEM_CODE, DESCRIPTN, UNIT_STOCK, UNIT_SALE) VALUES ('DEM', 'UMI1', 'Bolt', 'EA', 'EA'), ('DEM', 'UMI2', 'Nut', 'EA', 'EA')")
        ' The items are inserted directly, so the item cache is cleared for the import to find
        ' them.
        PB.IRInfoList.InvalidateCache()
        Dim link = SheetWithLink(host, "Receipts.xls", "MOVES", New Object(,) {
            {"MvmntType", "MvmntRef", "Period", "MvmntDate", "ItemCode", "Location", "Quantity"},
            {"UMR", "UMREF1", "001/2025", "2025-01-15", "UMI1", "UML", "12"},
            {"UMR", "UMREF1", "001/2025", "2025-01-15", "UMI2", "UML", "30"}}, "lanletec://mi?table=MOVES")
        Assert.Empty(Answering(Sub() Assert.True(host.FollowHyperlink(link))))
        Using f = Assert.Single(Parts())
            Assert.Equal({"UMI1|12", "UMI2|30"}, Rows(f.Part, "ItemCode", "Quantity"))
            ' The screen shows the sheet rows; saving posts them, and the status starts with
            ' Posted.
            Assert.StartsWith("Posted", Save(f.Part))
        End Using
        Assert.Equal({"UMI1|12", "UMI2|30"}, PI.IAList.GetIAListByMvmntRef("UMREF1").Select(Function(a) a.ItemCode & "|" & CInt(a.Quantity)).OrderBy(Function(x) x))
        Dim doc = Assert.Single(DM.DOLs.GetDOLs(DM.DMD.SQLSelectDocByReference("UMREF1")))
        ' The workbook is kept as a document filed under the movement reference UMREF1.
        Assert.Equal("_ME", doc.TransType)
    End Sub

    ''' <summary>Sheet rows: the header's columns, then each row's values (blank-separated) in its first columns.</summary>
    Private Shared Function Table(header As String, ParamArray rows() As String) As Object(,)
        ' The array has one row more than rows, for the header, and one column per header word; 7
        ' header words and 2 rows give a 3 by 7 array.
        Dim cols = header.Split(" "c), t(rows.Length, cols.Length - 1) As Object
        For c = 0 To cols.Length - 1
            t(0, c) = cols(c)
        Next
        For r = 0 To rows.Length - 1
            ' Values are split on single blanks, so none may contain a space; a row shorter than
            ' the header leaves its last columns Nothing.
            Dim v = rows(r).Split(" "c)
            For c = 0 To v.Length - 1
                t(r + 1, c) = v(c)
            Next
        Next
        Return t
    End Function

    ''' <summary>The ledger lines (SALFLDGDEM) of a journal: "account D/C amount".</summary>
    Private Shared Function LedgerLines(no As Integer) As IEnumerable(Of String)
        Return SQLCommander.Extract("SELECT ACCNT_CODE, D_C, AMOUNT FROM SALFLDGDEM WHERE JRNAL_NO = " & no & " ORDER BY JRNAL_LINE", "", 0).Rows.Cast(Of DataRow).
            Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.##}", CStr(r(0)).Trim, CStr(r(1)).Trim, r(2)))
    End Function

    <Fact>
    Public Sub JournalLinkOpensTheImportScreenWhosePostPostsABalancedJournalOnly()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("1110=Cash", "4100=Sales")
        ' This row makes UJT a known journal type, and the journal type cache is cleared so the
        ' import sees it.
        TestDb.Run("INSERT INTO SSRFMSC (SUN_DB, SUN_TB, KEY_FIELDS, LOOKUP, UPDATED, SUN_DATA) VALUES ('DEM', 'AJD', 'UJT', '', '20250101', '')")
        LA.JDInfoList.InvalidateCache()
        ' Each call closes earlier parts, builds a fresh journal workbook whose debit is 1250.50
        ' and whose credit is the given amount, posts it and returns the status text.
        Dim posted = Function(credit As String)
                         CloseParts()
                         host.Application.Workbooks.Add()
                         Dim link = SheetWithLink(host, "Journal" & credit & ".xls", "JOURNAL", Table("JrnalType AccntCode Period TransDate Treference D_C Amount",
                             "UJT 1110 2025001 20250115 UJI" & credit & " D 1250.50", "UJT 4100 2025001 20250115 UJI" & credit & " C " & credit), "lanletec://ji?table=JOURNAL")
                         Assert.Empty(Answering(Sub() Assert.True(host.FollowHyperlink(link))))
                         Dim part = Assert.Single(Parts()).Part
                         ' This screen hides Save, so posting goes through cmdPost.
                         Assert.False(Ctl(Of Button)(part, "btnSave").Visible)
                         Ctl(Of Button)(part, "cmdPost").PerformClick()
                         Return Ctl(Of Control)(part, "lblStatus").Text
                     End Function
        ' A balanced journal posts, and the status reads Post: followed by the journal number; the
        ' ledger holds debits as negative amounts, so the debit line reads -1250.5.
        Assert.Equal({"1110 D -1250.5", "4100 C 1250.5"}, LedgerLines(CInt(posted("1250.50").Replace("Post: ", ""))))
        ' A credit of 1200 against a debit of 1250.50 is refused with this status, and no line
        ' with its reference reaches the ledger.
        Assert.Equal("JISNOTBALANCEBYPERIOD", posted("1200"))
        Assert.Equal(0, SQLCommander.GetScalarInteger("SELECT COUNT(*) FROM SALFLDGDEM WHERE TREFERENCE = 'UJI1200'"))
    End Sub

    <Fact>
    Public Sub ReceivablesLinkOpensTheImportScreenWhosePostPostsTheLines()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Run("INSERT INTO SSRFADB (SUN_DB, ADB_CODE, LOOKUP) VALUES ('DEM', 'UARC1', 'Client one')")
        TestDb.Run("INSERT INTO SSRFCNH (CODE, SUN_DB, CONV_NAME) VALUES ('VND', 'DEM', 'Dong')")
        ' The client and currency rows are inserted directly, so both caches are cleared; the
        ' receivables journal type UAR is saved and its cache cleared as well.
        LA.CLInfoList.InvalidateCache()
        LA.CNInfoList.InvalidateCache()
        RE.JD.NewJD("UAR").Save()
        RE.JDInfoList.InvalidateCache()
        ' Only the first eleven columns are filled; Table leaves the rest of each row Nothing.
        Dim link = SheetWithLink(host, "Receivables.xls", "RECEIVABLES", Table("JrnalType ClientId AccntCode Period TransDate Treference D_C Amount ConvCode OtherAmt Descriptn IMPORT_KEY AgentId PropertyId ContractId " &
            "ProfInvNo ProfInvDate InvoiceNo InvoiceDate InstallmentNo DueDate AssetCode AssetInd AssetSub MemoAmt AnalR0 AnalR1 AnalR2 AnalR3 AnalR4 AnalR5 AnalR6 AnalR7 AnalR8 AnalR9 " &
            "ExtDesc0 ExtDesc1 ExtDesc2 ExtDesc3 ExtDesc4 ExtDate0 ExtDate1 ExtDate2 ExtDate3 ExtDate4 DocNumber1 DocNumPref1 DocNumber2 DocNumPref2 DocNumber3 DocNumPref3 DocNumber4 DocNumPref4",
            "UAR UARC1 1210 2025001 20250115 UAR1 D 300 VND 300 RentJan", "UAR UARC1 4100 2025001 20250115 UAR1 C 300 VND 300 RentIncome"), "lanletec://arji?table=RECEIVABLES")
        Assert.Empty(Answering(Sub() Assert.True(host.FollowHyperlink(link))))
        Dim part = Assert.Single(Parts()).Part
        Ctl(Of Button)(part, "cmdPost").PerformClick()
        Dim no = CInt(Ctl(Of Control)(part, "lblStatus").Text.Replace("Post: ", ""))
        Dim dt = SQLCommander.Extract("SELECT CLIENT_ID, ACCNT_CODE, D_C, JRNAL_TYPE, TREFERENCE, DESCRIPTN FROM velvatix_ARLDGDEM WHERE JRNAL_NO = " & no & " ORDER BY JRNAL_LINE", "", 0)
        ' Each row's fields are trimmed and joined by blanks, so client, account, D/C, journal
        ' type, reference and description are compared as one string.
        Assert.Equal({"UARC1 1210 D UAR UAR1 RentJan", "UARC1 4100 C UAR UAR1 RentIncome"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) CStr(v).Trim))))
    End Sub

    <Fact>
    Public Sub AllocationRunFromItsScreenPostsTheSourceSplitByTheRatio()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("AL6000=Overheads", "AL6100=Departments")
        ' The source line puts 900 on AL6000, and the ratio lines put 100 and 200 on AL9101 and
        ' AL9102, so the 900 is split 1 to 2 into 300 and 600.
        TestDb.Run("INSERT INTO SSRFMSC (SUN_DB, SUN_TB, KEY_FIELDS, LOOKUP, UPDATED, SUN_DATA) VALUES ('DEM', 'AJD', 'UAL', '', '20250101', '');" &
                   "INSERT INTO SALFLDGDEM (ACCNT_CODE, PERIOD, JRNAL_NO, JRNAL_LINE, JRNAL_TYPE, AMOUNT, D_C) VALUES ('AL6000', 2025001, 9001, 1, 'UAL', -900, 'D'), ('AL9101', 2025001, 9001, 2, 'UAL', -100, 'D'), ('AL9102', 2025001, 9001, 3, 'UAL', -200, 'D')")
        LA.JDInfoList.InvalidateCache()
        Dim src = CO.ALS.NewALS(Key("S"))
        src.Descriptn = "Overheads"
        src.MyQD.Filters.getFieldByCode("LA\ACCNT_CODE").FilterFrom = "AL6000"
        src.MyQD.Filters.getFieldByCode("LA\ACCNT_CODE").FilterTo = "AL6000"
        src.MyQD.AddSelectedField("LA\JRNAL_TYPE")
        src.Save()
        Dim rto = CO.ALR.NewALR(Key("R"))
        rto.Descriptn = "Head count"
        rto.RatioOption = "R"
        rto.MyQD.Filters.getFieldByCode("LA\ACCNT_CODE").FilterFrom = "AL9101"
        rto.MyQD.Filters.getFieldByCode("LA\ACCNT_CODE").FilterTo = "AL9102"
        rto.MyQD.AddSelectedField("LA\ACCNT_CODE")
        rto.Save()
        Dim tgt = CO.ALT.NewALT(Key("T"))
        ' Each share is debited to AL6100 with an offset line to AL6000, which is why the preview
        ' shows a credit to AL6000 after each debit.
        tgt.Descriptn = "To departments" : tgt.AccntCode = "AL6100" : tgt.DC = "D" : tgt.OfsOption = "A" : tgt.OfsAccntCode = "AL6000" : tgt.OfsDC = "R"
        tgt.Save()
        Dim ald = CO.ALD.NewALD("UALLOC", "01")
        ald.Descriptn = "Overheads to departments"
        ald.Source = src.AlsCode : ald.Ratio = rto.AlrCode : ald.Target = tgt.AltCode
        ald.Save()
        LanletecCmd(host, "lanletec://RAL_Batch?id=UALLOC")
        Dim part = Assert.Single(Parts()).Part
        ' The screen's data is the batch, and its period and transaction date are set before the
        ' preview.
        Dim batch = DirectCast(part.Data, CO.RAL_Batch)
        batch.PeriodFrom = "2025001"
        batch.TransDate = "20250131"
        Ctl(Of Button)(part, "cmdPreview").PerformClick()
        Assert.Equal({"AL6100|D|300.00", "AL6000|C|300.00", "AL6100|D|600.00", "AL6000|C|600.00"}, Rows(part, "AccntCode", "D_C", "Amount"))
        Ctl(Of Button)(part, "btnRefresh").PerformClick()
        Ctl(Of Button)(part, "cmdRun").PerformClick()
        ' The run posts the same four lines, with the status Run: followed by the journal number;
        ' debits again come back negative.
        Assert.Equal({"AL6100 D -300", "AL6000 C 300", "AL6100 D -600", "AL6000 C 600"}, LedgerLines(CInt(Ctl(Of Control)(part, "lblStatus").Text.Replace("Run: ", ""))))
    End Sub

    ''' <summary>A user-defined command saved through its BO: id, sequence, the command text and what more sets.</summary>
    Private Shared Sub Command(id As String, sequence As String, text As String, Optional more As System.Action(Of velvatix.BO.CMD) = Nothing)
        Dim c = velvatix.BO.CMD.NewCMD(id, sequence)
        ' Every command made here has the dashboard context and a description built from its id
        ' and sequence.
        c.Descriptn = "Command " & id & sequence
        c.CmdContext = "velvatix.BO.Gadget.DDB"
        c.CmdText = text
        If more IsNot Nothing Then more(c)
        c.Save()
    End Sub

    ''' <summary>Closes the part windows a failed test left open.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the test class instance after each test, so parts that a failing test
        ' left open do not reach the next one.
        CloseParts()
    End Sub

    <Fact>
    Public Sub RunCmdLinkRunsAnUpdateCommandWithTheLinkParametersUnlessItIsClosedOrSuspended()
        Dim host = AddinTests.StartLoggedIn()
        TestSession.Grant("velvatix.BO.CATEGORY.TransferIn")
        ' [P1] and [P2] are taken from the RunCmd link, and show=N is part of the command text, as
        ' in the payroll link.
        Const text = "lanletec://Update?velvatix.BO.CATEGORY&LookupCategory=[P1]&Descriptn=[P2]&Header=Set by command&Len=8&show=N"
        Command("UUPD", "", text)
        ' The two copies differ only in Suspend: S marks one suspended and C the other closed, and
        ' both are refused below.
        Command("UUPDS", "", text, Sub(c) c.Suspend = "S")
        Command("UUPDC", "", text, Sub(c) c.Suspend = "C")
        LanletecCmd(host, "lanletec://RunCmd?c=UUPD&P1=UCAT1&P2=From the link")
        Assert.Equal("1 records of type velvatix.BO.CATEGORY has been imported", host.Application.StatusBar)
        Dim back = CATEGORY.GetCATEGORY("UCAT1")
        Assert.Equal({"From the link", "Set by command", "8"}, {back.Descriptn, back.Header, back.Len})
        ' A value naming the first and the tenth parameter gets each one's value.
        Command("UUPDT", "", "lanletec://Update?velvatix.BO.CATEGORY&LookupCategory=[P1]&Descriptn=P1 P10&Header=Set by command&Len=8&show=N")
        ' The result UCAT3 tenth shows that P10 is replaced as its own parameter rather than as P1
        ' followed by 0.
        LanletecCmd(host, "lanletec://RunCmd?c=UUPDT&P1=UCAT3&P10=tenth")
        Assert.Equal("UCAT3 tenth", CATEGORY.GetCATEGORY("UCAT3").Descriptn)
        LanletecCmd(host, "lanletec://RunCmd?c=UUPDS&P1=UCAT2&P2=Suspended")
        Assert.Equal("Selected command is suspended", host.Application.StatusBar)
        LanletecCmd(host, "lanletec://RunCmd?c=UUPDC&P1=UCAT2&P2=Closed")
        Assert.Equal("Selected Command is closed", host.Application.StatusBar)
        ' Neither refused run created UCAT2.
        Assert.False(CATEGORY.KeyDuplicated("UCAT2"))
    End Sub

    <Fact>
    Public Sub RunCmdLinkOfAMailCommandQueuesTheMessageOfItsProfileForTheLinkParameters()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Run(String.Format("INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA) VALUES ('DEM', 'MCT', 'UMT', '', '20250101', '{0}')",
                                 Compressor.Compress("<p>Balance {P1}</p>")))
        Mail.MCTInfoList.InvalidateCache()
        Dim profile = Mail.MCD.NewMCD("UMP")
        profile.Descriptn = "Balance"
        profile.Template = "UMT"
        ' Email names the link parameter EMAIL, which supplies the message's recipient.
        profile.Email = "EMAIL"
        profile.P1 = "BALANCE"
        profile.Save()
        Command("UMAIL", "", "lanletec://Mail", Sub(c) c.MailProfile = "UMP")
        LanletecCmd(host, "lanletec://RunCmd?c=UMAIL&EMAIL=carl@example.com&BALANCE=15")
        Assert.Equal("Complete running Mail profile", host.Application.StatusBar)
        ' The newest message of profile UMP is the one this run queued.
        Dim id = SQLCommander.GetScalarInteger("SELECT MAX(MSG_ID) FROM velvatix_MSGOUTDEM WHERE MSG_TYPE = 'UMP'")
        Dim m = Mail.MSGO.GetMSGO(id)
        Assert.Equal({"carl@example.com", "<p>Balance 15</p>"}, {m.Receipient, m.Body})
    End Sub

    <Fact>
    Public Sub RunCmdLinkOfACommandGroupRunsItsTemplateStepsInsertUpdateDeleteSettingAndApi()
        Dim host = AddinTests.StartLoggedIn()
        TestSession.Grant("velvatix.BO.CATEGORY.Amend")
        TestSession.Grant("velvatix.BO.CATEGORY.Delete")
        Dim old = CATEGORY.NewCATEGORY("UGOLD")
        old.Descriptn = "To be deleted"
        old.Header = "Old"
        old.Len = "4"
        old.Save()
        ' The transformation template the steps share: a one-row range.
        Dim t = host.Application.Workbooks.Add()
        ' The range holds captions and one row of placeholders filled from the link's P1 and P2.
        t.Worksheets(1).Range("A1:B2").Value = New Object(,) {{"Code", "Name"}, {"<#P1>", "<#P2>"}}
        t.Worksheets(1).Range("A1:B2").Name = "ROWS"
        t.SaveAs(FlexcelRepository.GetTemplateName("CMD_UGRP"))
        Dim withTemplate = Sub(c As velvatix.BO.CMD)
                               c.Template = "UGRP"
                               c.NameRange = "ROWS"
                           End Sub
        ' The command with the empty sequence heads the group, and steps 1 to 4 run with the same
        ' link parameters.
        Command("UGRP", "", "")
        Command("UGRP", "1", "lanletec://insertupdate?velvatix.BO.CATEGORY&LookupCategory=[P1]&Descriptn=[P2]&Header=Made by command&Len=8", withTemplate)
        Command("UGRP", "2", "lanletec://delete?velvatix.BO.CATEGORY&LookupCategory=[P3]", withTemplate)
        Command("UGRP", "3", "lanletec://setting?id=UGRP&last=[P1]", withTemplate)
        ' The api step opens a part listing the methods of the type, including NewCATEGORY.
        Command("UGRP", "4", "lanletec://api/velvatix.BO.CATEGORY", withTemplate)
        ' P1 becomes the new category and P2 its description, while P3 names the category to
        ' delete.
        Assert.Empty(Answering(Sub() LanletecCmd(host, "lanletec://RunCmd?c=UGRP&P1=UGNEW&P2=Made from the link&P3=UGOLD")))
        Dim made = CATEGORY.GetCATEGORY("UGNEW")
        Assert.Equal({"Made from the link", "Made by command", "8"}, {made.Descriptn, made.Header, made.Len})
        Assert.False(CATEGORY.KeyDuplicated("UGOLD"))
        Assert.Equal("UGNEW", Apps.Setting.GetCurrentSettingOf("UGRP")("last"))
        Using f = Assert.Single(Parts())
            Assert.Contains("NewCATEGORY", Rows(f.Part, "Name"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportLinkShowsTheSheetRangeInTheTransferScreenThatImportsIt()
        Dim host = AddinTests.StartLoggedIn()
        TestSession.Grant("velvatix.BO.CATEGORY.TransferIn")
        Dim link = SheetWithLink(host, "Categories.xls", "CATS", New Object(,) {
            {"LookupCategory", "Descriptn", "Header", "Len"}, {"UIMP1", "First by link", "Linked", "5"}, {"UIMP2", "Second by link", "Linked", "7"}},
            "lanletec://import?type=velvatix.BO.CATEGORY&range=CATS")
        Assert.Empty(Answering(Sub() Assert.True(host.FollowHyperlink(link))))
        Using f = Assert.Single(Parts())
            Assert.Equal({"UIMP1|First by link", "UIMP2|Second by link"}, Rows(f.Part, "LookupCategory", "Descriptn"))
            Assert.Equal("2 records of type velvatix.BO.CATEGORY has been imported", Save(f.Part))
        End Using
        Dim back = CATEGORY.GetCATEGORY("UIMP2")
        Assert.Equal({"Second by link", "Linked", "7"}, {back.Descriptn, back.Header, back.Len})
    End Sub
End Class
