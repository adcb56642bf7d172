' Formats a number read through SmartFloat with a given format and can then replace its
' separators. At least two arguments are needed, and any error is returned as its message.
Imports velvatix.Helper
Imports EkRtfBase

Public Class SValue_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Try
            If parameters IsNot Nothing AndAlso parameters.Length >= 2 Then
                With New SmartFloat(parameters(0).Value)
                    Dim dv As Decimal = .Float
                    Dim sFormat As String = parameters(1).Value
                    ' A bare format such as "N2" is wrapped to "{0:N2}", while one already written
                    ' as "{0:...}" is used as it is.
                    If Not sFormat.MatchesRegExp("^\{0\:.+\}$", True) Then
                        sFormat = "{0:" + sFormat + "}"
                    End If
                    Dim sValue As String = String.Format(sFormat, dv)

                    If parameters.Length = 4 Then
                        ' With four arguments "." is taken as the decimal separator and "," as the
                        ' group separator. Both go through control-character placeholders first,
                        ' so one swap cannot undo the other: "1,234.50" with "." and "," becomes
                        ' "1.234,50".
                        sValue = sValue.Replace(".", ChrW(1))
                        sValue = sValue.Replace(",", ChrW(2))
                        sValue = sValue.Replace(ChrW(1), parameters(3).Value)
                        sValue = sValue.Replace(ChrW(2), parameters(2).Value)
                    ElseIf parameters.Length = 3 Then
                        ' With three arguments only the group separator changes, and five or more
                        ' change neither.
                        sValue = sValue.Replace(",", parameters(2).Value)
                    End If
                    Return sValue
                End With
            Else
                Throw New ArgumentException("SValue tag accept 4 parameters: value, format string,thousand seperator and decimal seperator, 2 latest are optional")
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
