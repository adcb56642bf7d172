' Passes the single argument through StrUtilities.Vni2Eng and returns its output. Any other
' argument count, or an exception, makes the exception message the result text.
Imports velvatix.Helper
Imports EkRtfBase


Public Class Vni2Eng_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 1 Then
                Return StrUtilities.Vni2Eng(parameters(0).Value)
            Else
                Throw New ArgumentException("Vni2Eng tag accept only one parameter")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
