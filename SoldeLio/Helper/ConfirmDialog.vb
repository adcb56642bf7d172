' The confirmation dialogs the add-in names through velvatix.Helper (TemplateForms imported; UI as in
' "UI.ConfirmDialog"): the add-in's own dialog, VELSARIA.ConfirmDialog.

Namespace Global.velvatix.Helper.TemplateForms

    Public NotInheritable Class ConfirmDialog
        Private Sub New()
        End Sub

        Public Shared Function Confirm(question As String) As DialogResult
            Return VELSARIA.ConfirmDialog.Confirm(question)
        End Function

        Public Shared Function ShowError(ex As Exception) As DialogResult
            Return VELSARIA.ConfirmDialog.ShowError(ex)
        End Function
    End Class

End Namespace

Namespace Global.velvatix.Helper.UI

    Public NotInheritable Class ConfirmDialog
        Private Sub New()
        End Sub

        Public Shared Function Confirm(question As String) As DialogResult
            Return VELSARIA.ConfirmDialog.Confirm(question)
        End Function
    End Class

End Namespace
