' Keeps a shared, cached list of command entries for the current business entity and answers
' lookups on it. GetCMDInfoList_Full loads every row through the data portal and reloads it when
' the cache was cleared or velvatixContext.CurrentBECode changed. Each public query goes through
' GetCMDInfoList, which copies only entries whose Dag passes DAG.CanAccess, so callers never see
' unfiltered entries. Key lookups build a placeholder CMDInfo and match on its ToString.
' InvalidateCache forces the next query to refetch.
Imports Csla
Imports Csla.Data
Imports System.ComponentModel
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

<Serializable()> _
Public Class CMDInfoList
    Inherits ReadOnlyListBase(Of CMDInfoList, CMDInfo)

#Region " Singelton "
    ''' <summary>
    ''' Table discriminator: DataPortal_Fetch keeps only rows whose VELVATIX_TB equals this value.
    ''' </summary>
    Private Const _SUNTB As String = "CMD"
    Private Shared _list As CMDInfoList
    Private Shared _cmdDic As Dictionary(Of String, CMDInfo)
    ''' <summary>
    ''' Business entity code the cached list was loaded for; a mismatch with the context triggers a
    ''' reload.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
#End Region

#Region " Transfer "

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        Dim dt As New DataTable(GetType(CMD).ToString)
        Dim eop As New ObjectAdapter
        For Each itm As CMDInfo In GetCMDInfoList()
            ' Codes are compared as strings, so "10" falls between "1" and "2".
            If itm.Code < Code_From OrElse itm.Code > Code_To Then Continue For

            eop.Fill(dt, CMD.GetBO(itm.ToString))
        Next
        ' A single Try means the first missing column ends the removals, and the columns after it
        ' stay in the output.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each col As DataColumn In dt.Columns
            ' Each property becomes an XML attribute of its row element instead of a child
            ' element.
            col.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
#End Region

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' The cache is cleared first, so the report always reads fresh rows.
        InvalidateCache()

        Dim lst = GetCMDInfoList.ToList
        Dim ds As New List(Of DataTable)
        Dim osd As New ObjectShredder(Of CMDInfo)
        ds.Add(osd.Shred(lst, Nothing, LoadOption.OverwriteChanges))
        Return ds
    End Function

    Private Sub New()
        ' DataPortal.Fetch creates the list through this constructor, so _DTB matches the context
        ' before DataPortal_Fetch filters on it.
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetCMDInfo(ByVal pCmdId As String, ByVal pCmdSequence As String) As CMDInfo
        Dim value As CMDInfo = CMDInfo.EmptyCMDInfo(pCmdId, pCmdSequence)
        Dim strValue As String = value.ToString
        ' On a miss, ContainsID replaces value with an entry built from two empty strings, not
        ' from pCmdId and pCmdSequence.
        ContainsID(strValue, value)
        Return value
    End Function
    Public Shared Function GetCMDInfoByID(ByVal Id As String) As CMDInfo
        Dim value As CMDInfo = CMDInfo.EmptyCMDInfo("", "")
        ContainsID(Id, value)
        Return value
    End Function

    Public Shared Function GetSubCMDInfos(ByVal pCmdId As String) As List(Of CMDInfo)
        Dim lst As New List(Of CMDInfo)
        For Each itm As CMDInfo In GetCMDInfoList()
            ' Matches every sequence of the id: both sides are trimmed, and case still matters.
            If itm.CmdId.Trim = pCmdId.Trim Then lst.Add(itm)
        Next
        Return lst

    End Function

    Public Shared Function GetDescription(ByVal pCmdId As String) As String
        Return GetCMDInfo(pCmdId, String.Empty).Description
    End Function

    Public Shared Function GetCMDInfoList() As CMDInfoList
        Dim lst = GetCMDInfoList_Full()
        Dim cmdl As New CMDInfoList
        ' The list is made writable only while it is filled, and change events are muted so no
        ' listener sees the partial list.
        cmdl.RaiseListChangedEvents = False
        cmdl.IsReadOnly = False
        For Each itm As CMDInfo In lst
            If DAG.CanAccess(itm.Dag) Then cmdl.Add(itm)
        Next
        cmdl.RaiseListChangedEvents = True
        cmdl.IsReadOnly = True
        Return cmdl
    End Function

    Private Shared Function GetCMDInfoList_Full() As CMDInfoList
        ' Both conditions are evaluated because this uses Or; a changed entity code reloads even
        ' when a list is cached.
        If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of CMDInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Function GetCMDInfoListByObjType(ByVal ObjType As String) As CMDInfoList
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
        Dim lst As New CMDInfoList
        lst.RaiseListChangedEvents = False
        lst.IsReadOnly = False
        For Each itm As CMDInfo In GetCMDInfoList()
            If itm.CmdContext.Equals(ObjType, StringComparison.OrdinalIgnoreCase) Then lst.Add(itm)
        Next
        lst.RaiseListChangedEvents = True
        lst.IsReadOnly = True
        Return lst
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _cmdDic = Nothing
    End Sub
    Public Shared Function ContainsCode(ByVal pCmdId As String, ByVal pCmdSequence As String, Optional ByRef RetInfo As CMDInfo = Nothing) As Boolean
        Dim value As CMDInfo = CMDInfo.EmptyCMDInfo(pCmdId, pCmdSequence)
        ' Uses the placeholder's ToString as the key, so a match has the same string form as
        ' pCmdId plus pCmdSequence.
        Dim lst = (From info As CMDInfo In GetCMDInfoList() _
            Where info.CompareTo(value.ToString) = 0)

        For Each itm In lst
            RetInfo = itm
            ' The first match wins. With no match, the function returns the default False and
            ' RetInfo gets the placeholder.
            Return True
        Next
        RetInfo = value
    End Function
    Public Shared Function ContainsCode(ByVal pCmdId As String, Optional ByRef RetInfo As CMDInfo = Nothing) As Boolean
        Dim value As CMDInfo = CMDInfo.EmptyCMDInfo(pCmdId, String.Empty)
        Dim lst = (From info As CMDInfo In GetCMDInfoList() _
            Where info.CompareTo(value.ToString) = 0)

        For Each itm In lst
            RetInfo = itm
            Return True
        Next
        RetInfo = value
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As CMDInfo = Nothing) As Boolean
        Dim value As CMDInfo = CMDInfo.EmptyCMDInfo("", "")
        Dim lst = (From info As CMDInfo In GetCMDInfoList() _
            Where info.CompareTo(ID) = 0)
        For Each itm In lst
            RetInfo = itm
            Return True
        Next
        RetInfo = value
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Rows are ordered by KEY_FIELDS, so the cached list, and every filtered copy of it,
            ' keeps that order.
            Dim lst = From _CMD In ctx.DataContext.velvatix_RFMSCs _
                Where _CMD.VELVATIX_DB = _DTB AndAlso _CMD.VELVATIX_TB = _SUNTB _
                Order By _CMD.KEY_FIELDS
            For Each data As velvatix_RFMSC In lst
                Dim itm As CMDInfo = CMDInfo.GetCMDInfo(data)
                Me.Add(itm)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    Private Shared Function GetCMDDic() As Dictionary(Of String, CMDInfo)
        If _cmdDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _cmdDic = New Dictionary(Of String, CMDInfo)
            For Each itm In GetCMDInfoList_Full()
                ' Built from the full list without the access filter; Dictionary.Add throws if two
                ' entries share a Code.
                _cmdDic.Add(itm.Code, itm)
            Next
        End If
        Return _cmdDic
    End Function

#Region " Other stuffs "
    <Serializable()> _
   Private Class FilterCriteria
    End Class
#End Region
End Class
