' Returns one character of the first parameter, at the 1-based index given by the second, after
' fitting the string to that width with a space filler. Errors come back as their message text.
Imports velvatix.Helper

Public Class Cindex_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sAns As String, iIndex As Integer, sFiller As String
        Try
            sFiller = " "
            If parameters Is Nothing OrElse parameters.Length <> 2 Then Throw New ArgumentException("Cindex tag accept 2 parameters.1st: The string, 2nd: the index")
            sAns = parameters(0).Value
            iIndex = StrUtilities.Nz(parameters(1).Value, 0).ToInteger
            ' An index of 0 returns empty text rather than reaching Substring(-1, 1).
            If iIndex = 0 Then Return String.Empty
            Return StrUtilities.FitRight(sAns, iIndex, sFiller).Substring(iIndex - 1, 1)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
End Class
