' Returns the day count of the month given by a period's number and year. The period comes from
' the first parameter or is the current one, so period numbers above 12 return the exception
' message.
Imports velvatix.Helper

Public Class DayCount_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Try
            Dim sp As SmartPeriod = SmartPeriod.CurrentPeriod
            If Not parameters Is Nothing AndAlso parameters.Count >= 1 AndAlso Not parameters(0) Is Nothing Then sp = New SmartPeriod(parameters(0).Value)
            Return Date.DaysInMonth(sp.Year, sp.Period)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
