' Evaluates the QHF tag. It calls periodSpan(-3) on the given or current period, then formats c's
' Year and the first period of c's three-period block as four plus three digits.
Imports velvatix.Helper

Public Class QHF_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters.Length > 1 Then
                Throw New ArgumentException("QHF tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' The return value is discarded, so this step affects the output only through
                ' changes it makes to c.
                c.periodSpan(-3)
                ' For example, Period 7 after the call gives (6\3)*3+1 = 7, written "007".
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 1)
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                c.periodSpan(-3)
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 1)
            End If
        Catch ex As Exception
            ' Errors become the returned text.
            Return ex.Message
        End Try
    End Function
End Class
