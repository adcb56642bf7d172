Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class WAT

    Private Sub New()
        ' A new tool line starts on the current business entity's table suffix.
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        ' Me.New runs first, so _DTB is set before Fetch reads the row.
        Me.New()
        MarkAsChild()
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
