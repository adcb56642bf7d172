' Shows a modal, top-most dialog with a title from SatResourceProxy.ResStr and a message, and
' returns the DialogResult the user chooses. The shared helpers each build a fresh dialog, set its
' title and caption, show it and dispose of it.
Imports velvatix.Helper
Imports System.Windows.Forms
Imports velvatix.UI
Public Class ConfirmDialog

    Sub New()
        Me.InitializeComponent()
        TopMost = True
        Caption.Text = String.Empty
    End Sub

    ''' <summary>
    ''' String.Format throws FormatException if the format refers to an index beyond params, so no
    ''' dialog is created in that case.
    ''' </summary>
    Public Shared Function Confirm(ByVal format As String, ByVal ParamArray params() As Object) As DialogResult
        Return ConfirmDialog.Confirm(String.Format(format, params))
    End Function

    Public Shared Function Confirm(ByVal question As String) As DialogResult
        ' Using disposes the form once ShowDialog returns, since closing a modal form only hides
        ' it.
        Using msg As New ConfirmDialog
            msg.Text = SatResourceProxy.ResStr(".:| Information |:.")
            msg.Caption.Text = question
            Return msg.ShowDialog
        End Using
    End Function

    Public Shared Function ShowError(ByVal ErrorMsg As String) As DialogResult
        Using msg As New ConfirmDialog
            msg.Text = SatResourceProxy.ResStr(".:| Error |:.")
            msg.Caption.Text = ErrorMsg
            Return msg.ShowDialog
        End Using
    End Function

    Public Shared Function ShowError(ByVal Ex As Exception) As DialogResult
        Using msg As New ConfirmDialog
            msg.Text = SatResourceProxy.ResStr(".:| Error |:.")
            Ex.Dump(msg.Caption.Text)
            Return msg.ShowDialog
        End Using
    End Function

End Class
