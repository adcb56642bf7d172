Imports Csla

Namespace PI

''' <summary>Read-only entry of the movement document definitions (velvatix_RFMSC table MDD).</summary>
<Serializable()> _
Public Class MDDInfo
    Inherits ReadOnlyBase(Of MDDInfo)

    ''' <summary>
    ''' This is filled only by GetMDDInfo with the trimmed KEY_FIELDS, so it is never Nothing.
    ''' </summary>
    Public ReadOnly Property MddCode As String = String.Empty

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two entries with the same code are treated
    ''' as the same entry.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _mddCode
    End Function

    ''' <summary>
    ''' Being private, entries are created only through GetMDDInfo.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function GetMDDInfo(ByVal row As velvatix_RFMSC) As MDDInfo
        ' A null KEY_FIELDS becomes an empty code, and padding is trimmed, so "  DOC1 " becomes
        ' "DOC1".
        Return New MDDInfo With {._mddCode = If(row.KEY_FIELDS, String.Empty).Trim}
    End Function

End Class

''' <summary>Cached list of the movement document definitions of the current business entity.</summary>
<Serializable()> _
Public Class MDDInfoList
    Inherits ReadOnlyListBase(Of MDDInfoList, MDDInfo)

    ''' <summary>
    ''' This is a shared cache for the whole process, together with the business entity code it was
    ''' loaded for.
    ''' </summary>
    Private Shared _list As MDDInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        ' DataPortal runs this when it builds the list, and it sets the shared code to the value
        ' GetMDDInfoList has just stored.
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetMDDInfoList() As MDDInfoList
        ' The list reloads when it has never been loaded, or when the current entity differs from
        ' the one cached; for example, a list loaded for entity A is fetched again once B is
        ' current.
        If _list Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode Then
            ' The code must be stored before the fetch, because DataPortal_Fetch filters on the
            ' shared _DTB.
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of MDDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is cleared, so the next GetMDDInfoList call fetches again for the current
        ' entity.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pMddCode As String, Optional ByRef RetInfo As MDDInfo = Nothing) As Boolean
        ' A null code becomes empty and padding is trimmed before the exact match, so " DOC1"
        ' finds "DOC1".
        Dim key As String = If(pMddCode, String.Empty).Trim
        ' Unlike MDInfoList.ContainsCode, RetInfo is left as Nothing when no code matches.
        RetInfo = GetMDDInfoList.FirstOrDefault(Function(i) i.MddCode = key)
        Return RetInfo IsNot Nothing
    End Function

    ''' <summary>
    ''' This empty class only selects the DataPortal_Fetch overload; the real filter is the shared
    ''' entity code.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' Change events are switched off and the read-only lock is lifted so that Add can fill the
    ''' list; both are restored at the end.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows of the cached entity's MDD table are read, ordered by KEY_FIELDS, so the
            ' list is in code order.
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = "MDD" Order By r.KEY_FIELDS
                Add(MDDInfo.GetMDDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
