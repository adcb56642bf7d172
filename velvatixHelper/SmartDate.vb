Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

''' <summary>
''' A date that may be empty. The database keeps dates as yyyyMMdd integers (0 or NULL = empty).
''' An empty date reads as Date.MinValue, or Date.MaxValue when emptyIsMin is False.
''' </summary>
<Serializable>
Public Structure SmartDate

    ''' <summary>
    ''' An empty date is not a flag. It is stored as the EmptyDate sentinel itself, so every
    ''' emptiness check compares with Date.MinValue or Date.MaxValue.
    ''' </summary>
    Private _date As Date
    ''' <summary>
    ''' False in the structure's default value and in the constructors without emptyIsMin, so there
    ''' Date.MinValue is the empty date.
    ''' </summary>
    Private _emptyIsMax As Boolean
    ''' <summary>
    ''' Shared by all instances, so SetDefaultFormatString changes how every SmartDate is shown and
    ''' the day/month order ParseDate uses for short-year text.
    ''' </summary>
    Private Shared _format As String = "yyyy/MM/dd"

    Public Sub New(emptyIsMin As Boolean)
        _emptyIsMax = Not emptyIsMin
        _date = EmptyDate
    End Sub
    Public Sub New(d As Date)
        _date = d
    End Sub
    Public Sub New(d As Date, emptyIsMin As Boolean)
        _emptyIsMax = Not emptyIsMin
        _date = d
    End Sub
    Public Sub New(text As String)
        ' Goes through ParseDate, so unreadable text throws ArgumentException, and "" or "0" gives
        ' Date.MinValue.
        Me.Text = text
    End Sub
    Public Sub New(text As String, emptyIsMin As Boolean)
        ' Set before Text so that empty text parses to the sentinel this instance treats as empty.
        _emptyIsMax = Not emptyIsMin
        Me.Text = text
    End Sub
    ''' <summary>Date, text, integer yyyyMMdd or DBNull (empty).</summary>
    Public Sub New(value As Object)
        If TypeOf value Is Date Then
            _date = CDate(value)
        ElseIf TypeOf value Is SmartDate Then
            ' Both fields are copied, so an empty date whose sentinel is Date.MaxValue stays
            ' empty.
            _date = CType(value, SmartDate)._date
            _emptyIsMax = CType(value, SmartDate)._emptyIsMax
        Else
            ' Integers go through their text: 20240131 becomes "20240131" and is read as yyyyMMdd,
            ' while 0 becomes "0" and gives the empty date.
            Me.Text = If(value Is Nothing OrElse Convert.IsDBNull(value), "", value.ToString)
        End If
    End Sub

    Private ReadOnly Property EmptyDate As Date
        Get
            Return If(_emptyIsMax, Date.MaxValue, Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Only the sentinel counts. With emptyIsMin False, a real Date.MinValue is a date and
            ' Date.MaxValue is empty.
            Return _date = EmptyDate
        End Get
    End Property

    Public Property [Date] As Date
        Get
            Return _date
        End Get
        Set(value As Date)
            _date = value
        End Set
    End Property

    ''' <summary>Shown in the default format; set from display text, yyyyMMdd digits, "T" (today),
    ''' "+n"/"-n" (days from today), "0" or "" (empty). Other text throws.</summary>
    Public Property Text As String
        Get
            Return If(IsEmpty, "", _date.ToString(_format))
        End Get
        Set(value As String)
            _date = ParseDate(value, EmptyDate)
        End Set
    End Property

    Public ReadOnly Property DBValue As Object
        Get
            If IsEmpty Then Return DBNull.Value
            Return DBValueInt
        End Get
    End Property

    Public ReadOnly Property DBValueInt As Integer
        Get
            ' Packs the date as yyyyMMdd and drops any time: 31 Jan 2024 gives 2024*10000 + 1*100
            ' + 31 = 20240131.
            Return If(IsEmpty, 0, _date.Year * 10000 + _date.Month * 100 + _date.Day)
        End Get
    End Property

    ''' <summary>For datetime columns: DBNull when empty, else the date with its time.</summary>
    Public ReadOnly Property DBValueTime As Object
        Get
            If IsEmpty Then Return DBNull.Value
            Return _date
        End Get
    End Property

    Public ReadOnly Property FriendlyDate As String
        Get
            If IsEmpty Then Return ""
            ' The time is dropped before subtracting Today, so a value later today still counts as
            ' 0. Any other difference, such as 2, falls through to Text.
            Select Case (_date.Date - Today).Days
                Case 0 : Return SatResourceProxy.ResStr("Today")
                Case -1 : Return SatResourceProxy.ResStr("Yesterday")
                Case 1 : Return SatResourceProxy.ResStr("Tomorrow")
            End Select
            Return Text
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Text
    End Function
    Public Overloads Function ToString(format As String) As String
        Return If(IsEmpty, "", _date.ToString(format))
    End Function

    ''' <summary>True when the text is the same, or names the same date.</summary>
    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        Try
            ' ParseDate results carry no time of day, so "T" only matches a date at midnight.
            ' Unreadable text throws ArgumentException, which is read as not equal.
            Return ParseDate(text, EmptyDate) = _date
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Compares _date alone, so two empty dates with different sentinels (MinValue and
        ' MaxValue) are not equal.
        If TypeOf obj Is SmartDate Then Return CType(obj, SmartDate)._date = _date
        If TypeOf obj Is Date Then Return CDate(obj) = _date
        If TypeOf obj Is String Then Return Equals(CStr(obj))
        Return False
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return _date.GetHashCode
    End Function

    Public Function CompareTo(text As String) As Integer
        ' Unlike Equals(String), this lets the ArgumentException from ParseDate through on
        ' unreadable text.
        Return _date.CompareTo(ParseDate(text, EmptyDate))
    End Function

    Public Shared Sub SetDefaultFormatString(format As String)
        _format = If(String.IsNullOrEmpty(format), "yyyy/MM/dd", format)
    End Sub

    Public Shared Function Parse(text As String) As SmartDate
        Return New SmartDate(text)
    End Function
    Public Shared Function Parse(text As String, emptyIsMin As Boolean) As SmartDate
        Return New SmartDate(text, emptyIsMin)
    End Function

    Public Shared Function StringToDate(text As String) As Date
        Return New SmartDate(text).Date
    End Function

    Public Shared Operator =(a As SmartDate, b As SmartDate) As Boolean
        ' The operators compare raw dates. An empty value orders before every date when its
        ' sentinel is Date.MinValue, and after every date when it is Date.MaxValue.
        Return a._date = b._date
    End Operator
    Public Shared Operator <>(a As SmartDate, b As SmartDate) As Boolean
        Return a._date <> b._date
    End Operator
    Public Shared Operator <(a As SmartDate, b As SmartDate) As Boolean
        Return a._date < b._date
    End Operator
    Public Shared Operator >(a As SmartDate, b As SmartDate) As Boolean
        Return a._date > b._date
    End Operator
    Public Shared Operator <=(a As SmartDate, b As SmartDate) As Boolean
        Return a._date <= b._date
    End Operator
    Public Shared Operator >=(a As SmartDate, b As SmartDate) As Boolean
        Return a._date >= b._date
    End Operator

    ''' <summary>
    ''' Three digit groups joined by - / . or ,. The outer groups take up to four digits, so the
    ''' year may come first or last.
    ''' </summary>
    Private Shared ReadOnly _dmy As New Regex("^(\d{1,4})[-/.,](\d{1,2})[-/.,](\d{1,4})$")

    Private Shared Function ParseDate(text As String, empty As Date) As Date
        Dim s As String = If(text, "").Trim
        If s = "" OrElse s = "0" Then Return empty
        If s.Equals("T", StringComparison.OrdinalIgnoreCase) Then Return Today
        ' Integer.Parse accepts the leading sign: "+5" gives today plus five days, and "-1" gives
        ' yesterday.
        If Regex.IsMatch(s, "^[+-][0-9]+$") Then Return Today.AddDays(Integer.Parse(s))
        Dim d As Date
        ' Eight digits are tried as yyyyMMdd first. Digits that are not a valid date that way,
        ' such as "31012024", go on to Date.TryParse, because _dmy needs separators.
        If Regex.IsMatch(s, "^[0-9]{8}$") AndAlso
            Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Dim m As Match = _dmy.Match(s)
        ' Text not shaped as three groups, such as text with month names, skips to Date.TryParse
        ' in the current culture and then the invariant one.
        If m.Success Then
            Dim p() As String = {m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value}
            Dim y, mo, dd As Integer
            ' A first group of three or four digits is the year, so "2024-1-31" reads as year,
            ' month, day.
            If p(0).Length > 2 Then
                y = CInt(p(0)) : mo = CInt(p(1)) : dd = CInt(p(2))
            Else
                ' Day and month follow the order of the default format.
                Dim f As String = If(_format.Length > 1, _format, CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                ' Sorts d, M, y by where they appear in the format. "yyyy/MM/dd" gives y, M, d,
                ' and "dd/MM/yyyy" gives d, M, y, so "31/01/24" under the latter reads day 31,
                ' month 1, year 24. A letter missing from the format has index -1 and sorts first.
                Dim order = (From c In "dMy" Order By f.IndexOf(c) Select c).ToArray
                For i As Integer = 0 To 2
                    Select Case order(i)
                        Case "d"c : dd = CInt(p(i))
                        Case "M"c : mo = CInt(p(i))
                        Case Else : y = CInt(p(i))
                    End Select
                Next
            End If
            ' Years below 100 are widened by the current culture's calendar and its two-digit-year
            ' limit.
            If y < 100 Then y = CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(y)
            ' Month and year are checked before Date.DaysInMonth, which throws on bad values, so
            ' input such as 31/02 reaches the ArgumentException below. Text that matched _dmy
            ' never falls back to Date.TryParse.
            If mo >= 1 AndAlso mo <= 12 AndAlso dd >= 1 AndAlso y >= 1 AndAlso y <= 9999 AndAlso dd <= Date.DaysInMonth(y, mo) Then Return New Date(y, mo, dd)
        ElseIf Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse
               Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d
        End If
        ' The message comes from SatResourceProxy.ResStr with the trimmed text filled in.
        Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a valid date"), s))
    End Function
End Structure

Public Module SafeDataReaderExtensions
    ''' <summary>Reads a datetime column; NULL gives an empty SmartDate.</summary>
    <Extension>
    Public Function GetSmartDate(dr As Csla.Data.SafeDataReader, name As String, Optional minIsEmpty As Boolean = True) As SmartDate
        ' minIsEmpty becomes emptyIsMin, so a NULL column gives that instance's empty sentinel; a
        ' non-NULL value keeps its time of day.
        If dr.IsDBNull(dr.GetOrdinal(name)) Then Return New SmartDate(minIsEmpty)
        Return New SmartDate(dr.GetDateTime(name), minIsEmpty)
    End Function
End Module
