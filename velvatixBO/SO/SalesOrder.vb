Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace SO

''' <summary>
''' Sales order header (velvatix_SO_HDR) with its lines (velvatix_SO_DET), saved together. A new
''' order without a number ("" or "?") is numbered from the sequence of its transaction type.
''' </summary>
<Serializable()> _
Public Class SOH
    Inherits BusinessBase(Of SOH)

    Private Const JoinCol As String = "OrderNo"
    ''' <summary>
    ''' Read once when the object is built and used as the suffix of every table name it reads or
    ''' writes. An order created under one business entity therefore keeps using that entity's
    ''' tables even after the current entity changes.
    ''' </summary>
    Private ReadOnly _DTB As String = Context.velvatixContext.CurrentBECode
    Private _orderNo As String = String.Empty
    Private _transCode As String = String.Empty
    Private _custCode As String = String.Empty
    Private _orderDate As SmartDate
    Private _status As String = String.Empty
    ''' <summary>
    ''' The lines are held in a plain list rather than a CSLA child collection. The header therefore
    ''' folds their validity and dirtiness into its own IsValid and IsDirty, and writes them itself
    ''' in DataPortal_Update.
    ''' </summary>
    Private ReadOnly _lines As New List(Of SOD)

    Public Property OrderNo() As String
        Get
            Return _orderNo
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "" and blanks are trimmed before comparing, so assigning " A1 " when
            ' the value is already "A1" neither changes the field nor marks the order dirty. The
            ' other string setters follow the same rule.
            value = If(value, String.Empty).Trim
            If _orderNo <> value Then _orderNo = value : PropertyHasChanged("OrderNo")
        End Set
    End Property
    Public Property TransCode() As String
        Get
            Return _transCode
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _transCode <> value Then _transCode = value : PropertyHasChanged("TransCode")
        End Set
    End Property
    Public Property CustCode() As String
        Get
            Return _custCode
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _custCode <> value Then _custCode = value : PropertyHasChanged("CustCode")
        End Set
    End Property
    Public Property OrderDate() As String
        Get
            Return _orderDate.Text
        End Get
        Set(ByVal value As String)
            ' The date is compared and set through SmartDate's text form. Unlike the string
            ' setters, the value is not trimmed.
            If _orderDate.Text <> value Then _orderDate.Text = value : PropertyHasChanged("OrderDate")
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _status <> value Then _status = value : PropertyHasChanged("Status")
        End Set
    End Property
    Public ReadOnly Property Lines() As List(Of SOD)
        Get
            Return _lines
        End Get
    End Property

    Public Function SOrderDate() As SmartDate
        Return _orderDate
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            ' With this, a line that breaks its own rules makes the whole order invalid, even when
            ' the header itself passes.
            Return MyBase.IsValid AndAlso _lines.All(Function(l) l.IsValid)
        End Get
    End Property

    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            ' A change made only on a line still counts as a change of the order. Without this,
            ' editing just a quantity would leave the order looking clean.
            Return MyBase.IsDirty OrElse _lines.Any(Function(l) l.IsDirty)
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _orderNo
    End Function

    Protected Overrides Sub AddBusinessRules()
        ' TransCode must be filled. New orders run this rule at creation, so one with a blank code
        ' starts out invalid.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "TransCode")
    End Sub

    Private Sub New()
    End Sub

    Public Shared Function NewSOH(ByVal pOrderNo As String) As SOH
        Return DataPortal.Create(Of SOH)(New Criteria(pOrderNo))
    End Function

    Public Shared Function GetSOH(ByVal pOrderNo As String) As SOH
        Return DataPortal.Fetch(Of SOH)(New Criteria(pOrderNo))
    End Function

    Public Shared Function Exists(ByVal pOrderNo As String) As Boolean
        ' The table suffix is taken from the current business entity at call time, not from an
        ' instance. Single quotes are doubled so a number such as O'1 stays inside one string
        ' literal.
        Return SQLCommander.GetScalarInteger(String.Format("SELECT COUNT(*) FROM velvatix_SO_HDR{0} WHERE ORDER_NO='{1}'", Context.velvatixContext.CurrentBECode, If(pOrderNo, String.Empty).Replace("'", "''")), "") > 0
    End Function

    ''' <summary>
    ''' One order per OrderNo value of the header table (the stored order when it exists), filled from
    ''' the columns named like its properties; the detail rows with the same OrderNo become its lines.
    ''' </summary>
    Public Shared Function ImportFromDataTable(ByVal header As DataTable, ByVal detail As DataTable) As SOHList
        ' Both tables must be joined on the "OrderNo" column.
        TableImport.CheckJoin(header, detail, JoinCol, "SO table")
        Dim result As New SOHList
        ' Keys are trimmed and taken once each. For example, rows keyed "S1", " S1 " and "S2" give
        ' two orders, S1 and S2.
        For Each key In header.Rows.Cast(Of DataRow).Select(Function(r) StrUtilities.DNz(r(JoinCol), String.Empty).Trim).Distinct
            ' A row with a blank or missing OrderNo produces no order.
            If key = String.Empty Then Continue For
            ' A stored order is fetched with its existing lines. Any other key becomes a new order
            ' that already carries that number, so Save will not draw one from the sequence.
            Dim order As SOH = If(Exists(key), GetSOH(key), NewSOH(key))
            ' Only the first header row of each key is mapped onto the order. Any further header
            ' rows with the same key are not read.
            TableImport.MapRow(TableImport.DetailRows(header, JoinCol, key).First, order, JoinCol)
            For Each row In TableImport.DetailRows(detail, JoinCol, key)
                ' The line is created after the header has been mapped, so it takes the order's
                ' number and its just-mapped TransCode as its TransType, unless the detail row
                ' sets one itself.
                Dim line As SOD = SOD.NewSOD(order)
                TableImport.MapRow(row, line, JoinCol)
                ' Imported lines are appended after any lines fetched for a stored order, and Save
                ' later writes all of them.
                order._lines.Add(line)
            Next
            ' The rules are run again because the mapped values may have filled or cleared
            ' TransCode.
            order.ValidationRules.CheckRules()
            result.Add(order)
        Next
        Return result
    End Function

    Public Overrides Function Save() As SOH
        ' An order number of "" or "?" is replaced by the one that DetectSOHLatestRef returns for
        ' the order's transaction code. The field is set directly, so PropertyHasChanged is not
        ' raised.
        If _orderNo = String.Empty OrElse _orderNo = "?" Then _orderNo = LA.SNInfo.DetectSOHLatestRef(_transCode)
        ' Every line must carry the final number before the base Save runs, because SOD.Insert
        ' writes each line's own _orderNo into ORDER_NO.
        For Each l In _lines
            l._orderNo = _orderNo
        Next
        Return MyBase.Save()
    End Function

    <Serializable()> _
    Private Class Criteria
        Friend ReadOnly OrderNo As String
        Friend Sub New(ByVal pOrderNo As String)
            ' A Nothing number becomes "", and surrounding blanks are dropped before any lookup.
            OrderNo = If(pOrderNo, String.Empty).Trim
        End Sub
    End Class

    ''' <summary>
    ''' This runs without touching the database. It only sets the number and today's date, then
    ''' evaluates the rules.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _orderNo = criteria.OrderNo
        _orderDate.Date = Today
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                cm.CommandText = String.Format("SELECT * FROM velvatix_SO_HDR{0} WHERE ORDER_NO=@ORDER_NO", _DTB)
                cm.Parameters.AddWithValue("@ORDER_NO", criteria.OrderNo)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' When no header row matches, the fields keep their defaults. The detail query
                    ' below still runs, and the object is marked old all the same.
                    If dr.Read Then
                        _orderNo = dr.GetString("ORDER_NO").Trim
                        _transCode = dr.GetString("TRANS_CODE").Trim
                        _custCode = dr.GetString("CUST_CODE").Trim
                        ' The stored integer is handed to the SmartDate as its text.
                        _orderDate.Text = dr.GetInt32("ORDER_DATE")
                        _status = dr.GetString("STATUS").Trim
                    End If
                End Using
                ' The same command is reused, so the @ORDER_NO parameter added above also applies
                ' to this query.
                cm.CommandText = String.Format("SELECT * FROM velvatix_SO_DET{0} WHERE ORDER_NO=@ORDER_NO ORDER BY LINE_NO", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        _lines.Add(SOD.GetSOD(dr, Me))
                    End While
                End Using
            End Using
        End Using
        ' Marking the order old means a later Save goes through DataPortal_Update.
        MarkOld()
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' New and existing orders share one path, because the header SQL itself picks UPDATE or
        ' INSERT.
        DataPortal_Update()
    End Sub

    ''' <summary>Writes the header, then replaces the stored lines of the order with the current ones.</summary>
    Protected Overrides Sub DataPortal_Update()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                ' The header row is updated when its number exists and inserted otherwise, so
                ' saving a new order that reuses a stored number overwrites that header.
                cm.CommandText = String.Format("IF EXISTS (SELECT ORDER_NO FROM velvatix_SO_HDR{0} WHERE ORDER_NO=@ORDER_NO) " &
                    "UPDATE velvatix_SO_HDR{0} SET TRANS_CODE=@TRANS_CODE, CUST_CODE=@CUST_CODE, ORDER_DATE=@ORDER_DATE, STATUS=@STATUS WHERE ORDER_NO=@ORDER_NO " &
                    "ELSE INSERT INTO velvatix_SO_HDR{0} (ORDER_NO, TRANS_CODE, CUST_CODE, ORDER_DATE, STATUS) VALUES (@ORDER_NO, @TRANS_CODE, @CUST_CODE, @ORDER_DATE, @STATUS)", _DTB)
                cm.Parameters.AddWithValue("@ORDER_NO", _orderNo)
                cm.Parameters.AddWithValue("@TRANS_CODE", _transCode)
                cm.Parameters.AddWithValue("@CUST_CODE", _custCode)
                cm.Parameters.AddWithValue("@ORDER_DATE", _orderDate.DBValue)
                cm.Parameters.AddWithValue("@STATUS", _status)
                cm.ExecuteNonQuery()
            End Using
            Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                ' All stored lines of the order are removed and the current list is written back.
                ' Lines dropped from the list therefore disappear from the table.
                cm.CommandText = String.Format("DELETE FROM velvatix_SO_DET{0} WHERE ORDER_NO=@ORDER_NO", _DTB)
                cm.Parameters.AddWithValue("@ORDER_NO", _orderNo)
                cm.ExecuteNonQuery()
            End Using
            Dim no As Integer = 0
            For Each l In _lines
                no += 1
                l.Insert(mgr.Connection, _DTB, no)
            Next
        End Using
        MarkOld()
    End Sub

End Class

''' <summary>
''' A sales order line. Price books evaluate their selection and range expressions against it:
''' the names are its own properties and those of its order header (case ignored), and I0..I9
''' for the analysis codes of its item.
''' </summary>
<Serializable()> _
Public Class SOD
    Inherits BusinessBase(Of SOD)
    Implements iVariableBag

    Friend _orderNo As String = String.Empty
    Private _transType As String = String.Empty
    Private _itemCode As String = String.Empty
    Private _quantity As Decimal
    Private _unitPrice As Decimal
    Private _dueDate As SmartDate
    Private _status As String = String.Empty
    ''' <summary>
    ''' This field is not serialized, so after crossing the data portal it is Nothing and
    ''' GetOrderHeader fetches the order again by number.
    ''' </summary>
    <NonSerialized()> Private _header As SOH

    Public ReadOnly Property OrderNo() As String
        Get
            Return _orderNo
        End Get
    End Property
    ''' <summary>
    ''' Stays 0 for a new line until Insert numbers it.
    ''' </summary>
    Public ReadOnly Property LineNo As Integer
    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _transType <> value Then _transType = value : PropertyHasChanged("TransType")
        End Set
    End Property
    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _itemCode <> value Then _itemCode = value : PropertyHasChanged("ItemCode")
        End Set
    End Property
    Public Property Quantity() As Decimal
        Get
            Return _quantity
        End Get
        Set(ByVal value As Decimal)
            If _quantity <> value Then _quantity = value : PropertyHasChanged("Quantity")
        End Set
    End Property
    Public Property UnitPrice() As Decimal
        Get
            Return _unitPrice
        End Get
        Set(ByVal value As Decimal)
            If _unitPrice <> value Then _unitPrice = value : PropertyHasChanged("UnitPrice")
        End Set
    End Property
    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal value As String)
            If _dueDate.Text <> value Then _dueDate.Text = value : PropertyHasChanged("DueDate")
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            value = If(value, String.Empty).Trim
            If _status <> value Then _status = value : PropertyHasChanged("Status")
        End Set
    End Property
    ''' <summary>
    ''' Set only when the line is read from the table. New lines keep "" and write it back as
    ''' INV_NO.
    ''' </summary>
    Public ReadOnly Property InvNo As String = String.Empty

    ''' <summary>The order of the line (its own header, or the stored order of its number).</summary>
    Public Function GetOrderHeader() As SOH
        ' The header is fetched once, by the line's order number, then kept for later calls.
        If _header Is Nothing Then _header = SOH.GetSOH(_orderNo)
        Return _header
    End Function

    Public Function EvaluateToString(ByVal expression As String) As String
        Return CStr(Evaluate(expression))
    End Function

    Public Function EvaluateToNumber(ByVal expression As String) As Decimal
        Dim v As Object = Evaluate(expression)
        Dim d As Decimal
        ' A result that is not numeric gives 0. For example, "abc" gives 0, and so does an empty
        ' expression, because Evaluate returns "" for it.
        Return If(Decimal.TryParse(CStr(v), d), d, 0D)
    End Function

    Private Function Evaluate(ByVal expression As String) As Object
        If String.IsNullOrEmpty(expression) Then Return String.Empty
        ' A fresh evaluator is created for each call. The line is registered with it only while
        ' parsing and is removed in Finally, even when Parse throws.
        Dim ev As New Evaluator(eParserSyntax.OpenOffice, False)
        ev.AddEnvironmentFunctions(Me)
        Try
            Return If(ev.Parse(expression).value, String.Empty)
        Finally
            ev.RemoveEnvironmentFunctions(Me)
        End Try
    End Function

    Public Function GetVariable(ByVal name As String) As iEvalValue Implements iVariableBag.GetVariable
        ' "I0" to "I9", in either case, read the item's AnalI0..AnalI9 through late binding. So
        ' "i3" yields AnalI3 of the item with this line's ItemCode. A name such as "I10" does not
        ' match and falls through to the property lookup.
        Dim m = Text.RegularExpressions.Regex.Match(If(name, String.Empty), "^I([0-9])$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then Return New EvalVariable(CStr(CallByName(PB.IRInfoList.GetIRinfo(_itemCode), "AnalI" & m.Groups(1).Value, CallType.Get)), GetType(String))
        ' The line is searched before its header, so a name both share, such as "Status", returns
        ' the line's value. Indexed properties are skipped, and an unknown name returns Nothing.
        For Each o As Object In New Object() {Me, GetOrderHeader()}
            Dim p = o.GetType.GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
            If p IsNot Nothing AndAlso p.GetIndexParameters.Length = 0 Then Return New EvalVariable(p.GetValue(o, Nothing), p.PropertyType)
        Next
        Return Nothing
    End Function

    Protected Overrides Function GetIdValue() As Object
        ' New lines all read LineNo 0 until Insert numbers them, so before saving they share the
        ' id "<order>:0".
        Return _orderNo & ":" & _lineNo
    End Function

    Private Sub New()
        ' Marked as a child, the line is saved only through its order's DataPortal_Update, not on
        ' its own.
        MarkAsChild()
    End Sub

    Friend Shared Function NewSOD(ByVal header As SOH) As SOD
        ' The order number and transaction code are copied once here. Only the number is brought
        ' up to date again, in SOH.Save.
        Dim x As New SOD With {._header = header, ._orderNo = header.OrderNo, ._transType = header.TransCode}
        x._dueDate.Date = Today
        Return x
    End Function

    Friend Shared Function GetSOD(ByVal dr As SafeDataReader, ByVal header As SOH) As SOD
        Dim x As New SOD With {._header = header}
        x._orderNo = dr.GetString("ORDER_NO").Trim
        x._lineNo = dr.GetInt32("LINE_NO")
        x._transType = dr.GetString("TRANS_TYPE").Trim
        x._itemCode = dr.GetString("ITEM_CODE").Trim
        x._quantity = dr.GetDecimal("QUANTITY")
        x._unitPrice = dr.GetDecimal("UNIT_PRICE")
        x._dueDate.Text = dr.GetInt32("DUE_DATE")
        x._status = dr.GetString("STATUS").Trim
        x._invNo = dr.GetString("INV_NO").Trim
        ' A line loaded from the table starts clean, so a freshly fetched order is not dirty.
        x.MarkOld()
        Return x
    End Function

    Friend Sub Insert(ByVal cn As SqlConnection, ByVal dtb As String, ByVal lineNo As Integer)
        ' The number handed out by the header's save loop is stored on the line before it is
        ' written.
        _lineNo = lineNo
        Using cm As SqlCommand = cn.CreateSQLCommand
            ' IS_INTERFACED is written as '', which the SODInfoList filter counts as not yet
            ' passed to the ledger. Because Update deletes and reinserts every line, re-saving an
            ' order writes '' again for all its lines.
            cm.CommandText = String.Format("INSERT INTO velvatix_SO_DET{0} (ORDER_NO, LINE_NO, TRANS_TYPE, ITEM_CODE, QUANTITY, UNIT_PRICE, DUE_DATE, STATUS, INV_NO, IS_INTERFACED) " &
                                           "VALUES (@ORDER_NO, @LINE_NO, @TRANS_TYPE, @ITEM_CODE, @QUANTITY, @UNIT_PRICE, @DUE_DATE, @STATUS, @INV_NO, '')", dtb)
            cm.Parameters.AddWithValue("@ORDER_NO", _orderNo)
            cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
            cm.Parameters.AddWithValue("@TRANS_TYPE", _transType)
            cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode)
            cm.Parameters.AddWithValue("@QUANTITY", _quantity)
            cm.Parameters.AddWithValue("@UNIT_PRICE", _unitPrice)
            cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
            cm.Parameters.AddWithValue("@STATUS", _status)
            cm.Parameters.AddWithValue("@INV_NO", _invNo)
            cm.ExecuteNonQuery()
        End Using
        ' After its insert the line is clean, so the order's IsDirty no longer reports it.
        MarkOld()
    End Sub

End Class

''' <summary>Sales orders built by an import, posted (saved) together.</summary>
<Serializable()> _
Public Class SOHList
    Inherits List(Of SOH)

    ''' <summary>Saves every order with its lines and returns their numbers.</summary>
    Public Function PostRevision() As List(Of String)
        Dim ids As New List(Of String)
        For Each x As SOH In Me
            ' Orders are saved one at a time in list order, and the number is read from the object
            ' that Save returns. If one save throws, the orders after it are not saved and no list
            ' is returned.
            ids.Add(x.Save().OrderNo)
        Next
        Return ids
    End Function
End Class

''' <summary>Read-only invoiced sales order line (velvatix_SO_DET), as passed to the ledger interface.</summary>
<Serializable()> _
Public Class SODInfo
    Inherits ReadOnlyBase(Of SODInfo)

    Public ReadOnly Property OrderNo As String = String.Empty
    Public ReadOnly Property LineNo As Integer
    Public ReadOnly Property TransType As String = String.Empty
    Public ReadOnly Property ItemCode As String = String.Empty
    Public ReadOnly Property Quantity As Decimal
    Public ReadOnly Property InvNo As String = String.Empty

    ''' <summary>The sales document type of the line (its ledger interface codes).</summary>
    Public Function GetTransType() As SDInfo
        Return SDInfoList.GetSDInfo(_transType)
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return _orderNo & ":" & _lineNo
    End Function

    Private Sub New()
    End Sub

    Friend Shared Function GetSODInfo(ByVal dr As SafeDataReader) As SODInfo
        Dim x As New SODInfo
        x._orderNo = dr.GetString("ORDER_NO").Trim
        x._lineNo = dr.GetInt32("LINE_NO")
        x._transType = dr.GetString("TRANS_TYPE").Trim
        x._itemCode = dr.GetString("ITEM_CODE").Trim
        x._quantity = dr.GetDecimal("QUANTITY")
        x._invNo = dr.GetString("INV_NO").Trim
        Return x
    End Function

End Class

''' <summary>Invoiced sales order lines read for the ledger interface.</summary>
<Serializable()> _
Public Class SODInfoList
    Inherits ReadOnlyListBase(Of SODInfoList, SODInfo)

    ''' <summary>Invoiced lines not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableSI() As IEnumerable
        ' With InvNo Nothing, any line with a non-blank invoice number is selected.
        Return DataPortal.Fetch(Of SODInfoList)(New FilterCriteria(Nothing, False))
    End Function

    ''' <summary>Every invoiced line, passed to the ledger or not, so an interface can be tried again.</summary>
    Public Shared Function GetInterfaceableSI_Testing() As IEnumerable
        Return DataPortal.Fetch(Of SODInfoList)(New FilterCriteria(Nothing, True))
    End Function

    ''' <summary>The lines of the invoice not yet passed to the ledger.</summary>
    Public Shared Function GetInterfaceableSIByInvNo(ByVal pInvNo As String) As SODInfoList
        ' A blank number trims to "", not Nothing. It therefore selects lines whose INV_NO equals
        ' '' rather than every invoiced line.
        Return DataPortal.Fetch(Of SODInfoList)(New FilterCriteria(If(pInvNo, String.Empty).Trim, False))
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class FilterCriteria
        Friend ReadOnly InvNo As String
        Friend ReadOnly IncludeInterfaced As Boolean
        Friend Sub New(ByVal pInvNo As String, ByVal pIncludeInterfaced As Boolean)
            InvNo = pInvNo
            IncludeInterfaced = pIncludeInterfaced
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List-changed events are silenced and the list is opened for writing while rows are
        ' added. Both are restored after the readers and the connection are closed.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                ' Nothing means "any invoiced line" and is not bound as a parameter. Any other
                ' value, including "", is matched exactly through @INV_NO.
                Dim where As String = If(criteria.InvNo Is Nothing, "INV_NO IS NOT NULL AND INV_NO<>''", "INV_NO=@INV_NO")
                ' A NULL or '' flag, as written by SOD.Insert, both count as not yet passed. Only
                ' 'Y' is excluded.
                If Not criteria.IncludeInterfaced Then where &= " AND (IS_INTERFACED IS NULL OR IS_INTERFACED<>'Y')"
                ' Sorting by INV_NO first keeps the lines of each invoice together, in order and
                ' line sequence.
                cm.CommandText = String.Format("SELECT * FROM velvatix_SO_DET{0} WHERE {1} ORDER BY INV_NO, ORDER_NO, LINE_NO", Context.velvatixContext.CurrentBECode, where)
                If criteria.InvNo IsNot Nothing Then cm.Parameters.AddWithValue("@INV_NO", criteria.InvNo)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(SODInfo.GetSODInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
