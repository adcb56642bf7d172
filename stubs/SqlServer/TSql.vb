' Stands in for Microsoft SQL Server: the T-SQL tokenizer and the statement parser (batches, blocks, IF/ELSE).
Imports System.Text

Friend Enum TK
    Word
    Name
    Str
    Num
    Var
    Sym
End Enum

Friend Class Tok
    Public Kind As TK
    Public Text As String
    Public N As Boolean
    Public Pos As Integer

    Public Function Up() As String
        Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
    End Function

    Public Function IsW(ParamArray words As String()) As Boolean
        Return Kind = TK.Word AndAlso words.Contains(Text.ToUpperInvariant())
    End Function

    Public Function IsSym(sym As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = sym
    End Function

    ''' <summary>A word or a [bracketed]/"quoted" name.</summary>
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TK.Word OrElse Kind = TK.Name
        End Get
    End Property

    Public Shared Function Lex(s As String) As List(Of Tok)
        Dim l As New List(Of Tok), i = 0, n = s.Length
        While i < n
            Dim c = s(i)
            If Char.IsWhiteSpace(c) Then i += 1 : Continue While
            If c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                i = s.IndexOf(ChrW(10), i) : If i < 0 Then i = n
                Continue While
            End If
            If c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim e = s.IndexOf("*/", i + 2) : i = If(e < 0, n, e + 2)
                Continue While
            End If
            Dim t As New Tok With {.Pos = i}
            If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c Then t.N = True : i += 1 : c = "'"c
            If c = "'"c OrElse c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, c), sb As New StringBuilder()
                i += 1
                While i < n
                    If s(i) = close Then
                        If i + 1 < n AndAlso s(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                i += 1
                t.Kind = If(c = "'"c, TK.Str, TK.Name) : t.Text = sb.ToString()
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                t.Kind = If(c = "@"c, TK.Var, TK.Word) : t.Text = s.Substring(i, j - i) : i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                Dim j = i + 1
                If c = "0"c AndAlso j < n AndAlso (s(j) = "x"c OrElse s(j) = "X"c) Then
                    j += 1
                    While j < n AndAlso Uri.IsHexDigit(s(j)) : j += 1 : End While
                Else
                    While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse ((s(j) = "e"c OrElse s(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(s(j + 1)) OrElse s(j + 1) = "-"c OrElse s(j + 1) = "+"c)))
                        j += If(s(j) = "e"c OrElse s(j) = "E"c, 2, 1)
                    End While
                End If
                t.Kind = TK.Num : t.Text = s.Substring(i, j - i) : i = j
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                t.Kind = TK.Sym
                t.Text = If({"<=", ">=", "<>", "!=", "!<", "!>", "+=", "-=", "*=", "/="}.Contains(two), two, c.ToString())
                i += t.Text.Length
            End If
            l.Add(t)
        End While
        Return l
    End Function
End Class

''' <summary>A parsed statement: Kind is its first keyword (or BLOCK, IF, BEGINTRAN, CREATEPROC, ALTERPROC).</summary>
Friend Class Stmt
    Public Kind As String
    Public T As List(Of Tok)
    Public Body As List(Of Stmt)
    Public A As Stmt
    Public B As Stmt
    Public Text As String
End Class

''' <summary>Splits a batch into statements; T-SQL needs no semicolons, so a statement ends where a
''' keyword that starts another one appears outside parentheses.</summary>
Friend Class Parser
    Private ReadOnly _t As List(Of Tok)
    Private ReadOnly _src As String
    Private _i As Integer
    Private Shared ReadOnly Starts As New HashSet(Of String)({"SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "DECLARE", "SET", "EXEC", "EXECUTE", "CREATE", "DROP", "ALTER", "RETURN", "PRINT", "WHILE", "TRUNCATE", "COMMIT", "ROLLBACK", "RAISERROR", "GO", "USE"})

    Private Sub New(src As String, toks As List(Of Tok), start As Integer)
        _src = src : _t = toks : _i = start
    End Sub

    Friend Shared Function Parse(src As String, Optional toks As List(Of Tok) = Nothing, Optional start As Integer = 0) As List(Of Stmt)
        Return New Parser(src, If(toks, Tok.Lex(src)), start).List(False)
    End Function

    Private Function List(inBlock As Boolean) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While _i < _t.Count
            If _t(_i).IsSym(";") Then _i += 1 : Continue While
            If inBlock AndAlso _t(_i).IsW("END") Then _i += 1 : Return r
            r.Add(One())
        End While
        If inBlock Then Throw New SqlError(102, "Incorrect syntax: BEGIN without END.")
        Return r
    End Function

    Private Function One() As Stmt
        Dim t = _t(_i), u = t.Up(), nx = If(_i + 1 < _t.Count, _t(_i + 1), New Tok())
        Select Case u
            Case "BEGIN"
                If nx.IsW("TRAN", "TRANSACTION") Then Return Simple("BEGINTRAN")
                _i += 1
                Return New Stmt With {.Kind = "BLOCK", .Body = List(True)}
            Case "IF"
                Dim e = EndOf(_i + 1, "IF"), s As New Stmt With {.Kind = "IF", .T = _t.GetRange(_i + 1, e - _i - 1)}
                _i = e
                s.A = One()
                While _i < _t.Count AndAlso _t(_i).IsSym(";") : _i += 1 : End While
                If _i < _t.Count AndAlso _t(_i).IsW("ELSE") Then _i += 1 : s.B = One()
                Return s
            Case "CREATE", "ALTER"
                If nx.IsW("PROC", "PROCEDURE") Then
                    _i = _t.Count
                    Return New Stmt With {.Kind = u & "PROC", .Text = _src.Substring(t.Pos)}
                End If
        End Select
        If Not Starts.Contains(u) OrElse u = "ELSE" OrElse u = "END" Then Throw New SqlError(102, $"Incorrect syntax near '{t.Text}'.")
        Return Simple(u)
    End Function

    Private Function Simple(kind As String) As Stmt
        Dim e = EndOf(_i + 1, _t(_i).Up()), s As New Stmt With {.Kind = kind, .T = _t.GetRange(_i, e - _i)}
        _i = e
        Return s
    End Function

    Private Function EndOf(j As Integer, first As String) As Integer
        Dim depth = 0, cases = 0, sawSet = False, sawBody = False
        While j < _t.Count
            Dim t = _t(j)
            If t.Kind = TK.Sym Then
                If t.Text = "(" Then depth += 1
                If t.Text = ")" Then depth -= 1
                If depth < 0 OrElse (t.Text = ";" AndAlso depth = 0) Then Return j
            ElseIf t.Kind = TK.Word AndAlso depth = 0 Then
                Dim u = t.Up(), prev = If(j > 0, _t(j - 1), New Tok())
                If u = "CASE" Then
                    cases += 1
                ElseIf u = "END" AndAlso cases > 0 Then
                    cases -= 1
                ElseIf u = "VALUES" Then
                    sawBody = True
                ElseIf cases = 0 AndAlso Starts.Contains(u) Then
                    Dim goOn = prev.IsW("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse (prev.IsW("ON") AndAlso (u = "DELETE" OrElse u = "UPDATE")) OrElse (u = "DROP" AndAlso first = "ALTER")
                    If u = "SELECT" AndAlso first = "INSERT" AndAlso Not sawBody Then goOn = True : sawBody = True
                    If u = "SET" AndAlso first = "UPDATE" AndAlso Not sawSet Then goOn = True : sawSet = True
                    If Not goOn Then Return j
                End If
            End If
            j += 1
        End While
        Return j
    End Function
End Class

''' <summary>Helpers over token lists.</summary>
Friend Module TokUtil
    ''' <summary>Index of the ")" that closes the "(" at i.</summary>
    Friend Function Close(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).IsSym("(") Then d += 1
            If t(j).IsSym(")") Then d -= 1 : If d = 0 Then Return j
        Next
        Throw New SqlError(102, "Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>The tokens of [a, b) cut at the commas outside parentheses.</summary>
    Friend Function Split(t As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For j = a To b - 1
            If t(j).IsSym("(") Then d += 1
            If t(j).IsSym(")") Then d -= 1
            If d = 0 AndAlso t(j).IsSym(",") Then r.Add(cur) : cur = New List(Of Tok) Else cur.Add(t(j))
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    ''' <summary>A type written as tokens, e.g. "decimal(18,3)".</summary>
    Friend Function TypeText(t As List(Of Tok), a As Integer, b As Integer) As String
        Dim sb As New Text.StringBuilder()
        For j = a To b - 1
            If j > a AndAlso t(j).IsName AndAlso t(j - 1).IsName Then sb.Append(" ")
            sb.Append(t(j).Text)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Reads a possibly qualified object name at i (dbo. dropped) and moves i past it.</summary>
    Friend Function ReadName(t As List(Of Tok), ByRef i As Integer) As String
        Dim n As String = Nothing
        While i < t.Count AndAlso t(i).IsName
            n = t(i).Text : i += 1
            If i < t.Count AndAlso t(i).IsSym(".") Then i += 1 Else Exit While
        End While
        If n Is Nothing Then Throw New SqlError(102, "Incorrect syntax: object name expected.")
        Return n
    End Function

    Friend Function QuoteName(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Friend Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Friend Function WordTok(s As String) As Tok
        Return New Tok With {.Kind = TK.Word, .Text = s}
    End Function

    Friend Function SymTok(s As String) As Tok
        Return New Tok With {.Kind = TK.Sym, .Text = s}
    End Function

    ''' <summary>The value of a literal token (number, string, NULL or bare word).</summary>
    Friend Function Literal(t As Tok, Optional negative As Boolean = False) As Object
        Select Case t.Kind
            Case TK.Num
                Dim l As Long
                If Long.TryParse(t.Text, Globalization.NumberStyles.Integer, Inv, l) Then Return If(negative, -l, l)
                Return If(negative, -1, 1) * Double.Parse(t.Text, Inv)
            Case TK.Str : Return t.Text
        End Select
        Return If(t.IsW("NULL"), CObj(DBNull.Value), t.Text)
    End Function
End Module
