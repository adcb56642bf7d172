' Keeps one shared, read-only cache of payment-terms lines for the current business-entity code
' and refetches it when it is cleared or when that code changes. DataPortal_Fetch fills it from
' velvatix_RFMSCs rows tagged with that code and the 'PTI' table value. Lookups scan the cache
' linearly through PTIInfo.CompareTo, and report and export helpers flatten it into DataTables.
Imports System.Data.Linq.SqlClient
Imports System.Runtime.InteropServices
Imports Csla
Imports velvatix.Helper
Imports velvatix.Data
Imports velvatix.Helper.Context

Namespace RE

<Serializable()> _
Public Class PTIInfoList : Inherits ReadOnlyListBase(Of PTIInfoList, PTIInfo)

    Private Const _SUNTB As String = "PTI"
    ''' <summary>
    ''' Written by every constructor call and read both by GetPTIInfoList's staleness check and by
    ''' DataPortal_Fetch's filter.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _list As PTIInfoList

#Region " TransferOut "

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dtb As New DataTable(GetType(PTI).ToString)
        Dim adp As New Csla.Data.ObjectAdapter

        For Each info In GetPTIInfoList()
            ' The range is inclusive and compared as strings, so 'A' to 'B' includes 'A1' but not
            ' 'B1'; each matching line adds the rows of its full PTI object.
            If info.Code >= Code_From AndAlso info.Code <= Code_To Then adp.Fill(dtb, PTI.GetBO(info.ToString))
        Next
        ' Remove throws on a missing column, which ends the remaining removals in this block; the
        ' error is ignored.
        Try
            dtb.Columns.Remove("IsNew")
            dtb.Columns.Remove("IsValid")
            dtb.Columns.Remove("IsSavable")
            dtb.Columns.Remove("IsDeleted")
            dtb.Columns.Remove("IsDirty")
            dtb.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each col As DataColumn In dtb.Columns
            ' Written as XML attributes rather than child elements, one element per row named
            ' after the PTI type.
            col.ColumnMapping = MappingType.Attribute
        Next
        dtb.WriteXml(FileName)
        Return dtb.Rows.Count
    End Function

#End Region

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clears the cache first so the report always reflects a fresh fetch.
        InvalidateCache()
        Dim PTIList = (From info In GetPTIInfoList().ToList Select info).ToList
        Dim ptiShredder As New ObjectShredder(Of PTIInfo)()
        Dim dtlist As New List(Of DataTable)()
        dtlist.Add(ptiShredder.Shred(PTIList, Nothing, LoadOption.OverwriteChanges))
        Return dtlist
    End Function


#Region " Factory Methods "

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Never returns Nothing: an unmatched code and line yields the placeholder holding just those
    ''' two values.
    ''' </summary>
    Public Shared Function GetPTIInfo(ByVal pCode As String, ByVal pLineNo As String) As PTIInfo
        Dim pInfo As PTIInfo = PTIInfo.EmptyPTIInfo(pCode, pLineNo)
        Dim sKey As String = pInfo.ToString
        Dim found As PTIInfo = Nothing
        If ContainsID(sKey, found) Then pInfo = found
        Return pInfo
    End Function

    Public Shared Function GetPTIInfoList() As PTIInfoList
        ' Refetches when the cache was cleared or the current business-entity code differs from
        ' the one last stored.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PTIInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Function GetPTIInfoListByCode(ByVal pPTD As String) As PTIInfoList
        Dim lst As New PTIInfoList
        With lst
            .RaiseListChangedEvents = False
            .IsReadOnly = False
            ' Compares against the trimmed argument but the untrimmed stored code; LineNo is
            ' sorted as text, so '10' comes before '2'.
            For Each linfo As PTIInfo In From x In GetPTIInfoList() Where x.Code.Equals(pPTD.Trim) Order By x.LineNo
                .Add(linfo)
            Next
            .IsReadOnly = True
            .RaiseListChangedEvents = True
        End With
        Return lst
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pCode As String, ByVal pLineNo As String, Optional ByRef RetInfo As RE.PTIInfo = Nothing) As Boolean
        Dim pInfo As PTIInfo = PTIInfo.EmptyPTIInfo(pCode, pLineNo)
        ' Returns the first line comparing equal; otherwise RetInfo gets the placeholder and the
        ' result is False.
        For Each Info In (From info1 In GetPTIInfoList() Where info1.CompareTo(pInfo) = 0)
            RetInfo = Info
            Return True
        Next
        RetInfo = pInfo
        Return False
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As RE.PTIInfo = Nothing) As Boolean
        Dim pInfo As PTIInfo = PTIInfo.EmptyPTIInfo()
        ' The ID must contain a colon, since each CompareTo reads a code and a line from it; a
        ' miss returns a blank placeholder.
        For Each Info In (From info1 In GetPTIInfoList() Where info1.CompareTo(ID) = 0)
            RetInfo = Info
            Return True
        Next
        RetInfo = pInfo
        Return False
    End Function

#End Region


#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria

    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Selects only rows for the business-entity code in _DTB and the 'PTI' table value,
            ' one PTIInfo per row.
            Dim q = From _PTI In ctx.DataContext.velvatix_RFMSCs Where _PTI.VELVATIX_DB = _DTB AndAlso _PTI.VELVATIX_TB = _SUNTB
            For Each dr In q
                Dim info As PTIInfo = PTIInfo.GetPTIInfo(dr)
                Me.Add(info)
            Next
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
