' Evaluates the QAT tag as a four-digit year followed by a three-digit period. The period is the
' last one in the three-period block holding the given or current period.
Imports velvatix.Helper

Public Class QAT_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters.Length > 1 Then
                Throw New ArgumentException("QAT tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' Integer division groups periods in threes. For example, Period 5 gives (4\3)*3+3
                ' = 6, written "006", and periods 4 to 6 all map there.
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 3)
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 3)
            End If
        Catch ex As Exception
            ' Errors are returned as the tag's text rather than thrown.
            Return ex.Message
        End Try
    End Function
End Class
