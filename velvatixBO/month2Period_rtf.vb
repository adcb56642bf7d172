' Joins a month number from the first parameter with a period's year into a four-digit year and
' three-digit month string. The year comes from the optional second parameter or the current
' period. Errors return their message.
Imports velvatix.Helper

Public Class MONTH2PERIOD_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sp As SmartPeriod
        Try
            ' An empty array passes this check, then parameters(0) throws and its message is
            ' returned.
            If parameters Is Nothing OrElse parameters.Length > 2 Then Throw New ArgumentException("Month2PERIOD tag accept one OR 2 parameters. month number and optionally curent period ")
            If parameters.Length = 2 Then
                sp = New SmartPeriod(parameters(1).Value)
                ' Year 5 with month 7 gives "0005007".
                Return String.Format("{0:0000}{1:000}", sp.Year, parameters(0).Value.ToInteger)
            Else
                sp = SmartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", sp.Year, parameters(0).Value.ToInteger)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
