' Converts the single argument to a Date through SmartDate and returns the Date itself. The base
' class turns it into text with ToString, so the output follows the current culture's date format,
' not yyyy-MM-dd.
Imports velvatix.Helper
Imports EkRtfBase

Public Class SUNDATE2DATE_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 1 Then
                Dim dt As SmartDate = New SmartDate(parameters(0).Value)
                With dt
                    Return .Date
                End With
            Else
                Throw New ArgumentException("SUNDATE2DATE Accept only one parameter")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
