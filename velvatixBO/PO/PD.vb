' Edits one CSLA business object keyed by a transaction-type code, stored as a single SSRFMSC row
' whose SUN_DB is the context's CurrentBECode, whose SUN_TB is POD and whose KEY_FIELDS is the
' code. All settings live in private string fields. DataPortal_Fetch slices them out of the packed
' SUN_DATA text with ClassSchema(Of PD).GetSubData, and AddInsertParameters hands them back to
' SetSubData before calling one stored procedure that serves both insert and update. Flag
' properties expose "Y"/empty strings as Booleans, and each setter calls PropertyHasChanged only
' on a real change, so CSLA reruns that property's rules. Validation combines schema-driven
' required and regex rules with a check that each value-mapping property names a code held in one
' of the seventeen Cal slots. Save runs all rules, refuses clean or invalid objects, and clears
' the PDInfoList cache before persisting.
Imports Csla
Imports Csla.Validation
Imports Csla.Security
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace PO
    ''' <summary>
    ''' Serializable so CSLA can clone it and move it across the data portal. The IGenPartObject
    ''' members at the end of the class forward id-based calls to GetPD and ClonePD.
    ''' </summary>
    <Serializable()> _
    Public Class PD
        Inherits BusinessBase(Of PD)
        Implements IGenPartObject

        ''' <summary>
        ''' Table code written to SUN_TB. Together with _DTB and the transaction type it forms the
        ''' row filter used by fetch, insert and delete, so rows of other table codes under the same
        ''' key are never touched.
        ''' </summary>
        Public Const SUN_TB As String = "POD"

#Region "Business Methods"

        Private _DTB As String = String.Empty

        ''' <summary>
        ''' Key of the record. Only DataPortal_Create, DataPortal_Fetch and ClonePD assign it, and
        ''' no property setter exists, so the key of a loaded object cannot be edited in place;
        ''' ClonePD is the way to get a copy under another key.
        ''' </summary>
        Private _transType As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _ordRet As String = String.Empty
        Private _ordInvEntry As String = String.Empty
        ''' <summary>
        ''' Flag fields such as this hold "Y" for true and any other text for false. Their
        ''' properties only ever write "Y" or an empty string, and the raw text, not the Boolean, is
        ''' what gets packed into SUN_DATA.
        ''' </summary>
        Private _grn As String = String.Empty
        Private _updateStock As String = String.Empty
        Private _dueDatePerLine As String = String.Empty
        Private _accntPerLine As String = String.Empty
        Private _invAddrCode As String = String.Empty
        Private _manualRef As String = String.Empty
        Private _assetPerLine As String = String.Empty
        Private _directPrint As String = String.Empty
        Private _receiptPerLine As String = String.Empty
        Private _auditDate As String = String.Empty
        Private _poPrefix As String = String.Empty
        Private _poFormat As String = String.Empty
        Private _updateCost As String = String.Empty
        Private _liCommitment As String = String.Empty
        Private _liInventory As String = String.Empty
        Private _liUnapprInv As String = String.Empty
        Private _liApprInv As String = String.Empty
        Private _liCostAdj As String = String.Empty
        Private _overrideBpc As String = String.Empty
        ''' <summary>
        ''' Seventeen calculation-code slots. IsCalCodeDefined indexes the non-empty ones in slot
        ''' order, and the eleven value-mapping fields further down are validated against them.
        ''' </summary>
        Private _cal01 As String = String.Empty
        Private _cal02 As String = String.Empty
        Private _cal03 As String = String.Empty
        Private _cal04 As String = String.Empty
        Private _cal05 As String = String.Empty
        Private _cal06 As String = String.Empty
        Private _cal07 As String = String.Empty
        Private _cal08 As String = String.Empty
        Private _cal09 As String = String.Empty
        Private _cal10 As String = String.Empty
        Private _cal11 As String = String.Empty
        Private _cal12 As String = String.Empty
        Private _cal13 As String = String.Empty
        Private _cal14 As String = String.Empty
        Private _cal15 As String = String.Empty
        Private _cal16 As String = String.Empty
        Private _cal17 As String = String.Empty
        ''' <summary>
        ''' Ten header and ten detail flags, kept as "Y"/empty text like the other flag fields and
        ''' exposed as Boolean properties with read and write authorization checks.
        ''' </summary>
        Private _hAnalM0 As String = String.Empty
        Private _hAnalM1 As String = String.Empty
        Private _hAnalM2 As String = String.Empty
        Private _hAnalM3 As String = String.Empty
        Private _hAnalM4 As String = String.Empty
        Private _hAnalM5 As String = String.Empty
        Private _hAnalM6 As String = String.Empty
        Private _hAnalM7 As String = String.Empty
        Private _hAnalM8 As String = String.Empty
        Private _hAnalM9 As String = String.Empty
        Private _dAnalM0 As String = String.Empty
        Private _dAnalM1 As String = String.Empty
        Private _dAnalM2 As String = String.Empty
        Private _dAnalM3 As String = String.Empty
        Private _dAnalM4 As String = String.Empty
        Private _dAnalM5 As String = String.Empty
        Private _dAnalM6 As String = String.Empty
        Private _dAnalM7 As String = String.Empty
        Private _dAnalM8 As String = String.Empty
        Private _dAnalM9 As String = String.Empty
        Private _data As String = String.Empty
        ''' <summary>
        ''' Per-slot companions to _cal01 through _cal17. They are stored and round-tripped through
        ''' SUN_DATA, but no rule in this class reads them.
        ''' </summary>
        Private _cal01Mode As String = String.Empty
        Private _cal02Mode As String = String.Empty
        Private _cal03Mode As String = String.Empty
        Private _cal04Mode As String = String.Empty
        Private _cal05Mode As String = String.Empty
        Private _cal06Mode As String = String.Empty
        Private _cal07Mode As String = String.Empty
        Private _cal08Mode As String = String.Empty
        Private _cal09Mode As String = String.Empty
        Private _cal10Mode As String = String.Empty
        Private _cal11Mode As String = String.Empty
        Private _cal12Mode As String = String.Empty
        Private _cal13Mode As String = String.Empty
        Private _cal14Mode As String = String.Empty
        Private _cal15Mode As String = String.Empty
        Private _cal16Mode As String = String.Empty
        Private _cal17Mode As String = String.Empty
        ''' <summary>
        ''' Value-mapping fields. Misc_CalCode_Validator is attached to all eleven of these by
        ''' property name, so a non-empty value must equal one of the codes currently held in the
        ''' Cal slots.
        ''' </summary>
        Private _lineValue As String = String.Empty
        Private _budgetValue As String = String.Empty
        Private _matchValue1 As String = String.Empty
        Private _matchValue2 As String = String.Empty
        Private _matchValue3 As String = String.Empty
        Private _matchValue4 As String = String.Empty
        Private _splitValue As String = String.Empty
        Private _expValue As String = String.Empty
        ''' <summary>
        ''' Backing store shared by C1Value and StdValue. Likewise _c2Value backs C2Value and
        ''' LatValue, and _c3Value backs C3Value and AveValue, so writing either name changes both.
        ''' </summary>
        Private _c1Value As String = String.Empty
        Private _c2Value As String = String.Empty
        Private _c3Value As String = String.Empty

        ''' <summary>
        ''' Lookup from calculation code to slot number, rebuilt on each validation. It is not
        ''' serialized, so a clone or an object moved across the data portal starts with none and
        ''' rebuilds it from its own slots.
        ''' </summary>
        <NonSerialized()> _
        Private dic As Dictionary(Of String, Integer)

        ''' <summary>
        ''' Flags TransType to data-bound designers as the primary key and not an identity column.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TransType() As String
            Get
                Return _transType
            End Get
        End Property

        ''' <summary>
        ''' Looks the key up in PDInfoList on every read. Nothing is stored on this object, so the
        ''' result follows whatever that list returns at the time of the call.
        ''' </summary>
        Public ReadOnly Property TransTypeInfo() As velvatix.BO.PO.PDInfo
            Get
                Return velvatix.BO.PO.PDInfoList.GetPDInfo(_transType)
            End Get
        End Property

        ''' <summary>
        ''' Pattern shared by every string property. Nothing becomes an empty string, so the field
        ''' is never null, and PropertyHasChanged runs only when the value differs, which marks the
        ''' object dirty and reruns that property's rules. Equals is case-sensitive, so changing
        ''' "abc" to "ABC" counts as a change.
        ''' </summary>
        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is stored exactly as given, with no trim or case change. Only DataPortal_Fetch
        ''' trims, so trailing spaces set here reach SetSubData on save, and the next fetch returns
        ''' the value trimmed.
        ''' </summary>
        Public Property OrdRet() As String
            Get
                Return _ordRet
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _ordRet.Equals(value) Then
                    _ordRet = value
                    PropertyHasChanged("OrdRet")
                End If
            End Set
        End Property

        Public Property OrdInvEntry() As String
            Get
                Return _ordInvEntry
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _ordInvEntry.Equals(value) Then
                    _ordInvEntry = value
                    PropertyHasChanged("OrdInvEntry")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Pattern shared by every flag property. CanReadProperty and CanWriteProperty with True
        ''' throw when the current user lacks access; the getter maps "Y" to True, and the setter
        ''' acts only when the Boolean differs. Example: a fetched "N" reads False, so setting False
        ''' leaves "N" untouched, while setting True and then False stores an empty string.
        ''' </summary>
        Public Property Grn() As Boolean
            Get
                CanReadProperty("Grn", True)
                Return (_grn = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("Grn", True)
                If ((_grn = "Y") = value) = False Then
                    If value Then _grn = "Y" Else _grn = String.Empty
                    PropertyHasChanged("Grn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Plain text, unlike the Grn flag. Any string is accepted here, including "Y", and only
        ''' schema-driven rules can narrow it.
        ''' </summary>
        Public Property UpdateStock() As String
            Get
                Return _updateStock
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _updateStock.Equals(value) Then
                    _updateStock = value
                    PropertyHasChanged("UpdateStock")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same "Y"/empty mapping and authorization checks as Grn. A stored value other than "Y"
        ''' reads False and is kept as-is until True is set.
        ''' </summary>
        Public Property DueDatePerLine() As Boolean
            Get
                CanReadProperty("DueDatePerLine", True)
                Return (_dueDatePerLine = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DueDatePerLine", True)
                If ((_dueDatePerLine = "Y") = value) = False Then
                    If value Then _dueDatePerLine = "Y" Else _dueDatePerLine = String.Empty
                    PropertyHasChanged("DueDatePerLine")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Free text, although the similar ReceiptPerLine and DueDatePerLine are flags. No rule in
        ''' this class limits its values beyond what the schema field list adds.
        ''' </summary>
        Public Property AccntPerLine() As String
            Get
                Return _accntPerLine
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _accntPerLine.Equals(value) Then
                    _accntPerLine = value
                    PropertyHasChanged("AccntPerLine")
                End If
            End Set
        End Property

        Public Property InvAddrCode() As String
            Get
                Return _invAddrCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _invAddrCode.Equals(value) Then
                    _invAddrCode = value
                    PropertyHasChanged("InvAddrCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Flag with the same mapping as Grn. Setting it raises the change under "ManualRef", so
        ''' only rules registered under that name run.
        ''' </summary>
        Public Property ManualRef() As Boolean
            Get
                CanReadProperty("ManualRef", True)
                Return (_manualRef = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("ManualRef", True)
                If ((_manualRef = "Y") = value) = False Then
                    If value Then _manualRef = "Y" Else _manualRef = String.Empty
                    PropertyHasChanged("ManualRef")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Free text with the shared null-to-empty and change-only behaviour; values are saved
        ''' untrimmed and trimmed on the next fetch.
        ''' </summary>
        Public Property AssetPerLine() As String
            Get
                Return _assetPerLine
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _assetPerLine.Equals(value) Then
                    _assetPerLine = value
                    PropertyHasChanged("AssetPerLine")
                End If
            End Set
        End Property

        Public Property DirectPrint() As String
            Get
                Return _directPrint
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _directPrint.Equals(value) Then
                    _directPrint = value
                    PropertyHasChanged("DirectPrint")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Flag with the same mapping as Grn. The authorization checks use the literal name
        ''' "ReceiptPerLine", so renaming the property means renaming these strings too.
        ''' </summary>
        Public Property ReceiptPerLine() As Boolean
            Get
                CanReadProperty("ReceiptPerLine", True)
                Return (_receiptPerLine = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("ReceiptPerLine", True)
                If ((_receiptPerLine = "Y") = value) = False Then
                    If value Then _receiptPerLine = "Y" Else _receiptPerLine = String.Empty
                    PropertyHasChanged("ReceiptPerLine")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A flag like Grn, "Y" or empty, not a date value; the getter returns True only for an
        ''' exact "Y".
        ''' </summary>
        Public Property AuditDate() As Boolean
            Get
                CanReadProperty("AuditDate", True)
                Return (_auditDate = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("AuditDate", True)
                If ((_auditDate = "Y") = value) = False Then
                    If value Then _auditDate = "Y" Else _auditDate = String.Empty
                    PropertyHasChanged("AuditDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No length or format check is made here. Any required or regex rule for it comes from the
        ''' ClassSchema field list through AddSharedCommonRules.
        ''' </summary>
        Public Property PoPrefix() As String
            Get
                Return _poPrefix
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _poPrefix.Equals(value) Then
                    _poPrefix = value
                    PropertyHasChanged("PoPrefix")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Plain text with the shared setter pattern; an unchanged value raises no change notice
        ''' and leaves IsDirty as it was.
        ''' </summary>
        Public Property PoFormat() As String
            Get
                Return _poFormat
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _poFormat.Equals(value) Then
                    _poFormat = value
                    PropertyHasChanged("PoFormat")
                End If
            End Set
        End Property

        Public Property UpdateCost() As String
            Get
                Return _updateCost
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _updateCost.Equals(value) Then
                    _updateCost = value
                    PropertyHasChanged("UpdateCost")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The five Li* properties are plain text with no rule attached in this class, each packed
        ''' into SUN_DATA under its field name.
        ''' </summary>
        Public Property LiCommitment() As String
            Get
                Return _liCommitment
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _liCommitment.Equals(value) Then
                    _liCommitment = value
                    PropertyHasChanged("LiCommitment")
                End If
            End Set
        End Property

        Public Property LiInventory() As String
            Get
                Return _liInventory
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _liInventory.Equals(value) Then
                    _liInventory = value
                    PropertyHasChanged("LiInventory")
                End If
            End Set
        End Property

        Public Property LiUnapprInv() As String
            Get
                Return _liUnapprInv
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _liUnapprInv.Equals(value) Then
                    _liUnapprInv = value
                    PropertyHasChanged("LiUnapprInv")
                End If
            End Set
        End Property

        Public Property LiApprInv() As String
            Get
                Return _liApprInv
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _liApprInv.Equals(value) Then
                    _liApprInv = value
                    PropertyHasChanged("LiApprInv")
                End If
            End Set
        End Property

        Public Property LiCostAdj() As String
            Get
                Return _liCostAdj
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _liCostAdj.Equals(value) Then
                    _liCostAdj = value
                    PropertyHasChanged("LiCostAdj")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Backed by _overrideBpc, but packed and unpacked under the key "_overrideBPC", which
        ''' differs in case from the field name.
        ''' </summary>
        Public Property OverrideBpc() As String
            Get
                Return _overrideBpc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _overrideBpc.Equals(value) Then
                    _overrideBpc = value
                    PropertyHasChanged("OverrideBpc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing a slot reruns only the rules for Cal01. A mapping property that referred to the
        ''' old code stays marked valid until its own setter runs or all rules are checked again, as
        ''' Save and ClonePD do.
        ''' </summary>
        Public Property Cal01() As String
            Get
                Return _cal01
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal01.Equals(value) Then
                    _cal01 = value
                    PropertyHasChanged("Cal01")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Second slot. If it repeats Cal01's code, IsCalCodeDefined keeps slot 1 for that code,
        ''' and the code is still accepted by the mapping rule.
        ''' </summary>
        Public Property Cal02() As String
            Get
                Return _cal02
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal02.Equals(value) Then
                    _cal02 = value
                    PropertyHasChanged("Cal02")
                End If
            End Set
        End Property

        Public Property Cal03() As String
            Get
                Return _cal03
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal03.Equals(value) Then
                    _cal03 = value
                    PropertyHasChanged("Cal03")
                End If
            End Set
        End Property

        Public Property Cal04() As String
            Get
                Return _cal04
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal04.Equals(value) Then
                    _cal04 = value
                    PropertyHasChanged("Cal04")
                End If
            End Set
        End Property

        Public Property Cal05() As String
            Get
                Return _cal05
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal05.Equals(value) Then
                    _cal05 = value
                    PropertyHasChanged("Cal05")
                End If
            End Set
        End Property

        Public Property Cal06() As String
            Get
                Return _cal06
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal06.Equals(value) Then
                    _cal06 = value
                    PropertyHasChanged("Cal06")
                End If
            End Set
        End Property

        Public Property Cal07() As String
            Get
                Return _cal07
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal07.Equals(value) Then
                    _cal07 = value
                    PropertyHasChanged("Cal07")
                End If
            End Set
        End Property

        Public Property Cal08() As String
            Get
                Return _cal08
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal08.Equals(value) Then
                    _cal08 = value
                    PropertyHasChanged("Cal08")
                End If
            End Set
        End Property

        Public Property Cal09() As String
            Get
                Return _cal09
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal09.Equals(value) Then
                    _cal09 = value
                    PropertyHasChanged("Cal09")
                End If
            End Set
        End Property

        Public Property Cal10() As String
            Get
                Return _cal10
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal10.Equals(value) Then
                    _cal10 = value
                    PropertyHasChanged("Cal10")
                End If
            End Set
        End Property

        Public Property Cal11() As String
            Get
                Return _cal11
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal11.Equals(value) Then
                    _cal11 = value
                    PropertyHasChanged("Cal11")
                End If
            End Set
        End Property

        Public Property Cal12() As String
            Get
                Return _cal12
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal12.Equals(value) Then
                    _cal12 = value
                    PropertyHasChanged("Cal12")
                End If
            End Set
        End Property

        Public Property Cal13() As String
            Get
                Return _cal13
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal13.Equals(value) Then
                    _cal13 = value
                    PropertyHasChanged("Cal13")
                End If
            End Set
        End Property

        Public Property Cal14() As String
            Get
                Return _cal14
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal14.Equals(value) Then
                    _cal14 = value
                    PropertyHasChanged("Cal14")
                End If
            End Set
        End Property

        Public Property Cal15() As String
            Get
                Return _cal15
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal15.Equals(value) Then
                    _cal15 = value
                    PropertyHasChanged("Cal15")
                End If
            End Set
        End Property

        Public Property Cal16() As String
            Get
                Return _cal16
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal16.Equals(value) Then
                    _cal16 = value
                    PropertyHasChanged("Cal16")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Last slot. IsCalCodeDefined gives it number 17 only when its code is not already held by
        ''' an earlier slot.
        ''' </summary>
        Public Property Cal17() As String
            Get
                Return _cal17
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal17.Equals(value) Then
                    _cal17 = value
                    PropertyHasChanged("Cal17")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mode text for slot 1. Setting it does not revalidate the mapping properties, since the
        ''' calculation-code rule looks only at the Cal slots.
        ''' </summary>
        Public Property Cal01Mode() As String
            Get
                Return _cal01Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal01Mode.Equals(value) Then
                    _cal01Mode = value
                    PropertyHasChanged("Cal01Mode")
                End If
            End Set
        End Property

        Public Property Cal02Mode() As String
            Get
                Return _cal02Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal02Mode.Equals(value) Then
                    _cal02Mode = value
                    PropertyHasChanged("Cal02Mode")
                End If
            End Set
        End Property

        Public Property Cal03Mode() As String
            Get
                Return _cal03Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal03Mode.Equals(value) Then
                    _cal03Mode = value
                    PropertyHasChanged("Cal03Mode")
                End If
            End Set
        End Property

        Public Property Cal04Mode() As String
            Get
                Return _cal04Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal04Mode.Equals(value) Then
                    _cal04Mode = value
                    PropertyHasChanged("Cal04Mode")
                End If
            End Set
        End Property

        Public Property Cal05Mode() As String
            Get
                Return _cal05Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal05Mode.Equals(value) Then
                    _cal05Mode = value
                    PropertyHasChanged("Cal05Mode")
                End If
            End Set
        End Property

        Public Property Cal06Mode() As String
            Get
                Return _cal06Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal06Mode.Equals(value) Then
                    _cal06Mode = value
                    PropertyHasChanged("Cal06Mode")
                End If
            End Set
        End Property

        Public Property Cal07Mode() As String
            Get
                Return _cal07Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal07Mode.Equals(value) Then
                    _cal07Mode = value
                    PropertyHasChanged("Cal07Mode")
                End If
            End Set
        End Property

        Public Property Cal08Mode() As String
            Get
                Return _cal08Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal08Mode.Equals(value) Then
                    _cal08Mode = value
                    PropertyHasChanged("Cal08Mode")
                End If
            End Set
        End Property

        Public Property Cal09Mode() As String
            Get
                Return _cal09Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal09Mode.Equals(value) Then
                    _cal09Mode = value
                    PropertyHasChanged("Cal09Mode")
                End If
            End Set
        End Property

        Public Property Cal10Mode() As String
            Get
                Return _cal10Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal10Mode.Equals(value) Then
                    _cal10Mode = value
                    PropertyHasChanged("Cal10Mode")
                End If
            End Set
        End Property

        Public Property Cal11Mode() As String
            Get
                Return _cal11Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal11Mode.Equals(value) Then
                    _cal11Mode = value
                    PropertyHasChanged("Cal11Mode")
                End If
            End Set
        End Property

        Public Property Cal12Mode() As String
            Get
                Return _cal12Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal12Mode.Equals(value) Then
                    _cal12Mode = value
                    PropertyHasChanged("Cal12Mode")
                End If
            End Set
        End Property

        Public Property Cal13Mode() As String
            Get
                Return _cal13Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal13Mode.Equals(value) Then
                    _cal13Mode = value
                    PropertyHasChanged("Cal13Mode")
                End If
            End Set
        End Property

        Public Property Cal14Mode() As String
            Get
                Return _cal14Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal14Mode.Equals(value) Then
                    _cal14Mode = value
                    PropertyHasChanged("Cal14Mode")
                End If
            End Set
        End Property

        Public Property Cal15Mode() As String
            Get
                Return _cal15Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal15Mode.Equals(value) Then
                    _cal15Mode = value
                    PropertyHasChanged("Cal15Mode")
                End If
            End Set
        End Property

        Public Property Cal16Mode() As String
            Get
                Return _cal16Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal16Mode.Equals(value) Then
                    _cal16Mode = value
                    PropertyHasChanged("Cal16Mode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mode text for slot 17, stored and round-tripped like the other mode fields.
        ''' </summary>
        Public Property Cal17Mode() As String
            Get
                Return _cal17Mode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal17Mode.Equals(value) Then
                    _cal17Mode = value
                    PropertyHasChanged("Cal17Mode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Header flag with the same "Y"/empty mapping and authorization checks as Grn.
        ''' </summary>
        Public Property HAnalM0() As Boolean
            Get
                CanReadProperty("HAnalM0", True)
                Return (_hAnalM0 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM0", True)
                If ((_hAnalM0 = "Y") = value) = False Then
                    If value Then _hAnalM0 = "Y" Else _hAnalM0 = String.Empty
                    PropertyHasChanged("HAnalM0")
                End If
            End Set
        End Property

        Public Property HAnalM1() As Boolean
            Get
                CanReadProperty("HAnalM1", True)
                Return (_hAnalM1 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM1", True)
                If ((_hAnalM1 = "Y") = value) = False Then
                    If value Then _hAnalM1 = "Y" Else _hAnalM1 = String.Empty
                    PropertyHasChanged("HAnalM1")
                End If
            End Set
        End Property

        Public Property HAnalM2() As Boolean
            Get
                CanReadProperty("HAnalM2", True)
                Return (_hAnalM2 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM2", True)
                If ((_hAnalM2 = "Y") = value) = False Then
                    If value Then _hAnalM2 = "Y" Else _hAnalM2 = String.Empty
                    PropertyHasChanged("HAnalM2")
                End If
            End Set
        End Property

        Public Property HAnalM3() As Boolean
            Get
                CanReadProperty("HAnalM3", True)
                Return (_hAnalM3 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM3", True)
                If ((_hAnalM3 = "Y") = value) = False Then
                    If value Then _hAnalM3 = "Y" Else _hAnalM3 = String.Empty
                    PropertyHasChanged("HAnalM3")
                End If
            End Set
        End Property

        Public Property HAnalM4() As Boolean
            Get
                CanReadProperty("HAnalM4", True)
                Return (_hAnalM4 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM4", True)
                If ((_hAnalM4 = "Y") = value) = False Then
                    If value Then _hAnalM4 = "Y" Else _hAnalM4 = String.Empty
                    PropertyHasChanged("HAnalM4")
                End If
            End Set
        End Property

        Public Property HAnalM5() As Boolean
            Get
                CanReadProperty("HAnalM5", True)
                Return (_hAnalM5 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM5", True)
                If ((_hAnalM5 = "Y") = value) = False Then
                    If value Then _hAnalM5 = "Y" Else _hAnalM5 = String.Empty
                    PropertyHasChanged("HAnalM5")
                End If
            End Set
        End Property

        Public Property HAnalM6() As Boolean
            Get
                CanReadProperty("HAnalM6", True)
                Return (_hAnalM6 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM6", True)
                If ((_hAnalM6 = "Y") = value) = False Then
                    If value Then _hAnalM6 = "Y" Else _hAnalM6 = String.Empty
                    PropertyHasChanged("HAnalM6")
                End If
            End Set
        End Property

        Public Property HAnalM7() As Boolean
            Get
                CanReadProperty("HAnalM7", True)
                Return (_hAnalM7 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM7", True)
                If ((_hAnalM7 = "Y") = value) = False Then
                    If value Then _hAnalM7 = "Y" Else _hAnalM7 = String.Empty
                    PropertyHasChanged("HAnalM7")
                End If
            End Set
        End Property

        Public Property HAnalM8() As Boolean
            Get
                CanReadProperty("HAnalM8", True)
                Return (_hAnalM8 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM8", True)
                If ((_hAnalM8 = "Y") = value) = False Then
                    If value Then _hAnalM8 = "Y" Else _hAnalM8 = String.Empty
                    PropertyHasChanged("HAnalM8")
                End If
            End Set
        End Property

        Public Property HAnalM9() As Boolean
            Get
                CanReadProperty("HAnalM9", True)
                Return (_hAnalM9 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM9", True)
                If ((_hAnalM9 = "Y") = value) = False Then
                    If value Then _hAnalM9 = "Y" Else _hAnalM9 = String.Empty
                    PropertyHasChanged("HAnalM9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Detail flag with the same mapping as the header flags. Its authorization name is the
        ''' literal "DAnalM0".
        ''' </summary>
        Public Property DAnalM0() As Boolean
            Get
                CanReadProperty("DAnalM0", True)
                Return (_dAnalM0 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM0", True)
                If ((_dAnalM0 = "Y") = value) = False Then
                    If value Then _dAnalM0 = "Y" Else _dAnalM0 = String.Empty
                    PropertyHasChanged("DAnalM0")
                End If
            End Set
        End Property

        Public Property DAnalM1() As Boolean
            Get
                CanReadProperty("DAnalM1", True)
                Return (_dAnalM1 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM1", True)
                If ((_dAnalM1 = "Y") = value) = False Then
                    If value Then _dAnalM1 = "Y" Else _dAnalM1 = String.Empty
                    PropertyHasChanged("DAnalM1")
                End If
            End Set
        End Property

        Public Property DAnalM2() As Boolean
            Get
                CanReadProperty("DAnalM2", True)
                Return (_dAnalM2 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM2", True)
                If ((_dAnalM2 = "Y") = value) = False Then
                    If value Then _dAnalM2 = "Y" Else _dAnalM2 = String.Empty
                    PropertyHasChanged("DAnalM2")
                End If
            End Set
        End Property

        Public Property DAnalM3() As Boolean
            Get
                CanReadProperty("DAnalM3", True)
                Return (_dAnalM3 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM3", True)
                If ((_dAnalM3 = "Y") = value) = False Then
                    If value Then _dAnalM3 = "Y" Else _dAnalM3 = String.Empty
                    PropertyHasChanged("DAnalM3")
                End If
            End Set
        End Property

        Public Property DAnalM4() As Boolean
            Get
                CanReadProperty("DAnalM4", True)
                Return (_dAnalM4 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM4", True)
                If ((_dAnalM4 = "Y") = value) = False Then
                    If value Then _dAnalM4 = "Y" Else _dAnalM4 = String.Empty
                    PropertyHasChanged("DAnalM4")
                End If
            End Set
        End Property

        Public Property DAnalM5() As Boolean
            Get
                CanReadProperty("DAnalM5", True)
                Return (_dAnalM5 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM5", True)
                If ((_dAnalM5 = "Y") = value) = False Then
                    If value Then _dAnalM5 = "Y" Else _dAnalM5 = String.Empty
                    PropertyHasChanged("DAnalM5")
                End If
            End Set
        End Property

        Public Property DAnalM6() As Boolean
            Get
                CanReadProperty("DAnalM6", True)
                Return (_dAnalM6 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM6", True)
                If ((_dAnalM6 = "Y") = value) = False Then
                    If value Then _dAnalM6 = "Y" Else _dAnalM6 = String.Empty
                    PropertyHasChanged("DAnalM6")
                End If
            End Set
        End Property

        Public Property DAnalM7() As Boolean
            Get
                CanReadProperty("DAnalM7", True)
                Return (_dAnalM7 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM7", True)
                If ((_dAnalM7 = "Y") = value) = False Then
                    If value Then _dAnalM7 = "Y" Else _dAnalM7 = String.Empty
                    PropertyHasChanged("DAnalM7")
                End If
            End Set
        End Property

        Public Property DAnalM8() As Boolean
            Get
                CanReadProperty("DAnalM8", True)
                Return (_dAnalM8 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM8", True)
                If ((_dAnalM8 = "Y") = value) = False Then
                    If value Then _dAnalM8 = "Y" Else _dAnalM8 = String.Empty
                    PropertyHasChanged("DAnalM8")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Last detail flag. Like the others it is packed into SUN_DATA under its field name
        ''' "_dAnalM9".
        ''' </summary>
        Public Property DAnalM9() As Boolean
            Get
                CanReadProperty("DAnalM9", True)
                Return (_dAnalM9 = "Y")
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM9", True)
                If ((_dAnalM9 = "Y") = value) = False Then
                    If value Then _dAnalM9 = "Y" Else _dAnalM9 = String.Empty
                    PropertyHasChanged("DAnalM9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A rule-checked property. PropertyHasChanged reruns Misc_CalCode_Validator, which
        ''' rebuilds the slot lookup and accepts the value only if it matches a Cal slot. Example:
        ''' with Cal01 = "A", setting "A" passes and "a" fails, because matching is case-sensitive;
        ''' setting an empty string always passes.
        ''' </summary>
        Public Property LineValue() As String
            Get
                Return _lineValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _lineValue.Equals(value) Then
                    _lineValue = value
                    PropertyHasChanged("LineValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked like LineValue. A failure adds a broken rule with the localized message,
        ''' but the value is still stored.
        ''' </summary>
        Public Property BudgetValue() As String
            Get
                Return _budgetValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _budgetValue.Equals(value) Then
                    _budgetValue = value
                    PropertyHasChanged("BudgetValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' First of four match mappings, each rule-checked like LineValue. Two mappings may name
        ''' the same code; no rule requires them to differ.
        ''' </summary>
        Public Property MatchValue1() As String
            Get
                Return _matchValue1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _matchValue1.Equals(value) Then
                    _matchValue1 = value
                    PropertyHasChanged("MatchValue1")
                End If
            End Set
        End Property

        Public Property MatchValue2() As String
            Get
                Return _matchValue2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _matchValue2.Equals(value) Then
                    _matchValue2 = value
                    PropertyHasChanged("MatchValue2")
                End If
            End Set
        End Property

        Public Property MatchValue3() As String
            Get
                Return _matchValue3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _matchValue3.Equals(value) Then
                    _matchValue3 = value
                    PropertyHasChanged("MatchValue3")
                End If
            End Set
        End Property

        Public Property MatchValue4() As String
            Get
                Return _matchValue4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _matchValue4.Equals(value) Then
                    _matchValue4 = value
                    PropertyHasChanged("MatchValue4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked mapping. Fetch reads it from the "_splitValue" slice of SUN_DATA and trims
        ''' it.
        ''' </summary>
        Public Property SplitValue() As String
            Get
                Return _splitValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _splitValue.Equals(value) Then
                    _splitValue = value
                    PropertyHasChanged("SplitValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked mapping with the shared null-to-empty setter.
        ''' </summary>
        Public Property ExpValue() As String
            Get
                Return _expValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _expValue.Equals(value) Then
                    _expValue = value
                    PropertyHasChanged("ExpValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked through the name "C1Value". Setting it also changes what StdValue returns,
        ''' because both read _c1Value.
        ''' </summary>
        Public Property C1Value() As String
            Get
                Return _c1Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c1Value.Equals(value) Then
                    _c1Value = value
                    PropertyHasChanged("C1Value")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes _c1Value, the same field as C1Value. The change notice names StdValue,
        ''' which has no rule attached, so the calculation-code rule on C1Value runs only when
        ''' C1Value itself is set or all rules are checked.
        ''' </summary>
        Public Property StdValue() As String
            Get
                Return _c1Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c1Value.Equals(value) Then
                    _c1Value = value
                    PropertyHasChanged("StdValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked through the name "C2Value". It shares _c2Value with LatValue.
        ''' </summary>
        Public Property C2Value() As String
            Get
                Return _c2Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c2Value.Equals(value) Then
                    _c2Value = value
                    PropertyHasChanged("C2Value")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Alias over _c2Value. The notice names LatValue, which has no rule, so the C2Value rule
        ''' is not rerun by this setter.
        ''' </summary>
        Public Property LatValue() As String
            Get
                Return _c2Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c2Value.Equals(value) Then
                    _c2Value = value
                    PropertyHasChanged("LatValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Rule-checked through the name "C3Value". It shares _c3Value with AveValue.
        ''' </summary>
        Public Property C3Value() As String
            Get
                Return _c3Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c3Value.Equals(value) Then
                    _c3Value = value
                    PropertyHasChanged("C3Value")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Alias over _c3Value. As with StdValue, only Save, ClonePD or setting C3Value reruns the
        ''' calculation-code rule for this value.
        ''' </summary>
        Public Property AveValue() As String
            Get
                Return _c3Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _c3Value.Equals(value) Then
                    _c3Value = value
                    PropertyHasChanged("AveValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CSLA's base class uses this as the object's identity. It is the key string, which stays
        ''' empty for an object made by BlankPD or by a fetch that found no row.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _transType
        End Function

        ''' <summary>
        ''' Builds a code-to-slot map from the seventeen Cal fields in slot order and tests
        ''' membership. Empty slots are skipped, and a repeated code keeps its first slot number.
        ''' Example: Cal01 = "A", Cal02 = "", Cal03 = "B", Cal04 = "A" gives {A:1, B:3}, so "B"
        ''' returns True and "C" returns False. The default comparer makes the lookup exact and
        ''' case-sensitive.
        ''' </summary>
        Private Function IsCalCodeDefined(ByVal pCalCode As String) As Boolean
            ' Created on first use and again after clone or deserialization, because the field is
            ' not serialized. It is emptied on every call so it reflects the current slots.
            If dic Is Nothing Then
                dic = New Dictionary(Of String, Integer)()
            Else
                dic.Clear()
            End If
            ' The ContainsKey guard keeps Dictionary.Add from throwing on a duplicate code
            ' that repeats in another slot.
            If Not String.IsNullOrEmpty(_cal01) AndAlso Not dic.ContainsKey(_cal01) Then
                dic.Add(_cal01, 1)
            End If
            If Not String.IsNullOrEmpty(_cal02) AndAlso Not dic.ContainsKey(_cal02) Then
                dic.Add(_cal02, 2)
            End If
            If Not String.IsNullOrEmpty(_cal03) AndAlso Not dic.ContainsKey(_cal03) Then
                dic.Add(_cal03, 3)
            End If
            If Not String.IsNullOrEmpty(_cal04) AndAlso Not dic.ContainsKey(_cal04) Then
                dic.Add(_cal04, 4)
            End If
            If Not String.IsNullOrEmpty(_cal05) AndAlso Not dic.ContainsKey(_cal05) Then
                dic.Add(_cal05, 5)
            End If
            If Not String.IsNullOrEmpty(_cal06) AndAlso Not dic.ContainsKey(_cal06) Then
                dic.Add(_cal06, 6)
            End If
            If Not String.IsNullOrEmpty(_cal07) AndAlso Not dic.ContainsKey(_cal07) Then
                dic.Add(_cal07, 7)
            End If
            If Not String.IsNullOrEmpty(_cal08) AndAlso Not dic.ContainsKey(_cal08) Then
                dic.Add(_cal08, 8)
            End If
            If Not String.IsNullOrEmpty(_cal09) AndAlso Not dic.ContainsKey(_cal09) Then
                dic.Add(_cal09, 9)
            End If
            If Not String.IsNullOrEmpty(_cal10) AndAlso Not dic.ContainsKey(_cal10) Then
                dic.Add(_cal10, 10)
            End If
            If Not String.IsNullOrEmpty(_cal11) AndAlso Not dic.ContainsKey(_cal11) Then
                dic.Add(_cal11, 11)
            End If
            If Not String.IsNullOrEmpty(_cal12) AndAlso Not dic.ContainsKey(_cal12) Then
                dic.Add(_cal12, 12)
            End If
            If Not String.IsNullOrEmpty(_cal13) AndAlso Not dic.ContainsKey(_cal13) Then
                dic.Add(_cal13, 13)
            End If
            If Not String.IsNullOrEmpty(_cal14) AndAlso Not dic.ContainsKey(_cal14) Then
                dic.Add(_cal14, 14)
            End If
            If Not String.IsNullOrEmpty(_cal15) AndAlso Not dic.ContainsKey(_cal15) Then
                dic.Add(_cal15, 15)
            End If
            If Not String.IsNullOrEmpty(_cal16) AndAlso Not dic.ContainsKey(_cal16) Then
                dic.Add(_cal16, 16)
            End If
            If Not String.IsNullOrEmpty(_cal17) AndAlso Not dic.ContainsKey(_cal17) Then
                dic.Add(_cal17, 17)
            End If
            ' Only membership is used; the slot numbers stored as values are not read anywhere in
            ' this class.
            Return dic.ContainsKey(pCalCode)
        End Function

        ''' <summary>
        ''' Rule attached by name to the eleven value-mapping properties. It reads the current value
        ''' late-bound with CallByName using e.PropertyName, so it only works for names that are
        ''' real readable properties of PD; any other name raises an error at run time. An empty
        ''' value is accepted, and otherwise the offending code is formatted into a localized
        ''' message.
        ''' </summary>
        Private Shared Function Misc_CalCode_Validator(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            ' The properties never return Nothing, because their setters coerce it to an empty
            ' string, and IsNullOrEmpty covers either case anyway.
            Dim calCode As String = CStr(CallByName(target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(calCode) Then
                Return True
            End If
            ' The cast holds because the rule is Private, so only PD can register it. Each call
            ' rebuilds the lookup, so the answer always reflects the slots at the moment the rule
            ' runs.
            If CType(target, PD).IsCalCodeDefined(calCode) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("Calculation code {0} is not used within this transaction type"), calCode)
                Return False
            End If
        End Function

        ''' <summary>
        ''' The names passed here must match the property names exactly, because CSLA runs rules by
        ''' the string given to PropertyHasChanged. The alias properties StdValue, LatValue and
        ''' AveValue are not registered.
        ''' </summary>
        Private Sub AddSharedCustomRules()
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "MatchValue1")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "MatchValue2")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "MatchValue3")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "MatchValue4")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "LineValue")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "BudgetValue")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "SplitValue")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "ExpValue")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "C1Value")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "C2Value")
            ValidationRules.AddRule(AddressOf Misc_CalCode_Validator, "C3Value")
        End Sub

        ''' <summary>
        ''' Builds rules from ClassSchema(Of PD)._fieldList. A Required field gets StringRequired,
        ''' and a field with a RegexPattern gets RegExMatch, both keyed by FieldName. A field may
        ''' get both rules, and one with neither gets none. FieldName has to name a readable
        ''' property for these rules to find the value.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            For Each field As ClassField In ClassSchema(Of PD)._fieldList
                If field.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName)
                End If
                If Not String.IsNullOrEmpty(field.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rules are added in this order: schema rules, then calculation-code rules, then anything
        ''' the base class adds.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            AddSharedCustomRules()
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Private, so instances come only from BlankPD or the data portal. It captures the
        ''' context's CurrentBECode, so the context in effect at construction decides which rows
        ''' this object touches.
        ''' </summary>
        Private Sub New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Builds an instance without the data portal. No key is set, DataPortal_Create does not
        ''' run and no rules are checked, so the object reports no broken rules yet.
        ''' </summary>
        Public Shared Function BlankPD() As Object
            Return New PD()
        End Function

        ''' <summary>
        ''' Goes through the data portal, so DataPortal_Create sets the key and runs all rules.
        ''' Nothing is read from the database, so a code that already exists is not detected here;
        ''' Exists answers that.
        ''' </summary>
        Public Shared Function NewPD(ByVal transType As String) As PD
            Return DataPortal.Create(Of PD)(New Criteria(transType))
        End Function

        ''' <summary>
        ''' Id-based alias that simply forwards to NewPD.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As PD
            Return NewPD(ID)
        End Function

        ''' <summary>
        ''' Fetches through the data portal. If no row matches, the object comes back with empty
        ''' fields and an empty TransType, not an error.
        ''' </summary>
        Public Shared Function GetPD(ByVal transType As String) As PD
            Return DataPortal.Fetch(Of PD)(New Criteria(transType))
        End Function

        ''' <summary>
        ''' Id-based alias that simply forwards to GetPD.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As PD
            Return GetPD(ID)
        End Function

        ''' <summary>
        ''' Deletes by key without loading the object. The _DTB used is that of the fresh instance
        ''' the data portal builds, so rows for the key under the current context's code are
        ''' removed.
        ''' </summary>
        Public Shared Sub DeletePD(ByVal transType As String)
            DataPortal.Delete(New Criteria(transType))
        End Sub

        Public Overrides Function Save() As PD
            ' Runs every rule first, so results left stale by earlier edits, such as a mapping
            ' whose Cal slot has since changed, are refreshed before the checks below.
            ValidationRules.CheckRules()
            ' A clean object throws a ValidationException with the localized NOTDIRTY text instead
            ' of silently returning itself.
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            ' Reached only when the object is dirty. An object with broken rules fails here, and
            ' the INVALID text is formatted with the localized name "PD".
            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PD")))
            End If
            ' The cache is cleared before MyBase.Save, so it is cleared even when the database
            ' write then fails.
            PDInfoList.InvalidateCache()
            ' CSLA returns the saved object from the data portal; callers must switch to the
            ' returned instance.
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Deep-copies this object through CSLA's Clone, gives the copy the new key, marks it new
        ''' and therefore dirty, then reruns all rules. Because MarkNew makes it dirty, the copy can
        ''' be saved at once without tripping NOTDIRTY. The source object is left unchanged.
        ''' </summary>
        Public Function ClonePD(ByVal transType As String) As PD
            Dim newObj As PD = Clone()
            newObj._transType = transType
            newObj.MarkNew()
            newObj.ValidationRules.CheckRules()
            Return newObj
        End Function


#End Region

#Region "Criteria"

        ''' <summary>
        ''' Serializable carrier of the key for data-portal calls. CSLA picks the DataPortal_Create,
        ''' DataPortal_Fetch or DataPortal_Delete overload by this parameter type.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public TransType As String
            Public Sub New(ByVal transType As String)
                Me.TransType = transType
            End Sub
        End Class

#End Region

#Region "Data Access"

        ''' <summary>
        ''' RunLocal keeps creation on the client. It only stores the key and checks rules, with no
        ''' database access.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _transType = criteria.TransType
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Reads at most one row, through Take(1), matching _DTB, table code POD and the key, then
        ''' slices SUN_DATA into fields by name through ClassSchema(Of PD).GetSubData. With no
        ''' matching row the loop never runs and the fields keep their empty defaults.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim result = (From ent In ctx.DataContext.SSRFMSCs _
                         Where ent.SUN_DB = _DTB AndAlso ent.SUN_TB = PD.SUN_TB _
                         AndAlso ent.KEY_FIELDS = criteria.TransType).Take(1)
                For Each entTem As SSRFMSC In result
                    ' The key comes from KEY_FIELDS, not from SUN_DATA, even though save also
                    ' writes _transType into the packed text.
                    _transType = entTem.KEY_FIELDS.Trim()
                    ' The full text is kept for the next save. Each slice below is trimmed on both
                    ' sides, so leading spaces in stored values are dropped.
                    _data = entTem.SUN_DATA.TrimEnd()
                    _descriptn = ClassSchema(Of PD).GetSubData("_descriptn", _data).Trim()
                    _ordRet = ClassSchema(Of PD).GetSubData("_ordRet", _data).Trim()
                    _ordInvEntry = ClassSchema(Of PD).GetSubData("_ordInvEntry", _data).Trim()
                    _grn = ClassSchema(Of PD).GetSubData("_grn", _data).Trim()
                    _updateStock = ClassSchema(Of PD).GetSubData("_updateStock", _data).Trim()
                    _dueDatePerLine = ClassSchema(Of PD).GetSubData("_dueDatePerLine", _data).Trim()
                    _accntPerLine = ClassSchema(Of PD).GetSubData("_accntPerLine", _data).Trim()
                    _invAddrCode = ClassSchema(Of PD).GetSubData("_invAddrCode", _data).Trim()
                    _manualRef = ClassSchema(Of PD).GetSubData("_manualRef", _data).Trim()
                    _assetPerLine = ClassSchema(Of PD).GetSubData("_assetPerLine", _data).Trim()
                    _directPrint = ClassSchema(Of PD).GetSubData("_directPrint", _data).Trim()
                    _receiptPerLine = ClassSchema(Of PD).GetSubData("_receiptPerLine", _data).Trim()
                    _auditDate = ClassSchema(Of PD).GetSubData("_auditDate", _data).Trim()
                    _poPrefix = ClassSchema(Of PD).GetSubData("_poPrefix", _data).Trim()
                    _poFormat = ClassSchema(Of PD).GetSubData("_poFormat", _data).Trim()
                    _updateCost = ClassSchema(Of PD).GetSubData("_updateCost", _data).Trim()
                    _liCommitment = ClassSchema(Of PD).GetSubData("_liCommitment", _data).Trim()
                    _liInventory = ClassSchema(Of PD).GetSubData("_liInventory", _data).Trim()
                    _liUnapprInv = ClassSchema(Of PD).GetSubData("_liUnapprInv", _data).Trim()
                    _liApprInv = ClassSchema(Of PD).GetSubData("_liApprInv", _data).Trim()
                    _liCostAdj = ClassSchema(Of PD).GetSubData("_liCostAdj", _data).Trim()
                    ' The schema key is "_overrideBPC", not the field's own spelling.
                    ' AddInsertParameters uses the same key, so both must change together.
                    _overrideBpc = ClassSchema(Of PD).GetSubData("_overrideBPC", _data).Trim()
                    _cal01 = ClassSchema(Of PD).GetSubData("_cal01", _data).Trim()
                    _cal02 = ClassSchema(Of PD).GetSubData("_cal02", _data).Trim()
                    _cal03 = ClassSchema(Of PD).GetSubData("_cal03", _data).Trim()
                    _cal04 = ClassSchema(Of PD).GetSubData("_cal04", _data).Trim()
                    _cal05 = ClassSchema(Of PD).GetSubData("_cal05", _data).Trim()
                    _cal06 = ClassSchema(Of PD).GetSubData("_cal06", _data).Trim()
                    _cal07 = ClassSchema(Of PD).GetSubData("_cal07", _data).Trim()
                    _cal08 = ClassSchema(Of PD).GetSubData("_cal08", _data).Trim()
                    _cal09 = ClassSchema(Of PD).GetSubData("_cal09", _data).Trim()
                    _cal10 = ClassSchema(Of PD).GetSubData("_cal10", _data).Trim()
                    _cal11 = ClassSchema(Of PD).GetSubData("_cal11", _data).Trim()
                    _cal12 = ClassSchema(Of PD).GetSubData("_cal12", _data).Trim()
                    _cal13 = ClassSchema(Of PD).GetSubData("_cal13", _data).Trim()
                    _cal14 = ClassSchema(Of PD).GetSubData("_cal14", _data).Trim()
                    _cal15 = ClassSchema(Of PD).GetSubData("_cal15", _data).Trim()
                    _cal16 = ClassSchema(Of PD).GetSubData("_cal16", _data).Trim()
                    _cal17 = ClassSchema(Of PD).GetSubData("_cal17", _data).Trim()
                    _cal01Mode = ClassSchema(Of PD).GetSubData("_cal01Mode", _data).Trim()
                    _cal02Mode = ClassSchema(Of PD).GetSubData("_cal02Mode", _data).Trim()
                    _cal03Mode = ClassSchema(Of PD).GetSubData("_cal03Mode", _data).Trim()
                    _cal04Mode = ClassSchema(Of PD).GetSubData("_cal04Mode", _data).Trim()
                    _cal05Mode = ClassSchema(Of PD).GetSubData("_cal05Mode", _data).Trim()
                    _cal06Mode = ClassSchema(Of PD).GetSubData("_cal06Mode", _data).Trim()
                    _cal07Mode = ClassSchema(Of PD).GetSubData("_cal07Mode", _data).Trim()
                    _cal08Mode = ClassSchema(Of PD).GetSubData("_cal08Mode", _data).Trim()
                    _cal09Mode = ClassSchema(Of PD).GetSubData("_cal09Mode", _data).Trim()
                    _cal10Mode = ClassSchema(Of PD).GetSubData("_cal10Mode", _data).Trim()
                    _cal11Mode = ClassSchema(Of PD).GetSubData("_cal11Mode", _data).Trim()
                    _cal12Mode = ClassSchema(Of PD).GetSubData("_cal12Mode", _data).Trim()
                    _cal13Mode = ClassSchema(Of PD).GetSubData("_cal13Mode", _data).Trim()
                    _cal14Mode = ClassSchema(Of PD).GetSubData("_cal14Mode", _data).Trim()
                    _cal15Mode = ClassSchema(Of PD).GetSubData("_cal15Mode", _data).Trim()
                    _cal16Mode = ClassSchema(Of PD).GetSubData("_cal16Mode", _data).Trim()
                    _cal17Mode = ClassSchema(Of PD).GetSubData("_cal17Mode", _data).Trim()
                    _hAnalM0 = ClassSchema(Of PD).GetSubData("_hAnalM0", _data).Trim()
                    _hAnalM1 = ClassSchema(Of PD).GetSubData("_hAnalM1", _data).Trim()
                    _hAnalM2 = ClassSchema(Of PD).GetSubData("_hAnalM2", _data).Trim()
                    _hAnalM3 = ClassSchema(Of PD).GetSubData("_hAnalM3", _data).Trim()
                    _hAnalM4 = ClassSchema(Of PD).GetSubData("_hAnalM4", _data).Trim()
                    _hAnalM5 = ClassSchema(Of PD).GetSubData("_hAnalM5", _data).Trim()
                    _hAnalM6 = ClassSchema(Of PD).GetSubData("_hAnalM6", _data).Trim()
                    _hAnalM7 = ClassSchema(Of PD).GetSubData("_hAnalM7", _data).Trim()
                    _hAnalM8 = ClassSchema(Of PD).GetSubData("_hAnalM8", _data).Trim()
                    _hAnalM9 = ClassSchema(Of PD).GetSubData("_hAnalM9", _data).Trim()
                    _dAnalM0 = ClassSchema(Of PD).GetSubData("_dAnalM0", _data).Trim()
                    _dAnalM1 = ClassSchema(Of PD).GetSubData("_dAnalM1", _data).Trim()
                    _dAnalM2 = ClassSchema(Of PD).GetSubData("_dAnalM2", _data).Trim()
                    _dAnalM3 = ClassSchema(Of PD).GetSubData("_dAnalM3", _data).Trim()
                    _dAnalM4 = ClassSchema(Of PD).GetSubData("_dAnalM4", _data).Trim()
                    _dAnalM5 = ClassSchema(Of PD).GetSubData("_dAnalM5", _data).Trim()
                    _dAnalM6 = ClassSchema(Of PD).GetSubData("_dAnalM6", _data).Trim()
                    _dAnalM7 = ClassSchema(Of PD).GetSubData("_dAnalM7", _data).Trim()
                    _dAnalM8 = ClassSchema(Of PD).GetSubData("_dAnalM8", _data).Trim()
                    _dAnalM9 = ClassSchema(Of PD).GetSubData("_dAnalM9", _data).Trim()
                    ' Names passed to GetSubData must match those passed to SetSubData in
                    ' AddInsertParameters; a field added to one list and not the other is lost on
                    ' the round trip.
                    _lineValue = ClassSchema(Of PD).GetSubData("_lineValue", _data).Trim()
                    _budgetValue = ClassSchema(Of PD).GetSubData("_budgetValue", _data).Trim()
                    _matchValue1 = ClassSchema(Of PD).GetSubData("_matchValue1", _data).Trim()
                    _matchValue2 = ClassSchema(Of PD).GetSubData("_matchValue2", _data).Trim()
                    _matchValue3 = ClassSchema(Of PD).GetSubData("_matchValue3", _data).Trim()
                    _matchValue4 = ClassSchema(Of PD).GetSubData("_matchValue4", _data).Trim()
                    _splitValue = ClassSchema(Of PD).GetSubData("_splitValue", _data).Trim()
                    _expValue = ClassSchema(Of PD).GetSubData("_expValue", _data).Trim()
                    _splitValue = ClassSchema(Of PD).GetSubData("_splitValue", _data).Trim()
                    _c1Value = ClassSchema(Of PD).GetSubData("_c1Value", _data).Trim()
                    _c2Value = ClassSchema(Of PD).GetSubData("_c2Value", _data).Trim()
                    _c3Value = ClassSchema(Of PD).GetSubData("_c3Value", _data).Trim()
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Opens a connection through ConnectionManager, and the Using disposes the manager once
        ''' the stored procedure has run.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                ExecuteInsert(cm.Connection)
            End Using
        End Sub

        ''' <summary>
        ''' Runs the stored procedure with the parameters AddInsertParameters builds; the
        ''' affected-row count from ExecuteNonQuery is not checked.
        ''' </summary>
        Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = System.Data.CommandType.StoredProcedure
                cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@SUN_TB", SUN_TB)
            cm.Parameters.AddWithValue("@KEY_FIELDS", _transType)
            cm.Parameters.AddWithValue("@LOOKUP", _transType)
            cm.Parameters.AddWithValue("@UPDATED", New velvatix.Helper.SmartDate(Today).DBValue)
            ' _transType goes into the packed text as well, although DataPortal_Fetch takes the
            ' key from KEY_FIELDS.
            ClassSchema(Of PD).SetSubData("_transType", _transType, _data)
            ClassSchema(Of PD).SetSubData("_descriptn", _descriptn, _data)
            ClassSchema(Of PD).SetSubData("_ordRet", _ordRet, _data)
            ClassSchema(Of PD).SetSubData("_ordInvEntry", _ordInvEntry, _data)
            ClassSchema(Of PD).SetSubData("_grn", _grn, _data)
            ClassSchema(Of PD).SetSubData("_updateStock", _updateStock, _data)
            ClassSchema(Of PD).SetSubData("_dueDatePerLine", _dueDatePerLine, _data)
            ClassSchema(Of PD).SetSubData("_accntPerLine", _accntPerLine, _data)
            ClassSchema(Of PD).SetSubData("_invAddrCode", _invAddrCode, _data)
            ClassSchema(Of PD).SetSubData("_manualRef", _manualRef, _data)
            ClassSchema(Of PD).SetSubData("_assetPerLine", _assetPerLine, _data)
            ClassSchema(Of PD).SetSubData("_directPrint", _directPrint, _data)
            ClassSchema(Of PD).SetSubData("_receiptPerLine", _receiptPerLine, _data)
            ClassSchema(Of PD).SetSubData("_auditDate", _auditDate, _data)
            ClassSchema(Of PD).SetSubData("_poPrefix", _poPrefix, _data)
            ClassSchema(Of PD).SetSubData("_poFormat", _poFormat, _data)
            ClassSchema(Of PD).SetSubData("_updateCost", _updateCost, _data)
            ClassSchema(Of PD).SetSubData("_liCommitment", _liCommitment, _data)
            ClassSchema(Of PD).SetSubData("_liInventory", _liInventory, _data)
            ClassSchema(Of PD).SetSubData("_liUnapprInv", _liUnapprInv, _data)
            ClassSchema(Of PD).SetSubData("_liApprInv", _liApprInv, _data)
            ClassSchema(Of PD).SetSubData("_liCostAdj", _liCostAdj, _data)
            ' Uses the same "_overrideBPC" spelling as DataPortal_Fetch.
            ClassSchema(Of PD).SetSubData("_overrideBPC", _overrideBpc, _data)
            ClassSchema(Of PD).SetSubData("_cal01", _cal01, _data)
            ClassSchema(Of PD).SetSubData("_cal02", _cal02, _data)
            ClassSchema(Of PD).SetSubData("_cal03", _cal03, _data)
            ClassSchema(Of PD).SetSubData("_cal04", _cal04, _data)
            ClassSchema(Of PD).SetSubData("_cal05", _cal05, _data)
            ClassSchema(Of PD).SetSubData("_cal06", _cal06, _data)
            ClassSchema(Of PD).SetSubData("_cal07", _cal07, _data)
            ClassSchema(Of PD).SetSubData("_cal08", _cal08, _data)
            ClassSchema(Of PD).SetSubData("_cal09", _cal09, _data)
            ClassSchema(Of PD).SetSubData("_cal10", _cal10, _data)
            ClassSchema(Of PD).SetSubData("_cal11", _cal11, _data)
            ClassSchema(Of PD).SetSubData("_cal12", _cal12, _data)
            ClassSchema(Of PD).SetSubData("_cal13", _cal13, _data)
            ClassSchema(Of PD).SetSubData("_cal14", _cal14, _data)
            ClassSchema(Of PD).SetSubData("_cal15", _cal15, _data)
            ClassSchema(Of PD).SetSubData("_cal16", _cal16, _data)
            ClassSchema(Of PD).SetSubData("_cal17", _cal17, _data)
            ClassSchema(Of PD).SetSubData("_cal01Mode", _cal01Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal02Mode", _cal02Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal03Mode", _cal03Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal04Mode", _cal04Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal05Mode", _cal05Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal06Mode", _cal06Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal07Mode", _cal07Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal08Mode", _cal08Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal09Mode", _cal09Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal10Mode", _cal10Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal11Mode", _cal11Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal12Mode", _cal12Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal13Mode", _cal13Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal14Mode", _cal14Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal15Mode", _cal15Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal16Mode", _cal16Mode, _data)
            ClassSchema(Of PD).SetSubData("_cal17Mode", _cal17Mode, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM0", _hAnalM0, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM1", _hAnalM1, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM2", _hAnalM2, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM3", _hAnalM3, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM4", _hAnalM4, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM5", _hAnalM5, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM6", _hAnalM6, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM7", _hAnalM7, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM8", _hAnalM8, _data)
            ClassSchema(Of PD).SetSubData("_hAnalM9", _hAnalM9, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM0", _dAnalM0, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM1", _dAnalM1, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM2", _dAnalM2, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM3", _dAnalM3, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM4", _dAnalM4, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM5", _dAnalM5, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM6", _dAnalM6, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM7", _dAnalM7, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM8", _dAnalM8, _data)
            ClassSchema(Of PD).SetSubData("_dAnalM9", _dAnalM9, _data)
            ClassSchema(Of PD).SetSubData("_lineValue", _lineValue, _data)
            ClassSchema(Of PD).SetSubData("_budgetValue", _budgetValue, _data)
            ClassSchema(Of PD).SetSubData("_matchValue1", _matchValue1, _data)
            ClassSchema(Of PD).SetSubData("_matchValue2", _matchValue2, _data)
            ClassSchema(Of PD).SetSubData("_matchValue3", _matchValue3, _data)
            ClassSchema(Of PD).SetSubData("_matchValue4", _matchValue4, _data)
            ClassSchema(Of PD).SetSubData("_splitValue", _splitValue, _data)
            ClassSchema(Of PD).SetSubData("_expValue", _expValue, _data)
            ClassSchema(Of PD).SetSubData("_c1Value", _c1Value, _data)
            ClassSchema(Of PD).SetSubData("_c2Value", _c2Value, _data)
            ClassSchema(Of PD).SetSubData("_c3Value", _c3Value, _data)
            cm.Parameters.AddWithValue("@SUN_DATA", _data)
        End Sub

        ''' <summary>
        ''' Update and insert share one path, so new and existing objects issue the same stored
        ''' procedure call with the full key.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Runs when an object marked for deletion is saved, and reuses the criteria-based delete
        ''' with the current key.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_transType))
        End Sub

        ''' <summary>
        ''' Unlike Fetch, this has no Take(1): every matching row is queued with DeleteAllOnSubmit
        ''' and removed in one SubmitChanges. When nothing matches, nothing is deleted and no error
        ''' is raised.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim PDs = From ent In ctx.DataContext.SSRFMSCs _
                             Where ent.SUN_DB = _DTB AndAlso ent.SUN_TB = PD.SUN_TB _
                             AndAlso ent.KEY_FIELDS = criteria.TransType
                ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(PDs)
                ctx.DataContext.SubmitChanges()
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' Answers from PDInfoList.ContainsCode, not from the database, so the answer depends on
        ''' that list's contents. Save clears the list's cache before it persists.
        ''' </summary>
        Public Shared Function Exists(ByVal transType As String) As Boolean
            ' Only fills the second parameter of ContainsCode and is discarded.
            Dim dummy As PDInfo = Nothing
            Return PDInfoList.ContainsCode(transType, dummy)
        End Function

        ''' <summary>
        ''' IGenPartObject clone: same as ClonePD, with the result typed as Object.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return ClonePD(newId)
        End Function

        ''' <summary>
        ''' Instance wrapper over GetPD. It ignores this instance's state and fetches a fresh
        ''' object.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            Return GetPD(id)
        End Function

        ''' <summary>
        ''' Private implementation of IGenPartObject.GetBO, so it is reachable only through the
        ''' interface.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        ''' <summary>
        ''' Returns the shared standard reference command list; PD adds no commands of its own.
        ''' </summary>
        Public Function myCommands() As [String]() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function

        ''' <summary>
        ''' Uses the runtime type, so an instance of a derived class would report that class's name.
        ''' </summary>
        Public Function myFullName() As [String] Implements IGenPartObject.myFullName
            Return Me.[GetType]().ToString()
        End Function

        ''' <summary>
        ''' Fixed short name, the same text as the resource key "PD" that Save uses in its INVALID
        ''' message.
        ''' </summary>
        Public Function myName() As [String] Implements IGenPartObject.myName
            Return "PD"
        End Function

        ''' <summary>
        ''' Query source for the interface: the list returned by PDInfoList.GetPDInfoList.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return velvatix.BO.PO.PDInfoList.GetPDInfoList()
        End Function
    End Class

End Namespace
