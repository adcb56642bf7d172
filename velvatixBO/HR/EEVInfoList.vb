' Loads event records for the current company into read-only lists, keeping one shared cached list
' and building fresh lists for employee, query-definition and dictionary filters. Every fetch runs
' DataPortal_Fetch with a FilterCriteria; when its SQL text is empty, the query selects all events
' for the shared _DTB value. Each fetched list then passes through ApplyDAG, which keeps only
' items whose employee code EMPInfoList.ContainsCode accepts. _DTB records the company the cache
' belongs to, so lookups compare it with the current company and drop the cache when it changes.
' Other members export records to XML, turn lists into DataTables and supply worksheet interface
' values, while EEVProcessor evaluates mapping expressions against one event into a single-row
' table for RefDataImporter.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace HR
<Serializable()> _
Public Class EEVInfoList
    Inherits ReadOnlyListBase(Of EEVInfoList, EEVInfo)
    Implements IPOWorksheet, IQueryWorkSheet

    ''' <summary>
    ''' Writes the current employee's events whose codes fall in the Code_From to Code_To range to
    ''' an XML file and returns the number of rows written. Each matching item is refetched as a
    ''' full EEV object, and ObjectAdapter fills it into the table.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim ParentTable As DataTable = New DataTable(GetType(EEV).ToString)
        Dim daParent As New Csla.Data.ObjectAdapter

        For Each itm As EEVInfo In GetEEVInfoListByEmpl(velvatixContext.EmplCode)
            ' Both bounds are inclusive: with Code_From "5" and Code_To "10", codes 5 and 10 are
            ' copied and code 11 is not.
            If itm.Code.ToInteger >= Code_From.ToInteger AndAlso itm.Code.ToInteger <= Code_To.ToInteger Then daParent.Fill(ParentTable, EEV.GetBO(itm.ToString))
        Next

        ' Removes the CSLA state columns so only data properties reach the file. If any listed
        ' column is absent, Remove throws and the removals after it in the block are silently
        ' skipped.
        Try
            ParentTable.Columns.Remove("IsNew")
            ParentTable.Columns.Remove("IsValid")
            ParentTable.Columns.Remove("IsSavable")
            ParentTable.Columns.Remove("IsDeleted")
            ParentTable.Columns.Remove("IsDirty")
            ParentTable.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        ' Attribute mapping makes WriteXml write each value as an attribute of the row element
        ' instead of as a child element.
        For Each col As DataColumn In ParentTable.Columns
            col.ColumnMapping = MappingType.Attribute
        Next

        ParentTable.WriteXml(FileName)
        Return ParentTable.Rows.Count
    End Function

    ''' <summary>
    ''' Clearing the cache only makes the next GetEEVInfoList call refetch. The employee list below
    ''' is always fetched fresh and shredded into one DataTable, returned inside a list.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim full As List(Of EEVInfo) = GetEEVInfoListByEmpl(velvatixContext.EmplCode).ToList
        Dim myShredder As New ObjectShredder(Of EEVInfo)
        Dim retValue As New List(Of DataTable)
        retValue.Add(myShredder.Shred(full, Nothing, LoadOption.OverwriteChanges))
        Return retValue
    End Function

    ''' <summary>
    ''' Returns two tables, EVENT and EMP, holding the raw rows for this list's line numbers and
    ''' employee codes. An empty list stops with a business rule error before any SQL runs.
    ''' </summary>
    Public Function GetDataset() As List(Of System.Data.DataTable)
        Dim full As List(Of EEVInfo) = Me.ToList
        If full.Count = 0 Then ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("The list is empty"))

        ' Each code is quoted with embedded quotes doubled and duplicates removed, so A1, A1 and
        ' O'B become 'A1','O''B' in the IN list, and a Nothing code becomes ''.
        Dim allEMPLs() As String = (From o In full Select String.Format("'{0}'", If(o.EmplCode, String.Empty).Replace("'", "''"))).Distinct.ToArray
        Dim emplcodes As String = String.Join(",", allEMPLs)

        Dim allCodes() As String = (From o In full Select String.Format("'{0}'", If(o.LineNo, String.Empty).Replace("'", "''"))).Distinct.ToArray
        Dim allLineNos As String = String.Join(",", allCodes)

        Dim Rst As New List(Of DataTable)

        Dim selectText As String = String.Empty

        ' Both queries filter on the shared _DTB, which holds the company of the last cache load
        ' or employee lookup rather than anything stored in this list.
        selectText = <script>SELECT * FROM velvatix_HR_EVENT WHERE DTB = '<%= If(_DTB, String.Empty).Replace("'", "''") %>' AND LINE_NO IN (<%= allLineNos %>)</script>.Value.Trim
        Dim tbl As DataTable = SecureSQLCommander.Extract(selectText, GetType(EEV).ToString, "")
        tbl.TableName = "EVENT"
        Rst.Add(tbl)

        selectText = <script>SELECT * FROM velvatix_HR_EMPL WHERE DTB = '<%= If(_DTB, String.Empty).Replace("'", "''") %>' AND EMPL_CODE IN (<%= emplcodes %>)</script>.Value.Trim
        tbl = SecureSQLCommander.Extract(selectText, GetType(EMP).ToString, "")
        tbl.TableName = "EMP"
        Rst.Add(tbl)

        Return Rst
    End Function

    ''' <summary>
    ''' _list caches the filtered full list for the company in _DTB, and _lockObj serializes its
    ''' reload.
    ''' </summary>
    Private Shared _list As EEVInfoList
    Private Shared _DTB As String = String.Empty

    Private Shared _lockObj As New Object
    Private Sub New()
        ' A new instance, including those built by ApplyDAG, BuildList and the data portal,
        ' sets the shared _DTB to the current company while no list is cached.
        If _list Is Nothing Then _DTB = velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' Returns the record loaded directly when ContainsCode finds the page number, and otherwise
    ''' the empty placeholder built for that number.
    ''' </summary>
    Public Shared Function GetEEVInfo(ByVal pPageNo As Integer) As EEVInfo
        Dim RetInfo As EEVInfo = EEVInfo.EmptyEEVInfo(pPageNo)
        ContainsCode(pPageNo, RetInfo)
        Return RetInfo
    End Function

    Public Shared Function GetDescription(ByVal pPageNo As Integer) As String
        Return GetEEVInfo(pPageNo).Description
    End Function
    Public Shared Function EmptyEEVInfoList() As EEVInfoList
        Return New EEVInfoList
    End Function
    ''' <summary>
    ''' Reloads when nothing is cached or the current company differs from _DTB. The reload fetches
    ''' every event of that company through empty criteria and caches the ApplyDAG result.
    ''' </summary>
    Public Shared Function GetEEVInfoList() As EEVInfoList
        If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                Dim full As EEVInfoList = Csla.DataPortal.Fetch(Of EEVInfoList)(New FilterCriteria)
                _list = ApplyDAG(full)

            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Copies into a new list only the items whose employee code EMPInfoList.ContainsCode accepts.
    ''' The read-only flag is lifted and list-changed events are suppressed while adding, then both
    ''' are restored.
    ''' </summary>
    Private Shared Function ApplyDAG(fulllist As EEVInfoList) As EEVInfoList
        Dim RestList As New EEVInfoList
        With RestList
            .RaiseListChangedEvents = False
            .IsReadOnly = False
        End With
        For Each itm As EEVInfo In fulllist
            Dim tmpEMP As EMPInfo = Nothing
            If EMPInfoList.ContainsCode(itm.EmplCode, tmpEMP) Then RestList.Add(itm)
        Next
        With RestList
            .IsReadOnly = True
            .RaiseListChangedEvents = True
        End With
        Return RestList
    End Function

    ''' <summary>
    ''' Wraps items that are already loaded in a read-only list, without fetching or filtering them.
    ''' </summary>
    Public Shared Function BuildList(ByVal fulllist As List(Of EEVInfo)) As EEVInfoList
        Dim resList As New EEVInfoList
        With resList
            .RaiseListChangedEvents = False
            .IsReadOnly = False
        End With
        For Each itm As EEVInfo In fulllist
            resList.Add(itm)
        Next
        With resList
            .IsReadOnly = True
            .RaiseListChangedEvents = True
        End With
        Return resList
    End Function

    ''' <summary>
    ''' On a company change this only clears the cache and leaves _DTB unchanged, so GetEEVInfoList
    ''' reloads on its next call. The query definition supplies the full SQL text.
    ''' </summary>
    Public Shared Function GetEEVInfoListByQD(ByVal _qd As SQLBuilder.QD) As EEVInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim selectText As String = _qd.BuildSQL(String.Empty, String.Empty)
        Dim crit As New FilterCriteria
        crit._SqlText = selectText
        Dim full As EEVInfoList = Csla.DataPortal.Fetch(Of EEVInfoList)(crit)
        Return ApplyDAG(full)

    End Function
    ''' <summary>
    ''' Unlike the query-definition path, this also moves _DTB to the current company, so the query
    ''' and later cache checks use it.
    ''' </summary>
    Public Shared Function GetEEVInfoListByEmpl(ByVal pEmplCode As String) As EEVInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
            _DTB = velvatixContext.CurrentBECode
        End If
        Dim selectText As String = <Script>SELECT * FROM velvatix_HR_EVENT WHERE DTB='<%= If(_DTB, String.Empty).Replace("'", "''") %>' AND EMPL_CODE='<%= If(pEmplCode, String.Empty).Replace("'", "''") %>'</Script>.Value.Trim
        Dim crit As New FilterCriteria
        crit._SqlText = selectText
        Dim full As EEVInfoList = Csla.DataPortal.Fetch(Of EEVInfoList)(crit)
        Return ApplyDAG(full)

    End Function
    ''' <summary>
    ''' Starts from the event inquiry definition with its filters cleared, then adds a filter for
    ''' each key that names a field; for example, key "code" with value "7" sets FilterFrom of field
    ''' EEV\CODE to "7". Keys without such a field are ignored, so an empty dictionary runs the
    ''' inquiry unfiltered.
    ''' </summary>
    Public Shared Function GetEEVInfoListByDic(ByVal dic As Dictionary(Of String, String)) As EEVInfoList
        Dim qd As SQLBuilder.QD = SQLBuilder.QDFactory.BuildEventInquiry
        qd.Filters.Clear()
        For Each kvp As KeyValuePair(Of String, String) In dic
            Dim fld As SQLBuilder.Field = Nothing
            Dim fldName As String = String.Format("EEV\{0}", kvp.Key.ToUpper)
            If SQLBuilder.SelectionList.ContainsField(qd.AnalQ0, fldName, fld) Then
                fld.FilterFrom = kvp.Value
                qd.AddFilter(fld)
            End If
        Next
        Return GetEEVInfoListByQD(qd)
    End Function
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    ''' <summary>
    ''' Reports whether EEV.KeyDuplicated finds the page number. RetInfo receives the directly
    ''' loaded record on a match and an empty placeholder otherwise.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPageNo As Integer, Optional ByRef RetInfo As EEVInfo = Nothing) As Boolean
        RetInfo = EEVInfo.EmptyEEVInfo(pPageNo)
        If EEV.KeyDuplicated(pPageNo) Then
            RetInfo = EEVInfo.GetEEVInfo_Direct(pPageNo)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' CSLA validation rule that reads the named property by late binding and lets empty values
    ''' pass. For example, "12" passes only when ContainsCode(12) is True, while "12a" fails with
    ''' the NOSUCHITEM message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim code As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(code) Then Return True
        Dim RetInfo As EEVInfo = Nothing
        ' A value that is not numeric fails the rule.
        Dim pageNo As Integer
        If Integer.TryParse(code, pageNo) AndAlso ContainsCode(pageNo, RetInfo) Then
            Return True
        Else
            e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), velvatix.Helper.SatResourceProxy.ResStr("EEV"), code)
            Return False
        End If
    End Function
#Region " Data Access Portal "

    ' called to load data from the database
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The read-only flag and list-changed events are suspended so Add works during loading,
        ' and both are restored at the end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Dim sqltxt As System.Xml.Linq.XElement

        Using cn As New SqlClient.SqlConnection(velvatix.Helper.Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.Text
                ' SQL text in the criteria replaces the default query for all events of _DTB and
                ' runs exactly as given.
                If Not String.IsNullOrEmpty(criteria._SqlText) Then
                    cm.CommandText = criteria._SqlText
                Else
                    sqltxt = <SqlText>SELECT * FROM velvatix_HR_EVENT WHERE DTB='<%= If(_DTB, String.Empty).Replace("'", "''") %>' </SqlText>
                    cm.CommandText = sqltxt.Value.Trim
                End If

                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    While dr.Read()
                        Dim obj As EEVInfo = EEVInfo.GetEEVInfo(dr)
                        Me.Add(obj)
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Qlist/Datalist implementation "
    ''' <summary>
    ''' Interfce implementing for the time being
    ''' </summary>
    ''' <param name="shortcut">the menu shortcut</param>
    ''' <returns>the appropriate command recogn. by action manager</returns>
    ''' <remarks></remarks>
    Public Function CommandOf(ByVal shortcut As String) As String Implements IPOWorksheet.CommandOf
        ' Shortcut "L" maps to Lock here, and every other shortcut goes through the shared Action
        ' mapping.
        If shortcut = "L" Then Return "Lock"
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IPOWorksheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IPOWorksheet.IconName
        Return "EEV"
    End Function

    Public Function IsolatedFileName() As String Implements IPOWorksheet.IsolatedFileName
        Return "Events"
    End Function
    Public Function myCommands() As String() Implements IPOWorksheet.myCommands
        Return New String() {"Create", "Amend", "Delete", "|", "Lock", "Seperator", "Document"}
    End Function
    Public Function myFullName() As String Implements IPOWorksheet.myFullName
        Return Me.GetType.ToClassSchemaName
    End Function
    ''' <summary>
    ''' Returns 0 without doing any work, and UnlockAll likewise has an empty body.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IPOWorksheet.PostRevision
        Return 0
    End Function
    Public Sub UnlockAll() Implements IPOWorksheet.UnlockAll
    End Sub
#End Region

    ''' <summary>
    ''' Carries optional SQL text to DataPortal_Fetch, where empty text means the default company
    ''' query. It is marked Serializable so it can cross the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Public _SqlText As String = String.Empty
    End Class

End Class

Public Class EEVProcessor
    Private _objectType As String
    Private _objID As String
    Private _mappingRules As String
    Public ReadOnly Property ObjectType() As String
        Get
            Return _objectType
        End Get
    End Property

    Public ReadOnly Property ObjID() As String
        Get
            Return _objID
        End Get
    End Property

    Public Function GetMappingRules() As System.Collections.Generic.Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Imports the table under ObjectType with an empty mapping dictionary.
    ''' </summary>
    Public Sub Process(ByVal pSourceDate As System.Data.DataTable)
        Dim MappingRules As New Dictionary(Of String, String)
        RefDataImporter.Import(ObjectType, pSourceDate, MappingRules)
    End Sub

    ''' <summary>
    ''' A Nothing event returns with no effect. Otherwise each mapping rule becomes a string column
    ''' whose default is the rule's expression evaluated against the event, and the table then goes
    ''' to the DataTable overload.
    ''' </summary>
    Public Sub Process(ByVal pEEV As EEV)
        If pEEV Is Nothing Then Exit Sub

        Dim objDic As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(pEEV)

        Dim MappingRules As Dictionary(Of String, String) = Me.GetMappingRules
        Dim processedData As New DataTable(ObjectType)
        Dim evalu As New Evaluator(eParserSyntax.Vb, False)

        evalu.AddEnvironmentFunctions(pEEV)
        For Each kvp As KeyValuePair(Of String, String) In MappingRules
            Dim Clmn As New DataColumn(kvp.Key, GetType(String))
            Clmn.DefaultValue = evalu.Parse(kvp.Value).ToString
            processedData.Columns.Add(Clmn)
        Next

        ' NewRow takes the column defaults, so the single row holds the evaluated values. The
        ' environment functions are removed only after every expression has been parsed.
        Dim dr As DataRow = processedData.NewRow
        processedData.Rows.Add(dr)
        evalu.RemoveEnvironmentFunctions(pEEV)

        Process(processedData)
    End Sub
End Class
End Namespace
