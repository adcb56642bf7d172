''' <summary>Picks one of a list of names (the workbook's range names) for a text box.</summary>
Public Class SelectFromListDialog
    Inherits ComponentFactory.Krypton.Toolkit.KryptonForm

    ''' <summary>
    ''' IntegralHeight False lets the list fill its docked area exactly instead of snapping to whole
    ''' rows.
    ''' </summary>
    Private WithEvents lstValues As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private WithEvents btnOK As New ComponentFactory.Krypton.Toolkit.KryptonButton With {.Name = "btnOK", .Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    ''' <summary>
    ''' The constructor is private, so GetValue is the only way to open the dialog.
    ''' </summary>
    Private Sub New(ByVal values As String())
        Text = velvatix.Helper.SatResourceProxy.ResStr("Select")
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(260, 320)
        TopMost = True
        lstValues.Items.AddRange(values)
        Controls.Add(lstValues)
        Controls.Add(btnOK)
        ' Enter acts as OK.
        AcceptButton = btnOK
    End Sub

    ''' <summary>The chosen value; empty when the dialog is cancelled or nothing is chosen.</summary>
    Public Shared Function GetValue(ByVal values As String()) As String
        Using dlg As New SelectFromListDialog(values)
            ' The first item is preselected, so OK alone returns it. An empty list leaves nothing
            ' selected, which gives "".
            If values.Length > 0 Then dlg.lstValues.SelectedIndex = 0
            If dlg.ShowDialog() = DialogResult.OK AndAlso dlg.lstValues.SelectedItem IsNot Nothing Then Return dlg.lstValues.SelectedItem.ToString
            Return String.Empty
        End Using
    End Function

    Private Sub lstValues_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstValues.DoubleClick
        ' Setting DialogResult closes the modal dialog as OK. A double-click with nothing selected
        ' does nothing.
        If lstValues.SelectedItem IsNot Nothing Then DialogResult = DialogResult.OK
    End Sub
End Class
