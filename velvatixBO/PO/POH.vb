' Represents one purchase-order header that is read from or written to the per-entity SPMFORD
' table, and owns its POLine children, header rules, locking and numbering. New orders come from
' DataPortal_Create or CopyPO. Existing ones come from GetPOH through ExecuteFetch, which reads
' the header row, an optional ad hoc delivery address from velvatix_RFMSC and the detail rows with
' one command. SavePO validates, turns the "[AUTO]" placeholder into a prefixed six-digit number,
' and lets CSLA route to DataPortal_Insert or DataPortal_Update, which write header, address and
' lines on one connection. Locks live in the VOID_STATUS and EX_TEXT7 columns of the order's own
' row and are set through direct SQL. Table and procedure names are built by appending an entity
' code: _DTB for fetch and write, the current entity for locking and existence checks.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports velvatix.BO.DataAccess.DataPortalExtensions
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA


Namespace PO

<Serializable()> _
Partial Public Class POH
    Inherits BusinessBase(Of POH)
    Implements IDocLink, IXML, ILockable, IComparable

    ''' <summary>
    ''' Placeholder reference for orders numbered at save time; SavePO replaces it before the insert
    ''' with a generated number, putting _poPrefix in front.
    ''' </summary>
    Public Const AutoReference As String = "[AUTO]"

    ''' <summary>
    ''' Prefix taken from the transaction type's PDInfo in DataPortal_Create and CopyPO; SavePO fits
    ''' it to four characters and puts it in front of the generated number.
    ''' </summary>
    Private _poPrefix As String

    ''' <summary>
    ''' Entity code appended to SPMFORD, SPMFDET and the insert and update procedure names;
    ''' Check_SavingTarget refuses to save unless it equals Context.CurrentBECode.
    ''' </summary>
    Friend _DTB As String
    Private _orderRef As String
    Private _suppCode As String
    Friend _orderDate As velvatix.Helper.SmartDate
    Private _secondRef As String
    ''' <summary>
    ''' Status enum kept as the text of its integer; the Status property converts both ways and
    ''' AddInsertParameters pads it, so an enum value of 3 is written as "03".
    ''' </summary>
    Private _status As String
    Private _orderCd As String
    Private _transType As String
    Private _delAdd As String
    Private _comments As String
    Private _ackRef As String
    Private _ackDate As velvatix.Helper.SmartDate
    Private _delDate As velvatix.Helper.SmartDate
    ''' <summary>
    ''' Holds "Y" or empty; DelAdvisd reads it case-insensitively as a Boolean, and CopyPO hands it
    ''' to each copied line.
    ''' </summary>
    Friend _delAdvisd As String
    Private _orderVal As SmartFloat
    Private _orderQty As SmartFloat
    Private _orderPrd As SmartPeriod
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
    Private _issueDate As velvatix.Helper.SmartDate
    Private _grnInd As String
    Private _idReleased As String
    Private _postUnappGrn As String
    ''' <summary>
    ''' Set to "L" by LockMe to mark the order as locked; UnlockPO and UnlockAllPOHoldByMe clear it
    ''' in the database, and CopyPO clears it on the copy.
    ''' </summary>
    Private _voidStatus As String
    Private _exSuppCode1 As String
    Private _exSuppCode2 As String
    Private _exText1 As String
    Private _exText2 As String
    Private _exText3 As String
    Private _exText4 As String
    Private _exText5 As String
    Private _exText6 As String
    ''' <summary>
    ''' Besides free text, LockMe writes the lock owner here, or "N/A" when it found another user's
    ''' lock without learning who.
    ''' </summary>
    Private _exText7 As String
    Private _exVal1 As Decimal
    Private _exVal2 As Decimal
    Private _exVal3 As Decimal

    ''' <summary>
    ''' Combined with the order reference in GetIdValue, so two headers with the same reference but
    ''' different _join values get distinct identities.
    ''' </summary>
    Public _join As String
    ''' <summary>
    ''' Property name used as the join column: the OrderRef setter raises it, AddSharedCommonRules
    ''' makes it required, and ImportFromDataTable passes it to Build_POHs to key headers.
    ''' </summary>
    Private Const _joinCol As String = "OrderRef"

#Region "Business Methods"

#Region "Copy"

    ''' <summary>
    ''' Makes a new unsaved order from this one. The CSLA clone copies header and lines; then
    ''' reference, status, release ID, issue date, period and lock state are reset, and each line is
    ''' re-stamped from the transaction type's present settings. The copy is marked new so saving
    ''' inserts, and rules are checked last so the caller sees broken rules at once.
    ''' </summary>
    Public Function CopyPO() As POH
        Dim aCopy As POH = MyBase.Clone
        Dim aPDInfo As PDInfo = Me.TransTypeInfo

        ' Auto-numbered types get the placeholder and the type's current prefix; manual-reference
        ' types get an empty reference, which the required rule on OrderRef reports until one is
        ' typed.
        If Not Me.TransTypeInfo.ManualRef Then
            aCopy._orderRef = AutoReference
            aCopy._poPrefix = aPDInfo.PoPrefix
        Else
            aCopy._orderRef = String.Empty
        End If

        ' A copy always starts Held with no release ID, whatever state the source order was in.
        aCopy.Status = POHStatus.Held
        aCopy._idReleased = String.Empty

        ' A new SmartDate leaves the issue date unset; the period becomes the current one.
        aCopy._issueDate = New velvatix.Helper.SmartDate
        aCopy._orderPrd.Text = SmartPeriod.CurrentPeriod.toSunPeriod
        aCopy._voidStatus = String.Empty

        ' The loop runs over the copy's lines, so the source order's lines are untouched.
        For Each aLine As POLine In aCopy.Lines
            ' SetAsNew makes each line insert on save; the transaction code, stock flag and value
            ' ordinals are re-read from PDInfo so the copy follows the type's present
            ' configuration rather than the source's.
            aLine.SetAsNew()
            aLine.TransCd = aPDInfo.D_C
            aLine.StockUpd = If(aPDInfo.UpdateStock, "Y", "")
            aLine.LineVal = aPDInfo.CalCode2ValueOrdinal(aPDInfo.LineValue)
            aLine.MatchVal = aPDInfo.CalCode2ValueOrdinal(aPDInfo.MatchValue1)
            aLine.BcheckValue = aPDInfo.CalCode2ValueOrdinal(aPDInfo.BudgetValue)
            aLine._transType = aCopy._transType
            ' OrigLineNo keeps the line number the line had in the source order.
            aLine.OrigLineNo = aLine._transLine

            ' Period and order date come from the copy's header so all lines agree with it; the
            ' period was just set to current above.
            aLine._periodOrdered.Text = aCopy._orderPrd.DBValue
            aLine._orderDate.Text = aCopy._orderDate.DBValue.ToString

            aLine.DelAdvisd = aCopy._delAdvisd
            ' Line status is assigned against the new header after its fields are set, and
            ' Recalculate then runs on the line with its new settings.
            POStateMachine.AssignStatusFor_NewPOLine(aLine, aCopy)
            aLine.Recalculate()
        Next
        ' In CSLA MarkNew also marks the object dirty, so SavePO's not-dirty check passes even for
        ' an unchanged copy.
        aCopy.MarkNew()
        aCopy.ValidationRules.CheckRules()
        Return aCopy
    End Function

    ''' <summary>
    ''' Sets _SuppressCalculation on every line, new or fetched; SavePO calls this before updating
    ''' prices and saving. What the flag stops is decided in POLine.
    ''' </summary>
    Private Sub Prepare_NewLines_BeforeSaving()
        For Each aLine As POLine In Me.Lines
            aLine._SuppressCalculation = True
        Next
    End Sub

#End Region

#Region "Children"

    Private _lines As POLines
    ''' <summary>
    ''' Created lazily as an empty POLines list so a new header always has one; FetchChildren
    ''' replaces it with fetched rows. IsValid and IsDirty go through this property, so asking them
    ''' also creates the list.
    ''' </summary>
    Public ReadOnly Property Lines() As POLines
        Get
            If _lines Is Nothing Then
                _lines = POLines.NewPOLines(Me)
            End If
            Return _lines
        End Get
    End Property

    ''' <summary>
    ''' Looks up the supplier in CLInfoList by the current code on each call; SuppAccountName calls
    ''' it twice per read.
    ''' </summary>
    Public Function GetSuppCodeInfo() As CLInfo
        Return CLInfoList.GetCLInfo(_suppCode)
    End Function

    ''' <summary>
    ''' Printable delivery-address text: either the label of the DelAdd party code or free text.
    ''' Only free text with no DelAdd code is stored, in velvatix_RFMSC.
    ''' </summary>
    Private _delAddAdhoc As String
    Public Property DelAddress() As String
        Get
            ' An empty text is refilled from the DelAdd code's label on each read, so clearing it
            ' shows the party label again when DelAdd is set.
            If String.IsNullOrEmpty(_delAddAdhoc) Then
                _delAddAdhoc = NAInfoList.GetNAInfo(_delAdd).ToPrintableLabel
            End If
            Return _delAddAdhoc
        End Get
        Set(ByVal value As String)
            ' Nothing becomes empty text before comparing, so setting Nothing on an empty value
            ' raises no change.
            value = StrUtilities.Nz(value, String.Empty)
            If Not value.Equals(_delAddAdhoc) Then
                _delAddAdhoc = value
                Me.PropertyHasChanged("DelAddress")
            End If
        End Set
    End Property

    Public ReadOnly Property SuppAccountName As String
        Get
            ' Formats as account code, hyphen, description; e.g. account "4100" described as
            ' "Stationery" gives "4100-Stationery".
            Return String.Format("{0}-{1}", GetSuppCodeInfo.AccntCode, CAInfoList.GetDescription(GetSuppCodeInfo.AccntCode))
        End Get
    End Property

    Public ReadOnly Property SuppAccBalnce As String
        Get
            ' Balance of the supplier's account, formatted with its debit or credit marker by
            ' ToFinancialAmountWithDC.
            Return CAInfoList.GetCAInfo(GetSuppCodeInfo.AccntCode).AccBalnce.ToFinancialAmountWithDC
        End Get
    End Property

    Public ReadOnly Property SuppAddress As String
        Get
            ' An empty supplier code gives empty text instead of a lookup.
            If String.IsNullOrEmpty(_suppCode) Then
                Return String.Empty
            Else
                Return CLInfoList.GetCLInfo(_suppCode).ToPrintableLabel
            End If
        End Get
    End Property

    Public ReadOnly Property ExSuppAdd1 As String
        Get
            ' Unlike ExSuppAdd2 this looks up the code even when it is empty; the result then
            ' depends on NAInfoList.
            Return NAInfoList.GetNAInfo(_exSuppCode1).ToPrintableLabel
        End Get
    End Property

    Public ReadOnly Property ExSuppAdd2 As String
        Get
            If String.IsNullOrEmpty(_exSuppCode2) Then
                Return String.Empty
            Else
                Return NAInfoList.GetNAInfo(_exSuppCode2).ToPrintableLabel
            End If
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Header and lines must both pass, so a valid header with one broken line makes the order
    ''' invalid and IsSavable false.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso Me.Lines.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Any line change counts as a header change, so editing only a line still lets SavePO past its
    ''' dirty check.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse Me.Lines.IsDirty
        End Get
    End Property


#Region "Next Reference"

    ''' <summary>
    ''' Computes the next six-digit number: the highest stored number part in the entity's order
    ''' table plus one, but never below NextPO from POBD. Example: stored maximum 41 and NextPO 50
    ''' give "000050"; with NextPO 30 the result is "000042". The result replaces _orderRef without
    ''' the prefix, which SavePO adds afterwards.
    ''' </summary>
    Public Sub GetNextOrderRef()
        Dim nextRef As Integer

        ' SUBSTRING from character 5 skips the four-character prefix SavePO puts in front, so MAX
        ' sees just the number part; the comparison is on text, which follows numeric order while
        ' all numbers have six zero-padded digits.
        Dim sql As String = <Script>SELECT MAX(SUBSTRING(ORDER_REF, 5, 10)) FROM SPMFORD<%= _DTB %></Script>.Value
        nextRef = SQLCommander.GetScalarInteger(sql, "") + 1
        nextRef = Math.Max(nextRef, POBDInfo.GetBDInfo(True).NextPO)
        _orderRef = String.Format("{0:000000}", nextRef)

    End Sub

    ''' <summary>
    ''' Stores this order's number plus one as the next PO number, creating the POBD record when
    ''' none exists. SavePO calls it right after GetNextOrderRef, while _orderRef still holds only
    ''' the number; e.g. OrderNo 50 stores "000051".
    ''' </summary>
    Public Sub UpdateNextOrderRef()
        Dim aBD As POBD

        If POBD.Exists() Then
            aBD = POBD.GetBD()
        Else
            aBD = POBD.NewBD
        End If

        aBD.NextPO = String.Format("{0:000000}", Me.OrderNo + 1)

        ' Saves only when the assignment actually changed the stored value.
        If aBD.IsDirty Then
            aBD.Save()
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Builds one text listing the header's broken rules and, for each invalid line, its TransLine
    ''' and that line's rules; SavePO appends it to its exception message.
    ''' </summary>
    Public Function BrokenRulesMsg() As String

        ' IsValid includes the lines, so a broken line alone still produces a message; the header
        ' part may then be empty text.
        If IsValid Then Return String.Empty

        Dim sb As New Text.StringBuilder

        'rule validateion of current object
        If Not IsValid Then
            sb.Append(Me.BrokenRulesCollection.ToString)
            sb.AppendLine()

            'Process all child lines for their rules
            For Each line As POLine In Me.Lines
                If Not line.IsValid Then
                    sb.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), line.TransLine)
                    sb.AppendLine()
                    sb.AppendFormat("---- {0}", line.BrokenRulesCollection.ToString)
                    sb.AppendLine()
                End If
            Next
        End If

        Return sb.ToString
    End Function


#Region "Parent"

    Public Function TransTypeInfo() As PDInfo
        ' Looks up the transaction type's settings in PDInfoList by _transType on each call;
        ' CopyPO, DataPortal_Create, MValidator and UpdateOrderBalance all read through it.
        Return PDInfoList.GetPDInfo(_transType)
    End Function

#End Region


#End Region

#Region "Interface Implementations"

    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Reference text for document links, keeping inner spaces; e.g. "PO  000050" gives "PO#PO
        ' 000050".
        Return "PO#" & Me._orderRef
    End Function

    Public Function My_Get_TransType() As String Implements IDocLink.Get_TransType
        Return "PO"
    End Function

#End Region

#Region "Recalculate"

    Public Sub RecalculateOrderValue()
        ' Sums line value and purchase quantity over all lines and rounds each with RoundBV; e.g.
        ' lines worth 10.50 and 4.25 give an order value of 14.75, and no lines give 0.
        Dim aSum = Aggregate line In Me.Lines Into Val = Sum(line.SLineVal), Qty = Sum(line.SPurchQty)
        _orderVal.Text = aSum.Val.RoundBV
        _orderQty.Text = aSum.Qty.RoundBV

    End Sub

    ''' <summary>
    ''' SavePO calls this on the saved object; only Issued orders whose type updates stock or only
    ''' order balances pass their lines to POLine.UpdateOrderBalance.
    ''' </summary>
    Private Sub UpdateOrderBalance()


        Try
            If Me.Status = POHStatus.Issued AndAlso (Me.TransTypeInfo.UpdateStock OrElse Me.TransTypeInfo.UpdateOnlyOrderBal) Then
                For Each line As POLine In Me.Lines
                    line.UpdateOrderBalance()
                Next
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a failed balance update does not make SavePO
            ' throw after the order was written.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls each line's UpdatePurchasePrice; SavePO runs it before the save is written.
    ''' </summary>
    Private Sub UpdatePurchPrice()
        For Each aLine As POLine In Me.Lines()
            aLine.UpdatePurchasePrice()
        Next
    End Sub

#End Region

#Region "Xml"

    ''' <summary>
    ''' Flattens the header into one row element whose attributes carry the field values, with dates
    ''' converted by ToSunDate and SmartFloats given as floats; lines are not included. IXML reaches
    ''' it through My_ToXMLRow.
    ''' </summary>
    Friend Function ToXMLRow() As XElement

        Dim xlayout As XElement = _
            <row
                _orderRef=<%= _orderRef %>
                _orderCd=<%= _orderCd %>
                _orderDate=<%= _orderDate.Date.ToSunDate %>
                _orderPrd=<%= _orderPrd.toSunPeriod %>
                _orderQty=<%= _orderQty.Float %>
                _orderVal=<%= _orderVal.Float %>
                _secondRef=<%= _secondRef %>
                _status=<%= _status %>
                _suppCode=<%= _suppCode %>
                _transType=<%= _transType %>
                _ackDate=<%= _ackDate.Date.ToSunDate %>
                _ackRef=<%= _ackRef %>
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
                _comments=<%= _comments %>
                _delAdd=<%= _delAdd %>
                _delDate=<%= _delDate.Date.ToSunDate %>
                _exSuppCode1=<%= _exSuppCode1 %>
                _exSuppCode2=<%= _exSuppCode2 %>
                _insExtDesc1=<%= _exText1 %>
                _exText2=<%= _exText2 %>
                _exText3=<%= _exText3 %>
                _exText4=<%= _exText4 %>
                _exText5=<%= _exText5 %>
                _exText6=<%= _exText6 %>
                _exText7=<%= _exText7 %>
                _exVal1=<%= _exVal1 %>
                _exVal2=<%= _exVal2 %>
                _exVal3=<%= _exVal3 %>
                _grnInd=<%= _grnInd %>
                _issueDate=<%= _issueDate.Date.ToSunDate %>
                _idReleased=<%= _idReleased %>
            />

        Return xlayout
    End Function

    Private Function My_ToXMLRow() As System.Xml.Linq.XElement Implements IXML.ToXMLRow
        Return Me.ToXMLRow
    End Function


#End Region

#Region "Locking"

    ''' <summary>
    ''' True only when the row is marked "L" and the owner, compared case-insensitively, is not the
    ''' current user; otherwise the function ends without Return and yields False, Boolean's
    ''' default, so the current user's own lock reads as unlocked.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        If _voidStatus.Equals("L") AndAlso Not isLockedBy.Equals(Context.CurrentUserCode, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        'EXT_TEXT7 contains the user who locked me
        Dim x = _exText7.Trim
        ' LockMe writes "N/A" when another user's lock was found without learning who; the
        ' localised "other user" replaces it for display.
        If x = "N/A" Then
            Return SatResourceProxy.ResStr("other user")
        Else
            Return _exText7.Trim
        End If
    End Function

    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        ' Reports any lock, including the current user's own, unlike isLocked.
        Return _voidStatus = "L"
    End Function

    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return String.Format(SatResourceProxy.ResStr("This order is locked by {0}"), isLockedBy())
    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal, e.g. it's becomes
    ''' it''s; Nothing gives empty text. The quoted values in this class's hand-built SQL go through
    ''' it.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Tries to take the database lock on this order for the current user. Returns True when the
    ''' lock is taken and False when the row already carries another user's lock; either way the
    ''' local _voidStatus becomes "L". The lock lives in the row, so it outlasts this object until
    ''' UnlockPO or UnlockAllPOHoldByMe clears it.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        If isLockedBy() = Context.CurrentUserCode() AndAlso isLocked() Then
            'it is already locked by me
            Return True
        End If

        ' Locking targets the current entity's table, not _DTB.
        Dim pohTableName As String = String.Format("SPMFORD{0}", Context.CurrentBECode)

        Dim isLocks As Boolean

        ' The XML literal needs &lt;&gt; escaped, and the SQL text it yields contains <>. The
        ' count finds a lock on this order held by anyone other than the current user.
        Dim sql As String = <Script>
SELECT COUNT(*) FROM  <%= pohTableName %> WHERE [ORDER_REF] = '<%= SqlText(Me._orderRef) %>' AND [VOID_STATUS] = 'L' AND [EX_TEXT7] &lt;&gt; '<%= SqlText(Context.CurrentUserCode) %>'
                           </Script>.Value

        ' A count above zero means some other user holds the lock on this reference.
        isLocks = SQLCommander.GetScalarInteger(sql, "") > 0

        ' Local fields mirror the found lock, with "N/A" as owner because the query returned only
        ' a count.
        If isLocks Then
            Me._voidStatus = "L"
            Me._exText7 = "N/A"
            Return False
        Else
            ' Local fields are set first, then the row records the current user as owner; if no
            ' row has this reference yet, the update changes nothing in the database.
            Me._voidStatus = "L"
            Me._exText7 = Context.CurrentUserCode()

            sql = <Script>
UPDATE  <%= pohTableName %> SET [VOID_STATUS] = 'L',  EX_TEXT7 = '<%= SqlText(Context.CurrentUserCode) %>' WHERE [ORDER_REF] = '<%= SqlText(Me._orderRef) %>'
                          </Script>.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)

            Return True
        End If

    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        ' The header is treated as the whole family here, so locking it is all LockMyFamily does.
        Return Me.LockMe

    End Function


    ''' <summary>
    ''' Clears the lock on every order of the current entity whose EX_TEXT7 equals the current
    ''' user's code, resetting VOID_STATUS and EX_TEXT7 to empty.
    ''' </summary>
    Shared Sub UnlockAllPOHoldByMe()
        Dim sql As String
        sql = <Script>
UPDATE  SPMFORD<%= Context.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [EX_TEXT7] = '<%= SqlText(Context.CurrentUserCode) %>' 
                          </Script>.Value
        SQLCommander.RunInsertUpdate(sql, "", 0)
        Return
    End Sub

    ''' <summary>
    ''' Clears the lock on one order of the current entity, whoever holds it.
    ''' </summary>
    Shared Sub UnlockPO(ByVal pOrderRef As String)
        Dim sql As String
        sql = <Script>
UPDATE  SPMFORD<%= Context.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [ORDER_REF] = '<%= SqlText(pOrderRef) %>' 
                          </Script>.Value
        SQLCommander.RunInsertUpdate(sql, "", 0)
        Return
    End Sub

#End Region

#Region "Properties"

    Public Property OrderRef() As String
        Get
            Return _orderRef
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _orderRef.Equals(value) Then
                _orderRef = value
                ' Raises the join column name, "OrderRef", so the required rule registered on
                ' _joinCol is rechecked.
                PropertyHasChanged(_joinCol)
            End If
        End Set
    End Property

    Public ReadOnly Property OrderNo() As Integer
        Get
            ' The number part is the last run of digits, found by a right-to-left regex on the
            ' trimmed reference: "PO  000123" gives 123 and "A12B7" gives 7; with no digits the
            ' match is empty and "0" is passed to Nz as the fallback.
            Dim noText As String = Regex.Match(_orderRef.Trim, "[0-9]+", RegexOptions.RightToLeft).Value
            Return CInt(StrUtilities.Nz(noText, CStr(0)))
        End Get
    End Property

    Public Property SuppCode() As String
        Get
            Return _suppCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppCode.Equals(value) Then
                _suppCode = value
                PropertyHasChanged("SuppCode")
            End If
        End Set
    End Property

    Public Property OrderDate() As String
        Get
            Return _orderDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderDate.Equals(CObj(value)) Then
                _orderDate.Text = value
                PropertyHasChanged("OrderDate")
            End If
        End Set
    End Property

    Public Function GetOrderDate() As velvatix.Helper.SmartDate
        Return _orderDate
    End Function

    Public Property SecondRef() As String
        Get
            Return _secondRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SecondRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _secondRef.Equals(value) Then
                _secondRef = value
                PropertyHasChanged("SecondRef")
            End If
        End Set
    End Property

    Public Property Status() As POHStatus
        Get
            ' Parses the stored text with "0" as fallback and casts it to POHStatus; e.g. "03"
            ' reads as enum value 3.
            Return CType(CInt(StrUtilities.Nz(_status, CStr(0))), POHStatus)
        End Get
        Set(ByVal value As POHStatus)
            If Not _status.Equals(CObj(value)) Then
                ' Stored unpadded, e.g. "3"; AddInsertParameters pads it to two digits when
                ' writing.
                _status = CStr(CInt(value))
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    Public ReadOnly Property OrderCd() As String
        Get
            Return _orderCd
        End Get
    End Property

    Public Property TransType() As String
        Get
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

    Public Property DelAdd() As String
        Get
            Return _delAdd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DelAdd", True)
            If value Is Nothing Then value = String.Empty
            If Not _delAdd.Equals(value) Then
                _delAdd = value
                ' Setting a party code replaces the address text with that party's label and
                ' raises both DelAdd and DelAddress, so the DelAddress required rule and bound
                ' displays refresh together.
                _delAddAdhoc = NAInfoList.GetNAInfo(_delAdd).ToPrintableLabel
                PropertyHasChanged("DelAdd")
                PropertyHasChanged("DelAddress")
            End If
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comments", True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property

    Public Property AckRef() As String
        Get
            Return _ackRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AckRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _ackRef.Equals(value) Then
                _ackRef = value
                PropertyHasChanged("AckRef")
            End If
        End Set
    End Property

    Public Property AckDate() As String
        Get
            Return _ackDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AckDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _ackDate.Equals(CObj(value)) Then
                _ackDate.Text = value
                PropertyHasChanged("AckDate")
            End If
        End Set
    End Property

    Public Property DelDate() As String
        Get
            Return _delDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DelDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _delDate.Equals(CObj(value)) Then
                _delDate.Text = value
                PropertyHasChanged("DelDate")
            End If
        End Set
    End Property

    Public Property DelAdvisd() As Boolean
        Get
            ' Case-insensitive "Y" is true; the setter writes "Y" or empty and raises a change
            ' only when the Boolean value flips.
            Return _delAdvisd.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not DelAdvisd = value Then
                If value Then
                    _delAdvisd = "Y"
                Else
                    _delAdvisd = String.Empty
                End If
                PropertyHasChanged("DelAdvisd")
            End If
        End Set
    End Property

    Public Property OrderVal() As String
        Get
            Return _orderVal.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderVal", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderVal.Equals(CObj(value)) Then
                _orderVal.Text = value
                PropertyHasChanged("OrderVal")
            End If
        End Set
    End Property

    Public Property OrderQty() As String
        Get
            Return _orderQty.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderQty.Equals(CObj(value)) Then
                _orderQty.Text = value
                PropertyHasChanged("OrderQty")
            End If
        End Set
    End Property

    Public Property OrderPrd() As String
        Get
            Return _orderPrd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderPrd", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderPrd.Equals(CObj(value)) Then
                _orderPrd.Text = value
                PropertyHasChanged("OrderPrd")
            End If
        End Set
    End Property

    Public ReadOnly Property LinkText() As String
        Get
            Return _linkText
        End Get
    End Property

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

    Public Property IssueDate() As String
        Get
            Return _issueDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IssueDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _issueDate.Equals(CObj(value)) Then
                _issueDate.Text = value
                PropertyHasChanged("IssueDate")
            End If
        End Set
    End Property

    Public ReadOnly Property GrnInd() As String
        Get
            Return _grnInd
        End Get
    End Property

    Public Property IdReleased() As String
        Get
            Return _idReleased
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IdReleased", True)
            If value Is Nothing Then value = String.Empty
            If Not _idReleased.Equals(value) Then
                _idReleased = value
                PropertyHasChanged("IdReleased")
            End If
        End Set
    End Property

    Public ReadOnly Property PostUnappGrn() As String
        Get
            Return _postUnappGrn
        End Get
    End Property

    Public ReadOnly Property VoidStatus() As String
        Get
            Return _voidStatus
        End Get
    End Property

    Public Property ExSuppCode1() As String
        Get
            Return _exSuppCode1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExSuppCode1", True)
            If value Is Nothing Then value = String.Empty
            If Not _exSuppCode1.Equals(value) Then
                _exSuppCode1 = value
                PropertyHasChanged("ExSuppCode1")
            End If
        End Set
    End Property

    Public Property ExSuppCode2() As String
        Get
            Return _exSuppCode2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExSuppCode2", True)
            If value Is Nothing Then value = String.Empty
            If Not _exSuppCode2.Equals(value) Then
                _exSuppCode2 = value
                PropertyHasChanged("ExSuppCode2")
            End If
        End Set
    End Property

    Public Property ExText1() As String
        Get
            Return _exText1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText1", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText1.Equals(value) Then
                _exText1 = value
                PropertyHasChanged("ExText1")
            End If
        End Set
    End Property

    Public Property ExText2() As String
        Get
            Return _exText2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText2", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText2.Equals(value) Then
                _exText2 = value
                PropertyHasChanged("ExText2")
            End If
        End Set
    End Property

    Public Property ExText3() As String
        Get
            Return _exText3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText3", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText3.Equals(value) Then
                _exText3 = value
                PropertyHasChanged("ExText3")
            End If
        End Set
    End Property

    Public Property ExText4() As String
        Get
            Return _exText4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText4", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText4.Equals(value) Then
                _exText4 = value
                PropertyHasChanged("ExText4")
            End If
        End Set
    End Property

    Public Property ExText5() As String
        Get
            Return _exText5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText5", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText5.Equals(value) Then
                _exText5 = value
                PropertyHasChanged("ExText5")
            End If
        End Set
    End Property

    Public Property ExText6() As String
        Get
            Return _exText6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText6", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText6.Equals(value) Then
                _exText6 = value
                PropertyHasChanged("ExText6")
            End If
        End Set
    End Property

    Public Property ExText7() As String
        Get
            Return _exText7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExText7", True)
            If value Is Nothing Then value = String.Empty
            If Not _exText7.Equals(value) Then
                _exText7 = value
                PropertyHasChanged("ExText7")
            End If
        End Set
    End Property

    Public Property ExVal1() As Decimal
        Get
            Return _exVal1
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ExVal1", True)
            If Not _exVal1.Equals(value) Then
                _exVal1 = value
                PropertyHasChanged("ExVal1")
            End If
        End Set
    End Property

    Public Property ExVal2() As Decimal
        Get
            Return _exVal2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ExVal2", True)
            If Not _exVal2.Equals(value) Then
                _exVal2 = value
                PropertyHasChanged("ExVal2")
            End If
        End Set
    End Property

    Public Property ExVal3() As Decimal
        Get
            Return _exVal3
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ExVal3", True)
            If Not _exVal3.Equals(value) Then
                _exVal3 = value
                PropertyHasChanged("ExVal3")
            End If
        End Set
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' Identity used by CSLA for equality: _join and the reference joined by an underscore,
        ' e.g. "X_PO  000050"; an empty _join gives "_PO  000050".
        Return String.Format("{0}_{1}", _join, _orderRef)
    End Function

    ''' <summary>
    ''' Orders by reference: both sides are trimmed and compared with VB string operators, and the
    ''' argument is turned into text with ToString, so any object whose string form matches compares
    ''' equal.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim idText As String = IDObject.ToString
        Dim id As String = idText.Trim
        If _orderRef.Trim < id Then
            Return -1
        ElseIf _orderRef.Trim > id Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Rule for each analysis field M0 to M9: passes when the transaction type does not need that
    ''' category on the header; otherwise CATMInfoList must find a live code for it.
    ''' </summary>
    Private Shared Function MValidator(Of T As POH, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim aPOH As POH = Target
        Dim category As String = e.AnalysisCategory
        If Not aPOH.TransTypeInfo.NeedMInHeader(category) Then
            Return True
        Else
            Return CATMInfoList.ContainsLiveCode(Target, e)
        End If
    End Function

    ''' <summary>
    ''' Rules every header gets whatever the schema says; priority 0 checks presence, and the
    ''' transaction type's existence check sits at priority 1 so it runs after the required check.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TransType", 0)
        Me.ValidationRules.AddRule(AddressOf PDInfoList.ContainsCode, "TransType", 1)

        Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _joinCol, 0)

        Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "DelAddress", 0)
        ' A DelAdd change also rechecks the DelAddress required rule.
        Me.ValidationRules.AddDependantProperty("DelAdd", "DelAddress")

        ' One MValidator registration per analysis field, each naming the property and its
        ' category code.
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM0", "M0"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM1", "M1"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM2", "M2"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM3", "M3"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM4", "M4"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM5", "M5"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM6", "M6"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM7", "M7"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM8", "M8"))
        Me.ValidationRules.AddRule(Of POH, AnalRuleArg)(AddressOf Me.MValidator, New AnalRuleArg("AnalM9", "M9"))

    End Sub


    ''' <summary>
    ''' Adds the common rules, then rules per field from ClassSchema: required at priority 0, regex
    ''' at 1 and code lookups at 2, then the base class rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each aField In ClassSchema(Of POH)._fieldList

            If aField.Required Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, aField.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(aField.RegexPattern) Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs(aField.FieldName, aField.RegexPattern), 1)
            End If

            Dim aCatMap As CATMAPInfo = Nothing
            ' Analysis fields M0 to M9 skip the CATMAP branch because MValidator covers them;
            ' other mapped fields need a live lookup code, SuppCode must be a known supplier, and
            ' DelAdd, ExSuppCode1 and ExSuppCode2 must be known party codes.
            If Not aField.FieldName.MatchesRegExp("^AnalM[0-9]$", True) AndAlso CATMAPInfoList.ContainsCode(aField.FieldName, aCatMap) Then
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, aField.FieldName, 2)
            ElseIf aField.FieldName.MatchesRegExp("^SuppCode$", True) Then
                Me.ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, aField.FieldName, 2)
            ElseIf aField.FieldName.MatchesRegExp("^DelAdd$|^ExSuppCode[12]$", True) Then     'party codes
                Me.ValidationRules.AddRule(AddressOf NAInfoList.ContainsCode, aField.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Builds an order with only the transaction type set, bypassing DataPortal_Create, so no
    ''' PDInfo defaults are applied and no rules are checked.
    ''' </summary>
    Shared Function BlankPOH(ByVal pTransType As String) As POH
        Dim res As New POH
        res._transType = pTransType
        Return res
    End Function

    ''' <summary>
    ''' Creates a new order only for a known transaction type that allows order entry; the empty
    ''' PDInfo stands until ContainsCode finds the code.
    ''' </summary>
    Public Shared Function NewPOH(ByVal pTransType As String) As POH
        Dim aPDInfo As PDInfo = PDInfo.EmptyPDInfo("")
        If PDInfoList.ContainsCode(pTransType, aPDInfo) Then
            If aPDInfo.OrdEntry Then
                Dim criteria As New Criteria
                criteria._transType = pTransType
                Return DataPortal.Create(Of POH)(criteria)
            End If
        End If

        ' Reached for unknown types or types without order entry; BlankPOH is returned only if
        ' BusinessRuleStop returns instead of throwing.
        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Transaction type {0} doesn't support Order Entry"), pTransType)
        Return BlankPOH(pTransType)
    End Function

    ''' <summary>
    ''' Same creation path as NewPOH but without its type and order-entry check.
    ''' </summary>
    Public Shared Function NewDummyPOH(ByVal pTransType As String) As POH
        Dim criteria As New Criteria
        criteria._transType = pTransType
        Return DataPortal.Create(Of POH)(criteria)        'create a dummy one in empty database
    End Function

    ''' <summary>
    ''' Fetches by reference through DataPortal_Fetch; the reference is passed as given, so prefix
    ''' and inner spaces must match the stored text.
    ''' </summary>
    Public Shared Function GetPOH(ByVal pOrderRef As String) As POH

        Dim Criteria As New Criteria
        Criteria._orderRef = pOrderRef
        Return DataPortal.Fetch(Of POH)(Criteria)

    End Function

    ''' <summary>
    ''' Goes to DataPortal_Delete, which only logs a message; no rows are removed.
    ''' </summary>
    Public Shared Sub DeletePOH(ByVal pOrderRef As String)
        Dim criteria As New Criteria
        criteria._orderRef = pOrderRef
        DataPortal.Delete(criteria)
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Stops the save when the order's entity code differs from the current one, since insert and
    ''' update build their procedure names from _DTB.
    ''' </summary>
    Private Sub Check_SavingTarget()
        If Not Me._DTB.Equals(Context.CurrentBECode) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("PO# {0} is created for Business Entity {1}. You can not save it to {2}"), _orderRef, _DTB, Context.CurrentBECode)
        End If

    End Sub

    ''' <summary>
    ''' Save entry point, and the step order matters: rules are rechecked, unchanged or invalid
    ''' orders are refused with ValidationException, the reference is assigned or checked for
    ''' duplicates, line prices are updated, cached lists are invalidated, and only then is the
    ''' object written. Callers must continue with the returned object, which is the one CSLA's Save
    ''' hands back.
    ''' </summary>
    Public Function SavePO() As POH
        Me.Check_SavingTarget()
        Me.ValidationRules.CheckRules()

        'in case the this object is not valid, an exception will be throw, calling programme should check object validity (AKA broken rules) before call me

        'this object is valid, it has passed all broken rule test, no rule is broken now
        If Not Me.IsDirty Then
            Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        ' CSLA's IsSavable needs at least valid and dirty; the message lists header and line rules
        ' through BrokenRulesMsg.
        If Not Me.IsSavable Then
            Dim sb As New Text.StringBuilder
            sb.AppendFormat(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("POH"))
            sb.Append(Environment.NewLine)
            sb.Append(BrokenRulesMsg)
            Throw New Csla.Validation.ValidationException(sb.ToString)

        End If


        ' Auto numbering takes the next number, stores that number plus one in POBD, then puts the
        ' prefix in front, fitted by FitRight to four characters with space filler, so the number
        ' starts at character 5 as GetNextOrderRef expects.
        If _orderRef = AutoReference Then
            Me.GetNextOrderRef()
            Me.UpdateNextOrderRef()
            _orderRef = StrUtilities.FitRight(Me._poPrefix, 4, " "c) & _orderRef
        ElseIf Me.IsNew AndAlso Exists(_orderRef, "") Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Order Reference {0} already exists."), _orderRef)
        End If

        ' Line flags are set before prices are updated and the save is written.
        Me.Prepare_NewLines_BeforeSaving()

        Me.UpdatePurchPrice()
        'Invalidate cache for the combo box
        POHInfoList.InvalidateCache()

        Dim aPOH As POH
        Me.ApplyEdit()
        ' Runs DataPortal_Insert or DataPortal_Update depending on IsNew and returns the saved
        ' object.
        aPOH = MyBase.Save()

        'Remember to call ApplyEdit before Save, otherwise, an exception will be thorwed "apply edit before save"
        'Update order balance for all lines
        'some changes by UpdateOrderBalance may cancel the edit stage by cancelEdit()
        'so, don't apply edit afterward
        aPOH.UpdateOrderBalance()
        ' The returned object is the saved one, with order balances already updated on it.
        Return aPOH
    End Function


#End Region

#Region "Create"

    ''' <summary>
    ''' Runs on the client; fills defaults from the transaction type's PDInfo and checks rules so a
    ''' new order shows its broken rules at once.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _transType = criteria._transType

        Dim aPDInfo As PDInfo = TransTypeInfo()

        _orderCd = aPDInfo.D_C
        ' Status "00" parses to enum value 0.
        _status = String.Format("{0:00}", 0)
        ' "Y" when the type's Grn setting is on, otherwise empty.
        _grnInd = If(aPDInfo.Grn, "Y", String.Empty)
        _orderPrd.Text = SmartPeriod.CurrentPeriod.DBValue
        _poPrefix = aPDInfo.PoPrefix

        'if the POH posts unapproved GRN ready for LIHC
        _postUnappGrn = If(String.IsNullOrEmpty(aPDInfo.LiUnapprInv), "", "Y")
        'Manual reference
        If Not aPDInfo.ManualRef OrElse aPDInfo.InvEntry Then
            ' Types without manual reference, and types with invoice entry even when manual, get
            ' the placeholder; other types leave the reference for the user to fill.
            _orderRef = AutoReference
        End If

        ValidationRules.CheckRules()
    End Sub

#End Region

#Region "Fetch"

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' One ConnectionManager connection serves the whole fetch, so the header, address and line
        ' queries share it.
        Using cn As ConnectionManager = ConnectionManager.GetManager
            ExecuteFetch(cn.Connection, criteria)
        End Using
    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)

        'select sql script is embeded here because linq SQL doe not work well with metadata, though it is much handy
        'these may be generated from CSLAGen in the future.
        Dim fetchSQL As String = <Script>SELECT * FROM SPMFORD<%= _DTB %> WHERE ORDER_REF = @ORDER_REF</Script>.Value

        ' The ad hoc address is keyed by entity, table "ADP" and order reference, matching what
        ' InsertUpdateAdhocAddress writes.
        Dim deliveryAddressSQL As String = <Script>SELECT [PSM_DATA] FROM velvatix_RFMSC WHERE [VELVATIX_DB]='<%= _DTB %>' AND [VELVATIX_TB] = 'ADP' AND KEY_FIELDS = @ORDER_REF</Script>.Value

        Dim fetchChildrenSQL As String = _
        <Script> SELECT * FROM SPMFDET<%= _DTB %> WHERE TRANS_REF = @ORDER_REF ORDER BY [TRANS_LINE]</Script>.Value

        'fetch order here
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.Text
            ' A Nothing reference becomes empty text so the parameter always has a value.
            cm.Parameters.AddWithValue("@ORDER_REF", If(criteria._orderRef, String.Empty))
            cm.CommandText = fetchSQL.Trim
            Using dr As New SafeDataReader(cm.ExecuteReader)
                dr.Read()
                FetchObject(dr)
            End Using

            ' The ad hoc text is read only when no DelAdd party code was stored, the same
            ' condition under which it is saved.
            If String.IsNullOrEmpty(_delAdd) Then
                'RFMSC contains adhoc delivery address
                cm.CommandText = deliveryAddressSQL.Trim
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        _delAddAdhoc = dr.GetString("PSM_DATA").TrimEnd
                    End If
                End Using
            End If

            ' Lines arrive ordered by TRANS_LINE, so POLines receives them in line order.
            cm.CommandText = fetchChildrenSQL.Trim
            Using dr As New SafeDataReader(cm.ExecuteReader)
                FetchChildren(dr)
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Copies the header row into fields; text columns are trimmed, but the reference only at its
    ''' end so any leading filler from the prefix stays. Dates and period are read as integers,
    ''' amounts as decimals.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _orderRef = dr.GetString("ORDER_REF").TrimEnd
        _suppCode = dr.GetString("SUPP_CODE").Trim
        _orderDate.Text = dr.GetInt32("ORDER_DATE")
        _secondRef = dr.GetString("SECOND_REF").Trim
        _status = dr.GetString("STATUS").Trim
        _orderCd = dr.GetString("ORDER_CD").Trim
        _transType = dr.GetString("TRANS_TYPE").Trim
        _delAdd = dr.GetString("DEL_ADD").Trim
        _comments = dr.GetString("COMMENTS").Trim
        _ackRef = dr.GetString("ACK_REF").Trim
        _ackDate.Text = dr.GetInt32("ACK_DATE")
        _delDate.Text = dr.GetInt32("DEL_DATE")
        _delAdvisd = dr.GetString("DEL_ADVISD").Trim
        _orderVal.Text = dr.GetDecimal("ORDER_VAL")
        _orderQty.Text = dr.GetDecimal("ORDER_QTY")
        _orderPrd.Text = dr.GetInt32("ORDER_PRD")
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
        _issueDate.Text = dr.GetInt32("ISSUE_DATE")
        _grnInd = dr.GetString("GRN_IND").Trim
        _idReleased = dr.GetString("ID_RELEASED").Trim
        _postUnappGrn = dr.GetString("POST_UNAPP_GRN").Trim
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
        _exVal1 = dr.GetDecimal("EX_VAL1")
        _exVal2 = dr.GetDecimal("EX_VAL2")
        _exVal3 = dr.GetDecimal("EX_VAL3")
    End Sub

    Private Sub FetchChildren(ByVal dr As SafeDataReader)
        ' Replaces any lazily created list with the lines read from the reader, parented to this
        ' header.
        _lines = POLines.GetPOLines(dr, Me)
    End Sub

#End Region

#Region "Insert"

    ''' <summary>
    ''' Writes the header with the entity's insert procedure, then the ad hoc address, then the
    ''' lines, all on the same ConnectionManager connection; the address follows the header so it is
    ''' keyed by the final reference.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_SPMFORD{0}_Insert", _DTB)
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()

                Me.InsertUpdateAdhocAddress(cn.Connection)

                UpdateChildren(cn.Connection)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Shared by insert and update, so both procedures get the same parameter set and a new column
    ''' is added once here. Text is trimmed, the reference only at its end, and status padded to two
    ''' digits.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@ORDER_REF", _orderRef.TrimEnd)
        cm.Parameters.AddWithValue("@SUPP_CODE", _suppCode.Trim)
        cm.Parameters.AddWithValue("@ORDER_DATE", _orderDate.DBValue)
        cm.Parameters.AddWithValue("@SECOND_REF", _secondRef.Trim)
        cm.Parameters.AddWithValue("@STATUS", String.Format("{0:00}", CInt(Me.Status)))
        cm.Parameters.AddWithValue("@ORDER_CD", _orderCd.Trim)
        cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
        cm.Parameters.AddWithValue("@DEL_ADD", _delAdd.Trim)
        cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim)
        cm.Parameters.AddWithValue("@ACK_REF", _ackRef.Trim)
        cm.Parameters.AddWithValue("@ACK_DATE", _ackDate.DBValue)
        cm.Parameters.AddWithValue("@DEL_DATE", _delDate.DBValue)
        cm.Parameters.AddWithValue("@DEL_ADVISD", _delAdvisd.Trim)
        cm.Parameters.AddWithValue("@ORDER_VAL", _orderVal.DBValue)
        cm.Parameters.AddWithValue("@ORDER_QTY", _orderQty.DBValue)
        cm.Parameters.AddWithValue("@ORDER_PRD", _orderPrd.DBValue)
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
        cm.Parameters.AddWithValue("@ISSUE_DATE", _issueDate.DBValue)
        cm.Parameters.AddWithValue("@GRN_IND", _grnInd.Trim)
        cm.Parameters.AddWithValue("@ID_RELEASED", _idReleased.Trim)
        cm.Parameters.AddWithValue("@POST_UNAPP_GRN", _postUnappGrn.Trim)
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
    End Sub


#End Region

#Region "Update"

    Private Sub InsertUpdateAdhocAddress(ByVal cn As SqlClient.SqlConnection)
        ' The ad hoc address is written only when there is no DEL_ADD code and the text is not
        ' empty. It goes to velvatix_RFMSC under table "ADP", keyed by the order reference. This
        ' runs after the header is written, so the key is the final reference.
        If Not String.IsNullOrEmpty(_delAdd) OrElse String.IsNullOrEmpty(_delAddAdhoc) Then
            Return
        End If

        ' The same procedure inserts or updates the address row; LOOKUP repeats the reference used
        ' as key.
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_RFMSC_InsertUpdate"
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB.Trim)
            cm.Parameters.AddWithValue("@VELVATIX_TB", "ADP")
            cm.Parameters.AddWithValue("@KEY_FIELDS", _orderRef.TrimEnd)
            cm.Parameters.AddWithValue("@LOOKUP", _orderRef.TrimEnd)
            ' The row is stamped with today's date in ToSunDate form.
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@PSM_DATA", _delAddAdhoc.TrimEnd)
            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Same sequence as DataPortal_Insert with the update procedure; the ad hoc address is
    ''' rewritten under the current reference.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_SPMFORD{0}_Update", _DTB)
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()

                Me.InsertUpdateAdhocAddress(cn.Connection)


                UpdateChildren(cn.Connection)
            End Using
        End Using
    End Sub

    Private Sub UpdateChildren(ByVal cn As SqlClient.SqlConnection)
        ' Hands the connection and this header to the lines so they save on the header's
        ' connection.
        _lines.Update(cn, Me)
    End Sub

#End Region

#Region "Delete"

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deleting through the object also ends in DataPortal_Delete.
        DataPortal_Delete(New Criteria With {._orderRef = _orderRef})
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' Only logs the message; neither the header nor its lines are deleted.
        TextLogger.Log("Delete Purchase order is not allowed")
        Return
    End Sub


#End Region

    ''' <summary>
    ''' True when a row with exactly this reference exists in the given entity's order table; an
    ''' empty entity code means the current entity.
    ''' </summary>
    Shared Function Exists(ByVal pOrderRef As String, Optional ByVal pDTB As String = "") As Boolean
        If String.IsNullOrEmpty(pDTB) Then pDTB = Context.CurrentBECode

        Dim sql As String = <Script>
                             SELECT COUNT(*) FROM SPMFORD<%= pDTB %> WHERE ORDER_REF = '<%= SqlText(pOrderRef) %>'
                          </Script>.Value

        Dim ct As Integer = SQLCommander.GetScalarInteger(sql, "")
        Return ct > 0
    End Function

#Region "Import"

    ''' <summary>
    ''' Reads header ranges "H" and detail ranges "D" from the workbook and hands both tables to
    ''' ImportFromDataTable.
    ''' </summary>
    Shared Function ImportFromExcelFile(ByVal FileName As String) As POHList
        Dim reader As New ExcelReader(FileName)
        Dim header As DataTable = reader.ReadMappingRanges("H")
        Dim detail As DataTable = reader.ReadMappingRanges("D")

        Return ImportFromDataTable(header, detail)

    End Function
    ''' <summary>
    ''' Logs both tables, checks their join with CheckJoin, builds headers keyed by the OrderRef
    ''' join value, attaches each header's detail rows by that key, and returns the headers as a
    ''' list in the dictionary's enumeration order.
    ''' </summary>
    Shared Function ImportFromDataTable(ByVal header As DataTable, ByVal detail As DataTable) As POHList
        TextLogger.Debug("Importing to PO Header table:")
        TextLogger.Debug(header)

        TextLogger.Debug("Importing to PO Detail table:")
        TextLogger.Debug(detail)

        CheckJoin(header, detail)

        Dim aList As New POHList
        Dim aPOHs As Dictionary(Of String, POH) = header.Build_POHs(_joinCol)
        For Each aPOH As KeyValuePair(Of String, POH) In aPOHs
            aPOH.Value.ImportDetailTable(detail, aPOH.Key)
        Next
        For Each aPOH As KeyValuePair(Of String, POH) In aPOHs
            aList.Add(aPOH.Value)
        Next
        Return aList
    End Function

#End Region

#Region "Criteria"

    ''' <summary>
    ''' Carries the transaction type for Create or the reference for Fetch and Delete; both fields
    ''' start as empty text rather than Nothing.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _transType As String = String.Empty
        Public _orderRef As String = String.Empty
    End Class

#End Region

End Class
End Namespace
