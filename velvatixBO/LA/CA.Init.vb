Imports velvatix.Helper.Context

Namespace LA

Partial Public Class CA

    ''' <summary>An account of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' Read once when the object is built, so the account belongs to the business entity
        ' current at that moment.
        _DTB = velvatixContext.CurrentBECode
        ' Every listed text field starts as an empty string instead of Nothing, so a new account
        ' has no Nothing values in these fields.
        _accntCode = String.Empty : _lookup = String.Empty : _accntName = String.Empty : _accntType = String.Empty : _balnceOpn = String.Empty : _suspend = String.Empty
        _convCntrl = String.Empty : _convCode = String.Empty : _suppReval = String.Empty : _commitAcc = String.Empty : _comments = String.Empty : _enterAnal = String.Empty
        _addCode = String.Empty : _directDb = String.Empty : _priority = String.Empty : _payMethod = String.Empty : _paymntTrm = String.Empty : _transPres = String.Empty
        _allocProg = String.Empty : _userArea = String.Empty : _analA0 = String.Empty : _analA1 = String.Empty : _analA2 = String.Empty : _analA3 = String.Empty
        _analA4 = String.Empty : _analA5 = String.Empty : _analA6 = String.Empty : _analA7 = String.Empty : _analA8 = String.Empty : _analA9 = String.Empty
        _taxCode = String.Empty : _data1 = String.Empty : _settlement = String.Empty : _linkAcc = String.Empty : _defBankCode = String.Empty : _overTolInd = String.Empty
        ' An empty RequiredT setting is the value CAInfo.NeedT maps to -1, where the journal type
        ' decides whether the analysis code is needed.
        _esrTemplate = String.Empty : _requiredT0 = String.Empty : _requiredT1 = String.Empty : _requiredT2 = String.Empty : _requiredT3 = String.Empty : _requiredT4 = String.Empty
        _requiredT5 = String.Empty : _requiredT6 = String.Empty : _requiredT7 = String.Empty : _requiredT8 = String.Empty : _requiredT9 = String.Empty
    End Sub

End Class

End Namespace
