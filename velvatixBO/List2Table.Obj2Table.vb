Partial Public Class List2Table

    ''' <summary>A table of whatever an object is: a table as it is, a list one row per item, any
    ''' other object one row.</summary>
    Public Shared Function Obj2Table(ByVal obj As Object, ByVal tableName As String) As DataTable
        If TypeOf obj Is DataTable Then Return CType(obj, DataTable)
        If TypeOf obj Is IEnumerable AndAlso TypeOf obj IsNot String Then Return CreateTable(CType(obj, IEnumerable), tableName)
        Return CreateTable(obj, tableName)
    End Function
End Class
