Imports velvatix.Helper.Context

Namespace LA

Partial Public Class CL

    ''' <summary>A client of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The entity code is read once, when the object is built, so a client created before the
        ' current entity changes keeps the earlier entity's code.
        _DTB = velvatixContext.CurrentBECode
        ' Every text field starts as String.Empty rather than Nothing, so a new client reads back
        ' empty strings before any data is loaded.
        _adbCode = String.Empty : _lookup = String.Empty : _address1 = String.Empty : _accntCode = String.Empty : _analAddr = String.Empty : _pickMeth = String.Empty
        _priority = String.Empty : _lastTran = String.Empty : _tranPres = String.Empty : _analC0 = String.Empty : _analC1 = String.Empty : _analC2 = String.Empty
        _analC3 = String.Empty : _analC4 = String.Empty : _analC5 = String.Empty : _analC6 = String.Empty : _analC7 = String.Empty : _analC8 = String.Empty
        ' _paymentTerms is kept as text here, and CLInfo turns it into a number later.
        _analC9 = String.Empty : _paymentTerms = String.Empty : _discountDays = String.Empty : _discountRate = String.Empty : _credLimBlock = String.Empty : _defPodType = String.Empty
        _bankSubcode = String.Empty
    End Sub

End Class

End Namespace
