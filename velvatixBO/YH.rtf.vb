' Evaluates the YH tag. It sets the given or current period to period 1, applies periodSpan(-1),
' and then prints c's Year and Period as four plus three digits.
Imports velvatix.Helper

Public Class YH_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters.Length > 1 Then
                Throw New ArgumentException("YH tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' Forcing Period to 1 first means c's original period never affects the output;
                ' only its year and periodSpan's handling of period 1 do.
                c.Period = 1 : c.periodSpan(-1)
                ' Unlike the quarter tags, the printed period is c.Period itself, with no
                ' grouping.
                Return String.Format("{0:0000}{1:000}", c.Year, c.Period)
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                c.Period = 1 : c.periodSpan(-1)
                Return String.Format("{0:0000}{1:000}", c.Year, c.Period)
            End If
        Catch ex As Exception
            ' Errors are returned as text.
            Return ex.Message
        End Try
    End Function
End Class
