Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class WPT

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        ' These start empty because the setters call Equals on the old value and
        ' AddInsertParameters trims each one, and Nothing would throw in either place.
        _woNum = String.Empty : _taskNum = String.Empty : _toolNo = String.Empty
        _toolName = String.Empty : _wptExtDesc1 = String.Empty : _wptExtDesc2 = String.Empty
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        ' Me.New sets the defaults first. Fetch then loads the row and marks the line old.
        Me.New()
        MarkAsChild()
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
