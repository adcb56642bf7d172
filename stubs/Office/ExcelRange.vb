' Stand-in for the Excel interop (Microsoft.Office.Interop.Excel): Range, a block of cells on a sheet, and the address/entry rules.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly R2, C2 As Integer
        Private ReadOnly _kind As Integer ' 0 cells, 1 rows, 2 columns

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As Integer = 0)
            Worksheet = sheet
            Row = Math.Min(r1, r2)
            Column = Math.Min(c1, c2)
            Me.R2 = Math.Max(r1, r2)
            Me.C2 = Math.Max(c1, c2)
            _kind = kind
        End Sub

        Public ReadOnly Property Worksheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        ''' <summary>Cells, or rows/columns when taken from Rows/Columns.</summary>
        Public ReadOnly Property Count As Long
            Get
                Select Case _kind
                    Case 1 : Return R2 - Row + 1
                    Case 2 : Return C2 - Column + 1
                    Case Else : Return CLng(R2 - Row + 1) * (C2 - Column + 1)
                End Select
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Worksheet, Row, Column, R2, C2)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Worksheet, Row, Column, R2, C2, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Worksheet, Row, Column, R2, C2, 2)
            End Get
        End Property

        ''' <summary>(row, column) counted from this range's first cell, or the n-th cell/row/column.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim i = CInt(RowIndex) - 1
                If ColumnIndex IsNot Nothing AndAlso Not TypeOf ColumnIndex Is System.Reflection.Missing Then
                    Dim c = Column + CInt(ColumnIndex) - 1
                    Return New Range(Worksheet, Row + i, c, Row + i, c)
                End If
                Select Case _kind
                    Case 1 : Return New Range(Worksheet, Row + i, Column, Row + i, C2)
                    Case 2 : Return New Range(Worksheet, Row, Column + i, R2, Column + i)
                End Select
                Dim w = C2 - Column + 1
                Return New Range(Worksheet, Row + i \ w, Column + i Mod w, Row + i \ w, Column + i Mod w)
            End Get
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Integer = 0, Optional ColumnOffset As Integer = 0) As Range
            Get
                ' Nothing checks the sheet's edges, so an offset past row or column 1 gives a
                ' range at 0 or below, where Excel raises an error.
                Return New Range(Worksheet, Row + RowOffset, Column + ColumnOffset, R2 + RowOffset, C2 + ColumnOffset)
            End Get
        End Property

        ''' <summary>Ctrl+Arrow from the first cell: the end of the filled run, else the next filled cell, else the sheet's edge.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                ' Only xlDown moves down; every other direction, xlUp and xlToLeft included, moves
                ' right, unlike Excel.
                Dim dr = If(Direction = XlDirection.xlDown, 1, 0), dc = 1 - dr
                Dim r = Row, c = Column
                If Worksheet.HasContent(r, c) AndAlso Worksheet.HasContent(r + dr, c + dc) Then
                    Do While Worksheet.HasContent(r + dr, c + dc)
                        r += dr : c += dc
                    Loop
                Else
                    Do
                        r += dr : c += dc
                    Loop Until r >= Xl.MaxRow OrElse c >= Xl.MaxCol OrElse Worksheet.HasContent(r, c)
                End If
                Return New Range(Worksheet, r, c, r, c)
            End Get
        End Property

        ''' <summary>The first cell's value, or a 1-based 2-D array for several cells. Setting it enters a value,
        ''' an array (by position) or text as typed ("=..." a formula, "'..." text, numbers and dates parsed).</summary>
        Public Property Value As Object
            Get
                If Row = R2 AndAlso Column = C2 Then Return Worksheet.GetCell(Row, Column)?.Value
                Dim a = Array.CreateInstance(GetType(Object), {R2 - Row + 1, C2 - Column + 1}, {1, 1})
                For Each c In Worksheet.CellsIn(Me)
                    a.SetValue(c.Value, c.Row - Row + 1, c.Col - Column + 1)
                Next
                Return a
            End Get
            Set(value As Object)
                Dim arr = TryCast(value, Array)
                For r = Row To R2
                    For c = Column To C2
                        Dim x = value
                        If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                            Dim i = r - Row + arr.GetLowerBound(0), j = c - Column + arr.GetLowerBound(1)
                            ' Cells beyond the array's size are cleared here, where Excel fills
                            ' them with #N/A.
                            x = If(i <= arr.GetUpperBound(0) AndAlso j <= arr.GetUpperBound(1), arr.GetValue(i, j), Nothing)
                        ElseIf arr IsNot Nothing Then
                            Dim j = c - Column + arr.GetLowerBound(0)
                            x = If(j <= arr.GetUpperBound(0), arr.GetValue(j), Nothing)
                        End If
                        Worksheet.SetEntry(r, c, x)
                    Next
                Next
                Worksheet.Book.App.OnChange(Me)
            End Set
        End Property

        ''' <summary>The first cell's formula ("=..."), or its constant as text.</summary>
        Public Property Formula As Object
            Get
                Dim cell = Worksheet.GetCell(Row, Column)
                If cell Is Nothing Then Return ""
                If cell.Formula IsNot Nothing Then Return cell.Formula
                If TypeOf cell.Value Is Double Then Return CDbl(cell.Value).ToString(CultureInfo.InvariantCulture)
                If TypeOf cell.Value Is Boolean Then Return If(CBool(cell.Value), "TRUE", "FALSE")
                Return If(CStr(cell.Value), "")
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Returns and takes the same text as Formula, without Excel's translation into the user's
        ''' language.
        ''' </summary>
        Public Property FormulaLocal As Object
            Get
                Return Formula
            End Get
            Set(value As Object)
                Formula = value
            End Set
        End Property

        Public ReadOnly Property HasFormula As Boolean
            Get
                Return Worksheet.GetCell(Row, Column)?.Formula IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' ReferenceStyle is ignored, so the address is always in A1 style, even for xlR1C1.
        ''' </summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Boolean = True, Optional ColumnAbsolute As Boolean = True, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Get
                Dim a = Xl.CellName(Row, Column, RowAbsolute, ColumnAbsolute)
                If Row = R2 AndAlso Column = C2 Then Return a
                Return a & ":" & Xl.CellName(R2, C2, RowAbsolute, ColumnAbsolute)
            End Get
        End Property

        Public ReadOnly Property AddressLocal(Optional RowAbsolute As Boolean = True, Optional ColumnAbsolute As Boolean = True, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Get
                Return Address(RowAbsolute, ColumnAbsolute, ReferenceStyle)
            End Get
        End Property

        Public ReadOnly Property Comment As Comment
            Get
                Return Worksheet.GetCell(Row, Column)?.Comment
            End Get
        End Property

        ''' <summary>Adds a (hidden) comment to the first cell; like Excel, fails when it has one.</summary>
        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim cell = Worksheet.GetCell(Row, Column, True)
            If cell.Comment IsNot Nothing Then Throw New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
            cell.Comment = New Comment(Worksheet, cell, If(Text Is Nothing OrElse TypeOf Text Is System.Reflection.Missing, "", CStr(Text)))
            Return cell.Comment
        End Function

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Me)
            End Get
        End Property

        ''' <summary>The Name that refers to exactly this range; setting a text defines that name for it.</summary>
        Public Property Name As Object
            Get
                ' Gives Nothing when no name matches, where Excel raises an error.
                Return Worksheet.Book.Names.List.FirstOrDefault(Function(n) n.RefersToRange.Worksheet Is Worksheet AndAlso n.RefersToRange.Address = Address)
            End Get
            Set(value As Object)
                Worksheet.Book.Names.Define(CStr(value), Cells)
            End Set
        End Property

        Public Sub ClearContents()
            For Each c In Worksheet.CellsIn(Me)
                Worksheet.SetEntry(c.Row, c.Col, Nothing)
            Next
            Worksheet.Book.App.OnChange(Me)
        End Sub

        Public Sub Calculate()
            For Each c In Worksheet.CellsIn(Me).Where(Function(x) x.Formula IsNot Nothing)
                Worksheet.Book.App.CalculateCell(Worksheet, c)
            Next
        End Sub

        ''' <summary>Selects the range (its first cell becomes the active cell); like Excel, only on the active sheet.</summary>
        Public Sub [Select]()
            If Worksheet IsNot Worksheet.Book.App.ActiveSheet Then Throw New COMException("Select method of Range class failed", &H800A03EC)
            Worksheet.Sel = Cells
            Worksheet.Active = New Range(Worksheet, Row, Column, Row, Column)
            Worksheet.Book.App.OnSelect(Me)
        End Sub

        ''' <summary>Replaces text inside formulas and text constants (part of the content, case as MatchCase says).</summary>
        Public Function Replace(What As Object, Replacement As Object, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing) As Boolean
            ' LookAt, SearchOrder and MatchByte are ignored, so matching is always on part of the
            ' content, as with xlPart, even when xlWhole is asked for.
            Dim opts = If(TypeOf MatchCase Is Boolean AndAlso CBool(MatchCase), RegexOptions.None, RegexOptions.IgnoreCase)
            Dim changed = False
            For Each c In Worksheet.CellsIn(Me)
                Dim text = If(c.Formula, TryCast(c.Value, String))
                If text Is Nothing Then Continue For
                Dim now = Regex.Replace(text, Regex.Escape(CStr(What)), CStr(Replacement).Replace("$", "$$"), opts)
                If now <> text Then
                    Worksheet.SetEntry(c.Row, c.Col, If(c.Formula Is Nothing, "'" & now, now))
                    changed = True
                End If
            Next
            If changed Then Worksheet.Book.App.OnChange(Me)
            Return True
        End Function

        Friend Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= Row AndAlso r <= R2 AndAlso c >= Column AndAlso c <= C2
        End Function

        Friend Function Intersects(o As Range) As Boolean
            Return o.Worksheet Is Worksheet AndAlso o.Row <= R2 AndAlso o.R2 >= Row AndAlso o.Column <= C2 AndAlso o.C2 >= Column
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For i = 1L To Count
                Yield Item(i)
            Next
        End Function
    End Class

    ''' <summary>Addresses, typed entries and references as Excel reads them.</summary>
    Public Module Xl
        Friend Const MaxRow As Integer = 1048576, MaxCol As Integer = 16384
        Private ReadOnly AddressPattern As New Regex("^\$?([A-Za-z]{1,3})\$?([0-9]{1,7})(?::\$?([A-Za-z]{1,3})\$?([0-9]{1,7}))?$")
        Private ReadOnly RefPattern As New Regex("(?:(?:'(?:[^']|'')+'|[\w.]+)!)?[\w.$]+(?::[\w.$]+)?")

        Public Function ColumnName(c As Integer) As String
            Dim s = ""
            Do While c > 0
                s = ChrW(65 + (c - 1) Mod 26) & s
                c = (c - 1) \ 26
            Loop
            Return s
        End Function

        Friend Function CellName(r As Integer, c As Integer, Optional rowAbsolute As Boolean = False, Optional columnAbsolute As Boolean = False) As String
            Return If(columnAbsolute, "$", "") & ColumnName(c) & If(rowAbsolute, "$", "") & r
        End Function

        Friend Function ParseAddress(text As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer) As Boolean
            Dim m = AddressPattern.Match(text)
            If Not m.Success Then Return False
            c1 = ColumnNumber(m.Groups(1).Value) : r1 = CInt(m.Groups(2).Value)
            c2 = c1 : r2 = r1
            If m.Groups(3).Success Then c2 = ColumnNumber(m.Groups(3).Value) : r2 = CInt(m.Groups(4).Value)
            Return Math.Min(r1, r2) >= 1 AndAlso Math.Max(r1, r2) <= MaxRow AndAlso Math.Max(c1, c2) <= MaxCol
        End Function

        Private Function ColumnNumber(letters As String) As Integer
            Dim n = 0
            For Each ch In letters.ToUpperInvariant()
                n = n * 26 + AscW(ch) - 64
            Next
            Return n
        End Function

        ''' <summary>Numbers become Double, DBNull nothing.</summary>
        Friend Function Normalize(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return Convert.ToDouble(v)
            End Select
            Return v
        End Function

        ''' <summary>What a cell holds after x is entered: text "=..." is a formula (returned in formula), "'..." text,
        ''' "" nothing; numbers, TRUE/FALSE and dates typed as text are parsed.</summary>
        Friend Function Entry(x As Object, ByRef formula As String) As Object
            formula = Nothing
            Dim s = TryCast(x, String)
            If s Is Nothing Then Return Normalize(x)
            If s.Length > 1 AndAlso s(0) = "="c Then formula = s : Return Nothing
            If s.StartsWith("'") Then Return s.Substring(1)
            If s = "" Then Return Nothing
            Dim d As Double, b As Boolean, t As Date
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            If Boolean.TryParse(s, b) Then Return b
            If s.IndexOfAny("/-:".ToCharArray()) > 0 AndAlso Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, t) Then Return t
            Return s
        End Function

        ''' <summary>Whether a formula on sheet ws refers (by address or name) to a cell of r.</summary>
        Friend Function RefersTo(formula As String, ws As Worksheet, r As Range) As Boolean
            Dim code = Regex.Replace(formula, """(?:[^""]|"""")*""", "")
            For Each m As Match In RefPattern.Matches(code)
                Dim target = ws.Resolve(m.Value)
                If target IsNot Nothing AndAlso target.Intersects(r) Then Return True
            Next
            Return False
        End Function
    End Module

End Namespace
