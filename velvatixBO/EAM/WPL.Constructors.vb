Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class WPL

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        ' These fields start empty, so a blank line never holds Nothing in them.
        _woNum = String.Empty : _taskNum = String.Empty : _laborCode = String.Empty
        _laborName = String.Empty : _vendor = String.Empty : _wpExtDesc1 = String.Empty
        _wpExtDesc2 = String.Empty : _wpExtDesc3 = String.Empty
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        ' Me.New sets _DTB and the empty strings first, and Fetch then overwrites the fields it
        ' reads.
        Me.New()
        MarkAsChild()
        Fetch(dr)
        ' Validation runs only when the caller does not suppress it.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
