Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE

Partial Public Class ARJLine

    ''' <summary>A blank line of the current business entity, in an empty period; text fields start empty.</summary>
    Private Sub New()
        ' A new line takes the current business entity code when it is constructed, so it stays
        ' tied to the entity that was active then.
        _DTB = velvatixContext.CurrentBECode
        _period = New SmartPeriod
        _allocPeriod = New SmartPeriod
        ' Text fields start as empty strings, never Nothing, and both periods start empty.
        _SITE = String.Empty : _clientId = String.Empty : _agentId = String.Empty
        _propertyId = String.Empty : _contractId = String.Empty : _profInvNo = String.Empty
        _invoiceNo = String.Empty : _cleardown = String.Empty : _accntCode = String.Empty : _dC = String.Empty
        _allocation = String.Empty : _jrnalType = String.Empty : _jrnalSrce = String.Empty
        _treference = String.Empty : _descriptn = String.Empty : _assetInd = String.Empty
        _assetCode = String.Empty : _assetSub = String.Empty : _convCode = String.Empty
        _otherDp = String.Empty : _reversal = String.Empty : _lossGain = String.Empty
        _roughFlag = String.Empty : _inUseFlag = String.Empty : _analR0 = String.Empty
        _analR1 = String.Empty : _analR2 = String.Empty : _analR3 = String.Empty
        _analR4 = String.Empty : _analR5 = String.Empty : _analR6 = String.Empty
        _analR7 = String.Empty : _analR8 = String.Empty : _analR9 = String.Empty
        _allocInProgress = String.Empty : _holdOpId = String.Empty
        ' The line is a CSLA child and is saved through its parent list.
        MarkAsChild()
    End Sub

    ''' <summary>
    ''' Only the journal type is set. Unlike ARJILine's typed constructor, this one never checks
    ''' rules.
    ''' </summary>
    Private Sub New(ByVal pJrnalType As String)
        Me.New()
        _jrnalType = If(pJrnalType, String.Empty)
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        ' The rules run after Fetch so they see the loaded values, and they are skipped when
        ' validation is suppressed.
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
