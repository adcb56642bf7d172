Partial Public Class SimpleInfo
    ''' <summary>The code, as a list control shows and returns it.</summary>
    Public ReadOnly Property text() As String
        Get
            Return _Code
        End Get
    End Property

    Public ReadOnly Property value() As Object
        Get
            Return _Code
        End Get
    End Property
End Class

Partial Public Class SimpleInfoLists
    ''' <summary>
    ''' One item per row with a code: columns Code, Description and LookUp by name, else the
    ''' first, second and third column (the description defaults to the code).
    ''' </summary>
    Public Shared Function ReadInfoListFromDataTable(ByVal dt As DataTable) As List(Of SimpleInfo)
        Dim res As New List(Of SimpleInfo)
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return res
        Dim col = Function(name As String, pos As Integer) As DataColumn
                      If dt.Columns.Contains(name) Then Return dt.Columns(name)
                      Return If(pos < dt.Columns.Count, dt.Columns(pos), Nothing)
                  End Function
        Dim cCode = col("Code", 0), cDesc = col("Description", 1), cLookUp = col("LookUp", 2)
        For Each row As DataRow In dt.Rows
            Dim code As String = velvatix.Helper.StrUtilities.DNz(row(cCode), String.Empty).Trim
            If code = String.Empty Then Continue For
            res.Add(New SimpleInfo With {._Code = code,
                ._Description = If(cDesc Is Nothing, code, velvatix.Helper.StrUtilities.DNz(row(cDesc), code).Trim),
                ._LookUp = If(cLookUp Is Nothing, String.Empty, velvatix.Helper.StrUtilities.DNz(row(cLookUp), String.Empty).Trim)})
        Next
        Return res
    End Function
End Class
