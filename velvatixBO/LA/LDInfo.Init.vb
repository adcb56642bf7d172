Namespace LA
    Partial Public Class LDInfo
        ''' <summary>Ledger settings start empty, with the ledger record's table code; a fetch fills them.</summary>
        Private Sub New()
            ' The table code is copied from LD.SUNTB when the object is built; every other setting
            ' below stays empty until a fetch fills it.
            SUNTB = LD.SUNTB
            ' A fresh SmartPeriod means the current period is never Nothing, even on an object
            ' that was never fetched.
            _currentPeriod = New SmartPeriod
            ' Each text setting starts as an empty string rather than Nothing, so comparisons and
            ' Trim calls on an unfetched object work on empty text.
            _fromPeriod = String.Empty : _toPeriod = String.Empty : _forceJL = String.Empty : _jLFormat = String.Empty
            _forceJS = String.Empty : _baseAmountCode = String.Empty : _balanceBy = String.Empty : _balanceByTCode = String.Empty
            _otherAmountBalancing = String.Empty : _discountND = String.Empty : _sequenceND = String.Empty : _dayBookND = String.Empty
            _roughMode = String.Empty : _taxND = String.Empty : _paymentTermND = String.Empty : _ratioCode = String.Empty
            _excludeFinalValue = String.Empty : _cdSequence = String.Empty : _diSequence = String.Empty : _gpSequence = String.Empty
            _gdSequence = String.Empty : _clientND = String.Empty : _extendDepnPeriodForRemaingOfTheFirstPeriod = String.Empty : _useSystemDateAsAllocPeriod = String.Empty
        End Sub
    End Class
End Namespace
