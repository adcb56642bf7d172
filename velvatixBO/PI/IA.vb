' Represents one stock movement line as a CSLA business object that is loaded from a data reader,
' edited through guarded properties and saved through stored procedures named after the parent
' list's database code. Every PropertyChanged event runs through IA_PropertyChanged, which
' dispatches to the Step methods so that quantity, unit costs, value fields, transaction amount,
' conversion rate and base amount stay consistent with one another. AllocateMe pairs an issue line
' with receipt lines: it splits lines with SplitIA, joins each pair with Match and collects the
' results in an IAList posting list, which it saves when it created that list itself. Shared
' helpers compute average cost per root location from summed movement rows, and GetVariable feeds
' the expression evaluator that builds document-link references.
Imports velvatix.Helper
Imports System.Text
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA
Imports velvatix.BO.PB
Imports velvatix.BO.DM
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Linq

Namespace PI
<Serializable()> _
Partial Public Class IA
    Inherits BusinessBase(Of IA)
    Implements ICurrencyConvertable, iVariableBag
    Implements ILockable
    Implements IDocLink
    Implements velvatix.Helper.IXML

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Resource keys passed to SatResourceProxy.ResStr; the too-big key is raised by Split and
    ''' SplitIA when the requested quantity exceeds the line's absolute quantity.
    ''' </summary>
    Private Const STR_IA_SPLIT_NOT_ALLOWED As String = "IA_SPLIT_NOT_ALLOWED"
    Private Const STR_IA_SPLIT_AMOUNT_TOO_BIG As String = "IA_SPLIT_AMOUNT_TOO_BIG"

    Private _recType As String
    Private _mvmntRef As String
    ''' <summary>
    ''' Line number within the movement reference, held as a string; together with _mvmntRef it
    ''' forms the identity from GetIdValue and the allocation cross-reference that Match writes.
    ''' </summary>
    Friend _mvmntLine As String
    Private _mmKeyId As String
    Private _location As String
    Private _itemCode As String
    Private _mvmntDate As SmartDate
    Private _sequence As Integer
    Private _status As String
    ''' <summary>
    ''' The value "R" makes SQuantity positive and Received non-zero; "I" makes Issued non-zero and
    ''' is the only value AllocateMe will allocate.
    ''' </summary>
    Friend _riInd As String
    Private _batchNo As String
    Private _batchLine As String
    Private _recptRef As String
    ''' <summary>
    ''' The quantity and the three values below may be stored signed, so StdValue and AveValue
    ''' return absolute amounts and the unit-cost getters divide by quantity inside Math.Abs.
    ''' </summary>
    Friend _quantity As SmartFloat
    Friend _stdValue As SmartFloat
    Friend _latValue As SmartFloat
    Friend _aveValue As SmartFloat
    ''' <summary>
    ''' Formatted as "yyyy-ppp" by Period and used for currency conversion and for the closed-period
    ''' lock check.
    ''' </summary>
    Private _period As SmartPeriod
    Private _units As String
    Private _mvmntType As String
    ''' <summary>
    ''' Flag strings read by UpdtePhys and UpdteOrdr through a "Y" pattern match.
    ''' </summary>
    Private _updtePhys As String
    Private _updteOrdr As String
    Private _allocRef As String
    Private _auditDate As SmartDate
    Private _serialIdx As String
    ''' <summary>
    ''' A value of "Y" (any case) makes IsInterfaced true, and every value setter that calls
    ''' CheckValueIsAmendable then refuses the change.
    ''' </summary>
    Private _linkedText As String
    ''' <summary>
    ''' Overwritten with the current user code whenever ItemCode is changed.
    ''' </summary>
    Private _idEntered As String
    Private _idAlloc As String
    Private _accntCode As String
    Private _assetCode As String
    Private _assetSub As String
    Private _analM0 As String
    Private _analM1 As String
    Private _analM2 As String
    Private _analM3 As String
    Private _analM4 As String
    Private _analM5 As String
    Private _analM6 As String
    Private _analM7 As String
    Private _analM8 As String
    Private _analM9 As String
    Private _origLineNo As String
    Private _poValue As Decimal

    ''' <summary>
    ''' Friend fields so other types in the assembly can fill them; the matching public properties
    ''' only read them.
    ''' </summary>
    Friend _analDescM0 As String
    Friend _analDescM1 As String
    Friend _analDescM2 As String
    Friend _analDescM3 As String
    Friend _analDescM4 As String
    Friend _analDescM5 As String
    Friend _analDescM6 As String
    Friend _analDescM7 As String
    Friend _analDescM8 As String
    Friend _analDescM9 As String
    ''' <summary>
    ''' Passed to Match by AllocateMe; when True, an allocated issue line takes over the receipt
    ''' line's ten analysis codes.
    ''' </summary>
    Public _CopyMCodesWhenAllocate As Boolean


    ''' <summary>
    ''' Set only by NewTotalLine; on a total line, Descriptn, Received and Issued return the totals
    ''' instead of values derived from the item and quantity.
    ''' </summary>
    Friend _isTotalLine As Boolean
    Private _totalR As Decimal
    Private _totalI As Decimal

    ''' <summary>
    ''' DataObjectField(True, False) marks the batch number as a key column that is not an identity.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BatchNo() As String
        Get
            ' With True as the second argument, CSLA throws when the current user may not read the
            ' property instead of returning False.
            CanReadProperty("BatchNo", True)
            Return _batchNo
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BatchLine() As String
        Get
            CanReadProperty("BatchLine", True)
            Return _batchLine
        End Get
    End Property

    Public ReadOnly Property MvmntRef() As String
        Get
            Return _mvmntRef
        End Get
    End Property

    Public ReadOnly Property MvmntLine() As String
        Get
            CanReadProperty("MvmntLine", True)
            Return _mvmntLine
        End Get
    End Property

    Public Property Location() As String
        Get
            CanReadProperty("Location", True)
            Return _location
        End Get
        Set(ByVal value As String)
            ' Throws on an interfaced line before anything else is checked.
            CheckValueIsAmendable()
            ' Null, empty and unchanged values are ignored, so Location cannot be cleared here and
            ' a no-op raises no change event.
            If String.IsNullOrEmpty(value) OrElse _location = value Then Exit Property
            _location = value
            PropertyHasChanged("Location")
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            CanReadProperty("ItemCode", True)
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If String.IsNullOrEmpty(value) OrElse _itemCode = value Then Exit Property
            _itemCode = value
            ' Recording the user before PropertyHasChanged means the entered-by code already holds
            ' the new user when the handler resets _units from the item's stock unit.
            _idEntered = Context.velvatixContext.CurrentUserCode
            PropertyHasChanged("ItemCode")
        End Set
    End Property

    Public Function GetItemInfo() As IRInfo
        ' Looks up the item record for the current item code each time; Split, Explodable and the
        ' I0–I9 variables all go through this lookup.
        Return IRInfoList.GetIRinfo(_itemCode)
    End Function

    Public ReadOnly Property Descriptn() As String
        Get
            ' A total line has no item, so it shows the localized "Total:" label instead.
            If _isTotalLine Then Return SatResourceProxy.ResStr("Total:")
            Return IRInfoList.GetDescription(_itemCode)
        End Get
    End Property

    Public Property MvmntDate() As String
        Get
            CanReadProperty("MvmntDate", True)
            Return _mvmntDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            ' Null becomes an empty string; assigning Text lets SmartDate parse the string into a
            ' date.
            value = StrUtilities.Nz(value, String.Empty)
            If _mvmntDate.Equals(value) Then Exit Property
            _mvmntDate.Text = value
            PropertyHasChanged("MvmntDate")
        End Set
    End Property

    Public Function GetMvmntDate() As velvatix.Helper.SmartDate
        Return _mvmntDate
    End Function

    Public Property Status() As String
        Get
            CanReadProperty("Status", True)
            Return _status
        End Get
        Friend Set(ByVal value As String)
            CanWriteProperty("Status", True)
            value = StrUtilities.Nz(value, String.Empty)
            If _status <> value Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    Public ReadOnly Property UpdtePhys() As Boolean
        Get
            Return _updtePhys.MatchesRegExp("Y", True)
        End Get
    End Property

    Public ReadOnly Property UpdteOrdr() As Boolean
        Get
            Return _updteOrdr.MatchesRegExp("Y", True)
        End Get
    End Property

    Public ReadOnly Property RiInd() As String
        Get
            CanReadProperty("RiInd", True)
            Return _riInd
        End Get
    End Property

    Public Property Quantity() As Decimal
        Get
            ' Returns the raw stored float, which may be negative; use SQuantity or AbsQuantity
            ' when the sign matters.
            Return _quantity.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            ' The comparison uses SQuantity, which is signed by _riInd, rather than the stored
            ' float; for an issue line holding 5, SQuantity is -5, so only an assignment of -5
            ' counts as unchanged.
            If SQuantity = value Then Exit Property
            _quantity.Float = value
            ' The change event makes IA_PropertyChanged recompute the standard and average values
            ' from the unit costs and then run Step1_Recal_Qty.
            PropertyHasChanged("Quantity")
        End Set
    End Property

    Public ReadOnly Property Received() As Decimal
        Get
            If IsTotalLine() Then Return _totalR
            ' Non-receipt lines report 0; IIf returns Object, which is converted back to Decimal.
            Return IIf(_riInd = "R", AbsQuantity(), 0)
        End Get
    End Property

    Public ReadOnly Property Issued() As Decimal
        Get
            If IsTotalLine() Then Return _totalI
            Return IIf(_riInd = "I", AbsQuantity(), 0)
        End Get
    End Property

    ''' <summary>
    ''' Used as the divisor when Split and SplitIA share values out in proportion to quantity.
    ''' </summary>
    Public Function AbsQuantity() As Decimal
        Return Math.Abs(_quantity.Float)
    End Function

    Public ReadOnly Property SQuantity() As Decimal
        Get
            ' The sign follows _riInd and not the stored sign: a stored -3 on an "R" line gives 3,
            ' and a stored 3 on an "I" line gives -3. Insert and update write this value, so the
            ' stored sign is normalised on save.
            Return IIf(_riInd = "R", Math.Abs(_quantity.Float), -1 * Math.Abs(_quantity.Float))
        End Get
    End Property

    Public Property Period() As String
        Get
            Return _period.ToString("yyyy-ppp")
        End Get
        Set(ByVal value As String)
            ' A blank value returns before the amendability check, so blanking the period never
            ' throws even on an interfaced line.
            If String.IsNullOrEmpty(value) Then Exit Property
            CheckValueIsAmendable()
            If _period.Equals(value) Then Exit Property
            _period.Text = value
            PropertyHasChanged("Period")
        End Set
    End Property

    Public Property Units() As String
        Get
            Return _units
        End Get
        Set(ByVal value As String)
            ' Unlike the value setters, Units does not call CheckValueIsAmendable.
            value = StrUtilities.Nz(value, String.Empty)
            If _units.Equals(value) Then Exit Property
            _units = value
            PropertyHasChanged("Units")
        End Set
    End Property

    Public ReadOnly Property MvmntType() As String
        Get
            Return _mvmntType
        End Get
    End Property

    Public Function MvmntTypeInfo() As MDInfo
        ' Looks up the movement type record; Explodable reads its ExplodeType.
        Return MDInfoList.GetMDinfo(_mvmntType)
    End Function

    Public Property AllocRef() As String
        Get
            Return _allocRef
        End Get
        Set(ByVal value As String)
            value = StrUtilities.Nz(value, String.Empty)
            If _allocRef.Equals(value) Then Exit Property
            _allocRef = value
            PropertyHasChanged("AllocRef")
        End Set
    End Property


    Public ReadOnly Property SerialIdx() As String
        Get
            CanReadProperty("SerialIdx", True)
            Return _serialIdx
        End Get
    End Property

    Public ReadOnly Property IdEntered() As String
        Get
            CanReadProperty("IdEntered", True)
            Return _idEntered
        End Get
    End Property

    Public ReadOnly Property IdAlloc() As String
        Get
            CanReadProperty("IdAlloc", True)
            Return _idAlloc
        End Get
    End Property

    ''' <summary>
    ''' Also serves as the account code that ICurrencyConvertable exposes to the currency converter.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            value = StrUtilities.Nz(value, String.Empty)
            If _accntCode.Equals(value) Then Exit Property
            _accntCode = value
            PropertyHasChanged("AccntCode")
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            CanReadProperty("AssetCode", True)
            Return _assetCode
        End Get
        Set(ByVal value As String)
            value = StrUtilities.Nz(value, String.Empty)
            If _assetCode.Equals(value) Then Exit Property
            _assetCode = value
            PropertyHasChanged("AssetCode")
        End Set
    End Property

    Public ReadOnly Property AssetSub() As String
        Get
            CanReadProperty("AssetSub", True)
            Return _assetSub
        End Get
    End Property

    Public ReadOnly Property OrigLineNo() As String
        Get
            CanReadProperty("OrigLineNo", True)
            Return _origLineNo
        End Get
    End Property

    Public ReadOnly Property PoValue() As Decimal
        Get
            CanReadProperty("PoValue", True)
            Return _poValue
        End Get
    End Property


    ''' <summary>
    ''' CSLA uses this for identity and equality; reference "ABC" with line "12" gives "ABC:12", and
    ''' a line split by Split gets a negated number, so its identity differs from the original's.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _mvmntRef, _mvmntLine)
    End Function

    Public Property RecptRef() As String
        Get
            CanReadProperty("RecptRef", True)
            Return _recptRef
        End Get
        Set(ByVal value As String)
            value = StrUtilities.Nz(value, String.Empty)
            If _recptRef.Equals(value) Then Exit Property
            _recptRef = value
            PropertyHasChanged("RecptRef")
        End Set
    End Property


    Public Property AuditDate() As String
        Get
            CanReadProperty("AuditDate", True)
            Return _auditDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            value = StrUtilities.Nz(value, String.Empty)
            If _auditDate.Equals(value) Then Exit Property
            _auditDate.Text = value
            PropertyHasChanged("AuditDate")
        End Set
    End Property

    Public Function GetAuditDate() As velvatix.Helper.SmartDate
        Return _auditDate
    End Function

    Public Property StdCost() As String
        Get
            ' The unit standard cost is derived lazily: when _val01 is zero and the quantity is
            ' not, it becomes |_stdValue / quantity| and is cached. For example, a standard value
            ' of -50 over quantity 10 caches 5. A true zero cost is recomputed on every read.
            If _val01.Float = 0 AndAlso _quantity.Float <> 0 Then _val01.Float = Math.Abs(_stdValue.Float / _quantity.Float)
            Return _val01.Float
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            ' Null becomes 0, and the string is parsed through the SmartFloat's Text.
            value = StrUtilities.Nz(value, 0)
            If _val01.Equals(value) Then Exit Property
            _val01.Text = value
            ' The handler then sets _stdValue to unit cost times quantity, or to the unit cost
            ' itself when the quantity is zero.
            PropertyHasChanged("StdCost")
        End Set
    End Property

    Public ReadOnly Property StdValue() As Decimal
        Get
            Return Math.Abs(_stdValue.Float)
        End Get
    End Property

    Public Property Cost() As Decimal
        Get
            ' The unit cost is derived lazily from the movement value: a value of 120 over
            ' quantity -4 caches 30 in _val02.
            If _val02.Float = 0 AndAlso _quantity.Float <> 0 Then _val02.Float = Math.Abs(_latValue.Float / _quantity.Float)
            Return _val02.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            If _val02.Float = value Then Exit Property
            _val02.Float = value
            ' The handler runs Step2_Recal_Cost, which rebuilds the transaction amount, base
            ' amount and movement value from this unit cost.
            PropertyHasChanged("Cost")
        End Set
    End Property

    Public Property MvmntValue() As Decimal
        Get
            ' Returns the signed movement value; StdValue and AveValue return absolute values
            ' instead.
            Return _latValue.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            If _latValue.Float.Equals(value) Then Exit Property
            _latValue.Float = value
            ' The value is rounded with RoundBV before it is copied into the base amount, so both
            ' fields hold the same rounded figure when the handler runs Step6_Recal_Amount.
            _latValue.Float = _latValue.Float.RoundBV
            _amount.Float = _latValue.Float
            PropertyHasChanged("MvmntValue")
        End Set
    End Property

    Public Property AveCost() As String
        Get
            ' Same lazy derivation as StdCost, using _aveValue and caching the result in _val03.
            If _val03.Float = 0 AndAlso _quantity.Float <> 0 Then _val03.Float = Math.Abs(_aveValue.Float / _quantity.Float)
            Return _val03.Float
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            value = StrUtilities.Nz(value, 0)
            If _val03.Equals(value) Then Exit Property
            _val03.Text = value
            PropertyHasChanged("AveCost")
        End Set
    End Property

    Public ReadOnly Property AveValue() As Decimal
        Get
            Return Math.Abs(_aveValue.Float)
        End Get
    End Property

    ''' <summary>
    ''' The ten analysis-code properties share one pattern: null becomes empty, unchanged values are
    ''' ignored, and there is no amendability check, so the codes stay editable on interfaced lines.
    ''' Each code is validated by MValidator against its own code group from M0 to M9.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            CanReadProperty("AnalM0", True)
            Return _analM0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM0.Equals(value) Then Exit Property
            _analM0 = value
            PropertyHasChanged("AnalM0")
        End Set
    End Property

    Public Property AnalM1() As String
        Get
            CanReadProperty("AnalM1", True)
            Return _analM1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM1.Equals(value) Then Exit Property
            _analM1 = value
            PropertyHasChanged("AnalM1")
        End Set
    End Property

    Public Property AnalM2() As String
        Get
            CanReadProperty("AnalM2", True)
            Return _analM2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM2.Equals(value) Then Exit Property
            _analM2 = value
            PropertyHasChanged("AnalM2")
        End Set
    End Property

    Public Property AnalM3() As String
        Get
            CanReadProperty("AnalM3", True)
            Return _analM3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM3.Equals(value) Then Exit Property
            _analM3 = value
            PropertyHasChanged("AnalM3")
        End Set
    End Property

    Public Property AnalM4() As String
        Get
            CanReadProperty("AnalM4", True)
            Return _analM4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM4.Equals(value) Then Exit Property
            _analM4 = value
            PropertyHasChanged("AnalM4")
        End Set
    End Property

    Public Property AnalM5() As String
        Get
            CanReadProperty("AnalM5", True)
            Return _analM5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM5.Equals(value) Then Exit Property
            _analM5 = value
            PropertyHasChanged("AnalM5")
        End Set
    End Property

    Public Property AnalM6() As String
        Get
            CanReadProperty("AnalM6", True)
            Return _analM6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM6.Equals(value) Then Exit Property
            _analM6 = value
            PropertyHasChanged("AnalM6")
        End Set
    End Property

    Public Property AnalM7() As String
        Get
            CanReadProperty("AnalM7", True)
            Return _analM7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM7.Equals(value) Then Exit Property
            _analM7 = value
            PropertyHasChanged("AnalM7")
        End Set
    End Property

    Public Property AnalM8() As String
        Get
            CanReadProperty("AnalM8", True)
            Return _analM8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM8.Equals(value) Then Exit Property
            _analM8 = value
            PropertyHasChanged("AnalM8")
        End Set
    End Property

    Public Property AnalM9() As String
        Get
            CanReadProperty("AnalM9", True)
            Return _analM9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If _analM9.Equals(value) Then Exit Property
            _analM9 = value
            PropertyHasChanged("AnalM9")
        End Set
    End Property

    ''' <summary>
    ''' Every value-bearing setter calls this first; BusinessRuleStop raises the message and stops
    ''' the edit when _linkedText marks the line as interfaced.
    ''' </summary>
    Private Sub CheckValueIsAmendable()
        If IsInterfaced Then
            ExceptionThower.BusinessRuleStop("This movement is interfaced to accounting ledger | You cannot edit its value")
        End If
    End Sub

    ''' <summary>
    ''' Read-only descriptions that pair with AnalM0–AnalM9.
    ''' </summary>
    Public ReadOnly Property AnalDescM0() As String
        Get
            Return _analDescM0
        End Get
    End Property

    Public ReadOnly Property AnalDescM1() As String
        Get
            Return _analDescM1
        End Get
    End Property

    Public ReadOnly Property AnalDescM2() As String
        Get
            Return _analDescM2
        End Get
    End Property

    Public ReadOnly Property AnalDescM3() As String
        Get
            Return _analDescM3
        End Get
    End Property

    Public ReadOnly Property AnalDescM4() As String
        Get
            Return _analDescM4
        End Get
    End Property

    Public ReadOnly Property AnalDescM5() As String
        Get
            Return _analDescM5
        End Get
    End Property

    Public ReadOnly Property AnalDescM6() As String
        Get
            Return _analDescM6
        End Get
    End Property

    Public ReadOnly Property AnalDescM7() As String
        Get
            Return _analDescM7
        End Get
    End Property

    Public ReadOnly Property AnalDescM8() As String
        Get
            Return _analDescM8
        End Get
    End Property

    Public ReadOnly Property AnalDescM9() As String
        Get
            Return _analDescM9
        End Get
    End Property

    ''' <summary>
    ''' Splits splQty off into a new line and adds it to the parent IAList. The line must have no
    ''' pending edits. Values are shared out in proportion to quantity, and this line keeps the
    ''' differences, so the two lines add up exactly to the original. For example, quantity 10 with
    ''' standard value 100 split by 3 gives a new line of 3 at 30 and leaves 7 at 70.
    ''' </summary>
    Public Function Split(ByVal splQty As Decimal) As IA
        If IsDirty Then
            Throw New Exception(SatResourceProxy.ResStr("Cannot_Split_Editing_Lines"))
        End If

        ' The item's RoundQty rounds the request to the item's quantity precision before the zero
        ' check, so a request that rounds to zero returns Nothing.
        splQty = GetItemInfo.RoundQty(splQty)

        If splQty = 0 Or Quantity = 0 Then Return Nothing

        splQty = Math.Abs(splQty)

        Dim newQ = AbsQuantity() - splQty
        Dim splitQ = newQ

        ' Asking for the whole quantity leaves nothing on the original, so no split is made and
        ' Nothing is returned.
        If splitQ = 0 Then Return Nothing
        ' A request larger than the line's absolute quantity makes the remainder negative and
        ' raises the too-big message.
        If splitQ < 0 Then Throw New Exception(SatResourceProxy.ResStr(STR_IA_SPLIT_AMOUNT_TOO_BIG))

        Dim SplittedLine As IA

        SplittedLine = Me.Clone
        ' The string line number is converted numerically and negated, so "12" becomes "-12",
        ' which gives the clone a different identity from this line.
        SplittedLine._mvmntLine = -1 * _mvmntLine
        ' Marked new so that saving the list inserts the clone rather than updating the original
        ' row.
        SplittedLine.MarkNew()

        SplittedLine._quantity.Float = splQty
        ' These ratios must be computed before _quantity is reduced below, because AbsQuantity
        ' reads the current quantity.
        SplittedLine._stdValue.Float = (splQty * _stdValue.Float / AbsQuantity).RoundBV
        SplittedLine._latValue.Float = (splQty * _latValue.Float / AbsQuantity).RoundBV
        SplittedLine._aveValue.Float = (splQty * _aveValue.Float / AbsQuantity).RoundBV

        ' The transaction amount uses the clone's currency rounding (RoundOA with its _convCode),
        ' while the base amount uses RoundBA.
        SplittedLine._txnAmount.Float = (splQty * _txnAmount.Float / AbsQuantity).RoundOA(SplittedLine._convCode)
        SplittedLine._amount.Float = (splQty * _amount.Float / AbsQuantity).RoundBA

        _quantity.Float = newQ
        ' Taking the remainder by subtraction instead of a second proration keeps rounding
        ' differences on this line, so the totals are preserved.
        _stdValue.Float = _stdValue.Float - SplittedLine._stdValue.Float
        _latValue.Float = _latValue.Float - SplittedLine._latValue.Float
        _aveValue.Float = _aveValue.Float - SplittedLine._aveValue.Float

        _txnAmount.Float = _txnAmount.Float - SplittedLine._txnAmount.Float
        _amount.Float = (_amount.Float - SplittedLine._amount.Float).RoundBA

        ' This line now differs from its stored row, so it is flagged for update.
        Me.MarkDirty()
        ' Parent must be an IAList; DirectCast throws if it is anything else.
        DirectCast(Me.Parent, IAList).AddNewLine(SplittedLine)
        Return SplittedLine
    End Function

    ''' <summary>
    ''' Moves newQty into a returned child clone and leaves the rest on this line. Unlike Split, it
    ''' does not check for pending edits, does not round the quantity through the item, does not
    ''' round the prorated standard, latest and average values, and does not add the clone to any
    ''' list; AllocateMe adds it to the posting list.
    ''' </summary>
    Public Function SplitIA(ByVal newQty As Decimal) As IA
        If newQty = 0 Or Quantity = 0 Then Return Nothing

        newQty = Math.Abs(newQty)
        If newQty > AbsQuantity() Then
            Throw New Exception(SatResourceProxy.ResStr(STR_IA_SPLIT_AMOUNT_TOO_BIG))
        End If

        If newQty = AbsQuantity() Then
            ' When the whole quantity is taken, no split is needed: status "85" becomes "80" and
            ' any other status becomes "00". The field is set directly before cloning, so the
            ' returned copy carries the new status and no change event is raised.
            If _status = "85" Then
                _status = "80"
            Else
                _status = "00"
            End If
            ' The copy is not marked new, so it still stands for the stored row.
            Dim x As IA = Me.Clone
            x.MarkAsChild()
            Return x
        End If

        Dim diff As IA

        diff = Me.Clone
        diff.MarkNew()
        diff.MarkAsChild()

        diff._quantity.Float = newQty
        ' Straight proportion without rounding, using the quantity from before this line is
        ' reduced.
        diff._stdValue.Float = (newQty * _stdValue.Float / AbsQuantity())
        diff._latValue.Float = (newQty * _latValue.Float / AbsQuantity())
        diff._aveValue.Float = (newQty * _aveValue.Float / AbsQuantity())

        diff._txnAmount.Float = (newQty * _txnAmount.Float / AbsQuantity()).RoundOA(diff._convCode)
        diff._amount.Float = (newQty * _amount.Float / AbsQuantity()).RoundBA

        ' The remainder is stored as a positive absolute figure whatever the original sign; for
        ' example, -10 with newQty 4 leaves 6, and SQuantity applies the sign again when the line
        ' is saved.
        _quantity.Float = AbsQuantity() - newQty
        _stdValue.Float = _stdValue.Float - diff._stdValue.Float
        _latValue.Float = _latValue.Float - diff._latValue.Float
        _aveValue.Float = _aveValue.Float - diff._aveValue.Float
        _txnAmount.Float = _txnAmount.Float - diff._txnAmount.Float
        _amount.Float = _amount.Float - diff._amount.Float

        ' Marks this line changed; when the handler is attached, it also rebuilds the standard and
        ' average values from the cached unit costs and reruns the transaction-amount chain.
        PropertyHasChanged("Quantity")

        Return diff
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Reads the rule's property by late binding through CallByName, so one method serves all ten
    ''' codes. A blank code passes; anything else must be accepted by CATMInfoList.ContainsLiveCode
    ''' for the rule argument.
    ''' </summary>
    Private Shared Function MValidator(Of T As IA, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim str As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(str.Trim) Then Return True
        Return CATMInfoList.ContainsLiveCode(Of T, R)(Target, e)
    End Function


#End Region

    ''' <summary>
    ''' The item code must be a live code, the location is required, and an analysis rule is added
    ''' for each code group M0 to M9.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf IRInfoList.ContainsLiveCode, "ItemCode")
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Location")
        ' Priority 1 places this live-code check after the required check, which has CSLA's
        ' default priority of 0.
        ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "Location", 1)
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM0", "M0"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM1", "M1"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM2", "M2"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM3", "M3"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM4", "M4"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM5", "M5"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM6", "M6"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM7", "M7"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM8", "M8"))
        ValidationRules.AddRule(Of IA, AnalRuleArg)(AddressOf MValidator(Of IA, AnalRuleArg), New AnalRuleArg("AnalM9", "M9"))
    End Sub
    Protected Overrides Sub AddBusinessRules()
        ' The rules in this file are registered before the base class adds its own rules.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub


#Region " Authorization Rules "
    Protected Overrides Sub AddAuthorizationRules()
    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds a line from the reader's current row.
    ''' </summary>
    Friend Shared Function GetIA(ByVal dr As SafeDataReader) As IA
        Return New IA(dr)
    End Function

    Private Sub Fetch(ByVal dr As SafeDataReader)
        ' FetchObject fills the fields, and MarkOld then makes CSLA treat the object as stored and
        ' unchanged.
        FetchObject(dr)
        MarkOld()

        ' After loading, only the rules attached to Period are checked.
        ValidationRules.CheckRules("Period")
    End Sub


    ''' <summary>
    ''' String columns are trimmed on both sides except MVMNT_REF, where only trailing spaces are
    ''' removed, so any leading padding in the reference is kept. Integer date and period columns
    ''' are parsed through Text, and FetchObject_EXT then reads the extension columns from the same
    ''' row.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' value properties
        _mvmntRef = dr.GetString("MVMNT_REF").TrimEnd()
        _mvmntLine = dr.GetString("MVMNT_LINE").Trim()
        _mmKeyId = dr.GetString("MM_KEY_ID").Trim()
        _location = dr.GetString("LOCATION").Trim()
        _itemCode = dr.GetString("ITEM_CODE").Trim()
        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")
        _sequence = dr.GetInt32("SEQUENCE")
        _status = dr.GetString("STATUS").Trim
        _riInd = dr.GetString("RI_IND").Trim()
        _batchNo = dr.GetString("BATCH_NO").Trim()
        _batchLine = dr.GetString("BATCH_LINE").Trim()
        _recptRef = dr.GetString("RECPT_REF").Trim()
        _quantity.Text = dr.GetDecimal("QUANTITY")
        _stdValue.Text = dr.GetDecimal("STD_VALUE")
        _latValue.Text = dr.GetDecimal("LAT_VALUE")
        _aveValue.Text = dr.GetDecimal("AVE_VALUE")
        _period.Text = dr.GetInt32("PERIOD")
        _units = dr.GetString("UNITS").Trim()
        _mvmntType = dr.GetString("MVMNT_TYPE").Trim()
        _updtePhys = dr.GetString("UPDTE_PHYS").Trim()
        _updteOrdr = dr.GetString("UPDTE_ORDR").Trim()
        _allocRef = dr.GetString("ALLOC_REF").Trim()
        _auditDate.Text = dr.GetInt32("AUDIT_DATE")
        _serialIdx = dr.GetString("SERIAL_IDX").Trim()
        _linkedText = dr.GetString("LINKED_TEXT").Trim()
        _idEntered = dr.GetString("ID_ENTERED").Trim()
        _idAlloc = dr.GetString("ID_ALLOC").Trim()
        _accntCode = dr.GetString("ACCNT_CODE").Trim()
        _assetCode = dr.GetString("ASSET_CODE").Trim()
        _assetSub = dr.GetString("ASSET_SUB").Trim()
        _analM0 = dr.GetString("ANAL_M0").Trim()
        _analM1 = dr.GetString("ANAL_M1").Trim()
        _analM2 = dr.GetString("ANAL_M2").Trim()
        _analM3 = dr.GetString("ANAL_M3").Trim()
        _analM4 = dr.GetString("ANAL_M4").Trim()
        _analM5 = dr.GetString("ANAL_M5").Trim()
        _analM6 = dr.GetString("ANAL_M6").Trim()
        _analM7 = dr.GetString("ANAL_M7").Trim()
        _analM8 = dr.GetString("ANAL_M8").Trim()
        _analM9 = dr.GetString("ANAL_M9").Trim()
        _origLineNo = dr.GetString("ORIG_LINE_NO").Trim()
        _poValue = dr.GetDecimal("PO_VALUE")
        FetchObject_EXT(dr)
    End Sub


    Friend Sub Insert(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)
        ' Clean lines are skipped; after a successful insert, MarkOld clears the new and dirty
        ' flags so a second save does not insert the line again.
        If Not IsDirty Then Exit Sub
        ExecuteInsert(cn, parent)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Two stored procedures run on the caller's connection: the main movement row and then its
    ''' extension row. Their names include the parent's _DTB code; for example, a code of "ABC"
    ''' calls "velvatix_ABCMOV_Insert".
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)

        Using cm = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_{0}MOV_Insert", parent._DTB)
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()
        End Using
        Using cm = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_{0}MOV1_EXT_Insert", parent._DTB)
            AddInsertParameters_EXT(cm)
            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Shared by insert and update. REC_TYPE is always "M" and MM_KEY_ID is always "D", whatever
    ''' _mmKeyId holds, and QUANTITY is sent as SQuantity, so its sign follows _riInd.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand, ByVal parent As IAList)
        cm.Parameters.AddWithValue("@REC_TYPE", "M")
        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef)
        cm.Parameters.AddWithValue("@MVMNT_LINE", _mvmntLine)
        cm.Parameters.AddWithValue("@MM_KEY_ID", "D")
        cm.Parameters.AddWithValue("@LOCATION", _location)
        cm.Parameters.AddWithValue("@ITEM_CODE", ItemCode)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@SEQUENCE", _sequence)
        cm.Parameters.AddWithValue("@STATUS", _status)
        cm.Parameters.AddWithValue("@RI_IND", _riInd)
        cm.Parameters.AddWithValue("@BATCH_NO", _batchNo)
        cm.Parameters.AddWithValue("@BATCH_LINE", _batchLine)
        cm.Parameters.AddWithValue("@RECPT_REF", _recptRef)
        cm.Parameters.AddWithValue("@QUANTITY", SQuantity)
        cm.Parameters.AddWithValue("@STD_VALUE", _stdValue.Float)
        cm.Parameters.AddWithValue("@LAT_VALUE", _latValue.Float)
        cm.Parameters.AddWithValue("@AVE_VALUE", _aveValue.Float)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@UNITS", _units)
        cm.Parameters.AddWithValue("@MVMNT_TYPE", _mvmntType)
        cm.Parameters.AddWithValue("@UPDTE_PHYS", _updtePhys)
        cm.Parameters.AddWithValue("@UPDTE_ORDR", _updteOrdr)
        cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
        cm.Parameters.AddWithValue("@AUDIT_DATE", _auditDate.DBValue)
        cm.Parameters.AddWithValue("@SERIAL_IDX", _serialIdx)
        cm.Parameters.AddWithValue("@LINKED_TEXT", _linkedText)
        cm.Parameters.AddWithValue("@ID_ENTERED", _idEntered)
        cm.Parameters.AddWithValue("@ID_ALLOC", _idAlloc)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub)
        cm.Parameters.AddWithValue("@ANAL_M0", _analM0)
        cm.Parameters.AddWithValue("@ANAL_M1", _analM1)
        cm.Parameters.AddWithValue("@ANAL_M2", _analM2)
        cm.Parameters.AddWithValue("@ANAL_M3", _analM3)
        cm.Parameters.AddWithValue("@ANAL_M4", _analM4)
        cm.Parameters.AddWithValue("@ANAL_M5", _analM5)
        cm.Parameters.AddWithValue("@ANAL_M6", _analM6)
        cm.Parameters.AddWithValue("@ANAL_M7", _analM7)
        cm.Parameters.AddWithValue("@ANAL_M8", _analM8)
        cm.Parameters.AddWithValue("@ANAL_M9", _analM9)
        cm.Parameters.AddWithValue("@ORIG_LINE_NO", _origLineNo)
        cm.Parameters.AddWithValue("@PO_VALUE", _poValue)
    End Sub

    Friend Sub Update(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)
        ' Clean lines are skipped; a dirty line is updated and then marked old.
        If Not IsDirty Then Exit Sub
        If IsDirty Then
            ExecuteUpdate(cn, parent)
            MarkOld()
        End If
    End Sub

    ''' <summary>
    ''' The update procedure gets the same parameter set as insert, and the extension row goes
    ''' through an insert-or-update procedure, so a line without an extension row still gets one.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)
        Using cm = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_{0}MOV_Update", parent._DTB)
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()
        End Using

        Using cm = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_{0}MOV1_EXT_InsertUpdate", parent._DTB)
            AddInsertParameters_EXT(cm)
            cm.ExecuteNonQuery()
        End Using

    End Sub

    Friend Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)
        ' Clean lines and lines that were never saved return without a call; otherwise
        ' ExecuteDelete runs and the object is marked new.
        If Not IsDirty Then Exit Sub
        If IsNew Then Return
        ExecuteDelete(cn, parent)
        MarkNew()
    End Sub

    Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal parent As IAList)
    End Sub

#End Region


    ''' <summary>
    ''' Event subscriptions are not carried through serialization, so the handler is attached again
    ''' whenever a deserialized copy is built, including the copies made by Clone.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf IA_PropertyChanged
    End Sub

    ''' <summary>
    ''' The recalculation hub: each property name starts a chain through the Step methods. Quantity
    ''' recomputes the standard and average values and then runs Step1. Cost runs Step2, TxnAmount
    ''' runs Step3, ConvCode runs Step4 and ConvRate runs Step5, while the value and amount names
    ''' make the base amount the source and run Step6. Other names, including the ones the Step
    ''' methods raise indirectly, do nothing.
    ''' </summary>
    Private Sub IA_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If String.IsNullOrEmpty(e.PropertyName) Then Exit Sub
        Select Case e.PropertyName
            Case "ItemCode"
                ' A new item resets the unit to the item's stock unit without raising a Units
                ' change.
                _units = GetItemInfo().UnitStock
            Case "Quantity"
                ' Values are unit cost times the raw quantity; for example, an average unit cost
                ' of 2.5 and a quantity of -4 give an average value of -10 after RoundBV.
                _aveValue.Float = (_val03.Float * _quantity.Float).RoundBV
                _stdValue.Float = (_val01.Float * _quantity.Float).RoundBV
                Step1_Recal_Qty()
            Case "Cost"
                Step2_Recal_Cost()
            Case "StdCost"
                ' With a zero quantity there is nothing to multiply, so the unit cost itself is
                ' stored as the value.
                If _quantity.Float = 0 Then
                    _stdValue.Float = _val01.Float
                Else
                    _stdValue.Float = (_val01.Float * _quantity.Float).RoundBV
                End If

            Case "AveCost"
                If _quantity.Float = 0 Then
                    _aveValue.Float = _val03.Float
                Else
                    _aveValue.Float = (_val03.Float * _quantity.Float).RoundBV
                End If
            Case "MvmntValue", "Value2", "Amount"
                ' The movement value becomes the base amount before Step6 derives the transaction
                ' amount or the rate from it.
                _amount.Float = _latValue.Float
                Step6_Recal_Amount()
            Case "TxnAmount"
                Step3_Recal_TxnAmount()
            Case "ConvRate"
                Step5_Recal_ConvRate()
            Case "ConvCode"
                Step4_Recal_ConvCode()
            Case Else
        End Select
    End Sub

    Public Function myConverter() As ICurrencyConverter
        ' The converter is chosen by the line's currency code and receives this line as
        ' ICurrencyConvertable, so it can read the date, period and account.
        Return LA.CNInfoList.GetConverter(_convCode, Me)
    End Function


    ''' <summary>
    ''' Supplies the movement date to the currency converter.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _mvmntDate
    End Function

    ''' <summary>
    ''' Supplies the posting period to the currency converter; isLocked also checks it.
    ''' </summary>
    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function


    ''' <summary>
    ''' Transaction amount = SQuantity × the RoundBV-rounded absolute unit cost, so an issue of
    ''' quantity 4 at cost 2.5 gives -10. Step4 then resets the rate to the converter's default
    ''' before converting.
    ''' </summary>
    Private Sub Step1_Recal_Qty()
        If _val02.Float = 0 Then
            _txnAmount.Float = 0
        Else
            _txnAmount.Float = SQuantity * Math.Abs(_val02.Float).RoundBV
        End If
        Step4_Recal_ConvCode()
    End Sub

    ''' <summary>
    ''' Like Step1 but keeps the current rate; a zero quantity stores the rounded unit cost as the
    ''' transaction amount.
    ''' </summary>
    Private Sub Step2_Recal_Cost()
        If _quantity.Float = 0 Then
            _txnAmount.Float = _val02.Float.RoundBV
        Else
            _txnAmount.Float = SQuantity * Math.Abs(_val02.Float).RoundBV
        End If
        Step5_Recal_ConvRate()
    End Sub

    ''' <summary>
    ''' Derives the unit cost back from the transaction amount. Step6 passes False because the base
    ''' amount is the source there, and Step5 would overwrite it from the transaction amount.
    ''' </summary>
    Private Sub Step3_Recal_TxnAmount(Optional ByVal CalCulateForward As Boolean = True)
        If _quantity.Float = 0 Then
            _val02.Float = Math.Abs(_txnAmount.Float)
        Else
            _val02.Float = Math.Abs(_txnAmount.Float / _quantity.Float)
        End If
        If CalCulateForward Then Step5_Recal_ConvRate()
    End Sub

    ''' <summary>
    ''' A new currency code discards the old rate in favour of the converter's default before the
    ''' amounts are converted.
    ''' </summary>
    Private Sub Step4_Recal_ConvCode()
        _convRate = myConverter.DefaultRate
        Step5_Recal_ConvRate()
    End Sub

    ''' <summary>
    ''' With no currency code, the base amount equals the transaction amount and the rate is fixed
    ''' at 1; otherwise the converter turns the transaction amount into a base amount at the current
    ''' rate. Either way, the movement value becomes the base amount rounded with RoundBV.
    ''' </summary>
    Private Sub Step5_Recal_ConvRate()
        If String.IsNullOrEmpty(_convCode) Then
            _amount.Float = _txnAmount.Float
            _convRate = 1
        Else
            _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
        End If

        _latValue.Float = _amount.Float.RoundBV()
    End Sub

    ''' <summary>
    ''' The base amount is the source here. With no currency code, it is copied to the transaction
    ''' amount and the unit cost is derived from it. With a currency code and a non-zero transaction
    ''' amount, the rate is recomputed by SpotRate from the two amounts; a zero transaction amount
    ''' is instead derived at the current rate.
    ''' </summary>
    Private Sub Step6_Recal_Amount()
        If String.IsNullOrEmpty(_convCode) Then
            _txnAmount.Float = _amount.Float
            Step3_Recal_TxnAmount(False)
        Else
            If _txnAmount.Float <> 0 Then
                _convRate = myConverter.SpotRate(_amount.Float, _txnAmount.Float)
            Else
                _txnAmount.Float = myConverter.Convert2OtherAmount(_amount.Float, _convRate)
                Step3_Recal_TxnAmount(False)
            End If
        End If
    End Sub
    Public ReadOnly Property IsInterfaced() As Boolean
        Get
            ' The comparison is ordinal and ignores case, so "y" also counts as interfaced.
            Return _linkedText.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Allocates this issue line against receipt lines that are still allocatable, in the order set
    ''' by ICContext.IARule. Each receipt either covers the rest exactly, is split so it holds
    ''' exactly what is needed, or is used up in full while a matching piece is split off this line.
    ''' Any quantity left over is posted unallocated. Progress messages are appended to retMsg.
    ''' </summary>
    Public Sub AllocateMe(ByRef retMsg As System.Text.StringBuilder, Optional ByRef PostingList As IAList = Nothing, Optional ByVal Scope As IEnumerable(Of IA) = Nothing)
        If retMsg Is Nothing Then retMsg = New StringBuilder
        Dim ImLast As Boolean = True
        ' A caller that passes a posting list keeps ownership of it and must save it; when no list
        ' is passed, this call creates one and saves it at the end.
        If PostingList Is Nothing Then
            PostingList = IAList.NewIAList
        Else
            ImLast = False
        End If

        ' Only issue lines with a non-zero quantity are allocated, and statuses "80" and "00"
        ' count as already allocated; these exits leave any posting list unsaved.
        If Not RiInd.Equals("I", StringComparison.OrdinalIgnoreCase) OrElse Quantity = 0 Then Exit Sub
        If Status = "80" OrElse Status = "00" Then Exit Sub

        Dim mRList As IEnumerable(Of IA)

        If Scope Is Nothing Then
            mRList = IAList.GetPickableList(ItemCode, Location, AllocRef)
        Else
            ' The scope is filtered the way a pickable list would be: same item and location,
            ' receipt indicator, and status "85" or "05" through IsAllocatable.
            mRList = Scope.Where(Function(line As IA) line.ItemCode = ItemCode AndAlso
                                                       line.Location = Location AndAlso
                                                       line.RiInd.MatchesRegExp("R", True) AndAlso
                                                       line.IsAllocatable).ToList
        End If


        ' With no candidates, the message is appended and nothing is posted or saved.
        If mRList.Count = 0 Then
            retMsg.AppendFormat(SatResourceProxy.ResStr("Issuing item {0} is not allocated yet. The pickable list at {1} is empty. {2}"), ItemCode, Location, Environment.NewLine)
            Exit Sub
        End If

        Dim mRListSorted As IEnumerable(Of IA)

        ' Rule 0 takes the oldest movement date first, rule 1 the oldest audit date first, rule 2
        ' the newest movement date first; any other rule keeps the source order.
        Select Case ICContext.IARule(Me)
            Case 0
                mRListSorted = mRList.OrderBy(Function(_IA) _IA._mvmntDate.Date)
            Case 1
                mRListSorted = mRList.OrderBy(Function(_IA) _IA._auditDate.Date)
            Case 2
                mRListSorted = mRList.OrderByDescending(Function(_IA) _IA._mvmntDate.Date)
            Case Else
                mRListSorted = mRList
        End Select


        ' Quantities are compared after RoundBV, so differences beyond that precision count as
        ' equal.
        Dim AllocQ As Decimal = AbsQuantity().RoundBV

        For Each mR As IA In mRListSorted
            ' An exact match pairs this line with the receipt as it stands and ends the walk.
            If AllocQ = mR.AbsQuantity().RoundBV Then
                'fully allocated
                Match(AllocQ, Me, mR, PostingList, _CopyMCodesWhenAllocate)
                retMsg.AppendFormat(SatResourceProxy.ResStr("{0} of item {1} is allocated with receipt movement {2}.{3}"), AllocQ, ItemCode, mR.ToString(), Environment.NewLine)
                AllocQ = 0
                Exit For
            End If

            ' The receipt holds more than needed: with 3 still to allocate and a receipt of 10,
            ' RestOfQ is 7. SplitIA moves those 7 into a clone that goes onto the posting list and
            ' leaves the receipt with the 3 that Match pairs with this line.
            If AllocQ < mR.Quantity.RoundBV Then
                'this mR line can make the rest 
                Dim RestOfQ As Decimal = mR.Quantity.RoundBV - AllocQ
                Dim splMr As IA = mR.SplitIA(RestOfQ)
                PostingList.AddNewLine(splMr)
                Match(AllocQ, Me, mR, PostingList, _CopyMCodesWhenAllocate)
                retMsg.AppendFormat(SatResourceProxy.ResStr("{0} of item {1} is allocated with receipt movement {2}.{3}"), AllocQ, ItemCode, mR.ToString(), Environment.NewLine)
                AllocQ = 0
                Exit For
            End If

            ' The receipt holds less than needed: with 10 still to allocate and a receipt of 4,
            ' SplitIA moves 4 off this line into splIR, which is matched with the receipt. This
            ' line keeps 6, and 6 is carried to the next receipt.
            If AllocQ > mR.Quantity.RoundBV Then
                'mR not enough, move to next mR
                Dim splIR As IA = SplitIA(mR.Quantity.RoundBV)
                Match(mR.Quantity.RoundBV, splIR, mR, PostingList, _CopyMCodesWhenAllocate)
                retMsg.AppendFormat(SatResourceProxy.ResStr("{0} of item {1} is allocated with receipt movement {2}.{3}"), mR.Quantity.RoundBV, ItemCode, mR.ToString(), Environment.NewLine)
                AllocQ = AllocQ - mR.Quantity.RoundBV
            End If
        Next '< next mR

        ' Receipts ran out before the quantity was covered, so this line is posted as it stands
        ' with its reduced quantity and an unallocated message.
        If AllocQ <> 0 Then
            'AllocQ still > 0, means not enough Flow
            PostingList.AddNewLine(Me)
            retMsg.AppendFormat(SatResourceProxy.ResStr("{0} of item {1} is remain un-allocated.{2}"), AllocQ, ItemCode, Environment.NewLine)
        End If

        ' Only the call that created the posting list commits its edits and saves it.
        If ImLast Then
            PostingList.ApplyEdit()
            PostingList.Save()
        End If
    End Sub

    ''' <summary>
    ''' Joins an issue line with a receipt line for Qty. It sets the allocation status on both,
    ''' writes each line's reference and line number into the other's AllocRef, and adds both lines
    ''' to the posting list, issue first. An interfaced issue line keeps its own values scaled by
    ''' its share; otherwise it takes over the receipt's values and unit costs.
    ''' </summary>
    Private Shared Sub Match(ByVal Qty As Decimal, ByVal ILine As IA, ByVal Rline As IA, ByRef PostingList As IAList, Optional ByVal CopyMCode As Boolean = False)

        ' A zero quantity on either side posts nothing.
        If ILine.Quantity = 0 OrElse Rline.Quantity = 0 Then Exit Sub
        ' The list is passed by reference, so a list created here reaches the caller.
        If PostingList Is Nothing Then PostingList = IAList.NewIAList
        Qty = Math.Abs(Qty)


        Rline._quantity.Float = Qty
        Rline._stdValue.Float = ((Qty / Rline.Quantity) * Rline._stdValue.Float).RoundBV
        Rline._latValue.Float = ((Qty / Rline.Quantity) * Rline._latValue.Float).RoundBV
        Rline._aveValue.Float = ((Qty / Rline.Quantity) * Rline._aveValue.Float).RoundBV


        ' The receipt moves from "85" to "80" or from "05" to "00", and any other status is left
        ' as it is; going through the Friend setter raises the change event.
        If Rline.Status = "85" Then Rline.Status = "80" Else If Rline.Status = "05" Then Rline.Status = "00"
        ' The partner's reference and line number are fitted with spaces to 15 and 5 characters
        ' and joined into one fixed-width cross-reference.
        Rline.AllocRef = String.Format("{0}{1}", StrUtilities.FitRight(ILine._mvmntRef, 15, " "c), StrUtilities.FitLeft(ILine._mvmntLine, 5, " "c))

        ' The issue line's share is taken before the next line overwrites its quantity, so it
        ' reflects the issue line's original quantity.
        Dim IRatio As Decimal = Qty / ILine.AbsQuantity()
        ' The issue quantity is stored as a negative figure of the matched amount.
        ILine._quantity.Float = (Qty * -1).RoundBV

        ILine._stdValue.Float = ((Qty / ILine.AbsQuantity()) * ILine._stdValue.Float).RoundBV
        ILine._aveValue.Float = ((Qty / ILine.AbsQuantity()) * ILine._aveValue.Float).RoundBV
        If ILine.IsInterfaced Then
            ILine._stdValue.Float = (IRatio * ILine._stdValue.Float).RoundBV
            ILine._latValue.Float = (IRatio * ILine._latValue.Float).RoundBV
            ILine._aveValue.Float = (IRatio * ILine._aveValue.Float).RoundBV
        Else
            ILine._stdValue.Float = Rline._stdValue.Float
            ILine._latValue.Float = Rline._latValue.Float
            ILine._aveValue.Float = Rline._aveValue.Float
            ILine._val01.Float = Rline._val01.Float
            ILine._val02.Float = Rline._val02.Float
            ILine._val03.Float = Rline._val03.Float

        End If


        ' An issue line with status "05" becomes "00"; every other status becomes "80".
        If ILine.Status = "05" Then ILine.Status = "00" Else ILine.Status = "80"
        ILine.AllocRef = String.Format("{0}{1}", StrUtilities.FitRight(Rline._mvmntRef, 15, " "c), StrUtilities.FitLeft(Rline._mvmntLine, 5, " "c))

        ' The codes are copied straight into the fields, so no change events or analysis-code
        ' validation run for them.
        If CopyMCode Then
            ILine._analM0 = Rline._analM0
            ILine._analM1 = Rline._analM1
            ILine._analM2 = Rline._analM2
            ILine._analM3 = Rline._analM3
            ILine._analM4 = Rline._analM4
            ILine._analM5 = Rline._analM5
            ILine._analM6 = Rline._analM6
            ILine._analM7 = Rline._analM7
            ILine._analM8 = Rline._analM8
            ILine._analM9 = Rline._analM9
        End If


        PostingList.AddNewLine(ILine)
        PostingList.AddNewLine(Rline)
    End Sub

    ''' <summary>
    ''' Doubles every apostrophe so the value can sit inside a quoted SQL literal, turning A'B into
    ''' A''B; Nothing gives an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    Friend Shared Function GetLowestSplitLineOfMvmntRef(ByVal mvmntRef As String) As Integer
        Dim lastLine As Integer
        Dim sql As String = <Script>SELECT MIN(MVMNT_LINE) - 1 FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %>  WHERE  (MVMNT_LINE > 5000) AND [MVMNT_REF] = '<%= SqlText(mvmntRef) %>'</Script>.Value
        lastLine = SQLCommander.GetScalarInteger(sql, "")
        If lastLine = 0 Then lastLine = 9999
        Return lastLine
    End Function

    ''' <summary>
    ''' Lets the expression evaluator read this line's fields by name; names are upper-cased, so
    ''' lookup ignores case, and several aliases map to the same field. STD returns the absolute
    ''' standard value, while LAT, C1 and AVE return the raw signed floats. Unknown names yield an
    ''' empty string rather than an error.
    ''' </summary>
    Public Function GetVariable(ByVal Variable As String) As velvatix.Helper.iEvalValue Implements velvatix.Helper.iVariableBag.GetVariable
        Select Case Variable.ToUpper
            Case "AC", "ACCOUNT"
                Return New EvalVariable(_accntCode, GetType(String))
            Case "STD"
                Return New EvalVariable(StdValue, GetType(Decimal))
            Case "LAT", "C1"
                Return New EvalVariable(_latValue.Float, GetType(Decimal))
            Case "AVE"
                Return New EvalVariable(_aveValue.Float, GetType(Decimal))
            Case "MR", "MREF", "MREFERENCE"
                Return New EvalVariable(_mvmntRef, GetType(String))
            Case "RR", "RREF", "RREFERENCE"
                Return New EvalVariable(_recptRef, GetType(String))
            Case "DESC", "DESCRIPTN"
                Return New EvalVariable(Descriptn, GetType(String))
            Case "MT", "MD", "MOVEMENTTYPE"
                Return New EvalVariable(_mvmntType, GetType(String))
            Case "PRD", "PERIOD"
                ' The period is returned in its toSunPeriod form as text, not in the "yyyy-ppp"
                ' display format.
                Return New EvalVariable(_period.toSunPeriod().ToString(), GetType(String))
            Case "M0" : Return New EvalVariable(_analM0, GetType(String))
            Case "M1" : Return New EvalVariable(_analM1, GetType(String))
            Case "M2" : Return New EvalVariable(_analM2, GetType(String))
            Case "M3" : Return New EvalVariable(_analM3, GetType(String))
            Case "M4" : Return New EvalVariable(_analM4, GetType(String))
            Case "M5" : Return New EvalVariable(_analM5, GetType(String))
            Case "M6" : Return New EvalVariable(_analM6, GetType(String))
            Case "M7" : Return New EvalVariable(_analM7, GetType(String))
            Case "M8" : Return New EvalVariable(_analM8, GetType(String))
            Case "M9" : Return New EvalVariable(_analM9, GetType(String))
            ' Each I0–I9 request looks the item record up again.
            Case "I0" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI0, GetType(String))
            Case "I1" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI1, GetType(String))
            Case "I2" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI2, GetType(String))
            Case "I3" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI3, GetType(String))
            Case "I4" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI4, GetType(String))
            Case "I5" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI5, GetType(String))
            Case "I6" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI6, GetType(String))
            Case "I7" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI7, GetType(String))
            Case "I8" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI8, GetType(String))
            Case "I9" : Return New EvalVariable(IRInfoList.GetIRinfo(_itemCode).AnalI9, GetType(String))
            Case Else
                Return New EvalVariable(String.Empty, GetType(String))
        End Select
    End Function

    Public Function IsAllocatable() As Boolean
        ' "85" and "05" are the statuses that Match and SplitIA move to "80" and "00", so an
        ' allocated line drops out of later allocation.
        Return (Status = "85" OrElse Status = "05")
    End Function

    ''' <summary>
    ''' One per-location sum row: _qty and _value come from the query, CalculateAverageValue fills
    ''' _root, and the result lands in _ave.
    ''' </summary>
    Class AveRecord
        Friend _location As String = String.Empty
        Friend _qty As Decimal = 0
        Friend _value As Decimal = 0
        Friend _root As String = String.Empty
        Friend _ave As Decimal = 0
    End Class

    Class AveList
        Inherits List(Of AveRecord)
        ''' <summary>
        ''' Every location is mapped to its root location, quantity and value are summed per root,
        ''' and each record receives its root's value divided by its quantity. For example, location
        ''' A with 10 at 100 and location B with 30 at 500 under one root both get 600 / 40 = 15. A
        ''' root with zero total quantity gets 0.
        ''' </summary>
        Public Sub CalculateAverageValue()

            'Populate root location to _root field
            Dim mL As LOInfoList = LOInfoList.GetLOInfoList_Full()
            mL.PopulateRoot()

            Dim RootList As New List(Of String)
            For Each ar As AveRecord In Me
                ' Linear search through the full location list for each record; the first matching
                ' location code wins.
                For Each l As velvatix.BO.PB.LOInfo In mL
                    If l.LocationCode = ar._location Then
                        ar._root = l._rootLocation
                        ' Each root is listed once, so the sums below run once per root.
                        If Not RootList.Contains(l._rootLocation) Then RootList.Add(l._rootLocation)
                        Exit For
                    End If
                Next
            Next

            Dim dicRootAveValue As New Dictionary(Of String, Decimal)

            For Each Root As String In RootList
                Dim mAve = Aggregate ave As AveRecord In Me
                           Where ave._root = Root
                           Into qty = Sum(ave._qty), value = Sum(ave._value)
                If mAve.qty <> 0 Then
                    dicRootAveValue.Add(Root, mAve.value / mAve.qty)
                Else
                    dicRootAveValue.Add(Root, 0)
                End If

            Next

            For Each aveRecord In Me
                If dicRootAveValue.ContainsKey(aveRecord._root) Then aveRecord._ave = dicRootAveValue(aveRecord._root)
            Next
        End Sub

        ''' <summary>
        ''' Maps each location to its average; a repeated location keeps the first record's value.
        ''' </summary>
        Public Function ToDic() As Dictionary(Of String, Decimal)
            Dim tempDic As New Dictionary(Of String, Decimal)
            For Each L As AveRecord In Me
                If tempDic.ContainsKey(L._location) Then Continue For
                tempDic.Add(L._location, L._ave)
            Next
            Return tempDic
        End Function
    End Class


    ''' <summary>
    ''' Sums quantity and latest value per location. It takes every movement of the item before the
    ''' given period, plus, within the period, receipt lines with a non-zero quantity and
    ''' zero-quantity lines of any kind, so issues with a quantity in the period are left out.
    ''' Periods are compared as quoted text, and the result maps each location to its root's average
    ''' cost.
    ''' </summary>
    Friend Shared Function CalculateAveCost(ByVal Period As String, ByVal ItemCode As String) As Dictionary(Of String, Decimal)
        Dim sql As String = <Script>
SELECT M.LOCATION, SUM(M.QTY)  AS QTY,  SUM(M.VALUE2) AS VALUE2 FROM                               
(                              
SELECT LOCATION, SUM(QUANTITY) AS QTY, SUM(LAT_VALUE) AS VALUE2 
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD &lt;'<%= SqlText(Period) %>' 
GROUP BY LOCATION
UNION ALL
SELECT LOCATION, SUM(QUANTITY) AS QTY, SUM(LAT_VALUE) AS VALUE2 
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE (NOT QUANTITY=0) AND ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD ='<%= SqlText(Period) %>' AND RI_IND='R'
GROUP BY LOCATION
UNION ALL
SELECT LOCATION, SUM(QUANTITY) AS QTY, SUM(LAT_VALUE) AS VALUE2
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE QUANTITY=0 AND ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD ='<%= SqlText(Period) %>' 
GROUP BY LOCATION
) M
GROUP BY M.LOCATION

                          </Script>.Value.Trim

        Dim dt As DataTable


        ' Runs the query text as it stands and returns its rows as a DataTable.
        dt = SQLCommander.Extract(sql, "", 0)

        Dim aveList As New AveList

        For Each R As DataRow In dt.Rows
            ' DNz substitutes an empty location or zero sums for database nulls.
            aveList.Add(New AveRecord With {._location = StrUtilities.DNz(R("LOCATION"), String.Empty).Trim,
                                       ._qty = StrUtilities.DNz(R("QTY"), 0),
                                       ._value = StrUtilities.DNz(R("VALUE2"), 0)})
        Next

        aveList.CalculateAverageValue()
        Return aveList.ToDic
    End Function

    ''' <summary>
    ''' Same calculation as CalculateAveCost, except that movement types whose Rit is "T" are
    ''' excluded from the in-period rows; earlier periods still include them.
    ''' </summary>
    Friend Shared Function CalculateAveCostIgnoreTransfer(ByVal Period As String, ByVal ItemCode As String) As Dictionary(Of String, Decimal)
        Dim ignoreMovementType = From mt As MDInfo In MDInfoList.GetMDInfoList
                                 Where mt.Rit = "T"
                                 Select String.Format("'{0}'", SqlText(mt.MovementType))
        Dim ignore As String = String.Empty
        ' With no such movement types, the filter stays empty and the query matches
        ' CalculateAveCost.
        If ignoreMovementType.Count > 0 Then ignore = String.Format("AND NOT MVMNT_TYPE IN ({0})", String.Join(",", ignoreMovementType.ToArray))

        Dim sql As String = <Script>
SELECT M.LOCATION, SUM(M.QTY)  AS QTY,  SUM(M.VALUE2) AS VALUE2 FROM                               
(                              
SELECT LOCATION, SUM(QUANTITY) AS QTY, SUM(LAT_VALUE) AS VALUE2
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD &lt;'<%= SqlText(Period) %>'
GROUP BY LOCATION
UNION ALL
SELECT LOCATION, SUM(QUANTITY) AS QTY, SUM(LAT_VALUE) AS VALUE2
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE (NOT QUANTITY=0) AND ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD ='<%= SqlText(Period) %>' <%= ignore %> AND RI_IND='R'
GROUP BY LOCATION
UNION ALL
SELECT LOCATION, SUM(QUANTITY) AS QTY,SUM(LAT_VALUE) AS VALUE2
FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE QUANTITY=0 AND ITEM_CODE='<%= SqlText(ItemCode) %>' AND PERIOD ='<%= SqlText(Period) %>' <%= ignore %> 
GROUP BY LOCATION
) M
GROUP BY M.LOCATION

                          </Script>.Value.Trim

        Dim dt As DataTable
        dt = SQLCommander.Extract(sql, "", 0)

        Dim aveList As New AveList

        For Each R As DataRow In dt.Rows
            aveList.Add(New AveRecord With {._location = StrUtilities.DNz(R("LOCATION"), String.Empty).Trim,
                                       ._qty = StrUtilities.DNz(R("QTY"), 0),
                                       ._value = StrUtilities.DNz(R("VALUE2"), 0)})
        Next

        aveList.CalculateAverageValue()
        Return aveList.ToDic
    End Function


#Region " ILockable Implementation "

    ''' <summary>
    ''' The line is locked only when closed-period locking is switched on and its period is not one
    ''' of the valid periods in BDInfo.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked

        If Not BDInfo.GetBDInfo.LockClosedPeriod Then Return False
        If BDInfo.ContainsValidPeriod(SPeriod.toSunPeriod()) Then Return False

        Return True
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        ' Reports the allocating user's code as the lock holder.
        Return IdAlloc
    End Function

    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        ' Locks apply per line only; there is no family-wide lock.
        Return False
    End Function

    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return String.Format(SatResourceProxy.ResStr("Period {0} has been locked"), Period)
    End Function

    ''' <summary>
    ''' A locked line raises the locking message through BusinessRuleStop.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        If isLocked() Then
            ExceptionThower.BusinessRuleStop(LockingMessage)
            Return False
        End If
        Return True
    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Writes MM_KEY_ID = "E" straight to the stored row, outside the save path, and leaves
    ''' _mmKeyId in memory as it was. Without an IAList parent there is no table code, so nothing is
    ''' written.
    ''' </summary>
    Sub MarkedAsExploded()
        If Parent Is Nothing OrElse Not TypeOf Parent Is IAList Then Exit Sub
        Dim sql As String = <Script>UPDATE SMMFMOV<%= DirectCast(Parent, IAList)._DTB %> SET MM_KEY_ID='E' WHERE MVMNT_REF='<%= SqlText(MvmntRef) %>' AND MVMNT_LINE='<%= SqlText(MvmntLine) %>'</Script>.Value.Trim
        SQLCommander.RunInsertUpdate(sql, "", 0)
    End Sub

    Function Explodable() As Boolean
        ' The movement type must name an explode type and the item's ProcessComp must be "P".
        Return Not String.IsNullOrEmpty(MvmntTypeInfo.ExplodeType) AndAlso GetItemInfo.ProcessComp.Equals("P")
    End Function

    Function IsTotalLine() As Boolean
        Return _isTotalLine
    End Function

    Friend Shared Function NewTotalLine() As IA
        ' A blank line flagged as a total; SetTotalValue fills it in.
        Dim newTotal As New IA
        newTotal._isTotalLine = True
        Return newTotal
    End Function

    ''' <summary>
    ''' Received and issued totals are stored as absolute values and the quantity is their
    ''' difference; r = 10 and i = -4 store 10 and 4, giving quantity 6. MarkOld keeps the total
    ''' line out of the new and dirty states.
    ''' </summary>
    Friend Sub SetTotalValue(ByVal am As Decimal, ByVal oth As Decimal, ByVal pVal4 As Decimal, ByVal pVal5 As Decimal, ByVal r As Decimal, ByVal i As Decimal)
        _amount.Float = am
        _txnAmount.Float = oth
        _val04.Float = pVal4
        _val05.Float = pVal5
        _latValue.Float = am
        _totalR = Math.Abs(r)
        _totalI = Math.Abs(i)
        _quantity.Float = _totalR - _totalI
        MarkOld()
    End Sub

    ''' <summary>
    ''' Builds the "|"-separated reference list: the configured ICReference formula is evaluated
    ''' against this line, with GetVariable supplying its variables, then item, movement-type and
    ''' location tags are added and merged with DocLinkCreator's list. Blank entries and duplicates
    ''' are dropped. A formula that fails to parse raises a business-rule message that includes the
    ''' formula.
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Dim mfList As New List(Of String)

        'GETTING BO REFERENCE
        Try
            Dim x As New Evaluator(eParserSyntax.VB, False)
            x.AddEnvironmentFunctions(Me)
            mfList.Add(x.Parse(DMD.GetDMDInfo.ICReference).value.ToString)
            x.RemoveEnvironmentFunctions(Me)
        Catch ex As Exception
            ExceptionThower.BusinessRuleStop( _
            "Formular {0} is not correct. Detail error:{1}", _
            DMD.GetDMDInfo.ICReference, _
            ex.Message)
        End Try

        mfList.Add("IR#" & _itemCode)
        mfList.Add("MD#" & _mvmntType)
        mfList.Add("LO#" & _location)


        Dim retList As List(Of String) = DocLinkCreator.Get_DOL_RefList(Me)
        Dim ret = (From itm As String In mfList.Union(retList)
                   Where Not itm Is Nothing AndAlso Not itm.Trim = ""
                   Select itm).Distinct
        ' An empty set gives an empty string rather than a lone separator.
        If ret.Count = 0 Then Return String.Empty
        Return String.Join("|", ret.ToArray)
    End Function

    Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' Every movement line reports the same transaction type, "INV".
        Return "INV"
    End Function

    ''' <summary>
    ''' Exports the line as a flat row of attributes. MvmntValue and LatValue both carry the raw
    ''' latest value, StdValue is absolute and AveValue keeps its sign. Getters that call
    ''' CanReadProperty can throw during export.
    ''' </summary>
    Friend Function ToXMLRow() As XElement
        Dim xml As XElement = <row
                                  MvmntType=<%= MvmntType %>
                                  Period=<%= Period %>
                                  MvmntDate=<%= MvmntDate %>
                                  BatchNo=<%= BatchNo %>
                                  BatchLine=<%= BatchLine %>
                                  MvmntRef=<%= MvmntRef %>
                                  RecptRef=<%= RecptRef %>
                                  Location=<%= Location %>
                                  ItemCode=<%= ItemCode %>
                                  Units=<%= Units %>
                                  Quantity=<%= Quantity %>
                                  Cost=<%= Cost %>
                                  MvmntValue=<%= _latValue.Float %>
                                  StdValue=<%= StdValue %>
                                  LatValue=<%= _latValue.Float %>
                                  AveValue=<%= _aveValue.Float %>
                                  AuditDate=<%= AuditDate %>
                                  AccntCode=<%= AccntCode %>
                                  AssetCode=<%= AssetCode %>
                                  AssetSub=<%= AssetSub %>
                                  AnalM0=<%= AnalM0 %>
                                  AnalM1=<%= AnalM1 %>
                                  AnalM2=<%= AnalM2 %>
                                  AnalM3=<%= AnalM3 %>
                                  AnalM4=<%= AnalM4 %>
                                  AnalM5=<%= AnalM5 %>
                                  AnalM6=<%= AnalM6 %>
                                  AnalM7=<%= AnalM7 %>
                                  AnalM8=<%= AnalM8 %>
                                  AnalM9=<%= AnalM9 %>/>

        Return xml
    End Function

    Private Function IXML_ToXMLRow() As System.Xml.Linq.XElement Implements Helper.IXML.ToXMLRow
        ' The IXML interface forwards to the Friend method, so both return the same row.
        Return ToXMLRow()
    End Function

    Friend Sub SetAsNew()
        ' Lets other types in the assembly reset the line to new, so the next save inserts it.
        MarkNew()
    End Sub

    ''' <summary>
    ''' Deletes the line's main and extension rows by direct SQL, but only when it has a work-order
    ''' number. Deletion is logged first, and afterwards the stored average values for the item and
    ''' location are recalculated. Any exception is logged and not rethrown, so the caller carries
    ''' on.
    ''' </summary>
    Friend Sub DeleteWorkOrderMovement()
        Try
            ALOG.Log("Del Movement", GetIdValue.ToString, String.Format("Delete movement of work order {0}", WorkOrd), "Delete")
            ' A line without a work order is only logged and left in place; the audit log entry
            ' above has already been written.
            If String.IsNullOrEmpty(WorkOrd) Then
                TextLogger.Log("Only movement lines with Work Order Number can be deleted. Movement {0}-{1} have an empty Work Order Number", MvmntRef, MvmntLine)
                Exit Sub
            End If

            Dim ItemCode As String = Me.ItemCode
            Dim Location As String = Me.Location
            Dim sql As String
            sql = <Script>DELETE SMMFMOV<%= Context.velvatixContext.CurrentBECode %> WHERE MVMNT_REF='<%= SqlText(MvmntRef) %>' AND MVMNT_LINE='<%= SqlText(MvmntLine) %>'</Script>.Value
            Dim sql1 As String
            sql1 = <Script>DELETE SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT WHERE MVMNT_REF='<%= SqlText(MvmntRef) %>' AND MVMNT_LINE='<%= SqlText(MvmntLine) %>'</Script>.Value
            ' The main row is deleted before the extension row, each through a separate command.
            SQLCommander.RunInsertUpdate(sql, "", 0)
            SQLCommander.RunInsertUpdate(sql1, "", 0)

            ' The averages are recalculated only after both rows are gone, so the deleted movement
            ' no longer counts.
            velvatix.BO.PB.IBInfo.Update_IB_AVE_Value(ItemCode, Location)
            velvatix.BO.PB.IRInfo.Update_IR_AVE_Value(ItemCode)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub


End Class

End Namespace
