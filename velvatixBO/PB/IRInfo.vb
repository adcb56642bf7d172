' Holds one item record as a read-only CSLA object, exposes its columns as properties, and derives
' a few values from them: flags, a status code and quantity rounding. Rows come in through the
' Friend factory GetIRInfo, which uses the private reader constructor; Fetch and FetchObject then
' copy each named column into the private fields. EmptyIRInfo builds an instance without a reader,
' carrying only an item code. The item code is the object's identity and sort key. The shared
' Update_IR_AVE_Value works apart from any instance: it recomputes an item's average cost from
' movement totals and writes it back through IR.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Namespace PB
''' <summary>
''' Marked Serializable because CSLA business objects must be serializable to move through the data
''' portal.
''' </summary>
<Serializable()> _
Public Class IRInfo
    Inherits ReadOnlyBase(Of IRInfo)
    Implements velvatix.Helper.IInfo, velvatix.Helper.IInfoStatus, IComparable

#Region "Business Code"

    ''' <summary>
    ''' Every field starts as String.Empty or zero, so an instance from EmptyIRInfo returns empty
    ''' strings and zero amounts, never Nothing.
    ''' </summary>
    Private _itemCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _updated As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' The only field with a setter, which is Friend, so only code in this assembly can change it
    ''' after loading.
    ''' </summary>
    Private _longDescriptn As String = String.Empty
    Private _unitStock As String = String.Empty
    Private _unitSale As String = String.Empty
    Private _basePrice1 As Decimal = 0
    Private _basePrice2 As Decimal = 0
    Private _basePrice3 As Decimal = 0
    Private _basePrice4 As Decimal = 0
    Private _nextPrice1 As Decimal = 0
    Private _nextPrice2 As Decimal = 0
    Private _nextPrice3 As Decimal = 0
    Private _nextPrice4 As Decimal = 0
    Private _nextDate1 As String = String.Empty
    Private _nextDate2 As String = String.Empty
    Private _nextDate3 As String = String.Empty
    Private _nextDate4 As String = String.Empty
    Private _unitWght As Decimal = 0
    Private _stdCost As Decimal = 0
    Private _latCost As Decimal = 0
    Private _aveCost As Decimal = 0
    ''' <summary>
    ''' Holds a raw flag that WholeUnit turns into a Boolean; that Boolean decides how RoundQty
    ''' rounds.
    ''' </summary>
    Private _wholeUnit As String = String.Empty
    Private _wholeUnitSale As String = String.Empty
    Private _allocMeth As String = String.Empty
    Private _itemProc As String = String.Empty
    Private _suppCntrl As String = String.Empty
    Private _custCntrl As String = String.Empty
    Private _comments As String = String.Empty
    Private _salesAcc As String = String.Empty
    Private _purchAcc As String = String.Empty
    Private _stFreq As String = String.Empty
    Private _altItemCode As String = String.Empty
    Private _analI0 As String = String.Empty
    Private _analI1 As String = String.Empty
    Private _analI2 As String = String.Empty
    Private _analI3 As String = String.Empty
    Private _analI4 As String = String.Empty
    Private _analI5 As String = String.Empty
    Private _analI6 As String = String.Empty
    Private _analI7 As String = String.Empty
    Private _analI8 As String = String.Empty
    Private _analI9 As String = String.Empty
    Private _commCode As String = String.Empty
    Private _assemblyLevel As String = String.Empty
    Private _processComp As String = String.Empty
    ''' <summary>
    ''' Three properties read this field: SopExtDesc, Suspend and Status.
    ''' </summary>
    Private _sopExtDesc As String = String.Empty
    Private _popExtDesc As String = String.Empty
    Private _gliAccount1 As String = String.Empty
    Private _gliAccount2 As String = String.Empty
    Private _gliAccount3 As String = String.Empty
    Private _gliAccount4 As String = String.Empty
    Private _gliAccount5 As String = String.Empty
    Private _gliAccount6 As String = String.Empty
    Private _gliAccount7 As String = String.Empty
    Private _gliAccount8 As String = String.Empty
    Private _updPurchPrice As String = String.Empty
    Private _defPurchPrice As Decimal = 0
    Private _setPurchPrice As String = String.Empty
    Private _pickByXDate As String = String.Empty
    ''' <summary>
    ''' Holds a type code; IsPickableItem, IsStockItem and the three Is...Item equality checks all
    ''' read it.
    ''' </summary>
    Private _itemQuantity As String = String.Empty


    ''' <summary>
    ''' DataObjectField(True, False) marks ItemCode as the primary key, not an identity column, for
    ''' data-bound designers and ObjectDataSource.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as ItemCode, to satisfy IInfo.Code.
    ''' </summary>
    Public ReadOnly Property Code As String Implements IInfo.Code
        Get
            Return _itemCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property
    ''' <summary>
    ''' Converts through StrUtilities.VNI2UniCode on every read; Descriptn returns the stored text
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return StrUtilities.VNI2UniCode(_descriptn)
        End Get
    End Property

    ''' <summary>
    ''' The four GetLongDescriptn functions differ only in the line key, "1" to "4", that they pass
    ''' to IDInfo.GetIDInfo with the item code. This class stores none of the results, so each call
    ''' does a new lookup.
    ''' </summary>
    Public Function GetLongDescriptn1() As String
        Return IDInfo.GetIDInfo(_itemCode, "1").Description
    End Function

    Public Function GetLongDescriptn2() As String
        Return IDInfo.GetIDInfo(_itemCode, "2").Description
    End Function

    Public Function GetLongDescriptn3() As String
        Return IDInfo.GetIDInfo(_itemCode, "3").Description
    End Function

    Public Function GetLongDescriptn4() As String
        Return IDInfo.GetIDInfo(_itemCode, "4").Description
    End Function

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn

        End Get
    End Property
    ''' <summary>
    ''' The Friend setter passes the value through StrUtilities.Nz with String.Empty as the
    ''' fallback. FetchObject writes the field directly and does not use this setter.
    ''' </summary>
    Public Property LongDescriptn() As String
        Get
            Return _longDescriptn
        End Get
        Friend Set(ByVal value As String)
            _longDescriptn = StrUtilities.Nz(value, String.Empty)
        End Set

    End Property

    Public ReadOnly Property UnitStock() As String
        Get
            Return _unitStock
        End Get
    End Property
    Public ReadOnly Property UnitSale() As String
        Get
            Return _unitSale
        End Get
    End Property
    Public ReadOnly Property BasePrice1() As Decimal
        Get
            Return _basePrice1
        End Get
    End Property
    Public ReadOnly Property BasePrice2() As Decimal
        Get
            Return _basePrice2
        End Get
    End Property
    Public ReadOnly Property BasePrice3() As Decimal
        Get
            Return _basePrice3
        End Get
    End Property
    Public ReadOnly Property BasePrice4() As Decimal
        Get
            Return _basePrice4
        End Get
    End Property
    Public ReadOnly Property NextPrice1() As Decimal
        Get
            Return _nextPrice1
        End Get
    End Property
    Public ReadOnly Property NextPrice2() As Decimal
        Get
            Return _nextPrice2
        End Get
    End Property
    Public ReadOnly Property NextPrice3() As Decimal
        Get
            Return _nextPrice3
        End Get
    End Property
    Public ReadOnly Property NextPrice4() As Decimal
        Get
            Return _nextPrice4
        End Get
    End Property
    Public ReadOnly Property NextDate1() As String
        Get
            Return _nextDate1
        End Get
    End Property
    Public ReadOnly Property NextDate2() As String
        Get
            Return _nextDate2
        End Get
    End Property
    Public ReadOnly Property NextDate3() As String
        Get
            Return _nextDate3
        End Get
    End Property
    Public ReadOnly Property NextDate4() As String
        Get
            Return _nextDate4
        End Get
    End Property
    Public ReadOnly Property UnitWght() As Decimal
        Get
            Return _unitWght
        End Get
    End Property
    Public ReadOnly Property StdCost() As Decimal
        Get
            Return _stdCost
        End Get
    End Property
    Public ReadOnly Property LatCost() As Decimal
        Get
            Return _latCost
        End Get
    End Property
    Public ReadOnly Property AveCost() As Decimal
        Get
            Return _aveCost
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the trimmed flag is "Y" or "y". An empty or any other value gives
    ''' False, so quantities then keep five decimals in RoundQty.
    ''' </summary>
    Public ReadOnly Property WholeUnit() As Boolean
        Get
            Return _wholeUnit.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property WholeUnitSale() As String
        Get
            Return _wholeUnitSale
        End Get
    End Property
    Public ReadOnly Property AllocMeth() As String
        Get
            Return _allocMeth
        End Get
    End Property
    Public ReadOnly Property ItemProc() As String
        Get
            Return _itemProc
        End Get
    End Property
    Public ReadOnly Property SuppCntrl() As String
        Get
            Return _suppCntrl
        End Get
    End Property
    Public ReadOnly Property CustCntrl() As String
        Get
            Return _custCntrl
        End Get
    End Property
    Public ReadOnly Property Comments() As String
        Get
            Return _comments
        End Get
    End Property
    Public ReadOnly Property SalesAcc() As String
        Get
            Return _salesAcc
        End Get
    End Property
    Public ReadOnly Property PurchAcc() As String
        Get
            Return _purchAcc
        End Get
    End Property
    Public ReadOnly Property StFreq() As String
        Get
            Return _stFreq
        End Get
    End Property
    Public ReadOnly Property AltItemCode() As String
        Get
            Return _altItemCode
        End Get
    End Property
    Public ReadOnly Property AnalI0() As String
        Get
            Return _analI0
        End Get
    End Property
    Public ReadOnly Property AnalI1() As String
        Get
            Return _analI1
        End Get
    End Property
    Public ReadOnly Property AnalI2() As String
        Get
            Return _analI2
        End Get
    End Property
    Public ReadOnly Property AnalI3() As String
        Get
            Return _analI3
        End Get
    End Property
    Public ReadOnly Property AnalI4() As String
        Get
            Return _analI4
        End Get
    End Property
    Public ReadOnly Property AnalI5() As String
        Get
            Return _analI5
        End Get
    End Property
    Public ReadOnly Property AnalI6() As String
        Get
            Return _analI6
        End Get
    End Property
    Public ReadOnly Property AnalI7() As String
        Get
            Return _analI7
        End Get
    End Property
    Public ReadOnly Property AnalI8() As String
        Get
            Return _analI8
        End Get
    End Property
    Public ReadOnly Property AnalI9() As String
        Get
            Return _analI9
        End Get
    End Property
    Public ReadOnly Property CommCode() As String
        Get
            Return _commCode
        End Get
    End Property
    Public ReadOnly Property AssemblyLevel() As String
        Get
            Return _assemblyLevel
        End Get
    End Property
    Public ReadOnly Property ProcessComp() As String
        Get
            Return _processComp
        End Get
    End Property
    Public ReadOnly Property SopExtDesc() As String
        Get
            Return _sopExtDesc
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as SopExtDesc under another name; Status interprets that same value.
    ''' </summary>
    Public ReadOnly Property Suspend() As String
        Get
            Return _sopExtDesc
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides a base member with the same name so this class can implement
    ''' IInfoStatus.Status. The value is trimmed and upper-cased, then mapped: "S" gives 2, "C"
    ''' gives 1, and anything else, including empty, gives 0. For example, " c " gives 1.
    ''' </summary>
    Public ReadOnly Shadows Property Status As Byte Implements IInfoStatus.Status
        Get
            Select Case _sopExtDesc.Trim().ToUpper()
                Case "S"
                    Return 2
                Case "C"
                    Return 1
                Case Else
                    Return 0
            End Select
        End Get
    End Property
    Public ReadOnly Property PopExtDesc() As String
        Get
            Return _popExtDesc
        End Get
    End Property
    Public ReadOnly Property GliAccount1() As String
        Get
            Return _gliAccount1
        End Get
    End Property
    Public ReadOnly Property GliAccount2() As String
        Get
            Return _gliAccount2
        End Get
    End Property
    Public ReadOnly Property GliAccount3() As String
        Get
            Return _gliAccount3
        End Get
    End Property
    Public ReadOnly Property GliAccount4() As String
        Get
            Return _gliAccount4
        End Get
    End Property
    Public ReadOnly Property GliAccount5() As String
        Get
            Return _gliAccount5
        End Get
    End Property
    Public ReadOnly Property GliAccount6() As String
        Get
            Return _gliAccount6
        End Get
    End Property
    Public ReadOnly Property GliAccount7() As String
        Get
            Return _gliAccount7
        End Get
    End Property
    Public ReadOnly Property GliAccount8() As String
        Get
            Return _gliAccount8
        End Get
    End Property
    Public ReadOnly Property UpdPurchPrice() As String
        Get
            Return _updPurchPrice
        End Get
    End Property
    Public ReadOnly Property DefPurchPrice() As Decimal
        Get
            Return _defPurchPrice
        End Get
    End Property
    Public ReadOnly Property SetPurchPrice() As String
        Get
            Return _setPurchPrice
        End Get
    End Property
    Public ReadOnly Property PickByXDate() As String
        Get
            Return _pickByXDate
        End Get
    End Property
    Public ReadOnly Property ItemQuantity() As String
        Get
            Return _itemQuantity
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the type code matches the pattern N|D. So non-stock and drop-ship items
    ''' are not pickable, while back-order "B" items and an empty code are.
    ''' </summary>
    Public ReadOnly Property IsPickableItem() As Boolean
        Get
            Return Not _itemQuantity.MatchesRegExp("N|D", True)
        End Get
    End Property


    ''' <summary>
    ''' Excludes B as well as N and D, so a back-order item is pickable but is not a stock item. An
    ''' empty code counts as stock.
    ''' </summary>
    Public ReadOnly Property IsStockItem() As Boolean
        Get
            Return Not _itemQuantity.MatchesRegExp("N|B|D", True)
        End Get
    End Property
    ''' <summary>
    ''' These three checks compare the whole trimmed code without regard to case, where the two
    ''' properties above use a pattern match.
    ''' </summary>
    Public ReadOnly Property IsNonStockItem() As Boolean
        Get
            Return _itemQuantity.Equals("N", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property IsDropShipItem() As Boolean
        Get
            Return _itemQuantity.Equals("D", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property IsBackOrderItem() As Boolean
        Get
            Return _itemQuantity.Equals("B", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' CSLA's ReadOnlyBase uses this value as the object's identity, so two instances with the same
    ''' item code are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _itemCode
    End Function
    ''' <summary>
    ''' The argument is converted with ToString, so it must not be Nothing, and a plain code string
    ''' can be passed directly. The &lt; and &gt; operators follow Visual Basic string comparison,
    ''' which depends on the project's Option Compare setting.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        If (_itemCode < ID.ToString) Then
            Return -1
        ElseIf (_itemCode > ID.ToString) Then
            Return 1
        Else
            Return 0

        End If
    End Function
    ''' <summary>
    ''' Calls the shared IRInfoList.InvalidateCache, so it acts at list level rather than on this
    ''' instance alone.
    ''' </summary>
    Public Sub InvalidateCache()
        IRInfoList.InvalidateCache()
    End Sub
    ''' <summary>
    ''' Builds an instance without touching the database. Only the item code is set, and it defaults
    ''' to an empty string.
    ''' </summary>
    Public Shared Function EmptyIRInfo(Optional ByVal Code As String = "") As IRInfo

        Return New IRInfo(Code)

    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The reader must already be positioned on a row. Only that current row is read; the reader is
    ''' not advanced.
    ''' </summary>
    Friend Shared Function GetIRInfo(ByVal dr As SafeDataReader) As IRInfo
        Return New IRInfo(dr)
    End Function

    ''' <summary>
    ''' The constructors are private, so instances can only be created through GetIRInfo or
    ''' EmptyIRInfo.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)


        Fetch(dr)

    End Sub
    Private Sub New(ByVal code As String)
        _itemCode = code
    End Sub
    ''' <summary>
    ''' Only passes the reader on to FetchObject.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
    End Sub
    ''' <summary>
    ''' Each column named below must be in the result set, because reading by name fails on a
    ''' missing column. String values are trimmed to remove padding, and decimal values are stored
    ''' as read. SafeDataReader returns an empty string or zero for DBNull, so Trim always has a
    ''' value to work on.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _itemCode = dr.GetString("ITEM_CODE").Trim()

        _lookup = dr.GetString("LOOKUP").Trim()
        _updated = dr.GetString("UPDATED").Trim()
        _descriptn = dr.GetString("DESCRIPTN").Trim()

        _unitStock = dr.GetString("UNIT_STOCK").Trim()
        _unitSale = dr.GetString("UNIT_SALE").Trim()
        _basePrice1 = dr.GetDecimal("BASE_PRICE1")
        _basePrice2 = dr.GetDecimal("BASE_PRICE2")
        _basePrice3 = dr.GetDecimal("BASE_PRICE3")
        _basePrice4 = dr.GetDecimal("BASE_PRICE4")
        _nextPrice1 = dr.GetDecimal("NEXT_PRICE1")
        _nextPrice2 = dr.GetDecimal("NEXT_PRICE2")
        _nextPrice3 = dr.GetDecimal("NEXT_PRICE3")
        _nextPrice4 = dr.GetDecimal("NEXT_PRICE4")
        _nextDate1 = dr.GetString("NEXT_DATE1").Trim()
        _nextDate2 = dr.GetString("NEXT_DATE2").Trim()
        _nextDate3 = dr.GetString("NEXT_DATE3").Trim()
        _nextDate4 = dr.GetString("NEXT_DATE4").Trim()
        _unitWght = dr.GetDecimal("UNIT_WGHT")
        _stdCost = dr.GetDecimal("STD_COST")
        _latCost = dr.GetDecimal("LAT_COST")
        _aveCost = dr.GetDecimal("AVE_COST")
        _wholeUnit = dr.GetString("WHOLE_UNIT").Trim()
        _wholeUnitSale = dr.GetString("WHOLE_UNIT_SALE").Trim()
        _allocMeth = dr.GetString("ALLOC_METH").Trim()
        _itemProc = dr.GetString("ITEM_PROC").Trim()
        _suppCntrl = dr.GetString("SUPP_CNTRL").Trim()
        _custCntrl = dr.GetString("CUST_CNTRL").Trim()
        _comments = dr.GetString("COMMENTS").Trim()
        _salesAcc = dr.GetString("SALES_ACC").Trim()
        _purchAcc = dr.GetString("PURCH_ACC").Trim()
        _stFreq = dr.GetString("ST_FREQ").Trim()
        _altItemCode = dr.GetString("ALT_ITEM_CODE").Trim()
        _analI0 = dr.GetString("ANAL_I0").Trim()
        _analI1 = dr.GetString("ANAL_I1").Trim()
        _analI2 = dr.GetString("ANAL_I2").Trim()
        _analI3 = dr.GetString("ANAL_I3").Trim()
        _analI4 = dr.GetString("ANAL_I4").Trim()
        _analI5 = dr.GetString("ANAL_I5").Trim()
        _analI6 = dr.GetString("ANAL_I6").Trim()
        _analI7 = dr.GetString("ANAL_I7").Trim()
        _analI8 = dr.GetString("ANAL_I8").Trim()
        _analI9 = dr.GetString("ANAL_I9").Trim()
        _commCode = dr.GetString("COMM_CODE").Trim()
        _assemblyLevel = dr.GetString("ASSEMBLY_LEVEL").Trim()
        _processComp = dr.GetString("PROCESS_COMP").Trim()
        _sopExtDesc = dr.GetString("SOP_EXT_DESC").Trim()
        _popExtDesc = dr.GetString("POP_EXT_DESC").Trim()
        _gliAccount1 = dr.GetString("GLI_ACCOUNT_1").Trim()
        _gliAccount2 = dr.GetString("GLI_ACCOUNT_2").Trim()
        _gliAccount3 = dr.GetString("GLI_ACCOUNT_3").Trim()
        _gliAccount4 = dr.GetString("GLI_ACCOUNT_4").Trim()
        _gliAccount5 = dr.GetString("GLI_ACCOUNT_5").Trim()
        _gliAccount6 = dr.GetString("GLI_ACCOUNT_6").Trim()
        _gliAccount7 = dr.GetString("GLI_ACCOUNT_7").Trim()
        _gliAccount8 = dr.GetString("GLI_ACCOUNT_8").Trim()
        _updPurchPrice = dr.GetString("UPD_PURCH_PRICE").Trim()
        _defPurchPrice = dr.GetDecimal("DEF_PURCH_PRICE")
        _setPurchPrice = dr.GetString("SET_PURCH_PRICE").Trim()
        _pickByXDate = dr.GetString("PICK_BY_X_DATE").Trim()
        _itemQuantity = dr.GetString("ITEM_QUANTITY").Trim()

        ' The long description is read last; the order of these reads does not change the result.
        _longDescriptn = dr.GetString("LONG_DESCRIPTN").Trim()
    End Sub

#End Region


    ''' <summary>
    ''' Whole-unit items round to zero decimals, others to five. Math.Round uses banker's rounding
    ''' by default, so 2.5 becomes 2, 3.5 becomes 4, and 1.2345675 becomes 1.234568 when the item is
    ''' not whole-unit.
    ''' </summary>
    Public Function RoundQty(ByVal Qty As Decimal) As Decimal

        If WholeUnit Then
            Return Math.Round(Qty, 0)
        Else
            Return Math.Round(Qty, 5)
        End If
    End Function

    ''' <summary>
    ''' Adds up LAT_VALUE and QUANTITY over the item's movements and sets average cost to their
    ''' ratio, rounded with RoundBV. The result is saved through IR. Any failure is logged and not
    ''' thrown, so callers get no sign of it.
    ''' </summary>
    Public Shared Sub Update_IR_AVE_Value(ByVal pItemCode As String)
        Dim _ir_Data As IR
        Dim _newAve As Decimal
        Dim oDT As DataTable
        Dim strSQL As String
        Dim _SumLatValue, _SumQty As Decimal
        Try
            ' XElement is used here only to build a string: el.Value joins the added text nodes in
            ' the order they were added.
            Dim el As New XElement("Script")

            el.Add(vbLf & "              SELECT SUM([LAT_VALUE]) AS M_VALUE, SUM(QUANTITY) AS QTY FROM SMMFMOV")
            ' The current context code goes straight after the table name with no space, so it
            ' becomes part of the name of the table that is queried.
            el.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode)
            el.Add(" " & vbLf & "              WHERE ITEM_CODE ='")
            ' Single quotes are doubled so the item code stays inside its string literal, and
            ' Nothing becomes an empty string.
            el.Add(If(pItemCode, String.Empty).Replace("'", "''"))
            el.Add("' " & vbLf & "                           ")

            ' Trim removes the leading line break and indentation that the script fragments add.
            strSQL = el.Value.Trim


            oDT = SQLCommander.Extract(strSQL, "", 0)
            ' A SUM query with no GROUP BY returns one row even when no movements match. In that
            ' case both sums are NULL, DNz turns them into 0, and the zero-quantity exit below
            ' ends the method. AveCost is then left unchanged.
            If (oDT.Rows.Count = 0) Then
                _newAve = 0
            Else
                _SumLatValue = RoundBV(CDec(StrUtilities.DNz(oDT.Rows(0).Item("M_VALUE"), CStr(0))))
                _SumQty = (RoundBV(CDec(StrUtilities.DNz(oDT.Rows(0).Item("QTY"), CStr(0)))))
                ' Leaves before the division when the quantity sums to zero. Nothing is saved in
                ' that case, so the stored average stays as it was.
                If _SumQty = Decimal.Zero Then
                    Exit Sub
                End If
                ' A negative total value gives an average of 0. Otherwise the absolute value of
                ' the ratio is used: a value of 150 over a quantity of 12 gives 12.5 before
                ' RoundBV, and a quantity of -12 gives 12.5 as well.
                If (_SumLatValue < 0) Then
                    _newAve = 0
                Else
                    _newAve = RoundBV(Math.Abs(_SumLatValue / _SumQty))
                End If
            End If

            _ir_Data = IR.GetIR(pItemCode)
            _ir_Data.AveCost = _newAve
            ' Save is called only when IsDirty reports a change, so the database is not written
            ' otherwise.
            If (_ir_Data.IsDirty) Then
                _ir_Data.Save()
            End If
        Catch ex As Exception
            TextLogger.Log("Update average cost for item {0} failed.", pItemCode)
            TextLogger.Log(ex)
        End Try

    End Sub

End Class

End Namespace
