Imports velvatix.Helper.Context

Namespace FA

Partial Public Class ART

    ''' <summary>An asset template of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The template takes the business entity that is current when it is constructed; nothing
        ' here changes it later.
        _DTB = velvatixContext.CurrentBECode
        ' Every text field starts as an empty string, not Nothing. This includes the start and end
        ' periods, which are strings in this class, whereas AR holds its periods as SmartPeriod
        ' objects.
        _assetTemplate = String.Empty : _assetCode = String.Empty : _lookup = String.Empty : _updated = String.Empty : _name = String.Empty : _startPerd = String.Empty
        _endPerd = String.Empty : _bsAc = String.Empty : _plAc = String.Empty : _baseMeth = String.Empty : _tableCode = String.Empty : _tableCol = String.Empty
        _convCode = String.Empty : _otherMeth = String.Empty : _otherCode = String.Empty : _otherCol = String.Empty : _analF0 = String.Empty : _analF1 = String.Empty
        _analF2 = String.Empty : _analF3 = String.Empty : _analF4 = String.Empty : _analF5 = String.Empty : _analF6 = String.Empty : _analF7 = String.Empty
        _analF8 = String.Empty : _analF9 = String.Empty
        _data = String.Empty
    End Sub

End Class

End Namespace
