Imports velvatix.Helper.Context

Namespace LA

Partial Public Class DC

    ''' <summary>A daily conversion rate of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _code = String.Empty : _fromAcct = String.Empty : _toAcct = String.Empty
    End Sub

End Class

End Namespace
