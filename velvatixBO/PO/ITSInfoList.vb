' Keeps one shared, lazily loaded list of supplier item records for the current business entity
' and offers lookups and exports over it. GetITSInfoList fetches through the CSLA data portal when
' the cache is empty or the context's entity code differs from the code the cache was built for.
' DataPortal_Fetch reads only rows tagged with that code. The Contains methods scan the cached
' list and always set RetInfo, either to the match or to a placeholder.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.Linq
Imports System.Linq.Expressions

Namespace PO
<Serializable()> _
Public Class ITSInfoList
  Inherits Csla.ReadOnlyListBase(Of ITSInfoList, ITSInfo)

  Private Const _SUNTB As String = ""

#Region "List Files"

  Private Shared _list As ITSInfoList
  ''' <summary>
  ''' The entity code the cached list was loaded for; DataPortal_Fetch filters on it, so it must be
  ''' set before each fetch.
  ''' </summary>
  Private Shared _DTB As String = String.Empty

#End Region

  Public Shared Function TransferOut(ByVal Code_From As String, Code_To As String, ByVal FileName As String) As Integer
    Dim dt As New DataTable(GetType(ITS).ToString)
    Dim oa As New Csla.Data.ObjectAdapter
    For Each info In GetITSInfoList()
      ' The range is inclusive and string-based: "A100" to "A199" takes "A150" but not "A2", which
      ' sorts after "A199".
      If info.Code >= Code_From AndAlso info.Code <= Code_To Then
        ' Each matching code loads the full ITS object by its id, so the exported columns come
        ' from ITS rather than from this list.
        oa.Fill(dt, ITS.GetBO(info.ToString))
      End If
    Next
    Try
      ' CSLA status properties are dropped; an exception ends the removals without stopping the
      ' export.
      dt.Columns.Remove("IsNew")
      dt.Columns.Remove("IsValid")
      dt.Columns.Remove("IsSavable")
      dt.Columns.Remove("IsDeleted")
      dt.Columns.Remove("IsDirty")
      dt.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception

    End Try
    For Each col As DataColumn In dt.Columns
      ' With attribute mapping, WriteXml writes each row as one element whose column values are
      ' attributes.
      col.ColumnMapping = MappingType.Attribute
    Next
    dt.WriteXml(FileName)
    Return dt.Rows.Count
  End Function

  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    ' Forces a fresh database read instead of reusing the cache.
    InvalidateCache()

    Dim db = GetITSInfoList.ToList()

    Dim shredder As New ObjectShredder(Of ITSInfo)
    Dim tables As New List(Of DataTable)
    tables.Add(shredder.Shred(db, Nothing, LoadOption.OverwriteChanges))
    Return tables
  End Function

#Region "Constructors"

  Private Sub New()
    _DTB = velvatixContext.CurrentBECode
  End Sub

#End Region

#Region " Reverse Factories"

  Public Shared Function GetITSInfo(ByVal pItemCode As String, ByVal pRanking As String) As ITSInfo
    ' On a miss, ContainsID replaces the probe with a blank instance, so the caller gets an empty
    ' code rather than the requested one.
    Dim info As ITSInfo = ITSInfo.EmptyITSInfo(pItemCode, CChar(pRanking))
    Dim ID As String = info.ToString
    ContainsID(ID, info)
    Return info
  End Function

  Public Shared Function GetITSInfoList() As ITSInfoList
    If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
      _DTB = velvatixContext.CurrentBECode
      _list = Csla.DataPortal.Fetch(Of ITSInfoList)(New FilterCriteria())
    End If
    Return _list
  End Function

  Public Shared Sub InvalidateCache()
    _list = Nothing
  End Sub

  Public Shared Function ContainsITS(ByVal pItemCode As String, ByVal pSupplier As String, Optional ByRef RetInfo As ITSInfo = Nothing) As Boolean
    Dim info As ITSInfo = ITSInfo.EmptyITSInfo(pItemCode)
    ' Parameters are trimmed but stored values are not; among several rankings for one supplier
    ' item, the lowest ranking is returned.
    Dim query = From data In GetITSInfoList Where data.Supplier.Equals(pSupplier.Trim) AndAlso data.ItemCode.Equals(pItemCode.Trim) Order By data.Ranking Take 1
    For Each item As ITSInfo In query
      RetInfo = item
      Return True
    Next
    RetInfo = info
    Return False
  End Function

  Public Shared Function ContainsCode(ByVal pItemCode As String, ByVal pRanking As String, Optional ByRef RetInfo As ITSInfo = Nothing) As Boolean

    Dim pInfo As ITSInfo = ITSInfo.EmptyITSInfo(pItemCode, CChar(pRanking))

    ' Matching goes through CompareTo, so stored codes are compared trimmed and only the first
    ' ranking character counts.
    Dim query = From data In GetITSInfoList Where data.CompareTo(pInfo) = 0
    For Each info In query
      RetInfo = info
      Return True
    Next
    RetInfo = pInfo
    Return False

  End Function

  Public Shared Function ContainsID(ID As String, Optional ByRef RetInfo As ITSInfo = Nothing) As Boolean
    Dim info As ITSInfo = ITSInfo.EmptyITSInfo("", vbNullChar)
    Dim query = From data In GetITSInfoList Where data.CompareTo(ID) = 0
    For Each item As ITSInfo In query
      RetInfo = item
      Return True
    Next
    RetInfo = info
    Return False
  End Function


#End Region

#Region " Data Access "

  <Serializable()> _
    Private Class FilterCriteria
  End Class

  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    ' Events are suppressed and the read-only lock is lifted so Add can run while loading; both
    ' are restored afterwards.
    Me.RaiseListChangedEvents = False
    Me.IsReadOnly = False

    Using ctx = ContextManager(Of ICDataContext).GetDataContext()
      Dim query = From _ITS In ctx.DataContext.SSRFITS Where _ITS.SUN_DB = _DTB
      For Each item As SSRFITS In query
        Dim data As ITSInfo = ITSInfo.GetITSInfo(item)
        Me.Add(data)
      Next

    End Using
    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub

#End Region

End Class

End Namespace
