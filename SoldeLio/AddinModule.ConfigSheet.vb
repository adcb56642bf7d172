' Connects the add-in's actions to the active Excel workbook and its sheet named <#Config>, whose
' configuration rows are read from startRow down to the last used row. The tag writers put text
' built by a TT_VELSARIA object into the cell that object names, then log the action. The send
' routines turn the current selection into a DataTable and pass it to an SMS or mail profile that
' passes CheckRunPermission. The lookup helpers scan fixed columns of the config sheet to map user
' tables, relationships, user variables and design-time variables to their rows or values.
' GetUserTableColumms reads a user table's source text to list its columns. Every dictionary and
' list helper returns an empty collection when no config sheet exists.
Option Explicit On

Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports velvatix
Imports velvatix.Exceptions
Imports velvatix.BO
Imports velvatix.BO.SMS
Imports velvatix.BO.Mail
Imports velvatix.UI.SOPUI
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy

Imports VELSARIA.PublicProcedures
Imports VELSARIA.PublicDeclarations
Imports VELSARIA

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Create Tag"
    ''' <summary>
    ''' Writes the tag from CreateTag into the cell at MyCellAddress, logs the written value for the
    ''' current user, and activates that cell's sheet so the result is visible. Nothing happens
    ''' without an active workbook or when the argument is not a TT_VELSARIA.
    ''' </summary>
    Private Sub CreateTag(ByVal pTT_VELSARIA As Object)
        If ExcelApp.ActiveWorkbook Is Nothing Then
            Return
        End If
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim myTT_VELSARIA As TT_VELSARIA = DirectCast(pTT_VELSARIA, TT_VELSARIA)
            Dim r As Excel.Range = ExcelApp.Range(myTT_VELSARIA.MyCellAddress())
            r.Value = myTT_VELSARIA.CreateTag()
            velvatix.BO.PS.UTR.WriteActivityEvent(velvatix.Helper.Context.velvatixContext.CurrentUserCode, "Create Tag:" & r.Value)
            DirectCast(r.Worksheet, Excel._Worksheet).Activate()
        End If
    End Sub

#End Region

#Region "Send SMS/MAIL"

    Private Sub CreateUserTable_TT_VELSARIA(ByVal pTT_VELSARIA As Object)
        If ExcelApp.ActiveWorkbook Is Nothing Then
            Return
        End If
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim myTT_VELSARIA As TT_VELSARIA = DirectCast(pTT_VELSARIA, TT_VELSARIA)
            Dim r As Excel.Range = ExcelApp.Range(myTT_VELSARIA.MyCellAddress())
            ' Checks that the target is the content column of the localized config sheet. Only a
            ' confirmation message is shown, its result is ignored, and the tag is written anyway.
            If r.Worksheet.Name <> SatResourceProxy.ResStr("<#Config>") OrElse r.Column <> UserTableCol_Content Then
                ConfirmDialog.Confirm(SatResourceProxy.ResStr("User Table Tag is supposed to insert to column B of the <#Config> sheet."))
            End If
            r.Value = myTT_VELSARIA.CreateUserTableTag()
            DirectCast(r.Worksheet, Excel._Worksheet).Activate()
        End If
        ' This is logged even when the argument is not a TT_VELSARIA and nothing was written.
        velvatix.BO.PS.UTR.WriteActivityEvent(velvatix.Helper.Context.velvatixContext.CurrentUserCode, "Create User Table In Excel book:" & ExcelApp.ActiveWorkbook.Name)
    End Sub

    ''' <summary>
    ''' Same flow as CreateUserTable_TT_VELSARIA, but the cell receives the query XML wrapped as
    ''' USER TABLE(...). That prefix matches the "^User Table" test in GetUserTables and the "user
    ''' table(" lookbehind in GetUserTableColumms, so the row is later found and parsed as a user
    ''' table.
    ''' </summary>
    Private Sub CreateUserTableXML(ByVal pTT_VELSARIA As Object)
        If ExcelApp.ActiveWorkbook Is Nothing Then
            Return
        End If
        If TypeOf (pTT_VELSARIA) Is TT_VELSARIA Then
            Dim myTT_VELSARIA As TT_VELSARIA = DirectCast(pTT_VELSARIA, TT_VELSARIA)
            Dim r As Excel.Range = ExcelApp.Range(myTT_VELSARIA.MyCellAddress())
            If r.Worksheet.Name <> SatResourceProxy.ResStr("<#Config>") OrElse r.Column <> UserTableCol_Content Then
                ConfirmDialog.Confirm(SatResourceProxy.ResStr("User Table Tag is supposed to insert to column B of the <#Config> sheet."))
            End If
            r.Value = String.Format("USER TABLE({0})", myTT_VELSARIA.CreateQDXML())
            DirectCast(r.Worksheet, Excel._Worksheet).Activate()
        End If
        velvatix.BO.PS.UTR.WriteActivityEvent(velvatix.Helper.Context.velvatixContext.CurrentUserCode, "Create User Table xml In Excel book:" & ExcelApp.ActiveWorkbook.Name)
    End Sub

    ''' <summary>
    ''' Builds a table from the selection. The selection's first row supplies the column names and
    ''' every later row becomes a data row. For example, selecting B2:D5 reads headers from B2:D2,
    ''' takes column types from B3:D3, and reads rows 3 to 5. A selection that is not a Range yields
    ''' an empty table. A single row or single column is reported through BusinessRuleStop.
    ''' </summary>
    Private Function GetSelectData() As DataTable
        Dim ret As New DataTable("SelectedCells")
        Dim headers As New List(Of String)
        Dim selection As Excel.Range = TryCast(ExcelApp.Selection, Excel.Range)
        If selection IsNot Nothing Then
            Dim firstRow As Int32 = selection.Row
            Dim firstCol As Int32 = selection.Column
            Dim rowCount As Int32 = selection.Rows.Count
            Dim colCount As Int32 = selection.Columns.Count
            If rowCount > 1 AndAlso colCount > 1 Then
                Dim header As String = String.Empty
                For c As Int32 = firstCol To firstCol + colCount - 1
                    ' Cells are read through ExcelApp.Cells, so the sheet that is read is the
                    ' active one. The selection's worksheet is not used.
                    Dim headerCell As Excel.Range = ExcelApp.Cells(firstRow, c)
                    If headerCell IsNot Nothing Then
                        header = StrUtilities.DNz(headerCell.Value, String.Empty)
                        ' Blank headers and repeated headers are skipped, so each column name
                        ' appears once and the first occurrence wins.
                        If Not String.IsNullOrEmpty(header) AndAlso Not headers.Contains(header) Then
                            Dim valueCell As Excel.Range = ExcelApp.Cells(firstRow + 1, c)
                            If valueCell IsNot Nothing Then
                                Dim value As Object = valueCell.Value
                                ' The column's type comes from the first data cell under the
                                ' header. If that cell is blank, the whole column is dropped from
                                ' the table.
                                If value IsNot Nothing Then
                                    Dim newCol As New DataColumn(header, value.GetType())
                                    ' The caption holds the sheet column number as text, so the
                                    ' row loop can go back to the right cell with
                                    ' col.Caption.ToInteger(). Without it, the skipped columns
                                    ' would shift the mapping.
                                    newCol.Caption = CStr(c)
                                    ret.Columns.Add(newCol)
                                    headers.Add(header)
                                End If
                            End If
                        End If
                    End If
                Next
                Dim isEmptyRow As Boolean = True
                For r As Int32 = firstRow + 1 To firstRow + rowCount - 1
                    Dim newRow As DataRow = ret.NewRow()
                    isEmptyRow = True
                    For Each col As DataColumn In ret.Columns
                        Dim cell As Excel.Range = ExcelApp.Cells(r, col.Caption.ToInteger())
                        If cell IsNot Nothing Then
                            ' A blank cell's value is Nothing; a row is added only if some cell holds a value.
                            If cell.Value IsNot Nothing Then isEmptyRow = False
                            ' The type name is matched case-insensitively. System.Double or
                            ' System.Decimal becomes a SmartFloat parse of the cell's text, and
                            ' System.DateTime matches "date" and becomes a SmartDate parse. Other
                            ' types store the raw cell value.
                            If col.DataType.ToString().MatchesRegExp("decimal|double|numeric", True) Then
                                newRow(col) = SmartFloat.Parse(CStr(cell.Value)).Float
                            ElseIf col.DataType.ToString().MatchesRegExp("date", True) Then
                                newRow(col) = SmartDate.Parse(CStr(cell.Value)).Date
                            Else
                                newRow(col) = cell.Value
                            End If
                        End If
                    Next
                    If Not isEmptyRow Then
                        ret.Rows.Add(newRow)
                    End If
                Next
            Else
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Please select a range in the active work sheet, and press send SMS/Mail"))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends the selected rows through an SMS profile. With no permitted profile, only a message is
    ''' shown. With one profile, that profile runs directly. With several, the user picks a code,
    ''' and an empty code (nothing chosen) sends nothing.
    ''' </summary>
    Private Sub SendSMS()
        Dim SelectedData As DataTable = GetSelectData()
        If SelectedData.Rows.Count = 0 Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Selection have no data. SMS data often contains 2 columns: mobileno and body if they are not defined in SMS profile"))
        End If
        ' Only profiles for which CheckRunPermission returns true are offered, so the count below
        ' decides between no profile, the only profile, and letting the user choose.
        Dim smsProfiles As List(Of SMDInfo) = SMDInfoList.GetSMDInfoList().Where(AddressOf CheckRunPermission).ToList()
        If smsProfiles.Count = 0 Then
            SendMsg(SatResourceProxy.ResStr("No active SMS profile available"))
        ElseIf smsProfiles.Count = 1 Then
            ' Run receives the whole table. A non-empty return string is treated as an error text
            ' and shown to the user.
            Dim errMsg As String = smsProfiles(0).Run(Nothing, SelectedData)
            If Not String.IsNullOrEmpty(errMsg) Then
                ConfirmDialog.Confirm(errMsg)
            End If
        ElseIf smsProfiles.Count > 1 Then
            Dim SMS_Code As String = velvatix.UI.ValueSelector.SelectValue(smsProfiles, SatResourceProxy.ResStr("Select a SMS profile for sending"), "", Nothing, "")
            If Not String.IsNullOrEmpty(SMS_Code) Then
                ' The chosen code is matched against the permitted profiles. The first match runs
                ' once, and the loop ends whether or not an error came back.
                For Each s In smsProfiles
                    If s.Code = SMS_Code Then
                        Dim errMsg As String = s.Run(Nothing, SelectedData)
                        If String.IsNullOrEmpty(errMsg) Then
                            Exit For
                        Else
                            ConfirmDialog.Confirm(errMsg)
                            Exit For
                        End If
                    End If
                Next
            End If
       End If
    End Sub

    ''' <summary>
    ''' Mirrors SendSMS for mail profiles, except that sending goes through SendMailToList, which
    ''' runs the profile once per selected row.
    ''' </summary>
    Private Sub SendMail()
        Dim SelectedData As DataTable = GetSelectData()
        If SelectedData.Rows.Count = 0 Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Selection have no data. Mail data often contains columns: receipient, title and body if they are not defined in mail profile"))
        End If
        Dim mailProfiles As List(Of MCDInfo) = MCDInfoList.GetMCDInfoList().Where(AddressOf CheckRunPermission).ToList()
        If mailProfiles.Count = 0 Then
            SendMsg(SatResourceProxy.ResStr("No active Mail profile available"))
        ElseIf mailProfiles.Count = 1 Then
            Dim errMsg As String = SendMailToList(mailProfiles(0), SelectedData)
            If Not String.IsNullOrEmpty(errMsg) Then
                ConfirmDialog.Confirm(errMsg)
            End If
        ElseIf mailProfiles.Count > 1 Then
            Dim Mail_Code As String = velvatix.UI.ValueSelector.SelectValue(mailProfiles, SatResourceProxy.ResStr("Select a mail profile for sending"), "", Nothing, "")
            If Not String.IsNullOrEmpty(Mail_Code) Then
                For Each s In mailProfiles
                    If s.Code = Mail_Code Then
                        Dim errMsg As String = SendMailToList(s, SelectedData)
                        If String.IsNullOrEmpty(errMsg) Then
                            Exit For
                        Else
                            ConfirmDialog.Confirm(errMsg)
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the mail profile once for each row. Each call receives that row converted to a
    ''' name/value dictionary plus the full table. The error texts are joined without separators, so
    ''' an empty result means every call returned an empty string. For example, three rows with one
    ''' failure returns only that failure's text.
    ''' </summary>
    Private Function SendMailToList(ByVal mailprofile As MCDInfo, ByVal maillist As DataTable) As String
        Dim errMsg As String = String.Empty
        For Each row As DataRow In maillist.Rows
            Dim parameters As Dictionary(Of String, String) = row.DataRow2Dic(Nothing)
            errMsg &= mailprofile.Run(parameters, maillist)
        Next
        Return errMsg
    End Function
#End Region

#Region "User Table"

    ''' <summary>
    ''' Maps each user table name to its column list. The table-to-row dictionary from GetUserTables
    ''' is passed to each column lookup so the config sheet is scanned only once.
    ''' </summary>
    Private Function GetUserTablesDic() As Dictionary(Of String, List(Of String))
        Dim ret As New Dictionary(Of String, List(Of String))
        Dim tbl As Dictionary(Of String, Int32) = GetUserTables()
        For Each kvp In tbl
            ret.Add(kvp.Key, GetUserTableColumms(kvp.Key, tbl))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Scans the config rows and records each user table name with its row. A row qualifies when
    ''' its content cell is non-empty and either column 3 starts with DISTINCT( or the content
    ''' starts with "User Table", both case-insensitively. The name comes from UserTableCol_Name.
    ''' Empty names are skipped, and the first row for a repeated name wins.
    ''' </summary>
    Private Function GetUserTables() As Dictionary(Of String, Int32)
        Dim ret As New Dictionary(Of String, Int32)
        If ExcelApp.ActiveWorkbook Is Nothing Then Return ret
        Dim s As Excel.Worksheet = GetConfigSheet()
        If s Is Nothing Then Return ret
        Dim utb As String
        utb = String.Empty
        ' The last row is UsedRange.Row + Rows.Count - 1. For example, a used range starting at
        ' row 3 with 20 rows ends at row 22, so leading blank rows do not cut off the scan.
        For i As Int32 = startRow To s.UsedRange.Row + s.UsedRange.Rows.Count - 1
            utb = GetAConfigCell(i, UserTableCol_Content, s)
            If Not String.IsNullOrEmpty(utb) Then
                Dim isUniString As Boolean = False
                Dim smartExp As String = GetAConfigCell(i, 3, s)
                If smartExp.MatchesRegExp("^DISTINCT\(.+\)", True) Then
                    isUniString = True
                End If
                If isUniString OrElse utb.MatchesRegExp("^User Table", True) Then
                    Dim UserTableVar As String = GetAConfigCell(i, UserTableCol_Name, s)
                    If Not String.IsNullOrEmpty(UserTableVar) AndAlso Not ret.ContainsKey(UserTableVar) Then
                        ret.Add(UserTableVar, i)
                    End If
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 获取<#Config>中User Table类型的Group的card info
    ''' </summary>
    Private Function GetUserTableInfoList() As List(Of BO.SimpleInfo)
        Dim ret As New List(Of BO.SimpleInfo)
        Dim s As Excel.Worksheet = GetConfigSheet()
        If s Is Nothing Then Return ret
        For Each kvp In GetUserTables()
            ' The description is the raw content cell of the user table's row, read from the row
            ' number stored by GetUserTables.
            ret.Add(New BO.SimpleInfo With {._Code = kvp.Key, ._Description = GetAConfigCell(kvp.Value, UserTableCol_Content, s)})
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 获取<#Config>中一个User Table类型的Variable对应的所有columns的card info
    ''' </summary>
    Private Function GetUserTableColumnInfoList(ByVal tableName As String) As List(Of BO.SimpleInfo)
        Dim ret As New List(Of BO.SimpleInfo)
        For Each column As String In GetUserTableColumms(tableName, Nothing)
            ' Each column's code is its name, its description is the resource string for that
            ' name, and the lookup keeps the owning table.
            ret.Add(New BO.SimpleInfo With {._Code = column, ._Description = ResStr(column), ._LookUp = tableName})
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Lists the columns of one user table. utbl can be passed in to reuse an earlier scan and is
    ''' built here when omitted. An unknown table name or a missing config sheet gives an empty
    ''' list.
    ''' </summary>
    Private Function GetUserTableColumms(ByVal tablename As String, Optional utbl As Dictionary(Of String, Int32) = Nothing) As List(Of String)
        Dim ret As New List(Of String)

        If utbl Is Nothing Then
            utbl = GetUserTables()
        End If
        If Not utbl.ContainsKey(tablename) Then Return ret

        Dim s As Excel.Worksheet = GetConfigSheet()
        If s Is Nothing Then Return ret
        Dim sourceCode As String = GetAConfigCell(utbl(tablename), UserTableCol_Content, s)
        ' Keeps only the text after "user table(" up to the first closing parenthesis, matched
        ' case-insensitively. Content without that prefix leaves an empty string, which then falls
        ' through to the last branch.
        sourceCode = Regex.Match(sourceCode, "(?<=user table\()[^\)]+", RegexOptions.IgnoreCase).Value

        Dim isUniString As Boolean = False
        Dim smartExp As String = GetAConfigCell(utbl(tablename), 3, s)
        If smartExp.MatchesRegExp("^DISTINCT\(.+\)", True) Then
            isUniString = True
        End If

        ' Query XML is parsed into a QD, and the trimmed codes of its selected fields become the
        ' columns. If parsing fails, the list built so far is returned, and that list may be
        ' empty.
        If sourceCode.MatchesRegExp("^<QD", True) Then
            Try
                Dim qdxelement As XElement = XElement.Parse(sourceCode)
                Dim qd As SQLBuilder.QD = SQLBuilder.QD.NewQD(qdxelement)
                For Each f As SQLBuilder.Field In qd.Selected
                    ret.Add(f.MyCode.Trim())
                Next
            Catch ex As Exception
                'Fail to parse qd xml, just ignore
            End Try
            Return ret
        End If
        ' For source text starting with a quote followed by 0,2, each piece after "O=" up to the
        ' next comma is reduced with Leaf and trimmed to give a column.
        If sourceCode.MatchesRegExp("^\""0\,2", True) Then
            '取出类似 "0,1|O=drpodes.Prdt." SOPProdTemplate中常见的语法
            Dim ms As MatchCollection = Regex.Matches(sourceCode, "(?<=O\=)[^\,]+")
            For Each m As Match In ms
                ret.Add(m.Value.Leaf.Trim)
            Next
        Else

            ' A DISTINCT expression lists its columns inside the parentheses, separated by
            ' semicolons. For example, DISTINCT(Code; Name) gives Code and Name.
            If isUniString Then
                Dim cols As String = Regex.Match(smartExp, "(?<=\()[^\)]+").Value
                For Each col As String In cols.Split(";"c)
                    ret.Add(col.Trim)
                Next
            Else
                'get the type
                Dim lbos As System.Collections.IEnumerable = velvatix.BO.LinkSources.DetectInfoListBySourceCode(sourceCode)
                If lbos IsNot Nothing AndAlso TypeOf (lbos) Is System.Collections.IEnumerable Then
                    For Each d In lbos
                        For Each col As String In BO.BOFactory.GetPropertyList(d.GetType)
                            ret.Add(col.Trim)
                        Next
                        ' Only the first element is inspected, because all items are expected to
                        ' share one type.
                        Exit For
                    Next
                End If
            End If
        End If
        Return ret
    End Function

#End Region

#Region "Relationship relacount"

    ''' <summary>
    ''' Maps relationship names to their config rows. A row counts when column 1 contains
    ''' "Relationship" anywhere, case-insensitively, and its name is taken from column 2. Empty
    ''' names are skipped, and the first row for a repeated name wins.
    ''' </summary>
    Private Function GetRelationships() As Dictionary(Of String, Int32)
        Dim ret As New Dictionary(Of String, Int32)
        If ExcelApp.ActiveWorkbook Is Nothing Then
            Return ret
        End If
        Dim s As Excel.Worksheet = GetConfigSheet()
        If s Is Nothing Then Return ret
        Dim relVar As String
        relVar = String.Empty
        For i As Int32 = startRow To s.UsedRange.Row + s.UsedRange.Rows.Count - 1
            relVar = GetAConfigCell(i, 1, s)
            If Not String.IsNullOrEmpty(relVar) AndAlso relVar.MatchesRegExp("Relationship", True) Then
                Dim relname As String = GetAConfigCell(i, 2, s)
                If Not String.IsNullOrEmpty(relname) AndAlso Not ret.ContainsKey(relname) Then
                    ret.Add(relname, i)
                End If
            End If
        Next
        Return ret
    End Function

#End Region

#Region "RepeatButton - deleteall"


    ''' <summary>
    ''' Returns the last used row of the config sheet, but never less than startRow. It also returns
    ''' startRow when there is no config sheet.
    ''' </summary>
    Private Function Get_Last_Config_Record() As Int32
        Dim s As Excel.Worksheet = GetConfigSheet()
        If s Is Nothing Then
            Return startRow
        Else
            Dim xlast As Int32
            xlast = s.UsedRange.Row + s.UsedRange.Rows.Count - 1
            Return Math.Max(xlast, startRow)
        End If
    End Function

#End Region

#Region "Load UserVarCol"

    ''' <summary>
    ''' Maps each trimmed user variable name in UserVarCol to its row, using only the first sheet
    ''' named &lt;#Config&gt; in any letter case. Blank cells are skipped, and the first row wins
    ''' for repeated names.
    ''' </summary>
    Private Function GetUserVariables() As Dictionary(Of String, Int32)
        Dim ret As New Dictionary(Of String, Int32)
        For Each s As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
            If String.Equals(s.Name, "<#Config>", StringComparison.OrdinalIgnoreCase) Then
                Dim xlast As Int32
                Dim UserVarCell As Excel.Range
                Dim UserVar As Excel.Range
                xlast = s.UsedRange.Row + s.UsedRange.Rows.Count - 1
                For r As Int32 = startRow To xlast

                    UserVarCell = s.Cells(r, UserVarCol)
                    UserVar = s.Cells(UserVarCell.Row, UserVarCol)
                    If UserVar IsNot Nothing Then
                        If UserVar.Value IsNot Nothing Then
                            If Not ret.ContainsKey(UserVar.Value.ToString.Trim()) Then
                                ret.Add(UserVar.Value.ToString.Trim(), UserVarCell.Row)
                            End If
                        End If
                    End If
                Next
                Exit For
            End If
        Next
        Return ret
    End Function


    ''' <summary>
    ''' Pairs each user variable with the text in UserVarCol_Content on the same row. Blank content
    ''' becomes an empty description.
    ''' </summary>
    Private Function GetUserVariablesInfoList() As List(Of BO.SimpleInfo)
        Dim ret As New List(Of BO.SimpleInfo)
        For Each kvp In GetUserVariables()
            For Each s As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
                If Not String.Equals(s.Name, "<#Config>", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                ret.Add(New BO.SimpleInfo With {._Code = kvp.Key, _
                                                ._Description = StrUtilities.DNz(s.Cells(kvp.Value, UserVarCol_Content).Value, String.Empty)})
                Exit For
            Next
        Next
        Return ret
    End Function


#End Region

#Region "VELSARIA.Utilities.GetConfigSheet"

    Private Function IsConfigExists() As Boolean
        Return GetConfigSheet() IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the first sheet whose name equals &lt;#Config&gt; in any letter case, or Nothing.
    ''' Nearly every other helper in this class relies on this lookup.
    ''' </summary>
    Private Function GetConfigSheet() As Excel.Worksheet
        For Each s As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
            If s.Name.Equals("<#Config>", StringComparison.OrdinalIgnoreCase) Then
                Return s
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a cell as text, using String.Empty as the DNz fallback for a missing value. It returns
    ''' Nothing, not an empty string, when there is no config sheet. Passing s avoids searching the
    ''' sheets again in loops.
    ''' </summary>
    Private Function GetAConfigCell(ByVal row As Int32, ByVal col As Int32, Optional ByVal s As Excel.Worksheet = Nothing) As String
        If s Is Nothing Then s = GetConfigSheet()
        If s Is Nothing Then
            Return Nothing
        Else
            Return StrUtilities.DNz(s.Cells(row, col).Value, String.Empty)
        End If
    End Function

    ''' <summary>
    ''' Writes a value to a config cell. If there is no config sheet, the write is silently skipped.
    ''' </summary>
    Private Sub SetAConfigCell(ByVal row As Int32, ByVal col As Int32, ByVal Value As String, Optional ByVal s As Excel.Worksheet = Nothing)
        If s Is Nothing Then s = GetConfigSheet()
        If s Is Nothing Then Return
        s.Cells(row, col).Value = Value
    End Sub
#End Region

#Region "DefineRange, which set the Configure Sheet."

    ''' <summary>
    ''' Gives the range the workbook name pName. A new name is assigned directly. An existing name
    ''' whose value contains #REF! is deleted and reassigned. An existing name that points to
    ''' another address is replaced only after the user confirms. A name that already points to this
    ''' address is left alone.
    ''' </summary>
    Private Sub SetNameRange(ByVal _ExcelRange As Excel.Range, ByVal pName As String)
        If Not GetNames().Contains(pName) Then
            _ExcelRange.Name = pName
        Else
            Dim Inx As Nullable(Of Int32)
            Inx = Nothing
            ' Names is searched by position so the matching Name object can be inspected and
            ' deleted. The comparison is case-sensitive, unlike the sheet-name checks.
            For i As Int32 = 1 To ExcelApp.ActiveWorkbook.Names.Count
                Dim m_Name As Excel.Name = ExcelApp.ActiveWorkbook.Names.Item(i)
                If m_Name.Name = pName Then
                    Inx = i
                    Exit For
                End If
            Next
            If Inx.HasValue Then
                Dim n As Excel.Name = ExcelApp.ActiveWorkbook.Names.Item(Inx)
                If n.Value.MatchesRegExp("\#REF\!") Then
                    n.Delete()
                    _ExcelRange.Name = pName
                Else
                    If n.RefersToRange.Address <> _ExcelRange.Address Then
                        If ConfirmDialog.Confirm(SatResourceProxy.ResStr("The name range {0} already exists. Delete it and define a new one?"), pName) = Windows.Forms.DialogResult.OK Then
                            n.Delete()
                            _ExcelRange.Name = pName
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Get design time variables"

    ''' <summary>
    ''' Maps each trimmed design-time variable name from DesignTimeVarCol to the text in
    ''' DesignTimeVarCol_Content on the same row, reading only the first &lt;#Config&gt; sheet. Rows
    ''' with a blank name are skipped, and the first row wins for repeated names.
    ''' </summary>
    Private Function GetDesignTimeVariables() As Dictionary(Of String, String)
        Dim ret As New Dictionary(Of String, String)
        For Each s As Excel.Worksheet In ExcelApp.ActiveWorkbook.Worksheets
            If String.Equals(s.Name, "<#Config>", StringComparison.OrdinalIgnoreCase) Then
                Dim xlast As Int32
                Dim UserVarCell As Excel.Range
                Dim DesignVar As Excel.Range
                Dim DesignVarContent As Excel.Range
                xlast = s.UsedRange.Row + s.UsedRange.Rows.Count - 1
                For r As Int32 = startRow To xlast

                    UserVarCell = s.Cells(r, UserVarCol)
                    DesignVar = s.Cells(UserVarCell.Row, DesignTimeVarCol)
                    If DesignVar IsNot Nothing Then
                        If DesignVar.Value IsNot Nothing Then
                            DesignVarContent = s.Cells(UserVarCell.Row, DesignTimeVarCol_Content)
                            If Not ret.ContainsKey(DesignVar.Value.ToString.Trim()) Then
                                ret.Add(DesignVar.Value.ToString.Trim(), StrUtilities.DNz(DesignVarContent.Value, String.Empty))
                            End If
                        End If
                    End If
                Next
                Exit For
            End If
        Next
        Return ret
    End Function


#End Region

End Class
