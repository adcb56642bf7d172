' Holds one budget value row as an editable CSLA business object. Its setters normalise and round
' input, and its validation rules combine a fixed set with per-field entries read from a class
' schema. Its data portal methods read, insert, update and delete rows in velvatix_WBI_BUDGET,
' scoped by _DTB and _SITE. A PropertyChanged handler, attached on deserialisation, keeps the
' transaction amount, base amount and conversion rate in step through a cached currency converter.
' Save reconciles WbsId with BudgetCode before checking dirtiness and validity, and Approve and
' ZClear lock the record, stamp the approval fields and save.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PCM

	''' <summary>
	''' Budget Item Value business object (editable root object).
	''' </summary>
    <Serializable()>
    Partial Public Class BIV
		Inherits Csla.BusinessBase(Of BIV)
        Implements velvatix.Helper.IGenPartObject, IComparable, ICurrencyConvertable, IDocLink

#Region " << PCMINGATE >> "

        Private _DTB As String
        Private _SITE As String
        Friend Const _REC_TYPE As String = "B"

        ''' <summary>
        ''' Row identity. It is zero on objects made by BlankBIV, NewBudgetItemValue and the clone
        ''' methods until DataPortal_Insert assigns the next number.
        ''' </summary>
        Private _id As Integer
        Private _wbsId As String
        Private _budgetCode As String
        Private _referenceNo As String
        Private _descriptn As String
        Private _apprStatus As String
        ''' <summary>
        ''' Date-like fields are exposed as text through .Text, loaded from integer columns in
        ''' FetchObject and written back through DBValue.
        ''' </summary>
        Private _apprDate As SmartDate
        Private _apprNotes As String
        Private _apprBy As String
        Private _effectiveDate As SmartDate
        ''' <summary>
        ''' Period is handled like the dates: text in properties, integer column on fetch, DBValue
        ''' on write.
        ''' </summary>
        Private _period As SmartPeriod
        Private _convCode As String
        ''' <summary>
        ''' Amount in the currency named by _convCode. _amount below holds the base amount the
        ''' handler derives from it with the conversion rate.
        ''' </summary>
        Private _transAmount As SmartFloat
        Private _amount As SmartFloat
        ''' <summary>
        ''' Kept non-negative: the setter, the handler and the getter all pass it through Math.Abs.
        ''' </summary>
        Private _convRate As Decimal
        ''' <summary>
        ''' Extra value boxes. They are not rounded, but AmountValidation counts them when checking
        ''' that at least one value was entered.
        ''' </summary>
        Private _value1 As SmartFloat
        Private _value2 As SmartFloat
        Private _value3 As SmartFloat
        Private _value4 As SmartFloat
        Private _value5 As SmartFloat
        ''' <summary>
        ''' Analysis codes AnalB0 to AnalB9. InsertAnalysisValidation may give each a live-code
        ''' lookup rule.
        ''' </summary>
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
        Private _entryBy As String
        Private _entryDate As SmartDate

#Region " << Business Methods >> "

        ''' <summary>
        ''' DataObjectField(True, True) marks Id as the key and identity for data binding. It is
        ''' read-only because only create, fetch, insert and cloning set it.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, True)> _
        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Each string setter follows one pattern. CanWriteProperty with True throws when writing
        ''' is not allowed, and Nothing becomes an empty string. Nothing changes when the value is
        ''' equal. Otherwise PropertyHasChanged marks the object dirty, reruns this property's rules
        ''' and raises PropertyChanged for BIV_PropertyChanged.
        ''' </summary>
        Public Property WbsId() As String
            Get
                Return _wbsId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WbsId", True)
                If value Is Nothing Then value = String.Empty
                If Not _wbsId.Equals(value) Then
                    _wbsId = value
                    PropertyHasChanged("WbsId")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Looks up the WBI entry for the current _wbsId. Save and the factories use its WbsCode to
        ''' fill _budgetCode.
        ''' </summary>
        Public Function GetWbsInfo() As WBIInfo
            Return WBIInfoList.GetWBIInfo(_wbsId)
        End Function

        ''' <summary>
        ''' Save overwrites this with the code of the WBI entry whenever WbsId is set, so an edited
        ''' code only sticks when WbsId is empty.
        ''' </summary>
        Public Property BudgetCode() As String
            Get
                Return _budgetCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("BudgetCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _budgetCode.Equals(value) Then
                    _budgetCode = value
                    PropertyHasChanged("BudgetCode")
                End If
            End Set
        End Property

        Public Property ReferenceNo() As String
            Get
                Return _referenceNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ReferenceNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _referenceNo.Equals(value) Then
                    _referenceNo = value
                    PropertyHasChanged("ReferenceNo")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The approval fields are read-only here; Approve, ZClear and CloneBIV change them by
        ''' writing the fields directly.
        ''' </summary>
        Public ReadOnly Property ApprStatus() As String
            Get
                Return _apprStatus
            End Get
        End Property

        Public ReadOnly Property ApprDate() As String
            Get
                Return _apprDate.Text
            End Get
        End Property

        Public ReadOnly Property ApprNotes() As String
            Get
                Return _apprNotes
            End Get
        End Property

        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property

        ''' <summary>
        ''' The SmartDate is compared with the incoming text before it is replaced. A change raises
        ''' EffectiveDate, and the handler then recomputes Period from the new date.
        ''' </summary>
        Public Property EffectiveDate() As String
            Get
                Return _effectiveDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EffectiveDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _effectiveDate.Equals(value) Then
                    _effectiveDate.Text = value
                    PropertyHasChanged("EffectiveDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting this by hand works, but a later EffectiveDate change overwrites it with the
        ''' period derived from that date.
        ''' </summary>
        Public Property Period() As String
            Get
                Return _period.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Period", True)
                If value Is Nothing Then value = String.Empty
                If Not _period.Equals(value) Then
                    _period.Text = value
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A change makes the handler reset ConvRate to the converter's default rate and zero both
        ''' Amount and TransAmount, so amounts must be re-entered after picking a currency.
        ''' </summary>
        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ConvCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The text is parsed into the SmartFloat and then rounded by RoundOA for the current
        ''' ConvCode. The getter formats with two decimals. The change event then recomputes Amount
        ''' from TransAmount and ConvRate.
        ''' </summary>
        Public Property TransAmount() As String
            Get
                Return _transAmount.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransAmount", True)
                If value Is Nothing Then value = String.Empty
                If Not _transAmount.Equals(value) Then
                    _transAmount.Text = value
                    _transAmount.Float = _transAmount.Float.RoundOA(ConvCode)
                    PropertyHasChanged("TransAmount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rounded by RoundBA, which takes no currency. The handler either derives TransAmount when
        ''' it is zero, or recalculates ConvRate from both amounts when TransAmount is already set.
        ''' </summary>
        Public Property Amount() As String
            Get
                Return _amount.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Amount", True)
                If value Is Nothing Then value = String.Empty
                If Not _amount.Equals(value) Then
                    _amount.Text = value
                    _amount.Float = _amount.Float.RoundBA()
                    PropertyHasChanged("Amount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Equals compares the raw stored rate with the incoming value before Math.Abs. Setting
        ''' -1.5 while 1.5 is stored therefore still stores 1.5 and raises ConvRate, which makes the
        ''' handler recompute the amounts.
        ''' </summary>
        Public Property ConvRate() As Decimal
            Get
                Return Math.Abs(_convRate)
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty("ConvRate", True)
                If Not _convRate.Equals(value) Then
                    _convRate = Math.Abs(value)
                    PropertyHasChanged("ConvRate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Value1 to Value5 store the parsed text without rounding. Their changes recheck the
        ''' Amount rules through AddDependantProperty, so the at-least-one-value message updates as
        ''' any box changes.
        ''' </summary>
        Public Property Value1() As String
            Get
                Return _value1.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value1", True)
                If value Is Nothing Then value = String.Empty
                If Not _value1.Equals(value) Then
                    _value1.Text = value
                    PropertyHasChanged("Value1")
                End If
            End Set
        End Property

        Public Property Value2() As String
            Get
                Return _value2.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value2", True)
                If value Is Nothing Then value = String.Empty
                If Not _value2.Equals(value) Then
                    _value2.Text = value
                    PropertyHasChanged("Value2")
                End If
            End Set
        End Property

        Public Property Value3() As String
            Get
                Return _value3.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value3", True)
                If value Is Nothing Then value = String.Empty
                If Not _value3.Equals(value) Then
                    _value3.Text = value
                    PropertyHasChanged("Value3")
                End If
            End Set
        End Property

        Public Property Value4() As String
            Get
                Return _value4.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value4", True)
                If value Is Nothing Then value = String.Empty
                If Not _value4.Equals(value) Then
                    _value4.Text = value
                    PropertyHasChanged("Value4")
                End If
            End Set
        End Property

        Public Property Value5() As String
            Get
                Return _value5.Float.ToFormatedStr(2)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value5", True)
                If value Is Nothing Then value = String.Empty
                If Not _value5.Equals(value) Then
                    _value5.Text = value
                    PropertyHasChanged("Value5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalB0 to AnalB9 store trimmed-free text as given; trimming happens only when parameters
        ''' are built for the database.
        ''' </summary>
        Public Property AnalB0() As String
            Get
                Return _analB0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB0", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB0.Equals(value) Then
                    _analB0 = value
                    PropertyHasChanged("AnalB0")
                End If
            End Set
        End Property

        Public Property AnalB1() As String
            Get
                Return _analB1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB1", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB1.Equals(value) Then
                    _analB1 = value
                    PropertyHasChanged("AnalB1")
                End If
            End Set
        End Property

        Public Property AnalB2() As String
            Get
                Return _analB2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB2", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB2.Equals(value) Then
                    _analB2 = value
                    PropertyHasChanged("AnalB2")
                End If
            End Set
        End Property

        Public Property AnalB3() As String
            Get
                Return _analB3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB3", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB3.Equals(value) Then
                    _analB3 = value
                    PropertyHasChanged("AnalB3")
                End If
            End Set
        End Property

        Public Property AnalB4() As String
            Get
                Return _analB4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB4", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB4.Equals(value) Then
                    _analB4 = value
                    PropertyHasChanged("AnalB4")
                End If
            End Set
        End Property

        Public Property AnalB5() As String
            Get
                Return _analB5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB5", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB5.Equals(value) Then
                    _analB5 = value
                    PropertyHasChanged("AnalB5")
                End If
            End Set
        End Property

        Public Property AnalB6() As String
            Get
                Return _analB6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB6", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB6.Equals(value) Then
                    _analB6 = value
                    PropertyHasChanged("AnalB6")
                End If
            End Set
        End Property

        Public Property AnalB7() As String
            Get
                Return _analB7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB7", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB7.Equals(value) Then
                    _analB7 = value
                    PropertyHasChanged("AnalB7")
                End If
            End Set
        End Property

        Public Property AnalB8() As String
            Get
                Return _analB8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB8", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB8.Equals(value) Then
                    _analB8 = value
                    PropertyHasChanged("AnalB8")
                End If
            End Set
        End Property

        Public Property AnalB9() As String
            Get
                Return _analB9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalB9", True)
                If value Is Nothing Then value = String.Empty
                If Not _analB9.Equals(value) Then
                    _analB9 = value
                    PropertyHasChanged("AnalB9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Entry fields are set on fetch and by CloneBIV. The ENTRY_DATE sent to the database comes
        ''' from today's date, not from _entryDate.
        ''' </summary>
        Public Property EntryBy() As String
            Get
                Return _entryBy
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EntryBy", True)
                If value Is Nothing Then value = String.Empty
                If Not _entryBy.Equals(value) Then
                    _entryBy = value
                    PropertyHasChanged("EntryBy")
                End If
            End Set
        End Property

        Public Property EntryDate() As String
            Get
                Return _entryDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EntryDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _entryDate.Equals(value) Then
                    _entryDate.Text = value
                    PropertyHasChanged("EntryDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CSLA uses this value for identity comparisons and ToString. The id is zero-padded to
        ''' eight digits, so 42 gives "00000042" and a new object gives "00000000".
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0:00000000}", _id)
        End Function

        ''' <summary>
        ''' The other object is turned to text, trimmed and parsed, with Nz supplying 0 as the
        ''' fallback. Both " 42 " and "00000042" compare as 42, so comparing against 17 returns 1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim idText As String = IDObject.ToString
            Dim otherId As Integer = CInt(StrUtilities.Nz(idText.Trim, 0))
            If _id < otherId Then
                Return -1
            ElseIf _id > otherId Then
                Return 1
            Else
                Return 0
            End If
        End Function

#Region " << Shared >> "

        ''' <summary>
        ''' Adds the absolute values of all seven amounts, so +5 and -5 do not cancel. If the sum is
        ''' zero, the description is set and the function ends without Return, giving False and a
        ''' broken rule. For example, Value3 = -5 with everything else zero sums to 5 and passes.
        ''' </summary>
        Private Shared Function AmountValidation(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim p As BIV = CType(target, BIV)
            If Math.Abs(p._amount.Float) + _
                Math.Abs(p._transAmount.Float) + _
                Math.Abs(p._value1.Float) + _
                Math.Abs(p._value2.Float) + _
                Math.Abs(p._value3.Float) + _
                Math.Abs(p._value4.Float) + _
                Math.Abs(p._value5.Float) = decimal.Zero Then
                e.Description = ResStr("You must enter value to atleast one of value boxes.")
            Else
                Return True

            End If
        End Function

        ''' <summary>
        ''' Removes "Anal" from the property name, so "AnalB3" is looked up as "B3" in
        ''' LA.NDInfoList. A live-code rule at priority 2 is added only when that code exists;
        ''' otherwise the field gets no lookup rule here.
        ''' </summary>
        Private Sub InsertAnalysisValidation(ByVal NCode As String)
            If Not LA.NDInfoList.ContainsCode(NCode.Replace("Anal", String.Empty)) Then Exit Sub
            ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, NCode, 2)
        End Sub

        ''' <summary>
        ''' BudgetCode must be non-empty and known to WBIInfoList. Period and EffectiveDate are
        ''' checked by LA.LDInfo. The amount rule sits on Amount alone, and the dependant-property
        ''' links rerun it whenever any other value box or TransAmount changes.
        ''' </summary>
        Private Sub AddSharedCommonRules()

            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "BudgetCode")
            ValidationRules.AddRule(AddressOf WBIInfoList.ContainsBudgetCode, "BudgetCode")

            ValidationRules.AddRule(AddressOf LA.LDInfo.ContainsValidPeriod, "Period")
            ValidationRules.AddRule(AddressOf LA.LDInfo.ContainsValidDate, "EffectiveDate")

            ValidationRules.AddRule(AddressOf AmountValidation, "Amount")

            ValidationRules.AddDependantProperty("Value1", "Amount")
            ValidationRules.AddDependantProperty("Value2", "Amount")
            ValidationRules.AddDependantProperty("Value3", "Amount")
            ValidationRules.AddDependantProperty("Value4", "Amount")
            ValidationRules.AddDependantProperty("Value5", "Amount")
            ValidationRules.AddDependantProperty("TransAmount", "Amount")

            InsertAnalysisValidation("AnalB0")
            InsertAnalysisValidation("AnalB1")
            InsertAnalysisValidation("AnalB2")
            InsertAnalysisValidation("AnalB3")
            InsertAnalysisValidation("AnalB4")
            InsertAnalysisValidation("AnalB5")
            InsertAnalysisValidation("AnalB6")
            InsertAnalysisValidation("AnalB7")
            InsertAnalysisValidation("AnalB8")
            InsertAnalysisValidation("AnalB9")

        End Sub

#End Region

		''' <summary>
		''' Fixed rules come first. Then each schema field adds StringRequired at priority 0, a
		''' regex match at priority 1 and a live-code lookup at priority 2, so format checks rank
		''' ahead of lookups.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            For Each fld As BusinessRules.ClassField In BusinessRules.ClassSchema(Of BIV)._fieldList

                If fld.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                        New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If

                ' AnalB0 to AnalB9 are excluded because InsertAnalysisValidation already gives
                ' them their lookup rule, which avoids registering it twice.
                If CATMAPInfoList.ContainsCode(fld.FieldName) AndAlso Not SpcExtensions.MatchesRegExp(fld.FieldName, "AnalB[0-9]", True) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
                End If

            Next

			MyBase.AddBusinessRules()
		End Sub

#End Region

#Region " << Factory Methods >> "

		''' <summary>
		''' Factory method. Creates a new <see cref="BIV" /> object blank
		''' </summary>
        Public Shared Function BlankBIV() As BIV
            ' Uses the constructor directly, skipping DataPortal_Create, so _id stays zero and no
            ' rules have been checked yet.
            Return New BIV
		End Function

		''' <summary>
		''' Factory method. Creates a new <see cref="BIV" /> object.
		''' </summary>
		''' <returns>A reference to the fetched <see cref="BIV" /> object.</returns>
		''' <remarks>Return New BIV with all default values!!!</remarks>
        Public Shared Function NewBIV(ByVal pId As String) As BIV
            ' Criteria parses pId into an integer. DataPortal_Create is marked RunLocal, so it
            ' runs on the client. Checking rules again afterwards makes broken rules visible as
            ' soon as the caller gets the object.
            NewBIV = Csla.DataPortal.Create(Of BIV)(New Criteria(pId))
            Call NewBIV.ValidationRules.CheckRules()
        End Function

        Public Shared Function NewBO(ByVal ID As String) As BIV
            ' Trims the id before it reaches Criteria, which parses it with SmartInt32.
            Return BIV.NewBIV(ID.Trim)
        End Function

		''' <summary>
		''' Factory method. Loads a <see cref="BIV" /> object from the database.
		''' </summary>
		''' <remarks>return full object with all values</remarks>
        Public Shared Function GetBIV(ByVal pId As String) As BIV
            ' FetchObject does not read a budget code, so after the fetch it is derived from the
            ' WBI entry. It is written to the field so the fetched object is not marked dirty.
            GetBIV = Csla.DataPortal.Fetch(Of BIV)(New Criteria(pId))
            Dim wbiInf As WBIInfo = GetBIV.GetWbsInfo
            GetBIV._budgetCode = GetBIV.GetWbsInfo.WbsCode
        End Function

        Public Shared Function GetBO(ByVal ID As String) As BIV
            Return BIV.GetBIV(ID.Trim)
        End Function

		''' <summary>
		''' Factory method. Delete a <see cref="BIV" /> object from the database.
		''' </summary>
		''' <param name="pId">Criteria.</param>
        Public Shared Sub DeleteBIV(ByVal pId As String)
            ' Routes through the data portal to DataPortal_Delete with the parsed id, without
            ' loading the object first.
            Csla.DataPortal.Delete(New Criteria(pId))
		End Sub

        ''' <summary>
        ''' WbsId takes precedence and supplies the budget code. Without it, the budget code is
        ''' mapped back to a WbsId through the code dictionary, and an unknown code leaves _wbsId
        ''' unchanged. The rules are rechecked because these fields were written without their
        ''' setters.
        ''' </summary>
        Private Sub Convert_WBI_BudgetCode()
            If Not String.IsNullOrEmpty(_wbsId) Then
                Dim wbiInfo As WBIInfo = GetWbsInfo()
                _budgetCode = wbiInfo.WbsCode
            ElseIf Not String.IsNullOrEmpty(_budgetCode) Then
                If WBIInfoList.GetWBICodeDic.ContainsKey(_budgetCode) Then _
                    _wbsId = WBIInfoList.GetWBICodeDic.Item(_budgetCode).WbsId
            End If
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The steps must run in this order. Reconciling first makes IsSavable reflect the derived
        ''' fields. A clean object raises a ValidationException with the NOTDIRTY text, and invalid
        ''' data stops with the broken rules listed. ApplyEdit closes any open edit level, which
        ''' CSLA requires before saving.
        ''' </summary>
        Public Overrides Function Save() As BIV
            Convert_WBI_BudgetCode()
            If Not IsDirty Then Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not IsSavable Then ExceptionThower.BusinessRuleStop(BrokenRulesCollection.ToString)

            Call ApplyEdit()
            Save = MyBase.Save

        End Function

        ''' <summary>
        ''' Only _wbsId is replaced. The copied budget code stays until Save reconciles it from the
        ''' new WbsId.
        ''' </summary>
        Public Function CloneBIV(ByVal pWbsId As String) As BIV
            CloneBIV = CloneBIV()
            CloneBIV._wbsId = pWbsId

        End Function

        Public Function CloneBIV() As BIV
            ' Clone copies the object through serialisation, so the copy also runs OnDeserialized
            ' and gets its own handler. Resetting the id and marking it new makes Save insert it
            ' under a newly numbered id, with approvals cleared and the current user as the entry
            ' user.
            CloneBIV = Me.Clone
            CloneBIV._id = 0
            CloneBIV._apprStatus = String.Empty
            CloneBIV._apprNotes = String.Empty
            CloneBIV._apprDate.Text = String.Empty
            CloneBIV._apprBy = String.Empty
            CloneBIV._entryBy = Context.velvatixContext.CurrentUserCode
            CloneBIV.MarkNew()
            CloneBIV.ApplyEdit()
        End Function

        Public Shared Function NewBudgetItemValue(ByVal pWBI As String) As BIV
            ' The integer 0 is passed where NewBIV expects a string, giving an id of 0. WbsId goes
            ' through its setter, which marks the object dirty, while the budget code is written
            ' straight from the WBI entry.
            NewBudgetItemValue = BIV.NewBIV(0)
            NewBudgetItemValue.WbsId = pWBI
            Dim wbiInfo As WBIInfo = NewBudgetItemValue.GetWbsInfo
            NewBudgetItemValue._budgetCode = wbiInfo.WbsCode
        End Function
#Region " << Methods >> "

        ''' <summary>
		''' Load default values for new Entity objects
		''' </summary>
        <Csla.RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            ' Only the id comes from the criteria. Every other field keeps its initial value, and
            ' the rules run at once so the new object reports what is missing.
            _id = criteria._id
            ValidationRules.CheckRules()
		End Sub

#Region " << Data Access >> "

		''' <summary>
		''' Called when fetching an <see cref="BIV" /> object.
		''' </summary>
		''' <remarks>put actual data to the container</remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' The query is limited to this object's _DTB, _SITE and record type. Only the first
            ' row read is loaded into the object.
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using c As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    With c
                        .CommandText = <Script><![CDATA[SELECT * FROM velvatix_WBI_BUDGET WHERE DTB=']]><%= _DTB %><![CDATA[' AND SITE=']]><%= _SITE %><![CDATA[' AND REC_TYPE=']]><%= _REC_TYPE %><![CDATA[' AND ID=']]><%= criteria._id %><![CDATA[']]></Script>.Value.Trim

                        Using dr As New Csla.Data.SafeDataReader(c.ExecuteReader)
                            dr.Read()
                            FetchObject(dr)
                        End Using

                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' SafeDataReader returns empty strings and zeros for null columns, so the trims do not
        ''' fail on nulls. Integer date and period columns and decimal amounts are assigned to the
        ''' Smart types through their .Text.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            With dr
                _id = .GetInt32("ID")
                _wbsId = .GetString("WBS_ID").Trim
                _referenceNo = .GetString("REFERENCE_NO").Trim
                _descriptn = .GetString("DESCRIPTN").Trim
                _apprStatus = .GetString("APPR_STATUS").Trim
                _apprDate.Text = .GetInt32("APPR_DATE")
                _apprNotes = .GetString("APPR_NOTES").Trim
                _apprBy = .GetString("APPR_BY").Trim
                _effectiveDate.Text = .GetInt32("EFFECTIVE_DATE")
                _period.Text = .GetInt32("PERIOD")
                _amount.Text = .GetDecimal("AMOUNT")
                _transAmount.Text = .GetDecimal("TRANS_AMOUNT")
                _convCode = .GetString("CONV_CODE").Trim
                _convRate = .GetDecimal("CONV_RATE")
                _value1.Text = .GetDecimal("VALUE_1")
                _value2.Text = .GetDecimal("VALUE_2")
                _value3.Text = .GetDecimal("VALUE_3")
                _value4.Text = .GetDecimal("VALUE_4")
                _value5.Text = .GetDecimal("VALUE_5")
                _analB0 = .GetString("ANAL_B0").Trim
                _analB1 = .GetString("ANAL_B1").Trim
                _analB2 = .GetString("ANAL_B2").Trim
                _analB3 = .GetString("ANAL_B3").Trim
                _analB4 = .GetString("ANAL_B4").Trim
                _analB5 = .GetString("ANAL_B5").Trim
                _analB6 = .GetString("ANAL_B6").Trim
                _analB7 = .GetString("ANAL_B7").Trim
                _analB8 = .GetString("ANAL_B8").Trim
                _analB9 = .GetString("ANAL_B9").Trim
                _entryBy = .GetString("ENTRY_BY").Trim
                _entryDate.Text = .GetInt32("ENTRY_DATE")
            End With
        End Sub

		''' <summary>
		''' Called when inserting an <see cref="BIV" /> object.
		''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            ' The new id is MAX(ID) plus one across all record types for this _DTB and _SITE. On
            ' an empty table the NULL maximum becomes 0 through DNz, giving 1, and a maximum of 57
            ' gives 58. The row is then written with the same procedure used for updates.
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using c As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    With c
                        .CommandText = <Script><![CDATA[SELECT MAX(ID) FROM velvatix_WBI_BUDGET WHERE DTB=']]><%= _DTB %><![CDATA[' AND SITE=']]><%= _SITE %><![CDATA[']]></Script>.Value.Trim()
                    End With
                    _id = CInt(StrUtilities.DNz(c.ExecuteScalar, 0)) + 1
                End Using
                Using c As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    c.CommandType = CommandType.StoredProcedure
                    c.CommandText = "velvatix_BIV_InsertUpdate"
                    AddInsertParameters(c)
                    c.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared by insert and update. Strings are trimmed, and Smart types send their DBValue.
        ''' ENTRY_DATE is always today's date, so every update also restamps it.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@ID", _id)
            cm.Parameters.AddWithValue("@REC_TYPE", _REC_TYPE)
            cm.Parameters.AddWithValue("@WBS_ID", _wbsId.Trim)
            cm.Parameters.AddWithValue("@REFERENCE_NO", _referenceNo.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@APPR_STATUS", _apprStatus.Trim)
            cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
            cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
            cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            cm.Parameters.AddWithValue("@EFFECTIVE_DATE", _effectiveDate.DBValue)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
            cm.Parameters.AddWithValue("@TRANS_AMOUNT", _transAmount.DBValue)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
            cm.Parameters.AddWithValue("@ANAL_B0", _analB0.Trim)
            cm.Parameters.AddWithValue("@ANAL_B1", _analB1.Trim)
            cm.Parameters.AddWithValue("@ANAL_B2", _analB2.Trim)
            cm.Parameters.AddWithValue("@ANAL_B3", _analB3.Trim)
            cm.Parameters.AddWithValue("@ANAL_B4", _analB4.Trim)
            cm.Parameters.AddWithValue("@ANAL_B5", _analB5.Trim)
            cm.Parameters.AddWithValue("@ANAL_B6", _analB6.Trim)
            cm.Parameters.AddWithValue("@ANAL_B7", _analB7.Trim)
            cm.Parameters.AddWithValue("@ANAL_B8", _analB8.Trim)
            cm.Parameters.AddWithValue("@ANAL_B9", _analB9.Trim)
            cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy.Trim)
            cm.Parameters.AddWithValue("@ENTRY_DATE", Today.ToSunDate)
        End Sub

		''' <summary>
		''' Called when updating an <see cref="BIV" /> object.
		''' </summary>
        Protected Overrides Sub DataPortal_Update()
            ' Sends exactly the same parameters as the insert, including the existing _id, to the
            ' same procedure.
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using c As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    c.CommandType = CommandType.StoredProcedure
                    c.CommandText = "velvatix_BIV_InsertUpdate"
                    AddInsertParameters(c)
                    c.ExecuteNonQuery()
                End Using
            End Using
        End Sub

		''' <summary>
		''' Self deletion. Immediate delete on db. Use with care.
		''' </summary>
		''' <remarks>unless you are very sure, override to hide</remarks>
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' The integer id goes into Criteria's string constructor and is parsed back, ending in
            ' the same delete path as DeleteBIV.
            DataPortal_Delete(New Criteria(_id))
		End Sub

		''' <summary>
		''' Called when deleting an <see cref="BIV" /> object.
		''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            ' The delete matches _DTB, _SITE and ID only; the record type is not part of the
            ' filter.
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using c As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    With c
                        .CommandText = <Script><![CDATA[DELETE velvatix_WBI_BUDGET WHERE DTB=']]><%= _DTB %><![CDATA[' AND SITE=']]><%= _SITE %><![CDATA[' AND ID=']]><%= criteria._id %><![CDATA[']]></Script>.Value.Trim
                    End With
                    c.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Returns early unless running in the server execution location, so the BIVInfoList cache
        ''' is cleared only by server-side portal calls after create, fetch, save or delete.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation <> Csla.ApplicationContext.ExecutionLocations.Server Then Return
            BIVInfoList.InvalidateCache()
        End Sub

#End Region

#End Region

#Region " << Common Queries >> "

        ''' <summary>
        ''' Testing if existed
        ''' </summary>
        ''' <param name="pId"></param>
        ''' <returns></returns>
        ''' <remarks>Do not use if it's costly</remarks>
        Public Shared Function Exists(ByVal pId As String) As Boolean
            ' Answers from BIVInfoList rather than querying the table, so it reflects whatever
            ' that list currently holds.
            Return BIVInfoList.ContainsCode(pId)
        End Function

        ''' <summary>
        ''' Testing if duplicated unique keys found
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This normally is extremely costly</remarks>
        Public Shared Function KeyDuplicated(ByVal pId As String) As Boolean
            ' Counts rows for the current context's BE code and site, not for _DTB and _SITE.
            ' Single quotes in pId are doubled so the id stays inside the SQL literal, and any
            ' count above zero means the id is already used.
            KeyDuplicated = SQLCommander.GetScalarInteger(<Script><![CDATA[SELECT COUNT(*) FROM velvatix_WBI_BUDGET WHERE DTB=']]><%= Context.velvatixContext.CurrentBECode %><![CDATA[' AND SITE=']]><%= Context.velvatixContext.MySite %><![CDATA[' AND ID=']]><%= Replace(pId, "'", "''") %><![CDATA[']]></Script>.Value.Trim, "") > 0
        End Function
#End Region

#Region " << IGenPartObject - General BO handling >> "

        ''' <summary>
        ''' newId is ignored. The result is the copy from CloneBIV, with id 0 and cleared approvals.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Return CloneBIV()
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Returned in this order, with "|" entries between the groups of commands.
        ''' </summary>
        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            Return New String() { _
                "Create", _
                "Amend", _
                "Examine", _
                "Delete", _
                "Copy", _
                "TransferIn", _
                "TransferOut", _
                "|", _
                "Approve", _
                "|", _
                "Document"}
        End Function

        ''' <summary>
        ''' The full type name of BIV, with namespace. myName applies Leaf to the same string.
        ''' </summary>
        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(BIV).ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            Return GetType(BIV).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            Return BIVInfoList.GetBIVInfoList
        End Function
        'this property only exists for compatible with ICurrencyConverter interface
        Public Property AccntCode As String Implements ICurrencyConvertable.AccntCode
            Get
                Return "dummy"
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        ''' <summary>
        ''' SDate and SPeriod hand out the live effective date and period fields as
        ''' ICurrencyConvertable requires. GetConverter receives this object as that interface.
        ''' </summary>
        Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
            Return _effectiveDate
        End Function

        Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
            Return _period
        End Function

        ''' <summary>
        ''' Cached converter. It is rebuilt when none exists yet or when its trimmed CurrencyCode no
        ''' longer matches the trimmed _convCode, so a ConvCode change gets a fresh converter on
        ''' next access.
        ''' </summary>
        Private _converter As LA.ICurrencyConverter
        Public ReadOnly Property CurrencyConverter As LA.ICurrencyConverter
            Get
                If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then
                    _converter = LA.CNInfoList.GetConverter(_convCode, Me)
                End If
                Return _converter
            End Get
        End Property

#End Region

#Region "Business"

        ''' <summary>
        ''' Event handlers are not carried through serialisation, so the amount handler is attached
        ''' again each time an object is rebuilt, including copies made by Clone.
        ''' </summary>
        Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.OnDeserialized(context)
            AddHandler Me.PropertyChanged, AddressOf BIV_PropertyChanged
        End Sub

        ''' <summary>
        ''' Cascaded values are written to fields rather than through setters, so they raise no
        ''' further PropertyChanged and cannot loop; the one exception is Period, whose event has no
        ''' case here. Exceptions are logged and swallowed, which can leave some fields updated and
        ''' others not.
        ''' </summary>
        Private Sub BIV_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                Select Case e.PropertyName
                    Case "EffectiveDate"
                        ' Derives the period from the new effective date through its setter, so
                        ' the period rules also run.
                        Period = _effectiveDate.Date.ToSunPeriod
                    Case "ConvCode"
                        ' A new currency invalidates both amounts, so the rate restarts from the
                        ' converter's default.
                        _convRate = Math.Abs(CurrencyConverter.DefaultRate)
                        _amount.Float = decimal.Zero
                        _transAmount.Float = decimal.Zero

                    Case "TransAmount"

                        ' Rounds again with the current code, then derives the base amount from
                        ' the transaction amount and the stored rate.
                        _transAmount.Float = _transAmount.Float.RoundOA(_convCode)
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)

                    Case "ConvRate"
                        ' If only the base amount is known, the transaction amount is derived from
                        ' it. Otherwise the base amount is recomputed from the transaction amount
                        ' at the new rate.
                        If _amount.Float <> decimal.Zero AndAlso _transAmount.Float = decimal.Zero Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                        End If
                    Case "Amount"
                        ' Fills in a missing transaction amount from the rate. When both amounts
                        ' exist, the rate is recomputed instead so that the two amounts stay
                        ' consistent.
                        If _transAmount.Float = decimal.Zero Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _convRate = Math.Abs(CurrencyConverter.SpotRate(_amount.Float, _transAmount.Float))
                        End If

                End Select

            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The comparison is an exact, case-sensitive match on "Approved"; any other status,
        ''' including empty, allows editing.
        ''' </summary>
        Public Sub CheckStatusBeforeEditing() '130509
            If _apprStatus = "Approved" Then ExceptionThower.BusinessRuleStop("Item has been approved. You can not edit it anymore")
        End Sub

        ''' <summary>
        ''' An already approved item is refused. Otherwise the lock is taken and currentLocker names
        ''' the holder when it fails. MarkDirty is needed because the fields are set directly, and
        ''' Save's NOTDIRTY check would stop it otherwise. Finally releases the lock even when Save
        ''' throws, though the changed fields stay on the object.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String) '130509

            If _apprStatus = "Approved" Then
                ExceptionThower.BusinessRuleStop("Item has been approved already")
            Else
                Dim currentLocker As String = String.Empty
                If LOCK.LockObject(Me, currentLocker) = True Then
                    Try
                    _apprStatus = "Approved"
                    _apprDate.Text = Today.ToSunDate
                    _apprBy = Context.velvatixContext.CurrentUserCode
                    _apprNotes = pNotes
                    MarkDirty()
                    Save()
                    Finally
                    LOCK.UnLock(Me)
                    End Try
                Else
                    ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", currentLocker)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Empties the status so the item can be edited again, while still stamping today's date,
        ''' the current user and the note "Clear" in the approval fields. It uses the same lock,
        ''' MarkDirty and Save sequence as Approve.
        ''' </summary>
        Public Sub ZClear()
            Dim currentLocker As String = String.Empty
            If LOCK.LockObject(Me, currentLocker) = True Then
                Try
                _apprStatus = String.Empty
                _apprDate.Text = Today.ToSunDate
                _apprBy = Context.velvatixContext.CurrentUserCode
                _apprNotes = "Clear"
                MarkDirty()
                Save()
                Finally
                LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", currentLocker)
            End If
        End Sub

#End Region

#Region " IDoclink "

        ''' <summary>
        ''' Joins the transaction type and reference number with "#"; ReferenceNo "R-7" gives
        ''' "BIV#R-7".
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType, _referenceNo)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "BIV"
        End Function

#End Region

        ''' <summary>
        ''' Carries the parsed integer id to DataPortal_Create, DataPortal_Fetch and
        ''' DataPortal_Delete. Its constructor takes text and converts it through SmartInt32.Parse.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _id As Integer
            Public Sub New(ByVal pId As String)
                _id = SmartInt32.Parse(pId).Int
            End Sub
        End Class

#End Region

#End Region

    End Class

End Namespace
