Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PO

''' <summary>Read-only requisition type (PRT, velvatix_RFMSC table PUR).</summary>
<Serializable()> _
Public Class PRTInfo
    Inherits ReadOnlyBase(Of PRTInfo)
    Implements IInfo

    ''' <summary>
    ''' Description text read from the PSM_DATA sub-field "_descriptn" by GetPRTInfo. It stays empty
    ''' for entries made by EmptyPRTInfo.
    ''' </summary>
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Six slots, indexes 0 to 5. Only slots 1 to 5 are filled from data and exposed through
    ''' VCriteria1 to VCriteria5. Slot 0 is only set to empty by the constructor. ReadOnly fixes the
    ''' array reference, not its elements, so GetPRTInfo can still fill the slots.
    ''' </summary>
    Private ReadOnly _vCriteria(5) As String

    ''' <summary>
    ''' VB names are case-insensitive, so the _prType used by Code, GetIdValue and both factories is
    ''' this auto-property's backing field.
    ''' </summary>
    Public ReadOnly Property PrType As String = String.Empty
    ''' <summary>
    ''' Gives IInfo consumers the same trimmed type key that PrType returns.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _prType
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    ''' <summary>
    ''' Requisition types have no lookup text, so IInfo callers always get an empty string.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>Sequence (LA.SN) numbering the requisitions of the type.</summary>
    Public ReadOnly Property PrSequence As String = String.Empty
    ''' <summary>
    ''' Parsed from the "_rfqSequence" sub-field in the same way PrSequence is parsed.
    ''' </summary>
    Public ReadOnly Property RfqSequence As String = String.Empty
    ''' <summary>
    ''' VCriteria1 to VCriteria5 read array slots 1 to 5 directly, so the property number equals the
    ''' slot index.
    ''' </summary>
    Public ReadOnly Property VCriteria1() As String
        Get
            Return _vCriteria(1)
        End Get
    End Property
    Public ReadOnly Property VCriteria2() As String
        Get
            Return _vCriteria(2)
        End Get
    End Property
    Public ReadOnly Property VCriteria3() As String
        Get
            Return _vCriteria(3)
        End Get
    End Property
    Public ReadOnly Property VCriteria4() As String
        Get
            Return _vCriteria(4)
        End Get
    End Property
    Public ReadOnly Property VCriteria5() As String
        Get
            Return _vCriteria(5)
        End Get
    End Property

    ''' <summary>
    ''' The type code is the identity the base class uses for this object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _prType
    End Function

    ''' <summary>
    ''' Filling all six slots makes the VCriteria getters return an empty string rather than
    ''' Nothing, even for entries never read from data.
    ''' </summary>
    Private Sub New()
        For i As Integer = 0 To 5
            _vCriteria(i) = String.Empty
        Next
    End Sub

    ''' <summary>
    ''' Builds a placeholder entry that carries only the code. ContainsCode uses it on a miss, so a
    ''' Nothing code becomes an empty string and every other property stays empty.
    ''' </summary>
    Friend Shared Function EmptyPRTInfo(ByVal pPrType As String) As PRTInfo
        Return New PRTInfo With {._prType = If(pPrType, String.Empty)}
    End Function

    ''' <summary>
    ''' KEY_FIELDS holds the type code. PSM_DATA is one packed string, and ClassSchema(Of
    ''' PRT).GetSubData extracts each named sub-field from it. Every value is end-trimmed, so
    ''' trailing padding never reaches callers.
    ''' </summary>
    Friend Shared Function GetPRTInfo(ByVal row As velvatix_RFMSC) As PRTInfo
        Dim x As New PRTInfo
        ' A Nothing PSM_DATA becomes empty, so GetSubData always receives a string.
        Dim data As String = If(row.PSM_DATA, String.Empty).TrimEnd
        x._prType = If(row.KEY_FIELDS, String.Empty).TrimEnd
        x._descriptn = ClassSchema(Of PRT).GetSubData("_descriptn", data).TrimEnd
        x._prSequence = ClassSchema(Of PRT).GetSubData("_prSequence", data).TrimEnd
        x._rfqSequence = ClassSchema(Of PRT).GetSubData("_rfqSequence", data).TrimEnd
        ' The sub-field names "_vCriteria1" to "_vCriteria5" are built from the loop index, which
        ' also matches the slot index.
        For i As Integer = 1 To 5
            x._vCriteria(i) = ClassSchema(Of PRT).GetSubData("_vCriteria" & i, data).TrimEnd
        Next
        Return x
    End Function

End Class

''' <summary>Cached list of the requisition types of the current business entity.</summary>
<Serializable()> _
Public Class PRTInfoList
    Inherits ReadOnlyListBase(Of PRTInfoList, PRTInfo)

    ''' <summary>
    ''' Shared cache used by every caller in the process, together with the business entity code it
    ''' was loaded for.
    ''' </summary>
    Private Shared _list As PRTInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetPRTInfoList() As PRTInfoList
        ' The list reloads when nothing is cached or the current business entity has changed. _DTB
        ' must be set before Fetch because DataPortal_Fetch filters rows by _DTB. Example: a cache
        ' loaded for entity A, then a call made under B, sets _DTB to B, and the fetch reads only
        ' rows whose VELVATIX_DB is B.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PRTInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Only the list is cleared. The next GetPRTInfoList call then fetches again, even though _DTB
    ''' still matches.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown type gives an empty entry carrying the code.</summary>
    Public Shared Function GetPRTInfo(ByVal pPrType As String) As PRTInfo
        ' ContainsCode assigns x on both the hit path and the miss path, so the value returned
        ' here is never Nothing.
        Dim x As PRTInfo = Nothing
        ContainsCode(pPrType, x)
        Return x
    End Function

    ''' <summary>
    ''' The key is trimmed and compared with each trimmed PrType using ordinary case-sensitive
    ''' equality. For example, " PR1 " finds "PR1", but "pr1" does not. On a miss the method returns
    ''' False and RetInfo receives an empty entry carrying the trimmed key. A Nothing code is
    ''' treated as an empty string.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPrType As String, Optional ByRef RetInfo As PRTInfo = Nothing) As Boolean
        Dim key As String = If(pPrType, String.Empty).Trim
        ' This call loads or refreshes the cache first. If keys repeat, FirstOrDefault takes the
        ' earliest entry in KEY_FIELDS order.
        RetInfo = GetPRTInfoList.FirstOrDefault(Function(i) i.PrType.Trim = key)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = PRTInfo.EmptyPRTInfo(key)
        Return False
    End Function

    ''' <summary>
    ''' A private constructor means instances come only from DataPortal.Fetch.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This class has no members. It exists to select the matching DataPortal_Fetch overload, and
    ''' it is serializable so the data portal can pass it.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows of the current entity whose VELVATIX_TB equals PRT.STR_PUR are loaded.
            ' Ordering by KEY_FIELDS fixes both the list order and which duplicate a lookup finds
            ' first.
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = PRT.STR_PUR Order By r.KEY_FIELDS
                Add(PRTInfo.GetPRTInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only purchase requisition header (velvatix_PR_HDR).</summary>
<Serializable()> _
Public Class PRHInfo
    Inherits ReadOnlyBase(Of PRHInfo)

    ''' <summary>
    ''' Holds the request date. DateRequest exposes only its text form.
    ''' </summary>
    Private _dateRequest As SmartDate

    Public ReadOnly Property PrNo As String = String.Empty
    Public ReadOnly Property ReqType As String = String.Empty
    Public ReadOnly Property DateRequest() As String
        Get
            Return _dateRequest.Text
        End Get
    End Property
    Public ReadOnly Property RequestedBy As String = String.Empty
    Public ReadOnly Property PrStatus As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        ' The requisition number serves as this object's identity for the base class.
        Return _prNo
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Placeholder returned by PRHInfoList.ContainsCode on a miss. Only the number is set, and a
    ''' Nothing number becomes an empty string.
    ''' </summary>
    Friend Shared Function EmptyPRHInfo(ByVal pPrNo As String) As PRHInfo
        Return New PRHInfo With {._prNo = If(pPrNo, String.Empty)}
    End Function

    ''' <summary>
    ''' Each column is read by name from a CSLA SafeDataReader, which returns an empty string or
    ''' zero for database nulls. String columns are end-trimmed.
    ''' </summary>
    Friend Shared Function GetPRHInfo(ByVal dr As SafeDataReader) As PRHInfo
        Dim x As New PRHInfo
        x._prNo = dr.GetString("PR_NO").TrimEnd
        x._reqType = dr.GetString("REQ_TYPE").TrimEnd
        ' DATE_REQUEST is an integer column. Its decimal text is handed to SmartDate.Text, which
        ' parses it.
        x._dateRequest.Text = CStr(dr.GetInt32("DATE_REQUEST"))
        x._requestedBy = dr.GetString("REQUESTED_BY").TrimEnd
        x._prStatus = dr.GetString("PR_STATUS").TrimEnd
        Return x
    End Function

End Class

''' <summary>Cached list of the purchase requisitions of the current business entity.</summary>
<Serializable()> _
Public Class PRHInfoList
    Inherits ReadOnlyListBase(Of PRHInfoList, PRHInfo)

    Private Shared _list As PRHInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetPRHInfoList() As PRHInfoList
        ' Uses the same reload rule as PRTInfoList: the list is refetched when nothing is cached
        ' or the business entity code differs from _DTB.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PRHInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown number gives an empty entry carrying it.</summary>
    Public Shared Function GetPRHInfo(ByVal pPrNo As String) As PRHInfo
        Dim x As PRHInfo = Nothing
        ContainsCode(pPrNo, x)
        Return x
    End Function

    Public Shared Function ContainsCode(ByVal pPrNo As String, Optional ByRef RetInfo As PRHInfo = Nothing) As Boolean
        Dim key As String = If(pPrNo, String.Empty).Trim
        ' The comparison is trimmed and case-sensitive. The first match in PR_NO order wins, and a
        ' miss gives an empty entry carrying the trimmed key.
        RetInfo = GetPRHInfoList.FirstOrDefault(Function(i) i.PrNo.Trim = key)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = PRHInfo.EmptyPRHInfo(key)
        Return False
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' POHeaderReader.Read receives the table, the clause to append, no parameters, and a
        ' callback that adds one PRHInfo per row in PR_NO order.
        POHeaderReader.Read("velvatix_PR_HDR", "ORDER BY PR_NO", Nothing, Sub(dr) Add(PRHInfo.GetPRHInfo(dr)))
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only purchase requisition line (velvatix_PR_DET).</summary>
<Serializable()> _
Public Class PRDInfo
    Inherits ReadOnlyBase(Of PRDInfo)

    Private _quantity As SmartFloat

    ''' <summary>
    ''' The line number is this object's identity, and ContainsCode searches by it.
    ''' </summary>
    Public ReadOnly Property LineNo As Integer
    Public ReadOnly Property PrNo As String = String.Empty
    Public ReadOnly Property ItemNo As String = String.Empty
    Public ReadOnly Property ItemCode As String = String.Empty
    Public ReadOnly Property PartNo As String = String.Empty
    Public ReadOnly Property ItemDesc As String = String.Empty
    Public ReadOnly Property ItemNotes As String = String.Empty
    Public ReadOnly Property Quantity() As String
        Get
            Return _quantity.Text
        End Get
    End Property
    Public ReadOnly Property PrUnit As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetPRDInfo(ByVal dr As SafeDataReader) As PRDInfo
        Dim x As New PRDInfo
        x._lineNo = dr.GetInt32("LINE_NO")
        x._prNo = dr.GetString("PR_NO").TrimEnd
        x._itemNo = dr.GetString("ITEM_NO").TrimEnd
        x._itemCode = dr.GetString("ITEM_CODE").TrimEnd
        x._partNo = dr.GetString("PART_NO").TrimEnd
        x._itemDesc = dr.GetString("ITEM_DESC").TrimEnd
        x._itemNotes = dr.GetString("ITEM_NOTES").TrimEnd
        ' The QUANTITY decimal is converted to text for SmartFloat.Text, so Quantity returns that
        ' parsed text.
        x._quantity.Text = dr.GetDecimal("QUANTITY")
        x._prUnit = dr.GetString("PR_UNIT").TrimEnd
        Return x
    End Function

End Class

''' <summary>The purchase requisition lines of the current business entity (all cached, or of one requisition).</summary>
<Serializable()> _
Public Class PRDInfoList
    Inherits ReadOnlyListBase(Of PRDInfoList, PRDInfo)

    Private Shared _list As PRDInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetPRDInfoList() As PRDInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            ' A Nothing PrNo in the criteria means no filter, so the cached list holds the lines
            ' of every requisition.
            _list = DataPortal.Fetch(Of PRDInfoList)(New FilterCriteria(Nothing))
        End If
        Return _list
    End Function

    ''' <summary>The lines of one requisition, read from the table, in line order.</summary>
    Public Shared Function GetPRDInfoListByPrNo(ByVal pPrNo As String) As PRDInfoList
        ' This list is not cached, so each call queries the table again. A Nothing number becomes
        ' an empty string, which still takes the filtered branch and does not load all lines.
        Return DataPortal.Fetch(Of PRDInfoList)(New FilterCriteria(If(pPrNo, String.Empty).Trim))
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Searches the full cached list, not any list from GetPRDInfoListByPrNo. If several
    ''' requisitions use the same line number, the first one in LINE_NO order is returned. On a miss
    ''' RetInfo is Nothing, unlike the PRT and PRH versions.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As PRDInfo = Nothing) As Boolean
        RetInfo = GetPRDInfoList.FirstOrDefault(Function(i) i.LineNo = pLineNo)
        Return RetInfo IsNot Nothing
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' Nothing selects every line, while any string, including an empty one, filters by
        ''' requisition number.
        ''' </summary>
        Friend ReadOnly PrNo As String
        Friend Sub New(ByVal pPrNo As String)
            PrNo = pPrNo
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        If criteria.PrNo Is Nothing Then
            POHeaderReader.Read("velvatix_PR_DET", "ORDER BY LINE_NO", Nothing, Sub(dr) Add(PRDInfo.GetPRDInfo(dr)))
        Else
            ' The requisition number is bound as the @PR_NO parameter through the dictionary
            ' rather than written into the clause text.
            POHeaderReader.Read("velvatix_PR_DET", "WHERE PR_NO=@PR_NO ORDER BY LINE_NO", New Dictionary(Of String, Object) From {{"@PR_NO", criteria.PrNo}}, Sub(dr) Add(PRDInfo.GetPRDInfo(dr)))
        End If
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only request for quotation header (velvatix_PR_RFQHDR).</summary>
<Serializable()> _
Public Class RQHInfo
    Inherits ReadOnlyBase(Of RQHInfo)

    Private _rfqDate As SmartDate

    Public ReadOnly Property RfqNo As String = String.Empty
    Public ReadOnly Property PrNo As String = String.Empty
    Public ReadOnly Property VendorCode As String = String.Empty
    Public ReadOnly Property Vendor As String = String.Empty
    Public ReadOnly Property RfqDate() As String
        Get
            Return _rfqDate.Text
        End Get
    End Property
    Public ReadOnly Property RfqStatus As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        Return _rfqNo
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetRQHInfo(ByVal dr As SafeDataReader) As RQHInfo
        Dim x As New RQHInfo
        x._rfqNo = dr.GetString("RFQ_NO").TrimEnd
        x._prNo = dr.GetString("PR_NO").TrimEnd
        x._vendorCode = dr.GetString("VENDOR_CODE").TrimEnd
        x._vendor = dr.GetString("VENDOR").TrimEnd
        ' The RFQ_DATE integer is converted to text for SmartDate.Text to parse.
        x._rfqDate.Text = dr.GetInt32("RFQ_DATE")
        x._rfqStatus = dr.GetString("RFQ_STATUS").TrimEnd
        Return x
    End Function

End Class

''' <summary>Cached list of the requests for quotation of the current business entity.</summary>
<Serializable()> _
Public Class RQHInfoList
    Inherits ReadOnlyListBase(Of RQHInfoList, RQHInfo)

    Private Shared _list As RQHInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetRQHInfoList() As RQHInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of RQHInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Numbers compare as ten-digit padded text ("42" finds "0000000042").</summary>
    Public Shared Function ContainsCode(ByVal pRfqNo As String, Optional ByRef RetInfo As RQHInfo = Nothing) As Boolean
        ' RfqNo is trimmed before it is compared with this padded key. Numbers wider than ten
        ' digits are formatted in full without truncation. On a miss RetInfo is Nothing.
        Dim key As String = String.Format("{0:0000000000}", If(pRfqNo, String.Empty).ToInteger)
        RetInfo = GetRQHInfoList.FirstOrDefault(Function(i) i.RfqNo.Trim = key)
        Return RetInfo IsNot Nothing
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        POHeaderReader.Read("velvatix_PR_RFQHDR", "ORDER BY RFQ_NO", Nothing, Sub(dr) Add(RQHInfo.GetRQHInfo(dr)))
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only request for quotation line (velvatix_PR_RFQDET).</summary>
<Serializable()> _
Public Class RQDInfo
    Inherits ReadOnlyBase(Of RQDInfo)

    Private _quantity As SmartFloat

    Public ReadOnly Property LineNo As Integer
    Public ReadOnly Property RfqNo As String = String.Empty
    Public ReadOnly Property ItemNo As String = String.Empty
    Public ReadOnly Property ItemCode As String = String.Empty
    Public ReadOnly Property ItemDesc As String = String.Empty
    Public ReadOnly Property Quantity() As String
        Get
            Return _quantity.Text
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetRQDInfo(ByVal dr As SafeDataReader) As RQDInfo
        Dim x As New RQDInfo
        x._lineNo = dr.GetInt32("LINE_NO")
        x._rfqNo = dr.GetString("RFQ_NO").TrimEnd
        x._itemNo = dr.GetString("ITEM_NO").TrimEnd
        x._itemCode = dr.GetString("ITEM_CODE").TrimEnd
        x._itemDesc = dr.GetString("ITEM_DESC").TrimEnd
        x._quantity.Text = dr.GetDecimal("QUANTITY")
        Return x
    End Function

End Class

''' <summary>Cached list of the request for quotation lines of the current business entity.</summary>
<Serializable()> _
Public Class RQDInfoList
    Inherits ReadOnlyListBase(Of RQDInfoList, RQDInfo)

    Private Shared _list As RQDInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetRQDInfoList() As RQDInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of RQDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Searches the full cached list by line number. The first match in LINE_NO order is returned,
    ''' and a miss leaves RetInfo as Nothing.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As RQDInfo = Nothing) As Boolean
        RetInfo = GetRQDInfoList.FirstOrDefault(Function(i) i.LineNo = pLineNo)
        Return RetInfo IsNot Nothing
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' All lines of every request load in LINE_NO order, with no per-request filter.
        POHeaderReader.Read("velvatix_PR_RFQDET", "ORDER BY LINE_NO", Nothing, Sub(dr) Add(RQDInfo.GetRQDInfo(dr)))
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Orders built by an import, posted (saved) together.</summary>
<Serializable()> _
Public Class POHList
    Inherits List(Of POH)

    ''' <summary>Saves every order and returns their references.</summary>
    Public Function PostRevision() As List(Of String)
        ' References are collected in list order, one for each saved order.
        Dim ids As New List(Of String)
        For Each x As POH In Me
            ' CSLA's Save returns the saved object, so the reference is read from that result
            ' rather than from x. An exception stops the loop, so later orders are not saved and
            ' no list is returned.
            ids.Add(x.Save().OrderRef)
        Next
        Return ids
    End Function
End Class

''' <summary>Requisitions built by an import, posted (saved) together.</summary>
<Serializable()> _
Public Class PRHList
    Inherits List(Of PRH)

    ''' <summary>Saves every requisition with its lines and returns their numbers.</summary>
    Public Function PostRevision() As List(Of String)
        Dim ids As New List(Of String)
        For Each x As PRH In Me
            ' The number is read from the object Save returns, which may differ from x once the
            ' save completes.
            ids.Add(x.Save().PrNo)
        Next
        Return ids
    End Function
End Class

''' <summary>Requests for quotation built by an import, posted (saved) together.</summary>
<Serializable()> _
Public Class RQHList
    Inherits List(Of RQH)

    ''' <summary>Saves every request with its lines and returns their numbers.</summary>
    Public Function PostRevision() As List(Of String)
        Dim ids As New List(Of String)
        For Each x As RQH In Me
            ' The same pattern as the other lists: the request number is taken from the object
            ' Save returns, and the loop ends at the first exception.
            ids.Add(x.Save().RfqNo)
        Next
        Return ids
    End Function
End Class

End Namespace
