Imports velvatix.Helper.Context

Namespace RE

Partial Public Class JD

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        ' The business entity is read once here, so this object keeps that entity even if the
        ' current one changes later.
        _DTB = velvatixContext.CurrentBECode
        _journalType = String.Empty : _lookup = String.Empty : _journalName = String.Empty
        ' _R0 to _R9 are the ten analysis slots, and JDInfo.GetJDInfo reads them back from
        ' PSM_DATA as "_R" & i through ClassSchema(Of JD). Renaming any of these fields would
        ' break that lookup.
        _journalPresetCode = String.Empty : _R0 = String.Empty : _R1 = String.Empty
        _R2 = String.Empty : _R3 = String.Empty : _R4 = String.Empty
        _R5 = String.Empty : _R6 = String.Empty : _R7 = String.Empty
        _R8 = String.Empty : _R9 = String.Empty : _suppressAgeing = String.Empty
        _descriptionPerLine = String.Empty : _allocationMarker = String.Empty : _nextPeriodReversal = String.Empty
        _dueDateEntry = String.Empty : _uniqueReference = String.Empty : _createWithoutPause = String.Empty
        _conversion = String.Empty : _assetEntry = String.Empty : _suppressJournalEntry = String.Empty
        _suppressJournalImport = String.Empty : _suppressAccountAllocation = String.Empty : _sequenceCode = String.Empty
        ' Percent, value and sequence-number settings are strings too, so they start empty rather
        ' than zero.
        _transactionSequenceNumber = String.Empty : _inputDiscountAccount = String.Empty : _outputDiscountAccount = String.Empty
        _discountTotalPercent = String.Empty : _discountTotalValue = String.Empty : _autoTaxIndicator = String.Empty
        _taxDebitIndicator = String.Empty : _taxCreditIndicator = String.Empty : _taxCreditorTradeIndicator = String.Empty
        _taxProfitOrLossIndicator = String.Empty : _taxBalanceSheetIndicator = String.Empty : _taxMemoIndicator = String.Empty
        _stopCreditIndicator = String.Empty : _stopDebitIndicator = String.Empty : _stopCreditorTradeIndicator = String.Empty
        _stopProfitOrLossIndicator = String.Empty : _stopBalanceSheetIndicator = String.Empty : _stopMemoIndicator = String.Empty
        ' JDInfoList.ContainsLiveCode passes the JDInfo copy of _dag to DAG.CanAccess, so this
        ' empty start value is what a type saved without a group carries.
        _ioTaxIndicator = String.Empty : _otherAmtBalOv = String.Empty : _dag = String.Empty
        _reportDefinition = String.Empty : _extendedDescTemplate = String.Empty : _trefSequence = String.Empty
        _data = String.Empty : _dueDateName = String.Empty : _extDate0Name = String.Empty
        _extDesc0Name = String.Empty : _memoAmtName = String.Empty : _convCodeName = String.Empty
        _convRateName = String.Empty : _otherAmtName = String.Empty
    End Sub

End Class

End Namespace
