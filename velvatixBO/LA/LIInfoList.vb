Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA
''' <summary>A ledger interface definition (velvatix_RFMSC row with VELVATIX_TB "PLI").</summary>
<Serializable()> _
Public Class LIInfo
    Inherits ReadOnlyBase(Of LIInfo)
    Implements IInfo

    ''' <summary>
    ''' Every field starts as an empty string, so an info made by EmptyLIInfo returns empty text,
    ''' not Nothing, for its lookup, description and ledger.
    ''' </summary>
    Private _liCode As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _ledger As String = String.Empty

    ''' <summary>
    ''' LiCode and the IInfo Code property both return _liCode, so the list's searches by LiCode and
    ''' callers typed as IInfo see the same key.
    ''' </summary>
    Public ReadOnly Property LiCode() As String
        Get
            Return _liCode
        End Get
    End Property
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _liCode
        End Get
    End Property
    ''' <summary>The source of the interfaced records ("_ME", "GRN", "AINV", ...).</summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property Ledger() As String
        Get
            Return _ledger
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _liCode
    End Function

    ''' <summary>
    ''' A Nothing code becomes an empty one, so the result always carries a non-null code.
    ''' </summary>
    Friend Shared Function EmptyLIInfo(ByVal code As String) As LIInfo
        Return New LIInfo With {._liCode = If(code, String.Empty)}
    End Function

    ''' <summary>Fields are cut from PSM_DATA by the LI schema, as LI reads them.</summary>
    Friend Shared Function GetLIInfo(ByVal row As velvatix_RFMSC) As LIInfo
        ' A null PSM_DATA is read as empty text. The description and ledger are then cut from the
        ' end-trimmed data, and each piece is trimmed again.
        Dim data As String = If(row.PSM_DATA, String.Empty).TrimEnd
        Return New LIInfo With {._liCode = row.KEY_FIELDS.Trim, ._lookUp = If(row.LOOKUP, String.Empty).Trim, _
            ._descriptn = ClassSchema(Of LI).GetSubData("_descriptn", data).Trim, _
            ._ledger = ClassSchema(Of LI).GetSubData("_ledger", data).Trim}
    End Function

    Private Sub New()
    End Sub
End Class

''' <summary>Ledger interface definitions of the current business entity, cached until the entity
''' changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class LIInfoList
    Inherits ReadOnlyListBase(Of LIInfoList, LIInfo)

    Private Const _SUNTB As String = "PLI"
    ''' <summary>
    ''' One cached list is shared by every caller in the process, and _DTB records the entity code
    ''' that list was loaded for.
    ''' </summary>
    Private Shared _list As LIInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetLIInfoList() As LIInfoList
        ' The list is reloaded when it was never loaded, when it was cleared, or when the current
        ' entity code differs from the recorded one. Switching from entity A to entity B between
        ' two calls therefore triggers a fresh fetch.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB must be set before the fetch, because DataPortal_Fetch filters rows by _DTB
                ' and not by the context.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of LIInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Only the list is dropped. _DTB keeps its value, and the next GetLIInfoList call fetches
    ''' again because _list is Nothing.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As LIInfo = Nothing) As Boolean
        ' The search code is trimmed to match the trimmed LiCode values the fetch stores, so " AB
        ' " finds "AB". On a miss, RetInfo gets an empty info with the trimmed code, so it is
        ' never left Nothing.
        Code = If(Code, String.Empty).Trim
        RetInfo = GetLIInfoList.FirstOrDefault(Function(i) i.LiCode = Code)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = LIInfo.EmptyLIInfo(Code)
        Return False
    End Function

    ''' <summary>Rule: an empty code passes, a given one must exist.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' CStr of a Nothing property value gives Nothing, which IsNullOrEmpty treats the same as
        ' an empty code.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(code) OrElse ContainsCode(code) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LI"), code)
        Return False
    End Function

    ''' <summary>The definition, or an empty one carrying the code.</summary>
    Public Shared Function GetLIInfo(ByVal Code As String) As LIInfo
        Dim info As LIInfo = Nothing
        ContainsCode(Code, info)
        Return info
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are silenced and the read-only flag is lifted only while rows are added. Both are
        ' restored afterwards, so callers always receive a read-only list.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Rows are limited to the recorded entity code and the "PLI" tag, and they arrive in
            ' key order, which becomes the order of the list.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = _SUNTB Order By r.KEY_FIELDS
                Add(LIInfo.GetLIInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
