Namespace PI

Partial Public Class BDInfo

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' Every text field starts as empty rather than Nothing, set five fields to a line.
        _fromPeriod = String.Empty : _toPeriod = String.Empty : _fromDate = String.Empty : _toDate = String.Empty : _convCode = String.Empty
        _IntegerQty = String.Empty : _LockBalance = String.Empty : _StkTakePerYear = String.Empty : _DefaultStkTakeCycle = String.Empty : _StkTakeApproval = String.Empty
        _AllocationType = String.Empty : _ledgerPostingMode = String.Empty : _rvsReceiving = String.Empty : _rvsIssuing = String.Empty : _lockClosedPeriod = String.Empty
        ' The current period is the one field that is not text, so it gets its own new SmartPeriod
        ' instead of being left as Nothing.
        _currentPeriod = New Helper.SmartPeriod
    End Sub

End Class

End Namespace
