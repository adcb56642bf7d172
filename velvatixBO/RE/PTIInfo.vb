' Represents one line of a payment-terms code as a read-only CSLA object whose identity is the
' trimmed code and line number joined by a colon. Settings arrive as raw strings or Smart wrapper
' values and are converted only when their properties are read. GetIdValue builds the code:line id
' and CompareTo parses that same layout back, which is how PTIInfoList finds a line by id or by
' code and line. A private helper moves a date one day at a time by per-weekday '+' or '-'
' settings. UpdateDueDate and UpdateCurrencyRate fetch the ledger rows of every contract using
' this code and line, adjust each row and return the list.
Imports System.Data.Linq.SqlClient
Imports Csla
Imports velvatix.Helper
Imports velvatix.Data
Imports velvatix.BO.LQuery
Imports velvatix.Helper.Context
Imports velvatix.Data.Configuration
Imports velvatix.BO.SQLBuilder

Namespace RE

<Serializable()> _
Partial Public Class PTIInfo : Inherits ReadOnlyBase(Of PTIInfo) : Implements IComparable
    Implements IInfo

#Region " Data Declaration "

    ''' <summary>
    ''' Together with _lineNo this forms the identity; both are trimmed before the id is built or
    ''' compared, so surrounding spaces do not tell two lines apart.
    ''' </summary>
    Private _code As String
    Private _lineNo As String
    Private _percentage As SmartFloat
    Private _timeUnit As String
    Private _fixedDueDate As SmartDate
    Private _quantity As String
    ''' <summary>
    ''' _periodOffset, _monthOfDueDate and _roundToMonthEnd hold raw text; PeriodOffset,
    ''' MonthOfDueDate and RoundToMonthEnd turn it into Integer or Boolean values.
    ''' </summary>
    Private _periodOffset As String
    Private _monthOfDueDate As String
    Private _roundToMonthEnd As String
    Private _roundingDate1 As SmartInt32
    Private _roundingDate2 As SmartInt32
    Private _roundingDate3 As SmartInt32
    Private _roundingDate4 As SmartInt32
    ''' <summary>
    ''' _roundingDay1 to _roundingDay7 are read for Sunday through Saturday in RoundingDayofWeek.
    ''' </summary>
    Private _roundingDay1 As String
    Private _roundingDay2 As String
    Private _roundingDay3 As String
    Private _roundingDay4 As String
    Private _roundingDay5 As String
    Private _roundingDay6 As String
    Private _roundingDay7 As String
    Private _analR0 As String
    Private _analR1 As String
    Private _analR2 As String
    Private _analR3 As String
    Private _analR4 As String
    Private _analR5 As String
    Private _analR6 As String
    Private _analR7 As String
    Private _analR8 As String
    Private _analR9 As String
#End Region

    ''' <summary>
    ''' Returns its result through the ByRef date: it looks up the setting for the date's weekday,
    ''' moves one day forward on '+' or back on '-', then calls itself to test the new weekday. For
    ''' example, a Saturday with RoundingDay7 '+', RoundingDay1 '+' and an empty RoundingDay2 ends
    ''' on the following Monday.
    ''' </summary>
    Private Sub RoundingDayofWeek(ByRef pdate As Date)
        Select Case pdate.DayOfWeek
            Case DayOfWeek.Sunday
                ' Only the exact strings '+' and '-' move the date; any other value, including
                ' empty or Nothing (which VB's '=' treats as empty), leaves it in place and ends
                ' the recursion.
                If RoundingDay1 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay1 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Monday
                If RoundingDay2 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay2 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Tuesday
                If RoundingDay3 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay3 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Wednesday
                If RoundingDay4 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay4 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Thursday
                If RoundingDay5 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay5 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Friday
                If RoundingDay6 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay6 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
            Case DayOfWeek.Saturday
                If RoundingDay7 = "+" Then
                    pdate = pdate.AddDays(1)
                    RoundingDayofWeek(pdate)
                ElseIf RoundingDay7 = "-" Then
                    pdate = pdate.AddDays(-1)
                    RoundingDayofWeek(pdate)
                Else
                    Exit Select
                End If
        End Select
    End Sub

    '' Procedure to recalculate due date when FIXED DUE DATE is changed
    Public Function UpdateDueDate() As ARLQList
        ' Runs only for lines with a fixed due date; an empty SmartDate calls BusinessRuleStop
        ' with the code and line number in the message.
        If _fixedDueDate.IsEmpty Then ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Payment Terms {0}, line {1} does not use fixed due date"), _code, _lineNo))
        ' Distinct contract ids, as strings, from every contract whose PaymtTerms equals this code
        ' exactly (case-sensitive, untrimmed).
        Dim conlist = (From info In CTRInfoList.GetCTRInfoList Where info.PaymtTerms.Equals(_code) Select String.Format("{0}", info.ContractId)).Distinct.ToArray
        If conlist.Count = 0 Then ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Payment Terms {0} is not used in any contract yet"), _code))
        ' Ids 12 and 15 become '12|15', which the contract filter below wraps as 'IN (12|15)'.
        Dim clist = String.Join("|", conlist)

        Dim query = QD.SysNewQD("RELQDD")
        query.MakeUp_ARLedgerQuery()
        query.AddFilter(New Field("", "ARJ\ALLOCATION", "", "", False) With {.FilterFrom = "!"})
        ' Keeps only ledger rows whose CLEARDOWN value matches this line number, so other lines of
        ' the same code are untouched.
        query.AddFilter(New Field("", "ARJ\CLEARDOWN", "", "", False) With {.FilterFrom = _lineNo})
        query.AddFilter(New Field("", "ARJ\CONTRACT_ID", "", "", False) With {.FilterFrom = String.Format("IN ({0})", clist)})
        Dim list = ARLQList.GetByQD(query)
        For Each arl As ARLQ In list
            ' Every fetched row gets the same fixed date in its database form; the empty case was
            ' already stopped above.
            arl.DueDate = _fixedDueDate.DBValue
            If MonthOfDueDate Then
                ' Period text is the four-digit year followed by the month padded to three digits,
                ' so month 7 gives the year then '007'.
                arl._period.Text = String.Format("{0:0000}{1:000}", _fixedDueDate.Date.Year, _fixedDueDate.Date.Month)
            End If
        Next
        ' The adjusted rows go back to the caller, which decides what to do with them.
        Return list
    End Function

    '' Procedure to recalculate currency rates when Rated on is changed
    Public Function UpdateCurrencyRate() As ARLQList

        ' Same contract and ledger selection as UpdateDueDate, but without the fixed-due-date
        ' check, since each row is only passed to Revaluate.
        Dim conlist = (From info In CTRInfoList.GetCTRInfoList Where info.PaymtTerms.Equals(_code) Select String.Format("{0}", info.ContractId)).Distinct.ToArray
        If conlist.Count = 0 Then ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Payment Terms {0} is not used in any contract yet"), _code))
        Dim clist = String.Join("|", conlist)

        Dim query = QD.SysNewQD("RELQDD")
        query.MakeUp_ARLedgerQuery()
        query.AddFilter(New Field("", "ARJ\ALLOCATION", "", "", False) With {.FilterFrom = "!"})
        query.AddFilter(New Field("", "ARJ\CLEARDOWN", "", "", False) With {.FilterFrom = _lineNo})
        query.AddFilter(New Field("", "ARJ\CONTRACT_ID", "", "", False) With {.FilterFrom = String.Format("IN ({0})", clist)})

        Dim list = ARLQList.GetByQD(query)
        For Each arl As ARLQ In list
            arl.Revaluate()
        Next
        Return list
    End Function

#Region " Business Properties "

    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property Percentage() As Decimal
        Get
            ' Exposes the SmartFloat's numeric value; Description uses the same field's Text form
            ' instead.
            Return _percentage.Float
        End Get
    End Property

    Public ReadOnly Property TimeUnit() As String
        Get
            Return _timeUnit
        End Get
    End Property

    Public ReadOnly Property FixedDueDate() As String
        Get
            ' Always year, month, day in 'yyyy-MM-dd' order, regardless of the current culture's
            ' date format.
            Return _fixedDueDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property Quantity() As Integer
        Get
            Return Nz(_quantity, 0)
        End Get
    End Property

    Public ReadOnly Property PeriodOffset() As Integer
        Get
            Dim no As Integer
            ' Text that is not a whole number, including empty or Nothing, yields 0; for example
            ' '-1' gives -1 and 'abc' gives 0.
            If Integer.TryParse(_periodOffset, no) Then
                Return no
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property MonthOfDueDate() As Boolean
        Get
            ' Only 'Y' in either case gives True; Equals is called on the field itself, so it must
            ' not be Nothing.
            Return _monthOfDueDate.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property RoundToMonthEnd() As Boolean
        Get
            Return _roundToMonthEnd.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property RoundingDate1() As Integer
        Get
            ' RoundingDate1 to RoundingDate4 return the Int value of their SmartInt32 fields
            ' without further checks.
            Return _roundingDate1.Int
        End Get
    End Property

    Public ReadOnly Property RoundingDate2() As Integer
        Get
            Return _roundingDate2.Int
        End Get
    End Property

    Public ReadOnly Property RoundingDate3() As Integer
        Get
            Return _roundingDate3.Int
        End Get
    End Property

    Public ReadOnly Property RoundingDate4() As Integer
        Get
            Return _roundingDate4.Int
        End Get
    End Property

    ''' <summary>
    ''' RoundingDay1 through RoundingDay7 are consulted for Sunday through Saturday, and only '+' or
    ''' '-' has an effect.
    ''' </summary>
    Public ReadOnly Property RoundingDay1() As String
        Get
            Return _roundingDay1
        End Get
    End Property

    Public ReadOnly Property RoundingDay2() As String
        Get
            Return _roundingDay2
        End Get
    End Property

    Public ReadOnly Property RoundingDay3() As String
        Get
            Return _roundingDay3
        End Get
    End Property

    Public ReadOnly Property RoundingDay4() As String
        Get
            Return _roundingDay4
        End Get
    End Property

    Public ReadOnly Property RoundingDay5() As String
        Get
            Return _roundingDay5
        End Get
    End Property

    Public ReadOnly Property RoundingDay6() As String
        Get
            Return _roundingDay6
        End Get
    End Property

    Public ReadOnly Property RoundingDay7() As String
        Get
            Return _roundingDay7
        End Get
    End Property

    Public ReadOnly Property AnalR0() As String
        Get
            Return _analR0
        End Get
    End Property

    Public ReadOnly Property AnalR1() As String
        Get
            Return _analR1
        End Get
    End Property

    Public ReadOnly Property AnalR2() As String
        Get
            Return _analR2
        End Get
    End Property

    Public ReadOnly Property AnalR3() As String
        Get
            Return _analR3
        End Get
    End Property

    Public ReadOnly Property AnalR4() As String
        Get
            Return _analR4
        End Get
    End Property

    Public ReadOnly Property AnalR5() As String
        Get
            Return _analR5
        End Get
    End Property

    Public ReadOnly Property AnalR6() As String
        Get
            Return _analR6
        End Get
    End Property

    Public ReadOnly Property AnalR7() As String
        Get
            Return _analR7
        End Get
    End Property

    Public ReadOnly Property AnalR8() As String
        Get
            Return _analR8
        End Get
    End Property

    Public ReadOnly Property AnalR9() As String
        Get
            Return _analR9
        End Get
    End Property

#End Region

    Protected Overrides Function GetIdValue() As Object
        ' Code 'AB ' with line ' 2' gives 'AB:2'; CompareTo expects exactly this layout.
        Return String.Format("{0}:{1}", _code.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' Splits the argument's text into the piece before the first colon and each piece after a
        ' colon, so 'AB:2' gives 'AB' and '2' and any third piece is ignored.
        Dim arr() As String = Text.RegularExpressions.Regex.Matches(IDObject.ToString(), "(?<=[\:])[^\:]*|^[^\:]*").Cast(Of Text.RegularExpressions.Match)().Select(Function(x) x.Value).ToArray()
        Dim c, l As String
        ' Needs at least one colon in the text, because the line part is read from the second
        ' element.
        c = arr(0).Trim : l = arr(1).Trim
        ' Orders by trimmed code first and uses the line number only to break ties, both with
        ' culture-aware string comparison.
        If _code.Trim.CompareTo(c) <> 0 Then Return _code.Trim.CompareTo(c)
        Return _lineNo.Trim.CompareTo(l)
    End Function


#Region " Common "

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' IInfo lookup value is the payment-terms code, which repeats across every line of the
            ' same code.
            Return _code
        End Get
    End Property

    ''' <summary>
    ''' Kept private, so the line number is reachable as a code only through the IInfo interface.
    ''' </summary>
    Private ReadOnly Property Code1() As String Implements IInfo.Code
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _percentage.Text
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Clears the shared list, so the next GetPTIInfoList call refetches for every caller, not
        ' only for this object.
        PTIInfoList.InvalidateCache()
    End Sub

#End Region

    Friend Shared Function GetPTIInfo(ByVal dr As velvatix_RFMSC) As PTIInfo
        ' Builds an object from one fetched row; DataPortal_Fetch in PTIInfoList calls it for each
        ' row.
        Return New PTIInfo(dr)
    End Function

    ''' <summary>
    ''' Only code and line are set, so the result works as a search key and as the fallback that
    ''' lookups return when nothing matches.
    ''' </summary>
    Friend Shared Function EmptyPTIInfo(Optional ByVal pCode As String = "", Optional ByVal pLineNo As String = "") As PTIInfo
        Dim retval As New PTIInfo
        With retval
            ._code = pCode
            ._lineNo = pLineNo
        End With
        Return retval
    End Function

End Class

End Namespace
