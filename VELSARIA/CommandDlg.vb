' Shows a localized command prompt whose text box closes the dialog with OK on Enter or Cancel on
' Escape, plus a button that invalidates three caches.
Imports velvatix
Imports velvatix.BO
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy
Public Class CommandDlg

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        ' Setting DialogResult before closing lets a ShowDialog caller tell Enter from Escape;
        ' other keys are left alone.
        If e.KeyCode = Keys.Enter Then
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        ElseIf e.KeyCode = Keys.Escape Then
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub CommandDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ResStr("Command")
        labCommand.Text = ResStr("Command")

        TextBox1.Focus()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ' Nothing is reloaded here; each cache is only cleared.
        BO.CD.InvalidateCache()
        SatResourceProxy.InvalidateCache()
        PS.VOCAs.InvalidateCache()
    End Sub
End Class
