Imports Janus.Windows.GridEX
''' <summary>
''' Holds no state of its own. Every getter reads the wrapped grid and every setter writes to it at
''' once, so a property editor showing this object and the grid always agree. Changes made directly
''' on the grid show up here on the next read.
''' </summary>
Public Class GridProxy
    ''' <summary>
    ''' The only field. It is assigned once in the constructor and never reassigned anywhere in this
    ''' class, so every property below reads and writes the same grid for the proxy's whole life. No
    ''' value is cached here; each access goes through this reference to the live grid.
    ''' </summary>
    Private _gridEx1 As GridEX
    ''' <summary>
    ''' ByRef only matters during this call. The field keeps the grid reference passed in at
    ''' construction, so later assigning a different grid to the caller's variable does not retarget
    ''' the proxy.
    ''' </summary>
    Public Sub New(ByRef gridex1 As GridEX)
        ' There is no Nothing check. A proxy built on Nothing constructs without error but throws
        ' a NullReferenceException on the first property read or write.
        _gridEx1 = gridex1
    End Sub
    ''' <summary>
    ''' Category strings are the group names a property editor shows. Properties meant to appear
    ''' together must use exactly the same text, so "Behaviour" and "Behavior" would form two
    ''' separate groups. The Description text is the help line shown for the selected property.
    ''' </summary>
    <System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.Description("Filter Behaviour"), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(0), _
   System.ComponentModel.Browsable(True), _
   System.ComponentModel.Category("Themes")> _
    Public Property ThemedAreas() As ThemedArea
        Get
            ' Reads the grid's current value on every call and keeps no copy, so a theme change
            ' made on the grid from elsewhere shows here the next time the editor reads this
            ' property.
            Return _gridEx1.ThemedAreas
        End Get
        Set(ByVal value As ThemedArea)
            ' The enum value is handed to the grid unchanged. Any redraw, validation or rejection
            ' that follows comes from the grid's own setter, not from the proxy.
            _gridEx1.ThemedAreas = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same "Themes" category string as ThemedAreas and VisualStyle, so the editor lists
    ''' the three together. Changing the spelling here would split this entry into its own group.
    ''' </summary>
    <System.ComponentModel.Category("Themes"), _
    System.ComponentModel.Description("Group Row Visual Styles"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(0), _
     System.ComponentModel.Browsable(True)> _
    Public Property GroupRowVisualStyle() As GroupRowVisualStyle
        Get
            ' Passes through the grid's current group-row style with no translation between enum
            ' types; the proxy's property type is the grid's own enum.
            Return _gridEx1.GroupRowVisualStyle
        End Get
        Set(ByVal value As GroupRowVisualStyle)
            ' Written straight to the grid. Reading back immediately afterwards returns whatever
            ' the grid then reports, not a value remembered by the proxy.
            _gridEx1.GroupRowVisualStyle = value
        End Set
    End Property

    ''' <summary>
    ''' The third member of the "Themes" group. Like the other two, it exposes the grid's own enum
    ''' type, so the editor offers exactly the named values that the enum declares.
    ''' </summary>
    <System.ComponentModel.Category("Themes"), _
     System.ComponentModel.Description(" Visual Styles"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(0), _
     System.ComponentModel.Browsable(True)> _
    Public Property VisualStyle() As VisualStyle
        Get
            ' No default or fallback is supplied here. The result is always the grid's current
            ' visual style.
            Return _gridEx1.VisualStyle
        End Get
        Set(ByVal value As VisualStyle)
            ' Assigning a style goes directly to the grid, so the change takes effect on the grid
            ' as soon as the editor commits the value.
            _gridEx1.VisualStyle = value
        End Set
    End Property
    ''' <summary>
    ''' None of the format style properties has a setter, so a different style object can never be
    ''' assigned through the proxy. Only the object the grid returns from its getter is reachable.
    ''' </summary>
    <ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("Row Format Style"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property RowFormatStyle() As GridEXFormatStyle
        Get
            ' Returns whatever style object the grid currently holds. The proxy neither creates
            ' nor replaces it, so each read reflects the grid's present style object rather than
            ' one captured at construction.
            Return _gridEx1.RowFormatStyle
        End Get

    End Property
    ''' <summary>
    ''' Same pattern as RowFormatStyle: the getter only forwards the grid's alternating-row style,
    ''' and the proxy has no way to replace it.
    ''' </summary>
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("AlternatingRowFormatStyle Format Style"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
   Public ReadOnly Property AlternatingRowFormatStyle() As GridEXFormatStyle
        Get
            ' A fresh read from the grid on every call. If the grid swaps in a different style
            ' object, the next read returns the new one.
            Return _gridEx1.AlternatingRowFormatStyle
        End Get

    End Property
    ''' <summary>
    ''' Exposes the style the grid uses for rows flagged with errors. Being read-only here, it can
    ''' only be changed through members of the object the getter returns.
    ''' </summary>
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("RowWithErrorsFormatStyle Format Style"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property RowWithErrorsFormatStyle() As GridEXFormatStyle
        Get
            ' Forwarded directly from the grid, with no check for Nothing. If the grid returns
            ' Nothing, the editor receives Nothing.
            Return _gridEx1.RowWithErrorsFormatStyle
        End Get

    End Property
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("GroupRowFormatStyle Format Style"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property GroupRowFormatStyle() As GridEXFormatStyle
        Get
            ' Reads the grid's group-row style object. It is unrelated to the GroupRowVisualStyle
            ' enum property in the "Themes" group, which is a separate member of the grid.
            Return _gridEx1.GroupRowFormatStyle
        End Get

    End Property
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("GroupRowFormatStyle Format Style"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property TableHeaderFormatStyle() As GridEXFormatStyle
        Get
            ' The editor tells entries apart by property name, so this row stays separate from
            ' GroupRowFormatStyle even though both carry the same help text.
            Return _gridEx1.TableHeaderFormatStyle
        End Get

    End Property
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("TotalRowFormatStyle"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property TotalRowFormatStyle() As GridEXFormatStyle
        Get
            ' Forwards the grid's total-row style. It is reachable whether or not the TotalRow
            ' property below currently shows a total row.
            Return _gridEx1.TotalRowFormatStyle
        End Get

    End Property
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("SelectedFormatStyle"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property SelectedFormatStyle() As GridEXFormatStyle
        Get
            ' Returns the style the grid applies to selected rows or cells. Which of the two gets
            ' selected is set through SelectionMode in the "Behaviour" group.
            Return _gridEx1.SelectedFormatStyle
        End Get

    End Property
    <System.ComponentModel.Category("Format Styles"), _
     System.ComponentModel.Description("HeaderFormatStyle"), _
     System.ComponentModel.ReadOnly(False), _
     System.ComponentModel.DesignOnly(False), _
     System.ComponentModel.Bindable(False), _
     System.ComponentModel.DefaultValue(""), _
     System.ComponentModel.Browsable(True) _
    > _
    Public ReadOnly Property HeaderFormatStyle() As GridEXFormatStyle
        Get
            ' The last of the format-style getters. Like the others in this group, it has no Set
            ' block, so an assignment to it will not compile.
            Return _gridEx1.HeaderFormatStyle
        End Get

    End Property

    ''' <summary>
    ''' Setters from here on pass the value straight to the grid with no checks. Accepting or
    ''' rejecting a value is left to the grid; HeadersLine is the one exception.
    ''' </summary>
    <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Description("AlternatingColors"), _
        System.ComponentModel.ReadOnly(False), _
        System.ComponentModel.DesignOnly(False), _
        System.ComponentModel.Bindable(False), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Browsable(True) _
    > _
    Public Property AlternatingColors() As System.Boolean
        Get
            ' A plain Boolean read from the grid, with no conversion or caching in between.
            Return _gridEx1.AlternatingColors
        End Get
        Set(ByVal value As Boolean)
            ' Forwarded unchanged. Turning this on only asks the grid to alternate colors; the
            ' colors themselves come from the alternating-row format style above.
            _gridEx1.AlternatingColors = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Description("GridLineColor"), _
        System.ComponentModel.ReadOnly(False), _
        System.ComponentModel.DesignOnly(False), _
        System.ComponentModel.Bindable(False), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Browsable(True) _
    > _
    Public Property GridLineColor() As System.Drawing.Color
        Get
            ' Color is a structure, so the getter hands back a copy of the grid's value. Changing
            ' the grid line color means assigning a whole new Color through the setter.
            Return _gridEx1.GridLineColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Any Color value is passed on as is, including Color.Empty. The proxy does not
            ' substitute a default.
            _gridEx1.GridLineColor = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Description("Back-Ground Color"), _
        System.ComponentModel.ReadOnly(False), _
        System.ComponentModel.DesignOnly(False), _
        System.ComponentModel.Bindable(False), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Browsable(True) _
    > _
    Public Overloads Property BackColor() As System.Drawing.Color
        Get
            ' Same pass-through pattern as GridLineColor. The value read is a copy of the grid's
            ' current background color.
            Return _gridEx1.BackColor
        End Get
        Set(ByVal value As Drawing.Color)
            ' Written directly to the grid's BackColor, the grid's own member and not one
            ' belonging to the proxy.
            _gridEx1.BackColor = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Description("New Row Position"), _
        System.ComponentModel.ReadOnly(False), _
        System.ComponentModel.DesignOnly(False), _
        System.ComponentModel.Bindable(False), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Browsable(True) _
    > _
    Public Property NewRowPosition() As Janus.Windows.GridEX.NewRowPosition
        Get
            ' The grid's own NewRowPosition enum is used both as the property type and the value,
            ' so no mapping between enums is needed.
            Return _gridEx1.NewRowPosition
        End Get
        Set(ByVal value As Janus.Windows.GridEX.NewRowPosition)
            ' The position value goes straight to the grid. Whether a new row actually appears
            ' there is decided by the grid.
            _gridEx1.NewRowPosition = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
        System.ComponentModel.Description("Show Empty Rows"), _
        System.ComponentModel.ReadOnly(False), _
        System.ComponentModel.DesignOnly(False), _
        System.ComponentModel.Bindable(False), _
        System.ComponentModel.DefaultValue(""), _
        System.ComponentModel.Browsable(True) _
    > _
    Public Property EmptyRows() As Boolean
        Get
            ' Reads the grid's flag for filling the area below the last data row with empty rows.
            Return _gridEx1.EmptyRows
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean passed unchanged to the grid.
            _gridEx1.EmptyRows = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
   System.ComponentModel.Description("Selected item will be display when Grid has no focus ?"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
    > _
    Public Overloads Property HideSelection() As Janus.Windows.GridEX.HideSelection
        Get
            ' The property type is the grid's HideSelection enum rather than a Boolean, even
            ' though the help text asks a yes-or-no question. The editor therefore offers the
            ' enum's named values.
            Return _gridEx1.HideSelection
        End Get
        Set(ByVal value As Janus.Windows.GridEX.HideSelection)
            ' The enum value is written directly to the grid.
            _gridEx1.HideSelection = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("Grid Font"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
  > _
    Public Overloads Property Font() As System.Drawing.Font
        Get
            ' Returns whatever Font object the grid's getter returns. The proxy keeps no reference
            ' of its own between calls.
            Return _gridEx1.Font
        End Get
        Set(ByVal value As System.Drawing.Font)
            ' The Font passed in is handed to the grid as is. Nothing is not filtered out here, so
            ' how the grid treats Nothing is up to the grid.
            _gridEx1.Font = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("Show GridLines"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
  > _
    Public Overloads Property GridLines() As GridLines
        Get
            ' Reads which grid lines the grid draws. How they are drawn is a separate setting,
            ' GridLineStyle, further down.
            Return _gridEx1.GridLines
        End Get
        Set(ByVal value As GridLines)
            ' Forwarded unchanged to the grid.
            _gridEx1.GridLines = value
        End Set
    End Property
    ''' <summary>
    ''' The type is written in full with its Janus namespace, so the property uses the grid's own
    ''' BorderStyle enum even when another type named BorderStyle is in scope.
    ''' </summary>
    <System.ComponentModel.Category("Appearance"), _
System.ComponentModel.Description("Border Style"), _
System.ComponentModel.ReadOnly(False), _
System.ComponentModel.DesignOnly(False), _
System.ComponentModel.Bindable(False), _
System.ComponentModel.DefaultValue(""), _
System.ComponentModel.Browsable(True) _
> _
    Public Property BorderStyle() As Janus.Windows.GridEX.BorderStyle
        Get
            ' Returns the grid's current border style.
            Return _gridEx1.BorderStyle
        End Get
        Set(ByVal value As Janus.Windows.GridEX.BorderStyle)
            _gridEx1.BorderStyle = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("Focus Style"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
  > _
    Public Property FocusStyle() As FocusStyle
        Get
            ' Reads the grid's focus style. The Janus FocusStyle enum type is taken from the
            ' file's import.
            Return _gridEx1.FocusStyle
        End Get
        Set(ByVal value As FocusStyle)
            _gridEx1.FocusStyle = value
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"), _
   System.ComponentModel.Description("GridLines Style"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
 > _
    Public Property GridLineStyle() As GridLineStyle
        Get
            ' Reads the line style. It is kept separate from GridLines, which decides which lines
            ' are shown at all.
            Return _gridEx1.GridLineStyle
        End Get
        Set(ByVal value As GridLineStyle)
            _gridEx1.GridLineStyle = value
        End Set
    End Property
    ''' <summary>
    ''' The "Card View" and "Table View" categories below are grouped by the layout chosen here.
    ''' </summary>
    <System.ComponentModel.Category("Appearance"), _
   System.ComponentModel.Description("Table/Card/Single Card ?"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
 > _
    Public Property View() As Janus.Windows.GridEX.View
        Get
            ' Reflects the layout the grid currently uses, including a change made directly on the
            ' grid.
            Return _gridEx1.View
        End Get
        Set(ByVal value As Janus.Windows.GridEX.View)
            ' Setting View does not change which properties the editor lists. The "Card View" and
            ' "Table View" entries stay browsable whatever the layout, because their attributes
            ' are fixed when the code is compiled.
            _gridEx1.View = value
        End Set
    End Property
    ''' <summary>
    ''' The first member of the "Behaviour" group. Every property that should appear beside it must
    ''' use that exact category string.
    ''' </summary>
    <System.ComponentModel.Category("Behaviour"), _
   System.ComponentModel.Description("Filter Behaviour"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
 > _
    Public Property FilterMode() As FilterMode
        Get
            ' Reads the grid's filter mode on each access.
            Return _gridEx1.FilterMode
        End Get
        Set(ByVal value As FilterMode)
            ' Forwarded to the grid unchanged. Changing the mode does not clear or reapply any
            ' filter here; that is left to the grid.
            _gridEx1.FilterMode = value
        End Set
    End Property
    <System.ComponentModel.Category("Behaviour"), _
 System.ComponentModel.Description("Select a cell or a row ?"), _
 System.ComponentModel.ReadOnly(False), _
 System.ComponentModel.DesignOnly(False), _
 System.ComponentModel.Bindable(False), _
 System.ComponentModel.DefaultValue(""), _
 System.ComponentModel.Browsable(True) _
> _
    Public Property SelectionMode() As Janus.Windows.GridEX.SelectionMode
        Get
            ' Reads whether the grid selects single cells or whole rows, using the grid's own
            ' SelectionMode enum.
            Return _gridEx1.SelectionMode
        End Get
        Set(ByVal value As Janus.Windows.GridEX.SelectionMode)
            ' Written directly to the grid. This choice decides what the SelectedFormatStyle above
            ' is applied to.
            _gridEx1.SelectionMode = value
        End Set
    End Property
    <System.ComponentModel.Category("Behaviour"), _
System.ComponentModel.Description("Enter Behaviour"), _
System.ComponentModel.ReadOnly(False), _
System.ComponentModel.DesignOnly(False), _
System.ComponentModel.Bindable(False), _
System.ComponentModel.DefaultValue(""), _
System.ComponentModel.Browsable(True) _
> _
    Public Property EnterKeyBehavior() As EnterKeyBehavior
        Get
            ' Reads what the grid does when Enter is pressed.
            Return _gridEx1.EnterKeyBehavior
        End Get
        Set(ByVal value As EnterKeyBehavior)
            ' The enum value is passed through without any check.
            _gridEx1.EnterKeyBehavior = value
        End Set
    End Property
    <System.ComponentModel.Category("Behaviour"), _
System.ComponentModel.Description("Tab Key Behaviour"), _
System.ComponentModel.ReadOnly(False), _
System.ComponentModel.DesignOnly(False), _
System.ComponentModel.Bindable(False), _
System.ComponentModel.DefaultValue(""), _
System.ComponentModel.Browsable(True) _
> _
    Public Property TabKeyBehavior() As TabKeyBehavior
        Get
            ' Reads the grid's Tab key behavior, a setting kept separate from EnterKeyBehavior.
            Return _gridEx1.TabKeyBehavior
        End Get
        Set(ByVal value As TabKeyBehavior)
            ' Forwarded unchanged to the grid.
            _gridEx1.TabKeyBehavior = value
        End Set
    End Property
    <System.ComponentModel.Category("Behaviour"), _
    System.ComponentModel.Description("Group Column will be hidden ?"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property HideColumnsWhenGrouped() As InheritableBoolean
        Get
            ' The type is InheritableBoolean rather than Boolean, so the editor shows that enum's
            ' named values instead of a plain True/False choice.
            Return _gridEx1.HideColumnsWhenGrouped
        End Get
        Set(ByVal value As InheritableBoolean)
            ' Written directly to the grid. The proxy does not convert the value to or from a
            ' Boolean.
            _gridEx1.HideColumnsWhenGrouped = value
        End Set
    End Property
    <System.ComponentModel.Category("Behaviour"), _
    System.ComponentModel.Description("Show record navigator ?"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Overloads Property RecordNavigator() As Boolean
        Get
            ' Reads whether the grid shows its record navigator.
            Return _gridEx1.RecordNavigator
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean passed straight to the grid.
            _gridEx1.RecordNavigator = value
        End Set
    End Property
    <ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Expandable Cards"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property ExpandableCards() As Boolean
        Get
            ' Reads the grid's value whichever view is active.
            Return _gridEx1.ExpandableCards
        End Get
        Set(ByVal value As Boolean)
            ' Written to the grid even while the grid is in table view. The proxy does not check
            ' that a card layout is in use.
            _gridEx1.ExpandableCards = value
        End Set
    End Property
    <System.ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Border"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property CardBorders() As Boolean
        Get
            ' Reads the card border flag from the grid.
            Return _gridEx1.CardBorders
        End Get
        Set(ByVal value As Boolean)
            ' Forwarded unchanged to the grid.
            _gridEx1.CardBorders = value
        End Set
    End Property
    <System.ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Header"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property CardHeaders() As Boolean
        Get
            ' Reads whether cards show a header.
            Return _gridEx1.CardHeaders
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean written directly to the grid.
            _gridEx1.CardHeaders = value
        End Set
    End Property
    <System.ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Emty Fields ?"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property ShowEmptyFields() As Boolean
        Get
            ' Reads whether cards list fields that have no value.
            Return _gridEx1.ShowEmptyFields
        End Get
        Set(ByVal value As Boolean)
            ' Passed straight to the grid.
            _gridEx1.ShowEmptyFields = value
        End Set
    End Property
    ''' <summary>
    ''' The width is passed through as given, with no lower or upper limit applied by the proxy.
    ''' </summary>
    <System.ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Header"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property CardWidth() As Int32
        Get
            ' Reads the value back from the grid rather than returning the last value written, so
            ' any adjustment the grid makes is what the editor shows.
            Return _gridEx1.CardWidth
        End Get
        Set(ByVal value As Int32)
            _gridEx1.CardWidth = value
        End Set
    End Property
    ''' <summary>
    ''' Spacing is passed through unchanged; zero and negative values reach the grid as they are.
    ''' </summary>
    <System.ComponentModel.Category("Card View"), _
    System.ComponentModel.Description("Card Spacing"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property CardSpacing() As Int32
        Get
            ' Like CardWidth, this reads the grid's stored value, not the value that was last
            ' assigned.
            Return _gridEx1.CardSpacing
        End Get
        Set(ByVal value As Int32)
            _gridEx1.CardSpacing = value
        End Set
    End Property
    <System.ComponentModel.Category("Table View"), _
    System.ComponentModel.Description("ColumnAutoResize"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property ColumnAutoResize() As Boolean
        Get
            ' Reads whether the grid resizes its columns to fit the available width.
            Return _gridEx1.ColumnAutoResize
        End Get
        Set(ByVal value As Boolean)
            ' Forwarded to the grid. Turning this on can change the column widths that the grid
            ' reports afterwards.
            _gridEx1.ColumnAutoResize = value
        End Set
    End Property
    <System.ComponentModel.Category("Table View"), _
   System.ComponentModel.Description("GroupByBoxVisible"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
   > _
    Public Property GroupByBoxVisible() As Boolean
        Get
            ' Reads whether the group-by box is shown.
            Return _gridEx1.GroupByBoxVisible
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean written directly to the grid.
            _gridEx1.GroupByBoxVisible = value
        End Set
    End Property
    <System.ComponentModel.Category("Table View"), _
   System.ComponentModel.Description("ExpandableGroups"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
   > _
    Public Property ExpandableGroups() As InheritableBoolean
        Get
            ' An InheritableBoolean like HideColumnsWhenGrouped, passed through without
            ' conversion.
            Return _gridEx1.ExpandableGroups
        End Get
        Set(ByVal value As InheritableBoolean)
            ' Written to the grid unchanged.
            _gridEx1.ExpandableGroups = value
        End Set
    End Property
    <System.ComponentModel.Category("Table View"), _
    System.ComponentModel.Description("GroupMode"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
 > _
    Public Property GroupMode() As GroupMode
        Get
            ' Reads the grid's group mode. This setter's parameter is named val rather than value,
            ' which makes no difference to callers.
            Return _gridEx1.GroupMode
        End Get
        Set(ByVal val As GroupMode)
            ' The enum value goes straight to the grid.
            _gridEx1.GroupMode = val
        End Set
    End Property
    <System.ComponentModel.Category("Table View"), _
   System.ComponentModel.Description("GroupTotals"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
> _
    Public Overloads Property GroupTotals() As GroupTotals
        Get
            ' Reads the grid's GroupTotals setting, using the Janus enum of the same name.
            Return _gridEx1.GroupTotals
        End Get
        Set(ByVal val As GroupTotals)
            ' Forwarded unchanged to the grid.
            _gridEx1.GroupTotals = val
        End Set
    End Property
    ''' <summary>
    ''' No range is enforced on the indent, unlike HeadersLine, which caps its value.
    ''' </summary>
    <System.ComponentModel.Category("Table View"), _
    System.ComponentModel.Description("GroupIndent"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property GroupIndent() As Int32
        Get
            ' Reads the indent the grid currently holds.
            Return _gridEx1.GroupIndent
        End Get
        Set(ByVal value As Int32)
            ' Written as given. An indent that is negative or very large reaches the grid exactly
            ' as entered.
            _gridEx1.GroupIndent = value
        End Set
    End Property
    ''' <summary>
    ''' The name differs from the member it maps to, RootTable.HeaderLines. Keep that in mind when
    ''' searching for or renaming either side.
    ''' </summary>
    <System.ComponentModel.Category("Table View"), _
    System.ComponentModel.Description("HeadersLine"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property HeadersLine() As Int32
        Get
            ' This is the only property that goes through RootTable instead of the grid itself. It
            ' needs the grid's root table to be set; if RootTable is Nothing, both the getter and
            ' the setter throw a NullReferenceException.
            Return _gridEx1.RootTable.HeaderLines
        End Get
        Set(ByVal value As Int32)
            ' Values above 3 are cut to 3 before they reach the root table, so 5 becomes 3 while 2
            ' stays 2. Only the upper side is limited; zero and negative numbers pass through
            ' unchanged for the grid to handle. A read after setting 5 therefore returns 3, not
            ' the value written.
            _gridEx1.RootTable.HeaderLines = If(value > 3, 3, value)
        End Set
    End Property
    ''' <summary>
    ''' Back to a grid-level property. Unlike HeadersLine just above, this one does not depend on
    ''' the grid's RootTable being set.
    ''' </summary>
    <System.ComponentModel.Category("Table View"), _
    System.ComponentModel.Description("RowHeaders"), _
    System.ComponentModel.ReadOnly(False), _
    System.ComponentModel.DesignOnly(False), _
    System.ComponentModel.Bindable(False), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Browsable(True) _
    > _
    Public Property RowHeaders() As InheritableBoolean
        Get
            ' Reads the grid's row-header setting, of type InheritableBoolean.
            Return _gridEx1.RowHeaders
        End Get
        Set(ByVal val As InheritableBoolean)
            ' Forwarded unchanged to the grid.
            _gridEx1.RowHeaders = val
        End Set
    End Property
    ''' <summary>
    ''' The last property of the "Table View" group. It only controls whether the total row is
    ''' shown; its appearance comes from TotalRowFormatStyle.
    ''' </summary>
    <System.ComponentModel.Category("Table View"), _
   System.ComponentModel.Description("TotalRow"), _
   System.ComponentModel.ReadOnly(False), _
   System.ComponentModel.DesignOnly(False), _
   System.ComponentModel.Bindable(False), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Browsable(True) _
   > _
    Public Property TotalRow() As InheritableBoolean
        Get
            ' Reads the grid's total-row setting.
            Return _gridEx1.TotalRow
        End Get
        Set(ByVal val As InheritableBoolean)
            ' Written directly to the grid, like every other setter except HeadersLine.
            _gridEx1.TotalRow = val
        End Set
    End Property
End Class
