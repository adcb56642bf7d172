' The dialog picks a master and a detail table from _userTables, plus up to four master/detail
' field pairs, and stores the choice as text. Callers fill _userTables and may preset _rel and
' _rel_fields before showing it. Load parses those strings back into the combos, and OK rebuilds
' them as "Master->Detail" and "m1->d1;m2->d2". Choosing a table rebinds that side's field combos
' from its list.
Imports velvatix.Helper
Imports System.Text.RegularExpressions

Public Class RelationshipDlg
    ''' <summary>
    ''' Maps a table name to its field names. The handlers insert a blank entry into these lists in
    ''' place, so the caller's lists change too.
    ''' </summary>
    Public _userTables As New Dictionary(Of String, List(Of String))
    Public _rel As String = String.Empty
    Public _rel_fields As String = String.Empty

    Private Sub txtMaster_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMaster.SelectedValueChanged
        If (Not _userTables Is Nothing AndAlso _userTables.ContainsKey(txtMaster.Text)) Then
            Dim _fields As List(Of String) = _userTables(txtMaster.Text)
            ' With a single field, that name goes straight into M1 and D1 as the only possible
            ' pair, and the field lists are not rebound.
            If (_fields.Count = 1) Then
                txtM1.Text = _fields(0)
                txtD1.Text = _fields(0)
            Else
                ' The leading blank lets a slot be left unset. The Contains check stops repeated
                ' selections of the same table from adding more blanks.
                If Not _fields.Contains("") Then
                    _fields.Insert(0, String.Empty)
                End If
                txtM1.DataSource = _fields.CloneObject()
                txtM2.DataSource = _fields.CloneObject()
                txtM3.DataSource = _fields.CloneObject()
                txtM4.DataSource = _fields.CloneObject()
            End If
        End If
    End Sub

    Private Sub txtDetail_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDetail.SelectedValueChanged
        If (Not _userTables Is Nothing AndAlso _userTables.ContainsKey(txtDetail.Text)) Then
            Dim _fields As List(Of String) = _userTables(txtDetail.Text)
            ' Same blank-entry rule as on the master side, but the detail combos are always
            ' rebound, whatever the field count.
            If Not _fields.Contains("") Then
                _fields.Insert(0, String.Empty)
            End If
            txtD1.DataSource = _fields.CloneObject()
            txtD2.DataSource = _fields.CloneObject()
            txtD3.DataSource = _fields.CloneObject()
            txtD4.DataSource = _fields.CloneObject()
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        _rel = String.Format("{0}->{1}", txtMaster.Text.Trim(), txtDetail.Text.Trim())
        _rel_fields = String.Empty
        ' A pair is kept only when both of its sides are non-empty. For example, if only pairs 2
        ' and 3 are filled, the text is ";a->b;c->d" before the trim below.
        If (Not String.IsNullOrEmpty(txtM1.Text) AndAlso Not String.IsNullOrEmpty(txtD1.Text)) Then
            _rel_fields = String.Format("{0}->{1}", txtM1.Text.Trim(), txtD1.Text.Trim())
        End If
        If (Not String.IsNullOrEmpty(txtM2.Text) AndAlso Not String.IsNullOrEmpty(txtD2.Text)) Then
            _rel_fields &= ";" & String.Format("{0}->{1}", txtM2.Text.Trim(), txtD2.Text.Trim())
        End If
        If (Not String.IsNullOrEmpty(txtM3.Text) AndAlso Not String.IsNullOrEmpty(txtD3.Text)) Then
            _rel_fields &= ";" & String.Format("{0}->{1}", txtM3.Text.Trim(), txtD3.Text.Trim())
        End If
        If (Not String.IsNullOrEmpty(txtM4.Text) AndAlso Not String.IsNullOrEmpty(txtD4.Text)) Then
            _rel_fields &= ";" & String.Format("{0}->{1}", txtM4.Text.Trim(), txtD4.Text.Trim())
        End If
        ' Removes the leading separator left when earlier pairs were skipped.
        _rel_fields = _rel_fields.TrimStart(";"c)
        ' Setting DialogResult closes the modal dialog and hands the result back to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub RelationshipDlg_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            Me.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub RelationshipDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        txtMaster.DataSource = _userTables.Keys.ToList()
        txtDetail.DataSource = _userTables.Keys.ToList()
        ' "^[^-]+" takes the text before the first '-' and "[^>]+$" takes the text after the last
        ' '>'. For example, "Orders->Items" yields "Orders" and "Items".
        If (Not String.IsNullOrEmpty(_rel)) Then
            txtMaster.Text = Regex.Match(_rel, "^[^-]+").Value
            txtDetail.Text = Regex.Match(_rel, "[^>]+$").Value
        End If
        If (Not String.IsNullOrEmpty(_rel_fields)) Then
            Dim _items As String() = _rel_fields.Split(";"c)
            ' Only the first four entries fill slots; any beyond the fourth are ignored.
            For i As Integer = 0 To _items.Count - 1
                Dim item As String = _items(i)
                If (i = 0) Then
                    txtM1.Text = Regex.Match(item, "^[^-]+").Value
                    txtD1.Text = Regex.Match(item, "[^>]+$").Value
                ElseIf (i = 1) Then
                    txtM2.Text = Regex.Match(item, "^[^-]+").Value
                    txtD2.Text = Regex.Match(item, "[^>]+$").Value
                ElseIf (i = 2) Then
                    txtM3.Text = Regex.Match(item, "^[^-]+").Value
                    txtD3.Text = Regex.Match(item, "[^>]+$").Value
                ElseIf (i = 3) Then
                    txtM4.Text = Regex.Match(item, "^[^-]+").Value
                    txtD4.Text = Regex.Match(item, "[^>]+$").Value
                End If
            Next
        End If
    End Sub
End Class
