Imports velvatix.Helper.Context

Namespace RE

''' <summary>
''' Lines of the property event templates of the current business entity (reference rows of
''' table code EPD.STR_EPD), cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class EPDInfoList
    Inherits ReadOnlyListBase(Of EPDInfoList, EPDInfo)

    Private Shared _list As EPDInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetEPDInfoList() As EPDInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of EPDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    ''' <summary>The lines of one template, taken from the cached list.</summary>
    Public Shared Function GetEPDInfoListByEPH_ID(ByVal pEphId As String) As List(Of EPDInfo)
        Dim id As String = If(pEphId, String.Empty).Trim
        Return (From info As EPDInfo In GetEPDInfoList() Where info.EphId.Trim = id).ToList
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>ID is "EphId:LineNo", as GetIdValue gives it.</summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As EPDInfo = Nothing) As Boolean
        For Each info As EPDInfo In GetEPDInfoList()
            If info.CompareTo(ID) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = EPDInfo.EmptyEPDInfo()
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = EPD.STR_EPD
                Add(EPDInfo.GetEPDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
