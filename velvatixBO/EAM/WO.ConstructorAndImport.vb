Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.PI

Namespace EAM

    Partial Public Class WO

        ''' <summary>
        ''' Text fields start empty, the table suffix is the current business entity and every
        ''' child list starts empty, so a new order can be edited and saved at once.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
            _woNum = String.Empty : _taskNum = String.Empty : _hasFolowup = String.Empty
            _followupFromWo = String.Empty : _parentWo = String.Empty : _status = String.Empty
            _workType = String.Empty : _leadCraft = String.Empty : _descriptn = String.Empty
            _equNo = String.Empty : _location = String.Empty : _jobPlanNo = String.Empty
            _updatedBy = String.Empty : _pmNum = String.Empty : _hasChildren = String.Empty
            _historyFlag = String.Empty : _ctrNo = String.Empty : _convCode = String.Empty
            _vendor = String.Empty : _crewId = String.Empty : _supervisor = String.Empty
            _inspector = String.Empty : _observation = String.Empty : _pointNum = String.Empty
            _ncWo0 = String.Empty : _ncWo1 = String.Empty : _ncWo2 = String.Empty : _ncWo3 = String.Empty
            _ncWo4 = String.Empty : _ncWo5 = String.Empty : _ncWo6 = String.Empty : _ncWo7 = String.Empty
            _ncWo8 = String.Empty : _ncWo9 = String.Empty : _generatedForPo = String.Empty
            _woExtDesc1 = String.Empty : _woExtDesc2 = String.Empty : _woExtDesc3 = String.Empty
            _woExtDesc4 = String.Empty : _woExtDesc5 = String.Empty : _woNotes = String.Empty
            _reportedBy = String.Empty : _join = String.Empty
            ' Each child list is given this order as its parent, so lines added to it later can
            ' take the order's WoNum.
            _tasks = TSKList.NewTSKList(Me)
            _wpls = WPLList.NewWPLs(Me)
            _wpms = WPMList.NewWPMs(Me)
            _wpts = WPTList.NewWPTs(Me)
            _wals = WALList.NewWALList(Me)
            _wats = WATList.NewWATList(Me)
            ' Unlike the other child lists, this one is built without a reference to the order.
            _wams = IAList.NewIAList
        End Sub

#Region " Import "

        ''' <summary>
        ''' Adds one task per row whose join column holds this order's key.
        ''' </summary>
        Friend Sub ImportTaskTable(ByVal table As DataTable, ByVal key As String)
            ' RowsOf yields nothing when the table is Nothing or has no join column, so the loop
            ' then adds no tasks and raises no error.
            For Each row As DataRow In RowsOf(table, key)
                ' AddNew goes through the list's AddNewCore, so the line is created by the list
                ' before any cell is copied into it.
                Dim line As TSK = Tasks.AddNew
                ' The task number is written straight to the field, not through a property setter.
                ' The cell is passed through DNz with an empty default and then trimmed.
                If table.Columns.Contains("TaskNum") Then line._taskNum = StrUtilities.DNz(row("TaskNum"), String.Empty).Trim
                SetProperties(line, row)
            Next
        End Sub

        ''' <summary>
        ''' Each Import method follows the same pattern: one new line per matching row, with the
        ''' row's columns copied onto it by property name.
        ''' </summary>
        Friend Sub ImportWPLTable(ByVal table As DataTable, ByVal key As String)
            For Each row As DataRow In RowsOf(table, key)
                SetProperties(WPLs.AddNew, row)
            Next
        End Sub

        Friend Sub ImportWPMTable(ByVal table As DataTable, ByVal key As String)
            For Each row As DataRow In RowsOf(table, key)
                SetProperties(WPMs.AddNew, row)
            Next
        End Sub

        Friend Sub ImportWPTTable(ByVal table As DataTable, ByVal key As String)
            For Each row As DataRow In RowsOf(table, key)
                SetProperties(WPTs.AddNew, row)
            Next
        End Sub

        ''' <summary>
        ''' In WALList, AddNewCore gives each line the parent order's WoNum before its columns are
        ''' copied.
        ''' </summary>
        Friend Sub ImportWALTable(ByVal table As DataTable, ByVal key As String)
            For Each row As DataRow In RowsOf(table, key)
                SetProperties(WALs.AddNew, row)
            Next
        End Sub

        Friend Sub ImportWATTable(ByVal table As DataTable, ByVal key As String)
            For Each row As DataRow In RowsOf(table, key)
                SetProperties(WATs.AddNew, row)
            Next
        End Sub

        ''' <summary>
        ''' The join cell is trimmed and then compared with key, but key itself is not trimmed. For
        ''' example, key "WO1" matches the cell "WO1  ", while key " WO1" matches no row.
        ''' </summary>
        Private Shared Function RowsOf(ByVal table As DataTable, ByVal key As String) As IEnumerable(Of DataRow)
            If table Is Nothing OrElse Not table.Columns.Contains(_joinCol) Then Return New DataRow() {}
            ' The query is deferred, so rows are filtered as the caller's For Each walks them.
            Return From row As DataRow In table.Rows _
                   Where StrUtilities.DNz(row(_joinCol), String.Empty).Trim = key
        End Function

        ''' <summary>The header table and every detail table holding rows must carry the join column (WoNum).</summary>
        Private Shared Sub CheckJoin(ByVal data As MasterDetailSet)
            ' A Nothing _details is treated as an empty dictionary.
            Dim details = If(data._details, New Dictionary(Of String, DataTable)).Values
            ' Only details that hold rows are checked. When none holds rows, DefaultIfEmpty yields
            ' the master itself, so the master is checked against its own join column.
            For Each detail In details.Where(Function(t) t IsNot Nothing AndAlso t.Rows.Count > 0).DefaultIfEmpty(data._master)
                TableImport.CheckJoin(data._master, detail, _joinCol, "WO table")
            Next
        End Sub

        ''' <summary>
        ''' Each column names a property of the line; columns without a writable property (the join
        ''' column, keys) and empty cells are skipped.
        ''' </summary>
        Private Shared Sub SetProperties(ByVal line As Object, ByVal row As DataRow)
            ' Type.GetProperty matches names case-sensitively, so a column whose name differs from
            ' its property only in case is skipped.
            For Each col As DataColumn In row.Table.Columns
                ' A DBNull cell leaves the line's current value in place.
                If IsDBNull(row(col)) Then Continue For
                Dim prop = line.GetType.GetProperty(col.ColumnName)
                ' A column is skipped if it has no public property or if that property has no
                ' public setter.
                If prop Is Nothing OrElse prop.GetSetMethod() Is Nothing Then Continue For
                ' CallByName sets the value through the property, so the setter's conversion and
                ' change notification run. A cell the setter cannot take throws and ends the
                ' import of that table.
                CallByName(line, col.ColumnName, CallType.Let, row(col))
            Next
        End Sub

#End Region

    End Class

End Namespace
