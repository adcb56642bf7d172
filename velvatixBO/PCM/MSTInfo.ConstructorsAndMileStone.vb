Namespace PCM

Partial Public Class MSTInfo

    Private Sub New()
        ' Defaults every plain string field to String.Empty, so a bare instance never holds
        ' Nothing for the Trim, ToUpper and Equals calls in GetMileStone; _percentage,
        ' _fixedDueDate and _roundingDate1-4 are not set here.
        _code = String.Empty : _lineNo = String.Empty : _timeUnit = String.Empty : _quantity = String.Empty : _periodOffset = String.Empty
        _monthOfDueDate = String.Empty : _roundToMonthEnd = String.Empty
        _roundingDay1 = String.Empty : _roundingDay2 = String.Empty : _roundingDay3 = String.Empty : _roundingDay4 = String.Empty
        _roundingDay5 = String.Empty : _roundingDay6 = String.Empty : _roundingDay7 = String.Empty
        _analB0 = String.Empty : _analB1 = String.Empty : _analB2 = String.Empty : _analB3 = String.Empty : _analB4 = String.Empty
        _analB5 = String.Empty : _analB6 = String.Empty : _analB7 = String.Empty : _analB8 = String.Empty : _analB9 = String.Empty
        _presetDesc = String.Empty : _presetNotes = String.Empty
    End Sub

    ''' <summary>A milestone template line (velvatix_RFMSC), unpacked with MST's layout as MST reads it.</summary>
    Private Sub New(ByVal row As velvatix_RFMSC)
        ' Runs the defaulting constructor first, then overwrites each field from the row.
        Me.New()
        ' A row with no PSM_DATA is read as an empty string, so every data field below is sliced
        ' from empty text rather than from Nothing.
        Dim data As String = If(row.PSM_DATA, String.Empty).TrimEnd
        ' Code and line number come from KEY_FIELDS and every other field from PSM_DATA; both are
        ' cut by the field layout of MST, not of MSTInfo, and each piece loses its trailing
        ' padding.
        _code = ClassSchema(Of MST).GetSubData("_code", row.KEY_FIELDS).TrimEnd
        _lineNo = ClassSchema(Of MST).GetSubData("_lineNo", row.KEY_FIELDS).TrimEnd
        ' Percentage, fixed due date and the four rounding dates are assigned through their Text,
        ' so those members do their own parsing; the remaining fields keep the raw trimmed text.
        _percentage.Text = ClassSchema(Of MST).GetSubData("_percentage", data).TrimEnd
        _fixedDueDate.Text = ClassSchema(Of MST).GetSubData("_fixedDueDate", data).TrimEnd
        _timeUnit = ClassSchema(Of MST).GetSubData("_timeUnit", data).TrimEnd
        _quantity = ClassSchema(Of MST).GetSubData("_quantity", data).TrimEnd
        _periodOffset = ClassSchema(Of MST).GetSubData("_periodOffset", data).TrimEnd
        _monthOfDueDate = ClassSchema(Of MST).GetSubData("_monthOfDueDate", data).TrimEnd
        _roundToMonthEnd = ClassSchema(Of MST).GetSubData("_roundToMonthEnd", data).TrimEnd
        _roundingDate1.Text = ClassSchema(Of MST).GetSubData("_roundingDate1", data).TrimEnd
        _roundingDate2.Text = ClassSchema(Of MST).GetSubData("_roundingDate2", data).TrimEnd
        _roundingDate3.Text = ClassSchema(Of MST).GetSubData("_roundingDate3", data).TrimEnd
        _roundingDate4.Text = ClassSchema(Of MST).GetSubData("_roundingDate4", data).TrimEnd
        _roundingDay1 = ClassSchema(Of MST).GetSubData("_roundingDay1", data).TrimEnd
        _roundingDay2 = ClassSchema(Of MST).GetSubData("_roundingDay2", data).TrimEnd
        _roundingDay3 = ClassSchema(Of MST).GetSubData("_roundingDay3", data).TrimEnd
        _roundingDay4 = ClassSchema(Of MST).GetSubData("_roundingDay4", data).TrimEnd
        _roundingDay5 = ClassSchema(Of MST).GetSubData("_roundingDay5", data).TrimEnd
        _roundingDay6 = ClassSchema(Of MST).GetSubData("_roundingDay6", data).TrimEnd
        _roundingDay7 = ClassSchema(Of MST).GetSubData("_roundingDay7", data).TrimEnd
        _analB0 = ClassSchema(Of MST).GetSubData("_analB0", data).TrimEnd
        _analB1 = ClassSchema(Of MST).GetSubData("_analB1", data).TrimEnd
        _analB2 = ClassSchema(Of MST).GetSubData("_analB2", data).TrimEnd
        _analB3 = ClassSchema(Of MST).GetSubData("_analB3", data).TrimEnd
        _analB4 = ClassSchema(Of MST).GetSubData("_analB4", data).TrimEnd
        _analB5 = ClassSchema(Of MST).GetSubData("_analB5", data).TrimEnd
        _analB6 = ClassSchema(Of MST).GetSubData("_analB6", data).TrimEnd
        _analB7 = ClassSchema(Of MST).GetSubData("_analB7", data).TrimEnd
        _analB8 = ClassSchema(Of MST).GetSubData("_analB8", data).TrimEnd
        _analB9 = ClassSchema(Of MST).GetSubData("_analB9", data).TrimEnd
        _presetDesc = ClassSchema(Of MST).GetSubData("_presetDesc", data).TrimEnd
        _presetNotes = ClassSchema(Of MST).GetSubData("_presetNotes", data).TrimEnd
    End Sub

    ''' <summary>
    ''' The milestone of this line for a budget starting on pStartDate (yyyyMMdd): due on the fixed
    ''' date, or Quantity time units (D days, W weeks, Y years, otherwise months) after the start;
    ''' then moved to the month end, or on to the next rounding day of month (RoundingDate1-4) and
    ''' to a weekday flagged "Y" in RoundingDay1-7 (Monday to Sunday). Its amount is Percentage of
    ''' pAmount.
    ''' </summary>
    Public Function GetMileStone(ByVal pStartDate As String, ByVal pAmount As Decimal) As MileStone
        Dim due As Date
        ' A fixed due date replaces the start-plus-quantity rule entirely, but the month-end,
        ' rounding-day and weekday steps below still apply to it.
        If Not _fixedDueDate.IsEmpty Then
            due = _fixedDueDate.Date
        Else
            Dim start As New SmartDate(pStartDate)
            ' A start date that SmartDate reads as empty falls back to today's date.
            due = If(start.IsEmpty, Today, start.Date)
            ' Unit codes are compared after Trim and ToUpper, so "w " counts as "W"; any other
            ' code, empty included, counts as months. Example: start 20240131, unit M, Quantity 1
            ' gives 2024-02-29, because AddMonths clamps to the last day of the shorter month.
            Select Case _timeUnit.Trim.ToUpper
                Case "D" : due = due.AddDays(Quantity)
                Case "W" : due = due.AddDays(7 * Quantity)
                Case "Y" : due = due.AddYears(Quantity)
                Case Else : due = due.AddMonths(Quantity)
            End Select
        End If
        ' Month-end rounding takes precedence: when it is on, RoundingDate1-4 are ignored.
        If RoundToMonthEnd Then
            due = New Date(due.Year, due.Month, Date.DaysInMonth(due.Year, due.Month))
        Else
            ' Only positive rounding dates count; with none left the date stays as computed.
            Dim days = {RoundingDate1, RoundingDate2, RoundingDate3, RoundingDate4}.Where(Function(d) d > 0).ToList
            If days.Count > 0 Then
                ' Steps forward one day at a time until the day of month is listed, or until the
                ' last day of a month too short for a listed day. Example: days {15, 31} from
                ' 2024-04-20 stop on 04-30 because April has no 31st; days {10} from the same date
                ' run on to 2024-05-10. Every positive day is either reached or exceeds the month
                ' end within one month, so the loop ends.
                Do Until days.Contains(due.Day) OrElse (due.Day = Date.DaysInMonth(due.Year, due.Month) AndAlso days.Any(Function(d) d > due.Day))
                    due = due.AddDays(1)
                Loop
            End If
        End If
        ' Ordered to match DayOfWeek, where Sunday is 0, so RoundingDay7 stands for Sunday and
        ' RoundingDay1 for Monday; indexing by due.DayOfWeek picks the flag of the due date's
        ' weekday.
        Dim weekdays() As String = {_roundingDay7, _roundingDay1, _roundingDay2, _roundingDay3, _roundingDay4, _roundingDay5, _roundingDay6}
        ' Stepping starts only when at least one day is flagged, which bounds the loop to six
        ' steps; it runs after the day-of-month rounding, so it can move the date past a rounding
        ' date or a month end.
        If weekdays.Any(Function(w) w.Equals("Y", StringComparison.OrdinalIgnoreCase)) Then
            Do Until weekdays(due.DayOfWeek).Equals("Y", StringComparison.OrdinalIgnoreCase)
                due = due.AddDays(1)
            Loop
        End If
        ' The amount is Percentage percent of pAmount before RoundBA, e.g. 1000 with Percentage 25
        ' gives 250; period offset and month of due date are read through their properties, the
        ' other fields as stored.
        Return New MileStone With {._mstCode = _code, ._no = _lineNo, ._date = due, ._periodOffset = PeriodOffset,
                                   ._monthOfDueDate = MonthOfDueDate, ._amount = (pAmount * Percentage / 100).RoundBA,
                                   ._desc = _presetDesc, ._notes = _presetNotes,
                                   ._analB0 = _analB0, ._analB1 = _analB1, ._analB2 = _analB2, ._analB3 = _analB3, ._analB4 = _analB4,
                                   ._analB5 = _analB5, ._analB6 = _analB6, ._analB7 = _analB7, ._analB8 = _analB8, ._analB9 = _analB9}
    End Function

End Class

End Namespace
