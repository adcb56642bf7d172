' Defines a CSLA editable business object keyed by a code and a line number, whose other fields
' are packed into one text column of a shared reference table. Factory methods go through the data
' portal. Creation first checks with ExistsCommand that the key is free. Fetch and delete pick the
' row by database code, table name "PTI" and a key string built by Criteria.MyKeys, and insert and
' update share one stored-procedure call. Every setter follows one pattern that marks the object
' dirty and reruns validation only when the value really changes, and each Save drops the
' PTIInfoList cache.
Imports Csla
Imports System.Data.Linq
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports System.Security
Imports QDBO.DataLayer
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.spcExtensions

Namespace RE
    <Serializable()> Public Partial Class PTI
        Inherits BusinessBase(Of PTI)
        Implements IGenPartObject, IComparable
        ''' <summary>
        ''' Database code used as the VELVATIX_DB filter in fetch and delete and as the first
        ''' argument of the insert/update call. ExistsCommand fills its own copy from the current
        ''' context instead of reading this field.
        ''' </summary>
        Private _DTB As String
        ''' <summary>
        ''' Table name passed to the insert/update call. The fetch, delete and exists queries use
        ''' the literal "PTI", so the literal and this constant must stay the same or saved rows
        ''' cannot be found again.
        ''' </summary>
        Public Const bfz As String = "PTI"
        ''' <summary>
        ''' Packed text of all non-key fields. Fetch keeps the stored text here, and Insert writes
        ''' each field back into it with SetSubData before sending it.
        ''' </summary>
        Private _data As String
        ''' <summary>
        ''' First key part. Together with _lineNo it forms the identity "code:lineNo". Only
        ''' DataPortal_Create, DataPortal_Fetch and ClonePTI assign it, because the property is
        ''' read-only.
        ''' </summary>
        Private _code As String
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property
        Private _lineNo As String
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property LineNo() As String
            Get
                Return _lineNo
            End Get
        End Property
        ''' <summary>
        ''' Held as a SmartFloat so the string property can take text, while the getter and
        ''' PercentValidator work from its numeric Float value.
        ''' </summary>
        Private _percentage As SmartFloat
        Public Property Percentage() As String
            Get
                Return _percentage.Float
            End Get
            Set(ByVal Value As String)
                ' Every setter below follows this pattern. CanWriteProperty(True) runs first, and
                ' a null input is compared as an empty string. Only when the value differs is it
                ' stored and PropertyHasChanged called, which in CSLA marks the object dirty,
                ' reruns that property's rules and raises PropertyChanged. Setting an equal value
                ' does nothing.
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _percentage.Equals(newArg) Then
                    _percentage.Text = Value
                    PropertyHasChanged("Percentage")
                End If
            End Set
        End Property
        ''' <summary>
        ''' SmartDate keeps the date together with its text form. The property reads and writes
        ''' Text, and Insert stores DBValue.
        ''' </summary>
        Private _fixedDueDate As SmartDate
        Public Property FixedDueDate() As String
            Get
                Return _fixedDueDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _fixedDueDate.Equals(newArg) Then
                    _fixedDueDate.Text = Value
                    PropertyHasChanged("FixedDueDate")
                End If
            End Set
        End Property
        Private _timeUnit As String
        Public Property TimeUnit() As String
            Get
                Return _timeUnit
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _timeUnit.Equals(newArg) Then
                    _timeUnit = Value
                    PropertyHasChanged("TimeUnit")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Stored as plain text. QuantityValidator allows only empty or whitespace-only text, or
        ''' one to three digits.
        ''' </summary>
        Private _quantity As String
        Public Property Quantity() As String
            Get
                Return _quantity
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _quantity.Equals(newArg) Then
                    _quantity = Value
                    PropertyHasChanged("Quantity")
                End If
            End Set
        End Property
        Private _periodOffset As String
        Public Property PeriodOffset() As String
            Get
                Return _periodOffset
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _periodOffset.Equals(newArg) Then
                    _periodOffset = Value
                    PropertyHasChanged("PeriodOffset")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Flag kept as text. The getter reads "Y", in any case, as True and anything else as
        ''' False. The setter writes "Y" or an empty string, which is what Insert stores.
        ''' </summary>
        Private _monthOfDueDate As String
        Public Property MonthOfDueDate() As Boolean
            Get
                Return _monthOfDueDate.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal Value As Boolean)
                CanWriteProperty(True)
                ' Compares against the current Boolean reading. Setting True on a stored "y"
                ' therefore changes nothing and leaves "y" in place, while setting False turns it
                ' into an empty string.
                If Not MonthOfDueDate.Equals(Value) Then
                    If Value Then
                        _monthOfDueDate = "Y"
                    Else
                        _monthOfDueDate = String.Empty
                    End If
                    PropertyHasChanged("MonthOfDueDate")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Uses the same "Y"/empty text flag scheme as _monthOfDueDate.
        ''' </summary>
        Private _roundToMonthEnd As String
        Public Property RoundToMonthEnd() As Boolean
            Get
                Return _roundToMonthEnd.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal Value As Boolean)
                CanWriteProperty(True)
                If Not RoundToMonthEnd.Equals(Value) Then
                    If Value Then
                        _roundToMonthEnd = "Y"
                    Else
                        _roundToMonthEnd = String.Empty
                    End If
                    PropertyHasChanged("RoundToMonthEnd")
                End If
            End Set
        End Property
        ''' <summary>
        ''' One of four integer day fields. Each is checked by RoundingDateValidator, which finds
        ''' the field through the property name given when the rule was added.
        ''' </summary>
        Private _roundingDate1 As SmartInt32
        Public Property RoundingDate1() As String
            Get
                Return _roundingDate1.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDate1.Equals(newArg) Then
                    _roundingDate1.Text = Value
                    PropertyHasChanged("RoundingDate1")
                End If
            End Set
        End Property
        Private _roundingDate2 As SmartInt32
        Public Property RoundingDate2() As String
            Get
                Return _roundingDate2.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDate2.Equals(newArg) Then
                    _roundingDate2.Text = Value
                    PropertyHasChanged("RoundingDate2")
                End If
            End Set
        End Property
        Private _roundingDate3 As SmartInt32
        Public Property RoundingDate3() As String
            Get
                Return _roundingDate3.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDate3.Equals(newArg) Then
                    _roundingDate3.Text = Value
                    PropertyHasChanged("RoundingDate3")
                End If
            End Set
        End Property
        Private _roundingDate4 As SmartInt32
        Public Property RoundingDate4() As String
            Get
                Return _roundingDate4.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDate4.Equals(newArg) Then
                    _roundingDate4.Text = Value
                    PropertyHasChanged("RoundingDate4")
                End If
            End Set
        End Property
        ''' <summary>
        ''' First of seven plain-text day fields. None has a fixed rule of its own, only the rules
        ''' generated from the class schema in AddBusinessRules.
        ''' </summary>
        Private _roundingDay1 As String
        Public Property RoundingDay1() As String
            Get
                Return _roundingDay1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay1.Equals(newArg) Then
                    _roundingDay1 = Value
                    PropertyHasChanged("RoundingDay1")
                End If
            End Set
        End Property
        Private _roundingDay2 As String
        Public Property RoundingDay2() As String
            Get
                Return _roundingDay2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay2.Equals(newArg) Then
                    _roundingDay2 = Value
                    PropertyHasChanged("RoundingDay2")
                End If
            End Set
        End Property
        Private _roundingDay3 As String
        Public Property RoundingDay3() As String
            Get
                Return _roundingDay3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay3.Equals(newArg) Then
                    _roundingDay3 = Value
                    PropertyHasChanged("RoundingDay3")
                End If
            End Set
        End Property
        Private _roundingDay4 As String
        Public Property RoundingDay4() As String
            Get
                Return _roundingDay4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay4.Equals(newArg) Then
                    _roundingDay4 = Value
                    PropertyHasChanged("RoundingDay4")
                End If
            End Set
        End Property
        Private _roundingDay5 As String
        Public Property RoundingDay5() As String
            Get
                Return _roundingDay5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay5.Equals(newArg) Then
                    _roundingDay5 = Value
                    PropertyHasChanged("RoundingDay5")
                End If
            End Set
        End Property
        Private _roundingDay6 As String
        Public Property RoundingDay6() As String
            Get
                Return _roundingDay6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay6.Equals(newArg) Then
                    _roundingDay6 = Value
                    PropertyHasChanged("RoundingDay6")
                End If
            End Set
        End Property
        Private _roundingDay7 As String
        Public Property RoundingDay7() As String
            Get
                Return _roundingDay7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _roundingDay7.Equals(newArg) Then
                    _roundingDay7 = Value
                    PropertyHasChanged("RoundingDay7")
                End If
            End Set
        End Property
        ''' <summary>
        ''' _analR0 through _analR9 carry only schema-generated rules. Those whose name is found by
        ''' CATMAPInfoList.ContainsCode also get the LKUInfoList.ContainsLiveCode check.
        ''' </summary>
        Private _analR0 As String
        Public Property AnalR0() As String
            Get
                Return _analR0
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR0.Equals(newArg) Then
                    _analR0 = Value
                    PropertyHasChanged("AnalR0")
                End If
            End Set
        End Property
        Private _analR1 As String
        Public Property AnalR1() As String
            Get
                Return _analR1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR1.Equals(newArg) Then
                    _analR1 = Value
                    PropertyHasChanged("AnalR1")
                End If
            End Set
        End Property
        Private _analR2 As String
        Public Property AnalR2() As String
            Get
                Return _analR2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR2.Equals(newArg) Then
                    _analR2 = Value
                    PropertyHasChanged("AnalR2")
                End If
            End Set
        End Property
        Private _analR3 As String
        Public Property AnalR3() As String
            Get
                Return _analR3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR3.Equals(newArg) Then
                    _analR3 = Value
                    PropertyHasChanged("AnalR3")
                End If
            End Set
        End Property
        Private _analR4 As String
        Public Property AnalR4() As String
            Get
                Return _analR4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR4.Equals(newArg) Then
                    _analR4 = Value
                    PropertyHasChanged("AnalR4")
                End If
            End Set
        End Property
        Private _analR5 As String
        Public Property AnalR5() As String
            Get
                Return _analR5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR5.Equals(newArg) Then
                    _analR5 = Value
                    PropertyHasChanged("AnalR5")
                End If
            End Set
        End Property
        Private _analR6 As String
        Public Property AnalR6() As String
            Get
                Return _analR6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR6.Equals(newArg) Then
                    _analR6 = Value
                    PropertyHasChanged("AnalR6")
                End If
            End Set
        End Property
        Private _analR7 As String
        Public Property AnalR7() As String
            Get
                Return _analR7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR7.Equals(newArg) Then
                    _analR7 = Value
                    PropertyHasChanged("AnalR7")
                End If
            End Set
        End Property
        Private _analR8 As String
        Public Property AnalR8() As String
            Get
                Return _analR8
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR8.Equals(newArg) Then
                    _analR8 = Value
                    PropertyHasChanged("AnalR8")
                End If
            End Set
        End Property
        Private _analR9 As String
        Public Property AnalR9() As String
            Get
                Return _analR9
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                Dim newArg As String = Value
                If newArg Is Nothing Then newArg = String.Empty
                If Not _analR9.Equals(newArg) Then
                    _analR9 = Value
                    PropertyHasChanged("AnalR9")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Id handed to CSLA for this object: both key parts trimmed and joined with a colon. For
        ''' example, code "AB " and line "01" give "AB:01". NewBO, GetBO and CloneBO parse this same
        ''' format.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _code.Trim, _lineNo.Trim)
        End Function
        ''' <summary>
        ''' Accepts anything whose ToString gives "code:lineNo". The code decides the order, and the
        ''' line number only breaks ties. Both comparisons use String.CompareTo, which is
        ''' culture-sensitive.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim s As String = IDObject.ToString
            ' The pattern matches the run before the first colon and each run after a colon, so
            ' "AB:01" yields "AB" and "01", and text after a second colon is ignored. Input
            ' without any colon yields a single match, so names(1) throws.
            Dim names As MatchCollection = Regex.Matches(s, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pCode As String = names(0).Value.Trim
            Dim pLineNo As String = names(1).Value.Trim
            If _code.CompareTo(pCode) <> 0 Then
                Return _code.CompareTo(pCode)
            Else
                Return _lineNo.CompareTo(pLineNo)
            End If
        End Function
        Private Shared Function PercentValidator(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            ' Reads the field rather than the property, so the check sees the numeric value. For
            ' example, 0 and 100 pass, while -1 or 100.5 fail and set the localized message as the
            ' broken-rule text.
            Dim percent As Decimal = CType(target, PTI)._percentage.Float
            Dim valid As Boolean = percent >= 0 And percent <= 100
            If Not valid Then
                e.Description = SatResourceProxy.ResStr("Please enter a valid installment percent")
                Return False
            End If
            Return True
        End Function
        Private Shared Function QuantityValidator(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim sQuantity As String = CType(target, PTI)._quantity
            ' Passes "12", "007" and empty text; fails "1000", "-1" and "1.5".
            Dim valid As Boolean = sQuantity.MatchesRegExp("^[0-9]{1,3}$|^\s*$", True) ' 000 kann akzeptiert werden
            If Not valid Then
                e.Description = SatResourceProxy.ResStr("Please enter a valid timer number")
                Return False
            End If
            Return True
        End Function
        Private Shared Function RoundingDateValidator(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            ' One function serves RoundingDate1 through RoundingDate4. CallByName reads whichever
            ' property the rule args name, so the value checked is the one that triggered the
            ' rule.
            Dim sPropertyValue As String = CallByName(target, e.PropertyName, CallType.Get).ToString
            ' Empty text counts as "not set" and is valid.
            If String.IsNullOrEmpty(sPropertyValue) Then Return True
            ' Non-numeric text such as "abc" makes CInt throw instead of producing a broken rule.
            ' For numeric text, "15" passes and "0" or "32" fail.
            Dim RoundingDate As Integer = CInt(sPropertyValue)
            ' The check itself accepts 1 through 31.
            Dim valid As Boolean = RoundingDate >= 1 And RoundingDate <= 31
            If Not valid Then
                e.Description = SatResourceProxy.ResStr("Please enter a valid day of month (1..31)")
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Fixed rules bound to named properties, added without a priority so they sit at CSLA's
        ''' default. Code is checked by PTDInfoList.ContainsCode whenever rules run for it.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            With ValidationRules
                .AddRule(AddressOf PTDInfoList.ContainsCode, "Code")
                .AddRule(AddressOf PercentValidator, "Percentage")
                .AddRule(AddressOf QuantityValidator, "Quantity")
                .AddRule(AddressOf RoundingDateValidator, "RoundingDate1")
                .AddRule(AddressOf RoundingDateValidator, "RoundingDate2")
                .AddRule(AddressOf RoundingDateValidator, "RoundingDate3")
                .AddRule(AddressOf RoundingDateValidator, "RoundingDate4")
            End With
        End Sub
        ''' <summary>
        ''' Adds the fixed rules, then up to three rules per schema field. Required fields get
        ''' StringRequired at priority 0, fields with a pattern get RegExMatch at priority 1, and
        ''' fields found by CATMAPInfoList get LKUInfoList.ContainsLiveCode at priority 2. CSLA runs
        ''' a field's rules in priority order, and the base class adds its rules last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            With ValidationRules
                For Each item As ClassField In ClassSchema(Of PTI)._fieldList
                    If item.Required Then
                        .AddRule(AddressOf Validation.CommonRules.StringRequired, item.FieldName, 0)
                    End If
                    If Not String.IsNullOrEmpty(item.RegexPattern) Then
                        .AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), 1)
                    End If
                    If CATMAPInfoList.ContainsCode(item.FieldName, Nothing) Then
                        .AddRule(AddressOf LKUInfoList.ContainsLiveCode, item.FieldName, 2)
                    End If
                Next
            End With
            MyBase.AddBusinessRules()
        End Sub
        ''' <summary>
        ''' Uses the constructor directly instead of the data portal, so DataPortal_Create does not
        ''' run. Keys are not assigned and no rules are checked.
        ''' </summary>
        Public Shared Function BlankPTI() As PTI
            Return New PTI()
        End Function
        ''' <summary>
        ''' Asks the database through ExistsCommand whether the key exists, and refuses an existing
        ''' key with a SecurityException carrying the NOACCESS text. Otherwise DataPortal.Create
        ''' runs DataPortal_Create with the key pair.
        ''' </summary>
        Public Shared Function NewPTI(ByVal pCode As String, ByVal pLineNo As String) As PTI
            If KeyDuplicated(pCode, pLineNo) Then
                Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PTI")))
            End If
            Return DataPortal.Create(Of PTI)(New Criteria(pCode, pLineNo))
        End Function
        Public Shared Function NewBO(ByVal ID As String) As PTI
            ' ID must be "code:lineNo", parsed as in CompareTo. "AB:01" creates code "AB" and line
            ' "01", and an ID with no colon throws on names(1).
            Dim names As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pCode As String = names(0).Value.Trim
            Dim pLineNo As String = names(1).Value.Trim
            Return NewPTI(pCode, pLineNo)
        End Function
        Public Shared Function GetPTI(ByVal pCode As String, ByVal pLineNo As String) As PTI
            ' Loads through DataPortal_Fetch. When no row matches, the fetch loop assigns no field
            ' at all.
            Return DataPortal.Fetch(Of PTI)(New Criteria(pCode, pLineNo))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As PTI
            ' Parses "code:lineNo" the same way as NewBO, then delegates to GetPTI.
            Dim names As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pCode As String = names(0).Value.Trim
            Dim pLineNo As String = names(1).Value.Trim
            Return GetPTI(pCode, pLineNo)
        End Function
        Public Shared Sub DeletePTI(ByVal pCode As String, ByVal pLineNo As String)
            ' Deletes by key without loading the object first, through DataPortal_Delete.
            DataPortal.Delete(New Criteria(pCode, pLineNo))
        End Sub
        ''' <summary>
        ''' Rejects a clean object and one that is not savable, which in CSLA includes having broken
        ''' rules. ApplyEdit closes any open edit level, because CSLA refuses to save an object
        ''' still being edited. The list cache is dropped on the calling side. MyBase.Save then
        ''' calls Insert, Update or DeleteSelf according to IsNew and IsDeleted, and callers must
        ''' keep the returned object.
        ''' </summary>
        Public Overrides Function Save() As PTI
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PTI")))
            End If
            ApplyEdit()
            PTIInfoList.InvalidateCache()
            Return MyBase.Save
        End Function
        ''' <summary>
        ''' Copies the object under a new key. CSLA's Clone gives a serialized copy, and the keys
        ''' are then overwritten. MarkNew makes the next Save an insert, CheckRules revalidates with
        ''' the new key including the Code lookup, and ApplyEdit closes any edit level carried over.
        ''' Unlike NewPTI, this method makes no duplicate-key check.
        ''' </summary>
        Public Function ClonePTI(ByVal pCode As String, ByVal pLineNo As String) As PTI
            Dim MyClone As PTI = MyBase.Clone
            MyClone._code = pCode
            MyClone._lineNo = pLineNo
            MyClone.MarkNew()
            MyClone.ValidationRules.CheckRules()
            MyClone.ApplyEdit()
            Return MyClone
        End Function
        ''' <summary>
        ''' RunLocal keeps creation on the calling side. Creation only stores the keys and runs
        ''' every rule, so a new object starts with its broken rules already known.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _code = criteria._code
            _lineNo = criteria._lineNo
            ValidationRules.CheckRules()
        End Sub
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                ' Selects rows for this database code, table "PTI" and the packed key string built
                ' by Criteria.MyKeys. Rows are read in turn, so with no match nothing is assigned,
                ' and with several matches the last one wins.
                Dim result = From _PTI In ctx.DataContext.velvatix_RFMSCs _
                             Where _PTI.VELVATIX_DB = _DTB _
                                 AndAlso _PTI.VELVATIX_TB = "PTI" _
                                 AndAlso _PTI.KEY_FIELDS = criteria.MyKeys
                For Each _PTI In result
                    ' Kept so that Insert writes changed fields back into the same packed text it
                    ' was read from.
                    _data = _PTI.PSM_DATA.TrimEnd
                    ' Key parts come from KEY_FIELDS and every other field from PSM_DATA.
                    ' GetSubData cuts each one out by field name, and trailing spaces are removed.
                    _code = ClassSchema(Of PTI).GetSubData("_code", _PTI.KEY_FIELDS).TrimEnd
                    _lineNo = ClassSchema(Of PTI).GetSubData("_lineNo", _PTI.KEY_FIELDS).TrimEnd
                    _percentage.Text = ClassSchema(Of PTI).GetSubData("_percentage", _data).TrimEnd
                    _fixedDueDate.Text = ClassSchema(Of PTI).GetSubData("_fixedDueDate", _data).TrimEnd
                    _timeUnit = ClassSchema(Of PTI).GetSubData("_timeUnit", _data).TrimEnd
                    _quantity = ClassSchema(Of PTI).GetSubData("_quantity", _data).TrimEnd
                    _periodOffset = ClassSchema(Of PTI).GetSubData("_periodOffset", _data).TrimEnd
                    _monthOfDueDate = ClassSchema(Of PTI).GetSubData("_monthOfDueDate", _data).TrimEnd
                    _roundToMonthEnd = ClassSchema(Of PTI).GetSubData("_roundToMonthEnd", _data).TrimEnd
                    _roundingDate1.Text = ClassSchema(Of PTI).GetSubData("_roundingDate1", _data).TrimEnd
                    _roundingDate2.Text = ClassSchema(Of PTI).GetSubData("_roundingDate2", _data).TrimEnd
                    _roundingDate3.Text = ClassSchema(Of PTI).GetSubData("_roundingDate3", _data).TrimEnd
                    _roundingDate4.Text = ClassSchema(Of PTI).GetSubData("_roundingDate4", _data).TrimEnd
                    _roundingDay1 = ClassSchema(Of PTI).GetSubData("_roundingDay1", _data).TrimEnd
                    _roundingDay2 = ClassSchema(Of PTI).GetSubData("_roundingDay2", _data).TrimEnd
                    _roundingDay3 = ClassSchema(Of PTI).GetSubData("_roundingDay3", _data).TrimEnd
                    _roundingDay4 = ClassSchema(Of PTI).GetSubData("_roundingDay4", _data).TrimEnd
                    _roundingDay5 = ClassSchema(Of PTI).GetSubData("_roundingDay5", _data).TrimEnd
                    _roundingDay6 = ClassSchema(Of PTI).GetSubData("_roundingDay6", _data).TrimEnd
                    _roundingDay7 = ClassSchema(Of PTI).GetSubData("_roundingDay7", _data).TrimEnd
                    _analR0 = ClassSchema(Of PTI).GetSubData("_analR0", _data).TrimEnd
                    _analR1 = ClassSchema(Of PTI).GetSubData("_analR1", _data).TrimEnd
                    _analR2 = ClassSchema(Of PTI).GetSubData("_analR2", _data).TrimEnd
                    _analR3 = ClassSchema(Of PTI).GetSubData("_analR3", _data).TrimEnd
                    _analR4 = ClassSchema(Of PTI).GetSubData("_analR4", _data).TrimEnd
                    _analR5 = ClassSchema(Of PTI).GetSubData("_analR5", _data).TrimEnd
                    _analR6 = ClassSchema(Of PTI).GetSubData("_analR6", _data).TrimEnd
                    _analR7 = ClassSchema(Of PTI).GetSubData("_analR7", _data).TrimEnd
                    _analR8 = ClassSchema(Of PTI).GetSubData("_analR8", _data).TrimEnd
                    _analR9 = ClassSchema(Of PTI).GetSubData("_analR9", _data).TrimEnd
                Next
            End Using
        End Sub
        ''' <summary>
        ''' Builds the key string from empty in the same way as Criteria.MyKeys and
        ''' ExistsCommand.MyKeys, so fetch, delete and exists can find the row again; the three must
        ''' stay identical. Non-key fields are written into _data, with the Smart types passing
        ''' DBValue. The whole row then goes to velvatix_RFMSC_InsertUpdate together with today's
        ''' date converted by ToSunDate.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim _keyFields As String = String.Empty
                ' SetSubData fills its third argument in place, which is how _keyFields ends up
                ' holding both key parts.
                ClassSchema(Of PTI).SetSubData("_code", _code, _keyFields)
                ClassSchema(Of PTI).SetSubData("_lineNo", _lineNo, _keyFields)
                ClassSchema(Of PTI).SetSubData("_percentage", _percentage.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_fixedDueDate", _fixedDueDate.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_timeUnit", _timeUnit, _data)
                ClassSchema(Of PTI).SetSubData("_quantity", _quantity, _data)
                ClassSchema(Of PTI).SetSubData("_periodOffset", _periodOffset, _data)
                ClassSchema(Of PTI).SetSubData("_monthOfDueDate", _monthOfDueDate, _data)
                ClassSchema(Of PTI).SetSubData("_roundToMonthEnd", _roundToMonthEnd, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDate1", _roundingDate1.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDate2", _roundingDate2.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDate3", _roundingDate3.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDate4", _roundingDate4.DBValue, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay1", _roundingDay1, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay2", _roundingDay2, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay3", _roundingDay3, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay4", _roundingDay4, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay5", _roundingDay5, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay6", _roundingDay6, _data)
                ClassSchema(Of PTI).SetSubData("_roundingDay7", _roundingDay7, _data)
                ClassSchema(Of PTI).SetSubData("_analR0", _analR0, _data)
                ClassSchema(Of PTI).SetSubData("_analR1", _analR1, _data)
                ClassSchema(Of PTI).SetSubData("_analR2", _analR2, _data)
                ClassSchema(Of PTI).SetSubData("_analR3", _analR3, _data)
                ClassSchema(Of PTI).SetSubData("_analR4", _analR4, _data)
                ClassSchema(Of PTI).SetSubData("_analR5", _analR5, _data)
                ClassSchema(Of PTI).SetSubData("_analR6", _analR6, _data)
                ClassSchema(Of PTI).SetSubData("_analR7", _analR7, _data)
                ClassSchema(Of PTI).SetSubData("_analR8", _analR8, _data)
                ClassSchema(Of PTI).SetSubData("_analR9", _analR9, _data)
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, bfz, _keyFields, "", Today.ToSunDate, _data)
            End Using
        End Sub
        Protected Overrides Sub DataPortal_Update()
            ' New and existing objects take the same path: an update reuses Insert and its single
            ' insert/update procedure call.
            DataPortal_Insert()
        End Sub
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Rebuilds criteria from the current keys, so an object marked deleted and then saved
            ' removes its own row.
            DataPortal_Delete(New Criteria(_code, _lineNo))
        End Sub
        ''' <summary>
        ''' Removes every row that matches database code, table and key string in one SubmitChanges.
        ''' When nothing matches, nothing is deleted and no error is raised.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim result = From _PTI In ctx.DataContext.velvatix_RFMSCs _
                             Where _PTI.VELVATIX_DB = _DTB _
                                 AndAlso _PTI.VELVATIX_TB = "PTI" _
                                 AndAlso _PTI.KEY_FIELDS = criteria.MyKeys

                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(result)
                ctx.DataContext.SubmitChanges()
            End Using
        End Sub
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' Runs after every data-portal call, including create, fetch and delete. The cache is
            ' dropped here only when executing on the server, because Save already drops it on the
            ' calling side.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                PTIInfoList.InvalidateCache()
            End If
        End Sub
        Public Shared Function Exists(ByVal ID As String) As Boolean
            ' Answers from PTIInfoList.ContainsID using a "code:lineNo" id, whereas KeyDuplicated
            ' queries the table itself.
            Return PTIInfoList.ContainsID(ID, Nothing)
        End Function
        ''' <summary>
        ''' Runs ExistsCommand through the data portal, so the query executes wherever data access
        ''' is configured. Returns true when at least one row has the key.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pCode As String, ByVal pLineNo As String) As Boolean
            Dim result As ExistsCommand
            result = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pCode, pLineNo))
            Return result.Exists
        End Function
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.cloneBO
            ' IGenPartObject entry point. Parses "code:lineNo" like NewBO and returns the unsaved
            ' clone built by ClonePTI.
            Dim names As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pCode As String = names(0).Value.Trim
            Dim pLineNo As String = names(1).Value.Trim
            Return ClonePTI(pCode, pLineNo)
        End Function
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Instance wrapper that lets IGenPartObject callers reach the shared GetBO.
            Return GetBO(id)
        End Function
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' Takes the standard reference toolbar commands, then appends a "|" entry and two
            ' extra command names for this object.
            Dim ToolbarCommands As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
            ToolbarCommands.Add("|")
            ToolbarCommands.Add("AdjustDueDate")
            ToolbarCommands.Add("Revaluate")
            Return ToolbarCommands.ToArray
        End Function
        Public Function myFullName() As String Implements IGenPartObject.MyFullName
            Return GetType(PTI).ToString
        End Function
        Public Function myName() As String Implements IGenPartObject.MyName
            Return GetType(PTI).ToString.Leaf
        End Function
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return PTIInfoList.GetPTIInfoList
        End Function
        ''' <summary>
        ''' Serializable so it can travel through the data portal. Create, fetch and delete receive
        ''' the key pair through it.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _code As String = String.Empty
            Public _lineNo As String = String.Empty
            Public Sub New(ByVal pCode As String, ByVal pLineNo As String)
                _code = pCode
                _lineNo = pLineNo
            End Sub
            ''' <summary>
            ''' Starting from an empty string means the result holds only the two key parts, in the
            ''' KEY_FIELDS format that fetch and delete compare against.
            ''' </summary>
            Public Function MyKeys() As String
                Dim _keyFields As String = String.Empty
                ClassSchema(Of PTI).SetSubData("_code", _code, _keyFields)
                ClassSchema(Of PTI).SetSubData("_lineNo", _lineNo, _keyFields)
                Return _keyFields
            End Function
        End Class
        ''' <summary>
        ''' Existence check run through the data portal. The constructor reads the current database
        ''' code on the calling side and stores it in a serializable field. DataPortal_Execute
        ''' therefore filters on the caller's value even when it runs on a server.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase
            Public _DTB As String = String.Empty
            Public _code As String = String.Empty
            Public _lineNo As String = String.Empty
            Private mExists As Boolean
            Public Function MyKeys() As String
                Dim _keyFields As String = String.Empty
                ClassSchema(Of PTI).SetSubData("_code", _code, _keyFields)
                ClassSchema(Of PTI).SetSubData("_lineNo", _lineNo, _keyFields)
                Return _keyFields
            End Function
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property
            Public Sub New(ByVal pCode As String, ByVal pLineNo As String)
                _DTB = velvatixContext.CurrentBECode
                _code = pCode
                _lineNo = pLineNo
            End Sub
            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                    Dim result = From _row In ctx.DataContext.velvatix_RFMSCs _
                        Where _row.VELVATIX_DB = Me._DTB _
                            AndAlso _row.VELVATIX_TB = "PTI" _
                            AndAlso _row.KEY_FIELDS = Me.MyKeys
                    ' Any count above zero reports true, so several rows with the same key give
                    ' the same answer as one.
                    mExists = result.Count > 0
                End Using
            End Sub
        End Class
    End Class
End Namespace
