' Builds and posts a ledger journal that pays or allocates a chosen list of open LQ entries, as a
' CSLA editable business object. NewGP checks the processing list and seeds the amount. The caller
' then fills the header: payment account, reference, period, date and analysis codes.
' GenerateByBaseAmt or GenerateByOtherAmt turns each eligible LQ into a reversed JLine on a new J,
' optionally derives offset lines from them, and merges payment-account lines with Shrink when
' SinglePayment is set. Post marks LQs and lines with a negative allocation reference, posts the
' J, then ReProcessingAllocation confirms or clears those marks in the ledger table, while a
' PropertyChanged handler derives currency and reference values as header fields change.
Imports Csla
Imports Csla.Core
Imports Csla.Serialization
Imports Csla.Validation
Imports velvatix.Helper

Namespace LA
''' <summary>
''' Holds the header of one payment or allocation run. Factory, repository and generation code write
''' the private fields directly, which bypasses the property setters, their authorization checks and
''' their change notifications.
''' </summary>
<Serializable()> Public Class GP
    Inherits BusinessBase(Of GP)
    Implements velvatix.BO.ICurrencyConvertable

#Region "Constant"
    ''' <summary>
    ''' These one-letter values are compared with LQ and JLine Allocation codes; entries coded A, P,
    ''' C or W are skipped as already handled, and the same "C", "D" and "T" strings also serve as
    ''' D_C markers and account types in the generation methods.
    ''' </summary>
    Private Const STR_P As String = "P" ' Postable
    Private Const STR_T As String = "T" ' Total
    Private Const STR_D As String = "D" ' Discarded

    Private Const STR_W As String = "W" ' Written Off
    Private Const STR_C As String = "C" ' Control
    Private Const STR_A As String = "A" ' Allocated
#End Region

#Region "Properties"

    ''' <summary>
    ''' _convCode selects the currency whose converter CurrencyConverter loads; _convRate is reset
    ''' to that converter's DefaultRate whenever ConvCode changes, and GenerateByOtherAmt applies it
    ''' to lines of the same currency when it is positive.
    ''' </summary>
    Friend _convCode As String
    Friend _convRate As Decimal

    Private _DTB As String ' The db structure table, constructor by table
    Dim _code As String
    Private _description As String
    ''' <summary>
    ''' Fixed by NewGP; it decides the account-type checks, the allocation code P or A on generated
    ''' lines, the fallback system journal and the reference sequence.
    ''' </summary>
    Private _paymentType As velvatixPaymentType

    Private _singlePayment As String
    Private _paymentAccnt As String  ' Payment Account
    Private _gainAccount As String   ' Forex Gain Account
    Private _lossAccount As String   ' Forex Loss Account

    Dim _period As velvatix.Helper.SmartPeriod

    Private _tReference As String
    Private _transDate As velvatix.Helper.SmartDate
    Private _analT0 As String
    Private _analT1 As String
    Private _analT2 As String
    Private _analT3 As String
    Private _analT4 As String
    Private _analT5 As String
    Private _analT6 As String
    Private _analT7 As String
    Private _analT8 As String
    Private _analT9 As String
    ''' <summary>
    ''' Built by CreateJ on each Generate call; AddSimpleTrans, AddCashTransaction, Post and Shrink
    ''' all work on it, so one of the Generate methods has to run first.
    ''' </summary>
    Private _J As J 'Includes = newly create J or transactions

    ''' <summary>
    ''' Set once by NewGP; read by the generation methods, Post, AmountDifference and the currency
    ''' lookup in GP_PropertyChanged.
    ''' </summary>
    Private _processingList As LQList

    ''' <summary>
    ''' The setter stores "Y" or "N", but ReadFromRepository copies whatever text was saved.
    ''' </summary>
    Private _forexDifferences As String
    ''' <summary>
    ''' Cached by CurrencyConverter and replaced only when its currency code no longer matches
    ''' _convCode.
    ''' </summary>
    Private _converter As ICurrencyConverter

    Public Property ForexDifference As Boolean
        Get
            ' Trim and ToUpper make " y " read as true; any other text reads as false.
            Return _forexDifferences.Trim.ToUpper = "Y"
        End Get
        Set(value As Boolean)
            _forexDifferences = If(value = True, "Y", "N")
            ' Raising "ForexDifference" lets GP_PropertyChanged derive ConvCode and the gain and
            ' loss accounts.
            Me.PropertyHasChanged("ForexDifference")
        End Set
    End Property

    ''' <summary>
    ''' Backs the journal definition code used by CreateJ, GetIdValue and the Treference sequence
    ''' lookup; unlike most setters it raises no change notification.
    ''' </summary>
    Public Property JrnalType As String
        Get
            Return Me._code
        End Get
        Set(value As String)
            Me._code = nz(value, String.Empty)

        End Set
    End Property

    Public Property Description As String
        Get
            Return Me._description
        End Get
        Set(value As String)
            Me._description = nz(value, String.Empty).Trim
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored payment type enum as a Byte.
    ''' </summary>
    Public ReadOnly Property PaymentType As Byte
        Get
            Return Me._paymentType
        End Get
    End Property

    Public Property SinglePayment As Boolean
        Get
            ' _singlePayment holds "Y" or empty; the comparison ignores case.
            Return _singlePayment.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            ' Writes only on an actual change and raises no PropertyHasChanged, so setting it
            ' neither marks the object dirty nor re-runs rules.
            If Not Me.SinglePayment = value Then
                _singlePayment = If(value, "Y", String.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The payment account; it implements ICurrencyConvertable.AccntCode and is the account given
    ''' to every offset line and the filter Shrink merges on.
    ''' </summary>
    Public Property AccntCode As String Implements velvatix.BO.ICurrencyConvertable.AccntCode

        Get
            Return Me._paymentAccnt
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not Me._paymentAccnt.Equals(value) Then
                Me._paymentAccnt = value
                ' The notification uses the name "PaymentAccnt", not "AccntCode": the required and
                ' live-code rules are registered under that name and GP_PropertyChanged listens
                ' for it, so renaming it here would disconnect both.
                Me.PropertyHasChanged("PaymentAccnt")
            End If
        End Set
    End Property

    ' Forex Gain Account

    Public Property GainAccount As String
        Get
            Return Me._gainAccount
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not Me._gainAccount.Equals(value) Then
                Me._gainAccount = value
                Me.PropertyHasChanged("GainAccount")
            End If
        End Set
    End Property

    ' Forex Loss Account

    Public Property LossAccount As String
        Get
            Return Me._lossAccount
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not Me._lossAccount.Equals(value) Then
                Me._lossAccount = value
                Me.PropertyHasChanged("LossAccount")
            End If
        End Set
    End Property
    Public Property Treference As String
        Get
            Return Me._tReference
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not Me._tReference = value Then
                Me._tReference = value
                ' Entering "+" or "?" is replaced by GP_PropertyChanged with a taken or latest
                ' sequence reference once this notification fires.
                Me.PropertyHasChanged("Treference")
            End If
        End Set
    End Property

    Public Property Period As String
        Get
            Return Me._period.Text
        End Get
        Set(value As String)
            ' The SmartPeriod is compared with the raw string and then parses it through Text;
            ' ContainsValidPeriod checks the result.
            If Not Me._period.Equals(value) Then
                Me._period.Text = value
                Me.PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property TransDate As String
        Get
            Return Me._transDate.Text
        End Get
        Set(value As String)
            ' With True, CSLA's CanWriteProperty throws when the current user may not write the
            ' property; AddAuthorizationRules adds no rules of its own.
            Me.CanWriteProperty("TransDate", True)
            Dim d = New velvatix.Helper.SmartDate(value)
            If Me._transDate <> d Then
                Me._transDate = d
                Me.PropertyHasChanged("TransDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing until a Generate method has run; afterwards it is the journal that Post will post.
    ''' </summary>
    Public ReadOnly Property GPJ As J
        Get
            Return Me._J
        End Get
    End Property

    ''' <summary>
    ''' All ten analysis setters share this pattern: authorization check, Nothing becomes empty,
    ''' case-sensitive comparison before notifying, and a TValidator rule registered under the
    ''' property's own name.
    ''' </summary>
    Public Property AnalT0 As String
        Get
            Return Me._analT0
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT0", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT0.Equals(value) = False Then
                Me._analT0 = value
                Me.PropertyHasChanged("AnalT0")
            End If
        End Set
    End Property

    Public Property AnalT1 As String
        Get
            Return Me._analT1
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT1", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT1.Equals(value) = False Then
                Me._analT1 = value
                Me.PropertyHasChanged("AnalT1")
            End If
        End Set
    End Property

    Public Property AnalT2 As String
        Get
            Return Me._analT2
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT2", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT2.Equals(value) = False Then
                Me._analT2 = value
                Me.PropertyHasChanged("AnalT2")
            End If
        End Set
    End Property

    Public Property AnalT3 As String
        Get
            Return Me._analT3
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT3", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT3.Equals(value) = False Then
                Me._analT3 = value
                Me.PropertyHasChanged("AnalT3")
            End If
        End Set
    End Property

    Public Property AnalT4 As String
        Get
            Return Me._analT4
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT4", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT4.Equals(value) = False Then
                Me._analT4 = value
                Me.PropertyHasChanged("AnalT4")
            End If
        End Set
    End Property

    Public Property AnalT5 As String
        Get
            Return Me._analT5
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT5", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT5.Equals(value) = False Then
                Me._analT5 = value
                Me.PropertyHasChanged("AnalT5")
            End If
        End Set
    End Property

    Public Property AnalT6 As String
        Get
            Return Me._analT6
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT6", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT6.Equals(value) = False Then
                Me._analT6 = value
                Me.PropertyHasChanged("AnalT6")
            End If
        End Set
    End Property

    Public Property AnalT7 As String
        Get
            Return Me._analT7
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT7", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT7.Equals(value) = False Then
                Me._analT7 = value
                Me.PropertyHasChanged("AnalT7")
            End If
        End Set
    End Property

    Public Property AnalT8 As String
        Get
            Return Me._analT8
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT8", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT8.Equals(value) = False Then
                Me._analT8 = value
                Me.PropertyHasChanged("AnalT8")
            End If
        End Set
    End Property

    Public Property AnalT9 As String
        Get
            Return Me._analT9
        End Get
        Set(value As String)
            Me.CanWriteProperty("AnalT9", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._analT9.Equals(value) = False Then
                Me._analT9 = value
                Me.PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property
    Public ReadOnly Property CurrencyConverter As ICurrencyConverter
        Get
            ' A converter is looked up only while ForexDifference is on, and only when none is
            ' cached or the cached one's code differs from _convCode after trimming; otherwise the
            ' cached instance is returned, which is Nothing until the first lookup.
            If Me.ForexDifference Then
                ' NOTE - the converter may be reused and may need to be reinitialized
                If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then
                    Me._converter = CNInfoList.GetConverter(Me._convCode, Me)
                End If
            End If
            Return Me._converter
        End Get
    End Property
    Public Property ConvCode As String
        Get
            Return Me._convCode
        End Get
        Private Set(value As String)
            value = nz(value, String.Empty)
            If Not Me._convCode.Equals(value) Then
                ' _convCode is assigned before CurrencyConverter is read, because the getter
                ' decides whether to reload by comparing the cached converter's code with
                ' _convCode; reading it first would return the old currency's rate.
                Me._convCode = value
                ' With ForexDifference off the getter returns the cached converter unchanged,
                ' possibly one for another currency, and when it is Nothing the rate keeps its old
                ' value. The private setter is reached only from GP_PropertyChanged.
                If Me.CurrencyConverter IsNot Nothing Then
                    Me._convRate = Me.CurrencyConverter.DefaultRate
                End If
                Me.PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Public Property ConvRate As Decimal
        Get
            Return Me._convRate
        End Get
        Set(value As Decimal)
            Me.CanWriteProperty("ConvRate", True)
            If Not Me._convRate.Equals(value) Then
                Me._convRate = value
                Me.PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' NewGP writes the float directly, skipping the setter's authorization check and rounding; the
    ''' getter always presents a rounded absolute value.
    ''' </summary>
    Friend _amount As velvatix.Helper.SmartFloat

    Public Property Amount As String
        Get

            ' The sign is dropped for display, so a stored -500 shows as 500.
            Return Math.Abs(_amount.Float.RoundBA).ToFinancialAmountStr
        End Get
        Set(value As String)
            Me.CanWriteProperty("Amount", True)
            If Not Me._amount.Equals(value) Then
                Me._amount.Text = value
                ' Text parses the input, then the float is replaced by its rounded absolute value,
                ' so entering "-75" stores 75.
                Me._amount.Float = Math.Abs(Me._amount.Float.RoundBA)
                Me.PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ' Extras
    Private _extDesc0 As String        ' Description   

    Public Property ExtDesc0 As String
        Get
            Return Me._extDesc0
        End Get
        Set(value As String)
            Me.CanWriteProperty("ExtDesc0", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDesc0.Equals(value) = False Then
                Me._extDesc0 = value
                Me.PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property

    '2012Apr30 - ExtDESC now printable
    Private _extDescriptn1 As String   ' Extended Description 1  .... 
    Private _extDescriptn2 As String   ' Extended Description 2 
    Private _extDescriptn3 As String   ' Extended Description 3 
    Private _extDescriptn4 As String   ' Extended Description 4
    Private _extDescriptn5 As String   ' Extended Description 5
    Private _extDescriptn6 As String   ' Extended Description 6 
    ''' <summary>
    ''' Set by GP_PropertyChanged when a "+" reference takes a number; Post hands it to the journal
    ''' before posting.
    ''' </summary>
    Friend _sequenceNumberTaken As Boolean ' indicator if we already took a GNXT number, so we can reuse the same number on posting.

    ''' <summary>
    ''' The six extended descriptions are seeded by NewGP from the first LQ's ESR and copied into a
    ''' new ESR for every generated and merged line.
    ''' </summary>
    Public Property ExtDescriptn1 As String
        Get
            Return Me._extDescriptn1
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn1.Equals(value) = False Then
                Me._extDescriptn1 = value
                Me.PropertyHasChanged("ExtDescriptn1")
            End If
        End Set
    End Property

    Public Property ExtDescriptn2 As String
        Get
            Return Me._extDescriptn2
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn2.Equals(value) = False Then
                Me._extDescriptn2 = value
                Me.PropertyHasChanged("ExtDescriptn2")
            End If
        End Set
    End Property

    Public Property ExtDescriptn3 As String
        Get
            Return Me._extDescriptn3
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn3.Equals(value) = False Then
                Me._extDescriptn3 = value
                Me.PropertyHasChanged("ExtDescriptn3")
            End If
        End Set
    End Property

    Public Property ExtDescriptn4 As String
        Get
            Return Me._extDescriptn4
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn4.Equals(value) = False Then
                Me._extDescriptn4 = value
                Me.PropertyHasChanged("ExtDescriptn4")
            End If
        End Set
    End Property

    Public Property ExtDescriptn5 As String
        Get
            Return Me._extDescriptn5
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn5.Equals(value) = False Then
                Me._extDescriptn5 = value
                Me.PropertyHasChanged("ExtDescriptn5")
            End If
        End Set
    End Property

    Public Property ExtDescriptn6 As String
        Get
            Return Me._extDescriptn6
        End Get
        Set(value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Me._extDescriptn6.Equals(value) = False Then
                Me._extDescriptn6 = value
                Me.PropertyHasChanged("ExtDescriptn6")
            End If
        End Set
    End Property

#End Region

#Region "Validations"

    ''' <summary>
    ''' The CSLA id is the journal code, which stays empty until JrnalType is set or
    ''' ReadFromRepository loads it.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return Me._code
    End Function

    Private Shared Function TValidator(Of T As GP, R As AnalRuleArg)(ByVal Target As T,
                                          ByVal e As R) As Boolean
        ' CallByName reads the property named in the rule argument late-bound, so one method
        ' serves all ten AnalT rules; an empty value passes, anything else must be a live code in
        ' CATMInfoList for this target and argument.
        Dim _value As String = CallByName(Target, e.PropertyName, CallType.Get)
        Return String.IsNullOrEmpty(_value) OrElse CATMInfoList.ContainsLiveCode(Target, e)
    End Function


    Private Sub AddSharedCustomRules()
        ' && NB - Business Rules
        ' && Common Rules (e.g. String Required) , see Manual P47
        ' && We need to specify the property name in string format, because of 
        ' && Generic Code Generation 
        ' && -------------------------------------------------------------------------------------- \\
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate")
        ' Date and period validity are delegated to shared LDInfo rules, attached by the property
        ' names TransDate and Period.
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period")

        ' Each AnalRuleArg pairs a property name with its analysis code, "AnalT0" with "T0" and so
        ' on, all at priority 0 so they run whatever else is broken.
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT0", "T0"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT1", "T1"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT2", "T2"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT3", "T3"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT4", "T4"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT5", "T5"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT6", "T6"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT7", "T7"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT8", "T8"), 0)
        ValidationRules.AddRule(Of GP, AnalRuleArg)(AddressOf TValidator(Of GP, AnalRuleArg), New AnalRuleArg("AnalT9", "T9"), 0)
    End Sub



    Private Sub AddSharedCommonRules()
        ' Both payment-account rules target "PaymentAccnt", the name the AccntCode setter raises.
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "PaymentAccnt", 0)
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "PaymentAccnt", 2)
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Treference", 0)

        ' With ProcessThroughPriority 1, rules at priority 0 and 1 always run, while the
        ' priority-2 live-code lookup runs only when no lower-priority rule on the property is
        ' broken, so an empty payment account reports only "required" without a CAInfoList lookup.
        ValidationRules.ProcessThroughPriority = 1

    End Sub

    Protected Overrides Sub AddBusinessRules()
        ' Common rules are registered before the custom ones, and the base class's rules last.
        AddSharedCommonRules()
        AddSharedCustomRules()
        MyBase.AddBusinessRules()
    End Sub

    Protected Overrides Sub AddAuthorizationRules()
    End Sub
#End Region

#Region "Repository"

    ''' <summary>
    ''' Restores saved header defaults for the key into the fields directly, so no change
    ''' notification fires and ConvCode is not re-derived from the restored payment account.
    ''' </summary>
    Public Sub ReadFromRepository(ByVal key As String)
        ' Any exception from loading, parsing, the lookups or the rule check is swallowed; fields
        ' assigned before the failure keep their new values and the rest keep their old ones.
        Try
            Dim r As New RFMSCRepository
            Dim InnerRepo = XElement.Parse(r.LoadFromRepository(key, False))

            ' Descendants(...).Value gives the first matching element's text, or Nothing when the
            ' element is missing, and nz turns Nothing into an empty string.
            Me._code = nz(InnerRepo.Descendants("_jrnalType").Value, String.Empty)
            Me._paymentAccnt = nz(InnerRepo.Descendants("_paymentAccnt").Value, String.Empty)

            Me._forexDifferences = nz((InnerRepo.Descendants("_forexDifferences").Value), String.Empty)
            Me._gainAccount = nz((InnerRepo.Descendants("_gainAccount").Value), String.Empty)
            Me._lossAccount = nz((InnerRepo.Descendants("_lossAccount").Value), String.Empty)
            ' An analysis value is restored only when its T code exists in NDInfoList or its AnalT
            ' name is mapped in CATMAPInfoList; otherwise the field keeps its current value.
            If NDInfoList.ContainsCode("T0") OrElse CATMAPInfoList.ContainsCode("AnalT0", Nothing) Then Me._analT0 = nz(InnerRepo.Descendants("_analT0").Value, String.Empty)
            If NDInfoList.ContainsCode("T1") OrElse CATMAPInfoList.ContainsCode("AnalT1", Nothing) Then Me._analT1 = nz(InnerRepo.Descendants("_analT1").Value, String.Empty)
            If NDInfoList.ContainsCode("T2") OrElse CATMAPInfoList.ContainsCode("AnalT2", Nothing) Then Me._analT2 = nz(InnerRepo.Descendants("_analT2").Value, String.Empty)
            If NDInfoList.ContainsCode("T3") OrElse CATMAPInfoList.ContainsCode("AnalT3", Nothing) Then Me._analT3 = nz(InnerRepo.Descendants("_analT3").Value, String.Empty)
            If NDInfoList.ContainsCode("T4") OrElse CATMAPInfoList.ContainsCode("AnalT4", Nothing) Then Me._analT4 = nz(InnerRepo.Descendants("_analT4").Value, String.Empty)
            If NDInfoList.ContainsCode("T5") OrElse CATMAPInfoList.ContainsCode("AnalT5", Nothing) Then Me._analT5 = nz(InnerRepo.Descendants("_analT5").Value, String.Empty)
            If NDInfoList.ContainsCode("T6") OrElse CATMAPInfoList.ContainsCode("AnalT6", Nothing) Then Me._analT6 = nz(InnerRepo.Descendants("_analT6").Value, String.Empty)
            If NDInfoList.ContainsCode("T7") OrElse CATMAPInfoList.ContainsCode("AnalT7", Nothing) Then Me._analT7 = nz(InnerRepo.Descendants("_analT7").Value, String.Empty)
            If NDInfoList.ContainsCode("T8") OrElse CATMAPInfoList.ContainsCode("AnalT8", Nothing) Then Me._analT8 = nz(InnerRepo.Descendants("_analT8").Value, String.Empty)
            If NDInfoList.ContainsCode("T9") OrElse CATMAPInfoList.ContainsCode("AnalT9", Nothing) Then Me._analT9 = nz(InnerRepo.Descendants("_analT9").Value, String.Empty)

            Me._singlePayment = nz(InnerRepo.Descendants("_singlePayment").Value, String.Empty)

            ' Rules are rechecked because the direct field writes skipped every setter's
            ' notification and validation.
            Me.ValidationRules.CheckRules()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub StoreMeInRepository(ByVal key As String)
        ' Saves sixteen values, namely the journal code, payment, gain and loss accounts, forex
        ' flag, ten analysis codes and the single-payment flag, under the element names
        ' ReadFromRepository looks up; description, reference, period, date and amounts are not
        ' kept.
        Dim root As New XElement("GP", _
                                 New XElement("_jrnalType", Me._code), _
                                 New XElement("_paymentAccnt", Me._paymentAccnt), _
                                 New XElement("_forexDifferences", Me._forexDifferences), _
                                 New XElement("_gainAccount", Me._gainAccount), _
                                 New XElement("_lossAccount", Me._lossAccount), _
                                  New XElement("_analT0", Me._analT0), _
                                  New XElement("_analT1", Me._analT1), _
                                  New XElement("_analT2", Me._analT2), _
                                  New XElement("_analT3", Me._analT3), _
                                  New XElement("_analT4", Me._analT4), _
                                  New XElement("_analT5", Me._analT5), _
                                  New XElement("_analT6", Me._analT6), _
                                  New XElement("_analT7", Me._analT7), _
                                  New XElement("_analT8", Me._analT8), _
                                  New XElement("_analT9", Me._analT9), _
                                    New XElement("_singlePayment", Me._singlePayment))

        Dim xroot As XElement = root

        Dim r As New RFMSCRepository()
        r.SaveToRepository(key, xroot.ToString, False)

    End Sub


#End Region


#Region "Factory Methods"
    ''' <summary>
    ''' Rejects a missing or empty list and any dirty LQ; for Payment every LQ's account type must
    ''' be "C" or "T", for Debit "D" or "T", and other payment types skip the type check.
    ''' </summary>
    Public Shared Function NewGP(aPaymentType As velvatix.BO.velvatixPaymentType, ProcessingList As LQList) As GP

        If ProcessingList Is Nothing Then Throw New Exception(SatResourceProxy.ResStr("GPNOJRNAL"))
        If ProcessingList.Count = 0 Then Throw New Exception(SatResourceProxy.ResStr("GPNOJRNAL"))
        For Each _LQ In ProcessingList
            If _LQ.IsDirty Then
                Throw New Exception(SatResourceProxy.ResStr("GPNEWLINENOTALLOWED")) ' Do not add new lines to processing list!
            End If
            Select Case aPaymentType
                Case velvatixPaymentType.Payment
                    If Not _LQ.GetAccntInfo.AccntType = "C" AndAlso Not _LQ.GetAccntInfo.AccntType = "T" Then
                        Throw New Exception(SatResourceProxy.ResStr("GPCREDITORACCONLY")) '"Only creditor and total accounts permitted."
                    End If
                Case velvatixPaymentType.Debit
                    If Not _LQ.GetAccntInfo.AccntType = "D" AndAlso Not _LQ.GetAccntInfo.AccntType = "T" Then
                        Throw New Exception(SatResourceProxy.ResStr("GPDEBTORACCONLY")) '"Only debtor and total accounts permitted."
                    End If
            End Select
        Next
        Dim _gP As New GP

        _gP._processingList = ProcessingList
        ' The signed sum of LQ amounts seeds _amount next: amounts -300 and -200 store -500, which
        ' the Amount getter shows as 500 and AmountDifference treats as 500.
        _gP._paymentType = aPaymentType

        ' && Force Amount for first creation

        _gP._amount.Float = ProcessingList.Sum(Function(itm) itm.Amount)
        ' Only the first LQ's ESR is read, since the loop exits after one pass, so its six
        ' extended descriptions become the header defaults.
        Dim _ESR As ESR
        For Each _LQ In ProcessingList
            _ESR = _LQ.GetMyESR
            _gP._extDescriptn1 = _ESR.ExtDescriptn1
            _gP._extDescriptn2 = _ESR.ExtDescriptn2
            _gP._extDescriptn3 = _ESR.ExtDescriptn3
            _gP._extDescriptn4 = _ESR.ExtDescriptn4
            _gP._extDescriptn5 = _ESR.ExtDescriptn5
            _gP._extDescriptn6 = _ESR.ExtDescriptn6
            Exit For
        Next

        Return _gP
    End Function

#End Region


    ''' <summary>
    ''' Splits the journal's lines into those on the payment account and the rest and picks an
    ''' update by their counts: one and one, one and several, or several payment lines whatever the
    ''' rest; with no payment line, or one payment line and no other, nothing changes.
    ''' </summary>
    Public Sub AddSimpleTrans(EntryTrans As SimpleLedgerTrans)
        Dim LinesWithPaymentAccount = _J.Lines.Where(Function(line) line.AccntCode = _paymentAccnt).ToList
        Dim LinesWithOtherAccount = _J.Lines.Where(Function(line) line.AccntCode <> _paymentAccnt).ToList

        If LinesWithPaymentAccount.Count = 1 AndAlso LinesWithOtherAccount.Count = 1 Then
            'Case One and One
            UpdateOneCash_OnePayable(EntryTrans)

        ElseIf LinesWithPaymentAccount.Count = 1 AndAlso LinesWithOtherAccount.Count > 1 Then
            'Case One and Many
            UpdateOneCash_ManyPayables(EntryTrans)

        ElseIf LinesWithPaymentAccount.Count > 1 Then
            'Case Many and Many
            UpdateManyCash_ManyPayables(EntryTrans)

        End If

    End Sub

    ''' <summary>
    ''' Does not look at line counts: it needs at least one payment-account line, sets the first one
    ''' to the header Amount and adds the entry as a new line.
    ''' </summary>
    Public Sub AddCashTransaction(EntryTrans As SimpleLedgerTrans)

        Dim LinesWithPaymentAccount = _J.Lines.Where(Function(line) line.AccntCode = _paymentAccnt).ToList
        LinesWithPaymentAccount(0).Amount = Amount

        'Case Simple Add Line with Cash
        Dim _JLine As JLine = JLine.MakeJLine(EntryTrans)
        ' user adds name and values , and user should not use instance name
        _J.Lines.AddNewLine(_JLine)
        _JLine.CheckValidation()
        ' OtherAmt is assigned before the currency check because SOtherAmt is read right after it;
        ' a zero SOtherAmt clears ConvCode, then Amount is assigned, and a line left at zero is
        ' removed again.
        _JLine.OtherAmt = "J"
        If _JLine.SOtherAmt = 0 Then _JLine.ConvCode = String.Empty
        _JLine.Amount = "J"
        If _JLine.IsZero() Then _J.Lines.Remove(_JLine)

    End Sub

    ''' <summary>
    ''' Adds an offset copy of the entry on the first payment-account line's account, then the entry
    ''' itself; here the entry line is validated after its amounts are set and removed if it ends at
    ''' zero.
    ''' </summary>
    Private Sub UpdateManyCash_ManyPayables(EntryTrans As SimpleLedgerTrans)

        Dim LinesWithPaymentAccount = _J.Lines.Where(Function(line) line.AccntCode = _paymentAccnt).ToList

        'First Add a new line with a payment for the normal payment account

        Dim _JLine1 As JLine = JLine.MakeJLine(EntryTrans.CloneOffsetTrans(LinesWithPaymentAccount(0).AccntCode))

        _J.Lines.AddNewLine(_JLine1)
        _JLine1.CheckValidation()
        'Instead of creating a big line with 0 amount that should be deleted just add the line and let the last frame of validation remove it
        Dim _JLine2 As JLine = JLine.MakeJLine(EntryTrans)

        _J.Lines.AddNewLine(_JLine2)
        _JLine2.OtherAmt = "J"
        If _JLine2.SOtherAmt = 0 Then _JLine2.ConvCode = String.Empty
        _JLine2.Amount = "J"
        _JLine2.CheckValidation()
        'Removes JLine if amount = 0
        If _JLine2.IsZero Then _J.Lines.Remove(_JLine2)

    End Sub

    Private Sub UpdateOneCash_ManyPayables(EntryTrans As SimpleLedgerTrans)
        ' The filter matches the payment account, so element 0 is the single payment line
        ' AddSimpleTrans counted; it receives the header Amount.
        Dim LinesWithOtherAccount = _J.Lines.Where(Function(line) line.AccntCode = _paymentAccnt).ToList
        LinesWithOtherAccount(0).Amount = Amount

        Dim _JLine3 As JLine = JLine.MakeJLine(EntryTrans)
        _J.Lines.AddNewLine(_JLine3)
        _JLine3.CheckValidation()
        _JLine3.OtherAmt = "J"
        If _JLine3.SOtherAmt = 0 Then _JLine3.ConvCode = String.Empty
        _JLine3.Amount = "J"
        If _JLine3.IsZero Then _J.Lines.Remove(_JLine3)
    End Sub

    ''' <summary>
    ''' Sets the one payment line and the one other line both to the header Amount, then adds the
    ''' entry line and reprocesses a clone of the other line.
    ''' </summary>
    Private Sub UpdateOneCash_OnePayable(EntryTrans As SimpleLedgerTrans)

        Dim LinesWithPaymentAccount = _J.Lines.Where(Function(line) line.AccntCode = _paymentAccnt).ToList
        Dim LinesWithOtherAccount = _J.Lines.Where(Function(line) line.AccntCode <> _paymentAccnt).ToList

        LinesWithPaymentAccount(0).Amount = Amount
        LinesWithOtherAccount(0).Amount = Amount

        Dim _JLine1 As JLine = JLine.MakeJLine(EntryTrans)

        ' The entry line joins the journal only when it is not zero.
        If Not _JLine1.IsZero() Then
            _J.Lines.AddNewLine(_JLine1)
            _JLine1.CheckValidation()
        End If


        'Instead of creating a big line with 0 amount that should be deleted just add the line and let the last frame of validation remove it
        Dim _JLine2 As JLine = LinesWithOtherAccount(0).CloneLine

        ' The clone goes through the same OtherAmt, ConvCode and Amount sequence as new entry
        ' lines and is removed from the lines if it ends at zero.
        _JLine2.OtherAmt = "J"
        If _JLine2.SOtherAmt = 0 Then _JLine2.ConvCode = String.Empty
        _JLine2.Amount = "J"
        _JLine2.CheckValidation()
        'Removes JLine if amount = 0
        If _JLine2.IsZero Then _J.Lines.Remove(_JLine2)

    End Sub

    ''' <summary>
    ''' Compares magnitudes, so signs do not matter: header 500 against LQ amounts -300 and -180
    ''' gives 500 - 480 = 20; a positive result means the header exceeds the selected entries.
    ''' </summary>
    Public ReadOnly Property AmountDifference As Decimal
        Get
            Return Math.Abs(_amount.Float) - Math.Abs(Me._processingList.Sum(Function(itm) itm.Amount))
        End Get
    End Property


    ''' <summary>
    ''' Takes the next allocation reference once and advances the counter, marks eligible LQs and
    ''' journal lines with it, posts the J, then settles the marks through ReProcessingAllocation;
    ''' it returns the count reported by J.Post or J.PostRough.
    ''' </summary>
    Public Function Post(Optional RoughMode As Boolean = False) As Integer

        Dim _ref As Integer = LD.GetNextAllocationReference()
        ' We are doing it once
        LD.SetNextAllocationReference()
        ' && NOTE : Mark LQs from ProcessingList
        For Each _LQ In Me._processingList
            ' Only partial allocations
            If Not (_LQ.Allocation = STR_A Or _LQ.Allocation = STR_P Or _LQ.Allocation = STR_C Or _LQ.Allocation = STR_W) Then

                ' Only LQs not yet coded A, P, C or W are marked; Payment marks them as paid, any
                ' other type as allocated, both with the positive reference.
                If Me._paymentType = velvatixPaymentType.Payment Then
                    _LQ.TemporaryMarkAsPaid(_ref)
                Else
                    _LQ.TemporaryMarkAsAllocated(_ref)
                End If
            End If
        Next
        Dim _NewFlavoursCount As Integer

        ' && NOTE : Mark J jrnal as posted

        ' && NOTE : If already partially allocated Entry , than we do not record our temporary mark

        For Each line In _J.Lines
            ' Lines coded P or A by the generation methods, unless ClearAllocation blanked them,
            ' get the negated reference, so reference 57 becomes -57, exactly the value
            ' ReProcessingAllocation searches for.
            If line.Allocation = STR_P Or line.Allocation = STR_A Then
                line.AllocRef = -1 * _ref
            End If

        Next

        ' Copied before posting so J.Post and J.PostRough see whether a reference number was
        ' already taken.
        Me._J._sequenceNumberTaken = Me._sequenceNumberTaken
        If RoughMode Then
            _NewFlavoursCount = Me._J.PostRough(False)
        Else
            _NewFlavoursCount = Me._J.Post(False)
        End If

        ' && NOTE: Revision
        Try

            ' A failing revision step is logged and does not stop the allocation settling that
            ' follows.
            Me._processingList.ZPostRevision()

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        ' Runs after posting because it reads the posted lines carrying the negative reference
        ' from the ledger table.
        velvatix.BO.LA.GP.ReProcessingAllocation(_ref)
        Return _NewFlavoursCount
    End Function
#Region "Get J"

    Private Function CreateJ() As J
        ' Uses the journal definition named by _code when it exists in JDInfoList; otherwise a
        ' system journal, "DEBIT" for Debit and "PAYMT" for every other type. The result is also
        ' stored in _J, replacing any earlier journal and its lines.
        If Not String.IsNullOrEmpty(_code) AndAlso JDInfoList.ContainsCode(_code, Nothing) Then
            _J = J.NewJ(_code)
        Else
            If Me._paymentType = velvatixPaymentType.Debit Then
                _J = J.NewSystemGeneratedJ("DEBIT")
            Else
                _J = J.NewSystemGeneratedJ("PAYMT")
            End If
        End If

        Return _J
    End Function

#End Region

#Region "Generate By BaseAmt"

    Public Sub GenerateByBaseAmt(Optional CreateOffset As Boolean = True, Optional ClearAllocation As Boolean = False)
        ' Rules are checked first and a broken rule aborts with GPERROR before CreateJ runs, so an
        ' invalid header leaves the previous journal in place.
        Me.ValidationRules.CheckRules()

        If Not MyBase.IsValid Then Throw New Exception(SatResourceProxy.ResStr("GPERROR"))

        _J = CreateJ()
        ' The journal period comes from the header SmartPeriod and is copied onto each generated
        ' line.
        _J.Period = _period.toSunPeriod

        ' && NOTE : Amount 
        ' && No ConvCode - OtherAmt got original LQ OtherAmt

        For Each _LQ In Me._processingList
            GenerateFromLQ_BaseAmt(_LQ)
        Next

        ' Order matters: offsets are derived from the lines generated above, then allocation codes
        ' may be cleared on every line, and Shrink merges payment-account lines last; with
        ' ClearAllocation set, Post finds no P or A line to mark.
        If CreateOffset Then
            GenerateOffset()
        End If

        If ClearAllocation Then
            For Each _JLine In Me._J.Lines
                _JLine.Allocation = String.Empty
            Next
        End If

        If SinglePayment Then
            Shrink()
        End If
    End Sub

    Private Sub GenerateFromLQ_BaseAmt(_LQ As LQ)
        ' Skips Nothing and entries already coded A, P, C or W.
        If _LQ Is Nothing Then Exit Sub
        ' Only partial allocations
        If _LQ.Allocation = STR_A Or _LQ.Allocation = STR_P Or _LQ.Allocation = STR_C Or _LQ.Allocation = STR_W Then Exit Sub

        ' For Payment the LQ must be a credit on a "C" or "T" account, otherwise a debit on a "D"
        ' or "T" account; a Payment LQ with D_C "D" on a "C" account is skipped.
        Dim _accntTp As String = _LQ.GetAccntInfo.AccntType
        ' NOTE D_C tests

        If Me.PaymentType = velvatixPaymentType.Payment Then
            If Not (_LQ.D_C = STR_C) _
                OrElse Not (_accntTp = STR_C OrElse _accntTp = STR_T) Then Exit Sub
        Else
            If Not _LQ.D_C = STR_D _
                OrElse Not (_accntTp = STR_D OrElse _accntTp = STR_T) Then Exit Sub
        End If
        '
        Dim _JLine As JLine = JLine.NewJLine(_J.JrnalType)
        _J.Lines.Add(_JLine)
        _JLine.JrnalSrce = _J.JrnalSrce
        _JLine.Period = _J.Period
        ' The header TransDate serves as both transaction date and due date.
        _JLine.TransDate = TransDate
        _JLine.Treference = Treference
        _JLine.AccntCode = _LQ.AccntCode
        _JLine.DueDate = TransDate
        _JLine.Descriptn = _LQ.Descriptn
        ' All anal T0...T9  or ExtDesc0 goes from Header

        _JLine.AnalT0 = If(String.IsNullOrEmpty(Me.AnalT0), _LQ.AnalT0, Me.AnalT0)
        ' A non-empty header analysis value wins, else the LQ's value is kept: header AnalT1 ""
        ' with LQ "X1" gives "X1".
        _JLine.AnalT1 = If(String.IsNullOrEmpty(Me.AnalT1), _LQ.AnalT1, Me.AnalT1)
        _JLine.AnalT2 = If(String.IsNullOrEmpty(Me.AnalT2), _LQ.AnalT2, Me.AnalT2)
        _JLine.AnalT3 = If(String.IsNullOrEmpty(Me.AnalT3), _LQ.AnalT3, Me.AnalT3)
        _JLine.AnalT4 = If(String.IsNullOrEmpty(Me.AnalT4), _LQ.AnalT4, Me.AnalT4)
        _JLine.AnalT5 = If(String.IsNullOrEmpty(Me.AnalT5), _LQ.AnalT5, Me.AnalT5)
        _JLine.AnalT6 = If(String.IsNullOrEmpty(Me.AnalT6), _LQ.AnalT6, Me.AnalT6)
        _JLine.AnalT7 = If(String.IsNullOrEmpty(Me.AnalT7), _LQ.AnalT7, Me.AnalT7)
        _JLine.AnalT8 = If(String.IsNullOrEmpty(Me.AnalT8), _LQ.AnalT8, Me.AnalT8)
        _JLine.AnalT9 = If(String.IsNullOrEmpty(Me.AnalT9), _LQ.AnalT9, Me.AnalT9)

        ' ExtDesc0 comes from the header; ExtDesc1 to 4 and the document and date fields come from
        ' the LQ.
        _JLine.ExtDesc0 = Me.ExtDesc0
        _JLine.ExtDesc1 = _LQ.ExtDesc1
        _JLine.ExtDesc2 = _LQ.ExtDesc2
        _JLine.ExtDesc3 = _LQ.ExtDesc3
        _JLine.ExtDesc4 = _LQ.ExtDesc4
        '

        _JLine.DocNumPref1 = _LQ.DocNumPref1
        _JLine.DocNumPref2 = _LQ.DocNumPref2
        _JLine.DocNumPref3 = _LQ.DocNumPref3
        _JLine.DocNumPref4 = _LQ.DocNumPref4
        _JLine.DocNumber1 = _LQ.DocNumber1
        _JLine.DocNumber2 = _LQ.DocNumber2
        _JLine.DocNumber3 = _LQ.DocNumber3
        _JLine.DocNumber4 = _LQ.DocNumber4

        _JLine.ExtDate0 = _LQ.ExtDate0
        _JLine.ExtDate1 = _LQ.ExtDate1
        _JLine.ExtDate2 = _LQ.ExtDate2
        _JLine.ExtDate3 = _LQ.ExtDate3
        _JLine.ExtDate4 = _LQ.ExtDate4
        ' A new ESR keyed by account, reference and journal line carries the header's six extended
        ' descriptions.
        Dim _esr = ESR.NewESR(_JLine.AccntCode, _JLine.Treference, 0, _JLine.JrnalLine)
        _esr.ExtDescriptn1 = Me.ExtDescriptn1
        _esr.ExtDescriptn2 = Me.ExtDescriptn2
        _esr.ExtDescriptn3 = Me.ExtDescriptn3
        _esr.ExtDescriptn4 = Me.ExtDescriptn4
        _esr.ExtDescriptn5 = Me.ExtDescriptn5
        _esr.ExtDescriptn6 = Me.ExtDescriptn6
        _JLine.AssignESR(_esr)

        ' D_C is reversed so the line clears the LQ: a credit LQ yields a debit line and a debit
        ' LQ a credit line.
        _JLine.D_C = If(_LQ.D_C = STR_D, STR_C, STR_D)
        ' P for Payment and A otherwise; Post gives lines with these codes the negative allocation
        ' reference.
        If Me._paymentType = velvatixPaymentType.Payment Then
            _JLine.Allocation = STR_P
        Else
            _JLine.Allocation = STR_A
        End If
        _JLine.AllocDate = Today.ToSunDate
        _JLine.AllocPeriod = J.GetAllocationPeriod

        ' NOTE ConvCode
        If String.IsNullOrEmpty(_LQ.ConvCode) Then
            ' Without a currency only the base Amount is copied; with one, ConvCode is set first
            ' and then OtherAmt and Amount are copied from the LQ as they stand.
            _JLine.Amount = _LQ.Amount
        Else
            _JLine.ConvCode = _LQ.ConvCode
            _JLine.OtherAmt = _LQ.OtherAmt
            _JLine.Amount = _LQ.Amount
        End If

    End Sub

#End Region

    ' NOTE : Offsets are always done on the base amounts
    ' Offset is done on original Currency, but only in case of Document based allar.
    ' We do not do Partial Allocations... It is kind of a Meta Thing , 
    ' Offset amount has to be calculated in form validation 
    ' Offset may not result in more that one row!
    Private Sub GenerateOffset()

        ' Credit:Debit / Debit:Credit
        Dim prevJline As New List(Of JLine)
        ' Copy lines which are already in JLineList
        For Each jlin As JLine In _J.Lines
            ' Iterating a snapshot of the generated lines keeps any line that joins _J.Lines while
            ' offsets are built from being offset again or disturbing the enumeration.
            prevJline.Add(jlin)
        Next

        Dim OffSetLine As JLine
        For Each prevJlines As JLine In prevJline
            ' Same crediting or debiting , reversed as original
            OffSetLine = prevJlines.CloneLine
            ' Each offset clones one generated line onto the payment account, takes the source's
            ' SOtherAmt as OtherAmt and reverses D_C, so a debit source line gets a credit offset.
            OffSetLine.AccntCode = Me.AccntCode
            OffSetLine.OtherAmt = prevJlines.SOtherAmt
            OffSetLine.D_C = IIf(OffSetLine.D_C = STR_D, STR_C, STR_D)
            ' Lines with the forex description go to a gain or loss account instead: a credit
            ' offset uses the currency's real gain account, a debit the loss account, falling back
            ' to the header GainAccount or LossAccount when the lookup gives no value.
            If OffSetLine.Descriptn = SatResourceProxy.ResStr("FOREX_DESCRIPTN").Trim Then
                Dim _gainAc = CNInfoList.GainAcctReal(OffSetLine)
                Dim _lossAc = CNInfoList.LossAcctReal(OffSetLine)
                OffSetLine.AccntCode = If(OffSetLine.D_C = STR_C, nz(_gainAc, Me.GainAccount), nz(_lossAc, Me.LossAccount))
            Else
                Dim _ca = CAInfoList.GetCAInfo(prevJlines.AccntCode)
                ' Other offsets take the header Description, or when it is empty "code -
                ' description" of the source line's account, so code "4000" described "Suppliers"
                ' gives "4000 - Suppliers".
                OffSetLine.Descriptn = If(String.IsNullOrEmpty(Me.Description), String.Format("{0} - {1}", _ca.Code, _ca.Description), Me.Description)
            End If
            ' Offsets carry no allocation: the code is blanked and date and period are reset to
            ' the DB values of empty SmartDate and SmartPeriod.
            OffSetLine.Allocation = String.Empty
            OffSetLine.AllocDate = New velvatix.Helper.SmartDate().DBValue
            OffSetLine.AllocPeriod = New velvatix.Helper.SmartPeriod().DBValue

            ' && Taking Over Analytics from Header
            OffSetLine.AnalT0 = nz(Me.AnalT0, OffSetLine.AnalT0)
            ' nz keeps the cloned line's analysis value unless the header supplies one.
            OffSetLine.AnalT1 = nz(Me.AnalT1, OffSetLine.AnalT1)
            OffSetLine.AnalT2 = nz(Me.AnalT2, OffSetLine.AnalT2)
            OffSetLine.AnalT3 = nz(Me.AnalT3, OffSetLine.AnalT3)
            OffSetLine.AnalT4 = nz(Me.AnalT4, OffSetLine.AnalT4)
            OffSetLine.AnalT5 = nz(Me.AnalT5, OffSetLine.AnalT5)
            OffSetLine.AnalT6 = nz(Me.AnalT6, OffSetLine.AnalT6)
            OffSetLine.AnalT7 = nz(Me.AnalT7, OffSetLine.AnalT7)
            OffSetLine.AnalT8 = nz(Me.AnalT8, OffSetLine.AnalT8)
            OffSetLine.AnalT9 = nz(Me.AnalT9, OffSetLine.AnalT9)

        Next


    End Sub

#Region "Generate By OtherAmt"

    ''' <summary>
    ''' Same sequence as GenerateByBaseAmt, but currency lines may take the header rate, and any
    ''' resulting base difference is split into a forex line.
    ''' </summary>
    Public Sub GenerateByOtherAmt(Optional CreateOffset As Boolean = True, Optional ClearAllocation As Boolean = False)
        Me.ValidationRules.CheckRules()

        If Not MyBase.IsValid Then Throw New Exception(SatResourceProxy.ResStr("GPERROR"))
        _J = CreateJ()
        _J.Period = _period.toSunPeriod
        ' NOTE : Amount 
        ' No ConvCode - OtherAmt got original LQ OtherAmt
        For Each _LQ In Me._processingList
            ' Ineligible LQs are skipped inside the builder, as in the base-amount variant.
            GenerateFromLQ_OtherAmt(_LQ)
        Next

        If CreateOffset Then
            GenerateOffset()
        End If

        If ClearAllocation Then
            For Each _JLine In Me._J.Lines
                _JLine.Allocation = String.Empty
            Next
        End If
        If SinglePayment Then
            Shrink()
        End If
    End Sub

    Private Sub GenerateFromLQ_OtherAmt(_LQ As LQ)
        If _LQ Is Nothing Then Exit Sub
        ' Only partial allocations
        If _LQ.Allocation = STR_A Or _LQ.Allocation = STR_P Or _LQ.Allocation = STR_C Or _LQ.Allocation = STR_W Then Exit Sub

        Dim _accntTp As String = _LQ.GetAccntInfo.AccntType
        ' NOTE D_C tests
        If Me.PaymentType = velvatixPaymentType.Payment Then
            ' And and Or evaluate both sides, but the outcome matches the base-amount builder's
            ' test.
            If Not (_LQ.D_C = STR_C And (_accntTp = STR_C Or _accntTp = STR_T)) Then Exit Sub
        Else
            If Not (_LQ.D_C = STR_D And (_accntTp = STR_D Or _accntTp = STR_T)) Then Exit Sub
        End If
        '
        Dim _JLine As JLine = JLine.NewJLine(_J.JrnalType)
        _J.Lines.Add(_JLine)

        _JLine.JrnalSrce = _J.JrnalSrce

        _JLine.Period = _J.Period
        _JLine.TransDate = TransDate
        _JLine.Treference = Treference
        _JLine.AccntCode = _LQ.AccntCode
        _JLine.DueDate = TransDate
        _JLine.Descriptn = _LQ.Descriptn
        ' All anal T0...T9  or ExtDesc0 goes from Header
        _JLine.AnalT0 = If(String.IsNullOrEmpty(Me.AnalT0), _LQ.AnalT0, Me.AnalT0)
        _JLine.AnalT1 = If(String.IsNullOrEmpty(Me.AnalT1), _LQ.AnalT1, Me.AnalT1)
        _JLine.AnalT2 = If(String.IsNullOrEmpty(Me.AnalT2), _LQ.AnalT2, Me.AnalT2)
        _JLine.AnalT3 = If(String.IsNullOrEmpty(Me.AnalT3), _LQ.AnalT3, Me.AnalT3)
        _JLine.AnalT4 = If(String.IsNullOrEmpty(Me.AnalT4), _LQ.AnalT4, Me.AnalT4)
        _JLine.AnalT5 = If(String.IsNullOrEmpty(Me.AnalT5), _LQ.AnalT5, Me.AnalT5)
        _JLine.AnalT6 = If(String.IsNullOrEmpty(Me.AnalT6), _LQ.AnalT6, Me.AnalT6)
        _JLine.AnalT7 = If(String.IsNullOrEmpty(Me.AnalT7), _LQ.AnalT7, Me.AnalT7)
        _JLine.AnalT8 = If(String.IsNullOrEmpty(Me.AnalT8), _LQ.AnalT8, Me.AnalT8)
        _JLine.AnalT9 = If(String.IsNullOrEmpty(Me.AnalT9), _LQ.AnalT9, Me.AnalT9)

        _JLine.ExtDesc0 = Me.ExtDesc0
        _JLine.ExtDesc1 = _LQ.ExtDesc1
        _JLine.ExtDesc2 = _LQ.ExtDesc2
        _JLine.ExtDesc3 = _LQ.ExtDesc3
        _JLine.ExtDesc4 = _LQ.ExtDesc4
        '
        _JLine.DocNumPref1 = _LQ.DocNumPref1
        _JLine.DocNumPref2 = _LQ.DocNumPref2
        _JLine.DocNumPref3 = _LQ.DocNumPref3
        _JLine.DocNumPref4 = _LQ.DocNumPref4
        _JLine.DocNumber1 = _LQ.DocNumber1
        _JLine.DocNumber2 = _LQ.DocNumber2
        _JLine.DocNumber3 = _LQ.DocNumber3
        _JLine.DocNumber4 = _LQ.DocNumber4
        _JLine.ExtDate0 = _LQ.ExtDate0
        _JLine.ExtDate1 = _LQ.ExtDate1
        _JLine.ExtDate2 = _LQ.ExtDate2
        _JLine.ExtDate3 = _LQ.ExtDate3
        _JLine.ExtDate4 = _LQ.ExtDate4
        Dim _esr = ESR.NewESR(_JLine.AccntCode, _JLine.Treference, 0, _JLine.JrnalLine)
        _esr.ExtDescriptn1 = Me.ExtDescriptn1
        _esr.ExtDescriptn2 = Me.ExtDescriptn2
        _esr.ExtDescriptn3 = Me.ExtDescriptn3
        _esr.ExtDescriptn4 = Me.ExtDescriptn4
        _esr.ExtDescriptn5 = Me.ExtDescriptn5
        _esr.ExtDescriptn6 = Me.ExtDescriptn6
        _JLine.AssignESR(_esr)

        _JLine.D_C = If(_LQ.D_C = STR_D, STR_C, STR_D)
        If Me._paymentType = velvatixPaymentType.Payment Then
            _JLine.Allocation = STR_P
        Else
            _JLine.Allocation = STR_A
        End If
        ' Allocation date is today and the period comes from J.GetAllocationPeriod, as in the
        ' base-amount builder.
        _JLine.AllocDate = Today.ToSunDate
        _JLine.AllocPeriod = J.GetAllocationPeriod

        ' NOTE ConvCode
        If String.IsNullOrEmpty(_LQ.ConvCode) Then
            _JLine.Amount = _LQ.Amount
        Else
            _JLine.ConvCode = _LQ.ConvCode
            _JLine.OtherAmt = _LQ.OtherAmt

            ' Amount is not copied from the LQ in this branch; the header rate replaces the line's
            ' rate only for the header's own currency and only when positive, so a header ConvRate
            ' of 0 leaves the line's rate as it came.
            If _JLine.ConvCode.Equals(Me.ConvCode) AndAlso Me.ConvRate > 0 Then

                _JLine.ConvRate = Me.ConvRate
            End If
            ' to include the rounding error
            Dim forexdifference As Decimal = (_LQ.Amount - _JLine.SAmount).RoundBA

            ' The difference is the LQ's base amount minus the line's SAmount, rounded: 100.00
            ' against 98.50 gives 1.50 and a "D" line, -1.50 a "C" line, and zero makes no line.
            If Not forexdifference = 0 Then
                ' The difference line clones the currency line without other amount or rate,
                ' holding the signed difference as Amount, the forex description GenerateOffset
                ' looks for and the source "JECUR".
                Dim forexdiffline As JLine = _JLine.CloneLine
                forexdiffline.OtherAmt = 0
                forexdiffline.ConvRate = 0
                forexdiffline.Amount = forexdifference
                forexdiffline.D_C = If(forexdifference < 0, "C", "D")
                forexdiffline.Descriptn = SatResourceProxy.ResStr("FOREX_DESCRIPTN").Trim
                forexdiffline.JrnalSrce = "JECUR" ' Forex

            End If
        End If

    End Sub


#End Region

    Private Sub Shrink()
        ' The shrink is doing following thing 
        ' OriginalLines are those lines that match the pattern 	 	
        '  
        '     Accnt/DocNum1,2,3,4/Treference /DueDate / Descr / AnalT0...T9/, ExtDesc0 - ExtDesc4 ,ExtDescriptn1 to 3
        ' all the creditor lines have D/C C ( L ENTRY)
        ' and debtor lines maintain (P/H ENTRY) D/C according to L entry -> P/H ENTRY should be reversed D/C 

        Dim linesToShrink = _J.Lines.Where(Function(line) line.AccntCode = Me.AccntCode).ToList
        ' Groups payment-account lines by journal type, reference, period, transaction date (date
        ' part only), due date, description, account, currency and the ten analysis codes, summing
        ' SAmount and SOtherAmt; two lines of 100 and 50 on the same date but different times
        ' merge into one line of 150. The header ExtDesc0 and ExtDescriptn values in the key are
        ' equal for every line, so they never split a group and are only carried into the new
        ' lines.
        Dim newJLines = linesToShrink.GroupBy(Function(line) New With {Key line.JrnalType, _
                                                                       Key line.Treference, _
                                                                        Key line.Period, _
                                                                        Key .ToSunDate = line.SDate.Date.ToSunDate, _
                                                                        Key .SDueDate = line.SDueDate, _
                                                                        Key line.Descriptn, _
                                                                        Key line.AccntCode, _
                                                                        Key line.ConvCode, _
                                                                        Key line.AnalT0, _
                                                                        Key line.AnalT1, _
                                                                        Key line.AnalT2, _
                                                                        Key line.AnalT3, _
                                                                        Key line.AnalT4, _
                                                                        Key line.AnalT5, _
                                                                        Key line.AnalT6, _
                                                                        Key line.AnalT7, _
                                                                        Key line.AnalT8, _
                                                                        Key line.AnalT9, _
                                                                       Key Me.ExtDesc0, _
                                                                        Key Me.ExtDescriptn1, _
                                                                        Key Me.ExtDescriptn2, _
                                                                        Key Me.ExtDescriptn3, _
                                                                        Key Me.ExtDescriptn4, _
                                                                        Key Me.ExtDescriptn5, _
                                                                        Key Me.ExtDescriptn6}, Function(pre, g) New With {pre.JrnalType, _
                                                                                                                      pre.Treference, _
                                                                                                                      pre.Period, _
                                                                                                                       .ToSunDate = pre.ToSunDate, _
                                                                                                                       .SDueDate = pre.SDueDate, _
                                                                                                                       pre.Descriptn, _
                                                                                                                       pre.AccntCode, _
                                                                                                                       pre.ConvCode, _
                                                                                                                       pre.AnalT0, _
                                                                                                                       pre.AnalT1, _
                                                                                                                       pre.AnalT2, _
                                                                                                                       pre.AnalT3, _
                                                                                                                       pre.AnalT4, _
                                                                                                                       pre.AnalT5, _
                                                                                                                       pre.AnalT6, _
                                                                                                                       pre.AnalT7, _
                                                                                                                       pre.AnalT8, _
                                                                                                                       pre.AnalT9, _
                                                                                                                        pre.ExtDesc0, _
                                                                                                                        pre.ExtDescriptn1, _
                                                                                                                        pre.ExtDescriptn2, _
                                                                                                                         pre.ExtDescriptn3, _
                                                                                                                          pre.ExtDescriptn4, _
                                                                                                                           pre.ExtDescriptn5, _
                                                                                                                            pre.ExtDescriptn6, _
                                                                                                                       .BA = g.Sum(Function(line) line.SAmount), _
                                                                                                                       .OTH = g.Sum(Function(line) line.SOtherAmt)}).ToList()


        ' Both queries were materialized with ToList before this removal, so removing lines does
        ' not change the groups being rebuilt.
        For Each _oldline As JLine In linesToShrink
            _J.Lines.Remove(_oldline)
        Next
        Dim _newJLine As JLine
        Dim _newESR As ESR
        For Each line In newJLines
            _newJLine = JLine.NewJLine(line.JrnalType)
            With _newJLine
                ' Each new line is added before its fields are set; D_C is not copied from the
                ' merged lines, and Normalize_DC runs after the summed amounts are in place.
                _J.Lines.AddNewLine(_newJLine)

                .Treference = line.Treference
                .Period = line.Period
                .TransDate = line.ToSunDate
                .DueDate = line.SDueDate
                .Descriptn = line.Descriptn
                .AccntCode = line.AccntCode
                .ConvCode = line.ConvCode
                ' OtherAmt is set before Amount, as in the builders, from the group's summed
                ' SOtherAmt and SAmount.
                .OtherAmt = line.OTH
                .Amount = line.BA
                .AnalT0 = line.AnalT0
                .AnalT1 = line.AnalT1
                .AnalT2 = line.AnalT2
                .AnalT3 = line.AnalT3
                .AnalT4 = line.AnalT4
                .AnalT5 = line.AnalT5
                .AnalT6 = line.AnalT6
                .AnalT7 = line.AnalT7
                .AnalT8 = line.AnalT8
                .AnalT9 = line.AnalT9
                .ExtDesc0 = line.ExtDesc0

                _newESR = ESR.NewESR(.AccntCode, .Treference, 0, .JrnalLine)
                _newESR.ExtDescriptn1 = line.ExtDescriptn1
                _newESR.ExtDescriptn2 = line.ExtDescriptn2
                _newESR.ExtDescriptn3 = line.ExtDescriptn3
                _newESR.ExtDescriptn4 = line.ExtDescriptn4
                _newESR.ExtDescriptn5 = line.ExtDescriptn5
                _newESR.ExtDescriptn6 = line.ExtDescriptn6
                .AssignESR(_newESR)
            End With


            _newJLine.Normalize_DC()
        Next


    End Sub

#Region "Allocation"


    ''' <summary>
    ''' Turns every negative reference back into the positive one for lines that still have an
    ''' allocation code, without the balance test ReProcessingAllocation applies. The table name is
    ''' "SA", the current ledger code with every "A" replaced by "L", "FLDG" and CurrentBECode.
    ''' </summary>
    Friend Shared Sub ReProcessingAllocation_ReverseAllocaRef(ByVal pAllocRef As Integer)
        Dim sqlscript_ = <Script>
UPDATE SA<%= Context.velvatixContext.CurrentLDG().Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %> 
SET  ALLOC_REF = <%= pAllocRef %>
WHERE ALLOC_REF= <%= -1 * pAllocRef %> AND NOT ALLOCATION=''
                          </Script>
        Dim SQLScript = sqlscript_.Value.Trim
        SQLCommander.RunInsertUpdate(SQLScript, String.Empty, 300)

    End Sub

    ''' <summary>
    ''' Sums the amounts of lines still marked with the negative reference and a non-empty
    ''' allocation, leaving out memo accounts; lines of 100 and -100 total zero and have reference
    ''' 57 confirmed, while 100 and -60 leave 40 and lose their allocation codes.
    ''' </summary>
    Friend Shared Sub ReProcessingAllocation(ByVal pAllocRef As Integer)
        Dim MemoAccounts = CAInfoList.GetMemoAccounts
        Dim sqlscript_ = <Script>
SELECT SUM(AMOUNT) FROM SA<%= Context.velvatixContext.CurrentLDG().Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %> WHERE ALLOC_REF= <%= -1 * pAllocRef %> AND NOT ALLOCATION='' AND NOT ACCNT_CODE IN(<%= MemoAccounts %>)
                          </Script>
        Dim SQLScript = sqlscript_.Value.Trim
        Dim SumLines = SQLCommander.GetScalarDecimal(SQLScript, String.Empty)

        ' A zero total makes the temporary reference positive; any other total blanks ALLOCATION
        ' on the marked lines instead.
        If SumLines = 0 Then
            sqlscript_ = <Script>
UPDATE SA<%= Context.velvatixContext.CurrentLDG().Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %> 
SET  ALLOC_REF = <%= pAllocRef %>
WHERE ALLOC_REF= <%= -1 * pAllocRef %> AND NOT ALLOCATION=''
                          </Script>
            SQLScript = sqlscript_.Value.Trim

        Else
            'Remove Allocations If any line remains unpaid
            sqlscript_ = <Script>
UPDATE SA<%= Context.velvatixContext.CurrentLDG().Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %> 
SET  ALLOCATION = ''
WHERE ALLOC_REF= <%= -1 * pAllocRef %> AND NOT ALLOCATION=''
                          </Script>
            ' Lines whose allocation is blanked keep the negative ALLOC_REF.
            SQLScript = sqlscript_.Value.Trim

        End If
        SQLCommander.RunInsertUpdate(SQLScript, String.Empty, 300)

    End Sub

#End Region

#Region "CastToType"
    ''' <summary>
    ''' Return the underlying SmartDate and SmartPeriod rather than the text shown by TransDate and
    ''' Period.
    ''' </summary>
    Public Function SDate() As velvatix.Helper.SmartDate
        Return Me._transDate
    End Function
    Public Function SPeriod() As velvatix.Helper.SmartPeriod
        Return Me._period
    End Function

#End Region
    Protected Overrides Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        ' Attached after the base class finishes deserializing, so a deserialized copy reacts to
        ' its property changes through GP_PropertyChanged.
        AddHandler Me.PropertyChanged, AddressOf GP_PropertyChanged
    End Sub

    Private Sub GP_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Derives values when selected properties change: currency and forex accounts for
        ' ForexDifference or PaymentAccnt, and a sequence reference for Treference; every
        ' exception is logged and swallowed so a failed lookup does not break the setter that
        ' raised it.
        Try

            Select Case e.PropertyName
                Case "ForexDifference", "PaymentAccnt"
                    ' With ForexDifference off nothing is derived; ConvCode and the accounts keep
                    ' their previous values.
                    If ForexDifference Then
                        Dim ca = CAInfoList.GetCAInfo(_paymentAccnt)
                        If Not String.IsNullOrEmpty(ca.ConvCode) Then
                            ' The payment account's own currency wins, and its real gain and loss
                            ' accounts replace the current ones only when present; these
                            ' assignments raise notifications that re-enter this handler but match
                            ' no case.
                            ConvCode = ca.ConvCode
                            Dim cn = CNInfoList.GetCNInfo(ConvCode)
                            GainAccount = nz(cn.GainAcctReal, GainAccount)
                            LossAccount = nz(cn.LossAcctReal, LossAccount)
                        Else
                            'acquire Currency from the list of L
                            If _processingList IsNot Nothing AndAlso _processingList.Count > 0 Then

                                ' Otherwise the first distinct non-empty ConvCode in the
                                ' processing list is used, so codes "", "X", "Y", "X" give "X";
                                ' here the gain and loss accounts are taken as the currency
                                ' supplies them, even when empty.
                                Dim lcodes = _processingList.Where(Function(line) Not String.IsNullOrEmpty(line.ConvCode)).Select(Function(line) line.ConvCode).Distinct.ToList
                                If lcodes.Count > 0 Then
                                    ConvCode = lcodes(0)
                                    Dim cn = CNInfoList.GetCNInfo(ConvCode)
                                    GainAccount = cn.GainAcctReal
                                    LossAccount = cn.LossAcctReal
                                End If
                            End If
                        End If

                    End If
                Case "Treference"
                    Dim _sequence = String.Empty
                    ' The sequence comes from the journal definition when a journal code is set,
                    ' otherwise from the ledger's GP or GD sequence by payment type.
                    If Not String.IsNullOrEmpty(_code) Then
                        _sequence = JDInfoList.GetJDInfo(_code).TrefSequence
                    Else
                        If _paymentType = velvatixPaymentType.Payment Then
                            _sequence = LDInfo.GetLDInfo.GpSequence
                        Else
                            _sequence = LDInfo.GetLDInfo.GdSequence
                        End If
                    End If
                    If Not String.IsNullOrEmpty(_sequence) Then
                        ' Only the markers "+" and "?" are replaced: "+" takes the next number and
                        ' sets _sequenceNumberTaken, "?" shows the latest reference for the
                        ' sequence; writing _tReference directly raises no second Treference
                        ' notification to re-enter this case.
                        If _tReference = "+" Then
                            _tReference = TakeTreference(_sequence, True)

                            _sequenceNumberTaken = True
                        ElseIf _tReference = "?" Then
                            _tReference = SNInfo.DetectLedgerLatestRefByCode(_sequence)
                        End If
                    End If

            End Select

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    Private Function TakeTreference(_sequence As String, Optional DoUpdate As Boolean = True) As String
        ' Returns empty for an empty sequence or one not found for the current ledger, otherwise
        ' what TakeNumber returns with DoUpdate passed through; an empty result leaves Treference
        ' empty, which StringRequired reports at the next rule check.
        If String.IsNullOrEmpty(_sequence) Then Return String.Empty
        Dim _snInfo As SNInfo = Nothing
        If SNInfoList.ContainsCode(_sequence, Context.velvatixContext.CurrentLDG, _snInfo) Then
            Return _snInfo.TakeNumber(DoUpdate)
        Else
            Return String.Empty
        End If
    End Function
End Class
End Namespace
