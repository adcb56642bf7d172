' Returns the second period minus the first, through SmartPeriod's subtraction operator. Exactly
' two parameters are required, and any error comes back as its message text.
Imports velvatix.Helper

Public Class PERIODDIFF_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            If parameters Is Nothing OrElse parameters.Length <> 2 Then Throw New ArgumentException("PERIODDIFF Accept 2 parameters")
            Dim sp1 As New SmartPeriod(parameters(0).Value)
            Dim sp2 As New SmartPeriod(parameters(1).Value)
            Return sp2 - sp1
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
