Imports System.Reflection
Imports System.Windows.Forms
Imports velvatix.BO
Imports velvatix.Helper
Imports Xunit

''' <summary>
''' The add-in's data jobs driven in its host as a user does them: ribbon buttons, the action box,
''' the dialogs they open; each asserts on what the job produced (cell, rows shown, rows queued, part).
''' </summary>
Public Class AddinDataTests

    ''' <summary>
    ''' Only FL-100 lies in the filter range FL-100 to FL-100, so the cell the host evaluates must
    ''' show that account's name and never the second account's.
    ''' </summary>
    <Fact>
    Public Sub FormulaLinkWritesAFormulaTheHostEvaluates()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("FL-100=Petty cash", "FL-200=Bank")
        host.SelectRange("B3")
        Assert.True(host.Click("Formula Link"))
        Using f = Application.OpenForms.OfType(Of VELSARIA.XLBUI).Single
            Ctl(Of Control)(f, "txtSource").Text = "CA"
            ' Validating every child runs the source box's validation as leaving the box would,
            ' before the field tree is read.
            f.ValidateChildren(ValidationConstraints.None)
            Dim tv = Ctl(Of TreeView)(f, "tvFields")
            tv.SelectedNode = tv.Nodes("ACCNT_CODE")
            Ctl(Of Button)(f, "btnAddFilter").PerformClick()
            Ctl(Of Control)(f, "txtFrom").Text = "FL-100"
            Ctl(Of Control)(f, "txtTo").Text = "FL-100"
            ' Double-clicking a field makes it an output.
            GetType(TreeView).GetMethod("OnNodeMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tv, {New TreeNodeMouseClickEventArgs(tv.Nodes("ACCNT_NAME"), MouseButtons.Left, 2, 0, 0)})
            Ctl(Of Button)(f, "btnCreateFormula").PerformClick()
        End Using
        Dim cell = host.Application.Range("B3")
        Assert.StartsWith("=TT_VELSARIA_EB(""0,2,DEM,CA,", CStr(cell.Formula))
        ' Trimming lets padding around the stored name not affect the match.
        Assert.Equal("Petty cash", CStr(cell.Value).Trim)
    End Sub

    ''' <summary>
    ''' The range NM-900 to NM-999 excludes the only seeded code, NM-100, so the formula matches no
    ''' rows. Its last argument is the formula's own cell address.
    ''' </summary>
    <Fact>
    Public Sub FormulaWithNoMatchingRowsGivesAnEmptyCell()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("NM-100=Cash")
        host.Edit("C4", "=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=NM-900,T=NM-999,K=ACCNT_CODE,E=,O=ACCNT_NAME,"",$C$4)")
        Assert.Equal("", host.Application.Range("C4").Value)
    End Sub

    <Fact>
    Public Sub FillDataTableWithoutHeaderWritesEveryValue()
        Dim host = AddinTests.StartLoggedIn()
        Dim dt As New DataTable
        dt.Columns.Add("Code") : dt.Columns.Add("Name")
        dt.Rows.Add("FD-100", "Cash") : dt.Rows.Add("FD-200", "Bank")
        Dim sheet = host.Application.ActiveSheet
        ' FillDataTable is private and shared, so it is invoked through reflection with the table,
        ' the sheet, the start address and False, the no-header case.
        GetType(SoldeLio.Functions).GetMethod("FillDataTable", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {dt, sheet, "A1", False})
        ' Data keeps its place one row below the address, as with the header.
        Assert.Equal({"FD-100", "Cash", "FD-200", "Bank"}, {sheet.Range("A2").Value, sheet.Range("B2").Value, sheet.Range("A3").Value, sheet.Range("B3").Value})
    End Sub

    ''' <summary>
    ''' The range AN-100 to AN-200 takes two of the three seeded accounts and leaves out AN-300. The
    ''' grid must list exactly those two, in code order.
    ''' </summary>
    <Fact>
    Public Sub AnalyseShowsTheRowsBehindTheCell()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Accounts("AN-100=Cash", "AN-200=Bank", "AN-300=Stock")
        host.Edit("C4", "=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=AN-100,T=AN-200,K=ACCNT_CODE,E=,O=ACCNT_CODE,E=,O=ACCNT_NAME,"",$C$4)")
        Assert.True(host.Click("Analyse"))
        Using frm = Application.OpenForms.OfType(Of VELSARIA.Analyser).Single
            ' This lets the form handle its pending window messages before the grid is read.
            Application.DoEvents()
            Dim grid = Ctl(Of Janus.Windows.GridEX.GridEX)(frm, "GridEX1")
            Dim rows = Enumerable.Range(0, grid.RowCount).Select(Function(i) grid.GetRow(i).Cells("ACCNT_CODE").Value.ToString.Trim & "=" & grid.GetRow(i).Cells("ACCNT_NAME").Value.ToString.Trim)
            Assert.Equal({"AN-100=Cash", "AN-200=Bank"}, rows.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailQueuesAMessagePerSelectedRow()
        Dim host = StartStatementMail()
        host.Edit("A3", "bob@example.com") : host.Edit("B3", "7")
        host.SelectRange("A1:B3")
        Dim said = Answering(Sub(f) Pick(f, "SM"), Sub() Assert.True(host.Click("Send Mail")))
        ' Exactly one confirm text is expected. Answering returns it, so any further dialog or
        ' error would change this list.
        Assert.Equal({"Mail:StatementMail:Statement"}, said)
        AssertStatementMailsQueued()
    End Sub

    <Fact>
    Public Sub ActionBoxOpensTheScreenItNames()
        Dim host = AddinTests.StartLoggedIn()
        ' Typing "db" in the action box must open exactly one part, whose grid lists DEM in its
        ' first column.
        Assert.True(host.EnterText("Lanletec Command", "db"))
        Using f = Parts().Single
            Dim grid = Ctl(Of DataGridView)(f, "grid")
            Assert.Contains("DEM", grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value).Trim))
        End Using
    End Sub

    <Fact>
    Public Sub SendMailSkipsBlankRowsOfTheSelection()
        Dim host = StartStatementMail()
        ' Row 3 is blank, and so is row 5 at the end of the selection.
        host.Edit("A4", "bob@example.com") : host.Edit("B4", "7")
        host.SelectRange("A1:B5")
        ' The two blank rows must add no messages, so the queue matches the one-row-per-address
        ' case above.
        Answering(Sub(f) Pick(f, "SM"), Sub() Assert.True(host.Click("Send Mail")))
        AssertStatementMailsQueued()
    End Sub

    ' A logged-in sheet with the statement mail profile SM, its header row and Ann's row, and no SM mail queued.
    Private Shared Function StartStatementMail() As ExcelHost.Host
        Dim host = AddinTests.StartLoggedIn()
        ' Deleting before inserting leaves exactly one TSM template row however often tests run.
        ' Its body is stored compressed and holds the {P1} placeholder that the mail fills.
        TestDb.Run(String.Format("DELETE FROM velvatix_RFMSC WHERE VELVATIX_DB = 'DEM' AND VELVATIX_TB = 'MCT' AND KEY_FIELDS = 'TSM';" &
                                 "INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA) VALUES ('DEM', 'MCT', 'TSM', '', '20250101', '{0}')",
                                 Compressor.Compress("<p>Amount due {P1}</p>")))
        ' The template list cache is dropped so the row just written is what the mail job reads.
        Mail.MCTInfoList.InvalidateCache()
        ' The profile persists in the database across tests, so it is created only when missing.
        ' Email and P1 name the header cells EMAIL and AMOUNT that feed the recipient and {P1}.
        If Not Mail.MCDInfoList.ContainsCode("SM") Then
            Dim profile = Mail.MCD.NewMCD("SM")
            profile.Descriptn = "Statement"
            profile.Template = "TSM"
            profile.Email = "EMAIL"
            profile.P1 = "AMOUNT"
            profile.Save()
        End If
        ' Clearing earlier SM messages makes the queue hold only what this test sends.
        TestDb.Run("DELETE FROM velvatix_MSGOUTDEM WHERE MSG_TYPE = 'SM'")
        host.Edit("A1", "EMAIL") : host.Edit("B1", "AMOUNT")
        host.Edit("A2", "ann@example.com") : host.Edit("B2", "42")
        Return host
    End Function

    Private Shared Sub AssertStatementMailsQueued()
        ' Ordering by MSG_ID gives the messages in queue order, which is selection row order. The
        ' row with amount 42 comes first and becomes "<p>Amount due 42</p>".
        Dim queued = From r In SQLCommander.Extract("SELECT MSG_ID FROM velvatix_MSGOUTDEM WHERE MSG_TYPE = 'SM' ORDER BY MSG_ID").Rows.Cast(Of DataRow)
                     Let m = Mail.MSGO.GetMSGO(CInt(r(0))) Select m.Receipient & ":" & m.Body
        Assert.Equal({"ann@example.com:<p>Amount due 42</p>", "bob@example.com:<p>Amount due 7</p>"}, queued.ToArray)
    End Sub
End Class
