Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>Parsing shared by the Smart number types.</summary>
Friend Module SmartParse
    ''' <summary>Reads a number in the current (else invariant) culture; a trailing D/C marks
    ''' debit/credit, C giving a negative value.</summary>
    Friend Function ParseDecimal(text As String) As Decimal
        ' Text setters screen out Nothing and blank text before calling this.
        Dim s As String = text.Trim
        Dim sign As Integer = 1
        ' The D/C suffix counts only after a digit or a dot, so "12.5C" gives -12.5 and "100D"
        ' gives 100.
        If Regex.IsMatch(s, "[0-9.][DdCc]$") Then
            If Char.ToUpper(s(s.Length - 1)) = "C"c Then sign = -1
            s = s.Substring(0, s.Length - 1)
        End If
        Dim d As Decimal
        ' NumberStyles.Any accepts thousands separators, currency symbols and parentheses. The
        ' current culture is tried first, so "1.234,5" reads as intended in a comma-decimal
        ' culture, with the invariant culture as the fallback.
        If Decimal.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, d) OrElse
           Decimal.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return sign * d
        ' The message shows the original, untrimmed text.
        Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a valid number"), text))
    End Function
End Module

''' <summary>A decimal that may be empty. Text is shown in the format set by SetFormat.</summary>
<Serializable>
Public Structure SmartFloat
    Private _value As Decimal
    ''' <summary>
    ''' Tells an empty value from 0, since _value is 0 in both cases.
    ''' </summary>
    Private _set As Boolean
    Private _unit As String
    ''' <summary>
    ''' Shared by all instances; SetFormat replaces it for every SmartFloat's Text.
    ''' </summary>
    Private Shared _format As String = "#,##0.00;-#,##0.00;"
    ''' <summary>
    ''' Used only by SignedText and set separately from _format by SetDec.
    ''' </summary>
    Private Shared _dec As Integer = 2

    ''' <summary>A number, its text, or DBNull/Nothing (empty).</summary>
    Public Sub New(value As Object)
        ' Strings are parsed through Text, and other non-null values are converted with
        ' Convert.ToDecimal. Nothing and DBNull leave the value empty.
        If TypeOf value Is String Then
            Text = CStr(value)
        ElseIf value IsNot Nothing AndAlso Not Convert.IsDBNull(value) Then
            Float = Convert.ToDecimal(value)
        End If
    End Sub

    Public Property Float As Decimal
        Get
            Return _value
        End Get
        Set(value As Decimal)
            _value = value
            ' Any assignment marks the value as set, including 0.
            _set = True
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Not _set
        End Get
    End Property

    Public Property Text As String
        Get
            Return If(_set, _value.ToString(_format), "")
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                ' Both fields are reset, so a cleared value equals a default-constructed one in
                ' Equals(Object).
                _value = 0 : _set = False
            Else
                Float = ParseDecimal(value)
            End If
        End Set
    End Property

    ''' <summary>Text with a minus sign for negative values (Text follows the finance format,
    ''' which may leave the sign out).</summary>
    Public ReadOnly Property SignedText As String
        Get
            If Not _set Then Return ""
            ' With _dec = 2 this builds "#,##0.00;-#,##0.00;", so -1234.5 shows as -1,234.50
            ' (separators per culture). With _dec = 0 it builds "#,##0;-#,##0;".
            Dim f As String = "#,##0" & If(_dec > 0, "." & New String("0"c, _dec), "")
            Return _value.ToString(f & ";-" & f & ";")
        End Get
    End Property

    Public Property Unit As String
        Get
            Return If(_unit, "")
        End Get
        Set(value As String)
            ' Kept alongside the number; Text, Equals and the database values do not use it.
            _unit = value
        End Set
    End Property

    Public ReadOnly Property DBValue As Object
        Get
            If _set Then Return _value
            Return DBNull.Value
        End Get
    End Property

    ''' <summary>Like DBValue, but 0 for an empty value.</summary>
    Public ReadOnly Property DBzeroValue As Decimal
        Get
            ' Empty values hold 0 because the constructors and the Text setter leave _value at 0
            ' when not set.
            Return _value
        End Get
    End Property

    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        ' Blank text equals only an empty value.
        If String.IsNullOrWhiteSpace(text) Then Return Not _set
        Try
            ' An empty value never equals a parsed number, and unreadable text is read as not
            ' equal.
            Return _set AndAlso ParseDecimal(text) = _value
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
    Public Overloads Function Equals(value As Decimal) As Boolean
        ' Compares only the number, so an empty value equals 0 here.
        Return _value = value
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Both the number and the set flag must match.
        If TypeOf obj Is SmartFloat Then Return CType(obj, SmartFloat)._value = _value AndAlso CType(obj, SmartFloat)._set = _set
        If TypeOf obj Is String Then Return Equals(CStr(obj))
        ' Nothing and DBNull equal only an empty value.
        If obj Is Nothing OrElse Convert.IsDBNull(obj) Then Return Not _set
        ' Other values are compared as decimals without checking the set flag.
        Return _value = Convert.ToDecimal(obj)
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the number alone, so empty and 0 hash alike, which is consistent with
        ' Equals(Object).
        Return _value.GetHashCode
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Shared Function Parse(text As String) As SmartFloat
        Return New SmartFloat(text)
    End Function
    ''' <summary>The number the text holds, 0 for empty text.</summary>
    Public Shared Function StringToFloat(text As String) As Decimal
        ' Empty text gives 0; unreadable text throws ArgumentException from ParseDecimal.
        Return New SmartFloat(text)._value
    End Function
    Public Shared Sub SetFormat(format As String)
        _format = format
    End Sub
    Public Shared Sub SetDec(decimals As Integer)
        _dec = decimals
    End Sub
End Structure

''' <summary>An integer that may be empty.</summary>
<Serializable>
Public Structure SmartInt32
    Private _value As Integer
    ''' <summary>
    ''' Tells an empty value from 0.
    ''' </summary>
    Private _set As Boolean

    Public Property Int As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            _value = value
            _set = True
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Not _set
        End Get
    End Property

    Public Property Text As String
        Get
            Return If(_set, _value.ToString, "")
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _value = 0 : _set = False
            Else
                ' Math.Round rounds halves to even by default, so "2.5" gives 2 and "3.5" gives 4.
                ' A "C" suffix makes the number negative.
                Int = CInt(Math.Round(ParseDecimal(value)))
            End If
        End Set
    End Property

    Public ReadOnly Property DBValue As Object
        Get
            If _set Then Return _value
            Return DBNull.Value
        End Get
    End Property

    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        Try
            Dim other As SmartInt32 = Parse(text)
            ' Blank text parses as empty, so it matches only an empty value, and "0" matches only
            ' a set 0.
            Return other._set = _set AndAlso other._value = _value
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is SmartInt32 Then Return CType(obj, SmartInt32)._value = _value AndAlso CType(obj, SmartInt32)._set = _set
        ' Only a SmartInt32 or a string can be equal; other types give False.
        Return TypeOf obj Is String AndAlso Equals(CStr(obj))
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return _value
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Shared Function Parse(text As String) As SmartInt32
        Dim r As New SmartInt32
        ' Goes through Text, so unreadable text throws ArgumentException.
        r.Text = text
        Return r
    End Function
    ''' <summary>Tolerant: empty or unreadable text gives 0.</summary>
    Public Shared Function StringToInt(text As String) As Integer
        Try
            ' Only the ArgumentException from parsing is turned into 0.
            Return Parse(text)._value
        Catch ex As ArgumentException
            Return 0
        End Try
    End Function

    Public Shared Narrowing Operator CType(text As String) As SmartInt32
        ' Narrowing, because the conversion can throw on unreadable text.
        Return Parse(text)
    End Operator

    Public Shared Operator >(a As SmartInt32, b As Integer) As Boolean
        ' Compares the stored number even when empty, so an empty value acts as 0.
        Return a._value > b
    End Operator
    Public Shared Operator <(a As SmartInt32, b As Integer) As Boolean
        Return a._value < b
    End Operator
End Structure

''' <summary>A time of day that may be empty; stored in the database as an HHmmss integer
''' (0 = empty).</summary>
<Serializable>
Public Structure SmartTime
    Private _time As TimeSpan
    ''' <summary>
    ''' Tells an empty time from midnight, which has the same zero TimeSpan.
    ''' </summary>
    Private _set As Boolean

    ''' <summary>Text, an HHmmss integer, a Date (its time of day) or DBNull (empty).</summary>
    Public Sub New(value As Object)
        If TypeOf value Is Date Then
            ' Only the time of day is kept; the date part is discarded.
            [Date] = CDate(value)
        ElseIf value IsNot Nothing AndAlso Not Convert.IsDBNull(value) Then
            Text = value.ToString
        End If
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Not _set
        End Get
    End Property

    Public Property [Date] As Date
        Get
            ' The date part is always 0001-01-01, so only the time in the result is meaningful.
            Return Date.MinValue.Add(_time)
        End Get
        Set(value As Date)
            _time = value.TimeOfDay
            _set = True
        End Set
    End Property

    Public Property Text As String
        Get
            ' In a custom format ":" stands for the current culture's time separator.
            Return If(_set, [Date].ToString("HH:mm:ss"), "")
        End Get
        Set(value As String)
            Dim s As String = If(value, "").Trim
            Dim d As Date
            ' "0" is what DBValue stores for an empty time.
            If s = "" OrElse s = "0" Then
                _time = TimeSpan.Zero : _set = False
            ElseIf Regex.IsMatch(s, "^[0-9]{1,6}$") Then
                ' Left-padding makes any 1 to 6 digits HHmmss: "930" becomes "000930" (00:09:30),
                ' and "93000" becomes "093000" (09:30:00).
                s = s.PadLeft(6, "0"c)
                _time = New TimeSpan(CInt(s.Substring(0, 2)), CInt(s.Substring(2, 2)), CInt(s.Substring(4, 2)))
                ' TimeSpan would carry 75 minutes into an hour, so minutes and seconds are checked
                ' separately, while TotalDays >= 1 catches hours of 24 or more. "7500" (00:75:00)
                ' throws.
                If _time.TotalDays >= 1 OrElse CInt(s.Substring(2, 2)) > 59 OrElse CInt(s.Substring(4, 2)) > 59 Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a valid time"), value))
                _set = True
            ElseIf Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, d) OrElse
                   Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then
                [Date] = d
            Else
                Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a valid time"), value))
            End If
        End Set
    End Property

    ''' <summary>HHmmss, 0 when empty.</summary>
    Public ReadOnly Property DBValue As Integer
        Get
            ' 14:05:09 gives 140509.
            Return If(_set, _time.Hours * 10000 + _time.Minutes * 100 + _time.Seconds, 0)
        End Get
    End Property

    Public Overloads Function ToString(format As String) As String
        Return If(_set, [Date].ToString(format), "")
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        Try
            ' Midnight and an empty time both have DBValue 0, so the set flag is compared as well.
            Return New SmartTime(text).DBValue = DBValue AndAlso New SmartTime(text)._set = _set
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Public Shared Function Parse(text As String) As SmartTime
        Return New SmartTime(text)
    End Function
End Structure

''' <summary>A duration in hours that may be empty (decimal hours in the database). Text takes
''' hours ("1.5") or hours and minutes ("1:30").</summary>
<Serializable>
Public Structure SmartDuration
    Private _hours As Decimal
    Private _set As Boolean

    Public Property Text As String
        Get
            ' Shows at most four decimals: "1:20" (1.3333…) shows as 1.3333.
            Return If(_set, _hours.ToString("0.####"), "")
        End Get
        Set(value As String)
            Dim s As String = If(value, "").Trim
            ' An optional minus, whole hours, then minutes from 0 to 59.
            Dim m As Match = Regex.Match(s, "^(-?)([0-9]+):([0-5]?[0-9])$")
            If s = "" Then
                _hours = 0 : _set = False
            ElseIf m.Success Then
                ' "1:30" gives 1 + 30/60 = 1.5 and "-0:45" gives -0.75; the sign applies to hours
                ' and minutes together.
                _hours = If(m.Groups(1).Value = "-", -1D, 1D) * (CDec(m.Groups(2).Value) + CDec(m.Groups(3).Value) / 60D)
                _set = True
            Else
                ' Other text is read as decimal hours, so "1.5" gives 1.5 and a trailing C negates
                ' it.
                _hours = ParseDecimal(s) : _set = True
            End If
        End Set
    End Property

    Public ReadOnly Property TotalHours As Decimal
        Get
            Return _hours
        End Get
    End Property

    Public ReadOnly Property DBValue As Object
        Get
            If _set Then Return _hours
            Return DBNull.Value
        End Get
    End Property

    Public Overloads Function Equals(text As String) As Boolean
        If String.Equals(Me.Text, If(text, "")) Then Return True
        Try
            Dim other As New SmartDuration With {.Text = text}
            ' Both the set flag and the hours must match; ArgumentException from unreadable text
            ' is read as not equal.
            Return other._set = _set AndAlso other._hours = _hours
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
End Structure
