' Loads one business entity's settings from a single settings row: current and maximum period,
' open period and date range, stock-take options, allocation type and posting mode. It exposes
' them as read-only values. GetBDInfo keeps one shared instance for the current entity and fetches
' a new one through the CSLA data portal when the entity code changes or InvalidateCache clears
' it. GetBDInfo(DBCode) and CurrentPeriod(DBCode) fetch on every call without touching that cache.
' The shared ContainsValidPeriod and ContainsValidDate functions test a value against the cached
' open range, and their (Target, RuleArgs) overloads wrap them as CSLA validation rules.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace PI
    <Serializable()> _
    Partial Public Class BDInfo
        Inherits Csla.BusinessBase(Of BDInfo)
        'return cached data if CODE is the same

#Region "BD Properties"
        ''' <summary>
        ''' Resource key whose localized text becomes the exception message when a period number
        ''' exceeds the maximum.
        ''' </summary>
        Private Const STR_PERIOD_TOO_BIG As String = "PERIOD_TOO_BIG"
        ''' <summary>
        ''' Value that the settings row's SUN_TB column must hold for DataPortal_Fetch to pick it.
        ''' </summary>
        Public Const TBL As String = "LDG"

        ''' <summary>
        ''' Shared across every caller, and paired with _sunDB. It is replaced in GetBDInfo when the
        ''' current entity code differs, and cleared by InvalidateCache.
        ''' </summary>
        Private Shared _ld As BDInfo
        ''' <summary>
        ''' Filled only by DataPortal_Fetch. If no row matched, this and the string fields keep
        ''' their defaults, so the string fields stay Nothing.
        ''' </summary>
        Private _currentPeriod As SmartPeriod
        Private _maxPeriod As SmartInt32
        Private _fromPeriod As String
        Private _toPeriod As String
        Private _fromDate As String
        Private _toDate As String

        'Stock Take
        Private _convCode As String
        Private _IntegerQty As String
        Private _LockBalance As String
        Private _StkTakePerYear As String
        Private _DefaultStkTakeCycle As String
        ''' <summary>
        ''' Holds the stored tolerance after DataPortal_Fetch has divided it by 1000.
        ''' </summary>
        Private _StkTakeTolerance As SmartFloat
        Private _StkTakeApproval As String
        Private _AllocationType As String

        Private _ledgerPostingMode As String
        Private _rvsReceiving As String
        Private _rvsIssuing As String
        Private _lockClosedPeriod As String

#End Region
        ''' <summary>
        ''' Holds the business entity code the cached instance belongs to. It is set once the fetch
        ''' for that entity has returned.
        ''' </summary>
        Private Shared _sunDB As String = String.Empty

        ''' <summary>
        ''' Parses the stored text on every read rather than keeping a parsed value.
        ''' </summary>
        Public ReadOnly Property FromPeriod() As SmartPeriod
            Get
                Return SmartPeriod.StringToPeriod(_fromPeriod)
            End Get
        End Property

        Public ReadOnly Property ToPeriod() As SmartPeriod
            Get
                Return SmartPeriod.StringToPeriod(_toPeriod)
            End Get
        End Property

        ''' <summary>
        ''' Returns the DBValue of a SmartDate built from the stored text. ContainsValidDate
        ''' compares against this.
        ''' </summary>
        Public ReadOnly Property FromDate() As String
            Get
                Dim td As New SmartDate(_fromDate)
                Return td.DBValue
            End Get
        End Property

        Public ReadOnly Property ToDate() As String
            Get
                Dim td As New SmartDate(_toDate)
                Return td.DBValue
            End Get
        End Property

        Public ReadOnly Property ConvCode() As String
            Get
                CanReadProperty("ConvCode", True)
                Return _convCode
            End Get
        End Property

        ''' <summary>
        ''' Needs a fetched row: on an instance where no row matched, _IntegerQty is Nothing and
        ''' Equals throws. Any case of "Y" counts as true.
        ''' </summary>
        Public ReadOnly Property IntegerQty() As Boolean
            Get
                Return _IntegerQty.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property LockBalance() As Boolean
            Get
                Return _LockBalance.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property StkTakePerYear() As String
            Get
                CanReadProperty("StkTakePerYear", True)
                Return _StkTakePerYear
            End Get
        End Property

        Public ReadOnly Property DefaultStkTakeCycle() As String
            Get
                CanReadProperty("DefaultStkTakeCycle", True)
                Return _DefaultStkTakeCycle
            End Get
        End Property

        ''' <summary>
        ''' Returns the tolerance's text form. Its numeric value was scaled down by 1000 during the
        ''' fetch.
        ''' </summary>
        Public ReadOnly Property StkTakeTolerance() As String
            Get
                Return _StkTakeTolerance.Text
            End Get
        End Property

        Public ReadOnly Property StkTakeApproval() As String
            Get
                Return _StkTakeApproval
            End Get
        End Property

        Public ReadOnly Property AllocationType() As String
            Get
                Return _AllocationType
            End Get
        End Property


        ''' <summary>
        ''' Reduces to "null, empty or whitespace-only". For example, Nothing or "  " gives True,
        ''' and "P" gives False. Unlike the letter checks below, it does not throw on Nothing.
        ''' </summary>
        Public ReadOnly Property LedgerPost_Manual() As Boolean
            Get
                Return Not (Not (String.IsNullOrEmpty(_ledgerPostingMode)) AndAlso _ledgerPostingMode.Trim() <> String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Compares the whole trimmed code ignoring case, so "p" matches but "PR" does not.
        ''' </summary>
        Public ReadOnly Property LedgerPost_Immediately() As Boolean
            Get
                Return _ledgerPostingMode.Equals("P", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property LedgerPostRough_Immediately() As Boolean
            Get
                Return _ledgerPostingMode.Equals("R", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property LedgerHold_Immediately() As Boolean
            Get
                Return _ledgerPostingMode.Equals("H", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property RvsReceiving() As String
            Get
                Return _rvsReceiving
            End Get
        End Property

        Public ReadOnly Property RvsIssuing() As String
            Get
                Return _rvsIssuing
            End Get
        End Property

        Public ReadOnly Property LockClosedPeriod() As Boolean
            Get
                Return _lockClosedPeriod.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            ' The entity part comes from the shared _sunDB, not from the criteria this instance
            ' was fetched with. An instance from GetBDInfo(DBCode) therefore carries the cached
            ' entity's code.
            Return String.Format("{0}:{1}", _sunDB, _currentPeriod)
        End Function

        ''' <summary>
        ''' Any exception gives False. This covers a parse failure and the too-big exception thrown
        ''' by the SmartPeriod overload, so that message is lost here.
        ''' </summary>
        Public Shared Function ContainsValidPeriod(ByVal PeriodStr As String) As Boolean
            Try
                Dim SPeriod As SmartPeriod = SmartPeriod.StringToPeriod(PeriodStr)
                Return ContainsValidPeriod(SPeriod)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Uses the cached instance for the current entity. A period number above the maximum
        ''' throws instead of returning False; for example, with a maximum of 12, a Period of 13
        ''' throws. An empty bound is open, so with both bounds empty every period inside the
        ''' maximum passes.
        ''' </summary>
        Public Shared Function ContainsValidPeriod(ByVal SPeriod As SmartPeriod) As Boolean
            Dim bd As BDInfo = GetBDInfo()
            If SPeriod.Period > bd._maxPeriod.Int Then
                Throw New Exception(SatResourceProxy.ResStr(STR_PERIOD_TOO_BIG))
            End If

            If (String.IsNullOrEmpty(bd.FromPeriod.Text)) Then
                If String.IsNullOrEmpty(bd.ToPeriod.Text) Then
                    Return True
                Else
                    Return SPeriod <= bd.ToPeriod
                End If
            Else
                If String.IsNullOrEmpty(bd.ToPeriod.Text) Then
                    Return SPeriod >= bd.FromPeriod
                Else
                    Return SPeriod >= bd.FromPeriod And _
                           SPeriod <= bd.ToPeriod
                End If
            End If

        End Function

        ''' <summary>
        ''' CSLA rule-handler shape: reads the property named in e.PropertyName from Target by late
        ''' binding. It returns False with e.Description set to PERIODNOTOPEN for an out-of-range
        ''' period, or to the exception text for a too-big period.
        ''' </summary>
        Public Shared Function ContainsValidPeriod(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim speiod As SmartPeriod = New SmartPeriod
            speiod.Text = CallByName(Target, e.PropertyName, CallType.Get)
            Try
                If Not ContainsValidPeriod(speiod) Then
                    e.Description = String.Format(SatResourceProxy.ResStr("PERIODNOTOPEN"))

                    Return False
                End If
            Catch ex As Exception
                e.Description = ex.Message
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Mirrors the period check using the raw stored date strings to decide which bounds are
        ''' open. Any exception, including one from GetBDInfo's fallback instance, gives False.
        ''' </summary>
        Public Shared Function ContainsValidDate(ByVal SDate As SmartDate) As Boolean
            Try
                Dim bd As BDInfo = GetBDInfo()

                If (String.IsNullOrEmpty(bd._fromDate)) Then
                    If String.IsNullOrEmpty(bd._toDate) Then
                        Return True
                    Else
                        Return SDate.DBValue <= bd.ToDate
                    End If
                Else
                    If String.IsNullOrEmpty(bd._toDate) Then
                        Return SDate.DBValue >= bd.FromDate
                    Else
                        Return SDate.DBValue >= bd.FromDate AndAlso SDate.DBValue <= bd.ToDate
                    End If
                End If

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only the SmartDate overload guards with Try. Exceptions from CallByName or from setting
        ''' Text propagate to the caller.
        ''' </summary>
        Public Shared Function ContainsValidDate(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim sdate As SmartDate = New SmartDate
            sdate.Text = CallByName(Target, e.PropertyName, CallType.Get)
            If Not ContainsValidDate(sdate) Then
                e.Description = String.Format(SatResourceProxy.ResStr("DATENOTOPEN"))

                Return False
            End If

            Return True
        End Function

        Public Shared Function CurrentPeriod() As SmartPeriod
            Return GetBDInfo()._currentPeriod
        End Function

        ''' <summary>
        ''' Fetches on each call and neither reads nor updates the shared cache.
        ''' </summary>
        Public Shared Function CurrentPeriod(ByVal DBCode As String) As SmartPeriod
            Return GetBDInfo(DBCode)._currentPeriod
        End Function

        Public Shared Function MaxNumOfPeriod() As Int32
            Return GetBDInfo()._maxPeriod.Int
        End Function

        Public ReadOnly Property AllocMeth() As IARule
            Get

                ' "X" and "E" both map to FEFO. Any other code, including empty, gives NoIA.
                Select Case _AllocationType
                    Case "F"
                        Return IARule.FIFO
                    Case "L"
                        Return IARule.LIFO
                    Case "X", "E"
                        Return IARule.FEFO
                    Case "M"
                        Return IARule.Manual
                    Case Else
                        Return IARule.NoIA
                End Select
            End Get
        End Property

        Public Shared Function GetBDInfo() As BDInfo
            Try
                ' Or evaluates both operands, so the entity code is read even when _ld is Nothing.
                If _ld Is Nothing Or _sunDB <> Context.velvatixContext.CurrentBECode() Then
                    ' Assigned only after the fetch returns, so the cached code always matches
                    ' the cached instance.
                    Dim code As String = Context.velvatixContext.CurrentBECode()
                    _ld = Csla.DataPortal.Fetch(Of BDInfo)(New Criteria(code))
                    _sunDB = code
                End If
                Return _ld

            Catch ex As Exception
                ' On failure it returns an unfetched instance with default fields. This instance
                ' is not cached, so _ld and _sunDB keep their previous values and the next call
                ' retries the fetch.
                Return New BDInfo
            End Try
        End Function

        ''' <summary>
        ''' Has no cache and no Try, so fetch exceptions reach the caller. The Object argument is
        ''' bound late to the String constructor of Criteria.
        ''' </summary>
        Public Shared Function GetBDInfo(ByVal DBCode As Object) As BDInfo


            Return Csla.DataPortal.Fetch(Of BDInfo)(New Criteria(DBCode))
        End Function

        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Entity code that DataPortal_Fetch matches against both SUN_DB and KEY_FIELDS.
            ''' </summary>
            Public _DTB As String = String.Empty

            Public Sub New()
                Me._DTB = Context.velvatixContext.CurrentBECode()
            End Sub

            Public Sub New(ByVal DBCode As String)
                Me._DTB = DBCode
            End Sub
        End Class

        ''' <summary>
        ''' Only _ld is cleared. _sunDB keeps its value, but the Is Nothing test in GetBDInfo still
        ''' forces a refetch.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _ld = Nothing
        End Sub

        ''' <summary>
        ''' The data context is disposed when the Using block ends, after all values have been
        ''' copied out.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                ' The matching row must have both SUN_DB and KEY_FIELDS equal to the requested entity
                ' code, and the LDG table.
                Dim a = From _row In ctx.DataContext.SSRFMSCs _
                        Where _row.SUN_DB = criteria._DTB _
                        AndAlso _row.KEY_FIELDS = criteria._DTB _
                        AndAlso _row.SUN_TB = TBL

                ' Each value is taken from the row's SUN_DATA by its schema name through
                ' GetSubData and then trimmed. The schema names, such as "_integerQty", differ in
                ' case from the field names and must match the schema.
                For Each _row In a
                    Me._currentPeriod.Text = ClassSchema(Of BD).GetSubData("_currentPeriod", _row.SUN_DATA).Trim
                    Me._maxPeriod.Text = ClassSchema(Of BD).GetSubData("_maxPeriod", _row.SUN_DATA).Trim
                    Me._fromPeriod = ClassSchema(Of BD).GetSubData("_fromPeriod", _row.SUN_DATA).Trim
                    Me._toPeriod = ClassSchema(Of BD).GetSubData("_toPeriod", _row.SUN_DATA).Trim
                    Me._fromDate = ClassSchema(Of BD).GetSubData("_fromDate", _row.SUN_DATA).Trim
                    Me._toDate = ClassSchema(Of BD).GetSubData("_toDate", _row.SUN_DATA).Trim
                    Me._convCode = ClassSchema(Of BD).GetSubData("_convCode", _row.SUN_DATA).Trim
                    Me._IntegerQty = ClassSchema(Of BD).GetSubData("_integerQty", _row.SUN_DATA).Trim
                    Me._LockBalance = ClassSchema(Of BD).GetSubData("_lockBalance", _row.SUN_DATA).Trim
                    Me._StkTakePerYear = ClassSchema(Of BD).GetSubData("_stkTakePerYear", _row.SUN_DATA).Trim
                    Me._DefaultStkTakeCycle = ClassSchema(Of BD).GetSubData("_defaultStkTakeCycle", _row.SUN_DATA).Trim
                    Me._StkTakeTolerance.Text = ClassSchema(Of BD).GetSubData("_stkTakeTolerance", _row.SUN_DATA).Trim
                    ' Stored as thousandths, so a stored "1500" becomes 1.5.
                    Me._StkTakeTolerance.Float = Me._StkTakeTolerance.Float / 1000
                    Me._StkTakeApproval = ClassSchema(Of BD).GetSubData("_stkTakeApproval", _row.SUN_DATA).Trim
                    Me._AllocationType = ClassSchema(Of BD).GetSubData("_allocationType", _row.SUN_DATA).Trim
                    Me._ledgerPostingMode = ClassSchema(Of BD).GetSubData("_ledgerPostingMode", _row.SUN_DATA).Trim
                    Me._rvsReceiving = ClassSchema(Of BD).GetSubData("_rvsReceiving", _row.SUN_DATA).Trim
                    Me._rvsIssuing = ClassSchema(Of BD).GetSubData("_rvsIssuing", _row.SUN_DATA).Trim
                    Me._lockClosedPeriod = ClassSchema(Of BD).GetSubData("_lockClosedPeriod", _row.SUN_DATA).Trim

                    ' Only the first matching row is used. Any further matches are ignored.
                    Exit For
                Next
            End Using
        End Sub
    End Class
End Namespace
