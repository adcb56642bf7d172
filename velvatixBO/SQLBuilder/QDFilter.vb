Imports System.Globalization
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' Turns a filter into an SQL condition. FilterFrom/FilterTo accept: empty, ALL or &lt;ALL&gt; (no
    ''' condition); "!" (blank) and "&lt;&gt;!" (not blank); "IN (a,b)", "NOT IN (a,b)" and "&lt;&lt;a,b|c"
    ''' (lists); "^=x" (starts with), "*=x" (contains), "&lt;&gt;x"; a range From..To; else equality.
    ''' Periods (FType SP...) take SmartPeriod text ("C", "+1", "2024003"); Sun dates (SD...) take
    ''' SmartDate text ("T", "+3"), "FM"/"LM" (first/last day of this month) or a day of this month.
    ''' </summary>
    Friend NotInheritable Class QDFilter

        Private Sub New()
        End Sub

        ''' <summary>The condition on column col, or Nothing when the filter lets every row pass.</summary>
        Friend Shared Function Condition(ByVal f As Field, ByVal col As String, ByVal fType As String) As String
            Dim fr As String = If(f.FilterFrom, String.Empty).Trim
            Dim [to] As String = If(f.FilterTo, String.Empty).Trim
            If fr = String.Empty AndAlso [to] = String.Empty Then Return Nothing
            If fr.Equals("<ALL>", StringComparison.OrdinalIgnoreCase) OrElse fr.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If fr = "!" AndAlso [to] = String.Empty Then Return Blank(col, fType)
            If fr = "<>!" Then Return "NOT " & Blank(col, fType)
            Dim m As Match = Regex.Match(fr, "^(NOT\s+)?IN\s*\((.*)\)$", RegexOptions.IgnoreCase)
            If m.Success Then Return InList(col, fType, m.Groups(2).Value.Split(","c), m.Groups(1).Success)
            If fr.StartsWith("<<") Then Return InList(col, fType, fr.Substring(2).Split(","c, "|"c), False)
            If fr.StartsWith("^=") Then Return col & " LIKE " & Text(LikeText(fr.Substring(2)) & "%")
            If fr.StartsWith("*=") Then Return col & " LIKE " & Text("%" & LikeText(fr.Substring(2)) & "%")
            If fr.StartsWith("<>") Then Return col & " <> " & Literal(fType, fr.Substring(2).Trim)
            If [to] <> String.Empty Then Return col & " BETWEEN " & Literal(fType, fr) & " AND " & Literal(fType, [to])
            Return col & " = " & Literal(fType, fr)
        End Function

        Private Shared Function IsNumber(ByVal fType As String) As Boolean
            Return fType.MatchesRegExp("^(N|SP|SD)", True)
        End Function

        Private Shared Function Blank(ByVal col As String, ByVal fType As String) As String
            Return String.Format("({0} IS NULL OR {0} = {1})", col, If(IsNumber(fType), "0", "N''"))
        End Function

        ''' <summary>An empty list matches no row ("IN ()"); "!" in a list stands for blank.</summary>
        Private Shared Function InList(ByVal col As String, ByVal fType As String, ByVal items As String(), ByVal negate As Boolean) As String
            Dim vals = items.Select(Function(s) s.Trim).Where(Function(s) s <> String.Empty).ToList
            Dim parts As New List(Of String)
            If vals.Count > 0 AndAlso vals.Any(Function(s) s <> "!") Then parts.Add(col & " IN (" & String.Join(", ", vals.Where(Function(s) s <> "!").Select(Function(s) Literal(fType, s))) & ")")
            If vals.Contains("!") Then parts.Add(Blank(col, fType))
            If parts.Count = 0 Then Return If(negate, "1 = 1", "1 = 0")
            Dim c As String = If(parts.Count = 1, parts(0), "(" & String.Join(" OR ", parts) & ")")
            Return If(negate, "NOT " & c, c)
        End Function

        Private Shared Function LikeText(ByVal s As String) As String
            Return Regex.Replace(s.Trim, "[\[%_]", "[$0]")
        End Function

        Friend Shared Function Text(ByVal s As String) As String
            Return "N'" & s.Replace("'", "''") & "'"
        End Function

        ''' <summary>The value as an SQL literal of the column type; "!" is the blank value.</summary>
        Friend Shared Function Literal(ByVal fType As String, ByVal value As String) As String
            fType = If(fType, String.Empty).ToUpper
            value = If(value, String.Empty).Trim
            If value = "!" Then Return If(IsNumber(fType), "0", "N''")
            If fType.StartsWith("SP") Then Return New SmartPeriod(value).toSunPeriod.ToString(CultureInfo.InvariantCulture)
            If fType.StartsWith("SD") Then Return SunDate(value)
            If fType = "DATE" Then Return Text(New SmartDate(value).Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            Dim d As Decimal
            If fType.StartsWith("N") AndAlso Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d.ToString(CultureInfo.InvariantCulture)
            Return Text(value)
        End Function

        Private Shared Function SunDate(ByVal value As String) As String
            Dim first As New Date(Today.Year, Today.Month, 1)
            If value.Equals("FM", StringComparison.OrdinalIgnoreCase) Then Return first.ToSunDate.ToString
            If value.Equals("LM", StringComparison.OrdinalIgnoreCase) Then Return first.AddMonths(1).AddDays(-1).ToSunDate.ToString
            If Regex.IsMatch(value, "^[0-9]{1,2}$") Then Return first.AddDays(Math.Min(CInt(value), Date.DaysInMonth(first.Year, first.Month)) - 1).ToSunDate.ToString
            If Regex.IsMatch(value, "^[0-9]{7,8}$") Then Return value
            Return New SmartDate(value).Date.ToSunDate.ToString
        End Function

    End Class

End Namespace
