' Loads and caches lists of MSGOInfo rows for the current BE code and site. Three shared lists
' (unsent, all and sent) are each filled on first use. Each builds a SELECT whose scope depends on
' the CanReadOtherUserMail permission, hands it to DataPortal.Fetch in a FilterCriteria, and lets
' DataPortal_Fetch add one MSGOInfo per row. A dictionary built from the unsent list answers id
' lookups for GetMSGOInfo and the ContainsCode validation rule. InvalidateCache, or a change of BE
' code, drops all of them at once, and the IQueryWorkSheet members return fixed names and commands
' for the worksheet.
Imports Csla
Imports System.Xml.Linq
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports System.Net.Mail
Namespace Mail

<Serializable()> Public Class MSGOInfoList
    Inherits ReadOnlyListBase(Of MSGOInfoList, MSGOInfo)
    Implements IQueryWorkSheet

#Region " Business Methods "
    ''' <summary>
    ''' BE code the cached lists were loaded for. It is also the suffix of the velvatix_MSGOUT table
    ''' name, and a mismatch with the current context triggers a reload.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _SITE As String = String.Empty
    Private Shared _list As MSGOInfoList
    Private Shared _listAll As MSGOInfoList
    Private Shared _listSent As MSGOInfoList
    ''' <summary>
    ''' Keyed by MSGOInfo.Code, the message id as text.
    ''' </summary>
    Private Shared _msgoDic As Dictionary(Of String, MSGOInfo)
#End Region

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
    End Function
    ''' <summary>
    ''' The cache is cleared first so the unfiltered query runs. Afterwards _listAll holds that full
    ''' list until the next InvalidateCache.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()

        Dim ml As List(Of MSGOInfo) = GetMSGOInfoList_All().ToList
        Dim s As New ObjectShredder(Of MSGOInfo)
        Dim result As New List(Of DataTable)
        ' ObjectShredder turns the list into one DataTable, so the result always holds a single
        ' table.
        result.Add(s.Shred(ml, Nothing, LoadOption.OverwriteChanges))

        Return result
    End Function

#Region " Constructor "
    ''' <summary>
    ''' Every new instance, including those the data portal creates for a fetch, copies the current
    ''' BE code and site into the shared fields that DataPortal_Fetch reads.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _SITE = Context.velvatixContext.MySite
    End Sub
#End Region

    Public Shared Function EmptyMSGOInfoList() As MSGOInfoList
        Return New MSGOInfoList()
    End Function

    ''' <summary>
    ''' ContainsCode replaces the ByRef info in both branches. An unknown id therefore returns an
    ''' empty info whose MsgId is 0, not pMsgId, and only unsent messages can be found.
    ''' </summary>
    Public Shared Function GetMSGOInfo(pMsgId As Integer) As MSGOInfo
        Dim info As MSGOInfo = MSGOInfo.EmptyMSGOInfo(pMsgId)
        ContainsCode(pMsgId, info)
        Return info
    End Function
    Public Shared Function GetDescription(pMsgId As Integer) As String
        Return GetMSGOInfo(pMsgId).Description
    End Function
    Public Shared Function GetMSGOInfoList() As MSGOInfoList
        ' GetMSGOInfoList, GetMSGOInfoList_All and GetMSGOInfoList_Sent each keep their own list,
        ' refilled after InvalidateCache or a BE code change.
        If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
            ' A BE code change clears all three lists and the dictionary, not only this one.
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode
            _SITE = Context.velvatixContext.MySite
            Dim Condi As String = String.Empty
            ' With the permission, the query covers every user's unsent messages at the site;
            ' without it, only rows entered by the current user. A change of site or user alone
            ' does not refill the cached list.
            If velvatix.UsrMan.Permission.isPermited("velvatix.BO.Mail.MSGO.CanReadOtherUserMail") Then
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND NOT MSG_STATUS='Sent'
                               </Script>
                Condi = SqlStr1.Value.Trim
            Else
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE ENTER_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>' AND SITE='<%= Replace(_SITE, "'", "''") %>' AND NOT MSG_STATUS='Sent'
                               </Script>
                Condi = SqlStr1.Value.Trim
            End If
            Dim criteria As New FilterCriteria()
            criteria._sqlText = Condi
            _list = DataPortal.Fetch(Of MSGOInfoList)(criteria)
        End If
        Return _list
    End Function
    Public Shared Function GetMSGOInfoList_All() As MSGOInfoList
        ' Same caching as GetMSGOInfoList but with no status filter.
        If _listAll Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode
            _SITE = Context.velvatixContext.MySite
            Dim Condi As String = String.Empty
            If velvatix.UsrMan.Permission.isPermited("velvatix.BO.Mail.MSGO.CanReadOtherUserMail") Then
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE SITE='<%= Replace(_SITE, "'", "''") %>'</Script>
                Condi = SqlStr1.Value.Trim
            Else
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND ENTER_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>'</Script>
                Condi = SqlStr1.Value.Trim
            End If
            Dim criteria As New FilterCriteria()
            criteria._sqlText = Condi
            _listAll = DataPortal.Fetch(Of MSGOInfoList)(criteria)
        End If
        Return _listAll
    End Function
    Public Shared Function GetMSGOInfoList_Sent() As MSGOInfoList
        ' Same caching, restricted to rows with MSG_STATUS='Sent'.
        If _listSent Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode
            _SITE = Context.velvatixContext.MySite
            Dim Condi As String = String.Empty
            If velvatix.UsrMan.Permission.isPermited("velvatix.BO.Mail.MSGO.CanReadOtherUserMail") Then
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND MSG_STATUS='Sent'</Script>
                Condi = SqlStr1.Value.Trim
            Else
                Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> 
                                  WHERE ENTER_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>' AND SITE='<%= Replace(_SITE, "'", "''") %>' AND MSG_STATUS='Sent'</Script>
                Condi = SqlStr1.Value.Trim
            End If
            Dim criteria As New FilterCriteria()
            criteria._sqlText = Condi
            _listSent = DataPortal.Fetch(Of MSGOInfoList)(criteria)
        End If
        Return _listSent
    End Function
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _listAll = Nothing
        _listSent = Nothing
        _msgoDic = Nothing
    End Sub
    ''' <summary>
    ''' Looks the id up in the dictionary built from the unsent list. A hit returns True with the
    ''' cached info; a miss returns False with an empty info whose MsgId is 0.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pMsgId As Integer, Optional ByRef RetInfo As MSGOInfo = Nothing) As Boolean

        Dim Info As MSGOInfo = MSGOInfo.EmptyMSGOInfo
        ' The Integer id is converted to a string key, so 42 is looked up as "42".
        If GetMSGODic.ContainsKey(pMsgId) Then
            RetInfo = GetMSGODic.Item(pMsgId)
            Return True
        Else
            RetInfo = Info
            Return False
        End If

    End Function
    ''' <summary>
    ''' Validation rule that reads the property named in e by late binding. An empty value passes, a
    ''' numeric value must match a cached message, and non-numeric text makes CInt throw. On a miss,
    ''' e.Description gets the NOSUCHITEM message filled with the item name and the value.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

        Dim pValue As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim Info As MSGOInfo

        If String.IsNullOrEmpty(pValue) Then Return True
        Dim pMsgId As Integer = CInt(pValue)
        Info = Nothing
        If ContainsCode(pMsgId, Info) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("MSGO"), pValue)
            Return False
        End If

    End Function

    ''' <summary>
    ''' List events are off and the list is writable only while rows are added; both are restored
    ''' once the reader is done.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Dim _sqlText As String = criteria._sqlText
        Dim SqlStr1 As XElement = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_MSGOUT<%= _DTB %> WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND NOT MSG_STATUS='Sent'</Script>

        ' Uses the SQL carried by the criteria, with the unsent messages of the current site as
        ' the query offered through StrUtilities.Nz.
        Dim strSQL As String = velvatix.Helper.StrUtilities.Nz(_sqlText, SqlStr1.Value.Trim)
        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand()
                cmd.CommandText = strSQL

                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    While dr.Read()
                        Me.Add(MSGOInfo.GetMSGOInfo(dr))
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#Region "Implement IQueryWorkSheet"
    Private Shared Function GetMSGODic() As Dictionary(Of String, MSGOInfo)
        ' Rebuilt when it is missing or when the BE code changed since the cache was loaded.
        If _msgoDic IsNot Nothing AndAlso _DTB = Context.velvatixContext.CurrentBECode Then
            Return _msgoDic
        End If

        Dim List As MSGOInfoList = GetMSGOInfoList()
        _msgoDic = New Dictionary(Of String, MSGOInfo)
        For Each info As MSGOInfo In List
            ' Dictionary.Add throws if two rows share a MSG_ID, since the key is the id.
            _msgoDic.Add(info.Code, info)
        Next
        Return _msgoDic
    End Function

    Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "MSGO"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "MSGO"
    End Function

    Public Function myCommands() As System.String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Examine", "Amend", "Delete", "|", "Approve", "Send"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(MSGO).ToString
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        ' Releases locks held under the MSGO class name, the same name myFullName returns.
        LOCK.UnLockClass(GetType(MSGO).ToString)
    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Serializable so it can pass through the data portal; it carries the complete SELECT
    ''' statement to run.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _sqlText As String = String.Empty
    End Class


#End Region

End Class
End Namespace
