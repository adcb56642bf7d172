Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace EAM

''' <summary>
''' Work order types of the current business entity (reference rows of table code WOT.WOTType),
''' cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class WOTInfoList
    Inherits ReadOnlyListBase(Of WOTInfoList, WOTInfo)

    ''' <summary>
    ''' The cache and its entity code are shared by every caller in the process.
    ''' </summary>
    Private Shared _list As WOTInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetWOTInfoList() As WOTInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' _DTB is set before the fetch because the query filters reference rows on it.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of WOTInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown type gives the placeholder carrying only the code.</summary>
    Public Shared Function GetWOTInfo(ByVal pWoType As String) As WOTInfo
        Dim info As WOTInfo = Nothing
        ' The returned value is whatever ContainsCode puts into the ByRef argument: the match or
        ' the placeholder.
        ContainsCode(pWoType, info)
        Return info
    End Function

    Public Shared Function ContainsCode(ByVal pWoType As String, Optional ByRef RetInfo As WOTInfo = Nothing) As Boolean
        ' The cached list is scanned in order, and the first entry whose CompareTo returns 0 is
        ' taken.
        For Each info As WOTInfo In GetWOTInfoList()
            If info.CompareTo(pWoType) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' When nothing matches, RetInfo still receives EmptyWOTInfo(pWoType) rather than staying
        ' Nothing.
        RetInfo = WOTInfo.EmptyWOTInfo(pWoType)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known type.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The rule reads the checked property by name through late binding, so it works on any
        ' target that has that property.
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        ' The message is the localized NOSUCHITEM text, filled with the WOT label and the rejected
        ' value.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("WOT"), value)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        ' The list is opened for loading here and locked again after the last row.
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = WOT.WOTType
                Add(WOTInfo.GetWOTInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
