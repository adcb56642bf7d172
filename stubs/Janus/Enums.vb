' Stand-in for Janus.Windows.GridEX (not served here): the enums the callers use.
Namespace Janus.Windows.GridEX

    Public Enum InheritableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum TriState
        Inherit = -1
        [False] = 0
        [True] = 1
    End Enum

    Public Enum ConditionOperator
        Equal
        NotEqual
        Contains
        NotContains
        BeginsWith
        EndsWith
        Between
        NotBetween
        [In]
        NotIn
        IsNull
        IsNotNull
        IsEmpty
        IsNotEmpty
        Greater
        GreaterOrEqual
        Less
        LessOrEqual
        GreaterThanOrEqualTo = GreaterOrEqual
    End Enum

    Public Enum LogicalOperator
        [And]
        [Or]
    End Enum

    Public Enum AggregateFunction
        None
        Sum
        Count
    End Enum

    Public Enum TextAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum RowType
        Record = 0
        GroupHeaderRow
        GroupFooterRow
        TotalRow
        GroupRow = GroupHeaderRow
    End Enum

    Public Enum FilterMode
        None
        Automatic
    End Enum

    Public Enum FilterEditType
        TextBox
        Combo
        AlwaysDropDown
    End Enum

    Public Enum FilterRowButtonStyle
        ConditionOperatorDropDown
        ConditionIncludeAll
    End Enum

    Public Enum EditType
        TextBox
        CheckBox
    End Enum

    Public Enum EditMode
        EditOn
        Never
    End Enum

    Public Enum GroupTotals
        Automatic
        ExpandedGroup
        ExpandedGroups
    End Enum

    Public Enum GroupMode
        [Default]
        Collapsible
    End Enum

    Public Enum CellLayoutMode
        ColumnLayout
        ColumnSetLayout
    End Enum

    Public Enum HierarchicalMode
        [Default]
        SelfReference
        ExpandRecords
    End Enum

    Public Enum ThemedArea
        None
        All
    End Enum

    Public Enum GroupRowVisualStyle
        [Default]
        Outlook2003
    End Enum

    Public Enum VisualStyle
        Standard
        Office2007
    End Enum

    Public Enum Office2007ColorScheme
        [Default]
        Custom
    End Enum

    Public Enum HideSelection
        [Default]
        Highlight
    End Enum

    Public Enum IncrementalSearchMode
        None
        OnKeyPress
    End Enum

    Public Enum InvalidValueAction
        [Default]
        Restore
    End Enum

    Public Enum SelectionMode
        SingleSelection
        MultipleSelection
    End Enum

    Public Enum NewRowPosition
        TopRow
        BottomRow
    End Enum

    Public Enum BorderStyle
        None
        Flat
        Sunken
    End Enum

    Public Enum FocusStyle
        None
        Solid
    End Enum

    Public Enum GridLines
        None
        Both
    End Enum

    Public Enum GridLineStyle
        Solid
        Dotted
    End Enum

    Public Enum View
        TableView
        CardView
    End Enum

    Public Enum EnterKeyBehavior
        None
        NextCell
    End Enum

    Public Enum TabKeyBehavior
        ControlNavigation
        ColumnNavigation
    End Enum

End Namespace
