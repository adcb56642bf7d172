Imports System.Data.SqlClient

Imports System.Web
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

''' <summary>
''' Shared members keep one cached full list and one id dictionary, each tied to the business-entity
''' code that was current when it was built. The other getters fetch a fresh list from SQL on every
''' call.
''' </summary>
<Serializable()> _
Public Class PFDInfoList
  Inherits Csla.ReadOnlyListBase(Of PFDInfoList, PFDInfo)
  Implements IQueryWorkSheet


#Region " Properties and Methods "
#Region " Module Specified "
  Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
    ExceptionThower.BusinessRuleStop("Transferout not supported")
    TransferOut = Nothing
  End Function

  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    ExceptionThower.BusinessRuleStop("Report not supported")
    Return Nothing
  End Function

  ''' <summary>
  ''' Always queries the database rather than the cache. An item is returned only when exactly one
  ''' row matches; with zero rows or several, the result is an empty PFDInfo that carries just the
  ''' requested id. EmptyPFDInfo is shared, so the unassigned ret is never dereferenced.
  ''' </summary>
  Public Shared Function GetPFDInfo(pFormDataId As Integer) As PFDInfo
    Dim ret As PFDInfo = ret.EmptyPFDInfo(pFormDataId)
    With GetPFDInfoListByFormDataId(pFormDataId)
      If .Count = 1 Then Return .Item(0)
    End With
    Return ret
  End Function

  ''' <summary>
  ''' Because this goes through GetPFDInfo, an unknown id yields the description of the empty
  ''' fallback object.
  ''' </summary>
  Public Shared Function GetDescription(pFormDataId As Integer) As String
    Return PFDInfoList.GetPFDInfo(pFormDataId).Description
  End Function

  Public Shared Function EmptyPFDInfoList() As PFDInfoList
    Return New PFDInfoList
  End Function
  ''' <summary>
  ''' Holds the business-entity code that DataPortal_Fetch uses as the table-name suffix in its
  ''' default query. Both the constructor and GetPFDInfoList set it.
  ''' </summary>
  Private Shared _DTB As String = String.Empty
  ''' <summary>
  ''' Serializes every DataPortal_Fetch, so concurrent fetches never touch _DTB or fill a list at
  ''' the same time.
  ''' </summary>
  Private Shared _lockObj As New Object

#End Region


  Private Const _SUNTB As String = ""

  ''' <summary>
  ''' Captures the business-entity code current when the list is created, so the default query
  ''' targets that context.
  ''' </summary>
  Private Sub New()
    _DTB = Context.velvatixContext.CurrentBECode
  End Sub

  ''' <summary>
  ''' DataPortal_Fetch executes the SQL text unchanged; an empty string makes it fall back to the
  ''' default full-table query.
  ''' </summary>
  Public Shared Function GetPFDInfoListByScript(ByVal SqlText As String) As PFDInfoList
    Dim criteria As New FilterCriteria
    criteria._sqlText = SqlText
    Return Csla.DataPortal.Fetch(Of PFDInfoList)(criteria)
  End Function

  ''' <summary>
  ''' An empty form code returns an empty list without touching the database.
  ''' </summary>
  Public Shared Function GetPFDInfoListByFormCode(pFormCode As String) As PFDInfoList
    If String.IsNullOrEmpty(pFormCode) Then Return EmptyPFDInfoList
    Dim qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildPFD_Inquiry(pFormCode)
    Return GetPFDInfoListByQd(qd)
  End Function

  Public Shared Function GetPFDInfoListByFormDataId(pFormDataId As Integer) As PFDInfoList
    Dim qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildPFD_ByFormDataId(pFormDataId)
    Return GetPFDInfoListByQd(qd)
  End Function

  Public Shared Function GetPFDInfoListByDic(dic As Dictionary(Of String, String)) As PFDInfoList
    Dim qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildPFD_Inquiry("")
    qd.AddFilterDictionary(dic)
    Dim str As String = qd.BuildSQL("", "")
    Dim criteria As New FilterCriteria With {
          ._sqlText = str
            }
    Return Csla.DataPortal.Fetch(Of PFDInfoList)(criteria)
  End Function

  ''' <summary>
  ''' Common path for the QD-based getters. Filters are added to the caller's QD before BuildSQL, so
  ''' the QD object itself is modified.
  ''' </summary>
  Public Shared Function GetPFDInfoListByQd(pQD As SQLBuilder.QD, Optional dic As Dictionary(Of String, String) = Nothing) As PFDInfoList
    pQD.AddFilterDictionary(dic)
    Dim str As String = pQD.BuildSQL("", "")
    Dim criteria As New FilterCriteria With {
          ._sqlText = str
            }
    Return Csla.DataPortal.Fetch(Of PFDInfoList)(criteria)
  End Function


  ''' <summary>
  ''' Reloads when there is no cached list or the current business-entity code differs from the one
  ''' it was loaded for; switching from one code to another forces a refetch.
  ''' </summary>
  Public Shared Function GetPFDInfoList() As PFDInfoList
    If _list Is Nothing Or _listDTB <> Context.velvatixContext.CurrentBECode Then
      _DTB = Context.velvatixContext.CurrentBECode
      _list = Csla.DataPortal.Fetch(Of PFDInfoList)(New FilterCriteria)
      _listDTB = _DTB
    End If
    Return _list
  End Function

  Private Shared _list As PFDInfoList
  Private Shared _listDTB As String = String.Empty

  ''' <summary>
  ''' Only the cached objects are cleared; the stored codes can stay as they are, because a missing
  ''' cache alone triggers a reload.
  ''' </summary>
  Public Shared Sub InvalidateCache()
    _list = Nothing
    _pfdDic = Nothing
  End Sub


  ''' <summary>
  ''' RetInfo is preset to an empty item, so callers never get Nothing. The integer id converts to
  ''' its string form to match the dictionary keys built from Code. On a miss, the function falls
  ''' through to the default False.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal pFormDataId As Integer, Optional ByRef RetInfo As PFDInfo = Nothing) As Boolean
    RetInfo = PFDInfo.EmptyPFDInfo(pFormDataId)
    If GetPFDDic.ContainsKey(pFormDataId) Then
      RetInfo = GetPFDDic.Item(pFormDataId)
      Return True
    End If
  End Function
#End Region

#Region "Data Access "

  <Serializable()> _
  Private Class FilterCriteria
    Friend _sqlText As String = String.Empty
  End Class


  ''' <summary>
  ''' The list is unlocked and change events are turned off while rows are added, then both are
  ''' restored. CSLA read-only lists reject Add while IsReadOnly is True.
  ''' </summary>
  Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    SyncLock _lockObj
      Me.RaiseListChangedEvents = False
      Me.IsReadOnly = False
      Using cn As New SqlConnection(Database.LanletecConnection)
        cn.Open()
        Using cm As SqlCommand = cn.CreateSQLCommand
          If String.IsNullOrEmpty(criteria._sqlText) Then
            With cm
              ' The default query reads the whole table for the captured business-entity code,
              ' newest ids first.
              .CommandText = <SqlText>
SELECT FORM_DATA_ID,PBF_CODE,REFERENCE,VERSION,DESCRIPTN,STATUS,UPDATED,UPDATED_TIME,UPDATED_BY,WORK_STATION,
DOCUMENT_DATE,WORK_STATION,LOCKED,FLAG1,FLAG2,FLAG3,FLAG4,FLAG5,ACCNT_CODE,CLIENT_CODE,EMPL_CODE,
ASSET_CODE,ITEM_CODE,LOCATION,CONTRACT_CODE,PART_NO,BAR_CODE,SERIAL_NO,DOC_VALUE1,DOC_VALUE2,DOC_VALUE3,DOC_VALUE4,DOC_VALUE5,DATA_FORMAT,REF1,REF2,REF3,REF4,REF5
FROM velvatix_FORM_DATA<%= _DTB %> ORDER BY FORM_DATA_ID DESC</SqlText>.Value.Trim
            End With
          Else
            cm.CommandText = criteria._sqlText
          End If
          Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
            While dr.Read
              Dim obj As PFDInfo = PFDInfo.GetPFDInfo(dr)
              Me.Add(obj)
            End While
          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End SyncLock
  End Sub

#End Region
#Region " IQueryWorkSheet "

  Private Shared _pfdDic As Dictionary(Of String, PFDInfo)
  Private Shared _pfdDicDTB As String = String.Empty
  Private Shared _pfdDicLock As New Object
  ''' <summary>
  ''' Builds the dictionary in a local variable and assigns it only when complete, under its own
  ''' lock, so callers never see a partly filled one. It is rebuilt when it is cleared or the
  ''' business-entity code changes.
  ''' </summary>
  Private Shared Function GetPFDDic() As Dictionary(Of String, PFDInfo)
    SyncLock _pfdDicLock
      If _pfdDic Is Nothing OrElse _pfdDicDTB <> Context.velvatixContext.CurrentBECode Then
        Dim dtb As String = Context.velvatixContext.CurrentBECode
        Dim dic As New Dictionary(Of String, PFDInfo)
        For Each i As PFDInfo In GetPFDInfoList()
          dic.Add(i.Code, i)
        Next
        _pfdDic = dic
        _pfdDicDTB = dtb
      End If
      Return _pfdDic
    End SyncLock
  End Function

  Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
    Return velvatix.Helper.Action.CommandOf(shortcut)
  End Function

  Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
    Return String.Empty
  End Function

  Function IconName() As String Implements IQueryWorkSheet.IconName
    Return "PFD"
  End Function

  Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
    Return "PFD"
  End Function

  ''' <summary>
  ''' The returned command names are used as written, including the spelling "Seperator".
  ''' </summary>
  Function myCommands() As String() Implements IQueryWorkSheet.myCommands
    Return {"Create", "Copy", "Amend", "Delete", "Seperator", "Document"}
  End Function

  Function myFullName() As String Implements IQueryWorkSheet.myFullName
    Return GetType(PBF).ToString & ".Run"
  End Function

  Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
    Return 0
  End Function

  Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

  End Sub

#End Region

End Class
