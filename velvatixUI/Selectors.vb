Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.BO
Imports velvatix.Helper

''' <summary>
''' Picks from a list (items by Code and Description, other objects by their text) or from the list
''' behind a link source code (LinkSources). The filter box narrows the rows; OK or a double-click
''' takes the current row (ticked rows when several may be chosen); Cancel gives nothing.
''' </summary>
Public Class ValueSelector
    Inherits KryptonForm
    Private ReadOnly _multi As Boolean
    Friend ReadOnly lblPrompt As New KryptonLabel With {.Name = "lblPrompt"}
    Friend ReadOnly txtFilter As New KryptonTextBox With {.Name = "txtFilter"}
    Friend ReadOnly grid As KryptonDataGridView = NewGrid("grid", Nothing)
    Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK", DialogResult.OK)
    Friend ReadOnly btnCancel As KryptonButton = NewButton("btnCancel", "Cancel", DialogResult.Cancel)

    Friend Sub New(items As IEnumerable, prompt As String, multi As Boolean, selected As IEnumerable(Of String), filter As String)
        Name = "ValueSelector" : Text = prompt : lblPrompt.Text = prompt : _multi = multi
        Size = New Size(560, 440) : AcceptButton = btnOK : CancelButton = btnCancel
        Compose(Me, grid, ButtonBar(btnCancel, btnOK), lblPrompt, txtFilter)
        Dim chosen As New HashSet(Of String)(If(selected, Enumerable.Empty(Of String)()).Where(Function(s) Not String.IsNullOrEmpty(s)), StringComparer.OrdinalIgnoreCase)
        grid.ReadOnly = Not multi
        If multi Then grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Pick", .HeaderText = "", .Width = 30})
        grid.Columns.Add("Code", ResStr("Code"))
        grid.Columns.Add("Description", ResStr("Description"))
        grid.Columns("Code").ReadOnly = True : grid.Columns("Description").ReadOnly = True
        grid.Columns("Description").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        For Each o In If(items, New Object() {})
            Dim code = CodeOf(o), desc = If(TryCast(o, IInfo)?.Description, "")
            Dim i = If(multi, grid.Rows.Add(chosen.Contains(code), code, desc), grid.Rows.Add(code, desc))
            grid.Rows(i).Tag = o
        Next
        txtFilter.Text = If(filter, "")
        ApplyFilter()
        Dim current = grid.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Visible AndAlso chosen.Contains(CStr(r.Cells("Code").Value)))
        If current IsNot Nothing AndAlso Not multi Then AddHandler Load, Sub() grid.CurrentCell = current.Cells("Code")
        AddHandler txtFilter.TextChanged, Sub() ApplyFilter()
        AddHandler grid.CellDoubleClick, Sub(s, e) If Not _multi AndAlso e.RowIndex >= 0 Then DialogResult = DialogResult.OK
    End Sub

    Private Sub ApplyFilter()
        Dim f = txtFilter.Text.Trim
        grid.CurrentCell = Nothing
        For Each r As DataGridViewRow In grid.Rows
            r.Visible = f = "" OrElse (CStr(r.Cells("Code").Value) & " " & CStr(r.Cells("Description").Value)).IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0
        Next
        Dim first = grid.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Visible)
        If first IsNot Nothing Then grid.CurrentCell = first.Cells("Code")
    End Sub

    Friend Function Picked() As List(Of Object)
        grid.EndEdit()
        If _multi Then Return (From r As DataGridViewRow In grid.Rows Where CBool(If(r.Cells("Pick").Value, False)) Select r.Tag).ToList
        If grid.CurrentRow Is Nothing OrElse Not grid.CurrentRow.Visible Then Return New List(Of Object)
        Return New List(Of Object) From {grid.CurrentRow.Tag}
    End Function

    Friend Shared Function CodeOf(item As Object) As String
        Return If(TryCast(item, IInfo)?.Code, If(item, "").ToString)
    End Function

    ''' <summary>source: a link source code, or the items. Empty on Cancel.</summary>
    Friend Shared Function Pick(source As Object, prompt As String, multi As Boolean, selected As IEnumerable(Of String), owner As IWin32Window, filter As String) As List(Of Object)
        Dim items = If(TypeOf source Is String, LinkSources.DetectInfoListBySourceCode(CStr(source)), TryCast(source, IEnumerable))
        Using f As New ValueSelector(items, prompt, multi, selected, filter)
            If f.ShowDialog(owner) = DialogResult.OK Then Return f.Picked
        End Using
        Return New List(Of Object)
    End Function

    ''' <summary>The code of the chosen item; empty on Cancel.</summary>
    Public Shared Function SelectValue(source As Object, prompt As String, current As String, owner As IWin32Window, filter As String) As String
        Dim p = Pick(source, prompt, False, {current}, owner, filter)
        Return If(p.Count = 0, String.Empty, CodeOf(p(0)))
    End Function

    ''' <summary>The key (text) of the chosen item, e.g. "id:sequence" of a command; empty on Cancel.</summary>
    Public Shared Function SelectID(list As IEnumerable, prompt As String, current As String, owner As IWin32Window) As String
        Dim p = Pick(list, prompt, False, {current}, owner, "")
        Return If(p.Count = 0, String.Empty, p(0).ToString)
    End Function
End Class

''' <summary>Ticks values of a list or link source; the codes come back joined by commas (empty on Cancel).</summary>
Public NotInheritable Class MultiValueSelector
    Public Shared Function SelectValues(source As Object, prompt As String, current As String, owner As IWin32Window, filter As String) As String
        Dim p = ValueSelector.Pick(source, prompt, True, If(current, "").Split(","c).Select(Function(s) s.Trim), owner, filter)
        Return String.Join(",", p.Select(AddressOf ValueSelector.CodeOf))
    End Function
End Class

''' <summary>Ticks items of a list; the ticked items come back (none on Cancel).</summary>
Public NotInheritable Class DiscretSelector
    Public Shared Function SelectList(list As IEnumerable, prompt As String, owner As IWin32Window, filter As String) As List(Of Object)
        Return ValueSelector.Pick(list, prompt, True, Nothing, owner, filter)
    End Function
End Class

''' <summary>Picks a day on a calendar opened at the date in the text; gives it as a short date, empty on Cancel.</summary>
Public Class DateSelector
    Inherits KryptonForm
    Friend ReadOnly calendar As New MonthCalendar With {.Name = "calendar", .MaxSelectionCount = 1}
    Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK", DialogResult.OK)
    Friend ReadOnly btnCancel As KryptonButton = NewButton("btnCancel", "Cancel", DialogResult.Cancel)

    Private Sub New()
        Name = "DateSelector" : Text = ResStr("Select date") : AcceptButton = btnOK : CancelButton = btnCancel
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
        Dim bar = ButtonBar(btnCancel, btnOK)
        Compose(Me, Nothing, bar, calendar)
        ClientSize = New Size(Math.Max(calendar.PreferredSize.Width, 220), calendar.PreferredSize.Height + bar.PreferredSize.Height)
    End Sub

    Public Shared Function SelectValue(current As String) As String
        Using f As New DateSelector
            Dim d As Date
            If Date.TryParse(current, d) Then f.calendar.SetDate(d)
            If f.ShowDialog() = DialogResult.OK Then Return f.calendar.SelectionStart.ToShortDateString
        End Using
        Return String.Empty
    End Function
End Class
