''' <summary>
''' Amounts in words (English, Vietnamese, Russian): the whole part followed by the currency, then
''' the hundredths followed by the sub-currency when there are any.
''' </summary>
Public NotInheritable Class Number2Word

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rounds the magnitude to cents, away from zero, before splitting, e.g. -12.345 gives whole 12
    ''' and cents 35 and returns True; 0.999 rounds up to whole 1 with cents 0.
    ''' </summary>
    Private Shared Function Split(n As Decimal, ByRef whole As Decimal, ByRef cents As Integer) As Boolean
        Dim r As Decimal = Math.Round(Math.Abs(n), 2, MidpointRounding.AwayFromZero)
        whole = Decimal.Truncate(r)
        cents = CInt((r - whole) * 100)
        Return n < 0
    End Function

    Private Shared Function Capital(s As String) As String
        Return If(s = "", s, Char.ToUpper(s(0)) & s.Substring(1))
    End Function

    ''' <summary>Groups of three digits, lowest first.</summary>
    Private Shared Function Groups(n As Decimal) As List(Of Integer)
        ' E.g. 1234567 gives 567, 234, 1; the Do loop runs once even for 0, so zero yields a
        ' single group.
        Dim g As New List(Of Integer)
        Do
            g.Add(CInt(n Mod 1000))
            n = Decimal.Truncate(n / 1000)
        Loop While n > 0
        Return g
    End Function

    Private Shared Function Join(parts As IEnumerable(Of String)) As String
        ' Empty pieces are dropped, so blank scale words, an absent minus word or an empty
        ' currency leave no double spaces; Nothing equals an empty string here and is dropped too.
        Return String.Join(" ", parts.Where(Function(p) p <> ""))
    End Function

    '--- English
    Private Shared ReadOnly EnSmall As String() = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
        "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
    Private Shared ReadOnly EnTens As String() = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}
    ''' <summary>
    ''' A group's index selects its scale word, so En covers whole parts below 10^18.
    ''' </summary>
    Private Shared ReadOnly EnScale As String() = {"", "thousand", "million", "billion", "trillion", "quadrillion"}

    Private Shared Function En(n As Decimal) As String
        If n = 0 Then Return EnSmall(0)
        Dim g = Groups(n)
        Dim parts As New List(Of String)
        ' Trace 1015342: groups 342, 15, 1 give one million fifteen thousand three hundred
        ' forty-two; zero groups are skipped, so no zero thousand appears.
        For i As Integer = g.Count - 1 To 0 Step -1
            If g(i) = 0 Then Continue For
            Dim h As Integer = g(i) \ 100, r As Integer = g(i) Mod 100
            If h > 0 Then parts.Add(EnSmall(h) & " hundred")
            If r > 0 Then parts.Add(If(r < 20, EnSmall(r), EnTens(r \ 10) & If(r Mod 10 > 0, "-" & EnSmall(r Mod 10), "")))
            parts.Add(EnScale(i))
        Next
        Return Join(parts)
    End Function

    Public Shared Function ToWord_EN(n As Decimal, currency As String, subCurrency As String) As String
        Dim whole As Decimal, cents As Integer
        Dim neg As Boolean = Split(n, whole, cents)
        Dim s As String = Join({If(neg, "minus", ""), En(whole), currency})
        ' Only English puts and between whole and cents, e.g. 3.05 with dollars and cents becomes
        ' Three dollars and five cents.
        If cents > 0 Then s &= " and " & Join({En(cents), subCurrency})
        Return Capital(s)
    End Function

    '--- Vietnamese
    Private Shared ReadOnly VnDigit As String() = {"không", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín"}
    Private Shared ReadOnly VnScale As String() = {"", "nghìn", "triệu", "tỷ", "nghìn tỷ", "triệu tỷ"}

    ''' <summary>
    ''' leading is true only for the highest group; lower groups always speak their hundreds, so
    ''' 1005 becomes một nghìn không trăm lẻ năm while 5 alone is năm.
    ''' </summary>
    Private Shared Function VnGroup(v As Integer, leading As Boolean) As String
        Dim h As Integer = v \ 100, t As Integer = (v \ 10) Mod 10, u As Integer = v Mod 10
        Dim parts As New List(Of String)
        If h > 0 OrElse Not leading Then parts.Add(VnDigit(h) & " trăm")
        If t = 0 Then
            ' lẻ bridges a zero tens digit only when hundreds were spoken, which keeps a leading 5
            ' as plain năm.
            If u > 0 AndAlso parts.Count > 0 Then parts.Add("lẻ")
        ElseIf t = 1 Then
            parts.Add("mười")
        Else
            parts.Add(VnDigit(t) & " mươi")
        End If
        ' A unit 1 after tens of 20 or more reads mốt, and a unit 5 after any tens reads lăm, e.g.
        ' 21 is hai mươi mốt and 15 is mười lăm.
        If u > 0 Then parts.Add(If(u = 1 AndAlso t > 1, "mốt", If(u = 5 AndAlso t > 0, "lăm", VnDigit(u))))
        Return Join(parts)
    End Function

    Private Shared Function Vn(n As Decimal) As String
        If n = 0 Then Return VnDigit(0)
        Dim g = Groups(n)
        Dim parts As New List(Of String)
        For i As Integer = g.Count - 1 To 0 Step -1
            If g(i) = 0 Then Continue For
            parts.Add(VnGroup(g(i), i = g.Count - 1))
            parts.Add(VnScale(i))
        Next
        Return Join(parts)
    End Function

    Public Shared Function ToWord_VN(n As Decimal, currency As String, subCurrency As String) As String
        Dim whole As Decimal, cents As Integer
        Dim neg As Boolean = Split(n, whole, cents)
        Dim s As String = Join({If(neg, "âm", ""), Vn(whole), currency})
        ' Vietnamese and Russian separate the whole part and the cents with a space only.
        If cents > 0 Then s &= " " & Join({Vn(cents), subCurrency})
        Return Capital(s)
    End Function

    '--- Russian
    Private Shared ReadOnly RuUnits As String() = {"", "один", "два", "три", "четыре", "пять", "шесть", "семь", "восемь", "девять",
        "десять", "одиннадцать", "двенадцать", "тринадцать", "четырнадцать", "пятнадцать", "шестнадцать", "семнадцать", "восемнадцать", "девятнадцать"}
    Private Shared ReadOnly RuTens As String() = {"", "", "двадцать", "тридцать", "сорок", "пятьдесят", "шестьдесят", "семьдесят", "восемьдесят", "девяносто"}
    Private Shared ReadOnly RuHundreds As String() = {"", "сто", "двести", "триста", "четыреста", "пятьсот", "шестьсот", "семьсот", "восемьсот", "девятьсот"}
    ' one / few (2-4) / many
    Private Shared ReadOnly RuScale As String()() = {New String() {"", "", ""}, New String() {"тысяча", "тысячи", "тысяч"},
        New String() {"миллион", "миллиона", "миллионов"}, New String() {"миллиард", "миллиарда", "миллиардов"},
        New String() {"триллион", "триллиона", "триллионов"}}

    Private Shared Function Ru(n As Decimal) As String
        If n = 0 Then Return "ноль"
        Dim g = Groups(n)
        Dim parts As New List(Of String)
        ' RuScale has five rows, so Ru covers whole parts below 10^15.
        For i As Integer = g.Count - 1 To 0 Step -1
            Dim v As Integer = g(i)
            If v = 0 Then Continue For
            Dim r As Integer = v Mod 100, u As Integer = v Mod 10
            parts.Add(RuHundreds(v \ 100))
            If r < 20 Then
                parts.Add(RuUnits(r))
            Else
                parts.Add(RuTens(r \ 10))
                ' RuUnits(0) is empty, so round tens such as 20 add an empty part that Join later
                ' drops.
                parts.Add(RuUnits(u))
            End If
            ' Units in the thousands group take the feminine одна and две; 10 to 19 are excluded
            ' because their last part is a teen word. Trace 21002: двадцать одна тысяча два.
            If i = 1 AndAlso (r < 10 OrElse r >= 20) Then
                ' thousands are feminine
                If u = 1 Then parts(parts.Count - 1) = "одна"
                If u = 2 Then parts(parts.Count - 1) = "две"
            End If
            ' 11 to 14 take the many form; otherwise a units digit of 1 takes one, 2 to 4 take
            ' few, the rest many, e.g. 22 thousand gives тысячи while 12 and 5 give тысяч.
            Dim form As Integer = If(r >= 11 AndAlso r <= 14, 2, If(u = 1, 0, If(u >= 2 AndAlso u <= 4, 1, 2)))
            parts.Add(RuScale(i)(form))
        Next
        Return Join(parts)
    End Function

    Public Shared Function ToWord_RU(n As Decimal, currency As String, subCurrency As String) As String
        Dim whole As Decimal, cents As Integer
        Dim neg As Boolean = Split(n, whole, cents)
        ' currency and subCurrency are appended unchanged, so they are not inflected to agree with
        ' the number.
        Dim s As String = Join({If(neg, "минус", ""), Ru(whole), currency})
        If cents > 0 Then s &= " " & Join({Ru(cents), subCurrency})
        Return Capital(s)
    End Function

End Class
