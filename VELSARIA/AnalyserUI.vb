Imports System.IO
Imports Janus.Windows
Imports velvatix
Imports velvatix.BO
Imports velvatix.Helper
Imports velvatix.UI.UIBase
''' <summary>
''' Form that runs a QD query for one entity and ledger and shows the resulting table in a GridEX
''' grid. From it the user can add fields from a schema tree, save or reset the grid layout, drill
''' down into a nested copy of the form, print, clear filters and look up documents for the current
''' row.
''' </summary>
Friend Class AnalyserUI
    ''' <summary>
    ''' Query definition this form runs. Field drops and tree double-clicks add fields to this
    ''' object itself, not to a copy, so later refreshes and layout saves include them.
    ''' </summary>
    Private _QD As BO.SQLBuilder.QD
    ''' <summary>
    ''' Entity code passed to BuildSQL, the context menu, the window title, the document lookup and
    ''' every drill-down form.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Ledger code passed alongside the entity code to BuildSQL, the context menu, the title and
    ''' drill-down forms.
    ''' </summary>
    Private _LDG As String = String.Empty
    Private _velsariaRaw As String = String.Empty
    ''' <summary>
    ''' Rows dropped by DecorateTable in the last load: the extracted count minus the count left
    ''' afterwards. It is reset to 0 at the start of every load, so an early return or failed load
    ''' leaves nothing to report.
    ''' </summary>
    Private _hiddenRows As Integer = 0
    ''' <summary>
    ''' TopMost keeps the form above its owner windows, and sharing the Krypton manager from Skin
    ''' gives it the application's current theme.
    ''' </summary>
    Sub New(ByVal pQd As BO.SQLBuilder.QD, ByVal pDTB As String, ByVal pLDG As String)
        InitializeComponent()
        Me.TopMost = True
        _QD = pQd
        _DTB = pDTB
        _LDG = pLDG
        Me.KryptonManager1 = Skin.KryptonManager1
    End Sub
#Region "BaseForm"
    ''' <summary>
    ''' The context menu gets the codes before any data loads, and RetrieveStructure runs after
    ''' loading so columns exist before a layout is applied. A saved layout is used only when
    ''' _QD.Layout is non-empty; if applying it throws, the default decoration is used instead, so a
    ''' stale layout never stops the form opening.
    ''' </summary>
    Private Sub Analyser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Cursor = Cursors.WaitCursor
        Try
            Me.CmsGridEx1._dtb = _DTB
            Me.CmsGridEx1._ldg = _LDG
            LoadDataFromQD(_QD)
            Me.GridEX1.RetrieveStructure()
            If Not String.IsNullOrEmpty(_QD.Layout) Then
                Try
                    GridEX1.LoadLayoutFile(_QD.GridLayout())
                    GridExDecor.DecorateColumnCaption(GridEX1, True)
                    GridExDecor.DecorateCurrencyColumnFormat(GridEX1)
                Catch ex As Exception
                    GridExDecor.DecorQDEXGrid(GridEX1)
                End Try
            Else
                GridExDecor.DecorQDEXGrid(GridEX1)
            End If
            ' Tree nodes carry Field objects in their Tag, which the drag and double-click
            ' handlers read.
            TreeViewLoader.doLoad(TreeView1, _QD.SchemaId)
            Me.GridEX1.TotalRow = Janus.Windows.GridEX.InheritableBoolean.True
            GridExDecor.RemoveAllFilters(GridEX1)
            GridExDecor.SetFirstCurrentCell(GridEX1)
            Localization.Localize(Me)
            ' Each button starts at native image size with the image left of the text; the two
            ' DecorateActionBar calls below then apply the user's settings on top.
            For Each i As Windows.Forms.ToolStripItem In Me.ToolStrip1.Items
                If TypeOf i Is System.Windows.Forms.ToolStripButton Then
                    With CType(i, System.Windows.Forms.ToolStripButton)
                        .ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
                        .TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
                    End With
                End If
            Next
            ' Each call applies a single command string, so mode and size are applied separately.
            ' For example, mode "cmPicAbove" followed by size "cmSmallButton" leaves image above
            ' text, scaled to fit.
            DecorateActionBar(SettingsProvider._ActionBarMode)
            DecorateActionBar(SettingsProvider._ActionBarSize)
            Me.Icon = SatResourceProxy.ResIco("QDEX")
            ' This title replaces any connection title LoadDataFromQD set during the first load;
            ' on later refreshes that title stays.
            Me.Text = String.Format("{0} in Entity {1}- Ledger {2}", _QD.Descriptn, _DTB, _LDG)
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
        End Try
        ' Placed after the catch so the grid is themed and the cursor restored even when loading
        ' failed.
        GridExDecor.SetKryptonThemes(GridEX1)
        Me.Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Applies one action-bar command to every ToolStripButton. An empty or unrecognised command
    ''' leaves the buttons unchanged. Size commands change only ImageScaling and placement commands
    ''' change DisplayStyle and TextImageRelation, except cmPicOnly, which sets both. Failures are
    ''' logged, not shown.
    ''' </summary>
    Private Sub DecorateActionBar(ByVal cmd As String)
        If String.IsNullOrEmpty(cmd) Then Return
        Try
            For Each i As ToolStripItem In ToolStrip1.Items
                If TypeOf i Is ToolStripButton Then
                    Dim _Btn As ToolStripButton = CType(i, ToolStripButton)
                    Select Case cmd
                        Case "cmLargeButton"
                            _Btn.ImageScaling = ToolStripItemImageScaling.None
                        Case "cmSmallButton"
                            _Btn.ImageScaling = ToolStripItemImageScaling.SizeToFit
                        Case "cmPicLeft"
                            _Btn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                            CType(i, ToolStripButton).TextImageRelation = TextImageRelation.ImageBeforeText
                        Case "cmPicAbove"
                            _Btn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                            _Btn.TextImageRelation = TextImageRelation.ImageAboveText
                        Case "cmPicOnly"
                            _Btn.ImageScaling = ToolStripItemImageScaling.None
                            _Btn.DisplayStyle = ToolStripItemDisplayStyle.Image
                        Case "cmTextOnly"
                            _Btn.DisplayStyle = ToolStripItemDisplayStyle.Text
                    End Select
                End If
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region
#Region "GridView"
    ''' <summary>
    ''' The SQL is built from a clone, so parameter substitution, table decoration and formula
    ''' columns never alter _QD. Each ad hoc parameter token the clone detects is replaced
    ''' everywhere in the SQL text by the FilterFromDBValue of the filter with that code.
    ''' </summary>
    Private Sub LoadDataFromQD(ByVal pQD As BO.SQLBuilder.QD)
        _hiddenRows = 0
        Dim q As String = String.Empty
        Dim cloneQD As BO.SQLBuilder.QD = pQD.Clone()
        q = cloneQD.BuildSQL(_DTB, _LDG)
        For Each i As String In cloneQD.DetectAdhocParams
            q = q.Replace(i, cloneQD.Filters.getFieldByCode(i, False).FilterFromDBValue)
        Next
        ' In SQL debug mode the final statement is copied to the clipboard. Clipboard errors are
        ' ignored so debugging never blocks the load.
        If SettingsProvider._SQLDebugMode Then
            Try
                Clipboard.Clear()
                Clipboard.SetText(q)
            Catch ex As Exception

            End Try
        End If
        ' Blank SQL means there is nothing to run. The user is told no data was found and the grid
        ' keeps its previous DataSource.
        If String.IsNullOrEmpty(q.Trim) Then
            ConfirmDialog.Confirm(SatResourceProxy.ResStr("NoDataFound"))
            Return
        End If
        Try
            Dim strConn As String = pQD.MyDedicatedConStr
            If Not String.IsNullOrEmpty(strConn) Then
                Dim server As String = String.Empty
                Dim db As String = String.Empty
                CONInfo.BreakDownConString(strConn, server, db, Nothing, Nothing, Nothing, Nothing)
                Me.Text = String.Format("Run {0}@{1}.{2}", pQD.QdId, server, db)
            End If
            ' The query runs on the QD's dedicated connection string, which may be empty.
            Dim tb As DataTable = velvatix.Helper.SQLCommander.Extract(q, pQD.MyDedicatedConStr, 0)
            Dim rowCount As Integer = tb.Rows.Count
            cloneQD.DecorateTable(tb)
            ' Example: 120 rows extracted and 100 left after DecorateTable gives _hiddenRows = 20,
            ' which Refresh then reports.
            _hiddenRows = rowCount - tb.Rows.Count
            ' Formula columns are added after the count so they cannot affect it, and before
            ' binding so the grid builds columns for them.
            cloneQD.AddFormularColumns(tb)
            Me.GridEX1.DataSource = tb
        Catch ex As Exception
            ' The failure goes to BusinessRuleStop with the original message on a new line; the
            ' grid keeps its previous data.
            ExceptionThower.BusinessRuleStop("LoadDataFromQD failed {0}{1}", Environment.NewLine, ex.Message)
            Return
        End Try


    End Sub
    ''' <summary>
    ''' Shows the hidden-row count from the last load only when it is positive, with the same
    ''' message the Refresh command uses.
    ''' </summary>
    Public Sub RefreshUIPart()
        If _hiddenRows > 0 Then
            ConfirmDialog.Confirm(SatResourceProxy.ResStr("Number of hidden rows : {0}"), _hiddenRows)
        End If
    End Sub
    ''' <summary>
    ''' Runs after a field is added. It reloads the data, rebuilds the columns with default
    ''' decoration (no saved layout is reapplied), turns on the automatic filter row, clears filters
    ''' and auto-sizes columns. Errors are both shown and logged.
    ''' </summary>
    Private Sub Reload()
        Try
            LoadDataFromQD(_QD)
            GridEX1.RetrieveStructure()
            GridExDecor.DecorQDEXGrid(GridEX1)
            GridEX1.FilterMode = GridEX.FilterMode.Automatic
            GridExDecor.RemoveAllFilters(GridEX1)
            Me.GridEX1.AutoSizeColumns()
            ' Columns are sorted by AggregateFunction, then by current Position, and each one gets
            ' its index in that list as its new Position. Columns sharing an aggregate function
            ' therefore end up side by side, in their previous relative order.
            Dim orderedlist As List(Of GridEX.GridEXColumn) = (From col As GridEX.GridEXColumn In Me.GridEX1.RootTable.Columns Order By col.AggregateFunction, col.Position).ToList()
            For Each col As GridEX.GridEXColumn In orderedlist
                col.Position = orderedlist.IndexOf(col)
            Next
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region
#Region "Commands"

    ''' <summary>
    ''' Dispatches commands by name from the context menu and the toolbar buttons; a name that
    ''' matches no case does nothing. Any exception is shown and logged, so a failed command never
    ''' closes the form.
    ''' </summary>
    Protected Sub RouteCommand(ByVal cmd As String)
        Try
            Select Case cmd
                Case "cmnSaveLayout"
                    ' Layout commands act only when the QD exists in storage, so an unsaved or
                    ' drill-down QD silently ignores them.
                    If _QD IsNot Nothing AndAlso BO.SQLBuilder.QD.Exists(_QD.QdId) Then
                        ' The current grid layout is serialised into a memory stream that
                        ' _QD.SaveLayout stores.
                        Dim tempMs As New MemoryStream
                        Me.GridEX1.SaveLayoutFile(tempMs)
                        _QD.SaveLayout(tempMs)
                        Return
                    End If
                Case "cmnResetLayout"
                    If _QD IsNot Nothing AndAlso BO.SQLBuilder.QD.Exists(_QD.QdId) Then

                        ' Clearing Layout in memory as well means a later Load of this QD object
                        ' skips layout loading and uses default decoration. The grid now on screen
                        ' is left as it is.
                        _QD.ResetLayout()
                        _QD.Layout = String.Empty
                        Return
                    End If
                Case "Refresh"
                    ' Refresh reloads rows into the existing columns without rebuilding or
                    ' redecorating them, then reports any hidden rows.
                    LoadDataFromQD(_QD)
                    Me.GridEX1.Refetch()
                    If _hiddenRows > 0 Then
                        ConfirmDialog.Confirm(SatResourceProxy.ResStr("Number of hidden rows : {0}"), _hiddenRows)
                    End If
                    Return
                ' Matches either the literal "Print" command or the print button's name, so the
                ' menu and the toolbar share this path.
                Case "Print", Me.btnPrint.Name
                    Dim tmpExporter As New GridEXExporter(GridEX1, _QD)
                    tmpExporter.ExportToHTML(Nothing, True)
                    Return
                Case Me.btnNoFilter.Name
                    GridExDecor.RemoveAllFilters(GridEX1)
                    Return
                Case Me.btnDocument.Name
                    ' Needs a QD, a grid with rows and a current row; otherwise it returns without
                    ' a message.
                    If _QD Is Nothing Then Return
                    If GridEX1 Is Nothing OrElse GridEX1.RootTable Is Nothing OrElse GridEX1.RowCount <= 0 Then
                        Return
                    End If
                    If GridEX1.CurrentRow Is Nothing Then Return
                    Dim params As New List(Of String)
                    ' Column keys are collected once, so each check below looks at the grid's
                    ' columns and not the row's data.
                    Dim cols = (From c As GridEX.GridEXColumn In Me.GridEX1.RootTable.Columns Select c.Key).ToList()
                    If cols.Contains("TREFERENCE") Then
                        ' Values are added in this fixed order, not in column position order, and
                        ' only for columns the grid actually has.
                        params.Add(GridEX1.CurrentRow.Cells("TREFERENCE").Value.ToString.Trim)
                    End If
                    If cols.Contains("MVMNT_REF") Then
                        params.Add(GridEX1.CurrentRow.Cells("MVMNT_REF").Value.ToString.Trim)
                    End If
                    ' Each ANAL_ column contributes its code, "#" and the trimmed value; e.g.
                    ' ANAL_T3 holding " X12 " adds "T3#X12".
                    If cols.Contains("ANAL_T0") Then
                        params.Add("T0#" & GridEX1.CurrentRow.Cells("ANAL_T0").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T1") Then
                        params.Add("T1#" & GridEX1.CurrentRow.Cells("ANAL_T1").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T2") Then
                        params.Add("T2#" & GridEX1.CurrentRow.Cells("ANAL_T2").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T3") Then
                        params.Add("T3#" & GridEX1.CurrentRow.Cells("ANAL_T3").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T4") Then
                        params.Add("T4#" & GridEX1.CurrentRow.Cells("ANAL_T4").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T5") Then
                        params.Add("T5#" & GridEX1.CurrentRow.Cells("ANAL_T5").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T6") Then
                        params.Add("T6#" & GridEX1.CurrentRow.Cells("ANAL_T6").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T7") Then
                        params.Add("T7#" & GridEX1.CurrentRow.Cells("ANAL_T7").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T8") Then
                        params.Add("T8#" & GridEX1.CurrentRow.Cells("ANAL_T8").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_T9") Then
                        params.Add("T9#" & GridEX1.CurrentRow.Cells("ANAL_T9").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M0") Then
                        params.Add("M0#" & GridEX1.CurrentRow.Cells("ANAL_M0").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M1") Then
                        params.Add("M1#" & GridEX1.CurrentRow.Cells("ANAL_M1").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M2") Then
                        params.Add("M2#" & GridEX1.CurrentRow.Cells("ANAL_M2").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M3") Then
                        params.Add("M3#" & GridEX1.CurrentRow.Cells("ANAL_M3").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M4") Then
                        params.Add("M4#" & GridEX1.CurrentRow.Cells("ANAL_M4").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M5") Then
                        params.Add("M5#" & GridEX1.CurrentRow.Cells("ANAL_M5").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M6") Then
                        params.Add("M6#" & GridEX1.CurrentRow.Cells("ANAL_M6").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M7") Then
                        params.Add("M7#" & GridEX1.CurrentRow.Cells("ANAL_M7").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M8") Then
                        params.Add("M8#" & GridEX1.CurrentRow.Cells("ANAL_M8").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_M9") Then
                        params.Add("M9#" & GridEX1.CurrentRow.Cells("ANAL_M9").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F0") Then
                        params.Add("F0#" & GridEX1.CurrentRow.Cells("ANAL_F0").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F1") Then
                        params.Add("F1#" & GridEX1.CurrentRow.Cells("ANAL_F1").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F2") Then
                        params.Add("F2#" & GridEX1.CurrentRow.Cells("ANAL_F2").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F3") Then
                        params.Add("F3#" & GridEX1.CurrentRow.Cells("ANAL_F3").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F4") Then
                        params.Add("F4#" & GridEX1.CurrentRow.Cells("ANAL_F4").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F5") Then
                        params.Add("F5#" & GridEX1.CurrentRow.Cells("ANAL_F5").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F6") Then
                        params.Add("F6#" & GridEX1.CurrentRow.Cells("ANAL_F6").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F7") Then
                        params.Add("F7#" & GridEX1.CurrentRow.Cells("ANAL_F7").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F8") Then
                        params.Add("F8#" & GridEX1.CurrentRow.Cells("ANAL_F8").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_F9") Then
                        params.Add("F9#" & GridEX1.CurrentRow.Cells("ANAL_F9").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I0") Then
                        params.Add("I0#" & GridEX1.CurrentRow.Cells("ANAL_I0").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I1") Then
                        params.Add("I1#" & GridEX1.CurrentRow.Cells("ANAL_I1").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I2") Then
                        params.Add("I2#" & GridEX1.CurrentRow.Cells("ANAL_I2").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I3") Then
                        params.Add("I3#" & GridEX1.CurrentRow.Cells("ANAL_I3").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I4") Then
                        params.Add("I4#" & GridEX1.CurrentRow.Cells("ANAL_I4").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I5") Then
                        params.Add("I5#" & GridEX1.CurrentRow.Cells("ANAL_I5").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I6") Then
                        params.Add("I6#" & GridEX1.CurrentRow.Cells("ANAL_I6").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I7") Then
                        params.Add("I7#" & GridEX1.CurrentRow.Cells("ANAL_I7").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I8") Then
                        params.Add("I8#" & GridEX1.CurrentRow.Cells("ANAL_I8").Value.ToString.Trim)
                    End If
                    If cols.Contains("ANAL_I9") Then
                        params.Add("I9#" & GridEX1.CurrentRow.Cells("ANAL_I9").Value.ToString.Trim)
                    End If
                    ' These last five codes are added as plain trimmed values with no prefix, like
                    ' TREFERENCE and MVMNT_REF.
                    If cols.Contains("ACCNT_CODE") Then
                        params.Add(GridEX1.CurrentRow.Cells("ACCNT_CODE").Value.ToString.Trim)
                    End If
                    If cols.Contains("ADD_CODE") Then
                        params.Add(GridEX1.CurrentRow.Cells("ADD_CODE").Value.ToString.Trim.Trim)
                    End If
                    If cols.Contains("ASSET_CODE") Then
                        params.Add(GridEX1.CurrentRow.Cells("ASSET_CODE").Value.ToString.Trim)
                    End If
                    If cols.Contains("ITEM_CODE") Then
                        params.Add(GridEX1.CurrentRow.Cells("ITEM_CODE").Value.ToString.Trim)
                    End If
                    If cols.Contains("JRNAL_TYPE") Then
                        params.Add(GridEX1.CurrentRow.Cells("JRNAL_TYPE").Value.ToString.Trim)
                    End If
                    ' The collected values and the entity code become the document query. Any
                    ' matches are listed in a modal dialog, otherwise the user gets a message.
                    Dim sqlQuery As String = Analyser.SQLSelectDocByReference(params, _DTB)
                    Dim dols As BO.DM.DOLs = BO.DM.DOLs.GetDOLs(sqlQuery)
                    If dols.Count > 0 Then
                        Using vw As New DocListDlg(dols)
                            vw.ShowDialog()
                        End Using
                    Else
                        ConfirmDialog.Confirm("No documents found")
                    End If

            End Select
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region
#Region "Event Handlers"

    ''' <summary>
    ''' Layout commands go to RouteCommand. For drill-down, sender must be a Dictionary(Of String,
    ''' String); it is passed to GetDrillDownQD, and the result opens in a new modal AnalyserUI with
    ''' the same entity and ledger, so drill-downs can nest. Errors are only logged.
    ''' </summary>
    Private Sub CmsGridEx1_MenuItemSelected(ByVal sender As Object, ByVal cmd As String)
        Try
            Select Case cmd
                Case "cmnSaveLayout", "cmnResetLayout"
                    RouteCommand(cmd)
                    Return
                Case "cmnDrillDown"
                    Dim tmpQD As BO.SQLBuilder.QD = _QD.GetDrillDownQD(CType(sender, Dictionary(Of String, String)))
                    Using vw As New AnalyserUI(tmpQD, _DTB, _LDG)
                        vw.ShowDialog()
                    End Using

            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting on hover makes the node under the pointer the selected one before any drag or
    ''' double-click.
    ''' </summary>
    Private Sub TreeView1_NodeMouseHover(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseHoverEventArgs) Handles TreeView1.NodeMouseHover
        TreeView1.SelectedNode = e.Node
    End Sub

    ''' <summary>
    ''' Only fields whose FType is not "S" can be dragged. The Field itself is the drag payload,
    ''' which the grid's DragEnter and DragDrop handlers expect.
    ''' </summary>
    Private Sub TreeView1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeView1.ItemDrag
        Dim nd As Object = e.Item
        If nd IsNot Nothing AndAlso CType(nd.Tag, BO.SQLBuilder.Field).FType <> "S" Then
            TreeView1.DoDragDrop(nd.Tag, DragDropEffects.Move Or DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' A double-clicked non-"S" field is added to _QD. Reload runs whenever a node was hit, even if
    ''' nothing was added, and any error is swallowed.
    ''' </summary>
    Private Sub TreeView1_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TreeView1.DoubleClick
        Try
            Dim selectedNode As TreeNode = TreeView1.GetNodeAt(e.X, e.Y)
            If selectedNode IsNot Nothing Then
                If CType(selectedNode.Tag, BO.SQLBuilder.Field).FType <> "S" Then
                    _QD.AddSelectedField(CType(selectedNode.Tag, BO.SQLBuilder.Field))
                End If
                Reload()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The grid accepts a drop only when the data carries a Field object, which keeps other drags
    ''' out of DragDrop.
    ''' </summary>
    Private Sub DataGridViewSelected_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridEX1.DragEnter
        If (e.Data.GetDataPresent(GetType(Global.velvatix.BO.SQLBuilder.Field))) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' The dropped Field is added to _QD itself and the grid is rebuilt by Reload. Failures are
    ''' shown and logged.
    ''' </summary>
    Private Sub DataGridViewFilters_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridEX1.DragDrop
        Try
            _QD.AddSelectedField(e.Data.GetData(GetType(Global.velvatix.BO.SQLBuilder.Field)))
            Reload()
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
            TextLogger.Log(ex)
        End Try
    End Sub
    Private Sub GridEX1_ColumnVisibleChanged(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.ColumnActionEventArgs) Handles GridEX1.ColumnVisibleChanged
    End Sub

    ''' <summary>
    ''' One handler serves the print, no-filter and document buttons; each button's Name is the
    ''' command RouteCommand matches.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click, btnNoFilter.Click, btnDocument.Click
        RouteCommand(CType(sender, ToolStripButton).Name)
    End Sub
#End Region


    ''' <summary>
    ''' The wired menu handler sends drill-down to CmsGridEx1_MenuItemSelected, and every other
    ''' command, layout ones included, straight to RouteCommand.
    ''' </summary>
    Private Sub CmsGridEx1_MenuItemSelected1(ByVal sender As Object, ByVal cmd As String) Handles CmsGridEx1.MenuItemSelected
        If cmd = "cmnDrillDown" Then CmsGridEx1_MenuItemSelected(sender, cmd) Else RouteCommand(cmd)
    End Sub
End Class
