Imports velvatix.Helper

Partial Public Class RefDataImporter

    ''' <summary>
    ''' With a start value, numbers the auto-index column: every row in insert-only mode, else the
    ''' rows whose key is empty or 0; the step is the seed (1 when none). Without a start value the
    ''' keys are left to the database.
    ''' </summary>
    Private Sub FillAutoIndex(ByVal data As DataTable)
        If data Is Nothing OrElse String.IsNullOrEmpty(_autoIndexColumn) OrElse _start < 0 Then Exit Sub
        If Not data.Columns.Contains(_autoIndexColumn) Then data.Columns.Add(_autoIndexColumn)
        Dim current As Integer = _start
        Dim stepBy As Integer = If(_seed > 0, _seed, 1)
        Dim all As Boolean = CanInsert() AndAlso Not CanUpdate()
        For Each row As DataRow In data.Rows
            If all OrElse StrUtilities.DNz(row(_autoIndexColumn), "0").ToInteger = 0 Then
                row(_autoIndexColumn) = current
                current += stepBy
            End If
        Next
    End Sub

    ''' <summary>
    ''' One object per row: the stored one when its key exists (if updates are allowed), else a
    ''' new one (if inserts are allowed), with the row's values applied by property name.
    ''' </summary>
    Public Function ReadDataTable(ByVal data As DataTable) As List(Of Object)
        Dim res As New List(Of Object)
        If data Is Nothing Then Return res
        Dim sample As Object = BOFactory.CreateSampleObj(_className)
        If sample Is Nothing Then ExceptionThower.BusinessRuleStop("Type {0} does not exists", _className)
        _keys = BOFactory.GetKeys(_className)
        For Each row As DataRow In data.Rows
            Dim values As New Dictionary(Of String, String)
            For Each c As DataColumn In data.Columns
                values(c.ColumnName.ToLower) = StrUtilities.DNz(row(c), String.Empty)
            Next
            Dim id As String = String.Join(":", _keys.Select(Function(k) values.GetValueByKey(k.ToLower, String.Empty).Trim).ToArray)
            Dim obj As Object = Nothing
            If Not String.IsNullOrEmpty(id.Replace(":", "")) AndAlso CBool(velvatixMethodCaller.CallMethod(sample, "Exists", id)) Then
                If _update Then obj = BOFactory.GetBO(_className, id)
            ElseIf _insert Then
                obj = BOFactory.NewBO(_className, id)
            End If
            If obj Is Nothing Then Continue For
            BOFactory.ApplyPreset(obj, values)
            res.Add(obj)
        Next
        Return res
    End Function
End Class
