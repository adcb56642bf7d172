' Shifts the period in the first parameter by the signed whole number in the second, using
' SmartPeriod's addition, and returns the result's DBValue. Errors return their message.
Imports velvatix.Helper

Public Class PERIODOFFSET_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sPeriod As String, smp As SmartPeriod
        Try
            If parameters Is Nothing OrElse parameters.Length <> 2 Then Throw New ArgumentException("PERIODOFFSET Accept 2 parameters")
            sPeriod = parameters(1).Value
            ' Only digits and signs pass, so "3", "-2" or "+1" are accepted. Letters or decimals
            ' raise the error below.
            If sPeriod.MatchesRegExp("^[0-9\-\+]{1,}$", True) Then
                smp = New SmartPeriod(parameters(0).Value)
                Return (smp + CType(sPeriod, Integer)).DBValue
            Else
                Throw New ArgumentException("second parameters must be integer")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
