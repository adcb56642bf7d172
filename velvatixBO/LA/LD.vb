' Holds one settings record, keyed by the code in _DTB, that is stored as a single packed text
' column of SSRFMSC and exposed as typed, validated CSLA properties. DataPortal_Fetch reads the
' matching row with table code SUNTB and slices each field out of the packed text through
' ClassSchema. Insert and Update write every field back into that text and send it to one
' insert-or-update stored procedure. Setters normalise input and raise PropertyHasChanged, which
' triggers the rules registered in AddSharedCommonRules. The shared helpers for periods and
' allocation references each fetch the record, change one value and save it.
#If TARGET_DB <> "HANA" Then
Imports Csla
Imports Csla.Security
Imports Csla.Validation
Imports System
Imports System.Collections.Generic
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.Linq.Expressions
Imports velvatix.UsrMan

Namespace LA
    <Serializable()> Public Class LD
        Inherits Csla.BusinessBase(Of LD)
        Implements Helper.IGenPartObject

#Region " Business Methods "

#Region "Class related definitions"

        ''' <summary>
        ''' Key of the record: it is matched against both SUN_DB and KEY_FIELDS when fetching,
        ''' written to both on save, and is part of GetIdValue and DTBName.
        ''' </summary>
        Private _DTB As String
        ''' <summary>
        ''' Table code written to and filtered on SUN_TB by Fetch, ExistsCommand and
        ''' AddInsertParameters, so a different value would point the object at different rows.
        ''' </summary>
        Friend Const SUNTB As String = "LDG"

#End Region

#Region "Checks"
#End Region

#Region " Properties "

#End Region

#Region "New Properties"

        ''' <summary>
        ''' Most settings keep the raw text sliced from the packed record. Flags hold "Y" or an
        ''' empty string, and numbers stay as digit strings until a property converts them.
        ''' </summary>
        Private _currentPeriod As SmartPeriod
        Private _maxPeriod As String
        Private _fromPeriod As String
        Private _toPeriod As String
        Private _fromDate As String
        Private _toDate As String
        Private _forceJL As String
        Private _jLFormat As String
        Private _forceJS As String
        Private _nextAllocationReference As String
        Private _baseAmountCode As String
        ''' <summary>
        ''' After Fetch, _convTolerance holds a percentage: the stored integer has already been
        ''' divided by 1000. _consolidateRate holds the rate unscaled.
        ''' </summary>
        Private _convTolerance As SmartFloat
        Private _consolidateRate As SmartFloat
        Private _balanceBy As String
        Private _balanceByTCode As String
        Private _otherAmountBalancing As String
        Private _discountND As String
        Private _sequenceND As String
        Private _dayBookND As String
        Private _roughMode As String
        Private _taxND As String
        Private _paymentTermND As String
        Private _ratioCode As String
        Private _excludeFinalValue As String
        Private _cdSequence As String
        Private _diSequence As String
        Private _gpSequence As String
        Private _gdSequence As String
        Private _clientND As String
        ''' <summary>
        ''' Packed text of the whole record as last fetched. AddInsertParameters writes each field
        ''' back into it with SetSubData and sends the result as SUN_DATA, so it is the base every
        ''' save starts from.
        ''' </summary>
        Private _data As String
        Private _extendDepnPeriodForRemaingOfTheFirstPeriod As String
        Private _useSystemDateAsAllocPeriod As String

        Public Property CdSequence As String
            Get
                Return _cdSequence
            End Get
            Set(value As String)
                ' StrUtilities.Nz replaces Nothing with an empty string, so the field never holds
                ' Nothing after a set. VB's <> also treats Nothing and an empty string as equal,
                ' so that swap raises no change.
                value = StrUtilities.Nz(value, String.Empty)
                If _cdSequence <> value Then
                    _cdSequence = value
                    PropertyHasChanged("CdSequence")
                End If
            End Set
        End Property

        Public Property DiSequence As String
            Get
                Return _diSequence
            End Get
            Set(value As String)
                value = StrUtilities.Nz(value, String.Empty)
                If _diSequence <> value Then
                    _diSequence = value
                    PropertyHasChanged("DiSequence")
                End If
            End Set
        End Property

        Public Property GpSequence As String
            Get
                Return _gpSequence
            End Get
            Set(value As String)
                value = StrUtilities.Nz(value, String.Empty)
                If _gpSequence <> value Then
                    _gpSequence = value
                    PropertyHasChanged("GpSequence")
                End If
            End Set
        End Property

        Public Property GdSequence As String
            Get
                Return _gdSequence
            End Get
            Set(value As String)
                value = StrUtilities.Nz(value, String.Empty)
                If _gdSequence <> value Then
                    _gdSequence = value
                    PropertyHasChanged("GdSequence")
                End If
            End Set
        End Property

        Public Property RatioCode As String
            Get
                Return _ratioCode
            End Get
            Set(value As String)
                value = StrUtilities.Nz(value, String.Empty)
                If _ratioCode <> value Then
                    _ratioCode = value
                    PropertyHasChanged("RatioCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Boolean view of a "Y"/empty flag. Only an exact uppercase "Y" reads as True, and
        ''' clearing the flag stores an empty string rather than "N".
        ''' </summary>
        Public Property ExcludeFinalValue As Boolean
            Get
                Return _excludeFinalValue = "Y"
            End Get
            Set(value As Boolean)
                ' The True argument makes CSLA throw instead of returning False when the property
                ' may not be written. AddAuthorizationRules registers nothing, so no role
                ' restriction applies.
                CanWriteProperty("ExcludeFinalValue", True)
                ' The field is rewritten only when the Boolean really changes, so an unchanged
                ' flag keeps whatever text was fetched.
                If (_excludeFinalValue = "Y") <> value Then
                    If value Then
                        _excludeFinalValue = "Y"
                    Else
                        _excludeFinalValue = String.Empty
                    End If
                    PropertyHasChanged("ExcludeFinalValue")
                End If
            End Set
        End Property


        ''' <summary>
        ''' information about the DB code (DTB) and the DB name
        ''' </summary>
        ''' <returns></returns>
        <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property DTBName() As String
            Get
                ' PS.DB.GetDB runs on every read of DTBName. The result is the code, then " - ",
                ' then that entry's Description.
                Dim dt As PS.DB = PS.DB.GetDB(_DTB)
                Return _DTB & " - " & dt.Description
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the current period
        ''' </summary>
        Public Property CurrentPeriod() As String
            Get
                ' The RegExMatch rule registered for CurrentPeriod validates this text.
                Return _currentPeriod.Text
            End Get
            Set(value As String)
                CanWriteProperty("CurrentPeriod", True)
                If value Is Nothing Then value = String.Empty
                ' SmartPeriod decides equality against the incoming string. Only a difference
                ' assigns the text and raises PropertyHasChanged.
                If Not _currentPeriod.Equals(value) Then
                    _currentPeriod.Text = value
                    PropertyHasChanged("CurrentPeriod")
                End If
            End Set
        End Property

        Public Property MaxPeriod() As String
            Get
                CanReadProperty("MaxPeriod", True)
                Return _maxPeriod
            End Get
            Set(value As String)
                CanWriteProperty("MaxPeriod", True)
                If value Is Nothing Then value = String.Empty
                ' The change test uses the raw input, but the stored value is trimmed and
                ' zero-padded to three characters: " 7" becomes "007" and "12" becomes "012".
                ' Setting "7" over a stored "007" still raises PropertyHasChanged. Longer input is
                ' not truncated, and MaxPeriodValidator then rejects it.
                If Not _maxPeriod.Equals(value) Then
                    _maxPeriod = value.Trim.PadLeft(3, "0"c)
                    PropertyHasChanged("MaxPeriod")
                End If
            End Set
        End Property

        Public Property FromPeriod() As String
            Get
                CanReadProperty("FromPeriod", True)
                Return _fromPeriod
            End Get
            Set(value As String)
                CanWriteProperty("FromPeriod", True)
                If value Is Nothing Then value = String.Empty
                If Not _fromPeriod.Equals(value) Then
                    _fromPeriod = value
                    PropertyHasChanged("FromPeriod")
                End If
            End Set
        End Property

        Public Property ToPeriod() As String
            Get
                CanReadProperty("ToPeriod", True)
                Return _toPeriod
            End Get
            Set(value As String)
                CanWriteProperty("ToPeriod", True)
                If value Is Nothing Then value = String.Empty
                If Not _toPeriod.Equals(value) Then
                    _toPeriod = value
                    PropertyHasChanged("ToPeriod")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FromDate and ToDate are only pattern-checked text (see AddSharedCommonRules). They are
        ''' never parsed here.
        ''' </summary>
        Public Property FromDate() As String
            Get
                CanReadProperty("FromDate", True)
                Return _fromDate
            End Get
            Set(value As String)
                CanWriteProperty("FromDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _fromDate.Equals(value) Then
                    _fromDate = value
                    PropertyHasChanged("FromDate")
                End If
            End Set
        End Property

        Public Property ToDate() As String
            Get
                CanReadProperty("ToDate", True)
                Return _toDate
            End Get
            Set(value As String)
                CanWriteProperty("ToDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _toDate.Equals(value) Then
                    _toDate = value
                    PropertyHasChanged("ToDate")
                End If
            End Set
        End Property

        Public Property ForceJL() As Boolean
            Get
                CanReadProperty("ForceJL", True)
                Return _forceJL = "Y"
            End Get
            Set(value As Boolean)
                CanWriteProperty("ForceJL", True)
                If (_forceJL = "Y") <> value Then
                    If value Then
                        _forceJL = "Y"
                    Else
                        _forceJL = String.Empty
                    End If
                    PropertyHasChanged("ForceJL")
                End If
            End Set
        End Property

        Public Property JLFormat() As String
            Get
                CanReadProperty("JLFormat", True)
                Return _jLFormat
            End Get
            Set(value As String)
                CanWriteProperty("JLFormat", True)
                If value Is Nothing Then value = String.Empty
                If Not _jLFormat.Equals(value) Then
                    _jLFormat = value
                    PropertyHasChanged("JLFormat")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike ForceJL, this value is free text rather than a "Y" flag, and its read and write
        ''' checks omit the throw argument.
        ''' </summary>
        Public Property ForceJS() As String
            Get
                CanReadProperty("ForceJS")
                Return _forceJS
            End Get
            Set(value As String)
                CanWriteProperty("ForceJS")
                If value Is Nothing Then value = String.Empty
                If Not _forceJS.Equals(value) Then
                    _forceJS = value
                    PropertyHasChanged("ForceJS")
                End If
            End Set
        End Property

        Public Property BaseAmountCode() As String
            Get
                CanReadProperty("BaseAmountCode", True)
                Return _baseAmountCode
            End Get
            Set(value As String)
                CanWriteProperty("BaseAmountCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _baseAmountCode.Equals(value) Then
                    _baseAmountCode = value
                    PropertyHasChanged("BaseAmountCode")
                End If
            End Set
        End Property

        Public Property ConvTolerance() As String
            Get
                CanReadProperty("ConvTolerance", True)
                ' The "##.###" pattern has only optional digits, so 2.5 shows "2.5", 12.3456 shows
                ' "12.346", and zero shows an empty string.
                Return String.Format("{0:##.###}", _convTolerance.Float)
            End Get
            Set(value As String)
                CanWriteProperty("ConvTolerance", True)
                ' SmartFloat parses the text. The value stays a percentage in memory and is
                ' multiplied by 1000 only when packed in AddInsertParameters.
                If Not _convTolerance.Equals(value) Then
                    _convTolerance.Text = value
                    PropertyHasChanged("ConvTolerance")
                End If
            End Set
        End Property

        Public Property ConsolidateRate() As String
            Get
                CanReadProperty("ConsolidateRate", True)
                ' A zero rate reads as blank. Any other rate gets five decimals, so 1.5 reads
                ' "1.50000".
                If _consolidateRate.Float = 0 Then
                    Return String.Empty
                Else
                    Return String.Format("{0:#####.00000}", _consolidateRate.Float)
                End If
            End Get
            Set(value As String)
                CanWriteProperty("ConsolidateRate", True)
                If Not _consolidateRate.Equals(value) Then
                    _consolidateRate.Text = value
                    PropertyHasChanged("ConsolidateRate")
                End If
            End Set
        End Property

        Public Property BalanceBy() As String
            Get
                CanReadProperty("BalanceBy", True)
                Return _balanceBy
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                ' The stored value is upper-cased and trimmed, but the change test compares the
                ' raw input, so typing "ab" over a stored "AB" still raises PropertyHasChanged. A
                ' StringMaxLength rule limits BalanceBy to two characters.
                If Not _balanceBy.Equals(value) Then
                    _balanceBy = value.ToUpper.Trim
                    PropertyHasChanged("BalanceBy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like BalanceBy, this stores trimmed upper-case text, but it has no authorization checks
        ''' and no length rule. OtherAmountBalancing below behaves the same way.
        ''' </summary>
        Public Property BalanceByTCode() As String
            Get
                Return _balanceByTCode
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not _balanceByTCode.Equals(value) Then
                    _balanceByTCode = value.ToUpper.Trim
                    PropertyHasChanged("BalanceByTCode")
                End If
            End Set
        End Property

        Public Property OtherAmountBalancing() As String
            Get
                Return _otherAmountBalancing
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not _otherAmountBalancing.Equals(value) Then
                    _otherAmountBalancing = value.ToUpper.Trim
                    PropertyHasChanged("OtherAmountBalancing")
                End If
            End Set
        End Property

        Public Property DiscountND() As String
            Get
                CanReadProperty("DiscountND", True)
                Return _discountND
            End Get
            Set(value As String)
                CanWriteProperty("DiscountND", True)
                If value Is Nothing Then value = String.Empty
                If Not _discountND.Equals(value) Then
                    _discountND = value
                    PropertyHasChanged("DiscountND")
                End If
            End Set
        End Property

        Public Property SequenceND() As String
            Get
                CanReadProperty("SequenceND", True)
                Return _sequenceND
            End Get
            Set(value As String)
                CanWriteProperty("SequenceND", True)
                If value Is Nothing Then value = String.Empty
                If Not _sequenceND.Equals(value) Then
                    _sequenceND = value
                    PropertyHasChanged("SequenceND")
                End If
            End Set
        End Property

        Public Property DayBookND() As String
            Get
                CanReadProperty("DayBookND", True)
                Return _dayBookND
            End Get
            Set(value As String)
                CanWriteProperty("DayBookND", True)
                If value Is Nothing Then value = String.Empty
                If Not _dayBookND.Equals(value) Then
                    _dayBookND = value
                    PropertyHasChanged("DayBookND")
                End If
            End Set
        End Property

        Public Property RoughMode() As String
            Get
                CanReadProperty("RoughMode", True)
                Return _roughMode
            End Get
            Set(value As String)
                CanWriteProperty("RoughMode", True)
                If value Is Nothing Then value = String.Empty
                If Not _roughMode.Equals(value) Then
                    _roughMode = value
                    PropertyHasChanged("RoughMode")
                End If
            End Set
        End Property

        Public Property TaxND() As String
            Get
                CanReadProperty("TaxND", True)
                Return _taxND
            End Get
            Set(value As String)
                CanWriteProperty("TaxND", True)
                If value Is Nothing Then value = String.Empty
                If Not _taxND.Equals(value) Then
                    _taxND = value
                    PropertyHasChanged("TaxND")
                End If
            End Set
        End Property

        Public Property PaymentTermND() As String
            Get
                CanReadProperty("PaymentTermND", True)
                Return _paymentTermND
            End Get
            Set(value As String)
                CanWriteProperty("PaymentTermND", True)
                If value Is Nothing Then value = String.Empty
                If Not _paymentTermND.Equals(value) Then
                    _paymentTermND = value
                    PropertyHasChanged("PaymentTermND")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No authorization checks, and no explicit rule beyond any that ClassSchema registers for
        ''' the field.
        ''' </summary>
        Public Property ClientND() As String
            Get
                Return _clientND
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not _clientND.Equals(value) Then
                    _clientND = value
                    PropertyHasChanged("ClientND")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposes the nine-digit text field as an integer. SetNextAllocationReference increments
        ''' it.
        ''' </summary>
        Public Property NextAllocationReference() As Integer
            Get
                CanReadProperty("NextAllocationReference", True)

                ' StrUtilities.Nz supplies "0" as the fallback, and CInt turns "000000042" into
                ' 42. Text that is not numeric makes CInt throw.
                Dim r As Integer = CInt(StrUtilities.Nz(_nextAllocationReference, "0"))
                Return r
            End Get
            Set(value As Integer)
                CanWriteProperty("NextAllocationReference", True)
                ' The comparison goes through the getter, so it is numeric: writing 42 over
                ' "000000042" changes nothing. A new value is zero-padded to nine digits, so 43
                ' becomes "000000043". Values of a billion or more produce more digits.
                If Not NextAllocationReference = value Then
                    _nextAllocationReference = String.Format("{0:000000000}", value)
                    PropertyHasChanged("NextAllocationReference")
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' CSLA uses this value as the object identity. Two instances with the same code therefore
        ''' share the id "LD-" plus that code.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return String.Format("LD-{0}", _DTB)

        End Function


        Public Property ExtendDepnPeriodForRemainingOfTheFirstPeriod() As Boolean
            Get
                ' Unlike ExcludeFinalValue and ForceJL, this flag is compared case-insensitively,
                ' so a stored "y" reads True. The field's spelling must stay as it is, because
                ' Fetch and AddInsertParameters pass that exact name to ClassSchema.
                Return _extendDepnPeriodForRemaingOfTheFirstPeriod.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                If Not Me.ExtendDepnPeriodForRemainingOfTheFirstPeriod.Equals(value) Then
                    _extendDepnPeriodForRemaingOfTheFirstPeriod = If(value, "Y", String.Empty)
                    PropertyHasChanged("ExtendDepnPeriodForRemainingOfTheFirstPeriod")
                End If
            End Set
        End Property

        Public Property UseSystemDateAsAllocPeriod As Boolean
            Get
                ' Case-insensitive "Y" flag. Writing False stores an empty string, and only a real
                ' change raises PropertyHasChanged.
                Return _useSystemDateAsAllocPeriod.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                If Not Me.UseSystemDateAsAllocPeriod.Equals(value) Then
                    _useSystemDateAsAllocPeriod = If(value, "Y", String.Empty)
                    PropertyHasChanged("UseSystemDateAsAllocPeriod")
                End If
            End Set
        End Property

#Region " Common Validation Rules"

        ''' <summary>
        ''' Reads the numeric field directly rather than the formatted getter text. A value of 100
        ''' or more reports TOLERANCEOVER100; everything below passes.
        ''' </summary>
        Private Shared Function ConvToleranceValidator(target As Object, _
                                                       e As Validation.RuleArgs) As Boolean
            With DirectCast(target, LD)
                Dim val As Decimal = ._convTolerance.Float
                ' 100 or more fails, since the stored field holds at most 99.999.
                If val >= 100 Then 'tolerance cannot be bigger that 100%
                    e.Description = SatResourceProxy.ResStr("TOLERANCEOVER100")
                    Return False
                End If
                Return True
            End With
        End Function

        ''' <summary>
        ''' An empty value or "000" fails first as undefined. After that the value must be at most
        ''' three digits, so "12A" or "1234" fail. Because the setter pads, an input of "0" is
        ''' stored as "000" and reported as undefined.
        ''' </summary>
        Private Shared Function MaxPeriodValidator(target As Object, _
                                                       e As Validation.RuleArgs) As Boolean
            With DirectCast(target, LD)
                If String.IsNullOrEmpty(._maxPeriod) OrElse .MaxPeriod = "000" Then
                    e.Description = SatResourceProxy.ResStr("Maximum period is not defined yet")
                    Return False
                End If
                If Not .MaxPeriod.MatchesRegExp("^[0-9]{0,3}$", True) Then
                    e.Description = SatResourceProxy.ResStr("Maximum period must be a number")
                    Return False
                End If
                Return True
            End With
        End Function

        ''' <summary>
        ''' check if ToPeriod is later than FromPeriod 
        ''' </summary>
        ''' <param name="Target">LD to validate</param>
        ''' <param name="e">exception information</param>
        ''' <returns>false if ToPeriod is earlier than FromPeriod</returns>
        Private Shared Function ValidateToPeriod(Target As Object, e As RuleArgs) As Boolean
            ' Returns True when either side is blank. Otherwise both texts are converted with
            ' SmartPeriod.StringToPeriod and compared, so equal From and To values pass.
            With DirectCast(Target, LD)
                If String.IsNullOrEmpty(._fromPeriod) OrElse String.IsNullOrEmpty(._toPeriod) Then
                    Return True
                End If
                If SmartPeriod.StringToPeriod(._toPeriod) < SmartPeriod.StringToPeriod(._fromPeriod) Then
                    e.Description = SatResourceProxy.ResStr("'To Period' must later than 'From Period'")
                    Return False
                End If
                Return True
            End With
        End Function

        ''' <summary>
        ''' Registers every validation rule. The CurrentPeriod pattern accepts one to three digits,
        ''' a separator, then two to four digits (for example "3/2024" or "012-24"); four digits, a
        ''' separator, then one to three digits ("2024.003"); exactly seven digits ("2024003"); or
        ''' blank. Commas inside the bracket classes are literal, so a comma also counts as a
        ''' separator.
        ''' </summary>
        Private Sub AddSharedCommonRules()

            'Add here specific rules 
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("CurrentPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[0-9]{7}$|^\s*$"))
            ValidationRules.AddRule(AddressOf MaxPeriodValidator, "MaxPeriod")
            ' From and To periods accept the CurrentPeriod forms except the seven-digit one, plus
            ' a sign followed by digits such as "-2", the single letter "C", or blank. They are
            ' registered at priority 0.
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("FromPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"), 0)
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("ToPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"), 0)
            ' Registered at priority 1. CSLA runs lower priorities first, and under its default
            ' threshold a broken priority-0 rule stops the priority-1 rules. ValidateToPeriod
            ' therefore only sees periods whose format already passed.
            ValidationRules.AddRule(AddressOf ValidateToPeriod, "ToPeriod", 1)
            ' With True the dependency runs both ways, so editing either period re-runs the rules
            ' of the other and the ordering check stays current.
            ValidationRules.AddDependantProperty("FromPeriod", "ToPeriod", True)

            ' Date text must be one or two digits, a separator, one or two digits, a separator,
            ' then two to four digits. A signed number such as "+3", the letter "T", or blank is
            ' also accepted. ToDate uses the same pattern.
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("FromDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("ToDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
            ' Length limits: JLFormat 5, BaseAmountCode 3, BalanceBy 2.
            ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, _
                New CommonRules.MaxLengthRuleArgs("JLFormat", 5))
            ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, _
                New CommonRules.MaxLengthRuleArgs("BaseAmountCode", 3))
            ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, _
               New CommonRules.MaxLengthRuleArgs("BalanceBy", 2))

            ' Schema-driven rules: each field marked Required gets StringRequired at priority 0,
            ' and each field with a RegexPattern gets RegExMatch at priority 1, so its pattern is
            ' skipped while a required field is empty.
            For Each rule As ClassField In ClassSchema(Of LD)._fieldList
                If rule.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, rule.FieldName, 0)
                If Not String.IsNullOrEmpty(rule.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                                                  New CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern), 1)
            Next

            ' Registered without a priority argument; the rule reads _convTolerance, which the
            ' ConvTolerance setter updates before raising PropertyHasChanged.
            ValidationRules.AddRule(AddressOf ConvToleranceValidator, "ConvTolerance")

        End Sub

        ''' <summary>
        ''' Adds common validation rules to <see cref="LD" />. 
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Shared rules are added before the base class's own registration runs.
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

        Protected Overrides Sub AddAuthorizationRules()
        End Sub

#End Region

#Region " Factory Methods "

        Shared Function CanChangePeriod() As Boolean
            ' Period changes through NewPeriod require the "velvatix.BO.NP" permission.
            Return Permission.isPermited("velvatix.BO.NP")
        End Function

        ''' <summary>
        ''' Creates a new object of class <see cref="LD" /> with default field values.
        ''' </summary>
        Public Shared Function BlankLD() As LD
            ' Plain construction skips the data portal and DataPortal_Create, so no rules are
            ' checked until a property changes.
            Return New LD
        End Function


        ''' <summary>
        ''' Get a new instance of a <see cref="LD" />.
        ''' </summary>
        ''' <returns>Returns an instance of a <see cref=" LD" /> with default field values.</returns>
        Public Shared Function NewLD() As LD
            ' Goes through the data portal, whose DataPortal_Create runs locally and checks all
            ' rules, so broken rules show up immediately.
            Return DataPortal.Create(Of LD)(New Criteria)
        End Function

        Public Shared Function NewBO() As LD
            Return NewLD()
        End Function

        ''' <summary>
        ''' Get the existing <see cref="LD" />.
        ''' </summary>
        ''' <returns>Returns the existing LD.</returns>
        Public Shared Function GetLD() As LD
            ' Criteria carries no data. DataPortal_Fetch chooses the row from _DTB alone.
            Return DataPortal.Fetch(Of LD)(New Criteria)

        End Function

        Public Shared Function GetBO() As LD
            Return GetLD()
        End Function

        Public Shared Sub DeleteLD(ByVal currentPeriod As String)

        End Sub

        ''' <summary>
        ''' <see cref="Save" /> the current Sat Object to the Lanletec Database table SSRFMSC
        ''' </summary>
        ''' <remarks>Calls <see cref="DataPortal_Update" /> or <see cref="DataPortal_Insert" /> based on <see cref="BusinessBase(Of T).IsNew" /> property after ensure that the <see cref="BusinessBase(Of T).IsDirty" />.</remarks>
        ''' <returns>Returns the updated <see cref="LD" />.</returns>
        Public Overrides Function Save() As LD

            ' Not dirty is checked first, so an unchanged object reports NOTDIRTY rather than
            ' INVALID. In CSLA, IsSavable also requires the object to be valid.
            If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LD")))

            ' ApplyEdit commits any open BeginEdit level, because CSLA's Save refuses an object
            ' that is still being edited.
            ApplyEdit()

            ' CSLA's Save may return a different instance from Me, so callers must continue with
            ' the returned object.
            Dim savedObject As LD = MyBase.Save()

            ' The cache calls and CD.SetGlobalParameters run only after MyBase.Save returns. An
            ' exception from the save skips all of them.
            LDInfo.InvalidateCache()
            PO.POBDInfo.InvalidateCache()
            PI.BDInfo.InvalidateCache()
            CD.SetGlobalParameters(String.Empty)

            Return savedObject

        End Function

        ''' <summary>
        ''' <see cref="Save" /> the current Sat Object to the Lanletec Database table SSRFMSC
        ''' </summary>
        ''' <remarks>Calls <see cref="DataPortal_Update" /> or <see cref="DataPortal_Insert" /> based on <see cref="BusinessBase(Of T).IsNew" /> property.</remarks>
        ''' <returns>Returns the updated <see cref="LD" />.</returns>
        Public Function SaveAllocReference() As LD

            ' In CSLA, IsSavable includes IsDirty, so an unchanged or invalid object comes back as
            ' it is, with no exception and no database call. Unlike Save, nothing is invalidated
            ' afterwards.
            If Not Me.IsSavable Then Return Me

            ApplyEdit()

            Dim savedObject As LD = MyBase.Save()

            Return savedObject

        End Function

        Public Shared Sub SetNextAllocationReference()
            ' Fetches a fresh copy and adds one through the property, so a stored "000000042" is
            ' saved as "000000043". The object returned by SaveAllocReference is discarded.
            Dim LDO As LD = LD.GetLD
            LDO.NextAllocationReference += 1
            LDO.SaveAllocReference()
        End Sub

        Public Shared Function GetNextAllocationReference() As Integer
            Try
                ' Each call performs a fresh fetch. Any exception, including non-numeric stored
                ' text, yields 0, the same result as a stored zero.
                Return Csla.DataPortal.Fetch(Of LD)(New LD.Criteria).NextAllocationReference
            Catch ex As Exception
                Return 0
            End Try

        End Function

        Public Shared Sub NewPeriod(ByVal newPeriod As String)
            ' An empty period is ignored. The permission check comes before the Try, so its
            ' SecurityException reaches the caller unwrapped.
            If String.IsNullOrEmpty(newPeriod) Then Return
            If Not CanChangePeriod() Then
                Throw New System.Security.SecurityException(SatResourceProxy.ResStr("ChangePeriodNotAllowed"))
            End If

            Try
                Dim LDO As LD = LD.GetLD()
                ' Setting the same period as the stored one leaves the object clean, so Save
                ' throws NOTDIRTY. That exception, like any other in this block, is rethrown as
                ' CannotChangePeriod with the original as the inner exception.
                LDO.CurrentPeriod = newPeriod

                LDO.Save()
            Catch ex As Exception
                Throw New System.Security.SecurityException(SatResourceProxy.ResStr("CannotChangePeriod"), ex)
            End Try

        End Sub
#End Region

#Region " Data Access Portal "


        ''' <summary>
        ''' Has no members. It only lets DataPortal calls reach the matching private
        ''' DataPortal_Create, DataPortal_Fetch and DataPortal_Delete overloads.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria

        End Class


        ''' <summary>
        ''' initialize a new object of class <see cref="LD" />
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(criteria As Criteria)

            ' RunLocal keeps creation on the client. CheckRules fills the broken-rules list so
            ' required and pattern rules report at once on a new object.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' initialize the current object of class <see cref="LD" /> with data stored in the relevant database table
        ''' </summary>
        ''' <param name="criteria">not implemented parameter</param>
        Private Sub DataPortal_Fetch(criteria As Criteria)

            Dim cm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

            Using cm
                ' Selects rows whose SUN_DB and KEY_FIELDS both equal the key and whose SUN_TB
                ' equals SUNTB. The query runs when the loop enumerates it.
                Dim qry As IQueryable(Of SSRFMSC) = (From ld In cm.DataContext.SSRFMSCs Where ld.SUN_DB = _DTB AndAlso ld.SUN_TB = SUNTB AndAlso ld.KEY_FIELDS = _DTB)

                ' Only the first matching row is read, because of Exit For. If no row matches,
                ' every field keeps its initial value.
                For Each row As SSRFMSC In qry
                    ' TrimEnd removes trailing padding from the stored text, and each slice is
                    ' trimmed again, so the fields hold no padding spaces.
                    _data = row.SUN_DATA.TrimEnd
                    _currentPeriod.Text = ClassSchema(Of LD).GetSubData("_currentPeriod", _data).Trim()
                    _maxPeriod = ClassSchema(Of LD).GetSubData("_maxPeriod", _data).Trim()
                    _fromPeriod = ClassSchema(Of LD).GetSubData("_fromPeriod", _data).Trim()
                    _toPeriod = ClassSchema(Of LD).GetSubData("_toPeriod", _data).Trim()
                    _fromDate = ClassSchema(Of LD).GetSubData("_fromDate", _data).Trim()
                    _toDate = ClassSchema(Of LD).GetSubData("_toDate", _data).Trim()
                    _forceJL = ClassSchema(Of LD).GetSubData("_forceJL", _data).Trim()
                    _jLFormat = ClassSchema(Of LD).GetSubData("_jLFormat", _data).Trim()
                    _forceJS = ClassSchema(Of LD).GetSubData("_forceJS", _data).Trim()
                    _nextAllocationReference = ClassSchema(Of LD).GetSubData("_nextAllocationReference", _data).Trim()
                    _baseAmountCode = ClassSchema(Of LD).GetSubData("_baseAmountCode", _data).Trim()
                    _convTolerance.Text = ClassSchema(Of LD).GetSubData("_convTolerance", _data).Trim()
                    ' Tolerance is stored in thousandths of a percent: the text "02500" parses to
                    ' 2500 and becomes 2.5 here.
                    _convTolerance.Float = _convTolerance.Float / 1000
                    _consolidateRate.Text = ClassSchema(Of LD).GetSubData("_consolidateRate", _data).Trim()
                    _roughMode = ClassSchema(Of LD).GetSubData("_roughMode", _data).Trim()
                    _balanceBy = ClassSchema(Of LD).GetSubData("_balanceBy", _data).Trim()
                    _balanceByTCode = ClassSchema(Of LD).GetSubData("_balanceByTCode", _data).Trim()
                    _otherAmountBalancing = ClassSchema(Of LD).GetSubData("_otherAmountBalancing", _data).Trim()
                    _discountND = ClassSchema(Of LD).GetSubData("_discountND", _data).Trim()
                    _sequenceND = ClassSchema(Of LD).GetSubData("_sequenceND", _data).Trim()
                    _dayBookND = ClassSchema(Of LD).GetSubData("_dayBookND", _data).Trim()
                    _taxND = ClassSchema(Of LD).GetSubData("_taxND", _data).Trim()
                    _paymentTermND = ClassSchema(Of LD).GetSubData("_paymentTermND", _data).Trim()
                    _ratioCode = ClassSchema(Of LD).GetSubData("_ratioCode", _data).Trim()
                    _excludeFinalValue = ClassSchema(Of LD).GetSubData("_excludeFinalValue", _data).Trim()
                    _cdSequence = ClassSchema(Of LD).GetSubData("_cdSequence", _data).Trim()
                    _diSequence = ClassSchema(Of LD).GetSubData("_diSequence", _data).Trim()
                    _gpSequence = ClassSchema(Of LD).GetSubData("_gpSequence", _data).Trim()
                    _gdSequence = ClassSchema(Of LD).GetSubData("_gdSequence", _data).Trim()
                    _clientND = ClassSchema(Of LD).GetSubData("_clientND", _data).Trim()
                    _extendDepnPeriodForRemaingOfTheFirstPeriod = ClassSchema(Of LD).GetSubData("_extendDepnPeriodForRemaingOfTheFirstPeriod", _data).Trim()
                    _useSystemDateAsAllocPeriod = ClassSchema(Of LD).GetSubData("_useSystemDateAsAllocPeriod", _data).Trim()

                    Exit For
                Next
            End Using
        End Sub

        ''' <summary>
        ''' perform the INSERT SQL command with the actual data to store the object in the relevant database table
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            ' Each insert opens its own connection, which the Using block closes even when the
            ' command fails.
            Using CN As New SqlClient.SqlConnection(Database.LanletecConnection)
                CN.Open()
                ExecuteInsert(CN)
            End Using

        End Sub

        Private Sub ExecuteInsert(cn As SqlClient.SqlConnection)

            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

                cm.CommandType = CommandType.StoredProcedure

                ' The same procedure is used by ExecuteUpdate, so inserts and updates send
                ' identical parameters.
                cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                AddInsertParameters(cm)

                cm.ExecuteNonQuery()

            End Using

        End Sub


        ''' <summary>
        ''' prepare variables input parameters for the UPDATE and INSERT SQL commands
        ''' </summary>
        ''' <param name="cm">SqlCommand to be used to store the object into the Lanletec Database Table SSRFMSC</param>
        Private Sub AddInsertParameters(cm As SqlClient.SqlCommand)

            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@SUN_TB", SUNTB)
            cm.Parameters.AddWithValue("@LOOKUP", String.Empty)
            ' @UPDATED is set to today's date on every save. @LOOKUP is always an empty string.
            cm.Parameters.AddWithValue("@UPDATED", New SmartDate(Today).DBValue)
            cm.Parameters.AddWithValue("@KEY_FIELDS", _DTB)

            ' The period text is left-padded with spaces to eight characters before packing.
            ClassSchema(Of LD).SetSubData("_currentPeriod", _currentPeriod.Text.PadLeft(8, " "c), _data)
            ClassSchema(Of LD).SetSubData("_maxPeriod", _maxPeriod, _data)
            ClassSchema(Of LD).SetSubData("_fromPeriod", _fromPeriod, _data)
            ClassSchema(Of LD).SetSubData("_toPeriod", _toPeriod, _data)
            ClassSchema(Of LD).SetSubData("_fromDate", _fromDate, _data)
            ClassSchema(Of LD).SetSubData("_toDate", _toDate, _data)
            ClassSchema(Of LD).SetSubData("_forceJL", _forceJL, _data)
            ClassSchema(Of LD).SetSubData("_jLFormat", _jLFormat, _data)
            ClassSchema(Of LD).SetSubData("_forceJS", _forceJS, _data)
            ClassSchema(Of LD).SetSubData("_nextAllocationReference", _nextAllocationReference, _data)
            ClassSchema(Of LD).SetSubData("_baseAmountCode", _baseAmountCode, _data)
            ' Reverses the division in Fetch: 2.5 becomes 2500 and is written as "02500". Zero
            ' uses the third format section and becomes five spaces. A negative value falls into
            ' the second section and is written without its sign.
            ClassSchema(Of LD).SetSubData("_convTolerance", String.Format("{0:00000;00000;     }", _convTolerance.Float * 1000), _data)
            ' The rate is scaled to an integer of ten digits and split five plus five around a
            ' dot, so 1.5 becomes "0000150000" and is packed as "00001.50000".
            Dim strConsolidateRate As String = String.Format("{0:0000000000}", _consolidateRate.Float * 100000)
            ClassSchema(Of LD).SetSubData("_consolidateRate", strConsolidateRate.Substring(0, 5) & "." & strConsolidateRate.Substring(5, 5), _data)
            ClassSchema(Of LD).SetSubData("_balanceBy", _balanceBy, _data)
            ClassSchema(Of LD).SetSubData("_balanceByTCode", _balanceByTCode, _data)
            ClassSchema(Of LD).SetSubData("_otherAmountBalancing", _otherAmountBalancing, _data)
            ClassSchema(Of LD).SetSubData("_sequenceND", _sequenceND, _data)
            ClassSchema(Of LD).SetSubData("_dayBookND", _dayBookND, _data)
            ClassSchema(Of LD).SetSubData("_roughMode", _roughMode, _data)
            ClassSchema(Of LD).SetSubData("_taxND", _taxND, _data)
            ClassSchema(Of LD).SetSubData("_paymentTermND", _paymentTermND, _data)
            ClassSchema(Of LD).SetSubData("_discountND", _discountND, _data)
            ClassSchema(Of LD).SetSubData("_ratioCode", _ratioCode, _data)
            ClassSchema(Of LD).SetSubData("_excludeFinalValue", _excludeFinalValue, _data)
            ClassSchema(Of LD).SetSubData("_cdSequence", _cdSequence, _data)
            ClassSchema(Of LD).SetSubData("_diSequence", _diSequence, _data)
            ClassSchema(Of LD).SetSubData("_gpSequence", _gpSequence, _data)
            ClassSchema(Of LD).SetSubData("_gdSequence", _gdSequence, _data)
            ClassSchema(Of LD).SetSubData("_clientND", _clientND, _data)
            ClassSchema(Of LD).SetSubData("_extendDepnPeriodForRemaingOfTheFirstPeriod", _extendDepnPeriodForRemaingOfTheFirstPeriod, _data)
            ClassSchema(Of LD).SetSubData("_useSystemDateAsAllocPeriod", _useSystemDateAsAllocPeriod, _data)
            ' Every field is written back into _data before it is passed, so SUN_DATA carries the
            ' full record on each save.
            cm.Parameters.AddWithValue("@SUN_DATA", _data)
        End Sub


        ''' <summary>
        ''' perform the INSERT or UPDATE SQL command with the actual data to store the object in the relevant database table
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()

            Using CN As New SqlClient.SqlConnection(Database.LanletecConnection)
                CN.Open()
                ' The connection is opened even when the object is clean, but the procedure runs
                ' only for dirty objects.
                If Me.IsDirty Then ExecuteUpdate(CN)
            End Using

        End Sub

        Private Sub ExecuteUpdate(cn As SqlClient.SqlConnection)

            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

                cm.CommandType = CommandType.StoredProcedure

                cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                AddInsertParameters(cm)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()

        End Sub

        Private Sub DataPortal_Delete(criteria As Criteria)

        End Sub

        Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)

        End Sub

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                ' Runs only when the data portal is executing in the Server location. Save in this
                ' class also invalidates LDInfo after returning.
                LDInfo.InvalidateCache()
            End If

        End Sub

        Public Shared Function Exists() As Boolean
            ' The command is constructed on the caller's side, so the code is read there before
            ' the command is sent through the data portal.
            Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
            Return cmd.Exists
        End Function

        <Serializable> _
        Private Class ExistsCommand
            Inherits CommandBase

            Public Sub New()
                ' The key comes from CurrentBECode, not from any LD instance, so Exists checks the
                ' row of the caller's current context.
                _DTB = Helper.Context.velvatixContext.CurrentBECode()
            End Sub

            Private mExists As Boolean
            Private _DTB As String = String.Empty

            Protected Overrides Sub DataPortal_Execute()

                Using cm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

                    With cm.DataContext

                        Dim hasRows = From ld In .SSRFMSCs Where ld.SUN_DB = _DTB AndAlso ld.SUN_TB = SUNTB AndAlso ld.KEY_FIELDS = _DTB

                        ' Count executes as a query on the data context. The result is True when
                        ' at least one row matches the same three filters as DataPortal_Fetch.
                        mExists = (hasRows.Count > 0)

                    End With

                End Using

            End Sub

            Public CurrentPeriod As String


            Public ReadOnly Property Exists As Boolean
                Get
                    Return mExists
                End Get
            End Property

        End Class

#End Region

#Region "IGenPartObject Implementation"

        Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
            ' Returns this same instance; newId is not used.
            Return Me
        End Function

        Public Function GetBO(id As String) As Object Implements IGenPartObject.GetBO
            ' The id argument is ignored. The one record selected by its key is always fetched.
            Return GetLD()
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' The only command offered is "Amend".
            Dim result(0) As String
            result(0) = "Amend"
            Return result
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            ' The full runtime type name, including its namespace.
            Return Me.GetType.ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return "LD"
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' No query list is provided, so callers receive Nothing.
            Return Nothing

        End Function

#End Region
    End Class

End Namespace
#End If
