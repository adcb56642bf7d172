Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PO

''' <summary>Reads the header rows of one purchasing table of the current business entity.</summary>
Friend Module POHeaderReader
    ''' <summary>
    ''' The query joins the table prefix to the current entity code. For example, Read("SPMFORD",
    ''' "ORDER BY ORDER_REF", ...) runs SELECT * FROM SPMFORD&lt;entity&gt; ORDER BY ORDER_REF, and
    ''' where is appended exactly as given, as a WHERE or an ORDER BY clause.
    ''' </summary>
    Friend Sub Read(ByVal table As String, ByVal where As String, ByVal params As Dictionary(Of String, Object), ByVal onRow As Action(Of SafeDataReader))
        ' The Using blocks dispose of the connection, command and reader, even when onRow throws.
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = String.Format("SELECT * FROM {0}{1} {2}", table, Context.velvatixContext.CurrentBECode, where)
                ' Nothing means no parameters. Each key is added as a parameter name, so a
                ' placeholder in where such as "@GRN_REF" needs a key of the same name.
                If params IsNot Nothing Then
                    For Each p In params
                        cm.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        ' onRow runs once per row while the reader is still open and positioned on
                        ' that row, so it must copy what it needs before it returns.
                        onRow(dr)
                    End While
                End Using
            End Using
        End Using
    End Sub
End Module

''' <summary>Read-only purchase order header (SPMFORD).</summary>
<Serializable()> _
Public Class POHInfo
    Inherits ReadOnlyBase(Of POHInfo)


    Public ReadOnly Property OrderRef As String = String.Empty
    Public ReadOnly Property SuppCode As String = String.Empty
    Public ReadOnly Property TransType As String = String.Empty
    ''' <summary>
    ''' GetPOHInfo(dr) sets Status from the stored STATUS text, and an empty object keeps the enum's
    ''' zero value.
    ''' </summary>
    Public ReadOnly Property Status As POHStatus

    ''' <summary>
    ''' Each call resolves _suppCode through LA.CLInfoList.GetCLInfo, and nothing is stored on this
    ''' object.
    ''' </summary>
    Public Function GetSuppCodeInfo() As LA.CLInfo
        Return LA.CLInfoList.GetCLInfo(_suppCode)
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _orderRef
    End Function

    Private Sub New()
    End Sub

    ''' <summary>The stored header of the order, or an empty one carrying the reference.</summary>
    Public Shared Function GetPOHInfo(ByVal pOrderRef As String) As POHInfo
        ' Only trailing blanks are trimmed, the same way GetPOHInfo(dr) stores ORDER_REF, so
        ' leading blanks stay part of the reference.
        Dim key As String = If(pOrderRef, String.Empty).TrimEnd
        ' The search runs over the shared cached list, which is loaded for the current entity on
        ' first use or after the entity changes.
        Dim x = POHInfoList.GetPOHInfoList.FirstOrDefault(Function(i) i.OrderRef = key)
        ' On a miss the returned object carries only the reference: SuppCode and TransType are
        ' empty and Status is the enum's zero value.
        Return If(x, New POHInfo With {._orderRef = key})
    End Function

    Friend Shared Function GetPOHInfo(ByVal dr As SafeDataReader) As POHInfo
        Dim x As New POHInfo
        x._orderRef = dr.GetString("ORDER_REF").TrimEnd
        x._suppCode = dr.GetString("SUPP_CODE").Trim
        x._transType = dr.GetString("TRANS_TYPE").Trim
        ' The STATUS text is trimmed, turned into an integer and cast to POHStatus. The cast does
        ' not check that the number names an enum member.
        x._status = CType(CInt(Nz(dr.GetString("STATUS").Trim, "0")), POHStatus)
        Return x
    End Function

End Class

''' <summary>Cached list of the purchase order headers of the current business entity.</summary>
<Serializable()> _
Public Class POHInfoList
    Inherits ReadOnlyListBase(Of POHInfoList, POHInfo)

    Private Shared _list As POHInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetPOHInfoList() As POHInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of POHInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' Read appends the entity code to "SPMFORD" and calls the lambda once per row, so the list
        ' comes in ORDER_REF order.
        Read("SPMFORD", "ORDER BY ORDER_REF", Nothing, Sub(dr) Add(POHInfo.GetPOHInfo(dr)))
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only goods received note header (SPMFGRN).</summary>
<Serializable()> _
Public Class GRHInfo
    Inherits ReadOnlyBase(Of GRHInfo)

    Private _grnDate As SmartDate
    Private _linkText As String = String.Empty

    Public ReadOnly Property GrnRef As String = String.Empty
    Public ReadOnly Property OrderRef As String = String.Empty
    Public ReadOnly Property SuppAddr As String = String.Empty
    Public ReadOnly Property TransType As String = String.Empty
    Public ReadOnly Property GrnDate() As String
        Get
            Return _grnDate.Text
        End Get
    End Property
    Public ReadOnly Property Status As GRHStatus
    ''' <summary>Closed and not yet passed to the ledger.</summary>
    Friend ReadOnly Property IsInterfaceable() As Boolean
        Get
            ' Both conditions must hold, so a complete GRN whose LINK_TEXT is "Y" is excluded, as
            ' is any GRN in another status.
            Return _status = GRHStatus.Complete AndAlso _linkText <> "Y"
        End Get
    End Property

    ''' <summary>
    ''' The transaction type is resolved through PDInfoList, so an unknown type yields an empty
    ''' PDInfo rather than Nothing.
    ''' </summary>
    Public Function GetTransTypeInfo() As PDInfo
        Return PDInfoList.GetPDInfo(_transType)
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _grnRef
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetGRHInfo(ByVal dr As SafeDataReader) As GRHInfo
        Dim x As New GRHInfo
        x._grnRef = dr.GetString("GRN_REF").TrimEnd
        x._orderRef = dr.GetString("ORDER_REF").TrimEnd
        x._suppAddr = dr.GetString("SUPP_ADDR").Trim
        x._transType = dr.GetString("TRANS_TYPE").Trim
        ' GRN_DATE is read as an integer and handed to the SmartDate through its Text property,
        ' and GrnDate returns that date as text.
        x._grnDate.Text = dr.GetInt32("GRN_DATE")
        x._status = CType(CInt(Nz(dr.GetString("STATUS").Trim, "0")), GRHStatus)
        x._linkText = dr.GetString("LINK_TEXT").Trim
        Return x
    End Function

End Class

''' <summary>Goods received notes of the current business entity (all cached, or a selection).</summary>
<Serializable()> _
Public Class GRHInfoList
    Inherits ReadOnlyListBase(Of GRHInfoList, GRHInfo)

    Private Shared _list As GRHInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetGRHInfoList() As GRHInfoList
        ' This follows the same cache rule as POHInfoList: the list reloads when it is empty or
        ' the current entity has changed, and _DTB is updated first because the fetch reads the
        ' current entity.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of GRHInfoList)(New FilterCriteria(String.Empty))
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Closed GRNs not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableGRN() As IEnumerable
        ' This result is not cached. Each call reads the entity's whole SPMFGRN table and keeps
        ' only the interfaceable rows.
        Return DataPortal.Fetch(Of GRHInfoList)(New FilterCriteria(String.Empty, True))
    End Function

    ''' <summary>The GRN of that reference when it is closed and not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableByGrnRef(ByVal pGrnRef As String) As GRHInfoList
        ' Nothing or an empty reference gives an empty GrnRef, which reads every GRN, so the
        ' result then equals GetInterfaceableGRN. Otherwise only rows with that reference that are
        ' also interfaceable are returned.
        Return DataPortal.Fetch(Of GRHInfoList)(New FilterCriteria(If(pGrnRef, String.Empty).TrimEnd, True))
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
        Friend ReadOnly GrnRef As String
        Friend ReadOnly InterfaceableOnly As Boolean
        ''' <summary>
        ''' An empty pGrnRef selects all rows. pInterfaceableOnly defaults to False, which is what
        ''' the cached full list uses.
        ''' </summary>
        Friend Sub New(ByVal pGrnRef As String, Optional ByVal pInterfaceableOnly As Boolean = False)
            GrnRef = pGrnRef
            InterfaceableOnly = pInterfaceableOnly
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' A reference selects rows by equality and adds no ORDER BY, while no reference reads all
        ' rows sorted by GRN_REF. For example, GrnRef "G100" gives WHERE GRN_REF=@GRN_REF.
        Dim where As String = If(criteria.GrnRef = String.Empty, "ORDER BY GRN_REF", "WHERE GRN_REF=@GRN_REF")
        ' The @GRN_REF parameter is passed in both cases, and with the ORDER BY clause the query
        ' simply does not reference it.
        Read("SPMFGRN", where, New Dictionary(Of String, Object) From {{"@GRN_REF", criteria.GrnRef}},
             Sub(dr)
                 Dim x = GRHInfo.GetGRHInfo(dr)
                 ' The interfaceable filter runs in memory, row by row after reading, not in SQL.
                 ' With InterfaceableOnly set, a row that is not complete or is already linked is
                 ' read but never added.
                 If Not criteria.InterfaceableOnly OrElse x.IsInterfaceable Then Add(x)
             End Sub)
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

''' <summary>Read-only supplier invoice header (SPMFINV).</summary>
<Serializable()> _
Public Class INHInfo
    Inherits ReadOnlyBase(Of INHInfo)

    Private _invDate As SmartDate
    Private _linkText As String = String.Empty

    Public ReadOnly Property InvRef As String = String.Empty
    Public ReadOnly Property OrderRef As String = String.Empty
    Public ReadOnly Property SuppCode As String = String.Empty
    Public ReadOnly Property SuppInvRef As String = String.Empty
    Public ReadOnly Property TransType As String = String.Empty
    Public ReadOnly Property InvDate() As String
        Get
            Return _invDate.Text
        End Get
    End Property
    Public ReadOnly Property Status As INHStatus
    ''' <summary>Closed and not yet passed to the ledger.</summary>
    Friend ReadOnly Property IsInterfaceable() As Boolean
        Get
            ' This is the same rule as for GRNs: only a Complete invoice whose LINK_TEXT is not
            ' "Y" qualifies.
            Return _status = INHStatus.Complete AndAlso _linkText <> "Y"
        End Get
    End Property

    Public Function GetTransTypeInfo() As PDInfo
        Return PDInfoList.GetPDInfo(_transType)
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _invRef
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetINHInfo(ByVal dr As SafeDataReader) As INHInfo
        Dim x As New INHInfo
        ' INV_REF and ORDER_REF keep their leading blanks (TrimEnd only), the same way
        ' GetInterfaceableByInvRef trims its argument, so equal references compare equal.
        x._invRef = dr.GetString("INV_REF").TrimEnd
        x._orderRef = dr.GetString("ORDER_REF").TrimEnd
        x._suppCode = dr.GetString("SUPP_CODE").Trim
        x._suppInvRef = dr.GetString("SUPP_INV_REF").Trim
        x._transType = dr.GetString("TRANS_TYPE").Trim
        ' INV_DATE is read as an integer and stored through the SmartDate's Text property, which
        ' InvDate returns.
        x._invDate.Text = dr.GetInt32("INV_DATE")
        x._status = CType(CInt(Nz(dr.GetString("STATUS").Trim, "0")), INHStatus)
        x._linkText = dr.GetString("LINK_TEXT").Trim
        Return x
    End Function

End Class

''' <summary>Supplier invoices of the current business entity (all cached, or a selection).</summary>
<Serializable()> _
Public Class INHInfoList
    Inherits ReadOnlyListBase(Of INHInfoList, INHInfo)

    Private Shared _list As INHInfoList
    Private Shared _DTB As String = String.Empty

    Public Shared Function GetINHInfoList() As INHInfoList
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of INHInfoList)(New FilterCriteria(String.Empty))
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Closed invoices not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableINV() As IEnumerable
        ' This result is not cached. Each call reads every invoice of the entity afresh and
        ' filters to interfaceable rows in memory.
        Return DataPortal.Fetch(Of INHInfoList)(New FilterCriteria(String.Empty, True))
    End Function

    ''' <summary>The invoice of that reference when it is closed and not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableByInvRef(ByVal pInvRef As String) As INHInfoList
        ' A Nothing or empty reference falls back to reading all invoices, which gives the same
        ' result as GetInterfaceableINV.
        Return DataPortal.Fetch(Of INHInfoList)(New FilterCriteria(If(pInvRef, String.Empty).TrimEnd, True))
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
        Friend ReadOnly InvRef As String
        Friend ReadOnly InterfaceableOnly As Boolean
        Friend Sub New(ByVal pInvRef As String, Optional ByVal pInterfaceableOnly As Boolean = False)
            InvRef = pInvRef
            InterfaceableOnly = pInterfaceableOnly
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' One reference gives an equality filter, and no reference gives every invoice sorted by
        ' INV_REF. The @INV_REF parameter is supplied either way.
        Dim where As String = If(criteria.InvRef = String.Empty, "ORDER BY INV_REF", "WHERE INV_REF=@INV_REF")
        Read("SPMFINV", where, New Dictionary(Of String, Object) From {{"@INV_REF", criteria.InvRef}},
             Sub(dr)
                 Dim x = INHInfo.GetINHInfo(dr)
                 ' Rows that fail the interfaceable test are dropped only when the criteria ask
                 ' for it, so the cached list keeps every invoice.
                 If Not criteria.InterfaceableOnly OrElse x.IsInterfaceable Then Add(x)
             End Sub)
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
