' Loads read-only records from velvatix_RFMSC rows tagged 'WHD' for the current BE code, unpacking
' the KEY_FIELDS and PSM_DATA columns with ClassSchema(Of WHD).GetSubData. WHDInfoList fetches
' them through DataPortal and keeps them in shared fields: _list, a code-keyed _whdDic, and the BE
' code they were loaded for in _DTB. Both are rebuilt when that BE code changes or InvalidateCache
' runs. Each WHDInfo resolves its five submit, complete and cancel action codes against the PFA
' records of its PbfCode form and exposes that form's template variables and ranges. It also
' starts a new WFT task from its first WDT step and can auto-approve it. The list can also export
' a code range to XML and build a report table.
Imports System.Collections.Generic
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Imports System.Data.SqlClient
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel


Namespace WF

#Region " WHDInfo "

''' <summary>
''' Once built, the object never changes: the data-reader constructor sets every field, except that
''' EmptyWHDInfo sets only _code, and the properties return the fields unchanged.
''' </summary>
<Serializable()> _
Public Class WHDInfo
    Inherits Csla.ReadOnlyBase(Of WHDInfo)
    Implements IComparable, velvatix.Helper.IInfo

#Region " Fields "


    ''' <summary>
    ''' Key of the record, also used as the CSLA id and as the key in WHDInfoList's dictionary;
    ''' trailing spaces are trimmed at load.
    ''' </summary>
    Private _code As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Filled from the LOOKUP column rather than PSM_DATA, with only trailing spaces trimmed; 'S'
    ''' and 'C' drive IsSuspended and Status.
    ''' </summary>
    Private _suspend As String = String.Empty
    Private _objType As String = String.Empty
    Private _launchCommand As String = String.Empty
    Private _dag As String = String.Empty
    ''' <summary>
    ''' Form code linking this record to PBFInfo and PFAInfo lists; when it is empty, GetFormActions
    ''' and the three action lists return nothing.
    ''' </summary>
    Private _pbfCode As String = String.Empty
    Private _entryLocation As String = String.Empty
    ''' <summary>
    ''' Five slots each for submit, complete and cancel action codes; empty slots are skipped when
    ''' the action lists are built.
    ''' </summary>
    Private _submitAction1 As String = String.Empty
    Private _completeAction1 As String = String.Empty
    Private _submitAction2 As String = String.Empty
    Private _completeAction2 As String = String.Empty
    Private _submitAction3 As String = String.Empty
    Private _completeAction3 As String = String.Empty
    Private _submitAction4 As String = String.Empty
    Private _completeAction4 As String = String.Empty
    Private _submitAction5 As String = String.Empty
    Private _completeAction5 As String = String.Empty
    Private _cancelAction1 As String = String.Empty
    Private _cancelAction2 As String = String.Empty
    Private _cancelAction3 As String = String.Empty
    Private _cancelAction4 As String = String.Empty
    Private _cancelAction5 As String = String.Empty

#End Region

#Region " Properties and Methods "



    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored value without trimming and ignoring case, so 's' counts as suspended,
    ''' while a leading space makes it differ from Status, which trims first.
    ''' </summary>
    Public ReadOnly Property IsSuspended() As Boolean
        Get
            Return _suspend.Equals("S", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Maps the trimmed, upper-cased flag to a TaskStatus value returned as Byte: 's' gives
    ''' Suspended, 'c' gives Cancelled, anything else, empty included, gives Open.
    ''' </summary>
    Public ReadOnly Property Status As Byte
        Get
            Select Case Suspend.Trim().ToUpper()
                Case "S"
                    Return TaskStatus.Suspended
                Case "C"
                    Return TaskStatus.Cancelled
                Case Else
                    Return TaskStatus.Open
            End Select
        End Get
    End Property

    Public ReadOnly Property ObjType() As String
        Get
            Return _objType
        End Get
    End Property

    Public ReadOnly Property LaunchCommand() As String
        Get
            Return _launchCommand
        End Get
    End Property

    Public ReadOnly Property Dag() As String
        Get
            Return _dag
        End Get
    End Property

    Public ReadOnly Property PbfCode() As String
        Get
            Return _pbfCode
        End Get
    End Property

    Public ReadOnly Property EntryLocation() As String
        Get
            Return _entryLocation
        End Get
    End Property

    Public ReadOnly Property SubmitAction1() As String
        Get
            Return _submitAction1
        End Get
    End Property

    Public ReadOnly Property CompleteAction1() As String
        Get
            Return _completeAction1
        End Get
    End Property

    Public ReadOnly Property SubmitAction2() As String
        Get
            Return _submitAction2
        End Get
    End Property

    Public ReadOnly Property CompleteAction2() As String
        Get
            Return _completeAction2
        End Get
    End Property

    Public ReadOnly Property SubmitAction3() As String
        Get
            Return _submitAction3
        End Get
    End Property

    Public ReadOnly Property CompleteAction3() As String
        Get
            Return _completeAction3
        End Get
    End Property

    Public ReadOnly Property SubmitAction4() As String
        Get
            Return _submitAction4
        End Get
    End Property

    Public ReadOnly Property CompleteAction4() As String
        Get
            Return _completeAction4
        End Get
    End Property

    Public ReadOnly Property SubmitAction5() As String
        Get
            Return _submitAction5
        End Get
    End Property

    Public ReadOnly Property CompleteAction5() As String
        Get
            Return _completeAction5
        End Get
    End Property

    Public ReadOnly Property CancelAction1() As String
        Get
            Return _cancelAction1
        End Get
    End Property

    Public ReadOnly Property CancelAction2() As String
        Get
            Return _cancelAction2
        End Get
    End Property

    Public ReadOnly Property CancelAction3() As String
        Get
            Return _cancelAction3
        End Get
    End Property

    Public ReadOnly Property CancelAction4() As String
        Get
            Return _cancelAction4
        End Get
    End Property

    Public ReadOnly Property CancelAction5() As String
        Get
            Return _cancelAction5
        End Get
    End Property


    Public Function GetPBInfo() As PBFInfo
        Return PBFInfoList.GetPBFInfo(_pbfCode)
    End Function

    ''' <summary>
    ''' Gives CSLA the identity of the object; the code alone serves as that identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _code
    End Function


    ''' <summary>
    ''' Compares the trimmed code with the other object's trimmed ToString text using VB string
    ''' operators, so the project's Option Compare setting applies; e.g. code 'A01 ' against 'A02'
    ''' returns -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim Dic As String = IDObject.ToString
        Dim DicKey As String = Dic.Trim
        If _code.Trim < DicKey Then
            Return -1
        ElseIf _code.Trim > DicKey Then
            Return 1
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' For the IInfo contract the lookup text is the object type, not the flag read from the LOOKUP
    ''' column.
    ''' </summary>
    Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _objType
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared cache of the whole list, not just this item; the next list access
    ''' refetches from the database.
    ''' </summary>
    Public Sub InvalidateCache()
        WHDInfoList.InvalidateCache()
    End Sub


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Used by the list fetch for each reader row; the reader must already be positioned on a row.
    ''' </summary>
    Friend Shared Function GetWHDInfo(ByVal dr As SafeDataReader) As WHDInfo

        Return New WHDInfo(dr)
    End Function

    ''' <summary>
    ''' Placeholder carrying only the code, with every other field empty; e.g.
    ''' EmptyWHDInfo("X").Status is Open and its submit, complete and cancel lists are empty because
    ''' there is no form code.
    ''' </summary>
    Public Shared Function EmptyWHDInfo(Optional ByVal pCode As String = "") As WHDInfo
        Return New WHDInfo With {._code = pCode}
    End Function

    ''' <summary>
    ''' Key and data values arrive packed in two columns, and GetSubData extracts each named field
    ''' using the layout of ClassSchema(Of WHD). Code and description keep leading spaces (TrimEnd),
    ''' while the other data fields are trimmed on both sides.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        'Setting Key Fields
        Dim KeyFields As String = dr.GetString("KEY_FIELDS").TrimEnd
        _code = ClassSchema(Of WHD).GetSubData("_code", KeyFields).TrimEnd
        'Setting Data Fields
        Dim DataFields As String = dr.GetString("PSM_DATA").TrimEnd
        _descriptn = ClassSchema(Of WHD).GetSubData("_descriptn", DataFields).TrimEnd
        _suspend = dr.GetString("LOOKUP").TrimEnd
        _objType = ClassSchema(Of WHD).GetSubData("_objType", DataFields).Trim
        _launchCommand = ClassSchema(Of WHD).GetSubData("_launchCommand", DataFields).Trim
        _dag = ClassSchema(Of WHD).GetSubData("_dag", DataFields).Trim
        _pbfCode = ClassSchema(Of WHD).GetSubData("_pbfCode", DataFields).Trim
        _entryLocation = ClassSchema(Of WHD).GetSubData("_entryLocation", DataFields).Trim
        _submitAction1 = ClassSchema(Of WHD).GetSubData("_submitAction1", DataFields).Trim
        _completeAction1 = ClassSchema(Of WHD).GetSubData("_completeAction1", DataFields).Trim
        _submitAction2 = ClassSchema(Of WHD).GetSubData("_submitAction2", DataFields).Trim
        _completeAction2 = ClassSchema(Of WHD).GetSubData("_completeAction2", DataFields).Trim
        _submitAction3 = ClassSchema(Of WHD).GetSubData("_submitAction3", DataFields).Trim
        _completeAction3 = ClassSchema(Of WHD).GetSubData("_completeAction3", DataFields).Trim
        _submitAction4 = ClassSchema(Of WHD).GetSubData("_submitAction4", DataFields).Trim
        _completeAction4 = ClassSchema(Of WHD).GetSubData("_completeAction4", DataFields).Trim
        _submitAction5 = ClassSchema(Of WHD).GetSubData("_submitAction5", DataFields).Trim
        _completeAction5 = ClassSchema(Of WHD).GetSubData("_completeAction5", DataFields).Trim
        _cancelAction1 = ClassSchema(Of WHD).GetSubData("_cancelAction1", DataFields).Trim
        _cancelAction2 = ClassSchema(Of WHD).GetSubData("_cancelAction2", DataFields).Trim
        _cancelAction3 = ClassSchema(Of WHD).GetSubData("_cancelAction3", DataFields).Trim
        _cancelAction4 = ClassSchema(Of WHD).GetSubData("_cancelAction4", DataFields).Trim
        _cancelAction5 = ClassSchema(Of WHD).GetSubData("_cancelAction5", DataFields).Trim
    End Sub

    ''' <summary>
    ''' Lets EmptyWHDInfo create an instance whose _code is then set by the object initializer.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the form's PFA records in the order PFAInfoList gives them, duplicates included, or
    ''' an empty list when no form code is set.
    ''' </summary>
    Public Function GetFormActions() As List(Of PFAInfo)
        Dim retLst As New List(Of PFAInfo)
        If Not String.IsNullOrEmpty(_pbfCode) Then
            retLst = PFAInfoList.GetPFAInfoListByFormId(_pbfCode).ToList
        End If
        Return retLst
    End Function

    ''' <summary>
    ''' Indexes the form's PFA records by ActionCode; when two records share a code the first is
    ''' kept, which stops Add from throwing on a duplicate key. The index is rebuilt on every call.
    ''' </summary>
    Private Function GetMyFormActions() As Dictionary(Of String, PFAInfo)
        Dim retDic As New Dictionary(Of String, PFAInfo)
        If Not String.IsNullOrEmpty(_pbfCode) Then
            For Each it As PFAInfo In PFAInfoList.GetPFAInfoListByFormId(_pbfCode)
                If Not retDic.ContainsKey(it.ActionCode) Then
                    retDic.Add(it.ActionCode, it)
                End If
            Next
        End If
        Return retDic
    End Function


#End Region

#Region " Workflow related function "


    ''' <summary>
    ''' Resolves slots 1 to 5 in order against the action index, skipping empty slots and codes the
    ''' form lacks; e.g. slots 'A', '', 'B' with only B defined give [B]. Keys match
    ''' case-sensitively, and two slots holding the same code add that action twice.
    ''' </summary>
    Public Function SubmitActions() As List(Of PFAInfo)
        Dim dic As Dictionary(Of String, PFAInfo) = GetMyFormActions()
        Dim retLst As New List(Of PFAInfo)
        If Not String.IsNullOrEmpty(Me.SubmitAction1) AndAlso dic.ContainsKey(SubmitAction1) Then
            retLst.Add(dic(SubmitAction1))
        End If
        If Not String.IsNullOrEmpty(Me.SubmitAction2) AndAlso dic.ContainsKey(SubmitAction2) Then
            retLst.Add(dic(SubmitAction2))
        End If
        If Not String.IsNullOrEmpty(Me.SubmitAction3) AndAlso dic.ContainsKey(SubmitAction3) Then
            retLst.Add(dic(SubmitAction3))
        End If
        If Not String.IsNullOrEmpty(Me.SubmitAction4) AndAlso dic.ContainsKey(SubmitAction4) Then
            retLst.Add(dic(SubmitAction4))
        End If
        If Not String.IsNullOrEmpty(Me.SubmitAction5) AndAlso dic.ContainsKey(SubmitAction5) Then
            retLst.Add(dic(SubmitAction5))
        End If
        Return retLst
    End Function

    ''' <summary>
    ''' Same slot-by-slot resolution as SubmitActions, applied to the complete-action slots.
    ''' </summary>
    Public Function CompleteActions() As List(Of PFAInfo)
        Dim dic As Dictionary(Of String, PFAInfo) = GetMyFormActions()
        Dim retLst As New List(Of PFAInfo)
        If Not String.IsNullOrEmpty(Me.CompleteAction1) AndAlso dic.ContainsKey(CompleteAction1) Then
            retLst.Add(dic(CompleteAction1))
        End If
        If Not String.IsNullOrEmpty(Me.CompleteAction2) AndAlso dic.ContainsKey(CompleteAction2) Then
            retLst.Add(dic(CompleteAction2))
        End If
        If Not String.IsNullOrEmpty(Me.CompleteAction3) AndAlso dic.ContainsKey(CompleteAction3) Then
            retLst.Add(dic(CompleteAction3))
        End If
        If Not String.IsNullOrEmpty(Me.CompleteAction4) AndAlso dic.ContainsKey(CompleteAction4) Then
            retLst.Add(dic(CompleteAction4))
        End If
        If Not String.IsNullOrEmpty(Me.CompleteAction5) AndAlso dic.ContainsKey(CompleteAction5) Then
            retLst.Add(dic(CompleteAction5))
        End If
        Return retLst
    End Function

    ''' <summary>
    ''' Same slot-by-slot resolution as SubmitActions, applied to the cancel-action slots.
    ''' </summary>
    Public Function CancelActions() As List(Of PFAInfo)
        Dim dic As Dictionary(Of String, PFAInfo) = GetMyFormActions()
        Dim retLst As New List(Of PFAInfo)
        If Not String.IsNullOrEmpty(Me.CancelAction1) AndAlso dic.ContainsKey(CancelAction1) Then
            retLst.Add(dic(CancelAction1))
        End If
        If Not String.IsNullOrEmpty(Me.CancelAction2) AndAlso dic.ContainsKey(CancelAction2) Then
            retLst.Add(dic(CancelAction2))
        End If
        If Not String.IsNullOrEmpty(Me.CancelAction3) AndAlso dic.ContainsKey(CancelAction3) Then
            retLst.Add(dic(CancelAction3))
        End If
        If Not String.IsNullOrEmpty(Me.CancelAction4) AndAlso dic.ContainsKey(CancelAction4) Then
            retLst.Add(dic(CancelAction4))
        End If
        If Not String.IsNullOrEmpty(Me.CancelAction5) AndAlso dic.ContainsKey(CancelAction5) Then
            retLst.Add(dic(CancelAction5))
        End If
        Return retLst
    End Function

    ''' <summary>
    ''' Starts from the built-in variables and appends the template variables of the PbfCode form
    ''' whose codes are not built in, so a built-in wins when codes clash.
    ''' </summary>
    Public Function GetVariables() As List(Of SimpleInfo)
        Dim lst As List(Of SimpleInfo) = PFDInfo.GetBuildInVariables()

        ' Built-in codes are collected once before the loop, so template items are checked only
        ' against built-ins; two template items with the same code are both kept.
        Dim buildInCodes As List(Of String) = (From itm As SimpleInfo In lst Select itm.Code Distinct).ToList
        Dim pbInfo As PBFInfo = PBFInfoList.GetPBFInfo(PbfCode)
        Dim tmpLst As List(Of SimpleInfo) = pbInfo.GetTemplateVariables()
        For Each itm As SimpleInfo In tmpLst
            If Not buildInCodes.Contains(itm.Code) Then
                lst.Add(itm)
            End If
        Next
        Return lst
    End Function

    Public Function GetTemplateRanges() As List(Of SimpleInfo)
        Dim pbInfo As PBFInfo = PBFInfoList.GetPBFInfo(PbfCode)
        Return pbInfo.GetTemplateRange()
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: validate the form data id, create the task at the first step,
    ''' log the submission, try auto-approval, then flush the log. A form data id of zero or less,
    ''' or one for which PFD.KeyDuplicated is false, is passed to ExceptionThower.BusinessRuleStop
    ''' before any task is created.
    ''' </summary>
    Public Function StartANewFlow(ByVal pPfdInfo As PFDInfo) As WFT
        If pPfdInfo.FormDataId <= 0 Then
            ExceptionThower.BusinessRuleStop("WorkFlow Item is empty")
        End If
        If Not PFD.KeyDuplicated(pPfdInfo.FormDataId) Then
            ' In the message template {0} takes the form code and {1} the form data id.
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Underlying workflow document with id = {1} doesnot exist. Recheck with command form:{0}"), pPfdInfo.PbfCode, pPfdInfo.FormDataId)
        End If
        Dim firstStep As WDTInfo = MyFirstStep()
        ' The task is created from the first step with the form data, Nothing as the second
        ' argument and the label 'START'.
        Dim nTsk As WFT = firstStep.CreateTask(pPfdInfo, Nothing, "START")
        TextLogger.Log(SatResourceProxy.ResStr("Task {0}-{1} has been submit by {2}:"), nTsk.Descriptn, nTsk.TaskId, nTsk.FromEmp)

        ' Approval is attempted only when the first step asks for auto-approval. It goes ahead
        ' only if IsReadyForApproval returns True; otherwise a header line and then the reason
        ' string are logged and the task is left as created.
        If firstStep.AutoApprove() Then
            Dim reason As String = String.Empty
            If nTsk.IsReadyForApproval(reason) Then
                nTsk.Approve(SatResourceProxy.ResStr("Submission"))
            Else
                TextLogger.Log(SatResourceProxy.ResStr("Task {0}-{1} has been submit, but auto approval is not processing because of :"), nTsk.Descriptn, nTsk.TaskId)
                TextLogger.Log(reason)
            End If
        End If
        ' Flushed once after both branches, so the submission line and any approval note are
        ' written together.
        TextLogger.Flush()
        Return nTsk
    End Function

    ''' <summary>
    ''' Picks the lowest WfStep among steps flagged IsStarting, falls back to the lowest WfStep
    ''' overall, and returns an empty WDTInfo when the record has no steps. E.g. steps 10, 20
    ''' (starting) and 30 (starting) give 20, while steps 10 and 20 with no flag give 10.
    ''' </summary>
    Private Function MyFirstStep() As WDTInfo
        Dim lst As List(Of WDTInfo) = (From info As WDTInfo In WDTInfoList.GetWDTInfoListByWHD(Me.Code) Where info.IsStarting Order By info.WfStep Ascending Take 1).ToList
        If lst.Count > 0 Then
            Return lst(0)
        End If
        lst = (From info As WDTInfo In WDTInfoList.GetWDTInfoListByWHD(Me.Code) Order By info.WfStep Ascending Take 1).ToList
        If lst.Count > 0 Then
            Return lst(0)
        End If
        Return WDTInfo.EmptyWDTInfo("", "")
    End Function

#End Region

End Class

#End Region

#Region " WHDInfoList "

''' <summary>
''' Process-wide cache of all records for the current BE code; items are added only inside
''' DataPortal_Fetch, and the list is read-only otherwise.
''' </summary>
<Serializable()> _
Public Class WHDInfoList
    Inherits Csla.ReadOnlyListBase(Of WHDInfoList, WHDInfo)

#Region " Shared Methods "

    ''' <summary>
    ''' _list and _whdDic form one cache. _DTB records the BE code they were loaded for, and any
    ''' mismatch with the current context triggers a reload.
    ''' </summary>
    Private Shared _list As WHDInfoList
    Private Shared _whdDic As Dictionary(Of String, WHDInfo)
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Held for the whole fetch, so concurrent fetches run one after another.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

    'User code - Shared Method to TransferData for Report

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        ' The table is named after the WHD type; each record in the code range is loaded as a full
        ' WHD object and appended as a row.
        Dim dtb As New DataTable(GetType(WHD).ToString)

        Dim da As New ObjectAdapter
        For Each info As WHDInfo In GetWHDInfoList()
            ' Inclusive range using VB string comparison; e.g. 'A' to 'B' includes 'A5' but not
            ' 'B5', since 'B5' sorts after 'B'.
            If info.Code >= Code_From AndAlso info.Code <= Code_To Then
                da.Fill(dtb, WHD.GetBO(info.ToString))
            End If
        Next

        'Then, do some operations on datatable ' (If needed)
        Try
            ' Drops CSLA status columns so the file holds only data. Removals run in order, so an
            ' exception on one skips those after it and the export still continues.
            dtb.Columns.Remove("IsNew")
            dtb.Columns.Remove("IsValid")
            dtb.Columns.Remove("IsSavable")
            dtb.Columns.Remove("IsDeleted")
            dtb.Columns.Remove("IsDirty")
            dtb.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        'The next step is to change the ColumnMapping to avoid creating a XMLschema.

        For Each column As DataColumn In dtb.Columns
            ' Writing every column as an attribute gives one element per row with its values as
            ' attributes.
            column.ColumnMapping = MappingType.Attribute
        Next
        ' Writes the file named by FileName; the returned count is the number of exported rows,
        ' zero when no code falls in the range.
        dtb.WriteXml(FileName)
        Return dtb.Rows.Count()

    End Function

    'Create dataset for reporting
    Public Shared Function GetMyReportDataset() As List(Of DataTable)

        ' The cache is cleared first, so the report reflects the database at call time.
        InvalidateCache()
        Dim lst As List(Of WHDInfo) = GetWHDInfoList.ToList

        ' Shreds the fresh list into a single DataTable; the returned list always holds exactly
        ' that one table.
        Dim shredder As New ObjectShredder(Of WHDInfo)()
        Dim tables As New List(Of DataTable)
        tables.Add(shredder.Shred(lst, Nothing, LoadOption.OverwriteChanges))

        Dim dts As List(Of DataTable) = tables
        Return dts

    End Function

#Region " Constructor "

    Private Sub New()
        ' Captures the context's BE code for DataPortal_Fetch to filter by and for later staleness
        ' checks in GetWHDInfoList and GetWHDDic.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Never returns Nothing: an unknown code yields an empty record carrying pCode, because
    ''' ContainsCode resets RetInfo either way.
    ''' </summary>
    Public Shared Function GetWHDInfo(ByVal pCode As String) As WHDInfo
        Dim RetInfo As WHDInfo = WHDInfo.EmptyWHDInfo((pCode))
        ContainsCode(pCode, RetInfo)
        Return RetInfo
    End Function


    ''' <summary>
    ''' An unknown code gives an empty description rather than an error.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pCode As String) As String
        Dim RetInfo As WHDInfo = GetWHDInfo(pCode)
        Return RetInfo.Description
    End Function


    Public Shared Function GetWHDInfoList() As WHDInfoList
        ' Reloads when nothing is cached or the BE code has changed since the last load, and drops
        ' the dictionary so it is rebuilt from the new list.
        If _list Is Nothing Or Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode() Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
            _list = DataPortal.Fetch(Of WHDInfoList)(New FilterCriteria())
            _whdDic = Nothing
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Forces the next list or dictionary access to refetch; _DTB is left as it is.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _whdDic = Nothing
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive key match on the stored code, whose trailing spaces were trimmed at
    ''' load. RetInfo is always reset, either to the matching record or to an empty record carrying
    ''' pCode.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As WHDInfo = Nothing) As Boolean
        RetInfo = WHDInfo.EmptyWHDInfo(pCode)
        If Not GetWHDDic.ContainsKey(pCode) Then
            Return False
        Else
            RetInfo = GetWHDDic()(pCode)
            Return True
        End If
    End Function

    'tim kiem live WF theo ma bo chung tu
    Public Shared Function ContainsLiveWF(ByVal pPbfCode As String, Optional ByRef RetInfo As WHDInfo = Nothing) As Boolean
        ' Returns the first record in list order whose form code matches exactly and whose
        ' IsSuspended is False. A record flagged 'C' still counts here, since only IsSuspended is
        ' checked; when nothing matches, RetInfo is left as an empty record.
        RetInfo = WHDInfo.EmptyWHDInfo()
        For Each itm As WHDInfo In GetWHDInfoList()
            If itm.PbfCode = pPbfCode AndAlso Not itm.IsSuspended Then
                RetInfo = itm
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' CSLA rule method: reads the property named in e from Target by late binding. An empty value
    ''' passes, and an unknown code fails with the NOSUCHITEM text formatted with the WHD label and
    ''' the value.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim value As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(value) Then
            Return True
        Else
            If ContainsCode(value) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("WHD"), value)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reached through DataPortal.Fetch; during the load the list is opened for adding and
    ''' list-change events are muted, and both are restored once every row is read.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        SyncLock _lockObj
            Me.RaiseListChangedEvents = False
            IsReadOnly = False
            Using cnn As New SqlConnection(Database.LanletecConnection)
                cnn.Open()
                Using cmm As SqlCommand = cnn.CreateSQLCommand
                    ' Rows are selected by the stored BE code and the 'WHD' tag; the order the
                    ' query returns them in becomes the list order used by ContainsLiveWF and
                    ' TransferOut.
                    cmm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@DTB AND VELVATIX_TB='WHD'</SqlText>.Value.Trim
                    cmm.Parameters.AddWithValue("@DTB", _DTB)
                    Using dr As New SafeDataReader(cmm.ExecuteReader)
                        While dr.Read
                            Dim newWHD As WHDInfo = WHDInfo.GetWHDInfo(dr)
                            Me.Add(newWHD)
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls GetWHDInfoList first, which may reload and clear the dictionary, then rebuilds the
    ''' dictionary from that list when it is missing or stale. Add throws on a repeated code, so
    ''' codes must be unique within a BE code.
    ''' </summary>
    Private Shared Function GetWHDDic() As Dictionary(Of String, WHDInfo)
        Dim list As WHDInfoList = GetWHDInfoList()
        If _whdDic Is Nothing OrElse Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode() Then
            _whdDic = New Dictionary(Of String, WHDInfo)
            For Each itm As WHDInfo In list
                _whdDic.Add(itm.Code, itm)
            Next
        End If
        Return _whdDic
    End Function

#End Region


#End Region

#Region " Nested Classes / Structures "


    ''' <summary>
    ''' Empty marker type that only selects this DataPortal_Fetch overload; the actual filter is the
    ''' shared BE code.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria


    End Class


#End Region

End Class

#End Region

End Namespace
