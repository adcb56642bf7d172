' Holds one read-only step definition of a workflow and drives what happens when a task at that
' step is approved or rejected. A step is built from a data-reader row: its key field yields the
' workflow code and step, and its compressed XML payload carries the routing conditions, timeouts,
' location and assignee rules, and mail profiles. RouteTask evaluates the condition/target pairs
' collected by GetRoutingTable. It then completes or cancels the form, sends the task back to an
' earlier step, or asks the next step's WDTInfo to create a task through CreateTask and CreateWFT.
' Each new task is saved, logged and announced by SendMail, and RouteTask ends with
' SendNotification; both mail paths share GetMailDictionaryOf and the recipient helpers.
Imports Csla, velvatix.Helper
Imports Csla.Data
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace WF
    ''' <summary>
    ''' Read-only step record. Its identity is the trimmed "code:step" pair, which GetIdValue builds
    ''' and CompareTo parses back. Apart from the node type, which MarkedAsStarting and
    ''' MarkedAsEnding can change, it only reads the values loaded by the private constructor.
    ''' </summary>
    <Serializable()> _
    Public Class WDTInfo
        Inherits ReadOnlyBase(Of WDTInfo)
        Implements IComparable
        Implements IInfo

#Region " Business Methods "
        ''' <summary>
        ''' ProcessBy values matching this pattern are exactly "_UP" or "&lt;UP&gt;". CreateTask and
        ''' Get_UpperWLO_of use them to place the new task at the parent of a work location instead
        ''' of at a literal location code.
        ''' </summary>
        Const Regex_UpperLocation As String = "^_UP$|^\<UP\>$"
        ''' <summary>
        ''' A ProcessBy equal to "&lt;MyLOC&gt;" places the task at the primary location of the
        ''' acting employee. CreateTask also assigns the task to that employee, and AutoApprove
        ''' checks for this value.
        ''' </summary>
        Const Regex_MyLocation As String = "^<MyLOC>$"
        ''' <summary>
        ''' An AssignedTo equal to "&lt;Requester&gt;" is replaced in CreateWFT by the requester of
        ''' the workflow form, as returned by PFDInfo.GetRequester.
        ''' </summary>
        Const Regex_Requester As String = "^<Requester>$"

        Private _wfCode As String = String.Empty
        Private _wfStep As String = String.Empty
        Private _if1 As String = String.Empty
        ''' <summary>
        ''' The nine If/Goto pairs form the routing table. IfN names a condition looked up through
        ''' WDEInfoList, and GotoN is the step code used when that condition evaluates to True.
        ''' </summary>
        Private _goto1 As String = String.Empty
        Private _if2 As String = String.Empty
        Private _goto2 As String = String.Empty
        Private _if3 As String = String.Empty
        Private _goto3 As String = String.Empty
        Private _if4 As String = String.Empty
        Private _goto4 As String = String.Empty
        Private _if5 As String = String.Empty
        Private _goto5 As String = String.Empty
        Private _if6 As String = String.Empty
        Private _goto6 As String = String.Empty
        Private _if7 As String = String.Empty
        Private _goto7 As String = String.Empty
        Private _if8 As String = String.Empty
        Private _goto8 As String = String.Empty
        Private _if9 As String = String.Empty
        Private _goto9 As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _notes As String = String.Empty
        ''' <summary>
        ''' Day counts for the new task's due date (_timeOut) and its four extra dates
        ''' (_timeOut1.._timeOut4). They are read from the XML as text, and the TimeOut properties
        ''' report Integer.MinValue as 0.
        ''' </summary>
        Private _timeOut As SmartInt32 = Nothing
        Private _timeOut1 As SmartInt32 = Nothing
        Private _timeOut2 As SmartInt32 = Nothing
        Private _timeOut3 As SmartInt32 = Nothing
        Private _timeOut4 As SmartInt32 = Nothing
        ''' <summary>
        ''' Either a literal work location code or one of the &lt;UP&gt;/&lt;MyLOC&gt; tokens
        ''' matched by the constants above. The constructor fills it, and CreateTask resolves it.
        ''' </summary>
        Private _processBy As String = String.Empty
        Private _assignedTo As String = String.Empty
        ''' <summary>
        ''' Holds "START" or "END" (or whatever text the XML provides). IsStarting and IsEnding test
        ''' it with unanchored patterns, and RouteTask uses them to end or cancel a workflow without
        ''' consulting the routing table.
        ''' </summary>
        Private _nodeType As String = String.Empty
        Private _actions As String = String.Empty
        Private _editableArea As String = String.Empty
        ''' <summary>
        ''' Set only by EmptyWDTInfo. It lets callers hold a placeholder for a missing step, and
        ''' CreateTask refuses to create a task from such a placeholder.
        ''' </summary>
        Private _isEmpty As Boolean = False

        Private _releaseCondition1 As String = String.Empty
        Private _message1 As String = String.Empty
        Private _releaseCondition2 As String = String.Empty
        Private _message2 As String = String.Empty
        Private _releaseCondition3 As String = String.Empty
        Private _message3 As String = String.Empty
        Private _releaseCondition4 As String = String.Empty
        Private _message4 As String = String.Empty
        Private _releaseCondition5 As String = String.Empty
        Private _message5 As String = String.Empty
        Private _releaseAction1 As String = String.Empty
        Private _releaseAction2 As String = String.Empty
        Private _releaseAction3 As String = String.Empty
        Private _releaseAction4 As String = String.Empty
        Private _releaseAction5 As String = String.Empty
        Private _rejectAction1 As String = String.Empty
        Private _rejectAction2 As String = String.Empty
        Private _rejectAction3 As String = String.Empty
        Private _rejectAction4 As String = String.Empty
        Private _rejectAction5 As String = String.Empty

        Public ReadOnly Property WfCode() As String
            Get
                Return _wfCode
            End Get
        End Property
        Public ReadOnly Property WfStep() As String
            Get
                Return _wfStep
            End Get
        End Property
        Public ReadOnly Property If1() As String
            Get
                Return _if1
            End Get
        End Property
        Public ReadOnly Property Goto1() As String
            Get
                Return _goto1
            End Get
        End Property
        Public ReadOnly Property If2() As String
            Get
                Return _if2
            End Get
        End Property
        Public ReadOnly Property Goto2() As String
            Get
                Return _goto2
            End Get
        End Property
        Public ReadOnly Property If3() As String
            Get
                Return _if3
            End Get
        End Property
        Public ReadOnly Property Goto3() As String
            Get
                Return _goto3
            End Get
        End Property
        Public ReadOnly Property If4() As String
            Get
                Return _if4
            End Get
        End Property
        Public ReadOnly Property Goto4() As String
            Get
                Return _goto4
            End Get
        End Property
        Public ReadOnly Property If5() As String
            Get
                Return _if5
            End Get
        End Property
        Public ReadOnly Property Goto5() As String
            Get
                Return _goto5
            End Get
        End Property
        Public ReadOnly Property If6() As String
            Get
                Return _if6
            End Get
        End Property
        Public ReadOnly Property Goto6() As String
            Get
                Return _goto6
            End Get
        End Property
        Public ReadOnly Property If7() As String
            Get
                Return _if7
            End Get
        End Property
        Public ReadOnly Property Goto7() As String
            Get
                Return _goto7
            End Get
        End Property
        Public ReadOnly Property If8() As String
            Get
                Return _if8
            End Get
        End Property
        Public ReadOnly Property Goto8() As String
            Get
                Return _goto8
            End Get
        End Property
        Public ReadOnly Property If9() As String
            Get
                Return _if9
            End Get
        End Property
        Public ReadOnly Property Goto9() As String
            Get
                Return _goto9
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        ''' <summary>
        ''' An Integer.MinValue in the underlying value is reported as 0. Callers therefore add zero
        ''' days, and the "&lt;&gt; 0" tests in CreateWFT and CreateReturnWFT skip the extra dates.
        ''' </summary>
        Public ReadOnly Property TimeOut() As Integer
            Get
                Return If(_timeOut.Int = Integer.MinValue, 0, _timeOut.Int)
            End Get
        End Property

        Public ReadOnly Property TimeOut1() As Integer
            Get
                Return If(_timeOut1.Int = Integer.MinValue, 0, _timeOut1.Int)
            End Get
        End Property

        Public ReadOnly Property TimeOut2() As Integer
            Get
                Return If(_timeOut2.Int = Integer.MinValue, 0, _timeOut2.Int)
            End Get
        End Property
        Public ReadOnly Property TimeOut3() As Integer
            Get
                Return If(_timeOut3.Int = Integer.MinValue, 0, _timeOut3.Int)
            End Get
        End Property
        Public ReadOnly Property TimeOut4() As Integer
            Get
                Return If(_timeOut4.Int = Integer.MinValue, 0, _timeOut4.Int)
            End Get
        End Property

        Public ReadOnly Property ProcessBy() As String
            Get
                Return _processBy
            End Get
        End Property
        Public ReadOnly Property AssignedTo() As String
            Get
                Return _assignedTo
            End Get
        End Property
        ''' <summary>
        ''' Returns the location a task should go to when it leaves CurrentWLO. For a &lt;UP&gt;/_UP
        ''' ProcessBy this is the ParentWloId of CurrentWLO's WLOInfo. For anything else it is the
        ''' ProcessBy text itself, and CurrentWLO is ignored.
        ''' </summary>
        Public Function Get_UpperWLO_of(ByVal CurrentWLO As String) As String

            If _processBy.MatchesRegExp(Regex_UpperLocation, True) Then
                Dim current As HR.WLOInfo = HR.WLOInfoList.GetWLOInfo(CurrentWLO)
                Return current.ParentWloId
            Else
                Return _processBy
            End If
        End Function
        Public ReadOnly Property NodeType() As String
            Get
                Return _nodeType
            End Get
        End Property
        Public ReadOnly Property Actions() As String
            Get
                Return _actions
            End Get
        End Property
        ''' <summary>
        ''' Splits the stored action text on any of ",", ";" or "|" and drops empty pieces. For
        ''' example "Approve;;Reject|" gives ["Approve", "Reject"], and an empty string gives an
        ''' empty list.
        ''' </summary>
        Public Function GetMyActions() As List(Of String)
            Return _actions.Split({",", ";", "|"}, StringSplitOptions.RemoveEmptyEntries).ToList
        End Function
        ''' <summary>
        ''' Uses the same separators and empty-piece removal as GetMyActions, but returns an array
        ''' and re-splits on each read.
        ''' </summary>
        Public ReadOnly Property EditableArea() As String()
            Get
                Return _editableArea.Split({",", ";", "|"}, StringSplitOptions.RemoveEmptyEntries)
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return _isEmpty
            End Get
        End Property
        Public ReadOnly Property ReleaseCondition1() As String
            Get
                Return _releaseCondition1
            End Get
        End Property
        Public ReadOnly Property Message1() As String
            Get
                Return _message1
            End Get
        End Property
        Public ReadOnly Property ReleaseCondition2() As String
            Get
                Return _releaseCondition2
            End Get
        End Property
        Public ReadOnly Property Message2() As String
            Get
                Return _message2
            End Get
        End Property
        Public ReadOnly Property ReleaseCondition3() As String
            Get
                Return _releaseCondition3
            End Get
        End Property
        Public ReadOnly Property Message3() As String
            Get
                Return _message3
            End Get
        End Property
        Public ReadOnly Property ReleaseCondition4() As String
            Get
                Return _releaseCondition4
            End Get
        End Property
        Public ReadOnly Property Message4() As String
            Get
                Return _message4
            End Get
        End Property
        Public ReadOnly Property ReleaseCondition5() As String
            Get
                Return _releaseCondition5
            End Get
        End Property
        Public ReadOnly Property Message5() As String
            Get
                Return _message5
            End Get
        End Property
        Public ReadOnly Property ReleaseAction1() As String
            Get
                Return _releaseAction1
            End Get
        End Property
        Public ReadOnly Property ReleaseAction2() As String
            Get
                Return _releaseAction2
            End Get
        End Property
        Public ReadOnly Property ReleaseAction3() As String
            Get
                Return _releaseAction3
            End Get
        End Property
        Public ReadOnly Property ReleaseAction4() As String
            Get
                Return _releaseAction4
            End Get
        End Property
        Public ReadOnly Property ReleaseAction5() As String
            Get
                Return _releaseAction5
            End Get
        End Property
        Public ReadOnly Property RejectAction1() As String
            Get
                Return _rejectAction1
            End Get
        End Property
        Public ReadOnly Property RejectAction2() As String
            Get
                Return _rejectAction2
            End Get
        End Property
        Public ReadOnly Property RejectAction3() As String
            Get
                Return _rejectAction3
            End Get
        End Property
        Public ReadOnly Property RejectAction4() As String
            Get
                Return _rejectAction4
            End Get
        End Property
        Public ReadOnly Property RejectAction5() As String
            Get
                Return _rejectAction5
            End Get
        End Property
        ''' <summary>
        ''' The CSLA identity is the trimmed code and step joined by a colon, e.g. "PO  " and "10"
        ''' give "PO:10". CompareTo expects its argument's text in this same form.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _wfCode.Trim, _wfStep.Trim)

        End Function

        ''' <summary>
        ''' Compares against any object whose ToString gives "code:step". The text needs a colon, so
        ''' that the match collection has a second item for the step.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim idstring As String = IDObject.ToString
            ' The second alternative matches the text before the first colon. The first
            ' alternative matches each run that directly follows a colon. For "PO:10" the matches
            ' are "PO" then "10". For "PO:" the second match is an empty string, so the step
            ' compares as empty.
            Dim mc As MatchCollection = Regex.Matches(idstring, "(?<=[\:])[^\:]*|^[^\:]*")

            Dim other_wfCode As String = mc.Item(0).Value.Trim
            Dim other_wfStep As String = mc.Item(1).Value.Trim

            ' Orders first by workflow code and then by step, using VB string comparison on the
            ' trimmed values. Steps are compared as text, so "10" sorts before "9".
            If Me._wfCode.Trim < other_wfCode Then
                Return (-1)
            ElseIf Me._wfCode.Trim > other_wfCode Then
                Return 1
            ElseIf Me._wfStep.Trim < other_wfStep Then
                Return (-1)
            ElseIf Me._wfStep.Trim > other_wfStep Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' IInfo view of the step: Code is the step, LookUp is the workflow code, and Description
        ''' is the step description. Generic pick lists therefore show steps grouped by workflow.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _wfStep
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _wfCode
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        ''' <summary>
        ''' An instance member that clears the shared WDTInfoList cache. The cache, not this object,
        ''' is what gets discarded.
        ''' </summary>
        Public Sub InvalidateCache()
            WDTInfoList.InvalidateCache()
        End Sub
        ''' <summary>
        ''' Factory used when reading rows. The row must provide the KEY_FIELDS and PSM_DATA columns
        ''' that the private constructor reads.
        ''' </summary>
        Friend Shared Function GetWDTInfo(ByVal dr As SafeDataReader) As WDTInfo
            Return New WDTInfo(dr)
        End Function

        ''' <summary>
        ''' Builds a placeholder with only the code and step set and IsEmpty True. All other fields
        ''' keep their empty defaults, so routing and task creation find no conditions and no
        ''' location.
        ''' </summary>
        Public Shared Function EmptyWDTInfo(Optional ByVal pWfCode As String = "", _
        Optional ByVal pWfStep As String = "") As WDTInfo
            Dim wkflstp As New WDTInfo
            With wkflstp
                ._isEmpty = True
                ._wfCode = pWfCode
                ._wfStep = pWfStep
            End With
            Return wkflstp
        End Function
        ''' <summary>
        ''' Loads one step from a row. The key text supplies code and step through the WDT class
        ''' schema. PSM_DATA is decompressed and parsed as one XML element whose attributes hold
        ''' every other field.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            Dim keystring As String = dr.GetString("KEY_FIELDS").TrimEnd
            Dim xmlstring As String = dr.GetString("PSM_DATA").TrimEnd
            ' The stored payload is compressed, so it must be decompressed before XElement.Parse
            ' can read it. Parsing the raw column would fail and leave every field empty.
            xmlstring = Compressor.Decompress(xmlstring)
            Try
                ' If parsing throws, the Catch only logs. Because the code and step are assigned
                ' after the parse, the object then keeps empty values for all fields, including
                ' WfCode and WfStep.
                Dim elm As XElement = XElement.Parse(xmlstring)

                With elm
                    _wfCode = ClassSchema(Of WDT).GetSubData("_wfCode", keystring).TrimEnd
                    _wfStep = ClassSchema(Of WDT).GetSubData("_wfStep", keystring).TrimEnd
                    ' The .@ axis returns Nothing for a missing attribute. DNz substitutes an
                    ' empty string so TrimEnd never runs on Nothing, which means XML without a
                    ' given attribute simply leaves that setting blank.
                    _if1 = StrUtilities.DNz(.@_if1, String.Empty).TrimEnd
                    _goto1 = StrUtilities.DNz(.@_goto1, String.Empty).TrimEnd
                    _if2 = StrUtilities.DNz(.@_if2, String.Empty).TrimEnd
                    _goto2 = StrUtilities.DNz(.@_goto2, String.Empty).TrimEnd
                    _if3 = StrUtilities.DNz(.@_if3, String.Empty).TrimEnd
                    _goto3 = StrUtilities.DNz(.@_goto3, String.Empty).TrimEnd
                    _if4 = StrUtilities.DNz(.@_if4, String.Empty).TrimEnd
                    _goto4 = StrUtilities.DNz(.@_goto4, String.Empty).TrimEnd
                    _if5 = StrUtilities.DNz(.@_if5, String.Empty).TrimEnd
                    _goto5 = StrUtilities.DNz(.@_goto5, String.Empty).TrimEnd
                    _if6 = StrUtilities.DNz(.@_if6, String.Empty).TrimEnd
                    _goto6 = StrUtilities.DNz(.@_goto6, String.Empty).TrimEnd
                    _if7 = StrUtilities.DNz(.@_if7, String.Empty).TrimEnd
                    _goto7 = StrUtilities.DNz(.@_goto7, String.Empty).TrimEnd
                    _if8 = StrUtilities.DNz(.@_if8, String.Empty).TrimEnd
                    _goto8 = StrUtilities.DNz(.@_goto8, String.Empty).TrimEnd
                    _if9 = StrUtilities.DNz(.@_if9, String.Empty).TrimEnd
                    _goto9 = StrUtilities.DNz(.@_goto9, String.Empty).TrimEnd
                    _descriptn = StrUtilities.DNz(.@_descriptn, String.Empty).TrimEnd
                    _notes = StrUtilities.DNz(.@_notes, String.Empty).TrimEnd
                    ' Timeouts are assigned through the Text of the SmartInt32 values. A blank
                    ' attribute therefore goes through the same text path as a numeric one, and
                    ' the TimeOut properties map Integer.MinValue to 0.
                    _timeOut.Text = StrUtilities.DNz(.@_timeOut, String.Empty).TrimEnd
                    _timeOut1.Text = StrUtilities.DNz(.@_timeOut1, String.Empty).TrimEnd
                    _timeOut2.Text = StrUtilities.DNz(.@_timeOut2, String.Empty).TrimEnd
                    _timeOut3.Text = StrUtilities.DNz(.@_timeOut3, String.Empty).TrimEnd
                    _timeOut4.Text = StrUtilities.DNz(.@_timeOut4, String.Empty).TrimEnd
                    _processBy = StrUtilities.DNz(.@_processBy, String.Empty).TrimEnd
                    _nodeType = StrUtilities.DNz(.@_nodeType, String.Empty).TrimEnd
                    ' The mail settings are declared in the "Send Email" region but read here
                    ' together with the rest of the payload.
                    _mailProfile = StrUtilities.DNz(.@_mailProfile, String.Empty).TrimEnd
                    _actions = StrUtilities.DNz(.@_actions, String.Empty).TrimEnd
                    _editableArea = StrUtilities.DNz(.@_editableArea, String.Empty).TrimEnd

                    _releaseCondition1 = StrUtilities.DNz(.@_releaseCondition1, String.Empty).TrimEnd
                    _message1 = StrUtilities.DNz(.@_message1, String.Empty).TrimEnd
                    _releaseCondition2 = StrUtilities.DNz(.@_releaseCondition2, String.Empty).TrimEnd
                    _message2 = StrUtilities.DNz(.@_message2, String.Empty).TrimEnd
                    _releaseCondition3 = StrUtilities.DNz(.@_releaseCondition3, String.Empty).TrimEnd
                    _message3 = StrUtilities.DNz(.@_message3, String.Empty).TrimEnd
                    _releaseCondition4 = StrUtilities.DNz(.@_releaseCondition4, String.Empty).TrimEnd
                    _message4 = StrUtilities.DNz(.@_message4, String.Empty).TrimEnd
                    _releaseCondition5 = StrUtilities.DNz(.@_releaseCondition5, String.Empty).TrimEnd
                    _message5 = StrUtilities.DNz(.@_message5, String.Empty).TrimEnd
                    _approvedMail = StrUtilities.DNz(.@_approvedMail, String.Empty).TrimEnd
                    _rejectedMail = StrUtilities.DNz(.@_rejectedMail, String.Empty).TrimEnd

                    _releaseAction1 = StrUtilities.DNz(.@_releaseAction1, String.Empty).TrimEnd
                    _releaseAction2 = StrUtilities.DNz(.@_releaseAction2, String.Empty).TrimEnd
                    _releaseAction3 = StrUtilities.DNz(.@_releaseAction3, String.Empty).TrimEnd
                    _releaseAction4 = StrUtilities.DNz(.@_releaseAction4, String.Empty).TrimEnd
                    _releaseAction5 = StrUtilities.DNz(.@_releaseAction5, String.Empty).TrimEnd
                    _rejectAction1 = StrUtilities.DNz(.@_rejectAction1, String.Empty).TrimEnd
                    _rejectAction2 = StrUtilities.DNz(.@_rejectAction2, String.Empty).TrimEnd
                    _rejectAction3 = StrUtilities.DNz(.@_rejectAction3, String.Empty).TrimEnd
                    _rejectAction4 = StrUtilities.DNz(.@_rejectAction4, String.Empty).TrimEnd
                    _rejectAction5 = StrUtilities.DNz(.@_rejectAction5, String.Empty).TrimEnd

                    _mailProfileReceipient = StrUtilities.DNz(.@_mailProfileReceipient, String.Empty).TrimEnd
                    _approvedMailReceipient = StrUtilities.DNz(.@_approvedMailReceipient, String.Empty).TrimEnd
                    _rejectedMailReceipient = StrUtilities.DNz(.@_rejectedMailReceipient, String.Empty).TrimEnd
                    ' AssignedTo is read last. It may hold an employee code, the <Requester>
                    ' token, or be empty, and CreateWFT handles each case.
                    _assignedTo = StrUtilities.DNz(.@_assignedTo, String.Empty).TrimEnd

                End With
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Parameterless constructor used only by EmptyWDTInfo. All fields keep their declared
        ''' empty defaults.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region
#Region "Send Email"
        ''' <summary>
        ''' Name of the mail profile used by SendMail when a task is created or returned. When it is
        ''' empty, SendMail sends nothing.
        ''' </summary>
        Private _mailProfile As String = String.Empty
        Public ReadOnly Property MailProfile() As String
            Get
                Return _mailProfile
            End Get
        End Property

        ''' <summary>
        ''' Mail profiles that SendNotification uses after approval and after rejection. When the
        ''' matching profile is empty, no notification is sent for that outcome.
        ''' </summary>
        Private _approvedMail As String = String.Empty
        Public ReadOnly Property ApprovedMail() As String
            Get
                Return _approvedMail
            End Get
        End Property

        Private _rejectedMail As String = String.Empty
        Public ReadOnly Property RejectedMail() As String
            Get
                Return _rejectedMail
            End Get
        End Property

        ''' <summary>
        ''' Optional recipient expressions for the three mail profiles. They may contain the
        ''' &lt;Originator&gt;, &lt;Precedent&gt; and &lt;All&gt; tokens, which
        ''' AddExplicitReceipients expands.
        ''' </summary>
        Private _mailProfileReceipient As String = String.Empty
        Public ReadOnly Property MailProfileReceipient() As String
            Get
                Return _mailProfileReceipient
            End Get
        End Property

        Private _approvedMailReceipient As String = String.Empty
        Public ReadOnly Property ApprovedMailReceipient() As String
            Get
                Return _approvedMailReceipient
            End Get
        End Property

        Private _rejectedMailReceipient As String = String.Empty
        Public ReadOnly Property RejectedMailReceipient() As String
            Get
                Return _rejectedMailReceipient
            End Get
        End Property


        ''' <summary>
        ''' Announces a newly created or returned task. Recipients are chosen in this order: a
        ''' non-empty "receipient" already present in the merged form data, then the step's
        ''' MailProfileReceipient expression, then the default recipients of the task's location or
        ''' assignee.
        ''' </summary>
        Private Sub SendMail(ByVal _Task As WFT)
            'Logic here: 
            'First: check if maildic contain "receipient"
            'Otherwise: check if _mailProfileReceipient is defined in WDT
            'if not: send mail to default people in the same location

            If Not String.IsNullOrEmpty(MailProfile) Then
                TextLogger.Debug("Send notification using profile {0}", MailProfile)

                ' The profile is looked up before the dictionary is built. Its SendMail receives
                ' the whole dictionary, so every task, form and variable value is available to the
                ' profile.
                Dim aMCD As Mail.MCDInfo = Mail.MCDInfoList.GetMCDInfo(MailProfile)
                TextLogger.Log("Profile {1} notification: the task {0} is created.", _Task.TaskId, MailProfile)
                ' A "receipient" entry can only come from the form fields or form variables merged
                ' by GetMailDictionaryOf. When it is present and non-empty, the empty branch below
                ' leaves it untouched.
                Dim maildic As Dictionary(Of String, String) = GetMailDictionaryOf(_Task)
                If maildic.ContainsKey("receipient") AndAlso Not _
                            String.IsNullOrEmpty(maildic("receipient")) Then

                ElseIf Not String.IsNullOrEmpty(MailProfileReceipient) Then
                    ' if ("receipient", is null in maidic) and (MailProfileReceipient is setup in WTD record)
                    ' add explicit receipient defined in MailProfileReceipient
                    AddExplicitReceipients(_Task, maildic, MailProfileReceipient)
                Else
                    ' Reached when neither the form data nor the step definition names anyone. The
                    ' helper adds both "receipient" and "mobileno" from the task's assignee or
                    ' location.
                    AddDefaultMailReceipients(_Task, maildic)
                End If
                aMCD.SendMail(maildic)
            End If
        End Sub

        ''' <summary>
        ''' Builds the key/value set handed to mail profiles. Task fields come first, then the
        ''' form's object properties, then the form's variables. On a key collision the earlier
        ''' source wins, because later sources are only added for keys not yet present.
        ''' </summary>
        Private Function GetMailDictionaryOf(ByVal task As WFT) As Dictionary(Of String, String)

            Dim maildic As New Dictionary(Of String, String)
            maildic.Add("TaskId", task.TaskId)
            maildic.Add("TaskDate", task.TaskDate)
            maildic.Add("TaskStatus", task.TaskStatus)
            maildic.Add("WorkflowItem", task.WorkflowItem)
            maildic.Add("WfCode", task.WfCode)
            maildic.Add("TaskDescriptn", task.Descriptn)
            maildic.Add("TaskNotes", task.Notes)
            maildic.Add("DueDate", task.DueDate)
            maildic.Add("ExtDate1", task.ExtDate1)
            maildic.Add("ExtDate2", task.ExtDate2)
            maildic.Add("ExtDate3", task.ExtDate3)
            maildic.Add("ExtDate4", task.ExtDate4)
            maildic.Add("FromEmp", task.FromEmp)
            maildic.Add("ProcessedBy", task.ProcessedBy)
            ' "Processed" holds the employee description for the ProcessedBy code, while
            ' "ProcessedBy" keeps the raw code.
            maildic.Add("Processed", HR.EMPInfoList.GetDescription(task.ProcessedBy))
            maildic.Add("AssignedTo", task.AssignedTo)
            maildic.Add("ProcessedDate", task.ProcessedDate)
            maildic.Add("ProcessedTime", task.ProcessedTime)
            maildic.Add("Tags", task.Tags)
            maildic.Add("Important", task.Important)
            maildic.Add("WloId", task.WloId)

            Dim formInfo As PFDInfo = task.GetWorkflowFormInfo
            ' The form info is flattened into string pairs so that its properties can be merged
            ' alongside the task fields.
            Dim objdic As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(formInfo)

            For Each stdItem As KeyValuePair(Of String, String) In objdic
                If Not maildic.ContainsKey(stdItem.Key) Then maildic.Add(stdItem.Key, stdItem.Value)
            Next

            ' My Desired Dictionary including: stdfields + document variables    
            For Each stdItem As KeyValuePair(Of String, Object) In _
               task.GetWorkflowForm().ReadFormVariables(False)
                ' Form variables are objects. A Nothing value is stored as an empty string so the
                ' dictionary holds only strings.
                If Not maildic.ContainsKey(stdItem.Key) Then _
                      maildic.Add(stdItem.Key, StrUtilities.DNz(stdItem.Value, String.Empty))
            Next
            Return maildic

        End Function

        ''' <summary>
        ''' Sends the approval or rejection notice after routing. It uses the same recipient
        ''' precedence as SendMail, but with the approved or rejected profile and recipient
        ''' expression, and with the originator and sender as defaults. The dictionary is built even
        ''' when the profile for the outcome is empty and nothing is sent.
        ''' </summary>
        Private Sub SendNotification(ByVal _Task As WFT, ByVal IsApproved As Boolean)
            Dim maildic As Dictionary(Of String, String) = GetMailDictionaryOf(_Task)
            If IsApproved Then
                If Not String.IsNullOrEmpty(ApprovedMail) Then

                    If maildic.ContainsKey("receipient") AndAlso Not _
                        String.IsNullOrEmpty(maildic("receipient")) Then
                        ' if "receipient" is NOT null in maidic  -> send to it
                    ElseIf Not String.IsNullOrEmpty(ApprovedMailReceipient) Then
                        ' if ("receipient", is null in maidic) and (ApprovedMailReceipient is setup in WTD record)
                        ' add explicit receipient defined in ApprovedMailReceipient
                        AddExplicitReceipients(_Task, maildic, ApprovedMailReceipient)
                    Else
                        ' Default for outcome notices: the employee who sent the task and the
                        ' originator of the form, rather than everyone at the location.
                        AddDefault_Approval_Reject_Receipients(_Task, maildic)
                    End If
                    Dim aMCD As Mail.MCDInfo = Mail.MCDInfoList.GetMCDInfo(ApprovedMail)
                    TextLogger.Log("Profile {1}:The task {0} has been approved.", _Task.TaskId, ApprovedMail)
                    aMCD.SendMail(maildic)
                End If

            ElseIf Not String.IsNullOrEmpty(RejectedMail) Then

                If maildic.ContainsKey("receipient") AndAlso Not _
                               String.IsNullOrEmpty(maildic("receipient")) Then
                    ' if "receipient" is NOT null in maidic  -> send to it
                ElseIf Not String.IsNullOrEmpty(RejectedMailReceipient) Then
                    ' if ("receipient", is null in maidic) and (RejectedMailReceipient is setup in WTD record)
                    ' add explicit receipient defined in RejectedMailReceipient
                    AddExplicitReceipients(_Task, maildic, RejectedMailReceipient)
                Else
                    AddDefault_Approval_Reject_Receipients(_Task, maildic)
                End If
                Dim aMCD As Mail.MCDInfo = Mail.MCDInfoList.GetMCDInfo(RejectedMail)
                TextLogger.Log("Profile {1}:The task {0} has been rejected.", _Task.TaskId, RejectedMail)
                aMCD.SendMail(maildic)
            End If

        End Sub
        ''' <summary>
        ''' Expands a recipient expression and stores it as "receipient". It does nothing when the
        ''' key already exists. Tokens are replaced in a fixed order: &lt;Originator&gt;, then
        ''' &lt;Precedent&gt;, then &lt;All&gt;. Text outside the tokens is kept as written, e.g.
        ''' "&lt;Originator&gt;,E01" becomes the originator's value followed by ",E01".
        ''' </summary>
        Private Sub AddExplicitReceipients(ByVal _Task As WFT, ByVal maildic As Dictionary(Of String, String), ByVal ExplicitReceipients As String)
            If maildic Is Nothing Then
                maildic = New Dictionary(Of String, String)
            End If
            If maildic.ContainsKey("receipient") Then Exit Sub
            Dim mailstr As String = ExplicitReceipients
            If mailstr.MatchesRegExp("\<Originator\>", True) Then
                ' The token is replaced with whatever GetOriginator returns for the task.
                Dim mailstr_4approve As String = _Task.GetOriginator()
                mailstr = Regex.Replace(mailstr, "\<Originator\>", mailstr_4approve)
            End If

            If mailstr.MatchesRegExp("\<Precedent\>", True) Then
                Dim preTask As WFT = _Task.GetPrecedentWfStep
                ' The replacement happens only when the precedent task has a step and that step
                ' differs from the current one. Otherwise "<Precedent>" stays in the stored text
                ' unchanged.
                If Not String.IsNullOrEmpty(preTask.WfStep) AndAlso preTask.WfStep <> _Task.WfStep Then
                    mailstr = Regex.Replace(mailstr, "\<Precedent\>", preTask.ProcessedBy)
                    TextLogger.Debug("Precedent is: {0}", preTask.ProcessedBy)
                End If
            End If


            If mailstr.MatchesRegExp("\<All\>", True) Then
                Dim mailList As New List(Of String)
                ' <All> gathers the employee codes assigned to every location the task has passed
                ' through. Codes are de-duplicated across locations, and empty location entries
                ' are skipped.
                Dim wloList As List(Of String) = _Task.GetPrecedentWfLocs
                TextLogger.Debug("<All> receipients in location '{0}' includes:", _
                                     ConvertToParameter(wloList, "", ",", ""))
                For Each wlo As String In wloList
                    If Not String.IsNullOrEmpty(wlo) Then
                        Dim list As HR.EAWInfoList = HR.EAWInfoList.GetEAWInfoListByWLO(wlo)
                        For Each info As HR.EAWInfo In list
                            If Not mailList.Contains(info.EmplCode) Then
                                mailList.Add(info.EmplCode)
                            End If
                        Next
                    End If
                Next
                Dim allreceipients As String = String.Empty
                If (mailList.Count > 0) Then
                    ' The collected codes are joined with commas. For example, E01 and E02 at one
                    ' location and E02 and E03 at another give "E01,E02,E03". When nobody is
                    ' found, the literal "<All>" remains in the expression.
                    allreceipients = ConvertToParameter(mailList, "", ",", "")
                    TextLogger.Debug(allreceipients)
                    If Not String.IsNullOrEmpty(allreceipients) Then
                        mailstr = Regex.Replace(mailstr, "\<All\>", allreceipients)
                    End If
                Else
                    TextLogger.Debug("Nobody")
                End If
            End If

            ' The expanded expression is stored even if tokens were left unreplaced. Add is safe
            ' here because the method returned early when the key already existed.
            maildic.Add("receipient", mailstr)
        End Sub
        ''' <summary>
        ''' Default recipients for a new task. An unassigned task is mailed to everyone at its
        ''' location, using the mailing and mobile lists of that location's employees. An assigned
        ''' task is mailed only to the assignee's email and cell phone.
        ''' </summary>
        Private Sub AddDefaultMailReceipients(ByVal _Task As WFT, ByVal maildic As Dictionary(Of String, String))
            If maildic Is Nothing Then
                maildic = New Dictionary(Of String, String)
            End If
            If maildic.ContainsKey("receipient") Then Exit Sub
            Dim mailList As New List(Of String)
            Dim mobilenoList As New List(Of String)
            If String.IsNullOrEmpty(_Task.AssignedTo) Then 'Send to this WLO
                Dim eawList As HR.EAWInfoList = HR.EAWInfoList.GetEAWInfoListByWLO(_Task.WloId)
                mailList = eawList.GetMyMailinglist()
                mobilenoList = eawList.GetMyMobileNoList
            Else 'send to only one emplCode
                ' The employee record is fetched twice, once for the email and once for the cell
                ' phone. Empty values are skipped, so an assignee without email yields no
                ' "receipient" entry.
                Dim aMail As String = HR.EMPInfoList.GetEMPInfo(_Task.AssignedTo).Email
                If Not String.IsNullOrEmpty(aMail) Then
                    mailList.Add(aMail)
                End If

                Dim aMobileNo As String = HR.EMPInfoList.GetEMPInfo(_Task.AssignedTo).CellPhone
                If Not String.IsNullOrEmpty(aMobileNo) Then
                    mobilenoList.Add(aMobileNo)
                End If

            End If
            ' Addresses are joined with commas, e.g. two addresses give "a,b". The debug text
            ' names ProcessBy even though the list came from the task's location or assignee.
            If mailList.Count > 0 AndAlso Not maildic.ContainsKey("receipient") Then
                maildic.Add("receipient", String.Join(",", mailList.ToArray))
            Else
                TextLogger.Debug("There are no email in WLO group {0}", ProcessBy)
            End If
            ' The mobile numbers go under a separate "mobileno" key for profiles that also text
            ' the recipients. It is added only when at least one number was found.
            If mobilenoList.Count > 0 AndAlso Not maildic.ContainsKey("mobileno") Then
                maildic.Add("mobileno", String.Join(",", mobilenoList.ToArray))
            Else
                TextLogger.Debug("There are no cell phone in WLO group {0}", ProcessBy)
            End If
        End Sub
        ''' <summary>
        ''' Builds the outcome-notice recipients from up to two people: the task's FromEmp, using
        ''' the email on the employee record, and the form's originator, using the email of the
        ''' originator's assignment at the task's location. When neither has an email, no
        ''' "receipient" is added.
        ''' </summary>
        Private Sub AddDefault_Approval_Reject_Receipients(ByVal _Task As WFT, ByVal maildic As Dictionary(Of String, String))
            If maildic Is Nothing Then
                maildic = New Dictionary(Of String, String)
            End If
            If maildic.ContainsKey("receipient") Then Exit Sub
            Dim mailList As New List(Of String)

            If Not String.IsNullOrEmpty(_Task.FromEmp) Then
                'send notification back to the person who just do the last step (_task.FromEmp)

                Dim fromEmpInfo As HR.EMPInfo = HR.EMPInfoList.GetEMPInfo(_Task.FromEmp)
                If Not String.IsNullOrEmpty(fromEmpInfo.Email) Then
                    mailList.Add(fromEmpInfo.Email)
                    TextLogger.Log("Send notification back to {0}({1})", fromEmpInfo.Description, fromEmpInfo.Email)
                Else
                    TextLogger.Log("Send notification. Email not found for {0}-{1}", fromEmpInfo.Description, fromEmpInfo.Code)
                End If
            End If
            Dim originator As String = _Task.GetOriginator

            If Not String.IsNullOrEmpty(originator) Then
                ' The originator's address is looked up through the employee-at-location record
                ' for the task's location, not through the general employee list used for FromEmp.
                Dim eawinfo As HR.EAWInfo = HR.EAWInfoList.GetEAWInfo(originator, _Task.WloId)
                Dim explicitmail As String = eawinfo.Email
                If Not String.IsNullOrEmpty(explicitmail) Then
                    TextLogger.Debug("Notify originator {0} about processing of task {1}. Data Form ID {2}", explicitmail, _Task.TaskId, _Task.WorkflowItem)
                    mailList.Add(explicitmail)
                Else
                    TextLogger.Debug("Originator {0} of task {1} have no email. No notice created for him", originator, _Task.TaskId)
                End If
            End If

            If mailList.Count > 0 Then
                ' Addresses are comma-joined like the other recipient helpers. An empty list
                ' leaves the dictionary without "receipient".
                maildic.Add("receipient", ConvertToParameter(mailList, "", ",", ""))
            Else
                TextLogger.Debug("There are no email in WLO group {0}", ProcessBy)
            End If


        End Sub

        ''' <summary>
        ''' Supplies the choices for editing a recipient expression: the three tokens that
        ''' AddExplicitReceipients expands, followed by every employee. Each employee entry's LookUp
        ''' shows "email/cellphone" for display.
        ''' </summary>
        Public Shared Function GetReceipientList() As List(Of SimpleInfo)
            Dim mylist As New List(Of SimpleInfo)
            mylist.Add(New SimpleInfo With {._Code = "<Originator>", _
                ._Description = ResStr("The person, who submit this document to workflow")})
            mylist.Add(New SimpleInfo With {._Code = "<Precedent>", _
                ._Description = ResStr("The person, who processed this document in previous step")})
            mylist.Add(New SimpleInfo With {._Code = "<All>", _
                ._Description = ResStr("All persons, processed this document")})
            For Each info As HR.EMPInfo In HR.EMPInfoList.GetEMPInfoList()
                mylist.Add(New SimpleInfo With {._Code = info.EmplCode,
                    ._Description = info.Description, ._LookUp = String.Format("{0}/{1}", info.Email, info.CellPhone)})
            Next
            Return mylist
        End Function
#End Region

#Region "Routing and create next Task. Teminating and Cancel workflow "
        ''' <summary>
        ''' Collects the configured routing rows in order 1 to 9. A row is included when either its
        ''' condition or its target is filled, so a condition with no target, or a target with an
        ''' empty condition, still takes part. The condition code is resolved to a WDEInfo, which
        ''' becomes the key.
        ''' </summary>
        Private Function GetRoutingTable() As Dictionary(Of WDEInfo, String)
            Dim routingTable As New Dictionary(Of WDEInfo, String)
            TextLogger.Debug("Routing table--------------------")
            ' Example: If1="AMT_GT_1000", Goto1="20", If2 empty, Goto2="30". This yields two rows,
            ' and RouteTask tries row 1 before row 2.
            If Not String.IsNullOrEmpty(Goto1) OrElse Not String.IsNullOrEmpty(If1) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If1), Goto1)
                TextLogger.Debug("workflow condition 1: If {0} then {1}.", If1, Goto1)
            End If

            If Not String.IsNullOrEmpty(Goto2) OrElse Not String.IsNullOrEmpty(If2) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If2), Goto2)
                TextLogger.Debug("workflow condition 2: If {0} then {1}.", If2, Goto2)
            End If

            If Not String.IsNullOrEmpty(Goto3) OrElse Not String.IsNullOrEmpty(If3) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If3), Goto3)
                TextLogger.Debug("workflow condition 3: If {0} then {1}.", If3, Goto3)
            End If

            If Not String.IsNullOrEmpty(Goto4) OrElse Not String.IsNullOrEmpty(If4) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If4), Goto4)
                TextLogger.Debug("workflow condition 4: If {0} then {1}.", If4, Goto4)
            End If

            If Not String.IsNullOrEmpty(Goto5) OrElse Not String.IsNullOrEmpty(If5) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If5), Goto5)
                TextLogger.Debug("workflow condition 5: If {0} then {1}.", If5, Goto5)
            End If

            If Not String.IsNullOrEmpty(Goto6) OrElse Not String.IsNullOrEmpty(If6) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If6), Goto6)
                TextLogger.Debug("workflow condition 6: If {0} then {1}.", If6, Goto6)
            End If

            If Not String.IsNullOrEmpty(Goto7) OrElse Not String.IsNullOrEmpty(If7) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If7), Goto7)
                TextLogger.Debug("workflow condition 7: If {0} then {1}.", If7, Goto7)
            End If

            If Not String.IsNullOrEmpty(Goto8) OrElse Not String.IsNullOrEmpty(If8) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If8), Goto8)
                TextLogger.Debug("workflow condition 8: If {0} then {1}.", If8, Goto8)
            End If

            If Not String.IsNullOrEmpty(Goto9) OrElse Not String.IsNullOrEmpty(If9) Then
                routingTable.Add(WDEInfoList.GetWDEInfo(If9), Goto9)
                TextLogger.Debug("workflow condition 9: If {0} then {1}.", If9, Goto9)
            End If

            Return routingTable

        End Function

        ''' <summary>
        ''' Decides what follows a processed task. An ending step that is approved completes the
        ''' form, and a starting step that is rejected cancels it. Otherwise the routing table picks
        ''' the next step, or the special targets &lt;Back&gt;/&lt;First&gt;. When nothing matches,
        ''' the form is completed if approved and cancelled if rejected. Every path except a Nothing
        ''' task ends with the outcome notification.
        ''' </summary>
        Friend Sub RouteTask(ByVal task As WFT, ByVal IsApproved As Boolean)
            '*************************************************************************************
            '1/ Evaluate to find next workflow step:
            '           Criteria---Route to----
            '   a.      condition1(Yes/No)------Conclusion_1 (WF Location or name of the next step)
            '   ....
            '   f.      condition6(Yes/No)------Conclusion_6
            '2/ If its company location is full (^:<)(FULL) -routes them to the full location (^:<name>)(FULL)
            '3/ Create a new task in the workflow: 
            '   a.  Mark new task's status as Pending, not signed yet
            '   b.	Post the documentid in the new task, 
            '   c.  time stamp the new task: based on waiting time for the next step or set no time stamp. 
            '      If always a time stamp is set up AND THERE IS NOT corresponding rule to route to THEN marked the task as ERROR
            '*************************************************************************************

            If task Is Nothing Then
                Exit Sub
            End If


            ' The end/start checks come before routing, so an ending step never evaluates its
            ' conditions on approval. A rejected step in the middle of a workflow still goes
            ' through the routing table.
            If IsEnding AndAlso IsApproved Then
                ALOG.Log(task, "Completed", "", Nothing)
                TextLogger.Debug("Complete workflow {0} for form {1} at step {2}, task#{3}", WfCode, task.WorkflowItem, WfStep, task.TaskId)
                PFDInfo.Update_Status(task.WorkflowItem, "Done")
            ElseIf IsStarting AndAlso Not IsApproved Then
                ALOG.Log(task, "Cancel", "", Nothing)
                TextLogger.Debug("Cancel workflow {0} for form {1} at step {2}, task#{3}", WfCode, task.WorkflowItem, WfStep, task.TaskId)
                PFDInfo.Update_Status(task.WorkflowItem, "Cancel")
            Else
                Dim routingTable As Dictionary(Of WDEInfo, String) = Me.GetRoutingTable
                Dim _nextTaskStepCode As String = String.Empty
                For Each item As KeyValuePair(Of WDEInfo, String) In routingTable
                    ' Each condition is evaluated against the task and the approval flag. The
                    ' first row whose result is True, or a non-empty string, decides the route. A
                    ' string result replaces the row's Goto target, so a condition can name the
                    ' next step itself.
                    Dim result As Object = item.Key.Evaluate(task, IsApproved)
                    'Chi khi nao evaluate cho ra true hoac  string, hoac<Back>, hoac <First>  thi no' moi nhan routing
                    If TypeOf (result) Is Boolean Then
                        Dim resultb As Boolean = CBool(result)
                        If resultb Then
                            _nextTaskStepCode = item.Value
                            Exit For
                        End If

                    ElseIf TypeOf (result) Is String AndAlso Not String.IsNullOrEmpty(result.ToString) Then
                        _nextTaskStepCode = result.ToString
                        Exit For
                    End If
                    ' vi Call_Eval_IF return error message dang string nen neu khong tra ve true/false
                    ' cung khong return Walidation message thi khong co routing step nao dat ket qua hop le --> treat nhu error
                Next

                ' An empty step code at this point means no row fired, and the final Else below
                ' finishes the workflow.
                If Not String.IsNullOrEmpty(_nextTaskStepCode) Then
                    TextLogger.Debug("Route form {0}, task#{1} from step {2}_{3} to the next step: {4}", _
                                      task.WorkflowItem, task.TaskId, task.WfCode, task.WfStep, _nextTaskStepCode)
                End If
                'Prepare to create new task for the next step:
                If _nextTaskStepCode.MatchesRegExp("<Back>", True) Then
                    ReturnBackToSenderTask(task)
                ElseIf _nextTaskStepCode.MatchesRegExp("<First>", True) Then
                    ReturnToTheFirstStep(task)
                ElseIf Not String.IsNullOrEmpty(_nextTaskStepCode) Then
                    ' The next step's definition belongs to the same workflow code. Its CreateTask
                    ' is called, not this step's, so location, assignee and timeouts come from the
                    ' target step. An empty placeholder makes CreateTask stop with a business
                    ' rule.
                    Dim nextTaskStep As WDTInfo = WDTInfoList.GetWDTInfo(WfCode, _nextTaskStepCode)
                    Dim formInfo As PFDInfo = PFDInfoList.GetPFDInfo(task.WorkflowItem)
                    nextTaskStep.CreateTask(formInfo, task)
                Else
                    If IsApproved Then
                        ALOG.Log(task, "Completed", "", Nothing)
                        TextLogger.Debug("Complete workflow {0} for form {1} at step {2}, task#{3}", WfCode, task.WorkflowItem, WfStep, task.TaskId)
                        PFDInfo.Update_Status(task.WorkflowItem, "Done")
                    Else
                        ALOG.Log(task, "Cancel", "", Nothing)
                        TextLogger.Debug("Cancel workflow {0} for form {1} at step {2}, task#{3}", WfCode, task.WorkflowItem, WfStep, task.TaskId)
                        PFDInfo.Update_Status(task.WorkflowItem, "Cancel")
                    End If
                    ' Only when the workflow ends because no row fired is the task status list
                    ' updated here. The ending and starting shortcuts above do not make this call.
                    WFTInfoList.UpdateStatusFor(task)
                End If
            End If
            ' The notification runs after routing, so for a forward route the new task's creation
            ' mail (from CreateWFT) is sent before this outcome mail.
            SendNotification(task, IsApproved)

        End Sub
        ''' <summary>
        ''' Sends the form back to the step that preceded CurrentTask, assigning the new task to
        ''' whoever sent that earlier task. pStatus defaults to PENDING.
        ''' </summary>
        Friend Function ReturnBackToSenderTask(ByVal CurrentTask As WFT, Optional ByVal pStatus As String = "PENDING") As WFT
            Dim PrecedentWft As WFT = CurrentTask.GetPrecedentWfStep
            Return CreateReturnWFT(PrecedentWft, CurrentTask, pStatus)
        End Function
        ''' <summary>
        ''' Sends the form back to the task that started the workflow, with the same return rules as
        ''' ReturnBackToSenderTask.
        ''' </summary>
        Friend Function ReturnToTheFirstStep(ByVal CurrentTask As WFT, Optional ByVal pStatus As String = "PENDING") As WFT
            Dim FirstWft As WFT = CurrentTask.GetFirstInitialTask
            Return CreateReturnWFT(FirstWft, CurrentTask, pStatus)
        End Function
        ''' <summary>
        ''' Creates the task for a return route. When the target has no step, or is the same step as
        ''' the current task, there is nowhere to return to: the form is cancelled and Nothing is
        ''' returned.
        ''' </summary>
        Private Function CreateReturnWFT(ByVal ReturnToStep As WFT, ByVal CurrentTask As WFT, Optional ByVal pStatus As String = "PENDING") As WFT
            If String.IsNullOrEmpty(ReturnToStep.WfStep) OrElse ReturnToStep.WfStep = CurrentTask.WfStep Then
                ALOG.Log(CurrentTask, "Cancel", "", Nothing)
                PFDInfo.Update_Status(CurrentTask.WorkflowItem, "Cancel")
                Return Nothing
            End If

            'workflow is not completed/aborted yet, so creating a new pending WFTInfo for the next step:
            Dim newtask As WFT
            ' The returned task goes to the target task's location and is assigned to that task's
            ' sender. The sender of the new task is the current user, or the on-behalf-of employee
            ' when the current task carries one.
            Dim newloc As String = ReturnToStep.WloId
            newtask = WFT.NewWFT(0)
            newtask.WloId = newloc
            newtask.FromEmp = velvatixContext.EmplCode
            If Not String.IsNullOrEmpty(CurrentTask._onBehaflOf) Then _
                    newtask.FromEmp = CurrentTask._onBehaflOf

            newtask.AssignedTo = ReturnToStep.FromEmp
            newtask.WfCode = WfCode
            newtask.WfStep = ReturnToStep.WfStep
            newtask._workflowItem = CurrentTask.WorkflowItem
            newtask.Important = CurrentTask.Important
            newtask.Tags = CurrentTask.Tags

            newtask.TaskDate = Today.ToSunDate
            ' Dates use this step's timeouts, not the target step's. Example: TimeOut=3 and
            ' TimeOut1=0 give a due date of today plus 3 days and leave ExtDate1 unset.
            newtask.DueDate = (Today.AddDays(Me.TimeOut)).ToSunDate
            ' The description is built from the form reference and the current task's notes,
            ' passed through StrUtilities.Nz with this step's description as the alternative.
            newtask.Descriptn = String.Format("Returning {0}:{1}", CurrentTask.GetWorkflowForm.Reference, StrUtilities.Nz(CurrentTask.Notes, Me.Descriptn))
            newtask.TaskStatus = pStatus
            If Me.TimeOut1 <> 0 Then newtask.ExtDate1 = (Today.AddDays(Me.TimeOut1)).ToSunDate
            If Me.TimeOut2 <> 0 Then newtask.ExtDate2 = (Today.AddDays(Me.TimeOut2)).ToSunDate
            If Me.TimeOut3 <> 0 Then newtask.ExtDate3 = (Today.AddDays(Me.TimeOut3)).ToSunDate
            If Me.TimeOut4 <> 0 Then newtask.ExtDate4 = (Today.AddDays(Me.TimeOut4)).ToSunDate

            ' The CSLA Save returns the persisted object, so the reference is replaced. The log
            ' and the mail then see the saved task.
            If newtask.IsSavable Then
                newtask = newtask.Save
            End If
            ALOG.Log(newtask, "Returned", "", Nothing)
            SendMail(newtask)

            Return newtask
        End Function

        ''' <summary>
        ''' Creates the task for this step. Placeholder steps are refused. The ProcessBy setting is
        ''' resolved into a location: the parent location for &lt;UP&gt;, the acting employee's
        ''' primary location for &lt;MyLOC&gt;, or ProcessBy taken literally.
        ''' </summary>
        Friend Function CreateTask(ByVal pPfdInfo As PFDInfo, ByVal PrecedentTask As WFT, _
                    Optional ByVal pStatus As String = "PENDING") As WFT
            If Me.IsEmpty Then
                ExceptionThower.BusinessRuleStop("WorkFlow {0} doesn't have step '{1}'", WfCode, WfStep)
                Return Nothing
            End If
            Dim bl As String = Me.ProcessBy
            ' The acting employee is the current user, or the precedent task's on-behalf-of
            ' employee when one is set. Only the <MyLOC> branch passes this person on as the
            ' assignee.
            Dim pAssignedTo As String = velvatixContext.EmplCode
            If PrecedentTask IsNot Nothing AndAlso Not String.IsNullOrEmpty(PrecedentTask._onBehaflOf) Then _
            pAssignedTo = PrecedentTask._onBehaflOf
            If bl.MatchesRegExp(Regex_UpperLocation, True) Then
                ' With a precedent task, <UP> means the parent of that task's location. Without
                ' one, as when a workflow starts, it means the parent of the acting employee's
                ' primary location.
                If PrecedentTask IsNot Nothing Then
                    bl = Get_UpperWLO_of(PrecedentTask.WloId)
                Else
                    bl = MyCompany.PrimaryWorkingLocOfEmpl(pAssignedTo).MyWLOInfo.ParentWloId
                End If

                ' When the parent cannot be resolved, the workflow header's entry location is
                ' used. CreateWFT still stops if that is empty too.
                If String.IsNullOrEmpty(bl) Then bl = WHDInfoList.GetWHDInfo(_wfCode).EntryLocation
                Return CreateWFT(pPfdInfo, PrecedentTask, bl, pStatus)

            ElseIf bl.MatchesRegExp(Regex_MyLocation, True) Then
                bl = MyCompany.PrimaryWorkingLocOfEmpl(pAssignedTo).WloId
                If String.IsNullOrEmpty(bl) Then bl = WHDInfoList.GetWHDInfo(_wfCode).EntryLocation
                ' For <MyLOC> the task is both placed at and assigned to the acting employee, so
                ' the step's own AssignedTo setting is not used.
                Return CreateWFT(pPfdInfo, PrecedentTask, bl, pStatus, pAssignedTo)
            Else
                Return CreateWFT(pPfdInfo, PrecedentTask, bl, pStatus)
            End If

        End Function
        ''' <summary>
        ''' Creates, saves, logs and mails a new task for this step at newloc. An empty location
        ''' stops with a business rule. An explicit pAssignedTo wins; otherwise the step's
        ''' AssignedTo is used, with &lt;Requester&gt; resolved from the form. An empty assignee
        ''' leaves the task open to the whole location.
        ''' </summary>
        Private Function CreateWFT(ByVal pPfdInfo As PFDInfo, ByVal PrecedentTask As WFT, _
        ByVal newloc As String, Optional ByVal pStatus As String = "PENDING", Optional ByVal pAssignedTo As String = "") As WFT
            If String.IsNullOrEmpty(newloc) Then
                ExceptionThower.BusinessRuleStop(ResStr("Process by location for step {0}-{1} is not defined yet."), WfCode, WfStep)
                Return Nothing
            Else
                Dim newtask As WFT
                newtask = WFT.NewWFT(0)
                newtask.WloId = newloc
                newtask.FromEmp = velvatixContext.EmplCode
                If PrecedentTask IsNot Nothing AndAlso Not String.IsNullOrEmpty(PrecedentTask._onBehaflOf) Then _
                        newtask.FromEmp = PrecedentTask._onBehaflOf


                ' Example: AssignedTo="<Requester>" and the form's requester is E05, so the task
                ' is assigned to E05. AssignedTo="" leaves it unassigned, and SendMail then mails
                ' everyone at newloc.
                If String.IsNullOrEmpty(pAssignedTo) Then
                    If Me.AssignedTo.MatchesRegExp(Regex_Requester, True) Then
                        pAssignedTo = pPfdInfo.GetRequester
                    Else
                        pAssignedTo = Me.AssignedTo
                    End If

                End If
                newtask.AssignedTo = pAssignedTo
                newtask.WfCode = WfCode
                newtask.WfStep = WfStep
                newtask._workflowItem = pPfdInfo.FormDataId

                newtask.TaskDate = Today.ToSunDate
                newtask.DueDate = (Today.AddDays(Me.TimeOut)).ToSunDate
                ' The description combines this step's notes (with its description as the Nz
                ' alternative), the form reference and the form description, in the form
                ' "notes:ref desc".
                newtask.Descriptn = String.Format("{0}:{1} {2}", StrUtilities.Nz(Me.Notes, Me.Descriptn), pPfdInfo.Reference, pPfdInfo.Description)
                ' Importance and tags carry over from the previous task. A task that starts a
                ' workflow has no precedent, so it keeps the new task's defaults.
                If PrecedentTask IsNot Nothing Then
                    newtask.Important = PrecedentTask.Important
                    newtask.Tags = PrecedentTask.Tags
                End If

                newtask.TaskStatus = pStatus
                If Me.TimeOut1 <> 0 Then newtask.ExtDate1 = (Today.AddDays(Me.TimeOut1)).ToSunDate
                If Me.TimeOut2 <> 0 Then newtask.ExtDate2 = (Today.AddDays(Me.TimeOut2)).ToSunDate
                If Me.TimeOut3 <> 0 Then newtask.ExtDate3 = (Today.AddDays(Me.TimeOut3)).ToSunDate
                If Me.TimeOut4 <> 0 Then newtask.ExtDate4 = (Today.AddDays(Me.TimeOut4)).ToSunDate

                ' As in CreateReturnWFT, the saved instance replaces the unsaved one before it is
                ' logged and mailed.
                If newtask.IsSavable Then
                    newtask = newtask.Save
                End If
                ALOG.Log(newtask, "Create", "", Nothing)
                SendMail(newtask)
                Return newtask
            End If

        End Function
        ''' <summary>
        ''' These mutators change only this in-memory object's node type, which changes how
        ''' RouteTask treats approval and rejection at this step.
        ''' </summary>
        Friend Sub MarkedAsStarting()
            Me._nodeType = "START"
        End Sub
        Friend Sub MarkedAsEnding()
            Me._nodeType = "END"
        End Sub
        ''' <summary>
        ''' The pattern is unanchored, so it tests for the text "START" within the node type, not
        ''' for equality.
        ''' </summary>
        Public ReadOnly Property IsStarting() As Boolean
            Get
                Return _nodeType.MatchesRegExp("START", True)
            End Get
        End Property
        Public ReadOnly Property IsEnding() As Boolean
            Get
                Return _nodeType.MatchesRegExp("END", True)
            End Get
        End Property
        ''' <summary>
        ''' True only for a starting step processed at the acting employee's own location
        ''' (&lt;MyLOC&gt;). All other steps return False.
        ''' </summary>
        Public Function AutoApprove() As Boolean
            If ProcessBy.MatchesRegExp(Regex_MyLocation, True) AndAlso IsStarting Then
                Return True
            Else
                Return False
            End If
        End Function


#End Region

    End Class
End Namespace
