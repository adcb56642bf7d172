Imports System.Globalization
Imports System.Text.RegularExpressions
Imports velvatix.Helper.Context

''' <summary>
''' A ledger period (year and period number), stored as the integer yyyyppp and shown as
''' "yyyy-ppp". Text also takes "ppp-yyyy" (separators - / . ,), seven digits, a bare period
''' number (of the current year), "C" or "T" (the current period) and "+n"/"-n" (periods from
''' the current one). The number of periods per year comes from the context.
''' </summary>
<Serializable>
Public Class SmartPeriod
    ''' <summary>
    ''' _year and _period hold yyyyppp split in two. A period of 0 means empty, and SetSun then also
    ''' zeroes the year, so an empty value packs to 0.
    ''' </summary>
    Private _year As Integer
    Private _period As Integer

    Public Sub New()
    End Sub
    ''' <summary>Text, a yyyyppp or bare period integer, another SmartPeriod, or DBNull (empty).</summary>
    Public Sub New(value As Object)
        If TypeOf value Is SmartPeriod Then
            _year = CType(value, SmartPeriod)._year
            _period = CType(value, SmartPeriod)._period
        ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double Then
            Dim n As Integer = Convert.ToInt32(value)
            SetSun(If(n > 0 AndAlso n < 1000, (Current() \ 1000) * 1000 + n, n))
        ElseIf value IsNot Nothing AndAlso Not Convert.IsDBNull(value) Then
            ' Any other object is parsed from its text, so "2024-003" and "C" work here too.
            Text = value.ToString
        End If
    End Sub

    ''' <summary>
    ''' Splits yyyyppp: 2024012 gives year 2024, period 12, and 2024000 gives period 0 and so year
    ''' 0.
    ''' </summary>
    Private Sub SetSun(p As Integer)
        _year = p \ 1000
        _period = p Mod 1000
        If _period = 0 Then _year = 0
    End Sub

    Public ReadOnly Property Year As Integer
        Get
            Return _year
        End Get
    End Property

    Public Property Period As Integer
        Get
            Return _period
        End Get
        Set(value As Integer)
            ' Changes only the period. Setting 0 makes the value empty while _year keeps its old
            ' value.
            _period = value
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _period = 0
        End Get
    End Property

    Public Property Text As String
        Get
            ' Year 2024, period 3 shows as "2024-003", and an empty value shows as "".
            Return ToString("yyyy-ppp")
        End Get
        Set(value As String)
            SetSun(ParsePeriod(value))
        End Set
    End Property

    ''' <summary>yyyyppp, 0 when empty.</summary>
    Public Function toSunPeriod() As Integer
        Return _year * 1000 + _period
    End Function

    Public ReadOnly Property DBValue As Object
        Get
            ' Never DBNull: an empty period is written as 0.
            Return toSunPeriod()
        End Get
    End Property

    ''' <summary>Moves this period by n periods and returns it.</summary>
    Public Function PeriodSpan(n As Integer) As SmartPeriod
        ' An empty period stays empty instead of being moved.
        If IsEmpty Then Return Me
        Dim ppy As Integer = velvatixContext.MaxNumberOfPeriods
        ' Works on a zero-based count of periods. With 12 per year, 2024-012 moved by 1 gives
        ' 2024*12 + 11 + 1 = 24300, which is year 2025, period 0 + 1 = 1.
        Dim index As Integer = _year * ppy + _period - 1 + n
        ' A negative count is clamped to 0, which is year 0, period 1.
        _year = Math.Max(0, index) \ ppy
        _period = Math.Max(0, index) Mod ppy + 1
        ' Moves this object and returns it. Operator + copies first, so its operand is left
        ' unchanged.
        Return Me
    End Function

    ''' <summary>"yyyy" gives the year, "ppp"/"pp"/"p" the period with that many digits.</summary>
    Public Overloads Function ToString(format As String) As String
        If IsEmpty Then Return ""
        ' "yyyy" becomes the four-digit year and each run of p the period padded to that many
        ' digits, so "p" leaves it unpadded. All other characters are copied as they stand.
        Return Regex.Replace(format, "yyyy|p+", Function(m) If(m.Value = "yyyy", _year.ToString("0000"), _period.ToString(New String("0"c, m.Length))))
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        Try
            ' ParsePeriod throws ArgumentException on unreadable text, which is read as not equal.
            Return ParsePeriod(text) = toSunPeriod()
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
    Public Overloads Function Equals(other As SmartPeriod) As Boolean
        Return other IsNot Nothing AndAlso other.toSunPeriod = toSunPeriod()
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is SmartPeriod Then Return Equals(CType(obj, SmartPeriod))
        If TypeOf obj Is String Then Return Equals(CStr(obj))
        Return False
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return toSunPeriod()
    End Function

    Public Function CompareTo(text As String) As Integer
        Return toSunPeriod.CompareTo(ParsePeriod(text))
    End Function
    Public Function CompareTo(other As SmartPeriod) As Integer
        ' Nothing counts as 0, the same as an empty period, so it sorts before any real period.
        Return toSunPeriod.CompareTo(If(other Is Nothing, 0, other.toSunPeriod))
    End Function

    ''' <summary>A new object holding the current period of the business entity.</summary>
    Public Shared ReadOnly Property CurrentPeriod As SmartPeriod
        Get
            ' "C" is resolved through Current() on each read, so the period follows the context at
            ' that moment.
            Return New SmartPeriod("C")
        End Get
    End Property

    Public Shared Function StringToPeriod(text As String) As SmartPeriod
        Return New SmartPeriod(text)
    End Function

    Public Shared Function Max(a As Integer, b As Integer) As SmartPeriod
        ' The larger integer goes through the Object constructor, so a value from 1 to 999 is a
        ' bare period of the current year.
        Return New SmartPeriod(Math.Max(a, b))
    End Function

    Public Shared Operator +(p As SmartPeriod, n As Integer) As SmartPeriod
        Return New SmartPeriod(p).PeriodSpan(n)
    End Operator
    ''' <summary>Number of periods from b to a.</summary>
    Public Shared Operator -(a As SmartPeriod, b As SmartPeriod) As Integer
        Dim ppy As Integer = velvatixContext.MaxNumberOfPeriods
        ' With 12 periods a year, a = 2025-001 and b = 2024-012 give (2025*12 + 1) - (2024*12 +
        ' 12) = 1.
        Return (a._year * ppy + a._period) - (b._year * ppy + b._period)
    End Operator
    Public Shared Operator =(a As SmartPeriod, b As SmartPeriod) As Boolean
        ' Sun maps Nothing to 0, so Nothing equals, and compares like, an empty period.
        Return Sun(a) = Sun(b)
    End Operator
    Public Shared Operator <>(a As SmartPeriod, b As SmartPeriod) As Boolean
        Return Sun(a) <> Sun(b)
    End Operator
    Public Shared Operator <(a As SmartPeriod, b As SmartPeriod) As Boolean
        Return Sun(a) < Sun(b)
    End Operator
    Public Shared Operator >(a As SmartPeriod, b As SmartPeriod) As Boolean
        Return Sun(a) > Sun(b)
    End Operator
    Public Shared Operator <=(a As SmartPeriod, b As SmartPeriod) As Boolean
        Return Sun(a) <= Sun(b)
    End Operator
    Public Shared Operator >=(a As SmartPeriod, b As SmartPeriod) As Boolean
        Return Sun(a) >= Sun(b)
    End Operator
    Private Shared Function Sun(p As SmartPeriod) As Integer
        Return If(p Is Nothing, 0, p.toSunPeriod)
    End Function

    ''' <summary>The current period: the context's "CP", else the period (month) of today.</summary>
    Private Shared Function Current() As Integer
        Dim cp As Integer
        ' The context value is used only if it reads as an integer with a non-zero period part. A
        ' missing, non-numeric or period-0 value falls back to the calendar month.
        If Integer.TryParse(CStr(Csla.ApplicationContext.ClientContext("CP")), cp) AndAlso cp Mod 1000 > 0 Then Return cp
        ' In July 2024 this gives 2024007.
        Return Today.Year * 1000 + Today.Month
    End Function

    Private Shared Function ParsePeriod(text As String) As Integer
        Dim s As String = If(text, "").Trim
        Dim m As Match
        If s = "" OrElse s = "0" Then Return 0
        If Regex.IsMatch(s, "^[CcTt]$") Then Return Current()
        If Regex.IsMatch(s, "^[+-][0-9]+$") Then
            ' A temporary object is used so that PeriodSpan can apply the periods-per-year rule.
            ' With 12 periods, "-1" from 2024001 gives 2023012.
            Dim c As New SmartPeriod
            c.SetSun(Current())
            Return c.PeriodSpan(Integer.Parse(s)).toSunPeriod
        End If
        ' Five to seven digits are taken as yyyyppp unchanged, so "24003" is year 24, period 3.
        If Regex.IsMatch(s, "^[0-9]{5,7}$") Then Return Integer.Parse(s)
        ' One to three digits are a period of the current year.
        If Regex.IsMatch(s, "^[0-9]{1,3}$") Then Return (Current() \ 1000) * 1000 + Integer.Parse(s)
        ' Year first, with exactly four year digits: "2024/3" gives 2024003.
        m = Regex.Match(s, "^([0-9]{4})[-/.,]([0-9]{1,3})$")
        If m.Success Then Return Integer.Parse(m.Groups(1).Value) * 1000 + Integer.Parse(m.Groups(2).Value)
        ' Period first. A two-digit year such as "3-24" is widened by the current culture's
        ' calendar, while three or four digits are used as written.
        m = Regex.Match(s, "^([0-9]{1,3})[-/.,]([0-9]{2,4})$")
        If m.Success Then
            Dim y As Integer = Integer.Parse(m.Groups(2).Value)
            If m.Groups(2).Value.Length <= 2 Then y = CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(y)
            Return y * 1000 + Integer.Parse(m.Groups(1).Value)
        End If
        Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a valid period"), s))
    End Function
End Class
