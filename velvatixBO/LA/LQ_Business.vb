Imports Csla
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.BO.DM
Imports System.Xml.Linq

Namespace LA

    <Serializable()> _
    Partial Public Class LQ
        Inherits BusinessBase(Of LQ)
        Implements IDocLink
        Implements ILockable
        Implements velvatix.Helper.iVariableBag
        Implements velvatix.Helper.IXML


        Public _Touched As Boolean
        Public _matchBase As Boolean


        ''' <summary>
        ''' Allocation code as read from the ALLOCATION column in FetchObject; AllocationChanged
        ''' compares the current code with it to tell whether the stored allocation differs from the
        ''' loaded one.
        ''' </summary>
        Private _oldAllocation As String

        ''' <summary>
        ''' Allocation code of the line. The setter normalises the value, looks up the effect of the
        ''' old/new pair, applies that effect to the parent list's allocation balance and only then
        ''' stores the new code; assigning the current value again does nothing.
        ''' </summary>
        Public Property Allocation() As String
            Get
                Return _allocation
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string, then the value is upper-cased and trimmed, so "
                ' y " and "Y" are the same code and the comparison below sees "Y".
                If value Is Nothing Then value = String.Empty
                value = value.ToUpper.Trim
                ' Equals is called on the stored string, so _allocation must already hold a
                ' non-null string, as FetchObject leaves it.
                If Not _allocation.Equals(value) Then
                    ' The pair key is the old code followed by the new one: changing "A" to "Y"
                    ' asks for the effect of "AY". The result is kept in _AllocationChangeType so
                    ' AllocationChanged can consult it at save time.
                    _AllocationChangeType = NVL_AM_Combination.AM_ChangeEffect(Nz(_allocation, "_") & Nz(value, "_"))
                    Select Case _AllocationChangeType
                        ' A disallowed pair throws before any field changes, so the line keeps its
                        ' previous code and the balance is untouched.
                        Case AMPairEffect.Disallow
                            Throw New Exception(String.Format(SatResourceProxy.ResStr("AM_PAIR_IS_NOT_ALLOWED"), Nz(_allocation, "_"), Nz(value, "_")))
                        Case AMPairEffect.Accumulate
                            ' The balance is updated while _allocation still holds the old code.
                            ' The line must belong to an LQList; any other parent makes the cast
                            ' fail.
                            CType(Me.Parent, LQList).AllocBalance.Accumulate(Me)
                        Case AMPairEffect.Reduce
                            ' Reducing takes the line out of the balance and zeroes the allocation
                            ' reference, date and period, so a de-allocated line no longer carries
                            ' the details of its former allocation.
                            CType(Me.Parent, LQList).AllocBalance.Decummulate(Me)
                            Me._allocRef = 0
                            Me._allocDate = 0
                            Me._allocPeriod = 0
                        Case Else
                            'NOP
                    End Select
                    ' Storing the code last keeps the old value visible to the balance calls
                    ' above; PropertyHasChanged then marks the object dirty, reruns its rules and
                    ' raises PropertyChanged, which starts the row-lock attempt in
                    ' LQ_PropertyChanged.
                    _allocation = value
                    PropertyHasChanged("Allocation")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Effect of the most recent Allocation change; each later change overwrites it and nothing
        ''' here resets it after saving.
        ''' </summary>
        Private _AllocationChangeType As AMPairEffect

        ''' <summary>
        ''' Decides whether saving should stamp a fresh allocation reference, date and period on
        ''' this line. It compares the current code with the loaded one, treats a pending "Y" as
        ''' changed, and otherwise trusts the effect recorded by the last Allocation change.
        ''' </summary>
        Public Function AllocationChanged() As Boolean
            ' A code that ends equal to the loaded one is no change, even if it was changed and
            ' changed back in between, for example "A" to "" and back to "A".
            If _oldAllocation = _allocation Then Return False

            ' "Y" counts as changed whatever effect was recorded; Insert turns it into "A" before
            ' writing, and Update does so in allocation mode.
            If _allocation = "Y" Then Return True

            ' Any other new code counts only when the last pair effect moved the balance;
            ' otherwise False is returned and AddInsertParameters writes the line's own allocation
            ' fields.
            Select Case _AllocationChangeType
                Case AMPairEffect.Accumulate, AMPairEffect.Reduce
                    Return True
                Case Else
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' When True, isLocked returns True, isLockedBy returns "SS Account Allocation" and
        ''' LockingMessage names the account.
        ''' </summary>
        Friend _accountIsLocked As Boolean
        ''' <summary>
        ''' Nothing until CheckPeriodBeforeAmending first runs; that result is reused for every
        ''' later edit of this object, so a period opened or closed afterwards is not seen.
        ''' </summary>
        Private _isPeriodClosed As Boolean?


        ''' <summary>
        ''' Splits this line in two by base amount: this object keeps splAmount with proportional
        ''' other and report amounts, and a clone carrying the remainder is added to the parent
        ''' LQList. Returns Me when a split happened and Nothing when there is nothing to split.
        ''' </summary>
        Public Function SplitByBase(ByVal splAmount As Decimal) As LQ
            ' Total lines hold summary figures from SetTotalValue rather than a ledger row, so
            ' they are refused.
            If Me._isTotalLine Then velvatix.Helper.ExceptionThower.BusinessRuleStop("Total line is not suppose to split")

            ' A dirty line is refused with a SecurityException, so a split starts from amounts
            ' with no pending edits.
            If Me.IsDirty Then Throw New Security.SecurityException(SatResourceProxy.ResStr("SPLIT_DIRTYLINE_NOT_ALLOWED"))
            ' A zero split or a zero base amount returns Nothing; the second test also keeps the
            ' divisions below from dividing by zero.
            If splAmount = 0 Or Me._amount.Float = 0 Then Return Nothing
            splAmount = splAmount.RoundBA()
            ' The sign comes from D_C, not from the stored amounts: "D" lines get negative amounts
            ' and every other code positive ones, for both parts of the split.
            Dim sign As Integer = IIf(_dc = "D", -1, 1)

            ' Other and report amounts follow the base ratio and are rounded by their own rules.
            ' Example: amount -100, other -80, report -50 and a split of 30 give 30 × -80 / -100 =
            ' 24 for other and 15 for report.
            Dim originalOtherAmt As Decimal = Math.Abs(splAmount * _otherAmt.Float / _amount.Float).RoundOA(ConvCode)
            Dim originalReportAmt As Decimal = Math.Abs(splAmount * _reportAmt.Float / _amount.Float).RoundRA()

            ' Remainders for the clone come from absolute totals; in the example 100 - 30 = 70, 80
            ' - 24 = 56 and 50 - 15 = 35, so rounding differences stay with the clone and the two
            ' parts add back to the original.
            Dim newAmount As Decimal = Math.Abs(Me._amount.Float) - Math.Abs(splAmount)
            Dim newOtherAmt As Decimal = Math.Abs(Me._otherAmt.Float) - originalOtherAmt
            Dim newReportAmt As Decimal = Math.Abs(Me._reportAmt.Float) - originalReportAmt

            ' A remainder of zero means the split covers the whole line, so nothing changes and
            ' Nothing is returned; a negative remainder means splAmount exceeds the line and
            ' raises an exception.
            Select Case newAmount
                Case 0
                    Return Nothing
                Case Is < 0
                    Throw New Exception(SatResourceProxy.ResStr("LQ_SPLIT_AMOUNT_TOO_BIG"))
            End Select

            Dim nLine As LQ = Me.Clone
            nLine.MarkNew()
            nLine._jrnalLine = -Me._jrnalLine
            ' For a "D" line in the example the clone gets -70, -56 and -35.
            nLine._amount.Float = newAmount * sign
            nLine._otherAmt.Float = newOtherAmt * sign
            nLine._reportAmt.Float = newReportAmt * sign

            ' This line keeps the split portion (-30, -24 and -15 in the example) and is marked
            ' dirty so Update writes it.
            Me._amount.Float = Math.Abs(splAmount) * sign
            Me._otherAmt.Float = originalOtherAmt * sign
            Me._reportAmt.Float = originalReportAmt * sign
            Me.MarkDirty()
            ' The clone joins the same parent list, which must be an LQList for the cast to
            ' succeed.
            CType(Me.Parent, LQList).Add(nLine)

            Return Me
        End Function

        ''' <summary>
        ''' Same split as SplitByBase but driven by the other amount: splOtherAmt is rounded with
        ''' the line's conversion code, and base and report amounts are derived from their ratio to
        ''' the other amount. The remainder check is made on the other amount.
        ''' </summary>
        Public Function SplitByOtherAmt(ByVal splOtherAmt As Decimal) As LQ
            If Me._isTotalLine Then velvatix.Helper.ExceptionThower.BusinessRuleStop("Total line is not suppose to split")

            If Me.IsDirty Then Throw New Security.SecurityException(SatResourceProxy.ResStr("SPLIT_DIRTYLINE_NOT_ALLOWED"))
            ' Returns Nothing on a zero split or a zero other amount, which also guards the
            ' divisions below.
            If splOtherAmt = 0 Or Me._otherAmt.Float = 0 Then Return Nothing
            splOtherAmt = splOtherAmt.RoundOA(ConvCode)
            Dim sign As Integer = IIf(_dc = "D", -1, 1)

            ' These ratios keep the sign of the stored amounts; Abs is applied when remainders and
            ' kept amounts are formed. Example: amount -100, other -80, report -50 and a split of
            ' 20 give base 25 and report 12.5 before RoundRA.
            Dim originalAmount As Decimal = (splOtherAmt * _amount.Float / _otherAmt.Float).RoundBA
            Dim originalReportAmt As Decimal = (splOtherAmt * _reportAmt.Float / _otherAmt.Float).RoundRA

            Dim newAmount As Decimal = Math.Abs(Me._amount.Float) - Math.Abs(originalAmount)
            Dim newReportAmt As Decimal = Math.Abs(Me._reportAmt.Float) - Math.Abs(originalReportAmt)
            Dim newOtherAmt As Decimal = Math.Abs(Me._otherAmt.Float) - Math.Abs(splOtherAmt)

            ' Only the other-amount remainder decides: zero returns Nothing and a negative value
            ' throws. In the example it is 80 - 20 = 60, so the clone gets -75 base, -60 other and
            ' the report remainder.
            Select Case newOtherAmt
                Case 0
                    Return Nothing
                Case Is < 0
                    Throw New Exception(SatResourceProxy.ResStr("LQ_SPLIT_AMOUNT_TOO_BIG"))
            End Select

            ' The clone is built and attached as in SplitByBase, with the negated line number and
            ' MarkNew so it is inserted.
            Dim nLine As LQ = Me.Clone
            nLine.MarkNew()
            nLine._jrnalLine = -Me._jrnalLine
            nLine._amount.Float = newAmount * sign
            nLine._reportAmt.Float = newReportAmt * sign
            nLine._otherAmt.Float = newOtherAmt * sign

            ' This line keeps the split portion signed by D_C; MarkDirty queues it for Update.
            Me._amount.Float = Math.Abs(originalAmount) * sign
            Me._reportAmt.Float = Math.Abs(originalReportAmt) * sign
            Me._otherAmt.Float = Math.Abs(splOtherAmt) * sign
            Me.MarkDirty()

            CType(Me.Parent, LQList).Add(nLine)

            Return Me
        End Function


        Const STR_ZeroAmount As String = "-"

        ''' <summary>
        ''' When True, AccntCode, Treference, Descriptn and AnalT0 to AnalT9 return placeholder
        ''' text, isLocked returns True and isLockedBy returns "DAG".
        ''' </summary>
        Friend _noAccountAccess As Boolean
        Private _holdRef As Integer

        ''' <summary>
        ''' Returned unchanged by AnalDescT0 to AnalDescT9; FetchObject does not read them, so they
        ''' stay Nothing unless assigned through their Friend access.
        ''' </summary>
        Friend _analDescT0 As String
        Friend _analDescT1 As String
        Friend _analDescT2 As String
        Friend _analDescT3 As String
        Friend _analDescT4 As String
        Friend _analDescT5 As String
        Friend _analDescT6 As String
        Friend _analDescT7 As String
        Friend _analDescT8 As String
        Friend _analDescT9 As String

        ''' <summary>
        ''' Main-row fields, filled by FetchObject from the ledger row and written back by
        ''' AddInsertParameters under matching parameter names.
        ''' </summary>
        Private _accntCode As String
        Private _period As SmartPeriod
        Private _transDate As SmartDate
        Private _jrnalNo As Integer
        ''' <summary>
        ''' Friend so the split methods can negate it on the clone.
        ''' </summary>
        Friend _jrnalLine As Integer
        ''' <summary>
        ''' Signed base amount; the split methods store "D" lines as negative values, and ToXMLRow
        ''' negates it on output.
        ''' </summary>
        Private _amount As SmartFloat
        Private _dc As String
        Private _allocation As String
        Private _jrnalType As String
        Private _jrnalSrce As String
        Private _treference As String
        Private _descriptn As String
        Private _entryDate As SmartDate
        Private _entryPrd As Integer
        Private _dueDate As SmartDate
        ''' <summary>
        ''' Allocation reference, date and period: cleared by a Reduce change, set with a negated
        ''' reference by the Temporary methods and MarkAsCorrected, and stamped from the parent list
        ''' by Update in allocation mode.
        ''' </summary>
        Private _allocRef As Integer
        Private _allocDate As Integer
        Private _allocPeriod As Integer
        Private _assetInd As String
        Private _assetCode As String
        Private _assetSub As String
        Private _convCode As String
        Private _convRate As Decimal
        Private _otherAmt As SmartFloat
        Private _otherDp As String
        Private _cleardown As String
        Private _reversal As String
        Private _lossGain As String
        Private _roughFlag As String
        ''' <summary>
        ''' With _allocInProgress and _holdOpId this forms the row hold: either flag at "Y" means
        ''' the row is held by the operator in _holdOpId, and "N/A" there marks a hold by another
        ''' operator after a failed lock attempt.
        ''' </summary>
        Private _inUseFlag As String
        Private _analT0 As String
        Private _analT1 As String
        Private _analT2 As String
        Private _analT3 As String
        Private _analT4 As String
        Private _analT5 As String
        Private _analT6 As String
        Private _analT7 As String
        Private _analT8 As String
        Private _analT9 As String
        Private _postingDate As Integer
        Private _allocInProgress As String
        Private _holdOpId As String

        ''' <summary>
        ''' Totals reported by Debit, Credit, oDebit and oCredit on a total line only; set by
        ''' SetTotalValue.
        ''' </summary>
        Private _totalDr As Decimal
        Private _totalCr As Decimal
        Private _totalODr As Decimal
        Private _totalOCr As Decimal
        Public _isNewEntryLine As Boolean

        ''' <summary>
        ''' Extension-row fields, filled by FetchObject_Ext and written through the _EXT_Insert
        ''' procedure.
        ''' </summary>
        Private _reportRate As Decimal
        Private _reportOperator As String
        Private _reportAmt As SmartFloat
        Private _memoAmt As SmartFloat
        Private _cv4Dp As String
        Private _cv4Amt As SmartFloat
        Private _cv4ConvRate As Decimal
        Private _cv4Operator As String
        Private _cv5ConvCode As String
        Private _cv5Amt As SmartFloat
        Private _cv5ConvRate As Decimal
        Private _cv5Operator As String
        Private _cv5Dp As String
        Private _splitOrigLine As Integer
        Private _vchrNum As String
        Private _allocId As String
        Private _doc1Datetime As SmartDate
        Private _doc2Datetime As SmartDate
        Private _doc3Datetime As SmartDate
        Private _doc4Datetime As SmartDate
        Private _docNumPref1 As String
        Private _docNumber1 As Integer
        Private _docNumPref2 As String
        Private _docNumber2 As Integer
        Private _docNumPref3 As String
        Private _docNumber3 As Integer
        Private _docNumPref4 As String
        Private _docNumber4 As Integer
        Private _extDesc0 As String
        Private _extDesc1 As String
        Private _extDesc2 As String
        Private _extDesc3 As String
        Private _extDesc4 As String
        Private _extDate0 As SmartDate
        Private _extDate1 As SmartDate
        Private _extDate2 As SmartDate
        Private _extDate3 As SmartDate
        Private _extDate4 As SmartDate
        Private _lastChangeDatetime As SmartDate
        ''' <summary>
        ''' Kept from the loaded row on Update, while Insert writes the current time for both
        ''' timestamps.
        ''' </summary>
        Private _originatedDatetime As SmartDate

        ''' <summary>
        ''' Marks the line paid ("P") without going through the Allocation setter, so no pair check
        ''' or balance update happens. The reference is stored negated, so Ref 17 becomes -17, and
        ''' MarkDirty(True) marks the object dirty without raising PropertyChanged, so
        ''' LQ_PropertyChanged makes no lock attempt.
        ''' </summary>
        Friend Sub TemporaryMarkAsPaid(ByVal Ref As Integer)
            _allocation = "P"
            _allocDate = Today.ToSunDate()
            _allocPeriod = J.GetAllocationPeriod
            _allocRef = Ref * -1
            Me.MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Same stamping as TemporaryMarkAsPaid with code "A" and a negated reference.
        ''' </summary>
        Friend Sub TemporaryMarkAsAllocated(ByVal Ref As Integer)
            _allocation = "A"
            _allocDate = Today.ToSunDate()
            _allocPeriod = J.GetAllocationPeriod
            _allocRef = Ref * -1
            Me.MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Same stamping with code "C"; the reference is negated here too.
        ''' </summary>
        Friend Sub MarkAsCorrected(ByVal Ref As Integer)
            _allocation = "C"
            _allocDate = Today.ToSunDate()
            _allocPeriod = J.GetAllocationPeriod
            _allocRef = Ref * -1
            Me.MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Set by NewTotalLine; a total line passes both validators, refuses splits and prepayment
        ''' allocation, and reports its stored totals.
        ''' </summary>
        Friend _isTotalLine As Boolean

        ''' <summary>
        ''' Spreads the given base, other and report amounts over span periods, skipping period 13,
        ''' as a new system-generated journal. Each period gets a line created from this line with
        ''' the opposite D_C, and a clone of it moved to PlAccount with this line's D_C; the last
        ''' period takes the rounding remainder.
        ''' </summary>
        Public Function GeneratePrepaymentAllocation(ByVal BA As Decimal, ByVal OA As Decimal, ByVal RA As Decimal, ByVal PlAccount As String, ByVal pPeriod As String, ByVal span As Integer, ByVal pdate As String, pDesc As String, ByVal pExtDesc0 As String) As JI

            If Me._isTotalLine Then velvatix.Helper.ExceptionThower.BusinessRuleStop("Total line is not suppose to run payment")
            If String.IsNullOrEmpty(PlAccount) Then velvatix.Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Expenses Account is not defined"))
            ' A zero span is stopped here; a negative span passes and yields an empty journal,
            ' because the period loop exits at once.
            If span = 0 Then velvatix.Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Number of allocation periods is not defined"))
            ' Without a start period the current period is used, in Sun period form.
            If String.IsNullOrEmpty(pPeriod) Then pPeriod = SmartPeriod.CurrentPeriod.toSunPeriod

            Dim periods As New List(Of String)
            ' Each candidate is built fresh from pPeriod and passed i through PeriodSpan; any
            ' whose Period is 13 is skipped, so a span of 3 can use candidates 0, 1 and 3 when
            ' candidate 2 is period 13. The loop ends once span periods are collected or after
            ' 1001 candidates.
            For i = 0 To 1000
                If periods.Count >= span Then Exit For
                Dim pr As New SmartPeriod(pPeriod)
                pr.PeriodSpan(i)
                If pr.Period <> 13 Then
                    periods.Add(CType(pr.toSunPeriod, String))
                End If
            Next i

            Dim SingleJI = JI.NewSystemGeneratedJI("ALLOC")
            ' With no periods the empty journal is returned before any division by periods.Count.
            If periods.Count = 0 Then Return SingleJI

            ' Each period gets an equal rounded share and the last one takes what is left, so the
            ' parts add back to the totals. Example: BA 100 over 3 periods with RoundBA giving
            ' 33.33 yields 33.33, 33.33 and 100 - 66.66 = 33.34.
            Dim mBA As Decimal = (BA / periods.Count).RoundBA
            Dim mRA As Decimal = (RA / periods.Count).RoundRA
            Dim mOA As Decimal = (OA / periods.Count).RoundOA(ConvCode)

            Dim rBA As Decimal = BA - mBA * (periods.Count - 1)
            Dim rRA As Decimal = RA - mRA * (periods.Count - 1)
            Dim rOA As Decimal = OA - mOA * (periods.Count - 1)

            For i = 0 To periods.Count - 1

                ' The period line is added to the journal before its period, date and descriptions
                ' are set; the period string also goes into _importkey.
                Dim nSingleJILine As JILine = JILine.NewJILine(Me, "SYSTM")
                SingleJI.AddLine(nSingleJILine)
                nSingleJILine.Period = periods.Item(i)
                nSingleJILine.TransDate = pdate
                nSingleJILine.Descriptn = pDesc
                nSingleJILine.ExtDesc0 = pExtDesc0
                nSingleJILine._importkey = periods.Item(i)

                ' Only the last period takes the remainder amounts.
                If i = periods.Count - 1 Then
                    nSingleJILine.Amount = rBA
                    nSingleJILine.ReportAmt = rRA
                    nSingleJILine.OtherAmt = rOA
                Else
                    nSingleJILine.Amount = mBA
                    nSingleJILine.ReportAmt = mRA
                    nSingleJILine.OtherAmt = mOA
                End If

                ' This line's D_C is reversed on the period line: "D" gives "C", and any other
                ' code gives "D".
                If D_C = "D" Then
                    nSingleJILine.D_C = "C"
                Else
                    nSingleJILine.D_C = "D"
                End If

                ' The expense clone copies the period line, including its amounts, and differs in
                ' account, descriptions and D_C.
                Dim expenseLine As JILine = nSingleJILine.CloneLine()
                expenseLine.AccntCode = PlAccount
                expenseLine.Descriptn = pDesc
                expenseLine.ExtDesc0 = pExtDesc0
                expenseLine.D_C = D_C

            Next

            Return SingleJI
        End Function

        ''' <summary>
        ''' Returns the analysis code that holds the correspondent account, chosen by the JCA
        ''' AccountHolder setting "T0" to "T9", in either case. Any other setting gives an empty string. It reads
        ''' through the public AnalTn properties, so without account access it returns "Hidden".
        ''' </summary>
        Friend Function GetCorrespondentAccount() As String
            Dim anT As String = JCA.GetJCA.AccountHolder.ToUpper()

            If anT = "T0" Then
                Return AnalT0
            ElseIf anT = "T1" Then
                Return AnalT1
            ElseIf anT = "T2" Then
                Return AnalT2
            ElseIf anT = "T3" Then
                Return AnalT3
            ElseIf anT = "T4" Then
                Return AnalT4
            ElseIf anT = "T5" Then
                Return AnalT5
            ElseIf anT = "T6" Then
                Return AnalT6
            ElseIf anT = "T7" Then
                Return AnalT7
            ElseIf anT = "T8" Then
                Return AnalT8
            ElseIf anT = "T9" Then
                Return AnalT9
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Builds the document-link reference string: the LAReference formula evaluated with this
        ''' line, the account as "CA#" code, the journal type as "JD#" code, the asset code as "AR#"
        ''' code when present, and the references from DocLinkCreator. Blank entries and duplicates
        ''' are dropped and the rest joined with "|".
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

            Dim DOLs As New List(Of String)

            Try

                Dim pse As New Evaluator(eParserSyntax.CommandLine, False)
                pse.AddEnvironmentFunctions(Me)

                DOLs.Add(pse.Parse(DMD.GetDMDInfo.LAReference).value.ToString)

                pse.RemoveEnvironmentFunctions(Me)
            Catch ex As Exception
                ' Any failure while parsing or evaluating the formula stops with a message naming
                ' the formula and the error text.
                ExceptionThower.BusinessRuleStop("Formular {0} is not correct. Detail error:{1}", DMD.GetDMDInfo.LAReference, ex.Message)
            End Try

            ' The account and journal type references are added even when their codes are empty;
            ' "CA#" alone is not blank and so survives the filter below.
            DOLs.Add("CA#" & _accntCode)
            DOLs.Add("JD#" & _jrnalType)

            If Not String.IsNullOrEmpty(_assetCode) Then
                DOLs.Add("AR#" & _assetCode)
            End If

            Dim DOL_itm As List(Of String) = DocLinkCreator.Get_DOL_RefList(Me)

            ' Union keeps the order of DOLs and then adds new items from DocLinkCreator; null or
            ' blank entries are removed. Example: formula result "INV7", account "1000", type "SI"
            ' and no asset give "INV7|CA#1000|JD#SI" plus any extra items.
            Dim allDOL As IEnumerable(Of String) = (From itm In DOLs.Union(DOL_itm) Where itm IsNot Nothing AndAlso itm.Trim <> "" Select itm).Distinct

            ' With nothing left the result is an empty string rather than a join of nothing.
            If allDOL.Count = 0 Then Return String.Empty

            Return String.Join("|", allDOL.ToArray)
        End Function


        ''' <summary>
        ''' Transaction type reported to document linking for ledger lines; the value is fixed.
        ''' </summary>
        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "LDG"
        End Function


        ''' <summary>
        ''' True when the current user may not edit the line: no account access, a row hold by
        ''' another operator, or an account locked for allocation.
        ''' </summary>
        Public Function isLocked() As Boolean Implements ILockable.isLocked

            If _noAccountAccess Then Return True

            ' A hold set by the current user does not lock. After a failed LockMe the holder is
            ' "N/A", which differs from the current user code unless that code is "N/A", so the
            ' line reads as locked; with an account lock, isLockedBy returns the allocation label,
            ' which also reads as locked.
            If _allocInProgress.Equals("Y", StringComparison.OrdinalIgnoreCase) OrElse _inUseFlag.Equals("Y", StringComparison.OrdinalIgnoreCase) Then

                If Not isLockedBy.Equals(velvatix.Helper.Context.velvatixContext.CurrentUserCode, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

            End If

            ' With no hold by another operator, the result is the account lock flag.
            Return _accountIsLocked
        End Function

        ''' <summary>
        ''' Checks the whole journal rather than this line: True when any line of the journal is
        ''' held by another operator.
        ''' </summary>
        Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
            Return JournalIsLocked(_jrnalNo)
        End Function

        ''' <summary>
        ''' Names the holder: "DAG" without account access, the account allocation label when the
        ''' account is locked, otherwise the operator in _holdOpId, which may be empty or "N/A".
        ''' </summary>
        Public Function isLockedBy() As String Implements ILockable.isLockedBy
            If _noAccountAccess Then Return "DAG"

            If _accountIsLocked Then
                Return "SS Account Allocation"
            End If
            Return _holdOpId
        End Function

        ''' <summary>
        ''' Explains only the access and account-lock cases; a row hold by another operator gives an
        ''' empty message.
        ''' </summary>
        Public Function LockingMessage() As String Implements ILockable.LockingMessage
            If _noAccountAccess Then Return SatResourceProxy.ResStr("You don't have access to account, using in this transaction")
            If _accountIsLocked Then Return String.Format(SatResourceProxy.ResStr("Account {0} has been locked by Account Allocation function."), _accntCode)
            Return String.Empty
        End Function

        ''' <summary>
        ''' Escapes text for the SQL built in the XML literals below by doubling single quotes, so
        ''' AB'C becomes AB''C; Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            Return If(value, String.Empty).Replace("'", "''")
        End Function

        ''' <summary>
        ''' Claims this row for the current operator by setting ALLOC_IN_PROGRESS and HOLD_OP_ID in
        ''' the ledger table, returning True on success and False when another operator holds it; on
        ''' failure the in-memory flags are set so isLocked reports the line as held.
        ''' </summary>
        Public Function LockMe() As Boolean Implements ILockable.LockMe
            ' A hold already recorded in this object for the current user is accepted without a
            ' database round trip.
            If _holdOpId = velvatix.Helper.Context.velvatixContext.CurrentUserCode AndAlso (_allocInProgress = "Y" OrElse _inUseFlag = "Y") Then
                Return True
            End If

            ' Ledger table name from the current ledger code, with each "A" replaced by "L", and
            ' the business entity code: ledger "A" and entity "XYZ" give SALFLDGXYZ.
            Dim dbSpace As String = String.Format("SA{0}FLDG{1}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"), velvatix.Helper.Context.velvatixContext.CurrentBECode)
            Dim Sqlz As String

            ' In the XML literal, &lt;&gt; is the SQL <> operator, and Script.Value returns it
            ' unescaped. Text values go through SqlText, which doubles single quotes. Journal
            ' number and line are integers and are embedded as they are.
            Dim Script As XElement = <Script>
SELECT COUNT(*) FROM  <%= dbSpace %> WHERE [JRNAL_NO] = <%= _jrnalNo %> AND [JRNAL_LINE] = <%= _jrnalLine %> AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y') AND [HOLD_OP_ID] &lt;&gt; '<%= SqlText(velvatix.Helper.Context.velvatixContext.CurrentUserCode) %>'
                                     </Script>
            Sqlz = Script.Value
            Dim heldSql As String = Sqlz
            ' The count query is kept in heldSql so the same check can run again after the update.
            Dim heldByOther As Boolean = SQLCommander.GetScalarInteger(Sqlz, "") > 0

            ' Held by someone else: the object is marked in use by "N/A" so isLocked returns True,
            ' and the database is not touched.
            If heldByOther Then
                _inUseFlag = "Y"
                _holdOpId = "N/A"
                Return False
            End If

            ' The in-memory flags are set before the UPDATE is sent, so this object treats the row
            ' as its own from here on, unless another operator took the row first.
            _allocInProgress = "Y"
            _holdOpId = velvatix.Helper.Context.velvatixContext.CurrentUserCode

            ' The update changes the row only when no other operator holds it, so a competing hold
            ' stays as it is instead of being overwritten.
            Script = <Script>
UPDATE  <%= dbSpace %> SET [ALLOC_IN_PROGRESS] = 'Y',  HOLD_OP_ID = '<%= SqlText(_holdOpId) %>' WHERE [JRNAL_NO] = <%= _jrnalNo %> AND [JRNAL_LINE] = <%= _jrnalLine %> AND (CASE WHEN ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y') AND [HOLD_OP_ID] &lt;&gt; '<%= SqlText(_holdOpId) %>' THEN 1 ELSE 0 END) = 0</Script>
            Sqlz = Script.Value

            SQLCommander.RunInsertUpdate(Sqlz, "", 0)
            ' The same count runs again after the update; if another operator's hold is found now,
            ' this object takes the locked state, with _allocInProgress still "Y" from above.
            If SQLCommander.GetScalarInteger(heldSql, "") > 0 Then
                _inUseFlag = "Y"
                _holdOpId = "N/A"
                Return False
            End If
            ' The row is now held by the current user both in the database and in this object.
            Return True
        End Function


        ''' <summary>
        ''' Locks every line of this journal through LockJournal.
        ''' </summary>
        Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
            Return LockJournal(_jrnalNo)
        End Function

        ''' <summary>
        ''' Runs on each PropertyChanged of a loaded line: a change that leaves the object dirty
        ''' tries to claim the row, and if another operator holds it the edit is rolled back and the
        ''' line is flagged as held, so setters that check isLocked then exit without changing
        ''' anything.
        ''' </summary>
        Private Sub LQ_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
            ' New lines have no database row to hold yet.
            If Me.IsNew Then Exit Sub
            ' No new attempt is made once isLocked is True; properties whose setters skip
            ' isLocked, such as MemoAmt, can still change in that state.
            If Me.IsDirty AndAlso Not isLocked() Then
                If Me.LockMe Then
                    'Tuka stoj ne pokazuvaj nishto ne pravi nishto:)
                Else
                    ' CancelEdit is CSLA's undo to the last BeginEdit snapshot; the flags are then
                    ' set to "Y" and "N/A" so isLocked reports a hold by another operator.
                    Me.CancelEdit()
                    _allocInProgress = "Y"
                    _holdOpId = "N/A"
                End If
            End If
        End Sub

        ''' <summary>
        ''' Counts lines of the journal held by an operator other than the current one; no rows or
        ''' only own holds give False.
        ''' </summary>
        Public Shared Function JournalIsLocked(ByVal JournalNumber As Integer) As Boolean
            Dim dbSupace As String = String.Format("SA{0}FLDG{1}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"), velvatix.Helper.Context.velvatixContext.CurrentBECode)
            Dim opCode As String = velvatix.Helper.Context.velvatixContext.CurrentUserCode

            Dim Script As XElement = <Script>
SELECT COUNT(*) FROM  <%= dbSupace %> WHERE [JRNAL_NO] = <%= JournalNumber %> AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y') AND [HOLD_OP_ID] &lt;&gt; '<%= SqlText(opCode) %>'
                                     </Script>
            Dim Sqlz As String = Script.Value

            Dim RecCount As Integer = SQLCommander.GetScalarInteger(Sqlz, "")
            Return RecCount > 0
        End Function
        ''' <summary>
        ''' Clears the ALLOC_PROG flag of one account in SSRFACC for the current business entity,
        ''' whoever set it.
        ''' </summary>
        Public Shared Sub UnlockAccount(ByVal pAccountCode As String)
            Dim Script As XElement = <Script>
UPDATE  SSRFACC SET [ALLOC_PROG] = '' 
WHERE [SUN_DB] = '<%= SqlText(velvatix.Helper.Context.velvatixContext.CurrentBECode) %>' AND [ACCNT_CODE]='<%= SqlText(pAccountCode) %>'
                                     </Script>
            Dim Sqlz As String = Script.Value

            SQLCommander.RunInsertUpdate(Sqlz, "", 0)
        End Sub

        ''' <summary>
        ''' Marks every line of the journal as in use by the current operator, unless another
        ''' operator already holds one of them, in which case it returns False and writes nothing.
        ''' </summary>
        Public Shared Function LockJournal(ByVal JournalNumber As Integer) As Boolean

            If JournalIsLocked(JournalNumber) Then Return False

            Dim dbSupace As String = String.Format("SA{0}FLDG{1}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"), velvatix.Helper.Context.velvatixContext.CurrentBECode)
            Dim opCode As String = velvatix.Helper.Context.velvatixContext.CurrentUserCode
            Dim Sqlz As String
            ' The update carries no hold condition, so it sets IN_USE_FLAG and HOLD_OP_ID on all
            ' lines of the journal, including lines this operator already held.
            Dim Script As XElement = <Script>
UPDATE  <%= dbSupace %> SET [IN_USE_FLAG] = 'Y',  HOLD_OP_ID = '<%= SqlText(opCode) %>' WHERE [JRNAL_NO] = <%= JournalNumber %></Script>
            Sqlz = Script.Value
            SQLCommander.RunInsertUpdate(Sqlz, "", 0)
            Return True
        End Function

        ''' <summary>
        ''' Stops any edit when this line's period is not a valid period of the ledger; setters call
        ''' it first, before their lock and permission checks.
        ''' </summary>
        Private Sub CheckPeriodBeforeAmending()
            ' The lookup runs once per object and is cached in _isPeriodClosed.
            If Not _isPeriodClosed.HasValue Then
                _isPeriodClosed = Not (LDInfo.ContainsValidPeriod(_period))
            End If
            If CBool(_isPeriodClosed) Then
                ExceptionThower.BusinessRuleStop("This period is closed for editing. Please ask a user with permission to edit or to open this period")
            End If
        End Sub

        ''' <summary>
        ''' Extension record of this line, created on first use by GetMyESR and returned by every
        ''' later call.
        ''' </summary>
        Private _myESR As ESR

        Public Function GetMyESR() As ESR
            If _myESR Is Nothing Then
                ' An existing record is loaded when one matches account, reference, journal number
                ' and line for the current entity and ledger; otherwise a new one is created with
                ' the same keys.
                If ESR.Exists(_accntCode, _treference, _jrnalNo, _jrnalLine, velvatix.Helper.Context.velvatixContext.CurrentBECode, velvatix.Helper.Context.velvatixContext.CurrentLDG) Then
                    _myESR = ESR.GetESR(_accntCode, _treference, _jrnalNo, _jrnalLine, velvatix.Helper.Context.velvatixContext.CurrentLDG)
                Else
                    _myESR = ESR.NewESR(_accntCode, _treference, _jrnalNo, _jrnalLine)
                End If
            End If
            Return _myESR
        End Function


        ''' <summary>
        ''' The account's template is used when it is not empty; otherwise the journal type's
        ''' extended description template.
        ''' </summary>
        Public Function GetMyESRTemplate() As String
            If Not String.IsNullOrEmpty(GetAccntInfo.EsrTemplate) Then Return GetAccntInfo.EsrTemplate

            Return GetJDInfo.ExtendedDescTemplate
        End Function

        ''' <summary>
        ''' Answers variable lookups from formula evaluation. Names are matched ignoring case and
        ''' several aliases share a value, so "amt", "BA" and "Amount" all give the base amount; an
        ''' unknown name gives an empty string rather than an error.
        ''' </summary>
        Public Function GetVariable(ByVal ContextVariable As String) As iEvalValue Implements iVariableBag.GetVariable
            Select Case ContextVariable.ToUpper
                Case "AC", "ACCOUNT"
                    ' The account code comes from the field, so AccntCode's "Hidden.Acc"
                    ' placeholder does not apply here.
                    Return New EvalVariable(_accntCode, GetType(String))
                Case "BA", "AMT", "AMOUNT"
                    Return New EvalVariable(Amount, GetType(Decimal))
                Case "OA", "OTHER", "OTHERAMOUNT"
                    Return New EvalVariable(OtherAmt, GetType(Decimal))
                Case "TR", "TREF", "TREFERENCE"
                    Return New EvalVariable(_treference, GetType(String))
                Case "DESC", "DESCRIPTN"
                    Return New EvalVariable(_descriptn, GetType(String))
                Case "JT", "JD", "JRNALTYPE"
                    Return New EvalVariable(_jrnalType, GetType(String))
                Case "PRD", "PERIOD"
                    ' The period is handed over as its Sun period number in text form.
                    Return New EvalVariable(_period.toSunPeriod().ToString, GetType(String))
                ' T0 to T9 read the fields directly, unlike the AnalT0 to AnalT9 getters, so no
                ' "Hidden" placeholder is returned.
                Case "T0"
                    Return New EvalVariable(_analT0, GetType(String))
                Case "T1"
                    Return New EvalVariable(_analT1, GetType(String))
                Case "T2"
                    Return New EvalVariable(_analT2, GetType(String))
                Case "T3"
                    Return New EvalVariable(_analT3, GetType(String))
                Case "T4"
                    Return New EvalVariable(_analT4, GetType(String))
                Case "T5"
                    Return New EvalVariable(_analT5, GetType(String))
                Case "T6"
                    Return New EvalVariable(_analT6, GetType(String))
                Case "T7"
                    Return New EvalVariable(_analT7, GetType(String))
                Case "T8"
                    Return New EvalVariable(_analT8, GetType(String))
                Case "T9"
                    Return New EvalVariable(_analT9, GetType(String))
                ' A0 to A9 come from the account's analysis codes, looked up through GetAccntInfo
                ' on each call.
                Case "A0"
                    Return New EvalVariable(GetAccntInfo.AnalA0, GetType(String))
                Case "A1"
                    Return New EvalVariable(GetAccntInfo.AnalA1, GetType(String))
                Case "A2"
                    Return New EvalVariable(GetAccntInfo.AnalA2, GetType(String))
                Case "A3"
                    Return New EvalVariable(GetAccntInfo.AnalA3, GetType(String))
                Case "A4"
                    Return New EvalVariable(GetAccntInfo.AnalA4, GetType(String))
                Case "A5"
                    Return New EvalVariable(GetAccntInfo.AnalA5, GetType(String))
                Case "A6"
                    Return New EvalVariable(GetAccntInfo.AnalA6, GetType(String))
                Case "A7"
                    Return New EvalVariable(GetAccntInfo.AnalA7, GetType(String))
                Case "A8"
                    Return New EvalVariable(GetAccntInfo.AnalA8, GetType(String))
                Case "A9"
                    Return New EvalVariable(GetAccntInfo.AnalA9, GetType(String))
                Case Else
                    Return New EvalVariable(String.Empty, GetType(String))
            End Select
        End Function

        ''' <summary>
        ''' Friend property; a real change raises PropertyChanged, which starts the lock attempt in
        ''' LQ_PropertyChanged like any other edit.
        ''' </summary>
        Friend Property HoldRef() As Integer
            Get
                Return _holdRef
            End Get
            Set(ByVal value As Integer)
                If Not _holdRef.Equals(value) Then
                    _holdRef = value
                    PropertyHasChanged("HoldRef")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Without account access the real code is replaced by "Hidden.Acc".
        ''' </summary>
        Public ReadOnly Property AccntCode() As String
            Get
                If _noAccountAccess Then Return "Hidden.Acc"
                Return _accntCode
            End Get
        End Property

        ''' <summary>
        ''' Period formatted by SmartPeriod with the pattern "yyyy-ppp"; SPeriod gives the Sun
        ''' period number instead.
        ''' </summary>
        Public ReadOnly Property Period() As String
            Get
                Return _period.ToString("yyyy-ppp")
            End Get
        End Property
        Public Function SPeriod() As Integer
            Return _period.toSunPeriod
        End Function

        Public ReadOnly Property TransDate() As String
            Get
                Return _transDate.Text
            End Get
        End Property

        ''' <summary>
        ''' Transaction date as ISO text; TransDate gives the SmartDate's own text form.
        ''' </summary>
        Public ReadOnly Property STransDate() As String
            Get
                Return _transDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        ''' <summary>
        ''' DataObjectField marks the journal number as a key column for data binding, together with
        ''' JrnalLine; the Friend setter does not mark the object dirty.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public Property JrnalNo() As Integer
            Get
                Return _jrnalNo
            End Get
            Friend Set(ByVal value As Integer)
                _jrnalNo = value
            End Set
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public Property JrnalLine() As Integer
            Get
                Return _jrnalLine
            End Get
            Friend Set(ByVal value As Integer)
                _jrnalLine = value
            End Set
        End Property

        ''' <summary>
        ''' Signed base amount; Debit and Credit split it by D_C.
        ''' </summary>
        Public ReadOnly Property Amount() As Decimal
            Get
                Return _amount.Float
            End Get
        End Property

        Public ReadOnly Property D_C() As String
            Get
                Return _dc
            End Get
        End Property

        Public ReadOnly Property JrnalType() As String
            Get
                Return _jrnalType
            End Get
        End Property

        Public Function GetJDInfo() As JDInfo
            Return JDInfoList.GetJDInfo(_jrnalType)
        End Function

        Public Property JrnalSrce() As String
            Get
                Return _jrnalSrce
            End Get
            Set(ByVal value As String)
                _jrnalSrce = value
                PropertyHasChanged("JrnalSrce")
            End Set
        End Property

        Public ReadOnly Property Treference() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _treference
            End Get
        End Property

        Public ReadOnly Property EntryDate() As String
            Get
                Return _entryDate.Text
            End Get
        End Property

        Public ReadOnly Property EntryPrd() As Integer
            Get
                Return _entryPrd
            End Get
        End Property

        Public ReadOnly Property AllocRef() As Integer
            Get
                Return _allocRef
            End Get
        End Property

        ''' <summary>
        ''' The stored Sun date integer is returned as text.
        ''' </summary>
        Public ReadOnly Property AllocDate() As String
            Get
                Return _allocDate
            End Get
        End Property

        Public ReadOnly Property AllocPeriod() As Integer
            Get
                Return _allocPeriod
            End Get
        End Property

        Public ReadOnly Property AssetInd() As String
            Get
                Return _assetInd
            End Get
        End Property

        Public ReadOnly Property AssetCode() As String
            Get
                Return _assetCode
            End Get
        End Property

        Public ReadOnly Property AssetSub() As String
            Get
                Return _assetSub
            End Get
        End Property

        Public ReadOnly Property ConvCode() As String
            Get
                Return _convCode
            End Get
        End Property

        Public ReadOnly Property ConvRate() As Decimal
            Get
                Return _convRate
            End Get
        End Property

        Public ReadOnly Property OtherAmt() As Decimal
            Get
                Return _otherAmt.Float
            End Get
        End Property

        Public ReadOnly Property RoughFlag() As String
            Get
                Return _roughFlag
            End Get
        End Property

        Public ReadOnly Property PostingDate() As Integer
            Get
                Return _postingDate
            End Get
        End Property

        Public ReadOnly Property AllocInProgress() As String
            Get
                Return _allocInProgress
            End Get
        End Property

        ''' <summary>
        ''' CSLA identity of the line: journal number and line joined by a colon, e.g. "1234:5";
        ''' split clones carry a negative line number and so a distinct identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", Me._jrnalNo, Me._jrnalLine)
        End Function

        ''' <summary>
        ''' Looks up the account information for the line's account code on every call.
        ''' </summary>
        Public Function GetAccntInfo() As CAInfo
            Return CAInfoList.GetCAInfo(_accntCode)
        End Function

        Public Function InUseFlag() As String
            Return _inUseFlag
        End Function


        ''' <summary>
        ''' Description text; without account access the getter returns "Hidden.Transaction".
        ''' </summary>
        Public Property Descriptn() As String
            Get
                If _noAccountAccess Then Return "Hidden.Transaction"
                Return _descriptn
            End Get
            Set(ByVal value As String)
                ' Order matters: a closed period raises an error even on a locked line, and a
                ' locked line then ignores the value without any error.
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("Descriptn")
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The date is compared and stored as text through SmartDate, after Nothing is turned into
        ''' an empty string.
        ''' </summary>
        Public Property DueDate() As String
            Get
                Return _dueDate.ToString
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("DueDate")
                value = Nz(value, String.Empty)
                If Not _dueDate.Equals(value) Then
                    _dueDate.Text = value
                    PropertyHasChanged("DueDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Analysis code T0. Without account access the getter returns "Hidden"; the setter checks
        ''' the period, ignores the value on a locked line, throws when the user may not write the
        ''' property, and records only real changes.
        ''' </summary>
        Public Property AnalT0() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT0
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                ' With True as second argument, CSLA's CanWriteProperty throws a security
                ' exception instead of returning False.
                Me.CanWriteProperty("AnalT0", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT0.Equals(value) Then
                    _analT0 = value
                    ' PropertyHasChanged reruns the rules of AnalT0, its TValidator among them,
                    ' and through AddDependantProperty the JrnalSrce permission rule as well.
                    PropertyHasChanged("AnalT0")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalT1 to AnalT9 repeat the AnalT0 getter and setter for their own fields and rules.
        ''' </summary>
        Public Property AnalT1() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT1
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT1", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT1.Equals(value) Then
                    _analT1 = value
                    PropertyHasChanged("AnalT1")
                End If
            End Set
        End Property

        Public Property AnalT2() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT2
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT2", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT2.Equals(value) Then
                    _analT2 = value
                    PropertyHasChanged("AnalT2")
                End If
            End Set
        End Property

        Public Property AnalT3() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT3
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT3", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT3.Equals(value) Then
                    _analT3 = value
                    PropertyHasChanged("AnalT3")
                End If
            End Set
        End Property

        Public Property AnalT4() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT4
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT4", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT4.Equals(value) Then
                    _analT4 = value
                    PropertyHasChanged("AnalT4")
                End If
            End Set
        End Property

        Public Property AnalT5() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT5
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT5", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT5.Equals(value) Then
                    _analT5 = value
                    PropertyHasChanged("AnalT5")
                End If
            End Set
        End Property

        Public Property AnalT6() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT6
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT6", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT6.Equals(value) Then
                    _analT6 = value
                    PropertyHasChanged("AnalT6")
                End If
            End Set
        End Property

        Public Property AnalT7() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT7
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT7", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT7.Equals(value) Then
                    _analT7 = value
                    PropertyHasChanged("AnalT7")
                End If
            End Set
        End Property

        Public Property AnalT8() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT8
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT8", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT8.Equals(value) Then
                    _analT8 = value
                    PropertyHasChanged("AnalT8")
                End If
            End Set
        End Property

        Public Property AnalT9() As String
            Get
                If _noAccountAccess Then Return "Hidden"
                Return _analT9
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If isLocked() Then Exit Property
                Me.CanWriteProperty("AnalT9", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT9.Equals(value) Then
                    _analT9 = value
                    PropertyHasChanged("AnalT9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalDescT0 to AnalDescT9 return their Friend fields unchanged, with no access check.
        ''' </summary>
        Public ReadOnly Property AnalDescT0() As String
            Get
                Return _analDescT0
            End Get
        End Property

        Public ReadOnly Property AnalDescT1() As String
            Get
                Return _analDescT1
            End Get
        End Property

        Public ReadOnly Property AnalDescT2() As String
            Get
                Return _analDescT2
            End Get
        End Property

        Public ReadOnly Property AnalDescT3() As String
            Get
                Return _analDescT3
            End Get
        End Property

        Public ReadOnly Property AnalDescT4() As String
            Get
                Return _analDescT4
            End Get
        End Property

        Public ReadOnly Property AnalDescT5() As String
            Get
                Return _analDescT5
            End Get
        End Property

        Public ReadOnly Property AnalDescT6() As String
            Get
                Return _analDescT6
            End Get
        End Property

        Public ReadOnly Property AnalDescT7() As String
            Get
                Return _analDescT7
            End Get
        End Property

        Public ReadOnly Property AnalDescT8() As String
            Get
                Return _analDescT8
            End Get
        End Property

        Public ReadOnly Property AnalDescT9() As String
            Get
                Return _analDescT9
            End Get
        End Property

        ''' <summary>
        ''' Builds one XML row from the main and extension values; base, other, report and memo
        ''' amounts are negated, so a stored -100 is written as 100, and the extended dates are
        ''' converted to Sun dates.
        ''' </summary>
        Friend Function ToXMLRow() As XElement Implements IXML.ToXMLRow
            Dim newRow As XElement = <row
                                         AccntCode=<%= _accntCode %>
                                         Period=<%= _period.DBValue %>
                                         TransDate=<%= _transDate.DBValue %>
                                         JrnalNo=<%= JrnalNo %>
                                         JrnalLine=<%= JrnalLine %>
                                         Amount=<%= _amount.Float * -1 %>
                                         D_C=<%= _dc %>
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
                                         OtherAmt=<%= OtherAmt * -1 %>
                                         AnalT0=<%= _analT0 %>
                                         AnalT1=<%= _analT1 %>
                                         AnalT2=<%= _analT2 %>
                                         AnalT3=<%= _analT3 %>
                                         AnalT4=<%= _analT4 %>
                                         AnalT5=<%= _analT5 %>
                                         AnalT6=<%= _analT6 %>
                                         AnalT7=<%= _analT7 %>
                                         AnalT8=<%= _analT8 %>
                                         AnalT9=<%= _analT9 %>
                                         ReportAmt=<%= ReportAmt * -1 %>
                                         MemoAmt=<%= MemoAmt * -1 %>
                                         ExtDate0=<%= _extDate0.Date.ToSunDate() %>
                                         ExtDate1=<%= _extDate1.Date.ToSunDate() %>
                                         ExtDate2=<%= _extDate2.Date.ToSunDate() %>
                                         ExtDate3=<%= _extDate3.Date.ToSunDate() %>
                                         ExtDate4=<%= _extDate4.Date.ToSunDate() %>
                                         DocNumPref1=<%= _docNumPref1 %>
                                         DocNumPref2=<%= _docNumPref2 %>
                                         DocNumPref3=<%= _docNumPref3 %>
                                         DocNumPref4=<%= _docNumPref4 %>
                                         DocNumber1=<%= _docNumber1 %>
                                         DocNumber2=<%= _docNumber2 %>
                                         DocNumber3=<%= _docNumber3 %>
                                         DocNumber4=<%= _docNumber4 %>
                                         ExtDesc0=<%= _extDesc0 %>
                                         ExtDesc1=<%= _extDesc1 %>
                                         ExtDesc2=<%= _extDesc2 %>
                                         ExtDesc3=<%= _extDesc3 %>
                                         ExtDesc4=<%= _extDesc4 %>
                                         AllocDate=<%= AllocDate %>
                                         AllocPeriod=<%= AllocPeriod %>
                                         AllocRef=<%= AllocRef %>
                                         RoughFlag=<%= RoughFlag %>
                                         PostingDate=<%= PostingDate %>/>

            Return newRow
        End Function

        ''' <summary>
        ''' On a total line the preset debit total; otherwise the amount when D_C is "D" after
        ''' trimming and upper-casing, and 0 for any other code.
        ''' </summary>
        Public ReadOnly Property Debit As Decimal
            Get
                If _isTotalLine Then Return _totalDr
                ' IIf evaluates both branches and returns Object, which is converted back to
                ' Decimal on return.
                Return IIf(_dc.Trim.ToUpper = "D", _amount.Float, 0)
            End Get
        End Property
        ''' <summary>
        ''' Mirrors Debit for "C" lines, with the credit total on a total line.
        ''' </summary>
        Public ReadOnly Property Credit As Decimal
            Get
                If _isTotalLine Then Return _totalCr
                Return IIf(_dc.Trim.ToUpper = "C", _amount.Float, 0)
            End Get
        End Property

        ''' <summary>
        ''' oDebit and oCredit do the same for the other amount.
        ''' </summary>
        Public ReadOnly Property oDebit As Decimal
            Get
                If _isTotalLine Then Return _totalODr
                Return IIf(_dc.Trim.ToUpper = "D", _otherAmt.Float, 0)
            End Get
        End Property
        Public ReadOnly Property oCredit As Decimal
            Get
                If _isTotalLine Then Return _totalOCr
                Return IIf(_dc.Trim.ToUpper = "C", _otherAmt.Float, 0)
            End Get
        End Property
        ''' <summary>
        ''' CSLA rule on JrnalSrce deciding whether the operator may edit this journal's lines.
        ''' SYSTM journals need the AmendSystemJournal permission; other journals pass when they
        ''' have no source or were entered by the current user, and otherwise need
        ''' AmendJournalOfOtherUser. The failure text goes into e.Description.
        ''' </summary>
        Public Shared Function JournalSourceValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim obj As LQ = CType(Target, LQ)
            If obj._isTotalLine Then Return True

            If obj._jrnalType.Equals("SYSTM") Then
                ' Permission names are the full type name of J, a dot and the action name.
                If velvatix.UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(J).ToString, "AmendSystemJournal")) Then
                    Return True
                End If
                e.Description = SatResourceProxy.ResStr("You don't have permission to edit a SYSTM journal. Check OP - Operator Permission")
                Return False
            End If

            ' A source equal to the current user code passes; this comparison is case-sensitive.
            If (obj.JrnalSrce.Equals(velvatix.Helper.Context.velvatixContext.CurrentUserCode) OrElse String.IsNullOrEmpty(obj.JrnalSrce)) Then Return True

            If velvatix.UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(J).ToString, "AmendJournalOfOtherUser")) Then
                Return True
            End If
            e.Description = SatResourceProxy.ResStr("You don't have permission to edit a journal. Created by other user. Check OP - Operator Permission")
            Return False
        End Function
        ''' <summary>
        ''' Rule for one analysis code: total lines and blank values pass, and any other value must
        ''' be accepted by CATMInfoList.ContainsLiveCode for the category in the rule argument.
        ''' </summary>
        Private Shared Function TValidator(Of T As LQ, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean

            If Target._isTotalLine Then Return True

            ' The value is read through the public property named in the rule argument, so a line
            ' without account access is checked with "Hidden".
            Dim value As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)

            ' Values of only spaces count as blank and pass.
            If String.IsNullOrEmpty(value.Trim) Then Return True

            Return CATMInfoList.ContainsLiveCode(Of T, R)(Target, e)

        End Function
        ''' <summary>
        ''' Registers the journal-source rule and one TValidator per analysis code, then makes edits
        ''' of the analysis codes and the description rerun the JrnalSrce rule, so each such edit
        ''' also checks the operator's journal permissions.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf JournalSourceValidator, "JrnalSrce", 1)

            ' Each AnalRuleArg ties a property name to its category, from AnalT0 with "T0" up to
            ' AnalT9 with "T9".
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT0", "T0"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT1", "T1"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT2", "T2"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT3", "T3"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT4", "T4"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT5", "T5"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT6", "T6"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT7", "T7"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT8", "T8"))
            ValidationRules.AddRule(Of LQ, AnalRuleArg)(AddressOf TValidator(Of LQ, AnalRuleArg), New AnalRuleArg("AnalT9", "T9"))

            ValidationRules.AddDependantProperty("AnalT0", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT1", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT2", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT3", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT4", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT5", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT6", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT7", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT8", "JrnalSrce")
            ValidationRules.AddDependantProperty("AnalT9", "JrnalSrce")
            ValidationRules.AddDependantProperty("Descriptn", "JrnalSrce")
        End Sub
        ''' <summary>
        ''' The shared rules are added before the base class adds its own.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' No authorization rules are defined here.
        ''' </summary>
        Protected Overrides Sub AddAuthorizationRules()
        End Sub

        ''' <summary>
        ''' Factory used while reading a result set; the line is built by the LQ constructor that
        ''' takes the reader.
        ''' </summary>
        Friend Shared Function GetLQ(ByVal dr As Csla.Data.SafeDataReader) As LQ
            Return New LQ(dr)
        End Function

        ''' <summary>
        ''' Loads the main columns, then the extension columns from the same reader; MarkOld leaves
        ''' the object neither new nor dirty, so Insert and Update skip it until it is edited.
        ''' </summary>
        Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
            FetchObject(dr)
            FetchObject_Ext(dr)
            MarkOld()
        End Sub

        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            ' Codes are trimmed on both sides, while reference and description keep leading spaces
            ' and lose only trailing ones.
            _accntCode = dr.GetString("ACCNT_CODE").Trim
            ' Integer dates and periods go into the SmartPeriod and SmartDate fields through their
            ' Text properties.
            _period.Text = dr.GetInt32("PERIOD")
            _transDate.Text = dr.GetInt32("TRANS_DATE")
            _jrnalNo = dr.GetInt32("JRNAL_NO")
            _jrnalLine = dr.GetInt32("JRNAL_LINE")
            _amount.Float = dr.GetDecimal("AMOUNT")
            _dc = dr.GetString("D_C").Trim
            _allocation = dr.GetString("ALLOCATION").Trim
            ' Snapshot of the loaded code for AllocationChanged; _allocation may change later
            ' while this stays as read.
            _oldAllocation = dr.GetString("ALLOCATION").Trim
            _jrnalType = dr.GetString("JRNAL_TYPE").Trim
            _jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
            _treference = dr.GetString("TREFERENCE").TrimEnd()
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd()
            _entryDate.Text = dr.GetInt32("ENTRY_DATE")
            _entryPrd = dr.GetInt32("ENTRY_PRD")
            _dueDate.Text = dr.GetInt32("DUE_DATE")
            _allocRef = dr.GetInt32("ALLOC_REF")
            _allocDate = dr.GetInt32("ALLOC_DATE")
            _allocPeriod = dr.GetInt32("ALLOC_PERIOD")
            _assetInd = dr.GetString("ASSET_IND").Trim
            _assetCode = dr.GetString("ASSET_CODE").Trim
            _assetSub = dr.GetString("ASSET_SUB").Trim
            _convCode = dr.GetString("CONV_CODE").Trim
            _convRate = dr.GetDecimal("CONV_RATE")
            _otherAmt.Float = dr.GetDecimal("OTHER_AMT")
            _otherDp = dr.GetString("OTHER_DP").Trim
            _cleardown = dr.GetString("CLEARDOWN").Trim
            _reversal = dr.GetString("REVERSAL").Trim
            _lossGain = dr.GetString("LOSS_GAIN").Trim
            _roughFlag = dr.GetString("ROUGH_FLAG").Trim
            _inUseFlag = dr.GetString("IN_USE_FLAG").Trim
            _analT0 = dr.GetString("ANAL_T0").Trim
            _analT1 = dr.GetString("ANAL_T1").Trim
            _analT2 = dr.GetString("ANAL_T2").Trim
            _analT3 = dr.GetString("ANAL_T3").Trim
            _analT4 = dr.GetString("ANAL_T4").Trim
            _analT5 = dr.GetString("ANAL_T5").Trim
            _analT6 = dr.GetString("ANAL_T6").Trim
            _analT7 = dr.GetString("ANAL_T7").Trim
            _analT8 = dr.GetString("ANAL_T8").Trim
            _analT9 = dr.GetString("ANAL_T9").Trim
            _postingDate = dr.GetInt32("POSTING_DATE")
            _allocInProgress = dr.GetString("ALLOC_IN_PROGRESS").Trim
            _holdRef = dr.GetInt32("HOLD_REF")
            _holdOpId = dr.GetString("HOLD_OP_ID").Trim
        End Sub

        ''' <summary>
        ''' Reads the extension columns; strings lose only trailing spaces, and the document and
        ''' change timestamps come through GetSmartDate.
        ''' </summary>
        Private Sub FetchObject_Ext(ByVal dr As Csla.Data.SafeDataReader)
            _reportRate = dr.GetDecimal("REPORT_RATE")
            _reportOperator = dr.GetString("REPORT_OPERATOR").TrimEnd()
            _reportAmt.Text = dr.GetDecimal("REPORT_AMT")
            _memoAmt.Text = dr.GetDecimal("MEMO_AMT")
            _cv4Amt.Text = dr.GetDecimal("CV4_AMT")
            _cv4ConvRate = dr.GetDecimal("CV4_CONV_RATE")
            _cv4Operator = dr.GetString("CV4_OPERATOR").TrimEnd()
            _cv4Dp = dr.GetString("CV4_DP").TrimEnd()
            _cv5ConvCode = dr.GetString("CV5_CONV_CODE").TrimEnd()
            _cv5Amt.Text = dr.GetDecimal("CV5_AMT")
            _cv5ConvRate = dr.GetDecimal("CV5_CONV_RATE")
            _cv5Operator = dr.GetString("CV5_OPERATOR").TrimEnd()
            _cv5Dp = dr.GetString("CV5_DP").TrimEnd()
            _splitOrigLine = dr.GetInt32("SPLIT_ORIG_LINE")
            _vchrNum = dr.GetString("VCHR_NUM").TrimEnd()
            _allocId = dr.GetString("ALLOC_ID").TrimEnd()
            _doc1Datetime.Date = dr.GetSmartDate("DOC_1_DATETIME").Date
            _doc2Datetime.Date = dr.GetSmartDate("DOC_2_DATETIME").Date
            _doc3Datetime.Date = dr.GetSmartDate("DOC_3_DATETIME").Date
            _doc4Datetime.Date = dr.GetSmartDate("DOC_4_DATETIME").Date
            _docNumPref1 = dr.GetString("DOC_NUM_PREF_1").TrimEnd()
            _docNumber1 = dr.GetInt32("DOC_NUMBER_1")
            _docNumPref2 = dr.GetString("DOC_NUM_PREF_2").TrimEnd()
            _docNumber2 = dr.GetInt32("DOC_NUMBER_2")
            _docNumPref3 = dr.GetString("DOC_NUM_PREF_3").TrimEnd()
            _docNumber3 = dr.GetInt32("DOC_NUMBER_3")
            _docNumPref4 = dr.GetString("DOC_NUM_PREF_4").TrimEnd()
            _docNumber4 = dr.GetInt32("DOC_NUMBER_4")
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
            _lastChangeDatetime.Date = dr.GetSmartDate("LAST_CHANGE_DATETIME").Date
            _originatedDatetime.Date = dr.GetSmartDate("ORIGINATED_DATETIME").Date
        End Sub

        ''' <summary>
        ''' Writes a dirty line through the per-user insert procedures; clean lines are skipped. A
        ''' pending "Y" is turned into "A" here in any update mode, so AllocationChanged then sees
        ''' "A" and relies on the loaded code and the last pair effect.
        ''' </summary>
        Friend Sub Insert(ByVal cn As SqlClient.SqlConnection, ByVal parent As LQList)
            If Not Me.IsDirty Then Exit Sub
            If _allocation = "Y" Then _allocation = "A"
            ExecuteInsert(cn, parent)
        End Sub

        Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection, ByVal parent As LQList)
            Using cm As SqlClient.SqlCommand = DataAccess.DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                ' The procedure name carries the current user code; user "ABC" calls
                ' velvatix_TEMPLDGABC_Insert. The main row is written before the extension row,
                ' and both use the caller's connection.
                cm.CommandText = String.Format("velvatix_TEMPLDG{0}_Insert", velvatix.Helper.Context.velvatixContext.CurrentUserCode)

                AddInsertParameters(cm, parent)
                cm.ExecuteNonQuery()

            End Using

            Using cm As SqlClient.SqlCommand = DataAccess.DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_TEMPLDG{0}_EXT_Insert", velvatix.Helper.Context.velvatixContext.CurrentUserCode)

                AddInsertExtParameters(cm, parent)
                cm.ExecuteNonQuery()

            End Using
        End Sub

        ''' <summary>
        ''' Parameters of the main row, named after its columns.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand, ByVal parent As LQList)
            cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            cm.Parameters.AddWithValue("@AMOUNT", _amount.Float)
            cm.Parameters.AddWithValue("@D_C", _dc)
            ' In allocation mode with a changed allocation, the parent's next reference, today's
            ' Sun date and the parent's allocation period replace the line's own values; only the
            ' parameters change, the fields keep their old values.
            If parent._updateMode = LQList.UpdateMode.Allocation AndAlso AllocationChanged() Then
                cm.Parameters.AddWithValue("@ALLOC_REF", parent._nextAllocRef)
                cm.Parameters.AddWithValue("@ALLOC_DATE", Today.ToSunDate())
                cm.Parameters.AddWithValue("@ALLOC_PERIOD", parent._allocPeriod.DBValue)
            Else
                cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
                cm.Parameters.AddWithValue("@ALLOC_DATE", _allocDate)
                cm.Parameters.AddWithValue("@ALLOC_PERIOD", _allocPeriod)
            End If
            cm.Parameters.AddWithValue("@ALLOCATION", _allocation)
            cm.Parameters.AddWithValue("@JRNAL_TYPE", _jrnalType)
            cm.Parameters.AddWithValue("@JRNAL_SRCE", _jrnalSrce)
            cm.Parameters.AddWithValue("@TREFERENCE", _treference)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn)
            cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
            cm.Parameters.AddWithValue("@ENTRY_PRD", _entryPrd)
            cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
            cm.Parameters.AddWithValue("@ASSET_IND", _assetInd)
            cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode)
            cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@OTHER_AMT", _otherAmt.Float)
            cm.Parameters.AddWithValue("@OTHER_DP", _otherDp)
            cm.Parameters.AddWithValue("@CLEARDOWN", _cleardown)
            cm.Parameters.AddWithValue("@REVERSAL", _reversal)
            cm.Parameters.AddWithValue("@LOSS_GAIN", _lossGain)
            cm.Parameters.AddWithValue("@ROUGH_FLAG", _roughFlag)
            cm.Parameters.AddWithValue("@IN_USE_FLAG", _inUseFlag)
            cm.Parameters.AddWithValue("@ANAL_T0", _analT0)
            cm.Parameters.AddWithValue("@ANAL_T1", _analT1)
            cm.Parameters.AddWithValue("@ANAL_T2", _analT2)
            cm.Parameters.AddWithValue("@ANAL_T3", _analT3)
            cm.Parameters.AddWithValue("@ANAL_T4", _analT4)
            cm.Parameters.AddWithValue("@ANAL_T5", _analT5)
            cm.Parameters.AddWithValue("@ANAL_T6", _analT6)
            cm.Parameters.AddWithValue("@ANAL_T7", _analT7)
            cm.Parameters.AddWithValue("@ANAL_T8", _analT8)
            cm.Parameters.AddWithValue("@ANAL_T9", _analT9)
            cm.Parameters.AddWithValue("@POSTING_DATE", _postingDate)
            cm.Parameters.AddWithValue("@ALLOC_IN_PROGRESS", _allocInProgress)
            cm.Parameters.AddWithValue("@HOLD_REF", _holdRef)
            cm.Parameters.AddWithValue("@HOLD_OP_ID", _holdOpId)
        End Sub

        ''' <summary>
        ''' Parameters of the extension row: strings trimmed, the period as a Sun period number,
        ''' amounts as Float values, and the current time for both timestamps.
        ''' </summary>
        Private Sub AddInsertExtParameters(ByVal cm As SqlClient.SqlCommand, ByVal parent As LQList)
            cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
            cm.Parameters.AddWithValue("@PERIOD", _period.toSunPeriod)
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            cm.Parameters.AddWithValue("@REPORT_RATE", _reportRate)
            cm.Parameters.AddWithValue("@REPORT_OPERATOR", _reportOperator.Trim)
            cm.Parameters.AddWithValue("@REPORT_AMT", _reportAmt.Float)
            cm.Parameters.AddWithValue("@MEMO_AMT", _memoAmt.Float)
            cm.Parameters.AddWithValue("@CV4_AMT", _cv4Amt.Float)
            cm.Parameters.AddWithValue("@CV4_CONV_RATE", _cv4ConvRate)
            cm.Parameters.AddWithValue("@CV4_OPERATOR", _cv4Operator.Trim)
            cm.Parameters.AddWithValue("@CV4_DP", _cv4Dp.Trim)
            cm.Parameters.AddWithValue("@CV5_CONV_CODE", _cv5ConvCode.Trim)
            cm.Parameters.AddWithValue("@CV5_AMT", _cv5Amt.Float)
            cm.Parameters.AddWithValue("@CV5_CONV_RATE", _cv5ConvRate)
            cm.Parameters.AddWithValue("@CV5_OPERATOR", _cv5Operator.Trim)
            cm.Parameters.AddWithValue("@CV5_DP", _cv5Dp.Trim)
            cm.Parameters.AddWithValue("@SPLIT_ORIG_LINE", _splitOrigLine)
            cm.Parameters.AddWithValue("@VCHR_NUM", _vchrNum.Trim)
            cm.Parameters.AddWithValue("@ALLOC_ID", _allocId.Trim)
            cm.Parameters.AddWithValue("@DOC_1_DATETIME", _doc1Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_2_DATETIME", _doc2Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_3_DATETIME", _doc3Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_4_DATETIME", _doc4Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_1", _docNumPref1.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_1", _docNumber1)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_2", _docNumPref2.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_2", _docNumber2)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_3", _docNumPref3.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_3", _docNumber3)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_4", _docNumPref4.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_4", _docNumber4)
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
            cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
            cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", Now)
        End Sub

        ''' <summary>
        ''' Writes a dirty existing line. In allocation mode a pending "Y" becomes "A" and the line
        ''' takes the parent's next reference, today's Sun date and the parent's period in the
        ''' fields themselves, not only in the parameters.
        ''' </summary>
        Friend Sub Update(ByVal cn As SqlClient.SqlConnection, ByVal parent As LQList)
            If Not Me.IsDirty Then Exit Sub


            If _allocation = "Y" AndAlso parent._updateMode = LQList.UpdateMode.Allocation Then
                _allocation = "A"
                _allocRef = parent._nextAllocRef
                _allocDate = Today.ToSunDate()
                _allocPeriod = parent._allocPeriod.DBValue
            End If

            ExecuteUpdate(cn, parent)

        End Sub
        ''' <summary>
        ''' Uses the same per-user _Insert procedures and main parameters as ExecuteInsert; only the
        ''' extension parameters differ.
        ''' </summary>
        Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection, ByVal parent As LQList)
            Using cm As SqlClient.SqlCommand = DataAccess.DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_TEMPLDG{0}_Insert", velvatix.Helper.Context.velvatixContext.CurrentUserCode)

                AddInsertParameters(cm, parent)
                cm.ExecuteNonQuery()

            End Using
            Using cm As SqlClient.SqlCommand = DataAccess.DataPortalExtensions.CreateSQLCommand(cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_TEMPLDG{0}_EXT_Insert", velvatix.Helper.Context.velvatixContext.CurrentUserCode)

                AddUpdateExtParameters(cm, parent)
                cm.ExecuteNonQuery()

            End Using
        End Sub

        ''' <summary>
        ''' Unlike AddInsertExtParameters, amounts go through DBValue, the originated timestamp
        ''' keeps the loaded value and only the last-change timestamp is set to now.
        ''' </summary>
        Private Sub AddUpdateExtParameters(ByVal cm As SqlClient.SqlCommand, ByVal parent As LQList)
            cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
            cm.Parameters.AddWithValue("@PERIOD", _period.toSunPeriod)
            cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
            cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
            cm.Parameters.AddWithValue("@REPORT_RATE", _reportRate)
            cm.Parameters.AddWithValue("@REPORT_OPERATOR", _reportOperator.Trim)
            cm.Parameters.AddWithValue("@REPORT_AMT", _reportAmt.DBValue)
            cm.Parameters.AddWithValue("@MEMO_AMT", _memoAmt.DBValue)
            cm.Parameters.AddWithValue("@CV4_AMT", _cv4Amt.DBValue)
            cm.Parameters.AddWithValue("@CV4_CONV_RATE", _cv4ConvRate)
            cm.Parameters.AddWithValue("@CV4_OPERATOR", _cv4Operator.Trim)
            cm.Parameters.AddWithValue("@CV4_DP", _cv4Dp.Trim)
            cm.Parameters.AddWithValue("@CV5_CONV_CODE", _cv5ConvCode.Trim)
            cm.Parameters.AddWithValue("@CV5_AMT", _cv5Amt.DBValue)
            cm.Parameters.AddWithValue("@CV5_CONV_RATE", _cv5ConvRate)
            cm.Parameters.AddWithValue("@CV5_OPERATOR", _cv5Operator.Trim)
            cm.Parameters.AddWithValue("@CV5_DP", _cv5Dp.Trim)
            cm.Parameters.AddWithValue("@SPLIT_ORIG_LINE", _splitOrigLine)
            cm.Parameters.AddWithValue("@VCHR_NUM", _vchrNum.Trim)
            cm.Parameters.AddWithValue("@ALLOC_ID", _allocId.Trim)
            cm.Parameters.AddWithValue("@DOC_1_DATETIME", _doc1Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_2_DATETIME", _doc2Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_3_DATETIME", _doc3Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_4_DATETIME", _doc4Datetime.DBValueTime)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_1", _docNumPref1.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_1", _docNumber1)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_2", _docNumPref2.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_2", _docNumber2)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_3", _docNumPref3.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_3", _docNumber3)
            cm.Parameters.AddWithValue("@DOC_NUM_PREF_4", _docNumPref4.Trim)
            cm.Parameters.AddWithValue("@DOC_NUMBER_4", _docNumber4)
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
            cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
            cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", _originatedDatetime.DBValueTime)
        End Sub

        Friend Sub DeleteSelf(ByVal cn As SqlClient.SqlConnection)
            ' if we're not dirty then don't update the database
            If Not Me.IsDirty Then Exit Sub
            ' if we are new then there is nothing to delete
            If Me.IsNew Then Exit Sub

            ExecuteDelete(cn)
            ' set the object to the 'new' state
            Me.MarkNew()
        End Sub

        ''' <summary>
        ''' A delete request reaching this point ends in a business-rule stop; no row is removed
        ''' here.
        ''' </summary>
        Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection)
            ExceptionThower.BusinessRuleStop("Transactions cannot be deleted")
        End Sub

        Public ReadOnly Property ReportRate() As Decimal
            Get
                Return _reportRate
            End Get
        End Property

        Public Function ReportOperator() As String
            Return _reportOperator
        End Function

        Public ReadOnly Property ReportAmt() As Decimal
            Get
                Return _reportAmt.Float
            End Get
        End Property

        ''' <summary>
        ''' MemoAmt and the CV4 and CV5 setters below check the closed period but neither the row
        ''' lock nor write permission; a change still raises PropertyChanged and so the lock
        ''' attempt.
        ''' </summary>
        Public Property MemoAmt() As Decimal
            Get
                Return _memoAmt.Float
            End Get
            Set(ByVal value As Decimal)
                CheckPeriodBeforeAmending()
                If Not _memoAmt.Equals(value) Then
                    _memoAmt.Float = value
                    PropertyHasChanged("MemoAmt")
                End If
            End Set
        End Property

        Public Property Cv4Amt() As Decimal
            Get
                Return _cv4Amt.Float
            End Get
            Set(ByVal value As Decimal)
                CheckPeriodBeforeAmending()
                If Not _cv4Amt.Equals(value) Then
                    _cv4Amt.Float = value
                    PropertyHasChanged("Cv4Amt")
                End If
            End Set
        End Property

        Public Property Cv4ConvRate() As Decimal
            Get
                Return _cv4ConvRate
            End Get
            Set(ByVal value As Decimal)
                CheckPeriodBeforeAmending()
                If Not _cv4ConvRate.Equals(value) Then
                    _cv4ConvRate = value
                    PropertyHasChanged("Cv4ConvRate")
                End If
            End Set
        End Property

        Public Property Cv4Operator() As String
            Get
                Return _cv4Operator
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                ' Nothing becomes an empty string before the comparison, so clearing the operator
                ' stores "".
                value = Nz(value, String.Empty)
                If Not _cv4Operator.Equals(value) Then
                    _cv4Operator = value
                    PropertyHasChanged("Cv4Operator")
                End If
            End Set
        End Property

        Public Property Cv5ConvCode() As String
            Get
                Return _cv5ConvCode
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                value = Nz(value, String.Empty)
                If Not _cv5ConvCode.Equals(value) Then
                    _cv5ConvCode = value
                    PropertyHasChanged("Cv5ConvCode")
                End If
            End Set
        End Property

        Public Property Cv5Amt() As Decimal
            Get
                Return _cv5Amt.Float
            End Get
            Set(ByVal value As Decimal)
                CheckPeriodBeforeAmending()
                If Not _cv5Amt.Equals(value) Then
                    _cv5Amt.Float = value
                    PropertyHasChanged("Cv5Amt")
                End If
            End Set
        End Property

        Public Property Cv5ConvRate() As Decimal
            Get
                Return _cv5ConvRate
            End Get
            Set(ByVal value As Decimal)
                CheckPeriodBeforeAmending()
                If Not _cv5ConvRate.Equals(value) Then
                    _cv5ConvRate = value
                    PropertyHasChanged("Cv5ConvRate")
                End If
            End Set
        End Property

        Public Property Cv5Operator() As String
            Get
                Return _cv5Operator
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                value = Nz(value, String.Empty)
                If Not _cv5Operator.Equals(value) Then
                    _cv5Operator = value
                    PropertyHasChanged("Cv5Operator")
                End If
            End Set
        End Property

        ''' <summary>
        ''' VchrNum and the document number and prefix setters share this pattern: closed-period
        ''' check, Nothing made empty for strings, and a change recorded only when the value
        ''' differs.
        ''' </summary>
        Public Property VchrNum() As String
            Get
                Return _vchrNum
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
                If Not _vchrNum.Equals(value) Then
                    _vchrNum = value
                    PropertyHasChanged("VchrNum")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Document date as ISO text; Doc2Datetime to Doc4Datetime do the same for their fields.
        ''' </summary>
        Public ReadOnly Property Doc1Datetime() As String
            Get
                Return _doc1Datetime.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property Doc2Datetime() As String
            Get
                Return _doc2Datetime.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property Doc3Datetime() As String
            Get
                Return _doc3Datetime.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property Doc4Datetime() As String
            Get
                Return _doc4Datetime.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public Property DocNumPref1() As String
            Get
                Return _docNumPref1
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
                If Not _docNumPref1.Equals(value) Then
                    _docNumPref1 = value
                    PropertyHasChanged("DocNumPref1")
                End If
            End Set
        End Property

        Public Property DocNumber1() As Integer
            Get
                Return _docNumber1
            End Get
            Set(ByVal value As Integer)
                CheckPeriodBeforeAmending()
                If Not _docNumber1.Equals(value) Then
                    _docNumber1 = value
                    PropertyHasChanged("DocNumber1")
                End If
            End Set
        End Property

        Public Property DocNumPref2() As String
            Get
                Return _docNumPref2
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
                If Not _docNumPref2.Equals(value) Then
                    _docNumPref2 = value
                    PropertyHasChanged("DocNumPref2")
                End If
            End Set
        End Property

        Public Property DocNumber2() As Integer
            Get
                Return _docNumber2
            End Get
            Set(ByVal value As Integer)
                CheckPeriodBeforeAmending()
                If Not _docNumber2.Equals(value) Then
                    _docNumber2 = value
                    PropertyHasChanged("DocNumber2")
                End If
            End Set
        End Property

        Public Property DocNumPref3() As String
            Get
                Return _docNumPref3
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
                If Not _docNumPref3.Equals(value) Then
                    _docNumPref3 = value
                    PropertyHasChanged("DocNumPref3")
                End If
            End Set
        End Property

        Public Property DocNumber3() As Integer
            Get
                Return _docNumber3
            End Get
            Set(ByVal value As Integer)
                CheckPeriodBeforeAmending()
                If Not _docNumber3.Equals(value) Then
                    _docNumber3 = value
                    PropertyHasChanged("DocNumber3")
                End If
            End Set
        End Property

        Public Property DocNumPref4() As String
            Get
                Return _docNumPref4
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
                If Not _docNumPref4.Equals(value) Then
                    _docNumPref4 = value
                    PropertyHasChanged("DocNumPref4")
                End If
            End Set
        End Property

        Public Property DocNumber4() As Integer
            Get
                Return _docNumber4
            End Get
            Set(ByVal value As Integer)
                CheckPeriodBeforeAmending()
                If Not _docNumber4.Equals(value) Then
                    _docNumber4 = value
                    PropertyHasChanged("DocNumber4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExtDesc0 to ExtDesc4 add a throwing write-permission check after the period check but,
        ''' unlike the analysis codes, no lock check.
        ''' </summary>
        Public Property ExtDesc0() As String
            Get
                Return _extDesc0
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDesc0", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDesc1", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDesc2", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDesc3", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc4.Equals(value) Then
                    _extDesc4 = value
                    PropertyHasChanged("ExtDesc4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Extended dates are compared and stored as text through SmartDate, with the same checks
        ''' as the extended descriptions.
        ''' </summary>
        Public Property ExtDate0() As String
            Get
                Return _extDate0.Text
            End Get
            Set(ByVal value As String)
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDate0", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDate1", True)
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDate2", True)
                If value Is Nothing Then value = String.Empty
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
                ' Here the write-permission check runs before the period check, so in a closed
                ' period a user without write rights gets the permission error first.
                Me.CanWriteProperty("ExtDate3", True)
                CheckPeriodBeforeAmending()
                If value Is Nothing Then value = String.Empty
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
                CheckPeriodBeforeAmending()
                Me.CanWriteProperty("ExtDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate4.Equals(value) Then
                    _extDate4.Text = value
                    PropertyHasChanged("ExtDate4")
                End If
            End Set
        End Property

        Public Function IsTotalLine() As Boolean
            Return _isTotalLine
        End Function

        ''' <summary>
        ''' Creates the synthetic total line: a fresh LQ flagged as total with the localized
        ''' "Total:" description; its figures come later from SetTotalValue.
        ''' </summary>
        Friend Shared Function NewTotalLine() As LQ
            Dim totalLine As LQ = New LQ
            totalLine._isTotalLine = True
            totalLine._descriptn = SatResourceProxy.ResStr("Total:")
            Return totalLine
        End Function

        ''' <summary>
        ''' Loads the summary figures into a total line; the Dr and Cr pairs are what Debit, Credit,
        ''' oDebit and oCredit report.
        ''' </summary>
        Friend Sub SetTotalValue(ByVal am As Decimal, ByVal oth As Decimal, ByVal mem As Decimal, ByVal rp As Decimal, ByVal Dr As Decimal, ByVal Cr As Decimal, ByVal oDr As Decimal, ByVal oCr As Decimal)
            _amount.Float = am
            _otherAmt.Float = oth
            _memoAmt.Float = mem
            _reportAmt.Float = rp
            _totalDr = Dr
            _totalCr = Cr
            _totalODr = oDr
            _totalOCr = oCr
            ' MarkOld leaves the total line neither new nor dirty, so Insert and Update skip it.
            Me.MarkOld()
        End Sub


    End Class


End Namespace
