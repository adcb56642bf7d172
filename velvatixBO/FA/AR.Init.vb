Imports velvatix.Helper

Namespace FA
Partial Public Class AR
    ''' <summary>An asset record belongs to the business entity current when it is made or loaded
    ''' (as AB); a new one starts blank.</summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _assetTemplate = String.Empty : _assetCode = String.Empty : _lookup = String.Empty : _name = String.Empty
        _status = String.Empty : _bsAc = String.Empty : _plAc = String.Empty : _disposed = String.Empty
        _transPres = String.Empty : _baseMeth = String.Empty : _tableCode = String.Empty : _tableCol = String.Empty
        _convCode = String.Empty : _otherMeth = String.Empty : _otherCode = String.Empty : _otherCol = String.Empty
        _analF0 = String.Empty : _analF1 = String.Empty : _analF2 = String.Empty : _analF3 = String.Empty : _analF4 = String.Empty
        _analF5 = String.Empty : _analF6 = String.Empty : _analF7 = String.Empty : _analF8 = String.Empty : _analF9 = String.Empty
        _fvOver = String.Empty
        _startPerd = New SmartPeriod : _endPerd = New SmartPeriod : _lastPerd = New SmartPeriod : _dispPerd = New SmartPeriod
    End Sub
End Class
End Namespace
