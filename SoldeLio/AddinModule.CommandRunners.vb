Imports System.Runtime.InteropServices
Imports AddinExpress.MSO

Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Xml.XPath
Imports System.Runtime.Remoting.Messaging
Imports velvatix.Helper
Imports velvatix.BO
Imports velvatix.velvatixType
Imports velvatix.BO.SQLBuilder
Imports VELSARIA
Imports FlexCel.XlsAdapter
Imports FlexCel.Render
Imports FlexCel.Core
Imports System.IO
Imports velvatix.UsrMan
Imports velvatix.BO.RD

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Addin events"

#End Region

#Region "File menu"

    ''' <summary>
    ''' Builds a one-row table for LaunchLanletecCommand. Its columns are the keys from
    ''' Info.ParseParams, and each cell value comes from the column's default, so the values are
    ''' worked out here. The caller's params are copied into Dic first, so the dialog never edits
    ''' the caller's dictionary.
    ''' </summary>
    Private Sub UpdateObjectsWithoutTemplate(ByVal Info As CMDInfo, ByVal params As System.Collections.Generic.Dictionary(Of String, String))
        Dim cmd = Info.MyCommand
        Dim Dic As New Dictionary(Of String, String)
        If params IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, String) In params
                Dic.Add(pair.Key, pair.Value)
            Next
        End If
        ' When the command needs input, UserProvidedParameters may replace Dic with the dialog's
        ' dictionary. If the user cancels, nothing is built or launched.
        If Info.NeedToAskUser Then
            If Not UserProvidedParameters(Info, Dic) Then
                SendMsg("Cancel command '{0}'", Info.Descriptn)
                Return
            End If
        End If
        Dim data1 As DataTable = Nothing
        data1 = New DataTable
        data1.TableName = Info.CmdContext.Leaf
        Dim dic1 As System.Collections.Generic.Dictionary(Of String, String) = Info.ParseParams(Nothing)
        For Each pair As KeyValuePair(Of String, String) In dic1
            ' A value holding a bracketed name such as "[Customer]" is replaced as a whole, not
            ' substituted in place: "x[P1]y" with Dic P1 = "A" gives just "A". The exact key is
            ' tried before its upper-case form, and if neither exists the column gets no default.
            If pair.Value.MatchesRegExp("\[[^\[\]]+\]", True) Then
                Dim param As String = System.Text.RegularExpressions.Regex.Replace(pair.Value, "\[|\]", String.Empty)
                Dim c As New DataColumn(pair.Key, GetType(String))
                If Dic.ContainsKey(param) Then
                    c.DefaultValue = Dic(param)
                ElseIf Dic.ContainsKey(param.ToUpper) Then
                    c.DefaultValue = Dic(param.ToUpper)
                End If
                data1.Columns.Add(c)
            ElseIf pair.Value.MatchesRegExp("P10|P[0-9]", True) Then
                Dim matchs As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(pair.Value, "P10|P[0-9]")
                Dim c As New DataColumn(pair.Key, GetType(String))
                Dim defaultValue As String = pair.Value
                Dim replaced As Boolean = False
                ' Replacing from the last match back keeps each earlier match.Index valid when a
                ' substitute is longer or shorter. Example: "P1 - P2" with P1 = "A" and P2 = "BB"
                ' becomes "P1 - BB", then "A - BB". Tokens whose upper-case form is not in Dic
                ' stay as written.
                For i As Integer = matchs.Count - 1 To 0 Step -1
                    Dim match As System.Text.RegularExpressions.Match = matchs(i)
                    If Dic.ContainsKey(match.Value.ToUpper) Then
                        defaultValue = defaultValue.Remove(match.Index, match.Length).Insert(match.Index, Dic(match.Value.ToUpper))
                        replaced = True
                    End If
                Next
                ' The value is trimmed only when at least one token was replaced, so unchanged
                ' values keep their spaces.
                If replaced Then defaultValue = defaultValue.Trim
                c.DefaultValue = defaultValue
                data1.Columns.Add(c)
            Else
                Dim c As New DataColumn(pair.Key, GetType(String))
                c.DefaultValue = pair.Value
                data1.Columns.Add(c)
            End If
        Next
        ' NewRow fills each cell from its column's DefaultValue, so this single added row carries
        ' every resolved value.
        Dim r As DataRow = data1.NewRow
        data1.Rows.Add(r)
        LaunchLanletecCommand(Info, data1, Dic)
        Return
    End Sub
    ''' <summary>
    ''' Fills parameter values into the command text, then takes the part after "?" as the parameter
    ''' dictionary. It dispatches Info.MyCommand through RunCommand, so the command text works like
    ''' a query string.
    ''' </summary>
    Private Sub RunNonTemplateBasedCommand(ByVal Info As CMDInfo, ByVal params As System.Collections.Generic.Dictionary(Of String, String))
        Dim Cmd = Info.MyCommand
        Dim Dic As New Dictionary(Of String, String)
        If params IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, String) In params
                Dic.Add(pair.Key, pair.Value)
            Next
        End If
        If Info.NeedToAskUser Then
            If Not UserProvidedParameters(Info, Dic) Then
                SendMsg("Cancel command '{0}'", Info.Descriptn)
                Return
            End If
        End If
        Dim query As String = Info.CmdText
        ''Std report came in xls format so they have Parameters like variant [P10]. So this method helps to replace the variant name by real parameter value
        Dim matchs As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(query, "\[[^\[\]]+\]")
        ' Every bracketed token is looked up by the name inside its brackets, first by the exact
        ' key and then by the upper-case key. String.Replace swaps all copies of that token at
        ' once, and tokens with no matching key stay in the text.
        For Each match As System.Text.RegularExpressions.Match In matchs
            Dim param As String = System.Text.RegularExpressions.Regex.Replace(match.Value, "\[|\]", String.Empty)
            If Dic.ContainsKey(param) Then
                query = query.Replace(match.Value, Dic(param))
            ElseIf Dic.ContainsKey(param.ToUpper) Then
                query = query.Replace(match.Value, Dic(param.ToUpper))
            End If
        Next
        ' ''Xoa duoc dau bang phia truoc Parameters. Vd [=P10]
        matchs = System.Text.RegularExpressions.Regex.Matches(query, "(?<=\=)[Pp]10|(?<=\=)[Pp][0-9]")
        ' Only P0 to P10 tokens that follow an "=" are replaced, in either letter case. In "P1=P1"
        ' only the value side changes: with P1 = "HN" it becomes "P1=HN". The loop runs backwards
        ' so the stored indexes stay valid while lengths change.
        For i As Integer = matchs.Count - 1 To 0 Step -1
            Dim match As System.Text.RegularExpressions.Match = matchs(i)
            Dim param As String = match.Value
            If Dic.ContainsKey(param) Then
                query = query.Remove(match.Index, match.Length).Insert(match.Index, Dic(param))
            ElseIf Dic.ContainsKey(param.ToUpper) Then
                query = query.Remove(match.Index, match.Length).Insert(match.Index, Dic(param.ToUpper))
            End If
        Next
        Dim params1 As New Dictionary(Of String, String)
        ' The lookbehind keeps everything after the first "?" up to the end of the line, and
        ' SplitToParaDic turns that into the parameters passed on.
        params1 = System.Text.RegularExpressions.Regex.Match(query, "(?<=\?).+").Value.SplitToParaDic(True)
        RunCommand(Cmd, params1)
        Return

    End Sub

    ''' <summary>
    ''' Dispatches a command word. The anchored patterns mean only the whole word report, run or
    ''' drill selects a built-in handler. Any other non-empty word is sent as a shortcut command
    ''' with the parameters attached.
    ''' </summary>
    Private Sub RunCommand(ByVal pCmd As String, ByVal Params As Dictionary(Of String, String))
        If pCmd.MatchesRegExp("^report$", True) Then
            RunReport(Params)
        ElseIf pCmd.MatchesRegExp("^run$", True) Then
            RunExternalApplication(Params) 'chi bỏ button method run vào menu command
        ElseIf pCmd.MatchesRegExp("^drill$", True) Then
            RunDrillDown(Params)
        Else
            Dim idstring As String = String.Empty
            ' The "id" entry, when present, becomes the command's ID. Params may be Nothing here,
            ' and then no ID is sent.
            If Params IsNot Nothing AndAlso Params.ContainsKey("id") Then idstring = Params("id")
            ' An empty command word sends nothing.
            If Not String.IsNullOrEmpty(pCmd) Then
                SendCmd(New velvatixCmdArgs With {._shortCut = pCmd, ._ID = idstring,
                                             ._RelatedData = Params}, Nothing)
            End If
        End If
        Return
    End Sub
    ''' <summary>
    ''' Starts the program named by the entry with the empty key, or else by the first value the
    ''' dictionary yields. With no entries it only reports the missing parameter. Any exception,
    ''' including a failed start, is shown through SendMsg.
    ''' </summary>
    Protected Friend Sub RunExternalApplication(ByVal dic As Dictionary(Of String, String))
        Try
            Dim filename As String = String.Empty
            If dic.ContainsKey("") Then
                filename = dic("")
            ElseIf dic.Count > 0 Then
                filename = dic.Values(0)
            Else
                SendMsg(ResStr("Command 'Run' requires at least one parameter - program to run"))
                Return
            End If
            ' A leading "My Documents\" is replaced by the user's real documents folder, so "My
            ' Documents\a.xlsx" points into that folder.
            If filename.MatchesRegExp("^My Documents\\", True) Then
                filename = System.Text.RegularExpressions.Regex.Replace(filename, "^My Documents", My.Computer.FileSystem.SpecialDirectories.MyDocuments)
            End If
            Dim param As String = String.Empty
            ' Arguments are built from each entry with a non-empty key other than confirm, in
            ' dictionary order, and each is prefixed by a space. Values containing spaces are
            ' quoted, so {"": "notepad", "f": "my file.txt"} gives one quoted argument, "my
            ' file.txt".
            For Each pair As KeyValuePair(Of String, String) In dic
                If Not String.IsNullOrEmpty(pair.Key) AndAlso Not pair.Key.MatchesRegExp("^confirm$", True) Then
                    If pair.Value.Contains(" ") Then
                        param &= " """ & pair.Value & """"
                    Else
                        param &= " " & pair.Value
                    End If
                End If
            Next
            ' The confirm value is the question shown to the user. The program starts only when
            ' the user answers OK, and cancelling sends no message.
            If dic.ContainsKey("confirm") Then
                If VELSARIA.ConfirmDialog.Confirm(dic("confirm")) = Windows.Forms.DialogResult.OK Then
                    System.Diagnostics.Process.Start(filename, param)
                    SendMsg(ResStr("Launching {0}"), filename)
                End If
            Else
                System.Diagnostics.Process.Start(filename, param)
                SendMsg(ResStr("Launching {0}"), filename)
            End If

        Catch ex As Exception
            SendMsg(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs each row's Sql text as a separate statement against the connection named by
    ''' info.DbConnection. It collects one result line per row and shows them together in a single
    ''' dialog at the end.
    ''' </summary>
    Protected Friend Sub RunSqlScript(ByVal info As CMDInfo, ByVal ScriptData As DataTable)
        ' Permission is checked before any row is read, and without it nothing runs.
        If Not CMDInfo.CanRunScript Then
            VELSARIA.ConfirmDialog.Confirm(ResStr("You have no permission to run script. Please contact System Administrator"))
            Return
        End If
        Dim msgs As New List(Of String)
        If ScriptData IsNot Nothing Then
            ' MyColumns maps column names to indexes. The Descriptn column is optional and only
            ' labels the result lines.
            Dim cols As Dictionary(Of String, Integer) = ScriptData.MyColumns
            If cols.ContainsKey("Sql") Then
                For Each r As DataRow In ScriptData.Rows
                    Dim descriptin As String = String.Empty
                    If cols.ContainsKey("Descriptn") Then
                        descriptin = DNz(r(cols("Descriptn")), String.Empty)
                    End If
                    Dim cmd As String
                    ' Each row has its own Try, so a failing statement adds an error line and is
                    ' logged while the rows after it still run. Example line: "Load items.
                    ' Affected 12 records".
                    Try
                        cmd = DNz(r(cols("Sql")), String.Empty)
                        info.Log(cmd)
                        Dim conStr As String = CONInfo.Get_Connection(info.DbConnection)
                        Dim effectRows As Integer = SQLCommander.RunInsertUpdate(cmd, conStr, 0)
                        msgs.Add(String.Format(ResStr("{0}. Affected {1} records"), descriptin, effectRows))

                    Catch ex As Exception
                        msgs.Add(String.Format(ResStr("Execute '{0}' failed: {1}"), descriptin, ex.Message))
                        info.Log(ex.Message)
                        TextLogger.Log(ex)
                    End Try
                Next
            Else
                ' A table without an Sql column runs nothing and only reports that.
                msgs.Add(ResStr("SQL column is not defined yet. Check your transformation template"))
            End If
        End If
        ' When ScriptData is Nothing, no lines are collected and no dialog appears.
        If msgs.Count > 0 Then
            VELSARIA.ConfirmDialog.Confirm(String.Join(Environment.NewLine, msgs.ToArray))
        End If
    End Sub
    ''' <summary>
    ''' Exports every visible sheet of an in-memory workbook to a PDF file the user names, then
    ''' opens it. BusinessRuleStop is called for a missing workbook or an empty file name before any
    ''' file is written.
    ''' </summary>
    Protected Sub SaveAsPfd(ByVal _xls As XlsFile)
        If _xls Is Nothing Then ExceptionThower.BusinessRuleStop("Excel file is empty")
        Dim pdfFileName As String = FileName.AskSaveAsFileName("PDF file", "*.pdf", "Enter the pdf file name your want to create", "")
        If String.IsNullOrEmpty(pdfFileName) Then ExceptionThower.BusinessRuleStop("File name is empty")

        Dim export As New FlexCelPdfExport
        export.Workbook = _xls
        export.AllowOverwritingFiles = True
        export.Properties.Author = ODInfoList.GetName(Context.velvatixContext.CurrentUserCode)
        export.Properties.Creator = "Lanletec Management Suite"
        export.Compress = True
        ' FileMode.Create overwrites an existing file. BeginExport, ExportAllVisibleSheets and
        ' EndExport must run in that order on the open stream. The Using block closes the stream
        ' before Process.Start hands the finished file to the default PDF viewer.
        Using outStream As New FileStream(pdfFileName, FileMode.Create)
            export.BeginExport(outStream)
            export.ExportAllVisibleSheets(True, pdfFileName)
            export.EndExport()
        End Using
        SendMsg(ResStr("File {0} has been created| Openning file ..."), pdfFileName)
        Process.Start(pdfFileName)
    End Sub

    ''' <summary>
    ''' Shows the parameter dialog seeded with info and params. On OK, the caller's variable is
    ''' replaced by the dialog's dictionary through ByRef. On any other result it is left as it was
    ''' and False is returned. The Using block disposes the dialog either way.
    ''' </summary>
    Protected Function UserProvidedParameters(ByVal info As CMDInfo, ByRef params As Dictionary(Of String, String)) As Boolean

        Using dlg As New velvatix.UI.CmdParameterDlg(info, params)

            Select Case dlg.ShowDialog
                Case Windows.Forms.DialogResult.OK
                    params = dlg.dic
                    Return True
                Case Else
                    SendMsg("Cancel command '{0}'", info.Descriptn)
                    Return False
            End Select
        End Using
    End Function

    ''' <summary>
    ''' r starts as the same dictionary as params, possibly Nothing, and after the dialog it refers
    ''' to the dialog's dictionary. SendMail_List receives those parameters together with the list
    ''' of source objects. Any exception is logged and shown rather than passed on.
    ''' </summary>
    Protected Sub GenerateMailForUISheet(ByVal info As CMDInfo, ByVal sources As List(Of Object), Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Try
            Dim r As Dictionary(Of String, String) = params
            If info.NeedToAskUser Then
                If Not UserProvidedParameters(info, r) Then
                    SendMsg("Cancel command '{0}'", info.Descriptn)
                    Return
                End If
            End If
            info.SendMail_List(r, sources)
        Catch ex As Exception
            TextLogger.Log(ex)
            SendMsg(ex)
        End Try
    End Sub
    Protected Sub GenerateMailForUIGenPart(ByVal info As CMDInfo, ByVal data As Object)
        Try
            ' Starts from an empty dictionary, so without the dialog SendMail gets no parameters.
            Dim r As New Dictionary(Of String, String)
            If info.NeedToAskUser Then
                If Not UserProvidedParameters(info, r) Then
                    SendMsg("Cancel command '{0}'", info.Descriptn)
                    Return
                End If
            End If
            info.SendMail(r, data)
            SendMsg(ResStr("Complete running Mail profile"))
        Catch ex As Exception
            TextLogger.Log(ex)
            SendMsg(ex)
        End Try
    End Sub
    Private Sub GenerateMailJournal(ByVal Info As CMDInfo, ByVal _journal As velvatix.BO.LA.J, ByVal _jline As velvatix.BO.LA.JLine)
    End Sub
    Private Sub GenerateMailMovement(ByVal Info As CMDInfo, ByVal _m As velvatix.BO.PI.M, ByVal _mline As velvatix.BO.PI.MLine)

    End Sub
    ''' <summary>
    ''' Follows the same flow as GenerateMailForUISheet, but mails a DataTable through
    ''' SendMail_DataTable and then reports completion.
    ''' </summary>
    Protected Sub GenerateMailDDB(ByVal Info As CMDInfo, ByVal params As Dictionary(Of String, String), ByVal data As DataTable, Optional ByVal nonDialog As Boolean = False)
        Try
            Dim r As Dictionary(Of String, String) = params
            If Info.NeedToAskUser Then
                If Not UserProvidedParameters(Info, r) Then
                    SendMsg("Cancel command '{0}'", Info.Descriptn)
                    Return
                End If
            End If
            Info.SendMail_DataTable(r, data)
            SendMsg(ResStr("Complete running Mail profile"))
        Catch ex As Exception
            TextLogger.Log(ex)
            SendMsg(ex)
        End Try
    End Sub

    Private Sub AskParameters(ByVal info As CMDInfo, ByVal params As Dictionary(Of String, String))

    End Sub

    ''' <summary>
    ''' Opens the analyser on a known query. The query code comes from the empty key or the first
    ''' value the dictionary yields. An unknown code does nothing and shows no message.
    ''' </summary>
    Protected Friend Sub RunDrillDown(ByVal dic As Dictionary(Of String, String))
        Try
            Dim qdCode As String = String.Empty
            If dic.ContainsKey("") Then
                qdCode = dic("")
            ElseIf dic.Count > 0 Then
                qdCode = dic.Values(0)
            Else
                SendMsg(ResStr("Command 'Drill' requires at least one parameter - query to run"))
                Return
            End If
            Dim qdFound As QDinfo = Nothing
            If QDInfoList.ContainsCode(qdCode, qdFound) Then
                Dim fils As New Dictionary(Of String, String)
                For Each pair As KeyValuePair(Of String, String) In dic
                    ' Only keys that are exactly P0 to P10 become filters, stored in upper case,
                    ' so "p3" becomes "P3". A dictionary holding both "p3" and "P3" makes Add
                    ' throw, and the Catch shows that error.
                    If pair.Key.MatchesRegExp("^P10$|^P[0-9]$", True) Then
                        fils.Add(pair.Key.ToUpper, pair.Value)
                    End If
                Next
                Dim qdObject As QD = velvatix.BO.SQLBuilder.QD.GetQD(qdCode)
                ' The filters are applied to the query object before it is sent to AnalyserUI.
                qdObject.DecorateFilters(fils)
                SendCmd(New velvatixCmdArgs With {._shortCut = "AnalyserUI", ._bo = qdObject}, Nothing)
            End If

        Catch ex As Exception
            SendMsg(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds or shows a report. With {"": "SALES", "P1": "HN", "target": "PDF"}, qdCode and
    ''' template are "SALES", fils is {P1: HN}, and target becomes "pdf". A known query code builds
    ''' from the query; otherwise the template alone is run.
    ''' </summary>
    Protected Friend Sub RunReport(ByVal dic As Dictionary(Of String, String))
        Try
            Dim qdCode As String = String.Empty
            If dic.ContainsKey("") Then
                qdCode = dic("")
            ElseIf dic.Count > 0 Then
                qdCode = dic.Values(0)
            Else
                SendMsg("'Report' command required query id or template name. Ex lanletec://report?qdid=QDCode&Px=drillvalue&target=excel")
                Return
            End If
            Dim fils As New Dictionary(Of String, String)
            For Each pair As KeyValuePair(Of String, String) In dic
                If pair.Key.MatchesRegExp("^P10$|^P[0-9]$", True) Then
                    fils.Add(pair.Key.ToUpper, pair.Value)
                End If
            Next
            ' A template entry replaces the template name, and Nz is given qdCode as the
            ' alternative.
            Dim template As String = String.Empty 'overwrite template
            If dic.ContainsKey("template") Then template = dic("template")
            template = Nz(template, qdCode)
            Dim target As String = String.Empty
            ' target wins over output when both are present.
            If dic.ContainsKey("target") Then
                target = dic("target")
            ElseIf dic.ContainsKey("output") Then
                target = dic("output")
            End If
            Dim qdFound As QDinfo = Nothing
            If QDInfoList.ContainsCode(qdCode, qdFound) Then
                Dim qdObject As QD = velvatix.BO.SQLBuilder.QD.GetQD(qdCode)
                ' The report builders receive qdObject.Clone, while DecorateFilters is applied to
                ' qdObject only on the viewer branches. Target matching uses ToLower, so "Excel"
                ' and "XL" both open the report in Excel.
                If Not String.IsNullOrEmpty(target) Then
                    Select Case target.ToLower
                        Case "excel", "xls", "xl"
                            Dim file As String = FlexelReporter.CreateReport(qdObject.Clone, template, fils)
                            ExcelApp.Workbooks.Open(file)
                        Case "pdf"
                            Dim _xls As XlsFile = Nothing
                            Dim file As String = FlexelReporter.CreatePDFReport(qdObject.Clone, template, fils)
                            Process.Start(file)
                        Case "word", "w"
                            Dim file As String = velvatix.BO.RtfReporter.CreateReport(qdObject.Clone, template, fils)
                            Process.Start(file)
                        Case Else
                            qdObject.DecorateFilters(fils)
                            SendCmd(New velvatixCmdArgs With {._shortCut = "DGUI", ._bo = qdObject, ._RelatedData = dic}, Nothing)
                    End Select
                Else
                    ' Without a target, a known query opens in QDEX with its filters.
                    qdObject.DecorateFilters(fils)
                    SendCmd(New velvatixCmdArgs With {._shortCut = "QDEX", ._bo = qdObject, ._RelatedData = dic}, Nothing)
                End If

            ElseIf Not String.IsNullOrEmpty(target) Then
                ' With no known query, the template is given a list holding one empty table named
                ' "dummy", along with the filters.
                Dim dummyTbl As New DataTable("dummy")
                Dim tbls As New List(Of DataTable)
                tbls.Add(dummyTbl)
                Select Case target.ToLower
                    Case "excel", "xls", "xl"
                        Dim file As String = FlexelReporter.CreateReport(tbls, template, fils)
                        ExcelApp.Workbooks.Open(file)
                    Case "pdf"
                        Dim _xls As XlsFile = Nothing
                        ' The PDF workbook is built in memory into _xls, and SaveAsPfd then asks
                        ' the user where to write it.
                        FlexelReporter.CreateReportInMemory(_xls, tbls, template, fils)
                        SaveAsPfd(_xls)
                    Case "word", "w"
                        velvatix.BO.RtfReporter.CreateReport(tbls, template, fils)
                        ' The file opened is the one RtfRepository names for the template, not a
                        ' value returned by CreateReport.
                        Process.Start(RtfRepository.GetReportFileName(template))
                    Case Else
                        Dim reportInfo As New velvatix.UI.RD_ParamsBag With {.RdCode = template, .Data = tbls}
                        SendCmd(New velvatixCmdArgs With {._shortCut = "DGUI", ._bo = reportInfo, ._RelatedData = dic}, Nothing)
                End Select
            Else
                ' With no known query and no target, nothing is built.
                SendMsg(ResStr("Where do you want to target the report? excel/pdf/viewer?"))
            End If

        Catch ex As Exception
            SendMsg(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Routes imported data. A "ute" entry sends it to the UTE dialog under that ID. Otherwise the
    ''' data type comes from the empty key or the first value, the table is logged as XML, and the
    ''' data is either imported directly or shown in the TIUI dialog.
    ''' </summary>
    Protected Friend Sub RunTransferIn(ByVal dic As Dictionary(Of String, String), ByVal importData As DataTable, ByVal info As CMDInfo)
        If importData IsNot Nothing Then
            If dic.ContainsKey("ute") Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "UTE", ._ID = dic("ute"), ._bo = importData, ._window = "Dialog"}, Nothing)
            Else
                Dim dataType As String = String.Empty
                If dic.ContainsKey("") Then
                    dataType = dic("")
                ElseIf dic.Values.Count > 0 Then
                    dataType = dic.Values(0)
                End If
                info.Log(OBJ2XML.DoConvert(importData).ToString)
                ' The pattern is unanchored, so any show value containing N or 0, such as "No" or
                ' "10", imports without the dialog and reports the record count.
                If dic.ContainsKey("show") AndAlso dic("show").MatchesRegExp("N|0", True) Then ' auto import
                    Dim records As Integer = RefDataImporter.Import(dataType, importData, dic)

                    SendMsg("{0} records of type {1} has been imported", records, dataType)
                Else
                    SendCmd(New velvatixCmdArgs With {._shortCut = "TIUI", ._ID = dataType, ._bo = importData, ._RelatedData = dic, ._window = "Dialog"}, Nothing)
                End If
            End If
        Else
            ' A Nothing table only shows a message.
            SendMsg(ResStr("Datatable is empty"))
        End If
    End Sub
    ''' <summary>
    ''' Turns the object list into one DataTable named after the command context's leaf and passes
    ''' it to the overload that takes tables. When data is Nothing, that overload gets an empty
    ''' list.
    ''' </summary>
    Protected Sub RunTemplateBaseCommand(ByVal Info As CMDInfo, ByVal data As Collections.Generic.List(Of Object), Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim sources As New List(Of DataTable)
        If data IsNot Nothing Then
            Dim sourceTable As DataTable = List2Table.CreateTable(data, "")

            sourceTable.TableName = Info.CmdContext.Leaf
            sources.Add(sourceTable)
        End If
        RunTemplateBaseCommand(Info, sources, params)
    End Sub

#End Region
End Class
