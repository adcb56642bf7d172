' Fits the first parameter to the width in the second with StrUtilities.FitLeft. It fills with a
' space or with the first character of an optional third parameter. Errors return their message.
Imports velvatix.Helper

Public Class PadLeft_rtf
    Inherits RtfUDF

    Protected Overrides Function Evaluate(ByVal parameters() As EkRtfBase.EkReportVariable) As Object
        Dim sExp As String, iLen As Integer, sFiller As String
        Try
            sFiller = " "
            If parameters Is Nothing OrElse parameters.Length < 2 Then Throw New ArgumentException("Pad left tag accept 2 or 3 parameters")
            ' Only the first character counts; an empty filler makes Substring throw. Parameters
            ' past the third are ignored.
            If parameters.Length = 3 Then sFiller = parameters(2).Value.Substring(0, 1)
            sExp = parameters(0).Value
            iLen = StrUtilities.Nz(parameters(1).Value, 0).ToInteger
            Return StrUtilities.FitLeft(sExp, iLen, sFiller)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
End Class
