Imports System.IO
Imports System.Text.RegularExpressions
Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.BO
Imports velvatix.Helper

''' <summary>
''' Asks for a text, typed or picked from suggestions; GetUserInputValue also holds it to a pattern.
''' Empty on Cancel.
''' </summary>
Public Class GetUserInput
    Inherits KryptonForm
    ''' <summary>
    ''' Nothing means no check at all (GetInput passes Nothing), while GetStringMatchRegex passes
    ''' the pattern or "". An empty pattern matches every text in Regex.IsMatch, so "" also accepts
    ''' anything.
    ''' </summary>
    Private ReadOnly _pattern As String
    Friend ReadOnly lblPrompt As New KryptonLabel With {.Name = "lblPrompt"}
    ''' <summary>
    ''' DropDown style lets the user either type freely or pick a suggestion; Ask returns the box's
    ''' Text, not the selected item.
    ''' </summary>
    Friend ReadOnly cboInput As New KryptonComboBox With {.Name = "cboInput", .DropDownStyle = ComboBoxStyle.DropDown}
    Friend ReadOnly lblError As New KryptonLabel With {.Name = "lblError", .ForeColor = Color.Red}
    Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK")
    Friend ReadOnly btnCancel As KryptonButton = NewButton("btnCancel", "Cancel", DialogResult.Cancel)

    ''' <summary>
    ''' errorText is only shown, under the box, when the text fails the pattern. The form then stays
    ''' open until the text matches or the user cancels.
    ''' </summary>
    Friend Sub New(prompt As String, suggestions As IEnumerable, defaultValue As String, pattern As String, errorText As String)
        Name = "GetUserInput" : Text = prompt : lblPrompt.Text = prompt : _pattern = pattern
        Size = New Size(460, 170) : AcceptButton = btnOK : CancelButton = btnCancel
        Compose(Me, Nothing, ButtonBar(btnCancel, btnOK), lblPrompt, cboInput, lblError)
        ' suggestions is a non-generic IEnumerable, so Cast(Of Object) is needed to build the
        ' array for AddRange; items of any type are accepted.
        If suggestions IsNot Nothing Then cboInput.Items.AddRange(suggestions.Cast(Of Object).ToArray)
        cboInput.Text = If(defaultValue, "")
        ' Setting DialogResult is what closes the modal form, so it is set only on a match.
        ' IsMatch looks for a match anywhere unless the pattern is anchored: "\d+" accepts "ab1",
        ' while "^\d+$" does not.
        AddHandler btnOK.Click, Sub()
                                    If _pattern Is Nothing OrElse Regex.IsMatch(cboInput.Text, _pattern) Then
                                        DialogResult = DialogResult.OK
                                    Else
                                        lblError.Text = errorText
                                    End If
                                End Sub
    End Sub

    ''' <summary>
    ''' Ask owns the form and disposes it, reading cboInput.Text inside the Using before disposal.
    ''' Any result but OK, including closing from the title bar, gives String.Empty.
    ''' </summary>
    Friend Shared Function Ask(f As GetUserInput) As String
        Using f
            If f.ShowDialog() = DialogResult.OK Then Return f.cboInput.Text
        End Using
        Return String.Empty
    End Function

    ''' <summary>
    ''' No pattern is given, so any typed or picked text is returned on OK.
    ''' </summary>
    Public Shared Function GetInput(suggestions As IEnumerable, prompt As String, defaultValue As String) As String
        Return Ask(New GetUserInput(prompt, suggestions, defaultValue, Nothing, Nothing))
    End Function
End Class

Public NotInheritable Class GetUserInputValue
    ''' <summary>The typed text once it matches pattern (errorText, else the pattern, says why not); empty on Cancel.</summary>
    Public Shared Function GetStringMatchRegex(pattern As String, prompt As String, defaultValue As String, errorText As String) As String
        ' The default message puts the pattern in place of {0}, after the template has gone
        ' through ResStr.
        If String.IsNullOrEmpty(errorText) Then errorText = String.Format(ResStr("The value must match {0}"), pattern)
        ' A Nothing pattern becomes "", which matches every text, so the check never fails in that
        ' case.
        Return GetUserInput.Ask(New GetUserInput(prompt, Nothing, defaultValue, If(pattern, ""), errorText))
    End Function
End Class

''' <summary>
''' Asks where the data to import comes from: a file (Excel or XML, in _fileName) or the table
''' copied to the clipboard (_dt: tab-separated, header row first).
''' </summary>
Public Class AskDataSource
    Inherits KryptonForm
    ''' <summary>
    ''' The caller reads these after OK. _fileName is set when the file option was chosen, and _dt
    ''' when the clipboard was; the other keeps its initial value.
    ''' </summary>
    Public _fileName As String = String.Empty
    Public _dt As DataTable
    Friend ReadOnly rbFile As New KryptonRadioButton With {.Name = "rbFile", .Checked = True}
    Friend ReadOnly txtFile As New KryptonTextBox With {.Name = "txtFile", .Dock = DockStyle.Fill}
    Friend ReadOnly btnBrowse As KryptonButton = NewButton("btnBrowse", "...")
    Friend ReadOnly rbClipboard As New KryptonRadioButton With {.Name = "rbClipboard"}
    Friend ReadOnly lblError As New KryptonLabel With {.Name = "lblError", .ForeColor = Color.Red}
    Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK")
    Friend ReadOnly btnCancel As KryptonButton = NewButton("btnCancel", "Cancel", DialogResult.Cancel)

    Public Sub New()
        Name = "AskDataSource" : Text = ResStr("Data source") : Size = New Size(480, 210)
        AcceptButton = btnOK : CancelButton = btnCancel
        rbFile.Text = ResStr("From file") : rbClipboard.Text = ResStr("From clipboard")
        btnBrowse.Dock = DockStyle.Right
        Dim fileRow As New Panel With {.Name = "fileRow", .Height = txtFile.Height + 6}
        fileRow.Controls.Add(txtFile) : fileRow.Controls.Add(btnBrowse)
        Compose(Me, Nothing, ButtonBar(btnCancel, btnOK), rbFile, fileRow, rbClipboard, lblError)
        AddHandler btnBrowse.Click, Sub()
                                        Using dlg As New OpenFileDialog With {.Filter = "Excel / XML|*.xls;*.xlsx;*.xml|*.*|*.*"}
                                            ' In a single-line If, both colon-joined statements
                                            ' belong to Then. The path and the switch to the file
                                            ' option happen only when a file was picked.
                                            If dlg.ShowDialog(Me) = DialogResult.OK Then txtFile.Text = dlg.FileName : rbFile.Checked = True
                                        End Using
                                    End Sub
        AddHandler btnOK.Click, Sub()
                                    If rbFile.Checked Then
                                        ' Both the error text and the Return happen only for a
                                        ' missing path, so the form stays open. The file is only
                                        ' checked for existence here, never opened.
                                        If Not File.Exists(txtFile.Text) Then lblError.Text = ResStr("File not found") : Return
                                        _fileName = txtFile.Text
                                    Else
                                        ' The clipboard is read at the moment OK is pressed, not
                                        ' when the option is selected, so later copies are picked
                                        ' up.
                                        _dt = ClipboardTable()
                                        If _dt Is Nothing Then lblError.Text = ResStr("The clipboard holds no table") : Return
                                    End If
                                    DialogResult = DialogResult.OK
                                End Sub
    End Sub

    Private Shared Function ClipboardTable() As DataTable
        ' No text on the clipboard gives "", hence no lines and Nothing. RemoveEmptyEntries drops
        ' blank lines, so empty rows of the copied range are lost.
        Dim lines = If(Clipboard.ContainsText, Clipboard.GetText, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length = 0 Then Return Nothing
        Dim dt As New DataTable("Clipboard")
        ' vbTab(0) is the tab character. Blank or repeated headers are named "Column" plus their
        ' position. "A<tab><tab>A" gives A, then Column2 (one column so far, plus 1), then Column3
        ' for the second A.
        For Each h In lines(0).Split(vbTab(0))
            dt.Columns.Add(If(h.Trim = "" OrElse dt.Columns.Contains(h.Trim), "Column" & (dt.Columns.Count + 1), h.Trim))
        Next
        For Each l In lines.Skip(1)
            ' Take drops cells beyond the header's column count. A shorter line fills only its
            ' leading columns and leaves the rest unset.
            dt.Rows.Add(l.Split(vbTab(0)).Take(dt.Columns.Count).ToArray)
        Next
        Return dt
    End Function
End Class

''' <summary>Shows a table (or list) read-only, titled, with a note above it when given.</summary>
Public Class PreviewGrid
    Inherits KryptonForm
    Friend ReadOnly grid As KryptonDataGridView
    Friend ReadOnly btnClose As KryptonButton = NewButton("btnClose", "Close", DialogResult.Cancel)

    ''' <summary>
    ''' The note label is built only when a note is given; otherwise Compose receives Nothing in its
    ''' place.
    ''' </summary>
    Public Sub New(data As Object, Optional title As String = "", Optional note As String = "")
        Name = "PreviewGrid" : Text = If(String.IsNullOrEmpty(title), ResStr("Preview"), title) : Size = New Size(780, 480)
        ' The grid is read-only, so the preview cannot edit the data it was handed.
        grid = NewGrid("grid", data) : grid.ReadOnly = True
        CancelButton = btnClose
        Compose(Me, grid, ButtonBar(btnClose), If(String.IsNullOrEmpty(note), Nothing, New KryptonLabel With {.Name = "lblNote", .Text = note}))
    End Sub
End Class

''' <summary>
''' Asks the values of a command's prompts P1–P10, each preset from the command text and the
''' caller's parameters; "..." picks from the prompt's lookup (several values when it is
''' multi-valued). OK, once every value fits its pattern, leaves in dic the parameters with the
''' answers under P1…P10.
''' </summary>
Public Class CmdParameterDlg
    Inherits KryptonForm
    ''' <summary>
    ''' dic stays Nothing until OK passes every pattern check, so after Cancel the caller finds
    ''' nothing.
    ''' </summary>
    Public dic As Dictionary(Of String, String)
    Friend ReadOnly table As New TableLayoutPanel With {.Name = "table", .ColumnCount = 3, .AutoScroll = True}
    Friend ReadOnly lblError As New KryptonLabel With {.Name = "lblError", .ForeColor = Color.Red}
    Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK")
    Friend ReadOnly btnCancel As KryptonButton = NewButton("btnCancel", "Cancel", DialogResult.Cancel)

    Public Sub New(info As CMDInfo, params As Dictionary(Of String, String))
        Name = "CmdParameterDlg" : Text = info.Descriptn : Size = New Size(520, 360)
        AcceptButton = btnOK : CancelButton = btnCancel
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Compose(Me, table, ButtonBar(btnCancel, btnOK), lblError)
        ' Pairs each prompt with its text box, in prompt order; the OK handler walks this list
        ' twice, once to validate and once to collect.
        Dim boxes As New List(Of KeyValuePair(Of LookupEditInfo, KryptonTextBox))
        For Each p In info.AskParameterList(params)
            ' row equals the number of prompts placed so far, so each prompt takes the next table
            ' row: label in column 0, box in 1, lookup button in 2. q and txt are the values the
            ' lookup handler uses for this prompt.
            Dim q = p, row = boxes.Count
            Dim txt As New KryptonTextBox With {.Name = "txt" & p.Id, .Text = p.PresetValue, .Dock = DockStyle.Fill}
            table.Controls.Add(New KryptonLabel With {.Name = "lbl" & p.Id, .Text = p.Description}, 0, row)
            table.Controls.Add(txt, 1, row)
            If Not String.IsNullOrEmpty(p.LookupCode) Then
                Dim btn = NewButton("btn" & p.Id, "...")
                ' An empty selection leaves the box untouched, so closing the selector without a
                ' choice keeps what was typed.
                AddHandler btn.Click, Sub()
                                          Dim v = If(q.IsMultivalue, MultiValueSelector.SelectValues(q.LookupCode, q.Description, txt.Text, Me, ""),
                                                     ValueSelector.SelectValue(q.LookupCode, q.Description, txt.Text, Me, ""))
                                          If v <> "" Then txt.Text = v
                                      End Sub
                table.Controls.Add(btn, 2, row)
            End If
            boxes.Add(New KeyValuePair(Of LookupEditInfo, KryptonTextBox)(p, txt))
        Next
        ' All boxes are validated before anything is written. The first failing prompt is named
        ' with its pattern, the handler returns, and dic is left as it was.
        AddHandler btnOK.Click, Sub()
                                    For Each b In boxes
                                        If b.Key.RegexPattern <> "" AndAlso Not Regex.IsMatch(b.Value.Text, b.Key.RegexPattern) Then
                                            lblError.Text = String.Format(ResStr("{0}: the value must match {1}"), b.Key.Description, b.Key.RegexPattern)
                                            Return
                                        End If
                                    Next
                                    ' The answers go into a copy that keeps params' comparer, so
                                    ' the caller's dictionary is not changed. Each prompt's Id
                                    ' (P1…P10) overwrites any key of the same name.
                                    dic = If(params Is Nothing, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), New Dictionary(Of String, String)(params, params.Comparer))
                                    For Each b In boxes
                                        dic(b.Key.Id) = b.Value.Text
                                    Next
                                    DialogResult = DialogResult.OK
                                End Sub
    End Sub
End Class

Namespace UIParts
    ''' <summary>Shows an error (message, inner errors, stack) to acknowledge.</summary>
    Public Class ConfirmDialog
        Inherits KryptonForm
        Friend ReadOnly txtMessage As New KryptonRichTextBox With {.Name = "txtMessage", .ReadOnly = True}
        Friend ReadOnly btnOK As KryptonButton = NewButton("btnOK", "OK", DialogResult.OK)

        ''' <summary>
        ''' The constructor is private, so ShowError is the only way to build and show this dialog.
        ''' </summary>
        Private Sub New(caption As String, message As String)
            Name = "ConfirmDialog" : Text = caption : txtMessage.Text = message : Size = New Size(520, 300)
            ' OK is both accept and cancel button, so Enter and Esc both close it; TopMost keeps
            ' the error above other windows.
            AcceptButton = btnOK : CancelButton = btnOK : TopMost = True
            Compose(Me, txtMessage, ButtonBar(btnOK))
        End Sub

        Public Shared Function ShowError(ex As Exception) As DialogResult
            ' text starts as Nothing, so Dump writes just the exception's ToString, with no
            ' leading line break.
            Dim text As String = Nothing
            ex.Dump(text)
            Using f As New ConfirmDialog(ResStr(".:| Error |:."), text)
                Return f.ShowDialog()
            End Using
        End Function
    End Class
End Namespace
