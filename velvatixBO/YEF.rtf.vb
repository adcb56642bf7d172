' Evaluates the YEF tag as the year before the given or current period, padded to four digits,
' followed by a fixed period written "001". A missing or Nothing parameter falls back to
' smartPeriod.CurrentPeriod.
Imports velvatix.Helper

Public Class YEF_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters.Length > 1 Then
                Throw New ArgumentException("YEF tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' The incoming period is ignored; only c.Year decides the result.
                Return String.Format("{0:0000}{1:000}", c.Year - 1, 1)
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", c.Year - 1, 1)
            End If
        Catch ex As Exception
            ' Errors are returned as text.
            Return ex.Message
        End Try
    End Function
End Class
