' Holds a work order header as an editable CSLA root object that owns seven child lists: tasks,
' planned labour, planned material, planned tool, actual labour, actual tool and actual movements.
' GetWO reads the header row, the task rows and the plan and actual rows over one connection, then
' loads movements in a separate step. Save first saves changed movements, then rolls planned hours
' and outside costs up into the header, then lets the data portal run DataPortal_Insert. That
' method writes the header through an insert-or-update stored procedure and updates the six other
' child lists on the same connection. Every setter goes through CSLA's PropertyHasChanged, so the
' schema-driven rules from AddBusinessRules are checked again, and a change to JobPlanNo also
' copies tasks and plans from the job plan. Shared helpers check whether a number exists, complete
' an order directly in the database, and build orders from Excel or DataTable imports.
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.LA
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.EAM
Imports velvatix.BO.PI

Namespace EAM

    <Serializable()> _
    Partial Public Class WO
        Inherits BusinessBase(Of WO)
        Implements IGenPartObject, IComparable, IDocLink
        ''' <summary>
        ''' Suffix appended to every table and stored procedure name used by fetch, insert and
        ''' delete. KeyDuplicated and the shared CompleteWorkOrder build their table names from
        ''' velvatixContext.CurrentBECode instead. Both naming paths must point at the same table
        ''' for key checks and completion to see the rows this object reads and writes.
        ''' </summary>
        Friend _DTB As String
        '
        ' Members =============================================================================
        '
        ' Private member to store real property,

        Dim _woNum As String
        ''' <summary>
        ''' Task number of the loaded row. Header rows carry an empty value, which is how
        ''' DataPortal_Fetch tells the header apart from the task rows kept in the same table. It
        ''' has no property and AddInsertParameters writes it back as loaded, trimmed.
        ''' </summary>
        Dim _taskNum As String
        ''' <summary>
        ''' Exposed as an integer through WoSequence. FetchObject loads it by assigning the integer
        ''' column WO_SEQUENCE to its Text, and AddInsertParameters writes its DBValue back.
        ''' </summary>
        Friend _woSequence As SmartInt32
        Dim _hasFolowup As String
        Dim _followupFromWo As String
        Dim _parentWo As String
        ''' <summary>
        ''' Within this class it is assigned only by FetchObject and by CloneWO, which resets it to
        ''' PLANNING. The Status property is read-only. The shared CompleteWorkOrder changes STATUS
        ''' in the database only, never on a loaded object.
        ''' </summary>
        Friend _status As String
        Dim _statusDate As SmartDate
        Dim _statusTime As SmartTime
        Dim _workType As String
        Dim _leadCraft As String
        Dim _descriptn As String
        Dim _equNo As String
        Dim _location As String
        ''' <summary>
        ''' Passed to the job plan's GetMyTasks when ApplyingJobPlan copies tasks. It is neither
        ''' loaded from nor written to the database by this class.
        ''' </summary>
        Friend _nextSeqNum As Int32
        Friend _jobPlanNo As String
        Friend _failDate As SmartDate
        ''' <summary>
        ''' Updated and UpdatedBy are editable, but AddInsertParameters sends Now and
        ''' velvatixContext.CurrentUserCode in their place. Whatever is set through these properties
        ''' is therefore replaced in the stored row on every insert or update.
        ''' </summary>
        Dim _updated As SmartDate
        Dim _updatedBy As String
        Dim _estDuration As SmartDuration
        ''' <summary>
        ''' SumUpCostToWOHeader overwrites this on every Save with the sum of planned labour hours,
        ''' so a value typed into EstLabHrs does not survive a save. The other estimate fields are
        ''' not recomputed.
        ''' </summary>
        Dim _estLabHrs As SmartFloat
        Dim _estMatCost As SmartFloat
        Dim _estLabCost As SmartFloat
        Dim _estToolCost As SmartFloat
        Friend _pmNum As String
        Dim _actLabHrs As SmartFloat
        Dim _actMatCost As SmartFloat
        Dim _actToolCost As SmartFloat
        Dim _hasChildren As String
        ''' <summary>
        ''' The three outside-cost totals are recomputed on every Save as sums over the tasks'
        ''' matching fields. Values set through OutLabCost, OutMatCost or OutToolCost are replaced
        ''' before the header is written.
        ''' </summary>
        Dim _outLabCost As SmartFloat
        Dim _outMatCost As SmartFloat
        Dim _outToolCost As SmartFloat
        ''' <summary>
        ''' Not exposed as a property. It is loaded by FetchObject and written back trimmed by
        ''' AddInsertParameters, so it survives a round trip unchanged.
        ''' </summary>
        Friend _historyFlag As String
        Dim _ctrNo As String
        Dim _convCode As String
        Dim _convRate As SmartFloat
        Dim _vendor As String
        ''' <summary>
        ''' Plain integer with no text wrapper, so its setter has no Nothing handling and 0 is an
        ''' ordinary stored value.
        ''' </summary>
        Dim _woPriority As Int32
        Friend _targComplDate As SmartDate
        Friend _targStartDate As SmartDate
        Dim _actStart As SmartDate
        Dim _actFinish As SmartDate
        Dim _schedStart As SmartDate
        Dim _schedFinish As SmartDate
        Dim _crewId As String
        Dim _supervisor As String
        Dim _inspector As String
        ''' <summary>
        ''' Ten analysis-code slots. When CATMAPInfoList contains a slot's field name,
        ''' AddBusinessRules attaches AnalysisCodeValidator to it. The code is then checked against
        ''' live lookup codes only while the order has a PM number.
        ''' </summary>
        Dim _ncWo0 As String
        Dim _ncWo1 As String
        Dim _ncWo2 As String
        Dim _ncWo3 As String
        Dim _ncWo4 As String
        Dim _ncWo5 As String
        Dim _ncWo6 As String
        Dim _ncWo7 As String
        Dim _ncWo8 As String
        Dim _ncWo9 As String
        ''' <summary>
        ''' PM due dates are integer columns, read with GetInt32 and written as DBValue, like the
        ''' other integer-coded dates.
        ''' </summary>
        Friend _pmDuedate As SmartDate
        Friend _pmExtDuedate As SmartDate
        Friend _pmNextDuedate As SmartDate
        Dim _measurementValue As SmartFloat
        Dim _measureDate As SmartDate
        Dim _observation As String
        Dim _pointNum As String
        Dim _generatedForPo As String
        Dim _woExtDesc1 As String
        Dim _woExtDesc2 As String
        Dim _woExtDesc3 As String
        Dim _woExtDesc4 As String
        Dim _woExtDesc5 As String
        ''' <summary>
        ''' The extension dates are integer-coded date columns. The extension descriptions above
        ''' them are plain trimmed strings.
        ''' </summary>
        Dim _woExtDate1 As SmartDate
        Dim _woExtDate2 As SmartDate
        Dim _woExtDate3 As SmartDate
        Dim _woExtDate4 As SmartDate
        Dim _woExtDate5 As SmartDate
        ''' <summary>
        ''' Extension values are held as Decimal directly, with no text wrapper. They are read with
        ''' GetDecimal and passed to the procedure unchanged.
        ''' </summary>
        Dim _woExtVal1 As Decimal
        Dim _woExtVal2 As Decimal
        Dim _woExtVal3 As Decimal
        Dim _woExtVal4 As Decimal
        Dim _woExtVal5 As Decimal
        Dim _woNotes As String
        Dim _reportedBy As String
        Dim _reportedDate As SmartDate
        Dim _reportedTime As SmartTime
        Public _join As String
        '
        ' --------------------

        ' List of child objects.
#Region " Child Objects "

        ''' <summary>
        ''' DataPortal_Fetch fills six of these lists. _wams is filled afterwards by GetWO through
        ''' LoadActualMovements. IsValid, IsDirty and CloneWO read all seven, while
        ''' DataPortal_Insert updates only the first six; Save saves _wams itself before the header.
        ''' </summary>
        Dim _tasks As TSKList
        Dim _wpls As WPLList
        Dim _wpms As WPMList
        Dim _wpts As WPTList
        Dim _wats As WATList
        Dim _wals As WALList
        Dim _wams As IAList

        'Join column name
        Const _joinCol As String = "WoNum"

        ''' <summary>
        ''' Shared by every WO instance in the process. DataPortal_Insert, which DataPortal_Update
        ''' also calls, holds it for the whole header-and-children write, so two saves in the same
        ''' process run one after the other. It does not coordinate separate processes.
        ''' </summary>
        Private Shared _lockObj As New Object

#End Region


#Region " PROPERTIES "

        ''' <summary>
        ''' Marked as the data-object key and read-only. The number is set by DataPortal_Create,
        ''' FetchObject, CloneWO or SetWONumber. GetIdValue returns the same field, so CSLA identity
        ''' and equality follow it.
        ''' </summary>
        <ComponentModel.DataObjectField(True, False)> _
         Public ReadOnly Property WoNum() As String
            Get
                Return _woNum
            End Get
        End Property

        ''' <summary>
        ''' Returns the integer held by the sequence wrapper, not its text form.
        ''' </summary>
        Public ReadOnly Property WoSequence() As Int32
            Get
                Return _woSequence.Int
            End Get

        End Property

        ''' <summary>
        ''' Read-only. It is loaded from HAS_FOLOWUP and written back unchanged; nothing in this
        ''' class sets it.
        ''' </summary>
        Public ReadOnly Property HasFolowup() As String
            Get
                Return _hasFolowup
            End Get

        End Property

        ''' <summary>
        ''' All string properties share this setter pattern. CanWriteProperty with True throws if
        ''' the current user may not write the property. Nothing is stored as an empty string.
        ''' PropertyHasChanged runs only when the value differs, and it marks the object dirty,
        ''' checks that property's rules again and raises PropertyChanged. String.Equals is ordinal
        ''' and case-sensitive, so "abc" replacing "ABC" counts as a change.
        ''' </summary>
        Public Property FollowupFromWo() As String
            Get
                Return _followupFromWo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("FollowupFromWo", True)
                If value Is Nothing Then value = String.Empty
                If Not _followupFromWo.Equals(value) Then
                    _followupFromWo = value
                    PropertyHasChanged("FollowupFromWo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the parent order number as free text. This class checks it only through whatever
        ''' schema rules AddBusinessRules attaches for the field name.
        ''' </summary>
        Public Property ParentWo() As String
            Get
                Return _parentWo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ParentWo", True)
                If value Is Nothing Then value = String.Empty
                If Not _parentWo.Equals(value) Then
                    _parentWo = value
                    PropertyHasChanged("ParentWo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only. Callers change status through CloneWO (PLANNING) or CompleteWorkOrder, which
        ''' sets DONE in the database and leaves this object's value as it was.
        ''' </summary>
        Public ReadOnly Property Status() As String
            Get
                Return _status
            End Get

        End Property

        ''' <summary>
        ''' Dates travel as text through the wrapper's Text. STATUS_DATE is an integer column, read
        ''' with GetInt32 and written as DBValue. Updated, ActStart, ActFinish, SchedStart and
        ''' SchedFinish differ: they are DateTime columns, read with GetDateTime.
        ''' </summary>
        Public Property StatusDate() As String
            Get
                Return _statusDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("StatusDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _statusDate.Equals(value) Then
                    _statusDate.Text = value
                    PropertyHasChanged("StatusDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Time of the status, also an integer column. It is read with GetInt32 into the time
        ''' wrapper's Text and written back as DBValue.
        ''' </summary>
        Public Property StatusTime() As String
            Get
                Return _statusTime.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("StatusTime", True)
                If value Is Nothing Then value = String.Empty
                If Not _statusTime.Equals(value) Then
                    _statusTime.Text = value
                    PropertyHasChanged("StatusTime")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The work type drives GetWoType, the movement type returned by MvmntType and the number
        ''' sequence SetWONumber draws from. Changing it affects all three.
        ''' </summary>
        Public Property WorkType() As String
            Get
                Return _workType
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WorkType", True)
                If value Is Nothing Then value = String.Empty
                If Not _workType.Equals(value) Then
                    _workType = value
                    PropertyHasChanged("WorkType")
                End If
            End Set
        End Property

        'Add refernce to WOT Info
        ''' <summary>
        ''' Return correpsonding WOType Infor Object
        ''' </summary>
        ''' <returns>WOTInfo</returns>
        Public Function GetWoType() As WOTInfo
            ' Looks up the work-order type by the current work type. WOTInfoList decides what
            ' comes back for an empty or unknown code; this method adds no check.
            Return WOTInfoList.GetWOTInfo(_workType)
        End Function
        Public Property LeadCraft() As String
            Get
                Return _leadCraft
            End Get

            Set(ByVal value As String)
                CanWriteProperty("LeadCraft", True)
                If value Is Nothing Then value = String.Empty
                If Not _leadCraft.Equals(value) Then
                    _leadCraft = value
                    PropertyHasChanged("LeadCraft")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        Public Property EquNo() As String
            Get
                Return _equNo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EquNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _equNo.Equals(value) Then
                    _equNo = value
                    PropertyHasChanged("EquNo")
                End If
            End Set
        End Property

        Public Property Location() As String
            Get
                Return _location
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Location", True)
                If value Is Nothing Then value = String.Empty
                If Not _location.Equals(value) Then
                    _location = value
                    PropertyHasChanged("Location")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing this value makes WO_PropertyChanged call ApplyingJobPlan, which copies tasks,
        ''' labour, material and tool lines from the plan only into lists that are still empty.
        ''' Assigning the same value again does nothing, because PropertyHasChanged is skipped.
        ''' </summary>
        Public Property JobPlanNo() As String
            Get
                Return _jobPlanNo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("JobPlanNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _jobPlanNo.Equals(value) Then
                    _jobPlanNo = value
                    PropertyHasChanged("JobPlanNo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FAIL_DATE is an integer-coded date. Its text round-trips through the date wrapper the
        ''' same way as StatusDate.
        ''' </summary>
        Public Property FailDate() As String
            Get
                Return _failDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("FailDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _failDate.Equals(value) Then
                    _failDate.Text = value
                    PropertyHasChanged("FailDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' UPDATED is a DateTime column, read with GetDateTime into the wrapper's Date. On save the
        ''' column receives Now, not this value.
        ''' </summary>
        Public Property Updated() As String
            Get
                Return _updated.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Updated", True)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated.Text = value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property

        ''' <summary>
        ''' On save UPDATED_BY receives velvatixContext.CurrentUserCode, not this value.
        ''' </summary>
        Public Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get

            Set(ByVal value As String)
                CanWriteProperty("UpdatedBy", True)
                If value Is Nothing Then value = String.Empty
                If Not _updatedBy.Equals(value) Then
                    _updatedBy = value
                    PropertyHasChanged("UpdatedBy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Held in a duration wrapper. It is loaded from the decimal column EST_DURATION through
        ''' Text and written back as DBValue.
        ''' </summary>
        Public Property EstDuration() As String
            Get
                Return _estDuration.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EstDuration", True)
                If value Is Nothing Then value = String.Empty
                If Not _estDuration.Equals(value) Then
                    _estDuration.Text = value
                    PropertyHasChanged("EstDuration")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Editable, but Save replaces it with the sum of planned labour hours before writing. For
        ''' example, WPL lines of 2.5 and 1.5 hours give 4 regardless of what was typed.
        ''' </summary>
        Public Property EstLabHrs() As String
            Get
                Return _estLabHrs.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EstLabHrs", True)
                If value Is Nothing Then value = String.Empty
                If Not _estLabHrs.Equals(value) Then
                    _estLabHrs.Text = value
                    PropertyHasChanged("EstLabHrs")
                End If
            End Set
        End Property

        Public Property EstMatCost() As String
            Get
                Return _estMatCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EstMatCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _estMatCost.Equals(value) Then
                    _estMatCost.Text = value
                    PropertyHasChanged("EstMatCost")
                End If
            End Set
        End Property

        Public Property EstLabCost() As String
            Get
                Return _estLabCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EstLabCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _estLabCost.Equals(value) Then
                    _estLabCost.Text = value
                    PropertyHasChanged("EstLabCost")
                End If
            End Set
        End Property

        Public Property EstToolCost() As String
            Get
                Return _estToolCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("EstToolCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _estToolCost.Equals(value) Then
                    _estToolCost.Text = value
                    PropertyHasChanged("EstToolCost")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A non-empty PM number switches on the analysis-code checks. It also makes Save reset PM
        ''' meters for a newly inserted order, and makes CompleteWorkOrder reset meters and update
        ''' the PM's completed date.
        ''' </summary>
        Public ReadOnly Property PmNum() As String
            Get
                Return _pmNum
            End Get

        End Property

        ''' <summary>
        ''' The actual hours and costs are stored as entered. Unlike the outside costs, Save does
        ''' not recompute them from child lines.
        ''' </summary>
        Public Property ActLabHrs() As String
            Get
                Return _actLabHrs.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ActLabHrs", True)
                If value Is Nothing Then value = String.Empty
                If Not _actLabHrs.Equals(value) Then
                    _actLabHrs.Text = value
                    PropertyHasChanged("ActLabHrs")
                End If
            End Set
        End Property

        Public Property ActMatCost() As String
            Get
                Return _actMatCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ActMatCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _actMatCost.Equals(value) Then
                    _actMatCost.Text = value
                    PropertyHasChanged("ActMatCost")
                End If
            End Set
        End Property

        Public Property ActToolCost() As String
            Get
                Return _actToolCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ActToolCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _actToolCost.Equals(value) Then
                    _actToolCost.Text = value
                    PropertyHasChanged("ActToolCost")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Free-text flag loaded from HAS_CHILDREN and written back trimmed. Nothing in this class
        ''' derives it from the child lists.
        ''' </summary>
        Public Property HasChildren() As String
            Get
                Return _hasChildren
            End Get

            Set(ByVal value As String)
                CanWriteProperty("HasChildren", True)
                If value Is Nothing Then value = String.Empty
                If Not _hasChildren.Equals(value) Then
                    _hasChildren = value
                    PropertyHasChanged("HasChildren")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Recomputed on every Save as the sum of the tasks' outside labour cost. For example,
        ''' tasks at 100 and 50 give 150.
        ''' </summary>
        Public Property OutLabCost() As String
            Get
                Return _outLabCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("OutLabCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _outLabCost.Equals(value) Then
                    _outLabCost.Text = value
                    PropertyHasChanged("OutLabCost")
                End If
            End Set
        End Property

        Public Property OutMatCost() As String
            Get
                Return _outMatCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("OutMatCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _outMatCost.Equals(value) Then
                    _outMatCost.Text = value
                    PropertyHasChanged("OutMatCost")
                End If
            End Set
        End Property

        Public Property OutToolCost() As String
            Get
                Return _outToolCost.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("OutToolCost", True)
                If value Is Nothing Then value = String.Empty
                If Not _outToolCost.Equals(value) Then
                    _outToolCost.Text = value
                    PropertyHasChanged("OutToolCost")
                End If
            End Set
        End Property

        Public Property CtrNo() As String
            Get
                Return _ctrNo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("CtrNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _ctrNo.Equals(value) Then
                    _ctrNo = value
                    PropertyHasChanged("CtrNo")
                End If
            End Set
        End Property

        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ConvCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter formats the float through ToDec5Str, while the setter assigns the text to the
        ''' wrapper. The text read back can therefore differ in form from the text written.
        ''' </summary>
        Public Property ConvRate() As String
            Get
                Return _convRate.Float.ToDec5Str
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ConvRate", True)
                If value Is Nothing Then value = String.Empty
                If Not _convRate.Equals(value) Then
                    _convRate.Text = value
                    PropertyHasChanged("ConvRate")
                End If
            End Set
        End Property

        Public Property Vendor() As String
            Get
                Return _vendor
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Vendor", True)
                If value Is Nothing Then value = String.Empty
                If Not _vendor.Equals(value) Then
                    _vendor = value
                    PropertyHasChanged("Vendor")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Integer property, so no Nothing handling is needed. The change test still uses Equals,
        ''' so assigning the same number raises no event.
        ''' </summary>
        Public Property WoPriority() As Int32
            Get
                Return _woPriority
            End Get

            Set(ByVal value As Int32)
                CanWriteProperty("WoPriority", True)
                If Not _woPriority.Equals(value) Then
                    _woPriority = value
                    PropertyHasChanged("WoPriority")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Target dates are integer-coded columns, like StatusDate.
        ''' </summary>
        Public Property TargComplDate() As String
            Get
                Return _targComplDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("TargComplDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _targComplDate.Equals(value) Then
                    _targComplDate.Text = value
                    PropertyHasChanged("TargComplDate")
                End If
            End Set
        End Property

        Public Property TargStartDate() As String
            Get
                Return _targStartDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("TargStartDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _targStartDate.Equals(value) Then
                    _targStartDate.Text = value
                    PropertyHasChanged("TargStartDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ACT_START is a DateTime column. Fetch reads it with GetDateTime, and insert writes
        ''' DBValueTime rather than DBValue, so the time of day is part of what is stored.
        ''' </summary>
        Public Property ActStart() As String
            Get
                Return _actStart.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ActStart", True)
                If value Is Nothing Then value = String.Empty
                If Not _actStart.Equals(value) Then
                    _actStart.Text = value
                    PropertyHasChanged("ActStart")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Hands MvmntPeriod and MvmntDate the date wrapper itself instead of its text.
        ''' </summary>
        Function ActStartDate() As SmartDate
            Return _actStart
        End Function

        ''' <summary>
        ''' CompleteWorkOrder passes this in-memory actual finish value to the PM meter reset, not
        ''' the completeDate it writes to the database.
        ''' </summary>
        Public Property ActFinish() As String
            Get
                Return _actFinish.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ActFinish", True)
                If value Is Nothing Then value = String.Empty
                If Not _actFinish.Equals(value) Then
                    _actFinish.Text = value
                    PropertyHasChanged("ActFinish")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Save passes the DBValue of this date, not DBValueTime, to ResetMetersOnNewWO for a newly
        ''' inserted order with a PM number.
        ''' </summary>
        Public Property SchedStart() As String
            Get
                Return _schedStart.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("SchedStart", True)
                If value Is Nothing Then value = String.Empty
                If Not _schedStart.Equals(value) Then
                    _schedStart.Text = value
                    PropertyHasChanged("SchedStart")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DateTime column, read with GetDateTime and written with DBValueTime like the other
        ''' schedule and actual dates.
        ''' </summary>
        Public Property SchedFinish() As String
            Get
                Return _schedFinish.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("SchedFinish", True)
                If value Is Nothing Then value = String.Empty
                If Not _schedFinish.Equals(value) Then
                    _schedFinish.Text = value
                    PropertyHasChanged("SchedFinish")
                End If
            End Set

        End Property

        Public Property CrewId() As String
            Get
                Return _crewId
            End Get

            Set(ByVal value As String)
                CanWriteProperty("CrewId", True)
                If value Is Nothing Then value = String.Empty
                If Not _crewId.Equals(value) Then
                    _crewId = value
                    PropertyHasChanged("CrewId")
                End If
            End Set
        End Property

        Public Property Supervisor() As String
            Get
                Return _supervisor
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Supervisor", True)
                If value Is Nothing Then value = String.Empty
                If Not _supervisor.Equals(value) Then
                    _supervisor = value
                    PropertyHasChanged("Supervisor")
                End If
            End Set
        End Property

        Public Property Inspector() As String
            Get
                Return _inspector
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Inspector", True)
                If value Is Nothing Then value = String.Empty
                If Not _inspector.Equals(value) Then
                    _inspector = value
                    PropertyHasChanged("Inspector")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Analysis code slot 0. When CATMAPInfoList lists the name, AnalysisCodeValidator checks
        ''' it at rule priority 2, and the check is skipped while PmNum is empty. NcWo1 to NcWo9
        ''' follow the same rule.
        ''' </summary>
        Public Property NcWo0() As String
            Get
                Return _ncWo0
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo0", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo0.Equals(value) Then
                    _ncWo0 = value
                    PropertyHasChanged("NcWo0")
                End If
            End Set
        End Property

        Public Property NcWo1() As String
            Get
                Return _ncWo1
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo1", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo1.Equals(value) Then
                    _ncWo1 = value
                    PropertyHasChanged("NcWo1")
                End If
            End Set
        End Property

        Public Property NcWo2() As String
            Get
                Return _ncWo2
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo2", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo2.Equals(value) Then
                    _ncWo2 = value
                    PropertyHasChanged("NcWo2")
                End If
            End Set
        End Property

        Public Property NcWo3() As String
            Get
                Return _ncWo3
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo3", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo3.Equals(value) Then
                    _ncWo3 = value
                    PropertyHasChanged("NcWo3")
                End If
            End Set
        End Property

        Public Property NcWo4() As String
            Get
                Return _ncWo4
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo4", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo4.Equals(value) Then
                    _ncWo4 = value
                    PropertyHasChanged("NcWo4")
                End If
            End Set
        End Property

        Public Property NcWo5() As String
            Get
                Return _ncWo5
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo5", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo5.Equals(value) Then
                    _ncWo5 = value
                    PropertyHasChanged("NcWo5")
                End If
            End Set
        End Property

        Public Property NcWo6() As String
            Get
                Return _ncWo6
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo6", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo6.Equals(value) Then
                    _ncWo6 = value
                    PropertyHasChanged("NcWo6")
                End If
            End Set
        End Property

        Public Property NcWo7() As String
            Get
                Return _ncWo7
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo7", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo7.Equals(value) Then
                    _ncWo7 = value
                    PropertyHasChanged("NcWo7")
                End If
            End Set
        End Property

        Public Property NcWo8() As String
            Get
                Return _ncWo8
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo8", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo8.Equals(value) Then
                    _ncWo8 = value
                    PropertyHasChanged("NcWo8")
                End If
            End Set
        End Property

        Public Property NcWo9() As String
            Get
                Return _ncWo9
            End Get

            Set(ByVal value As String)
                CanWriteProperty("NcWo9", True)
                If value Is Nothing Then value = String.Empty
                If Not _ncWo9.Equals(value) Then
                    _ncWo9 = value
                    PropertyHasChanged("NcWo9")
                End If
            End Set
        End Property


        ''' <summary>
        ''' Integer-coded date column. The extended and next due dates below are stored the same
        ''' way.
        ''' </summary>
        Public Property PmDuedate() As String
            Get
                Return _pmDuedate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("PmDuedate", True)
                If value Is Nothing Then value = String.Empty
                If Not _pmDuedate.Equals(value) Then
                    _pmDuedate.Text = value
                    PropertyHasChanged("PmDuedate")
                End If
            End Set
        End Property

        Public Property PmExtDuedate() As String
            Get
                Return _pmExtDuedate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("PmExtDuedate", True)
                If value Is Nothing Then value = String.Empty
                If Not _pmExtDuedate.Equals(value) Then
                    _pmExtDuedate.Text = value
                    PropertyHasChanged("PmExtDuedate")
                End If
            End Set
        End Property

        Public Property PmNextDuedate() As String
            Get
                Return _pmNextDuedate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("PmNextDuedate", True)
                If value Is Nothing Then value = String.Empty
                If Not _pmNextDuedate.Equals(value) Then
                    _pmNextDuedate.Text = value
                    PropertyHasChanged("PmNextDuedate")
                End If
            End Set
        End Property
#Region "To be removed - valueto be recorded on PmSchedule| record in PCMDet"

        Public Property MeasurementValue() As String
            Get
                Return _measurementValue.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("MeasurementValue", True)
                If value Is Nothing Then value = String.Empty
                If Not _measurementValue.Equals(value) Then
                    _measurementValue.Text = value
                    PropertyHasChanged("MeasurementValue")
                End If
            End Set
        End Property

        Public Property MeasureDate() As String
            Get
                Return _measureDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("MeasureDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _measureDate.Equals(value) Then
                    _measureDate.Text = value
                    PropertyHasChanged("MeasureDate")
                End If
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Free-text observation with no lookup rule here beyond schema-derived ones.
        ''' </summary>
        Public Property Observation() As String
            Get
                Return _observation
            End Get

            Set(ByVal value As String)
                CanWriteProperty("Observation", True)
                If value Is Nothing Then value = String.Empty
                If Not _observation.Equals(value) Then
                    _observation = value
                    PropertyHasChanged("Observation")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ApplyingJobPlan copies a job-plan task's point name into the task objects' PointNum, not
        ''' into this header value.
        ''' </summary>
        Public Property PointNum() As String
            Get
                Return _pointNum
            End Get

            Set(ByVal value As String)
                CanWriteProperty("PointNum", True)
                If value Is Nothing Then value = String.Empty
                If Not _pointNum.Equals(value) Then
                    _pointNum = value
                    PropertyHasChanged("PointNum")
                End If
            End Set
        End Property


        ''' <summary>
        ''' Stored trimmed. No rule in this class links it to a purchase order.
        ''' </summary>
        Public Property GeneratedForPo() As String
            Get
                Return _generatedForPo
            End Get

            Set(ByVal value As String)
                CanWriteProperty("GeneratedForPo", True)
                If value Is Nothing Then value = String.Empty
                If Not _generatedForPo.Equals(value) Then
                    _generatedForPo = value
                    PropertyHasChanged("GeneratedForPo")
                End If
            End Set
        End Property

        '--- Extend Property
        Public Property WoExtDesc1() As String
            Get
                Return _woExtDesc1
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDesc1.Equals(value) Then
                    _woExtDesc1 = value
                    PropertyHasChanged("WoExtDesc1")
                End If
            End Set
        End Property

        Public Property WoExtDesc2() As String
            Get
                Return _woExtDesc2
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDesc2.Equals(value) Then
                    _woExtDesc2 = value
                    PropertyHasChanged("WoExtDesc2")
                End If
            End Set
        End Property

        Public Property WoExtDesc3() As String
            Get
                Return _woExtDesc3
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDesc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDesc3.Equals(value) Then
                    _woExtDesc3 = value
                    PropertyHasChanged("WoExtDesc3")
                End If
            End Set
        End Property

        Public Property WoExtDesc4() As String
            Get
                Return _woExtDesc4
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDesc4.Equals(value) Then
                    _woExtDesc4 = value
                    PropertyHasChanged("WoExtDesc4")
                End If
            End Set
        End Property

        Public Property WoExtDesc5() As String
            Get
                Return _woExtDesc5
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDesc5", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDesc5.Equals(value) Then
                    _woExtDesc5 = value
                    PropertyHasChanged("WoExtDesc5")
                End If
            End Set
        End Property

        Public Property WoExtDate1() As String
            Get
                Return _woExtDate1.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDate1.Equals(value) Then
                    _woExtDate1.Text = value
                    PropertyHasChanged("WoExtDate1")
                End If
            End Set
        End Property

        Public Property WoExtDate2() As String
            Get
                Return _woExtDate2.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDate2.Equals(value) Then
                    _woExtDate2.Text = value
                    PropertyHasChanged("WoExtDate2")
                End If
            End Set
        End Property

        Public Property WoExtDate3() As String
            Get
                Return _woExtDate3.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDate3.Equals(value) Then
                    _woExtDate3.Text = value
                    PropertyHasChanged("WoExtDate3")
                End If
            End Set
        End Property

        Public Property WoExtDate4() As String
            Get
                Return _woExtDate4.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDate4.Equals(value) Then
                    _woExtDate4.Text = value
                    PropertyHasChanged("WoExtDate4")
                End If
            End Set
        End Property

        Public Property WoExtDate5() As String
            Get
                Return _woExtDate5.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoExtDate5", True)
                If value Is Nothing Then value = String.Empty
                If Not _woExtDate5.Equals(value) Then
                    _woExtDate5.Text = value
                    PropertyHasChanged("WoExtDate5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Decimal extension value written straight to the procedure. The other four extension
        ''' values behave the same.
        ''' </summary>
        Public Property WoExtVal1() As Decimal
            Get
                Return _woExtVal1
            End Get

            Set(ByVal value As Decimal)
                CanWriteProperty("WoExtVal1", True)
                If Not _woExtVal1.Equals(value) Then
                    _woExtVal1 = value
                    PropertyHasChanged("WoExtVal1")
                End If
            End Set
        End Property

        Public Property WoExtVal2() As Decimal
            Get
                Return _woExtVal2
            End Get

            Set(ByVal value As Decimal)
                CanWriteProperty("WoExtVal2", True)
                If Not _woExtVal2.Equals(value) Then
                    _woExtVal2 = value
                    PropertyHasChanged("WoExtVal2")
                End If
            End Set
        End Property

        Public Property WoExtVal3() As Decimal
            Get
                Return _woExtVal3
            End Get

            Set(ByVal value As Decimal)
                CanWriteProperty("WoExtVal3", True)
                If Not _woExtVal3.Equals(value) Then
                    _woExtVal3 = value
                    PropertyHasChanged("WoExtVal3")
                End If
            End Set
        End Property

        Public Property WoExtVal4() As Decimal
            Get
                Return _woExtVal4
            End Get

            Set(ByVal value As Decimal)
                CanWriteProperty("WoExtVal4", True)
                If Not _woExtVal4.Equals(value) Then
                    _woExtVal4 = value
                    PropertyHasChanged("WoExtVal4")
                End If
            End Set
        End Property

        Public Property WoExtVal5() As Decimal
            Get
                Return _woExtVal5
            End Get

            Set(ByVal value As Decimal)
                CanWriteProperty("WoExtVal5", True)
                If Not _woExtVal5.Equals(value) Then
                    _woExtVal5 = value
                    PropertyHasChanged("WoExtVal5")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Notes are trimmed at both ends on save and TrimEnd'd on load, so leading spaces are lost
        ''' after a save.
        ''' </summary>
        Public Property WoNotes() As String
            Get
                Return _woNotes
            End Get

            Set(ByVal value As String)
                CanWriteProperty("WoNotes", True)
                If value Is Nothing Then value = String.Empty
                If Not _woNotes.Equals(value) Then
                    _woNotes = value
                    PropertyHasChanged("WoNotes")
                End If
            End Set
        End Property
        '#####################################################################################
        Public Property ReportedBy() As String
            Get
                Return _reportedBy
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ReportedBy", True)
                If value Is Nothing Then value = String.Empty
                If Not _reportedBy.Equals(value) Then
                    _reportedBy = value
                    PropertyHasChanged("ReportedBy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' REPORTED_DATE and REPORTED_TIME are integer columns, read with GetInt32 and written as
        ''' DBValue.
        ''' </summary>
        Public Property ReportedDate() As String
            Get
                Return _reportedDate.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ReportedDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _reportedDate.Equals(value) Then
                    _reportedDate.Text = value
                    PropertyHasChanged("ReportedDate")
                End If
            End Set
        End Property
        Public Property ReportedTime() As String
            Get
                Return _reportedTime.Text
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ReportedTime", True)
                If value Is Nothing Then value = String.Empty
                If Not _reportedTime.Equals(value) Then
                    _reportedTime.Text = value
                    PropertyHasChanged("ReportedTime")
                End If
            End Set
        End Property


        ''' <summary>
        ''' CSLA uses this value as the object's identity. It returns the field untrimmed, while
        ''' CompareTo trims before comparing.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _woNum
        End Function

#End Region

#Region " ICompare Function "

        ''' <summary>
        ''' Trims both this number and the argument's ToString text, then compares them with VB
        ''' string operators, whose ordering follows the project's Option Compare setting. For
        ''' example, "WO100 " against " WO200" returns -1, and "WO200" against "WO200 " returns 0. A
        ''' Nothing argument fails at ToString.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal IDObject As Object) As Int32 Implements System.IComparable.CompareTo
            Dim ObjectReference As String = IDObject.ToString()
            Dim KeyWithoutSpace As String = ObjectReference.Trim
            Dim KeyCase As Integer
            If _woNum.Trim() < KeyWithoutSpace Then
                KeyCase = -1

            ElseIf _woNum.Trim() > KeyWithoutSpace Then
                KeyCase = 1

            Else
                KeyCase = 0
            End If

            Return KeyCase
        End Function 'CompareTo

#End Region
        ' Add PROPERTY to hold each collection
#Region " Criteria "

        ''' <summary>
        ''' Serializable so it can cross the data portal. It carries the WO number exactly as each
        ''' factory passes it; NewBO and GetBO trim it first.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _woNum As String = String.Empty
            Public _taskNum As String = String.Empty
            Public Sub New(ByVal pWoNum As String)
                _woNum = pWoNum
            End Sub

        End Class

#End Region

#Region " Child Properties "

#Region " Tasks"
        ''' <summary>
        ''' Returns the live list, so callers edit tasks in place and IsDirty and IsValid see those
        ''' edits.
        ''' </summary>
        Public ReadOnly Property Tasks() As TSKList
            Get
                Return _tasks
            End Get
        End Property
#End Region

#Region " WPLs "
        ''' <summary>
        ''' Return Work Plan Labor Collection
        ''' </summary>
        ''' <value></value>
        ''' <returns>WPLList</returns>
        Public ReadOnly Property WPLs() As WPLList
            Get
                ' Live planned labour list. Its hours feed EstLabHrs on every Save.
                Return _wpls
            End Get

        End Property

#End Region

#Region " WPMs "

        Public ReadOnly Property WPMs() As WPMList
            Get
                ' Live planned material list. BrokenRulesMsg itemises its invalid lines.
                Return _wpms
            End Get
        End Property

#End Region

#Region " WPTs "


        Public ReadOnly Property WPTs() As WPTList
            Get
                ' Live planned tool list, loaded from the WPT table by DataPortal_Fetch.
                Return _wpts
            End Get
        End Property

#End Region

#Region " WATs "
        Public ReadOnly Property WATs() As WATList
            Get
                ' Live actual tool list, loaded from the WAT table by DataPortal_Fetch.
                Return _wats
            End Get
        End Property

#End Region

#Region " WALs "

        Public ReadOnly Property WALs() As WALList
            Get
                ' Live actual labour list, loaded from the WAL table by DataPortal_Fetch.
                Return _wals
            End Get
        End Property

#End Region

#Region " WAMs "

        Public ReadOnly Property WAMs() As IAList
            Get
                ' Movement list filled by LoadActualMovements. Save replaces the field with the
                ' list returned from its own Save.
                Return _wams
            End Get
        End Property

#End Region

#End Region

#Region " IsValid property "
        ''' <summary>
        ''' Combine broken rules from WO and all broken rules of WOs of tasks
        ''' This will be called by Save Method
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' Checks the header first, then each child list, and returns at the first invalid
                ' one. CSLA's IsSavable reads this override, so one invalid child line blocks
                ' saving the whole order.
                If Not MyBase.IsValid Then Return False
                If Not _tasks.IsValid Then Return False
                If Not _wpls.IsValid Then Return False
                If Not _wpms.IsValid Then Return False
                If Not _wpts.IsValid Then Return False
                If Not _wals.IsValid Then Return False
                If Not _wats.IsValid Then Return False
                If Not _wams.IsValid Then Return False

                Return True
            End Get
        End Property

        ''' <summary>
        '''  Return Header is Dirty And its child are Dirty
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Overrides ReadOnly Property IsDirty() As Boolean
            Get
                ' True when the header or any of the seven child lists is dirty. Editing only a
                ' child line is enough for Save to proceed.
                If MyBase.IsDirty OrElse _tasks.IsDirty OrElse _wpls.IsDirty OrElse _
                   _wpms.IsDirty OrElse _wpts.IsDirty OrElse _wals.IsDirty OrElse _
                   _wats.IsDirty OrElse _wams.IsDirty Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private Shared Function AnalysisCodeValidator(ByVal Target As Object, _
                                                     ByVal e As RuleArgs) As Boolean
            ' Rule for the analysis code slots. With an empty PmNum it returns True. Otherwise it
            ' defers to LKUInfoList.ContainsLiveCode with the same target and rule arguments.
            Dim TargetWO As WO = CType(Target, WO)
            ' check analysis code only if PM number is entered
            If Not String.IsNullOrEmpty(TargetWO.PmNum) Then
                Return LKUInfoList.ContainsLiveCode(Target, e)
            Else
                Return True
            End If
        End Function

        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' Builds the rules from the class schema rather than from code written per property. Each
        ''' schema field can get a required rule, a pattern rule and a lookup rule, at priorities 0,
        ''' 1 and 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' Iterates the field list of ClassSchema(Of WO). A field added to the schema gets its
            ' rules without changes here.
            For Each f As ClassField In ClassSchema(Of WO)._fieldList
                If f.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(f.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
                End If
                ' A lookup rule is added only for fields CATMAPInfoList knows. Fields NcWo0 to
                ' NcWo9 get the PM-dependent validator; every other known field gets
                ' ContainsLiveCode directly.
                If CATMAPInfoList.ContainsCode(f.FieldName) Then
                    ' ^NcWo[0-9]$ matches exactly one digit after NcWo. For example, NcWo7
                    ' matches, while NcWo10 or NcWoA would fall to the plain lookup rule.
                    If f.FieldName.MatchesRegExp("^NcWo[0-9]$", True) Then
                        ValidationRules.AddRule(AddressOf AnalysisCodeValidator, f.FieldName, 2)
                    Else
                        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)
                    End If
                End If
            Next
            ' The base call comes last, so any rules it adds are registered after the schema
            ' rules.
            MyBase.AddBusinessRules()

        End Sub

        Function BrokenRulesMsg() As String

            ' A valid order yields an empty string. The body below therefore runs only for invalid
            ' orders.
            If IsValid Then Return String.Empty

            Dim sb As New System.Text.StringBuilder

            If Not IsValid Then
                ' The header's broken rules come first, then one block per invalid child line.
                sb.Append(Me.BrokenRulesCollection.ToString)
                sb.AppendLine()

                ' Only actual labour, actual tool and the three plan lists are itemised here.
                ' Invalid tasks or movements still make IsValid false but add no lines, so the
                ' message can then hold only the header part.
                For Each b As WAL In WALs
                    If Not b.IsValid Then
                        ' Each invalid line adds two lines. For LineNo 3, the first is the ResStr
                        ' text with {0} replaced by 3, and the second is "---- " followed by that
                        ' line's broken rules.
                        sb.AppendFormat(ResStr("Actual Labor Record {0} contains invalid data :"), b.LineNo)
                        sb.AppendLine()
                        sb.AppendFormat("---- {0}", b.BrokenRulesCollection.ToString)
                        sb.AppendLine()
                    End If
                Next

                For Each b As WAT In WATs
                    If Not b.IsValid Then
                        sb.AppendFormat(ResStr("Actual Labor Tool {0} contains invalid data :"), b.LineNo)
                        sb.AppendLine()
                        sb.AppendFormat("---- {0}", b.BrokenRulesCollection.ToString)
                        sb.AppendLine()
                    End If
                Next

                For Each b As WPL In WPLs
                    If Not b.IsValid Then
                        sb.AppendFormat(ResStr("Plan Labor Record {0} contains invalid data :"), b.LineNo)
                        sb.AppendLine()
                        sb.AppendFormat("---- {0}", b.BrokenRulesCollection.ToString)
                        sb.AppendLine()
                    End If
                Next

                For Each b As WPM In WPMs
                    If Not b.IsValid Then
                        sb.AppendFormat(ResStr("Plan Material Record {0} contains invalid data :"), b.LineNo)

                        sb.AppendLine()
                        sb.AppendFormat("---- {0}", b.BrokenRulesCollection.ToString)
                        sb.AppendLine()
                    End If
                Next

                For Each b As WPT In WPTs
                    If Not b.IsValid Then
                        sb.AppendFormat(ResStr("Plan Tool Record {0} contains invalid data :"), b.LineNo)
                        sb.AppendLine()
                        sb.AppendFormat("---- {0}", b.BrokenRulesCollection.ToString)
                        sb.AppendLine()
                    End If
                Next
            End If

            Return sb.ToString

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Return a new blank WO
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function BlankWO() As WO
            ' Constructs directly, without the data portal, so DataPortal_Create does not run: no
            ' number is set and no rules are checked.
            Return New WO
        End Function
        ''' <summary>
        ''' Instantiate a new WO
        ''' </summary>
        ''' <param name="pWoNum"></param>
        ''' <returns></returns>
        Public Shared Function NewWO(ByVal pWoNum As String) As WO
            ' An existing number raises a SecurityException carrying the NOACCESS text for WO, not
            ' a validation error. The check reads the table named from CurrentBECode.
            If WO.KeyDuplicated(pWoNum) Then Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("WO")))
            ' DataPortal_Create is marked RunLocal, so creation runs in the calling process and
            ' stores the number as passed.
            Return DataPortal.Create(Of WO)(New Criteria(pWoNum))
        End Function
        Public Shared Function NewBO(ByVal ID As String) As WO
            ' Trims surrounding spaces before the existence check, so " WO1 " is created as "WO1".
            ' A Nothing ID fails at Trim.
            Dim PK As String = ID.Trim
            Return NewWO(PK)
        End Function

        ''' <summary>
        ''' Get the WO Base on pWoNum
        ''' </summary>
        ''' <param name="pWoNum"></param>
        ''' <returns></returns>
        Public Shared Function GetWO(ByVal pWoNum As String) As WO
            ' Use factory method on DataPortal to create the object
            Dim wko As WO = DataPortal.Fetch(Of WO)(New Criteria(pWoNum))
            ' Movements load after the data portal fetch returns, through IAList, rather than
            ' inside DataPortal_Fetch.
            wko.LoadActualMovements()
            Return wko
        End Function
        Public Sub LoadActualMovements()
            ' Replaces the movement list with the movements whose work order matches the current
            ' number.
            _wams = IAList.GetIAListByWorkOrd(_woNum)
        End Sub
        Public Shared Function GetBO(ByVal ID As String) As WO
            ' Trims the number before fetching, so padded input finds the same order.
            Dim PK As String = ID.Trim
            Return GetWO(PK)
        End Function

        ''' <summary>
        ''' Delete all velvatix_EAM_WO record base on WoNum
        ''' </summary>
        ''' <param name="pWoNum"></param>
        Public Shared Sub DeleteWO(ByVal pWoNum As String)
            ' Use factory method on DataPortal to create the Object
            DataPortal.Delete(New Criteria(pWoNum))
            ' After DataPortal.Delete has removed the order rows, movements are looked up by order
            ' number and each is deleted through DeleteWorkOrderMovement.
            Dim ialist As IAList = IAList.GetIAListByWorkOrd(pWoNum)
            For Each Mvmt As IA In ialist
                Mvmt.DeleteWorkOrderMovement()
            Next
        End Sub

#End Region

#Region " Update Method "

        ''' <summary>
        ''' Save method override
        ''' </summary>
        ''' <returns></returns>
        Overrides Function Save() As WO
            Dim lNewWo As Boolean
            ' Checks run in a fixed order before anything is written. A clean object raises
            ' NOTDIRTY; an unsavable one raises a ValidationException whose text is
            ' BrokenRulesMsg.
            If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New Validation.ValidationException(BrokenRulesMsg)
            ' Commits any open edit levels first, because CSLA refuses to save a root object that
            ' is still being edited.
            ApplyEdit()
            'Refresh the catched collection
            WOInfoList.InvalidateCache()
            Try
                ' Movements are saved before the header, and only when changed. A failure is
                ' logged and rethrown, so the header and children are not saved without them.
                If WAMs.IsDirty Then
                    ' The list is replaced by the object Save returns, since a CSLA save hands
                    ' back a new instance.
                    _wams = WAMs.Save
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
                Throw
            End Try
            ' Summing up Cost Before Save
            SumUpCostToWOHeader()
            ' IsNew is read before MyBase.Save because the returned object is marked old. Only
            ' orders being inserted should trigger the PM meter reset.
            lNewWo = IsNew
            ' Runs DataPortal_Insert for a new order or DataPortal_Update for an existing one;
            ' both execute the same insert-or-update procedure.
            Dim cwo As WO = MyBase.Save()
            ' Uses the saved copy's PM number and WO number, and this object's scheduled start.
            If lNewWo AndAlso Not String.IsNullOrEmpty(cwo._pmNum) Then
                Dim pminfo As PMInfo = PMInfoList.GetPMInfo(_pmNum)
                ' Passes the scheduled start as DBValue, the date-only form, although SCHED_START
                ' is written as DBValueTime.
                pminfo.ResetMetersOnNewWO(cwo._woNum, _schedStart.DBValue)
            End If
            Return cwo
        End Function

        ''' <summary>
        ''' Overwrites four header totals from child lines and leaves the estimated and actual costs
        ''' alone. For example, tasks with outside labour costs 100 and 50 make _outLabCost 150.
        ''' </summary>
        Private Sub SumUpCostToWOHeader()
            _estLabHrs.Float = WPLs.Sum(Function(f) f._hours)
            _outLabCost.Float = Tasks.Sum(Function(f) f._outLabCost.Float)
            _outMatCost.Float = Tasks.Sum(Function(f) f._outMatCost.Float)
            _outToolCost.Float = Tasks.Sum(Function(f) f._outToolCost.Float)
        End Sub

        ''' <summary>
        ''' Will add generatedId as the WO Number of cloned WO
        ''' And set all object as a new ("insert" rathe than "Update")
        ''' </summary>
        ''' <param name="ID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function CloneWO(ByVal ID As String) As WO
            ' CSLA's Clone makes a deep copy of the order and its child lists. The changes below
            ' affect only the copy.
            Dim lwo As WO = MyBase.Clone()
            Dim pk As String = ID.Trim
            lwo._woNum = pk
            ' The copy always starts in PLANNING, whatever the source status.
            lwo._status = "PLANNING"

            ' MarkNew on the header and SetAsNew on each child make the next save insert every row
            ' rather than update the source's rows.
            lwo.MarkNew()
            For Each t As TSK In lwo.Tasks
                t.SetAsNew()
            Next
            For Each wpl As WPL In lwo.WPLs
                wpl.SetAsNew()
            Next
            For Each wpm As WPM In lwo.WPMs
                wpm.SetAsNew()
            Next
            For Each wpt As WPT In lwo.WPTs
                wpt.SetAsNew()
            Next
            For Each wal As WAL In lwo.WALs
                wal.SetAsNew()
            Next
            For Each wat As WAT In lwo.WATs
                wat.SetAsNew()
            Next
            ' Only movements are re-pointed here, by setting WorkOrd to the new number. The other
            ' child lines receive the parent through Update(cm.Connection, Me) when saved.
            For Each ia As IA In lwo.WAMs
                ia.WorkOrd = pk
                ia.SetAsNew()
            Next
            ' Checks the copy's rules again under its new number, then commits edits so the copy
            ' can be saved directly.
            lwo.ValidationRules.CheckRules()
            lwo.ApplyEdit()
            Return lwo
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the client. Only the key is set, and rules are checked so a
        ''' blank order shows its missing required fields.
        ''' </summary>
        <Csla.RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            'Make sure PK is retained
            _woNum = criteria._woNum

            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Reads the header and all child rows through one connection and one reused command,
        ''' changing only CommandText between queries.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                'Main Dataset
                Using sqlComm As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                    ' A Nothing number becomes an empty string, so the queries match rows with an
                    ' empty WO_NUM rather than failing.
                    sqlComm.Parameters.AddWithValue("@WO_NUM", If(criteria._woNum, String.Empty))
                    ' The header is the row with an empty TASK_NUM; task rows share the table and
                    ' have a non-empty TASK_NUM.
                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WO" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM AND TASK_NUM=''"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        ' If no header row exists, MarkOld is skipped and the object stays new, so
                        ' a later Save would insert it.
                        If sdr.Read Then
                            FetchObject(sdr)
                            MarkOld()
                        End If
                    End Using
                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WO" & _DTB & _
                   " WHERE WO_NUM=@WO_NUM AND NOT TASK_NUM=''"

                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        ' Task rows are handed to TSKList with Me as parent. The four lists below
                        ' are built the same way from their own tables.
                        _tasks = TSKList.GetTSKList(sdr, Me)
                    End Using

                    ' Plan and actual tables are matched by WO_NUM only. Each list builder
                    ' receives the reader and this object as parent.
                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WPL" & _DTB & _
                       " WHERE WO_NUM=@WO_NUM"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        _wpls = WPLList.GetWPLs(sdr, Me)
                    End Using

                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WPM" & _DTB & _
                      " WHERE WO_NUM=@WO_NUM"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        _wpms = WPMList.GetWPMs(sdr, Me)
                    End Using

                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WPT" & _DTB & _
                      " WHERE WO_NUM=@WO_NUM"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        _wpts = WPTList.GetWPTs(sdr, Me)
                    End Using
                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WAL" & _DTB & _
                     " WHERE WO_NUM=@WO_NUM"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        _wals = WALList.GetWALs(sdr, Me)
                    End Using
                    sqlComm.CommandText = "SELECT * FROM velvatix_EAM_WAT" & _DTB & _
                   " WHERE WO_NUM=@WO_NUM"
                    Using sdr As New SafeDataReader(sqlComm.ExecuteReader)
                        _wats = WATList.GetWATs(sdr, Me)
                    End Using
                End Using
            End Using
        End Sub

        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' Strings are TrimEnd'd on load, while AddInsertParameters trims both ends. A value
            ' saved with leading spaces therefore comes back without them.
            _woNum = dr.GetString("WO_NUM").TrimEnd
            _taskNum = dr.GetString("TASK_NUM").TrimEnd
            _woSequence.Text = dr.GetInt32("WO_SEQUENCE")
            _hasFolowup = dr.GetString("HAS_FOLOWUP").TrimEnd
            _followupFromWo = dr.GetString("FOLLOWUP_FROM_WO").TrimEnd
            _parentWo = dr.GetString("PARENT_WO").TrimEnd
            _status = dr.GetString("STATUS").TrimEnd
            _statusDate.Text = dr.GetInt32("STATUS_DATE")
            _statusTime.Text = dr.GetInt32("STATUS_TIME")
            _workType = dr.GetString("WORK_TYPE").TrimEnd
            _leadCraft = dr.GetString("LEAD_CRAFT").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _equNo = dr.GetString("EQU_NO").TrimEnd
            _location = dr.GetString("LOCATION").TrimEnd
            _jobPlanNo = dr.GetString("JOB_PLAN_NO").TrimEnd
            _failDate.Text = dr.GetInt32("FAIL_DATE")
            ' DateTime columns are read into Date; the integer-coded date columns are assigned to
            ' Text from GetInt32. Any new date column must follow the right pair here and in
            ' AddInsertParameters.
            _updated.Date = dr.GetDateTime("UPDATED")
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
            _estDuration.Text = dr.GetDecimal("EST_DURATION")
            _estLabHrs.Text = dr.GetDecimal("EST_LAB_HRS")
            _estMatCost.Text = dr.GetDecimal("EST_MAT_COST")
            _estLabCost.Text = dr.GetDecimal("EST_LAB_COST")
            _estToolCost.Text = dr.GetDecimal("EST_TOOL_COST")
            _pmNum = dr.GetString("PM_NUM").TrimEnd
            _actLabHrs.Text = dr.GetDecimal("ACT_LAB_HRS")
            _actMatCost.Text = dr.GetDecimal("ACT_MAT_COST")
            _actToolCost.Text = dr.GetDecimal("ACT_TOOL_COST")
            _hasChildren = dr.GetString("HAS_CHILDREN").TrimEnd
            _outLabCost.Text = dr.GetDecimal("OUT_LAB_COST")
            _outMatCost.Text = dr.GetDecimal("OUT_MAT_COST")
            _outToolCost.Text = dr.GetDecimal("OUT_TOOL_COST")
            _historyFlag = dr.GetString("HISTORY_FLAG").TrimEnd
            _ctrNo = dr.GetString("CTR_NO").TrimEnd
            _woPriority = dr.GetInt32("WO_PRIORITY")
            _targComplDate.Text = dr.GetInt32("TARG_COMPL_DATE")
            _targStartDate.Text = dr.GetInt32("TARG_START_DATE")
            _actStart.Date = dr.GetDateTime("ACT_START")
            _actFinish.Date = dr.GetDateTime("ACT_FINISH")
            _schedStart.Date = dr.GetDateTime("SCHED_START")
            _schedFinish.Date = dr.GetDateTime("SCHED_FINISH")
            _crewId = dr.GetString("CREW_ID").TrimEnd
            _supervisor = dr.GetString("SUPERVISOR").TrimEnd
            _inspector = dr.GetString("INSPECTOR").TrimEnd
            _ncWo0 = dr.GetString("NC_WO0").TrimEnd
            _ncWo1 = dr.GetString("NC_WO1").TrimEnd
            _ncWo2 = dr.GetString("NC_WO2").TrimEnd
            _ncWo3 = dr.GetString("NC_WO3").TrimEnd
            _ncWo4 = dr.GetString("NC_WO4").TrimEnd
            _ncWo5 = dr.GetString("NC_WO5").TrimEnd
            _ncWo6 = dr.GetString("NC_WO6").TrimEnd
            _ncWo7 = dr.GetString("NC_WO7").TrimEnd
            _ncWo8 = dr.GetString("NC_WO8").TrimEnd
            _ncWo9 = dr.GetString("NC_WO9").TrimEnd
            _pmDuedate.Text = dr.GetInt32("PM_DUEDATE")
            _pmExtDuedate.Text = dr.GetInt32("PM_EXT_DUEDATE")
            _pmNextDuedate.Text = dr.GetInt32("PM_NEXT_DUEDATE")
            _measurementValue.Text = dr.GetDecimal("MEASUREMENT_VALUE")
            _measureDate.Text = dr.GetInt32("MEASURE_DATE")
            _observation = dr.GetString("OBSERVATION").TrimEnd
            _pointNum = dr.GetString("POINT_NUM").TrimEnd
            _generatedForPo = dr.GetString("GENERATED_FOR_PO").TrimEnd
            _woExtDesc1 = dr.GetString("WO_EXT_DESC1").TrimEnd
            _woExtDesc2 = dr.GetString("WO_EXT_DESC2").TrimEnd
            _woExtDesc3 = dr.GetString("WO_EXT_DESC3").TrimEnd
            _woExtDesc4 = dr.GetString("WO_EXT_DESC4").TrimEnd
            _woExtDesc5 = dr.GetString("WO_EXT_DESC5").TrimEnd
            _woExtDate1.Text = dr.GetInt32("WO_EXT_DATE1")
            _woExtDate2.Text = dr.GetInt32("WO_EXT_DATE2")
            _woExtDate3.Text = dr.GetInt32("WO_EXT_DATE3")
            _woExtDate4.Text = dr.GetInt32("WO_EXT_DATE4")
            _woExtDate5.Text = dr.GetInt32("WO_EXT_DATE5")
            _woExtVal1 = dr.GetDecimal("WO_EXT_VAL1")
            _woExtVal2 = dr.GetDecimal("WO_EXT_VAL2")
            _woExtVal3 = dr.GetDecimal("WO_EXT_VAL3")
            _woExtVal4 = dr.GetDecimal("WO_EXT_VAL4")
            _woExtVal5 = dr.GetDecimal("WO_EXT_VAL5")
            _woNotes = dr.GetString("WO_NOTES").TrimEnd
            _convCode = dr.GetString("CONV_CODE").TrimEnd
            _convRate.Text = dr.GetDecimal("CONV_RATE")
            _vendor = dr.GetString("VENDOR").TrimEnd
            _reportedBy = dr.GetString("REPORTED_BY").TrimEnd
            _reportedDate.Text = dr.GetInt32("REPORTED_DATE")
            _reportedTime.Text = dr.GetInt32("REPORTED_TIME")

        End Sub

        ''' <summary>
        ''' Writes the header, then updates the six child lists on the same connection with Me as
        ''' parent, all inside the shared lock. Movements are not written here; Save handles them.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            SyncLock _lockObj
                Using cm As ConnectionManager = ConnectionManager.GetManager()
                    Using sqlComm As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                        sqlComm.CommandType = CommandType.StoredProcedure
                        ' The stored procedure name is velvatix_EAM_WO1 followed by _DTB and
                        ' _InsertUpdate. Trim removes the whitespace the XML literal carries.
                        sqlComm.CommandText = <script>velvatix_EAM_WO1<%= _DTB %>_InsertUpdate</script>.Value.Trim
                        AddInsertParameters(sqlComm)
                        sqlComm.ExecuteNonQuery()
                    End Using
                    ' Children are written after the header, so their rows exist only once the
                    ' header procedure has run.
                    _tasks.Update(cm.Connection, Me)
                    _wpls.Update(cm.Connection, Me)
                    _wpms.Update(cm.Connection, Me)
                    _wpts.Update(cm.Connection, Me)
                    _wals.Update(cm.Connection, Me)
                    _wats.Update(cm.Connection, Me)
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' Parameter names mirror the columns FetchObject reads. Strings are trimmed, integer-coded
        ''' dates use DBValue, and DateTime dates use DBValueTime.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
            cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
            cm.Parameters.AddWithValue("@WO_SEQUENCE", _woSequence.DBValue)
            cm.Parameters.AddWithValue("@HAS_FOLOWUP", _hasFolowup.Trim)
            cm.Parameters.AddWithValue("@FOLLOWUP_FROM_WO", _followupFromWo.Trim)
            cm.Parameters.AddWithValue("@PARENT_WO", _parentWo.Trim)
            cm.Parameters.AddWithValue("@STATUS", _status.Trim)
            cm.Parameters.AddWithValue("@STATUS_DATE", _statusDate.DBValue)
            cm.Parameters.AddWithValue("@STATUS_TIME", _statusTime.DBValue)
            cm.Parameters.AddWithValue("@WORK_TYPE", _workType.Trim)
            cm.Parameters.AddWithValue("@LEAD_CRAFT", _leadCraft.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
            cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
            cm.Parameters.AddWithValue("@JOB_PLAN_NO", _jobPlanNo.Trim)
            cm.Parameters.AddWithValue("@FAIL_DATE", _failDate.DBValue)
            ' Stamped at write time in place of _updated and _updatedBy, so every save records the
            ' current time and user.
            cm.Parameters.AddWithValue("@UPDATED", Now)
            cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@EST_DURATION", _estDuration.DBValue)
            cm.Parameters.AddWithValue("@EST_LAB_HRS", _estLabHrs.DBValue)
            cm.Parameters.AddWithValue("@EST_MAT_COST", _estMatCost.DBValue)
            cm.Parameters.AddWithValue("@EST_LAB_COST", _estLabCost.DBValue)
            cm.Parameters.AddWithValue("@EST_TOOL_COST", _estToolCost.DBValue)
            cm.Parameters.AddWithValue("@PM_NUM", _pmNum.Trim)
            cm.Parameters.AddWithValue("@ACT_LAB_HRS", _actLabHrs.DBValue)
            cm.Parameters.AddWithValue("@ACT_MAT_COST", _actMatCost.DBValue)
            cm.Parameters.AddWithValue("@ACT_TOOL_COST", _actToolCost.DBValue)
            cm.Parameters.AddWithValue("@HAS_CHILDREN", _hasChildren.Trim)
            cm.Parameters.AddWithValue("@OUT_LAB_COST", _outLabCost.DBValue)
            cm.Parameters.AddWithValue("@OUT_MAT_COST", _outMatCost.DBValue)
            cm.Parameters.AddWithValue("@OUT_TOOL_COST", _outToolCost.DBValue)
            cm.Parameters.AddWithValue("@HISTORY_FLAG", _historyFlag.Trim)
            cm.Parameters.AddWithValue("@CTR_NO", _ctrNo.Trim)
            ' Sent as the raw integer, with no wrapper conversion.
            cm.Parameters.AddWithValue("@WO_PRIORITY", _woPriority)
            cm.Parameters.AddWithValue("@TARG_COMPL_DATE", _targComplDate.DBValue)
            cm.Parameters.AddWithValue("@TARG_START_DATE", _targStartDate.DBValue)
            cm.Parameters.AddWithValue("@ACT_START", _actStart.DBValueTime)
            cm.Parameters.AddWithValue("@ACT_FINISH", _actFinish.DBValueTime)
            cm.Parameters.AddWithValue("@SCHED_START", _schedStart.DBValueTime)
            cm.Parameters.AddWithValue("@SCHED_FINISH", _schedFinish.DBValueTime)
            cm.Parameters.AddWithValue("@CREW_ID", _crewId.Trim)
            cm.Parameters.AddWithValue("@SUPERVISOR", _supervisor.Trim)
            cm.Parameters.AddWithValue("@INSPECTOR", _inspector.Trim)
            cm.Parameters.AddWithValue("@NC_WO0", _ncWo0.Trim)
            cm.Parameters.AddWithValue("@NC_WO1", _ncWo1.Trim)
            cm.Parameters.AddWithValue("@NC_WO2", _ncWo2.Trim)
            cm.Parameters.AddWithValue("@NC_WO3", _ncWo3.Trim)
            cm.Parameters.AddWithValue("@NC_WO4", _ncWo4.Trim)
            cm.Parameters.AddWithValue("@NC_WO5", _ncWo5.Trim)
            cm.Parameters.AddWithValue("@NC_WO6", _ncWo6.Trim)
            cm.Parameters.AddWithValue("@NC_WO7", _ncWo7.Trim)
            cm.Parameters.AddWithValue("@NC_WO8", _ncWo8.Trim)
            cm.Parameters.AddWithValue("@NC_WO9", _ncWo9.Trim)
            cm.Parameters.AddWithValue("@PM_DUEDATE", _pmDuedate.DBValue)
            cm.Parameters.AddWithValue("@PM_EXT_DUEDATE", _pmExtDuedate.DBValue)
            cm.Parameters.AddWithValue("@PM_NEXT_DUEDATE", _pmNextDuedate.DBValue)
            cm.Parameters.AddWithValue("@MEASUREMENT_VALUE", _measurementValue.DBValue)
            cm.Parameters.AddWithValue("@MEASURE_DATE", _measureDate.DBValue)
            cm.Parameters.AddWithValue("@OBSERVATION", _observation.Trim)
            cm.Parameters.AddWithValue("@POINT_NUM", _pointNum.Trim)
            cm.Parameters.AddWithValue("@GENERATED_FOR_PO", _generatedForPo.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DESC1", _woExtDesc1.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DESC2", _woExtDesc2.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DESC3", _woExtDesc3.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DESC4", _woExtDesc4.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DESC5", _woExtDesc5.Trim)
            cm.Parameters.AddWithValue("@WO_EXT_DATE1", _woExtDate1.DBValue)
            cm.Parameters.AddWithValue("@WO_EXT_DATE2", _woExtDate2.DBValue)
            cm.Parameters.AddWithValue("@WO_EXT_DATE3", _woExtDate3.DBValue)
            cm.Parameters.AddWithValue("@WO_EXT_DATE4", _woExtDate4.DBValue)
            cm.Parameters.AddWithValue("@WO_EXT_DATE5", _woExtDate5.DBValue)
            ' The decimal extension values are sent as they are, with no trimming or conversion.
            cm.Parameters.AddWithValue("@WO_EXT_VAL1", _woExtVal1)
            cm.Parameters.AddWithValue("@WO_EXT_VAL2", _woExtVal2)
            cm.Parameters.AddWithValue("@WO_EXT_VAL3", _woExtVal3)
            cm.Parameters.AddWithValue("@WO_EXT_VAL4", _woExtVal4)
            cm.Parameters.AddWithValue("@WO_EXT_VAL5", _woExtVal5)
            cm.Parameters.AddWithValue("@WO_NOTES", _woNotes.Trim)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate.DBValue)
            cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
            cm.Parameters.AddWithValue("@REPORTED_BY", _reportedBy.Trim)
            cm.Parameters.AddWithValue("@REPORTED_DATE", _reportedDate.DBValue)
            cm.Parameters.AddWithValue("@REPORTED_TIME", _reportedTime.DBValue)
        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' Update reuses the insert path because the stored procedure handles both cases.
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Self-deletion deletes by the current number through the same Criteria path as
            ' DeleteWO. Movements are removed only by the shared DeleteWO.
            DataPortal_Delete(New Criteria(_woNum))
        End Sub

        ''' <summary>
        ''' Deletes rows in a fixed order with one reused command. The first statement removes the
        ''' header and all task rows together, since they share the WO table.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using sqlComm As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                    sqlComm.Parameters.AddWithValue("@WO_NUM", If(criteria._woNum, String.Empty))
                    ' No TASK_NUM filter, so this single statement clears the header row and every
                    ' task row of the order.
                    sqlComm.CommandText = "DELETE velvatix_EAM_WO" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                    sqlComm.CommandText = "DELETE velvatix_EAM_WPL" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                    sqlComm.CommandText = "DELETE velvatix_EAM_WPM" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                    sqlComm.CommandText = "DELETE velvatix_EAM_WPT" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                    sqlComm.CommandText = "DELETE velvatix_EAM_WAL" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                    sqlComm.CommandText = "DELETE velvatix_EAM_WAT" & _DTB & _
                        " WHERE WO_NUM=@WO_NUM"
                    sqlComm.ExecuteNonQuery()

                End Using

            End Using
        End Sub

        Public Shared Function Exists(ByVal pWoNum As String) As Boolean
            ' Same answer as KeyDuplicated: True when a header or task row with this number
            ' exists.
            Return WO.KeyDuplicated(pWoNum)
        End Function
        Public Shared Function KeyDuplicated(ByVal pWoNum As String) As Boolean
            ' The literal #NotAssigned# is treated as never duplicated, so it can be used before a
            ' real number is taken.
            If pWoNum = "#NotAssigned#" Then Return False
            ' Quotes in the number are doubled before being embedded. For example, O'BRIEN becomes
            ' 'O''BRIEN' in the SQL text.
            Dim qrystr As String = <SQLText>SELECT COUNT(*) FROM velvatix_EAM_WO<%= velvatixContext.CurrentBECode %> WHERE WO_NUM ='<%= Replace(pWoNum, "'", "''") %>'</SQLText>.Value.Trim
            ' Counts every row with this number, task rows included, so any count above 0 means
            ' taken.
            Return SQLCommander.GetScalarInteger(qrystr, "") > 0
        End Function

#End Region

#Region " interface with ICStatment Base"

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' The generic clone entry point maps to CloneWO, so the copy gets the new number,
            ' PLANNING status and all-new children.
            Return CloneWO(newId)

        End Function
        Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Resolves to the shared GetBO, which trims the id and calls GetWO.
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Prepare the context menu for object
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function myCommands() As String() Implements IGenPartObject.myCommands
            ' Command names for the object's menu. The "Seperator" entries are spelled as shown
            ' and are matched as plain strings wherever they are used.
            Return New String() {"Create", _
                                 "Amend", _
                                 "Copy", _
                                 "Delete", _
                                 "Seperator", _
                                 "MarkAsScheduled", _
                                 PCMAction._Finish, _
                                 "Seperator", _
                                 "Document"}
        End Function

        Function myFullName() As String Implements IGenPartObject.myFullName
            ' Full type name of WO, including its namespace.
            Return GetType(WO).ToString
        End Function

        Function myName() As String Implements IGenPartObject.myName
            ' Passes the full type name through Leaf.
            Return GetType(WO).ToString.Leaf
        End Function

        Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Query list for this object type, taken from WOInfoList, the cache Save invalidates.
            Return WOInfoList.GetWOInfoList
        End Function

        ''' <summary>
        ''' Return the movement type of work order - MvmntType
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function MvmntType() As String Implements IDocLink.Get_TransType
            ' Falls back to "WO" through Nz when the work type is empty, unknown or maps to an
            ' empty movement type.
            Dim retVal As String = String.Empty
            Dim lWOType As WOTInfo = Nothing
            ' ContainsCode both tests the work type and returns the matching type through lWOType,
            ' which is read only when the test succeeds.
            If Not String.IsNullOrEmpty(WorkType) AndAlso WOTInfoList.ContainsCode(WorkType, lWOType) Then
                retVal = lWOType.MvmntType
            End If
            Return retVal.Nz("WO")
        End Function
        ''' <summary>
        ''' Return TransRef of the work order - Wo Number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function MvmntRef() As String
            ' The movement reference is the WO number as stored, untrimmed.
            Return _woNum
        End Function
        ''' <summary>
        ''' Return Work order Actual Start Period
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function MvmntPeriod() As String
            ' Converts the actual start date through ToSunPeriod.
            Return ActStartDate.Date.ToSunPeriod
        End Function

        ''' <summary>
        ''' Actual Start data - 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function MvmntDate() As String
            ' Returns the actual start wrapper's DBValue, the date-only form.
            Return ActStartDate.DBValue
        End Function

        ''' <summary>
        ''' Set new work number by request from Work Order move screen
        ''' </summary>
        ''' <param name="number"></param>
        ''' <remarks></remarks>
        Sub SetWONumber(Optional ByVal number As String = "")
            ' With no number given, takes the next number from the sequence named by the work
            ' type's SeqNumbering, so GetWoType must resolve the current work type. An explicit
            ' number is stored as given, without a duplicate check.
            If String.IsNullOrEmpty(number) Then
                _woNum = SNInfoList.GetSNInfoByCode(GetWoType.SeqNumbering).TakeNumber(True)
            Else
                _woNum = number
            End If
        End Sub

        ''' <summary>
        ''' Return numer of tasks created from applying job plan
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ApplyingJobPlan() As Int32
            ' Returns 0 when the job plan is empty or unknown. Otherwise it returns the total task
            ' count after applying, which includes tasks that already existed.
            Dim retVal As Int32
            Dim lJopInfo As JOPInfo = Nothing
            ' ContainsCode fills lJopInfo with the matching plan. Nothing changes when the plan is
            ' not found.
            If Not String.IsNullOrEmpty(_jobPlanNo) AndAlso JOPInfoList.ContainsCode(_jobPlanNo, lJopInfo) Then
                ' Get Profile from job plan profile
                If Tasks.Count = 0 Then
                    TextLogger.Debug("Task count = 0, applying job plan profile {0}", _jobPlanNo)
                    For Each jtask In lJopInfo.GetMyTasks(_nextSeqNum)
                        Dim lnewTsk As TSK = Tasks.AddNew
                        lnewTsk._taskNum = jtask.JpTask
                        lnewTsk.Descriptn = jtask.Descriptn
                        ' Duration is set in minutes. For example, a 1.5-hour plan task gives 90.
                        lnewTsk.EstDuration = jtask.STaskDuration.TotalMinutes
                        lnewTsk.PointNum = jtask.PointName
                        lnewTsk._woSequence.Text = jtask.TaskSequence
                    Next
                Else
                    TextLogger.Debug("Task count > 0, ignore job plan profile {0}", _jobPlanNo)
                End If

                ' Distinct task numbers after the copy step. Labour, material and tool lines are
                ' requested only for these tasks.
                Dim tasklist As List(Of String) = (From _task In Tasks Select _task.TaskNum).Distinct.ToList
                ' Each plan list below is filled only when it is still empty, independent of the
                ' others. A partly built order therefore gets only its missing kinds of plan line.
                If WPLs.Count = 0 Then
                    TextLogger.Debug("Labor plan count = 0, applying job plan profile", _jobPlanNo)
                    For Each jl In lJopInfo.GetMyLabors(tasklist)
                        Dim nwpl As WPL = WPLs.AddNew
                        nwpl.TaskNum = jl.JpTask
                        nwpl.LaborCode = jl.LaborCode
                        nwpl.Hours = jl.LaborHrs
                        nwpl.Vendor = jl.Vendor
                        nwpl.CraftQty = jl.CraftQty
                    Next
                Else
                    TextLogger.Debug("Labor plan count > 0, ignore job plan profile", _jobPlanNo)
                End If
                If WPMs.Count = 0 Then
                    TextLogger.Debug("Material plan count = 0, applying job plan profile", _jobPlanNo)
                    For Each jm In lJopInfo.GetMyMaterials(tasklist)
                        Dim nwpm As WPM = WPMs.AddNew
                        nwpm.TaskNum = jm.JpTask
                        nwpm.ItemCode = jm.ItemCode
                        nwpm.Quantity = jm.Quantity
                        nwpm.Location = jm.Location
                        nwpm.DirectReq = jm.DirectReq
                        nwpm.Vendor = jm.Vendor
                    Next
                Else
                    TextLogger.Debug("Material plan count > 0, ignore job plan profile", _jobPlanNo)
                End If
                If WPTs.Count = 0 Then
                    TextLogger.Debug("Material plan count = 0, applying job plan profile", _jobPlanNo)
                    ' Copies tool number, hours and quantity for each tool line the plan gives for
                    ' the selected tasks.
                    For Each jt In lJopInfo.GetMyTools(tasklist)
                        Dim nwpt As WPT = WPTs.AddNew
                        nwpt.TaskNum = jt.JpTask
                        nwpt.ToolNo = jt.ToolNum
                        nwpt.ToolHrs = jt.ToolHrs
                        nwpt.Quantity = jt.ToolQty
                    Next
                Else
                    TextLogger.Debug("Material plan count > 0, ignore job plan profile", _jobPlanNo)
                End If
                ' Counted after copying, so the result includes both existing and newly added
                ' tasks.
                retVal = Tasks.Count

            Else    'false means jobplan not found
            End If
            Return retVal
        End Function

        ''' <summary>
        '''  Apply profile from Job plan or WO Type
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            ' Removes the handler before adding it, so however many properties change,
            ' WO_PropertyChanged is attached exactly once. It is attached before the base call, so
            ' the first change already reaches it.
            RemoveHandler PropertyChanged, AddressOf WO_PropertyChanged
            AddHandler PropertyChanged, AddressOf WO_PropertyChanged
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        Private Sub WO_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                ' Only a JobPlanNo change triggers job-plan application. Any exception is logged
                ' and swallowed, so the setter itself never fails because of it.
                If e.PropertyName = "JobPlanNo" Then ApplyingJobPlan()
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Complete a work order, set the status to "Done" and close all FV
        ''' And generate Last machine history entry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function CompleteWorkOrder(ByVal completeDate As String) As Boolean
            ' Returns False for an order with no number. Otherwise it returns the result of the
            ' database update.
            Dim retVal As Boolean
            If Not String.IsNullOrEmpty(WoNum) Then
                ' update order header complete
                retVal = CompleteWorkOrder(WoNum, completeDate)
                ' if has machine update last complete date on machine as well
                If Not String.IsNullOrEmpty(_pmNum) Then
                    Dim lPMInfo As PMInfo = PMInfoList.GetPMInfo(_pmNum)
                    ' The meter reset runs whenever there is a PM number, even if the update
                    ' changed no row. It uses this object's in-memory actual finish, not
                    ' completeDate.
                    lPMInfo.ResetMetersOnComplete(_woNum, _actFinish.DBValue)
                End If
                ' The PM's completed date is updated only when the update actually changed the
                ' header row.
                If Not String.IsNullOrEmpty(PmNum) AndAlso retVal Then PMInfo.UpdateCompletedDate(PmNum)
                Return retVal
            End If
            Return False
        End Function

        ''' <summary>
        ''' Completes the order directly in the database, without loading or saving the business
        ''' object. The rules and cache handling of Save do not apply.
        ''' </summary>
        Private Shared Function CompleteWorkOrder(ByVal OrderNumber As String, ByVal completeDate As String) As Boolean
            Dim qrystr As String

            ' The date is parsed from text and written as yyyy-MM-dd. For example, a date parsed
            ' as 5 March 2024 becomes 2024-03-05.
            Dim strComplDate As String = SmartDate.Parse(completeDate).ToString("yyyy-MM-dd")


            Dim Tbl As String = String.Format("velvatix_EAM_WO{0}", velvatixContext.CurrentBECode)

            ' Touches only the header row (empty TASK_NUM) and skips orders already DONE or
            ' CANCEL. The order number's quotes are doubled before embedding.
            qrystr = <Script>UPDATE <%= Tbl %> SET STATUS='DONE', ACT_FINISH='<%= strComplDate %>' WHERE [WO_NUM]='<%= Replace(OrderNumber, "'", "''") %>' AND [TASK_NUM] = '' AND NOT (STATUS='DONE' OR STATUS='CANCEL')</Script>.Value

            ' True only when a row changed. Completing an order that is already DONE returns
            ' False.
            Return SQLCommander.RunInsertUpdate(qrystr, "", 0) > 0

        End Function

        Function Get_TransType() As String
            ' Separate from MvmntType, which implements the interface's Get_TransType. Inside this
            ' class an unqualified Get_TransType call binds to this method and returns "WOR".
            Return "WOR"
        End Function
#End Region
#Region " Implement IDocLink for SOF Document integration "

        ''' <summary>
        ''' Return Reference for SOF
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Joins the type code and number with #. Because Get_TransType here binds to the
            ' method returning WOR, order WO1001 gives "WOR#WO1001" whatever its work type.
            Return String.Format("{0}#{1}", Get_TransType, _woNum)
        End Function

#End Region

        Shared Function ImportFromExcelFile(ByVal FileName As String, ByVal iuMode As String) As WOList
            ' Reads named mapping ranges: H for headers, then one range per child kind. Together
            ' they form a master-detail set that ImportFromDataTable consumes.
            Dim reader As New ExcelReader(FileName)
            'Get Header Table
            Dim htable As DataTable = reader.ReadMappingRanges("H")
            ' Detail tables are registered under lower-case keys, which match the lower-case Case
            ' labels in ImportFromDataTable.
            Dim tsktable As DataTable = reader.ReadMappingRanges("tsk")
            Dim wpltable As DataTable = reader.ReadMappingRanges("wpl")
            Dim wpmtable As DataTable = reader.ReadMappingRanges("wpm")
            Dim wpttable As DataTable = reader.ReadMappingRanges("wpt")
            Dim waltable As DataTable = reader.ReadMappingRanges("wal")
            Dim wattable As DataTable = reader.ReadMappingRanges("wat")
            Dim data As New MasterDetailSet

            data._master = htable
            data.AddDetailTable("tsk", tsktable)
            data.AddDetailTable("wpl", wpltable)
            data.AddDetailTable("wpm", wpmtable)
            data.AddDetailTable("wpt", wpttable)
            data.AddDetailTable("wal", waltable)
            data.AddDetailTable("wat", wattable)

            Return ImportFromDataTable(data, iuMode)
        End Function
        ''' <summary>
        ''' Import WO Table
        ''' </summary>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Shared Function ImportFromDataTable(ByVal data As MasterDetailSet, ByVal iuMode As String) As WOList
            ' Builds work orders in memory from the master table, then feeds each detail table to
            ' every built order. Nothing is saved here; callers save the returned list.
            Dim retVal As New WOList
            ' Import all masterTable WO Number in the WoList and then
            ' the Wonumber as JoinCol
            TextLogger.Debug("Importing to WO Header table:")
            TextLogger.Debug(data._master)
            ' CheckJoin runs before any order is built, so the join setup is settled before
            ' Build_WOs reads the master table.
            CheckJoin(data)
            ' Orders are keyed by the WoNum join column, and iuMode is passed through to the
            ' builder. The key is later passed to each detail import so rows can be matched to
            ' their order.
            Dim wolist As Dictionary(Of String, WO) = data._master.Build_WOs(_joinCol, iuMode)
            If data._details IsNot Nothing Then
                For Each dtable In data._details
                    For Each kvp In wolist
                        ' Keys are matched in all upper or all lower case only. A key such as
                        ' "Tsk" matches no Case and is ignored without error.
                        Select Case dtable.Key
                            Case "TSK", "tsk"
                                TextLogger.Debug("Importing to Task Detail table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportTaskTable(dtable.Value, kvp.Key)
                            Case "WPL", "wpl"
                                TextLogger.Debug("Importing to Work plan labor table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportWPLTable(dtable.Value, kvp.Key)
                            Case "WPM", "wpm"
                                TextLogger.Debug("Importing to Work Plan Material table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportWPMTable(dtable.Value, kvp.Key)
                            Case "WPT", "wpt"
                                TextLogger.Debug("Importing to Work Plan Tool table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportWPTTable(dtable.Value, kvp.Key)
                            Case "WAL", "wal"
                                TextLogger.Debug("Importing to Work Actual Labor table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportWALTable(dtable.Value, kvp.Key)
                            Case "WAT", "wat"
                                TextLogger.Debug("Importing to Work Actual Tool table:")
                                TextLogger.Debug(dtable.Value)

                                kvp.Value.ImportWATTable(dtable.Value, kvp.Key)
                        End Select
                    Next
                Next
            End If
            ' The returned list follows the dictionary's enumeration order of the built orders.
            For Each kvp In wolist
                retVal.Add(kvp.Value)
            Next
            Return retVal
        End Function
    End Class

End Namespace
