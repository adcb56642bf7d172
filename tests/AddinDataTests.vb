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

    Private Shared Function Ctl(Of C As Control)(f As Form, name As String) As C
        Return DirectCast(f.Controls.Find(name, True).First, C)
    End Function

    ''' <summary>
    ''' Runs act while a timer answers the modal forms it opens: the handler of the form's type name
    ''' (each time one shows). After 30 s the open forms are closed, so a form nobody answers fails the test.
    ''' </summary>
    Private Shared Sub Answering(handlers As Dictionary(Of String, System.Action(Of Form)), act As System.Action)
        Dim until = Now.AddSeconds(30)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
                                   If Now > until Then
                                       For Each open In Application.OpenForms.Cast(Of Form).ToList
                                           open.Close()
                                       Next
                                   ElseIf f IsNot Nothing AndAlso handlers.ContainsKey(f.GetType.Name) Then
                                       handlers(f.GetType.Name)(f)
                                   End If
                               End Sub
            t.Start()
            act()
        End Using
    End Sub

    Private Shared Sub Accounts(ParamArray codeNames() As String)
        TestDb.Run(String.Join(";", codeNames.Select(Function(cn) String.Format("DELETE FROM SSRFACC WHERE SUN_DB = 'DEM' AND ACCNT_CODE = '{0}';INSERT INTO SSRFACC (SUN_DB, ACCNT_CODE, ACCNT_NAME) VALUES ('DEM', '{0}', '{1}')", cn.Split("="c)))))
    End Sub

    <Fact>
    Public Sub FormulaLinkWritesAFormulaTheHostEvaluates()
        Dim host = AddinTests.StartLoggedIn()
        Accounts("FL-100=Petty cash", "FL-200=Bank")
        host.SelectRange("B3")
        Assert.True(host.Click("Formula Link"))
        Using f = Application.OpenForms.OfType(Of VELSARIA.XLBUI).Single
            Ctl(Of Control)(f, "txtSource").Text = "CA"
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
        Assert.Equal("Petty cash", CStr(cell.Value).Trim)
    End Sub

    <Fact>
    Public Sub AnalyseShowsTheRowsBehindTheCell()
        Dim host = AddinTests.StartLoggedIn()
        Accounts("AN-100=Cash", "AN-200=Bank", "AN-300=Stock")
        host.Edit("C4", "=TT_VELSARIA_EB(""0,2,DEM,CA,V=4,F=A,K=\LA\Ledger,F=AN-100,T=AN-200,K=ACCNT_CODE,E=,O=ACCNT_CODE,E=,O=ACCNT_NAME,"",$C$4)")
        Assert.True(host.Click("Analyse"))
        Using frm = Application.OpenForms.OfType(Of VELSARIA.Analyser).Single
            Application.DoEvents()
            Dim grid = Ctl(Of Janus.Windows.GridEX.GridEX)(frm, "GridEX1")
            Dim rows = Enumerable.Range(0, grid.RowCount).Select(Function(i) grid.GetRow(i).Cells("ACCNT_CODE").Value.ToString.Trim & "=" & grid.GetRow(i).Cells("ACCNT_NAME").Value.ToString.Trim)
            Assert.Equal({"AN-100=Cash", "AN-200=Bank"}, rows.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailQueuesAMessagePerSelectedRow()
        Dim host = AddinTests.StartLoggedIn()
        TestDb.Run(String.Format("DELETE FROM velvatix_RFMSC WHERE VELVATIX_DB = 'DEM' AND VELVATIX_TB = 'MCT' AND KEY_FIELDS = 'TSM';" &
                                 "INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA) VALUES ('DEM', 'MCT', 'TSM', '', '20250101', '{0}')",
                                 Compressor.Compress("<p>Amount due {P1}</p>")))
        Mail.MCTInfoList.InvalidateCache()
        If Not Mail.MCDInfoList.ContainsCode("SM") Then
            Dim profile = Mail.MCD.NewMCD("SM")
            profile.Descriptn = "Statement"
            profile.Template = "TSM"
            profile.Email = "EMAIL"
            profile.P1 = "AMOUNT"
            profile.Save()
        End If
        TestDb.Run("DELETE FROM velvatix_MSGOUTDEM WHERE MSG_TYPE = 'SM'")
        host.Edit("A1", "EMAIL") : host.Edit("B1", "AMOUNT")
        host.Edit("A2", "ann@example.com") : host.Edit("B2", "42")
        host.Edit("A3", "bob@example.com") : host.Edit("B3", "7")
        host.SelectRange("A1:B3")
        Dim said As New List(Of String)
        Answering(New Dictionary(Of String, System.Action(Of Form)) From {
            {"ValueSelector", Sub(f)
                                  Dim grid = Ctl(Of DataGridView)(f, "grid")
                                  grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("Code").Value) = "SM").Cells("Code")
                                  Ctl(Of Button)(f, "btnOK").PerformClick()
                              End Sub},
            {"ConfirmDialog", Sub(f)
                                  said.Add(Ctl(Of Control)(f, "Caption").Text)
                                  Ctl(Of Button)(f, "OK_Button").PerformClick()
                              End Sub}},
            Sub() Assert.True(host.Click("Send Mail")))
        Assert.Equal({"Mail:StatementMail:Statement"}, said)
        Dim queued = From r In SQLCommander.Extract("SELECT MSG_ID FROM velvatix_MSGOUTDEM WHERE MSG_TYPE = 'SM' ORDER BY MSG_ID").Rows.Cast(Of DataRow)
                     Let m = Mail.MSGO.GetMSGO(CInt(r(0))) Select m.Receipient & ":" & m.Body
        Assert.Equal({"ann@example.com:<p>Amount due 42</p>", "bob@example.com:<p>Amount due 7</p>"}, queued.ToArray)
    End Sub

    <Fact>
    Public Sub ActionBoxOpensTheScreenItNames()
        Dim host = AddinTests.StartLoggedIn()
        Assert.True(host.EnterText("Lanletec Command", "db"))
        Using f = Application.OpenForms.OfType(Of velvatix.UI.PartHostingForm).Single
            Dim grid = Ctl(Of DataGridView)(f, "grid")
            Assert.Contains("DEM", grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value).Trim))
        End Using
    End Sub
End Class
