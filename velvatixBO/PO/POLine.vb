' Holds one purchase-order detail line as a CSLA editable child object that sits in a PO,
' goods-received, invoice or PODList collection, reads and writes the SPMFDET table of the current
' business entity, and carries quantities plus seventeen value columns. Edits go through property
' setters into POLine_PropertyChanged, which converts units and, unless _SuppressCalculation is
' set, asks POCalEngine to recalculate, while GetVariable supplies the engine's named inputs. GRN
' and invoice matching work on clones, and the Split_ functions carve a sub-line off with
' proportional values and leave the remainder here. Saving runs Insert, Update or DeleteSelf on
' the caller's connection, and the registered rules check codes and amounts.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Validation
Imports System.Text.RegularExpressions
Namespace PO
<Serializable()> _
Partial Public Class POLine
    Inherits BusinessBase(Of POLine)
    Implements IDocLink, IXML, iVariableBag, IComparable, ICurrencyConvertable

    ''' <summary>
    ''' Working mode of the line. CloneGRNLine sets it to GRN and CloneINVLine sets it to Invoice,
    ''' and UpdatePurchasePrice reads it to decide which master prices get written back.
    ''' </summary>
    Friend _Mode As WorkingMode
    ''' <summary>
    ''' Supplier code that MySuppInfo uses directly when the parent is a PODList; Supplier exposes
    ''' it read-only.
    ''' </summary>
    Friend _suppCode As String
    Friend _suppName As String
    ''' <summary>
    ''' Signed goods-received quantity. ReceivedQty hands out its absolute value, but
    ''' Is_Over_Or_Under_Delivery and Process_Under_Over_Delivery read the signed field.
    ''' </summary>
    Friend _receivedQty As Decimal
    ''' <summary>
    ''' When True, POLine_PropertyChanged skips every POCalEngine recalculation, so GRN and invoice
    ''' clones can change values without the engine overwriting them. Conversion of purchase
    ''' quantity to stock quantity still runs.
    ''' </summary>
    Friend _SuppressCalculation As Boolean

    ReadOnly Property Supplier() As String
        Get
            Return _suppCode
        End Get
    End Property

    ReadOnly Property SuppName() As String
        Get
            Return _suppName
        End Get
    End Property
    ReadOnly Property OrderRef() As String
        Get
            Return _transRef
        End Get
    End Property
    ''' <summary>
    ''' Looks the item record up by the current _itemCode on every call, so anything built on it
    ''' follows ItemCode changes. CommCode, Comments, ReceiveUnit, the validators, SetBPC and
    ''' GetVariable all go through here.
    ''' </summary>
    Public Function ItemInfo() As PB.IRInfo
        Return PB.IRInfoList.GetIRinfo(_itemCode)
    End Function
    Public ReadOnly Property CommCode() As String
        Get
            Return ItemInfo.CommCode
        End Get
    End Property
    Public ReadOnly Property Comments() As String
        Get
            Return ItemInfo.Comments
        End Get
    End Property
    ' Return the Line's PD which was used to generate the PO, it may be different from the branch stores the line
    Public Function MyPDInfo() As PDInfo
        ' A line inside POLines whose header is set takes the transaction type from that header.
        ' Any other parent, or a missing header, falls back to the lookup by the line's own
        ' _transType. The split functions read NoSplitColumn from this result.
        If Not (Parent Is Nothing) AndAlso TypeOf Parent Is POLines Then
            Dim POsLine As POLines = CType(Parent, POLines)
            If Not (POsLine._parent Is Nothing) Then
                Return POsLine._parent.TransTypeInfo()
            Else
                Return Me.GetTransTypeInfo()
            End If
        Else
            Return Me.GetTransTypeInfo()
        End If
    End Function
    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, and turns Nothing
    ''' into an empty string. ReviseStockQty and GetTheLastSubLine build their scripts with it.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Writes a new stock quantity straight to this line's database row, matched on reference, line
    ''' and item code. It does not touch _stockQty or the dirty state, so the in-memory line keeps
    ''' its old quantity until it is reloaded.
    ''' </summary>
    Sub ReviseStockQty(ByVal newQty As Decimal)
        ' The table name carries the current business entity code as a suffix, as every statement
        ' in this class does. newQty is placed unquoted, in its string form.
        Dim sqlscript As String = <Script>
              UPDATE SPMFDET<%= Context.velvatixContext.CurrentBECode %> SET STOCK_QTY=<%= newQty %>
              WHERE TRANS_REF ='<%= EscapeSql(_transRef) %>' AND TRANS_LINE = '<%= EscapeSql(_transLine) %>' AND ITEM_CODE='<%= EscapeSql(_itemCode) %>'
                     </Script>.Value
        SQLCommander.RunInsertUpdate(sqlscript, "", 0)
    End Sub
#Region "GRN Fields"
    ''' <summary>
    ''' The setter stores the value with its sign; the getter hides the sign. ReceivedQtyValidator,
    ''' registered on this property, fails when the received amount is larger than the ordered stock
    ''' quantity in absolute terms.
    ''' </summary>
    Public Property ReceivedQty() As Decimal
        Get
            Return Math.Abs(_receivedQty)
        End Get
        Set(ByVal value As Decimal)
            If Not _receivedQty.Equals(value) Then
                _receivedQty = value
                PropertyHasChanged("ReceivedQty")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Received quantities are counted in the item's stock unit, not in the purchase unit.
    ''' </summary>
    ReadOnly Property ReceiveUnit() As String
        Get
            Return Me.ItemInfo.UnitStock
        End Get
    End Property
    ' Clone a POLine for GRN
    Friend Function CloneGRNLine() As POLine
        ' The GRN copy starts with the whole ordered stock quantity as received and a matched
        ' status. Suppressed calculation keeps later edits to the copy from recalculating its
        ' values. If the received quantity is then changed, Process_Under_Over_Delivery can split
        ' the line.
        Dim mNewGRNLine As POLine = Me.Clone()
        mNewGRNLine._Mode = WorkingMode.GRN
        mNewGRNLine._receivedQty = SStockQty
        mNewGRNLine.GrnStatus = GRNLineStatus.Matched_H
        mNewGRNLine._SuppressCalculation = True
        Return mNewGRNLine
    End Function
    ''' <summary>
    ''' _isGRNSplitting and _isINVSplitting let the GRN and invoice flows get past the
    ''' save-before-splitting and zero-amount guards in the Split_ functions.
    ''' Process_Under_Over_Delivery and SplitInvoiceValue raise them just before they split.
    ''' </summary>
    Dim _isGRNSplitting As Boolean
    Dim _isINVSplitting As Boolean
    ''' <summary>
    ''' True only for a positive received quantity that differs from the ordered stock quantity. For
    ''' example, 6 or 12 received against 10 ordered gives True; 0 received or exactly 10 gives
    ''' False.
    ''' </summary>
    Function Is_Over_Or_Under_Delivery() As Boolean
        Return _receivedQty <> SStockQty AndAlso _receivedQty > 0
    End Function
    ''' <summary>
    ''' Only under-delivery is split here. With 10 ordered and 6 received, Split_ByStockQty(6)
    ''' creates a sub-line of 6 and leaves 4 on this line, whose received quantity is then cleared
    ''' to 0. Over-delivery passes the check but changes nothing in this method.
    ''' </summary>
    Friend Sub Process_Under_Over_Delivery()
        If Is_Over_Or_Under_Delivery() Then
            _isGRNSplitting = True
            If Me.ReceivedQty < SStockQty Then
                Split_ByStockQty(_receivedQty)
                _receivedQty = 0
            End If
        End If

    End Sub
#End Region

#Region "Invoice Fields"
    Private _invoiceValue As Decimal '<<<<< This Work As Local Storage Only, Not Persistent Structure <<<<<
    ''' <summary>
    ''' The setter rounds with RoundBV and keeps the sign; the getter returns the absolute value.
    ''' FetchObject seeds it from the match column, and Update can write it back into that column.
    ''' </summary>
    Public Property InvoiceValue() As Decimal
        Get
            Return Math.Abs(_invoiceValue)
        End Get
        Set(ByVal value As Decimal)
            If Not _invoiceValue.Equals(value) Then
                _invoiceValue = (value).RoundBV
                PropertyHasChanged("InvoiceValue")
            End If
        End Set
    End Property

    ' Clone a POLine for Invoice Matching
    Friend Function CloneINVLine() As POLine
        ' The invoice copy starts with the full match-column amount as the invoiced value and a
        ' matched status. Calculation is suppressed, so editing the copy does not trigger
        ' POCalEngine.
        Dim mNewINVLine As POLine = Me.Clone()
        mNewINVLine._Mode = WorkingMode.Invoice
        mNewINVLine._invoiceValue = SMatchVal
        mNewINVLine.InvStatus = InvoiceLineStatus.Match_H
        mNewINVLine._SuppressCalculation = True
        Return mNewINVLine
    End Function
    Private _isPartialBilling As Boolean
    ''' <summary>
    ''' Is_Partial_Invoice returns False for any line that was not marked here first.
    ''' </summary>
    Public Sub Mark_AsPartialBilling()
        _isPartialBilling = True
    End Sub
    Function Is_Partial_Invoice() As Boolean
        ' The comparison is made after rounding. With a match value of 1000, an invoice value of
        ' 400 on a marked line gives True. An invoice value of 1000, a zero or negative match
        ' value, or an unmarked line gives False.
        Return Math.Abs(_invoiceValue.RoundBV()) < Math.Abs(SMatchVal) AndAlso SMatchVal > 0 AndAlso _isPartialBilling
    End Function
    ''' <summary>
    ''' Set to True by SplitInvoiceValue once the invoiced part has been split off.
    ''' </summary>
    Friend _backToAwaiting As Boolean
    ''' <summary>
    ''' Splits the invoiced amount off into a new sub-line. With 1000 in the match column and 400
    ''' invoiced, the new line carries 400 in that column and this line keeps 600, with quantities
    ''' and the other columns shared at rate 0.4. The invoice-splitting flag is raised first so the
    ''' dirty and zero guards let the split through.
    ''' </summary>
    Friend Sub SplitInvoiceValue()
        _isINVSplitting = True
        Split_ByMatchValue(_invoiceValue)
        _backToAwaiting = True

    End Sub
#End Region


    ''' <summary>
    ''' Prepares a copy for reuse on a new order cycle. The status goes back to held, invoice and
    ''' GRN references, dates and statuses are cleared, and the object is marked new so the next
    ''' save inserts instead of updating.
    ''' </summary>
    Friend Sub SetAsNew()

        _ordStatus = POLineStatus.Held
        _invPrd = New SmartPeriod ' reset to 0 because new order cycles can have this field populated, which could be invalid
        _highRef = String.Empty
        _invStatus = InvoiceLineStatus.Awaiting
        _invApprDate = Nothing
        _invDate = Nothing
        _idInv = String.Empty
        _grnDate = Nothing
        _grnRef = String.Empty
        _grnStatus = GRNLineStatus.Awaiting
        _idGrn = String.Empty
        MarkNew()

    End Sub
#Region "Spliting Code & Property"
    ''' <summary>
    ''' Marks lines created by CloneSplitting; read through IsSplittingLine.
    ''' </summary>
    Dim _isSplittingLine As Boolean
    ' Split One PO Line By Matching Value, used By Invoice Split
    Private Function Split_ByMatchValue(ByVal splAmt As Decimal) As POLine
        ' The sign is dropped after rounding, so -250 and 250 split the same amount.
        splAmt = Math.Abs(splAmt.RoundBV)
        ' Outside the invoice flow, a line with unsaved changes cannot be split.
        If IsDirty AndAlso Not _isINVSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Please save the line before splitting"))
        If splAmt = 0 AndAlso Not _isINVSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The splitting Amount = 0"))
        If SMatchVal = 0 Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The original Match value = 0"))
        ' Splitting the whole amount or more is refused; the check uses the absolute match value.
        If splAmt >= Math.Abs(SMatchVal) Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Splitting Amount {0} is greater than original Matching Amount {1}"), _
                                           splAmt.ToBusinessAmountStr(), SMatchVal.ToBusinessAmountStr())
        ' Clone a subline of this one
        Dim rate As Decimal = Math.Abs(splAmt / SMatchVal)
        ' CloneSplitting also numbers the new line and adds it to this line's parent list.
        Dim newLine = CloneSplitting()
        With newLine
            ._stockQty.Float = (SStockQty * rate).RoundBV
            ._purchQty.Float = (SPurchQty * rate).RoundBV
            ' Whole-unit items round both quantities to integers after the rate is applied.
            ' Math.Round uses banker's rounding by default, so stock 10 at rate 0.25 gives 2.5,
            ' which becomes 2, and this line keeps 8.
            If ItemInfo.WholeUnit Then
                ._stockQty.Float = Math.Round(._stockQty.Float, 0)
                ._purchQty.Float = Math.Round(._purchQty.Float, 0)
            End If
            ' The match column gets splAmt exactly rather than a rate product, so the invoiced
            ' amount is not disturbed by rounding. Every other column is scaled unless the
            ' transaction type keeps it whole.
            If _matchVal = 1 Then ._value1.Float = splAmt Else ._value1.Float = (SValue1 * If(MyPDInfo().NoSplitColumn(1), 1, rate)).RoundBV
            If _matchVal = 2 Then ._value2.Float = splAmt Else ._value2.Float = (SValue2 * If(MyPDInfo().NoSplitColumn(2), 1, rate)).RoundBV
            If _matchVal = 3 Then ._value3.Float = splAmt Else ._value3.Float = (SValue3 * If(MyPDInfo().NoSplitColumn(3), 1, rate)).RoundBV
            If _matchVal = 4 Then ._value4.Float = splAmt Else ._value4.Float = (SValue4 * If(MyPDInfo().NoSplitColumn(4), 1, rate)).RoundBV
            If _matchVal = 5 Then ._value5.Float = splAmt Else ._value5.Float = (SValue5 * If(MyPDInfo().NoSplitColumn(5), 1, rate)).RoundBV
            If _matchVal = 6 Then ._value6.Float = splAmt Else ._value6.Float = (SValue6 * If(MyPDInfo().NoSplitColumn(6), 1, rate)).RoundBV
            If _matchVal = 7 Then ._value7.Float = splAmt Else ._value7.Float = (SValue7 * If(MyPDInfo().NoSplitColumn(7), 1, rate)).RoundBV
            If _matchVal = 8 Then ._value8.Float = splAmt Else ._value8.Float = (SValue8 * If(MyPDInfo().NoSplitColumn(8), 1, rate)).RoundBV
            If _matchVal = 9 Then ._value9.Float = splAmt Else ._value9.Float = (SValue9 * If(MyPDInfo().NoSplitColumn(9), 1, rate)).RoundBV
            If _matchVal = 10 Then ._value10.Float = splAmt Else ._value10.Float = (SValue10 * If(MyPDInfo().NoSplitColumn(10), 1, rate)).RoundBV
            If _matchVal = 11 Then ._value11.Float = splAmt Else ._value11.Float = (SValue11 * If(MyPDInfo().NoSplitColumn(11), 1, rate)).RoundBV
            If _matchVal = 12 Then ._value12.Float = splAmt Else ._value12.Float = (SValue12 * If(MyPDInfo().NoSplitColumn(12), 1, rate)).RoundBV
            If _matchVal = 13 Then ._value13.Float = splAmt Else ._value13.Float = (SValue13 * If(MyPDInfo().NoSplitColumn(13), 1, rate)).RoundBV
            If _matchVal = 14 Then ._value14.Float = splAmt Else ._value14.Float = (SValue14 * If(MyPDInfo().NoSplitColumn(14), 1, rate)).RoundBV
            If _matchVal = 15 Then ._value15.Float = splAmt Else ._value15.Float = (SValue15 * If(MyPDInfo().NoSplitColumn(15), 1, rate)).RoundBV
            If _matchVal = 16 Then ._value16.Float = splAmt Else ._value16.Float = (SValue16 * If(MyPDInfo().NoSplitColumn(16), 1, rate)).RoundBV
            If _matchVal = 17 Then ._value17.Float = splAmt Else ._value17.Float = (SValue17 * If(MyPDInfo().NoSplitColumn(17), 1, rate)).RoundBV
        End With
        With Me
            ' The remainder is found by subtracting the new line's rounded figures, so the split
            ' columns add back exactly to the original amounts. Columns kept whole stay unchanged
            ' here.
            ._purchQty.Float = SPurchQty - newLine.SPurchQty
            ._stockQty.Float = SStockQty - newLine.SStockQty
            ._value1.Float = If(MyPDInfo().NoSplitColumn(1), SValue1, SValue1 - newLine.SValue1)
            ._value2.Float = If(MyPDInfo().NoSplitColumn(2), SValue2, SValue2 - newLine.SValue2)
            ._value3.Float = If(MyPDInfo().NoSplitColumn(3), SValue3, SValue3 - newLine.SValue3)
            ._value4.Float = If(MyPDInfo().NoSplitColumn(4), SValue4, SValue4 - newLine.SValue4)
            ._value5.Float = If(MyPDInfo().NoSplitColumn(5), SValue5, SValue5 - newLine.SValue5)
            ._value6.Float = If(MyPDInfo().NoSplitColumn(6), SValue6, SValue6 - newLine.SValue6)
            ._value7.Float = If(MyPDInfo().NoSplitColumn(7), SValue7, SValue7 - newLine.SValue7)
            ._value8.Float = If(MyPDInfo().NoSplitColumn(8), SValue8, SValue8 - newLine.SValue8)
            ._value9.Float = If(MyPDInfo().NoSplitColumn(9), SValue9, SValue9 - newLine.SValue9)
            ._value10.Float = If(MyPDInfo().NoSplitColumn(10), SValue10, SValue10 - newLine.SValue10)
            ._value11.Float = If(MyPDInfo().NoSplitColumn(11), SValue11, SValue11 - newLine.SValue11)
            ._value12.Float = If(MyPDInfo().NoSplitColumn(12), SValue12, SValue12 - newLine.SValue12)
            ._value13.Float = If(MyPDInfo().NoSplitColumn(13), SValue13, SValue13 - newLine.SValue13)
            ._value14.Float = If(MyPDInfo().NoSplitColumn(14), SValue14, SValue14 - newLine.SValue14)
            ._value15.Float = If(MyPDInfo().NoSplitColumn(15), SValue15, SValue15 - newLine.SValue15)
            ._value16.Float = If(MyPDInfo().NoSplitColumn(16), SValue16, SValue16 - newLine.SValue16)
            ._value17.Float = If(MyPDInfo().NoSplitColumn(17), SValue17, SValue17 - newLine.SValue17)
            ' Marks this line dirty so the reduced amounts are saved as an update, while the new
            ' line, marked new by CloneSplitting, is inserted.
            .MarkDirty()
        End With

        Return newLine
    End Function

    ' Add over-stock qty to current line or create a new one
    Private Function Add_OverStockQty(ByVal overQty As Decimal) As POLine
        overQty = Math.Abs(overQty.RoundBV)
        If overQty <= Math.Abs(SStockQty) Then Return Me
        ' If original stock qty = 0, then add all GRN(Local currency) value to original line
        If SStockQty = 0 Then
            _stockQty.Float = overQty
            GrnStatus = GRNLineStatus.Over_Delivered
            Return Me
        End If
        ' Generaly, split the over Qty section into another line
        Dim rate As Decimal = Math.Abs((overQty - Math.Abs(SStockQty)) / SStockQty)
        Dim newLine = CloneSplitting()
        newLine.GrnStatus = GRNLineStatus.Over_Delivered
        newLine.OrdStatus = POLineStatus.Issued_Over_Delivered
        With newLine
            ._stockQty.Float = overQty - Math.Abs(SStockQty)
            ._purchQty.Float = (SPurchQty * rate).RoundBV
            If ItemInfo.WholeUnit Then ._purchQty.Float = Math.Round(._purchQty.Float, 0)
            ' The excess line starts with a zero base cost and is then recalculated, so its value
            ' columns come from POCalEngine rather than from scaling this line's values.
            ._baseCost.Float = 0
            .Recalculate()
        End With
        Return newLine

    End Function

    ''' <summary>
    ''' Works like Split_ByMatchValue but is driven by stock quantity. The new line gets exactly
    ''' splQty, and the purchase quantity and value columns scale by splQty / stock quantity. With
    ''' stock 10, purchase 5 and splQty 4, the rate is 0.4: the new line gets purchase 2, and this
    ''' line keeps stock 6 and purchase 3. Columns kept whole by the transaction type stay full on
    ''' both lines.
    ''' </summary>
    Private Function Split_ByStockQty(ByVal splQty As Decimal) As POLine
        splQty = Math.Abs(splQty.RoundBV)
        ' The GRN flow sets _isGRNSplitting, so it may split an unsaved line or pass a zero
        ' quantity; everywhere else both are refused.
        If IsDirty AndAlso Not _isGRNSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Please save the line before splitting"))
        If splQty = 0 AndAlso Not _isGRNSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The splitting Qty = 0"))
        If SStockQty = 0 Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The original Stock Qty = 0"))
        ' The quantity must be strictly below the absolute stock quantity; the error text shows
        ' the formatted StockQty.
        If splQty >= Math.Abs(SStockQty) Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Splitting Qty {0} is greater than original Qty {1}"), splQty, StockQty)
        ' Clone a subline of this one
        Dim rate As Decimal = Math.Abs(splQty / SStockQty)
        Dim newLine = CloneSplitting()
        With newLine
            ._stockQty.Float = splQty
            ._purchQty.Float = (SPurchQty * rate).RoundBV
            If ItemInfo.WholeUnit Then ._purchQty.Float = Math.Round(._purchQty.Float, 0)
            ._value1.Float = (SValue1 * If(MyPDInfo().NoSplitColumn(1), 1, rate)).RoundBV
            ._value2.Float = (SValue2 * If(MyPDInfo().NoSplitColumn(2), 1, rate)).RoundBV
            ._value3.Float = (SValue3 * If(MyPDInfo().NoSplitColumn(3), 1, rate)).RoundBV
            ._value4.Float = (SValue4 * If(MyPDInfo().NoSplitColumn(4), 1, rate)).RoundBV
            ._value5.Float = (SValue5 * If(MyPDInfo().NoSplitColumn(5), 1, rate)).RoundBV
            ._value6.Float = (SValue6 * If(MyPDInfo().NoSplitColumn(6), 1, rate)).RoundBV
            ._value7.Float = (SValue7 * If(MyPDInfo().NoSplitColumn(7), 1, rate)).RoundBV
            ._value8.Float = (SValue8 * If(MyPDInfo().NoSplitColumn(8), 1, rate)).RoundBV
            ._value9.Float = (SValue9 * If(MyPDInfo().NoSplitColumn(9), 1, rate)).RoundBV
            ._value10.Float = (SValue10 * If(MyPDInfo().NoSplitColumn(10), 1, rate)).RoundBV
            ._value11.Float = (SValue11 * If(MyPDInfo().NoSplitColumn(11), 1, rate)).RoundBV
            ._value12.Float = (SValue12 * If(MyPDInfo().NoSplitColumn(12), 1, rate)).RoundBV
            ._value13.Float = (SValue13 * If(MyPDInfo().NoSplitColumn(13), 1, rate)).RoundBV
            ._value14.Float = (SValue14 * If(MyPDInfo().NoSplitColumn(14), 1, rate)).RoundBV
            ._value15.Float = (SValue15 * If(MyPDInfo().NoSplitColumn(15), 1, rate)).RoundBV
            ._value16.Float = (SValue16 * If(MyPDInfo().NoSplitColumn(16), 1, rate)).RoundBV
            ._value17.Float = (SValue17 * If(MyPDInfo().NoSplitColumn(17), 1, rate)).RoundBV
        End With
        With Me
            ._purchQty.Float = SPurchQty - newLine.SPurchQty
            ' Stock is reduced by splQty itself, which equals the new line's stock because the new
            ' line was given splQty unchanged.
            ._stockQty.Float = SStockQty - splQty
            ._value1.Float = If(MyPDInfo().NoSplitColumn(1), SValue1, SValue1 - newLine.SValue1)
            ._value2.Float = If(MyPDInfo().NoSplitColumn(2), SValue2, SValue2 - newLine.SValue2)
            ._value3.Float = If(MyPDInfo().NoSplitColumn(3), SValue3, SValue3 - newLine.SValue3)
            ._value4.Float = If(MyPDInfo().NoSplitColumn(4), SValue4, SValue4 - newLine.SValue4)
            ._value5.Float = If(MyPDInfo().NoSplitColumn(5), SValue5, SValue5 - newLine.SValue5)
            ._value6.Float = If(MyPDInfo().NoSplitColumn(6), SValue6, SValue6 - newLine.SValue6)
            ._value7.Float = If(MyPDInfo().NoSplitColumn(7), SValue7, SValue7 - newLine.SValue7)
            ._value8.Float = If(MyPDInfo().NoSplitColumn(8), SValue8, SValue8 - newLine.SValue8)
            ._value9.Float = If(MyPDInfo().NoSplitColumn(9), SValue9, SValue9 - newLine.SValue9)
            ._value10.Float = If(MyPDInfo().NoSplitColumn(10), SValue10, SValue10 - newLine.SValue10)
            ._value11.Float = If(MyPDInfo().NoSplitColumn(11), SValue11, SValue11 - newLine.SValue11)
            ._value12.Float = If(MyPDInfo().NoSplitColumn(12), SValue12, SValue12 - newLine.SValue12)
            ._value13.Float = If(MyPDInfo().NoSplitColumn(13), SValue13, SValue13 - newLine.SValue13)
            ._value14.Float = If(MyPDInfo().NoSplitColumn(14), SValue14, SValue14 - newLine.SValue14)
            ._value15.Float = If(MyPDInfo().NoSplitColumn(15), SValue15, SValue15 - newLine.SValue15)
            ._value16.Float = If(MyPDInfo().NoSplitColumn(16), SValue16, SValue16 - newLine.SValue16)
            ._value17.Float = If(MyPDInfo().NoSplitColumn(17), SValue17, SValue17 - newLine.SValue17)
            .MarkDirty()
        End With

        Return newLine
    End Function
    ''' <summary>
    ''' Public variant driven by purchase quantity. The new line gets exactly splQty, and stock
    ''' quantity and value columns scale by splQty / purchase quantity. With purchase 4, stock 12
    ''' and splQty 1, the rate is 0.25: the new line gets stock 3, and this line keeps purchase 3
    ''' and stock 9.
    ''' </summary>
    Public Function Split_ByPurchQty(ByVal splQty As Decimal) As POLine
        splQty = Math.Abs(splQty.RoundBV)
        ' The same _isGRNSplitting flag as in the stock split relaxes the dirty and zero checks
        ' here.
        If IsDirty AndAlso Not _isGRNSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Please save the line before splitting"))
        If splQty = 0 AndAlso Not _isGRNSplitting Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The splitting Qty = 0"))
        If PurchQty = 0 Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The original Purchase Qty = 0"))
        If splQty.RoundBV >= Math.Abs(SPurchQty) Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Splitting Qty {0} is greater than original Qty {1}"), splQty, PurchQty)

        Dim rate As Decimal = Math.Abs(splQty / SPurchQty)
        Dim newLine = CloneSplitting()
        With newLine
            ._purchQty.Float = splQty
            ._stockQty.Float = (SStockQty * rate).RoundBV
            ._value1.Float = (SValue1 * If(MyPDInfo().NoSplitColumn(1), 1, rate)).RoundBV
            ._value2.Float = (SValue2 * If(MyPDInfo().NoSplitColumn(2), 1, rate)).RoundBV
            ._value3.Float = (SValue3 * If(MyPDInfo().NoSplitColumn(3), 1, rate)).RoundBV
            ._value4.Float = (SValue4 * If(MyPDInfo().NoSplitColumn(4), 1, rate)).RoundBV
            ._value5.Float = (SValue5 * If(MyPDInfo().NoSplitColumn(5), 1, rate)).RoundBV
            ._value6.Float = (SValue6 * If(MyPDInfo().NoSplitColumn(6), 1, rate)).RoundBV
            ._value7.Float = (SValue7 * If(MyPDInfo().NoSplitColumn(7), 1, rate)).RoundBV
            ._value8.Float = (SValue8 * If(MyPDInfo().NoSplitColumn(8), 1, rate)).RoundBV
            ._value9.Float = (SValue9 * If(MyPDInfo().NoSplitColumn(9), 1, rate)).RoundBV
            ._value10.Float = (SValue10 * If(MyPDInfo().NoSplitColumn(10), 1, rate)).RoundBV
            ._value11.Float = (SValue11 * If(MyPDInfo().NoSplitColumn(11), 1, rate)).RoundBV
            ._value12.Float = (SValue12 * If(MyPDInfo().NoSplitColumn(12), 1, rate)).RoundBV
            ._value13.Float = (SValue13 * If(MyPDInfo().NoSplitColumn(13), 1, rate)).RoundBV
            ._value14.Float = (SValue14 * If(MyPDInfo().NoSplitColumn(14), 1, rate)).RoundBV
            ._value15.Float = (SValue15 * If(MyPDInfo().NoSplitColumn(15), 1, rate)).RoundBV
            ._value16.Float = (SValue16 * If(MyPDInfo().NoSplitColumn(16), 1, rate)).RoundBV
            ._value17.Float = (SValue17 * If(MyPDInfo().NoSplitColumn(17), 1, rate)).RoundBV
        End With
        With Me
            ._purchQty.Float = SPurchQty - splQty
            ._stockQty.Float = SStockQty - newLine.SStockQty
            ._value1.Float = If(MyPDInfo().NoSplitColumn(1), SValue1, SValue1 - newLine.SValue1)
            ._value2.Float = If(MyPDInfo().NoSplitColumn(2), SValue2, SValue2 - newLine.SValue2)
            ._value3.Float = If(MyPDInfo().NoSplitColumn(3), SValue3, SValue3 - newLine.SValue3)
            ._value4.Float = If(MyPDInfo().NoSplitColumn(4), SValue4, SValue4 - newLine.SValue4)
            ._value5.Float = If(MyPDInfo().NoSplitColumn(5), SValue5, SValue5 - newLine.SValue5)
            ._value6.Float = If(MyPDInfo().NoSplitColumn(6), SValue6, SValue6 - newLine.SValue6)
            ._value7.Float = If(MyPDInfo().NoSplitColumn(7), SValue7, SValue7 - newLine.SValue7)
            ._value8.Float = If(MyPDInfo().NoSplitColumn(8), SValue8, SValue8 - newLine.SValue8)
            ._value9.Float = If(MyPDInfo().NoSplitColumn(9), SValue9, SValue9 - newLine.SValue9)
            ._value10.Float = If(MyPDInfo().NoSplitColumn(10), SValue10, SValue10 - newLine.SValue10)
            ._value11.Float = If(MyPDInfo().NoSplitColumn(11), SValue11, SValue11 - newLine.SValue11)
            ._value12.Float = If(MyPDInfo().NoSplitColumn(12), SValue12, SValue12 - newLine.SValue12)
            ._value13.Float = If(MyPDInfo().NoSplitColumn(13), SValue13, SValue13 - newLine.SValue13)
            ._value14.Float = If(MyPDInfo().NoSplitColumn(14), SValue14, SValue14 - newLine.SValue14)
            ._value15.Float = If(MyPDInfo().NoSplitColumn(15), SValue15, SValue15 - newLine.SValue15)
            ._value16.Float = If(MyPDInfo().NoSplitColumn(16), SValue16, SValue16 - newLine.SValue16)
            ._value17.Float = If(MyPDInfo().NoSplitColumn(17), SValue17, SValue17 - newLine.SValue17)
            .MarkDirty()
        End With

        Return newLine
    End Function

    Private Function CloneSplitting() As POLine

        Dim mNewSplLine As POLine = Me.Clone()
        mNewSplLine.MarkNew() ' must do this, otherwise all child objects modified during splitting would be cloned and two lines would store the same child objects: the sub line issues an insert command while the original line issues an update command
        mNewSplLine._isSplittingLine = True
        ' GetTheLastSubLine returns the highest fourth character stored for this prefix, and Nz
        ' turns that text into a number with 0 as the default.
        Dim theLastSubLine As Integer = StrUtilities.Nz(GetTheLastSubLine.Trim, 0)
        mNewSplLine._transLine = StrUtilities.FitRight(TransLine, 3, " "c) & (theLastSubLine + 1).ToString
        ' The sub-line has only one digit, so a prefix whose highest existing digit is 9 cannot
        ' take another. This check runs before the clone is added to any parent list.
        If theLastSubLine = 9 Then Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("One original line can splitted up to 9 other lines"))
        ' The clone joins the same collection that holds this line; each recognised collection
        ' type gets its own cast.
        If Not Me.Parent Is Nothing Then
            If TypeOf Parent Is PODList Then
                CType(Parent, PODList).Add(mNewSplLine)
            ElseIf TypeOf Parent Is POLines Then
                CType(Parent, POLines).Add(mNewSplLine)
            ElseIf TypeOf Parent Is GRNLines Then
                Dim GrnLines As GRNLines = Parent
                GrnLines.Add(mNewSplLine)
            ElseIf TypeOf Parent Is INVLines Then ' Typically when splitting for partial invoice
                Dim INVLines As INVLines = Parent
                INVLines.Add(mNewSplLine)
            End If
        End If

        Return mNewSplLine
    End Function
    Friend ReadOnly Property IsSplittingLine() As Boolean
        Get
            Return _isSplittingLine
        End Get
    End Property
    ''' <summary>
    ''' Reads saved rows only, so the answer reflects what the database holds under this line's
    ''' three-character prefix. The upper bound of the prefix followed by 9 keeps longer line
    ''' numbers that share the prefix out of the maximum.
    ''' </summary>
    Private Function GetTheLastSubLine() As String
        Dim theBe As String = Context.velvatixContext.CurrentBECode
        ' Inside the XML literal, &lt;= is written for the SQL <= operator.
        Dim sql As String = <Script>
SELECT MAX(SUBSTRING([TRANS_LINE],4,1)) 
FROM SPMFDET<%= theBe %> WHERE [TRANS_REF] = '<%= EscapeSql(TransRef()) %>' AND [TRANS_LINE] LIKE '<%= EscapeSql(StrUtilities.FitRight(_transLine, 3, " "c)) %>%' AND [TRANS_LINE] &lt;= '<%= EscapeSql(StrUtilities.FitRight(_transLine, 3, " "c)) %>9'
                          </Script>.Value
        Return SQLCommander.GetScalarString(sql, "")
    End Function
#End Region

    ''' <summary>
    ''' Builds a pipe-separated link key from three parts: the document reference chosen by parent
    ''' type, the transaction type, and each non-empty line analysis code. A line under POLines with
    ''' reference PO1, type PUR and only AnalM2 set to K gives PO#PO1|PUR|M2#K. Blank or
    ''' whitespace-only pieces, such as an empty transaction type, are dropped before joining.
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Dim Refs As New List(Of String)
        ' GRN lines use the GRN reference, and invoice lines use _highRef. A line under POLines,
        ' or under any other parent, uses the order reference.
        If (TypeOf Parent Is POLines) Then
            Refs.Add("PO#" & _transRef)
        ElseIf TypeOf Parent Is GRNLines Then
            Refs.Add("GRN#" & _grnRef)
        ElseIf TypeOf Parent Is INVLines Then
            Refs.Add("INV#" & _highRef)
        Else
            Refs.Add("PO#" & _transRef)
        End If

        Refs.Add(_transType)
        If Not String.IsNullOrEmpty(_analM0) Then Refs.Add(String.Format("M0#{0}", _analM0))
        If Not String.IsNullOrEmpty(_analM1) Then Refs.Add(String.Format("M1#{0}", _analM1))
        If Not String.IsNullOrEmpty(_analM2) Then Refs.Add(String.Format("M2#{0}", _analM2))
        If Not String.IsNullOrEmpty(_analM3) Then Refs.Add(String.Format("M3#{0}", _analM3))
        If Not String.IsNullOrEmpty(_analM4) Then Refs.Add(String.Format("M4#{0}", _analM4))
        If Not String.IsNullOrEmpty(_analM5) Then Refs.Add(String.Format("M5#{0}", _analM5))
        If Not String.IsNullOrEmpty(_analM6) Then Refs.Add(String.Format("M6#{0}", _analM6))
        If Not String.IsNullOrEmpty(_analM7) Then Refs.Add(String.Format("M7#{0}", _analM7))
        If Not String.IsNullOrEmpty(_analM8) Then Refs.Add(String.Format("M8#{0}", _analM8))
        If Not String.IsNullOrEmpty(_analM9) Then Refs.Add(String.Format("M9#{0}", _analM9))
        Dim refsQe = From itm In Refs Where Not itm Is Nothing AndAlso Not itm.Trim = ""
        If refsQe.Count = 0 Then Return String.Empty
        Return String.Join("|", refsQe.ToArray)
    End Function
    ''' <summary>
    ''' Uses the same parent-type mapping as Get_DOL_Reference but returns only the document kind. A
    ''' line without a recognised parent counts as PO.
    ''' </summary>
    Function GetTransType() As String Implements IDocLink.Get_TransType
        If (TypeOf Me.Parent Is POLines) Then
            Return "PO"
        ElseIf TypeOf Parent Is GRNLines Then
            Return "GRN"
        ElseIf TypeOf Parent Is INVLines Then
            Return "INV"
        Else
            Return "PO"
        End If

    End Function
    ''' <summary>
    ''' Asks the item balance code to refresh the on-order balance for this item and location.
    ''' </summary>
    Friend Sub UpdateOrderBalance()
        PB.IBInfo.Update_On_Order_Bal(Me.ItemCode, Me.Location)
    End Sub

    Friend Sub UpdatePurchasePrice()
        Try
            Select Case ItemInfo.UpdPurchPrice.ToUpper.Trim
                Case "O", "Y"
                    If _Mode = WorkingMode.Order Then
                        Dim UpdIR As PB.IR = PB.IR.GetIR(_itemCode)
                        UpdIR.DefPurchPrice = BaseCost
                        UpdIR.Save()
                        ' The item-supplier record is found through ContainsITS for this line's
                        ' supplier; nothing is written when the item has no record for that
                        ' supplier.
                        If ItemInfo.SuppCntrl.Equals("Y") Then
                            Dim itm As ITSInfo = ITSInfo.EmptyITSInfo("", ChrW(0))
                            If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, itm) Then

                                Dim mITS As ITS = ITS.GetITS(_itemCode, itm.Ranking)
                                mITS.PurchCost = BaseCost
                                mITS.Save()

                            End If
                        End If
                    End If
                Case "I", "Y"
                    If _Mode = WorkingMode.Invoice Then
                        Dim UpdIR As PB.IR = PB.IR.GetIR(_itemCode)
                        UpdIR.DefPurchPrice = BaseCost
                        UpdIR.Save()
                    End If
                    ' This supplier-cost update sits outside the mode check above, so it runs
                    ' whenever this branch is taken.
                    If ItemInfo.SuppCntrl.Equals("Y") Then
                        Dim itm As ITSInfo = ITSInfo.EmptyITSInfo("", ChrW(0))
                        If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, itm) Then
                            Dim mITS As ITS = ITS.GetITS(_itemCode, MySuppInfo.AdbCode)
                            mITS.PurchCost = BaseCost
                            mITS.Save()
                        End If
                    End If
            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
#Region "IXML"

    ''' <summary>
    ''' Turns the line into one row element whose attribute names are the private field names.
    ''' Numbers go out as raw decimals, dates through the date conversion helper and periods through
    ''' the period helper, and _invoiceValue is written with its sign.
    ''' </summary>
    Friend Function ToXMLRow() As XElement Implements IXML.ToXMLRow
        Return <row _transRef=<%= _transRef %>
                   _transLine=<%= _transLine %>
                   _transCd=<%= _transCd %>
                   _transType=<%= _transType %>
                   _accntCode=<%= _accntCode %>
                   _addCostVoucher1=<%= _addCostVoucher1 %>
                   _addCostVoucher2=<%= _addCostVoucher2 %>
                   _addCostVoucher3=<%= _addCostVoucher3 %>
                   _addCostVoucher4=<%= _addCostVoucher4 %>
                   _amendDate=<%= _amendDate.Date.ToSunDate %>
                   _analM0=<%= _analM0 %>
                   _analM1=<%= _analM1 %>
                   _analM2=<%= _analM2 %>
                   _analM3=<%= _analM3 %>
                   _analM4=<%= _analM4 %>
                   _analM5=<%= _analM5 %>
                   _analM6=<%= _analM6 %>
                   _analM7=<%= _analM7 %>
                   _analM8=<%= _analM8 %>
                   _analM9=<%= _analM9 %>
                   _assetCode=<%= _assetCode %>
                   _assetInd=<%= _assetInd %>
                   _assetSub=<%= _assetSub %>
                   _auditDate=<%= _auditDate.Date.ToSunDate %>
                   _baseCost=<%= _baseCost.Float %>
                   _delAdvisd=<%= _delAdvisd %>
                   _delDate=<%= _delDate.Date.ToSunDate %>
                   _grnDate=<%= _grnDate.Date.ToSunDate %>
                   _grnRef=<%= _grnRef %>
                   _grnStatus=<%= _grnStatus %>
                   _highRef=<%= _highRef %>
                   _idGrn=<%= _idGrn %>
                   _idInv=<%= _idInv %>
                   _idOrder=<%= _idOrder %>
                   _invApprDate=<%= _invApprDate.Date.ToSunDate %>
                   _invDate=<%= _invDate.Date.ToSunDate %>
                   _invoiceValue=<%= _invoiceValue %>
                   _invPrd=<%= _invPrd.toSunPeriod %>
                   _invStatus=<%= _invStatus %>
                   _itemCode=<%= _itemCode %>
                   _itmType=<%= _itmType %>
                   _lineVal=<%= _lineVal %>
                   _linkText=<%= _linkText %>
                   _location=<%= _location %>
                   _matchVal=<%= _matchVal %>
                   _miscDocPrint1=<%= _miscDocPrint1 %>
                   _miscDocPrint2=<%= _miscDocPrint2 %>
                   _miscDocPrint3=<%= _miscDocPrint3 %>
                   _miscDocPrint4=<%= _miscDocPrint4 %>
                   _miscDocPrint5=<%= _miscDocPrint5 %>
                   _movementValue=<%= _movementValue.Float %>
                   _orderDate=<%= _orderDate.Date.ToSunDate %>
                   _ordStatus=<%= _ordStatus %>
                   _origLineNo=<%= _origLineNo %>
                   _periodOrdered=<%= _periodOrdered.toSunPeriod %>
                   _purchQty=<%= _purchQty.Float %>
                   _purchUnit=<%= _purchUnit %>
                   _receiptRef=<%= _receiptRef %>
                   _stockPrdPosted=<%= _stockPrdPosted.toSunPeriod %>
                   _stockQty=<%= _stockQty.Float %>
                   _stockUpd=<%= _stockUpd %>
                   _value1=<%= _value1.Float %>
                   _value2=<%= _value2.Float %>
                   _value3=<%= _value3.Float %>
                   _value4=<%= _value4.Float %>
                   _value5=<%= _value5.Float %>
                   _value6=<%= _value6.Float %>
                   _value7=<%= _value7.Float %>
                   _value8=<%= _value8.Float %>
                   _value9=<%= _value9.Float %>
                   _value10=<%= _value10.Float %>
                   _value11=<%= _value11.Float %>
                   _value12=<%= _value12.Float %>
                   _value13=<%= _value13.Float %>
                   _value14=<%= _value14.Float %>
                   _value15=<%= _value15.Float %>
                   _value16=<%= _value16.Float %>
                   _value17=<%= _value17.Float %>>
               </row>

    End Function
#End Region

#Region "Re-calculation codes"

    ''' <summary>
    ''' Event handlers do not survive serialization, so the PropertyChanged handler is attached
    ''' again after every deserialization. This includes the CSLA Clone copies that the split and
    ''' match functions create.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler Me.PropertyChanged, AddressOf POLine_PropertyChanged
    End Sub

    ''' <summary>
    ''' Central reaction to edits. The first Select keeps derived fields in step: a new item code
    ''' takes the item's purchase account and reloads supplier, unit and cost through SetBPC, and a
    ''' change of purchase unit or quantity recomputes stock quantity in the item's stock unit. The
    ''' second Select then recalculates: a value column passes its number to POCalEngine after named
    ''' variables are refreshed, and base cost or purchase quantity recalculates from 0.
    ''' </summary>
    Private Sub POLine_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If String.IsNullOrEmpty(e.PropertyName) Then Exit Sub
        Select Case e.PropertyName
            Case "ItemCode"
                _accntCode = ItemInfo.PurchAcc
                ' SetBPC assigns PurchUnit and BaseCost through their properties, so this handler
                ' runs again for them, converting stock quantity and recalculating before this
                ' call returns.
                SetBPC()
            Case "PurchUnit", "PurchQty"
                ' Stock quantity is set on the field, not the property, so no further event fires.
                ' For a whole-unit item, 2.4 converted units become 2.
                _stockQty.Float = PB.UCInfo.Convert(_purchQty.Float, _purchUnit, ItemInfo.UnitStock, False).RoundBV
                If ItemInfo.WholeUnit Then _stockQty.Float = Math.Round(_stockQty.Float, 0)
        End Select
        Select Case e.PropertyName
            Case "Value1", "Value2", "Value3", "Value4", "Value5", _
                "Value6", "Value7", "Value8", "Value9", "Value10", "Value11", "Value12", _
                "Value13", "Value14", "Value15", "Value16", "Value17"
                ' PutVariables runs first so that any engine formula naming a column by its
                ' calculation code sees the new value. The column number comes from the property
                ' name: Value12 gives 12.
                If Not _SuppressCalculation Then PutVariables() : POCalEngine.Recalculate(Me, CInt(e.PropertyName.Replace("Value", String.Empty)))
            ' A PurchQty change reaches this point after the first Select has already updated
            ' stock quantity, so the engine sees matching quantities.
            Case "BaseCost", "PurchQty"
                If Not _SuppressCalculation Then POCalEngine.Recalculate(Me, 0)
        End Select

    End Sub
    ''' <summary>
    ''' Named calculation variables filled by PutVariables. The field is excluded from
    ''' serialization, so clones and deserialized copies start without it and rebuild it on demand.
    ''' </summary>
    <NonSerialized()> _
    Private _knownVariables As Dictionary(Of String, Object)

    ''' <summary>
    ''' Creates the table on first use and overwrites an existing key, so repeated PutVariables
    ''' calls keep only the latest values.
    ''' </summary>
    Private Sub UpdateKnownVariables(ByVal key As String, ByVal val As Object)
        If _knownVariables Is Nothing Then _knownVariables = New Dictionary(Of String, Object)

        If _knownVariables.ContainsKey(key) Then
            _knownVariables(key) = val
        Else
            _knownVariables.Add(key, val)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the supplier record from the header that owns the parent list, from _suppCode for
    ''' PODList lines, and otherwise by loading the order header for _transRef. SetBPC, GetVariable
    ''' and UpdatePurchasePrice all go through here.
    ''' </summary>
    Function MySuppInfo() As LA.CLInfo
        If Not Parent Is Nothing Then
            If TypeOf Parent Is POLines Then
                Return CType(Parent, POLines)._parent.GetSuppCodeInfo
            ElseIf TypeOf Parent Is GRNLines Then
                Return CType(Parent, GRNLines)._parent.GetSuppInfo
            ElseIf TypeOf Parent Is INVLines Then
                Return CType(Parent, INVLines)._parent.GetSuppInfo
            ElseIf TypeOf Parent Is PODList Then
                Return LA.CLInfoList.GetCLInfo(_suppCode)
            Else
                Return POHInfo.GetPOHInfo(_transRef).GetSuppCodeInfo
            End If
        Else
            Return POHInfo.GetPOHInfo(_transRef).GetSuppCodeInfo
        End If
    End Function

    ''' <summary>
    ''' Answers named variables for the calculation engine. These are item prices and costs,
    ''' quantities and base cost, the seventeen columns under C01-C17 or Value1-Value17, supplier
    ''' analysis codes CL_C0-CL_C9, line codes M0-M9 and item codes I0-I9. Any other name is looked
    ''' up among the calculation codes from PutVariables, and a name found nowhere returns Nothing.
    ''' </summary>
    Function GetVariable(ByVal varname As String) As Helper.iEvalValue Implements Helper.iVariableBag.GetVariable
        With Me
            Select Case varname
                ' RATE resolves in two steps. ConvCode names another variable, that variable's
                ' value is the conversion code, and the converter's default rate is returned. For
                ' example, if ConvCode is M1, the line's AnalM1 text is used as the code; an empty
                ' code or 0 gives a rate of 1.
                Case "RATE"
                    Dim defC As String = POBDInfo.GetBDInfo(False).ConvCode
                    If String.IsNullOrEmpty(defC) Then
                        Return New EvalVariable(1, GetType(Decimal))
                    Else
                        ' Because of this recursive call, ConvCode may name any variable this
                        ' method knows, including a calculation code.
                        Dim convCode As String = Me.GetVariable(defC).Value.ToString
                        If String.IsNullOrEmpty(convCode) OrElse convCode = "0" Then
                            Return New EvalVariable(1, GetType(Decimal))
                        Else
                            Dim convCon As LA.ICurrencyConverter = LA.CNInfoList.GetConverter(convCode, Me)
                            Return New EvalVariable(convCon.DefaultRate, GetType(Decimal))
                        End If
                    End If
                Case "CRATE"
                    ' The consolidation rate comes from ledger settings and does not depend on the
                    ' line.
                    Dim rt As Decimal = LA.LDInfo.GetLDInfo().ConsolidateRate
                    Return New EvalVariable(rt, GetType(Decimal))
                Case "IR1"
                    Return New EvalVariable(.ItemInfo.BasePrice1, GetType(Decimal))
                Case "IR2"
                    Return New EvalVariable(.ItemInfo.BasePrice2, GetType(Decimal))
                Case "IR3"
                    Return New EvalVariable(.ItemInfo.BasePrice3, GetType(Decimal))
                Case "IR4"
                    Return New EvalVariable(.ItemInfo.BasePrice4, GetType(Decimal))
                Case "WGT"
                    Return New EvalVariable(.ItemInfo.UnitWght, GetType(Decimal))
                Case "STD"
                    Return New EvalVariable(.ItemInfo.StdCost, GetType(Decimal))
                Case "LAT"
                    Return New EvalVariable(.ItemInfo.LatCost, GetType(Decimal))
                Case "AVE"
                    Return New EvalVariable(.ItemInfo.AveCost, GetType(Decimal))
                Case "DPP"
                    Return New EvalVariable(.ItemInfo.DefPurchPrice, GetType(Decimal))
                Case "BPC"
                    Return New EvalVariable(.SBaseCost, GetType(Decimal))
                Case "PQTY"
                    Return New EvalVariable(.SPurchQty, GetType(Decimal))
                Case "SQTY"
                    Return New EvalVariable(.SStockQty, GetType(Decimal))
                Case "C01", "Value1"
                    Return New EvalVariable(.SValue1, GetType(Decimal))
                Case "C02", "Value2"
                    Return New EvalVariable(.SValue2, GetType(Decimal))
                Case "C03", "Value3"
                    Return New EvalVariable(.SValue3, GetType(Decimal))
                Case "C04", "Value4"
                    Return New EvalVariable(.SValue4, GetType(Decimal))
                Case "C05", "Value5"
                    Return New EvalVariable(.SValue5, GetType(Decimal))
                Case "C06", "Value6"
                    Return New EvalVariable(.SValue6, GetType(Decimal))
                Case "C07", "Value7"
                    Return New EvalVariable(.SValue7, GetType(Decimal))
                Case "C08", "Value8"
                    Return New EvalVariable(.SValue8, GetType(Decimal))
                Case "C09", "Value9"
                    Return New EvalVariable(.SValue9, GetType(Decimal))
                Case "C10", "Value10"
                    Return New EvalVariable(.SValue10, GetType(Decimal))
                Case "C11", "Value11"
                    Return New EvalVariable(.SValue11, GetType(Decimal))
                Case "C12", "Value12"
                    Return New EvalVariable(.SValue12, GetType(Decimal))
                Case "C13", "Value13"
                    Return New EvalVariable(.SValue13, GetType(Decimal))
                Case "C14", "Value14"
                    Return New EvalVariable(.SValue14, GetType(Decimal))
                Case "C15", "Value15"
                    Return New EvalVariable(.SValue15, GetType(Decimal))
                Case "C16", "Value16"
                    Return New EvalVariable(.SValue16, GetType(Decimal))
                Case "C17", "Value17"
                    Return New EvalVariable(.SValue17, GetType(Decimal))
                Case "CL_C0"
                    Return New EvalVariable(MySuppInfo.AnalC0, GetType(String))
                Case "CL_C1"
                    Return New EvalVariable(MySuppInfo.AnalC1, GetType(String))
                Case "CL_C2"
                    Return New EvalVariable(MySuppInfo.AnalC2, GetType(String))
                Case "CL_C3"
                    Return New EvalVariable(MySuppInfo.AnalC3, GetType(String))
                Case "CL_C4"
                    Return New EvalVariable(MySuppInfo.AnalC4, GetType(String))
                Case "CL_C5"
                    Return New EvalVariable(MySuppInfo.AnalC5, GetType(String))
                Case "CL_C6"
                    Return New EvalVariable(MySuppInfo.AnalC6, GetType(String))
                Case "CL_C7"
                    Return New EvalVariable(MySuppInfo.AnalC7, GetType(String))
                Case "CL_C8"
                    Return New EvalVariable(MySuppInfo.AnalC8, GetType(String))
                Case "CL_C9"
                    Return New EvalVariable(MySuppInfo.AnalC9, GetType(String))
                Case "M0"
                    Return New EvalVariable(.AnalM0, GetType(String))
                Case "M1"
                    Return New EvalVariable(.AnalM1, GetType(String))
                Case "M2"
                    Return New EvalVariable(.AnalM2, GetType(String))
                Case "M3"
                    Return New EvalVariable(.AnalM3, GetType(String))
                Case "M4"
                    Return New EvalVariable(.AnalM4, GetType(String))
                Case "M5"
                    Return New EvalVariable(.AnalM5, GetType(String))
                Case "M6"
                    Return New EvalVariable(.AnalM6, GetType(String))
                Case "M7"
                    Return New EvalVariable(.AnalM7, GetType(String))
                Case "M8"
                    Return New EvalVariable(.AnalM8, GetType(String))
                Case "M9"
                    Return New EvalVariable(.AnalM9, GetType(String))
                Case "I0"
                    Return New EvalVariable(.ItemInfo.AnalI0, GetType(String))
                Case "I1"
                    Return New EvalVariable(.ItemInfo.AnalI1, GetType(String))
                Case "I2"
                    Return New EvalVariable(.ItemInfo.AnalI2, GetType(String))
                Case "I3"
                    Return New EvalVariable(.ItemInfo.AnalI3, GetType(String))
                Case "I4"
                    Return New EvalVariable(.ItemInfo.AnalI4, GetType(String))
                Case "I5"
                    Return New EvalVariable(.ItemInfo.AnalI5, GetType(String))
                Case "I6"
                    Return New EvalVariable(.ItemInfo.AnalI6, GetType(String))
                Case "I7"
                    Return New EvalVariable(.ItemInfo.AnalI7, GetType(String))
                Case "I8"
                    Return New EvalVariable(.ItemInfo.AnalI8, GetType(String))
                Case "I9"
                    Return New EvalVariable(.ItemInfo.AnalI9, GetType(String))
                Case Else
                    ' Names not listed above are looked up in the table filled by PutVariables.
                    ' The table is filled here first when PutVariables has not yet run on this instance.
                    If _knownVariables Is Nothing Then PutVariables()
                    If _knownVariables IsNot Nothing AndAlso _knownVariables.ContainsKey(varname) Then
                        ' Values from the table are passed with no declared type, unlike the fixed
                        ' names above, which declare Decimal or String.
                        Return New EvalVariable(_knownVariables.Item(varname), Nothing)
                    End If
            End Select
        End With
    End Function

    ''' <summary>
    ''' Registers each value column under the calculation code its transaction type gives it,
    ''' skipping empty codes. If Cal03 is DISC, GetVariable("DISC") then returns the current
    ''' SValue3. It reads the line's own transaction type, not MyPDInfo.
    ''' </summary>
    Private Sub PutVariables()
        With Me.GetTransTypeInfo
            If Not String.IsNullOrEmpty(.Cal01) Then UpdateKnownVariables(.Cal01, SValue1)
            If Not String.IsNullOrEmpty(.Cal02) Then UpdateKnownVariables(.Cal02, SValue2)
            If Not String.IsNullOrEmpty(.Cal03) Then UpdateKnownVariables(.Cal03, SValue3)
            If Not String.IsNullOrEmpty(.Cal04) Then UpdateKnownVariables(.Cal04, SValue4)
            If Not String.IsNullOrEmpty(.Cal05) Then UpdateKnownVariables(.Cal05, SValue5)
            If Not String.IsNullOrEmpty(.Cal06) Then UpdateKnownVariables(.Cal06, SValue6)
            If Not String.IsNullOrEmpty(.Cal07) Then UpdateKnownVariables(.Cal07, SValue7)
            If Not String.IsNullOrEmpty(.Cal08) Then UpdateKnownVariables(.Cal08, SValue8)
            If Not String.IsNullOrEmpty(.Cal09) Then UpdateKnownVariables(.Cal09, SValue9)
            If Not String.IsNullOrEmpty(.Cal10) Then UpdateKnownVariables(.Cal10, SValue10)
            If Not String.IsNullOrEmpty(.Cal11) Then UpdateKnownVariables(.Cal11, SValue11)
            If Not String.IsNullOrEmpty(.Cal12) Then UpdateKnownVariables(.Cal12, SValue12)
            If Not String.IsNullOrEmpty(.Cal13) Then UpdateKnownVariables(.Cal13, SValue13)
            If Not String.IsNullOrEmpty(.Cal14) Then UpdateKnownVariables(.Cal14, SValue14)
            If Not String.IsNullOrEmpty(.Cal15) Then UpdateKnownVariables(.Cal15, SValue15)
            If Not String.IsNullOrEmpty(.Cal16) Then UpdateKnownVariables(.Cal16, SValue16)
            If Not String.IsNullOrEmpty(.Cal17) Then UpdateKnownVariables(.Cal17, SValue17)
        End With
    End Sub
    ''' <summary>
    ''' Reloads supplier-specific defaults for a new item. When a record exists for this item and
    ''' supplier, the supplier item code, description, purchase unit and cost come from it.
    ''' Otherwise the cost is the item's default purchase price if positive, else its latest cost:
    ''' with no supplier record, default price 0 and latest cost 12.5, the base cost is 12.5. A
    ''' blank description or unit then falls back to the item's own.
    ''' </summary>
    Private Sub SetBPC()
        ' Cleared first so that no value from the previous item survives when the lookup below
        ' finds nothing for a field.
        _baseCost.Float = 0
        _suppDescr = String.Empty
        _suppItemCode = String.Empty
        PurchUnit = String.Empty
        Dim itm As ITSInfo = ITSInfo.EmptyITSInfo("", ChrW(0))
        If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, itm) Then
            SuppItemCode = itm.SuppItemCode
            SuppDescr = itm.Descriptn1
            PurchUnit = itm.UnitPurch
            BaseCost = itm.PurchCost
        Else
            If ItemInfo.DefPurchPrice > 0 Then
                BaseCost = ItemInfo.DefPurchPrice
            Else
                BaseCost = ItemInfo.LatCost
            End If
        End If
        If String.IsNullOrEmpty(SuppDescr) Then SuppDescr = ItemInfo.Descriptn
        If String.IsNullOrEmpty(PurchUnit) Then PurchUnit = ItemInfo.UnitStock
    End Sub
    ''' <summary>
    ''' Full recalculation: refreshes named variables, then calls the engine with column 0, the same
    ''' index used for base cost and quantity edits. Add_OverStockQty relies on it for the excess
    ''' line.
    ''' </summary>
    Friend Sub Recalculate()
        PutVariables()
        POCalEngine.Recalculate(Me, 0)
    End Sub
#End Region

#Region "Account Code and Value Calculation"
    ''' <summary>
    ''' Maps a column number from 1 to 17 to that column's value. Any other number, including the 0
    ''' stored when no column is chosen, falls through the Select and returns 0.
    ''' </summary>
    Private Function Ordinal2Number(ByVal calIndex As Integer) As Decimal
        Select Case calIndex
            Case 1
                Return SValue1
            Case 2
                Return SValue2
            Case 3
                Return SValue3
            Case 4
                Return SValue4
            Case 5
                Return SValue5
            Case 6
                Return SValue6
            Case 7
                Return SValue7
            Case 8
                Return SValue8
            Case 9
                Return SValue9
            Case 10
                Return SValue10
            Case 11
                Return SValue11
            Case 12
                Return SValue12
            Case 13
                Return SValue13
            Case 14
                Return SValue14
            Case 15
                Return SValue15
            Case 16
                Return SValue16
            Case 17
                Return SValue17
        End Select
    End Function
    ''' <summary>
    ''' Writes a rounded value straight into the field of columns 1-17, so no change event or
    ''' recalculation follows; any other number does nothing.
    ''' </summary>
    Private Sub UpdateByOrdinal(ByVal calIndex As Integer, ByVal newValue As Decimal)
        Select Case calIndex
            Case 1
                _value1.Float = newValue.RoundBV
            Case 2
                _value2.Float = newValue.RoundBV
            Case 3
                _value3.Float = newValue.RoundBV
            Case 4
                _value4.Float = newValue.RoundBV
            Case 5
                _value5.Float = newValue.RoundBV
            Case 6
                _value6.Float = newValue.RoundBV
            Case 7
                _value7.Float = newValue.RoundBV
            Case 8
                _value8.Float = newValue.RoundBV
            Case 9
                _value9.Float = newValue.RoundBV
            Case 10
                _value10.Float = newValue.RoundBV
            Case 11
                _value11.Float = newValue.RoundBV
            Case 12
                _value12.Float = newValue.RoundBV
            Case 13
                _value13.Float = newValue.RoundBV
            Case 14
                _value14.Float = newValue.RoundBV
            Case 15
                _value15.Float = newValue.RoundBV
            Case 16
                _value16.Float = newValue.RoundBV
            Case 17
                _value17.Float = newValue.RoundBV
        End Select
    End Sub
    ''' <summary>
    ''' _lineVal, _matchVal and _expCheckValue hold column numbers, not amounts, and the S
    ''' properties turn them into the amount in that column. For example, _matchVal 3 makes
    ''' SMatchVal return SValue3.
    ''' </summary>
    Friend _lineVal As Integer
    ReadOnly Property SLineVal() As Decimal
        Get
            Return Ordinal2Number(_lineVal)
        End Get
    End Property
    ''' <summary>
    ''' The match column is the one that invoice matching, InvoiceValue seeding and
    ''' Split_ByMatchValue work on.
    ''' </summary>
    Private _matchVal As Integer
    ReadOnly Property SMatchVal() As Decimal
        Get
            Return Ordinal2Number(_matchVal)
        End Get
    End Property
    ReadOnly Property SExpCheckValue() As Decimal
        Get
            Return Ordinal2Number(_expCheckValue)
        End Get
    End Property

    ''' <summary>
    ''' The transaction type stores a calculation code, CalCode2ValueOrdinal turns it into a column
    ''' number, and Ordinal2Number reads that column, giving 0 when the number is outside 1-17.
    ''' </summary>
    Function MatchValue2() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.MatchValue2))
    End Function
    Function MatchValue3() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.MatchValue3))
    End Function
    Function MatchValue4() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.MatchValue4))
    End Function
    Function ExpValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.ExpValue))
    End Function
    Function BudgetValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.BudgetValue))
    End Function
    Function SplitValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.SplitValue))
    End Function

    ''' <summary>
    ''' StdValue, LatValue and AveValue follow the same path using the C1, C2 and C3 codes of the
    ''' transaction type.
    ''' </summary>
    Function StdValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.C1Value))
    End Function
    Function LatValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.C2Value))
    End Function
    Function AveValue() As Decimal
        Dim pd As PDInfo = Me.GetTransTypeInfo
        Return Ordinal2Number(pd.CalCode2ValueOrdinal(pd.C3Value))
    End Function

#End Region

    Private _recType As String
    ReadOnly Property RecType() As String
        Get
            Return _recType
        End Get

    End Property
    Friend _transRef As String
    Public Function TransRef() As String
        Return _transRef
    End Function
    ''' <summary>
    ''' _transLine is trimmed on load and is extended by one digit for split sub-lines. Together
    ''' with _transRef it forms the object identity.
    ''' </summary>
    Friend _transLine As String
    ''' <summary>
    ''' Flags the line number for data-source components as the key field, not as an identity
    ''' column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
 Public ReadOnly Property TransLine() As String
        Get
            Return _transLine
        End Get
    End Property

    Private _location As String
    ''' <summary>
    ''' Setters in this class share one pattern. CanWriteProperty with True throws when the user may
    ''' not write the property, Nothing becomes an empty string, and the change event fires only
    ''' when the value really differs. Location also feeds the stock-location rules and the on-order
    ''' balance update.
    ''' </summary>
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property
    Private _itemCode As String
    ''' <summary>
    ''' Changing the item code fires POLine_PropertyChanged, which resets the account and supplier
    ''' defaults through SetBPC. Codes starting with "-" are free-text non-stock lines built by
    ''' NonStockDescription and skip the item checks.
    ''' </summary>
    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property
    Private _delDate As New SmartDate
    ''' <summary>
    ''' Exposed as text; DeliveryDateValidation treats empty text as missing when the state machine
    ''' requires a due date.
    ''' </summary>
    Public Property DelDate() As String
        Get
            Return _delDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DelDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _delDate.Equals(value) Then
                _delDate.Text = value
                PropertyHasChanged("DelDate")
            End If
        End Set
    End Property
    Private _itmType As String
    ReadOnly Property ItmType() As String
        Get
            Return _itmType
        End Get

    End Property
    ''' <summary>
    ''' Holds the invoice reference. InvRef reads the same field, Get_DOL_Reference uses it for
    ''' lines under INVLines, and SetAsNew clears it.
    ''' </summary>
    Private _highRef As String
    Public Property HighRef() As String
        Get
            Return _highRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HighRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _highRef.Equals(value) Then
                _highRef = value
                PropertyHasChanged("HighRef")
            End If
        End Set
    End Property
    Public ReadOnly Property InvRef() As String
        Get
            Return _highRef
        End Get
    End Property
    Private _ordStatus As POLineStatus
    ''' <summary>
    ''' The setter is Friend, so only code in this assembly changes the status; Update reads its
    ''' tens digit.
    ''' </summary>
    Public Property OrdStatus() As POLineStatus
        Get
            Return _ordStatus
        End Get
        Friend Set(ByVal value As POLineStatus)
            If Not _ordStatus.Equals(value) Then
                _ordStatus = value
                PropertyHasChanged("OrdStatus")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Status values are two-digit numbers read as tens and units, so 63 gives 6 and 3. Update
    ''' writes the DTO table when the order status's tens digit is 6.
    ''' </summary>
    Public ReadOnly Property OrdStatus1() As Integer
        Get
            Return If(_ordStatus = 0, 0, _ordStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property OrdStatus2() As Integer
        Get
            Return If(_ordStatus = 0, 0, _ordStatus - _ordStatus \ 10 * 10)
        End Get
    End Property
    Private _grnStatus As GRNLineStatus
    Public Property GrnStatus() As GRNLineStatus
        Get
            Return _grnStatus
        End Get
        Friend Set(ByVal value As GRNLineStatus)
            If Not _grnStatus.Equals(value) Then
                _grnStatus = value
                PropertyHasChanged("GrnStatus")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Splits the GRN status into tens and units the same way as OrdStatus1 and OrdStatus2;
    ''' InvStatus1 and InvStatus2 do the same for the invoice status.
    ''' </summary>
    Public ReadOnly Property GrnStatus1() As Integer
        Get
            Return If(_grnStatus = 0, 0, _grnStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property GrnStatus2() As Integer
        Get
            Return If(_grnStatus = 0, 0, _grnStatus - _grnStatus \ 10 * 10)
        End Get
    End Property

    Private _invStatus As InvoiceLineStatus
    ''' <summary>
    ''' Update checks for Match_R_Appr_R to write the DTI table, and the dependent-property rules
    ''' recheck AccntCode and AssetCode when this status changes.
    ''' </summary>
    Public Property InvStatus() As InvoiceLineStatus
        Get
            Return _invStatus
        End Get
        Friend Set(ByVal value As InvoiceLineStatus)
            If Not _invStatus.Equals(value) Then
                _invStatus = value
                PropertyHasChanged("InvStatus")
            End If
        End Set
    End Property
    Public ReadOnly Property InvStatus1() As Integer
        Get
            Return If(_invStatus = 0, 0, _invStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property InvStatus2() As Integer
        Get
            Return If(_invStatus = 0, 0, _invStatus - _invStatus \ 10 * 10)
        End Get
    End Property

    Private _transCd As String
    Public Property TransCd() As String
        Get
            Return _transCd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransCd", True)
            If value Is Nothing Then value = String.Empty
            If Not _transCd.Equals(value) Then
                _transCd = value
                PropertyHasChanged("TransCd")
            End If
        End Set
    End Property
    Private _linkText As String
    Public Overloads Property LinkText() As String
        Get
            Return _linkText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LinkText", True)
            If value Is Nothing Then value = String.Empty
            If Not _linkText.Equals(value) Then
                _linkText = value
                PropertyHasChanged("LinkText")
            End If
        End Set
    End Property
    Private _idOrder As String
    Public Property IdOrder() As String
        Get
            Return _idOrder
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IdOrder", True)
            If value Is Nothing Then value = String.Empty
            If Not _idOrder.Equals(value) Then
                _idOrder = value
                PropertyHasChanged("IdOrder")
            End If
        End Set
    End Property
    Private _idGrn As String
    Public Property IdGrn() As String
        Get
            Return _idGrn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IdGrn", True)
            If value Is Nothing Then value = String.Empty
            If Not _idGrn.Equals(value) Then
                _idGrn = value
                PropertyHasChanged("IdGrn")
            End If
        End Set
    End Property
    Private _idInv As String
    Public Property IdInv() As String
        Get
            Return _idInv
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IdInv", True)
            If value Is Nothing Then value = String.Empty
            If Not _idInv.Equals(value) Then
                _idInv = value
                PropertyHasChanged("IdInv")
            End If
        End Set
    End Property
    Private _suppDescr As String
    ''' <summary>
    ''' Filled by SetBPC from the supplier record or the item description, and also carries the
    ''' middle part of NonStockDescription.
    ''' </summary>
    Public Property SuppDescr() As String
        Get
            Return _suppDescr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppDescr", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppDescr.Equals(value) Then
                _suppDescr = value
                PropertyHasChanged("SuppDescr")
            End If
        End Set
    End Property
    Private _suppItemCode As String
    Public Property SuppItemCode() As String
        Get
            Return _suppItemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppItemCode.Equals(value) Then
                _suppItemCode = value
                PropertyHasChanged("SuppItemCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Packs a non-stock line's description into three fields. The getter joins the item code
    ''' without its leading "-", the supplier description and the supplier item code. The setter
    ''' splits fixed positions: characters 1-14 become the item code with "-" added, 15-44 the
    ''' description and 45-59 the supplier item code. For example, ABCDEFGHIJKLMNOPQRST gives
    ''' -ABCDEFGHIJKLMN and OPQRST, with an empty supplier code.
    ''' </summary>
    Public Property NonStockDescription() As String
        Get
            Return String.Format("{0}{1}{2}", Regex.Replace(_itemCode, "^-", String.Empty), _suppDescr, _suppItemCode)

        End Get
        Set(ByVal value As String)
            CanWriteProperty("NonStockDescription", True)
            If value Is Nothing Then value = String.Empty
            If Not Me.NonStockDescription.Equals(value) Then
                ' The fields are set directly, so only the NonStockDescription event fires; the
                ' dependent-property rules registered for it recheck ItemCode and Location.
                _itemCode = "-" & Regex.Match(value, "^.{0,14}").Value
                ' The look-behind needs exactly 14 characters before the match, so a text of 14
                ' characters or fewer leaves the description empty.
                _suppDescr = Regex.Match(value, "(?<=^.{14}).{0,30}").Value
                _suppItemCode = Regex.Match(value, "(?<=^.{44}).{0,15}").Value
                PropertyHasChanged("NonStockDescription")
            End If
        End Set
    End Property
    Private _purchQty As SmartFloat
    ''' <summary>
    ''' Quantity and amount properties share one shape. The text setter parses through SmartFloat,
    ''' rounds with RoundBV and raises the change, the getter returns formatted text, and the
    ''' S-prefixed property returns the raw Decimal for calculations.
    ''' </summary>
    Public Property PurchQty() As String
        Get
            Return _purchQty.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchQty.Equals(value) Then
                _purchQty.Text = value
                _purchQty.Float = _purchQty.Float.RoundBV
                PropertyHasChanged("PurchQty")
            End If
        End Set
    End Property
    ReadOnly Property SPurchQty() As Decimal
        Get
            Return _purchQty.Float
        End Get
    End Property
    Private _purchUnit As String
    ''' <summary>
    ''' UnitValidation checks that the unit exists as a UNIT_CODE and can convert to the item's
    ''' stock unit. A change also converts the stock quantity in POLine_PropertyChanged.
    ''' </summary>
    Public Property PurchUnit() As String
        Get
            Return _purchUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchUnit.Equals(value) Then
                _purchUnit = value
                PropertyHasChanged("PurchUnit")
            End If
        End Set
    End Property
    Private _stockQty As SmartFloat
    ''' <summary>
    ''' Stock quantity is normally derived from purchase quantity and unit. Setting it here does not
    ''' trigger recalculation, because the change handler does not list StockQty.
    ''' </summary>
    Public Property StockQty() As String
        Get
            Return _stockQty.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StockQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _stockQty.Equals(value) Then
                _stockQty.Text = value
                _stockQty.Float = _stockQty.Float.RoundBV
                PropertyHasChanged("StockQty")
            End If
        End Set
    End Property
    ReadOnly Property SStockQty() As Decimal
        Get
            Return _stockQty.Float
        End Get
    End Property

    Private _baseCost As SmartFloat
    ''' <summary>
    ''' A change recalculates the line from column 0 unless calculation is suppressed; GetVariable
    ''' exposes the value as BPC.
    ''' </summary>
    Public Property BaseCost() As String
        Get
            Return _baseCost.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BaseCost", True)
            If value Is Nothing Then value = String.Empty
            If Not _baseCost.Equals(value) Then
                _baseCost.Text = value
                _baseCost.Float = _baseCost.Float.RoundBV
                PropertyHasChanged("BaseCost")
            End If
        End Set
    End Property
    Public ReadOnly Property SBaseCost() As Decimal
        Get
            Return _baseCost.Float
        End Get
    End Property
    Private _value1 As SmartFloat
    ''' <summary>
    ''' Each Value property raises a change named after itself, which POLine_PropertyChanged turns
    ''' into a recalculation for that column number. MaxBusinessValue limits the value to plus or
    ''' minus 10^13.
    ''' </summary>
    Public Property Value1() As String
        Get
            Return _value1.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            If Not _value1.Equals(value) Then
                _value1.Text = value
                _value1.Float = _value1.Float.RoundBV
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property
    ReadOnly Property SValue1() As Decimal
        Get
            Return _value1.Float
        End Get
    End Property
    Private _value2 As SmartFloat
    Public Property Value2() As String
        Get
            Return _value2.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2.Equals(value) Then
                _value2.Text = value
                _value2.Float = _value2.Float.RoundBV
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property
    ReadOnly Property SValue2() As Decimal
        Get
            Return _value2.Float
        End Get
    End Property
    Private _value3 As SmartFloat
    Public Property Value3() As String
        Get
            Return _value3.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3.Equals(value) Then
                _value3.Text = value
                _value3.Float = _value3.Float.RoundBV
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property
    ReadOnly Property SValue3() As Decimal
        Get
            Return _value3.Float
        End Get
    End Property
    Private _value4 As SmartFloat
    Public Property Value4() As String
        Get
            Return _value4.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4.Equals(value) Then
                _value4.Text = value
                _value4.Float = _value4.Float.RoundBV
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property
    ReadOnly Property SValue4() As Decimal
        Get
            Return _value4.Float
        End Get
    End Property
    Private _value5 As SmartFloat
    Public Property Value5() As String
        Get
            Return _value5.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5.Equals(value) Then
                _value5.Text = value
                _value5.Float = _value5.Float.RoundBV
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property
    ReadOnly Property SValue5() As Decimal
        Get
            Return _value5.Float
        End Get
    End Property
    Private _value6 As SmartFloat
    Public Property Value6() As String
        Get
            Return _value6.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value6", True)
            If value Is Nothing Then value = String.Empty
            If Not _value6.Equals(value) Then
                _value6.Text = value
                _value6.Float = _value6.Float.RoundBV
                PropertyHasChanged("Value6")
            End If
        End Set
    End Property
    ReadOnly Property SValue6() As Decimal
        Get
            Return _value6.Float
        End Get
    End Property
    Private _value7 As SmartFloat
    Public Property Value7() As String
        Get
            Return _value7.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value7", True)
            If value Is Nothing Then value = String.Empty
            If Not _value7.Equals(value) Then
                _value7.Text = value
                _value7.Float = _value7.Float.RoundBV
                PropertyHasChanged("Value7")
            End If
        End Set
    End Property
    ReadOnly Property SValue7() As Decimal
        Get
            Return _value7.Float
        End Get
    End Property
    Private _value8 As SmartFloat
    Public Property Value8() As String
        Get
            Return _value8.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value8", True)
            If value Is Nothing Then value = String.Empty
            If Not _value8.Equals(value) Then
                _value8.Text = value
                _value8.Float = _value8.Float.RoundBV
                PropertyHasChanged("Value8")
            End If
        End Set
    End Property
    ReadOnly Property SValue8() As Decimal
        Get
            Return _value8.Float
        End Get
    End Property
    Private _value9 As SmartFloat
    Public Property Value9() As String
        Get
            Return _value9.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value9", True)
            If value Is Nothing Then value = String.Empty
            If Not _value9.Equals(value) Then
                _value9.Text = value
                _value9.Float = _value9.Float.RoundBV
                PropertyHasChanged("Value9")
            End If
        End Set
    End Property
    ReadOnly Property SValue9() As Decimal
        Get
            Return _value9.Float
        End Get
    End Property
    Private _value10 As SmartFloat
    Public Property Value10() As String
        Get
            Return _value10.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value10", True)
            If value Is Nothing Then value = String.Empty
            If Not _value10.Equals(value) Then
                _value10.Text = value
                _value10.Float = _value10.Float.RoundBV
                PropertyHasChanged("Value10")
            End If
        End Set
    End Property
    ReadOnly Property SValue10() As Decimal
        Get
            Return _value10.Float
        End Get
    End Property
    Private _value11 As SmartFloat
    Public Property Value11() As String
        Get
            Return _value11.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value11", True)
            If value Is Nothing Then value = String.Empty
            If Not _value11.Equals(value) Then
                _value11.Text = value
                _value11.Float = _value11.Float.RoundBV
                PropertyHasChanged("Value11")
            End If
        End Set
    End Property
    ReadOnly Property SValue11() As Decimal
        Get
            Return _value11.Float
        End Get
    End Property
    Private _value12 As SmartFloat
    Public Property Value12() As String
        Get
            Return _value12.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value12", True)
            If value Is Nothing Then value = String.Empty
            If Not _value12.Equals(value) Then
                _value12.Text = value
                _value12.Float = _value12.Float.RoundBV
                PropertyHasChanged("Value12")
            End If
        End Set
    End Property
    ReadOnly Property SValue12() As Decimal
        Get
            Return _value12.Float
        End Get
    End Property
    Private _value13 As SmartFloat
    Public Property Value13() As String
        Get
            Return _value13.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value13", True)
            If value Is Nothing Then value = String.Empty
            If Not _value13.Equals(value) Then
                _value13.Text = value
                _value13.Float = _value13.Float.RoundBV
                PropertyHasChanged("Value13")
            End If
        End Set
    End Property
    ReadOnly Property SValue13() As Decimal
        Get
            Return _value13.Float
        End Get
    End Property
    Private _value14 As SmartFloat
    Public Property Value14() As String
        Get
            Return _value14.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value14", True)
            If value Is Nothing Then value = String.Empty
            If Not _value14.Equals(value) Then
                _value14.Text = value
                _value14.Float = _value14.Float.RoundBV
                PropertyHasChanged("Value14")
            End If
        End Set
    End Property
    ReadOnly Property SValue14() As Decimal
        Get
            Return _value14.Float
        End Get
    End Property
    Private _value15 As SmartFloat
    Public Property Value15() As String
        Get
            Return _value15.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value15", True)
            If value Is Nothing Then value = String.Empty
            If Not _value15.Equals(value) Then
                _value15.Text = value
                _value15.Float = _value15.Float.RoundBV
                PropertyHasChanged("Value15")
            End If
        End Set
    End Property
    ReadOnly Property SValue15() As Decimal
        Get
            Return _value15.Float
        End Get
    End Property
    Private _value16 As SmartFloat
    Public Property Value16() As String
        Get
            Return _value16.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value16", True)
            If value Is Nothing Then value = String.Empty
            If Not _value16.Equals(value) Then
                _value16.Text = value
                _value16.Float = _value16.Float.RoundBV
                PropertyHasChanged("Value16")
            End If
        End Set
    End Property
    ReadOnly Property SValue16() As Decimal
        Get
            Return _value16.Float
        End Get
    End Property
    Private _value17 As SmartFloat
    Public Property Value17() As String
        Get
            Return _value17.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value17", True)
            If value Is Nothing Then value = String.Empty
            If Not _value17.Equals(value) Then
                _value17.Text = value
                _value17.Float = _value17.Float.RoundBV
                PropertyHasChanged("Value17")
            End If
        End Set
    End Property
    ReadOnly Property SValue17() As Decimal
        Get
            Return _value17.Float
        End Get
    End Property

    Private _grnRef As String
    ''' <summary>
    ''' Used as the document reference for lines under GRNLines, and cleared by SetAsNew.
    ''' </summary>
    Public Property GrnRef() As String
        Get
            Return _grnRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GrnRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _grnRef.Equals(value) Then
                _grnRef = value
                PropertyHasChanged("GrnRef")
            End If
        End Set
    End Property
    Private _grnDate As New SmartDate
    Public Property GrnDate() As String
        Get
            Return _grnDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GrnDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _grnDate.Equals(value) Then
                _grnDate.Text = value
                PropertyHasChanged("GrnDate")
            End If
        End Set
    End Property
    Private _delAdvisd As String
    Public Property DelAdvisd() As String
        Get
            Return _delAdvisd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DelAdvisd", True)
            If value Is Nothing Then value = String.Empty
            If Not _delAdvisd.Equals(value) Then
                _delAdvisd = value
                PropertyHasChanged("DelAdvisd")
            End If
        End Set
    End Property
    Private _invDate As New SmartDate
    Public Property InvDate() As String
        Get
            Return _invDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _invDate.Equals(value) Then
                _invDate.Text = value
                PropertyHasChanged("InvDate")
            End If
        End Set
    End Property
    Private _invPrd As New SmartPeriod
    Public Property InvPrd() As String
        Get
            Return _invPrd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvPrd", True)
            If value Is Nothing Then value = String.Empty
            If Not _invPrd.Equals(value) Then
                _invPrd.Text = value
                PropertyHasChanged("InvPrd")
            End If
        End Set
    End Property
    Private _invApprDate As New SmartDate
    Public Property InvApprDate() As String
        Get
            Return _invApprDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvApprDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _invApprDate.Equals(value) Then
                _invApprDate.Text = value
                PropertyHasChanged("InvApprDate")
            End If
        End Set
    End Property
    Friend _transType As String
    ''' <summary>
    ''' Key of the transaction type record that GetTransTypeInfo returns; that record supplies
    ''' calculation codes, split columns, match columns and the non-stock flag.
    ''' </summary>
    ReadOnly Property TransType() As String
        Get
            Return _transType
        End Get
    End Property
    ''' <summary>
    ''' Looks the transaction type up by this line's own code, whereas MyPDInfo may use the header's
    ''' type instead.
    ''' </summary>
    Public Function GetTransTypeInfo() As PDInfo
        Return PDInfoList.GetPDInfo(_transType)
    End Function
    Private _stockUpd As String
    ''' <summary>
    ''' A value of Y, in any case, makes StockWithoutLocationValidator require a valid location.
    ''' </summary>
    Public Property StockUpd() As String
        Get
            Return _stockUpd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StockUpd", True)
            If value Is Nothing Then value = String.Empty
            If Not _stockUpd.Equals(value) Then
                _stockUpd = value
                PropertyHasChanged("StockUpd")
            End If
        End Set
    End Property
    Private _reason As String
    ''' <summary>
    ''' When not empty, ReasonValidator checks it against the REJECT_COD lookup.
    ''' </summary>
    Public Property Reason() As String
        Get
            Return _reason
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Reason", True)
            If value Is Nothing Then value = String.Empty
            If Not _reason.Equals(value) Then
                _reason = value
                PropertyHasChanged("Reason")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Column numbers are stored as integers and shown as two-digit text, so 3 reads as 03. Empty
    ''' input stores 0, which selects no column. Unlike the other setters, this one has no
    ''' CanWriteProperty check.
    ''' </summary>
    Public Property LineVal() As String
        Get
            Return String.Format("{0:00}", _lineVal)
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = 0
            If Not _lineVal.Equals(value) Then
                _lineVal = CInt(value)
                PropertyHasChanged("LineVal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the match column changes what SMatchVal, the invoice split and the GRN write-back
    ''' in Update read.
    ''' </summary>
    Public Property MatchVal() As String
        Get
            Return String.Format("{0:00}", _matchVal)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MatchVal", True)
            If String.IsNullOrEmpty(value) Then value = 0
            If Not _matchVal.Equals(value) Then
                _matchVal = CInt(value)
                PropertyHasChanged("MatchVal")
            End If
        End Set
    End Property
    Private _costVal As Integer
    Public Property CostVal() As String
        Get
            Return String.Format("{0:00}", _costVal)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CostVal", True)
            If String.IsNullOrEmpty(value) Then value = 0
            If Not _costVal.Equals(value) Then
                _costVal = CInt(value)
                PropertyHasChanged("CostVal")
            End If
        End Set
    End Property
    Private _accntCode As String
    ''' <summary>
    ''' Also serves ICurrencyConvertable. POLine_PropertyChanged fills it from the item's purchase
    ''' account when the item changes.
    ''' </summary>
    Public Overloads Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property
    Private _assetCode As String
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property
    Private _assetSub As String
    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetSub", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetSub.Equals(value) Then
                _assetSub = value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property
    Private _assetInd As String
    Public Property AssetInd() As String
        Get
            Return _assetInd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetInd", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetInd.Equals(value) Then
                _assetInd = value
                PropertyHasChanged("AssetInd")
            End If
        End Set
    End Property
    Private _receiptRef As String
    Public Property ReceiptRef() As String
        Get
            Return _receiptRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReceiptRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _receiptRef.Equals(value) Then
                _receiptRef = value
                PropertyHasChanged("ReceiptRef")
            End If
        End Set
    End Property
    Friend _auditDate As New SmartDate
    Public Property AuditDate() As String
        Get
            Return _auditDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AuditDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _auditDate.Equals(value) Then
                _auditDate.Text = value
                PropertyHasChanged("AuditDate")
            End If
        End Set
    End Property
    Private _analM0 As String
    ''' <summary>
    ''' The ten analysis fields M0-M9 are checked by MValidator only when the transaction type
    ''' requires that category on lines. When set, they appear in Get_DOL_Reference, and the engine
    ''' sees them as M0-M9.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            Return _analM0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM0.Equals(value) Then
                _analM0 = value
                PropertyHasChanged("AnalM0")
            End If
        End Set
    End Property
    Private _analM1 As String
    Public Property AnalM1() As String
        Get
            Return _analM1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM1.Equals(value) Then
                _analM1 = value
                PropertyHasChanged("AnalM1")
            End If
        End Set
    End Property
    Private _analM2 As String
    Public Property AnalM2() As String
        Get
            Return _analM2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM2.Equals(value) Then
                _analM2 = value
                PropertyHasChanged("AnalM2")
            End If
        End Set
    End Property
    Private _analM3 As String
    Public Property AnalM3() As String
        Get
            Return _analM3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM3.Equals(value) Then
                _analM3 = value
                PropertyHasChanged("AnalM3")
            End If
        End Set
    End Property
    Private _analM4 As String
    Public Property AnalM4() As String
        Get
            Return _analM4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM4.Equals(value) Then
                _analM4 = value
                PropertyHasChanged("AnalM4")
            End If
        End Set
    End Property
    Private _analM5 As String
    Public Property AnalM5() As String
        Get
            Return _analM5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM5.Equals(value) Then
                _analM5 = value
                PropertyHasChanged("AnalM5")
            End If
        End Set
    End Property
    Private _analM6 As String
    Public Property AnalM6() As String
        Get
            Return _analM6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM6.Equals(value) Then
                _analM6 = value
                PropertyHasChanged("AnalM6")
            End If
        End Set
    End Property
    Private _analM7 As String
    Public Property AnalM7() As String
        Get
            Return _analM7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM7.Equals(value) Then
                _analM7 = value
                PropertyHasChanged("AnalM7")
            End If
        End Set
    End Property
    Private _analM8 As String
    Public Property AnalM8() As String
        Get
            Return _analM8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM8.Equals(value) Then
                _analM8 = value
                PropertyHasChanged("AnalM8")
            End If
        End Set
    End Property
    Private _analM9 As String
    Public Property AnalM9() As String
        Get
            Return _analM9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analM9.Equals(value) Then
                _analM9 = value
                PropertyHasChanged("AnalM9")
            End If
        End Set
    End Property
    Private _unappPrdPosted As New SmartPeriod
    Public Property UnappPrdPosted() As String
        Get
            Return _unappPrdPosted.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnappPrdPosted", True)
            If value Is Nothing Then value = String.Empty
            If Not _unappPrdPosted.Equals(value) Then
                _unappPrdPosted.Text = value
                PropertyHasChanged("UnappPrdPosted")
            End If
        End Set
    End Property
    Friend _orderDate As SmartDate
    ' It's date from adding a line in PO in edit screen, not from Header!!, it is in YYYYMMDD format in Db
    ReadOnly Property OrderDate() As String
        Get
            Return _orderDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    ''' <summary>
    ''' Gives currency conversion the line's own order date.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _orderDate
    End Function
    Private _stockPrdPosted As SmartPeriod
    Public Property StockPrdPosted() As String
        Get
            Return _stockPrdPosted.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StockPrdPosted", True)
            If value Is Nothing Then value = String.Empty
            If Not _stockPrdPosted.Equals(value) Then
                _stockPrdPosted.Text = value
                PropertyHasChanged("StockPrdPosted")
            End If
        End Set
    End Property
    'It's actually PERIOD_ORDERED from Head, getting only from loading all PO
    Friend _periodOrdered As SmartPeriod
    ReadOnly Property PeriodOrdered() As String
        Get
            Return _periodOrdered.Text
        End Get

    End Property
    ''' <summary>
    ''' Gives currency conversion the header's ordering period.
    ''' </summary>
    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _periodOrdered
    End Function
    Private _amendDate As SmartDate
    ''' <summary>
    ''' Whatever is set here, a save sends today's date as AMEND_DATE.
    ''' </summary>
    Public Property AmendDate() As String
        Get
            Return _amendDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AmendDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _amendDate.Equals(value) Then
                _amendDate.Text = value
                PropertyHasChanged("AmendDate")
            End If
        End Set
    End Property
    Private _origLineNo As String
    Public Property OrigLineNo() As String
        Get
            Return _origLineNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrigLineNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _origLineNo.Equals(value) Then
                _origLineNo = value
                PropertyHasChanged("OrigLineNo")
            End If
        End Set
    End Property
    Private _movementValue As SmartFloat
    ''' <summary>
    ''' Unlike the other amounts, the text is stored as given without RoundBV, and the getter
    ''' returns that text.
    ''' </summary>
    Public Property MovementValue() As String
        Get
            Return _movementValue.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovementValue", True)
            If value Is Nothing Then value = String.Empty
            If Not _movementValue.Equals(value) Then
                _movementValue.Text = value
                PropertyHasChanged("MovementValue")
            End If
        End Set
    End Property
    Private _bcheckValue As Integer
    Public Property BcheckValue() As Integer
        Get
            Return _bcheckValue
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("BcheckValue", True)
            If Not _bcheckValue.Equals(value) Then
                _bcheckValue = value
                PropertyHasChanged("BcheckValue")
            End If
        End Set
    End Property
    Private _expCheckValue As Integer
    ''' <summary>
    ''' A column number that SExpCheckValue turns into an amount.
    ''' </summary>
    Public Property ExpCheckValue() As Integer
        Get
            Return _expCheckValue
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("ExpCheckValue", True)
            If Not _expCheckValue.Equals(value) Then
                _expCheckValue = value
                PropertyHasChanged("ExpCheckValue")
            End If
        End Set
    End Property
    Private _miscDocPrint1 As String
    Public Property MiscDocPrint1() As String
        Get
            Return _miscDocPrint1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MiscDocPrint1", True)
            If value Is Nothing Then value = String.Empty
            If Not _miscDocPrint1.Equals(value) Then
                _miscDocPrint1 = value
                PropertyHasChanged("MiscDocPrint1")
            End If
        End Set
    End Property
    Private _miscDocPrint2 As String
    Public Property MiscDocPrint2() As String
        Get
            Return _miscDocPrint2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MiscDocPrint2", True)
            If value Is Nothing Then value = String.Empty
            If Not _miscDocPrint2.Equals(value) Then
                _miscDocPrint2 = value
                PropertyHasChanged("MiscDocPrint2")
            End If
        End Set
    End Property
    Private _miscDocPrint3 As String
    Public Property MiscDocPrint3() As String
        Get
            Return _miscDocPrint3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MiscDocPrint3", True)
            If value Is Nothing Then value = String.Empty
            If Not _miscDocPrint3.Equals(value) Then
                _miscDocPrint3 = value
                PropertyHasChanged("MiscDocPrint3")
            End If
        End Set
    End Property
    Private _miscDocPrint4 As String
    Public Property MiscDocPrint4() As String
        Get
            Return _miscDocPrint4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MiscDocPrint4", True)
            If value Is Nothing Then value = String.Empty
            If Not _miscDocPrint4.Equals(value) Then
                _miscDocPrint4 = value
                PropertyHasChanged("MiscDocPrint4")
            End If
        End Set
    End Property
    Private _miscDocPrint5 As String
    Public Property MiscDocPrint5() As String
        Get
            Return _miscDocPrint5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MiscDocPrint5", True)
            If value Is Nothing Then value = String.Empty
            If Not _miscDocPrint5.Equals(value) Then
                _miscDocPrint5 = value
                PropertyHasChanged("MiscDocPrint5")
            End If
        End Set
    End Property
    Private _addCostVoucher1 As String
    Public Property AddCostVoucher1() As String
        Get
            Return _addCostVoucher1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AddCostVoucher1", True)
            If value Is Nothing Then value = String.Empty
            If Not _addCostVoucher1.Equals(value) Then
                _addCostVoucher1 = value
                PropertyHasChanged("AddCostVoucher1")
            End If
        End Set
    End Property
    Private _addCostVoucher2 As String
    Public Property AddCostVoucher2() As String
        Get
            Return _addCostVoucher2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AddCostVoucher2", True)
            If value Is Nothing Then value = String.Empty
            If Not _addCostVoucher2.Equals(value) Then
                _addCostVoucher2 = value
                PropertyHasChanged("AddCostVoucher2")
            End If
        End Set
    End Property
    Private _addCostVoucher3 As String
    Public Property AddCostVoucher3() As String
        Get
            Return _addCostVoucher3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AddCostVoucher3", True)
            If value Is Nothing Then value = String.Empty
            If Not _addCostVoucher3.Equals(value) Then
                _addCostVoucher3 = value
                PropertyHasChanged("AddCostVoucher3")
            End If
        End Set
    End Property
    Private _addCostVoucher4 As String
    Public Property AddCostVoucher4() As String
        Get
            Return _addCostVoucher4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AddCostVoucher4", True)
            If value Is Nothing Then value = String.Empty
            If Not _addCostVoucher4.Equals(value) Then
                _addCostVoucher4 = value
                PropertyHasChanged("AddCostVoucher4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' When True, most custom validators return True at once; GetPOLine passes the caller's choice
    ''' to the constructor.
    ''' </summary>
    Private _suppressValidation As Boolean
    ' Force ID for HashTable
    Protected Overrides Function GetIdValue() As Object
        ' The identity is the trimmed reference and line joined by a colon, such as PO1:12;
        ' CompareTo parses the same shape.
        Return String.Format("{0}:{1}", _transRef.Trim, _transLine.Trim)
    End Function

    ''' <summary>
    ''' Orders by reference, then by line, comparing text, so line number "10" sorts before "9". The
    ''' other object's text form is split at colons: the part before the first colon is the
    ''' reference and the part after it is the line.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The pattern matches the start up to the first colon and each run after a colon, and
        ' whitespace is trimmed from every piece.
        Dim Refs() As String = Regex.Matches(IDObject.ToString, "(?<=[\:])[^\:]*|^[^\:]*").Cast(Of Match).Select(Of String)(Function(m As Match) m.Value.Trim).ToArray
        Dim m_transRef As String = Refs(0)
        Dim m_transLine As String = Refs(1)
        If _transRef.Trim < m_transRef Then
            Return -1
        ElseIf _transRef.Trim > m_transRef Then
            Return 1
        Else
            If _transLine.Trim < m_transLine Then
                Return -1
            ElseIf _transLine.Trim > m_transLine Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

#Region "Factory Methods"
    ''' <summary>
    ''' Both factories defer to constructors; GetPOLine can load a line with most custom validators
    ''' turned off.
    ''' </summary>
    Friend Shared Function NewPOLine(ByVal transRef As String, ByVal transLine As String) As POLine
        Return New POLine(transRef, transLine)
    End Function
    Friend Shared Function GetPOLine(ByVal dr As Csla.Data.SafeDataReader, Optional SuppressValidation As Boolean = False) As POLine
        Return New POLine(dr, SuppressValidation)
    End Function
    ''' <summary>
    ''' MarkOld must follow FetchObject, because FetchObject sets LineVal, MatchVal and CostVal
    ''' through their properties, and those setters mark the object dirty.
    ''' </summary>
    Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        With dr
            ' Reference fields are only right-trimmed, keeping any leading spaces, while codes are
            ' trimmed on both sides.
            _transRef = .GetString("TRANS_REF").TrimEnd
            _transLine = .GetString("TRANS_LINE").Trim
            _location = .GetString("LOCATION").Trim
            _itemCode = .GetString("ITEM_CODE").Trim
            ' Dates and periods arrive as integers and are assigned to the text of their SmartDate
            ' or SmartPeriod.
            _delDate.Text = .GetInt32("DEL_DATE")
            _itmType = .GetString("ITM_TYPE").Trim
            _highRef = .GetString("HIGH_REF").TrimEnd
            ' Statuses are stored as text, and Nz turns them into numbers with 0 as the default,
            ' matching the two-digit form written back on save.
            _ordStatus = StrUtilities.Nz(.GetString("ORD_STATUS").Trim, 0)
            _grnStatus = StrUtilities.Nz(.GetString("GRN_STATUS").Trim, 0)
            _invStatus = StrUtilities.Nz(.GetString("INV_STATUS").Trim, 0)
            _transCd = .GetString("TRANS_CD").Trim
            _linkText = .GetString("LINK_TEXT").Trim
            _idOrder = .GetString("ID_ORDER").Trim
            _idGrn = .GetString("ID_GRN").Trim
            _idInv = .GetString("ID_INV").Trim
            _suppDescr = .GetString("SUPP_DESCR").Trim
            _suppItemCode = .GetString("SUPP_ITEM_CODE").Trim
            _purchQty.Float = .GetDecimal("PURCH_QTY")
            _purchUnit = .GetString("PURCH_UNIT").Trim
            _stockQty.Float = .GetDecimal("STOCK_QTY")
            _baseCost.Float = .GetDecimal("BASE_COST")
            _value1.Float = .GetDecimal("VALUE_1")
            _value2.Float = .GetDecimal("VALUE_2")
            _value3.Float = .GetDecimal("VALUE_3")
            _value4.Float = .GetDecimal("VALUE_4")
            _value5.Float = .GetDecimal("VALUE_5")
            _value6.Float = .GetDecimal("VALUE_6")
            _value7.Float = .GetDecimal("VALUE_7")
            _value8.Float = .GetDecimal("VALUE_8")
            _value9.Float = .GetDecimal("VALUE_9")
            _value10.Float = .GetDecimal("VALUE_10")
            _value11.Float = .GetDecimal("VALUE_11")
            _value12.Float = .GetDecimal("VALUE_12")
            _value13.Float = .GetDecimal("VALUE_13")
            _value14.Float = .GetDecimal("VALUE_14")
            _value15.Float = .GetDecimal("VALUE_15")
            _value16.Float = .GetDecimal("VALUE_16")
            _value17.Float = .GetDecimal("VALUE_17")
            _grnRef = .GetString("GRN_REF").TrimEnd
            _grnDate.Text = .GetInt32("GRN_DATE")
            _delAdvisd = .GetString("DEL_ADVISD").Trim
            _invDate.Text = .GetInt32("INV_DATE")
            _invPrd.Text = .GetInt32("INV_PRD")
            _invApprDate.Text = .GetInt32("INV_APPR_DATE")
            _transType = .GetString("TRANS_TYPE").Trim
            _stockUpd = .GetString("STOCK_UPD").Trim
            _reason = .GetString("REASON").Trim
            LineVal = .GetString("LINE_VAL").Trim
            MatchVal = .GetString("MATCH_VAL").Trim
            ' Must come after MatchVal and the value columns are loaded, because SMatchVal reads
            ' the column that MatchVal points to.
            _invoiceValue = SMatchVal
            CostVal = .GetString("COST_VAL").Trim
            _accntCode = .GetString("ACCNT_CODE").Trim
            _assetCode = .GetString("ASSET_CODE").Trim
            _assetSub = .GetString("ASSET_SUB").Trim
            _assetInd = .GetString("ASSET_IND").Trim
            _receiptRef = .GetString("RECEIPT_REF").Trim
            _auditDate.Text = .GetInt32("AUDIT_DATE")
            _analM0 = .GetString("ANAL_M0").Trim
            _analM1 = .GetString("ANAL_M1").Trim
            _analM2 = .GetString("ANAL_M2").Trim
            _analM3 = .GetString("ANAL_M3").Trim
            _analM4 = .GetString("ANAL_M4").Trim
            _analM5 = .GetString("ANAL_M5").Trim
            _analM6 = .GetString("ANAL_M6").Trim
            _analM7 = .GetString("ANAL_M7").Trim
            _analM8 = .GetString("ANAL_M8").Trim
            _analM9 = .GetString("ANAL_M9").Trim
            _unappPrdPosted.Text = .GetInt32("UNAPP_PRD_POSTED")
            _orderDate.Text = .GetInt32("ORDER_DATE")
            _stockPrdPosted.Text = .GetInt32("STOCK_PRD_POSTED")
            _periodOrdered.Text = .GetInt32("PERIOD_ORDERED")
            _amendDate.Text = .GetInt32("AMEND_DATE")
            _origLineNo = .GetString("ORIG_LINE_NO").Trim
            _movementValue.Text = .GetDecimal("MOVEMENT_VALUE")
            _bcheckValue = .GetInt32("BCHECK_VALUE")
            _expCheckValue = .GetInt32("EXP_CHECK_VALUE")
            _miscDocPrint1 = .GetString("MISC_DOC_PRINT1").Trim
            _miscDocPrint2 = .GetString("MISC_DOC_PRINT2").Trim
            _miscDocPrint3 = .GetString("MISC_DOC_PRINT3").Trim
            _miscDocPrint4 = .GetString("MISC_DOC_PRINT4").Trim
            _miscDocPrint5 = .GetString("MISC_DOC_PRINT5").Trim
            _addCostVoucher1 = .GetString("ADD_COST_VOUCHER1").Trim
            _addCostVoucher2 = .GetString("ADD_COST_VOUCHER2").Trim
            _addCostVoucher3 = .GetString("ADD_COST_VOUCHER3").Trim
            _addCostVoucher4 = .GetString("ADD_COST_VOUCHER4").Trim
        End With
    End Sub

    ''' <summary>
    ''' Only dirty lines are inserted, and MarkOld afterwards makes a later save an update.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then Exit Sub
        ExecuteInsert(cn)
        MarkOld()
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            ' The procedure name embeds the current business entity code, matching the per-entity
            ' table names used in the scripts.
            cm.CommandText = String.Format("velvatix_SPMFDET{0}_Insert", Context.velvatixContext.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One parameter set serves the insert, the update and the DTO, DTI and DTG writes, so in this
    ''' class a new column needs adding only here. AMEND_DATE is always today's date, whatever
    ''' _amendDate holds.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@REC_TYPE", _recType.Trim)
        cm.Parameters.AddWithValue("@TRANS_REF", _transRef.TrimEnd)
        cm.Parameters.AddWithValue("@TRANS_LINE", _transLine.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@DEL_DATE", _delDate.DBValue)
        cm.Parameters.AddWithValue("@ITM_TYPE", _itmType.Trim)
        cm.Parameters.AddWithValue("@HIGH_REF", _highRef.TrimEnd)
        ' Statuses are sent as two-digit text, so 5 goes out as 05.
        cm.Parameters.AddWithValue("@ORD_STATUS", String.Format("{0:00}", _ordStatus))
        cm.Parameters.AddWithValue("@GRN_STATUS", String.Format("{0:00}", _grnStatus))
        cm.Parameters.AddWithValue("@INV_STATUS", String.Format("{0:00}", _invStatus))
        cm.Parameters.AddWithValue("@TRANS_CD", _transCd.Trim)
        cm.Parameters.AddWithValue("@LINK_TEXT", _linkText.Trim)
        cm.Parameters.AddWithValue("@ID_ORDER", _idOrder.Trim)
        cm.Parameters.AddWithValue("@ID_GRN", _idGrn.Trim)
        cm.Parameters.AddWithValue("@ID_INV", _idInv.Trim)
        cm.Parameters.AddWithValue("@SUPP_DESCR", _suppDescr.Trim)
        cm.Parameters.AddWithValue("@SUPP_ITEM_CODE", _suppItemCode.Trim)
        cm.Parameters.AddWithValue("@PURCH_QTY", _purchQty.DBValue)
        cm.Parameters.AddWithValue("@PURCH_UNIT", _purchUnit.Trim)
        cm.Parameters.AddWithValue("@STOCK_QTY", _stockQty.DBValue)
        cm.Parameters.AddWithValue("@BASE_COST", _baseCost.DBValue)
        cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
        cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
        cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
        cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
        cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
        cm.Parameters.AddWithValue("@VALUE_6", _value6.DBValue)
        cm.Parameters.AddWithValue("@VALUE_7", _value7.DBValue)
        cm.Parameters.AddWithValue("@VALUE_8", _value8.DBValue)
        cm.Parameters.AddWithValue("@VALUE_9", _value9.DBValue)
        cm.Parameters.AddWithValue("@VALUE_10", _value10.DBValue)
        cm.Parameters.AddWithValue("@VALUE_11", _value11.DBValue)
        cm.Parameters.AddWithValue("@VALUE_12", _value12.DBValue)
        cm.Parameters.AddWithValue("@VALUE_13", _value13.DBValue)
        cm.Parameters.AddWithValue("@VALUE_14", _value14.DBValue)
        cm.Parameters.AddWithValue("@VALUE_15", _value15.DBValue)
        cm.Parameters.AddWithValue("@VALUE_16", _value16.DBValue)
        cm.Parameters.AddWithValue("@VALUE_17", _value17.DBValue)
        cm.Parameters.AddWithValue("@GRN_REF", _grnRef.TrimEnd)
        cm.Parameters.AddWithValue("@GRN_DATE", _grnDate.DBValue)
        cm.Parameters.AddWithValue("@DEL_ADVISD", _delAdvisd.TrimEnd)
        cm.Parameters.AddWithValue("@INV_DATE", _invDate.DBValue)
        cm.Parameters.AddWithValue("@INV_PRD", _invPrd.DBValue)
        cm.Parameters.AddWithValue("@INV_APPR_DATE", _invApprDate.DBValue)
        cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
        cm.Parameters.AddWithValue("@STOCK_UPD", _stockUpd.Trim)
        cm.Parameters.AddWithValue("@REASON", _reason.Trim)
        ' LINE_VAL, MATCH_VAL and COST_VAL are sent as their two-digit text, such as 03.
        cm.Parameters.AddWithValue("@LINE_VAL", LineVal)
        cm.Parameters.AddWithValue("@MATCH_VAL", MatchVal)
        cm.Parameters.AddWithValue("@COST_VAL", CostVal)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub.Trim)
        cm.Parameters.AddWithValue("@ASSET_IND", _assetInd.Trim)
        cm.Parameters.AddWithValue("@RECEIPT_REF", _receiptRef.TrimEnd)
        cm.Parameters.AddWithValue("@AUDIT_DATE", _auditDate.DBValue)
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
        cm.Parameters.AddWithValue("@UNAPP_PRD_POSTED", _unappPrdPosted.DBValue)
        cm.Parameters.AddWithValue("@ORDER_DATE", _orderDate.DBValue)
        cm.Parameters.AddWithValue("@STOCK_PRD_POSTED", _stockPrdPosted.DBValue)
        cm.Parameters.AddWithValue("@PERIOD_ORDERED", _periodOrdered.DBValue)
        cm.Parameters.AddWithValue("@AMEND_DATE", Today.ToSunDate)
        cm.Parameters.AddWithValue("@ORIG_LINE_NO", _origLineNo.Trim)
        cm.Parameters.AddWithValue("@MOVEMENT_VALUE", _movementValue.DBValue)
        cm.Parameters.AddWithValue("@BCHECK_VALUE", _bcheckValue)
        cm.Parameters.AddWithValue("@EXP_CHECK_VALUE", _expCheckValue)
        cm.Parameters.AddWithValue("@MISC_DOC_PRINT1", _miscDocPrint1.Trim)
        cm.Parameters.AddWithValue("@MISC_DOC_PRINT2", _miscDocPrint2.Trim)
        cm.Parameters.AddWithValue("@MISC_DOC_PRINT3", _miscDocPrint3.Trim)
        cm.Parameters.AddWithValue("@MISC_DOC_PRINT4", _miscDocPrint4.Trim)
        cm.Parameters.AddWithValue("@MISC_DOC_PRINT5", _miscDocPrint5.Trim)
        cm.Parameters.AddWithValue("@ADD_COST_VOUCHER1", _addCostVoucher1.Trim)
        cm.Parameters.AddWithValue("@ADD_COST_VOUCHER2", _addCostVoucher2.Trim)
        cm.Parameters.AddWithValue("@ADD_COST_VOUCHER3", _addCostVoucher3.Trim)
        cm.Parameters.AddWithValue("@ADD_COST_VOUCHER4", _addCostVoucher4.Trim)
    End Sub

    ''' <summary>
    ''' Before the main row update, status-driven extra writes run. A tens digit of 6 in the order
    ''' status writes DTO, a matched-and-approved invoice status writes DTI, and the same GRN status
    ''' writes DTG. In the GRN case the invoiced value then replaces the match column, so DTG holds
    ''' the old amount and the main row the new one.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then
            Exit Sub
        End If
        If OrdStatus1 = 6 Then
            ExecuteUpdateDTO(cn)

        End If

        If InvStatus = InvoiceLineStatus.Match_R_Appr_R Then
            ExecuteUpdateDTI(cn)
        End If
        If GrnStatus = GRNLineStatus.Match_R_Appr_R Then
            ExecuteUpdateDTG(cn)
            ' UpdateByOrdinal rounds and writes the field directly, so no recalculation runs
            ' before ExecuteUpdate sends the new amount.
            If SMatchVal <> InvoiceValue Then UpdateByOrdinal(_matchVal, _invoiceValue)
        End If

        ExecuteUpdate(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Runs the per-entity update procedure with the full insert parameter set.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_SPMFDET{0}_Update", Context.velvatixContext.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub
    Private Sub ExecuteUpdateDTG(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_SPMFDTG{0}_InsertUpdate", Context.velvatixContext.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The DTO, DTI and DTG procedures each insert or update using the same parameters as the main
    ''' table.
    ''' </summary>
    Private Sub ExecuteUpdateDTO(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_SPMFDTO{0}_InsertUpdate", Context.velvatixContext.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub
    Private Sub ExecuteUpdateDTI(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_SPMFDTI{0}_InsertUpdate", Context.velvatixContext.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Deletes this line's row by reference and line with a parameterised command, then marks the
    ''' object new so a later save would insert it again.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then
            Exit Sub
        End If
        If Me.IsNew Then Exit Sub ' this must be the line is a sub-line which Splitting process executed, but didn't Save the original line before splitting
        Dim cs As String = Context.velvatixContext.CurrentBECode

        Dim sqlCommandTextPO As String = <Script>
                              DELETE FROM SPMFDET<%= cs %> WHERE [TRANS_REF] = @TRANS_REF AND [TRANS_LINE] = @TRANS_LINE
                          </Script>.Value
        Using cm As SqlClient.SqlCommand = CreateSQLCommand(cn)
            With cm
                .CommandType = CommandType.Text
                .CommandText = sqlCommandTextPO.Trim
                .Parameters.AddWithValue("@TRANS_REF", If(_transRef, String.Empty))
                .Parameters.AddWithValue("@TRANS_LINE", If(_transLine, String.Empty))
                .ExecuteNonQuery()
            End With
        End Using
        MarkNew()
    End Sub
#End Region
    'CODE FOR BUSINESS Rules
    ' This routine is just here to allow manual invocation of the rules.
    Friend Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub


#Region "Custom Validators"
    ''' <summary>
    ''' Fails when more is received than is on order, by absolute value: 12 against 10 fails, and 10
    ''' passes.
    ''' </summary>
    Private Shared Function ReceivedQtyValidator(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        With CType(target, POLine)
            If Math.Abs(.ReceivedQty) > Math.Abs(.SStockQty) Then
                e.Description = SatResourceProxy.ResStr("Received QTY is more than Stock on Order")
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Checks only when the state machine says this line needs a location. A stock-updating line,
    ''' with StockUpd Y in any case, then fails if it has no location or one not found in
    ''' LOInfoList.
    ''' </summary>
    Private Shared Function StockWithoutLocationValidator(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        With CType(target, POLine)
            If ._suppressValidation Then Return True
            If POStateMachine.Is_POLine_Require_Location(CType(target, IDocLink)) Then
                Dim locInfo As PB.LOInfo = Nothing
                If .StockUpd.Equals("Y", StringComparison.OrdinalIgnoreCase) AndAlso _
            (String.IsNullOrEmpty(._location) OrElse Not PB.LOInfoList.ContainsCode(._location, locInfo)) Then
                    e.Description = helper.SatResourceProxy.ResStr("This line must update stock, but location is not entered or not valid")
                    Return False
                End If
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Empty codes, non-stock codes and items not bought in whole units pass. Otherwise a purchase
    ''' quantity of 2.5 fails and 3 passes.
    ''' </summary>
    Private Shared Function WholeUnitValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If String.IsNullOrEmpty(.ItemCode) OrElse .ItemCode.StartsWith("-") Then Return True
            If Not .ItemInfo.WholeUnit Then Return True
            If .SPurchQty <> Math.Round(.SPurchQty, 0) Then
                e.Description = String.Format(SatResourceProxy.ResStr("Item {0} requires purchase QTY is whole unit"), .ItemCode)
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' A filled account passes here; whether the code exists is left to the priority 1 lookup
    ''' registered after this rule.
    ''' </summary>
    Private Shared Function AccountValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If Not String.IsNullOrEmpty(.AccntCode) Then Return True
            If POStateMachine.Is_POLine_Require_AccountCode(CType(Target, IDocLink)) Then
                e.Description = (String.Format(SatResourceProxy.ResStr("Please enter Account Code")))
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Same presence check as AccountValidation, applied to the asset code when the state machine
    ''' requires one.
    ''' </summary>
    Private Shared Function AssetValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If Not String.IsNullOrEmpty(.AssetCode) Then Return True
            If POStateMachine.Is_POLine_Require_AssetCode(CType(Target, IDocLink)) Then
                e.Description = (String.Format(SatResourceProxy.ResStr("Please enter Asset Code")))
                Return False
            End If
        End With
        Return True
    End Function
    Private Shared Function ReceiptRefValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If Not String.IsNullOrEmpty(.ReceiptRef) Then Return True
            If POStateMachine.Is_POLine_Require_ReceiptRef(CType(Target, IDocLink)) Then
                e.Description = (String.Format(SatResourceProxy.ResStr("Please enter Receipt Reference")))
                Return False
            End If
        End With
        Return True
    End Function
    Private Shared Function DeliveryDateValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If Not String.IsNullOrEmpty(.DelDate) Then Return True
            If POStateMachine.Is_POLine_Require_DeliveryDate(CType(Target, IDocLink)) Then
                e.Description = (String.Format("Please enter Delivery Due date"))
                Return False
            End If
        End With
        Return True
    End Function
    Private Shared Function AuditDateValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If Not String.IsNullOrEmpty(.AuditDate) Then Return True
            If POStateMachine.Is_POLine_Require_AuditDate(CType(Target, IDocLink)) Then
                e.Description = (String.Format(SatResourceProxy.ResStr("Please enter Audit Date")))
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Reads the property named in the rule arguments, so the same rule can serve any unit
    ''' property. Empty units and non-stock items pass, unknown unit codes fail, and a known unit
    ''' fails only when it cannot convert to the item's stock unit.
    ''' </summary>
    Private Shared Function UnitValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            Dim unitCode As String = CallByName(Target, e.PropertyName, Microsoft.VisualBasic.CallType.Get)
            'If ItemCode is not start with "-" (non item codes), then test inventory unit to purchase unit
            If String.IsNullOrEmpty(unitCode) OrElse unitCode.Trim = String.Empty Then Return True
            If .ItemCode.StartsWith("-") Then Return True
            Dim unitInfo As LOOKUPInfo = Nothing
            If Not LOOKUPInfoList.ContainsCode("UNIT_CODE", unitCode, unitInfo) Then
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("UNIT_CODE"), unitCode)
                Return False
            End If
            If PB.UCInfo.IsConvertable(unitCode, .ItemInfo.UnitStock) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("Can not convert unit '{0}' to unit '{1}'"), unitCode, .ItemInfo.UnitStock)
                Return False
            End If
        End With
    End Function
    ''' <summary>
    ''' Free-text codes starting with "-" and non-stock transaction types pass; any other code must
    ''' exist in the item list.
    ''' </summary>
    Private Shared Function ItemCodeValidation(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        With CType(Target, POLine)
            If ._suppressValidation Then Return True
            If ._itemCode.StartsWith("-") Then Return True
            If .GetTransTypeInfo.NonStock Then Return True
            Dim irInfo As PB.IRInfo = Nothing
            If PB.IRInfoList.ContainsCode(._itemCode, irInfo) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("IR"), ._itemCode)
                Return False
            End If
        End With
    End Function
    ''' <summary>
    ''' Generic rule for the analysis codes M0-M9. When the transaction type chosen by MyPDInfo
    ''' requires the category, the code must be a live entry in that category.
    ''' </summary>
    Private Shared Function MValidator(Of T As POLine, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim Mcat As String = e.AnalysisCategory

        If Not CType(Target, POLine).MyPDInfo.NeedMInLine(Mcat) Then Return True
        Return CATMInfoList.ContainsLiveCode(Target, e)
    End Function

    ''' <summary>
    ''' Reads the formatted text of the property named in the rule, parses it back through
    ''' SmartFloat and rejects anything beyond plus or minus 10^13 when compared as Double. For
    ''' example, 2 × 10^13 fails.
    ''' </summary>
    Private Shared Function MaxBusinessValue(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim valFloat As New SmartFloat(0)
        valFloat.Text = CallByName(target, e.PropertyName, Microsoft.VisualBasic.CallType.Get)
        If Convert.ToDouble(valFloat.Float) > 10 ^ 13 OrElse Convert.ToDouble(valFloat.Float) < -10 ^ 13 Then
            e.Description = String.Format(SatResourceProxy.ResStr("Value {0} = {1}, it is too big"), e.PropertyName, valFloat.Text)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' An empty reason passes; otherwise the reason must be a code in the REJECT_COD system lookup.
    ''' </summary>
    Private Shared Function ReasonValidator(ByVal target As Object, ByVal e As AnalRuleArg) As Boolean
        With CType(target, POLine)
            If String.IsNullOrEmpty(.Reason) Then Return True
            Return LOOKUPInfoList.ContainsSysCode(target, e)
        End With
    End Function
#End Region
    ''' <summary>
    ''' Registers the per-property rules. Where two rules share a property, the number after the
    ''' name orders them, so presence checks at priority 0 run before live-code lookups at priority
    ''' 1.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf StockWithoutLocationValidator, "Location")
        ValidationRules.AddRule(AddressOf PB.LOInfoList.ContainsLiveCode, "Location")
        ValidationRules.AddRule(AddressOf ItemCodeValidation, "ItemCode")
        ValidationRules.AddRule(AddressOf UnitValidation, "PurchUnit", 0)
        ValidationRules.AddRule(AddressOf WholeUnitValidation, "PurchQty")
        ValidationRules.AddRule(AddressOf ReceivedQtyValidator, "ReceivedQty")
        ValidationRules.AddRule(AddressOf ReceiptRefValidation, "ReceiptRef")
        ValidationRules.AddRule(AddressOf AccountValidation, "AccntCode", 0)
        ValidationRules.AddRule(AddressOf LA.CAInfoList.ContainsLiveCode, "AccntCode", 1)
        ValidationRules.AddRule(AddressOf AssetValidation, "AssetCode", 0)
        ValidationRules.AddRule(AddressOf FA.ARInfoList.ContainsLiveCode, "AssetCode", 1)
        ValidationRules.AddRule(AddressOf DeliveryDateValidation, "DelDate")
        ValidationRules.AddRule(AddressOf AuditDateValidation, "AuditDate")
        'FOR REASON FIELD VALIDATE
        ValidationRules.AddRule(AddressOf ReasonValidator, New AnalRuleArg("Reason", "REJECT_COD"))
        ' All DECIMAL PROPERTIES MUST Check if VALUE IS Too Big for Business Values
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value1")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value2")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value3")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value4")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value5")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value6")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value7")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value8")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value9")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value10")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value11")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value12")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value13")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value14")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value15")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value16")
        ValidationRules.AddRule(AddressOf MaxBusinessValue, "Value17")


        ' A change to the first property re-runs the rules of the second. A GRN status change
        ' rechecks Location, an invoice status change rechecks account and asset, and a non-stock
        ' text change rechecks item code and location.
        ValidationRules.AddDependantProperty("GrnStatus", "Location")
        ValidationRules.AddDependantProperty("InvStatus", "AccntCode")
        ValidationRules.AddDependantProperty("InvStatus", "AssetCode")
        ValidationRules.AddDependantProperty("NonStockDescription", "ItemCode")
        ValidationRules.AddDependantProperty("NonStockDescription", "Location")
        ' Each analysis field gets the generic MValidator together with its category code.
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM0", "M0"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM1", "M1"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM2", "M2"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM3", "M3"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM4", "M4"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM5", "M5"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM6", "M6"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM7", "M7"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM8", "M8"))
        ValidationRules.AddRule(Of POLine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM9", "M9"))
    End Sub
    ''' <summary>
    ''' Adds the shared rules, then rules from the class schema. Required fields get StringRequired
    ''' at priority 0, fields with a pattern get RegExMatch at 1, and fields other than
    ''' AnalM0-AnalM9 that have a category mapping get a live-code lookup at 2. The analysis fields
    ''' are left out of that last step because MValidator already covers them.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        'Generic rules, similar to all classes 
        Dim V As BusinessRules.ClassField
        For Each V In BusinessRules.ClassSchema(Of POLine)._fieldList
            If V.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, V.FieldName, 0)
            If Not String.IsNullOrEmpty(V.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(V.FieldName, V.RegexPattern), 1)
            If Not V.FieldName.MatchesRegExp("^AnalM[0-9]$", True) Then
                Dim mapInfo As CATMAPInfo = Nothing
                If CATMAPInfoList.ContainsCode(V.FieldName, mapInfo) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, V.FieldName, 2)
                End If
            End If

        Next
        MyBase.AddBusinessRules()
    End Sub
#Region "Criteria Factory Methods"
    ' This is just a dummy criteria class that ensures ClassFactory works the same as all others
    ' The real criteria is defined for each PO line object
    <Serializable()> _
    Private Class Criteria
    End Class
#End Region

End Class
End Namespace
