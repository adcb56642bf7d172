' Business object for one record keyed by an item template code, whose many fields are kept as
' attributes of one XML element in the shared velvatix_RFMSC table. Rows are found by a database
' code, the table code "IRT" and the key. The shared factories go through the CSLA data portal to
' the private Criteria-based DataPortal_Create, DataPortal_Fetch and DataPortal_Delete routines,
' and Save routes to DataPortal_Insert or DataPortal_Update, which both write through the same
' insert-or-update call. Each string or price setter checks write permission, turns Nothing into a
' default and reports a change only when the value differs, so dirty tracking and the rules built
' in AddBusinessRules stay in step. The cached IRTInfoList is reset on Save and, on the server,
' after each data portal call, so lists built from it reread the table.
Option Explicit On 

Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports Csla.Serialization
Imports System.Security
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace PB
<Serializable()> _
Partial Public Class IRT
    Inherits BusinessBase(Of IRT)
    Implements IGenPartObject, IComparable

#Region " Business Methods "

#Region " Common "

    ''' <summary>
    ''' Database code that, together with blm and the key, selects the row in every query here and
    ''' is the first argument of the insert-or-update call.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' Table code stored in VELVATIX_TB, and the resource name used in error messages. Fetch and
    ''' Delete spell the same code as the literal "IRT", so the two must stay equal or rows written
    ''' by Insert stop being found.
    ''' </summary>
    Public Const blm As String = "IRT"

    ''' <summary>
    ''' Primary key of the record. It has no setter: only DataPortal_Create, DataPortal_Fetch and
    ''' CloneIRT assign it, so giving a saved record a new key means cloning it.
    ''' </summary>
    Private _itemTemplate As String
    ''' <summary>
    ''' Marks the property as the primary key, and not an identity column, for data-bound designers
    ''' that read DataObjectField.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ItemTemplate() As String
        Get
            Return _itemTemplate
        End Get
    End Property
#End Region

#End Region 'Business Methods

#Region " simple Datas"

#Region "Public properties"
    Private _itemTemplateName As String

    ''' <summary>
    ''' Plain text field saved as the _itemTemplateName attribute; like the other string properties
    ''' it is written trimmed by DataPortal_Insert.
    ''' </summary>
    Public Property ItemTemplateName() As String
        Get
            Return _itemTemplateName
        End Get
        Set(ByVal value As String)
            ' The True argument makes CSLA throw when the current user may not write this
            ' property, instead of returning False, so the value is never changed without
            ' permission.
            CanWriteProperty("ItemTemplateName", True)
            ' Nothing is turned into an empty string, so a null is never stored through this
            ' setter.
            If value Is Nothing Then value = String.Empty
            ' Only a real change is stored and reported; assigning the same text leaves IsDirty as
            ' it was and does not rerun the rules.
            If Not _itemTemplateName.Equals(value) Then
                _itemTemplateName = value
                ' Marks the object dirty, reruns the validation rules for this property and raises
                ' PropertyChanged for bound controls; the setters below follow the same pattern.
                PropertyHasChanged("ItemTemplateName")
            End If
        End Set
    End Property

    Private _itemCodeFormat As String
    Public Property ItemCodeFormat() As String
        Get
            Return _itemCodeFormat
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCodeFormat", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCodeFormat.Equals(value) Then
                _itemCodeFormat = value
                PropertyHasChanged("ItemCodeFormat")
            End If
        End Set
    End Property

    Private _lookup As String
    ''' <summary>
    ''' Besides its XML attribute, this value is passed as its own argument to the insert-or-update
    ''' call, and Fetch reads its column before the XML attribute overwrites it.
    ''' </summary>
    Public Property Lookup() As String
        Get
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    Private _updated As String
    ''' <summary>
    ''' Fetch fills this from the UPDATED column and then from the _updated attribute; Insert writes
    ''' only the attribute, while the insert-or-update call is given today's date separately.
    ''' </summary>
    Public Property Updated() As String
        Get
            Return _updated
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Equals(value) Then
                _updated = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Private _descriptn As String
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

    Private _unitStock As String
    Public Property UnitStock() As String
        Get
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

    Private _unitSale As String
    Public Property UnitSale() As String
        Get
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
    ''' Numeric fields are held in a SmartFloat and exposed as text: the getter returns its Text,
    ''' the setter assigns Text, and Insert stores its DBValue instead of the typed text.
    ''' </summary>
    Private _basePrice1 As SmartFloat
    Public Property BasePrice1() As String
        Get
            Return _basePrice1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice1", True)
            ' A null price becomes the text of zero, so clearing the field stores 0 rather than an
            ' empty value.
            If value Is Nothing Then value = CStr(0)
            If Not _basePrice1.Equals(value) Then
                _basePrice1.Text = value
                PropertyHasChanged("BasePrice1")
            End If
        End Set
    End Property

    Private _basePrice2 As SmartFloat
    Public Property BasePrice2() As String
        Get
            Return _basePrice2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice2", True)
            If value Is Nothing Then value = CStr(0)
            If Not _basePrice2.Equals(value) Then
                _basePrice2.Text = value
                PropertyHasChanged("BasePrice2")
            End If
        End Set
    End Property

    Private _basePrice3 As SmartFloat
    Public Property BasePrice3() As String
        Get
            Return _basePrice3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice3", True)
            If value Is Nothing Then value = CStr(0)
            If Not _basePrice3.Equals(value) Then
                _basePrice3.Text = value
                PropertyHasChanged("BasePrice3")
            End If
        End Set
    End Property

    Private _basePrice4 As SmartFloat
    Public Property BasePrice4() As String
        Get
            Return _basePrice4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePrice4", True)
            If value Is Nothing Then value = CStr(0)
            If Not _basePrice4.Equals(value) Then
                _basePrice4.Text = value
                PropertyHasChanged("BasePrice4")
            End If
        End Set
    End Property

    Private _unitWght As SmartFloat
    Public Property UnitWght() As String
        Get
            Return _unitWght.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnitWght", True)
            If value Is Nothing Then value = CStr(0)
            If Not _unitWght.Equals(value) Then
                _unitWght.Text = value
                PropertyHasChanged("UnitWght")
            End If
        End Set
    End Property

    Private _stdCost As SmartFloat
    Public Property StdCost() As String
        Get
            Return _stdCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StdCost", True)
            ' Unlike the prices and the weight above, a null cost becomes an empty string, not
            ' "0"; LatCost, AveCost and DefPurchPrice do the same.
            If value Is Nothing Then value = String.Empty
            If Not _stdCost.Equals(value) Then
                _stdCost.Text = value
                PropertyHasChanged("StdCost")
            End If
        End Set
    End Property

    Private _latCost As SmartFloat
    Public Property LatCost() As String
        Get
            Return _latCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LatCost", True)
            If value Is Nothing Then value = String.Empty
            If Not _latCost.Equals(value) Then
                _latCost.Text = value
                PropertyHasChanged("LatCost")
            End If
        End Set
    End Property

    Private _aveCost As SmartFloat
    Public Property AveCost() As String
        Get
            Return _aveCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AveCost", True)
            If value Is Nothing Then value = String.Empty
            If Not _aveCost.Equals(value) Then
                _aveCost.Text = value
                PropertyHasChanged("AveCost")
            End If
        End Set
    End Property

    Private _wholeUnit As String
    Public Property WholeUnit() As String
        Get
            Return _wholeUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WholeUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _wholeUnit.Equals(value) Then
                _wholeUnit = value
                PropertyHasChanged("WholeUnit")
            End If
        End Set
    End Property

    Private _wholeUnitSale As String
    Public Property WholeUnitSale() As String
        Get
            Return _wholeUnitSale
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WholeUnitSale", True)
            If value Is Nothing Then value = String.Empty
            If Not _wholeUnitSale.Equals(value) Then
                _wholeUnitSale = value
                PropertyHasChanged("WholeUnitSale")
            End If
        End Set
    End Property

    Private _allocMeth As String
    Public Property AllocMeth() As String
        Get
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

    Private _itemProc As String
    Public Property ItemProc() As String
        Get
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

    Private _suppCntrl As String
    Public Property SuppCntrl() As String
        Get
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

    Private _custCntrl As String
    Public Property CustCntrl() As String
        Get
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

    Private _comments As String
    Public Property Comments() As String
        Get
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

    Private _salesAcc As String
    Public Property SalesAcc() As String
        Get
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

    Private _purchAcc As String
    Public Property PurchAcc() As String
        Get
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

    Private _stFreq As String
    Public Property StFreq() As String
        Get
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

    Private _altItemCode As String
    Public Property AltItemCode() As String
        Get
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

    Private _analI0 As String
    Public Property AnalI0() As String
        Get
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

    Private _analI1 As String
    Public Property AnalI1() As String
        Get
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

    Private _analI2 As String
    Public Property AnalI2() As String
        Get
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

    Private _analI3 As String
    Public Property AnalI3() As String
        Get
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

    Private _analI4 As String
    Public Property AnalI4() As String
        Get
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

    Private _analI5 As String
    Public Property AnalI5() As String
        Get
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

    Private _analI6 As String
    Public Property AnalI6() As String
        Get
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

    Private _analI7 As String
    Public Property AnalI7() As String
        Get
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

    Private _analI8 As String
    Public Property AnalI8() As String
        Get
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

    Private _analI9 As String
    Public Property AnalI9() As String
        Get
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

    Private _commCode As String
    Public Property CommCode() As String
        Get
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

    Private _assemblyLevel As String
    Public Property AssemblyLevel() As String
        Get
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

    Private _processComp As String
    Public Property ProcessComp() As String
        Get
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

    Private _sopExtDesc As String
    Public Property SopExtDesc() As String
        Get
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

    Private _popExtDesc As String
    Public Property PopExtDesc() As String
        Get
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

    Private _gliAccount1 As String
    Public Property GliAccount1() As String
        Get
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

    Private _gliAccount2 As String
    Public Property GliAccount2() As String
        Get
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

    Private _gliAccount3 As String
    Public Property GliAccount3() As String
        Get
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

    Private _gliAccount4 As String
    Public Property GliAccount4() As String
        Get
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

    Private _gliAccount5 As String
    Public Property GliAccount5() As String
        Get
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

    Private _gliAccount6 As String
    Public Property GliAccount6() As String
        Get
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

    Private _gliAccount7 As String
    Public Property GliAccount7() As String
        Get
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

    Private _gliAccount8 As String
    Public Property GliAccount8() As String
        Get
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

    Private _updPurchPrice As String
    Public Property UpdPurchPrice() As String
        Get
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

    Private _defPurchPrice As SmartFloat
    Public Property DefPurchPrice() As String
        Get
            Return _defPurchPrice.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DefPurchPrice", True)
            If value Is Nothing Then value = String.Empty
            If Not _defPurchPrice.Equals(value) Then
                _defPurchPrice.Text = value
                PropertyHasChanged("DefPurchPrice")
            End If
        End Set
    End Property

    Private _setPurchPrice As String
    Public Property SetPurchPrice() As String
        Get
            Return _setPurchPrice
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SetPurchPrice", True)
            If value Is Nothing Then value = String.Empty
            If Not _setPurchPrice.Equals(value) Then
                _setPurchPrice = value
                PropertyHasChanged("SetPurchPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One code shared by the three flags below: "N", "D", "B" or empty. Because they share this
    ''' field, at most one of the flags can be True at a time. It is read from and written to the
    ''' _itemQuantity attribute.
    ''' </summary>
    Private _itemQuantity As String
    Public Property IsNonStockItem() As Boolean
        Get
            ' The comparison ignores case, so a stored "n" also reads as True.
            Return _itemQuantity.Equals("N", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' Setting the flag to the value it already has returns at once, so nothing is marked
            ' dirty and no event is raised.
            If value = Me.IsNonStockItem Then Return
            If value Then
                _itemQuantity = "N"
            Else
                ' Clearing the flag empties the code; since only this flag could have been True,
                ' no other flag is lost.
                _itemQuantity = String.Empty
            End If
            ' All three flags are reported because one assignment can change each of them.
            ' Example: with the code "D", setting IsNonStockItem True stores "N", so
            ' IsDropShipItem turns False and both need refreshing.
            PropertyHasChanged("IsBackOrderItem")
            PropertyHasChanged("IsDropShipItem")
            PropertyHasChanged("IsNonStockItem")
        End Set
    End Property

    Public Property IsDropShipItem() As Boolean
        Get
            Return _itemQuantity.Equals("D", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' Example: with the code "N", setting this flag False finds it already False and
            ' returns, so the non-stock code is kept rather than cleared.
            If value = Me.IsDropShipItem Then Return
            If value Then
                _itemQuantity = "D"
            Else
                _itemQuantity = String.Empty
            End If
            PropertyHasChanged("IsBackOrderItem")
            PropertyHasChanged("IsDropShipItem")
            PropertyHasChanged("IsNonStockItem")
        End Set
    End Property

    Public Property IsBackOrderItem() As Boolean
        Get
            Return _itemQuantity.Equals("B", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If value = Me.IsBackOrderItem Then Return
            If value Then
                ' Setting this flag replaces whatever code was stored, so a drop-ship or non-stock
                ' item stops being one.
                _itemQuantity = "B"
            Else
                _itemQuantity = String.Empty
            End If
            PropertyHasChanged("IsBackOrderItem")
            PropertyHasChanged("IsDropShipItem")
            PropertyHasChanged("IsNonStockItem")
        End Set
    End Property

#End Region 'Public properties

#Region " ID & ToString "

    ''' <summary>Get Item ID Value</summary>
    Protected Overrides Function GetIdValue() As Object
        ' The base class takes this key as the object's identity value.
        Return _itemTemplate
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Any object is accepted and reduced to its ToString text; a Nothing argument raises a
        ' NullReferenceException here.
        Dim objID As String = IDObject.ToString()
        Dim ID As String = objID.Trim
        ' Both sides are trimmed and compared with Visual Basic's string operators. Example: the
        ' key "ABC " against "ABD" becomes "ABC" < "ABD", giving -1; "ABC" against " ABC" gives 0.
        If _itemTemplate.Trim < ID Then
            Return -1
        ElseIf _itemTemplate.Trim > ID Then
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Called first by AddBusinessRules, before the rules taken from the field schema.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Rules are generated from the field list in ClassSchema, so marking a field Required,
        ' giving it a pattern or mapping it in CATMAPInfoList changes validation without editing
        ' this class.
        For Each _currentField As ClassField In ClassSchema(Of IRT)._fieldList
            If _currentField.Required Then
                ' Priority 0: the field must hold text.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _currentField.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(_currentField.RegexPattern) Then
                ' Priority 1: the field must match the schema's regular expression; the higher
                ' number orders it after the required check.
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(_currentField.FieldName, _currentField.RegexPattern), 1)
            End If

            ' A field whose name is a code in CATMAPInfoList is tied to a lookup, so at priority 2
            ' its value is checked against the live codes of LKUInfoList.
            If CATMAPInfoList.ContainsCode(_currentField.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _currentField.FieldName, 2)
            End If
        Next

        ' The base implementation runs last, after the generated rules are in place.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#End Region 'Common Properties & Methods

#Region "Factory Methods"

    ''' <summary>
    ''' Plain constructor call: no data portal, no key and no rule check, unlike NewIRT.
    ''' </summary>
    Public Shared Function BlankIRT() As IRT
        Return New IRT()
    End Function

    Public Shared Function NewIRT(ByVal pItemTemplate As String) As IRT
        ' KeyDuplicated asks the database, not the cache, whether a row with this key exists; if
        ' one does, creation fails with a SecurityException carrying the NOACCESS text formatted
        ' with the resource name for blm.
        If KeyDuplicated(pItemTemplate) Then
            Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(IRT.blm)))
        Else
            ' DataPortal.Create runs DataPortal_Create, which is marked RunLocal, so the object is
            ' built on the caller's side with the key already set.
            Return DataPortal.Create(Of IRT)(New Criteria(pItemTemplate))
        End If
    End Function

    Public Shared Function NewBO(ByVal ID As String) As IRT
        ' NewBO and GetBO trim the ID before calling NewIRT and GetIRT, which use the key as
        ' given; a Nothing ID throws on Trim.
        Dim ItemTemplate As String = ID.Trim
        Return NewIRT(ItemTemplate)
    End Function

    Public Shared Function GetIRT(ByVal pItemTemplate As String) As IRT
        ' An object is returned even when no row matches; its fields then keep their unset values,
        ' since DataPortal_Fetch only fills them from a row.
        Return DataPortal.Fetch(Of IRT)(New Criteria(pItemTemplate))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As IRT
        Dim ItemTemplate As String = ID.Trim
        Return GetIRT(ItemTemplate)
    End Function

    Public Shared Sub DeleteIRT(ByVal pItemTemplate As String)
        ' Deletes by key without loading the object; DataPortal_Delete removes every matching row.
        DataPortal.Delete(New Criteria(pItemTemplate))
    End Sub

    Public Overloads Overrides Function Save() As IRT
        ' Saving an unchanged object is treated as an error: a ValidationException with the
        ' NOTDIRTY text is raised instead of doing nothing.
        If Not IsDirty() Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is False while the object is not valid, so the caller gets the INVALID message
        ' naming this record type rather than a failed database call.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(IRT.blm)))
        End If
        ' ApplyEdit commits any open BeginEdit level so the saved copy holds the edited values.
        Me.ApplyEdit()
        ' The cache is reset before saving; DataPortal_OnDataPortalInvokeComplete does the same on
        ' the server side.
        IRTInfoList.InvalidateCache()
        ' MyBase.Save sends the object through the data portal to DataPortal_Insert,
        ' DataPortal_Update or DataPortal_DeleteSelf according to IsNew and IsDeleted, and returns
        ' the object that comes back.
        Return MyBase.Save
    End Function

    Public Function CloneIRT(ByVal ID As String) As IRT
        ' Clone gives a full copy with every field value; only the key and the object state are
        ' changed afterwards.
        Dim aClone As IRT = Clone()
        Dim ItemTemplate As String = ID.Trim
        With aClone
            ' The private field is set directly because ItemTemplate has no setter; the ID is
            ' trimmed first.
            ._itemTemplate = ItemTemplate
            ' MarkNew makes the next Save take the insert path and marks the clone dirty, so it
            ' can be saved even though no property was edited.
            .MarkNew()
            .ApplyEdit()
        End With
        Return aClone
    End Function

#End Region 'Factory Methods

#Region "CRUD (Create Read Update Delete)"

#Region "Data by Primary key(s)"

    ''' <summary>
    ''' Carries the key to the server-side routines; it is serializable because the data portal may
    ''' pass it across a process boundary.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _itemTemplate As String = String.Empty

        Public Sub New(ByVal pItemTemplate As String)
            _itemTemplate = pItemTemplate
        End Sub
    End Class

    ''' <summary>
    ''' Command run through the data portal to count rows with a given key; KeyDuplicated uses it.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Public _DTB As String = String.Empty
        Public _itemTemplate As String = String.Empty

        Public Sub New(ByVal pItemTemplate As String)
            ' The current business entity code is read when the command is built, on the caller's
            ' side, and travels with the command to DataPortal_Execute.
            _DTB = velvatixContext.CurrentBECode
            _itemTemplate = pItemTemplate
        End Sub

        ''' <summary>
        ''' Set only by DataPortal_Execute and read through Exists after the command returns.
        ''' </summary>
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

#Region "Server-side code"

        ''' <summary>
        ''' Opens the data context through ContextManager; the Using block disposes it when the
        ''' count is done.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            ' open a connection to the database
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                'Create query
                Dim qr = From _row As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                 Where _row.VELVATIX_DB = _DTB _
                 AndAlso _row.VELVATIX_TB = IRT.blm _
                AndAlso _row.KEY_FIELDS = _itemTemplate

                ' True when at least one row has the same database code, table code and key; the
                ' key is not trimmed here, so " ABC" and "ABC" are different keys.
                mExists = qr.Count > 0
            End Using
        End Sub

#End Region 'Server-side code
    End Class

#End Region 'Data by Primary key(s)

#Region " Data Instantiation "

#Region "Server-side code"

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' RunLocal keeps creation on the calling side with no server trip; the key from Criteria
        ' is the only field filled.
        _itemTemplate = criteria._itemTemplate
        ' Rules are checked at once so a new object reports its broken rules, such as empty
        ' required fields, before the user edits it.
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Queries by this object's database code, the literal table code and the key as given in
        ' Criteria.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            'Create query
            Dim qr = From _IRT As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
            Where _IRT.VELVATIX_DB = _DTB _
            AndAlso _IRT.VELVATIX_TB = "IRT" _
            AndAlso _IRT.KEY_FIELDS = criteria._itemTemplate

            ' Only the first matching row is used, because the loop ends with Exit For after it;
            ' if no row matches, nothing is assigned.
            For Each _row As velvatix_RFMSC In qr
                ' PSM_DATA holds the XML text with one attribute per field, as written by
                ' DataPortal_Insert.
                Dim GTB As String = _row.PSM_DATA.TrimEnd
                ' The key is kept trimmed, so a key passed with padding still yields the stored
                ' form.
                _itemTemplate = _row.KEY_FIELDS.Trim
                ' Lookup and updated are first taken from their own columns; the XML attributes
                ' below overwrite them when parsing succeeds and leave them if it fails.
                _lookup = _row.LOOKUP.TrimEnd
                _updated = _row.UPDATED.TrimEnd
                Try
                    ' XElement.Parse throws on text that is not well-formed XML; the Catch below
                    ' then leaves every field that comes only from the XML unset.
                    Dim dataEl As XElement = XElement.Parse(GTB)
                    ' A missing attribute gives Nothing through the @ axis, so each value goes
                    ' through Nz with an empty default before Trim. Each attribute name must match
                    ' the one written in DataPortal_Insert.
                    _itemTemplateName = Nz(dataEl.@_itemTemplateName, String.Empty).Trim()
                    _itemCodeFormat = Nz(dataEl.@_itemCodeFormat, String.Empty).Trim()
                    _lookup = Nz(dataEl.@_lookup, String.Empty).Trim()
                    _updated = Nz(dataEl.@_updated, String.Empty).Trim()
                    _descriptn = Nz(dataEl.@_descriptn, String.Empty).Trim()
                    _unitStock = Nz(dataEl.@_unitStock, String.Empty).Trim()
                    _unitSale = Nz(dataEl.@_unitSale, String.Empty).Trim()
                    ' -------------------------------------------------
                    _basePrice1.Text = Nz(dataEl.@_basePrice1, String.Empty).Trim()
                    ' SmartFloat fields take the attribute text through Text, the same route the
                    ' property setters use.
                    _basePrice2.Text = Nz(dataEl.@_basePrice2, String.Empty).Trim()
                    _basePrice3.Text = Nz(dataEl.@_basePrice3, String.Empty).Trim()
                    _basePrice4.Text = Nz(dataEl.@_basePrice4, String.Empty).Trim()
                    _unitWght.Text = Nz(dataEl.@_unitWght, String.Empty).Trim()
                    _stdCost.Text = Nz(dataEl.@_stdCost, String.Empty).Trim()
                    _latCost.Text = Nz(dataEl.@_latCost, String.Empty).Trim()
                    _aveCost.Text = Nz(dataEl.@_aveCost, String.Empty).Trim()
                    ' -------------------------------------------------
                    _wholeUnit = Nz(dataEl.@_wholeUnit, String.Empty).Trim()
                    _wholeUnitSale = Nz(dataEl.@_wholeUnitSale, String.Empty).Trim()
                    _allocMeth = Nz(dataEl.@_allocMeth, String.Empty).Trim()
                    _itemProc = Nz(dataEl.@_itemProc, String.Empty).Trim()
                    _suppCntrl = Nz(dataEl.@_suppCntrl, String.Empty).Trim()
                    _custCntrl = Nz(dataEl.@_custCntrl, String.Empty).Trim()
                    _comments = Nz(dataEl.@_comments, String.Empty).Trim()
                    ' -------------------------------------------------
                    _salesAcc = Nz(dataEl.@_salesAcc, String.Empty).Trim()
                    _purchAcc = Nz(dataEl.@_purchAcc, String.Empty).Trim()
                    _stFreq = Nz(dataEl.@_stFreq, String.Empty).Trim()
                    _altItemCode = Nz(dataEl.@_altItemCode, String.Empty).Trim()
                    _analI0 = Nz(dataEl.@_analI0, String.Empty).Trim()
                    _analI1 = Nz(dataEl.@_analI1, String.Empty).Trim()
                    _analI2 = Nz(dataEl.@_analI2, String.Empty).Trim()
                    _analI3 = Nz(dataEl.@_analI3, String.Empty).Trim()
                    _analI4 = Nz(dataEl.@_analI4, String.Empty).Trim()
                    _analI5 = Nz(dataEl.@_analI5, String.Empty).Trim()
                    _analI6 = Nz(dataEl.@_analI6, String.Empty).Trim()
                    _analI7 = Nz(dataEl.@_analI7, String.Empty).Trim()
                    _analI8 = Nz(dataEl.@_analI8, String.Empty).Trim()
                    _analI9 = Nz(dataEl.@_analI9, String.Empty).Trim()
                    _commCode = Nz(dataEl.@_commCode, String.Empty).Trim()
                    _assemblyLevel = Nz(dataEl.@_assemblyLevel, String.Empty).Trim()
                    _processComp = Nz(dataEl.@_processComp, String.Empty).Trim()
                    _sopExtDesc = Nz(dataEl.@_sopExtDesc, String.Empty).Trim()
                    _popExtDesc = Nz(dataEl.@_popExtDesc, String.Empty).Trim()
                    ' -------------------------------------------------
                    _gliAccount1 = Nz(dataEl.@_gliAccount1, String.Empty).Trim()
                    _gliAccount2 = Nz(dataEl.@_gliAccount2, String.Empty).Trim()
                    _gliAccount3 = Nz(dataEl.@_gliAccount3, String.Empty).Trim()
                    _gliAccount4 = Nz(dataEl.@_gliAccount4, String.Empty).Trim()
                    _gliAccount5 = Nz(dataEl.@_gliAccount5, String.Empty).Trim()
                    _gliAccount6 = Nz(dataEl.@_gliAccount6, String.Empty).Trim()
                    _gliAccount7 = Nz(dataEl.@_gliAccount7, String.Empty).Trim()
                    _gliAccount8 = Nz(dataEl.@_gliAccount8, String.Empty).Trim()
                    ' -------------------------------------------------
                    _updPurchPrice = Nz(dataEl.@_updPurchPrice, String.Empty).Trim()
                    ' -------------------------------------------------
                    _defPurchPrice.Text = Nz(dataEl.@_defPurchPrice, String.Empty).Trim()
                    _setPurchPrice = Nz(dataEl.@_setPurchPrice, String.Empty).Trim()
                    ' The one-letter code behind IsNonStockItem, IsDropShipItem and
                    ' IsBackOrderItem.
                    _itemQuantity = Nz(dataEl.@_itemQuantity, String.Empty).Trim()

                Catch ex As Exception
                    ' A parse failure is logged and not rethrown, so the fetch still returns an
                    ' object whose key, lookup and updated values come from the columns.
                    TextLogger.Log("Parsing IT record has error")
                    TextLogger.Log(ex)
                End Try
                Exit For
            Next _row
        End Using
    End Sub

    ''' <summary>
    ''' Builds one XML element named dt with an attribute per field and hands it, with the key and
    ''' lookup, to an insert-or-update procedure, so the same code serves new and existing rows.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The key is trimmed, so a key " ABC" created through NewIRT is written as "ABC" and
            ' matches the trimmed value Fetch gives back.
            Dim KFL As String = _itemTemplate.Trim
            Dim GTB As String
            ' String fields are written trimmed and SmartFloat fields through DBValue. Every
            ' attribute name here must match the name read back in DataPortal_Fetch, or that value
            ' is lost on the next load.
            Dim dataEl As XElement = <dt
                                         _itemTemplateName=<%= _itemTemplateName.Trim %>
                                         _itemCodeFormat=<%= _itemCodeFormat.Trim %>
                                         _lookup=<%= _lookup.Trim %>
                                         _updated=<%= _updated.Trim %>
                                         _descriptn=<%= _descriptn.Trim %>
                                         _unitStock=<%= _unitStock.Trim %>
                                         _unitSale=<%= _unitSale.Trim %>
                                         _basePrice1=<%= _basePrice1.DBValue %>
                                         _basePrice2=<%= _basePrice2.DBValue %>
                                         _basePrice3=<%= _basePrice3.DBValue %>
                                         _basePrice4=<%= _basePrice4.DBValue %>
                                         _unitWght=<%= _unitWght.DBValue %>
                                         _stdCost=<%= _stdCost.DBValue %>
                                         _latCost=<%= _latCost.DBValue %>
                                         _aveCost=<%= _aveCost.DBValue %>
                                         _wholeUnit=<%= _wholeUnit.Trim %>
                                         _wholeUnitSale=<%= _wholeUnitSale.Trim %>
                                         _allocMeth=<%= _allocMeth.Trim %>
                                         _itemProc=<%= _itemProc.Trim %>
                                         _suppCntrl=<%= _suppCntrl.Trim %>
                                         _custCntrl=<%= _custCntrl.Trim %>
                                         _comments=<%= _comments.Trim %>
                                         _salesAcc=<%= _salesAcc.Trim %>
                                         _purchAcc=<%= _purchAcc.Trim %>
                                         _stFreq=<%= _stFreq.Trim %>
                                         _altItemCode=<%= _altItemCode.Trim %>
                                         _analI0=<%= _analI0.Trim %>
                                         _analI1=<%= _analI1.Trim %>
                                         _analI2=<%= _analI2.Trim %>
                                         _analI3=<%= _analI3.Trim %>
                                         _analI4=<%= _analI4.Trim %>
                                         _analI5=<%= _analI5.Trim %>
                                         _analI6=<%= _analI6.Trim %>
                                         _analI7=<%= _analI7.Trim %>
                                         _analI8=<%= _analI8.Trim %>
                                         _analI9=<%= _analI9.Trim %>
                                         _commCode=<%= _commCode.Trim %>
                                         _assemblyLevel=<%= _assemblyLevel.Trim %>
                                         _processComp=<%= _processComp.Trim %>
                                         _sopExtDesc=<%= _sopExtDesc.Trim %>
                                         _popExtDesc=<%= _popExtDesc.Trim %>
                                         _gliAccount1=<%= _gliAccount1.Trim %>
                                         _gliAccount2=<%= _gliAccount2.Trim %>
                                         _gliAccount3=<%= _gliAccount3.Trim %>
                                         _gliAccount4=<%= _gliAccount4.Trim %>
                                         _gliAccount5=<%= _gliAccount5.Trim %>
                                         _gliAccount6=<%= _gliAccount6.Trim %>
                                         _gliAccount7=<%= _gliAccount7.Trim %>
                                         _gliAccount8=<%= _gliAccount8.Trim %>
                                         _updPurchPrice=<%= _updPurchPrice.Trim %>
                                         _defPurchPrice=<%= _defPurchPrice.DBValue %>
                                         _setPurchPrice=<%= _setPurchPrice.Trim %>
                                         _itemQuantity=<%= _itemQuantity.Trim %>/>
            ' -------------------------------------------------
            GTB = dataEl.ToString
            ' Arguments in order: database code, table code, trimmed key, lookup, today's date
            ' through ToSunDate, and the XML text.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, blm, KFL, _lookup, Today.ToSunDate, GTB)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update calls Insert because the stored procedure both inserts and updates by key.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deleting a loaded object reuses the criteria-based delete with this object's key.
        DataPortal_Delete(New Criteria(_itemTemplate))
    End Sub

    ''' <summary>
    ''' Removes rows matching the database code, the literal table code and the key as given,
    ''' without trimming it.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim qr = From _IRT As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
            Where _IRT.VELVATIX_DB = _DTB _
            AndAlso _IRT.VELVATIX_TB = "IRT" _
            AndAlso _IRT.KEY_FIELDS = criteria._itemTemplate
            ' DeleteAllOnSubmit queues every matching row and SubmitChanges sends the deletes;
            ' with no match nothing is removed and no error is raised.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(qr)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Runs after each data portal call; the check limits this reset to the server side, while
        ' Save resets the cache on the calling side.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            IRTInfoList.InvalidateCache()
        End If
    End Sub

#End Region 'Server-side code

#End Region 'Data Instantiation
#End Region

#Region "Shared methods"

    ''' <summary>
    ''' Answers from the cached IRTInfoList rather than the table; KeyDuplicated queries the
    ''' database directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pItemTemplate As String) As Boolean
        Dim aID As String = pItemTemplate
        Return IRTInfoList.ContainsCode(aID, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pItemTemplate As String) As Boolean
        ' The result is read from the command the data portal returns, since that may be a
        ' different instance from the one passed in.
        Dim _cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pItemTemplate))
        Return _cmd.Exists
    End Function
#End Region 'Shared methods

#Region "Interface to Geninfo"

    ''' <summary>
    ''' The members below expose the object through IGenPartObject so generic code can clone, load
    ''' and list it; CloneBO goes through CloneIRT.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneIRT(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        ' Goes through GetBO, so the ID is trimmed before the fetch.
        Return GetBO(id)
    End Function

    Public Function ImportBO() As Object

    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Returns the shared standard reference command set.
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' Full type name, including its namespace.
        Return GetType(IRT).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' The same full type name passed through the Leaf helper.
        Return GetType(IRT).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Returns the list that Exists checks and that Save and the server-side hook reset.
        Return IRTInfoList.GetIRTInfoList
    End Function

#End Region

End Class
End Namespace
