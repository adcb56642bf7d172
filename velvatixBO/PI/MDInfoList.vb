Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PI

''' <summary>
''' Cached read-only list of the movement types (SSRFMSC table MVD) of the current business entity,
''' reloaded when the entity changes.
''' </summary>
<Serializable()> _
Public Class MDInfoList
    Inherits ReadOnlyListBase(Of MDInfoList, MDInfo)

    Private Shared _list As MDInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetMDInfoList() As MDInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of MDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown code gives an empty entry carrying the code.</summary>
    Public Shared Function GetMDinfo(ByVal pMovementType As String) As MDInfo
        Dim x As MDInfo = Nothing
        ContainsCode(pMovementType, x)
        Return x
    End Function

    ''' <summary>RetInfo is the cached entry, or an empty one holding the code when none matches.</summary>
    Public Shared Function ContainsCode(ByVal pMovementType As String, Optional ByRef RetInfo As MDInfo = Nothing) As Boolean
        Dim key As String = If(pMovementType, String.Empty).Trim
        For Each info As MDInfo In GetMDInfoList()
            If info.MovementType = key Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = MDInfo.EmptyMDInfo(key)
        Return False
    End Function

    ''' <summary>Validation rule: the checked property names an existing movement type.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If ContainsCode(code) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("MD"), code)
        Return False
    End Function

    ''' <summary>Validation rule: empty, or an existing movement type.</summary>
    Public Shared Function LiveOrEmptyCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If String.IsNullOrEmpty(CStr(CallByName(Target, e.PropertyName, CallType.Get)).Trim) Then Return True
        Return ContainsCode(Target, e)
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = MD.STR_MVD Order By r.KEY_FIELDS
                Add(MDInfo.GetMDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
