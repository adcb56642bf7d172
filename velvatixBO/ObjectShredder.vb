Imports System.Reflection

''' <summary>
''' Turns objects into the rows of a DataTable: one column per public readable property and
''' public field (of each item's own type, so derived types add their columns), one row per item.
''' A value that cannot be read, or is Nothing, becomes DBNull. Simple values give one column "Value".
''' </summary>
Public Class ObjectShredder(Of T)

    ''' <summary>
    ''' Columns are added as items arrive, so a type first met partway through the source adds its
    ''' columns then, and rows loaded earlier hold DBNull in them. When source is Nothing, the table
    ''' is returned with no rows and, if it was created here, no columns.
    ''' </summary>
    Public Function Shred(ByVal source As IEnumerable(Of T), Optional ByVal table As DataTable = Nothing, Optional ByVal options As LoadOption? = Nothing) As DataTable
        If table Is Nothing Then table = New DataTable(GetType(T).Name)
        If source Is Nothing Then Return table
        ' BeginLoadData pauses notifications, index upkeep and constraint checks until
        ' EndLoadData, where any constraint violation is raised.
        table.BeginLoadData()
        For Each item As T In source
            ' A Nothing item yields no row, because RowValues reads its runtime type.
            If item Is Nothing Then Continue For
            Dim values = RowValues(item, table)
            ' Without options, LoadDataRow is called with acceptChanges True, so loaded rows end
            ' up Unchanged.
            If options.HasValue Then table.LoadDataRow(values, options.Value) Else table.LoadDataRow(values, True)
        Next
        table.EndLoadData()
        Return table
    End Function

    Public Function ShredSingle(ByVal item As T, Optional ByVal table As DataTable = Nothing, Optional ByVal options As LoadOption? = Nothing) As DataTable
        ' A Nothing item still reaches Shred, which skips it and returns a table with no rows.
        Return Shred(New T() {item}, table, options)
    End Function

    Private Shared Function IsSimple(ByVal t As Type) As Boolean
        Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date)
    End Function

    ''' <summary>
    ''' An existing column is matched by name alone, whatever its type. Nullable(Of Integer) maps to
    ''' an Integer column, and an enum, interface or generic type such as List(Of String) maps to an
    ''' Object column.
    ''' </summary>
    Private Shared Function ColumnFor(ByVal table As DataTable, ByVal name As String, ByVal t As Type) As Integer
        If Not table.Columns.Contains(name) Then
            Dim u As Type = If(Nullable.GetUnderlyingType(t), t)
            table.Columns.Add(name, If(u.IsEnum OrElse u.IsInterface OrElse u.IsGenericType, GetType(Object), u))
        End If
        Return table.Columns(name).Ordinal
    End Function

    Private Shared Function RowValues(ByVal item As Object, ByVal table As DataTable) As Object()
        Dim t As Type = item.GetType
        Dim values As New Dictionary(Of Integer, Object)
        If IsSimple(t) Then
            values(ColumnFor(table, "Value", t)) = item
        Else
            For Each f As FieldInfo In t.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                values(ColumnFor(table, f.Name, f.FieldType)) = f.GetValue(item)
            Next
            ' A property is skipped when a field of the same name has already been stored for this
            ' item, and indexers are skipped. A getter that throws gives Nothing, which becomes
            ' DBNull.
            For Each p As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Not p.CanRead OrElse p.GetIndexParameters.Length > 0 OrElse table.Columns.Contains(p.Name) AndAlso values.ContainsKey(table.Columns(p.Name).Ordinal) Then Continue For
                Dim v As Object
                Try
                    v = p.GetValue(item, Nothing)
                Catch
                    v = Nothing
                End Try
                values(ColumnFor(table, p.Name, p.PropertyType)) = v
            Next
        End If
        ' The row is sized to every column in the table, including columns added by earlier items.
        ' For example, with columns A, B and C, an item that filled only A gets DBNull in B and C.
        Dim row(table.Columns.Count - 1) As Object
        For i As Integer = 0 To row.Length - 1
            Dim v As Object = Nothing
            row(i) = If(values.TryGetValue(i, v) AndAlso v IsNot Nothing, v, DBNull.Value)
        Next
        Return row
    End Function
End Class
