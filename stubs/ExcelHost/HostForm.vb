' Stand-in for Excel's window: the add-in's ribbon tab as buttons, its command bar and cell menu, and the active sheet as a grid (a thin view over Host).
Imports AddinExpress.MSO
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ExcelHost

    Public Module Program
        ''' <summary>ExcelHost [add-in assembly (default SoldeLio.dll beside the host)] [workbook to open]</summary>
        <STAThread>
        Public Sub Main(args As String())
            System.Windows.Forms.Application.EnableVisualStyles()
            Dim host As New Host()
            host.Load(If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoldeLio.dll")))
            System.Windows.Forms.Application.Run(New HostForm(host, If(args.Length > 1, args(1), Nothing)))
        End Sub
    End Module

    Public Class HostForm
        Inherits Form

        Private ReadOnly _host As Host
        Private ReadOnly _file As String
        Private ReadOnly _ribbon As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        Private ReadOnly _bar As New ToolStrip
        Private ReadOnly _address As New TextBox With {.Dock = DockStyle.Left, .ReadOnly = True, .Width = 90}
        Private ReadOnly _formula As New TextBox With {.Dock = DockStyle.Fill}
        ''' <summary>
        ''' The grid starts at 26 columns and 100 rows and only grows as RefreshView finds the
        ''' active cell or used range further out, whereas an Excel sheet always offers 16384
        ''' columns and 1048576 rows.
        ''' </summary>
        Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .ColumnCount = 26, .RowCount = 100, .ContextMenuStrip = New ContextMenuStrip}
        Private ReadOnly _statusText As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _sheets As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        Private ReadOnly _tip As New ToolTip
        Private WithEvents _timer As New Timer With {.Interval = 500}
        Private _dirty, _syncing, _editing As Boolean

        Public Sub New(host As Host, file As String)
            _host = host
            _file = file
            Text = "ExcelHost"
            Size = New Size(1200, 800)
            For c = 0 To _grid.ColumnCount - 1
                _grid.Columns(c).HeaderText = Excel.Xl.ColumnName(c + 1)
                _grid.Columns(c).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            Dim formulaBar As New Panel With {.Dock = DockStyle.Top, .Height = 24}
            formulaBar.Controls.Add(_formula)
            formulaBar.Controls.Add(_address)
            Dim status As New StatusStrip
            status.Items.AddRange({_sheets, _statusText})
            Controls.AddRange({_grid, formulaBar, _bar, _ribbon, status})
            AddHandler _grid.CellValueNeeded, AddressOf CellValueNeeded
            AddHandler _grid.CellFormatting, AddressOf CellFormatting
            AddHandler _grid.RowPostPaint, Sub(s, e) TextRenderer.DrawText(e.Graphics, CStr(e.RowIndex + 1), _grid.Font, e.RowBounds.Location + New Size(14, 4), Color.Black)
            AddHandler _grid.CellValuePushed, Sub(s, e) Act(Sub() _host.Edit(Address(e.RowIndex, e.ColumnIndex), CStr(e.Value)))
            AddHandler _grid.CellBeginEdit, Sub() _editing = True
            AddHandler _grid.CellEndEdit, Sub() _editing = False
            AddHandler _grid.SelectionChanged, AddressOf GridSelectionChanged
            AddHandler _grid.CellDoubleClick, AddressOf GridDoubleClick
            AddHandler _grid.CellClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then Act(Sub() _host.FollowHyperlink(Address(e.RowIndex, e.ColumnIndex)))
            AddHandler _grid.ContextMenuStrip.Opening, Sub() BuildMenu(_grid.ContextMenuStrip.Items, _host.Components().OfType(Of ADXContextMenu)().Where(Function(m) m.Visible).SelectMany(Function(m) m.Controls))
            AddHandler _formula.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Act(Sub() _host.Edit(_host.Application.ActiveCell.Address(False, False), _formula.Text))
            AddHandler _sheets.SelectedIndexChanged, Sub() If Not _syncing Then Act(Sub() DirectCast(_sheets.SelectedItem, SheetItem).Sheet.Activate())
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            Act(Sub()
                    _host.Start()
                    If _file IsNot Nothing Then _host.Application.Workbooks.Open(_file)
                End Sub)
            For Each c In _host.Components().OfType(Of ADXControlBase)()
                AddHandler c.Changed, Sub() _dirty = True
            Next
            _dirty = True
            _timer.Start()
            RefreshView()
        End Sub

        ''' <summary>Runs a user action; the add-in's errors are shown as Excel shows them.</summary>
        Private Sub Act(action As Action)
            Try
                action()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "ExcelHost", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            RefreshView()
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs) Handles _timer.Tick
            RefreshView(True)
        End Sub

        ''' <summary>Redraws from the model; the grid follows the add-in's selection only from the timer, never inside a grid event.</summary>
        Private Sub RefreshView(Optional followSelection As Boolean = False)
            If _dirty Then
                _dirty = False
                BuildRibbon()
                _bar.Items.Clear()
                BuildMenu(_bar.Items, _host.Components().OfType(Of ADXCommandBar)().Where(Function(b) b.Visible AndAlso Not TypeOf b Is ADXContextMenu).SelectMany(Function(b) b.Controls))
            End If
            Dim app = _host.Application
            ' Excel's status bar is one line: a message of several lines is shown joined.
            _statusText.Text = If(TypeOf app.StatusBar Is String, String.Join(" ", CStr(app.StatusBar).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)), "Ready")
            _syncing = True
            Dim items = (From wb As Excel.Workbook In app.Workbooks, ws As Excel.Worksheet In wb.Worksheets Where ws.Visible Select New SheetItem(wb, ws)).ToList()
            If Not items.Select(Function(i) i.ToString()).SequenceEqual(_sheets.Items.Cast(Of Object)().Select(Function(i) i.ToString())) Then
                _sheets.Items.Clear()
                _sheets.Items.AddRange(items.ToArray())
            End If
            _sheets.SelectedItem = _sheets.Items.Cast(Of SheetItem)().FirstOrDefault(Function(i) i.Sheet Is app.ActiveSheet)
            Dim cell = app.ActiveCell
            If cell IsNot Nothing AndAlso Not _editing Then
                _grid.RowCount = Math.Max(100, Math.Max(cell.Row, app.ActiveSheet.UsedRange.Rows.Count + app.ActiveSheet.UsedRange.Row) + 20)
                _grid.ColumnCount = Math.Max(_grid.ColumnCount, cell.Column + 5)
                For c = 0 To _grid.ColumnCount - 1
                    _grid.Columns(c).HeaderText = Excel.Xl.ColumnName(c + 1)
                Next
                If followSelection AndAlso Not _grid(cell.Column - 1, cell.Row - 1).Selected Then _grid.CurrentCell = _grid(cell.Column - 1, cell.Row - 1)
                _address.Text = cell.Address(False, False)
                If Not _formula.Focused Then _formula.Text = CStr(cell.Formula)
                _grid.Invalidate()
            End If
            _syncing = False
        End Sub

        Private Sub BuildRibbon()
            _ribbon.SuspendLayout()
            _ribbon.Controls.Clear()
            For Each rt In _host.Components().OfType(Of ADXRibbonTab)().Where(Function(t) t.Visible)
                For Each g In rt.Controls.Where(Function(x) x.Visible)
                    Dim flow As New FlowLayoutPanel With {.Location = New Point(3, 16), .WrapContents = False}
                    For Each c In g.Controls.Where(Function(x) x.Visible)
                        flow.Controls.Add(View(c))
                    Next
                    flow.Size = flow.PreferredSize
                    Dim box As New GroupBox With {.Text = g.Caption, .Size = flow.Size + New Size(8, 22)}
                    box.Controls.Add(flow)
                    _ribbon.Controls.Add(box)
                Next
            Next
            _ribbon.ResumeLayout()
        End Sub

        Private Function View(c As ADXControlBase) As Control
            Dim v As Control
            If TypeOf c Is ADXRibbonEditBox Then
                Dim box = DirectCast(c, ADXRibbonEditBox)
                v = New TextBox With {.Text = box.Text, .Width = 160}
                AddHandler v.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Act(Sub() box.PerformChange(v.Text))
            ElseIf TypeOf c Is ADXRibbonButton Then
                Dim b = DirectCast(c, ADXRibbonButton)
                v = New Button With {.Text = b.Caption, .AutoSize = True, .BackColor = If(b.Pressed, SystemColors.ControlDark, SystemColors.Control)}
                AddHandler v.Click, Sub() Act(AddressOf b.PerformClick)
            ElseIf TypeOf c Is ADXRibbonDialogBoxLauncher Then
                Dim l = DirectCast(c, ADXRibbonDialogBoxLauncher)
                v = New Button With {.Text = "...", .Width = 28}
                AddHandler v.Click, Sub() Act(AddressOf l.PerformAction)
            Else
                v = New Label With {.Text = If(TypeOf c Is ADXRibbonSeparator, "|", c.Caption), .AutoSize = True}
            End If
            v.Enabled = c.Enabled
            Dim r = TryCast(c, ADXRibbonControl)
            If r IsNot Nothing Then _tip.SetToolTip(v, r.ScreenTip)
            Return v
        End Function

        ''' <summary>Command-bar controls as tool-strip items: buttons, popups as drop-downs, plain controls as separators.</summary>
        Private Sub BuildMenu(items As ToolStripItemCollection, controls As IEnumerable(Of ADXControlBase))
            items.Clear()
            For Each c In controls.Where(Function(x) x.Visible)
                If TypeOf c Is ADXCommandBarPopup Then
                    Dim popup As New ToolStripMenuItem(c.Caption)
                    BuildMenu(popup.DropDownItems, c.Controls)
                    items.Add(popup)
                ElseIf TypeOf c Is ADXCommandBarButton Then
                    Dim b = DirectCast(c, ADXCommandBarButton)
                    Dim item = items.Add(b.Caption)
                    item.Enabled = b.Enabled
                    AddHandler item.Click, Sub() Act(AddressOf b.PerformClick)
                Else
                    items.Add(New ToolStripSeparator)
                End If
            Next
        End Sub

        Private Sub CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim sheet = _host.Application.ActiveSheet
            If sheet Is Nothing Then Return
            Dim cell = sheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1)
            If _editing AndAlso _grid.CurrentCell IsNot Nothing AndAlso _grid.CurrentCell.RowIndex = e.RowIndex AndAlso _grid.CurrentCell.ColumnIndex = e.ColumnIndex Then
                e.Value = cell.Formula
                Return
            End If
            Dim v = cell.Value
            ' Values are shown raw and ignore the number format Excel would apply to the cell;
            ' only booleans become TRUE/FALSE and midnight dates become a short date.
            e.Value = If(TypeOf v Is Boolean, If(CBool(v), "TRUE", "FALSE"), If(TypeOf v Is Date AndAlso CDate(v).TimeOfDay = TimeSpan.Zero, CDate(v).ToShortDateString(), v))
        End Sub

        ''' <summary>Hyperlink cells blue, cells with a comment yellow.</summary>
        Private Sub CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            Dim cell = _host.Application.ActiveSheet?.Cells(e.RowIndex + 1, e.ColumnIndex + 1)
            If cell Is Nothing Then Return
            If cell.Hyperlinks.Count > 0 Then e.CellStyle.ForeColor = Color.Blue
            ' Excel marks a commented cell with a small red triangle in its corner instead of
            ' colouring its background.
            If cell.Comment IsNot Nothing Then e.CellStyle.BackColor = Color.LightYellow
        End Sub

        Private Sub GridSelectionChanged(sender As Object, e As EventArgs)
            If _syncing OrElse _grid.SelectedCells.Count = 0 Then Return
            Dim cells = _grid.SelectedCells.Cast(Of DataGridViewCell)()
            ' A selection of several separate blocks is reduced to one rectangle spanning them
            ' all, unlike Excel, whose selection keeps each area apart.
            Dim first = Address(cells.Min(Function(c) c.RowIndex), cells.Min(Function(c) c.ColumnIndex))
            Dim last = Address(cells.Max(Function(c) c.RowIndex), cells.Max(Function(c) c.ColumnIndex))
            Act(Sub() _host.SelectRange(If(first = last, first, first & ":" & last)))
        End Sub

        Private Sub GridDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            _grid.CancelEdit()
            _grid.EndEdit()
            Dim cancelled = False
            Act(Sub() cancelled = _host.DoubleClick(Address(e.RowIndex, e.ColumnIndex)))
            If Not cancelled Then _grid.BeginEdit(True)
        End Sub

        Private Function Address(row As Integer, col As Integer) As String
            Return Excel.Xl.ColumnName(col + 1) & (row + 1)
        End Function


        Private Class SheetItem
            Public ReadOnly Book As Excel.Workbook, Sheet As Excel.Worksheet

            Public Sub New(book As Excel.Workbook, sheet As Excel.Worksheet)
                Me.Book = book
                Me.Sheet = sheet
            End Sub

            Public Overrides Function ToString() As String
                Return Book.Name & " - " & Sheet.Name
            End Function
        End Class
    End Class

End Namespace
