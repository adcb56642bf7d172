Public Class MasterDetailSet
    Public _master As DataTable
    Public _detail As DataTable
    Public _details As Dictionary(Of String, DataTable)
    ''' <summary>
    ''' Add new Table with key course name
    ''' </summary>
    Public Sub AddDetailTable(TableName As String, theTable As DataTable)
        ' Created on first use. A table added under an existing name is ignored, so the first one
        ' stays.
        If Me._details Is Nothing Then Me._details = New Dictionary(Of String, DataTable)
        If Not Me._details.ContainsKey(TableName) Then
            Me._details.Add(TableName, theTable)
        End If
    End Sub

    ''' <summary>
    ''' Throws if AddDetailTable was never called, because only that method creates _details.
    ''' </summary>
    Public Sub ClearDetails()
        Me._details.Clear()
    End Sub
    ''' <summary>
    ''' Check if master table is not existed
    ''' </summary>
    Public Function HasNoData() As Boolean
        Return Me._master Is Nothing
    End Function
End Class
