' Caches all PHP records of the current business entity as a read-only list and answers code
' lookups, validation and export from that cache. GetPHPInfoList loads the list through the CSLA
' data portal on first use and again whenever the context's business-entity code differs from
' _DTB, which DataPortal_Fetch filters on; InvalidateCache forces the next call to reload. Lookups
' scan the cached list with PHPInfo.CompareTo, and exports either write selected full records to
' XML or shred the list into a report table.
Imports System.ComponentModel
Imports Csla


Imports System.Data.DataTable


Imports velvatix.Helper
Imports velvatix.Helper.Context


Namespace PO

<Serializable()> _
Public Class PHPInfoList
    Inherits ReadOnlyListBase(Of PHPInfoList, PHPInfo)

#Region "Business Methods"

    Private Const _SUNTB As String = "PHP"
    ''' <summary>
    ''' Shared by all callers and valid only while _DTB matches the current business-entity code.
    ''' </summary>
    Private Shared _list As PHPInfoList
    'the current DataBase
    Private Shared _DTB As String = String.Empty


    Public Shared Shadows Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(PHP).ToString)
        Dim oa As New Csla.Data.ObjectAdapter()
        For Each r As PHPInfo In PHPInfoList.GetPHPInfoList
            ' Bounds are inclusive string comparisons, so "A" to "C" takes "B" and "C" but not
            ' "CA".
            If r.Code >= Code_From AndAlso r.Code <= Code_To Then
                ' Each match is loaded as a full PHP business object and its properties become one
                ' row.
                oa.Fill(dt, PHP.GetBO(r.ToString))
            End If
        Next
        ' Drops CSLA status columns; the first removal that throws ends the block and its
        ' exception is discarded, so any columns after it stay.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As System.Exception
        End Try

        ' Attribute mapping writes each row as a single XML element.
        For Each dc As System.Data.DataColumn In dt.Columns
            dc.ColumnMapping = System.Data.MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        ' Returns the number of exported records, zero when no code falls in the range.
        Return dt.Rows.Count
    End Function


    'Retreive data For report
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        'Refresh the data
        InvalidateCache()
        'Get the Objects
        Dim myObjectsList = GetPHPInfoList.ToList
        Dim myShredder As New ObjectShredder(Of PHPInfo)
        Dim myDataTableList As New List(Of DataTable)
        ' The freshly fetched items become one DataTable, returned inside a one-table list.
        myDataTableList.Add(myShredder.Shred(myObjectsList, Nothing, System.Data.LoadOption.OverwriteChanges))
        Return myDataTableList
    End Function


    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Shadows Function GetPHPInfo(ByVal pTransType As String) As PHPInfo
        ' Starts from a placeholder so callers get an object with the requested code even on a
        ' miss.
        Dim x As PHPInfo = PHPInfo.EmptyPHPInfo(pTransType)
        PHPInfoList.ContainsCode(pTransType, x)
        Return x
    End Function

    Public Shared Shadows Function GetDescription(ByVal pTransType As String) As String
        Return GetPHPInfo(pTransType).Description
    End Function

    Public Shared Shadows Function GetPHPInfoList() As PHPInfoList
        ' _DTB is updated before fetching because DataPortal_Fetch filters rows by it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PHPInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function


    Public Shared Shadows Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Shadows Function ContainsCode(ByVal pTransType As String, Optional ByRef RetInfo As PHPInfo = Nothing) As Boolean
        Dim transType = pTransType
        Dim x As PHPInfo = PHPInfo.EmptyPHPInfo(transType)
        ' Takes the first item whose trimmed trans type equals the trimmed argument; on a miss
        ' RetInfo gets a placeholder.
        For Each r As PHPInfo In From info In GetPHPInfoList Where info.CompareTo(transType) = 0
            RetInfo = r
            Return True
        Next
        RetInfo = x
        Return False
    End Function

    Public Shared Shadows Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Reads the validated property by name through late binding; an empty value passes, so
        ' only entered codes are checked.
        Dim code = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(code) Then Return True
        Dim x As PHPInfo = Nothing
        If ContainsCode(code, x) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), _
                                        SatResourceProxy.ResStr(_SUNTB), code)
            Return False
        End If
    End Function


#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events stay off and the list unlocked while items are added, then both are restored so
        ' bound controls see one finished list.
        RaiseListChangedEvents = False
        IsReadOnly = False
        'Fetch
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows for the current business entity and the PHP table are taken.
            Dim result = From _PHP In ctx.DataContext.velvatix_RFMSCs Where _PHP.VELVATIX_DB = _DTB AndAlso _PHP.VELVATIX_TB = _SUNTB

            For Each _PHP In result
                Dim itm As PHPInfo = PHPInfo.GetPHPInfo(_PHP)
                Me.Add(itm)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class


End Namespace
