' Returns the week-of-year number of a date from the application culture's calendar, with an
' optional week rule and an optional first weekday. Errors come back as their message text.
Imports System.Globalization
Imports velvatix.Helper
Imports EkRtfBase
Public Class Week_rtf
    Inherits RtfUDF
    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            Dim d As SmartDate = New SmartDate(True)
            If Not parameters Is Nothing AndAlso parameters.Count >= 1 Then
                If Not parameters(0) Is Nothing Then
                    d.Text = parameters(0).Value.Trim
                End If
                Dim rule, firstDay As Integer
                If parameters.Count > 1 Then
                    ' Mod 3 folds the rule into CalendarWeekRule (0 FirstDay, 1 FirstFullWeek, 2
                    ' FirstFourDayWeek), so 4 becomes 1. Mod keeps the sign, so a negative value
                    ' makes GetWeekOfYear throw.
                    rule = parameters(1).Value.ToInteger
                    rule = rule Mod 3
                End If
                If parameters.Count > 2 Then
                    ' Mod 7 maps the value to DayOfWeek with 0 as Sunday, so 8 becomes Monday. If
                    ' left out, both this and the rule stay 0.
                    firstDay = parameters(2).Value.ToInteger
                    firstDay = firstDay Mod 7
                End If
                Dim cal As Calendar = My.Application.Culture.Calendar
                Return cal.GetWeekOfYear(d.Date, CType(rule, CalendarWeekRule), CType(firstDay, DayOfWeek))
            Else
                Throw New ArgumentException("Week tag accept at least one parameter")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
