' Evaluates the PN report tag. The tag takes a period from its single parameter, or from
' smartPeriod.CurrentPeriod when there is none. It then returns periodSpan(+1).toSunPeriod on that
' period.
Imports velvatix.Helper

Public Class PN_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters.Length > 1 Then
                Throw New ArgumentException("PN tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                Return c.periodSpan(+1).toSunPeriod
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                Return c.periodSpan(+1).toSunPeriod

            End If
        Catch ex As Exception
            ' Any failure, including the too-many-parameters error, becomes the tag's text output
            ' instead of being raised.
            Return ex.Message
        End Try
    End Function
End Class
