' Represents one line of a journal as a CSLA child business object held in an ARJLines collection.
' Its fields mirror a ledger row and a companion _EXT row. Amounts are kept as magnitudes with a D
' or C side, and SAmount, SOtherAmt and SMemoAmt give them a sign, debit positive. That signed
' value feeds the journal balance and the XML export, and it is sent negated to the insert
' procedures. The setters for amount, other amount, rate and currency code keep those three values
' consistent through CurrencyConverter, and many setters accept shorthand: "." copies the previous
' line, "T" balances the journal, and nG or nN take a share of the previous line. Lines come in
' through Fetch or GetFromXML, go out through Insert/Update and DeleteSelf, and are checked by the
' rules registered in AddBusinessRules.
Imports System.ComponentModel
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports velvatix.BO.LA
Imports velvatix.BO.DataAccess
Imports PRD
Imports VAT
Imports velvatix.BO.BusinessRules
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Csla.Data
Imports System.Runtime.Serialization

Namespace RE

    <Serializable()> _
      Partial Public Class ARJLine
        Inherits Csla.BusinessBase(Of ARJLine)
        Implements IComparable
        Implements ICurrencyConvertable

        ''' <summary>
        ''' Public fields, not properties: writing them raises no change notification and runs no
        ''' validation rule.
        ''' </summary>
        Public Prompt As String
        Public _SuppressPreset As Boolean
        Public _IsBaseLine As Boolean

        ''' <summary>
        ''' Backing fields mirror the ledger columns that FetchObject reads and AddInsertParameters
        ''' writes. Strings lose trailing blanks on fetch, and dates and periods are
        ''' SmartDate/SmartPeriod values whose Text is filled from integer columns.
        ''' </summary>
        Private _DTB As String
        Private _SITE As String
        Private _clientId As String
        Private _agentId As String
        Private _propertyId As String
        Private _contractId As String
        Private _profInvNo As String
        Friend _profInvDate As SmartDate
        Private _invoiceNo As String
        Friend _invoiceDate As SmartDate
        Private _accntCode As String
        Private _period As SmartPeriod
        Friend _transDate As SmartDate
        Friend _jrnalNo As Integer
        Friend _jrnalLine As Integer
        ''' <summary>
        ''' Base amount. When D_C is D or C its stored sign carries no meaning, because SAmount,
        ''' Debit and Credit all take the absolute value. A fetched amount keeps the sign the
        ''' database holds.
        ''' </summary>
        Friend _amount As SmartFloat
        ''' <summary>
        ''' Side of the line. Readers trim and uppercase it, but the rule added in
        ''' AddSharedCommonRules accepts only exactly "D" or "C".
        ''' </summary>
        Private _dC As String
        Private _allocation As String
        Friend _jrnalType As String
        Friend _jrnalSrce As String
        Private _treference As String
        Private _descriptn As String
        Private _entryDate As SmartDate
        Private _entryPrd As Integer
        Private _dueDate As SmartDate
        Friend _allocRef As Integer
        Private _allocDate As SmartDate
        Private _allocPeriod As SmartPeriod
        Private _assetInd As String
        Private _assetCode As String
        Private _assetSub As String
        Private _convCode As String
        ''' <summary>
        ''' Amount in the line's conversion currency (ConvCode). Its sign is handled the same way as
        ''' _amount, through SOtherAmt.
        ''' </summary>
        Friend _otherAmt As SmartFloat
        Private _otherDp As String
        Private _reversal As String
        Private _lossGain As String
        Private _roughFlag As String
        Private _inUseFlag As String
        Private _analR0 As String
        Private _analR1 As String
        Private _analR2 As String
        Private _analR3 As String
        Private _analR4 As String
        Private _analR5 As String
        Private _analR6 As String
        Private _analR7 As String
        Private _analR8 As String
        Private _analR9 As String
        Private _postingDate As SmartDate
        Private _allocInProgress As String
        Private _holdRef As Integer
        Private _holdOpId As String

        ' Debit and Credit convenience properties
        Public Property Debit() As Decimal
            Get
                ' Returns the magnitude when the side is D and 0 otherwise, so a credit line reads
                ' 0 here. IIf yields an Object that is converted to Decimal on return.
                Return IIf(_dC.Trim().ToUpper() = "D", Math.Abs(_amount.Float), 0)
            End Get
            Set(ByVal value As Decimal)
                ' The assignment runs the whole Amount setter first, including rounding and the
                ' rate or other-amount recalculation, before the side becomes D. The side is
                ' written straight to _dC, so only Debit's change is raised, not D_C's.
                Amount = value.RoundBA
                _dC = "D"
                PropertyHasChanged("Debit")
            End Set
        End Property
        Public Property Credit() As Decimal
            Get
                Return IIf(_dC.Trim.ToUpper = "C", Math.Abs(_amount.Float), 0)
            End Get
            Set(ByVal value As Decimal)
                ' Mirror of Debit: the value passes through the Amount setter, then the side
                ' becomes C.
                Amount = value.RoundBA
                _dC = "C"
                PropertyHasChanged("Credit")
            End Set
        End Property

        Public Property oDebit() As String
            Get
                ' Same rule as Debit, applied to the other-currency amount.
                Return IIf(_dC.Trim().ToUpper() = "D", Math.Abs(_otherAmt.Float), 0)
            End Get
            Set(ByVal value As String)

                ' OtherAmt's setter already rounds and recomputes the base amount. D_C is then set
                ' through its property, which raises its own change, unlike the direct write in
                ' Debit.
                OtherAmt = value
                _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                D_C = "D"
                PropertyHasChanged("oDebit")
            End Set
        End Property
        Public Property oCredit() As String
            Get
                Return IIf(_dC.Trim.ToUpper = "C", Math.Abs(_otherAmt.Float), 0)
            End Get
            Set(ByVal value As String)
                OtherAmt = value
                _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                D_C = "C"
                PropertyHasChanged("oCredit")
            End Set
        End Property

        ''' <summary>
        ''' Signed other amount: side D gives +|amount|, side C gives −|amount|, and any other side
        ''' returns the stored value unchanged. For an other amount of 80 with side " c", the
        ''' trimmed, uppercased side is C and the result is −80.
        ''' </summary>
        Public ReadOnly Property SOtherAmt() As Decimal
            Get
                If (D_C.ToUpper().Trim().Equals("D", StringComparison.OrdinalIgnoreCase)) Then
                    Return Math.Abs(_otherAmt.Float)
                ElseIf (D_C.ToUpper().Trim().Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                    Return -Math.Abs(_otherAmt.Float)
                Else
                    Return _otherAmt.Float
                End If
            End Get
        End Property

        ''' <summary>
        ''' Signed base amount, used by calcJournalBalance, ToXMLRow, the spot-rate and other-amount
        ''' conversions, and (negated) AddInsertParameters. A stored −50 with side D gives 50; with
        ''' side C it gives −50.
        ''' </summary>
        Public ReadOnly Property SAmount() As Decimal
            Get
                If (D_C.ToUpper().Trim().Equals("D", StringComparison.OrdinalIgnoreCase)) Then
                    Return Math.Abs(_amount.Float)
                ElseIf (D_C.ToUpper().Trim().Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                    Return -Math.Abs(_amount.Float)
                Else
                    Return _amount.Float
                End If
            End Get
        End Property

        ''' <summary>
        ''' Scans the sibling lines in the parent ARJLines for the first line, other than this one,
        ''' whose Treference equals Tref and whose JrnalLine equals BaseLineNo. Returns Nothing when
        ''' none matches; the cast throws if the parent is not an ARJLines.
        ''' </summary>
        Public Function GetBaseLine(ByVal Tref As String, ByVal BaseLineNo As Integer) As ARJLine
            For Each item As ARJLine In CType(Me.Parent, ARJLines)
                If (Not item.Equals(Me)) And (item.Treference = Tref) And (item.JrnalLine = BaseLineNo) Then
                    Return item
                End If
            Next
            Return Nothing
        End Function

#Region "Reference properties"

        ''' <summary>
        ''' Both lookups go to the shared info lists on every call, keyed by the current journal
        ''' type or account code. The result is not kept on the line.
        ''' </summary>
        Public Function JrnalTypeInfo() As JDInfo
            Return JDInfoList.GetJDInfo(_jrnalType)
        End Function
        Public Function AccountInfo() As CAInfo
            Return CAInfoList.GetCAInfo(_accntCode)
        End Function
#End Region

        Public Function ReferenceLine() As Integer
            Return _jrnalLine
        End Function



        ''' <summary>
        ''' Text view of the rate, formatted with ToDec5Str.
        ''' </summary>
        Public Property ConvRateStr() As String
            Get
                Return _convRate.ToDec5Str()
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    value = String.Empty
                End If
                ' "." takes the previous line's rate from the parent collection.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._convRate
                End If
                ' The new value is stored through CType, so once it differs from the current rate
                ' the text must be a valid number or the cast throws.
                If Not _convRate.Equals(value.ToDecimal()) Then
                    _convRate = CType(value, Decimal)
                    ' The base amount is recomputed from the unsigned stored other amount.
                    ' ConvRate and Amount are both raised, so the rules on each run again.
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(_otherAmt.Float, CType(value, Decimal))
                    PropertyHasChanged("ConvRate")
                    PropertyHasChanged("Amount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the broken-rule texts joined by the collection's ToString when the line is
        ''' invalid, and an empty string otherwise.
        ''' </summary>
        Public Function BrokenRulesMsg() As String
            If Not IsValid Then
                Return BrokenRulesCollection.ToString
            Else
                Return String.Empty
            End If
        End Function

        Public Function IsDuplicatedTReference() As Boolean
            ' Counts ledger rows, in the table whose name ends with CurrentBECode, that have the
            ' same transaction reference and client but a different journal number. Lines of this
            ' line's own journal therefore never count against it, and any count above zero means
            ' the reference is duplicated. Single quotes in the values are doubled before they go
            ' into the SQL text.
            Dim sSql As String = <Script>
SELECT COUNT(TREFERENCE) FROM velvatix_ARLDG<%= Context.velvatixContext.CurrentBECode %> WHERE [TREFERENCE] = '<%= _treference.Replace("'", "''") %>' AND CLIENT_ID='<%= ClientId.Replace("'", "''") %>' AND NOT JRNAL_NO=<%= _jrnalNo %>
</Script>.Value

            Return SQLCommander.GetScalarInteger(sSql, "") > 0
        End Function

        Public Function CloneLine() As ARJLine
            ' CSLA's Clone makes a deep copy through serialization. The copy is marked new and as
            ' a child so it saves as a fresh row. Its allocation data is cleared so it starts
            ' unallocated, while every other field is copied.
            Dim val As ARJLine = Me.Clone()
            val.MarkNew()
            val.MarkAsChild()

            val.Allocation = String.Empty
            val.AllocDate = String.Empty
            val._allocRef = 0
            val.AllocPeriod = String.Empty
            ' The copy is given to the parent's AddNewLine before ApplyEdit, so the parent must be
            ' an ARJLines.
            CType(Me.Parent, ARJLines).AddNewLine(val)
            val.ApplyEdit()
            Return val
        End Function

        ''' <summary>
        ''' Finds the balance of the rest of the journal. It sums SAmount and SOtherAmt over every
        ''' line whose line number differs from this one, then adds the parent's CtrlAmt and
        ''' CtrlOth. For example, other lines of +100 and −30 with a control of 0 give balAmount 70.
        ''' Lines sharing this line's number are left out as well.
        ''' </summary>
        Private Sub calcJournalBalance(ByRef balAmount As Decimal, ByRef balOtherAmt As Decimal)
            With CType(Me.Parent, ARJLines)
                Dim bals = .Where(Function(_line) _line._jrnalLine <> _jrnalLine)

                Dim ul = New With {.BA = bals.Sum(Function(_line) _line.SAmount), .OA = bals.Sum(Function(_line) _line.SOtherAmt)}

                balAmount = ul.BA + ._parent.CtrlAmt
                balOtherAmt = ul.OA + ._parent.CtrlOth
            End With
        End Sub

#Region "JrnalEntry Interfaces"


        ''' <summary>
        ''' Builds one row element with the line's fields as attributes. Dates and periods go out as
        ''' DBValue. Amounts go out signed (debit positive) rather than in the negated form sent to
        ''' the database, and ConvRate goes out as its absolute value.
        ''' </summary>
        Friend Function ToXMLRow() As XElement
            Dim xele As XElement = <row ClientId=<%= _clientId %>
                                       AgentId=<%= _agentId %>
                                       PropertyId=<%= _propertyId %>
                                       ContractId=<%= _contractId %>
                                       ProfInvNo=<%= _profInvNo %>
                                       ProfInvDate=<%= _profInvDate.DBValue %>
                                       InvoiceNo=<%= _invoiceNo %>
                                       InvoiceDate=<%= _invoiceDate.DBValue %>
                                       AccntCode=<%= _accntCode %>
                                       Period=<%= _period.DBValue %>
                                       TransDate=<%= _transDate.DBValue %>
                                       JrnalNo=<%= JrnalNo %>
                                       JrnalLine=<%= JrnalLine %>
                                       Amount=<%= SAmount %>
                                       D_C=<%= _dC %>
                                       Allocation=<%= _allocation %>
                                       JrnalType=<%= _jrnalType %>
                                       JrnalSrce=<%= _jrnalSrce %>
                                       Treference=<%= _treference %>
                                       Descriptn=<%= _descriptn %>
                                       EntryDate=<%= _entryDate.DBValue %>
                                       EntryPrd=<%= _entryPrd %>
                                       DueDate=<%= _dueDate.DBValue %>
                                       AssetInd=<%= _assetInd %>
                                       AssetCode=<%= _assetCode %>
                                       AssetSub=<%= _assetSub %>
                                       ConvCode=<%= _convCode %>
                                       ConvRate=<%= ConvRate %>
                                       OtherAmt=<%= SOtherAmt %>
                                       AnalR0=<%= _analR0 %>
                                       AnalR1=<%= _analR1 %>
                                       AnalR2=<%= _analR2 %>
                                       AnalR3=<%= _analR3 %>
                                       AnalR4=<%= _analR4 %>
                                       AnalR5=<%= _analR5 %>
                                       AnalR6=<%= _analR6 %>
                                       AnalR7=<%= _analR7 %>
                                       AnalR8=<%= _analR8 %>
                                       AnalR9=<%= _analR9 %>/>
            Return xele
        End Function

        ''' <summary>
        ''' Creates a new line of the journal type named in the element, then fills it through the
        ''' property setters so that rules and change tracking run. A missing attribute becomes
        ''' empty text or 0 through DNz. The three asset fields are written straight to their
        ''' backing fields and skip rules.
        ''' </summary>
        Friend Shared Function GetFromXML(ByVal xele As XElement) As ARJLine
            Dim jtype As String = StrUtilities.DNz(xele.@JrnalType, String.Empty)
            Dim val As ARJLine = ARJLine.NewARJLine(jtype)
            With val
                .ClientId = StrUtilities.DNz(xele.@ClientId, String.Empty)
                .ContractId = StrUtilities.DNz(xele.@ContractId, String.Empty)
                .AgentId = StrUtilities.DNz(xele.@AgentId, String.Empty)
                .PropertyId = StrUtilities.DNz(xele.@PropertyId, String.Empty)
                .ProfInvNo = StrUtilities.DNz(xele.@ProfInvNo, String.Empty)
                .ProfInvDate = StrUtilities.DNz(xele.@ProfInvDate, String.Empty)
                .InvoiceNo = StrUtilities.DNz(xele.@InvoiceNo, String.Empty)
                .InvoiceDate = StrUtilities.DNz(xele.@InvoiceDate, String.Empty)
                .Treference = StrUtilities.DNz(xele.@Treference, String.Empty)
                .Period = StrUtilities.DNz(xele.@Period, String.Empty)
                .TransDate = StrUtilities.DNz(xele.@TransDate, String.Empty)
                .DueDate = StrUtilities.DNz(xele.@DueDate, String.Empty)
                .AccntCode = StrUtilities.DNz(xele.@AccntCode, String.Empty)
                .Descriptn = StrUtilities.DNz(xele.@Descriptn, String.Empty)
                .ConvCode = StrUtilities.DNz(xele.@ConvCode, String.Empty)
                ' Order matters here. OtherAmt first derives a base amount from the new line's
                ' starting rate. Amount then overwrites it and, because the other amount is now
                ' nonzero, sets the rate to the spot rate of the two. The ConvRate attribute is
                ' not read back, and neither are JrnalNo, JrnalLine, Allocation or the entry
                ' fields.
                .OtherAmt = StrUtilities.DNz(xele.@OtherAmt, 0)
                .Amount = StrUtilities.DNz(xele.@Amount, 0)
                .D_C = StrUtilities.DNz(xele.@D_C, String.Empty)
                ._assetCode = StrUtilities.DNz(xele.@AssetCode, String.Empty)
                ._assetInd = StrUtilities.DNz(xele.@AssetInd, String.Empty)
                ._assetSub = StrUtilities.DNz(xele.@AssetSub, String.Empty)
                .AnalR0 = StrUtilities.DNz(xele.@AnalR0, String.Empty)
                .AnalR1 = StrUtilities.DNz(xele.@AnalR1, String.Empty)
                .AnalR2 = StrUtilities.DNz(xele.@AnalR2, String.Empty)
                .AnalR3 = StrUtilities.DNz(xele.@AnalR3, String.Empty)
                .AnalR4 = StrUtilities.DNz(xele.@AnalR4, String.Empty)
                .AnalR5 = StrUtilities.DNz(xele.@AnalR5, String.Empty)
                .AnalR6 = StrUtilities.DNz(xele.@AnalR6, String.Empty)
                .AnalR7 = StrUtilities.DNz(xele.@AnalR7, String.Empty)
                .AnalR8 = StrUtilities.DNz(xele.@AnalR8, String.Empty)
                .AnalR9 = StrUtilities.DNz(xele.@AnalR9, String.Empty)
            End With
            Return val
        End Function


        ''' <summary>
        ''' Extra amount kept in the extension row. MemoAmt exposes it as text and SMemoAmt gives it
        ''' a sign.
        ''' </summary>
        Private _memoAmt As SmartFloat

        ''' <summary>
        ''' The getter formats with ToBusinessAmountstr. The setter stores the raw text with no
        ''' shorthand, no rounding and no conversion, unlike Amount.
        ''' </summary>
        Public Property MemoAmt() As String
            Get
                Return _memoAmt.Float.ToBusinessAmountstr()
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MemoAmt", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _memoAmt.Equals(value) Then
                    _memoAmt.Text = value
                    PropertyHasChanged("MemoAmt")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same sign rule as SAmount; AddInsertParameters_Ext sends it negated as MEMO_AMT.
        ''' </summary>
        Public ReadOnly Property SMemoAmt() As Decimal
            Get
                If (D_C.ToUpper().Trim().Equals("D", StringComparison.OrdinalIgnoreCase)) Then
                    Return Math.Abs(_memoAmt.Float)
                ElseIf (D_C.ToUpper().Trim().Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                    Return -Math.Abs(_memoAmt.Float)
                Else
                    Return _memoAmt.Float
                End If
            End Get
        End Property

#Region "EXTEND Properties"

        ''' <summary>
        ''' Extension data stored in the companion _EXT table: four document prefix and number
        ''' pairs, five descriptions, five dates, and the change and origin timestamps. The strings
        ''' start as "" so the Equals calls in their setters work before any fetch.
        ''' </summary>
        Private _docNumPref1 As String = ""
        Private _docNumPref2 As String = ""
        Private _docNumPref3 As String = ""
        Private _docNumPref4 As String = ""
        Friend _docNumber1 As SmartInt32
        Friend _docNumber2 As SmartInt32
        Friend _docNumber3 As SmartInt32
        Friend _docNumber4 As SmartInt32

        Private _extDesc0 As String = ""
        Private _extDesc1 As String = ""
        Private _extDesc2 As String = ""
        Private _extDesc3 As String = ""
        Private _extDesc4 As String = ""
        Friend _extDate0 As SmartDate
        Friend _extDate1 As SmartDate
        Friend _extDate2 As SmartDate
        Friend _extDate3 As SmartDate
        Friend _extDate4 As SmartDate

        Private _lastChangeDatetime As SmartDate
        Private _originatedDatetime As SmartDate

        ''' <summary>
        ''' Every extension setter has the same shape. CanWriteProperty throws when writing is
        ''' denied, and null becomes empty text. The field changes and PropertyHasChanged fires only
        ''' when the new value differs.
        ''' </summary>
        Public Property DocNumPref1() As String
            Get
                Return _docNumPref1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumPref1", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _docNumPref1.Equals(value) Then
                    _docNumPref1 = value
                    PropertyHasChanged("DocNumPref1")
                End If
            End Set
        End Property

        Public Property DocNumPref2() As String
            Get
                Return _docNumPref2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumPref2", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _docNumPref2.Equals(value) Then
                    _docNumPref2 = value
                    PropertyHasChanged("DocNumPref2")
                End If
            End Set
        End Property

        Public Property DocNumPref3() As String
            Get
                Return _docNumPref3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumPref3", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _docNumPref3.Equals(value) Then
                    _docNumPref3 = value
                    PropertyHasChanged("DocNumPref3")
                End If
            End Set
        End Property

        Public Property DocNumPref4() As String
            Get
                Return _docNumPref4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumPref4", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _docNumPref4.Equals(value) Then
                    _docNumPref4 = value
                    PropertyHasChanged("DocNumPref4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Document numbers are stored through SmartInt32.Text, and a null input becomes 0 through
        ''' Nz.
        ''' </summary>
        Public Property DocNumber1() As String
            Get
                Return _docNumber1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumber1", True)
                value = StrUtilities.Nz(value, 0)
                If Not _docNumber1.Equals(value) Then
                    _docNumber1.Text = value
                    PropertyHasChanged("DocNumber1")
                End If
            End Set
        End Property

        Public Property DocNumber2() As String
            Get
                Return _docNumber2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumber2", True)
                value = StrUtilities.Nz(value, 0)
                If Not _docNumber2.Equals(value) Then
                    _docNumber2.Text = value
                    PropertyHasChanged("DocNumber2")
                End If
            End Set
        End Property

        Public Property DocNumber3() As String
            Get
                Return _docNumber3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumber3", True)
                value = StrUtilities.Nz(value, 0)
                If Not _docNumber3.Equals(value) Then
                    _docNumber3.Text = value
                    PropertyHasChanged("DocNumber3")
                End If
            End Set
        End Property

        Public Property DocNumber4() As String
            Get
                Return _docNumber4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumber4", True)
                value = StrUtilities.Nz(value, 0)
                If Not _docNumber4.Equals(value) Then
                    _docNumber4.Text = value
                    PropertyHasChanged("DocNumber4")
                End If
            End Set
        End Property

        Public Property ExtDesc0() As String
            Get
                Return _extDesc0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc0", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDesc0.Equals(value) Then
                    _extDesc0 = value
                    PropertyHasChanged("ExtDesc0")
                End If
            End Set
        End Property

        Public Property ExtDesc1() As String
            Get
                Return _extDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc1", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDesc1.Equals(value) Then
                    _extDesc1 = value
                    PropertyHasChanged("ExtDesc1")
                End If
            End Set
        End Property

        Public Property ExtDesc2() As String
            Get
                Return _extDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc2", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDesc2.Equals(value) Then
                    _extDesc2 = value
                    PropertyHasChanged("ExtDesc2")
                End If
            End Set
        End Property

        Public Property ExtDesc3() As String
            Get
                Return _extDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc3", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDesc3.Equals(value) Then
                    _extDesc3 = value
                    PropertyHasChanged("ExtDesc3")
                End If
            End Set
        End Property

        Public Property ExtDesc4() As String
            Get
                Return _extDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc4", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDesc4.Equals(value) Then
                    _extDesc4 = value
                    PropertyHasChanged("ExtDesc4")
                End If
            End Set
        End Property

        Public Property ExtDate0() As String
            Get
                Return _extDate0.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate0", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDate0.Equals(value) Then
                    _extDate0.Text = value
                    PropertyHasChanged("ExtDate0")
                End If
            End Set
        End Property

        Public Property ExtDate1() As String
            Get
                Return _extDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate1", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDate1.Equals(value) Then
                    _extDate1.Text = value
                    PropertyHasChanged("ExtDate1")
                End If
            End Set
        End Property

        Public Property ExtDate2() As String
            Get
                Return _extDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate2", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDate2.Equals(value) Then
                    _extDate2.Text = value
                    PropertyHasChanged("ExtDate2")
                End If
            End Set
        End Property

        Public Property ExtDate3() As String
            Get
                Return _extDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate3", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDate3.Equals(value) Then
                    _extDate3.Text = value
                    PropertyHasChanged("ExtDate3")
                End If
            End Set
        End Property

        Public Property ExtDate4() As String
            Get
                Return _extDate4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate4", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _extDate4.Equals(value) Then
                    _extDate4.Text = value
                    PropertyHasChanged("ExtDate4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Loads extension fields from attributes named exactly like the private fields, leading
        ''' underscore included, and trims each value. A missing attribute gives empty text, or 0
        ''' for the memo amount and the document numbers.
        ''' </summary>
        Private Sub FetchObject_EXT(ByVal xele As XElement)
            _memoAmt.Text = StrUtilities.Nz(xele.@_memoAmt, 0).Trim
            _extDate0.Text = StrUtilities.Nz(xele.@_extDate0, String.Empty).Trim
            _extDate1.Text = StrUtilities.Nz(xele.@_extDate1, String.Empty).Trim
            _extDate2.Text = StrUtilities.Nz(xele.@_extDate2, String.Empty).Trim
            _extDate3.Text = StrUtilities.Nz(xele.@_extDate3, String.Empty).Trim
            _extDate4.Text = StrUtilities.Nz(xele.@_extDate4, String.Empty).Trim
            _extDesc0 = StrUtilities.Nz(xele.@_extDesc0, String.Empty).Trim
            _extDesc1 = StrUtilities.Nz(xele.@_extDesc1, String.Empty).Trim
            _extDesc2 = StrUtilities.Nz(xele.@_extDesc2, String.Empty).Trim
            _extDesc3 = StrUtilities.Nz(xele.@_extDesc3, String.Empty).Trim
            _extDesc4 = StrUtilities.Nz(xele.@_extDesc4, String.Empty).Trim
            _docNumPref1 = StrUtilities.Nz(xele.@_docNumPref1, String.Empty).Trim
            _docNumPref2 = StrUtilities.Nz(xele.@_docNumPref2, String.Empty).Trim
            _docNumPref3 = StrUtilities.Nz(xele.@_docNumPref3, String.Empty).Trim
            _docNumPref4 = StrUtilities.Nz(xele.@_docNumPref4, String.Empty).Trim
            _docNumber1.Int = StrUtilities.Nz(xele.@_docNumber1, 0).ToInteger
            _docNumber2.Int = StrUtilities.Nz(xele.@_docNumber2, 0).ToInteger
            _docNumber3.Int = StrUtilities.Nz(xele.@_docNumber3, 0).ToInteger
            _docNumber4.Int = StrUtilities.Nz(xele.@_docNumber4, 0).ToInteger
        End Sub

        ''' <summary>
        ''' Reads the EXT columns from the same reader row as FetchObject, so the query behind Fetch
        ''' must return both sets of columns together. Dates arrive as integers into SmartDate.Text.
        ''' The last-change time is set to the moment of fetch, while the originated time keeps the
        ''' stored value.
        ''' </summary>
        Private Sub FetchObject_EXT(ByVal dr As SafeDataReader)
            _memoAmt.Text = dr.GetDecimal("MEMO_AMT")
            _docNumPref1 = dr.GetString("DOC_NUM_PREF_1").TrimEnd()
            _docNumber1.Int = dr.GetInt32("DOC_NUMBER_1")
            _docNumPref2 = dr.GetString("DOC_NUM_PREF_2").TrimEnd()
            _docNumber2.Int = dr.GetInt32("DOC_NUMBER_2")
            _docNumPref3 = dr.GetString("DOC_NUM_PREF_3").TrimEnd()
            _docNumber3.Int = dr.GetInt32("DOC_NUMBER_3")
            _docNumPref4 = dr.GetString("DOC_NUM_PREF_4").TrimEnd()
            _docNumber4.Int = dr.GetInt32("DOC_NUMBER_4")
            _extDesc0 = dr.GetString("EXT_DESC0").TrimEnd()
            _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd()
            _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd()
            _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd()
            _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd()
            _extDate0.Text = dr.GetInt32("EXT_DATE0")
            _extDate1.Text = dr.GetInt32("EXT_DATE1")
            _extDate2.Text = dr.GetInt32("EXT_DATE2")
            _extDate3.Text = dr.GetInt32("EXT_DATE3")
            _extDate4.Text = dr.GetInt32("EXT_DATE4")
            _lastChangeDatetime.Date = Now
            _originatedDatetime.Date = dr.GetSmartDate("ORIGINATED_DATETIME").Date
        End Sub

        ''' <summary>
        ''' Runs the extension insert procedure on the caller's connection. Insert calls it right
        ''' after the main row is written.
        ''' </summary>
        Private Sub ExecuteInsert_Ext(ByVal cn As SqlConnection)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_ARJLine_EXT_Insert"
                AddInsertParameters_Ext(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The key columns repeat those of the main row, so each extension row lines up with its
        ''' ledger row by site, client, account, journal number and line. PERIOD and TRANS_DATE are
        ''' not sent here.
        ''' </summary>
        Private Sub AddInsertParameters_Ext(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
            cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
            cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
            cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
            cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
            cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
            cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
            cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
            cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)

            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            ' The memo amount is negated on the same convention as AMOUNT, so a debit memo of 10
            ' is stored as −10.
            cm.Parameters.AddWithValue("@MEMO_AMT", (-1 * SMemoAmt))
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_1", _docNumPref1.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_1", _docNumber1.Int)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_2", _docNumPref2.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_2", _docNumber2.Int)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_3", _docNumPref3.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_3", _docNumber3.Int)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_4", _docNumPref4.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_4", _docNumber4.Int)
            cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
            cm.Parameters.AddWithValue("@EXT_DATE0", _extDate0.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
            ' The last-change time takes the time of this call. The originated time keeps the
            ' fetched value, or takes the time of this call when the line has none.
            cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
            cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", If(_originatedDatetime.Date = Date.MinValue, Now, _originatedDatetime.Date))
        End Sub


#End Region


#End Region

#Region "JrnalLine properties"

        ''' <summary>
        ''' The line setters share one shape. CanWriteProperty throws when writing is denied and
        ''' null becomes empty text. Only a real change updates the field and calls
        ''' PropertyHasChanged, which marks the line dirty and reruns its rules.
        ''' </summary>
        Public Property ClientId() As String
            Get
                Return _clientId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ClientId", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _clientId.Equals(value) Then
                    _clientId = value
                    PropertyHasChanged("ClientId")
                End If
            End Set
        End Property

        Public Property AgentId() As String
            Get
                Return _agentId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AgentId", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _agentId.Equals(value) Then
                    _agentId = value
                    PropertyHasChanged("AgentId")
                End If
            End Set
        End Property

        Public Property PropertyId() As String
            Get
                Return _propertyId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("PropertyId", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _propertyId.Equals(value) Then
                    _propertyId = value
                    PropertyHasChanged("PropertyId")
                End If
            End Set
        End Property

        Public Property ContractId() As String
            Get
                Return _contractId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ContractId", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _contractId.Equals(value) Then
                    _contractId = value
                    PropertyHasChanged("ContractId")
                End If
            End Set
        End Property

        Public Property ProfInvNo() As String
            Get
                Return _profInvNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ProfInvNo", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _profInvNo.Equals(value) Then
                    _profInvNo = value
                    PropertyHasChanged("ProfInvNo")
                End If
            End Set
        End Property

        Public Property ProfInvDate() As String
            Get
                Return _profInvDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ProfInvDate", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _profInvDate.Equals(value) Then
                    _profInvDate.Text = value
                    PropertyHasChanged("ProfInvDate")
                End If
            End Set
        End Property

        Public Property InvoiceNo() As String
            Get
                Return _invoiceNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvoiceNo", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _invoiceNo.Equals(value) Then
                    _invoiceNo = value
                    PropertyHasChanged("InvoiceNo")
                End If
            End Set
        End Property

        Public Property InvoiceDate() As String
            Get
                Return _invoiceDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvoiceDate", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _invoiceDate.Equals(value) Then
                    _invoiceDate.Text = value
                    PropertyHasChanged("InvoiceDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Assignments through this property are discarded; within this class the field is filled
        ''' by FetchObject.
        ''' </summary>
        Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
            Get
                Return _accntCode
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public Property Period() As String
            Get
                Return _period.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Period", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' "." repeats the previous line's period text from the parent ARJLines.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._period.Text
                End If
                If Not _period.Equals(value) Then
                    _period.Text = value
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

        Public Property TransDate() As String
            Get
                Return _transDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransDate", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' "." copies the previous line's transaction date as its DBValue, which
                ' SmartDate.Text then takes in.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._transDate.DBValue
                End If
                If Not _transDate.Equals(value) Then
                    _transDate.Text = value
                    PropertyHasChanged("TransDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' SDate and SPeriod hand the stored SmartDate and SmartPeriod to ICurrencyConvertable.
        ''' ConvCodeValidator uses them to build a daily or a period converter.
        ''' </summary>
        Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
            Return _transDate
        End Function

        Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
            Return _period
        End Function


        ''' <summary>
        ''' DataObjectField(True, False) marks JrnalNo and JrnalLine as primary key and not identity
        ''' for data binding. Both are read-only here and are set by FetchObject.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property JrnalNo() As Integer
            Get
                Return _jrnalNo
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property JrnalLine() As Integer
            Get
                Return _jrnalLine
            End Get
        End Property


        ''' <summary>
        ''' Before storing, the setter expands shorthand. "." copies the previous line's amount, "T"
        ''' or "t" takes the journal balance, and text ending in G or N takes a share of the
        ''' previous line's signed amount.
        ''' </summary>
        Public Property Amount() As String
            Get
                Return _amount.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Amount", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                Select Case value
                    Case "."
                        value = CType(Parent, ARJLines).PrevLine._amount.Float
                    Case "T", "t"
                        ' "T" sets the side to C when the rest of the journal nets to zero or a
                        ' debit, and to D when it nets to a credit. The value becomes that
                        ' balance, and SAmount's absolute value makes the line offset the others.
                        ' If the others net to 70, the line becomes C 70 (SAmount −70). If they
                        ' net to −40, it becomes D with text "−40" and SAmount 40.
                        Dim bal, oBal As Decimal
                        calcJournalBalance(bal, oBal)
                        _dC = IIf(bal >= 0, "C", "D")
                        value = bal.ToString
                    Case Else
                        Try

                            value = value.ToUpper
                            ' nG takes VR/(VR+100) of the previous line's signed amount. For
                            ' example, "20G" after a previous 120 gives 120×20/120 = 20. The
                            ' pattern allows only digits and dots before the letter; text that
                            ' matches neither pattern is stored as typed, uppercased.
                            If value.MatchesRegExp("^[0-9\.]+G$", True) Then
                                Dim VR As Decimal = Math.Abs(CType(value.Replace("G", String.Empty), Decimal))
                                value = CType(Me.Parent, ARJLines).PrevLine.SAmount ' Previous Line
                                value = value * Convert.ToDouble(VR) / Convert.ToDouble(VR + 100)
                            ElseIf value.MatchesRegExp("^[0-9\.]+N$", True) Then
                                Dim VR As Decimal = CType(value.Replace("N", String.Empty), Decimal)
                                value = CType(Me.Parent, ARJLines).PrevLine.SAmount ' Previous Line
                                value = value * Convert.ToDouble(VR) / 100.0#
                            End If
                        Catch e As Exception
                            value = 0
                        End Try
                End Select
                ' After storing, the amount is rounded with RoundBA. If the other amount is
                ' nonzero it is kept, and the rate becomes the spot rate between the two signed
                ' amounts. If it is zero, the other amount is derived from the rate and rounded
                ' for the currency. D_C is raised too because "T" may have changed the side.
                If Not _amount.Equals(value) Then
                    _amount.Text = value
                    _amount.Float = _amount.Float.RoundBA
                    If _otherAmt.Float <> 0 Then
                        _convRate = CurrencyConverter.SpotRate(SAmount, SOtherAmt)
                    Else
                        _otherAmt.Float = CurrencyConverter.Convert2OtherAmount(SAmount, _convRate)
                        _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                    End If
                    PropertyHasChanged("Amount")
                    PropertyHasChanged("D_C")
                End If
            End Set
        End Property

        Public Property D_C() As String
            Get
                Return _dC
            End Get
            Set(ByVal value As String)
                CanWriteProperty("D_C", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' "." copies the previous line's side.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._dC
                End If
                If Not _dC.Equals(value) Then
                    _dC = value
                    PropertyHasChanged("D_C")
                End If
            End Set
        End Property

        Public Property Allocation() As String
            Get
                Return _allocation
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Allocation", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _allocation.Equals(value) Then
                    _allocation = value
                    PropertyHasChanged("Allocation")
                End If
            End Set
        End Property

        ''' <summary>
        ''' JrnalType and JrnalSrce are read-only. JrnalType decides how CurrencyConverter is built
        ''' and which journal-type entry RValidator consults.
        ''' </summary>
        Public ReadOnly Property JrnalType() As String
            Get
                Return _jrnalType
            End Get
        End Property

        Public ReadOnly Property JrnalSrce() As String
            Get
                Return _jrnalSrce
            End Get
        End Property

        Public Property Treference() As String
            Get
                Return _treference
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Treference", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' Same "." rule as the other setters. Treference has a StringRequired rule and is
                ' also checked against the ledger by IsDuplicatedTReference.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._treference
                End If
                If Not _treference.Equals(value) Then
                    _treference = value
                    PropertyHasChanged("Treference")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._descriptn
                End If
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ReadOnly Property EntryDate() As String
            Get
                Return _entryDate.Text
            End Get
        End Property

        ReadOnly Property EntryPrd() As Integer
            Get
                Return _entryPrd
            End Get
        End Property

        Public Property DueDate() As String
            Get
                Return _dueDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DueDate", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' "." copies the previous line's due date as its DBValue, as TransDate does.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._dueDate.DBValue
                End If
                If Not _dueDate.Equals(value) Then
                    _dueDate.Text = value
                    PropertyHasChanged("DueDate")
                End If
            End Set
        End Property

        ReadOnly Property AllocRef() As Integer
            Get
                Return _allocRef
            End Get
        End Property

        Public Property AllocDate() As String
            Get
                Return _allocDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AllocDate", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _allocDate.Equals(value) Then
                    _allocDate.Text = value
                    PropertyHasChanged("AllocDate")
                End If
            End Set
        End Property

        Public Property AllocPeriod() As String
            Get
                Return _allocPeriod.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AllocPeriod", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _allocPeriod.Equals(value) Then
                    _allocPeriod.Text = value
                    PropertyHasChanged("AllocPeriod")
                End If
            End Set
        End Property

        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ConvCode", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                ' A change of code raises ConvCode. The PropertyChanged handler then resets the
                ' rate to the converter's default and zeroes both amounts.
                If value = "." Then
                    value = CType(Parent, ARJLines).PrevLine._convCode
                End If
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the converter between accesses of CurrencyConverter.
        ''' </summary>
        Private _converter As ICurrencyConverter
        Public ReadOnly Property CurrencyConverter() As ICurrencyConverter
            Get

                ' For any journal type other than SYSTM, each access first replaces the held
                ' converter with a new EmptyConverter for the current code. The check below keeps
                ' it only if its CurrencyCode matches ConvCode after trimming.
                If Not (_jrnalType.Trim() = "SYSTM") Then
                    _converter = New LA.EmptyConverter(_convCode)
                End If
                ' Fetches a converter from CNInfoList when none is held or the held one's code
                ' differs from ConvCode. For SYSTM journals this reuses the same converter until
                ' the code changes.
                If Not (Not _converter Is Nothing AndAlso _convCode.Trim() = _converter.CurrencyCode.Trim) Then
                    _converter = CNInfoList.GetConverter(_convCode, Me)
                End If
                Return _converter
            End Get
        End Property

        ''' <summary>
        ''' Stored rate. ConvRate's getter returns its absolute value, but the conversions and
        ''' validators here use the field as stored.
        ''' </summary>
        Private _convRate As Decimal

        ''' <summary>
        ''' The setter only records the rate and raises ConvRate. The base amount is recomputed by
        ''' the PropertyChanged handler when that handler is attached.
        ''' </summary>
        Public Property ConvRate() As Decimal
            Get
                Return Math.Abs(_convRate)
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty("ConvRate", True)
                If Not _convRate.Equals(value) Then
                    _convRate = value
                    PropertyHasChanged("ConvRate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mirrors Amount with the roles swapped. It accepts the same shorthand, and "T" uses the
        ''' other-currency balance oBal to choose the side. The G and N shares apply to the previous
        ''' line's SOtherAmt, so "10N" after a previous SOtherAmt of −300 gives −30.
        ''' </summary>
        Public Property OtherAmt() As String
            Get
                Return Math.Abs(_otherAmt.Float).ToBusinessAmountstr()
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OtherAmt", True)

                If (value Is Nothing) Then
                    value = String.Empty
                End If
                Select Case value
                    Case "."
                        value = CType(Parent, ARJLines).PrevLine._otherAmt.Float
                    Case "T", "t"
                        Dim bal, oBal As Decimal
                        calcJournalBalance(bal, oBal)
                        _dC = IIf(oBal >= 0, "C", "D")
                        value = oBal.ToString
                    Case Else
                        Try

                            value = value.ToUpper
                            If value.MatchesRegExp("^[0-9\.]+G$", True) Then
                                Dim VR As Decimal = Math.Abs(CType(value.Replace("G", String.Empty), Decimal))
                                value = CType(Me.Parent, ARJLines).PrevLine.SOtherAmt ' Previous Line
                                value = value * Convert.ToDouble(VR) / Convert.ToDouble(VR + 100)
                            ElseIf value.MatchesRegExp("^[0-9\.]+N$", True) Then
                                Dim VR As Decimal = CType(value.Replace("N", String.Empty), Decimal)
                                value = CType(Me.Parent, ARJLines).PrevLine.SOtherAmt ' Previous Line
                                value = value * Convert.ToDouble(VR) / 100.0#
                            End If
                        Catch e As Exception
                            value = 0
                        End Try
                End Select
                ' Unlike Amount, a change here never recomputes the rate. The other amount is
                ' rounded with RoundOA for ConvCode, and the base amount is derived from the
                ' signed other amount and the current rate, then rounded with RoundBA.
                If Not _otherAmt.Equals(value) Then
                    _otherAmt.Text = value
                    _otherAmt.Float = _otherAmt.Float.RoundOA(_convCode)
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(SOtherAmt, _convRate)
                    _amount.Float = _amount.Float.RoundBA
                    PropertyHasChanged("OtherAmt")
                    PropertyHasChanged("D_C")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposed as InstallmentNo. Its setter turns null into empty text and skips
        ''' CanWriteProperty, change tracking and rules.
        ''' </summary>
        Friend _cleardown As String

        Public Property InstallmentNo() As String
            Get
                Return _cleardown
            End Get
            Set(ByVal value As String)
                _cleardown = StrUtilities.Nz(value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property Reversal() As String
            Get
                Return _reversal
            End Get
        End Property

        Public Property LossGain() As String
            Get
                Return _lossGain
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LossGain", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _lossGain.Equals(value) Then
                    _lossGain = value
                    PropertyHasChanged("LossGain")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The flag holds "Y" when the line is rough, and clearing it writes an empty string. Any
        ''' other stored value reads as False.
        ''' </summary>
        Public Property isRough() As Boolean
            Get
                Return _roughFlag = "Y"
            End Get
            Set(ByVal value As Boolean)
                If Not isRough.Equals(value) Then
                    _roughFlag = If(value, "Y", String.Empty)
                    PropertyHasChanged("isRough")
                End If
            End Set
        End Property

        Public ReadOnly Property InUseFlag() As String
            Get
                Return _inUseFlag
            End Get
        End Property

        ''' <summary>
        ''' AnalR0 to AnalR9 are ten analysis codes. Each has an RValidator rule for the matching
        ''' category R0 to R9, added in AddSharedCommonRules.
        ''' </summary>
        Public Property AnalR0() As String
            Get
                Return _analR0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR0", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR0.Equals(value) Then
                    _analR0 = value
                    PropertyHasChanged("AnalR0")
                End If
            End Set
        End Property

        Public Property AnalR1() As String
            Get
                Return _analR1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR1", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR1.Equals(value) Then
                    _analR1 = value
                    PropertyHasChanged("AnalR1")
                End If
            End Set
        End Property

        Public Property AnalR2() As String
            Get
                Return _analR2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR2", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR2.Equals(value) Then
                    _analR2 = value
                    PropertyHasChanged("AnalR2")
                End If
            End Set
        End Property

        Public Property AnalR3() As String
            Get
                Return _analR3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR3", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR3.Equals(value) Then
                    _analR3 = value
                    PropertyHasChanged("AnalR3")
                End If
            End Set
        End Property

        Public Property AnalR4() As String
            Get
                Return _analR4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR4", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR4.Equals(value) Then
                    _analR4 = value
                    PropertyHasChanged("AnalR4")
                End If
            End Set
        End Property

        Public Property AnalR5() As String
            Get
                Return _analR5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR5", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR5.Equals(value) Then
                    _analR5 = value
                    PropertyHasChanged("AnalR5")
                End If
            End Set
        End Property

        Public Property AnalR6() As String
            Get
                Return _analR6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR6", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR6.Equals(value) Then
                    _analR6 = value
                    PropertyHasChanged("AnalR6")
                End If
            End Set
        End Property

        Public Property AnalR7() As String
            Get
                Return _analR7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR7", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR7.Equals(value) Then
                    _analR7 = value
                    PropertyHasChanged("AnalR7")
                End If
            End Set
        End Property

        Public Property AnalR8() As String
            Get
                Return _analR8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR8", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR8.Equals(value) Then
                    _analR8 = value
                    PropertyHasChanged("AnalR8")
                End If
            End Set
        End Property

        Public Property AnalR9() As String
            Get
                Return _analR9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalR9", True)
                If (value Is Nothing) Then
                    value = String.Empty
                End If
                If Not _analR9.Equals(value) Then
                    _analR9 = value
                    PropertyHasChanged("AnalR9")
                End If
            End Set
        End Property

        Public ReadOnly Property PostingDate() As String
            Get
                Return _postingDate.Text
            End Get
        End Property

        Public ReadOnly Property HoldOpId() As String
            Get
                Return _holdOpId
            End Get
        End Property
#End Region 'JrnalLine Properties

        ''' <summary>
        ''' CSLA identity in the form "journal:line", for example "12:3". CompareTo parses this same
        ''' form.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _jrnalNo, _jrnalLine)
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim mIDsObject As String = IDObject.ToString
            Dim mIDs As MatchCollection = Regex.Matches(mIDsObject, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim _tmpjrnal, _tmpLine As Integer
            _tmpjrnal = CType(mIDs(0).Value.Trim(), Integer)
            _tmpLine = CType(mIDs(1).Value.Trim(), Integer)
            If Not _jrnalNo.CompareTo(_tmpjrnal) = 0 Then
                Return _jrnalNo.CompareTo(_tmpjrnal)
            Else
                Return _jrnalLine.CompareTo(_tmpLine)
            End If
        End Function

        ''' <summary>
        ''' In CSLA, MarkNew also marks the object dirty, so the next Insert writes it.
        ''' </summary>
        Friend Sub SetAsNew()
            Me.MarkNew()
        End Sub

#Region "Validation Rules"

        ''' <summary>
        ''' Check the code is a valid conversion code
        ''' </summary>
        Public Shared Function ConvCodeValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            ' Rule for ConvCode. An empty code passes, and an unknown code leaves the result and
            ' message to CNInfoList.ContainsCode(Target, e). A known code passes only if a
            ' converter can be built for it: daily codes by transaction date and account, others
            ' by period and account. The converter itself is not kept.
            Dim loLine As ARJLine = CType(Target, ARJLine)
            If String.IsNullOrEmpty(loLine.ConvCode) Then Return True
            Dim val As CNInfo = Nothing
            If Not CNInfoList.ContainsCode(loLine._convCode.Trim(), val) Then
                Return CNInfoList.ContainsCode(Target, e)
            Else
                Try
                    If val.UseDaily Then
                        LA.DCInfoList.GetConverter(loLine._convCode, loLine.SDate(), loLine.AccntCode)
                        Return True
                    Else
                        LA.CVInfoList.GetConverter(loLine._convCode, loLine.SPeriod(), loLine.AccntCode)
                        Return True
                    End If
                Catch ex As Exception
                    ' Any exception while building the converter fails the rule, with the
                    ' exception's message as the description.
                    e.Description = ex.Message
                    Return False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Rule for ConvRate. It passes with no code, with a tolerance that is not positive, with a
        ''' stored rate of 0, or with a default rate of 0. Otherwise it fails when the rate differs
        ''' from the default by more than Tolerance percent of the default. With a default of 1.25,
        ''' a rate of 1.30 and a tolerance of 3: 0.05×100/1.25 = 4 &gt; 3, so it fails.
        ''' </summary>
        Public Shared Function RateValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
            Dim Tl As ARJLine = CType(Target, ARJLine)
            If String.IsNullOrEmpty(Tl.ConvCode) Then Return True
            Dim Med As Decimal = Tl.CurrencyConverter.DefaultRate
            Dim Tolerance As Decimal = LA.LDInfo.GetLDInfo().ConvTolerance
            If Tolerance <= 0 Then Return True
            If Tl._convRate = 0 Then Return True

            If Med <> 0 Then
                If ((Math.Abs(Tl._convRate - Med) * 100) / Med) > Tolerance Then
                    e.Description = String.Format(SatResourceProxy.ResStr("RATE_OVER_TOLERANCE"), Tolerance)
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Shared rule for the analysis fields, where e.PropertyName names the AnalR field and
        ''' e.AnalysisCategory its category. It passes when the journal type does not require that
        ''' category or the category is marked non-validated. Otherwise
        ''' CATMInfoList.ContainsLiveCode decides.
        ''' </summary>
        Private Shared Function RValidator(Of T As ARJLine, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
            Dim Tl As ARJLine = CType(Target, ARJLine)
            If Not Tl.JrnalTypeInfo().NeedR(e.AnalysisCategory) Then Return True
            Dim AnalysisCodeLiteral As String = e.AnalysisCategory
            Dim AnalysisCodeLiteralForData As String = CallByName(Target, e.PropertyName, CallType.Get)
            If NDInfoList.NonValidated(AnalysisCodeLiteral) Then Return True
            Return CATMInfoList.ContainsLiveCode(Of T, R)(Target, e)
        End Function

        ''' <summary>
        ''' Lets the parent rerun every rule on the line.
        ''' </summary>
        Friend Sub CheckRules()
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Rules common to every line. The last argument is the CSLA priority, and lower numbers
        ''' run first. Required and format checks on D_C, TransDate, Period and Treference sit at 0,
        ''' and the lookups for ConvCode and ConvRate at 1. D_C must match ^[DC]$ exactly, so a
        ''' lowercase or padded side fails here even though the signed properties accept it.
        ''' </summary>
        Private Shadows Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf ConvCodeValidator, "ConvCode", 1)
            ValidationRules.AddRule(AddressOf RateValidator, "ConvRate", 1)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "D_C", 0)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "TransDate", 0)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Period", 0)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("D_C", "^[DC]$"), 0)
            ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Treference", 0)
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR0", "R0"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR1", "R1"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR2", "R2"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR3", "R3"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR4", "R4"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR5", "R5"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR6", "R6"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR7", "R7"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR8", "R8"))
            ValidationRules.AddRule(Of ARJLine, AnalRuleArg)(AddressOf RValidator, New AnalRuleArg("AnalR9", "R9"))
        End Sub

        ''' <summary>
        ''' Adds the shared rules, then rules driven by ARLQ's field schema. A required field gets
        ''' StringRequired, a field with a pattern gets RegExMatch at priority 1, and a field with a
        ''' CATMAP entry gets LKUInfoList.ContainsLiveCode at priority 2. The base class rules are
        ''' added last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each F As ClassField In ClassSchema(Of ARLQ)._fieldList
                If F.Required Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, F.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(F.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(F.FieldName, F.RegexPattern), 1)
                End If
                Dim mapInfo As CATMAPInfo = Nothing
                If CATMAPInfoList.ContainsCode(F.FieldName, mapInfo) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, F.FieldName, 2)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub
#End Region 'Validation Rules

#Region "Factory"

        ''' <summary>
        ''' NewARJLine creates a line for the given journal type. GetARJLine builds one from the
        ''' reader's current row and passes SuppressValidation to the constructor.
        ''' </summary>
        Friend Shared Function NewARJLine(ByVal pJrnalType As String) As ARJLine
            Return New ARJLine(pJrnalType)
        End Function

        Friend Shared Function GetARJLine(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As ARJLine
            Return New ARJLine(dr, SuppressValidation)
        End Function

        ''' <summary>
        ''' Reads the main columns, then the extension columns from the same row, and marks the line
        ''' old (not new, not dirty) so that a fetch alone causes no save.
        ''' </summary>
        Private Sub Fetch(ByVal dr As SafeDataReader)
            FetchObject(dr)
            FetchObject_EXT(dr)

            MarkOld()
        End Sub

        ''' <summary>
        ''' Integer date and period columns are fed to SmartDate/SmartPeriod Text. AMOUNT and
        ''' OTHER_AMT keep the sign stored in the database, which SAmount and SOtherAmt ignore as
        ''' long as D_C is D or C.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            _clientId = dr.GetString("CLIENT_ID").TrimEnd
            _agentId = dr.GetString("AGENT_ID").TrimEnd
            _propertyId = dr.GetString("PROPERTY_ID").TrimEnd
            _contractId = dr.GetString("CONTRACT_ID").TrimEnd
            _profInvNo = dr.GetString("PROF_INV_NO").TrimEnd
            _profInvDate.Text = dr.GetInt32("PROF_INV_DATE")
            _invoiceNo = dr.GetString("INVOICE_NO").TrimEnd
            _invoiceDate.Text = dr.GetInt32("INVOICE_DATE")
            _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
            _period.Text = dr.GetInt32("PERIOD")
            _transDate.Text = dr.GetInt32("TRANS_DATE")
            _jrnalNo = dr.GetInt32("JRNAL_NO")
            _jrnalLine = dr.GetInt32("JRNAL_LINE")
            _amount.Text = dr.GetDecimal("AMOUNT")
            _dC = dr.GetString("D_C").TrimEnd
            _allocation = dr.GetString("ALLOCATION").TrimEnd
            _jrnalType = dr.GetString("JRNAL_TYPE").TrimEnd
            _jrnalSrce = dr.GetString("JRNAL_SRCE").TrimEnd
            _treference = dr.GetString("TREFERENCE").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _entryDate.Text = dr.GetInt32("ENTRY_DATE")
            _entryPrd = dr.GetInt32("ENTRY_PRD")
            _dueDate.Text = dr.GetInt32("DUE_DATE")
            _allocRef = dr.GetInt32("ALLOC_REF")
            _allocDate.Text = dr.GetInt32("ALLOC_DATE")
            _allocPeriod.Text = dr.GetInt32("ALLOC_PERIOD")
            _assetInd = dr.GetString("ASSET_IND").TrimEnd
            _assetCode = dr.GetString("ASSET_CODE").TrimEnd
            _assetSub = dr.GetString("ASSET_SUB").TrimEnd
            _convCode = dr.GetString("CONV_CODE").TrimEnd
            _convRate = dr.GetDecimal("CONV_RATE")
            _otherAmt.Text = dr.GetDecimal("OTHER_AMT")
            _otherDp = dr.GetString("OTHER_DP").TrimEnd
            _cleardown = dr.GetString("CLEARDOWN").TrimEnd
            _reversal = dr.GetString("REVERSAL").TrimEnd
            _lossGain = dr.GetString("LOSS_GAIN").TrimEnd
            _roughFlag = dr.GetString("ROUGH_FLAG").TrimEnd
            _inUseFlag = dr.GetString("IN_USE_FLAG").TrimEnd
            _analR0 = dr.GetString("ANAL_R0").TrimEnd
            _analR1 = dr.GetString("ANAL_R1").TrimEnd
            _analR2 = dr.GetString("ANAL_R2").TrimEnd
            _analR3 = dr.GetString("ANAL_R3").TrimEnd
            _analR4 = dr.GetString("ANAL_R4").TrimEnd
            _analR5 = dr.GetString("ANAL_R5").TrimEnd
            _analR6 = dr.GetString("ANAL_R6").TrimEnd
            _analR7 = dr.GetString("ANAL_R7").TrimEnd
            _analR8 = dr.GetString("ANAL_R8").TrimEnd
            _analR9 = dr.GetString("ANAL_R9").TrimEnd
            _postingDate.Text = dr.GetInt32("POSTING_DATE")
            _allocInProgress = dr.GetString("ALLOC_IN_PROGRESS").TrimEnd
            _holdRef = dr.GetInt32("HOLD_REF")
            _holdOpId = dr.GetString("HOLD_OP_ID").TrimEnd
        End Sub

        ''' <summary>
        ''' Only dirty lines are written. The main row goes first, then the extension row on the
        ''' same connection, and then the line is marked old.
        ''' </summary>
        Friend Sub Insert(ByVal cn As SqlConnection)
            If Not IsDirty Then

            Else
                ExecuteInsert(cn)
                ExecuteInsert_Ext(cn)
                MarkOld()
            End If
        End Sub

        Private Sub ExecuteInsert(ByVal cn As SqlConnection)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_ARJLine_Insert"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
            cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
            cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
            cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
            cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
            cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
            cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
            cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
            cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            cm.Parameters.AddWithValue("@AMOUNT", (-1 * SAmount)) ' DB needs reverse in signed value
            cm.Parameters.AddWithValue("@D_C", _dC.Trim)
            cm.Parameters.AddWithValue("@ALLOCATION", _allocation.Trim)
            cm.Parameters.AddWithValue("@JRNAL_TYPE", _jrnalType.Trim)
            cm.Parameters.AddWithValue("@JRNAL_SRCE", _jrnalSrce.Trim)
            cm.Parameters.AddWithValue("@TREFERENCE", _treference.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
            ' The entry period sent is the current period's toSunPeriod value, not the fetched
            ' _entryPrd.
            cm.Parameters.AddWithValue("@ENTRY_PRD", SmartPeriod.CurrentPeriod.toSunPeriod)
            cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
            cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
            cm.Parameters.AddWithValue("@ALLOC_DATE", _allocDate.DBValue)
            cm.Parameters.AddWithValue("@ALLOC_PERIOD", _allocPeriod.DBValue)
            cm.Parameters.AddWithValue("@ASSET_IND", _assetInd.Trim)
            cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
            cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub.Trim)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@OTHER_AMT", (-1 * SOtherAmt)) ' DB needs reverse in signed value
            cm.Parameters.AddWithValue("@OTHER_DP", _otherDp.Trim)
            cm.Parameters.AddWithValue("@CLEARDOWN", _cleardown.Trim)
            cm.Parameters.AddWithValue("@REVERSAL", _reversal.Trim)
            cm.Parameters.AddWithValue("@LOSS_GAIN", _lossGain.Trim)
            cm.Parameters.AddWithValue("@ROUGH_FLAG", _roughFlag.Trim)
            cm.Parameters.AddWithValue("@IN_USE_FLAG", _inUseFlag.Trim)
            cm.Parameters.AddWithValue("@ANAL_R0", _analR0.Trim)
            cm.Parameters.AddWithValue("@ANAL_R1", _analR1.Trim)
            cm.Parameters.AddWithValue("@ANAL_R2", _analR2.Trim)
            cm.Parameters.AddWithValue("@ANAL_R3", _analR3.Trim)
            cm.Parameters.AddWithValue("@ANAL_R4", _analR4.Trim)
            cm.Parameters.AddWithValue("@ANAL_R5", _analR5.Trim)
            cm.Parameters.AddWithValue("@ANAL_R6", _analR6.Trim)
            cm.Parameters.AddWithValue("@ANAL_R7", _analR7.Trim)
            cm.Parameters.AddWithValue("@ANAL_R8", _analR8.Trim)
            cm.Parameters.AddWithValue("@ANAL_R9", _analR9.Trim)
            cm.Parameters.AddWithValue("@POSTING_DATE", _postingDate.DBValue)
            cm.Parameters.AddWithValue("@ALLOC_IN_PROGRESS", _allocInProgress)
            cm.Parameters.AddWithValue("@HOLD_REF", _holdRef)
            cm.Parameters.AddWithValue("@HOLD_OP_ID", _holdOpId.Trim)
        End Sub

        ''' <summary>
        ''' A changed line is written through Insert, so existing lines go to the same insert
        ''' procedures as new ones.
        ''' </summary>
        Friend Sub Update(ByVal cn As SqlConnection)
            If Not IsDirty Then

            Else
                Insert(cn)
                MarkOld()
            End If
        End Sub

        ''' <summary>
        ''' Clean lines and lines never saved are left alone. Otherwise one batch deletes the main
        ''' and extension rows for the parent's journal number and this line's number, in the tables
        ''' named after CurrentBECode. MarkNew then leaves the line new and dirty, so a later Insert
        ''' can write it again.
        ''' </summary>
        Friend Sub DeleteSelf(ByVal cn As SqlConnection, ByVal pParent As ARJ)
            If Not IsDirty Then Exit Sub
            If IsNew Then Exit Sub
            Dim cb As String = Context.velvatixContext.CurrentBECode
            Dim sSql As String = <Script>DELETE FROM velvatix_ARLDG<%= cb %> WHERE JRNAL_NO=<%= pParent.JrnalNo %> AND JRNAL_LINE=<%= _jrnalLine %>
                          DELETE FROM velvatix_ARLDG<%= cb %>_EXT WHERE JRNAL_NO=<%= pParent.JrnalNo %> AND JRNAL_LINE=<%= _jrnalLine %>
</Script>.Value
            Using cmd As SqlCommand = cn.CreateSQLCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sSql.Trim
                cmd.ExecuteNonQuery()
            End Using
            MarkNew()
        End Sub

        ''' <summary>
        ''' Empty delete handler and criteria class for the data portal.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        End Sub

        <Serializable()> _
        Private Class Criteria
        End Class

#End Region 'Factory

        ''' <summary>
        ''' Event subscriptions are not carried through serialization, so the PropertyChanged
        ''' handler is attached again once a line is deserialized, for example after Clone.
        ''' </summary>
        Protected Overrides Sub OnDeserialized(ByVal context As StreamingContext)
            MyBase.OnDeserialized(context)
            AddHandler PropertyChanged, AddressOf ARJLine_PropertyChanged
        End Sub

        ''' <summary>
        ''' Keeps rate and amounts in step after a change. A new currency code resets the rate to
        ''' the converter's default and clears both amounts. A new rate recomputes the base amount
        ''' from the unsigned other amount. A new date or period refreshes the default rate only
        ''' while both amounts are zero, so entered amounts are kept. The fields are set directly,
        ''' so no further change events fire.
        ''' </summary>
        Private Sub ARJLine_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case "ConvCode"
                    _convRate = CurrencyConverter.DefaultRate
                    _amount.Float = 0
                    _otherAmt.Float = 0
                Case "ConvRate"
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(_otherAmt.Float, _convRate)
                Case "TransDate", "Period"
                    If _amount.Float = 0 AndAlso _otherAmt.Float = 0 Then
                        _convRate = CurrencyConverter.DefaultRate
                        _amount.Float = 0
                        _otherAmt.Float = 0
                    End If
            End Select
        End Sub
    End Class 'ARJLine 
End Namespace
