Imports Csla
Imports Csla.Validation
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.UsrMan
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.REF_DATADataContext
Imports velvatix.BO.DataAccess.ExtensionMethodsForDAL

Namespace LA
<Serializable()> _
Partial Public Class JD
    Inherits BusinessBase(Of JD)
    Implements IGenPartObject, IDocLink

#Region " Properties "

#Region " Database Table: SSRFMSC"
    ''' <summary>
    ''' SUN_DB value used by fetch, save and delete.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' SUN_TB value that marks journal type rows in the shared SSRFMSC table. Every query and the
    ''' delete filter on it.
    ''' </summary>
    Friend Const _SUNTB As String = "AJD"
#End Region

    ''' <summary>
    ''' Holds the key. Only DataPortal_Create, DataPortal_Fetch and CloneJD assign it, and the
    ''' JournalType property has no setter. The value sent to the stored procedure is trimmed, but
    ''' the value in the Criteria that DataPortal_DeleteSelf builds is sent as it stands.
    ''' </summary>
    Private _journalType As String
    ''' <summary>
    ''' Unlike most fields, this one is not packed into SUN_DATA. It is read from its own LOOKUP
    ''' column and passed to the stored procedure as a separate argument.
    ''' </summary>
    Private _lookup As String
    ''' <summary>
    ''' SmartDate is a structure, so this field has a value without any New. Fetch sets its Text
    ''' from the UPDATED column, and the Updated property reads and writes the same Text.
    ''' </summary>
    Private _updated As SmartDate
    ''' <summary>
    ''' This field and every field below it, apart from _data, are packed into the one SUN_DATA
    ''' text. Each is read by name in DataPortal_Fetch and written by name in DataPortal_Insert.
    ''' </summary>
    Private _journalName As String
    Private _journalPresetCode As String

    ''' <summary>
    ''' Primary key for data binding. It is read-only because the key is set only by create, fetch
    ''' and clone.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JournalType() As String
        Get
            ' With throwOnFalse set to True, CSLA raises a security exception when the caller may
            ' not read this property. It does not return False. AddAuthorizationRules registers no
            ' roles here.
            CanReadProperty("JournalType", True)
            Return _journalType
        End Get
    End Property

    ''' <summary>
    ''' This is the only editable value besides the key that is stored in a dedicated column. A rule
    ''' limits it to 10 characters, and it is passed to the stored procedure untrimmed.
    ''' </summary>
    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            ' Nothing is stored as an empty string, so the field is not left null after a set.
            If value Is Nothing Then value = String.Empty
            ' String.Equals is ordinal and case-sensitive, so a change of case alone marks the
            ' object dirty. Setting the same value raises no change and reruns no rules.
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as a SmartDate and exposed as text. DataPortal_Insert ignores it and stamps today's
    ''' date.
    ''' </summary>
    Public Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            ' Returns the SmartDate's text form, not a date. Callers that need a date must parse
            ' this string.
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison is made on text. An input that names the same date in a different
            ' format from the current Text still counts as a change and marks the object dirty.
            If Not _updated.Text.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No length or format rule is registered for this name. Any text, including empty, passes
    ''' validation.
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

    ''' <summary>
    ''' AddSharedCommonRules limits this code to 5 characters. No other check is made against a list
    ''' of presets.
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

    Private _T1 As String
    ''' <summary>
    ''' T0 to T9 follow the same pattern. A null is stored as empty, and a change reruns two rules
    ''' registered under the property name: a format check, then NDInfoList.ContainsCode at priority
    ''' 1.
    ''' </summary>
    Public Property T1() As String
        Get
            CanReadProperty("T1", True)
            Return _T1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T1", True)
            If value Is Nothing Then value = String.Empty
            ' A change of case alone is a change. For example, "t3" replacing "T3" marks the
            ' object dirty, and the regular expression then rejects it because the pattern only
            ' accepts an uppercase T.
            If Not _T1.Equals(value) Then
                _T1 = value
                PropertyHasChanged("T1")
            End If
        End Set
    End Property

    Private _T2 As String
    Public Property T2() As String
        Get
            CanReadProperty("T2", True)
            Return _T2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T2", True)
            If value Is Nothing Then value = String.Empty
            If Not _T2.Equals(value) Then
                _T2 = value
                PropertyHasChanged("T2")
            End If
        End Set
    End Property

    Private _T3 As String
    Public Property T3() As String
        Get
            CanReadProperty("T3", True)
            Return _T3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T3", True)
            If value Is Nothing Then value = String.Empty
            If Not _T3.Equals(value) Then
                _T3 = value
                PropertyHasChanged("T3")
            End If
        End Set
    End Property

    Private _T4 As String
    Public Property T4() As String
        Get
            CanReadProperty("T4", True)
            Return _T4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T4", True)
            If value Is Nothing Then value = String.Empty
            If Not _T4.Equals(value) Then
                _T4 = value
                PropertyHasChanged("T4")
            End If
        End Set
    End Property

    Private _T5 As String
    Public Property T5() As String
        Get
            CanReadProperty("T5", True)
            Return _T5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T5", True)
            If value Is Nothing Then value = String.Empty
            If Not _T5.Equals(value) Then
                _T5 = value
                PropertyHasChanged("T5")
            End If
        End Set
    End Property

    Private _T6 As String
    Public Property T6() As String
        Get
            CanReadProperty("T6", True)
            Return _T6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T6", True)
            If value Is Nothing Then value = String.Empty
            If Not _T6.Equals(value) Then
                _T6 = value
                PropertyHasChanged("T6")
            End If
        End Set
    End Property

    Private _T7 As String
    Public Property T7() As String
        Get
            CanReadProperty("T7", True)
            Return _T7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T7", True)
            If value Is Nothing Then value = String.Empty
            If Not _T7.Equals(value) Then
                _T7 = value
                PropertyHasChanged("T7")
            End If
        End Set
    End Property

    Private _T8 As String
    Public Property T8() As String
        Get
            CanReadProperty("T8", True)
            Return _T8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T8", True)
            If value Is Nothing Then value = String.Empty
            If Not _T8.Equals(value) Then
                _T8 = value
                PropertyHasChanged("T8")
            End If
        End Set
    End Property

    Private _T9 As String
    Public Property T9() As String
        Get
            CanReadProperty("T9", True)
            Return _T9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T9", True)
            If value Is Nothing Then value = String.Empty
            If Not _T9.Equals(value) Then
                _T9 = value
                PropertyHasChanged("T9")
            End If
        End Set
    End Property

    Private _T0 As String
    ''' <summary>
    ''' Declared last among the ten slots, but registered first in AddSharedCommonRules and written
    ''' first in DataPortal_Insert. Fetch reads it last. Each step names the field explicitly, so
    ''' its position does not link it to the others.
    ''' </summary>
    Public Property T0() As String
        Get
            CanReadProperty("T0", True)
            Return _T0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("T0", True)
            If value Is Nothing Then value = String.Empty
            If Not _T0.Equals(value) Then
                _T0 = value
                PropertyHasChanged("T0")
            End If
        End Set
    End Property

    Private _suppressAgeing As String
    ''' <summary>
    ''' Kept as raw text. Unlike the flag properties below, it has no Boolean view and no validation
    ''' rule, so any string round-trips unchanged.
    ''' </summary>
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

    Private _descriptionPerLine As String
    ''' <summary>
    ''' A plain string property. The only limit is the rule in AddSharedCommonRules, which accepts
    ''' one "Y", "-" or whitespace character, or nothing.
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

    Private _allocationMarker As String
    ''' <summary>
    ''' Stored and returned as typed. No rule or Boolean conversion applies.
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

    Private _nextPeriodReversal As String
    ''' <summary>
    ''' Shares its field with AutoReverse. Writing "y" or "Y " here is accepted, but AutoReverse
    ''' then reads False because its test is an exact match on "Y".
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
    ''' A change made through AutoReverse runs rules and raises notification only under the name
    ''' "AutoReverse". A control bound to NextPeriodReversal gets no change notice from this setter.
    ''' </summary>
    Public Property AutoReverse() As Boolean
        Get
            CanReadProperty("AutoReverse", True)
            ' A Boolean view of the same field as NextPeriodReversal. Only an exact "Y" reads as
            ' true.
            Return _nextPeriodReversal = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AutoReverse", True)
            ' No change is made when the stored value already matches. So a loaded value such as
            ' "N" stays as it is when set to False.
            If Not (_nextPeriodReversal = "Y") = value Then
                If value Then
                    _nextPeriodReversal = "Y"
                Else
                    ' False is stored as an empty string, not "N". After a save and reload, the
                    ' sub-field is empty.
                    _nextPeriodReversal = String.Empty
                End If
                ' The change is reported under "AutoReverse", not "NextPeriodReversal", though
                ' both read this field.
                PropertyHasChanged("AutoReverse")
            End If
        End Set
    End Property

    Private _dueDateEntry As String
    ''' <summary>
    ''' The field is only exposed as a Boolean. A loaded value such as "y" or " Y" reads False here
    ''' and stays as it is until this property is set to True.
    ''' </summary>
    Public Property DueDateEntry() As Boolean
        Get
            CanReadProperty("DueDateEntry", True)
            ' Stored as "Y" for true and empty for false. Only an exact "Y" reads as true.
            Return _dueDateEntry = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("DueDateEntry", True)
            If Not (_dueDateEntry = "Y") = value Then
                If value Then
                    _dueDateEntry = "Y"
                Else
                    _dueDateEntry = String.Empty
                End If
                PropertyHasChanged("DueDateEntry")
            End If
        End Set
    End Property

    Private _uniqueReference As String
    ''' <summary>
    ''' Like the other flag properties, it writes "Y" for True and empty for False. It differs only
    ''' in how tolerant the read test is.
    ''' </summary>
    Public Property UniqueReference() As Boolean
        Get
            CanReadProperty("UniqueReference", True)
            ' Unlike AutoReverse, this flag ignores surrounding spaces and case, so " y" reads as
            ' true.
            Return _uniqueReference.Trim().Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("UniqueReference", True)
            ' The setter uses the same tolerant test as the getter. A stored " y" already counts
            ' as True, so setting True does nothing and leaves " y" in the field rather than
            ' normalising it to "Y".
            If Not _uniqueReference.Trim().Equals("Y", StringComparison.OrdinalIgnoreCase) = value Then
                If value Then
                    _uniqueReference = "Y"
                Else
                    _uniqueReference = String.Empty
                End If
                PropertyHasChanged("UniqueReference")
            End If
        End Set
    End Property

    Private _createWithoutPause As String
    ''' <summary>
    ''' Follows the same pattern as UniqueReference, with a trimmed and case-insensitive read. The
    ''' write always produces "Y" or empty.
    ''' </summary>
    Public Property CreateWithoutPause() As Boolean
        Get
            CanReadProperty("CreateWithoutPause", True)
            ' Same trimmed, case-insensitive test as UniqueReference.
            Return _createWithoutPause.Trim().Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("CreateWithoutPause", True)
            If Not _createWithoutPause.Trim().Equals("Y", StringComparison.OrdinalIgnoreCase) = value Then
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
    ''' Uses the exact "Y" test, as AutoReverse and DueDateEntry do. A loaded "y" reads False.
    ''' </summary>
    Public Property Conversion() As Boolean
        Get
            CanReadProperty("Conversion", True)
            Return _conversion = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("Conversion", True)
            If Not (_conversion = "Y") = value Then
                If value Then
                    _conversion = "Y"
                Else
                    _conversion = String.Empty
                End If
                PropertyHasChanged("Conversion")
            End If
        End Set
    End Property

    Private _assetEntry As String
    ''' <summary>
    ''' This property and the preset name properties further down make no CanReadProperty or
    ''' CanWriteProperty call. No authorization rule can be applied to them.
    ''' </summary>
    Public Property AssetEntry() As Boolean
        Get
            Return _assetEntry = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' Compares the current Boolean value with the requested one, so an unchanged value
            ' raises no PropertyHasChanged and leaves the object's dirty state alone.
            If Not (_assetEntry = "Y") = value Then
                If value Then
                    _assetEntry = "Y"
                Else
                    _assetEntry = String.Empty
                End If
                PropertyHasChanged("AssetEntry")
            End If
        End Set
    End Property

#Region "Suppresses"

    Private _suppressJournalEntry As String
    ''' <summary>
    ''' This property and the next two read through the property itself in their setters, so the
    ''' comparison uses the same case-insensitive test as the getter. A stored "y" counts as True.
    ''' </summary>
    Public Property SuppressJournalEntry() As Boolean
        Get
            ' Case-insensitive but not trimmed. Values loaded by DataPortal_Fetch are already
            ' trimmed.
            Return (_suppressJournalEntry.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            ' Only true and false can be requested, so the field only ever becomes "Y" or empty
            ' through this setter. Other loaded text survives until the flag is flipped.
            If Not SuppressJournalEntry.Equals(value) Then
                ' True stores "Y" and false stores empty, so a loaded "N" is replaced by empty
                ' only when the flag is actually changed.
                _suppressJournalEntry = If(value, "Y", String.Empty)
                PropertyHasChanged("SuppressJournalEntry")
            End If
        End Set
    End Property

    Private _suppressJournalImport As String
    Public Property SuppressJournalImport() As Boolean
        Get
            Return (_suppressJournalImport.Equals("Y", StringComparison.OrdinalIgnoreCase))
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
            Return (_suppressAccountAllocation.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            If Not SuppressAccountAllocation.Equals(value) Then
                _suppressAccountAllocation = If(value, "Y", String.Empty)
                PropertyHasChanged("SuppressAccountAllocation")
            End If
        End Set
    End Property

#End Region

    Private _sequenceCode As String
    ''' <summary>
    ''' A rule in AddSharedCommonRules limits it to 5 characters. Any longer value marks the object
    ''' invalid, and Save then refuses it.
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
    ''' Kept as text. No numeric parsing or range check is made in this class, so "abc" is stored as
    ''' given.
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
    ''' Kept as text, like DiscountTotalValue. A value such as "12.5" is stored and saved character
    ''' for character, and nothing checks that it is a number.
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

#Region " Tax "
    Private _autoTaxIndicator As String
    ''' <summary>
    ''' Like the other indicators in this region, it has no validation rule and is saved exactly as
    ''' typed, apart from the null-to-empty step.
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
    ''' The stop indicators share one pattern: free text, no rules, null stored as empty, and packed
    ''' into SUN_DATA under the field's own name.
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
#End Region
    Private _otherAmtBalOv As String
    ''' <summary>
    ''' Free text with no rule. Its value is packed into SUN_DATA like the others.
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
    ''' A change runs DAInfoList.ContainsDAG for this property. An unknown value breaks that rule,
    ''' which stops Save through IsSavable.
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
    ''' Each change runs RDInfoList.LiveOrEmptyCode against the new value. A full CheckRules call
    ''' runs it again.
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
    ''' Stored as entered. No rule limits its length or content.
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
    ''' Stored as entered. No rule limits its length or content.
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
    ''' Holds the whole packed SUN_DATA text. Fetch loads it right-trimmed. Insert passes it to each
    ''' SetSubData call and then sends it to the stored procedure as the SUN_DATA argument. It has
    ''' no property of its own.
    ''' </summary>
    Private _data As String

#Region " Preset Settings "
    Private _dueDateName As String
    ''' <summary>
    ''' These preset name properties skip the authorization calls. They still store null as empty
    ''' and report changes, so they mark the object dirty and rerun any rules registered under their
    ''' names.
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

    Private _extDate0Name As String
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

    Private _extDesc0Name As String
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

    Private _memoAmtName As String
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

    Private _convCodeName As String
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

    Private _convRateName As String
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

    Private _otherAmtName As String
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
    ''' CSLA uses the journal type as this object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _journalType
    End Function

#End Region

#Region " System Code "

    ''' <summary>
    ''' Rejects the reserved name "SYSTM". String.Equals is ordinal and case-sensitive, so only that
    ''' exact spelling matches.
    ''' </summary>
    Private Shared Function JournalTypeValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        ' The rule is only registered for JD instances, so the cast matches the target CSLA passes
        ' in.
        Dim Reference As JD = DirectCast(Target, JD)
        If Reference.JournalType.Equals("SYSTM") Then
            ' The resource text is looked up first, and its {0} placeholder is then filled with
            ' "SYSTM". The result becomes the broken rule's description that the user sees.
            e.Description = String.Format(SatResourceProxy.ResStr("{0} is reserved as system journal type. Select another name"), "SYSTM")
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Rules are registered against property names. PropertyHasChanged(name) reruns the rules for
    ''' that one name, while ValidationRules.CheckRules() runs every rule in this list. BlankJD,
    ''' DataPortal_Create and CloneJD call the latter.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' Each analysis code slot must be "T" followed by one digit, or blank. "T3" passes. "T10",
        ' "t3" and "3" fail. "" and "  " pass.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T0", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T1", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T2", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T3", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T4", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T5", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T6", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T7", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T8", "^[T][0-9]$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("T9", "^[T][0-9]$|^\s*$"))
        ' Priority 1 runs the code lookup after the format check, which has the default priority
        ' 0.
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T0", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T1", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T2", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T3", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T4", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T5", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T6", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T7", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T8", 1)
        ValidationRules.AddRule(AddressOf NDInfoList.ContainsCode, "T9", 1)

        ' JournalType checks run in priority order: required, then at most 5 characters, then not
        ' the reserved "SYSTM".
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "JournalType", 0)
        ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("JournalType", 5), 1)
        ValidationRules.AddRule(AddressOf JournalTypeValidator, "JournalType", 2)

        ' Lookup is limited to 10 characters. The preset and sequence codes are limited to 5.
        ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("Lookup", 10))
        ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("JournalPresetCode", 5))


        ' Must be a single "Y", "-" or whitespace character, or empty. "Y" and "" pass. "N" and
        ' "YY" fail.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("DescriptionPerLine", "^[Y\-\s]$|^$"))
        ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("SequenceCode", 5))

        ' Registered at the default priority. It runs whenever the Dag property changes and on
        ' every full rule check.
        ValidationRules.AddRule(AddressOf DAInfoList.ContainsDAG, "Dag")

        ' Checked on every change of ReportDefinition and on full rule checks. It has no priority
        ' argument, so it uses the default.
        ValidationRules.AddRule(AddressOf RDInfoList.LiveOrEmptyCode, "ReportDefinition")

    End Sub

    ''' <summary>
    ''' CSLA calls this while setting up validation for the object. It must only register rules, not
    ''' check them.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' The shared rules are added before the base class adds its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Authorization Rules "

    ''' <summary>
    ''' Registers no roles. The CanReadProperty and CanWriteProperty calls in the properties
    ''' therefore have no per-property restrictions to enforce.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds an object with no key. The rules are checked at once, so the required-key rule is
    ''' already broken.
    ''' </summary>
    Public Shared Function BlankJD() As JD
        ' The object is created directly, not through the data portal. No data portal call is made
        ' and no key is assigned.
        Dim theJD As New JD
        theJD.ValidationRules.CheckRules()
        Return theJD
    End Function

    ''' <summary>
    ''' Two data portal calls run in order: ExistsCommand checks the database for the key, then
    ''' DataPortal.Create runs DataPortal_Create locally to build the new object.
    ''' </summary>
    Public Shared Function NewJD(ByVal journalType As String) As JD
        ' Reports a business-rule stop when the key already exists in the database for the current
        ' BE code.
        If KeyDuplicated(journalType) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("JD"))
        End If
        ' CSLA chooses the DataPortal_Create overload whose parameter type matches the criteria,
        ' so the private Criteria overload below is the one called.
        Return DataPortal.Create(Of JD)(New Criteria(journalType))
    End Function

    ''' <summary>
    ''' A generic name for callers that work with any business object. It runs the same duplicate
    ''' check as NewJD.
    ''' </summary>
    Public Shared Function NewBO(ByVal journalType As String) As JD
        Return NewJD(journalType)
    End Function

    ''' <summary>
    ''' A missing key is not an error. Fetch finds no row, loads nothing, and the returned object's
    ''' JournalType stays unset because the criteria key is never copied.
    ''' </summary>
    Public Shared Function GetJD(ByVal journalType As String) As JD
        Return DataPortal.Fetch(Of JD)(New Criteria(journalType))
    End Function

    ''' <summary>
    ''' A generic name for GetJD, used by callers that do not know the concrete type.
    ''' </summary>
    Public Shared Function GetBO(ByVal journalType As String) As JD
        Return GetJD(journalType)
    End Function

    Public Shared Sub DeleteJD(ByVal journalType As String)
        ' Deletes at once without loading the object. ExecuteNonQuery raises no error when no row
        ' matches, so deleting an unknown key silently changes nothing.
        DataPortal.Delete(New Criteria(journalType))
    End Sub

    ''' <summary>
    ''' Saving an unchanged object is an error, not a no-op.
    ''' </summary>
    Public Overloads Overrides Function Save() As JD
        ' An object just returned by GetJD is not dirty, so saving it without edits throws here.
        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' This catches broken rules, such as a key of "SYSTM" or a slot value of "T10", before any
        ' data portal call is made.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("JD")))
        End If
        ' CSLA refuses to save a root object that is still being edited, so any open edit level is
        ' committed first.
        ApplyEdit()
        ' The cached list is dropped before the save so the next read reloads it. Callers must use
        ' the object returned by MyBase.Save.
        JDInfoList.InvalidateCache()
        ' CSLA routes the call by state. A new object goes to DataPortal_Insert, an old one to
        ' DataPortal_Update, and one marked for deletion to DataPortal_DeleteSelf. The first two
        ' reach the same stored procedure.
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies the current object under a new key. The copy keeps every other field value, including
    ''' any unsaved edits.
    ''' </summary>
    Public Function CloneJD(ByVal CloningCode As String) As JD
        ' The new key is checked against the database before anything is copied.
        If KeyDuplicated(CloningCode) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("JD"))
        End If
        ' The copy carries the source's dirty state and edit level, which the steps below adjust.
        Dim item As JD = MyBase.Clone
        ' Assigns the field directly, bypassing the read-only property and PropertyHasChanged.
        ' That is why the full rule check follows.
        item._journalType = CloningCode
        ' Makes the copy save as a new record rather than as the source.
        item.MarkNew()
        ' Rules are rerun because the key changed. For example, cloning to "SYSTM" breaks the
        ' reserved-name rule.
        item.ValidationRules.CheckRules()
        ' Commits the edit level copied from the source.
        item.ApplyEdit()
        ' Nothing has been saved yet. The caller must call Save on the returned copy to write the
        ' new row.
        Return item
    End Function

#End Region

#Region " Data Access "

#Region " Friend Criteria "
    ''' <summary>
    ''' Serializable because it is sent through the data portal. It carries only the journal type
    ''' key.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Copied as given. Fetch compares it with KEY_FIELDS without trimming, and the delete
        ''' sends it as a parameter unchanged.
        ''' </summary>
        Public JournalType As String
        Sub New(ByVal journalTypeCode As String)
            Me.JournalType = journalTypeCode
        End Sub
    End Class
#End Region

#Region " Exists "

    ''' <summary>
    ''' Serializable so it can cross the data portal and run wherever data access runs.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Filled from the constructor argument. KeyDuplicated passes the current BE code here,
        ''' whereas fetch, save and delete compare against the JD instance's own _DTB field.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _journalType As String
        ''' <summary>
        ''' Stays False until DataPortal_Execute runs, so the result is only meaningful on the
        ''' instance returned by DataPortal.Execute.
        ''' </summary>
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
        ''' CSLA calls this on the data-access side of the data portal. The answer travels back in
        ''' mExists on the serialized command.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            ' The data context is released at End Using, after the count has been read.
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim objQuery As System.Linq.IQueryable(Of SSRFMSC)
                ' The query is deferred. Count below turns it into a single counting query, and no
                ' row is loaded into memory.
                objQuery = From _JD In ctx.DataContext.SSRFMSCs _
                        Where _JD.SUN_DB = _DTB _
                            AndAlso _JD.SUN_TB = _SUNTB _
                            AndAlso _JD.KEY_FIELDS = _journalType
                ' Any matching row means the key is taken. The key is compared as given, without
                ' trimming.
                mExists = objQuery.Count > 0
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Asks the database, through the data portal, whether the key exists for the current BE code.
    ''' Exists below reads the cached JDInfoList instead.
    ''' </summary>
    Private Shared Function KeyDuplicated(ByVal journalType As String) As Boolean
        Dim exscmd As ExistsCommand
        ' DataPortal.Execute returns a new instance carrying the result, so the return value is
        ' read, not the object that was passed in.
        exscmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(Context.velvatixContext.CurrentBECode, journalType))
        Return exscmd.Exists
    End Function

#End Region

#Region " Used to do cloning from the Application component "
    ''' <summary>
    ''' Does say to the outside world, "This is BO"
    ''' </summary>
    Public Overloads Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        ' Goes through CloneJD so the duplicate-key check applies.
        Return CloneJD(newId)
    End Function
#End Region

#Region " Bridge to plugin "

#Region "Upertin dar for Plugin"
    ''' <summary>
    ''' Does say to the outside world, "This is BO"
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        ' Exposes GetJD through the plugin interface. The same missing-key behaviour applies, so
        ' an unknown id returns an object with no key rather than Nothing.
        Return GetJD(id)
    End Function

#End Region

#Region "Upertin dar for Action"
    Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        ' The command set is shared with other reference-data objects, not built from anything in
        ' JD.
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        ' Returns the namespace-qualified runtime type name. Renaming or moving the class changes
        ' it.
        Return Me.GetType.ToString
    End Function

    Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        ' A fixed string, unlike myFullName. It does not change if the class is renamed.
        Return "JD"
    End Function

    Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' Returns the list through JDInfoList, which Save and the data portal completion hook
        ' invalidate.
        Return JDInfoList.GetJDInfoList()
    End Function

#End Region

#End Region

#End Region

#Region " Data Portal "

    ''' <summary>
    ''' RunLocal makes create run where it is called, with no database access. It only sets the key
    ''' and checks rules so broken rules show at once.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal crit As Criteria)
        ' Only the key is set, and it is stored untrimmed. Every other field is left unset until a
        ' property setter or Fetch assigns it.
        _journalType = crit.JournalType
        ValidationRules.CheckRules()
    End Sub

    Protected Overrides Sub DataPortal_Fetch(ByVal crit As Object)
        ' Unwraps the untyped criteria for the typed overload below.
        DataPortal_Fetch(DirectCast(crit, Criteria))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal crit As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The query is deferred. It runs when the For Each below starts enumerating.
            Dim objQuery = From _JD In ctx.DataContext.SSRFMSCs _
                        Where _JD.SUN_DB = _DTB _
                            AndAlso _JD.SUN_TB = _SUNTB _
                            AndAlso _JD.KEY_FIELDS = crit.JournalType

            ' Only the first matching row is read (Exit For below). If no row matches, nothing is
            ' loaded and the fields keep their defaults.
            For Each _JD In objQuery
                ' The key, lookup and updated columns are right-trimmed only. The packed
                ' sub-fields below are trimmed on both sides.
                _journalType = _JD.KEY_FIELDS.TrimEnd
                _lookup = _JD.LOOKUP.TrimEnd
                _updated.Text = _JD.UPDATED.TrimEnd
                ' The raw packed text is kept so Insert can update the sub-fields inside it and
                ' send it back as SUN_DATA.
                _data = _JD.SUN_DATA.TrimEnd

                ' Each sub-field is read from the packed SUN_DATA text by its private field name.
                ' DataPortal_Insert must use the same name, or the value does not survive a round
                ' trip.
                _journalName = ClassSchema(Of JD).GetSubData("_journalName", _data).Trim()
                _journalPresetCode = ClassSchema(Of JD).GetSubData("_journalPresetCode", _data).Trim()
                _T1 = ClassSchema(Of JD).GetSubData("_T1", _data).Trim()
                _T2 = ClassSchema(Of JD).GetSubData("_T2", _data).Trim()
                _T3 = ClassSchema(Of JD).GetSubData("_T3", _data).Trim()
                _T4 = ClassSchema(Of JD).GetSubData("_T4", _data).Trim()
                _T5 = ClassSchema(Of JD).GetSubData("_T5", _data).Trim()
                _T6 = ClassSchema(Of JD).GetSubData("_T6", _data).Trim()
                _T7 = ClassSchema(Of JD).GetSubData("_T7", _data).Trim()
                _T8 = ClassSchema(Of JD).GetSubData("_T8", _data).Trim()
                _T9 = ClassSchema(Of JD).GetSubData("_T9", _data).Trim()
                _T0 = ClassSchema(Of JD).GetSubData("_T0", _data).Trim()
                _suppressAgeing = ClassSchema(Of JD).GetSubData("_suppressAgeing", _data).Trim()
                _descriptionPerLine = ClassSchema(Of JD).GetSubData("_descriptionPerLine", _data).Trim()
                _allocationMarker = ClassSchema(Of JD).GetSubData("_allocationMarker", _data).Trim()
                _nextPeriodReversal = ClassSchema(Of JD).GetSubData("_nextPeriodReversal", _data).Trim()
                _dueDateEntry = ClassSchema(Of JD).GetSubData("_dueDateEntry", _data).Trim()
                _uniqueReference = ClassSchema(Of JD).GetSubData("_uniqueReference", _data).Trim()
                _createWithoutPause = ClassSchema(Of JD).GetSubData("_createWithoutPause", _data).Trim()
                _conversion = ClassSchema(Of JD).GetSubData("_conversion", _data).Trim()
                ' Flag fields are read as raw trimmed text, not as Booleans. A stored "N" stays
                ' "N" until a Boolean setter changes it.
                _assetEntry = ClassSchema(Of JD).GetSubData("_assetEntry", _data).Trim()

                ' These three are read into fields that their properties compare
                ' case-insensitively, so a stored "y" reads True.
                _suppressJournalEntry = ClassSchema(Of JD).GetSubData("_suppressJournalEntry", _data).Trim()
                _suppressJournalImport = ClassSchema(Of JD).GetSubData("_suppressJournalImport", _data).Trim()
                _suppressAccountAllocation = ClassSchema(Of JD).GetSubData("_suppressAccountAllocation", _data).Trim()

                _sequenceCode = ClassSchema(Of JD).GetSubData("_sequenceCode", _data).Trim()
                _transactionSequenceNumber = ClassSchema(Of JD).GetSubData("_transactionSequenceNumber", _data).Trim()
                _inputDiscountAccount = ClassSchema(Of JD).GetSubData("_inputDiscountAccount", _data).Trim()
                _outputDiscountAccount = ClassSchema(Of JD).GetSubData("_outputDiscountAccount", _data).Trim()
                _discountTotalPercent = ClassSchema(Of JD).GetSubData("_discountTotalPercent", _data).Trim()
                _discountTotalValue = ClassSchema(Of JD).GetSubData("_discountTotalValue", _data).Trim()

                _autoTaxIndicator = ClassSchema(Of JD).GetSubData("_autoTaxIndicator", _data).Trim()
                _taxDebitIndicator = ClassSchema(Of JD).GetSubData("_taxDebitIndicator", _data).Trim()
                _taxCreditIndicator = ClassSchema(Of JD).GetSubData("_taxCreditIndicator", _data).Trim()
                _taxCreditorTradeIndicator = ClassSchema(Of JD).GetSubData("_taxCreditorTradeIndicator", _data).Trim()
                _taxProfitOrLossIndicator = ClassSchema(Of JD).GetSubData("_taxProfitOrLossIndicator", _data).Trim()
                _taxBalanceSheetIndicator = ClassSchema(Of JD).GetSubData("_taxBalanceSheetIndicator", _data).Trim()
                _taxMemoIndicator = ClassSchema(Of JD).GetSubData("_taxMemoIndicator", _data).Trim()

                _stopCreditIndicator = ClassSchema(Of JD).GetSubData("_stopCreditIndicator", _data).Trim()
                _stopDebitIndicator = ClassSchema(Of JD).GetSubData("_stopDebitIndicator", _data).Trim()
                _stopCreditorTradeIndicator = ClassSchema(Of JD).GetSubData("_stopCreditorTradeIndicator", _data).Trim()
                _stopProfitOrLossIndicator = ClassSchema(Of JD).GetSubData("_stopProfitOrLossIndicator", _data).Trim()
                _stopBalanceSheetIndicator = ClassSchema(Of JD).GetSubData("_stopBalanceSheetIndicator", _data).Trim()
                _stopMemoIndicator = ClassSchema(Of JD).GetSubData("_stopMemoIndicator", _data).Trim()

                _ioTaxIndicator = ClassSchema(Of JD).GetSubData("_ioTaxIndicator", _data).Trim()
                _otherAmtBalOv = ClassSchema(Of JD).GetSubData("_otherAmtBalOv", _data).Trim()
                _dag = ClassSchema(Of JD).GetSubData("_dag", _data).Trim()
                _reportDefinition = ClassSchema(Of JD).GetSubData("_reportDefinition", _data).Trim()
                _extendedDescTemplate = ClassSchema(Of JD).GetSubData("_extendedDescTemplate", _data).Trim()
                _trefSequence = ClassSchema(Of JD).GetSubData("_trefSequence", _data).Trim()

                ' The preset names are loaded like every other sub-field, even though their
                ' properties skip the authorization checks.
                _dueDateName = ClassSchema(Of JD).GetSubData("_dueDateName", _data).Trim()
                _extDate0Name = ClassSchema(Of JD).GetSubData("_extDate0Name", _data).Trim()
                _extDesc0Name = ClassSchema(Of JD).GetSubData("_extDesc0Name", _data).Trim()
                _memoAmtName = ClassSchema(Of JD).GetSubData("_memoAmtName", _data).Trim()
                _convCodeName = ClassSchema(Of JD).GetSubData("_convCodeName", _data).Trim()
                _convRateName = ClassSchema(Of JD).GetSubData("_convRateName", _data).Trim()
                _otherAmtName = ClassSchema(Of JD).GetSubData("_otherAmtName", _data).Trim()
                ' Stops after the first row. If duplicates exist for the same database code, table
                ' code and key, the others are ignored.
                Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Takes no criteria. Every value comes from the object's fields, and the key is trimmed only
    ''' at the final call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Every field read in DataPortal_Fetch is written here under the same key into _data,
            ' which becomes the SUN_DATA column. A field added to one list but not the other is
            ' lost on the next save.
            ClassSchema(Of JD).SetSubData("_journalName", _journalName, _data)
            ClassSchema(Of JD).SetSubData("_journalPresetCode", _journalPresetCode, _data)
            ' Each call names the field it writes, matching the name Fetch reads it by. T0 is
            ' written first here but read last there.
            ClassSchema(Of JD).SetSubData("_T0", _T0, _data)
            ClassSchema(Of JD).SetSubData("_T1", _T1, _data)
            ClassSchema(Of JD).SetSubData("_T2", _T2, _data)
            ClassSchema(Of JD).SetSubData("_T3", _T3, _data)
            ClassSchema(Of JD).SetSubData("_T4", _T4, _data)
            ClassSchema(Of JD).SetSubData("_T5", _T5, _data)
            ClassSchema(Of JD).SetSubData("_T6", _T6, _data)
            ClassSchema(Of JD).SetSubData("_T7", _T7, _data)
            ClassSchema(Of JD).SetSubData("_T8", _T8, _data)
            ClassSchema(Of JD).SetSubData("_T9", _T9, _data)
            ClassSchema(Of JD).SetSubData("_suppressAgeing", _suppressAgeing, _data)
            ClassSchema(Of JD).SetSubData("_descriptionPerLine", _descriptionPerLine, _data)
            ClassSchema(Of JD).SetSubData("_allocationMarker", _allocationMarker, _data)
            ClassSchema(Of JD).SetSubData("_nextPeriodReversal", _nextPeriodReversal, _data)
            ClassSchema(Of JD).SetSubData("_dueDateEntry", _dueDateEntry, _data)
            ClassSchema(Of JD).SetSubData("_uniqueReference", _uniqueReference, _data)
            ClassSchema(Of JD).SetSubData("_createWithoutPause", _createWithoutPause, _data)
            ClassSchema(Of JD).SetSubData("_conversion", _conversion, _data)
            ' Writes the raw flag text, so a loaded value that was never flipped, such as "N", is
            ' saved back unchanged.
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
            ' The last sub-field written. The stored procedure call that follows sends _data with
            ' all these values.
            ClassSchema(Of JD).SetSubData("_otherAmtName", _otherAmtName, _data)

            ' Insert and update both end in this one stored procedure call, keyed on _DTB, the
            ' "AJD" table code and the trimmed journal type. The Updated column is stamped with
            ' today's date on every save. The Updated property is never written back.
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, _SUNTB, _journalType.Trim, _lookup, Today.ToSunDate, _data)
        End Using
    End Sub

    ''' <summary>
    ''' Old objects reach this path through Save. Because it reuses Insert, the stored procedure
    ''' sees no difference between a new record and an edited one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' An update runs the same code as an insert, so both paths must write the full record.
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' CSLA calls this from Save when the object has been marked for deletion. The criteria key is
    ''' the current, untrimmed field value.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the current key through the same path as DeleteJD.
        DataPortal_Delete(New Criteria(_journalType))
    End Sub

    ''' <summary>
    ''' CSLA finds this private overload by its Criteria parameter when DeleteJD calls
    ''' DataPortal.Delete.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal crit As Criteria)
        ' Uses plain ADO.NET through the connection manager rather than the LINQ data context used
        ' by fetch and save.
        Using cnn = ConnectionManager.GetManager
            Using cmd = cnn.Connection.CreateSQLCommand
                ' Removes only the row for this database code, table code and key.
                cmd.CommandText = "DELETE SSRFMSC WHERE SUN_DB=@SunDb AND SUN_TB=@SunTb AND KEY_FIELDS=@KeyFields"
                ' Nothing becomes an empty string because ADO.NET does not send a parameter whose
                ' value is Nothing, and the command would then fail.
                cmd.Parameters.AddWithValue("@SunDb", If(_DTB, String.Empty))
                ' The table code is the fixed constant, so only journal type rows can be matched
                ' by this delete.
                cmd.Parameters.AddWithValue("@SunTb", _SUNTB)
                cmd.Parameters.AddWithValue("@KeyFields", If(crit.JournalType, String.Empty))
                ' The affected row count is not checked, so deleting a key that does not exist
                ' completes without error.
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' Runs after every data portal call, but only drops the cache when running on the server.
    ''' DeleteJD does not go through Save, so this is its only cache invalidation.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' On the client side of a remote data portal, the cache is left alone here. Save already
        ' invalidates it before the call.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            JDInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Other methods "
    ''' <summary>
    ''' Reads the cached JDInfoList rather than querying the database as KeyDuplicated does.
    ''' </summary>
    Public Shared Function Exists(ByVal journalType As String) As Boolean
        ' Receives the matching item from ContainsCode, but only the Boolean result is returned.
        Dim Tmp As JDInfo = Nothing
        ' The answer comes from the cached list. Between cache invalidations it can differ from
        ' what KeyDuplicated finds in the database.
        Return (JDInfoList.ContainsCode(journalType, Tmp))
    End Function
#End Region

#Region " Used to access by Document "
    ''' <summary>
    ''' Combines two parts: the value from Get_TransType and the current journal type, joined by
    ''' "#".
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' The document link is the transaction type and the journal type joined by "#".
        Return String.Format("{0}#{1}", Get_TransType, Me._journalType)
    End Function

    Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' Derived from JD's type name rather than a fixed string, so a rename of the class changes
        ' every document link this object produces.
        Return GetType(JD).ToString.Leaf
    End Function

#End Region


End Class
End Namespace
