' Applies PeriodSpan(-1) to the given period, or to the current period when none is passed, and
' returns the result's toSunPeriod form. Errors return their message.
Imports velvatix.Helper

Public Class PH_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object

        Dim sp As SmartPeriod
        Try
            ' A null array throws here and its message is returned.
            If parameters.Length > 1 Then Throw New ArgumentException("PH tag accept one OR no parameter")
            ' A single Nothing parameter falls back to the current period.
            If parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                sp = New SmartPeriod(parameters(0).Value)
                Return sp.PeriodSpan(-1).toSunPeriod
            Else
                sp = SmartPeriod.CurrentPeriod
                Return sp.PeriodSpan(-1).toSunPeriod
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
