' Stands in for Microsoft SQL Server: rewrites T-SQL statements into SQLite SQL and infers result types.
Imports System.Text

''' <summary>The select list of a SELECT: items with their aliases, SELECT @v = assignments, INTO target.</summary>
Friend Class SelInfo
    Public Head As New List(Of Tok)
    Public Items As New List(Of List(Of Tok))
    Public Aliases As New List(Of String)
    Public Vars As New List(Of String)
    Public Star As Boolean
    Public Into As String
    Public Tail As New List(Of Tok)
    Private Shared ReadOnly Ends As String() = {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "OPTION", "FOR"}

    Friend Shared Function Parse(t As List(Of Tok)) As SelInfo
        Dim s As New SelInfo, i = 1, d = 0, item As New List(Of Tok)
        s.Head.Add(t(0))
        If i < t.Count AndAlso t(i).IsW("DISTINCT", "ALL") Then s.Head.Add(t(i)) : i += 1
        If i + 1 < t.Count AndAlso t(i).IsW("TOP") Then
            Dim e = If(t(i + 1).IsSym("("), Close(t, i + 1) + 1, i + 2)
            While e < t.Count AndAlso t(e).IsW("PERCENT", "WITH", "TIES") : e += 1 : End While
            s.Head.AddRange(t.GetRange(i, e - i)) : i = e
        End If
        While i < t.Count AndAlso Not (d = 0 AndAlso t(i).IsW(Ends))
            If t(i).IsSym("(") Then d += 1
            If t(i).IsSym(")") Then d -= 1
            If d = 0 AndAlso t(i).IsSym(",") Then s.Add(item) : item = New List(Of Tok) Else item.Add(t(i))
            i += 1
        End While
        s.Add(item)
        If i < t.Count AndAlso t(i).IsW("INTO") Then i += 1 : s.Into = ReadName(t, i)
        s.Tail.AddRange(t.Skip(i))
        Return s
    End Function

    Private Sub Add(x As List(Of Tok))
        Dim n = x.Count, al As String = Nothing
        If n = 0 Then Return
        If n > 2 AndAlso x(1).IsSym("=") AndAlso x(0).Kind = TK.Var Then
            Vars.Add(x(0).Text) : x = x.GetRange(2, n - 2)
        ElseIf n > 2 AndAlso x(1).IsSym("=") AndAlso (x(0).IsName OrElse x(0).Kind = TK.Str) Then
            al = x(0).Text : x = x.GetRange(2, n - 2)
        ElseIf n > 2 AndAlso x(n - 2).IsW("AS") Then
            al = x(n - 1).Text : x = x.GetRange(0, n - 2)
        ElseIf n > 1 AndAlso (x(n - 1).Kind = TK.Name OrElse x(n - 1).Kind = TK.Str OrElse (x(n - 1).Kind = TK.Word AndAlso Not x(n - 1).IsW("END", "NULL"))) AndAlso Not (x(n - 2).Kind = TK.Sym AndAlso x(n - 2).Text <> ")") Then
            al = x(n - 1).Text : x = x.GetRange(0, n - 1)
        End If
        If al Is Nothing AndAlso x.Count = 3 AndAlso x(0).IsSym("(") AndAlso x(1).IsName AndAlso x(2).IsSym(")") Then al = x(1).Text
        Dim last = x(x.Count - 1)
        If last.IsSym("*") Then Star = True
        Dim isCol = last.IsName AndAlso Not last.IsW("NULL")
        For j = x.Count - 2 To 0 Step -1
            If Not (If((x.Count - 1 - j) Mod 2 = 1, x(j).IsSym("."), x(j).IsName)) Then isCol = False
        Next
        If al Is Nothing AndAlso Not isCol AndAlso Not last.IsSym("*") Then al = ""
        Items.Add(x) : Aliases.Add(al)
    End Sub

    Friend Function Build() As List(Of Tok)
        Dim r As New List(Of Tok)(Head)
        For k = 0 To Items.Count - 1
            If k > 0 Then r.Add(SymTok(","))
            r.AddRange(Items(k))
            If Aliases(k) IsNot Nothing Then r.Add(WordTok("AS")) : r.Add(New Tok With {.Kind = TK.Name, .Text = Aliases(k)})
        Next
        r.AddRange(Tail)
        Return r
    End Function
End Class

''' <summary>Turns one T-SQL statement into SQLite SQL: [names], dbo., N'', TOP, DELETE/INSERT without
''' FROM/INTO, + on strings, the T-SQL functions, @@ variables, catalog lookups.</summary>
Friend Class Rewriter
    Private ReadOnly _t As List(Of Tok)
    Private ReadOnly _e As Engine
    Private _tables As List(Of String)
    Friend ReadOnly Used As New HashSet(Of String)
    Private Shared ReadOnly Fns As New Dictionary(Of String, String) From {
        {"GETDATE", "ss_getdate"}, {"ISNULL", "ifnull"}, {"LEN", "ss_len"}, {"SUBSTRING", "substr"}, {"LEFT", "ss_left"},
        {"RIGHT", "ss_right"}, {"LTRIM", "ltrim"}, {"RTRIM", "rtrim"}, {"UPPER", "upper"}, {"LOWER", "lower"}, {"REPLACE", "replace"}}
    Private Shared ReadOnly TextFns As String() = {"SUBSTRING", "LEFT", "RIGHT", "LTRIM", "RTRIM", "UPPER", "LOWER", "REPLACE"}

    Friend Sub New(t As List(Of Tok), e As Engine)
        _t = t : _e = e
    End Sub

    Friend Function Sql() As String
        Dim sb As New StringBuilder()
        Range(0, _t.Count, sb)
        Return sb.ToString()
    End Function

    Friend Shared Function Sql(t As List(Of Tok), e As Engine, used As HashSet(Of String)) As String
        Dim r As New Rewriter(t, e), s = r.Sql()
        used.UnionWith(r.Used)
        Return s
    End Function

    Private Sub Range(a As Integer, b As Integer, sb As StringBuilder)
        Dim limit As String = Nothing, i = a
        While i < b
            Dim t = _t(i), nx = If(i + 1 < b, _t(i + 1), New Tok())
            If t.IsName AndAlso nx.IsSym(".") AndAlso t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then i += 2 : Continue While
            Select Case t.Kind
                Case TK.Word
                    Dim u = t.Up()
                    If nx.IsSym("(") Then
                        Dim e = Func(u, i, sb)
                        If e > 0 Then i = e : Continue While
                    End If
                    ' TOP becomes LIMIT only right after SELECT, DISTINCT or ALL; DELETE TOP (n)
                    ' or UPDATE TOP (n), which SQL Server accepts, passes TOP through unchanged.
                    If u = "TOP" AndAlso i > a AndAlso _t(i - 1).IsW("SELECT", "DISTINCT", "ALL") Then
                        Dim ls As New StringBuilder(), e = If(nx.IsSym("("), Close(_t, i + 1) + 1, i + 2)
                        Range(i + 1, e, ls)
                        ' PERCENT and WITH TIES are skipped, so TOP 10 PERCENT yields LIMIT 10
                        ' rather than ten percent of the rows as in SQL Server, and tied rows past
                        ' the limit are not added.
                        While e < b AndAlso _t(e).IsW("PERCENT", "WITH", "TIES") : e += 1 : End While
                        If limit Is Nothing Then limit = ls.ToString()
                        i = e : Continue While
                    End If
                    Select Case u
                        Case "DELETE" : sb.Append(If(nx.IsW("FROM"), " DELETE", " DELETE FROM"))
                        Case "INSERT" : sb.Append(If(nx.IsW("INTO"), " INSERT", " INSERT INTO"))
                        ' Every COLLATE clause becomes ss_ci whatever collation it names, whereas
                        ' SQL Server applies the named one, so a case-sensitive collation gets no
                        ' special treatment here.
                        Case "COLLATE" : sb.Append(" COLLATE ss_ci") : i += 1
                        Case "CURRENT_TIMESTAMP" : sb.Append(" ss_getdate()")
                        Case "INFORMATION_SCHEMA"
                            sb.Append(" ").Append(QuoteName("ss_is_" & _t(i + 2).Text)) : i += 2
                        Case Else : sb.Append(" ").Append(If(t.Text.StartsWith("#"), QuoteName(t.Text), t.Text))
                    End Select
                Case TK.Name : sb.Append(" ").Append(QuoteName(t.Text))
                Case TK.Str : sb.Append(" ").Append(Lit(t.Text))
                Case TK.Num
                    If t.Text.Length > 1 AndAlso (t.Text(1) = "x"c OrElse t.Text(1) = "X"c) Then
                        Dim h = t.Text.Substring(2)
                        sb.Append(" X'").Append(If(h.Length Mod 2 = 1, "0", "")).Append(h).Append("'")
                    Else
                        sb.Append(" ").Append(t.Text)
                    End If
                Case TK.Var : sb.Append(" ").Append(VarSql(t.Text))
                Case TK.Sym
                    If t.Text = "(" Then
                        Dim c = Close(_t, i)
                        sb.Append(" (") : Range(i + 1, c, sb) : sb.Append(" )")
                        i = c + 1 : Continue While
                    End If
                    ' + turns into || only when Stringy finds a text operand; where no operand's
                    ' type can be found it stays arithmetic, while SQL Server always decides from
                    ' the operands' actual types.
                    sb.Append(" ").Append(If(t.Text = "+" AndAlso IsConcat(i, a, b), "||", If(t.Text = "!<", ">=", If(t.Text = "!>", "<=", t.Text))))
            End Select
            i += 1
        End While
        If limit IsNot Nothing Then sb.Append(" LIMIT ").Append(limit)
    End Sub

    Private Function VarSql(v As String) As String
        Select Case v.ToUpperInvariant()
            Case "@@ROWCOUNT" : v = "@ss_rowcount"
            Case "@@IDENTITY" : v = "@ss_identity"
        End Select
        v = v.ToLowerInvariant()
        Used.Add(v)
        Return v
    End Function

    ''' <summary>Writes a T-SQL function call in SQLite terms; returns the index after it, or -1 when
    ''' the call needs no change.</summary>
    Private Function Func(u As String, i As Integer, sb As StringBuilder) As Integer
        Dim o = i + 1, c = Close(_t, o), args = ArgRanges(o + 1, c)
        Select Case u
            Case "CAST"
                Dim asAt = o + 1, d = 0
                While asAt < c AndAlso Not (d = 0 AndAlso _t(asAt).IsW("AS"))
                    If _t(asAt).IsSym("(") Then d += 1
                    If _t(asAt).IsSym(")") Then d -= 1
                    asAt += 1
                End While
                Cast(o + 1, asAt, TypeText(_t, asAt + 1, c), sb)
            Case "CONVERT"
                ' CONVERT's optional third style argument is not passed on, so CONVERT(varchar, d,
                ' 120) casts without the date formatting SQL Server applies for that style.
                Cast(args(1).Item1, args(1).Item2, TypeText(_t, args(0).Item1, args(0).Item2), sb)
            Case "OBJECT_ID"
                sb.Append(" (SELECT id FROM sysobjects WHERE name = ss_objname(") : Range(o + 1, c, sb) : sb.Append("))")
            Case "OBJECTPROPERTY"
                Dim cond As String = Nothing
                Select Case _t(args(1).Item1).Text.ToLowerInvariant()
                    Case "isprocedure" : cond = "type = 'P'"
                    Case "isusertable" : cond = "type = 'U'"
                    Case "tablehasidentity" : cond = "hasident > 0"
                End Select
                ' Only IsProcedure, IsUserTable and TableHasIdentity are answered; any other
                ' property, IsView for instance, yields NULL, while SQL Server gives 1 or 0 for
                ' it.
                If cond Is Nothing Then
                    sb.Append(" NULL")
                Else
                    sb.Append(" ((") : Range(args(0).Item1, args(0).Item2, sb) : sb.Append(") IN (SELECT id FROM sysobjects WHERE " & cond & "))")
                End If
            Case "SCOPE_IDENTITY"
                sb.Append(" @ss_identity") : Used.Add("@ss_identity")
            Case Else
                Dim m As String = Nothing
                If Not Fns.TryGetValue(u, m) Then Return -1
                sb.Append(" ").Append(m).Append("(") : Range(o + 1, c, sb) : sb.Append(")")
                If TextFns.Contains(u) Then sb.Append(" COLLATE ss_ci")
        End Select
        Return c + 1
    End Function

    Private Sub Cast(a As Integer, b As Integer, type As String, sb As StringBuilder)
        sb.Append(" ss_cast(") : Range(a, b, sb) : sb.Append(", ").Append(Lit(type)).Append(")")
        If SqlType.Parse(type, True).IsText Then sb.Append(" COLLATE ss_ci")
    End Sub

    Private Function ArgRanges(a As Integer, b As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer)), st = a, d = 0
        For j = a To b - 1
            If _t(j).IsSym("(") Then d += 1
            If _t(j).IsSym(")") Then d -= 1
            If d = 0 AndAlso _t(j).IsSym(",") Then r.Add(Tuple.Create(st, j)) : st = j + 1
        Next
        r.Add(Tuple.Create(st, b))
        Return r
    End Function

    ''' <summary>T-SQL + concatenates when an operand is a string: a literal, a string function, a
    ''' character column or variable.</summary>
    Private Function IsConcat(i As Integer, a As Integer, b As Integer) As Boolean
        If i - 1 < a OrElse i + 1 >= b Then Return False
        If _t(i - 1).Kind = TK.Sym AndAlso _t(i - 1).Text <> ")" Then Return False
        Return Stringy(i - 1, True) OrElse Stringy(i + 1, False)
    End Function

    Private Function Stringy(j As Integer, left As Boolean) As Boolean
        Dim t = _t(j)
        Select Case t.Kind
            Case TK.Str : Return True
            Case TK.Num : Return False
            Case TK.Var
                Dim vt = _e.VarType(t.Text)
                Return vt IsNot Nothing AndAlso vt.IsText
            Case TK.Sym
                If left AndAlso t.Text = ")" Then
                    Dim o = j, d = 0
                    Do
                        If _t(o).IsSym(")") Then d += 1
                        If _t(o).IsSym("(") Then d -= 1
                        If d = 0 Then Exit Do
                        o -= 1
                    Loop
                    If o > 0 AndAlso _t(o - 1).Kind = TK.Word Then Return FnText(_t(o - 1).Up(), o)
                    Return Stringy(o + 1, False)
                End If
                Return Not left AndAlso t.Text = "(" AndAlso Stringy(j + 1, False)
        End Select
        If Not left AndAlso t.Kind = TK.Word AndAlso j + 1 < _t.Count AndAlso _t(j + 1).IsSym("(") Then Return FnText(t.Up(), j + 1)
        If Not left Then
            While j + 2 < _t.Count AndAlso _t(j + 1).IsSym(".") AndAlso _t(j + 2).IsName : j += 2 : End While
        End If
        Dim ct = ColType(_t(j).Text)
        Return ct IsNot Nothing AndAlso ct.IsText
    End Function

    Private Function FnText(name As String, o As Integer) As Boolean
        If TextFns.Contains(name) Then Return True
        Dim ty = Infer(_t, o - 1, Close(_t, o) + 1)
        Return ty IsNot Nothing AndAlso ty.IsText
    End Function

    ''' <summary>The declared type of a column of one of the statement's tables.</summary>
    Private Function ColType(col As String) As SqlType
        If _tables Is Nothing Then
            _tables = New List(Of String)
            For j = 0 To _t.Count - 2
                If _t(j).IsW("FROM", "JOIN", "UPDATE", "INTO") AndAlso _t(j + 1).IsName Then
                    Dim k = j + 1
                    _tables.Add(ReadName(_t, k))
                End If
            Next
        End If
        For Each tb In _tables
            Dim cols = _e.Columns(tb), ty As SqlType = Nothing
            If cols IsNot Nothing AndAlso cols.TryGetValue(col, ty) Then Return ty
        Next
        Return Nothing
    End Function

    ''' <summary>The SQL Server type of the expression x[a, b), or Nothing when it cannot be told.</summary>
    Friend Function Infer(x As List(Of Tok), a As Integer, b As Integer) As SqlType
        If b <= a Then Return Nothing
        Dim t = x(a)
        If t.IsSym("(") AndAlso Close(x, a) = b - 1 Then Return If(x(a + 1).IsW("SELECT"), Nothing, Infer(x, a + 1, b - 1))
        If t.IsSym("-") OrElse t.IsSym("+") Then Return Infer(x, a + 1, b)
        Dim d = 0
        For j = a + 1 To b - 1
            If x(j).IsSym("(") Then d += 1
            If x(j).IsSym(")") Then d -= 1
            If d = 0 AndAlso Not t.IsW("CASE") AndAlso x(j).Kind = TK.Sym AndAlso x(j).Text.Length = 1 AndAlso "+-*/%".Contains(x(j).Text) AndAlso (x(j - 1).Kind <> TK.Sym OrElse x(j - 1).Text = ")") Then
                Dim l = Infer(x, a, j), r = Infer(x, j + 1, b)
                If x(j).Text = "+" AndAlso ((l IsNot Nothing AndAlso l.IsText) OrElse (r IsNot Nothing AndAlso r.IsText)) Then Return SqlType.Parse("nvarchar(max)")
                If l Is Nothing OrElse r Is Nothing Then Return If(l, r)
                For Each k In {"float", "real"}
                    If l.Name = k OrElse r.Name = k Then Return SqlType.Parse("float")
                Next
                ' Decimal results always get precision 38 and the larger input scale, so
                ' decimal(10,2) * decimal(10,2) infers decimal(38,2), where SQL Server gives
                ' decimal(21,4).
                If l.Prec > 0 OrElse r.Prec > 0 Then Return SqlType.Parse($"decimal(38,{Math.Max(l.Scale, r.Scale)})")
                Return If(l.Name = "bigint" OrElse r.Name = "bigint", l, SqlType.Parse("int"))
            End If
        Next
        Select Case t.Kind
            Case TK.Num
                If t.Text.Contains(".") Then Return SqlType.Parse($"numeric({Math.Max(t.Text.Length - 1, 1)},{t.Text.Length - t.Text.IndexOf("."c) - 1})")
                Dim n As Long
                ' An integer literal above Integer.MaxValue is typed bigint here; SQL Server types
                ' such a constant as numeric, so 2147483648 is numeric(10,0) there.
                Return SqlType.Parse(If(Long.TryParse(t.Text, n) AndAlso (n > Integer.MaxValue), "bigint", If(t.Text.Contains("x") OrElse t.Text.Contains("X"), "varbinary(max)", "int")))
            ' Every string literal infers nvarchar(max); SQL Server types 'abc' as varchar(3) and
            ' N'abc' as nvarchar(3).
            Case TK.Str : Return SqlType.Parse("nvarchar(max)")
            Case TK.Var
                Select Case t.Text.ToUpperInvariant()
                    Case "@@ROWCOUNT" : Return SqlType.Parse("int")
                    Case "@@IDENTITY" : Return SqlType.Parse("numeric(38,0)")
                End Select
                Return _e.VarType(t.Text)
        End Select
        If t.IsW("CASE") Then
            Dim j = a + 1
            d = 0
            While j < b AndAlso Not (d = 0 AndAlso x(j).IsW("THEN"))
                If x(j).IsSym("(") Then d += 1
                If x(j).IsSym(")") Then d -= 1
                j += 1
            End While
            Dim e = j + 1
            While e < b AndAlso Not (d = 0 AndAlso x(e).IsW("WHEN", "ELSE", "END"))
                If x(e).IsSym("(") Then d += 1
                If x(e).IsSym(")") Then d -= 1
                e += 1
            End While
            ' Only the first THEN result decides the type; SQL Server picks the highest-precedence
            ' type among all THEN and ELSE results, so CASE WHEN c THEN 1 ELSE 2.5 END infers int
            ' here but numeric there.
            Return Infer(x, j + 1, e)
        End If
        If t.Kind = TK.Word AndAlso a + 1 < b AndAlso x(a + 1).IsSym("(") Then
            Dim c = Close(x, a + 1), inner = Function() Infer(x, a + 2, c)
            Select Case t.Up()
                Case "COUNT", "LEN", "OBJECT_ID", "OBJECTPROPERTY" : Return SqlType.Parse("int")
                Case "ROW_NUMBER" : Return SqlType.Parse("bigint")
                Case "GETDATE" : Return SqlType.Parse("datetime")
                Case "SCOPE_IDENTITY" : Return SqlType.Parse("numeric(38,0)")
                Case "CAST", "CONVERT"
                    Dim k = a + 2
                    If t.Up() = "CAST" Then
                        k = c - 1
                        While k > a AndAlso Not x(k).IsW("AS") : k -= 1 : End While
                        Return SqlType.Parse(TypeText(x, k + 1, c), True)
                    End If
                    While k < c AndAlso Not x(k).IsSym(",") : k += 1 : End While
                    Return SqlType.Parse(TypeText(x, a + 2, k), True)
                Case "SUM"
                    Dim s = inner()
                    If s Is Nothing Then Return Nothing
                    If s.Name.EndsWith("int") Then Return SqlType.Parse(If(s.Name = "bigint", "bigint", "int"))
                    If s.Prec > 0 AndAlso Not s.Name.Contains("money") Then Return SqlType.Parse($"decimal(38,{s.Scale})")
                    Return If(s.Name = "real", SqlType.Parse("float"), s)
                Case "MAX", "MIN", "ABS", "ROUND", "ISNULL", "COALESCE"
                    Dim k = a + 2
                    d = 0
                    While k < c AndAlso Not (d = 0 AndAlso x(k).IsSym(","))
                        If x(k).IsSym("(") Then d += 1
                        If x(k).IsSym(")") Then d -= 1
                        k += 1
                    End While
                    ' Only the first argument's type is used; for COALESCE SQL Server takes the
                    ' highest-precedence type of all arguments, so COALESCE(1, 2.5) infers int
                    ' here but numeric there.
                    Return Infer(x, a + 2, k)
            End Select
            Return If(TextFns.Contains(t.Up()), SqlType.Parse("nvarchar(max)"), Nothing)
        End If
        If t.IsName AndAlso Not t.IsW("NULL") AndAlso (b - a) Mod 2 = 1 Then Return ColType(x(b - 1).Text)
        Return Nothing
    End Function

    ''' <summary>UPDATE t SET ... FROM ... JOIN t alias ...: SQLite's UPDATE ... FROM must not repeat the
    ''' target, so its occurrence in FROM becomes the target's alias and its join condition a WHERE term.</summary>
    Friend Shared Function UpdateFrom(t As List(Of Tok)) As List(Of Tok)
        Dim setAt = -1, fromAt = -1, whereAt = t.Count, d = 0
        For i = 1 To t.Count - 1
            If t(i).IsSym("(") Then d += 1
            If t(i).IsSym(")") Then d -= 1
            If d <> 0 Then Continue For
            If setAt < 0 AndAlso t(i).IsW("SET") Then
                setAt = i
            ElseIf setAt > 0 AndAlso fromAt < 0 AndAlso t(i).IsW("FROM") Then
                fromAt = i
            ElseIf fromAt > 0 AndAlso whereAt = t.Count AndAlso t(i).IsW("WHERE") Then
                whereAt = i
            End If
        Next
        If fromAt < 0 Then Return t
        Dim k0 = 1, target = ReadName(t, k0)
        ' FROM items: join words, source tokens, alias, ON condition
        Dim items As New List(Of Tuple(Of List(Of Tok), List(Of Tok), String, List(Of Tok)))
        Dim i2 = fromAt + 1
        While i2 < whereAt
            Dim jn As New List(Of Tok), src As New List(Of Tok), cond As New List(Of Tok), al As String = Nothing
            While i2 < whereAt AndAlso (t(i2).IsSym(",") OrElse t(i2).IsW("INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "JOIN")) : jn.Add(t(i2)) : i2 += 1 : End While
            If t(i2).IsSym("(") Then
                Dim c = Close(t, i2) : src.AddRange(t.GetRange(i2, c - i2 + 1)) : i2 = c + 1
            Else
                Dim st = i2 : ReadName(t, i2) : src.AddRange(t.GetRange(st, i2 - st))
            End If
            If i2 < whereAt AndAlso t(i2).IsW("AS") Then i2 += 1
            If i2 < whereAt AndAlso t(i2).IsName AndAlso Not t(i2).IsW("ON", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "JOIN") Then al = t(i2).Text : i2 += 1
            If i2 < whereAt AndAlso t(i2).IsW("ON") Then
                i2 += 1
                d = 0
                While i2 < whereAt AndAlso Not (d = 0 AndAlso (t(i2).IsSym(",") OrElse t(i2).IsW("INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN")))
                    If t(i2).IsSym("(") Then d += 1
                    If t(i2).IsSym(")") Then d -= 1
                    cond.Add(t(i2)) : i2 += 1
                End While
            End If
            items.Add(Tuple.Create(jn, src, al, cond))
        End While
        Dim k = items.FindIndex(Function(x) String.Equals(x.Item3, target, StringComparison.OrdinalIgnoreCase) AndAlso x.Item2(0).IsName)
        If k < 0 Then k = items.FindIndex(Function(x) String.Equals(x.Item2.Last().Text, target, StringComparison.OrdinalIgnoreCase) AndAlso x.Item2(0).IsName)
        If k < 0 Then Return t
        Dim r As New List(Of Tok) From {t(0)}
        r.AddRange(items(k).Item2) : r.Add(WordTok("AS")) : r.Add(New Tok With {.Kind = TK.Name, .Text = If(items(k).Item3, target)}) : r.Add(t(setAt))
        Dim itemStart = True
        For i = setAt + 1 To fromAt - 1
            If itemStart AndAlso i + 3 < fromAt AndAlso t(i).IsName AndAlso t(i + 1).IsSym(".") AndAlso t(i + 2).IsName AndAlso t(i + 3).IsSym("=") Then i += 2
            r.Add(t(i))
            itemStart = t(i).IsSym(",")
        Next
        Dim conds As New List(Of List(Of Tok))
        If items(k).Item4.Count > 0 Then conds.Add(items(k).Item4)
        If k = 0 AndAlso items.Count > 1 Then
            If items(1).Item4.Count > 0 Then conds.Add(New List(Of Tok)(items(1).Item4))
            items(1).Item1.Clear() : items(1).Item4.Clear()
        End If
        items.RemoveAt(k)
        If items.Count > 0 Then r.Add(WordTok("FROM"))
        For Each it In items
            r.AddRange(it.Item1) : r.AddRange(it.Item2)
            If it.Item3 IsNot Nothing Then r.Add(New Tok With {.Kind = TK.Name, .Text = it.Item3})
            If it.Item4.Count > 0 Then r.Add(WordTok("ON")) : r.AddRange(it.Item4)
        Next
        If whereAt < t.Count Then conds.Add(t.GetRange(whereAt + 1, t.Count - whereAt - 1))
        For c = 0 To conds.Count - 1
            r.Add(WordTok(If(c = 0, "WHERE", "AND"))) : r.Add(SymTok("(")) : r.AddRange(conds(c)) : r.Add(SymTok(")"))
        Next
        Return r
    End Function
End Class
