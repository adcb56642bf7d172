' Configures Janus GridEX grids: appearance taken from the current Krypton palette, column order
' and visibility, captions, number formats, filters, row format conditions and a parent/child
' self-referencing tree. Every routine acts on the grid passed in, and most return early when the
' grid or its RootTable is Nothing, so they can run before data is bound. DecorQDEXGrid and
' DecorateInfoGrid chain several of the smaller routines in a set order. Columns are found by key
' strings such as "Code", "Status", "Allocation", "Selector" and keys starting with "Parent", so a
' grid whose schema lacks a key silently skips that step. The routines share no state apart from
' the style-key constants.
Imports Janus.Windows.GridEX
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports System.Linq

Public Module GridExDecor

    ''' <summary>
    ''' Applies a column layout. Every column is hidden first, so any column not named in ColSet
    ''' stays hidden. Each listed column is then shown unless its _hide is set, and it is placed by
    ''' list order starting at position 1. Position 0 is left free, which is the slot AddSelector
    ''' gives the "Selector" column.
    ''' </summary>
    Public Sub ArrangeMyColumnsWithLayout(ByRef GridEx1 As Janus.Windows.GridEX.GridEX, ColSet As IEnumerable(Of GridExCol))
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return
        If GridEx1.RootTable.Columns Is Nothing Then Return

        Dim c As Janus.Windows.GridEX.GridEXColumn
        ' Hiding all columns up front is what makes ColSet act as a whitelist. Without this loop,
        ' unlisted columns would keep whatever visibility they already had.
        For Each c In GridEx1.RootTable.Columns
            c.Visible = False
        Next

        For icol As Integer = 0 To ColSet.Count - 1
            Try
                ' A name in ColSet that is not a column key throws here, and the empty Catch skips
                ' that entry. The remaining entries still get their positions.
                With GridEx1.RootTable.Columns(ColSet(icol)._Name)
                    .Visible = Not ColSet(icol)._hide
                    ' Example: for ColSet {Code, Description}, Code gets position 1 and
                    ' Description gets position 2.
                    .Position = icol + 1
                    ' Replacing the column Key means later lookups by the old _Name no longer find
                    ' this column. Any code that looks columns up by name must use the new key
                    ' after this runs.
                    If Not String.IsNullOrEmpty(ColSet(icol)._CaptionKey) Then .Key = ColSet(icol)._CaptionKey
                End With
            Catch ex As Exception

            End Try
        Next

    End Sub

    Private Const STR_Calendar As String = "Calendar"
    ''' <summary>
    ''' Key given to the SlateBlue format style that Add_Highlight_Styles registers in the grid's
    ''' FormatStyles.
    ''' </summary>
    Private Const STR_HighlightStyle As String = "Highlight"
    ''' <summary>
    ''' Key given to the format style that Add_Highlight_Styles builds from the palette's
    ''' disabled-button colours.
    ''' </summary>
    Private Const STR_Lock As String = "Lock"


    ''' <summary>
    ''' Filters the root table to rows whose "Code" is greater than or equal to StartFormValue.
    ''' Grids without a "Code" column are left unfiltered. Any failure is rethrown wrapped, so the
    ''' caller must handle it.
    ''' </summary>
    Public Sub Add_F5Filter(ByRef Gridex1 As Janus.Windows.GridEX.GridEX, StartFormValue As String)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return
        Try
            If Not Gridex1.RootTable.Columns.Contains("Code") Then Return
            Dim col As GridEXColumn = Gridex1.RootTable.Columns("Code")
            ' The comparison value is passed as the raw string, so the ordering depends on how the
            ' grid compares it with the column's data type.
            Dim condition1 As New GridEXFilterCondition(col, ConditionOperator.GreaterThanOrEqualTo, StartFormValue)
            Gridex1.RootTable.ApplyFilter(condition1)
        Catch ex As Exception
            Throw New Exception("Can not filter by Code", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the global Krypton palette mode onto GridEX visual settings. Office 2007 and Sparkle
    ''' modes, and Office 2010 modes, use the Office2007 style with a custom colour taken from the
    ''' palette. Office 2010 modes differ only in a fixed LightGray header. Every mode then gets
    ''' palette-based selection and group-total styles. Errors are logged, not thrown.
    ''' </summary>
    Public Sub SetKryptonThemes(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        Dim gm As ComponentFactory.Krypton.Toolkit.KryptonManager = Skin.KryptonManager1
        If GridEx1 Is Nothing Then Return
        GridEx1.AllowRemoveColumns = InheritableBoolean.True
        ' All colours below are read from this palette in the Normal state, except the selection
        ' back colour, which uses the CheckedPressed state.
        Dim palette As ComponentFactory.Krypton.Toolkit.IPalette = ComponentFactory.Krypton.Toolkit.KryptonManager.CurrentGlobalPalette

        Try
            With gm
                Select Case .GlobalPaletteMode
                    Case ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Blue, _
                    ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Silver, _
                    ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2007Black, _
                    ComponentFactory.Krypton.Toolkit.PaletteModeManager.SparkleBlue

                        GridEx1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
                        GridEx1.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Custom
                        ' The grid background colour becomes the Office2007 custom colour. Setting
                        ' Office2007ColorScheme to Custom just before is what makes this colour
                        ' take effect.
                        GridEx1.Office2007CustomColor = palette.GetBackColor2(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.HeaderFormatStyle.BackColor = palette.GetBackColor2(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.HeaderFormatStyle.ForeColor = palette.GetContentShortTextColor1(ComponentFactory.Krypton.Toolkit.PaletteContentStyle.GridHeaderColumnSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.GridLineColor = palette.GetBorderColor1(ComponentFactory.Krypton.Toolkit.PaletteBorderStyle.FormMain, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)

                    Case ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2010Blue, _
                    ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2010Silver, _
                    ComponentFactory.Krypton.Toolkit.PaletteModeManager.Office2010Black

                        GridEx1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
                        GridEx1.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Custom
                        GridEx1.Office2007CustomColor = palette.GetBackColor2(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.HeaderFormatStyle.BackColor = Color.LightGray
                        GridEx1.HeaderFormatStyle.ForeColor = palette.GetContentShortTextColor1(ComponentFactory.Krypton.Toolkit.PaletteContentStyle.GridHeaderColumnSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.GridLineColor = palette.GetBorderColor1(ComponentFactory.Krypton.Toolkit.PaletteBorderStyle.FormMain, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)

                    ' ProfessionalOffice2003 and ProfessionalSystem only change the visual style;
                    ' header and grid-line colours keep their previous values.
                    Case ComponentFactory.Krypton.Toolkit.PaletteModeManager.ProfessionalOffice2003
                        GridEx1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007

                    Case ComponentFactory.Krypton.Toolkit.PaletteModeManager.ProfessionalSystem
                        GridEx1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Standard
                    ' Any other palette mode keeps the grid's current visual style and only copies
                    ' header and grid-line colours.
                    Case Else
                        GridEx1.HeaderFormatStyle.BackColor = palette.GetBackColor2(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.HeaderFormatStyle.ForeColor = palette.GetContentShortTextColor1(ComponentFactory.Krypton.Toolkit.PaletteContentStyle.GridHeaderColumnSheet, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                        GridEx1.GridLineColor = palette.GetBorderColor1(ComponentFactory.Krypton.Toolkit.PaletteBorderStyle.FormMain, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                End Select

                ' Selection and group-total styling are applied after the Select Case, so they
                ' take effect for every palette mode.
                GridEx1.SelectedFormatStyle.BackColor = palette.GetBackColor2(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.ButtonStandalone, ComponentFactory.Krypton.Toolkit.PaletteState.CheckedPressed)
                GridEx1.SelectedFormatStyle.ForeColor = palette.GetContentShortTextColor1(ComponentFactory.Krypton.Toolkit.PaletteContentStyle.ButtonLowProfile, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)

                GridEx1.GroupTotalRowFormatStyle.BackColor = palette.GetBackColor1(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.ButtonCustom1, ComponentFactory.Krypton.Toolkit.PaletteState.Normal)
                GridEx1.GroupTotalRowFormatStyle.FontBold = TriState.True
            End With
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the baseline behaviour shared by the decorated grids: hierarchical, no add-new, totals
    ''' for expanded groups, collapsible Outlook-style groups and row headers. When
    ''' SettingsProvider.GridFont is set, the row font is also copied from it.
    ''' </summary>
    Public Sub SetGridGlobalProperties(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return

        With GridEx1
            .Hierarchical = True
            .AllowRemoveColumns = InheritableBoolean.True
            .AllowAddNew = InheritableBoolean.False
            .GroupTotals = Janus.Windows.GridEX.GroupTotals.ExpandedGroups
            .TotalRow = InheritableBoolean.True
            .RecordNavigator = True
            .ThemedAreas = ThemedArea.All
            .GroupRowVisualStyle = Janus.Windows.GridEX.GroupRowVisualStyle.Outlook2003
            .AlternatingColors = True
            .RowHeaders = InheritableBoolean.True
            .AcceptsEscape = True
            .GroupMode = GroupMode.Collapsible
            .HideColumnsWhenGrouped = InheritableBoolean.False
            .HideSelection = HideSelection.Highlight
            If SettingsProvider.GridFont IsNot Nothing Then
                .RowFormatStyle.FontName = SettingsProvider.GridFont.Name
                .RowFormatStyle.FontSize = SettingsProvider.GridFont.Size
                ' GridEX font flags are TriState, so each Boolean font property is mapped
                ' explicitly to True or False instead of being left to inherit.
                .RowFormatStyle.FontBold = If(SettingsProvider.GridFont.Bold, TriState.True, TriState.False)
                .RowFormatStyle.FontItalic = If(SettingsProvider.GridFont.Italic, TriState.True, TriState.False)
                .RowFormatStyle.FontUnderline = If(SettingsProvider.GridFont.Underline, TriState.True, TriState.False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Shows only rows whose "Allocation" contains none of "A", "P" or "C", because the three
    ''' NotContains tests are ANDed. Example: "AP" and "C" are filtered out, while "X" and an empty
    ''' value pass.
    ''' </summary>
    Public Sub Add_UnAllocatedFilter(ByRef Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return
        If Not Gridex1.RootTable.Columns.Contains("Allocation") Then Return
        Try
            Dim col As GridEXColumn = Gridex1.RootTable.Columns("Allocation")
            Dim condition As New GridEXFilterCondition(col, ConditionOperator.NotContains, "A")
            condition.AddCondition(LogicalOperator.And, New GridEXFilterCondition(col, ConditionOperator.NotContains, "P"))
            condition.AddCondition(LogicalOperator.And, New GridEXFilterCondition(col, ConditionOperator.NotContains, "C"))
            Gridex1.RootTable.ApplyFilter(condition)
        Catch ex As Exception
            Throw New Exception("Create un allocated filter problem", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows rows whose "Status" contains "85" or "05" as a substring, because the two tests are
    ''' ORed. A value such as "185" therefore also passes. Failures are rethrown wrapped.
    ''' </summary>
    Public Sub Add_FreeInventoryFilter(ByRef Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return
        If Not Gridex1.RootTable.Columns.Contains("Status") Then Return

        Try
            Dim col As GridEXColumn = Gridex1.RootTable.Columns("Status")
            Dim condition As New GridEXFilterCondition(col, ConditionOperator.Contains, "85")
            condition.AddCondition(LogicalOperator.Or, New GridEXFilterCondition(col, ConditionOperator.Contains, "05"))
            Gridex1.RootTable.ApplyFilter(condition)
        Catch ex As Exception
            Throw New Exception("Create un allocated filter problem", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Registers three named stored filters on the root table: one with an empty condition and two
    ''' on "Allocation". It only adds them to StoredFilters and applies none of them.
    ''' </summary>
    Public Sub Add_ViewlAllStoredFilters(ByRef Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return
        If Not Gridex1.RootTable.Columns.Contains("Allocation") Then Return

        Try
            Dim c As GridEXColumn = Gridex1.RootTable.Columns("Allocation")
            Dim storedFilter As New Janus.Windows.GridEX.GridEXStoredFilter
            With storedFilter
                .Key = "ViewAll"
                .Tag = "ViewAlls"
                .Description = "View All Items"
                ' A GridEXFilterCondition with no column or operator is used as the condition for
                ' the "ViewAll" entry.
                .FilterCondition = New GridEXFilterCondition
            End With
            Gridex1.RootTable.StoredFilters.Add(storedFilter)

            storedFilter = New GridEXStoredFilter
            With storedFilter
                .Key = "ViewUnAllocated"
                .Tag = "ViewUnAllocated"
                .Description = "View Unallocated Items"
                ' "ViewUnAllocated" and "ViewAllocated" apply NotIn and In to the same "A,P,C"
                ' value. This differs from Add_UnAllocatedFilter, which uses substring NotContains
                ' tests.
                .FilterCondition = New GridEXFilterCondition(c, ConditionOperator.NotIn, "A,P,C")
            End With
            Gridex1.RootTable.StoredFilters.Add(storedFilter)

            storedFilter = New GridEXStoredFilter
            With storedFilter
                .Key = "ViewAllocated"
                .Tag = "ViewAllocated"
                .Description = "View Allocated Items"
                .FilterCondition = New GridEXFilterCondition(c, ConditionOperator.In, "A,P,C")
            End With
            Gridex1.RootTable.StoredFilters.Add(storedFilter)
        Catch ex As Exception
            Throw New Exception("Create un allocated filter problem", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears every filter on the grid. If the grid still has a filter mode, it also resets each
    ''' column's filter-row editor to a combo with an operator drop-down defaulting to Contains,
    ''' matching what DecorateInfoGrid sets up.
    ''' </summary>
    Public Sub RemoveAllFilters(ByRef Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return
        Gridex1.RemoveFilters()
        ' With FilterMode None there is no filter row, so the per-column filter editor settings
        ' would have no effect.
        If Gridex1.FilterMode = Janus.Windows.GridEX.FilterMode.None Then Return
        If Gridex1.RootTable.Columns Is Nothing Then Return
        For Each col As Janus.Windows.GridEX.GridEXColumn In Gridex1.RootTable.Columns

            col.FilterEditType = Janus.Windows.GridEX.FilterEditType.Combo
            col.FilterRowButtonStyle = Janus.Windows.GridEX.FilterRowButtonStyle.ConditionOperatorDropDown
            col.FilterRowComparison = Janus.Windows.GridEX.ConditionOperator.Contains

        Next
    End Sub

    ''' <summary>
    ''' Moves the grid to its first row, but only when a current row exists, which means the grid
    ''' has rows. Failures are logged.
    ''' </summary>
    Public Sub SetFirstCurrentCell(ByRef Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing Then Return
        If Gridex1.RootTable Is Nothing Then Return

        If Gridex1.CurrentRow IsNot Nothing Then
            Try
                Gridex1.Row = 0
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Shows or hides one column by key. An empty key, or a key not in the root table, leaves the
    ''' grid unchanged.
    ''' </summary>
    Public Sub OnOffColumn(ByRef GridEx1 As Janus.Windows.GridEX.GridEX, colKey As String, onoff As Boolean)
        If String.IsNullOrEmpty(colKey) Then Return
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return
        If GridEx1.RootTable.Columns.Contains(colKey) Then
            GridEx1.RootTable.Columns(colKey).Visible = onoff
        End If
    End Sub

    ''' <summary>
    ''' Applies the full read-only decoration in order: baseline settings, no add/edit/delete,
    ''' captions, currency formats, then the Krypton theme. An exception in any step is logged and
    ''' the steps after it are skipped.
    ''' </summary>
    Public Sub DecorQDEXGrid(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        Try
            If GridEx1 Is Nothing Then Return
            SetGridGlobalProperties(GridEx1)
            ' AllowAddNew is already False after SetGridGlobalProperties. It is set again here
            ' together with edit and delete so the grid is fully read-only.
            GridEx1.AllowAddNew = InheritableBoolean.False
            GridEx1.AllowEdit = InheritableBoolean.False
            GridEx1.AllowDelete = InheritableBoolean.False

            DecorateColumnCaption(GridEx1)
            DecorateCurrencyColumnFormat(GridEx1)
            SetKryptonThemes(GridEx1)

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Ensures an unbound "Selector" column exists with ActAsSelector set. It is placed at position
    ''' 0, hidden and kept out of the field chooser, so users cannot show it themselves.
    ''' ShowSelectColumn makes it visible.
    ''' </summary>
    Public Sub AddSelector(GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return

        If Not GridEx1.RootTable.Columns.Contains("Selector") Then
            GridEx1.RootTable.Columns.Add("Selector")
            ' ActAsSelector is set only when the column is first created; the With block below
            ' runs on every call.
            GridEx1.RootTable.Columns("Selector").ActAsSelector = True
        End If

        With GridEx1.RootTable.Columns("Selector")
            .Position = 0
            .Visible = False
            .InvalidValueAction = Janus.Windows.GridEX.InvalidValueAction.Restore
            .ShowInFieldChooser = False
        End With
    End Sub

    ''' <summary>
    ''' Shows the "Selector" column as a 30-pixel check-box column and makes it the current column,
    ''' creating it through AddSelector first if needed. Add and delete are turned off while it is
    ''' shown. Any exception is discarded.
    ''' </summary>
    Public Sub ShowSelectColumn(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return
        If Not GridEx1.RootTable.Columns.Contains("Selector") Then
            AddSelector(GridEx1)
        End If

        Try
            With GridEx1
                .AllowAddNew = InheritableBoolean.False
                .AllowDelete = InheritableBoolean.False
                With .RootTable.Columns("Selector")
                    .Visible = True
                    .EditType = EditType.CheckBox
                    .Width = 30
                End With
                GridEx1.CurrentColumn = .RootTable.Columns("Selector")
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hides the "Selector" column without removing it, so a later ShowSelectColumn only has to
    ''' make it visible again.
    ''' </summary>
    Public Sub HideSelectColumn(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1 Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return
        If Not GridEx1.RootTable.Columns.Contains("Selector") Then Return
        Try
            With GridEx1
                With .RootTable.Columns("Selector")
                    .Visible = False
                End With
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets up a read-only lookup grid with a filter row and incremental search. It moves "Code",
    ''' "LookUp" and "Description" to the front, translates every caption and hides most other
    ''' columns. It then adds closed/suspended row styles and a self-referencing tree when a Parent*
    ''' column pairs with another column.
    ''' </summary>
    Public Sub DecorateInfoGrid(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1.RootTable Is Nothing Then Return
        If GridEx1.RootTable Is Nothing Then Return
        If GridEx1.RootTable.Columns.Count <= 0 Then Return
        With GridEx1
            .Hierarchical = True
            .RowHeaders = InheritableBoolean.True
            .FilterMode = FilterMode.Automatic

            .EditMode = Janus.Windows.GridEX.EditMode.Never
            .AllowAddNew = InheritableBoolean.False
            .AllowDelete = InheritableBoolean.False

            ' The search column is the first column in the collection, taken before the reordering
            ' below.
            .SearchColumn = GridEx1.RootTable.Columns(0)
            .IncrementalSearchMode = Janus.Windows.GridEX.IncrementalSearchMode.OnKeyPress
            .AllowRemoveColumns = InheritableBoolean.True

            'move distinct key columns to first
            Dim strCol As List(Of String) = (From col As Janus.Windows.GridEX.GridEXColumn In GridEx1.RootTable.Columns Select col.Key).ToList
            ' The reordering must run before the loop below, because the loop keeps columns
            ' visible when their position is 2 or less. Example: when "Code" is missing, whatever
            ' column sits at position 0 stays visible.
            If strCol.Contains("Code") Then GridEx1.RootTable.Columns("Code").Position = 0
            If strCol.Contains("LookUp") Then GridEx1.RootTable.Columns("LookUp").Position = 1
            If strCol.Contains("Description") Then GridEx1.RootTable.Columns("Description").Position = 2

            '++++++++++++++++++++++++++++++++++++++
            'Now decorate filter row for all columns
            For Each col As Janus.Windows.GridEX.GridEXColumn In GridEx1.RootTable.Columns


                ' Each column gets a combo filter cell with an operator drop-down that defaults to
                ' Contains.
                col.FilterEditType = Janus.Windows.GridEX.FilterEditType.Combo

                col.FilterRowButtonStyle = FilterRowButtonStyle.ConditionOperatorDropDown
                col.FilterRowComparison = ConditionOperator.Contains
                'Translate Header Caption
                col.Caption = SatResourceProxy.ResStr(col.Key)

                '+++++++++++++++++++++++++++++++++
                'Hide Some Columns Here
                '+++++++++++++++++++++++++++++++++
                If Not (col.Position <= 2 Or col.Key = "Status" Or col.Key = "Suspend" Or col.Key = "Category" Or col.Key = "DataAccessGroup" _
                    Or col.Key = "Telephone" Or col.Key = "Contact" Or col.Key = "Mode" _
                     Or col.Key = "NextNumber" Or col.Key = "UseDaily" Or col.Key = "DayLimit" _
                     Or col.Key = "FromAcct" Or col.Key = "ToAcct" Or col.Key = "AccntType") Then
                    ' A column survives only if it is in the first three positions or its key is
                    ' in the list above. Every other column is hidden, though users can still
                    ' restore it through the field chooser.
                    col.Visible = False
                End If
                '+++++++++++++++++++++++++++++++++
                'Done
                '+++++++++++++++++++++++++++++++++
            Next

            'Set display condition
            '++++++++++++++++++++++++++++++++++++++
            AddRowFormatCondition_ClosedItem(GridEx1)
            ' Hierarchical was set True at the top of this routine. ShowMeAsSelfReference returns
            ' without doing anything when it is False, so that order is required.
            ShowMeAsSelfReference(GridEx1)
            GridEx1.HideSelection = HideSelection.Highlight
        End With
    End Sub

    ''' <summary>
    ''' Sets each column caption. Keys that yield a code known to NDInfoList get that code's
    ''' description and, when show is True, are made visible. All other keys get the
    ''' SatResourceProxy.ResStr text for the column key. With show False, visibility is left
    ''' unchanged.
    ''' </summary>
    Public Sub DecorateColumnCaption(Gridex1 As Janus.Windows.GridEX.GridEX, Optional show As Boolean = True)
        If Gridex1.RootTable Is Nothing Then Return
        If Gridex1.RootTable.Columns.Count <= 0 Then Return
        'get info list
        Dim ndInfo As velvatix.BO.LA.NDInfoList = velvatix.BO.LA.NDInfoList.GetNDInfoList()
        Dim Code As String = String.Empty
        For Each col As GridEXColumn In Gridex1.RootTable.Columns
            Dim ColName As String = col.Key
            ' A leading "txt" is removed before the code pattern is applied. Example: a key
            ' txtAnalA1 becomes AnalA1, assuming PascalConv leaves it intact.
            ColName = spcExtensions.PascalConv(Regex.Replace(ColName, "^txt", String.Empty))
            ' The regex pulls a letter-plus-digit code following ANAL_, ANAL, Anal or AnalDesc at
            ' the end, or sitting after a slash or backslash. It also accepts a whole name
            ' starting with Nc or NC and ending in a digit. Example: AnalA1 gives A1 and Dept/B2/x
            ' gives B2. With no match, ToString gives an empty string and the plain resource
            ' caption is used.
            Code = Regex.Match(ColName, "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$").ToString
            If Not String.IsNullOrEmpty(Code) Then
                If velvatix.BO.LA.NDInfoList.ContainsCode(Code) Then
                    If show Then
                        col.Visible = True
                    End If
                    ' The visibility change above happens only for known codes, so unknown
                    ' analysis-like columns keep their current visibility.
                    col.Caption = velvatix.BO.LA.NDInfoList.GetDescription(Code)
                Else
                    col.Caption = SatResourceProxy.ResStr(col.Key)
                End If
            Else
                col.Caption = SatResourceProxy.ResStr(col.Key)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Formats columns whose FormatString is "c" as right-aligned sums. Keys matching
    ''' OTHER_AMT/OtherAmount use two fixed decimals, AMOUNT-style keys use the context's
    ''' DecimalPlaces, and the rest use DecimalPlaces_Business. HideWhenGrouped is cleared on every
    ''' column, not only on the currency ones.
    ''' </summary>
    Public Sub DecorateCurrencyColumnFormat(Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1.RootTable Is Nothing Then Return
        If Gridex1.RootTable.Columns.Count <= 0 Then Return
        ' This is a three-section .NET format: positive; negative; zero. The lone "#" section
        ' shows zero as an empty cell. {0} is filled with the optional-digit placeholders built
        ' below.
        Dim strFormatAmount As String = "#,##0.{0};-#,##0.{0};#"
        ' If FitRight pads the empty string to DecimalPlaces '#' characters, then 3 places gives
        ' #,##0.###. With that format, 1234.5 shows as 1,234.5 and 0 shows blank.
        Dim strFormatAmount1 As String = String.Format(strFormatAmount, StrUtilities.FitRight("", Context.velvatixContext.DecimalPlaces, "#"c))
        Dim strFormatBusAmount As String = String.Format(strFormatAmount, StrUtilities.FitRight("", Context.velvatixContext.DecimalPlaces_Business, "#"c))
        ' Fixed two decimals: 1234.5 shows as 1,234.50, -1234.5 shows as -1,234.50, and 0 shows
        ' blank.
        Dim strFormatAmount2 As String = "#,##0.00;-#,##0.00;#"
        For Each col As Janus.Windows.GridEX.GridEXColumn In Gridex1.RootTable.Columns
            col.HideWhenGrouped = Janus.Windows.GridEX.InheritableBoolean.False
            ' Only columns whose format is "c" are touched. In the checks below, the first pattern
            ' that matches wins, so a key matching both patterns gets strFormatAmount2.
            If col.FormatString = "c" Then
                If col.Key.MatchesRegExp("OTHER_AMT|OtherAmount", True) Then
                    col.FormatString = strFormatAmount2
                    col.TotalFormatString = strFormatAmount2
                ElseIf col.Key.MatchesRegExp("AMOUNT|BASE_AMOUNT|BaseAmount", True) Then
                    col.FormatString = strFormatAmount1
                    col.TotalFormatString = strFormatAmount1
                Else
                    col.FormatString = strFormatBusAmount
                    col.TotalFormatString = strFormatBusAmount
                End If

                col.TextAlignment = Janus.Windows.GridEX.TextAlignment.Far
                ' Setting the aggregate to Sum is what fills the total row and group totals for
                ' these columns, using TotalFormatString.
                col.AggregateFunction = AggregateFunction.Sum

            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the same three format choices and summing as DecorateCurrencyColumnFormat, with the
    ''' same first-match order. The difference is that it picks columns by a Double or Decimal data
    ''' type instead of by a "c" format string.
    ''' </summary>
    Public Sub DecorateDoubleColumnFormat(Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1.RootTable Is Nothing Then Return
        If Gridex1.RootTable.Columns.Count <= 0 Then Return
        Dim strFormatAmount As String = "#,##0.{0};-#,##0.{0};#"
        Dim strFormatAmount1 As String = String.Format(strFormatAmount, StrUtilities.FitRight("", Context.velvatixContext.DecimalPlaces, "#"c))
        Dim strFormatBusAmount As String = String.Format(strFormatAmount, StrUtilities.FitRight("", Context.velvatixContext.DecimalPlaces_Business, "#"c))
        Dim strFormatAmount2 As String = "#,##0.00;-#,##0.00;#"
        For Each col As Janus.Windows.GridEX.GridEXColumn In Gridex1.RootTable.Columns
            col.HideWhenGrouped = Janus.Windows.GridEX.InheritableBoolean.False
            If col.DataTypeCode = TypeCode.Double OrElse col.DataTypeCode = TypeCode.Decimal Then
                If col.Key.MatchesRegExp("OTHER_AMT|OtherAmount", True) Then
                    col.FormatString = strFormatAmount2
                    col.TotalFormatString = strFormatAmount2
                ElseIf col.Key.MatchesRegExp("AMOUNT|BASE_AMOUNT|BaseAmount", True) Then
                    col.FormatString = strFormatAmount1
                    col.TotalFormatString = strFormatAmount1
                Else
                    col.FormatString = strFormatBusAmount
                    col.TotalFormatString = strFormatBusAmount
                End If
                col.TextAlignment = Janus.Windows.GridEX.TextAlignment.Far
                col.AggregateFunction = AggregateFunction.Sum

            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets up a read-only preview grid that keeps column widths fixed, shows a record navigator
    ''' and total row, and takes focus. It then gives every column a combo filter cell and runs
    ''' DecorateColumnCaption, which can make known analysis-code columns visible.
    ''' </summary>
    Public Sub DecoratePreviewGrid(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        With GridEx1
            .AlternatingColors = True
            .ColumnAutoResize = False
            .Focus()

            .EditMode = Janus.Windows.GridEX.EditMode.Never
            .AllowAddNew = InheritableBoolean.False
            .AllowDelete = InheritableBoolean.False

            .RecordNavigator = True
            .TotalRow = InheritableBoolean.True
            For Each col As Janus.Windows.GridEX.GridEXColumn In .RootTable.Columns
                col.FilterEditType = Janus.Windows.GridEX.FilterEditType.Combo
            Next

            DecorateColumnCaption(GridEx1)

        End With
    End Sub

    ''' <summary>
    ''' RowLoad handler that rewrites root-table group captions as "value - description". It finds
    ''' an info list for the grouped column from its Tag or its key. Columns with no mapped info
    ''' list keep the default caption. Errors are logged.
    ''' </summary>
    Public Sub GridEX1_GroupHeaderDescription(ByRef GridEx1 As Janus.Windows.GridEX.GridEX, e As Janus.Windows.GridEX.RowLoadEventArgs)
        Try
            If Not e.Row.RowType = RowType.GroupRow Then Exit Sub
            If Not e.Row.Table.Equals(GridEx1.RootTable) Then Exit Sub
            Dim grpCode As String = e.Row.GroupValue.ToString
            Dim col As GridEXColumn = e.Row.Group.Column
            Dim fieldName As String = String.Empty
            Dim infoList As Object
            If col.Tag IsNot Nothing Then
                fieldName = col.Tag.ToString
                ' A non-null Tag is treated as the source code itself. Otherwise the column key is
                ' first mapped to a source code through GetSourceCodeByKey.
                infoList = velvatix.BO.LinkSources.DetectInfoListBySourceCode(fieldName)
            Else
                fieldName = col.Key
                infoList = velvatix.BO.LinkSources.DetectInfoListBySourceCode(velvatix.BO.LinkSources.GetSourceCodeByKey(fieldName))
            End If
            If infoList Is Nothing Then
                'fieldName is NOT mapped with InfoList
                Exit Sub
            End If

            ' Trailing spaces are trimmed before display. Example: a group value "AB  " is shown
            ' as AB.
            Dim grpVal As String = StrUtilities.Nz(grpCode, String.Empty).TrimEnd()
            ' An empty list means no descriptions exist, so blank values are captioned with the
            ' "Empty" resource and others with the "No Desc" resource.
            If TypeOf infoList Is IList AndAlso infoList.Count = 0 Then
                If String.IsNullOrEmpty(grpVal) Then
                    e.Row.GroupCaption = SatResourceProxy.ResStr("Empty")
                Else
                    e.Row.GroupCaption = String.Format("{0} - {1}", grpVal, SatResourceProxy.ResStr("No Desc"))
                End If


            Else
                If TypeOf infoList Is IList AndAlso infoList.Count > 0 Then
                    ' Only lists whose first item implements IInfo are searched in place. Other
                    ' lists, and non-list objects, fall through to the reflective GetDescription
                    ' call below.
                    If TypeOf (infoList(0)) Is velvatix.Helper.IInfo Then
                        Dim mRow As Boolean = False
                        For Each inf As velvatix.Helper.IInfo In DirectCast(infoList, IList)
                            ' Codes are compared exactly, with the group value's trailing spaces
                            ' removed. Example: with grpCode "AB " and an item whose Code is "AB"
                            ' and Description is "Sales", the caption becomes AB - Sales.
                            If inf.Code.Equals(grpCode.TrimEnd()) Then
                                e.Row.GroupCaption = String.Format("{0} - {1}", grpVal, inf.Description)
                                mRow = True
                                Exit For
                            End If
                        Next


                        If Not mRow Then
                            If String.IsNullOrEmpty(grpVal) Then
                                e.Row.GroupCaption = SatResourceProxy.ResStr("Empty")
                            Else
                                e.Row.GroupCaption = String.Format("{0} - {1}", grpVal, SatResourceProxy.ResStr("No Desc"))
                            End If
                        End If
                        ' Returns here so the reflective lookup below never overwrites a caption
                        ' set from the IInfo list.
                        Exit Sub
                    End If
                End If

                ' CallMethodIfImplemented invokes GetDescription on the info-list object with the
                ' trimmed value. DNz turns the result into an empty string when it is null, giving
                ' captions such as "AB - ".
                e.Row.GroupCaption = String.Format("{0} - {1}", grpVal, StrUtilities.DNz(velvatixMethodCaller.CallMethodIfImplemented(infoList, "GetDescription", New Object() {grpVal}), String.Empty))
            End If

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers two named format styles on the grid: "Highlight" (SlateBlue text) and "Lock" (the
    ''' palette's disabled standalone-button colours). Rows or cells can then refer to these styles
    ''' by key.
    ''' </summary>
    Public Sub Add_Highlight_Styles(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        Dim fore As Color = Drawing.Color.SlateBlue
        GridEx1.FormatStyles.Add(New Janus.Windows.GridEX.GridEXFormatStyle With {.ForeColor = fore, .Key = STR_HighlightStyle})

        Dim bcolor As Color = ComponentFactory.Krypton.Toolkit.KryptonManager.CurrentGlobalPalette.GetBackColor1(ComponentFactory.Krypton.Toolkit.PaletteBackStyle.ButtonStandalone, ComponentFactory.Krypton.Toolkit.PaletteState.Disabled)

        Dim forecolor As Color = ComponentFactory.Krypton.Toolkit.KryptonManager.CurrentGlobalPalette.GetContentShortTextColor1(ComponentFactory.Krypton.Toolkit.PaletteContentStyle.ButtonStandalone, ComponentFactory.Krypton.Toolkit.PaletteState.Disabled)

        GridEx1.FormatStyles.Add(New Janus.Windows.GridEX.GridEXFormatStyle With {.ForeColor = forecolor, .BackColor = bcolor, .Key = STR_Lock})
    End Sub

    ''' <summary>
    ''' Adds root-table format conditions: rows with Status equal to 1 are bold brown, and rows
    ''' whose Suspend contains "S" are bold light gray. Each condition is added only when its column
    ''' exists.
    ''' </summary>
    Private Sub AddRowFormatCondition_ClosedItem(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1.RootTable Is Nothing Then Return
        'Add format style for closed item
        If GridEx1.RootTable.Columns.Contains("Status") Then
            Dim Col As GridEXColumn = GridEx1.RootTable.Columns("Status")
            Dim condition As New Janus.Windows.GridEX.GridEXFormatCondition(Col, Janus.Windows.GridEX.ConditionOperator.Equal, 1)
            condition.FormatStyle.FontBold = TriState.True
            condition.FormatStyle.ForeColor = Color.Brown
            GridEx1.RootTable.FormatConditions.Add(condition)
        End If

        'Add format style for suspend item
        If GridEx1.RootTable.Columns.Contains("Suspend") Then
            Dim Col As GridEXColumn = GridEx1.RootTable.Columns("Suspend")
            Dim condition As New Janus.Windows.GridEX.GridEXFormatCondition(Col, Janus.Windows.GridEX.ConditionOperator.Contains, "S")
            condition.FormatStyle.FontBold = TriState.True
            condition.FormatStyle.ForeColor = Color.LightGray
            GridEx1.RootTable.FormatConditions.Add(condition)
        End If

    End Sub

    ''' <summary>
    ''' Adds "Allocation"-based row styles: values in A,P are italic gray and struck through, and
    ''' values containing "C" are red and struck through. Both conditions are added whenever the
    ''' column exists.
    ''' </summary>
    Public Sub AddRowFormat_Base_On_AllocationMarker(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1.RootTable Is Nothing Then Return
        'Add format style for allocated and cancelled items
        If GridEx1.RootTable.Columns.Contains("Allocation") Then
            Dim Col As GridEXColumn = GridEx1.RootTable.Columns("Allocation")

            Dim condition As New Janus.Windows.GridEX.GridEXFormatCondition(Col, Janus.Windows.GridEX.ConditionOperator.In, "A,P")
            condition.FormatStyle.FontItalic = TriState.True
            condition.FormatStyle.ForeColor = Color.Gray
            condition.FormatStyle.FontStrikeout = TriState.True
            GridEx1.RootTable.FormatConditions.Add(condition)

            Dim condCancel As New Janus.Windows.GridEX.GridEXFormatCondition(Col, Janus.Windows.GridEX.ConditionOperator.Contains, "C")
            condCancel.FormatStyle.ForeColor = Color.Red
            condCancel.FormatStyle.FontStrikeout = TriState.True
            GridEx1.RootTable.FormatConditions.Add(condCancel)

        End If

    End Sub

    ''' <summary>
    ''' Gives rows whose "IsInterfaced" equals True a WhiteSmoke background, when that column
    ''' exists.
    ''' </summary>
    Public Sub AddRowFormat_Base_On_Interfaced_Status(ByRef GridEx1 As Janus.Windows.GridEX.GridEX)
        If GridEx1.RootTable Is Nothing Then Return
        'Add format style for interfaced item
        If GridEx1.RootTable.Columns.Contains("IsInterfaced") Then
            Dim Col As GridEXColumn = GridEx1.RootTable.Columns("IsInterfaced")

            Dim condition As New Janus.Windows.GridEX.GridEXFormatCondition(Col, Janus.Windows.GridEX.ConditionOperator.Equal, True)
            condition.FormatStyle.BackColor = Color.WhiteSmoke
            GridEx1.RootTable.FormatConditions.Add(condition)

        End If

    End Sub

    ''' <summary>
    ''' Reports whether the root table can form a self-referencing tree. Only the first column whose
    ''' key starts with "Parent" (any case) is checked, and the result is True only when the same
    ''' key without that prefix is also a column. Example: ParentID with ID gives True, and
    ''' ParentCode without Code gives False.
    ''' </summary>
    Public Function HierarchyExists(Gridex1 As Janus.Windows.GridEX.GridEX) As Boolean
        If Gridex1 Is Nothing OrElse Gridex1.RootTable Is Nothing Then Return False
        Dim strCol As List(Of String) = (From col As Janus.Windows.GridEX.GridEXColumn In Gridex1.RootTable.Columns Select col.Key).ToList

        Dim parentCol = From colname In strCol _
                        Where (System.Text.RegularExpressions.Regex.IsMatch(colname, "^Parent", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) _
            Take 1

        If parentCol.Count <= 0 Then Return False

        Dim pCol As String = parentCol(0)
        Dim childCol As String = Regex.Replace(pCol, "^Parent", String.Empty, RegexOptions.IgnoreCase)

        Return strCol.Contains(childCol)

    End Function

    ''' <summary>
    ''' Turns the grid back into a flat list. It clears hierarchical mode and both self-referencing
    ''' data members, then refreshes. Errors are logged.
    ''' </summary>
    Public Sub FlattedMode(Gridex1 As Janus.Windows.GridEX.GridEX)
        Try
            If Gridex1 Is Nothing OrElse Gridex1.RootTable Is Nothing Then Return
            Gridex1.Hierarchical = False
            With Gridex1.RootTable
                .HierarchicalMode = Janus.Windows.GridEX.HierarchicalMode.Default
                .SelfReferencingSettings.ParentDataMember = ""
                .SelfReferencingSettings.ChildDataMember = ""
            End With
            Gridex1.Refresh()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns on the tree view. Hierarchical must be set before ShowMeAsSelfReference, which returns
    ''' early when it is False. All records are then expanded.
    ''' </summary>
    Public Sub HierarchyMode(Gridex1 As Janus.Windows.GridEX.GridEX)
        Try
            If Gridex1 Is Nothing OrElse Gridex1.RootTable Is Nothing Then Return
            Gridex1.Hierarchical = True
            ShowMeAsSelfReference(Gridex1)
            Gridex1.ExpandRecords()
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Configures self-reference from column names. It runs only on hierarchical grids that have a
    ''' Parent* column whose prefix-stripped name is also a column. Example: with columns ID and
    ''' ParentID, ParentDataMember becomes ID and ChildDataMember becomes ParentID.
    ''' </summary>
    Public Sub ShowMeAsSelfReference(Gridex1 As Janus.Windows.GridEX.GridEX)
        If Gridex1 Is Nothing OrElse Gridex1.RootTable Is Nothing Then Return

        If Not Gridex1.Hierarchical Then Return
        Dim childCol As String
        Dim strCol As List(Of String) = (From col As Janus.Windows.GridEX.GridEXColumn In Gridex1.RootTable.Columns Select col.Key).ToList

        Dim parentCol = From colname In strCol _
                        Where (System.Text.RegularExpressions.Regex.IsMatch(colname, "^Parent", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) _
            Take 1


        If parentCol.Count <= 0 Then Return
        ' Despite its name, childCol holds the Parent-prefixed key and becomes ChildDataMember.
        ' pCol holds the stripped key and becomes ParentDataMember.
        childCol = parentCol(0)
        Dim pCol As String = Regex.Replace(childCol, "^Parent", String.Empty, RegexOptions.IgnoreCase)

        If strCol.Contains(pCol) Then
            With Gridex1.RootTable
                .HierarchicalMode = Janus.Windows.GridEX.HierarchicalMode.SelfReference
                ' TreatOrphanRowsAsRoot lets rows whose parent value matches no row appear at the
                ' top level instead of disappearing from the tree.
                .SelfReferencingSettings.TreatOrphanRowsAsRoot = True
                .SelfReferencingSettings.ParentDataMember = pCol
                .SelfReferencingSettings.ChildDataMember = childCol
                .SelfReferencingSettings.AutoSizeColumnOnExpand = True
            End With
        End If
    End Sub

    ''' <summary>
    ''' Value type that describes one column in a layout passed to ArrangeMyColumnsWithLayout. Of
    ''' its fields, that routine reads only _Name, _hide and _CaptionKey.
    ''' </summary>
    Public Structure GridExCol
        Public _Name As String
        Public _ComboCode As String
        Public _FormatString As String

        Public _agregate As velvatix.BO.AggregateFunction
        Public _editable As Boolean
        ''' <summary>
        ''' None of the constructors set this field, nor _ColorBG, _Caption or _hide. They stay
        ''' Nothing, empty or False until assigned, which means ArrangeMyColumnsWithLayout leaves
        ''' the column key unchanged and the column visible.
        ''' </summary>
        Public _CaptionKey As String
        Public _ColorBG As Color
        Public _Caption As String
        Public _hide As Boolean

        ''' <summary>
        ''' Full constructor. The shorter overloads below fill the omitted format string and combo
        ''' code with String.Empty, and the aggregate with AggregateFunction.None.
        ''' </summary>
        Public Sub New(ByVal name As String, comboCode As String, FormatStr As String, agregate As velvatix.BO.AggregateFunction, Optional Editable As Boolean = False)
            _Name = name
            _ComboCode = comboCode
            _FormatString = FormatStr
            _agregate = agregate
            _editable = Editable
        End Sub

        Public Sub New(ByVal name As String, comboCode As String, FormatStr As String, Optional Editable As Boolean = False)
            _Name = name
            _ComboCode = comboCode
            _FormatString = FormatStr
            _agregate = velvatix.BO.AggregateFunction.None
            _editable = Editable
        End Sub

        Public Sub New(ByVal name As String, comboCode As String, Optional Editable As Boolean = False)
            _Name = name
            _ComboCode = comboCode
            _FormatString = String.Empty
            _agregate = velvatix.BO.AggregateFunction.None
            _editable = Editable
        End Sub

        Public Sub New(ByVal name As String, Optional Editable As Boolean = False)
            _Name = name
            _ComboCode = String.Empty
            _FormatString = String.Empty
            _agregate = velvatix.BO.AggregateFunction.None
            _editable = Editable
        End Sub

    End Structure

End Module
