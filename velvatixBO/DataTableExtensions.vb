' Builds a text key for a DataRow by joining the values of the named key columns with colons,
' finding each column through a name-to-index map.
Imports velvatix.Helper

Public Module DataTableExtensions
    Public Function GetDataKeyFromRow(Row As DataRow, _keys As List(Of String), ByVal cols As Dictionary(Of String, Integer)) As String
        Dim result As String = String.Empty
        For Each item In _keys
            If Not cols.ContainsKey(item) Then
                ExceptionThower.BusinessRuleStop("Key column {0} is not found", item)
            Else
                result = result + ":" + StrUtilities.DNz(Row(cols(item)), String.Empty)
            End If
        Next
        ' Each value was added with a leading colon, so the first one is stripped; for example,
        ' keys with values 1 and 2 give "1:2" instead of ":1:2".
        result = System.Text.RegularExpressions.Regex.Replace(result, "^:", "")
        Return result
    End Function
End Module
