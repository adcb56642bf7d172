Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE

''' <summary>
''' Payment terms of the current business entity (reference rows of table code PTD.bfx), cached
''' until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class PTDInfoList
    Inherits ReadOnlyListBase(Of PTDInfoList, PTDInfo)

    ''' <summary>
    ''' Shared by all callers: one cached list and the entity code it was read for.
    ''' </summary>
    Private Shared _list As PTDInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetPTDInfoList() As PTDInfoList
        ' The list is re-read when it was invalidated or the current entity code differs from the
        ' cached one, so switching from one entity to another and back reads twice.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' _DTB is set before the fetch because DataPortal_Fetch filters rows on it.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PTDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown code gives the placeholder carrying only the code.</summary>
    Public Shared Function GetPTDInfo(ByVal pCode As String) As PTDInfo
        Dim info As PTDInfo = Nothing
        ' The Boolean result is ignored because info is filled either way, with the matching row
        ' or with the placeholder.
        ContainsCode(pCode, info)
        Return info
    End Function

    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As PTDInfo = Nothing) As Boolean
        ' Each call goes through GetPTDInfoList, so a lookup can trigger a database read when the
        ' cache is empty or the entity changed. The scan is linear and the first match wins.
        For Each info As PTDInfo In GetPTDInfoList()
            If info.CompareTo(pCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = PTDInfo.EmptyPTDInfo(pCode)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known payment term.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The property named by the rule is read by late binding, so the rule works on any object
        ' that exposes that property.
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        ' The message gets the localized list name as its first argument and the rejected value as
        ' its second.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PTD"), value)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are muted and the read-only flag is lifted so rows can be added; both are
        ' restored after loading.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = PTD.bfx
                Add(PTDInfo.GetPTDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
