' Maintains one item record as a CSLA editable business object. Its fields are read and written
' through rights-checked properties, validated by fixed and schema-driven rules, and stored
' through stored procedures keyed by the item code plus the _DTB value. New objects come from
' DataPortal_Create with a Criteria key, either directly or from a template that copies defaults
' and may leave a code format for DetermineAutoCode to resolve at insert time. Loading runs
' DataPortal_Fetch and then takes the long description from ID. Save writes the main row first,
' then the long description only when it differs from the snapshot taken at load.
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace PB
''' <summary>
''' Description of IR.
''' </summary>

<Serializable()> _
Partial Public Class IR
    Inherits Csla.BusinessBase(Of IR)
    Implements IGenPartObject, IDocLink

#Region " Criteria "

    ''' <summary>
    ''' Carries the item code to the data portal methods. It is Serializable so it can cross the
    ''' CSLA data portal, and each create, fetch and delete call here builds one from a plain item
    ''' code string.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public ItemCode As String

        Public Sub New(ByVal itemCodeValue As String)
            ItemCode = itemCodeValue
        End Sub

    End Class
#End Region

    '        This structure will be created only for standard (not autoitemcode) The same way the Quotes are created
    Private _ItemCodeFormat As String
    Private _DTB As String
    ''' <summary> Primary Key </summary>
    Private _itemCode As String
    ''' <summary> Category e.g. Sample Product </summary>
    Private _lookup As String
    ''' <summary> Date updated </summary>
    Private _updated As SmartDate
    ''' <summary> Item Description </summary>
    Private _descriptn As String
    ''' <summary>
    ''' Not part of the item row. GetIR fills it from ID.GetID and SaveLongDescrition writes it
    ''' back; it is never sent to velvatix_IR_InsertUpdate.
    ''' </summary>
    Private _longDescriptn As String
    ''' <summary>
    ''' Snapshot of _longDescriptn taken in GetIR. SaveLongDescrition writes only when the two
    ''' differ. CloneIR empties it, so a clone with a non-empty description gets that description
    ''' written for its new key.
    ''' </summary>
    Private _oldLongDescriptn As String
    ''' <summary> Unit of measure for stock </summary>
    Private _unitStock As String
    ''' <summary> Unit of measure for sale </summary>
    Private _unitSale As String
    ''' <summary> Selling price </summary>
    Private _basePrice1, _basePrice2, _basePrice3, _basePrice4 As SmartFloat
    ''' <summary> Not used </summary>
    Private _nextPrice1, _nextPrice2, _nextPrice3, _nextPrice4 As SmartFloat
    ''' <summary> Not used </summary>
    Private _nextDate1, _nextDate2, _nextDate3, _nextDate4 As SmartDate
    ''' <summary> Not used </summary>
    Private _unitWght As Decimal
    ''' <summary> Not used </summary>
    Private _stdCost As SmartFloat
    ''' <summary> Last received Cost / Current cost </summary>
    Friend _latCost As SmartFloat
    ''' <summary> Average cost of inventory </summary>
    Private _aveCost As SmartFloat
    ''' <summary> Whole Units only</summary>
    Private _wholeUnit As String
    ''' <summary> Whole Units only</summary>
    Private _wholeUnitSale As String
    ''' <summary> Allocation method: "F" - First In First Out, "L" - Last In First Out, "E" - Retail first, "M" -inventory Adj increase, "B" - Warehouse Transfers, "O" - Inventory Adj decrease</summary>
    Private _allocMeth As String
    ''' <summary> Not used </summary>
    Private _itemProc As String
    ''' <summary> Not used </summary>
    Private _suppCntrl As String
    ''' <summary> Not used </summary>
    Private _custCntrl As String
    ''' <summary> Not used </summary>
    Private _comments As String
    ''' <summary> Usually defined here </summary>
    Private _salesAcc As String
    ''' <summary> Usually defined into LK </summary>
    Private _purchAcc As String
    ''' <summary> Not used </summary>
    Private _stFreq As String
    ''' <summary>Not used</summary>
    Private _altItemCode As String
    ''' <summary>Not used</summary>
    Private _analI0 As String
    ''' <summary>Not used</summary>
    Private _analI1 As String
    ''' <summary>Not used</summary>
    Private _analI2 As String
    ''' <summary>Not used</summary>
    Private _analI3 As String
    ''' <summary>Not used</summary>
    Private _analI4 As String
    ''' <summary>Not used</summary>
    Private _analI5 As String
    ''' <summary>Not used</summary>
    Private _analI6 As String
    ''' <summary>Not used</summary>
    Private _analI7 As String
    ''' <summary>Not used</summary>
    Private _analI8 As String
    ''' <summary>Not used</summary>
    Private _analI9 As String
    ''' <summary>Not used</summary>
    Private _commCode As String
    ''' <summary>Not used</summary>
    Private _assemblyLevel As String
    ''' <summary>Not used</summary>
    Private _processComp As String
    ''' <summary>
    ''' Shared by SopExtDesc and Suspend. Both properties read and write this one field and the
    ''' SOP_EXT_DESC column, so the Suspend pattern rule checks the same value that SopExtDesc
    ''' edits.
    ''' </summary>
    Private _sopExtDesc As String
    ''' <summary>Not used</summary>
    Private _popExtDesc As String
    ''' <summary>Not used</summary>
    Private _gliAccount1 As String
    ''' <summary>Not used</summary>
    Private _gliAccount2 As String
    ''' <summary>Not used</summary>
    Private _gliAccount3 As String
    ''' <summary>Not used</summary>
    Private _gliAccount4 As String
    ''' <summary>Not used</summary>
    Private _gliAccount5 As String
    ''' <summary>Not used</summary>
    Private _gliAccount6 As String
    ''' <summary>Not used</summary>
    Private _gliAccount7 As String
    ''' <summary>Not used</summary>
    Private _gliAccount8 As String
    ''' <summary>Not used</summary>
    Private _updPurchPrice As String
    ''' <summary>Not used</summary>
    Private _defPurchPrice As SmartFloat
    ''' <summary>If "Y" the purchase price is found in D/T D/B D/I </summary>
    Private _setPurchPrice As String
    ''' <summary>Not used</summary>
    Private _pickByXDate As String
    ''' <summary>Not used</summary>
    Private _itemQuantity As String


    ''' <summary>
    ''' DataObjectField(True, False) marks ItemCode as a primary key and not an identity column for
    ''' data-bound controls. The key has no setter; only DataPortal_Create, FetchObject,
    ''' DetermineAutoCode and CloneIR assign _itemCode.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property


    ''' <summary>
    ''' Every string property here has this shape. CanReadProperty and CanWriteProperty with True
    ''' throw when the current user lacks the right. Nothing is turned into an empty string, and
    ''' PropertyHasChanged runs only on a real change, which marks the object dirty and rechecks
    ''' that property's rules.
    ''' </summary>
    Public Property LookUp() As String
        Get
            CanReadProperty("LookUp", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookUp", True)
            If value Is Nothing Then value = String.Empty
            ' An unchanged value returns here without marking the object dirty, so re-entering the
            ' same text leaves IsDirty as it was.
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property
    Public Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            ' SmartDate compared with a string compares against its text form, so typing the same
            ' date text again is not treated as an edit.
            If Not _updated.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property
    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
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
    Public Property LongDescriptn() As String
        Get
            CanReadProperty("LongDescriptn", True)
            Return _longDescriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LongDescriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _longDescriptn.Equals(value) Then
                _longDescriptn = value
                PropertyHasChanged("LongDescriptn")
            End If
        End Set
    End Property
    Public Property UnitStock() As String
        Get
            CanReadProperty("UnitStock", True)
            Return _unitStock
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnitStock", True)
            If value Is Nothing Then value = String.Empty
            If Not _unitStock.Equals(value) Then
                _unitStock = value
                PropertyHasChanged("UnitStock")
            End If
        End Set
    End Property
    Public Property UnitSale() As String
        Get
            CanReadProperty("UnitSale", True)
            Return _unitSale
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnitSale", True)
            If value Is Nothing Then value = String.Empty
            If Not _unitSale.Equals(value) Then
                _unitSale = value
                PropertyHasChanged("UnitSale")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Prices are edited as text. The setter stores the text in the SmartFloat and then rounds the
    ''' Float through RoundBV. The getter formats the rounded Float with ToBusinessAmountStr, so the
    ''' text read back can differ from the text that was written.
    ''' </summary>
    Public Property BasePrice1() As String
        Get
            CanReadProperty("BasePrice1", True)
            Return _basePrice1.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice1", True)
            value = Nz(value, "0")
            ' The comparison is made against the incoming text before rounding. Equal text skips
            ' the store, the rounding and the dirty flag.
            If Not _basePrice1.Equals(value) Then
                _basePrice1.Text = value
                ' Rounding happens on every accepted write, so a stored price never holds more
                ' precision than RoundBV leaves, unless it was loaded from the database or copied
                ' from a template.
                _basePrice1.Float = _basePrice1.Float.RoundBV
                PropertyHasChanged("BasePrice1")
            End If
        End Set
    End Property
    Public Property BasePrice2() As String
        Get
            CanReadProperty("BasePrice2", True)
            Return _basePrice2.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice2", True)
            value = Nz(value, "0")
            If Not _basePrice2.Equals(value) Then
                _basePrice2.Text = value
                _basePrice2.Float = _basePrice2.Float.RoundBV
                PropertyHasChanged("BasePrice2")
            End If
        End Set
    End Property
    Public Property BasePrice3() As String
        Get
            CanReadProperty("BasePrice3", True)
            Return _basePrice3.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice3", True)
            value = Nz(value, "0")
            If Not _basePrice3.Equals(value) Then
                _basePrice3.Text = value
                _basePrice3.Float = _basePrice3.Float.RoundBV
                PropertyHasChanged("BasePrice3")
            End If
        End Set
    End Property
    Public Property BasePrice4() As String
        Get
            CanReadProperty("BasePrice4", True)
            Return _basePrice4.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice4", True)
            value = Nz(value, "0")
            If Not _basePrice4.Equals(value) Then
                _basePrice4.Text = value
                _basePrice4.Float = _basePrice4.Float.RoundBV
                PropertyHasChanged("BasePrice4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The next-price setters store the text without RoundBV, unlike the base prices and costs, so
    ''' the Float keeps whatever precision the text carries.
    ''' </summary>
    Public Property NextPrice1() As String
        Get
            CanReadProperty("NextPrice1", True)
            Return _nextPrice1.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPrice1", True)
            value = Nz(value, "0")
            If Not _nextPrice1.Equals(value) Then
                _nextPrice1.Text = value
                PropertyHasChanged("NextPrice1")
            End If
        End Set
    End Property
    Public Property NextPrice2() As String
        Get
            CanReadProperty("NextPrice2", True)
            Return _nextPrice2.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPrice2", True)
            If Not _nextPrice2.Equals(value) Then
                _nextPrice2.Text = value
                PropertyHasChanged("NextPrice2")
            End If
        End Set
    End Property
    Public Property NextPrice3() As String
        Get
            CanReadProperty("NextPrice3", True)
            Return _nextPrice3.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPrice3", True)
            If Not _nextPrice3.Equals(value) Then
                _nextPrice3.Text = value
                PropertyHasChanged("NextPrice3")
            End If
        End Set
    End Property
    Public Property NextPrice4() As String
        Get
            CanReadProperty("NextPrice4", True)
            Return _nextPrice4.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPrice4", True)
            If Not _nextPrice4.Equals(value) Then
                _nextPrice4.Text = value
                PropertyHasChanged("NextPrice4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Next dates reach the database through SmartDate.DBValue, so an empty date is sent as a
    ''' database null rather than a date.
    ''' </summary>
    Public Property NextDate1() As String
        Get
            CanReadProperty("NextDate1", True)
            Return _nextDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextDate1.Equals(value) Then
                _nextDate1.Text = value
                PropertyHasChanged("NextDate1")
            End If
        End Set
    End Property
    Public Property NextDate2() As String
        Get
            CanReadProperty("NextDate2", True)
            Return _nextDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextDate2.Equals(value) Then
                _nextDate2.Text = value
                PropertyHasChanged("NextDate2")
            End If
        End Set
    End Property
    Public Property NextDate3() As String
        Get
            CanReadProperty("NextDate3", True)
            Return _nextDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextDate3.Equals(value) Then
                _nextDate3.Text = value
                PropertyHasChanged("NextDate3")
            End If
        End Set
    End Property
    Public Property NextDate4() As String
        Get
            CanReadProperty("NextDate4", True)
            Return _nextDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextDate4.Equals(value) Then
                _nextDate4.Text = value
                PropertyHasChanged("NextDate4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A plain Decimal, compared with Decimal.Equals and sent to the database unchanged.
    ''' </summary>
    Public Property UnitWght() As Decimal
        Get
            CanReadProperty("UnitWght", True)
            Return _unitWght
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("UnitWght", True)
            If Not _unitWght.Equals(value) Then
                _unitWght = value
                PropertyHasChanged("UnitWght")
            End If
        End Set
    End Property
    Public Property StdCost() As String
        Get
            CanReadProperty("StdCost", True)
            Return _stdCost.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StdCost", True)
            value = Nz(value, "0")
            If Not _stdCost.Equals(value) Then
                _stdCost.Text = value
                _stdCost.Float = _stdCost.Float.RoundBV
                PropertyHasChanged("StdCost")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same text, round and format cycle as the base prices. The field is declared Friend, so other
    ''' code in the assembly can set it without going through this rights check or the rounding.
    ''' </summary>
    Public Property LatCost() As String
        Get
            CanReadProperty("LatCost", True)
            Return _latCost.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LatCost", True)
            value = Nz(value, "0")
            If Not _latCost.Equals(value) Then
                _latCost.Text = value
                _latCost.Float = _latCost.Float.RoundBV
                PropertyHasChanged("LatCost")
            End If
        End Set
    End Property
    Public Property AveCost() As String
        Get
            CanReadProperty("AveCost", True)
            Return _aveCost.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AveCost", True)
            value = Nz(value, "0")
            If Not _aveCost.Equals(value) Then
                _aveCost.Text = value
                _aveCost.Float = _aveCost.Float.RoundBV
                PropertyHasChanged("AveCost")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The flag is stored as "Y" for True and an empty string for False, and any other stored value
    ''' reads as False. Setting False then finds no change and leaves that value alone: a row
    ''' holding "N" reads False, and WholeUnit = False keeps "N".
    ''' </summary>
    Public Property WholeUnit() As Boolean
        Get
            CanReadProperty("WholeUnit", True)
            Return _wholeUnit = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("WholeUnit", True)
            ' Compares the boolean meaning, not the raw text, so only a real flip writes the field
            ' and raises the change.
            If (_wholeUnit = "Y") <> value Then
                If value Then _wholeUnit = "Y" Else _wholeUnit = String.Empty
                PropertyHasChanged("WholeUnit")
            End If
        End Set
    End Property
    Public Property WholeUnitSale() As Boolean
        Get
            CanReadProperty("WholeUnitSale", True)
            Return _wholeUnitSale = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("WholeUnitSale", True)
            If (_wholeUnitSale = "Y") <> value Then
                If value Then _wholeUnitSale = "Y" Else _wholeUnitSale = String.Empty
                PropertyHasChanged("WholeUnitSale")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter accepts any text. The pattern rule in AddSharedCommonRules is what limits the
    ''' value to one allowed character.
    ''' </summary>
    Public Property AllocMeth() As String
        Get
            CanReadProperty("AllocMeth", True)
            Return _allocMeth
        End Get

        Set(ByVal value As String)
            CanWriteProperty("AllocMeth", True)
            If value Is Nothing Then value = String.Empty
            If Not _allocMeth.Equals(value) Then
                _allocMeth = value
                PropertyHasChanged("AllocMeth")
            End If
        End Set
    End Property
    Public Property ItemProc() As String
        Get
            CanReadProperty("ItemProc", True)
            Return _itemProc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemProc", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemProc.Equals(value) Then
                _itemProc = value
                PropertyHasChanged("ItemProc")
            End If
        End Set
    End Property
    Public Property SuppCntrl() As String
        Get
            CanReadProperty("SuppCntrl", True)
            Return _suppCntrl
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppCntrl", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppCntrl.Equals(value) Then
                _suppCntrl = value
                PropertyHasChanged("SuppCntrl")
            End If
        End Set
    End Property
    Public Property CustCntrl() As String
        Get
            CanReadProperty("CustCntrl", True)
            Return _custCntrl
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CustCntrl", True)
            If value Is Nothing Then value = String.Empty
            If Not _custCntrl.Equals(value) Then
                _custCntrl = value
                PropertyHasChanged("CustCntrl")
            End If
        End Set
    End Property
    Public Property Comments() As String
        Get
            CanReadProperty("Comments", True)
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comments", True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Both account codes are checked by CAInfoList.ContainsLiveCode rules registered in
    ''' AddSharedCommonRules; the setters store whatever text they receive.
    ''' </summary>
    Public Property SalesAcc() As String
        Get
            CanReadProperty("SalesAcc", True)
            Return _salesAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalesAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _salesAcc.Equals(value) Then
                _salesAcc = value
                PropertyHasChanged("SalesAcc")
            End If
        End Set
    End Property
    Public Property PurchAcc() As String
        Get
            CanReadProperty("PurchAcc", True)
            Return _purchAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchAcc.Equals(value) Then
                _purchAcc = value
                PropertyHasChanged("PurchAcc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Limited to digits by the StFreq rule; an empty value also passes.
    ''' </summary>
    Public Property StFreq() As String
        Get
            CanReadProperty("StFreq", True)
            Return _stFreq
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StFreq", True)
            If value Is Nothing Then value = String.Empty
            If Not _stFreq.Equals(value) Then
                _stFreq = value
                PropertyHasChanged("StFreq")
            End If
        End Set
    End Property
    Public Property AltItemCode() As String
        Get
            CanReadProperty("AltItemCode", True)
            Return _altItemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AltItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _altItemCode.Equals(value) Then
                _altItemCode = value
                PropertyHasChanged("AltItemCode")
            End If
        End Set
    End Property
    Public Property AnalI0() As String
        Get
            CanReadProperty("AnalI0", True)
            Return _analI0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI0.Equals(value) Then
                _analI0 = value
                PropertyHasChanged("AnalI0")
            End If
        End Set
    End Property
    Public Property AnalI1() As String
        Get
            CanReadProperty("AnalI1", True)
            Return _analI1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI1.Equals(value) Then
                _analI1 = value
                PropertyHasChanged("AnalI1")
            End If
        End Set
    End Property
    Public Property AnalI2() As String
        Get
            CanReadProperty("AnalI2", True)
            Return _analI2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI2.Equals(value) Then
                _analI2 = value
                PropertyHasChanged("AnalI2")
            End If
        End Set
    End Property
    Public Property AnalI3() As String
        Get
            CanReadProperty("AnalI3", True)
            Return _analI3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI3.Equals(value) Then
                _analI3 = value
                PropertyHasChanged("AnalI3")
            End If
        End Set
    End Property
    Public Property AnalI4() As String
        Get
            CanReadProperty("AnalI4", True)
            Return _analI4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI4.Equals(value) Then
                _analI4 = value
                PropertyHasChanged("AnalI4")
            End If
        End Set
    End Property
    Public Property AnalI5() As String
        Get
            CanReadProperty("AnalI5", True)
            Return _analI5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI5.Equals(value) Then
                _analI5 = value
                PropertyHasChanged("AnalI5")
            End If
        End Set
    End Property
    Public Property AnalI6() As String
        Get
            CanReadProperty("AnalI6", True)
            Return _analI6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI6.Equals(value) Then
                _analI6 = value
                PropertyHasChanged("AnalI6")
            End If
        End Set
    End Property
    Public Property AnalI7() As String
        Get
            CanReadProperty("AnalI7", True)
            Return _analI7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI7.Equals(value) Then
                _analI7 = value
                PropertyHasChanged("AnalI7")
            End If
        End Set
    End Property
    Public Property AnalI8() As String
        Get
            CanReadProperty("AnalI8", True)
            Return _analI8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI8.Equals(value) Then
                _analI8 = value
                PropertyHasChanged("AnalI8")
            End If
        End Set
    End Property
    Public Property AnalI9() As String
        Get
            CanReadProperty("AnalI9", True)
            Return _analI9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalI9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analI9.Equals(value) Then
                _analI9 = value
                PropertyHasChanged("AnalI9")
            End If
        End Set
    End Property
    Public Property CommCode() As String
        Get
            CanReadProperty("CommCode", True)
            Return _commCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CommCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _commCode.Equals(value) Then
                _commCode = value
                PropertyHasChanged("CommCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The AssemblyLevel rule allows one digit, comma or whitespace character, or nothing.
    ''' </summary>
    Public Property AssemblyLevel() As String
        Get
            CanReadProperty("AssemblyLevel", True)
            Return _assemblyLevel
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssemblyLevel", True)
            If value Is Nothing Then value = String.Empty
            If Not _assemblyLevel.Equals(value) Then
                _assemblyLevel = value
                PropertyHasChanged("AssemblyLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ProcessComp rule allows "D", "P", a comma, or an empty string.
    ''' </summary>
    Public Property ProcessComp() As String
        Get
            CanReadProperty("ProcessComp", True)
            Return _processComp
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProcessComp", True)
            If value Is Nothing Then value = String.Empty
            If Not _processComp.Equals(value) Then
                _processComp = value
                PropertyHasChanged("ProcessComp")
            End If
        End Set
    End Property
    Public Property SopExtDesc() As String
        Get
            CanReadProperty("SopExtDesc", True)
            Return _sopExtDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SopExtDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _sopExtDesc.Equals(value) Then
                _sopExtDesc = value
                PropertyHasChanged("SopExtDesc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _sopExtDesc, the same storage as SopExtDesc. The write raises "Suspend", so
    ''' the Suspend pattern rule is the one rerun for it.
    ''' </summary>
    Public Property Suspend() As String
        Get
            Return _sopExtDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Suspend", True)
            If value Is Nothing Then value = String.Empty
            If Not _sopExtDesc.Equals(value) Then
                _sopExtDesc = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property

    Public Property PopExtDesc() As String
        Get
            CanReadProperty("PopExtDesc", True)
            Return _popExtDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PopExtDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _popExtDesc.Equals(value) Then
                _popExtDesc = value
                PropertyHasChanged("PopExtDesc")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each of the eight GliAccount codes is checked by the same ContainsLiveCode rule as SalesAcc
    ''' and PurchAcc.
    ''' </summary>
    Public Property GliAccount1() As String
        Get
            CanReadProperty("GliAccount1", True)
            Return _gliAccount1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount1", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount1.Equals(value) Then
                _gliAccount1 = value
                PropertyHasChanged("GliAccount1")
            End If
        End Set
    End Property
    Public Property GliAccount2() As String
        Get
            CanReadProperty("GliAccount2", True)
            Return _gliAccount2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount2", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount2.Equals(value) Then
                _gliAccount2 = value
                PropertyHasChanged("GliAccount2")
            End If
        End Set
    End Property
    Public Property GliAccount3() As String
        Get
            CanReadProperty("GliAccount3", True)
            Return _gliAccount3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount3", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount3.Equals(value) Then
                _gliAccount3 = value
                PropertyHasChanged("GliAccount3")
            End If
        End Set
    End Property
    Public Property GliAccount4() As String
        Get
            CanReadProperty("GliAccount4", True)
            Return _gliAccount4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount4", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount4.Equals(value) Then
                _gliAccount4 = value
                PropertyHasChanged("GliAccount4")
            End If
        End Set
    End Property
    Public Property GliAccount5() As String
        Get
            CanReadProperty("GliAccount5", True)
            Return _gliAccount5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount5", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount5.Equals(value) Then
                _gliAccount5 = value
                PropertyHasChanged("GliAccount5")
            End If
        End Set
    End Property
    Public Property GliAccount6() As String
        Get
            CanReadProperty("GliAccount6", True)
            Return _gliAccount6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount6", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount6.Equals(value) Then
                _gliAccount6 = value
                PropertyHasChanged("GliAccount6")
            End If
        End Set
    End Property
    Public Property GliAccount7() As String
        Get
            CanReadProperty("GliAccount7", True)
            Return _gliAccount7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount7", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount7.Equals(value) Then
                _gliAccount7 = value
                PropertyHasChanged("GliAccount7")
            End If
        End Set
    End Property
    Public Property GliAccount8() As String
        Get
            CanReadProperty("GliAccount8", True)
            Return _gliAccount8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GliAccount8", True)
            If value Is Nothing Then value = String.Empty
            If Not _gliAccount8.Equals(value) Then
                _gliAccount8 = value
                PropertyHasChanged("GliAccount8")
            End If
        End Set
    End Property
    Public Property UpdPurchPrice() As String
        Get
            CanReadProperty("UpdPurchPrice", True)
            Return _updPurchPrice
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdPurchPrice", True)
            If value Is Nothing Then value = String.Empty
            If Not _updPurchPrice.Equals(value) Then
                _updPurchPrice = value
                PropertyHasChanged("UpdPurchPrice")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Like the other prices, the accepted text is stored and then rounded through RoundBV before
    ''' the change is raised.
    ''' </summary>
    Public Property DefPurchPrice() As String
        Get
            CanReadProperty("DefPurchPrice", True)
            Return _defPurchPrice.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DefPurchPrice", True)
            If Not _defPurchPrice.Equals(Nz(value, "0")) Then
                _defPurchPrice.Text = value
                _defPurchPrice.Float = _defPurchPrice.Float.RoundBV
                PropertyHasChanged("DefPurchPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as "Y" or empty, with the same mapping and no-change rule as WholeUnit.
    ''' </summary>
    Public Property SetPurchPrice() As Boolean
        Get
            CanReadProperty("SetPurchPrice", True)
            Return (_setPurchPrice = "Y")
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("SetPurchPrice", True)
            If Not (_setPurchPrice = "Y") = value Then
                If value Then
                    _setPurchPrice = "Y"
                Else
                    _setPurchPrice = String.Empty
                End If
                PropertyHasChanged("SetPurchPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other flags, True is stored as "1". A stored "Y" or any other text reads as
    ''' False.
    ''' </summary>
    Public Property PickByXDate() As Boolean
        Get
            CanReadProperty("PickByXDate", True)
            Return (_pickByXDate = "1")
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("PickByXDate", True)
            If Not (_pickByXDate = "1") = value Then
                If value Then
                    _pickByXDate = "1"
                Else
                    _pickByXDate = String.Empty
                End If
                PropertyHasChanged("PickByXDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the raw one-letter code that IsNonStockItem, IsDropShipItem and IsBackOrderItem
    ''' interpret. Writing it here raises only its own change, not the change for those three.
    ''' </summary>
    Public Property ItemQuantity() As String
        Get
            CanReadProperty("ItemQuantity", True)
            Return _itemQuantity
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemQuantity", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemQuantity.Equals(value) Then
                _itemQuantity = value
                PropertyHasChanged("ItemQuantity")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three Is...Item flags share _itemQuantity, so at most one can be true: "N", "D" or "B",
    ''' compared case-insensitively. With "D" stored, IsNonStockItem = True writes "N" and
    ''' IsDropShipItem reads False from then on.
    ''' </summary>
    Public Property IsNonStockItem() As Boolean
        Get
            Return _itemQuantity.Equals("N", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' Setting False clears the code only when this flag was True. With "B" stored,
            ' IsNonStockItem = False finds no change and keeps "B".
            If Not value = IsNonStockItem Then
                If value Then
                    _itemQuantity = "N"
                Else
                    _itemQuantity = String.Empty
                End If
                ' All three names are raised because one write can change all three readings, so
                ' bound controls and the rules for each property are refreshed together.
                PropertyHasChanged("IsBackOrderItem")
                PropertyHasChanged("IsDropShipItem")
                PropertyHasChanged("IsNonStockItem")
            End If
        End Set
    End Property

    Public Property IsDropShipItem() As Boolean
        Get
            ' Reads "D" or "d" as a drop-ship item; the setter below follows the same shared-field
            ' rules as IsNonStockItem.
            Return _itemQuantity.Equals("D", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value = IsDropShipItem Then
                If value Then
                    _itemQuantity = "D"
                Else
                    _itemQuantity = String.Empty
                End If
                PropertyHasChanged("IsBackOrderItem")
                PropertyHasChanged("IsDropShipItem")
                PropertyHasChanged("IsNonStockItem")
            End If
        End Set
    End Property

    Public Property IsBackOrderItem() As Boolean
        Get
            ' Reads "B" or "b"; setting it True replaces any "N" or "D" already stored.
            Return _itemQuantity.Equals("B", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value = IsBackOrderItem Then
                If value Then
                    _itemQuantity = "B"
                Else
                    _itemQuantity = String.Empty
                End If
                PropertyHasChanged("IsBackOrderItem")
                PropertyHasChanged("IsDropShipItem")
                PropertyHasChanged("IsNonStockItem")
            End If
        End Set
    End Property

    ' Return key property
    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this value as the object's identity, so two instances with the same item code
        ' count as the same item.
        Return _itemCode
    End Function

    ''' <summary>
    ''' Fixed rules for fields whose format this class defines itself. AddBusinessRules adds them
    ''' before the schema-driven rules, so a property named in both places is checked by both.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' The pattern accepts exactly one character from the class (the letters F E L M B O S, a
        ' comma, or whitespace) or an empty string. "F" passes; "FL" fails because only one
        ' character is allowed.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs("AllocMeth", "^[F,E,L,M,B,O,S,\s]$|^$"))

        ' Both accounts are checked against CAInfoList's live codes through the rule-method
        ' signature CSLA expects.
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "SalesAcc")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "PurchAcc")

        ' Any run of digits, including none, passes: "12" and "" pass, "1A" fails.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs("StFreq", "^[0-9]*$|^$"))

        ' One character that is a digit, comma or whitespace, or nothing: "3" passes, "10" fails.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs("AssemblyLevel", "^[0-9,\s]$|^$"))

        ' The class [D,P] also contains the comma, so the allowed single characters are D, P and
        ' ",".
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs("ProcessComp", "^[D,P]$|^$"))

        ' "C" or "S", or a value made only of whitespace. ^\s*$ already covers the empty string.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                New Csla.Validation.CommonRules.RegExRuleArgs("Suspend", "^[CS]$|^\s*$"))

        ' The eight GliAccount fields get the same ContainsLiveCode check, one registration per
        ' property name.
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount1")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount2")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount3")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount4")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount5")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount6")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount7")
        ValidationRules.AddRule(AddressOf velvatix.BO.LA.CAInfoList.ContainsLiveCode, "GliAccount8")

    End Sub

    ''' <summary>
    ''' Adds rules from IR's field schema. A required field gets StringRequired at priority 0, a
    ''' field with a pattern gets RegExMatch at priority 1, and a field that CATMAPInfoList knows
    ''' gets LKUInfoList.ContainsLiveCode at priority 2. CSLA runs rules in priority order.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        Dim fld As BusinessRules.ClassField
        ' The required, pattern and lookup settings come from BusinessRules.ClassSchema(Of IR), so
        ' changing that schema changes validation without editing this class.
        For Each fld In BusinessRules.ClassSchema(Of IR)._fieldList
            If fld.Required Then _
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then _
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                        New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, _
                                                                                      fld.RegexPattern), 1)
            ' A field is treated as a lookup field only when CATMAPInfoList contains its name. The
            ' live-code check then validates the value against LKUInfoList.
            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then _
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
        Next
        ' The base call comes last, after the fixed and schema rules have been registered.
        MyBase.AddBusinessRules()
    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' Builds the object without DataPortal_Create, so _itemCode is not set and no rules have been
    ''' checked.
    ''' </summary>
    Public Shared Function BlankIR() As IR
        Return New IR
    End Function

    ''' <summary>
    ''' The create runs locally because of RunLocal on DataPortal_Create. It only sets the key and
    ''' checks rules; nothing is read from the database.
    ''' </summary>
    Public Shared Function NewIR(ByVal itemCode As String) As IR
        Return Csla.DataPortal.Create(Of IR)(New Criteria(itemCode))
    End Function

    ''' <summary>
    ''' Builds a new item from a template and stops with BusinessRuleStop when the template is
    ''' Nothing, or when Exists already finds the code that GetNextItemCode produced.
    ''' </summary>
    Public Shared Function NewIR(template As IRTInfo) As IR
        If template Is Nothing Then _
            ExceptionThower.BusinessRuleStop("Template does not exists")
        Dim itemCode As String = template.GetNextItemCode
        ' Exists consults IRInfoList, so the duplicate check covers codes that list knows, not
        ' necessarily every row in the database.
        If Exists(itemCode) Then _
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Item template {0} trying to create a new item code = {1}, which exists already."), _
                                             template.ItemTemplate, itemCode)
        Dim result As IR = Csla.DataPortal.Create(Of IR)(New Criteria(itemCode))
        ' When SequenceLen is zero the template's ItemCodeFormat is kept. DataPortal_Insert then
        ' replaces the key through DetermineAutoCode from the largest matching code in the
        ' database. Otherwise the GetNextItemCode value is saved as it is.
        If template.SequenceLen = 0 Then _
            result._ItemCodeFormat = template.ItemCodeFormat
        ' Template values go straight into the backing fields and skip the setters, so there are
        ' no rights checks, no RoundBV rounding and no per-property rule runs. That is why
        ' CheckRules follows the copy.
        With result
                ._allocMeth = template.AllocMeth
                ._altItemCode = template.AltItemCode
                ._analI0 = template.AnalI0
                ._analI1 = template.AnalI1
                ._analI2 = template.AnalI2
                ._analI3 = template.AnalI3
                ._analI4 = template.AnalI4
                ._analI5 = template.AnalI5
                ._analI6 = template.AnalI6
                ._analI7 = template.AnalI7
                ._analI8 = template.AnalI8
                ._analI9 = template.AnalI9
                ._assemblyLevel = template.AssemblyLevel
                ' The three costs are copied as Float values, while the base prices and
                ' DefPurchPrice are copied as text.
                ._aveCost.Float = template.AveCost
                ._basePrice1.Text = template.BasePrice1
                ._basePrice2.Text = template.BasePrice2
                ._basePrice3.Text = template.BasePrice3
                ._basePrice4.Text = template.BasePrice4
                ._commCode = template.CommCode
                ._comments = template.Comments
                ._custCntrl = template.CustCntrl
                ._defPurchPrice.Text = template.DefPurchPrice
                ._descriptn = template.Descriptn
                ._gliAccount1 = template.GliAccount1
                ._gliAccount2 = template.GliAccount2
                ._gliAccount3 = template.GliAccount3
                ._gliAccount4 = template.GliAccount4
                ._gliAccount5 = template.GliAccount5
                ._gliAccount6 = template.GliAccount6
                ._gliAccount7 = template.GliAccount7
                ._gliAccount8 = template.GliAccount8
                ._itemProc = template.ItemProc
                ._latCost.Float = template.LatCost
                ._lookup = template.LookUp
                ._popExtDesc = template.PopExtDesc
                ._processComp = template.ProcessComp
                ._purchAcc = template.PurchAcc
                ._salesAcc = template.SalesAcc
                ._setPurchPrice = template.SetPurchPrice
                ._sopExtDesc = template.SopExtDesc
                ._stdCost.Float = template.StdCost
                ._stFreq = template.StFreq
                ._suppCntrl = template.SuppCntrl
                ._unitSale = template.UnitSale
                ._unitStock = template.UnitStock
                ._unitWght = template.UnitWght
                ._updPurchPrice = template.UpdPurchPrice
                ._wholeUnit = template.WholeUnit
                ._wholeUnitSale = template.WholeUnitSale
                ' The quantity code is copied too, so the template decides which of the Is...Item
                ' flags is set.
                ._itemQuantity = template.ItemQuantity
        End With
        ' Runs every rule once on the filled object so broken rules show before the first edit.
        result.ValidationRules.CheckRules()
        Return result
    End Function

    ''' <summary>
    ''' Plain alias for NewIR(itemCode). GetBO below is likewise an alias for GetIR.
    ''' </summary>
    Public Shared Function NewBO(ByVal itemCode As String) As IR
        Return NewIR(itemCode)
    End Function

    ''' <summary>
    ''' Fetches the item row, then takes the long description only when ID.Exists reports one for
    ''' this code. The value is also recorded as the snapshot, so Save does not rewrite an unchanged
    ''' description.
    ''' </summary>
    Public Shared Function GetIR(ByVal itemCode As String) As IR
        Dim result As IR = Csla.DataPortal.Fetch(Of IR)(New Criteria(itemCode))
        If ID.Exists(result.ItemCode, 1) Then
            Dim idBO As ID = ID.GetID(itemCode, "1")
            result._longDescriptn = idBO.Descriptn
            ' The snapshot is taken only in this branch. Without a stored description both fields
            ' keep their initial value, and the first edit makes them differ.
            result._oldLongDescriptn = result._longDescriptn
        End If
        Return result
    End Function

    Public Shared Function GetBO(ByVal itemCode As String) As IR
        Return GetIR(itemCode)
    End Function

    ''' <summary>
    ''' Deletes through the data portal without loading the object. It first refuses, with an
    ''' exception built from the "ItemBalanceExists" resource text, when IBInfoList holds an entry
    ''' for the code.
    ''' </summary>
    Public Shared Sub DeleteIR(ByVal itemCode As String)
        Dim ibInfo As IBInfo = Nothing
        If IBInfoList.ContainsItem(itemCode, ibInfo) Then
        Throw New System.Exception(String.Format(SatResourceProxy.ResStr("ItemBalanceExists"), itemCode))
        End If
        ' The delete runs velvatix_IR_Delete with this code and the object's _DTB through
        ' DataPortal_Delete.
        Csla.DataPortal.Delete(New Criteria(itemCode))
    End Sub
''' <summary>
''' A clean object throws with the "NOTDIRTY" resource text and an object with broken rules throws
''' with the broken-rules text. Both checks happen before anything is written.
''' </summary>
Public Overrides Function Save() As IR
    If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    If Not IsSavable Then Throw New Csla.Validation.ValidationException(BrokenRulesCollection.ToString)
    ' ApplyEdit commits any open edit level, because the CSLA base Save refuses an object that is
    ' still being edited.
    ApplyEdit()
    ' The cache is invalidated before the base save runs, so it is dropped even when that save
    ' then throws.
    IRInfoList.InvalidateCache()
    ' The long description is written separately after the main save, so it uses the final
    ' item code. Its errors are logged and passed on to the caller.
    Dim result As IR = MyBase.Save
    result.SaveLongDescrition()
    Return result
End Function

    ''' <summary>
    ''' Writes _longDescriptn to ID under this item code: it creates a record through ID.NewID when
    ''' ID.Exists finds none, otherwise loads it with ID.GetID, then saves it. It does nothing when
    ''' the text equals the snapshot.
    ''' </summary>
    Private Sub SaveLongDescrition()
        Try
            ' String.Equals treats two Nothing values as equal, so an item that never had a
            ' description and was never given one is skipped.
            If Not String.Equals(_longDescriptn, _oldLongDescriptn) Then
                Dim id_bo As ID
                If Not ID.Exists(_itemCode, "1") Then
                    id_bo = ID.NewID(_itemCode, "1")
                Else
                    id_bo = ID.GetID(_itemCode, "1")
                End If
                id_bo.Descriptn = _longDescriptn
                id_bo.Save()
            End If
        Catch ex As System.Exception
            ' Errors are logged and passed on, so the caller learns the description was not saved.
            TextLogger.Log(ex)
            ' A bare Throw rethrows the same exception with its original stack trace after it has
            ' been logged.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies through the CSLA base Clone, which serializes the whole object graph, so changes to
    ''' the copy leave the source untouched.
    ''' </summary>
    Public Function CloneIR(ByVal itemCode As String) As IR
        Dim result As IR = MyBase.Clone
        ' The clone keeps every field value and takes the new key. Its snapshot is cleared so the
        ' long description is written for the new item.
        result._itemCode = itemCode
        result._oldLongDescriptn = String.Empty
        ' MarkNew makes the next Save go through DataPortal_Insert, so the clone is inserted under
        ' its new key rather than updating the source's row. A copied _ItemCodeFormat still makes
        ' DetermineAutoCode replace that key at insert time.
        result.MarkNew()
        ' Rules are rechecked because the key and the new state can change which rules pass.
        result.ValidationRules.CheckRules()
        Return result
    End Function

    ''' <summary>
    ''' RunLocal makes the data portal run this on the calling machine. Only the key is set; every
    ''' other field keeps its initial value.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _itemCode = criteria.ItemCode
        ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' Fetch opens its connection through ConnectionManager.GetManager. Insert, update and delete
    ''' each open a new SqlConnection on Database.LanletecConnection.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager()
            ExecuteFetch(cn.Connection, criteria)
        End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            ' velvatix_IR_Select receives @SUN_DB and @ITEM_CODE, and FetchObject reads at most
            ' the first row it returns.
            cm.CommandText = "velvatix_IR_Select"

            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@ITEM_CODE", criteria.ItemCode)

            ' SafeDataReader returns empty strings and zeros for database nulls, so the Trim calls
            ' in FetchObject do not meet Nothing from the reader.
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                FetchObject(dr)
            End Using
            ' Rules are checked after the read so a row holding invalid values shows broken rules
            ' as soon as it is loaded.
            ValidationRules.CheckRules()
        End Using
    End Sub

    ''' <summary>
    ''' Maps the first row's columns onto the fields. When no row comes back nothing is assigned,
    ''' and the object keeps its initial values, including an unset key.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        If dr.Read Then
            ' Most string columns are trimmed on load; UPDATED goes into the SmartDate text as it
            ' comes.
            _itemCode = dr.GetString("ITEM_CODE").Trim
            _lookup = dr.GetString("LOOKUP").Trim
            _updated.Text = dr.GetString("UPDATED")
            _descriptn = dr.GetString("DESCRIPTN").Trim
            _unitStock = dr.GetString("UNIT_STOCK").Trim
            _unitSale = dr.GetString("UNIT_SALE").Trim
            ' Decimals go straight into the SmartFloat's Float without RoundBV, so loaded amounts
            ' keep the precision stored in the database.
            _basePrice1.Float = dr.GetDecimal("BASE_PRICE1")
            _basePrice2.Float = dr.GetDecimal("BASE_PRICE2")
            _basePrice3.Float = dr.GetDecimal("BASE_PRICE3")
            _basePrice4.Float = dr.GetDecimal("BASE_PRICE4")
            _nextPrice1.Float = dr.GetDecimal("NEXT_PRICE1")
            _nextPrice2.Float = dr.GetDecimal("NEXT_PRICE2")
            _nextPrice3.Float = dr.GetDecimal("NEXT_PRICE3")
            _nextPrice4.Float = dr.GetDecimal("NEXT_PRICE4")
            _nextDate1.Text = dr.GetString("NEXT_DATE1").Trim
            _nextDate2.Text = dr.GetString("NEXT_DATE2").Trim
            _nextDate3.Text = dr.GetString("NEXT_DATE3").Trim
            _nextDate4.Text = dr.GetString("NEXT_DATE4").Trim
            _unitWght = dr.GetDecimal("UNIT_WGHT")
            _stdCost.Float = dr.GetDecimal("STD_COST")
            _latCost.Float = dr.GetDecimal("LAT_COST")
            _aveCost.Float = dr.GetDecimal("AVE_COST")
            _wholeUnit = dr.GetString("WHOLE_UNIT").Trim
            _wholeUnitSale = dr.GetString("WHOLE_UNIT_SALE").Trim
            _allocMeth = dr.GetString("ALLOC_METH").Trim
            _itemProc = dr.GetString("ITEM_PROC").Trim
            _suppCntrl = dr.GetString("SUPP_CNTRL").Trim
            _custCntrl = dr.GetString("CUST_CNTRL").Trim
            _comments = dr.GetString("COMMENTS").Trim
            _salesAcc = dr.GetString("SALES_ACC").Trim
            _purchAcc = dr.GetString("PURCH_ACC").Trim
            _stFreq = dr.GetString("ST_FREQ").Trim
            _altItemCode = dr.GetString("ALT_ITEM_CODE").Trim
            _analI0 = dr.GetString("ANAL_I0").Trim
            _analI1 = dr.GetString("ANAL_I1").Trim
            _analI2 = dr.GetString("ANAL_I2").Trim
            _analI3 = dr.GetString("ANAL_I3").Trim
            _analI4 = dr.GetString("ANAL_I4").Trim
            _analI5 = dr.GetString("ANAL_I5").Trim
            _analI6 = dr.GetString("ANAL_I6").Trim
            _analI7 = dr.GetString("ANAL_I7").Trim
            _analI8 = dr.GetString("ANAL_I8").Trim
            _analI9 = dr.GetString("ANAL_I9").Trim
            _commCode = dr.GetString("COMM_CODE").Trim
            _assemblyLevel = dr.GetString("ASSEMBLY_LEVEL").Trim
            _processComp = dr.GetString("PROCESS_COMP").Trim
            _sopExtDesc = dr.GetString("SOP_EXT_DESC").Trim
            _popExtDesc = dr.GetString("POP_EXT_DESC").Trim
            _gliAccount1 = dr.GetString("GLI_ACCOUNT_1").Trim
            _gliAccount2 = dr.GetString("GLI_ACCOUNT_2").Trim
            _gliAccount3 = dr.GetString("GLI_ACCOUNT_3").Trim
            _gliAccount4 = dr.GetString("GLI_ACCOUNT_4").Trim
            _gliAccount5 = dr.GetString("GLI_ACCOUNT_5").Trim
            _gliAccount6 = dr.GetString("GLI_ACCOUNT_6").Trim
            _gliAccount7 = dr.GetString("GLI_ACCOUNT_7").Trim
            _gliAccount8 = dr.GetString("GLI_ACCOUNT_8").Trim
            _updPurchPrice = dr.GetString("UPD_PURCH_PRICE").Trim
            _defPurchPrice.Float = dr.GetDecimal("DEF_PURCH_PRICE")
            _setPurchPrice = dr.GetString("SET_PURCH_PRICE").Trim
            _pickByXDate = dr.GetString("PICK_BY_X_DATE").Trim
            ' Loads the single code that the ItemQuantity and Is...Item properties read from.
            _itemQuantity = dr.GetString("ITEM_QUANTITY").Trim
        End If
    End Sub

    ''' <summary>
    ''' Insert resolves a pending code format first, then writes the row with the same stored
    ''' procedure that update uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ' DetermineAutoCode must run before ExecuteInsert because it rewrites _itemCode, which
            ' AddInsertParameters sends as @ITEM_CODE. It runs on the same open connection.
            If Not String.IsNullOrEmpty(_ItemCodeFormat) Then DetermineAutoCode(cn)
            ExecuteInsert(cn)
            UpdateChildren(cn)
        End Using

    End Sub

    Private Overloads Sub ExecuteInsert(ByVal cn As SqlConnection)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            ' Insert and update share velvatix_IR_InsertUpdate and AddInsertParameters. Which path
            ' runs depends only on whether CSLA sees the object as new.
            cm.CommandText = "velvatix_IR_InsertUpdate"

            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the next code from _ItemCodeFormat. For "AB{0000}", with the largest matching code
    ''' AB0041 in the table, it sets _itemCode to AB0042. With no match, it falls back to zeroStar
    ''' AB0000 and produces AB0001.
    ''' </summary>
    Private Sub DetermineAutoCode(cn As SqlConnection)

        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.Text

            If String.IsNullOrEmpty(_ItemCodeFormat) Then Exit Sub

            ' Normalizes the format so "{0000}" becomes the composite placeholder "{0:0000}", a
            ' zero-padded number. A format already written as "{0:0000}" has no "{00" and stays
            ' unchanged.
            _ItemCodeFormat = _ItemCodeFormat.Replace("{00", "{0:00")
            ' Everything before the last "{" (.+ is greedy), e.g. "AB".
            Dim Prefix = Text.RegularExpressions.Regex.Match(_ItemCodeFormat, ".+(?={)").Value
            ' Counts the digits after the colon, giving 4 for "{0:0000}".
            Dim sequenceLen = Text.RegularExpressions.Regex.Match(_ItemCodeFormat, "(?<=\:)[0-9]+").Value.Length
            ' Removes the braces and "0:", turning "AB{0:0000}" into "AB0000". It is used as the
            ' fallback when the query finds no code.
            Dim zeroStar As String = Text.RegularExpressions.Regex.Replace(_ItemCodeFormat, "{|}|0\:", String.Empty).Trim
            ' Prefix length plus sequence width, capped at 15: 2 + 4 = 6 for the example.
            Dim substrLength As Integer = Math.Min(Len(Prefix) + sequenceLen, 15)
            ' One LIKE digit class per sequence position, e.g. "[0-9][0-9][0-9][0-9]".
            Dim tail = "".PadRight(sequenceLen, "X"c).Replace("X", "[0-9]")

            ' Returns the largest ITEM_CODE in SSRFITM with the same SUN_DB, the same length as
            ' the current key, and a first substrLength characters matching the prefix followed by
            ' digits. Candidates have equal length and zero padding, so text MAX matches numeric
            ' order.
            cm.CommandText = "
SELECT MAX([ITEM_CODE]) FROM SSRFITM WHERE [SUN_DB] = @SUN_DB AND LEN([ITEM_CODE])=@ITEM_CODE_LEN AND SUBSTRING([ITEM_CODE],1,@SUBSTR_LEN) LIKE @PATTERN
                          "
            cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            ' The length comes from the key the object holds now, such as the one GetNextItemCode
            ' gave in NewIR.
            cm.Parameters.AddWithValue("@ITEM_CODE_LEN", _itemCode.Length)
            cm.Parameters.AddWithValue("@SUBSTR_LEN", substrLength)
            cm.Parameters.AddWithValue("@PATTERN", Prefix + tail)
            ' The scalar result goes through DNz with zeroStar as its fallback, e.g. "AB0000".
            Dim itemCode As String = DNz(cm.ExecuteScalar, zeroStar)
            ' At this point ItemCode=0238-"AZ"
            Dim s As String = Regex.Replace(itemCode, $"^{Prefix}", String.Empty)
            ' Takes the first sequenceLen digits left after the prefix and adds one: "AB0041"
            ' leaves "0041", which becomes 41, then 42.
            Dim seq As Decimal = Nz(Text.RegularExpressions.Regex.Match(s, "[0-9]{" & sequenceLen & "}").Value, 0).ToDecimal() + 1D
            ' String.Format("AB{0:0000}", 42) gives "AB0042". When the sequence outgrows the
            ' width, 10000 prints in full as "AB10000", one character longer than the pattern the
            ' query searched.
            _itemCode = String.Format(_ItemCodeFormat, seq)
        End Using

    End Sub

    Private Overloads Sub AddInsertParameters(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        cm.Parameters.AddWithValue("@UPDATED", New SmartDate(Today).DBValue)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn)
        cm.Parameters.AddWithValue("@UNIT_STOCK", _unitStock)
        cm.Parameters.AddWithValue("@UNIT_SALE", _unitSale)
        ' Base prices and costs are sent as their Float values, while the next prices and next
        ' dates are sent as DBValue.
        cm.Parameters.AddWithValue("@BASE_PRICE1", _basePrice1.Float)
        cm.Parameters.AddWithValue("@BASE_PRICE2", _basePrice2.Float)
        cm.Parameters.AddWithValue("@BASE_PRICE3", _basePrice3.Float)
        cm.Parameters.AddWithValue("@BASE_PRICE4", _basePrice4.Float)
        cm.Parameters.AddWithValue("@NEXT_PRICE1", _nextPrice1.DBValue)
        cm.Parameters.AddWithValue("@NEXT_PRICE2", _nextPrice2.DBValue)
        cm.Parameters.AddWithValue("@NEXT_PRICE3", _nextPrice3.DBValue)
        cm.Parameters.AddWithValue("@NEXT_PRICE4", _nextPrice4.DBValue)
        cm.Parameters.AddWithValue("@NEXT_DATE1", _nextDate1.DBValue)
        cm.Parameters.AddWithValue("@NEXT_DATE2", _nextDate2.DBValue)
        cm.Parameters.AddWithValue("@NEXT_DATE3", _nextDate3.DBValue)
        cm.Parameters.AddWithValue("@NEXT_DATE4", _nextDate4.DBValue)
        cm.Parameters.AddWithValue("@UNIT_WGHT", _unitWght)
        cm.Parameters.AddWithValue("@STD_COST", _stdCost.Float)
        cm.Parameters.AddWithValue("@LAT_COST", _latCost.Float)
        cm.Parameters.AddWithValue("@AVE_COST", _aveCost.Float)
        cm.Parameters.AddWithValue("@WHOLE_UNIT", _wholeUnit)
        cm.Parameters.AddWithValue("@WHOLE_UNIT_SALE", _wholeUnitSale)
        cm.Parameters.AddWithValue("@ALLOC_METH", _allocMeth)
        cm.Parameters.AddWithValue("@ITEM_PROC", _itemProc)
        cm.Parameters.AddWithValue("@SUPP_CNTRL", _suppCntrl)
        cm.Parameters.AddWithValue("@CUST_CNTRL", _custCntrl)
        cm.Parameters.AddWithValue("@COMMENTS", _comments)
        cm.Parameters.AddWithValue("@SALES_ACC", _salesAcc)
        cm.Parameters.AddWithValue("@PURCH_ACC", _purchAcc)
        cm.Parameters.AddWithValue("@ST_FREQ", _stFreq)
        cm.Parameters.AddWithValue("@ALT_ITEM_CODE", _altItemCode)
        cm.Parameters.AddWithValue("@ANAL_I0", _analI0)
        cm.Parameters.AddWithValue("@ANAL_I1", _analI1)
        cm.Parameters.AddWithValue("@ANAL_I2", _analI2)
        cm.Parameters.AddWithValue("@ANAL_I3", _analI3)
        cm.Parameters.AddWithValue("@ANAL_I4", _analI4)
        cm.Parameters.AddWithValue("@ANAL_I5", _analI5)
        cm.Parameters.AddWithValue("@ANAL_I6", _analI6)
        cm.Parameters.AddWithValue("@ANAL_I7", _analI7)
        cm.Parameters.AddWithValue("@ANAL_I8", _analI8)
        cm.Parameters.AddWithValue("@ANAL_I9", _analI9)
        cm.Parameters.AddWithValue("@COMM_CODE", _commCode)
        cm.Parameters.AddWithValue("@ASSEMBLY_LEVEL", _assemblyLevel)
        cm.Parameters.AddWithValue("@PROCESS_COMP", _processComp)
        cm.Parameters.AddWithValue("@SOP_EXT_DESC", _sopExtDesc)
        cm.Parameters.AddWithValue("@POP_EXT_DESC", _popExtDesc)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_1", _gliAccount1)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_2", _gliAccount2)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_3", _gliAccount3)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_4", _gliAccount4)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_5", _gliAccount5)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_6", _gliAccount6)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_7", _gliAccount7)
        cm.Parameters.AddWithValue("@GLI_ACCOUNT_8", _gliAccount8)
        cm.Parameters.AddWithValue("@UPD_PURCH_PRICE", _updPurchPrice)
        cm.Parameters.AddWithValue("@DEF_PURCH_PRICE", _defPurchPrice.Float)
        cm.Parameters.AddWithValue("@SET_PURCH_PRICE", _setPurchPrice)
        cm.Parameters.AddWithValue("@PICK_BY_X_DATE", _pickByXDate)
        ' The shared quantity code is written as the one text column behind the three Is...Item
        ' flags.
        cm.Parameters.AddWithValue("@ITEM_QUANTITY", _itemQuantity)

    End Sub

    ''' <summary>
    ''' The row is rewritten only when the object is dirty; UpdateChildren is called on every
    ''' update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            If MyBase.IsDirty Then
                ExecuteUpdate(cn)
            End If
            UpdateChildren(cn)
        End Using
    End Sub

    Private Overloads Sub ExecuteUpdate(ByVal cn As SqlConnection)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_IR_InsertUpdate"

            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub UpdateChildren(ByVal cn As SqlConnection)


    End Sub

    ''' <summary>
    ''' Deferred deletion reuses the criteria delete with the object's own key, so both paths run
    ''' the same stored procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()

        DataPortal_Delete(New Criteria(_itemCode))

    End Sub

    ''' <summary>
    ''' The IBInfoList check is made only in DeleteIR; this path runs velvatix_IR_Delete directly.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub

    Private Overloads Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)

        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_IR_Delete"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)

            cm.Parameters.AddWithValue("@ITEM_CODE", criteria.ItemCode)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Looks the code up in IRInfoList rather than the database, so the answer reflects whatever
    ''' that list currently holds.
    ''' </summary>
    Public Shared Function Exists(ByVal itemCode As String) As Boolean
        Dim irInfo As IRInfo = Nothing
        Return IRInfoList.ContainsCode(itemCode, irInfo)
    End Function

#End Region

#Region " More Info (Lanletec) "

    ''' <summary>
    ''' IGenPartObject entry point; it returns the typed CloneIR result as Object.
    ''' </summary>
    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneIR(newId)
    End Function

    ''' <summary>
    ''' IGenPartObject entry point that forwards to GetBO, and so to GetIR, including the
    ''' long-description load.
    ''' </summary>
    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands followed by "|" and "IQ". Dim comms(n + 1) declares
    ''' n + 2 slots, so five standard commands give seven entries, with "|" at index 5 and "IQ" at
    ''' index 6.
    ''' </summary>
    Public Function myCommands() As String()
        Dim standCommNum As Integer = Action.StandardReferenceCommands.Length
        Dim comms(standCommNum + 1) As String
        For i As Integer = 0 To standCommNum - 1
            comms(i) = Action.StandardReferenceCommands()(i)
        Next
        comms(standCommNum) = "|"
        comms(standCommNum + 1) = "IQ"
        Return comms
    End Function

    ''' <summary>
    ''' The runtime type's full name, so a derived type would report its own name here.
    ''' </summary>
    Public Function myFullName() As String
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String
        Return "IR"
    End Function

    ''' <summary>
    ''' Returns the list from IRInfoList.GetIRInfoList, typed as IList for generic callers.
    ''' </summary>
    Public Function myQueryList() As IList
        Return IRInfoList.GetIRInfoList
    End Function

#End Region

#Region "IDocLink Members"

    ''' <summary>
    ''' The reference is the trans type, "#" and the item code. With trans type T and key AB0042 it
    ''' reads "T#AB0042".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType, Me._itemCode)
    End Function

    ''' <summary>
    ''' Leaf is applied to the full name of IR itself, so the result depends on the type and not on
    ''' the instance.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(IR).ToString().Leaf()
    End Function

#End Region

End Class
End Namespace
