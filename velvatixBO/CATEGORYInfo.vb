' Builds read-only category lookup records from reference-table rows, where each row's packed data
' text is cut into fields by ClassSchema(Of CATEGORY).GetSubData. CATEGORYInfoList keeps one
' shared list, cached for the BE code that was current when it was fetched. Callers reach records
' through GetCATEGORYInfoList, ContainsCode, GetCATEGORYInfo and GetDescription, and codes are
' matched by CompareTo on trimmed text. InvalidateCache, on either class, clears the cache so the
' next read fetches again through the CSLA data portal. The list also supports an XML export for a
' code range, a report table, and a validation rule for category codes.
Imports Csla
Imports velvatix.Helper
Imports EkBase_VS
Imports System.ComponentModel
<Serializable()> _
Public Class CATEGORYInfo : Inherits ReadOnlyBase(Of CATEGORYInfo) : Implements IComparable, IInfo
#Region "Business Properties"
  Private _lookupCategory As String = String.Empty
  Private _lookupType As String = String.Empty
  Friend _descriptn As String = String.Empty
  Friend _header As String = String.Empty
  Private _linkTo As String = String.Empty
  ''' <summary>
  ''' Kept as parsed. The Len property reports a stored 0 as 15.
  ''' </summary>
  Private _len As Integer
  ''' <summary>
  ''' Typed Object but given a trimmed string, so NonValidated calls ToUpper through late binding.
  ''' The empty default reads as False.
  ''' </summary>
  Private _nonValidated As Object = String.Empty
  Public ReadOnly Property LookupCategory() As String
    Get
      Return _lookupCategory
    End Get
  End Property

  Public ReadOnly Property LookupType() As String
    Get
      Return _lookupType
    End Get
  End Property

  Public ReadOnly Property Descriptn() As String
    Get
      Return _descriptn
    End Get
  End Property
  Public ReadOnly Property Header() As String
    Get
      Return _header
    End Get
  End Property
  Public ReadOnly Property LinkTo() As String
    Get
      Return _linkTo
    End Get
  End Property
  Public ReadOnly Property Len() As Integer
    Get
      If _len = 0 Then Return 15
      Return _len
    End Get
  End Property
  Public ReadOnly Property NonValidated() As Boolean
    Get
      ' "Y" in any case, with blanks around it, counts as non-validated. For example " y " gives
      ' True, while "N" or empty gives False.
      Return _nonValidated.ToUpper.Trim = "Y"
    End Get
  End Property
#End Region

#Region "Overrides"

  ''' <summary>
  ''' CSLA identity, and so equality, rests on the category code alone.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _lookupCategory
  End Function

  ''' <summary>
  ''' Compares this record's trimmed code with the trimmed text of the argument, so "AB " against "
  ''' AB" gives 0. ContainsCode relies on a result of 0 to find a record.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim dummy As String = IDObject.ToString
    Dim op As String = dummy.Trim
    ' Select Case with Is < and Is > uses VB string comparison, so the file's Option Compare
    ' setting decides case handling.
    Select Case _lookupCategory.Trim
      Case Is < op
        Return -1
      Case Is > op
        Return 1
      Case Else
        Return 0
    End Select

  End Function
  ''' <summary>
  ''' Alias of lookupCategory (internally is LC)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _lookupCategory
    End Get
  End Property
  ''' <summary>
  ''' Alias of lookupType (internally is LK)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _lookupType
    End Get
  End Property
  ''' <summary>
  ''' Alias of descritpn (internally is LD)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property
#End Region


#Region "Business Properties"

  Private _infoQdId As String = String.Empty
  Private _infoCode As String = String.Empty
  Private _infoLookupAlt As String = String.Empty
  Private _infoDescriptn As String = String.Empty
  Private _infoDescriptn1 As String = String.Empty
  Private _infoStatus As String = String.Empty

  Public ReadOnly Property InfoQdID() As String
    Get
      Return _infoQdId
    End Get
  End Property
  Public ReadOnly Property InfoCode() As String
    Get
      Return _infoCode
    End Get
  End Property
  Public ReadOnly Property InfoLookupAlt() As String
    Get
      Return _infoLookupAlt
    End Get
  End Property
  Public ReadOnly Property InfoDescriptn() As String
    Get
      Return _infoDescriptn
    End Get
  End Property
  Public ReadOnly Property InfoDescriptn1() As String
    Get
      Return _infoDescriptn1
    End Get
  End Property
  Public ReadOnly Property InfoStatus() As String
    Get
      Return _infoStatus
    End Get
  End Property
#End Region

#Region "Cache Invalidation"

  ''' <summary>
  ''' Clears the shared list cache, so the next GetCATEGORYInfoList call fetches again.
  ''' </summary>
  Public Overloads Sub InvalidateCache()

    CATEGORYInfoList.InvalidateCache()

  End Sub

#End Region

#Region " ctors & factory "

  ''' <summary>
  ''' DataPortal_Fetch calls this for each matching row.
  ''' </summary>
  Friend Shared Function GetCATEGORYInfo(ByVal dr As velvatix_RFMSC) As CATEGORYInfo

    Return New CATEGORYInfo(dr)

  End Function
  ''' <summary>
  ''' Gives a placeholder that carries only the code. Its strings are empty, Len reports 15 and
  ''' NonValidated is False. Lookups return this placeholder when nothing is found.
  ''' </summary>
  Public Shared Function EmptyCATEGORYInfo(Optional ByVal pCategory As String = "") As CATEGORYInfo

    Dim info As CATEGORYInfo = New CATEGORYInfo()
    With info
      ._lookupCategory = pCategory
    End With
    Return info

  End Function
  Private Sub New(ByVal _CATEGORY As velvatix_RFMSC)
    With _CATEGORY

      ' The code is read from KEY_FIELDS, and every other field is read from this packed data
      ' text.
      Dim Data As String = .PSM_DATA
      ' following columns for TO only data need key fields to be read
      _lookupCategory = ClassSchema(Of CATEGORY).GetSubData("_lookupCategory", .KEY_FIELDS).Trim
      ' following columns for TO + DB data could read data only
      _lookupType = ClassSchema(Of CATEGORY).GetSubData("_lookupType", Data).Trim
      ' Only trailing blanks are removed, so leading spaces in the description survive, unlike the
      ' other fields.
      _descriptn = ClassSchema(Of CATEGORY).GetSubData("_descriptn", Data).TrimEnd
      _header = ClassSchema(Of CATEGORY).GetSubData("_header", Data).Trim
      _linkTo = ClassSchema(Of CATEGORY).GetSubData("_linkTo", Data).Trim
      _len = SmartInt32.StringToInt(ClassSchema(Of CATEGORY).GetSubData("_len", Data).Trim)
      _nonValidated = ClassSchema(Of CATEGORY).GetSubData("_nonValidated", Data).Trim
      _infoQdId = ClassSchema(Of CATEGORY).GetSubData("_infoQdId", Data).Trim
      _infoCode = ClassSchema(Of CATEGORY).GetSubData("_infoCode", Data).Trim
      _infoDescriptn = ClassSchema(Of CATEGORY).GetSubData("_infoDescriptn", Data).Trim
      _infoDescriptn1 = ClassSchema(Of CATEGORY).GetSubData("_infoDescriptn1", Data).Trim
      _infoLookupAlt = ClassSchema(Of CATEGORY).GetSubData("_infoLookupAlt", Data).Trim
      _infoStatus = ClassSchema(Of CATEGORY).GetSubData("_infoStatus", Data).Trim
      Exit Sub
    End With

  End Sub

  Private Sub New()
  End Sub

#End Region

End Class
<Serializable()> _
Public Class CATEGORYInfoList : Inherits ReadOnlyListBase(Of CATEGORYInfoList, CATEGORYInfo)
  Private Const _SUNTB As String = ""
  ''' <summary>
  ''' The shared cache, and the BE code it was loaded for. GetCATEGORYInfoList compares that BE code
  ''' with the current one.
  ''' </summary>
  Private Shared _list As CATEGORYInfoList
  Private Shared _DTB As String = String.Empty
  ''' <summary>
  ''' Walks the cached list and keeps codes inside the inclusive range by string comparison. For
  ''' each kept code it loads the full CATEGORY object into the table through ObjectAdapter. It then
  ''' writes XML and returns the row count. With a range of "A" to "C", the code "B2" is kept but
  ''' "C1" is not, because "C1" sorts after "C".
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

    '
    ' Transfer out Gruppi subset in Dataset
    '
    Dim DistTable As New DataTable(GetType(CATEGORY).ToString)
    Dim da As New Csla.Data.ObjectAdapter
    For Each info As CATEGORYInfo In GetCATEGORYInfoList()
      If info.Code >= Code_From AndAlso info.Code <= Code_To Then
        da.Fill(DistTable, CATEGORY.GetBO(info.ToString))
      End If
    Next

    ' and then write it to the file system
    Try
      ' All removals share one Try block. If one column is missing, its error is swallowed and the
      ' removals after it do not run.
      DistTable.Columns.Remove("IsNew")
      DistTable.Columns.Remove("IsValid")
      DistTable.Columns.Remove("IsSavable")
      DistTable.Columns.Remove("IsDeleted")
      DistTable.Columns.Remove("IsDirty")
      DistTable.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception
    End Try
    For Each col As DataColumn In DistTable.Columns
      ' Attribute mapping writes each row as one element with its fields as attributes.
      col.ColumnMapping = MappingType.Attribute
    Next
    DistTable.WriteXml(FileName)

    Return DistTable.Rows.Count
  End Function
  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    ' Clears the cache first, so the report reflects the current stored data.
    InvalidateCache()
    Dim m As List(Of CATEGORYInfo) = GetCATEGORYInfoList.ToList
    Dim shredder As New ObjectShredder(Of CATEGORYInfo)
    Dim ds As New List(Of DataTable)
    ' prepare data (it is needed to recognize objectShredder information)
    ds.Add(shredder.Shred(m, Nothing, LoadOption.OverwriteChanges))
    Return ds
  End Function

  Private Sub New()
    ' Records the current BE code. GetCATEGORYInfoList also sets _DTB before fetching, and
    ' DataPortal_Fetch filters on it.
    _DTB = Helper.Context.velvatixContext.CurrentBECode()
  End Sub
  ''' <summary>
  ''' Returns the description of category as text
  ''' </summary>
  ''' <param name="pCategory">category to look up.</param>
  ''' <returns>
  ''' _descriptn  if code exists in CATEGORY.
  ''' otherwise the description from the ND list for a class code (letter and digit),
  ''' or the resource text of the code.
  ''' </returns>
  ''' <remarks></remarks>
  Public Shared Function GetCATEGORYInfo(ByVal pCategory As String) As CATEGORYInfo
    ' Lookup order is cached code first, then letter+digit codes such as "B3" from the ND list,
    ' then the resource string keyed by the code. Header gets the same text as the description.
    Dim RetInfo As CATEGORYInfo = CATEGORYInfo.EmptyCATEGORYInfo(pCategory)
    If ContainsCode(pCategory, RetInfo) Then Return RetInfo


    If pCategory.MatchesRegExp("^[A-Z][0-9]$", True) Then
      ' if missing from categories, in case it's an AS class
      ' returns Description from name/description of AS table...
      RetInfo._descriptn = LA.NDInfoList.GetDescription(pCategory)
      RetInfo._header = LA.NDInfoList.GetDescription(pCategory)
    Else
      RetInfo._descriptn = SatResourceProxy.ResStr(pCategory)
      RetInfo._header = SatResourceProxy.ResStr(pCategory)
    End If
    Return RetInfo
  End Function
  Public Shared Function GetDescription(ByVal pCategory As String) As String
    Return GetCATEGORYInfo(pCategory).Description
  End Function

  Public Shared Function GetCATEGORYInfoList() As CATEGORYInfoList

    ' Refetches when nothing is cached or the BE code has changed. For example, after a switch
    ' from BE "X" to "Y", the list is reloaded with rows for "Y".
    If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
      _DTB = Context.velvatixContext.CurrentBECode
      _list = DataPortal.Fetch(Of CATEGORYInfoList)(New FilterCriteria())
    End If

    Return _list

  End Function

  Public Shared Sub InvalidateCache()
    _list = Nothing
  End Sub
  ''' <summary>
  ''' Checks the SysCats values. On both paths RetInfo comes back as the placeholder, not a stored
  ''' record.
  ''' </summary>
  Public Shared Function ContainsSysCode(ByVal pCategory As String, Optional ByRef RetInfo As CATEGORYInfo = Nothing) As Boolean
    RetInfo = CATEGORYInfo.EmptyCATEGORYInfo(pCategory)
    If SysCats.GetMyValues.Contains(pCategory) Then
      RetInfo = RetInfo
      Return True
    End If
    RetInfo = RetInfo
    Return False
  End Function
  Public Shared Function ContainsCode(ByVal pCategory As String, Optional ByRef RetInfo As CATEGORYInfo = Nothing) As Boolean
    RetInfo = CATEGORYInfo.EmptyCATEGORYInfo(pCategory)
    ' The query is deferred and runs over the cached list. The first match is returned and later
    ' duplicates are ignored.
    Dim info = From e As CATEGORYInfo In CATEGORYInfoList.GetCATEGORYInfoList Where e.CompareTo(pCategory) = 0
    For Each element In info
      RetInfo = element
      Return True
    Next
    RetInfo = RetInfo
    Return False
  End Function
  ''' <summary>
  ''' CSLA rule handler. It reads the checked property by name through late binding and sets
  ''' e.Description when the rule fails.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

    Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

    ' An empty value passes here, so whether a value is required must be checked elsewhere.
    If String.IsNullOrEmpty(Code) Then Return True

    ' Reserved codes pass without a lookup, for example "Period", "EMP" or any letter+digit such
    ' as "K7".
    If Code.MatchesRegExp("^CA$|^AR$|^[A-Z][0-9]$|^LO$|^NA$|^BK$|^CN$|^IR$|^Period$|^LOC$|^ND$|^NC$|^DC$|^CV$|^JP$|^RD$|^EMP$|^EQU$|^QD$", True) Then
      Return True
    End If
    If ContainsCode(Code, Nothing) Then Return True
    ' The message fills the NOSUCHITEM resource format with the category label and the rejected
    ' code.
    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LookupCategory"), Code)
    Return False

  End Function
  ''' <summary>
  ''' Builds a new list on each call, holding only records whose NonValidated is False. The cached
  ''' list is left unchanged.
  ''' </summary>
  Public Shared Function GetValidatedCategories() As CATEGORYInfoList

    ' Drops the cache when the BE code has changed. GetCATEGORYInfoList would also refetch in that
    ' case.
    If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
    Dim list As New CATEGORYInfoList

    ' A CSLA read-only list must be writable to Add, and change events are held back during
    ' loading. The order is restored afterwards.
    list.RaiseListChangedEvents = False
    list.IsReadOnly = False
    For Each info As CATEGORYInfo In (From e In _
                                    GetCATEGORYInfoList() _
                                    Where Not e.NonValidated).ToList
      list.Add(info)
    Next
    list.RaiseListChangedEvents = True
    list.IsReadOnly = True

    Return list

  End Function


#Region "Data Access"

  ''' <summary>
  ''' Has no members. It only selects the matching DataPortal_Fetch overload.
  ''' </summary>
  <Serializable()> _
  Private Class FilterCriteria
  End Class

  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

    Me.RaiseListChangedEvents = False
    Me.IsReadOnly = False
    ' Loads rows for the BE code in _DTB whose table tag is "CAT", turning each one into a
    ' CATEGORYInfo.
    Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim q = From ct As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
              Where ct.VELVATIX_DB = _DTB AndAlso _
                 ct.VELVATIX_TB = "CAT"
      For Each _CATEGORY As velvatix_RFMSC In q
        Dim info As CATEGORYInfo = CATEGORYInfo.GetCATEGORYInfo(_CATEGORY)
        Me.Add(info)
      Next
    End Using
    ' Locks the list again after loading, in reverse order of the unlocking steps.
    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True

  End Sub

#End Region

End Class
