' Stand-in for CSLA .NET 3.x (not served here): null-safe data reader, object-to-table adapter, data mapper.
Imports System.Globalization
Imports System.Reflection

Namespace Csla.Data

    ''' <summary>Wraps a data reader so that a database NULL reads as the type's empty value ("", 0, False, Date.MinValue).</summary>
    Public Class SafeDataReader
        Implements IDisposable

        ''' <summary>
        ''' This stub does not implement IDataReader, unlike CSLA's SafeDataReader, so it cannot be
        ''' passed where an IDataReader is expected.
        ''' </summary>
        Private ReadOnly _reader As IDataReader

        Public Sub New(dataReader As IDataReader)
            _reader = dataReader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _reader.FieldCount
            End Get
        End Property

        Public Function GetName(i As Integer) As String
            Return _reader.GetName(i)
        End Function

        Public Function GetOrdinal(name As String) As Integer
            Return _reader.GetOrdinal(name)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return _reader.IsDBNull(i)
        End Function

        Private Function Value(i As Integer) As Object
            Return If(_reader.IsDBNull(i), Nothing, _reader.GetValue(i))
        End Function

        ''' <summary>
        ''' A non-null value goes through Convert.ToString with the invariant culture, so numeric or
        ''' date columns also read as text. CSLA's SafeDataReader instead hands non-null values to
        ''' the wrapped reader's typed GetString, as it does for the other typed getters.
        ''' </summary>
        Public Function GetString(i As Integer) As String
            Dim v As Object = Value(i)
            Return If(v Is Nothing, String.Empty, Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function
        Public Function GetString(name As String) As String
            Return GetString(_reader.GetOrdinal(name))
        End Function

        Public Function GetDecimal(i As Integer) As Decimal
            Dim v As Object = Value(i)
            Return If(v Is Nothing, 0D, Convert.ToDecimal(v, CultureInfo.InvariantCulture))
        End Function
        Public Function GetDecimal(name As String) As Decimal
            Return GetDecimal(_reader.GetOrdinal(name))
        End Function

        ''' <summary>
        ''' Only the by-name form of GetInt32, GetInt16, GetDateTime and GetBoolean exists in this
        ''' stub. CSLA's SafeDataReader also offers them by column index.
        ''' </summary>
        Public Function GetInt32(name As String) As Integer
            Dim v As Object = Value(_reader.GetOrdinal(name))
            Return If(v Is Nothing, 0, Convert.ToInt32(v, CultureInfo.InvariantCulture))
        End Function

        Public Function GetInt16(name As String) As Short
            Dim v As Object = Value(_reader.GetOrdinal(name))
            Return If(v Is Nothing, 0S, Convert.ToInt16(v, CultureInfo.InvariantCulture))
        End Function

        Public Function GetDateTime(name As String) As Date
            Dim v As Object = Value(_reader.GetOrdinal(name))
            Return If(v Is Nothing, Date.MinValue, Convert.ToDateTime(v, CultureInfo.InvariantCulture))
        End Function

        Public Function GetBoolean(name As String) As Boolean
            Dim v As Object = Value(_reader.GetOrdinal(name))
            Return v IsNot Nothing AndAlso Convert.ToBoolean(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Closes the wrapped reader.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub

    End Class

    ''' <summary>Copies objects into DataTables: one String column per public property and field, one row per object.</summary>
    Public Class ObjectAdapter

        Public Sub Fill(ds As DataSet, tableName As String, source As Object)
            Dim dt As DataTable = If(ds.Tables.Contains(tableName), ds.Tables(tableName), ds.Tables.Add(tableName))
            Fill(dt, source)
        End Sub

        Public Sub Fill(dt As DataTable, source As Object)
            If source Is Nothing Then Return
            Dim items As IEnumerable = If(TypeOf source Is IEnumerable AndAlso TypeOf source IsNot String, DirectCast(source, IEnumerable), {source})
            Dim itemType As Type = If(items Is source, Utilities.GetChildItemType(source.GetType()), source.GetType())
            If itemType Is Nothing Then itemType = items.Cast(Of Object)().Select(Function(o) o.GetType()).FirstOrDefault()
            If itemType Is Nothing Then Return
            Dim props As PropertyInfo() = itemType.GetProperties(BindingFlags.Instance Or BindingFlags.Public).Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0).ToArray()
            Dim fields As FieldInfo() = itemType.GetFields(BindingFlags.Instance Or BindingFlags.Public)
            Dim names As IEnumerable(Of String) = props.Select(Function(p) p.Name).Concat(fields.Select(Function(f) f.Name))
            For Each n As String In names
                If Not dt.Columns.Contains(n) Then dt.Columns.Add(n, GetType(String))
            Next
            For Each item As Object In items
                Dim row As DataRow = dt.NewRow()
                For Each p As PropertyInfo In props
                    row(p.Name) = CellText(Function() p.GetValue(item, Nothing))
                Next
                For Each f As FieldInfo In fields
                    row(f.Name) = CellText(Function() f.GetValue(item))
                Next
                dt.Rows.Add(row)
            Next
        End Sub

        Private Shared Function CellText(read As Func(Of Object)) As Object
            Try
                Dim v As Object = read()
                Return If(v Is Nothing, CObj(DBNull.Value), v.ToString())
            Catch ex As Exception
                Return If(ex.InnerException, ex).Message
            End Try
        End Function

    End Class

    Public NotInheritable Class DataMapper

        Private Sub New()
        End Sub

        ''' <summary>Copies the same-named public properties of source into target, except those ignored.</summary>
        Public Shared Sub Map(source As Object, target As Object, suppressExceptions As Boolean, ParamArray ignoreList() As String)
            Dim ignore As New HashSet(Of String)(If(ignoreList, New String() {}))
            For Each p As PropertyInfo In source.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                If ignore.Contains(p.Name) OrElse Not p.CanRead OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Try
                    SetPropertyValue(target, p.Name, p.GetValue(source, Nothing))
                Catch ex As Exception
                    If Not suppressExceptions Then Throw New ArgumentException(String.Format("Property {0} could not be mapped", p.Name), ex)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Sets a public property by name through reflection, converting the value to the property
        ''' type; a setter's own exception arrives wrapped in a TargetInvocationException.
        ''' </summary>
        Public Shared Sub SetPropertyValue(target As Object, propertyName As String, value As Object)
            Dim p As PropertyInfo = target.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
            If p Is Nothing Then Throw New MissingMemberException(target.GetType().Name, propertyName)
            p.SetValue(target, CoerceValue(p.PropertyType, value), Nothing)
        End Sub

        Private Shared Function CoerceValue(t As Type, value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            If t.IsInstanceOfType(value) Then Return value
            Dim u As Type = If(Nullable.GetUnderlyingType(t), t)
            If u.IsEnum Then Return If(TypeOf value Is String, [Enum].Parse(u, CStr(value), True), [Enum].ToObject(u, value))
            If u Is GetType(String) Then Return value.ToString()
            If u Is GetType(Guid) Then Return New Guid(value.ToString())
            Return Convert.ChangeType(value, u)
        End Function

    End Class

End Namespace
