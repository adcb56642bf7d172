Namespace LA

Partial Public Class SN

    ''' <summary>A blank sequence of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _code = String.Empty : _ledger = String.Empty : _description = String.Empty
        _mode = String.Empty : _format = String.Empty : _autoReset = String.Empty
    End Sub

End Class

End Namespace
