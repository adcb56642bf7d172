Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper

''' <summary>
''' Formula link builder: edits the query of a TT_VELSARIA (entity, ledger, data source, filters
''' and outputs) for the cell it belongs to, and hands it to the add-in through RunCommand as a
''' formula, comment, tag, user table or list ("CreateFormular", "FormularInComment", "CreateTag",
''' "UserTableTag"/"UserTableXML", "ListReport"/"ListReportXML"), or its rows as a DataTable
''' ("Pivot"). While one of its reference boxes has the focus (TextBoxFocused), cells clicked in
''' the workbook are written into it by the add-in.
''' </summary>
Public Class XLBUI
    Inherits KryptonForm

    ''' <summary>
    ''' The data argument is the TT_VELSARIA itself for every command sent through Output; only
    ''' btnPivot_Click sends something else, the result of _tt.Clone.Extract.
    ''' </summary>
    Public Event RunCommand(ByVal command As String, ByVal data As Object)
    ''' <summary>
    ''' _txb is passed ByRef, so a handler that assigns the parameter replaces the form's own
    ''' reference to the focused box.
    ''' </summary>
    Public Event TextBoxFocused(ByRef ctrl As KryptonTextBox)
    ''' <summary>
    ''' Raised from Leave after _txb has already been cleared, so GetTxb returns Nothing inside the
    ''' handler.
    ''' </summary>
    Public Event TextBoxLostFocused()

    ''' <summary>The workbook's range names, offered on a double-click in a reference box.</summary>
    Public _ExcelNames As Delegation.GetNames

    ''' <summary>
    ''' Each button's caption comes from its Name without the three-letter "btn" prefix (see the
    ''' loop in New), so renaming a button changes its caption.
    ''' </summary>
    Public WithEvents btnCreateFormula As New KryptonButton With {.Name = "btnCreateFormula"}
    Public WithEvents btnComment As New KryptonButton With {.Name = "btnComment"}
    Public WithEvents btnCreateTag As New KryptonButton With {.Name = "btnCreateTag"}
    Public WithEvents btnUDOutput As New KryptonButton With {.Name = "btnUDOutput"}
    Public WithEvents btnList As New KryptonButton With {.Name = "btnList"}
    Public WithEvents btnPivot As New KryptonButton With {.Name = "btnPivot"}
    Public WithEvents btnExpression As New KryptonButton With {.Name = "btnExpression"}
    Public WithEvents btnAddFilter As New KryptonButton With {.Name = "btnAddFilter"}
    ''' <summary>
    ''' Only the user table and list buttons read this box; it picks their "XML" command variant.
    ''' </summary>
    Public chkXML As New KryptonCheckBox With {.Name = "chkXML", .Text = "XML", .AutoSize = True}
    ''' <summary>
    ''' txtDTB, txtLDG, txtFrom and txtTo are the reference boxes that get the
    ''' Enter/Leave/DoubleClick handling; txtSource is not one of them and commits only on
    ''' Validated.
    ''' </summary>
    Public WithEvents txtDTB As New KryptonTextBox With {.Name = "txtDTB"}
    Public WithEvents txtLDG As New KryptonTextBox With {.Name = "txtLDG"}
    Public WithEvents txtSource As New KryptonTextBox With {.Name = "txtSource"}
    Public WithEvents txtFrom As New KryptonTextBox With {.Name = "txtFrom"}
    Public WithEvents txtTo As New KryptonTextBox With {.Name = "txtTo"}
    ''' <summary>
    ''' With UseMnemonic off, an '&amp;' in a sheet name is shown as written rather than taken as an
    ''' access key.
    ''' </summary>
    Public lbCell As New KryptonLabel With {.Name = "lbCell", .UseMnemonic = False, .AutoSize = True}
    ''' <summary>
    ''' HideSelection is off so the chosen node stays visible while the focus is elsewhere, because
    ''' btnAddFilter acts on the selected node.
    ''' </summary>
    Public WithEvents tvFields As New TreeView With {.Name = "tvFields", .Dock = DockStyle.Fill, .HideSelection = False}
    ''' <summary>
    ''' Both grids are read-only: filter ranges are edited through txtFrom/txtTo, and outputs
    ''' through the expression builder and cmsOutput1.
    ''' </summary>
    Public WithEvents gridFilters As New KryptonDataGridView With {.Name = "gridFilters"}
    Public WithEvents gridSelected As New KryptonDataGridView With {.Name = "gridSelected"}
    ''' <summary>
    ''' Each QueryLink gets a link code here and is tied to its text box in New.
    ''' </summary>
    Private ReadOnly qlDTB As New QueryLink With {.LinkSourceCode = "DB"}
    Private ReadOnly qlLDG As New QueryLink With {.LinkSourceCode = "LD"}
    ''' <summary>
    ''' The context menu acts on gridSelected, which is repainted after each item chosen.
    ''' </summary>
    Private WithEvents cmsOutput1 As New cmsOutput
    ''' <summary>
    ''' These bind to the current query's Filters and Selected lists. Those lists are changed
    ''' directly, so RefreshGrids resets the bindings after each change.
    ''' </summary>
    Private ReadOnly bsFilters As New BindingSource
    Private ReadOnly bsSelected As New BindingSource

    ''' <summary>
    ''' The query being edited; it is Nothing until ShowFormula, and most handlers do nothing while
    ''' it is.
    ''' </summary>
    Private _tt As TT_VELSARIA
    Private _txb As KryptonTextBox
    ''' <summary>
    ''' Set while controls are filled from the model, so their TextChanged handlers don't write the
    ''' same values back.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        Text = "Formula Link"
        TopMost = True
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 520)
        KeyPreview = True

        ' The header grid holds entity and ledger (each with its QueryLink) on the first row, and
        ' the source box and the cell label on the second.
        Dim head As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 64, .ColumnCount = 7, .RowCount = 2}
        head.Controls.Add(New KryptonLabel With {.Name = "lbEntity", .Text = "Entity", .AutoSize = True}, 0, 0)
        head.Controls.Add(txtDTB, 1, 0)
        head.Controls.Add(qlDTB, 2, 0)
        head.Controls.Add(New KryptonLabel With {.Name = "lbLedger", .Text = "Ledger", .AutoSize = True}, 3, 0)
        head.Controls.Add(txtLDG, 4, 0)
        head.Controls.Add(qlLDG, 5, 0)
        head.Controls.Add(New KryptonLabel With {.Name = "lbSource", .Text = "Source", .AutoSize = True}, 0, 1)
        head.Controls.Add(txtSource, 1, 1)
        head.Controls.Add(lbCell, 4, 1)
        qlDTB.LinkTextBox = txtDTB
        qlLDG.LinkTextBox = txtLDG

        ' AutoGenerateColumns is off, so only the columns declared here appear. Description is the
        ' one column bound through DataPropertyName.
        For Each g In {gridFilters, gridSelected}
            g.Dock = DockStyle.Fill
            g.AutoGenerateColumns = False
            g.AllowUserToAddRows = False
            g.ReadOnly = True
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.MultiSelect = False
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            g.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Description", .DataPropertyName = "Description", .HeaderText = "Description"})
        Next
        gridFilters.DataSource = bsFilters
        ' From and To are unbound; their values are supplied per cell in grid_CellFormatting.
        gridFilters.Columns.Add("From", "From")
        gridFilters.Columns.Add("To", "To")
        gridSelected.DataSource = bsSelected
        ' Agregate and Order are unbound too and are formatted from the Field in
        ' grid_CellFormatting.
        gridSelected.Columns.Add("Agregate", "Agregate")
        gridSelected.Columns.Add("OrderBy", "Order")
        cmsOutput1.TargetGrid = gridSelected

        Dim range As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 30}
        range.Controls.AddRange(New Control() {New KryptonLabel With {.Name = "lbFrom", .Text = "From", .AutoSize = True}, txtFrom,
                                               New KryptonLabel With {.Name = "lbTo", .Text = "To", .AutoSize = True}, txtTo})
        txtFrom.Width = 160
        txtTo.Width = 160
        Dim filters As New GroupBox With {.Name = "Filters", .Text = "Filters", .Dock = DockStyle.Fill}
        filters.Controls.Add(gridFilters)
        ' Docked controls are laid out in reverse z-order, so range, added after the grid, claims
        ' the bottom edge first and the grid fills what is left.
        filters.Controls.Add(range)
        Dim outputs As New GroupBox With {.Name = "Outputs", .Text = "Outputs", .Dock = DockStyle.Fill}
        outputs.Controls.Add(gridSelected)
        Dim right As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        right.Panel1.Controls.Add(filters)
        right.Panel2.Controls.Add(outputs)
        Dim body As New SplitContainer With {.Dock = DockStyle.Fill}
        body.Panel1.Controls.Add(tvFields)
        body.Panel2.Controls.Add(right)

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
        ' For example, "btnAddFilter" becomes "AddFilter".
        For Each b In {btnAddFilter, btnExpression, btnCreateFormula, btnComment, btnCreateTag, btnList, btnUDOutput, btnPivot}
            b.AutoSize = True
            b.Text = b.Name.Substring(3)
        Next
        bar.Controls.AddRange(New Control() {btnAddFilter, btnExpression, btnCreateFormula, btnComment, btnCreateTag, btnList, btnUDOutput, btnPivot, chkXML})

        ' The same docking rule applies here: head and bar, added after body, take the top and
        ' bottom edges first, and body fills the middle.
        Controls.Add(body)
        Controls.Add(bar)
        Controls.Add(head)
    End Sub

    ''' <summary>The cell the query belongs to ('Sheet'!A1).</summary>
    Public ReadOnly Property MyCellAddress As String
        Get
            ' Empty while no query has been shown.
            Return If(_tt Is Nothing, String.Empty, _tt.MyCellAddress)
        End Get
    End Property

    ''' <summary>The reference box that has the focus, else Nothing.</summary>
    Public Function GetTxb() As KryptonTextBox
        Return _txb
    End Function

    ''' <summary>Shows the query of the TT_VELSARIA for editing, with every output button offered.</summary>
    Public Sub ShowFormula(ByVal tt As TT_VELSARIA)
        _tt = tt
        ' The text assignments below raise TextChanged; _loading stops txtDTB/txtLDG from writing
        ' trimmed copies back into tt.
        _loading = True
        txtDTB.Text = tt.DTB
        txtLDG.Text = tt.LDG
        txtSource.Text = tt.Source
        lbCell.Text = tt.MyCellAddress
        _loading = False
        ' The lists are rebound to the new query; RefreshGrids then reloads both grids and the
        ' range boxes for the current filter row.
        bsFilters.DataSource = tt.Filters
        bsSelected.DataSource = tt.Selected
        RefreshGrids()
        LoadFields()
        ' Only these four buttons are set visible here; btnList and btnPivot are left as they are.
        For Each b In {btnCreateTag, btnCreateFormula, btnComment, btnUDOutput}
            b.Visible = True
        Next
        ' A repeated call on an open form only rebinds it to the new query.
        If Not Visible Then Show()
    End Sub

    Private Sub XLBUI_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Skin.LoadDefaultSkin()
        Localization.Localize(Me)
        ' Any column still without a header after localization gets a resource string looked up by
        ' the column's Name.
        For Each c As DataGridViewColumn In gridFilters.Columns.Cast(Of DataGridViewColumn).Concat(gridSelected.Columns.Cast(Of DataGridViewColumn))
            If String.IsNullOrEmpty(c.HeaderText) Then c.HeaderText = SatResourceProxy.ResStr(c.Name)
        Next
        ' The title is set again after Localize, so it stays "Formula Link" whatever localization
        ' did to it.
        Text = "Formula Link"
        Icon = SatResourceProxy.ResIco("QDEX")
    End Sub

    ''' <summary>
    ''' Resets both bindings so added, removed or replaced fields show, then refills the range boxes
    ''' for whatever row is now current.
    ''' </summary>
    Private Sub RefreshGrids()
        bsFilters.ResetBindings(False)
        bsSelected.ResetBindings(False)
        ShowCurrentFilter()
    End Sub

    Private Function CurrentField(ByVal g As DataGridView) As Field
        ' Returns Nothing when the grid has no current row or its bound item isn't a Field.
        If g.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(g.CurrentRow.DataBoundItem, Field)
    End Function

    Private Sub ShowCurrentFilter()
        Dim f As Field = CurrentField(gridFilters)
        ' Guarded so that filling the boxes doesn't call txtRange_TextChanged, which would write
        ' the same text back into the field.
        _loading = True
        txtFrom.Text = If(f Is Nothing, String.Empty, f.FilterFrom)
        txtTo.Text = If(f Is Nothing, String.Empty, f.FilterTo)
        _loading = False
    End Sub

#Region "Editing"
    Private Sub txtDTB_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtDTB.TextChanged
        ' The trimmed text is written into the query on every keystroke, except while ShowFormula
        ' is filling the box.
        If Not _loading AndAlso _tt IsNot Nothing Then _tt.DTB = txtDTB.Text.Trim
    End Sub

    Private Sub txtLDG_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtLDG.TextChanged
        If Not _loading AndAlso _tt IsNot Nothing Then _tt.LDG = txtLDG.Text.Trim
    End Sub

    ''' <summary>A new data source reloads the field tree.</summary>
    Private Sub txtSource_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles txtSource.Validated
        ' The field tree is reloaded only when the trimmed source really differs; Output and
        ' btnPivot_Click call ValidateChildren, so a pending source edit is committed before a
        ' command is sent.
        If _tt Is Nothing OrElse _tt.Source = txtSource.Text.Trim Then Exit Sub
        _tt.Source = txtSource.Text.Trim
        LoadFields()
    End Sub

    ''' <summary>The fields of the data source; an unknown source leaves the tree empty (logged).</summary>
    Private Sub LoadFields()
        ' A failed load clears the tree and is logged only; the user sees no message.
        Try
            TreeViewLoader.doLoad(tvFields, _tt.Source)
        Catch ex As Exception
            tvFields.Nodes.Clear()
            TextLogger.Log(ex)
        End Try
    End Sub

    Private Sub txtRange_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFrom.TextChanged, txtTo.TextChanged
        If _loading Then Exit Sub
        Dim f As Field = CurrentField(gridFilters)
        If f Is Nothing Then Exit Sub
        ' The range text is stored untrimmed, unlike entity and ledger.
        If sender Is txtFrom Then f.FilterFrom = txtFrom.Text Else f.FilterTo = txtTo.Text
        ' The From/To cells are unbound, so the row is repainted to make CellFormatting show the
        ' new value.
        gridFilters.InvalidateRow(gridFilters.CurrentRow.Index)
    End Sub

    Private Sub gridFilters_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridFilters.SelectionChanged
        ShowCurrentFilter()
    End Sub

    Private Sub grid_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles gridFilters.CellFormatting, gridSelected.CellFormatting
        Dim g As DataGridView = sender
        ' Skips header rows and indexes outside the grid's rows.
        If e.RowIndex < 0 OrElse e.RowIndex >= g.Rows.Count Then Exit Sub
        Dim f = TryCast(g.Rows(e.RowIndex).DataBoundItem, Field)
        If f Is Nothing Then Exit Sub
        Select Case g.Columns(e.ColumnIndex).Name
            Case "From" : e.Value = f.FilterFrom
            Case "To" : e.Value = f.FilterTo
            ' A reversed sum is shown with a leading minus, so an Agregate of "Sum" with
            ' _reversedSum set would read "-Sum".
            Case "Agregate" : e.Value = If(f._reversedSum, "-", "") & f.Agregate
            ' An OrderBy of 0 means no ordering and shows blank; 2 shows "2".
            Case "OrderBy" : e.Value = If(f.OrderBy = 0, "", f.OrderBy.ToString)
        End Select
    End Sub

    ''' <summary>Delete removes the current filter or output.</summary>
    Private Sub grid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles gridFilters.KeyDown, gridSelected.KeyDown
        If e.KeyCode <> Keys.Delete OrElse _tt Is Nothing Then Exit Sub
        Dim f As Field = CurrentField(sender)
        If f Is Nothing Then Exit Sub
        ' The field is removed from the list behind the grid that raised the key, then both grids
        ' are reset.
        If sender Is gridFilters Then _tt.Filters.Remove(f) Else _tt.Selected.Remove(f)
        RefreshGrids()
    End Sub

    Private Sub cmsOutput1_MenuItemSelected(ByVal sender As Object, ByVal cmd As String) Handles cmsOutput1.MenuItemSelected
        gridSelected.Refresh()
    End Sub

    Private Function NodeField() As Field
        If tvFields.SelectedNode Is Nothing Then Return Nothing
        Return TryCast(tvFields.SelectedNode.Tag, Field)
    End Function

    ''' <summary>A double-clicked field becomes an output.</summary>
    Private Sub tvFields_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvFields.NodeMouseDoubleClick
        Dim f = TryCast(e.Node.Tag, Field)
        If f Is Nothing OrElse _tt Is Nothing Then Exit Sub
        ' The output is a new Field built from the node's code and type, not the tree's own Field
        ' instance.
        _tt.MyQD.AddSelectedField(New Field(String.Empty, f.Code, String.Empty, f.FType))
        ' This relies on AddSelectedField appending to Selected, so Last is the field just added;
        ' the filter case below relies on AddFilter the same way.
        _tt.Selected.Last.DecorateDescriptn(f.Description)
        RefreshGrids()
    End Sub

    Private Sub btnAddFilter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddFilter.Click
        Dim f As Field = NodeField()
        If f Is Nothing OrElse _tt Is Nothing Then Exit Sub
        _tt.MyQD.AddFilter(f.Code, f.FType)
        _tt.Filters.Last.DecorateDescriptn(f.Description)
        RefreshGrids()
        ' Making the new row current fills the range boxes for it, and focusing txtFrom lets the
        ' user type the range at once.
        gridFilters.CurrentCell = gridFilters.Rows(gridFilters.Rows.Count - 1).Cells(0)
        txtFrom.Select()
    End Sub

    ''' <summary>Adds a calculated output, or edits the double-clicked one.</summary>
    Private Sub btnExpression_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExpression.Click
        If _tt Is Nothing Then Exit Sub
        ' TopMost is lowered while the modal builder is open so the dialog can't end up hidden
        ' behind this form; the same pattern is used around every dialog here.
        TopMost = False
        Dim f As Field = ExpressionBuilder.Build(_tt.Source, _tt.Selected)
        TopMost = True
        If f Is Nothing Then Exit Sub
        _tt.MyQD.AddSelectedField(f)
        RefreshGrids()
    End Sub

    Private Sub gridSelected_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles gridSelected.CellDoubleClick
        Dim old As Field = CurrentField(gridSelected)
        ' Only calculated outputs (those with an Expression) open the builder on double-click;
        ' plain fields are ignored.
        If old Is Nothing OrElse String.IsNullOrEmpty(old.Expression) Then Exit Sub
        TopMost = False
        Dim f As Field = ExpressionBuilder.Build(old, _tt.Source, _tt.Selected)
        TopMost = True
        If f Is Nothing Then Exit Sub
        ' The new field replaces the old one at the same position and takes its FieldID, so
        ' ordering and identity carry over.
        _tt.Selected(_tt.Selected.IndexOf(old)) = f
        f.FieldID = old.FieldID
        RefreshGrids()
    End Sub
#End Region

#Region "Reference boxes"
    Private Sub txb_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles txtDTB.Enter, txtLDG.Enter, txtFrom.Enter, txtTo.Enter
        ' While _txb is set, the add-in can write clicked workbook cells into this box.
        _txb = sender
        RaiseEvent TextBoxFocused(_txb)
    End Sub

    Private Sub txb_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtDTB.Leave, txtLDG.Leave, txtFrom.Leave, txtTo.Leave
        _txb = Nothing
        RaiseEvent TextBoxLostFocused()
    End Sub

    Private Sub txb_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles txtDTB.DoubleClick, txtLDG.DoubleClick, txtFrom.DoubleClick, txtTo.DoubleClick
        ' Nothing happens if no name provider is attached or it returns no names.
        If _ExcelNames Is Nothing Then Exit Sub
        Dim names As String() = _ExcelNames()
        If names Is Nothing OrElse names.Length = 0 Then Exit Sub
        TopMost = False
        Dim v As String = SelectFromListDialog.GetValue(names)
        TopMost = True
        ' Setting the text raises TextChanged, so a chosen name reaches the query just as typed
        ' text would.
        If Not String.IsNullOrEmpty(v) Then sender.Text = v
    End Sub
#End Region

#Region "Outputs"
    Private Sub Output(ByVal command As String)
        If _tt Is Nothing Then Exit Sub
        ' ValidateChildren commits a pending txtSource edit before the add-in reads the query.
        ValidateChildren()
        RaiseEvent RunCommand(command, _tt)
    End Sub

    Private Sub btnCreateFormula_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateFormula.Click
        Output("CreateFormular")
    End Sub

    Private Sub btnComment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnComment.Click
        Output("FormularInComment")
    End Sub

    Private Sub btnCreateTag_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateTag.Click
        Output("CreateTag")
    End Sub

    Private Sub btnUDOutput_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUDOutput.Click
        ' The XML box picks between the two user-table commands.
        Output(If(chkXML.Checked, "UserTableXML", "UserTableTag"))
    End Sub

    Private Sub btnList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnList.Click
        Output(If(chkXML.Checked, "ListReportXML", "ListReport"))
    End Sub

    ''' <summary>The rows of the query go to a pivot table.</summary>
    Private Sub btnPivot_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPivot.Click
        If _tt Is Nothing Then Exit Sub
        ValidateChildren()
        Try
            ' Extract runs on _tt.Clone rather than on _tt. Exceptions from it, or from a
            ' RunCommand handler, are shown in an error dialog, with TopMost lowered so the dialog
            ' stays visible.
            RaiseEvent RunCommand("Pivot", _tt.Clone.Extract)
        Catch ex As Exception
            TopMost = False
            ConfirmDialog.ShowError(ex)
            TopMost = True
        End Try
    End Sub
#End Region

End Class
