Imports Xunit
Imports System.IO
Imports System.Windows.Forms
Imports velvatix.BO

''' <summary>
''' The add-in's dialogs (001 VELSARIA). A modal dialog is driven by a WinForms timer that finds the
''' open form by its type name and sets or clicks its named controls.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Runs each step once, in order, on the open form of its type name; after 30 s it closes the
    ''' open forms, so a dialog that never shows fails its test instead of hanging the run.
    ''' </summary>
    Private NotInheritable Class Driver
        Implements IDisposable
        Private ReadOnly _timer As New Timer With {.Interval = 100}
        Private ReadOnly _steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
        Private ReadOnly _until As Date = Now.AddSeconds(30)

        Public Sub New()
            AddHandler _timer.Tick, AddressOf Tick
            _timer.Start()
        End Sub

        Public Sub [Step](typeName As String, act As Action(Of Form))
            _steps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(typeName, act))
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs)
            If _steps.Count = 0 Then Return
            If Now > _until Then
                _steps.Clear()
                For Each open In Application.OpenForms.Cast(Of Form).ToList
                    open.Close()
                Next
                Return
            End If
            Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.GetType.Name = _steps.Peek.Key)
            If f Is Nothing Then Return
            _steps.Dequeue().Value.Invoke(f)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub
    End Class

    Private Shared Function Ctl(f As Form, name As String) As Control
        Return f.Controls.Find(name, True).Single
    End Function

    <Fact>
    Public Sub LoginDialogRefusesWithoutSerial()
        Dim message As String = Nothing
        Using d As New Driver
            d.Step("ConfirmDialog", Sub(f)
                                        message = Ctl(f, "Caption").Text
                                        DirectCast(Ctl(f, "OK_Button"), Button).PerformClick()
                                    End Sub)
            Using login As New VELSARIA.LoginForm
                login.ShowDialog()
                Assert.Equal(DialogResult.Cancel, login.DialogResult)
            End Using
        End Using
        Assert.Equal("Serialization Info is empty", message)
    End Sub

    ''' <summary>The sheet of the test: B1 holds the entity; other text is no cell.</summary>
    Private Shared Function SheetCell(address As String, ByRef value As String) As Boolean
        If address.Replace("$", "").EndsWith("B1") Then value = "DEM" : Return True
        value = address
        Return False
    End Function

    <Fact>
    Public Sub AnalyserShowsTheRowsBehindAFormula()
        TestSession.LogIn()
        TestDb.Run("DELETE FROM SSRFACC WHERE SUN_DB = 'DEM' AND ACCNT_CODE LIKE 'T-%';" &
                   "INSERT INTO SSRFACC (SUN_DB, ACCNT_CODE, ACCNT_NAME) VALUES ('DEM', 'T-100', 'Cash'), ('DEM', 'T-200', 'Bank'), ('DEM', 'T-300', 'Stock');")
        Dim tt As New VELSARIA.TT_VELSARIA("=TT_VELSARIA_EB(""0,2,{P}1,CA,V=4,F=A,K=\LA\Ledger,F=T-100,T=T-200,K=ACCNT_CODE,E=,O=ACCNT_CODE,E=,O=ACCNT_NAME,"",A5,B1)", "A5", "Sheet1")
        tt._IsCellAddress = AddressOf SheetCell
        Using frm = VELSARIA.Analyser.GetAnalyser(tt, True)
            frm.Show()
            Application.DoEvents()
            Dim grid = DirectCast(Ctl(frm, "GridEX1"), Janus.Windows.GridEX.GridEX)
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
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Dim written As String = Nothing
        Dim mapped As New List(Of String)
        Using d As New Driver
            d.Step("MappingDlg", Sub(f)
                                     written = IO.File.ReadAllText(file)
                                     IO.File.WriteAllText(file, "<Targets><target id=""Stock (INV)""><row id=""ItemCode"" name=""Item"" required=""Y""/><row id=""Qty""/></target></Targets>")
                                     Ctl(f, "TargetTextBox").Text = "Stock (INV)"
                                     f.ValidateChildren(ValidationConstraints.None)
                                     For Each r As DataGridViewRow In DirectCast(Ctl(f, "Grid"), DataGridView).Rows
                                         mapped.Add(r.Cells(0).Value & "=" & r.Cells(1).Value)
                                     Next
                                     f.Close()
                                 End Sub)
            Using dlg As New VELSARIA.MappingDlg With {._nameDic = New Dictionary(Of String, String) From {{"d__ItemCode", "Sheet1!$A$2"}}}
                Try
                    dlg.ShowDialog()
                Finally
                    ' Other tests use the built-in targets: put the written file back and read it again.
                    If written IsNot Nothing Then IO.File.WriteAllText(file, written) : VELSARIA.ImportTarget.GetTargets()
                End Try
            End Using
        End Using
        Assert.Contains("<target id=""velvatix.BO.LA.NA"">", written)
        Assert.Equal({"Item (d__ItemCode)=Sheet1!$A$2", "Qty (f__Qty)="}, mapped)
    End Sub

    <Fact>
    Public Sub RelationshipDialogReturnsMasterDetailAndFieldPairs()
        Using d As New Driver
            d.Step("RelationshipDlg", Sub(f)
                                          Ctl(f, "txtMaster").Text = "Orders"
                                          Ctl(f, "txtDetail").Text = "Lines"
                                          Ctl(f, "txtM1").Text = "Id"
                                          Ctl(f, "txtD1").Text = "OrderId"
                                          Ctl(f, "txtM2").Text = "Year"
                                          Ctl(f, "txtD2").Text = "Year"
                                          DirectCast(Ctl(f, "btnOK"), Button).PerformClick()
                                      End Sub)
            Using dlg As New VELSARIA.RelationshipDlg
                dlg._userTables = New Dictionary(Of String, List(Of String)) From {
                    {"Orders", New List(Of String) From {"Id", "Year"}},
                    {"Lines", New List(Of String) From {"OrderId", "Year"}}}
                Assert.Equal(DialogResult.OK, dlg.ShowDialog())
                Assert.Equal("Orders->Lines", dlg._rel)
                Assert.Equal("Id->OrderId;Year->Year", dlg._rel_fields)
            End Using
        End Using
    End Sub
End Class
