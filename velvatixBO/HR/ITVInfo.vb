' Read-only interview records for an HR module are loaded for the current business entity, cached
' in shared fields and served as lookups, filtered views, exports and DataTables. ITVInfo holds
' one interview and presents its dates as year-month-day text and its numbers as text. ITVInfoList
' fetches every interview row whose DTB matches the entity code in _DTB through the CSLA data
' portal, keeps the result in a lock-guarded shared list, and builds a shared dictionary keyed by
' line number on top of it. When velvatixContext.CurrentBECode differs from _DTB, both caches are
' dropped and rebuilt on next use. The list also filters by the current user's employee code,
' writes line-number ranges to XML and supplies worksheet metadata.
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace HR

<Serializable()> Partial Public Class ITVInfo
    Inherits Csla.ReadOnlyBase(Of ITVInfo)
    Implements IComparable, velvatix.Helper.IInfo, IDocLink
#Region " Business Method "
    ''' <summary>
    ''' The record's identity: GetIdValue returns it, CompareTo orders by it, and its string form
    ''' (Code) is the key in the shared lookup dictionary.
    ''' </summary>
    Private _lineNo As Integer

Public ReadOnly Property LineNo() As Integer
    Get

        Return _lineNo

    End Get
End Property

Private _ivType As String

Public ReadOnly Property IvType() As String
    Get

        Return _ivType

    End Get
End Property

Private _applyTo As String

Public ReadOnly Property ApplyTo() As String
    Get

        Return _applyTo

    End Get
End Property

Private _cddCode As String

Public ReadOnly Property CddCode() As String
    Get

        Return _cddCode

    End Get
End Property

Private _ivDate As SmartDate

''' <summary>
''' Formats with a fixed year-month-day pattern so the text sorts and compares the same way
''' everywhere; LookUp returns this string.
''' </summary>
Public ReadOnly Property IvDate() As String
    Get

        Return _ivDate.ToString("yyyy-MM-dd")

    End Get
End Property

Private _ivTime As String

Public ReadOnly Property IvTime() As String
    Get

        Return _ivTime

    End Get
End Property

Private _ivPlace As String

Public ReadOnly Property IvPlace() As String
    Get

        Return _ivPlace

    End Get
End Property

Private _interviewer As String

Public ReadOnly Property Interviewer() As String

    Get

        Return _interviewer

    End Get
End Property

''' <summary>
''' Resolves the stored employee code to a name through EMPInfoList on every read; nothing is kept
''' on this object.
''' </summary>
Public ReadOnly Property InterviewerName() As String

    Get

        Return EMPInfoList.GetDescription(_interviewer)

    End Get
End Property

''' <summary>
''' Resolves the candidate code through CDDInfoList on every read; Description returns this value.
''' </summary>
Public ReadOnly Property CddName() As String

    Get

        Return CDDInfoList.GetDescription(_cddCode)

    End Get
End Property
Private _notes As String

Public ReadOnly Property Notes() As String
    Get

        Return _notes

    End Get
End Property

Private _ivStatus As String

Public ReadOnly Property IvStatus() As String
    Get

        Return _ivStatus

    End Get
End Property

Private _summary As String

Public ReadOnly Property Summary() As String
    Get

        Return _summary

    End Get
End Property

Private _rate As SmartFloat

Public ReadOnly Property Rate() As String
    Get

        Return _rate.Text

    End Get
End Property

Private _extDesc1 As String

Public ReadOnly Property ExtDesc1() As String
    Get

        Return _extDesc1

    End Get
End Property

Private _extDesc2 As String

Public ReadOnly Property ExtDesc2() As String
    Get

        Return _extDesc2

    End Get
End Property

Private _extDesc3 As String

Public ReadOnly Property ExtDesc3() As String
    Get

        Return _extDesc3

    End Get
End Property

Private _extDesc4 As String

Public ReadOnly Property ExtDesc4() As String
    Get

        Return _extDesc4

    End Get
End Property

Private _value1 As SmartFloat

Public ReadOnly Property Value1() As String
    Get

        Return _value1.Text

    End Get
End Property

Private _value2 As SmartFloat

Public ReadOnly Property Value2() As String
    Get

        Return _value2.Text

    End Get
End Property

Private _value3 As SmartFloat

Public ReadOnly Property Value3() As String
    Get

        Return _value3.Text

    End Get
End Property

Private _value4 As SmartFloat

Public ReadOnly Property Value4() As String
    Get

        Return _value4.Text

    End Get
End Property

Private _extDate1 As SmartDate

Public ReadOnly Property ExtDate1() As String
    Get

        Return _extDate1.ToString("yyyy-MM-dd")

    End Get
End Property

Private _extDate2 As SmartDate

Public ReadOnly Property ExtDate2() As String
    Get

        Return _extDate2.ToString("yyyy-MM-dd")

    End Get
End Property

Private _extDate3 As SmartDate

Public ReadOnly Property ExtDate3() As String
    Get

        Return _extDate3.ToString("yyyy-MM-dd")

    End Get
End Property

Private _extDate4 As SmartDate

Public ReadOnly Property ExtDate4() As String
    Get

        Return _extDate4.ToString("yyyy-MM-dd")

    End Get
End Property

Private _updated As SmartDate

''' <summary>
''' Uses the SmartDate's own Text format, unlike the other date properties, which use a fixed
''' pattern.
''' </summary>
Public ReadOnly Property Updated() As String
    Get

        Return _updated.Text

    End Get
End Property

Private _updatedBy As String

Public ReadOnly Property UpdatedBy() As String
    Get

        Return _updatedBy

    End Get
End Property

''' <summary>
''' Gives CSLA the line number as the object's identity.
''' </summary>
Protected Overrides Function GetIdValue() As Object

    Return _lineNo

End Function

Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

    Dim IDObjAsString As String = Nz(IDObject.ToString(), 0)
    Dim otherLineNo As Integer = CType(IDObjAsString.Trim(), Integer)

    If _lineNo < otherLineNo Then
        Return -1
    ElseIf _lineNo > otherLineNo Then
        Return 1
    Else
        Return 0
    End If

End Function

#End Region

#Region " Factory Method "

    ''' <summary>
    ''' Wraps one data row; DataPortal_Fetch calls this for each fetched row.
    ''' </summary>
    Friend Shared Function GetITVInfo(ByVal dr As velvatix_HR_INTERVIEW) As ITVInfo

        Return New ITVInfo(dr)

    End Function

    ''' <summary>
    ''' Placeholder with only the line number set, so the lookups can hand back an object rather
    ''' than Nothing when a line number is unknown.
    ''' </summary>
    Public Shared Function EmptyITVInfo(Optional ByVal pLineNo As Integer = 0) As ITVInfo

        Dim newITVInfo As New ITVInfo()
        With newITVInfo
            ._lineNo = pLineNo
        End With
        Return newITVInfo

    End Function

#End Region

#Region "IInfo"

    ''' <summary>
    ''' Line number as text; GetITVDic uses this string as the dictionary key.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code

        Get

            Return _lineNo

        End Get

    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp

        Get

            Return IvDate

        End Get

    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description

        Get

            Return CddName

        End Get

    End Property

#End Region
#Region " Refresh cache after amend "
    ''' <summary>
    ''' Clears the shared list and dictionary so that readers fetch again after an amendment.
    ''' </summary>
    Public Sub InvalidateCache()

        ITVInfoList.InvalidateCache()

    End Sub
#End Region

    ''' <summary>
    ''' Builds "type#candidate code", so the document link points at the candidate record the
    ''' interview belongs to, not at the interview itself.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

        Return String.Format("{0}#{1}", Get_TransType(), _cddCode)

    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType

        ' The transaction type is the CDD type's name passed through Leaf.
        Return GetType(CDD).ToString.Leaf()

    End Function

End Class

<Serializable()> Public Class ITVInfoList
    Inherits Csla.ReadOnlyListBase(Of ITVInfoList, ITVInfo)
    Implements IQueryWorkSheet
    ''' <summary>
    ''' Ordered by line number, interviews then feed the lookups, user views and exports.
    ''' </summary>
    Private Const _SUNTB As String = ""
    ''' <summary>
    ''' Business entity code the cached list was loaded for; it is compared with CurrentBECode to
    ''' detect a switch, and DataPortal_Fetch filters by it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Serializes the check-and-fetch in GetITVInfoList, so concurrent callers share one fetch of
    ''' _list.
    ''' </summary>
    Private Shared _lockObj As Object = New Object()
    Private Shared _list As ITVInfoList

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

#If IsolatedStorage = "Off" Then

        Dim listDt As DataTable = New DataTable(GetType(ITV).ToString)
        Dim adp As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        For Each itvItem As ITVInfo In GetITVInfoList()
            If itvItem.LineNo >= Val(Code_From) AndAlso itvItem.LineNo <= Val(Code_To) Then
                adp.Fill(listDt, ITV.GetBO(itvItem.ToString))
            End If
        Next

        ' The first Remove that throws ends the removals, and the export carries on with the
        ' columns that are left.
        Try

            listDt.Columns.Remove("IsNew")
            listDt.Columns.Remove("IsValid")
            listDt.Columns.Remove("IsSavable")
            listDt.Columns.Remove("IsDeleted")
            listDt.Columns.Remove("IsDirty")
            listDt.Columns.Remove("BrokenRulesCollection")

        Catch ex As Exception

        End Try

        ' Attribute mapping writes each row as one element with its values as attributes.
        For Each tmpCol As DataColumn In listDt.Columns

            tmpCol.ColumnMapping = MappingType.Attribute

        Next
        listDt.WriteXml(FileName)
        Return listDt.Rows.Count

#Else

        Return 0

#End If

    End Function
#If IsolatedStorage = "Off" Then

    ''' <summary>
    ''' Clears the cache first, so the report reflects the database rather than an older cached
    ''' list.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        Dim myItems As List(Of ITVInfo)
        Dim myData As ObjectShredder(Of ITVInfo)
        InvalidateCache()
        myItems = (From p In GetITVInfoList()).ToList

        myData = New ObjectShredder(Of ITVInfo)()
        Dim tempList As New List(Of DataTable)
        tempList.Add(myData.Shred(myItems, Nothing, Data.LoadOption.OverwriteChanges))
        Return tempList

    End Function
#End If

    ''' <summary>
    ''' Shreds this instance's current items into one table without fetching again.
    ''' </summary>
    Public Function GetDataset() As List(Of Data.DataTable)

        Dim myItems As List(Of ITVInfo) = (From p In Me).ToList
        Dim myData As New ObjectShredder(Of ITVInfo)
        Dim tempList As New List(Of DataTable)
        tempList.Add(myData.Shred(myItems, Nothing, Data.LoadOption.OverwriteChanges))
        Return tempList

    End Function

    ''' <summary>
    ''' Each construction, including the one the data portal makes for a fetch, overwrites the
    ''' shared _DTB; this is why the factories compare and invalidate before they construct.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode

    End Sub

#Region " Factory Method "
    ''' <summary>
    ''' Returns the cached interview for the line number, or the placeholder when none exists.
    ''' </summary>
    Public Shared Function GetITVInfo(ByVal pLineNo As Integer) As ITVInfo

        Dim returnObj As ITVInfo = ITVInfo.EmptyITVInfo(pLineNo)

        ContainsCode(pLineNo, returnObj)

        Return returnObj

    End Function
#End Region

#Region " Get SAT Description "

    ''' <summary>
    ''' For an unknown line number this is the placeholder's description, whose candidate code is
    ''' unset.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pLineNo As Integer) As String


        Return GetITVInfo(pLineNo).Description


    End Function

#End Region

#Region " Factory Method "

    Public Shared Function EmptyITVInfoList() As ITVInfoList

        If _DTB <> velvatixContext.CurrentBECode Then

            InvalidateCache()

        End If

        Return New ITVInfoList()

    End Function

    ''' <summary>
    ''' The check outside the lock clears the caches after an entity switch. Inside the lock, _DTB
    ''' is set before Fetch because DataPortal_Fetch filters by _DTB, so this order makes the fetch
    ''' load the new entity's rows.
    ''' </summary>
    Public Shared Function GetITVInfoList() As ITVInfoList

        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If

        Dim result As ITVInfoList
        SyncLock _lockObj
            result = _list
            If result Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                result = Csla.DataPortal.Fetch(Of ITVInfoList)(New FilterCriteria())
                _list = result
            End If
        End SyncLock

        Return result

    End Function

#End Region

#Region " My Factory Method "

    ''' <summary>
    ''' When the RecruitmentAdmin label is empty or equals the user's employee code, every interview
    ''' is returned. Otherwise only interviews whose trimmed Interviewer equals the code are
    ''' returned: with admin "E01" and user "E07", only rows whose Interviewer is "E07". The admin
    ''' comparison here is exact, without trimming.
    ''' </summary>
    Public Shared Function GetMyITVInfoList() As ITVInfoList

        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim returnList As New ITVInfoList()
        ' Change events are off and read-only is lifted while adding; both are restored before
        ' return.
        returnList.RaiseListChangedEvents = False
        returnList.IsReadOnly = False
        Dim lbl As HRLAB = HRLAB.GetLBL
        Dim ivOne As String = lbl.RecruitmentAdmin
        Dim empCode As String = UsrMan.ODInfoList.GetODInfo(velvatixContext.CurrentUserCode).EmplCode
        For Each ivInfo As ITVInfo In GetITVInfoList()
            If String.IsNullOrEmpty(ivOne) OrElse ivOne.Equals(empCode) Then
                returnList.Add(ivInfo)
            ElseIf ivInfo.Interviewer.Trim.Equals(empCode.Trim) Then
                returnList.Add(ivInfo)
            End If
        Next
        returnList.IsReadOnly = True
        returnList.RaiseListChangedEvents = True


        Return returnList

    End Function

    ''' <summary>
    ''' Uses the same visibility rule as GetMyITVInfoList, plus a candidate filter that an empty
    ''' pCddCode turns off. Here the admin comparison trims both sides and ignores case.
    ''' </summary>
    Public Shared Function GetMyITVInfoListByCandidate(ByVal pCddCode As String) As ITVInfoList

        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim returnList As New ITVInfoList()
        returnList.RaiseListChangedEvents = False
        returnList.IsReadOnly = False
        Dim lbl As HRLAB = HRLAB.GetLBL()
        Dim ivOne As String = lbl.RecruitmentAdmin
        Dim empCode As String = UsrMan.ODInfoList.GetODInfo(velvatixContext.CurrentUserCode).EmplCode
        For Each ivInfo As ITVInfo In GetITVInfoList()
            If String.IsNullOrEmpty(ivOne) OrElse empCode.Trim.Equals(ivOne.Trim, StringComparison.OrdinalIgnoreCase) Then
                If String.IsNullOrEmpty(pCddCode) OrElse ivInfo.CddCode.Trim.Equals(pCddCode.Trim) Then
                    returnList.Add(ivInfo)
                End If

            ElseIf ivInfo.Interviewer.Trim.Equals(empCode.Trim) AndAlso (String.IsNullOrEmpty(pCddCode) OrElse ivInfo.CddCode.Trim.Equals(pCddCode.Trim)) Then
                returnList.Add(ivInfo)
            End If
        Next
        returnList.IsReadOnly = True
        returnList.RaiseListChangedEvents = True


        Return returnList

    End Function

#End Region

#Region " Refresh cache after amend "

    ''' <summary>
    ''' After this call, the next GetITVInfoList fetches again and the next GetITVDic rebuilds from
    ''' that list.
    ''' </summary>
    Public Shared Sub InvalidateCache()

        _list = Nothing
        _itvDic = Nothing

    End Sub

#End Region

#Region " Contains Code "

    ''' <summary>
    ''' RetInfo is set to the placeholder first, so a caller always gets an object; it is replaced
    ''' by the cached entry on a hit. The Integer key is converted to the dictionary's String key,
    ''' so 12 matches "12".
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As ITVInfo = Nothing) As Boolean

        RetInfo = ITVInfo.EmptyITVInfo(pLineNo)
        If GetITVDic.ContainsKey(pLineNo) Then

            RetInfo = GetITVDic(pLineNo)
            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Validation rule: late binding reads the value of the property named by e.PropertyName into
    ''' PropName. An empty value passes. Otherwise the value is converted to an Integer and looked
    ''' up, and a miss sets the localized NOSUCHITEM message with the "ITV" label and the value.
    ''' Text that is not numeric makes the Integer assignment throw.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

        Const RULE_DESC As String = "NOSUCHITEM"

        Dim PropName As String = CallByName(Target, e.PropertyName, Microsoft.VisualBasic.CallType.Get)
        Dim Code As Integer
        Dim RetInfo As ITVInfo = Nothing

        If String.IsNullOrEmpty(PropName) Then

            Return True

        End If
        Code = PropName
        If ContainsCode(Code, RetInfo) Then

            Return True

        Else

            e.Description = String.Format(SatResourceProxy.ResStr(RULE_DESC), SatResourceProxy.ResStr("ITV"), PropName)

            Return False

        End If

    End Function

#End Region
#Region " Data Access "

#Region " Criteria "

    ''' <summary>
    ''' Carries no data; the entity filter comes from the shared _DTB.
    ''' </summary>
    <Serializable()> Private Class FilterCriteria
    End Class

#End Region

#Region " Fetch "

    ''' <summary>
    ''' Loads every interview row for _DTB. Read-only is lifted and change events are off during
    ''' loading, and both are restored at the end.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        RaiseListChangedEvents = False
        IsReadOnly = False

        Using dm As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext

            Dim ObjList = (From p In dm.DataContext.velvatix_HR_INTERVIEWs Where p.DTB = _DTB)
            For Each velvatixObj As velvatix_HR_INTERVIEW In ObjList
                Dim newObj As ITVInfo = ITVInfo.GetITVInfo(velvatixObj)
                Me.Add(newObj)
            Next

        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True


    End Sub
    Private Shared _itvDic As Dictionary(Of String, ITVInfo)
    ''' <summary>
    ''' Rebuilds when the dictionary is Nothing or the entity has changed, keyed by Code; two rows
    ''' with the same line number would make Add throw.
    ''' </summary>
    Private Shared Function GetITVDic() As Dictionary(Of String, ITVInfo)
        If _itvDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _itvDic = New Dictionary(Of String, ITVInfo)
            For Each itvObj As ITVInfo In GetITVInfoList()
                _itvDic.Add(itvObj.Code, itvObj)
            Next
        End If
        Return _itvDic
    End Function
#End Region

#End Region

#Region " Implement IQueryWorkSheet "

    ''' <summary>
    ''' "L" maps to "Lock"; every other shortcut goes to Action.CommandOf.
    ''' </summary>
    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf

        If shortcut = "L" Then

            Return "Lock"

        End If

        Return Action.CommandOf(shortcut)

    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn

        Return String.Empty

    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName

        Return "ITV"

    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName

        Return "Interviews"

    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands

        ' Commands offered on the worksheet, in this order, including PCMAction._Finish.
        Return New String() _
      {"Create", "Amend", "Delete", "|", PCMAction._Finish, "CancelInterview", _
      "|", "Document"}

    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName

        ' Name produced by the ToClassSchemaName extension on this list's type.
        Return Me.GetType.ToClassSchemaName

    End Function

    ''' <summary>
    ''' Returns 0 whatever zPostOption is, and changes nothing.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision

        Return 0

    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll


    End Sub

#End Region
End Class
End Namespace
