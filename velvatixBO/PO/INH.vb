' Implements a CSLA business object for an invoice header and its invoice lines, covering invoices
' matched against purchase-order lines and invoices entered directly. For matching, the shared
' generators group the selected PO lines by order reference, and each order goes through
' GenerateINH, DoMatching and SaveINVMatching. Direct entry starts from NewINHByType and is saved
' through SaveINVEntry, which first raises a dummy PO. Both save paths swap the "[AUTO]"
' placeholder reference for the next numeric reference before the data portal insert, because the
' insert converts the reference to a number. Row locks live in the VOID_STATUS and EX_TEXT7
' columns of the SPMFINV table, and persistence goes through per-entity stored procedures whose
' names end with _DTB.
Option Explicit On
Imports System.Data.SqlClient
Imports Csla.Data
Imports System.Text
Imports velvatix.Helper.FSOProcess
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA
Imports velvatix.Helper


Namespace PO

    <Serializable()> _
    Partial Public Class INH
        Inherits Csla.BusinessBase(Of INH)
        Implements IDocLink
        Implements ILockable
        Implements IGenPartObject
        Implements IComparable

#Region "Private members"

        ''' <summary>
        ''' Placeholder reference for an invoice that has not been saved. LockMe skips locking while
        ''' the reference equals this value, and both save methods replace it with the next number
        ''' from GetNextINVRef. DataPortal_Create also stores it in _orderRef for direct entries,
        ''' and SaveINVEntry reads that to decide whether a dummy PO is needed.
        ''' </summary>
        Private Const AutoInvRef As String = "[AUTO]"

        ''' <summary>
        ''' Backing store for Lines. It stays Nothing until Lines is first read or FetchChildren
        ''' loads it from SPMFDET rows.
        ''' </summary>
        Private _lines As INVLines
        Friend _DTB As String ' DTB is set directly by SQL statement -> could not be private
        ''' <summary>
        ''' Holds "[AUTO]" until a save assigns a zero-padded ten-digit number. AddInsertParameters
        ''' converts it with CInt, so it must be numeric by the time the data portal writes the row.
        ''' </summary>
        Private _invRef As String
        Private _suppCode As String
        Private _invDate As SmartDate
        Private _suppInvRef As String
        ''' <summary>
        ''' Status is kept as text. DataPortal_Create writes "00", and the Status property converts
        ''' the text to INHStatus.
        ''' </summary>
        Private _status As String
        Private _invCd As String
        Private _transType As String
        Private _comments As String
        Private _payDate As SmartDate
        ''' <summary>
        ''' Matched totals are written by Recalculate_MatchingValue. When balancing is switched on,
        ''' CloseINV compares them with _invQty and _invVal1.
        ''' </summary>
        Private _matchQty As SmartFloat
        Private _matchVal1 As SmartFloat
        ''' <summary>
        ''' Defaults to the current period in DataPortal_Create and is sent as DBValue on insert and
        ''' update.
        ''' </summary>
        Private _invPrd As SmartPeriod
        Private _invQty As SmartFloat
        Private _invVal1 As SmartFloat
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
        ''' <summary>
        ''' Copied from the PO in GenerateINH, or set to today's date for direct entries in
        ''' DataPortal_Create.
        ''' </summary>
        Private _orderDate As SmartDate
        ''' <summary>
        ''' "L" marks the row as locked. LockMe sets it, and UnlockINV and UnlockAllINVHoldByMe
        ''' clear it in the table.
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
        ''' Besides its ExText7 role, LockMe and isLockedBy use this field as the lock holder's user
        ''' code, or as "N/A" when the database shows another user holding the lock.
        ''' </summary>
        Private _exText7 As String
        Private _exVal1 As Decimal
        Private _exVal2 As Decimal
        Private _exVal3 As Decimal
        Private _matchVal2 As SmartFloat
        Private _matchVal3 As SmartFloat
        Private _matchVal4 As SmartFloat
        Private _invVal2 As SmartFloat
        Private _invVal3 As SmartFloat
        Private _invVal4 As SmartFloat
        ''' <summary>
        ''' Set to True only in the invoice-entry branch of DataPortal_Create; GenerateINH leaves it
        ''' False.
        ''' </summary>
        Public _isInvoiceEntry As Boolean
#End Region

#Region "Business Properties and Methods"

        Public ReadOnly Property Lines() As INVLines
            Get
                ' Creation is lazy, so reading IsValid, IsDirty or BrokenRulesMsg on a new object
                ' creates an empty line collection with this header as its parent.
                If _lines Is Nothing Then
                    _lines = INVLines.NewINVLines(Me)
                End If
                Return _lines
            End Get

        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' The header is valid only when its own rules and the rules of every line pass, so
                ' one bad line makes IsSavable false in both save methods.
                Return MyBase.IsValid AndAlso Lines.IsValid
            End Get
        End Property

        Public Overrides ReadOnly Property IsDirty() As Boolean
            Get
                ' A change to a line alone makes the header dirty. This lets SaveINVMatching
                ' proceed after DoMatching or ResetINVStatus even when no header field changed.
                Return MyBase.IsDirty OrElse Lines.IsDirty
            End Get
        End Property

        ''' <summary>
        ''' Builds the text appended to the INVALID message in both save paths. The header's broken
        ''' rules come first, then, for each invalid line, a localized heading with its TransLine
        ''' followed by that line's broken rules prefixed with "---- ". Returns an empty string when
        ''' everything is valid.
        ''' </summary>
        Public Function BrokenRulesMsg() As String

            If IsValid Then Return String.Empty
            Dim sb As New StringBuilder

            If Not IsValid Then
                sb.Append(BrokenRulesCollection.ToString())
                sb.AppendLine()


                ' Only invalid lines are reported; valid lines add nothing to the text.
                For Each l As POLine In Lines
                    If Not l.IsValid Then
                        sb.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), l.TransLine)
                        sb.AppendLine()

                        sb.AppendFormat("---- {0}", l.BrokenRulesCollection.ToString())
                        sb.AppendLine()
                    End If
                Next
            End If

            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Runs inside SaveINVMatching after the validity checks. SplitInvoiceValue is applied only
        ''' to lines flagged Is_Partial_Invoice that changed since the last save, so unchanged
        ''' partial lines are left alone.
        ''' </summary>
        Private Sub Process_Partial_Billing()
            Dim invLines As List(Of POLine) = (From line As POLine In Lines
                                Where line.Is_Partial_Invoice).ToList

            For Each l As POLine In invLines
                If l.IsDirty Then
                    l.SplitInvoiceValue()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Looks up the settings of this invoice's transaction type by _transType.
        ''' Check_SuppInvRef, MValidator and DataPortal_Create read InvEntry, NeedMInHeader and D_C
        ''' from the result.
        ''' </summary>
        Public Function TransTypeInfo() As PDInfo
            Return PDInfoList.GetPDInfo(_transType)
        End Function

        Public ReadOnly Property SuppAccountName As String
            Get
                ' Formats the supplier's account as code, dash, description; for example, code
                ' 4000 with description "Creditors" gives "4000-Creditors". GetSuppInfo is looked
                ' up twice.
                Return String.Format("{0}-{1}", GetSuppInfo.AccntCode, CAInfoList.GetDescription(GetSuppInfo.AccntCode))
            End Get
        End Property

#End Region

#Region "Create Matching Document"
        Public Shared Function GetINVConvertabilityReport(pList As IEnumerable(Of POLine), ByRef msg As String) As Integer
            Dim count As Integer = 0
            ' Group By OrderRef yields one group per distinct order reference, each holding its
            ' lines in input order.
            Dim linesbyPO = From line As POLine In pList
                            Group By line.OrderRef Into Group

            For Each grp In linesbyPO
                msg &= String.Format(SatResourceProxy.ResStr("..:|Checking PO# {0} |:.."), grp.OrderRef) & Environment.NewLine

                ' Counts the ready lines of this PO only; the PO counts toward the result when
                ' this count ends above zero.
                Dim INHLineCount = 0
                For i As Integer = 0 To grp.Group.Count - 1
                    Dim canMatch = POStateMachine.Is_POLine_Ready_For_INV(grp.Group(i))
                    If canMatch Then
                        msg &= String.Format(SatResourceProxy.ResStr("....Line {0} is ready for Invoice stage"), grp.Group(i).TransLine) & Environment.NewLine
                        INHLineCount += 1
                    Else
                        ' Each excluded line is reported together with its GrnStatus.
                        msg &= String.Format(SatResourceProxy.ResStr("....Line {0} will be excluded during Invoice matching.({1})"), grp.Group(i).TransLine, grp.Group(i).GrnStatus) & Environment.NewLine
                    End If
                Next

                If INHLineCount > 0 Then
                    count += 1

                    msg &= Environment.NewLine
                Else
                    msg &= String.Format(SatResourceProxy.ResStr("..:|PO# {0} will be excluded during Invoice Matching|:.."), grp.OrderRef) & Environment.NewLine & Environment.NewLine
                End If
            Next

            ' When nothing is ready, a localized verdict is placed in front of the detail already
            ' built, so msg starts with it.
            If count = 0 Then
                msg = SatResourceProxy.ResStr("Non of selected line(s) ready for Invoice Matching.") & Environment.NewLine & msg
            End If

            Return count

        End Function


        ''' <summary>
        ''' For each PO in the selection, creates and saves one matching invoice holding that PO's
        ''' ready lines, appends a message per PO, and returns the number of invoices saved. A PO
        ''' whose GenerateINH yields Nothing, or whose DoMatching copies no line, is reported as
        ''' empty and nothing is saved for it.
        ''' </summary>
        Public Shared Function GenerateINHs(pList As IEnumerable(Of POLine), ByRef msg As String) As Integer
            Dim count As Integer = 0

            Dim linesbyPO = From line As POLine In pList
                            Group By line.OrderRef Into Group

            For Each grp In linesbyPO
                msg &= String.Format(SatResourceProxy.ResStr("..:|Create Invoice Matching for PO# {0} |:.."), grp.OrderRef) & Environment.NewLine

                ' Goes through the PO fetch, the state check and the PO lock inside GenerateINH.
                Dim Inv As INH = INH.GenerateINH(grp.OrderRef)

                ' AndAlso keeps DoMatching from running on Nothing. DoMatching copies only lines
                ' whose TransRef equals the new invoice's OrderRef and that are ready for the
                ' invoice stage.
                If Inv IsNot Nothing AndAlso Inv.DoMatching(grp.Group) > 0 Then

                    ' The date is set to today, converted with ToSunDate, before saving, so the
                    ' required rule on InvDate is satisfied when IsSavable is checked.
                    Inv.InvDate = Today.ToSunDate

                    ' GetNextINVRef runs on this object before the data portal save, so Inv.InvRef
                    ' already holds the new number in the message below. The object returned by
                    ' SaveINVMatching is not used.
                    Inv.SaveINVMatching()

                    msg &= String.Format(SatResourceProxy.ResStr("....Invoice# {0} has been matched with PO# {1}"), Inv.InvRef, grp.OrderRef) & Environment.NewLine & Environment.NewLine

                    count += 1
                Else
                    msg &= String.Format(SatResourceProxy.ResStr("....Invoice matching with PO#{0} is empty"), grp.OrderRef) & Environment.NewLine & Environment.NewLine

                End If
            Next

            ' The summary goes in front of the per-PO detail; for example, two saved invoices put
            ' "{0} Invoice(s) generated" filled with 2 on the first line.
            If count = 0 Then
                msg = SatResourceProxy.ResStr("Non of selected line(s) ready for Invoice Matching.") & Environment.NewLine & msg
            Else
                msg = String.Format(SatResourceProxy.ResStr("{0} Invoice(s) generated"), count) & Environment.NewLine & msg
            End If

            Return count
        End Function

        Public Shared Function GenerateINH(pOrderRef As String) As INH
            ' Fetches the PO by reference and passes it to the POH overload.
            Dim InvPOH = POH.GetPOH(pOrderRef)
            Return GenerateINH(InvPOH)
        End Function

        ''' <summary>
        ''' Checks the PO through POStateMachine, locks it, then creates a new invoice through the
        ''' data portal with "[AUTO]" criteria. The PO's order reference, date, code, type, supplier
        ''' codes, extra fields and analysis codes are copied onto the invoice. Criteria._transType
        ''' stays empty here, so DataPortal_Create skips the invoice-entry defaults.
        ''' </summary>
        Public Shared Function GenerateINH(pPOH As POH) As INH
            POStateMachine.Check_If_PO_CanGenerateINH(pPOH)
            ' The PO lock must succeed before any invoice is created; otherwise BusinessRuleStop
            ' receives the PO's own locking message.
            If (pPOH.LockMe()) Then
                Dim newINH As INH = Csla.DataPortal.Create(Of INH)(New Criteria(AutoInvRef))
                With newINH
                    ._orderRef = pPOH.OrderRef
                    ' The order date is assigned through Text from the PO's DBValue.
                    ._orderDate.Text = pPOH.GetOrderDate.DBValue
                    ' The PO's OrderCd becomes the invoice's InvCd, the code DataPortal_Create
                    ' otherwise takes from D_C.
                    ._invCd = pPOH.OrderCd

                    ._transType = pPOH.TransType
                    ._suppCode = pPOH.SuppCode
                    ._exSuppCode1 = pPOH.ExSuppCode1
                    ._exSuppCode2 = pPOH.ExSuppCode2
                    ._exText1 = pPOH.ExText1
                    ._exText2 = pPOH.ExText2
                    ._exText3 = pPOH.ExText3
                    ._exText4 = pPOH.ExText4
                    ._exText5 = pPOH.ExText5
                    ._exText6 = pPOH.ExText6
                    ._exText7 = pPOH.ExText7
                    ._exVal1 = pPOH.ExVal1
                    ._exVal2 = pPOH.ExVal2
                    ._exVal3 = pPOH.ExVal3

                    ._analM0 = pPOH.AnalM0
                    ._analM1 = pPOH.AnalM1
                    ._analM2 = pPOH.AnalM2
                    ._analM3 = pPOH.AnalM3
                    ._analM4 = pPOH.AnalM4
                    ._analM5 = pPOH.AnalM5
                    ._analM6 = pPOH.AnalM6
                    ._analM7 = pPOH.AnalM7
                    ._analM8 = pPOH.AnalM8
                    ._analM9 = pPOH.AnalM9

                End With

                ' Rules run once here because the fields above were written directly, bypassing
                ' the setters that would check each property.
                newINH.ValidationRules.CheckRules()
                Return newINH
            Else
                BusinessRuleStop(pPOH.LockingMessage())
            End If
        End Function

        ''' <summary>
        ''' For each given line that is not already in Lines, whose TransRef equals this invoice's
        ''' OrderRef, and that Is_POLine_Ready_For_INV accepts, adds a clone made by CloneINVLine.
        ''' Returns the number of lines added. Check_If_INV_Is_Not_Close is run on this invoice
        ''' first.
        ''' </summary>
        Public Function DoMatching(pPOLines As IEnumerable(Of POLine)) As Integer
            POStateMachine.Check_If_INV_Is_Not_Close(Me)

            Dim copiedCount As Integer = 0

            For Each l As POLine In pPOLines
                'check if INH Header and also Order_Ref are satisfied  to INHLines
                'to avoid duplicate setting
                If Not Lines.Contains(l) AndAlso l.TransRef.Equals(OrderRef) Then
                    'check if PL Lines' Status 
                    If POStateMachine.Is_POLine_Ready_For_INV(l) Then
                        Dim newLiil As POLine = l.CloneINVLine
                        Lines.Add(newLiil)
                        copiedCount += 1
                    End If
                End If
            Next
            ' Rechecks the header and every line, because Check_SuppInvRef depends on line
            ' statuses and the new lines need their own rules run.
            CheckRules()

            Return copiedCount
        End Function

        ''' <summary>
        ''' Closes the invoice in the given period. It recomputes the matched totals, enforces the
        ''' balancing settings, lets POStateMachine.CloseINV act on the period, saves, and appends a
        ''' message. Example: with ValueBalancing on, MatchVal1 100 against InvVal1 95 reaches
        ''' BusinessRuleStop with both amounts in the message.
        ''' </summary>
        Public Sub CloseINV(pPeriod As String, ByRef msg As String)
            ' Must run before the comparisons so they use current line sums rather than the totals
            ' last saved.
            Recalculate_MatchingValue()


            If POBDInfo.GetBDInfo(False).ValueBalancing AndAlso (_matchVal1.Float <> _invVal1.Float) Then
                BusinessRuleStop(SatResourceProxy.ResStr("Total value matched ({0}) must equal invoice value ({1})"), MatchVal1, InvVal1)
            End If

            ' Quantities are compared the same way when QtyBalancing is on; both checks read
            ' POBDInfo.GetBDInfo(False).
            If POBDInfo.GetBDInfo(False).QtyBalancing AndAlso (_matchQty.Float <> _invQty.Float) Then
                BusinessRuleStop(SatResourceProxy.ResStr("Total Quantity matched ({0}) must equal invoice quantity ({1})"), MatchQty, InvQty)
            End If

            POStateMachine.CloseINV(pPeriod, Me)

            ' Saves after the state machine step, so its changes are written together with the
            ' recalculated totals.
            SaveINVMatching()
            msg &= String.Format(SatResourceProxy.ResStr("....Invoice# {0} has been closed"), _invRef) & Environment.NewLine

        End Sub

        ''' <summary>
        ''' Sets every line back to Match_H and saves; an invoice whose Status is Complete goes to
        ''' BusinessRuleStop instead.
        ''' </summary>
        Public Sub ResetINVStatus()

            If Status = INHStatus.Complete Then
                BusinessRuleStop("Can not reset status for completed invoice")
            Else
                For Each ln As POLine In Lines
                    ln.InvStatus = InvoiceLineStatus.Match_H
                Next

                SaveINVMatching()
            End If
        End Sub

        ''' <summary>
        ''' The next reference is the table's highest INV_REF plus one, padded to ten digits: a
        ''' maximum of 42 gives "0000000043". It reads the table named by _DTB, and both save
        ''' methods call it only while the reference is still "[AUTO]".
        ''' </summary>
        Public Sub GetNextINVRef()

            Dim SQLTxt As String = <Script>SELECT MAX(INV_REF) FROM SPMFINV<%= _DTB %></Script>.Value
            Dim seq As Integer = SQLCommander.GetScalarInteger(SQLTxt)
            _invRef = String.Format("{0:0000000000}", seq + 1)

        End Sub

#End Region

#Region "ICRNAble"

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Produces the document-link reference, e.g. "INV#0000000043"; an unsaved invoice
            ' gives "INV#[AUTO]".
            Return "INV#" & _invRef
        End Function

        Public Function IDocLink_Get_TransType() As String Implements IDocLink.Get_TransType
            Return "INV"
        End Function

#End Region

#Region "Sharer Situation"

        ''' <summary>
        ''' Quantity and value cross-checking is enabled only for a new invoice and only when at
        ''' least one balancing flag is set; saved invoices always get False.
        ''' </summary>
        Public Function Enable_QTY_VAL_CrossCheck() As Boolean
            If IsNew Then
                Dim BDInfo As POBDInfo = POBDInfo.GetBDInfo
                Return (BDInfo.QtyBalancing OrElse BDInfo.ValueBalancing)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Sums SPurchQty and InvoiceValue over all lines and writes the totals through the
        ''' MatchQty and MatchVal1 setters, which parse and round them with RoundBV. Example:
        ''' quantities 2 and 3 with values 10.50 and 4.50 give MatchQty 5 and MatchVal1 15; with no
        ''' lines both become 0.
        ''' </summary>
        Public Sub Recalculate_MatchingValue()
            'calculate the total value match and total qty match and write to the header 
            'before saving
            Dim vals = Aggregate line In Lines
                       Into Qty = Sum(line.SPurchQty), Val = Sum(line.InvoiceValue)

            MatchQty = vals.Qty
            MatchVal1 = vals.Val
        End Sub

#End Region

#Region "Locking"

        Public Function isLocked() As Boolean Implements ILockable.isLocked
            ' True when the loaded row is marked "L" and the holder returned by isLockedBy
            ' differs, ignoring case, from the current user. A lock held by the current user reads
            ' as unlocked.
            Return _voidStatus.Equals("L") AndAlso Not isLockedBy.Equals(Context.velvatixContext.CurrentUserCode(), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Returns the trimmed holder code from _exText7, or the localized "other user" when LockMe
        ''' stored "N/A" after finding another holder in the table.
        ''' </summary>
        Public Function isLockedBy() As String Implements ILockable.isLockedBy
            Dim lId As String = _exText7.Trim

            If lId = "N/A" Then
                Return SatResourceProxy.ResStr("other user")
            Else
                Return _exText7.Trim
            End If

        End Function

        Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedSomeWhereInFamily
            ' Uses the same test as isLocked.
            Return _voidStatus = "L" AndAlso Not isLockedBy.Equals(Context.velvatixContext.CurrentUserCode(), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function LockingMessage() As String Implements ILockable.LockingMessage
            ' For example, after a blocked LockMe this reads "This invoice is locked by other
            ' user".
            Return String.Format(SatResourceProxy.ResStr("This invoice is locked by {0}"), isLockedBy)
        End Function

        ''' <summary>
        ''' ADDING User locking
        ''' </summary>
        ''' <returns>True/False</returns>
        Public Function LockMe() As Boolean Implements ILockable.LockMe

            ' An unsaved invoice has no row to lock, so the call succeeds without touching the
            ' database.
            If String.IsNullOrEmpty(_invRef) OrElse _invRef.Equals(AutoInvRef) Then Return True

            If (isLockedBy() = Context.velvatixContext.CurrentUserCode) AndAlso isLocked() Then Return True

            Dim blLocked As Boolean
            Dim SQLText As String
            Dim strTblName As String

            ' The table name comes from the current entity code, not from _DTB.
            strTblName = String.Format("SPMFINV{0}", Context.velvatixContext.CurrentBECode())

            ' This looks for a lock on this invoice held by a different user. Values are
            ' quote-doubled for the SQL literals. The &lt;&gt; entity in the XML literal becomes
            ' the SQL <> operator once .Value is read.
            Dim lockingCheck As XElement = <Script>
SELECT COUNT(*) FROM  <%= strTblName %> WHERE [INV_REF] = '<%= Replace(_invRef, "'", "''") %>' AND [VOID_STATUS] = 'L' AND [EX_TEXT7] &lt;&gt; '<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>'
                           </Script>


            SQLText = lockingCheck.Value

            ' If another user holds the row, only the local fields are set, to "L" and "N/A", so
            ' isLocked and LockingMessage report the conflict; no update is sent.
            blLocked = (SQLCommander.GetScalarInteger(SQLText) > 0)
            If blLocked Then
                _voidStatus = "L"
                _exText7 = "N/A"
                Return False
            End If

            ' Otherwise the current user claims the lock locally, then writes the same two values
            ' to every row with this INV_REF.
            _voidStatus = "L"
            _exText7 = Context.velvatixContext.CurrentUserCode

            Dim lockingScript As XElement = <Script>
UPDATE  <%= strTblName %> SET [VOID_STATUS] = 'L',  EX_TEXT7 = '<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>' WHERE [INV_REF] = '<%= Replace(_invRef, "'", "''") %>'
                          </Script>
            SQLText = lockingScript.Value

            SQLCommander.RunInsertUpdate(SQLText)

            Return True
        End Function

        Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
            ' Locking the invoice row is the whole family lock for this object.
            Return LockMe()
        End Function

#End Region

#Region "Unlocking"

        ''' <summary>
        ''' Releases every invoice row in the current entity's table whose EX_TEXT7 equals the
        ''' current user code, clearing both VOID_STATUS and EX_TEXT7. Quote doubling turns a code
        ''' such as O'B into O''B inside the SQL literal.
        ''' </summary>
        Public Shared Sub UnlockAllINVHoldByMe()

            Dim SQLText As String

            Dim UnlockingScript As XElement = <Script>
UPDATE  SPMFINV<%= Context.velvatixContext.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [EX_TEXT7] = '<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>' 
                          </Script>
            SQLText = UnlockingScript.Value

            SQLCommander.RunInsertUpdate(SQLText)
        End Sub

        ''' <summary>
        ''' Clears the lock on the given invoice whoever holds it. Only the table row changes; an
        ''' object already loaded keeps its own VoidStatus and ExText7.
        ''' </summary>
        Public Shared Sub UnlockINV(ByVal pInvRef As String)
            Dim SQLText As String

            Dim UnlockingScript As XElement = <Script>
UPDATE  SPMFINV<%= Context.velvatixContext.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [INV_REF] = '<%= Replace(pInvRef, "'", "''") %>' 
                          </Script>
            SQLText = UnlockingScript.Value

            SQLCommander.RunInsertUpdate(SQLText)

        End Sub


#End Region

#Region "Business Methods"

#Region "Setters and getters"

        ''' <summary>
        ''' Marks InvRef as the key field for data-binding tools. With no setter, only
        ''' GetNextINVRef, DataPortal_Create and FetchObject change it.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property InvRef() As String
            Get
                Return _invRef
            End Get
        End Property

        Public Property SuppCode() As String
            Get
                Return _suppCode
            End Get
            Set(ByVal value As String)
                ' The setters in this region follow one pattern. CanWriteProperty with True checks
                ' write permission, Nothing becomes an empty string, and PropertyHasChanged runs
                ' only when the value differs, which marks the object dirty and rechecks that
                ' property's rules.
                CanWriteProperty("SuppCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _suppCode.Equals(value) Then
                    _suppCode = value
                    PropertyHasChanged("SuppCode")
                End If
            End Set
        End Property

        Public ReadOnly Property SuppAddress() As String
            Get
                ' Empty when no supplier code is set; otherwise returns the printable label of the
                ' supplier record from CLInfoList.
                If String.IsNullOrEmpty(_suppCode) Then
                    Return String.Empty
                Else
                    Return CLInfoList.GetCLInfo(_suppCode).ToPrintableLabel()
                End If
            End Get
        End Property


        Public Function GetSuppInfo() As CLInfo
            Return CLInfoList.GetCLInfo(_suppCode)
        End Function

        Public Property InvDate() As String
            Get
                Return _invDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvDate", True)
                If value Is Nothing Then value = String.Empty
                ' The incoming text is compared with the SmartDate and assigned through its Text
                ' parser; PayDate and OrderDate work the same way.
                If Not _invDate.Equals(value) Then
                    _invDate.Text = value
                    PropertyHasChanged("InvDate")
                End If
            End Set
        End Property

        Public Property SuppInvRef() As String
            Get
                Return _suppInvRef
            End Get
            Set(ByVal value As String)
                CanWriteProperty("SuppInvRef", True)
                If value Is Nothing Then value = String.Empty
                If Not _suppInvRef.Equals(value) Then
                    _suppInvRef = value
                    PropertyHasChanged("SuppInvRef")
                End If
            End Set
        End Property


        Public Property Status() As INHStatus
            Get
                ' The stored text is passed through StrUtilities.Nz with 0 and converted with
                ' CInt; the "00" written by DataPortal_Create reads as 0. The setter is Friend.
                Return CInt(StrUtilities.Nz(_status, 0))
            End Get
            Friend Set(ByVal value As INHStatus)
                If Status <> value Then
                    _status = CInt(value)
                    PropertyHasChanged("Status")
                End If
            End Set
        End Property

        Public Property InvCd() As String
            Get
                Return _invCd
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvCd", True)
                If value Is Nothing Then value = String.Empty
                If Not _invCd.Equals(value) Then
                    _invCd = value
                    PropertyHasChanged("InvCd")
                End If
            End Set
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

        Public Property PayDate() As String
            Get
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

        Public Property MatchQty() As String
            Get
                ' The getter formats the number with ToBusinessAmountStr. The setter parses the
                ' text into the SmartFloat and then rounds it with RoundBV, so the stored value is
                ' always rounded; MatchVal1, InvQty and InvVal1 behave the same.
                Return _matchQty.Float.ToBusinessAmountStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MatchQty", True)
                If value Is Nothing Then value = String.Empty
                If Not _matchQty.Equals(value) Then
                    _matchQty.Text = value
                    _matchQty.Float = _matchQty.Float.RoundBV
                    PropertyHasChanged("MatchQty")
                End If
            End Set
        End Property

        Public Property MatchVal1() As String
            Get
                Return _matchVal1.Float.ToBusinessAmountStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MatchVal1", True)
                If value Is Nothing Then value = String.Empty
                If Not _matchVal1.Equals(value) Then
                    _matchVal1.Text = value
                    _matchVal1.Float = _matchVal1.Float.RoundBV
                    PropertyHasChanged("MatchVal1")
                End If
            End Set
        End Property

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
        Public Property InvQty() As String
            Get
                Return _invQty.Float.ToBusinessAmountStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvQty", True)
                If value Is Nothing Then value = String.Empty
                If Not _invQty.Equals(value) Then
                    _invQty.Text = value
                    _invQty.Float = _invQty.Float.RoundBV
                    PropertyHasChanged("InvQty")
                End If
            End Set
        End Property

        Public Property InvVal1() As String
            Get
                Return _invVal1.Float.ToBusinessAmountStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvVal1", True)
                If value Is Nothing Then value = String.Empty
                If Not _invVal1.Equals(value) Then
                    _invVal1.Text = value
                    _invVal1.Float = _invVal1.Float.RoundBV
                    PropertyHasChanged("InvVal1")
                End If
            End Set
        End Property

        Public Property OrderRef() As String
            Get
                Return _orderRef
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OrderRef", True)
                If value Is Nothing Then value = String.Empty
                If Not _orderRef.Equals(value) Then
                    _orderRef = value
                    PropertyHasChanged("OrderRef")
                End If
            End Set
        End Property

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

        Public Property OrderDate() As String
            Get
                Return _orderDate.Text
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

        Public Function SOrderDate() As SmartDate
            ' Returns the order date as a SmartDate rather than as text.
            Return _orderDate
        End Function

        Public Property VoidStatus() As String
            Get
                Return _voidStatus
            End Get
            Set(ByVal value As String)
                CanWriteProperty("VoidStatus", True)
                If value Is Nothing Then value = String.Empty
                If Not _voidStatus.Equals(value) Then
                    _voidStatus = value
                    PropertyHasChanged("VoidStatus")
                End If
            End Set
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

        Public ReadOnly Property ExSuppAdd1() As String
            Get
                ' Printable label of the ExSuppCode1 record from NAInfoList; ExSuppAdd2 does the
                ' same for ExSuppCode2.
                Return NAInfoList.GetNAInfo(_exSuppCode1).ToPrintableLabel()
            End Get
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

        Public ReadOnly Property ExSuppAdd2() As String
            Get
                Return NAInfoList.GetNAInfo(_exSuppCode2).ToPrintableLabel()
            End Get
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

        Public Property MatchVal2() As String
            Get
                ' Unlike MatchVal1, these extra value fields expose the raw SmartFloat text and
                ' are stored without rounding.
                Return _matchVal2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MatchVal2", True)
                If value Is Nothing Then value = String.Empty
                If Not _matchVal2.Equals(value) Then
                    _matchVal2.Text = value
                    PropertyHasChanged("MatchVal2")
                End If
            End Set
        End Property

        Public Property MatchVal3() As String
            Get
                Return _matchVal3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MatchVal3", True)
                If value Is Nothing Then value = String.Empty
                If Not _matchVal3.Equals(value) Then
                    _matchVal3.Text = value
                    PropertyHasChanged("MatchVal3")
                End If
            End Set
        End Property

        Public Property MatchVal4() As String
            Get
                Return _matchVal4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MatchVal4", True)
                If value Is Nothing Then value = String.Empty
                If Not _matchVal4.Equals(value) Then
                    _matchVal4.Text = value
                    PropertyHasChanged("MatchVal4")
                End If
            End Set
        End Property

        Public Property InvVal2() As String
            Get
                Return _invVal2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvVal2", True)
                If value Is Nothing Then value = String.Empty
                If Not _invVal2.Equals(value) Then
                    _invVal2.Text = value
                    PropertyHasChanged("InvVal2")
                End If
            End Set
        End Property

        Public Property InvVal3() As String
            Get
                Return _invVal3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvVal3", True)
                If value Is Nothing Then value = String.Empty
                If Not _invVal3.Equals(value) Then
                    _invVal3.Text = value
                    PropertyHasChanged("InvVal3")
                End If
            End Set
        End Property

        Public Property InvVal4() As String
            Get
                Return _invVal4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("InvVal4", True)
                If value Is Nothing Then value = String.Empty
                If Not _invVal4.Equals(value) Then
                    _invVal4.Text = value
                    PropertyHasChanged("InvVal4")
                End If
            End Set
        End Property

#End Region



#Region "Reflection procedures"

        Protected Overrides Function GetIdValue() As Object

            ' CSLA uses this value as the object's identity, so unsaved invoices all share
            ' "[AUTO]" until a reference is assigned.
            Return _invRef

        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            ' Orders by trimmed InvRef against the trimmed text of the argument: "0000000042"
            ' against " 0000000043" gives -1. Ten-digit padding makes text order match numeric
            ' order.
            Dim idstr As String = IDObject.ToString
            Dim idTrim As String = idstr.Trim()

            If _invRef.Trim() < idTrim Then Return -1
            If _invRef.Trim() > idTrim Then Return 1

            Return 0

        End Function

#End Region ' Reflection

#Region " Validation Rules and Rule Helpers"

        Public Sub CheckRules()

            ' Runs the header rules, then each line's rules; GetINH and DoMatching use this to
            ' refresh the broken rules of the whole document.
            ValidationRules.CheckRules()

            For Each ln As POLine In Lines
                ln.CheckRules()
            Next
        End Sub

        ''' <summary>
        ''' Rule for SuppInvRef. Any non-empty value passes. For a transaction type with InvEntry
        ''' set, an empty value fails with its own message. Otherwise an empty value passes only if
        ''' every line is not EnteredAsInv and is still at Match_H or Awaiting; an empty line
        ''' collection also passes. Any other line lets StringRequired fail with its standard
        ''' message.
        ''' </summary>
        Private Shared Function Check_SuppInvRef(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim POH As INH = DirectCast(target, INH)

            If Not String.IsNullOrEmpty(POH.SuppInvRef) Then Return True

            If POH.TransTypeInfo.InvEntry Then
                e.Description = SatResourceProxy.ResStr("Please enter supplier's Invoice Number")
                Return False
            End If

            ' Selects the lines that break that condition; the count is compared with zero below.
            Dim NoneMZlinesMatchedInvoices = From ln As POLine In POH.Lines
                                             Where Not ((ln.OrdStatus <> POLineStatus.EnteredAsInv) AndAlso
                                            (ln.InvStatus = InvoiceLineStatus.Match_H OrElse ln.InvStatus = InvoiceLineStatus.Awaiting))


            If NoneMZlinesMatchedInvoices.Count = 0 Then
                Return True
            End If

            Return CSLA.Validation.CommonRules.StringRequired(target, e)

        End Function

        Private Shared Function MValidator(Of T As INH, R As {AnalRuleArg})(ByVal Target As T,
                                       ByVal e As R) As Boolean
            Dim POH As INH = CType(Target, INH)
            ' AnalysisCategory supplies "M0" to "M9" from the AnalRuleArg. When the category is
            ' required, the value must be a live code in CATMInfoList.
            Dim pAnalCategory As String = e.AnalysisCategory()
            'bypass M demanding if there is no M in header (messaging or EDL's Order or Correspondance...)
            'that mean we allow exchange code without Macro setup if there is no M in header -> required to raise PO via sending group code attached to EDL Delivery Adress
            If Not POH.TransTypeInfo.NeedMInHeader(pAnalCategory) Then
                Return True
            End If

            Return CATMInfoList.ContainsLiveCode(Target, e)
        End Function

        Private Sub AddSharedCommonRules()
            ' Fixed rules shared by every invoice. Priority 0 places the required-value and
            ' code-existence checks in the first group.
            ValidationRules.AddRule(AddressOf CSLA.Validation.CommonRules.StringRequired, "SuppCode", 0)
            ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, "SuppCode", 0)

            ValidationRules.AddRule(AddressOf CSLA.Validation.CommonRules.StringRequired, "InvDate", 0)
            ValidationRules.AddRule(AddressOf Check_SuppInvRef, "SuppInvRef", 0)


            ValidationRules.AddRule(AddressOf NAInfoList.ContainsCode, "ExSuppCode1")
            ValidationRules.AddRule(AddressOf NAInfoList.ContainsCode, "ExSuppCode2")


            ' One rule per analysis field, each pairing property AnalMn with category Mn.
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM0", "M0"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM1", "M1"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM2", "M2"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM3", "M3"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM4", "M4"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM5", "M5"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM6", "M6"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM7", "M7"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM8", "M8"))
            ValidationRules.AddRule(Of INH, AnalRuleArg)(AddressOf MValidator, New AnalRuleArg("AnalM9", "M9"))


        End Sub

        Protected Overrides Sub AddBusinessRules()
            'Allow to add new  field without writing code
            'and summittion for the extension
            AddSharedCommonRules()

            ' Besides the fixed rules, reads the INH field schema. Required fields get
            ' StringRequired at priority 0, fields with a pattern get RegExMatch at priority 1,
            ' and lookup rules go in at priority 2.
            For Each cf As velvatix.BO.BusinessRules.ClassField In BusinessRules.ClassSchema(Of INH)._fieldList
                If cf.Required Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, cf.FieldName, 0)
                End If

                If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
                End If

                ' AnalM0 to AnalM9 are skipped here because MValidator already covers them; other
                ' fields listed in CATMAPInfoList get LKUInfoList.ContainsLiveCode.
                If Not cf.FieldName.MatchesRegExp("^AnalM[0-9]$") AndAlso
                    (CATMAPInfoList.ContainsCode(cf.FieldName)) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
                ElseIf cf.FieldName.MatchesRegExp("^SuppCode$|^ExSuppCode1[1,2]$") Then
                    ' Fields matching this pattern get the same supplier-code existence check as
                    ' SuppCode.
                    ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, cf.FieldName, 2)
                End If
            Next

            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region " Factory Methods "
        Shared Function BlankINH(pTransType As String) As INH

            ' Built with New rather than through the data portal: only the type is set, no rules
            ' run, and the other string fields stay Nothing.
            Dim newBlankInH As INH = New INH
            With newBlankInH
                ._transType = pTransType
            End With
            Return newBlankInH

        End Function


        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", _
                "CA1004:GenericMethodsShouldProvideTypeParameter")> _
            Public Shared Function NewINHByType(ByVal pTransType As String) As INH
            ' Only types found in PDInfoList with InvEntry set can start a direct entry. The
            ' criteria carry the type, so DataPortal_Create fills the entry defaults. Other types
            ' reach BusinessRuleStop with the type in the message, followed by BlankINH.
            Dim Info As PDInfo = PDInfo.EmptyPDInfo
            'check passed Type before creating new Transaction
            If PDInfoList.ContainsCode(pTransType, Info) Then
                If Info.InvEntry Then
                    Dim criteria As New Criteria(AutoInvRef)
                    criteria._transType = pTransType

                    Return Csla.DataPortal.Create(Of INH)(criteria)

                End If
            End If

            BusinessRuleStop(SatResourceProxy.ResStr("Transaction type {0} doesn't support Invoice Entry"), pTransType)
            Return BlankINH(pTransType)
        End Function

        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", _
            "CA1004:GenericMethodsShouldProvideTypeParameter")> _
                 Public Shared Function GetINH(ByVal pInvRef As String) As INH
            ' Fetches by reference. Rules are rechecked only while the invoice is not Complete, so
            ' a completed invoice is returned as loaded.
            Dim initObject As INH = Csla.DataPortal.Fetch(Of INH)(New Criteria(pInvRef))

            If initObject.Status <> INHStatus.Complete Then
                initObject.CheckRules()
            End If

            Return initObject
        End Function

        Public Sub EnableCalculation()
            ' Clears _SuppressCalculation on every line.
            For Each ln As POLine In Lines
                ln._SuppressCalculation = False
            Next

        End Sub
#End Region

#Region "Shared Save"

        ''' <summary>
        ''' Include all Transactions-types (from invalid invoice(Unallocated Invoice)-> Purchase order)
        ''' </summary>
        Private Sub Check_SavingTarget()
            ' An invoice loaded under one entity code cannot be saved while another is current;
            ' for example, _DTB "ABC" with current "XYZ" reaches BusinessRuleStop with both codes
            ' in the message.
            If Not _DTB.Equals(Context.velvatixContext.CurrentBECode) Then
                BusinessRuleStop(SatResourceProxy.ResStr("Invoice# {0} is created for Business Entity {1}. You can not save it to {2}"), _invRef, _DTB, Context.velvatixContext.CurrentBECode)
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Saves a matching invoice in this order: entity check, dirty check, savable check with
        ''' BrokenRulesMsg in the exception, partial-billing split, reference assignment, ApplyEdit,
        ''' cache invalidation, then the CSLA save. Returns the object produced by MyBase.Save.
        ''' </summary>
        Public Function SaveINVMatching() As INH

            Check_SavingTarget()

            'Check if it is dirty
            If Not Me.IsDirty Then
                ' Reading IsDirty also goes through Lines, so _lines exists by the time
                ' UpdateChildren runs.
                Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If

            'check if it is savable
            If Not Me.IsSavable Then
                Dim msg As String = String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("INH"))
                msg &= Environment.NewLine & BrokenRulesMsg()

                Throw New Csla.Validation.ValidationException(msg)
            End If

            ' Splitting happens after validation and before the save, so the split values are
            ' written in the same save.
            Process_Partial_Billing()

            'alway reset the next INVRef as the save process create a reload process
            If _invRef = AutoInvRef Then GetNextINVRef()

            ApplyEdit()

            ' The invoice info list cache is invalidated before the write, so later lists read the
            ' database again.
            INHInfoList.InvalidateCache()


            ' The data portal chooses insert or update; both call AddInsertParameters and then
            ' save the lines.
            Return MyBase.Save()
        End Function


        Private Function GenerateDummyPO() As POH
            ' Builds and saves a PO from this invoice's header. It takes the order date from the
            ' invoice date, plus the supplier, extra fields, comments and analysis codes, a fixed
            ' DelAdd and status EnteredAsInv. Returns the saved PO so its assigned OrderRef can be
            ' read.
            Dim internalPO As POH = POH.NewDummyPOH(_transType)
            internalPO.OrderDate = _invDate.DBValue

            internalPO.SuppCode = SuppCode
            internalPO.ExSuppCode1 = ExSuppCode1
            internalPO.ExSuppCode2 = ExSuppCode2
            internalPO.ExText1 = ExText1
            internalPO.ExText2 = ExText2
            internalPO.ExText3 = ExText3
            internalPO.ExText4 = ExText4
            internalPO.ExText5 = ExText5
            internalPO.ExText6 = ExText6
            internalPO.ExText7 = ExText7
            internalPO.ExVal1 = ExVal1
            internalPO.ExVal2 = ExVal2
            internalPO.ExVal3 = ExVal3
            internalPO.Comments = Comments

            internalPO.AnalM0 = AnalM0
            internalPO.AnalM1 = AnalM1
            internalPO.AnalM2 = AnalM2
            internalPO.AnalM3 = AnalM3
            internalPO.AnalM4 = AnalM4
            internalPO.AnalM5 = AnalM5
            internalPO.AnalM6 = AnalM6
            internalPO.AnalM7 = AnalM7
            internalPO.AnalM8 = AnalM8
            internalPO.AnalM9 = AnalM9

            internalPO.DelAdd = "0000000000"
            internalPO.Status = POHStatus.EnteredAsInv
            Return internalPO.SavePO()
        End Function


        ''' <summary>
        ''' Saves a directly entered invoice with the same checks as SaveINVMatching but without the
        ''' partial-billing step. A new entry whose OrderRef is still "[AUTO]" first gets a dummy
        ''' PO, saved by its own SavePO call, and takes that PO's OrderRef.
        ''' </summary>
        Public Function SaveINVEntry() As INH
            Check_SavingTarget()

            'Check if it is dirty
            If Not Me.IsDirty Then
                Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If

            'check if it is savable
            If Not Me.IsSavable Then
                Dim msg As String = String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("INH"))
                msg &= Environment.NewLine & BrokenRulesMsg()

                Throw New Csla.Validation.ValidationException(msg)
            End If

            ' Only entries created by NewINHByType start with "[AUTO]" as OrderRef; invoices from
            ' GenerateINH already carry the PO's reference.
            If IsNew AndAlso _orderRef = AutoInvRef Then
                Dim internalPONumber As String = String.Empty
                'generate DUMMY PO
                internalPONumber = GenerateDummyPO().OrderRef
                _orderRef = internalPONumber
            End If


            'alway reset the next INVRef as the save process create a reload process
            If _invRef = AutoInvRef Then GetNextINVRef()

            ApplyEdit()

            INHInfoList.InvalidateCache()


            Return MyBase.Save()
        End Function

#End Region


#Region "The Factory methods"

        ''' <summary>To add new INH in DB (not integrated with PO). In need to think about POH and Display inclusive of INH
        ''' When Batch convertion, the POH object will be created at first then its children's lines
        ''' In which way shall we manage POH and Batched INH ?
        ''' If in the ways of converting OPO to DPO then no solution would be relevant as it might be intergrated by DBO
        ''' </summary>
        ''' <param name="criteria"></param>
        <Csla.RunLocal()> _
        Private Overloads Sub DataPortal_Create(criteria As INH.Criteria)
            ' Runs on the client because of RunLocal. When the criteria carry a transaction type,
            ' fills the invoice-entry defaults: "[AUTO]" references, the D_C code, status "00",
            ' the current period and today's order date. _invRef is then set from the criteria,
            ' which both factories build with "[AUTO]". Rules run at the end so a new object
            ' starts with its broken rules listed.
            If Not String.IsNullOrEmpty(criteria._transType) Then
                _isInvoiceEntry = True

                _transType = criteria._transType
                _invRef = AutoInvRef

                ' The type must be set before this call, because TransTypeInfo reads _transType.
                Dim pdI As PDInfo = TransTypeInfo()

                'Needd to set direction - need trans_type setting first
                _invCd = pdI.D_C
                ' Written as two digits, "00", which the Status getter converts to 0.
                _status = String.Format("{0:00}", 0)

                _invPrd.Text = SmartPeriod.CurrentPeriod.DBValue

                'past day : default to save
                _orderDate.Date = Today
                _orderRef = AutoInvRef
            End If
            _invRef = criteria._invRef

            ValidationRules.CheckRules()
        End Sub


        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' Opens a connection through ConnectionManager and loads the header and the lines on
            ' it.
            Using cn As ConnectionManager = ConnectionManager.GetManager
                ExecuteFetch(cn.Connection, criteria)
            End Using
        End Sub

        ''' <summary>
        ''' The header comes from SPMFINV and the lines from SPMFDET rows whose HIGH_REF is the
        ''' invoice reference, ordered by TRANS_LINE. Both table names take the _DTB suffix, and the
        ''' reference is quote-doubled. The same command is reused, with the header reader closed
        ''' before the line query runs.
        ''' </summary>
        Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)


            Dim SQLText As String

            Dim SQLSelect As XElement = _
                <Script>SELECT * FROM SPMFINV<%= _DTB %></Script>

            Dim SQLWhere As XElement = _
                <Script> WHERE INV_REF = '<%= Replace(criteria._invRef, "'", "''") %>'</Script>

            Dim SQLOrderBy1 As XElement = <Script> SELECT * FROM SPMFDET<%= _DTB %></Script>
            Dim SQLOrderBy2 As XElement = <Script> WHERE HIGH_REF = '<%= Replace(criteria._invRef, "'", "''") %>'</Script>
            Dim SQLOrderBy3 As XElement = <Script> ORDER BY [TRANS_LINE]</Script>
            SQLText = SQLSelect.Value & SQLWhere.Value

            Dim SQLHLText = SQLOrderBy1.Value & SQLOrderBy2.Value & SQLOrderBy3.Value

            Using cmd As SqlCommand = cn.CreateSQLCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SQLText.Trim
                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    ' Only the first header row is read.
                    dr.Read()
                    FetchObject(dr)
                End Using

                cmd.CommandText = SQLHLText.Trim
                Using dr As New SafeDataReader(cmd.ExecuteReader())
                    FetchChildren(dr)
                End Using
            End Using
        End Sub

        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' INV_REF keeps any leading characters and loses only trailing ones, as ORDER_REF
            ' does; the other text columns are trimmed on both sides.
            _invRef = dr.GetString("INV_REF").TrimEnd()
            _suppCode = dr.GetString("SUPP_CODE").Trim()
            ' Integer date and period columns are assigned to the Text of their SmartDate or
            ' SmartPeriod.
            _invDate.Text = dr.GetInt32("INV_DATE")
            _suppInvRef = dr.GetString("SUPP_INV_REF").Trim()
            _status = dr.GetString("STATUS").Trim()
            _invCd = dr.GetString("INV_CD").Trim()
            _transType = dr.GetString("TRANS_TYPE").Trim()
            _comments = dr.GetString("COMMENTS").Trim()
            _payDate.Text = dr.GetInt32("PAY_DATE")
            _matchQty.Float = dr.GetDecimal("MATCH_QTY")
            _matchVal1.Float = dr.GetDecimal("MATCH_VAL1")
            _invPrd.Text = dr.GetInt32("INV_PRD")
            _invQty.Float = dr.GetDecimal("INV_QTY")
            _invVal1.Float = dr.GetDecimal("INV_VAL1")
            _orderRef = dr.GetString("ORDER_REF").TrimEnd   'IMPORTANTLY because orderref is a key now
            _linkText = dr.GetString("LINK_TEXT").Trim()
            _analM0 = dr.GetString("ANAL_M0").Trim()
            _analM1 = dr.GetString("ANAL_M1").Trim()
            _analM2 = dr.GetString("ANAL_M2").Trim()
            _analM3 = dr.GetString("ANAL_M3").Trim()
            _analM4 = dr.GetString("ANAL_M4").Trim()
            _analM5 = dr.GetString("ANAL_M5").Trim()
            _analM6 = dr.GetString("ANAL_M6").Trim()
            _analM7 = dr.GetString("ANAL_M7").Trim()
            _analM8 = dr.GetString("ANAL_M8").Trim()
            _analM9 = dr.GetString("ANAL_M9").Trim()
            _idReleased = dr.GetString("ID_RELEASED").Trim()
            _orderDate.Text = dr.GetInt32("ORDER_DATE")
            _voidStatus = dr.GetString("VOID_STATUS").Trim()
            _exSuppCode1 = dr.GetString("EX_SUPP_CODE1").Trim()
            _exSuppCode2 = dr.GetString("EX_SUPP_CODE2").Trim()
            _exText1 = dr.GetString("EX_TEXT1").Trim()
            _exText2 = dr.GetString("EX_TEXT2").Trim()
            _exText3 = dr.GetString("EX_TEXT3").Trim()
            _exText4 = dr.GetString("EX_TEXT4").Trim()
            _exText5 = dr.GetString("EX_TEXT5").Trim()
            _exText6 = dr.GetString("EX_TEXT6").Trim()
            _exText7 = dr.GetString("EX_TEXT7").Trim()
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

        Private Sub FetchChildren(ByVal dr As SafeDataReader)

            ' GetINVLines builds the line collection from the reader with this header as parent.
            _lines = INVLines.GetINVLines(dr, Me)

        End Sub


        ''' <summary>
        ''' The header goes first through the entity-specific stored procedure, then the lines, on
        ''' the same connection. For example, _DTB "ABC" calls velvatix_SPMFINVABC_Insert.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlCommand = cn.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = String.Format("velvatix_SPMFINV{0}_Insert", _DTB)
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()

                    UpdateChildren(cn.Connection)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds the parameters shared by the insert and update procedures. The reference is
        ''' converted with CInt and padded, so "43" becomes "0000000043", which is why "[AUTO]" must
        ''' already be replaced. Text is trimmed, OrderRef only at the end, SmartDate and SmartFloat
        ''' fields go as DBValue, and ExVal fields go as decimals.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)

            cm.Parameters.AddWithValue("@INV_REF", String.Format("{0:0000000000}", CInt(_invRef)))
            cm.Parameters.AddWithValue("@SUPP_CODE", _suppCode.Trim)
            cm.Parameters.AddWithValue("@INV_DATE", _invDate.DBValue)
            cm.Parameters.AddWithValue("@SUPP_INV_REF", _suppInvRef.Trim)
            cm.Parameters.AddWithValue("@STATUS", _status.Trim)
            cm.Parameters.AddWithValue("@INV_CD", _invCd.Trim)
            cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
            cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim)
            cm.Parameters.AddWithValue("@PAY_DATE", _payDate.DBValue)
            cm.Parameters.AddWithValue("@MATCH_QTY", _matchQty.DBValue) 'CFQT,4'
            cm.Parameters.AddWithValue("@MATCH_VAL1", _matchVal1.DBValue) 'CFLT,9'

            cm.Parameters.AddWithValue("@INV_PRD", _invPrd.DBValue)
            cm.Parameters.AddWithValue("@INV_QTY", _invQty.DBValue) 'CFQT,4'
            cm.Parameters.AddWithValue("@INV_VAL1", _invVal1.DBValue) 'CFLT,9'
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
            cm.Parameters.AddWithValue("@MATCH_VAL2", _matchVal2.DBValue) 'CFLT,9'
            cm.Parameters.AddWithValue("@MATCH_VAL3", _matchVal3.DBValue) 'CFLT,9'
            cm.Parameters.AddWithValue("@MATCH_VAL4", _matchVal4.DBValue) 'CFLT,9'
            cm.Parameters.AddWithValue("@INV_VAL2", _invVal2.DBValue) 'CFLT,9'
            cm.Parameters.AddWithValue("@INV_VAL3", _invVal3.DBValue) 'CFLT,9'
            cm.Parameters.AddWithValue("@INV_VAL4", _invVal4.DBValue) 'CFLT,9'


        End Sub

        ''' <summary>
        ''' Calls the entity's _Update procedure with the same parameter set as the insert, then
        ''' saves the lines on the same connection.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlCommand = cn.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = String.Format("velvatix_SPMFINV{0}_Update", _DTB)
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()

                    UpdateChildren(cn.Connection)
                End Using
            End Using
        End Sub

        Private Sub UpdateChildren(ByVal cn As SqlConnection)
            ' Lines save through the header's connection with the header passed as their parent.
            _lines.Update(cn, Me)

        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Self-delete is routed to DataPortal_Delete, which only writes a log entry and
            ' removes no row.
            DataPortal_Delete(New Criteria(_invRef))
        End Sub

        ' Called when an object is self-deleted.

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

            'Delete of PO is not allowed. IN StateMachine, we control it by check FromStatus other than Complete(9999).
            'This NotDirty state is not fully captured the form-level display and process. In AccPac, if no action 
            'taken on currentPO (remain in state EnteredAsPO with Printing Ref 'D'), this PO still can be deleted.
            'The value of TransType depends on CheckBelongField in POH object

            TextLogger.Log("Delete INH is not allowed")

        End Sub


#End Region

#Region "Exists Function"


        ''' <summary>
        ''' True when a row with this reference exists in the given entity's table, defaulting to
        ''' the current entity; for example, Exists("0000000043") checks the current SPMFINV table.
        ''' </summary>
        Public Shared Function Exists(ByVal pInvRef As String, Optional ByVal pDTB As String = "") As Boolean

            If String.IsNullOrEmpty(pDTB) Then pDTB = Context.velvatixContext.CurrentBECode

            Dim SQLText As String = <Script>
                             SELECT COUNT(*) FROM SPMFINV<%= pDTB %> WHERE INV_REF = '<%= Replace(pInvRef, "'", "''") %>'
                          </Script>.Value


            Dim _count As Integer = SQLCommander.GetScalarInteger(SQLText)
            Return (_count > 0)
        End Function

#End Region

#Region "Interface"
        Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
            ' Returns this same instance and ignores newId.
            Return Me
        End Function

        Public Function GetBO(id As String) As Object Implements IGenPartObject.GetBO
            ' Fetches a separate instance by id through GetINH, rechecking rules unless it is
            ' Complete.
            Return GetINH(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(INH).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(INH).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Supplies the invoice info list used for queries.
            Return INHInfoList.GetINHInfoList
        End Function
#End Region

#End Region

#Region "Criteria"

        ''' <summary>
        ''' Carries the reference and an optional transaction type. Only NewINHByType sets the type,
        ''' which selects the invoice-entry branch of DataPortal_Create.
        ''' </summary>
        <Serializable()> _
        Friend Class Criteria

            Public _invRef As String = String.Empty
            Public _transType As String = String.Empty

            Public Sub New(pInvRef As String)
                _invRef = pInvRef
            End Sub

        End Class

#End Region
    End Class

End Namespace
