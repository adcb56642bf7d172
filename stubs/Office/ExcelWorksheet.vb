' Stand-in for the Excel interop (Microsoft.Office.Interop.Excel): worksheets with their cells, comments, hyperlinks and the workbook's names.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    Public Interface _Worksheet
        Sub Activate()
    End Interface

    ''' <summary>One stored cell: a constant or a formula (text) with its last value, and a comment.</summary>
    Friend Class Cell
        Friend Row, Col As Integer
        Friend Value As Object
        Friend Formula As String
        Friend Comment As Comment
    End Class

    Public Class Worksheet
        Implements _Worksheet

        Friend ReadOnly Book As Workbook
        Friend ReadOnly Store As New Dictionary(Of Long, Cell)
        Friend ReadOnly Links As New List(Of Hyperlink)
        Friend Sel, Active As Range

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book
            Me.Name = name
            Sel = New Range(Me, 1, 1, 1, 1)
            Active = Sel
        End Sub

        Public Property Name As String
        ''' <summary>
        ''' A sheet is only visible or hidden; Excel's very hidden state has no counterpart here.
        ''' </summary>
        Public Property Visible As Boolean = True
        Public Property EnableCalculation As Boolean = True

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, Xl.MaxRow, Xl.MaxCol)
            End Get
        End Property

        ''' <summary>An address ("A1", "$A$1:B2", "Sheet2!A1"), a defined name, or the block spanned by two ranges.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = ToRange(Cell1)
                If Cell2 Is Nothing OrElse TypeOf Cell2 Is System.Reflection.Missing Then Return a
                Dim b = ToRange(Cell2)
                Return New Range(a.Worksheet, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property

        ''' <summary>The block from the first to the last used row and column (A1 when the sheet is empty).</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used = Store.Values
                If used.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
                Return New Range(Me, used.Min(Function(c) c.Row), used.Min(Function(c) c.Col), used.Max(Function(c) c.Row), used.Max(Function(c) c.Col))
            End Get
        End Property

        Public Sub Activate() Implements _Worksheet.Activate
            Book.ActiveSheet = Me
            Book.App.Workbooks.Active = Book
        End Sub

        ''' <summary>Removes the sheet from its workbook.</summary>
        Public Sub Delete()
            ' Removes even the only sheet, which Excel refuses with an error.
            Book.Worksheets.List.Remove(Me)
            If Book.ActiveSheet Is Me Then Book.ActiveSheet = Book.Worksheets.List.FirstOrDefault()
        End Sub

        Public Sub Calculate()
            If EnableCalculation Then Cells.Calculate()
        End Sub

        Private Function ToRange(x As Object) As Range
            If TypeOf x Is Range Then Return DirectCast(x, Range)
            Dim r = Resolve(CStr(x))
            If r Is Nothing Then Throw New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
            Return r
        End Function

        Friend Function Resolve(text As String) As Range
            text = text.Trim().TrimStart("="c)
            Dim bang = text.LastIndexOf("!"c)
            If bang > 0 Then
                Dim ws = Book.Worksheets.Find(text.Substring(0, bang).Trim("'"c).Replace("''", "'"))
                Return ws?.Resolve(text.Substring(bang + 1))
            End If
            Dim n = Book.Names.Find(text)
            If n IsNot Nothing Then Return n.RefersToRange
            Dim r1, c1, r2, c2 As Integer
            If Xl.ParseAddress(text, r1, c1, r2, c2) Then Return New Range(Me, r1, c1, r2, c2)
            Return Nothing
        End Function

        Friend Function GetCell(r As Integer, c As Integer, Optional create As Boolean = False) As Cell
            Dim key = CLng(r) * 20000 + c, cell As Cell = Nothing
            If Not Store.TryGetValue(key, cell) AndAlso create Then
                cell = New Cell With {.Row = r, .Col = c}
                Store(key) = cell
            End If
            Return cell
        End Function

        Friend Function HasContent(r As Integer, c As Integer) As Boolean
            Dim cell = GetCell(r, c)
            Return cell IsNot Nothing AndAlso (cell.Value IsNot Nothing OrElse cell.Formula IsNot Nothing)
        End Function

        Friend Function CellsIn(box As Range) As List(Of Cell)
            Return Store.Values.Where(Function(c) box.Contains(c.Row, c.Col)).ToList()
        End Function

        ''' <summary>Writes what a user would type (see Xl.Entry) into one cell.</summary>
        Friend Sub SetEntry(r As Integer, c As Integer, x As Object)
            Dim f As String = Nothing
            Dim v = Xl.Entry(x, f)
            Dim cell = GetCell(r, c, v IsNot Nothing OrElse f IsNot Nothing)
            If cell Is Nothing Then Return
            cell.Value = v
            cell.Formula = f
            Drop(cell)
        End Sub

        ''' <summary>Forgets a cell that holds nothing any more.</summary>
        Friend Sub Drop(cell As Cell)
            If cell.Value Is Nothing AndAlso cell.Formula Is Nothing AndAlso cell.Comment Is Nothing Then Store.Remove(CLng(cell.Row) * 20000 + cell.Col)
        End Sub
    End Class

    Public Class Comment
        Private ReadOnly _ws As Worksheet
        Private ReadOnly _cell As Cell
        Private _text As String

        Friend Sub New(ws As Worksheet, cell As Cell, text As String)
            _ws = ws
            _cell = cell
            _text = text
        End Sub

        Public Property Visible As Boolean

        ''' <summary>The comment's text; given a value, the text is replaced by it.</summary>
        Public Function Text(Optional value As Object = Nothing) As String
            If value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing Then _text = CStr(value)
            Return _text
        End Function

        Public Sub Delete()
            _cell.Comment = Nothing
            _ws.Drop(_cell)
        End Sub
    End Class

    Public Class Names
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Name)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Name
            ' Only a 1-based position is accepted; a name given as the index, which Excel takes,
            ' fails in CInt.
            Return List(CInt(Index) - 1)
        End Function

        Friend Function Find(name As String) As Name
            Return List.FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Defines or redefines a name.</summary>
        Friend Sub Define(name As String, r As Range)
            List.Remove(Find(name))
            List.Add(New Name(Me, name, r))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Name
        Private ReadOnly _names As Names

        Friend Sub New(names As Names, name As String, r As Range)
            _names = names
            Me.Name = name
            RefersToRange = r
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property RefersToRange As Range

        ''' <summary>Like "=Sheet1!$A$1:$B$2" (the sheet quoted when it needs it).</summary>
        Public ReadOnly Property RefersTo As String
            Get
                Dim sheet = RefersToRange.Worksheet.Name
                If Not Regex.IsMatch(sheet, "^[A-Za-z_]\w*$") Then sheet = "'" & sheet.Replace("'", "''") & "'"
                Return "=" & sheet & "!" & RefersToRange.Address
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return RefersTo
            End Get
        End Property

        Public Sub Delete()
            _names.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>The hyperlinks anchored in a range.</summary>
    Public Class Hyperlinks
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Private Function Mine() As List(Of Hyperlink)
            Return _r.Worksheet.Links.Where(Function(h) _r.Contains(h.Range.Row, h.Range.Column)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Mine().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Hyperlink
            Get
                Return Mine()(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Anchors a link in the anchor's first cell, replacing the one there.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Hyperlink
            Dim a = DirectCast(Anchor, Range)
            ' SubAddress and ScreenTip are ignored, and only a Range anchor works, where Excel
            ' also takes a Shape.
            a.Worksheet.Links.RemoveAll(Function(h) h.Range.Row = a.Row AndAlso h.Range.Column = a.Column)
            Dim link As New Hyperlink(New Range(a.Worksheet, a.Row, a.Column, a.Row, a.Column), Address)
            a.Worksheet.Links.Add(link)
            If TextToDisplay IsNot Nothing AndAlso Not TypeOf TextToDisplay Is System.Reflection.Missing Then link.Range.Value = TextToDisplay
            Return link
        End Function

        Public Sub Delete()
            For Each h In Mine()
                _r.Worksheet.Links.Remove(h)
            Next
        End Sub
    End Class

    Public Class Hyperlink
        Friend Sub New(r As Range, address As String)
            Range = r
            Me.Address = address
        End Sub

        Public ReadOnly Property Range As Range
        Public ReadOnly Property Address As String

        ''' <summary>Follows the link: raises SheetFollowHyperlink (nothing is opened).</summary>
        Public Sub Follow()
            Range.Worksheet.Book.App.OnFollow(Me)
        End Sub
    End Class

End Namespace
