Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' Reads the query of a TT_VELSARIA_EB formula (or tag): the text between the first quotes,
    ''' "0,2,&lt;DTB&gt;,&lt;source&gt;,V=4,F=&lt;ledger&gt;,K=\LA\Ledger" followed by filters
    ''' "F=from,T=to,K=code" and outputs "E=aggregate,O=code[,C=sslll]" (E: 1 SUM, 2 COUNT, 3 AVG,
    ''' 4 MIN, 5 MAX, 6-8 DISTINCT SUM/COUNT/AVG, negative = reversed). "{P}n" is parameter n.
    ''' </summary>
    Public Class XLF2QD

        Private ReadOnly _text As String
        ''' <summary>
        ''' Keyed by the caller's index. TT_VELSARIA passes 1-based indexes to match "{P}n".
        ''' </summary>
        Private ReadOnly _params As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Index 0 is empty, so an E value maps directly to its name and E=0 or a blank E gives no
        ''' aggregate.
        ''' </summary>
        Private Shared ReadOnly Aggregates As String() = {"", "SUM", "COUNT", "AVG", "MIN", "MAX", "DISTINCT SUM", "DISTINCT COUNT", "DISTINCT AVG"}

        Public Sub New(ByVal formula As String)
            ' The text is taken from just after the first quote up to the next one. Without
            ' quotes, the whole formula is used. The trailing comma that the writer appends is
            ' trimmed off.
            Dim m As Match = Regex.Match(If(formula, String.Empty), "(?<="")[^""]+")
            _text = If(m.Success, m.Value, If(formula, String.Empty)).Trim.TrimEnd(","c)
        End Sub

        Public Sub AddParameter(ByVal index As Integer, ByVal value As String)
            ' Adding the same index again overwrites the earlier value.
            _params(index) = value
        End Sub

        Private Function Fill(ByVal value As String) As String
            ' With parameter 2 set to "A", "{P}2" becomes "A". A "{P}n" without a matching
            ' parameter stays as written.
            Return Regex.Replace(value, "\{P\}([0-9]+)", Function(m) If(_params.ContainsKey(CInt(m.Groups(1).Value)), _params(CInt(m.Groups(1).Value)), m.Value))
        End Function

        Public Function BuildQD() As QD
            ' A value may hold commas ("IN (A,B)"), so the text is split only before "X=" keys.
            Dim parts() As String = Regex.Split(_text, ",(?=[FTKEOCV]=)")
            ' For example, "0,2,X,CJH,V=4,F=A,K=\LA\Ledger" gives the head "0,2,X,CJH". Item 2 is
            ' the database and item 3 the source. Only the database is passed through Fill.
            Dim head() As String = parts(0).Split(","c)
            Dim q As QD = QD.BlankQD("PXL")
            q.Descriptn = "PXL"
            If head.Length > 2 Then q._XL_DTB = Fill(head(2).Trim)
            If head.Length > 3 Then q.AnalQ0 = head(3).Trim
            Dim fFrom As String = String.Empty, fTo As String = String.Empty, agg As String = String.Empty
            Dim last As Field = Nothing
            For Each p In parts.Skip(1)
                ' Substring(2) drops the "X=" key. V= and any other key fall through the Select
                ' and are ignored.
                Dim v As String = Fill(p.Substring(2))
                Select Case p(0)
                    Case "F"c : fFrom = v
                    Case "T"c : fTo = v
                    Case "K"c
                        ' The ledger key takes the pending F value as the ledger and ignores any
                        ' T. Any other K becomes a filter carrying the pending F and T.
                        If Field.NormalizeCode(v).Equals("LA\Ledger", StringComparison.OrdinalIgnoreCase) Then
                            q._XL_LDG = fFrom
                        Else
                            Dim f As New Field(String.Empty, v)
                            f.FilterFrom = fFrom
                            f.FilterTo = fTo
                            q.AddFilter(f)
                        End If
                        ' Pending F and T are cleared only here, so they attach to the next K even
                        ' if other keys come between.
                        fFrom = String.Empty : fTo = String.Empty
                    Case "E"c : agg = v.Trim
                    Case "O"c
                        ' Val of a blank E is 0. A negative value keeps its magnitude for the name
                        ' and sets the fifth argument, so E=-1 gives SUM with that flag True and
                        ' E=9 gives no aggregate.
                        Dim n As Integer = CInt(Val(agg))
                        last = New Field(If(Math.Abs(n) < Aggregates.Length, Aggregates(Math.Abs(n)), String.Empty), v, String.Empty, String.Empty, n < 0)
                        q.AddSelectedField(last)
                        ' Clearing agg means an O without its own E gets no aggregate.
                        agg = String.Empty
                    Case "C"c
                        ' C applies to the last O. "0305" gives start 3 and length 5, and "03100"
                        ' gives start 3 and length 100.
                        If last IsNot Nothing AndAlso v.Trim.Length >= 4 Then
                            last.SubFieldStart = CInt(Val(v.Trim.Substring(0, 2)))
                            last.SubFieldLen = CInt(Val(v.Trim.Substring(2)))
                        End If
                End Select
            Next
            Return q
        End Function

    End Class

End Namespace
