Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions

Public Module spcExtensions

    ''' <summary>Largest list that gets analysis descriptions filled in; 0 or less means any size.</summary>
    Public InfoListSize As Integer = 500
    ''' <summary>Stored texts are Unicode already (ToUnicode leaves them alone).</summary>
    Public UsingUnicode As Boolean
    Public LockRefRec As Boolean

    <Extension>
    Public Function MatchesRegExp(s As String, pattern As String, Optional ignoreCase As Boolean = False) As Boolean
        Return Regex.IsMatch(If(s, ""), pattern, If(ignoreCase, RegexOptions.IgnoreCase, RegexOptions.None))
    End Function

    ''' <summary>The yyyyMMdd integer of a date (0 for Date.MinValue).</summary>
    <Extension>
    Public Function ToSunDate(d As Date) As Integer
        If d = Date.MinValue Then Return 0
        Return d.Year * 10000 + d.Month * 100 + d.Day
    End Function

    ''' <summary>The period (yyyyppp, ppp = month) a date falls in.</summary>
    <Extension>
    Public Function ToSunPeriod(d As Date) As String
        Return (d.Year * 1000 + d.Month).ToString("0000000")
    End Function

    ''' <summary>Sortable time stamp yyyyMMddHHmmss.</summary>
    <Extension>
    Public Function ToDateTimeString(d As Date) As String
        Return d.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Part after the last dot: the short name of a type name, or a file extension.</summary>
    <Extension>
    Public Function Leaf(s As String) As String
        s = If(s, "")
        Return s.Substring(s.LastIndexOf("."c) + 1)
    End Function

    ''' <summary>Part before the last dot of a dotted code ("1.2.3" gives "1.2").</summary>
    <Extension>
    Public Function Family(s As String) As String
        s = If(s, "")
        Return s.Substring(0, Math.Max(0, s.LastIndexOf("."c)))
    End Function

    ''' <summary>The segment before the last one ("velvatix.BO.LA.J" gives "LA").</summary>
    <Extension>
    Public Function Parent(s As String) As String
        Return Leaf(Family(s))
    End Function

    <Extension>
    Public Function hasFamily(s As String) As Boolean
        Return If(s, "").Contains(".")
    End Function

    ''' <summary>First segment of a dotted code ("1.2.3" gives "1").</summary>
    <Extension>
    Public Function Root(s As String) As String
        s = If(s, "")
        Return If(s.Contains("."), s.Substring(0, s.IndexOf("."c)), s)
    End Function

    ''' <summary>What follows the first segment ("1.2.3" gives "2.3").</summary>
    <Extension>
    Public Function Child(s As String) As String
        s = If(s, "")
        Return If(s.Contains("."), s.Substring(s.IndexOf("."c) + 1), "")
    End Function

    ''' <summary>Tolerant integer: unreadable text gives 0, decimals are rounded.</summary>
    <Extension>
    Public Function ToInteger(s As String) As Integer
        Dim d As Decimal = ToDecimal(s)
        Return If(d > Integer.MaxValue OrElse d < Integer.MinValue, 0, CInt(Math.Round(d)))
    End Function

    ''' <summary>Tolerant decimal: unreadable text gives 0.</summary>
    <Extension>
    Public Function ToDecimal(s As String) As Decimal
        Dim d As Decimal
        If Decimal.TryParse(If(s, "").Trim, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return d
        If Decimal.TryParse(If(s, "").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    <Extension>
    Public Function isInteger(s As String) As Boolean
        Dim i As Integer
        Return Integer.TryParse(If(s, "").Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, i)
    End Function

    <Extension>
    Public Function isNumeric(s As String) As Boolean
        Dim d As Decimal
        Return Decimal.TryParse(If(s, "").Trim, NumberStyles.Number, CultureInfo.CurrentCulture, d)
    End Function

    ''' <summary>"ANAL_T0" gives "AnalT0".</summary>
    <Extension>
    Public Function PascalConv(s As String) As String
        Return String.Concat(Regex.Split(If(s, ""), "[_\s]+").Where(Function(p) p <> "").
                             Select(Function(p) Char.ToUpper(p(0)) & p.Substring(1).ToLower))
    End Function

    ''' <summary>VNI text to Unicode, unless the data is Unicode already (UsingUnicode).</summary>
    <Extension>
    Public Function ToUnicode(s As String) As String
        Return If(UsingUnicode, s, Vni2Uni(s))
    End Function

    <Extension>
    Public Function BoxBracket(s As String) As String
        Return "[" & s & "]"
    End Function

    ''' <summary>Splits "a=1&amp;b=2" into a dictionary; a part without "=" is stored under the empty key.</summary>
    <Extension>
    Public Function SplitToParaDic(s As String, Optional ignoreCase As Boolean = False) As Dictionary(Of String, String)
        Return SplitPairs(s, "&"c, ignoreCase)
    End Function

    <Extension>
    Public Function SplitToParaDicBySemiColon(s As String, Optional ignoreCase As Boolean = False) As Dictionary(Of String, String)
        Return SplitPairs(s, ";"c, ignoreCase)
    End Function

    Private Function SplitPairs(s As String, separator As Char, ignoreCase As Boolean) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)(If(ignoreCase, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal))
        For Each part As String In If(s, "").Split(separator)
            If part = "" Then Continue For
            Dim i As Integer = part.IndexOf("="c)
            If i < 0 Then dic("") = part Else dic(part.Substring(0, i).Trim) = part.Substring(i + 1)
        Next
        Return dic
    End Function

    ''' <summary>Replaces each "[name]" by the dictionary's value for name (any case). Names not in
    ''' the dictionary stay, or become replacement when removeMissing is set.</summary>
    <Extension>
    Public Function DecorateWithDictionary(s As String, dic As IDictionary, Optional removeMissing As Boolean = False, Optional replacement As String = "") As String
        If s Is Nothing Then Return s
        Return Regex.Replace(s, "\[([^\[\]]+)\]",
            Function(m)
                If dic IsNot Nothing Then
                    For Each k As Object In dic.Keys
                        If String.Equals(CStr(k), m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then Return Nz(dic(k))
                    Next
                End If
                Return If(removeMissing, replacement, m.Value)
            End Function)
    End Function

    ''' <summary>The "[name]" placeholders of a text, as names (or with brackets).</summary>
    <Extension>
    Public Function GetBoxedVariables(s As String, Optional withBrackets As Boolean = False) As List(Of String)
        Return Regex.Matches(If(s, ""), "\[([^\[\]]+)\]").Cast(Of Match).
            Select(Function(m) If(withBrackets, m.Value, m.Groups(1).Value)).ToList
    End Function

    <Extension>
    Public Function ToMailAddress(s As String) As MailAddress
        Return New MailAddress(s.Trim)
    End Function

    ''' <summary>Addresses separated by "," or ";".</summary>
    <Extension>
    Public Function ToMailAddresses(s As String) As List(Of MailAddress)
        Return If(s, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(a) a.Trim <> "").Select(Function(a) New MailAddress(a.Trim)).ToList
    End Function

    ''' <summary>Serializable object to Base64 text (BinaryFormatter).</summary>
    <Extension>
    Public Function Base64Serializer(obj As Object) As String
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, obj)
            Return Convert.ToBase64String(ms.ToArray)
        End Using
    End Function

    <Extension>
    Public Function Base64DeSerializer(s As String) As Object
        Using ms As New MemoryStream(Convert.FromBase64String(s))
            Dim bf As New BinaryFormatter
            Return bf.Deserialize(ms)
        End Using
    End Function

    ''' <summary>Deep copy through serialization.</summary>
    Public Function CloneObject(Of T)(o As T) As T
        Return CType(Base64DeSerializer(Base64Serializer(o)), T)
    End Function
    <Extension>
    Public Function CloneObject(Of T)(list As List(Of T)) As List(Of T)
        Return New List(Of T)(list)
    End Function

    ''' <summary>The value under key, else the fallback (Nothing by default).</summary>
    <Extension>
    Public Function GetValueByKey(dic As Dictionary(Of String, String), key As String, Optional fallback As Object = Nothing) As String
        If dic IsNot Nothing AndAlso key IsNot Nothing AndAlso dic.ContainsKey(key) Then Return dic(key)
        Return If(fallback Is Nothing, Nothing, fallback.ToString)
    End Function

    ''' <summary>The default parameter: the value under the empty key, else the first value.</summary>
    <Extension>
    Public Function DefaultValue(dic As Dictionary(Of String, String)) As String
        If dic Is Nothing OrElse dic.Count = 0 Then Return ""
        If dic.ContainsKey("") Then Return dic("")
        Return dic.Values.First
    End Function

    <Extension>
    Public Function DumpToString(dic As Dictionary(Of String, String)) As String
        If dic Is Nothing Then Return ""
        Return String.Join("&", dic.Select(Function(kv) kv.Key & "=" & kv.Value))
    End Function

    <Extension>
    Public Function CloneDic(dic As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)(dic, dic.Comparer)
    End Function

    ''' <summary>Adds b's entries to a (replacing a's values only with overwrite) and returns a.</summary>
    <Extension>
    Public Function Merge(a As Dictionary(Of String, String), b As Dictionary(Of String, String), Optional overwrite As Boolean = False) As Dictionary(Of String, String)
        If a Is Nothing Then a = New Dictionary(Of String, String)
        If b IsNot Nothing Then
            For Each kv In b
                If overwrite OrElse Not a.ContainsKey(kv.Key) Then a(kv.Key) = kv.Value
            Next
        End If
        Return a
    End Function

    ''' <summary>prefix, then the items and a non-empty suffix joined by separator:
    ''' ("&lt;&lt;", ",", "!") gives "&lt;&lt;a,b,!".</summary>
    <Extension>
    Public Function ConvertToParameter(list As IEnumerable(Of String), prefix As String, separator As String, suffix As String) As String
        Dim items As New List(Of String)(If(list, New String() {}))
        If Not String.IsNullOrEmpty(suffix) Then items.Add(suffix)
        Return prefix & String.Join(separator, items)
    End Function

    ''' <summary>Appends the exception (message, inner exceptions, stack) to text.</summary>
    <Extension>
    Public Sub Dump(ex As Exception, ByRef text As String)
        text = If(String.IsNullOrEmpty(text), "", text & Environment.NewLine) & ex.ToString
    End Sub

    ''' <summary>The table as tab-separated text, header line first.</summary>
    <Extension>
    Public Function Dump(dt As DataTable) As String
        If dt Is Nothing Then Return ""
        Dim lines As New List(Of String) From {String.Join(vbTab, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}
        lines.AddRange(dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(vbTab, r.ItemArray.Select(Function(v) DNz(v)))))
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>Column name to value text, added to dic (a new dictionary when Nothing).</summary>
    <Extension>
    Public Function DataRow2Dic(row As DataRow, Optional dic As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
        If dic Is Nothing Then dic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In row.Table.Columns
            dic(c.ColumnName) = DNz(row(c))
        Next
        Return dic
    End Function

    ''' <summary>Replaces the child element of the same name, or adds it.</summary>
    <Extension>
    Public Sub InsertUpdate(parent As XElement, child As XElement)
        Dim existing As XElement = parent.Element(child.Name)
        If existing Is Nothing Then parent.Add(child) Else existing.ReplaceWith(child)
    End Sub

    <Extension>
    Public Function AttributeValue(xe As XElement, name As String) As String
        Dim a As XAttribute = xe.Attribute(name)
        Return If(a Is Nothing, "", a.Value)
    End Function

    <Extension>
    Public Function ToBase64String(img As Image, format As Imaging.ImageFormat) As String
        Using ms As New MemoryStream
            img.Save(ms, format)
            Return Convert.ToBase64String(ms.ToArray)
        End Using
    End Function

    ''' <summary>An image from Base64 text (see ToBase64String), else the named image; Nothing for "".</summary>
    <Extension>
    Public Function ToImg(s As String) As Image
        If String.IsNullOrEmpty(s) Then Return Nothing
        Try
            Using ms As New MemoryStream(Convert.FromBase64String(s))
                Return New Bitmap(Image.FromStream(ms))
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException
            Return SatResourceProxy.ResImg(s)
        End Try
    End Function

    ''' <summary>A font as invariant text ("" for none); toFont reads it back.</summary>
    <Extension>
    Public Function ToText(f As Font) As String
        Return If(f Is Nothing, "", New FontConverter().ConvertToInvariantString(f))
    End Function

    <Extension>
    Public Function toFont(s As String) As Font
        Return If(String.IsNullOrEmpty(s), Nothing, CType(New FontConverter().ConvertFromInvariantString(s), Font))
    End Function

    <Extension>
    Public Function MakeSureGreaterThan(n As Integer, minimum As Integer) As Integer
        Return Math.Max(n, minimum)
    End Function

    ''' <summary>Schema name of a class: its full name without a trailing "Info", upper case
    ''' (velvatix.BO.X.CustomerInfo gives VELVATIX.BO.X.CUSTOMER), as the field permissions key it.</summary>
    <Extension>
    Public Function ToClassSchemaName(t As Type) As String
        Return Regex.Replace(t.FullName, "Info$", "", RegexOptions.IgnoreCase).ToUpperInvariant
    End Function

    ''' <summary>Amount with the given number of decimals (the entity's by default).</summary>
    <Extension>
    Public Function ToFormatedStr(value As Decimal, decimals As Integer) As String
        Return value.ToString("N" & decimals)
    End Function
    <Extension>
    Public Function ToFormatedStr(value As Decimal) As String
        Return value.ToString("N" & Context.velvatixContext.DecimalPlaces)
    End Function

    <Extension>
    Public Function ToDec3Str(value As Decimal) As String
        Return value.ToString("#,##0.000")
    End Function

    <Extension>
    Public Function ToDec5Str(value As Decimal) As String
        Return value.ToString("#,##0.00000")
    End Function

    ''' <summary>Business amount in the entity's business format (ClientContext "BNF").</summary>
    <Extension>
    Public Function ToBusinessAmountStr(value As Decimal) As String
        Dim b As Integer = Context.velvatixContext.DecimalPlaces_Business
        Dim f As String = If(b > 0, "#,##0." & New String("#"c, b), "#,###")
        Return value.ToString(ContextFormat("BNF", f & ";-" & f & ";" & If(b > 0, "#", "")))
    End Function

    ''' <summary>Finance amount in the entity's finance format (ClientContext "BF").</summary>
    <Extension>
    Public Function ToFinancialAmountStr(value As Decimal) As String
        Dim f As String = FinanceDigits()
        Return value.ToString(ContextFormat("BF", f & ";" & f & ";"))
    End Function

    ''' <summary>Finance amount without sign, followed by D (debit) or C (credit).</summary>
    <Extension>
    Public Function ToFinancialAmountWithDC(value As Decimal) As String
        Dim f As String = FinanceDigits()
        Return value.ToString(f & "D;" & f & "C;")
    End Function

    Private Function FinanceDigits() As String
        Dim d As Integer = Context.velvatixContext.DecimalPlaces
        Return If(d > 0, "#,##0." & New String("0"c, d), "#,###")
    End Function

    Private Function ContextFormat(key As String, fallback As String) As String
        Dim f As Object = Csla.ApplicationContext.ClientContext(key)
        Return If(f Is Nothing OrElse f.ToString = "", fallback, f.ToString)
    End Function

End Module

''' <summary>Rounding of amounts to the entity's decimals: BV business values, BA base amounts,
''' RA report amounts, OA other (transaction currency) amounts.</summary>
Public Module AmountExtension
    <Extension>
    Public Function RoundBV(value As Decimal) As Decimal
        Return Math.Round(value, Context.velvatixContext.DecimalPlaces_Business, MidpointRounding.AwayFromZero)
    End Function
    <Extension>
    Public Function RoundBA(value As Decimal) As Decimal
        Return Math.Round(value, Context.velvatixContext.DecimalPlaces, MidpointRounding.AwayFromZero)
    End Function
    <Extension>
    Public Function RoundRA(value As Decimal) As Decimal
        Return Math.Round(value, Context.velvatixContext.DecimalPlaces, MidpointRounding.AwayFromZero)
    End Function
    <Extension>
    Public Function RoundOA(value As Decimal, convCode As String) As Decimal
        Return Math.Round(value, CurrencyDecimals(convCode), MidpointRounding.AwayFromZero)
    End Function

    Private ReadOnly _currencyDecimals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Decimals of an ISO currency code (as its home culture writes it); the entity's
    ''' decimals for an unknown code.</summary>
    Friend Function CurrencyDecimals(convCode As String) As Integer
        Dim code As String = If(convCode, "").Trim
        SyncLock _currencyDecimals
            If _currencyDecimals.Count = 0 Then
                For Each c As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                    Try
                        Dim iso As String = New RegionInfo(c.Name).ISOCurrencySymbol
                        If Not _currencyDecimals.ContainsKey(iso) Then _currencyDecimals(iso) = c.NumberFormat.CurrencyDecimalDigits
                    Catch ex As ArgumentException
                    End Try
                Next
            End If
            If _currencyDecimals.ContainsKey(code) Then Return _currencyDecimals(code)
        End SyncLock
        Return Context.velvatixContext.DecimalPlaces
    End Function
End Module

''' <summary>Other (transaction currency) amounts as text, with the currency's decimals.</summary>
Public Module Formating
    <Extension>
    Public Function ToOtherAmountString(value As Decimal, convCode As String) As String
        Return Math.Abs(value).ToString("N" & CurrencyDecimals(convCode))
    End Function
    <Extension>
    Public Function ToOtherAmountStringWithSign(value As Decimal, convCode As String) As String
        Return value.ToString("N" & CurrencyDecimals(convCode))
    End Function
End Module
