' Holds a journal as an editable list of JILine rows and carries it from creation or import to a
' stored, numbered journal. Lines arrive through the factory methods, through XML, spreadsheet or
' DataTable import, or through the AddLine helpers, which number each line and stamp the journal
' source on it. Apply_Multi_Currency and Apply_Report_Currency then fill in missing amounts and
' rates. Hold, Post and PostRough check the target and the balance, replace placeholder
' references, set _status and call Save. Save fills sequence numbers and references before the
' base save reaches DataPortal_Update, which allocates the next journal number with two SQL
' queries and inserts or updates each line on one connection.
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports Csla

Namespace LA

''' <summary>
''' The CSLA base list supplies Clone, ApplyEdit, IsValid and the data-portal Save used below; the
''' IQueryWorkSheet members near the end describe this journal to the worksheet.
''' </summary>
<Serializable()> _
Public Class JI
    Inherits BusinessListBase(Of JI, JILine)
    Implements IQueryWorkSheet
#Region "Fields"
    ''' <summary>
    ''' Set from the context in the constructor, and CloneToOtherLedger can replace it on the clone.
    ''' CheckTargetBeforePosting requires it to equal Context.velvatixContext.CurrentBECode unless
    ''' the target check is overridden.
    ''' </summary>
    Dim _DTB As String = String.Empty
    ''' <summary>
    ''' Starts as the context's current ledger, and Hold sets it to "H". It is used to look up
    ''' sequence codes in SNInfoList and to build the ledger table name in GetJournalNumber.
    ''' </summary>
    Dim _LDG As String = String.Empty
    ''' <summary>
    ''' Copied onto every line added through AddLine or AddLines; TakeSequence and
    ''' FillTreferenceForFAJournal read it to pick a sequence code.
    ''' </summary>
    Friend _JrnalSource As String = String.Empty
    ''' <summary>
    ''' Hold accepts only Hold or NewJ and moves the status to toHold, while Post and PostRough set
    ''' toPost or toPostRough just before Save. The fill steps inside Save do nothing when it is
    ''' toHold.
    ''' </summary>
    Friend _status As JStatus
    ''' <summary>
    ''' Assigned in GetJournalNumber during DataPortal_Update; Hold and Post read it from the object
    ''' returned by Save, not from the instance they were called on.
    ''' </summary>
    Friend JrnalNo As Integer
    ''' <summary>
    ''' Lock held while the next journal number is read and written back. It is an instance field,
    ''' so it only orders threads that share this same JI object.
    ''' </summary>
    Dim _locObj As New Object
    ''' <summary>
    ''' When True, PrePostingTask asks every line to calculate its due date before the journal is
    ''' saved.
    ''' </summary>
    Friend _calculateDueDate As Boolean = True
    Friend _ignoreJCA As Boolean = False
#End Region

#Region "Public Methods"
    Public Function LDG() As String
        Return _LDG
    End Function

    Public Function DTB() As String
        Return _DTB
    End Function

    ''' <summary>
    ''' Returns each distinct Period value in the order it is first met in the list; an empty
    ''' journal yields an empty list.
    ''' </summary>
    Public Function Periods() As List(Of String)

        Dim Ps = From line In Me _
            Select line.Period _
            Distinct

        Return Ps.ToList

    End Function

    ''' <summary>
    ''' A null line is ignored. The new line's number is the current count plus one, so adding to a
    ''' journal of 3 lines numbers it 4; this numbering assumes lines are only ever appended.
    ''' </summary>
    Public Sub AddLine(ByVal line As JILine)
        If line Is Nothing Then Exit Sub
        line._jrnalLine = Me.Count + 1
        line.JrnalSrce = _JrnalSource
        Me.Add(line)
    End Sub

    ''' <summary>
    ''' Lines whose IsZero is true are skipped unless ignoreZerolines is False, and skipped lines
    ''' take no number. The kept lines therefore continue the existing numbering without gaps.
    ''' </summary>
    Public Sub AddLines(ByVal lines As IEnumerable(Of JILine), Optional ByVal ignoreZerolines As Boolean = True)

        For i As Integer = 0 To lines.Count - 1
            Dim Line As JILine = lines.ElementAtOrDefault(i)
            If ignoreZerolines AndAlso Line.IsZero Then Continue For
            Line._jrnalLine = Me.Count + 1
            Line.JrnalSrce = _JrnalSource
            Me.Add(Line)
        Next

    End Sub

    ''' <summary>
    ''' Both ByRef totals are reset to zero and then accumulate SAmount and SOtherAmt over the
    ''' lines. The period and reference versions below differ only in the extra filter on SPeriod or
    ''' Treference.
    ''' </summary>
    Private Sub calcJournalBalance(ByRef amount As Decimal, ByRef otherAmt As Decimal)
        amount = 0 : otherAmt = 0
        For Each line In Me
            If Not line.Equals(Me) Then
                amount += line.SAmount
                otherAmt += line.SOtherAmt
            End If
        Next
    End Sub

    Private Sub calcPeriodBalance(ByVal Period As Helper.SmartPeriod, ByRef amount As Decimal, ByRef otherAmt As Decimal)
        amount = 0 : otherAmt = 0
        For Each line In Me
            If Not line.Equals(Me) And line.SPeriod = Period Then
                amount += line.SAmount
                otherAmt += line.SOtherAmt
            End If
        Next
    End Sub

    Private Sub calcTRefBalance(ByVal Tref As String, ByRef amount As Decimal, ByRef otherAmt As Decimal)
        amount = 0 : otherAmt = 0
        For Each line In Me
            If Not line.Equals(Me) And line.Treference = Tref Then
                amount += line.SAmount
                otherAmt += line.SOtherAmt
            End If
        Next
    End Sub

    ''' <summary>
    ''' CSLA's Clone gives a deep copy of the list. Each copied line is then marked new, so
    ''' DataPortal_Update inserts it instead of updating the rows the original lines came from.
    ''' </summary>
    Public Function CloneJI() As JI
        Dim aCloneJI As JI = Me.Clone
        For Each iLine As JILine In aCloneJI
            iLine.SetAsNew()
        Next
        aCloneJI.ApplyEdit()
        Return aCloneJI
    End Function

    ''' <summary>
    ''' Each override applies only when the argument is non-empty and differs from this journal's
    ''' value; otherwise the clone keeps the copied _LDG or _DTB.
    ''' </summary>
    Public Function CloneToOtherLedger(ByVal LedgerCode As String, Optional ByVal BusinessEntity As String = "") As JI
        Dim retJI As JI = CloneJI()
        If Not String.IsNullOrEmpty(LedgerCode) AndAlso Not _LDG.Equals(LedgerCode) Then retJI._LDG = LedgerCode
        If Not String.IsNullOrEmpty(BusinessEntity) AndAlso Not _DTB.Equals(BusinessEntity) Then retJI._DTB = BusinessEntity
        Return retJI
    End Function

    ''' <summary>
    ''' Builds a system-generated journal for the given ledger, with the current user code as its
    ''' source. Each source entry is converted through JILine.NewJILine, and currencies and rules
    ''' are then applied to the whole list.
    ''' </summary>
    Public Shared Function BuildJIFromSJI(ByVal pSJI As BO.SJI, Optional pLedger As String = "") As JI
        pLedger = StrUtilities.Nz(pLedger, Context.velvatixContext.CurrentLDG)

        Dim jil As JI = JI.NewSystemGeneratedJIForLedger(Context.velvatixContext.CurrentUserCode, pLedger)
        For n As Integer = 0 To pSJI.Count - 1

            Dim aline = JILine.NewJILine(pSJI.Item(n))
            ' Lines are numbered from their source position before zero lines are dropped. If the
            ' second of three source entries is zero, the kept lines are numbered 1 and 3. Add is
            ' used directly, so JrnalSrce is not stamped here.
            aline._jrnalLine = n + 1

            If Not aline.IsZero Then
                jil.Add(aline)
            End If

        Next
        ' Runs once all lines are present, because the conversion queries select from the whole
        ' list at once.
        jil.Apply_Multi_Currency()
        jil.CheckRules()

        Return jil
    End Function

    ''' <summary>
    ''' Reads every "row" element into a JILine through JILine.GetJILine and AddLine, wherever it
    ''' sits in the file. It then fills currencies, runs the rules and, when asked and the journal
    ''' is valid, merges lines with Shrink.
    ''' </summary>
    Public Shared Function Import(ByVal IFile As String, Optional ByVal Shrink As Boolean = False) As JI
        If String.IsNullOrEmpty(IFile) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("IfileNameIsEmpty"))

        Dim j As New JI
        Dim jIdoc As XDocument
        ' DTD processing is set to Ignore and the resolver to Nothing, so document type
        ' declarations are skipped and no external resources are fetched while the file loads.
        Dim settings As New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Ignore, .XmlResolver = Nothing}
        Using xr = System.Xml.XmlReader.Create(IFile, settings)
            jIdoc = XDocument.Load(xr)
        End Using

        ' XName.Get with an empty namespace matches only row elements that carry no namespace.
        For Each r As XElement In jIdoc.Descendants(XName.Get("row", ""))

            Dim jLine = JILine.GetJILine(r)
            j.AddLine(jLine)

        Next

        j.Apply_Multi_Currency() 'Calculate amount and other amount

        j.CheckRules()

        ' Only a valid journal is shrunk. An invalid one is returned with its original line
        ' numbers, which BrokenRulesMsg uses in its messages.
        If Shrink AndAlso j.IsValid Then j = j.Shrink

        Return j

    End Function

    ''' <summary>
    ''' When the workbook has no mapped fields, the method returns an empty journal with context
    ''' defaults rather than an error. Otherwise the mapped ranges are read into a DataTable and
    ''' passed to the DataTable overload of Import.
    ''' </summary>
    Public Shared Function ImportFromExcelFile(ByVal IFile As String, Optional ByVal Shrink As Boolean = False) As JI
        If String.IsNullOrEmpty(IFile) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("IfileNameIsEmpty"))

        Dim j As New JI

        Dim reader As New ExcelReader(IFile)
        Dim r = reader.GetMapFields("").Count
        If r > 0 Then
            Dim dt = reader.ReadMappingRanges("")
            j = JI.Import(dt, Shrink)
        End If
        Return j
    End Function

    ''' <summary>
    ''' Each line built by Build_JILines is added unless it is zero, in which case a debug note is
    ''' written. The rules run next, then the optional Shrink, and currency filling comes last.
    ''' </summary>
    Public Shared Function Import(ByVal dt As DataTable, Optional ByVal Shrink As Boolean = False) As JI
        If dt Is Nothing Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Datatable is empty"))

        Dim j As New JI

        TextLogger.Debug("Importing data below to ledger table")
        TextLogger.Debug(dt)

        For Each aLine In dt.Build_JILines(False)

            If Not aLine.IsZero Then
                j.AddLine(aLine)
            Else
                ' The logged number is the one the line came with from Build_JILines, because
                ' AddLine has not renumbered it.
                TextLogger.Debug("Line {0} is ignore because both value equal zero", aLine.JrnalLine)
            End If
        Next


        j.CheckRules()

        If Shrink AndAlso j.IsValid Then j = j.Shrink

        ' Unlike the file overload, conversion here runs after the optional Shrink, so merged
        ' lines are converted from their summed amounts.
        j.Apply_Multi_Currency()

        TextLogger.Debug("Creating {0} journal lines", j.Count)

        Return j

    End Function

    ''' <summary>
    ''' Writes one element per line, produced by ToXMLRow, under a LedgerJournal root in list order.
    ''' Any file already at that path is overwritten.
    ''' </summary>
    Public Sub Export(ByVal ExportFileName As String)
        If String.IsNullOrEmpty(ExportFileName) Then Throw New Exception(SatResourceProxy.ResStr("Export file name is empty"))

        Dim Doc As XDocument

        ' The declaration carries only version 1.0; encoding and standalone are left out.
        Dim xDoc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
        With xDoc
            Dim mRoot As New XElement(XName.Get("LedgerJournal", ""))
            mRoot.Add(From _line In Me Select _line.ToXMLRow)
            .Add(mRoot)
            Doc = xDoc
        End With

        Doc.Save(ExportFileName, SaveOptions.None)

    End Sub
    ''' <summary>
    ''' For each line with a ConvCode, fills whichever of base amount or other amount is missing, or
    ''' derives a spot rate when both are present. It then calls Apply_Report_Currency with False,
    ''' so the caches are not cleared a second time.
    ''' </summary>
    Public Sub Apply_Multi_Currency()

        ' The three converter caches are cleared before any converter is requested below.
        CNInfoList.InvalidateCache()
        CVInfoList.InvalidateCache()
        DCInfoList.InvalidateCache()


        ' All three selections are materialised with ToList before any loop runs. A line whose
        ' base amount is filled in the first loop is therefore not picked up by the third loop in
        ' the same call. For example, SAmount 0, SOtherAmt 100 and ConvCode set puts a line in the
        ' first list only.
        Dim _notsourcejls As List(Of JILine) = (From _line In Me Where _line.SAmount = 0 _
                                          AndAlso _line.SOtherAmt <> 0 _
                                          AndAlso Not String.IsNullOrEmpty(_line.ConvCode) _
                                          Order By _line.ConvCode).ToList


        ' Lines with a base amount but no other amount; the second loop computes the other amount
        ' from the base amount.
        Dim _otheramtjls As List(Of JILine) = (From _line In Me Where _line.SOtherAmt = 0 _
                                         AndAlso _line.SAmount <> 0 _
                                         AndAlso Not String.IsNullOrEmpty(_line.ConvCode) _
                                         Order By _line.ConvCode).ToList
        ' Lines with both amounts present. Only the rate is derived for these, and neither amount
        ' is changed.
        Dim _notsourcejls1 As List(Of JILine) = (From _line In Me Where _line.SOtherAmt <> 0 _
                                           AndAlso _line.SAmount <> 0 _
                                           AndAlso Not String.IsNullOrEmpty(_line.ConvCode) _
                                           Order By _line.ConvCode).ToList

        Dim rate As Decimal = 0
        For Each Line In _notsourcejls
            ' Lines flagged as carrying an imported base amount keep it and have no rate filled
            ' in.
            If Line._isImportBaseAmount Then Continue For
            Dim Converter As ICurrencyConverter
            Converter = CNInfoList.GetConverter(Line.ConvCode, Line)
            ' A rate already on the line wins. A zero rate is replaced by the converter's default,
            ' which is also written back to the line so later steps see the rate that was used.
            If (Line.ConvRate <> 0) Then
                rate = Line.ConvRate
            Else
                rate = Converter.DefaultRate
                Line.ConvRate = rate
            End If
            Line.Amount = Converter.Convert2BaseAmount(Line.SOtherAmt, rate).ToString
        Next

        For Each Line In _otheramtjls
            Dim Converter As ICurrencyConverter = CNInfoList.GetConverter(Line.ConvCode, Line)

            If (Line.ConvRate <> 0) Then
                rate = Line.ConvRate
            Else
                rate = Converter.DefaultRate
                Line.ConvRate = rate
            End If
            Line.OtherAmt = Converter.Convert2OtherAmount(Line.SAmount, rate).ToString

        Next

        For Each Line In _notsourcejls1
            Dim Converter As ICurrencyConverter = CNInfoList.GetConverter(Line.ConvCode, Line)
            ' SpotRate works the rate out from the two amounts already on the line, and the result
            ' overwrites any ConvRate the line had.
            Dim oRate As Decimal = Converter.SpotRate(Line.SAmount, Line.SOtherAmt)
            Line.ConvRate = oRate
        Next
        Apply_Report_Currency(False)
    End Sub

    ''' <summary>
    ''' Sets report amount, report rate and report operator on lines, and exits early when LEX gives
    ''' no report currency.
    ''' </summary>
    Public Sub Apply_Report_Currency(Optional ByVal Invalidate As Boolean = True)
        'if Invalidate is set to False then bypass reinitialize Converter Cache layer
        'use from Apply_Multi_Currency to prevent invalidating the caches twice
        If Invalidate Then
            CNInfoList.InvalidateCache()
            CVInfoList.InvalidateCache()
            DCInfoList.InvalidateCache()
        End If

        Dim RepCur = LEX.GetLEX.ReportCurrency
        If String.IsNullOrEmpty(RepCur) Then Exit Sub

        Dim OA_PIVOT = LEX.GetLEX.OtherAmountIsPivot
        Dim IMP_OA As Boolean = Not OA_PIVOT

        ' When OtherAmountIsPivot is False, report amounts are computed from the base amount with
        ' CNInfoList converters for the report currency. The Else branch computes them from the
        ' other amount with CVInfoList converters chosen per currency, period and account.
        If IMP_OA Then
            'Calculate Report Amount that not Import from other source
            Dim sjls = (From _line In Me Where _line.SAmount <> 0 _
                AndAlso _line.SReportAmt = 0 AndAlso _line._isImportReportAmt = False).ToList
            ' Only lines that have a base amount, no report amount yet and no imported report
            ' amount are filled here.
            For Each Line In sjls
                Dim Converter As ICurrencyConverter = CNInfoList.GetConverter(RepCur, Line)
                ' When the line's own currency is the report currency, the report amount is the
                ' other amount with its sign flipped; SOtherAmt 250 gives ReportAmt -250. The
                ' line's conversion rate is reused as the report rate.
                If RepCur = Line.ConvCode Then
                    Line.ReportAmt = (-1 * Line.SOtherAmt).ToString
                    Line._reportRate = Line.ConvRate
                    Line._reportOperator = Converter.ConvOperator
                Else
                    ' Otherwise the base amount is converted at the report converter's default
                    ' rate, and that rate and operator are recorded on the line.
                    Line.ReportAmt = Converter.Convert2OtherAmount(Line.SAmount, Converter.DefaultRate).ToString
                    Line._reportOperator = Converter.ConvOperator
                    Line._reportRate = Converter.DefaultRate
                End If

            Next
            'Calculate Report Rate that import from other source
            Dim imjls = (From _line In Me Where _line.SAmount <> 0 _
                AndAlso _line.SReportAmt <> 0 AndAlso _line._isImportReportAmt = True).ToList
            ' Lines whose report amount was imported keep it; only the operator and a spot rate,
            ' worked out from the base and report amounts, are set.
            For Each Line In imjls
                Dim Converter As ICurrencyConverter = CNInfoList.GetConverter(RepCur, Line)
                Line._reportOperator = Converter.ConvOperator
                Line._reportRate = Converter.SpotRate(Line.SAmount, Line.SReportAmt)
            Next

        Else
            'Calculate Report Amount that not Import from other source
            Dim sjls = (From _line In Me Where Not String.IsNullOrEmpty(_line.ConvCode) _
                AndAlso _line._isImportReportAmt = False).ToList
            ' Every line with a ConvCode and no imported report amount is handled here, even when
            ' its amounts are zero.
            For Each Line In sjls
                ' Uses the same sign flip as the other branch, but the rate is fixed at 1 with
                ' operator "*".
                If Line.ConvCode = RepCur Then
                    Line.ReportAmt = (-1 * Line.SOtherAmt).ToString
                    Line._reportRate = 1
                    Line._reportOperator = "*"
                Else
                    ' The converter is looked up by the line's currency, period and account, and
                    ' its reporting rate is applied to the other amount.
                    Dim Converter As CVInfo = CVInfoList.GetConverter(Line.ConvCode, Line._period, Line._accntCode)
                    Line.ReportAmt = Converter.Convert2ReportAmount(Line.SOtherAmt, Converter.ReportingRate).ToString
                    Line._reportOperator = Converter.ConvOperator
                    Line._reportRate = Converter.ReportingRate
                End If

            Next
            'Calculate Report Rate that import from other source
            Dim imjls = (From _line In Me Where _line.SOtherAmt <> 0 _
                AndAlso _line.SReportAmt <> 0 AndAlso _line._isImportReportAmt = True).ToList
            ' Imported report amounts are kept. In this branch the spot rate is derived from the
            ' other and report amounts, not from the base amount.
            For Each Line In imjls
                Dim Converter As ICurrencyConverter = CNInfoList.GetConverter(RepCur, Line)
                Line._reportOperator = Converter.ConvOperator
                Line._reportRate = Converter.SpotRate(Line.SOtherAmt, Line.SReportAmt)
            Next

        End If

    End Sub


    ''' <summary>
    ''' Appends one line built from the fields of _DI; nothing is added when both base and other are
    ''' zero.
    ''' </summary>
    Friend Sub AddReversalOfAssetValue(ByVal _DI As BO.FA.DI, ByVal pAccnt As String, ByVal AssetIndicator As String, _
                                       ByVal base As Decimal, ByVal conv As String, ByVal other As Decimal)

        If base = 0 AndAlso other = 0 Then Exit Sub

        Dim _jLine As JILine = JILine.NewJILine("SYSTM", False)
        _jLine.Period = _DI.DispPeriod.toSunPeriod
        ' The description depends only on whether AssetIndicator is "D"; any other value gets the
        ' book-value text.
        _jLine.Descriptn = If(AssetIndicator = "D", SatResourceProxy.ResStr("Dispose Depn Value"), SatResourceProxy.ResStr("Dispose Book Value"))
        _jLine.Treference = _DI.Treference
        _jLine.TransDate = _DI._transDate.Date.ToSunDate
        _jLine.AccntCode = pAccnt
        _jLine.AssetCode = _DI.AssetCode
        _jLine.AssetInd = AssetIndicator
        _jLine.AssetSub = String.Empty

        _jLine.ConvCode = conv : _jLine.OtherAmt = other
        ' Debit or credit follows the sign of base alone: 0 or 120 gives "D", and -120 gives "C".
        _jLine.Amount = base : _jLine.D_C = IIf(base >= 0, "D", "C")

        _jLine.AnalT0 = _DI.AnalT0
        _jLine.AnalT1 = _DI.AnalT1
        _jLine.AnalT2 = _DI.AnalT2
        _jLine.AnalT3 = _DI.AnalT3
        _jLine.AnalT4 = _DI.AnalT4
        _jLine.AnalT5 = _DI.AnalT5
        _jLine.AnalT6 = _DI.AnalT6
        _jLine.AnalT7 = _DI.AnalT7
        _jLine.AnalT8 = _DI.AnalT8
        _jLine.AnalT9 = _DI.AnalT9

        ' AddLine numbers the new line after the existing ones and stamps this journal's source on
        ' it.
        AddLine(_jLine)

    End Sub

    ''' <summary>
    ''' Used by Hold. It throws a ValidationException whose text is the per-line message from
    ''' BrokenRulesMsg.
    ''' </summary>
    Private Sub CheckValidBeforeHolding()
        If Not IsValid Then
            Throw New Csla.Validation.ValidationException(BrokenRulesMsg)
        End If
    End Sub

    ''' <summary>
    ''' Re-runs every line's rules so that IsValid reflects the lines' current values. Broken rules
    ''' are only logged here and are never thrown.
    ''' </summary>
    Public Sub CheckRules()

        For Each line As JILine In Me
            line.CheckRules()
        Next

        If Not IsValid Then TextLogger.Debug(BrokenRulesMsg)
    End Sub

    ''' <summary>
    ''' Only the "A" ledger passes; Hold does not call this itself.
    ''' </summary>
    Public Sub CheckTargetBeforeHolding()
        If _LDG <> "A" Then
            ExceptionThower.BusinessRuleStop("Only journal for actual ledger can be held")
        End If
    End Sub

    ''' <summary>
    ''' Runs in this order: validity check, holdable-status check, placeholder references and due
    ''' dates through PrePostingTask, then status and ledger "H" before Save. It throws when the
    ''' journal is invalid or its status is neither Hold nor NewJ, and returns the journal number of
    ''' the saved copy.
    ''' </summary>
    Public Function Hold() As Integer
        CheckValidBeforeHolding()

        If _status <> JStatus.Hold AndAlso _status <> JStatus.NewJ Then
            Throw New Exception(SatResourceProxy.ResStr("NOTHOLDABLE"))
        Else
            PrePostingTask()
            _status = JStatus.toHold
            _LDG = "H"
            Return Me.Save.JrnalNo
        End If

    End Function

    ''' <summary>
    ''' Requires this journal's _DTB and _LDG to match the current context and the journal to be
    ''' valid. A journal produced by CloneToOtherLedger for another ledger fails here unless
    ''' overrideTarget is set.
    ''' </summary>
    Private Sub CheckTargetBeforePosting()
        If _DTB <> Context.velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal create for Database {0}. You can not post it to current Database {1}"), _DTB, Context.velvatixContext.CurrentBECode)
        End If

        If _LDG <> Context.velvatixContext.CurrentLDG Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal create for Ledger {0}. You can not post it to current ledger {1}"), _LDG, Context.velvatixContext.CurrentLDG)
        End If
        If Not IsValid Then
            Throw New Csla.Validation.ValidationException(BrokenRulesMsg)
        End If
    End Sub

    ''' <summary>
    ''' The target check and the balance check can each be skipped. The copy returned by Save
    ''' carries the new number and runs the asset updates in AfterPostingTask; this instance does
    ''' not.
    ''' </summary>
    Public Function Post(Optional ByVal overrideTarget As Boolean = False _
                         , Optional ByVal overrideBalance As Boolean = False) As Integer

        If Not overrideTarget Then CheckTargetBeforePosting()
        If Not overrideBalance Then CheckBalance()

        PrePostingTask()

        _status = JStatus.toPost

        Dim j As JI = Save()

        Dim _retNum = j.JrnalNo : j.AfterPostingTask()

        Return _retNum

    End Function

    ''' <summary>
    ''' Posts with the balance check skipped and the target check kept.
    ''' </summary>
    Public Function zPost() As Integer
        Return Post(False, True)
    End Function

    ''' <summary>
    ''' Follows the same sequence as Post, but marks the journal toPostRough before saving.
    ''' </summary>
    Public Function PostRough(Optional ByVal overrideTarget As Boolean = False _
                              , Optional ByVal overrideBalance As Boolean = False) As Integer

        If Not overrideTarget Then CheckTargetBeforePosting()
        If Not overrideBalance Then CheckBalance()

        PrePostingTask()

        _status = JStatus.toPostRough

        Dim r As JI = Save()

        Dim _retNum = r.JrnalNo : r.AfterPostingTask()

        Return _retNum

    End Function


    ''' <summary>
    ''' The ledger tested here is the context's current ledger, not _LDG. It returns at once when
    ''' that ledger is not "A" and its BDInfo allows unbalanced journals. Otherwise the reference
    ''' check runs when BalanceBy is "RF", at most one analysis check runs, and the period balance
    ''' is always checked last. The analysis check is the first of T0 to T9 matched by either
    ''' setting. With BalanceBy "RF" and BalanceByTCode "T3", the reference, T3 and period checks
    ''' run in that order.
    ''' </summary>
    Private Sub CheckBalance()

        If Context.velvatixContext.CurrentLDG <> "A" Then
            If BDInfoList.GetBDInfo(Context.velvatixContext.CurrentLDG).AllowsUnbalanceJournal Then Return
        End If

        Dim aBalanceBY As String = LDInfo.GetLDInfo.BalanceBy.ToUpper.Trim

        If aBalanceBY = "RF" Then CheckBalanceByReference()

        Dim Bal_Tx As String = LDInfo.GetLDInfo.BalanceByTCode.ToUpper.Trim

        If aBalanceBY = "T0" OrElse Bal_Tx = "T0" Then
            CheckBalanceByT0()
        ElseIf aBalanceBY = "T1" OrElse Bal_Tx = "T1" Then
            CheckBalanceByT1()
        ElseIf aBalanceBY = "T2" OrElse Bal_Tx = "T2" Then
            CheckBalanceByT2()
        ElseIf aBalanceBY = "T3" OrElse Bal_Tx = "T3" Then
            CheckBalanceByT3()
        ElseIf aBalanceBY = "T4" OrElse Bal_Tx = "T4" Then
            CheckBalanceByT4()
        ElseIf aBalanceBY = "T5" OrElse Bal_Tx = "T5" Then
            CheckBalanceByT5()
        ElseIf aBalanceBY = "T6" OrElse Bal_Tx = "T6" Then
            CheckBalanceByT6()
        ElseIf aBalanceBY = "T7" OrElse Bal_Tx = "T7" Then
            CheckBalanceByT7()
        ElseIf aBalanceBY = "T8" OrElse Bal_Tx = "T8" Then
            CheckBalanceByT8()
        ElseIf aBalanceBY = "T9" OrElse Bal_Tx = "T9" Then
            CheckBalanceByT9()
        End If

        If Not IsBalanceByPeriod() Then
            Throw New Exception(SatResourceProxy.ResStr("JISNOTBALANCEBYPERIOD"))
        End If

    End Sub

    ''' <summary>
    ''' Returns when NeedBalanceByRF is False. Lines with account type "M" are left out, and the
    ''' rest are grouped by Treference with SAmount summed. The report lists every reference total,
    ''' and a stop carrying that full report follows any nonzero total. For example, R1 +100, R1
    ''' -100 and R2 +40 give totals 0 and 40 and stop.
    ''' </summary>
    Private Sub CheckBalanceByReference()
        If LDInfo.GetLDInfo.NeedBalanceByRF = False Then Exit Sub
        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.Treference _
                   Group By _line.Treference Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.Treference, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0} - {1}", _j.ref, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by Transaction Reference.{0} {1}"), Environment.NewLine, sb.ToString)
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByReference_OtherAmt()

    End Sub

    ''' <summary>
    ''' Follows the reference-check pattern, grouped on AnalT0. Each group's period shown is the
    ''' Period of its first line, so a group spanning several periods is reported under one of them.
    ''' The T1 to T9 versions below differ only in the field grouped on and the label passed to the
    ''' message.
    ''' </summary>
    Private Sub CheckBalanceByT0()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT0 _
                   Group By _line.AnalT0 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT0, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T0"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT0_OtherAmt()

    End Sub

    ''' <summary>
    ''' Same as CheckBalanceByT0 but grouped on AnalT1, and followed by the AnalT1 other-amount
    ''' check when the ledger asks for it.
    ''' </summary>
    Private Sub CheckBalanceByT1()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT1 _
                   Group By _line.AnalT1 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT1, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T1"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT1_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT2()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT2 _
                   Group By _line.AnalT2 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT2, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T2"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT2_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT3()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT3 _
                   Group By _line.AnalT3 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT3, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T3"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT3_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT4()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT4 _
                   Group By _line.AnalT4 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT4, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T4"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT4_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT5()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT5 _
                   Group By _line.AnalT5 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT5, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T5"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT5_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT6()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT6 _
                   Group By _line.AnalT6 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT6, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T6"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT6_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT7()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT7 _
                   Group By _line.AnalT7 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT7, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T7"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT7_OtherAmt()

    End Sub

    Private Sub CheckBalanceByT8()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT8 _
                   Group By _line.AnalT8 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT8, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T8"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT8_OtherAmt()

    End Sub

    ''' <summary>
    ''' Last of the analysis checks; groups on AnalT9 and reports with the "T9" label.
    ''' </summary>
    Private Sub CheckBalanceByT9()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT9 _
                   Group By _line.AnalT9 Into p = Group, refTotal = Sum(_line.SAmount) _
                   Select ref = p.First.AnalT9, p = p.First.Period, total = refTotal


        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat(SatResourceProxy.ResStr("Total {0} in Period '{1}' = {2}"), _j.ref, _j.p, _j.total.ToFinancialAmountWithDC)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T9"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then CheckBalanceByT9_OtherAmt()

    End Sub

    ''' <summary>
    ''' Groups by reference and currency together, so each currency within a reference must net to
    ''' zero on its own. R1 with USD +100 and EUR -100 forms two groups, 100 and -100, and fails.
    ''' Totals are formatted with ToOtherAmountString in their own currency.
    ''' </summary>
    Private Sub CheckBalanceByReference_OtherAmt()
        If LDInfo.GetLDInfo.NeedBalanceByRF = False Then Exit Sub
        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.Treference _
                   Group By _line.Treference, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.Treference, conv = p.First.ConvCode, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({1}) - {2}", _j.ref, _j.conv, _j.total.ToOtherAmountString(_j.conv))
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by Transaction Reference.{0} {1}"), Environment.NewLine, sb.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Requires the other amounts to net to zero per analysis value and currency. Unlike the
    ''' reference version, totals are formatted with ToFinancialAmountWithDC, and each report line
    ''' reads value(currency)/period - total.
    ''' </summary>
    Private Sub CheckBalanceByT0_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT0 _
                   Group By _line.AnalT0, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT0, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T0"))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same as the T0 other-amount check but grouped on AnalT1 and currency.
    ''' </summary>
    Private Sub CheckBalanceByT1_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT1 _
                   Group By _line.AnalT1, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT1, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T1"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT2_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT2 _
                   Group By _line.AnalT2, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT2, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T2"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT3_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT3 _
                   Group By _line.AnalT3, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT3, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T3"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT4_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT4 _
                   Group By _line.AnalT4, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT4, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T4"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT5_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT5 _
                   Group By _line.AnalT5, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT5, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T5"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT6_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT6 _
                   Group By _line.AnalT6, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT6, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T6"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT7_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT7 _
                   Group By _line.AnalT7, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT7, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T7"))
            End If
        Next

    End Sub

    Private Sub CheckBalanceByT8_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT8 _
                   Group By _line.AnalT8, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT8, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T8"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Final other-amount check, grouped on AnalT9 and currency and reported under the "T9" label.
    ''' </summary>
    Private Sub CheckBalanceByT9_OtherAmt()

        Dim _jls = From _line In Me Where _line.AccntInfo.AccntType <> "M" _
                   Order By _line.AnalT9 _
                   Group By _line.AnalT9, _line.ConvCode Into p = Group, refTotal = Sum(_line.SOtherAmt) _
                   Select ref = p.First.AnalT9, conv = p.First.ConvCode, p = p.First.Period, total = refTotal

        Dim sb As New Text.StringBuilder
        For Each _j In _jls
            sb.AppendFormat("{0}({3})/{1} - {2}", _j.ref, _j.p, _j.total.ToFinancialAmountWithDC, _j.conv)
            sb.AppendLine()
        Next

        For Each _j In _jls
            If _j.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, sb.ToString, SatResourceProxy.ResStr("T9"))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Each line's base amount is rounded with RoundBA before summing, and "M" accounts are
    ''' excluded. The first pass both collects the distinct periods and sums the whole journal.
    ''' </summary>
    Private Function IsBalanceByPeriod() As Boolean
        Dim oPeriod As New List(Of String)
        Dim sum As Decimal = 0
        For Each jline In Me
            If Not oPeriod.Contains(jline.Period) Then
                oPeriod.Add(jline.Period)

            End If
            If Not jline.AccntInfo.AccntType = "M" Then
                sum = sum + RoundBA(jline.SAmount)
            End If

        Next

        ' With one period, or none, the whole journal total must round to zero, and the
        ' other-amount check is not run.
        If oPeriod.Count <= 1 Then
            Return (RoundBA(sum) = 0)
        Else 'balance each period
            ' The sum is reset once and then keeps growing period by period. Because the first
            ' nonzero running total returns False, this equals requiring each period to net to
            ' zero. Period 1 with +100 and -100, then period 2 with +50 and -40, gives running
            ' totals 0 and then 10, so the result is False.
            sum = 0
            For Each period As String In oPeriod
                For Each jline In Me
                    If jline.Period = period Then
                        If Not jline.AccntInfo.AccntType = "M" Then
                            sum = sum + RoundBA(jline.SAmount)
                        End If
                    End If
                Next

                If Not RoundBA(sum) = 0 Then Return False

            Next
            ' The other-amount period check applies only in the multi-period case, and only when
            ' NeedBalanceByOtherAmt is set.
            Return If(LDInfo.GetLDInfo.NeedBalanceByOtherAmt, IsBalanceByPeriod_OtherAmt, True)
        End If

    End Function
    ''' <summary>
    ''' Uses the same scheme for other amounts, rounding each with RoundOA for its own currency.
    ''' Different currencies are added into one sum, and the sums are compared to zero without
    ''' further rounding.
    ''' </summary>
    Private Function IsBalanceByPeriod_OtherAmt() As Boolean
        Dim oPeriod As New List(Of String)
        Dim sum As Decimal = 0
        For Each jline In Me
            If Not oPeriod.Contains(jline.Period) Then
                oPeriod.Add(jline.Period)

            End If
            If Not jline.AccntInfo.AccntType = "M" Then
                sum = sum + RoundOA(jline.SOtherAmt, jline.ConvCode)
            End If

        Next

        If oPeriod.Count <= 1 Then
            Return (sum = 0)
        Else 'balance each period
            sum = 0
            For Each period As String In oPeriod
                For Each jline In Me
                    If jline.Period = period Then
                        If Not jline.AccntInfo.AccntType = "M" Then
                            sum = sum + RoundOA(jline.SOtherAmt, jline.ConvCode)
                        End If
                    End If
                Next

                If Not sum = 0 Then Return False

            Next
            Return True
        End If

    End Function
    ''' <summary>
    ''' Throws when there are no lines. Each journal type with a line whose Treference is "_#Auto#_"
    ''' or "?" gets one number from TakeTreference, shared by all its placeholder lines. Types for
    ''' which no number comes back keep their placeholders. Any exception is logged, the log is
    ''' flushed and the exception is rethrown, so Hold or Post stops before saving.
    ''' </summary>
    Private Sub PrePostingTask()
        If Me.Count = 0 Then Throw New Exception(SatResourceProxy.ResStr("NOTHINGTOPOST"))
        Try

            Dim jTypes = (From _line In Me Where _line._treference = "_#Auto#_" Or _line._treference = "?" Select _line.JrnalType).Distinct.ToList

            For Each jType In jTypes

                Dim tref = TakeTreference(jType)
                If Not String.IsNullOrEmpty(tref) Then

                    For Each _line As JILine In Me
                        ' The pattern matches "_#Auto#_" anywhere in the value, or a value that is
                        ' exactly "?".
                        If _line.JrnalType = jType AndAlso _line._treference.MatchesRegExp("_#Auto#_|^\?$", True) Then
                            _line._treference = tref
                        End If
                    Next

                End If

            Next

            ' Due dates are calculated for every line, after the references have been replaced.
            If _calculateDueDate Then
                For Each _line In Me
                    _line.CalculateDueDate()
                Next
            End If

        Catch ex As Exception
            TextLogger.Log(ex)
            TextLogger.Flush()
            Throw
        End Try


    End Sub
    ''' <summary>
    ''' Runs on the saved copy after Post or PostRough. Asset codes are wrapped in single quotes and
    ''' made distinct before being passed on. Lines with source "DSPSL" go first to
    ''' UpdateAssetRecordAsDisposed, then every line with an asset code goes to UpdateAssetRecord.
    ''' Each call has its own Try, so a failure is logged and the next call still runs.
    ''' </summary>
    Private Sub AfterPostingTask()
        Try
            Dim _BDIs = (From _line In Me Where _line.JrnalSrce = "DSPSL" AndAlso Not String.IsNullOrEmpty(_line.AssetCode) Select String.Format("'{0}'", _line.AssetCode)).Distinct.ToList
            FA.DI.UpdateAssetRecordAsDisposed(_BDIs)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

        Try
            Dim _DIs = (From _line In Me Where Not String.IsNullOrEmpty(_line.AssetCode) Select String.Format("'{0}'", _line.AssetCode)).Distinct.ToList
            FA.DI.UpdateAssetRecord(_DIs)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Called from Save and skipped for journals being held. Each distinct journal type gets a
    ''' number from TakeSequence, which Fill_TCode then applies to that type's lines together with
    ''' the ledger's SequenceND setting. Errors are logged and swallowed, so Save continues without
    ''' numbers.
    ''' </summary>
    Private Sub FillSequenceNumber()
        Try
            If _status = JStatus.toHold Then Exit Sub

            Dim sNotReservedInJType As String = LDInfo.GetLDInfo.SequenceND

            Dim jTypes = (From _line In Me Select _line.JrnalType).Distinct.ToList

            For Each jType In jTypes

                Dim tcode = TakeSequence(jType)
                If Not String.IsNullOrEmpty(tcode) Then
                    For Each _line In Me
                        If _line.JrnalType = jType Then
                            _line.Fill_TCode(sNotReservedInJType, tcode)
                        End If
                    Next
                End If

            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub
    ''' <summary>
    ''' "SYSTM" types use the ledger's GpSequence for a "PAYMT" source, GdSequence for "DEBIT", and
    ''' no sequence otherwise. Other types use their JDInfo SequenceCode. An empty type, a missing
    ''' code, a code not found for _LDG, or any exception all give an empty string.
    ''' </summary>
    Private Function TakeSequence(ByVal JType As String, Optional ByVal DoUpdate As Boolean = True) As String

        Try
            If String.IsNullOrEmpty(JType) Then Return String.Empty

            Dim aSeqCode As String = String.Empty

            If JType.Equals("SYSTM") Then

                If _JrnalSource.Equals("PAYMT") Then

                    aSeqCode = LDInfo.GetLDInfo.GpSequence

                ElseIf _JrnalSource.Equals("DEBIT") Then

                    aSeqCode = LDInfo.GetLDInfo.GdSequence

                End If
            Else

                Dim aJDInfo = JDInfoList.GetJDInfo(JType)
                aSeqCode = aJDInfo.SequenceCode
            End If


            If String.IsNullOrEmpty(aSeqCode) Then Return String.Empty

            Dim aSNInfo As SNInfo = Nothing

            If SNInfoList.ContainsCode(aSeqCode, _LDG, aSNInfo) Then
                Return aSNInfo.TakeNumber(DoUpdate)
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            TextLogger.Log(ex)
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Has no Try block, so errors from JDInfoList or SNInfo reach the caller. "SYSTM" types never
    ''' get a sequence code and so always return an empty string, which leaves their placeholder
    ''' references untouched in PrePostingTask.
    ''' </summary>
    Public Function TakeTreference(ByVal JType As String, Optional ByVal DoUpdate As Boolean = True) As String
        Dim aSeqCode As String = String.Empty


        If String.IsNullOrEmpty(JType) Then Return String.Empty


        '"Special" trick for system generated journals
        If Not JType.Equals("SYSTM") Then
            Dim aJDInfo = JDInfoList.GetJDInfo(JType)
            aSeqCode = aJDInfo.TrefSequence
        End If


        If String.IsNullOrEmpty(aSeqCode) Then Return String.Empty

        Dim aSNInfo As SNInfo = Nothing

        If SNInfoList.ContainsCode(aSeqCode, _LDG, aSNInfo) Then
            ' DoUpdate is passed straight through to DetectLatestNumberWithQD.
            Return aSNInfo.DetectLatestNumberWithQD(DoUpdate)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Called from Save for journals not being held, and acts only when no line has a Treference
    ''' and the source is "DPRCN" or "DSPSL". One number is taken and written to every line, so the
    ''' whole journal shares one reference. If the sequence code is not found for _LDG, the lines
    ''' receive an empty reference. Errors are logged and swallowed.
    ''' </summary>
    Private Sub FillTreferenceForFAJournal()
        Try
            If _status = JStatus.toHold Then Exit Sub
            If (From _line In Me Where Not String.IsNullOrEmpty(_line.Treference)).Count > 0 Then Exit Sub 'do nothing if one of line has treference

            Dim aSeqNum As String : aSeqNum = String.Empty
            Dim ND As String = String.Empty
            If _JrnalSource.Equals("DPRCN") Then
                ND = LDInfo.GetLDInfo.CdSequence
            ElseIf _JrnalSource.Equals("DSPSL") Then
                ND = LDInfo.GetLDInfo.DiSequence
            End If

            If Not String.IsNullOrEmpty(ND) Then
                aSeqNum = String.Empty

                Dim aSNInfo As SNInfo = Nothing
                If SNInfoList.ContainsCode(ND, _LDG, aSNInfo) Then
                    aSeqNum = aSNInfo.TakeNumber(True)
                Else
                    aSeqNum = String.Empty
                End If

                For Each _line In Me
                    If String.IsNullOrEmpty(_line.Treference) Then
                        _line.Treference = aSeqNum
                    End If
                Next

            End If

        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub
#End Region

#Region "Factory Methods"
    ''' <summary>
    ''' The constructor is Private, so instances come only from code inside this class. Its defaults
    ''' come from the current context, including the user code as the journal source.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _LDG = Context.velvatixContext.CurrentLDG
        _JrnalSource = Context.velvatixContext.CurrentUserCode
    End Sub
    ''' <summary>
    ''' NewJI and GetJI below both return a fresh journal with context defaults; GetJI loads
    ''' nothing.
    ''' </summary>
    Public Shared Function NewSystemGeneratedJI(ByVal JrnalSource As String) As JI
        Dim j As JI = NewJI()
        j._JrnalSource = JrnalSource
        Return j
    End Function
    ''' <summary>
    ''' An empty Ledger keeps the context's current ledger.
    ''' </summary>
    Public Shared Function NewSystemGeneratedJIForLedger(ByVal JrnalSource As String, ByVal Ledger As String) As JI
        Dim j As JI = NewJI()
        j._JrnalSource = JrnalSource
        If Not String.IsNullOrEmpty(Ledger) Then j._LDG = Ledger
        Return j
    End Function
    Public Shared Function NewJI() As JI
        Return New JI()
    End Function
    Public Shared Function GetJI() As JI
        Return New JI
    End Function
#End Region

#Region "Server side code"
    ''' <summary>
    ''' The order matters. The temporary posting table is checked first, then sequence numbers and
    ''' FA references are filled. JCA.ProcessJI runs on the filled journal, the JInfoTable cache is
    ''' cleared and edits are applied before the base save reaches DataPortal_Update. Extended
    ''' descriptions are then saved from the returned copy, which carries the assigned journal
    ''' number.
    ''' </summary>
    Public Overrides Function Save() As JI
        LedgerPosting.CheckTemporaryTable()

        FillSequenceNumber()
        FillTreferenceForFAJournal()

        'Check for conditional posting
        JCA.ProcessJI(Me)

        JInfoTable.InvalidateCache()
        ApplyEdit()
        Dim j As JI = MyBase.Save
        j.Save_ESR()
        Return j
    End Function

    ''' <summary>
    ''' Creates ESR objects from this journal and saves each savable one, collecting a report
    ''' message as it goes. Unsavable ones are only described in the message. A stop carrying the
    ''' full message is raised only when at least one save threw, and nothing happens when NewESRs
    ''' returns no items.
    ''' </summary>
    Private Sub Save_ESR()
        Dim msg As String = String.Format(SatResourceProxy.ResStr("Result_Transfer_In"), Me.Count, String.Empty)
        msg &= SatResourceProxy.ResStr("Import Extended Descriptions") & Environment.NewLine
        Dim lEsr As List(Of ESR) = ESR.NewESRs(Me)
        If lEsr.Count > 0 Then
            Dim Err As Boolean = False
            For Each oEsr As ESR In lEsr
                Try
                    If oEsr.IsSavable Then
                        oEsr.ApplyEdit()
                        oEsr.Save()
                        msg &= String.Format(velvatix.Helper.SatResourceProxy.ResStr("Ext Description for {0}-{1} has been imported"), oEsr.JrnalNo, oEsr.JrnalLine) & Environment.NewLine
                    Else
                        msg &= String.Format(SatResourceProxy.ResStr("Cannot save Ext Description {0}-{1} because:"), oEsr.JrnalNo, oEsr.JrnalLine) & Environment.NewLine
                        msg &= oEsr.BrokenRulesCollection.ToString & Environment.NewLine
                        msg &= "-----------------------------------" & Environment.NewLine
                    End If
                Catch ex As Exception
                    Err = True
                    TextLogger.Log(ex)
                End Try
            Next
            ' The prefix counts the ESR objects handled, not the number actually saved.
            msg = String.Format(velvatix.Helper.SatResourceProxy.ResStr("{0} records has been transfered in.{1}{2}"), lEsr.Count, Environment.NewLine, msg)
            If Err Then ExceptionThower.BusinessRuleStop(msg)
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when the list is valid. Otherwise it gives one heading per invalid
    ''' line, with its JrnalLine number, followed by that line's broken rules.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If IsValid Then Return String.Empty
        Dim errMsg As New Text.StringBuilder
        For Each _line In Me
            If Not _line.IsValid Then
                errMsg.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), _line.JrnalLine)
                errMsg.AppendLine()
                errMsg.AppendFormat("---- {0}", _line.BrokenRulesCollection.ToString)
                errMsg.AppendLine()
            End If

        Next

        Return errMsg.ToString

    End Function

    Private Shadows Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
    End Sub

    ''' <summary>
    ''' Runs with list-change events turned off. The journal number is read and written back inside
    ''' the lock before any line is written, so each line's Insert or Update receives the numbered
    ''' journal. LedgerPosting.CommitInsert then finishes on the same connection for this _DTB and
    ''' _LDG.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Me.RaiseListChangedEvents = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            With cn
                cn.Open()
                SyncLock _locObj
                    GetJournalNumber(cn)
                    UpdateLastJournalNum(cn)
                End SyncLock
                For Each _line As JILine In Me
                    If _line.IsNew Then
                        _line.Insert(cn, Me)
                    Else
                        _line.Update(cn, Me)
                    End If
                Next
                LedgerPosting.CommitInsert(_DTB, _LDG, cn)
            End With
        End Using
        Me.RaiseListChangedEvents = True
    End Sub


    ''' <summary>
    ''' The XElement only concatenates text, and its Value is the SQL string. The first query reads
    ''' the stored high number for this _DTB and _LDG. The second reads the largest JRNAL_NO in a
    ''' table named from _LDG, with every "A" changed to "L" and "]" doubled, followed by _DTB. _LDG
    ''' "A" and _DTB "XYZ" give [SALFLDGXYZ].
    ''' </summary>
    Private Sub GetJournalNumber(ByVal cn As SqlConnection)
        Dim sqlJLast As String
        With New XElement(XName.Get("Script", ""))
            .Add("SELECT [HIGH_JRNAL]  FROM [SALFMSC] WHERE ([D_BASE] = ")
            .Add("@DTB")
            .Add(")AND([A_B]= ")
            .Add("@LDG")
            .Add(")")

            sqlJLast = .Value
        End With

        Dim sqlJmax As String
        With New XElement(XName.Get("Script", ""))
            .Add("SELECT MAX(JRNAL_NO) FROM [SA")
            .Add(_LDG.Replace("A", "L").Replace("]", "]]"))
            .Add("FLDG")
            .Add(_DTB.Replace("]", "]]"))
            .Add("]")
            sqlJmax = .Value
        End With

        Using cm As SqlCommand = cn.CreateSQLCommand

            With cm
                .Parameters.AddWithValue("@DTB", _DTB)
                .Parameters.AddWithValue("@LDG", _LDG)
                .CommandText = sqlJLast.Trim
                Dim _SFMSC_JRNAL = .ExecuteScalar
                .CommandText = sqlJmax.Trim
                Dim _LX_JRNAL = .ExecuteScalar
                ' Null results count as 0, and the next number is one above the larger of the two.
                ' Stored "0000041" with a table maximum of 57 gives 58; a ledger with neither
                ' gives 1.
                JrnalNo = Math.Max(CInt(StrUtilities.DNz(_SFMSC_JRNAL, "0").Trim), CInt(StrUtilities.DNz(_LX_JRNAL, "0").Trim)) + 1
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes JrnalNo back, zero-padded to seven digits ("0000058" for 58). It updates the existing
    ''' row for this _DTB and _LDG, or inserts one with fixed values for the other columns when no
    ''' row exists.
    ''' </summary>
    Private Sub UpdateLastJournalNum(ByVal cn As SqlConnection)
        Dim sqlLastJ As String

        With New XElement(XName.Get("Script", ""))
            .Add(vbLf)
            .Add("IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = ")
            .Add("@DTB")
            .Add(") AND ([A_B] = ")
            .Add("@LDG")
            .Add("))")
            .Add(vbLf)
            .Add(vbTab)
            .Add("BEGIN")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("UPDATE    SALFMSC")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("SET              HIGH_JRNAL = '")
            .Add(String.Format("{0:0000000}", JrnalNo))
            .Add("'")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("WHERE     ([D_BASE] =  ")
            .Add("@DTB")
            .Add(") AND ([A_B] = ")
            .Add("@LDG")
            .Add(") ")
            .Add(vbLf)
            .Add(vbTab)
            .Add("END")
            .Add(vbLf)
            .Add("ELSE")
            .Add(vbLf)
            .Add(vbTab)
            .Add("BEGIN")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("INSERT INTO [SALFMSC] ")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("VALUES")
            .Add(vbLf)
            .Add(vbTab + vbTab)
            .Add("(")
            .Add("@DTB")
            .Add(",")
            .Add("@LDG")
            .Add(",  '")
            .Add(String.Format("{0:0000000}", JrnalNo))
            .Add("', '00000', '420', '01', '')")
            .Add(vbLf)
            .Add(vbTab)
            .Add("END")
            .Add(vbLf)

            sqlLastJ = .Value
        End With

        Using cm As SqlCommand = cn.CreateSQLCommand
            With cm
                .Parameters.AddWithValue("@DTB", _DTB)
                .Parameters.AddWithValue("@LDG", _LDG)
                .CommandText = sqlLastJ.Trim
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

#Region "IQueryWorksheet Members"

    Public Function CommandOf(ByVal shortcut As String) As String Implements BO.IQueryWorkSheet.CommandOf
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements BO.IQueryWorkSheet.ExtendedDescriptn
        Return ""
    End Function

    Public Function IconName() As String Implements BO.IQueryWorkSheet.IconName
        Return "JIUI"
    End Function

    Public Function IsolatedFileName() As String Implements BO.IQueryWorkSheet.IsolatedFileName
        Return "JournalImport"
    End Function

    ''' <summary>
    ''' The commands offered by the worksheet, in display order.
    ''' </summary>
    Public Function myCommands() As String() Implements BO.IQueryWorkSheet.myCommands
        Return New String() {"Import", "ShowMarked", "|", "Hold", "PostRough", "Post"}
    End Function

    Public Function myFullName() As String Implements BO.IQueryWorkSheet.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements BO.IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements BO.IQueryWorkSheet.UnlockAll

    End Sub
#End Region

    ''' <summary>
    ''' Merges lines that agree on every listed key into one line whose amounts are the group sums.
    ''' The keys run from journal type and reference through analysis codes, extended fields and
    ''' document numbers. Two lines identical except for amounts 100 and 50 become one line of 150.
    ''' Lines that cancel to zero stay as a zero line.
    ''' </summary>
    Public Function Shrink() As JI
        Dim lns = From _line In Me _
                  Group By _line.JrnalType, _line.Treference, _line.Period, _line.TransDate, _line.DueDate, _
                           _line.AccntCode, _line.AssetCode, _line.AssetInd, _line.AssetSub, _line.Descriptn, _
                           _line.ExtDesc0, _line.ConvCode, _
                           _line.AnalT0, _line.AnalT1, _line.AnalT2, _line.AnalT3, _line.AnalT4, _
                           _line.AnalT5, _line.AnalT6, _line.AnalT7, _line.AnalT8, _line.AnalT9, _
                           _line.ExtDesc1, _line.ExtDesc2, _line.ExtDesc3, _line.ExtDesc4, _
                           _line.ExtDate0, _line.ExtDate1, _line.ExtDate2, _line.ExtDate3, _line.ExtDate4, _
                           _line.VchrNum, _line.DocNumPref1, _line.DocNumPref2, _line.DocNumPref3, _line.DocNumPref4, _
                           _line.DocNumber1, _line.DocNumber2, _line.DocNumber3, _line.DocNumber4 _
                  Into Group _
                  Order By Treference, Period, TransDate

        ' The result is a new JI with context defaults, so this journal's _LDG, _DTB and
        ' _JrnalSource are not carried over. Rates are not among the grouped fields and are not
        ' copied.
        Dim bJournal As New JI

        For Each _lX In lns
            Dim jline = JILine.NewJILine(_lX.JrnalType, True)
            jline.Treference = _lX.Treference
            jline.Period = _lX.Period
            jline.TransDate = _lX.TransDate
            jline.DueDate = _lX.DueDate
            jline.AccntCode = _lX.AccntCode
            jline.AssetCode = _lX.AssetCode
            jline.AssetInd = _lX.AssetInd
            jline.AssetSub = _lX.AssetSub
            jline.Descriptn = _lX.Descriptn
            jline.ExtDesc0 = _lX.ExtDesc0
            jline.ConvCode = _lX.ConvCode
            jline.AnalT0 = _lX.AnalT0
            jline.AnalT1 = _lX.AnalT1
            jline.AnalT2 = _lX.AnalT2
            jline.AnalT3 = _lX.AnalT3
            jline.AnalT4 = _lX.AnalT4
            jline.AnalT5 = _lX.AnalT5
            jline.AnalT6 = _lX.AnalT6
            jline.AnalT7 = _lX.AnalT7
            jline.AnalT8 = _lX.AnalT8
            jline.AnalT9 = _lX.AnalT9


            jline.ExtDesc1 = _lX.ExtDesc1
            jline.ExtDesc2 = _lX.ExtDesc2
            jline.ExtDesc3 = _lX.ExtDesc3
            jline.ExtDesc4 = _lX.ExtDesc4
            jline.ExtDate0 = _lX.ExtDate0
            jline.ExtDate1 = _lX.ExtDate1
            jline.ExtDate2 = _lX.ExtDate2
            jline.ExtDate3 = _lX.ExtDate3
            jline.ExtDate4 = _lX.ExtDate4
            jline.VchrNum = _lX.VchrNum
            jline.DocNumPref1 = _lX.DocNumPref1
            jline.DocNumPref2 = _lX.DocNumPref2
            jline.DocNumPref3 = _lX.DocNumPref3
            jline.DocNumPref4 = _lX.DocNumPref4
            jline.DocNumber1 = _lX.DocNumber1
            jline.DocNumber2 = _lX.DocNumber2
            jline.DocNumber3 = _lX.DocNumber3
            jline.DocNumber4 = _lX.DocNumber4

            ' Every amount column is summed from the group's lines; AddLine then renumbers the
            ' merged lines from 1, ordered by reference, period and transaction date.
            jline.OtherAmt = _lX.Group.Sum(Function(g) g.SOtherAmt)
            jline.Amount = _lX.Group.Sum(Function(g) g.SAmount)
            jline.MemoAmt = _lX.Group.Sum(Function(g) g.SMemoAmt)
            jline.ReportAmt = _lX.Group.Sum(Function(g) g.SReportAmt)
            jline.Cv4Amt = _lX.Group.Sum(Function(g) g.SCv4Amt)
            jline.Cv5Amt = _lX.Group.Sum(Function(g) g.SCv5Amt)
            ' Called after all the summed amounts are set on the line.
            jline.Normalize_DC()
            bJournal.AddLine(jline)
        Next


        Return bJournal

    End Function

    <Serializable()> _
    Private Class FilterCriteria
        Public Sub New()
        End Sub
    End Class

End Class
End Namespace
