' Loads a read-only, shared cached list of rough journals from the current ledger table, with one
' row per journal holding its line count and debit and credit totals. GetHPInfoList refreshes the
' cache when it is empty or the current BE code has changed. To do so it builds a per-user stored
' query definition, whose WHERE text travels in a FilterCriteria through the data portal into
' DataPortal_Fetch and ExecuteFetch. Each SQL method derives the table name the same way, from the
' current LDG with every "A" turned into "L", plus the BE code; for example, LDG "A" and BE "PK1"
' give SALFLDGPK1. Other shared methods clear the rough flag (HardPost), reset lock columns, and
' count locked rows per holder.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla
Imports System.Data.SqlClient
Imports Csla.Data
Imports velvatix.BO.SQLBuilder
Imports System.Xml.Linq

Namespace LA

Public Class HPInfoList
    Inherits ReadOnlyListBase(Of HPInfoList, HPInfo)
    Implements velvatix.BO.IQueryWorkSheet

#Region "Criterias"
    ''' <summary>
    ''' Serializable so the data portal can carry it to the fetch; an empty text makes ExecuteFetch
    ''' use its built-in ROUGH_FLAG = 'Y' query instead.
    ''' </summary>
    <Serializable()> Private Class FilterCriteria
        ''' <summary>
        ''' A sql script snippet of restriction clause (used for query dialog)
        ''' </summary>
        ''' <remarks></remarks>
        Friend _sqlWhereText As String = String.Empty
        Public Sub New(ByVal sqlWhere As String)
            _sqlWhereText = sqlWhere
        End Sub
    End Class
#End Region

#Region " Business Methods "

#Region "New Design"
    ''' <summary>
    ''' Every instance, including the one the data portal creates for a fetch, drops the shared
    ''' cache when the BE code differs from the one it was built for, and then records the current
    ''' code.
    ''' </summary>
    Private Sub New()
        If _DTB <> Context.velvatixContext.CurrentBECode Then _list = Nothing
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
#End Region
#End Region

#Region " Methods "

    ''' <summary>
    ''' _list is the shared cache, and _DTB is the BE code it belongs to; _memoAccounts is refreshed
    ''' together with the list.
    ''' </summary>
    Private Shared _list As HPInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _memoAccounts As String = "''"

    ''' <summary>
    ''' The stored query definition is named after the user, so user "JS" gets "JS-HPJ". It is
    ''' created and saved with owner, area and description only when it does not already exist. The
    ''' filter and selection are set after any save, so they only shape the WHERE text built here.
    ''' </summary>
    Private Shared Function GetHPInfoListOfUser() As HPInfoList
        Dim vQD As QD
        Dim vUserServerQdName As String = Context.velvatixContext.CurrentUserCode() & "-HPJ"
        TextLogger.Debug("Search stored QD {0} for creating rough journals", vUserServerQdName)
        If (QDInfoList.ContainsCode(vUserServerQdName, Nothing)) Then
            vQD = QD.GetQD(vUserServerQdName)
        Else
            vQD = QD.NewQD(vUserServerQdName)
            vQD.Owner = Context.velvatixContext.CurrentUserCode
            vQD.AnalQ0 = "LA"
            vQD.Descriptn = "System - Rough Journal List"
            vQD.Save()
        End If
        Dim vField As New Field(String.Empty, "LA\ROUGH_FLAG", String.Empty, String.Empty, False)
        vField.FilterFrom = "Y"
        vQD.AddFilter(vField)
        vQD.Selected.Clear()
        vQD._doGrouping = True
        vQD.AddSelectedField("LA\JRNAL_NO")

        ' BuildWhere's text is non-empty, so ExecuteFetch takes its aliased branch, which pastes
        ' the text right after FROM and therefore relies on it to carry its own WHERE keyword.
        Return DataPortal.Fetch(Of HPInfoList)(New FilterCriteria(vQD.BuildWhere))
    End Function

    ''' <summary>
    ''' Gives an unfetched list without filling the cache, though the constructor may still clear
    ''' the cache on a BE change.
    ''' </summary>
    Public Shared Function EmptyHPInfoList() As HPInfoList
        Return New HPInfoList()

    End Function
    ''' <summary>
    ''' Refresh the list of desktop list from server
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetHPInfoList() As HPInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _memoAccounts = CAInfoList.GetMemoAccounts
            _list = GetHPInfoListOfUser()
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Forces the next GetHPInfoList call to go back to the database.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Loads or refreshes the cache as needed, then matches the code against each item's ToString
    ''' text.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String) As Boolean
        For Each i As HPInfo In GetHPInfoList()
            If i.ToString = Code Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Written as a validation rule: it reads the property named in the rule args by late binding
    ''' and, on a miss, puts a localized message in the description.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, _
       ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim CAstring As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If ContainsCode(CAstring) Then Return True

        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("JE"), CAstring)
        Return False
    End Function

    Public Shared Sub HardPost(ByVal HPJournalNo As String)
        HPJournalNo = HPJournalNo.Trim()

        Dim vTableName As String = String.Format("SA{0}FLDG{1}", Context.velvatixContext.CurrentLDG.Replace("A", "L"), Context.velvatixContext.CurrentBECode)

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                Dim vNames As New List(Of String)
                For Each vPart As String In HPJournalNo.Split(","c)
                    Dim vNo As String = vPart.Trim()
                    If vNo.Length >= 2 AndAlso vNo.StartsWith("'") AndAlso vNo.EndsWith("'") Then
                        vNo = vNo.Substring(1, vNo.Length - 2).Replace("''", "'")
                    End If
                    If vNo.Length = 0 Then Continue For
                    Dim vName As String = "@JRNAL_NO" & vNames.Count.ToString()
                    cm.Parameters.AddWithValue(vName, vNo)
                    vNames.Add(vName)
                Next
                If vNames.Count = 0 Then Return

                cm.CommandText = String.Format("UPDATE {0} SET [ROUGH_FLAG]='' WHERE [JRNAL_NO] IN ({1})", vTableName, String.Join(",", vNames))
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub


#End Region

#Region " Data Access Portal "

    ''' <summary>
    ''' The list is unlocked and change events are muted only while rows are added, then it is
    ''' locked again.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub


    Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)
        Using cm As SqlCommand = cn.CreateSQLCommand
            'Case Field changes
            Dim vCmdText As String
            ' Default query with no alias: it filters on ROUGH_FLAG itself and groups the journal
            ' lines into one row per journal.
            If String.IsNullOrEmpty(criteria._sqlWhereText) Then
                Dim vScript As XElement = <Script>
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
	[dbo].[SA<%= Context.velvatixContext.CurrentLDG.Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %>]
WHERE
    [ROUGH_FLAG] = 'Y' 
GROUP BY JRNAL_NO, PERIOD,  JRNAL_TYPE, JRNAL_SRCE,TREFERENCE,IN_USE_FLAG,HOLD_OP_ID
                </Script>
                ' Value returns the literal's text with the embedded table name already
                ' substituted, and Trim removes the surrounding indentation.
                vCmdText = vScript.Value
                cm.CommandText = vCmdText.Trim
            Else

                ' The table is aliased LA so the criteria text, built from "LA\..." fields, can
                ' refer to its columns; the criteria are inserted verbatim between FROM and GROUP
                ' BY.
                Dim vScript As XElement = <Script>
                                               SELECT  LA.JRNAL_NO, 
		LA.JRNAL_TYPE,
        LA.TREFERENCE, 
		COUNT(LA.JRNAL_LINE) AS LINES, 
		LA.JRNAL_SRCE, 
		LA.PERIOD, 
		LA.IN_USE_FLAG,  
        MAX(LA.POSTING_DATE) as POSTING_DATE,  
        LA.HOLD_OP_ID,  MIN(DESCRIPTN) AS DESCRIPTN,
		SUM(CASE LA.[D_C] WHEN 'D' THEN LA.AMOUNT ELSE 0 END) AS DEBIT, 
        SUM(CASE LA.[D_C] WHEN 'C' THEN LA.AMOUNT ELSE 0 END) AS CREDIT
FROM
	[dbo].[SA<%= Context.velvatixContext.CurrentLDG.Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %>] LA

    <%= criteria._sqlWhereText %>                                                
GROUP BY LA.JRNAL_NO, LA.PERIOD,  LA.JRNAL_TYPE, LA.JRNAL_SRCE,LA.TREFERENCE,LA.IN_USE_FLAG,LA.HOLD_OP_ID
                </Script>
                vCmdText = vScript.Value
                cm.CommandText = vCmdText.Trim
            End If


            ' Each grouped row becomes one HPInfo, built from the reader by HPInfo.GetHPInfo.
            Using dr As New SafeDataReader(cm.ExecuteReader)
                While dr.Read
                    Dim x As HPInfo = HPInfo.GetHPInfo(dr)
                    Me.Add(x)
                End While
            End Using
        End Using
    End Sub

#End Region

#Region "IQueryWorksheet Members"

    Public Function CommandOf(shortcut As String) As String Implements BO.IQueryWorkSheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function


    Public Function ExtendedDescriptn() As String Implements BO.IQueryWorkSheet.ExtendedDescriptn
        Return ""
    End Function

    Public Function IconName() As String Implements BO.IQueryWorkSheet.IconName
        Return "HPUI"
    End Function

    Public Function IsolatedFileName() As String Implements BO.IQueryWorkSheet.IsolatedFileName
        Return "HPUI"
    End Function

    Public Function myCommands() As String() Implements BO.IQueryWorkSheet.myCommands
        Return { _
             "Recall", _
            "Post", _
            "|", _
            "Report" _
             }
    End Function

    Public Function myFullName() As String Implements BO.IQueryWorkSheet.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Posting is not done through this member; it just returns 0.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements BO.IQueryWorkSheet.PostRevision
        Return 0
    End Function

#End Region


    ''' <summary>
    ''' Resets the allocation, in-use and holder columns on every row held by the current user,
    ''' whatever their flags; quotes in the user code are doubled to keep the literal intact.
    ''' </summary>
    Public Sub UnlockAll()
        Dim vTableName As String = String.Format("SA{0}FLDG{1}", Context.velvatixContext.CurrentLDG.Replace("A", "L"), Context.velvatixContext.CurrentBECode)

        Dim vScript As XElement = <Script>
                                      UPDATE  <%= vTableName %> SET [ALLOC_IN_PROGRESS] = '', [IN_USE_FLAG] = '',   HOLD_OP_ID = '' 
WHERE [HOLD_OP_ID] = '<%= Context.velvatixContext.CurrentUserCode.Replace("'", "''") %>'
                                  </Script>
        SQLCommander.RunInsertUpdate(vScript.Value, "", 0)
    End Sub


    ''' <summary>
    ''' Shared variant for a given user id that touches only rows with either lock flag set to 'Y'.
    ''' </summary>
    Public Shared Sub UnlockTransForUser(ByVal UserID As String)
        Dim vTableName As String = String.Format("SA{0}FLDG{1}", Context.velvatixContext.CurrentLDG.Replace("A", "L"), Context.velvatixContext.CurrentBECode)

        Dim vScript As XElement = <Script>
        UPDATE  <%= vTableName %> SET [ALLOC_IN_PROGRESS] = '',[IN_USE_FLAG] = '',  HOLD_OP_ID = '' 
        WHERE ([HOLD_OP_ID] = '<%= If(UserID Is Nothing, UserID, UserID.Replace("'", "''")) %>') AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y')
                          </Script>
        SQLCommander.RunInsertUpdate(vScript.Value, "", 0)

    End Sub

    ''' <summary>
    ''' Gives one entry per holder, with the holder id as _Code and the locked row count as text in
    ''' _Description. For example, three locked rows held by "JS" give Code "JS" and Description
    ''' "3".
    ''' </summary>
    Public Shared Function GetUsersWhoLockingLedger() As List(Of BO.SimpleInfo)
        Dim vTableName As String = String.Format("SA{0}FLDG{1}", Context.velvatixContext.CurrentLDG.Replace("A", "L"), Context.velvatixContext.CurrentBECode)
        Dim vScript As XElement = <Script>
SELECT     HOLD_OP_ID, COUNT(*) AS LOCKED_TRANS
FROM    <%= vTableName %>
WHERE     (IN_USE_FLAG = 'Y') OR (ALLOC_IN_PROGRESS = 'Y')
GROUP BY HOLD_OP_ID
                          </Script>
        Dim vDt As DataTable = SQLCommander.Extract(vScript.Value, "", 0)

        Dim vList As New List(Of BO.SimpleInfo)
        For Each dr As DataRow In vDt.Rows
            vList.Add(New BO.SimpleInfo() With {._Code = dr(0).ToString, ._Description = dr(1).ToString})
        Next
        Return vList
    End Function

End Class

End Namespace
