' A read-only list of ALT lookup entries for the current BE code. The data portal loads it from
' velvatix_RFMSCs rows whose database column matches the BE code and whose table column is "ALT",
' and it is cached in a shared field. The cache is reused while the current BE code equals the
' code recorded at load time. The lookup, validation, report and XML export functions all read
' through GetALTInfoList.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Data.Linq
Imports System.IO

Namespace CO
<Serializable()> _
Public Class ALTInfoList
    Inherits ReadOnlyListBase(Of ALTInfoList, ALTInfo)
    '-------- 12/4/2008 -------- Show data per BE
    Private Const _SUNTB As String = "ALT"
    ''' <summary>
    ''' The list is shared by all callers. _DTB records the BE code it was loaded for and is also
    ''' the filter used by DataPortal_Fetch.
    ''' </summary>
    Private Shared _list As ALTInfoList
    Private Shared _DTB As String = String.Empty

    '-------- 12/7/2008 -------- Write to file
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim tmpDT As New DataTable(GetType(ALT).ToString)
        Dim oa As New ObjectAdapter
        For Each info As ALTInfo In GetALTInfoList()
            ' An inclusive string range: for example, From "A" To "C" keeps "B" and "C" but drops
            ' "CA".
            If info.Code >= Code_From AndAlso info.Code <= Code_To Then
                oa.Fill(tmpDT, ALT.GetBO(info.ToString))
            End If
        Next
        ' These are CSLA state properties, not data. An exception from a missing column is
        ' swallowed, so removal stops at that column.
        Try
            tmpDT.Columns.Remove("IsNew")
            tmpDT.Columns.Remove("IsValid")
            tmpDT.Columns.Remove("IsSavable")
            tmpDT.Columns.Remove("IsDeleted")
            tmpDT.Columns.Remove("IsDirty")
            tmpDT.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        ' Each row is written as one XML element with its values as attributes.
        For Each col As DataColumn In tmpDT.Columns
            col.ColumnMapping = MappingType.Attribute
        Next
        tmpDT.WriteXml(FileName)
        Return tmpDT.Rows.Count
    End Function

    '-------- 3/9/2010 -------- Return objects to dataset
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Reports always drop the cache first, so they reflect the current stored rows.
        InvalidateCache()
        Dim tmp As List(Of ALTInfo) = GetALTInfoList().ToList
        Dim shredder As New ObjectShredder(Of ALTInfo)
        Dim outList As New List(Of DataTable)
        outList.Add(shredder.Shred(tmp, Nothing, LoadOption.OverwriteChanges))
        Return outList
    End Function

    ''' <summary>
    ''' The data portal runs this constructor, which records the BE code before DataPortal_Fetch
    ''' filters on it.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
    Public Shared Function GetALTInfo(ByVal pAltCode As String) As ALTInfo
        ' An unknown code gives an empty placeholder carrying that code, never Nothing.
        Dim info As ALTInfo = ALTInfo.EmptyALTInfo(pAltCode)
        ContainsCode(pAltCode, info)
        Return info
    End Function
    Public Shared Function GetDescription(ByVal pAltCode As String) As String
        Return GetALTInfo(pAltCode).Description
    End Function
    Public Shared Function GetALTInfoList() As ALTInfoList
        If _list IsNot Nothing AndAlso _DTB = Context.velvatixContext.CurrentBECode Then Return _list
        _DTB = Context.velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of ALTInfoList)(New FilterCriteria())
        Return _list
    End Function
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pAltCode As String, Optional ByRef RetInfo As ALTInfo = Nothing) As Boolean
        '---------------- 3/18/2009
        Dim Default_Info As ALTInfo = ALTInfo.EmptyALTInfo(pAltCode)
        ' Only the first match is returned. When nothing matches, RetInfo gets the empty
        ' placeholder.
        Dim tmp = From bo In GetALTInfoList() Where bo.CompareTo(pAltCode) = 0
        For Each bo As ALTInfo In tmp
            RetInfo = bo
            Return True
        Next
        RetInfo = Default_Info
        Return False
    End Function

    ''' <summary>
    ''' This is the validation-rule signature: it reads the property named in e, an empty value
    ''' passes, and an unknown code fails with a localized message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        '--------------- 3/17/2009
        Dim tmpCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim RetInfo As ALTInfo = Nothing
        If String.IsNullOrEmpty(tmpCode) Then Return True
        If ContainsCode(tmpCode, RetInfo) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), tmpCode)
        Return False
    End Function

#Region "Data Access"
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' IsReadOnly is lifted only for the load, and list-change events are suppressed until the
        ' list is filled.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each bo As velvatix_RFMSC In (From _ALT In ctx.DataContext.velvatix_RFMSCs _
                                        Where _ALT.VELVATIX_DB = _DTB AndAlso _ALT.VELVATIX_TB = _SUNTB)
                Me.Add(ALTInfo.GetALTInfo(bo))
            Next
        End Using
        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub
#End Region


End Class
End Namespace
