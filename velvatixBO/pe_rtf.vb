' Returns the same period number one year earlier, as a four-digit year and three-digit period. It
' works from the given period or the current one. Errors return their message.
Imports velvatix.Helper

Public Class PE_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sp As SmartPeriod
        Try
            ' A null array throws here; a single Nothing parameter uses the current period.
            If parameters.Length > 1 Then Throw New ArgumentException("PE tag accept one OR no parameter")
            If parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                sp = New SmartPeriod(parameters(0).Value)
                ' Year 5 period 3 gives "0004003".
                Return String.Format("{0:0000}{1:000}", sp.Year - 1, sp.Period)
            Else
                sp = SmartPeriod.CurrentPeriod
                Return String.Format("{0:0000}{1:000}", sp.Year - 1, sp.Period)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
