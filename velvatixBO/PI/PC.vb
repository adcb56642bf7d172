' Each PC object holds one stock line of an item at a location: an original quantity with three
' original values, and a counted ("checked") quantity that is stored only as a variance from the
' original. Entering a checked quantity raises a "VarianceQty" change, and PC_PropertyChanged
' reacts to it: it picks an adjustment movement code, recomputes the three variance values from
' the costs, and re-runs every validation rule, because the rules read the variance and the
' movement type. Objects come from a SafeDataReader row through GetPC and are written back, as
' both insert and update, by one stored procedure whose name contains _DTB. BuildMILine turns the
' line into an MILine movement and calls MapCost1 first so that Cost1 is set before the signed
' values are taken. GetVariable exposes the line and its item record by name to the expression
' evaluator that SValue1 to SValue3 use through ICContext.getValue.
Imports System.Math
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.BO.LA.LKUInfoList
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.PB

Namespace PI
''' <summary>
''' A CSLA editable child-style business object. IComparable orders lines by the loaded composite
''' key, ICurrencyConvertable supplies the account code, date and period a currency converter asks
''' for, and iVariableBag answers named-variable lookups for expression evaluation.
''' </summary>
<System.Serializable()> Public Class PC
    Inherits BusinessBase(Of PC)
    Implements IComparable, ICurrencyConvertable, iVariableBag

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Replaces the {XXX} placeholder in the stored procedure name in ExecuteInsert. FetchObject
    ''' never sets it, so the code that owns the line must set it before any save.
    ''' </summary>
    Friend _DTB As String = String.Empty
    Friend _SITE As String = String.Empty
    ''' <summary>
    ''' Header number that the lines share. Together with _lineNo it forms GetIdValue, and it makes
    ''' up the last five digits of the movement reference in BuildMILine and GetVariable.
    ''' </summary>
    Friend _pcNo As Integer
    Friend _date As String = String.Empty
    Friend _period As String = String.Empty
    Friend _compositeKey As Integer
    Friend _itemCode As String = String.Empty
    ''' <summary>
    ''' Cached item record for ItemInfo. It is reloaded whenever its ItemCode no longer matches
    ''' _itemCode.
    ''' </summary>
    Private _info As IRInfo = Nothing
    Friend _locationCode As String = String.Empty
    Friend _pcCode As String = String.Empty
    Friend _lineNo As String = String.Empty
    Friend _receiptReference As String = String.Empty
    Private _operatorEnter As String = String.Empty
    Private _operatorApproved As String = String.Empty
    Private _operatorPosted As String = String.Empty
    ''' <summary>
    ''' Keeps the posted period as a SmartPeriod. FetchObject assigns an integer to its Text, and
    ''' the insert sends its DBValue.
    ''' </summary>
    Private _periodPosted As New SmartPeriod
    ''' <summary>
    ''' The four original figures are set only by FetchObject and are read-only afterwards. The
    ''' checked quantity shown to the user is always _originalQty plus _varianceQty.
    ''' </summary>
    Friend _originalQty As Decimal
    Friend _originalValue1 As Decimal
    Friend _originalValue2 As Decimal
    Friend _originalValue3 As Decimal
    ''' <summary>
    ''' The counted quantity minus _originalQty. A zero here makes all three custom validators pass,
    ''' clears the movement code in PC_PropertyChanged, and leaves CheckedQty blank.
    ''' </summary>
    Private _varianceQty As Decimal
    Private _varianceValue1 As Decimal
    Private _varianceValue2 As Decimal
    Private _varianceValue3 As Decimal
    Private _reportCost As String = String.Empty
    Friend _unitOfStock As String = String.Empty
    Private _movementCode As String = String.Empty
    Private _updatePhysical As String = String.Empty
    Private _updateOnOrder As String = String.Empty
    ''' <summary>
    ''' Audit date as a SmartDate. FetchObject assigns it from an integer column, and the insert
    ''' writes its DBValue.
    ''' </summary>
    Private _auditDate As New SmartDate
    Private _accountCode As String = String.Empty
    Private _assetCode As String = String.Empty
    Private _assetSubCode As String = String.Empty
    ''' <summary>
    ''' Raw status code from the STATUS column. Status maps it to a PCStatus, and MapCost1 compares
    ''' it directly with "05" and "85".
    ''' </summary>
    Private _status As String = String.Empty
    Private _clearOnOrder As String = String.Empty
    ''' <summary>
    ''' Rate, operator and decimal-place settings for the second and third value sets. This class
    ''' only loads, exposes and saves them.
    ''' </summary>
    Private _cnvRate2 As Decimal
    Private _cnvRateOp2 As String = String.Empty
    Private _cnvOtherDp2 As String = String.Empty
    Private _cnvRate3 As Decimal
    Private _cnvRateOp3 As String = String.Empty
    Private _cnvOtherDp3 As String = String.Empty
    ''' <summary>
    ''' Unit costs for the three value sets. Each variance value is _varianceQty times the matching
    ''' cost, and each cost can be worked back from its value (see CalculateCost1).
    ''' </summary>
    Private _cost1 As Decimal
    Private _cost2 As Decimal
    Private _cost3 As Decimal
    ''' <summary>
    ''' The ten line-level analysis codes. MValidator checks them against categories M0 to M9, and
    ''' ConvCode picks one of them as the currency conversion code.
    ''' </summary>
    Private _analM0 As String = String.Empty
    Private _analM1 As String = String.Empty
    Private _analM2 As String = String.Empty
    Private _analM3 As String = String.Empty
    Private _analM4 As String = String.Empty
    Private _analM5 As String = String.Empty
    Private _analM6 As String = String.Empty
    Private _analM7 As String = String.Empty
    Private _analM8 As String = String.Empty
    Private _analM9 As String = String.Empty
    Private _binName As String = String.Empty

    ''' <summary>
    ''' Set to True by the CheckedQty setter whenever an assignment leaves _varianceQty different
    ''' from what it was before. No code in this class clears it again.
    ''' </summary>
    Public _QtyChanged As Boolean

    ''' <summary>
    ''' DataObjectField(True, True) tells data-binding designers that PcNo is the primary key and an
    ''' identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property PcNo() As Integer
        Get
            Return _pcNo
        End Get
    End Property

    ''' <summary>
    ''' Marked as a key field but not an identity. It returns the hash code of _lineNo, not the
    ''' _compositeKey value that was loaded.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property CompositeKey() As Integer
        Get
            Return _lineNo.GetHashCode()
        End Get
    End Property

    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            ' Same pattern in every editable setter below: CanWriteProperty with True throws when
            ' the user may not write the property, Nothing is turned into an empty string, and
            ' PropertyHasChanged fires only on a real change, so assigning the same value does not
            ' mark the object dirty or reach PC_PropertyChanged.
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lazy item lookup. Because the cache is checked against the current _itemCode, changing
    ''' ItemCode makes the next call fetch the new item's record.
    ''' </summary>
    Public Function ItemInfo() As IRInfo
        If _info Is Nothing OrElse _info.ItemCode <> _itemCode Then _info = IRInfoList.GetIRinfo(_itemCode)
        Return _info
    End Function

    ''' <summary>
    ''' Descriptn and AnalI0 to AnalI9 all go through ItemInfo on every read, so they follow the
    ''' current ItemCode without any extra change notification.
    ''' </summary>
    Public ReadOnly Property Descriptn() As String
        Get
            Return ItemInfo().Descriptn
        End Get
    End Property

    Public ReadOnly Property AnalI0() As String
        Get
            Return ItemInfo().AnalI0
        End Get
    End Property

    Public ReadOnly Property AnalI1() As String
        Get
            Return ItemInfo().AnalI1
        End Get
    End Property

    Public ReadOnly Property AnalI2() As String
        Get
            Return ItemInfo().AnalI2
        End Get
    End Property

    Public ReadOnly Property AnalI3() As String
        Get
            Return ItemInfo().AnalI3
        End Get
    End Property

    Public ReadOnly Property AnalI4() As String
        Get
            Return ItemInfo().AnalI4
        End Get
    End Property

    Public ReadOnly Property AnalI5() As String
        Get
            Return ItemInfo().AnalI5
        End Get
    End Property

    Public ReadOnly Property AnalI6() As String
        Get
            Return ItemInfo().AnalI6
        End Get
    End Property

    Public ReadOnly Property AnalI7() As String
        Get
            Return ItemInfo().AnalI7
        End Get
    End Property

    Public ReadOnly Property AnalI8() As String
        Get
            Return ItemInfo().AnalI8
        End Get
    End Property

    Public ReadOnly Property AnalI9() As String
        Get
            Return ItemInfo().AnalI9
        End Get
    End Property

    Public ReadOnly Property LocationCode() As String
        Get
            Return _locationCode
        End Get
    End Property

    Public ReadOnly Property PcCode() As String
        Get
            Return _pcCode
        End Get
    End Property

    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property

    Public Property ReceiptReference() As String
        Get
            Return _receiptReference
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReceiptReference", True)
            If value Is Nothing Then value = String.Empty
            If Not _receiptReference.Equals(value) Then
                _receiptReference = value
                PropertyHasChanged("ReceiptReference")
            End If
        End Set
    End Property

    Public ReadOnly Property OperatorEnter() As String
        Get
            Return _operatorEnter
        End Get
    End Property

    ''' <summary>
    ''' The Friend setters for the operator and period fields skip CanWriteProperty and
    ''' PropertyHasChanged, so assigning them marks nothing dirty and runs no rules.
    ''' </summary>
    Public Property OperatorApproved() As String
        Get
            Return _operatorApproved
        End Get
        Friend Set(ByVal value As String)
            _operatorApproved = value
        End Set
    End Property

    Public Property OperatorPosted() As String
        Get
            Return _operatorPosted
        End Get
        Friend Set(ByVal value As String)
            _operatorPosted = value
        End Set
    End Property

    Public Property PeriodPosted() As String
        Get
            Return _periodPosted.Text
        End Get
        Friend Set(ByVal value As String)
            ' The new value is compared with the SmartPeriod's Equals, and Text is only reassigned
            ' when they differ.
            If Not _periodPosted.Equals(value) Then _periodPosted.Text = value
        End Set
    End Property

    Public ReadOnly Property OriginalQty() As Decimal
        Get
            Return _originalQty
        End Get
    End Property

    Public ReadOnly Property OriginalValue1() As Decimal
        Get
            Return _originalValue1
        End Get
    End Property

    Public ReadOnly Property OriginalValue2() As Decimal
        Get
            Return _originalValue2
        End Get
    End Property

    Public ReadOnly Property OriginalValue3() As Decimal
        Get
            Return _originalValue3
        End Get
    End Property

    ''' <summary>
    ''' Builds a three-section .NET format: positive numbers with thousands separators and dp
    ''' decimal places, negatives with a leading minus, and zero shown as a plain 0. For example,
    ''' with two decimal places, 1234.5 shows "1,234.50", -3 shows "-3.00" and 0 shows "0".
    ''' </summary>
    Private Shared Function FmtStr() As String
        Dim dp As Integer = Context.velvatixContext.DecimalPlaces_Business()
        Return "{0:#,##0." & FitRight("", dp, "0"c) & ";-#,##0." & FitRight("", dp, "0"c) & ";0}"
    End Function

    ''' <summary>
    ''' Shows original plus variance, formatted by FmtStr, but only when the variance is non-zero. A
    ''' line counted exactly at its original quantity therefore shows blank. Example: original 10
    ''' with variance -2 displays "8" at the business decimal places.
    ''' </summary>
    Public Property CheckedQty() As String
        Get
            If _varianceQty <> 0 Then
                Return String.Format(FmtStr(), _originalQty + _varianceQty)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            ' The variance is saved before any change so the end of the setter can tell whether it
            ' really moved, and set _QtyChanged.
            Dim oldQty As Decimal = _varianceQty
            Dim newQty As Decimal
            Dim aFloat As SmartFloat
            ' A blank entry resets the count to the original. PropertyHasChanged("VarianceQty") is
            ' raised even when the variance was already zero, so PC_PropertyChanged still
            ' recalculates and revalidates.
            If String.IsNullOrEmpty(value) Then
                _varianceQty = 0
                PropertyHasChanged("VarianceQty")
            Else
                aFloat = SmartFloat.Parse(value)
                ' The parsed number is rounded with RoundBV before it is compared or stored, so
                ' differences below that rounding do not count as a change.
                newQty = aFloat.Float.RoundBV
                ' Only negative counts are rejected, by BusinessRuleStop. A count of 0 is accepted
                ' and gives a variance of minus the original quantity.
                If newQty < 0 Then
                    ExceptionThower.BusinessRuleStop("Checked Quantity must > 0")
                Else
                    ' Compares the rounded entry with the current rounded checked total, so
                    ' re-entering the shown number raises no event. Example: original 10, variance
                    ' 0, entering "7" stores variance -3 and raises VarianceQty, and entering "7"
                    ' again does nothing.
                    If Not newQty.Equals((_originalQty + _varianceQty).RoundBV) Then
                        _varianceQty = newQty - _originalQty
                        PropertyHasChanged("VarianceQty")
                    End If
                End If
            End If
            If _varianceQty <> oldQty Then _QtyChanged = True
        End Set
    End Property

    ''' <summary>
    ''' No setter exists here. The variance changes only through CheckedQty, FetchObject or a blank
    ''' entry, and it is the "VarianceQty" notification from CheckedQty that drives
    ''' PC_PropertyChanged.
    ''' </summary>
    Public ReadOnly Property VarianceQty() As Decimal
        Get
            Return _varianceQty
        End Get
    End Property

    ''' <summary>
    ''' A change raises "VarianceValue1", and PC_PropertyChanged then works Cost1 back from this
    ''' value and the quantity. VarianceValue2 and VarianceValue3 behave the same way for Cost2 and
    ''' Cost3.
    ''' </summary>
    Public Property VarianceValue1() As Decimal
        Get
            Return _varianceValue1
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("VarianceValue1", True)
            If Not _varianceValue1.Equals(value) Then
                _varianceValue1 = value
                PropertyHasChanged("VarianceValue1")
            End If
        End Set
    End Property

    Public Property VarianceValue2() As Decimal
        Get
            Return _varianceValue2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("VarianceValue2", True)
            If Not _varianceValue2.Equals(value) Then
                _varianceValue2 = value
                PropertyHasChanged("VarianceValue2")
            End If
        End Set
    End Property

    Public Property VarianceValue3() As Decimal
        Get
            Return _varianceValue3
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("VarianceValue3", True)
            If Not _varianceValue3.Equals(value) Then
                _varianceValue3 = value
                PropertyHasChanged("VarianceValue3")
            End If
        End Set
    End Property

    Public ReadOnly Property ReportCost() As String
        Get
            Return _reportCost
        End Get
    End Property

    Public ReadOnly Property UnitOfStock() As String
        Get
            Return _unitOfStock
        End Get
    End Property

    ''' <summary>
    ''' MovementCode decides which MDInfo MvmntTypeInfo returns, and that in turn drives the
    ''' account, asset and analysis validators, MapCost1 and the value signs.
    ''' </summary>
    Public Property MovementCode() As String
        Get
            Return _movementCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovementCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _movementCode.Equals(value) Then
                _movementCode = value
                PropertyHasChanged("MovementCode")
            End If
        End Set
    End Property

    Public Property UpdatePhysical() As String
        Get
            Return _updatePhysical
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatePhysical", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatePhysical.Equals(value) Then
                _updatePhysical = value
                PropertyHasChanged("UpdatePhysical")
            End If
        End Set
    End Property

    Public Property UpdateOnOrder() As String
        Get
            Return _updateOnOrder
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdateOnOrder", True)
            If value Is Nothing Then value = String.Empty
            If Not _updateOnOrder.Equals(value) Then
                _updateOnOrder = value
                PropertyHasChanged("UpdateOnOrder")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The incoming string is compared with the SmartDate before Text is assigned, so an equal date
    ''' raises no change.
    ''' </summary>
    Public Property AuditDate() As String
        Get
            Return _auditDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AuditDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _auditDate.Equals(value) Then
                _auditDate.Text = value
                PropertyHasChanged("AuditDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also serves as ICurrencyConvertable.AccntCode. Permission checks and notifications use the
    ''' name "AccountCode", which is also the property name AccountValidator is registered under.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accountCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccountCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _accountCode.Equals(value) Then
                _accountCode = value
                PropertyHasChanged("AccountCode")
            End If
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property AssetSubCode() As String
        Get
            Return _assetSubCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetSubCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetSubCode.Equals(value) Then
                _assetSubCode = value
                PropertyHasChanged("AssetSubCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Codes "2", "8" and "4" map to Approved, Closed and Cancel. Every other code, including an
    ''' empty one, reads as Counting. The insert writes the integer of this enum, not the raw
    ''' _status text.
    ''' </summary>
    Public ReadOnly Property Status() As PCStatus
        Get
            Select Case _status
                Case "2"
                    Return PCStatus.Approved
                Case "8"
                    Return PCStatus.Closed
                Case "4"
                    Return PCStatus.Cancel
                Case Else
                    Return PCStatus.Counting
            End Select
        End Get
    End Property

    Public Property ClearOnOrder() As String
        Get
            Return _clearOnOrder
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClearOnOrder", True)
            If value Is Nothing Then value = String.Empty
            If Not _clearOnOrder.Equals(value) Then
                _clearOnOrder = value
                PropertyHasChanged("ClearOnOrder")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each rate and operator setter only stores the value and raises its own notification. None of
    ''' them is handled in PC_PropertyChanged.
    ''' </summary>
    Public Property CnvRate2() As Decimal
        Get
            Return _cnvRate2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("CnvRate2", True)
            If Not _cnvRate2.Equals(value) Then
                _cnvRate2 = value
                PropertyHasChanged("CnvRate2")
            End If
        End Set
    End Property

    Public Property CnvRateOp2() As String
        Get
            Return _cnvRateOp2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CnvRateOp2", True)
            If value Is Nothing Then value = String.Empty
            If Not _cnvRateOp2.Equals(value) Then
                _cnvRateOp2 = value
                PropertyHasChanged("CnvRateOp2")
            End If
        End Set
    End Property

    Public Property CnvOtherDp2() As String
        Get
            Return _cnvOtherDp2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CnvOtherDp2", True)
            If value Is Nothing Then value = String.Empty
            If Not _cnvOtherDp2.Equals(value) Then
                _cnvOtherDp2 = value
                PropertyHasChanged("CnvOtherDp2")
            End If
        End Set
    End Property

    Public Property CnvRate3() As Decimal
        Get
            Return _cnvRate3
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("CnvRate3", True)
            If Not _cnvRate3.Equals(value) Then
                _cnvRate3 = value
                PropertyHasChanged("CnvRate3")
            End If
        End Set
    End Property

    Public Property CnvRateOp3() As String
        Get
            Return _cnvRateOp3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CnvRateOp3", True)
            If value Is Nothing Then value = String.Empty
            If Not _cnvRateOp3.Equals(value) Then
                _cnvRateOp3 = value
                PropertyHasChanged("CnvRateOp3")
            End If
        End Set
    End Property

    Public Property CnvOtherDp3() As String
        Get
            Return _cnvOtherDp3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CnvOtherDp3", True)
            If value Is Nothing Then value = String.Empty
            If Not _cnvOtherDp3.Equals(value) Then
                _cnvOtherDp3 = value
                PropertyHasChanged("CnvOtherDp3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A change raises "Cost1", and PC_PropertyChanged then recomputes VarianceValue1 and sets
    ''' Cost2 from Cost1 through the currency converter.
    ''' </summary>
    Public Property Cost1() As Decimal
        Get
            Return _cost1
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Cost1", True)
            If Not _cost1.Equals(value) Then
                _cost1 = value
                PropertyHasChanged("Cost1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A change raises "Cost2", which recomputes VarianceValue2. Cost1 changes reach this setter
    ''' automatically through the converter.
    ''' </summary>
    Public Property Cost2() As Decimal
        Get
            Return _cost2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Cost2", True)
            If Not _cost2.Equals(value) Then
                _cost2 = value
                PropertyHasChanged("Cost2")
            End If
        End Set
    End Property

    Public Property Cost3() As Decimal
        Get
            Return _cost3
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Cost3", True)
            If Not _cost3.Equals(value) Then
                _cost3 = value
                PropertyHasChanged("Cost3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalM0 to AnalM9 are each validated by MValidator under the matching category M0 to M9. One
    ''' of them may also be the conversion code that ConvCode returns.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            Return _analM0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM0.Equals(value) Then
                _analM0 = value
                PropertyHasChanged("AnalM0")
            End If
        End Set
    End Property

    Public Property AnalM1() As String
        Get
            Return _analM1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM1.Equals(value) Then
                _analM1 = value
                PropertyHasChanged("AnalM1")
            End If
        End Set
    End Property

    Public Property AnalM2() As String
        Get
            Return _analM2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM2.Equals(value) Then
                _analM2 = value
                PropertyHasChanged("AnalM2")
            End If
        End Set
    End Property

    Public Property AnalM3() As String
        Get
            Return _analM3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM3.Equals(value) Then
                _analM3 = value
                PropertyHasChanged("AnalM3")
            End If
        End Set
    End Property

    Public Property AnalM4() As String
        Get
            Return _analM4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM4.Equals(value) Then
                _analM4 = value
                PropertyHasChanged("AnalM4")
            End If
        End Set
    End Property

    Public Property AnalM5() As String
        Get
            Return _analM5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM5.Equals(value) Then
                _analM5 = value
                PropertyHasChanged("AnalM5")
            End If
        End Set
    End Property

    Public Property AnalM6() As String
        Get
            Return _analM6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM6.Equals(value) Then
                _analM6 = value
                PropertyHasChanged("AnalM6")
            End If
        End Set
    End Property

    Public Property AnalM7() As String
        Get
            Return _analM7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM7.Equals(value) Then
                _analM7 = value
                PropertyHasChanged("AnalM7")
            End If
        End Set
    End Property

    Public Property AnalM8() As String
        Get
            Return _analM8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM8.Equals(value) Then
                _analM8 = value
                PropertyHasChanged("AnalM8")
            End If
        End Set
    End Property

    Public Property AnalM9() As String
        Get
            Return _analM9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM9.Equals(value) Then
                _analM9 = value
                PropertyHasChanged("AnalM9")
            End If
        End Set
    End Property

    Public Property BinName() As String
        Get
            Return _binName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BinName", True)
            If value Is Nothing Then value = String.Empty
            If Not _binName.Equals(value) Then
                _binName = value
                PropertyHasChanged("BinName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this string as the object's identity. Example: _pcNo 12 and _lineNo "3" give
    ''' "12:3".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _pcNo, _lineNo)
    End Function

    ''' <summary>
    ''' Turns the argument into a string with a default of "0", then converts it with CInt, so text
    ''' that is not numeric throws. The result compares the loaded _compositeKey with that number.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = DNz(IDObject, "0")
        Dim key As Integer = CInt(ID.Trim())
        If _compositeKey < key Then
            Return -1
        ElseIf _compositeKey > key Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' False when NDInfoList does not know the category at all. Otherwise the current movement type
    ''' decides whether that analysis code is needed.
    ''' </summary>
    Private Function NeedM(ByVal MCategory As String) As Boolean
        If Not NDInfoList.ContainsCode(MCategory) Then
            Return False
        Else
            Return MvmntTypeInfo().NeedM(MCategory)
        End If
    End Function

    ''' <summary>
    ''' Looked up on every call and never cached, so it always follows the current MovementCode.
    ''' Callers that use it several times repeat the lookup.
    ''' </summary>
    Public Function MvmntTypeInfo() As MDInfo
        Return MDInfoList.GetMDinfo(_movementCode)
    End Function

#End Region

#Region " Business Rules "
#Region " Business and Validation Rules "

    ''' <summary>
    ''' Passes when there is no variance, when the movement type does not need this category, or
    ''' when the category is not validated. Only then must the code be a live entry in CATMInfoList.
    ''' The category comes from the AnalRuleArg given at registration.
    ''' </summary>
    Private Shared Function MValidator(Of T As PC, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        If Target._varianceQty = 0 Then
            Return True
        End If
        Dim MCat As String
        MCat = e.AnalysisCategory
        If Not Target.NeedM(MCat) Then
            Return True
        End If
        If NDInfoList.NonValidated(MCat) Then
            Return True
        End If
        Return CATMInfoList.ContainsLiveCode(Target, e)
    End Function

    ''' <summary>
    ''' Only applies when the line has a variance and its movement type wants an account on each
    ''' line. In that case the account code must be filled in and must be a live code.
    ''' </summary>
    Private Shared Function AccountValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim aPC As PC = CType(Target, PC)
        If aPC._varianceQty = 0 Then
            Return True
        End If
        If aPC.MvmntTypeInfo().AccntPerLine Then
            Return Csla.Validation.CommonRules.StringRequired(Target, e) AndAlso CAInfoList.ContainsLiveCode(Target, e)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only applies when the line has a variance and its movement type wants an asset code on each
    ''' line. In that case the code must exist in the fixed-asset list.
    ''' </summary>
    Private Shared Function AssetValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim aPC As PC = CType(Target, PC)
        If aPC._varianceQty = 0 Then
            Return True
        End If
        If aPC.MvmntTypeInfo().AssetCodePerLine Then
            Return velvatix.BO.FA.ARInfoList.ContainsCode(Target, e)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Registers the three custom validators. Each AnalRuleArg pairs a property with the category
    ''' MValidator checks it against, for example AnalM3 with "M3".
    ''' </summary>
    Private Sub AddSharedCommonRules()
        'Checked Asset Check
        ValidationRules.AddRule(AddressOf AssetValidator, "AssetCode")

        ValidationRules.AddRule(AddressOf AccountValidator, "AccountCode")

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                                    New AnalRuleArg("AnalM0", "M0"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM1", "M1"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM2", "M2"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM3", "M3"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                            New AnalRuleArg("AnalM4", "M4"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM5", "M5"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM6", "M6"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM7", "M7"))

        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                             New AnalRuleArg("AnalM8", "M8"))


        ValidationRules.AddRule(Of PC, AnalRuleArg)(AddressOf MValidator, _
                                        New AnalRuleArg("AnalM9", "M9"))

    End Sub

    ''' <summary>
    ''' Adds rules driven by the class schema on top of the custom ones. Required fields get
    ''' priority 0, regex patterns priority 1 and lookup-list checks priority 2, so CSLA runs them
    ''' in that order.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        'Simple Rules
        AddSharedCommonRules()

        For Each rule As ClassField In ClassSchema(Of PC)._fieldList
            If rule.Required Then _
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, rule.FieldName, 0)
            If Not String.IsNullOrEmpty(rule.RegexPattern) Then _
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern), 1)
            ' A lookup rule is added only for fields that CATMAPInfoList lists, and the value must
            ' then be a live code.
            If CATMAPInfoList.ContainsCode(rule.FieldName) Then _
                ValidationRules.AddRule(AddressOf velvatix.BO.LKUInfoList.ContainsLiveCode, rule.FieldName, 2)

        Next
        MyBase.AddBusinessRules()
    End Sub
#End Region
#End Region

#Region "Business Methods"
    ''' <summary>
    ''' A deleted object is returned unchanged and is never deleted. An object that is invalid or
    ''' unchanged is also returned without saving and without raising an error, so callers must
    ''' check validity themselves.
    ''' </summary>
    Public Overrides Function Save() As PC
        If Me.IsDeleted Then Return Me
        If Me.IsSavable Then Return MyBase.Save
        Return Me
    End Function
#End Region

#Region "Hidden Factory Methods"

    ''' <summary>
    ''' Only the header number is set. CheckRules runs straight away so a new line shows its broken
    ''' rules before the user edits it.
    ''' </summary>
    Friend Shared Function NewPC(ByVal pPcNo As Integer) As PC
        Return New PC(pPcNo)
    End Function

    ''' <summary>
    ''' SuppressValidation lets bulk loads skip CheckRules for each row. Rules then stay unevaluated
    ''' until something calls CheckRules, such as a VarianceQty change.
    ''' </summary>
    Friend Shared Function GetPC(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As PC
        Return New PC(dr, SuppressValidation)
    End Function

    Private Sub New(ByVal pPcNo As Integer)
        _pcNo = pPcNo
        ValidationRules.CheckRules()
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False)
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' MarkOld after loading makes the object neither new nor dirty, so Insert and Update skip it
    ''' until a property really changes.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Column names here must match the parameters in AddInsertParameters. TrimEnd with an
        ' empty character array strips trailing whitespace from fixed-width text columns.
        _pcNo = dr.GetInt32("PC_NO")
        _compositeKey = dr.GetInt32("COMPOSITE_KEY")
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd(New Char() {})
        _locationCode = dr.GetString("LOCATION_CODE").TrimEnd(New Char() {})
        _pcCode = dr.GetString("PC_CODE").TrimEnd(New Char() {})
        _lineNo = dr.GetString("LINE_NO").TrimEnd(New Char() {})
        _receiptReference = dr.GetString("RECEIPT_REFERENCE").TrimEnd(New Char() {})
        _operatorEnter = dr.GetString("OPERATOR_ENTER").TrimEnd(New Char() {})
        _operatorApproved = dr.GetString("OPERATOR_APPROVED").TrimEnd(New Char() {})
        _operatorPosted = dr.GetString("OPERATOR_POSTED").TrimEnd(New Char() {})
        ' An integer column is assigned to the SmartPeriod's Text, which relies on implicit
        ' conversion. AUDIT_DATE is handled the same way.
        _periodPosted.Text = dr.GetInt32("PERIOD_POSTED")
        _originalQty = dr.GetDecimal("ORIGINAL_QTY")
        _originalValue1 = dr.GetDecimal("ORIGINAL_VALUE_1")
        _originalValue2 = dr.GetDecimal("ORIGINAL_VALUE_2")
        _originalValue3 = dr.GetDecimal("ORIGINAL_VALUE_3")
        _varianceQty = dr.GetDecimal("VARIANCE_QTY")
        _varianceValue1 = dr.GetDecimal("VARIANCE_VALUE_1")
        _varianceValue2 = dr.GetDecimal("VARIANCE_VALUE_2")
        _varianceValue3 = dr.GetDecimal("VARIANCE_VALUE_3")
        _reportCost = dr.GetString("REPORT_COST").TrimEnd(New Char() {})
        _unitOfStock = dr.GetString("UNIT_OF_STOCK").TrimEnd(New Char() {})
        _movementCode = dr.GetString("MOVEMENT_CODE").TrimEnd(New Char() {})
        _updatePhysical = dr.GetString("UPDATE_PHYSICAL").TrimEnd(New Char() {})
        _updateOnOrder = dr.GetString("UPDATE_ON_ORDER").TrimEnd(New Char() {})
        _auditDate.Text = dr.GetInt32("AUDIT_DATE")
        _accountCode = dr.GetString("ACCOUNT_CODE").TrimEnd(New Char() {})
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd(New Char() {})
        _assetSubCode = dr.GetString("ASSET_SUB_CODE").TrimEnd(New Char() {})
        _status = dr.GetString("STATUS").TrimEnd(New Char() {})
        _clearOnOrder = dr.GetString("CLEAR_ON_ORDER").TrimEnd(New Char() {})
        _cnvRate2 = dr.GetDecimal("CNV_RATE_2")
        _cnvRateOp2 = dr.GetString("CNV_RATE_OP2").TrimEnd(New Char() {})
        _cnvOtherDp2 = dr.GetString("CNV_OTHER_DP2").TrimEnd(New Char() {})
        _cnvRate3 = dr.GetDecimal("CNV_RATE_3")
        _cnvRateOp3 = dr.GetString("CNV_RATE_OP3").TrimEnd(New Char() {})
        _cnvOtherDp3 = dr.GetString("CNV_OTHER_DP3").TrimEnd(New Char() {})
        _cost1 = dr.GetDecimal("COST_1")
        _cost2 = dr.GetDecimal("COST_2")
        _cost3 = dr.GetDecimal("COST_3")
        _analM0 = dr.GetString("ANAL_M0").TrimEnd(New Char() {})
        _analM1 = dr.GetString("ANAL_M1").TrimEnd(New Char() {})
        _analM2 = dr.GetString("ANAL_M2").TrimEnd(New Char() {})
        _analM3 = dr.GetString("ANAL_M3").TrimEnd(New Char() {})
        _analM4 = dr.GetString("ANAL_M4").TrimEnd(New Char() {})
        _analM5 = dr.GetString("ANAL_M5").TrimEnd(New Char() {})
        _analM6 = dr.GetString("ANAL_M6").TrimEnd(New Char() {})
        _analM7 = dr.GetString("ANAL_M7").TrimEnd(New Char() {})
        _analM8 = dr.GetString("ANAL_M8").TrimEnd(New Char() {})
        _analM9 = dr.GetString("ANAL_M9").TrimEnd(New Char() {})
        _binName = dr.GetString("BIN_NAME").TrimEnd(New Char() {})
    End Sub

#End Region ' Factory Methods 

#Region "Data Access"

    ''' <summary>
    ''' Writes only when the object is dirty, then marks it old so that a second call does nothing.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection)
        If Not MyBase.IsDirty Then Exit Sub
        ExecuteInsert(cn)
        MarkOld()
    End Sub

#Region "Insert"
    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            ' The single procedure handles both new and existing rows. Its name is made by putting
            ' _DTB in place of {XXX}.
            cm.CommandText = "velvatix_PC{XXX}_InsertUpdate".Replace("{XXX}", _DTB)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Strings are trimmed on both ends before sending. COMPOSITE_KEY is recomputed from _lineNo's
    ''' hash code, and STATUS is sent as the integer of the Status enum.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@PC_NO", _pcNo)
        cm.Parameters.AddWithValue("@COMPOSITE_KEY", _lineNo.GetHashCode())
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim())
        cm.Parameters.AddWithValue("@LOCATION_CODE", _locationCode.Trim())
        cm.Parameters.AddWithValue("@PC_CODE", _pcCode.Trim())
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo.Trim())
        cm.Parameters.AddWithValue("@RECEIPT_REFERENCE", _receiptReference.Trim())
        cm.Parameters.AddWithValue("@OPERATOR_ENTER", _operatorEnter.Trim())
        cm.Parameters.AddWithValue("@OPERATOR_APPROVED", _operatorApproved.Trim())
        cm.Parameters.AddWithValue("@OPERATOR_POSTED", _operatorPosted.Trim())
        cm.Parameters.AddWithValue("@PERIOD_POSTED", _periodPosted.DBValue)
        cm.Parameters.AddWithValue("@ORIGINAL_QTY", _originalQty)
        cm.Parameters.AddWithValue("@ORIGINAL_VALUE_1", _originalValue1)
        cm.Parameters.AddWithValue("@ORIGINAL_VALUE_2", _originalValue2)
        cm.Parameters.AddWithValue("@ORIGINAL_VALUE_3", _originalValue3)
        cm.Parameters.AddWithValue("@VARIANCE_QTY", _varianceQty)
        cm.Parameters.AddWithValue("@VARIANCE_VALUE_1", _varianceValue1)
        cm.Parameters.AddWithValue("@VARIANCE_VALUE_2", _varianceValue2)
        cm.Parameters.AddWithValue("@VARIANCE_VALUE_3", _varianceValue3)
        cm.Parameters.AddWithValue("@REPORT_COST", _reportCost.Trim())
        cm.Parameters.AddWithValue("@UNIT_OF_STOCK", _unitOfStock.Trim())
        cm.Parameters.AddWithValue("@MOVEMENT_CODE", _movementCode.Trim())
        cm.Parameters.AddWithValue("@UPDATE_PHYSICAL", _updatePhysical.Trim())
        cm.Parameters.AddWithValue("@UPDATE_ON_ORDER", _updateOnOrder.Trim())
        cm.Parameters.AddWithValue("@AUDIT_DATE", _auditDate.DBValue)
        cm.Parameters.AddWithValue("@ACCOUNT_CODE", _accountCode.Trim())
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim())
        cm.Parameters.AddWithValue("@ASSET_SUB_CODE", _assetSubCode.Trim())
        ' Status maps any unknown raw code to Counting, so a code outside "2", "8" and "4" is
        ' written back as Counting's value.
        cm.Parameters.AddWithValue("@STATUS", CInt(Status))
        cm.Parameters.AddWithValue("@CLEAR_ON_ORDER", _clearOnOrder.Trim())
        cm.Parameters.AddWithValue("@CNV_RATE_2", _cnvRate2)
        cm.Parameters.AddWithValue("@CNV_RATE_OP2", _cnvRateOp2.Trim())
        cm.Parameters.AddWithValue("@CNV_OTHER_DP2", _cnvOtherDp2.Trim())
        cm.Parameters.AddWithValue("@CNV_RATE_3", _cnvRate3)
        cm.Parameters.AddWithValue("@CNV_RATE_OP3", _cnvRateOp3.Trim())
        cm.Parameters.AddWithValue("@CNV_OTHER_DP3", _cnvOtherDp3.Trim())
        cm.Parameters.AddWithValue("@COST_1", _cost1)
        cm.Parameters.AddWithValue("@COST_2", _cost2)
        cm.Parameters.AddWithValue("@COST_3", _cost3)
        cm.Parameters.AddWithValue("@ANAL_M0", _analM0.Trim())
        cm.Parameters.AddWithValue("@ANAL_M1", _analM1.Trim())
        cm.Parameters.AddWithValue("@ANAL_M2", _analM2.Trim())
        cm.Parameters.AddWithValue("@ANAL_M3", _analM3.Trim())
        cm.Parameters.AddWithValue("@ANAL_M4", _analM4.Trim())
        cm.Parameters.AddWithValue("@ANAL_M5", _analM5.Trim())
        cm.Parameters.AddWithValue("@ANAL_M6", _analM6.Trim())
        cm.Parameters.AddWithValue("@ANAL_M7", _analM7.Trim())
        cm.Parameters.AddWithValue("@ANAL_M8", _analM8.Trim())
        cm.Parameters.AddWithValue("@ANAL_M9", _analM9.Trim())
        cm.Parameters.AddWithValue("@BIN_NAME", _binName.Trim())

    End Sub

#End Region ' Insert 

#Region "Update"

    ''' <summary>
    ''' An update is the same stored-procedure call as an insert. The extra MarkOld is harmless
    ''' because Insert already marks the object old.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        If Not MyBase.IsDirty Then Exit Sub
        Insert(cn)
        MarkOld()
    End Sub

#End Region ' Update 

    ''' <summary>
    ''' Both data-portal paths end in Insert on a connection from ConnectionManager, which is
    ''' released when the Using block ends.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        DataPortal_Update()
    End Sub

    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetManager()
            Insert(ctx.Connection)
        End Using
    End Sub

#Region "DeleteSelf"

    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        Return
    End Sub

    <Serializable()> _
    Private Class Criteria
    End Class

    Private Sub DataPortal_DeleteSelf(ByVal criteria As Criteria)
    End Sub

#End Region 'DeleteSelf

#End Region ' Data Access 

#Region "Serialization"

#Region "OnDeserialized"

    ''' <summary>
    ''' Event subscriptions are not carried through serialization, so the property-change handler is
    ''' attached again once the object has been rebuilt.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' do any child bindings
        MyBase.OnDeserialized(context)
        ' add the events again
        AddHandler Me.PropertyChanged, AddressOf PC_PropertyChanged
    End Sub

#End Region

#End Region ' Serialization   

#Region "Property Changed"
    ''' <summary>
    ''' Central recalculation. A positive variance uses the count definition's AdjR movement code
    ''' and a negative one uses AdjI, while zero clears the code directly so no further event fires.
    ''' Example: original 10 counted as 7 gives variance -3 and code AdjI, and with Cost1 2.5
    ''' VarianceValue1 becomes -7.5.
    ''' </summary>
    Private Sub PC_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        Select Case e.PropertyName
            Case "VarianceQty"
                If _varianceQty <> System.Decimal.Zero Then
                    Dim aPCD As PCDInfo = PCDInfoList.GetPCDInfo(_pcCode)
                    If _varianceQty > System.Decimal.Zero Then
                        ' Going through the MovementCode property marks the object dirty and
                        ' raises "MovementCode", which this handler ignores.
                        MovementCode = aPCD.AdjR
                    Else
                        MovementCode = aPCD.AdjI
                    End If
                Else
                    _movementCode = String.Empty
                End If
                ' The movement code is set before the values and the rules, because CheckRules
                ' runs validators that read MvmntTypeInfo from it.
                CalculateValue1()
                CalculateValue2()
                CalculateValue3()

                ValidationRules.CheckRules()
            Case "Cost1"
                CalculateValue1()
                ' Assigning through the Cost2 property raises "Cost2", which recomputes
                ' VarianceValue2. The converter is chosen by ConvCode and uses its default rate.
                Cost2 = myConverter.Convert2OtherAmount(Cost1, myConverter.DefaultRate())
            Case "Cost2"
                CalculateValue2()
            Case "Cost3"
                CalculateValue3()

            ' Editing a value works back the unit cost. Those helpers write the cost fields
            ' directly, so no Cost event follows and the values are not recalculated again.
            Case "VarianceValue1"
                CalculateCost1()
            Case "VarianceValue2"
                CalculateCost2()
            Case "VarianceValue3"
                CalculateCost3()
        End Select
    End Sub

    ''' <summary>
    ''' The value keeps the sign of the quantity and is rounded with RoundBV. Example: -3 times 2.5
    ''' gives -7.5. Writing the field directly raises no event.
    ''' </summary>
    Private Sub CalculateValue1()
        _varianceValue1 = _varianceQty * _cost1
        _varianceValue1 = _varianceValue1.RoundBV
    End Sub

    Private Sub CalculateValue2()
        _varianceValue2 = _varianceQty * _cost2
        _varianceValue2 = _varianceValue2.RoundBV
    End Sub

    Private Sub CalculateValue3()
        _varianceValue3 = _varianceQty * _cost3
        _varianceValue3 = _varianceValue3.RoundBV
    End Sub

    ''' <summary>
    ''' The cost is always the ratio of absolute values, so it is never negative, and a zero
    ''' quantity gives a cost of zero instead of dividing by zero. Example: value -7.5 with quantity
    ''' -3 gives 2.5.
    ''' </summary>
    Private Sub CalculateCost1()
        If System.Math.Abs(_varianceQty) > System.Decimal.Zero Then
            _cost1 = System.Math.Abs(_varianceValue1) / System.Math.Abs(_varianceQty)
        Else
            _cost1 = System.Decimal.Zero
        End If
    End Sub

    Private Sub CalculateCost2()
        If System.Math.Abs(_varianceQty) > System.Decimal.Zero Then
            _cost2 = System.Math.Abs(_varianceValue2) / System.Math.Abs(_varianceQty)
        Else
            _cost2 = System.Decimal.Zero
        End If
    End Sub

    Private Sub CalculateCost3()
        If System.Math.Abs(_varianceQty) > System.Decimal.Zero Then
            _cost3 = System.Math.Abs(_varianceValue3) / System.Math.Abs(_varianceQty)
        Else
            _cost3 = System.Decimal.Zero
        End If
    End Sub
#End Region

#Region "  Methods  Code here "

    ''' <summary>
    ''' A new converter is fetched on each call, keyed by ConvCode, with this line passed as the
    ''' ICurrencyConvertable source.
    ''' </summary>
    Private Function myConverter() As ICurrencyConverter
        Return velvatix.BO.LA.CNInfoList.GetConverter(ConvCode, Me)
    End Function
    ''' <summary>
    ''' The business setting names which analysis field, M0 to M9, holds the conversion code. Any
    ''' other setting returns an empty string.
    ''' </summary>
    Public ReadOnly Property ConvCode() As String
        Get
            Select Case BDInfo.GetBDInfo.ConvCode
                Case "M0"
                    Return _analM0.Trim()
                Case "M1"
                    Return _analM1.Trim()
                Case "M2"
                    Return _analM2.Trim()
                Case "M3"
                    Return _analM3.Trim()
                Case "M4"
                    Return _analM4.Trim()
                Case "M5"
                    Return _analM5.Trim()
                Case "M6"
                    Return _analM6.Trim()
                Case "M7"
                    Return _analM7.Trim()
                Case "M8"
                    Return _analM8.Trim()
                Case "M9"
                    Return _analM9.Trim()
                Case Else
                    Return String.Empty
            End Select

        End Get
    End Property

    ''' <summary>
    ''' MapCost1 runs only when there is a variance, and it runs before the SValue calls because
    ''' setting Cost1 updates VarianceValue1, which the expressions read back through GetVariable.
    ''' </summary>
    Public Function BuildMILine(ByVal MPeriod As String, ByVal MDate As String) As MILine
        Dim aMI As New PI.MILine
        With aMI
            .MvmntType = MovementCode
            .Period = MPeriod
            .MvmntDate = MDate
            ' The reference is the count code fitted to five characters followed by the header
            ' number as five zero-padded digits, for example "...00042" for _pcNo 42. GetVariable
            ' builds the same string for "MR".
            .MvmntRef = $"{FitRight(_pcCode, 5)}{_pcNo:00000}"
            .ItemCode = ItemCode
            .Location = LocationCode
            .Quantity = VarianceQty
            If VarianceQty <> 0 Then MapCost1()
            .StdValue = SValue1()
            .LatValue = SValue2()
            .AveValue = SValue3()
            .RecptRef = ReceiptReference
            .AccntCode = AccntCode
            .AssetCode = AssetCode
            .AssetSub = AssetSubCode
            .AnalM0 = AnalM0
            .AnalM1 = AnalM1
            .AnalM2 = AnalM2
            .AnalM3 = AnalM3
            .AnalM4 = AnalM4
            .AnalM5 = AnalM5
            .AnalM6 = AnalM6
            .AnalM7 = AnalM7
            .AnalM8 = AnalM8
            .AnalM9 = AnalM9
        End With
        Return aMI
    End Function

    ''' <summary>
    ''' Evaluates the STD expression against this line, then signs it by movement type: positive for
    ''' a receipt type ("R"), negative for any other. Example: 7.5 becomes -7.5 for an issue.
    ''' </summary>
    Public Function SValue1() As Decimal
        Dim CValue = ICContext.getValue("STD", Me)
        If MvmntTypeInfo().Rit = "R" Then
            Return Abs(CValue)
        Else
            Return -1 * Abs(CValue)
        End If
    End Function


    ''' <summary>
    ''' Same sign rule as SValue1, applied to the LAT expression.
    ''' </summary>
    Public Function SValue2() As Decimal
        Select Case MvmntTypeInfo().Rit
            Case "R"
                Return Abs(ICContext.getValue("LAT", Me))
            Case Else '"I" ' Issue, R&V
                Return -1 * Abs(ICContext.getValue("LAT", Me))
        End Select
    End Function


    ''' <summary>
    ''' Same sign rule as SValue1, applied to the AVE expression.
    ''' </summary>
    Public Function SValue3() As Decimal
        Select Case MvmntTypeInfo().Rit
            Case "R"
                Return Abs(ICContext.getValue("AVE", Me))
            Case Else '"I" ' Issue, R&V
                Return -1 * Abs(ICContext.getValue("AVE", Me))
        End Select
    End Function

    ''' <summary>
    ''' Chooses where Cost1 comes from, based on the movement type's Cost1Ctrl. "Y", "Z" and "V"
    ''' keep the entered cost, and "S" takes the item's standard cost. Receipts otherwise take the
    ''' latest cost at the location. Issues take the latest cost for "L"; for other codes they take
    ''' the average cost when the IA rule is NoIA, or when the raw status is "05" or "85", and
    ''' otherwise leave Cost1 unchanged.
    ''' </summary>
    Friend Sub MapCost1()
        Dim aMDInfo As MDInfo = MvmntTypeInfo()
        If aMDInfo.Rit = "R" Then
            Select Case aMDInfo.Cost1Ctrl.Trim
                Case "Y", "Z", "V"
                    'No action
                Case "S"
                    ' Setting Cost1 through the property starts the chain in PC_PropertyChanged,
                    ' which refreshes VarianceValue1 and, through the converter, Cost2.
                    Cost1 = ItemInfo.StdCost
                Case Else
                    Cost1 = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).LatCost
            End Select
        Else
            Select Case aMDInfo.Cost1Ctrl
                Case "Y", "Z", "V"
                Case "S"
                    Cost1 = ItemInfo.StdCost
                Case "L"
                    Cost1 = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).LatCost
                Case Else
                    Select Case ICContext.IARule(Me)
                        Case IARule.NoIA
                            Cost1 = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).AveCost
                        Case Else
                            If _status = "05" Or _status = "85" Then
                                Cost1 = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).AveCost
                            End If
                    End Select

            End Select
        End If

    End Sub

    ''' <summary>
    ''' The converter always gets today's date and the "C" period here, whatever period or date the
    ''' movement itself is posted to.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Dim aSDate As New SmartDate(Today)
        Return aSDate
    End Function

    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return New SmartPeriod("C")
    End Function
#End Region ' Methods 

#Region " Methods iVariableBag "
    ''' <summary>
    ''' The name is trimmed and upper-cased, so lookups ignore case and surrounding spaces. STD is
    ''' the item's standard cost times the variance, and LAT and C1 return VarianceValue1.
    ''' </summary>
    Public Function GetVariable(ByVal variable As String) As iEvalValue Implements iVariableBag.GetVariable
        Dim retVal As Decimal = 0
        Select Case variable.Trim.ToUpper
            Case "STD"
                Return New EvalVariable(ItemInfo().StdCost * _varianceQty, GetType(Decimal))
            Case "LAT", "C1"
                Return New EvalVariable(_varianceValue1, GetType(Decimal))
            Case "AVE"

                ' For a receipt with a visible cost, AVE uses the entered VarianceValue1, and for
                ' other receipts the latest cost times the variance. For other movements it uses
                ' the average cost at the location times the variance.
                If MvmntTypeInfo().Rit = "R" Then

                    If MvmntTypeInfo().isVisibleCost Then
                        retVal = _varianceValue1
                    Else
                        retVal = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).LatCost * _varianceQty
                    End If
                Else
                    retVal = IBDynamicInfo.GetIBDynamicInfo(ItemCode, LocationCode, False).AveCost * _varianceQty

                End If
                Return New EvalVariable(retVal, GetType(Decimal))
            Case "C2"
                Return New EvalVariable(_varianceValue2, GetType(Decimal))
            Case "C3"

                Return New EvalVariable(_varianceValue3, GetType(Decimal))


                '-------IR Variable

            Case "IRSTD"
                ' The IR variables give the item's raw unit costs and base prices, not multiplied
                ' by the variance.
                Return New EvalVariable(ItemInfo().StdCost, GetType(Decimal))
            Case "IRLAT"
                Return New EvalVariable(ItemInfo().LatCost, GetType(Decimal))
            Case "IRAVE"
                Return New EvalVariable(ItemInfo().AveCost, GetType(Decimal))
            Case "IR1"
                Return New EvalVariable(ItemInfo().BasePrice1, GetType(Decimal))
            Case "IR2"
                Return New EvalVariable(ItemInfo().BasePrice2, GetType(Decimal))
            Case "IR3"
                Return New EvalVariable(ItemInfo().BasePrice3, GetType(Decimal))
            Case "IR4"
                Return New EvalVariable(ItemInfo().BasePrice4, GetType(Decimal))
            Case "IR", "ITEM_CODE", "ITEM"
                Return New EvalVariable(_itemCode, GetType(String))
            Case "IRINFO"
                Return New EvalVariable(ItemInfo, GetType(IRInfo))

                '---- Location
            Case "LO", "LOCATION"
                Return New EvalVariable(_locationCode, GetType(String))
                '---- Movement info

            Case "MR", "MVMNTREF", "REFERENCE", "MREF"
                ' Must stay the same as the MvmntRef built in BuildMILine, so that expressions and
                ' movements refer to the same reference.
                Return New EvalVariable($"{FitRight(_pcCode, 5)}{_pcNo:00000}", GetType(String))

            Case "RR", "RECPTREF", "RREF"
                Return New EvalVariable(_receiptReference, GetType(String))

            Case "MT", "MVMNTTYPE"
                Return New EvalVariable(_movementCode, GetType(String))

            ' I0 to I9 come from the item record, while M0 to M9 below come from this line's own
            ' analysis codes.
            Case "I0"
                Return New EvalVariable(ItemInfo.AnalI0, GetType(String))
            Case "I1"
                Return New EvalVariable(ItemInfo.AnalI1, GetType(String))
            Case "I2"
                Return New EvalVariable(ItemInfo.AnalI2, GetType(String))
            Case "I3"
                Return New EvalVariable(ItemInfo.AnalI3, GetType(String))
            Case "I4"
                Return New EvalVariable(ItemInfo.AnalI4, GetType(String))
            Case "I5"
                Return New EvalVariable(ItemInfo.AnalI5, GetType(String))
            Case "I6"
                Return New EvalVariable(ItemInfo.AnalI6, GetType(String))
            Case "I7"
                Return New EvalVariable(ItemInfo.AnalI7, GetType(String))
            Case "I8"
                Return New EvalVariable(ItemInfo.AnalI8, GetType(String))
            Case "I9"
                Return New EvalVariable(ItemInfo.AnalI9, GetType(String))
            Case "M0"
                Return New EvalVariable(AnalM0, GetType(String))
            Case "M1"
                Return New EvalVariable(AnalM1, GetType(String))
            Case "M2"
                Return New EvalVariable(AnalM2, GetType(String))
            Case "M3"
                Return New EvalVariable(AnalM3, GetType(String))
            Case "M4"
                Return New EvalVariable(AnalM4, GetType(String))
            Case "M5"
                Return New EvalVariable(AnalM5, GetType(String))
            Case "M6"
                Return New EvalVariable(AnalM6, GetType(String))
            Case "M7"
                Return New EvalVariable(AnalM7, GetType(String))
            Case "M8"
                Return New EvalVariable(AnalM8, GetType(String))
            Case "M9"
                Return New EvalVariable(AnalM9, GetType(String))
            Case Else
                ' An unknown name does not raise an error. It returns a zero value with no type,
                ' and the evaluator has to deal with that.
                Return New EvalVariable(0, Nothing)
        End Select
    End Function

#End Region

End Class
End Namespace
