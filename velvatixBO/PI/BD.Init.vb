Namespace PI

Partial Public Class BD

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _data = String.Empty : _rdDefaultLayout = String.Empty : _ledgerPostingMode = String.Empty : _rvsReceiving = String.Empty
        _rvsIssuing = String.Empty : _lockClosedPeriod = String.Empty
        _currentPeriod = New Helper.SmartPeriod
    End Sub

End Class

End Namespace
