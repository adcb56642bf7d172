Namespace PI

Partial Public Class M

    ''' <summary>
    ''' A blank movement of the current business entity with no lines yet. Saves lock on the M type
    ''' itself, so movements are numbered one at a time (and the lock survives cloning).
    ''' </summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _mvmntType = String.Empty : _mvmntRef = String.Empty : _status = String.Empty : _batchNo = String.Empty
        _location = String.Empty : _convCode = String.Empty
        _salesOrd = String.Empty : _salesOrdLine = String.Empty : _purchOrd = String.Empty : _purchOrdLine = String.Empty
        _invoiceNo = String.Empty : _invoiceLine = String.Empty : _workOrd = String.Empty : _workOrdTask = String.Empty
        _docPref1 = String.Empty : _docPref2 = String.Empty : _docPref3 = String.Empty : _docPref4 = String.Empty
        _movDesc1 = String.Empty : _movDesc2 = String.Empty : _movDesc3 = String.Empty : _movDesc4 = String.Empty : _movDesc5 = String.Empty
        _analM0 = String.Empty : _analM1 = String.Empty : _analM2 = String.Empty : _analM3 = String.Empty : _analM4 = String.Empty
        _analM5 = String.Empty : _analM6 = String.Empty : _analM7 = String.Empty : _analM8 = String.Empty : _analM9 = String.Empty
        _period = New Helper.SmartPeriod
        _lockObj = GetType(M)
        _lines = MLines.NewMLines(Me)
    End Sub

End Class

End Namespace
