' Shows the rows that a TT_VELSARIA extracts in a Janus grid, next to a tree of the fields from
' its Source. The user can add fields from the tree or hide grid columns; each such change edits
' the field selection and then calls Reload, which extracts again through a clone of MyQD for the
' stored entity and ledger. GetAnalyser and ShowGrid resolve DTB and LDG either through the
' _IsCellAddress delegate or from the current velvatix context, then bind the extract to the grid.
' The Load handler styles the grid and the toolbar. The document button searches for documents
' linked to the values in the current row, using the SQL built by SQLSelectDocByReference.
Imports ComponentFactory.Krypton.Toolkit
Imports Janus.Windows.GridEX
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper.StrUtilities
Public Class Analyser
    ''' <summary>
    ''' The constructor is private, so instances come only from GetAnalyser or ShowGrid, which fill
    ''' _DTB, _LDG and dt before the form loads; the skin manager is shared with VELSARIA.Skin.
    ''' </summary>
    Private Sub New(ByVal pTT_VELSARIA As TT_VELSARIA)
        InitializeComponent()
        Me.TopMost = True
        _TT_VELSARIA = pTT_VELSARIA
        Me.KryptonManager1 = VELSARIA.Skin.KryptonManager1
    End Sub
    ''' <summary>
    ''' Source of the query definition (MyQD), the field tree (Source), the selected fields and the
    ''' cell address; every reload and search reads from it.
    ''' </summary>
    Private _TT_VELSARIA As TT_VELSARIA
    ''' <summary>
    ''' Read only by the factory error handlers, which put it on the clipboard when it is not empty.
    ''' </summary>
    Private _sqltext As String = String.Empty
    ''' <summary>
    ''' Resolved entity code; used by Reload, the context menu, the window title and the print
    ''' subtitle.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _LDG As String = String.Empty

    ''' <summary>
    ''' Builds and binds the form without showing it; after an error the message box lists MyQD's
    ''' broken rules and the form is still returned, possibly with dt unset.
    ''' </summary>
    Public Shared Function GetAnalyser(ByVal pTT_VELSARIA As TT_VELSARIA, Optional ByVal LoadSkin As Boolean = True) As Analyser
        If LoadSkin Then
            Skin.LoadDefaultSkin()
        End If
        Dim objE As New Analyser(pTT_VELSARIA)

        Try
            ' When the delegate is set, it receives the raw DTB and LDG together with the form
            ' fields, and the results are also put into the Csla client context under the keys
            ' "DTB" and "LDG".
            If Not pTT_VELSARIA._IsCellAddress Is Nothing Then
                pTT_VELSARIA._IsCellAddress(pTT_VELSARIA.DTB, objE._DTB)
                Csla.ApplicationContext.ClientContext("DTB") = objE._DTB
                pTT_VELSARIA._IsCellAddress(pTT_VELSARIA.LDG, objE._LDG)
                Csla.ApplicationContext.ClientContext("LDG") = objE._LDG
            Else
                ' Fallback path: the values come from the current velvatix context and the client
                ' context is left unchanged.
                objE._DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                objE._LDG = velvatix.Helper.Context.velvatixContext.CurrentLDG
            End If
            objE.dt = pTT_VELSARIA.Extract
            objE.BindingSource1.DataSource = objE.dt
            ' RetrieveStructure rebuilds the grid columns from the newly bound table, so it must
            ' run after the DataSource is assigned.
            objE.GridEX1.RetrieveStructure()
        Catch ex As Exception
            MessageBox.Show(ex.Message & " " & pTT_VELSARIA.MyQD.BrokenRules())
            Clipboard.Clear()
            If Not String.IsNullOrEmpty(objE._sqltext) Then Clipboard.SetText(objE._sqltext)
        End Try

        Return objE
    End Function
    Public dt As DataTable
    ''' <summary>
    ''' Same setup as GetAnalyser, but the form is shown modally and disposed by Using once it
    ''' closes. If an exception occurs, no Return is reached, so the function yields the default
    ''' DialogResult (None).
    ''' </summary>
    Public Shared Function ShowGrid(ByVal pTT_VELSARIA As TT_VELSARIA, Optional ByVal LoadSkin As Boolean = True) As DialogResult
        If LoadSkin Then
            Skin.LoadDefaultSkin()
        End If
        Using objE As New Analyser(pTT_VELSARIA)

            Try
                If Not pTT_VELSARIA._IsCellAddress Is Nothing Then
                    pTT_VELSARIA._IsCellAddress(pTT_VELSARIA.DTB, objE._DTB)
                    Csla.ApplicationContext.ClientContext("DTB") = objE._DTB
                    pTT_VELSARIA._IsCellAddress(pTT_VELSARIA.LDG, objE._LDG)
                    Csla.ApplicationContext.ClientContext("LDG") = objE._LDG
                Else
                    objE._DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                    objE._LDG = velvatix.Helper.Context.velvatixContext.CurrentLDG
                End If
                objE.dt = pTT_VELSARIA.Extract
                objE.BindingSource1.DataSource = objE.dt
                objE.GridEX1.RetrieveStructure()
                ' The pivot button closes the form with Retry, so callers can tell that request
                ' apart from a normal close.
                Return objE.ShowDialog()
            Catch ex As Exception
                MessageBox.Show(ex.Message & " " & pTT_VELSARIA.MyQD.BrokenRules())
                Clipboard.Clear()
                If Not String.IsNullOrEmpty(objE._sqltext) Then Clipboard.SetText(objE._sqltext)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Only the "Print" command is handled here; it reuses the print button handler, and other
    ''' commands fall through with no effect.
    ''' </summary>
    Private Sub CmsGridEx1_MenuItemSelected(ByVal sender As Object, ByVal cmd As String) Handles CmsGridEx1.MenuItemSelected
        Select Case cmd
            Case "Print"
                btnPrint_Click(Nothing, Nothing)
        End Select
    End Sub

    Private Sub Analyser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Failures in the grid and tree setup are swallowed, so localisation, toolbar styling and
        ' the title below still run.
        Try
            GridExDecor.DecorQDEXGrid(GridEX1)
            GridEX1.FilterMode = FilterMode.Automatic
            GridExDecor.RemoveAllFilters(GridEX1)
            GridEX1.AutoSizeColumns()
            ' Columns(0) throws when the grid has no columns; the surrounding Catch absorbs that.
            Dim colH As GridEXColumn = GridEX1.RootTable.Columns(0)
            ' A Count-aggregate column at the front is moved to the end; with 5 columns it gets
            ' position 4.
            If colH.AggregateFunction = Janus.Windows.GridEX.AggregateFunction.Count Then
                colH.Position = GridEX1.RootTable.Columns.Count - 1
            End If
            TreeViewLoader.doLoad(TreeView1, _TT_VELSARIA.Source)
            ' Nz puts an empty string in place of a missing cell address.
            TextExtra = Nz(_TT_VELSARIA.MyCellAddress, String.Empty)
        Catch ex As Exception
        End Try
        Localization.Localize(Me)
        ' Every button first gets unscaled images placed before the text, and then the saved
        ' settings override that.
        For Each itm As ToolStripItem In ToolStrip1.Items
            If TypeOf itm Is ToolStripButton Then
                Dim btn As ToolStripButton = itm
                btn.ImageScaling = ToolStripItemImageScaling.None
                btn.TextImageRelation = TextImageRelation.ImageBeforeText
            End If
        Next
        ' The mode is applied before the size, so for ImageScaling the size setting wins when both
        ' set it (for example cmPicOnly followed by cmSmallButton gives SizeToFit).
        DecorateActionBar(SettingsProvider._ActionBarMode)
        DecorateActionBar(SettingsProvider._ActionBarSize)
        ' The context menu gets the same entity and ledger as the grid, so its actions work on the
        ' data shown.
        CmsGridEx1._dtb = _DTB
        CmsGridEx1._ldg = _LDG
        Me.Icon = velvatix.Helper.SatResourceProxy.ResIco("QDEX")
        Me.Text = String.Format("Analyse formular in Entity {0}- Ledger {1}", _DTB, _LDG)
    End Sub


    ''' <summary>
    ''' Called after every change to the selection. It extracts through MyQD.Clone with the form's
    ''' own _DTB and _LDG instead of TT_VELSARIA.Extract. RetrieveStructure discards the earlier
    ''' column setup, so the decoration, filter reset, autosize and count-column move from Load are
    ''' all repeated. Errors are shown and logged here, unlike in Load.
    ''' </summary>
    Private Sub Reload()
        Try
            Me.dt = _TT_VELSARIA.MyQD.Clone.Extract(_DTB, _LDG)
            Me.BindingSource1.DataSource = Me.dt
            Me.GridEX1.RetrieveStructure()
            Me.GridEX1.Refetch()
            GridExDecor.DecorQDEXGrid(GridEX1)
            GridEX1.FilterMode = FilterMode.Automatic
            GridExDecor.RemoveAllFilters(GridEX1)
            GridEX1.AutoSizeColumns()
            Dim colH As GridEXColumn = GridEX1.RootTable.Columns(0)
            If colH.AggregateFunction = Janus.Windows.GridEX.AggregateFunction.Count Then
                colH.Position = GridEX1.RootTable.Columns.Count - 1
            End If
        Catch ex As Exception
            ConfirmDialog.ShowError(ex)
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Empty or Nothing commands are ignored, unknown commands change nothing, and only
    ''' ToolStripButton items are touched; errors are logged only.
    ''' </summary>
    Private Sub DecorateActionBar(ByVal cmd As String)
        If String.IsNullOrEmpty(cmd) Then Exit Sub
        Try
            For Each itm As ToolStripItem In ToolStrip1.Items
                If TypeOf itm Is ToolStripButton Then
                    Dim btn As ToolStripButton = itm
                    Select Case cmd
                        Case "cmLargeButton"
                            btn.ImageScaling = ToolStripItemImageScaling.None
                        Case "cmSmallButton"
                            btn.ImageScaling = ToolStripItemImageScaling.SizeToFit
                        Case "cmPicLeft"
                            btn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                            CType(itm, ToolStripButton).TextImageRelation = TextImageRelation.ImageBeforeText
                        Case "cmPicAbove"
                            btn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                            btn.TextImageRelation = TextImageRelation.ImageAboveText
                        Case "cmPicOnly"
                            btn.ImageScaling = ToolStripItemImageScaling.None
                            btn.DisplayStyle = ToolStripItemDisplayStyle.Image
                        Case "cmTextOnly"
                            btn.DisplayStyle = ToolStripItemDisplayStyle.Text
                    End Select
                End If
            Next
        Catch ex As Exception
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            ' The title carries the cell address and the subtitle the resolved entity;
            ' ExportToHTML gets Nothing as its first argument, and any export error is ignored.
            Dim exporter As New GridEXExporter(String.Format("Analyse value at cell {0}", _TT_VELSARIA.MyCellAddress), String.Format("Entity {0}", _DTB), GridEX1)
            exporter.ExportToHTML(Nothing, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnPivoting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPivoting.Click
        ' Setting DialogResult before Close makes ShowDialog in ShowGrid return Retry.
        DialogResult = Windows.Forms.DialogResult.Retry
        Me.Close()
    End Sub

    Private Sub btnDocument_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocument.Click
        Try
            ' TopMost is turned off so the document list can appear above this form; the Finally
            ' block turns it back on, even after the early Exit Sub guards.
            Me.TopMost = False
            If _TT_VELSARIA Is Nothing Then Exit Sub
            If GridEX1 Is Nothing Then Exit Sub
            If GridEX1.RootTable Is Nothing Then Exit Sub
            ' Without rows or a current row there is nothing to search for, so the method leaves
            ' quietly.
            If GridEX1.RowCount <= 0 Then Exit Sub
            If GridEX1.CurrentRow Is Nothing Then Exit Sub
            Dim listSearch As New List(Of String)
            ' Column keys are compared case-sensitively, and only columns present in the grid add
            ' to the search list.
            Dim fields = (From col As GridEXColumn In GridEX1.RootTable.Columns Select col.Key).ToList
            ' Reference and code columns are added as raw values, while analysis columns get their
            ' code as a prefix.
            If fields.Contains("TREFERENCE") Then listSearch.Add(GridEX1.CurrentRow.Cells("TREFERENCE").Value.ToString) 'each line of DOC can have more than one TRef. 
            If fields.Contains("MVMNT_REF") Then listSearch.Add(GridEX1.CurrentRow.Cells("MVMNT_REF").Value.ToString)
            ' For example, ANAL_T0 holding "NORTH" adds "T0#NORTH"; the list order follows these
            ' lines.
            If fields.Contains("ANAL_T0") Then listSearch.Add("T0#" & GridEX1.CurrentRow.Cells("ANAL_T0").Value.ToString)
            If fields.Contains("ANAL_T1") Then listSearch.Add("T1#" & GridEX1.CurrentRow.Cells("ANAL_T1").Value.ToString)
            If fields.Contains("ANAL_T2") Then listSearch.Add("T2#" & GridEX1.CurrentRow.Cells("ANAL_T2").Value.ToString)
            If fields.Contains("ANAL_T3") Then listSearch.Add("T3#" & GridEX1.CurrentRow.Cells("ANAL_T3").Value.ToString)
            If fields.Contains("ANAL_T4") Then listSearch.Add("T4#" & GridEX1.CurrentRow.Cells("ANAL_T4").Value.ToString)
            If fields.Contains("ANAL_T5") Then listSearch.Add("T5#" & GridEX1.CurrentRow.Cells("ANAL_T5").Value.ToString)
            If fields.Contains("ANAL_T6") Then listSearch.Add("T6#" & GridEX1.CurrentRow.Cells("ANAL_T6").Value.ToString)
            If fields.Contains("ANAL_T7") Then listSearch.Add("T7#" & GridEX1.CurrentRow.Cells("ANAL_T7").Value.ToString)
            If fields.Contains("ANAL_T8") Then listSearch.Add("T8#" & GridEX1.CurrentRow.Cells("ANAL_T8").Value.ToString)
            If fields.Contains("ANAL_T9") Then listSearch.Add("T9#" & GridEX1.CurrentRow.Cells("ANAL_T9").Value.ToString)
            If fields.Contains("ANAL_M0") Then listSearch.Add("M0#" & GridEX1.CurrentRow.Cells("ANAL_M0").Value.ToString)
            If fields.Contains("ANAL_M1") Then listSearch.Add("M1#" & GridEX1.CurrentRow.Cells("ANAL_M1").Value.ToString)
            If fields.Contains("ANAL_M2") Then listSearch.Add("M2#" & GridEX1.CurrentRow.Cells("ANAL_M2").Value.ToString)
            If fields.Contains("ANAL_M3") Then listSearch.Add("M3#" & GridEX1.CurrentRow.Cells("ANAL_M3").Value.ToString)
            If fields.Contains("ANAL_M4") Then listSearch.Add("M4#" & GridEX1.CurrentRow.Cells("ANAL_M4").Value.ToString)
            If fields.Contains("ANAL_M5") Then listSearch.Add("M5#" & GridEX1.CurrentRow.Cells("ANAL_M5").Value.ToString)
            If fields.Contains("ANAL_M6") Then listSearch.Add("M6#" & GridEX1.CurrentRow.Cells("ANAL_M6").Value.ToString)
            If fields.Contains("ANAL_M7") Then listSearch.Add("M7#" & GridEX1.CurrentRow.Cells("ANAL_M7").Value.ToString)
            If fields.Contains("ANAL_M8") Then listSearch.Add("M8#" & GridEX1.CurrentRow.Cells("ANAL_M8").Value.ToString)
            If fields.Contains("ANAL_M9") Then listSearch.Add("M9#" & GridEX1.CurrentRow.Cells("ANAL_M9").Value.ToString)
            If fields.Contains("ANAL_F0") Then listSearch.Add("F0#" & GridEX1.CurrentRow.Cells("ANAL_F0").Value.ToString)
            If fields.Contains("ANAL_F1") Then listSearch.Add("F1#" & GridEX1.CurrentRow.Cells("ANAL_F1").Value.ToString)
            If fields.Contains("ANAL_F2") Then listSearch.Add("F2#" & GridEX1.CurrentRow.Cells("ANAL_F2").Value.ToString)
            If fields.Contains("ANAL_F3") Then listSearch.Add("F3#" & GridEX1.CurrentRow.Cells("ANAL_F3").Value.ToString)
            If fields.Contains("ANAL_F4") Then listSearch.Add("F4#" & GridEX1.CurrentRow.Cells("ANAL_F4").Value.ToString)
            If fields.Contains("ANAL_F5") Then listSearch.Add("F5#" & GridEX1.CurrentRow.Cells("ANAL_F5").Value.ToString)
            If fields.Contains("ANAL_F6") Then listSearch.Add("F6#" & GridEX1.CurrentRow.Cells("ANAL_F6").Value.ToString)
            If fields.Contains("ANAL_F7") Then listSearch.Add("F7#" & GridEX1.CurrentRow.Cells("ANAL_F7").Value.ToString)
            If fields.Contains("ANAL_F8") Then listSearch.Add("F8#" & GridEX1.CurrentRow.Cells("ANAL_F8").Value.ToString)
            If fields.Contains("ANAL_F9") Then listSearch.Add("F9#" & GridEX1.CurrentRow.Cells("ANAL_F9").Value.ToString)
            If fields.Contains("ANAL_I0") Then listSearch.Add("I0#" & GridEX1.CurrentRow.Cells("ANAL_I0").Value.ToString)
            If fields.Contains("ANAL_I1") Then listSearch.Add("I1#" & GridEX1.CurrentRow.Cells("ANAL_I1").Value.ToString)
            If fields.Contains("ANAL_I2") Then listSearch.Add("I2#" & GridEX1.CurrentRow.Cells("ANAL_I2").Value.ToString)
            If fields.Contains("ANAL_I3") Then listSearch.Add("I3#" & GridEX1.CurrentRow.Cells("ANAL_I3").Value.ToString)
            If fields.Contains("ANAL_I4") Then listSearch.Add("I4#" & GridEX1.CurrentRow.Cells("ANAL_I4").Value.ToString)
            If fields.Contains("ANAL_I5") Then listSearch.Add("I5#" & GridEX1.CurrentRow.Cells("ANAL_I5").Value.ToString)
            If fields.Contains("ANAL_I6") Then listSearch.Add("I6#" & GridEX1.CurrentRow.Cells("ANAL_I6").Value.ToString)
            If fields.Contains("ANAL_I7") Then listSearch.Add("I7#" & GridEX1.CurrentRow.Cells("ANAL_I7").Value.ToString)
            If fields.Contains("ANAL_I8") Then listSearch.Add("I8#" & GridEX1.CurrentRow.Cells("ANAL_I8").Value.ToString)
            If fields.Contains("ANAL_I9") Then listSearch.Add("I9#" & GridEX1.CurrentRow.Cells("ANAL_I9").Value.ToString)
            If fields.Contains("ACCNT_CODE") Then listSearch.Add(GridEX1.CurrentRow.Cells("ACCNT_CODE").Value.ToString)
            If fields.Contains("ADD_CODE") Then listSearch.Add(GridEX1.CurrentRow.Cells("ADD_CODE").Value.ToString)
            If fields.Contains("ASSET_CODE") Then listSearch.Add(GridEX1.CurrentRow.Cells("ASSET_CODE").Value.ToString)
            If fields.Contains("ITEM_CODE") Then listSearch.Add(GridEX1.CurrentRow.Cells("ITEM_CODE").Value.ToString)
            If fields.Contains("JRNAL_TYPE") Then listSearch.Add(GridEX1.CurrentRow.Cells("JRNAL_TYPE").Value.ToString)
            ' The search uses TT_VELSARIA.DTB directly, not the _DTB resolved for the grid.
            Dim sql As String = SQLSelectDocByReference(listSearch, _TT_VELSARIA.DTB)
            Dim dols As velvatix.BO.DM.DOLs = velvatix.BO.DM.DOLs.GetDOLs(sql)
            ' Zero matches shows a message instead of an empty dialog.
            If dols.Count > 0 Then
                Using dlg As New DocListDlg(dols)
                    dlg.ShowDialog()
                End Using
            Else
                ConfirmDialog.Confirm("No documents found")
            End If
        Catch ex As Exception

        Finally
            Me.TopMost = True
        End Try

    End Sub
    ''' <summary>
    ''' Each reference is trimmed, has its single quotes doubled and is wrapped in quotes; for
    ''' example, "AB" and "O'K " become 'AB','O''K'. An empty list leaves the criteria as '', so IN
    ''' ('') still forms valid SQL. A pDTB of Nothing becomes an empty string.
    ''' </summary>
    Friend Shared Function SQLSelectDocByReference(ByVal Reference As List(Of String), ByVal pDTB As String) As String
        Dim ns As XNamespace = XNamespace.Get("")
        Dim XName As XName = ns.GetName("Script")
        Dim criteria As String = "''"
        Dim QuotedReference() As String = (From str As String In Reference Select String.Format("'{0}'", str.Trim.Replace("'", "''"))).ToArray()
        If QuotedReference.Count > 0 Then
            criteria = String.Join(",", QuotedReference)
        End If
        ' The XElement only collects the text pieces; Value joins its text content into a single
        ' string.
        Dim xSCript As New XElement(XName)
        xSCript.Add(vbLf & "SELECT L.*, D.TITLE,D.KEYWORDS, D.COMMENTS FROM " _
                         & " velvatix_DOCLINK L LEFT OUTER JOIN velvatix_DOC D ON L.DOC_ID = D.ID WHERE [DTB] = '")
        xSCript.Add(If(pDTB, String.Empty).Replace("'", "''"))
        xSCript.Add("' AND [REFERENCE] IN (")
        xSCript.Add(criteria)
        xSCript.Add(")" & vbLf)
        Dim sql As String = xSCript.Value
        Return sql

    End Function


    Private Sub btnNoFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoFilter.Click
        GridExDecor.RemoveAllFilters(GridEX1)
    End Sub
    ''' <summary>
    ''' Selecting a node on hover means the node under the mouse is the selected one before any drag
    ''' starts.
    ''' </summary>
    Private Sub TreeView1_NodeMouseHover(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseHoverEventArgs) Handles TreeView1.NodeMouseHover
        TreeView1.SelectedNode = e.Node
    End Sub

    ''' <summary>
    ''' Only fields whose FType is not "S" can be dragged; a Tag that is not a Field makes the cast
    ''' throw.
    ''' </summary>
    Private Sub TreeView1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeView1.ItemDrag
        Dim nd As Object = e.Item
        If Not nd Is Nothing Then
            Dim str As String = CType(nd.Tag, Field).FType

            If (str <> "S") Then
                TreeView1.DoDragDrop(nd.Tag, (DragDropEffects.Copy Or DragDropEffects.Move))
            End If
        End If
    End Sub

    ''' <summary>
    ''' A non-"S" field is added to MyQD's selection; Reload runs for any node that was hit,
    ''' including "S" fields, and errors are swallowed.
    ''' </summary>
    Private Sub TreeView1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseDoubleClick
        Try
            Dim mynode As TreeNode = TreeView1.GetNodeAt(e.X, e.Y)
            If Not mynode Is Nothing Then
                Dim str As String = CType(mynode.Tag, Field).FType

                If (str <> "S") Then
                    _TT_VELSARIA.MyQD.AddSelectedField(CType(mynode.Tag, Field))
                    'if the fields is not a select field then add it to the result,Select field should not change the sql of QD
                End If
                Reload()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Accepts drags over the grid so that fields from the tree can be dropped on it.
    ''' </summary>
    Private Sub DataGridViewSelected_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridEX1.DragEnter

        If e.Data.GetDataPresent(GetType(Field)) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
        e.Effect = DragDropEffects.All
    End Sub

    ''' <summary>
    ''' The dropped Field is added to MyQD and the grid is extracted again; any error, including a
    ''' drop that carries no Field, is ignored.
    ''' </summary>
    Private Sub DataGridViewFilters_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles GridEX1.DragDrop
        Try

            _TT_VELSARIA.MyQD.AddSelectedField(e.Data.GetData(GetType(Field))) 'this makes the refetching of sql is necessary

            Reload()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs on any change to column visibility. Columns that match a group column by caption are
    ''' skipped, since they belong to grouping rather than to the selection.
    ''' </summary>
    Private Sub GridEX1_ColumnVisibleChanged(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.ColumnActionEventArgs) Handles GridEX1.ColumnVisibleChanged
        Try
            Dim b As Boolean = False
            For Each grp As GridEXGroup In GridEX1.RootTable.Groups
                If grp.Column.Caption = e.Column.Caption Then
                    b = True
                End If
            Next
            If b = False Then ' not a grp column.

                ' ToList takes the matches before any removal, so Selected is not changed while
                ' the query over it is still being enumerated.
                Dim q = (From f As Field In _TT_VELSARIA.Selected Where f.MyCode = e.Column.Key).ToList
                For Each f As Field In q
                    _TT_VELSARIA.Selected.Remove(f)
                Next
                ' Reload re-extracts without the removed fields, so the column disappears from the
                ' new structure.
                Reload()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
