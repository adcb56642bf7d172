Imports velvatix.BO.PB
Imports velvatix.BO.LA
Imports Csla
Imports Csla.Data
Imports System.ComponentModel
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.Linq
Imports Csla.Validation
Imports velvatix.Helper.Configuration


Namespace PO


<Serializable()> _
Partial Public Class PILine
    Inherits BusinessBase(Of PILine)
    Implements IDocLink
    Implements iVariableBag
    Implements IComparable
    Implements ICurrencyConvertable


    ''' <summary>
    ''' Chooses which price update UpdatePurchasePrice performs.
    ''' </summary>
    Friend _Mode As WorkingMode
    ''' <summary>
    ''' While True, property changes skip the calculation engine, but variables are still published.
    ''' </summary>
    Friend _SuppressCalculation As Boolean
    ''' <summary>
    ''' Starts as an empty string, so Supplier never returns Nothing. The field is exposed only
    ''' through the read-only Supplier property, and Friend access lets other code in the assembly
    ''' fill it, since no setter exists on this class.
    ''' </summary>
    Friend _suppCode As String = String.Empty
    ''' <summary>
    ''' Paired with _suppCode and read back through SuppName. Its initialiser keeps SuppName from
    ''' returning Nothing before anything assigns it.
    ''' </summary>
    Friend _suppName As String = String.Empty

    ''' <summary>
    ''' Cache behind ItemInfo. It carries no NonSerialized mark, unlike _PDInfo and _mySuppInfo. It
    ''' therefore travels with the object and is still checked against the item code after a round
    ''' trip rather than being reloaded.
    ''' </summary>
    Private _itemInfo As IRInfo

    ''' <summary>
    ''' A plain read of _suppCode. The formula variables take supplier data from MySuppInfo instead,
    ''' so this value and the supplier used in calculations come from different sources.
    ''' </summary>
    Public ReadOnly Property Supplier() As String
        Get
            Return _suppCode
        End Get
    End Property
    Public ReadOnly Property SuppName() As String
        Get
            Return _suppName
        End Get
    End Property
    ''' <summary>
    ''' Returns the same field as the TransRef function, in property form so it can be bound or read
    ''' like the other properties.
    ''' </summary>
    Public ReadOnly Property OrderRef() As String
        Get
            Return _transRef
        End Get
    End Property
    ''' <summary>
    ''' Validators, formula variables, stock conversion, SetBPC and UpdatePurchasePrice all reach
    ''' item data through this function. An edit that changes the item can therefore cause a lookup
    ''' from whichever of them runs first.
    ''' </summary>
    Public Function ItemInfo() As IRInfo
        ' The cached info is reused only while it compares equal to the current item code;
        ' otherwise it is fetched again. A change of ItemCode therefore needs no explicit reset.
        If _itemInfo Is Nothing OrElse Not _itemInfo.Equals(_itemCode) Then
            ' The lookup is by the current code. Whatever IRInfoList returns for a code it does
            ' not know becomes the cached value, and later calls compare against that.
            _itemInfo = IRInfoList.GetIRinfo(_itemCode)
        End If
        Return _itemInfo

    End Function
    ''' <summary>
    ''' Transaction type cache, read through MyPDInfo by MValidator. The other members that need the
    ''' transaction type call GetTransTypeInfo directly and so do a fresh lookup each time.
    ''' </summary>
    <NonSerialized()> Private _PDInfo As PDInfo
    Public Function MyPDInfo() As PDInfo
        ' Reloaded when missing or when the cached info has no TransType. It is not serialized, so
        ' the first call after a round trip loads it again. When the line sits in a PILines that
        ' has a header, the header's transaction type info is used.
        If _PDInfo Is Nothing OrElse String.IsNullOrEmpty(_PDInfo.TransType) Then
            'What is parent?
            If Not Me.Parent Is Nothing AndAlso TypeOf Me.Parent Is PILines Then
                With CType(Me.Parent, PILines)
                    If Not ._parent Is Nothing Then
                        ' While a header is attached, the header's transaction type info is used,
                        ' and the line's own TransType field plays no part.
                        _PDInfo = ._parent.TransTypeInfo
                    Else
                        ' A PILines without a header falls back to the line's own TransType, the
                        ' same lookup GetTransTypeInfo does.
                        _PDInfo = GetTransTypeInfo()
                    End If
                End With
            Else
                ' A line with no parent, or with a parent of another type, also uses its own
                ' TransType.
                _PDInfo = GetTransTypeInfo()
            End If
        End If
        Return _PDInfo
    End Function

    ''' <summary>
    ''' Seeded from the match value in FetchObject and rounded by the setter. AddInsertParameters
    ''' sends no invoice value, so an edit here lives in memory only and is not written by Insert or
    ''' Update.
    ''' </summary>
    Private _invoiceValue As Decimal
    Public Property InvoiceValue() As Decimal
        Get
            ' Only the magnitude is reported, so a stored negative invoice value reads as
            ' positive.
            Return Math.Abs(_invoiceValue)
        End Get
        Set(ByVal value As Decimal)
            ' The check uses the unrounded input while the stored value is rounded. An input that
            ' rounds to the stored value still raises a change.
            If Not (_invoiceValue.Equals(value)) Then
                ' Uses the same RoundBV rounding as the quantity, cost and Value setters, so all
                ' amounts on the line share one precision rule.
                _invoiceValue = AmountExtension.RoundBV(value)
                ' The change handler has no case for InvoiceValue, so this event marks the line
                ' dirty and runs its rules but starts no recalculation.
                PropertyHasChanged("InvoiceValue")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Maps formula names to values. PutVariables fills it and GetVariable's fallback reads it. It
    ''' is not serialized, so a name resolves to 0 after a round trip until PutVariables runs again.
    ''' </summary>
    <NonSerialized()> Private _knownVariables As Dictionary(Of String, Object)


    ''' <summary>
    ''' Resets invoice and GRN data and puts the order status on Held. MarkNew at the end makes the
    ''' next save insert the line rather than update a row.
    ''' </summary>
    Friend Sub SetAsNew()
        ' Written to the field rather than through OrdStatus, so no change event fires and no
        ' dependant rule runs. Every field this method resets is written the same way.
        _ordStatus = POLineStatus.Held

        ' A fresh SmartPeriod replaces the invoice period, dropping whatever period the copied
        ' line carried.
        _invPrd = New SmartPeriod()
        _highRef = String.Empty
        _invStatus = InvoiceLineStatus.Awaiting
        ' Assigning Nothing to a structure field gives it its default value. InvApprDate, InvDate
        ' and GrnDate therefore read back as the default SmartDate text.
        _invApprDate = Nothing
        _invDate = Nothing
        _idInv = String.Empty

        ' The GRN date, reference, status and identifier are cleared together, so the line starts
        ' with no goods received against it.
        _grnDate = Nothing
        _grnRef = String.Empty
        ' The GRN and invoice statuses both return to Awaiting. The line then reports no receipt
        ' or invoice progress, whatever the source line had reached.
        _grnStatus = GRNLineStatus.Awaiting
        _idGrn = String.Empty


        ' In CSLA MarkNew also marks the object dirty, so the IsDirty guard in Insert lets this
        ' line through on the next save.
        MarkNew()
    End Sub

    Protected Overrides Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)
        ' The base class restores its own state here first, and only then is the handler attached
        ' to the restored object.
        MyBase.OnDeserialized(context)
        ' Event handlers are not serialized, so the PropertyChanged hook must be attached again
        ' here. Without it, item defaults, stock conversion and recalculation stop working after a
        ' serialization round trip.
        AddHandler Me.PropertyChanged, AddressOf PILine_PropertyChanged
    End Sub

    ''' <summary>
    ''' Reacts to the line's own change events. Every setter's PropertyHasChanged ends up here, so a
    ''' setter called from inside this handler re-enters it before the outer call finishes.
    ''' </summary>
    Private Sub PILine_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' An event without a property name gives nothing to dispatch on and is ignored.
        If Not String.IsNullOrEmpty(e.PropertyName) Then
            Select Case e.PropertyName
                Case "ItemCode"
                    ' SetBPC assigns BaseCost and possibly PurchUnit through their setters. Those
                    ' assignments re-enter this handler and trigger recalculation and stock
                    ' conversion.
                    SetBPC()
                    ' Runs after SetBPC has loaded item data through ItemInfo, so the account
                    ' comes from the same cached item info.
                    SetPurchaseAccount()
                ' Any change to quantity or unit recomputes the stock quantity. ReceivedQty and
                ' ReceiveUnit are matched by name, so change events raised under those names
                ' convert as well.
                Case "PurchUnit", "PurchQty", "ReceivedQty", "ReceiveUnit"
                    ConvertStockQty()
            End Select
            ' This second Select is independent of the first. A PurchQty change gets the stock
            ' conversion above and then a recalculation here, in that order, so SQTY is already
            ' current when formulas run.
            Select Case e.PropertyName
                ' The seventeen calculated values share one path: the named variables are
                ' published, then the engine recalculates from the edited index.
                Case "Value1", "Value2", "Value3", "Value4", "Value5", "Value6", "Value7", "Value8", "Value9", "Value10", _
                    "Value11", "Value12", "Value13", "Value14", "Value15", "Value16", "Value17"
                    PutVariables()
                    ' The property name carries the index, so "Value12" becomes 12 and the engine
                    ' learns which calculated value was edited. PutVariables runs first so the
                    ' engine reads current values under their configured names.
                    If Not _SuppressCalculation Then POCalEngine.Recalculate(Me, CInt(e.PropertyName.Replace("Value", String.Empty)))
                ' SetBPC reaches this case through the BaseCost setter, so picking an item
                ' recalculates the line unless _SuppressCalculation is set.
                Case "BaseCost", "PurchQty"
                    ' 0 is passed because no calculated value was edited.
                    If Not _SuppressCalculation Then POCalEngine.Recalculate(Me, 0)
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Converts the purchase quantity from the purchase unit into the item's stock unit through
    ''' UCInfo.Convert. The stored result is what formulas read as SQTY.
    ''' </summary>
    Private Sub ConvertStockQty()
        ' The field is written directly, so StockQty raises no change event and skips the RoundBV
        ' rounding its setter applies.
        _stockQty.Float = UCInfo.Convert(_purchQty.Float, _purchUnit, ItemInfo().UnitStock, False)
    End Sub


    ''' <summary>
    ''' Builds the document link reference from HIGH_REF. After SetAsNew clears that field, the
    ''' result is just "INV#".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' "INV#" plus HIGH_REF, so "A100" gives "INV#A100".
        Return "INV#" & _highRef
    End Function

    ''' <summary>
    ''' A fixed type code, whatever the line's TransType field holds.
    ''' </summary>
    Public Function IDocLink_Get_TransType() As String Implements IDocLink.Get_TransType
        Return "INV"
    End Function

    ''' <summary>
    ''' Passes the line's item code and location to IBInfo so the on-order balance for that pair is
    ''' updated.
    ''' </summary>
    Friend Sub UpdateOrderBalance()
        IBInfo.Update_On_Order_Bal(ItemCode, Location)
    End Sub

    ''' <summary>
    ''' Writes the line's base cost back to stored price records. The item's UpdPurchPrice setting
    ''' and the working mode decide which records change.
    ''' </summary>
    Friend Sub UpdatePurchasePrice()
        ' Any failure in a lookup or save is logged and swallowed, so the caller never sees it. A
        ' master price saved before the failure stays saved.
        Try
            ' The setting is upper-cased and trimmed, so " y" and "Y" select the same branch. Any
            ' other setting leaves both prices untouched.
            Select Case ItemInfo().UpdPurchPrice.ToUpper.Trim
                Case "O", "Y"
                    ' In order mode the item's default purchase price takes the line's base cost.
                    ' For supplier-controlled items with a record for this supplier, the supplier
                    ' price takes it as well.
                    If _Mode = WorkingMode.Order Then
                        ' The editable record is loaded through IR.GetIR by item code, separately
                        ' from the cached ItemInfo, and saved at once.
                        Dim myIR As IR = IR.GetIR(_itemCode)
                        myIR.DefPurchPrice = BaseCost
                        myIR.Save()
                        ' SuppCntrl must equal "Y" exactly. Unlike the UpdPurchPrice setting, it
                        ' is not upper-cased or trimmed, so "y" or "Y " skips the supplier update.
                        If ItemInfo.SuppCntrl.Equals("Y") Then
                            Dim myITSInfo As ITSInfo = Nothing
                            ' ContainsITS reports whether a record exists for this item and
                            ' supplier, and fills myITSInfo through its last argument when one
                            ' does.
                            If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, myITSInfo) Then
                                ' In this branch the editable record is fetched by the ranking of
                                ' the record found above.
                                Dim myITS As ITS = ITS.GetITS(_itemCode, myITSInfo.Ranking)
                                myITS.PurchCost = BaseCost
                                myITS.Save()
                            End If
                        End If
                    End If
                ' Select Case runs only the first matching branch, so "Y" is handled by the order
                ' branch above and this branch is reached only for "I".
                Case "I", "Y"
                    ' The item's default price changes only when the line works in invoice mode.
                    If _Mode = WorkingMode.Invoice Then
                        Dim myIR As IR = IR.GetIR(_itemCode)
                        myIR.DefPurchPrice = BaseCost
                        myIR.Save()
                    End If
                    ' This supplier price update sits outside the working-mode check, so for "I"
                    ' it runs whatever _Mode is.
                    If ItemInfo.SuppCntrl.Equals("Y") Then
                        Dim myITSInfo As ITSInfo = Nothing
                        If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, myITSInfo) Then
                            ' Here the editable record is fetched by the supplier code, not by the
                            ' ranking used in the order branch.
                            Dim myITS As ITS = ITS.GetITS(_itemCode, MySuppInfo.AdbCode)
                            myITS.PurchCost = BaseCost
                            myITS.Save()
                        End If
                    End If
                ' Any other setting, including a blank one, leaves every price record untouched.
                Case Else
            End Select
        Catch ex As Exception
            ' The exception goes to TextLogger and is not rethrown. Callers cannot tell a failed
            ' update from one that was skipped by the setting.
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The dictionary is created on demand because it is not serialized. After a round trip it is
    ''' Nothing until PutVariables runs again.
    ''' </summary>
    Private Sub UpdateKnownVariables(ByVal key As String, ByVal val As Object)
        ' Created lazily on the first write, which also covers the object after deserialization.
        If _knownVariables Is Nothing Then _knownVariables = New Dictionary(Of String, Object)
        ' An existing key is overwritten, so each name has one entry and the last published value
        ' wins.
        If _knownVariables.ContainsKey(key) Then
            _knownVariables(key) = val
        Else
            _knownVariables.Add(key, val)
        End If
    End Sub

    <NonSerialized()> _
    Private _mySuppInfo As CLInfo
    ''' <summary>
    ''' Supplier info for SetBPC, UpdatePurchasePrice and the CL_C0..CL_C9 formula variables.
    ''' </summary>
    Public Function MySuppInfo() As CLInfo
        ' Cached and not serialized; nothing in this file resets it. Without a PILines parent, the
        ' supplier comes from the header looked up by _transRef.
        If _mySuppInfo Is Nothing Then

            If Not Me.Parent Is Nothing Then
                If TypeOf Me.Parent Is PILines Then
                    ' Takes the supplier from the header of the owning PILines.
                    _mySuppInfo = CType(Me.Parent, PILines)._parent.GetSuppInfo
                Else
                    'what is parent ?
                    _mySuppInfo = POHInfo.GetPOHInfo(_transRef).GetSuppCodeInfo
                End If
            Else
                'what is parent
                _mySuppInfo = POHInfo.GetPOHInfo(_transRef).GetSuppCodeInfo
            End If
        End If
        ' The cached supplier stays in place even if the line later moves to another parent or
        ' TransRef changes.
        Return _mySuppInfo
    End Function


    ''' <summary>
    ''' Resolves a formula variable name for the calculation engine. Fixed names map to item,
    ''' supplier, line and calculated values. Other names come from _knownVariables, and unknown
    ''' names evaluate to decimal 0.
    ''' </summary>
    Private Function GetVariable(ByVal varname As String) As velvatix.Helper.iEvalValue Implements velvatix.Helper.iVariableBag.GetVariable

        ' Only the last fallback uses it, and nothing changes it before then.
        Dim rate As Decimal = 0
        With Me
            ' Names match exactly and by case, so "rate" is not RATE; it falls through to the
            ' published names or to 0.
            Select Case varname
                Case "RATE"
                    ' The conversion code is itself resolved as a variable, and that value picks
                    ' the currency converter. No code, an empty value or "0" gives a rate of 1.
                    ' The code must not be "RATE", or this lookup would call itself without end.
                    Dim cncode As String = POBDInfo.GetBDInfo(False).ConvCode
                    ' POBDInfo.GetBDInfo(False) gives the configured conversion code. A blank code
                    ' means no conversion is set up, and the rate is 1.
                    If String.IsNullOrEmpty(cncode) Then Return New EvalVariable(1, GetType(Decimal))
                    ' Example: if ConvCode is "M3", this resolves AnalM3, and the line's M3 text
                    ' then names the converter.
                    Dim s2 As String = GetVariable(cncode).Value.ToString
                    If String.IsNullOrEmpty(s2) OrElse s2 = "0" Then Return New EvalVariable(1, GetType(Decimal))
                    ' The line passes itself as ICurrencyConvertable, so the converter has the
                    ' line's account, order date and ordered period available.
                    Dim converter As ICurrencyConverter = CNInfoList.GetConverter(s2, Me)
                    ' The converter's DefaultRate becomes the RATE value, returned as a decimal.
                    Return New EvalVariable(converter.DefaultRate, GetType(Decimal))
                ' IR1..IR4 expose the item's four base prices from the cached ItemInfo.
                Case "IR1" : Return New EvalVariable(.ItemInfo.BasePrice1, GetType(Decimal))
                Case "IR2" : Return New EvalVariable(.ItemInfo.BasePrice2, GetType(Decimal))
                Case "IR3" : Return New EvalVariable(.ItemInfo.BasePrice3, GetType(Decimal))
                Case "IR4" : Return New EvalVariable(.ItemInfo.BasePrice4, GetType(Decimal))
                ' Unit weight, the standard, latest and average costs, and the default purchase
                ' price all come from ItemInfo and are typed as decimals.
                Case "WGT" : Return New EvalVariable(.ItemInfo.UnitWght, GetType(Decimal))
                Case "STD" : Return New EvalVariable(.ItemInfo.StdCost, GetType(Decimal))
                Case "LAT" : Return New EvalVariable(.ItemInfo.LatCost, GetType(Decimal))
                Case "AVE" : Return New EvalVariable(.ItemInfo.AveCost, GetType(Decimal))
                Case "DPP" : Return New EvalVariable(.ItemInfo.DefPurchPrice, GetType(Decimal))
                ' BPC, PQTY and SQTY read the raw decimal fields, not the formatted string
                ' properties, so formulas see the stored amounts rather than display text.
                Case "BPC" : Return New EvalVariable(.SBaseCost, GetType(Decimal))
                Case "PQTY" : Return New EvalVariable(.SPurchQty, GetType(Decimal))
                Case "SQTY" : Return New EvalVariable(.SStockQty, GetType(Decimal))


                ' C01..C17 read the stored Value1..Value17. These are the same fields the
                ' calculated-value ordinals in Ordinal2Number point at.
                Case "C01" : Return New EvalVariable(.SValue1, GetType(Decimal))
                Case "C02" : Return New EvalVariable(.SValue2, GetType(Decimal))
                Case "C03" : Return New EvalVariable(.SValue3, GetType(Decimal))
                Case "C04" : Return New EvalVariable(.SValue4, GetType(Decimal))
                Case "C05" : Return New EvalVariable(.SValue5, GetType(Decimal))
                Case "C06" : Return New EvalVariable(.SValue6, GetType(Decimal))
                Case "C07" : Return New EvalVariable(.SValue7, GetType(Decimal))
                Case "C08" : Return New EvalVariable(.SValue8, GetType(Decimal))
                Case "C09" : Return New EvalVariable(.SValue9, GetType(Decimal))
                Case "C10" : Return New EvalVariable(.SValue10, GetType(Decimal))
                Case "C11" : Return New EvalVariable(.SValue11, GetType(Decimal))
                Case "C12" : Return New EvalVariable(.SValue12, GetType(Decimal))
                Case "C13" : Return New EvalVariable(.SValue13, GetType(Decimal))
                Case "C14" : Return New EvalVariable(.SValue14, GetType(Decimal))
                Case "C15" : Return New EvalVariable(.SValue15, GetType(Decimal))
                Case "C16" : Return New EvalVariable(.SValue16, GetType(Decimal))
                Case "C17" : Return New EvalVariable(.SValue17, GetType(Decimal))


                ' The supplier analysis codes go through MySuppInfo, so the first such variable
                ' may resolve and cache the supplier.
                Case "CL_C0" : Return New EvalVariable(.MySuppInfo.AnalC0, GetType(String))
                Case "CL_C1" : Return New EvalVariable(.MySuppInfo.AnalC1, GetType(String))
                Case "CL_C2" : Return New EvalVariable(.MySuppInfo.AnalC2, GetType(String))
                Case "CL_C3" : Return New EvalVariable(.MySuppInfo.AnalC3, GetType(String))
                Case "CL_C4" : Return New EvalVariable(.MySuppInfo.AnalC4, GetType(String))
                Case "CL_C5" : Return New EvalVariable(.MySuppInfo.AnalC5, GetType(String))
                Case "CL_C6" : Return New EvalVariable(.MySuppInfo.AnalC6, GetType(String))
                Case "CL_C7" : Return New EvalVariable(.MySuppInfo.AnalC7, GetType(String))
                Case "CL_C8" : Return New EvalVariable(.MySuppInfo.AnalC8, GetType(String))
                Case "CL_C9" : Return New EvalVariable(.MySuppInfo.AnalC9, GetType(String))

                ' The line's own analysis texts, typed as strings for the engine.
                Case "M0" : Return New EvalVariable(.AnalM0, GetType(String))
                Case "M1" : Return New EvalVariable(.AnalM1, GetType(String))
                Case "M2" : Return New EvalVariable(.AnalM2, GetType(String))
                Case "M3" : Return New EvalVariable(.AnalM3, GetType(String))
                Case "M4" : Return New EvalVariable(.AnalM4, GetType(String))
                Case "M5" : Return New EvalVariable(.AnalM5, GetType(String))
                Case "M6" : Return New EvalVariable(.AnalM6, GetType(String))
                Case "M7" : Return New EvalVariable(.AnalM7, GetType(String))
                Case "M8" : Return New EvalVariable(.AnalM8, GetType(String))
                Case "M9" : Return New EvalVariable(.AnalM9, GetType(String))


                ' The item's analysis texts, taken from the cached ItemInfo.
                Case "I0" : Return New EvalVariable(.ItemInfo.AnalI0, GetType(String))
                Case "I1" : Return New EvalVariable(.ItemInfo.AnalI1, GetType(String))
                Case "I2" : Return New EvalVariable(.ItemInfo.AnalI2, GetType(String))
                Case "I3" : Return New EvalVariable(.ItemInfo.AnalI3, GetType(String))
                Case "I4" : Return New EvalVariable(.ItemInfo.AnalI4, GetType(String))
                Case "I5" : Return New EvalVariable(.ItemInfo.AnalI5, GetType(String))
                Case "I6" : Return New EvalVariable(.ItemInfo.AnalI6, GetType(String))
                Case "I7" : Return New EvalVariable(.ItemInfo.AnalI7, GetType(String))
                Case "I8" : Return New EvalVariable(.ItemInfo.AnalI8, GetType(String))
                Case "I9" : Return New EvalVariable(.ItemInfo.AnalI9, GetType(String))
                ' Any other name is looked up among the values PutVariables published.
                Case Else
                    If _knownVariables IsNot Nothing AndAlso _knownVariables.ContainsKey(varname) Then
                        ' The engine gets the stored value with no declared type.
                        Return New EvalVariable(_knownVariables(varname), Nothing)
                    Else
                        ' rate is still 0 here, so an unknown name evaluates to 0 instead of
                        ' failing.
                        Return New EvalVariable(rate, GetType(Decimal))
                    End If
            End Select
        End With


    End Function

    ''' <summary>
    ''' Publishes Value1..Value17 under the names the transaction type gives to Cal01..Cal17, so
    ''' formulas can refer to them by name. Blank names are skipped. Entries are only added or
    ''' overwritten, so a name dropped from the configuration keeps its last value. The transaction
    ''' type is looked up afresh here rather than taken from MyPDInfo.
    ''' </summary>
    Private Sub PutVariables()
        ' A fresh lookup from the line's own TransType. A header's transaction type, which
        ' MyPDInfo would prefer, is not consulted here.
        Dim pdInfo As PDInfo = GetTransTypeInfo()
        ' Example: with Cal03 set to "NET" and Value3 at 12.50, the entry "NET" becomes 12.50, and
        ' a formula naming NET reads it through GetVariable.
        If Not String.IsNullOrEmpty(pdInfo.Cal01) Then Me.UpdateKnownVariables(pdInfo.Cal01, SValue1)
        If Not String.IsNullOrEmpty(pdInfo.Cal02) Then Me.UpdateKnownVariables(pdInfo.Cal02, SValue2)
        If Not String.IsNullOrEmpty(pdInfo.Cal03) Then Me.UpdateKnownVariables(pdInfo.Cal03, SValue3)
        If Not String.IsNullOrEmpty(pdInfo.Cal04) Then Me.UpdateKnownVariables(pdInfo.Cal04, SValue4)
        If Not String.IsNullOrEmpty(pdInfo.Cal05) Then Me.UpdateKnownVariables(pdInfo.Cal05, SValue5)
        If Not String.IsNullOrEmpty(pdInfo.Cal06) Then Me.UpdateKnownVariables(pdInfo.Cal06, SValue6)
        If Not String.IsNullOrEmpty(pdInfo.Cal07) Then Me.UpdateKnownVariables(pdInfo.Cal07, SValue7)
        If Not String.IsNullOrEmpty(pdInfo.Cal08) Then Me.UpdateKnownVariables(pdInfo.Cal08, SValue8)
        If Not String.IsNullOrEmpty(pdInfo.Cal09) Then Me.UpdateKnownVariables(pdInfo.Cal09, SValue9)
        If Not String.IsNullOrEmpty(pdInfo.Cal10) Then Me.UpdateKnownVariables(pdInfo.Cal10, SValue10)
        If Not String.IsNullOrEmpty(pdInfo.Cal11) Then Me.UpdateKnownVariables(pdInfo.Cal11, SValue11)
        If Not String.IsNullOrEmpty(pdInfo.Cal12) Then Me.UpdateKnownVariables(pdInfo.Cal12, SValue12)
        If Not String.IsNullOrEmpty(pdInfo.Cal13) Then Me.UpdateKnownVariables(pdInfo.Cal13, SValue13)
        If Not String.IsNullOrEmpty(pdInfo.Cal14) Then Me.UpdateKnownVariables(pdInfo.Cal14, SValue14)
        If Not String.IsNullOrEmpty(pdInfo.Cal15) Then Me.UpdateKnownVariables(pdInfo.Cal15, SValue15)
        If Not String.IsNullOrEmpty(pdInfo.Cal16) Then Me.UpdateKnownVariables(pdInfo.Cal16, SValue16)
        If Not String.IsNullOrEmpty(pdInfo.Cal17) Then Me.UpdateKnownVariables(pdInfo.Cal17, SValue17)
    End Sub

    ''' <summary>
    ''' A supplier-item record for this supplier wins, and its cost, supplier item code, description
    ''' and purchase unit are copied. Without one, the item's default purchase price and description
    ''' are used, and the supplier item code and purchase unit keep their values. Every assignment
    ''' goes through a setter, so recalculation and stock conversion follow.
    ''' </summary>
    Private Sub SetBPC()
        ' Starts as an empty record, and ContainsITS replaces it when a record for this item and
        ' supplier exists.
        Dim myITSInfo As ITSInfo = ITSInfo.EmptyITSInfo("", Nothing)
        If ITSInfoList.ContainsITS(_itemCode, MySuppInfo.AdbCode, myITSInfo) Then
            ' BaseCost is set first, so its recalculation runs before the purchase unit changes.
            ' The PurchUnit assignment then triggers stock conversion, but not a further
            ' recalculation.
            BaseCost = myITSInfo.PurchCost
            SuppItemCode = myITSInfo.SuppItemCode
            SuppDescr = myITSInfo.Descriptn1
            ' Only this branch changes the purchase unit. An item with no supplier record keeps
            ' whatever unit the line had.
            PurchUnit = myITSInfo.UnitPurch
        Else
            ' Without a supplier record only the cost and the supplier description change, taken
            ' from the item's default purchase price and description.
            BaseCost = ItemInfo.DefPurchPrice
            SuppDescr = ItemInfo.Descriptn
        End If
    End Sub
    ''' <summary>
    ''' Takes the purchase account from ItemInfo, after SetBPC in the ItemCode path.
    ''' </summary>
    Private Sub SetPurchaseAccount()
        ' Written to the field, so no change event fires and the AccntCode rules do not run. Call
        ' CheckRules if the new account must be validated.
        _accntCode = ItemInfo.PurchAcc
    End Sub

    ''' <summary>
    ''' PutVariables must come first so the engine sees current named values. 0 is the same index
    ''' the BaseCost and PurchQty path passes.
    ''' </summary>
    Friend Sub Recalculate()
        PutVariables()
        POCalEngine.Recalculate(Me, 0)
    End Sub

    ''' <summary>
    ''' Maps an ordinal from 1 to 17 to the matching SValue. There is no Case Else, so any other
    ''' ordinal returns the Decimal default 0; for example 4 gives SValue4, while 0 or 18 give 0.
    ''' </summary>
    Private Function Ordinal2Number(calIndex As Integer) As Decimal
        Select Case calIndex
            Case 1 : Return SValue1
            Case 2 : Return SValue2
            Case 3 : Return SValue3
            Case 4 : Return SValue4
            Case 5 : Return SValue5
            Case 6 : Return SValue6
            Case 7 : Return SValue7
            Case 8 : Return SValue8
            Case 9 : Return SValue9
            Case 10 : Return SValue10
            Case 11 : Return SValue11
            Case 12 : Return SValue12
            Case 13 : Return SValue13
            Case 14 : Return SValue14
            Case 15 : Return SValue15
            Case 16 : Return SValue16
            Case 17 : Return SValue17
        End Select
    End Function
    ''' <summary>
    ''' The LineVal ordinal picks which calculated value is the line value; LineVal "07" returns
    ''' SValue7.
    ''' </summary>
    Public ReadOnly Property SLineVal() As Decimal
        Get
            Return Ordinal2Number(_lineVal)
        End Get
    End Property
    ''' <summary>
    ''' The same lookup driven by MatchVal. FetchObject also seeds InvoiceValue from it.
    ''' </summary>
    Public ReadOnly Property SMatchVal() As Decimal
        Get
            Return Ordinal2Number(_matchVal)
        End Get
    End Property
    ''' <summary>
    ''' Uses the ordinal stored on the line, whereas ExpValue takes its ordinal from the transaction
    ''' type configuration.
    ''' </summary>
    Public ReadOnly Property SExpCheckValue As Decimal
        Get
            Return Ordinal2Number(_expCheckValue)
        End Get
    End Property

    ''' <summary>
    ''' The transaction type names a calculation code, and CalCode2ValueOrdinal turns that code into
    ''' an ordinal. Ordinal2Number then returns 0 for anything outside 1..17.
    ''' </summary>
    Public Function MatchValue2() As Decimal
        ' Each call looks up the transaction type again, so a changed TransType takes effect on
        ' the next call.
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.MatchValue2))
        End With
    End Function
    Public Function MatchValue3() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.MatchValue3))
        End With
    End Function
    Public Function MatchValue4() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.MatchValue4))
        End With
    End Function
    ''' <summary>
    ''' Takes its ordinal from the transaction type's ExpValue code, so every line of that type
    ''' reads the same calculated slot.
    ''' </summary>
    Public Function ExpValue() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.ExpValue))
        End With
    End Function
    ''' <summary>
    ''' BudgetValue, SplitValue and C1Value to C3Value repeat the same pattern for other configured
    ''' codes; a code that maps to no ordinal from 1 to 17 yields 0.
    ''' </summary>
    Public Function BudgetValue() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.BudgetValue))
        End With
    End Function
    Public Function SplitValue() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.SplitValue))
        End With
    End Function
    Public Function C1Value() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.C1Value))
        End With
    End Function

    Public Function C2Value() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.C2Value))
        End With
    End Function

    Public Function C3Value() As Decimal
        With GetTransTypeInfo()
            Return Ordinal2Number(.CalCode2ValueOrdinal(.C3Value))
        End With
    End Function


    Private _recType As String
    Public ReadOnly Property RecType() As String
        Get
            Return _recType
        End Get
    End Property
    ''' <summary>
    ''' First part of the identity. TransRef, OrderRef, the header lookup in MySuppInfo and the
    ''' DELETE key all read it.
    ''' </summary>
    Friend _transRef As String
    Public Function TransRef() As String
        Return _transRef
    End Function


    ''' <summary>
    ''' Second part of the identity, kept trimmed by FetchObject.
    ''' </summary>
    Friend _transLine As String
    ''' <summary>
    ''' Marks TransLine as the key field for data binding. Together with TransRef it forms the
    ''' identity in GetIdValue.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property TransLine() As String
        Get
            Return _transLine
        End Get
    End Property


    ''' <summary>
    ''' Location for stock. StockWithoutLocationValidator checks it against the location list when
    ''' the line must update stock.
    ''' </summary>
    Private _location As String
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws, before anything changes, when writing is not
            ' allowed. Nothing is stored as empty so later Trim calls never meet it. The field
            ' itself must already be non-null, since Equals is called on it.
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            ' String.Equals compares ordinally, so a case-only edit such as "main" to "MAIN"
            ' counts as a change.
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A leading "-" marks a non-stock line. The validators skip it, and NonStockDescription strips
    ''' the dash when building its text.
    ''' </summary>
    Private _itemCode As String
    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                ' Through the handler, the event runs SetBPC and SetPurchaseAccount and then the
                ' ItemCode rules, so one edit can change cost, supplier fields, unit, stock
                ' quantity and account.
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Delivery date, read and written as SmartDate text and stored as an integer column.
    ''' </summary>
    Private _delDate As SmartDate
    Public Property DelDate() As String
        Get
            Return _delDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DelDate", True)
            If value Is Nothing Then value = String.Empty
            ' The SmartDate is compared with the incoming text, so re-entering the same date
            ' raises no change.
            If Not _delDate.Equals(value) Then
                _delDate.Text = value
                PropertyHasChanged("DelDate")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Loaded from ITM_TYPE and written back unchanged.
    ''' </summary>
    Private _itmType As String
    Public ReadOnly Property ItmType() As String
        Get
            Return _itmType
        End Get
    End Property


    ''' <summary>
    ''' Invoice reference. HighRef, InvRef and the document link all read it, and SetAsNew clears
    ''' it.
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
    ''' <summary>
    ''' Alias of HighRef with no setter.
    ''' </summary>
    Public ReadOnly Property InvRef As String
        Get
            Return _highRef
        End Get
    End Property


    ''' <summary>
    ''' Held as the status enum and parsed from two-digit text by FetchObject.
    ''' </summary>
    Private _ordStatus As POLineStatus
    Public Property OrdStatus() As POLineStatus
        Get
            Return _ordStatus
        End Get
        Friend Set(ByVal value As POLineStatus)
            ' The setter is Friend, so only code in this assembly can change the order status
            ' through it.
            If Not _ordStatus.Equals(value) Then
                _ordStatus = value
                PropertyHasChanged("OrdStatus")
            End If
        End Set
    End Property
    Public ReadOnly Property OrdStatus1 As Integer
        Get
            ' Status codes are two digits; this is the tens digit and OrdStatus2 the units digit,
            ' so 23 gives 2 and 3. Grn and Inv statuses split the same way.
            Return (_ordStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property OrdStatus2 As Integer
        Get
            Return (_ordStatus - (_ordStatus \ 10) * 10)
        End Get
    End Property


    ''' <summary>
    ''' GRN status. Its dependant link also re-runs the Location rules whenever its rules are
    ''' checked.
    ''' </summary>
    Private _grnStatus As GRNLineStatus
    Public Property GrnStatus() As GRNLineStatus
        Get
            Return _grnStatus
        End Get
        Friend Set(ByVal value As GRNLineStatus)
            ' A status change marks the line dirty, so the next save writes it.
            If Not _grnStatus.Equals(value) Then
                _grnStatus = value
                PropertyHasChanged("GrnStatus")
            End If
        End Set
    End Property
    Public ReadOnly Property GrnStatus1 As Integer
        Get
            Return (_grnStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property GrnStatus2 As Integer
        Get
            Return (_grnStatus - (_grnStatus \ 10) * 10)
        End Get
    End Property


    ''' <summary>
    ''' Invoice status. Its dependant links also re-run the account and asset rules.
    ''' </summary>
    Private _invStatus As InvoiceLineStatus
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
    Public ReadOnly Property InvStatus1 As Integer
        Get
            Return (_invStatus \ 10)
        End Get
    End Property
    Public ReadOnly Property InvStatus2 As Integer
        Get
            Return (_invStatus - (_invStatus \ 10) * 10)
        End Get
    End Property

    ''' <summary>
    ''' Transaction code text, trimmed on read and write.
    ''' </summary>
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


    ''' <summary>
    ''' Free link text, handled like the other plain text fields: Nothing becomes empty, and it is
    ''' trimmed when read and when written.
    ''' </summary>
    Private _linkText As String
    Public Property LinkText() As String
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


    ''' <summary>
    ''' Order identifier. SetAsNew clears the GRN and invoice identifiers but keeps this one.
    ''' </summary>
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


    ''' <summary>
    ''' Cleared by SetAsNew together with the other GRN fields.
    ''' </summary>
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


    ''' <summary>
    ''' Cleared by SetAsNew together with the other invoice fields.
    ''' </summary>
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


    ''' <summary>
    ''' SetBPC fills this from the supplier record or from the item description. NonStockDescription
    ''' keeps characters 15 to 44 here.
    ''' </summary>
    Private _suppDescr As String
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


    ''' <summary>
    ''' Filled by SetBPC only when a supplier record exists. NonStockDescription stores characters
    ''' 45 to 59 here.
    ''' </summary>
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
    ''' Presents ItemCode, SuppDescr and SuppItemCode as one text for non-stock entry.
    ''' </summary>
    Public Property NonStockDescription() As String
        Get
            ' The leading "-" is removed, so "-WIDGET" shows as "WIDGET". Nothing is padded, so
            ' writing this text back splits the same way only when the code part is 14 characters
            ' and the description 30.
            Return String.Format("{0}{1}{2}", Regex.Replace(_itemCode, "^-", String.Empty), _suppDescr, _suppItemCode)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NonStockDescription", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison is against the built text, so writing back the value just read is not
            ' treated as a change.
            If Not NonStockDescription.Equals(value) Then
                ' The value is split by fixed width. Characters 1-14 become the item code with a
                ' "-" prefix marking it non-stock, 15-44 the supplier description, and 45-59 the
                ' supplier item code. Anything past 59 is dropped, and a value of 14 characters or
                ' fewer leaves description and supplier code empty.
                _itemCode = "-" & Regex.Match(value, "^.{0,14}").Value
                ' The lookbehind anchors the match after the first 14 characters. A 20-character
                ' value gives a 6-character description.
                _suppDescr = Regex.Match(value, "(?<=^.{14}).{0,30}").Value
                ' Example: a 50-character value leaves characters 45 to 50 as the supplier item
                ' code.
                _suppItemCode = Regex.Match(value, "(?<=^.{44}).{0,15}").Value
                ' Fields are written directly, so only this one change event fires. ItemCode's
                ' handling (SetBPC, purchase account) does not run for non-stock text. The
                ' dependant-property links re-run the ItemCode and Location rules.
                PropertyHasChanged(NameOf(NonStockDescription))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Purchase quantity as a SmartFloat, read as formatted text through PurchQty and as a decimal
    ''' through SPurchQty.
    ''' </summary>
    Private _purchQty As SmartFloat
    Public Property PurchQty() As String
        Get
            Return _purchQty.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchQty", True)
            If value Is Nothing Then value = String.Empty
            ' The check compares against the incoming text. The parsed amount is then rounded with
            ' RoundBV, so the stored quantity can differ from what was typed.
            If Not _purchQty.Equals(value) Then
                ' SmartFloat parses the text. The parsed Float is then rounded and stored back,
                ' replacing the parsed value.
                _purchQty.Text = value
                _purchQty.Float = AmountExtension.RoundBV(_purchQty.Float)
                ' In the handler this runs stock conversion first and then recalculation.
                PropertyHasChanged("PurchQty")
            End If
        End Set
    End Property

    Public ReadOnly Property SPurchQty() As Decimal
        Get
            Return _purchQty.Float
        End Get
    End Property

    ''' <summary>
    ''' Purchase unit, checked by UnitValidation against the UNIT_CODE lookup.
    ''' </summary>
    Private _purchUnit As String
    Public Property PurchUnit() As String
        Get
            Return _purchUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchUnit.Equals(value) Then
                _purchUnit = value
                ' Through the handler this recomputes the stock quantity from the current purchase
                ' quantity.
                PropertyHasChanged("PurchUnit")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Normally set by ConvertStockQty rather than typed.
    ''' </summary>
    Private _stockQty As SmartFloat
    Public Property StockQty() As String
        Get
            Return _stockQty.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StockQty", True)
            If value Is Nothing Then value = String.Empty
            ' A typed stock quantity stays only until the next purchase quantity or unit change,
            ' which overwrites it through ConvertStockQty.
            If Not _stockQty.Equals(value) Then
                _stockQty.Text = value
                _stockQty.Float = AmountExtension.RoundBV(_stockQty.Float)
                PropertyHasChanged("StockQty")
            End If
        End Set
    End Property
    Public ReadOnly Property SStockQty() As Decimal
        Get
            Return _stockQty.Float
        End Get
    End Property


    ''' <summary>
    ''' Base cost, which formulas read as BPC and UpdatePurchasePrice writes back to stored prices.
    ''' </summary>
    Private _baseCost As SmartFloat
    Public Property BaseCost() As String
        Get
            Return _baseCost.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BaseCost", True)
            If value Is Nothing Then value = String.Empty
            ' A base cost change triggers a recalculation with index 0 unless _SuppressCalculation
            ' is set.
            If Not _baseCost.Equals(value) Then
                _baseCost.Text = value
                _baseCost.Float = AmountExtension.RoundBV(_baseCost.Float)
                PropertyHasChanged("BaseCost")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal view used by the BPC variable.
    ''' </summary>
    Public ReadOnly Property SBaseCost() As Decimal
        Get
            Return _baseCost.Float
        End Get
    End Property


    ''' <summary>
    ''' First of seventeen calculated values. Each has a formatted string property for binding and a
    ''' decimal SValue property for formulas and ordinals.
    ''' </summary>
    Private _value1 As SmartFloat
    Public Property Value1() As String
        Get
            Return _value1.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            ' Any Value setter change re-enters PILine_PropertyChanged, which publishes the
            ' variables and recalculates from this index.
            If Not _value1.Equals(value) Then
                _value1.Text = value
                _value1.Float = AmountExtension.RoundBV(_value1.Float)
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by the C01 variable and by ordinal 1 in Ordinal2Number.
    ''' </summary>
    Public ReadOnly Property SValue1() As Decimal
        Get
            Return _value1.Float
        End Get
    End Property


    ''' <summary>
    ''' Value2 to Value17 repeat the pattern of Value1. Only the index differs, in the variable
    ''' names, ordinals, change cases and database columns.
    ''' </summary>
    Private _value2 As SmartFloat
    Public Property Value2() As String
        Get
            Return _value2.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2.Equals(value) Then
                _value2.Text = value
                _value2.Float = AmountExtension.RoundBV(_value2.Float)
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue2() As Decimal
        Get
            Return _value2.Float
        End Get
    End Property


    Private _value3 As SmartFloat
    Public Property Value3() As String
        Get
            Return _value3.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3.Equals(value) Then
                _value3.Text = value
                _value3.Float = AmountExtension.RoundBV(_value3.Float)
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue3() As Decimal
        Get
            Return _value3.Float
        End Get
    End Property


    Private _value4 As SmartFloat
    Public Property Value4() As String
        Get
            Return _value4.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4.Equals(value) Then
                _value4.Text = value
                _value4.Float = AmountExtension.RoundBV(_value4.Float)
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue4() As Decimal
        Get
            Return _value4.Float
        End Get
    End Property


    Private _value5 As SmartFloat
    Public Property Value5() As String
        Get
            Return _value5.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5.Equals(value) Then
                _value5.Text = value
                _value5.Float = AmountExtension.RoundBV(_value5.Float)
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue5() As Decimal
        Get
            Return _value5.Float
        End Get
    End Property


    Private _value6 As SmartFloat
    Public Property Value6() As String
        Get
            Return _value6.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value6", True)
            If value Is Nothing Then value = String.Empty
            If Not _value6.Equals(value) Then
                _value6.Text = value
                _value6.Float = AmountExtension.RoundBV(_value6.Float)
                PropertyHasChanged("Value6")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue6() As Decimal
        Get
            Return _value6.Float
        End Get
    End Property


    Private _value7 As SmartFloat
    Public Property Value7() As String
        Get
            Return _value7.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value7", True)
            If value Is Nothing Then value = String.Empty
            If Not _value7.Equals(value) Then
                _value7.Text = value
                _value7.Float = AmountExtension.RoundBV(_value7.Float)
                PropertyHasChanged("Value7")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue7() As Decimal
        Get
            Return _value7.Float
        End Get
    End Property


    Private _value8 As SmartFloat
    Public Property Value8() As String
        Get
            Return _value8.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value8", True)
            If value Is Nothing Then value = String.Empty
            If Not _value8.Equals(value) Then
                _value8.Text = value
                _value8.Float = AmountExtension.RoundBV(_value8.Float)
                PropertyHasChanged("Value8")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue8() As Decimal
        Get
            Return _value8.Float
        End Get
    End Property


    Private _value9 As SmartFloat
    Public Property Value9() As String
        Get
            Return _value9.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value9", True)
            If value Is Nothing Then value = String.Empty
            If Not _value9.Equals(value) Then
                _value9.Text = value
                _value9.Float = AmountExtension.RoundBV(_value9.Float)
                PropertyHasChanged("Value9")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue9() As Decimal
        Get
            Return _value9.Float
        End Get
    End Property


    Private _value10 As SmartFloat
    Public Property Value10() As String
        Get
            Return _value10.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value10", True)
            If value Is Nothing Then value = String.Empty
            If Not _value10.Equals(value) Then
                _value10.Text = value
                _value10.Float = AmountExtension.RoundBV(_value10.Float)
                PropertyHasChanged("Value10")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue10() As Decimal
        Get
            Return _value10.Float
        End Get
    End Property


    Private _value11 As SmartFloat
    Public Property Value11() As String
        Get
            Return _value11.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value11", True)
            If value Is Nothing Then value = String.Empty
            If Not _value11.Equals(value) Then
                _value11.Text = value
                _value11.Float = AmountExtension.RoundBV(_value11.Float)
                PropertyHasChanged("Value11")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue11() As Decimal
        Get
            Return _value11.Float
        End Get
    End Property


    Private _value12 As SmartFloat
    Public Property Value12() As String
        Get
            Return _value12.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value12", True)
            If value Is Nothing Then value = String.Empty
            If Not _value12.Equals(value) Then
                _value12.Text = value
                _value12.Float = AmountExtension.RoundBV(_value12.Float)
                PropertyHasChanged("Value12")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue12() As Decimal
        Get
            Return _value12.Float
        End Get
    End Property


    Private _value13 As SmartFloat
    Public Property Value13() As String
        Get
            Return _value13.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value13", True)
            If value Is Nothing Then value = String.Empty
            If Not _value13.Equals(value) Then
                _value13.Text = value
                _value13.Float = AmountExtension.RoundBV(_value13.Float)
                PropertyHasChanged("Value13")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue13() As Decimal
        Get
            Return _value13.Float
        End Get
    End Property


    Private _value14 As SmartFloat
    Public Property Value14() As String
        Get
            Return _value14.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value14", True)
            If value Is Nothing Then value = String.Empty
            If Not _value14.Equals(value) Then
                _value14.Text = value
                _value14.Float = AmountExtension.RoundBV(_value14.Float)
                PropertyHasChanged("Value14")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue14() As Decimal
        Get
            Return _value14.Float
        End Get
    End Property


    Private _value15 As SmartFloat
    Public Property Value15() As String
        Get
            Return _value15.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value15", True)
            If value Is Nothing Then value = String.Empty
            If Not _value15.Equals(value) Then
                _value15.Text = value
                _value15.Float = AmountExtension.RoundBV(_value15.Float)
                PropertyHasChanged("Value15")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue15() As Decimal
        Get
            Return _value15.Float
        End Get
    End Property


    Private _value16 As SmartFloat
    Public Property Value16() As String
        Get
            Return _value16.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value16", True)
            If value Is Nothing Then value = String.Empty
            If Not _value16.Equals(value) Then
                _value16.Text = value
                _value16.Float = AmountExtension.RoundBV(_value16.Float)
                PropertyHasChanged("Value16")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue16() As Decimal
        Get
            Return _value16.Float
        End Get
    End Property


    ''' <summary>
    ''' Last calculated value; 17 is the highest ordinal Ordinal2Number maps.
    ''' </summary>
    Private _value17 As SmartFloat
    Public Property Value17() As String
        Get
            Return _value17.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value17", True)
            If value Is Nothing Then value = String.Empty
            If Not _value17.Equals(value) Then
                _value17.Text = value
                _value17.Float = AmountExtension.RoundBV(_value17.Float)
                PropertyHasChanged("Value17")
            End If
        End Set
    End Property
    Public ReadOnly Property SValue17() As Decimal
        Get
            Return _value17.Float
        End Get
    End Property


    ''' <summary>
    ''' GRN reference. Both read and write remove only trailing spaces, so leading spaces survive a
    ''' round trip.
    ''' </summary>
    Private _grnRef As String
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


    ''' <summary>
    ''' GRN date, reset to the default by SetAsNew.
    ''' </summary>
    Private _grnDate As SmartDate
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


    ''' <summary>
    ''' Read with Trim but written with TrimEnd.
    ''' </summary>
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


    ''' <summary>
    ''' Invoice date, reset by SetAsNew.
    ''' </summary>
    Private _invDate As SmartDate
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


    ''' <summary>
    ''' Invoice period, replaced with a fresh SmartPeriod by SetAsNew.
    ''' </summary>
    Private _invPrd As SmartPeriod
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


    ''' <summary>
    ''' Invoice approval date, reset by SetAsNew.
    ''' </summary>
    Private _invApprDate As SmartDate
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


    ''' <summary>
    ''' Transaction type code. GetTransTypeInfo, PutVariables, the value functions and
    ''' ItemCodeValidation resolve it each time they run.
    ''' </summary>
    Private _transType As String
    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransType", True)
            If value Is Nothing Then value = String.Empty
            ' A change does not clear _PDInfo, so MyPDInfo keeps the earlier type while that cache
            ' holds a TransType.
            If Not _transType.Equals(value) Then
                _transType = value
                PropertyHasChanged("TransType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks up by the line's own code on every call, with no caching here.
    ''' </summary>
    Public Function GetTransTypeInfo() As PDInfo
        Return PDInfoList.GetPDInfo(_transType)
    End Function

    ''' <summary>
    ''' Stock update flag. StockWithoutLocationValidator compares it with "Y" ignoring case.
    ''' </summary>
    Private _stockUpd As String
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


    ''' <summary>
    ''' Reason text, trimmed on read and write.
    ''' </summary>
    Private _reason As String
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
    ''' Ordinal into Value1..Value17 that selects the line value.
    ''' </summary>
    Friend _lineVal As Integer
    ''' <summary>
    ''' Unlike MatchVal and CostVal, the setter has no write-permission check.
    ''' </summary>
    Public Property LineVal() As String
        Get
            ' Two-digit text, so 5 reads as "05".
            Return String.Format("{0:00}", _lineVal)
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            ' The Integer field is compared with the String argument, so the check never finds
            ' them equal. Every assignment, including those made during FetchObject, raises
            ' PropertyHasChanged.
            If Not _lineVal.Equals(value) Then
                ' CInt accepts "07" as 7 and throws on non-numeric text.
                _lineVal = CInt(value)
                PropertyHasChanged("LineVal")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Ordinal behind SMatchVal.
    ''' </summary>
    Private _matchVal As Integer
    Public Property MatchVal() As String
        Get
            Return String.Format("{0:00}", _matchVal)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MatchVal", True)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _matchVal.Equals(value) Then
                ' A later change does not update InvoiceValue; only FetchObject seeds that from
                ' the match value.
                _matchVal = CInt(value)
                PropertyHasChanged("MatchVal")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Cost ordinal, held as an integer and written as two-digit text; nothing here maps it to a
    ''' value.
    ''' </summary>
    Private _costVal As Integer
    Public Property CostVal() As String
        Get
            Return String.Format("{0:00}", _costVal)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CostVal", True)
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _costVal.Equals(value) Then
                _costVal = CInt(value)
                PropertyHasChanged("CostVal")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Also serves ICurrencyConvertable.AccntCode, so the currency converter sees the same account.
    ''' </summary>
    Private _accntCode As String
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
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


    ''' <summary>
    ''' Asset code, required or looked up by the priority-ordered asset rules.
    ''' </summary>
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


    ''' <summary>
    ''' Receipt reference, written with TrimEnd.
    ''' </summary>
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

    ''' <summary>
    ''' Friend field, so other code in the assembly can set the audit date without a change event.
    ''' </summary>
    Friend _auditDate As SmartDate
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


    ''' <summary>
    ''' First of ten line analysis texts. M0..M9 expose them to formulas, and MValidator checks each
    ''' against its category.
    ''' </summary>
    Private _analM0 As String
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


    ''' <summary>
    ''' Unapproved posting period, stored as an integer column.
    ''' </summary>
    Private _unappPrdPosted As SmartPeriod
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


    ''' <summary>
    ''' Order date, also handed to the currency converter through SDate.
    ''' </summary>
    Private _orderDate As SmartDate
    Public Property OrderDate() As String
        Get
            ' Unlike the other dates, this one reads back in yyyy-MM-dd form.
            Return _orderDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderDate.Equals(value) Then
                _orderDate.Text = value
                PropertyHasChanged("OrderDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gives the order date to ICurrencyConvertable callers as a SmartDate rather than formatted
    ''' text.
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


    ''' <summary>
    ''' Ordered period, handed to the currency converter through SPeriod.
    ''' </summary>
    Private _periodOrdered As SmartPeriod
    Public Property PeriodOrdered() As String
        Get
            Return _periodOrdered.Text
        End Get
        Set(ByVal value As String)
            ' NameOf yields the same "PeriodOrdered" string the change call below writes
            ' literally.
            CanWriteProperty(NameOf(PeriodOrdered), True)
            If value Is Nothing Then value = String.Empty
            If Not _periodOrdered.Equals(value) Then
                _periodOrdered.Text = value
                PropertyHasChanged("PeriodOrdered")
            End If
        End Set
    End Property
    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _periodOrdered
    End Function

    ''' <summary>
    ''' Every insert or update sends today's date instead of this field, so edits here do not reach
    ''' the stored row.
    ''' </summary>
    Private _amendDate As SmartDate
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


    ''' <summary>
    ''' Original line number, trimmed on read and write.
    ''' </summary>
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


    ''' <summary>
    ''' Movement value. Its setter stores the text with no RoundBV.
    ''' </summary>
    Private _movementValue As SmartFloat
    Public Property MovementValue() As String
        Get
            ' Returns the raw text with no business formatting or rounding, unlike the other
            ' amounts.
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


    ''' <summary>
    ''' An integer property, so it needs no Nothing handling.
    ''' </summary>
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


    ''' <summary>
    ''' Ordinal that SExpCheckValue maps to a calculated value.
    ''' </summary>
    Private _expCheckValue As Integer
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

    ''' <summary>
    ''' Five print texts, each trimmed on read and write.
    ''' </summary>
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

    ''' <summary>
    ''' Four voucher texts, each trimmed on read and write.
    ''' </summary>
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
    ''' The identity is "TRANS_REF:TRANS_LINE" with both parts trimmed: "A1 " and " 002" give
    ''' "A1:002". CompareTo parses this same shape.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' Both parts are trimmed here, although TRANS_REF is stored with only trailing spaces
        ' removed.
        Return String.Format("{0}:{1}", _transRef.Trim, _transLine.Trim)
    End Function
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        ' The argument's text must contain a colon. The first match is the part before it and the
        ' second the part after it, so without a colon m(1) throws, and a Nothing argument throws
        ' as well. Ordering is by reference and then by line, both as strings, so line "10" sorts
        ' before "9".
        Dim sKey As String = IDObject.ToString()
        ' The alternation matches the text after each colon, or the text from the start up to the
        ' first colon. "A1:002" gives "A1" then "002", and in "A:B:C" the third part is ignored.
        Dim m As MatchCollection = Regex.Matches(sKey, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim iTransRef As String = m(0).Value.Trim
        Dim iTransLine As String = m(1).Value.Trim
        ' Example: "A1:002" against "A1:010" ties on reference, then "002" sorts before "010" and
        ' the result is -1.
        If _transRef.Trim < iTransRef Then Return -1
        If _transRef.Trim > iTransRef Then Return 1
        If _transLine.Trim < iTransLine Then Return -1
        If _transLine.Trim > iTransLine Then Return 1
        Return 0
    End Function

#Region "Factory Methods"

    ''' <summary>
    ''' Factory for a new line with its reference and line number.
    ''' </summary>
    Friend Shared Function NewPILine(ByVal transRef As String, ByVal transLine As String) As PILine
        Return New PILine(transRef, transLine)
    End Function

    ''' <summary>
    ''' Factory for a line read from the current reader row. SuppressValidation is passed through to
    ''' the constructor.
    ''' </summary>
    Friend Shared Function GetPILine(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As PILine
        Return New PILine(dr, SuppressValidation)
    End Function

    ''' <summary>
    ''' Loads the row, then marks the line as stored and unchanged.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        ' Value properties
        FetchObject(dr)
        ' MarkOld marks the line as existing and clean, so the next save goes to Update rather
        ' than Insert.
        MarkOld()
    End Sub

    ''' <summary>
    ''' Fields are assigned directly, so these reads raise no change events and run no rules, apart
    ''' from the three ordinal setters below.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Only trailing spaces are removed, so leading spaces in TRANS_REF survive. This matches
        ' the TrimEnd used when writing; HIGH_REF and GRN_REF are handled the same way.
        _transRef = dr.GetString("TRANS_REF").TrimEnd
        ' TRANS_LINE is trimmed on both sides, unlike TRANS_REF.
        _transLine = dr.GetString("TRANS_LINE").Trim
        _location = dr.GetString("LOCATION").Trim
        _itemCode = dr.GetString("ITEM_CODE").Trim
        ' Dates and periods are stored as integers and handed to the SmartDate or SmartPeriod
        ' text.
        _delDate.Text = dr.GetInt32("DEL_DATE")
        _itmType = dr.GetString("ITM_TYPE").Trim
        _highRef = dr.GetString("HIGH_REF").TrimEnd
        ' Blank status text becomes 0 before the cast to the status enum.
        _ordStatus = CType(StrUtilities.Nz(dr.GetString("ORD_STATUS").Trim, 0), Integer)
        _grnStatus = CType(StrUtilities.Nz(dr.GetString("GRN_STATUS").Trim, 0), Integer)
        _invStatus = CType(StrUtilities.Nz(dr.GetString("INV_STATUS").Trim, 0), Integer)

        _transCd = dr.GetString("TRANS_CD").Trim
        _linkText = dr.GetString("LINK_TEXT").Trim
        _idOrder = dr.GetString("ID_ORDER").Trim
        _idGrn = dr.GetString("ID_GRN").Trim
        _idInv = dr.GetString("ID_INV").Trim
        _suppDescr = dr.GetString("SUPP_DESCR").Trim
        _suppItemCode = dr.GetString("SUPP_ITEM_CODE").Trim
        ' Amounts are stored as read, without RoundBV.
        _purchQty.Float = dr.GetDecimal("PURCH_QTY")
        _purchUnit = dr.GetString("PURCH_UNIT").Trim
        _stockQty.Float = dr.GetDecimal("STOCK_QTY")
        _baseCost.Float = dr.GetDecimal("BASE_COST")
        _value1.Float = dr.GetDecimal("VALUE_1")
        _value2.Float = dr.GetDecimal("VALUE_2")
        _value3.Float = dr.GetDecimal("VALUE_3")
        _value4.Float = dr.GetDecimal("VALUE_4")
        _value5.Float = dr.GetDecimal("VALUE_5")
        _value6.Float = dr.GetDecimal("VALUE_6")
        _value7.Float = dr.GetDecimal("VALUE_7")
        _value8.Float = dr.GetDecimal("VALUE_8")
        _value9.Float = dr.GetDecimal("VALUE_9")
        _value10.Float = dr.GetDecimal("VALUE_10")
        _value11.Float = dr.GetDecimal("VALUE_11")
        _value12.Float = dr.GetDecimal("VALUE_12")
        _value13.Float = dr.GetDecimal("VALUE_13")
        _value14.Float = dr.GetDecimal("VALUE_14")
        _value15.Float = dr.GetDecimal("VALUE_15")
        _value16.Float = dr.GetDecimal("VALUE_16")
        _value17.Float = dr.GetDecimal("VALUE_17")
        _grnRef = dr.GetString("GRN_REF").TrimEnd
        _grnDate.Text = dr.GetInt32("GRN_DATE")
        _delAdvisd = dr.GetString("DEL_ADVISD").Trim
        _invDate.Text = dr.GetInt32("INV_DATE")
        _invPrd.Text = dr.GetInt32("INV_PRD")
        _invApprDate.Text = dr.GetInt32("INV_APPR_DATE")
        _transType = dr.GetString("TRANS_TYPE").Trim
        _stockUpd = dr.GetString("STOCK_UPD").Trim
        _reason = dr.GetString("REASON").Trim
        ' These three go through their property setters, so they also run rules and raise change
        ' events. Fetch calls MarkOld afterwards, which clears the dirty state this leaves. CInt
        ' throws if the column holds non-numeric text.
        LineVal = dr.GetString("LINE_VAL").Trim
        MatchVal = dr.GetString("MATCH_VAL").Trim
        ' This must follow the VALUE_n reads and MatchVal, because SMatchVal picks one of
        ' Value1..Value17 by the match ordinal. With MATCH_VAL "04", the invoice value starts as
        ' Value4.
        _invoiceValue = SMatchVal
        CostVal = dr.GetString("COST_VAL").Trim
        _accntCode = dr.GetString("ACCNT_CODE").Trim
        _assetCode = dr.GetString("ASSET_CODE").Trim
        _assetSub = dr.GetString("ASSET_SUB").Trim
        _assetInd = dr.GetString("ASSET_IND").Trim
        _receiptRef = dr.GetString("RECEIPT_REF").Trim
        _auditDate.Text = dr.GetInt32("AUDIT_DATE")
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
        _unappPrdPosted.Text = dr.GetInt32("UNAPP_PRD_POSTED")
        _orderDate.Text = dr.GetInt32("ORDER_DATE")
        _stockPrdPosted.Text = dr.GetInt32("STOCK_PRD_POSTED")
        _periodOrdered.Text = dr.GetInt32("PERIOD_ORDERED")
        _amendDate.Text = dr.GetInt32("AMEND_DATE")
        _origLineNo = dr.GetString("ORIG_LINE_NO").Trim
        ' The decimal goes into Text, so MovementValue later returns that text form.
        _movementValue.Text = dr.GetDecimal("MOVEMENT_VALUE")
        ' Both check ordinals are read as integers, with no two-digit text involved.
        _bcheckValue = dr.GetInt32("BCHECK_VALUE")
        _expCheckValue = dr.GetInt32("EXP_CHECK_VALUE")

        _miscDocPrint1 = dr.GetString("MISC_DOC_PRINT1").Trim
        _miscDocPrint2 = dr.GetString("MISC_DOC_PRINT2").Trim
        _miscDocPrint3 = dr.GetString("MISC_DOC_PRINT3").Trim
        _miscDocPrint4 = dr.GetString("MISC_DOC_PRINT4").Trim
        _miscDocPrint5 = dr.GetString("MISC_DOC_PRINT5").Trim

        _addCostVoucher1 = dr.GetString("ADD_COST_VOUCHER1").Trim
        _addCostVoucher2 = dr.GetString("ADD_COST_VOUCHER2").Trim
        _addCostVoucher3 = dr.GetString("ADD_COST_VOUCHER3").Trim
        _addCostVoucher4 = dr.GetString("ADD_COST_VOUCHER4").Trim
    End Sub

    Friend Sub Insert(ByVal cn As SqlClient.SqlConnection)
        ' Clean lines are skipped, including new lines that were never edited.
        If Not IsDirty Then Exit Sub
        ' Sends the full field set to the entity's insert procedure.
        ExecuteInsert(cn)
        ' MarkOld leaves the line clean, so a repeat call exits at the guard.
        MarkOld()
    End Sub

    ''' <summary>
    ''' The command comes from CreateSQLCommand on the given connection, and the Using block
    ''' disposes it.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            ' Procedures are per business entity. With entity code "X", this calls
            ' velvatix_SPMFDETX_Insert.
            cm.CommandText = String.Format("velvatix_SPMFDET{0}_Insert", Context.CurrentBECode())
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update, so both procedures must accept exactly this parameter set.
    ''' _recType and every string field must be non-null, since each is trimmed.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' Parameter names must match the procedures; each trims its field, so a Nothing field
        ' throws here.
        cm.Parameters.AddWithValue("@REC_TYPE", _recType.Trim)
        cm.Parameters.AddWithValue("@TRANS_REF", _transRef.TrimEnd)
        cm.Parameters.AddWithValue("@TRANS_LINE", _transLine.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        ' Dates and periods are sent through DBValue.
        cm.Parameters.AddWithValue("@DEL_DATE", _delDate.DBValue)
        cm.Parameters.AddWithValue("@ITM_TYPE", _itmType.Trim)
        cm.Parameters.AddWithValue("@HIGH_REF", _highRef.TrimEnd)
        ' Statuses go out as two-digit text, so 5 becomes "05", the form FetchObject parses back.
        cm.Parameters.AddWithValue("@ORD_STATUS", String.Format("{0:00}", CInt(_ordStatus)))
        cm.Parameters.AddWithValue("@GRN_STATUS", String.Format("{0:00}", CInt(_grnStatus)))
        cm.Parameters.AddWithValue("@INV_STATUS", String.Format("{0:00}", CInt(_invStatus)))
        cm.Parameters.AddWithValue("@TRANS_CD", _transCd.Trim)
        cm.Parameters.AddWithValue("@LINK_TEXT", _linkText.Trim)
        cm.Parameters.AddWithValue("@ID_ORDER", _idOrder.Trim)
        cm.Parameters.AddWithValue("@ID_GRN", _idGrn.Trim)
        cm.Parameters.AddWithValue("@ID_INV", _idInv.Trim)
        cm.Parameters.AddWithValue("@SUPP_DESCR", _suppDescr.Trim)
        cm.Parameters.AddWithValue("@SUPP_ITEM_CODE", _suppItemCode.Trim)
        ' Quantities, cost and values are sent through their SmartFloat DBValue.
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
        ' Written with TrimEnd, while FetchObject trims both sides on read.
        cm.Parameters.AddWithValue("@DEL_ADVISD", _delAdvisd.TrimEnd)
        cm.Parameters.AddWithValue("@INV_DATE", _invDate.DBValue)
        cm.Parameters.AddWithValue("@INV_PRD", _invPrd.DBValue)
        cm.Parameters.AddWithValue("@INV_APPR_DATE", _invApprDate.DBValue)
        cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
        cm.Parameters.AddWithValue("@STOCK_UPD", _stockUpd.Trim)
        cm.Parameters.AddWithValue("@REASON", _reason.Trim)
        ' These go out through their getters as two-digit text.
        cm.Parameters.AddWithValue("@LINE_VAL", LineVal)
        cm.Parameters.AddWithValue("@MATCH_VAL", MatchVal)
        cm.Parameters.AddWithValue("@COST_VAL", CostVal)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub.Trim)
        cm.Parameters.AddWithValue("@ASSET_IND", _assetInd.Trim)
        ' Written with TrimEnd, keeping any leading spaces.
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
        ' Always today's date, whatever AmendDate holds, so the stored amend date moves on every
        ' insert and update.
        cm.Parameters.AddWithValue("@AMEND_DATE", Today.ToSunDate)
        cm.Parameters.AddWithValue("@ORIG_LINE_NO", _origLineNo.Trim)
        cm.Parameters.AddWithValue("@MOVEMENT_VALUE", _movementValue.DBValue)
        ' The check ordinals are sent as plain integers.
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

    Friend Sub Update(ByVal cn As SqlClient.SqlConnection)
        ' Clean lines are skipped, as in Insert.
        If Not IsDirty Then Exit Sub
        ' Uses the same parameter set as the insert.
        ExecuteUpdate(cn)
        MarkOld()
    End Sub

    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            ' Same per-entity procedure naming as the insert, with the update suffix.
            cm.CommandText = String.Format("velvatix_SPMFDET{0}_Update", Context.CurrentBECode)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the stored row for this key, then treats the line as new.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection)
        If Not IsDirty Then Exit Sub
        ' A line that was never stored has no row to remove.
        If IsNew Then Exit Sub
        ' The entity code selects the per-entity table.
        Dim cs As String = Context.CurrentBECode
        ' Only the entity code goes into the table name. The key values are sent as parameters.
        Dim x = <Script>
                              DELETE FROM SPMFDET<%= cs %> WHERE [TRANS_REF] = @TRANS_REF AND [TRANS_LINE] = @TRANS_LINE
                          </Script>
        ' The XML literal's Value gives the statement with the code embedded, surrounded by
        ' whitespace.
        Dim sSQL As String = x.Value

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            ' Trim removes the newlines and indentation the literal carries.
            cm.CommandText = sSQL.Trim
            ' The keys are sent as held, untrimmed. FetchObject stored them with the same trimming
            ' the insert writes.
            cm.Parameters.AddWithValue("@TRANS_REF", _transRef)
            cm.Parameters.AddWithValue("@TRANS_LINE", _transLine)
            cm.ExecuteNonQuery()
        End Using
        ' After deletion the line counts as new, so saving it again inserts it.
        MarkNew()
    End Sub


    ''' <summary>
    ''' When True, every validator in this file passes at once, except MValidator, which does not
    ''' read it.
    ''' </summary>
    Dim _suppressValidation As Boolean
    Friend Sub CheckRules()
        ' Runs all rules. This is needed after fields are set directly (FetchObject, the purchase
        ' account, NonStockDescription), since those paths skip the per-property rule runs.
        Me.ValidationRules.CheckRules()
    End Sub
#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Rule on Location, also re-run by the GrnStatus and NonStockDescription dependant links.
    ''' </summary>
    Private Shared Function StockWithoutLocationValidator(ByVal target As Object, _
        ByVal e As RuleArgs) As Boolean
        Dim pol As PILine = CType(target, PILine)
        If pol._suppressValidation Then Return True
        ' Applies only where the state machine requires a location and StockUpd is "Y" in any
        ' case. The location must then be entered and known to the location list.
        If POStateMachine.Is_PILine_Require_Location(pol) Then
            ' Example: with StockUpd "y", an empty location fails, and so does one the location
            ' list does not contain.
            If pol.StockUpd.Equals("Y", StringComparison.OrdinalIgnoreCase) AndAlso (String.IsNullOrEmpty(pol._location) OrElse Not LOInfoList.ContainsCode(pol._location, Nothing)) Then
                e.Description = ResStr("This line must update stock, but location is not entered or not valid")
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Rule on PurchQty.
    ''' </summary>
    Private Shared Function WholeUnitValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        ' Lines without an item code, and non-stock codes, pass before any item lookup.
        If String.IsNullOrEmpty(pol.ItemCode) OrElse pol.ItemCode.StartsWith("-") Then Return True
        If Not pol.ItemInfo().WholeUnit Then Return True
        ' Whole-unit items reject fractional quantities, so 3.00 passes and 2.5 fails. Lines with
        ' no item code or a "-" non-stock code are not checked.
        If pol.SPurchQty <> Math.Round(pol.SPurchQty, 0) Then
            e.Description = String.Format(ResStr("Item {0} requires purchase QTY is whole unit"), pol.ItemCode)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rule on AccntCode at priority 0. A non-empty code passes here and the live-code rule at
    ''' priority 1 judges it.
    ''' </summary>
    Private Shared Function AccountValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        If Not String.IsNullOrEmpty(pol.AccntCode) Then Return True
        If POStateMachine.Is_PILine_Require_AccountCode(pol) Then
            e.Description = String.Format(ResStr("Please enter Account Code"))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The same required check for AssetCode at priority 0.
    ''' </summary>
    Private Shared Function AssetValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        If Not String.IsNullOrEmpty(pol.AssetCode) Then Return True
        If POStateMachine.Is_PILine_Require_AssetCode(pol) Then
            e.Description = String.Format(ResStr("Please enter Asset Code"))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Required check for ReceiptRef when the state machine asks for it.
    ''' </summary>
    Private Shared Function ReceiptRefValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        If Not String.IsNullOrEmpty(pol.ReceiptRef) Then Return True
        If POStateMachine.Is_PILine_Require_ReceiptRef(pol) Then
            e.Description = String.Format(ResStr("Please enter Receipt Reference"))
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Required check for DelDate when the state machine asks for it.
    ''' </summary>
    Private Shared Function DeliveryDateValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        If Not String.IsNullOrEmpty(pol.DelDate) Then Return True
        If POStateMachine.Is_PILine_Require_DeliveryDate(pol) Then
            e.Description = String.Format("Please enter Delivery Due date")
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Required check for AuditDate when the state machine asks for it.
    ''' </summary>
    Private Shared Function AuditDateValidation(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        If Not String.IsNullOrEmpty(pol.AuditDate) Then Return True
        If POStateMachine.Is_PILine_Require_AuditDate(pol) Then
            e.Description = String.Format(ResStr("Please enter Audit Date"))
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Shared by PurchUnit and ReceiveUnit.
    ''' </summary>
    Private Shared Function UnitValidation(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        ' The property named by the rule is read through late binding, so one validator serves
        ' both PurchUnit and ReceiveUnit. That property must return a String, and blank units
        ' pass.
        Dim value As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)

        If String.IsNullOrEmpty(value) OrElse value.Trim = String.Empty Then Return True

        ' The unit must exist in the UNIT_CODE lookup list.
        If Not LOOKUPInfoList.ContainsCode("UNIT_CODE", value) Then
            e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("UNIT_CODE"), value)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rule on ItemCode, also re-run through the NonStockDescription dependant link.
    ''' </summary>
    Private Shared Function ItemCodeValidation(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim pol As PILine = CType(Target, PILine)
        If pol._suppressValidation Then Return True
        ' Non-stock lines, marked by a "-" code or a non-stock transaction type, are not checked
        ' against the item list.
        If pol._itemCode.StartsWith("-") Then Return True
        ' A non-stock transaction type accepts any item code.
        If pol.GetTransTypeInfo.NonStock Then Return True
        If Not IRInfoList.ContainsCode(pol._itemCode, Nothing) Then
            e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("IR"), pol._itemCode)
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' Generic rule for the ten analysis fields. AnalRuleArg pairs the property name with its
    ''' category.
    ''' </summary>
    Private Shared Function MValidator(Of T As PILine, R As AnalRuleArg)(target As T, e As R) As Boolean
        Dim pol As PILine = CType(CObj(target), PILine)
        Dim sType As String = e.AnalysisCategory
        ' Only analysis categories the transaction type requires on lines are checked. The cached
        ' MyPDInfo is used here, not a fresh lookup.
        If Not pol.MyPDInfo.NeedMInLine(sType) Then Return True
        ' For required categories, CATMInfoList.ContainsLiveCode decides whether the value passes.
        Return CATMInfoList.ContainsLiveCode(target, e)
    End Function

#End Region

#Region "Business Rules"
    ''' <summary>
    ''' Registers the hand-written rules and dependant links.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf StockWithoutLocationValidator, "Location")
        ValidationRules.AddRule(AddressOf ItemCodeValidation, "ItemCode")
        ' One validator is registered twice, once for each unit property.
        ValidationRules.AddRule(AddressOf UnitValidation, "PurchUnit")
        ValidationRules.AddRule(AddressOf UnitValidation, "ReceiveUnit")
        ValidationRules.AddRule(AddressOf WholeUnitValidation, "PurchQty")

        ValidationRules.AddRule(AddressOf ReceiptRefValidation, "ReceiptRef")

        ' The required check runs at priority 0 and the live-code check at 1. Under CSLA's default
        ' processing a broken priority-0 rule stops the higher priorities, so a missing required
        ' account is not also reported as unknown. AssetCode below follows the same pattern.
        ValidationRules.AddRule(AddressOf AccountValidation, "AccntCode", 0)
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "AccntCode", 1)
        ValidationRules.AddRule(AddressOf AssetValidation, "AssetCode", 0)
        ValidationRules.AddRule(AddressOf FA.ARInfoList.ContainsLiveCode, "AssetCode", 1)

        ValidationRules.AddRule(AddressOf DeliveryDateValidation, "DelDate")
        ValidationRules.AddRule(AddressOf AuditDateValidation, "AuditDate")

        ' Re-runs the Location rules whenever GrnStatus is checked.
        ValidationRules.AddDependantProperty("GrnStatus", "Location")

        ' Re-runs the account and asset rules whenever InvStatus is checked.
        ValidationRules.AddDependantProperty("InvStatus", "AccntCode")
        ValidationRules.AddDependantProperty("InvStatus", "AssetCode")

        ValidationRules.AddDependantProperty("NonStockDescription", "ItemCode")
        ValidationRules.AddDependantProperty("NonStockDescription", "Location")


        ' Each registration pairs one AnalM property with its category code.
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM0", "M0"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM1", "M1"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM2", "M2"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM3", "M3"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM4", "M4"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM5", "M5"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM6", "M6"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM7", "M7"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM8", "M8"))
        ValidationRules.AddRule(Of PILine, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM9", "M9"))
    End Sub


    ''' <summary>
    ''' Adds the shared rules first, then the schema rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Schema-driven rules per field: required at priority 0, pattern at 1, and live lookup at
        ' 2 for fields with a category mapping. Each later check therefore runs only while the
        ' earlier ones pass.
        For Each c As ClassField In ClassSchema(Of PILine)._fieldList
            If c.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, c.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(c.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(c.FieldName, c.RegexPattern), 1)
            End If
            ' Only fields with a category mapping get the live lookup.
            If CATMAPInfoList.ContainsCode(c.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, c.FieldName, 2)
            End If
        Next
        ' The base rules are added after this class's own rules.
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region "Data Update"

    ''' <summary>
    ''' An empty criteria class marked serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class
#End Region

End Class

End Namespace
