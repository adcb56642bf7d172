Namespace PB

Partial Public Class IB

    ''' <summary>A blank balance of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _itemCode = String.Empty : _location = String.Empty : _lookup = String.Empty : _minType = String.Empty
        _maxType = String.Empty : _binName = String.Empty : _stCurrDt = String.Empty
    End Sub

End Class

End Namespace
