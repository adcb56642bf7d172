' Supplies the database records the current user may access as a read-only list, cached in CSLA's
' client context. Lookups, the validation rule and the XML export all read through GetDBInfoList,
' so they share the cache that InvalidateCache clears. The list is built by DataPortal_Fetch,
' which keeps only rows whose data access group the user can reach. As a result, an inaccessible
' database behaves like an unknown code.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports velvatix.Helper

Namespace PS

  <Serializable()> _
  Public Class DBInfoList
    Inherits ReadOnlyListBase(Of DBInfoList, DBInfo)

#Region " Static constructors and transfer out methods "
    ''' <summary>
    ''' Exports the full DB objects whose codes lie in the inclusive range Code_From to Code_To,
    ''' compared as strings. It writes them to FileName as XML with one attribute per property and
    ''' returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
      Dim dt As New DataTable(GetType(DB).ToString)
      Dim oa As New Csla.Data.ObjectAdapter
      For Each velvatix As DBInfo In DBInfoList.GetDBInfoList
        If velvatix.Code >= Code_From And velvatix.Code <= Code_To Then
          oa.Fill(dt, DB.GetBO(velvatix.Code))
        End If
      Next
      ' Drops CSLA state properties from the export; exceptions from these removals are swallowed.
      Try
        dt.Columns.Remove("IsNew")
        dt.Columns.Remove("IsValid")
        dt.Columns.Remove("IsSavable")
        dt.Columns.Remove("IsDeleted")
        dt.Columns.Remove("IsDirty")
        dt.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try
      For Each dataCol As DataColumn In dt.Columns
        dataCol.ColumnMapping = MappingType.Attribute
      Next
      dt.WriteXml(FileName)
      Return dt.Rows.Count
    End Function

    Private Sub New()
      ' require use of factory method
    End Sub

    Public Shared Function GetDBInfo(ByVal DBCode As String) As DBInfo
      ' Starts from the "***" placeholder, so an unknown or inaccessible code returns a record
      ' with an empty description instead of Nothing.
      Dim Info As DBInfo = DBInfo.EmptyDBInfo
      ContainsCode(DBCode, Info)
      Return Info
    End Function

    Public Shared Function GetDescription(ByVal pDBCode As String) As String
      Return GetDBInfo(pDBCode).Description
    End Function
#End Region

#Region " Static fetch and cache Methods "
    Public Shared Function GetDBInfoList() As DBInfoList
      Const k_objConstant As String = "_DBInfoList_"
      ' Both this key and the one in InvalidateCache must stay identical, or clearing the cache
      ' would have no effect.
      Dim l_dbInfoList As DBInfoList = CType(ApplicationContext.ClientContext.Item(k_objConstant), DBInfoList)
      If l_dbInfoList Is Nothing Then
        l_dbInfoList = DataPortal.Fetch(Of DBInfoList)(New FilterCriteria())
        ApplicationContext.ClientContext.Item(k_objConstant) = l_dbInfoList
      End If
      Return l_dbInfoList
    End Function

    Public Shared Sub InvalidateCache()
      ApplicationContext.ClientContext.Item("_DBInfoList_") = Nothing
    End Sub
#End Region

#Region " ContainsCode method "
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As DBInfo = Nothing) As Boolean
      ' "***" counts as present without a search, and RetInfo is left as the caller passed it.
      If Code = "***" Then Return True
      ' Searches the cached list in order and returns the first record whose code matches exactly,
      ' case included.
      For Each info As DBInfo In DBInfoList.GetDBInfoList
        If info.Code = Code Then
          RetInfo = info
          Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Validation rule form: it reads the rule's property from Target by name through late binding
    ''' and sets a localized "no such item" message when the code is not in the list.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
      Dim ID As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
      If ContainsCode(ID) Then
        Return True
      Else
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("DB"), ID)
        Return False
      End If
    End Function
#End Region

#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria

    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
      ' Events are suppressed and the list is unlocked only while loading, and it is locked again
      ' at the end. An exception inside the Using block leaves it unlocked.
      Me.RaiseListChangedEvents = False
      Me.IsReadOnly = False

      Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

        Dim query As IQueryable(Of velvatix.BO.SSINSTAL) = _
            From info In ctx.DataContext.SSINSTALs _
            Where info.INS_TB = "DBA"

        Dim dbnfo As DBInfo
        For Each dr As velvatix.BO.SSINSTAL In query
          dbnfo = DBInfo.FetchDBInfo(dr)
          ' Rows the user cannot access are dropped here, so they never reach the cache.
          If UsrMan.DAG.CanAccess(dbnfo.DataAccessGroup) Then Me.Add(dbnfo)
        Next
      End Using
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub
#End Region
  End Class

End Namespace
