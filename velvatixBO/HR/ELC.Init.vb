Imports velvatix.Helper.Context

Namespace HR

Partial Public Class ELC

    ''' <summary>A contract of the current business entity: every text field empty, every period blank.</summary>
    Private Sub New()
        ' Ties the new contract to the business entity that is current when it is built.
        _DTB = velvatixContext.CurrentBECode
        ' Strings start as empty strings rather than Nothing, so later trimming, comparing or
        ' saving needs no null checks.
        _ctrNo = String.Empty : _version = String.Empty : _emplCode = String.Empty : _ctrType = String.Empty : _ctrStatus = String.Empty : _suspend = String.Empty
        _convCode = String.Empty : _bankAcc = String.Empty : _beneficiary = String.Empty : _bankName = String.Empty : _bankBranch = String.Empty : _bankSortCode = String.Empty
        _notes = String.Empty : _extDesc0 = String.Empty : _extDesc1 = String.Empty : _extDesc2 = String.Empty : _extDesc3 = String.Empty : _extDesc4 = String.Empty
        _extDesc5 = String.Empty : _extDesc6 = String.Empty : _extDesc7 = String.Empty : _extDesc8 = String.Empty : _extDesc9 = String.Empty : _updatedBy = String.Empty
        _ncElc0 = String.Empty : _ncElc1 = String.Empty : _ncElc2 = String.Empty : _ncElc3 = String.Empty : _ncElc4 = String.Empty : _ncElc5 = String.Empty
        _ncElc6 = String.Empty : _ncElc7 = String.Empty : _ncElc8 = String.Empty : _ncElc9 = String.Empty
        ' Each of the five periods gets its own SmartPeriod, so changing one never changes
        ' another.
        _elcPeriod1 = New SmartPeriod : _elcPeriod2 = New SmartPeriod : _elcPeriod3 = New SmartPeriod : _elcPeriod4 = New SmartPeriod : _elcPeriod5 = New SmartPeriod
    End Sub

End Class

End Namespace
