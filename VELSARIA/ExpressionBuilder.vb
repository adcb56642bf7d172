' A modal form for naming a computed field and writing its expression over other fields, returning
' the result as a new Field. Each Build overload creates the form, hands it the candidate field
' list and shows it. The Load handler then binds that list, leaving out the field whose code
' matches the name box. The OK handler validates the input and assigns _f only on success, so a
' cancelled dialog returns Nothing. Field codes enter the expression as "[code]", appended on
' double-click or inserted at the drop point on drag and drop.
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper.EvalFunctions

Public Class ExpressionBuilder
    Private _dic As String = String.Empty
    Private _fieldType As String = String.Empty
    Public _reportedFields As IEnumerable(Of Field), _f As Field
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub New(ByVal Dictionary As String, ByVal editingExpression As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ExpressionTextBox.Text = editingExpression
        _dic = Dictionary

    End Sub
    ''' <summary>
    ''' Creates a new expression: the name and expression start empty and Text is the default type;
    ''' the caller gets Nothing unless OK passed validation.
    ''' </summary>
    Public Shared Function Build(ByVal Dic As String, ByVal FieldList As IEnumerable(Of Field)) As Field

        Using obj As New ExpressionBuilder(Dic, String.Empty)
            obj._reportedFields = FieldList
            obj.TopMost = True
            Dim dr As DialogResult = obj.ShowDialog()

            If (dr = DialogResult.OK) Then
                obj.Close()
            End If

            Return obj._f
        End Using
    End Function

    ''' <summary>
    ''' Editing variant. The name box is filled before ShowDialog, so Load drops the edited field
    ''' from the list; otherwise saving under its own name would fail the duplicate check.
    ''' </summary>
    Public Shared Function Build(ByVal ExpressionField As Field, dic As String, ByVal FieldList As IEnumerable(Of Field)) As Field

        Using obj As New ExpressionBuilder(dic, ExpressionField.Expression)
            obj._reportedFields = FieldList
            obj.UDOName.Text = ExpressionField.MyCode
            obj._fieldType = ExpressionField.FType
            ' Any FType other than "N", "SD" or "SP", including empty, opens as Text.
            Select Case ExpressionField.FType
                Case "N" : obj.radNumber.Checked = True
                ' Both "SD" and "SP" open as Date; saving as Date keeps "SP" and otherwise writes "SD".
                Case "SD", "SP" : obj.radDateType.Checked = True
                Case Else : obj.radText.Checked = True
            End Select

            obj.TopMost = True
            Dim dr As DialogResult = obj.ShowDialog()

            If (dr = DialogResult.OK) Then
                obj.Close()
            End If

            ' _f is a plain field, so it can still be read after ShowDialog returns and before
            ' Using disposes the form.
            Return obj._f
        End Using
    End Function

    ''' <summary>
    ''' Runs inside ShowDialog, after Build has set _reportedFields and the name box. With no list,
    ''' the binding source is left unset.
    ''' </summary>
    Private Sub ExpressionBuilder_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If _reportedFields IsNot Nothing Then
            Dim result As List(Of Field) = New List(Of Field)()
            For Each f As Field In _reportedFields
                If Not f.MyCode = Me.UDOName.Text Then
                    result.Add(f)
                End If
            Next
            Me.SelectedBindingSource.DataSource = result
        End If
        Localization.Localize(Me)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If String.IsNullOrWhiteSpace(Me.UDOName.Text) Then
            Me.ErrorProvider1.SetError(Me.UDOName, velvatix.Helper.SatResourceProxy.ResStr("UDONameCannotbeEmpty"))
            Return
        Else
            Me.ErrorProvider1.SetError(Me.UDOName, "")
        End If
        Me.ErrorProvider1.SetError(Me.UDOName, "")
        ' The match ignores case and outer spaces, so " qty " clashes with a listed "QTY".
        For Each field As Field In DirectCast(Me.SelectedBindingSource.DataSource, IEnumerable)
            If Me.UDOName.Text.Trim().ToUpper() = field.MyCode.Trim().ToUpper() Then
                Me.ErrorProvider1.SetError(Me.UDOName, velvatix.Helper.SatResourceProxy.ResStr("ColumnNameExisted"))
                Return
            End If
        Next

        ' Only empty text is rejected here; whitespace passes.
        If String.IsNullOrEmpty(Me.ExpressionTextBox.Text) Then
            Me.ErrorProvider1.SetError(Me.ExpressionTextBox, velvatix.Helper.SatResourceProxy.ResStr("ExpressionCannotbeEmpty"))
            Return
        Else
            Me.ErrorProvider1.SetError(Me.ExpressionTextBox, "")
        End If

        ' Text stores an empty type, not the original code.
        If radText.Checked Then
            _fieldType = String.Empty
        ElseIf radNumber.Checked Then
            _fieldType = "N"
        ElseIf radDateType.Checked Then
            _fieldType = If(_fieldType = "SP", "SP", "SD")
        End If

        _f = New Field("", Me.UDOName.Text, "", _fieldType, False)
        _f.Expression = Me.ExpressionTextBox.Text
        ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    ''' <summary>
    ''' Appends at the end regardless of the caret, e.g. MyCode "Qty" adds "[Qty]".
    ''' </summary>
    Private Sub Grid_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles KryptonDataGridView1.MouseDoubleClick
        If KryptonDataGridView1.CurrentRow IsNot Nothing Then
            Dim datarowview As Field = DirectCast(KryptonDataGridView1.CurrentRow.DataBoundItem, Field)
            ExpressionTextBox.Text &= String.Format("[{0}]", datarowview.MyCode)
        End If
    End Sub
    ''' <summary>
    ''' Drags the first selected row's Field; DoDragDrop blocks until the drop ends or is cancelled.
    ''' </summary>
    Private Sub KryptonDataGridView1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles KryptonDataGridView1.MouseDown
        Dim field As Field
        If KryptonDataGridView1.SelectedRows IsNot Nothing AndAlso KryptonDataGridView1.SelectedRows.Count > 0 Then
            field = DirectCast(KryptonDataGridView1.SelectedRows(0).DataBoundItem, Field)
            KryptonDataGridView1.DoDragDrop(field, DragDropEffects.Copy Or DragDropEffects.Move)
        End If
    End Sub
    ''' <summary>
    ''' Only a dragged Field is accepted; any other data shows the no-drop effect.
    ''' </summary>
    Private Sub ExpressionTextBox_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles ExpressionTextBox.DragEnter

        If e.Data.GetDataPresent(GetType(Field)) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub
    ''' <summary>
    ''' Moves the caret to where the drop will land. If the pointer is right of the left edge of the
    ''' character under it, say index 3, the caret goes after it, to 4. The position is also shown
    ''' in the Expression control's description.
    ''' </summary>
    Private Sub ExpressionTextBox_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles ExpressionTextBox.DragOver
        Me.ExpressionTextBox.Focus()
        Dim pt As Point = Me.ExpressionTextBox.TextBox.PointToClient(New Point(e.X, e.Y))
        Dim idx As Integer = Me.ExpressionTextBox.TextBox.GetCharIndexFromPosition(pt)
        If idx >= 0 AndAlso pt.X > Me.ExpressionTextBox.TextBox.GetPositionFromCharIndex(idx).X Then idx += 1
        Me.ExpressionTextBox.SelectionStart = Math.Max(idx, 0)
        Me.ExpressionTextBox.SelectionLength = 0
        Me.Expression.Values.Description = CStr(Me.ExpressionTextBox.SelectionStart)
    End Sub
    ''' <summary>
    ''' Paste inserts at the zero-length selection set by DragOver; MyCode is read late-bound from
    ''' the dropped object.
    ''' </summary>
    Private Sub ExpressionTextBox_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles ExpressionTextBox.DragDrop
        Dim field As String = String.Format("[{0}]", e.Data.GetData(GetType(Field)).MyCode)
        Me.ExpressionTextBox.TextBox.Paste(field)
    End Sub
    ''' <summary>
    ''' Shows the text from GetHelpText in a ConfirmDialog.
    ''' </summary>
    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        ConfirmDialog.Confirm(GetHelpText)
    End Sub
   
End Class
