Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Namespace LA
''' <summary>Journal types of the current business entity, cached until the entity changes or
''' InvalidateCache is called.</summary>
<Serializable()> _
Public Class JDInfoList
    Inherits ReadOnlyListBase(Of JDInfoList, JDInfo)

    ''' <summary>
    ''' Shared by every caller in the process: a single list is cached together with the entity code
    ''' it was loaded for.
    ''' </summary>
    Private Shared _list As JDInfoList
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' The lock serialises the fetches, but readers that find a valid cache return _list without
    ''' taking it.
    ''' </summary>
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetJDInfoList() As JDInfoList
        ' The list is reloaded when nothing is cached or when the current entity differs from
        ' _DTB. Only one list is kept, so switching from entity A to B and back to A fetches
        ' twice.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB is set before the fetch because DataPortal_Fetch filters its rows by this
                ' shared value.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of JDInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' _DTB is left as it is. The next GetJDInfoList finds no list and reloads it for whichever
        ' entity is current then.
        _list = Nothing
    End Sub

    ''' <summary>RetInfo is the type, or an empty one carrying the code.</summary>
    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As JDInfo) As Boolean
        ' Nothing is treated as empty and the input is trimmed. It is then compared exactly, case
        ' included, with the trimmed KEY_FIELDS codes, so "ab" does not find "AB".
        Code = If(Code, String.Empty).Trim
        For Each info As JDInfo In GetJDInfoList()
            If info.Code = Code Then
                RetInfo = info
                Return True
            End If
        Next
        ' An unknown code still yields an object, so callers can read Description or Conversion
        ' without checking for Nothing.
        RetInfo = JDInfo.EmptyJDInfo(Code)
        Return False
    End Function

    Public Shared Function GetJDInfo(ByVal Code As String) As JDInfo
        Dim info As JDInfo = Nothing
        ' The Boolean result is ignored, so this never returns Nothing: an unknown code gives an
        ' empty JDInfo that carries the code.
        ContainsCode(Code, info)
        Return info
    End Function

    Public Shared Function GetDescription(ByVal Code As String) As String
        Return GetJDInfo(Code).Description
    End Function

    ''' <summary>Rule: an empty type passes, a given one must exist.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' The property is read by name through late binding, so the rule fits any object with a
        ' string property named in the rule arguments.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(code) Then Return True
        ' Nothing is passed for RetInfo because only whether the code exists matters here.
        If ContainsCode(code, Nothing) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("JD"), code)
        Return False
    End Function

    ''' <summary>Rule: like ContainsCode, and the type must be open to the user's data-access
    ''' group.</summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(code) Then Return True
        Dim info As JDInfo = Nothing
        ' An unknown code fails without the access check. A known code fails when DAG.CanAccess
        ' rejects its data-access group, and both failures give the same NOSUCHITEM message.
        If ContainsCode(code, info) AndAlso DAG.CanAccess(info.DataAccessGroup) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("JD"), code)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List-change events are off and the list is writable only while the rows are added. Both
        ' are restored at the end, so callers get a locked list.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Only rows of the entity held in _DTB and of the journal-type table are read, ordered
            ' by KEY_FIELDS, so the cached list and the ContainsCode scan follow code order.
            For Each row As SSRFMSC In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = JD._SUNTB Order By r.KEY_FIELDS
                Add(JDInfo.GetJDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
