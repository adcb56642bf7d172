' Adds the add-in's command routing: ribbon buttons, command-bar buttons and internal callers all
' pass a caption or keyword string to RouteCommand, which checks login and then dispatches to the
' worksheet operation that matches. The other helpers write incoming key/value pairs into workbook
' cells, read mapped ranges into a DataTable, move text between cell values and comments, and show
' or create the configuration sheet. All of them act on Me.ExcelApp and its active workbook or
' selection, so they only make sense while a workbook is open.
#Region "Imports"


Imports System.Runtime.InteropServices
Imports System.IO

Imports AddinExpress.MSO
Imports ADfactory = AddinExpress.MSO
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports velvatix.UsrMan

Imports System.Data.DataTableExtensions

Imports velvatix.UI
Imports velvatix.BO
Imports velvatix.Properties
Imports System.Runtime.Serialization.Formatters.Binary


#End Region

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Commands"

    ''' <summary>
    ''' Dispatches a command by string, where the string is usually the Caption of the control that
    ''' was clicked. Two controls with the same caption therefore run the same branch, and renaming
    ''' a caption changes which branch it reaches. Data is only read by the keyword cases such as
    ''' "Pivot" and "ListReport".
    ''' </summary>
    Private Sub RouteCommand(ByVal cmd As String, Optional ByVal data As Object = Nothing)

        Try


            ' Login gate: login, logout and about always run. Any other command asks the user to
            ' log in unless the CSLA principal is already authenticated. If that login fails, Exit
            ' Try skips the dispatch but still reaches the cursor reset at the end.
            If Not _isAuthenticated Then

                If cmd <> btnLogOut.Caption AndAlso cmd <> btnLogin.Caption AndAlso cmd <> btnAbout.Caption AndAlso Not Csla.ApplicationContext.User.Identity.IsAuthenticated Then
                    Me.NotLoginState()
                    Dim blnLogin As Boolean = Me.DoLogin()
                    If Not blnLogin Then
                        Exit Try
                    Else
                        LoginState()
                    End If

                End If
            End If

            ' Select Case runs the first matching branch only, so a caption repeated in two cases
            ' is handled by the earlier one.
            Select Case cmd
                Case "FlagCurrentCell"

                    ' Stores a reference to the active cell so that the "SelectFlaggedCell" branch
                    ' can jump back to it later.
                    _currentCell = Me.ExcelApp.ActiveCell
                Case "SelectFlaggedCell"

                    If _currentCell IsNot Nothing Then
                        _currentCell.Select()
                    End If


                Case Me.rbtSendMail.Caption
                    Me.SendMail()
                Case Me.rbtSendSMS.Caption
                    Me.SendSMS()

                Case Me.rbtnCommand.Caption, mnuCmd.Caption
                    Me.RunCommand()

                Case Me.rbtTagEdit.Caption

                    Me.EditTag()

                Case Me.rbtCalculationMode.Caption

                    ' Toggles between manual and automatic calculation. The button's pressed state
                    ' and caption follow the new mode, so Pressed = True means manual.
                    If Me.ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual Then
                        Me.ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                        Me.rbtCalculationMode.Pressed = False
                        Me.rbtCalculationMode.Caption = "Automatic"
                    Else
                        Me.ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
                        Me.rbtCalculationMode.Pressed = True
                        Me.rbtCalculationMode.Caption = "Manual"
                    End If


                Case Me.rbtComment2Val.Caption
                    Me.Comments2Value()


                Case Me.rbtVal2Comment.Caption
                    Me.Value2Comments()

                Case Me.rbtConv2Template.Caption
                    Me.Convert2Template()

                Case Me.rbtConvFrTemplate.Caption
                    Me.ConvertFromTemplate()
                Case Me.rbtSubmit.Caption, Me.btnSubmit.Caption
                    ' Return leaves the method at once, so unlike Exit Select it also skips the
                    ' cursor reset at the end.
                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return
                    Me.SubmitTemplate()
                Case Me.rbtDefineBand.Caption

                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return
                    Me.DefineBand()

                Case Me.rbtDecorateTag.Caption, Me.btnTag.Caption
                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return

                    Me.DecorateTag()

                Case "Map", Me.rbtImport.Caption
                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return

                    ' Collects the workbook names that match "^[f,d]__", for example "f__Amount"
                    ' or "d__Rows". The character class also admits a comma as the first
                    ' character.
                    Dim dict = Me.GetNameInfos("^[f,d]__")

                    MDlg._nameDic = dict
                    MDlg.Show()
                Case btnPreviewMappedData.Caption
                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return

                    Dim fullName = Me.ExcelApp.ActiveWorkbook.FullName
                    Dim reader As New ExcelReader(fullName)
                    ' The ".*" pattern accepts any input, including an empty string, as the range
                    ' or data set name.
                    Dim rangeName = GetUserInputValue.GetStringMatchRegex(".*", "Select name range or data set name", "", "")
                    Dim args As New Dictionary(Of String, String)
                    args.Add("range", rangeName)
                    Dim result As Object = reader.ReadToDataTable(args)
                    ' Nothing, or anything other than a DataTable, ends the case without showing a
                    ' preview.
                    If result Is Nothing OrElse Not TypeOf result Is DataTable Then Exit Select

                    Using grid As New PreviewGrid(result, "", "")
                        grid.TopMost = True
                        grid.ShowDialog()
                    End Using

                Case Me.rbtDesign.Caption, "Design", Me.btnDesign.Caption, Me.mnuDesign.Caption
                    Me.ShowDesigner()

                Case Me.rbtRun.Caption, Me.btsRun.Caption
                    If Me.ExcelApp.ActiveWorkbook Is Nothing Then Return

                    Me.RunTemplate()

                Case Me.mnuCommand.Caption
                    'it is used to call link action,like: createuser /name=aa/pwd=1234565 or some action with parameters.
                    Using dlg = New VELSARIA.CommandDlg()
                        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                            Dim ms = dlg.TextBox1.Text.Trim()
                            ' Typed commands are upper-cased before they are run, so command
                            ' matching does not depend on case.
                            Me.RunURLCommand(ms.ToUpper(), String.Empty, String.Empty, Nothing)
                        End If

                    End Using

                Case Me.btnChangeDB.Caption, Me.btsCD.Caption
                    'showdatabase list,select a db and connect
                    Dim dbCode = ValueSelector.SelectValue("DB", SatResourceProxy.ResStr("Select Database"), "", Nothing, "")
                    ' An empty selection (cancel) leaves the connection alone. A code equal to the
                    ' current one is also skipped, so reconnecting only happens on a real change.
                    If Not String.IsNullOrEmpty(dbCode) Then
                        If velvatixContext.CurrentBECode <> dbCode Then
                            CD.ChangeDB(dbCode, True)
                            Me.ExcelApp.Evaluate("SwitchDTB")
                        End If
                    End If
                    ' Runs on every path through this case, so it reports the unchanged connection
                    ' when the user cancels.
                    Me.SendMsg(String.Format("Current Business Unit - Ledger is : {0}-{1}", velvatixContext.CurrentBECode, velvatixContext.CurrentLDG))

                Case Me.btnAbout.Caption, Me.rbtnAbout.Caption

                    Using f As New VELSARIA.infoDialog()
                        f.ShowDialog()
                    End Using
                Case Me.btnLogin.Caption, Me.rbtnLogin.Caption

                    ' Successful login is followed by connecting to the default database and then
                    ' the default ledger, in that order.
                    If Me.DoLogin() Then
                        LoginState()
                        Me.ConnectToDefaultDatabase()
                        Me.ConnectToDefaultLedger()

                    Else
                        Me.NotLoginState()
                    End If
                Case Me.btnLogOut.Caption, Me.rbtnLogOut.Caption
                    'do log out
                    PS.UTR.WriteLogOutEvent()
                    velvatixPrincipal.Logout()
                    Me.NotLoginState()

                    'and delete user file
                    Dim r As New FileRepository
                    ' Repository entry key is machine name, underscore, default DB, for example
                    ' "PC01_Main". This must match the key used when the entry was written, or
                    ' nothing is deleted.
                    Dim filename = String.Format("{0}_{1}", My.Computer.Name, Database.DefaultDB)
                    r.DeleteRepositoryEntry(filename)

                Case "Comment", Me.mnuAddComment.Caption, Me.btnAddComment.Caption, Me.rbtAddComments.Caption

                    'add comment to a cell that hold a value or a formular
                    Me.OpenCommentEditor()
                Case Me.rbtnUserTables.Caption
                    Me.OpenXLBUI_FromXMLUserTable()
                Case Me.mnuFormulaLink.Caption, Me.btnFormulaLink.Caption, Me.rbtnFormulaLink.Caption

                    'create link based TT_VELSARIA...EB(number-->number)
                    Me.OpenXLBUI_ForTT_VELSARIA_EB()

                Case Me.btnAnalyse.Caption, Me.rbtnAnalyse.Caption, "cmnDrillDown", Me.mnuAnalyse.Caption
                    Me.Analyse_TT_VELSARIA()
                Case Me.btnRecalculate.Caption, Me.rbtnRecalculate.Caption, Me.mnuRecalculate.Caption
                    'recalculate based on the dependent address
                    Me.RecalculateRange()
                Case "Refresh", Me.btnRecalculateWorksheet.Caption, Me.rbtnRecalculateWorksheet.Caption, Me.mnuRecalculateWorksheet.Caption
                    Me.RecalculateSheet()
                Case Me.btnRecalculateWokbook.Caption, Me.rbtnRecalculateWorkbook.Caption, Me.mnuRecalculateWokbook.Caption
                    Me.RecalculateBook()
                Case "Pivot"
                    ' Only a DataTable payload is used: it is written starting at A1 and the
                    ' filled range becomes the pivot source.
                    If Not TypeOf (data) Is DataTable Then Exit Select
                    Dim range = FillRaw(DirectCast(data, DataTable), "A1")
                    CreatePivot(range)
                Case "ListReport"
                    ExtractListReport(data, False)
                Case "ListReportXML"
                    ExtractListReport(data, True)
                Case "CreateFormular"
                    CreateFormula(data)

                Case "FormularInComment"
                    CreateFormulaInComment(data)
                Case "CreateTag"

                    CreateTag(data)
                Case "UserTableTag"
                    CreateUserTable_TT_VELSARIA(data)
                Case "UserTableXML"
                    CreateUserTableXML(data)

            End Select

        Catch ex As Exception
            ' Any failure inside a command is shown to the user instead of propagating into the
            ' Office host.
            VELSARIA.ConfirmDialog.ShowError(ex)
        End Try
        ' Restores the normal mouse pointer after every command that ends without Return.
        ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
    End Sub

    ''' <summary>
    ''' Tries to save the active workbook. A failed save, for example when there is no active
    ''' workbook or the save fails, only shows a message asking the user to save first.
    ''' </summary>
    Private Sub SaveExcelFile()
        Try
            Me.ExcelApp.ActiveWorkbook.Save()
        Catch ex As Exception
            Me.SendMsg("Please save the excel file first")
        End Try

    End Sub

    ''' <summary>
    ''' Writes each pair into the workbook and then recalculates. A key in sheet/row/column form is
    ''' written by position, and any other key is treated as a workbook name.
    ''' </summary>
    Private Sub UpdateServerXls(ByVal kv As Dictionary(Of String, String))

        Dim svTag As String = String.Empty

        Try

            For Each kvpair In kv
                ' For the key "s2_r5_c3", the lookbehind matches below give s="2", r="5" and
                ' c="3", so the value goes to sheet 2, row 5, column 3.
                If kvpair.Key.MatchesRegExp("s[0-9]+_r[0-9]+_c[0-9]+", True) Then
                    svTag = kvpair.Key
                    Dim key = kvpair.Key
                    Dim value = kvpair.Value

                    Dim s = Regex.Match(key, "(?<=s)[^_]+").Value
                    Dim r = Regex.Match(key, "(?<=r)[^_]+").Value
                    Dim c = Regex.Match(key, "(?<=c)[^_]+").Value

                    ' CInt throws if a part is not numeric. The Catch below then logs it and ends
                    ' the whole loop, so the remaining pairs are not written.
                    WriteCellValue(CInt(s), CInt(r), CInt(c), value)
                Else
                    WriteCellValue(kvpair.Key, kvpair.Value)
                End If
            Next kvpair

            ' Calculate recalculates only what Excel considers dirty, whereas SubmitServerXls
            ' forces a full recalculation.
            Me.ExcelApp.Calculate()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every pair by workbook name only, with no positional keys, and then calls
    ''' CalculateFull so that every formula is recomputed.
    ''' </summary>
    Private Sub SubmitServerXls(ByVal kv As Dictionary(Of String, String))


        Try

            For Each kvpair In kv

                WriteCellValue(kvpair.Key, kvpair.Value)

            Next kvpair

            Me.ExcelApp.CalculateFull()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sheet, row and column are 1-based Excel indices. Each failure is logged here, so callers
    ''' keep looping over their remaining pairs.
    ''' </summary>
    Private Sub WriteCellValue(ByVal SheetIdx As Integer, ByVal RowIdx As Integer, ByVal ColIdx As Integer, ByVal value As String)
        Try
            Dim sht As Excel.Worksheet = DirectCast(Me.ExcelApp.ActiveWorkbook.Sheets(SheetIdx), Excel.Worksheet)
            Dim crange As Excel.Range = sht.Cells(RowIdx, ColIdx)
            crange.Value = value
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes only when CellName is an existing workbook name and refers to a single cell. Unknown
    ''' names and multi-cell names are silently skipped.
    ''' </summary>
    Private Sub WriteCellValue(ByVal CellName As String, ByVal value As String)
        Try
            If Me.GetNames.ToList().Contains(CellName) Then
                Dim crange As Excel.Range = Me.ExcelApp.Range(CellName)
                If crange.IsOneCell Then
                    crange.Value = value
                End If


            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the workbook file at its FullName path through FlexCel, so it reads the last saved
    ''' state rather than unsaved edits in Excel.
    ''' </summary>
    Private Function RunFlexcelReportToDataTable(ByVal NameRange As String) As DataTable

        Dim xlsFile As New FlexCel.XlsAdapter.XlsFile(True)
        xlsFile.Open(Me.ExcelApp.ActiveWorkbook.FullName)

        Dim reader As New ExcelReader(xlsFile)
        Dim MappingFields = reader.GetMapFields("")

        ' Mapping fields take precedence. NameRange is only used when the workbook defines none,
        ' and with an empty NameRange the function returns Nothing.
        If MappingFields.Count > 0 Then
            Return reader.ReadMappingRanges("")
        Else
            If String.IsNullOrEmpty(NameRange) Then
                Return Nothing
            Else
                Return reader.ReadExcelRange(NameRange)
            End If
        End If


    End Function

    ''' <summary>
    ''' Builds a copy of dic where each value that IsCellRange resolves as a cell reference is
    ''' replaced by the resolved text, and other values are kept as they are. A Nothing input yields
    ''' an empty dictionary.
    ''' </summary>
    Private Function EvaluateDic(ByVal dic As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        Dim [value] As String

        If dic Is Nothing = False Then

            For Each kvpair In dic
                ' Reset before each call so that a value from the previous pair cannot leak into
                ' this one through the ByRef argument.
                [value] = String.Empty

                If (Me.IsCellRange(kvpair.Value, [value])) Then
                    res.Add(kvpair.Key, [value])
                Else
                    res.Add(kvpair.Key, kvpair.Value)
                End If


            Next kvpair
        End If
        Return res
    End Function

    Private Sub btn_Click(ByVal sender As Object) Handles btnFormulaLink.Click, mnuFormulaLink.Click, btnLogOut.Click, btnLogin.Click, btnAbout.Click, btnAnalyse.Click, btnRecalculate.Click, mnuRecalculate.Click, btnRecalculateWorksheet.Click, btnRecalculateWokbook.Click, mnuRecalculateWorksheet.Click, mnuRecalculateWokbook.Click, mnuAnalyse.Click, btsCD.Click, btsRun.Click, mnuCommand.Click, mnuAddComment.Click, btnAddComment.Click, mnuDesign.Click, btnDesign.Click, btnTag.Click, mnuCmd.Click
        ' Command-bar buttons and menu items route through their caption, just like the ribbon
        ' buttons below.
        Me.RouteCommand(DirectCast(sender, ADXCommandBarButton).Caption)
    End Sub

    Private Sub rbtLanletecHelp_OnAction(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbtLanletecHelp.OnAction
        Try
            System.Diagnostics.Process.Start("https://help.example/velvatix/onlinehelp/lanletechelp")
        Catch ex As Exception

        End Try
    End Sub


    Private Sub rbtReportDesign_OnAction(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbtReportDesign.OnAction
        ' Flips the visibility of the template designer group on each click.
        Dim bVisible As Boolean = Me.grTemplate.Visible

        If Not bVisible Then
            Me.grTemplate.Visible = True
        Else
            Me.grTemplate.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Only hides the designer group and never shows it.
    ''' </summary>
    Private Sub rbtnHideDesigner_OnAction(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbtnHideDesigner.OnAction
        Dim bVisible As Boolean = Me.grTemplate.Visible
        If bVisible Then Me.grTemplate.Visible = False
    End Sub

    Private Sub rbtn_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbtnFormulaLink.OnClick, rbtnAnalyse.OnClick, rbtnAbout.OnClick, rbtnRecalculate.OnClick, rbtnLogin.OnClick, rbtnLogOut.OnClick, rbtnRecalculateWorksheet.OnClick, rbtnRecalculateWorkbook.OnClick, btnChangeDB.OnClick, rbtRun.OnClick, rbtAddComments.OnClick, rbtDecorateTag.OnClick, rbtDefineBand.OnClick, rbtDesign.OnClick, rbtImport.OnClick, rbtSubmit.OnClick, rbtConv2Template.OnClick, rbtConvFrTemplate.OnClick, rbtComment2Val.OnClick, rbtVal2Comment.OnClick, rbtCalculationMode.OnClick, rbtTagEdit.OnClick, rbtnUserTables.OnClick, rbtnCommand.OnClick, rbtSendMail.OnClick, rbtSendSMS.OnClick, btnPreviewMappedData.OnClick
        ' Ribbon buttons route through their caption, so a caption changed at run time, as with
        ' the calculation-mode button, must still match a case in RouteCommand.
        Me.RouteCommand(DirectCast(sender, ADXRibbonButton).Caption)
    End Sub

    ''' <summary>
    ''' Runs the typed text as an upper-cased command and then clears the box, so the same text can
    ''' be entered again. Errors are both shown and logged.
    ''' </summary>
    Private Sub txtActionBox_OnChange(ByVal sender As Object, ByVal Control As AddinExpress.MSO.IRibbonControl, ByVal text As String) Handles txtActionBox.OnChange
        Try
            Dim caption = Me.txtActionBox.Text
            If Not String.IsNullOrEmpty(caption) Then
                Me.RunURLCommand(caption.ToUpper, String.Empty, String.Empty, Nothing)
            End If
            Me.txtActionBox.Text = String.Empty

        Catch ex As Exception
            Me.SendMsg(ex.Message)
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A Retry result is used as the signal to turn the analyser's table into a pivot starting at
    ''' A1. Any other result does nothing.
    ''' </summary>
    Private Sub Analyser_Closing(ByVal sender As Object,
     ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Dim form As VELSARIA.Analyser = DirectCast(sender, VELSARIA.Analyser)

        If form.DialogResult = System.Windows.Forms.DialogResult.Retry Then
            Try
                Dim range = FillRaw(form.dt, "A1")
                CreatePivot(range)
            Catch ex As Exception
                VELSARIA.ConfirmDialog.ShowError(ex)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Copies each selected cell's comment text into its value. Cells without a comment, or with an
    ''' empty one, keep their value.
    ''' </summary>
    Private Sub Comments2Value()
        Dim sells As Excel.Range
        Dim com As Excel.Comment
        For Each sells In Me.ExcelApp.Selection.Cells
            com = sells.Comment
            If Not com Is Nothing Then

                If sells.Comment.Text <> "" Then
                    sells.Value = sells.Comment.Text
                End If

            End If

        Next sells

    End Sub
    ''' <summary>
    ''' Stores selected cell contents as hidden comments. TT_VELSARIA values and formulas replace
    ''' any existing comment, while other values are only added where no comment exists.
    ''' </summary>
    Private Sub Value2Comments()
        Dim sells As Excel.Range
        For Each sells In Me.ExcelApp.Selection.Cells
            ' The value check comes first, so a TT_VELSARIA_EB value is stored even when the cell
            ' also holds a formula.
            If sells.Value IsNot Nothing AndAlso (sells.Value).ToString.MatchesRegExp("TT_VELSARIA_EB", True) Then
                ' For TT_VELSARIA cells an existing comment is replaced. The last branch only adds
                ' a comment where there is none.
                If sells.Comment IsNot Nothing Then
                    sells.Comment.Delete()
                End If

                sells.AddComment((sells.Value).ToString)
                ' Hidden so that the stored text does not cover the sheet.
                sells.Comment.Visible = False

            ElseIf (sells.HasFormula AndAlso (sells.Formula).ToString.StartsWith("=TT_VELSARIA")) Then

                If sells.Comment IsNot Nothing Then
                    sells.Comment.Delete()
                End If
                ' The formula text is stored, not its result, so Comments2Value can later write it
                ' back as a formula.
                sells.AddComment((sells.Formula).ToString)
                sells.Comment.Visible = False

            ElseIf sells.Value IsNot Nothing AndAlso sells.Comment Is Nothing Then
                sells.AddComment((sells.Value).ToString)
                sells.Comment.Visible = False
            End If

        Next

    End Sub

    ''' <summary>
    ''' Shows the configuration sheet if there is one. Otherwise it creates it as the first sheet of
    ''' the workbook.
    ''' </summary>
    Private Sub Convert2Template()
        Dim s = Me.GetConfigSheet
        If s Is Nothing Then
            Dim lastSht = DirectCast(Me.ExcelApp.ActiveWorkbook.Worksheets(1), Excel.Worksheet)
            ' The first positional argument of Add is Before, so the new sheet is inserted ahead
            ' of sheet 1 and becomes the new Worksheets(1), which is why the line below fetches
            ' index 1 again.
            Me.ExcelApp.ActiveWorkbook.Worksheets.Add(lastSht)

            lastSht = DirectCast(Me.ExcelApp.ActiveWorkbook.Worksheets(1), Excel.Worksheet)
            lastSht.Name = "<#Config>"

        Else

            ' An existing config sheet may have been hidden, so it is made visible instead of
            ' creating a duplicate.
            s.Visible = True
        End If

    End Sub
#End Region

End Class
