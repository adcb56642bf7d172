Imports System.Web
Imports velvatix
Imports velvatix.Helper
Imports velvatix.BO
Imports velvatix.BO.PS
Imports velvatix.UI
Imports velvatix.UsrMan
Imports VELSARIA
Imports VELSARIA.Extensions
Imports System.Text.RegularExpressions

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Creates the component container on first request, so every later call returns the same
    ''' instance.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        Return components
    End Function

#Region " ADD-IN EXPRESS REGISTRATION NEEDED BY THE VS .NET DESIGNER "

    ''' <summary>
    ''' COM registration and unregistration hooks pass the type straight to Add-in Express, which
    ''' writes or removes the add-in's registry entries.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As Type)
        AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
    End Sub

    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

#End Region

    ''' <summary>
    ''' Order matters here: any existing principal is logged out first, the resource culture is
    ''' forced before the login dialog opens, and every login-only control is hidden before DoLogin,
    ''' so a cancelled or failed login leaves the logged-out layout in place.
    ''' </summary>
    Sub New()
        InitializeComponent()
        velvatixPrincipal.Logout()
        Dim culture As String = VELSARIA.SettingsProvider._DefaultLanguage

        ' "VI"/"vi" maps to vi, "US"/"en" to en and "RU"/"ru" to ru. Any other value, for example
        ' "FR", falls back to en.
        Select Case culture
            Case "VI", "vi"
                SatResourceProxy.ForceCulture("vi")
            Case "US", "en"
                SatResourceProxy.ForceCulture("en")
            Case "RU", "ru"
                SatResourceProxy.ForceCulture("ru")
            Case Else
                SatResourceProxy.ForceCulture("en")
        End Select

        NotLoginState()

        If DoLogin() Then
            LoginState()
        End If

        ' Runs after login, so the thread culture and UI culture end up as en-US/en whatever
        ' resource culture ForceCulture chose above. The two settings are independent.
        DetectCulture()
    End Sub

    Public Function GetAddinModuleDTB() As String
        Return Context.velvatixContext.CurrentBECode()
    End Function

    ''' <summary>
    ''' Chooses a database id in three steps: the only entry when DBInfoList holds exactly one,
    ''' otherwise the id stored under the user's DefaultDB key, otherwise the DefaultEntity of the
    ''' user's role group. When none of these yields an id, nothing is switched. Any exception is
    ''' logged and swallowed, so startup continues.
    ''' </summary>
    Private Sub ConnectToDefaultDatabase()
        Try
            Dim dtbId As String = String.Empty
            If DBInfoList.GetDBInfoList().Count = 1 Then
                dtbId = DBInfoList.GetDBInfoList()(0).DbId
            Else
                Dim tmpStr As String
                Dim REP As New INSTALRepository

                ' The key is per user; for user code "U01" it reads "DefaultDB:U01".
                tmpStr = "DefaultDB:" & Context.velvatixContext.CurrentUserCode()
                If REP.DataExists(tmpStr) Then
                    dtbId = REP.LoadFromRepository(tmpStr, False)
                    ' Only the repository path records the choice in _SoldeLioDefaultDTB.
                    velvatix.BO.SettingsProvider._SoldeLioDefaultDTB = dtbId
                Else
                    ' Fallback: reads the user's RoleId and, when OGInfoList knows that code, uses
                    ' the matching group's DefaultEntity.
                    Dim roleId As String = ODInfoList.GetODInfo(velvatix.Helper.Context.velvatixContext.CurrentUserCode()).RoleId
                    Dim og As OGInfo = Nothing
                    ' og is read only when ContainsCode returns True; otherwise dtbId stays empty
                    ' and no switch happens.
                    If OGInfoList.ContainsCode(roleId, og) Then
                        dtbId = og.DefaultEntity
                    End If

                End If
            End If

            If Not String.IsNullOrEmpty(dtbId) Then
                ' After ChangeDB, Excel evaluates SwitchDTB, the settings are reloaded and both
                ' caches are invalidated, so later lookups are not served from data cached under
                ' the previous database.
                Dim result As String = CD.ChangeDB(dtbId, False)

                ExcelApp.Evaluate("SwitchDTB")
                velvatix.BO.SettingsProvider.Load_RF_Settings()

                SendMsg(String.Format(SatResourceProxy.ResStr("Current Database is {0} now {1}{2}"), dtbId, Environment.NewLine, result))
                SatResourceProxy.InvalidateCache()
                VOCAs.InvalidateCache()
                TextLogger.Log(result)
                TextLogger.Flush()
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after ConnectToDefaultDatabase, so the business entity code in the message already
    ''' reflects the switched database. The ledger changes only when the user's DefaultLDG key
    ''' exists, and errors are logged, not raised.
    ''' </summary>
    Private Sub ConnectToDefaultLedger()

        Try
            Dim tmpStr As String
            Dim REP As New INSTALRepository

            tmpStr = "DefaultLDG:" & Context.velvatixContext.CurrentUserCode()
            If REP.DataExists(tmpStr) Then
                ' For user code "U01" the value is read from the key "DefaultLDG:U01", passed to
                ' SwitchLedger, and then read back from the context for the message.
                Dim ledgerId = REP.LoadFromRepository(tmpStr, False)
                velvatix.BO.LA.BD.SwitchLedger(ledgerId)
                SendMsg(String.Format("Current Business Unit - Ledger is : {0}-{1}", Context.velvatixContext.CurrentBECode(), Context.velvatixContext.CurrentLDG()))
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a global Office 2003 Krypton palette and hands the manager to GridExDecor before any
    ''' grid is shown. It then connects the database before the ledger, because the ledger message
    ''' reads the business entity code.
    ''' </summary>
    Private Sub AddinModule_AddinStartupComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.AddinStartupComplete

        Dim km As ComponentFactory.Krypton.Toolkit.KryptonManager = New ComponentFactory.Krypton.Toolkit.KryptonManager
        km.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.ProfessionalOffice2003
        GridExDecor.KM = km

        ConnectToDefaultDatabase()
        ConnectToDefaultLedger()

        ' Hides the template group even when LoginState showed it during construction, then
        ' evaluates SwitchDTB again.
        grTemplate.Visible = False
        ExcelApp.Evaluate("SwitchDTB")

    End Sub

    Private Shared Sub ChangeCulture(ByVal cultureName As String, ByVal cultureUIName As String)
        My.Application.ChangeCulture(cultureName)
        My.Application.ChangeUICulture(cultureUIName)
    End Sub

    ''' <summary>
    ''' Always applies en-US and en, whatever the configured language is.
    ''' </summary>
    Private Shared Sub DetectCulture()
        ChangeCulture("en-US", "en")
    End Sub

    ''' <summary>
    ''' Marks the session as authenticated and shows or enables every login-only command, in both
    ''' the command bar and the ribbon. When debug mode is on and a workbook is already open,
    ''' calculation is switched to manual.
    ''' </summary>
    Private Sub LoginState()
        _isAuthenticated = True
        AdxCommandBar1.Visible = True

        LanletecRibbon.Visible = True
        btnFormulaLink.Visible = True
        mnuFormulaLink.Visible = True

        rbtnFormulaLink.Visible = True
        rbtSendMail.Visible = True
        rbtSendSMS.Visible = True

        mnuAnalyse.Enabled = True
        btnAnalyse.Enabled = True
        rbtnAnalyse.Enabled = True
        btnLogOut.Visible = True
        rbtnLogOut.Visible = True
        btnLogin.Visible = False
        rbtnLogin.Visible = False
        grTemplate.Visible = True
        grRecalculate.Visible = True
        grLanletec.Visible = True

        If Me.ExcelApp IsNot Nothing Then
            If Me.ExcelApp.Workbooks.Count > 0 Then
                If VELSARIA.SettingsProvider._debugMode = True Then
                    ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of LoginState for the logged-out layout, except that AdxCommandBar1 and
    ''' LanletecRibbon keep their current visibility.
    ''' </summary>
    Private Sub NotLoginState()
        _isAuthenticated = False

        btnFormulaLink.Visible = False
        rbtnFormulaLink.Visible = False
        mnuFormulaLink.Visible = False

        mnuAnalyse.Enabled = False
        btnAnalyse.Enabled = False
        rbtnAnalyse.Enabled = False

        rbtSendMail.Visible = False
        rbtSendSMS.Visible = False

        btnLogOut.Visible = False
        rbtnLogOut.Visible = False
        btnLogin.Visible = True
        rbtnLogin.Visible = True
        grTemplate.Visible = False
        grRecalculate.Visible = False
        grLanletec.Visible = False

    End Sub

    ''' <summary>
    ''' Returns False on Cancel or when the login code throws, and True only for an authenticated
    ''' identity whose context setup succeeds. When the dialog closes without Cancel but the
    ''' identity is not authenticated, the function reaches its end and returns the Boolean default,
    ''' False.
    ''' </summary>
    Private Shared Function DoLogin() As Boolean
        velvatixPrincipal.Logout()
        Using f As New VELSARIA.LoginForm
            f.ShowDialog()

            If f.DialogResult = Windows.Forms.DialogResult.Cancel Then
                Return False

            Else
                If Csla.ApplicationContext.User.Identity.IsAuthenticated = True Then
                    Try
                        Dim _principal As System.Security.Principal.IPrincipal = Csla.ApplicationContext.User
                        ' Stores the principal and a hosted-in-Excel flag in the CSLA client
                        ' context before the login event is written.
                        Csla.ApplicationContext.ClientContext("_Principal_") = Csla.ApplicationContext.User
                        Csla.ApplicationContext.ClientContext("_HostedInExcel_") = True
                        UTR.WriteLoginEvent(Csla.ApplicationContext.User.Identity.Name)
                        Return True

                    Catch ex As Exception
                        VELSARIA.ConfirmDialog.Confirm(ex.Message)
                        Return False
                    End Try
                End If
            End If
        End Using

    End Function

    ''' <summary>
    ''' Casts the Add-in Express host to the Excel application. Handlers check it for Nothing
    ''' because it can be unset early in the add-in's lifetime.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Excel._Application
        Get
            Return Me.HostApplication
        End Get
    End Property

    ''' <summary>
    ''' Name of the sheet that references count as local to. References to cells on any other sheet
    ''' get a "Sheet!" prefix.
    ''' </summary>
    Public CurrentSheet As String = "" 'Current Worksheet's Name

    ''' <summary>
    ''' Runs only while a target text box is set. When _f is visible and has a text box, it builds a
    ''' reference with $ signs relative to _f.MyCellAddress; otherwise it writes the plain address.
    ''' Any error is swallowed, so a selection never raises a prompt.
    ''' </summary>
    Private Sub adxExcelEvents_SheetSelectionChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object) Handles adxExcelEvents.SheetSelectionChange


        If CurrentTextBox Is Nothing Then
            Exit Sub
        End If

        Dim rng As Excel.Range = CType(range, Excel.Range)
        Dim wSheet As Excel.Worksheet = CType(sheet, Excel.Worksheet)

        Try

            If _f IsNot Nothing AndAlso _f.Visible = True AndAlso _f.GetTxb IsNot Nothing Then
                Dim oldaddress As String
                Dim oldcol As String
                Dim newcol As String
                Dim newrow As Integer
                Dim result As String

                oldaddress = rng.AddressLocal.Replace("$", String.Empty)
                oldcol = GetColumn(oldaddress)
                newrow = GetRow(oldaddress)
                newcol = GetColumn(_f.MyCellAddress)
                result = String.Empty
                ' With MyCellAddress "B2": selecting B5 (same column, other row) gives "B$5",
                ' selecting C2 (other column, same row) gives "$C2", and selecting C7, or B2
                ' itself, gives "$C$7" or "$B$2".
                If oldcol = GetColumn(_f.MyCellAddress) AndAlso newrow <> GetRow(_f.MyCellAddress) Then
                    result = String.Format("{0}${1}", oldcol, newrow)
                ElseIf oldcol <> GetColumn(_f.MyCellAddress) AndAlso newrow = GetRow(_f.MyCellAddress) Then
                    result = String.Format("${0}{1}", oldcol, newrow)
                Else
                    result = String.Format("${0}${1}", oldcol, newrow)
                End If


                ' For example, a selection on a sheet named "Data" while CurrentSheet is another
                ' sheet becomes "Data!B$5".
                If wSheet.Name = CurrentSheet Then
                    CurrentTextBox.Text = result
                Else
                    CurrentTextBox.Text = wSheet.Name & "!" & result
                End If


            Else
                If wSheet.Name = CurrentSheet Then
                    CurrentTextBox.Text = rng.AddressLocal.Replace("$", String.Empty)
                Else
                    CurrentTextBox.Text = wSheet.Name & "!" & rng.AddressLocal.Replace("$", String.Empty)
                End If
            End If

            ' A string Tag on the text box names the range, so the selection is also registered
            ' under that name.
            If CurrentTextBox.Tag IsNot Nothing AndAlso TypeOf CurrentTextBox.Tag Is String Then
                SetNameRange(rng, CurrentTextBox.Tag.ToString)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Logged in: calculation is made manual only in debug mode, otherwise the current mode is
    ''' kept, and calculation before save is turned off. Logged out: both are set back to automatic.
    ''' </summary>
    Private Sub adxExcelEvents_WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.WorkbookOpen
        If ExcelApp Is Nothing Then
            Exit Sub
        End If
        If _isAuthenticated = True Then
            If VELSARIA.SettingsProvider._debugMode = True Then
                ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
            End If
            ExcelApp.CalculateBeforeSave = False
        Else
            ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            ExcelApp.CalculateBeforeSave = True
        End If
    End Sub

    ''' <summary>
    ''' Checks the active cell against each case in order and handles only the first match. Every
    ''' handled case sets e.Cancel, so Excel does not start editing the cell in place.
    ''' </summary>
    Private Sub adxExcelEvents_SheetBeforeDoubleClick(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXExcelSheetBeforeEventArgs) Handles adxExcelEvents.SheetBeforeDoubleClick

        Dim v As Excel.Range = ExcelApp.ActiveCell

        If v.Comment IsNot Nothing AndAlso v.Comment.Text.MatchesRegExp("^lanletec://", True) Then
            e.Cancel = True
            Dim tmp As String = Text.RegularExpressions.Regex.Replace(v.Comment.Text, "^lanletec://", String.Empty, Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim srcName As String = Text.RegularExpressions.Regex.Match(tmp, "^[^\?\=\&]+").Value
            Dim lookupValues As String = Text.RegularExpressions.Regex.Match(tmp, "[^\?]+$").Value
            Dim selected As String = String.Empty
            If v.Value IsNot Nothing Then
                selected = v.Value.ToString
            End If

            Dim paras As Generic.Dictionary(Of String, String) = lookupValues.SplitToParaDic(True)

            Dim result As String = String.Empty
            ' Only the presence of the lookupset key matters: it picks the multi-value selector
            ' over the single-value one, whatever the key's value.
            If paras.ContainsKey("lookupset") Then
                result = velvatix.UI.MultiValueSelector.SelectValues(srcName, SatResourceProxy.ResStr("Please select value"), selected, Nothing, "")
            Else
                result = velvatix.UI.ValueSelector.SelectValue(srcName, SatResourceProxy.ResStr("Please select value"), selected, Nothing, "")
            End If

            ' An empty result, such as a cancelled selector, leaves the cell and the workbook
            ' untouched.
            If Not String.IsNullOrEmpty(result) Then
                v.Value = result

                If paras.ContainsKey("refresh") AndAlso paras("refresh").MatchesRegExp("Y", True) Then
                    RouteCommand("Refresh", Nothing)
                End If

            End If
        ElseIf v.Formula.ToString.Contains("TT_VELSARIA_EB") Then
            ' The formula case routes only for an authenticated session, unlike the comment case
            ' below, which routes regardless.
            e.Cancel = True

            If _isAuthenticated Then
                ' Commands are routed by the caption text of the matching button.
                Me.RouteCommand(Me.btnFormulaLink.Caption, Nothing)
                F.Select()
            End If
        ElseIf v.Comment IsNot Nothing AndAlso v.Comment.Text.Contains("TT_VELSARIA_EB") Then
            e.Cancel = True
            Me.RouteCommand(Me.btnFormulaLink.Caption, Nothing)
            F.Select()
        ElseIf v.Comment IsNot Nothing AndAlso v.Comment.Text.Contains("<QD ") Then
            e.Cancel = True
            Me.RouteCommand(Me.rbtnUserTables.Caption, Nothing)
            F.Select()
        ElseIf v.Formula.ToString.StartsWith("USER TABLE(""", StringComparison.OrdinalIgnoreCase) Then
            e.Cancel = True
            Me.RouteCommand(Me.btnFormulaLink.Caption, Nothing)
            F.Select()
        ElseIf v.Formula.ToString.StartsWith("USER TABLE(<QD", StringComparison.OrdinalIgnoreCase) Then
            e.Cancel = True
            Me.RouteCommand(Me.rbtnUserTables.Caption, Nothing)
            F.Select()
        ElseIf v.Value IsNot Nothing AndAlso v.Value.ToString.MatchesRegExp("\<\#[^\.]+\>", True) Then
            ' Matches values such as "<#Rate>", with no dot before the closing bracket, and
            ' extracts "Rate". When the user variables know that name, the cursor jumps to its row
            ' in UserVarCol on the "<#Config>" sheet.
            e.Cancel = True
            Dim uname As String = Text.RegularExpressions.Regex.Match(v.Value.ToString, "(?<=^\<\#)[^\.\>]+").Value
            'Back to Configure Page
            Dim configDic As Generic.Dictionary(Of String, Integer) = GetUserVariables()
            If configDic.ContainsKey(uname) Then

                For Each aWorksheet As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
                    If aWorksheet.Name.Equals("<#Config>", StringComparison.OrdinalIgnoreCase) Then
                        Dim r1 As Excel.Range = aWorksheet.Cells(configDic(uname), UserVarCol)
                        ExcelApp.Goto(r1)
                        Exit For
                    End If
                Next
            End If
        ElseIf v.Value IsNot Nothing AndAlso v.Value.ToString.MatchesRegExp("^RELATIONSHIP", True) AndAlso v.Worksheet.Name.Equals("<#Config>", StringComparison.OrdinalIgnoreCase) AndAlso v.Column = 1 Then
            e.Cancel = True

            ' Reads the current relationship and its fields from columns 2 and 3 of the same row
            ' to prefill the dialog.
            Dim wSheet As Excel.Worksheet = GetConfigSheet()
            Dim rel As String = GetAConfigCell(v.Row, 2, wSheet)
            Dim rel_fields As String = GetAConfigCell(v.Row, 3, wSheet)

            Using dlg As VELSARIA.RelationshipDlg = New VELSARIA.RelationshipDlg
                dlg._userTables = GetUserTablesDic()
                dlg._rel = rel
                dlg._rel_fields = rel_fields
                If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then

                    ' ExcelApp.Cells addresses the active sheet, which is the config sheet that
                    ' was double-clicked, so the results go back into the same row.
                    Dim uc1 As Excel.Range = CType(ExcelApp.Cells(v.Row, 2), Excel.Range)
                    uc1.Value = dlg._rel
                    Dim uc2 As Excel.Range = CType(ExcelApp.Cells(v.Row, 3), Excel.Range)
                    uc2.Value = dlg._rel_fields

                End If
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Reacts only to a single, non-empty changed cell. Values this handler writes itself fire
    ''' SheetChange again, so each branch writes values that its own pattern does not match, which
    ''' stops the recursion. Any error is shown to the user through SendMsg.
    ''' </summary>
    Private Sub adxExcelEvents_SheetChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object) Handles adxExcelEvents.SheetChange
        Try
            If range Is Nothing Then
                Exit Sub
            End If

            Dim r As Excel.Range = CType(range, Excel.Range)
            If r.Cells.Count > 1 Then
                Exit Sub
            End If

            If r.Value Is Nothing Then
                Exit Sub
            End If

            ' Read here, but used only by the "<#Table.*>" branch.
            Dim names() As String = GetNames()
            ' After the dialog, the cell is reset to "RELATIONSHIP" without "->", so the
            ' SheetChange raised by that write does not reopen the dialog. On cancel, columns 2
            ' and 3 get sample text that shows the expected syntax.
            If r.Value.ToString.MatchesRegExp("^RELATIONSHIP", True) AndAlso r.Value.ToString.Contains("->") AndAlso r.Worksheet.Name.Equals("<#Config>", StringComparison.OrdinalIgnoreCase) AndAlso r.Column = 1 Then
                Dim userTables As Generic.Dictionary(Of String, Generic.List(Of String)) = GetUserTablesDic()
                Using dlg As VELSARIA.RelationshipDlg = New VELSARIA.RelationshipDlg
                    dlg._userTables = userTables
                    If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                        r.Value = "RELATIONSHIP"

                        Dim c2 As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + 1), Excel.Range)
                        c2.Value = dlg._rel

                        Dim c3 As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + 2), Excel.Range)
                        c3.Value = dlg._rel_fields
                    Else
                        r.Value = "RELATIONSHIP"
                        Dim c2 As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + 1), Excel.Range)
                        c2.Value = "master_table->detail_table"
                        Dim c3 As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + 2), Excel.Range)
                        c3.Value = "field1->field1;field2->field2"

                    End If
                End Using

            ElseIf r.Value.ToString = "DISTINCT(field1; field2)" AndAlso r.Worksheet.Name.Equals("<#Config>", StringComparison.OrdinalIgnoreCase) AndAlso _
            (r.Column() = 1 OrElse r.Column() = 2 OrElse r.Column() = 3) Then
                ' Triggered only by the exact placeholder text in one of the first three config
                ' columns. Example: table "Sales" with selected fields whose texts are Region and
                ' Year and whose values are REG and YR gives "Sales_GRBY_REG_YR", "Sales" and
                ' "DISTINCT(Region;Year)" in columns 1 to 3.
                Dim tableName As String = ValueSelector.SelectValue(GetUserTableInfoList, SatResourceProxy.ResStr("Select User Table"), String.Empty, Nothing, "")
                If String.IsNullOrEmpty(tableName) Then Exit Sub

                Dim allFields As List(Of Object) = DiscretSelector.SelectList(GetUserTableColumnInfoList(tableName), SatResourceProxy.ResStr("Select disctint columns"), Nothing, "")
                ' An empty field selection leaves the placeholder as typed.
                If allFields.Count = 0 Then Exit Sub
                Dim fieldsPara As String = String.Join(";", (From c As velvatix.BO.SimpleInfo In allFields Select c.text).ToArray)
                Dim fieldsName As String = String.Join("_", (From c As velvatix.BO.SimpleInfo In allFields Select v = c.value.ToString).ToArray)

                fieldsPara = String.Format("DISTINCT({0})", fieldsPara)
                Dim RefName As String = String.Format("{0}_GRBY_{1}", tableName, fieldsName)

                Dim wSheet As Excel.Worksheet = GetConfigSheet()

                SetAConfigCell(r.Row, 1, RefName, wSheet)
                SetAConfigCell(r.Row, 2, tableName, wSheet)
                SetAConfigCell(r.Row, 3, fieldsPara, wSheet)

            ElseIf r.Value.ToString.MatchesRegExp("\<\#.+\.\*\>", True) Then
                ' The range name created below, "__Orders__", contains "_Orders_", so typing
                ' "<#Orders.*>" a second time finds an existing name and expands nothing.
                Dim exist As Integer = names.Where(Function(n) n.Contains(String.Format("_{0}_", Regex.Match(r.Value.ToString, "(?<=\<\#)[^\.]+").Value))).Count
                If exist = 0 Then
                    Dim tableName As String = Regex.Match(r.Value.ToString, "(?<=\<\#)[^\.]+").Value
                    r.Name = String.Format("__{0}__", tableName)
                    Dim tbColumns As List(Of String) = GetUserTableColumms(tableName, Nothing)
                    ' Example: "<#Orders.*>" with columns Id and Date writes "<#Orders.Id>" into
                    ' the typed cell and "<#Orders.Date>" to its right. The typed cell is always
                    ' overwritten, and filling stops at the first non-empty cell after it.
                    For i As Integer = 0 To tbColumns.Count - 1
                        Dim c As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + i), Excel.Range)
                        If i > 0 Then
                            If c.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(c.Value.ToString) Then
                                Exit For
                            End If
                        End If

                        c.Value = String.Format("<#{0}.{1}>", tableName, tbColumns(i))
                    Next
                End If
            ElseIf r.Value.ToString.MatchesRegExp("\<\#.+\.\*\*\*\>", True) Then
                Dim tableName As String = Regex.Match(r.Value.ToString, "(?<=\<\#)[^\.]+").Value
                Dim tbColumns As List(Of String) = GetUserTableColumms(tableName, Nothing)
                ' Same fill rule as above, but each column is wrapped as "<#List(Table.Column)>".
                ' No range name is created and existing names are not checked.
                For i As Integer = 0 To tbColumns.Count - 1
                    Dim c As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + i), Excel.Range)
                    If i > 0 Then
                        If c.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(c.Value.ToString) Then
                            Exit For
                        End If
                    End If

                    c.Value = String.Format("<#List({0}.{1})>", tableName, tbColumns(i))
                Next
            ElseIf r.Value.ToString.MatchesRegExp("\<\#.+\.\*\*\>", True) Then
                Dim tableName As String = Regex.Match(r.Value.ToString, "(?<=\<\#)[^\.]+").Value
                Dim tbColumns As List(Of String) = GetUserTableColumms(tableName, Nothing)
                ' Writes the bare column names across the row, using the same
                ' stop-at-first-non-empty rule.
                For i As Integer = 0 To tbColumns.Count - 1
                    Dim c As Excel.Range = CType(ExcelApp.Cells(r.Row, r.Column + i), Excel.Range)
                    If i > 0 Then
                        If c.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(c.Value.ToString) Then
                            Exit For
                        End If
                    End If

                    c.Value = String.Format("{0}", tbColumns(i))
                Next
            End If

        Catch ex As Exception
            SendMsg(ex.Message)
        End Try

    End Sub

    Private Sub adxExcelEvents_SheetFollowHyperlink(ByVal sender As Object, ByVal sheet As Object, ByVal hyperlink As Object) Handles adxExcelEvents.SheetFollowHyperlink
        Try

            Dim r As Excel.Range = hyperlink.Range
            Dim wSheet As Excel.Worksheet = CType(sheet, Excel.Worksheet)

            If r.Comment IsNot Nothing AndAlso r.Comment.Text.MatchesRegExp("^lanletec://", True) Then
                ExcelApp.Calculate()
                SaveExcelFile()
                LanletecCmd(r.Comment.Text)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
            ExcelApp.StatusBar = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when aCell resolves to an Excel range, with CellValue set to its value. On
    ''' failure CellValue holds aCell itself and the result is False. When ExcelApp is Nothing, the
    ''' function returns False and CellValue is left untouched.
    ''' </summary>
    Public Function IsCellRange(aCell As String, ByRef CellValue As String) As Boolean
        Try
            If ExcelApp Is Nothing Then
                Exit Function
            End If
            ' A quoted text without a sheet separator, such as "'abc", is taken as a literal. "'My
            ' Sheet'!A1" contains "!" and is still read as a range.
            If aCell.MatchesRegExp("^.+\!.+", True) = False AndAlso aCell.StartsWith("'") Then
                CellValue = aCell
                Return False
            End If

            Dim ob As Object = ExcelApp.Range(aCell).Value
            ' Dates are formatted as yyyyMMdd. A multi-cell range returns an array, so the address
            ' itself is passed back, and an empty cell gives an empty string.
            If TypeOf ob Is Date Then
                CellValue = CDate(ob).ToString("yyyyMMdd")
            ElseIf TypeOf ob Is Array Then
                CellValue = aCell
            ElseIf ob IsNot Nothing Then
                CellValue = ob.ToString
            Else
                CellValue = String.Empty
            End If
            Return True
        Catch ex As Exception
            CellValue = aCell
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lists the names of the defined names whose value contains no #REF! error, so names that
    ''' refer to deleted cells are skipped.
    ''' </summary>
    Public Function GetNames() As String()

        Dim result As New Generic.List(Of String)
        For Each n As Excel.Name In ExcelApp.Names
            If n.Value.MatchesRegExp("\#REF\!", True) = False Then
                result.Add(n.Name)
            End If
        Next

        Return result.ToArray
    End Function

End Class
