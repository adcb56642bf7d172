' Reads the first argument through SmartDate and formats it with the optional second argument as a
' .NET date format, or with yyyy-MM-dd if there is none. Any error is returned as its message.
Imports velvatix.Helper
Imports EkRtfBase

Public Class SDATE_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length >= 1 AndAlso parameters.Length <= 2 Then
                With New SmartDate(parameters(0).Value)
                    Dim dt As Date

                    dt = .Date
                    If parameters.Length = 2 Then
                        ' The format is spliced into a composite item, so "dd/MM/yyyy" becomes
                        ' "{0:dd/MM/yyyy}". A brace inside it raises a FormatException, whose
                        ' message is returned.
                        Return String.Format("{0:" + parameters(1).Value + "}", dt)
                    Else
                        Return String.Format("{0:" + "yyyy-MM-dd" + "}", dt)
                    End If

                End With
            Else
                Throw New ArgumentException("SDATE (SmartDate Accept one or two parameter. the second is date format")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
