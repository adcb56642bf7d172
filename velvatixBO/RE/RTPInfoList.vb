Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE

''' <summary>Summary of one room type of the current site.</summary>
<Serializable()> _
Public Class RTPInfo
    Inherits ReadOnlyBase(Of RTPInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' These fields default to empty, so a placeholder from EmptyRTPInfo has an empty lookup and
    ''' description.
    ''' </summary>
    Private _roomType As String = String.Empty
    Private _lookup As String = String.Empty
    Private _descriptn As String = String.Empty

    Public ReadOnly Property RoomType() As String
        Get
            Return _roomType
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _roomType
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _roomType
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed, so "DBL " matches "DBL". The culture-sensitive comparison still
        ' tells case apart, and IDObject must not be Nothing.
        Return _roomType.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Same columns and trimming as RTP.DataPortal_Fetch.</summary>
    Friend Shared Function GetRTPInfo(ByVal row As velvatix_REM_ROOM_TYPE) As RTPInfo
        ' Every column is trimmed on both sides, so the cached values never carry padding.
        Return New RTPInfo With {._roomType = row.ROOM_TYPE.Trim, ._lookup = row.LOOKUP.Trim, ._descriptn = row.DESCRIPTN.Trim}
    End Function

    Friend Shared Function EmptyRTPInfo(Optional ByVal pRoomType As String = "") As RTPInfo
        ' Only the room type is set; when none is given it stays the default empty string.
        Return New RTPInfo With {._roomType = pRoomType}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Room types of the current business entity and site, cached until invalidated or the entity
''' changes.
''' </summary>
<Serializable()> _
Public Class RTPInfoList
    Inherits ReadOnlyListBase(Of RTPInfoList, RTPInfo)

    Private Shared _list As RTPInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetRTPInfoList() As RTPInfoList
        ' Only the entity code is checked. The site is not part of this test, so a changed site is
        ' picked up only after InvalidateCache or an entity change.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' _DTB is set before the fetch because DataPortal_Fetch filters on it.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of RTPInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>The room types as one table, read afresh.</summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Dropping the cache forces a fresh read, and that read also replaces the list other
        ' callers get.
        InvalidateCache()
        Dim shredder As New ObjectShredder(Of RTPInfo)
        ' The list is copied with ToList, and the shredder builds one DataTable from it, which is
        ' the only entry returned.
        Return New List(Of DataTable) From {shredder.Shred(GetRTPInfoList.ToList, Nothing, LoadOption.OverwriteChanges)}
    End Function

    Public Shared Function ContainsCode(ByVal pRoomType As String, Optional ByRef RetInfo As RTPInfo = Nothing) As Boolean
        ' This is a linear scan over the cached list. The first trimmed match wins, and a miss
        ' hands back a placeholder carrying the requested room type.
        For Each info As RTPInfo In GetRTPInfoList()
            If info.CompareTo(pRoomType) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = RTPInfo.EmptyRTPInfo(pRoomType)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known room type.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' Empty values pass without touching the list, so they never trigger a fetch.
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("RTP"), value)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' The site is read when the criteria is created, which happens at each fetch, so the list
        ''' holds the site current at that moment.
        ''' </summary>
        Friend _SITE As String = velvatixContext.MySite
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are muted and the read-only flag is lifted for loading; both are restored
        ' afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REDataContext).GetDataContext
            For Each row In From r In ctx.DataContext.velvatix_REM_ROOM_TYPEs Where r.DTB = _DTB AndAlso r.SITE = criteria._SITE
                Add(RTPInfo.GetRTPInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
