' Holds one loan transaction row as an editable CSLA business object. Its string-typed properties
' wrap dates and amounts, its validation rules come partly from a field schema, and it reads and
' writes a loan transaction table through the CSLA data portal. Factory methods create, fetch and
' delete through Criteria, while Save checks dirtiness and validity, commits the edit and clears
' the cached LTNInfoList before the portal runs the insert, update or delete routine. Insert and
' update share one stored procedure and one parameter builder, and Fetch must split the INTERFACED
' column exactly as AddInsertParameters packs it. A PropertyChanged handler keeps the transaction
' amount, base amount and conversion rate consistent through a lazily cached currency converter,
' and Approve and ZClear change the status under an external record lock before saving.
#Region " Imports Statements "

Imports Csla.Data
Imports System.Collections.Generic
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.RE
Imports System.Data.SqlClient

#End Region

Namespace LA

    ''' <summary>
    ''' Documentation for class LTN.
    ''' </summary>
    ''' <remarks>
    ''' <list type="table">
    '''		<listheader><term>Date</term><description>Description</description></listheader>
    '''		<item><term>08/04/2009</term><description>Initial release version.</description></item>
    ''' </list>
    ''' </remarks>
    <Serializable()> _
    Public Class LTN : Inherits Csla.BusinessBase(Of LTN) _
                                   : Implements IGenPartObject, IComparable _
                                   : Implements ICurrencyConvertable, ILockable _
                                   : Implements IDocLink

#Region " Properties & Methods "

#Region " Fields "
        ''' <summary>
        ''' Suffix embedded into the table and stored procedure names of every instance-level query
        ''' and command in this class.
        ''' </summary>
        Private _DTB As String
        ''' <summary>
        ''' Row key: copied from Criteria on create and fetch, replaced by the next free number on
        ''' insert and reset to 0 by CloneLTN.
        ''' </summary>
        Private _lineId As Integer
        Private _ctrNo As String = String.Empty
        Private _transType As String = String.Empty
        Private _treference As String = String.Empty
        ''' <summary>
        ''' SmartDate is a structure, so assigning Text through the field updates the stored date in
        ''' place; all dates here are read from integer columns.
        ''' </summary>
        Private _transDate As SmartDate
        Private _interestPrd As Integer
        Private _interestDate As SmartDate
        Private _payDate As SmartDate
        Private _descriptn As String = String.Empty
        ''' <summary>
        ''' Amount in the conversion currency; LTN_PropertyChanged keeps it in step with _amount and
        ''' _convRate.
        ''' </summary>
        Private _transAmount As SmartFloat
        Private _convCode As String = String.Empty
        Private _convRate As Decimal
        ''' <summary>
        ''' Base amount, recomputed from _transAmount and the rate whenever the code, rate or
        ''' transaction amount changes.
        ''' </summary>
        Private _amount As SmartFloat
        Private _interest As Decimal
        Private _txnStatus As String = String.Empty
        ''' <summary>
        ''' Flag held in the first five characters of the packed INTERFACED column; CloneLTN clears
        ''' it.
        ''' </summary>
        Private _interfaced As String = String.Empty
        ''' <summary>
        ''' Entry user, with no setter: Fetch reads it from the tail of INTERFACED and
        ''' DataPortal_Insert overwrites it with the current user.
        ''' </summary>
        Private _entryBy As String
        ''' <summary>
        ''' Has no column of its own; Fetch copies it from _extDate5.
        ''' </summary>
        Private _entryDate As SmartDate
        Private _nclt0 As String = String.Empty
        Private _nclt1 As String = String.Empty
        Private _nclt2 As String = String.Empty
        Private _nclt3 As String = String.Empty
        Private _nclt4 As String = String.Empty
        Private _nclt5 As String = String.Empty
        Private _nclt6 As String = String.Empty
        Private _nclt7 As String = String.Empty
        Private _nclt8 As String = String.Empty
        Private _nclt9 As String = String.Empty
        Private _extDesc1 As String = String.Empty
        Private _extDesc2 As String = String.Empty
        Private _extDesc3 As String = String.Empty
        Private _extDesc4 As String = String.Empty
        Private _extDesc5 As String = String.Empty
        Private _extDate1 As SmartDate
        Private _extDate2 As SmartDate
        Private _extDate3 As SmartDate
        Private _extDate4 As SmartDate
        ''' <summary>
        ''' Doubles as the entry date: DataPortal_Insert writes today into it and Fetch copies it
        ''' into _entryDate.
        ''' </summary>
        Private _extDate5 As SmartDate
        Private _value1 As SmartFloat
        Private _value2 As SmartFloat
        Private _value3 As SmartFloat
        Private _value4 As SmartFloat
        Private _value5 As SmartFloat
        ''' <summary>
        ''' Scratch buffer for the INTERFACED column: flag in the first five characters, entry user
        ''' after them.
        ''' </summary>
        Private _mergeInterface As String
        ''' <summary>
        ''' Shared by every instance in the process, so concurrent inserts run the
        ''' read-max-then-insert step one at a time.
        ''' </summary>
        Private Shared _lockObj As Object = New Object
        ''' <summary>
        ''' Cached converter, rebuilt by CurrencyConverter whenever its currency code no longer
        ''' matches _convCode.
        ''' </summary>
        Private _converter As ICurrencyConverter
#End Region

#Region " Business Properties and Methods "

        ''' <summary>
        ''' DataObjectField(True, True) marks the property as primary key and identity for
        ''' data-binding tools; with no setter, only data access and cloning change the id.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, True)> _
        Public ReadOnly Property LineId() As Integer
            Get
                Return _lineId
            End Get
        End Property

        ''' <summary>
        ''' Every writable string property follows this pattern: CanWriteProperty throws when
        ''' writing is not allowed, Nothing becomes String.Empty so the field is never null, and
        ''' PropertyHasChanged runs only on a real change, marking the object dirty, rechecking this
        ''' property's rules and raising PropertyChanged.
        ''' </summary>
        Public Property CtrNo() As String
            Get
                ' Passing True makes CanReadProperty throw instead of returning False when reading
                ' is not allowed.
                CanReadProperty("CtrNo", True)
                Return _ctrNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CtrNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _ctrNo.Equals(value) Then
                    _ctrNo = value
                    PropertyHasChanged("CtrNo")
                End If
            End Set
        End Property

        Public Property TransType() As String
            Get
                CanReadProperty("TransType", True)
                Return _transType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransType", True)
                If value Is Nothing Then value = String.Empty
                If Not _transType.Equals(value) Then
                    _transType = value
                    PropertyHasChanged("TransType")
                End If
            End Set
        End Property

        Public Property Treference() As String
            Get
                CanReadProperty("Treference", True)
                Return _treference
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Treference", True)
                If value Is Nothing Then value = String.Empty
                If Not _treference.Equals(value) Then
                    _treference = value
                    PropertyHasChanged("Treference")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Dates are exposed as text; assigning Text makes the SmartDate parse the incoming string.
        ''' </summary>
        Public Property TransDate() As String
            Get
                CanReadProperty("TransDate", True)
                Return _transDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _transDate.Equals(value) Then
                    _transDate.Text = value
                    PropertyHasChanged("TransDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Numeric properties skip the Nothing normalisation but keep the compare-before-assign
        ''' rule, so setting the same value raises nothing.
        ''' </summary>
        Public Property InterestPrd() As Integer
            Get
                CanReadProperty("InterestPrd", True)
                Return _interestPrd
            End Get
            Set(ByVal value As Integer)
                CanWriteProperty("InterestPrd", True)
                If Not _interestPrd.Equals(value) Then
                    _interestPrd = value
                    PropertyHasChanged("InterestPrd")
                End If
            End Set
        End Property

        Public Property InterestDate() As String
            Get
                CanReadProperty("InterestDate", True)
                Return _interestDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InterestDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _interestDate.Equals(value) Then
                    _interestDate.Text = value
                    PropertyHasChanged("InterestDate")
                End If
            End Set
        End Property

        Public Property PayDate() As String
            Get
                CanReadProperty("PayDate", True)
                Return _payDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("PayDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _payDate.Equals(value) Then
                    _payDate.Text = value
                    PropertyHasChanged("PayDate")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                CanReadProperty("Descriptn", True)
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter formats the amount with its sign in the style of the conversion currency,
        ''' while Amount uses plain formatting.
        ''' </summary>
        Public Property TransAmount() As String
            Get
                CanReadProperty("TransAmount", True)
                Return ToOtherAmountStringWithSign(_transAmount.Float, _convCode)
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransAmount", True)
                If value Is Nothing Then value = String.Empty
                If Not _transAmount.Equals(value) Then
                    ' The change notification that follows sends control to LTN_PropertyChanged,
                    ' which rounds this value to the currency and recomputes _amount.
                    _transAmount.Text = value
                    PropertyHasChanged("TransAmount")
                End If
            End Set
        End Property

        Public Property ConvCode() As String
            Get
                CanReadProperty("ConvCode", True)
                Return _convCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ConvCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    ' A new code makes LTN_PropertyChanged reset the rate from the converter's
                    ' default and recompute one of the two amounts.
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' LTN_PropertyChanged may overwrite the rate directly (on a code change or when Amount is
        ''' set against a nonzero transaction amount), and those writes raise no change event.
        ''' </summary>
        Public Property ConvRate() As Decimal
            Get
                CanReadProperty("ConvRate", True)
                Return _convRate
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty("ConvRate", True)
                If Not _convRate.Equals(value) Then
                    _convRate = value
                    PropertyHasChanged("ConvRate")
                End If
            End Set
        End Property

        Public Property Amount() As String
            Get
                CanReadProperty("Amount", True)
                ' Formatted without any currency, unlike TransAmount.
                Return _amount.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Amount", True)
                If value Is Nothing Then value = String.Empty
                If Not _amount.Equals(value) Then
                    ' Setting the base amount either fills an empty transaction amount or, when
                    ' both are nonzero, re-derives the rate, as handled in LTN_PropertyChanged.
                    _amount.Text = value
                    PropertyHasChanged("Amount")
                End If
            End Set
        End Property

        Public Property Interest() As Decimal
            Get
                CanReadProperty("Interest", True)
                Return _interest
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty("Interest", True)
                If Not _interest.Equals(value) Then
                    _interest = value
                    PropertyHasChanged("Interest")
                End If
            End Set
        End Property

        Public Property TxnStatus() As String
            Get
                CanReadProperty("TxnStatus", True)
                Return _txnStatus
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TxnStatus", True)
                If value Is Nothing Then value = String.Empty
                If Not _txnStatus.Equals(value) Then
                    _txnStatus = value
                    PropertyHasChanged("TxnStatus")
                End If
            End Set
        End Property

        Public Property Interfaced() As String
            Get
                CanReadProperty("Interfaced", True)
                Return _interfaced
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Interfaced", True)
                If value Is Nothing Then value = String.Empty
                If Not _interfaced.Equals(value) Then
                    _interfaced = value
                    PropertyHasChanged("Interfaced")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No setter and no read-permission check; the value comes only from Fetch or
        ''' DataPortal_Insert.
        ''' </summary>
        Public ReadOnly Property EntryBy() As String
            Get
                Return _entryBy
            End Get
        End Property

        Public ReadOnly Property EntryDate() As String
            Get
                ' Always formatted as year-month-day, whatever text format the SmartDate uses
                ' elsewhere.
                Return _entryDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        ''' <summary>
        ''' Nclt0 through Nclt9 and the ExtDesc properties share one pattern and get validation only
        ''' from the schema-driven rules added in AddBusinessRules.
        ''' </summary>
        Public Property Nclt0() As String
            Get
                CanReadProperty("Nclt0", True)
                Return _nclt0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt0", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt0.Equals(value) Then
                    _nclt0 = value
                    PropertyHasChanged("Nclt0")
                End If
            End Set
        End Property

        Public Property Nclt1() As String
            Get
                CanReadProperty("Nclt1", True)
                Return _nclt1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt1", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt1.Equals(value) Then
                    _nclt1 = value
                    PropertyHasChanged("Nclt1")
                End If
            End Set
        End Property

        Public Property Nclt2() As String
            Get
                CanReadProperty("Nclt2", True)
                Return _nclt2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt2", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt2.Equals(value) Then
                    _nclt2 = value
                    PropertyHasChanged("Nclt2")
                End If
            End Set
        End Property

        Public Property Nclt3() As String
            Get
                CanReadProperty("Nclt3", True)
                Return _nclt3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt3", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt3.Equals(value) Then
                    _nclt3 = value
                    PropertyHasChanged("Nclt3")
                End If
            End Set
        End Property

        Public Property Nclt4() As String
            Get
                CanReadProperty("Nclt4", True)
                Return _nclt4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt4", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt4.Equals(value) Then
                    _nclt4 = value
                    PropertyHasChanged("Nclt4")
                End If
            End Set
        End Property

        Public Property Nclt5() As String
            Get
                CanReadProperty("Nclt5", True)
                Return _nclt5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt5", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt5.Equals(value) Then
                    _nclt5 = value
                    PropertyHasChanged("Nclt5")
                End If
            End Set
        End Property

        Public Property Nclt6() As String
            Get
                CanReadProperty("Nclt6", True)
                Return _nclt6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt6", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt6.Equals(value) Then
                    _nclt6 = value
                    PropertyHasChanged("Nclt6")
                End If
            End Set
        End Property

        Public Property Nclt7() As String
            Get
                CanReadProperty("Nclt7", True)
                Return _nclt7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt7", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt7.Equals(value) Then
                    _nclt7 = value
                    PropertyHasChanged("Nclt7")
                End If
            End Set
        End Property

        Public Property Nclt8() As String
            Get
                CanReadProperty("Nclt8", True)
                Return _nclt8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt8", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt8.Equals(value) Then
                    _nclt8 = value
                    PropertyHasChanged("Nclt8")
                End If
            End Set
        End Property

        Public Property Nclt9() As String
            Get
                CanReadProperty("Nclt9", True)
                Return _nclt9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Nclt9", True)
                If value Is Nothing Then value = String.Empty
                If Not _nclt9.Equals(value) Then
                    _nclt9 = value
                    PropertyHasChanged("Nclt9")
                End If
            End Set
        End Property

        Public Property ExtDesc1() As String
            Get
                CanReadProperty("ExtDesc1", True)
                Return _extDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc1.Equals(value) Then
                    _extDesc1 = value
                    PropertyHasChanged("ExtDesc1")
                End If
            End Set
        End Property

        Public Property ExtDesc2() As String
            Get
                CanReadProperty("ExtDesc2", True)
                Return _extDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc2.Equals(value) Then
                    _extDesc2 = value
                    PropertyHasChanged("ExtDesc2")
                End If
            End Set
        End Property

        Public Property ExtDesc3() As String
            Get
                CanReadProperty("ExtDesc3", True)
                Return _extDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc3.Equals(value) Then
                    _extDesc3 = value
                    PropertyHasChanged("ExtDesc3")
                End If
            End Set
        End Property

        Public Property ExtDesc4() As String
            Get
                CanReadProperty("ExtDesc4", True)
                Return _extDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc4.Equals(value) Then
                    _extDesc4 = value
                    PropertyHasChanged("ExtDesc4")
                End If
            End Set
        End Property

        Public Property ExtDesc5() As String
            Get
                CanReadProperty("ExtDesc5", True)
                Return _extDesc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc5", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc5.Equals(value) Then
                    _extDesc5 = value
                    PropertyHasChanged("ExtDesc5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExtDate1 through ExtDate5 are plain text dates, but ExtDate5 also feeds EntryDate on the
        ''' next fetch and is overwritten on insert.
        ''' </summary>
        Public Property ExtDate1() As String
            Get
                CanReadProperty("ExtDate1", True)
                Return _extDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate1.Equals(value) Then
                    _extDate1.Text = value
                    PropertyHasChanged("ExtDate1")
                End If
            End Set
        End Property

        Public Property ExtDate2() As String
            Get
                CanReadProperty("ExtDate2", True)
                Return _extDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate2.Equals(value) Then
                    _extDate2.Text = value
                    PropertyHasChanged("ExtDate2")
                End If
            End Set
        End Property

        Public Property ExtDate3() As String
            Get
                CanReadProperty("ExtDate3", True)
                Return _extDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate3.Equals(value) Then
                    _extDate3.Text = value
                    PropertyHasChanged("ExtDate3")
                End If
            End Set
        End Property

        Public Property ExtDate4() As String
            Get
                CanReadProperty("ExtDate4", True)
                Return _extDate4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate4.Equals(value) Then
                    _extDate4.Text = value
                    PropertyHasChanged("ExtDate4")
                End If
            End Set
        End Property

        Public Property ExtDate5() As String
            Get
                CanReadProperty("ExtDate5", True)
                Return _extDate5.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate5", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate5.Equals(value) Then
                    _extDate5.Text = value
                    PropertyHasChanged("ExtDate5")
                End If
            End Set
        End Property

        Public Property Value1() As String
            Get
                CanReadProperty("Value1", True)
                ' The number of decimal places passed to ToFormatedStr is read from LEX.GetLEX at
                ' every get, so a change there shows at the next read.
                Return _value1.Float.ToFormatedStr(CType(LEX.GetLEX.DecLoanValue1, Byte))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value1", True)
                If value Is Nothing Then value = String.Empty
                If Not _value1.Equals(value) Then
                    _value1.Text = value
                    PropertyHasChanged("Value1")
                End If
            End Set
        End Property

        Public Property Value2() As String
            Get
                CanReadProperty("Value2", True)
                Return _value2.Float.ToFormatedStr(CType(LEX.GetLEX.DecLoanValue2, Byte))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value2", True)
                If value Is Nothing Then value = String.Empty
                If Not _value2.Equals(value) Then
                    _value2.Text = value
                    PropertyHasChanged("Value2")
                End If
            End Set
        End Property

        Public Property Value3() As String
            Get
                CanReadProperty("Value3", True)
                Return _value3.Float.ToFormatedStr(CType(LEX.GetLEX.DecLoanValue3, Byte))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value3", True)
                If value Is Nothing Then value = String.Empty
                If Not _value3.Equals(value) Then
                    _value3.Text = value
                    PropertyHasChanged("Value3")
                End If
            End Set
        End Property

        Public Property Value4() As String
            Get
                CanReadProperty("Value4", True)
                Return _value4.Float.ToFormatedStr(CType(LEX.GetLEX.DecLoanValue4, Byte))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value4", True)
                If value Is Nothing Then value = String.Empty
                If Not _value4.Equals(value) Then
                    _value4.Text = value
                    PropertyHasChanged("Value4")
                End If
            End Set
        End Property

        Public Property Value5() As String
            Get
                CanReadProperty("Value5", True)
                Return _value5.Float.ToFormatedStr(CType(LEX.GetLEX.DecLoanValue5, Byte))
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value5", True)
                If value Is Nothing Then value = String.Empty
                If Not _value5.Equals(value) Then
                    _value5.Text = value
                    PropertyHasChanged("Value5")
                End If
            End Set
        End Property

#End Region

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA's BusinessBase uses this value for Equals, GetHashCode and ToString, so two LTN
        ''' objects with the same line id compare equal; line id 42 gives "00000042".
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return String.Format("{0:00000000}", _lineId)

        End Function

#Region " IComparable "

        ''' <summary>
        ''' The argument is compared through its ToString text, so it can be another LTN, whose
        ''' ToString is the padded id, or a plain number; with this id 7 and argument "00000042",
        ''' the parsed 42 gives -1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            ' A Nothing argument raises NullReferenceException at this point.
            Dim s As String = IDObject.ToString
            Dim i As Integer = ToInteger(s)
            If _lineId < i Then
                Return -1
            ElseIf _lineId > i Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

        ''' <summary>
        ''' Enforces a non-empty ConvCode only while LEX.GetLEX.ForceConvCodeForLoan is set;
        ''' otherwise the rule always passes.
        ''' </summary>
        Private Shared Function RequiredConvCode(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim lex As LEX = LEX.GetLEX
            If lex.ForceConvCodeForLoan Then
                Return Csla.Validation.CommonRules.StringRequired(target, e)
            Else
                Return True
            End If
        End Function


        Private Sub AddSharedCommonRules()

            ' Added at the default priority 0, so it runs with the required-field checks; the
            ' CtrNo lookup at priority 1 runs after them.
            ValidationRules.AddRule(AddressOf RequiredConvCode, "ConvCode")
            ValidationRules.AddRule(AddressOf CTRInfoList.ContainsLiveCode, "CtrNo", 1)

        End Sub

        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            ' Rules for the remaining properties come from the class schema, so adding a schema
            ' field with Required, a regex or a category mapping changes validation without code
            ' here.
            For Each field As ClassField In ClassSchema(Of LTN)._fieldList

                ' Priority 0; with CSLA's default settings, a broken priority-0 rule stops the
                ' higher-numbered rules for that property.
                If field.Required Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, field.FieldName, 0)
                End If

                ' Regex rules sit at priority 1, so a missing required value is reported instead
                ' of a pattern mismatch.
                If Not String.IsNullOrEmpty(field.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                            New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
                End If

                Dim result As CATMAPInfo = Nothing
                ' A lookup rule is added only for fields that ContainsCode reports as mapped, and
                ' it runs last at priority 2.
                If CATMAPInfoList.ContainsCode(field.FieldName, result) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
                End If
            Next

            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Built directly with New, bypassing the data portal, so no rules are checked and the line
        ''' id stays 0.
        ''' </summary>
        Public Shared Function BlankLTN() As LTN
            Return New LTN()
        End Function

        Public Shared Function NewLTN(ByVal pLineId As String) As LTN

            ' An id that already exists is rejected with a SecurityException carrying the NOACCESS
            ' message.
            If KeyDuplicated(pLineId) Then
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LTN")))
            End If

            ' DataPortal_Create runs locally, so creating touches no database; the final id is
            ' assigned later on insert.
            Return Csla.DataPortal.Create(Of LTN)(New Criteria(pLineId.ToInteger))
        End Function

        Public Shared Function NewBO(ByVal ID As String) As LTN
            ' The integer from ToInteger is converted back to String implicitly to fit NewLTN's
            ' parameter.
            Return NewLTN(ID.ToInteger)
        End Function

        Public Shared Function GetLTN(ByVal pLineId As String) As LTN
            Return Csla.DataPortal.Fetch(Of LTN)(New Criteria(pLineId.ToInteger))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As LTN
            ' CType throws InvalidCastException when the trimmed text is not numeric; the integer
            ' is then passed to GetLTN as a string.
            Dim id1 As Integer = CType(ID.Trim, Integer)
            Return GetLTN(id1)
        End Function

        Public Shared Sub DeleteLTN(ByVal pLineId As String)
            ' Deletes by id straight through the portal without loading the object first.
            Csla.DataPortal.Delete(New Criteria(pLineId.ToInteger))
        End Sub

#Region " Save "

        Public Overrides Function Save() As LTN

            ' Checked separately from IsSavable so an unchanged object gets the NOTDIRTY message
            ' rather than the generic invalid one.
            If Not MyBase.IsDirty Then
                Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If

            ' IsSavable is false when broken rules remain, which here yields the INVALID message
            ' naming LTN.
            If Not Me.IsSavable Then
                Throw New Csla.Validation.ValidationException( _
                    String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LTN")))
            End If
            ' Commits any open edit level, e.g. from a bound form; CSLA's Save rejects an object
            ' that is still being edited.
            Me.ApplyEdit()
            ' Clears the client-side cache before saving; the server side clears it again in
            ' DataPortal_OnDataPortalInvokeComplete.
            LTNInfoList.InvalidateCache()
            Return MyBase.Save

        End Function

#End Region

        Public Function CloneLTN(ByVal ID As String) As LTN
            ' CSLA's Clone makes a deep copy by serialization, so OnDeserialized runs on the copy
            ' and rewires its change handler.
            Dim cloneObj As LTN = MyBase.Clone
            Dim id1 As Integer = CType(ID.Trim, Integer)
            ' Resetting the id together with MarkNew routes the copy's Save to DataPortal_Insert,
            ' which assigns a fresh id.
            cloneObj._lineId = 0
            ' Status and interfaced flag are cleared so the copy starts neither locked nor
            ' interfaced; the entry user is replaced on insert.
            cloneObj._txnStatus = ""
            cloneObj._interfaced = ""
            cloneObj.MarkNew()
            cloneObj.ApplyEdit()
            Return cloneObj
        End Function
#End Region

#Region " Data Access "

#Region " Create "

        <Csla.RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' The id from Criteria is only provisional; DataPortal_Insert replaces it with the
            ' next free number.
            _lineId = criteria._lineId

            ' Checking rules at creation makes broken required fields visible on a blank object
            ' before any edit.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Fetch "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    ' The XML literal's Value is the command text; the embedded id is an integer,
                    ' so it appears as plain digits.
                    cm.CommandText = <Script>SELECT * FROM velvatix_LOAN_TXN<%= _DTB %> WHERE LINE_ID=<%= criteria._lineId %></Script>.Value.Trim

                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        ' When no row matches, the fields keep their initial values and no error
                        ' is raised.
                        If dr.Read Then
                            Fetch(dr)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies one data row into the fields; callers must have positioned the reader on a row.
        ''' </summary>
        Private Sub Fetch(ByVal dr As SafeDataReader)

            _lineId = dr.GetInt32("LINE_ID")
            ' TrimEnd strips the trailing padding of fixed-width character columns.
            _ctrNo = dr.GetString("CTR_NO").TrimEnd
            _transType = dr.GetString("TRANS_TYPE").TrimEnd
            _treference = dr.GetString("TREFERENCE").TrimEnd
            ' Date columns hold integers, which are turned into text and parsed by the SmartDate.
            _transDate.Text = CStr(dr.GetInt32("TRANS_DATE"))
            _interestPrd = dr.GetInt32("INTEREST_PRD")
            _interestDate.Text = CStr(dr.GetInt32("INTEREST_DATE"))
            _payDate.Text = CStr(dr.GetInt32("PAY_DATE"))
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
            _convCode = dr.GetString("CONV_CODE").TrimEnd
            _convRate = dr.GetDecimal("CONV_RATE")
            _amount.Text = dr.GetDecimal("AMOUNT")
            _interest = dr.GetDecimal("INTEREST")
            _txnStatus = dr.GetString("TXN_STATUS").TrimEnd
            ' Padding to ten characters keeps both halves readable: stored "Y    ABC" becomes "Y
            ' ABC  ", so the flag is "Y" and the entry user "ABC"; for a longer value, only the
            ' last five characters become the entry user.
            _mergeInterface = dr.GetString("INTERFACED").PadRight(10)
            _interfaced = Left(_mergeInterface, 5).Trim
            _entryBy = Right(_mergeInterface, 5).Trim
            _nclt0 = dr.GetString("NCLT0").TrimEnd
            _nclt1 = dr.GetString("NCLT1").TrimEnd
            _nclt2 = dr.GetString("NCLT2").TrimEnd
            _nclt3 = dr.GetString("NCLT3").TrimEnd
            _nclt4 = dr.GetString("NCLT4").TrimEnd
            _nclt5 = dr.GetString("NCLT5").TrimEnd
            _nclt6 = dr.GetString("NCLT6").TrimEnd
            _nclt7 = dr.GetString("NCLT7").TrimEnd
            _nclt8 = dr.GetString("NCLT8").TrimEnd
            _nclt9 = dr.GetString("NCLT9").TrimEnd
            _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
            _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
            _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
            _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd
            _extDesc5 = dr.GetString("EXT_DESC5").TrimEnd
            _extDate1.Text = CStr(dr.GetInt32("EXT_DATE1"))
            _extDate2.Text = CStr(dr.GetInt32("EXT_DATE2"))
            _extDate3.Text = CStr(dr.GetInt32("EXT_DATE3"))
            _extDate4.Text = CStr(dr.GetInt32("EXT_DATE4"))
            _extDate5.Text = CStr(dr.GetInt32("EXT_DATE5"))
            ' EntryDate is taken from EXT_DATE5 rather than from a column of its own.
            _entryDate.Date = _extDate5.Date
            _value1.Text = dr.GetDecimal("VALUE1")
            _value2.Text = dr.GetDecimal("VALUE2")
            _value3.Text = dr.GetDecimal("VALUE3")
            _value4.Text = dr.GetDecimal("VALUE4")
            _value5.Text = dr.GetDecimal("VALUE5")
            ' Marks the object as existing and clean, so its next Save runs DataPortal_Update
            ' rather than an insert.
            MarkOld()
        End Sub

#End Region

#Region " Insert "

        Protected Overrides Sub DataPortal_Insert()

            Using cn As ConnectionManager = ConnectionManager.GetManager

                ' The shared lock is held until the row is written, so inserts in this process
                ' take ids one at a time. It does not reach other processes.
                SyncLock _lockObj
                    ' Reads MAX(LINE_ID) and adds one inside the lock, on the same connection the
                    ' insert then uses.
                    _lineId = GetNextID(cn.Connection)

                    Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = <Script>velvatix_LTN<%= _DTB %>_InsertUpdate</Script>
                        ' On insert the entry user is always the current user, whatever the object
                        ' held before.
                        _entryBy = Context.velvatixContext.CurrentUserCode
                        ' Today's date goes into ExtDate5, which Fetch later returns as EntryDate.
                        _extDate5.Text = ToSunDate(Today)
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                    End Using
                End SyncLock
            End Using

        End Sub

        ''' <summary>
        ''' Builds the full parameter set for the insert-or-update procedure; DataPortal_Insert and
        ''' DataPortal_Update both depend on it, so parameter names must match the procedure.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)

            cm.Parameters.AddWithValue("@LINE_ID", _lineId)
            cm.Parameters.AddWithValue("@CTR_NO", _ctrNo.FitRight(15).Trim)
            cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
            cm.Parameters.AddWithValue("@TREFERENCE", _treference.Trim)
            ' CSLA's SmartDate.DBValue gives DBNull.Value for an empty date, so blank dates are
            ' stored as NULL.
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@INTEREST_PRD", _interestPrd)
            cm.Parameters.AddWithValue("@INTEREST_DATE", _interestDate.DBValue)
            cm.Parameters.AddWithValue("@PAY_DATE", _payDate.DBValue)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@TRANS_AMOUNT", _transAmount.DBValue)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
            cm.Parameters.AddWithValue("@INTEREST", _interest)
            cm.Parameters.AddWithValue("@TXN_STATUS", _txnStatus.Trim)

            ' The flag is fitted to five characters ahead of the entry user, matching the
            ' Left(5)/Right(5) split in Fetch; changing either side breaks the other.
            _mergeInterface = _interfaced.FitRight(5) & _entryBy

            ' TrimEnd drops trailing spaces, so an empty entry user leaves just the fitted flag.
            cm.Parameters.AddWithValue("@INTERFACED", _mergeInterface.TrimEnd)
            cm.Parameters.AddWithValue("@NCLT0", _nclt0.Trim)
            cm.Parameters.AddWithValue("@NCLT1", _nclt1.Trim)
            cm.Parameters.AddWithValue("@NCLT2", _nclt2.Trim)
            cm.Parameters.AddWithValue("@NCLT3", _nclt3.Trim)
            cm.Parameters.AddWithValue("@NCLT4", _nclt4.Trim)
            cm.Parameters.AddWithValue("@NCLT5", _nclt5.Trim)
            cm.Parameters.AddWithValue("@NCLT6", _nclt6.Trim)
            cm.Parameters.AddWithValue("@NCLT7", _nclt7.Trim)
            cm.Parameters.AddWithValue("@NCLT8", _nclt8.Trim)
            cm.Parameters.AddWithValue("@NCLT9", _nclt9.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim)
            cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE5", _extDate5.DBValue)
            cm.Parameters.AddWithValue("@VALUE1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE5", _value5.DBValue)
        End Sub

        ''' <summary>
        ''' Returns one more than the highest stored id: a maximum of 41 gives 42.
        ''' </summary>
        Private Overloads Function GetNextID(ByVal cn As SqlConnection) As Integer

            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = <Script>SELECT MAX(LINE_ID) FROM velvatix_LOAN_TXN<%= _DTB %></Script>.Value.Trim

                ' MAX over an empty table returns NULL, which DNz maps to 0, so the first row gets
                ' id 1.
                Return DNz(cm.ExecuteScalar, 0).ToInteger + 1
            End Using
        End Function

#End Region

#Region " Update "

        ''' <summary>
        ''' Calls the same procedure with the same parameters as insert; _lineId, _entryBy and
        ''' _extDate5 keep their fetched values, so the entry user and date are written back
        ''' unchanged unless ExtDate5 was edited.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()


            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = <Script>velvatix_LTN<%= _DTB %>_InsertUpdate</Script>
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' CSLA calls this when Save runs on an object marked for deletion; it reuses the
        ''' criteria-based delete with the object's own id.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()

            DataPortal_Delete(New Criteria(_lineId))

        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    ' A missing id deletes nothing and raises no error.
                    cm.CommandText = <SqlText>DELETE velvatix_LOAN_TXN<%= _DTB %> WHERE LINE_ID = <%= criteria._lineId %></SqlText>.Value.Trim
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub


#End Region

#Region " OnDataPortalInvokeComplete "

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' Only the server side clears the cache here; the client side is cleared in Save
            ' before the portal call.
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then

                LTNInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#End Region

#Region " Exists "

        ''' <summary>
        ''' Same check as KeyDuplicated: true when a row with this id exists.
        ''' </summary>
        Public Shared Function Exists(ByVal pLineId As String) As Boolean

            Return KeyDuplicated(pLineId)

        End Function

        Public Shared Function KeyDuplicated(ByVal pLineId As String) As Boolean

            ' Being shared, this method has no instance _DTB, so the table suffix comes from
            ' Context.velvatixContext.CurrentBECode; the id is converted to an integer before it
            ' is embedded in the SQL text.
            Dim SqlCmd As String = <SqlText>SELECT COUNT(LINE_ID) FROM velvatix_LOAN_TXN<%= Context.velvatixContext.CurrentBECode %> WHERE LINE_ID =<%= pLineId.ToInteger %></SqlText>.Value.Trim

            ' COUNT is 0 or more, so any positive result means the id is taken.
            Return SQLCommander.GetScalarInteger(SqlCmd, String.Empty) > 0

        End Function

#End Region

#Region " Mimic IGenPartObject "

        ''' <summary>
        ''' Generic-part entry point; copies this object through CloneLTN, which resets the id and
        ''' status.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

            Return CloneLTN(newId)
        End Function

        ''' <summary>
        ''' Loads a fresh instance by id; the current instance is not changed.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO

            Return GetLTN(id)

        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' This object offers the standard reference command set from velvatix.Helper.Action.
            Return velvatix.Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(LTN).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            ' Leaf of the full type name returned by myFullName.
            Return GetType(LTN).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Backs generic lists and searches with the cached LTNInfoList.
            Return LTNInfoList.GetLTNInfoList()
        End Function

#End Region

#Region " Mimic IcurrencyContainer "

        ''' <summary>
        ''' Fixed value; the setter discards what it is given.
        ''' </summary>
        Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
            Get
                Return "dummy"
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
            ' SmartDate is a structure, so callers get a copy of the transaction date.
            Return _transDate
        End Function

        Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
            ' The conversion period is derived from the transaction date.
            Return New SmartPeriod(_transDate.Date.ToSunPeriod)
        End Function

        Public ReadOnly Property CurrencyConverter() As ICurrencyConverter
            Get
                ' Codes are compared trimmed so padding alone forces no rebuild ("ABC " matches
                ' "ABC"); a different code replaces the cached converter.
                If _converter Is Nothing OrElse Not _convCode.Trim = _converter.CurrencyCode.Trim Then
                    _converter = CNInfoList.GetConverter(_convCode, Me)
                End If
                Return _converter
            End Get
        End Property

#Region " OnDeserialized Handling "

        ''' <summary>
        ''' This method is called on a newly deserialized object
        ''' after deserialization is complete.
        ''' </summary>
        ''' 
        Protected Overrides Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)
            MyBase.OnDeserialized(context)
            ' Deserialization skips the constructor where the Handles clause is wired, so the
            ' handler has to be added again here or amount recalculation would stop on clones and
            ' portal copies.
            AddHandler Me.PropertyChanged, AddressOf LTN_PropertyChanged
        End Sub

        ''' <summary>
        ''' Runs after PropertyHasChanged has stored the new value and reconciles the two amounts
        ''' and the rate; it writes fields directly, so its own updates raise no further
        ''' PropertyChanged.
        ''' </summary>
        Private Sub LTN_PropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
            Try
                Dim s As String = e.PropertyName
                If s = "ConvCode" Then
                    ' On a code change the rate is reset to the absolute default rate of the new
                    ' converter, and nothing else is recomputed when that rate equals the current
                    ' one.
                    If Not _convRate = Math.Abs(CurrencyConverter.DefaultRate) Then
                        _convRate = Math.Abs(CurrencyConverter.DefaultRate)
                        ' Which amount is recomputed depends on which one is present: base 100
                        ' with transaction amount 0 fills the transaction amount from the base,
                        ' and otherwise the base amount is recomputed from the transaction amount.
                        If _amount.Float <> 0 AndAlso _transAmount.Float = 0 Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                        End If
                    End If
                ElseIf s = "TransAmount" Then
                    ' The entered transaction amount is first rounded for the conversion currency,
                    ' then the base amount is recomputed from it at the current rate.
                    _transAmount.Float = _transAmount.Float.RoundOA(_convCode)
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                ElseIf s = "ConvRate" Then
                    ' Same rule as a code change: only a nonzero base with an empty transaction
                    ' amount fills the transaction amount; otherwise the base is recomputed.
                    If _amount.Float <> 0 AndAlso _transAmount.Float = 0 Then
                        _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                    Else
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                    End If
                ElseIf s = "Amount" Then
                    ' Without a transaction amount, one is derived from the new base amount at the
                    ' current rate.
                    If _transAmount.Float = 0 Then   ' oops need otheramount
                        _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                    ElseIf _amount.Float <> 0 Then   ' derive from amount
                        ' With both amounts nonzero, the rate is re-derived from the pair and
                        ' stored as an absolute value, leaving both amounts as entered.
                        _convRate = Math.Abs(CurrencyConverter.SpotRate(_amount.Float, _transAmount.Float))
                    End If
                End If
            Catch ex As Exception
                ' Conversion errors are logged and swallowed, so the property set succeeds but the
                ' amounts and rate may stay unreconciled.
                TextLogger.Log(ex)
            End Try

        End Sub
#End Region

#End Region

#Region " ILockable "

        ''' <summary>
        ''' Locked when the status matches LOCKED, the interfaced flag matches Y, or the current
        ''' user is not the entry user and lacks the AmendTransOfOtherUser permission; with entry
        ''' user "ABC" and current user "XYZ" without that permission, an unlocked status still
        ''' reports locked.
        ''' </summary>
        Public Function isLocked() As Boolean Implements ILockable.isLocked

            Return TxnStatus.MatchesRegExp("LOCKED", True) _
                  OrElse Interfaced.MatchesRegExp("Y", True) _
                  OrElse Not (Context.velvatixContext.CurrentUserCode.Equals(_entryBy) _
                         OrElse UsrMan.Permission.isPermited("velvatix.BO.LA.LTN.AmendTransOfOtherUser"))

        End Function

        ''' <summary>
        ''' Names the entry user as the lock holder, since locking follows EntryBy.
        ''' </summary>
        Public Function isLockedBy() As String Implements ILockable.isLockedBy

            Return _entryBy

        End Function

        ''' <summary>
        ''' Always False: this object reports no related records to check.
        ''' </summary>
        Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily

            Return False

        End Function

        Public Function LockingMessage() As String Implements ILockable.LockingMessage

            ' The resource key is the message text itself; {0} receives the line id.
            Return String.Format(SatResourceProxy.ResStr("Transaction '{0}' has been locked or marked as interfaced"), _lineId)

        End Function

        ''' <summary>
        ''' Always reports success.
        ''' </summary>
        Public Function LockMe() As Boolean Implements ILockable.LockMe

            Return True

        End Function

        Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily

            Return True ' Lock is now link to EntryBy

        End Function

        ' will be used in loading from LA

        Public Sub CheckStatusBeforeEditing()

            ' Stops editing of a locked transaction through ExceptionThower.BusinessRuleStop;
            ' unlike isLocked, it ignores the interfaced flag and the entry user.
            If _txnStatus.MatchesRegExp("LOCKED", True) Then
                ExceptionThower.BusinessRuleStop("Transaction has been locked. You can not edit it anymore")
            End If
        End Sub

#Region " Actions "

        ''' <summary>
        ''' Locks the transaction by setting status LOCKED and storing the notes in ExtDesc1, then
        ''' saves; an already locked status stops with a business-rule error.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String)

            Const ACTION As String = "Locking"

            If _txnStatus.MatchesRegExp("LOCKED") Then
                ExceptionThower.BusinessRuleStop("Transaction has been locked already")
            Else

                Dim owner As String = String.Empty

                ' LockObject returns False when another user holds the record and reports that
                ' user through owner.
                If LOCK.LockObject(Me, owner) Then
                    Me.TxnStatus = "LOCKED"
                    Me.ExtDesc1 = pNotes
                    ' Forces the dirty flag so Save's NOTDIRTY check passes even when the notes
                    ' equal the stored ExtDesc1.
                    MarkDirty()
                    Try
                        Save()
                    Finally
                        ' The record lock is released whether or not Save succeeds.
                        LOCK.UnLock(Me)
                    End Try
                Else
                    ' The owner returned by LockObject fills the {0} in the message.
                    ExceptionThower.BusinessRuleStop( _
                          "Record is locked for editing by {0}. Please wait until he/she finish", owner)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Clears the status under the record lock and saves; it makes no permission check of its
        ''' own.
        ''' </summary>
        Public Sub ZClear()

            Const ACTION As String = "UnLocking"

            ' "A Permission check prior to this stop"
            Dim owner As String = String.Empty
            If LOCK.LockObject(Me, owner) Then
                ' When the status is already empty, the setter raises no change, so MarkDirty is
                ' what lets Save proceed.
                Me.TxnStatus = ""
                MarkDirty()
                Try
                    Save()
                Finally
                    LOCK.UnLock(Me)
                End Try

            Else
                ExceptionThower.BusinessRuleStop( _
                          "Record is locked for editing by {0}. Please wait until he/she finish", owner)
            End If

        End Sub

#End Region

#End Region

#Region " IDocLink "

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

            ' Joins the transaction type and the reference with '#': type T and reference "R1"
            ' give "T#R1".
            Return String.Format("{0}#{1}", IDocLink_Get_TransType, _treference)

        End Function

        Public Function IDocLink_Get_TransType() As String Implements IDocLink.Get_TransType

            ' Derived from the runtime type's class schema name, so this text is the first half of
            ' every DOL reference.
            Return Me.GetType.ToClassSchemaName.Leaf

        End Function

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so it can cross the data portal; it carries only the line id for create,
        ''' fetch and delete.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _lineId As Integer

            Public Sub New(ByVal pLineId As Integer)
                _lineId = pLineId
            End Sub
        End Class

#End Region

    End Class

End Namespace
