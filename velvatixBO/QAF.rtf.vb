Imports velvatix.Helper

Public Class QAF_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            ' A single parameter that is Nothing skips this branch and falls through to the
            ' current-period case, as if no parameter had been given.
            If parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' First period of the quarter, with three periods per quarter. Period 5 gives (4 \
                ' 3) * 3 + 1 = 4, written as the four-digit year then 004.
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 1)
            ElseIf parameters.Length > 1 Then
                Throw New ArgumentException("QAF tag accept one OR no parameter")
            Else
                ' Reached with no parameters or one Nothing parameter; applies the same
                ' quarter-start formula to the current period.
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", c.Year, ((c.Period - 1) \ 3) * 3 + 1)
            End If
        Catch ex As Exception
            ' Any failure, including the too-many-parameters check, becomes the tag's text value
            ' instead of propagating.
            Return ex.Message
        End Try
    End Function
End Class
