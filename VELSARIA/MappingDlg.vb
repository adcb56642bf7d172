' A dialog for mapping the fields of an import target to sources: choosing a target loads its
' Mapping list into the grid, and the txtMapTo box edits the MapTo of the current row. The work
' itself happens outside the form. It raises MapCommand with a command string and passes the
' affected field range through a control's Tag. The host plugs in behaviour through _nameDic,
' _ExcelNames and _isCellAddress. F4 in a text box cycles a cell address through its reference
' styles.
Imports velvatix.BO
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Public Class MappingDlg
    Inherits ComponentFactory.Krypton.Toolkit.KryptonForm

    Private Sub MappingDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each target key is paired with the localized text of its leaf as the description shown
        ' in QueryLink2.
        Dim linkSource = (From itm In ImportTarget.GetTargets() Select New SimpleInfo With {._Code = itm.Key _
                                                    , ._Description = spcExtensions.Leaf(itm.Key).ResStr}).ToList()


        Me.QueryLink2.LinkSource = linkSource

        Me.TopMost = True
        Me.Opacity = 0.9
        Dim kpnl As Control = Me.KryptonPanel1
        Localize(kpnl)
        Me.KryptonPanel1 = kpnl
        Me.Text = "Import".ResStr()
        Me.Icon = "TransferIn".ResIco
    End Sub

    ''' <summary>
    ''' Keys are field map ranges (GetFieldMapRange) and values are MapTo texts. They are applied
    ''' only when the chosen target changes.
    ''' </summary>
    Public _nameDic As Dictionary(Of String, String) = Nothing

    Private _importTarget As String = String.Empty

    Private Sub TargetTextBox_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TargetTextBox.Validated

        ' Comparing with the last trimmed target means that validating the same target again
        ' neither rebinds the grid nor overwrites MapTo values edited there.
        If _importTarget <> TargetTextBox.Text.Trim() Then
            _importTarget = TargetTextBox.Text.Trim()
            ' An unknown target still updates _importTarget but leaves the grid bound to its
            ' previous list.
            If ImportTarget.GetTargets().ContainsKey(_importTarget) Then
                Dim lst = ImportTarget.GetTargets()(_importTarget)

                If _nameDic IsNot Nothing Then
                    ' Only mappings whose range key is in _nameDic get a new MapTo; the rest keep
                    ' their current value.
                    For Each mapping As Mapping In lst
                        Dim mapRange = mapping.GetFieldMapRange
                        If _nameDic.ContainsKey(mapRange) Then
                            mapping.MapTo = _nameDic(mapRange)
                        End If
                    Next
                End If
                MappingBindingSource.DataSource = lst
            End If
        End If

    End Sub

    Private Sub Form1_KeyDown(ByVal sender As System.Object, _
                              ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown


        If e.KeyCode = Keys.F4 Then
            If TypeOf (Me.ActiveControl) Is ComponentFactory.Krypton.Toolkit.KryptonTextBox OrElse TypeOf (Me.ActiveControl) Is TextBox Then
                Dim CurrentAddress As String = Me.ActiveControl.Text
                Me.ActiveControl.Text = nextAddressState(CurrentAddress)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cycles Excel-style reference modes: A1 becomes $A$1, then A$1, then $A1, then A1 again. An
    ''' optional sheet prefix is kept.
    ''' </summary>
    Private Function nextAddressState(ByVal CurrentAddress As String) As String
        ' The greedy match takes everything before the last "!", so "Sheet1!B2" gives "Sheet1",
        ' and text with no "!" gives an empty name.
        Dim sheetName As String = Regex.Match(CurrentAddress, ".+(?=\!)").Value.Trim
        ' Removes everything up to and including the last "!", leaving the cell part.
        Dim cellAddress As String = Regex.Replace(CurrentAddress, ".+(?<=\!)", String.Empty)
        ' The test is unanchored, so anything containing a letters-then-digits address passes.
        ' Text with no such address comes back unchanged.
        If Not Regex.IsMatch(cellAddress, "[\$]{0,1}[A-Za-z]{1,3}[\$]{0,1}[0-9]{1,5}") Then Return CurrentAddress
        Dim normalAddressStatus As String = "(?<![\$A-Za-z])[A-Za-z]{1,3}[0-9]{1,5}"
        Dim absoluteAddressStatus As String = "\$[A-Za-z]{1,3}\$[0-9]{1,5}"
        Dim absoluteColumnStatus As String = "[A-Za-z]{1,3}\$[0-9]{1,5}"
        Dim absoluteRowStatus As String = "\$[A-Za-z]{1,3}[0-9]{1,5}"
        ' Column letters and row digits are the first runs found, so $ signs and other characters
        ' are dropped when the address is rebuilt.
        Dim colLabel As String = Regex.Match(cellAddress, "[A-Za-z]{1,3}").Value
        Dim rowNumber As String = Regex.Match(cellAddress, "[0-9]{1,5}").Value
        ' The order of the tests matters. The lookbehind stops "$A1" or "A$1" from counting as
        ' relative, so each mode matches exactly one branch.
        If Regex.IsMatch(cellAddress, normalAddressStatus) Then
            cellAddress = "$" & colLabel & "$" & rowNumber
        ElseIf Regex.IsMatch(cellAddress, absoluteAddressStatus) Then
            cellAddress = colLabel & "$" & rowNumber
        ElseIf Regex.IsMatch(cellAddress, absoluteColumnStatus) Then
            cellAddress = "$" & colLabel & rowNumber
        ElseIf Regex.IsMatch(cellAddress, absoluteRowStatus) Then
            cellAddress = colLabel & rowNumber
        End If


        If Not String.IsNullOrEmpty(sheetName) Then
            Return String.Format("{0}!{1}", sheetName.Trim, cellAddress)
        Else
            Return cellAddress
        End If
    End Function


    ''' <summary>
    ''' Supplied by the host. Without it, Names returns an empty array and double-click does
    ''' nothing.
    ''' </summary>
    Public _ExcelNames As Delegation.GetNames

    Public Function Names() As String()
        If _ExcelNames Is Nothing Then Return {}
        Return _ExcelNames()
    End Function

    Public Delegate Sub TextBoxFocusedEventHandler(ByRef ctrl As ComponentFactory.Krypton.Toolkit.KryptonTextBox)


    Public Event TextBoxFocused As TextBoxFocusedEventHandler

    Public Delegate Sub TextBoxLostFocusedEventHandler(ByRef ctrl As ComponentFactory.Krypton.Toolkit.KryptonTextBox)


    Public Event TextBoxLostFocused As TextBoxLostFocusedEventHandler

    ''' <summary>
    ''' Double-clicking txtMapTo offers the host's names in a picker and writes the choice into the
    ''' box, which TextChanged then stores in the current mapping.
    ''' </summary>
    Private Sub KryptonTextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMapTo.DoubleClick
        Dim nameList As String() = Me.Names

        If nameList IsNot Nothing Then
            If nameList.Count = 0 Then Exit Sub

            sender.Text = SelectFromListDialog.GetValue(nameList)
        End If
    End Sub

    Public _isCellAddress As Delegation.IsCellAddress

    ''' <summary>
    ''' The box turns yellow when the host's check recognises its text as a cell address. The box is
    ''' then passed to TextBoxFocused subscribers.
    ''' </summary>
    Private Sub TextBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMapTo.Enter
        With txtMapTo
            If _isCellAddress IsNot Nothing Then
                If Not String.IsNullOrEmpty(sender.Text) Then
                    If _isCellAddress(.Text, String.Empty) Then .StateCommon.Back.Color1 = Color.Yellow
                End If
            End If

            RaiseEvent TextBoxFocused(txtMapTo)

        End With

    End Sub

    ''' <summary>
    ''' Each edit is written straight into the Mapping bound to the current grid row. The background
    ''' shows yellow for a cell address and white otherwise.
    ''' </summary>
    Private Sub DTBKryptonTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMapTo.TextChanged

        With txtMapTo

            Dim row As DataGridViewRow = Grid.CurrentRow
            If row IsNot Nothing Then
                Dim m As Mapping = CType(row.DataBoundItem, Mapping)
                If m IsNot Nothing Then
                    m.MapTo = txtMapTo.Text
                    Grid.Refresh()
                End If
            End If

            If _isCellAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(.Text) Then
                If _isCellAddress(.Text, String.Empty) Then
                    .StateCommon.Back.Color1 = Color.Yellow
                Else
                    .StateCommon.Back.Color1 = Color.White
                End If
            Else
                .StateCommon.Back.Color1 = Color.White
            End If
        End With

    End Sub


    ''' <summary>
    ''' Clearing a MapTo in the grid raises DeleteMap, with that mapping's range in
    ''' TargetTextBox.Tag for the host to read.
    ''' </summary>
    Private Sub Grid_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellEndEdit

        Dim row As DataGridViewRow = Grid.Rows(e.RowIndex)
        If row IsNot Nothing Then
            Dim m As Mapping = CType(row.DataBoundItem, Mapping)
            If m.MapTo = "" Then
                TargetTextBox.Tag = m.GetFieldMapRange
                RaiseEvent MapCommand("DeleteMap")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loading MapTo into txtMapTo also fires TextChanged, which writes the same value back to this
    ''' row. The range goes into txtMapTo.Tag before SelectMap is raised. Exceptions are logged, not
    ''' rethrown.
    ''' </summary>
    Private Sub KryptonDataGridView1_RowEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Grid.SelectionChanged
        Try
            Dim row As DataGridViewRow = Grid.CurrentRow
            If row IsNot Nothing Then
                Dim m As Mapping = CType(row.DataBoundItem, Mapping)
                If m IsNot Nothing Then
                    txtMapTo.Text = m.MapTo
                    txtMapTo.Focus()
                    txtMapTo.Tag = m.GetFieldMapRange
                    RaiseEvent MapCommand("SelectMap")

                End If
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The strings are Preview, Import, Analyse, SelectMap and DeleteMap. SelectMap and DeleteMap
    ''' carry their field range in a Tag rather than an argument.
    ''' </summary>
    Public Event MapCommand(ByVal cmd As String)

    Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreview.Click

        RaiseEvent MapCommand("Preview")
    End Sub

    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTransferIn.Click


        RaiseEvent MapCommand("Import")

    End Sub

    Private Sub btnAnalyse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnalyse.Click
        RaiseEvent MapCommand("Analyse")
    End Sub
End Class
