' Stand-in for the Excel interop (Microsoft.Office.Interop.Excel): the in-memory application, its workbooks, sheets and calculation.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlMousePointer
        xlDefault = -4143
        xlWait = 2
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToRight = -4161
    End Enum

    Public Enum XlLookAt
        xlPart = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
    End Enum

    Public Enum XlPivotTableSourceType
        xlDatabase = 1
    End Enum

    ''' <summary>The application object a host creates (or subclasses to evaluate formulas).</summary>
    Public Class Application
        Inherits _Application
    End Class

    ''' <summary>
    ''' Excel in memory: workbooks, the active sheet/cell/selection, the status bar and the calculation.
    ''' A formula is kept as text; <see cref="TryEvaluate"/> is where a host computes it.
    ''' </summary>
    Public MustInherit Class _Application
        Public Event SheetSelectionChange(Sh As Object, Target As Range)
        Public Event SheetChange(Sh As Object, Target As Range)
        Public Event SheetBeforeDoubleClick(Sh As Object, Target As Range, ByRef Cancel As Boolean)
        Public Event SheetFollowHyperlink(Sh As Object, Target As Hyperlink)
        Public Event WorkbookOpen(Wb As Workbook)

        Private _caller As Object

        Protected Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property COMAddIns As New Microsoft.Office.Core.COMAddIns
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property CalculateBeforeSave As Boolean = True
        Public Property Cursor As XlMousePointer = XlMousePointer.xlDefault
        ''' <summary>Text shown in the status bar; False gives it back to Excel.</summary>
        Public Property StatusBar As Object = False
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction

        ''' <summary>The cell whose formula is being calculated.</summary>
        Public ReadOnly Property Caller As Object
            Get
                Return _caller
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return ActiveWorkbook?.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveSheet?.Active
            End Get
        End Property

        Public ReadOnly Property Selection As Range
            Get
                Return ActiveSheet?.Sel
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return ActiveSheet.Cells
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return ActiveWorkbook.Names
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return ActiveSheet.Range(Cell1, Cell2)
            End Get
        End Property

        ''' <summary>
        ''' Only a Range works here, and the argument is required; Excel's Goto also takes a
        ''' reference string or a name, and a string makes this stub's DirectCast throw
        ''' InvalidCastException.
        ''' </summary>
        Public Sub [Goto](Reference As Object)
            Dim r = DirectCast(Reference, Range)
            r.Worksheet.Activate()
            r.Select()
        End Sub

        ''' <summary>Double-clicks the active cell; returns True when a handler cancelled the default (in-cell editing).</summary>
        Public Function DoubleClick() As Boolean
            Dim cancel As Boolean
            RaiseEvent SheetBeforeDoubleClick(ActiveSheet, ActiveCell, cancel)
            Return cancel
        End Function

        Public Sub Calculate()
            For Each wb As Workbook In Workbooks
                For Each ws As Worksheet In wb.Worksheets
                    ws.Calculate()
                Next
            Next
        End Sub

        Public Sub CalculateFull()
            For Each wb As Workbook In Workbooks
                For Each ws As Worksheet In wb.Worksheets
                    ws.Cells.Calculate()
                Next
            Next
        End Sub

        ''' <summary>Evaluates a formula or function name (e.g. "SwitchDTB") as the host can.</summary>
        Public Function Evaluate(Name As Object) As Object
            Dim result As Object = Nothing
            TryEvaluate("=" & CStr(Name).TrimStart("="c), result)
            Return result
        End Function

        ''' <summary>Computes a formula ("=..."); False when it cannot, and the cell keeps its last value.</summary>
        Protected Overridable Function TryEvaluate(Formula As String, ByRef Result As Object) As Boolean
            Return False
        End Function

        Friend Sub CalculateCell(ws As Worksheet, cell As Cell)
            Dim saved = _caller, result As Object = Nothing
            _caller = New Range(ws, cell.Row, cell.Col, cell.Row, cell.Col)
            Try
                If TryEvaluate(cell.Formula, result) Then cell.Value = Xl.Normalize(If(result, 0.0))
            Finally
                _caller = saved
            End Try
        End Sub

        ''' <summary>After cells changed: calculates new formulas in them and, in automatic mode, the formulas that
        ''' refer to changed cells; then raises SheetChange.</summary>
        Friend Sub OnChange(target As Range)
            Dim done As New HashSet(Of Cell), todo As New Queue(Of Range)
            todo.Enqueue(target)
            While todo.Count > 0
                Dim r = todo.Dequeue()
                For Each ws As Worksheet In r.Worksheet.Book.Worksheets
                    For Each cell In ws.Store.Values.ToList()
                        If cell.Formula Is Nothing OrElse done.Contains(cell) Then Continue For
                        Dim inside = ws Is r.Worksheet AndAlso r.Contains(cell.Row, cell.Col)
                        If inside AndAlso r Is target OrElse Calculation = XlCalculation.xlCalculationAutomatic AndAlso (inside OrElse Xl.RefersTo(cell.Formula, ws, r)) Then
                            done.Add(cell)
                            CalculateCell(ws, cell)
                            todo.Enqueue(New Range(ws, cell.Row, cell.Col, cell.Row, cell.Col))
                        End If
                    Next
                Next
            End While
            RaiseEvent SheetChange(target.Worksheet, target)
        End Sub

        Friend Sub OnSelect(target As Range)
            RaiseEvent SheetSelectionChange(target.Worksheet, target)
        End Sub

        Friend Sub OnFollow(link As Hyperlink)
            RaiseEvent SheetFollowHyperlink(link.Range.Worksheet, link)
        End Sub

        Friend Sub OnOpen(wb As Workbook)
            RaiseEvent WorkbookOpen(wb)
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly _app As _Application
        Private ReadOnly _list As New List(Of Workbook)
        Private _new As Integer
        Friend Active As Workbook

        Friend Sub New(app As _Application)
            _app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>A new workbook "BookN" with one sheet, made active.</summary>
        Public Function Add() As Workbook
            _new += 1
            Dim wb As New Workbook(_app, "Book" & _new, Nothing)
            wb.Worksheets.Add()
            _list.Add(wb)
            Active = wb
            Return wb
        End Function

        ''' <summary>Reads an xls/xlsx file into a new active workbook and raises WorkbookOpen; an open one is activated.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing) As Workbook
            Dim full = System.IO.Path.GetFullPath(Filename)
            Dim wb = _list.FirstOrDefault(Function(w) String.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase))
            If wb Is Nothing Then
                wb = New Workbook(_app, System.IO.Path.GetFileName(full), full)
                WorkbookFile.Load(wb, full)
                _list.Add(wb)
                Active = wb
                _app.OnOpen(wb)
            End If
            Active = wb
            Return wb
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As _Application
        Friend ActiveSheet As Worksheet
        Private _name, _path As String

        Friend Sub New(app As _Application, name As String, path As String)
            Me.App = app
            _name = name
            _path = path
            Worksheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The file path once saved or opened, else the name.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(_path, _name)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property Names As New Names
        Public ReadOnly Property PivotCaches As New PivotCaches
        Public ReadOnly Property VBProject As New Microsoft.Vbe.Interop.VBProject

        ''' <summary>Writes the workbook to its file; a workbook never saved has none.</summary>
        Public Sub Save()
            If _path Is Nothing Then Throw New COMException("The workbook '" & _name & "' has no file yet: use SaveAs.")
            WorkbookFile.Save(Me, _path)
        End Sub

        Public Sub SaveAs(Filename As Object)
            _path = System.IO.Path.GetFullPath(CStr(Filename))
            _name = System.IO.Path.GetFileName(_path)
            Save()
        End Sub
    End Class

    ''' <summary>Excel's worksheet functions that the add-in calls.</summary>
    Public Class WorksheetFunction
        ''' <summary>The number of filled cells in the ranges.</summary>
        Public Function CountA(ParamArray args As Object()) As Double
            ' Only Range arguments are counted in this stub; Excel's COUNTA also counts each
            ' non-empty value passed directly as an argument.
            Return args.OfType(Of Range)().Sum(Function(r) r.Worksheet.CellsIn(r).Where(Function(c) c.Formula IsNot Nothing OrElse Not IsNothing(c.Value) AndAlso CStr(c.Value) <> "").Count())
        End Function
    End Class

    ''' <summary>The sheets of a workbook (Workbook.Sheets and Workbook.Worksheets).</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _book As Workbook
        Friend ReadOnly List As New List(Of Worksheet)

        Friend Sub New(book As Workbook)
            _book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>
        ''' Only a 1-based number works in this stub; Excel also takes a sheet name, which CInt
        ''' rejects with InvalidCastException unless the name reads as a number.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new sheet "SheetN" before Before, after After, or else before the active sheet; it becomes active.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            Dim n = List.Count + 1
            Do While Find("Sheet" & n) IsNot Nothing
                n += 1
            Loop
            Dim at = If(_book.ActiveSheet Is Nothing, 0, List.IndexOf(_book.ActiveSheet))
            If TypeOf Before Is Worksheet Then
                at = List.IndexOf(DirectCast(Before, Worksheet))
            ElseIf TypeOf After Is Worksheet Then
                at = List.IndexOf(DirectCast(After, Worksheet)) + 1
            End If
            Dim ws = Create("Sheet" & n, at)
            ws.Activate()
            Return ws
        End Function

        Friend Function Create(name As String, at As Integer) As Worksheet
            Dim ws As New Worksheet(_book, name)
            List.Insert(at, ws)
            Return ws
        End Function

        Friend Function Find(name As String) As Worksheet
            Return List.FirstOrDefault(Function(w) String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>Pivot caches of a workbook; they only record what was asked of them.</summary>
    Public Class PivotCaches
        Inherits List(Of PivotCache)

        Public Overloads Function Add(SourceType As XlPivotTableSourceType, SourceData As Object) As PivotCache
            Dim pc As New PivotCache With {.SourceType = SourceType, .SourceData = SourceData}
            Add(pc)
            Return pc
        End Function
    End Class

    Public Class PivotCache
        Public Property SourceType As XlPivotTableSourceType
        Public Property SourceData As Object
        Public ReadOnly Property PivotTables As New List(Of PivotTable)

        Public Function CreatePivotTable(TableDestination As Object) As PivotTable
            Dim pt As New PivotTable With {.TableDestination = TableDestination}
            PivotTables.Add(pt)
            Return pt
        End Function
    End Class

    ''' <summary>A pivot table; the wizard is not shown, only recorded.</summary>
    Public Class PivotTable
        Public Property TableDestination As Object
        Public Property WizardShown As Boolean

        Public Sub PivotTableWizard()
            WizardShown = True
        End Sub
    End Class

End Namespace
