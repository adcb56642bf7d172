Imports velvatix.Helper
Imports System.Text
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA
Imports velvatix.BO.PB
Imports velvatix.BO.DM
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Namespace PI
Partial Public Class IA
    Inherits BusinessBase(Of IA)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Lot number, loaded from LOT_NO with trailing spaces removed and sent back with both ends
    ''' trimmed. No validation rule is registered for it.
    ''' </summary>
    Private _lotNo As String
    ''' <summary>
    ''' Production date, kept as a SmartDate. It is filled from the integer column PROD_DATE and
    ''' written back through DBValue.
    ''' </summary>
    Private _prodDate As SmartDate
    Private _expiryDate As SmartDate
    ''' <summary>
    ''' This is kept apart from SerialIdx in the main row. It is saved only to SERIAL_NO in the
    ''' extension row.
    ''' </summary>
    Private _serialNo As String
    Private _barCode As String
    ''' <summary>
    ''' Transaction amount in the currency _convCode. Step5 derives _amount, the base amount, from
    ''' it and _convRate. With an empty code both amounts are equal and the rate is 1.
    ''' </summary>
    Private _txnAmount As SmartFloat
    ''' <summary>
    ''' Currency code for the transaction amount. myConverter looks up its converter from this code.
    ''' Split and SplitIA also use it to round the transaction amount with RoundOA.
    ''' </summary>
    Private _convCode As String
    ''' <summary>
    ''' The rate is a plain Decimal, not a SmartFloat, so it is read and saved as a number with no
    ''' text parsing. Step4 overwrites it with the converter's default, and Step6 can derive it
    ''' through SpotRate.
    ''' </summary>
    Private _convRate As Decimal
    ''' <summary>
    ''' Base amount. The MvmntValue setter copies the movement value into it, and Step5 copies it
    ''' back into _latValue rounded with RoundBV. SetTotalValue assigns it directly.
    ''' </summary>
    Private _amount As SmartFloat
    ''' <summary>
    ''' _val01 to _val03 cache the unit standard, latest and average costs. StdCost, Cost and
    ''' AveCost derive them from the matching values.
    ''' </summary>
    Private _val01 As SmartFloat
    ''' <summary>
    ''' Cached unit cost behind Cost and Val02. Step1 and Step2 multiply it by SQuantity, and Step3
    ''' derives it from the transaction amount. Match copies the receipt's value onto issues that
    ''' are not interfaced.
    ''' </summary>
    Private _val02 As SmartFloat
    Private _val03 As SmartFloat
    ''' <summary>
    ''' SetTotalValue writes _val04 and _val05 straight to the fields, so the RiInd sign rule of
    ''' their setters is not applied there.
    ''' </summary>
    Private _val04 As SmartFloat
    Private _val05 As SmartFloat
    Private _val06 As SmartFloat
    Private _val07 As SmartFloat
    Private _val08 As SmartFloat
    Private _val09 As SmartFloat
    Private _val10 As SmartFloat
    Private _val11 As SmartFloat
    Private _val12 As SmartFloat
    Private _val13 As SmartFloat
    Private _val14 As SmartFloat
    Private _val15 As SmartFloat
    ''' <summary>
    ''' Sales, purchase and invoice references are stored as text. They are trimmed on save and
    ''' never validated here.
    ''' </summary>
    Private _salesOrd As String
    Private _salesOrdLine As String
    Private _purchOrd As String
    Private _purchOrdLine As String
    Private _workOrd As String
    Private _workOrdTask As String
    Private _invoiceNo As String
    Private _invoiceLine As String
    Private _docPref1 As String
    Private _docPref2 As String
    Private _docPref3 As String
    Private _docPref4 As String
    ''' <summary>
    ''' Document numbers are held as SmartInt32. They are loaded from integer columns and saved
    ''' through DBValue.
    ''' </summary>
    Private _docNo1 As SmartInt32
    Private _docNo2 As SmartInt32
    Private _docNo3 As SmartInt32
    Private _docNo4 As SmartInt32
    Private _movDesc1 As String
    Private _movDesc2 As String
    Private _movDesc3 As String
    Private _movDesc4 As String
    Private _movDesc5 As String
    Private _movDate1 As SmartDate
    Private _movDate2 As SmartDate
    Private _movDate3 As SmartDate
    Private _movDate4 As SmartDate
    Private _movDate5 As SmartDate
    ''' <summary>
    ''' Filled from the LOCATION column, the same column FetchObject reads into _location. It is
    ''' never written back; the extension parameters send _location instead.
    ''' </summary>
    Private _toLocation As String


    ''' <summary>
    ''' Lot, production and expiry dates, and the order, work order and invoice references, are
    ''' guarded only by CanWriteProperty, not CheckValueIsAmendable. They stay editable on lines
    ''' interfaced to the ledger.
    ''' </summary>
    Public Property LotNo() As String
        Get
            ' Returned as held. After a fetch that is the column value with trailing spaces
            ' removed.
            Return _lotNo
        End Get
        Set(ByVal value As String)
            ' Because throwOnFalse is True, CSLA raises a security exception, rather than
            ' returning False, when the user may not write this property.
            CanWriteProperty("LotNo", True)
            ' Nothing is normalised to an empty string, so clearing the value with Nothing and
            ' with "" count as the same edit.
            If value Is Nothing Then value = String.Empty
            ' An unchanged value exits early, so PropertyHasChanged is not raised and the line
            ' does not become dirty.
            If _lotNo.Equals(value) Then Exit Property
            _lotNo = value
            ' PropertyHasChanged marks the line dirty and raises PropertyChanged.
            ' IA_PropertyChanged has no case for LotNo, so no amounts are recalculated.
            PropertyHasChanged("LotNo")
        End Set
    End Property

    ''' <summary>
    ''' Dates are taken as text and parsed by SmartDate; a Nothing value is treated as empty.
    ''' </summary>
    Public Property ProdDate() As String
        Get
            ' Returns the SmartDate's own Text. MvmntDate instead formats its date as yyyy-MM-dd.
            Return _prodDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProdDate", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison is done by SmartDate against the incoming text, so the new value is
            ' compared before any parsing by this code.
            If _prodDate.Equals(value) Then Exit Property
            ' Assigning Text makes SmartDate parse the string into its date value.
            _prodDate.Text = value
            PropertyHasChanged("ProdDate")
        End Set
    End Property

    Public Property ExpiryDate() As String
        Get
            ' Same pattern as ProdDate: the text comes from SmartDate, not a fixed format.
            Return _expiryDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExpiryDate", True)
            If value Is Nothing Then value = String.Empty
            If _expiryDate.Equals(value) Then Exit Property
            ' Parsed by SmartDate in the same way as the production date.
            _expiryDate.Text = value
            PropertyHasChanged("ExpiryDate")
        End Set
    End Property

    ''' <summary>
    ''' Serial number, bar code, amounts, currency, document references, descriptions and dates
    ''' below all go through CheckValueIsAmendable, so interfaced lines stop these edits.
    ''' </summary>
    Public Property SerialNo() As String
        Get
            Return _serialNo
        End Get
        Set(ByVal value As String)
            ' The interfaced check runs before the equality test. Assigning the current value
            ' again on an interfaced line still throws.
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _serialNo.Equals(value) Then Exit Property
            _serialNo = value
            PropertyHasChanged("SerialNo")
        End Set
    End Property

    Public Property BarCode() As String
        Get
            Return _barCode
        End Get
        Set(ByVal value As String)
            ' As with SerialNo, an interfaced line rejects even an unchanged bar code.
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _barCode.Equals(value) Then Exit Property
            _barCode = value
            PropertyHasChanged("BarCode")
        End Set
    End Property

    ''' <summary>
    ''' Through the change handler, a new transaction amount sets the unit cost in Step3, and then
    ''' the base amount and movement value.
    ''' </summary>
    Public Property TxnAmount() As Decimal
        Get
            ' Signed amount in the currency of ConvCode. Issues normally carry a negative value,
            ' because Step1 and Step2 multiply by SQuantity.
            Return _txnAmount.Float
        End Get
        Set(ByVal value As Decimal)
            ' Example with an empty ConvCode and quantity 4: setting 48 makes Step3 store a unit
            ' cost of 12. Step5 then sets the base amount to 48, rate 1, and the movement value to
            ' 48.
            CheckValueIsAmendable()
            ' The comparison goes through the getter, which reads the same field, so setting an
            ' equal amount raises no change.
            If TxnAmount <> value Then
                _txnAmount.Float = value
                PropertyHasChanged("TxnAmount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty code means base currency: Step5 then copies the transaction amount and forces the
    ''' rate to 1. A change also resets the rate to the converter's default.
    ''' </summary>
    Public Property ConvCode() As String
        Get
            ' Read by myConverter and by Step5, which treats an empty code as base currency.
            Return _convCode
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            ' Unchanged codes exit here. Otherwise Step4 runs, and the base amount and movement
            ' value are recalculated from the unchanged transaction amount.
            If _convCode.Equals(value) Then Exit Property
            _convCode = value
            PropertyHasChanged("ConvCode")
        End Set
    End Property


    ''' <summary>
    ''' A rate set here is replaced by the default whenever ConvCode or the quantity changes.
    ''' </summary>
    Public Property ConvRate() As Decimal
        Get
            ' Used by Step5 to convert the transaction amount to the base amount, unless ConvCode
            ' is empty.
            Return _convRate
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            ' A change runs Step5. With an empty ConvCode, Step5 forces the rate back to 1, so a
            ' rate entered without a currency code does not stick.
            If _convRate.Equals(value) Then Exit Property
            _convRate = value
            PropertyHasChanged("ConvRate")
        End Set
    End Property

    ''' <summary>
    ''' Amount shares the MvmntValue branch of the change handler. That branch sets _amount from
    ''' _latValue before Step6 works backwards from it.
    ''' </summary>
    Public Property Amount() As String
        Get
            ' Returns the SmartFloat text form of the base amount.
            Return _amount.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _amount.Equals(value) Then Exit Property
            ' The text is parsed by SmartFloat into its numeric value.
            _amount.Text = value
            PropertyHasChanged("Amount")
        End Set
    End Property

    ''' <summary>
    ''' Val01 to Val03 keep the sign they are given, unlike Val04 to Val15.
    ''' </summary>
    Public Property Val01() As Decimal
        Get
            ' Returns the cached unit standard cost as stored. Reading StdCost may have filled it
            ' from the standard value first.
            Return _val01.Float
        End Get
        Set(ByVal value As Decimal)
            ' Interfaced lines stop direct edits to the cached costs, just as they stop edits
            ' through StdCost.
            CheckValueIsAmendable()
            If Val01 <> value Then
                _val01.Float = value
                ' IA_PropertyChanged has no case for Val01, so this setter does not recalculate
                ' the standard value. StdCost does.
                PropertyHasChanged("Val01")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting Val02 leaves the transaction amount, base amount and movement value untouched. Only
    ''' Cost drives Step2.
    ''' </summary>
    Public Property Val02() As Decimal
        Get
            Return _val02.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            If Val02 <> value Then
                _val02.Float = value
                PropertyHasChanged("Val02")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Likewise, Val03 does not rescale the average value. AveCost does.
    ''' </summary>
    Public Property Val03() As Decimal
        Get
            Return _val03.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            If Val03 <> value Then
                _val03.Float = value
                PropertyHasChanged("Val03")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The sign follows RiInd before the comparison: receipts store a positive value, all other
    ''' lines a negative one. Entering 12 on an issue stores -12, and entering -12 on a receipt
    ''' stores 12. Re-entering the same amount with the opposite sign is therefore no change.
    ''' </summary>
    Public Property Val04() As Decimal
        Get
            ' Returns the stored signed value. For lines set through the setter, the sign matches
            ' RiInd.
            Return _val04.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            ' The comparison uses the re-signed value.
            If Val04 <> value Then
                _val04.Float = value
                PropertyHasChanged("Val04")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Val05 to Val15 follow the same RiInd sign rule as Val04.
    ''' </summary>
    Public Property Val05() As Decimal
        Get
            Return _val05.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val05 <> value Then
                _val05.Float = value
                PropertyHasChanged("Val05")
            End If
        End Set
    End Property

    ''' <summary>
    ''' None of Val04 to Val15 has a case in IA_PropertyChanged. They never feed the cost
    ''' recalculation and are saved exactly as stored.
    ''' </summary>
    Public Property Val06() As Decimal
        Get
            Return _val06.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            ' Equality is tested after the sign is forced, as in Val04.
            If Val06 <> value Then
                _val06.Float = value
                PropertyHasChanged("Val06")
            End If
        End Set
    End Property

    Public Property Val07() As Decimal
        Get
            Return _val07.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val07 <> value Then
                _val07.Float = value
                PropertyHasChanged("Val07")
            End If
        End Set
    End Property

    Public Property Val08() As Decimal
        Get
            Return _val08.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val08 <> value Then
                _val08.Float = value
                PropertyHasChanged("Val08")
            End If
        End Set
    End Property

    Public Property Val09() As Decimal
        Get
            Return _val09.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val09 <> value Then
                _val09.Float = value
                PropertyHasChanged("Val09")
            End If
        End Set
    End Property

    Public Property Val10() As Decimal
        Get
            Return _val10.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            ' A change marks the line dirty, so the extension row is rewritten on the next save.
            If Val10 <> value Then
                _val10.Float = value
                PropertyHasChanged("Val10")
            End If
        End Set
    End Property

    Public Property Val11() As Decimal
        Get
            Return _val11.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val11 <> value Then
                _val11.Float = value
                PropertyHasChanged("Val11")
            End If
        End Set
    End Property

    Public Property Val12() As Decimal
        Get
            Return _val12.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val12 <> value Then
                _val12.Float = value
                PropertyHasChanged("Val12")
            End If
        End Set
    End Property

    Public Property Val13() As Decimal
        Get
            Return _val13.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val13 <> value Then
                _val13.Float = value
                PropertyHasChanged("Val13")
            End If
        End Set
    End Property

    Public Property Val14() As Decimal
        Get
            Return _val14.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val14 <> value Then
                _val14.Float = value
                PropertyHasChanged("Val14")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last of the signed extension values. It is saved as VAL15 from this property.
    ''' </summary>
    Public Property Val15() As Decimal
        Get
            Return _val15.Float
        End Get
        Set(ByVal value As Decimal)
            CheckValueIsAmendable()
            value = If(_riInd = "R", Math.Abs(value), -1 * Math.Abs(value))
            If Val15 <> value Then
                _val15.Float = value
                PropertyHasChanged("Val15")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only CanWriteProperty guards this setter, so interfaced lines still accept new sales order
    ''' references.
    ''' </summary>
    Public Property SalesOrd() As String
        Get
            Return _salesOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalesOrd", True)
            If value Is Nothing Then value = String.Empty
            ' Skipping unchanged values keeps the line clean, so Insert and Update will not write
            ' it.
            If _salesOrd.Equals(value) Then Exit Property
            _salesOrd = value
            PropertyHasChanged("SalesOrd")
        End Set
    End Property

    Public Property SalesOrdLine() As String
        Get
            Return _salesOrdLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalesOrdLine", True)
            If value Is Nothing Then value = String.Empty
            If _salesOrdLine.Equals(value) Then Exit Property
            _salesOrdLine = value
            PropertyHasChanged("SalesOrdLine")
        End Set
    End Property

    ''' <summary>
    ''' Purchase order references follow the same rules as the sales order fields.
    ''' </summary>
    Public Property PurchOrd() As String
        Get
            Return _purchOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchOrd", True)
            If value Is Nothing Then value = String.Empty
            If _purchOrd.Equals(value) Then Exit Property
            _purchOrd = value
            PropertyHasChanged("PurchOrd")
        End Set
    End Property

    Public Property PurchOrdLine() As String
        Get
            Return _purchOrdLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchOrdLine", True)
            If value Is Nothing Then value = String.Empty
            If _purchOrdLine.Equals(value) Then Exit Property
            _purchOrdLine = value
            PropertyHasChanged("PurchOrdLine")
        End Set
    End Property

    ''' <summary>
    ''' WorkOrd must be set for DeleteWorkOrderMovement to remove the line.
    ''' </summary>
    Public Property WorkOrd() As String
        Get
            ' The field is loaded with TrimEnd, so a column of spaces becomes empty, and
            ' DeleteWorkOrderMovement then refuses the line.
            Return _workOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkOrd", True)
            If value Is Nothing Then value = String.Empty
            If _workOrd.Equals(value) Then Exit Property
            _workOrd = value
            PropertyHasChanged("WorkOrd")
        End Set
    End Property

    ''' <summary>
    ''' Loaded from and saved to the WORK_ORD_LINE column.
    ''' </summary>
    Public Property WorkOrdTask() As String
        Get
            Return _workOrdTask
        End Get
        Set(ByVal value As String)
            ' Editable on interfaced lines, like the other order references.
            CanWriteProperty("WorkOrdTask", True)
            If value Is Nothing Then value = String.Empty
            If _workOrdTask.Equals(value) Then Exit Property
            _workOrdTask = value
            PropertyHasChanged("WorkOrdTask")
        End Set
    End Property

    ''' <summary>
    ''' Invoice references stay editable on interfaced lines. The save sends them trimmed.
    ''' </summary>
    Public Property InvoiceNo() As String
        Get
            Return _invoiceNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceNo", True)
            If value Is Nothing Then value = String.Empty
            If _invoiceNo.Equals(value) Then Exit Property
            _invoiceNo = value
            PropertyHasChanged("InvoiceNo")
        End Set
    End Property

    Public Property InvoiceLine() As String
        Get
            Return _invoiceLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceLine", True)
            If value Is Nothing Then value = String.Empty
            If _invoiceLine.Equals(value) Then Exit Property
            _invoiceLine = value
            PropertyHasChanged("InvoiceLine")
        End Set
    End Property

    Public Property DocPref1() As String
        Get
            Return _docPref1
        End Get
        Set(ByVal value As String)
            ' Document prefixes go through CheckValueIsAmendable, so an interfaced line throws
            ' even when the value is unchanged.
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docPref1.Equals(value) Then Exit Property
            _docPref1 = value
            PropertyHasChanged("DocPref1")
        End Set
    End Property

    Public Property DocPref2() As String
        Get
            Return _docPref2
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docPref2.Equals(value) Then Exit Property
            _docPref2 = value
            PropertyHasChanged("DocPref2")
        End Set
    End Property

    Public Property DocPref3() As String
        Get
            Return _docPref3
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docPref3.Equals(value) Then Exit Property
            _docPref3 = value
            PropertyHasChanged("DocPref3")
        End Set
    End Property

    Public Property DocPref4() As String
        Get
            Return _docPref4
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docPref4.Equals(value) Then Exit Property
            _docPref4 = value
            PropertyHasChanged("DocPref4")
        End Set
    End Property

    ''' <summary>
    ''' The number is held as SmartInt32 and set through its Text, so the text is parsed.
    ''' </summary>
    Public Property DocNo1() As String
        Get
            ' Returns the SmartInt32 text, not a number.
            Return _docNo1.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            ' The incoming text is compared by SmartInt32 before it is parsed.
            If _docNo1.Equals(value) Then Exit Property
            ' Assigning Text parses the string into the stored integer.
            _docNo1.Text = value
            PropertyHasChanged("DocNo1")
        End Set
    End Property

    Public Property DocNo2() As String
        Get
            Return _docNo2.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docNo2.Equals(value) Then Exit Property
            _docNo2.Text = value
            PropertyHasChanged("DocNo2")
        End Set
    End Property

    Public Property DocNo3() As String
        Get
            Return _docNo3.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docNo3.Equals(value) Then Exit Property
            _docNo3.Text = value
            PropertyHasChanged("DocNo3")
        End Set
    End Property

    Public Property DocNo4() As String
        Get
            Return _docNo4.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _docNo4.Equals(value) Then Exit Property
            _docNo4.Text = value
            PropertyHasChanged("DocNo4")
        End Set
    End Property

    ''' <summary>
    ''' Descriptions are loaded with only trailing spaces removed. On save they are trimmed at both
    ''' ends, so leading spaces are lost when the line is written.
    ''' </summary>
    Public Property MovDesc1() As String
        Get
            Return _movDesc1
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDesc1.Equals(value) Then Exit Property
            _movDesc1 = value
            PropertyHasChanged("MovDesc1")
        End Set
    End Property

    Public Property MovDesc2() As String
        Get
            Return _movDesc2
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDesc2.Equals(value) Then Exit Property
            _movDesc2 = value
            PropertyHasChanged("MovDesc2")
        End Set
    End Property

    Public Property MovDesc3() As String
        Get
            Return _movDesc3
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDesc3.Equals(value) Then Exit Property
            _movDesc3 = value
            PropertyHasChanged("MovDesc3")
        End Set
    End Property

    Public Property MovDesc4() As String
        Get
            Return _movDesc4
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDesc4.Equals(value) Then Exit Property
            _movDesc4 = value
            PropertyHasChanged("MovDesc4")
        End Set
    End Property

    Public Property MovDesc5() As String
        Get
            Return _movDesc5
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDesc5.Equals(value) Then Exit Property
            _movDesc5 = value
            PropertyHasChanged("MovDesc5")
        End Set
    End Property

    ''' <summary>
    ''' Extra movement dates use SmartDate text parsing, like ProdDate, but are blocked on
    ''' interfaced lines.
    ''' </summary>
    Public Property MovDate1() As String
        Get
            Return _movDate1.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            ' Unchanged dates exit before PropertyHasChanged, so the line is not marked dirty.
            If _movDate1.Equals(value) Then Exit Property
            _movDate1.Text = value
            PropertyHasChanged("MovDate1")
        End Set
    End Property

    Public Property MovDate2() As String
        Get
            Return _movDate2.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDate2.Equals(value) Then Exit Property
            _movDate2.Text = value
            PropertyHasChanged("MovDate2")
        End Set
    End Property

    Public Property MovDate3() As String
        Get
            Return _movDate3.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDate3.Equals(value) Then Exit Property
            _movDate3.Text = value
            PropertyHasChanged("MovDate3")
        End Set
    End Property

    Public Property MovDate4() As String
        Get
            Return _movDate4.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDate4.Equals(value) Then Exit Property
            _movDate4.Text = value
            PropertyHasChanged("MovDate4")
        End Set
    End Property

    Public Property MovDate5() As String
        Get
            Return _movDate5.Text
        End Get
        Set(ByVal value As String)
            CheckValueIsAmendable()
            If value Is Nothing Then value = String.Empty
            If _movDate5.Equals(value) Then Exit Property
            _movDate5.Text = value
            PropertyHasChanged("MovDate5")
        End Set
    End Property

    ''' <summary>
    ''' There is no setter. The value only changes when the row is fetched again.
    ''' </summary>
    Public ReadOnly Property ToLocation() As String
        Get
            Return _toLocation
        End Get
    End Property


#End Region



    ''' <summary>
    ''' Runs after FetchObject on the same row. MVMNT_REF, MVMNT_LINE, MVMNT_DATE, PERIOD and
    ''' ITEM_CODE are read a second time, and these values win.
    ''' </summary>
    Private Sub FetchObject_EXT(ByVal dr As SafeDataReader)
        ' Value properties
        _mvmntRef = dr.GetString("MVMNT_REF").TrimEnd()
        ' Here the line number is trimmed only at the end, so leading spaces survive, unlike in
        ' FetchObject.
        _mvmntLine = dr.GetString("MVMNT_LINE").TrimEnd()
        ' Replaces the date FetchObject read from the same column, so the value set here is the
        ' one kept.
        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")
        ' PERIOD is reloaded as an integer, and SmartPeriod parses it through Text.
        _period.Text = dr.GetInt32("PERIOD")
        ' The item code likewise keeps leading spaces.
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd()
        ' Trailing spaces are removed, while leading spaces are kept.
        _lotNo = dr.GetString("LOT_NO").TrimEnd()
        ' Dates come from integer columns and are parsed through SmartDate.Text.
        _prodDate.Text = dr.GetInt32("PROD_DATE")
        ' An integer date column, parsed through SmartDate.Text like PROD_DATE.
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _serialNo = dr.GetString("SERIAL_NO").TrimEnd()
        _barCode = dr.GetString("BAR_CODE").TrimEnd()
        ' The Decimal goes through Text, so SmartFloat parses its string form.
        _txnAmount.Text = dr.GetDecimal("TXN_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd()
        ' Read straight into the Decimal field with no parsing, so the saved rate returns exactly.
        _convRate = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        ' When these cached unit costs load as non-zero, StdCost, Cost and AveCost return them as
        ' stored. A zero makes the getter derive the cost again on first read.
        _val01.Text = dr.GetDecimal("VAL01")
        _val02.Text = dr.GetDecimal("VAL02")
        _val03.Text = dr.GetDecimal("VAL03")
        ' The stored values are loaded as they are. The RiInd sign rule of the setters is not
        ' applied on load.
        _val04.Text = dr.GetDecimal("VAL04")
        _val05.Text = dr.GetDecimal("VAL05")
        _val06.Text = dr.GetDecimal("VAL06")
        _val07.Text = dr.GetDecimal("VAL07")
        _val08.Text = dr.GetDecimal("VAL08")
        _val09.Text = dr.GetDecimal("VAL09")
        _val10.Text = dr.GetDecimal("VAL10")
        _val11.Text = dr.GetDecimal("VAL11")
        _val12.Text = dr.GetDecimal("VAL12")
        _val13.Text = dr.GetDecimal("VAL13")
        _val14.Text = dr.GetDecimal("VAL14")
        _val15.Text = dr.GetDecimal("VAL15")
        ' Order references keep leading spaces here. The save trims them.
        _salesOrd = dr.GetString("SALES_ORD").TrimEnd()
        _salesOrdLine = dr.GetString("SALES_ORD_LINE").TrimEnd()
        _purchOrd = dr.GetString("PURCH_ORD").TrimEnd()
        _purchOrdLine = dr.GetString("PURCH_ORD_LINE").TrimEnd()
        _invoiceNo = dr.GetString("INVOICE_NO").TrimEnd()
        _invoiceLine = dr.GetString("INVOICE_LINE").TrimEnd()
        _docPref1 = dr.GetString("DOC_PREF1").TrimEnd()
        _docPref2 = dr.GetString("DOC_PREF2").TrimEnd()
        _docPref3 = dr.GetString("DOC_PREF3").TrimEnd()
        _docPref4 = dr.GetString("DOC_PREF4").TrimEnd()
        ' Document numbers come from integer columns and are parsed through SmartInt32.Text.
        _docNo1.Text = dr.GetInt32("DOC_NO1")
        _docNo2.Text = dr.GetInt32("DOC_NO2")
        _docNo3.Text = dr.GetInt32("DOC_NO3")
        _docNo4.Text = dr.GetInt32("DOC_NO4")
        _movDesc1 = dr.GetString("MOV_DESC1").TrimEnd()
        _movDesc2 = dr.GetString("MOV_DESC2").TrimEnd()
        _movDesc3 = dr.GetString("MOV_DESC3").TrimEnd()
        _movDesc4 = dr.GetString("MOV_DESC4").TrimEnd()
        _movDesc5 = dr.GetString("MOV_DESC5").TrimEnd()
        _movDate1.Text = dr.GetInt32("MOV_DATE1")
        _movDate2.Text = dr.GetInt32("MOV_DATE2")
        _movDate3.Text = dr.GetInt32("MOV_DATE3")
        _movDate4.Text = dr.GetInt32("MOV_DATE4")
        _movDate5.Text = dr.GetInt32("MOV_DATE5")
        ' FetchObject trims LOCATION on both ends into _location. Here only trailing spaces are
        ' removed, so the two can differ when leading spaces exist.
        _toLocation = dr.GetString("LOCATION").TrimEnd()
        _workOrd = dr.GetString("WORK_ORD").TrimEnd()
        _workOrdTask = dr.GetString("WORK_ORD_LINE").TrimEnd()


    End Sub

    ''' <summary>
    ''' Used for both the extension insert and the update. Strings are trimmed here, while the main
    ''' row sends them as held.
    ''' </summary>
    Private Sub AddInsertParameters_EXT(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef.Trim)
        ' For a line made by Split, this is the negated line number, for example "-12".
        cm.Parameters.AddWithValue("@MVMNT_LINE", _mvmntLine.Trim)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOT_NO", _lotNo.Trim)
        cm.Parameters.AddWithValue("@PROD_DATE", _prodDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
        cm.Parameters.AddWithValue("@SERIAL_NO", _serialNo.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@TXN_AMOUNT", _txnAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        ' Sent as held. Step5 sets it to 1 whenever it runs with an empty ConvCode.
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        ' Values go through the properties, so Val04 to Val15 are written with the sign their
        ' setters gave them.
        cm.Parameters.AddWithValue("@VAL01", Val01)
        ' The cached unit cost is saved. If Cost was read before the save, the derived value is
        ' written here even though that read did not mark the line dirty.
        cm.Parameters.AddWithValue("@VAL02", Val02)
        cm.Parameters.AddWithValue("@VAL03", Val03)
        cm.Parameters.AddWithValue("@VAL04", Val04)
        cm.Parameters.AddWithValue("@VAL05", Val05)
        cm.Parameters.AddWithValue("@VAL06", Val06)
        cm.Parameters.AddWithValue("@VAL07", Val07)
        cm.Parameters.AddWithValue("@VAL08", Val08)
        cm.Parameters.AddWithValue("@VAL09", Val09)
        cm.Parameters.AddWithValue("@VAL10", Val10)
        cm.Parameters.AddWithValue("@VAL11", Val11)
        cm.Parameters.AddWithValue("@VAL12", Val12)
        cm.Parameters.AddWithValue("@VAL13", Val13)
        cm.Parameters.AddWithValue("@VAL14", Val14)
        cm.Parameters.AddWithValue("@VAL15", Val15)
        ' Order references are trimmed at both ends before being written.
        cm.Parameters.AddWithValue("@SALES_ORD", _salesOrd.Trim)
        cm.Parameters.AddWithValue("@SALES_ORD_LINE", _salesOrdLine.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD", _purchOrd.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD_LINE", _purchOrdLine.Trim)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_LINE", _invoiceLine.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF1", _docPref1.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF2", _docPref2.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF3", _docPref3.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF4", _docPref4.Trim)
        ' Document numbers are sent through SmartInt32.DBValue.
        cm.Parameters.AddWithValue("@DOC_NO1", _docNo1.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO2", _docNo2.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO3", _docNo3.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO4", _docNo4.DBValue)
        ' Trimming at both ends here is what removes leading spaces from descriptions on save.
        cm.Parameters.AddWithValue("@MOV_DESC1", _movDesc1.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC2", _movDesc2.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC3", _movDesc3.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC4", _movDesc4.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC5", _movDesc5.Trim)
        ' Extra dates are sent through SmartDate.DBValue, like the production and expiry dates.
        cm.Parameters.AddWithValue("@MOV_DATE1", _movDate1.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE2", _movDate2.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE3", _movDate3.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE4", _movDate4.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE5", _movDate5.DBValue)
        ' The extension row repeats the line's own location and analysis codes, the same ones sent
        ' with the main row.
        cm.Parameters.AddWithValue("@LOCATION", _location)
        ' When Match ran with CopyMCode, these fields already hold the receipt's codes, and those
        ' are the ones saved.
        cm.Parameters.AddWithValue("@ANAL_M0", _analM0)
        cm.Parameters.AddWithValue("@ANAL_M1", _analM1)
        cm.Parameters.AddWithValue("@ANAL_M2", _analM2)
        cm.Parameters.AddWithValue("@ANAL_M3", _analM3)
        cm.Parameters.AddWithValue("@ANAL_M4", _analM4)
        cm.Parameters.AddWithValue("@ANAL_M5", _analM5)
        cm.Parameters.AddWithValue("@ANAL_M6", _analM6)
        cm.Parameters.AddWithValue("@ANAL_M7", _analM7)
        cm.Parameters.AddWithValue("@ANAL_M8", _analM8)
        cm.Parameters.AddWithValue("@ANAL_M9", _analM9)
        ' The work order is trimmed, so an entry of only spaces is saved as empty.
        cm.Parameters.AddWithValue("@WORK_ORD", _workOrd.Trim)
        ' The WORK_ORD_LINE column is filled from WorkOrdTask, the same pairing that
        ' FetchObject_EXT uses on load.
        cm.Parameters.AddWithValue("@WORK_ORD_LINE", _workOrdTask.Trim)
    End Sub

End Class
End Namespace
