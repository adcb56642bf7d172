Imports gc = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.EAM.BOMDET)

Namespace EAM

Partial Public Class BOMDETInfo

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Same unpacking and trimming as BOMDET.DataPortal_Fetch; the description is the item's, as
    ''' for job plan materials.
    ''' </summary>
    Private Sub New(ByVal dr As SSRFMSC)
        ' Key parts are cut from KEY_FIELDS and the other fields from SUN_DATA. SUN_DATA is
        ' right-trimmed once here, so every GetSubData call below works on the same packed text.
        Dim args As String = dr.SUN_DATA.TrimEnd
        _bomId = gc.GetSubData("_bomId", dr.KEY_FIELDS).TrimEnd
        _lineNo = gc.GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd
        ' Only the item code is trimmed at both ends. That trimmed value is the key passed to the
        ' description lookup below, while the other data fields keep any leading spaces.
        _itemCode = gc.GetSubData("_itemCode", args).Trim
        _quantity.Text = gc.GetSubData("_quantity", args).Trim
        _storeRoom = gc.GetSubData("_storeRoom", args).TrimEnd
        _descriptn = PB.IRInfoList.GetDescription(_itemCode)
    End Sub

End Class

''' <summary>
''' Lines of the bills of material of the current business entity (reference rows of table
''' BOMDET.BMD), cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class BOMDETInfoList
    Inherits ReadOnlyListBase(Of BOMDETInfoList, BOMDETInfo)

    ''' <summary>
    ''' These are shared by every caller in the application domain. _DTB records the business entity
    ''' that the cached list was loaded for.
    ''' </summary>
    Private Shared _list As BOMDETInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetBOMDETInfoList() As BOMDETInfoList
        ' _DTB is updated before the fetch because DataPortal_Fetch filters on it. A change of
        ' entity therefore reloads the list instead of returning another entity's lines.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of BOMDETInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    ''' <summary>The lines of one bill, taken from the cached list.</summary>
    Public Shared Function GetBOMDETInfoList_ByBomId(ByVal pBomId As String) As BOMDETInfoList
        Dim result As New BOMDETInfoList
        ' The result holds the same BOMDETInfo instances as the cache, not copies. It is unlocked
        ' only while it is filled, and its events stay off until it is complete.
        result.RaiseListChangedEvents = False
        result.IsReadOnly = False
        For Each info As BOMDETInfo In GetBOMDETInfoList()
            ' A Nothing bill ID is treated as empty, and the argument is trimmed before the exact
            ' comparison, so " B1 " matches a BomId of "B1".
            If info.BomId = If(pBomId, String.Empty).Trim Then result.Add(info)
        Next
        result.IsReadOnly = True
        result.RaiseListChangedEvents = True
        Return result
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is dropped and _DTB is kept, so the next GetBOMDETInfoList call reloads
        ' from the database.
        _list = Nothing
    End Sub

    ''' <summary>ID is "BomId:LineNo", as GetIdValue gives it.</summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As BOMDETInfo = Nothing) As Boolean
        For Each info As BOMDETInfo In GetBOMDETInfoList()
            If info.CompareTo(ID) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss RetInfo gets a placeholder instead of staying as passed. Unlike the other
        ' lists, the placeholder is built without the searched ID.
        RetInfo = BOMDETInfo.EmptyBOMDETInfo()
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal pBomId As String, ByVal pLineNo As String, Optional ByRef RetInfo As BOMDETInfo = Nothing) As Boolean
        ' The two parts are joined with a colon, so bill "B1" line "10" is looked up as "B1:10".
        Return ContainsID(String.Format("{0}:{1}", pBomId, pLineNo), RetInfo)
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List events are suspended and the read-only lock is lifted while rows are added, and
        ' both are restored after the last row.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only reference rows of the shared _DTB entity whose table code is BOMDET.BMD are
            ' read.
            For Each row As SSRFMSC In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = _DTB AndAlso r.SUN_TB = BOMDET.BMD
                Add(BOMDETInfo.GetBOMDETInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
