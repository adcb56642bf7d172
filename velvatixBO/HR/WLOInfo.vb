' Provides read-only working-location records and a shared, per-business-entity cache of them.
' WLOInfoList fetches the rows for the current entity code through the CSLA data portal. It keeps
' the list and an id-keyed dictionary in shared fields and drops both when the entity code changes
' or InvalidateCache is called. WLOInfo wraps one row and serves it through IInfo and ITreeNode. A
' setting in HRBDInfo chooses how the parent is found: either by shortening the location's own id
' to the nearest existing prefix, or from AnalL0. Children are found by scanning the cached list
' under the same rule. Shared functions also provide CSLA validation rules, an XML export and a
' report DataTable.
Option Explicit On
Imports System.Xml.Serialization

Namespace HR

''' <summary>
''' Fields are set only by the row constructor or the shared factory methods, so an instance never
''' changes after creation apart from the cached HasChildren flag.
''' </summary>
<Serializable()> Public Class WLOInfo
    Inherits Csla.ReadOnlyBase(Of WLOInfo)
    Implements IComparable, velvatix.Helper.IInfo, velvatix.Helper.ITreeNode(Of WLOInfo)

    Private _wloId As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _lookup As String = String.Empty
    Private _closed As String = String.Empty
    Private _notes As String = String.Empty
    Private _site As String = String.Empty
    Private _department As String = String.Empty
    Private _teamId As String = String.Empty
    Private _groupId As String = String.Empty
    Private _glAccount1 As String = String.Empty
    Private _glAccount2 As String = String.Empty
    Private _glAccount3 As String = String.Empty
    Private _glAccount4 As String = String.Empty
    Private _glAccount5 As String = String.Empty
    Private _costCenter As String = String.Empty
    Private _analL0 As String = String.Empty
    Private _analL1 As String = String.Empty
    Private _analL2 As String = String.Empty
    Private _analL3 As String = String.Empty
    Private _analL4 As String = String.Empty
    Private _analL5 As String = String.Empty
    Private _analL6 As String = String.Empty
    Private _analL7 As String = String.Empty
    Private _analL8 As String = String.Empty
    Private _analL9 As String = String.Empty
    Private _updated As New Helper.SmartDate
    Private _updatedBy As String = String.Empty

    Public ReadOnly Property WloId() As String
        Get
            Return _wloId
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Closed() As String
        Get
            Return _closed
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    Public ReadOnly Property Site() As String
        Get
            Return _site
        End Get
    End Property

    Public ReadOnly Property Department() As String
        Get
            Return _department
        End Get
    End Property

    Public ReadOnly Property TeamId() As String
        Get
            Return _teamId
        End Get
    End Property

    Public ReadOnly Property GroupId() As String
        Get
            Return _groupId
        End Get
    End Property

    Public ReadOnly Property GlAccount1() As String
        Get
            Return _glAccount1
        End Get
    End Property

    Public ReadOnly Property GlAccount2() As String
        Get
            Return _glAccount2
        End Get
    End Property

    Public ReadOnly Property GlAccount3() As String
        Get
            Return _glAccount3
        End Get
    End Property

    Public ReadOnly Property GlAccount4() As String
        Get
            Return _glAccount4
        End Get
    End Property

    Public ReadOnly Property GlAccount5() As String
        Get
            Return _glAccount5
        End Get
    End Property

    Public ReadOnly Property CostCenter() As String
        Get
            Return _costCenter
        End Get
    End Property

    Public ReadOnly Property AnalL0() As String
        Get
            Return _analL0
        End Get
    End Property

    Public ReadOnly Property AnalL1() As String
        Get
            Return _analL1
        End Get
    End Property

    Public ReadOnly Property AnalL2() As String
        Get
            Return _analL2
        End Get
    End Property

    Public ReadOnly Property AnalL3() As String
        Get
            Return _analL3
        End Get
    End Property

    Public ReadOnly Property AnalL4() As String
        Get
            Return _analL4
        End Get
    End Property

    Public ReadOnly Property AnalL5() As String
        Get
            Return _analL5
        End Get
    End Property

    Public ReadOnly Property AnalL6() As String
        Get
            Return _analL6
        End Get
    End Property

    Public ReadOnly Property AnalL7() As String
        Get
            Return _analL7
        End Get
    End Property

    Public ReadOnly Property AnalL8() As String
        Get
            Return _analL8
        End Get
    End Property

    Public ReadOnly Property AnalL9() As String
        Get
            Return _analL9
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' Supplies the location id as this object's CSLA identity value.
        Return _wloId
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' Only the argument's ToString text is used, so any object can be compared. Both sides are
        ' trimmed and compared with VB string operators, so the outcome follows the project's
        ' Option Compare setting; for example, "0102" against "01" returns 1.
        Dim str As String = IDObject.ToString()
        Dim Temp As String = str.Trim()
        If _wloId.Trim() < Temp Then
            Return -1
        ElseIf _wloId.Trim() > Temp Then
            Return 1
        Else
            Return 0
        End If
    End Function

#Region "IInfo"

    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _wloId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public Sub InvalidateCache()
        WLOInfoList.InvalidateCache()
    End Sub

    Public ReadOnly Property Status() As Byte 'Live, Closed, Suspended
        Get
            ' The flag is trimmed and uppercased first, so " c" and "y" both give 1. A blank value
            ' or any other letter gives 0.
            Select Case _closed.Trim.ToUpper
                Case "S" : Return 2
                Case "C", "Y" : Return 1
                Case Else : Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property ParentWloId() As String
        Get
            'Determine ParentId if Level Up by Code (Default False) 
            If HRBDInfo.GetHRBDInfo().WloDiscoverHierarchyByCode Then

                ' An empty id has no parent, so IsRoot reports such an instance as a root.
                If String.IsNullOrEmpty(_wloId) Then Return String.Empty

                'string put together an code lenghts not define and will depends of top level WLO Length
                'eg. All wlo code length should be 6. Then first level will be 2 and second 4 and third 6
                'eg. wlo record with 4 level. 2 characters for every level first two character 01 cus first level
                'and the same for other level. the 2 secon charaters for second level 02 and third level 03 and so on. 
                Dim wloCode As String = _wloId.Trim

                'Iterate backwards. to increment performance
                For index As Integer = 0 To wloCode.Length - 1
                    ' Each pass drops the last character and returns the first shorter code found
                    ' in the cached list. For example, "010203" tries "01020" and then "0102". If
                    ' no prefix exists, the code ends up empty and the item counts as a root.
                    wloCode = System.Text.RegularExpressions.Regex.Replace(wloCode, ".{1}$", String.Empty)
                    If WLOInfoList.ContainsCode(wloCode) Then Return wloCode
                Next

                Return wloCode
            Else
                'Else determined by the WLO hierarchy defined by analytical level
                Return _analL0
            End If
        End Get
    End Property

    Public ReadOnly Property Level() As Integer
        Get
            If String.IsNullOrEmpty(_wloId) Then Return 0
            ' Level is the trimmed id length, not a depth count: "0102" gives 4 and an empty id
            ' gives 0.
            Return _wloId.Trim().Length()
        End Get
    End Property

#End Region

    Friend Shared Function GetWLOInfo(ByVal dr As velvatix_HR_WLO) As WLOInfo
        ' Called by the list fetch to wrap each data row.
        Return New WLOInfo(dr)
    End Function

    Public Shared Function MyWloId() As WLOInfo
        ' Pseudo-entry for workflow lists. Its id is a marker text rather than a stored location,
        ' and its description is localized through SatResourceProxy.
        Dim Info As New WLOInfo
        With Info
            ._wloId = "<MyLOC>"
            ._descriptn = Helper.SatResourceProxy.ResStr("My working location")
        End With
        Return Info
    End Function

    Public Shared Function MyUpperLevel() As WLOInfo
        Dim Info As New WLOInfo
        With Info
            ._wloId = "<UP>"
            ._descriptn = Helper.SatResourceProxy.ResStr("My upper level of management")
        End With
        Return Info
    End Function

    ''' <summary>
    ''' Create an Empty instance
    ''' </summary>
    ''' <param name="pWloId">The WloId (optional)</param>
    ''' <returns>WLOInfo instance</returns>
    Public Shared Function EmptyWLOInfo(Optional ByVal pWloId As String = "") As WLOInfo
        Dim info As New WLOInfo
        With info
            ' All other fields keep their empty defaults, so Description on such an instance is an
            ' empty string.
            ._wloId = pWloId
        End With
        Return info
    End Function

    Private Sub New(ByVal _row As velvatix_HR_WLO)
        ' Every text column is trimmed except CLOSED, which Status trims when read, and UPDATED,
        ' which is handed to the SmartDate's Text.
        _wloId = _row.WLO_ID.Trim
        _descriptn = _row.DESCRIPTN.Trim
        _lookup = _row.LOOKUP.Trim
        _closed = _row.CLOSED
        _notes = _row.NOTES.Trim
        _site = _row.SITE.Trim
        _department = _row.DEPARTMENT.Trim
        _teamId = _row.TEAM_ID.Trim
        _groupId = _row.GROUP_ID.Trim
        _glAccount1 = _row.GL_ACCOUNT1.Trim
        _glAccount2 = _row.GL_ACCOUNT2.Trim
        _glAccount3 = _row.GL_ACCOUNT3.Trim
        _glAccount4 = _row.GL_ACCOUNT4.Trim
        _glAccount5 = _row.GL_ACCOUNT5.Trim
        _costCenter = _row.COST_CENTER.Trim
        _analL0 = _row.ANAL_L0.Trim
        _analL1 = _row.ANAL_L1.Trim
        _analL2 = _row.ANAL_L2.Trim
        _analL3 = _row.ANAL_L3.Trim
        _analL4 = _row.ANAL_L4.Trim
        _analL5 = _row.ANAL_L5.Trim
        _analL6 = _row.ANAL_L6.Trim
        _analL7 = _row.ANAL_L7.Trim
        _analL8 = _row.ANAL_L8.Trim
        _analL9 = _row.ANAL_L9.Trim
        _updated.Text = _row.UPDATED
        _updatedBy = _row.UPDATED_BY.Trim

    End Sub

    ''' <summary>
    ''' Used only by the shared factory methods, which fill the fields they need.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "ITreeNode"

    Public ReadOnly Property IsRoot() As Boolean Implements Helper.ITreeNode(Of WLOInfo).IsRoot
        Get
            ' Under code discovery, a node is a root exactly when no shorter prefix of its id
            ' exists in the cached list.
            Return String.IsNullOrEmpty(ParentWloId)
        End Get
    End Property

    Private _hasChildren As Boolean?
    Public ReadOnly Property HasChildren() As Boolean Implements Helper.ITreeNode(Of WLOInfo).HasChildren
        Get
            ' Computed on first read and kept for this instance's lifetime. InvalidateCache does
            ' not reset it, but the list fetched afterwards is made of new instances.
            If Not _hasChildren.HasValue Then _hasChildren = (MyChildren.Count > 0)
            Return _hasChildren.Value
        End Get
    End Property

    Public Function MyChildren() As System.Collections.Generic.List(Of WLOInfo) Implements Helper.ITreeNode(Of WLOInfo).MyChildren

        ' The same HRBDInfo switch as ParentWloId chooses the strategy, so parent and children
        ' always follow one hierarchy rule.
        If HRBDInfo.GetHRBDInfo().WloDiscoverHierarchyByCode Then Return MyChildrenByCode()
        'else return by wlo anal l0 field
        Return GetMyDecendants()

    End Function

    Private Function GetMyDecendants() As System.Collections.Generic.List(Of WLOInfo)
        ' Scans the whole cached list and keeps items whose ParentWloId equals this id, so only
        ' direct children are returned. Under the AnalL0 rule these are the items whose AnalL0
        ' holds this id.
        Dim ListOut As New List(Of WLOInfo)
        For Each CurObj As WLOInfo In WLOInfoList.GetWLOInfoList
            If CurObj.ParentWloId = Me.WloId Then
                ListOut.Add(CurObj)
            End If
        Next

        Return ListOut
    End Function

    Private Function MyChildrenByCode() As System.Collections.Generic.List(Of WLOInfo)

        ' The prefix filter narrows the candidates, and the parent check then keeps only direct
        ' children. For "01", "0102" is kept; "010203" is dropped when "0102" exists but kept when
        ' it does not.
        Dim Children As List(Of WLOInfo) = WLOInfoList.GetWLOInfoList.Where(Function(info) info.WloId.StartsWith(_wloId) AndAlso Not info.WloId.Equals(_wloId)).ToList
        Dim Ret As New Generic.List(Of WLOInfo)

        For Each CurChild In Children
            If CurChild.ParentWloId = _wloId Then
                Ret.Add(CurChild)
            End If
        Next

        Return Ret

    End Function

    Public ReadOnly Property Text() As String Implements Helper.ITreeNode(Of WLOInfo).Text
        Get
            ' Tree label such as "0102 - Sales", built from the id and the description.
            Return String.Format("{0} - {1}", _wloId, _descriptn)
        End Get
    End Property


    Public ReadOnly Property ToolTips() As String Implements Helper.ITreeNode(Of BO.HR.WLOInfo).ToolTips
        Get
            Return _descriptn
        End Get
    End Property

#End Region

End Class

''' <summary>
''' The shared fields form one cache per business entity. _DTB records the entity code the cached
''' list was fetched for, and the accessors compare it with the current context code before using
''' _list or _wloDic.
''' </summary>
<Serializable()> Public Class WLOInfoList
    Inherits Csla.ReadOnlyListBase(Of WLOInfoList, WLOInfo)

#Region "Static Component"

    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Serializes refetches in GetWLOInfoList.
    ''' </summary>
    Private Shared _lockObj As New Object()

    Private Const _SUNTB As String = ""
    Private Shared _list As WLOInfoList
    Private Shared _wloDic As Dictionary(Of String, WLOInfo)

#End Region

#Region "TransferOut"

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        ' Exports a range of locations to an XML file and returns how many rows were written. The
        ' DataTable is named after the full WLO type name.
        Dim dt As New DataTable(GetType(WLO).ToString)
        Dim oa As New Csla.Data.ObjectAdapter

        'fill dataset
        For Each CurItem In WLOInfoList.GetWLOInfoList()
            ' Bounds are inclusive and compared as strings, so a range of "01" to "02" also takes
            ' "015" but not "03".
            If CurItem.Code >= Code_From AndAlso CurItem.Code <= Code_To Then
                ' Each selected id is loaded as a WLO business object, and ObjectAdapter appends
                ' one row holding its public properties.
                oa.Fill(dt, WLO.GetBO(CurItem.ToString))
            End If
        Next
        'remove unwanted cols
        Try
            ' These columns come from CSLA state properties. Removal stops at the first exception,
            ' which is ignored, and any remaining columns are kept.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        'change mapping type
        For Each dc As DataColumn In dt.Columns
            ' With attribute mapping, each record is written as one XML element carrying its
            ' values as attributes.
            dc.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)

        Return dt.Rows.Count

    End Function

#End Region

#Region " Reporting Methods "

    ''' <summary>
    ''' Methode du module de: [Working Locations] et permet d'avoir le Dataset du List entier
    ''' </summary>
    ''' <returns>Dataset</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)

        ' Dropping the cache first makes the report read current database rows instead of the
        ' cached list.
        InvalidateCache()

        With WLOInfoList.GetWLOInfoList.ToList()
            Dim oShredder As New ObjectShredder(Of WLOInfo)()
            Dim oDs As List(Of DataTable) = New List(Of DataTable)
            ' ObjectShredder turns the WLOInfo list into one DataTable, so the returned list
            ' always holds exactly one table.
            oDs.Add(oShredder.Shred(.ToList(), Nothing, LoadOption.OverwriteChanges))

            Return oDs
        End With
    End Function

#End Region

#Region " Business Methods "

    Private Sub New()
        ' Reached when the data portal creates the list. It stamps _DTB with the current entity
        ' code, which DataPortal_Fetch filters on.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    Public Shared Function GetWLOInfo(ByVal pWloId As String) As WLOInfo
        ' Starts from an empty instance carrying the requested id, so an unknown id yields that
        ' placeholder rather than Nothing. ContainsCode replaces it on a hit.
        Dim Info As WLOInfo = WLOInfo.EmptyWLOInfo(pWloId)
        ContainsCode(pWloId, Info)
        Return Info
    End Function

    ''' <summary>
    ''' Get Description from pWloId
    ''' </summary>
    ''' <param name="pWloId">Id of pWloId</param>
    ''' <returns>Name</returns>
    Public Shared Function GetDescription(ByVal pWloId As String) As String
        ' An unknown id therefore gives an empty string.
        Return GetWLOInfo(pWloId).Description
    End Function

    Public Shared Function GetWLOInfoList_ForWorkFlow() As List(Of WLOInfo)
        Dim List As List(Of WLOInfo) = WLOInfoList.GetWLOInfoList.ToList

        ' ToList copies the cached list, which stays unchanged. After both inserts at index 0 the
        ' order is "<UP>", "<MyLOC>", then the fetched locations.
        List.Insert(0, WLOInfo.MyWloId)
        List.Insert(0, WLOInfo.MyUpperLevel)

        Return List
    End Function

    Public Shared Function GetWLOInfoList() As WLOInfoList

        ' Refetches when nothing is cached or the context entity code differs from the one the
        ' cache was fetched for. The dictionary is cleared so GetWLODic rebuilds it from the new
        ' list.
        If _list Is Nothing Or _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then
            SyncLock _lockObj
                _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
                _list = Csla.DataPortal.Fetch(Of WLOInfoList)(New FilterCriteria)
                _wloDic = Nothing
            End SyncLock
        End If

        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' The next GetWLOInfoList, ContainsCode or GetWLODic call reloads from the database.
        _list = Nothing
        _wloDic = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pWloId As String, Optional ByRef RetInfo As WLOInfo = Nothing) As Boolean
        ' A change of entity is detected here too, so a lookup never reads another entity's
        ' dictionary.
        If Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode() Then InvalidateCache()
        ' RetInfo is always set, to the empty placeholder on a miss. Keys are trimmed ids matched
        ' exactly and case-sensitively, so " 0102" misses.
        RetInfo = WLOInfo.EmptyWLOInfo(pWloId)
        If GetWLODic.ContainsKey(pWloId) Then
            RetInfo = GetWLODic(pWloId)
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' CSLA validation rule: the checked property is read by name, and an empty value passes.
        ' An unknown id fails with a localized NOSUCHITEM message naming the WLO label and the id.
        Dim wloId As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(wloId) Then Return True
        If WLOInfoList.ContainsCode(wloId) Then Return True
        e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("WLO"), wloId)
        Return False
    End Function

    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Stricter rule: the id must exist and have Status 0. Closed and suspended ids get their
        ' own localized messages, and unknown ids reach the final False after the NOSUCHITEM
        ' message is set.
        Dim wloId As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(wloId) Then Return True
        Dim Info As WLOInfo = Nothing
        If WLOInfoList.ContainsCode(wloId, Info) Then
            Select Case Info.Status
                Case 1 '"C", "Y"
                    e.Description = String.Format(Helper.SatResourceProxy.ResStr("CLOSED"), _
                        Helper.SatResourceProxy.ResStr("WLO"), wloId)
                    Return False
                Case 2 '"S"
                    e.Description = String.Format(Helper.SatResourceProxy.ResStr("SUSPENDED"), _
                        Helper.SatResourceProxy.ResStr("WLO"), wloId)
                    Return False
                Case Else
                    Return True
            End Select
        Else
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("WLO"), wloId)
        End If
        Return False
    End Function

#End Region

#Region "Data Access"

    <Serializable()> Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Change events are muted and the read-only lock is lifted only while rows are added; both
        ' are restored afterwards so callers receive a locked list.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext()

            ' Only rows whose DTB column equals the entity code in _DTB are loaded.
            Dim q As IQueryable(Of velvatix_HR_WLO) = ctx.DataContext.velvatix_HR_WLOs.Where(Function(_WLO) _WLO.DTB = _DTB)

            For Each data As velvatix_HR_WLO In q
                Dim bo As WLOInfo = WLOInfo.GetWLOInfo(data)
                Me.Add(bo)
            Next
        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

    Private Shared Function GetWLODic() As Dictionary(Of String, WLOInfo)

        ' Copying the shared field into a local keeps this call working on one dictionary even if
        ' InvalidateCache clears the field in the meantime.
        Dim dic As Dictionary(Of String, WLOInfo) = _wloDic
        If dic Is Nothing OrElse Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode() Then

            Dim oList As WLOInfoList = WLOInfoList.GetWLOInfoList
            ' Dictionary.Add throws ArgumentException on a repeated key, so location ids must be
            ' unique within an entity's list.
            dic = New Dictionary(Of String, WLOInfo)
            For Each Item As WLOInfo In oList
                dic.Add(Item.Code, Item)
            Next
            _wloDic = dic

        End If

        Return dic

    End Function

#End Region

End Class

End Namespace
