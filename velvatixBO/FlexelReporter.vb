Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports FlexCel.XlsAdapter
Imports FlexCel.Report
Imports FlexCel.Core
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BarCode
Imports velvatix.BO.TM
Imports velvatix.BO.EAM
Imports velvatix.BO.PI
Imports velvatix.BO.SO
Imports velvatix.BO.LA
Imports velvatix.BO.HR
Imports velvatix.BO.PB
Imports velvatix.BO.RE
Imports velvatix.BO.PCM
Imports velvatix.UsrMan
Imports velvatix.BO.Apps
Imports velvatix.BO.PS
Imports velvatix.BO.CSM
Imports velvatix.BO.FA
Partial Public Class FlexelReporter
    ''' <summary>
    ''' When True, every reporter instance that saves through RuntoFile replaces the results of the
    ''' listed custom worksheet functions with plain values before saving. The field is Shared and
    ''' Public, so changing it affects all later runs in the process.
    ''' </summary>
    Private Shared _cacheReportTemplate As Boolean = True
    ''' <summary>
    ''' RuntoFile ORs this Shared flag with the per-instance _convert2Value. Either one being True
    ''' turns on the formula-to-value conversion, and while it is on, the .xls prefix rewrite in the
    ''' ElseIf branch is skipped.
    ''' </summary>
    Public Shared _formular2Value As Boolean = True
    ''' <summary>
    ''' Per-instance counterpart of _formular2Value. RuntoFile ORs the two, so setting either one to
    ''' True is enough to convert the custom-function formulas to values.
    ''' </summary>
    Private _convert2Value As Boolean = False
    Private ReplaceNull As Boolean
    ''' <summary>
    ''' Server folder that AutoDownloadTemplateIfNeeded falls back to when the template is not
    ''' stored in the database repository. It looks for "&lt;TemplateID&gt;.template.xls", or the
    ''' .xlsx form when the XLSX setting is on. When this is empty, the template is copied from the
    ''' common folder instead.
    ''' </summary>
    Public Shared _ServerReportTemplatesFolder As String = String.Empty

    ''' <summary>
    ''' Load_UserTable reads these prefixes and keys from a "User table" tag's parameter text to
    ''' pick a data source. The prefixed strings are stripped before the remaining text is used as a
    ''' query or UTD identifier.
    ''' </summary>
    Private Const STR_VelvatixQD_ As String = "velvatixQD_"
    Private Const STR_VelvatixUTD_ As String = "velvatixUTD_"
    Private Const STR_UTD As String = "UTD"
    Private Const STR_QD As String = "QD"
#Region "Constructors"
    ''' <summary>
    ''' Set by GetTemplateCloneFromCache from the template file's extension. RuntoFile passes it on
    ''' so the timestamped output file name gets a matching format.
    ''' </summary>
    Private _isXLSXTemplate As Boolean = False
    ''' <summary>
    ''' The workbook that the Run methods hand to FlexCelReport.Run. Run fills it in place, so after
    ''' a run it holds the generated report, and that object is what gets saved or returned through
    ''' Output. One CreateReportInMemory overload assigns a caller's workbook here directly.
    ''' </summary>
    Private _templateFile As XlsFile = Nothing
    ''' <summary>
    ''' Input tables for one run, filled by the Create* factories before a Run method is called.
    ''' AddParameterSheet gives each table its own sheet. SetReportValues reads the table whose leaf
    ''' name is "Parameters". Load_UserTable skips a user table whose name matches one of these
    ''' tables.
    ''' </summary>
    Public _dataTables As New List(Of DataTable)
    ''' <summary>
    ''' Declared WithEvents so that _report_GetImageData and Load_UserTable receive this report's
    ''' GetImageData and UserTable events while Run is executing.
    ''' </summary>
    Private WithEvents _report As FlexCelReport = Nothing
    Private _templateID As String = String.Empty
    ''' <summary>
    ''' These function objects are kept in fields, unlike the other report functions, because
    ''' SetReportFunctions constructs them with the list of input tables.
    ''' </summary>
    Private _FindUp As FindUp_Imp
    Private _FindDown As FindDown_Imp
    Private _CSum As CSum_Imp
    Private _MatchSeqPattern As MatchSeqPattern_Imp
    ''' <summary>
    ''' Private constructor; the Shared Create* methods build an instance, fill _dataTables and then
    ''' call one Run method. A template ID that StrUtilities.Nz treats as missing becomes
    ''' "NoTemplate", whereas the TemplateID setter maps a missing value to String.Empty.
    ''' </summary>
    Private Sub New(pTemplateID As String)
        _templateID = StrUtilities.Nz(pTemplateID, "NoTemplate")
        ' FlexCelReport(True) lets the report overwrite existing output files.
        _report = New FlexCelReport(True)
    End Sub

    ''' <summary>
    ''' Runs once, before the class is first used. It registers the workbook-level user-defined
    ''' functions with Global scope, so FlexCel can calculate these custom functions in any XlsFile,
    ''' not only tmpFile. Each function is registered first under its bare name and then, below,
    ''' under the two namespaced aliases.
    ''' </summary>
    Shared Sub New()
        Dim tmpFile As New XlsFile()
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New TT_VELSARIA_EB("TT_VELSARIA_EB"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New AG_SMLK("AG_SMLK"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New VISION_VELSARIA_EB("VISION_VELSARIA_EB"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SLookup("SLookup"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SDate("SDate"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DateOffset("DateOffset"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDateOffset("WDateOffset"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DayCount("DayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDayCount("WDayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New HDayCount("HDayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ADayCount("ADayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SPeriod("SPeriod"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New STime("STime"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Conv2BA("Conv2BA"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ConvRate("ConvRate"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SValue("SValue"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New NextSeqNo("NextSeqNo"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Vni2Uni("Vni2Uni"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_EN("Read_EN"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_RU("Read_RU"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VN("Read_VN"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VNI("Read_VNI"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New PriceBook("PriceBook"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ProgressiveProduct("ProgressiveProduct"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SConv("SConv"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ToBase36("ToBase36"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New FromBase36("FromBase36"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Setting("Setting"))

        ' The same implementations are registered again under the namespaced name and its "_XLL."
        ' add-in form. Workbooks whose formulas were saved with either prefix still resolve here,
        ' and these are the prefixes that RuntoFile and Remove_XLL_InVELSARIAFormula rewrite.
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New TT_VELSARIA_EB("SoldeLio.Functions.TT_VELSARIA_EB"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New TT_VELSARIA_EB("_XLL.SoldeLio.Functions.TT_VELSARIA_EB"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SLookup("SoldeLio.Functions.SLookup"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SLookup("_XLL.SoldeLio.Functions.SLookup"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SDate("SoldeLio.Functions.SDate"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SDate("_XLL.SoldeLio.Functions.SDate"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DateOffset("SoldeLio.Functions.DateOffset"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DateOffset("_XLL.SoldeLio.Functions.DateOffset"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDateOffset("SoldeLio.Functions.WDateOffset"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDateOffset("_XLL.SoldeLio.Functions.WDateOffset"))




        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DayCount("SoldeLio.Functions.DayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New DayCount("_XLL.SoldeLio.Functions.DayCount"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDayCount("SoldeLio.Functions.WDayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New WDayCount("_XLL.SoldeLio.Functions.WDayCount"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New HDayCount("SoldeLio.Functions.HDayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New HDayCount("_XLL.SoldeLio.Functions.HDayCount"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ADayCount("SoldeLio.Functions.ADayCount"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ADayCount("_XLL.SoldeLio.Functions.ADayCount"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SPeriod("SoldeLio.Functions.SPeriod"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SPeriod("_XLL.SoldeLio.Functions.SPeriod"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New STime("SoldeLio.Functions.STime"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New STime("_XLL.SoldeLio.Functions.STime"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SValue("SoldeLio.Functions.SValue"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SValue("_XLL.SoldeLio.Functions.SValue"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Conv2BA("SoldeLio.Functions.Conv2BA"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Conv2BA("_XLL.SoldeLio.Functions.Conv2BA"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ConvRate("SoldeLio.Functions.ConvRate"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ConvRate("_XLL.SoldeLio.Functions.ConvRate"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New NextSeqNo("SoldeLio.Functions.NextSeqNo"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New NextSeqNo("_XLL.SoldeLio.Functions.NextSeqNo"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Vni2Uni("SoldeLio.Functions.Vni2Uni"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Vni2Uni("_XLL.SoldeLio.Functions.Vni2Uni"))


        ' The "_XLL." aliases of the Read_* functions are registered in upper case, which matches
        ' the upper-case text that the .xls rewrite in RuntoFile searches for.
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_EN("SoldeLio.Functions.Read_EN"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_EN("_XLL.SOLDELIO.FUNCTIONS.READ_EN"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_RU("SoldeLio.Functions.Read_RU"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_RU("_XLL.SOLDELIO.FUNCTIONS.READ_RU"))



        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VN("SoldeLio.Functions.Read_VN"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VN("_XLL.SOLDELIO.FUNCTIONS.READ_VN"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VNI("SoldeLio.Functions.Read_VNI"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Read_VNI("_XLL.SOLDELIO.FUNCTIONS.READ_VNI"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New AG_SMLK("SoldeLio.Functions.AG_SMLK"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New AG_SMLK("_XLL.SoldeLio.Functions.AG_SMLK"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New VISION_VELSARIA_EB("SoldeLio.Functions.VISION_VELSARIA_EB"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New VISION_VELSARIA_EB("_XLL.SoldeLio.Functions.VISION_VELSARIA_EB"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New PriceBook("SoldeLio.Functions.PriceBook"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New PriceBook("_XLL.SoldeLio.Functions.PriceBook"))

        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ProgressiveProduct("SoldeLio.Functions.ProgressiveProduct"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ProgressiveProduct("_XLL.SoldeLio.Functions.ProgressiveProduct"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SConv("SoldeLio.Functions.SConv"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New SConv("_XLL.SoldeLio.Functions.SConv"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Setting("SoldeLio.Functions.Setting"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New Setting("_XLL.SoldeLio.Functions.Setting"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ToBase36("SoldeLio.Functions.ToBase36"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New ToBase36("_XLL.SoldeLio.Functions.ToBase36"))


        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New FromBase36("SoldeLio.Functions.FromBase36"))
        tmpFile.AddUserDefinedFunction(TUserDefinedFunctionScope.[Global], TUserDefinedFunctionLocation.Internal, New FromBase36("_XLL.SoldeLio.Functions.FromBase36"))


    End Sub
#End Region

    ''' <summary>
    ''' Drops the whole template cache by setting the reference to Nothing without taking _thelock.
    ''' The next GetTemplateDictionary call creates a new, empty dictionary. Clones already handed
    ''' out are not affected.
    ''' </summary>
    Public Shared Sub InvalidateTemplateCached()
        _templateDictionary = Nothing
    End Sub
    ''' <summary>
    ''' Removes one template from the cache so the next run reloads it from disk. It calls
    ''' GetTemplateDictionary while already holding _thelock; SyncLock is re-entrant on the same
    ''' thread, so this does not deadlock.
    ''' </summary>
    Public Shared Sub InvalidateTemplateCached(TemplateID As String)
        SyncLock _thelock
            If GetTemplateDictionary.ContainsKey(TemplateID) Then
                GetTemplateDictionary.Remove(TemplateID)
            End If
        End SyncLock
    End Sub
#Region "TemplateFile Caching"
    ''' <summary>
    ''' Maps a template ID to its parsed workbook. Callers get CloneXls copies, so the cached
    ''' instance stays unmodified by report runs.
    ''' </summary>
    Private Shared _templateDictionary As Dictionary(Of String, XlsFile) = Nothing
    Private Shared _thelock As New Object
    ''' <summary>
    ''' Serialises the slow miss path (download, open or create, save). _thelock is held only for
    ''' the short dictionary reads and writes, so lookups are not blocked by a template load.
    ''' </summary>
    Private Shared _theaddlock As New Object 'avoid reading file template more than ones

    ''' <summary>
    ''' Creates the dictionary lazily under _thelock. This is what lets InvalidateTemplateCached()
    ''' simply set the field to Nothing.
    ''' </summary>
    Private Shared Function GetTemplateDictionary() As Dictionary(Of String, XlsFile)
        SyncLock _thelock
            If _templateDictionary Is Nothing Then
                _templateDictionary = New Dictionary(Of String, XlsFile)
            End If
            Return _templateDictionary
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns a private copy of the template for TemplateID. On a desktop client (IsWebClient
    ''' False) the whole cache is cleared on each call, so template edits on disk are picked up at
    ''' once. Web clients keep cached workbooks until one of the InvalidateTemplateCached overloads
    ''' is called.
    ''' </summary>
    Private Function GetTemplateCloneFromCache() As XlsFile
        If Not Context.velvatixContext.IsWebClient Then
            SyncLock _thelock
                GetTemplateDictionary.Clear()
            End SyncLock
        End If
        Dim tmpDictionary As Dictionary(Of String, XlsFile) = GetTemplateDictionary()
        Dim theReturnTemplate As XlsFile = Nothing
        Dim isCached As Boolean
        SyncLock _thelock
            isCached = tmpDictionary.TryGetValue(TemplateID, theReturnTemplate)
        End SyncLock
        ' On a cache hit _isXLSXTemplate is recomputed from the template file name, because it is
        ' an instance field and this reporter has not set it yet.
        If isCached Then
            _isXLSXTemplate = FlexcelRepository.GetTemplateName(TemplateID).EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)
        Else
            ' The cache is not re-checked after entering _theaddlock. A second thread that missed
            ' at the same time therefore loads the file again, but the ContainsKey test below
            ' keeps the first entry.
            SyncLock _theaddlock
                Dim tmpTemplateName As String
                Dim newXlsFile As New XlsFile(True)
                AutoDownloadTemplateIfNeeded()
                tmpTemplateName = FlexcelRepository.GetTemplateName(TemplateID)
                _isXLSXTemplate = tmpTemplateName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)
                theReturnTemplate = New XlsFile
                ' With no template file on disk, a workbook is built from the embedded
                ' DefaultTemplate resource and saved to the template path, so the next run finds a
                ' real file.
                If Not My.Computer.FileSystem.FileExists(tmpTemplateName) Then
                    Dim _templateData As Byte() = My.Resources.DefaultTemplate
                    Using stream As New IO.MemoryStream(_templateData)
                        theReturnTemplate.Open(stream)
                    End Using
                    ' Inserts sheets after the existing ones. The count comes from
                    ' _dataTables.Count through MakeSureGreaterThan(1), so AddParameterSheet has a
                    ' sheet for each table starting at sheet 2. With a query table plus a
                    ' Parameters table, they land on sheets 2 and 3.
                    theReturnTemplate.InsertAndCopySheets(0, theReturnTemplate.SheetCount + 1, _dataTables.Count.MakeSureGreaterThan(1))
                    AddParameterSheet(theReturnTemplate)
                    theReturnTemplate.Save(tmpTemplateName)
                Else
                    theReturnTemplate.Open(tmpTemplateName)
                End If
                SyncLock _thelock
                    If Not GetTemplateDictionary.ContainsKey(TemplateID) Then
                        GetTemplateDictionary.Add(TemplateID, theReturnTemplate)
                    End If
                End SyncLock
            End SyncLock
        End If
        ' theReturnTemplate is Nothing only if the dictionary held a Nothing value. In that case
        ' an empty workbook is returned instead of failing on CloneXls.
        If theReturnTemplate Is Nothing Then
            Return New XlsFile(True)
        End If
        ' The clone is what Run fills in, which keeps the cached template intact for the next
        ' report with the same ID.
        Return theReturnTemplate.CloneXls
    End Function
#End Region
#Region "Identifier"

    Public Property TemplateID() As String
        Get
            Return _templateID
        End Get
        Set(ByVal value As String)
            ' Unlike the constructor, the setter stores String.Empty rather than "NoTemplate" when
            ' StrUtilities.Nz treats the value as missing.
            _templateID = StrUtilities.Nz(value, String.Empty)
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Lays out a generated template with one sheet per input table. The counter starts at 1 and is
    ''' incremented before use, so the first table goes to sheet 2 and sheet 1 of the default
    ''' template is left as it is. A table whose leaf name is "Parameters" gets a fixed filter
    ''' layout; any other table gets a generic header-plus-detail band.
    ''' </summary>
    Private Sub AddParameterSheet(xls As FlexCel.XlsAdapter.XlsFile)
        If xls Is Nothing Then Return
        Dim i As Integer = 1
        For Each dt As DataTable In _dataTables
            i += 1
            If dt.TableName.Leaf = "Parameters" Then
                xls.ActiveSheet = i
                xls.SheetName = "Parameters"
                ' FlexCel treats a range named "__<table>__" as a band that repeats once per row
                ' of that table. The formula string sets the band to row 8, columns A to D, which
                ' is where the Parameters tags are written below.
                Dim ndt As New TXlsNamedRange("__Parameters__", 0, 2, 8, 1, 8, 1, 0, "='Parameters'!$A$8:$D$8")
                xls.SetNamedRange(ndt)

                Dim f As TFlxFormat = xls.GetCellVisibleFormatDef(2, 1)
                ' Size20 is measured in twentieths of a point, so 320 gives a 16-point title.
                f.Font.Size20 = 320
                f.Font.Color = System.Drawing.Color.FromArgb(51, 51, 51)
                f.Font.Style = TFlxFontStyles.Bold
                f.Font.Family = 2
                xls.SetCellFormat(2, 1, xls.AddFormat(f))
                ' The "<#Row Height(Autofit)>" tag makes FlexCel fit the title row height when the
                ' report runs.
                xls.SetCellValue(2, 1, "Parameters<#Row Height(Autofit)>")

                f = xls.GetCellVisibleFormatDef(6, 1)
                f.Font.Color = System.Drawing.Color.FromArgb(51, 51, 51)
                f.Font.Style = TFlxFontStyles.Bold
                f.Font.Family = 2
                f.Borders.Left.Style = TFlxBorderStyle.Thin
                f.Borders.Left.Color = System.Drawing.Color.FromArgb(0, 128, 128)
                f.Borders.Top.Style = TFlxBorderStyle.Thin
                f.Borders.Top.Color = System.Drawing.Color.FromArgb(0, 128, 128)
                f.Borders.Bottom.Style = TFlxBorderStyle.Thin
                f.Borders.Bottom.Color = System.Drawing.Color.FromArgb(0, 128, 128)
                ' The style built from row 6's format is applied to the header cells A7:D7, which
                ' label the four columns of the row 8 band.
                xls.SetCellFormat(7, 1, 7, 4, xls.AddFormat(f))
                xls.SetCellValue(7, 1, "Code")
                xls.SetCellValue(7, 2, "Description")
                xls.SetCellValue(7, 3, "From")
                xls.SetCellValue(7, 4, "To")


                ' The format read back from A7 already carries the header borders just applied, so
                ' rows 4 and 5 (columns A and B) get the same bold, bordered look.
                f = xls.GetCellVisibleFormatDef(7, 1)
                f.Font.Color = System.Drawing.Color.FromArgb(51, 51, 51)
                f.Font.Style = TFlxFontStyles.Bold
                f.Font.Family = 2
                xls.SetCellFormat(4, 1, 5, 2, xls.AddFormat(f))

                xls.SetCellValue(4, 1, "Database")
                ' <#DTB> and <#LDG> are filled from the values that SetReportValues registers
                ' under those names.
                xls.SetCellValue(4, 2, "<#DTB>")
                xls.SetCellValue(5, 1, "Ledger")
                xls.SetCellValue(5, 2, "<#LDG>")


                ' Row 8 is the band row. Each tag binds one column of the Parameters table, so
                ' FlexCel writes one line per filter and autofits the column widths.
                xls.SetCellValue(8, 1, "<#Parameters.MyCode><#Column Width(Autofit)>")
                xls.SetCellValue(8, 2, "<#Parameters.Description><#Column Width(Autofit)>")
                xls.SetCellValue(8, 3, "<#Parameters.FilterFrom><#Column Width(Autofit)>")
                xls.SetCellValue(8, 4, "<#Parameters.FilterTo><#Column Width(Autofit)>")

            Else
                xls.ActiveSheet = i
                xls.SheetName = dt.TableName.Leaf
                Dim colCount As Integer = dt.Columns.Count
                ' The band name is built from NormalizeTableName, while the sheet name uses the
                ' unnormalised leaf. The template tags below must use the normalised form, for
                ' example "Trial-Bal 1" becomes "TrialBal1".
                Dim colrname As New TXlsNamedRange("__" + NormalizeTableName(dt.TableName) + "__", 0, 2, 3, 1, 3, 17, 0, String.Format("='{0}'!$A$4:$A$4", xls.SheetName))
                xls.SetNamedRange(colrname)

                xls.SetCellValue(1, 1, "<#Name><#format cell(TitleRow)>")
                ' "<#T.**>" in row 3 expands to the column captions and "<#T.*>" in row 4 to every
                ' column's values, so this layout works for a table of any shape.
                xls.SetCellValue(3, 1, "<#" + NormalizeTableName(dt.TableName) + ".**><#format cell(HeaderRow)>")
                xls.SetCellValue(4, 1, "<#" + NormalizeTableName(dt.TableName) + ".*><#format cell(NormalRow)><#Column Width(Autofit)>")
                xls.SetAutoFilter(3, 1, 1)
            End If
        Next

    End Sub

    ''' <summary>
    ''' On web clients only, deletes report images in the image folder whose file names start with
    ''' the template ID, so images from an older template version are not reused. The pattern is a
    ''' plain prefix: clearing "INV" also removes files of a template named "INV2". File errors are
    ''' logged, not thrown.
    ''' </summary>
    Private Sub ClearCachedImages(_templateID As String)
        If Context.velvatixContext.IsWebClient Then
            Try
                Dim tmpFolder As String = FlexcelRepository.GetReportImageFolder
                Dim saveFiles As String() = _
                    New String() {String.Format("{0}*", _templateID)}
                For Each fi As String In My.Computer.FileSystem.GetFiles _
                    (tmpFolder, FileIO.SearchOption.SearchTopLevelOnly, saveFiles)
                    My.Computer.FileSystem.DeleteFile(fi)
                Next
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the local template file. It does so only when the Always_Check_New_Template
    ''' setting is on or no local file exists. The sources are tried in a fixed order: the database
    ''' repository, then the server folder, then the common folder.
    ''' </summary>
    Private Sub AutoDownloadTemplateIfNeeded()
        Try
            TextLogger.Debug("Alway check new template: {0}", SettingsProvider.Always_Check_New_Template)

            Dim localTemplateName As String = FlexcelRepository.GetTemplateName(TemplateID)
            TextLogger.Debug("Local template: {0}", localTemplateName)

            If SettingsProvider.Always_Check_New_Template OrElse Not My.Computer.FileSystem.FileExists(localTemplateName) Then
                Dim RepositoryObj As New FlexcelRepository
                ' If the database holds this template, it is downloaded when the local file is
                ' missing or when the stored timestamp compares greater than the local file's
                ' write time. Both sides are strings here (the second formatted by
                ' ToDateTimeString), so the test follows their text order.
                If RepositoryObj.DataExists(TemplateID) Then
                    Dim templateTime As String = RepositoryObj.GetTimeStamp(TemplateID)
                    TextLogger.Debug("Database template time: {0}", templateTime)
                    Dim localFileTime As String = String.Empty
                    Dim localFinfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(localTemplateName)
                    If localFinfo.Exists Then
                        TextLogger.Debug("Local template time: {0}", localFinfo.LastWriteTime.ToDateTimeString)
                    End If
                    If localFinfo.Exists = False OrElse templateTime > localFinfo.LastWriteTime.ToDateTimeString Then
                        Dim template As XlsFile = RepositoryObj.LoadTemplate(TemplateID)
                        ' The output format follows the local file name's extension, so an .xlsx
                        ' template name gets an Xlsx file and anything else gets Xls.
                        If localTemplateName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
                            localTemplateName = CStr(template.SaveXlsToFile(localTemplateName, TFileFormats.Xlsx))
                        Else
                            localTemplateName = CStr(template.SaveXlsToFile(localTemplateName, TFileFormats.Xls))
                        End If
                        ' Images rendered from the previous template are removed after the new
                        ' template has been written.
                        ClearCachedImages(TemplateID)
                        TextLogger.Debug("Download newer template from database")
                    End If
                Else
                    'if not set to database then check for newer version in _ServerReportTemplatesFolder
                    If Not String.IsNullOrEmpty(_ServerReportTemplatesFolder) Then
                        'import excel xls if exists
                        TextLogger.Debug("using server folder: {0}", _ServerReportTemplatesFolder)
                        Dim templateFileName As String = _
                            My.Computer.FileSystem.CombinePath(_ServerReportTemplatesFolder, TemplateID & ".template.xls")

                        'import excel xlsx if exists
                        If SettingsProvider.XLSX Then
                            ' The .xlsx server copy is preferred only when the XLSX setting is on
                            ' and that file exists; otherwise the .xls name is used.
                            Dim templateFileName_xlsx As String = _
                                My.Computer.FileSystem.CombinePath(_ServerReportTemplatesFolder, TemplateID & ".template.xlsx")
                            If My.Computer.FileSystem.FileExists(templateFileName_xlsx) Then
                                templateFileName = templateFileName_xlsx
                            End If
                        End If

                        Dim serverFinfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(templateFileName)
                        If serverFinfo.Exists Then
                            TextLogger.Debug("Server template time: {0}", serverFinfo.LastWriteTime.ToDateTimeString)
                            Dim localFinfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(localTemplateName)
                            ' The server copy is used when there is no local file or when it is
                            ' strictly newer, comparing file write times as DateTime values.
                            If Not localFinfo.Exists Then
                                My.Computer.FileSystem.CopyFile(templateFileName, localTemplateName, True)
                            Else
                                If serverFinfo.LastWriteTime > localFinfo.LastWriteTime Then
                                    TextLogger.Debug("Local template time: {0}", localFinfo.LastWriteTime.ToDateTimeString)
                                    My.Computer.FileSystem.CopyFile(templateFileName, localTemplateName, True)
                                    TextLogger.Debug("Download newer template from server")
                                End If
                            End If
                        End If
                    Else
                        ' With no server folder configured, the template is copied from the common
                        ' folder instead.
                        FlexcelRepository.CopyTemplateFromCommonFolder(localTemplateName)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed. The caller then carries on with whatever local
            ' file exists, and GetTemplateCloneFromCache builds a default template if there is
            ' none.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the embedded barcode workbook to the template path for profileID. An existing file is
    ''' left untouched, so a customised barcode template survives repeated calls.
    ''' </summary>
    Public Shared Sub InstallBarCodeTemplate(profileID As String)
        Dim templateFileName As String = FlexcelRepository.GetTemplateName(profileID)
        If Not My.Computer.FileSystem.FileExists(templateFileName) Then
            Dim _templateData As Byte() = My.Resources.BarCode_template
            Using stream As New IO.MemoryStream(_templateData)
                Dim iFile As New XlsFile(True)
                iFile.Open(stream)
                iFile.Save(templateFileName)
            End Using
        End If
    End Sub

#Region "set report functions"
    ''' <summary>
    ''' Caches the current user's ODInfo in Csla's ClientContext under "&lt;user code&gt;_ODInfo".
    ''' Only the first call for a user loads it from ODInfoList.
    ''' </summary>
    Private Shared Function GetODInfo() As velvatix.UsrMan.ODInfo
        Dim ODInfoKey As String = Context.velvatixContext.CurrentUserCode + "_ODInfo"
        Dim tmpODInfo As velvatix.UsrMan.ODInfo = CType(Csla.ApplicationContext.ClientContext(ODInfoKey), velvatix.UsrMan.ODInfo)
        If tmpODInfo Is Nothing Then
            tmpODInfo = UsrMan.ODInfoList.GetODInfo(Context.velvatixContext.CurrentUserCode)
            Csla.ApplicationContext.ClientContext(ODInfoKey) = tmpODInfo
        End If
        Return tmpODInfo
    End Function
    ''' <summary>
    ''' Registers the fixed report variables that templates read with tags such as &lt;#Name&gt;,
    ''' &lt;#DTB&gt; or &lt;#MyEmail&gt;. Any exception stops the remaining assignments and is only
    ''' logged, so the values set before the failure remain and the later tags have no value.
    ''' </summary>
    Private Sub SetReportValues()
        Try
            _report.SetValue("Name", TemplateID)
            _report.SetValue("UserID", Context.velvatixContext.CurrentUserCode)

            Dim tmpODInfo As UsrMan.ODInfo = GetODInfo()
            _report.SetValue("MyEmplCode", tmpODInfo.EmplCode)
            _report.SetValue("MyEmail", tmpODInfo.Email)
            _report.SetValue("MyOG", tmpODInfo.RoleId)
            _report.SetValue("MyName", tmpODInfo.Name)
            _report.SetValue("MyHomeDDB", tmpODInfo.DefaultDashboard)

            'Database Info
            _report.SetValue("DTB", Context.velvatixContext.CurrentBECode)
            _report.SetValue("LDG", Context.velvatixContext.CurrentLDG)
            _report.SetValue("OpenPeriodFrom", LDInfo.GetLDInfo.FromPeriod.toSunPeriod)
            _report.SetValue("OpenPeriodTo", LDInfo.GetLDInfo.ToPeriod.toSunPeriod)

            'LBN Name & address
            Dim tmpDetail As LA.NA = LA.NA.GetNA(Context.velvatixContext.NA)
            _report.SetValue("Address1", tmpDetail.Address1)
            _report.SetValue("Address2", tmpDetail.Address2)
            _report.SetValue("Address3", tmpDetail.Address3)
            _report.SetValue("Address4", tmpDetail.Address4)
            _report.SetValue("Address5", tmpDetail.Address5)
            _report.SetValue("Address6", tmpDetail.Address6)
            _report.SetValue("Contact", tmpDetail.Contact)
            _report.SetValue("EMail", tmpDetail.EMail)
            _report.SetValue("Telephone", tmpDetail.Telephone)
            _report.SetValue("Telex", tmpDetail.Telex)
            _report.SetValue("WebPage", tmpDetail.WebPage)


            'System Parameters
            _report.SetValue("PA", LDInfo.CurrentPeriod.Text)

            ' "-1" and "+1" are relative period strings for SmartPeriod, giving the previous and
            ' next periods for the PH and PN variables.
            _report.SetValue("PH", SmartPeriod.StringToPeriod("-1").Text)
            _report.SetValue("PN", SmartPeriod.StringToPeriod("+1").Text)


            'Parameters
            Dim tmpHRBDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo
            _report.SetValue("Parameter1", tmpHRBDInfo.Parameter1)
            _report.SetValue("Parameter2", tmpHRBDInfo.Parameter2)
            _report.SetValue("Parameter3", tmpHRBDInfo.Parameter3)
            _report.SetValue("Parameter4", tmpHRBDInfo.Parameter4)
            _report.SetValue("Parameter5", tmpHRBDInfo.Parameter5)
            _report.SetValue("Parameter6", tmpHRBDInfo.Parameter6)
            _report.SetValue("Parameter7", tmpHRBDInfo.Parameter7)
            _report.SetValue("Parameter8", tmpHRBDInfo.Parameter8)
            _report.SetValue("Parameter9", tmpHRBDInfo.Parameter9)
            _report.SetValue("Parameter10", tmpHRBDInfo.Parameter10)
            _report.SetValue("Parameter11", tmpHRBDInfo.Parameter11)
            _report.SetValue("Parameter12", tmpHRBDInfo.Parameter12)
            _report.SetValue("Parameter13", tmpHRBDInfo.Parameter13)
            _report.SetValue("Parameter14", tmpHRBDInfo.Parameter14)
            _report.SetValue("Parameter15", tmpHRBDInfo.Parameter15)
            _report.SetValue("Parameter16", tmpHRBDInfo.Parameter16)
            _report.SetValue("Parameter17", tmpHRBDInfo.Parameter17)
            _report.SetValue("Parameter18", tmpHRBDInfo.Parameter18)
            _report.SetValue("Parameter19", tmpHRBDInfo.Parameter19)
            _report.SetValue("Parameter20", tmpHRBDInfo.Parameter20)

            ' Each row of the Parameters table becomes two variables, "<code>_F" and "<code>_T",
            ' holding the filter's from and to values; a DBNull value becomes an empty string.
            Dim _names As New List(Of String)
            For Each tmpDataTable As DataTable In _dataTables
                If tmpDataTable.TableName.Leaf = "Parameters" Then
                    For Each dr As DataRow In tmpDataTable.Rows
                        Dim _itemCode As String = dr("MyCode").ToString
                        Dim _itemFrom As String = StrUtilities.DNz(dr("FilterFrom"), String.Empty)
                        Dim _itemTo As String = StrUtilities.DNz(dr("FilterTo"), String.Empty)
                        ' Duplicate filter codes are renamed so that their variables do not
                        ' overwrite each other. With "AC" and "AC1" already used and another "AC"
                        ' arriving, the names starting with "AC" are sorted descending, "AC1"
                        ' comes first, and GuessNextString("AC1") supplies the new code.
                        If _names.Contains(_itemCode) Then
                            Dim maxName As String = (From c As String In _names Where c.StartsWith(_itemCode) Order By c Descending Take 1).First()
                            _itemCode = StrUtilities.GuessNextString(maxName)
                        End If
                        _names.Add(_itemCode)
                        _report.SetValue(String.Format("{0}_F", _itemCode), _itemFrom)
                        _report.SetValue(String.Format("{0}_T", _itemCode), _itemTo)
                    Next
                End If
            Next
        Catch ex As Exception
            TextLogger.Log("Failed to set report variables")
            TextLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns caller-supplied key/value pairs into report variables. Missing values are replaced by
    ''' "!" through Nz, and entries with an empty key are skipped. It only touches _report, so it
    ''' can run before _dataTables is filled.
    ''' </summary>
    Private Sub SetAdditionalVariables(dic As Dictionary(Of String, String))
        If dic Is Nothing Then Return
        For Each kvp As KeyValuePair(Of String, String) In dic
            ' Key "L1", in any case, produces both a table "L1" with a SELECTED column and a
            ' variable holding the raw value. For example "<<A;B|C" has "<<" removed and becomes
            ' the rows A, B and C.
            If kvp.Key.ToUpper = "L1" Then
                Dim dt As New DataTable("L1")
                dt.Columns.Add("SELECTED", GetType(String))
                Dim svalue As String = kvp.Value.Replace("<<", String.Empty)
                Dim items As String() = svalue.Split(New Char() {";"c, "|"c})
                For Each item As String In items
                    dt.Rows.Add(item)
                Next
                _report.AddTable("L1", dt)
                _report.SetValue("L1", StrUtilities.Nz(kvp.Value, "!"))
            ElseIf kvp.Key.MatchesRegExp("^P10$|^P[0-9]$") Then
                _report.SetValue(kvp.Key.ToUpper, StrUtilities.Nz(kvp.Value, "!"))
            Else
                If Not String.IsNullOrEmpty(kvp.Key) Then
                    _report.SetValue(kvp.Key, StrUtilities.Nz(kvp.Value, "!"))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Registers the report-time functions that template tags call as &lt;#Name(...)&gt;. These are
    ''' separate from the worksheet-formula functions registered in the Shared constructor.
    ''' </summary>
    Private Sub SetReportFunctions()
        Dim DataSetList As New List(Of DataTable)
        ' The functions built from DataSetList receive a new List holding the tables present at
        ' this point. Tables appended to _dataTables afterwards are not in that list.
        DataSetList.AddRange(_dataTables)
        _CSum = New CSum_Imp(DataSetList)
        _report.SetUserFunction("CSum", _CSum) 'CSum(<<iCode1>>;<<iTable2>>;<<iCode3>>;...;<<iCodeN>>

        _report.SetUserFunction("SLookup", New SLookup_Imp) 'Slookup


        _report.SetUserFunction("ToBase36", New ToBase36_Imp)

        _report.SetUserFunction("FromBase36", New FromBase36_Imp)



        _MatchSeqPattern = New MatchSeqPattern_Imp(DataSetList)
        _report.SetUserFunction("MatchSeqPattern", _MatchSeqPattern)

        _FindUp = New FindUp_Imp(DataSetList)
        _report.SetUserFunction("FindUp", _FindUp) 'FindUp(pvalue;pCode;ptable)

        _FindDown = New FindDown_Imp(DataSetList)
        _report.SetUserFunction("FindDown", _FindDown) 'FindDown(pvalue;pCode;ptable)

        _report.SetUserFunction("GetImg", New GetImg_Imp)
        _report.SetUserFunction("GetBarCode", New GetBarCode_Imp)
        _report.SetUserFunction("PriceBook", New PriceBook_Imp)
        _report.SetUserFunction("ProgressiveProduct", New ProgressiveProduct_Imp)

        _report.SetUserFunction("TT_VELSARIA_EB", New TT_VELSARIA_EB_Imp)
        'VELSARIA Functions
        _report.SetUserFunction("WDateOffset", New WDateOffset_Imp)

        _report.SetUserFunction("NextCode", New NextCode_Imp)
        _report.SetUserFunction("NextSeqNo", New NextSeqNo_Imp)
        _report.SetUserFunction("IsHoliday", New IsHoliday_Imp)
        _report.SetUserFunction("IsWeekEnd", New IsWeekEnd_Imp)
        _report.SetUserFunction("IsWorkingDay", New IsWorkingDay_Imp)
        _report.SetUserFunction("MyStaff", New MyStaff_Imp)
        _report.SetUserFunction("MyBoss", New MyBoss_Imp)
        _report.SetUserFunction("MyWLO", New MyWLO_Imp)
        _report.SetUserFunction("StaffOf", New StaffOf_Imp)
        _report.SetUserFunction("BossOf", New BossOf_Imp)
        _report.SetUserFunction("Setting", New Setting_Imp)
        _report.SetUserFunction("DAG", New DAG_Imp)
        _report.SetUserFunction("Permission", New Permission_Imp)
        _report.SetUserFunction("Conv2BA", New Conv2BA_Imp)
        _report.SetUserFunction("ConvRate", New ConvRate_Imp)
        _report.SetUserFunction("RunAs", New RunAs_Imp)
        _report.SetUserFunction("STR2VAL", New STR2VAL_Imp)
        _report.SetUserFunction("SVALUE", New SValue_Imp)

        _report.SetUserFunction("SUNDATE2DATE", New SUNDATE2DATE_Imp)
        _report.SetUserFunction("DayDiff", New DayDiff_Imp)
        _report.SetUserFunction("DayIntersect", New DayIntersect_Imp)
        _report.SetUserFunction("WDayIntersect", New WDayIntersect_Imp)

        _report.SetUserFunction("SPeriod", New SPeriod_Imp)
        _report.SetUserFunction("IsPeriodClosed", New IsPeriodClosed_Imp) 'Check if a period is closed or not

        _report.SetUserFunction("STime", New STime_Imp)
        _report.SetUserFunction("SDate", New SDate_Imp)
        _report.SetUserFunction("LunaDate", New LunaDate_Imp)
        _report.SetUserFunction("SConv", New SConv_Imp)
        _report.SetUserFunction("DAYCOUNT", New DayCount_Imp)
        _report.SetUserFunction("WDAYCOUNT", New WDayCount_Imp)
        _report.SetUserFunction("HDAYCOUNT", New HDayCount_Imp)
        _report.SetUserFunction("ADAYCOUNT", New ADayCount_Imp)

        _report.SetUserFunction("WEEK", New Week_Imp)
        _report.SetUserFunction("WSTART", New WeekStart_Imp)
        _report.SetUserFunction("WEND", New WeekEnd_Imp)
        _report.SetUserFunction("PADLEFT", New PadLeft_Imp)
        _report.SetUserFunction("PADRIGHT", New PadRight_Imp)
        _report.SetUserFunction("Cindex", New Cindex_Imp) 'used to calculate the DayIndex of months

        _report.SetUserFunction("DATEOFFSET", New DATEOFFSET_Imp)
        _report.SetUserFunction("PERIOD2STR", New PERIOD2STR_Imp)
        _report.SetUserFunction("PERIODOFFSET", New PERIODOFFSET_Imp)
        _report.SetUserFunction("PERIODDIFF", New PERIODDIFF_Imp)

        _report.SetUserFunction("Read_EN", New Read_EN_Imp)
        _report.SetUserFunction("Read_VN", New Read_VN_Imp)
        _report.SetUserFunction("Read_VNI", New Read_VNI_Imp)
        _report.SetUserFunction("Read_RU", New Read_RU_Imp)

        'VN Language Support Functions
        _report.SetUserFunction("Unicode", New Unicode_Imp)
        _report.SetUserFunction("Vni2Uni", New Vni2Uni_Imp)
        _report.SetUserFunction("Uni2Eng", New Uni2Eng_Imp)
        _report.SetUserFunction("Uni2Vni", New Uni2Vni_Imp)
        _report.SetUserFunction("Vni2Eng", New Vni2Eng_Imp)

        'Language Support Functions
        _report.SetUserFunction("Translate", New Translate_Imp)


        'function to convert to HSBC batch file
        _report.SetUserFunction("HSBC", New HSBCFormat_Imp)

        _report.SetUserFunction("MONTH2PERIOD", New MONTH2PERIOD_Imp)


        'Period Function
        _report.SetUserFunction("PA", New PA_Imp)
        _report.SetUserFunction("FP", New FP_Imp)
        _report.SetUserFunction("PE", New PE_Imp)
        _report.SetUserFunction("PH", New PH_Imp)
        _report.SetUserFunction("PN", New PN_Imp)
        'QXF Quarter Text (ex. Q1 2010 : Q1-Jan2010)
        'QXT Quarter Text
        'QNN Quarter NuMERIC
        _report.SetUserFunction("QAF", New QAF_Imp)
        _report.SetUserFunction("QAT", New QAT_Imp)

        _report.SetUserFunction("QEF", New QEF_Imp)
        _report.SetUserFunction("QET", New QET_Imp)

        _report.SetUserFunction("QHF", New QHF_Imp)
        _report.SetUserFunction("QHT", New QHT_Imp)

        _report.SetUserFunction("QNF", New QNF_Imp)
        _report.SetUserFunction("QNT", New QNT_Imp)

        _report.SetUserFunction("YEF", New YEF_Imp)
        _report.SetUserFunction("YH", New YH_Imp)
    End Sub

#End Region

#Region "report to file"
    ''' <summary>
    ''' Runs the report and saves it under a timestamped name from FlexcelRepository, then returns
    ''' that path. ArrangeDataBeforeRun comes first, and the conversion step has to follow Run
    ''' because it reads the formula results Run produced.
    ''' </summary>
    Private Function RuntoFile() As String
        ArrangeDataBeforeRun()
        Dim outFilename As String = FlexcelRepository.GetReportFileNameWithTimeStamp(TemplateID, _isXLSXTemplate)
        ' In debug or design mode, FlexCel writes tag errors into the output cells instead of
        ' raising them, so a template author can see the failing tag in place.
        _report.ErrorsInResultFile = Context.velvatixContext.DebugMode OrElse Context.velvatixContext.DesignMode
        _report.Run(_templateFile)
        If _formular2Value OrElse _convert2Value Then
            ' Formulas calling the listed custom functions are replaced by their computed values.
            ' Each formula's text is kept as a cell comment, which
            ' ConvertVELSARIAFormular2Hyperlink can later turn into a link.
            ConvertVELSARIAFormula2Value(_templateFile)
        ElseIf outFilename.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
            'fix: VISION's defined names break XLL xlsx->xls | _XLL.SOLDELIO.FUNCTIONS
            _templateFile.Replace("_XLL.SOLDELIO.FUNCTIONS.", "SoldeLio.Functions.", Nothing, True, True, False)
        End If
        _templateFile.Save(outFilename)
        TextLogger.Flush()
        Return outFilename
    End Function

    ''' <summary>
    ''' Same run as RuntoFile, but the workbook is written to a stream and no formula conversion or
    ''' prefix rewrite takes place. A caller passing Nothing receives a new MemoryStream through
    ''' ByRef. After Save the stream position is at its end, so a reader must rewind it first.
    ''' </summary>
    Private Sub RuntoFileStream(ByRef outputStream As IO.MemoryStream)
        ArrangeDataBeforeRun()
        _report.ErrorsInResultFile = Context.velvatixContext.DebugMode OrElse Context.velvatixContext.DesignMode
        _report.Run(_templateFile)
        If outputStream Is Nothing Then
            outputStream = New IO.MemoryStream()
        End If
        _templateFile.Save(outputStream)
    End Sub

    ''' <summary>
    ''' Runs the report without saving and hands back _templateFile itself, so the caller owns the
    ''' workbook. Recalc runs before handing it over so formula results reflect the new data, for
    ''' example before SaveAsPfd renders it.
    ''' </summary>
    Private Sub RunInMemory(ByRef Output As XlsFile)
        ArrangeDataBeforeRun()
        _report.ErrorsInResultFile = Context.velvatixContext.DebugMode OrElse Context.velvatixContext.DesignMode
        _report.Run(_templateFile)
        _templateFile.Recalc(False)
        Output = _templateFile
        TextLogger.Flush()
    End Sub
#End Region

#Region "create report"
    ''' <summary>
    ''' Converts a list of objects into one table with ObjectShredder and runs the report to a file.
    ''' No additional variables and no Parameters table are supplied on this path.
    ''' </summary>
    Public Shared Function CreateReportForList(Of T)(List As IEnumerable(Of T), pTemplateID As String) As String
        Dim tempTable As New DataTable(pTemplateID)
        Dim shredder As New ObjectShredder(Of T)()
        tempTable = shredder.Shred(List, Nothing, LoadOption.OverwriteChanges)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter._dataTables.Add(tempTable)
        Return Rpter.RuntoFile
    End Function

    ''' <summary>
    ''' Runs with caller-supplied tables in their given order. The variables are set on the report
    ''' before the tables are added, and the path of the saved file is returned.
    ''' </summary>
    Public Shared Function CreateReport(pTable As List(Of DataTable),
                                        pTemplateID As String,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                        As String
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.AddRange(pTable)
        Return Rpter.RuntoFile
    End Function

    ''' <summary>
    ''' Same steps as the matching CreateReport overload: variables first, then tables, then
    ''' RuntoFile.
    ''' </summary>
    Public Shared Function CreateReportFile(pTable As List(Of DataTable),
                                            pTemplateID As String,
                                            Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                            As String
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.AddRange(pTable)
        Return Rpter.RuntoFile
    End Function

    ''' <summary>
    ''' Runs a query definition into a stream. The template ID defaults to the query's QdId.
    ''' DecorateFilters receives the additional variables before any extraction, and then the query
    ''' result and its Parameters table are added in that order, which puts them on sheets 2 and 3
    ''' of a generated template.
    ''' </summary>
    Public Shared Sub CreateReportToMemStream(ByRef outputStream As IO.MemoryStream, _
        pQD As QD, _
        Optional pTemplateID As String = Nothing, _
        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing)
        If pQD Is Nothing Then Return
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.Add(QD2Datatable(pQD))
        Rpter._dataTables.Add(QD2Parameters(pQD))
        Rpter.RuntoFileStream(outputStream)
    End Sub


    ''' <summary>
    ''' Query-definition variant of CreateReport. It returns String.Empty when pQD is Nothing,
    ''' otherwise the saved file path.
    ''' </summary>
    Public Shared Function CreateReport(pQD As QD,
                                        Optional pTemplateID As String = Nothing,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                        As String
        If pQD Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.Add(QD2Datatable(pQD))
        Rpter._dataTables.Add(QD2Parameters(pQD))
        Return Rpter.RuntoFile
    End Function

    ''' <summary>
    ''' Same sequence as the query-definition CreateReport: default ID, DecorateFilters, data table,
    ''' Parameters table, RuntoFile.
    ''' </summary>
    Public Shared Function CreateReportFile(pQD As QD,
                                            Optional pTemplateID As String = Nothing,
                                            Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                            As String
        If pQD Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.Add(QD2Datatable(pQD))
        Rpter._dataTables.Add(QD2Parameters(pQD))
        Return Rpter.RuntoFile
    End Function

    ''' <summary>
    ''' Reads design-time variables from the template's "&lt;#Config&gt;" sheet: keys from column P
    ''' (16) and values from column Q (17), starting at row 10. Blank keys are skipped, the first
    ''' occurrence of a key wins, and an empty value becomes "!". Any error is swallowed and the
    ''' pairs collected so far are returned, which is none if the config sheet is absent.
    ''' </summary>
    Public Shared Function GetDesignTimeVariables(pTemplateID As String) As Dictionary(Of String, String)
        Dim returnDic As New Dictionary(Of String, String)
        Try
            Dim tmpTemplateName As String = FlexcelRepository.GetTemplateName(pTemplateID)
            If My.Computer.FileSystem.FileExists(tmpTemplateName) Then
                Dim reportFile As New XlsFile(False)
                reportFile.Open(tmpTemplateName)
                reportFile.ActiveSheetByName = "<#Config>"
                Dim rowCount As Integer = reportFile.RowCount
                For idx As Integer = 10 To rowCount
                    Dim itemKey As String = _
                        StrUtilities.DNz(reportFile.GetCellValue(idx, 16), String.Empty).ToString().Trim()
                    Dim itemValue As String = _
                        StrUtilities.DNz(reportFile.GetCellValue(idx, 17), "!").ToString().Trim()
                    If Not String.IsNullOrEmpty(itemKey) AndAlso Not returnDic.ContainsKey(itemKey) Then
                        returnDic.Add(itemKey, itemValue)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return returnDic
    End Function

    Public Shared Sub CreateReportInMemory(ByRef Output As XlsFile,
                                        pTable As List(Of DataTable),
                                        pTemplateID As String,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing)
        ' A Nothing table list returns without running, leaving Output unchanged.
        If pTable Is Nothing Then Return

        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.AddRange(pTable)
        Rpter.RunInMemory(Output)
    End Sub

    ''' <summary>
    ''' Runs a template that needs no input tables. A single empty "dummy" table is supplied so a
    ''' generated template still gets a data sheet; real data comes from the template's own user
    ''' table tags.
    ''' </summary>
    Public Shared Sub CreateReportInMemory(ByRef Output As XlsFile,
                                        pTemplateID As String,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Dim ListOfDt As New List(Of DataTable)
        Dim dummyDt As New DataTable("dummy")
        ListOfDt.Add(dummyDt)
        Rpter._dataTables.AddRange(ListOfDt)
        Rpter.RunInMemory(Output)
    End Sub

    Public Shared Sub CreateReportInMemory(ByRef Output As XlsFile,
                                           pTable As List(Of DataTable),
                                           pTemplateID As String,
                                           templateFile As XlsFile,
                                           Optional AdditionalVariables As Dictionary(Of String, String) = Nothing)
        If pTable Is Nothing Then Return
        Dim Rpter As New FlexelReporter(pTemplateID)
        ' The caller's workbook is assigned before RunInMemory so the run can use it instead of
        ' the cached template. The object returned through Output is the same workbook after the
        ' run.
        Rpter._templateFile = templateFile
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.AddRange(pTable)
        Rpter.RunInMemory(Output)
    End Sub

    ''' <summary>
    ''' In-memory variant of the query-definition path. A Nothing pQD exits without touching Output.
    ''' </summary>
    Public Shared Sub CreateReportInMemory(ByRef Output As XlsFile,
                                        pQD As QD,
                                        Optional pTemplateID As String = Nothing,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing)
        If pQD Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.Add(QD2Datatable(pQD))
        Rpter._dataTables.Add(QD2Parameters(pQD))
        Rpter.RunInMemory(Output)
    End Sub

    ''' <summary>
    ''' Runs the query in memory and exports the result to PDF, returning the PDF path, or
    ''' String.Empty when pQD is Nothing.
    ''' </summary>
    Public Shared Function CreatePDFReport(pQD As QD,
                                        Optional pTemplateID As String = Nothing,
                                        Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                        As String
        If pQD Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(pTemplateID) Then
            pTemplateID = pQD.QdId
        End If
        pQD.DecorateFilters(AdditionalVariables)
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.Add(QD2Datatable(pQD))
        Rpter._dataTables.Add(QD2Parameters(pQD))
        Dim tmpVELSARIAResult As XlsFile = Nothing
        Rpter.RunInMemory(tmpVELSARIAResult)
        Return Rpter.SaveAsPfd(tmpVELSARIAResult)
    End Function

    ''' <summary>
    ''' Same PDF export for caller-supplied tables. pTemplateID is passed straight to the
    ''' constructor, so when none is given the ID becomes "NoTemplate".
    ''' </summary>
    Public Shared Function CreatePDFReport(pTable As List(Of DataTable),
                                                Optional pTemplateID As String = Nothing,
                                                Optional AdditionalVariables As Dictionary(Of String, String) = Nothing) _
                                                As String
        Dim Rpter As New FlexelReporter(pTemplateID)
        Rpter.SetAdditionalVariables(AdditionalVariables)
        Rpter._dataTables.AddRange(pTable)
        Dim tmpVELSARIAResult As XlsFile = Nothing
        Rpter.RunInMemory(tmpVELSARIAResult)
        Return Rpter.SaveAsPfd(tmpVELSARIAResult)
    End Function

    ''' <summary>
    ''' Exports every visible sheet of an already-run workbook to a timestamped PDF. It stops with a
    ''' business-rule error when the workbook or the generated file name is empty.
    ''' </summary>
    Private Function SaveAsPfd(_xls As XlsFile) As String
        If _xls Is Nothing Then ExceptionThower.BusinessRuleStop("Excel file is empty")
        'Create the FlexCelPdfExport object.
        Dim pdf As New FlexCel.Render.FlexCelPdfExport
        Dim outfilename As String = FlexcelRepository.GetReportPdfFileNameWithTimeStamp(TemplateID)
        If String.IsNullOrEmpty(outfilename) Then ExceptionThower.BusinessRuleStop("File name is empty")
        pdf.Workbook = _xls
        pdf.AllowOverwritingFiles = True
        pdf.Properties.Author = UsrMan.ODInfoList.GetName(Context.velvatixContext.CurrentUserCode)
        pdf.Properties.Creator = "Lanletec Management Suite"
        pdf.Properties.Title = TemplateID

        'Ask for compressed streams (this makes a smaller file at the expense of slower generation)
        pdf.Compress = True

        'Create a stream to save the file.
        Using stream As New System.IO.FileStream(outfilename, IO.FileMode.Create)
            pdf.BeginExport(stream)

            'Loop for every sheet in workbook
            pdf.ExportAllVisibleSheets(True, outfilename)

            pdf.EndExport()
        End Using
        Return outfilename
    End Function
#End Region


#Region "Update Formular 2 Value"
    ''' <summary>
    ''' Replaces cached results for formulas that call the custom functions. It walks every sheet,
    ''' every row and the cells present in each row, and leaves the formula text as a comment on the
    ''' cell. Errors on a single cell are ignored so one bad cell does not stop the pass, and a
    ''' failure of the whole pass is only logged.
    ''' </summary>
    Public Shared Sub ConvertVELSARIAFormula2Value(pXls As XlsFile)
        Try
            If pXls Is Nothing Then Exit Sub
            Dim SheetCount As Integer = pXls.SheetCount
            For Si As Integer = 1 To SheetCount
                pXls.ActiveSheet = Si
                Dim RowCount As Integer = pXls.RowCount
                For Ri As Integer = 1 To RowCount
                    ' ColCountInRow counts only the cells present in the row, and ci is an index
                    ' into them rather than a column. With cells in A and D the count is 2, and
                    ' ColFromIndex maps index 2 to column 4.
                    Dim ColCount As Integer = pXls.ColCountInRow(Ri)
                    For ci As Integer = 1 To ColCount
                        Try
                            Dim tObj As Object = pXls.GetCellValueIndexed(Ri, ci, 0)
                            If tObj IsNot Nothing AndAlso TypeOf tObj Is TFormula Then
                                Dim tFormula As TFormula = CType(tObj, TFormula)
                                Dim columnIdx As Integer = pXls.ColFromIndex(Ri, ci)
                                ' Only formulas whose text starts with one of these function names
                                ' or namespace prefixes are converted; ordinary Excel formulas
                                ' stay live.
                                If tFormula.Text.MatchesRegExp("^=_XLL\.SoldeLio\.Functions\.|^=SoldeLio\.Functions\.|^=TT_VELSARIA_EB|^=AG_SMLK|^=VISION_VELSARIA_EB|^=SLookup|^=SDate|^=SPeriod|^=STime|^=SDuration|^=NextSeq") Then
                                    pXls.SetCellValue(Ri, columnIdx, tFormula.Result)
                                    pXls.SetComment(Ri, columnIdx, tFormula.Text)

                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Next
            Next

            'restore the visible status
            For idx As Integer = 1 To pXls.SheetCount
                ' Leaves the first visible sheet active so the saved file opens on a visible
                ' sheet. If none is visible, the last sheet stays active.
                pXls.ActiveSheet = idx
                If pXls.SheetVisible = TXlsSheetVisible.Visible Then Exit For
            Next
        Catch ex As Exception
            TextLogger.Log("Error when convert TT_VELSARIA_EB, VISION formulars ... to value. this happens with xlsx file.")
        End Try
    End Sub

    'This function will be affected when pXLS is big file eg: greater than 10 Mb
    Private Sub DecorateVELSARIAFormula(outFilename As String)
        Try
            If Not String.IsNullOrEmpty(outFilename) Then
                Dim xls As New XlsFile(True)
                xls.Open(outFilename)
                ConvertVELSARIAFormula2Value(xls)
                xls.Save(outFilename)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same prefix rewrite that RuntoFile uses for .xls output, but to a file already
    ''' on disk, and saves over it.
    ''' </summary>
    Private Sub Remove_XLL_InVELSARIAFormula(outFilename As String)
        Try
            If Not String.IsNullOrEmpty(outFilename) Then
                Dim xls As New XlsFile(True)
                xls.Open(outFilename)
                xls.Replace("_XLL.SOLDELIO.FUNCTIONS.", "SoldeLio.Functions.", Nothing, True, True, False)
                xls.Save(outFilename)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the first visible sheet active. If no sheet is visible, the loop ends with the last
    ''' sheet active.
    ''' </summary>
    Private Shared Sub ShowtheFirstVisibleSheet(xls As XlsFile)
        'restore the visible status
        For idx As Integer = 1 To xls.SheetCount
            xls.ActiveSheet = idx
            If xls.SheetVisible = TXlsSheetVisible.Visible Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds drill-down hyperlinks on visible sheets in two passes. The first pass reads cell
    ''' comments holding converted TT_VELSARIA_EB formula text, builds a tag with Formula2Tag, and
    ''' links with empty display text. The second pass handles formulas still live in the cells and
    ''' resolves their cell arguments with ResolveFormula2Tag.
    ''' </summary>
    Public Shared Sub ConvertVELSARIAFormular2Hyperlink(xls As XlsFile, baseURL As String)
        Try
            Dim SheetCount As Integer = xls.SheetCount
            For Si As Integer = 1 To SheetCount
                xls.ActiveSheet = Si
                If xls.SheetVisible = TXlsSheetVisible.Visible Then
                    Dim RowCount As Integer = xls.CommentRowCount
                    For Ri As Integer = 1 To RowCount
                        Dim ColCount As Integer = xls.CommentCountRow(Ri)
                        For ci As Integer = 1 To ColCount
                            Try
                                Dim trichstring As TRichString = xls.GetCommentRow(Ri, ci)
                                Dim columnIdx As Integer = xls.GetCommentRowCol(Ri, ci)
                                If trichstring IsNot Nothing AndAlso trichstring.Value.MatchesRegExp("^=TT_VELSARIA_EB|^TT_VELSARIA_EB") Then
                                    Dim tFormulaText = trichstring.ToString()
                                    Dim tagText As String = Formula2Tag(xls, tFormulaText)
                                    ' The tag is compressed and appended as the "tag" query value
                                    ' of baseURL; Tag2QD can turn such a tag back into a query
                                    ' definition.
                                    Dim hlinks As New THyperLink(THyperLinkType.URL, String.Format("{0}?tag={1}", baseURL, Compressor.Compress(tagText)), "", "", "")
                                    xls.AddHyperLink(New TXlsCellRange(Ri, columnIdx, Ri, columnIdx), hlinks)
                                End If
                            Catch ex As Exception
                                TextLogger.Log(ex)
                            End Try
                        Next
                    Next

                    ' Second pass over formulas still present in the cells. The link text is the
                    ' formula's current result, so the cell keeps showing its value.
                    RowCount = xls.RowCount
                    For Ri As Integer = 1 To RowCount
                        If xls.IsEmptyRow(Ri) Then Continue For
                        Dim ColCount As Integer = xls.ColCountInRow(Ri)
                        For ci As Integer = 1 To ColCount
                            Try
                                Dim columnIdx As Integer = xls.ColFromIndex(Ri, ci)
                                Dim tObj As Object = xls.GetCellValueIndexed(Ri, ci, 0)
                                Dim hlinks As THyperLink = Nothing
                                If tObj IsNot Nothing AndAlso TypeOf tObj Is TFormula Then
                                    Dim tFormula As TFormula = CType(tObj, TFormula)
                                    If tFormula.Text.MatchesRegExp("^=_XLL.SoldeLio.Functions.TT_VELSARIA_EB|^=SoldeLio.Functions.TT_VELSARIA_EB|^=TT_VELSARIA_EB|^=AG_SMLK|^=VISION_VELSARIA_EB") Then
                                        If hlinks Is Nothing Then
                                            'Convert to Hyperlink
                                            Dim tagText As String = ResolveFormula2Tag(xls, tFormula.Text)
                                            hlinks = New THyperLink(THyperLinkType.URL, String.Format("{0}?tag={1}", baseURL, Compressor.Compress(tagText)), CStr(tFormula.Result), "", "")
                                            xls.AddHyperLink(New TXlsCellRange(Ri, columnIdx, Ri, columnIdx), hlinks)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                TextLogger.Log(ex)
                            End Try
                        Next
                    Next
                End If
            Next
            ShowtheFirstVisibleSheet(xls)
        Catch ex As Exception
            TextLogger.Log("Error when convert TT_VELSARIA_EB, VISION formulars ... to value. this happens with xlsx file.")
        End Try
    End Sub

    Public Shared Sub ConvertNavigationTag2Hyperlink(xls As XlsFile)
        Try
            Dim _PH_Debug As Boolean = Context.velvatixContext.DebugMode
            Dim SheetCount As Integer = xls.SheetCount
            For Si As Integer = 1 To SheetCount
                xls.ActiveSheet = Si
                If xls.SheetVisible = TXlsSheetVisible.Visible Then
                    Dim RowCount As Integer = xls.CommentRowCount
                    For Ri As Integer = 1 To RowCount
                        Dim ColCount As Integer = xls.CommentCountRow(Ri)
                        For ci As Integer = 1 To ColCount
                            Try
                                Dim trichstring As TRichString = xls.GetCommentRow(Ri, ci)
                                Dim columnIdx As Integer = xls.GetCommentRowCol(Ri, ci)
                                If trichstring IsNot Nothing AndAlso trichstring.Value.MatchesRegExp("^lanletec://|^link://|^[A-Za-z]:|^http://") Then
                                    Dim hlinks As New THyperLink(THyperLinkType.URL, trichstring.ToString, "", "", "")
                                    If trichstring.Value.MatchesRegExp("^lanletec://|^[A-Za-z]:|^link://") Then
                                        hlinks.TargetFrame = "_blank"
                                    End If
                                    xls.AddHyperLink(New TXlsCellRange(Ri, columnIdx, Ri, columnIdx), hlinks)
                                End If
                            Catch ex As Exception
                                TextLogger.Log(ex)
                            End Try
                        Next
                    Next
                End If
            Next
            ShowtheFirstVisibleSheet(xls)
        Catch ex As Exception
            TextLogger.Log("Error when convert TT_VELSARIA_EB, VISION formulars ... to value. this happens with xlsx file.")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a report tag from formula text by splitting it on quotes and parentheses. For
    ''' =TT_VELSARIA_EB("Q1",A1,B2) the matches are "=TT_VELSARIA_EB", "Q1" and ",A1,B2", which
    ''' gives &lt;#TT_VELSARIA_EB("Q1";A1;B2)&gt;. Arguments stay as written, and an argument
    ''' containing quotes or parentheses cuts the third match short.
    ''' </summary>
    Friend Shared Function Formula2Tag(xls As XlsFile, formulaText As String) As String
        Dim searchPattern As String = "[^""\)\(]+"
        Dim theFunctionName As String = Regex.Match(formulaText, searchPattern).Value.Replace("=", String.Empty)
        Dim theIdCode As String = Regex.Match(formulaText, searchPattern).NextMatch.Value
        Dim theParams As String = Regex.Match(formulaText, searchPattern).NextMatch.NextMatch.Value.Trim
        Dim paramsArray As String()
        ' Both argument separators are accepted: a leading ";" means semicolon-separated
        ' arguments, anything else is treated as comma-separated.
        If theParams.StartsWith(";") Then
            theParams = Regex.Replace(theParams, "^;", String.Empty)
            paramsArray = theParams.Split(";"c)
        Else
            theParams = Regex.Replace(theParams, "^,", String.Empty)
            paramsArray = theParams.Split(","c)
        End If
        Return String.Format("<#{0}(""{1}"";{2})>", theFunctionName, theIdCode, String.Join(";", paramsArray))
    End Function

    ''' <summary>
    ''' Like Formula2Tag, but the arguments are read as comma-separated only, and every argument
    ''' after the first is replaced by the value of the cell or range it names. For ("Q1",P1,B2) the
    ''' P1 text is kept as written while B2 becomes the cell's value. Only the top-left cell of a
    ''' range is read.
    ''' </summary>
    Friend Shared Function ResolveFormula2Tag(xls As XlsFile, formulaText As String) As String
        Dim searchPattern As String = "[^""\)\(]+"
        Dim theFunctionName As String = Regex.Match(formulaText, searchPattern).Value.Replace("=", String.Empty)
        Dim theIdCode As String = Regex.Match(formulaText, searchPattern).NextMatch.Value
        Dim theParams As String = Regex.Match(formulaText, searchPattern).NextMatch.NextMatch.Value.Trim
        theParams = Regex.Replace(theParams, "^,", String.Empty)


        Dim paramsArray As String() = theParams.Split(","c)
        Dim preparedNames As List(Of String) = xls.GetNames
        For paramIdx As Integer = 1 To paramsArray.Count - 1
            Dim rangeParam As String = paramsArray(paramIdx)
            Dim nRange As TXlsCellRange = RangeName2Range(xls, rangeParam, preparedNames)
            Dim sheet As Integer = 0

            Dim findValue As Object = Nothing
            If TypeOf (nRange) Is TXls3DRange Then
                ' The variable named sheet receives the cell's format index from GetCellValue, and
                ' GetFormat(sheet) below reads that format.
                findValue = xls.GetCellValue(CType(nRange, TXls3DRange).Sheet1, nRange.Top, nRange.Left, sheet)
            ElseIf TypeOf (nRange) Is TXlsNamedRange Then
                findValue = xls.GetCellValue(CType(nRange, TXlsNamedRange).SheetIndex, nRange.Top, nRange.Left, sheet)
            Else
                findValue = xls.GetCellValue(nRange.Top, nRange.Left, sheet)
            End If
            If findValue Is Nothing Then
                ' An empty cell becomes "!", the same value Tag2QD substitutes for blank
                ' parameters.
                paramsArray(paramIdx) = "!"
            ElseIf TypeOf findValue Is Double Then
                Dim tmpUIColor As TUIColor
                Dim tmpStrDisplay As String
                Dim match As Boolean
                Dim matchedtoken As Boolean
                tmpStrDisplay = TFlxNumberFormat.FormatValue(findValue, xls.GetFormat(sheet).Format, tmpUIColor, xls, match, matchedtoken).ToString()
                ' FormatValue reports through its two out flags whether the cell format contains
                ' date or time parts. If it does, the number is taken as an OLE date serial and
                ' passed on as ToSunDate text; otherwise the raw number's string form is used.
                If match OrElse matchedtoken Then
                    paramsArray(paramIdx) = DateTime.FromOADate(CDbl(findValue)).ToSunDate
                Else
                    paramsArray(paramIdx) = findValue.ToString
                End If
            Else
                paramsArray(paramIdx) = findValue.ToString
            End If
        Next
        Return String.Format("<#{0}(""{1}"";{2})>", theFunctionName, theIdCode, String.Join(";", paramsArray))
    End Function
    'pRange can be A1, B2,D2:K8 Sheet1!A1:D1 or A:A, N: A    

    Private Shared Function RangeName2Range(xls As XlsFile, param As String, _
                                            Optional preparedNames As List(Of String) = Nothing) As TXlsCellRange
        ' preparedNames lets ResolveFormula2Tag read the workbook's name list once for all
        ' arguments instead of once per argument.
        If preparedNames Is Nothing Then
            preparedNames = xls.GetNames
        End If

        Dim tmpTXlsCellRange As TXlsCellRange = Nothing
        ' Defined names are checked first, so a name that also looks like a cell address resolves
        ' to the named range.
        If preparedNames.Contains(param) Then
            tmpTXlsCellRange = xls.GetNamedRange(param, 0)
        Else
            If param.Contains("!") Then
                ' For "'Data Sheet'!B2" the greedy lookahead takes everything before the last "!",
                ' and the quotes are removed, giving sheet "Data Sheet" and address "B2". The
                ' resulting 3D range covers that one sheet.
                Dim txlsName As String = Regex.Match(param, ".+(?=\!)").Value.Replace("'", String.Empty)
                Dim celladdress As String = Regex.Match(param, "(?<=\!).+").Value
                Dim range As New TXlsCellRange(celladdress)
                tmpTXlsCellRange = New TXls3DRange(xls.GetSheetIndex(txlsName), xls.GetSheetIndex(txlsName), range.Top, range.Left, range.Bottom, range.Right)
            Else
                tmpTXlsCellRange = New TXlsCellRange(param)
            End If
        End If

        Return tmpTXlsCellRange

    End Function

    ''' <summary>
    ''' Opens the non-timestamped report file for TemplateID, adds drill-down hyperlinks, and saves
    ''' it in place. The business entity's ReportServer is the link base, with a built-in default
    ''' when that is empty.
    ''' </summary>
    Private Sub DecorateVELSARIAFormula2Link()
        Try
            Dim xls As New XlsFile(True)
            xls.Open(FlexcelRepository.GetReportFileName(TemplateID, False))
            Dim baseURL As String = CType(Context.velvatixContext.CurrentBusinessEntity, DBInfo).ReportServer
            If String.IsNullOrEmpty(baseURL) Then
                baseURL = "http://reports.example/VELSARIA/"
            End If
            ConvertVELSARIAFormular2Hyperlink(xls, baseURL)
            xls.Save(FlexcelRepository.GetReportFileName(TemplateID, False))
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' When no template file exists, a report is run with one empty "dummy" table. The missing-file
    ''' path in GetTemplateCloneFromCache then builds and saves a default template. The report path
    ''' that CreateReport returns is ignored, and all errors are swallowed.
    ''' </summary>
    Public Shared Sub BuildDummyTemplateIfNotExists(templateId As String)
        Try
            Dim tmpTemplateID As String = FlexcelRepository.GetTemplateName(templateId)
            If Not My.Computer.FileSystem.FileExists(tmpTemplateID) Then
                Dim ListOfDT As New List(Of DataTable)
                Dim dummyDt As New DataTable("dummy")
                ListOfDT.Add(dummyDt)
                CreateReport(ListOfDT, templateId)
            End If
        Catch ex As Exception

        End Try
    End Sub
#Region "Image"

    ''' <summary>
    ''' FlexCel raises this event before placing an image. If the bytes cannot be converted to an
    ''' Image, ImageData is cleared so the image is left out rather than failing the run. The
    ''' converted image is disposed at once and the bytes are left as they were.
    ''' </summary>
    Private Sub _report_GetImageData(sender As Object, e As FlexCel.Report.GetImageDataEventArgs) Handles _report.GetImageData
        Try
            Dim tmpImgConverter As New System.Drawing.ImageConverter
            Using tmpImg As System.Drawing.Image = TryCast(tmpImgConverter.ConvertFrom(e.ImageData), System.Drawing.Image)
            End Using
        Catch ex As Exception
            e.ImageData = Nothing
        End Try
    End Sub
#End Region

#Region "Datatable++"

#Region "Tag"

    ''' <summary>
    ''' Parses a tag or user-table parameter string into a query definition. The leading "&lt;#" and
    ''' trailing ")&gt;" are stripped and the rest is split on ";". Element 0 is the code; element 1
    ''' is skipped; from element 2 on, each element becomes parameter idx-1, with blanks turned into
    ''' "!". For "X";a;b;;c the parameters are 1=b, 2="!", 3=c.
    ''' </summary>
    Public Shared Function Tag2QD(tag As String) As QD
        tag = Regex.Replace(tag, "^\<\#|\)\>$", String.Empty)
        Dim splitedData As String() = Split(tag, ";")
        If splitedData.Count < 2 Then ExceptionThower.BusinessRuleStop("TT_VELSARIA_EB needs atleast 2 parameters")
        Dim pCode As String = splitedData(0)
        Dim qdBuilder As New XLF2QD(pCode)
        For idx As Integer = 2 To splitedData.Count - 1
            Dim dataString As String = splitedData(idx)
            If String.IsNullOrEmpty(dataString) OrElse String.IsNullOrEmpty(dataString.Trim) Then
                dataString = "!"
            End If
            qdBuilder.AddParameter(idx - 1, dataString)
        Next
        Return qdBuilder.BuildQD
    End Function

    ''' <summary>
    ''' Uses the same parsing as Tag2QD but returns only the parameter values, from the third
    ''' element on. With two or fewer elements it returns an empty array.
    ''' </summary>
    Public Shared Function TagParameters(tag As String) As String()
        Dim listOfParams As New List(Of String)

        tag = Regex.Replace(tag, "^\<\#|\)\>$", String.Empty)
        Dim splitedData As String() = Split(tag, ";")
        If splitedData.Count <= 2 Then Return listOfParams.ToArray
        For idx As Integer = 2 To splitedData.Count - 1
            Dim dataString As String = splitedData(idx)
            If String.IsNullOrEmpty(dataString) OrElse String.IsNullOrEmpty(dataString.Trim) Then
                dataString = "!"
            End If
            listOfParams.Add(dataString)
        Next
        Return listOfParams.ToArray
    End Function

#End Region


    ''' <summary>
    ''' Builds and runs the SQL for a query definition on a clone, so the caller's pQD is not
    ''' changed. Ad hoc parameter codes are replaced as text in the SQL by their filter's database
    ''' value. The extraction uses the query's own connection string, and the table is named after
    ''' the normalised QdId, which is the name the template's band must use.
    ''' </summary>
    Public Shared Function QD2Datatable(pQD As QD) As DataTable
        Try
            Dim tmpQD As QD = pQD.Clone

            'bad code : must be fix in BO Layer
            Dim strSQL As String = String.Empty
            If tmpQD.SchemaId = "VATIN" Then
                strSQL = tmpQD.BuildSQL("", "")
                strSQL = strSQL.Replace("VATIN_SQLTEXT", TA.getVATSQL("I"))
            ElseIf tmpQD.SchemaId = "VATOUT" Then
                strSQL = tmpQD.BuildSQL("", "")
                strSQL = strSQL.Replace("VATOUT_SQLTEXT", TA.getVATSQL("O"))
            Else
                strSQL = tmpQD.BuildSQL("", "")
            End If


            For Each fCode As String In tmpQD.DetectAdhocParams
                strSQL = strSQL.Replace(fCode, tmpQD.Filters.getFieldByCode(fCode, False).FilterFromDBValue)
            Next

            Dim theDataTable As DataTable = SQLCommander.Extract(strSQL, tmpQD.MyDedicatedConStr, 0)
            ' A QdId such as "Sales Q.1-A" becomes the table name "SalesQ1A" through
            ' NormalizeTableName.
            theDataTable.TableName = NormalizeTableName(tmpQD.QdId)

            'next line: this is really bad code : for Trial Balance only. decorate the trial balance datatable with account DAG
            If Not tmpQD.SchemaId.MatchesRegExp("^TB$") Then
                CAInfoList.ApplyAccountDAG(theDataTable)
            End If
            ' DecorateTable, AddFormularColumns and the authorization filter run in this order, so
            ' formula columns see the decorated data and the authorization step sees the finished
            ' table.
            tmpQD.DecorateTable(theDataTable)
            tmpQD.AddFormularColumns(theDataTable)

            QDAuthorizatorInfo.ApplyAuthorizationAfterExtract(tmpQD.SchemaId, theDataTable)

            Return theDataTable
        Catch ex As Exception

            ' Any failure in building, running or decorating the query is reported as a
            ' business-rule stop naming the query ID, its description and the original message.
            ExceptionThower.BusinessRuleStop("Cannot run Query {0}-{1}.{2}{3}", pQD.QdId, pQD.Description, Environment.NewLine, ex.Message)
            TextLogger.Log(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the table that AddParameterSheet and SetReportValues look for by its "Parameters"
    ''' name: one row per filter of pQD. The FromCode and ToCode columns are created but not filled
    ''' here.
    ''' </summary>
    Public Shared Function QD2Parameters(pQD As QD) As DataTable
        Dim theReturnDatatable As New DataTable("Parameters")
        theReturnDatatable.Columns.Add("MyCode", GetType(String))
        theReturnDatatable.Columns.Add("TreeCode", GetType(String))
        theReturnDatatable.Columns.Add("Description", GetType(String))
        theReturnDatatable.Columns.Add("isAdhoc", GetType(String))
        theReturnDatatable.Columns.Add("isUserDefinedParameter", GetType(String))
        theReturnDatatable.Columns.Add("isScriptParameters", GetType(String))
        theReturnDatatable.Columns.Add("IsFixFilter", GetType(String))
        theReturnDatatable.Columns.Add("ForcedAND", GetType(String))
        theReturnDatatable.Columns.Add("ForcedOR", GetType(String))

        theReturnDatatable.Columns.Add("FilterFrom", GetType(String))
        theReturnDatatable.Columns.Add("FilterTo", GetType(String))
        theReturnDatatable.Columns.Add("FromCode", GetType(String))
        theReturnDatatable.Columns.Add("ToCode", GetType(String))
        For Each tmpFilter As Field In pQD.Filters
            Dim theDataRow As DataRow = theReturnDatatable.NewRow
            theDataRow.Item("MyCode") = tmpFilter.MyCode
            theDataRow.Item("TreeCode") = tmpFilter.TreeCode

            theDataRow.Item("FilterFrom") = tmpFilter.FilterFrom
            theDataRow.Item("FilterTo") = tmpFilter.FilterTo

            theDataRow.Item("Description") = tmpFilter.Description
            theDataRow.Item("isAdhoc") = tmpFilter.isAdhoc
            theDataRow.Item("isUserDefinedParameter") = tmpFilter.isUserDefinedParameter
            theDataRow.Item("isScriptParameters") = tmpFilter.isScriptParameters
            theDataRow.Item("IsFixFilter") = tmpFilter._IsFixFilter
            theDataRow.Item("ForcedAND") = tmpFilter._forcedAND
            theDataRow.Item("ForcedOR") = tmpFilter._forcedOR

            theReturnDatatable.Rows.Add(theDataRow)

        Next
        Return theReturnDatatable

    End Function

    ''' <summary>
    ''' Takes the leaf of the name and removes hyphens, commas, slashes, backslashes, whitespace and
    ''' dots, so the result can be used inside "__name__" band names and "&lt;#name.*&gt;" tags.
    ''' </summary>
    Public Shared Function NormalizeTableName(OriginalName As String) As String
        Dim removeChars As String = "[-,\/,\\,\s,\.]"
        Return Regex.Replace(OriginalName.Leaf, removeChars, String.Empty)
    End Function

#End Region

#Region "User Table"
    ''' <summary>
    ''' FlexCel raises this event for each "User table" tag in the template. e.Parameters is matched
    ''' against prefixes in a fixed order and then against keywords. "CalendarList" is tested before
    ''' "Calendar" because it also starts with "Calendar". Tables are added with DoNotDispose, so
    ''' FlexCel does not dispose them at the end of the run.
    ''' </summary>
    Private Sub Load_UserTable(sender As Object, e As UserTableEventArgs) Handles _report.UserTable
        Dim theDataTable As New DataTable(e.TableName)
        TextLogger.Debug("Loading user table {0}", e.TableName)
        ' If an input table already has the requested name, the handler adds nothing and that
        ' input table is used.
        For Each tmpDataTable As DataTable In _dataTables
            If tmpDataTable.TableName.Equals(e.TableName) Then
                Exit Sub
            End If
        Next

        Dim dataSource As String = e.Parameters
        ' Parsed up front so the QD-keyword form below can be recognised by the presence of a QD
        ' key.
        Dim _params As Dictionary(Of String, String) = dataSource.SplitToParaDicBySemiColon
        If dataSource.StartsWith(STR_VelvatixUTD_) Then
            Add_UTD_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith(STR_VelvatixQD_) Then
            Add_LanletecQD_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf _params.ContainsKey(STR_QD) Then
            Add_LanletecQD_As_UserTable(_params, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.MatchesRegExp("^API\/") Then
            Dim returnDataTable As DataTable = LanletecAPI.GetDataTable(dataSource)
            ' When the API call returns Nothing, control falls through to the keyword Select Case
            ' below with the "API/..." text as the keyword.
            If Not returnDataTable Is Nothing Then
                CType(sender, FlexCelReport).AddTable(e.TableName, returnDataTable, TDisposeMode.DoNotDispose)
                returnDataTable.TableName = e.TableName
                AddTableTo_Tag_Imp(returnDataTable)
                Exit Sub
            End If
        ElseIf dataSource.MatchesRegExp("^Settings$") Then
            CType(sender, FlexCelReport).AddTable(e.TableName, Apps.Setting.GetSettingTable(dataSource), TDisposeMode.DoNotDispose)
            Exit Sub
        ElseIf dataSource.StartsWith("""") Then
            Add_TT_VELSARIA_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("<QD ") Then
            Add_QDXML_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("<<") Then
            Add_Variables_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.MatchesRegExp("^FIX[0-9]+$") Then
            Add_Dummy_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("Images;", StringComparison.OrdinalIgnoreCase) Then
            ' The "Images;" prefix is removed in any letter case, and the remainder is passed as
            ' parameters to ReportImageList.LoadFiles.
            Dim imagesSource As String = Regex.Replace(dataSource, "^Images;", String.Empty, RegexOptions.IgnoreCase)
            Dim _imgparams As Dictionary(Of String, String) = imagesSource.SplitToParaDicBySemiColon(True)
            theDataTable = ReportImageList.LoadFiles(_imgparams)
            theDataTable.CaseSensitive = True
            theDataTable.TableName = e.TableName
            CType(sender, FlexCelReport).AddTable(e.TableName, theDataTable, TDisposeMode.DoNotDispose)
            Exit Sub
        ElseIf dataSource.MatchesRegExp("^[A-Z][0-9]$") Then
            NCInfoList.InvalidateCache()
            Dim ncList As NCInfoList = NCInfoList.GetNCInfoListByCategory(dataSource)
            Dim shredder As New ObjectShredder(Of NCInfo)()
            theDataTable = shredder.Shred(ncList, Nothing, LoadOption.OverwriteChanges)
            CType(sender, FlexCelReport).AddTable(e.TableName, theDataTable, TDisposeMode.DoNotDispose)
            theDataTable.TableName = e.TableName
            theDataTable.CaseSensitive = True
            AddTableTo_Tag_Imp(theDataTable)
            Exit Sub
        ElseIf dataSource.StartsWith("TSM", StringComparison.OrdinalIgnoreCase) Then
            Add_TSM_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("TSA", StringComparison.OrdinalIgnoreCase) Then
            Add_TSA_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("PayPlan", StringComparison.OrdinalIgnoreCase) Then
            Add_RealEstatePayments_As_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("CalendarList", StringComparison.OrdinalIgnoreCase) Then
            Add_CalendarList_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("Calendar", StringComparison.OrdinalIgnoreCase) Then
            Add_Calendar_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("YearCalendar", StringComparison.OrdinalIgnoreCase) Then
            Add_YearCalendar_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        ElseIf dataSource.StartsWith("Audit", StringComparison.OrdinalIgnoreCase) Then
            Add_Audit_UserTable(dataSource, sender, e.TableName)
            Exit Sub
        End If

        ' Keywords are matched in upper case, so "ld" and "LD" select the same list. Most branches
        ' invalidate the list's cache before reading it.
        Select Case dataSource.ToUpper
            Case "LD"
                LDInfo.InvalidateCache()
                Dim theLDInfo As LDInfo = LDInfo.GetLDInfo
                Dim shredder As New ObjectShredder(Of LDInfo)()
                theDataTable = shredder.ShredSingle(theLDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "ICBD", "BDIC"
                PI.BDInfo.InvalidateCache()
                Dim theBDInfo As PI.BDInfo = PI.BDInfo.GetBDInfo
                Dim shredder As New ObjectShredder(Of PI.BDInfo)()
                theDataTable = shredder.ShredSingle(theBDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "HRBD"
                HRBDInfo.InvalidateCache()
                Dim theHRBDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo
                Dim shredder As New ObjectShredder(Of HRBDInfo)()
                theDataTable = shredder.ShredSingle(theHRBDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "EAMBD"
                EAMBDInfo.InvalidateCache()
                Dim theEAMBDInfo As EAMBDInfo = EAMBDInfo.GetBDInfo
                Dim shredder As New ObjectShredder(Of EAMBDInfo)()
                theDataTable = shredder.ShredSingle(theEAMBDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "SOBD"
                SOBDInfo.InvalidateCache()
                Dim theSOBDInfo As SOBDInfo = SOBDInfo.GetBDInfo(False)
                Dim shredder As New ObjectShredder(Of SOBDInfo)()
                theDataTable = shredder.ShredSingle(theSOBDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "LAPARA"
                ParametersInfo.InvalidateCache()
                Dim theParasInfo As ParametersInfo = ParametersInfo.GetParametersInfo
                Dim shredder As New ObjectShredder(Of ParametersInfo)()
                theDataTable = shredder.ShredSingle(theParasInfo, Nothing, LoadOption.OverwriteChanges)
            Case "REBD"
                REDInfo.InvalidateCache()
                Dim theREDInfo As REDInfo = REDInfo.GetREDInfo
                Dim shredder As New ObjectShredder(Of REDInfo)()
                theDataTable = shredder.ShredSingle(theREDInfo, Nothing, LoadOption.OverwriteChanges)
            Case "PBD"
                PBDInfoList.InvalidateCache()
                Dim thePBDInfoList As PBDInfoList = PBDInfoList.GetPBDInfoList
                Dim shredder As New ObjectShredder(Of PBDInfo)()
                theDataTable = shredder.Shred(thePBDInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "LOC"
                LOCInfoList.InvalidateCache()
                Dim theLOCInfoList As LOCInfoList = LOCInfoList.GetLOCInfoList
                Dim shredder As New ObjectShredder(Of LOCInfo)()
                theDataTable = shredder.Shred(theLOCInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "EMP"
                EMPInfoList.InvalidateCache()
                Dim theEMPInfoList As HR.EMPInfoList = HR.EMPInfoList.GetEMPInfoList
                Dim shredder As New ObjectShredder(Of EMPInfo)()
                theDataTable = shredder.Shred(theEMPInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "LKU"
                LOOKUPInfoList.InvalidateCache()
                Dim theLOOKUPInfoList As LOOKUPInfoList = LOOKUPInfoList.GetLOOKUPInfoList
                Dim shredder As New ObjectShredder(Of LOOKUPInfo)()
                theDataTable = shredder.Shred(theLOOKUPInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "ND"
                NDInfoList.InvalidateCache()
                Dim theNDInfoList As LA.NDInfoList = LA.NDInfoList.GetNDInfoList
                Dim shredder As New ObjectShredder(Of NDInfo)()
                theDataTable = shredder.Shred(theNDInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "CA"
                LA.CAInfoList.InvalidateCache()
                Dim theCAInfoList As CAInfoList = CAInfoList.GetCAInfoList
                Dim shredder As New ObjectShredder(Of CAInfo)()
                theDataTable = shredder.Shred(theCAInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "JD"
                LA.JDInfoList.InvalidateCache()
                Dim theJDInfoList As LA.JDInfoList = LA.JDInfoList.GetJDInfoList
                Dim shredder As New ObjectShredder(Of LA.JDInfo)()
                theDataTable = shredder.Shred(theJDInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "NA"
                LA.NAInfoList.InvalidateCache()
                Dim theNAInfoList As NAInfoList = LA.NAInfoList.GetNAInfoList
                Dim shredder As New ObjectShredder(Of NAInfo)()
                theDataTable = shredder.Shred(theNAInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "CL"
                LA.CLInfoList.InvalidateCache()
                Dim theCLInfoList As CLInfoList = LA.CLInfoList.GetCLInfoList
                Dim shredder As New ObjectShredder(Of CLInfo)()
                theDataTable = shredder.Shred(theCLInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "BK"
                LA.BKInfoList.InvalidateCache()
                Dim theBKInfoList As BKInfoList = LA.BKInfoList.GetBKInfoList
                Dim shredder As New ObjectShredder(Of BKInfo)()
                theDataTable = shredder.Shred(theBKInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "CN"
                LA.CNInfoList.InvalidateCache()
                Dim theCNInfoList As CNInfoList = LA.CNInfoList.GetCNInfoList
                Dim shredder As New ObjectShredder(Of CNInfo)()
                theDataTable = shredder.Shred(theCNInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "AR"
                FA.ARInfoList.InvalidateCache()
                Dim theARInfoList As ARInfoList = FA.ARInfoList.GetARInfoList
                Dim shredder As New ObjectShredder(Of ARInfo)()
                theDataTable = shredder.Shred(theARInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "AD"
                FA.ADInfoList.InvalidateCache()
                Dim theADInfoList As ADInfoList = FA.ADInfoList.GetADInfoList
                Dim shredder As New ObjectShredder(Of ADInfo)()
                theDataTable = shredder.Shred(theADInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "IR"
                PB.IRInfoList.InvalidateCache()
                Dim theIRInfoList As IRInfoList = PB.IRInfoList.GetIRInfoList
                Dim shredder As New ObjectShredder(Of IRInfo)()
                theDataTable = shredder.Shred(theIRInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "AST"
                PI.ASTInfoList.InvalidateCache()
                Dim theASTInfoList As PI.ASTInfoList = PI.ASTInfoList.GetASTInfoList
                Dim shredder As New ObjectShredder(Of ASTInfo)()
                theDataTable = shredder.Shred(theASTInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "ID"
                IDInfoList.InvalidateCache()
                Dim theIDInfoList As IDInfoList = IDInfoList.GetIDInfoList
                Dim shredder As New ObjectShredder(Of IDInfo)()
                theDataTable = shredder.Shred(theIDInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "IB"
                IBInfoList.InvalidateCache()
                Dim theIBInfoList As IBInfoList = IBInfoList.GetIBInfoList
                Dim shredder As New ObjectShredder(Of IBInfo)()
                theDataTable = shredder.Shred(theIBInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "UNC"
                UCInfoList.InvalidateCache()
                Dim theUCInfoList As UCInfoList = UCInfoList.GetUCInfoList
                Dim shredder As New ObjectShredder(Of UCInfo)()
                theDataTable = shredder.Shred(theUCInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "LO"
                LOInfoList.InvalidateCache()
                Dim theLOInfoList As LOInfoList = LOInfoList.GetLOInfoList
                Dim shredder As New ObjectShredder(Of LOInfo)()
                theDataTable = shredder.Shred(theLOInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "MD"
                PI.MDInfoList.InvalidateCache()
                Dim theMDInfoList As PI.MDInfoList = PI.MDInfoList.GetMDInfoList
                Dim shredder As New ObjectShredder(Of MDInfo)()
                theDataTable = shredder.Shred(theMDInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "OD"
                Dim theODInfoList As ODInfoList = UsrMan.ODInfoList.GetODInfoList
                Dim shredder As New ObjectShredder(Of ODInfo)()
                theDataTable = shredder.Shred(theODInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "DB"
                Dim theDBInfoList As DBInfoList = DBInfoList.GetDBInfoList
                Dim shredder As New ObjectShredder(Of DBInfo)()
                theDataTable = shredder.Shred(theDBInfoList, Nothing, LoadOption.OverwriteChanges)

            Case "CNT"
                Dim theCNTInfoList As CNTInfoList = LA.CNTInfoList.GetCNTInfoList
                Dim shredder As New ObjectShredder(Of CNTInfo)()
                theDataTable = shredder.Shred(theCNTInfoList, Nothing, LoadOption.OverwriteChanges)

            Case "CTR"
                Dim theCTRInfoList As CTRInfoList = CTRInfoList.GetCTRInfoList
                Dim shredder As New ObjectShredder(Of CTRInfo)()
                theDataTable = shredder.Shred(theCTRInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "PRO"
                Dim theProdcutionList As PROInfoList = PROInfoList.GetPROInfoList
                Dim shredder As New ObjectShredder(Of PROInfo)()
                theDataTable = shredder.Shred(theProdcutionList, Nothing, LoadOption.OverwriteChanges)
            Case "PTI"
                Dim thePTIInfoList As PTIInfoList = PTIInfoList.GetPTIInfoList
                Dim shredder As New ObjectShredder(Of PTIInfo)()
                theDataTable = shredder.Shred(thePTIInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "RTP"
                ' Only the first table of the returned report dataset is used.
                theDataTable = RTPInfoList.GetMyReportDataset()(0)


            Case "ELC"
                Dim theELCInfoList As ELCInfoList = ELCInfoList.GetELCInfoList
                Dim shredder As New ObjectShredder(Of ELCInfo)()
                theDataTable = shredder.Shred(theELCInfoList, Nothing, LoadOption.OverwriteChanges)

            Case "MST"
                Dim theMSTInfoList As MSTInfoList = MSTInfoList.GetMSTInfoList
                Dim shredder As New ObjectShredder(Of MSTInfo)()
                theDataTable = shredder.Shred(theMSTInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "BIV"
                Dim theBIVInfoList As BIVInfoList = BIVInfoList.GetBIVInfoList
                Dim shredder As New ObjectShredder(Of BIVInfo)()
                theDataTable = shredder.Shred(theBIVInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "FCA"
                Dim theFCAInfoList As FCAInfoList = FCAInfoList.GetFCAInfoList
                Dim shredder As New ObjectShredder(Of BIVInfo)()
                theDataTable = shredder.Shred(theFCAInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "FCV"
                Dim theFCVInfoList As FCVInfoList = FCVInfoList.GetFCVInfoList
                Dim shredder As New ObjectShredder(Of BIVInfo)()
                theDataTable = shredder.Shred(theFCVInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "WBI"
                Dim theWBIInfoList As WBIInfoList = WBIInfoList.GetWBIInfoList
                Dim shredder As New ObjectShredder(Of WBIInfo)()
                theDataTable = shredder.Shred(theWBIInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "WBS_BI"
                Dim theWBIInfoList As WBIInfoList = WBIInfoList.GetWBIInfoList_BI()
                Dim shredder As New ObjectShredder(Of WBIInfo)()
                theDataTable = shredder.Shred(theWBIInfoList, Nothing, LoadOption.OverwriteChanges)
            Case "WBS_NBI"
                Dim theWBIInfoList As WBIInfoList = WBIInfoList.GetWBIInfoList_Non_BI()
                Dim shredder As New ObjectShredder(Of WBIInfo)()
                theDataTable = shredder.Shred(theWBIInfoList, Nothing, LoadOption.OverwriteChanges)

            Case "ABBR"
                Dim abbrList As List(Of ABBR) = TSAbbreviation.GetAbbrList
                Dim shredder As New ObjectShredder(Of ABBR)()
                theDataTable = shredder.Shred(abbrList, Nothing, LoadOption.OverwriteChanges)

            Case "WOT"

                Dim theWOTInfoList As CSM.WOTInfoList = CSM.WOTInfoList.GetWOTInfoList
                Dim shredder As New ObjectShredder(Of CSM.WOTInfo)()
                theDataTable = shredder.Shred(theWOTInfoList, Nothing, LoadOption.OverwriteChanges)

            ' Any other keyword is tried as a lookup category code. If no category matches, the
            ' run stops with an error that quotes the user table parameters.
            Case Else
                Dim MyCategory As CATEGORYInfo = Nothing
                If CATEGORYInfoList.ContainsCode(dataSource, MyCategory) Then
                    Dim theLOOKUPInfoList As LOOKUPInfoList = LOOKUPInfoList.GetLOOKUPInfoList_ByCategory(dataSource, False)
                    Dim shredder As New ObjectShredder(Of LOOKUPInfo)()
                    theDataTable = shredder.Shred(theLOOKUPInfoList, Nothing, LoadOption.OverwriteChanges)
                Else
                    ExceptionThower.BusinessRuleStop("Invalid parameter to user table: user table({0}) ", e.Parameters)
                End If
        End Select
        ' The table is registered under e.TableName and then given that same name, so the
        ' functions given the table through AddTableTo_Tag_Imp see it under the name the template
        ' uses.
        CType(sender, FlexCelReport).AddTable(e.TableName, theDataTable, TDisposeMode.DoNotDispose)
        theDataTable.TableName = e.TableName
        AddTableTo_Tag_Imp(theDataTable)
    End Sub


    ''' <summary>
    ''' Creates a table with a single LineId column numbered from 1 to n, taking n from the "FIXn"
    ''' text. "FIX3" gives rows 1, 2 and 3, and "FIX0" gives an empty table.
    ''' </summary>
    Private Sub Add_Dummy_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim aCount As Integer = 1
        If linkSourceCode.MatchesRegExp("^FIX[0-9]+$") Then
            aCount = linkSourceCode.ToUpper.Replace("FIX", String.Empty).ToInteger
        End If
        Dim returnDataTable As New DataTable(TableName)
        returnDataTable.Columns.Add("LineId", GetType(Integer))
        returnDataTable.CaseSensitive = True
        returnDataTable.TableName = TableName
        For idx As Integer = 1 To aCount
            returnDataTable.Rows.Add(idx)
        Next
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub

    ''' <summary>
    ''' The prefix is removed and the remainder is matched by QD.ExistsLike, which supplies the
    ''' exact stored name. When nothing matches, no table is added.
    ''' </summary>
    Private Sub Add_LanletecQD_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim qdId As String = linkSourceCode.Replace(STR_VelvatixQD_, String.Empty)
        Dim returnDataTable As New DataTable(TableName)
        Dim ExactQName As String = Nothing
        If QD.ExistsLike(qdId, ExactQName) Then
            Dim tmpQD As QD = QD.GetQD(ExactQName)
            returnDataTable = QD2Datatable(tmpQD)
            returnDataTable.CaseSensitive = True
            returnDataTable.TableName = TableName
            BarCodeDecorator.AddBarcode(returnDataTable)
            report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
            AddTableTo_Tag_Imp(returnDataTable)
        End If
    End Sub
    ''' <summary>
    ''' Variant for parameter text parsed into a dictionary. The whole dictionary, including the QD
    ''' key, is applied as filters on the loaded query before it is extracted.
    ''' </summary>
    Private Sub Add_LanletecQD_As_UserTable(params As Dictionary(Of String, String), report As FlexCelReport, TableName As String)
        Dim qdId As String = params.Item(STR_QD)
        Dim returnDataTable As New DataTable(TableName)
        Dim ExactQName As String = Nothing
        If QD.ExistsLike(qdId, ExactQName) Then
            Dim tmpQD As QD = QD.GetQD(ExactQName)
            tmpQD.AddFilterDictionary(params)
            returnDataTable = QD2Datatable(tmpQD)
            returnDataTable.CaseSensitive = True
            returnDataTable.TableName = TableName
            BarCodeDecorator.AddBarcode(returnDataTable)
            report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
            AddTableTo_Tag_Imp(returnDataTable)
        End If
    End Sub
    ''' <summary>
    ''' The prefix is removed and the rest is used as the UTD identifier. The UTE cache is
    ''' invalidated first so the table reflects current data.
    ''' </summary>
    Private Sub Add_UTD_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim qdId As String = linkSourceCode.Replace(STR_VelvatixUTD_, String.Empty)
        UTEInfoList.InvalidateCache()
        Dim returnDataTable As New DataTable(TableName)
        returnDataTable = UTEInfoList.GetDataTable(qdId)
        returnDataTable.CaseSensitive = True
        returnDataTable.TableName = TableName
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
        AddTableTo_Tag_Imp(returnDataTable)
    End Sub
    ''' <summary>
    ''' Builds a query definition from a tag whose text starts with a quote. Some table names
    ''' combined with an AnalQ0 value return several related tables from DataSetFactory, each added
    ''' under its own name. Any other tag is extracted as one table. Failures are logged and then
    ''' raised as a business-rule stop that quotes the table name and tag.
    ''' </summary>
    Private Sub Add_TT_VELSARIA_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Try
            Dim tagQD As QD = Tag2QD(linkSourceCode)
            If TableName.Equals("JL", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "LA" Then
                QDFactory.MakeUp_LAReportBase(tagQD)
                For Each dt As DataTable In DataSetFactory.GetJLDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            ElseIf TableName.Equals("AL", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "LA" Then
                For Each dt As DataTable In DataSetFactory.GetALDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            ElseIf TableName.Equals("ALVAS", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "LA" Then
                For Each dt As DataTable In DataSetFactory.GetALVASDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            ElseIf TableName.Equals("ML", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "_ME" Then
                QDFactory.Movement.MakeUp_ICReportBase(tagQD)
                For Each dt As DataTable In DataSetFactory.GetMLDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            ElseIf TableName.Equals("IL", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "_ME" Then
                QDFactory.Movement.MakeUp_ICReportBase(tagQD)
                For Each dt As DataTable In DataSetFactory.GetILDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            ElseIf TableName.Equals("SL", StringComparison.OrdinalIgnoreCase) AndAlso tagQD.AnalQ0 = "LA" Then
                For Each dt As DataTable In DataSetFactory.GetSLDataset(tagQD, TableName)
                    report.AddTable(dt.TableName, dt, TDisposeMode.DoNotDispose)
                Next
            Else
                Dim tmpDataset As DataTable = tagQD.Extract("", "")
                If PS.QDAuthorizatorInfo.AuthorizationRequired Then
                    ' When authorization is required, the schema ID is taken from the tag text by
                    ' this lookbehind pattern and used to filter the extracted rows.
                    Dim schemaId As String = Regex.Match(linkSourceCode, "(?<=0\,2\,[^\,]+\,)[_A-Z0-9]{1,}").Value.Trim
                    PS.QDAuthorizatorInfo.ApplyAuthorizationAfterExtract(schemaId, tmpDataset)
                End If
                tmpDataset.CaseSensitive = True
                tmpDataset.TableName = TableName
                report.AddTable(TableName, tmpDataset, TDisposeMode.DoNotDispose)
                AddTableTo_Tag_Imp(tmpDataset)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
            ExceptionThower.BusinessRuleStop("Cannot evaluate user table {0}. Tag: '{1}'. see detail in log file", TableName, linkSourceCode)
        End Try

    End Sub
    Private Sub Add_QDXML_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Try
            ' "<<" is escaped to "&lt;&lt;" so the XML parser reads those characters as text, not
            ' as the start of an element.
            linkSourceCode = linkSourceCode.Replace("<<", "&lt;&lt;")
            Dim root1 As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(linkSourceCode)
            Dim xmlQD As QD = QD.NewQD(root1)
            Dim returnDataTable As DataTable = QD2Datatable(xmlQD)
            BarCodeDecorator.AddBarcode(returnDataTable)
            returnDataTable.CaseSensitive = True
            returnDataTable.TableName = TableName
            report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
            AddTableTo_Tag_Imp(returnDataTable)
        Catch ex As Exception
            TextLogger.Log(ex)
            ExceptionThower.BusinessRuleStop("Cannot evaluate user table {0}. Tag: '{1}'. see detail in log file", TableName, linkSourceCode)
        End Try

    End Sub
    ''' <summary>
    ''' Expects exactly three parts split on ";" or ",": keyword, employee code(s) and period, as in
    ''' the error message. The period text is converted with SmartPeriod. Multiple employees are
    ''' joined with "|", which this split does not cut.
    ''' </summary>
    Private Sub Add_TSM_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim empCode As String = String.Empty
        Dim period As String = "T"
        If params.Count = 3 Then
            empCode = params(1)
            period = SmartPeriod.StringToPeriod(params(2)).toSunPeriod
        Else
            ExceptionThower.BusinessRuleStop("Timesheet syntax : User table(TSM;E0001;2011-012). E0001 can be multiple employees like <<E0001|E0002 ...")
        End If
        Dim returnDataTable As DataTable = TSMs.GetTSMsTableOfEmployees(empCode, period)
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
        returnDataTable.TableName = TableName
        returnDataTable.CaseSensitive = True
        AddTableTo_Tag_Imp(returnDataTable)
    End Sub

    ''' <summary>
    ''' Uses the same three-part syntax as TSM, but loads timesheet approvals and converts them to a
    ''' table with ObjectShredder.
    ''' </summary>
    Private Sub Add_TSA_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim empCode As String = String.Empty
        Dim period As String = "T"
        If params.Count = 3 Then
            empCode = params(1)
            period = SmartPeriod.StringToPeriod(params(2)).toSunPeriod
        Else
            ExceptionThower.BusinessRuleStop("Timesheet approval syntax : User table(TSA;E0001;2011-012). E0001 can be multiple employees like <<E0001|E0002 ...")
        End If
        Dim theTSAInfoList As TSAInfoList = TSAInfoList.GetTSAInfoList(empCode, period)
        Dim shredder As New ObjectShredder(Of TSAInfo)()
        Dim returnDataTable As DataTable = shredder.Shred(theTSAInfoList.ToList, Nothing, LoadOption.OverwriteChanges)

        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
        returnDataTable.TableName = TableName
        returnDataTable.CaseSensitive = True
        AddTableTo_Tag_Imp(returnDataTable)
    End Sub

    ''' <summary>
    ''' Expects exactly three parts: keyword, start date and number of days. The day count is
    ''' converted with ToInteger.
    ''' </summary>
    Private Sub Add_CalendarList_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim theFromDate As String = String.Empty
        Dim theNumberOfDays As Integer = 0
        If params.Count = 3 Then 'CalendarList;2012-01-01;31
            theFromDate = params(1)
            theNumberOfDays = params(2).ToInteger
        Else
            ExceptionThower.BusinessRuleStop("CalendarList syntax : User table(CalendarList;2012-01-01;31)")
        End If
        Dim returnDataTable As DataTable = DataSetFactory.GetCalendarList(theFromDate, theNumberOfDays, TableName)
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub

    ''' <summary>
    ''' The parts are optional in order: the period, parsed with SmartPeriod, a date format, and a
    ''' flag matching "Y", "True" or "1". Missing parts keep zero or empty defaults, and more than
    ''' four parts stop the run.
    ''' </summary>
    Private Sub Add_Calendar_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim pPeriod As Integer = 0
        Dim pYear As Integer = 0
        If params.Count >= 2 Then
            Dim sp As New SmartPeriod(params(1))
            pPeriod = sp.Period
            pYear = sp.Year
        End If
        Dim pDateFormat As String = String.Empty
        If params.Count >= 3 Then
            pDateFormat = params(2)
        End If

        Dim showDateOfTheMonth As Boolean = False
        If params.Count = 4 Then
            showDateOfTheMonth = params(3).MatchesRegExp("^Y|^True|^1$")
        End If

        If params.Count > 4 Then
            ExceptionThower.BusinessRuleStop("Calendar syntax : User table(Calendar;2012-001;yyyy-MM-dd;ShowDateOfTheMonth as Y/N)")
        End If
        Dim returnDataTable As DataTable = DataSetFactory.GetCalendarTable(CByte(pPeriod), pYear, TableName, pDateFormat, showDateOfTheMonth)
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub
    ''' <summary>
    ''' A four-digit second part is taken directly as the year; anything else is parsed as a
    ''' SmartPeriod and only its year is used. More than four parts stop the run.
    ''' </summary>
    Private Sub Add_YearCalendar_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim pPeriod As Integer = 0
        Dim pYear As Integer = 0

        If params.Count >= 2 Then
            If (params(1).Length = 4 AndAlso params(1).MatchesRegExp("^[0-9]{4}$")) Then
                pYear = params(1).ToInteger
            Else
                Dim sp As New SmartPeriod(params(1))
                pPeriod = sp.Period
                pYear = sp.Year
            End If

        End If


        If params.Count > 4 Then
            ExceptionThower.BusinessRuleStop("Calendar syntax : User table(YearCalendar;2012")
        End If
        Dim returnDataTable As DataTable = DataSetFactory.GetYearCalendar(pYear, TableName)
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub

    ''' <summary>
    ''' With two parts, the whole log for the category is loaded. With three, it is narrowed to the
    ''' key in the third part. The category is trimmed but the key is not.
    ''' </summary>
    Private Sub Add_Audit_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c, ","c)
        Dim pCategory As String = String.Empty
        Dim pKey As String = String.Empty
        Dim pPeriod As Integer = 0
        Dim returnDataTable As DataTable = Nothing

        If params.Count = 3 Then
            pKey = params(2)
            pCategory = params(1).Trim
            returnDataTable = ALOGInfoList.GetLogForCategoryAndKey(pCategory, pKey).GetReportDatasetOf(pCategory, TableName)
        ElseIf params.Count = 2 Then
            pCategory = params(1).Trim
            returnDataTable = ALOGInfoList.GetLogForCategory(pCategory).GetReportDatasetOf(pCategory, TableName)
        Else
            ExceptionThower.BusinessRuleStop("Audit Log syntax : User table(Audit;velvatix.BO.LA.CA;key)")
        End If

        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub

    ''' <summary>
    ''' Removes "&lt;&lt;" and makes each item split on ";", "," or "|" a row of a one-column
    ''' Parameter table. "&lt;&lt;A|B,C" gives the rows A, B and C.
    ''' </summary>
    Private Sub Add_Variables_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        linkSourceCode = linkSourceCode.Replace("<<", String.Empty)
        Dim params As String() = linkSourceCode.Split(";"c, ","c, "|"c)
        Dim returnDataTable As New DataTable(TableName)
        returnDataTable.Columns.Add("Parameter", GetType(String))
        For Each p As String In params
            Dim dr As DataRow = returnDataTable.NewRow
            dr.Item(0) = p
            returnDataTable.Rows.Add(dr)
        Next
        report.AddTable(TableName, returnDataTable, TDisposeMode.DoNotDispose)
    End Sub

    ''' <summary>
    ''' Expects exactly two ";"-separated parts. The contracts in the second part have "&lt;&lt;"
    ''' removed and are split on "," or "|" before the payment plan is built.
    ''' </summary>
    Private Sub Add_RealEstatePayments_As_UserTable(linkSourceCode As String, report As FlexCelReport, TableName As String)
        Dim params As String() = linkSourceCode.Split(";"c)
        Dim rutung As String = String.Empty
        Dim returnDatatable As DataTable
        If params.Count = 2 Then
            rutung = params(1)
            rutung = rutung.Replace("<<", String.Empty)
            returnDatatable = CTRInfoList.CreatePaymentPlan(rutung.Split(","c, "|"c))
            returnDatatable.TableName = TableName
            report.AddTable(TableName, returnDatatable, TDisposeMode.DoNotDispose)
        Else
            ExceptionThower.BusinessRuleStop("Payment syntax: User table(PayPlan;contracts). Contracts can be multiple employees like <<CTR0001,CTR0002 ...")
        End If

    End Sub


#End Region

End Class
