Imports Csla
Imports velvatix.Helper

Namespace PO

''' <summary>
''' Read-only purchasing transaction type (PD): one SSRFMSC row of table POD, unpacked with PD's
''' layout. Flags keep PD's stored text ("Y" or empty).
''' </summary>
<Serializable()> _
Public Class PDInfo
    Inherits ReadOnlyBase(Of PDInfo)
    Implements IInfo, IComparable

    ''' <summary>
    ''' These hold the raw flags and codes unpacked from the stored data, each one trimmed. The
    ''' Boolean properties below read them, so a blank field makes its flag False.
    ''' </summary>
    Private _descriptn As String = String.Empty
    Private _ordRet As String = String.Empty
    Private _ordInvEntry As String = String.Empty
    Private _grn As String = String.Empty
    Private _updateStock As String = String.Empty
    Private _dueDatePerLine As String = String.Empty
    Private _accntPerLine As String = String.Empty
    Private _manualRef As String = String.Empty
    Private _assetPerLine As String = String.Empty
    Private _receiptPerLine As String = String.Empty
    Private _auditDate As String = String.Empty
    ''' <summary>
    ''' Calculation codes of the value columns, indexed 1 to 17 to match Cal01..Cal17. Slot 0 is
    ''' only ever set empty by the constructor and is never read by the Cal properties or
    ''' CalCode2ValueOrdinal.
    ''' </summary>
    Private ReadOnly _cal(17) As String
    ''' <summary>
    ''' Header and line flags for analysis categories M0 to M9, indexed by the category digit. They
    ''' are stored upper-cased, so NeedM can compare them with "Y".
    ''' </summary>
    Private ReadOnly _hAnalM(9) As String
    Private ReadOnly _dAnalM(9) As String

    Public ReadOnly Property TransType As String = String.Empty
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _transType
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _transType
        End Get
    End Property
    ''' <summary>Orders post as debits ("D"), returns ("R" in OrdRet) as credits ("C").</summary>
    Public ReadOnly Property D_C() As String
        Get
            ' The comparison ignores case, so "r" also gives "C". An empty or any other value
            ' gives "D".
            Return If(_ordRet.Equals("R", StringComparison.OrdinalIgnoreCase), "C", "D")
        End Get
    End Property
    ''' <summary>The type is entered as supplier invoices ("I" in OrdInvEntry).</summary>
    Public ReadOnly Property InvEntry() As Boolean
        Get
            ' Only "I" or "i" counts. An empty stored value means order entry, because OrdEntry is
            ' the negation of this.
            Return _ordInvEntry.Equals("I", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    ''' <summary>The type is entered as orders (anything but invoice entry).</summary>
    Public ReadOnly Property OrdEntry() As Boolean
        Get
            Return Not InvEntry
        End Get
    End Property
    ''' <summary>Orders of the type are received through goods received notes.</summary>
    Public ReadOnly Property Grn() As Boolean
        Get
            ' This is an exact, case-sensitive test, so only an upper-case "Y" gives True.
            Return _grn = "Y"
        End Get
    End Property
    ''' <summary>Lines update the physical and on-order stock ("Y" in UpdateStock).</summary>
    Public ReadOnly Property UpdateStock() As Boolean
        Get
            ' For any stored value exactly one of UpdateStock, UpdateOnlyOrderBal and NonStock is
            ' True: "Y" or "y" gives this one, "O" or "o" the next, and anything else, blank
            ' included, gives NonStock.
            Return _updateStock.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    ''' <summary>Lines update the on-order balance only ("O" in UpdateStock).</summary>
    Public ReadOnly Property UpdateOnlyOrderBal() As Boolean
        Get
            Return _updateStock.Equals("O", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    ''' <summary>Lines touch no stock balance, so items need not be stock items.</summary>
    Public ReadOnly Property NonStock() As Boolean
        Get
            Return Not (UpdateStock OrElse UpdateOnlyOrderBal)
        End Get
    End Property
    ''' <summary>
    ''' As with Grn, each per-line and manual-reference switch is True only for an exact upper-case
    ''' "Y".
    ''' </summary>
    Public ReadOnly Property ManualRef() As Boolean
        Get
            Return _manualRef = "Y"
        End Get
    End Property
    Public ReadOnly Property DueDatePerLine() As Boolean
        Get
            Return _dueDatePerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property AccntPerLine() As Boolean
        Get
            Return _accntPerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property AssetPerLine() As Boolean
        Get
            Return _assetPerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property ReceiptPerLine() As Boolean
        Get
            Return _receiptPerLine = "Y"
        End Get
    End Property
    Public ReadOnly Property AuditDate() As Boolean
        Get
            Return _auditDate = "Y"
        End Get
    End Property
    ''' <summary>
    ''' GetPDInfo fills the backing fields of these read-only auto-properties (_lineValue and the
    ''' rest) by name from the stored layout, trimmed. A type built by EmptyPDInfo leaves them
    ''' empty.
    ''' </summary>
    Public ReadOnly Property LineValue As String = String.Empty
    Public ReadOnly Property BudgetValue As String = String.Empty
    Public ReadOnly Property MatchValue1 As String = String.Empty
    Public ReadOnly Property MatchValue2 As String = String.Empty
    Public ReadOnly Property MatchValue3 As String = String.Empty
    Public ReadOnly Property MatchValue4 As String = String.Empty
    Public ReadOnly Property SplitValue As String = String.Empty
    Public ReadOnly Property ExpValue As String = String.Empty
    Public ReadOnly Property C1Value As String = String.Empty
    Public ReadOnly Property C2Value As String = String.Empty
    Public ReadOnly Property C3Value As String = String.Empty
    Public ReadOnly Property PoPrefix As String = String.Empty
    Public ReadOnly Property LiInventory As String = String.Empty
    Public ReadOnly Property LiUnapprInv As String = String.Empty
    Public ReadOnly Property LiApprInv As String = String.Empty
    ''' <summary>
    ''' Cal01..Cal17 expose slots 1 to 17 of _cal. A column with no calculation code returns an
    ''' empty string, never Nothing, because the constructor fills every slot.
    ''' </summary>
    Public ReadOnly Property Cal01() As String
        Get
            Return _cal(1)
        End Get
    End Property
    Public ReadOnly Property Cal02() As String
        Get
            Return _cal(2)
        End Get
    End Property
    Public ReadOnly Property Cal03() As String
        Get
            Return _cal(3)
        End Get
    End Property
    Public ReadOnly Property Cal04() As String
        Get
            Return _cal(4)
        End Get
    End Property
    Public ReadOnly Property Cal05() As String
        Get
            Return _cal(5)
        End Get
    End Property
    Public ReadOnly Property Cal06() As String
        Get
            Return _cal(6)
        End Get
    End Property
    Public ReadOnly Property Cal07() As String
        Get
            Return _cal(7)
        End Get
    End Property
    Public ReadOnly Property Cal08() As String
        Get
            Return _cal(8)
        End Get
    End Property
    Public ReadOnly Property Cal09() As String
        Get
            Return _cal(9)
        End Get
    End Property
    Public ReadOnly Property Cal10() As String
        Get
            Return _cal(10)
        End Get
    End Property
    Public ReadOnly Property Cal11() As String
        Get
            Return _cal(11)
        End Get
    End Property
    Public ReadOnly Property Cal12() As String
        Get
            Return _cal(12)
        End Get
    End Property
    Public ReadOnly Property Cal13() As String
        Get
            Return _cal(13)
        End Get
    End Property
    Public ReadOnly Property Cal14() As String
        Get
            Return _cal(14)
        End Get
    End Property
    Public ReadOnly Property Cal15() As String
        Get
            Return _cal(15)
        End Get
    End Property
    Public ReadOnly Property Cal16() As String
        Get
            Return _cal(16)
        End Get
    End Property
    Public ReadOnly Property Cal17() As String
        Get
            Return _cal(17)
        End Get
    End Property

    ''' <summary>The value column (1 to 17) whose calculation code is pCalCode, 0 when none.</summary>
    Public Function CalCode2ValueOrdinal(ByVal pCalCode As String) As Integer
        ' This check comes first because unused columns hold empty strings. Without it, an empty
        ' code would match the first unused column instead of returning 0.
        If String.IsNullOrEmpty(pCalCode) Then Return 0
        ' The scan goes in column order and returns the first match, so when two columns share a
        ' code the lower number wins. For example, with Cal03 = "X" and Cal09 = "X", "X" gives 3.
        For i As Integer = 1 To 17
            If _cal(i) = pCalCode Then Return i
        Next
        Return 0
    End Function

    ''' <summary>True when the calculation code of the column keeps its whole value when a line is split.</summary>
    Public Function NoSplitColumn(ByVal pColumn As Integer) As Boolean
        ' A column out of range, or one without a code, returns False without consulting the
        ' lookup below.
        If pColumn < 1 OrElse pColumn > 17 OrElse String.IsNullOrEmpty(_cal(pColumn)) Then Return False
        ' The answer is the NoSpliting flag of the entry that PB.CDInfoList.GetCDInfo returns for
        ' this column's code.
        Return PB.CDInfoList.GetCDInfo(_cal(pColumn)).NoSpliting
    End Function

    ''' <summary>Analysis category "M0".."M9" must be entered on the order header.</summary>
    Public Function NeedMInHeader(ByVal MCategory As String) As Boolean
        Return NeedM(_hAnalM, MCategory)
    End Function

    ''' <summary>Analysis category "M0".."M9" must be entered on each line.</summary>
    Public Function NeedMInLine(ByVal MCategory As String) As Boolean
        Return NeedM(_dAnalM, MCategory)
    End Function

    Private Shared Function NeedM(ByVal flags() As String, ByVal MCategory As String) As Boolean
        ' The category is trimmed and upper-cased before matching, so " m3 " is accepted. Nothing
        ' becomes an empty string and fails, as do "M", "M10" and "X3".
        Dim m = Text.RegularExpressions.Regex.Match(If(MCategory, String.Empty).Trim.ToUpper, "^M([0-9])$")
        ' The matched digit is used as the array index, so "M3" reads flags(3). AndAlso keeps a
        ' failed match from indexing the array at all.
        Return m.Success AndAlso flags(CInt(m.Groups(1).Value)) = "Y"
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _transType
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' The other operand is turned into a string with CStr. Both sides are trimmed and compared
        ' ordinally, so case matters and "PO" sorts before "po".
        Return String.Compare(_transType.Trim, CStr(obj).Trim, StringComparison.Ordinal)
    End Function

    Public Overrides Function ToString() As String
        Return _transType
    End Function

    Private Sub New()
        ' Every slot, including the unused slot 0, starts empty, so the Cal properties and
        ' CalCode2ValueOrdinal never see Nothing.
        For i As Integer = 0 To 17
            _cal(i) = String.Empty
        Next
        ' The same applies to the ten header and ten line analysis flags, so on a blank type NeedM
        ' compares against empty strings.
        For i As Integer = 0 To 9
            _hAnalM(i) = String.Empty : _dAnalM(i) = String.Empty
        Next
    End Sub

    Public Shared Function EmptyPDInfo(Optional ByVal pTransType As String = "") As PDInfo
        ' A Nothing code becomes empty, and every other field keeps the constructor's empty
        ' defaults. The result is that all flags read False, D_C is "D" and CalCode2ValueOrdinal
        ' returns 0.
        Return New PDInfo With {._transType = If(pTransType, String.Empty)}
    End Function

    Friend Shared Function GetPDInfo(ByVal row As SSRFMSC) As PDInfo
        Dim x As New PDInfo
        ' Trailing blanks of the packed data are dropped before unpacking. Each field is then
        ' taken by name from the layout of ClassSchema(Of PD) and trimmed again.
        Dim data As String = If(row.SUN_DATA, String.Empty).TrimEnd
        ' The key is fully trimmed so that it matches the trimmed key that ContainsCode searches
        ' with.
        x._transType = If(row.KEY_FIELDS, String.Empty).Trim
        x._descriptn = ClassSchema(Of PD).GetSubData("_descriptn", data).Trim
        x._ordRet = ClassSchema(Of PD).GetSubData("_ordRet", data).Trim
        x._ordInvEntry = ClassSchema(Of PD).GetSubData("_ordInvEntry", data).Trim
        x._grn = ClassSchema(Of PD).GetSubData("_grn", data).Trim
        x._updateStock = ClassSchema(Of PD).GetSubData("_updateStock", data).Trim
        x._dueDatePerLine = ClassSchema(Of PD).GetSubData("_dueDatePerLine", data).Trim
        x._accntPerLine = ClassSchema(Of PD).GetSubData("_accntPerLine", data).Trim
        x._manualRef = ClassSchema(Of PD).GetSubData("_manualRef", data).Trim
        x._assetPerLine = ClassSchema(Of PD).GetSubData("_assetPerLine", data).Trim
        x._receiptPerLine = ClassSchema(Of PD).GetSubData("_receiptPerLine", data).Trim
        x._auditDate = ClassSchema(Of PD).GetSubData("_auditDate", data).Trim
        x._lineValue = ClassSchema(Of PD).GetSubData("_lineValue", data).Trim
        x._budgetValue = ClassSchema(Of PD).GetSubData("_budgetValue", data).Trim
        x._matchValue1 = ClassSchema(Of PD).GetSubData("_matchValue1", data).Trim
        x._matchValue2 = ClassSchema(Of PD).GetSubData("_matchValue2", data).Trim
        x._matchValue3 = ClassSchema(Of PD).GetSubData("_matchValue3", data).Trim
        x._matchValue4 = ClassSchema(Of PD).GetSubData("_matchValue4", data).Trim
        x._splitValue = ClassSchema(Of PD).GetSubData("_splitValue", data).Trim
        x._expValue = ClassSchema(Of PD).GetSubData("_expValue", data).Trim
        x._c1Value = ClassSchema(Of PD).GetSubData("_c1Value", data).Trim
        x._c2Value = ClassSchema(Of PD).GetSubData("_c2Value", data).Trim
        x._c3Value = ClassSchema(Of PD).GetSubData("_c3Value", data).Trim
        x._poPrefix = ClassSchema(Of PD).GetSubData("_poPrefix", data).Trim
        x._liInventory = ClassSchema(Of PD).GetSubData("_liInventory", data).Trim
        x._liUnapprInv = ClassSchema(Of PD).GetSubData("_liUnapprInv", data).Trim
        x._liApprInv = ClassSchema(Of PD).GetSubData("_liApprInv", data).Trim
        ' The column names use two digits, so i = 7 reads "_cal07" and i = 17 reads "_cal17",
        ' matching the numbering of the Cal properties.
        For i As Integer = 1 To 17
            x._cal(i) = ClassSchema(Of PD).GetSubData(String.Format("_cal{0:00}", i), data).Trim
        Next
        For i As Integer = 0 To 9
            ' The analysis flags are upper-cased here, so a stored "y" still makes NeedMInHeader
            ' or NeedMInLine return True.
            x._hAnalM(i) = ClassSchema(Of PD).GetSubData("_hAnalM" & i, data).Trim.ToUpper
            x._dAnalM(i) = ClassSchema(Of PD).GetSubData("_dAnalM" & i, data).Trim.ToUpper
        Next
        Return x
    End Function

End Class

''' <summary>Cached list of the purchasing transaction types of the current business entity.</summary>
<Serializable()> _
Public Class PDInfoList
    Inherits ReadOnlyListBase(Of PDInfoList, PDInfo)

    Private Shared _list As PDInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetPDInfoList() As PDInfoList
        ' The list is fetched again when nothing is cached or when the current entity differs from
        ' the one the cache was loaded for. Otherwise the same shared instance is returned.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            ' _DTB is updated before the fetch because DataPortal_Fetch filters rows on it. In the
            ' reverse order the list would be loaded for the previous entity.
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown type gives an empty entry carrying the code.</summary>
    Public Shared Function GetPDInfo(ByVal pTransType As String) As PDInfo
        Dim x As PDInfo = Nothing
        ' The Boolean result is ignored because ContainsCode always sets x, either to the match or
        ' to an empty entry carrying the trimmed code.
        ContainsCode(pTransType, x)
        Return x
    End Function

    Public Shared Function GetDescription(ByVal pTransType As String) As String
        Return GetPDInfo(pTransType).Description
    End Function

    Public Shared Function ContainsCode(ByVal pTransType As String, Optional ByRef RetInfo As PDInfo = Nothing) As Boolean
        ' Nothing and surrounding blanks are normalised first, so " PO " and "PO" find the same
        ' entry.
        Dim key As String = If(pTransType, String.Empty).Trim
        ' The first entry with an equal code wins, and the comparison is exact and case-sensitive.
        RetInfo = GetPDInfoList.FirstOrDefault(Function(i) i.TransType = key)
        If RetInfo IsNot Nothing Then Return True
        ' On a miss the caller still gets a usable object, so code that passes RetInfo on needs no
        ' check for Nothing.
        RetInfo = PDInfo.EmptyPDInfo(key)
        Return False
    End Function

    ''' <summary>Validation rule: the checked property names an existing transaction type.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The value of the property under validation is read by name through late binding and
        ' converted to a string.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If ContainsCode(code) Then Return True
        ' The broken-rule message is built from the "NOSUCHITEM" resource, with the "PD" resource
        ' text and the rejected code as its two arguments.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PD"), code)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List-changed events stay off while the list is filled, so no bound control is notified
        ' once per added row.
        RaiseListChangedEvents = False
        ' A read-only list rejects Add, so the list is opened for loading here and made read-only
        ' again once the rows are in.
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Rows are limited to the entity in _DTB, which GetPDInfoList sets, and to the PD
            ' table. They come in key order, so the list is sorted by transaction type.
            For Each row In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = PD.SUN_TB Order By r.KEY_FIELDS
                Add(PDInfo.GetPDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
