' Runs a configured allocation definition over a range of periods and collects the result in one
' shared journal. The constructor loads the definition and its source, ratio and target codes. Run
' calls RunAllocationInPeriod once per period: the source fills a scratch journal, a copy of it is
' filled by the ratio, and the target turns both into lines appended to the shared journal. Run
' then stamps the reference number and date, applies currency and rule checks, and holds, posts or
' exports the journal unless in test mode. RAL_Batch is the screen object: it picks a code and
' sequence range, builds one RAL per matching sequence and runs them all through one journal
' variable. PeriodFrom and PeriodTo must be set before Run.
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.SQLBuilder

Namespace CO
    Public Class RAL
        ''' <summary>
        ''' Journal source given to every journal this class creates, whether in Run or in
        ''' RunAllocationInPeriod.
        ''' </summary>
        Public Const _JRNALSOURCE As String = "ALRUN"
#Region "Properties"
        Private _periodFrom As SmartPeriod = New SmartPeriod 'sun period
        Public Property PeriodFrom As String
            Set(ByVal value As String)
                ' Nz turns Nothing into an empty string, so the SmartPeriod text is never set to
                ' Nothing.
                value = Nz(value, "")
                _periodFrom.Text = value
            End Set
            Get
                Return _periodFrom.Text
            End Get
        End Property
        Private _periodTo As SmartPeriod = New SmartPeriod 'sun period
        Public Property PeriodTo As String
            Set(ByVal value As String)
                value = Nz(value, "")
                _periodTo.Text = value
            End Set
            Get
                Return _periodTo.Text
            End Get
        End Property

        Private _ALSCode As String = ""
        ''' <summary>
        ''' Each access calls GetALSInfo again with the stored code instead of keeping an object, so
        ''' lookups made after Run clears the caches go through the cleared lists.
        ''' </summary>
        Private ReadOnly Property myALSInfo As ALSInfo
            Get
                Return ALSInfoList.GetALSInfo(_ALSCode)
            End Get
        End Property
        Private _ALRCode As String = ""
        Private ReadOnly Property myALRInfo As ALRInfo
            Get
                Return ALRInfoList.GetALRInfo(_ALRCode)
            End Get
        End Property
        Private _ALTCode As String = ""
        Private ReadOnly Property myALTInfo As ALTInfo
            Get
                Return ALTInfoList.GetALTInfo(_ALTCode)
            End Get
        End Property
        ''' <summary>
        ''' Set only in the constructor and not reloaded when Run clears the caches; posting ledger,
        ''' posting option, reference sequence and export name all come from it.
        ''' </summary>
        Private _ALDInfo As ALDInfo = Nothing
        ''' <summary>
        ''' The constructor always overwrites this. In test mode nothing is held, posted or
        ''' exported, and TakeNumber is called with False.
        ''' </summary>
        Private _testMode As Boolean = True
#End Region
#Region "new"
        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="ALD_ID">if value is nothing, try to get value from property</param>
        ''' <param name="IsTest">The object will run in test mode</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ALD_ID As String, ByVal IsTest As Boolean)
            _testMode = IsTest
            'try to fill the allocation information
            _ALDInfo = ALDInfoList.GetALDInfo(ALD_ID)
            ' Stores only the codes; the matching source, ratio and target objects are fetched on
            ' each use through the private lookup properties.
            _ALSCode = _ALDInfo.Source
            _ALRCode = _ALDInfo.Ratio
            _ALTCode = _ALDInfo.Target
        End Sub
#End Region
        ''' <summary>
        ''' Return a generated JI should be consumed by the next allocation block if current one fails
        ''' </summary>
        ''' <param name="pPeriod"></param>
        ''' <remarks></remarks>
        Private Sub RunAllocationInPeriod(ByVal pPeriod As SmartPeriod, ByRef pJI As JI)
            '0. remember the first line is special to return the JI
            If pJI Is Nothing Then
                ' pJI is ByRef, so the first period's call creates the journal in the caller's
                ' variable and later periods append to it.
                pJI = JI.NewSystemGeneratedJIForLedger(_JRNALSOURCE, _ALDInfo.PostingLedger)
            End If
            '1. it is enough that A and R filled the JI at the very beginning
            Dim JIAF As JI = JI.NewSystemGeneratedJIForLedger(_JRNALSOURCE, _ALDInfo.PostingLedger)
            myALSInfo.FillJI(pPeriod, JIAF)
            ' Cloning before the ratio fills it keeps JIAF holding only source lines, so the
            ' target can read source and ratio data apart.
            Dim JIR As JI = JIAF.CloneJI()
            myALRInfo.FillJI(pPeriod, JIR)
            '2: fill line JI
            'some line in JI line is retains information from the old structure, we use ImportKey as ordinal
            Dim JIAllocation As New List(Of JILine)
            myALTInfo.FillJI(pPeriod, JIAllocation, JIAF, JIR)
            '3: add lines to pJI
            'reorder the line by order of import sequence
            For Each _line As JILine In JIAllocation.OrderBy(Function(line) line._importkey)
                _line.Period = pPeriod.toSunPeriod()
                pJI.AddLine(_line)
            Next
        End Sub

        ''' <summary>
        ''' Update reference with the check number
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private Sub Fill_Reference_Date(ByRef pJI As JI, Optional ByVal pTransDate As String = "")
            ' Without a transaction date, today's date in the ledger's date format is used.
            If String.IsNullOrEmpty(pTransDate) Then
                pTransDate = Today.ToSunDate
            End If
            If pJI Is Nothing Then
                Exit Sub
            End If
            '1: take check
            Dim sni As SNInfo
            Dim check As String = ""
            ' If the definition's sequence code is unknown, check stays empty, Treference on every
            ' line is left as it was, but TransDate is still set.
            If SNInfoList.ContainsCode(_ALDInfo.TreferenceSequenceCode, Nothing) Then
                sni = SNInfoList.GetSNInfoByCode(_ALDInfo.TreferenceSequenceCode)
                ' The flag passed is True only outside test mode.
                check = sni.TakeNumber(Not _testMode)
            End If
            '2: now update the check number on the JI
            For Each line As JILine In pJI
                If Not String.IsNullOrEmpty(check) Then
                    line.Treference = check
                End If
                line.TransDate = pTransDate
            Next
        End Sub

        Private Function GetExportFileName() As String
            ' For example code ABC and sequence 10 give "ABC_10_" followed by the current
            ' timestamp, with no extension added.
            Dim fName As String = String.Format("{0}_{1}_{2}", _ALDInfo.Code, _ALDInfo.Sequence, Now.ToDateTimeString())
            Dim FR As New FileRepository
            With My.Computer.FileSystem
                Dim path As String = FileRepository.UserFolder
                path = .CombinePath(path, "Ledger_Posting")
                ' The Ledger_Posting folder under the user folder is created on first export.
                If Not .DirectoryExists(path) Then
                    .CreateDirectory(path)
                End If
                fName = .CombinePath(path, fName)
            End With
            Return fName
        End Function

        Public Sub Run(ByRef pJI As JI, Optional ByVal pTransDate As String = "")
            '0. init
            TextLogger.Log(SatResourceProxy.ResStr("..:|Running {0} - {1}|:."), _ALDInfo.ToString, _ALDInfo.Description)
            ' All four caches are cleared before any lookup of this run; _ALDInfo, already read in
            ' the constructor, is not reloaded.
            ALSInfoList.InvalidateCache()
            ALRInfoList.InvalidateCache()
            ALTInfoList.InvalidateCache()
            ALDInfoList.InvalidateCache()

            '1.filling journal here
            If pJI Is Nothing Then
                pJI = JI.NewSystemGeneratedJIForLedger(_JRNALSOURCE, _ALDInfo.PostingLedger)
            End If
            Dim periodB As SmartPeriod = New SmartPeriod(_periodFrom.toSunPeriod)
            ' Math.Max keeps the end from falling before the start: From 5 and To 3 give an end of
            ' 5, so only period 5 runs.
            Dim periodE As SmartPeriod = New SmartPeriod(Math.Max(_periodTo.toSunPeriod, _periodFrom.toSunPeriod))
            ' The loop ends only because PeriodSpan(1) advances periodB itself; its return value
            ' is discarded.
            While periodB <= periodE
                If Not periodB.IsEmpty() Then
                    RunAllocationInPeriod(periodB, pJI)
                Else
                    ' An empty start period is reported through BusinessRuleStop rather than run.
                    ExceptionThower.BusinessRuleStop("Running Period is not defined")
                End If
                periodB.PeriodSpan(1)
            End While
            '2. after finish filling, there are several things we need to do
            Fill_Reference_Date(pJI, pTransDate)
            pJI.Apply_Multi_Currency()
            pJI.CheckRules()
            '3. posting JI if required
            If _testMode Then
                TextLogger.Log(SatResourceProxy.ResStr("==>Test mode only shows the result on the JI screen"))
            Else
                ' Count is used as a Boolean: zero lines skips posting, any other count goes on.
                If pJI IsNot Nothing AndAlso pJI.Count Then
                    Try
                        Dim jino As Integer
                        'actions are mutal execluded.
                        Select Case _ALDInfo.PostingOption.ToUpper
                            Case "H"
                                'hold
                                jino = pJI.Hold
                                TextLogger.Log(SatResourceProxy.ResStr("==>Allocation Run held a journal with number {0}"), jino)
                                pJI = Nothing
                            Case "P", "R"
                                'post
                                If Not String.IsNullOrEmpty(_ALDInfo.PostingLedger) AndAlso Not String.IsNullOrEmpty(_ALDInfo.PostingLedger.Trim) Then
                                    If Not _ALDInfo.PostingLedger.MatchesRegExp("A|H|L", True) Then
                                        pJI = pJI.CloneToOtherLedger(_ALDInfo.PostingLedger, "")
                                    End If
                                End If
                                If _ALDInfo.PostingOption.ToUpper = "P" Then
                                    Dim reference As Integer = pJI.Post(True, False)
                                    TextLogger.Log(SatResourceProxy.ResStr("==>Allocation Run posted a journal to ledger {0} with number {1}"), pJI.LDG, reference)
                                Else
                                    Dim reference As Integer = pJI.PostRough(True, False)
                                    TextLogger.Log(SatResourceProxy.ResStr("==>Allocation Run posted rough a journal to ledger {0} with number {1}"), pJI.LDG, reference)
                                End If
                                pJI = Nothing
                            Case "F"
                                Dim file As String = GetExportFileName()
                                pJI.Export(file)
                                TextLogger.Log(SatResourceProxy.ResStr("==>Allocation Run export data to file {0}"), file)
                                pJI = Nothing
                            ' Any other option keeps pJI, so RAL_Batch.Run posts it afterwards
                            ' through its own Post.
                            Case Else
                                TextLogger.Log(SatResourceProxy.ResStr("==>Allocation Run shows result on the JI screen"))
                        End Select
                    Catch ex As Exception
                        ' The exception message and a hint are logged, then the whole log text is
                        ' passed to BusinessRuleStop, so the stop carries everything logged so
                        ' far.
                        TextLogger.Log(ex.Message)
                        TextLogger.Log(SatResourceProxy.ResStr("Cannot post(hold) journal during allocation. Run in test mode to check error"))
                        ExceptionThower.BusinessRuleStop(TextLogger.Text)
                    End Try
                End If
            End If
        End Sub

#Region "Ultilities"
        ''' <summary>
        ''' Rewrites PERIOD filters of a query relative to pPeriod: "C" becomes the period's
        ''' DBValue, and a leading sign with digits becomes an offset, so "-2" gives two periods
        ''' before and "+1" the next. Other values stay unchanged.
        ''' </summary>
        Public Shared Sub DecoratePeriodFilter(ByVal pPeriod As SmartPeriod, ByRef pQD As QD)
            Dim period As SmartPeriod = pPeriod
            For Each fd As Field In pQD.Filters
                If fd.MyCode = "PERIOD" Then
                    If (fd.FilterFrom.Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                        fd.FilterFrom = period.DBValue
                    ElseIf fd.FilterFrom.MatchesRegExp("^[/+,/-][0-9]+", True) Then
                        Dim span As Integer
                        span = CInt(Regex.Match(fd.FilterFrom, "^[/+,/-][0-9]+").Value.Trim)
                        ' A new SmartPeriod is built from pPeriod, so PeriodSpan shifts the copy
                        ' and never the caller's period.
                        fd.FilterFrom = New SmartPeriod(period.toSunPeriod.ToString()).PeriodSpan(span).toSunPeriod()
                    End If
                    If (fd.FilterTo.Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                        fd.FilterTo = period.DBValue
                    ElseIf fd.FilterTo.MatchesRegExp("^[/+,/-][0-9]+", True) Then
                        Dim span As Integer
                        span = CInt(Regex.Match(fd.FilterTo, "^[/+,/-][0-9]+").Value.Trim)
                        fd.FilterTo = New SmartPeriod(period.toSunPeriod.ToString()).PeriodSpan(span).toSunPeriod()
                    End If
                End If
            Next
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' CSLA business object behind the allocation screen; it holds the chosen code, sequence range,
    ''' periods and transaction date and drives RAL runs.
    ''' </summary>
    <Serializable()> _
    Public Class RAL_Batch
        Inherits BusinessBase(Of RAL_Batch)
        Implements IGenPartObject

#Region "Business Properties"
        Private _ALD As String = ""
        Public Property ALD() As String
            Get
                Return _ALD
            End Get
            Set(ByVal value As String)
                value = Nz(value, "")
                ' PropertyHasChanged is called only on a real change; in CSLA it marks the object
                ' dirty and rechecks the ALD rules.
                If Not _ALD.Equals(value) Then
                    _ALD = value
                    PropertyHasChanged("ALD")
                End If
            End Set
        End Property

        Private _sequenceFrom As String = ""
        Public Property SequenceFrom() As String
            Get
                Return _sequenceFrom
            End Get
            Set(ByVal value As String)
                ' Unlike ALD and TransDate, the sequence and period setters do not call
                ' PropertyHasChanged, so they do not mark the object dirty or run rules.
                _sequenceFrom = value
            End Set
        End Property

        Private _sequenceTo As String = ""
        Public Property SequenceTo() As String
            Get
                Return _sequenceTo
            End Get
            Set(ByVal value As String)
                _sequenceTo = value
            End Set
        End Property

        Private _periodFrom As SmartPeriod = New SmartPeriod
        Public Property PeriodFrom() As String
            Get
                Return _periodFrom.Text
            End Get
            Set(ByVal value As String)
                _periodFrom.Text = value
            End Set
        End Property

        Private _periodTo As SmartPeriod = New SmartPeriod
        Public Property PeriodTo() As String
            Get
                Return _periodTo.Text
            End Get
            Set(ByVal value As String)
                _periodTo.Text = value
            End Set
        End Property

        Private _transDate As SmartDate = New SmartDate
        Public Property TransDate() As String
            Get
                Return _transDate.Text
            End Get
            Set(ByVal value As String)
                If Not _transDate.Equals(value) Then
                    _transDate.Text = value
                    PropertyHasChanged("TransDate")
                End If
            End Set
        End Property
#End Region

#Region "Business Method"
        Public Function GetTheDirectPostingProfiles() As List(Of String)
            ' Works on a clone so defaulting SequenceTo does not change the screen object.
            Dim batch As RAL_Batch = Me.Clone()
            Dim result As New List(Of String)
            ' An empty SequenceTo takes SequenceFrom, so From "10" alone selects only sequence 10;
            ' the range is inclusive at both ends.
            If String.IsNullOrEmpty(batch.SequenceTo) Then
                batch.SequenceTo = batch.SequenceFrom
            End If
            ' Only definitions of this code that hold, post or post rough are listed, as
            ' "code-description" labels.
            For Each dsi As ALDInfo In (From info As ALDInfo In ALDInfoList.GetALDInfoList() Where info.AldCode.Equals(batch._ALD) AndAlso _
                 (info.Hold OrElse info.Post OrElse info.Rough) Select info).ToList()
                If String.IsNullOrEmpty(batch.SequenceFrom) Then
                    result.Add(dsi.ToString & "-" & dsi.Description)
                Else
                    If (dsi.Sequence >= batch.SequenceFrom AndAlso dsi.Sequence <= batch.SequenceTo) Then
                        result.Add(dsi.ToString & "-" & dsi.Description)
                    End If
                End If
            Next
            Return result
        End Function

        Public Sub BuildJI(ByRef pJI As JI, ByVal isTest As Boolean)
            Dim lstRAL As New List(Of RAL)
            Dim batch As RAL_Batch = Me.Clone()
            ' Validity is checked on Me, not on the clone; a failed check stops before any RAL is
            ' built.
            If Not Me.IsValid Then
                ExceptionThower.BusinessRuleStop("Please select a valid Allocation Profile")
                Exit Sub
            End If
            If String.IsNullOrEmpty(batch.SequenceTo) Then
                batch.SequenceTo = batch.SequenceFrom
            End If
            ' With no SequenceFrom every sequence of the code runs; otherwise only those whose
            ' Code lies in the range.
            If String.IsNullOrEmpty(batch.SequenceFrom) Then
                For Each dsi As ALDSequenceInfo In ALDInfoList.GetALDSequenceByCode(batch.ALD)
                    Dim r As New RAL(dsi.ToString, isTest)
                    lstRAL.Add(r)
                Next
            Else
                For Each dsi As ALDSequenceInfo In ALDInfoList.GetALDSequenceByCode(batch.ALD)
                    If (dsi.Code >= batch.SequenceFrom AndAlso dsi.Code <= batch.SequenceTo) Then
                        Dim r As New RAL(dsi.ToString, isTest)
                        lstRAL.Add(r)
                    End If
                Next
            End If
            ' All RAL objects are created before the first one runs, and an empty range stops here
            ' with nothing run.
            If lstRAL.Count <= 0 Then
                ExceptionThower.BusinessRuleStop("No allocation definition fall into the range you have selected")
                Exit Sub
            End If
            ' The same pJI goes to each run: open journals are extended by the next definition,
            ' while closed ones arrive as Nothing and a new one is started.
            For Each allocation As RAL In lstRAL
                allocation.PeriodFrom = batch.PeriodFrom
                allocation.PeriodTo = batch.PeriodTo
                allocation.Run(pJI, Me._transDate.DBValue.ToString())
            Next
        End Sub

        ''' <summary>The screen's Preview: the journal the batch builds in test mode.</summary>
        Public Function Preview() As JI
            Dim pJI As JI = Nothing
            ' True puts every RAL in test mode, so nothing is held, posted or exported and the
            ' whole journal comes back.
            BuildJI(pJI, True)
            Return pJI
        End Function

        ''' <summary>
        ''' The screen's Run: builds the journal (definitions that hold, post or export do so
        ''' themselves) and posts the journal left through its own Post; gives its number, else 0.
        ''' </summary>
        Public Function Run() As Integer
            Dim pJI As JI = Nothing
            BuildJI(pJI, False)
            ' Returns 0 when every definition already held, posted or exported its journal,
            ' leaving pJI Nothing.
            Return If(pJI Is Nothing, 0, pJI.Post())
        End Function
#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
            ' Priority 0 runs before priority 1; under CSLA's default, the ContainsCode check runs
            ' only when the required-string rule passes.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "ALD", 0)
            ValidationRules.AddRule(AddressOf ALDInfoList.ContainsCode, "ALD", 1)
            ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "TransDate")
        End Sub

        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            MyBase.AddBusinessRules()

            'Add additional business rules here...
        End Sub

#End Region


#Region "IGenPartObject"
        Protected Overrides Function GetIdValue() As Object
            ' A constant id, so all instances share the same CSLA identity.
            Return "RAL"
        End Function
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Returns this same instance; newId is not used.
            Return Me
        End Function

        Public Function GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Loading a code clears the sequence range, so a new code starts with all its
            ' sequences selected.
            _ALD = id
            _sequenceFrom = String.Empty
            _sequenceTo = String.Empty
            Return Me
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' Dim res(2) gives three slots, one per command.
            Dim res(2) As String
            res(0) = "Select"
            res(1) = "Preview"
            res(2) = "Run"
            Return res
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            ' Both name functions report the RAL type, not RAL_Batch.
            Return GetType(RAL).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(RAL).ToString.Leaf()
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
