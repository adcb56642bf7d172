Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Public Module StrUtilities

    ''' <summary>Turns on VNI2UniCode (a user setting).</summary>
    Public ConvertVNI2Unicode As Boolean

    ''' <summary>The value as text; Nothing, DBNull or empty text give the fallback.</summary>
    Public Function Nz(value As Object, Optional ifEmpty As Object = "") As String
        If value Is Nothing OrElse Convert.IsDBNull(value) OrElse value.ToString = "" Then Return If(ifEmpty Is Nothing, "", ifEmpty.ToString)
        Return value.ToString
    End Function
    <Extension>
    Public Function Nz(value As String, Optional ifEmpty As Object = "") As String
        Return Nz(CObj(value), ifEmpty)
    End Function

    ''' <summary>The value as text; Nothing or DBNull (a NULL column, a missing attribute) give the fallback.</summary>
    Public Function DNz(value As Object, Optional ifNull As Object = "") As String
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return If(ifNull Is Nothing, "", ifNull.ToString)
        Return value.ToString
    End Function
    <Extension>
    Public Function DNz(value As String, Optional ifNull As Object = "") As String
        Return DNz(CObj(value), ifNull)
    End Function

    ''' <summary>Left-aligned in a field of the given width: padded on the right, cut to the width.</summary>
    <Extension>
    Public Function FitRight(s As String, width As Integer, Optional pad As Char = " "c) As String
        s = If(s, "")
        Return If(s.Length >= width, s.Substring(0, Math.Max(0, width)), s.PadRight(width, pad))
    End Function

    ''' <summary>Right-aligned in a field of the given width: padded on the left, cut to the width.</summary>
    <Extension>
    Public Function FitLeft(s As String, width As Integer, Optional pad As Char = " "c) As String
        s = If(s, "")
        Return If(s.Length >= width, s.Substring(0, Math.Max(0, width)), s.PadLeft(width, pad))
    End Function

    ''' <summary>Writes value, fitted to length, at the 1-based position start of a fixed-width
    ''' record, lengthening the record with pad where needed.</summary>
    <Extension>
    Public Sub Fill(ByRef target As String, start As Integer, length As Integer, value As String, Optional pad As Char = " "c)
        Dim t As String = If(target, "").PadRight(start - 1 + length, pad)
        target = t.Substring(0, start - 1) & FitRight(value, length, pad) & t.Substring(start - 1 + length)
    End Sub

    ''' <summary>Next string in a numbered series: "A009" gives "A010", "Col" gives "Col1".</summary>
    Public Function GuessNextString(s As String) As String
        Dim m As Match = Regex.Match(If(s, ""), "^(.*?)([0-9]+)$")
        If Not m.Success Then Return s & "1"
        Dim digits As String = m.Groups(2).Value
        Return m.Groups(1).Value & (Decimal.Parse(digits) + 1).ToString.PadLeft(digits.Length, "0"c)
    End Function

    ''' <summary>File name of a path; with withoutExtension, the name without its extension (a template
    ''' "x.template.xls" gives its id "x", as the template folder, its upload key and version expect).</summary>
    <Extension>
    Public Function ShortFileName(path As String, Optional withoutExtension As Boolean = False) As String
        Dim name As String = Regex.Match(If(path, ""), "[^\\/]*$").Value
        Return If(withoutExtension, Regex.Replace(name, "(\.template)?\.[^.]*$", "", RegexOptions.IgnoreCase), name)
    End Function

    Public Function FileName(path As String) As String
        Return ShortFileName(path)
    End Function

    ' VNI (8-bit Vietnamese): a base letter followed by mark characters. Built from the tone
    ' marks (acute, grave, hook, tilde, dot below) per vowel family.
    Private ReadOnly _vni As Dictionary(Of String, String) = BuildVni()
    Private ReadOnly _uni As Dictionary(Of String, String) = _vni.ToDictionary(Function(kv) kv.Value, Function(kv) kv.Key)

    Private Function BuildVni() As Dictionary(Of String, String)
        Dim tones As String = ChrW(&H301) & ChrW(&H300) & ChrW(&H309) & ChrW(&H303) & ChrW(&H323)
        Dim map As New Dictionary(Of String, String)
        Dim add = Sub(uni As String, vni As String)
                      map(uni.Normalize(NormalizationForm.FormC)) = vni
                      map(uni.ToUpperInvariant.Normalize(NormalizationForm.FormC)) = vni.ToUpperInvariant
                  End Sub
        ' family: Unicode base, VNI base, VNI tone marks (acute grave hook tilde dot)
        Dim families As String()() = {
            New String() {"a", "a", "ùøûõï"}, New String() {"e", "e", "ùøûõï"}, New String() {"o", "o", "ùøûõï"},
            New String() {"u", "u", "ùøûõï"}, New String() {"y", "y", "ùøûõ"},
            New String() {"a" & ChrW(&H302), "aâ", "áàåãä"}, New String() {"e" & ChrW(&H302), "eâ", "áàåãä"},
            New String() {"o" & ChrW(&H302), "oâ", "áàåãä"}, New String() {"a" & ChrW(&H306), "aê", "éèúüë"},
            New String() {"o" & ChrW(&H31B), "ô", "ùøûõï"}, New String() {"u" & ChrW(&H31B), "ö", "ùøûõï"}}
        For Each f In families
            If f(1).Length > 1 Then add(f(0), f(1))
            For i As Integer = 0 To f(2).Length - 1
                add(f(0) & tones(i), If(f(1).Length > 1, f(1).Substring(0, 1), f(1)) & f(2)(i))
            Next
        Next
        add("ơ", "ô") : add("ư", "ö") : add("đ", "ñ") : add("y" & ChrW(&H323), "î")
        Dim iMarks As String = "íìæóò"
        For i As Integer = 0 To 4
            add("i" & tones(i), iMarks(i))
        Next
        Return map
    End Function

    Private Function Convert2(s As String, map As Dictionary(Of String, String), maxKey As Integer) As String
        If String.IsNullOrEmpty(s) Then Return If(s, "")
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < s.Length
            Dim n As Integer = Math.Min(maxKey, s.Length - i)
            Do While n > 0 AndAlso Not map.ContainsKey(s.Substring(i, n))
                n -= 1
            Loop
            If n = 0 Then
                sb.Append(s(i)) : i += 1
            Else
                sb.Append(map(s.Substring(i, n))) : i += n
            End If
        End While
        Return sb.ToString
    End Function

    ''' <summary>VNI text to Unicode, when ConvertVNI2Unicode is on.</summary>
    Public Function VNI2UniCode(s As String) As String
        Return If(ConvertVNI2Unicode, Vni2Uni(s), s)
    End Function

    Public Function Vni2Uni(s As String) As String
        Return Convert2(s, _uni, 2)
    End Function

    Public Function Uni2Vni(value As Object) As String
        Return Convert2(Nz(value).Normalize(NormalizationForm.FormC), _vni, 1)
    End Function

    ''' <summary>Unicode Vietnamese to plain letters (marks removed, đ to d).</summary>
    Public Function Uni2Eng(value As Object) As String
        Dim d As String = Nz(value).Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder
        For Each c As Char In d
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString.Replace("đ"c, "d"c).Replace("Đ"c, "D"c).Normalize(NormalizationForm.FormC)
    End Function

    Public Function Vni2Eng(value As Object) As String
        Return Uni2Eng(Vni2Uni(Nz(value)))
    End Function

End Module
