Imports System.Reflection
Imports velvatix.Helper

Partial Public Class BOFactory

    ''' <summary>
    ''' Name to text value of an object (any case of the name finds it): a dictionary is copied, a
    ''' row or the first row of a table gives its columns, any other object its public readable
    ''' properties. Nothing gives an empty dictionary.
    ''' </summary>
    Public Shared Function Obj2Dictionary(ByVal obj As Object) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If TypeOf obj Is DataTable Then obj = If(CType(obj, DataTable).Rows.Count > 0, CType(obj, DataTable).Rows(0), Nothing)
        If obj Is Nothing Then Return res
        If TypeOf obj Is IDictionary(Of String, String) Then
            For Each kv In CType(obj, IDictionary(Of String, String))
                res(kv.Key) = kv.Value
            Next
        ElseIf TypeOf obj Is DataRow Then
            Dim row As DataRow = CType(obj, DataRow)
            For Each c As DataColumn In row.Table.Columns
                res(c.ColumnName) = StrUtilities.DNz(row(c), String.Empty)
            Next
        Else
            For Each p As PropertyInfo In obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Not p.CanRead OrElse p.GetIndexParameters.Length > 0 OrElse res.ContainsKey(p.Name) Then Continue For
                Try
                    res(p.Name) = StrUtilities.DNz(p.GetValue(obj, Nothing), String.Empty)
                Catch ex As Exception
                End Try
            Next
        End If
        Return res
    End Function
End Class
