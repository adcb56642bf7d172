Imports FlexCel.Core
Imports System.Collections.Generic
Imports velvatix.Helper
Imports FlexCel.XlsAdapter
Namespace Forms
''' <summary>
''' Describes one table on a sheet: its name, sheet, top-left cell and columns, plus a DataTable
''' when it is built from a list. One constructor reads an Excel named range and the other reads a
''' list property. UpdateTopLeftCell can later move the start cell and refresh the columns from the
''' workbook.
''' </summary>
Public Class TableRangeInfo
    ''' <summary>
    ''' These are regular expressions anchored at the start, matching names that begin with "t_" or
    ''' "grid_" for grids and "tree_" for trees.
    ''' </summary>
    Public Const GridPrefix = "^t_|^grid_"
    Public Const TreePrefix = "^tree_"
    Public _nameRange As String = String.Empty
    Public Columns As New List(Of ColumnInfo)
    Private _sheetIdx As Integer
    Private _startCol As Integer
    Private _startRow As Integer
    ''' <summary>
    ''' When True, the row just below the start row is a sample row, and data rows are shifted down
    ''' by one.
    ''' </summary>
    Friend _havingHiddenTopRow As Boolean = False

    Public _data As DataTable

    ''' <summary>
    ''' When two columns share a name, the first one in Columns wins.
    ''' </summary>
    Public Function GetColumnInfoDic() As Dictionary(Of String, ColumnInfo)
        Dim lDic As New Dictionary(Of String, ColumnInfo)
        For Each it As ColumnInfo In Columns
            If Not lDic.ContainsKey(it.ColumnName) Then lDic.Add(it.ColumnName, it)
        Next
        Return lDic
    End Function

    Private _excelName As String 'Name of excel range

#Region "Properties"
    ReadOnly Property SheetIdx As Integer
        Get
            Return _sheetIdx
        End Get
    End Property
    ReadOnly Property StartRow As Integer
        Get
            Return _startRow
        End Get
    End Property

#End Region
    ''' <summary>
    ''' The internal name encodes the sheet and bounds: sheet 1, top 2, left 3, bottom 10 and right
    ''' 5 give "s1t2l3b10r5".
    ''' </summary>
    Public Sub New(ByVal pNameRange As FlexCel.Core.TXlsNamedRange)
        MyBase.New()
        _nameRange = pNameRange.Name
        _sheetIdx = pNameRange.SheetIndex
        _startCol = pNameRange.Left
        _startRow = pNameRange.Top
        _excelName = String.Format("s{0}t{1}l{2}b{3}r{4}", pNameRange.SheetIndex, pNameRange.Top, pNameRange.Left, pNameRange.Bottom, pNameRange.Right)
    End Sub

    ''' <summary>
    ''' Tables built from a list always start at sheet 1, row 1, column 1, and are named
    ''' "TypeName.PropertyName". Each column index is the zero-based position in the DataTable. If
    ''' CreateTable returns Nothing, Columns stays empty.
    ''' </summary>
    Public Sub New(ByVal ListProp As System.Reflection.PropertyInfo, ByVal PropValue As IList)
        MyBase.New()
        _nameRange = ListProp.Name
        _sheetIdx = 1
        _startCol = 1
        _startRow = 1

        'Tim data table
        _excelName = String.Format("{0}.{1}", ListProp.ReflectedType.ToString(), ListProp.Name)
        _data = List2Table.CreateTable(PropValue, ListProp.Name)
        If _data IsNot Nothing Then
            For Each dataColumn As System.Data.DataColumn In _data.Columns
                Dim lColumnInfo As New ColumnInfo
                lColumnInfo.ColumnName = dataColumn.ColumnName
                lColumnInfo.ExcelColIdx = _data.Columns.IndexOf(dataColumn)

                Columns.Add(lColumnInfo)
            Next
        End If

    End Sub


    Public Function Name() As String
        Return _excelName
    End Function

    Public Overrides Function ToString() As String
        Return _nameRange
    End Function

    ''' <summary>
    ''' With start row 5, grid row 0 maps to Excel row 6 and grid row 2 to row 8. A negative index
    ''' gives start row plus the row count, e.g. 5 + 3 = 8, the row of the last data row. This path
    ''' reads _data, so it needs a table built from a list. A hidden top row adds 1 to every result.
    ''' </summary>
    Public Function GetExcelRowIndex(ByVal GridRowIdx As Integer) As Integer

        Dim lExcelRow As Integer
        If GridRowIdx < 0 Then
            lExcelRow = _startRow + _data.Rows.Count
        Else
            lExcelRow = _startRow + GridRowIdx + 1
        End If
        If _havingHiddenTopRow Then
            lExcelRow += 1
        End If
        Return lExcelRow
    End Function


    ''' <summary>
    ''' -1 means the table has no sample row.
    ''' </summary>
    Public Function GetExcelSampleRowIndex() As Integer
        If _havingHiddenTopRow Then
            Return _startRow + 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Finds the named range with the same name. Only if its left or top has moved does it store
    ''' the new start and re-read the columns from the sheet. It then copies the column index and
    ''' sample cell onto existing columns matched by name, and unmatched columns keep their old
    ''' values. A Nothing workbook does nothing.
    ''' </summary>
    Public Sub UpdateTopLeftCell(ByVal xls As XlsFile)
        If xls Is Nothing Then Return

        For Each rng In xls.GetNameRanges
            If rng.Name = _nameRange Then
                If _startCol <> rng.Left OrElse _startRow <> rng.Top Then

                    'Need to update parameters
                    _startCol = rng.Left
                    _startRow = rng.Top

                    'Get column info
                    Dim lReader As New XlsInfoReader(xls, False)
                    Dim lCols As List(Of ColumnInfo) = lReader.ReadColumnsInfo(_sheetIdx, _startRow, _startCol, rng.Right)
                    Dim lColDic As New Dictionary(Of String, ColumnInfo)
                    For Each it As ColumnInfo In lCols
                        ' On duplicate column names, the first column read wins.
                        If Not lColDic.ContainsKey(it.ColumnName) Then lColDic.Add(it.ColumnName, it)
                    Next
                    For Each it As ColumnInfo In Columns
                        If lColDic.ContainsKey(it.ColumnName) Then
                            it.ExcelColIdx = lColDic(it.ColumnName).ExcelColIdx
                            it.SampleCellInfo = lColDic(it.ColumnName).SampleCellInfo
                        End If
                    Next
                End If
            End If
        Next
    End Sub
End Class
End Namespace
