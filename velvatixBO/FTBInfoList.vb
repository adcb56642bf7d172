' Loads the FTB entries from velvatix_RFMSC once and keeps them in shared caches for lookup,
' validation, export and reporting. GetFTBInfoList fills the list through the data portal on first
' use. GetFTBDic and GetCustomizedForms build their own caches from that list, and InvalidateCache
' clears all three together so the next call reloads from the database. GetFTBInfo and both
' ContainsCode overloads resolve codes through the dictionary, while TransferOut writes a range of
' codes to an XML file.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Common
Imports velvatix.BO.DataAccess
Imports System.Xml.Linq


<Serializable()> _
Public Class FTBInfoList
  Inherits ReadOnlyListBase(Of FTBInfoList, FTBInfo)

#Region " Business Methods "

  Private Const _DTB As String = ""
  ''' <summary>
  ''' Matched against VELVATIX_TB in the fetch query, and also used as the resource key for the item
  ''' name in validation messages.
  ''' </summary>
  Private Const _SUNTB As String = "FTB"
  Private Shared _list As FTBInfoList
  Private Shared _ftbDic As Dictionary(Of String, FTBInfo)
  Private Shared _customizedForms As List(Of String) = Nothing
  Private Shared _lockObj As New Object()

  ''' <summary>
  ''' The range is inclusive under the string operators: From "A" To "C" exports "B1" but not "C1",
  ''' because "C1" sorts after "C". Returns the number of rows written.
  ''' </summary>
  Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    Dim dt As DataTable = New DataTable(GetType(FTB).ToString)
    Dim ota As ObjectAdapter = New ObjectAdapter()
    For Each info As FTBInfo In GetFTBInfoList()
      If info.Code >= Code_From AndAlso info.Code <= Code_To Then
        ota.Fill(dt, FTB.GetBO(info.ToString()))
      End If
    Next

    ' The first Remove that fails ends the block, so the columns after it stay. When no code
    ' matched, Fill never ran and the table has no columns at all.
    Try
      dt.Columns.Remove("IsNew")
      dt.Columns.Remove("IsValid")
      dt.Columns.Remove("IsSavable")
      dt.Columns.Remove("IsDeleted")
      dt.Columns.Remove("IsDirty")
      dt.Columns.Remove("BrokenRulesCollection")
    Catch ex As Exception
      'For other little errors
    End Try

    'Ensure Column.ColumnMapping = System.Data.MappingType.Attribute
    For Each dc As DataColumn In dt.Columns
      ' Attribute mapping makes WriteXml write each field as an attribute of the row element
      ' instead of as a child element.
      dc.ColumnMapping = MappingType.Attribute
    Next

    dt.WriteXml(FileName)
    Return dt.Rows.Count
  End Function

  ''' <summary>
  ''' Clears every cache first so the report reads current database rows. Returns a list holding one
  ''' shredded table.
  ''' </summary>
  Public Shared Function GetMyReportDataset() As List(Of DataTable)
    'Load fresh data
    InvalidateCache()
    Dim ls As List(Of FTBInfo) = GetFTBInfoList.ToList
    Dim sh = New ObjectShredder(Of FTBInfo)()
    Dim ls2 As List(Of DataTable) = New List(Of DataTable)
    ls2.Add(sh.Shred(ls, Nothing, System.Data.LoadOption.OverwriteChanges))
    Return ls2
  End Function

  Private Sub New()
    ' require use of factory method 
  End Sub

  ''' <summary>
  ''' Never returns Nothing: an unknown id yields the EmptyFTBInfo placeholder, which ContainsCode
  ''' replaces through its ByRef argument on a hit.
  ''' </summary>
  Public Shared Function GetFTBInfo(ByVal pFtbId As String) As FTBInfo
    Dim RetInfo = FTBInfo.EmptyFTBInfo(pFtbId)
    ContainsCode(pFtbId, RetInfo)
    Return RetInfo
  End Function

  Public Shared Function GetDescription(pFtbId As String) As String
    Return GetFTBInfo(pFtbId).Description
  End Function

  Public Shared Function GetFTBInfoList() As FTBInfoList
    If _list Is Nothing Then
      _list = DataPortal.Fetch(Of FTBInfoList)(New FilterCriteria())
    End If
    Return _list
  End Function

  Public Shared Function GetCustomizedForms() As List(Of String)
    If _customizedForms Is Nothing Then
      _customizedForms = GetFTBInfoList.Select(Function(itm) itm.FormName).Distinct.ToList
    End If
    Return _customizedForms
  End Function

  Public Shared Sub InvalidateCache()
    _list = Nothing
    _ftbDic = Nothing
    _customizedForms = Nothing
  End Sub

  ''' <summary>
  ''' RetInfo is reset before the lookup so a miss never leaves the caller's earlier value in it.
  ''' The dictionary is keyed by Code.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal pFtbId As String _
                                      , Optional ByRef RetInfo As FTBInfo = Nothing) As Boolean

    RetInfo = FTBInfo.EmptyFTBInfo(pFtbId)
    If GetFTBDic.ContainsKey(pFtbId) Then
      RetInfo = GetFTBDic()(pFtbId)
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Reads the property named in e.PropertyName by late binding. An empty value passes, so only a
  ''' non-empty unknown code fails, and it gets the NOSUCHITEM message.
  ''' </summary>
  Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

    Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
    If String.IsNullOrEmpty(value) Then Return True
    If ContainsCode(value) Then Return True
    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM") _
                                  , SatResourceProxy.ResStr(_SUNTB), value)

    Return False

  End Function

#End Region

#Region " Data Access "

  <Serializable()> _
  Private Class FilterCriteria
  End Class

  ''' <summary>
  ''' A row is added only when its FtbId differs from the previous row's, so X, X, Y becomes X, Y.
  ''' This depends on the ORDER BY putting equal ids next to each other.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    SyncLock _lockObj
      Me.RaiseListChangedEvents = False
      Me.IsReadOnly = False

      Using cn As New SqlConnection(Database.LanletecConnection)
        cn.Open()
        Using cm As SqlCommand = cn.CreateSQLCommand
          cm.CommandText = <SqlText><![CDATA[SELECT * FROM velvatix_RFMSC WHERE VELVATIX_TB=']]><%= _SUNTB %><![CDATA[' ORDER BY KEY_FIELDS ASC, VELVATIX_DB ASC ]]></SqlText>.Value.Trim

          Dim latestRecord = String.Empty
          Using dr As New SafeDataReader(cm.ExecuteReader)
            While dr.Read()
              Dim info As FTBInfo = FTBInfo.GetFTBInfo(dr)
              If Not (latestRecord = info.FtbId) Then
                latestRecord = info.FtbId
                Me.Add(info)
              End If
            End While
          End Using
        End Using
      End Using

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End SyncLock
  End Sub

#End Region

  ''' <summary>
  ''' Built once from the cached list. Dictionary.Add throws if two entries share a Code.
  ''' </summary>
  Public Shared Function GetFTBDic() As Dictionary(Of String, FTBInfo)
    If _ftbDic Is Nothing Then
      _ftbDic = New Dictionary(Of String, FTBInfo)
      For Each item As FTBInfo In GetFTBInfoList()
        _ftbDic.Add(item.Code, item)
      Next
    End If
    Return _ftbDic
  End Function

End Class
