Imports Csla
Imports velvatix.Helper

Namespace PI

''' <summary>
''' Read-only movement type (MD): one SSRFMSC row of table MVD, unpacked with MD's layout. Flags keep
''' MD's stored text ("Y" or empty).
''' </summary>
<Serializable()> _
Public Class MDInfo
    Inherits ReadOnlyBase(Of MDInfo)
    Implements IInfo, IComparable

    Private _dag As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _accntPerLine As String = String.Empty
    Private _assetCodePerLine As String = String.Empty
    Private _printDoc As String = String.Empty
    ''' <summary>
    ''' These two flags are Friend rather than Private, so other code in the assembly can set them
    ''' directly.
    ''' </summary>
    Friend _phBalance As String = String.Empty
    Friend _orderBalance As String = String.Empty
    Private _receiptRef As String = String.Empty
    Private _manualAlloc As String = String.Empty
    Private _auditDate As String = String.Empty
    ''' <summary>
    ''' The array holds ten analysis category slots, indexes 0 to 9, read from _analM0 to _analM9.
    ''' </summary>
    Private _analM(9) As String
    Private _isMultiCurrency As String = String.Empty

    ''' <summary>
    ''' The backing _movementType also serves as Code, the identity, ToString and the CompareTo key.
    ''' </summary>
    Public ReadOnly Property MovementType As String = String.Empty
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _movementType
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _dag
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    ''' <summary>R receipt, I issue, T transfer.</summary>
    Public ReadOnly Property Rit As String = String.Empty
    Public ReadOnly Property AccntPerLine() As Boolean
        Get
            ' Each Boolean flag is true only when the stored text is "Y"; an empty flag, as in
            ' EmptyMDInfo, gives False.
            Return _accntPerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property AssetCodePerLine() As Boolean
        Get
            Return _assetCodePerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property PrintDoc() As Boolean
        Get
            Return _printDoc = "Y"
        End Get
    End Property
    Public ReadOnly Property GlInterface As String = String.Empty
    Public ReadOnly Property PhBalance() As Boolean
        Get
            Return _phBalance = "Y"
        End Get
    End Property
    Public ReadOnly Property OrderBalance() As Boolean
        Get
            Return _orderBalance = "Y"
        End Get
    End Property
    ''' <summary>The physical-balance flag as stored in a movement line (UPDTE_PHYS).</summary>
    Public ReadOnly Property PhBalanceYN() As String
        Get
            ' An empty stored flag gives "N", so a line always receives "Y" or "N".
            Return If(PhBalance, "Y", "N")
        End Get
    End Property
    Public ReadOnly Property OrderBalanceYN() As String
        Get
            Return If(OrderBalance, "Y", "N")
        End Get
    End Property
    Public ReadOnly Property ReceiptRef() As Boolean
        Get
            Return _receiptRef = "Y"
        End Get
    End Property
    Public ReadOnly Property ManualAlloc() As Boolean
        Get
            Return _manualAlloc = "Y"
        End Get
    End Property
    Public ReadOnly Property AuditDate() As Boolean
        Get
            Return _auditDate = "Y"
        End Get
    End Property
    ''' <summary>How the first cost is taken: Y, Z, V entered; S standard; L latest; else by allocation.</summary>
    Public ReadOnly Property Cost1Ctrl As String = String.Empty
    ''' <summary>True when the cost is entered on the line (Y, Z or V) and so shown.</summary>
    Public ReadOnly Property isVisibleCost() As Boolean
        Get
            ' Values are trimmed before matching; "S", "L" or an empty value all give False.
            Select Case _cost1Ctrl.Trim
                Case "Y", "Z", "V" : Return True
                Case Else : Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property ExplodeType As String = String.Empty
    Public ReadOnly Property ExplodePosting As String = String.Empty
    Public ReadOnly Property SequenceCode As String = String.Empty
    Public ReadOnly Property IsMultiCurrency() As Boolean
        Get
            ' This flag is compared ignoring case, so "y" also counts as true.
            Return _isMultiCurrency.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>True when one of the type's ten analysis slots names the category ("M3").</summary>
    Public Function NeedM(ByVal MCategory As String) As Boolean
        ' A Nothing category is treated as empty.
        MCategory = If(MCategory, String.Empty).Trim
        ' A blank category returns False straight away; otherwise it would match any unused slot,
        ' since unused slots hold String.Empty.
        If MCategory = String.Empty Then Return False
        ' The match ignores case, so "m3" matches a slot holding "M3".
        Return _analM.Any(Function(m) MCategory.Equals(m, StringComparison.OrdinalIgnoreCase))
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _movementType
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' The other object is converted with CStr and both sides are trimmed, then compared
        ' ordinally, so case matters: "ab" and "AB" do not compare equal.
        Return String.Compare(_movementType.Trim, CStr(obj).Trim, StringComparison.Ordinal)
    End Function

    Public Overrides Function ToString() As String
        Return _movementType
    End Function

    Private Sub New()
        ' All ten slots are filled with empty text, so none is Nothing even on an entry built by
        ' EmptyMDInfo.
        For i As Integer = 0 To 9
            _analM(i) = String.Empty
        Next
    End Sub

    Public Shared Function EmptyMDInfo(Optional ByVal pMovementType As String = "") As MDInfo
        ' Only the code is set, and it is not trimmed here; every flag stays empty, so each
        ' Boolean property is False.
        Return New MDInfo With {._movementType = If(pMovementType, String.Empty)}
    End Function

    ''' <summary>
    ''' A goods receipt from purchasing uses the PO transaction type as its movement type: a receipt
    ''' that raises the physical balance and lowers the on-order balance.
    ''' </summary>
    Public Shared Function Get_GRN_MDinfo(ByVal pTransType As String) As MDInfo
        ' Starting from an empty entry leaves every flag not set below empty, so properties such
        ' as PrintDoc and ManualAlloc are False.
        Dim x = EmptyMDInfo(pTransType)
        x._descriptn = PO.PDInfoList.GetDescription(pTransType)
        x._rit = "R"
        ' With both balance flags set to "Y", PhBalanceYN and OrderBalanceYN both return "Y".
        x._phBalance = "Y"
        x._orderBalance = "Y"
        Return x
    End Function

    ''' <summary>
    ''' A picking list (work-order issue) uses the work order's movement type when it is defined,
    ''' otherwise a plain issue that lowers the physical balance.
    ''' </summary>
    Public Shared Function Get_PICK_MDinfo(ByVal pMvmntType As String) As MDInfo
        Dim x As MDInfo = Nothing
        ' When the code is found, the shared cached entry is returned unchanged; when it is not
        ' found, x is a new empty entry carrying the code, so the settings below change only that
        ' new object and never the cache.
        If MDInfoList.ContainsCode(pMvmntType, x) Then Return x
        x._rit = "I"
        x._phBalance = "Y"
        Return x
    End Function

    Friend Shared Function GetMDInfo(ByVal row As SSRFMSC) As MDInfo
        Dim x As New MDInfo
        ' Only trailing padding is removed, so any leading characters stay in place for GetSubData
        ' to read from.
        Dim data As String = If(row.SUN_DATA, String.Empty).TrimEnd
        x._movementType = If(row.KEY_FIELDS, String.Empty).Trim
        x._dag = If(row.LOOKUP, String.Empty).Trim
        ' Each field is cut out of the data string by its field name and trimmed, so a padded
        ' value such as "Y  " becomes "Y".
        x._descriptn = ClassSchema(Of MD).GetSubData("_descriptn", data).Trim
        x._rit = ClassSchema(Of MD).GetSubData("_rit", data).Trim
        x._accntPerLine = ClassSchema(Of MD).GetSubData("_accntPerLine", data).Trim
        x._assetCodePerLine = ClassSchema(Of MD).GetSubData("_assetCodePerLine", data).Trim
        x._printDoc = ClassSchema(Of MD).GetSubData("_printDoc", data).Trim
        x._glInterface = ClassSchema(Of MD).GetSubData("_glInterface", data).Trim
        x._phBalance = ClassSchema(Of MD).GetSubData("_phBalance", data).Trim
        x._orderBalance = ClassSchema(Of MD).GetSubData("_orderBalance", data).Trim
        x._receiptRef = ClassSchema(Of MD).GetSubData("_receiptRef", data).Trim
        x._manualAlloc = ClassSchema(Of MD).GetSubData("_manualAlloc", data).Trim
        x._auditDate = ClassSchema(Of MD).GetSubData("_auditDate", data).Trim
        x._cost1Ctrl = ClassSchema(Of MD).GetSubData("_cost1Ctrl", data).Trim
        ' The slot names "_analM0" to "_analM9" are built from the loop index.
        For i As Integer = 0 To 9
            x._analM(i) = ClassSchema(Of MD).GetSubData("_analM" & i, data).Trim
        Next
        x._explodeType = ClassSchema(Of MD).GetSubData("_explodeType", data).Trim
        x._explodePosting = ClassSchema(Of MD).GetSubData("_explodePosting", data).Trim
        x._sequenceCode = ClassSchema(Of MD).GetSubData("_sequenceCode", data).Trim
        x._isMultiCurrency = ClassSchema(Of MD).GetSubData("_isMultiCurrency", data).Trim
        Return x
    End Function

End Class

End Namespace
