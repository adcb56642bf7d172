' Caches the TPD rows of the current business entity in one shared, read-only list and serves
' lookups, reports and XML exports from it. GetTPDInfoList reloads the cache through the data
' portal when it is empty or when velvatixContext.CurrentBECode has changed, and InvalidateCache
' forces the next call to reload. The lookup methods always hand back a TPDInfo through their
' ByRef argument: either the match or a placeholder.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Namespace HR
<Serializable()> _
Public Class TPDInfoList
    Inherits Csla.ReadOnlyListBase(Of TPDInfoList, TPDInfo)

    ''' <summary>
    ''' Shared by all callers; _DTB records which business-entity code the cached rows belong to.
    ''' </summary>
    Private Shared _list As TPDInfoList
    Private Const _SUNTB As String = "TPD"
    Private Shared _DTB As String = String.Empty


    ''' <summary>
    ''' Exports every row whose ID lies between Code_From and Code_To inclusive, compared as
    ''' strings; for example, "P1:050" lies within "P1:001" to "P1:999". Each matching row is loaded
    ''' in full through TPD.GetBO and the CSLA status columns are dropped. Every column is then
    ''' written as an XML attribute, and the method returns the number of exported rows.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(TPD).ToString)
        Dim adp As New Csla.Data.ObjectAdapter
        For Each bInfo As TPDInfo In GetTPDInfoList()
            If bInfo.ToString >= Code_From AndAlso bInfo.ToString <= Code_To Then
                adp.Fill(dt, TPD.GetBO(bInfo.ToString))
            End If
        Next
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        For Each mCol As DataColumn In dt.Columns
            mCol.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
   

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clears the cache first so the report reflects current data, then shreds the list into a
        ' single DataTable.
        InvalidateCache()
        Dim ls As List(Of TPDInfo) = (From p In TPDInfoList.GetTPDInfoList.ToList).ToList
        Dim shrd0 As New ObjectShredder(Of TPDInfo)
        Dim rls As New List(Of DataTable)
        rls.Add(shrd0.Shred(ls, Nothing, LoadOption.OverwriteChanges))
        Return rls
    End Function

    Private Sub New()

        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' ContainsID replaces mInfo with the cached row that has this ID. On a miss, mInfo becomes a
    ''' placeholder with empty keys, not the requested ones.
    ''' </summary>
    Public Shared Function GetTPDInfo(ByVal pPresetCode As String, ByVal pLineNo As String) As TPDInfo

        Dim mInfo As TPDInfo = TPDInfo.EmptyTPDInfo(pPresetCode, pLineNo)
        Dim id As String = mInfo.ToString()
        ContainsID(id, mInfo)
        Return mInfo

    End Function
    Public Shared Function GetTPDInfoList() As TPDInfoList

        ' _DTB is set before the fetch because DataPortal_Fetch filters on it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then

            _DTB = velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of TPDInfoList)(New FilterCriteria())
        End If

        Return _list

    End Function

    ''' <summary>
    ''' Keeps the first row for each distinct GetTsGroup key among rows with exactly this preset
    ''' code. The cache is ordered by KEY_FIELDS, so the kept row has the lowest key in its group.
    ''' </summary>
    Public Shared Function GetTPDInfoListByPresetCode(ByVal presetCode As String) As List(Of TPDInfo)
        Dim rList As New List(Of TPDInfo)
        Dim tsGroups As New List(Of String)


        For Each bInfo As TPDInfo In GetTPDInfoList()
            Dim gr As String = bInfo.GetTsGroup
            If bInfo.PresetCode = presetCode AndAlso tsGroups.Contains(gr) = False Then
                rList.Add(bInfo)
                tsGroups.Add(gr)
            End If
        Next

        Return rList

    End Function


    Public Shared Sub InvalidateCache()
        _list = Nothing

    End Sub


    ''' <summary>
    ''' Both keys must match the cached values exactly, and those values have their trailing spaces
    ''' trimmed. On a miss, RetInfo becomes a placeholder carrying the requested keys, and the
    ''' function returns its default value, False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPresetCode As String, ByVal pLineNo As String, Optional ByRef RetInfo As TPDInfo = Nothing) As Boolean
        Dim _PresetCode As String = pPresetCode
        Dim _LineNo As String = pLineNo
        Dim bTPDInfo As TPDInfo = TPDInfo.EmptyTPDInfo(_PresetCode, _LineNo)
        Dim res = From mInfo In GetTPDInfoList() Where mInfo.PresetCode = _PresetCode AndAlso mInfo.LineNo = _LineNo
        For Each mInfo As TPDInfo In res
            RetInfo = mInfo
            Return True
        Next
        RetInfo = bTPDInfo


    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As TPDInfo = Nothing) As Boolean
        Dim _ID As String = ID
        Dim bTPDInfo As TPDInfo = TPDInfo.EmptyTPDInfo()
        ' CompareTo trims the ID and splits it on the colon, so ID must have the "preset:line"
        ' form.
        Dim res = From mInfo In GetTPDInfoList() Where mInfo.CompareTo(_ID) = 0
        For Each mInfo As TPDInfo In res
            RetInfo = mInfo
            Return True
        Next
        RetInfo = bTPDInfo

    End Function

#Region " Data Access "


    <Serializable()> _
    Private Class FilterCriteria
        Public Sub New()
        End Sub
    End Class


    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' IsReadOnly is lifted so that Add can run, and list events are suppressed so that each
        ' added row does not raise a notification. Both settings are restored after loading.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim mCol = From _TPD In ctx.DataContext.velvatix_RFMSCs Where _TPD.VELVATIX_DB = TPDInfoList._DTB AndAlso _TPD.VELVATIX_TB = TPDInfoList._SUNTB Order By _TPD.KEY_FIELDS

            For Each dr In mCol

                Dim bTPDInfo As TPDInfo = TPDInfo.GetTPDInfo(dr)
                Me.Add(bTPDInfo)

            Next
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region


End Class
End Namespace
