' Captures a FlexCel named range's name, sheet index and corner coordinates once at construction,
' then returns the original name through ToString and a key built from the coordinates through
' Name.
Imports FlexCel.Core

Namespace Forms
    Public Class GridInfo

        ''' <summary>
        ''' Written as a regular-expression alternation of two prefixes, each anchored to the start
        ''' of the text.
        ''' </summary>
        Public Const TablePrefix As String = "^t_|^grid_"
        Public _nameRange As String = String.Empty

        Public Columns As New List(Of ColumnInfo)
        Private _sheetIdx As Integer
        Private _startCol As Integer
        Private _startRow As Long

        Private _excelName As String
        Public _data As DataTable

        Public ReadOnly Property SheetIdx() As Integer
            Get
                Return _sheetIdx
            End Get
        End Property

        Public ReadOnly Property StartRow() As Long
            Get
                Return _startRow
            End Get
        End Property
        Public Sub New(ByVal pNameRange As TXlsNamedRange)
            _nameRange = pNameRange.Name
            _sheetIdx = pNameRange.SheetIndex
            _startCol = pNameRange.Left
            _startRow = pNameRange.Top
            ' Packs sheet, top, left, bottom and right in that order, so a range on sheet 1
            ' covering rows 2 to 5 and columns 3 to 4 gives "s1t2l3b5r4".
            _excelName = String.Format("s{0}t{1}l{2}b{3}r{4}", pNameRange.SheetIndex, pNameRange.Top, pNameRange.Left, pNameRange.Bottom, pNameRange.Right)
        End Sub
        Public Function Name() As String
            Return _excelName
        End Function

        Public Overrides Function ToString() As String
            Return _nameRange
        End Function

    End Class
End Namespace
