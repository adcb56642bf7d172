' Keeps one shared, cached list of all TMD records for the current BE code, loaded through the
' CSLA data portal from reference rows filtered by that code and the table name "TMD".
' GetTMDInfoList reloads it when the cache is empty or the BE code has changed, and
' InvalidateCache forces the next call to reload. Lookups scan the cached list by trimmed code and
' return an empty record when nothing matches. The list also feeds an XML export of a code range
' and a report dataset.
Imports Csla
Imports Csla.Data

Namespace TM
<Serializable()> _
Public Class TMDInfoList
    Inherits ReadOnlyListBase(Of TMDInfoList, TMDInfo)

#Region " Business Methods "

    Private Shared _list As TMDInfoList
    ''' <summary>
    ''' Records the BE code the cached list was loaded for; DataPortal_Fetch also filters on it, so
    ''' it must be set before each fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Const _SUNTB As String = "TMD"

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        Dim dt As New DataTable(GetType(TMD).ToString)
        Dim oa As New Csla.Data.ObjectAdapter
        For Each itm In GetTMDInfoList()
            ' Inclusive string range, so "B" is exported for "A" to "C".
            If itm.Code >= Code_From AndAlso itm.Code <= Code_To Then
                oa.Fill(dt, TMD.GetBO(itm.ToString))
            End If
        Next
        ' Drops the CSLA state columns, but the first missing column throws and leaves the
        ' remaining ones in the export.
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
            ' Attribute mapping makes each row a single XML element.
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

#End Region

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clearing first makes the report reflect the database rather than a stale cache.
        InvalidateCache()

        Dim l = GetTMDInfoList.ToList
        Dim shredder As New ObjectShredder(Of TMDInfo)
        Dim dts As New List(Of DataTable)
        dts.Add(shredder.Shred(l, Nothing, LoadOption.OverwriteChanges))
        Return dts
    End Function
    Private Sub New() ' require use of factory method
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetTMDInfo(ByVal pTmdCode As String) As TMDInfo
        Dim retVal As TMDInfo = TMDInfo.EmptyTMDInfo(pTmdCode)
        ContainsCode(pTmdCode, retVal)
        Return retVal
    End Function
    Public Shared Function GetDescription(ByVal pTmdCode As String) As String
        Return GetTMDInfo(pTmdCode).Description
    End Function
    Public Shared Function GetTMDInfoList() As TMDInfoList
        ' If the list was loaded for BE "A" and the context now reports "B", it is refetched.
        If _list Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode Then
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of TMDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    ''' <summary>
    ''' Takes the first record whose CompareTo is 0. RetInfo receives that record, or an empty
    ''' record carrying the requested code when there is no match.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pTmdCode As String, Optional ByRef RetInfo As TMDInfo = Nothing) As Boolean
        Dim theCode = pTmdCode

        Dim retVal As TMDInfo = TMDInfo.EmptyTMDInfo(theCode)
        For Each e In From info As TMDInfo In GetTMDInfoList() Where info.CompareTo(theCode) = 0
            RetInfo = e
            Return True
        Next
        RetInfo = retVal
        Return False
    End Function
    ''' <summary>
    ''' CSLA validation rule that reads the property named in the rule args by late binding. Empty
    ''' values pass, and unknown codes fail with a formatted message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim testValue As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(testValue) Then Return True

        If ContainsCode(testValue, Nothing) Then Return True
        e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr(_SUNTB), testValue)
        Return False
    End Function
#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
    End Class
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Read-only mode and change events are switched off while loading, then restored.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim q = From _TMD In ctx.DataContext.velvatix_RFMSCs Where _TMD.VELVATIX_DB = _DTB AndAlso _TMD.VELVATIX_TB = _SUNTB

            For Each velvatix_DLG As velvatix_RFMSC In q
                Me.Add(TMDInfo.GetTMDInfo(velvatix_DLG))
            Next
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
