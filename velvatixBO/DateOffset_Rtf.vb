' Adds a day offset to a base date read through SmartDate and returns yyyy-MM-dd text. Any error,
' including a wrong argument count, comes back as the exception message.
Imports velvatix.Helper
Imports EkRtfBase

Public Class DATEOFFSET_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 2 Then
                With New SmartDate(parameters(0).Value)
                    Dim dt As Date, offset As Double
                    dt = .Date
                    offset = parameters(1).Value
                    ' A fractional offset such as 1.5 adds 36 hours, and the date-only format then
                    ' drops the time part.
                    dt = dt.AddDays(offset)
                    Return String.Format("{0:" + "yyyy-MM-dd" + "}", dt)
                End With
            Else
                Throw New ArgumentException("DATEOFFSET accept two parameters. Base date and offset value")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
