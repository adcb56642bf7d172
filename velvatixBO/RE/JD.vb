' Represents one journal-type definition as an editable CSLA business object, keyed by JournalType
' and stored as one row of the shared velvatix_RFMSC table whose VELVATIX_TB column is "RJD".
' Apart from the key, lookup and update stamp, every setting lives inside one packed string,
' _data. DataPortal_Fetch unpacks that string field by field through ClassSchema.GetSubData, and
' DataPortal_Insert hands each field back through SetSubData before a single InsertUpdate call
' writes the row. Callers use the shared factories and Save, which route through the CSLA data
' portal to the DataPortal_ methods; NewJD and CloneJD first ask the database, through
' ExistsCommand, whether the key is already taken. Rules are registered once in
' AddSharedCommonRules and rerun by each setter through PropertyHasChanged, and the JDInfoList
' cache is invalidated around saves.
Imports Csla
Imports velvatix.Helper
Imports velvatix.DAL
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.spcExtensions
Imports System.Data.SqlClient

Namespace RE
<Serializable()> _
Partial Public Class JD
    Inherits BusinessBase(Of JD)
    Implements Helper.IGenPartObject, IDocLink

    ''' <summary>
    ''' Database code that scopes every fetch and delete in this class to one VELVATIX_DB value.
    ''' ExistsCommand does not read this field; it carries its own copy, filled from the current
    ''' context's BE code.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' Table discriminator written into VELVATIX_TB. Every query, insert and delete here filters on
    ''' it, so rows belonging to other reference types in the same table are never touched. The
    ''' nested ExistsCommand also reads this shared constant.
    ''' </summary>
    Friend Const _SUNTB As String = "RJD"

#Region " Business Methods & Properties "
    ''' <summary>
    ''' Primary key. It has no setter, so it changes only in DataPortal_Create, DataPortal_Fetch or
    ''' CloneJD. GetIdValue returns it, which makes CSLA's identity comparison between two JD
    ''' instances follow this value.
    ''' </summary>
    Private _journalType As String
    ''' <summary>
    ''' Flags the property as the key column for data-bound designers and tools; it has no effect on
    ''' validation or storage.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JournalType() As String
        Get
            ' Passing True makes CSLA throw on a denied read instead of returning False.
            ' AddAuthorizationRules registers nothing, so under CSLA's default every read and
            ' write check here passes.
            CanReadProperty("JournalType", True)
            Return _journalType
        End Get
    End Property

    Private _lookup As String
    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            ' Setter pattern shared by most string properties below: the write check runs first,
            ' then Nothing becomes String.Empty so the later Equals call and the packed _data
            ' string never receive Nothing.
            CanWriteProperty("Lookup", True)
            If value Is Nothing Then value = String.Empty
            ' String.Equals is ordinal and case-sensitive, so changing "abc" to "ABC" counts as a
            ' change. Assigning identical text leaves IsDirty untouched and raises no
            ' notification.
            If Not _lookup.Equals(value) Then
                _lookup = value
                ' PropertyHasChanged marks the object dirty, reruns the rules bound to "Lookup"
                ' (the ten-character limit) and raises PropertyChanged for bound controls.
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the last-save stamp. The property exposes only the SmartDate's Text, so reads, writes
    ''' and the change test all work on the text form, which DataPortal_Fetch fills from the UPDATED
    ''' column.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate
    Public Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison is between texts, not dates, so two spellings of the same day still
            ' count as a change.
            If Not _updated.Text.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Private _journalName As String
    ''' <summary>
    ''' Free-text name; no rule in AddSharedCommonRules limits its length.
    ''' </summary>
    Public Property JournalName() As String
        Get
            CanReadProperty("JournalName", True)
            Return _journalName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JournalName", True)
            If value Is Nothing Then value = String.Empty
            If Not _journalName.Equals(value) Then
                _journalName = value
                PropertyHasChanged("JournalName")
            End If
        End Set
    End Property

    Private _journalPresetCode As String
    ''' <summary>
    ''' Limited to five characters by a StringMaxLength rule.
    ''' </summary>
    Public Property JournalPresetCode() As String
        Get
            CanReadProperty("JournalPresetCode", True)
            Return _journalPresetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JournalPresetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _journalPresetCode.Equals(value) Then
                _journalPresetCode = value
                PropertyHasChanged("JournalPresetCode")
            End If
        End Set
    End Property

    Private _R0 As String
    ''' <summary>
    ''' R0 to R9 are ten parallel codes with identical setters. AddSharedCommonRules gives each slot
    ''' the same whitespace regex and the same LA.NDInfoList.ContainsCode check, so a rule change
    ''' meant for one slot has to be repeated for all ten.
    ''' </summary>
    Public Property R0() As String
        Get
            CanReadProperty("R0", True)
            Return _R0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R0", True)
            If value Is Nothing Then value = String.Empty
            If Not _R0.Equals(value) Then
                _R0 = value
                ' Reruns both rules for R0: first the regex, then the code lookup.
                PropertyHasChanged("R0")
            End If
        End Set
    End Property

    Private _R1 As String
    Public Property R1() As String
        Get
            CanReadProperty("R1", True)
            Return _R1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R1", True)
            If value Is Nothing Then value = String.Empty
            If Not _R1.Equals(value) Then
                _R1 = value
                PropertyHasChanged("R1")
            End If
        End Set
    End Property

    Private _R2 As String
    Public Property R2() As String
        Get
            CanReadProperty("R2", True)
            Return _R2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R2", True)
            If value Is Nothing Then value = String.Empty
            If Not _R2.Equals(value) Then
                _R2 = value
                PropertyHasChanged("R2")
            End If
        End Set
    End Property

    Private _R3 As String
    Public Property R3() As String
        Get
            CanReadProperty("R3", True)
            Return _R3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R3", True)
            If value Is Nothing Then value = String.Empty
            If Not _R3.Equals(value) Then
                _R3 = value
                PropertyHasChanged("R3")
            End If
        End Set
    End Property

    Private _R4 As String
    Public Property R4() As String
        Get
            CanReadProperty("R4", True)
            Return _R4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R4", True)
            If value Is Nothing Then value = String.Empty
            If Not _R4.Equals(value) Then
                _R4 = value
                PropertyHasChanged("R4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as R0; the slot number is used only in the property name and the _data key.
    ''' </summary>
    Private _R5 As String
    Public Property R5() As String
        Get
            CanReadProperty("R5", True)
            Return _R5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R5", True)
            If value Is Nothing Then value = String.Empty
            If Not _R5.Equals(value) Then
                _R5 = value
                PropertyHasChanged("R5")
            End If
        End Set
    End Property

    Private _R6 As String
    Public Property R6() As String
        Get
            CanReadProperty("R6", True)
            Return _R6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R6", True)
            If value Is Nothing Then value = String.Empty
            If Not _R6.Equals(value) Then
                _R6 = value
                PropertyHasChanged("R6")
            End If
        End Set
    End Property

    Private _R7 As String
    Public Property R7() As String
        Get
            CanReadProperty("R7", True)
            Return _R7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R7", True)
            If value Is Nothing Then value = String.Empty
            If Not _R7.Equals(value) Then
                _R7 = value
                PropertyHasChanged("R7")
            End If
        End Set
    End Property

    Private _R8 As String
    Public Property R8() As String
        Get
            CanReadProperty("R8", True)
            Return _R8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R8", True)
            If value Is Nothing Then value = String.Empty
            If Not _R8.Equals(value) Then
                _R8 = value
                PropertyHasChanged("R8")
            End If
        End Set
    End Property

    Private _R9 As String
    Public Property R9() As String
        Get
            CanReadProperty("R9", True)
            Return _R9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("R9", True)
            If value Is Nothing Then value = String.Empty
            If Not _R9.Equals(value) Then
                _R9 = value
                PropertyHasChanged("R9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as raw text. No rule checks it, so whatever is assigned is stored in _data as given and
    ''' comes back through Fetch trimmed.
    ''' </summary>
    Private _suppressAgeing As String ' /MD
    Public Property SuppressAgeing() As String
        Get
            CanReadProperty("SuppressAgeing", True)
            Return _suppressAgeing
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppressAgeing", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppressAgeing.Equals(value) Then
                _suppressAgeing = value
                PropertyHasChanged("SuppressAgeing")
            End If
        End Set
    End Property

    Private _descriptionPerLine As String ' N
    ''' <summary>
    ''' The only flag-style string with a rule: it must be a single "Y", "-" or whitespace
    ''' character, or have no characters at all. "Y" passes, while "N" or "YY" is reported as
    ''' broken.
    ''' </summary>
    Public Property DescriptionPerLine() As String
        Get
            CanReadProperty("DescriptionPerLine", True)
            Return _descriptionPerLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DescriptionPerLine", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptionPerLine.Equals(value) Then
                _descriptionPerLine = value
                PropertyHasChanged("DescriptionPerLine")
            End If
        End Set
    End Property

    Private _allocationMarker As String ' @ 
    ''' <summary>
    ''' Raw text with no rule; it goes into _data under "_allocationMarker".
    ''' </summary>
    Public Property AllocationMarker() As String
        Get
            CanReadProperty("AllocationMarker", True)
            Return _allocationMarker
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AllocationMarker", True)
            If value Is Nothing Then value = String.Empty
            If Not _allocationMarker.Equals(value) Then
                _allocationMarker = value
                PropertyHasChanged("AllocationMarker")
            End If
        End Set
    End Property

    Private _nextPeriodReversal As String ''Y
    ''' <summary>
    ''' Shares its field with AutoReverse below. This property shows the raw text, and AutoReverse
    ''' views the same text as a Y/not-Y flag.
    ''' </summary>
    Public Property NextPeriodReversal() As String
        Get
            CanReadProperty("NextPeriodReversal", True)
            Return _nextPeriodReversal
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPeriodReversal", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextPeriodReversal.Equals(value) Then
                _nextPeriodReversal = value
                PropertyHasChanged("NextPeriodReversal")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Boolean view of _nextPeriodReversal. Trace: a stored "N" reads False; setting False changes
    ''' nothing; setting True writes "Y"; setting False again writes String.Empty, not "N".
    ''' </summary>
    Public Property AutoReverse() As Boolean
        Get
            CanReadProperty("AutoReverse", True)
            Return _nextPeriodReversal = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AutoReverse", True)
            ' The change test compares the current flag state with the new value, so setting a
            ' flag that is already in that state raises nothing.
            If (_nextPeriodReversal = "Y") <> value Then
                If value Then
                    _nextPeriodReversal = "Y"
                Else : _nextPeriodReversal = String.Empty
                End If
                ' Only "AutoReverse" is announced. A control bound to NextPeriodReversal is not
                ' notified even though its text has just changed.
                PropertyHasChanged("AutoReverse")
            End If
        End Set
    End Property

    Private _dueDateEntry As String
    ''' <summary>
    ''' Flag with no string counterpart. Only "Y" reads True, and False is stored as String.Empty.
    ''' </summary>
    Public Property DueDateEntry() As Boolean
        Get
            CanReadProperty("DueDateEntry", True)
            Return _dueDateEntry = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("DueDateEntry", True)
            If (_dueDateEntry = "Y") <> value Then
                If value Then
                    _dueDateEntry = "Y"
                Else : _dueDateEntry = String.Empty
                End If
                PropertyHasChanged("DueDateEntry")
            End If
        End Set
    End Property

    Private _uniqueReference As String ' ''N
    Public Property UniqueReference() As Boolean
        Get
            CanReadProperty("UniqueReference", True)
            ' Unlike AutoReverse, this test trims and ignores case, so a stored " y" reads True,
            ' while AutoReverse's plain = test against "Y" does not trim.
            Return _uniqueReference.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("UniqueReference", True)
            ' The same trimmed comparison decides whether anything changed. A stored "y" therefore
            ' counts as already True, and setting True leaves the raw text "y" in place.
            If _uniqueReference.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase) <> value Then
                If value Then
                    _uniqueReference = "Y"
                Else
                    _uniqueReference = String.Empty
                End If
                PropertyHasChanged("UniqueReference")
            End If
        End Set
    End Property
    Private _createWithoutPause As String ' N
    ''' <summary>
    ''' Follows UniqueReference exactly: trimmed, case-insensitive read, and "Y" or String.Empty on
    ''' write.
    ''' </summary>
    Public Property CreateWithoutPause() As Boolean
        Get
            CanReadProperty("CreateWithoutPause", True)
            Return _createWithoutPause.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("CreateWithoutPause", True)
            If _createWithoutPause.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase) <> value Then
                If value Then
                    _createWithoutPause = "Y"
                Else
                    _createWithoutPause = String.Empty
                End If
                PropertyHasChanged("CreateWithoutPause")
            End If
        End Set
    End Property

    Private _conversion As String
    ''' <summary>
    ''' Same Y/not-Y mapping as DueDateEntry, using the plain = test.
    ''' </summary>
    Public Property Conversion() As Boolean
        Get
            CanReadProperty("Conversion", True)
            Return _conversion = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("Conversion", True)
            If (_conversion = "Y") <> value Then
                If value Then
                    _conversion = "Y"
                Else : _conversion = String.Empty
                End If
                PropertyHasChanged("Conversion")
            End If
        End Set
    End Property

    Private _assetEntry As String
    ''' <summary>
    ''' Unlike the flags above, neither accessor calls CanReadProperty or CanWriteProperty. The
    ''' setter still marks the object dirty through PropertyHasChanged.
    ''' </summary>
    Public Property AssetEntry() As Boolean
        Get
            Return _assetEntry = "Y"
        End Get
        Set(ByVal value As Boolean)
            If (_assetEntry = "Y") <> value Then
                If value Then
                    _assetEntry = "Y"
                Else : _assetEntry = String.Empty
                End If
                PropertyHasChanged("AssetEntry")
            End If
        End Set
    End Property

    Private _suppressJournalEntry As String
    Public Property SuppressJournalEntry() As Boolean
        Get
            ' Case-insensitive but untrimmed. Fetch already trims every sub-field, so padding
            ' matters only for text placed in the field some other way.
            Return _suppressJournalEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' The change test goes through the getter, so a stored "y" counts as True and setting
            ' True writes nothing.
            If Not SuppressJournalEntry.Equals(value) Then
                ' True is stored as "Y" and False as String.Empty, the same encoding the other
                ' flags use.
                _suppressJournalEntry = If(value, "Y", String.Empty)
                PropertyHasChanged("SuppressJournalEntry")
            End If
        End Set
    End Property

    Private _suppressJournalImport As String
    Public Property SuppressJournalImport() As Boolean
        Get
            ' Same encoding and change test as SuppressJournalEntry, with no authorization checks.
            Return _suppressJournalImport.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not SuppressJournalImport.Equals(value) Then
                _suppressJournalImport = If(value, "Y", String.Empty)
                PropertyHasChanged("SuppressJournalImport")
            End If
        End Set
    End Property

    Private _suppressAccountAllocation As String
    Public Property SuppressAccountAllocation() As Boolean
        Get
            ' Same encoding and change test as SuppressJournalEntry, with no authorization checks.
            Return _suppressAccountAllocation.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not SuppressAccountAllocation.Equals(value) Then
                _suppressAccountAllocation = If(value, "Y", String.Empty)
                PropertyHasChanged("SuppressAccountAllocation")
            End If
        End Set
    End Property

    Private _sequenceCode As String
    ''' <summary>
    ''' Limited to five characters by a StringMaxLength rule.
    ''' </summary>
    Public Property SequenceCode() As String
        Get
            CanReadProperty("SequenceCode", True)
            Return _sequenceCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SequenceCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _sequenceCode.Equals(value) Then
                _sequenceCode = value
                PropertyHasChanged("SequenceCode")
            End If
        End Set
    End Property

    Private _transactionSequenceNumber As String
    ''' <summary>
    ''' Stored as text with no rule. No numeric parsing happens in this class, and the same holds
    ''' for the discount fields that follow.
    ''' </summary>
    Public Property TransactionSequenceNumber() As String
        Get
            CanReadProperty("TransactionSequenceNumber", True)
            Return _transactionSequenceNumber
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransactionSequenceNumber", True)
            If value Is Nothing Then value = String.Empty
            If Not _transactionSequenceNumber.Equals(value) Then
                _transactionSequenceNumber = value
                PropertyHasChanged("TransactionSequenceNumber")
            End If
        End Set
    End Property

    Private _inputDiscountAccount As String
    Public Property InputDiscountAccount() As String
        Get
            CanReadProperty("InputDiscountAccount", True)
            Return _inputDiscountAccount
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InputDiscountAccount", True)
            If value Is Nothing Then value = String.Empty
            If Not _inputDiscountAccount.Equals(value) Then
                _inputDiscountAccount = value
                PropertyHasChanged("InputDiscountAccount")
            End If
        End Set
    End Property

    Private _outputDiscountAccount As String
    Public Property OutputDiscountAccount() As String
        Get
            CanReadProperty("OutputDiscountAccount", True)
            Return _outputDiscountAccount
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OutputDiscountAccount", True)
            If value Is Nothing Then value = String.Empty
            If Not _outputDiscountAccount.Equals(value) Then
                _outputDiscountAccount = value
                PropertyHasChanged("OutputDiscountAccount")
            End If
        End Set
    End Property

    Private _discountTotalPercent As String
    ''' <summary>
    ''' A percentage kept as text. Nothing here checks that it parses as a number or lies in a
    ''' range.
    ''' </summary>
    Public Property DiscountTotalPercent() As String
        Get
            CanReadProperty("DiscountTotalPercent", True)
            Return _discountTotalPercent
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DiscountTotalPercent", True)
            If value Is Nothing Then value = String.Empty
            If Not _discountTotalPercent.Equals(value) Then
                _discountTotalPercent = value
                PropertyHasChanged("DiscountTotalPercent")
            End If
        End Set
    End Property

    Private _discountTotalValue As String
    Public Property DiscountTotalValue() As String
        Get
            CanReadProperty("DiscountTotalValue", True)
            Return _discountTotalValue
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DiscountTotalValue", True)
            If value Is Nothing Then value = String.Empty
            If Not _discountTotalValue.Equals(value) Then
                _discountTotalValue = value
                PropertyHasChanged("DiscountTotalValue")
            End If
        End Set
    End Property

    Private _autoTaxIndicator As String
    ''' <summary>
    ''' The tax and stop indicator properties from here to IoTaxIndicator share the plain string
    ''' setter pattern and have no validation rules. Each one round-trips through _data under its
    ''' own field name.
    ''' </summary>
    Public Property AutoTaxIndicator() As String
        Get
            CanReadProperty("AutoTaxIndicator", True)
            Return _autoTaxIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AutoTaxIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _autoTaxIndicator.Equals(value) Then
                _autoTaxIndicator = value
                PropertyHasChanged("AutoTaxIndicator")
            End If
        End Set
    End Property

    Private _taxDebitIndicator As String
    Public Property TaxDebitIndicator() As String
        Get
            CanReadProperty("TaxDebitIndicator", True)
            Return _taxDebitIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxDebitIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxDebitIndicator.Equals(value) Then
                _taxDebitIndicator = value
                PropertyHasChanged("TaxDebitIndicator")
            End If
        End Set
    End Property

    Private _taxCreditIndicator As String
    Public Property TaxCreditIndicator() As String
        Get
            CanReadProperty("TaxCreditIndicator", True)
            Return _taxCreditIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxCreditIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxCreditIndicator.Equals(value) Then
                _taxCreditIndicator = value
                PropertyHasChanged("TaxCreditIndicator")
            End If
        End Set
    End Property

    Private _taxCreditorTradeIndicator As String
    Public Property TaxCreditorTradeIndicator() As String
        Get
            CanReadProperty("TaxCreditorTradeIndicator", True)
            Return _taxCreditorTradeIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxCreditorTradeIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxCreditorTradeIndicator.Equals(value) Then
                _taxCreditorTradeIndicator = value
                PropertyHasChanged("TaxCreditorTradeIndicator")
            End If
        End Set
    End Property

    Private _taxProfitOrLossIndicator As String
    Public Property TaxProfitOrLossIndicator() As String
        Get
            CanReadProperty("TaxProfitOrLossIndicator", True)
            Return _taxProfitOrLossIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxProfitOrLossIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxProfitOrLossIndicator.Equals(value) Then
                _taxProfitOrLossIndicator = value
                PropertyHasChanged("TaxProfitOrLossIndicator")
            End If
        End Set
    End Property

    Private _taxBalanceSheetIndicator As String
    Public Property TaxBalanceSheetIndicator() As String
        Get
            CanReadProperty("TaxBalanceSheetIndicator", True)
            Return _taxBalanceSheetIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxBalanceSheetIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxBalanceSheetIndicator.Equals(value) Then
                _taxBalanceSheetIndicator = value
                PropertyHasChanged("TaxBalanceSheetIndicator")
            End If
        End Set
    End Property

    Private _taxMemoIndicator As String
    Public Property TaxMemoIndicator() As String
        Get
            CanReadProperty("TaxMemoIndicator", True)
            Return _taxMemoIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxMemoIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxMemoIndicator.Equals(value) Then
                _taxMemoIndicator = value
                PropertyHasChanged("TaxMemoIndicator")
            End If
        End Set
    End Property

    Private _stopCreditIndicator As String
    ''' <summary>
    ''' Stop indicators follow the same pattern as the tax indicators above.
    ''' </summary>
    Public Property StopCreditIndicator() As String
        Get
            CanReadProperty("StopCreditIndicator", True)
            Return _stopCreditIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopCreditIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopCreditIndicator.Equals(value) Then
                _stopCreditIndicator = value
                PropertyHasChanged("StopCreditIndicator")
            End If
        End Set
    End Property

    Private _stopDebitIndicator As String
    Public Property StopDebitIndicator() As String
        Get
            CanReadProperty("StopDebitIndicator", True)
            Return _stopDebitIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopDebitIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopDebitIndicator.Equals(value) Then
                _stopDebitIndicator = value
                PropertyHasChanged("StopDebitIndicator")
            End If
        End Set
    End Property

    Private _stopCreditorTradeIndicator As String
    Public Property StopCreditorTradeIndicator() As String
        Get
            CanReadProperty("StopCreditorTradeIndicator", True)
            Return _stopCreditorTradeIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopCreditorTradeIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopCreditorTradeIndicator.Equals(value) Then
                _stopCreditorTradeIndicator = value
                PropertyHasChanged("StopCreditorTradeIndicator")
            End If
        End Set
    End Property

    Private _stopProfitOrLossIndicator As String
    Public Property StopProfitOrLossIndicator() As String
        Get
            CanReadProperty("StopProfitOrLossIndicator", True)
            Return _stopProfitOrLossIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopProfitOrLossIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopProfitOrLossIndicator.Equals(value) Then
                _stopProfitOrLossIndicator = value
                PropertyHasChanged("StopProfitOrLossIndicator")
            End If
        End Set
    End Property

    Private _stopBalanceSheetIndicator As String
    Public Property StopBalanceSheetIndicator() As String
        Get
            CanReadProperty("StopBalanceSheetIndicator", True)
            Return _stopBalanceSheetIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopBalanceSheetIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopBalanceSheetIndicator.Equals(value) Then
                _stopBalanceSheetIndicator = value
                PropertyHasChanged("StopBalanceSheetIndicator")
            End If
        End Set
    End Property

    Private _stopMemoIndicator As String
    Public Property StopMemoIndicator() As String
        Get
            CanReadProperty("StopMemoIndicator", True)
            Return _stopMemoIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StopMemoIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _stopMemoIndicator.Equals(value) Then
                _stopMemoIndicator = value
                PropertyHasChanged("StopMemoIndicator")
            End If
        End Set
    End Property

    Private _ioTaxIndicator As String
    ''' <summary>
    ''' Last indicator stored in _data before the report-related fields.
    ''' </summary>
    Public Property IoTaxIndicator() As String
        Get
            CanReadProperty("IoTaxIndicator", True)
            Return _ioTaxIndicator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IoTaxIndicator", True)
            If value Is Nothing Then value = String.Empty
            If Not _ioTaxIndicator.Equals(value) Then
                _ioTaxIndicator = value
                PropertyHasChanged("IoTaxIndicator")
            End If
        End Set
    End Property

    Private _otherAmtBalOv As String ' N
    ''' <summary>
    ''' Raw text with no rule, stored under "_otherAmtBalOv".
    ''' </summary>
    Public Property OtherAmtBalOv() As String
        Get
            CanReadProperty("OtherAmtBalOv", True)
            Return _otherAmtBalOv
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherAmtBalOv", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherAmtBalOv.Equals(value) Then
                _otherAmtBalOv = value
                PropertyHasChanged("OtherAmtBalOv")
            End If
        End Set
    End Property

    Private _dag As String
    ''' <summary>
    ''' Checked by UsrMan.DAInfoList.ContainsDAG whenever it changes and whenever CheckRules runs on
    ''' the whole object.
    ''' </summary>
    Public Property Dag() As String
        Get
            CanReadProperty("Dag", True)
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    Private _reportDefinition As String
    ''' <summary>
    ''' Checked by RDInfoList.LiveOrEmptyCode, which is registered without a priority and so runs at
    ''' CSLA's default priority 0.
    ''' </summary>
    Public Property ReportDefinition() As String
        Get
            CanReadProperty("ReportDefinition", True)
            Return _reportDefinition
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReportDefinition", True)
            If value Is Nothing Then value = String.Empty
            If Not _reportDefinition.Equals(value) Then
                _reportDefinition = value
                PropertyHasChanged("ReportDefinition")
            End If
        End Set
    End Property

    Private _extendedDescTemplate As String
    ''' <summary>
    ''' Template text with no rule, stored under "_extendedDescTemplate".
    ''' </summary>
    Public Property ExtendedDescTemplate() As String
        Get
            CanReadProperty("ExtendedDescTemplate", True)
            Return _extendedDescTemplate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtendedDescTemplate", True)
            If value Is Nothing Then value = String.Empty
            If Not _extendedDescTemplate.Equals(value) Then
                _extendedDescTemplate = value
                PropertyHasChanged("ExtendedDescTemplate")
            End If
        End Set
    End Property

    Private _trefSequence As String
    ''' <summary>
    ''' Raw text with no rule, stored under "_trefSequence".
    ''' </summary>
    Public Property TrefSequence() As String
        Get
            CanReadProperty("TrefSequence", True)
            Return _trefSequence
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TrefSequence", True)
            If value Is Nothing Then value = String.Empty
            If Not _trefSequence.Equals(value) Then
                _trefSequence = value
                PropertyHasChanged("TrefSequence")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Packed text copied from PSM_DATA on fetch. Every setting is read out of it by name, and on
    ''' insert it is the buffer handed to SetSubData and then passed to InsertUpdate as the row's
    ''' data column.
    ''' </summary>
    Private _data As String

    Private _dueDateName As String 'new
    ''' <summary>
    ''' This and the other label properties below skip the authorization calls but keep the
    ''' Nothing-to-empty conversion and the change notification.
    ''' </summary>
    Public Property DueDateName() As String
        Get
            Return _dueDateName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _dueDateName.Equals(value) Then
                _dueDateName = value
                PropertyHasChanged("DueDateName")
            End If
        End Set
    End Property

    Private _extDate0Name As String 'new
    Public Property ExtDate0Name() As String
        Get
            Return _extDate0Name
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDate0Name.Equals(value) Then
                _extDate0Name = value
                PropertyHasChanged("ExtDate0Name")
            End If
        End Set
    End Property

    Private _extDesc0Name As String 'new
    Public Property ExtDesc0Name() As String
        Get
            Return _extDesc0Name
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc0Name.Equals(value) Then
                _extDesc0Name = value
                PropertyHasChanged("ExtDesc0Name")
            End If
        End Set
    End Property

    Private _memoAmtName As String 'new
    Public Property MemoAmtName() As String
        Get
            Return _memoAmtName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _memoAmtName.Equals(value) Then
                _memoAmtName = value
                PropertyHasChanged("MemoAmtName")
            End If
        End Set
    End Property

    Private _convCodeName As String 'new
    Public Property ConvCodeName() As String
        Get
            Return _convCodeName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _convCodeName.Equals(value) Then
                _convCodeName = value
                PropertyHasChanged("ConvCodeName")
            End If
        End Set
    End Property

    Private _convRateName As String 'new
    Public Property ConvRateName() As String
        Get
            Return _convRateName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _convRateName.Equals(value) Then
                _convRateName = value
                PropertyHasChanged("ConvRateName")
            End If
        End Set
    End Property

    Private _otherAmtName As String 'new
    Public Property OtherAmtName() As String
        Get
            Return _otherAmtName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _otherAmtName.Equals(value) Then
                _otherAmtName = value
                PropertyHasChanged("OtherAmtName")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' CSLA uses this value for Equals and GetHashCode, so two JD objects holding the same journal
    ''' type compare equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _journalType
    End Function

#Region " Validation Rules "
    ''' <summary>
    ''' Rejects only the exact text "SYSTM". The comparison is ordinal and case-sensitive, so
    ''' "systm" passes this rule.
    ''' </summary>
    Private Shared Function JournalTypeValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim objJD As JD = DirectCast(Target, JD)
        If objJD.JournalType.Equals("SYSTM") Then
            ' The localized message template gets "SYSTM" inserted at {0}; Description is what
            ' CSLA shows as the broken-rule text.
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("{0} is reserved as system journal type. Select another name"), "SYSTM")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Registers every rule on the instance's rule set. Priorities order the checks: CSLA runs
    ''' lower numbers first and, by default, skips a property's higher-priority rules once a rule at
    ''' priority 0 or above has failed.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' The second alternative accepts any text without whitespace, so "R3" or "ABC" passes
        ' while "A B" or a trailing space fails.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R0", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R1", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R2", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R3", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R4", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R5", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R6", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R7", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R8", "^R[0-9]$|^[^\s]*$"))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("R9", "^R[0-9]$|^[^\s]*$"))
        '______________________
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R0", 1)
        ' Like R0, each slot gets the code lookup at priority 1, after the priority-0 regex, so
        ' text the regex has rejected is never looked up.
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R1", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R2", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R3", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R4", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R5", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R6", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R7", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R8", 1)
        ValidationRules.AddRule(AddressOf LA.NDInfoList.ContainsCode, "R9", 1)
        '______________________
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "JournalType", 0)
        ' JournalType chain with a worked example: a blank key reports only the required rule;
        ' "ABCDEF" passes that rule but fails the five-character limit, so the SYSTM check is
        ' skipped; "SYSTM" passes both and is stopped at priority 2.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringMaxLength, New Csla.Validation.CommonRules.MaxLengthRuleArgs("JournalType", 5), 1)
        ValidationRules.AddRule(AddressOf JournalTypeValidator, "JournalType", 2)
        ' Lookup may hold at most ten characters.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringMaxLength, New Csla.Validation.CommonRules.MaxLengthRuleArgs("Lookup", 10))
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringMaxLength, New Csla.Validation.CommonRules.MaxLengthRuleArgs("JournalPresetCode", 5))
        ' Single-character pattern: "Y", "-" or one whitespace character, or text with no
        ' characters at all.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("DescriptionPerLine", "^[Y\-\s]$|^$"))
        ' SequenceCode may hold at most five characters.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringMaxLength, New Csla.Validation.CommonRules.MaxLengthRuleArgs("SequenceCode", 5))
        ValidationRules.AddRule(AddressOf UsrMan.DAInfoList.ContainsDAG, "Dag")
        ValidationRules.AddRule(AddressOf RDInfoList.LiveOrEmptyCode, "ReportDefinition")
    End Sub
    ''' <summary>
    ''' The local rules are added before the base class's rules, so they are registered first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Left empty, so no property has role restrictions and every CanReadProperty or
    ''' CanWriteProperty call here passes.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Builds an object without going through the data portal and runs every rule at once, so a
    ''' bound form immediately shows broken rules such as the missing JournalType.
    ''' </summary>
    Public Shared Function BlankJD() As JD
        Dim objJD As New JD
        objJD.ValidationRules.CheckRules()
        Return objJD
    End Function

    ''' <summary>
    ''' Asks the database through ExistsCommand before creating anything. When the key already
    ''' exists, ExceptionThower.BusinessRuleStop is called with the NOACCESS and JD resource
    ''' strings.
    ''' </summary>
    Public Shared Function NewJD(ByVal journalType As String) As JD
        If KeyDuplicated(journalType) Then
            ExceptionThower.BusinessRuleStop(Helper.SatResourceProxy.ResStr("NOACCESS"), Helper.SatResourceProxy.ResStr("JD"))
        End If
        ' The RunLocal attribute on DataPortal_Create keeps this call in the client process, so
        ' creating an object needs no server round trip.
        Return DataPortal.Create(Of JD)(New Criteria(journalType))
    End Function
    ''' <summary>
    ''' Generic-name alias of NewJD, kept for callers that address business objects by a common
    ''' method name.
    ''' </summary>
    Public Shared Function NewBO(ByVal journalType As String) As JD
        Return NewJD(journalType)
    End Function
    ''' <summary>
    ''' Routes to DataPortal_Fetch. If no row matches, the loop there never runs and the object
    ''' comes back with only default field values.
    ''' </summary>
    Public Shared Function GetJD(ByVal journalType As String) As JD
        Return DataPortal.Fetch(Of JD)(New Criteria(journalType))
    End Function
    ''' <summary>
    ''' Generic-name alias of GetJD.
    ''' </summary>
    Public Shared Function GetBO(ByVal journalType As String) As JD
        Return GetJD(journalType)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object first; it ends in DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteJD(ByVal journalType As String)
        DataPortal.Delete(New Criteria(journalType))
    End Sub

    ''' <summary>
    ''' Tightens CSLA's Save. An unchanged object raises a ValidationException carrying the NOTDIRTY
    ''' text instead of returning silently, and an invalid object raises one carrying the INVALID
    ''' text formatted with the JD name.
    ''' </summary>
    Public Overloads Overrides Function Save() As JD
        If Not Me.IsDirty Then
            Throw New Csla.Validation.ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is false when any rule is broken, so a key of "SYSTM" stops the save here.
        If Not Me.IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("JD")))
        End If
        ' Commits any open BeginEdit levels so the saved state matches what the user sees.
        ApplyEdit()
        ' Clears the cached list before the save runs, so the next list read reloads from the
        ' database; DataPortal_OnDataPortalInvokeComplete clears it again on the server side.
        JDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this definition under a new key. The duplicate check looks at the new key, not at
    ''' this object's own key.
    ''' </summary>
    Public Function CloneJD(ByVal CloningCode As String) As JD
        If KeyDuplicated(CloningCode) Then
            ExceptionThower.BusinessRuleStop(Helper.SatResourceProxy.ResStr("NOACCESS"), Helper.SatResourceProxy.ResStr("JD"))
        End If
        ' CSLA's Clone makes a deep copy through serialization, so the copy shares no state with
        ' this instance.
        Dim Clone As JD = MyBase.Clone
        Clone._journalType = CloningCode
        ' Marking the copy new makes Save take the insert path; with the old object's status it
        ' would be treated as an update of an existing row.
        Clone.MarkNew()
        ' Rules rerun because the key changed. A clone named "SYSTM" or a six-character key shows
        ' up as invalid right away.
        Clone.ValidationRules.CheckRules()
        Clone.ApplyEdit()
        Return Clone
    End Function

#End Region

#Region " Data Access & Factory I/O Methods "
    ''' <summary>
    ''' Serializable so it can cross the data portal. It carries only the key; the database scope
    ''' comes from the object's _DTB field.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public JournalType As String

        Public Sub New(ByVal journalType As String)
            Me.JournalType = journalType
        End Sub
    End Class

    ''' <summary>
    ''' Runs client-side because of RunLocal. Only the key is assigned, and CheckRules then records
    ''' every broken rule for the fresh object.
    ''' </summary>
    <Csla.RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _journalType = criteria.JournalType
        ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' Loads one definition: it matches database, table discriminator and key, then unpacks each
    ''' setting from the packed data column.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The data context comes from ContextManager and is released when the Using block ends.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' KEY_FIELDS is compared with the key exactly as passed in, while the loaded values
            ' are trimmed afterwards.
            Dim q = From _JD In ctx.DataContext.velvatix_RFMSCs _
                    Where _JD.VELVATIX_DB = _DTB _
                    AndAlso _JD.VELVATIX_TB = _SUNTB _
                    AndAlso _JD.KEY_FIELDS = criteria.JournalType
            For Each _JD In q
                ' Trailing padding from the fixed-width columns is removed with TrimEnd, so keys
                ' and lookups compare cleanly with typed values.
                _journalType = _JD.KEY_FIELDS.TrimEnd
                _lookup = _JD.LOOKUP.TrimEnd
                _updated.Text = _JD.UPDATED.TrimEnd
                ' The packed text is trimmed at its end only, and each sub-field pulled from it is
                ' then trimmed on both sides.
                _data = _JD.PSM_DATA.TrimEnd
                ' user fields here
                _journalName = ClassSchema(Of JD).GetSubData("_journalName", _data).Trim
                _journalPresetCode = ClassSchema(Of JD).GetSubData("_journalPresetCode", _data).Trim
                ' R1 to R9 are read before R0 here while Insert writes R0 first; because each call
                ' names its field, the order has no effect.
                _R1 = ClassSchema(Of JD).GetSubData("_R1", _data).Trim
                _R2 = ClassSchema(Of JD).GetSubData("_R2", _data).Trim
                _R3 = ClassSchema(Of JD).GetSubData("_R3", _data).Trim
                _R4 = ClassSchema(Of JD).GetSubData("_R4", _data).Trim
                _R5 = ClassSchema(Of JD).GetSubData("_R5", _data).Trim
                _R6 = ClassSchema(Of JD).GetSubData("_R6", _data).Trim
                _R7 = ClassSchema(Of JD).GetSubData("_R7", _data).Trim
                _R8 = ClassSchema(Of JD).GetSubData("_R8", _data).Trim
                _R9 = ClassSchema(Of JD).GetSubData("_R9", _data).Trim
                _R0 = ClassSchema(Of JD).GetSubData("_R0", _data).Trim

                ' From here on every flag and indicator is read by its field name, matching the
                ' names used in DataPortal_Insert; renaming a field breaks that pairing unless the
                ' key strings stay the same.
                _suppressAgeing = ClassSchema(Of JD).GetSubData("_suppressAgeing", _data).Trim
                _descriptionPerLine = ClassSchema(Of JD).GetSubData("_descriptionPerLine", _data).Trim
                _allocationMarker = ClassSchema(Of JD).GetSubData("_allocationMarker", _data).Trim
                _nextPeriodReversal = ClassSchema(Of JD).GetSubData("_nextPeriodReversal", _data).Trim
                _dueDateEntry = ClassSchema(Of JD).GetSubData("_dueDateEntry", _data).Trim
                _uniqueReference = ClassSchema(Of JD).GetSubData("_uniqueReference", _data).Trim
                _createWithoutPause = ClassSchema(Of JD).GetSubData("_createWithoutPause", _data).Trim
                _conversion = ClassSchema(Of JD).GetSubData("_conversion", _data).Trim
                _assetEntry = ClassSchema(Of JD).GetSubData("_assetEntry", _data).Trim
                _suppressJournalEntry = ClassSchema(Of JD).GetSubData("_suppressJournalEntry", _data).Trim
                _suppressJournalImport = ClassSchema(Of JD).GetSubData("_suppressJournalImport", _data).Trim
                _suppressAccountAllocation = ClassSchema(Of JD).GetSubData("_suppressAccountAllocation", _data).Trim
                _sequenceCode = ClassSchema(Of JD).GetSubData("_sequenceCode", _data).Trim

                _transactionSequenceNumber = ClassSchema(Of JD).GetSubData("_transactionSequenceNumber", _data).Trim
                _inputDiscountAccount = ClassSchema(Of JD).GetSubData("_inputDiscountAccount", _data).Trim
                _outputDiscountAccount = ClassSchema(Of JD).GetSubData("_outputDiscountAccount", _data).Trim
                _discountTotalPercent = ClassSchema(Of JD).GetSubData("_discountTotalPercent", _data).Trim
                _discountTotalValue = ClassSchema(Of JD).GetSubData("_discountTotalValue", _data).Trim
                _autoTaxIndicator = ClassSchema(Of JD).GetSubData("_autoTaxIndicator", _data).Trim
                _taxDebitIndicator = ClassSchema(Of JD).GetSubData("_taxDebitIndicator", _data).Trim
                _taxCreditIndicator = ClassSchema(Of JD).GetSubData("_taxCreditIndicator", _data).Trim
                _taxCreditorTradeIndicator = ClassSchema(Of JD).GetSubData("_taxCreditorTradeIndicator", _data).Trim
                _taxProfitOrLossIndicator = ClassSchema(Of JD).GetSubData("_taxProfitOrLossIndicator", _data).Trim
                _taxBalanceSheetIndicator = ClassSchema(Of JD).GetSubData("_taxBalanceSheetIndicator", _data).Trim
                _taxMemoIndicator = ClassSchema(Of JD).GetSubData("_taxMemoIndicator", _data).Trim
                _stopCreditIndicator = ClassSchema(Of JD).GetSubData("_stopCreditIndicator", _data).Trim
                _stopDebitIndicator = ClassSchema(Of JD).GetSubData("_stopDebitIndicator", _data).Trim
                _stopCreditorTradeIndicator = ClassSchema(Of JD).GetSubData("_stopCreditorTradeIndicator", _data).Trim
                _stopProfitOrLossIndicator = ClassSchema(Of JD).GetSubData("_stopProfitOrLossIndicator", _data).Trim
                _stopBalanceSheetIndicator = ClassSchema(Of JD).GetSubData("_stopBalanceSheetIndicator", _data).Trim
                _stopMemoIndicator = ClassSchema(Of JD).GetSubData("_stopMemoIndicator", _data).Trim
                _ioTaxIndicator = ClassSchema(Of JD).GetSubData("_ioTaxIndicator", _data).Trim

                _otherAmtBalOv = ClassSchema(Of JD).GetSubData("_otherAmtBalOv", _data).Trim
                _dag = ClassSchema(Of JD).GetSubData("_dag", _data).Trim
                _reportDefinition = ClassSchema(Of JD).GetSubData("_reportDefinition", _data).Trim
                _extendedDescTemplate = ClassSchema(Of JD).GetSubData("_extendedDescTemplate", _data).Trim
                _trefSequence = ClassSchema(Of JD).GetSubData("_trefSequence", _data).Trim
                _dueDateName = ClassSchema(Of JD).GetSubData("_dueDateName", _data).Trim
                _extDate0Name = ClassSchema(Of JD).GetSubData("_extDate0Name", _data).Trim
                _extDesc0Name = ClassSchema(Of JD).GetSubData("_extDesc0Name", _data).Trim
                _memoAmtName = ClassSchema(Of JD).GetSubData("_memoAmtName", _data).Trim
                _convCodeName = ClassSchema(Of JD).GetSubData("_convCodeName", _data).Trim
                _convRateName = ClassSchema(Of JD).GetSubData("_convRateName", _data).Trim
                _otherAmtName = ClassSchema(Of JD).GetSubData("_otherAmtName", _data).Trim

                ' Only the first matching row is used; any further match is ignored.
                Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update. Every setting is handed to SetSubData with _data, and the
    ''' stored procedure then writes the whole row in one call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            'user fields here
            ClassSchema(Of JD).SetSubData("_journalName", _journalName, _data)
            ' The key strings here must match the ones DataPortal_Fetch reads, or a saved value
            ' will not come back.
            ClassSchema(Of JD).SetSubData("_journalPresetCode", _journalPresetCode, _data)
            ClassSchema(Of JD).SetSubData("_R0", _R0, _data)
            ClassSchema(Of JD).SetSubData("_R1", _R1, _data)
            ClassSchema(Of JD).SetSubData("_R2", _R2, _data)
            ClassSchema(Of JD).SetSubData("_R3", _R3, _data)
            ClassSchema(Of JD).SetSubData("_R4", _R4, _data)
            ClassSchema(Of JD).SetSubData("_R5", _R5, _data)
            ClassSchema(Of JD).SetSubData("_R6", _R6, _data)
            ClassSchema(Of JD).SetSubData("_R7", _R7, _data)
            ClassSchema(Of JD).SetSubData("_R8", _R8, _data)
            ClassSchema(Of JD).SetSubData("_R9", _R9, _data)

            ClassSchema(Of JD).SetSubData("_suppressAgeing", _suppressAgeing, _data)
            ClassSchema(Of JD).SetSubData("_descriptionPerLine", _descriptionPerLine, _data)
            ClassSchema(Of JD).SetSubData("_allocationMarker", _allocationMarker, _data)
            ClassSchema(Of JD).SetSubData("_nextPeriodReversal", _nextPeriodReversal, _data)
            ClassSchema(Of JD).SetSubData("_dueDateEntry", _dueDateEntry, _data)
            ClassSchema(Of JD).SetSubData("_uniqueReference", _uniqueReference, _data)
            ClassSchema(Of JD).SetSubData("_createWithoutPause", _createWithoutPause, _data)
            ClassSchema(Of JD).SetSubData("_conversion", _conversion, _data)
            ClassSchema(Of JD).SetSubData("_assetEntry", _assetEntry, _data)
            ClassSchema(Of JD).SetSubData("_suppressJournalEntry", _suppressJournalEntry, _data)
            ClassSchema(Of JD).SetSubData("_suppressJournalImport", _suppressJournalImport, _data)
            ClassSchema(Of JD).SetSubData("_suppressAccountAllocation", _suppressAccountAllocation, _data)
            ClassSchema(Of JD).SetSubData("_sequenceCode", _sequenceCode, _data)

            ClassSchema(Of JD).SetSubData("_transactionSequenceNumber", _transactionSequenceNumber, _data)
            ClassSchema(Of JD).SetSubData("_inputDiscountAccount", _inputDiscountAccount, _data)
            ClassSchema(Of JD).SetSubData("_outputDiscountAccount", _outputDiscountAccount, _data)
            ClassSchema(Of JD).SetSubData("_discountTotalPercent", _discountTotalPercent, _data)
            ClassSchema(Of JD).SetSubData("_discountTotalValue", _discountTotalValue, _data)
            ClassSchema(Of JD).SetSubData("_autoTaxIndicator", _autoTaxIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxDebitIndicator", _taxDebitIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxCreditIndicator", _taxCreditIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxCreditorTradeIndicator", _taxCreditorTradeIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxProfitOrLossIndicator", _taxProfitOrLossIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxBalanceSheetIndicator", _taxBalanceSheetIndicator, _data)
            ClassSchema(Of JD).SetSubData("_taxMemoIndicator", _taxMemoIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopCreditIndicator", _stopCreditIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopDebitIndicator", _stopDebitIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopCreditorTradeIndicator", _stopCreditorTradeIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopProfitOrLossIndicator", _stopProfitOrLossIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopBalanceSheetIndicator", _stopBalanceSheetIndicator, _data)
            ClassSchema(Of JD).SetSubData("_stopMemoIndicator", _stopMemoIndicator, _data)
            ClassSchema(Of JD).SetSubData("_ioTaxIndicator", _ioTaxIndicator, _data)
            ClassSchema(Of JD).SetSubData("_otherAmtBalOv", _otherAmtBalOv, _data)
            ClassSchema(Of JD).SetSubData("_dag", _dag, _data)

            ClassSchema(Of JD).SetSubData("_reportDefinition", _reportDefinition, _data)
            ClassSchema(Of JD).SetSubData("_extendedDescTemplate", _extendedDescTemplate, _data)
            ClassSchema(Of JD).SetSubData("_trefSequence", _trefSequence, _data)
            ClassSchema(Of JD).SetSubData("_dueDateName", _dueDateName, _data)
            ClassSchema(Of JD).SetSubData("_extDate0Name", _extDate0Name, _data)
            ClassSchema(Of JD).SetSubData("_extDesc0Name", _extDesc0Name, _data)
            ClassSchema(Of JD).SetSubData("_memoAmtName", _memoAmtName, _data)
            ClassSchema(Of JD).SetSubData("_convCodeName", _convCodeName, _data)
            ClassSchema(Of JD).SetSubData("_convRateName", _convRateName, _data)
            ClassSchema(Of JD).SetSubData("_otherAmtName", _otherAmtName, _data)

            ' The key is trimmed before writing, and today's date passes through the ToSunDate
            ' extension to become the row's update stamp.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _SUNTB, _journalType.Trim, _lookup, Today.ToSunDate, _data)
        End Using
    End Sub

    ''' <summary>
    ''' Update reuses Insert because the InsertUpdate procedure it calls handles both a new and an
    ''' existing row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes the row for this object's current key through the same path DeleteJD uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_journalType))
    End Sub

    ''' <summary>
    ''' Uses a plain parameterized SQL command through ConnectionManager instead of the data context
    ''' used for reads and writes.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cmd = ctx.Connection.CreateSQLCommand
                cmd.CommandType = CommandType.Text
                ' Deletes every row matching the three columns.
                cmd.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                ' SqlClient treats a parameter whose value is Nothing as not supplied, so Nothing
                ' is replaced by String.Empty before binding.
                cmd.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                cmd.Parameters.AddWithValue("@VELVATIX_TB", _SUNTB)
                cmd.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.JournalType, String.Empty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data-portal operation. The cache is cleared only when the code is running
    ''' on a remote data-portal server, which complements the client-side clear in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server _
            Then JDInfoList.InvalidateCache()
    End Sub
#End Region


#Region " Exists functions "
    ''' <summary>
    ''' Answers from the cached JDInfoList rather than the database, so it may differ from
    ''' KeyDuplicated until the cache reloads.
    ''' </summary>
    Public Shared Function Exists(ByVal journalType As String) As Boolean
        Return JDInfoList.ContainsCode(journalType, Nothing)
    End Function

    ''' <summary>
    ''' Always asks the database, scoped to the current context's BE code rather than to an
    ''' instance's _DTB.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal journalType As String) As Boolean
        ' DataPortal.Execute returns the command object after it has run, which may be a different
        ' instance when the portal is remote, so the result is read from the returned object.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(Context.velvatixContext.CurrentBECode, journalType))
        Return cmd.Exists
    End Function

    ''' <summary>
    ''' Serializable command that carries the database code and key to the data portal and brings
    ''' back one Boolean.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Filled from the constructor argument; it is independent of the outer object's field of
        ''' the same name.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _journalType As String
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal DTB As String, ByVal journalType As String)
            _DTB = DTB
            _journalType = journalType
        End Sub

        ''' <summary>
        ''' Counts the matching rows with the same three filters Fetch uses; any count above zero
        ''' means the key is taken.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim q = From _JD In ctx.DataContext.velvatix_RFMSCs _
                        Where _JD.VELVATIX_DB = _DTB _
                        AndAlso _JD.VELVATIX_TB = _SUNTB _
                        AndAlso _JD.KEY_FIELDS = _journalType
                mExists = q.Count > 0
            End Using
        End Sub
    End Class
#End Region

#Region " IGenPartObject "
    ''' <summary>
    ''' Lets generic maintenance screens clone through CloneJD, including its duplicate-key check.
    ''' </summary>
    Public Overloads Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneJD(newId)
    End Function

    ''' <summary>
    ''' Generic fetch entry that returns the result of GetJD as Object.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetJD(id)
    End Function

    ''' <summary>
    ''' Offers the standard reference-data command set defined in Helper.Action.
    ''' </summary>
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands
    End Function

    ''' <summary>
    ''' Returns the runtime type name, so a subclass would report its own name.
    ''' </summary>
    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Fixed short name, matching the name used for the resource string in error messages.
    ''' </summary>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return "JD"
    End Function

    ''' <summary>
    ''' Supplies the read-only list that generic query screens display.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return JDInfoList.GetJDInfoList
    End Function
#End Region

#Region "IDocLink"
    ''' <summary>
    ''' Builds a document-link reference as trans-type, "#", then key; for example, if Get_TransType
    ''' returns "JD" and the key is "SALES", the result is "JD#SALES".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType, _journalType)
    End Function

    ''' <summary>
    ''' Uses the Leaf extension on JD's full type name, so the result does not depend on a
    ''' subclass's runtime type.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(JD).ToString.Leaf
    End Function
#End Region
End Class
End Namespace
