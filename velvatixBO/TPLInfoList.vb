''' <summary>
''' Read-only CSLA list of TPLInfo items built from velvatix_RFMSCs rows whose VELVATIX_DB equals
''' the current business-entity code and whose VELVATIX_TB is "TPL". The full list is cached in
''' shared _list and refetched when it is missing or the BE code in _DTB differs, while
''' type-filtered lists are fetched fresh each time. DataPortal_Fetch reads _DTB rather than its
''' criteria, so both fetch paths set _DTB inside the lock first. The lookup helpers scan the cached
''' list.
''' </summary>
<Serializable()> _
Public Class TPLInfoList
    Inherits Csla.ReadOnlyListBase(Of TPLInfoList, TPLInfo)

#Region " Business Methods "

#Region "Export To Local"
    ''' <summary>
    ''' Codes are picked by an inclusive string range. With Code_From "A" and Code_To "C", the code
    ''' "C" is exported but "C1" is not, since "C1" sorts after "C". Each match is loaded as a full
    ''' TPL object, and the exported row count is returned.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim fromList As TPLInfoList = TPLInfoList.GetTPLInfoList()
        Dim t1 As DataTable = New DataTable(GetType(TPL).ToString)
        Dim ada As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        For Each info As TPLInfo In fromList
            If (info.Code >= Code_From AndAlso info.Code <= Code_To) Then
                ada.Fill(t1, TPL.GetBO(info.ToString))
            End If
        Next
        'Export data table to XML Format
        Try
            ' All removals share one Try, so if any of these columns is missing, the ones after it
            ' stay in the table.
            t1.Columns.Remove("IsNew") : t1.Columns.Remove("IsValid") : t1.Columns.Remove("IsSavable") : t1.Columns.Remove("IsDeleted") : t1.Columns.Remove("IsDirty") : t1.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
            'do nothing
        End Try

        For Each c As DataColumn In t1.Columns
            ' Attribute mapping writes each row as one element with its column values as
            ' attributes.
            c.ColumnMapping = MappingType.Attribute
        Next
        t1.WriteXml(FileName)

        Return t1.Rows.Count
    End Function
#End Region

#Region " Reporting Methods "
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clearing the cache first makes the report read current rows instead of the cached list.
        InvalidateCache()

        Dim srcList As List(Of TPLInfo) = GetTPLInfoList().ToList
        Dim shredder As New ObjectShredder(Of TPLInfo)()
        Dim dt As New List(Of DataTable)
        dt.Add(shredder.Shred(srcList, Nothing, Data.LoadOption.OverwriteChanges))


        Return dt
    End Function
#End Region

    Private Shared _list As TPLInfoList
    Private Shared _DTB As String = String.Empty
    Private Const _SUNTB As String = "TPL"
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' New instances leave the shared _DTB alone; the fetch paths set it inside the lock.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetTPLInfo(ByVal pTplType As String, ByVal pTplId As String) As TPLInfo
        Dim info As TPLInfo = TPLInfo.EmptyTPLInfo(pTplType, pTplId)

        ' The result comes back through ContainsID's ByRef argument. On a miss, it becomes
        ' ContainsID's own empty placeholder.
        Dim SearchID As String = info.ToString
        ContainsID(SearchID, info)

        Return info
    End Function

    Public Shared Function GetTPLInfoListOf(ByVal pSampleObject As Object) As TPLInfoList
        'this will return a TPL List of the same content type of the sample object
        'At this point there are 2 sample objects that calls for inherit TPL INFO
        'TCLV with LookupCategory field, FXSCALVOC with Category field
        'we will return with the filter class and filter propery for each

        Dim ret As New TPLInfoList
        'HACK: problems with ApllicationContext in Web shell
        Dim s As String = pSampleObject.GetType.ToString.GetHashCode.ToString
        ' The fetch matches rows whose KEY_FIELDS start with the hash code of the sample's type
        ' name, written as a decimal string.
        Dim lst As TPLInfoList = TPLInfoList.GetTPLInfoListOf(s)
        ' An empty fetch returns the new empty list. LOOKUP samples keep only items whose Key1
        ' equals LookupCategory, LA.NC samples keep those matching Category, and any other type
        ' gets the fetched list unfiltered.
        If lst.Count > 0 Then
            If TypeOf (pSampleObject) Is LOOKUP Then
                Dim lookup_fv As String = CType(pSampleObject, LOOKUP).LookupCategory
                ret.RaiseListChangedEvents = False
                ret.IsReadOnly = False
                For Each info As TPLInfo In lst
                    If info.Key1 = lookup_fv Then
                        ret.Add(info)
                    End If
                Next
                ret.IsReadOnly = True
                ret.RaiseListChangedEvents = True
            ElseIf TypeOf (pSampleObject) Is LA.NC Then
                Dim nc_fv As String = CType(pSampleObject, LA.NC).Category
                ret.RaiseListChangedEvents = False
                ret.IsReadOnly = False
                For Each info As TPLInfo In lst
                    If info.Key1 = nc_fv Then
                        ret.Add(info)
                    End If
                Next
                ret.IsReadOnly = True
                ret.RaiseListChangedEvents = True
            Else
                ret = lst
            End If
        End If

        Return ret
    End Function

    Friend Shared Function GetTPLInfoListOf(ByVal pType As String) As TPLInfoList
        'this will return a TPL List of the same content type
        Dim ret As New TPLInfoList
        SyncLock _lockObj
            ' A BE change also drops the cached full list. _DTB is set here because
            ' DataPortal_Fetch filters on it.
            If _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then _list = Nothing
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
            Dim crit As TPLInfoList.FilterCriteria = New FilterCriteria
            crit._ObjectType = pType
            ret = Csla.DataPortal.Fetch(Of TPLInfoList)(crit)
        End SyncLock

        Return ret
    End Function

    Public Shared Function GetTPLInfoList() As TPLInfoList
        Dim result As TPLInfoList = _list
        ' Refetches when nothing is cached or the BE code changed, storing the new BE code before
        ' the fetch reads it.
        If (result Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode) Then
            SyncLock _lockObj
                _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                result = Csla.DataPortal.Fetch(Of TPLInfoList)(New FilterCriteria)
                _list = result
            End SyncLock
        End If
        Return result
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is cleared. _DTB keeps its value, and the next GetTPLInfoList call
        ' refetches.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pTplType As String, ByVal pTplId As String, Optional ByRef RetInfo As TPLInfo = Nothing) As Boolean
        Dim info As TPLInfo = TPLInfo.EmptyTPLInfo(pTplType, pTplId)

        ' The first item that compares equal to the placeholder wins. On a miss, RetInfo is that
        ' placeholder.
        Dim qry = From listinfo In TPLInfoList.GetTPLInfoList _
                                Where listinfo.CompareTo(info) = 0 _
                                Select listinfo

        For Each listinfo In qry
            RetInfo = listinfo
            Return True
        Next

        RetInfo = info
        Return False
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As TPLInfo = Nothing) As Boolean
        ' On a miss, RetInfo gets this placeholder built from an empty type and id.
        Dim info As TPLInfo = TPLInfo.EmptyTPLInfo("", "")

        Dim qry = From listinfo In TPLInfoList.GetTPLInfoList _
                                Where listinfo.CompareTo(ID) = 0 _
                                Select listinfo

        For Each listinfo In qry
            RetInfo = listinfo
            Return True
        Next

        RetInfo = info
        Return False
    End Function


#End Region

#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' An empty _ObjectType makes DataPortal_Fetch load every TPL row of the BE.
        ''' </summary>
        Friend _ObjectType As String = String.Empty
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events stay off and the list stays writable only while rows are added. Both
        ' settings are restored at the end.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim myQry As IQueryable(Of velvatix_RFMSC)
            ' Both branches filter on the shared _DTB, so it must be set before
            ' Csla.DataPortal.Fetch is called. A non-empty type adds a KEY_FIELDS prefix match.
            If Not String.IsNullOrEmpty(criteria._ObjectType) Then
                myQry = _
                     From lkupitem In ctx.DataContext.velvatix_RFMSCs _
                     Where lkupitem.VELVATIX_DB = _DTB _
                       AndAlso lkupitem.VELVATIX_TB = _SUNTB _
                       AndAlso lkupitem.KEY_FIELDS.StartsWith(criteria._ObjectType)

                For Each lookup As velvatix_RFMSC In myQry
                    Dim info As TPLInfo = TPLInfo.GetTPLInfo(lookup)
                    Add(info)
                Next
            Else
                myQry = _
                     From lkupitem In ctx.DataContext.velvatix_RFMSCs _
                     Where lkupitem.VELVATIX_DB = _DTB _
                       AndAlso lkupitem.VELVATIX_TB = _SUNTB

                For Each lookup As velvatix_RFMSC In myQry
                    Dim info As TPLInfo = TPLInfo.GetTPLInfo(lookup)
                    Add(info)
                Next
            End If
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
