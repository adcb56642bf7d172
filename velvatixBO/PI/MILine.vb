' Holds one stock movement line read from an XML element and writes it through stored procedures,
' first a main parameter set and then an extended one, to either the Hold destination or the live
' movement procedures. FetchObject loads and trims every attribute, then Normalize_RI sets the
' signs of quantity and amounts from the movement type. prepareDBValues must run before a save,
' because it copies the indicator, balance flags, status and stock unit into fields that
' AddInsertParameters sends. The one-letter RiInd indicator drives sign handling in SQuantity,
' SValue1, DecorateValueSign and CloneTransferReceiptLine, which splits a transfer into an issue
' and a mirrored receipt line. CSLA validation rules check codes against lookup lists, and the
' running-balance rule on Quantity can be suspended by the caller.
Imports System.Data
Imports System.Data.SqlClient
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Xml

Namespace PI

<Serializable()> Partial Public Class MILine
    Inherits Csla.BusinessBase(Of MILine)
    Implements ICurrencyConvertable

#Region "Reosurces"
    ''' <summary>
    ''' One-letter indicator codes that RiInd is compared against. SQuantity and SValue1 return zero
    ''' for any other code, but DecorateValueSign treats every non-receipt code as negative.
    ''' </summary>
    Private Const STR_Transfer As String = "T"
    Private Const STR_Receipt As String = "R"
    Private Const STR_Issue As String = "I"
    ''' <summary>
    ''' Resource key passed to ResStr. QuantityValidator uses the returned text as a composite
    ''' format with four arguments: item, location, balance and stock unit.
    ''' </summary>
    Private Const STR_OVERFREEBALANCE As String = "OVERFREEBALANCE"
#End Region

#Region " Business Properties and Methods "

    Private _mvmntRef As String
    ''' <summary>
    ''' Assigned through Friend access. When True, prepareDBValues chooses the status from the
    ''' movement type's PrintDoc flag instead of calling ICContext.GetStatus.
    ''' </summary>
    Friend _isPickup As Boolean

    Public Property MvmntRef() As String
        Get
            Return _mvmntRef
        End Get
        Set(ByVal Value As String)
            ' Null becomes an empty string before the comparison, so this setter never stores
            ' Nothing. Like most setters in this part of the class, it does not call
            ' PropertyHasChanged, so a change neither marks the line dirty nor re-runs its rules;
            ' CheckRules does that explicitly.
            If Value Is Nothing Then Value = String.Empty
            If Not _mvmntRef.Equals(Value) Then
                _mvmntRef = Value
            End If
        End Set
    End Property

    Friend _mvmntLine As Integer

    ''' <summary>
    ''' Line number within the movement. Both insert parameter sets pad it to four digits when
    ''' writing, so 7 is sent as "0007".
    ''' </summary>
    Public Property MvmntLine() As Integer
        Get
            Return Nz(_mvmntLine, 0)
        End Get
        Set(ByVal Value As Integer)
            _mvmntLine = String.Format("{0:0000}", Value)
        End Set
    End Property

 
    Friend _mmKeyId As String

    Private _location As String
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _
            _location.Equals(Value) Then
                _location = Value
            End If
        End Set
    End Property
    Private _itemCode As String
 

    Public Property ItemCode() As String
        Get
            ' The getter returns the trimmed code, but ItemInfo and ItemLocationKey read the field
            ' directly. FetchObject trims on load, so both agree for fetched lines.
            Return _itemCode.Trim
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _
            _itemCode.Equals(Value) Then
                _itemCode = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks the item up by code on every call. ItemDescription, Units, prepareDBValues and
    ''' QuantityValidator therefore each repeat the lookup.
    ''' </summary>
    Public Function ItemInfo() As BO.PB.IRInfo
        Return PB.IRInfoList.GetIRinfo(_itemCode)
    End Function

    Public ReadOnly Property ItemDescription()
        Get
            Return ItemInfo.Descriptn
        End Get
    End Property
  
    Friend _mvmntDate As SmartDate

    ''' <summary>
    ''' Exposed as text through the SmartDate. SDate hands the underlying value to the
    ''' ICurrencyConvertable contract, and the insert parameters send its DBValue.
    ''' </summary>
    Public Property MvmntDate() As String
        Get
            Return _mvmntDate.Text
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _mvmntDate.Equals(Value) Then
                _mvmntDate.Text = Value
            End If
        End Set
    End Property

    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _mvmntDate
    End Function

    Private _sequence As Integer
    Private _status As String

    Private _period As SmartPeriod

    ''' <summary>
    ''' Period text backed by a SmartPeriod. SPeriod returns the underlying value for currency
    ''' conversion, and both parameter sets send its DBValue.
    ''' </summary>
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _period.Equals(Value) Then
                _period.Text = Value
            End If
        End Set
    End Property

    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function
    Private _recptRef As String

    Friend _batchLine As Integer

    ''' <summary>
    ''' Batch line within the parent batch. AddInsertParameters pads it to five digits, so 12
    ''' becomes "00012". It is also part of the identity string built in GetIdValue.
    ''' </summary>
    Public Property BatchLine() As Integer
        Get
            Return Nz(_batchLine, 0)
        End Get
        Set(ByVal Value As Integer)
            If Not _batchLine.Equals(Value) Then
                _batchLine = Value
            End If
        End Set
    End Property

    Public Property RecptRef() As String
        Get
            Return _recptRef
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _recptRef.Equals(Value) Then
                _recptRef = Value
            End If
        End Set
    End Property

    Private _units As String

    Public ReadOnly Property Units() As String
        Get
            Return ItemInfo.UnitStock
        End Get
    End Property
    Friend _mvmntType As String

    Public Property MvmntType() As String
        Get
            Return _mvmntType.Trim
        End Get
        Set(ByVal Value As String)
             
            Value = Nz(Value, String.Empty)
            If Not _mvmntType.Equals(Value) Then
                _mvmntType = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looks up the movement type by the stored code on every call. RiInd, UpdtePhys, UpdteOrdr,
    ''' NeedM, Normalize_RI, prepareDBValues and the custom validators all read from this result.
    ''' </summary>
    Public Function MvmntTypeInfo() As MDInfo
        Return velvatix.BO.PI.MDInfoList.GetMDinfo(_mvmntType)
    End Function


    Friend _riInd As String
    Public ReadOnly Property RiInd() As String
        Get
            ' The getter writes its result back into _riInd. prepareDBValues and
            ' CloneTransferReceiptLine also assign that field directly. SQuantity, SValue1,
            ' DecorateValueSign, MValidator, ToLocValidator and the clone all branch on the value
            ' returned here.
            _riInd = Nz(_riInd, MvmntTypeInfo.Rit)
            Return _riInd
        End Get
    End Property

    Private _updtePhys As String
    Private _updteOrdr As String

    Public ReadOnly Property UpdtePhys() As Boolean
        Get
            Return (MvmntTypeInfo.PhBalance)
        End Get
    End Property

    Public ReadOnly Property UpdteOrdr() As Boolean
        Get
            Return (MvmntTypeInfo.OrderBalance)
        End Get
    End Property

    Private _allocRef As String

    Public Property AllocRef() As String
        Get
            Return _allocRef
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _allocRef.Equals(Value) Then
                _allocRef = Value
            End If
        End Set
    End Property

#Region "ADP"
    Friend _auditDate As SmartDate

    Public Property AuditDate() As String
        Get
            Return _auditDate.Text
        End Get
        Set(ByVal Value As String)
            If Not _auditDate.Equals(Value) Then
                _auditDate.Text = Value
            End If
        End Set
    End Property

    Private _serialIdx As String

    Private _linkedText As String

    Private _idEntered As String

    Private _idAlloc As String
    Public Property IdAlloc() As String
        Get
            Return _idAlloc
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _idAlloc.Equals(Value) Then
                _idAlloc = Value
            End If
        End Set
    End Property

    Private _accntCode As String

    ''' <summary>
    ''' Part of the ICurrencyConvertable contract. AccountValidator requires it, and checks it
    ''' against live account codes, only when the movement type asks for an account on each line.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode.Equals(Value) Then
                _accntCode = Value
            End If
        End Set
    End Property

    Private _assetCode As String

    ''' <summary>
    ''' Validated by AssetValidator only when the movement type asks for an asset code on each line.
    ''' The asset sub-code has no rule of its own.
    ''' </summary>
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetCode.Equals(Value) Then
                _assetCode = Value
            End If
        End Set
    End Property

    Private _assetSub As String

    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetSub.Equals(Value) Then
                _assetSub = Value
            End If
        End Set
    End Property

    Private _analM0 As String

    ''' <summary>
    ''' Source-side analysis code for category M0; AnalM1 to AnalM9 follow the same pattern.
    ''' MValidator checks each field against its category. CloneTransferReceiptLine swaps these with
    ''' the To fields when it builds the receipt line.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            Return _analM0
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM0.Equals(Value) Then
                _analM0 = Value
            End If
        End Set
    End Property

    Private _analM1 As String

    Public Property AnalM1() As String
        Get
            Return _analM1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM1.Equals(Value) Then
                _analM1 = Value
            End If
        End Set
    End Property

    Private _analM2 As String

    Public Property AnalM2() As String
        Get
            Return _analM2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM2.Equals(Value) Then
                _analM2 = Value
            End If
        End Set
    End Property

    Private _analM3 As String

    Public Property AnalM3() As String
        Get
            Return _analM3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM3.Equals(Value) Then
                _analM3 = Value
            End If
        End Set
    End Property

    Private _analM4 As String

    Public Property AnalM4() As String
        Get
            Return _analM4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM4.Equals(Value) Then
                _analM4 = Value
            End If
        End Set
    End Property

    Private _analM5 As String

    Public Property AnalM5() As String
        Get
            Return _analM5
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM5.Equals(Value) Then
                _analM5 = Value
            End If
        End Set
    End Property

    Private _analM6 As String

    Public Property AnalM6() As String
        Get
            Return _analM6
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM6.Equals(Value) Then
                _analM6 = Value
            End If
        End Set
    End Property

    Private _analM7 As String

    Public Property AnalM7() As String
        Get
            Return _analM7
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM7.Equals(Value) Then
                _analM7 = Value
            End If
        End Set
    End Property

    Private _analM8 As String

    Public Property AnalM8() As String
        Get
            Return _analM8
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM8.Equals(Value) Then
                _analM8 = Value
            End If
        End Set
    End Property

    Private _analM9 As String

    Public Property AnalM9() As String
        Get
            Return _analM9
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _analM9.Equals(Value) Then
                _analM9 = Value
            End If
        End Set
    End Property



#End Region
    ''' <summary>
    ''' Absolute value of the rounded quantity. SQuantity reapplies a sign from RiInd, so the sign
    ''' stored in _quantity never reaches callers of these two methods.
    ''' </summary>
    Public Function AbsQuantity() As Decimal
        Return Math.Abs(_quantity.Float.RoundBV)
    End Function

    ''' <summary>
    ''' Receipts give +AbsQuantity, and issues and transfers give its negative: a stored quantity of
    ''' 10 on an issue returns -10. Any other indicator falls through the Select, and the function
    ''' returns Decimal's default of 0.
    ''' </summary>
    Public Function SQuantity() As Decimal
        Select Case RiInd
            Case STR_Receipt
                Return AbsQuantity()
            Case STR_Issue, STR_Transfer
                Return AbsQuantity() * -1
            Case Else

        End Select
    End Function

    Friend _origLineNo As String

    Friend _poValue As SmartFloat

    Public Property PoValue() As String
        Get
            Return _poValue.Float.ToFinancialAmountStr
        End Get
        Set(ByVal Value As String)
            If Not _poValue.Equals(Value) Then
                _poValue.Text = Value
                PropertyHasChanged("PoValue")
            End If
        End Set
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}", _mvmntRef, _mvmntLine, _batchLine)
    End Function

    ''' <summary>
    ''' Joins item and location with a colon, e.g. "ABC:MAIN", giving one key for each item at each
    ''' location.
    ''' </summary>
    Friend Function ItemLocationKey() As String
        Return String.Format("{0}:{1}", _itemCode, _location)
    End Function

#End Region

#Region "From Location"
    Private _toLocation As String

    Public Property ToLocation() As String
        Get
            Return _toLocation
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _
            _toLocation.Equals(Value) Then
                _toLocation = Value
            End If
        End Set
    End Property
    Private _toAnalM0 As String

    Public Property ToAnalM0() As String
        Get
            Return _toAnalM0
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM0.Equals(Value) Then
                _toAnalM0 = Value
            End If
        End Set
    End Property

    Private _toAnalM1 As String

    Public Property ToAnalM1() As String
        Get
            Return _toAnalM1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM1.Equals(Value) Then
                _toAnalM1 = Value
            End If
        End Set
    End Property

    Private _toAnalM2 As String

    Public Property ToAnalM2() As String
        Get
            Return _toAnalM2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM2.Equals(Value) Then
                _toAnalM2 = Value
            End If
        End Set
    End Property

    Private _toAnalM3 As String

    Public Property ToAnalM3() As String
        Get
            Return _toAnalM3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM3.Equals(Value) Then
                _toAnalM3 = Value
            End If
        End Set
    End Property

    Private _toAnalM4 As String

    Public Property ToAnalM4() As String
        Get
            Return _toAnalM4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM4.Equals(Value) Then
                _toAnalM4 = Value
            End If
        End Set
    End Property

    Private _toAnalM5 As String

    Public Property ToAnalM5() As String
        Get
            Return _toAnalM5
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM5.Equals(Value) Then
                _toAnalM5 = Value
            End If
        End Set
    End Property

    Private _toAnalM6 As String

    Public Property ToAnalM6() As String
        Get
            Return _toAnalM6
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM6.Equals(Value) Then
                _toAnalM6 = Value
            End If
        End Set
    End Property

    Private _toAnalM7 As String

    Public Property ToAnalM7() As String
        Get
            Return _toAnalM7
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM7.Equals(Value) Then
                _toAnalM7 = Value
            End If
        End Set
    End Property

    Private _toAnalM8 As String

    Public Property ToAnalM8() As String
        Get
            Return _toAnalM8
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM8.Equals(Value) Then
                _toAnalM8 = Value
            End If
        End Set
    End Property

    Private _toAnalM9 As String

    Public Property ToAnalM9() As String
        Get
            Return _toAnalM9
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _toAnalM9.Equals(Value) Then
                _toAnalM9 = Value
            End If
        End Set
    End Property




#End Region

#Region "values"

    ''' <summary>
    ''' True only when quantity and six amounts are all exactly zero: latest value, Val02, Val04,
    ''' Val05, transaction amount and amount. The standard and average values and the other Val
    ''' fields are not consulted.
    ''' </summary>
    Public Function IsZero() As Boolean
        Return _
        (_quantity.Float = 0 AndAlso _latValue.Float = 0 AndAlso _val02.Float = 0 AndAlso _val04.Float = 0 AndAlso _
         _val05.Float = 0 AndAlso _txnAmount.Float = 0 AndAlso _amount.Float = 0)
    End Function

    Friend _stdValue As SmartFloat

    ''' <summary>
    ''' Rounded with RoundBV both on write and on read. Normalize_RI and DecorateValueSign write the
    ''' field directly and so skip the rounding on write.
    ''' </summary>
    Public Property StdValue() As Decimal
        Get
            Return _stdValue.Float.RoundBV
        End Get
        Set(ByVal Value As Decimal)
            _stdValue.Float = Value.RoundBV
        End Set
    End Property

    Friend _latValue As SmartFloat

    Public Property LatValue() As Decimal
        Get
            Return _latValue.Float.RoundBV
        End Get
        Set(ByVal Value As Decimal)
            _latValue.Float = Value.RoundBV
        End Set
    End Property

    ''' <summary>
    ''' Unit cost derived from the latest value as |_latValue / SQuantity|. A value of -50 on an
    ''' issue of 10 gives |-50 / -10| = 5. A zero quantity, or an indicator for which SQuantity
    ''' returns 0, gives 0 instead of a division.
    ''' </summary>
    Public ReadOnly Property Cost() As Decimal
        Get
            If SQuantity() <> 0 Then
                Return Math.Abs(_latValue.Float / SQuantity())
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same figure as the LatValue getter, exposed read-only with its sign kept.
    ''' </summary>
    Public ReadOnly Property MvmntValue() As Decimal
        Get
            Return _latValue.Float.RoundBV
        End Get
    End Property


    Friend _aveValue As SmartFloat

    Public Property AveValue() As Decimal
        Get
            Return _aveValue.Float.RoundBV
        End Get
        Set(ByVal Value As Decimal)
            _aveValue.Float = Value.RoundBV
        End Set
    End Property
    Private _quantity As SmartFloat
    ''' <summary>
    ''' The format "#,###.###" adds thousands separators and up to three decimals, so 1234.5 reads
    ''' as "1,234.5" and zero reads as an empty string. The setter stores the text in the
    ''' SmartFloat.
    ''' </summary>
    Public Property Quantity() As String
        Get
            Return _quantity.Float.ToString("#,###.###")
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _quantity.Equals(Value) Then
                _quantity.Text = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rounded quantity with its stored sign, unlike AbsQuantity and SQuantity.
    ''' </summary>
    Public ReadOnly Property QTY() As Decimal
        Get
            Return _quantity.Float.RoundBV
        End Get


    End Property
#End Region

#Region "costvalues"

    Private _cost1 As SmartFloat

    Public Property Cost1() As String
        Get
            Return _cost1.Text
        End Get
        Set(ByVal Value As String)
            ' _Value1 is recomputed only here, as cost times signed quantity: a cost of 2.5 on an
            ' issue of 4 stores -10. A later change to Quantity or to the indicator leaves _Value1
            ' unchanged, so Quantity and the movement type must be set before the cost.
            Value = Nz(Value, String.Empty)
            If Not _cost1.Equals(Value) Then
                _cost1.Text = Value
                _Value1.Float = _cost1.Float * SQuantity()
            End If
        End Set
    End Property

    Friend _Value1 As SmartFloat



    Private _cost2 As SmartFloat

    Public Property Cost2() As String
        Get
            Return _cost2.Text
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _cost2.Equals(Value) Then
                ' Same derivation as Cost1, feeding _Value2 from the cost times the signed
                ' quantity at the moment of setting.
                _cost2.Text = Value
                _Value2.Float = _cost2.Float * SQuantity()
            End If
        End Set
    End Property

    Friend _Value2 As SmartFloat






    Private _cost3 As SmartFloat

    Public Property Cost3() As String
        Get
            Return _cost3.Text
        End Get
        Set(ByVal Value As String)
            Value = Nz(Value, String.Empty)
            If Not _cost3.Equals(Value) Then
                ' Same derivation as Cost1, feeding _Value3.
                _cost3.Text = Value
                _Value3.Float = _cost3.Float * SQuantity()
            End If


        End Set
    End Property

    Friend _Value3 As SmartFloat
    ''' <summary>
    ''' Returns _Value1 with its sign forced by RiInd: positive for receipts and negative for issues
    ''' and transfers, so -10 and 10 both read as -10 on an issue. Any other indicator returns the
    ''' default of 0.
    ''' </summary>
    Public ReadOnly Property SValue1() As Decimal
        Get

            Select Case RiInd
                Case STR_Receipt
                    Return Math.Abs(_Value1.Float)
                Case STR_Issue, STR_Transfer
                    Return Math.Abs(_Value1.Float) * -1
                Case Else

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Rewrites the field's sign in place; ByRef makes the change land on the field that was passed
    ''' in. A receipt becomes positive, and every other indicator, not just issue and transfer,
    ''' becomes negative.
    ''' </summary>
    Private Sub DecorateValueSign(ByRef value As SmartFloat)

        If RiInd = STR_Receipt Then
            value.Float = Math.Abs(value.Float)
        Else : value.Float = (Math.Abs(value.Float) * -1)
        End If

    End Sub
#End Region

#Region " Object-Database interaction"

    ''' <summary>
    ''' Running balance assigned through Friend access. QuantityValidator fails a balance-affecting,
    ''' non-receipt line when this value is below zero.
    ''' </summary>
    Friend _runningQty As Decimal

    ''' <summary>
    ''' Set only for the duration of SuppressNegativeQuatityBrokenRule, so that QuantityValidator
    ''' passes unconditionally during that one check.
    ''' </summary>
    Private _suppressNegativeBalance As Boolean

    ''' <summary>
    ''' Copies the indicator and both balance flags from the movement type, picks a status and takes
    ''' the stock unit from the item master. AddInsertParameters sends every field set here, so this
    ''' must run before Insert or Update.
    ''' </summary>
    Friend Sub prepareDBValues(ByVal parent As MI)


        With MvmntTypeInfo
            _riInd = .Rit
            _updtePhys = .PhBalanceYN
            _updteOrdr = .OrderBalanceYN

            If _isPickup Then
                ' A pickup line gets status "05" when the movement type prints a document and "85"
                ' otherwise. Other lines get their status from ICContext.GetStatus, which receives
                ' this line.
                If .PrintDoc Then _status = "05" Else _status = "85" ' for pickup set status 85

            Else : _status = ICContext.GetStatus(Me)

            End If
        End With

        ' Replaces any Units value read from the XML with the item's current stock unit.
        _units = ItemInfo.UnitStock

    End Sub

    ''' <summary>
    ''' Re-runs the rules of every property that has one, except Quantity. Quantity has its own
    ''' entry points below because its rule can be suspended. This is needed because most setters
    ''' here do not trigger rule checks themselves.
    ''' </summary>
    Friend Sub CheckRules()
        ValidationRules.CheckRules("MvmntType")
        ValidationRules.CheckRules("Location")
        ValidationRules.CheckRules("ItemCode")
        ValidationRules.CheckRules("Period")
        ValidationRules.CheckRules("MvmntDate")
        ValidationRules.CheckRules("MvmntRef")
        ValidationRules.CheckRules("AssetCode")
        ValidationRules.CheckRules("AccntCode")
        ValidationRules.CheckRules("RecptRef")
        ValidationRules.CheckRules("AuditDate")
        ValidationRules.CheckRules("AnalM0")
        ValidationRules.CheckRules("AnalM1")
        ValidationRules.CheckRules("AnalM2")
        ValidationRules.CheckRules("AnalM3")
        ValidationRules.CheckRules("AnalM4")
        ValidationRules.CheckRules("AnalM5")
        ValidationRules.CheckRules("AnalM6")
        ValidationRules.CheckRules("AnalM7")
        ValidationRules.CheckRules("AnalM8")
        ValidationRules.CheckRules("AnalM9")
        ValidationRules.CheckRules("ToLocation")
        ValidationRules.CheckRules("ToAnalM0")
        ValidationRules.CheckRules("ToAnalM1")
        ValidationRules.CheckRules("ToAnalM2")
        ValidationRules.CheckRules("ToAnalM3")
        ValidationRules.CheckRules("ToAnalM4")
        ValidationRules.CheckRules("ToAnalM5")
        ValidationRules.CheckRules("ToAnalM6")
        ValidationRules.CheckRules("ToAnalM7")
        ValidationRules.CheckRules("ToAnalM8")
        ValidationRules.CheckRules("ToAnalM9")
    End Sub

    ''' <summary>
    ''' Runs the Quantity rule with the flag raised, so QuantityValidator returns True and clears
    ''' any negative-balance error it had reported. The flag is then lowered, so the next
    ''' CheckQuantity call tests the balance again.
    ''' </summary>
    Friend Sub SuppressNegativeQuatityBrokenRule()
        _suppressNegativeBalance = True
        ValidationRules.CheckRules("Quantity")
        _suppressNegativeBalance = False
    End Sub

    Friend Sub CheckQuantity()
        ValidationRules.CheckRules("Quantity")
    End Sub

#Region " Business Roles "

    ''' <summary>
    ''' Passes when the check is suppressed, when the movement type does not affect the physical
    ''' balance, or when its Rit is a receipt. Otherwise it fails only when _runningQty is negative.
    ''' </summary>
    Private Shared Function QuantityValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim line As MILine = Target
        Dim mvmntInfo As MDInfo

        If line._suppressNegativeBalance Then Return True

        mvmntInfo = line.MvmntTypeInfo

        If Not mvmntInfo.PhBalance Then
            Return True
        ElseIf mvmntInfo.Rit = "R" Then
            Return True
        End If

        If line._runningQty < 0 Then
            ' The third argument is _runningQty minus the signed quantity. With _runningQty at -3
            ' and an issue of 10 (SQuantity -10), the message shows -3 - (-10) = 7.
            e.Description = String.Format(ResStr(STR_OVERFREEBALANCE), line.ItemCode, line.Location, line._runningQty - line.SQuantity, line.ItemInfo.UnitStock)
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' Only when the movement type requires an asset code on each line does the whole target and
    ''' rule-args pair go to the asset list lookup; otherwise the rule passes.
    ''' </summary>
    Private Shared Function AssetValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim line As MILine = Target

        If line.MvmntTypeInfo.AssetCodePerLine Then
            Return velvatix.BO.FA.ARInfoList.ContainsCode(Target, e)
        Else : Return True
        End If
    End Function

    Private Shared Function AccountValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim line As MILine = Target

        If line.MvmntTypeInfo.AccntPerLine Then
            ' AndAlso stops at the required check, so an empty account reports the required
            ' message and the live-code lookup runs only for a non-empty code.
            Return _
            (Csla.Validation.CommonRules.StringRequired(Target, e) AndAlso
             velvatix.BO.LA.CAInfoList.ContainsLiveCode(Target, e))
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' The audit date is mandatory only when the movement type's AuditDate flag is set; otherwise
    ''' any value, including empty, passes.
    ''' </summary>
    Private Shared Function AuditDateValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim line As MILine = Target

        If line.MvmntTypeInfo.AuditDate Then
            Return Csla.Validation.CommonRules.StringRequired(Target, e)
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' The receipt reference is mandatory only when the movement type's ReceiptRef flag is set.
    ''' </summary>
    Private Shared Function RecptRefValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim line As MILine = Target

        If line.MvmntTypeInfo.ReceiptRef Then
            Return Csla.Validation.CommonRules.StringRequired(Target, e)
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' Shared by all twenty analysis fields. The AnalRuleArg carries the property name, which tells
    ''' source fields from To fields, and the analysis category. A field passes without a lookup
    ''' when it is a To field on a non-transfer line, when the category is not needed, or when the
    ''' category is not validated.
    ''' </summary>
    Private Shared Function MValidator(Of T As MILine, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim mi As MILine = Target
        Dim MCategory As String

        ' This parses as (RiInd = "T") = False, so To-side analysis fields are checked only on
        ' transfer lines.
        If mi.RiInd = "T" = False AndAlso e.PropertyName.Contains("ToAnalM") Then Return True

        MCategory = e.AnalysisCategory
        ' NeedM answers False for a category absent from NDInfoList, so that category's field is
        ' accepted as it is.
        If mi.NeedM(MCategory) = False Then Return True
        If BO.LA.NDInfoList.NonValidated(MCategory) Then Return True
        Return CATMInfoList.ContainsLiveCode(Target, e)
    End Function

    ''' <summary>
    ''' Non-transfer lines pass. A transfer with no destination gets a fixed message, and any other
    ''' destination must be a live location code.
    ''' </summary>
    Private Shared Function ToLocValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim mi As MILine = Target

        If mi.RiInd <> STR_Transfer Then
            Return True
        ElseIf String.IsNullOrEmpty(mi.ToLocation) Then
            e.Description = ResStr("Transfer Movements require To Location")
            Return False
        Else : Return PB.LOInfoList.ContainsLiveCode(Target, e)
        End If
    End Function

    ''' <summary>
    ''' The movement type decides whether a category is needed only when NDInfoList knows the
    ''' category code; an unknown category is never needed.
    ''' </summary>
    Private Function NeedM(ByVal MCategory As String) As Boolean
        If BO.LA.NDInfoList.ContainsCode(MCategory) Then
            Return MvmntTypeInfo.NeedM(MCategory)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Registers every validation rule of the line. Each property named here must also appear in
    ''' CheckRules, or in CheckQuantity for Quantity, for an explicit re-check to cover it.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        With ValidationRules

            .AddRule(AddressOf StringRequired, "MvmntType")
            .AddRule(AddressOf StringRequired, "Period")
            ' MvmntType carries two rules, a required check and a lookup of the code in the
            ' movement type list.
            .AddRule(AddressOf MDInfoList.ContainsCode, "MvmntType")

            .AddRule(AddressOf StringRequired, "MvmntRef")

            .AddRule(AddressOf StringRequired, "Location")

            .AddRule(AddressOf StringRequired, "MvmntDate")

            .AddRule(AddressOf PB.LOInfoList.ContainsLiveCode, "Location")

            ' The movement date must satisfy LDInfo.ContainsValidDate as well as being non-empty.
            .AddRule(AddressOf BO.LA.LDInfo.ContainsValidDate, "MvmntDate")


            .AddRule(AddressOf StringRequired, "ItemCode")


            .AddRule(AddressOf PB.IRInfoList.ContainsLiveCode, "ItemCode")
            .AddRule(AddressOf QuantityValidator, "Quantity")

            .AddRule(AddressOf AssetValidator, "AssetCode")
            .AddRule(AddressOf AccountValidator, "AccntCode")
            .AddRule(AddressOf AuditDateValidator, "AuditDate")
            .AddRule(AddressOf RecptRefValidator, "RecptRef")

            ' Each AnalRuleArg pairs a property name with its analysis category, e.g. AnalM3 with
            ' M3, which MValidator reads back as PropertyName and AnalysisCategory.
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM0", "M0"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM1", "M1"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM2", "M2"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM3", "M3"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM4", "M4"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM5", "M5"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM6", "M6"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM7", "M7"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM8", "M8"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM9", "M9"))

            'To location

            .AddRule(AddressOf ToLocValidator, "ToLocation")

            ' The To fields reuse the same M0 to M9 categories as the source fields; MValidator
            ' passes them unless the line is a transfer.
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM0", "M0"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM1", "M1"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM2", "M2"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM3", "M3"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM4", "M4"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM5", "M5"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM6", "M6"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM7", "M7"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM8", "M8"))
            .AddRule(Of MILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("ToAnalM9", "M9"))
 

        End With

    End Sub

    ''' <summary>
    ''' CSLA calls this to register rules. The class's own rules are added before the base class
    ''' adds its rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        MyBase.AddBusinessRules()

    End Sub

    ''' <summary>
    ''' Checks a permission whose key is the full type name of M, a dot and
    ''' "OVERRIDENEGATIVEBALANCE".
    ''' </summary>
    Friend Shared Function CanOverrideInsufficientStock() As Boolean
        Return _
        velvatix.UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(M).ToString, "OverrideNegativeBalance".ToUpper))
    End Function
#End Region

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds a line from the XmlReader's current element.
    ''' </summary>
    Friend Shared Function GetMILine(ByVal XmlRD As XmlReader) As MILine
        Return New MILine(XmlRD)
    End Function

    ''' <summary>
    ''' Only transfer lines produce a copy; any other indicator returns Nothing. The original is
    ''' relabelled as an issue at the source location, and the copy is a receipt at the destination
    ''' with locations and analysis codes swapped. For 10 units moved from A to B, the original
    ''' issues 10 at A and the copy receives 10 at B, with A as its ToLocation.
    ''' </summary>
    Friend Function CloneTransferReceiptLine() As MILine

        If RiInd <> STR_Transfer Then Return Nothing
        ' After this assignment RiInd returns "I". SQuantity treats issues and transfers alike, so
        ' the original's quantity sign is unchanged, but it is now saved with @RI_IND "I".
        _riInd = STR_Issue

        Dim newMI As MILine = Clone()
        ' A copy of a saved line would otherwise keep IsNew False. MarkNew sends it down the
        ' insert path, and MarkAsChild keeps it saveable only through its parent.
        newMI.MarkNew()
        newMI.MarkAsChild()

        newMI._riInd = STR_Receipt
        ' The three values are forced positive for the receipt. The quantity is left as copied,
        ' because SQuantity derives its sign from RiInd and DecorateValueSign rewrites the field
        ' at save time.
        newMI._stdValue.Float = Math.Abs(newMI._stdValue.Float)
        newMI._latValue.Float = Math.Abs(newMI._latValue.Float)
        newMI._aveValue.Float = Math.Abs(newMI._aveValue.Float)
        newMI._allocRef = String.Empty
        ' The status is computed after _riInd becomes a receipt, so GetStatus sees the copy as a
        ' receipt.
        newMI._status = ICContext.GetStatus(newMI)
        ' These property setters do not call PropertyHasChanged, so the copy's rules are not
        ' re-run by the swap; call CheckRules on it to validate the new location and analysis
        ' codes.
        newMI.Location = ToLocation
        newMI.AnalM0 = ToAnalM0
        newMI.AnalM1 = ToAnalM1
        newMI.AnalM2 = ToAnalM2
        newMI.AnalM3 = ToAnalM3
        newMI.AnalM4 = ToAnalM4
        newMI.AnalM5 = ToAnalM5
        newMI.AnalM6 = ToAnalM6
        newMI.AnalM7 = ToAnalM7
        newMI.AnalM8 = ToAnalM8
        newMI.AnalM9 = ToAnalM9

        newMI.ToLocation = Location
        newMI.ToAnalM0 = AnalM0
        newMI.ToAnalM1 = AnalM1
        newMI.ToAnalM2 = AnalM2
        newMI.ToAnalM3 = AnalM3
        newMI.ToAnalM4 = AnalM4
        newMI.ToAnalM5 = AnalM5
        newMI.ToAnalM6 = AnalM6
        newMI.ToAnalM7 = AnalM7
        newMI.ToAnalM8 = AnalM8
        newMI.ToAnalM9 = AnalM9


        ' Commits the CSLA edit level on the copy before it is returned.
        newMI.ApplyEdit()

        Return newMI

    End Function
#End Region

#Region " Data Access "
    ''' <summary>
    ''' RunLocal keeps this data portal fetch in the calling process, as the XmlReader it reads from
    ''' lives there.
    ''' </summary>
    <Csla.RunLocal()> Private Sub Fetch(ByVal dr As XmlReader)

        FetchObject(dr)

    End Sub

    Private Sub FetchObject(ByVal dr As XmlReader)

        ' Each attribute is trimmed on load. Names match the property names, apart from toLocation
        ' further down.
        _mvmntRef = Nz(dr.GetAttribute("MvmntRef"), String.Empty).Trim
        _location = Nz(dr.GetAttribute("Location"), String.Empty).Trim
        _itemCode = Nz(dr.GetAttribute("ItemCode"), String.Empty).Trim
        _mvmntDate.Text = Nz(dr.GetAttribute("MvmntDate"), String.Empty).Trim
        _recptRef = Nz(dr.GetAttribute("RecptRef"), String.Empty).Trim
        _quantity.Text = Nz(dr.GetAttribute("Quantity"), "0").Trim
        _cost1.Text = Nz(dr.GetAttribute("Cost1"), String.Empty).Trim
        _stdValue.Text = Nz(dr.GetAttribute("StdValue"), String.Empty).Trim
        _latValue.Text = Nz(dr.GetAttribute("LatValue"), String.Empty).Trim
        _aveValue.Text = Nz(dr.GetAttribute("AveValue"), String.Empty).Trim
        _period.Text = Nz(dr.GetAttribute("Period"), String.Empty).Trim
        ' Read from the XML but replaced by prepareDBValues with the item's stock unit before any
        ' save.
        _units = Nz(dr.GetAttribute("Units"), String.Empty).Trim
        _mvmntType = Nz(dr.GetAttribute("MvmntType"), String.Empty).Trim

        _auditDate.Text = Nz(dr.GetAttribute("AuditDate"), String.Empty).Trim

        _accntCode = Nz(dr.GetAttribute("AccntCode"), String.Empty).Trim
        _assetCode = Nz(dr.GetAttribute("AssetCode"), String.Empty).Trim
        _assetSub = Nz(dr.GetAttribute("AssetSub"), String.Empty).Trim
        _analM0 = Nz(dr.GetAttribute("AnalM0"), String.Empty).Trim
        _analM1 = Nz(dr.GetAttribute("AnalM1"), String.Empty).Trim
        _analM2 = Nz(dr.GetAttribute("AnalM2"), String.Empty).Trim
        _analM3 = Nz(dr.GetAttribute("AnalM3"), String.Empty).Trim
        _analM4 = Nz(dr.GetAttribute("AnalM4"), String.Empty).Trim
        _analM5 = Nz(dr.GetAttribute("AnalM5"), String.Empty).Trim
        _analM6 = Nz(dr.GetAttribute("AnalM6"), String.Empty).Trim
        _analM7 = Nz(dr.GetAttribute("AnalM7"), String.Empty).Trim
        _analM8 = Nz(dr.GetAttribute("AnalM8"), String.Empty).Trim
        _analM9 = Nz(dr.GetAttribute("AnalM9"), String.Empty).Trim
        ' PoValue is loaded into the SmartFloat through its text form like the other amounts.
        _poValue.Text = Nz(dr.GetAttribute("PoValue"), 0).Trim
        _lotNo = Nz(dr.GetAttribute("LotNo"), String.Empty).Trim
        _prodDate.Text = Nz(dr.GetAttribute("ProdDate"), String.Empty).Trim
        _expiryDate.Text = Nz(dr.GetAttribute("ExpiryDate"), String.Empty).Trim
        _serialNo = Nz(dr.GetAttribute("SerialNo"), String.Empty).Trim
        _barCode = Nz(dr.GetAttribute("BarCode"), String.Empty).Trim
        _txnAmount.Text = Nz(dr.GetAttribute("TxnAmount"), String.Empty).Trim
        _convCode = Nz(dr.GetAttribute("ConvCode"), String.Empty).Trim
        _amount.Text = Nz(dr.GetAttribute("Amount"), String.Empty).Trim
        _val01.Text = Nz(dr.GetAttribute("Val01"), String.Empty).Trim
        _val02.Text = Nz(dr.GetAttribute("Val02"), String.Empty).Trim
        _val03.Text = Nz(dr.GetAttribute("Val03"), String.Empty).Trim
        _val04.Text = Nz(dr.GetAttribute("Val04"), String.Empty).Trim
        _val05.Text = Nz(dr.GetAttribute("Val05"), String.Empty).Trim
        _val06.Text = Nz(dr.GetAttribute("Val06"), String.Empty).Trim
        _val07.Text = Nz(dr.GetAttribute("Val07"), String.Empty).Trim
        _val08.Text = Nz(dr.GetAttribute("Val08"), String.Empty).Trim
        _val09.Text = Nz(dr.GetAttribute("Val09"), String.Empty).Trim
        _val10.Text = Nz(dr.GetAttribute("Val10"), String.Empty).Trim
        _val11.Text = Nz(dr.GetAttribute("Val11"), String.Empty).Trim
        _val12.Text = Nz(dr.GetAttribute("Val12"), String.Empty).Trim
        _val13.Text = Nz(dr.GetAttribute("Val13"), String.Empty).Trim
        _val14.Text = Nz(dr.GetAttribute("Val14"), String.Empty).Trim
        _val15.Text = Nz(dr.GetAttribute("Val15"), String.Empty).Trim
        _salesOrd = Nz(dr.GetAttribute("SalesOrd"), String.Empty).Trim
        _salesOrdLine = Nz(dr.GetAttribute("SalesOrdLine"), String.Empty).Trim
        _purchOrd = Nz(dr.GetAttribute("PurchOrd"), String.Empty).Trim
        _purchOrdLine = Nz(dr.GetAttribute("PurchOrdLine"), String.Empty).Trim
        _invoiceNo = Nz(dr.GetAttribute("InvoiceNo"), String.Empty).Trim
        _invoiceLine = Nz(dr.GetAttribute("InvoiceLine"), String.Empty).Trim
        _docPref1 = Nz(dr.GetAttribute("DocPref1"), String.Empty).Trim
        _docPref2 = Nz(dr.GetAttribute("DocPref2"), String.Empty).Trim
        _docPref3 = Nz(dr.GetAttribute("DocPref3"), String.Empty).Trim
        _docPref4 = Nz(dr.GetAttribute("DocPref4"), String.Empty).Trim
        _docNo1.Text = Nz(dr.GetAttribute("DocNo1"), String.Empty).Trim
        _docNo2.Text = Nz(dr.GetAttribute("DocNo2"), String.Empty).Trim
        _docNo3.Text = Nz(dr.GetAttribute("DocNo3"), String.Empty).Trim
        _docNo4.Text = Nz(dr.GetAttribute("DocNo4"), String.Empty).Trim
        _movDesc1 = Nz(dr.GetAttribute("MovDesc1"), String.Empty).Trim
        _movDesc2 = Nz(dr.GetAttribute("MovDesc2"), String.Empty).Trim
        _movDesc3 = Nz(dr.GetAttribute("MovDesc3"), String.Empty).Trim
        _movDesc4 = Nz(dr.GetAttribute("MovDesc4"), String.Empty).Trim
        _movDesc5 = Nz(dr.GetAttribute("MovDesc5"), String.Empty).Trim
        _movDate1.Text = Nz(dr.GetAttribute("MovDate1"), String.Empty).Trim
        _movDate2.Text = Nz(dr.GetAttribute("MovDate2"), String.Empty).Trim
        _movDate3.Text = Nz(dr.GetAttribute("MovDate3"), String.Empty).Trim
        _movDate4.Text = Nz(dr.GetAttribute("MovDate4"), String.Empty).Trim
        _movDate5.Text = Nz(dr.GetAttribute("MovDate5"), String.Empty).Trim
        ' Looked up as "toLocation" with a lower-case t. XmlReader.GetAttribute matches names
        ' case-sensitively, so an attribute written as "ToLocation" is not read here.
        _toLocation = Nz(dr.GetAttribute("toLocation"), String.Empty).Trim
        _toAnalM0 = Nz(dr.GetAttribute("ToAnalM0"), String.Empty).Trim
        _toAnalM1 = Nz(dr.GetAttribute("ToAnalM1"), String.Empty).Trim
        _toAnalM2 = Nz(dr.GetAttribute("ToAnalM2"), String.Empty).Trim
        _toAnalM3 = Nz(dr.GetAttribute("ToAnalM3"), String.Empty).Trim
        _toAnalM4 = Nz(dr.GetAttribute("ToAnalM4"), String.Empty).Trim
        _toAnalM5 = Nz(dr.GetAttribute("ToAnalM5"), String.Empty).Trim
        _toAnalM6 = Nz(dr.GetAttribute("ToAnalM6"), String.Empty).Trim
        _toAnalM7 = Nz(dr.GetAttribute("ToAnalM7"), String.Empty).Trim
        _toAnalM8 = Nz(dr.GetAttribute("ToAnalM8"), String.Empty).Trim
        _toAnalM9 = Nz(dr.GetAttribute("ToAnalM9"), String.Empty).Trim
        ' Runs last because it needs _mvmntType, loaded above, and then rewrites the signs of the
        ' amounts that were just loaded.
        Normalize_RI()

    End Sub

    ''' <summary>
    ''' A line that is not dirty is skipped entirely, so none of its stored procedures run.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parent As MI)

        If Not Me.IsDirty Then
            Exit Sub
        End If

        ExecuteInsert(cn, parent)

    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal parent As MI)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            ' The Hold destination uses an insert-or-update procedure, and the live destination a
            ' plain insert. Both names embed parent._DTB, e.g. "ABC" gives
            ' "velvatix_ABCMOV_Insert".
            If parent.ImportDestination = MIDest.Hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH_InsertUpdate", parent._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV_Insert", parent._DTB)
            End If

            AddInsertParameters(cm, parent)

            cm.ExecuteNonQuery()
        End Using
        ' The extended attributes go in a second stored procedure call on the same connection,
        ' after the main row.
        ExecuteInsert_EXT(cn, parent)
    End Sub
    ''' <summary>
    ''' Same destination split as ExecuteInsert, but for the extended procedures. It sends only the
    ''' parameters built by AddInsertParameters_EXT.
    ''' </summary>
    Private Sub ExecuteInsert_EXT(ByVal cn As SqlConnection, ByVal parent As MI)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            If parent.ImportDestination = MIDest.Hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH1_EXT_InsertUpdate", parent._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV1_EXT_Insert", parent._DTB)
            End If

            AddInsertParameters_EXT(cm)

            cm.ExecuteNonQuery()
        End Using
    End Sub
    Private Sub AddInsertParameters(ByVal cm As SqlCommand, ByVal parent As MI)

        ' Every row from this class is sent with record type "M".
        cm.Parameters.AddWithValue("@REC_TYPE", "M")
        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef)
        ' Padded to four digits, e.g. 7 becomes "0007". The extended parameter set pads it the
        ' same way, so the two rows share the same line key.
        cm.Parameters.AddWithValue("@MVMNT_LINE", String.Format("{0:0000}", _mvmntLine))
        cm.Parameters.AddWithValue("@MM_KEY_ID", _mmKeyId)
        cm.Parameters.AddWithValue("@LOCATION", _location)
        cm.Parameters.AddWithValue("@ITEM_CODE", ItemCode)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@SEQUENCE", _sequence)
        cm.Parameters.AddWithValue("@STATUS", String.Format("{0:00}", _status))
        ' Sends the indicator assigned by prepareDBValues, or by CloneTransferReceiptLine for a
        ' transfer's receipt copy.
        cm.Parameters.AddWithValue("@RI_IND", RiInd)
        ' The parent's batch number and this line's batch line are both sent as five-digit
        ' strings.
        cm.Parameters.AddWithValue("@BATCH_NO", String.Format("{0:00000}", parent._BatchNo))
        cm.Parameters.AddWithValue("@BATCH_LINE", String.Format("{0:00000}", _batchLine))
        cm.Parameters.AddWithValue("@RECPT_REF", _recptRef)

        ' These calls rewrite the stored fields, not just the values sent, so saving a line leaves
        ' its quantity and values signed by RiInd. Calling this twice gives the same result.
        DecorateValueSign(_quantity)
        DecorateValueSign(_stdValue)
        DecorateValueSign(_latValue)
        DecorateValueSign(_aveValue)

        ' The quantity goes through SQuantity, rounded and signed by RiInd, rather than as raw
        ' field text.
        cm.Parameters.AddWithValue("@QUANTITY", SQuantity())
        cm.Parameters.AddWithValue("@STD_VALUE", _stdValue.Float.RoundBV)
        cm.Parameters.AddWithValue("@LAT_VALUE", _latValue.Float.RoundBV)
        cm.Parameters.AddWithValue("@AVE_VALUE", _aveValue.Float.RoundBV)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)

        cm.Parameters.AddWithValue("@UNITS", _units)
        cm.Parameters.AddWithValue("@MVMNT_TYPE", _mvmntType)
        cm.Parameters.AddWithValue("@UPDTE_PHYS", _updtePhys)
        cm.Parameters.AddWithValue("@UPDTE_ORDR", _updteOrdr)
        cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)

        'Analysis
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

        ' Sent unrounded, unlike the standard, latest and average values above.
        cm.Parameters.AddWithValue("@PO_VALUE", _poValue.Float)

    End Sub

    ''' <summary>
    ''' Like Insert, a clean line is skipped. Only dirty lines reach the update procedures.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As MI)

        If Not Me.IsDirty Then
            Exit Sub
        End If

        If MyBase.IsDirty Then
            ExecuteUpdate(cn, parent)
        End If

    End Sub

    Private Sub ExecuteUpdate(ByVal cn As SqlConnection, ByVal parent As MI)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            ' The Hold destination reuses the insert-or-update procedure that Insert calls, and
            ' the live destination uses a separate update procedure. Both receive the same
            ' parameters as an insert.
            If parent.ImportDestination = MIDest.Hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH_InsertUpdate", parent._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV_Update", parent._DTB)
            End If
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()
        End Using
        ' The extended row is written after the main row, with its own Hold and live procedure
        ' names.
        Using cm1 As SqlCommand = cn.CreateSQLCommand

            cm1.CommandType = CommandType.StoredProcedure
            If parent.ImportDestination = MIDest.Hold Then
                cm1.CommandText = String.Format("velvatix_{0}MOH_EXT_InsertUpdate", parent._DTB)
            Else
                cm1.CommandText = String.Format("velvatix_{0}MOV1_EXT_InsertUpdate", parent._DTB)
            End If
            AddInsertParameters_EXT(cm1)
            cm1.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only a line that is dirty and already saved reaches the delete step; a new line has nothing
    ''' stored to remove.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)

        If Not Me.IsDirty Then
            Exit Sub
        End If

        If Me.IsNew Then Exit Sub

        ExecuteDelete(cn)

        ' Afterwards MarkNew sets IsNew, so if the object is saved again it goes down the insert
        ' path.
        Me.MarkNew()

    End Sub


    Private Sub ExecuteDelete(ByVal cn As SqlConnection)

    End Sub

#End Region

End Class

#Region "EXT"
Partial Class MILine


#Region "Internal Properties"

    Private _lotNo As String

    Public Property LotNo() As String
        Get
            Return _lotNo
        End Get
        Set(ByVal Value As String)

            ' With True, CanWriteProperty raises an exception when CSLA authorization denies
            ' writing this property. The setters in this block then call PropertyHasChanged, so,
            ' unlike most first-block setters, an edit here marks the line dirty.
            CanWriteProperty("LotNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _lotNo.Equals(Value) Then
                _lotNo = Value
                PropertyHasChanged("LotNo")
            End If

        End Set
    End Property

    ''' <summary>
    ''' SmartDate for the production date. The extended parameter set sends its DBValue, so an empty
    ''' date reaches the database as DBNull.
    ''' </summary>
    Friend _prodDate As SmartDate

    Public Property ProdDate() As String
        Get
            Return _prodDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ProdDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prodDate.Equals(Value) Then
                _prodDate.Text = Value
                PropertyHasChanged("ProdDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent through DBValue like the production date.
    ''' </summary>
    Friend _expiryDate As SmartDate

    Public Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExpiryDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _expiryDate.Equals(Value) Then
                _expiryDate.Text = Value
                PropertyHasChanged("ExpiryDate")
            End If
        End Set
    End Property

    Private _serialNo As String

    Public Property SerialNo() As String
        Get
            Return _serialNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SerialNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _serialNo.Equals(Value) Then
                _serialNo = Value
                PropertyHasChanged("SerialNo")
            End If
        End Set
    End Property

    Private _barCode As String

    Public Property BarCode() As String
        Get
            Return _barCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BarCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _barCode.Equals(Value) Then
                _barCode = Value
                PropertyHasChanged("BarCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Transaction amount. Normalize_RI forces its sign from the movement type on load, and it is
    ''' one of the amounts IsZero checks.
    ''' </summary>
    Friend _txnAmount As SmartFloat

    Public Property TxnAmount() As String
        Get
            Return _txnAmount.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TxnAmount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _txnAmount.Equals(Value) Then
                _txnAmount.Text = Value
                PropertyHasChanged("TxnAmount")
            End If
        End Set
    End Property

    Private _convCode As String

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvCode", True)
            If Not _convCode.Equals(Value) Then
                _convCode = Value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Private _convRate As Decimal

    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("ConvRate", True)
            If Not _convRate.Equals(Value) Then
                _convRate = Value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Amount. Like the transaction amount, its sign is set by Normalize_RI, and IsZero checks it.
    ''' </summary>
    Friend _amount As SmartFloat

    Public Property Amount() As String
        Get
            Return _amount.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Amount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                _amount.Text = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    Friend _val01 As SmartFloat

    ''' <summary>
    ''' Val01 to Val03 are sent as absolute values, and Val04 onwards through DBValue with their
    ''' sign. Of these, only Val02, Val04 and Val05 take part in IsZero.
    ''' </summary>
    Public Property Val01() As String
        Get
            Return _val01.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val01", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val01.Equals(Value) Then
                _val01.Text = Value
                PropertyHasChanged("Val01")
            End If
        End Set
    End Property

    Friend _val02 As SmartFloat

    Public Property Val02() As String
        Get
            Return _val02.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val02", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val02.Equals(Value) Then
                _val02.Text = Value
                PropertyHasChanged("Val02")
            End If
        End Set
    End Property

    Friend _val03 As SmartFloat

    Public Property Val03() As String
        Get
            Return _val03.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val03", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val03.Equals(Value) Then
                _val03.Text = Value
                PropertyHasChanged("Val03")
            End If
        End Set
    End Property

    Friend _val04 As SmartFloat

    Public Property Val04() As String
        Get
            Return _val04.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val04", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val04.Equals(Value) Then
                _val04.Text = Value
                PropertyHasChanged("Val04")
            End If
        End Set
    End Property

    Friend _val05 As SmartFloat

    Public Property Val05() As String
        Get
            Return _val05.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val05", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val05.Equals(Value) Then
                _val05.Text = Value
                PropertyHasChanged("Val05")
            End If
        End Set
    End Property

    Friend _val06 As SmartFloat

    Public Property Val06() As String
        Get
            Return _val06.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val06", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val06.Equals(Value) Then
                _val06.Text = Value
                PropertyHasChanged("Val06")
            End If
        End Set
    End Property

    Friend _val07 As SmartFloat

    Public Property Val07() As String
        Get
            Return _val07.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val07", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val07.Equals(Value) Then
                _val07.Text = Value
                PropertyHasChanged("Val07")
            End If
        End Set
    End Property

    Friend _val08 As SmartFloat

    Public Property Val08() As String
        Get
            Return _val08.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val08", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val08.Equals(Value) Then
                _val08.Text = Value
                PropertyHasChanged("Val08")
            End If
        End Set
    End Property

    Friend _val09 As SmartFloat

    Public Property Val09() As String
        Get
            Return _val09.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val09", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val09.Equals(Value) Then
                _val09.Text = Value
                PropertyHasChanged("Val09")
            End If
        End Set
    End Property

    Friend _val10 As SmartFloat

    Public Property Val10() As String
        Get
            Return _val10.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val10", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val10.Equals(Value) Then
                _val10.Text = Value
                PropertyHasChanged("Val10")
            End If
        End Set
    End Property

    Friend _val11 As SmartFloat

    Public Property Val11() As String
        Get
            Return _val11.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val11", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val11.Equals(Value) Then
                _val11.Text = Value
                PropertyHasChanged("Val11")
            End If
        End Set
    End Property

    Friend _val12 As SmartFloat

    Public Property Val12() As String
        Get
            Return _val12.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val12", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val12.Equals(Value) Then
                _val12.Text = Value
                PropertyHasChanged("Val12")
            End If
        End Set
    End Property

    Friend _val13 As SmartFloat

    Public Property Val13() As String
        Get
            Return _val13.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val13", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val13.Equals(Value) Then
                _val13.Text = Value
                PropertyHasChanged("Val13")
            End If
        End Set
    End Property

    Friend _val14 As SmartFloat

    Public Property Val14() As String
        Get
            Return _val14.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val14", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val14.Equals(Value) Then
                _val14.Text = Value
                PropertyHasChanged("Val14")
            End If
        End Set
    End Property

    Friend _val15 As SmartFloat

    Public Property Val15() As String
        Get
            Return _val15.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val15", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val15.Equals(Value) Then
                _val15.Text = Value
                PropertyHasChanged("Val15")
            End If
        End Set
    End Property

    Private _salesOrd As String

    Public Property SalesOrd() As String
        Get
            Return _salesOrd
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SalesOrd", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _salesOrd.Equals(Value) Then
                _salesOrd = Value
                PropertyHasChanged("SalesOrd")
            End If
        End Set
    End Property

    Private _salesOrdLine As String

    Public Property SalesOrdLine() As String
        Get
            Return _salesOrdLine
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SalesOrdLine", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _salesOrdLine.Equals(Value) Then
                _salesOrdLine = Value
                PropertyHasChanged("SalesOrdLine")
            End If
        End Set
    End Property

    Private _purchOrd As String

    Public Property PurchOrd() As String
        Get
            Return _purchOrd
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PurchOrd", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _purchOrd.Equals(Value) Then
                _purchOrd = Value
                PropertyHasChanged("PurchOrd")
            End If
        End Set
    End Property

    Private _purchOrdLine As String

    Public Property PurchOrdLine() As String
        Get
            Return _purchOrdLine
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PurchOrdLine", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _purchOrdLine.Equals(Value) Then
                _purchOrdLine = Value
                PropertyHasChanged("PurchOrdLine")
            End If
        End Set
    End Property

    Private _workOrd As String

    Public Property WorkOrd() As String
        Get
            Return _workOrd
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WorkOrd", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _workOrd.Equals(Value) Then
                _workOrd = Value
                PropertyHasChanged("WorkOrd")
            End If
        End Set
    End Property
    Private _workOrdTask As String

    Public Property WorkOrdTask() As String
        Get
            Return _workOrdTask
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WorkOrdTask", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _workOrdTask.Equals(Value) Then
                _workOrdTask = Value
                PropertyHasChanged("WorkOrdTask")
            End If
        End Set
    End Property

    Private _invoiceNo As String

    Public Property InvoiceNo() As String
        Get
            Return _invoiceNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("InvoiceNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _invoiceNo.Equals(Value) Then
                _invoiceNo = Value
                PropertyHasChanged("InvoiceNo")
            End If
        End Set
    End Property

    Private _invoiceLine As String

    Public Property InvoiceLine() As String
        Get
            Return _invoiceLine
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("InvoiceLine", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _invoiceLine.Equals(Value) Then
                _invoiceLine = Value
                PropertyHasChanged("InvoiceLine")
            End If
        End Set
    End Property

    Private _docPref1 As String

    Public Property DocPref1() As String
        Get
            Return _docPref1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocPref1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docPref1.Equals(Value) Then
                _docPref1 = Value
                PropertyHasChanged("DocPref1")
            End If
        End Set
    End Property

    Private _docPref2 As String

    Public Property DocPref2() As String
        Get
            Return _docPref2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocPref2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docPref2.Equals(Value) Then
                _docPref2 = Value
                PropertyHasChanged("DocPref2")
            End If
        End Set
    End Property

    Private _docPref3 As String

    Public Property DocPref3() As String
        Get
            Return _docPref3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocPref3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docPref3.Equals(Value) Then
                _docPref3 = Value
                PropertyHasChanged("DocPref3")
            End If
        End Set
    End Property

    Private _docPref4 As String

    Public Property DocPref4() As String
        Get
            Return _docPref4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocPref4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docPref4.Equals(Value) Then
                _docPref4 = Value
                PropertyHasChanged("DocPref4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Document numbers held as SmartInt32 values; the extended parameter set sends each through
    ''' its DBValue.
    ''' </summary>
    Friend _docNo1 As SmartInt32

    Public Property DocNo1() As String
        Get
            Return _docNo1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNo1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNo1.Equals(Value) Then
                _docNo1.Text = Value
                PropertyHasChanged("DocNo1")
            End If
        End Set
    End Property

    Friend _docNo2 As SmartInt32

    Public Property DocNo2() As String
        Get
            Return _docNo2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNo2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNo2.Equals(Value) Then
                _docNo2.Text = Value
                PropertyHasChanged("DocNo2")
            End If
        End Set
    End Property

    Friend _docNo3 As SmartInt32

    Public Property DocNo3() As String
        Get
            Return _docNo3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNo3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNo3.Equals(Value) Then
                _docNo3.Text = Value
                PropertyHasChanged("DocNo3")
            End If
        End Set
    End Property

    Friend _docNo4 As SmartInt32

    Public Property DocNo4() As String
        Get
            Return _docNo4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNo4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNo4.Equals(Value) Then
                _docNo4.Text = Value
                PropertyHasChanged("DocNo4")
            End If
        End Set
    End Property

    Private _movDesc1 As String

    Public Property MovDesc1() As String
        Get
            Return _movDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDesc1.Equals(Value) Then
                _movDesc1 = Value
                PropertyHasChanged("MovDesc1")
            End If
        End Set
    End Property

    Private _movDesc2 As String

    Public Property MovDesc2() As String
        Get
            Return _movDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDesc2.Equals(Value) Then
                _movDesc2 = Value
                PropertyHasChanged("MovDesc2")
            End If
        End Set
    End Property

    Private _movDesc3 As String

    Public Property MovDesc3() As String
        Get
            Return _movDesc3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDesc3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDesc3.Equals(Value) Then
                _movDesc3 = Value
                PropertyHasChanged("MovDesc3")
            End If
        End Set
    End Property

    Private _movDesc4 As String

    Public Property MovDesc4() As String
        Get
            Return _movDesc4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDesc4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDesc4.Equals(Value) Then
                _movDesc4 = Value
                PropertyHasChanged("MovDesc4")
            End If
        End Set
    End Property

    Private _movDesc5 As String

    Public Property MovDesc5() As String
        Get
            Return _movDesc5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDesc5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDesc5.Equals(Value) Then
                _movDesc5 = Value
                PropertyHasChanged("MovDesc5")
            End If
        End Set
    End Property

    Friend _movDate1 As SmartDate

    Public Property MovDate1() As String
        Get
            Return _movDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDate1.Equals(Value) Then
                _movDate1.Text = Value
                PropertyHasChanged("MovDate1")
            End If
        End Set
    End Property

    Friend _movDate2 As SmartDate

    Public Property MovDate2() As String
        Get
            Return _movDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDate2.Equals(Value) Then
                _movDate2.Text = Value
                PropertyHasChanged("MovDate2")
            End If
        End Set
    End Property

    Friend _movDate3 As SmartDate

    Public Property MovDate3() As String
        Get
            Return _movDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDate3.Equals(Value) Then
                _movDate3.Text = Value
                PropertyHasChanged("MovDate3")
            End If
        End Set
    End Property

    Friend _movDate4 As SmartDate

    Public Property MovDate4() As String
        Get
            Return _movDate4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDate4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDate4.Equals(Value) Then
                _movDate4.Text = Value
                PropertyHasChanged("MovDate4")
            End If
        End Set
    End Property

    Friend _movDate5 As SmartDate

    Public Property MovDate5() As String
        Get
            Return _movDate5.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MovDate5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _movDate5.Equals(Value) Then
                _movDate5.Text = Value
                PropertyHasChanged("MovDate5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the sign of quantity, the three values, the transaction amount and the amount from the
    ''' movement type's Rit. It reads Rit rather than the line's RiInd. A receipt given "-5" stores
    ''' 5; any other type given "5" stores -5.
    ''' </summary>
    Public Sub Normalize_RI()


        ' Only "R" is positive; every other Rit value, including an empty one, makes all six
        ' amounts negative.
        If MvmntTypeInfo.Rit = "R" Then
            _quantity.Float = Math.Abs(_quantity.Float)
            _stdValue.Float = Math.Abs(_stdValue.Float)
            _latValue.Float = Math.Abs(_latValue.Float)
            _aveValue.Float = Math.Abs(_aveValue.Float)
            _txnAmount.Float = Math.Abs(_txnAmount.Float)
            _amount.Float = Math.Abs(_amount.Float)
        Else
            _quantity.Float = Math.Abs(_quantity.Float) * -1
            _stdValue.Float = Math.Abs(_stdValue.Float) * -1
            _latValue.Float = Math.Abs(_latValue.Float) * -1
            _aveValue.Float = Math.Abs(_aveValue.Float) * -1
            _txnAmount.Float = Math.Abs(_txnAmount.Float) * -1
            _amount.Float = Math.Abs(_amount.Float) * -1
        End If
    End Sub

#End Region

#Region " Object-Database interaction"

    ''' <summary>
    ''' Builds the extended row. The key fields repeat the main row's values so both rows share
    ''' movement reference, line, date, period and item.
    ''' </summary>
    Private Sub AddInsertParameters_EXT(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef.Trim)
        cm.Parameters.AddWithValue("@MVMNT_LINE", String.Format("{0:0000}", _mvmntLine))
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOT_NO", _lotNo.Trim)
        cm.Parameters.AddWithValue("@PROD_DATE", _prodDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
        cm.Parameters.AddWithValue("@SERIAL_NO", _serialNo.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@TXN_AMOUNT", _txnAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        ' The first three extra values always go out as absolute numbers, whatever sign they hold
        ' in memory.
        cm.Parameters.AddWithValue("@VAL01", Math.Abs(_val01.Float))
        cm.Parameters.AddWithValue("@VAL02", Math.Abs(_val02.Float))
        cm.Parameters.AddWithValue("@VAL03", Math.Abs(_val03.Float))
        cm.Parameters.AddWithValue("@VAL04", _val04.DBValue)
        cm.Parameters.AddWithValue("@VAL05", _val05.DBValue)
        cm.Parameters.AddWithValue("@VAL06", _val06.DBValue)
        cm.Parameters.AddWithValue("@VAL07", _val07.DBValue)
        cm.Parameters.AddWithValue("@VAL08", _val08.DBValue)
        cm.Parameters.AddWithValue("@VAL09", _val09.DBValue)
        cm.Parameters.AddWithValue("@VAL10", _val10.DBValue)
        cm.Parameters.AddWithValue("@VAL11", _val11.DBValue)
        cm.Parameters.AddWithValue("@VAL12", _val12.DBValue)
        cm.Parameters.AddWithValue("@VAL13", _val13.DBValue)
        cm.Parameters.AddWithValue("@VAL14", _val14.DBValue)
        cm.Parameters.AddWithValue("@VAL15", _val15.DBValue)

        cm.Parameters.AddWithValue("@SALES_ORD", _salesOrd.Trim)
        cm.Parameters.AddWithValue("@SALES_ORD_LINE", _salesOrdLine.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD", _purchOrd.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD_LINE", _purchOrdLine.Trim)

        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_LINE", _invoiceLine.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF1", _docPref1.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF2", _docPref2.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF3", _docPref3.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF4", _docPref4.Trim)
        cm.Parameters.AddWithValue("@DOC_NO1", _docNo1.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO2", _docNo2.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO3", _docNo3.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO4", _docNo4.DBValue)
        cm.Parameters.AddWithValue("@MOV_DESC1", _movDesc1.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC2", _movDesc2.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC3", _movDesc3.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC4", _movDesc4.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC5", _movDesc5.Trim)
        cm.Parameters.AddWithValue("@MOV_DATE1", _movDate1.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE2", _movDate2.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE3", _movDate3.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE4", _movDate4.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE5", _movDate5.DBValue)

        ' The destination location and destination analysis codes fill the generic location and
        ' analysis parameters of the extended row. The source values travel only in the main row.
        cm.Parameters.AddWithValue("@LOCATION", _toLocation)
        cm.Parameters.AddWithValue("@ANAL_M0", _toAnalM0)
        cm.Parameters.AddWithValue("@ANAL_M1", _toAnalM1)
        cm.Parameters.AddWithValue("@ANAL_M2", _toAnalM2)
        cm.Parameters.AddWithValue("@ANAL_M3", _toAnalM3)
        cm.Parameters.AddWithValue("@ANAL_M4", _toAnalM4)
        cm.Parameters.AddWithValue("@ANAL_M5", _toAnalM5)
        cm.Parameters.AddWithValue("@ANAL_M6", _toAnalM6)
        cm.Parameters.AddWithValue("@ANAL_M7", _toAnalM7)
        cm.Parameters.AddWithValue("@ANAL_M8", _toAnalM8)
        cm.Parameters.AddWithValue("@ANAL_M9", _toAnalM9)
        cm.Parameters.AddWithValue("@WORK_ORD", _workOrd.Trim)
        ' The work order task is sent under the @WORK_ORD_LINE name.
        cm.Parameters.AddWithValue("@WORK_ORD_LINE", _workOrdTask.Trim)
    End Sub
#End Region


End Class

#End Region

End Namespace
