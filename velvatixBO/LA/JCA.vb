' Keeps one cached setting that names which field, AnalT0 to AnalT9, receives a correspondent
' account, and fills that field on journal lines from three sources: stored journals by number, a
' J instance and a JI import. The setting is read from the repository key JCA_AccountHolder,
' cached per current BE code by GetJCA, edited through AccountHolder and written back by Save.
' Each processing path clears the chosen field and the _Touched marks, numbers lines into hold
' groups whose running amount returns to zero, then groups by Period, hold reference and
' Treference and writes the opposite side's account code on paired D and C lines.
Imports velvatix.Helper

Namespace LA
Public Class JCA

    ''' <summary>
    ''' Holder value as last loaded from or saved to the repository; every processing method reads
    ''' this one, not the pending value.
    ''' </summary>
    Private _accountHolder As String = String.Empty
    ''' <summary>
    ''' Pending holder set through AccountHolder; it differs from _accountHolder until Save runs.
    ''' </summary>
    Private _newAccountHolder As String = String.Empty
    ''' <summary>
    ''' BE code current when this instance was built; GetJCA compares it to detect a context switch.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Shared cache behind GetJCA; it is cleared by InvalidateCache and rebuilt lazily.
    ''' </summary>
    Private Shared _JCA As JCA = Nothing

    ''' <summary>
    ''' Returns the stored value, the same one the AccountHolder getter returns.
    ''' </summary>
    ReadOnly Property OldHolder() As String
        Get
            Return _accountHolder
        End Get
    End Property
    ''' <summary>
    ''' Returns the pending value that Save would write.
    ''' </summary>
    ReadOnly Property NewHolder() As String
        Get
            Return _newAccountHolder
        End Get
    End Property

    ''' <summary>
    ''' The getter gives the stored holder, but the setter only changes the pending one, so reading
    ''' back right after a set still shows the old value until Save.
    ''' </summary>
    Public Property AccountHolder() As String
        Get
            Return _accountHolder
        End Get
        Set(ByVal value As String)
            '==OK, so it's empty
            value = StrUtilities.Nz(value, String.Empty)
            '----No change
            If _newAccountHolder.Equals(value, StringComparison.OrdinalIgnoreCase) Then Return
            'so it must be either T0, T1,...., okay bad guy you can stay sayter
            If value.MatchesRegExp("^T[0-9]$|^\s*$", True) Then
                ' Accepts a T followed by exactly one digit, or a blank or whitespace-only string;
                ' blank means no field is chosen, so NeedJCAProcessing later returns False.
                _newAccountHolder = value
            Else
                ' Anything else, for example "T10" or "X1", stops with a business-rule error and
                ' the pending value is left unchanged.
                ExceptionThower.BusinessRuleStop("Holder for correspondent account must be in range T0->T9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Private so that instances come only from GetJCA. When the repository read fails, the error
    ''' is logged and both holders stay empty, which turns processing off.
    ''' </summary>
    Private Sub New()
        Try
            Dim Repo As New RFMSCRepository
            If Repo.DataExists("JCA_AccountHolder") Then
                ' Trimmed so that stray spaces around a stored "T3" still match the T0 to T9
                ' cases.
                _accountHolder = Repo.LoadFromRepository("JCA_AccountHolder", False).Trim
                _newAccountHolder = _accountHolder
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        ' Captured outside the Try, so the BE code is recorded even when loading failed.
        _DTB = Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Builds a new instance when none is cached or when the current BE code differs from the one
    ''' captured at build time, so each BE reads its own repository value.
    ''' </summary>
    Public Shared Function GetJCA() As JCA
        '---reload if context has been change
        If _JCA Is Nothing OrElse Not _JCA._DTB.Equals(Helper.Context.velvatixContext.CurrentBECode()) Then _JCA = New JCA()
        Return _JCA
    End Function

    ''' <summary>
    ''' Forces the next GetJCA to reload from the repository.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _JCA = Nothing
    End Sub

    ''' <summary>
    ''' Compares with case sensitivity, so "t1" against "T1" counts as a change even though the
    ''' setter treats them as equal.
    ''' </summary>
    Public Function JCAChanges() As Boolean
        Return Not _accountHolder.Equals(_newAccountHolder)
    End Function

    ''' <summary>
    ''' Writes the pending holder, promotes it to stored, then drops the cache so that the next
    ''' GetJCA reloads the saved value instead of reusing this instance.
    ''' </summary>
    Public Sub Save()
        Dim Repo As New RFMSCRepository
        Repo.SaveToRepository("JCA_AccountHolder", _newAccountHolder, False)
        _accountHolder = _newAccountHolder
        InvalidateCache()
        ' Logs the new holder after the cache is dropped; _accountHolder on this instance already
        ' holds the saved value.
        Alog.Log("JCA", _accountHolder, String.Format("Setting new Corresponding Account : {0} ", _accountHolder), "Update")
    End Sub

    ''' <summary>
    ''' True only when the stored holder, in either case, is T followed by one digit; an empty or
    ''' whitespace holder returns False.
    ''' </summary>
    Public Shared Function NeedJCAProcessing() As Boolean
        If String.IsNullOrEmpty(GetJCA._accountHolder) Then Return False

        Return GetJCA._accountHolder.ToUpper().MatchesRegExp("^T[0-9]$", True)
    End Function

#Region "Single line setter"

    ''' <summary>
    ''' Only the stored values T0 to T9, in either case, select a field; any other value writes nothing. A
    ''' non-empty field is overwritten only with ClearOldValue. The line is marked touched in every
    ''' case except Nothing.
    ''' </summary>
    Private Shared Sub SetJCA(ByVal Line As JLine, ByVal Value As String, Optional ByVal ClearOldValue As Boolean = False)
        ' A Nothing line is skipped and keeps no _Touched mark.
        If Line Is Nothing Then Return
        ' Nz turns a missing value into an empty string, so a reset writes "" rather than Nothing.
        Value = StrUtilities.Nz(Value, String.Empty)
        ' Upper-casing lets a stored "t4" select AnalT4; a holder outside T0 to T9 matches no case
        ' and nothing is written.
        Select Case GetJCA._accountHolder.ToUpper()
            Case "T0"
                If (String.IsNullOrEmpty(Line.AnalT0) OrElse ClearOldValue) Then Line.AnalT0 = Value
            Case "T1"
                If (String.IsNullOrEmpty(Line.AnalT1) OrElse ClearOldValue) Then Line.AnalT1 = Value
            Case "T2"
                If (String.IsNullOrEmpty(Line.AnalT2) OrElse ClearOldValue) Then Line.AnalT2 = Value
            Case "T3"
                If (String.IsNullOrEmpty(Line.AnalT3) OrElse ClearOldValue) Then Line.AnalT3 = Value
            Case "T4"
                If (String.IsNullOrEmpty(Line.AnalT4) OrElse ClearOldValue) Then Line.AnalT4 = Value
            Case "T5"
                If (String.IsNullOrEmpty(Line.AnalT5) OrElse ClearOldValue) Then Line.AnalT5 = Value
            Case "T6"
                If (String.IsNullOrEmpty(Line.AnalT6) OrElse ClearOldValue) Then Line.AnalT6 = Value
            Case "T7"
                If (String.IsNullOrEmpty(Line.AnalT7) OrElse ClearOldValue) Then Line.AnalT7 = Value
            Case "T8"
                If (String.IsNullOrEmpty(Line.AnalT8) OrElse ClearOldValue) Then Line.AnalT8 = Value
            Case "T9"
                If (String.IsNullOrEmpty(Line.AnalT9) OrElse ClearOldValue) Then Line.AnalT9 = Value
        End Select
        ' Set even when the field was left alone because it was already filled; the pairing passes
        ' depend on this to skip lines already handled.
        Line._Touched = True
    End Sub

    ''' <summary>
    ''' Same rule as the JLine overload, applied to import lines.
    ''' </summary>
    Private Shared Sub SetJCA(ByVal Line As JILine, ByVal Value As String, Optional ByVal ClearOldValue As Boolean = False)
        If Line Is Nothing Then Return
        Value = StrUtilities.Nz(Value, String.Empty)
        Select Case GetJCA._accountHolder.ToUpper()
            Case "T0"
                If (String.IsNullOrEmpty(Line.AnalT0) OrElse ClearOldValue) Then Line.AnalT0 = Value
            Case "T1"
                If (String.IsNullOrEmpty(Line.AnalT1) OrElse ClearOldValue) Then Line.AnalT1 = Value
            Case "T2"
                If (String.IsNullOrEmpty(Line.AnalT2) OrElse ClearOldValue) Then Line.AnalT2 = Value
            Case "T3"
                If (String.IsNullOrEmpty(Line.AnalT3) OrElse ClearOldValue) Then Line.AnalT3 = Value
            Case "T4"
                If (String.IsNullOrEmpty(Line.AnalT4) OrElse ClearOldValue) Then Line.AnalT4 = Value
            Case "T5"
                If (String.IsNullOrEmpty(Line.AnalT5) OrElse ClearOldValue) Then Line.AnalT5 = Value
            Case "T6"
                If (String.IsNullOrEmpty(Line.AnalT6) OrElse ClearOldValue) Then Line.AnalT6 = Value
            Case "T7"
                If (String.IsNullOrEmpty(Line.AnalT7) OrElse ClearOldValue) Then Line.AnalT7 = Value
            Case "T8"
                If (String.IsNullOrEmpty(Line.AnalT8) OrElse ClearOldValue) Then Line.AnalT8 = Value
            Case "T9"
                If (String.IsNullOrEmpty(Line.AnalT9) OrElse ClearOldValue) Then Line.AnalT9 = Value
        End Select
        Line._Touched = True
    End Sub

    ''' <summary>
    ''' Same rule as the JLine overload, applied to LQ lines.
    ''' </summary>
    Private Shared Sub SetJCA(ByVal Line As LQ, ByVal Value As String, Optional ByVal ClearOldValue As Boolean = False)
        If Line Is Nothing Then Return
        Value = StrUtilities.Nz(Value, String.Empty)
        Select Case GetJCA._accountHolder.ToUpper()
            Case "T0"
                If (String.IsNullOrEmpty(Line.AnalT0) OrElse ClearOldValue) Then Line.AnalT0 = Value
            Case "T1"
                If (String.IsNullOrEmpty(Line.AnalT1) OrElse ClearOldValue) Then Line.AnalT1 = Value
            Case "T2"
                If (String.IsNullOrEmpty(Line.AnalT2) OrElse ClearOldValue) Then Line.AnalT2 = Value
            Case "T3"
                If (String.IsNullOrEmpty(Line.AnalT3) OrElse ClearOldValue) Then Line.AnalT3 = Value
            Case "T4"
                If (String.IsNullOrEmpty(Line.AnalT4) OrElse ClearOldValue) Then Line.AnalT4 = Value
            Case "T5"
                If (String.IsNullOrEmpty(Line.AnalT5) OrElse ClearOldValue) Then Line.AnalT5 = Value
            Case "T6"
                If (String.IsNullOrEmpty(Line.AnalT6) OrElse ClearOldValue) Then Line.AnalT6 = Value
            Case "T7"
                If (String.IsNullOrEmpty(Line.AnalT7) OrElse ClearOldValue) Then Line.AnalT7 = Value
            Case "T8"
                If (String.IsNullOrEmpty(Line.AnalT8) OrElse ClearOldValue) Then Line.AnalT8 = Value
            Case "T9"
                If (String.IsNullOrEmpty(Line.AnalT9) OrElse ClearOldValue) Then Line.AnalT9 = Value
        End Select
        Line._Touched = True
    End Sub

#End Region

#Region "Misc functions"

    ''' <summary>
    ''' Sums Amount over lines that have no correspondent account yet, rounded with RoundBA; a
    ''' non-zero result means those lines alone do not balance.
    ''' </summary>
    Private Shared Function GetUnDefinedJCASum(ByVal _list As LQList) As Decimal
        Return _list.Where(Function(itm) String.IsNullOrEmpty(itm.GetCorrespondentAccount)).Sum(Function(itm) itm.Amount).RoundBA
    End Function


    ''' <summary>
    ''' Assigns HoldRef so that each run of lines, taken in Period, Treference, JrnalLine order and
    ''' skipping account type M, shares one number until the running total returns to zero. Example:
    ''' amounts 100, -100, 50, -30, -20 get HoldRef 1, 1, 2, 2, 2.
    ''' </summary>
    Private Shared Sub PreProcessLQList(ByVal _list As LQList, ByVal IncludeLineWithCorrespondingAccount As Boolean)
        Dim tmp As Decimal = 0D

        ' Renumbers every line when asked to, or when the lines without an account do not balance;
        ' otherwise only those unassigned lines are renumbered.
        If IncludeLineWithCorrespondingAccount OrElse GetUnDefinedJCASum(_list) <> 0 Then
            Dim idx As Integer = 1
            For Each line As LQ In _list.Where(Function(itm) itm.GetAccntInfo.AccntType <> "M").OrderBy(Function(itm) itm.Period).ThenBy(Function(itm) itm.Treference) _
                                                                                        .ThenBy(Function(itm) itm.JrnalLine)
                line.HoldRef = idx
                tmp = tmp + line.Amount
                ' The running total is never reset; it reaches zero again only when a whole block
                ' balances, which closes that block.
                If tmp.RoundBA = 0 Then
                    idx = idx + 1
                End If
            Next
        Else
            ' The highest existing HoldRef over the whole list, including M lines, sets the
            ' starting number, so the new blocks never reuse a number already in use.
            Dim _hr = _list.OrderByDescending(Function(itm) itm.HoldRef)
            Dim idx As Integer = 1
            If _hr.Count > 0 Then idx = _hr(0).HoldRef + 1
            ' Only lines with no correspondent account are numbered here, so lines already filled
            ' keep their groups.
            For Each line In _list.Where(Function(itm) itm.GetAccntInfo.AccntType <> "M" AndAlso String.IsNullOrEmpty(itm.GetCorrespondentAccount)) _
                                    .OrderBy(Function(itm) itm.Period).ThenBy(Function(itm) itm.Treference) _
                                    .ThenBy(Function(itm) itm.JrnalLine)

                line.HoldRef = idx
                tmp = tmp + line.Amount
                If tmp.RoundBA = 0 Then
                    idx = idx + 1
                End If
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Processes one stored journal and saves it. With ResetOldValueFirst True every line is
    ''' renumbered and the chosen field is cleared; with False existing values and groups are kept
    ''' where possible.
    ''' </summary>
    Private Shared Sub ProcessLQ(ByVal JNo As Integer,
                             ByVal ResetOldValueFirst As Boolean)
        '----Ignore if the holder that i'm going to deal 'bad', care only user's selected 
        If Not NeedJCAProcessing() Then Return
        ' Journal numbers that J.Exists rejects are skipped without error, and ProcessRange still
        ' reports them as processed.
        If Not J.Exists(JNo) Then Return

        Dim DrLines As LQList = LQList.GetByJournalNo(JNo)
        '====Make sure everybody is  at right hold reference
        PreProcessLQList(DrLines, ResetOldValueFirst) '' include all line will reset everyline

        '==Reset the corresponding account for eligible cases
        For Each DrLine In DrLines
            ' With ClearOldValue False this writes "" only into a field that is already empty, so
            ' nothing changes; it only serves to mark the line.
            SetJCA(DrLine, String.Empty, ResetOldValueFirst)
            ' Clears the mark that SetJCA just set, so the pairing passes start with every line
            ' untouched.
            DrLine._Touched = False
        Next
        ' Lines pair only within the same Period, HoldRef and Treference, so a balanced block is
        ' matched against itself and not against other blocks.
        Dim _newGrp = From itm In DrLines
                        Group By Period = itm.Period, HoldRef = itm.HoldRef, Treference = itm.Treference
                        Into Group

        For Each grp In _newGrp
            Dim ndg = grp
            ' Lines marked D go into CreditLines and lines marked C into DebitLines; each is
            ' ordered by JrnalLine, which decides which partner the coupling loop finds first.
            Dim CreditLines As List(Of LQ) = ndg.Group.Where(Function(line) line.D_C.Equals("D", StringComparison.OrdinalIgnoreCase) AndAlso line.GetAccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
            Dim DebitLines As List(Of LQ) = ndg.Group.Where(Function(line) line.D_C.Equals("C", StringComparison.OrdinalIgnoreCase) AndAlso line.GetAccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
            Dim CreditAccnt = CreditLines.Select(Function(line) line.AccntCode).Distinct.ToList
            Dim DebitAccnt = DebitLines.Select(Function(line) line.AccntCode).Distinct.ToList
            ' A group with lines on only one side has no opposite account and is left as it is.
            If CreditAccnt.Count = 0 OrElse DebitAccnt.Count = 0 Then 'Ignore
            ElseIf CreditAccnt.Count = 1 AndAlso DebitAccnt.Count = 1 Then
                ' With one account on each side, every line simply gets the other side's single
                ' account.
                For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
            Else
                '---Processing coupling case
                For Each creditline In CreditLines
                    ' Each D line takes the first untouched C line, in JrnalLine order, whose
                    ' amount cancels its own; the SetJCA calls mark both, so a C line is never
                    ' paired twice.
                    For Each debitline In DebitLines.Where(Function(line) Not line._Touched)
                        ' Exact cancellation is needed. Example: D 100 pairs with C -100, but not
                        ' with C -60 and C -40 separately.
                        If debitline.Amount + creditline.Amount = 0 Then
                            SetJCA(creditline, debitline.AccntCode)
                            SetJCA(debitline, creditline.AccntCode)
                            Exit For
                        End If
                    Next
                Next
                '--After Coupling processing, consider the rest lines
                Dim RestCreditAccnt = CreditLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                Dim RestDebitAccnt = DebitLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                ' When every line found a partner the group is done and the single-account fill
                ' below is skipped.
                If RestCreditAccnt.Count = 0 AndAlso RestDebitAccnt.Count = 0 Then Continue For
                ' When the lines left over have one account on each side, each unpaired line gets
                ' the other side's leftover account.
                If RestCreditAccnt.Count = 1 AndAlso RestDebitAccnt.Count = 1 Then
                    '------need to reset Corresponding account
                    For Each Line In CreditLines
                        If Not Line._Touched Then SetJCA(Line, RestDebitAccnt(0))
                    Next
                    For Each Line In DebitLines
                        If Not Line._Touched Then SetJCA(Line, RestCreditAccnt(0))
                    Next
                End If
                '--Zero rest lines
                If CreditAccnt.Count = 1 Then
                    ' Example: D line A 100 against C lines B -60 and C -40 finds no cancelling
                    ' pair and leaves two C accounts, so both C lines get A here while the D line
                    ' stays empty. Only empty fields are written, so pairs already set are kept.
                    For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                End If
                ' The same rule in the other direction: a single C account is written into every D
                ' line whose field is still empty.
                If DebitAccnt.Count = 1 Then
                    For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
                End If
            End If
        Next
        '--Save the change
        DrLines.PostRevision()

    End Sub


#Region "Journal Entry JCA "

    ''' <summary>
    ''' Same hold numbering as PreProcessLQList, always over all non-M lines and using SAmount.
    ''' </summary>
    Private Shared Sub PreProcessJ(ByVal _j As J)
        Dim tmp As Decimal = 0D

        Dim idx As Integer = 1

        For Each line In _j.Lines.Where(Function(itm) itm.AccntInfo.AccntType <> "M") _
            .OrderBy(Function(itm) itm.Period).ThenBy(Function(itm) itm.Treference).ThenBy(Function(itm) itm.JrnalLine)

            line.HoldRef = idx
            tmp = tmp + line.SAmount
            If tmp.RoundBA = 0 Then
                idx = idx + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on a J in memory and does not save; any exception is logged and swallowed, so the
    ''' caller carries on with whatever fields were already written.
    ''' </summary>
    Friend Shared Sub ProcessJE(ByVal _J As J)
        Try
            '----Ignore if the holder that i'm going to deal 'bad', care only user's selected 
            If Not NeedJCAProcessing() Then Return
            '==Reset the corresponding account for eligible cases
            For Each line In _J.Lines
                ' Always clears the chosen field first, so earlier values on this J never survive
                ' a rerun.
                SetJCA(line, String.Empty, True)
                line._Touched = False
            Next

            '====Make sure everybody is  at right hold reference
            PreProcessJ(_J)

            ' Groups are built after PreProcessJ, so they reflect the fresh hold numbers.
            Dim _newGrp = From itm In _J.Lines
                          Group By Period = itm.Period, HoldRef = itm.HoldRef, Treference = itm.Treference
                          Into Group
            For Each grp In _newGrp
                Dim ndg = grp
                Dim CreditLines As List(Of JLine) = ndg.Group.Where(Function(line) line.D_C.Equals("D", StringComparison.OrdinalIgnoreCase) AndAlso line.AccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
                Dim DebitLines As List(Of JLine) = ndg.Group.Where(Function(line) line.D_C.Equals("C", StringComparison.OrdinalIgnoreCase) AndAlso line.AccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
                Dim CreditAccnt = CreditLines.Select(Function(line) line.AccntCode).Distinct.ToList
                Dim DebitAccnt = DebitLines.Select(Function(line) line.AccntCode).Distinct.ToList
                ' The pairing rules match ProcessLQ, with SAmount in place of Amount.
                If CreditAccnt.Count = 0 OrElse DebitAccnt.Count = 0 Then 'Ignore
                ElseIf CreditAccnt.Count = 1 AndAlso DebitAccnt.Count = 1 Then
                    '--one item, just need to reverse
                    For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                    For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
                Else
                    '---Processing coupling case
                    For Each creditline In CreditLines
                        For Each debitline In DebitLines.Where(Function(line) Not line._Touched)
                            ' Pairs only on exact cancellation of SAmount between one D line and
                            ' one untouched C line.
                            If debitline.SAmount + creditline.SAmount = 0 Then
                                SetJCA(creditline, debitline.AccntCode)
                                SetJCA(debitline, creditline.AccntCode)
                                Exit For
                            End If
                        Next
                    Next
                    '--After Coupling processing, consider the rest lines
                    Dim RestCreditAccnt = CreditLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                    Dim RestDebitAccnt = DebitLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                    ' Every line was paired, so this group needs no further filling.
                    If RestCreditAccnt.Count = 0 AndAlso RestDebitAccnt.Count = 0 Then Continue For
                    If RestCreditAccnt.Count = 1 AndAlso RestDebitAccnt.Count = 1 Then
                        '------need to reset Corresponding account
                        For Each Line In CreditLines
                            If Not Line._Touched Then SetJCA(Line, RestDebitAccnt(0))
                        Next
                        For Each Line In DebitLines
                            If Not Line._Touched Then SetJCA(Line, RestCreditAccnt(0))
                        Next
                    End If
                    '--Zero rest lines
                    If CreditAccnt.Count = 1 Then
                        ' A single D account fills every C line still empty, including lines left
                        ' over when no pair or single leftover account was found.
                        For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                    End If
                    If DebitAccnt.Count = 1 Then
                        For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error is only logged, so processing of a J never throws to the caller.
            TextLogger.Log(ex)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Processes each journal number from JFrom to JTo inclusive and returns one progress line per
    ''' journal. When JTo is below JFrom the loop does not run and the result is an empty string.
    ''' </summary>
    Public Shared Function ProcessRange(ByVal JFrom As Integer, _
                                        ByVal JTo As Integer, _
                                        ByVal ResetOldValueFirst As Boolean) As String

        ' A JTo of 0 means only JFrom is processed.
        If JTo = 0 Then JTo = JFrom
        Dim sb As New Text.StringBuilder()
        For jno As Integer = JFrom To JTo
            Try
                ' Each journal runs in its own Try, so one failure is reported and logged while
                ' the remaining numbers are still processed.
                ProcessLQ(jno, ResetOldValueFirst)
                sb.AppendFormat("... JCA processed journal {0}", jno)
                sb.AppendLine()
            Catch ex As Exception
                ' The returned text shows only that the journal failed; the exception detail goes
                ' to the text log.
                sb.AppendFormat("... JCA processing journal {0} failed", jno)
                sb.AppendLine()
                TextLogger.Log("JCA Processing for journal {0} failed. Detail belows.", jno)
                TextLogger.Log(ex)
            End Try
        Next
        ' Lines appear in journal order, one per number attempted.
        Return sb.ToString

    End Function

#Region "Import JCA"

    ''' <summary>
    ''' Same hold numbering as PreProcessJ, writing _holdRef on the import lines.
    ''' </summary>
    Private Shared Sub PreProcessJI(ByVal _ji As JI)
        Dim tmp As Decimal = 0D

        Dim idx As Integer = 1
        For Each line As JILine In _ji.Where(Function(itm) itm.AccntInfo.AccntType <> "M") _
            .OrderBy(Function(itm) itm.Period).ThenBy(Function(itm) itm.Treference).ThenBy(Function(itm) itm.JrnalLine)
            ' Written straight to the backing field, so the group query below reads the same
            ' value.
            line._holdRef = idx
            tmp = tmp + line.SAmount
            If tmp.RoundBA = 0 Then
                idx = idx + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the chosen field on import lines without saving, and logs any exception instead of
    ''' throwing it.
    ''' </summary>
    Friend Shared Sub ProcessJI(ByVal _JI As JI)
        Try
            ' An import flagged with _ignoreJCA is left untouched, field values and _Touched marks
            ' included.
            If _JI._ignoreJCA Then Return
            '==Reset the corresponding account for eligible cases
            For Each line In _JI
                ' The field is cleared and the lines renumbered before the holder check below, so
                ' both steps run even when processing turns out not to be needed; with no valid
                ' holder the clear writes nothing.
                SetJCA(line, String.Empty, True)
                line._Touched = False
            Next
            '====Make sure everybody is  at right hold reference
            PreProcessJI(_JI)
            ' The grouping key uses _holdRef, which PreProcessJI has just set.
            Dim _newGrp = From itm In _JI
                          Group By Period = itm.Period, _holdRef = itm._holdRef, Treference = itm.Treference
                          Into Group

            For Each grp In _newGrp
                Dim ndg = grp
                ' Checked once per group; when it fails the whole method returns at the first
                ' group and no line gets an account.
                If Not NeedJCAProcessing() Then Return
                Dim CreditLines As List(Of JILine) = ndg.Group.Where(Function(line) line.D_C.Equals("D", StringComparison.OrdinalIgnoreCase) AndAlso line.AccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
                Dim DebitLines As List(Of JILine) = ndg.Group.Where(Function(line) line.D_C.Equals("C", StringComparison.OrdinalIgnoreCase) AndAlso line.AccntInfo.AccntType <> "M").OrderBy(Function(line) line.JrnalLine).ToList
                Dim CreditAccnt = CreditLines.Select(Function(line) line.AccntCode).Distinct.ToList
                Dim DebitAccnt = DebitLines.Select(Function(line) line.AccntCode).Distinct.ToList
                If CreditAccnt.Count = 0 OrElse DebitAccnt.Count = 0 Then 'Ignore
                ElseIf CreditAccnt.Count = 1 AndAlso DebitAccnt.Count = 1 Then
                    For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                    For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
                Else
                    '---Processing coupling case
                    For Each creditline In CreditLines
                        For Each debitline In DebitLines.Where(Function(line) Not line._Touched)
                            ' Exact SAmount cancellation pairs one D line with the first untouched
                            ' C line, as in ProcessJE.
                            If debitline.SAmount + creditline.SAmount = 0 Then
                                SetJCA(creditline, debitline.AccntCode)
                                SetJCA(debitline, creditline.AccntCode)
                                Exit For
                            End If
                        Next
                    Next
                    '--After Coupling processing, consider the rest lines
                    Dim RestCreditAccnt = CreditLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                    Dim RestDebitAccnt = DebitLines.Where(Function(line) Not line._Touched).Select(Function(line) line.AccntCode).Distinct.ToList
                    If RestCreditAccnt.Count = 0 AndAlso RestDebitAccnt.Count = 0 Then Continue For
                    If RestCreditAccnt.Count = 1 AndAlso RestDebitAccnt.Count = 1 Then
                        '------need to reset Corresponding account
                        For Each Line In CreditLines
                            If Not Line._Touched Then SetJCA(Line, RestDebitAccnt(0))
                        Next
                        For Each Line In DebitLines
                            If Not Line._Touched Then SetJCA(Line, RestCreditAccnt(0))
                        Next
                    End If
                    '--Zero rest lines
                    If CreditAccnt.Count = 1 Then
                        ' A single D account fills every C line that still has an empty field.
                        For Each Line In DebitLines : SetJCA(Line, CreditAccnt(0)) : Next
                    End If
                    If DebitAccnt.Count = 1 Then
                        For Each Line In CreditLines : SetJCA(Line, DebitAccnt(0)) : Next
                    End If
                End If
            Next
        Catch ex As Exception
            ' Swallowed after logging, so a failure while filling fields never aborts the import.
            TextLogger.Log(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
