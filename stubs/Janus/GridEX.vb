' Stand-in for Janus.Windows.GridEX (not served here): the GridEX control, a virtual-mode DataGridView showing a GridEXTable over a bound list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Xml.Linq

Namespace Janus.Windows.GridEX

    ''' <summary>
    ''' Grid rows are, in order: the filter row (FilterMode Automatic), the GetRow rows (group headers,
    ''' records, group footers) and the total row (TotalRow True). RowCount/GetRow cover the middle part.
    ''' </summary>
    Public Class GridEX
        Inherits DataGridView

        Private Shared ReadOnly ValueOrder As IComparer(Of Object) = Comparer(Of Object).Create(AddressOf Cond.Compare)
        Private _source As Object
        Private _list As IList
        Private _bindingList As IBindingList
        Private _props As PropertyDescriptorCollection
        Private _root As GridEXTable
        Private ReadOnly _rows As New List(Of GridEXRow)
        Private _total As GridEXRow
        Private ReadOnly _checked As New HashSet(Of Object)
        Private ReadOnly _toggled As New HashSet(Of String)
        Private _groupsExpanded As Boolean = True
        Private _sortColumn As GridEXColumn
        Private _sortDescending, _syncing, _rebuildPending, _columnsPending, _alternating As Boolean
        Private _filterMode As FilterMode
        Private _totalRow, _rowHeaders, _columnHeaders, _allowEdit, _hideColumnsWhenGrouped As InheritableBoolean
        Private _groupTotals As GroupTotals
        Private _editMode As EditMode
        Private _selectionMode As SelectionMode
        Private _borderStyle As BorderStyle = BorderStyle.Sunken
        Private _frozen As Integer
        Private _boldFont As Font

        Public Event RowDoubleClick As EventHandler(Of RowActionEventArgs)
        Public Event ColumnVisibleChanged As EventHandler(Of ColumnActionEventArgs)

        ''' <summary>
        ''' Unlike the Janus control, this grid is a DataGridView, so all of DataGridView's own
        ''' members can be reached on it as well.
        ''' </summary>
        Public Sub New()
            VirtualMode = True
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersVisible = False
            MultiSelect = False
            MyBase.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            EnableHeadersVisualStyles = False
            BackgroundColor = SystemColors.Window
            For Each s In {RowFormatStyle, AlternatingRowFormatStyle, RowWithErrorsFormatStyle, GroupRowFormatStyle, TableHeaderFormatStyle, TotalRowFormatStyle, GroupTotalRowFormatStyle, SelectedFormatStyle, HeaderFormatStyle, PreviewRowFormatStyle}
                s.Changed = AddressOf StyleChanged
            Next
        End Sub

#Region "Settings kept for the callers, without effect on this grid"
        Public Property Hierarchical As Boolean
        Public Property AllowAddNew As InheritableBoolean
        Public Property AllowDelete As InheritableBoolean
        Public Property AllowRemoveColumns As InheritableBoolean
        Public Property GroupMode As GroupMode
        Public Property RecordNavigator As Boolean
        Public Property ThemedAreas As ThemedArea
        Public Property VisualStyle As VisualStyle
        Public Property GroupRowVisualStyle As GroupRowVisualStyle
        Public Property Office2007ColorScheme As Office2007ColorScheme
        Public Property Office2007CustomColor As Color
        Public Property GridLines As GridLines
        Public Property GridLineStyle As GridLineStyle
        Public Property FocusStyle As FocusStyle
        Public Property HideSelection As HideSelection
        Public Property NewRowPosition As NewRowPosition
        Public Property EmptyRows As Boolean
        Public Property View As View
        Public Property EnterKeyBehavior As EnterKeyBehavior
        Public Property TabKeyBehavior As TabKeyBehavior
        Public Property AcceptsEscape As Boolean
        Public Property SearchColumn As GridEXColumn
        Public Property IncrementalSearchMode As IncrementalSearchMode
        Public Property ColumnAutoResize As Boolean
        Public Property ExpandableCards As Boolean
        Public Property CardBorders As Boolean
        Public Property CardHeaders As Boolean
        Public Property ShowEmptyFields As Boolean
        Public Property CardWidth As Integer
        Public Property CardSpacing As Integer
        Public Property GroupByBoxVisible As Boolean
        Public Property ExpandableGroups As InheritableBoolean
        Public Property GroupIndent As Integer
        Public ReadOnly Property FormatStyles As New Collection(Of GridEXFormatStyle)
        Public ReadOnly Property RowWithErrorsFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property TableHeaderFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property PreviewRowFormatStyle As New GridEXFormatStyle
#End Region

        Public ReadOnly Property RowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property AlternatingRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property GroupRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property TotalRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property GroupTotalRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property SelectedFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property HeaderFormatStyle As New GridEXFormatStyle

        Public ReadOnly Property RootTable As GridEXTable
            Get
                Return _root
            End Get
        End Property

        ''' <summary>A DataTable, DataView, BindingSource or list; a grid without a table takes its structure from it.</summary>
        Public Shadows Property DataSource As Object
            Get
                Return _source
            End Get
            Set(value As Object)
                If _bindingList IsNot Nothing Then RemoveHandler _bindingList.ListChanged, AddressOf SourceListChanged
                _source = value
                _list = If(value Is Nothing, Nothing, TryCast(ListBindingHelper.GetList(value), IList))
                _bindingList = TryCast(_list, IBindingList)
                If _bindingList IsNot Nothing Then AddHandler _bindingList.ListChanged, AddressOf SourceListChanged
                If _root Is Nothing Then RetrieveStructure() Else Refetch()
            End Set
        End Property

        Public Property TotalRow As InheritableBoolean
            Get
                Return _totalRow
            End Get
            Set(value As InheritableBoolean)
                _totalRow = value : RebuildRows()
            End Set
        End Property

        Public Property GroupTotals As GroupTotals
            Get
                Return _groupTotals
            End Get
            Set(value As GroupTotals)
                _groupTotals = value : RebuildRows()
            End Set
        End Property

        ''' <summary>Automatic shows a filter row under the headers; typed values filter by each column's FilterRowComparison.</summary>
        Public Property FilterMode As FilterMode
            Get
                Return _filterMode
            End Get
            Set(value As FilterMode)
                _filterMode = value
                If value = FilterMode.None AndAlso _root IsNot Nothing Then
                    For Each c In _root.Columns.Items
                        c.FilterValue = String.Empty
                    Next
                End If
                RebuildRows()
            End Set
        End Property

        Public Property RowHeaders As InheritableBoolean
            Get
                Return _rowHeaders
            End Get
            Set(value As InheritableBoolean)
                _rowHeaders = value : RowHeadersVisible = (value = InheritableBoolean.True)
            End Set
        End Property

        Public Property ColumnHeaders As InheritableBoolean
            Get
                Return _columnHeaders
            End Get
            Set(value As InheritableBoolean)
                _columnHeaders = value : ColumnHeadersVisible = (value <> InheritableBoolean.False)
            End Set
        End Property

        Public Property AllowEdit As InheritableBoolean
            Get
                Return _allowEdit
            End Get
            Set(value As InheritableBoolean)
                _allowEdit = value
            End Set
        End Property

        Public Shadows Property EditMode As EditMode
            Get
                Return _editMode
            End Get
            Set(value As EditMode)
                _editMode = value
            End Set
        End Property

        Public Shadows Property SelectionMode As SelectionMode
            Get
                Return _selectionMode
            End Get
            Set(value As SelectionMode)
                _selectionMode = value : MultiSelect = (value = SelectionMode.MultipleSelection)
            End Set
        End Property

        Public Shadows Property BorderStyle As BorderStyle
            Get
                Return _borderStyle
            End Get
            Set(value As BorderStyle)
                _borderStyle = value
                MyBase.BorderStyle = If(value = BorderStyle.None, System.Windows.Forms.BorderStyle.None, If(value = BorderStyle.Flat, System.Windows.Forms.BorderStyle.FixedSingle, System.Windows.Forms.BorderStyle.Fixed3D))
            End Set
        End Property

        Public Property HideColumnsWhenGrouped As InheritableBoolean
            Get
                Return _hideColumnsWhenGrouped
            End Get
            Set(value As InheritableBoolean)
                _hideColumnsWhenGrouped = value
                If _root IsNot Nothing Then _root.Columns.Items.ForEach(AddressOf SyncColumn)
            End Set
        End Property

        Public Property AlternatingColors As Boolean
            Get
                Return _alternating
            End Get
            Set(value As Boolean)
                _alternating = value : Invalidate()
            End Set
        End Property

        Public Property GridLineColor As Color
            Get
                Return GridColor
            End Get
            Set(value As Color)
                If Not value.IsEmpty Then GridColor = value
            End Set
        End Property

        ''' <summary>Number of columns, in display order, kept in view when scrolling sideways.</summary>
        Public Property FrozenColumns As Integer
            Get
                Return _frozen
            End Get
            Set(value As Integer)
                _frozen = Math.Max(0, value) : ApplyFrozen()
            End Set
        End Property

        Public Shadows ReadOnly Property RowCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Function GetRow(index As Integer) As GridEXRow
            Return _rows(index)
        End Function

        Public Shadows ReadOnly Property CurrentRow As GridEXRow
            Get
                Return RowAt(CurrentCellAddress.Y)
            End Get
        End Property

        ''' <summary>Index (for GetRow) of the current row; setting it moves the current row.</summary>
        Public Property Row As Integer
            Get
                Dim r = CurrentRow
                Return If(r Is Nothing OrElse r.RowType = RowType.TotalRow, -1, r.Index)
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso value < _rows.Count Then MoveTo(value + Offset, CurrentCellAddress.X)
            End Set
        End Property

        Public Property CurrentColumn As GridEXColumn
            Get
                Return ColAt(CurrentCellAddress.X)
            End Get
            Set(value As GridEXColumn)
                If _root Is Nothing OrElse value Is Nothing OrElse Not value.Visible OrElse MyBase.RowCount = 0 Then Return
                MoveTo(Math.Max(CurrentCellAddress.Y, 0), GridIndex(value))
            End Set
        End Property

        ''' <summary>New table with one column per property of the bound items, then the rows.</summary>
        Public Sub RetrieveStructure()
            _root = New GridEXTable(Me)
            _sortColumn = Nothing
            _props = If(_source Is Nothing, Nothing, ListBindingHelper.GetListItemProperties(_source))
            If _props IsNot Nothing Then
                For Each pd As PropertyDescriptor In _props
                    If GetType(IList).IsAssignableFrom(pd.PropertyType) AndAlso pd.PropertyType IsNot GetType(Byte()) Then Continue For
                    Dim c As New GridEXColumn(pd.Name) With {.Caption = pd.DisplayName, .DataTypeCode = Type.GetTypeCode(If(Nullable.GetUnderlyingType(pd.PropertyType), pd.PropertyType))}
                    _root.Columns.Insert(c)
                Next
            End If
            StyleChanged()
            Refetch()
        End Sub

        ''' <summary>Reads the bound list again, keeping the table.</summary>
        Public Sub Refetch()
            If _source IsNot Nothing Then _props = ListBindingHelper.GetListItemProperties(_source)
            If _root IsNot Nothing Then _root.Columns.Items.ForEach(AddressOf BindColumn)
            BuildColumns()
        End Sub

        Public Sub AutoSizeColumns()
            AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
        End Sub

        Public Sub ExpandGroups()
            _groupsExpanded = True : _toggled.Clear() : RebuildRows()
        End Sub

        Public Sub CollapseGroups()
            _groupsExpanded = False : _toggled.Clear() : RebuildRows()
        End Sub

        ''' <summary>Records are shown flat (no hierarchy is built), so there is nothing to expand.</summary>
        Public Sub ExpandRecords()
        End Sub

        Public Sub CollapseRecords()
        End Sub

        Public Sub RemoveFilters()
            If _root IsNot Nothing Then
                _root.Filter = Nothing
                For Each c In _root.Columns.Items
                    c.FilterValue = String.Empty
                Next
            End If
            RebuildRows()
        End Sub

        ''' <summary>Writes the table layout (columns, groups, totals, filter mode, frozen columns) as XML text.</summary>
        Public Sub SaveLayoutFile(stream As IO.Stream)
            ' Format styles, format conditions, the table filter, filter values and the sort are
            ' not written, so a save followed by a load loses them. A Janus layout also keeps the
            ' table's formatting.
            Dim x As New XElement("GridEXLayout", New XAttribute("TotalRow", _totalRow), New XAttribute("GroupTotals", _groupTotals),
                                  New XAttribute("FilterMode", _filterMode), New XAttribute("FrozenColumns", _frozen))
            If _root IsNot Nothing Then
                For Each c In _root.Columns.Items
                    x.Add(New XElement("Column", New XAttribute("Key", c.Key), New XAttribute("DataMember", c.DataMember), New XAttribute("Caption", c.Caption),
                        New XAttribute("Visible", c.Visible), New XAttribute("Position", c.Position), New XAttribute("Width", c.Width),
                        New XAttribute("FormatString", c.FormatString), New XAttribute("TotalFormatString", c.TotalFormatString),
                        New XAttribute("TextAlignment", c.TextAlignment), New XAttribute("AggregateFunction", c.AggregateFunction),
                        New XAttribute("EditType", c.EditType), New XAttribute("ActAsSelector", c.ActAsSelector), New XAttribute("DataTypeCode", c.DataTypeCode)))
                Next
                For Each g In _root.Groups
                    x.Add(New XElement("Group", New XAttribute("Column", g.Column.Key)))
                Next
            End If
            x.Save(stream)
        End Sub

        ''' <summary>Replaces the table with one read back from SaveLayoutFile, then shows the bound rows in it.</summary>
        Public Sub LoadLayoutFile(stream As IO.Stream)
            Dim x = XElement.Load(stream)
            Dim t As New GridEXTable(Me)
            Dim positions As New Dictionary(Of GridEXColumn, Integer)
            For Each e In x.Elements("Column")
                Dim c As New GridEXColumn(e.@Key) With {.DataMember = e.@DataMember, .Caption = e.@Caption, .Visible = Attr(Of Boolean)(e, "Visible"),
                    .Width = Attr(Of Integer)(e, "Width"), .FormatString = e.@FormatString, .TotalFormatString = e.@TotalFormatString,
                    .TextAlignment = Attr(Of TextAlignment)(e, "TextAlignment"), .AggregateFunction = Attr(Of AggregateFunction)(e, "AggregateFunction"),
                    .EditType = Attr(Of EditType)(e, "EditType"), .ActAsSelector = Attr(Of Boolean)(e, "ActAsSelector"), .DataTypeCode = Attr(Of TypeCode)(e, "DataTypeCode")}
                t.Columns.Insert(c)
                positions(c) = Attr(Of Integer)(e, "Position")
            Next
            t.Columns.Order.Sort(Function(a, b) positions(a).CompareTo(positions(b)))
            _root = t
            For Each e In x.Elements("Group")
                t.Groups.Add(New GridEXGroup(t.Columns(e.@Column)))
            Next
            _totalRow = Attr(Of InheritableBoolean)(x, "TotalRow")
            _groupTotals = Attr(Of GroupTotals)(x, "GroupTotals")
            _filterMode = Attr(Of FilterMode)(x, "FilterMode")
            _frozen = Attr(Of Integer)(x, "FrozenColumns")
            _sortColumn = Nothing
            StyleChanged()
            Refetch()
        End Sub

        Private Shared Function Attr(Of T)(e As XElement, name As String) As T
            Dim s = e.Attribute(name).Value
            If GetType(T).IsEnum Then Return DirectCast([Enum].Parse(GetType(T), s), T)
            Return DirectCast(Convert.ChangeType(s, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

#Region "Binding and rows"
        Private ReadOnly Property Offset As Integer
            Get
                Return If(_filterMode = FilterMode.Automatic, 1, 0)
            End Get
        End Property

        Private Function IsFilterRow(index As Integer) As Boolean
            Return index = 0 AndAlso Offset = 1
        End Function

        ''' <summary>The row shown at a grid index (Nothing for the filter row).</summary>
        Private Function RowAt(index As Integer) As GridEXRow
            Dim i = index - Offset
            If i < 0 Then Return Nothing
            If i < _rows.Count Then Return _rows(i)
            Return If(i = _rows.Count, _total, Nothing)
        End Function

        Friend Sub BindColumn(c As GridEXColumn)
            c.PD = _props?.Find(c.DataMember, True)
        End Sub

        Friend Function IsChecked(item As Object) As Boolean
            Return item IsNot Nothing AndAlso _checked.Contains(item)
        End Function

        Friend Function IsRowSelected(r As GridEXRow) As Boolean
            Dim i = r.Index + Offset
            Return i < MyBase.RowCount AndAlso (MyBase.Rows.GetRowState(i) And DataGridViewElementStates.Selected) <> 0
        End Function

        Friend Sub RaiseColumnVisibleChanged(c As GridEXColumn)
            RaiseEvent ColumnVisibleChanged(Me, New ColumnActionEventArgs(c))
        End Sub

        Private Sub SourceListChanged(sender As Object, e As ListChangedEventArgs)
            If e.ListChangedType = ListChangedType.ItemChanged Then
                Invalidate()
                Return
            End If
            _props = ListBindingHelper.GetListItemProperties(_source)
            If _root IsNot Nothing Then _root.Columns.Items.ForEach(AddressOf BindColumn)
            If _rebuildPending Then Return
            If IsHandleCreated Then
                _rebuildPending = True
                BeginInvoke(New Action(AddressOf RebuildRows))
            Else
                RebuildRows()
            End If
        End Sub

        ''' <summary>Filters, sorts and groups the bound items into rows, keeping the current record and column.</summary>
        Friend Sub RebuildRows()
            _rebuildPending = False
            Dim current = RowAt(CurrentCellAddress.Y)
            Dim wasFilterRow = IsFilterRow(CurrentCellAddress.Y) AndAlso MyBase.RowCount > 0
            Dim col = CurrentCellAddress.X
            _rows.Clear()
            _total = Nothing
            If _root IsNot Nothing AndAlso _list IsNot Nothing Then
                Dim items As New List(Of Object)
                For Each o In _list
                    If Accepts(o) Then items.Add(o)
                Next
                Dim sc = _sortColumn
                If sc IsNot Nothing Then items = If(_sortDescending, items.OrderByDescending(Function(o) sc.ValueOf(o), ValueOrder), items.OrderBy(Function(o) sc.ValueOf(o), ValueOrder)).ToList()
                AddRows(items, 0, String.Empty)
                If _totalRow = InheritableBoolean.True Then _total = New GridEXRow(Me, RowType.TotalRow, Nothing) With {.Records = items}
            End If
            For i = 0 To _rows.Count - 1
                _rows(i).Index = i
            Next
            If _total IsNot Nothing Then _total.Index = _rows.Count
            MyBase.Rows.Clear()
            Dim n = _rows.Count + Offset + If(_total Is Nothing, 0, 1)
            If n > 0 AndAlso MyBase.Columns.Count > 0 Then MyBase.RowCount = n
            If MyBase.RowCount > 0 Then
                Dim target = Offset
                If wasFilterRow Then
                    target = 0
                ElseIf current IsNot Nothing AndAlso current.DataRow IsNot Nothing Then
                    Dim same = _rows.FirstOrDefault(Function(r) r.DataRow Is current.DataRow)
                    If same IsNot Nothing Then target = same.Index + Offset
                End If
                If target < MyBase.RowCount Then MoveTo(target, Math.Max(col, 0))
            End If
            Invalidate()
        End Sub

        Private Function Accepts(item As Object) As Boolean
            If _root.Filter IsNot Nothing AndAlso Not _root.Filter.Matches(item) Then Return False
            If _filterMode = FilterMode.Automatic Then
                For Each c In _root.Columns.Items
                    If c.FilterValue.Length > 0 AndAlso Not Cond.Test(c.FilterRowComparison, c.ValueOf(item), c.FilterValue, Nothing) Then Return False
                Next
            End If
            Return True
        End Function

        Private Sub AddRows(items As List(Of Object), level As Integer, path As String)
            If level >= _root.Groups.Count Then
                For Each o In items
                    _rows.Add(New GridEXRow(Me, RowType.Record, o) With {.Level = level})
                Next
                Return
            End If
            Dim g = _root.Groups(level)
            For Each part In items.OrderBy(Function(o) g.Column.ValueOf(o), ValueOrder).GroupBy(Function(o) Cond.Format(g.Column.ValueOf(o), String.Empty))
                Dim list = part.ToList()
                Dim value = g.Column.ValueOf(list(0))
                Dim key = path & ChrW(1) & part.Key
                _rows.Add(New GridEXRow(Me, RowType.GroupHeaderRow, Nothing) With {.Group = g, .GroupValue = value, .GroupCaption = Cond.Format(value, g.Column.FormatString), .Records = list, .Level = level, .Path = key})
                If IsExpanded(key) Then
                    AddRows(list, level + 1, key)
                    If _groupTotals <> GroupTotals.Automatic Then _rows.Add(New GridEXRow(Me, RowType.GroupFooterRow, Nothing) With {.Group = g, .Records = list, .Level = level})
                End If
            Next
        End Sub

        Private Function IsExpanded(path As String) As Boolean
            Return _groupsExpanded Xor _toggled.Contains(path)
        End Function

        Private Sub MoveTo(rowIndex As Integer, colIndex As Integer)
            If colIndex < 0 OrElse colIndex >= MyBase.Columns.Count OrElse Not MyBase.Columns(colIndex).Visible Then
                Dim first = MyBase.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(d) d.Visible)
                If first Is Nothing Then Return
                colIndex = first.Index
            End If
            MyBase.CurrentCell = MyBase.Rows(rowIndex).Cells(colIndex)
        End Sub
#End Region

#Region "Columns"
        ''' <summary>One grid column per table column, in Position order; check-box columns where the column holds Booleans or checks.</summary>
        Friend Sub BuildColumns()
            _columnsPending = False
            MyBase.Rows.Clear()
            _syncing = True
            MyBase.Columns.Clear()
            If _root IsNot Nothing Then
                For Each c In _root.Columns.Order
                    Dim dc As DataGridViewColumn = If(c.IsCheckBox, New DataGridViewCheckBoxColumn(), New DataGridViewTextBoxColumn())
                    dc.Tag = c
                    dc.SortMode = DataGridViewColumnSortMode.Programmatic
                    MyBase.Columns.Add(dc)
                Next
            End If
            _syncing = False
            If _root IsNot Nothing Then _root.Columns.Items.ForEach(AddressOf SyncColumn)
            ApplyFrozen()
            RebuildRows()
        End Sub

        Friend Sub SyncColumn(c As GridEXColumn)
            If _syncing OrElse _root Is Nothing Then Return
            Dim i = GridIndex(c)
            If i < 0 Then Return
            Dim dc = MyBase.Columns(i)
            _syncing = True
            dc.HeaderText = c.Caption
            dc.Width = Math.Max(c.Width, 5)
            dc.DefaultCellStyle.Alignment = Align(c.TextAlignment, c.IsNumeric)
            dc.DefaultCellStyle.WrapMode = If(c.WordWrap, DataGridViewTriState.True, DataGridViewTriState.False)
            dc.HeaderCell.Style.Alignment = Align(c.HeaderAlignment, False)
            c.HeaderStyle.ApplyTo(dc.HeaderCell.Style)
            Dim grouped = _root.Groups.Any(Function(g) g.Column Is c)
            Dim hide = grouped AndAlso (c.HideWhenGrouped = InheritableBoolean.True OrElse (c.HideWhenGrouped = InheritableBoolean.Default AndAlso _hideColumnsWhenGrouped <> InheritableBoolean.False))
            If dc.Visible <> (c.Visible AndAlso Not hide) Then
                If Not c.Visible AndAlso CurrentCellAddress.X = i Then CurrentCell = Nothing
                dc.Visible = c.Visible AndAlso Not hide
            End If
            _syncing = False
            Invalidate()
        End Sub

        Private Shared Function Align(a As TextAlignment, numeric As Boolean) As DataGridViewContentAlignment
            Select Case a
                Case TextAlignment.Far : Return DataGridViewContentAlignment.MiddleRight
                Case TextAlignment.Center : Return DataGridViewContentAlignment.MiddleCenter
                Case TextAlignment.Near : Return DataGridViewContentAlignment.MiddleLeft
                Case Else : Return If(numeric, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleLeft)
            End Select
        End Function

        Private Function ColAt(index As Integer) As GridEXColumn
            If index < 0 OrElse index >= MyBase.Columns.Count Then Return Nothing
            Return TryCast(MyBase.Columns(index).Tag, GridEXColumn)
        End Function

        Private Function GridIndex(c As GridEXColumn) As Integer
            For i = 0 To MyBase.Columns.Count - 1
                If MyBase.Columns(i).Tag Is c Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Rebuilds the grid columns (once, after the current event) when the Position order changed.</summary>
        Friend Sub ApplyPositions()
            If _root Is Nothing OrElse MyBase.Columns.Cast(Of DataGridViewColumn)().Select(Function(d) d.Tag).SequenceEqual(_root.Columns.Order) Then Return
            If Not IsHandleCreated Then
                BuildColumns()
            ElseIf Not _columnsPending Then
                _columnsPending = True
                BeginInvoke(New Action(AddressOf BuildColumns))
            End If
        End Sub

        ''' <summary>Freezes the first FrozenColumns grid columns.</summary>
        Private Sub ApplyFrozen()
            For Each dc As DataGridViewColumn In MyBase.Columns
                dc.Frozen = False
            Next
            If _frozen > 0 AndAlso MyBase.Columns.Count > 0 Then MyBase.Columns(Math.Min(_frozen, MyBase.Columns.Count) - 1).Frozen = True
        End Sub

        Protected Overrides Sub OnColumnWidthChanged(e As DataGridViewColumnEventArgs)
            MyBase.OnColumnWidthChanged(e)
            If Not _syncing AndAlso TypeOf e.Column.Tag Is GridEXColumn Then DirectCast(e.Column.Tag, GridEXColumn).SetWidthFromGrid(e.Column.Width)
        End Sub

        Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnColumnHeaderMouseClick(e)
            Dim c = ColAt(e.ColumnIndex)
            If c Is Nothing OrElse e.Button <> MouseButtons.Left OrElse c.ActAsSelector Then Return
            ' The sort is kept only in this grid. The table gets no sort keys, SaveLayoutFile does
            ' not write the sort, and RetrieveStructure and LoadLayoutFile drop it. The Janus
            ' control keeps sorts in the table's SortKeys.
            _sortDescending = c Is _sortColumn AndAlso Not _sortDescending
            _sortColumn = c
            For Each dc As DataGridViewColumn In MyBase.Columns
                dc.HeaderCell.SortGlyphDirection = If(dc.Tag Is c, If(_sortDescending, SortOrder.Descending, SortOrder.Ascending), SortOrder.None)
            Next
            RebuildRows()
        End Sub
#End Region

#Region "Cells"
        Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
            Dim c = ColAt(e.ColumnIndex)
            If c IsNot Nothing Then
                If IsFilterRow(e.RowIndex) Then
                    e.Value = If(c.IsCheckBox, Nothing, c.FilterValue)
                Else
                    Dim r = RowAt(e.RowIndex)
                    If r IsNot Nothing AndAlso (r.RowType = RowType.Record OrElse Not c.IsCheckBox) Then e.Value = r.Cells(c).Value
                End If
            End If
            MyBase.OnCellValueNeeded(e)
        End Sub

        ''' <summary>Text and style of a cell: grid, table, alternating, column, format-condition and cell styles in turn.</summary>
        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            Dim c = ColAt(e.ColumnIndex)
            If c IsNot Nothing AndAlso e.RowIndex >= 0 Then
                Dim cs = e.CellStyle
                Dim r = RowAt(e.RowIndex)
                If IsFilterRow(e.RowIndex) Then
                    cs.BackColor = SystemColors.Info
                ElseIf r IsNot Nothing Then
                    Select Case r.RowType
                        Case RowType.Record
                            RowFormatStyle.ApplyTo(cs) : _root.RowFormatStyle.ApplyTo(cs)
                            If _alternating AndAlso r.Index Mod 2 = 1 Then
                                cs.BackColor = SystemColors.ControlLight
                                AlternatingRowFormatStyle.ApplyTo(cs)
                            End If
                            c.CellStyle.ApplyTo(cs)
                            For Each fc In _root.FormatConditions
                                If (fc.TargetColumn Is Nothing OrElse fc.TargetColumn Is c) AndAlso fc.Matches(r.DataRow) Then fc.FormatStyle.ApplyTo(cs)
                            Next
                            r.Cells(c).FormatStyle?.ApplyTo(cs)
                        Case RowType.GroupHeaderRow
                            cs.BackColor = SystemColors.Control
                            GroupRowFormatStyle.ApplyTo(cs) : _root.GroupRowFormatStyle.ApplyTo(cs) : c.GroupRowStyle.ApplyTo(cs)
                        Case Else
                            cs.BackColor = SystemColors.Control
                            cs.Font = BoldFont
                            If r.RowType = RowType.TotalRow Then
                                TotalRowFormatStyle.ApplyTo(cs) : _root.TotalRowFormatStyle.ApplyTo(cs)
                            Else
                                GroupTotalRowFormatStyle.ApplyTo(cs) : _root.GroupTotalRowFormatStyle.ApplyTo(cs)
                            End If
                    End Select
                    SelectedFormatStyle.ApplyTo(cs, True)
                    If Not c.IsCheckBox Then
                        e.Value = If(r.RowType = RowType.GroupHeaderRow, String.Empty, r.Cells(c).Text)
                        e.FormattingApplied = True
                    End If
                End If
            End If
            MyBase.OnCellFormatting(e)
        End Sub

        Private ReadOnly Property BoldFont As Font
            Get
                If _boldFont Is Nothing OrElse Not _boldFont.FontFamily.Equals(Font.FontFamily) OrElse _boldFont.Size <> Font.Size Then _boldFont = New Font(Font, FontStyle.Bold)
                Return _boldFont
            End Get
        End Property

        ''' <summary>Draws the group caption across the whole group header row.</summary>
        Protected Overrides Sub OnRowPostPaint(e As DataGridViewRowPostPaintEventArgs)
            MyBase.OnRowPostPaint(e)
            Dim r = RowAt(e.RowIndex)
            If r Is Nothing OrElse r.RowType <> RowType.GroupHeaderRow Then Return
            Dim x = e.RowBounds.Left + If(RowHeadersVisible, RowHeadersWidth, 0) + 4 + r.Level * 16
            ' Expansion is shown as "[-]" or "[+]" text in the caption, where the Janus control
            ' draws an expand button.
            Dim text = If(IsExpanded(r.Path), "[-] ", "[+] ") & r.Group.HeaderCaption & ": " & r.GroupCaption & " (" & r.Records.Count & ")"
            TextRenderer.DrawText(e.Graphics, text, BoldFont, New Rectangle(x, e.RowBounds.Top, Math.Max(0, e.RowBounds.Right - x), e.RowBounds.Height), ForeColor,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        End Sub

        ''' <summary>Check-box cells of group, total and filter rows are left empty.</summary>
        Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            Dim c = ColAt(e.ColumnIndex)
            If e.Handled OrElse e.RowIndex < 0 OrElse c Is Nothing OrElse Not c.IsCheckBox Then Return
            Dim r = RowAt(e.RowIndex)
            If r IsNot Nothing AndAlso r.RowType = RowType.Record Then Return
            e.PaintBackground(e.ClipBounds, False)
            e.Handled = True
        End Sub

        Private Function CanEdit(c As GridEXColumn) As Boolean
            Return _allowEdit <> InheritableBoolean.False AndAlso _editMode <> EditMode.Never AndAlso c.PD IsNot Nothing AndAlso Not c.PD.IsReadOnly
        End Function

        ''' <summary>Filter-row cells and, where editing is allowed, record cells can be edited; selector check boxes always.</summary>
        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            Dim c = ColAt(e.ColumnIndex)
            If c IsNot Nothing Then
                Dim r = RowAt(e.RowIndex)
                e.Cancel = If(IsFilterRow(e.RowIndex), c.IsCheckBox, r Is Nothing OrElse r.RowType <> RowType.Record OrElse Not (c.ActAsSelector OrElse CanEdit(c)))
            End If
            MyBase.OnCellBeginEdit(e)
        End Sub

        Protected Overrides Sub OnCurrentCellDirtyStateChanged(e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty AndAlso TypeOf CurrentCell Is DataGridViewCheckBoxCell Then CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>Takes an edited value: a filter value, a selector check or a new record value (a value that does not convert is dropped).</summary>
        Protected Overrides Sub OnCellValuePushed(e As DataGridViewCellValueEventArgs)
            MyBase.OnCellValuePushed(e)
            Dim c = ColAt(e.ColumnIndex)
            If c Is Nothing Then Return
            If IsFilterRow(e.RowIndex) Then
                c.FilterValue = If(e.Value Is Nothing, String.Empty, e.Value.ToString())
                If IsHandleCreated Then BeginInvoke(New Action(AddressOf RebuildRows)) Else RebuildRows()
                Return
            End If
            Dim r = RowAt(e.RowIndex)
            If r Is Nothing OrElse r.RowType <> RowType.Record Then Return
            If c.ActAsSelector Then
                If CBool(e.Value) Then _checked.Add(r.DataRow) Else _checked.Remove(r.DataRow)
            ElseIf CanEdit(c) Then
                Try
                    Dim v = e.Value
                    Dim t = If(Nullable.GetUnderlyingType(c.PD.PropertyType), c.PD.PropertyType)
                    If TypeOf v Is String AndAlso t IsNot GetType(String) Then
                        v = If(CStr(v).Length = 0, If(TypeOf r.DataRow Is DataRowView, DBNull.Value, Nothing), c.PD.Converter.ConvertFromString(Nothing, Globalization.CultureInfo.CurrentCulture, CStr(v)))
                    End If
                    c.PD.SetValue(r.DataRow, v)
                    TryCast(r.DataRow, IEditableObject)?.EndEdit()
                Catch ex As Exception
                End Try
            End If
        End Sub

        Protected Overrides Sub OnCellClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellClick(e)
            Dim r = If(e.RowIndex < 0, Nothing, RowAt(e.RowIndex))
            If r IsNot Nothing AndAlso r.RowType = RowType.GroupHeaderRow Then
                If Not _toggled.Remove(r.Path) Then _toggled.Add(r.Path)
                BeginInvoke(New Action(AddressOf RebuildRows))
            End If
        End Sub

        Protected Overrides Sub OnCellDoubleClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellDoubleClick(e)
            Dim r = If(e.RowIndex < 0, Nothing, RowAt(e.RowIndex))
            If r IsNot Nothing Then RaiseEvent RowDoubleClick(Me, New RowActionEventArgs(r))
        End Sub

        Friend Sub StyleChanged()
            HeaderFormatStyle.ApplyTo(ColumnHeadersDefaultCellStyle)
            _root?.HeaderFormatStyle.ApplyTo(ColumnHeadersDefaultCellStyle)
            Invalidate()
        End Sub
#End Region

    End Class

    ''' <summary>Lists the columns of a grid with a check for each visible one; checking shows, unchecking hides.</summary>
    Public Class GridEXFieldChooserControl
        Inherits CheckedListBox
        Private _grid As GridEX

        Public Sub New()
            CheckOnClick = True
            DisplayMember = "Caption"
        End Sub

        ''' <summary>
        ''' These are only stored. The list looks the same whatever they hold, unlike the Janus
        ''' control's Office 2007 theming.
        ''' </summary>
        Public Property Office2007ColorScheme As Office2007ColorScheme
        Public Property Office2007CustomColor As Color

        Public Property GridEX As GridEX
            Get
                Return _grid
            End Get
            Set(value As GridEX)
                _grid = value
                Items.Clear()
                If value?.RootTable Is Nothing Then Return
                For Each c In value.RootTable.Columns.Items.Where(Function(x) x.ShowInFieldChooser)
                    Items.Add(c, c.Visible)
                Next
            End Set
        End Property

        Protected Overrides Sub OnItemCheck(ice As ItemCheckEventArgs)
            MyBase.OnItemCheck(ice)
            Dim c = DirectCast(Items(ice.Index), GridEXColumn)
            If c.Visible = (ice.NewValue = CheckState.Checked) Then Return
            c.Visible = (ice.NewValue = CheckState.Checked)
            _grid?.RaiseColumnVisibleChanged(c)
        End Sub
    End Class

End Namespace
