Imports velvatix.Helper

Namespace RE

Partial Public Class PTIInfo

    ''' <summary>Text fields start empty, so a placeholder can be trimmed and compared.</summary>
    Private Sub New()
        _code = String.Empty : _lineNo = String.Empty : _timeUnit = String.Empty
        _quantity = String.Empty : _periodOffset = String.Empty : _monthOfDueDate = String.Empty
        _roundToMonthEnd = String.Empty : _roundingDay1 = String.Empty : _roundingDay2 = String.Empty
        _roundingDay3 = String.Empty : _roundingDay4 = String.Empty : _roundingDay5 = String.Empty
        _roundingDay6 = String.Empty : _roundingDay7 = String.Empty
        _analR0 = String.Empty : _analR1 = String.Empty : _analR2 = String.Empty : _analR3 = String.Empty
        _analR4 = String.Empty : _analR5 = String.Empty : _analR6 = String.Empty : _analR7 = String.Empty
        _analR8 = String.Empty : _analR9 = String.Empty
    End Sub

    ''' <summary>Same unpacking and trimming as PTI.DataPortal_Fetch.</summary>
    Private Sub New(ByVal row As velvatix_RFMSC)
        Me.New()
        ' Only trailing spaces of the packed data are dropped. GetSubData then cuts each field out
        ' by name, following PTI's schema, so a layout change in PTI changes what is read here.
        Dim data As String = row.PSM_DATA.TrimEnd
        ' The code and line number come from the key columns; all other fields come from the data
        ' column.
        _code = ClassSchema(Of PTI).GetSubData("_code", row.KEY_FIELDS).TrimEnd
        _lineNo = ClassSchema(Of PTI).GetSubData("_lineNo", row.KEY_FIELDS).TrimEnd
        ' Percentage, fixed due date and rounding days of month are set through their Text
        ' property rather than stored as plain strings.
        _percentage.Text = ClassSchema(Of PTI).GetSubData("_percentage", data).TrimEnd
        _fixedDueDate.Text = ClassSchema(Of PTI).GetSubData("_fixedDueDate", data).TrimEnd
        _timeUnit = ClassSchema(Of PTI).GetSubData("_timeUnit", data).TrimEnd
        _quantity = ClassSchema(Of PTI).GetSubData("_quantity", data).TrimEnd
        _periodOffset = ClassSchema(Of PTI).GetSubData("_periodOffset", data).TrimEnd
        _monthOfDueDate = ClassSchema(Of PTI).GetSubData("_monthOfDueDate", data).TrimEnd
        _roundToMonthEnd = ClassSchema(Of PTI).GetSubData("_roundToMonthEnd", data).TrimEnd
        _roundingDate1.Text = ClassSchema(Of PTI).GetSubData("_roundingDate1", data).TrimEnd
        _roundingDate2.Text = ClassSchema(Of PTI).GetSubData("_roundingDate2", data).TrimEnd
        _roundingDate3.Text = ClassSchema(Of PTI).GetSubData("_roundingDate3", data).TrimEnd
        _roundingDate4.Text = ClassSchema(Of PTI).GetSubData("_roundingDate4", data).TrimEnd
        _roundingDay1 = ClassSchema(Of PTI).GetSubData("_roundingDay1", data).TrimEnd
        _roundingDay2 = ClassSchema(Of PTI).GetSubData("_roundingDay2", data).TrimEnd
        _roundingDay3 = ClassSchema(Of PTI).GetSubData("_roundingDay3", data).TrimEnd
        _roundingDay4 = ClassSchema(Of PTI).GetSubData("_roundingDay4", data).TrimEnd
        _roundingDay5 = ClassSchema(Of PTI).GetSubData("_roundingDay5", data).TrimEnd
        _roundingDay6 = ClassSchema(Of PTI).GetSubData("_roundingDay6", data).TrimEnd
        _roundingDay7 = ClassSchema(Of PTI).GetSubData("_roundingDay7", data).TrimEnd
        _analR0 = ClassSchema(Of PTI).GetSubData("_analR0", data).TrimEnd
        _analR1 = ClassSchema(Of PTI).GetSubData("_analR1", data).TrimEnd
        _analR2 = ClassSchema(Of PTI).GetSubData("_analR2", data).TrimEnd
        _analR3 = ClassSchema(Of PTI).GetSubData("_analR3", data).TrimEnd
        _analR4 = ClassSchema(Of PTI).GetSubData("_analR4", data).TrimEnd
        _analR5 = ClassSchema(Of PTI).GetSubData("_analR5", data).TrimEnd
        _analR6 = ClassSchema(Of PTI).GetSubData("_analR6", data).TrimEnd
        _analR7 = ClassSchema(Of PTI).GetSubData("_analR7", data).TrimEnd
        _analR8 = ClassSchema(Of PTI).GetSubData("_analR8", data).TrimEnd
        _analR9 = ClassSchema(Of PTI).GetSubData("_analR9", data).TrimEnd
    End Sub

    ''' <summary>
    ''' The instalment of this line for a schedule starting on pStartDate: its share (Percentage)
    ''' of pAmount, due on the fixed due date or Quantity time units (D days, W weeks, M months,
    ''' Y years) after the start. The due date then goes to the month end (RoundToMonthEnd), on to
    ''' the next of the rounding days of month, and off the weekdays flagged by RoundingDay1-7.
    ''' </summary>
    Friend Function GetInstalment(ByVal pStartDate As String, ByVal pAmount As Decimal) As InstalmentInfo
        Dim due As Date
        ' A fixed due date wins outright. Start date, time unit and quantity are then ignored,
        ' though month-end and day rounding still apply.
        If Not _fixedDueDate.IsEmpty Then
            due = _fixedDueDate.Date
        Else
            due = New SmartDate(pStartDate).Date
            ' The unit letter is matched without regard to case, and any other letter, or none,
            ' counts as days. AddMonths clamps to the month's length, so 31 Jan plus 1 M gives 28
            ' Feb (29 in a leap year).
            Select Case TimeUnit.ToUpperInvariant
                Case "W" : due = due.AddDays(7 * Quantity)
                Case "M" : due = due.AddMonths(Quantity)
                Case "Y" : due = due.AddYears(Quantity)
                Case Else : due = due.AddDays(Quantity)
            End Select
        End If
        ' For example, 10 Feb 2023 becomes 28 Feb 2023. After this step, any rounding day below
        ' the month end moves the date into the next month.
        If RoundToMonthEnd Then due = New Date(due.Year, due.Month, Date.DaysInMonth(due.Year, due.Month))
        ' Zero entries mean unused and are dropped. The rest are sorted ascending, so the first
        ' one not before the due day is the nearest.
        Dim days = (From d In {RoundingDate1, RoundingDate2, RoundingDate3, RoundingDate4} Where d > 0 Order By d).ToList
        If days.Count > 0 Then
            ' 0 can safely mean no match because zeros were filtered out. With days {10, 25}, a
            ' due day of 12 gives 25 in the same month, while a due day of 27 finds nothing.
            Dim dayOfMonth As Integer = days.FirstOrDefault(Function(d) d >= due.Day)
            If dayOfMonth = 0 Then
                ' No rounding day is left in this month, so the date moves to the first of the
                ' next month and takes the smallest day: 27 Mar with {10, 25} becomes 10 Apr.
                due = New Date(due.Year, due.Month, 1).AddMonths(1)
                dayOfMonth = days(0)
            End If
            ' A rounding day past the month's length is clamped, so day 31 in Feb 2023 gives 28
            ' Feb.
            due = New Date(due.Year, due.Month, Math.Min(dayOfMonth, Date.DaysInMonth(due.Year, due.Month)))
        End If
        ' The weekday step runs last, after all day-of-month rounding.
        RoundingDayofWeek(due)
        ' The amount is rounded per line to 2 decimals with Math.Round's default to-even mode, so
        ' 0.125 becomes 0.12. Three lines of 33.33% on 100 give 99.99 in total.
        Return New InstalmentInfo With {._ptiCode = _code, ._no = _lineNo, ._date = due, _
            ._periodOffset = PeriodOffset, ._monthOfDueDate = MonthOfDueDate, _
            ._amount = Math.Round(pAmount * Percentage / 100, 2), _
            ._analR0 = _analR0, ._analR1 = _analR1, ._analR2 = _analR2, ._analR3 = _analR3, ._analR4 = _analR4, _
            ._analR5 = _analR5, ._analR6 = _analR6, ._analR7 = _analR7, ._analR8 = _analR8, ._analR9 = _analR9}
    End Function

End Class

End Namespace
