' Adds a calendar-day offset to a base date, then steps one day at a time until
' WorkingDay.IsWorkingDay accepts the date, and returns yyyy-MM-dd text. Errors are returned as
' their message.
Imports velvatix.Helper
Imports EkRtfBase

Public Class WDateOffset_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 2 Then
                With New SmartDate(parameters(0).ToString)
                    Dim dt As Date, offset As Double
                    dt = .Date
                    offset = parameters(1).ToString
                    dt = dt.AddDays(offset)
                    While Not WorkingDay.IsWorkingDay(dt)
                        ' The step follows the offset's sign: a positive offset moves forward,
                        ' while zero or a negative offset moves back. So an offset of 0 on a
                        ' non-working day gives the previous working day.
                        If offset > 0 Then
                            dt = dt.AddDays(1)
                        Else
                            dt = dt.AddDays(-1)
                        End If
                    End While
                    Return String.Format("{0:" + "yyyy-MM-dd" + "}", dt)
                End With
            Else
                Throw New ArgumentException("WDateOffset accept two parameters. Base date and offset value")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
