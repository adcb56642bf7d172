' Stands in for Microsoft SQL Server: a session's T-SQL interpreter over SQLite (variables, IF, procedures, transactions).
Imports System.Threading
Imports Mono.Data.Sqlite

Friend Class SqlVar
    Public Type As SqlType
    Public Value As Object = DBNull.Value
End Class

Friend Class ReturnSignal
    Inherits Exception
    Public Status As Integer
End Class

Friend Class ProcParam
    Public Name As String
    Public Type As SqlType
    Public Def As Object
    Public HasDef As Boolean
    Public Output As Boolean
End Class

Friend Class Proc
    Public Params As List(Of ProcParam)
    Public Body As List(Of Stmt)
End Class

''' <summary>An argument of EXEC or of an RPC request.</summary>
Friend Class Arg
    Public Name As String
    Public Value As Object = DBNull.Value
    Public IsDefault As Boolean
    Public Output As Boolean
    Public Target As String
End Class

Partial Friend Class Engine
    Friend ReadOnly Conn As SqliteConnection
    Friend Out As New TdsOut()
    Friend NoCount As Boolean
    Private _vars As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
    Private _depth As Integer
    Private _ident As Object = DBNull.Value
    Private _rowCount As Long
    Private _tranCount As Integer
    Private _tranId As Byte() = {}
    Private Shared _nextTran As Long
    Private Shared ReadOnly Procs As New Dictionary(Of String, Proc)

    Friend Sub New(dbFile As String)
        Conn = New SqliteConnection("Data Source=" & dbFile & ";Version=3")
        Conn.Open()
        Exec("PRAGMA busy_timeout=30000;" &
          "CREATE TEMP TABLE ss_tidentity(tbl TEXT PRIMARY KEY COLLATE NOCASE, col TEXT, seed INTEGER, incr INTEGER, last INTEGER);" &
          "CREATE TEMP VIEW sysobjects AS SELECT m.rowid AS id, m.name COLLATE ss_ci AS name, CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type, " &
          "(SELECT count(*) FROM ss_identity i WHERE i.tbl = m.name) AS hasident FROM main.sqlite_master m WHERE m.type IN ('table', 'view') AND m.name NOT GLOB 'ss_*' AND m.name NOT GLOB 'sqlite_*' " &
          "UNION ALL SELECT 1000000 + p.rowid, p.name, 'P', 0 FROM ss_procs p;" &
          "CREATE TEMP VIEW ss_is_TABLE_CONSTRAINTS AS SELECT 'dbo' AS CONSTRAINT_SCHEMA, CASE il.origin WHEN 'pk' THEN 'PK_' || m.name ELSE il.name END COLLATE ss_ci AS CONSTRAINT_NAME, " &
          "'dbo' AS TABLE_SCHEMA, m.name COLLATE ss_ci AS TABLE_NAME, CASE il.origin WHEN 'pk' THEN 'PRIMARY KEY' ELSE 'UNIQUE' END AS CONSTRAINT_TYPE " &
          "FROM main.sqlite_master m JOIN pragma_index_list(m.name) il WHERE m.type = 'table' AND il.origin IN ('pk', 'u') AND m.name NOT GLOB 'ss_*';" &
          "CREATE TEMP VIEW ss_is_KEY_COLUMN_USAGE AS SELECT 'dbo' AS CONSTRAINT_SCHEMA, CASE il.origin WHEN 'pk' THEN 'PK_' || m.name ELSE il.name END COLLATE ss_ci AS CONSTRAINT_NAME, " &
          "'dbo' AS TABLE_SCHEMA, m.name COLLATE ss_ci AS TABLE_NAME, ii.name COLLATE ss_ci AS COLUMN_NAME, ii.seqno + 1 AS ORDINAL_POSITION " &
          "FROM main.sqlite_master m JOIN pragma_index_list(m.name) il JOIN pragma_index_info(il.name) ii WHERE m.type = 'table' AND il.origin IN ('pk', 'u') AND m.name NOT GLOB 'ss_*';" &
          "CREATE TEMP VIEW ss_is_PARAMETERS AS SELECT 'dbo' AS SPECIFIC_SCHEMA, proc AS SPECIFIC_NAME, ordinal AS ORDINAL_POSITION, name AS PARAMETER_NAME, mode AS PARAMETER_MODE, " &
          "type AS DATA_TYPE, maxlen AS CHARACTER_MAXIMUM_LENGTH FROM ss_procparams")
    End Sub

    ''' <summary>Creates the stand-in's own catalog tables in a database file.</summary>
    Friend Shared Sub Prepare(dbFile As String)
        Using c As New SqliteConnection("Data Source=" & dbFile & ";Version=3")
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL;" &
                    "CREATE TABLE IF NOT EXISTS ss_procs(name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT);" &
                    "CREATE TABLE IF NOT EXISTS ss_procparams(proc TEXT COLLATE NOCASE, ordinal ss_int, name ss_nvarchar(128), mode ss_nvarchar(10), type ss_nvarchar(128), maxlen ss_int);" &
                    "CREATE TABLE IF NOT EXISTS ss_identity(tbl TEXT PRIMARY KEY COLLATE NOCASE, col TEXT, seed INTEGER, incr INTEGER, last INTEGER)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Sub Finish()
        Conn.Dispose()
    End Sub

#Region "SQLite access"
    ''' <summary>Runs SQL with positional parameters @p0, @p1, ...; returns the changed row count.</summary>
    Friend Function Exec(sql As String, ParamArray ps As Object()) As Integer
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            For k = 0 To ps.Length - 1 : c.Parameters.Add(New SqliteParameter("@p" & k, ps(k))) : Next
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Friend Function Scalar(sql As String, ParamArray ps As Object()) As Object
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            For k = 0 To ps.Length - 1 : c.Parameters.Add(New SqliteParameter("@p" & k, ps(k))) : Next
            Using r = c.ExecuteReader()
                Return If(r.Read(), r.GetValue(0), DBNull.Value)
            End Using
        End Using
    End Function

    ''' <summary>A command over rewritten SQL with the variables it names bound.</summary>
    Private Function Cmd(sql As String, used As IEnumerable(Of String)) As SqliteCommand
        Dim c = Conn.CreateCommand()
        c.CommandText = sql
        For Each n In used
            Dim v As Object
            Select Case n
                Case "@ss_rowcount" : v = _rowCount
                Case "@ss_identity" : v = _ident
                Case Else : v = GetVar(n).Value
            End Select
            c.Parameters.Add(New SqliteParameter(n, v))
        Next
        Return c
    End Function

    ''' <summary>The value of a T-SQL expression.</summary>
    Private Function Eval(expr As List(Of Tok)) As Object
        If expr.Count = 1 AndAlso expr(0).Kind <> TK.Var AndAlso expr(0).Kind <> TK.Name AndAlso Not (expr(0).Kind = TK.Word AndAlso Not expr(0).IsW("NULL")) Then Return Literal(expr(0))
        Dim t As New List(Of Tok) From {WordTok("SELECT")}
        t.AddRange(expr)
        Dim used As New HashSet(Of String), sql = Rewriter.Sql(t, Me, used)
        Using c = Cmd(sql, used), r = c.ExecuteReader()
            Return If(r.Read(), r.GetValue(0), DBNull.Value)
        End Using
    End Function

    Private Function Truth(cond As List(Of Tok)) As Boolean
        Dim t As New List(Of Tok) From {WordTok("CASE"), WordTok("WHEN")}
        t.AddRange(cond)
        t.AddRange({WordTok("THEN"), New Tok With {.Kind = TK.Num, .Text = "1"}, WordTok("ELSE"), New Tok With {.Kind = TK.Num, .Text = "0"}, WordTok("END")})
        Return ToLng(Eval(t)) = 1
    End Function
#End Region

#Region "Variables"
    Friend Function VarType(name As String) As SqlType
        Dim v As SqlVar = Nothing
        Return If(_vars.TryGetValue(name, v), If(v.Type, SqlType.Parse(If(TypeOf v.Value Is String, "nvarchar(max)", ""))), Nothing)
    End Function

    Private Function GetVar(name As String) As SqlVar
        Dim v As SqlVar = Nothing
        If _vars.TryGetValue(name, v) Then Return v
        Throw New SqlError(137, $"Must declare the scalar variable ""{name}"".")
    End Function

    Private Sub Assign(name As String, value As Object)
        Dim v = GetVar(name)
        v.Value = Coerce(value, v.Type)
    End Sub

    Private Sub DeclareVars(t As List(Of Tok))
        For Each p In Split(t, 1, t.Count)
            Dim j = If(p(1).IsW("AS"), 2, 1), eq = p.FindIndex(Function(x) x.IsSym("="))
            If p(j).IsW("TABLE", "CURSOR") Then Throw New SqlError(50000, "The stand-in has no table variables or cursors.")
            Dim v As New SqlVar With {.Type = SqlType.Parse(TypeText(p, j, If(eq < 0, p.Count, eq)))}
            ' Declaring a name again silently replaces the variable, whereas SQL Server rejects a
            ' second declaration of a variable in the same batch.
            _vars(p(0).Text) = v
            If eq > 0 Then v.Value = Coerce(Eval(p.GetRange(eq + 1, p.Count - eq - 1)), v.Type)
        Next
    End Sub

    Private Sub SetStmt(t As List(Of Tok))
        ' Only NOCOUNT is acted on. Any other SET option, such as XACT_ABORT or ANSI_NULLS, is
        ' accepted and has no effect, unlike SQL Server.
        If t(1).Kind = TK.Word Then
            If t(1).IsW("NOCOUNT") Then NoCount = t(2).IsW("ON")
            Return
        End If
        Dim expr = t.GetRange(3, t.Count - 3)
        If t(2).Text <> "=" Then
            expr.Insert(0, SymTok("(")) : expr.Add(SymTok(")"))
            expr.InsertRange(0, {t(1), SymTok(t(2).Text.Substring(0, 1))})
        End If
        Assign(t(1).Text, Eval(expr))
    End Sub
#End Region

#Region "Statements"
    ''' <summary>Runs a SQL batch from the client and ends the response.</summary>
    Friend Sub Batch(sql As String)
        _cols.Clear()
        Try
            ' Variables are not cleared here. In SQL Server they last for one batch, but here a
            ' variable declared in one batch stays visible in later ones until Reset.
            RunList(Parser.Parse(sql))
            Out.Done(&HFD, 0, 0, 0)
        Catch ex As ReturnSignal
            Out.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ' Any error ends the rest of the batch here, whereas SQL Server goes on with the next
            ' statement after many statement-level errors such as a constraint violation.
            Fail(ex, &HFD)
        End Try
    End Sub

    ''' <summary>Runs a batch of a start-up script; errors are thrown.</summary>
    Friend Sub Script(sql As String)
        RunList(Parser.Parse(sql))
    End Sub

    Private Sub Fail(ex As Exception, token As Byte)
        Dim n = 50000, msg = ex.Message
        While TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing : ex = ex.InnerException : msg = ex.Message : End While
        If TypeOf ex Is SqlError Then
            n = DirectCast(ex, SqlError).Number
        ElseIf TypeOf ex Is SqliteException AndAlso Text.RegularExpressions.Regex.IsMatch(msg, "\[\d+\] ") Then
            Dim m = Text.RegularExpressions.Regex.Match(msg, "\[(\d+)\] ([^\r\n]*)")
            n = CInt(m.Groups(1).Value) : msg = m.Groups(2).Value
        ElseIf TypeOf ex Is SqliteException Then
            Dim m = Text.RegularExpressions.Regex.Match(msg, "(UNIQUE constraint failed|no such table|no such column|NOT NULL constraint failed|already exists)[: ]*(\S*)")
            Select Case m.Groups(1).Value
                ' Every SQLite uniqueness failure becomes error 2627 in primary-key wording, with
                ' SQLite's table.column text as the object name. SQL Server words UNIQUE KEY
                ' violations differently and reports unique-index violations as 2601.
                Case "UNIQUE constraint failed" : n = 2627 : msg = $"Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object '{m.Groups(2).Value}'."
                Case "no such table" : n = 208 : msg = $"Invalid object name '{m.Groups(2).Value}'."
                Case "no such column" : n = 207 : msg = $"Invalid column name '{m.Groups(2).Value}'."
                Case "NOT NULL constraint failed" : n = 515 : msg = $"Cannot insert the value NULL into column '{m.Groups(2).Value}'; column does not allow nulls."
                Case "already exists" : n = 2714 : msg = "There is already an object with this name in the database. " & msg
            End Select
        End If
        Out.Err(n, msg)
        Out.Done(token, &H2, 0, 0)
    End Sub

    Private Sub RunList(l As List(Of Stmt))
        For Each s In l : Run(s) : Next
    End Sub

    Private Sub Run(s As Stmt)
        Select Case s.Kind
            Case "BLOCK" : RunList(s.Body)
            Case "IF"
                If Truth(s.T) Then
                    Run(s.A)
                ElseIf s.B IsNot Nothing Then
                    Run(s.B)
                End If
            Case "DECLARE" : DeclareVars(s.T)
            Case "SET" : SetStmt(s.T)
            Case "EXEC", "EXECUTE" : ExecStmt(s.T)
            Case "CREATEPROC", "ALTERPROC" : CreateProc(s.Text, s.Kind = "ALTERPROC")
            Case "CREATE", "ALTER", "DROP", "TRUNCATE" : Ddl(s.T)
            Case "BEGINTRAN" : BeginTran()
            Case "COMMIT" : CommitTran()
            Case "ROLLBACK" : RollbackTran()
            Case "RETURN" : Throw New ReturnSignal With {.Status = If(s.T.Count > 1, CInt(ToLng(Eval(s.T.GetRange(1, s.T.Count - 1)))), 0)}
            ' PRINT sends no informational message and USE switches no database here, unlike SQL
            ' Server.
            Case "PRINT", "GO", "USE"
            ' Only the message argument is read: severity and state are ignored, and every
            ' RAISERROR ends the batch as error 50000. In SQL Server a severity of 10 or less only
            ' sends an informational message.
            Case "RAISERROR" : Throw New SqlError(50000, ToStr(Eval(Split(s.T, 2, s.T.Count - 1)(0))))
            Case "SELECT", "INSERT", "UPDATE", "DELETE" : RunSql(s.T)
            Case Else : Throw New SqlError(50000, $"The stand-in does not run {s.Kind} statements.")
        End Select
    End Sub

    Private Sub Done(curCmd As Integer, count As Long)
        Out.Done(If(_depth > 0, &HFF, &HFD), &H1 Or If(NoCount, 0, &H10), curCmd, count)
    End Sub

    Private Sub RunSql(t As List(Of Tok))
        Dim first = t(0).Up()
        If first = "SELECT" Then
            Dim s = SelInfo.Parse(t)
            If s.Into IsNot Nothing Then
                SelectInto(s)
            Else
                Query(s)
            End If
            Return
        End If
        If first = "UPDATE" Then t = Rewriter.UpdateFrom(t)
        Dim used As New HashSet(Of String), sql = Rewriter.Sql(t, Me, used), n As Integer
        Using c = Cmd(sql, used)
            n = c.ExecuteNonQuery()
        End Using
        _rowCount = n
        If first = "INSERT" AndAlso n > 0 Then
            Dim k = If(t(1).IsW("INTO"), 2, 1), tbl = ReadName(t, k), col = IdentityCol(tbl)
            If col IsNot Nothing Then _ident = Scalar($"SELECT {QuoteName(col)} FROM {QuoteName(tbl)} WHERE rowid = last_insert_rowid()")
        End If
        Done(If(first = "INSERT", &HC3, If(first = "DELETE", &HC4, &HC5)), n)
    End Sub

    ''' <summary>A SELECT: sends its rows with SQL Server column types, or assigns SELECT @v = ... .</summary>
    Private Sub Query(s As SelInfo)
        Dim rw As New Rewriter(s.Build(), Me), sql = rw.Sql(), rows As New List(Of Object())
        Dim names As String(), decls As String()
        Using c = Cmd(sql, rw.Used), r = c.ExecuteReader()
            Dim n = r.FieldCount
            names = Enumerable.Range(0, n).Select(Function(i) r.GetName(i)).ToArray()
            decls = Enumerable.Range(0, n).Select(Function(i) r.GetDataTypeName(i)).ToArray()
            While r.Read()
                Dim a(n - 1) As Object
                For i = 0 To n - 1 : a(i) = r.GetValue(i) : Next
                rows.Add(a)
            End While
        End Using
        _rowCount = rows.Count
        If s.Vars.Count > 0 Then
            If rows.Count > 0 Then
                For i = 0 To s.Vars.Count - 1 : Assign(s.Vars(i), rows(rows.Count - 1)(i)) : Next
            End If
            Return
        End If
        Dim types = Enumerable.Range(0, names.Length).Select(Function(i) ResultType(decls(i), If(Not s.Star AndAlso s.Items.Count = names.Length, s.Items(i), Nothing), rw, rows, i)).ToArray()
        Dim o As New TdsOut()
        o.ColMeta(types, names)
        For Each row In rows : o.Row(types, row) : Next
        Out.Raw(o.Bytes())
        Done(&HC1, rows.Count)
    End Sub

    Private Shared Function ResultType(decl As String, item As List(Of Tok), rw As Rewriter, rows As List(Of Object()), i As Integer) As SqlType
        Dim d = If(decl, "").ToLowerInvariant()
        If d.StartsWith("ss_") OrElse d = "text" OrElse d = "int" OrElse d = "integer" Then Return SqlType.Parse(d)
        Dim t = If(item Is Nothing, Nothing, rw.Infer(item, 0, item.Count))
        If t IsNot Nothing Then Return t
        ' With no declared or inferred type, the column type comes from the values rather than the
        ' expression, unlike SQL Server. A value 1.25 gives decimal(38,2), a whole number beyond
        ' Integer.MaxValue gives bigint, and strings give nvarchar(max).
        Dim kind = 0, big = False, scale = 0
        For Each r In rows
            Dim v = r(i)
            If TypeOf v Is Long Then
                kind = Math.Max(kind, 1) : big = big OrElse Math.Abs(CLng(v)) > Integer.MaxValue
            ElseIf TypeOf v Is Double Then
                kind = Math.Max(kind, 2)
                Dim txt = CDec(CDbl(v)).ToString(Inv)
                If txt.Contains(".") Then scale = Math.Max(scale, Math.Min(10, txt.Length - txt.IndexOf("."c) - 1))
            ElseIf TypeOf v Is String Then
                kind = Math.Max(kind, 3)
            ElseIf TypeOf v Is Byte() Then
                kind = 4
            End If
        Next
        Return SqlType.Parse({If(big, "bigint", "int"), If(big, "bigint", "int"), $"decimal(38,{scale})", "nvarchar(max)", "varbinary(max)"}(kind))
    End Function

    ''' <summary>SELECT ... INTO t: creates t with the result's column types, then fills it.</summary>
    Private Sub SelectInto(s As SelInfo)
        Dim target = s.Into
        s.Into = Nothing
        Dim rw As New Rewriter(s.Build(), Me), sql = rw.Sql(), defs As New List(Of String)
        Using c = Cmd(sql, rw.Used), r = c.ExecuteReader()
            For i = 0 To r.FieldCount - 1
                Dim ty = ResultType(r.GetDataTypeName(i), If(s.Star, Nothing, s.Items(i)), rw, New List(Of Object()), i)
                defs.Add(QuoteName(r.GetName(i)) & " " & ColDecl(ty))
            Next
        End Using
        Exec($"CREATE {If(target.StartsWith("#"), "TEMP ", "")}TABLE {QuoteName(target)} ({String.Join(", ", defs)})")
        BuildTriggers(target)
        Using c = Cmd($"INSERT INTO {QuoteName(target)} {sql}", rw.Used)
            _rowCount = c.ExecuteNonQuery()
        End Using
        Done(&HC3, _rowCount)
    End Sub
#End Region

#Region "EXEC, procedures, RPC"
    Private Sub ExecStmt(t As List(Of Tok))
        Dim i = 1, ret As String = Nothing
        If t(i).Kind = TK.Var AndAlso t(i + 1).IsSym("=") Then ret = t(i).Text : i += 2
        If t(i).IsSym("(") Then
            Dim text = ToStr(Eval(t.GetRange(i + 1, Close(t, i) - i - 1))), saved = _vars
            _vars = New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
            Try
                RunList(Parser.Parse(text))
            Finally
                _vars = saved
            End Try
            Return
        End If
        Dim name = ReadName(t, i), args As New List(Of Arg)
        For Each p In Split(t, i, t.Count)
            Dim a As New Arg, j = 0, e = p.Count
            If p.Count > 2 AndAlso p(0).Kind = TK.Var AndAlso p(1).IsSym("=") Then a.Name = p(0).Text : j = 2
            If p(e - 1).IsW("OUTPUT", "OUT") Then a.Output = True : e -= 1
            Dim v = p.GetRange(j, e - j)
            If v.Count = 1 AndAlso v(0).IsW("DEFAULT") Then
                a.IsDefault = True
            ElseIf v.Count = 1 AndAlso v(0).Kind = TK.Var AndAlso Not v(0).Text.StartsWith("@@") Then
                a.Target = v(0).Text : a.Value = GetVar(v(0).Text).Value
            Else
                a.Value = Eval(v)
            End If
            args.Add(a)
        Next
        Dim outs As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
        Dim status = CallAny(name, args, outs)
        For Each a In args
            If a.Output AndAlso a.Target IsNot Nothing AndAlso a.Name IsNot Nothing AndAlso outs.ContainsKey(a.Name) Then Assign(a.Target, outs(a.Name).Value)
        Next
        If ret IsNot Nothing Then Assign(ret, CLng(status))
    End Sub

    ''' <summary>An RPC request: sp_executesql or a stored procedure by name; sends the return status,
    ''' the output parameters and DONEPROC.</summary>
    Friend Sub Rpc(name As String, args As List(Of Arg))
        _cols.Clear()
        Try
            Dim outs As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
            Dim status = CallAny(name, args, outs)
            Out.ReturnStatus(status)
            For k = 0 To args.Count - 1
                Dim v As SqlVar = Nothing
                If args(k).Output AndAlso args(k).Name IsNot Nothing AndAlso outs.TryGetValue(args(k).Name, v) Then Out.ReturnValue(k, args(k).Name, v.Type, v.Value)
            Next
            Out.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            Fail(ex, &HFE)
        End Try
    End Sub

    Private Function CallAny(name As String, args As List(Of Arg), outs As Dictionary(Of String, SqlVar)) As Integer
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim decl = If(args.Count > 1, ParseParams(Tok.Lex(ToStr(args(1).Value)), 0), New List(Of ProcParam))
            Return Invoke(New Proc With {.Params = decl, .Body = Parser.Parse(ToStr(args(0).Value))}, name, args.Skip(2).ToList(), outs)
        End If
        Return Invoke(GetProc(name), name, args, outs)
    End Function

    ''' <summary>Runs a procedure in its own variable scope with the arguments bound to its parameters.</summary>
    Private Function Invoke(p As Proc, name As String, args As List(Of Arg), outs As Dictionary(Of String, SqlVar)) As Integer
        Dim scope As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
        For Each a In args
            If a.Name IsNot Nothing AndAlso Not p.Params.Any(Function(x) x.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(8145, $"{a.Name} is not a parameter for procedure {name}.")
            End If
        Next
        ' Only the procedure's parameters are walked, so surplus positional arguments are ignored,
        ' whereas SQL Server raises error 8144 for too many arguments.
        For k = 0 To p.Params.Count - 1
            Dim pp = p.Params(k)
            Dim a = args.FirstOrDefault(Function(x) pp.Name.Equals(x.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso k < args.Count AndAlso args(k).Name Is Nothing Then a = args(k) : a.Name = pp.Name
            Dim v As Object
            If a IsNot Nothing AndAlso Not a.IsDefault Then
                v = a.Value
            ElseIf pp.HasDef Then
                v = pp.Def
            ElseIf name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                v = DBNull.Value
            Else
                Throw New SqlError(201, $"Procedure or function '{name}' expects parameter '{pp.Name}', which was not supplied.")
            End If
            scope(pp.Name) = New SqlVar With {.Type = pp.Type, .Value = Coerce(v, pp.Type)}
        Next
        Dim saved = _vars, savedNoCount = NoCount
        _vars = scope : _depth += 1
        Try
            RunList(p.Body)
            Return 0
        Catch r As ReturnSignal
            Return r.Status
        Finally
            _vars = saved : _depth -= 1 : NoCount = savedNoCount
            For Each pp In p.Params
                If pp.Output Then outs(pp.Name) = scope(pp.Name)
            Next
        End Try
    End Function

    Private Function GetProc(name As String) As Proc
        Dim body = Scalar("SELECT body FROM ss_procs WHERE name = @p0", name)
        If IsNull(body) Then Throw New SqlError(2812, $"Could not find stored procedure '{name}'.")
        SyncLock Procs
            Dim p As Proc = Nothing
            If Not Procs.TryGetValue(CStr(body), p) Then
                p = ParseProc(CStr(body), Nothing)
                Procs(CStr(body)) = p
            End If
            Return p
        End SyncLock
    End Function

    ''' <summary>CREATE PROCEDURE name [(] @p type [= default] [OUTPUT], ... [)] AS body.</summary>
    Private Shared Function ParseProc(text As String, ByRef name As String) As Proc
        Dim t = Tok.Lex(text), i = 2
        name = ReadName(t, i)
        Dim ps = ParseParams(t, i)
        While i < t.Count AndAlso Not t(i).IsW("AS") : i += 1 : End While
        Return New Proc With {.Params = ps, .Body = Parser.Parse(text, t, i + 1)}
    End Function

    Private Shared Function ParseParams(t As List(Of Tok), ByRef i As Integer) As List(Of ProcParam)
        Dim l As New List(Of ProcParam), paren = i < t.Count AndAlso t(i).IsSym("(")
        If paren Then i += 1
        While i < t.Count AndAlso t(i).Kind = TK.Var
            Dim p As New ProcParam With {.Name = t(i).Text}
            i += 1
            If t(i).IsW("AS") Then i += 1
            Dim st = i
            While i < t.Count AndAlso t(i).IsName AndAlso Not t(i).IsW("OUTPUT", "OUT", "READONLY", "AS", "WITH", "VARYING") : i += 1 : End While
            If i < t.Count AndAlso t(i).IsSym("(") Then i = Close(t, i) + 1
            p.Type = SqlType.Parse(TypeText(t, st, i))
            If i < t.Count AndAlso t(i).IsSym("=") Then
                Dim neg = t(i + 1).IsSym("-")
                i += If(neg, 2, 1)
                p.HasDef = True : p.Def = Literal(t(i), neg) : i += 1
            End If
            While i < t.Count AndAlso t(i).IsW("OUTPUT", "OUT", "READONLY", "VARYING")
                If t(i).IsW("OUTPUT", "OUT") Then p.Output = True
                i += 1
            End While
            l.Add(p)
            If i < t.Count AndAlso t(i).IsSym(",") Then i += 1
        End While
        If paren AndAlso i < t.Count AndAlso t(i).IsSym(")") Then i += 1
        Return l
    End Function

    Private Sub CreateProc(text As String, alter As Boolean)
        Dim name As String = Nothing, p = ParseProc(text, name)
        ' Only stored procedures are checked, so a table of the same name does not block CREATE
        ' PROCEDURE here as it would in SQL Server.
        If Not alter AndAlso ToLng(Scalar("SELECT count(*) FROM ss_procs WHERE name = @p0", name)) > 0 Then
            Throw New SqlError(2714, $"There is already an object named '{name}' in the database.")
        End If
        Exec("INSERT OR REPLACE INTO ss_procs(name, body) VALUES (@p0, @p1)", name, text)
        Exec("DELETE FROM ss_procparams WHERE proc = @p0", name)
        For k = 0 To p.Params.Count - 1
            Dim pp = p.Params(k)
            Exec("INSERT INTO ss_procparams VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", name, k + 1, pp.Name, If(pp.Output, "INOUT", "IN"), pp.Type.Name,
              If(pp.Type.IsText AndAlso pp.Type.Len <> 0, CObj(pp.Type.Len), DBNull.Value))
        Next
    End Sub
#End Region

#Region "Transactions"
    Private Sub BeginTran()
        If _tranCount = 0 Then
            ' BEGIN IMMEDIATE takes SQLite's write lock on the whole database at once. Another
            ' session's transaction therefore waits, up to the 30-second busy timeout, where SQL
            ' Server would lock only what is touched.
            Exec("BEGIN IMMEDIATE")
            _tranId = BitConverter.GetBytes(Interlocked.Increment(_nextTran))
            Out.Env(8, TdsOut.BBytes(_tranId), {0})
        End If
        _tranCount += 1
    End Sub

    Private Sub CommitTran()
        If _tranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        _tranCount -= 1
        If _tranCount = 0 Then Exec("COMMIT") : Out.Env(9, {0}, TdsOut.BBytes(_tranId))
    End Sub

    Private Sub RollbackTran()
        If _tranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        ' No savepoint name reaches this method, so ROLLBACK always undoes the whole transaction,
        ' unlike SQL Server's ROLLBACK TRANSACTION to a named savepoint.
        _tranCount = 0
        Exec("ROLLBACK")
        Out.Env(10, {0}, TdsOut.BBytes(_tranId))
    End Sub

    ''' <summary>A transaction-manager request: 5 begin, 7 commit, 8 rollback (optionally beginning anew).</summary>
    Friend Sub Tm(kind As Integer, beginAfter As Boolean)
        Try
            Select Case kind
                Case 5 : BeginTran()
                Case 7 : If _tranCount > 0 Then _tranCount = 1 : CommitTran()
                Case 8 : If _tranCount > 0 Then RollbackTran()
                Case Else : Throw New SqlError(50000, "The stand-in has no distributed transactions.")
            End Select
            If beginAfter Then BeginTran()
            Out.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Fail(ex, &HFD)
        End Try
    End Sub

    ''' <summary>A pooled connection taken again: its transaction (unless kept), temporary tables and settings go.</summary>
    Friend Sub Reset(keepTran As Boolean)
        If _tranCount > 0 AndAlso Not keepTran Then _tranCount = 0 : Exec("ROLLBACK")
        Dim temps As New List(Of String)
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT name FROM temp.sqlite_master WHERE type = 'table' AND name NOT GLOB 'ss_*'"
            Using r = c.ExecuteReader()
                While r.Read() : temps.Add(r.GetString(0)) : End While
            End Using
        End Using
        For Each n In temps : Exec("DROP TABLE temp." & QuoteName(n)) : Next
        Exec("DELETE FROM ss_tidentity")
        _vars.Clear() : _cols.Clear()
        NoCount = False : _ident = DBNull.Value
        Out.Env(18, {0}, {0})
    End Sub
#End Region
End Class
