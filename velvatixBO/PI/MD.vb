' Loads, edits, validates and saves one movement-type record held as a single SSRFMSC row. The row
' is keyed by the context's CurrentBECode (SUN_DB), the fixed tag "MVD" (SUN_TB) and the movement
' type (KEY_FIELDS). Fetch unpacks the row's SUN_DATA text into one private string per setting
' through ClassSchema(Of MD).GetSubData. Save packs the same names back with SetSubData and sends
' them to one stored procedure that both insert and update call. Yes/no settings are kept as "Y"
' or empty strings behind Boolean properties. Save, NewMD and CloneMD each check dirtiness, broken
' rules or a duplicate key before the data portal runs.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace PI
    ''' <summary>
    ''' Csla's data portal and Clone move this object by serialization, so every private field
    ''' travels with a copy, including _DTB and the raw _data text.
    ''' </summary>
    <Serializable()> _
Public Class MD
    Inherits BusinessBase(Of MD)
    Implements IGenPartObject

#Region " Business Methods "

    'keyfields
    Private _movementType As String = String.Empty
    ''' <summary>
    ''' DataObjectField(True, False) tells data-bound designers that this is the primary key and not
    ''' an identity column. The key can be set only by DataPortal_Create, DataPortal_Fetch and
    ''' CloneMD, because the property has no setter.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property MovementType() As String
        Get
            ' With True as the second argument, CanReadProperty throws when Csla authorization
            ' denies the read. AddAuthorizationRules registers no roles, so in this class these
            ' checks have nothing to deny.
            CanReadProperty("MovementType", True)
            Return _movementType
        End Get
    End Property

    'data
    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            ' Turning Nothing into an empty string keeps every backing string non-null. The
            ' .Equals call on the old value and the packing in AddInsertParameters both depend on
            ' that.
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged runs only when the value really differs. It marks the object
            ' dirty and reruns that property's rules. Assigning the same text again therefore
            ' leaves IsDirty false, and a later Save throws NOTDIRTY.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Private _rit As String = String.Empty
    Public Property Rit() As String
        Get
            CanReadProperty("Rit", True)
            Return _rit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Rit", True)
            If value Is Nothing Then value = String.Empty
            If Not _rit.Equals(value) Then
                _rit = value
                PropertyHasChanged("Rit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Boolean settings in this group are stored as "Y" for true and an empty string for false.
    ''' Fetch can also load any other stored text unchanged.
    ''' </summary>
    Private _accntPerLine As String = String.Empty
    Public Property AccntPerLine() As Boolean
        Get
            CanReadProperty("AccntPerLine", True)
            ' Only the exact text "Y" reads as True. A fetched "N", "y" or blank all read as
            ' False.
            Return _accntPerLine = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AccntPerLine", True)
            ' The setter compares through the stored form. For example, with "N" fetched, setting
            ' False gives False <> False, so nothing changes and "N" is written back as it was on
            ' save. Setting True stores "Y" and marks the object dirty.
            If (_accntPerLine = "Y") <> value Then
                If value Then
                    _accntPerLine = "Y"
                Else
                    _accntPerLine = String.Empty
                End If
                PropertyHasChanged("AccntPerLine")
            End If
        End Set
    End Property

    Private _assetCodePerLine As String = String.Empty
    Public Property AssetCodePerLine() As Boolean
        Get
            CanReadProperty("AssetCodePerLine", True)
            Return _assetCodePerLine = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AssetCodePerLine", True)
            If (_assetCodePerLine = "Y") <> value Then
                If value Then
                    _assetCodePerLine = "Y"
                Else
                    _assetCodePerLine = String.Empty
                End If
                PropertyHasChanged("AssetCodePerLine")
            End If
        End Set
    End Property

    Private _printDoc As String = String.Empty
    Public Property PrintDoc() As Boolean
        Get
            CanReadProperty("PrintDoc", True)
            Return _printDoc = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("PrintDoc", True)
            If (_printDoc = "Y") <> value Then
                If value Then
                    _printDoc = "Y"
                Else
                    _printDoc = String.Empty
                End If
                PropertyHasChanged("PrintDoc")
            End If
        End Set
    End Property

    Private _docFormat As String = String.Empty
    Public Property DocFormat() As String
        Get
            CanReadProperty("DocFormat", True)
            Return _docFormat
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocFormat", True)
            If value Is Nothing Then value = String.Empty
            If Not _docFormat.Equals(value) Then
                _docFormat = value
                PropertyHasChanged("DocFormat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' GlInterface is checked by LedgerInterfaceValidator at priority 3, on top of any
    ''' schema-driven required or pattern rules.
    ''' </summary>
    Private _glInterface As String = String.Empty
    Public Property GlInterface() As String
        Get
            CanReadProperty("GlInterface", True)
            Return _glInterface
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GlInterface", True)
            If value Is Nothing Then value = String.Empty
            If Not _glInterface.Equals(value) Then
                _glInterface = value
                PropertyHasChanged("GlInterface")
            End If
        End Set
    End Property

    Private _reportCost As String = String.Empty
    Public Property ReportCost() As String
        Get
            CanReadProperty("ReportCost", True)
            Return _reportCost
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReportCost", True)
            If value Is Nothing Then value = String.Empty
            If Not _reportCost.Equals(value) Then
                _reportCost = value
                PropertyHasChanged("ReportCost")
            End If
        End Set
    End Property

    Private _phBalance As String = String.Empty
    Public Property PhBalance() As Boolean
        Get
            CanReadProperty("PhBalance", True)
            Return _phBalance = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("PhBalance", True)
            If (_phBalance = "Y") <> value Then
                If value Then
                    _phBalance = "Y"
                Else
                    _phBalance = String.Empty
                End If
                PropertyHasChanged("PhBalance")
            End If
        End Set
    End Property

    Private _orderBalance As String = String.Empty
    Public Property OrderBalance() As Boolean
        Get
            CanReadProperty("OrderBalance", True)
            Return _orderBalance = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("OrderBalance", True)
            If (_orderBalance = "Y") <> value Then
                If value Then
                    _orderBalance = "Y"
                Else
                    _orderBalance = String.Empty
                End If
                PropertyHasChanged("OrderBalance")
            End If
        End Set
    End Property

    Private _receiptRef As String = String.Empty
    Public Property ReceiptRef() As Boolean
        Get
            CanReadProperty("ReceiptRef", True)
            Return _receiptRef = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("ReceiptRef", True)
            If (_receiptRef = "Y") <> value Then
                If value Then
                    _receiptRef = "Y"
                Else
                    _receiptRef = String.Empty
                End If
                PropertyHasChanged("ReceiptRef")
            End If
        End Set
    End Property

    Private _refDesc As String = String.Empty
    Public Property RefDesc() As String
        Get
            CanReadProperty("RefDesc", True)
            Return _refDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RefDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _refDesc.Equals(value) Then
                _refDesc = value
                PropertyHasChanged("RefDesc")
            End If
        End Set
    End Property

    Private _manualAlloc As String = String.Empty
    Public Property ManualAlloc() As Boolean
        Get
            CanReadProperty("ManualAlloc", True)
            Return _manualAlloc = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("ManualAlloc", True)
            If (_manualAlloc = "Y") <> value Then
                If value Then
                    _manualAlloc = "Y"
                Else
                    _manualAlloc = String.Empty
                End If
                PropertyHasChanged("ManualAlloc")
            End If
        End Set
    End Property

    Private _auditDate As String = String.Empty
    Public Property AuditDate() As Boolean
        Get
            CanReadProperty("AuditDate", True)
            Return _auditDate = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AuditDate", True)
            If (_auditDate = "Y") <> value Then
                If value Then
                    _auditDate = "Y"
                Else
                    _auditDate = String.Empty
                End If
                PropertyHasChanged("AuditDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cost1 to Cost3 and their Ctrl partners are plain strings that follow the usual null-to-empty
    ''' setter pattern. Each is packed under its own field name in SUN_DATA.
    ''' </summary>
    Private _cost1 As String = String.Empty
    Public Property Cost1() As String
        Get
            CanReadProperty("Cost1", True)
            Return _cost1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost1", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost1.Equals(value) Then
                _cost1 = value
                PropertyHasChanged("Cost1")
            End If
        End Set
    End Property

    Private _cost1Ctrl As String = String.Empty
    Public Property Cost1Ctrl() As String
        Get
            CanReadProperty("Cost1Ctrl", True)
            Return _cost1Ctrl
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost1Ctrl", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost1Ctrl.Equals(value) Then
                _cost1Ctrl = value
                PropertyHasChanged("Cost1Ctrl")
            End If
        End Set
    End Property

    Private _cost2 As String = String.Empty
    Public Property Cost2() As String
        Get
            CanReadProperty("Cost2", True)
            Return _cost2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost2", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost2.Equals(value) Then
                _cost2 = value
                PropertyHasChanged("Cost2")
            End If
        End Set
    End Property

    Private _cost2Ctrl As String = String.Empty
    Public Property Cost2Ctrl() As String
        Get
            CanReadProperty("Cost2Ctrl", True)
            Return _cost2Ctrl
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost2Ctrl", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost2Ctrl.Equals(value) Then
                _cost2Ctrl = value
                PropertyHasChanged("Cost2Ctrl")
            End If
        End Set
    End Property

    Private _cost3 As String = String.Empty
    Public Property Cost3() As String
        Get
            CanReadProperty("Cost3", True)
            Return _cost3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost3", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost3.Equals(value) Then
                _cost3 = value
                PropertyHasChanged("Cost3")
            End If
        End Set
    End Property

    Private _cost3Ctrl As String = String.Empty
    Public Property Cost3Ctrl() As String
        Get
            CanReadProperty("Cost3Ctrl", True)
            Return _cost3Ctrl
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Cost3Ctrl", True)
            If value Is Nothing Then value = String.Empty
            If Not _cost3Ctrl.Equals(value) Then
                _cost3Ctrl = value
                PropertyHasChanged("Cost3Ctrl")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalM0 through AnalM9 share the same string pattern, each with its own sub-field name in
    ''' SUN_DATA. No rule here ties them to one another.
    ''' </summary>
    Private _analM0 As String = String.Empty
    Public Property AnalM0() As String
        Get
            CanReadProperty("AnalM0", True)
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

    Private _analM1 As String = String.Empty
    Public Property AnalM1() As String
        Get
            CanReadProperty("AnalM1", True)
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

    Private _analM2 As String = String.Empty
    Public Property AnalM2() As String
        Get
            CanReadProperty("AnalM2", True)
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

    Private _analM3 As String = String.Empty
    Public Property AnalM3() As String
        Get
            CanReadProperty("AnalM3", True)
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

    Private _analM4 As String = String.Empty
    Public Property AnalM4() As String
        Get
            CanReadProperty("AnalM4", True)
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

    Private _analM5 As String = String.Empty
    Public Property AnalM5() As String
        Get
            CanReadProperty("AnalM5", True)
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

    Private _analM6 As String = String.Empty
    Public Property AnalM6() As String
        Get
            CanReadProperty("AnalM6", True)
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

    Private _analM7 As String = String.Empty
    Public Property AnalM7() As String
        Get
            CanReadProperty("AnalM7", True)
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

    Private _analM8 As String = String.Empty
    Public Property AnalM8() As String
        Get
            CanReadProperty("AnalM8", True)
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

    Private _analM9 As String = String.Empty
    Public Property AnalM9() As String
        Get
            CanReadProperty("AnalM9", True)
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

    ''' <summary>
    ''' ExplodeType is checked by MDInfoList.LiveOrEmptyCode at priority 3.
    ''' </summary>
    Private _explodeType As String = String.Empty
    Public Property ExplodeType() As String
        Get
            CanReadProperty("ExplodeType", True)
            Return _explodeType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExplodeType", True)
            If value Is Nothing Then value = String.Empty
            If Not _explodeType.Equals(value) Then
                _explodeType = value
                PropertyHasChanged("ExplodeType")
            End If
        End Set
    End Property

    Private _explodePosting As String = String.Empty
    Public Property ExplodePosting() As String
        Get
            CanReadProperty("ExplodePosting", True)
            Return _explodePosting
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExplodePosting", True)
            If value Is Nothing Then value = String.Empty
            If Not _explodePosting.Equals(value) Then
                _explodePosting = value
                PropertyHasChanged("ExplodePosting")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ReportDefinition is checked by RDInfoList.LiveOrEmptyCode at the default priority.
    ''' </summary>
    Private _reportDefinition As String = String.Empty
    Public Property ReportDefinition() As String
        Get
            CanReadProperty("ReportDefinition", True)
            Return _reportDefinition
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReportDefinition", True)
            If value Is Nothing Then value = String.Empty
            If Not _reportDefinition.Equals(value) Then
                _reportDefinition = value
                PropertyHasChanged("ReportDefinition")
            End If
        End Set
    End Property

    Private _sequenceCode As String = String.Empty
    Public Property SequenceCode() As String
        Get
            CanReadProperty("SequenceCode", True)
            Return _sequenceCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SequenceCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _sequenceCode.Equals(value) Then
                _sequenceCode = value
                PropertyHasChanged("SequenceCode")
            End If
        End Set
    End Property

    Private _mddCode As String = String.Empty
    Public Property MddCode() As String
        Get
            CanReadProperty("MddCode", True)
            Return _mddCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MddCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _mddCode.Equals(value) Then
                _mddCode = value
                PropertyHasChanged("MddCode")
            End If
        End Set
    End Property

    Private _data As String = String.Empty
    'Dag field
    Private _dag As String = String.Empty

    ''' <summary>
    ''' Dag makes no CanReadProperty or CanWriteProperty calls, unlike the properties above. It maps
    ''' to the LOOKUP column rather than to a sub-field of SUN_DATA.
    ''' </summary>
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    Private _isMultiCurrency As String = String.Empty
    Public Property IsMultiCurrency() As Boolean
        Get
            ' This flag and the five flags declared below compare with OrdinalIgnoreCase, so a
            ' stored "y" also reads as True. The flags above accept only "Y" through the =
            ' operator.
            Return _isMultiCurrency.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' The change test goes through the getter. If "y" is stored, setting True finds no
            ' change and keeps "y", while setting False stores an empty string.
            If Not IsMultiCurrency.Equals(value) Then
                _isMultiCurrency = If(value, "Y", String.Empty)
                PropertyHasChanged("IsMultiCurrency")
            End If
        End Set
    End Property

    ''' <summary>
    ''' PurchOrd, InvoiceNo, SalesOrd and the two bar-code flags declared here follow the
    ''' IsMultiCurrency pattern: no authorization calls, a case-insensitive read, and "Y" or empty
    ''' written on change.
    ''' </summary>
    Private _purchOrd As String = String.Empty
    Private _invoiceNo As String = String.Empty

    Private _salesOrd As String = String.Empty

    Private _allowNonRegisteredBarCode As String = String.Empty
    Private _allowDublicatedBarCode As String = String.Empty

    Public Property PurchOrd() As Boolean
        Get
            Return _purchOrd.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not PurchOrd.Equals(value) Then
                _purchOrd = If(value, "Y", String.Empty)
                PropertyHasChanged("PurchOrd")
            End If
        End Set
    End Property

    Public Property InvoiceNo() As Boolean
        Get
            Return _invoiceNo.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not InvoiceNo.Equals(value) Then
                _invoiceNo = If(value, "Y", String.Empty)
                PropertyHasChanged("InvoiceNo")
            End If
        End Set
    End Property

    Public Property SalesOrd() As Boolean
        Get
            Return _salesOrd.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not SalesOrd.Equals(value) Then
                _salesOrd = If(value, "Y", String.Empty)
                PropertyHasChanged("SalesOrd")
            End If
        End Set
    End Property

    Public Property AllowNonRegisteredBarCode() As Boolean
        Get
            Return _allowNonRegisteredBarCode.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not AllowNonRegisteredBarCode.Equals(value) Then
                _allowNonRegisteredBarCode = If(value, "Y", String.Empty)
                PropertyHasChanged("AllowNonRegisteredBarCode")
            End If
        End Set
    End Property

    Public Property AllowDublicatedBarCode() As Boolean
        Get
            Return _allowDublicatedBarCode.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not AllowDublicatedBarCode.Equals(value) Then
                _allowDublicatedBarCode = If(value, "Y", String.Empty)
                PropertyHasChanged("AllowDublicatedBarCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Csla's BusinessBase uses this value as the object's identity, so two MD instances with the
    ''' same movement type are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _movementType
    End Function

    ''' <summary>
    ''' STR_MVD is the SUN_TB value that fetch, insert, delete and KeyDuplicated all filter or
    ''' write. It is Friend, so other code in the assembly can reach it.
    ''' </summary>
    Friend Const STR_MVD As String = "MVD"
    Private Const STR_MV_NOT_CONTAINS_C2 As String = "MV_NOT_CONTAINS_C2"
    Private Const STR_MV_NOT_CONTAINS_C3 As String = "MV_NOT_CONTAINS_C3"
    ''' <summary>
    ''' STR_MD is the short name that myName returns to IGenPartObject callers.
    ''' </summary>
    Private Const STR_MD As String = "MD"

    ''' <summary>
    ''' Blank input always passes. For a non-blank code, the rule fails with a message if
    ''' LA.LI.Exists reports no such code. It also fails when the matching LIInfo's LookUp, trimmed,
    ''' is not "_ME" in any letter case. For example, a LookUp of " _me " passes, and a LookUp of
    ''' "XY" fails with the "cannot use" message.
    ''' </summary>
    Private Shared Function LedgerInterfaceValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim MD As MD = CType(Target, MD)
        ' The null test must come before Trim, which would fail on Nothing. The second test makes
        ' an all-space code such as "   " count as empty, so it passes.
        If Not String.IsNullOrEmpty(MD._glInterface) AndAlso Not String.IsNullOrEmpty(MD._glInterface.Trim) Then
            If Not LA.LI.Exists(MD._glInterface) Then
                e.Description = String.Format(SatResourceProxy.ResStr("There are no Ledger interface with code {0}"), MD._glInterface)
                Return False
            Else
                If Not LA.LIInfoList.GetLIInfo(MD._glInterface).LookUp.Trim.Equals("_ME", StringComparison.OrdinalIgnoreCase) Then
                    e.Description = String.Format(SatResourceProxy.ResStr("Inventory Movements cannot use Ledger interface with code {0}"), MD._glInterface)
                    Return False
                End If
            End If
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Rules are registered per property with priorities. Required checks use priority 0 and
    ''' pattern checks use priority 1, so they are evaluated before the lookup checks at priority 3.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ' The field list of ClassSchema(Of MD) decides which properties are required and which
        ' must match a regular expression. Rules for a property therefore change only through that
        ' schema.
        For Each Field As ClassField In ClassSchema(Of MD)._fieldList
            If Field.Required Then
                ' StringRequired is keyed by Field.FieldName, so that name must match a public
                ' property name for the rule to see the value.
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, Field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(Field.RegexPattern) Then
                ' RegExRuleArgs carries the pattern from the schema. A field with an empty
                ' RegexPattern gets no pattern rule at all.
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(Field.FieldName, Field.RegexPattern), 1)
            End If
        Next
        ValidationRules.AddRule(AddressOf LedgerInterfaceValidator, "GlInterface", 3)
        ValidationRules.AddRule(AddressOf MDInfoList.LiveOrEmptyCode, "ExplodeType", 3)
        ' No priority is given here, so Csla's default priority applies to this rule.
        ValidationRules.AddRule(AddressOf RDInfoList.LiveOrEmptyCode, "ReportDefinition")
    End Sub

    ''' <summary>
    ''' The shared rules are added before the base class's rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
#End Region


#Region " Authorization Rules "

    ''' <summary>
    ''' No roles are added, which leaves every CanReadProperty and CanWriteProperty call in this
    ''' class unrestricted.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()

    End Sub

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The constructor is private, so instances come only through the shared factories or the data
    ''' portal. Each one is bound to the CurrentBECode current at construction. Copies made by Clone
    ''' keep the source's _DTB, because deserialization does not run this constructor.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' BlankMD creates the object directly and bypasses DataPortal.Create. DataPortal_Create
    ''' therefore never runs: MovementType stays empty and no rules are checked up front.
    ''' </summary>
    Public Shared Function BlankMD()
        Return New MD()
    End Function

    Public Shared Function NewMD(ByVal movementType As String) As MD
        ' The duplicate test queries the database through KeyDuplicated. The result is reported
        ' through ExceptionThower.BusinessRuleStop with the NOACCESS resource text, and the Create
        ' call below runs only if that call returns.
        If KeyDuplicated(movementType) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), movementType)
        End If
        ' DataPortal.Create passes the key to DataPortal_Create, which is RunLocal and so executes
        ' in the caller's process.
        Return DataPortal.Create(Of MD)(New Criteria(movementType))
    End Function

    ''' <summary>
    ''' NewBO and GetBO are thin aliases so that generic callers can use ID-based names.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As MD
        Return NewMD(ID)
    End Function

    ''' <summary>
    ''' Fetch takes the first matching row. If no row matches, the returned object has an empty key
    ''' and empty fields, and its rules are still checked.
    ''' </summary>
    Public Shared Function GetMD(ByVal movementType As String) As MD
        Return DataPortal.Fetch(Of MD)(New Criteria(movementType))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As MD
        Return GetMD(ID)
    End Function


    ''' <summary>
    ''' DeleteMD deletes by key through DataPortal_Delete without fetching first. The data portal
    ''' builds a fresh instance, so _DTB comes from the context at call time.
    ''' </summary>
    Public Shared Sub DeleteMD(ByVal movementType As String)
        DataPortal.Delete(New Criteria(movementType))
    End Sub

#End Region

    ''' <summary>
    ''' Save checks dirtiness and then broken rules, invalidates the MDInfoList cache, and hands
    ''' over to Csla's Save, which chooses insert, update or delete.
    ''' </summary>
    Public Overrides Function Save() As MD

        If Not IsDirty Then
            ' Saving an unchanged object throws instead of silently doing nothing.
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            ' The exception text is BrokenRulesCollection.ToString(), so the caller sees every
            ' broken rule message in one string.
            Throw New Validation.ValidationException(BrokenRulesCollection.ToString())
        End If

        ' The cache is invalidated before MyBase.Save runs, so it happens even if the save itself
        ' then fails.
        MDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' CloneMD copies this record under a new key after the same duplicate check that NewMD uses.
    ''' </summary>
    Public Function CloneMD(ByVal movementType As String) As MD
        If KeyDuplicated(movementType) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), movementType)
        End If

        ' Clone makes a deep copy through serialization, so the copy carries this object's field
        ' values, _data and _DTB.
        Dim newObj As MD = Clone()
        newObj._movementType = movementType
        ' MarkNew flags the copy as new and dirty, so its Save goes through DataPortal_Insert
        ' instead of updating the source row.
        newObj.MarkNew()
        ' Rules are rechecked on the copy because its key changed and its state was reset.
        newObj.ValidationRules.CheckRules()
        Return newObj

    End Function
#Region " Data Access "

#Region " Criteria "
    ''' <summary>
    ''' Criteria must be serializable so that the data portal can carry the key across. A Nothing
    ''' key is allowed and becomes an empty string only in DataPortal_Delete.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public MovementType As String
        Public Sub New(ByVal movementType As String)
            Me.MovementType = movementType
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' RunLocal keeps creation in the caller's process, because it needs no database work.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _movementType = criteria.MovementType
        ' Checking rules right away lets required-field and lookup failures show before the user
        ' edits anything.
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            ' The query filters on the instance's _DTB, set from the context in the constructor,
            ' and on the MVD tag. A key stored under another CurrentBECode is not found.
            Dim qry = From _MD In ctx.DataContext.SSRFMSCs _
                      Where _MD.SUN_DB = _DTB AndAlso _
                            _MD.SUN_TB = STR_MVD AndAlso _
                            _MD.KEY_FIELDS = criteria.MovementType
                  Select _MD

            ' Only the first row is used, because of the Exit For below. Any further rows with the
            ' same key are ignored.
            For Each item As SSRFMSC In qry
                ' The stored key is trimmed, so MovementType loses any padding the column keeps.
                _movementType = item.KEY_FIELDS.Trim
                _dag = item.LOOKUP.Trim
                ' TrimEnd keeps leading spaces in SUN_DATA, which leaves the start of the packed
                ' text untouched for GetSubData. Each value read from it is then trimmed on both
                ' sides.
                _data = item.SUN_DATA.TrimEnd
                ' Each sub-field is looked up by the private field's name. These names must stay
                ' identical to the ones used in AddInsertParameters, or a value saves under one
                ' name and loads from another.
                _descriptn = ClassSchema(Of MD).GetSubData("_descriptn", _data).Trim
                _rit = ClassSchema(Of MD).GetSubData("_rit", _data).Trim
                _accntPerLine = ClassSchema(Of MD).GetSubData("_accntPerLine", _data).Trim
                _assetCodePerLine = ClassSchema(Of MD).GetSubData("_assetCodePerLine", _data).Trim
                _printDoc = ClassSchema(Of MD).GetSubData("_printDoc", _data).Trim
                _docFormat = ClassSchema(Of MD).GetSubData("_docFormat", _data).Trim
                _glInterface = ClassSchema(Of MD).GetSubData("_glInterface", _data).Trim
                _reportCost = ClassSchema(Of MD).GetSubData("_reportCost", _data).Trim
                _phBalance = ClassSchema(Of MD).GetSubData("_phBalance", _data).Trim
                _orderBalance = ClassSchema(Of MD).GetSubData("_orderBalance", _data).Trim
                _receiptRef = ClassSchema(Of MD).GetSubData("_receiptRef", _data).Trim
                _refDesc = ClassSchema(Of MD).GetSubData("_refDesc", _data).Trim
                _manualAlloc = ClassSchema(Of MD).GetSubData("_manualAlloc", _data).Trim
                _auditDate = ClassSchema(Of MD).GetSubData("_auditDate", _data).Trim
                _cost1 = ClassSchema(Of MD).GetSubData("_cost1", _data).Trim
                _cost1Ctrl = ClassSchema(Of MD).GetSubData("_cost1Ctrl", _data).Trim
                _cost2 = ClassSchema(Of MD).GetSubData("_cost2", _data).Trim
                _cost2Ctrl = ClassSchema(Of MD).GetSubData("_cost2Ctrl", _data).Trim
                _cost3 = ClassSchema(Of MD).GetSubData("_cost3", _data).Trim
                _cost3Ctrl = ClassSchema(Of MD).GetSubData("_cost3Ctrl", _data).Trim
                _analM0 = ClassSchema(Of MD).GetSubData("_analM0", _data).Trim
                _analM1 = ClassSchema(Of MD).GetSubData("_analM1", _data).Trim
                _analM2 = ClassSchema(Of MD).GetSubData("_analM2", _data).Trim
                _analM3 = ClassSchema(Of MD).GetSubData("_analM3", _data).Trim
                _analM4 = ClassSchema(Of MD).GetSubData("_analM4", _data).Trim
                _analM5 = ClassSchema(Of MD).GetSubData("_analM5", _data).Trim
                _analM6 = ClassSchema(Of MD).GetSubData("_analM6", _data).Trim
                _analM7 = ClassSchema(Of MD).GetSubData("_analM7", _data).Trim
                _analM8 = ClassSchema(Of MD).GetSubData("_analM8", _data).Trim
                _analM9 = ClassSchema(Of MD).GetSubData("_analM9", _data).Trim
                _explodeType = ClassSchema(Of MD).GetSubData("_explodeType", _data).Trim
                _explodePosting = ClassSchema(Of MD).GetSubData("_explodePosting", _data).Trim
                _reportDefinition = ClassSchema(Of MD).GetSubData("_reportDefinition", _data).Trim
                _sequenceCode = ClassSchema(Of MD).GetSubData("_sequenceCode", _data).Trim
                _isMultiCurrency = ClassSchema(Of MD).GetSubData("_isMultiCurrency", _data).Trim
                _mddCode = ClassSchema(Of MD).GetSubData("_mddCode", _data).Trim
                _salesOrd = ClassSchema(Of MD).GetSubData("_salesOrd", _data).Trim
                _purchOrd = ClassSchema(Of MD).GetSubData("_purchOrd", _data).Trim
                _invoiceNo = ClassSchema(Of MD).GetSubData("_invoiceNo", _data).Trim
                _allowNonRegisteredBarCode = ClassSchema(Of MD).GetSubData("_allowNonRegisteredBarCode", _data).Trim
                _allowDublicatedBarCode = ClassSchema(Of MD).GetSubData("_allowDublicatedBarCode", _data).Trim
                Exit For
            Next

            ' Rules run after loading, so a record stored with values that break current rules
            ' reports broken rules at once and cannot be saved unchanged.
            ValidationRules.CheckRules()

        End Using

    End Sub

    'ref table code we keep per Dealer basis (as in BCICODE). Be Careful, this is NOT a Balance Entity field, SO, THIS IS NOT BARE INCORPORATION (became Bare Merge instead)
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Insert and update call the same stored procedure with the same parameters. The procedure
    ''' decides between inserting and updating.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ConnectionManager.GetManager
            Using cn = ctx.Connection
                ExecuteInsert(cn)
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' The command runs on the connection that ConnectionManager hands out. Disposing the command
    ''' does not close the manager's connection.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As System.Data.SqlClient.SqlConnection)

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' AddInsertParameters is shared by ExecuteInsert and ExecuteUpdate. It sends the key columns,
    ''' the LOOKUP value from Dag, today's date and the packed SUN_DATA.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

        ' SUN_DB comes from _DTB, fixed when the instance was built or copied, not from the
        ' context at save time.
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@SUN_TB", STR_MVD)
        cm.Parameters.AddWithValue("@LOOKUP", _dag)
        ' UPDATED is set to today's date through SmartDate.DBValue on every save, whether
        ' inserting or updating.
        cm.Parameters.AddWithValue("@UPDATED", New Helper.SmartDate(Today).DBValue)
        cm.Parameters.AddWithValue("@KEY_FIELDS", _movementType)

        ' The field values are packed into _data before @SUN_DATA is added. Adding the parameter
        ' first would send the unpacked text.
        ClassSchema(Of MD).SetSubData("_descriptn", _descriptn, _data)
        ClassSchema(Of MD).SetSubData("_rit", _rit, _data)
        ClassSchema(Of MD).SetSubData("_accntPerLine", _accntPerLine, _data)
        ClassSchema(Of MD).SetSubData("_assetCodePerLine", _assetCodePerLine, _data)
        ClassSchema(Of MD).SetSubData("_printDoc", _printDoc, _data)
        ClassSchema(Of MD).SetSubData("_docFormat", _docFormat, _data)
        ClassSchema(Of MD).SetSubData("_glInterface", _glInterface, _data)
        ClassSchema(Of MD).SetSubData("_reportCost", _reportCost, _data)
        ClassSchema(Of MD).SetSubData("_phBalance", _phBalance, _data)
        ClassSchema(Of MD).SetSubData("_orderBalance", _orderBalance, _data)
        ClassSchema(Of MD).SetSubData("_receiptRef", _receiptRef, _data)
        ClassSchema(Of MD).SetSubData("_refDesc", _refDesc, _data)
        ClassSchema(Of MD).SetSubData("_manualAlloc", _manualAlloc, _data)
        ClassSchema(Of MD).SetSubData("_auditDate", _auditDate, _data)
        ClassSchema(Of MD).SetSubData("_cost1", _cost1, _data)
        ClassSchema(Of MD).SetSubData("_cost1Ctrl", _cost1Ctrl, _data)
        ClassSchema(Of MD).SetSubData("_cost2", _cost2, _data)
        ClassSchema(Of MD).SetSubData("_cost2Ctrl", _cost2Ctrl, _data)
        ClassSchema(Of MD).SetSubData("_cost3", _cost3, _data)
        ClassSchema(Of MD).SetSubData("_cost3Ctrl", _cost3Ctrl, _data)
        ClassSchema(Of MD).SetSubData("_analM0", _analM0, _data)
        ClassSchema(Of MD).SetSubData("_analM1", _analM1, _data)
        ClassSchema(Of MD).SetSubData("_analM2", _analM2, _data)
        ClassSchema(Of MD).SetSubData("_analM3", _analM3, _data)
        ClassSchema(Of MD).SetSubData("_analM4", _analM4, _data)
        ClassSchema(Of MD).SetSubData("_analM5", _analM5, _data)
        ClassSchema(Of MD).SetSubData("_analM6", _analM6, _data)
        ClassSchema(Of MD).SetSubData("_analM7", _analM7, _data)
        ClassSchema(Of MD).SetSubData("_analM8", _analM8, _data)
        ClassSchema(Of MD).SetSubData("_analM9", _analM9, _data)
        ClassSchema(Of MD).SetSubData("_explodeType", _explodeType, _data)
        ClassSchema(Of MD).SetSubData("_explodePosting", _explodePosting, _data)
        ClassSchema(Of MD).SetSubData("_reportDefinition", _reportDefinition, _data)
        ClassSchema(Of MD).SetSubData("_sequenceCode", _sequenceCode, _data)
        ClassSchema(Of MD).SetSubData("_isMultiCurrency", _isMultiCurrency, _data)
        ClassSchema(Of MD).SetSubData("_mddCode", _mddCode, _data)
        ClassSchema(Of MD).SetSubData("_salesOrd", _salesOrd, _data)
        ClassSchema(Of MD).SetSubData("_purchOrd", _purchOrd, _data)
        ClassSchema(Of MD).SetSubData("_invoiceNo", _invoiceNo, _data)
        ClassSchema(Of MD).SetSubData("_allowNonRegisteredBarCode", _allowNonRegisteredBarCode, _data)
        ClassSchema(Of MD).SetSubData("_allowDublicatedBarCode", _allowDublicatedBarCode, _data)
        ' _data now holds the packed text for every listed field and stays on the object after the
        ' save.
        cm.Parameters.AddWithValue("@SUN_DATA", _data)

    End Sub

    ''' <summary>
    ''' Nothing is written when the object is not dirty. Save already rejects that case, so this
    ''' guards direct data-portal calls.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetManager
            Using cn = ctx.Connection
                If MyBase.IsDirty Then
                    ExecuteUpdate(cn)
                End If
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' The update path is the same stored procedure and parameter set as the insert path.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As System.Data.SqlClient.SqlConnection)

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using

    End Sub


    ''' <summary>
    ''' Deleting self reuses the criteria-based delete with this object's own key and _DTB.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_movementType))
    End Sub

    ''' <summary>
    ''' The delete matches the same three key columns that fetch reads, so it removes every row with
    ''' that key under the current _DTB and the MVD tag.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                cm.CommandText = "DELETE SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS"
                ' Nothing in _DTB or in the key is sent as an empty string, in line with the empty
                ' defaults the fields start with.
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@SUN_TB", STR_MVD)
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.MovementType, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Exists answers from MDInfoList.ContainsCode and discards the info it finds. KeyDuplicated,
    ''' by contrast, counts rows in the database directly.
    ''' </summary>
    Public Shared Function Exists(ByVal movementType As String) As Boolean
        Dim info As MDInfo = Nothing
        Return MDInfoList.ContainsCode(movementType, info)
    End Function

    ''' <summary>
    ''' The count is taken for the context's CurrentBECode at call time, because this is a shared
    ''' method with no instance _DTB.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pMvmntType As String) As Boolean

        ' The key is inlined into the SQL text with each single quote doubled; for example, O'K
        ' becomes 'O''K'. A Nothing key is treated as an empty string.
        Dim sScript = <Script>SELECT COUNT(KEY_FIELDS) FROM SSRFMSC WHERE SUN_DB='<%= Context.velvatixContext.CurrentBECode %>' AND SUN_TB='<%= STR_MVD %>' AND KEY_FIELDS='<%= If(pMvmntType, String.Empty).Replace("'", "''") %>'</Script>.Value.Trim
        ' Any count above zero, such as 1 for a single existing row, means the key is taken.
        Return SQLCommander.GetScalarInteger(sScript, "") > 0
    End Function

#End Region


    ''' <summary>
    ''' The IGenPartObject members route generic callers to this class's own clone, fetch, command
    ''' list, names and list query.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneMD(newId)
    End Function

    ''' <summary>
    ''' getBO1 ignores this instance and returns a freshly fetched object for the given id.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' The command set is the shared StandardReferenceCommands, not a list specific to this class.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands
    End Function

    ''' <summary>
    ''' The full type name of the runtime type is returned, so a subclass would report its own name.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return STR_MD
    End Function

    ''' <summary>
    ''' The query list comes from MDInfoList.GetMDInfoList, the same list class that Save
    ''' invalidates and that Exists consults.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList

        Return MDInfoList.GetMDInfoList()
    End Function

End Class
End Namespace
