Imports velvatix.Helper
Namespace Forms
''' <summary>
''' Uses reflection on any object to split its readable public properties into single fields and
''' lists. Single fields become numbered CellInfo rows, and non-empty list properties become
''' TableRangeInfo tables.
''' </summary>
Public Class ObjectInfoReader
    Private _bo As Object

    Public Sub New(ByVal calriTra As Object)
        _bo = calriTra
    End Sub

    ''' <summary>
    ''' Takes each readable property declared on the object's own runtime type, so inherited
    ''' properties are skipped, and turns each non-list one into a CellInfo. Rows are numbered from
    ''' 1 in reflection order, so three fields fill rows 1, 2 and 3. A Nothing object gives an empty
    ''' list.
    ''' </summary>
    Public Function GetSingleFieldInfos() As List(Of CellInfo)
        Dim lInfo As New List(Of CellInfo)
        If _bo IsNot Nothing Then
            Dim lRow As Integer = 1   'Init one row to output for single field
            For Each p As System.Reflection.PropertyInfo In _bo.GetType().GetProperties()
                If p.CanRead AndAlso p.DeclaringType.Equals(p.ReflectedType) Then
                    If GetType(IList).IsAssignableFrom(p.PropertyType) Then
                    Else
                        Dim lCellInfo As CellInfo = CellInfo.GetCellInfo(lRow, p, CallByName(_bo, p.Name, CallType.Get))
                        lRow += 1
                        lInfo.Add(lCellInfo)
                    End If
                End If
            Next
        End If
        Return lInfo
    End Function

    ''' <summary>
    ''' Unlike the single-field pass, inherited properties are included here. Only list properties
    ''' whose current value is not Nothing produce a table.
    ''' </summary>
    Public Function GetGridInfos() As List(Of TableRangeInfo)
        Dim lInfo As New List(Of TableRangeInfo)
        If _bo IsNot Nothing Then
            For Each p As System.Reflection.PropertyInfo In _bo.GetType().GetProperties()
                If p.CanRead AndAlso GetType(IList).IsAssignableFrom(p.PropertyType) Then
                    Dim lList As IList = p.GetValue(_bo, Nothing)
                    If lList IsNot Nothing Then
                        Dim lTableInfo As TableRangeInfo

                        lTableInfo = New TableRangeInfo(p, lList)

                        lInfo.Add(lTableInfo)
                    End If
                End If
            Next
        End If
        Return lInfo
    End Function
End Class
End Namespace
