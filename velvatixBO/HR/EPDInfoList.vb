Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace HR

''' <summary>
''' Cached read-only list of the event processor mapping lines (velvatix_RFMSC rows of table EPD)
''' of the current business entity.
''' </summary>
<Serializable()> _
Public Class EPDInfoList
    Inherits ReadOnlyListBase(Of EPDInfoList, EPDInfo)

    ''' <summary>
    ''' Shared cache of the fetched lines, rebuilt when it is empty or when the current business
    ''' entity has changed.
    ''' </summary>
    Private Shared _list As EPDInfoList
    ''' <summary>
    ''' Scope code the cache was fetched for. DataPortal_Fetch filters on it, so it must be set
    ''' before each fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetEPDInfoList() As EPDInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' The scope is stored before the fetch because DataPortal_Fetch reads it as its
                ' filter.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of EPDInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>The lines of one header, in line order as stored.</summary>
    Public Shared Function GetEPDInfoListByEPH_ID(ByVal pEphId As String) As List(Of EPDInfo)
        ' Both ids are trimmed before comparing. The lines keep the cached order, which is by
        ' KEY_FIELDS.
        Return GetEPDInfoList.Where(Function(info) info.EphId.Trim = Nz(pEphId).Trim).ToList
    End Function

    Public Shared Sub InvalidateCache()
        ' The next GetEPDInfoList call fetches again.
        _list = Nothing
    End Sub

    ''' <summary>ID is "ephId:lineNo"; RetInfo becomes an empty placeholder on a miss.</summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As EPDInfo = Nothing) As Boolean
        ' Nz supplies ":" when no ID is given.
        ID = Nz(ID, ":")
        For Each info As EPDInfo In GetEPDInfoList()
            ' This scans the whole list, and the first match wins.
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
        ' List events are off and the read-only flag is lifted while rows are added. Both are
        ' restored afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows of the current scope with the EPD table tag are read.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                              Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = EPD.STR_EPD Order By r.KEY_FIELDS
                Add(EPDInfo.GetEPDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
