' Supplies a context menu for a Janus GridEX. Assigning TargetGrid attaches ContextMenuStrip1 to
' the grid. Each time the menu opens, it captures the grid's current row and column, rebuilds the
' stored-filter and UDRL drill submenus, enables the column items and reloads item texts from
' resources. Menu clicks then act on the grid or on the captured column: filtering, grouping,
' freezing, formatting, printing, and saving, loading or deleting a layout file named after the
' grid's DataSource text. UDRL drill items open an AnalyserUI on a query filtered by the clicked
' row's cell value, and some commands are passed to the host through the MenuItemSelected event
' with the command name as text.
Imports Janus.Windows.GridEX
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.SQLBuilder
Imports velvatix.UI.UIBase
Public Class cmsGridEx
    Inherits System.ComponentModel.Component
    ''' <summary>
    ''' Grid the menu serves; most handlers read or change it, so it must be assigned through
    ''' TargetGrid before the menu is used.
    ''' </summary>
    Private WithEvents _gridEx1 As Janus.Windows.GridEX.GridEX
#Region "Noi bo"
    ''' <summary>
    ''' Passed with _ldg to AnalyserUI in UdrlMenuClick, each through StrUtilities.Nz with the
    ''' current context's BE code or LDG as the other argument.
    ''' </summary>
    Public _dtb As String = String.Empty
    Public _ldg As String = String.Empty

    ''' <summary>
    ''' Setting the grid also sets its ContextMenuStrip to this component's menu, so a right-click
    ''' on the grid opens it and fires the Opened handler that rebuilds the menu.
    ''' </summary>
    Public Property TargetGrid() As Janus.Windows.GridEX.GridEX
        Get
            Return _gridEx1
        End Get
        Set(ByVal Value As Janus.Windows.GridEX.GridEX)
            _gridEx1 = Value
            _gridEx1.ContextMenuStrip = Me.ContextMenuStrip1
        End Set
    End Property

    ''' <summary>
    ''' Column the column-specific commands act on; captured from the grid each time the menu opens.
    ''' </summary>
    Private _currentCol As Janus.Windows.GridEX.GridEXColumn = Nothing
    Public Property CurrentCol() As Janus.Windows.GridEX.GridEXColumn
        Get
            Return _currentCol
        End Get
        Set(ByVal value As Janus.Windows.GridEX.GridEXColumn)
            ' Nothing and the column already held are ignored, so once a column is captured it
            ' stays set until another replaces it. The caption goes into the Tag of three items so
            ' ChangeCultureMenu shows it after their text, e.g. a column captioned Amount gives
            ' "text: Amount".
            If (value IsNot Nothing) AndAlso (value.Equals(_currentCol) = False) Then
                _currentCol = value
                Me.cmnFreezeColumn.Tag = value.Caption
                Me.cmnColumnProperties.Tag = value.Caption
                Me.cmnFormatColumn.Tag = value.Caption
            End If
        End Set
    End Property

    Private _currentRow As Janus.Windows.GridEX.GridEXRow = Nothing
    Public Property CurrentRow() As Janus.Windows.GridEX.GridEXRow
        Get
            Return _currentRow
        End Get
        Set(ByVal value As Janus.Windows.GridEX.GridEXRow)
            ' Same rule as CurrentCol: a Nothing row never clears the held row, so drill commands
            ' use the last row captured.
            If (value IsNot Nothing) AndAlso (value.Equals(_currentRow) = False) Then
                _currentRow = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Copies the grid's current row and column into CurrentRow and CurrentCol; Load_UDRL_menu and
    ''' the Enabled checks in the Opened handler depend on this having run first. In design mode or
    ''' with no grid attached it exits without capturing anything.
    ''' </summary>
    Private Sub Load_Drill_Menu()
        If Me.DesignMode Then Exit Sub
        If _gridEx1 Is Nothing Then Exit Sub

        CurrentRow = _gridEx1.CurrentRow
        CurrentCol = _gridEx1.CurrentColumn

        If CurrentRow IsNot Nothing Then
            ' Rows whose RowType is not 0 end the method here.
            If CurrentRow.RowType <> 0 Then Exit Sub
            Try
                Dim c = From col As Janus.Windows.GridEX.GridEXColumn In _gridEx1.RootTable.Columns Select col.Key
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs on every open, so the submenus reflect the grid's current row, column and stored
    ''' filters. Order matters: Load_Drill_Menu captures CurrentRow before Load_UDRL_menu reads it,
    ''' and the Enabled flags below depend on CurrentCol set there.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuStrip1.Opened
        CreatePredefinedFiltersMenu()

        Load_Drill_Menu()
        Load_UDRL_menu()

        If CurrentCol Is Nothing Then
            cmnFreezeColumn.Enabled = False
            cmnColumnProperties.Enabled = False
        Else
            cmnFreezeColumn.Enabled = True
            cmnColumnProperties.Enabled = True

        End If
        'Đối chiếu việt hóa
        Dim itm As ToolStripItem
        ' Texts are reloaded from resources by item Name on every open; this covers the top-level
        ' items and the three named submenus.
        For Each itm In ContextMenuStrip1.Items
            ChangeCultureMenu(itm)
        Next
        For Each itm In SubMenuFormat.Items
            ChangeCultureMenu(itm)
        Next
        For Each itm In SubMenuSave.Items
            ChangeCultureMenu(itm)
        Next
        For Each itm In SubDrill.Items
            ChangeCultureMenu(itm)
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the stored-filter submenu from the root table's StoredFilters. Each item's Name
    ''' holds the filter Key so PredefinedFilterMenuClick can find the filter again. Without a root
    ''' table or stored filters, the previous items stay.
    ''' </summary>
    Private Sub CreatePredefinedFiltersMenu()

        If _gridEx1.RootTable Is Nothing Then
            Exit Sub
        End If
        If _gridEx1.RootTable.StoredFilters Is Nothing Then
            Exit Sub
        End If
        Me.cmnPreDefinedFilters.DropDownItems.Clear()
        Dim itm As ToolStripItem
        For Each fil As GridEXStoredFilter In _gridEx1.RootTable.StoredFilters
            itm = Me.cmnPreDefinedFilters.DropDownItems.Add(fil.Description, Nothing, AddressOf PredefinedFilterMenuClick)
            itm.Name = fil.Key
        Next

    End Sub
    ''' <summary>
    ''' Items without a Tag get both text and image from resources keyed by their Name. Tagged items
    ''' get "resource text: tag" and keep their current image, e.g. the freeze item tagged with the
    ''' caption Amount.
    ''' </summary>
    Private Shared Sub ChangeCultureMenu(ByVal itm As ToolStripItem)
        If (itm.Tag Is Nothing) Then
            itm.Text = SatResourceProxy.ResStr(itm.Name)
            itm.Image = SatResourceProxy.ResImgOrEmpty(itm.Name)
        Else
            itm.Text = String.Format("{0}: {1}", SatResourceProxy.ResStr(itm.Name), itm.Tag.ToString)
        End If

    End Sub

    Private Sub cmnGridProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnProperties.Click
        ' The properties dialog receives a GridProxy built around the grid, not the grid itself.
        PropertiesDialog.ShowPropertiesOf(New GridProxy(_gridEx1))
    End Sub
    Private Sub cmnColumnProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnColumnProperties.Click
        If CurrentCol IsNot Nothing Then

            PropertiesDialog.ShowPropertiesOf(CurrentCol)
        End If

    End Sub

    Private Sub cmnShowHiddenColumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnShowHiddenColumn.Click
        Try
            ' Failures while showing the field chooser are logged, not shown to the user.
            FieldChooserDialog.ShowFieldList(_gridEx1)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try


    End Sub

    Private Sub cmnExpandGroups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnExpandGroups.Click
        ' Records inside hierarchical rows are also expanded, but only when the root table uses
        ' ExpandRecords mode.
        _gridEx1.ExpandGroups()
        If _gridEx1.RootTable IsNot Nothing AndAlso _gridEx1.RootTable.HierarchicalMode = HierarchicalMode.ExpandRecords Then
            _gridEx1.ExpandRecords()
        End If
    End Sub

    Private Sub cmnCollapseGroups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnCollapseGroups.Click
        ' Mirrors the expand handler: records are collapsed only in ExpandRecords mode.
        _gridEx1.CollapseGroups()
        If _gridEx1.RootTable IsNot Nothing AndAlso _gridEx1.RootTable.HierarchicalMode = HierarchicalMode.ExpandRecords Then
            _gridEx1.CollapseRecords()
        End If
    End Sub

    Private Sub cmnFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnFilter.Click
        Dim gridCol As Janus.Windows.GridEX.GridEXColumn

        ' Toggles the filter row, and the menu check mark follows FilterMode. Turning it on also
        ' sets every root column to an always-dropdown filter editor with a begins-with
        ' comparison, replacing any per-column settings; turning it off leaves those settings in
        ' place.
        If _gridEx1.FilterMode = Janus.Windows.GridEX.FilterMode.None Then
            _gridEx1.FilterMode = Janus.Windows.GridEX.FilterMode.Automatic
            _cmnFilter.Checked = True
            If Not _gridEx1 Is Nothing AndAlso Not _gridEx1.RootTable Is Nothing AndAlso Not _gridEx1.RootTable.Columns Is Nothing Then
                For Each gridCol In _gridEx1.RootTable.Columns
                    gridCol.FilterEditType = FilterEditType.AlwaysDropDown
                    gridCol.FilterRowButtonStyle = Janus.Windows.GridEX.FilterRowButtonStyle.ConditionIncludeAll
                    gridCol.FilterRowComparison = Janus.Windows.GridEX.ConditionOperator.BeginsWith

                Next
            End If
        Else
            _gridEx1.FilterMode = Janus.Windows.GridEX.FilterMode.None
            _cmnFilter.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' The clicked item's Name is the StoredFilters key set by CreatePredefinedFiltersMenu. After
    ''' that filter is applied, only the clicked item stays checked, so the items behave as a single
    ''' choice.
    ''' </summary>
    Private Sub PredefinedFilterMenuClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim nam As String = ""
        Dim fil As Janus.Windows.GridEX.GridEXFilterCondition


        Dim itm As ToolStripMenuItem = sender

        nam = itm.Name
        fil = _gridEx1.RootTable.StoredFilters(nam).FilterCondition
        _gridEx1.RootTable.ApplyFilter(fil)


        For Each tmp As ToolStripMenuItem In cmnPreDefinedFilters.DropDownItems
            tmp.Checked = False
        Next
        itm.Checked = True
    End Sub

    ''' <summary>
    ''' Opens the layout file that FileRepository names for the view code. FileMode.Open throws when
    ''' the file does not exist; LoadLayout_Click discards that exception.
    ''' </summary>
    Public Sub LoadLayout(ByVal viewCode As String)
        Using fsm As New System.IO.FileStream(FileRepository.FullLayoutFileName(viewCode), System.IO.FileMode.Open)
            _gridEx1.LoadLayoutFile(fsm)
        End Using
    End Sub
    ''' <summary>
    ''' Reads a layout from the user- and assembly-scoped isolated store, using the view code as the
    ''' file name; FileMode.Open throws if that file is absent.
    ''' </summary>
    Private Sub LoadLayoutFromIsolateFile(ByVal viewCode As String)
        Dim isolateStor As System.IO.IsolatedStorage.IsolatedStorageFile = System.IO.IsolatedStorage.IsolatedStorageFile.GetStore(System.IO.IsolatedStorage.IsolatedStorageScope.User Or System.IO.IsolatedStorage.IsolatedStorageScope.Assembly, Nothing, Nothing)
        Dim fss As System.IO.IsolatedStorage.IsolatedStorageFileStream
        fss = New System.IO.IsolatedStorage.IsolatedStorageFileStream(viewCode, System.IO.FileMode.Open, isolateStor)
        Using fss
            _gridEx1.LoadLayoutFile(fss)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the grid layout to the file for the view code, replacing any existing file; write
    ''' failures are logged.
    ''' </summary>
    Private Sub SaveLayout(ByVal viewCode As String)

        ' Two cases are never saved: the exact view code velvatix.BO.LA.LQList and any code
        ' containing BindingSource.
        If viewCode = "velvatix.BO.LA.LQList" Then
            Exit Sub
        End If
        If viewCode.Contains("BindingSource") Then
            Exit Sub
        End If
        Try
            Using fsm As New System.IO.FileStream(FileRepository.FullLayoutFileName(viewCode), System.IO.FileMode.Create)
                _gridEx1.SaveLayoutFile(fsm)
            End Using
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Deletes the stored layout file for the view code, so a later LoadLayout finds none. A
    ''' Nothing or empty code does nothing, and any error, such as a missing file, is discarded.
    ''' </summary>
    Public Shared Sub ResetLayout(ByVal viewCode As String)
        Try
            If String.IsNullOrEmpty(viewCode) Then
                Exit Sub
            End If
            My.Computer.FileSystem.DeleteFile(FileRepository.FullLayoutFileName(viewCode))

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike SaveLayout, this applies no exclusions: the name goes through
    ''' FileRepository.FullLayoutFileName and the file is overwritten.
    ''' </summary>
    Public Sub SaveLayoutToFile(ByVal filename As String)
        Try
            Using fsm As New System.IO.FileStream(FileRepository.FullLayoutFileName(filename), IO.FileMode.Create)
                Me._gridEx1.SaveLayoutFile(fsm)
            End Using

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The DataSource's ToString text is the view code that ties the grid to its layout file;
    ''' MenuItemSelected is raised only when a data source exists.
    ''' </summary>
    Private Sub SaveLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnSaveLayout.Click
        If _gridEx1.DataSource IsNot Nothing Then
            SaveLayout(_gridEx1.DataSource.ToString)
            RaiseEvent MenuItemSelected(sender, "cmnSaveLayout")
        End If

    End Sub

    Private Sub LoadLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnLoadLayout.Click
        If _gridEx1.DataSource IsNot Nothing Then
            ' Any exception from loading, such as a missing saved file, is discarded.
            Try
                LoadLayout(_gridEx1.DataSource.ToString)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub cmnResetLayout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnResetLayout.Click
        If _gridEx1.DataSource IsNot Nothing Then
            ResetLayout(_gridEx1.DataSource.ToString)
        End If
        ' Raised even when the grid has no data source and nothing was deleted.
        RaiseEvent MenuItemSelected(sender, "cmnResetLayout")
    End Sub
    Private Sub cmnFreezeColumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnFreezeColumn.Click
        If CurrentCol Is Nothing Then
            Exit Sub
        End If
        ' Freezes every column up to and including the captured one: a column at Position 2 gives
        ' FrozenColumns = 3.
        _gridEx1.FrozenColumns = CurrentCol.Position + 1
        cmnFreezeColumn.Checked = True


    End Sub

    Private Sub cmnUnFreezeColumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnUnFreezeColumn.Click
        ' Zero frozen columns releases them all, and the freeze item's check mark is cleared to
        ' match.
        _gridEx1.FrozenColumns = 0
        cmnFreezeColumn.Checked = False
    End Sub

    Private Sub cmnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnPrint.Click
        Try
            Dim key = _gridEx1.DataSource.ToString

            Dim exporter As GridEXExporter
            Dim strower As String

            ' Takes the dot-free segment that ends just before InfoList or Infolist: the key
            ' "velvatix.BO.LA.LQInfoList" yields "LQ". That segment is then looked up as a
            ' resource to title the HTML export.
            strower = System.Text.RegularExpressions.Regex.Match(key, "(?<=[\.]|^)[^\.]*(?=Info[l,L]ist)").Value

            strower = SatResourceProxy.ResStr(strower)
            exporter = New GridEXExporter(strower, "", _gridEx1)
            ' Errors, including a grid with no DataSource, are shown to the user in an error
            ' dialog.
            exporter.ExportToHTML(Nothing, True)
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
        End Try

    End Sub


    Private Sub cmnColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnTotal.Click, _
                                                                                                  cmnSubTotal.Click, _
                                                                                                  cmnFont.Click, _
                                                                                                  cmnBackColor.Click, _
                                                                                                  cmnColor.Click, _
                                                                                                  cmnNumber.Click, _
                                                                                                  cmnValue.Click, _
                                                                                                  cmnLeft.Click, _
                                                                                                  cmnRight.Click, _
                                                                                                  cmnCenter.Click, _
                                                                                                  cmnWrap.Click

        ' All these formatting items share this handler, which passes the clicked item's Name to
        ' RouteCommand.
        RouteCommand(CType(sender, ToolStripMenuItem).Name)

    End Sub
    ''' <summary>
    ''' Dispatches on the menu item's Name. Commands that act on a column exit quietly when no
    ''' column is captured, and exceptions are logged.
    ''' </summary>
    Private Sub RouteCommand(ByVal cmd As String)

        Try

            Select Case cmd
                Case cmnTotal.Name
                    cmnTotal.Checked = Not cmnTotal.Checked
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    ' Checking turns on the grid's total row and sums the column. Unchecking only
                    ' removes the column's sum and leaves the total row shown.
                    If cmnTotal.Checked Then
                        _gridEx1.TotalRow = Janus.Windows.GridEX.InheritableBoolean.True
                        CurrentCol.AggregateFunction = Janus.Windows.GridEX.AggregateFunction.Sum
                    Else
                        CurrentCol.AggregateFunction = Janus.Windows.GridEX.AggregateFunction.None

                    End If
                Case cmnSubTotal.Name
                    cmnSubTotal.Checked = Not cmnSubTotal.Checked
                    ' Checked shows group totals on expanded groups; unchecked returns to
                    ' Automatic.
                    If cmnSubTotal.Checked Then
                        _gridEx1.GroupTotals = Janus.Windows.GridEX.GroupTotals.ExpandedGroup
                    Else
                        _gridEx1.GroupTotals = Janus.Windows.GridEX.GroupTotals.Automatic

                    End If

                Case cmnFont.Name
                    Dim fontDialog1 As New System.Windows.Forms.FontDialog()
                    If (fontDialog1.ShowDialog() = DialogResult.OK) Then
                        ' The chosen font applies to the whole grid's row style, not only the
                        ' captured column.
                        _gridEx1.RowFormatStyle.Font = fontDialog1.Font

                    End If

                Case cmnBackColor.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    Dim fontDialog1 As New System.Windows.Forms.ColorDialog()
                    If (fontDialog1.ShowDialog() = DialogResult.OK) Then
                        CurrentCol.CellStyle.BackColor = fontDialog1.Color
                    End If
                Case cmnColor.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If

                    Dim fontDialog1 As New System.Windows.Forms.ColorDialog()
                    If (fontDialog1.ShowDialog() = DialogResult.OK) Then
                        CurrentCol.CellStyle.ForeColor = fontDialog1.Color
                    End If
                Case cmnNumber.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    ' Positive values show with a leading minus, negatives without one, and zero
                    ' as "-": 1234.5 shows "-1,234.50" and -1234.5 shows "1,234.50". The total row
                    ' is turned on as well.
                    CurrentCol.FormatString = "-#,###.00;#,###.00;-"
                    CurrentCol.TotalFormatString = "-#,###.00;#,###.00;-"
                    CurrentCol.TextAlignment = Janus.Windows.GridEX.TextAlignment.Far
                    _gridEx1.TotalRow = Janus.Windows.GridEX.InheritableBoolean.True

                Case cmnValue.Name

                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    ' Ordinary sign display: 1234.5 shows "1,234.50", -1234.5 shows "-1,234.50"
                    ' and zero shows "-"; the total row is turned on too.
                    CurrentCol.FormatString = "#,###.00;-#,###.00;-"
                    CurrentCol.TotalFormatString = "#,###.00;-#,###.00;-"
                    CurrentCol.TextAlignment = Janus.Windows.GridEX.TextAlignment.Far
                    _gridEx1.TotalRow = Janus.Windows.GridEX.InheritableBoolean.True
                Case cmnLeft.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    CurrentCol.TextAlignment = Janus.Windows.GridEX.TextAlignment.Near
                Case cmnRight.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    CurrentCol.TextAlignment = Janus.Windows.GridEX.TextAlignment.Far
                Case cmnCenter.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    CurrentCol.TextAlignment = Janus.Windows.GridEX.TextAlignment.Center
                Case cmnWrap.Name
                    If CurrentCol Is Nothing Then
                        Exit Sub
                    End If
                    ' The check mark flips only when a column is captured. Checked allows up to 5
                    ' wrapped lines; unchecked goes back to a single line.
                    cmnWrap.Checked = Not (cmnWrap.Checked)
                    If cmnWrap.Checked Then
                        CurrentCol.WordWrap = True
                        CurrentCol.MaxLines = 5
                    Else
                        CurrentCol.WordWrap = False
                        CurrentCol.MaxLines = 1
                    End If
            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a map from each cell's column Key to its value, passed through StrUtilities.DNz with
    ''' "!" as the default. It then raises MenuItemSelected with that map as sender and
    ''' "cmnDrillDown" as command. Rows whose RowType is not 0 send nothing.
    ''' </summary>
    Private Sub cmnDrillDown_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If _currentRow Is Nothing Then
            Exit Sub
        End If
        If _currentRow.RowType <> 0 Then Exit Sub
        Dim dic As New Dictionary(Of String, String)
        For Each cel As Janus.Windows.GridEX.GridEXCell In _currentRow.Cells

            dic.Add(cel.Column.Key, StrUtilities.DNz(cel.Value, "!"))


        Next
        RaiseEvent MenuItemSelected(dic, "cmnDrillDown")

    End Sub


    ''' <summary>
    ''' Raised for layout save, layout reset and drill-down. The sender is the clicked menu item,
    ''' except for drill-down, where it is the column-to-value dictionary.
    ''' </summary>
    Public Event MenuItemSelected(ByVal sender As Object, ByVal cmd As String)


    Private Sub cmnConditionalFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnConditionalFormat.Click
        If CurrentCol Is Nothing Then
            Exit Sub
        End If
        Try
            ' The new condition is bound to the captured column and edited in the properties
            ' dialog. It then gets a fresh GUID key so it cannot clash with existing keys, and is
            ' added to the root table once the dialog returns.
            Dim x As New GridEXFormatCondition
            x.Column = CurrentCol
            PropertiesDialog.ShowPropertiesOf(x)
            x.Key = Guid.NewGuid.ToString
            _gridEx1.RootTable.FormatConditions.Add(x)
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
        End Try

    End Sub

    Private Sub cmnFormatColumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnFormatColumn.Click
        If CurrentCol Is Nothing Then
            Exit Sub
        End If
        Try
            Dim s As Janus.Windows.GridEX.GridEXFormatStyle
            s = CurrentCol.CellStyle
            ' The dialog is given the captured column's CellStyle; errors are shown to the user.
            PropertiesDialog.ShowPropertiesOf(s)
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
        End Try

    End Sub

    Private Sub cmnRemoveFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmnRemoveConditionalFormating.Click
        Try
            ' Removes every format condition in the root table, not only those of the captured
            ' column.
            _gridEx1.RootTable.FormatConditions.Clear()

        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
        End Try
    End Sub
#End Region
#Region "Drill on UDRL (Lựa chọn của người dùng là nguồn số liệu khác và dưới dạng Drill down)"

    ''' <summary>
    ''' Rebuilds the cmnDrill submenu with one item for each UDRL entry whose DataColumn matches a
    ''' root column Key. Each item is named by its Udrl code, shows "Description:value" with the
    ''' current row's trimmed cell value, e.g. "Customer:C01", and uses the QDEX image. It needs the
    ''' CurrentRow captured by Load_Drill_Menu.
    ''' </summary>
    Private Sub Load_UDRL_menu()

        If _gridEx1 Is Nothing Then Exit Sub
        If _gridEx1.RootTable Is Nothing Then Exit Sub

        If CurrentRow Is Nothing Then Exit Sub
        If CurrentRow.DataRow Is Nothing Then Exit Sub

        ' Keys of the root columns, used to skip UDRL entries whose column the grid does not have.
        Dim dataRowCols = _
            From col As Janus.Windows.GridEX.GridEXColumn _
            In (_gridEx1.RootTable.Columns) Select col.Key
        Dim lstDataRowCols As List(Of String) = dataRowCols.ToList

        Try

            ' When there are no UDRL entries, the existing submenu is left untouched.
            If UDRLInfoList.GetUDRLInfoList.Count > 0 Then

                'Delete eventhandler 
                For Each tmp As Object In cmnDrill.DropDownItems
                    ' Click handlers are detached before Clear so the discarded items no longer
                    ' reference this component.
                    If TypeOf tmp Is ToolStripMenuItem Then
                        RemoveHandler CType(tmp, ToolStripMenuItem).Click, AddressOf UdrlMenuClick
                    End If
                Next

                cmnDrill.DropDownItems.Clear()

                Dim img = SatResourceProxy.ResImg("QDEX", Nothing)

                For Each udrl As UDRLInfo In UDRLInfoList.GetUDRLInfoList
                    If lstDataRowCols.Contains(udrl.DataColumn) Then

                        Dim itmUdrl As ToolStripMenuItem


                        Dim dataRowValue = CurrentRow.Cells(udrl.DataColumn).Value

                        itmUdrl = New ToolStripMenuItem With _
                            {.Text = String.Format("{0}:{1}", udrl.Description, _
                            StrUtilities.DNz(dataRowValue, String.Empty).Trim), _
                            .Name = udrl.Udrl}

                        itmUdrl.Image = img
                        cmnDrill.DropDownItems.Add(itmUdrl)
                        AddHandler itmUdrl.Click, AddressOf UdrlMenuClick

                    End If

                Next

            End If

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the clicked item's Udrl code, then its QD. If both exist, it takes the query from
    ''' QD.GetQD, filters it with parameter P1 set to the current row's cell value, and appends the
    ''' column's resource text and the value to its description. The result is shown modally in
    ''' AnalyserUI. A failed lookup does nothing, and errors are logged.
    ''' </summary>
    Private Sub UdrlMenuClick(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            If CurrentRow Is Nothing OrElse CurrentRow.DataRow Is Nothing Then Exit Sub

            Dim itm As ToolStripMenuItem = sender
            Dim udrlcode As String = itm.Name

            Dim udrl As UDRLInfo = Nothing

            If UDRLInfoList.ContainsCode(udrlcode, udrl) Then

                Dim qdItem As QDinfo = Nothing

                If QDInfoList.ContainsCode(udrl.QdId, qdItem) Then

                    '## Tạo bộ lọc của QDC
                    Dim paras As New Dictionary(Of String, String)
                    Dim dataRowValue = CurrentRow.Cells(udrl.DataColumn).Value
                    ' Only trailing spaces are removed here, while the menu text trims both ends:
                    ' a cell " A1 " filters on " A1" but is displayed as "A1".
                    paras.Add("P1", StrUtilities.DNz(dataRowValue, String.Empty).TrimEnd)

                    ' Tạo QD từ QDC có them decorate filter hoặc replacement.
                    Dim qdnew = QD.GetQD(udrl.QdId)
                    qdnew.DecorateFilters(paras)
                    qdnew.Descriptn &= String.Format("({0}:{1})", SatResourceProxy.ResStr(udrl.DataColumn), paras("P1"))

                    ' The Using block disposes the dialog once it closes.
                    Using dlg As New AnalyserUI(qdnew, StrUtilities.Nz(_dtb, velvatixContext.CurrentBECode), StrUtilities.Nz(_ldg, velvatixContext.CurrentLDG))
                        dlg.ShowDialog()
                    End Using


                End If

            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

#End Region


End Class
