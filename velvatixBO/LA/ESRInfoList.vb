' Loads every ESR entry for the current business entity and ledger, caches it in a shared field,
' and answers key lookups against that cache. GetESRInfoList refetches through the CSLA data
' portal when the cache is empty or when the context's BE code or ledger has changed. The lookup
' methods go through it and match with ESRInfo.CompareTo. TransferOut exports a code range of full
' ESR records to an XML file.
Imports Csla
Imports System.Collections.Generic
Imports System.Linq
Imports Csla.Data
Imports velvatix.Helper

Namespace LA
<Serializable()> _
Public Class ESRInfoList
  Inherits ReadOnlyListBase(Of ESRInfoList, ESRInfo)

#Region " Business Methods "

  Private Const _SUNTB As String = "ESR"
  Private Shared _list As ESRInfoList
  'cache the current list controlled by the _DTB and _LDG variables and code in factory methods
  Private Shared _DTB As String = String.Empty
  Private Shared _LDG As String = String.Empty

#End Region

  ''' <summary>
  ''' Keeps cached entries whose account code lies inside the inclusive text range and loads each
  ''' full ESR by its key. It then drops the CSLA state columns, writes attribute-style XML and
  ''' returns the number of rows exported.
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    Dim dtb As New DataTable(GetType(ESR).ToString)
    Dim J1 As New Csla.Data.ObjectAdapter
    For Each r As ESRInfo In GetESRInfoList()
      If r.Code >= Code_From AndAlso r.Code <= Code_To Then
        J1.Fill(dtb, ESR.GetBO(r.ToString))
      End If
    Next
    ' An exception on any removal stops the remaining removals and is ignored, and the export
    ' continues.
    Try
      dtb.Columns.Remove("IsNew")
      dtb.Columns.Remove("IsValid")
      dtb.Columns.Remove("IsSavable")
      dtb.Columns.Remove("IsDeleted")
      dtb.Columns.Remove("IsDirty")
      dtb.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception

    End Try
    For Each r As DataColumn In dtb.Columns
      r.ColumnMapping = MappingType.Attribute
    Next
    dtb.WriteXml(FileName)
    Return dtb.Rows.Count
  End Function
  Private Sub New()
    ' prevent direct create
    _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    _LDG = velvatix.Helper.Context.velvatixContext.CurrentLDG
  End Sub

#Region " Delcared Methods "
  Public Shared Function GetESRInfo(pAccntCode As String _
    , pTreference As String _
    , pJrnalNo As String _
    , pJrnalLine As String _
      ) As ESRInfo
    ' Returns the cached match when one exists. Otherwise it returns the blank entry from
    ' ContainsID, whose keys are empty.
    Dim info As ESRInfo = ESRInfo.EmptyESRInfo(pAccntCode,pTreference,pJrnalNo,pJrnalLine)
    Dim key As String = info.ToString
    ContainsID(key, info)
    Return info
  End Function

  Public Shared Function GetESRInfoList() As ESRInfoList
    ' A switch of ledger or BE code forces a fresh fetch, even if the list was loaded moments
    ' earlier.
    If _list Is Nothing OrElse _
    _DTB <> Context.velvatixContext.CurrentBECode OrElse _
      _LDG <> Context.velvatixContext.CurrentLDG Then
      _DTB = Context.velvatixContext.CurrentBECode
      _LDG = Context.velvatixContext.CurrentLDG
      _list = Nothing
      _list = DataPortal.Fetch(Of ESRInfoList)(New FilterCriteria())
    End If

    Return _list
  End Function

  Public Shared Sub InvalidateCache()
    _list = Nothing
  End Sub

  Public Shared Function ContainsCode(pAccntCode As String _
    , pTreference As String _
    , pJrnalNo As String _
    , pJrnalLine As String _
    , pLdg As String _
    , Optional ByRef RetInfo As ESRInfo = Nothing) As Boolean

    Dim info As ESRInfo = ESRInfo.EmptyESRInfo(pAccntCode,pTreference,pJrnalNo,pJrnalLine)
      Dim InfoList = _
      From InfoListItem In GetESRInfoList() _
      Where InfoListItem.CompareTo(info) = 0

      ' The loop variable is the ByRef parameter, so the first match goes back to the caller
      ' before True is returned. On a miss, the caller gets the probe that carries the requested
      ' key.
      For Each RetInfo In InfoList
        Return True
      Next
    RetInfo = info
    Return False
  End Function

  Public Shared Function ContainsID(ID As String _
    , Optional ByRef RetInfo As ESRInfo = Nothing) As Boolean

    Dim info As ESRInfo = ESRInfo.EmptyESRInfo()
    Dim InfoList = _
      From InfoListItem In GetESRInfoList() _
    Where InfoListItem.CompareTo(ID) = 0

    ' On a miss, RetInfo becomes a blank entry with empty keys, not one that carries ID.
    For Each RetInfo In InfoList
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

  ''' <summary>
  ''' List-changed events are muted, and the read-only lock is lifted, only while rows are added.
  ''' Rows must match the recorded BE code, the fixed table name, and the ledger with every 'A'
  ''' removed, so ledger 'XA1' matches LOOKUP 'X1'.
  ''' </summary>
  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

    RaiseListChangedEvents = False
    IsReadOnly = False
    Using CTX = velvatix.BO.ContextManager(Of velvatix.BO.REF_DATADataContext).GetDataContext
      Dim LDG = _LDG.Replace("A", String.Empty)
      Dim query = From _row In CTX.DataContext.SSRFMSCs _
        Where _row.SUN_DB = _DTB AndAlso _
          _row.SUN_TB = _SUNTB AndAlso _
          _row.LOOKUP = LDG _
      Select _row

      For Each _ESR In query
        Dim newInfo As ESRInfo = ESRInfo.GetESRInfo(_ESR)
        Add(newInfo)
      Next

    End Using

    IsReadOnly = True
    RaiseListChangedEvents = True
  End Sub

  

#End Region

End Class
End Namespace
