' Loads a read-only list of rough journals, meaning ledger rows with ROUGH_FLAG 'Y' grouped per
' journal with line count and debit/credit totals, from the current business entity's ledger
' table. The list is kept in a shared cache tied to the BE code. GetHPInfoList rebuilds the cache
' through GetHPInfoListOfUser, which builds a WHERE clause and calls the Csla DataPortal, which in
' turn calls DataPortal_Fetch and ExecuteFetch. HardPost clears the rough flag directly in the
' database and does not touch the cache; InvalidateCache makes the next GetHPInfoList reload. The
' class also serves the worksheet interface and clears row locks in a separate ledger table.
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports IWorksheet = velvatix.BO.IQueryWorkSheet
Namespace RE
Public Class HPInfoList
    Inherits Csla.ReadOnlyListBase(Of HPInfoList, HPInfo)
    Implements IQueryWorkSheet
#Region " Business Methods "
    ''' <summary>
    ''' Shared cache; it is valid only for the BE code held in _DTB.
    ''' </summary>
    Private Shared _list As HPInfoList
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Every construction, including the one the DataPortal makes during a fetch, drops the cache
    ''' if the BE code has changed and then records the current code.
    ''' </summary>
    Private Sub New()
        If Not _DTB = velvatixContext.CurrentBECode() Then _list = Nothing
        _DTB = velvatixContext.CurrentBECode()
    End Sub

 
    ''' <summary>
    ''' Reuses the current user's stored QD keyed by user code plus "-HPJ", or creates and saves
    ''' one. It then sets a rough-flag filter on it and uses its built WHERE text as the fetch
    ''' criteria.
    ''' </summary>
    Private Shared Function GetHPInfoListOfUser() As HPInfoList

        Dim pUserID As String = velvatixContext.CurrentUserCode()
        Dim velvatixUserID As String = velvatixContext.CurrentUserCode() + "-HPJ"
        Dim oQD As QD
        Dim qdinfl As QDinfo = Nothing
        If QDInfoList.ContainsCode(velvatixUserID, qdinfl) Then
            oQD = QD.GetQD(velvatixContext.CurrentUserCode() + "-HPJ")
        Else
            oQD = QD.NewQD(velvatixContext.CurrentUserCode() + "-HPJ")
            With oQD
                .Owner = velvatixContext.CurrentUserCode()
                .AnalQ0 = "ARJ"
                .Descriptn = "System - Rough Journal List"
                .Save()
            End With
        End If
        ' A filter of ROUGH_FLAG from "Y" limits the query to rough rows.
        Dim flRough As New Field(String.Empty, "ARJ\ROUGH_FLAG", String.Empty, String.Empty, False)
        With oQD
            flRough.FilterFrom = "Y"
            .AddFilter(flRough)
            ' The selection is cleared so that JRNAL_NO is the only selected field, with grouping
            ' on.
            .Selected.Clear()
            ._doGrouping = True
            .AddSelectedField("ARJ\JRNAL_NO")
        End With
        ' If this text is empty, ExecuteFetch falls back to its own ROUGH_FLAG = 'Y' query.
        Dim str As String = oQD.BuildWhere

        Dim oHPInfoList As HPInfoList = Csla.DataPortal.Fetch(Of HPInfoList)(New FilterCriteria(str))

        Return oHPInfoList
    End Function
    Public Shared Function EmptyHPInfoList() As HPInfoList
        Return New HPInfoList
    End Function
    Public Shared Function GetHPInfoList() As HPInfoList

        Dim doRefresh As Boolean = False
        ' A reload happens when nothing is cached or the BE code differs from the one the cache
        ' was built for. Otherwise the same shared instance is returned.
        If _list Is Nothing Then
            doRefresh = True
        Else
            If Not _DTB = velvatixContext.CurrentBECode() Then
                doRefresh = True
            Else
                doRefresh = False
            End If
        End If

        If doRefresh = True Then
            _DTB = velvatixContext.CurrentBECode()
            _list = HPInfoList.GetHPInfoListOfUser()
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Linear scan that compares each item's ToString to Code exactly. It loads the cached list
    ''' first if needed.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String) As Boolean

        For Each info As HPInfo In GetHPInfoList()
            If info.ToString = Code Then Return True
        Next

        Return False

    End Function
    ''' <summary>
    ''' Csla rule handler. It reads the rule's property from Target by late binding and checks it
    ''' against the list. On a miss it writes the localized "no such item" message for the journal
    ''' into e.Description.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

        Dim Code As String = CallByName(Target, e.PropertyName, CallType.Get)

        If ContainsCode(Code) Then Return True

        e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("JE"), Code)
        Return False

    End Function


    'Hard Post
    Public Shared Sub HardPost(ByVal HPJournalNo As String)
        ' Parses a comma list in which each value may be wrapped in single quotes with doubled
        ' quotes inside. For example, "'A1', 'B''2', ," yields A1 and B'2, and the blank entries
        ' are skipped.
        HPJournalNo = HPJournalNo.Trim()
        Dim journalNos As New List(Of String)
        For Each item As String In HPJournalNo.Split(","c)
            Dim value As String = item.Trim()
            If value.Length = 0 Then Continue For
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            journalNos.Add(value)
        Next
        ' With no numbers, the method returns before connecting, since an empty IN () list is not
        ' valid SQL.
        If journalNos.Count = 0 Then Return

        Using connection As New SqlClient.SqlConnection(Database.LanletecConnection)
            connection.Open()
            Using cm As SqlClient.SqlCommand = connection.CreateCommand()
                Dim paramNames As New List(Of String)
                ' Adds one parameter per journal number, @JrnalNo0 to @JrnalNo(n-1), so the values
                ' reach the server as parameters.
                For i As Integer = 0 To journalNos.Count - 1
                    Dim paramName As String = "@JrnalNo" & i.ToString()
                    paramNames.Add(paramName)
                    cm.Parameters.AddWithValue(paramName, journalNos(i))
                Next
                ' Only the table name comes from the BE code. Setting ROUGH_FLAG to empty takes
                ' these journals out of the rough list.
                Dim script As String = _
                                      <script>
                                     <![CDATA[
UPDATE velvatix_ARLDG<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET [ROUGH_FLAG]='' WHERE [JRNAL_NO] IN (<%= String.Join(", ", paramNames) %>)                             
                         ]]>
                                      </script>.Value
                cm.CommandText = script
                cm.CommandType = CommandType.Text
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' The list must be unlocked for Add to work and is locked again afterwards. Change events stay
    ''' off while rows load.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        'unlock list to perform fetch
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        'load list from database
        Using connection As New SqlClient.SqlConnection(Database.LanletecConnection)
            connection.Open()
            ExecuteFetch(connection, criteria)
        End Using

        'lock list and allow data binding notifications
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            'get simple list.

            If String.IsNullOrEmpty(criteria._sqlWhereText) Then
                ' No criteria text means the built-in filter on ROUGH_FLAG = 'Y' is used.
                Dim xelement As XElement =
                    <Script>
                            <![CDATA[
SELECT  JRNAL_NO, 
		JRNAL_TYPE,
        TREFERENCE, 
		COUNT(JRNAL_LINE) AS LINES, 
		JRNAL_SRCE, 
		PERIOD, 
		IN_USE_FLAG,  
        MAX(POSTING_DATE) as POSTING_DATE,  
        HOLD_OP_ID,  
		MIN(DESCRIPTN) AS DESCRIPTN,  
		SUM(CASE [D_C] WHEN 'D' THEN AMOUNT ELSE 0 END) AS DEBIT, 
        SUM(CASE [D_C] WHEN 'C' THEN AMOUNT ELSE 0 END) AS CREDIT
FROM
	[dbo].[velvatix_ARLDG<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %>]
WHERE
    [ROUGH_FLAG] = 'Y' 
GROUP BY JRNAL_NO, PERIOD,  JRNAL_TYPE, JRNAL_SRCE,TREFERENCE,IN_USE_FLAG,HOLD_OP_ID
                ]]>
                    </Script>
                cm.CommandText = xelement.Value.Trim
            Else
                ' The criteria text is placed between FROM and GROUP BY, so it must be empty or a
                ' WHERE clause. It must name columns through the alias ARJ.
                Dim zxelement As XElement =
                    <Script>
                            <![CDATA[
SELECT  ARJ.JRNAL_NO, 
		ARJ.JRNAL_TYPE,
        ARJ.TREFERENCE, 
		COUNT(ARJ.JRNAL_LINE) AS LINES, 
		ARJ.JRNAL_SRCE, 
		ARJ.PERIOD, 
		ARJ.IN_USE_FLAG,  
        MAX(ARJ.POSTING_DATE) as POSTING_DATE,  
        ARJ.HOLD_OP_ID,  MIN(DESCRIPTN) AS DESCRIPTN,
		SUM(CASE ARJ.[D_C] WHEN 'D' THEN ARJ.AMOUNT ELSE 0 END) AS DEBIT, 
        SUM(CASE ARJ.[D_C] WHEN 'C' THEN ARJ.AMOUNT ELSE 0 END) AS CREDIT
FROM
	[dbo].[velvatix_ARLDG<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %>] ARJ

    <%= criteria._sqlWhereText %>
                                                
GROUP BY ARJ.JRNAL_NO, ARJ.PERIOD,  ARJ.JRNAL_TYPE, ARJ.JRNAL_SRCE,ARJ.TREFERENCE,ARJ.IN_USE_FLAG,ARJ.HOLD_OP_ID
                ]]>
                    </Script>
                cm.CommandText = zxelement.Value.Trim
            End If

            cm.CommandType = CommandType.Text

            ' Each grouped row becomes one HPInfo, in the order the reader returns them.
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                While dr.Read()
                    Dim info As HPInfo = HPInfo.GetHPInfo(dr)
                    Me.Add(info)
                End While
            End Using

        End Using

    End Sub

#End Region

#Region " Nested Classes "
    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' Csla requires criteria objects to be serializable so the DataPortal can carry them.
        ''' </summary>
        Friend _sqlWhereText As String = String.Empty

        Public Sub New(ByVal sqlWhere As String)
            _sqlWhereText = sqlWhere
        End Sub
    End Class
#End Region

#Region "IQueryWorksheet interface support"

    Public Function CommandOf(ByVal shortcut As String) As String Implements IWorksheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IWorksheet.ExtendedDescriptn
        Return ""
    End Function

    ''' <summary>
    ''' IconName and IsolatedFileName both return "HPUI".
    ''' </summary>
    Public Function IconName() As String Implements IWorksheet.IconName
        Return "HPUI"   ' Unique Worksheet Name
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "HPUI"
    End Function

    Public Function myCommands() As String() Implements IWorksheet.myCommands
        Return {"Recall", "Post", "|", "Report"}
    End Function

    Public Function myFullName() As String Implements IWorksheet.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function


    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        Dim strTable As String = String.Empty
        ' The table name is "SA", then the current LDG with every "A" turned into "L", then
        ' "FLDG", then the BE code. For example, LDG "A" and BE "X1" give SALFLDGX1.
        strTable = String.Format("SA{0}FLDG{1}", velvatixContext.CurrentLDG().Replace("A", "L"), velvatixContext.CurrentBECode())

        ' Clears all three lock columns on every row held by the current user, whatever their
        ' flags.
        Dim strSql As String =
                <Script>
                    <![CDATA[
UPDATE  <%= strTable%> SET [ALLOC_IN_PROGRESS] = '', [IN_USE_FLAG] = '',   HOLD_OP_ID = '' 
WHERE [HOLD_OP_ID] = '<%= velvatixContext.CurrentUserCode() %>'
                   ]]>
                </Script>.Value
        SQLCommander.RunInsertUpdate(strSql, "", 0)
    End Sub
    Public Shared Sub UnlockTransForUser(ByVal UserID As String)
        Dim strTable As String = String.Empty
        strTable = String.Format("SA{0}FLDG{1}", velvatixContext.CurrentLDG().Replace("A", "L"), velvatixContext.CurrentBECode())
        ' Nothing becomes empty, and single quotes are doubled so the ID can sit inside a quoted
        ' SQL literal; for example, a'b becomes a''b.
        Dim safeUserID As String = If(UserID, String.Empty).Replace("'", "''")
        ' Unlike UnlockAll, this only touches the user's rows where ALLOC_IN_PROGRESS or
        ' IN_USE_FLAG is 'Y'.
        Dim strSql As String =
                <Script>
                    <![CDATA[
        UPDATE  <%= strTable%> SET [ALLOC_IN_PROGRESS] = '',[IN_USE_FLAG] = '',  HOLD_OP_ID = '' 
        WHERE ([HOLD_OP_ID] = '<%= safeUserID %>') AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y')
                          ]]>
                </Script>.Value
        SQLCommander.RunInsertUpdate(strSql, "", 0)
    End Sub

    Public Shared Function GetUsersWhoLockingLedger() As List(Of SimpleInfo)
        ' Uses the same table naming rule as UnlockAll.
        Dim tblLockingLedgers As String = String.Format("SA{0}FLDG{1}", velvatixContext.CurrentLDG().Replace("A", "L"), velvatixContext.CurrentBECode())
        Dim sql As String =
               <Script>
                    <![CDATA[
SELECT     HOLD_OP_ID, COUNT(*) AS LOCKED_TRANS
FROM    <%= tblLockingLedgers%>
WHERE     (IN_USE_FLAG = 'Y') OR (ALLOC_IN_PROGRESS = 'Y')
GROUP BY HOLD_OP_ID
                          ]]>
               </Script>.Value
        ' One row per holding operator, counting rows with either lock flag set.
        Dim dt As DataTable = SQLCommander.Extract(sql, "", 0)
        Dim infoList As New List(Of SimpleInfo)
        For Each dr As DataRow In dt.Rows
            ' _Code receives the operator ID and _Description receives the locked row count as
            ' text.
            infoList.Add(New SimpleInfo With {._Code = dr(0).ToString, ._Description = dr(1).ToString()})
        Next
        Return infoList
    End Function
#End Region


End Class
End Namespace
