Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace EAM

''' <summary>Summary of one bill of material header (a reference row of table BOM.BMH).</summary>
<Serializable()> _
Public Class BOMInfo
    Inherits ReadOnlyBase(Of BOMInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Fields start empty, so a placeholder from EmptyBOMInfo returns empty strings rather than
    ''' Nothing for the fields it does not set.
    ''' </summary>
    Private _bomId As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _status As String = String.Empty

    Public ReadOnly Property BomId() As String
        Get
            Return _bomId
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _bomId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' LookUp exposes the bill status, not a separate lookup code.
            Return _status
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _bomId
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed, so " B1" and "B1 " compare equal. A Nothing argument throws when
        ' its ToString is called.
        Return _bomId.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Same unpacking and trimming as BOM.DataPortal_Fetch.</summary>
    Friend Shared Function GetBOMInfo(ByVal row As SSRFMSC) As BOMInfo
        Dim info As New BOMInfo
        ' The ID comes from KEY_FIELDS, and the description and status come from SUN_DATA. Only
        ' trailing spaces are removed.
        info._bomId = ClassSchema(Of BOM).GetSubData("_bomId", row.KEY_FIELDS).TrimEnd
        info._descriptn = ClassSchema(Of BOM).GetSubData("_descriptn", row.SUN_DATA).TrimEnd
        info._status = ClassSchema(Of BOM).GetSubData("_status", row.SUN_DATA).TrimEnd
        Return info
    End Function

    Friend Shared Function EmptyBOMInfo(Optional ByVal pBomId As String = "") As BOMInfo
        ' The placeholder carries only the searched ID, with an empty description and status.
        Return New BOMInfo With {._bomId = pBomId}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Bills of material of the current business entity, cached until invalidated or the entity
''' changes.
''' </summary>
<Serializable()> _
Public Class BOMInfoList
    Inherits ReadOnlyListBase(Of BOMInfoList, BOMInfo)

    Private Shared _list As BOMInfoList
    ''' <summary>
    ''' This is the business entity code that the shared _list was loaded for.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetBOMInfoList() As BOMInfoList
        ' The list is reloaded when nothing is cached or the current entity differs. _DTB is set
        ' first because DataPortal_Fetch filters on it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of BOMInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' _DTB is left as it is, and the next GetBOMInfoList call reloads the list.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pBomId As String, Optional ByRef RetInfo As BOMInfo = Nothing) As Boolean
        ' This is a linear scan over the cached list using the trimming CompareTo.
        For Each info As BOMInfo In GetBOMInfoList()
            If info.CompareTo(pBomId) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss RetInfo still receives a placeholder holding pBomId, so callers can read it
        ' without checking for Nothing.
        RetInfo = BOMInfo.EmptyBOMInfo(pBomId)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are turned off and the lock is lifted while the list is filled, then both are
        ' restored so callers get a read-only list.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only reference rows of the current entity with table code BOM.BMH become bill
            ' headers.
            For Each row As SSRFMSC In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = BOM.BMH
                Add(BOMInfo.GetBOMInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
