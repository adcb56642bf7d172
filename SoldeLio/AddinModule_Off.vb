' Provides the add-in's commands for TT_VELSARIA definitions in the active Excel workbook. It
' qualifies custom function calls with the SoldeLio.Functions prefix and stamps tag text into
' selected cells. It also edits cell comments and links, runs user-defined commands and
' recalculates a range, sheet or book. The opener methods build a TT_VELSARIA from the active
' cell's formula, comment or value, attach IsCellRange as its _IsCellAddress, set GetNames on form
' F, and show it. ExtractListReport, CreateFormula and CreateFormulaInComment take a TT_VELSARIA
' passed as Object and write back to the cell named by its MyCellAddress. They do nothing if the
' object is of another type. CurrentSheet is set to the active sheet name each time an opener or
' the comment editor runs.
Imports System.Data
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Imports AddinExpress.MSO
Imports Microsoft.Office.Core

Imports velvatix
Imports velvatix.Helper
Imports velvatix.BO
Imports velvatix.UI
Imports VELSARIA
Imports velvatix.Helper.Context

Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
#Region "CUSTOM FUNCTIONS: for worksheet"

#End Region


#Region "CUSTOM FUNCTIONS: for ribbon button enable/disable code"

#End Region

#Region "VELSARIA Commands"

    ''' <summary>
    ''' Delete_TT_VELSARIA_EB runs first, then every worksheet has its formulas rewritten in place.
    ''' MatchCase is False, so "=slookup" matches as well as "=Slookup". Rerunning is harmless
    ''' because already qualified text no longer contains the search string. For example
    ''' "=Slookup(A1)" becomes "=SoldeLio.Functions.Slookup(A1)" once, and the second pass finds no
    ''' "=Slookup" in it.
    ''' </summary>
    Private Sub ConvertFromTemplate()
        Delete_TT_VELSARIA_EB()
        For Each wks As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
            wks.Cells.Replace("=SoldeLio.Functions.TT_VELSARIA_EB", "=SoldeLio.Functions.TT_VELSARIA_EB", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False, Missing.Value)
            ' With xlPart, only text where "=" sits directly before TT_VELSARIA_EB is qualified. Calls
            ' already written as SoldeLio.Functions.TT_VELSARIA_EB do not contain "=TT_VELSARIA_EB", so they
            ' are left alone. Calls nested after an operator are not touched.
            wks.Cells.Replace("=TT_VELSARIA_EB", "=SoldeLio.Functions.TT_VELSARIA_EB", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False, Missing.Value)
            wks.Cells.Replace("=Slookup", "=SoldeLio.Functions.Slookup", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False, Missing.Value)
            wks.Cells.Replace("=SPeriod", "=SoldeLio.Functions.SPeriod", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False, Missing.Value)
        Next
    End Sub

    ''' <summary>
    ''' Collects every tag as a template, asks the user for one, then writes it into the constant
    ''' cells of the selection.
    ''' </summary>
    Private Sub EditTag()
        Dim lstTags As New List(Of String)
        For Each tagElement As XElement In VELSARIA.ReportDesigner._velvatixTags...<tag>
            Dim strTag As String = String.Format("<#{0}{1}>", tagElement.@id, tagElement.@para)
            strTag = Regex.Replace(strTag, "(?<=\()[^\;\)]+", "*")
            lstTags.Add(strTag)
        Next
        Dim strInput As String = velvatix.UI.GetUserInput.GetInput(lstTags, velvatix.Helper.SatResourceProxy.ResStr("Please enter your tag. * replace by current value in the cell"), "")
        ' AndAlso means the confirmation is only shown when the user entered something. A
        ' cancelled or empty input ends the method with no change.
        If Not String.IsNullOrEmpty(strInput) AndAlso ConfirmDialog.Confirm("You can not undo this action. Process anyway?") = Windows.Forms.DialogResult.OK Then
            For Each r As Excel.Range In ExcelApp.Selection
                ' Cells holding formulas are never touched. In a filled constant cell, every "*"
                ' in the input takes the cell's current text, so "<#X(*;b)>" over a cell holding
                ' "A100" becomes "<#X(A100;b)>". An empty cell receives the input unchanged,
                ' including its "*".
                If Not r.HasFormula AndAlso Not r.Value Is Nothing Then
                    r.Value = Replace(strInput, "*", r.Value.ToString())
                ElseIf Not r.HasFormula Then
                    r.Value = strInput
                End If
            Next
        End If
    End Sub

    Private Sub SendMsg(ByVal str As String)
        ExcelApp.StatusBar = str
    End Sub
    ''' <summary>
    ''' Opens form F for a user table definition held as XML, either in a cell value of the form
    ''' USER TABLE(&lt;QD ...&gt;) or in a comment that contains "&lt;QD ".
    ''' </summary>
    Private Sub OpenXLBUI_FromXMLUserTable()
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        Dim TargetCell As Excel.Range = ExcelApp.ActiveCell
        CurrentSheet = ExcelApp.ActiveSheet.Name
        If Not TargetCell Is Nothing Then
            If Not (TargetCell.Value Is Nothing) AndAlso TargetCell.Value.ToString.StartsWith("USER TABLE(<QD", StringComparison.OrdinalIgnoreCase) Then
                Dim str As String = TargetCell.Value.ToString
                Dim str1 As String
                ' Strips the leading "USER TABLE(" (case ignored) and one trailing ")". For
                ' example "USER TABLE(<QD a='1'/>)" leaves "<QD a='1'/>".
                str1 = Regex.Replace(str, "^USER TABLE\(|\)$", String.Empty, RegexOptions.IgnoreCase)
                ' "<#" and "<<" are not valid XML markup, so they are escaped to entities first
                ' and XElement.Parse reads them as text. A string that is still malformed makes
                ' Parse throw, and this method does not catch it.
                str1 = Regex.Replace(str1, "<#", "&lt;#")
                str1 = Regex.Replace(str1, "<<", "&lt;&lt;")
                Dim xel As XElement = XElement.Parse(str1)
                ' The address is taken in absolute A1 form, such as "$B$3", together with the
                ' sheet name, so the definition can later locate its own cell.
                Dim tt_velsaria As New TT_VELSARIA(xel, TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            ElseIf Not (TargetCell.Comment Is Nothing) AndAlso TargetCell.Comment.Text().Contains("<QD ") Then
                Dim str As String = Regex.Replace(TargetCell.Comment.Text(), "<#", "&lt;#")
                str = Regex.Replace(str, "<<", "&lt;&lt;")
                Dim xel As XElement = XElement.Parse(str)
                Dim tt_velsaria As New TT_VELSARIA(xel, TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            Else
                ' Any cell that matches neither source still opens F, with an empty definition
                ' bound to this address.
                Dim tt_velsaria As New TT_VELSARIA(String.Empty, TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            End If
            ' In every branch above, F hides its create-tag, create-formula and comment buttons
            ' and shows only the user-defined output button. Select then brings the form forward.
            F.btnCreateTag.Visible = False
            F.btnCreateFormula.Visible = False
            F.btnComment.Visible = False
            F.btnUDOutput.Visible = True
            F.Select()
        End If
    End Sub

    Private Sub OpenXLBUI_ForTT_VELSARIA_EB()
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        Dim TargetCell As Excel.Range = ExcelApp.ActiveCell
        CurrentSheet = ExcelApp.ActiveSheet.Name
        If Not TargetCell Is Nothing Then
            ' Sources are tried in a fixed order: the formula, then the comment, then a
            ' "<#TT_VELSARIA_EB" value, then a USER TABLE(" value. Any other cell opens an empty
            ' definition for this address.
            If TargetCell.FormulaLocal().ToString.Contains("TT_VELSARIA_EB") Then
                Dim tt_velsaria As New TT_VELSARIA(TargetCell.FormulaLocal().ToString(), TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            ElseIf Not (TargetCell.Comment Is Nothing) AndAlso TargetCell.Comment.Text().Contains("TT_VELSARIA_EB") Then
                Dim tt_velsaria As New TT_VELSARIA(TargetCell.Comment.Text(), TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            ElseIf Not (TargetCell.Value Is Nothing) AndAlso TargetCell.Value.ToString.Contains("<#TT_VELSARIA_EB") Then
                Dim tt_velsaria As New TT_VELSARIA(TargetCell.Value.ToString(), TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            ElseIf Not (TargetCell.Value Is Nothing) AndAlso TargetCell.Value.ToString.StartsWith("USER TABLE(""", StringComparison.OrdinalIgnoreCase) Then
                Dim str1 As String = TargetCell.Value.ToString
                ' Turns the user table call into a tag the TT_VELSARIA constructor accepts. For example
                ' USER TABLE("x";"y") becomes <#TT_VELSARIA_EB("x";"y")>. The prefix is matched without
                ' regard to case.
                Dim str3 As String = String.Format("<#TT_VELSARIA_EB{0}>", Regex.Replace(str1, "^USER TABLE", String.Empty, RegexOptions.IgnoreCase))
                Dim tt_velsaria As New TT_VELSARIA(str3, TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            Else
                Dim tt_velsaria As New TT_VELSARIA(String.Empty, TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria

                F._ExcelNames = AddressOf GetNames
                F.ShowFormula(tt)
            End If
            ' Only btnUDOutput is set here. The other buttons keep whatever visibility F already
            ' has.
            F.btnUDOutput.Visible = False
            F.Select()
        End If

    End Sub
    ''' <summary>
    ''' Logs an activity event, then opens the Analyser for a definition found in the active cell's
    ''' formula or comment. Cells whose definition is only in their value are not analysed.
    ''' </summary>
    Private Sub Analyse_TT_VELSARIA()
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        Dim strBE As String = CurrentBECode()

        Dim TargetCell As Excel.Range = ExcelApp.ActiveCell
        CurrentSheet = ExcelApp.ActiveSheet.Name
        If Not TargetCell Is Nothing Then
            If TargetCell.FormulaLocal().ToString.Contains("TT_VELSARIA_EB") Then
                ' The log records the Formula text, while the definition itself is built from
                ' FormulaLocal.
                velvatix.BO.PS.UTR.WriteActivityEvent(CurrentUserCode, String.Concat("Run Excel Analyse:", TargetCell.Formula.ToString), "", "")
                Dim tt_velsaria As New TT_VELSARIA(TargetCell.FormulaLocal().ToString(), TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria
                ' Show is modeless, so the method returns while the Analyser is still open.
                ' Analyser_Closing runs when the form closes.
                Dim frm As Analyser = Analyser.GetAnalyser(tt, True)
                AddHandler frm.FormClosing, AddressOf Analyser_Closing
                frm.Show()
            ElseIf Not (TargetCell.Comment Is Nothing) AndAlso TargetCell.Comment.Text().Contains("TT_VELSARIA_EB") Then
                velvatix.BO.PS.UTR.WriteActivityEvent(CurrentUserCode, String.Concat("Run Excel Analyse:", TargetCell.Comment.Text), "", "")
                Dim tt_velsaria As New TT_VELSARIA(TargetCell.Comment.Text(), TargetCell.Address(, , Excel.XlReferenceStyle.xlA1), TargetCell.Worksheet.Name)
                tt_velsaria._IsCellAddress = AddressOf IsCellRange
                Dim tt As TT_VELSARIA = tt_velsaria
                Dim frm As Analyser = Analyser.GetAnalyser(tt, True)
                AddHandler frm.FormClosing, AddressOf Analyser_Closing
                frm.Show()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Opens CommentEditor with the active cell's comment and value. On OK, the result is applied
    ''' to every cell in the selection, not only the active cell.
    ''' </summary>
    Private Sub OpenCommentEditor()
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        Dim TargetCell As Excel.Range = ExcelApp.ActiveCell
        CurrentSheet = ExcelApp.ActiveSheet.Name
        If Not TargetCell Is Nothing Then
            Dim strComment As String = String.Empty
            Dim strValue As String = String.Empty
            If Not (TargetCell.Comment Is Nothing) AndAlso Not (TargetCell.Comment.Text Is Nothing) Then
                strComment = TargetCell.Comment.Text
            End If
            strValue = StrUtilities.DNz(TargetCell.Value, String.Empty)
            ' The Using block disposes the dialog once the changes have been applied or the dialog
            ' has been cancelled.
            Using form As New CommentEditor(strComment, strValue, TargetCell.AddressLocal)
                form._ExcelNames = AddressOf GetNames
                form.txtTargetCell.Text = TargetCell.AddressLocal
                If form.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    For Each r As Excel.Range In ExcelApp.Selection
                        ' Excel's AddComment raises an error on a cell that already has a comment,
                        ' so any existing comment is deleted before the new hidden one is added.
                        If Not r.Comment Is Nothing Then
                            r.Comment.Delete()
                        End If
                        r.AddComment()
                        r.Comment.Visible = False
                        r.Comment.Text(form._comment)

                        ' A link is written only to cells without an existing hyperlink. The cell
                        ' value becomes the link text, and a hyperlink is anchored on the cell.
                        ' Cells that already have hyperlinks keep their value and link.
                        If r.Hyperlinks Is Nothing OrElse r.Hyperlinks.Count = 0 Then
                            Dim str As String = form._link
                            If Not String.IsNullOrEmpty(str) Then
                                r.Value = form._link
                                r.Hyperlinks.Delete()
                                r.Hyperlinks.Add(r, "")
                            End If
                        End If
                    Next
                End If
            End Using
        End If
    End Sub
    Private Sub RunCommand()
        ' Only commands registered for the object type "velvatix.BO.SoldeLio.Excel" that CanExecute are offered.
        Dim pCMD As List(Of velvatix.BO.CMDInfo) = (From c In velvatix.BO.CMDInfoList.GetCMDInfoListByObjType("velvatix.BO.SoldeLio.Excel") Where c.CanExecute).ToList
        ' An empty selection result, such as a cancel, skips the run. The parameters and data list
        ' below are still built.
        Dim str As String = velvatix.UI.ValueSelector.SelectValue(pCMD, velvatix.Helper.SatResourceProxy.ResStr("Select a Lanletec User Defined Command"), "", Nothing, "")
        Dim dicParameters As New Dictionary(Of String, String)
        ' ActiveBook and ActiveSheet are passed only when a workbook is open. Otherwise the
        ' command gets an empty dictionary.
        If Not ExcelApp.ActiveWorkbook Is Nothing Then
            dicParameters.Add("ActiveBook", ExcelApp.ActiveWorkbook.Name)
            dicParameters.Add("ActiveSheet", CType(ExcelApp.ActiveSheet, Excel.Worksheet).Name)
        End If
        Dim lstData As New List(Of DataTable)
        ' The command always receives a list holding one empty table named "dummy".
        lstData.Add(New DataTable("dummy"))
        If Not String.IsNullOrEmpty(str) Then
            RunTemplateBaseCommand(velvatix.BO.CMDInfoList.GetCMDInfo(str, String.Empty), lstData, dicParameters)
        End If
    End Sub
    Private Sub RecalculateRange()
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        ' Runs only when the selection is a cell range, not a shape or chart. Setting StatusBar to
        ' False hands the status bar back to Excel.
        If Not (ExcelApp.Selection Is Nothing) AndAlso TypeOf (ExcelApp.Selection) Is Excel.Range Then
            ExcelApp.StatusBar = String.Format("Calculating selected range, please wait ...")
            ExcelApp.Cursor = Excel.XlMousePointer.xlWait
            ExcelApp.Selection.Calculate()
            ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
            ExcelApp.StatusBar = False
        End If
    End Sub

    Private Sub RecalculateSheet()
        If Not ExcelApp.ActiveSheet Is Nothing Then
            ExcelApp.Cursor = Excel.XlMousePointer.xlWait
            ' Turning EnableCalculation off and back on makes Excel recalculate the whole sheet.
            ' Calculate then runs on top of that.
            ExcelApp.ActiveSheet.EnableCalculation = False
            ExcelApp.ActiveSheet.EnableCalculation = True
            ExcelApp.ActiveSheet.Calculate()
            ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
        End If
    End Sub

    Private Sub RecalculateBook()
        If Not ExcelApp.ActiveWorkbook Is Nothing Then
            ExcelApp.Cursor = Excel.XlMousePointer.xlWait
            ' The starting sheet is remembered, so it can be reactivated after each sheet has been
            ' activated in turn for the progress message.
            Dim wks0 As Excel.Worksheet = CType(ExcelApp.ActiveSheet, Excel.Worksheet)
            ' The Worksheets collection holds only worksheets, so chart sheets are skipped.
            For Each wks As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
                ExcelApp.StatusBar = String.Format(velvatix.Helper.SatResourceProxy.ResStr("Calculating worksheet {0}, please wait ..."), wks.Name)
                wks.Activate()
                wks.EnableCalculation = False
                wks.EnableCalculation = True
                wks.Calculate()
            Next
            wks0.Activate()
            ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
            ConfirmDialog.Confirm(velvatix.Helper.SatResourceProxy.ResStr("Calculation workbook '{0}' complete!!!"), ExcelApp.ActiveWorkbook.Name)
            ExcelApp.StatusBar = False
            ' The completion message is written after the status bar is reset, so it stays
            ' visible.
            SendMsg(velvatix.Helper.SatResourceProxy.ResStr("Calculation workbook '{0}' complete!!!"), ExcelApp.ActiveWorkbook.Name)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Clears the old data block below the definition's cell, extracts fresh data, writes headers
    ''' into the definition row and data from the next row down, then stores the definition in the
    ''' cell's comment.
    ''' </summary>
    Private Sub ExtractListReport(ByVal pTT_VELSARIA As Object, Optional ByVal XmlFormat As Boolean = False)
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim tt_velsaria As TT_VELSARIA = CType(pTT_VELSARIA, TT_VELSARIA)
            ' The comment is written from this copy, taken before Extract runs on the original.
            Dim tt_velsaria1 As TT_VELSARIA = tt_velsaria.Clone
            ' MyCellAddress holds no sheet name, so Application.Range resolves it on the active
            ' sheet. That sheet must be the one the definition was built on.
            Dim TargetCell As Excel.Range = ExcelApp.Range(tt_velsaria.MyCellAddress)
            Dim TopCell As Excel.Range = TargetCell.Offset(1, 0)
            Dim SelectedCells As Excel.Range
            Dim DataRange As Excel.Range
            Try
                ' The cleared block runs down from the first data cell through the contiguous
                ' filled cells, then right to the end of the contiguous columns, only where the
                ' adjacent cell is filled. ClearContents removes values but keeps formats. A
                ' failure is only logged, and extraction continues.
                SelectedCells = TopCell
                ' Example: with the definition at B3, TopCell is B4. If B5 is filled, the block
                ' grows to B4 through the last contiguous filled cell below, say B4:B20. If C4 is
                ' also filled, it extends right from B4 to the last contiguous filled column, say
                ' B4:F20. If B5 is empty, the block starts as B4 alone.
                If ExcelApp.WorksheetFunction.CountA(TopCell.Offset(1, 0)) > 0 Then SelectedCells = ExcelApp.Range(TopCell, TopCell.End(Excel.XlDirection.xlDown))
                DataRange = SelectedCells
                If ExcelApp.WorksheetFunction.CountA(TopCell.Offset(0, 1)) > 0 Then DataRange = ExcelApp.Range(SelectedCells, SelectedCells.End(Excel.XlDirection.xlToRight))
                DataRange.ClearContents()
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

            ExcelApp.Cursor = Excel.XlMousePointer.xlWait
            ' Screen updating stays off through the header, data and comment writes, and is turned
            ' back on at the end.
            ExcelApp.ScreenUpdating = False
            Dim tmpDT As DataTable = tt_velsaria.Extract
            Try
                Dim intColumns As Integer = tmpDT.Columns.Count
                Dim sheet As Excel.Worksheet = TargetCell.Worksheet
                ' One header cell per extracted column, starting at the definition cell. Only
                ' empty cells get the translated column name, so headers the user typed are kept.
                For i As Integer = 0 To intColumns - 1
                    If sheet.Cells(TargetCell.Row, TargetCell.Column + i).Value Is Nothing Then
                        sheet.Cells(TargetCell.Row, TargetCell.Column + i).Value = velvatix.Helper.SatResourceProxy.ResStr(tmpDT.Columns(i).ColumnName)
                    End If
                Next
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
            ' The data is written starting at TopCell, one row below the headers.
            Functions.FillDataTable(tmpDT, TopCell.Worksheet, TopCell.AddressLocal(, , Excel.XlReferenceStyle.xlA1), True)
            SendMsg("Extracted '{0}' rows", tmpDT.Rows.Count)


            If TargetCell.Comment IsNot Nothing Then
                TargetCell.Comment.Delete()
            End If
            TargetCell.AddComment()
            TargetCell.Comment.Visible = False
            ' XmlFormat selects whether the comment holds the XML form or the formula form of the
            ' definition.
            If XmlFormat Then
                TargetCell.Comment.Text(tt_velsaria1.CreateQDXML)
            Else
                TargetCell.Comment.Text(tt_velsaria1.CreateFormular)
            End If
            ExcelApp.ScreenUpdating = True
            TargetCell.Worksheet.Activate()
            ExcelApp.Cursor = Excel.XlMousePointer.xlDefault
        End If
    End Sub

    ''' <summary>
    ''' Writes the definition's generated formula into its cell in local syntax, logs the formula
    ''' text, then activates and selects that cell.
    ''' </summary>
    Private Sub CreateFormula(ByVal pTT_VELSARIA As Object)
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim tt_velsaria As TT_VELSARIA = CType(pTT_VELSARIA, TT_VELSARIA)

            Dim TargetCell As Excel.Range = ExcelApp.Range(tt_velsaria.MyCellAddress)
            Dim str As String = tt_velsaria.CreateFormular
            velvatix.BO.PS.UTR.WriteActivityEvent(CurrentUserCode, String.Concat("Create Formula:", str), "", "")
            Try
                If Not (TargetCell.Comment Is Nothing) AndAlso TargetCell.Comment.Text().Contains("TT_VELSARIA_EB") Then
                    ' Only a leading "=TT_VELSARIA_EB" is qualified, and only when the cell comment
                    ' already holds a TT_VELSARIA_EB definition. Otherwise the formula is written
                    ' exactly as generated.
                    Dim str1 As String = Regex.Replace(str, "^\=TT_VELSARIA_EB", "=SoldeLio.Functions.TT_VELSARIA_EB")
                    TargetCell.FormulaLocal = str1
                Else
                    TargetCell.FormulaLocal = str
                End If
                TargetCell.Worksheet.Activate()
                TargetCell.Select()
            Catch ex As Exception
                TargetCell.Value = "'" & str
                ConfirmDialog.Confirm("Formula has syntax error. If variable seperator is ';', you need to set it in StartUpSettings file in My documents\Lanletec\ folder")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces any comment on the definition's cell with a hidden one holding CreateComment's text
    ''' and logs that text. The sheet is activated, but unlike CreateFormula the cell is not
    ''' selected.
    ''' </summary>
    Private Sub CreateFormulaInComment(ByVal pTT_VELSARIA As Object)
        If ExcelApp.ActiveWorkbook Is Nothing Then Exit Sub
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim tt_velsaria As TT_VELSARIA = CType(pTT_VELSARIA, TT_VELSARIA)

            Dim TargetCell As Excel.Range = ExcelApp.Range(tt_velsaria.MyCellAddress)
            Dim strComment As String = tt_velsaria.CreateComment()
            velvatix.BO.PS.UTR.WriteActivityEvent(CurrentUserCode, String.Concat("Create comment:", strComment), "", "")
            If TargetCell.Comment IsNot Nothing Then
                TargetCell.Comment.Delete()
            End If
            TargetCell.AddComment()
            TargetCell.Comment.Visible = False
            TargetCell.Comment.Text(strComment)
            TargetCell.Worksheet.Activate()
        End If

    End Sub

End Class
