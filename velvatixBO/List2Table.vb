' Turns one object or a sequence of objects into a DataTable whose columns mirror the readable
' public properties found by GetProperties. The single-object overload yields one row and the
' sequence overload yields one row per item. Column types come from the property types, with
' Nullable unwrapped.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.ComponentModel



Public Class List2Table
    ''' <summary>
    ''' A Nothing object gives an empty table that only carries the name. Each property value
    ''' becomes its column's DefaultValue, so the blank row from NewRow already holds the object's
    ''' values.
    ''' </summary>
    Public Shared Function CreateTable(ByVal _obj As Object , Optional ByVal tableName As String = "") As System.Data.DataTable
        Dim dt As New System.Data.DataTable()
        dt.TableName = tableName
        If _obj Is Nothing Then
            Return dt
        End If
        Dim properties As New Dictionary(Of String, PropertyInfo)()
        properties = List2Table.GetProperties(_obj.GetType)
        If properties.Count > 0 Then
            For Each _NameInfo As KeyValuePair(Of String, PropertyInfo) In properties
                ' DataColumn cannot take Nullable(Of T), so Integer? becomes Integer. When
                ' GetUnderlyingType returns Nothing, the property type is used as is.
                Dim _newCol As New DataColumn(_NameInfo.Key, If(Nullable.GetUnderlyingType(_NameInfo.Value.PropertyType), _NameInfo.Value.PropertyType))
                _newCol.DefaultValue = _NameInfo.Value.GetValue(_obj , Nothing )
                dt.Columns.Add(_newCol)
            Next
            Dim newrow As System.Data.DataRow = dt.NewRow()
            dt.Rows.Add(newrow)
        End If
        Return dt
    End Function
    Public Shared Function CreateTable(ByVal list As IEnumerable , Optional ByVal tableName As String = "") As System.Data.DataTable
        Dim dt As New System.Data.DataTable()
        dt.TableName = tableName
        Dim properties As New Dictionary(Of String, PropertyInfo)()

        ' The first item's type sets the columns, so an empty list yields a table with no columns
        ' and no rows. Later items must be of that type, or GetValue throws.
        For Each o As Object In list
            properties = List2Table.GetProperties(o.GetType)
            Exit For
        Next
        If properties.Count > 0 Then

            For Each _NameInfo As KeyValuePair(Of String, PropertyInfo) In properties
                dt.Columns.Add(_NameInfo.Key, If(Nullable.GetUnderlyingType(_NameInfo.Value.PropertyType), _NameInfo.Value.PropertyType))
            Next

            For Each o As Object In list
                Dim row As System.Data.DataRow = dt.NewRow()
                For Each _NameInfo As KeyValuePair(Of String, PropertyInfo) In properties
                    Dim tpInfo As Object = _NameInfo.Value.GetValue(o, Nothing)
                    ' A fresh cell holds DBNull, whose text is empty. So values that are Nothing,
                    ' or whose text matches that empty text, stay DBNull.
                    If tpInfo IsNot Nothing AndAlso row(_NameInfo.Key).ToString <> velvatix.Helper.StrUtilities.Nz(tpInfo.ToString, String.Empty) Then row(_NameInfo.Key) = tpInfo
                Next

                dt.Rows.Add(row)
            Next
        End If
        Return dt
    End Function
    

    Private Shared Function GetProperties(ByVal pType As Type) As Dictionary(Of String, PropertyInfo)
        Dim properties As New Dictionary(Of String, PropertyInfo)()
        Dim pInfo As PropertyInfo
        For Each pInfo In pType.GetProperties()
            ' Write-only properties are skipped, and Add throws if two readable properties share a
            ' name.
            If pInfo.CanRead Then properties.Add(pInfo.Name, pInfo)
        Next
        Return properties
    End Function
End Class
