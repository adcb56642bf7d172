' Returns the Sunday starting the week that contains the tag's date argument, formatted
' yyyy-MM-dd.
Imports velvatix.Data
Imports EkTableAdapters

Public Class WSTART_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            Dim d As New Helper.SmartDate
            If Not parameters Is Nothing AndAlso parameters.Count >= 1 AndAlso Not parameters(0) Is Nothing Then d.Text = parameters(0).Value
            Dim dw As DayOfWeek = d.Date.DayOfWeek
            ' Sunday is DayOfWeek 0, so a Friday (5) steps back five days, while a Sunday stays
            ' unchanged.
            Dim dt As DateTime = d.Date.AddDays(-1 * dw)
            Return dt.ToString("yyyy-MM-dd")
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
