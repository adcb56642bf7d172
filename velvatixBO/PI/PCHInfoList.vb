' Keeps a process-wide cached, read-only list of physical count headers (PCHInfo) loaded from the
' SMPCHDR table for the current business entity and site. Every lookup (GetPCHInfo,
' GetDescription, both ContainsCode overloads, TransferOut) reads through GetPCHInfoList. That
' method refetches whenever the cache was cleared by InvalidateCache or the current business
' entity code differs from the one recorded in the shared _DTB. The fetch reads _DTB as the
' table-name suffix, so _DTB must be set before the data portal call.
Imports Csla
Imports Csla.Windows
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.MM
Imports velvatix.BO.POS
Imports velvatix.BO.SM
Imports velvatix.BO.AR
Imports System.Xml.Linq


Namespace PI
<Serializable()> Public Class PCHInfoList
  Inherits ReadOnlyListBase(Of PCHInfoList, PCHInfo)

#Region "Business Methods"
  Private Const _SUNTB As String = ""
  Private Shared _List As PCHInfoList
  Private Shared _DTB As String = String.Empty
  
   ''' <summary>
   ''' Loads the full PCH object for each cached header whose Code lies between Code_From and
   ''' Code_To, both ends inclusive. The ObjectAdapter appends each object as a row, and the table
   ''' is written to FileName as XML. Returns the number of rows written.
   ''' </summary>
   Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    Dim LDA As New System.Data.DataTable(GetType(PCH).ToString)
    dim AD as new csla.data.objectadapter
    For Each Info As PCHInfo In PCHInfoList.GetPCHInfoList
      If Info.Code < Code_From OrElse Info.Code> Code_To Then Continue For
      AD.fill(LDA, PCH.GetBO(Info.ToString))
    Next
    ' The adapter also turns object status properties into columns, and these are dropped before
    ' export; if any Remove throws, the removals after it in this block are skipped.
    Try
      LDA.Columns.Remove("IsNew")
      LDA.Columns.Remove("IsValid")
      LDA.Columns.Remove("IsSavable")
      LDA.Columns.Remove("IsDeleted")
      LDA.Columns.Remove("IsDirty")
      LDA.Columns.Remove("BrokenRulesCollection")
    Catch ex As exception
    End Try
    ' Mapping every column as an attribute puts each row in one XML element, with the field values
    ' as its attributes.
    For Each col As System.Data.DataColumn In LDA.Columns
        col.ColumnMapping =  System.Data.MappingType.Attribute
    Next

    LDA.WriteXml(FileName) 
    Return LDA.Rows.Count()

  End Function
  ''' <summary>
  ''' Clears the cache first so the report always refetches from the database, then shreds the list
  ''' into one DataTable inside the returned list.
  ''' </summary>
  Public Shared Function GetMyReportDataset() As list(Of System.Data.DataTable)
  	invalidatecache  
    Dim LST1 As List(Of velvatix.BO.PI.PCHInfo)
    Dim LST As List(Of System.Data.DataTable)
    Dim shredder As New ObjectShredder(Of velvatix.BO.PI.PCHInfo)()
    Dim tables As New List(Of System.Data.DataTable)()
    
    LST1 = GetPCHInfoList.ToList
    tables.Add(shredder.Shred(LST1, Nothing, System.Data.LoadOption.OverwriteChanges))
    LST=tables
    Return LST
  End Function
 ''' <summary>
 ''' Instances come only through the data portal; recording the entity code here lets the fetch
 ''' choose the matching table suffix.
 ''' </summary>
 Private Sub new()
    _DTB = velvatixContext.CurrentBECode
  End sub
 
  ''' <summary>
  ''' Never returns Nothing: ContainsCode replaces info with the match, or with a fresh empty
  ''' PCHInfo for pPcNo.
  ''' </summary>
  Public Shared Shadows Function GetPCHInfo(ByVal pPcNo As Integer) As PCHInfo
    Dim info As PCHInfo = PCHInfo.EmptyPCHInfo(pPcNo)
    ContainsCode(pPcNo, info)
    Return info
  End Function
  
  
  Public Shared Shadows Function GetDescription(ByVal pPcNo as Integer ) As String
    Return GetPCHInfo(pPcNo).Description	
  End function
  
  
  
  ''' <summary>
  ''' Refetches when nothing is cached or the user has switched business entity since the last load;
  ''' otherwise the shared list is returned as is.
  ''' </summary>
  Public Shared Shadows Function GetPCHInfoList() As PCHInfoList
    If _List Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
      _DTB = velvatixContext.CurrentBECode
      _List = DataPortal.Fetch(Of PCHInfoList)(new FilterCriteria)
    END IF
    Return _List
  End Function

  Public Shared Sub InvalidateCache()
    _List = Nothing
  End Sub

  ''' <summary>
  ''' The first entry whose CompareTo(pPcNo) is 0 wins; RetInfo is always assigned, with an empty
  ''' PCHInfo when there is no match.
  ''' </summary>
  Public Shared Shadows Function ContainsCode(ByVal pPcNo As Integer, Optional ByRef RetInfo As PCHInfo = Nothing) As Boolean
    Dim _Default As PCHInfo = PCHInfo.EmptyPCHInfo(pPcNo)
    Dim LST As IEnumerable(Of PCHInfo) = ( _
        From info In GetPCHInfoList _
        Where info.compareto(pPcNo) = 0 _
        )

    For Each PCH As PCHInfo In LST
      RetInfo = PCH
      Return True
    Next
    RetInfo = _Default
    Return false
  End Function


  ''' <summary>
  ''' Validation rule form: reads the target property by name through late binding, and an empty
  ''' value passes. The value is converted to Integer implicitly for the lookup, and a miss sets a
  ''' localized "no such item" description.
  ''' </summary>
  Public Shared Shadows Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
    Dim pPcNo As String = CallByName(Target, e.PropertyName, Microsoft.VisualBasic.CallType.Get)
    If String.IsNullOrEmpty(pPcNo) Then Return True
    Dim RetInfo As PCHInfo = Nothing
    If ContainsCode(pPcNo, RetInfo) Then Return True
    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PCH"), pPcNo)
    Return False
  End Function

#End Region

#Region "Data Access"
  
  <Serializable()> Private Class FilterCriteria
  End Class

#If Not SILVERLIGHT Then
  ''' <summary>
  ''' The list is unlocked and change events are muted while rows are added, then both are restored.
  ''' A Nothing site is sent as an empty string.
  ''' </summary>
  Private Overloads Sub dataportal_fetch(ByVal criteria As FilterCriteria)
    RaiseListChangedEvents = False
    IsReadOnly = False
    Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
      cn.Open()
      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
        cm.CommandText = <Script>SELECT * FROM SMPCHDR<%= _DTB %> WHERE SITE=@SITE </Script>.Value.Trim()
        cm.Parameters.AddWithValue("@SITE", If(velvatixContext.MySite, String.Empty))
        Using dr As New SafeDataReader(cm.ExecuteReader())
          While dr.Read()
            Dim info As PCHInfo = velvatix.BO.PI.PCHInfo.GetPCHInfo(dr)
            Me.Add(info)
          End While
        End Using
      End Using
    End Using
    IsReadOnly = True
    RaiseListChangedEvents = True
  End Sub
#End If

#End Region

End Class
End Namespace
