' Renders RTF reports by loading DataTables, report variables and user-defined functions into an
' EkRtf engine, then streaming the result to a caller's stream or a report file. The shared entry
' points build an instance through the private constructor, apply any caller variables, append
' tables to _dataTable, and pass the instance to SaveToFile or CreateReportInMemory. Both of those
' end in RunInMemory, which runs ArrangeDataBeforeRun before the engine streams its output.
' SetReportValues creates a default variable only when no variable of that name exists, so
' variables created earlier keep their values.
Imports velvatix.Helper
Imports velvatix.Helper.Context

Partial Public Class RtfReporter
    ''' <summary>
    ''' Tables bound to the report; BuildTemplate lists their columns, and SetReportValues scans
    ''' them for parameter tables.
    ''' </summary>
    Public _dataTable As New List(Of DataTable)
    Private _reportName As String = String.Empty
    Private _templateID As String = String.Empty
    ''' <summary>
    ''' Only the private constructor creates the engine, so an instance made with the public
    ''' parameterless constructor has this field set to Nothing.
    ''' </summary>
    Private WithEvents _report As EkRtfReport.EkRtf
    Private ReplaceNull As Boolean
    ''' <summary>
    ''' Keeps the dictionary last passed to SetAdditionalVariables, which may be Nothing.
    ''' </summary>
    Private _additionalVariables As Dictionary(Of String, String)

    Public Sub New()
    End Sub

#Region "Declare"
    ''' <summary>
    ''' Falls back to the template ID while no name is set; the setter turns Nothing into an empty
    ''' string, so assigning Nothing also restores that fallback.
    ''' </summary>
    Public Property ReportName() As String
        Get
            If String.IsNullOrEmpty(_reportName) Then Return _templateID Else Return _reportName
        End Get
        Set(ByVal value As String)
            _reportName = Nz(value, String.Empty)
        End Set
    End Property
#End Region

#Region "Builder"
    ''' <summary>
    ''' A Nothing template ID becomes "NoTemplate". A fresh UDF list is attached here so that
    ''' SetReportFunctions has a list to add to.
    ''' </summary>
    Private Sub New(ByVal pTemplateID As String)
        _templateID = Nz(pTemplateID, "NoTemplate")
        _report = New EkRtfReport.EkRtf
        Dim OneRpt = New EkRtfFunc.EkUDFList
        _report.UDFList = OneRpt
    End Sub

#End Region

#Region "Handlers"
    ''' <summary>
    ''' Refreshes the local copy of the template, either from the repository or from the server
    ''' templates folder.
    ''' </summary>
    Private Sub AutoDownloadTemplateIfNeeded()
        Try
            Dim templatename = RtfRepository.GetTemplateName(_templateID)
            ' Returns early when the local file exists and the Always_Check_New_Template setting
            ' is off.
            If Not (SettingsProvider.Always_Check_New_Template OrElse Not My.Computer.FileSystem.FileExists(templatename)) Then
                Return
            End If

            '1. First, check if this template exists in the repository 
            Dim _rtf As New RtfRepository
            ' The repository takes priority; the server folder is used only when the repository
            ' has no entry for this ID and a folder path is configured.
            If _rtf.DataExists(_templateID) Then

                Dim timeStamp = _rtf.GetTimeStamp(_templateID)
                Dim oldestamp = String.Empty
                Dim reportinfo = My.Computer.FileSystem.GetFileInfo(templatename)

                ' Downloads when there is no local file, or when the repository timestamp is
                ' greater than the local last-write time formatted by ToDateTimeString.
                If Not reportinfo.Exists OrElse timeStamp > reportinfo.LastWriteTime.ToDateTimeString Then
                    _rtf.DownLoadTemplate(_templateID)
                End If
            ElseIf Not String.IsNullOrEmpty(FlexelReporter._ServerReportTemplatesFolder) Then
                'Repository of RTF Templates not enable. Reverting to folder approach
                Dim serverFile = My.Computer.FileSystem.CombinePath(FlexelReporter._ServerReportTemplatesFolder, _templateID & ".rtf")
                ' The server file is expected at the folder path joined with the template ID plus
                ' ".rtf"; if that file is absent, nothing is copied.
                Dim serverInfo = My.Computer.FileSystem.GetFileInfo(serverFile)
                If serverInfo.Exists Then
                    Dim fileinfo = My.Computer.FileSystem.GetFileInfo(templatename)
                    If Not fileinfo.Exists Then
                        My.Computer.FileSystem.CopyFile(serverFile, templatename, True)
                    Else
                        ' The local copy is overwritten only when the server file was written more
                        ' recently.
                        If serverInfo.LastWriteTime > fileinfo.LastWriteTime Then
                            My.Computer.FileSystem.CopyFile(serverFile, templatename, True)
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' Every exception is logged and swallowed, so the report still runs with whatever
            ' local template exists.
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region

#Region "Private Method"
    ''' <summary>
    ''' Writes a file to the path in template that lists every table and column, by running the
    ''' embedded RtfTemplate resource against a "Tables" DataTable with one row per column. For
    ''' example, table A with columns X and Y plus table B with column Z gives the rows (A,X), (A,Y)
    ''' and (B,Z).
    ''' </summary>
    Private Sub BuildTemplate(ByVal template As String)
        Dim placeHolder As New DataTable

        placeHolder.TableName = "Tables"
        placeHolder.Columns.Add(New DataColumn("TableName"))
        placeHolder.Columns.Add(New DataColumn("ColName"))

        For Each DT As DataTable In _dataTable
            Dim tbl = DT.TableName
            For Each dc As DataColumn In DT.Columns
                placeHolder.Rows.Add(tbl, dc.ColumnName)

            Next
        Next

        Dim data = My.Resources.RtfTemplate
        Dim Doc As New EkRtfReport.EkRtf
        ' The template is loaded from the resource bytes, not from a file.
        Doc.SetTemplateBuffer(data, data.Length)
        Doc.OutFile = template


        ' The data is registered under the name "Tables", which the embedded template must
        ' reference.
        Doc.ReportData.Add(placeHolder, "Tables")
        Doc.Execute()

    End Sub

    ''' <summary>
    ''' Each variable is created only when VarList lacks that name, so variables that were already
    ''' added take precedence.
    ''' </summary>
    Private Sub SetReportValues()
        Dim varl As EkRtfBase.EkVarList = _report.VarList

        If Not varl.ContainsKey("Name") Then _report.CreateVar("Name", ReportName)

        If Not varl.ContainsKey("UserID") Then _report.CreateVar("UserID", velvatixContext.CurrentUserCode)
        If Not varl.ContainsKey("MyEmplCode") Then _report.CreateVar("MyEmplCode", velvatixContext.EmplCode)
        If Not varl.ContainsKey("MyEmail") Then _report.CreateVar("MyEmail", velvatixContext.Email)
        If Not varl.ContainsKey("DTB") Then _report.CreateVar("DTB", velvatixContext.CurrentBECode)
        If Not varl.ContainsKey("LDG") Then _report.CreateVar("LDG", velvatixContext.CurrentLDG)

        ' Address and contact variables come from a single NAInfo record looked up with a fixed
        ' code.
        Dim na = LA.NAInfoList.GetNAInfo("0000000000")
        If Not varl.ContainsKey("Address1") Then _report.CreateVar("Address1", na.Description)
        If Not varl.ContainsKey("Address2") Then _report.CreateVar("Address2", na.Address2)
        If Not varl.ContainsKey("Address3") Then _report.CreateVar("Address3", na.Address3)
        If Not varl.ContainsKey("Address4") Then _report.CreateVar("Address4", na.Address4)
        If Not varl.ContainsKey("Address5") Then _report.CreateVar("Address5", na.Address5)
        If Not varl.ContainsKey("Address6") Then _report.CreateVar("Address6", na.Address6)
        If Not varl.ContainsKey("Contact") Then _report.CreateVar("Contact", na.Contact)
        If Not varl.ContainsKey("EMail") Then _report.CreateVar("EMail", na.EMail)
        If Not varl.ContainsKey("Telephone") Then _report.CreateVar("Telephone", na.Telephone)
        If Not varl.ContainsKey("Telex") Then _report.CreateVar("Telex", na.Telex)
        If Not varl.ContainsKey("WebPage") Then _report.CreateVar("WebPage", na.WebPage)

        ' PA holds the current period, PH the period offset by "-1" and PN the period offset by
        ' "+1", each as its Text.
        If Not varl.ContainsKey("PA") Then _report.CreateVar("PA", SmartPeriod.CurrentPeriod.Text)
        If Not varl.ContainsKey("PH") Then _report.CreateVar("PH", SmartPeriod.StringToPeriod("-1").Text)
        If Not varl.ContainsKey("PN") Then _report.CreateVar("PN", SmartPeriod.StringToPeriod("+1").Text)

        ' Parameter1 to Parameter20 are copied from the HRBDInfo record.
        Dim bd = HR.HRBDInfo.GetHRBDInfo
        If Not varl.ContainsKey("Parameter1") Then _report.CreateVar("Parameter1", bd.Parameter1)
        If Not varl.ContainsKey("Parameter2") Then _report.CreateVar("Parameter2", bd.Parameter2)
        If Not varl.ContainsKey("Parameter3") Then _report.CreateVar("Parameter3", bd.Parameter3)
        If Not varl.ContainsKey("Parameter4") Then _report.CreateVar("Parameter4", bd.Parameter4)
        If Not varl.ContainsKey("Parameter5") Then _report.CreateVar("Parameter5", bd.Parameter5)
        If Not varl.ContainsKey("Parameter6") Then _report.CreateVar("Parameter6", bd.Parameter6)
        If Not varl.ContainsKey("Parameter7") Then _report.CreateVar("Parameter7", bd.Parameter7)
        If Not varl.ContainsKey("Parameter8") Then _report.CreateVar("Parameter8", bd.Parameter8)
        If Not varl.ContainsKey("Parameter9") Then _report.CreateVar("Parameter9", bd.Parameter9)
        If Not varl.ContainsKey("Parameter10") Then _report.CreateVar("Parameter10", bd.Parameter10)
        If Not varl.ContainsKey("Parameter11") Then _report.CreateVar("Parameter11", bd.Parameter11)
        If Not varl.ContainsKey("Parameter12") Then _report.CreateVar("Parameter12", bd.Parameter12)
        If Not varl.ContainsKey("Parameter13") Then _report.CreateVar("Parameter13", bd.Parameter13)
        If Not varl.ContainsKey("Parameter14") Then _report.CreateVar("Parameter14", bd.Parameter14)
        If Not varl.ContainsKey("Parameter15") Then _report.CreateVar("Parameter15", bd.Parameter15)
        If Not varl.ContainsKey("Parameter16") Then _report.CreateVar("Parameter16", bd.Parameter16)
        If Not varl.ContainsKey("Parameter17") Then _report.CreateVar("Parameter17", bd.Parameter17)
        If Not varl.ContainsKey("Parameter18") Then _report.CreateVar("Parameter18", bd.Parameter18)
        If Not varl.ContainsKey("Parameter19") Then _report.CreateVar("Parameter19", bd.Parameter19)
        If Not varl.ContainsKey("Parameter20") Then _report.CreateVar("Parameter20", bd.Parameter20)

        ' Tracks the bookmark names already used, so that repeated MyCode values get distinct
        ' variable names.
        Dim bkmarks As New List(Of String)

        For Each DT In _dataTable
            ' Only tables whose TableName.Leaf() is exactly "Parameters" are used.
            If DT.TableName.Leaf() = "Parameters" Then
                For Each param As DataRow In DT.Rows
                    Dim bkmark = param("MyCode").ToString
                    ' Missing FilterFrom or FilterTo values become empty strings.
                    Dim strf = DNz(param("FilterFrom"), String.Empty)
                    Dim strt = DNz(param("FilterTo"), String.Empty)

                    If bkmarks.Contains(bkmark) Then
                        ' For a repeated code, the highest-sorting used name that starts with the
                        ' code is passed to GuessNextString to get a new name. For example, a
                        ' second "AC" row gives GuessNextString("AC").
                        Dim lastmark = (From m In bkmarks Where m.StartsWith(bkmark) Order By m Descending Take 1).First
                        bkmark = GuessNextString(lastmark)
                    End If
                    bkmarks.Add(bkmark)

                    ' Creates a pair of variables per row, the code plus "_F" and "_T". Unlike the
                    ' defaults above, these are not checked against VarList.
                    _report.CreateVar(bkmark & "_F", strf)
                    _report.CreateVar(bkmark & "_T", strt)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds caller-supplied variables. Nothing returns immediately after storing the dictionary.
    ''' </summary>
    Private Sub SetAdditionalVariables(ByVal dic As Dictionary(Of String, String))
        _additionalVariables = dic
        If dic Is Nothing Then
            Return
        End If

        For Each kvp In dic
            ' The key "L1" also gets a table named "L1" with one SELECTED column and one row per
            ' value split on ';' or '|'. For example, "A;B|C" gives the rows A, B and C; an empty
            ' value gives one empty row.
            If kvp.Key = "L1" Then
                Dim holder As New DataTable("L1")
                holder.Columns.Add("SELECTED", GetType(String))
                Dim values() = Nz(kvp.Value, String.Empty).Split(";"c, "|"c)
                For Each s In values
                    holder.Rows.Add(s)
                Next
                _report.ReportData.Add(holder, "L1")
                If Not _report.VarList.ContainsKey("L1") Then
                    ' Holds the raw unsplit value, or "!" when the value is Nothing.
                    _report.CreateVar("L1", Nz(kvp.Value, "!"))
                End If
            ElseIf Not String.IsNullOrEmpty(kvp.Key) Then
                If Not _report.VarList.ContainsKey(kvp.Key) Then
                    _report.CreateVar(kvp.Key, Nz(kvp.Value, "!"))
                Else
                    ' When a name already exists, the existing variable is kept and only a log
                    ' entry is written.
                    TextLogger.Log("Variable {0} already exists", kvp.Key)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Registers the user-defined functions on the UDF list created by the private constructor, so
    ''' templates can call them.
    ''' </summary>
    Private Sub SetReportFunctions()
        _report.UDFList.Functions.Add(New SValue_rtf)
        _report.UDFList.Functions.Add(New NextCode_rtf)
        _report.UDFList.Functions.Add(New SUNDATE2DATE_rtf)
        _report.UDFList.Functions.Add(New SDATE_rtf)
        _report.UDFList.Functions.Add(New DayCount_rtf)
        _report.UDFList.Functions.Add(New Week_rtf)
        _report.UDFList.Functions.Add(New WEND_rtf)
        _report.UDFList.Functions.Add(New WSTART_rtf)
        _report.UDFList.Functions.Add(New PadLeft_rtf)
        _report.UDFList.Functions.Add(New PadRight_rtf)
        _report.UDFList.Functions.Add(New Cindex_rtf)
        _report.UDFList.Functions.Add(New DATEOFFSET_rtf)
        _report.UDFList.Functions.Add(New WDateOffset_rtf)
        _report.UDFList.Functions.Add(New PERIOD2STR_rtf)
        _report.UDFList.Functions.Add(New PERIODOFFSET_rtf)
        _report.UDFList.Functions.Add(New PERIODDIFF_rtf)
        _report.UDFList.Functions.Add(New Read_EN_rtf)
        _report.UDFList.Functions.Add(New Read_VN_rtf)
        _report.UDFList.Functions.Add(New Read_RU_rtf)
        _report.UDFList.Functions.Add(New Uni2Eng_rtf)
        _report.UDFList.Functions.Add(New Uni2Vni_rtf)
        _report.UDFList.Functions.Add(New Vni2Eng_rtf)
        _report.UDFList.Functions.Add(New Translate_rtf)
        _report.UDFList.Functions.Add(New MONTH2PERIOD_rtf)
        _report.UDFList.Functions.Add(New PA_rtf)
        _report.UDFList.Functions.Add(New FP_rtf)
        _report.UDFList.Functions.Add(New PE_rtf)
        _report.UDFList.Functions.Add(New PH_rtf)
        _report.UDFList.Functions.Add(New PN_rtf)
        _report.UDFList.Functions.Add(New QAF_rtf)
        _report.UDFList.Functions.Add(New QAT_rtf)
        _report.UDFList.Functions.Add(New QEF_rtf)
        _report.UDFList.Functions.Add(New QET_rtf)
        _report.UDFList.Functions.Add(New QHF_rtf)
        _report.UDFList.Functions.Add(New QHT_rtf)
        _report.UDFList.Functions.Add(New QNF_rtf)
        _report.UDFList.Functions.Add(New QNT_rtf)
        _report.UDFList.Functions.Add(New YEF_rtf)
        _report.UDFList.Functions.Add(New YH_rtf)
    End Sub
    ''' <summary>
    ''' Writes the rendered report into the caller's stream; ArrangeDataBeforeRun is called first to
    ''' prepare the engine.
    ''' </summary>
    Public Sub RunInMemory(ByRef Output As IO.Stream)
        ArrangeDataBeforeRun()
        _report.ExecuteStream(Output)
    End Sub

    Public Shared Function CreateReportForList(Of T)(ByVal List As IEnumerable(Of T), ByVal pTemplateID As String) As String
        ' This table is replaced by the result of Shred, so the final table name is whatever Shred
        ' produces.
        Dim table = New DataTable(pTemplateID)
        Dim shredder = New ObjectShredder(Of T)()

        table = shredder.Shred(List, Nothing, LoadOption.OverwriteChanges)

        ' No additional variables are applied on this path.
        Dim report = New RtfReporter(pTemplateID)
        report._dataTable.Add(table)

        Return SaveToFile(report, pTemplateID)
    End Function

    Public Shared Function CreateReport(ByVal pTable As List(Of DataTable), ByVal pTemplateID As String, Optional ByVal AdditionalVariables As Dictionary(Of String, String) = Nothing) As String

        Dim report = New RtfReporter(pTemplateID)
        ' Variables are applied before the tables are added.
        report.SetAdditionalVariables(AdditionalVariables)
        report._dataTable.AddRange(pTable)
        Return SaveToFile(report, pTemplateID)
    End Function
    ''' <summary>
    ''' Renders completely into memory before the file is opened, so the file is only created or
    ''' truncated after rendering returns without an error.
    ''' </summary>
    Private Shared Function SaveToFile(ByVal report As RtfReporter, ByVal pTemplateID As String) As String
        Dim repFile = RtfRepository.GetReportFileName(pTemplateID)
        Using mem As New IO.MemoryStream
            report.RunInMemory(mem)
            Using fs = New IO.FileStream(repFile, IO.FileMode.Create, IO.FileAccess.Write)
                mem.WriteTo(fs)
            End Using
        End Using
        Return repFile
    End Function
    ''' <summary>
    ''' If pTable is Nothing, CreateReportInMemory writes nothing, and an empty file is still
    ''' created and its path returned.
    ''' </summary>
    Public Shared Function CreateReportFile(ByVal pTable As List(Of DataTable), ByVal pTemplateID As String, Optional ByVal AdditionalVariables As Dictionary(Of String, String) = Nothing) As String
        Dim repFile = RtfRepository.GetReportFileName(pTemplateID)
        Using mem As New IO.MemoryStream
            CreateReportInMemory(mem, pTable, pTemplateID, AdditionalVariables)
            Using fs = New IO.FileStream(repFile, IO.FileMode.Create, IO.FileAccess.Write)
                mem.WriteTo(fs)
                mem.Flush()
            End Using
            mem.Close()
        End Using
        Return repFile
    End Function
    Public Shared Function CreateReport(ByVal pQD As SQLBuilder.QD, Optional ByVal pTemplateID As String = Nothing, Optional ByVal AdditionalVariables As Dictionary(Of String, String) = Nothing) As String
        ' A Nothing query definition returns an empty string and creates no file.
        If pQD Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(pTemplateID) Then
            ' Without a template ID, the query definition's QdId is used.
            pTemplateID = pQD.QdId
        End If
        ' DecorateFilters receives the caller's variables before they are turned into report
        ' variables.
        pQD.DecorateFilters(AdditionalVariables)
        Dim report = New RtfReporter(pTemplateID)
        report.SetAdditionalVariables(AdditionalVariables)
        ' Adds the query's data table and then a second table built from its parameters.
        report._dataTable.Add(FlexelReporter.QD2Datatable(pQD))
        report._dataTable.Add(FlexelReporter.QD2Parameters(pQD))

        Return SaveToFile(report, pTemplateID)

    End Function
    ''' <summary>
    ''' A Nothing table list returns without writing anything to Output.
    ''' </summary>
    Private Shared Sub CreateReportInMemory(ByRef Output As IO.Stream, ByVal pTable As List(Of DataTable), ByVal pTemplateID As String, Optional ByVal AdditionalVariables As Dictionary(Of String, String) = Nothing)
        If pTable Is Nothing Then Return
        Dim report = New RtfReporter(pTemplateID)
        report.SetAdditionalVariables(AdditionalVariables)
        report._dataTable.AddRange(pTable)
        report.RunInMemory(Output)
    End Sub

    ''' <summary>
    ''' Same flow as CreateReport for a query definition, but streams to Output; a Nothing query
    ''' definition leaves Output untouched.
    ''' </summary>
    Private Shared Sub CreateReportInMemory(ByRef Output As IO.Stream, ByVal pQD As SQLBuilder.QD, Optional ByVal pTemplateID As String = Nothing, Optional ByVal AdditionalVariables As Dictionary(Of String, String) = Nothing)
        If pQD Is Nothing Then Return
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim report = New RtfReporter(pTemplateID)
        report.SetAdditionalVariables(AdditionalVariables)
        report._dataTable.Add(FlexelReporter.QD2Datatable(pQD))
        report._dataTable.Add(FlexelReporter.QD2Parameters(pQD))
        report.RunInMemory(Output)
    End Sub

#End Region


End Class
