' Wraps the single argument in a SmartPeriod and returns its Text. No argument, an extra argument
' or an exception inside SmartPeriod makes the exception message the result text instead.
Imports velvatix.Helper
Imports EkRtfBase

Public Class PERIOD2STR_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 1 Then
                With New SmartPeriod(parameters(0).Value)
                    Return .Text
                End With
            Else
                Throw New ArgumentException("PERIOD2STR Accept only one parameter")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
