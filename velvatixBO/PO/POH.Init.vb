Namespace PO

Partial Public Class POH

    ''' <summary>A blank order of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' _poPrefix, _join and _delAddAdhoc are set empty along with the other text fields, and
        ' _DTB records the business entity current at creation. A blank order therefore holds no
        ' Nothing string.
        _poPrefix = String.Empty : _DTB = Helper.Context.velvatixContext.CurrentBECode : _orderRef = String.Empty : _suppCode = String.Empty : _secondRef = String.Empty
        _status = String.Empty : _orderCd = String.Empty : _transType = String.Empty : _delAdd = String.Empty : _comments = String.Empty
        _ackRef = String.Empty : _delAdvisd = String.Empty : _linkText = String.Empty : _analM0 = String.Empty : _analM1 = String.Empty
        _analM2 = String.Empty : _analM3 = String.Empty : _analM4 = String.Empty : _analM5 = String.Empty : _analM6 = String.Empty
        _analM7 = String.Empty : _analM8 = String.Empty : _analM9 = String.Empty : _grnInd = String.Empty : _idReleased = String.Empty
        _postUnappGrn = String.Empty : _voidStatus = String.Empty : _exSuppCode1 = String.Empty : _exSuppCode2 = String.Empty : _exText1 = String.Empty
        _exText2 = String.Empty : _exText3 = String.Empty : _exText4 = String.Empty : _exText5 = String.Empty : _exText6 = String.Empty
        _exText7 = String.Empty : _join = String.Empty : _delAddAdhoc = String.Empty
        ' _orderPrd starts as a new SmartPeriod object, so the order period can be read without a
        ' check for Nothing.
        _orderPrd = New Helper.SmartPeriod
    End Sub

End Class

End Namespace
