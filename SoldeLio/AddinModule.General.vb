Imports System
Imports System.Windows.Forms

Imports System.Text.RegularExpressions

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Imports System.Collections.Generic
Imports System.Linq

Imports AddinExpress.MSO

Imports MSO = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports PBO = velvatix.BO
Imports velvatix.Helper

Partial Public Class AddinModule
    Inherits ADXAddinModule


    ''' <summary>
    ''' Returns each workbook name whose text matches the pattern, mapped to its RefersTo with every
    ''' "=" and "$" removed. For example, "=Sheet1!$A$1:$B$3" becomes "Sheet1!A1:B3".
    ''' </summary>
    Public Function GetNameInfos(ByVal pRegex As String) As Dictionary(Of String, String)
        Dim lst As New Dictionary(Of String, String)
        For Each Nm As Excel.Name In ExcelApp.Names
            If Nm.Name.ToString.MatchesRegExp(pRegex, True) Then
                lst.Add(Nm.Name.ToString, Regex.Replace(Nm.RefersTo.ToString, "\=|\$", String.Empty))
            End If
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Adds a sheet to the active workbook, writes the table there starting at FillAddress, and
    ''' returns the block it spans.
    ''' </summary>
    Private Function FillRaw(ByVal dt As DataTable, Optional FillAddress As String = "A1") As Excel.Range
        Dim Rng As Excel.Range
        Dim sh As Excel.Worksheet = ExcelApp.ActiveWorkbook.Sheets.Add

        Dim rngH As Excel.Range = sh.Range(FillAddress)
        Try
            dt.TableName = "PivotRaw"
            FillDataTable(dt, sh, FillAddress, True)

            Dim r As Int32 = dt.Rows.Count
            Dim c As Int32 = dt.Columns.Count
            ' The block spans r+1 rows by c columns from the start cell. This is one row more than
            ' the data, so a header line fits. For 10 rows and 3 columns at A1, it is A1:C11.
            Rng = sh.Range(sh.Cells(rngH.Row, rngH.Column), sh.Cells(rngH.Row + r, rngH.Column + c - 1))
        Catch ex As Exception
            ' On failure the added sheet is removed and the error is passed on.
            ExcelApp.DisplayAlerts = False
            sh.Delete()
            ExcelApp.DisplayAlerts = True
            Throw
        End Try

        Return Rng
    End Function

    Private Sub CreatePivot(ByVal r As Excel.Range)
        Try
            Dim pc As Excel.PivotCache
            Dim wb As Excel.Workbook = ExcelApp.ActiveWorkbook
            ' The source is passed as "Sheet!address" text. Any error in building the cache or the
            ' wizard is shown to the user.
            pc = wb.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, r.Worksheet.Name & "!" & r.Address)

            ' Opens the PivotTable wizard on the new pivot table, so the user lays out its fields.
            pc.CreatePivotTable("").PivotTableWizard()

        Catch ex As Exception
            VELSARIA.ConfirmDialog.ShowError(ex)
        End Try

    End Sub

    Public Sub LanletecCmd(ByVal CmdArg As String)
        Try
            If CmdArg IsNot Nothing AndAlso CmdArg.MatchesRegExp("^lanletec://", True) Then
                Dim Arg As String

                Dim Uri As New Uri(CmdArg)
                ' Uri.Host is lower-cased; the command keeps its case, since captions route it (action.X).
                Dim Cmd As String = Regex.Match(CmdArg, "(?<=^lanletec://)[^/?#]+", RegexOptions.IgnoreCase).Value
                Arg = Regex.Replace(Uri.Query, "^\?[^\=]*\=|\&$", String.Empty)

                ' Arguments beginning with this prefix are kept as they are and not URL-decoded.
                If Not Arg.StartsWith("H4sIA") Then
                    Arg = System.Web.HttpUtility.UrlDecode(Arg)
                End If

                ' A submitvalue host ends the call after UpdateServerXls. The submit and refresh
                ' hosts go on to the command handling below.
                If Uri.Host.Equals("submitvalue", StringComparison.OrdinalIgnoreCase) Then
                    Dim dicData As Dictionary(Of String, String) = Arg.SplitToParaDic(True)
                    UpdateServerXls(dicData)
                    Exit Sub
                ElseIf Uri.Host.Equals("submit", StringComparison.OrdinalIgnoreCase) Then
                    ' When a submit argument holds another "?", the text before the first "?", "="
                    ' or "&" becomes the command, and the text after the last "?" becomes the
                    ' arguments. For example, "save?a=1" gives Cmd "save" and Arg "a=1".
                    If Arg.Contains("?") Then
                        Cmd = Regex.Match(Arg, "^[^\?\=\&]+").Value
                        Arg = Regex.Match(Arg, "[^\?]+$").Value
                    End If
                    Dim dicData As Dictionary(Of String, String) = Arg.SplitToParaDic(True)
                    SubmitServerXls(dicData)
                ElseIf Uri.Host.Equals("refresh", StringComparison.OrdinalIgnoreCase) Then
                    ExcelApp.CalculateFull()
                End If

                '生成参数字典
                Dim ArgDic As Dictionary(Of String, String) = Arg.SplitToParaDic(True)
                ' The argument dictionary passes through EvaluateDic before any branch reads from
                ' it.
                ArgDic = EvaluateDic(ArgDic)

                Dim dtA As DataTable = Nothing
                Try
                    ' For "action.X", X is routed with its case kept, and dtA stays Nothing.
                    If Cmd.MatchesRegExp("^action\.[A-z]+$", True) Then
                        RouteCommand(Regex.Replace(Cmd, "^action\.", String.Empty, RegexOptions.IgnoreCase), Nothing)
                    ElseIf Cmd.MatchesRegExp("^ji$|^arji$", True) Then
                        ' These commands read the dictionary's empty-string entry. If it is
                        ' absent, Item throws, the error is shown, and RunURLCommand is not
                        ' reached.
                        dtA = RunFlexcelReportToDataTable(ArgDic.Item(""))
                    ElseIf Cmd.MatchesRegExp("^mi$", True) Then
                        dtA = RunFlexcelReportToDataTable(ArgDic.Item(""))
                    ElseIf Cmd.MatchesRegExp("^epi$", True) Then
                        ' A range argument takes priority over a file argument. With neither, the
                        ' empty-string entry is used.
                        If ArgDic.ContainsKey("range") Then
                            dtA = RunFlexcelReportToDataTable(ArgDic.Item("range"))
                        ElseIf ArgDic.ContainsKey("file") Then
                            'Input file, i.e. the first argument, 
                            Using dlg As New velvatix.UI.AskDataSource
                                If dlg.ShowDialog() = DialogResult.OK Then
                                    If Not String.IsNullOrEmpty(dlg._fileName) Then
                                        Dim RealFile As String = dlg._fileName
                                        ExcelApp.Cursor = Excel.XlMousePointer.xlWait
                                        ' Excel files are read through ExcelReader. Any other file
                                        ' is read as XML: its schema is loaded first, then every
                                        ' column is mapped to an attribute so ReadXml takes values
                                        ' from attributes.
                                        If RealFile.MatchesRegExp("xls$|xlsx$", True) Then
                                            Dim er As New PBO.ExcelReader(RealFile)
                                            SendMsg(ResStr("ImportingFromFile"))
                                            dtA = er.ReadMappingRanges("")
                                        Else
                                            dtA = New DataTable(ArgDic.Item(""))
                                            dtA.ReadXmlSchema(RealFile)
                                            For Each dc As DataColumn In dtA.Columns
                                                dc.ColumnMapping = MappingType.Attribute
                                            Next
                                            dtA.ReadXml(RealFile)
                                        End If
                                    ElseIf dlg._dt IsNot Nothing Then
                                        SendMsg(ResStr("ImportingFromClipboard"))
                                        dtA = dlg._dt
                                    End If
                                End If
                            End Using
                        Else
                            dtA = RunFlexcelReportToDataTable(ArgDic.Item(""))
                        End If
                    ElseIf Cmd.MatchesRegExp("^import$|^transferin$", True) Then
                        ' Takes the same three-way choice as the epi branch: range, then file
                        ' through the dialog, then the empty-string entry.
                        If ArgDic.ContainsKey("range") Then
                            dtA = RunFlexcelReportToDataTable(ArgDic.Item("range"))
                        ElseIf ArgDic.ContainsKey("file") Then
                            'Input file, i.e. the first argument, 
                            Using dlg As New velvatix.UI.AskDataSource
                                If dlg.ShowDialog() = DialogResult.OK Then
                                    If Not String.IsNullOrEmpty(dlg._fileName) Then
                                        Dim RealFile As String = dlg._fileName
                                        ExcelApp.Cursor = Excel.XlMousePointer.xlWait
                                        If RealFile.MatchesRegExp("xls$|xlsx$", True) Then
                                            Dim er As New PBO.ExcelReader(RealFile)
                                            SendMsg(ResStr("ImportingFromFile"))
                                            dtA = er.ReadMappingRanges("")
                                        Else
                                            dtA = New DataTable(ArgDic.Item(""))
                                            dtA.ReadXmlSchema(RealFile)
                                            For Each dc As DataColumn In dtA.Columns
                                                dc.ColumnMapping = MappingType.Attribute
                                            Next
                                            dtA.ReadXml(RealFile)
                                        End If
                                    ElseIf dlg._dt IsNot Nothing Then
                                        SendMsg(ResStr("ImportingFromClipboard"))
                                        dtA = dlg._dt
                                    End If
                                End If
                            End Using
                        Else
                            dtA = RunFlexcelReportToDataTable(ArgDic.Item(""))
                        End If
                    ElseIf Cmd.MatchesRegExp("^runcmd$", True) Then
                        ' runcmd builds a table only when a range is given. The table is named
                        ' after that range.
                        If ArgDic.ContainsKey("range") Then
                            '运行命令, 生成一个DataTable, 直接提交Cmd
                            dtA = RunFlexcelReportToDataTable(ArgDic.Item("range"))
                            dtA.TableName = ArgDic.Item("range")
                        End If
                    End If
                Catch ex As Exception
                    VELSARIA.ConfirmDialog.ShowError(ex)
                    Exit Sub
                Finally
                    ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
                End Try

                ' RunURLCommand receives the raw argument text, not the evaluated dictionary,
                ' together with a table that may be Nothing.
                RunURLCommand(Cmd, Arg, String.Empty, dtA)
            End If
        Catch ex As Exception
            ' Errors outside the data step are logged and echoed on the status bar instead of
            ' being shown in a dialog.
            TextLogger.Log(ex)
            ExcelApp.StatusBar = ex.Message
        End Try
    End Sub
    '2010.7.26, Add, for HRM
    Public Function Lookup(ByVal LookupCode As String, ByVal OldValue As String) As String
        Dim s As String
        Try
            s = velvatix.UI.ValueSelector.SelectValue(LookupCode, ResStr("Please select a value"), OldValue, Nothing, "")
            Return s
        Catch ex As Exception
            velvatix.UI.UIParts.ConfirmDialog.ShowError(ex)
        End Try
        Return OldValue
    End Function
    ''' <summary>
    ''' Multi-value counterpart of Lookup, with the same fallback to OldValue on error.
    ''' </summary>
    Public Function LookupSet(ByVal LookupCode As String, ByVal OldValue As String) As String
        Dim s As String
        Try
            s = velvatix.UI.MultiValueSelector.SelectValues(LookupCode, ResStr("Please select a value"), OldValue, Nothing, "")
            Return s
        Catch ex As Exception
            velvatix.UI.UIParts.ConfirmDialog.ShowError(ex)
        End Try
        Return OldValue
    End Function

    ''' <summary>
    ''' Fills the area below DefinitionCell with rows extracted from the definition stored in that
    ''' cell's comment.
    ''' </summary>
    Public Sub List(ByVal DefinitionCell As String)
        Dim dtV As DataTable
        Dim Cel As Excel.Range
        Dim CS As String
        Dim velsariaA As VELSARIA.TT_VELSARIA
        Try
            ExcelApp.Cursor = Excel.XlMousePointer.xlWait

            Cel = ExcelApp.Range(DefinitionCell, Missing.Value)

            If Not Cel.Comment Is Nothing AndAlso Not Cel.Comment.Text Is Nothing Then
                CS = Cel.Comment.Text
                ' Only cell comments starting with TT_VELSARIA, with or without a leading "=", are
                ' treated as list definitions; other cells are left unchanged.
                If CS.MatchesRegExp("^\=TT_VELSARIA|^TT_VELSARIA", True) Then
                    velsariaA = New VELSARIA.TT_VELSARIA(CS, DefinitionCell, Cel.Worksheet.Name)
                    ' Gives the definition object IsCellRange as the callback it uses to test cell
                    ' addresses.
                    velsariaA._IsCellAddress = AddressOf IsCellRange
                    '依据定义生成dataTable
                    Dim offset As Excel.Range = Cel.Offset(1, 0)
                    Dim k As Excel.Range

                    ' The block cleared starts one row below the definition. It extends right to
                    ' the end of the filled run, then down, only where the adjacent cell is filled,
                    ' so rows left from a longer earlier list go before refilling.
                    k = offset
                    If ExcelApp.WorksheetFunction.CountA(offset.Offset(0, 1)) > 0 Then k = ExcelApp.Range(offset, offset.End(Excel.XlDirection.xlToRight))
                    Dim k1 As Excel.Range = k
                    ' Suppose the definition is at B2 and an earlier list filled B3:D10. Then k is
                    ' B3:D3 and k1 is B3:D10, and all of it is cleared.
                    If ExcelApp.WorksheetFunction.CountA(offset.Offset(1, 0)) > 0 Then k1 = ExcelApp.Range(k, k.End(Excel.XlDirection.xlDown))
                    k1.ClearContents()
                    dtV = velsariaA.Extract()
                    ' Rows are written starting at the cell directly under the definition.
                    FillDataTable(dtV, offset.Worksheet, offset.AddressLocal, True)
                    SendMsg("Extracted '{0} rows", dtV.Rows.Count)
                End If
            End If
        Catch ex As Exception
            ' Errors only reach the message line. Because the catch swallows them, the cursor
            ' reset below still runs.
            SendMsg(ex.Message)
        End Try
        ExcelApp.Cursor = Excel.XlMousePointer.xlDefault

    End Sub
    ''' <summary>
    ''' Recalculates just the given range. A bad address is reported through SendMsg, and Finally
    ''' restores the cursor.
    ''' </summary>
    Public Sub Recal(ByVal range As String)
        Try
            ExcelApp.Cursor = Excel.XlMousePointer.xlWait
            Dim rng As Excel.Range = ExcelApp.Range(range)
            rng.Calculate()
            SendMsg("Range recalculated")
        Catch ex As Exception
            SendMsg(ex.Message)
        Finally
            ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
        End Try

    End Sub
End Class
