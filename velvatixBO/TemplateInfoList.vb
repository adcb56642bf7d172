' Lists report template files in the template folder and matches them against the template names
' that the application's definitions expect. GetInfoList scans the folder, and GetInfoDic keys
' those files by the name before ".template.xls" or ".rtf". GetTemplates gathers the expected
' names from report, query, command, form, mail and gadget definitions, clearing each source's
' cache before reading it. The two comparison methods join the files and names by Code, either
' keeping only the matches or annotating every entry, and GetReportDataset turns the file list and
' the annotated list into tables. Instances are themselves file lists that can be filtered.
Imports System.IO
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Public Class TemplateInfoList
    Inherits List(Of FileInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Builds a new list on every call from the top-level files of the template folder; a missing
    ''' folder gives an empty list rather than an error.
    ''' </summary>
    Public Shared Function GetInfoList() As TemplateInfoList
        Dim sTemplatePath As String = FlexcelRepository.GetTemplateFolder
        Dim oList As New TemplateInfoList
        If My.Computer.FileSystem.DirectoryExists(sTemplatePath) Then
            Dim mFiles = My.Computer.FileSystem.GetFiles(sTemplatePath, FileIO.SearchOption.SearchTopLevelOnly)
            For Each sFile As String In mFiles
                ' The test is on the full path, so any file whose name ends in "old", such as a
                ' renamed backup, is left out.
                If sFile.EndsWith("old") Then Continue For
                Dim oFileInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(sFile)
                oList.Add(oFileInfo)
            Next
        End If
        Return oList
    End Function

    ''' <summary>
    ''' Maps a template name to its file. "Invoice.template.xlsx" gives the key "Invoice", because
    ''' the lookahead also matches the start of the longer extension, and "Letter.rtf" gives
    ''' "Letter".
    ''' </summary>
    Private Shared Function GetInfoDic() As Dictionary(Of String, FileInfo)
        Dim dicResult As New Dictionary(Of String, FileInfo)

        For Each oFileInfo As FileInfo In GetInfoList()
            Dim sKey As String = Regex.Match(oFileInfo.Name, ".+(?=\.template.xls)|.+(?=\.rtf)").Value
            ' Files matching neither pattern give an empty key and are skipped; when two files
            ' share a key, the first one returned by the folder scan is kept.
            If String.IsNullOrEmpty(sKey) OrElse dicResult.ContainsKey(sKey) Then Continue For
            dicResult.Add(sKey, oFileInfo)
        Next

        Return dicResult
    End Function

    ''' <summary>
    ''' Keeps only expected templates whose Code has a local file and replaces their Description
    ''' with that file's full path; the entries changed are the objects newly built by GetTemplates.
    ''' </summary>
    Public Shared Function GetTemplatesWithFileExists() As List(Of SimpleInfo)
        Dim result As List(Of SimpleInfo) = New List(Of SimpleInfo)
        Dim dicFileInfo As Dictionary(Of String, FileInfo) = GetInfoDic()

        For Each oTemplate As SimpleInfo In GetTemplates()
            If dicFileInfo.ContainsKey(oTemplate.Code) Then
                oTemplate._Description = dicFileInfo(oTemplate.Code).FullName
                result.Add(oTemplate)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns every expected template, found or not, as new copies; for a found file, a
    ''' description such as "Sales" becomes "Sales. File name:" followed by the full path.
    ''' </summary>
    Private Shared Function GetTemplatesWithFileStatus() As List(Of SimpleInfo)
        Dim result As List(Of SimpleInfo) = New List(Of SimpleInfo)
        Dim dicFileInfo As Dictionary(Of String, FileInfo) = GetInfoDic()

        For Each oTemplate As SimpleInfo In GetTemplates()
            Dim oTemplate2 As New SimpleInfo With {._Code = oTemplate.Code, ._Description = oTemplate.Description, ._LookUp = oTemplate.LookUp}

            If dicFileInfo.ContainsKey(oTemplate.Code) Then
                oTemplate2._Description &= ". File name:" & dicFileInfo(oTemplate.Code).FullName
            End If

            result.Add(oTemplate2)
        Next

        Return result
    End Function

    ''' <summary>
    ''' The order of the sources here sets the row order in both comparison results. The same Code
    ''' can appear more than once, for example from a definition and from a built-in entry, and each
    ''' copy is checked on its own.
    ''' </summary>
    Private Shared Function GetTemplates() As List(Of SimpleInfo)
        Dim list As New List(Of SimpleInfo)

        list.AddRange(GetRD_Templates())
        list.AddRange(GetQD_Templates())
        list.AddRange(GetCMD_Templates())
        list.AddRange(GetFORM_Templates())
        list.AddRange(GetEmail_Templates())
        list.AddRange(GetGadget_Templates())

        Return list
    End Function

    Private Shared Function GetRD_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)

        ' The definition cache is invalidated before reading, as in each source method below, so
        ' the list is read after the cache is cleared.
        RDInfoList.InvalidateCache()
        For Each oRDInfo As RDInfo In RDInfoList.GetRDInfoList
            result.Add(New SimpleInfo With {._Code = oRDInfo.Code, ._Description = oRDInfo.Description,
                                          ._LookUp = "RD:" + oRDInfo.LookUp})
        Next

        ' Built-in report templates follow the user-defined ones with an "RD:" LookUp; entries
        ' with an empty LookUp still take part in file matching by Code.
        result.Add(New SimpleInfo With {._Code = "AL", ._Description = "Buit-In. Account Listing",
                                         ._LookUp = "RD:AL"})

        result.Add(New SimpleInfo With {._Code = "JL", ._Description = "Buit-In. Journal Listing",
                                         ._LookUp = "RD:JL"})

        result.Add(New SimpleInfo With {._Code = "LQ", ._Description = "Buit-In. Ledger Inquiry",
                                         ._LookUp = "RD:LQ"})
        result.Add(New SimpleInfo With {._Code = "ASL", ._Description = "Buit-In. Asset Listing",
                                        ._LookUp = "RD:ASL"})
        result.Add(New SimpleInfo With {._Code = "SL", ._Description = "Buit-In. Sales Listing",
                                        ._LookUp = "RD:SL"})
        result.Add(New SimpleInfo With {._Code = "PKL", ._Description = "Buit-In. Picking List",
                                        ._LookUp = "RD:PKL"})
        result.Add(New SimpleInfo With {._Code = "EEV", ._Description = "Buit-In. Employee Event",
                                        ._LookUp = "RD:EEV"})
        result.Add(New SimpleInfo With {._Code = "ELC", ._Description = "Buit-In. Employee Labor Contract",
                                ._LookUp = "RD:ELC"})
        result.Add(New SimpleInfo With {._Code = "EPR", ._Description = "Buit-In. Employee Payroll",
                                ._LookUp = "RD:EPR"})
        result.Add(New SimpleInfo With {._Code = "TSH", ._Description = "Buit-In. TimeSheet",
                                ._LookUp = "RD:TSH"})
        result.Add(New SimpleInfo With {._Code = "LVA", ._Description = "Buit-In. Leave Approval",
                                ._LookUp = "RD:TSH"})
        result.Add(New SimpleInfo With {._Code = "TSA", ._Description = "Buit-In. TimeSheet Approval",
                                ._LookUp = "RD:TSA"})
        result.Add(New SimpleInfo With {._Code = "EMPL_ADV", ._Description = "Buit-In. Employee Advance",
                                ._LookUp = "RD:ADV"})
        result.Add(New SimpleInfo With {._Code = "ML", ._Description = "Buit-In. Movement Listing",
                                ._LookUp = "RD:ML"})
        result.Add(New SimpleInfo With {._Code = "IL", ._Description = "Buit-In. Item Listing",
                                ._LookUp = "RD:IL"})
        result.Add(New SimpleInfo With {._Code = "NQ", ._Description = "Buit-In. Inventory Listing",
                                ._LookUp = "RD:NQ"})
        result.Add(New SimpleInfo With {._Code = "InventoryInquiry", ._Description = "Buit-In. Inventory Listing",
                                ._LookUp = ""})
        result.Add(New SimpleInfo With {._Code = "TB", ._Description = "Buit-In. Trial Balance",
                        ._LookUp = ""})

        result.Add(New SimpleInfo With {._Code = "INVIO", ._Description = "Buit-In. Inventory input/output",
                        ._LookUp = ""})

        result.Add(New SimpleInfo With {._Code = "CUS_STM", ._Description = "Buit-In. Customer Statement", ._LookUp = "RD:CLS"})
        result.Add(New SimpleInfo With {._Code = "SUP_STM", ._Description = "Buit-In. Supplier Statement", ._LookUp = "RD:CLS"})


        Return result

    End Function


    Private Shared Function GetFORM_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)
        PBFInfoList.InvalidateCache()
        ' Only forms that name a report template count; that template name becomes Code, and
        ' LookUp points back to the form as "FORM:" plus its code.
        For Each oPBFInfo As PBFInfo In PBFInfoList.GetPBFInfoList
            If Not String.IsNullOrEmpty(oPBFInfo.ReportTemplate) Then
                result.Add(New SimpleInfo With {._Code = oPBFInfo.ReportTemplate, ._Description = oPBFInfo.Descriptn,
                                          ._LookUp = "FORM:" + oPBFInfo.Code})
            End If
        Next
        Return result

    End Function

    Private Shared Function GetCMD_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)
        CMDInfoList.InvalidateCache()
        ' Commands with a Template are included, but Code is taken from GetTemplateName() rather
        ' than from the Template value itself.
        For Each oCMDInfo As CMDInfo In CMDInfoList.GetCMDInfoList
            If Not String.IsNullOrEmpty(oCMDInfo.Template) Then
                result.Add(New SimpleInfo With {._Code = oCMDInfo.GetTemplateName(), ._Description = oCMDInfo.Description,
                                          ._LookUp = "Command:" + oCMDInfo.Code})
            End If
        Next
        Return result

    End Function

    Private Shared Function GetGadget_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)
        Gadget.GadgetInfoList.InvalidateCache()

        For Each oGadInfo As Gadget.GadgetInfo In Gadget.GadgetInfoList.GetGadgetInfoList
            ' Only gadgets of the listed Excel, spread, chart, grid and list types are examined;
            ' each one's XML configuration is loaded from the "GAD" repository by GadgetId.
            If oGadInfo.GadgetType.MatchesRegExp("velvatix\.UI\.Gadget\.ExcelGadget|velvatix\.UI\.Gadget\.SpreadGadget|velvatix\.UI\.Gadget\.ChartGadget|velvatix\.UI\.Gadget\.GridGadget|velvatix\.UI\.Gadget\.ListGadget", True) = True Then
                Dim repository = New RFMSCRepository("GAD")
                Dim sXmlConfig As String = repository.LoadFromRepository(oGadInfo.GadgetId, False)

                Dim oXElemt As XElement = XElement.Parse(sXmlConfig)
                ' The VB Value extension gives the first matching element's text, or Nothing when
                ' there is none, and Nz turns that into an empty string. A QD element is used only
                ' when no ExcelTemplate text is found, and gadgets with neither are skipped.
                Dim sTemplateName As String = Nz(oXElemt.Descendants(XName.Get("ExcelTemplate", "")).Value, String.Empty)

                If String.IsNullOrEmpty(sTemplateName) Then
                    sTemplateName = Nz(oXElemt.Descendants(XName.Get("QD", "")).Value, String.Empty)
                End If

                If Not String.IsNullOrEmpty(sTemplateName) Then
                    ' LookUp joins the runtime type name of the gadget info object with its
                    ' GadgetId.
                    result.Add(New SimpleInfo With {._Code = sTemplateName, ._Description = oGadInfo.Description,
                                              ._LookUp = oGadInfo.GetType.ToString & ":" + oGadInfo.GadgetId})
                End If

            End If
        Next

        Return result

    End Function

    Private Shared Function GetQD_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)

        SQLBuilder.QDInfoList.InvalidateCache()
        ' Every query definition counts, with its own Code as the template name and the fixed
        ' LookUp "QD".
        For Each oQDInfo As SQLBuilder.QDinfo In SQLBuilder.QDInfoList.GetQDInfoList
            result.Add(New SimpleInfo With {._Code = oQDInfo.Code, ._Description = oQDInfo.Description,
                                          ._LookUp = "QD"})
        Next
        Return result

    End Function

    Private Shared Function GetEmail_Templates() As List(Of SimpleInfo)
        Dim result As New List(Of SimpleInfo)

        Mail.MCDInfoList.InvalidateCache()
        For Each oMCDInfo As Mail.MCDInfo In Mail.MCDInfoList.GetMCDInfoList
            ' Mail definitions with a Template are included, using the template as Code and
            ' "MAIL:" plus the definition code as LookUp.
            If Not String.IsNullOrEmpty(oMCDInfo.Template) Then
                result.Add(New SimpleInfo With {._Code = oMCDInfo.Template, ._Description = oMCDInfo.Description,
                                                ._LookUp = "MAIL:" + oMCDInfo.Code})
            End If
        Next
        Return result

    End Function

    ''' <summary>
    ''' Filters by a case-sensitive substring of each file's full path and returns a new list,
    ''' leaving this one unchanged.
    ''' </summary>
    Public Function SearchFor(ByVal search As String) As TemplateInfoList
        Dim result As New TemplateInfoList

        For Each oItem As FileInfo In Me
            If oItem.FullName.Contains(search) Then
                result.Add(oItem)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Works like SearchFor, but matches each full path against a regular expression through
    ''' MatchesRegExp.
    ''' </summary>
    Public Function SearchByRegex(ByVal search As String) As TemplateInfoList
        Dim result As New TemplateInfoList

        For Each oItem As FileInfo In Me
            If oItem.FullName.MatchesRegExp(search, True) Then
                result.Add(oItem)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Appends two tables to the datasets from TMPLInfoList: "LocalTemplateFiles" from a fresh
    ''' folder scan, and "RequiredTemplates" holding every expected template with its file status.
    ''' </summary>
    Public Shared Function GetReportDataset() As List(Of DataTable)
        Dim mResult As List(Of DataTable) = TMPLInfoList.GetMyReportDataset()

        Dim oTmplList As TemplateInfoList = GetInfoList()
        Dim oTBL As DataTable = List2Table.CreateTable(oTmplList, "LocalTemplateFiles")
        mResult.Add(oTBL)

        Dim mTemplates As List(Of SimpleInfo) = TemplateInfoList.GetTemplatesWithFileStatus()
        Dim oRequired = List2Table.CreateTable(mTemplates, "RequiredTemplates")
        mResult.Add(oRequired)

        Return mResult
    End Function

    ''' <summary>
    ''' The IQueryWorkSheet members below return fixed values for the template browser, and
    ''' CommandOf hands the shortcut to Action.CommandOf.
    ''' </summary>
    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return ""
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "Design"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "Template_Browser"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return {"Download", "Upload", "Seperator", "Delete"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return "velvatix.BO.SQLBuilder.QD.Design"
    End Function

    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub
End Class
