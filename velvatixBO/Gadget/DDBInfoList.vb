' Read-only, serializable list of the DDB templates the current user may see for the current BE
' code, loaded from velvatix_RFMSC rows and cached in CSLA's ClientContext. Two caches exist, one
' with both DDB and DD4 rows and one with DDB rows only; the shared _DTB records the BE code they
' were built for, and a change of code drops both. Lookups such as ContainsCode, ContainsID and
' GetDDBInfo scan the combined list. The link-text methods resolve a DBLInfo link, check the
' target is visible there, then load the full DDB and copy the link's parameters onto it.
' TransferOut and GetMyReportDataset export the list's data.
Imports System
Imports System.Xml.Linq
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace Gadget
    <Serializable()> _
    Public Class DDBInfoList
        Inherits ReadOnlyListBase(Of DDBInfoList, DDBInfo)
        ''' <summary>
        ''' User code fixed when the list is constructed; DataPortal_Fetch keeps only rows this user
        ''' owns or may reach through a shared data access group.
        ''' </summary>
        Private _user As String
        ''' <summary>
        ''' Shared by every instance and thread, not per client; it holds the BE code of the last
        ''' fetch and is also the code the link-text methods pass when loading a DDB.
        ''' </summary>
        Private Shared _DTB As String = String.Empty    ' Database code
        ''' <summary>
        ''' Serializes DataPortal_Fetch, which writes _DTB.
        ''' </summary>
        Private Shared _lockObj As New Object()

#Region "Test tasks"
        ''' <summary>
        ''' Only trans/ddb for testing
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim mytbl As New DataTable(GetType(DDB).ToString)
            Dim adapter As New ObjectAdapter

            For Each V As DDBInfo In GetDDBInfoList()
                ' Code is the page text and the range test is a string comparison, so From "1" To
                ' "2" takes "10" but not "3".
                If V.Code >= Code_From AndAlso
                    V.Code <= Code_To Then
                    ' Each visible summary is reloaded as a full DDB by its "database:page" id
                    ' before being written out.
                    adapter.Fill(mytbl, DDB.GetBO(V.ToString))

                End If
            Next
            ' Drops state columns such as IsNew and IsDirty from the export; if one is missing,
            ' Remove throws and the empty Catch skips the removals after it.
            Try
                mytbl.Columns.Remove("IsNew")
                mytbl.Columns.Remove("IsValid")
                mytbl.Columns.Remove("IsSavable")
                mytbl.Columns.Remove("IsDeleted")
                mytbl.Columns.Remove("IsDirty")
                mytbl.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            'Append Columns as Attribute instead of element
            For Each column As DataColumn In mytbl.Columns
                column.ColumnMapping = MappingType.Attribute
            Next

            ' Writes one XML element per row with columns as attributes and returns how many DDBs
            ' were exported.
            mytbl.WriteXml(FileName)
            Return mytbl.Rows().Count
        End Function

#End Region

#Region "Cache-"

        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            ' The cache is dropped first so the report reflects the current database rows; the
            ' refetch also replaces the cached list for later callers.
            InvalidateCache()
            Dim infoList As List(Of DDBInfo) = GetDDBInfoList().ToList
            Dim shredder As New ObjectShredder(Of DDBInfo)()
            Dim NewDT As New List(Of DataTable)
            ' The shredded DDBInfo items form the returned list's only table.
            NewDT.Add(shredder.Shred(infoList, Nothing, LoadOption.OverwriteChanges))
            Return NewDT
        End Function
#End Region

        ''' <summary>
        ''' Captures the user that DataPortal_Fetch filters by.
        ''' </summary>
        Private Sub New()
            _user = Context.velvatixContext.CurrentUserCode()
        End Sub
#Region " Methods "
        Public Shared Function GetDDBInfo(ByVal pDdbPage As String) As DDBInfo
            ' The placeholder carries the current BE code, so its ToString id is "BE:page", e.g.
            ' "ABC:12" for page "12". ContainsID swaps it for the match, or on a miss for a fresh
            ' placeholder whose page is empty, so the result is never Nothing but may lack the
            ' requested page.
            Dim Info = DDBInfo.EmptyDDBInfo("", pDdbPage)
            Dim strID As String = Info.ToString
            ContainsID(strID, Info)
            Return Info
        End Function
        Public Shared Function GetActiveDDBInfoList() As List(Of DDBInfo)
            ' Filters the combined cached list, so it triggers a fetch on first use or after a BE
            ' code change; each item's numeric Status is compared with DBStatus.Active.
            Dim Info = From pGadget In GetDDBInfoList Where pGadget.Status = DBStatus.Active
            Dim mylist As List(Of DDBInfo) = Info.ToList
            Return mylist
        End Function
#End Region

        Public Shared Function GetDDBInfoList() As DDBInfoList
            ' The list is cached per client under "_DDBInfoList_" and refetched when missing or
            ' when the shared _DTB no longer equals the current BE code.
            Dim _list = DirectCast(ApplicationContext.ClientContext("_DDBInfoList_"), DDBInfoList)
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                ' Clearing the other cache matters: once _DTB is updated on the next line,
                ' GetDDB35InfoList would see a matching code and hand back a list built for the
                ' old BE code.
                If _DTB <> Context.velvatixContext.CurrentBECode() Then ApplicationContext.ClientContext("_DDB35InfoList_") = Nothing
                _DTB = Context.velvatixContext.CurrentBECode()
                ' Default criteria carry an empty version, which loads both DDB and DD4 rows.
                _list = DataPortal.Fetch(Of DDBInfoList)(New FilterCriteria)
                ApplicationContext.ClientContext("_DDBInfoList_") = _list
            End If
            Return _list
        End Function

        ''' <summary>
        ''' Same caching as GetDDBInfoList under its own key, with criteria restricting rows to
        ''' VELVATIX_TB "DDB"; a code change here clears the combined list for the same reason.
        ''' </summary>
        Public Shared Function GetDDB35InfoList() As DDBInfoList
            Dim _list = DirectCast(ApplicationContext.ClientContext("_DDB35InfoList_"), DDBInfoList)
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                If _DTB <> Context.velvatixContext.CurrentBECode() Then ApplicationContext.ClientContext("_DDBInfoList_") = Nothing
                _DTB = Context.velvatixContext.CurrentBECode()
                Dim mycriteria As New FilterCriteria
                mycriteria.DDBVersion = "DDB"
                _list = DataPortal.Fetch(Of DDBInfoList)(mycriteria)
                ApplicationContext.ClientContext("_DDB35InfoList_") = _list
            End If
            Return _list
        End Function

        ''' <summary>
        ''' Drops both caches but leaves _DTB unchanged, so the next getter call refetches only the
        ''' list it serves.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            ApplicationContext.ClientContext("_DDBInfoList_") = Nothing
            ApplicationContext.ClientContext("_DDB35InfoList_") = Nothing
        End Sub

        ''' <summary>
        ''' Returns Nothing unless LinkText resolves to a DBLInfo whose entity and page match a
        ''' summary in the combined list; only then is the DDB loaded through GetDDB35.
        ''' </summary>
        Public Shared Function GetDDB35_ByLinkText(ByVal LinkText As String, ByVal DBCode As String) As DDB
            Dim MyDBLInfo As DBLInfo = Nothing
            If DBLInfoList.HavingLink(LinkText, MyDBLInfo) Then
                Dim DdbCode As String = MyDBLInfo.DdbCode
                Dim Entity As String = Nz(MyDBLInfo.Entity, DBCode)
                Dim MyDdbInfo As DDBInfo = Nothing
                If ContainsCode(Entity, DdbCode, MyDdbInfo) Then
                    ' _DTB is current here only because ContainsCode above called GetDDBInfoList,
                    ' which sets it; that call must stay before this load.
                    Dim MyDDB = DDB.GetDDB35(DdbCode, _DTB)
                    ' Each of P1 to P10 and L1 is copied onto the DDB by property name only when
                    ' non-empty, so empty link values leave the DDB's own values in place.
                    If String.IsNullOrEmpty(MyDBLInfo.P1) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P1", MyDBLInfo.P1)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P2) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P2", MyDBLInfo.P2)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P3) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P3", MyDBLInfo.P3)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P4) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P4", MyDBLInfo.P4)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P5) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P5", MyDBLInfo.P5)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P6) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P6", MyDBLInfo.P6)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P7) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P7", MyDBLInfo.P7)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P8) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P8", MyDBLInfo.P8)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P9) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P9", MyDBLInfo.P9)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P10) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P10", MyDBLInfo.P10)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.L1) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "L1", MyDBLInfo.L1)
                    End If
                    Return MyDDB
                Else

                End If
            Else

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Same resolution as GetDDB35_ByLinkText but loads through DDB.GetDDB. On a miss it
        ''' differs: when the summary is not visible but KeyDuplicatedV45 reports the code under
        ''' _DTB, the NotAccessibleDDB result is returned instead of Nothing.
        ''' </summary>
        Public Shared Function GetDDB_ByLinkText(ByVal LinkText As String, ByVal DBCode As String) As DDB
            Dim MyDBLInfo As DBLInfo = Nothing
            If DBLInfoList.HavingLink(LinkText, MyDBLInfo) Then
                Dim DdbCode As String = MyDBLInfo.DdbCode
                Dim Entity As String = Nz(MyDBLInfo.Entity, DBCode)
                Dim MyDdbInfo As DDBInfo = Nothing
                If ContainsCode(Entity, DdbCode, MyDdbInfo) Then
                    Dim MyDDB = DDB.GetDDB(DdbCode, _DTB)
                    If String.IsNullOrEmpty(MyDBLInfo.P1) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P1", MyDBLInfo.P1)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P2) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P2", MyDBLInfo.P2)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P3) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P3", MyDBLInfo.P3)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P4) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P4", MyDBLInfo.P4)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P5) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P5", MyDBLInfo.P5)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P6) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P6", MyDBLInfo.P6)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P7) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P7", MyDBLInfo.P7)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P8) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P8", MyDBLInfo.P8)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P9) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P9", MyDBLInfo.P9)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.P10) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "P10", MyDBLInfo.P10)
                    End If
                    If String.IsNullOrEmpty(MyDBLInfo.L1) Then
                    Else
                        DataMapper.SetPropertyValue(MyDDB, "L1", MyDBLInfo.L1)
                    End If
                    Return MyDDB
                Else
                    ' _DTB is current here too, set by GetDDBInfoList inside ContainsCode.
                    If (DDB.KeyDuplicatedV45(_DTB, DdbCode)) Then
                        Return DDB.NotAccessibleDDB()
                    End If
                End If
            Else

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Overloaded-containsCode() search the list of builtin properties
        ''' </summary>
        ''' <returns>Exact Match</returns>
        ''' <remarks></remarks>
        Public Shared Function ContainsCode(ByVal pDatabase As String, ByVal pDdbPage As String, Optional ByRef RetInfo As DDBInfo = Nothing) As Boolean
            ' Matches Database exactly and pages as integers, and the first match wins. On a miss
            ' RetInfo becomes an empty placeholder and the function falls off its end, returning
            ' False.
            Dim NullItem As DDBInfo = DDBInfo.EmptyDDBInfo
            Dim sortedList = From _ddbinfo In GetDDBInfoList Where (_ddbinfo.Database = pDatabase AndAlso _ddbinfo.DdbPage.ToInteger() = pDdbPage.ToInteger())
            For Each V In sortedList
                RetInfo = V
                Return True
            Next
            RetInfo = NullItem
        End Function

        ''' <summary>
        ''' CompareTo parses ID as "database:page", so ID must contain a colon; a bare code makes
        ''' CompareTo throw on the first item of a non-empty list. The miss behaviour is the same as
        ''' ContainsCode's.
        ''' </summary>
        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As DDBInfo = Nothing) As Boolean
            Dim NullItem As DDBInfo = DDBInfo.EmptyDDBInfo
            Dim sortedList = From _ddbinfo In GetDDBInfoList Where _ddbinfo.CompareTo(ID) = 0
            For Each V In sortedList
                RetInfo = V
                Return True
            Next
            RetInfo = NullItem
        End Function

#Region " Data Access "

        ' Used to pass info to the criteria parameter
        <Serializable()> _
        Private Class FilterCriteria
            ''' <summary>
            ''' Empty loads both DDB and DD4 rows. Otherwise only rows with this VELVATIX_TB are
            ''' loaded.
            ''' </summary>
            Public DDBVersion As String

            Public Sub New()
                DDBVersion = String.Empty
            End Sub
        End Class

        ''' <summary>
        ''' Loads the collection from the database
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Locks on the shared object because _DTB is shared across all instances and is
            ' written here and read throughout the load.
            SyncLock _lockObj
                _DTB = Context.velvatixContext.CurrentBECode()
                ' List change events and the read-only guard are lifted so Add works during
                ' loading, and both are restored after the reader is drained.
                RaiseListChangedEvents = False
                IsReadOnly = False

                Using cn = New SqlConnection(velvatix.Helper.Database.LanletecConnection)
                    cn.Open()
                    Using cmd = cn.CreateSQLCommand()
                        If String.IsNullOrEmpty(criteria.DDBVersion) Then
                            ' The XElement's Value concatenates its text parts into one statement
                            ' selecting VELVATIX_TB 'DDB' or 'DD4' rows, ordered by database then
                            ' version; both literals are fixed, while a caller-given version goes
                            ' through the parameter below.
                            cmd.CommandText = (New XElement("SqlText", "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_TB='",
                                                "DDB", "' OR  VELVATIX_TB='",
                                                "DD4", "' ORDER BY VELVATIX_DB, VELVATIX_TB ASC")).Value.Trim()
                        Else
                            cmd.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_TB=@VELVATIX_TB ORDER BY VELVATIX_DB, VELVATIX_TB ASC"
                            cmd.Parameters.AddWithValue("@VELVATIX_TB", criteria.DDBVersion)
                        End If
                        Using r = New SafeDataReader(cmd.ExecuteReader())
                            While r.Read
                                Dim info = DDBInfo.GetDDBInfo(r)
                                ' Contains compares by the "database:page" id, so when a DDB and a
                                ' DD4 row share database and page, only the first one read is
                                ' kept; the ORDER BY decides which.
                                If Not Me.Contains(info) Then
                                    ' A row applies when its database is the current BE code or
                                    ' the code matches its entity pattern. With BE "DEF", a row
                                    ' for "ABC" whose _entities is "^(ABC|DEF)$" passes, while one
                                    ' with no pattern uses "^ABC$" and fails.
                                    If info.Database = _DTB OrElse _DTB.MatchesRegExp(info.RegexEntities, True) Then
                                        ' Own templates are always kept; others only when shared
                                        ' and the user's data access group rules allow the
                                        ' template's group.
                                        If info.Owner = _user Then
                                            Me.Add(info)
                                        ElseIf info.Share AndAlso velvatix.UsrMan.DAG.CanAccess(info.DataAccessGroup) Then
                                            Me.Add(info)
                                        End If
                                    End If
                                End If
                            End While
                        End Using
                    End Using
                End Using
                IsReadOnly = True
                RaiseListChangedEvents = True
                Return
            End SyncLock
        End Sub
#End Region

    End Class
End Namespace
