' Builds a per-period depreciation plan for one asset as a list of CDPlanLine rows. The private
' constructor loads the asset's info, plan range, LQ rows and conversion code, and GetCDPlan then
' runs the fill steps in a fixed order: create period rows with factors, shrink the first row for
' active days, spread planned amounts by factor, round so the last row absorbs the remainder,
' build running plan totals, and finally add cumulative actuals. Each step sorts by period itself,
' so a row appended out of order is still handled. CDPlanLine holds the per-period values, and
' most of its read-only properties round on read.
Imports velvatix.BO.LA

Namespace FA
<Serializable()> _
Public Class CDPlan
    Inherits List(Of CDPlanLine)
    Private _LQList As LQList
    Friend _AssetInfo As IAssetInfo
    Friend _start As velvatix.Helper.SmartPeriod
    Friend _end As velvatix.Helper.SmartPeriod
    Friend _lastDepnPeriod As velvatix.Helper.SmartPeriod
    Friend _convCode As String
    Friend _myAAInfoList As List(Of AAInfo)
    Friend _TotalAAFactor As Decimal

    Private _AccumulativeDepnBase As Decimal
    Private _AccumulativeDepnOther As Decimal
    ReadOnly Property AccumulativeDepnBase() As Decimal
        Get
            Return _AccumulativeDepnBase
        End Get
    End Property

    ReadOnly Property AccumulativeDepnOther() As Decimal
        Get
            Return _AccumulativeDepnOther
        End Get
    End Property

    ''' <summary>
    ''' True when the asset is not depreciable or the last actual period equals the plan end;
    ''' otherwise the function falls through and returns the default False.
    ''' </summary>
    Function StopDepreciation() As Boolean
        If Not _AssetInfo.Depreciable Then
            Return True
        ElseIf _lastDepnPeriod.Equals(_end) Then
            Return True
        End If
    End Function
    Function GetNextDepnPeriod() As velvatix.Helper.SmartPeriod
        ' The period after the last actual depreciation, but never earlier than the plan start;
        ' _lastDepnPeriod is only set from actual rows in FillActualDepnValues, so before that it
        ' is the default-constructed period.
        Return velvatix.Helper.SmartPeriod.Max(_start.toSunPeriod, (_lastDepnPeriod + 1).toSunPeriod) 'handle amortize addition and disposla after actual
    End Function
    
    ReadOnly Property AssetCode() As String
        Get
            Return _AssetInfo.Code
        End Get
    End Property

    Function isMultiCurrency() As Boolean
        ' An empty conversion code means single currency; Balancing rounds and balances other
        ' amounts only when this is True.
        Return _convCode <> String.Empty
    End Function
#Region "Element Creation"
    Private Sub RemoveCDPLanLineWithZeroFactor()
        ' Filters on the raw _factor, so rows with negative factors are kept even though Factor
        ' reports them as positive.
        Dim _ln As List(Of CDPlanLine) = (From line In Me Where line._factor = 0 Select line).ToList()
        For Each _l As CDPlanLine In _ln
            Remove(_l)
        Next
    End Sub
    Private Sub FillCDPlan()
        'create all periods
        For _counter As Integer = 0 To _end - _start
            Me.Add(New CDPlanLine With {._period = (_start + _counter)})
        Next

        'catch the factor
        Dim _factor As List(Of Integer) = velvatix.BO.LA.LDInfo.GetLDInfo.RatioInfo.RatioData()
        If _factor.Count > 0 Then
            If velvatix.BO.LA.LDInfo.GetLDInfo.RatioInfo.TotalFactorPerYear <> 0 Then
                For Each _l As CDPlanLine In Me
                    ' The factor is picked by the period number within the year, e.g. period 3
                    ' takes the third ratio entry; with 12 entries a period 13 row keeps factor 0.
                    If _l._period.Period <= _factor.Count AndAlso _l._period.Period > 0 Then
                        _l._factor = _factor(_l._period.Period - 1)
                    End If
                Next
            End If
        End If

        ' Rows still at zero are dropped, which drops every row when the ratio data is empty or
        ' TotalFactorPerYear is zero.
        RemoveCDPLanLineWithZeroFactor()
    End Sub
    Private Sub FillPlanningValues()
        Dim _tf As Decimal = Me.Sum(Function(_PlanLine As CDPlanLine) _PlanLine.Factor)
        ' An empty plan or all-zero factors leaves every planned amount at 0 and avoids dividing
        ' by zero.
        If _tf = 0 Then Exit Sub
        'simple calculation
        Dim _NewLQList As IEnumerable(Of LQ) = From _lq As LQ In _LQList _
                                               Where _lq.Allocation <> "C" _
                                               And _lq.AssetInd = "I"
        Dim _LQSum = New With {.AMOUNT = _NewLQList.Sum(Function(_lq As LQ) _lq.Amount), .OTHER = _NewLQList.Sum(Function(_lq As LQ) _lq.OtherAmt)}
        For Each _l As CDPlanLine In Me
            ' Spreads the "I" total plus the post-financing value by factor, e.g. factors 1, 1, 2
            ' with a total of 400 give 100, 100 and 200.
            _l._planAmount = _l.Factor * (_LQSum.AMOUNT + _AssetInfo.BasePostFinVal) / _tf
            _l._planOtherAmt = _l.Factor * (_LQSum.OTHER + _AssetInfo.OtherPostFinVal) / _tf
        Next

        'amortization calculation
        Dim _NewLQList2Becalced As List(Of LQ) = (From _lq As LQ In _LQList _
                                                  Where _lq.Allocation <> "C" _
                                                  And _lq.AssetInd = "V").ToList()

        For Each _lq As LQ In _NewLQList2Becalced
            Dim _lqPeriod As Integer = _lq.SPeriod()
            ' Each "V" row is spread only over rows at or after its own period, weighted within
            ' that subset, e.g. factors 1, 2 remaining from its period split 90 into 30 and 60.
            Dim _TargetLine As IEnumerable(Of CDPlanLine) = From _l As CDPlanLine In Me _
                                                            Where _l._period.toSunPeriod >= _lqPeriod

            Dim _tf2 As Decimal = _TargetLine.Sum(Function(line As CDPlanLine) line._factor)
            ' A "V" row dated after every remaining plan row has no target rows and is skipped.
            If _tf2 = 0 Then Continue For
            For Each _l As CDPlanLine In _TargetLine
                With _l
                    ._planAmount += _lq.Amount * _l.Factor / _tf2
                    ._planOtherAmt += _lq.OtherAmt * _l.Factor / _tf2
                End With
                _l._planAmount = Math.Min(_l._planAmount, 0)
                _l._planOtherAmt = Math.Min(_l._planOtherAmt, 0)
            Next
        Next
    End Sub
    Private Sub FillActualDepnValues() 'only to fill the costvalue between start and end date
        'Integrate  actual depn
        'performa depn calculation until the last depn
        'get the full period depn
        Dim _actualLQList As List(Of LQ) = (From _lq As LQ In _LQList _
                                            Where _lq.Allocation <> "C" _
                                            And _lq.AssetInd = "D").ToList()

        If _actualLQList.Count = 0 Then Exit Sub
        Dim _maxActualPeriod As Integer = _actualLQList.Max(Function(_lq As LQ) _lq.SPeriod())
        ' The latest actual period becomes the last depreciated period used by GetNextDepnPeriod
        ' and StopDepreciation.
        _lastDepnPeriod.Text = _maxActualPeriod
        'The overlapped depn from performa depn
        For Each _lq In _actualLQList
            ' Walks backward from the last actual period and stops once a row is earlier than this
            ' actual's period, so each row collects every actual dated at or before it, e.g.
            ' actuals 10 in P3 and 20 in P5 give P3 and P4 10 and P5 30; rows after the last
            ' actual period stay 0.
            For Each sortLine In (From line In Me
                                  Where line._period <= _lastDepnPeriod
                                  Order By line._period.toSunPeriod Descending)
                If sortLine._period.toSunPeriod >= _lq.SPeriod Then
                    With sortLine
                        ._actualAmountCummulative += _lq.Amount
                        ._actualOtherAmtCummulative += _lq.OtherAmt
                    End With
                Else
                    Exit For
                End If
            Next
        Next

        ' The accumulated totals are the plain sums of all actual rows, independent of which
        ' periods are in the plan.
        Dim lastTotalAnDepn = New With {.BASE = _actualLQList.Sum(Function(_lq As LQ) _lq.Amount), .OTHER = _actualLQList.Sum(Function(_lq As LQ) _lq.OtherAmt)}
        _AccumulativeDepnBase = lastTotalAnDepn.BASE
        _AccumulativeDepnOther = lastTotalAnDepn.OTHER
    End Sub

    Private Sub ApplyActiveDaysInFirstPeriodDepn()
        If Me.Count = 0 Then Exit Sub
        ' Applies only when both day counts are set and the asset was active for fewer days than
        ' the first period has.
        If _AssetInfo.BaseActiveDays = 0 OrElse _AssetInfo.BaseDays1stPd = 0 Then Exit Sub
        If _AssetInfo.BaseActiveDays >= _AssetInfo.BaseDays1stPd Then Exit Sub

        Dim NewLine As New CDPlanLine With {._period = _end + 1}
        Dim FirstDepnLine As IEnumerable(Of CDPlanLine) = (From line In Me Order By line._period.toSunPeriod).Take(1)
        If FirstDepnLine.Count > 0 Then
            Dim OrigFactor As Decimal = FirstDepnLine(0)._factor
            ' Scales the earliest row's factor by active days, e.g. factor 1 with 10 of 30 days
            ' becomes 1/3.
            FirstDepnLine(0)._factor = OrigFactor * _AssetInfo.BaseActiveDays / _AssetInfo.BaseDays1stPd
            If LDInfo.GetLDInfo.ExtendDepnPeriodForRemainingOfTheFirstPeriod Then
                ' The unused part of the first-period factor, 2/3 in that example, moves to one
                ' extra period after the plan end, and _end grows to match.
                NewLine._factor = OrigFactor - FirstDepnLine(0)._factor
                Me.Add(NewLine)
                _end += 1
            End If
        End If
    End Sub

    Private Sub CalculateRunningPlanValues()
        Dim _accPlan As Decimal = 0
        Dim _accPlanOA As Decimal = 0
        For Each _l As CDPlanLine In (From _l2 As CDPlanLine In Me Order By _l2._period.toSunPeriod)
            ' Uses the rounded PlanAmount but the unrounded PlanOtherAmt, so the two running
            ' totals are built differently.
            _accPlan += _l.PlanAmount
            _l._planAmountCummulative = _accPlan
            _accPlanOA += _l.PlanOtherAmt
            _l._planOtherAmtCummulative = _accPlanOA
        Next
    End Sub
    Private Sub Rounding()
        Dim _accumDiffBA As Decimal = 0
        Dim _accumDiffOA As Decimal = 0
        For Each _l As CDPlanLine In (From line In Me Order By line._period.toSunPeriod)
            Dim _tempBA As Decimal = _l._planAmount + _accumDiffBA
            _l._planAmount = RoundBA(_tempBA)
            _accumDiffBA += _tempBA - _l._planAmount

            If isMultiCurrency() Then
                Dim _tempOA As Decimal = _l._planOtherAmt + _accumDiffOA
                _l._planOtherAmt = RoundOA(_tempOA, _convCode)
                _accumDiffOA += _tempOA - _l._planOtherAmt
            End If
        Next
    End Sub
    Private Sub Balancing()
        ' Totals are taken from the unrounded amounts before any row is changed, so the plan sum
        ' stays the same after rounding.
        Dim _total = New With {.BA = Me.Sum(Function(line As CDPlanLine) line._planAmount), .OA = Me.Sum(Function(line As CDPlanLine) line._planOtherAmt)}
        Dim _myQuery As List(Of CDPlanLine) = (From _l As CDPlanLine In Me Order By _l._period.toSunPeriod).ToList()
        Dim _accumBA As Decimal = 0
        Dim _accumOA As Decimal = 0
        For Each _l As CDPlanLine In _myQuery
            ' The latest row by period takes the total minus the rounded earlier rows, absorbing
            ' every rounding difference; other amounts are only rounded and balanced for
            ' multi-currency assets.
            If _myQuery.IndexOf(_l) = _myQuery.Count - 1 Then 'last entry
                _l._planAmount = _total.BA - _accumBA
                If isMultiCurrency() Then _l._planOtherAmt = _total.OA - _accumOA
            Else
                _l._planAmount = RoundBA(_l._planAmount)
                _accumBA += _l._planAmount
                If isMultiCurrency() Then
                    _l._planOtherAmt = RoundOA(_l._planOtherAmt, _convCode)
                    _accumOA += _l._planOtherAmt
                End If
            End If
        Next
    End Sub
#End Region
    Private Sub New(ByVal pAssetCode As String)
        _start = New velvatix.Helper.SmartPeriod
        _end = New velvatix.Helper.SmartPeriod
        _lastDepnPeriod = New velvatix.Helper.SmartPeriod
        _convCode = String.Empty

        Dim _ldg As String = velvatix.Helper.Context.velvatixContext.CurrentLDG
        ' The current ledger from the context decides where asset info comes from: "A" reads the
        ' AR list, "H" uses an empty AR info, and any other ledger reads the AB list for that
        ' ledger.
        Select Case _ldg
            Case "A"
                _AssetInfo = ARInfoList.GetARInfo(pAssetCode)
            Case "H"
                _AssetInfo = ARInfo.EmptyARInfo
            Case Else
                _AssetInfo = ABInfoList.GetABInfo(pAssetCode, _ldg)
        End Select

        _start = New velvatix.Helper.SmartPeriod(_AssetInfo.SStartPerd().toSunPeriod)
        Dim _Perc As Decimal = _AssetInfo.BasePerc
        Dim _defaultPeriodNo As Integer = velvatix.BO.LA.LDInfo.MaxNumOfPeriod
        If _Perc = 0 Then
            _end.Text = _AssetInfo.SEndPerd().toSunPeriod
        Else
            ' With a percentage, the plan length is ceil(MaxNumOfPeriod*100/percent) periods, e.g.
            ' 12 and 20 percent give 60 periods, so _end = _start + 59.
            _end = _start + (Convert.ToInt32(Math.Ceiling(_defaultPeriodNo * 100 / _Perc)) - 1)
        End If

        _LQList = velvatix.BO.LA.LQList.GetByAsset(AssetCode)
        ' The first non-empty conversion code among the asset's LQ rows marks the plan as
        ' multi-currency; if there is none, _convCode stays empty.
        Dim _mllConvCode As IEnumerable(Of String) = (From _lq As lq In _LQList Where Not String.IsNullOrEmpty(_lq.ConvCode) Select _lq.ConvCode).Take(1)
        If _mllConvCode.Count > 0 Then _convCode = _mllConvCode(0)

        ' Keeps the AA entries for this asset and the sum of their factors for use on the plan.
        _myAAInfoList = (From info As AAInfo In AAInfoList.GetAAInfoList Where info.AssetCode.Equals(pAssetCode)).ToList()
        _TotalAAFactor = _myAAInfoList.Sum(Function(info As AAInfo) info.Factor)
    End Sub

    Public Shared Function GetCDPlan(ByVal pAssetCode As String) As CDPlan
        ' The steps depend on this order: factors must exist before the first-period adjustment,
        ' amounts before balancing, and balanced amounts before the running totals.
        GetCDPlan = New CDPlan(pAssetCode)
        GetCDPlan.FillCDPlan()
        GetCDPlan.ApplyActiveDaysInFirstPeriodDepn()
        GetCDPlan.FillPlanningValues()
        GetCDPlan.Balancing()
        GetCDPlan.CalculateRunningPlanValues()
        GetCDPlan.FillActualDepnValues()
    End Function

    ''' <summary>
    ''' Clears the cached lookups that plan building reads, so the next GetCDPlan loads fresh data.
    ''' </summary>
    Public Shared Sub InvalidateAssetReference()
        ABInfoList.InvalidateCache()
        ARInfoList.InvalidateCache()
        AAInfoList.InvalidateCache()
        LDInfo.InvalidateCache()
        SRInfoList.InvalidateCache()
    End Sub

End Class
<Serializable()> _
Public Class CDPlanLine
    ''' <summary>
    ''' Plain public fields that CDPlan writes directly; the properties below are the read side,
    ''' with rounding.
    ''' </summary>
    Public _period As velvatix.Helper.SmartPeriod
    Public _factor As Decimal
    Public _planAmount As Decimal
    Public _planOtherAmt As Decimal
    Public _planAmountCummulative As Decimal
    Public _planOtherAmtCummulative As Decimal
    Public _actualAmountCummulative As Decimal
    Public _actualOtherAmtCummulative As Decimal

    Public Sub New()
        _period = New velvatix.Helper.SmartPeriod
        _factor = 0D
        _planAmount = 0D
        _planOtherAmt = 0D
        _planAmountCummulative = 0D
        _planOtherAmtCummulative = 0D
        _actualAmountCummulative = 0D
        _actualOtherAmtCummulative = 0D
    End Sub

    Public Property AccountingPeriod() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            _period.Text = velvatix.Helper.StrUtilities.Nz(value, String.Empty)
        End Set
    End Property

    Public ReadOnly Property Period() As String
        Get
            ' Pads the period number to three digits, e.g. 7 becomes "007".
            Return String.Format("{0:000}", _period.Period)
        End Get
    End Property
    Public ReadOnly Property Year() As String
        Get
            Return _period.Year
        End Get
    End Property
    Public ReadOnly Property PlanOtherAmt() As Decimal
        Get
            Return _planOtherAmt
        End Get
    End Property
    Public ReadOnly Property PlanAmount() As Decimal
        Get
            ' Rounded on every read; _planAmount itself keeps whatever value the plan steps
            ' stored.
            Return RoundBA(_planAmount)
        End Get
    End Property
    Public ReadOnly Property PlanOtherAmtCummulative() As Decimal
        Get
            Return RoundBV(_planOtherAmtCummulative)
        End Get
    End Property
    Public ReadOnly Property PlanAmountCummulative() As Decimal
        Get
            Return RoundBA(_planAmountCummulative)
        End Get
    End Property
    Public ReadOnly Property ActualOtherAmtCummulative() As Decimal
        Get
            Return RoundBV(_actualOtherAmtCummulative)
        End Get
    End Property
    Public ReadOnly Property ActualAmountCummulative() As Decimal
        Get
            Return RoundBA(_actualAmountCummulative)
        End Get
    End Property

    Public ReadOnly Property Factor() As Decimal
        Get
            ' Reports the magnitude only, so plan weights use absolute factors while the
            ' zero-factor filter sees the signed value.
            Return Math.Abs(_factor)
        End Get
    End Property
End Class
End Namespace
