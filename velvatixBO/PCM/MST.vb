' Represents one stored MST record as an editable CSLA business object keyed by a code and a line
' number, with all of its other values packed into a single text column. Factory methods take or
' parse the key and go through DataPortal, which reaches the DataPortal_ handlers; these read from
' or write to velvatix_RFMSCs, filtered by _DTB, the table code and a key string built with
' ClassSchema.SetSubData. Property setters check write permission, turn Nothing into an empty
' string and call PropertyHasChanged, so the rules registered in AddBusinessRules run again. Saves
' and server-side portal calls clear the MSTInfoList cache, and the IGenPartObject members let a
' generic back-office screen open, clone and list records by a "code:lineNo" identifier.
Imports System.Text.RegularExpressions
Imports Csla
Imports System.Security.Permissions
Imports velvatix.BO.Hierarchy
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports velvatix.Helper.Context


Namespace PCM
<Serializable()> Partial Public Class MST
    Inherits BusinessBase(Of MST)
    Implements IGenPartObject, IComparable
#Region " Business Methods "
    REM Variables privées contenant les valeurs des propriétés de bases
    Private _DTB As String
    ''' <summary>
    ''' Used as the resource key in error messages and as the table code passed to the
    ''' insert-or-update procedure; the LINQ queries filter on the literal "MST", so the two must
    ''' stay equal or saved rows would not be found again.
    ''' </summary>
    Public Const bfk As String = "MST"

    ''' <summary>
    ''' Together with _lineNo this forms the record key. It is set only by DataPortal_Create,
    ''' DataPortal_Fetch or CloneMST, never by a public setter.
    ''' </summary>
    Private _code As String
    Private _lineNo As String

    ''' <summary>
    ''' The Smart types keep the text the user typed and also give a typed value: Float for
    ''' validation and DBValue for storage.
    ''' </summary>
    Private _percentage As SmartFloat
    Private _fixedDueDate As SmartDate
    Private _timeUnit As String
    Private _quantity As String
    Private _periodOffset As String
    Private _monthOfDueDate As String
    ''' <summary>
    ''' Stored as "Y" or an empty string and exposed as a Boolean by RoundToMonthEnd;
    ''' _monthOfDueDate follows the same rule.
    ''' </summary>
    Private _roundToMonthEnd As String
    Private _roundingDate1 As SmartInt32
    Private _roundingDate2 As SmartInt32
    Private _roundingDate3 As SmartInt32
    Private _roundingDate4 As SmartInt32
    Private _roundingDay1 As String
    Private _roundingDay2 As String
    Private _roundingDay3 As String
    Private _roundingDay4 As String
    Private _roundingDay5 As String
    Private _roundingDay6 As String
    Private _roundingDay7 As String
    Private _analB0 As String
    Private _analB1 As String
    Private _analB2 As String
    Private _analB3 As String
    Private _analB4 As String
    Private _analB5 As String
    Private _analB6 As String
    Private _analB7 As String
    Private _analB8 As String
    Private _analB9 As String
    Private _presetDesc As String
    Private _presetNotes As String
    ''' <summary>
    ''' Packed buffer holding every non-key field. Fetch fills it from PSM_DATA, and Insert writes
    ''' each field back into this same buffer before saving it.
    ''' </summary>
    Private _data As String

    REM Déclaration des propriétés ReadOnly de la clé primaire sous forme algorithmique
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            ' Only the factory and data-access code can change the key, which is why Code and
            ' LineNo have no setter.
            Return _code
        End Get
    End Property

    ''' <summary>
    ''' DataObjectFieldAttribute(True, False) marks the property as part of the primary key but not
    ''' as an identity column, for data-binding tools.
    ''' </summary>
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property

    REM Déclaration des propriétés modifiables sous forme algorithmique
    Public Property Percentage() As String
        Get
            ' Returns the numeric value, converted to String by the property type, rather than the
            ' raw text kept in the SmartFloat.
            Return _percentage.Float
        End Get
        Set(ByVal Value As String)
            ' Passing True makes CanWriteProperty throw when the current user may not write the
            ' property, so nothing below runs for an unauthorised caller.
            CanWriteProperty("Percentage", True)
            If Value Is Nothing Then Value = String.Empty
            ' The comparison avoids marking the object dirty and running the rules again when the
            ' same text is assigned twice.
            If Not _percentage.Equals(Value) Then
                _percentage.Text = Value
                ' PropertyHasChanged marks the object dirty and checks the rules for this
                ' property, so PercentValidator runs right after the assignment.
                PropertyHasChanged("Percentage")
            End If
        End Set
    End Property

    Public Property FixedDueDate() As String
        Get
            ' Returns the text form, so an empty date shows as an empty string rather than a
            ' default date.
            Return _fixedDueDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("FixedDueDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _fixedDueDate.Equals(Value) Then
                _fixedDueDate.Text = Value
                PropertyHasChanged("FixedDueDate")
            End If
        End Set
    End Property

    Public Property TimeUnit() As String
        Get
            Return _timeUnit
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TimeUnit", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _timeUnit.Equals(Value) Then
                _timeUnit = Value
                PropertyHasChanged("TimeUnit")
            End If
        End Set
    End Property

    Public Property Quantity() As String
        Get
            Return _quantity
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Quantity", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _quantity.Equals(Value) Then
                _quantity = Value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Public Property PeriodOffset() As String
        Get
            Return _periodOffset
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PeriodOffset", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _periodOffset.Equals(Value) Then
                _periodOffset = Value
                PropertyHasChanged("PeriodOffset")
            End If
        End Set
    End Property

    Public Property MonthOfDueDate() As Boolean
        Get
            ' The comparison ignores case, so a stored "y" also reads as True, and any other
            ' value, including empty, reads as False.
            Return _monthOfDueDate.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("MonthOfDueDate", True)
            ' The comparison uses the Boolean view, not the raw field, so assigning False to a
            ' field that holds empty text raises no change notification.
            If Not MonthOfDueDate.Equals(Value) Then
                If Value Then
                    _monthOfDueDate = "Y"
                Else
                    ' False is stored as an empty string, not "N", which keeps the packed data in
                    ' the same two-value form that the getter expects.
                    _monthOfDueDate = String.Empty
                End If
                PropertyHasChanged("MonthOfDueDate")
            End If
        End Set
    End Property

    Public Property RoundToMonthEnd() As Boolean
        Get
            ' Follows the same "Y"-or-empty rule as MonthOfDueDate, with the comparison ignoring
            ' case.
            Return _roundToMonthEnd.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("RoundToMonthEnd", True)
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

    Public Property RoundingDate1() As String
        Get
            ' Text is returned so a blank entry stays blank. RoundingDateValidator reads this text
            ' through CallByName and skips the check when it is empty.
            Return _roundingDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDate1.Equals(Value) Then
                ' The text goes into the SmartInt32, and Insert later saves its DBValue, not this
                ' raw text.
                _roundingDate1.Text = Value
                PropertyHasChanged("RoundingDate1")
            End If
        End Set
    End Property

    Public Property RoundingDate2() As String
        Get
            Return _roundingDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDate2.Equals(Value) Then
                _roundingDate2.Text = Value
                PropertyHasChanged("RoundingDate2")
            End If
        End Set
    End Property

    Public Property RoundingDate3() As String
        Get
            Return _roundingDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDate3.Equals(Value) Then
                _roundingDate3.Text = Value
                PropertyHasChanged("RoundingDate3")
            End If
        End Set
    End Property

    Public Property RoundingDate4() As String
        Get
            Return _roundingDate4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDate4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDate4.Equals(Value) Then
                _roundingDate4.Text = Value
                PropertyHasChanged("RoundingDate4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The seven RoundingDay fields are kept as plain text without a validator in
    ''' AddSharedCommonRules; only schema-driven rules from AddBusinessRules can apply to them.
    ''' </summary>
    Public Property RoundingDay1() As String
        Get
            Return _roundingDay1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay1.Equals(Value) Then
                _roundingDay1 = Value
                PropertyHasChanged("RoundingDay1")
            End If
        End Set
    End Property

    Public Property RoundingDay2() As String
        Get
            Return _roundingDay2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay2.Equals(Value) Then
                _roundingDay2 = Value
                PropertyHasChanged("RoundingDay2")
            End If
        End Set
    End Property

    Public Property RoundingDay3() As String
        Get
            Return _roundingDay3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay3.Equals(Value) Then
                _roundingDay3 = Value
                PropertyHasChanged("RoundingDay3")
            End If
        End Set
    End Property

    Public Property RoundingDay4() As String
        Get
            Return _roundingDay4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay4.Equals(Value) Then
                _roundingDay4 = Value
                PropertyHasChanged("RoundingDay4")
            End If
        End Set
    End Property

    Public Property RoundingDay5() As String
        Get
            Return _roundingDay5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay5.Equals(Value) Then
                _roundingDay5 = Value
                PropertyHasChanged("RoundingDay5")
            End If
        End Set
    End Property

    Public Property RoundingDay6() As String
        Get
            Return _roundingDay6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay6.Equals(Value) Then
                _roundingDay6 = Value
                PropertyHasChanged("RoundingDay6")
            End If
        End Set
    End Property

    Public Property RoundingDay7() As String
        Get
            Return _roundingDay7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RoundingDay7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _roundingDay7.Equals(Value) Then
                _roundingDay7 = Value
                PropertyHasChanged("RoundingDay7")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalB0 through AnalB9 are free-text fields. They are checked only by the schema-driven
    ''' Required, regex and lookup rules, when the schema defines those for them.
    ''' </summary>
    Public Property AnalB0() As String
        Get
            Return _analB0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB0.Equals(Value) Then
                _analB0 = Value
                PropertyHasChanged("AnalB0")
            End If
        End Set
    End Property

    Public Property AnalB1() As String
        Get
            Return _analB1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB1.Equals(Value) Then
                _analB1 = Value
                PropertyHasChanged("AnalB1")
            End If
        End Set
    End Property

    Public Property AnalB2() As String
        Get
            Return _analB2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB2.Equals(Value) Then
                _analB2 = Value
                PropertyHasChanged("AnalB2")
            End If
        End Set
    End Property

    Public Property AnalB3() As String
        Get
            Return _analB3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB3.Equals(Value) Then
                _analB3 = Value
                PropertyHasChanged("AnalB3")
            End If
        End Set
    End Property

    Public Property AnalB4() As String
        Get
            Return _analB4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB4.Equals(Value) Then
                _analB4 = Value
                PropertyHasChanged("AnalB4")
            End If
        End Set
    End Property

    Public Property AnalB5() As String
        Get
            Return _analB5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB5.Equals(Value) Then
                _analB5 = Value
                PropertyHasChanged("AnalB5")
            End If
        End Set
    End Property

    Public Property AnalB6() As String
        Get
            Return _analB6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB6.Equals(Value) Then
                _analB6 = Value
                PropertyHasChanged("AnalB6")
            End If
        End Set
    End Property

    Public Property AnalB7() As String
        Get
            Return _analB7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB7.Equals(Value) Then
                _analB7 = Value
                PropertyHasChanged("AnalB7")
            End If
        End Set
    End Property

    Public Property AnalB8() As String
        Get
            Return _analB8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB8.Equals(Value) Then
                _analB8 = Value
                PropertyHasChanged("AnalB8")
            End If
        End Set
    End Property

    Public Property AnalB9() As String
        Get
            Return _analB9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalB9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analB9.Equals(Value) Then
                _analB9 = Value
                PropertyHasChanged("AnalB9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' PresetDesc and PresetNotes use the same pattern: Nothing is stored as empty, and a change is
    ''' reported only when the text actually differs.
    ''' </summary>
    Public Property PresetDesc() As String
        Get
            Return _presetDesc
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PresetDesc", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _presetDesc.Equals(Value) Then
                _presetDesc = Value
                PropertyHasChanged("PresetDesc")
            End If
        End Set
    End Property

    Public Property PresetNotes() As String
        Get
            Return _presetNotes
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PresetNotes", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _presetNotes.Equals(Value) Then
                _presetNotes = Value
                PropertyHasChanged("PresetNotes")
            End If
        End Set
    End Property

    REM The Id value is the full key chain with : delimiter
    Protected Overrides Function GetIdValue() As Object
        ' Builds the identity string that NewBO, GetBO and CloneBO later split on the colon. For
        ' code " A1 " and line "10" it gives "A1:10", because the parts are trimmed before they
        ' are joined.
        Return String.Format("{0}:{1}", _code.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' The argument is turned into text and parsed as "code:lineNo", so callers may pass
        ' another MST (through its ToString) or a plain identifier string.
        Dim theInfo As String = IDObject.ToString
        ' The pattern matches the text before the first colon plus each segment that follows a
        ' colon. For "A1:10" the matches are "A1" and "10"; for "A1:" the second match is an empty
        ' string. Input with no colon gives one match, so the index 1 access below fails.
        Dim sParts As MatchCollection = Regex.Matches(theInfo, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xCode As String = sParts(0).Value.Trim
        Dim xLineNo As String = sParts(1).Value.Trim

        ' Ordering is by code first, then by line number. Both are compared as text, so line "10"
        ' sorts before line "9".
        If _code.CompareTo(xCode) = 0 Then
            Return _lineNo.CompareTo(xLineNo)
        Else
            Return _code.CompareTo(xCode)
        End If

    End Function

    Private Shared Function PercentValidator(ByVal target As Object, _
            ByVal e As Validation.RuleArgs) As Boolean
        ' Uses the parsed numeric value rather than the entered text, so the check applies to
        ' whatever number the SmartFloat produced.
        Dim myVar As Decimal = DirectCast(target, MST)._percentage.Float
        ' The range is inclusive: 0 and 100 pass, while -0.5 and 100.01 fail.
        If myVar < 0 OrElse myVar > 100 Then
            e.Description = ResStr("Please enter a valid installment percent")
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function QuantityValidator(ByVal target As Object, _
            ByVal e As Validation.RuleArgs) As Boolean
        Dim myVar As String = DirectCast(target, MST)._quantity
        ' Accepts one to three digits (0 to 999) or a blank or whitespace-only value. So "12"
        ' passes, while "1000" and "-1" fail.
        If Not myVar.MatchesRegExp("^[0-9]{1,3}$|^\s*$", True) Then
            e.Description = ResStr("Please enter a valid timer number")
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function RoundingDateValidator(ByVal target As Object, _
            ByVal e As Validation.RuleArgs) As Boolean

        ' The rule reads the value through the property named in the rule arguments. This lets one
        ' method serve all four RoundingDate properties registered in AddSharedCommonRules.
        Dim sValue As String = CallByName(target, e.PropertyName, CallType.Get).ToString
        ' An empty rounding date is allowed, so only the dates that are filled in must fall within
        ' a valid day range.
        If String.IsNullOrEmpty(sValue) Then Return True
        ' CInt expects numeric text here. Non-numeric text raises InvalidCastException rather than
        ' returning False. The bounds accept 1 through 31.
        Dim myVar As Integer = CInt(sValue)
        If myVar < 1 OrElse myVar > 31 Then
            e.Description = ResStr("Please enter a valid day of month (1..31)")
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Registers the fixed, hand-written rules. The schema-driven rules are added separately in
    ''' AddBusinessRules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' Structure Control
        ValidationRules.AddRule(AddressOf MSHInfoList.ContainsCode, "Code")
        ValidationRules.AddRule(AddressOf PercentValidator, "Percentage")
        ValidationRules.AddRule(AddressOf QuantityValidator, "Quantity")
        ValidationRules.AddRule(AddressOf RoundingDateValidator, "RoundingDate1")
        ValidationRules.AddRule(AddressOf RoundingDateValidator, "RoundingDate2")
        ValidationRules.AddRule(AddressOf RoundingDateValidator, "RoundingDate3")
        ValidationRules.AddRule(AddressOf RoundingDateValidator, "RoundingDate4")

    End Sub

    ''' <summary>
    ''' CSLA calls this once per type to build the rule set. The common rules come first, then one
    ''' pass over the schema field list adds Required, regex and lookup rules as each field's
    ''' metadata requires.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        ' Call AddCommonRules Method defined for Current Class
        Me.AddSharedCommonRules()

        ' Champ obligatoire
        Dim aField As ClassField
        ' The last argument of each AddRule call in this loop is the rule priority. Lower numbers
        ' run first, so the required check (0) comes before the regex check (1), which comes
        ' before the lookup check (2).
        For Each aField In ClassSchema(Of MST)._fieldList
            If aField.Required Then
                ' Any field the schema marks as Required gets CSLA's StringRequired rule, which
                ' treats an empty string as missing.
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, _
                    aField.FieldName, 0)
            End If
            ' Champs a validation par expression régulière
            If Not String.IsNullOrEmpty(aField.RegexPattern) Then
                ' regular expression rule
                Dim args As New Validation.CommonRules.RegExRuleArgs(aField.FieldName, aField.RegexPattern)
                ' The pattern comes from the schema, not from this class, so a field's format can
                ' change without changing this code.
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, args, 1)
            End If

            Dim theMap As CATMAPInfo = Nothing
            ' When a category map exists for the field name, the field's value must also be a live
            ' code in LKUInfoList. The map that is found is not used beyond this test.
            If CATMAPInfoList.ContainsCode(aField.FieldName, theMap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, aField.FieldName, 2)
            End If
        Next

        ' The base call follows the class's own registrations so it can add to them.
        MyBase.AddBusinessRules()

    End Sub

    REM 1 - Function that creates a new object and performs any other initialization tasks
    Public Overloads Shared Function BlankMST() As MST
        ' Gives an empty object without using DataPortal, so no key is set and DataPortal_Create's
        ' rule check is skipped.
        Return New MST()
    End Function

    REM 1 - Function that creates a new object and performs any other initialization tasks
    Public Overloads Shared Function NewMST(ByVal pCode As String, ByVal pLineNo As String) As MST

        ' Checks the database through ExistsCommand before creating anything. An existing key is
        ' reported as a SecurityException with the NOACCESS message, not as a validation error.
        If KeyDuplicated(pCode, pLineNo) Then Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr(bfk)))

        ' DataPortal_Create is marked RunLocal, so this runs on the client and only copies the key
        ' and checks the rules. Nothing is written until Save.
        Return DataPortal.Create(Of MST)(New Criteria(pCode, pLineNo))
    End Function

    REM for interface purpose only
    Public Shared Function NewBO(ByVal ID As String) As MST
        ' Same parsing as CompareTo: for "A1:10", xCode is "A1" and xLineNo is "10". The
        ' identifier must contain a colon.
        Dim sParts As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xCode As String = sParts(0).Value.Trim
        Dim xLineNo As String = sParts(1).Value.Trim

        Return NewMST(xCode, xLineNo)
    End Function

    REM Factory Method qui appele une Criteria avec un constructeur paramétré
    Public Shared Function GetMST(ByVal pCode As String, ByVal pLineNo As String) As MST
        ' If no row matches the key, DataPortal_Fetch leaves the fields as they were, so the
        ' object comes back without a loaded key.
        Return DataPortal.Fetch(Of MST)(New Criteria(pCode, pLineNo))
    End Function

    REM for interface purpose only
    Public Shared Function GetBO(ByVal ID As String) As MST
        Dim sParts As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xCode As String = sParts(0).Value.Trim
        Dim xLineNo As String = sParts(1).Value.Trim
        ' GetBO only parses the identifier; loading happens in GetMST.
        Return GetMST(xCode, xLineNo)
    End Function

    REM Pour la suppression
    REM Function to permanently remove an instance of the object from the data store
    Public Shared Sub DeleteMST(ByVal pCode As String, ByVal pLineNo As String)
        ' Deletes straight from the table through DataPortal_Delete, without loading the object
        ' first.
        DataPortal.Delete(New Criteria(pCode, pLineNo))
    End Sub

    Public Overrides Function Save() As MST
        ' Saving an unchanged object is treated as a business-rule stop, not a no-op. It is
        ' checked before validity, so a clean but invalid object reports NOTDIRTY.
        If Not IsDirty Then ExceptionThower.BusinessRuleStop(ResStr("NOTDIRTY"))

        If Not IsSavable Then ExceptionThower.BusinessRuleStop(String.Format(ResStr("INVALID"), ResStr(bfk)))
        ' ApplyEdit commits any open BeginEdit level so the saved state includes the pending
        ' edits.
        ApplyEdit()
        ' The cache is cleared on the client before the save;
        ' DataPortal_OnDataPortalInvokeComplete clears it again on the server.
        MSTInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field value to a new object under the given key. MarkNew makes the next Save
    ''' insert a row for the new key instead of updating the source row.
    ''' </summary>
    Public Function CloneMST(ByVal pCode As String, ByVal pLineNo As String) As MST

        Dim aClone As MST
        aClone = MyBase.Clone
        ' The key fields are set directly because they have no setters; NewMST's duplicate check
        ' is not run here.
        aClone._code = pCode
        aClone._lineNo = pLineNo
        aClone.MarkNew()
        ' Commits the edit state on the clone so it does not carry the source object's undo
        ' levels.
        aClone.ApplyEdit()
        Return aClone

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the key pair through DataPortal and rebuilds the packed key string that the queries
    ''' match against KEY_FIELDS.
    ''' </summary>
    <Serializable()> Private Class Criteria
        Public _code As String = String.Empty
        Public _lineNo As String = String.Empty
        Public Sub New(ByVal pCode As String, ByVal pLineNo As String)
            _code = pCode
            _lineNo = pLineNo
        End Sub

        ''' <summary>
        ''' Builds the key in the same way as DataPortal_Insert, so a fetch or delete finds the row
        ''' that insert wrote. The result depends on SetSubData filling myBuff.
        ''' </summary>
        Public Function MyKeys() As String
            Dim myBuff As String = String.Empty
            ClassSchema(Of MST).SetSubData("_code", _code, myBuff)
            ClassSchema(Of MST).SetSubData("_lineNo", _lineNo, myBuff)
            Return myBuff
        End Function
    End Class

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria._code
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    REM Read the database to initialize the properties
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' Rows are scoped by the _DTB value, the "MST" table code and the packed key, so the same
        ' code and line number can exist separately under another _DTB.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim objRFMSC = From _MST In ctx.DataContext.velvatix_RFMSCs _
                              Where _MST.VELVATIX_DB = _DTB AndAlso _MST.VELVATIX_TB = "MST" _
                              AndAlso _MST.KEY_FIELDS = criteria.MyKeys _
                              Select _MST

            ' The key is matched exactly, so normally one row is read. If several match, the last
            ' one read wins; if none match, every field keeps its earlier value.
            For Each aRFMSC In objRFMSC

                REM Récupéaration des données textes natives pour les dispatcher ensuite
                _data = aRFMSC.PSM_DATA.TrimEnd

                REM Initialisation des propriétés textes de la clé ReadOnly
                _code = ClassSchema(Of MST).GetSubData("_code", aRFMSC.KEY_FIELDS).TrimEnd
                ' The key is read back from the stored KEY_FIELDS, not from the criteria, and
                ' trailing spaces are removed.
                _lineNo = ClassSchema(Of MST).GetSubData("_lineNo", aRFMSC.KEY_FIELDS).TrimEnd
                REM Initialisation des propriétés textes que l'utilisateur peut modifier
                _percentage.Text = ClassSchema(Of MST).GetSubData("_percentage", _data).TrimEnd
                _fixedDueDate.Text = ClassSchema(Of MST).GetSubData("_fixedDueDate", _data).TrimEnd
                _timeUnit = ClassSchema(Of MST).GetSubData("_timeUnit", _data).TrimEnd
                _quantity = ClassSchema(Of MST).GetSubData("_quantity", _data).TrimEnd
                _periodOffset = ClassSchema(Of MST).GetSubData("_periodOffset", _data).TrimEnd
                _monthOfDueDate = ClassSchema(Of MST).GetSubData("_monthOfDueDate", _data).TrimEnd
                _roundToMonthEnd = ClassSchema(Of MST).GetSubData("_roundToMonthEnd", _data).TrimEnd
                _roundingDate1.Text = ClassSchema(Of MST).GetSubData("_roundingDate1", _data).TrimEnd
                _roundingDate2.Text = ClassSchema(Of MST).GetSubData("_roundingDate2", _data).TrimEnd
                _roundingDate3.Text = ClassSchema(Of MST).GetSubData("_roundingDate3", _data).TrimEnd
                _roundingDate4.Text = ClassSchema(Of MST).GetSubData("_roundingDate4", _data).TrimEnd
                _roundingDay1 = ClassSchema(Of MST).GetSubData("_roundingDay1", _data).TrimEnd
                _roundingDay2 = ClassSchema(Of MST).GetSubData("_roundingDay2", _data).TrimEnd
                _roundingDay3 = ClassSchema(Of MST).GetSubData("_roundingDay3", _data).TrimEnd
                _roundingDay4 = ClassSchema(Of MST).GetSubData("_roundingDay4", _data).TrimEnd
                _roundingDay5 = ClassSchema(Of MST).GetSubData("_roundingDay5", _data).TrimEnd
                _roundingDay6 = ClassSchema(Of MST).GetSubData("_roundingDay6", _data).TrimEnd
                _roundingDay7 = ClassSchema(Of MST).GetSubData("_roundingDay7", _data).TrimEnd
                _analB0 = ClassSchema(Of MST).GetSubData("_analB0", _data).TrimEnd
                _analB1 = ClassSchema(Of MST).GetSubData("_analB1", _data).TrimEnd
                _analB2 = ClassSchema(Of MST).GetSubData("_analB2", _data).TrimEnd
                _analB3 = ClassSchema(Of MST).GetSubData("_analB3", _data).TrimEnd
                _analB4 = ClassSchema(Of MST).GetSubData("_analB4", _data).TrimEnd
                _analB5 = ClassSchema(Of MST).GetSubData("_analB5", _data).TrimEnd
                _analB6 = ClassSchema(Of MST).GetSubData("_analB6", _data).TrimEnd
                _analB7 = ClassSchema(Of MST).GetSubData("_analB7", _data).TrimEnd
                _analB8 = ClassSchema(Of MST).GetSubData("_analB8", _data).TrimEnd
                _analB9 = ClassSchema(Of MST).GetSubData("_analB9", _data).TrimEnd
                _presetDesc = ClassSchema(Of MST).GetSubData("_presetDesc", _data).TrimEnd
                _presetNotes = ClassSchema(Of MST).GetSubData("_presetNotes", _data).TrimEnd

            Next
        End Using
    End Sub

    REM Insert the new instance data into the database
    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            REM Reconstitution de la clé textuelle à partir des propriétés, n'utiliser que read only
            Dim myKey As String = String.Empty
            ' The key is rebuilt only from the key fields, so the row's key always matches what
            ' GetIdValue and Criteria produce for the same object.
            ClassSchema(Of MST).SetSubData("_code", _code, myKey)
            ClassSchema(Of MST).SetSubData("_lineNo", _lineNo, myKey)

            REM Mise à jour du stockage textuel des données
            ClassSchema(Of MST).SetSubData("_percentage", _percentage.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_fixedDueDate", _fixedDueDate.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_timeUnit", _timeUnit, _data)
            ClassSchema(Of MST).SetSubData("_quantity", _quantity, _data)
            ClassSchema(Of MST).SetSubData("_periodOffset", _periodOffset, _data)
            ClassSchema(Of MST).SetSubData("_monthOfDueDate", _monthOfDueDate, _data)
            ClassSchema(Of MST).SetSubData("_roundToMonthEnd", _roundToMonthEnd, _data)
            ClassSchema(Of MST).SetSubData("_roundingDate1", _roundingDate1.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_roundingDate2", _roundingDate2.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_roundingDate3", _roundingDate3.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_roundingDate4", _roundingDate4.DBValue.ToString, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay1", _roundingDay1, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay2", _roundingDay2, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay3", _roundingDay3, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay4", _roundingDay4, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay5", _roundingDay5, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay6", _roundingDay6, _data)
            ClassSchema(Of MST).SetSubData("_roundingDay7", _roundingDay7, _data)
            ClassSchema(Of MST).SetSubData("_analB0", _analB0, _data)
            ClassSchema(Of MST).SetSubData("_analB1", _analB1, _data)
            ClassSchema(Of MST).SetSubData("_analB2", _analB2, _data)
            ClassSchema(Of MST).SetSubData("_analB3", _analB3, _data)
            ClassSchema(Of MST).SetSubData("_analB4", _analB4, _data)
            ClassSchema(Of MST).SetSubData("_analB5", _analB5, _data)
            ClassSchema(Of MST).SetSubData("_analB6", _analB6, _data)
            ClassSchema(Of MST).SetSubData("_analB7", _analB7, _data)
            ClassSchema(Of MST).SetSubData("_analB8", _analB8, _data)
            ClassSchema(Of MST).SetSubData("_analB9", _analB9, _data)
            ClassSchema(Of MST).SetSubData("_presetDesc", _presetDesc, _data)
            ClassSchema(Of MST).SetSubData("_presetNotes", _presetNotes, _data)

            REM InsertOrReplace New Data
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, bfk, myKey, "", Today.ToSunDate, _data)
        End Using

    End Sub

    REM Update the database with the new instance data
    Protected Overrides Sub DataPortal_Update()
        REM Same operation 
        DataPortal_Insert()
    End Sub

    REM Remove a basic element instance data from the database
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Builds criteria from the object's own key so deleting a loaded object and the shared
        ' DeleteMST use the same query.
        DataPortal_Delete(New Criteria(_code, _lineNo))
    End Sub

    REM Remove a basic element instance data from the database
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim aQuery = From _MST In ctx.DataContext.velvatix_RFMSCs _
            Where _MST.VELVATIX_DB = _DTB AndAlso _MST.VELVATIX_TB = "MST" _
            AndAlso _MST.KEY_FIELDS = criteria.MyKeys _
            Select _MST
            ' Every row matching the scope and key is queued for deletion, and SubmitChanges runs
            ' the deletes in one call.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(aQuery)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    REM Invalider les cache après les mises à jours
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Runs after every portal call, but clears the cache only on the server. The client cache
        ' is cleared in Save.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            MSTInfoList.InvalidateCache()
        End If
    End Sub

    REM Domain methods for rule management 

    REM To determine if an instance is already referenced
    Public Overloads Shared Function Exists(ByVal ID As String) As Boolean
        ' The identifier is looked up in the cached MSTInfoList, so this can differ from
        ' KeyDuplicated, which queries the table directly.
        Dim aName As String = ID
        Dim theInfo As MSTInfo = Nothing
        Return MSTInfoList.ContainsID(aName, theInfo)
    End Function

    REM To determine if an instance is already referenced
    Public Shared Function KeyDuplicated(ByVal pCode As String, ByVal pLineNo As String) As Boolean
        ' The command runs through DataPortal so the count query executes wherever the portal
        ' sends it, usually the server.
        Dim mySearch = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pCode, pLineNo))

        Return mySearch.Exists
    End Function

    REM Serializable Nested class to validate value existence before authorizing creation action.
    REM DataPortal used here to call Execute method to run the code server-side
    <Serializable()> Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Set from velvatixContext.CurrentBECode when the command is built, so the caller's scope
        ''' travels with the command to where it executes.
        ''' </summary>
        Public _DTB As String = String.Empty
        Public _code As String = String.Empty
        Public _lineNo As String = String.Empty

        Private mExists As Boolean

        ''' <summary>
        ''' Same key packing as Criteria.MyKeys, so the existence test matches exactly the rows that
        ''' fetch and delete would touch.
        ''' </summary>
        Public Function MyKeys() As String
            Dim myBuff As String = String.Empty
            ClassSchema(Of MST).SetSubData("_code", _code, myBuff)
            ClassSchema(Of MST).SetSubData("_lineNo", _lineNo, myBuff)
            Return myBuff
        End Function


        Public ReadOnly Property Exists() As Boolean
            Get
                Return (mExists)
            End Get
        End Property


        Public Sub New(ByVal pCode As String, ByVal pLineNo As String)

            _DTB = velvatixContext.CurrentBECode
            _code = pCode
            _lineNo = pLineNo

        End Sub

        REM executed server-side 
        Protected Overloads Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim objRFMSC = From _row In ctx.DataContext.velvatix_RFMSCs Where _
                               _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = "MST" _
                               AndAlso _row.KEY_FIELDS = MyKeys _
                               Select _row
                ' Any matching row counts, so a scope and key with two rows still reports True.
                mExists = objRFMSC.Count > 0
            End Using
        End Sub
    End Class

#End Region

#Region " Authorization Rules "

#End Region

#Region " Other Domain methods "

#End Region

    REM Pour l'interface utilisateur générique
#Region "Interface Utilisateur Générique"

    REM Object commands shared Methods
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        ' Forwards the identifier to GetBO, which splits "code:lineNo" and loads the record.
        Return GetBO(id)
    End Function

    REM Clonning
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' The new identifier is parsed like any other ID; "B2:20" gives a clone with code "B2" and
        ' line "20".
        Dim sParts As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xCode As String = sParts(0).Value.Trim
        Dim xLineNo As String = sParts(1).Value.Trim
        Return CloneMST(xCode, xLineNo)
    End Function


    REM instance methods
    REM 1 - for the backoffice query, returing standard commands
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' The shared standard command list is copied into a new array, so callers can change the
        ' result without affecting the shared list.
        Dim theList As List(Of String) = Action.StandardReferenceCommands.ToList
        Return theList.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' Returns the namespace-qualified name, "velvatix.BO.PCM.MST".
        Return GetType(MST).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Applies Leaf to the full type name that myFullName returns.
        Return GetType(MST).ToString.Leaf
    End Function

    REM 1 - for the backoffice query, returning list informations names
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Returns the info list that backs the back-office query. It is the same list whose cache
        ' Save and the portal completion handler clear.
        Return MSTInfoList.GetMSTInfoList
    End Function

#End Region
End Class
End Namespace
