Imports Xunit
Imports System.IO
Imports System.Windows.Forms
Imports velvatix.BO

''' <summary>
''' The add-in's dialogs (VELSARIA). A modal dialog is answered (TestUI) by setting or clicking
''' its named controls.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub LoginDialogRefusesWithoutSerial()
        ' No one is logged in here, so the dialog closes with Cancel, and exactly one message is
        ' shown: the serial one.
        Dim shown = Answering(Sub()
                                  Using login As New VELSARIA.LoginForm
                                      login.ShowDialog()
                                      Assert.Equal(DialogResult.Cancel, login.DialogResult)
                                  End Using
                              End Sub)
        Assert.Equal("Serialization Info is empty", Assert.Single(shown))
    End Sub

    <Fact>
    Public Sub LoginRunsOnTheOkClickNotWhenOkTakesFocus()
        TestDb.EnsureStarted()
        Answering(Sub()
                      Using login As New VELSARIA.LoginForm
                          ' The form is shown modeless and pumped with DoEvents so that it loads
                          ' and its controls can be set by name.
                          login.Show()
                          Application.DoEvents()
                          Ctl(Of Control)(login, "UsernameTextBox").Text = "DEMO"
                          Dim password = Ctl(Of Control)(login, "PasswordTextBox")
                          password.Text = "wrong"
                          ' Giving OK the focus must not start the login, so the password text is
                          ' still there afterwards.
                          Ctl(Of Button)(login, "OK").Select()
                          Application.DoEvents()
                          Assert.Equal("wrong", password.Text)
                          ' The click runs the login, which empties the password box.
                          Ctl(Of Button)(login, "OK").PerformClick()
                          Assert.Equal("", password.Text)
                      End Using
                  End Sub)
    End Sub

    ''' <summary>The sheet of the test: B1 holds the entity; other text is no cell.</summary>
    Private Shared Function SheetCell(address As String, ByRef value As String) As Boolean
        ' "$B$1", "B1" and "Sheet1!$B$1" all end in B1 once the dollar signs are removed, and give
        ' "DEM"; any other text is echoed back with False.
        If address.Replace("$", "").EndsWith("B1") Then value = "DEM" : Return True
        value = address
        Return False
    End Function

    <Fact>
    Public Sub AnalyserShowsTheRowsBehindAFormula()
        TestSession.LogIn()
        ' The formula's range from T-100 to T-200 leaves the third account, T-300, out.
        TestDb.Accounts("T-100=Cash", "T-200=Bank", "T-300=Stock")
        Dim tt As New VELSARIA.TT_VELSARIA("=TT_VELSARIA_EB(""0,2,{P}1,CA,V=4,F=A,K=\LA\Ledger,F=T-100,T=T-200,K=ACCNT_CODE,E=,O=ACCNT_CODE,E=,O=ACCNT_NAME,"",A5,B1)", "A5", "Sheet1")
        ' The cell lookup is replaced, so B1, the formula's last argument, resolves to DEM without
        ' a workbook.
        tt._IsCellAddress = AddressOf SheetCell
        Using frm = VELSARIA.Analyser.GetAnalyser(tt, True)
            frm.Show()
            Application.DoEvents()
            Dim grid = Ctl(Of Janus.Windows.GridEX.GridEX)(frm, "GridEX1")
            ' Rows are read in grid order, and each cell is trimmed before comparing.
            Dim rows = Enumerable.Range(0, grid.RowCount).Select(Function(i) grid.GetRow(i).Cells("ACCNT_CODE").Value.ToString.Trim & "=" & grid.GetRow(i).Cells("ACCNT_NAME").Value.ToString.Trim).ToList
            Assert.Equal({"T-100=Cash", "T-200=Bank"}, rows)
            Assert.Contains("Entity DEM", frm.Text)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub MappingDialogWritesAndReadsItsMapData()
        TestDb.EnsureStarted()
        ' The map file lives in the "Lanletec" folder of the application folder (which the installed add-in has).
        Dim file = Path.Combine(Directory.CreateDirectory(Path.Combine(velvatix.Helper.FileRepository.GetAppFolder(), "Lanletec")).FullName, "MapData.txt")
        ' With the file gone, the dialog writes its built-in targets, and the first handler
        ' captures them before overwriting the file.
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Dim written As String = Nothing
        Dim mapped As New List(Of String)
        Answering(Sub(f)
                      written = IO.File.ReadAllText(file)
                      ' The replacement defines one target with a required ItemCode labelled
                      ' "Item" and a Qty row that has no label.
                      IO.File.WriteAllText(file, "<Targets><target id=""Stock (INV)""><row id=""ItemCode"" name=""Item"" required=""Y""/><row id=""Qty""/></target></Targets>")
                      Ctl(Of Control)(f, "TargetTextBox").Text = "Stock (INV)"
                      ' Validating the children with no constraints loads the typed target's rows
                      ' into the grid.
                      f.ValidateChildren(ValidationConstraints.None)
                      For Each r As DataGridViewRow In Ctl(Of DataGridView)(f, "Grid").Rows
                          mapped.Add(r.Cells(0).Value & "=" & r.Cells(1).Value)
                      Next
                      f.Close()
                  End Sub,
                  Sub()
                      ' The name dictionary maps d__ItemCode to a cell, so only that row gets a
                      ' value.
                      Using dlg As New VELSARIA.MappingDlg With {._nameDic = New Dictionary(Of String, String) From {{"d__ItemCode", "Sheet1!$A$2"}}}
                          Try
                              dlg.ShowDialog()
                          Finally
                              ' Other tests use the built-in targets: put the written file back and read it again.
                              If written IsNot Nothing Then IO.File.WriteAllText(file, written) : VELSARIA.ImportTarget.GetTargets()
                          End Try
                      End Using
                  End Sub)
        Assert.Contains("<target id=""velvatix.BO.LA.NA"">", written)
        ' A row's label is its name when one is given (Item) and its id otherwise (Qty); Qty has
        ' no mapped cell, so its value is empty.
        Assert.Equal({"Item (d__ItemCode)=Sheet1!$A$2", "Qty (f__Qty)="}, mapped)
    End Sub

    <Fact>
    Public Sub RelationshipDialogReturnsMasterDetailAndFieldPairs()
        Answering(Sub(f)
                      Ctl(Of Control)(f, "txtMaster").Text = "Orders"
                      Ctl(Of Control)(f, "txtDetail").Text = "Lines"
                      Ctl(Of Control)(f, "txtM1").Text = "Id"
                      Ctl(Of Control)(f, "txtD1").Text = "OrderId"
                      Ctl(Of Control)(f, "txtM2").Text = "Year"
                      Ctl(Of Control)(f, "txtD2").Text = "Year"
                      Ctl(Of Button)(f, "btnOK").PerformClick()
                  End Sub,
                  Sub()
                      Using dlg As New VELSARIA.RelationshipDlg
                          dlg._userTables = New Dictionary(Of String, List(Of String)) From {
                              {"Orders", New List(Of String) From {"Id", "Year"}},
                              {"Lines", New List(Of String) From {"OrderId", "Year"}}}
                          Assert.Equal(DialogResult.OK, dlg.ShowDialog())
                          ' Tables are joined as master->detail, and field pairs as master->detail
                          ' separated by ";", in box order.
                          Assert.Equal("Orders->Lines", dlg._rel)
                          Assert.Equal("Id->OrderId;Year->Year", dlg._rel_fields)
                      End Using
                  End Sub)
    End Sub
End Class
