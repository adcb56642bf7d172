Public Module Extensions
    Public Function GetColumn(ByVal address As String) As String
        ''Match the column expressions
        Dim cellColumn As String = System.Text.RegularExpressions.Regex.Match(address, "[^:]+").Value
        ' Searching right to left takes the last run of up to three letters, so "AB12" gives "AB".
        Dim columnExpression As String = System.Text.RegularExpressions.Regex.Match(cellColumn, "[A-Za-z]{1,3}", System.Text.RegularExpressions.RegexOptions.RightToLeft).Value
        ''Return the column in uppercase
        Return columnExpression.ToUpper
    End Function
    Public Function GetRow(ByVal address As String) As Integer
        Dim cellColumn As String = System.Text.RegularExpressions.Regex.Match(address, "[^:]+").Value
        Dim rowCapture As String = System.Text.RegularExpressions.Regex.Match(cellColumn, "[0-9]+", System.Text.RegularExpressions.RegexOptions.RightToLeft).Value
        Return CInt(CLng(velvatix.Helper.StrUtilities.Nz(rowCapture, 0)))
    End Function
    Public Function GetSheet(ByVal address As String) As String
        If address.Contains("!") Then
            ' The greedy match runs up to the last "!" and leaves it out; the quotes of a quoted name are dropped.
            Dim addressCapture As String = System.Text.RegularExpressions.Regex.Match(address, ".+(?=!)").Value
            Return addressCapture.Trim("'"c)
        Else
            Return String.Empty
        End If
    End Function
End Module
