Imports velvatix.Helper

Partial Public Class RtfReporter

    ''' <summary>The local path of a Word template.</summary>
    Public Shared Function GetTemplateName(ByVal pTemplateID As String) As String
        Return RtfRepository.GetTemplateName(pTemplateID)
    End Function

    ''' <summary>
    ''' Gets the template (downloaded when newer; a starting one listing the tables' columns when
    ''' none exists), loads it, adds every table under its name, then the built-in variables
    ''' (after the additional ones) and the functions.
    ''' </summary>
    Private Sub ArrangeDataBeforeRun()
        AutoDownloadTemplateIfNeeded()
        Dim templateName As String = RtfRepository.GetTemplateName(_templateID)
        If Not My.Computer.FileSystem.FileExists(templateName) Then BuildTemplate(templateName)
        Dim data As Byte() = My.Computer.FileSystem.ReadAllBytes(templateName)
        _report.SetTemplateBuffer(data, data.Length)
        For Each dt As DataTable In _dataTable
            _report.ReportData.Add(dt, dt.TableName)
        Next
        SetReportValues()
        SetReportFunctions()
    End Sub
End Class
