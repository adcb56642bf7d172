' Stand-in for Janus.Windows.GridEX (not served here): table, columns, rows, cells, groups, styles, filter and format conditions.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Janus.Windows.GridEX

    ''' <summary>Style of a grid part; empty colours, empty font name, size 0 and Inherit mean "not set".</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public Class GridEXFormatStyle
        Friend Changed As Action
        Private Shared ReadOnly _fonts As New Dictionary(Of String, Font)
        Private _backColor, _foreColor As Color
        Private _font As Font
        Private _fontName As String = String.Empty
        Private _fontSize As Single
        Private _bold, _italic, _underline, _strikeout As TriState

        Public Sub New()
            _bold = TriState.Inherit : _italic = TriState.Inherit : _underline = TriState.Inherit : _strikeout = TriState.Inherit
        End Sub

        Public Property Key As String = String.Empty

        Public Property BackColor As Color
            Get
                Return _backColor
            End Get
            Set(value As Color)
                _backColor = value : Changed?.Invoke()
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _foreColor
            End Get
            Set(value As Color)
                _foreColor = value : Changed?.Invoke()
            End Set
        End Property

        Public Property Font As Font
            Get
                Return _font
            End Get
            Set(value As Font)
                _font = value : Changed?.Invoke()
            End Set
        End Property

        Public Property FontName As String
            Get
                Return _fontName
            End Get
            Set(value As String)
                _fontName = If(value, String.Empty) : Changed?.Invoke()
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return _fontSize
            End Get
            Set(value As Single)
                _fontSize = value : Changed?.Invoke()
            End Set
        End Property

        Public Property FontBold As TriState
            Get
                Return _bold
            End Get
            Set(value As TriState)
                _bold = value : Changed?.Invoke()
            End Set
        End Property

        Public Property FontItalic As TriState
            Get
                Return _italic
            End Get
            Set(value As TriState)
                _italic = value : Changed?.Invoke()
            End Set
        End Property

        Public Property FontUnderline As TriState
            Get
                Return _underline
            End Get
            Set(value As TriState)
                _underline = value : Changed?.Invoke()
            End Set
        End Property

        Public Property FontStrikeout As TriState
            Get
                Return _strikeout
            End Get
            Set(value As TriState)
                _strikeout = value : Changed?.Invoke()
            End Set
        End Property

        ''' <summary>Lays the set parts of this style over a cell style (only the colours, as selection colours, for a selection style).</summary>
        Friend Sub ApplyTo(cs As DataGridViewCellStyle, Optional selection As Boolean = False)
            If selection Then
                If Not _backColor.IsEmpty Then cs.SelectionBackColor = _backColor
                If Not _foreColor.IsEmpty Then cs.SelectionForeColor = _foreColor
                Return
            End If
            If Not _backColor.IsEmpty Then cs.BackColor = _backColor
            If Not _foreColor.IsEmpty Then cs.ForeColor = _foreColor
            If _font IsNot Nothing Then cs.Font = _font
            If _fontName.Length = 0 AndAlso _fontSize <= 0 AndAlso _bold = TriState.Inherit AndAlso _italic = TriState.Inherit AndAlso _underline = TriState.Inherit AndAlso _strikeout = TriState.Inherit Then Return
            Dim baseFont = If(cs.Font, Control.DefaultFont)
            Dim st = baseFont.Style
            st = Flag(st, FontStyle.Bold, _bold) : st = Flag(st, FontStyle.Italic, _italic)
            st = Flag(st, FontStyle.Underline, _underline) : st = Flag(st, FontStyle.Strikeout, _strikeout)
            Dim name = If(_fontName.Length > 0, _fontName, baseFont.Name)
            Dim size = If(_fontSize > 0, _fontSize, baseFont.Size)
            Dim k = name & "|" & size & "|" & CInt(st)
            SyncLock _fonts
                If Not _fonts.ContainsKey(k) Then _fonts(k) = New Font(name, size, st)
                cs.Font = _fonts(k)
            End SyncLock
        End Sub

        Private Shared Function Flag(st As FontStyle, f As FontStyle, v As TriState) As FontStyle
            If v = TriState.Inherit Then Return st
            Return If(v = TriState.True, st Or f, st And Not f)
        End Function
    End Class

    Public Class GridEXColumn
        Private _caption, _formatString, _totalFormatString As String
        Private _visible As Boolean = True
        Private _width As Integer = 100
        Private _textAlignment, _headerAlignment As TextAlignment
        Private _aggregate As AggregateFunction
        Private _editType As EditType
        Private _actAsSelector As Boolean
        Private _hideWhenGrouped As InheritableBoolean
        Friend Table_ As GridEXTable
        Friend DataMember As String
        Friend PD As PropertyDescriptor
        Friend FilterValue As String = String.Empty

        Friend Sub New(key As String)
            Me.Key = key
            DataMember = key
            _caption = key
            _formatString = String.Empty
            _totalFormatString = String.Empty
            For Each s In {CellStyle, HeaderStyle, GroupRowStyle}
                s.Changed = AddressOf Changed
            Next
        End Sub

        Private Sub Changed()
            GridEX?.SyncColumn(Me)
        End Sub

        Public Property Key As String
        Public Property Tag As Object
        Public Property FilterEditType As FilterEditType
        Public Property FilterRowButtonStyle As FilterRowButtonStyle
        Public Property FilterRowComparison As ConditionOperator = ConditionOperator.Contains
        Public Property ShowInFieldChooser As Boolean = True
        Public Property InvalidValueAction As InvalidValueAction
        Public Property WordWrap As Boolean
        Public Property MaxLines As Integer = 1
        Public Property ColSpan As Integer = -1
        Public Property RowSpan As Integer = -1
        Public Property ColumnSetRow As Integer
        Public Property DataTypeCode As TypeCode = TypeCode.Object
        Public ReadOnly Property CellStyle As New GridEXFormatStyle
        Public ReadOnly Property HeaderStyle As New GridEXFormatStyle
        Public ReadOnly Property GroupRowStyle As New GridEXFormatStyle

        Public ReadOnly Property Table As GridEXTable
            Get
                Return Table_
            End Get
        End Property

        Public ReadOnly Property GridEX As GridEX
            Get
                Return Table_?.GridEX
            End Get
        End Property

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value : Changed()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Changed()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value : Changed()
            End Set
        End Property

        Friend Sub SetWidthFromGrid(value As Integer)
            _width = value
        End Sub

        ''' <summary>Display order among all columns of the table (hidden ones included); setting it moves the column.</summary>
        Public Property Position As Integer
            Get
                If Table_ Is Nothing Then Return -1
                Return Table_.Columns.Order.IndexOf(Me)
            End Get
            Set(value As Integer)
                If Table_ Is Nothing Then Return
                Dim order = Table_.Columns.Order
                order.Remove(Me)
                order.Insert(Math.Max(0, Math.Min(value, order.Count)), Me)
                GridEX?.ApplyPositions()
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return _formatString
            End Get
            Set(value As String)
                _formatString = If(value, String.Empty) : Changed()
            End Set
        End Property

        Public Property TotalFormatString As String
            Get
                Return _totalFormatString
            End Get
            Set(value As String)
                _totalFormatString = If(value, String.Empty) : Changed()
            End Set
        End Property

        Public Property TextAlignment As TextAlignment
            Get
                Return _textAlignment
            End Get
            Set(value As TextAlignment)
                _textAlignment = value : Changed()
            End Set
        End Property

        Public Property HeaderAlignment As TextAlignment
            Get
                Return _headerAlignment
            End Get
            Set(value As TextAlignment)
                _headerAlignment = value : Changed()
            End Set
        End Property

        Public Property AggregateFunction As AggregateFunction
            Get
                Return _aggregate
            End Get
            Set(value As AggregateFunction)
                _aggregate = value : Changed()
            End Set
        End Property

        Public Property HideWhenGrouped As InheritableBoolean
            Get
                Return _hideWhenGrouped
            End Get
            Set(value As InheritableBoolean)
                _hideWhenGrouped = value : Changed()
            End Set
        End Property

        Public Property EditType As EditType
            Get
                Return _editType
            End Get
            Set(value As EditType)
                _editType = value : GridEX?.BuildColumns()
            End Set
        End Property

        ''' <summary>An unbound check-box column holding which records are checked.</summary>
        Public Property ActAsSelector As Boolean
            Get
                Return _actAsSelector
            End Get
            Set(value As Boolean)
                _actAsSelector = value : GridEX?.BuildColumns()
            End Set
        End Property

        Friend ReadOnly Property IsCheckBox As Boolean
            Get
                Return _editType = EditType.CheckBox OrElse _actAsSelector OrElse DataTypeCode = TypeCode.Boolean
            End Get
        End Property

        Friend ReadOnly Property IsNumeric As Boolean
            Get
                Return DataTypeCode >= TypeCode.SByte AndAlso DataTypeCode <= TypeCode.Decimal
            End Get
        End Property

        ''' <summary>This column's value for a data item.</summary>
        Friend Function ValueOf(item As Object) As Object
            If _actAsSelector Then Return GridEX IsNot Nothing AndAlso GridEX.IsChecked(item)
            If PD Is Nothing OrElse item Is Nothing Then Return Nothing
            Return PD.GetValue(item)
        End Function

        Friend Function Aggregate(items As List(Of Object)) As Object
            Select Case _aggregate
                Case AggregateFunction.Sum
                    Dim total As Decimal = 0
                    For Each o In items
                        Dim v = ValueOf(o)
                        If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Type.GetTypeCode(v.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType()) <= TypeCode.Decimal Then total += Convert.ToDecimal(v)
                    Next
                    Return total
                Case AggregateFunction.Count
                    Return items.Where(Function(o) Not Cond.IsNull(ValueOf(o))).Count()
            End Select
            Return Nothing
        End Function
    End Class

    Public Class GridEXColumnCollection
        Implements IEnumerable
        Private ReadOnly _table As GridEXTable
        Friend ReadOnly Items As New List(Of GridEXColumn)
        Friend ReadOnly Order As New List(Of GridEXColumn)

        Friend Sub New(table As GridEXTable)
            _table = table
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As GridEXColumn
            Get
                Return Items(index)
            End Get
        End Property

        ''' <summary>The column with this key (case-insensitive), or Nothing.</summary>
        Default Public ReadOnly Property Item(key As String) As GridEXColumn
            Get
                Return Items.FirstOrDefault(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Contains(key As String) As Boolean
            Return Item(key) IsNot Nothing
        End Function

        Public Function Add(key As String) As GridEXColumn
            Dim c As New GridEXColumn(key)
            Insert(c)
            _table.GridEX?.BindColumn(c)
            _table.GridEX?.BuildColumns()
            Return c
        End Function

        Friend Sub Insert(c As GridEXColumn)
            c.Table_ = _table
            Items.Add(c)
            Order.Add(c)
        End Sub

        Public Function GetColumnInPosition(position As Integer) As GridEXColumn
            If position < 0 OrElse position >= Order.Count Then Return Nothing
            Return Order(position)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class GridEXGroup
        Friend Table_ As GridEXTable

        Public Sub New(column As GridEXColumn)
            Me.Column = column
        End Sub

        Public ReadOnly Property Column As GridEXColumn

        Public ReadOnly Property Table As GridEXTable
            Get
                Return Table_
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(Table_ Is Nothing, -1, Table_.Groups.IndexOf(Me))
            End Get
        End Property

        Public ReadOnly Property HeaderCaption As String
            Get
                Return Column.Caption
            End Get
        End Property
    End Class

    Public Class GridEXGroupCollection
        Inherits Collection(Of GridEXGroup)
        Private ReadOnly _table As GridEXTable

        Friend Sub New(table As GridEXTable)
            _table = table
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridEXGroup)
            item.Table_ = _table
            MyBase.InsertItem(index, item)
            _table.GridEX?.BuildColumns()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            _table.GridEX?.BuildColumns()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _table.GridEX?.BuildColumns()
        End Sub
    End Class

    ''' <summary>Column sets; none are built here, so the table always uses the column layout.</summary>
    Public Class GridEXColumnSet
        Friend Sub New()
        End Sub
        Public ReadOnly Property Table As GridEXTable
        Public ReadOnly Property Visible As Boolean
        Public ReadOnly Property Position As Integer
        Public ReadOnly Property Caption As String
        Public ReadOnly Property HeaderAlignment As TextAlignment
        Public ReadOnly Property HeaderStyle As New GridEXFormatStyle
        Public ReadOnly Property ColumnCount As Integer
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As GridEXColumn
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class GridEXColumnSetCollection
        Inherits ReadOnlyCollection(Of GridEXColumnSet)
        Friend Sub New()
            MyBase.New(New List(Of GridEXColumnSet))
        End Sub
        Public Function GetColumnSetInPosition(position As Integer) As GridEXColumnSet
            Return Me.FirstOrDefault(Function(s) s.Position = position)
        End Function
    End Class

    Public Class GridEXFormatConditionCollection
        Inherits Collection(Of GridEXFormatCondition)
        Private ReadOnly _table As GridEXTable

        Friend Sub New(table As GridEXTable)
            _table = table
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridEXFormatCondition)
            MyBase.InsertItem(index, item)
            _table.GridEX?.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _table.GridEX?.Invalidate()
        End Sub
    End Class

    Public Class GridEXStoredFilterCollection
        Inherits Collection(Of GridEXStoredFilter)
        Default Public Overloads ReadOnly Property Item(key As String) As GridEXStoredFilter
            Get
                Return Me.FirstOrDefault(Function(f) f.Key = key)
            End Get
        End Property
    End Class

    Public Class SelfReferencingSettings
        Public Property ParentDataMember As String = String.Empty
        Public Property ChildDataMember As String = String.Empty
        Public Property TreatOrphanRowsAsRoot As Boolean
        Public Property AutoSizeColumnOnExpand As Boolean
    End Class

    Public Class GridEXTable
        Friend Filter As GridEXFilterCondition

        Friend Sub New(grid As GridEX)
            GridEX = grid
            Columns = New GridEXColumnCollection(Me)
            Groups = New GridEXGroupCollection(Me)
            FormatConditions = New GridEXFormatConditionCollection(Me)
            For Each s In {HeaderFormatStyle, RowFormatStyle, PreviewRowFormatStyle, GroupRowFormatStyle, GroupTotalRowFormatStyle, TotalRowFormatStyle}
                s.Changed = AddressOf grid.StyleChanged
            Next
        End Sub

        Public ReadOnly Property GridEX As GridEX
        Public Property Key As String = String.Empty
        Public Property Caption As String = String.Empty
        Public ReadOnly Property Columns As GridEXColumnCollection
        Public ReadOnly Property Groups As GridEXGroupCollection
        Public ReadOnly Property ColumnSets As New GridEXColumnSetCollection
        Public Property ColumnSetRowCount As Integer = 1
        Public ReadOnly Property FormatConditions As GridEXFormatConditionCollection
        Public ReadOnly Property StoredFilters As New GridEXStoredFilterCollection
        Public Property CellLayoutMode As CellLayoutMode
        Public Property HierarchicalMode As HierarchicalMode
        Public ReadOnly Property SelfReferencingSettings As New SelfReferencingSettings
        Public Property HeaderLines As Integer = 1
        Public Property RowHeight As Integer = -1
        Public ReadOnly Property HeaderFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property RowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property PreviewRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property GroupRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property GroupTotalRowFormatStyle As New GridEXFormatStyle
        Public ReadOnly Property TotalRowFormatStyle As New GridEXFormatStyle

        ''' <summary>Shows only the records the condition accepts (Nothing shows all).</summary>
        Public Sub ApplyFilter(condition As GridEXFilterCondition)
            Filter = condition
            GridEX.RebuildRows()
        End Sub
    End Class

    Public Class GridEXRow
        Private _cells As GridEXCellCollection
        Friend Index As Integer
        Friend Level As Integer
        Friend Records As List(Of Object)
        Friend Path As String

        Friend Sub New(grid As GridEX, type As RowType, item As Object)
            GridEX = grid
            RowType = type
            DataRow = item
        End Sub

        Public ReadOnly Property GridEX As GridEX
        Public ReadOnly Property RowType As RowType
        ''' <summary>The bound item (DataRowView for a table) of a record row.</summary>
        Public ReadOnly Property DataRow As Object
        Public Property Group As GridEXGroup
        Public Property GroupValue As Object
        Public Property GroupCaption As String = String.Empty
        Public ReadOnly Property PreviewRowVisible As Boolean
        Public ReadOnly Property PreviewRowText As String = String.Empty

        Public ReadOnly Property Table As GridEXTable
            Get
                ' Always the root table in this stub, whereas in Janus a row of a child table in a
                ' hierarchical grid reports that child table.
                Return GridEX.RootTable
            End Get
        End Property

        Public ReadOnly Property Cells As GridEXCellCollection
            Get
                If _cells Is Nothing Then _cells = New GridEXCellCollection(Me)
                Return _cells
            End Get
        End Property

        Public ReadOnly Property Selected As Boolean
            Get
                Return GridEX.IsRowSelected(Me)
            End Get
        End Property
    End Class

    Public Class GridEXCellCollection
        Implements IEnumerable
        Private ReadOnly _row As GridEXRow
        Private _cells As GridEXCell()

        Friend Sub New(row As GridEXRow)
            _row = row
        End Sub

        Private Function All() As GridEXCell()
            Dim cols = _row.Table.Columns
            If _cells Is Nothing OrElse _cells.Length <> cols.Count Then
                _cells = Enumerable.Range(0, cols.Count).Select(Function(i) New GridEXCell(_row, cols(i))).ToArray()
            End If
            Return _cells
        End Function

        Default Public ReadOnly Property Item(index As Integer) As GridEXCell
            Get
                Return All()(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(key As String) As GridEXCell
            Get
                Return Item(_row.Table.Columns(key))
            End Get
        End Property

        Default Public ReadOnly Property Item(column As GridEXColumn) As GridEXCell
            Get
                If column Is Nothing Then Return Nothing
                Return All().FirstOrDefault(Function(c) c.Column Is column)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class GridEXCell
        Friend Sub New(row As GridEXRow, column As GridEXColumn)
            Me.Row = row
            Me.Column = column
        End Sub

        Public ReadOnly Property Row As GridEXRow
        Public ReadOnly Property Column As GridEXColumn
        Public Property FormatStyle As GridEXFormatStyle

        ''' <summary>The record's value; the group value on a group header; the aggregate on total and group footer rows.</summary>
        Public ReadOnly Property Value As Object
            Get
                Select Case Row.RowType
                    Case RowType.Record
                        Return Column.ValueOf(Row.DataRow)
                    Case RowType.GroupHeaderRow
                        Return If(Column Is Row.Group.Column, Row.GroupValue, Nothing)
                    Case Else
                        Return Column.Aggregate(Row.Records)
                End Select
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Dim fmt = Column.FormatString
                If (Row.RowType = RowType.TotalRow OrElse Row.RowType = RowType.GroupFooterRow) AndAlso Column.TotalFormatString.Length > 0 Then fmt = Column.TotalFormatString
                Return Cond.Format(Value, fmt)
            End Get
        End Property
    End Class

    Public Class GridEXFilterCondition
        Private ReadOnly _more As New List(Of KeyValuePair(Of LogicalOperator, GridEXFilterCondition))

        Public Sub New()
        End Sub

        Public Sub New(column As GridEXColumn, conditionOperator As ConditionOperator, value1 As Object)
            Me.Column = column
            Me.ConditionOperator = conditionOperator
            Me.Value1 = value1
        End Sub

        Public Property Column As GridEXColumn
        Public Property ConditionOperator As ConditionOperator
        Public Property Value1 As Object
        Public Property Key As String = String.Empty
        Public Property Description As String = String.Empty

        ''' <summary>Joins a condition; conditions are combined left to right.</summary>
        Public Sub AddCondition(logicalOperator As LogicalOperator, condition As GridEXFilterCondition)
            _more.Add(New KeyValuePair(Of LogicalOperator, GridEXFilterCondition)(logicalOperator, condition))
        End Sub

        Friend Function Matches(item As Object) As Boolean
            Dim r = Column Is Nothing OrElse Cond.Test(ConditionOperator, Column.ValueOf(item), Value1, Nothing)
            For Each p In _more
                r = If(p.Key = LogicalOperator.And, r AndAlso p.Value.Matches(item), r OrElse p.Value.Matches(item))
            Next
            Return r
        End Function
    End Class

    Public Class GridEXFormatCondition
        Public Sub New()
        End Sub

        Public Sub New(column As GridEXColumn, conditionOperator As ConditionOperator, value1 As Object)
            Me.Column = column
            Me.ConditionOperator = conditionOperator
            Me.Value1 = value1
        End Sub

        Public Property Column As GridEXColumn
        ''' <summary>The one column the style applies to; Nothing styles the whole row.</summary>
        Public Property TargetColumn As GridEXColumn
        Public Property ConditionOperator As ConditionOperator
        Public Property Value1 As Object
        Public Property Value2 As Object
        Public Property Key As String = String.Empty
        Public ReadOnly Property FormatStyle As New GridEXFormatStyle

        Friend Function Matches(item As Object) As Boolean
            Return Column IsNot Nothing AndAlso Cond.Test(ConditionOperator, Column.ValueOf(item), Value1, Value2)
        End Function
    End Class

    Public Class GridEXStoredFilter
        Public Property Key As String = String.Empty
        Public Property Tag As Object
        Public Property Description As String = String.Empty
        Public Property FilterCondition As GridEXFilterCondition
    End Class

    Public Class ColumnActionEventArgs
        Inherits EventArgs
        Public Sub New(column As GridEXColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As GridEXColumn
    End Class

    Public Class RowActionEventArgs
        Inherits EventArgs
        Public Sub New(row As GridEXRow)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As GridEXRow
    End Class

    Public Class RowLoadEventArgs
        Inherits EventArgs
        Public Sub New(row As GridEXRow)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As GridEXRow
    End Class

    ''' <summary>Value tests shared by filters, format conditions and the filter row.</summary>
    Friend Module Cond
        Function IsNull(v As Object) As Boolean
            Return v Is Nothing OrElse IsDBNull(v)
        End Function

        Function Format(v As Object, fmt As String) As String
            If IsNull(v) Then Return String.Empty
            If fmt.Length > 0 AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(fmt, Globalization.CultureInfo.CurrentCulture)
            Return v.ToString()
        End Function

        ''' <summary>Orders two values: nulls first, the second converted to the first's type where it can be, else as text.</summary>
        Function Compare(a As Object, b As Object) As Integer
            If IsNull(a) OrElse IsNull(b) Then Return If(IsNull(a), If(IsNull(b), 0, -1), 1)
            If a.GetType() IsNot b.GetType() AndAlso TypeOf b Is IConvertible AndAlso TypeOf a Is IConvertible Then
                Try
                    b = Convert.ChangeType(b, a.GetType(), Globalization.CultureInfo.CurrentCulture)
                Catch ex As Exception
                End Try
            End If
            If TypeOf a Is String Then Return String.Compare(CStr(a), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
            If a.GetType() Is b.GetType() AndAlso TypeOf a Is IComparable Then Return DirectCast(a, IComparable).CompareTo(b)
            Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Function Test(op As ConditionOperator, v As Object, v1 As Object, v2 As Object) As Boolean
            Dim s = If(IsNull(v), String.Empty, v.ToString())
            Dim t = If(IsNull(v1), String.Empty, v1.ToString())
            Select Case op
                Case ConditionOperator.IsNull : Return IsNull(v)
                Case ConditionOperator.IsNotNull : Return Not IsNull(v)
                Case ConditionOperator.IsEmpty : Return s.Length = 0
                Case ConditionOperator.IsNotEmpty : Return s.Length > 0
                Case ConditionOperator.Contains : Return s.IndexOf(t, StringComparison.CurrentCultureIgnoreCase) >= 0
                Case ConditionOperator.NotContains : Return s.IndexOf(t, StringComparison.CurrentCultureIgnoreCase) < 0
                Case ConditionOperator.BeginsWith : Return s.StartsWith(t, StringComparison.CurrentCultureIgnoreCase)
                Case ConditionOperator.EndsWith : Return s.EndsWith(t, StringComparison.CurrentCultureIgnoreCase)
                Case ConditionOperator.In, ConditionOperator.NotIn
                    Dim values As IEnumerable = If(TypeOf v1 Is String, t.Split(","c).Select(Function(x) x.Trim()), TryCast(v1, IEnumerable))
                    Dim found = values IsNot Nothing AndAlso values.Cast(Of Object)().Any(Function(x) Compare(v, x) = 0)
                    Return found = (op = ConditionOperator.In)
                Case ConditionOperator.Between : Return Compare(v, v1) >= 0 AndAlso Compare(v, v2) <= 0
                Case ConditionOperator.NotBetween : Return Not (Compare(v, v1) >= 0 AndAlso Compare(v, v2) <= 0)
            End Select
            Dim c = Compare(v, v1)
            Select Case op
                Case ConditionOperator.Equal : Return c = 0
                Case ConditionOperator.NotEqual : Return c <> 0
                Case ConditionOperator.Greater : Return c > 0
                Case ConditionOperator.GreaterOrEqual : Return c >= 0
                Case ConditionOperator.Less : Return c < 0
                Case Else : Return c <= 0
            End Select
        End Function
    End Module

End Namespace
