' Represents one ledger transaction line as a CSLA business object, holding an account, period,
' date, amount, debit/credit flag, journal type, reference, description and ten analysis fields.
' Each setter turns Nothing into an empty string and calls PropertyHasChanged only when the value
' differs, which in CSLA marks the object dirty and reruns that property's rules. AddBusinessRules
' wires required and lookup checks, plus one shared analysis validator per analysis field. NeedT
' combines account and journal-type settings to decide whether an analysis category must be
' filled. CloneOffsetTrans builds the balancing counterpart line from an existing one.
Imports velvatix.Helper

Namespace LA
<Serializable()> _
Public Class SimpleLedgerTrans
    Inherits Csla.BusinessBase(Of SimpleLedgerTrans)

    ''' <summary>
    ''' Line number used as the object's identity by GetIdValue. It is public so CloneOffsetTrans
    ''' can negate it on the copy.
    ''' </summary>
    Public _jrnalLine As Integer
    Private _accntCode As String
    Private _period As SmartPeriod
    Private _transDate As SmartDate
    ''' <summary>
    ''' Public so CloneOffsetTrans can write the copy's Float value directly; the Amount property
    ''' exposes only its Text form.
    ''' </summary>
    Public _amount As SmartFloat
    ''' <summary>
    ''' _dc is checked by a regex rule that allows only "D" or "C". CloneOffsetTrans flips it.
    ''' </summary>
    Private _dc, _jrnalType, _treference, _descriptn As String
    Private _analT0, _analT1, _analT2, _analT3, _analT4, _analT5, _analT6, _analT7, _analT8, _analT9 As String

    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            ' Only the incoming value is trimmed and upper-cased for the comparison, so setting
            ' "ab " when "AB" is stored raises no change. When a change is detected, the value is
            ' stored exactly as passed.
            If Not _accntCode.ToUpper = Value.Trim.ToUpper Then
                _accntCode = Value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property
    Public ReadOnly Property AccntCodeInfo() As CAInfo
        Get
            ' Looks the account up in CAInfoList on every access rather than caching it, so it
            ' always reflects the current _accntCode.
            Return CAInfoList.GetCAInfo(_accntCode)
        End Get
    End Property
    Public Property Period() As String
        Get
            ' Exposed as text in the "yyyy-ppp" form; the setter parses text back into a
            ' SmartPeriod through StringToPeriod.
            Return _period.ToString("yyyy-ppp")
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            ' Change detection relies on SmartPeriod.Equals accepting a string argument.
            If Not _period.Equals(Value) Then
                _period = SmartPeriod.StringToPeriod(Value)
                PropertyHasChanged("Period")
            End If
        End Set
    End Property
    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _transDate.Equals(Value) Then
                ' The date is kept as a SmartDate and updated through its Text property, so
                ' parsing of the entered string is left to SmartDate.
                _transDate.Text = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    Public Property Amount() As String
        Get
            Return _amount.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                ' The amount is set from text; CloneOffsetTrans later reads and writes the numeric
                ' Float side of the same SmartFloat.
                _amount.Text = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property
    Public Property D_C() As String
        Get
            Return _dc
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            ' The comparison uses the raw value but the stored value is upper-cased and trimmed.
            ' For example, with "D" stored, setting "d" counts as a change and stores "D" again,
            ' still raising PropertyHasChanged.
            If Not _dc.Equals(Nz(Value, String.Empty)) Then
                _dc = Value.ToUpper.Trim
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property
    Public Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            ' The comparison uses the trimmed value but stores it untrimmed. The analysis fields
            ' depend on this property, so a change re-runs their rules.
            If Not _jrnalType.Equals(Value.Trim) Then
                _jrnalType = Value
                PropertyHasChanged("JrnalType")
            End If
        End Set
    End Property
    Public Function JrnalTypeInfo() As JDInfo
        ' Journal-type settings are looked up on each call; NeedT falls back to them when the
        ' account does not decide.
        Return JDInfoList.GetJDInfo(_jrnalType)
    End Function

    Public Property Treference() As String
        Get
            Return _treference
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            ' The reference can only be changed while the object is new. On a fetched object the
            ' assignment is silently ignored and no change is raised.
            If Not _treference.Equals(Value) AndAlso IsNew Then
                _treference = Value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT0.Equals(Value) Then
                _analT0 = Value
                PropertyHasChanged("AnalT0")
            End If
        End Set
    End Property
    Public Property AnalT1() As String
        Get
            Return _analT1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT1.Equals(Value) Then
                _analT1 = Value
                PropertyHasChanged("AnalT1")
            End If
        End Set
    End Property
    Public Property AnalT2() As String
        Get
            Return _analT2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT2.Equals(Value) Then
                _analT2 = Value
                PropertyHasChanged("AnalT2")
            End If
        End Set
    End Property
    Public Property AnalT3() As String
        Get
            Return _analT3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT3.Equals(Value) Then
                _analT3 = Value
                PropertyHasChanged("AnalT3")
            End If
        End Set
    End Property
    Public Property AnalT4() As String
        Get
            Return _analT4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT4.Equals(Value) Then
                _analT4 = Value
                PropertyHasChanged("AnalT4")
            End If
        End Set
    End Property
    Public Property AnalT5() As String
        Get
            Return _analT5
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT5.Equals(Value) Then
                _analT5 = Value
                PropertyHasChanged("AnalT5")
            End If
        End Set
    End Property
    Public Property AnalT6() As String
        Get
            Return _analT6
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT6.Equals(Value) Then
                _analT6 = Value
                PropertyHasChanged("AnalT6")
            End If
        End Set
    End Property
    Public Property AnalT7() As String
        Get
            Return _analT7
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT7.Equals(Value) Then
                _analT7 = Value
                PropertyHasChanged("AnalT7")
            End If
        End Set
    End Property
    Public Property AnalT8() As String
        Get
            Return _analT8
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT8.Equals(Value) Then
                _analT8 = Value
                PropertyHasChanged("AnalT8")
            End If
        End Set
    End Property
    Public Property AnalT9() As String
        Get
            Return _analT9
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT9.Equals(Value) Then
                _analT9 = Value
                PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for object identity, so two lines with the same _jrnalLine are treated
    ''' as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _jrnalLine
    End Function
    ''' <summary>
    ''' Returns False for any category not known to NDInfoList. For a known category, the account's
    ''' setting wins: 1 means required and 0 means not required. Any other value defers to the
    ''' journal type; for example, an account returning 2 for "T3" leaves the decision to
    ''' JrnalTypeInfo.NeedT("T3").
    ''' </summary>
    Public Function NeedT(ByVal TCategory As String) As Boolean
        If NDInfoList.ContainsCode(TCategory) Then
            Select Case AccntCodeInfo.NeedT(TCategory)
                Case 1 : Return True
                Case 0 : Return False
                Case Else : Return JrnalTypeInfo.NeedT(TCategory)
            End Select
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shared rule method for all ten analysis fields; e carries both the property name and the
    ''' analysis category. Returning True means the rule passes.
    ''' </summary>
    Private Shared Function TValidator(Of T As {SimpleLedgerTrans}, R As {AnalRuleArg})(ByVal Target As T, ByVal e As R) As Boolean
        Dim category As String = e.AnalysisCategory
        ' A category that is not needed for this account and journal type passes whatever the
        ' field holds, including an empty string.
        If Not Target.NeedT(category) Then
            Return True
        Else
            Dim analValue As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            ' Categories marked as non-validated pass without any lookup. Otherwise the decision
            ' is delegated to CATMInfoList.ContainsLiveCode with the whole object and the rule
            ' argument.
            If NDInfoList.NonValidated(category) Then
                Return True
            Else
                Return CATMInfoList.ContainsLiveCode(Target, e)
            End If
        End If

    End Function
    ''' <summary>
    ''' Registers the per-property checks. Required-string rules run alongside the lookup rules, so
    ''' an empty account code or journal type can fail both.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "JrnalType")
        ValidationRules.AddRule(AddressOf JDInfoList.ContainsCode, "JrnalType")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "AccntCode")
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "AccntCode")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "TransDate")
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Period")
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Amount")
        ' D_C must be exactly one upper-case "D" or "C"; an empty value fails this rule.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("D_C", "^[DC]$"))
        ' Each analysis field is paired with its category code, "AnalT0" with "T0" through
        ' "AnalT9" with "T9", so TValidator can read the category from its rule argument.
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT0", "T0"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT1", "T1"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT2", "T2"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT3", "T3"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT4", "T4"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT5", "T5"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT6", "T6"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT7", "T7"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT8", "T8"))
        ValidationRules.AddRule(Of SimpleLedgerTrans, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT9", "T9"))
        ' The need for analysis values depends on the account and journal type. Changing AccntCode
        ' or JrnalType therefore rechecks all ten analysis fields, so a field that becomes
        ' required or optional updates its broken-rule state.
        ValidationRules.AddDependantProperty("AccntCode", "AnalT0")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT1")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT2")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT3")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT4")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT5")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT6")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT7")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT8")
        ValidationRules.AddDependantProperty("AccntCode", "AnalT9")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT0")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT1")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT2")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT3")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT4")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT5")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT6")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT7")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT8")
        ValidationRules.AddDependantProperty("JrnalType", "AnalT9")

        MyBase.AddBusinessRules()
    End Sub
    Public Function CloneOffsetTrans(ByVal pAccntCode As String) As SimpleLedgerTrans
        Dim res As SimpleLedgerTrans = Clone()
        res._jrnalLine = _jrnalLine * -1
        res._accntCode = pAccntCode
        res._amount.Float = -1 * _amount.Float
        ' Only "D" maps to "C"; "C" or any other value, including empty, becomes "D".
        res._dc = If(Me.D_C = "D", "C", "D")
        Return res
    End Function
End Class
End Namespace
