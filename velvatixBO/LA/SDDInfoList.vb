' Keeps one shared, lock-guarded list of SDDInfo items for the current business entity and answers
' code lookups from it. GetSDDInfoList fetches through the CSLA data portal into DataPortal_Fetch,
' which reads the reference rows for the stored entity code and table SDD; the list is fetched
' again when it has been cleared or the current entity has changed. GetSDDInfo, GetDescription and
' both ContainsCode overloads scan that cached list, and TransferOut exports a range of codes as
' full SDD objects to an XML file.
Imports System.Collections.Generic
Imports Csla
Imports Csla.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA

<Serializable()> _
Public Class SDDInfoList
    Inherits ReadOnlyListBase(Of SDDInfoList, SDDInfo)

#Region " Business Methods "
    Private Const _SUNTB As String = "SDD"        'RFM Table name corresponding to BO (3 Upper case letters)

    Private Shared _list As SDDInfoList
    ''' <summary>
    ''' Entity code of the cached list; DataPortal_Fetch filters on it, so it is set before each
    ''' fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        'get list of all BOs
        'filter to transfer range
        'transfer as BO list to xml doc
        Dim dt As New DataTable(GetType(SDD).ToString)
        Dim da As New ObjectAdapter()
        For Each inf As SDDInfo In SDDInfoList.GetSDDInfoList
            ' The range is inclusive and uses string comparison: From A To C takes B7 but not C1,
            ' because C1 sorts after C.
            If inf.Code >= Code_From AndAlso inf.Code <= Code_To Then
                da.Fill(dt, SDD.GetBO(inf.ToString))
            End If
        Next
        ' If a column is absent, the empty Catch swallows the error and the remaining removals are
        ' skipped.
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
            ' Each property is written as an XML attribute rather than as a child element.
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    Private Sub New() ' require use of factory methods 
        _DTB = velvatixContext.CurrentBECode
    End Sub
    Public Shared Function GetSDDInfo(ByVal pSdCode As String) As SDDInfo
        Dim RetInfo As SDDInfo = SDDInfo.EmptySDDInfo(pSdCode)
        ' ContainsCode overwrites RetInfo with the match, or else with a fresh empty item carrying
        ' the same code.
        SDDInfoList.ContainsCode(pSdCode, RetInfo)
        Return RetInfo
    End Function

    Public Shared Function GetDescription(ByVal pSdCode As String) As String
        Return GetSDDInfo(pSdCode).Description
    End Function

    Public Shared Function GetSDDInfoList() As SDDInfoList
        '  Cache the list per business entity
        SyncLock _lockObj
            ' Comparing with the current entity code makes a switch of entity rebuild the list
            ' instead of serving the previous entity's items.
            If (_list Is Nothing) OrElse _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of SDDInfoList)(New FilterCriteria())
            End If
            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pSdCode As String, Optional ByRef RetInfo As SDDInfo = Nothing) As Boolean
        Dim emptyInfo As SDDInfo = SDDInfo.EmptySDDInfo(pSdCode)
        Dim dipList As IEnumerable(Of SDDInfo) = From DIP As SDDInfo In SDDInfoList.GetSDDInfoList() _
            Where DIP.CompareTo(pSdCode) = 0
        For Each DIP As SDDInfo In dipList
            RetInfo = DIP
            Return True
        Next
        RetInfo = emptyInfo
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pSdCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' An empty value passes, so this rule only rejects codes that are set but not found in the
        ' list.
        If String.IsNullOrEmpty(pSdCode) Then Return True
        If ContainsCode(pSdCode) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), pSdCode)
            Return False
        End If
    End Function

    ''' <summary>
    ''' This is a default criteria
    ''' class. It is required by CSLA .Net when there are no parameters
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria

        'default constructor is required 
        Public Sub New()
        End Sub

    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        Me.RaiseListChangedEvents = False
        ' IsReadOnly is lifted only so that Add works, and list-change events stay off while the
        ' rows are added.
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim res = From T As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                    Where T.VELVATIX_DB = _DTB AndAlso T.VELVATIX_TB = _SUNTB
            For Each row In res
                Dim info As SDDInfo = SDDInfo.GetSDDInfo(row)
                Me.Add(info)
            Next
        End Using
        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
