Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Namespace RE

''' <summary>
''' AR journal type (reference row of table code JD._SUNTB): the code in KEY_FIELDS, the settings
''' packed in PSM_DATA by the JD schema, read under the same field names JD uses.
''' </summary>
<Serializable()> _
Public Class JDInfo
    Inherits ReadOnlyBase(Of JDInfo)
    Implements IInfo

    Private _journalType As String = String.Empty
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' _journalName and _dag are Friend. JDInfoList.ContainsLiveCode reads _dag directly, because
    ''' no property exposes it.
    ''' </summary>
    Friend _journalName As String = String.Empty
    ''' <summary>
    ''' The array has ten elements, indexes 0 to 9. The constructor sets each one to empty, so NeedR
    ''' never calls Equals on Nothing.
    ''' </summary>
    Private _R(9) As String
    Private _sequenceCode As String = String.Empty
    Private _trefSequence As String = String.Empty
    Friend _dag As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _journalType
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _journalName
        End Get
    End Property

    Public ReadOnly Property SequenceCode() As String
        Get
            Return _sequenceCode
        End Get
    End Property

    Public ReadOnly Property TrefSequence() As String
        Get
            Return _trefSequence
        End Get
    End Property

    ''' <summary>True when one of the type's ten analysis slots (R0 to R9) names the category.</summary>
    Public Function NeedR(ByVal RCategory As String) As Boolean
        ' Without the blank check, an empty category would match every unset slot, because unset
        ' slots hold empty strings.
        RCategory = If(RCategory, String.Empty).Trim
        If RCategory = String.Empty Then Return False
        ' The comparison is ordinal and ignores case, so a slot holding "cost" matches "COST". The
        ' slots were already trimmed when loaded.
        Return _R.Any(Function(r) r.Equals(RCategory, StringComparison.OrdinalIgnoreCase))
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _journalType
    End Function

    Friend Shared Function EmptyJDInfo(ByVal code As String) As JDInfo
        ' Only the code is set. The slots stay empty from the constructor, so NeedR returns False
        ' for any category, and _dag stays empty.
        Return New JDInfo With {._journalType = If(code, String.Empty)}
    End Function

    ''' <summary>Same unpacking and trimming as JD.DataPortal_Fetch.</summary>
    Friend Shared Function GetJDInfo(ByVal row As velvatix_RFMSC) As JDInfo
        Dim info As New JDInfo
        ' PSM_DATA is right-trimmed once, and then each sub-field is also trimmed on both sides.
        Dim data As String = row.PSM_DATA.TrimEnd
        info._journalType = row.KEY_FIELDS.TrimEnd
        info._lookup = row.LOOKUP.TrimEnd
        info._journalName = ClassSchema(Of JD).GetSubData("_journalName", data).Trim
        For i As Integer = 0 To 9
            info._R(i) = ClassSchema(Of JD).GetSubData("_R" & i, data).Trim
        Next
        info._sequenceCode = ClassSchema(Of JD).GetSubData("_sequenceCode", data).Trim
        info._trefSequence = ClassSchema(Of JD).GetSubData("_trefSequence", data).Trim
        info._dag = ClassSchema(Of JD).GetSubData("_dag", data).Trim
        Return info
    End Function

    Private Sub New()
        For i As Integer = 0 To 9
            _R(i) = String.Empty
        Next
    End Sub

End Class

''' <summary>
''' AR journal types of the current business entity, cached until the entity changes or
''' InvalidateCache is called.
''' </summary>
<Serializable()> _
Public Class JDInfoList
    Inherits ReadOnlyListBase(Of JDInfoList, JDInfo)

    Private Shared _list As JDInfoList
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' The constructor is private, so instances come only from GetJDInfoList through the data
    ''' portal.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetJDInfoList() As JDInfoList
        ' _DTB is set before the fetch because DataPortal_Fetch filters rows on it. Setting it
        ' afterwards would load the previous entity's types.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of JDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the type, or an empty one carrying the code.</summary>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As JDInfo = Nothing) As Boolean
        ' Nothing becomes empty, and the trimmed code must equal a loaded code exactly.
        Code = If(Code, String.Empty).Trim
        For Each info As JDInfo In GetJDInfoList()
            If info.Code = Code Then
                RetInfo = info
                Return True
            End If
        Next
        ' A miss still returns a JDInfo carrying the trimmed code, never Nothing.
        RetInfo = JDInfo.EmptyJDInfo(Code)
        Return False
    End Function

    Public Shared Function GetJDInfo(ByVal Code As String) As JDInfo
        Dim info As JDInfo = Nothing
        ' The Boolean result is dropped, so an unknown code gives an empty JDInfo whose only
        ' non-empty field can be the code.
        ContainsCode(Code, info)
        Return info
    End Function

    ''' <summary>Rule: an empty type passes; a given one must exist and be open to the user's data-access group.</summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' A code of only spaces is not empty here. ContainsCode trims it and then searches for an
        ' empty code.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(code) Then Return True
        Dim info As JDInfo = Nothing
        ' A type that exists but is closed to the user's group gets the same NOSUCHITEM message as
        ' a missing one.
        If ContainsCode(code, info) AndAlso DAG.CanAccess(info._dag) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("JD"), code)
        Return False
    End Function

    ''' <summary>
    ''' The criteria class is empty. It only selects this DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Notifications are off and the list is writable only while rows are added, and both are
        ' restored after the query.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows for the cached entity and the JD table code are loaded, ordered by
            ' KEY_FIELDS, so the list is sorted by code.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = JD._SUNTB Order By r.KEY_FIELDS
                Add(JDInfo.GetJDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
