' Returns the text SatResourceProxy.ResStr gives for the single argument. No argument, more than
' one, or a failing lookup returns the exception message instead.
Imports velvatix.Helper
Imports EkRtfBase

Public Class Translate_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 1 Then
                Return SatResourceProxy.ResStr(parameters(0).Value)
            Else
                Throw New ArgumentException("Translate tag accept only one parameter")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
