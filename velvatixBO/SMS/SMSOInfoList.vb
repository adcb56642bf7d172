Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports velvatix.BO.DataAccess
Imports velvatix.UsrMan
Namespace SMS
    ''' <summary>
    ''' Read-only list of outgoing SMS rows for one business unit and site. One shared list and one
    ''' shared dictionary serve as a process-wide cache. Instance members answer the IQueryWorkSheet
    ''' contract for the worksheet that shows these messages.
    ''' </summary>
    <Serializable()> _
    Public Class SMSOInfoList
        Inherits ReadOnlyListBase(Of SMSOInfoList, SMSOInfo)
        Implements IQueryWorkSheet
        ''' <summary>
        ''' Shared cache that each of the three list getters replaces when it reloads and otherwise
        ''' returns as is.
        ''' </summary>
        Private Shared _list As SMSOInfoList
        ''' <summary>
        ''' Lookup keyed by each item's Code, built from whatever list GetSMSOInfoList returns;
        ''' ContainsCode and GetSMSOInfo read through it.
        ''' </summary>
        Private Shared _SMSODic As Dictionary(Of String, SMSOInfo)
        ''' <summary>
        ''' Business unit code appended to the table name, so with "01" the query reads
        ''' velvatix_SMSOUT01; DataPortal_Fetch reads this shared value, so it must be set before
        ''' Fetch runs.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _SITE As String = String.Empty
        ''' <summary>
        ''' Filter used for the last load; only the sent getter checks it.
        ''' </summary>
        Private Shared _listKind As String = String.Empty
        ''' <summary>
        ''' Business unit the dictionary was built for, compared separately from _DTB so the
        ''' dictionary is rebuilt after a unit change.
        ''' </summary>
        Private Shared _DicDTB As String = String.Empty
        ''' <summary>
        ''' Returns 0 whatever the arguments are.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, _
            ByVal Code_To As String, ByVal FileName As String) As Integer
            Return 0
        End Function
        ''' <summary>
        ''' Clears the cache first, so the following GetSMSOInfoList call reloads and the report
        ''' gets the pending filter with current rows rather than a list another getter left behind.
        ''' The list is flattened by ObjectShredder into one DataTable.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            InvalidateCache()
            Dim lst As List(Of SMSOInfo) = (From po In SMSOInfoList.GetSMSOInfoList Select po).ToList
            Dim shredder As New ObjectShredder(Of SMSOInfo)
            Dim retList As New List(Of DataTable)
            retList.Add(shredder.Shred(lst, Nothing, LoadOption.OverwriteChanges))
            Return retList
        End Function

        ''' <summary>
        ''' Also overwrites the shared unit and site with the current context each time an instance
        ''' is made, including through EmptySMSOInfoList and DataPortal.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite
        End Sub
        Public Shared Function EmptySMSOInfoList() As SMSOInfoList
            Return New SMSOInfoList
        End Function
        ''' <summary>
        ''' ContainsCode replaces item by reference, so on a miss the caller gets the info built by
        ''' EmptySMSOInfo(0) rather than the one made here for pMsgId.
        ''' </summary>
        Public Shared Function GetSMSOInfo(ByVal pMsgId As Integer) As SMSOInfo
            Dim item As SMSOInfo = SMSOInfo.EmptySMSOInfo(pMsgId)
            ContainsCode(pMsgId, item)
            Return item
        End Function
        ''' <summary>
        ''' Body of the message found by GetSMSOInfo, or of the empty info on a miss.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pMsgId As Integer) As String
            Return GetSMSOInfo(pMsgId).Body
        End Function
        Public Shared Function GetSMSOInfoList() As SMSOInfoList
            ' The three list getters share this one cache. While it holds a list for the current
            ' business unit, the pending and all getters return that list, whichever filter it was
            ' built with, and the sent getter reloads unless it holds sent messages. Only the
            ' business unit code is compared, so a change of site alone does not reload.
            If _list Is Nothing Or Not _DTB = velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _SITE = velvatixContext.MySite
                _listKind = "Pending"
                Dim filter As String = String.Empty

                ' Holders of this permission see every user's messages at the site; everyone else
                ' sees only rows they entered.
                If Permission.isPermited("velvatix.BO.SMS.SMSSetup.CanReadOtherUserSMS") Then
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE SITE='<%= SqlSafe(_SITE) %>' AND NOT MSG_STATUS='Sent'
                               </Script>
                    ' Value is the literal's text content; Trim drops the newlines and indentation
                    ' the XML literal carries. Quotes in the site and user values were doubled by
                    ' SqlSafe.
                    filter = slq.Value.Trim
                Else
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE ENTER_BY='<%= SqlSafe(velvatixContext.CurrentUserCode) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND NOT MSG_STATUS='Sent'
                               </Script>
                    filter = slq.Value.Trim
                End If
                ' The SQL text travels in the criteria object. DataPortal routes it to the
                ' DataPortal_Fetch overload that takes FilterCriteria.
                Dim Criteria As New FilterCriteria
                Criteria._sqlText = filter
                _list = DataPortal.Fetch(Of SMSOInfoList)(Criteria)
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Same as the pending getter but without the status condition.
        ''' </summary>
        Public Shared Function GetSMSOInfoList_All() As SMSOInfoList
            If _list Is Nothing Or Not _DTB = velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _SITE = velvatixContext.MySite
                _listKind = "All"
                Dim filter As String = String.Empty

                If Permission.isPermited("velvatix.BO.SMS.SMSSetup.CanReadOtherUserSMS") Then
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE SITE='<%= SqlSafe(_SITE) %>'</Script>
                    filter = slq.Value.Trim
                Else
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE SITE='<%= SqlSafe(_SITE) %>' AND ENTER_BY='<%= SqlSafe(velvatixContext.CurrentUserCode) %>'</Script>
                    filter = slq.Value.Trim
                End If
                Dim Criteria As New FilterCriteria
                Criteria._sqlText = filter
                _list = DataPortal.Fetch(Of SMSOInfoList)(Criteria)
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Reloads also when the cached list was loaded with another filter. After this runs, the
        ''' pending and all getters return the sent list until the unit changes or the cache is
        ''' cleared.
        ''' </summary>
        Public Shared Function GetSMSOInfoList_Sent() As SMSOInfoList
            If _list Is Nothing Or Not _DTB = velvatixContext.CurrentBECode Or Not _listKind = "Sent" Then
                _DTB = velvatixContext.CurrentBECode
                _SITE = velvatixContext.MySite
                _listKind = "Sent"
                Dim filter As String = String.Empty

                If Permission.isPermited("velvatix.BO.SMS.SMSSetup.CanReadOtherUserSMS") Then
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE SITE='<%= SqlSafe(_SITE) %>' AND MSG_STATUS='Sent'</Script>
                    filter = slq.Value.Trim
                Else
                    Dim slq = <Script>
                                  SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> 
                                  WHERE ENTER_BY='<%= SqlSafe(velvatixContext.CurrentUserCode) %>' AND SITE='<%= SqlSafe(_SITE) %>' AND MSG_STATUS='Sent'</Script>
                    filter = slq.Value.Trim
                End If
                Dim Criteria As New FilterCriteria
                Criteria._sqlText = filter
                _list = DataPortal.Fetch(Of SMSOInfoList)(Criteria)
            End If
            Return _list
        End Function
        ''' <summary>
        ''' _listKind is left as is; the Nothing list alone forces the next getter to reload.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            'Set list to Nothing, so it will be reloaded when needed
            _list = Nothing
            _SMSODic = Nothing
        End Sub
        ''' <summary>
        ''' Keys are strings, so the id is passed through CStr; a match needs an item whose Code
        ''' equals that text, such as "42" for 42.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pMsgId As Integer, _
                                       Optional ByRef RetInfo As SMSOInfo = Nothing) As Boolean
            Dim dummy As SMSOInfo = SMSOInfo.EmptySMSOInfo(0)
            If GetSMSODic.ContainsKey(CStr(pMsgId)) Then
                RetInfo = GetSMSODic(CStr(pMsgId))
                Return True
            Else
                RetInfo = dummy
                Return False
            End If
        End Function
        ''' <summary>
        ''' Validation rule: reads the named property by late binding. An empty value passes, so the
        ''' field is optional. A non-numeric value makes CInt throw instead of failing the rule.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim Code As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(Code) Then Return True
            Dim pMsgId As Integer = CInt(Code)
            Dim RetInfo As SMSOInfo = Nothing
            If ContainsCode(pMsgId, RetInfo) Then
                Return True
            End If
            ' On a miss, the message is built from the NOSUCHITEM resource format with the SMSO
            ' label and the entered code.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("SMSO"), Code)
            Return False
        End Function
#Region "Data Access"

        <Serializable()> _
        Private Class FilterCriteria
            ''' <summary>
            ''' Complete SELECT statement, not just a WHERE clause.
            ''' </summary>
            Friend _sqlText As String = String.Empty
        End Class

        ''' <summary>
        ''' Doubles each single quote so a value like O'Neil becomes O''Neil inside a quoted SQL
        ''' literal; Nothing is returned unchanged.
        ''' </summary>
        Private Shared Function SqlSafe(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Events are off and the list is opened for writing only while rows are added; both
            ' are restored at the end.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Dim filter = criteria._sqlText
            Dim sql As String
            ' Same pending query as the permitted branch of GetSMSOInfoList, built from the shared
            ' unit and site.
            Dim sqlScript = <Script>SELECT MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,BODY,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE FROM velvatix_SMSOUT<%= _DTB %> WHERE SITE='<%= SqlSafe(_SITE) %>' AND NOT MSG_STATUS='Sent'</Script>

            sql = Nz(filter, sqlScript.Value.Trim)

            Using ctx = ConnectionManager.GetManager
                Using cmd = ctx.Connection.CreateSQLCommand
                    cmd.CommandText = sql
                    cmd.CommandTimeout = SqlTimeOut
                    ' SafeDataReader turns database nulls into default values as each row is
                    ' turned into an SMSOInfo.
                    Using dr As New SafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Dim info As SMSOInfo = SMSOInfo.GetSMSOInfo(dr)
                            Me.Add(info)
                        Loop
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
        ''' <summary>
        ''' The cached dictionary is reused only while it was built for the current business unit;
        ''' otherwise it is rebuilt from GetSMSOInfoList, which may hand back a cached all or sent
        ''' list.
        ''' </summary>
        Private Shared Function GetSMSODic() As Dictionary(Of String, SMSOInfo)
            If Not _SMSODic Is Nothing AndAlso _DicDTB = velvatixContext.CurrentBECode Then Return _SMSODic
            ' Local variable that hides the shared _list field.
            Dim _list As SMSOInfoList = GetSMSOInfoList()
            ' Taken after the getter has run, since the getter sets _DTB when it reloads.
            _DicDTB = _DTB
            _SMSODic = New Dictionary(Of String, SMSOInfo)
            For Each item As SMSOInfo In _list
                ' Add throws if two items share a Code.
                _SMSODic.Add(item.Code, item)
            Next
            Return _SMSODic
        End Function
#End Region
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            ' Delegates to Action.CommandOf for the shortcut text.
            Return Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "SMSO"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "SMSO"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            ' Commands offered by the worksheet in this order, with a "|" entry after Delete.
            Dim acts As String() = {"Delete", "|", "Approve", "Send"}
            Return acts
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            ' Type name of SMSO, the same string UnlockAll passes to the lock helper.
            Return GetType(SMSO).ToString
        End Function

        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
            ' Clears the locks recorded under SMSO's type name.
            velvatix.BO.LOCK.UnLockClass(GetType(SMSO).ToString)
        End Sub
    End Class
End Namespace
