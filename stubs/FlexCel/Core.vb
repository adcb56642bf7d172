' Stand-in for FlexCel (TMS, not served here): FlexCel.Core value types - ranges, formulas, formats, colours, enums.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace FlexCel.Core

    Public Enum TFileFormats
        Automatic = 0
        Xls = 1
        Xlsx = 2
        Xlsm = 3
    End Enum

    ' Values are the Excel error codes, as NPOI stores them.
    Public Enum TFlxFormulaErrorValue
        ErrNull = &H0
        ErrDiv0 = &H7
        ErrValue = &HF
        ErrRef = &H17
        ErrName = &H1D
        ErrNum = &H24
        ErrNA = &H2A
    End Enum

    ' Enums below keep the numbering of NPOI/Excel, so values without a name here still round-trip.
    <Flags> Public Enum TFlxFontStyles
        Bold = 1
    End Enum
    Public Enum TFlxBorderStyle
        None = 0
        Thin = 1
    End Enum
    Public Enum TFlxPatternStyle
        Automatic = 0
        Solid = 2
    End Enum
    Public Enum THFlxAlignment
        general = 0
        left = 1
        center = 2
        right = 3
        justify = 5
        centerAcrossSelection = 6
        distributed = 7
    End Enum
    Public Enum TVFlxAlignment
        top = 0
        center = 1
        bottom = 2
    End Enum
    Public Enum TFlxInsertMode
        ShiftRangeDown = 0
        NoneDown = 1
    End Enum
    Public Enum TRangeCopyMode
        AllIncludingDontMoveAndSizeObjects = 0
        Formats = 1
    End Enum
    ''' <summary>
    ''' Only Visible is named here, while FlexCel also names Hidden and VeryHidden.
    ''' </summary>
    Public Enum TXlsSheetVisible
        Visible = 0
    End Enum
    Public Enum THyperLinkType
        URL = 0
    End Enum
    Public Enum TObjectType
        Picture = 8
        Comment = 25
    End Enum
    Public Enum TShapeType
        Line = 20
    End Enum
    Public Enum TXlsImgType
        Unknown = 0
    End Enum
    Public Enum TDataValidationDataType
        AnyValue = 0
        WholeNumber = 1
        [Decimal] = 2
        List = 3
        [Date] = 4
        Time = 5
        TextLenght = 6
        Custom = 7
    End Enum
    Public Enum TDataValidationConditionType
        Between = 0
        NotBetween = 1
        EqualTo = 2
        NotEqualTo = 3
        GreaterThan = 4
        LessThan = 5
        GreaterThanOrEqualTo = 6
        LessThanOrEqualTo = 7
    End Enum

    ''' <summary>A block of cells, 1-based rows and columns.</summary>
    Public Class TXlsCellRange
        Public Property Top As Integer
        Public Property Left As Integer
        Public Property Bottom As Integer
        Public Property Right As Integer

        Public Sub New(firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer)
            Top = firstRow : Left = firstCol : Bottom = lastRow : Right = lastCol
        End Sub

        ''' <summary>"A1", "A1:B2" or whole rows "3:5" (a sheet prefix is ignored).</summary>
        Public Sub New(range As String)
            Dim r = Regex.Replace(range, "^.*!", "").Replace("$", "")
            Dim m = Regex.Match(r, "^(\d+):(\d+)$")
            If m.Success Then
                Top = CInt(m.Groups(1).Value) : Bottom = CInt(m.Groups(2).Value) : Left = 1 : Right = 16384
                Return
            End If
            Dim a = New AreaReference(If(r.Contains(":"), r, r & ":" & r), NPOI.SS.SpreadsheetVersion.EXCEL2007)
            Top = a.FirstCell.Row + 1 : Left = a.FirstCell.Col + 1 : Bottom = a.LastCell.Row + 1 : Right = a.LastCell.Col + 1
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return Bottom - Top + 1
            End Get
        End Property
        Public ReadOnly Property ColCount As Integer
            Get
                Return Right - Left + 1
            End Get
        End Property
        Public ReadOnly Property IsOneCell As Boolean
            Get
                Return Top = Bottom AndAlso Left = Right
            End Get
        End Property
        Public Function HasRow(row As Integer) As Boolean
            Return row >= Top AndAlso row <= Bottom
        End Function
        Public Function HasCol(col As Integer) As Boolean
            Return col >= Left AndAlso col <= Right
        End Function
    End Class

    Public Class TXls3DRange
        Inherits TXlsCellRange
        Public Property Sheet1 As Integer
        Public Property Sheet2 As Integer
        Public Sub New(aSheet1 As Integer, aSheet2 As Integer, firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer)
            MyBase.New(firstRow, firstCol, lastRow, lastCol)
            Sheet1 = aSheet1 : Sheet2 = aSheet2
        End Sub
    End Class

    ''' <summary>A defined name. SheetIndex is the sheet its range is on (0 when the name is not a plain range).</summary>
    Public Class TXlsNamedRange
        Inherits TXlsCellRange
        Public Property Name As String
        Public Property SheetIndex As Integer
        Public Property RangeFormula As String
        Public Property Comment As String
        Public Property BuiltIn As Boolean
        ' Sheet the name is local to (0 = global).
        Friend NameSheetIndex As Integer

        ''' <summary>When aFormula is given it wins over the sheet and coordinates.</summary>
        Public Sub New(aName As String, refersToSheetIndex As Integer, aSheetIndex As Integer, firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer, optionFlags As Integer, aFormula As String)
            MyBase.New(firstRow, firstCol, lastRow, lastCol)
            Name = aName : NameSheetIndex = refersToSheetIndex : SheetIndex = aSheetIndex : RangeFormula = aFormula
        End Sub
    End Class

    Public Class TFormula
        Public Property Text As String
        Public Property Result As Object
        Public Sub New(aText As String)
            Text = If(aText.StartsWith("="), aText, "=" & aText)
        End Sub
        Friend Sub New(aText As String, aResult As Object)
            Me.New(aText)
            Result = aResult
        End Sub
    End Class

    ''' <summary>
    ''' Keeps plain text only; the formatting runs a FlexCel TRichString can carry are not kept.
    ''' </summary>
    Public Class TRichString
        Public ReadOnly Property Value As String
        Public Sub New(s As String)
            Value = If(s, "")
        End Sub
        Public ReadOnly Property Length As Integer
            Get
                Return Value.Length
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    ''' <summary>A display colour.</summary>
    Public Structure TUIColor
        Private _c As Color
        Public Function ToArgb() As Integer
            Return _c.ToArgb()
        End Function
        Public Shared Widening Operator CType(c As Color) As TUIColor
            Return New TUIColor With {._c = c}
        End Operator
        Public Shared Widening Operator CType(c As TUIColor) As Color
            Return c._c
        End Operator
    End Structure

    ''' <summary>A colour stored in a format: automatic or an RGB value.</summary>
    Public Structure TExcelColor
        Friend Argb As Integer
        Friend IsSet As Boolean
        Public Shared Widening Operator CType(c As Color) As TExcelColor
            Return New TExcelColor With {.Argb = c.ToArgb(), .IsSet = True}
        End Operator
        ''' <summary>Automatic gives white (window background).</summary>
        Public Function ToColor(xls As ExcelFile) As TUIColor
            Return ToColor(xls, Color.White)
        End Function
        Public Function ToColor(xls As ExcelFile, automaticColor As TUIColor) As TUIColor
            Return If(IsSet, Color.FromArgb(Argb), CType(automaticColor, Color))
        End Function
    End Structure

    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Black As TUIColor = Color.Black
        Public Shared ReadOnly Property White As TUIColor = Color.White
    End Class

    Public NotInheritable Class THtmlColors
        Public Shared Function GetColor(c As TUIColor) As String
            Dim k As Color = c
            Return String.Format("#{0:X2}{1:X2}{2:X2}", k.R, k.G, k.B)
        End Function
    End Class

    Public Class TFlxFont
        Public Property Size20 As Integer
        Public Property Color As TExcelColor
        Public Property Style As TFlxFontStyles
        ' Font family is not kept by NPOI; inert.
        Public Property Family As Integer
    End Class

    Public Class TFlxOneBorder
        Public Property Style As TFlxBorderStyle
        Public Property Color As TExcelColor
    End Class

    Public Class TFlxBorders
        Public Property Left As New TFlxOneBorder
        Public Property Top As New TFlxOneBorder
        Public Property Right As New TFlxOneBorder
        Public Property Bottom As New TFlxOneBorder
    End Class

    Public Class TFlxFillPattern
        Public Property Pattern As TFlxPatternStyle
        Public Property FgColor As TExcelColor
        Public Property BgColor As TExcelColor
    End Class

    ''' <summary>A cell format; a copy, changes reach the file only through AddFormat.</summary>
    Public Class TFlxFormat
        Public Property Font As New TFlxFont With {.Size20 = 220}
        Public Property Borders As New TFlxBorders
        Public Property FillPattern As New TFlxFillPattern
        ' Number format; "" for General.
        Public Property Format As String = ""
        Public Property HAlignment As THFlxAlignment
        Public Property VAlignment As TVFlxAlignment = TVFlxAlignment.bottom
        Public Property Locked As Boolean = True
        Public Property Hidden As Boolean
        ' Style it was read from (keeps what this class does not carry).
        Friend Source As ICellStyle

        Public Shared Function CreateStandard2007() As TFlxFormat
            Return New TFlxFormat
        End Function
    End Class

    Public NotInheritable Class TFlxNumberFormat
        Private Shared ReadOnly _formatter As New DataFormatter(CultureInfo.CurrentCulture)

        ''' <summary>Text of value as format shows it; hasDate/hasTime tell what a number format holds.</summary>
        Public Shared Function FormatValue(value As Object, format As String, ByRef color As TUIColor, xls As ExcelFile, ByRef hasDate As Boolean, ByRef hasTime As Boolean) As TRichString
            format = If(String.IsNullOrEmpty(format), "General", format)
            Dim plain = Regex.Replace(format, """[^""]*""|\[[^\]]*\]|\\.", "")
            Dim isDate = DateUtil.IsADateFormat(-1, format)
            hasTime = isDate AndAlso Regex.IsMatch(plain, "[hHsS]")
            hasDate = isDate AndAlso (Regex.IsMatch(plain, "[dDyY]") OrElse Not hasTime)
            If value Is Nothing Then Return New TRichString("")
            If TypeOf value Is TFormula Then value = CType(value, TFormula).Result
            If TypeOf value Is Boolean Then Return New TRichString(If(CBool(value), "TRUE", "FALSE"))
            If TypeOf value Is TFlxFormulaErrorValue Then Return New TRichString(ErrorEvalText(CType(value, TFlxFormulaErrorValue)))
            If TypeOf value Is Date Then value = CDate(value).ToOADate()
            Dim tc = Type.GetTypeCode(value.GetType())
            If tc >= TypeCode.SByte AndAlso tc <= TypeCode.Decimal Then
                SyncLock _formatter
                    Return New TRichString(_formatter.FormatRawCellContents(CDbl(value), -1, format))
                End SyncLock
            End If
            Return New TRichString(value.ToString())
        End Function

        Friend Shared Function ErrorEvalText(e As TFlxFormulaErrorValue) As String
            Return FormulaError.ForInt(CByte(e)).String
        End Function
    End Class

    Public NotInheritable Class TCellAddress
        Public Shared Function EncodeColumn(col As Integer) As String
            Return CellReference.ConvertNumToColString(col - 1)
        End Function
    End Class

    ''' <summary>Units per pixel at 100% zoom, scaled as FlexCel does for 96 dpi (column widths are 1/256 char, row heights 1/20 pt).</summary>
    Public NotInheritable Class ExcelMetrics
        ''' <summary>
        ''' Both values are fixed and ignore xls, while FlexCel derives them from the workbook's
        ''' default font, so files whose normal font is not the standard one measure differently.
        ''' </summary>
        Public Shared Function ColMultDisplay(xls As ExcelFile) As Double
            Return 256.0 / 7.0 * 0.96
        End Function
        Public Shared Function RowMultDisplay(xls As ExcelFile) As Double
            Return 15.0 * 0.96
        End Function
    End Class

    Public Class THyperLink
        Friend ReadOnly Text As String
        Public Property TargetFrame As String
        ''' <summary>
        ''' linkType, aDescription and aTextMark are ignored and only the address and frame are
        ''' kept, while FlexCel's hyperlink also carries its description and text mark.
        ''' </summary>
        Public Sub New(linkType As THyperLinkType, aText As String, aDescription As String, aTargetFrame As String, aTextMark As String)
            Text = aText : TargetFrame = aTargetFrame
        End Sub
    End Class

    Public Class TDataValidationInfo
        Public Property ValidationType As TDataValidationDataType
        Public Property Condition As TDataValidationConditionType
        Public Property FirstFormula As String
        Public Property SecondFormula As String
        ' True when FirstFormula is a quoted list ("a,b,c") rather than a range.
        Public Property ExplicitList As Boolean
        Public Property IgnoreEmptyCells As Boolean
        Public Property ShowErrorBox As Boolean
        Public Property InputBoxCaption As String
        Public Property InputBoxText As String
        Public Property ErrorBoxCaption As String
        Public Property ErrorBoxText As String
    End Class

    ''' <summary>Where a picture sits: 1-based cells plus pixel offsets inside them.</summary>
    Public Class TClientAnchor
        Public Property Col1 As Integer
        Public Property Row1 As Integer
        Public Property Col2 As Integer
        Public Property Row2 As Integer
        Friend Dx1, Dy1, Dx2, Dy2 As Integer
        ''' <summary>
        ''' Returns the stored offset unchanged without using xls, so Dx1 and the others here
        ''' already hold pixels; FlexCel keeps these offsets as fractions of the cell size and
        ''' converts them with the file's metrics.
        ''' </summary>
        Public Function Dx1Pix(xls As ExcelFile) As Integer
            Return Dx1
        End Function
        Public Function Dy1Pix(xls As ExcelFile) As Integer
            Return Dy1
        End Function
        Public Function Dx2Pix(xls As ExcelFile) As Integer
            Return Dx2
        End Function
        Public Function Dy2Pix(xls As ExcelFile) As Integer
            Return Dy2
        End Function
    End Class

    Public Class TImageProperties
        Public Property Anchor As TClientAnchor
        Public Property ShapeName As String
    End Class

    Public Class TShapeProperties
        Public Property Anchor As TClientAnchor
        Public Property ShapeName As String
        Public Property ObjectType As TObjectType
        Public Property ShapeType As TShapeType
    End Class

    ''' <summary>A rendered drawing object.</summary>
    Public Class TUIImage
        Private ReadOnly _img As Image
        Friend Sub New(img As Image)
            _img = img
        End Sub
        Public ReadOnly Property Width As Integer
            Get
                Return _img.Width
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return _img.Height
            End Get
        End Property
        Public Shared Widening Operator CType(i As TUIImage) As Image
            Return If(i Is Nothing, Nothing, i._img)
        End Operator
    End Class

End Namespace
