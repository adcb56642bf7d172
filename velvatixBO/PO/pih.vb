' Holds a purchase invoice header and its lines as a CSLA editable root that can be loaded,
' validated, copied and saved to tables whose names end with the business-entity code kept in
' _DTB. A new invoice comes from NewPIHByType, which runs the invoice-entry create path, and an
' existing one from GetPIH, which reads the header row and then the detail rows. SaveINVEntry is
' the save path shown for invoice entry: it checks the target entity, dirtiness and validity,
' fills any [AUTO] references, and then hands off to CSLA, which writes the header and then the
' lines on one connection. Validity and dirtiness cover both the header and the Lines collection.
' Rules come partly from fixed checks and partly from the field schema, ordered by priority.
Imports System.Text
Imports velvatix
Imports velvatix.BO.LA
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.Action
Imports Csla
Imports Csla.Data

Namespace PO

    <Serializable()> _
    Partial Public Class PIH
        Inherits BusinessBase(Of PIH)
        Implements IDocLink
        Implements velvatix.Helper.IGenPartObject
        Implements IComparable

#Region " Business Methods "

#Region " Public Consts "
        ''' <summary>
        ''' Marker left in _invRef and _orderRef until save time; SaveINVEntry looks for this exact
        ''' text to decide whether to draw a new invoice number or create a dummy order.
        ''' </summary>
        Public Const AutoReference As String = "[AUTO]"
#End Region

#Region " Lines "
        ''' <summary>
        ''' Filled by FetchChildren on a fetch, otherwise created empty on first use of Lines.
        ''' </summary>
        Private _lines As PILines
        Public ReadOnly Property Lines() As PILines
            Get
                If _lines Is Nothing Then
                    ' Created lazily so a header that was never fetched still has a collection to
                    ' enumerate; even IsValid and IsDirty create it, because they read Lines.
                    _lines = PILines.NewPILines(Me)
                End If
                Return _lines
            End Get
        End Property
#End Region

#Region " Fields "
#Region " Adhoc - Not saved to DB"
        ''' <summary>
        ''' Only DelAddress reads and writes this; no fetch or save code touches it.
        ''' </summary>
        Private _delAddAdhoc As String
#End Region

#Region " FieldDB"
        ''' <summary>
        ''' Business-entity code appended to every table and procedure name used here, and compared
        ''' with the current entity before saving.
        ''' </summary>
        Friend _DTB As String

        ''' <summary>
        ''' Digits from GetNextInvRef or a fetched reference, or [AUTO] on a new invoice;
        ''' AddInsertParameters needs it to hold digits.
        ''' </summary>
        Private _invRef As String
        Private _suppCode As String
        Private _invDate As velvatix.Helper.SmartDate
        Private _suppInvRef As String
        ''' <summary>
        ''' Status is kept as text, for example "00" from DataPortal_Create, and parsed into
        ''' INHStatus by the Status property.
        ''' </summary>
        Private _status As String
        Private _invCd As String
        Private _transType As String
        Private _comments As String
        Private _payDate As velvatix.Helper.SmartDate
        Private _matchQty As velvatix.Helper.SmartFloat
        Private _matchVal1 As velvatix.Helper.SmartFloat
        Private _invPrd As velvatix.Helper.SmartPeriod
        Private _invQty As velvatix.Helper.SmartFloat
        Private _invVal1 As velvatix.Helper.SmartFloat
        Private _orderRef As String
        Private _linkText As String
        Private _analM0 As String
        Private _analM1 As String
        Private _analM2 As String
        Private _analM3 As String
        Private _analM4 As String
        Private _analM5 As String
        Private _analM6 As String
        Private _analM7 As String
        Private _analM8 As String
        Private _analM9 As String
        Private _idReleased As String
        Private _orderDate As velvatix.Helper.SmartDate
        Private _voidStatus As String
        Private _exSuppCode1 As String
        Private _exSuppCode2 As String
        Private _exText1 As String
        Private _exText2 As String
        Private _exText3 As String
        Private _exText4 As String
        Private _exText5 As String
        Private _exText6 As String
        Private _exText7 As String
        Private _exVal1 As Decimal
        Private _exVal2 As Decimal
        Private _exVal3 As Decimal
        Private _matchVal2 As velvatix.Helper.SmartFloat
        Private _matchVal3 As velvatix.Helper.SmartFloat
        Private _matchVal4 As velvatix.Helper.SmartFloat
        Private _invVal2 As velvatix.Helper.SmartFloat
        Private _invVal3 As velvatix.Helper.SmartFloat
        Private _invVal4 As velvatix.Helper.SmartFloat
#End Region

        ''' <summary>
        ''' Set to True only in the invoice-entry branch of DataPortal_Create; fetched objects leave
        ''' it False.
        ''' </summary>
        Public _isInvoiceEntry As Boolean
#End Region

#Region " Public Methods "
#Region " Copy "
        ''' <summary>
        ''' Returns a clone set up to be saved as a new invoice. The order ref is reset, status is
        ''' New, the release id is cleared, and every line is re-derived from the transaction type.
        ''' The invoice ref is reset to [AUTO], so a new number is drawn on save.
        ''' </summary>
        Public Function CopyPIH() As PIH
            ' The clone starts with every field of the source, including its lines, before the
            ' reset steps below.
            Dim newPIH As PIH = MyBase.Clone()
            ' Transaction settings are read from the source; the clone shares the same _transType,
            ' so the lookup is the same either way.
            Dim pdInfo As PDInfo = Me.TransTypeInfo()
            ' With manual references the user must type a new order number, so the ref is left
            ' empty; otherwise the [AUTO] marker makes SaveINVEntry create a dummy order.
            If Not Me.TransTypeInfo.ManualRef Then
                newPIH._orderRef = AutoReference
            Else
                newPIH._orderRef = String.Empty
            End If
            newPIH.Status = INHStatus.New_
            newPIH._idReleased = String.Empty
            newPIH._invRef = AutoReference
            For Each line As PILine In newPIH.Lines
                ' Each line is rebuilt from the transaction type rather than trusting the values
                ' copied from the source, so a copy follows the current settings of that type.
                line.SetAsNew()
                line.TransCd = pdInfo.D_C
                line.StockUpd = If(pdInfo.UpdateStock, "Y", "")
                line.LineVal = pdInfo.CalCode2ValueOrdinal(pdInfo.LineValue)
                line.MatchVal = pdInfo.CalCode2ValueOrdinal(pdInfo.MatchValue1)
                line.BcheckValue = pdInfo.CalCode2ValueOrdinal(pdInfo.BudgetValue)
                line.TransType = newPIH._transType
                ' Keeps the source line number in OrigLineNo so the copied line can be traced back
                ' to it.
                line.OrigLineNo = line._transLine
                line.OrderDate = newPIH._orderDate.DBValue
                ' The status is assigned against the source header (Me), not the clone.
                POStateMachine.AssignStatusFor_NewPILine(line, Me)
                ' Recalculation runs after all derived fields are set, because it uses LineVal,
                ' MatchVal and the other values set above.
                line.Recalculate()
            Next
            ' MarkNew makes CSLA insert the clone on save instead of updating the source row, and
            ' CheckRules refreshes broken rules for the reset fields.
            newPIH.MarkNew()
            newPIH.ValidationRules.CheckRules()
            Return newPIH
        End Function
#End Region

        Private Sub Prepare_NewLines_BeforeSaving()
            For Each line As PILine In Me.Lines
                ' Sets the suppression flag on every line, so line recalculation is held back
                ' while the flag stays on.
                line._SuppressCalculation = True
            Next
        End Sub
#End Region

#Region " Prop - DelAddress "
        Public Property DelAddress() As String
            Get
                If String.IsNullOrEmpty(_delAddAdhoc) Then
                    ' An empty or null value is replaced by the printable label of this entity's
                    ' own name and address, so the getter never returns empty unless that label is
                    ' empty.
                    _delAddAdhoc = MiscExtensions.ToPrintableLabel(NAInfoList.GetMyNAInfo())
                End If
                Return _delAddAdhoc
            End Get
            Set(ByVal Value As String)
                ' Null is turned into empty text before comparing; setting empty text makes the
                ' next read fall back to the default label again.
                Value = Nz(Value, String.Empty)
                If Not Value.Equals(_delAddAdhoc) Then
                    _delAddAdhoc = Value
                    PropertyHasChanged("DelAddress")
                End If
            End Set
        End Property
#End Region

#Region "Calculations"
        Public ReadOnly Property SuppAccBalnce() As String
            Get
                ' Two lookups: the supplier's account code from the supplier record, then that
                ' account's balance, formatted with a debit or credit marker.
                Return CAInfoList.GetCAInfo(Me.GetSuppInfo.AccntCode).AccBalnce.ToFinancialAmountWithDC
            End Get
        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' The header is only valid when every line is valid too, so one bad line blocks
                ' IsSavable and SaveINVEntry.
                Return MyBase.IsValid AndAlso _
                       Lines.IsValid
            End Get
        End Property

        Public Overrides ReadOnly Property IsDirty() As Boolean
            Get
                ' Any edited line makes the whole invoice dirty, so editing only lines still
                ' passes the NOTDIRTY check in SaveINVEntry.
                Return MyBase.IsDirty OrElse _
                       Lines.IsDirty
            End Get
        End Property

        ''' <summary>
        ''' Reads a six-character value starting at position 219 of the settings row for this entity
        ''' and uses it as the invoice number; no increment is done in this method.
        ''' </summary>
        Public Sub GetNextInvRef()
            Dim strCommand As String
            ' _DTB is placed into the statement text directly, not passed as a parameter.
            strCommand = <Script>SELECT SUBSTRING(SUN_DATA,219,6) FROM [SSRFMSC] 
                                  WHERE ([SUN_DB] = '<%= _DTB %>') AND ([KEY_FIELDS]= '<%= _DTB %>') AND ([SUN_TB]= 'LDG')
                         </Script>.Value
            Using Cm = ConnectionManager.GetManager
                Using cmd = CreateSQLCommand(Cm.Connection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = strCommand.Trim
                    Dim result As Object = cmd.ExecuteScalar()
                    ' A null result falls back to 1, so an empty row gives "000001"; a stored
                    ' "000123" becomes 123 and is written back as "000123".
                    Me._invRef =
                        String.Format("{0:000000}", CInt(DNz(result, 1)))
                End Using
            End Using
        End Sub
#Region "Business Data"

        Public Function BrokenRulesMsg() As String
            ' A valid invoice gives empty text, so callers can test the result for emptiness.
            If Me.IsValid Then Return String.Empty
            Dim br As New StringBuilder
            If Not Me.IsValid Then
                br.Append(MyBase.BrokenRulesCollection.ToString)
                br.AppendLine()
                For Each line As PILine In Me.Lines
                    If Not line.IsValid Then
                        br.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), _
                                        line.TransLine)
                        br.AppendLine()
                        br.AppendFormat("---- {0}", _
                                        line.BrokenRulesCollection.ToString)
                        br.AppendLine()
                    End If
                Next
            End If
            Return br.ToString
        End Function

        Public Function TransTypeInfo() As PDInfo
            ' The lookup runs on every call, so a change of TransType is seen right away.
            Return PDInfoList.GetPDInfo(_transType)
        End Function

#End Region

#Region " Prop - Adhoc "
        Public ReadOnly Property SuppAccountName() As String
            Get
                Return String.Format("{0}-{1}", _
                                     Me.GetSuppInfo.AccntCode, CAInfoList.GetDescription(Me.GetSuppInfo.AccntCode))
            End Get
        End Property
#End Region

#Region "Order Reference"
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' For example, an order ref of "000045" gives "PO#000045"; the [AUTO] marker gives
            ' "PO#[AUTO]" until the invoice is saved.
            Return "PO#" & _orderRef
        End Function

        Public Function IDocLink_Get_TransType() As String Implements IDocLink.Get_TransType
            ' Always reports "PO" whatever the invoice's own transaction type.
            Return "PO"
        End Function

#End Region

        Public Sub RecalculateOrderValue()
            With Lines
                ' The invoice value is the sum of each line's match value, not its line value, and
                ' the quantity is the sum of purchase quantities.
                Dim totals = New With {.Val = Lines.Sum(Function(line As PILine) line.SMatchVal), _
                                       .Qty = Lines.Sum(Function(line As PILine) line.SPurchQty)}
                ' Goes through the public setters, so the totals are parsed, rounded with RoundBV
                ' and raise change notifications like user input.
                Me.InvVal1 = totals.Val
                Me.InvQty = totals.Qty
            End With
        End Sub

        Private Sub UpdateOrderBalance()
            Try
                ' Order balances are only touched for transaction types that update stock or only
                ' the order balance.
                If Me.TransTypeInfo.UpdateStock OrElse Me.TransTypeInfo.UpdateOnlyOrderBal Then
                    For Each line As PILine In Me.Lines
                        line.UpdateOrderBalance()
                    Next
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

        Private Sub UpdatePurchPrice()
            ' Each line updates its own purchase price; there is no exception handling here, so a
            ' failure goes up to the caller.
            For Each line As PILine In Me.Lines
                line.UpdatePurchasePrice()
            Next
        End Sub

#End Region

#Region "Properties"

#Region " InvRef "
        ''' <summary>
        ''' Marks InvRef as the primary key and not an identity column for data-bound tools.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property InvRef() As [String]
            Get
                Return _invRef
            End Get
        End Property
#End Region

#Region " Property Supplier "
        Public Property SuppCode() As String
            Get
                Return _suppCode
            End Get
            Set(ByVal Value As String)
                ' CanWriteProperty with True checks write access for the property before any
                ' change.
                CanWriteProperty("SuppCode", True)
                ' Null becomes empty text, so the comparison below and the Trim calls in
                ' AddInsertParameters get a string.
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _suppCode.Equals(Value) Then
                    _suppCode = Value
                    ' Raised only on a real change, so setting the same value leaves the object
                    ' clean and skips rule checks.
                    PropertyHasChanged("SuppCode")
                End If
            End Set
        End Property

        Public ReadOnly Property SuppAddress() As String
            Get
                ' An empty supplier code gives empty text without a lookup; ExSuppAdd1 and
                ' ExSuppAdd2 do not have this check.
                If String.IsNullOrEmpty(_suppCode) Then
                    Return String.Empty
                Else
                    Return MiscExtensions.ToPrintableLabel(
                                CLInfoList.GetCLInfo(_suppCode))
                End If
            End Get
        End Property

        Public Function GetSuppInfo() As LA.CLInfo
            Return CLInfoList.GetCLInfo(_suppCode)
        End Function

#End Region

#Region " Date Properties "
        Public Property InvDate() As String
            Get
                Return _invDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvDate", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                ' The comparison and the store both go through the SmartDate, so the value is kept
                ' as date text and not as a raw string field.
                If Not _invDate.Equals(Value) Then
                    _invDate.Text = Value
                    PropertyHasChanged("InvDate")
                End If
            End Set
        End Property
#End Region

#Region " SuppInvRef "
        Public Property SuppInvRef() As String
            Get
                Return _suppInvRef
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("SuppInvRef", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _suppInvRef.Equals(Value) Then
                    _suppInvRef = Value
                    PropertyHasChanged("SuppInvRef")
                End If
            End Set
        End Property
#End Region

#Region " Status "
        Public Property Status() As INHStatus
            Get
                ' A null status reads as 0; "00" or "0" both parse to the INHStatus member whose
                ' value is 0.
                Return CType(CInt(Nz(_status, CStr(0))), INHStatus)
            End Get
            Friend Set(ByVal Value As INHStatus)
                ' The current value is read through the getter, so a null _status counts as 0 for
                ' this comparison.
                If Status <> Value Then
                    _status = Value
                    PropertyHasChanged("Status")
                End If
            End Set
        End Property
#End Region

#Region " InvCD "
        Public Property InvCd() As String
            Get
                Return _invCd
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvCd", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invCd.Equals(Value) Then
                    _invCd = Value
                    PropertyHasChanged("InvCd")
                End If
            End Set
        End Property
#End Region

#Region " TransType "
        Public Property TransType() As String
            Get
                Return _transType
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("TransType", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                ' Changing the type does not re-derive lines or InvCd; CopyPIH and
                ' DataPortal_Create are where values are taken from the type's settings.
                If Not _transType.Equals(Value) Then
                    _transType = Value
                    PropertyHasChanged("TransType")
                End If
            End Set
        End Property

#End Region

#Region " Comments "
        Public Property Comments() As String
            Get
                Return _comments
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Comments", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _comments.Equals(Value) Then
                    _comments = Value
                    PropertyHasChanged("Comments")
                End If
            End Set
        End Property
#End Region

#Region " Dates "

#Region " PayDate "
        Public Property PayDate() As String
            Get
                Return _payDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("PayDate", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _payDate.Equals(Value) Then
                    _payDate.Text = Value
                    PropertyHasChanged("PayDate")
                End If
            End Set
        End Property
#End Region

#Region " MatchQty "
        Public Property MatchQty() As String
            Get
                ' The value is shown as a formatted business amount instead of the typed text.
                Return _matchQty.Float.ToBusinessAmountStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("MatchQty", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _matchQty.Equals(Value) Then
                    ' Text is parsed into the SmartFloat and then rounded with RoundBV, so the
                    ' stored value is the rounded one and later reads show that.
                    _matchQty.Text = Value
                    _matchQty.Float = _matchQty.Float.RoundBV
                    PropertyHasChanged("MatchQty")
                End If
            End Set
        End Property
#End Region

#Region " MatchVal1 "
        Public Property MatchVal1() As String
            Get
                Return _matchVal1.Float.ToBusinessAmountStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("MatchVal1", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _matchVal1.Equals(Value) Then
                    _matchVal1.Text = Value
                    ' Same parse-and-round as MatchQty; RecalculateOrderValue does not set this,
                    ' only InvVal1 and InvQty.
                    _matchVal1.Float = _matchVal1.Float.RoundBV
                    PropertyHasChanged("MatchVal1")
                End If
            End Set
        End Property
#End Region

#Region " InvPrd "
        Public Property InvPrd() As String
            Get
                ' A SmartPeriod holds the period; DataPortal_Create fills it with the current
                ' period for new invoice entries.
                Return _invPrd.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvPrd", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invPrd.Equals(Value) Then
                    _invPrd.Text = Value
                    PropertyHasChanged("InvPrd")
                End If
            End Set
        End Property
#End Region

#End Region

#Region " InvQty "
        Public Property InvQty() As String
            Get
                Return _invQty.Float.ToBusinessAmountStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvQty", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invQty.Equals(Value) Then
                    _invQty.Text = Value
                    ' RecalculateOrderValue writes here, so a manual value is overwritten the next
                    ' time totals are recalculated.
                    _invQty.Float = _invQty.Float.RoundBV
                    PropertyHasChanged("InvQty")
                End If
            End Set
        End Property
#End Region

#Region " InvVal1 "
        Public Property InvVal1() As String
            Get
                Return _invVal1.Float.ToBusinessAmountStr
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvVal1", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invVal1.Equals(Value) Then
                    _invVal1.Text = Value
                    ' Rounded like InvQty; it holds the summed line match values after
                    ' RecalculateOrderValue.
                    _invVal1.Float = _invVal1.Float.RoundBV
                    PropertyHasChanged("InvVal1")
                End If
            End Set
        End Property
#End Region

#Region " Doc Link "
        ''' <summary>
        ''' Holds [AUTO] until SaveINVEntry swaps in the number of the dummy order it saves; it is
        ''' also the reference shown by Get_DOL_Reference.
        ''' </summary>
        Public Property OrderRef() As String
            Get
                Return _orderRef
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("OrderRef", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _orderRef.Equals(Value) Then
                    _orderRef = Value
                    PropertyHasChanged("OrderRef")
                End If
            End Set
        End Property

        Public Property LinkText() As String
            Get
                Return _linkText
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("LinkText", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _linkText.Equals(Value) Then
                    _linkText = Value
                    PropertyHasChanged("LinkText")
                End If
            End Set
        End Property
#End Region

#Region " Analysis Column "

#Region " AnalM0 "
        ''' <summary>
        ''' AnalM0 to AnalM9 follow the same pattern, are copied one to one onto the dummy order,
        ''' and are left out of the category lookup rule in AddBusinessRules.
        ''' </summary>
        Public Property AnalM0() As String
            Get
                Return _analM0
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM0", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM0.Equals(Value) Then
                    _analM0 = Value
                    PropertyHasChanged("AnalM0")
                End If
            End Set
        End Property
#End Region

#Region " AnalM1 "
        Public Property AnalM1() As String
            Get
                Return _analM1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM1", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM1.Equals(Value) Then
                    _analM1 = Value
                    PropertyHasChanged("AnalM1")
                End If
            End Set
        End Property
#End Region

#Region " AnalM2 "
        Public Property AnalM2() As String
            Get
                Return _analM2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM2", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM2.Equals(Value) Then
                    _analM2 = Value
                    PropertyHasChanged("AnalM2")
                End If
            End Set
        End Property
#End Region

#Region " AnalM3 "
        Public Property AnalM3() As String
            Get
                Return _analM3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM3", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM3.Equals(Value) Then
                    _analM3 = Value
                    PropertyHasChanged("AnalM3")
                End If
            End Set
        End Property
#End Region

#Region " AnalM4 "
        Public Property AnalM4() As String
            Get
                Return _analM4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM4", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM4.Equals(Value) Then
                    _analM4 = Value
                    PropertyHasChanged("AnalM4")
                End If
            End Set
        End Property
#End Region

#Region " AnalM5 "
        Public Property AnalM5() As String
            Get
                Return _analM5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM5", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM5.Equals(Value) Then
                    _analM5 = Value
                    PropertyHasChanged("AnalM5")
                End If
            End Set
        End Property
#End Region

#Region " AnalM6 "
        Public Property AnalM6() As String
            Get
                Return _analM6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM6", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM6.Equals(Value) Then
                    _analM6 = Value
                    PropertyHasChanged("AnalM6")
                End If
            End Set
        End Property
#End Region

#Region " AnalM7 "
        Public Property AnalM7() As String
            Get
                Return _analM7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM7", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM7.Equals(Value) Then
                    _analM7 = Value
                    PropertyHasChanged("AnalM7")
                End If
            End Set
        End Property
#End Region

#Region " AnalM8 "
        Public Property AnalM8() As String
            Get
                Return _analM8
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM8", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM8.Equals(Value) Then
                    _analM8 = Value
                    PropertyHasChanged("AnalM8")
                End If
            End Set
        End Property
#End Region

#Region " AnalM9 "
        Public Property AnalM9() As String
            Get
                Return _analM9
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AnalM9", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _analM9.Equals(Value) Then
                    _analM9 = Value
                    PropertyHasChanged("AnalM9")
                End If
            End Set
        End Property
#End Region

#End Region

#Region " IdReleased "
        ''' <summary>
        ''' CopyPIH clears this so a copied invoice starts without a release id.
        ''' </summary>
        Public Property IdReleased() As String
            Get
                Return _idReleased
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("IdReleased", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _idReleased.Equals(Value) Then
                    _idReleased = Value
                    PropertyHasChanged("IdReleased")
                End If
            End Set
        End Property
#End Region

#Region " OrderDate "
        Public Property OrderDate() As String
            Get
                ' CopyPIH copies the DBValue of this date onto each copied line.
                Return _orderDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("OrderDate", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _orderDate.Equals(Value) Then
                    _orderDate.Text = Value
                    PropertyHasChanged("OrderDate")
                End If
            End Set
        End Property

        Public Function SOrderDate() As velvatix.Helper.SmartDate
            ' Gives callers the typed SmartDate instead of its text form.
            Return _orderDate
        End Function
#End Region

#Region " VoidStatus "
        Public Property VoidStatus() As String
            Get
                Return _voidStatus
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("VoidStatus", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _voidStatus.Equals(Value) Then
                    _voidStatus = Value
                    PropertyHasChanged("VoidStatus")
                End If
            End Set
        End Property
#End Region

#Region " ExSuppCode1 "
        Public Property ExSuppCode1() As String
            Get
                Return _exSuppCode1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExSuppCode1", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exSuppCode1.Equals(Value) Then
                    _exSuppCode1 = Value
                    PropertyHasChanged("ExSuppCode1")
                End If
            End Set
        End Property

        Public ReadOnly Property ExSuppAdd1() As String
            Get
                ' Looks up the party code even when it is empty; the printable label of that
                ' lookup is returned as is.
                Return MiscExtensions.ToPrintableLabel(NAInfoList.GetNAInfo(_exSuppCode1))
            End Get
        End Property

        Public Property ExSuppCode2() As String
            Get
                Return _exSuppCode2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExSuppCode2", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exSuppCode2.Equals(Value) Then
                    _exSuppCode2 = Value
                    PropertyHasChanged("ExSuppCode2")
                End If
            End Set
        End Property

        Public ReadOnly Property ExSuppAdd2() As String
            Get
                ' Same lookup as ExSuppAdd1, for the second party code.
                Return MiscExtensions.ToPrintableLabel(NAInfoList.GetNAInfo(_exSuppCode2))
            End Get
        End Property
#End Region

#Region " ExText "

#Region " ExText1 "
        Public Property ExText1() As String
            Get
                Return _exText1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText1", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText1.Equals(Value) Then
                    _exText1 = Value
                    PropertyHasChanged("ExText1")
                End If
            End Set
        End Property
#End Region

#Region " ExText2 "
        Public Property ExText2() As String
            Get
                Return _exText2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText2", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText2.Equals(Value) Then
                    _exText2 = Value
                    PropertyHasChanged("ExText2")
                End If
            End Set
        End Property
#End Region

#Region " ExText3 "
        Public Property ExText3() As String
            Get
                Return _exText3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText3", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText3.Equals(Value) Then
                    _exText3 = Value
                    PropertyHasChanged("ExText3")
                End If
            End Set
        End Property
#End Region

#Region " ExText4 "
        Public Property ExText4() As String
            Get
                Return _exText4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText4", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText4.Equals(Value) Then
                    _exText4 = Value
                    PropertyHasChanged("ExText4")
                End If
            End Set
        End Property
#End Region

#Region " ExText5 "
        Public Property ExText5() As String
            Get
                Return _exText5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText5", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText5.Equals(Value) Then
                    _exText5 = Value
                    PropertyHasChanged("ExText5")
                End If
            End Set
        End Property
#End Region

#Region " ExText6 "
        Public Property ExText6() As String
            Get
                Return _exText6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText6", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText6.Equals(Value) Then
                    _exText6 = Value
                    PropertyHasChanged("ExText6")
                End If
            End Set
        End Property
#End Region

#Region " ExText7 "
        Public Property ExText7() As String
            Get
                Return _exText7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("ExText7", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _exText7.Equals(Value) Then
                    _exText7 = Value
                    PropertyHasChanged("ExText7")
                End If
            End Set
        End Property
#End Region

#End Region

#Region " ExVal1 "
        ''' <summary>
        ''' Decimal values need no null handling, so the setter only checks access and change.
        ''' </summary>
        Public Property ExVal1() As Decimal
            Get
                Return _exVal1
            End Get
            Set(ByVal Value As Decimal)
                CanWriteProperty("ExVal1", True)
                ' Equals on Decimal compares values, so 1.0 and 1.00 count as equal and raise no
                ' change.
                If Not _exVal1.Equals(Value) Then
                    _exVal1 = Value
                    PropertyHasChanged("ExVal1")
                End If
            End Set
        End Property
#End Region

#Region " ExVal2 "
        Public Property ExVal2() As Decimal
            Get
                Return _exVal2
            End Get
            Set(ByVal Value As Decimal)
                CanWriteProperty("ExVal2", True)
                If Not _exVal2.Equals(Value) Then
                    _exVal2 = Value
                    PropertyHasChanged("ExVal2")
                End If
            End Set
        End Property
#End Region

#Region " ExVal3 "
        Public Property ExVal3() As Decimal
            Get
                Return _exVal3
            End Get
            Set(ByVal Value As Decimal)
                CanWriteProperty("ExVal3", True)
                If Not _exVal3.Equals(Value) Then
                    _exVal3 = Value
                    PropertyHasChanged("ExVal3")
                End If
            End Set
        End Property
#End Region

#Region " MatchVal2 "
        Public Property MatchVal2() As String
            Get
                ' Unlike MatchVal1, the MatchVal2 to MatchVal4 and InvVal2 to InvVal4 properties
                ' store and return raw text without RoundBV or amount formatting.
                Return _matchVal2.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("MatchVal2", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _matchVal2.Equals(Value) Then
                    ' The text is stored unrounded; the DBValue of the SmartFloat is what
                    ' AddInsertParameters saves.
                    _matchVal2.Text = Value
                    PropertyHasChanged("MatchVal2")
                End If
            End Set
        End Property
#End Region

#Region " MatchVal3 "
        Public Property MatchVal3() As String
            Get
                Return _matchVal3.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("MatchVal3", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _matchVal3.Equals(Value) Then
                    _matchVal3.Text = Value
                    PropertyHasChanged("MatchVal3")
                End If
            End Set
        End Property
#End Region

#Region " MatchVal4 "
        Public Property MatchVal4() As String
            Get
                Return _matchVal4.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("MatchVal4", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _matchVal4.Equals(Value) Then
                    _matchVal4.Text = Value
                    PropertyHasChanged("MatchVal4")
                End If
            End Set
        End Property
#End Region

#Region " InvVal2 "
        Public Property InvVal2() As String
            Get
                Return _invVal2.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvVal2", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invVal2.Equals(Value) Then
                    _invVal2.Text = Value
                    PropertyHasChanged("InvVal2")
                End If
            End Set
        End Property
#End Region

#Region " InvVal3 "
        Public Property InvVal3() As String
            Get
                Return _invVal3.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvVal3", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invVal3.Equals(Value) Then
                    _invVal3.Text = Value
                    PropertyHasChanged("InvVal3")
                End If
            End Set
        End Property
#End Region

#Region " InvVal4 "
        Public Property InvVal4() As String
            Get
                Return _invVal4.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("InvVal4", True)
                If IsNothing(Value) Then
                    Value = String.Empty
                End If
                If Not _invVal4.Equals(Value) Then
                    _invVal4.Text = Value
                    PropertyHasChanged("InvVal4")
                End If
            End Set
        End Property
#End Region

#End Region

#Region "Criteria"

        ''' <summary>
        ''' Passed through the data portal: _invRef selects the row to fetch, and a non-empty
        ''' _transType switches DataPortal_Create to the invoice-entry defaults.
        ''' </summary>
        <Serializable()> Friend Class Criteria
            Public _invRef As String = String.Empty
            Public _transType As String = String.Empty
            ''' <summary>
            ''' Only the reference is taken here; NewPIHByType sets _transType afterwards.
            ''' </summary>
            Public Sub New(ByVal pInvRef As String)
                _invRef = pInvRef
            End Sub
        End Class

#End Region

        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value to identify the object, so two PIH objects with the same
            ' invoice ref count as the same object.
            Return _invRef
        End Function

        ''' <summary>
        ''' Compares trimmed references as strings, for example "000010" against " 000009 " gives 1;
        ''' a null argument throws when ToString is called.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim cs As String = IDObject.ToString
            Dim sInvRef As String = cs.Trim
            If _invRef.Trim < sInvRef Then
                Return -1
            ElseIf _invRef.Trim > sInvRef Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' The base CheckRules only covers the header; this overload also reruns the rules of every
        ''' line, as GetPIH needs after a fetch.
        ''' </summary>
        Public Overloads Sub CheckRules() 'Includes Child Objects
            Me.ValidationRules.CheckRules()
            For Each line As PILine In Me.Lines
                line.CheckRules()
            Next
        End Sub

#Region " Validation "

#Region " Common Rules "
        Private Shared Function Check_SuppInvRef(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'Supplier Invoice Ref Is a required field in invoice header
            'But Invoice Entry with Close year PO transfer doesn't require this
            'Check if any line is unposted, if yes. required
            Dim target_PIH As PIH = DirectCast(target, PIH)
            ' A supplier invoice ref that is already filled passes at once, with no need to look
            ' at lines.
            If Not String.IsNullOrEmpty(target_PIH.SuppInvRef) Then Return True
            Dim lQuery = From line In target_PIH.Lines
                         Where Not (line.InvStatus = InvoiceLineStatus.Match_H OrElse _
                                    line.InvStatus = InvoiceLineStatus.Awaiting)
            ' With no lines, or with every line Match_H or Awaiting, the ref is optional; for
            ' example, one Awaiting line and one line in any other status makes it required.
            If lQuery.Count = 0 Then Return True
            ' Hands off to the standard required-string rule so the broken-rule message matches
            ' the other required fields.
            Return Csla.Validation.CommonRules.StringRequired(target, e)
        End Function

        Private Sub AddSharedCommonRules()
            ' Priority 0 rules: supplier code must be present and known, invoice date must be
            ' present, and the supplier invoice ref follows Check_SuppInvRef.
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "SuppCode", 0)
            ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, "SuppCode", 0)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "InvDate", 0)
            ValidationRules.AddRule(AddressOf Check_SuppInvRef, "SuppInvRef", 0)
        End Sub

#End Region

#Region "Validation"
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            ' Per-field rules come from the schema of PIH: required at priority 0, pattern at
            ' priority 1, lookup at priority 2, so the cheaper checks are ordered first.
            For Each f As BusinessRules.ClassField In ClassSchema(Of PIH)._fieldList
                If f.Required Then ValidationRules.AddRule( _
                        AddressOf Csla.Validation.CommonRules.StringRequired, f.FieldName, 0)
                If Not String.IsNullOrEmpty(f.RegexPattern) Then ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
                ' Any schema field mapped to a category, other than AnalM0 to AnalM9, must hold a
                ' live lookup code.
                If Not f.FieldName.MatchesRegExp("^AnalM[0-9]$", True) AndAlso CATMAPInfoList.ContainsCode(f.FieldName, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)
                ElseIf f.FieldName.MatchesRegExp("^SuppCode$", True) Then
                    ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, f.FieldName, 2)
                ElseIf f.FieldName.MatchesRegExp("^ExSuppCode[12]$", True) Then     'party codes
                    ValidationRules.AddRule(AddressOf NAInfoList.ContainsCode, f.FieldName, 2)
                End If
            Next
            ' The base rules are added last, after all rules built here.
            MyBase.AddBusinessRules()
        End Sub
#End Region
#End Region

#Region " Factory Methods "

        Public Shared Function BlankPIH(ByVal pTransType As String) As PIH
            ' Created without the data portal, so no create defaults are applied and only the
            ' transaction type is set.
            Dim pih As New PIH
            pih._transType = pTransType
            'This is only used for AfterFetch, BeforeUpdate, AfterUpdate. No rules to apply.
            'Child classes should apply rules afterfetch 
            Return pih
        End Function

        Public Shared Function NewPIHByType(ByVal pTransType As String) As PIH
            Dim oTT As PDInfo = PDInfo.EmptyPDInfo("")
            ' ContainsCode fills oTT when the code is found; only types flagged for invoice entry
            ' may be created.
            If PDInfoList.ContainsCode(pTransType, oTT) Then
                If oTT.InvEntry Then
                    Dim crit As New Criteria(AutoReference)
                    crit._transType = pTransType
                    ' The data portal runs DataPortal_Create with [AUTO] and the type, which
                    ' applies the invoice-entry defaults.
                    Return Csla.DataPortal.Create(Of PIH)(crit)
                End If
            End If
            ExceptionThower.BusinessRuleStop(
                SatResourceProxy.ResStr("Transaction type {0} doesn't support Invoice Entry"), pTransType)
            ' Reached only when BusinessRuleStop returns, and gives back a blank object of the
            ' requested type.
            Return BlankPIH(pTransType)
        End Function

        Public Shared Function GetPIH(ByVal pInvRef As String) As PIH
            ' The fetch itself runs no rules, so rules are checked here afterwards.
            Dim pih As PIH = Csla.DataPortal.Fetch(Of PIH)(New Criteria(pInvRef))
            ' Completed invoices skip the check, so they come back without broken rules even if
            ' current rules would fail.
            If pih.Status <> INHStatus.Complete Then
                pih.CheckRules()
            End If
            Return pih
        End Function

        Private Sub Check_SavingTarget()
            ' Every table and procedure name is suffixed with _DTB, so saving from another entity
            ' would write into that entity's tables; this stops that.
            If Not _DTB.Equals(velvatixContext.CurrentBECode) Then
                ExceptionThower.BusinessRuleStop( _
                     SatResourceProxy.ResStr("Invoice# {0} is created for Business Entity {1}. You can not save it to {2}"), _
                     _invRef, _DTB, velvatixContext.CurrentBECode)
            End If
        End Sub
#End Region

#End Region

#Region " Data Access "

        Private Function GenerateDummyPO() As POH 'Invoice Entry, this reduce the hurtle of the VELVATIX creating PO mentally
            ' The order is built from header values only; lines are not copied onto it.
            Dim po As POH = POH.NewDummyPOH(_transType)
            ' The dummy order is dated with the invoice date, not with this invoice's OrderDate.
            po.OrderDate = _invDate.DBValue
            po.SuppCode = Me.SuppCode
            po.ExSuppCode1 = Me.ExSuppCode1
            po.ExSuppCode2 = Me.ExSuppCode2
            po.ExText1 = Me.ExText1
            po.ExText2 = Me.ExText2
            po.ExText3 = Me.ExText3
            po.ExText4 = Me.ExText4
            po.ExText5 = Me.ExText5
            po.ExText6 = Me.ExText6
            po.ExText7 = Me.ExText7
            po.ExVal1 = Me.ExVal1
            po.ExVal2 = Me.ExVal2
            po.ExVal3 = Me.ExVal3
            po.Comments = Me.Comments
            po.AnalM0 = Me.AnalM0
            po.AnalM1 = Me.AnalM1
            po.AnalM2 = Me.AnalM2
            po.AnalM3 = Me.AnalM3
            po.AnalM4 = Me.AnalM4
            po.AnalM5 = Me.AnalM5
            po.AnalM6 = Me.AnalM6
            po.AnalM7 = Me.AnalM7
            po.AnalM8 = Me.AnalM8
            po.AnalM9 = Me.AnalM9
            ' A fixed delivery address value is always used for the dummy order.
            po.DelAdd = "0000000000"
            po.Status = POHStatus.EnteredAsInv 'Don't allow VELVATIX to change the value of the status
            ' The saved order is returned so its generated OrderRef can be read by SaveINVEntry.
            Return po.SavePO
        End Function

        Public Function SaveINVEntry() As PIH
            ' Order of checks: target entity, then dirtiness, then validity; each stops the save
            ' by raising an exception before anything is written.
            Check_SavingTarget()
            If Not IsDirty() Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not IsSavable Then 'Check if the root is savable, but not includes its child collection
                Dim bbm As String = String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PIH"))
                ' BrokenRulesMsg adds the header rules and the rules of each invalid line under
                ' the INVALID text.
                bbm &= Environment.NewLine & BrokenRulesMsg()
                Throw New Csla.Validation.ValidationException(bbm)
            End If
            ' Only a new invoice with an [AUTO] order ref gets a dummy order; a manually typed ref
            ' or an existing invoice keeps its ref.
            If Me.IsNew AndAlso _orderRef = AutoReference Then
                'For Invoice Entry with TransType : Only option. Reference get recycle from PO
                Dim generatedOrderRef As String = String.Empty
                ' The dummy order is saved in its own call, before the invoice save begins.
                generatedOrderRef = GenerateDummyPO.OrderRef
                _orderRef = generatedOrderRef
            End If
            ' The number is drawn only now, just before saving, so an invoice that is never saved
            ' uses none.
            If _invRef = AutoReference Then GetNextInvRef()
            ' ApplyEdit closes any open edit level first, because CSLA refuses to save an object
            ' that is still being edited.
            ApplyEdit()
            ' The cached INHInfoList is cleared before the save, so the next list read (also used
            ' by myQueryList) reloads.
            INHInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' RunLocal makes the data portal run this create on the calling machine, with no server
        ''' trip.
        ''' </summary>
        <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            If Not String.IsNullOrEmpty(criteria._transType) Then
                'This is used by Invoice Entry only
                _isInvoiceEntry = True
                _transType = criteria._transType
                _invRef = AutoReference
                Dim pdEntryDefaults As PDInfo = TransTypeInfo()
                _invCd = pdEntryDefaults.D_C
                _status = String.Format("{0:00}", 0)
                _invPrd.Text = CStr(SmartPeriod.CurrentPeriod.DBValue)
                _orderDate.Date = Today
                _orderRef = AutoReference
            End If
            'Under normal circumstances CREATE meant the record was not in the DB yet
            'SO: RolesCheck and no need to fetch invRef from DB
            _invRef = criteria._invRef
            ' Rules are checked at once so a new invoice shows its required fields as broken
            ' before the user types anything.
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using Cm = ConnectionManager.GetManager
                ExecuteFetch(Cm.Connection, criteria)
            End Using
        End Sub

        Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
            Dim sCommand1, sCommand2 As String
            ' Header and detail tables are named with _DTB, and the invoice ref is passed as a
            ' parameter.
            sCommand1 = <Script>SELECT * FROM SPMFINV<%= _DTB %> WHERE INV_REF = @INV_REF</Script>.Value
            sCommand2 = <Script> SELECT * FROM SPMFDET<%= _DTB %> WHERE HIGH_REF = @INV_REF ORDER BY [TRANS_LINE]</Script>.Value
            Using cmd = CreateSQLCommand(cn)
                cmd.CommandType = CommandType.Text
                ' A null reference is sent as empty text; the same parameter is reused by the
                ' detail query below.
                cmd.Parameters.AddWithValue("@INV_REF", If(criteria._invRef, String.Empty))
                cmd.CommandText = sCommand1.Trim
                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    ' The result of Read is not checked; with no matching header row, the reads in
                    ' FetchObject have no current row to read.
                    dr.Read()
                    FetchObject(dr)
                End Using
                ' Details are read in TRANS_LINE order on the same command after the header reader
                ' is closed, as one connection can only hold one open reader.
                cmd.CommandText = sCommand2.Trim
                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    FetchChildren(dr)
                End Using
            End Using
        End Sub

        Private Sub FetchObject(ByVal dr As SafeDataReader)
            _invRef = dr.GetString("INV_REF").TrimEnd 'The value of InvRef is from GetNextRef, won't be parsed by DBValue
            _suppCode = dr.GetString("SUPP_CODE").Trim
            ' Dates and periods are stored as integers and turned into text for the Smart types to
            ' parse.
            _invDate.Text = CStr(dr.GetInt32("INV_DATE"))
            _suppInvRef = dr.GetString("SUPP_INV_REF").Trim
            _status = dr.GetString("STATUS").Trim
            _invCd = dr.GetString("INV_CD").Trim
            _transType = dr.GetString("TRANS_TYPE").Trim
            _comments = dr.GetString("COMMENTS").Trim
            _payDate.Text = CStr(dr.GetInt32("PAY_DATE"))
            _matchQty.Float = dr.GetDecimal("MATCH_QTY")
            _matchVal1.Float = dr.GetDecimal("MATCH_VAL1")
            _invPrd.Text = CStr(dr.GetInt32("INV_PRD"))
            _invQty.Float = dr.GetDecimal("INV_QTY")
            _invVal1.Float = dr.GetDecimal("INV_VAL1")
            ' TrimEnd keeps any leading characters of the order ref, as with INV_REF above, while
            ' the other text columns are fully trimmed.
            _orderRef = dr.GetString("ORDER_REF").TrimEnd
            _linkText = dr.GetString("LINK_TEXT").Trim
            _analM0 = dr.GetString("ANAL_M0").Trim
            _analM1 = dr.GetString("ANAL_M1").Trim
            _analM2 = dr.GetString("ANAL_M2").Trim
            _analM3 = dr.GetString("ANAL_M3").Trim
            _analM4 = dr.GetString("ANAL_M4").Trim
            _analM5 = dr.GetString("ANAL_M5").Trim
            _analM6 = dr.GetString("ANAL_M6").Trim
            _analM7 = dr.GetString("ANAL_M7").Trim
            _analM8 = dr.GetString("ANAL_M8").Trim
            _analM9 = dr.GetString("ANAL_M9").Trim
            _idReleased = dr.GetString("ID_RELEASED").Trim
            _orderDate.Text = CStr(dr.GetInt32("ORDER_DATE"))
            _voidStatus = dr.GetString("VOID_STATUS").Trim
            _exSuppCode1 = dr.GetString("EX_SUPP_CODE1").Trim
            _exSuppCode2 = dr.GetString("EX_SUPP_CODE2").Trim
            _exText1 = dr.GetString("EX_TEXT1").Trim
            _exText2 = dr.GetString("EX_TEXT2").Trim
            _exText3 = dr.GetString("EX_TEXT3").Trim
            _exText4 = dr.GetString("EX_TEXT4").Trim
            _exText5 = dr.GetString("EX_TEXT5").Trim
            _exText6 = dr.GetString("EX_TEXT6").Trim
            _exText7 = dr.GetString("EX_TEXT7").Trim
            ' The extra values are plain Decimals and go straight into fields without Smart types.
            _exVal1 = dr.GetDecimal("EX_VAL1")
            _exVal2 = dr.GetDecimal("EX_VAL2")
            _exVal3 = dr.GetDecimal("EX_VAL3")
            _matchVal2.Float = dr.GetDecimal("MATCH_VAL2")
            _matchVal3.Float = dr.GetDecimal("MATCH_VAL3")
            _matchVal4.Float = dr.GetDecimal("MATCH_VAL4")
            _invVal2.Float = dr.GetDecimal("INV_VAL2")
            _invVal3.Float = dr.GetDecimal("INV_VAL3")
            _invVal4.Float = dr.GetDecimal("INV_VAL4")
        End Sub

        ' Loads related records.
        Private Sub FetchChildren(ByVal dr As SafeDataReader)
            ' Replaces any lazily created empty collection, so Lines then returns the fetched
            ' lines.
            _lines = PILines.GetPILines(dr, Me)
        End Sub

        'This part isn't runLocal
        'It inserts the current DataSource(Partition) to DataBase
        Protected Overrides Sub DataPortal_Insert()
            Using Cm = ConnectionManager.GetManager()
                Using cmd = CreateSQLCommand(Cm.Connection)
                    cmd.CommandType = CommandType.StoredProcedure '<= for performance
                    ' Procedure names carry the _DTB suffix. For example, _DTB "ABC" calls
                    ' velvatix_SPMFINVABC_Insert.
                    cmd.CommandText = String.Format("velvatix_SPMFINV{0}_Insert", _DTB)
                    ' Header first, then lines on the same connection, so the lines are written
                    ' after their header row exists.
                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                    UpdateChildren(Cm.Connection)
                End Using
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            ' Padded to ten digits, for example "000123" becomes "0000000123"; CInt needs digits,
            ' so [AUTO] must already be replaced, as SaveINVEntry does.
            cm.Parameters.AddWithValue("@INV_REF", String.Format("{0:0000000000}", CInt(_invRef)))
            cm.Parameters.AddWithValue("@SUPP_CODE", _suppCode.Trim)
            cm.Parameters.AddWithValue("@INV_DATE", _invDate.DBValue)
            cm.Parameters.AddWithValue("@SUPP_INV_REF", _suppInvRef.Trim)
            cm.Parameters.AddWithValue("@STATUS", _status.Trim)
            cm.Parameters.AddWithValue("@INV_CD", _invCd.Trim)
            cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
            cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim)
            cm.Parameters.AddWithValue("@PAY_DATE", _payDate.DBValue)
            cm.Parameters.AddWithValue("@MATCH_QTY", _matchQty.DBValue)
            cm.Parameters.AddWithValue("@MATCH_VAL1", _matchVal1.DBValue)
            cm.Parameters.AddWithValue("@INV_PRD", _invPrd.DBValue)
            cm.Parameters.AddWithValue("@INV_QTY", _invQty.DBValue)
            cm.Parameters.AddWithValue("@INV_VAL1", _invVal1.DBValue)
            ' TrimEnd matches the way FetchObject reads ORDER_REF, so leading characters
            ' round-trip unchanged.
            cm.Parameters.AddWithValue("@ORDER_REF", _orderRef.TrimEnd)
            cm.Parameters.AddWithValue("@LINK_TEXT", _linkText.Trim)
            cm.Parameters.AddWithValue("@ANAL_M0", _analM0.Trim)
            cm.Parameters.AddWithValue("@ANAL_M1", _analM1.Trim)
            cm.Parameters.AddWithValue("@ANAL_M2", _analM2.Trim)
            cm.Parameters.AddWithValue("@ANAL_M3", _analM3.Trim)
            cm.Parameters.AddWithValue("@ANAL_M4", _analM4.Trim)
            cm.Parameters.AddWithValue("@ANAL_M5", _analM5.Trim)
            cm.Parameters.AddWithValue("@ANAL_M6", _analM6.Trim)
            cm.Parameters.AddWithValue("@ANAL_M7", _analM7.Trim)
            cm.Parameters.AddWithValue("@ANAL_M8", _analM8.Trim)
            cm.Parameters.AddWithValue("@ANAL_M9", _analM9.Trim)
            cm.Parameters.AddWithValue("@ID_RELEASED", _idReleased.Trim)
            cm.Parameters.AddWithValue("@ORDER_DATE", _orderDate.DBValue)
            cm.Parameters.AddWithValue("@VOID_STATUS", _voidStatus.Trim)
            cm.Parameters.AddWithValue("@EX_SUPP_CODE1", _exSuppCode1.Trim)
            cm.Parameters.AddWithValue("@EX_SUPP_CODE2", _exSuppCode2.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT1", _exText1.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT2", _exText2.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT3", _exText3.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT4", _exText4.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT5", _exText5.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT6", _exText6.Trim)
            cm.Parameters.AddWithValue("@EX_TEXT7", _exText7.Trim)
            cm.Parameters.AddWithValue("@EX_VAL1", _exVal1)
            cm.Parameters.AddWithValue("@EX_VAL2", _exVal2)
            cm.Parameters.AddWithValue("@EX_VAL3", _exVal3)
            cm.Parameters.AddWithValue("@MATCH_VAL2", _matchVal2.DBValue)
            cm.Parameters.AddWithValue("@MATCH_VAL3", _matchVal3.DBValue)
            cm.Parameters.AddWithValue("@MATCH_VAL4", _matchVal4.DBValue)
            cm.Parameters.AddWithValue("@INV_VAL2", _invVal2.DBValue)
            cm.Parameters.AddWithValue("@INV_VAL3", _invVal3.DBValue)
            cm.Parameters.AddWithValue("@INV_VAL4", _invVal4.DBValue)
        End Sub

        Protected Overrides Sub DataPortal_Update()
            Using Cm = ConnectionManager.GetManager()
                Using cmd = CreateSQLCommand(Cm.Connection)
                    cmd.CommandType = CommandType.StoredProcedure '<= for performance
                    cmd.CommandText = String.Format("velvatix_SPMFINV{0}_Update", _DTB)
                    ' Update sends the same full parameter set as insert, so every column is
                    ' written each time.
                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                    UpdateChildren(Cm.Connection)
                End Using
            End Using
        End Sub

        Private Sub UpdateChildren(ByVal cn As SqlClient.SqlConnection)
            ' The header's connection is passed to the lines so both writes go through the same
            ' connection.
            _lines.Update(cn, Me)
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Routed to DataPortal_Delete, which only logs, so no rows are removed.
            DataPortal_Delete(New Criteria(_invRef))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            'Do nothing
            TextLogger.Log("Delete PIH is not allowed")
        End Sub

        Public Shared Function Exists(ByVal pInvRef As String, _
                                       Optional ByVal pDTB As String = "") As Boolean
            ' An empty entity code falls back to the current entity, so the check runs against
            ' that entity's table.
            If String.IsNullOrEmpty(pDTB) Then pDTB = velvatixContext.CurrentBECode
            Dim hit As Integer
            Dim strCommand As String
            ' Single quotes in the ref are doubled, for example O'B becomes O''B; the entity code
            ' goes into the table name as given.
            strCommand = <Script>
                             SELECT COUNT(*) FROM SPMFINV<%= pDTB %> WHERE INV_REF = '<%= Replace(pInvRef, "'", "''") %>'
                         </Script>.Value
            hit = SQLCommander.GetScalarInteger(strCommand, "")
            ' Any count above zero means the reference exists.
            Return (hit > 0)
        End Function
#End Region

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Returns this same instance; newId is not used.
            Return Me
        End Function

        Public Function GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Goes through GetPIH, so the returned object has had its rules checked unless it is
            ' complete.
            Return PIH.GetPIH(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(PIH).ToString()
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            ' Short name derived from the full type name by the Leaf helper.
            Return velvatix.Helper.Leaf(GetType(PIH).ToString)
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Returns the list of invoice headers, the same list whose cache SaveINVEntry clears.
            Return INHInfoList.GetINHInfoList
        End Function

    End Class

End Namespace
