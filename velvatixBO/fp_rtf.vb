' Builds the year-plus-001 string for the year of a given period. With no parameter it returns
' SmartPeriod(1) in toSunPeriod form. Errors return their message.
Imports velvatix.Helper

Public Class FP_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sp As SmartPeriod
        Try
            ' A null array throws here, and the message is returned.
            If parameters.Length > 1 Then Throw New ArgumentException("FP tag accept one OR no parameter")
            ' A single Nothing parameter falls back to the no-parameter result.
            If parameters.Length = 1 AndAlso Not parameters(0) Is Nothing Then
                sp = New SmartPeriod(parameters(0).Value)
                ' A period in year 5 gives "0005001".
                Return String.Format("{0:0000}001", sp.Year)
            Else
                Return New SmartPeriod(1).toSunPeriod
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
