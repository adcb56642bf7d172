Imports Csla
Imports velvatix.Helper

Namespace SO

''' <summary>
''' Read-only sales setup (SOBD, velvatix_RFMSC table BD2) of the current business entity, cached
''' until the entity changes, InvalidateCache is called or a refresh is asked for.
''' </summary>
<Serializable()> _
Public Class SOBDInfo
    Inherits ReadOnlyBase(Of SOBDInfo)

    Private Const SUNTB As String = "BD2"
    Private Shared _bd As SOBDInfo
    Private Shared _cachedDTB As String = String.Empty

    Private _DTB As String = String.Empty

    ''' <summary>Mail profile used when an order is sent for verification.</summary>
    Public ReadOnly Property VerifyMail As String = String.Empty
    Public ReadOnly Property RejectMail As String = String.Empty
    Public ReadOnly Property ReleaseMail As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
        Return _DTB
    End Function

    Public Shared Function GetBDInfo(Optional ByVal refresh As Boolean = False) As SOBDInfo
        If refresh OrElse _bd Is Nothing OrElse _cachedDTB <> Context.velvatixContext.CurrentBECode Then
            _cachedDTB = Context.velvatixContext.CurrentBECode
            _bd = DataPortal.Fetch(Of SOBDInfo)(New Criteria)
        End If
        Return _bd
    End Function

    Public Shared Sub InvalidateCache()
        _bd = Nothing
    End Sub

    <Serializable()> _
    Private Class Criteria
    End Class

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.KEY_FIELDS = _DTB AndAlso r.VELVATIX_TB = SUNTB
                Dim data As String = If(row.PSM_DATA, String.Empty).TrimEnd
                _verifyMail = ClassSchema(Of SOBD).GetSubData("_verifyMail", data).Trim
                _rejectMail = ClassSchema(Of SOBD).GetSubData("_rejectMail", data).Trim
                _releaseMail = ClassSchema(Of SOBD).GetSubData("_releaseMail", data).Trim
                Exit For
            Next
        End Using
    End Sub

End Class

''' <summary>Cached list of the sales document types (SD, velvatix_RFMSC table OTD) of the current business entity.</summary>
<Serializable()> _
Public Class SDInfoList
    Inherits ReadOnlyListBase(Of SDInfoList, SDInfo)

    Private Shared _list As SDInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetSDInfoList() As SDInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of SDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown type gives an empty entry carrying the code.</summary>
    Public Shared Function GetSDInfo(ByVal pTransType As String) As SDInfo
        Dim x As SDInfo = Nothing
        ContainsCode(pTransType, x)
        Return x
    End Function

    Public Shared Function ContainsCode(ByVal pTransType As String, Optional ByRef RetInfo As SDInfo = Nothing) As Boolean
        Dim key As String = If(pTransType, String.Empty).Trim
        RetInfo = GetSDInfoList.FirstOrDefault(Function(i) i.TransType = key)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = SDInfo.EmptSDInfo(key)
        Return False
    End Function

    ''' <summary>The codes, quoted for a SQL IN list, of the document types whose access group the user may use.</summary>
    Public Shared Function GetAccessibleTransTypes() As List(Of String)
        Dim res = (From i In GetSDInfoList() Where UsrMan.DAG.CanAccess(i.Dag) Select "'" & i.TransType.Replace("'", "''") & "'").ToList
        If res.Count = 0 Then res.Add("''")
        Return res
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = SD.STR_OTD Order By r.KEY_FIELDS
                Add(SDInfo.GetSDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
