' Takes exactly one parameter, derives the following code with StrUtilities.GuessNextString and
' passes it through SatResourceProxy.ResStr. Any failure, including a wrong count, returns the
' exception message.
Imports velvatix.Helper

Public Class NextCode_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters As EkRtfBase.EkReportVariable()) As Object
        Try
            If parameters Is Nothing OrElse parameters.Length <> 1 Then Throw New ArgumentException("NextCode tag accept only one parameter")
            Return SatResourceProxy.ResStr(StrUtilities.GuessNextString(parameters(0).Value))
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
End Class
