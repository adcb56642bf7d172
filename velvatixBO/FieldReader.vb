Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports velvatix.Helper
Imports System.Text.RegularExpressions

''' <summary>
''' Maps one workbook name to a field and reads cells relative to that name's range. A name is a
''' driver (d prefix), ignored (i prefix) or a mapped field, and the driver prefix is checked first.
''' </summary>
Public Class FieldReader
    'Excel Name renge structure is object_name__additional_information
    'field mapper has this object_name prefix not more than _prefixLimit chars:
    'f__ , fn__ , fd__ , fdd__
    'f00__ , fn00__ , fd00__ , fd00__
    Public Const _fprefix As String = "^f__|^fn__|^fd__|^f[0-9]*__|^fn[0-9]*__|^fd[0-9]*__"
    'the same for data driver cells:
    'd__ , d00__
    Public Const _driverPrefix As String = "^d__|^d[0-9]*__"
    'For the offsets which ingorned in report generation
    Public Const _ignorePrefix As String = "^i__|^i[0-9]*__"

    Private _isDriverField As Boolean = False
    Friend _isIgnoreField As Boolean = False 'if match the ignor prefix
    Private _nameRange As String = String.Empty
    Private _sheetNo As Integer = 0
    Private _startCol As Integer = 1
    Private _startRow As Integer = 1
    Private _width As Integer = 1
    Private _height As Integer = 1
    Friend _wrapCol As Boolean = False 'If the range is actually one row

    Private _mapToField As String = String.Empty
    Private _fieldType As String = String.Empty

    Private _xls As XlsFile


    Public ReadOnly Property IsDriverField() As Boolean
        Get
            Return _isDriverField
        End Get
    End Property

    Public ReadOnly Property SheetNo() As Integer
        Get
            Return _sheetNo
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            Return _width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return _height
        End Get
    End Property

    Public ReadOnly Property MapToField() As String
        Get
            Return _mapToField
        End Get
    End Property

    Public ReadOnly Property FieldType() As String
        Get
            Return _fieldType
        End Get
    End Property


    Public Sub New(ByVal pNameRange As String, ByVal xls As XlsFile)
        'remove any possible prefixes
        _mapToField = Regex.Replace(pNameRange, _driverPrefix, String.Empty)
        ' Each pattern is anchored at the start, so each one removes at most one leading prefix;
        ' fn12__amount becomes amount.
        _mapToField = Regex.Replace(_mapToField, _fprefix, String.Empty)
        _mapToField = Regex.Replace(_mapToField, _ignorePrefix, String.Empty)
        If pNameRange.MatchesRegExp(_driverPrefix, True) Then
            _isDriverField = True
        Else
            If pNameRange.MatchesRegExp(_ignorePrefix, True) Then
                _isIgnoreField = True
            Else
                ' Takes the first d or n letter, with its digits, that is followed by "__".
                ' fn12__amount gives "n12", fd__x gives "d" and f__x gives an empty type.
                _fieldType = Regex.Match(pNameRange, "[D,d,N,n]{1}[0-9]*(?=[0-9]*__)").Value
            End If
        End If
        'needed for unit test
        If xls Is Nothing Then Exit Sub

        ' When xls is Nothing, _xls stays Nothing and ReadOffset cannot be used.
        _xls = xls
        ' The first workbook name that pNameRange matches as a whole supplies the sheet and
        ' bounds. With no match the defaults stay: sheet 0, row 1, column 1, one by one.
        For Each nr As TXlsNamedRange In xls.GetNameRanges
            If nr.Name.MatchesRegExp("^(?:" & pNameRange & ")$", True) Then
                _nameRange = nr.Name
                _sheetNo = nr.SheetIndex
                _startCol = nr.Left
                _startRow = nr.Top
                _width = nr.ColCount
                _height = nr.RowCount
                Exit For
            End If
        Next
    End Sub

    'ro and co is the offset from the start of the named range
    Public Function ReadOffset(ByVal ro As Integer, ByVal co As Integer) As String
        ' With height 1 the row offset ro is ignored. With _wrapCol the column offset wraps by the
        ' range width, so width 3 and co 4 read column _startCol + 1.
        Dim Val As String
        If _height = 1 Then 'structure is ^f__DNT__id^f..., named ranges one row height
            If Not _wrapCol Then
                Val = ReadCell(_startCol + co, _startRow)
            Else 'structure is ^f__DNT__id__^f..., named ranges several rows long
                Val = ReadCell(_startCol + (co Mod _width), _startRow)
            End If
        Else
            If Not _wrapCol Then
                Val = ReadCell(_startCol + co, _startRow + ro)
            Else
                Val = ReadCell(_startCol + (co Mod _width), _startRow + ro)
            End If
        End If
        Return Val
    End Function


    Private Function ReadCell(ByVal col As Integer, ByVal row As Integer) As String
        Dim Val As String = String.Empty
        Dim Wfm As Integer = 0
        Dim xfV As Object = _xls.GetCellValue(_sheetNo, row, col, Wfm)
        Dim HasDate As Boolean
        Dim HasTime As Boolean
        Dim clr As TUIColor = Nothing
        ' An empty cell reads as an empty string.
        If xfV Is Nothing Then Return Val
        If TypeOf xfV Is TFormula Then
            Dim frm As TFormula = CType(xfV, TFormula)
            xfV = frm.Result
        End If
        If TypeOf xfV Is Double Then
            ' The formatted text is not kept. The call sets HasDate and HasTime from the cell's
            ' number format.
            TFlxNumberFormat.FormatValue(xfV, _xls.GetFormat(Wfm).Format, clr, _xls, HasDate, HasTime).ToString()
            If HasDate Or HasTime Then
                ' A date-formatted serial is returned as yyyy-MM-dd, so any time of day is
                ' dropped.
                Dim dtf As DateTime = DateTime.FromOADate(CDbl(xfV))
                Val = dtf.ToString("yyyy-MM-dd")
            Else
                ' Up to ten decimals, with trailing zeros dropped and no grouping: 2.50 gives
                ' "2.5" and 3 gives "3". The decimal separator follows the current culture.
                Val = String.Format("{0:0.##########}", xfV)
            End If
        Else
            Val = xfV.ToString
        End If
        Return Val
    End Function
End Class
