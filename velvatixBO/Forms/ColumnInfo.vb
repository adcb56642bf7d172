Namespace Forms
Public Class ColumnInfo
    Public Property ColumnName As String
    Public Property ExcelColIdx As Integer
    Public Property SampleCellInfo As CellInfo
    Public _editableV45 As Boolean = True

    ''' <summary>
    ''' A column is editable only when the flag is still True and a sample cell exists that is
    ''' neither read-only nor format-locked; with no sample cell the column is never editable.
    ''' </summary>
    Public Function Editable() As Boolean
        If _editableV45 = False Then Return False
        If SampleCellInfo Is Nothing Then Return False
        If SampleCellInfo.IsReadonly Then Return False
        If SampleCellInfo.Format.Locked Then Return False
        Return True
    End Function

End Class

End Namespace
