Namespace PO

Partial Public Class PIH

    ''' <summary>A blank invoice of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' _DTB takes the business entity current at creation. Every text field, _delAddAdhoc
        ' included, starts as an empty string, so a blank invoice holds no Nothing strings.
        _delAddAdhoc = String.Empty : _DTB = Helper.Context.velvatixContext.CurrentBECode : _invRef = String.Empty : _suppCode = String.Empty : _suppInvRef = String.Empty
        _status = String.Empty : _invCd = String.Empty : _transType = String.Empty : _comments = String.Empty : _orderRef = String.Empty
        _linkText = String.Empty : _analM0 = String.Empty : _analM1 = String.Empty : _analM2 = String.Empty : _analM3 = String.Empty
        _analM4 = String.Empty : _analM5 = String.Empty : _analM6 = String.Empty : _analM7 = String.Empty : _analM8 = String.Empty
        _analM9 = String.Empty : _idReleased = String.Empty : _voidStatus = String.Empty : _exSuppCode1 = String.Empty : _exSuppCode2 = String.Empty
        _exText1 = String.Empty : _exText2 = String.Empty : _exText3 = String.Empty : _exText4 = String.Empty : _exText5 = String.Empty
        _exText6 = String.Empty : _exText7 = String.Empty
        ' _invPrd gets its own new SmartPeriod, so the invoice period is never Nothing on a blank
        ' invoice.
        _invPrd = New Helper.SmartPeriod
    End Sub

End Class

End Namespace
