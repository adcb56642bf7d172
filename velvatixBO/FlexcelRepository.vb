' Stores Excel report templates in the velvatix_RFMSC table as compressed Base64 text, and builds
' local paths for templates and generated reports. UploadFile reads the version from cell B2 of
' the <#Config> sheet and accepts the file only if that version is above the one kept in the TVE
' repository. SaveTemplate then copies the stored row into a backup row (table code FLB),
' overwrites the live row (FLX), stamps the file date, and records the new version plus an audit
' entry. LoadTemplate, LoadBackupTemplate and LoadBackupTemplates reverse the encoding by
' decompressing, Base64-decoding and opening with XlsFile. _fileDate and _fileTime are set only by
' UploadFile around its SaveTemplate call, while the shared _XLSX flag steers the xls/xlsx choice
' in the path helpers.
Imports FlexCel.XlsAdapter
Imports System.IO
Imports FlexCel.Core
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports velvatix.Helper.DataSource
''''' <summary>
''''' Code behind for working with templates/reports based on Flexcel.
''''' Expected template naming convention:
''''' for XLS report_name.template.xls
''''' for XLSX report_name.template.xlsx
''''' </summary>
''''' <remarks></remarks>
Public Class FlexcelRepository
    Inherits RFMSCRepository
    ''' <summary>
    ''' Last-write date of the file being uploaded, formatted by ToSunDate. It is set only inside
    ''' UploadFile and cleared afterwards, so WriteUpdatedDate does nothing for other SaveTemplate
    ''' callers.
    ''' </summary>
    Dim _fileDate As String = String.Empty
    ''' <summary>
    ''' HHmmss time of the uploaded file, passed as the lookup value in SaveTemplate, with the
    ''' current time as the Nz fallback when it is not set.
    ''' </summary>
    Dim _fileTime As String = String.Empty
    ''' <summary>
    ''' When True, TBL yields FLB, so repository calls on this instance address backup rows; it is
    ''' set only through the initializer in LoadBackupTemplate.
    ''' </summary>
    Dim _backup As Boolean = False
    ''' <summary>
    ''' Age limit read by RemoveOldReport; zero or a negative value removes the whole report folder
    ''' instead of pruning it.
    ''' </summary>
    Public Shared _KeepReportDays As Int32 = 1
    ''' <summary>
    ''' Shared by all instances: prefers xlsx over xls when resolving template paths and naming
    ''' report files.
    ''' </summary>
    Public Shared _XLSX As Boolean = False
    Private Shared _templateFolder As String = "ReportTemplates"
    Private Shared _reportFolder As String = "Reports"
    ''' <summary>
    ''' Value put into VELVATIX_TB by every query of this instance: FLX for live templates, FLB for
    ''' backups.
    ''' </summary>
    Protected Overrides ReadOnly Property TBL() As String
        Get
            If _backup Then Return "FLB"
            Return "FLX"
        End Get
    End Property
    ''' <summary>
    ''' All SQL here filters VELVATIX_DB by _DTB, and callers such as CopyTemplateFromEntity
    ''' overwrite it after construction to reach another entity's rows.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so values can sit inside the quoted SQL literals built below, e.g.
    ''' O'Brien becomes O''Brien. Nothing comes back as Nothing, and XElement.Add ignores a Nothing
    ''' argument.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Copies the row stored under key into a new FLB row before it is overwritten. The new key is
    ''' key + "v" + the five-digit version still held in TVE + "_" + a timestamp, so Sales at
    ''' version 3 gives Salesv00003_…, the prefix that LoadBackupTemplates searches for. Failures
    ''' are only logged, so the save goes on without a backup.
    ''' </summary>
    Private Sub BackupTemplate(ByVal key As String)
        Try
            Dim Version = String.Format("v{0:00000}", GetCurrentTemplateVersion(key))
            ' The CDATA pieces and escaped values are added as text nodes, and X.Value joins them
            ' into one SQL string, which lets the statement span several source lines.
            Dim X As New XElement("Script")
            With X
                .Add(<![CDATA[INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA)
                             SELECT VELVATIX_DB, ']]>)
                .Add("FLB")
                .Add(<![CDATA[' AS VELVATIX_TB,']]>)
                .Add(SqlText(key + Version + "_" + Now.ToDateTimeString))
                .Add(<![CDATA['  AS KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA FROM velvatix_RFMSC 
                             WHERE VELVATIX_DB=']]>)
                .Add(SqlText(_DTB))
                .Add(<![CDATA[' AND VELVATIX_TB=']]>)
                .Add(TBL)
                .Add(<![CDATA[' AND KEY_FIELDS=']]>)
                .Add(SqlText(key))
                .Add(<![CDATA['
                         ]]>)
            End With
            Dim SQL As String = X.Value.Trim
            SQLCommander.RunInsertUpdate(SQL, "", 0)
        Catch ex As Exception
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the UPDATED and LOOKUP columns of the live row into one string; UPDATED holds the file
    ''' date from WriteUpdatedDate, and the lookup passed in SaveTemplate is an HHmmss time.
    ''' </summary>
    Public Function GetTimeStamp(key As String) As String
        Dim X As New XElement("Script")
        With X
            .Add(<![CDATA[
                             SELECT UPDATED + LOOKUP FROM velvatix_RFMSC WHERE VELVATIX_DB=']]>)
            .Add(SqlText(_DTB))
            .Add(<![CDATA[' AND VELVATIX_TB=']]>)
            .Add(TBL)
            .Add(<![CDATA[' AND KEY_FIELDS=']]>)
            .Add(SqlText(key))
            .Add(<![CDATA['
                         ]]>)
        End With
        Dim SQL As String = X.Value.Trim
        Return velvatix.Helper.SQLCommander.GetScalarString(SQL, "")
    End Function
    ''' <summary>
    ''' Skipped unless UploadFile has set _fileDate, so only uploads from disk stamp the UPDATED
    ''' column.
    ''' </summary>
    Private Sub WriteUpdatedDate(ByVal key As String)
        If String.IsNullOrEmpty(_fileDate) Then Exit Sub
        Dim X As New XElement("Script")
        With X
            .Add(<![CDATA[
                             UPDATE velvatix_RFMSC SET UPDATED=']]>)
            .Add(SqlText(_fileDate))
            .Add(<![CDATA[' WHERE VELVATIX_DB=']]>)
            .Add(SqlText(_DTB))
            .Add(<![CDATA[' AND VELVATIX_TB=']]>)
            .Add(TBL)
            .Add(<![CDATA[' AND KEY_FIELDS=']]>)
            .Add(SqlText(key))
            .Add(<![CDATA['
                         ]]>)
        End With
        Dim SQL As String = X.Value.Trim
        SQLCommander.RunInsertUpdate(SQL, "", 0)
    End Sub
    ''' <summary>
    ''' Removes every ".template" occurrence, ignoring case, from the short file name, so a short
    ''' name such as Sales.template becomes Sales.
    ''' </summary>
    <Obsolete("Use extension toshortfilename(false)")> _
    Public Shared Function FileNameToTemplateID(ByVal filename As String) As String
        Dim _import_file As String

        _import_file = velvatix.Helper.StrUtilities.ShortFileName(filename, True)
        _import_file = Regex.Replace(_import_file, "\.template", String.Empty, RegexOptions.IgnoreCase)
        Return _import_file
    End Function
    ''' <summary>
    ''' Saves the workbook to memory, Base64-encodes and compresses it, then runs the steps in a
    ''' fixed order. BackupTemplate must come before SaveToRepositoryWithLookup because it copies
    ''' whatever row exists at that moment. UpdateTemplateHistory must come last because it
    ''' overwrites the TVE version that BackupTemplate uses to label the backup. A Nothing workbook
    ''' is ignored, and any exception is logged and swallowed, so callers get no failure signal.
    ''' </summary>
    Public Sub SaveTemplate(ByVal _xls As XlsFile, ByVal key As String)

        If _xls Is Nothing Then Exit Sub
        ' Keys are stored without ".template", so Sales.template and Sales address the same row.
        key = Regex.Replace(key, "\.template", String.Empty, RegexOptions.IgnoreCase)
        Using _ms As New MemoryStream
            Try
                _xls.Save(_ms)
                Dim X = System.Convert.ToBase64String(_ms.ToArray())
                Dim Z = Compressor.Compress(X)
                BackupTemplate(key)
                SaveToRepositoryWithLookup(key, Z, False, velvatix.Helper.StrUtilities.Nz(_fileTime, String.Format("{0:HHmmss}", Now)))
                WriteUpdatedDate(key)
                UpdateTemplateHistory(_xls, key)
            Catch ex As Exception
                velvatix.Helper.TextLogger.Log(ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Turns a template name into its path in the template folder (see GetTemplateName) and uploads
    ''' that file.
    ''' </summary>
    Public Sub UploadTemplate(ByVal TemplateName As String)
        Dim _import_file As String = GetTemplateName(TemplateName)
        UploadFile(_import_file)
    End Sub
    ''' <summary>
    ''' Reads the version from cell B2 (row 2, column 2) of the &lt;#Config&gt; sheet, then restores
    ''' the previously active sheet. A missing sheet, a non-numeric cell or a Nothing workbook all
    ''' yield 0, which UploadFile rejects.
    ''' </summary>
    Private Shared Function ReadVersionFromTemplateFile(pXls As XlsFile) As Int32
        Try
            If pXls Is Nothing Then Return 0
            Dim sheet As Int32 = pXls.ActiveSheet
            pXls.ActiveSheetByName = "<#Config>"
            Dim Version = StrUtilities.DNz(pXls.GetCellValue(2, 2), 0).ToInteger
            pXls.ActiveSheet = sheet
            Return Version
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads the free-text note from cell C2 of &lt;#Config&gt; the same way; on an exception it
    ''' returns an empty string.
    ''' </summary>
    Private Shared Function ReadVersionNotesFromTemplateFile(pXls As XlsFile) As String
        Try
            If pXls Is Nothing Then Return 0
            Dim sheet As Int32 = pXls.ActiveSheet
            pXls.ActiveSheetByName = "<#Config>"
            Dim VersionNotes = StrUtilities.DNz(pXls.GetCellValue(2, 3), String.Empty)
            pXls.ActiveSheet = sheet
            Return VersionNotes
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Version last recorded for the key in the TVE repository, or 0 when none is stored.
    ''' </summary>
    Private Shared Function GetCurrentTemplateVersion(ByVal _templateName As String) As Int32
        Dim r As New RFMSCRepository("TVE")
        Return StrUtilities.DNz(r.LoadFromRepository(_templateName, False), 0).ToInteger
    End Function
    ''' <summary>
    ''' Records the workbook's B2 version as the key's current TVE version and writes an audit entry
    ''' under Template_History. Version 7 with note "Fixed totals" gives "Version 00007.Fixed
    ''' totals. File '&lt;path&gt;'"; an empty note is replaced by the C2 hint.
    ''' </summary>
    Private Shared Sub UpdateTemplateHistory(pXls As XlsFile, ByVal key As String)
        Dim Version As Int32 = ReadVersionFromTemplateFile(pXls)
        Dim VersionNotes As String = ReadVersionNotesFromTemplateFile(pXls)
        Dim r As New RFMSCRepository("TVE")
        r.SaveToRepository(key, Version, False)
        ALOG.Log("Template_History", key, String.Format("Version {0:00000}.{2}. File '{1}'", Version, pXls.ActiveFileName, StrUtilities.Nz(VersionNotes, "No version note found in cell C2")), "Upload")

    End Sub
    ''' <summary>
    ''' Lists the Template_History entries written by UpdateTemplateHistory for the template code,
    ''' mapping the timestamp to _Code, the workstation to _LookUp and the audit text to
    ''' _Description.
    ''' </summary>
    Public Shared Function GetTemplateHistory(ByVal Info As TMPLInfo) As List(Of SimpleInfo)
        Dim lg = ALOGInfoList.GetLogForCategoryAndKey("Template_History", Info.TemplateCode)
        Return (From x As ALOGInfo In lg
                Select New SimpleInfo With {._Code = String.Format("{0:yyyy-MM-dd HH:mm:ss}", x.TimeStamp), ._LookUp = x.Workstation, ._Description = x.AuditDataAsString()}).ToList
    End Function
    ''' <summary>
    ''' Uploads a template file from disk only when its B2 version is above the stored one: with 3
    ''' in TVE, a file saying 3 is refused and one saying 4 is saved. The file's last-write date and
    ''' time are held in _fileDate and _fileTime only for the SaveTemplate call, then reset so later
    ''' saves don't reuse them.
    ''' </summary>
    Public Sub UploadFile(ByVal FileName As String)
        If My.Computer.FileSystem.FileExists(FileName) Then
            Dim _xls As New XlsFile(False)
            _xls.Open(FileName)
            ' Same key derivation that SaveTemplate applies, so the version check and the stored
            ' row refer to one key.
            Dim ShortFileName = Regex.Replace(velvatix.Helper.StrUtilities.ShortFileName(FileName, True), "\.template", String.Empty, RegexOptions.IgnoreCase)
            Dim NewVersion As Int32 = ReadVersionFromTemplateFile(_xls)
            Dim OldVersion As Int32 = GetCurrentTemplateVersion(ShortFileName)
            If NewVersion = 0 Then
                ExceptionThower.BusinessRuleStop("Please assign the template version in sheet <#config>, cell B2. ")
            ElseIf NewVersion <= OldVersion Then
                ExceptionThower.BusinessRuleStop("The current version number of the template '{0}' is '{1}'. Please update version number of your template file", ShortFileName, OldVersion)
            Else
                Dim d As Date = My.Computer.FileSystem.GetFileInfo(FileName).LastWriteTime
                _fileDate = d.ToSunDate
                _fileTime = String.Format("{0:HHmmss}", d)
                SaveTemplate(_xls, StrUtilities.ShortFileName(FileName, True))
                _fileDate = String.Empty
                _fileTime = String.Empty
            End If
        Else
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("File {0} doesn't exists"), FileName)
        End If
    End Sub

    ''' <summary>
    ''' Reverses SaveTemplate's encoding by decompressing, Base64-decoding and opening the result.
    ''' It reads from the table picked by TBL and returns Nothing, after logging, when no content is
    ''' stored.
    ''' </summary>
    Public Function LoadTemplate(ByVal key As String) As XlsFile
        Dim _xls As XlsFile = Nothing
        Dim Z As String = LoadFromRepository(key, False)
        If Not String.IsNullOrEmpty(Z) Then
            Dim RFMS_ConvertedBack = Compressor.Decompress(Z)

            Using ms As New MemoryStream(System.Convert.FromBase64String(RFMS_ConvertedBack))
                _xls = New XlsFile(True)
                _xls.Open(ms)
            End Using
        Else
            TextLogger.Log("Template {0} does not exits on server", key)
        End If
        Return _xls
    End Function
    ''''' <summary>
    ''''' Deletes template from server 
    ''''' </summary>
    ''''' <param name="key"></param>
    ''''' <remarks></remarks>
    Public Sub DeleteTemplate(ByVal key As String)
        ' Removes only the row under the current TBL. FLB backups and the TVE version remain, so a
        ' later upload of the same key still needs a version above the old one.
        Dim X As New XElement("Script")
        With X
            .Add(<![CDATA[
                             DELETE velvatix_RFMSC WHERE VELVATIX_DB=']]>)
            .Add(SqlText(_DTB))
            .Add(<![CDATA[' AND VELVATIX_TB=']]>)
            .Add(TBL)
            .Add(<![CDATA[' AND KEY_FIELDS=']]>)
            .Add(SqlText(key))
            .Add(<![CDATA['
                         ]]>)
        End With
        Dim SQL As String = X.Value.Trim
        SQLCommander.RunInsertUpdate(SQL, "", 0)
        ALOG.Log(GetType(TMPLInfo).ToString, "Deleted", String.Format("User {0} has deleted template '{1}'", velvatix.Helper.Context.velvatixContext.CurrentUserCode(), key), "Delete")
    End Sub
    ''' <summary>
    ''' Loads a single backup row. The key must be the full key written by BackupTemplate, including
    ''' the version and timestamp suffix. Returns Nothing when no such row exists.
    ''' </summary>
    Public Shared Function LoadBackupTemplate(ByVal key As String) As XlsFile
        Dim F As New FlexcelRepository() With {._backup = True}
        Dim _xls As XlsFile = Nothing

        Dim Z As String = F.LoadFromRepository(key, False)
        If String.IsNullOrEmpty(Z) Then Return Nothing

        Using ms As New MemoryStream(System.Convert.FromBase64String(velvatix.Helper.Compressor.Decompress(Z)))
            _xls = New XlsFile(True)
            _xls.Open(ms)
        End Using
        Return _xls
    End Function
    ''' <summary>
    ''' When the requested version equals the current TVE version, this returns the live FLX
    ''' workbook. Otherwise it returns every FLB row whose key starts with template + v + the
    ''' five-digit version, e.g. Sales and 3 give LIKE N'Salesv00003%'. That backup holds what was
    ''' stored while version 3 was current, because BackupTemplate labels it before the version is
    ''' raised. Both queries use the current BE code, not an instance _DTB.
    ''' </summary>
    Public Shared Function LoadBackupTemplates(ByVal template As String, ByVal version As Int32) As List(Of XlsFile)
        Dim SQL As String = String.Empty
        If version = GetCurrentTemplateVersion(template) Then
            Dim X As New XElement("Script")
            With X
                .Add(<![CDATA[SELECT [PSM_DATA] FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_DB]=']]>)
                .Add(SqlText(velvatix.Helper.Context.velvatixContext.CurrentBECode))
                .Add(<![CDATA[' AND [VELVATIX_TB]=']]>)
                .Add("FLX")
                .Add(<![CDATA[' AND [KEY_FIELDS] = N']]>)
                .Add(SqlText(template))
                .Add(<![CDATA[']]>)

            End With
            SQL = X.Value
        Else
            Dim likeString As String = String.Format("{0}v{1:00000}", template, version)
            Dim X As New XElement("Script")
            With X
                .Add(<![CDATA[SELECT [PSM_DATA] FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_DB]=']]>)
                .Add(SqlText(velvatix.Helper.Context.velvatixContext.CurrentBECode))
                .Add(<![CDATA[' AND [VELVATIX_TB]=']]>)
                .Add("FLB")
                .Add(<![CDATA[' AND [KEY_FIELDS] LIKE N']]>)
                .Add(SqlText(likeString))
                .Add(<![CDATA[%']]>)

            End With
            SQL = X.Value
        End If
        Dim ListOfTemplates As New List(Of XlsFile)
        With SQLCommander.Extract(SQL, "", 0)
            ' Each row is decoded and opened as in LoadTemplate; the list is empty when nothing
            ' matches.
            For Each row As DataRow In .Rows
                Dim _xls As XlsFile = Nothing
                Dim BackupContent As String = StrUtilities.DNz(row(0), String.Empty)
                Using ms As New MemoryStream(System.Convert.FromBase64String(velvatix.Helper.Compressor.Decompress(BackupContent)))
                    _xls = New XlsFile(True)
                    _xls.Open(ms)
                End Using
                ListOfTemplates.Add(_xls)
            Next
        End With
        Return ListOfTemplates
    End Function
    ''' <summary>
    ''' Ensures a local template file exists and returns its path. It first writes the stored
    ''' template from the repository, and if there is still no file, it builds one from the embedded
    ''' DefaultTemplate resource.
    ''' </summary>
    Public Shared Function CreateTemplateIfNotExists(template As String) As String
        Dim _export_file = GetTemplateName(template)
        If My.Computer.FileSystem.FileExists(_export_file) = False Then
            Dim F As New FlexcelRepository
            If F.DataExists(template) Then
                Dim X = F.LoadTemplate(template)
                X.Save(_export_file)
            End If
        End If
        If My.Computer.FileSystem.FileExists(_export_file) = False Then
            Dim x As New XlsFile
            Dim xls() As Byte = My.Resources.DefaultTemplate
            Using MS As Stream = New MemoryStream(xls)
                x.Open(MS)
            End Using
            ' With a source sheet of 0, FlexCel inserts blank sheets; inserting before SheetCount
            ' + 1 appends one empty sheet at the end.
            x.InsertAndCopySheets(0, x.SheetCount + 1, 1)
            x.Save(_export_file)

        End If
        Return _export_file
    End Function
    ''' <summary>
    ''' The folder name is ReportTemplates_ plus the current BE code, e.g. ReportTemplates_ABC;
    ''' FileRepository turns it into the actual path.
    ''' </summary>
    Public Shared Function GetTemplateFolder() As String
        Dim Schema = velvatix.Helper.Context.velvatixContext.CurrentBECode
        Dim folder As String = String.Format("{0}_{1}", _templateFolder, Schema)
        Return FileRepository.GetTemplateFolder(folder)
    End Function
    ''' <summary>
    ''' Maps a path in the BE-specific folder to the common ReportTemplates folder, e.g.
    ''' …\ReportTemplates_ABC\Sales.template.xls to …\ReportTemplates\Sales.template.xls. It copies
    ''' only when the common file exists and the local one does not, so an existing local file is
    ''' never overwritten. If the segment is not found between backslashes, both names are equal and
    ''' nothing is copied.
    ''' </summary>
    Public Shared Sub CopyTemplateFromCommonFolder(fileName As String)
        Dim Schema = velvatix.Helper.Context.velvatixContext.CurrentBECode
        Dim templateCommonFolder As String = String.Format("{0}_{1}", _templateFolder, Schema)
        Dim commonFileName = fileName.Replace("\" & templateCommonFolder & "\", "\" & _templateFolder & "\")
        If My.Computer.FileSystem.FileExists(commonFileName) AndAlso Not My.Computer.FileSystem.FileExists(fileName) Then

            My.Computer.FileSystem.CopyFile(commonFileName, fileName)
        End If
    End Sub
    ''' <summary>
    ''' Names already ending in .template.xls or .template.xlsx are only placed in the template
    ''' folder. Otherwise the extension comes from what exists locally, preferring xlsx when _XLSX
    ''' is set and xls when not, and the preferred one is used when neither exists. For example,
    ''' with _XLSX False and only Sales.template.xlsx present, the xlsx path is returned. The
    ''' returned file need not exist.
    ''' </summary>
    Public Shared Function GetTemplateName(ByVal pTemplateName As String) As String
        Dim _LinkedTemplate As String = String.Empty
        If (pTemplateName.MatchesRegExp("\.template\.xls$|\.template\.xlsx$", True)) Then
            _LinkedTemplate = pTemplateName
            Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)

        End If


        Dim _exists_xls As Boolean = IsExistLocal_Xls_Template(pTemplateName)
        Dim _exists_xlsx As Boolean = IsExistLocal_Xlsx_Template(pTemplateName)
        If _XLSX Then
            If _exists_xlsx Then
                _LinkedTemplate = pTemplateName + ".template.xlsx"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)
            ElseIf _exists_xls Then
                _LinkedTemplate = pTemplateName + ".template.xls"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)
            Else
                _LinkedTemplate = pTemplateName + ".template.xlsx"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)

            End If
        Else
            If _exists_xls Then
                _LinkedTemplate = pTemplateName + ".template.xls"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)
            ElseIf _exists_xlsx Then
                _LinkedTemplate = pTemplateName + ".template.xlsx"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)
            Else
                _LinkedTemplate = pTemplateName + ".template.xls"
                Return My.Computer.FileSystem.CombinePath(GetTemplateFolder(), _LinkedTemplate)
            End If
        End If

    End Function
    ''' <summary>
    ''' Appends .xlsx when forced or when _XLSX is set, otherwise .xls, and places the name in the
    ''' report folder, which GetReportFolder creates if needed.
    ''' </summary>
    Public Shared Function GetReportFileName(ByVal ReportName As String, Optional ByVal ForceXLSX As Boolean = False) As String
        If ForceXLSX OrElse _XLSX Then
            TextLogger.Debug("Output as xlsx. Force xlsx={0}. Global _xlsx = {1}", ForceXLSX, _XLSX)
            ReportName = ReportName + ".xlsx"
        Else
            ReportName = ReportName + ".xls"
        End If
        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), ReportName)
        Return ReportName
    End Function
    ''' <summary>
    ''' Makes the same choice with a suffix from the current time, as in
    ''' Sales_yyyy_MM_dd_HHmmss.xlsx; two calls within the same second give the same name.
    ''' </summary>
    Public Shared Function GetReportFileNameWithTimeStamp(ByVal ReportName As String, Optional ByVal ForceXLSX As Boolean = False) As String
        If ForceXLSX OrElse _XLSX Then
            TextLogger.Debug("Output as xlsx. Force xlsx={0}. Global _xlsx = {1}", ForceXLSX, _XLSX)
            ReportName = String.Format("{0}_{1:yyyy_MM_dd_HHmmss}.{2}", ReportName, Now, "xlsx")
        Else
            ReportName = String.Format("{0}_{1:yyyy_MM_dd_HHmmss}.{2}", ReportName, Now, "xls")
        End If
        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), ReportName)
        Return ReportName
    End Function
    ''' <summary>
    ''' Reports subfolder of the user folder, created on demand. A creation failure is logged and
    ''' flushed before it is rethrown to the caller.
    ''' </summary>
    Public Shared Function GetReportFolder() As String
        Dim folder As String
        folder = FileRepository.UserFolder
        folder = My.Computer.FileSystem.CombinePath(folder, _reportFolder)
        If My.Computer.FileSystem.DirectoryExists(folder) = False Then
            Try
                TextLogger.Log("Attempt to create folder {0}", folder)
                My.Computer.FileSystem.CreateDirectory(folder)
            Catch ex As Exception
                TextLogger.Log(ex)
                TextLogger.Flush()
                Throw
            End Try
        End If
        Return folder
    End Function
    ''' <summary>
    ''' Images subfolder under the report folder, created and error-handled the same way.
    ''' </summary>
    Public Shared Function GetReportImageFolder() As String
        Dim reportFolder As String = GetReportFolder()
        Dim imageFolder As String = My.Computer.FileSystem.CombinePath(reportFolder, "Images")
        If My.Computer.FileSystem.DirectoryExists(imageFolder) = False Then
            Try
                TextLogger.Log("Attemp to create folder {0}", imageFolder)
                My.Computer.FileSystem.CreateDirectory(imageFolder)
            Catch ex As Exception
                TextLogger.Log(ex)
                TextLogger.Flush()
                Throw
            End Try
        End If
        Return imageFolder

    End Function

    ''' <summary>
    ''' Checks only the current BE template folder; GetTemplateName uses this and the xlsx check to
    ''' pick the extension.
    ''' </summary>
    Private Shared Function IsExistLocal_Xls_Template(ByVal pTemplateName As String) As Boolean
        Dim _import_file As String = My.Computer.FileSystem.CombinePath(GetTemplateFolder(), pTemplateName + ".template.xls")
        Return My.Computer.FileSystem.FileExists(_import_file)
    End Function


    Private Shared Function IsExistLocal_Xlsx_Template(ByVal pTemplateName As String) As Boolean
        Dim _import_file As String = My.Computer.FileSystem.CombinePath(GetTemplateFolder(), pTemplateName + ".template.xlsx")
        Return My.Computer.FileSystem.FileExists(_import_file)
    End Function


    ''' <summary>
    ''' Output name in template format: .xltx when _XLSX is set, .xlt otherwise; unlike
    ''' GetReportFileName there is no force flag.
    ''' </summary>
    Public Shared Function GetReportFileName_Xlt(ByVal ReportName As String) As String
        If _XLSX Then
            ReportName = ReportName + ".xltx"
        Else
            ReportName = ReportName + ".xlt"
        End If

        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), ReportName)
        Return ReportName
    End Function
    Public Shared Function GetReportHtmFileName(ByVal ReportName As String) As String
        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), ReportName + ".htm")
        Return ReportName
    End Function
    Public Shared Function GetReportHtmFileNameWithTimeStamp(ByVal ReportName As String) As String
        ' The format indexes are {0} for the name, {2} for the time and {1} for the extension,
        ' giving name_yyyy_MM_dd_HHmmss.htm.
        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), String.Format("{0}_{2:yyyy_MM_dd_HHmmss}.{1}", ReportName, "htm", Now))
        Return ReportName
    End Function

    Public Shared Function GetReportPdfFileNameWithTimeStamp(ByVal ReportName As String) As String
        ReportName = My.Computer.FileSystem.CombinePath(GetReportFolder(), String.Format("{0}_{2:yyyy_MM_dd_HHmmss}.{1}", ReportName, "pdf", Now))
        Return ReportName
    End Function
    ''' <summary>
    ''' With _KeepReportDays above 0, this deletes top-level files in the report folder created
    ''' before midnight that many days back. With 1, a file created yesterday afternoon survives and
    ''' one from the day before is removed. Subfolders such as Images are not scanned. With 0 or
    ''' less, the whole folder and its contents are removed. Any exception ends the cleanup and is
    ''' logged without its details.
    ''' </summary>
    Public Shared Sub RemoveOldReport()
        Try
            If _KeepReportDays > 0 Then
                Dim Files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(GetReportFolder())

                For Each file As String In Files
                    Dim fileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(file)
                    If fileInfo.CreationTime < Date.Today.AddDays(-1 * _KeepReportDays) Then
                        My.Computer.FileSystem.DeleteFile(file)
                    End If
                Next
            Else
                My.Computer.FileSystem.DeleteDirectory(GetReportFolder(), FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        Catch ex As Exception
            TextLogger.Log("Clear old reports")
        End Try
    End Sub
    ''' <summary>
    ''' Pulls a template from another entity into the current BE folder. The path chosen by
    ''' GetTemplateName is rewritten from ReportTemplates_&lt;current BE&gt; to
    ''' ReportTemplates_&lt;pEntity&gt;. If a file exists there, it is copied over the local one;
    ''' otherwise the template is read from the repository with _DTB set to pEntity and saved
    ''' locally if found.
    ''' </summary>
    Public Shared Sub CopyTemplateFromEntity(ByVal pEntity As String, ByVal templateCode As String)
        Dim commonFileName = GetTemplateName(templateCode)
        Dim entityTemplateFolder As String = String.Format("{0}_{1}", _templateFolder, pEntity)
        Dim currentTemplateFolder = String.Format("{0}_{1}", _templateFolder, velvatix.Helper.Context.velvatixContext.CurrentBECode)
        Dim entityFileName = commonFileName.Replace("\" & currentTemplateFolder & "\", "\" & entityTemplateFolder & "\")
        If My.Computer.FileSystem.FileExists(entityFileName) Then
            My.Computer.FileSystem.CopyFile(entityFileName, commonFileName, True)
        Else
            Dim repo As New FlexcelRepository() With {._DTB = pEntity}
            Dim r = repo.LoadTemplate(templateCode)
            If r IsNot Nothing Then
                r.Save(commonFileName)
            End If
        End If
    End Sub
End Class
