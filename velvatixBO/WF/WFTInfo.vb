' Wraps one workflow task row, loaded from a SafeDataReader, as a read-only object that exposes
' formatted fields and the operations that move the task through its workflow. Approve, Reject and
' the private on-behalf AutoApprove each load the editable WFT for the same TaskId and call
' RouteMe on it. They then set the local status and persist it for both the task and the form data
' item. ReleaseActions and RejectActions match the current step's five action slots against the
' form's actions, which are keyed by PbfCode. AutoApproval chains release actions, an on-behalf
' approval and then complete or cancel actions. Tag and importance changes update this instance's
' fields, write to the task table for the current business entity, and add an audit log entry.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Serialization
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports System.Xml.Linq
Namespace WF
    ''' <summary>
    ''' Callers cannot set properties, but Approve, Reject, AutoApproval, the marking methods and
    ''' the tagging methods change fields in place as well as writing to the database.
    ''' </summary>
    <Serializable()> Public Class WFTInfo
        Inherits ReadOnlyBase(Of WFTInfo)
        Implements IComparable
        Implements velvatix.Helper.IInfo
        Implements velvatix.Helper.IApprovable
        Implements IDocLink
#Region "Business Properties"
        Private _taskId As Integer
        Private _workflowItem As Integer
        ''' <summary>
        ''' The SmartDate fields start as instances so the reader constructor can assign their Text
        ''' straight from integer columns.
        ''' </summary>
        Private _taskDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _dueDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _descriptn As String = String.Empty
        Private _assignedTo As String = String.Empty
        Private _wfCode As String = String.Empty
        Private _wfStep As String = String.Empty
        ''' <summary>
        ''' Status text is tested by IsDone, IsApproved and CheckBeforeEditing, and is overwritten
        ''' in memory by Approve, Reject and AutoApprove after routing.
        ''' </summary>
        Friend _taskStatus As String = String.Empty
        Private _processedBy As String = String.Empty
        Private _processedDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _notes As String = String.Empty
        Private _extDate1 As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _extDate2 As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _extDate3 As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        Private _extDate4 As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
        ''' <summary>
        ''' Both time fields hold a clock time as an integer, which EntryTime and ProcessedTime
        ''' render as six digits split 2-2-2.
        ''' </summary>
        Private _entryTime As Integer
        Private _processedTime As Integer
        Private _tags As String = String.Empty
        Private _important As String = String.Empty
#Region "Relational"
        Private _fromEmp As String = String.Empty
        Private _wloId As String = String.Empty
        Private _reference As String = String.Empty
#End Region
#Region "DocLink support"
        Private _pbfCode As String = String.Empty
        Private _documentDate As velvatix.Helper.SmartDate
        Private _docDesc As String = String.Empty
#End Region

        Public ReadOnly Property TaskId() As Integer
            Get
                Return _taskId

            End Get
        End Property

        Public ReadOnly Property WorkflowItem As Integer
            Get
                Return _workflowItem
            End Get
        End Property


        ''' <summary>
        ''' TaskDate, DueDate, ProcessedDate and ExtDate1, 3 and 4 all render through the same
        ''' yyyy-MM-dd pattern.
        ''' </summary>
        Public ReadOnly Property TaskDate() As String
            Get
                Return _taskDate.ToString("yyyy-MM-dd")

            End Get
        End Property

        Public ReadOnly Property TaskFDate As String
            Get
                Return _taskDate.FriendlyDate
            End Get
        End Property

        Public ReadOnly Property DueDate() As String
            Get
                Return _dueDate.ToString("yyyy-MM-dd")

            End Get
        End Property

        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn

            End Get
        End Property


        Public ReadOnly Property AssignedTo() As String
            Get
                Return _assignedTo

            End Get
        End Property

        Public ReadOnly Property WfCode() As String
            Get
                Return _wfCode

            End Get
        End Property

        ''' <summary>
        ''' Looks up the workflow header by WfCode on every call; Run_CompleteActions reads its
        ''' CompleteActions and CancelActions.
        ''' </summary>
        Public Function WfInfo() As WHDInfo
            Return WHDInfoList.GetWHDInfo(_wfCode)
        End Function
        Public ReadOnly Property WfStep() As String
            Get
                Return _wfStep

            End Get
        End Property

        ''' <summary>
        ''' Looks up the step definition by WfCode and WfStep on every call; its action slots,
        ''' release conditions and messages drive ReleaseActions, RejectActions and
        ''' IsReadyForApproval.
        ''' </summary>
        Public Function WfStepInfo() As WDTInfo
            Return WDTInfoList.GetWDTInfo(_wfCode, _wfStep)
        End Function
        Public ReadOnly Property TaskStatus() As String
            Get
                Return _taskStatus

            End Get
        End Property

        Public ReadOnly Property ProcessedBy() As String
            Get
                Return _processedBy

            End Get
        End Property
        ''' <summary>
        ''' Resolves the ProcessedBy employee code to its description on each read; From does the
        ''' same for FromEmp.
        ''' </summary>
        Public ReadOnly Property Processed() As String
            Get
                Return velvatix.BO.HR.EMPInfoList.GetDescription(_processedBy)
            End Get
        End Property

        Public ReadOnly Property ProcessedDate() As String
            Get
                Return _processedDate.ToString("yyyy-MM-dd")

            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return _notes

            End Get
        End Property

        Public ReadOnly Property ExtDate1() As String
            Get
                Return _extDate1.ToString("yyyy-MM-dd")

            End Get
        End Property

        ''' <summary>
        ''' Unlike the other date properties, this returns the SmartDate's Text instead of the
        ''' yyyy-MM-dd form.
        ''' </summary>
        Public ReadOnly Property ExtDate2() As String
            Get
                Return _extDate2.Text

            End Get
        End Property

        Public ReadOnly Property ExtDate3() As String
            Get
                Return _extDate3.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property ExtDate4() As String
            Get
                Return _extDate4.ToString("yyyy-MM-dd")

            End Get
        End Property

        Public ReadOnly Property EntryTime() As String
            Get
                ' Left-padding keeps leading zeros for early times, e.g. 93015 becomes "093015"
                ' and then "09:30:15".
                Dim tmpStr As String = _entryTime.ToString.PadLeft(6, "0"c)
                Return tmpStr.Substring(0, 2) & ":" & tmpStr.Substring(2, 2) & ":" & tmpStr.Substring(4, 2)
            End Get
        End Property

        Public ReadOnly Property ProcessedTime() As String
            Get
                Dim tmpStr As String = _processedTime.ToString.PadLeft(6, "0"c)
                Return tmpStr.Substring(0, 2) & ":" & tmpStr.Substring(2, 2) & ":" & tmpStr.Substring(4, 2)

            End Get
        End Property

        Public ReadOnly Property Tags() As String
            Get
                Return _tags
            End Get
        End Property
        ''' <summary>
        ''' Splits on commas without trimming each item, so an empty _tags yields a single empty
        ''' string; UpdateTags and UpdateUnTags drop empty entries afterwards.
        ''' </summary>
        Public ReadOnly Property TagList() As String()
            Get
                Return _tags.Trim.Split(","c)
            End Get
        End Property

        Public ReadOnly Property Important() As String
            Get
                Return _important
            End Get
        End Property

        Public ReadOnly Property FromEmp() As String
            Get
                Return _fromEmp

            End Get
        End Property
        Public ReadOnly Property From() As String
            Get
                Return velvatix.BO.HR.EMPInfoList.GetDescription(_fromEmp)
            End Get
        End Property

        Public ReadOnly Property WloId() As String
            Get
                Return _wloId

            End Get
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return _reference

            End Get
        End Property

        Public ReadOnly Property PbfCode() As String
            Get
                Return _pbfCode
            End Get
        End Property

        Public ReadOnly Property DocumentDate() As String
            Get
                Return _documentDate.Text
            End Get
        End Property

        Public ReadOnly Property DocDesc() As String
            Get
                Return _docDesc
            End Get
        End Property

#End Region

#Region " Shared Methods "


#Region "Override Overridables"

        Protected Overrides Function GetIdValue() As Object
            Return _taskId
        End Function

        ''' <summary>
        ''' Accepts any object whose string form, after trimming, converts with ToInteger to a task
        ''' id, e.g. " 42 " compares as 42; ordering is by _taskId only.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Int32 Implements IComparable.CompareTo
            Dim tmpStr As String = IDObject.ToString
            Dim tID As Integer = tmpStr.Trim().ToInteger()

            If Me._taskId < tID Then
                Return (-1)
            ElseIf Me._taskId > tID Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' The integer task id is returned through an implicit conversion to String.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _taskId
            End Get
        End Property

        ''' <summary>
        ''' Joins workflow code and step with a dash, e.g. WfCode "PO" and WfStep "S1" give "PO-S1".
        ''' </summary>
        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return String.Format("{0}-{1}", _wfCode, _wfStep)
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the shared WFTInfoList cache, so every cached list is affected, not just
        ''' this task.
        ''' </summary>
        Public Sub InvalidateCache()
            WFTInfoList.InvalidateCache()
        End Sub

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Builds an instance from the reader's current row; the caller positions the reader.
        ''' </summary>
        Friend Shared Function GetWFTInfo(ByVal dr As SafeDataReader) As WFTInfo
            Return New WFTInfo(dr)
        End Function
        ''' <summary>
        ''' Produces a placeholder that carries only a task id, with every string empty and every
        ''' date at its default.
        ''' </summary>
        Friend Shared Function EmptyWFTInfo(Optional ByVal pTaskId As Integer = 0) As WFTInfo
            Return New WFTInfo With {._taskId = pTaskId}

        End Function


#End Region

#Region " Methods "

        ''' <summary>
        ''' Most string columns are TrimEnd'ed to drop trailing padding, while TAGS is fully trimmed
        ''' so the comma split in TagList starts clean.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            _taskId = dr.GetInt32("TASK_ID")
            _workflowItem = dr.GetInt32("WORKFLOW_ITEM")
            _taskDate.Text = dr.GetInt32("TASK_DATE")
            _dueDate.Text = dr.GetInt32("DUE_DATE")
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _assignedTo = dr.GetString("ASSIGNED_TO").TrimEnd
            _wfCode = dr.GetString("WF_CODE").TrimEnd
            _wfStep = dr.GetString("WF_STEP").TrimEnd
            _fromEmp = dr.GetString("FROM_EMP").TrimEnd
            _wloId = dr.GetString("WLO_ID").TrimEnd

            _taskStatus = dr.GetString("TASK_STATUS").TrimEnd
            _processedBy = dr.GetString("PROCESSED_BY").TrimEnd
            _processedDate.Text = dr.GetInt32("PROCESSED_DATE")
            _notes = dr.GetString("NOTES").TrimEnd
            _extDate1.Text = dr.GetInt32("EXT_DATE1")
            _extDate2.Text = dr.GetInt32("EXT_DATE2")
            _extDate3.Text = dr.GetInt32("EXT_DATE3")
            _extDate4.Text = dr.GetInt32("EXT_DATE4")

            _entryTime = dr.GetInt32("ENTRY_TIME")
            _processedTime = dr.GetInt32("PROCESSED_TIME")
            _tags = dr.GetString("TAGS").Trim
            _important = dr.GetString("IMPORTANT").TrimEnd
            _reference = dr.GetString("REFERENCE").TrimEnd
            _docDesc = dr.GetString("DOC_DESC").TrimEnd
            _documentDate.Text = dr.GetInt32("DOCUMENT_DATE")
            _pbfCode = dr.GetString("PBF_CODE").TrimEnd

        End Sub

        Private Sub New()

        End Sub


        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return _reference
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return _pbfCode
        End Function

        ''' <summary>
        ''' Treats rejected tasks as finished too, so Approve, Reject and AutoApprove stop on a
        ''' rejected task as well as on an approved one.
        ''' </summary>
        Public ReadOnly Property IsDone As Boolean
            Get
                Return _taskStatus.MatchesRegExp("DONE|REJECT|APPROVED|RELEASE", True)
            End Get

        End Property
        ''' <summary>
        ''' Same alternatives as IsDone minus REJECT, so a rejected task is done but not approved.
        ''' </summary>
        Public ReadOnly Property IsApproved As Boolean
            Get
                Return _taskStatus.MatchesRegExp("DONE|APPROVED|RELEASE", True)
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty dictionary when the task has no PbfCode. When the form lists the same
        ''' ActionCode twice, the first one read wins.
        ''' </summary>
        Private Function GetMyFormActions() As Dictionary(Of String, PFAInfo)
            Dim rs As New Dictionary(Of String, PFAInfo)
            If String.IsNullOrEmpty(_pbfCode) Then Return rs
            For Each act In PFAInfoList.GetPFAInfoListByFormId(_pbfCode)
                If rs.ContainsKey(act.ActionCode) = False Then rs.Add(act.ActionCode, act)
            Next
            Return rs
        End Function
        ''' <summary>
        ''' Checks release slots 1 to 5 in order and keeps only codes that the form actually
        ''' defines, e.g. slots "A", "", "X" with form actions {A, B} yield just A. A code that
        ''' fills two slots is added twice.
        ''' </summary>
        Public Function ReleaseActions() As List(Of PFAInfo)
            Dim rs As Dictionary(Of String, PFAInfo) = GetMyFormActions()
            Dim task = Me.WfStepInfo

            Dim lst As New List(Of PFAInfo)
            If String.IsNullOrEmpty(task.ReleaseAction1) = False AndAlso rs.ContainsKey(task.ReleaseAction1) Then lst.Add(rs(task.ReleaseAction1))
            If String.IsNullOrEmpty(task.ReleaseAction2) = False AndAlso rs.ContainsKey(task.ReleaseAction2) Then lst.Add(rs(task.ReleaseAction2))
            If String.IsNullOrEmpty(task.ReleaseAction3) = False AndAlso rs.ContainsKey(task.ReleaseAction3) Then lst.Add(rs(task.ReleaseAction3))
            If String.IsNullOrEmpty(task.ReleaseAction4) = False AndAlso rs.ContainsKey(task.ReleaseAction4) Then lst.Add(rs(task.ReleaseAction4))
            If String.IsNullOrEmpty(task.ReleaseAction5) = False AndAlso rs.ContainsKey(task.ReleaseAction5) Then lst.Add(rs(task.ReleaseAction5))


            Return lst
        End Function
        ''' <summary>
        ''' Mirrors ReleaseActions but reads the step's five reject slots.
        ''' </summary>
        Public Function RejectActions() As List(Of PFAInfo)
            Dim rs As Dictionary(Of String, PFAInfo) = GetMyFormActions()
            Dim task = Me.WfStepInfo

            Dim lst As New List(Of PFAInfo)
            If String.IsNullOrEmpty(task.RejectAction1) = False AndAlso rs.ContainsKey(task.RejectAction1) Then lst.Add(rs(task.RejectAction1))
            If String.IsNullOrEmpty(task.RejectAction2) = False AndAlso rs.ContainsKey(task.RejectAction2) Then lst.Add(rs(task.RejectAction2))
            If String.IsNullOrEmpty(task.RejectAction3) = False AndAlso rs.ContainsKey(task.RejectAction3) Then lst.Add(rs(task.RejectAction3))
            If String.IsNullOrEmpty(task.RejectAction4) = False AndAlso rs.ContainsKey(task.RejectAction4) Then lst.Add(rs(task.RejectAction4))
            If String.IsNullOrEmpty(task.RejectAction5) = False AndAlso rs.ContainsKey(task.RejectAction5) Then lst.Add(rs(task.RejectAction5))

            Return lst
        End Function

        ''' <summary>
        ''' Stops with a business-rule error once the status matches an approved, released or done
        ''' value; rejected tasks are not blocked here.
        ''' </summary>
        Public Sub CheckBeforeEditing()
            If _taskStatus.MatchesRegExp("Approved|Release|Done", True) Then
                ExceptionThower.BusinessRuleStop("Task has been approved. You can not edit/delete it anymore")
            End If
        End Sub

        ''' <summary>
        ''' Evaluates the step's release conditions 1 to 5 in order and stops at the first one that
        ''' fails. That condition's message plus a newline is appended to warnings, which is added
        ''' to, not replaced. The editable WFT is loaded only when the first non-empty condition is
        ''' reached, then reused, so a step with no conditions returns True without any load.
        ''' </summary>
        Public Function IsReadyForApproval(ByRef warnings As String) As Boolean
            Dim [step] = WfStepInfo()
            Dim task As WFT = Nothing
            If String.IsNullOrEmpty([step].ReleaseCondition1) = False Then
                If task Is Nothing Then task = WFT.GetWFT(TaskId)
                If WDEInfoList.GetWDEInfo([step].ReleaseCondition1).Evaluate(task) = False Then
                    warnings &= [step].Message1 & Environment.NewLine
                    Return False
                End If
            End If

            If String.IsNullOrEmpty([step].ReleaseCondition2) = False Then
                If task Is Nothing Then task = WFT.GetWFT(TaskId)
                If WDEInfoList.GetWDEInfo([step].ReleaseCondition2).Evaluate(task) = False Then
                    warnings &= [step].Message2 & Environment.NewLine
                    Return False
                End If
            End If

            If String.IsNullOrEmpty([step].ReleaseCondition3) = False Then
                If task Is Nothing Then task = WFT.GetWFT(TaskId)
                If WDEInfoList.GetWDEInfo([step].ReleaseCondition3).Evaluate(task) = False Then
                    warnings &= [step].Message3 & Environment.NewLine
                    Return False
                End If
            End If

            If String.IsNullOrEmpty([step].ReleaseCondition4) = False Then
                If task Is Nothing Then task = WFT.GetWFT(TaskId)
                If WDEInfoList.GetWDEInfo([step].ReleaseCondition4).Evaluate(task) = False Then
                    warnings &= [step].Message4 & Environment.NewLine
                    Return False
                End If
            End If

            If String.IsNullOrEmpty([step].ReleaseCondition5) = False Then
                If task Is Nothing Then task = WFT.GetWFT(TaskId)
                If WDEInfoList.GetWDEInfo([step].ReleaseCondition5).Evaluate(task) = False Then
                    warnings &= [step].Message5 & Environment.NewLine
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Marks the task processed by the current employee and routes it forward. The order
        ''' matters: RouteMe runs on the editable WFT first, and only then are the in-memory status
        ''' and the stored task and form statuses set to RELEASE.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String) Implements IApprovable.Approve
            _notes = pNotes
            If Me.IsDone Then
                ExceptionThower.BusinessRuleStop("Workflow Task has been processed already")
            Else
                Dim task As WFT = WFT.GetWFT(TaskId)
                task.Notes = pNotes
                task.ProcessedBy = Context.velvatixContext.EmplCode
                task.RouteMe(True)
                ' Setting the in-memory status makes IsDone true for later calls on this same
                ' instance, such as Run_CompleteActions.
                _taskStatus = "RELEASE"
                WFT.Update_Status(_taskId, _taskStatus, pNotes)
                PFDInfo.Update_Status(_workflowItem, WfStep)
            End If

        End Sub
        'on behalf of
        Private Sub AutoApprove(ByVal pNotes As String, pOnBehalfOf As String)
            ' Approves in the name of pOnBehalfOf instead of the current user. It is stored both
            ' as ProcessedBy and as the WFT's _onBehaflOf, and is also passed to Update_Status.
            _notes = pNotes
            If Me.IsDone Then
                ExceptionThower.BusinessRuleStop("Workflow Task has been processed already")
            Else
                TextLogger.Log("Auto approval for task: {0}", Me.TaskId)
                Dim task As WFT = WFT.GetWFT(TaskId)
                task.Notes = pNotes
                task.ProcessedBy = pOnBehalfOf
                task._onBehaflOf = pOnBehalfOf

                task.RouteMe(True)
                _taskStatus = "RELEASE"
                TextLogger.Log("Updating status for task: {0} -> {1}", Me.TaskId, _taskId)
                WFT.Update_Status(_taskId, _taskStatus, pNotes, pOnBehalfOf)
                PFDInfo.Update_Status(_workflowItem, WfStep)
            End If

        End Sub
        ''' <summary>
        ''' Same sequence as Approve, but RouteMe receives False and the status becomes REJECT,
        ''' which IsDone also counts as finished.
        ''' </summary>
        Public Sub Reject(ByVal pNotes As String) Implements velvatix.Helper.IApprovable.Reject
            _notes = pNotes
            If Me.IsDone Then
                ExceptionThower.BusinessRuleStop("Workflow Task has been processed already")
            Else
                Dim task As WFT = WFT.GetWFT(TaskId)
                task.Notes = pNotes
                task.ProcessedBy = Context.velvatixContext.EmplCode
                task.RouteMe(False)
                _taskStatus = "REJECT"
                WFT.Update_Status(_taskId, _taskStatus, pNotes)
                PFDInfo.Update_Status(_workflowItem, WfStep)
            End If

        End Sub
        ''' <summary>
        ''' Sets IMPORTANT to Y in the task table whose name carries the current business-entity
        ''' code, then writes an audit entry; MarkAsUnImportant stores an empty value instead.
        ''' </summary>
        Public Sub MarkAsImportant()
            _important = "Y"
            Dim sqlcmd As String = <Script>UPDATE velvatix_WF_TSK<%= Context.velvatixContext.CurrentBECode %> SET IMPORTANT='<%= _important %>' WHERE TASK_ID=<%= _taskId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sqlcmd)
            ALOG.Log("WF_Task", _taskId, String.Format("Task {0} has been marked as Important", _taskId), "Marking")

        End Sub

        Public Sub MarkAsUnImportant()
            _important = String.Empty
            Dim sqlcmd As String = <Script>UPDATE velvatix_WF_TSK<%= Context.velvatixContext.CurrentBECode %> SET IMPORTANT='<%= _important %>' WHERE TASK_ID=<%= _taskId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sqlcmd)
            ALOG.Log("WF_Task", _taskId, String.Format("Task {0} has been marked as Not Important", _taskId), "Marking")

        End Sub

        ''' <summary>
        ''' Adds a tag, then rebuilds the list without blanks or duplicates and in sorted order,
        ''' e.g. "b,a" plus "c" gives "a,b,c" and adding "a" again leaves "a,b,c".
        ''' </summary>
        Public Sub UpdateTags(newTag As String)
            Dim lst = Me.TagList.ToList
            lst.Add(newTag)
            _tags = String.Join(",", lst.Where(Function(str) str <> "").Distinct.OrderBy(Function(str) str).ToArray)
            ' The joined string goes through FitRight(200) and Trim before it is stored.
            _tags = _tags.FitRight(200).Trim
            ' Single quotes in the tags are doubled so the text stays inside the SQL string
            ' literal.
            Dim sqlcmd As String = <Script>UPDATE velvatix_WF_TSK<%= Context.velvatixContext.CurrentBECode %> SET TAGS='<%= _tags.Replace("'", "''") %>' WHERE TASK_ID=<%= _taskId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sqlcmd)
            ALOG.Log("WF_Task", _taskId, String.Format("Task {0} has been tagged as {1}", _taskId, newTag), "Tagging")
        End Sub

        Public Sub UpdateUnTags(removingTag As String)
            Dim lst = Me.TagList.ToList
            ' Removal is an exact, case-sensitive match on the untrimmed split items, and only the
            ' first occurrence is taken out; the rebuild then drops blanks and duplicates.
            If lst.Contains(removingTag) Then lst.Remove(removingTag)
            _tags = String.Join(",", lst.Where(Function(str) str <> "").Distinct.OrderBy(Function(str) str).ToArray)
            _tags = _tags.FitRight(200).Trim
            Dim sqlcmd As String = <Script>UPDATE velvatix_WF_TSK<%= Context.velvatixContext.CurrentBECode %> SET TAGS='<%= _tags.Replace("'", "''") %>' WHERE TASK_ID=<%= _taskId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sqlcmd)
            ALOG.Log("WF_Task", _taskId, String.Format("Task {0} has been un-tagged: {1}", _taskId, removingTag), "Tagging")

        End Sub

        ''' <summary>
        ''' Caches the form workbook per instance so repeated GetXlsFile calls avoid reloading the
        ''' PFD.
        ''' </summary>
        Private _xls As FlexCel.XlsAdapter.XlsFile = Nothing

        ''' <summary>
        ''' Pass True to drop the cached workbook and reload it from the form data item.
        ''' </summary>
        Public Function GetXlsFile(Optional ByVal InvalidateCache As Boolean = False) As Object
            If InvalidateCache Then _xls = Nothing
            If _xls Is Nothing Then
                Dim form As PFD = PFD.GetPFD(WorkflowItem)
                _xls = form.GetXls
            End If
            Return _xls
        End Function

        ''' <summary>
        ''' Finds the highest REJECT task id for the work item and builds a query from that id.
        ''' Tasks are then sorted newest first, so each employee in ProcessedBy maps to their latest
        ''' task. Tasks with an empty ProcessedBy are ignored.
        ''' </summary>
        Private Shared Function GetAllApprovers(pWorkflowItem As Integer) As Dictionary(Of String, WFTInfo)
            Dim rs As New Dictionary(Of String, WFTInfo)
            Dim querySql As String = <Script>
                                         SELECT MAX(TASK_ID) from [velvatix_WF_TSK<%= Context.velvatixContext.CurrentBECode %>] WHERE WORKFLOW_ITEM=<%= pWorkflowItem %> AND TASK_STATUS='REJECT'
                                     </Script>.Value
            Dim maxTaskId As Integer = SQLCommander.GetScalarInteger(querySql)
            'we got the task ID of the later reject
            Dim qd = QDFactory.BuildWFQD_ByWorkItem(pWorkflowItem, maxTaskId)

            Dim myList As WFTInfoList = WFTInfoList.GetWFTInfoListByQD(qd)

            ' Newest-first order is what lets the ContainsKey check below keep only the most
            ' recent task per employee.
            Dim sortedList = myList.OrderByDescending(Function(info) info.TaskId).ToList()

            For Each TskInfo In sortedList
                If String.IsNullOrEmpty(TskInfo.ProcessedBy) = False AndAlso rs.ContainsKey(TskInfo.ProcessedBy) = False Then
                    rs.Add(TskInfo.ProcessedBy, TskInfo)
                End If
            Next
            If Context.velvatixContext.DebugMode Then
                TextLogger.Log("Lastes reject of work item {0} is {1}", pWorkflowItem, maxTaskId)
                TextLogger.Log("Found {0} approvals", myList.Count)
                If rs.Count > 0 Then TextLogger.Log("Employees, given approval are: {0}", String.Join(",", rs.Keys.ToArray))
            End If
            Return rs
        End Function
        ''' <summary>
        ''' Returns a log of what happened instead of throwing. Auto-approval happens only when one
        ''' of the distinct employees assigned to WloId has already processed an earlier task of the
        ''' same work item. The first such employee, in EAW list order, is used and the method
        ''' returns right after.
        ''' </summary>
        Public Function AutoApproval() As String
            Dim msg As String = String.Empty
            Try
                Dim approvers As Dictionary(Of String, WFTInfo) = GetAllApprovers(_workflowItem)
                If approvers.Count = 0 Then
                    msg &= String.Format("This task is never been processed before")
                Else
                    msg &= String.Format("This task has been processed before by {0}{1}", String.Join(",", approvers.Keys.ToArray), Environment.NewLine)
                    Dim eaws = velvatix.BO.HR.EAWInfoList.GetEAWInfoListByWLO(_wloId)
                    ' Distinct is needed because one employee may appear on several EAW rows for
                    ' the same WloId.
                    Dim eawList As List(Of String) = eaws.Select(Function(itm) itm.EmplCode).Distinct.ToList
                    For Each per In eawList
                        msg &= String.Format("Employees in charge: {0} @ {1}{2}", per, _wloId, Environment.NewLine)
                        If approvers.ContainsKey(per) Then
                            TextLogger.Log("Process auto approval for work item {0} at task {1}, on behalf of {2}{3}", WorkflowItem, TaskId, per, Environment.NewLine)
                            ' Release actions run before AutoApprove changes the status.
                            ' Run_ReleaseActions catches its own errors, so a failing action does
                            ' not prevent the approval.
                            Run_ReleaseActions(msg)
                            AutoApprove(String.Format("Auto approve on behalf of :{0}-{1}", per, velvatix.BO.HR.EMPInfoList.GetDescription(per)), per)
                            msg &= String.Format("Auto approval task {0}-{1}{2}", TaskId, Reference, Environment.NewLine)
                            ' Runs after AutoApprove has set RELEASE, which makes IsDone true, so
                            ' complete or cancel actions are considered.
                            Run_CompleteActions(msg)
                            Return msg
                        End If

                    Next
                End If

            Catch ex As Exception
                ' Catches failures such as AutoApprove stopping on an already processed task; the
                ' message is added to the returned text and passed to Dump.
                msg &= String.Format("Fail to auto approve task or its related actions {0}-{1}.{2}{3}", TaskId, Reference, ex.Message, Environment.NewLine)
                ex.Dump(msg)
            End Try
            Return msg
        End Function
        ''' <summary>
        ''' Runs one form action against this task's form data item. CheckIfAlreadyProcessed runs
        ''' first so one-time actions are guarded before anything else happens.
        ''' </summary>
        Private Sub Run_FormAction(ByVal pAction As PFAInfo)
            'E.g: we need to clear SC Balance. This clear action can be run only once for 1 SC
            pAction.CheckIfAlreadyProcessed(_workflowItem)

            ALOG.Log(String.Format("USER_FORM_{0}", Me._pbfCode), _workflowItem, String.Format("Run action {0} over form {1}. Form data Id={2}", _
                                                                                                  pAction.Code, Me._pbfCode, _workflowItem), "Action")
            ' A lock command only locks the form data item; it skips the workbook reads, the
            ' command run and MarkingPFD.
            If pAction.MyCommand.MatchesRegExp("lock", True) Then
                PFAInfo.LockPFD(_workflowItem)
            Else

                Dim paramDictionary = pAction.MyParams
                Dim xls As FlexCel.XlsAdapter.XlsFile = PFD.GetPFD(_workflowItem).GetXls
                Dim reader As New ExcelReader(xls)
                Dim param = reader.ReadToDataTable(paramDictionary)
                Dim args = pAction.MyArgs
                Dim dataDictionary As Dictionary(Of String, Object) = reader.ReadToDictionary()
                ' Placeholders in the action's argument string are filled from the workbook's data
                ' dictionary before the command runs.
                args = args.DecorateWithDictionary(dataDictionary)
                If pAction.MyCommand.MatchesRegExp("Import|TransferIn|POI|PRHI|SOI|RQHI|JI|MI|ADHI|EAHI|WOI|UserForm|PBSFORM", True) Then
                    ' Appends the form context as query parameters, adding a separator only when
                    ' arguments already exist, e.g. "x=1" becomes "x=1&pfaction=…".
                    If String.IsNullOrEmpty(args) = False Then args &= "&"
                    args &= String.Format("pfaction={0}&pbformcode={1}&pfdataid={2}&pfconfirmation={3}", pAction.ActionCode, pAction.PbfCode, _workflowItem, pAction.Confirmation)


                    NonUIActionRunner.RunURLCommand(pAction.MyCommand, args, String.Empty, param)

                Else

                    If pAction.NeedConfirmation Then TextLogger.Log("Non UI mode say yes to the confirmation request: {0}", pAction.Confirmation)
                    NonUIActionRunner.RunURLCommand(pAction.MyCommand, args, String.Empty, param)

                    ' Only this non-UI branch marks the form data item after the command; the
                    ' branch above does not.
                    pAction.MarkingPFD(_workflowItem)
                End If
            End If

        End Sub
        ''' <summary>
        ''' Appends one line per release action to msg. The first failing action ends the loop, and
        ''' the error is appended and logged instead of rethrown.
        ''' </summary>
        Private Sub Run_ReleaseActions(ByRef msg As String)
            Try
                If Me.ReleaseActions.Count > 0 Then
                    For Each act In Me.ReleaseActions()
                        msg &= String.Format("Run release action {0} for task#{1}. form#{2}", act.Code, Me.TaskId, Me._workflowItem)
                        Run_FormAction(act)
                    Next
                End If
            Catch ex As Exception
                msg &= String.Format("Run Release action failed: {0}", ex.Message)
                TextLogger.Log(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Does nothing unless the task is done. A form status matching Done selects the workflow's
        ''' complete actions, one matching Cancel selects its cancel actions, and any other status
        ''' runs nothing.
        ''' </summary>
        Private Sub Run_CompleteActions(ByRef msg As String)

            Try
                If Me.IsDone Then
                    Dim actInfos As New List(Of PFAInfo)
                    Dim status As String = PFDInfo.GetFormStatus(_workflowItem)
                    If status.MatchesRegExp("Done", True) Then
                        actInfos = Me.WfInfo.CompleteActions
                    ElseIf status.MatchesRegExp("Cancel", True) Then
                        actInfos = Me.WfInfo.CancelActions
                    End If

                    If actInfos.Count > 0 Then
                        For Each act In actInfos
                            msg &= String.Format("Run release action {0} for task#{1}. form#{2}", act.Code, _taskId, Me._workflowItem)
                            Run_FormAction(act)
                        Next
                    End If
                End If
            Catch ex As Exception
                msg &= String.Format("Run complete actions failed: {0}", ex.Message)
                TextLogger.Log(ex)
            End Try

        End Sub

#End Region

    End Class
End Namespace
