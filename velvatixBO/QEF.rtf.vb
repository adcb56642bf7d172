' Evaluates the QEF tag from the given period, or from smartPeriod.CurrentPeriod when there is no
' parameter or it is Nothing. It writes the year before that period in four digits, then the first
' period of its three-period block in three digits.
Imports velvatix.Helper

Public Class QEF_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try

            If parameters.Length > 1 Then
                Throw New ArgumentException("QEF tag accept one OR no parameter")
            ElseIf parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                Dim c As New smartPeriod(parameters(0).Value)
                ' For example, Period 5 gives (4\3)*3+1 = 4, written "004". Only the formatted
                ' year is decreased, not c.
                Return String.Format("{0:0000}{1:000}", c.Year - 1, ((c.Period - 1) \ 3) * 3 + 1)
            Else
                Dim c As smartPeriod = smartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", c.Year - 1, ((c.Period - 1) \ 3) * 3 + 1)
            End If
        Catch ex As Exception
            ' Errors are returned as text in place of the value.
            Return ex.Message
        End Try
    End Function
End Class
