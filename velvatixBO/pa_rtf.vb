' Returns a period in toSunPeriod form. It is parsed from the single parameter, or it is the
' current period when none is given. Errors return their message.
Imports velvatix.Helper

Public Class PA_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sp As SmartPeriod
        Try
            ' A null array throws here and returns its message.
            If parameters.Length > 1 Then Throw New ArgumentException("PA tag accept one OR no parameter")
            ' A single Nothing parameter also uses the current period.
            If parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                sp = New SmartPeriod(parameters(0).Value)
                Return sp.toSunPeriod
            Else
                Return SmartPeriod.CurrentPeriod.toSunPeriod
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


End Class
