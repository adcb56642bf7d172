Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>A stored query as listed: code, description, data source (LookUp), access group.</summary>
    <Serializable()>
    Public Class QDinfo
        Inherits ReadOnlyBase(Of QDinfo)
        Implements IInfo

        ''' <summary>
        ''' The code and group come from columns of the stored row. Description, LookUp value, owner
        ''' and share flag are read from attributes of the row's PSM_DATA XML in GetQDinfo.
        ''' </summary>
        Private _code As String = String.Empty
        Private _description As String = String.Empty
        Private _analQ0 As String = String.Empty
        Private _dag As String = String.Empty
        Private _owner As String = String.Empty
        ''' <summary>
        ''' Set only when the Share attribute is exactly "Y"; a missing attribute compares as empty
        ''' and leaves it False.
        ''' </summary>
        Private _share As Boolean

        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _analQ0
            End Get
        End Property

        Public ReadOnly Property DAG As String
            Get
                Return _dag
            End Get
        End Property

        ''' <summary>
        ''' The base class uses this value as the object's identity, so two infos with the same code
        ''' count as the same query.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _code
        End Function

        Private Sub New()
        End Sub

        Friend Shared Function GetQDinfo(ByVal row As velvatix_RFMSC) As QDinfo
            ' Code and group are taken before the XML is parsed. A row with malformed PSM_DATA
            ' therefore still yields an info with its code and group, but with empty description,
            ' lookup and owner and not shared.
            Dim i As New QDinfo With {._code = row.KEY_FIELDS.Trim, ._dag = If(row.LOOKUP, String.Empty).Trim}
            Try
                Dim x As XElement = XElement.Parse(row.PSM_DATA)
                i._description = If(x.@Descriptn, String.Empty)
                i._analQ0 = If(x.@AnalQ0, String.Empty)
                i._owner = If(x.@Owner, String.Empty)
                i._share = x.@Share = "Y"
            Catch ex As Exception
                ' A parse failure is logged and the partly filled info is still returned. With its
                ' empty owner, IsVisible then passes it for anyone whose group access allows it.
                TextLogger.Log(ex)
            End Try
            Return i
        End Function

        ''' <summary>Listed for the current user: shared, unowned or own queries whose group the user may access.</summary>
        Friend ReadOnly Property IsVisible As Boolean
            Get
                ' For example, a query with owner "U1", Share="N" and an accessible group is
                ' visible to user "U1" only. The same query with no owner is visible to every user
                ' who can access the group.
                Return UsrMan.DAG.CanAccess(_dag) AndAlso (_share OrElse _owner = String.Empty OrElse _owner = Context.velvatixContext.CurrentUserCode)
            End Get
        End Property
    End Class

    ''' <summary>The stored queries the current user can see, cached per business entity.</summary>
    <Serializable()>
    Public Class QDInfoList
        Inherits ReadOnlyListBase(Of QDInfoList, QDinfo)

        ''' <summary>
        ''' One shared cache for the process. The entity and user it was built for are remembered,
        ''' because IsVisible filters the list by the current user.
        ''' </summary>
        Private Shared _list As QDInfoList
        Private Shared _DTB As String
        Private Shared _user As String

        Private Sub New()
        End Sub

        Public Shared Function GetQDInfoList() As QDInfoList
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            Dim user As String = Context.velvatixContext.CurrentUserCode
            ' The list is fetched again on the first call, after InvalidateCache, or when either
            ' the current entity or the current user differs from the cached ones.
            If _list Is Nothing OrElse _DTB <> dtb OrElse _user <> user Then
                _list = DataPortal.Fetch(Of QDInfoList)(New Criteria With {.DTB = dtb})
                _DTB = dtb
                _user = user
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            ' Only the list is dropped; the stale entity and user values do not matter, because a
            ' Nothing list always forces a fetch.
            _list = Nothing
        End Sub

        Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As QDinfo = Nothing) As Boolean
            ' A Nothing code is treated as empty and the code is trimmed. RetInfo is set to
            ' Nothing when no visible query has that code.
            Dim c As String = If(pCode, String.Empty).Trim
            RetInfo = GetQDInfoList.FirstOrDefault(Function(i) i.Code = c)
            Return RetInfo IsNot Nothing
        End Function

        ''' <summary>Validation rule: the property names a stored query.</summary>
        Public Shared Function ContainsCode(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            ' Reads the validated property late-bound by its name, so the rule works on any target
            ' type that exposes a string-convertible property.
            Dim value As String = CStr(CallByName(target, e.PropertyName, CallType.Get))
            If ContainsCode(value) Then Return True
            ' Builds the broken-rule text from the NOSUCHITEM format, filled with the resource
            ' label for queries and the offending value.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("QD"), value)
            Return False
        End Function

        ''' <summary>Validation rule: the property is empty or names a stored query.</summary>
        Public Shared Function ContainsCodeOrEmpty(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            ' Nothing or empty passes without a lookup; any other value goes through ContainsCode,
            ' which also sets the error description.
            Return String.IsNullOrEmpty(CStr(CallByName(target, e.PropertyName, CallType.Get))) OrElse ContainsCode(target, e)
        End Function

        <Serializable()>
        Private Class Criteria
            Public DTB As String
        End Class

        ''' <summary>
        ''' The list is read-only once built, so IsReadOnly is lifted while adding and change events
        ''' are silenced so the fill does not raise one event per item.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only rows of the requested entity stored under the query table code are read.
                ' Rows that IsVisible rejects are dropped before Add.
                For Each row In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = criteria.DTB AndAlso r.VELVATIX_TB = QD.TB
                    Dim i As QDinfo = QDinfo.GetQDinfo(row)
                    If i.IsVisible Then Add(i)
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
