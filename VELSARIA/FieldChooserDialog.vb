Imports ComponentFactory.Krypton.Toolkit
Imports Janus.Windows.GridEX

Public Class FieldChooserDialog
    Inherits KryptonForm
    Private Shared dlg As FieldChooserDialog
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub New(ByVal TargetGridEX As GridEX)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        GridEXFieldChooserControl1.GridEX = TargetGridEX
        Me.TopMost = True
        Me.Text = velvatix.Helper.SatResourceProxy.ResStr("COLUMNCHOOSER")
    End Sub

    Public Shared Sub ShowFieldList(ByVal TargetGridEX As GridEX)
        If dlg Is Nothing Then
            dlg = New FieldChooserDialog(TargetGridEX)
        Else
            ' Close the previous window before replacing it, so only one chooser stays open.
            dlg.CloseMe()
            dlg = New FieldChooserDialog(TargetGridEX)
        End If
        dlg.Show()
    End Sub

    Private Sub FieldChooserDialog_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Clearing the shared reference on dispose lets the next call build a new window instead
        ' of closing one already gone.
        dlg = Nothing
    End Sub

    Private Sub CloseMe()
        Me.Close()
        Me.DestroyHandle()
    End Sub
End Class
