Partial Public Class RFMSCRepository

    ''' <summary>The repository of the installation (entity code "***"), shared by every entity.</summary>
    Public Shared Function GetServerRFMSC() As RFMSCRepository
        Return New RFMSCRepository With {.ProductCode = "***"}
    End Function
End Class

Partial Public Class RtfRepository

    ''' <summary>Path of the template in the entity's template folder ("&lt;key&gt;.rtf").</summary>
    Public Shared Function GetTemplateName(ByVal key As String) As String
        key = If(key, String.Empty)
        If Not key.EndsWith(".rtf", StringComparison.OrdinalIgnoreCase) Then key &= ".rtf"
        Return My.Computer.FileSystem.CombinePath(FlexcelRepository.GetTemplateFolder(), key)
    End Function

    ''' <summary>Path of a report in the user's report folder ("&lt;name&gt;.rtf").</summary>
    Public Shared Function GetReportFileName(ByVal reportName As String) As String
        Return My.Computer.FileSystem.CombinePath(FlexcelRepository.GetReportFolder(), If(reportName, String.Empty) & ".rtf")
    End Function
End Class
