' Defines a CSLA editable business object for one page of an item's sub-assembly table. It is
' keyed by a parent item code plus a page number, and holds nine fixed slots (each a sub-item
' code, a location and a quantity) plus a sub-totals string. Callers get instances from the shared
' factories, which go through the CSLA DataPortal to run the Create, Fetch or Delete handlers
' against stored procedures, and persist them with Save, which also invalidates the ASTInfoList
' cache. Validation rules tie each slot's quantity to its item code and reject a sub-item that is
' the parent itself or whose assembly level number is not greater than the parent's. Identifiers
' of the form "itemCode:page" are split by one shared regular expression in NewBO, GetBO, Exists
' and CloneBO, and the business-entity code captured at construction is sent with the fetch,
' insert/update and delete procedures.
Imports Csla
Imports Csla.Data
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess       'QDS
Imports velvatix.BO.PB               'QDS
Imports Csla.Validation

Namespace PI
    ''' <summary>
    ''' Automated Sub-Assembly Table
    ''' </summary>
    <Serializable()> _
    Public Class AST
        Inherits BusinessBase(Of AST)
        Implements IGenPartObject

#Region " cResStrings"
        ''' <summary>
        ''' Resource keys, not display text: the validators pass them to SatResourceProxy.ResStr to
        ''' get the localized messages, and STR_AST is also returned as this object's short name
        ''' through IGenPartObject.
        ''' </summary>
        Private Const STR_INVALIDASTLEVEL As String = "INVALIDASTLEVEL"
        Private Const STR_QTYZERO As String = "QTYZERO"
        Private Const STR_QTYREQUIRED As String = "QTYREQUIRED"
        Private Const STR_AST As String = "AST"
#End Region

        ' We must maintain a vanilla systems ability to store BECode in the BO so that we can address the
        ' database in the case where we are searching data for all BE's (dangerous, but often required)
        Public _DTB As String = String.Empty

        ''' <summary>
        ''' Key fields. _itemCode and _page together form the identity string built by GetIdValue
        ''' and the stored-procedure key; they are set only by the data-portal handlers, FetchObject
        ''' and CloneAST, never by a public setter.
        ''' </summary>
        Private _itemCode As String = String.Empty
        ''' <summary>
        ''' Byte limits the page to 0 to 255; every path that narrows a Short or string page into
        ''' this field with CByte raises an overflow outside that range, except the Exists overload
        ''' that catches it.
        ''' </summary>
        Private _page As Byte = 0
        Private _itemCodeL1 As String = String.Empty
        Private _locationL1 As String = String.Empty
        ''' <summary>
        ''' Assigning Nothing to a Decimal gives 0, so every quantity starts at zero, which the
        ''' matching QuantityLn getter shows as an empty string.
        ''' </summary>
        Private _quantityL1 As Decimal = Nothing
        Private _itemCodeL2 As String = String.Empty
        Private _locationL2 As String = String.Empty
        Private _quantityL2 As Decimal = Nothing
        Private _itemCodeL3 As String = String.Empty
        Private _locationL3 As String = String.Empty
        Private _quantityL3 As Decimal = Nothing
        Private _itemCodeL4 As String = String.Empty
        Private _locationL4 As String = String.Empty
        Private _quantityL4 As Decimal = Nothing
        Private _itemCodeL5 As String = String.Empty
        Private _locationL5 As String = String.Empty
        Private _quantityL5 As Decimal = Nothing
        Private _itemCodeL6 As String = String.Empty
        Private _locationL6 As String = String.Empty
        Private _quantityL6 As Decimal = Nothing
        Private _itemCodeL7 As String = String.Empty
        Private _locationL7 As String = String.Empty
        Private _quantityL7 As Decimal = Nothing
        Private _itemCodeL8 As String = String.Empty
        Private _locationL8 As String = String.Empty
        Private _quantityL8 As Decimal = Nothing
        Private _itemCodeL9 As String = String.Empty
        Private _locationL9 As String = String.Empty
        Private _quantityL9 As Decimal = Nothing
        ''' <summary>
        ''' Free-form text loaded from and written to the SUB_TOTALS column; no rule in this class
        ''' checks it.
        ''' </summary>
        Private _subTotals As String = String.Empty

#Region " Barrel Overrides "

        ''' <summary>
        ''' CSLA uses this value as the object's identity, and its "itemCode:page" form is the same
        ''' shape that GetBO, NewBO, Exists and CloneBO split apart. Example: item "PUMP" on page 3
        ''' gives "PUMP:3".
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _itemCode, _page)
        End Function

#End Region

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Marked as a key column for data-bound designers, together with Page, matching the
        ''' two-part key used by the stored procedures.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ItemCode() As String
            Get
                ' With the second argument True, CanReadProperty throws instead of returning False
                ' when the current user may not read the property; every getter and setter in this
                ' class uses the same pattern.
                CanReadProperty("ItemCode", True)
                Return _itemCode
            End Get
        End Property

        ''' <summary>
        ''' Looks the parent item up in IRInfoList on every read, with no caching here;
        ''' SubItemsValidator reads its AssemblyLevel when comparing levels.
        ''' </summary>
        Public ReadOnly Property ItemCodeInfo() As IRInfo
            Get
                Return IRInfoList.GetIRinfo(_itemCode)
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Page() As Byte
            Get
                CanReadProperty("Page", True)
                Return _page
            End Get
        End Property

        ''' <summary>
        ''' Every ItemCodeLn and LocationLn property follows this shape: a null is stored as an
        ''' empty string so the field is never Nothing, and PropertyHasChanged is raised only on a
        ''' real change, which marks the object dirty and re-runs the rules for that property and
        ''' its dependants.
        ''' </summary>
        Public Property ItemCodeL1() As String
            Get
                CanReadProperty("ItemCodeL1", True)
                Return _itemCodeL1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL1", True)
                If value Is Nothing Then value = String.Empty
                ' String.Equals here is ordinal and case-sensitive, so "abc" replacing "ABC"
                ' counts as a change.
                If Not _itemCodeL1.Equals(value) Then
                    _itemCodeL1 = value
                    PropertyHasChanged("ItemCodeL1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Item1 to Item9 are display helpers that fetch the description of the matching slot's
        ''' item code from IRInfoList on every read; they have no backing field and never mark the
        ''' object dirty.
        ''' </summary>
        Public ReadOnly Property Item1() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL1)
            End Get
        End Property

        Public ReadOnly Property Item2() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL2)
            End Get
        End Property

        Public ReadOnly Property Item3() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL3)
            End Get
        End Property

        Public ReadOnly Property Item4() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL4)
            End Get
        End Property

        Public ReadOnly Property Item5() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL5)
            End Get
        End Property

        Public ReadOnly Property Item6() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL6)
            End Get
        End Property

        Public ReadOnly Property Item7() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL7)
            End Get
        End Property

        Public ReadOnly Property Item8() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL8)
            End Get
        End Property

        Public ReadOnly Property Item9() As String
            Get
                Return IRInfoList.GetDescriptn(_itemCodeL9)
            End Get
        End Property

        ''' <summary>
        ''' Locations are checked by LOInfoList.ContainsLiveCode, registered in
        ''' AddSharedCommonRules; this setter only normalizes null and tracks the change.
        ''' </summary>
        Public Property LocationL1() As String
            Get
                CanReadProperty("LocationL1", True)
                Return _locationL1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL1", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL1.Equals(value) Then
                    _locationL1 = value
                    PropertyHasChanged("LocationL1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each QuantityLn is exposed as a string while stored as a Decimal, so zero and "not
        ''' entered" look the same to callers and to QuantityValidator, which only tests for an
        ''' empty string.
        ''' </summary>
        Public Property QuantityL1() As String
            Get
                CanReadProperty("QuantityL1", True)
                ' IIf evaluates both branches, then CStr formats the non-zero decimal with the
                ' current culture. Example: 0 reads back as "", while 2.5 reads back as "2.5"
                ' under a culture that uses a period.
                Return CStr(IIf(_quantityL1 = 0, String.Empty, _quantityL1))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL1", True)
                ' value must be empty or text that CDec accepts, and anything else raises
                ' InvalidCastException.
                If Not _quantityL1.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    ' Parsing happens twice, once for the comparison and once for the store;
                    ' setting "" or "0" when the slot is already 0 leaves the object clean and
                    ' raises no change.
                    _quantityL1 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same conversion and change tracking as QuantityL1, applied to slot 2; slots 3 to 9
        ''' repeat it for their own fields.
        ''' </summary>
        Public Property QuantityL2() As String
            Get
                CanReadProperty("QuantityL2", True)
                Return CStr(IIf(_quantityL2 = 0, String.Empty, _quantityL2))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL2", True)
                If Not _quantityL2.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL2 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL2")
                End If
            End Set
        End Property

        Public Property QuantityL3() As String
            Get
                CanReadProperty("QuantityL3", True)
                Return CStr(IIf(_quantityL3 = 0, String.Empty, _quantityL3))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL3", True)
                If Not _quantityL3.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL3 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL3")
                End If
            End Set
        End Property

        Public Property QuantityL4() As String
            Get
                CanReadProperty("QuantityL4", True)
                Return CStr(IIf(_quantityL4 = 0, String.Empty, _quantityL4))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL4", True)
                If Not _quantityL4.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL4 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL4")
                End If
            End Set
        End Property

        Public Property QuantityL5() As String
            Get
                CanReadProperty("QuantityL5", True)
                Return CStr(IIf(_quantityL5 = 0, String.Empty, _quantityL5))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL5", True)
                If Not _quantityL5.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL5 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL5")
                End If
            End Set
        End Property

        Public Property QuantityL6() As String
            Get
                CanReadProperty("QuantityL6", True)
                Return CStr(IIf(_quantityL6 = 0, String.Empty, _quantityL6))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL6", True)
                If Not _quantityL6.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL6 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL6")
                End If
            End Set
        End Property

        Public Property QuantityL7() As String
            Get
                CanReadProperty("QuantityL7", True)
                Return CStr(IIf(_quantityL7 = 0, String.Empty, _quantityL7))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL7", True)
                If Not _quantityL7.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL7 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL7")
                End If
            End Set
        End Property

        Public Property QuantityL8() As String
            Get
                CanReadProperty("QuantityL8", True)
                Return CStr(IIf(_quantityL8 = 0, String.Empty, _quantityL8))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL8", True)
                If Not _quantityL8.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL8 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL8")
                End If
            End Set
        End Property

        Public Property QuantityL9() As String
            Get
                CanReadProperty("QuantityL9", True)
                Return CStr(IIf(_quantityL9 = 0, String.Empty, _quantityL9))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("QuantityL9", True)
                If Not _quantityL9.Equals(CDec(StrUtilities.Nz(value, "0"))) Then
                    _quantityL9 = CDec(StrUtilities.Nz(value, "0"))
                    PropertyHasChanged("QuantityL9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ItemCodeL2 to ItemCodeL9 repeat the ItemCodeL1 pattern; each is linked to its QuantityLn
        ''' through AddDependantProperty, so editing the code re-validates that quantity.
        ''' </summary>
        Public Property ItemCodeL2() As String
            Get
                CanReadProperty("ItemCodeL2", True)
                Return _itemCodeL2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL2", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL2.Equals(value) Then
                    _itemCodeL2 = value
                    PropertyHasChanged("ItemCodeL2")
                End If
            End Set
        End Property

        Public Property LocationL2() As String
            Get
                CanReadProperty("LocationL2", True)
                Return _locationL2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL2", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL2.Equals(value) Then
                    _locationL2 = value
                    PropertyHasChanged("LocationL2")
                End If
            End Set
        End Property

        Public Property ItemCodeL3() As String
            Get
                CanReadProperty("ItemCodeL3", True)
                Return _itemCodeL3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL3", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL3.Equals(value) Then
                    _itemCodeL3 = value
                    PropertyHasChanged("ItemCodeL3")
                End If
            End Set
        End Property

        Public Property LocationL3() As String
            Get
                CanReadProperty("LocationL3", True)
                Return _locationL3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL3", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL3.Equals(value) Then
                    _locationL3 = value
                    PropertyHasChanged("LocationL3")
                End If
            End Set
        End Property

        Public Property ItemCodeL4() As String
            Get
                CanReadProperty("ItemCodeL4", True)
                Return _itemCodeL4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL4", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL4.Equals(value) Then
                    _itemCodeL4 = value
                    PropertyHasChanged("ItemCodeL4")
                End If
            End Set
        End Property

        Public Property LocationL4() As String
            Get
                CanReadProperty("LocationL4", True)
                Return _locationL4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL4", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL4.Equals(value) Then
                    _locationL4 = value
                    PropertyHasChanged("LocationL4")
                End If
            End Set
        End Property

        Public Property ItemCodeL5() As String
            Get
                CanReadProperty("ItemCodeL5", True)
                Return _itemCodeL5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL5", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL5.Equals(value) Then
                    _itemCodeL5 = value
                    PropertyHasChanged("ItemCodeL5")
                End If
            End Set
        End Property

        Public Property LocationL5() As String
            Get
                CanReadProperty("LocationL5", True)
                Return _locationL5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL5", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL5.Equals(value) Then
                    _locationL5 = value
                    PropertyHasChanged("LocationL5")
                End If
            End Set
        End Property

        Public Property ItemCodeL6() As String
            Get
                CanReadProperty("ItemCodeL6", True)
                Return _itemCodeL6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL6", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL6.Equals(value) Then
                    _itemCodeL6 = value
                    PropertyHasChanged("ItemCodeL6")
                End If
            End Set
        End Property

        Public Property LocationL6() As String
            Get
                CanReadProperty("LocationL6", True)
                Return _locationL6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL6", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL6.Equals(value) Then
                    _locationL6 = value
                    PropertyHasChanged("LocationL6")
                End If
            End Set
        End Property

        Public Property ItemCodeL7() As String
            Get
                CanReadProperty("ItemCodeL7", True)
                Return _itemCodeL7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL7", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL7.Equals(value) Then
                    _itemCodeL7 = value
                    PropertyHasChanged("ItemCodeL7")
                End If
            End Set
        End Property

        Public Property LocationL7() As String
            Get
                CanReadProperty("LocationL7", True)
                Return _locationL7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL7", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL7.Equals(value) Then
                    _locationL7 = value
                    PropertyHasChanged("LocationL7")
                End If
            End Set
        End Property

        Public Property ItemCodeL8() As String
            Get
                CanReadProperty("ItemCodeL8", True)
                Return _itemCodeL8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL8", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL8.Equals(value) Then
                    _itemCodeL8 = value
                    PropertyHasChanged("ItemCodeL8")
                End If
            End Set
        End Property

        Public Property LocationL8() As String
            Get
                CanReadProperty("LocationL8", True)
                Return _locationL8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL8", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL8.Equals(value) Then
                    _locationL8 = value
                    PropertyHasChanged("LocationL8")
                End If
            End Set
        End Property

        Public Property ItemCodeL9() As String
            Get
                CanReadProperty("ItemCodeL9", True)
                Return _itemCodeL9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ItemCodeL9", True)
                If value Is Nothing Then value = String.Empty
                If Not _itemCodeL9.Equals(value) Then
                    _itemCodeL9 = value
                    PropertyHasChanged("ItemCodeL9")
                End If
            End Set
        End Property

        Public Property LocationL9() As String
            Get
                CanReadProperty("LocationL9", True)
                Return _locationL9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LocationL9", True)
                If value Is Nothing Then value = String.Empty
                If Not _locationL9.Equals(value) Then
                    _locationL9 = value
                    PropertyHasChanged("LocationL9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Not part of any rule or dependency, so a change here only marks the object dirty.
        ''' </summary>
        Public Property SubTotals() As String
            Get
                CanReadProperty("SubTotals", True)
                Return _subTotals
            End Get
            Set(ByVal value As String)
                CanWriteProperty("SubTotals", True)
                If value Is Nothing Then value = String.Empty
                If Not _subTotals.Equals(value) Then
                    _subTotals = value
                    PropertyHasChanged("SubTotals")
                End If
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances come only from the shared factories or the data portal. The
        ''' context's business-entity code is read once here, and later changes to the context do
        ''' not affect an existing object.
        ''' </summary>
        Private Sub New()
            ' Must Create via Factory Methods
            ' We must maintain a vanilla systems ability to store BECode in the BO so that we can address the
            ' database in the case where we are searching data for all BE's (dangerous, but often required)
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub


        ''' <summary>
        ''' Returns an object that has not passed through the data portal: no key, no Create handler
        ''' and no rule check have run on it.
        ''' </summary>
        Public Shared Function BlankAST() As Object
            Return New AST()
        End Function
        ''' <summary>
        ''' Goes through DataPortal.Create, which ends in DataPortal_Create; that handler runs
        ''' locally because of its RunLocal attribute.
        ''' </summary>
        Public Shared Function NewAST(ByVal itemCode As String, ByVal page As Short) As AST
            Return DataPortal.Create(Of AST)(New Criteria(itemCode, page))
        End Function
        ''' <summary>
        ''' Splits an "itemCode:page" identifier and passes both parts to NewAST. The page arrives
        ''' as text and is converted to Short implicitly, so it must be numeric text in range.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As AST
            ' The pattern's second alternative matches the text before the first colon; the
            ' lookbehind alternative then matches each run after a colon. Example: "PUMP:3" gives
            ' "PUMP" first and "3" from NextMatch.
            Dim pColon As Match = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim value1 As String = pColon.ToString
            pColon = pColon.NextMatch
            Dim value2 As String = pColon.ToString
            ' An identifier with no colon yields an empty second match, so the page is converted
            ' from empty text.
            Return NewAST(value1, value2)
        End Function

        ''' <summary>
        ''' Goes through DataPortal.Fetch to DataPortal_Fetch, which reads one row from the select
        ''' procedure and then runs the validation rules.
        ''' </summary>
        Public Shared Function GetAST(ByVal itemCode As String, ByVal page As Short) As AST
            Return DataPortal.Fetch(Of AST)(New Criteria(itemCode, page))
        End Function
        ''' <summary>
        ''' Same split as NewBO, but loads an existing row instead of creating a new object;
        ''' IGenPartObject.GetBO is served by this method.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As AST
            Dim pColon As Match = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim value1 As String = pColon.ToString
            pColon = pColon.NextMatch
            Dim value2 As String = pColon.ToString
            Return GetAST(value1, value2)
        End Function

        ''' <summary>
        ''' Deletes by key without loading the object first; the delete procedure receives the
        ''' business-entity code of a fresh instance that the data portal creates on the server
        ''' side.
        ''' </summary>
        Public Shared Sub DeleteAST(ByVal itemCode As String, ByVal page As Short)
            DataPortal.Delete(New Criteria(itemCode, page))
        End Sub

        ''' <summary>
        ''' Produces an unsaved copy under a new key. Clone copies the current field values, the key
        ''' fields are then replaced directly, and MarkNew makes the next Save run an insert rather
        ''' than an update.
        ''' </summary>
        Public Function CloneAST(ByVal itemCode As String, ByVal page As Short) As AST
            ' MyBase.Clone returns a typed copy because the base class is BusinessBase(Of AST), so
            ' the private key fields of the copy can be assigned here.
            Dim newValue = MyBase.Clone()
            newValue._itemCode = itemCode
            newValue._page = page
            ' Without this call the copy would keep the old object's state and Save could update
            ' instead of insert under the new key.
            newValue.MarkNew()
            ' The key fields were set without their properties, so no rule ran on them; checking
            ' all rules now makes IsValid reflect the new item code, including the self-reference
            ' and level tests in SubItemsValidator.
            newValue.ValidationRules.CheckRules()

            Return newValue
        End Function


        ''' <summary>
        ''' ApplyEdit commits any open edit level first, so changes made under BeginEdit are
        ''' included in what is saved.
        ''' </summary>
        Public Overrides Function Save() As AST
            ApplyEdit()
            ' The cached list is discarded before the base save runs, so the next list read
            ' reloads from the database.
            ASTInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function
#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Rule used for every ItemCodeLn slot. An empty code passes. A code found in IRInfoList
        ''' fails if it equals the parent item code or if its AssemblyLevel is not greater than the
        ''' parent's. A code not found falls through to IRInfoList.ContainsLiveCode. Example: parent
        ''' level 2 with sub-item level 2 fails and sub-item level 3 passes.
        ''' </summary>
        Friend Shared Function SubItemsValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            ' The property named by the rule is read through late binding, so one method serves
            ' all nine ItemCodeLn properties.
            Dim value As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)
            If String.IsNullOrEmpty(value) Then
                'there is no validation required because and empty value is valid.
                Return True
            Else
                ' objItem starts as an empty info object and is handed to ContainsCode; the two
                ' checks below read it after that call.
                Dim objItem As IRInfo = IRInfo.EmptyIRInfo("")
                If IRInfoList.ContainsCode(value, objItem) Then
                    ' AST Cant be recursive, which means we need to check for its own code
                    If objItem.ItemCode = Target.ItemCode Then
                        ' The failing code is placed into the localized message, so the user sees
                        ' which slot's value broke the rule.
                        e.Description = String.Format(SatResourceProxy.ResStr(STR_INVALIDASTLEVEL), value)
                        Return False

                        ' Sub item assembly level must be greater than the target AST's.
                    ElseIf objItem.AssemblyLevel <= DirectCast(Target, AST).ItemCodeInfo.AssemblyLevel Then
                        ' Equal levels fail as well as lower ones: only a strictly greater
                        ' assembly level number is accepted for a sub-item.
                        e.Description = String.Format(SatResourceProxy.ResStr(STR_INVALIDASTLEVEL), value)
                        Return False
                    End If
                Else
                    ' For a code that ContainsCode does not find, the result and any message come
                    ' entirely from ContainsLiveCode, which receives the same target and rule
                    ' arguments.
                    Return IRInfoList.ContainsLiveCode(Target, e)
                End If
                ' Reached only when the code exists, differs from the parent and has a greater
                ' level.
                Return True
            End If
        End Function

        ''' <summary>
        ''' Rule used for every QuantityLn. It pairs the quantity with the item code of the same
        ''' slot: with no code, the quantity must be empty (zero); with a code, the quantity must be
        ''' non-empty (non-zero). Example: code set and quantity 0 fails with the "required"
        ''' message, while no code and quantity 5 fails with the "zero" message.
        ''' </summary>
        Friend Shared Function QuantityValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            ' Reads the string form of the quantity, so a stored 0 arrives here as an empty string
            ' and counts as "not entered".
            Dim value As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)
            ' The direct cast assumes the rule is only attached to AST; it is registered only in
            ' AddSharedCommonRules.
            Dim objAst As AST = DirectCast(Target, AST)
            ' The property name picks which ItemCodeLn to compare against; all nine branches apply
            ' the same four-way check to their own slot.
            Select Case e.PropertyName
                ' Slot 1: an empty code with a quantity gives the "must be zero" message, and a
                ' code without a quantity gives the "required" message.
                Case "QuantityL1"
                    If String.IsNullOrEmpty(objAst.ItemCodeL1) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL2"
                    If String.IsNullOrEmpty(objAst.ItemCodeL2) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL3"
                    If String.IsNullOrEmpty(objAst.ItemCodeL3) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL4"
                    If String.IsNullOrEmpty(objAst.ItemCodeL4) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL5"
                    If String.IsNullOrEmpty(objAst.ItemCodeL5) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL6"
                    If String.IsNullOrEmpty(objAst.ItemCodeL6) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL7"
                    If String.IsNullOrEmpty(objAst.ItemCodeL7) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL8"
                    If String.IsNullOrEmpty(objAst.ItemCodeL8) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                Case "QuantityL9"
                    If String.IsNullOrEmpty(objAst.ItemCodeL9) Then
                        If String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYZERO)
                            Return False
                        End If
                    Else
                        If Not String.IsNullOrEmpty(value) Then
                            Return True
                        Else
                            e.Description = SatResourceProxy.ResStr(STR_QTYREQUIRED)
                            Return False
                        End If
                    End If
                ' Any other property name passes, so attaching this rule to another property never
                ' blocks saving.
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Registers all field-level rules. The parent key must be present and found in IRInfoList;
        ''' each slot's code gets an existence check, the assembly-level check and a location check;
        ''' each quantity gets QuantityValidator; and each code is linked to its quantity.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ' StringRequired is added before ContainsCode for the same property, so an empty
            ' parent code reports "required" rather than only "not found".
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ItemCode")
            ValidationRules.AddRule(AddressOf IRInfoList.ContainsCode, "ItemCode")

            ' OptionalCode runs at priority 0 and SubItemsValidator at a higher priority number
            ' for the same property, so the existence check is ordered ahead of the level check.
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL1", 0)
            ' The priority passed to SubItemsValidator rises with the slot number; the rules of
            ' each property are still evaluated only for that property.
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL1", 1)
            ' Location is checked only for being a live code; no rule ties a location to its
            ' slot's item code or quantity.
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL1")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL2", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL2", 2)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL2")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL3", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL3", 3)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL3")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL4", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL4", 4)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL4")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL5", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL5", 5)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL5")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL6", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL6", 6)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL6")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL7", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL7", 7)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL7")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL8", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL8", 8)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL8")
            ValidationRules.AddRule(AddressOf IRInfoList.OptionalCode, "ItemCodeL9", 0)
            ValidationRules.AddRule(AddressOf SubItemsValidator, "ItemCodeL9", 9)
            ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "LocationL9")

            ' Each quantity has only this rule; the numeric format is enforced earlier by CDec in
            ' the setter, which throws instead of recording a broken rule.
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL1")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL2")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL3")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL4")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL5")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL6")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL7")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL8")
            ValidationRules.AddRule(AddressOf QuantityValidator, "QuantityL9")

            ' When ItemCodeLn is checked, the rules of QuantityLn are checked as well, so adding
            ' or clearing an item code immediately turns the quantity rule on or off.
            ValidationRules.AddDependantProperty("ItemCodeL1", "QuantityL1")
            ValidationRules.AddDependantProperty("ItemCodeL2", "QuantityL2")
            ValidationRules.AddDependantProperty("ItemCodeL3", "QuantityL3")
            ValidationRules.AddDependantProperty("ItemCodeL4", "QuantityL4")
            ValidationRules.AddDependantProperty("ItemCodeL5", "QuantityL5")
            ValidationRules.AddDependantProperty("ItemCodeL6", "QuantityL6")
            ValidationRules.AddDependantProperty("ItemCodeL7", "QuantityL7")
            ValidationRules.AddDependantProperty("ItemCodeL8", "QuantityL8")
            ValidationRules.AddDependantProperty("ItemCodeL9", "QuantityL9")
        End Sub

        ''' <summary>
        ''' This class's rules are registered before the base class adds its own.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()

        End Sub

#End Region

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal makes the data portal run this handler in the calling process; it only sets the
        ''' key and runs rules and does not touch the database.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _itemCode = criteria.ItemCode
            ' The Short page is narrowed to Byte here, so a page above 255 or below 0 raises an
            ' overflow during creation.
            _page = CByte(criteria.Page)
            ' Checking all rules on a new object lets the user interface show, for example, that
            ' the parent code is missing or unknown before anything is edited.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The connection comes from ConnectionManager and is released by the nested Using blocks
        ''' once the fetch completes.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' Fetch, insert, update and delete each open their connection this way and pass it to
            ' a matching Execute method.
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cn As SqlConnection = ctx.Connection
                    ExecuteFetch(cn, criteria)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Calls the select procedure for one key and loads the first row into this object.
        ''' </summary>
        Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
            Using cm As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_AS_Select"
                ' The business-entity code captured in the constructor picks the data set the
                ' procedure reads from; the fetch, insert/update and delete procedures all receive
                ' it as @SUN_DB.
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@ITEM_CODE", criteria.ItemCode)
                cm.Parameters.AddWithValue("@PAGE", criteria.Page)

                ' SafeDataReader returns empty strings and zeros instead of database nulls, so the
                ' Trim calls and decimal reads in FetchObject need no null checks.
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    FetchObject(dr)
                    ' Fields are filled directly, bypassing the property setters, so no rules ran
                    ' during loading; checking them here makes a fetched row with a stale or
                    ' invalid code show as invalid.
                    ValidationRules.CheckRules()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies one row into the fields. Only the first row is read and the Boolean result of
        ''' Read is not examined here.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            dr.Read()
            ' Text columns are trimmed so that padded database values compare equal to what a user
            ' types when the setters use Equals.
            _itemCode = dr.GetString("ITEM_CODE").Trim
            ' PAGE is read as a 16-bit value and narrowed to Byte, the same 0 to 255 range the key
            ' field allows.
            _page = CByte(dr.GetInt16("PAGE"))
            _itemCodeL1 = dr.GetString("ITEM_CODE_L1").Trim
            _locationL1 = dr.GetString("LOCATION_L1").Trim
            ' Quantities are stored exactly as read; a zero in the database surfaces as an empty
            ' QuantityLn string and, for a slot with a code, fails QuantityValidator.
            _quantityL1 = dr.GetDecimal("QUANTITY_L1")
            _itemCodeL2 = dr.GetString("ITEM_CODE_L2").Trim
            _locationL2 = dr.GetString("LOCATION_L2").Trim
            _quantityL2 = dr.GetDecimal("QUANTITY_L2")
            _itemCodeL3 = dr.GetString("ITEM_CODE_L3").Trim
            _locationL3 = dr.GetString("LOCATION_L3").Trim
            _quantityL3 = dr.GetDecimal("QUANTITY_L3")
            _itemCodeL4 = dr.GetString("ITEM_CODE_L4").Trim
            _locationL4 = dr.GetString("LOCATION_L4").Trim
            _quantityL4 = dr.GetDecimal("QUANTITY_L4")
            _itemCodeL5 = dr.GetString("ITEM_CODE_L5").Trim
            _locationL5 = dr.GetString("LOCATION_L5").Trim
            _quantityL5 = dr.GetDecimal("QUANTITY_L5")
            _itemCodeL6 = dr.GetString("ITEM_CODE_L6").Trim
            _locationL6 = dr.GetString("LOCATION_L6").Trim
            _quantityL6 = dr.GetDecimal("QUANTITY_L6")
            _itemCodeL7 = dr.GetString("ITEM_CODE_L7").Trim
            _locationL7 = dr.GetString("LOCATION_L7").Trim
            _quantityL7 = dr.GetDecimal("QUANTITY_L7")
            _itemCodeL8 = dr.GetString("ITEM_CODE_L8").Trim
            _locationL8 = dr.GetString("LOCATION_L8").Trim
            _quantityL8 = dr.GetDecimal("QUANTITY_L8")
            _itemCodeL9 = dr.GetString("ITEM_CODE_L9").Trim
            _locationL9 = dr.GetString("LOCATION_L9").Trim
            _quantityL9 = dr.GetDecimal("QUANTITY_L9")
            ' After this line every field reflects the row; IsNew and IsDirty come from the CSLA
            ' data portal, not from this method.
            _subTotals = dr.GetString("SUB_TOTALS").Trim
        End Sub

        ''' <summary>
        ''' Called by the data portal when Save runs on a new object, including clones marked new by
        ''' CloneAST.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cn As SqlConnection = ctx.Connection
                    ExecuteInsert(cn)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update call the same insert-or-update procedure with the same parameter set,
        ''' so the procedure decides between adding and replacing the row.
        ''' </summary>
        Private Sub ExecuteInsert(ByVal cn As SqlConnection)
            Using cm As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_AS_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Sends every field as a named parameter, so their order here does not matter. Quantities
        ''' are sent as decimals, with 0 for an empty slot, and strings as stored, never Nothing,
        ''' because the setters normalize null.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode)
            cm.Parameters.AddWithValue("@PAGE", _page)
            cm.Parameters.AddWithValue("@ITEM_CODE_L1", _itemCodeL1)
            cm.Parameters.AddWithValue("@LOCATION_L1", _locationL1)
            cm.Parameters.AddWithValue("@QUANTITY_L1", _quantityL1)
            cm.Parameters.AddWithValue("@ITEM_CODE_L2", _itemCodeL2)
            cm.Parameters.AddWithValue("@LOCATION_L2", _locationL2)
            cm.Parameters.AddWithValue("@QUANTITY_L2", _quantityL2)
            cm.Parameters.AddWithValue("@ITEM_CODE_L3", _itemCodeL3)
            cm.Parameters.AddWithValue("@LOCATION_L3", _locationL3)
            cm.Parameters.AddWithValue("@QUANTITY_L3", _quantityL3)
            cm.Parameters.AddWithValue("@ITEM_CODE_L4", _itemCodeL4)
            cm.Parameters.AddWithValue("@LOCATION_L4", _locationL4)
            cm.Parameters.AddWithValue("@QUANTITY_L4", _quantityL4)
            cm.Parameters.AddWithValue("@ITEM_CODE_L5", _itemCodeL5)
            cm.Parameters.AddWithValue("@LOCATION_L5", _locationL5)
            cm.Parameters.AddWithValue("@QUANTITY_L5", _quantityL5)
            cm.Parameters.AddWithValue("@ITEM_CODE_L6", _itemCodeL6)
            cm.Parameters.AddWithValue("@LOCATION_L6", _locationL6)
            cm.Parameters.AddWithValue("@QUANTITY_L6", _quantityL6)
            cm.Parameters.AddWithValue("@ITEM_CODE_L7", _itemCodeL7)
            cm.Parameters.AddWithValue("@LOCATION_L7", _locationL7)
            cm.Parameters.AddWithValue("@QUANTITY_L7", _quantityL7)
            cm.Parameters.AddWithValue("@ITEM_CODE_L8", _itemCodeL8)
            cm.Parameters.AddWithValue("@LOCATION_L8", _locationL8)
            cm.Parameters.AddWithValue("@QUANTITY_L8", _quantityL8)
            cm.Parameters.AddWithValue("@ITEM_CODE_L9", _itemCodeL9)
            cm.Parameters.AddWithValue("@LOCATION_L9", _locationL9)
            cm.Parameters.AddWithValue("@QUANTITY_L9", _quantityL9)
            cm.Parameters.AddWithValue("@SUB_TOTALS", _subTotals)
            ' The business-entity code is sent with the row so the procedure writes into the same
            ' data set the object was created against.
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        End Sub

        ''' <summary>
        ''' Called by the data portal when Save runs on an existing object; a clean object skips the
        ''' procedure call but still opens and releases a connection.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cn As SqlConnection = ctx.Connection
                    If MyBase.IsDirty Then ExecuteUpdate(cn)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Same procedure and parameters as ExecuteInsert.
        ''' </summary>
        Private Sub ExecuteUpdate(ByVal cn As SqlConnection)
            Using cm As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_AS_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Invoked when a fetched object is marked deleted and then saved; it builds criteria from
        ''' its own key and reuses the shared delete path.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_itemCode, _page))
        End Sub

        ''' <summary>
        ''' Also reached directly from the shared DeleteAST factory through DataPortal.Delete.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cn As SqlConnection = ctx.Connection
                    ExecuteDelete(cn, criteria)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The delete procedure is keyed by business-entity code, item code and page, the same
        ''' three values the select procedure uses.
        ''' </summary>
        Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
            Using cm As SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_AS_Delete"
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@ITEM_CODE", criteria.ItemCode)
                cm.Parameters.AddWithValue("@PAGE", criteria.Page)
                cm.ExecuteNonQuery()
            End Using
        End Sub

#End Region

#Region " Exists "

        ''' <summary>
        ''' Accepts an "itemCode:page" identifier and checks the cached list rather than the
        ''' database. Example: "PUMP:3" checks item "PUMP" page 3, while "PUMP" with no colon falls
        ''' back to page "0".
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            ' The first match of the shared pattern is the text before the first colon.
            Dim itemCode As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            ' The regular expression runs a second time and NextMatch takes its second match; the
            ' Nz fallback supplies "0" for the page text when there is no second part.
            Dim page As String = StrUtilities.Nz(Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString, "0")
            Return Exists(itemCode, page)
        End Function

        ''' <summary>
        ''' Page text that is not a number or lies outside 0 to 255 returns False instead of
        ''' throwing.
        ''' </summary>
        Public Shared Function Exists(ByVal itemCode As String, ByVal page As String) As Boolean
            Dim pageNo As Byte = 0
            Try
                ' CByte rounds fractional text and rejects values out of range, so "3" becomes 3
                ' while "300" and "abc" both reach the Catch block.
                pageNo = CByte(page)
            Catch ex As Exception
                Return False
            End Try
            ' The answer comes from ASTInfoList, so it reflects that list's cached contents; Save
            ' invalidates the cache so later checks see saved rows.
            Return ASTInfoList.ContainsCode(itemCode, pageNo, Nothing)
        End Function

        ''' <summary>
        ''' Unlike the string overload, this one does not catch the overflow from CByte, so a page
        ''' outside 0 to 255 throws.
        ''' </summary>
        Public Shared Function Exists(ByVal itemCode As String, ByVal page As Short) As Boolean
            Return ASTInfoList.ContainsCode(itemCode, CByte(page), Nothing)
        End Function

#End Region

#Region " IGenPartObject "

        ''' <summary>
        ''' Generic clone entry point: splits "itemCode:page", trims both parts and delegates to
        ''' CloneAST. The identifier must contain a colon, since the second match is indexed
        ''' directly.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Matches returns every part at once; ids(0) is the text before the first colon and
            ' ids(1) the text after it.
            Dim ids As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim itemCode As String = ids(0).Value.Trim
            Dim page As String = ids(1).Value.Trim
            ' CShort accepts numeric text only; CloneAST then narrows it again to Byte, so the
            ' page must also lie within 0 to 255.
            Return CloneAST(itemCode, CShort(page))
        End Function

        ''' <summary>
        ''' Lets generic callers load this type by its "itemCode:page" identifier through the shared
        ''' GetBO.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' The available commands come from the shared standard reference command set, not from
        ''' anything specific to this type.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function

        ''' <summary>
        ''' Returns the namespace-qualified runtime type name.
        ''' </summary>
        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return Me.GetType.ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return STR_AST
        End Function

        ''' <summary>
        ''' Supplies the list shown when this type is browsed generically; it is the same
        ''' ASTInfoList that Save invalidates and Exists queries.
        ''' </summary>
        Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
            Return ASTInfoList.GetASTInfoList()
        End Function

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so the data portal can send the key across a process boundary when the
        ''' handlers do not run locally.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public ItemCode As String
            Public Page As Short

            ''' <summary>
            ''' Page is kept as Short here; each handler that stores it narrows it to Byte itself.
            ''' </summary>
            Public Sub New(ByVal itemCode As String, ByVal page As Short)
                Me.ItemCode = itemCode
                Me.Page = page
            End Sub
        End Class

#End Region

    End Class
End Namespace
