' Loads hierarchy rows from the velvatix_HIERARCHY table of the current business entity into
' read-only lists of HierarchyInfo and keeps one shared cached copy of the whole table.
' GetHierarchyInfoList fills that cache through DataPortal.Fetch, and GetHierarchyDic indexes the
' same list by code for ContainsCode and GetHierarchyInfo; InvalidateCache drops both and they are
' rebuilt on next use. Queries by type, by parent or by QD go straight to the database through
' DataPortal_Fetch with their own SQL and leave the cache alone. TransferOut and
' GetMyReportDataset turn the cached list into an XML file or DataTables.
Imports System
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.FilterOptions
Imports velvatix.Helper.Bases
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper.Enumerations
Imports velvatix.BO.DataAccess

<Serializable()> _
Public Class HierarchyInfoList
    Inherits ReadOnlyListBase(Of HierarchyInfoList, HierarchyInfo)
    ''' <summary>
    ''' Shared across the process: the cached list, the business-entity code it was loaded for,
    ''' and the code last used to build table names.
    ''' _lockObj serializes every fetch of this class.
    ''' </summary>
    Private Shared _list As HierarchyInfoList
    ''' <summary>
    ''' Appended directly to the table name in generated SQL, e.g. code 01 selects from
    ''' velvatix_HIERARCHY01.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _listDTB As String = String.Empty
    Private Shared _lockObj As New Object

#Region "Export Import"
    ''' <summary>
    ''' Exports entries whose HCode lies between Code_From and Code_To inclusive by string
    ''' comparison, e.g. range A to C includes "B2" but not "D"; each match is reloaded as a full
    ''' Hierarchy object before it becomes a row.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dtb As New System.Data.DataTable(GetType(Hierarchy).ToString)
        Dim adp As New ObjectAdapter()
        For Each Info As HierarchyInfo In GetHierarchyInfoList()
            If Info.HCode >= Code_From AndAlso Info.HCode <= Code_To Then
                adp.Fill(dtb, Hierarchy.GetBO(Info.ToString))
            End If
        Next
        Try
            ' ObjectAdapter makes columns from the business object's public properties, CSLA state
            ' flags included; these are dropped so only data reaches the file. One Try covers all
            ' six removals, so the first missing column ends the rest.
            dtb.Columns.Remove("IsNew")
            dtb.Columns.Remove("IsValid")
            dtb.Columns.Remove("IsSavable")
            dtb.Columns.Remove("IsDeleted")
            dtb.Columns.Remove("IsDirty")
            dtb.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try
        For Each col As DataColumn In dtb.Columns
            ' Attribute mapping makes WriteXml emit each field as an attribute of its row element
            ' rather than as a child element.
            col.ColumnMapping = MappingType.Attribute
        Next

        dtb.WriteXml(FileName)
        ' The count equals the number of exported entries.
        Return dtb.Rows.Count
    End Function
#End Region

#Region "ObjectShreds"
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clears the cache first so the report reflects the database now rather than an earlier
        ' load.
        InvalidateCache()
        Dim mysource As List(Of HierarchyInfo) = GetHierarchyInfoList.ToList
        Dim H1 As New ObjectShredder(Of HierarchyInfo)
        Dim App As New List(Of DataTable)
        App.Add(H1.Shred(mysource, Nothing, LoadOption.OverwriteChanges))
        Return App
    End Function
#End Region

#Region " Business Methods "
    Private Sub New()
        ' Only the data portal creates lists; each new list records the current business-entity
        ' code so the default query in DataPortal_Fetch reads that entity's table.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub
    Public Shared Function GetHierarchyInfo(ByVal pHId As String) As HierarchyInfo
        ' Never returns Nothing: on a miss the caller gets a blank item carrying only the
        ' requested id, so its Description is Nothing.
        Dim item As HierarchyInfo = HierarchyInfo.EmptyHierarchyInfo(pHId)
        ContainsCode(pHId, item)
        Return item
    End Function

    Public Shared Function GetDescription(ByVal pHId As String) As String
        Return GetHierarchyInfo(pHId).Description
    End Function

    Public Shared Function GetHierarchyInfoList() As HierarchyInfoList
        ' Reloads when nothing is cached or the business-entity code has changed since the last
        ' load, e.g. cache loaded for A while the current code is B.
        If _list Is Nothing Or Not _listDTB = Context.velvatixContext.CurrentBECode Then
            Dim beCode As String = Context.velvatixContext.CurrentBECode
            _DTB = beCode
            ' _DTB is stored before the fetch because the default query reads it; the empty script
            ' selects every row of the table.
            _list = DataPortal.Fetch(Of HierarchyInfoList)(New FilterCriteria(String.Empty))
            ' Set only after the fetch returns, so a load that throws leaves the check true and
            ' the next call tries again.
            _listDTB = beCode
        End If
        Return _list
    End Function



    Public Shared Function GetHierarchyInfoListByType(ByVal hDef As String) As HierarchyInfoList
        ' Single quotes in hDef are doubled, e.g. O'K becomes 'O''K', so the value stays one SQL
        ' literal. The table suffix is whatever _DTB last held, and every call fetches afresh.
        Dim s As String = <SqlText>SELECT * FROM velvatix_HIERARCHY<%= _DTB %> WHERE H_TYPE='<%= Replace(hDef, "'", "''") %>'</SqlText>.Value.Trim
        Return GetHierarchyInfoListByScript(s)
    End Function

    ''' <summary>
    ''' Queries the database on every call, filtering on the parent id; dic adds further filters.
    ''' </summary>
    Public Shared Function GetChildrenHierarchyInfoListByHID(ByVal hId As String, Optional ByVal dic As Dictionary(Of String, String) = Nothing) As HierarchyInfoList
        Dim _QD As QD = QD.NewQD("SYSHIE")
        QDFactory.Hierarchy.MakeUp_Query(_QD)

        _QD.AddFilter("HIERARCHY\PARENT_ID", "", hId, "")

        Return GetHierarchyInfoListByQD(_QD, dic)
    End Function

    Private Shared Function GetHierarchyInfoListByQD(ByVal _QD As QD, Optional ByVal dic As Dictionary(Of String, String) = Nothing) As HierarchyInfoList
        If _QD Is Nothing Then _QD = QD.NewQD("SYSHIE")
        ' Resets the column selection so every query through here returns the columns MakeUp_Query
        ' sets, whatever the caller had selected.
        _QD.Selected.Clear()
        QDFactory.Hierarchy.MakeUp_Query(_QD)

        'first apply Where Criteria
        _QD.AddFilterDictionary(dic)
        Dim pScript As String = _QD.BuildSQL("", "")
        Return GetHierarchyInfoListByScript(pScript)
    End Function


    Private Shared Function GetHierarchyInfoListByScript(ByVal pScript As String) As HierarchyInfoList
        Return DataPortal.Fetch(Of HierarchyInfoList)(New FilterCriteria(pScript))
    End Function

    Public Shared Sub InvalidateCache()
        ' GetHierarchyDic also rebuilds when the list instance changes, so after this the next
        ' call reloads the list and then the dictionary.
        _list = Nothing
        _hierarchyDic = Nothing
    End Sub


    Public Shared Function ContainsCode(ByVal pHId As String, Optional ByRef RetInfo As HierarchyInfo = Nothing) As Boolean
        ' RetInfo is reset first so a miss never leaves the caller's earlier value; the lookup
        ' loads the list and dictionary if they are not cached.
        RetInfo = HierarchyInfo.EmptyHierarchyInfo(pHId)
        If GetHierarchyDic.ContainsKey(pHId) Then
            RetInfo = GetHierarchyDic(pHId)
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        ' Reads the property named by the rule through late binding, so Target may be any object
        ' that has that property.
        Dim pHId As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(pHId) Then Return True 'for using with BusinessRules
        If ContainsCode(pHId) Then
            Return True
        Else
            ' The broken-rule text comes from the NOSUCHITEM resource, filled with the Hierarchy
            ' label and the value that was not found.
            e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("Hierarchy"), pHId)
            Return False
        End If
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' An empty script means no filter: DataPortal_Fetch then reads the whole table.
        ''' </summary>
        Friend _script As String = String.Empty
        Public Sub New(ByVal pScript As String)
            _script = pScript
        End Sub
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' One shared lock, so all fetches of this class, cached or ad hoc, run one at a time
        ' across threads.
        SyncLock _lockObj
            Me.RaiseListChangedEvents = False
            ' The list is writable only while rows are added, then made read-only again.
            IsReadOnly = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                ' create, execute, fill in a loop and dispose of the command object
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                    cm.CommandType = CommandType.Text

                    If Not String.IsNullOrEmpty(criteria._script) Then
                        cm.CommandText = criteria._script
                    Else
                        ' Default query, used by the cache load.
                        cm.CommandText = <SqlText>SELECT * FROM velvatix_HIERARCHY<%= _DTB %></SqlText>.Value.Trim
                    End If

                    Using dr As New SafeDataReader(cm.ExecuteReader())
                        While dr.Read()
                            Dim element As HierarchyInfo = HierarchyInfo.GetHierarchyInfo(dr)
                            Me.Add(element)
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock
    End Sub
#End Region

#Region " Customization "
    Private Shared _hierarchyDic As Dictionary(Of String, HierarchyInfo)
    Private Shared _hierarchyDicSource As HierarchyInfoList

    Private Shared Function GetHierarchyDic() As Dictionary(Of String, HierarchyInfo)
        Dim src As HierarchyInfoList = GetHierarchyInfoList()
        ' Rebuilds when the list instance differs from the one last indexed, e.g. after
        ' InvalidateCache or a change of business entity caused a reload.
        If _hierarchyDic Is Nothing OrElse src IsNot _hierarchyDicSource Then
            _hierarchyDic = New Dictionary(Of String, HierarchyInfo)
            For Each Info As HierarchyInfo In src
                ' Keyed by Code, which is _hCode; Dictionary.Add throws ArgumentException if two
                ' rows share a code.
                _hierarchyDic.Add(Info.Code, Info)
            Next
            _hierarchyDicSource = src
        End If
        Return _hierarchyDic
    End Function


#End Region


End Class
