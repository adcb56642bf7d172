' Keeps a shared, read-only cached list of CATMAPInfo records that is loaded through the CSLA data
' portal from rows tagged "CAM" for the current BE code. The cache is reloaded when it is empty,
' when InvalidateCache has cleared it, or when the BE code has changed. The lookup helpers and the
' validation-rule overload of ContainsCode all search this cached list. TransferOut walks the same
' list and writes the matching full objects to an XML file.
Imports Csla.Data
Imports System.Linq
Imports System.Data.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context

<Serializable()> _
Public Class CATMAPInfoList
    Inherits Csla.ReadOnlyListBase(Of CATMAPInfoList, CATMAPInfo)

#Region " Business Methods "
    '¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿ TRANSFER OUT ¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(CATMAP).ToString)
        Dim adapter As New ObjectAdapter
        For Each t As CATMAPInfo In CATMAPInfoList.GetCATMAPInfoList
            ' The range is inclusive, and the codes are compared as strings. For example, with
            ' From "A" and To "C", the codes "B" and "C" are taken, but "CA" sorts after "C" and
            ' is skipped.
            If t.Code >= Code_From AndAlso t.Code <= Code_To Then
                adapter.Fill(dt, CATMAP.GetBO(t.ToString))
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
        For Each column As DataColumn In dt.Columns
            ' Attribute mapping makes WriteXml emit each row as one element, with every field
            ' written as an attribute.
            column.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        ' The result is the number of records written to the file.
        Return dt.Rows.Count
    End Function
    '¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿ TRANSFER OUT ¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿¿

#End Region


#Region " Factory Methods "
    Private Const _VELVATIX_TB As String = "CAM"
    Private Shared _list As CATMAPInfoList
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' _DTB is shared, so building an instance records the current BE code for every later cache
    ''' check and fetch.
    ''' </summary>
    Protected Sub New()
        _DTB = velvatixContext.CurrentBECode()
    End Sub

    Public Shared Function GetCATMAPInfo(ByVal pFieldId As String) As CATMAPInfo
        ' The result is never Nothing; an unknown id yields the empty record for that id.
        Dim p As CATMAPInfo = CATMAPInfo.EmptyCATMAPInfo(pFieldId)
        ContainsCode(pFieldId, p)
        Return p
    End Function

    Public Shared Function GetDescription(ByVal pFieldId As String) As String
        Return CATMAPInfoList.GetCATMAPInfo(pFieldId).Description
    End Function

    Public Shared Function GetCATMAPInfoList() As CATMAPInfoList
        ' _DTB is updated before the fetch because DataPortal_Fetch filters rows by it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
            _DTB = velvatixContext.CurrentBECode()
            _list = Csla.DataPortal.Fetch(Of CATMAPInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    Public Shared Function ContainsCode(ByVal pFieldId As String, Optional ByRef RetInfo As CATMAPInfo = Nothing) As Boolean
        Dim EmptyRecord As CATMAPInfo = CATMAPInfo.EmptyCATMAPInfo(pFieldId)
        ' Only the first record whose CompareTo returns 0 is taken.
        For Each record In From info In GetCATMAPInfoList() Where info.CompareTo(pFieldId) = 0
            RetInfo = record
            Return True
        Next
        ' RetInfo is always set, so callers get an empty record rather than Nothing when there is
        ' no match.
        RetInfo = EmptyRecord
        Return False
    End Function
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The property value is read late-bound by name, so Target must expose a readable property
        ' named e.PropertyName.
        Dim obj As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim vCode = obj
        If ContainsCode(vCode) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CATMAP"), obj)
        Return False
    End Function

    Public Shared Function ContainsLiveCode(Of T, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        ' The property name itself, not its value, decides which list performs the live-code
        ' check.
        If (ContainsCode(e.PropertyName)) Then
            Return LOOKUPInfoList.ContainsLiveCode(Target, e)
        Else
            Return LA.NCInfoList.ContainsLiveCode(Target, e)
        End If
    End Function


#End Region

#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are suppressed and the list is unlocked only while rows are added, and then
        ' read-only mode is restored.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim result = From _CATMAP In ctx.DataContext.velvatix_RFMSCs _
                        Where _CATMAP.VELVATIX_DB = _DTB AndAlso _CATMAP.VELVATIX_TB = _VELVATIX_TB
            For Each _CATMAP As velvatix_RFMSC In result
                Dim tmp As CATMAPInfo = CATMAPInfo.GetCATMAPInfo(_CATMAP)
                Me.Add(tmp)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub


#End Region

End Class
