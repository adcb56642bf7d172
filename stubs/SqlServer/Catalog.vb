' Stands in for Microsoft SQL Server: tables, declared types, IDENTITY, rowversion, CHAR(n) padding, DDL.
Imports System.Text

Partial Friend Class Engine
    Private ReadOnly _cols As New Dictionary(Of String, Dictionary(Of String, SqlType))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The columns of a table with their SQL Server types, or Nothing when there is no such table.</summary>
    Friend Function Columns(table As String) As Dictionary(Of String, SqlType)
        Dim d As Dictionary(Of String, SqlType) = Nothing
        If _cols.TryGetValue(table, d) Then Return d
        d = New Dictionary(Of String, SqlType)(StringComparer.OrdinalIgnoreCase)
        Using c = Conn.CreateCommand()
            c.CommandText = "PRAGMA table_info(" & QuoteName(table) & ")"
            Using r = c.ExecuteReader()
                While r.Read() : d(r.GetString(1)) = If(SqlType.Parse(r.GetString(2)), SqlType.Parse("nvarchar(max)")) : End While
            End Using
        End Using
        If d.Count = 0 Then d = Nothing
        _cols(table) = d
        Return d
    End Function

    Private Shared Function IdentTable(table As String) As String
        Return If(table.StartsWith("#"), "ss_tidentity", "ss_identity")
    End Function

    Private Function IdentityCol(table As String) As String
        Dim c = Scalar($"SELECT col FROM {IdentTable(table)} WHERE tbl = @p0", table)
        Return If(IsNull(c), Nothing, CStr(c))
    End Function

    ''' <summary>The SQLite declaration of a column of a SQL Server type: the type is kept as "ss_type"
    ''' (read back for column metadata); character columns compare like SQL Server.</summary>
    Private Shared Function ColDecl(t As SqlType) As String
        Return "ss_" & t.Decl().Replace("(max)", "(-1)") & If(t.IsText, " COLLATE ss_ci", "")
    End Function

    ''' <summary>Triggers that give new rows their IDENTITY value and keep CHAR(n) padded, dates in one
    ''' form, decimals at their scale and rowversion columns rising.</summary>
    Private Sub BuildTriggers(table As String)
        _cols.Remove(table)
        Dim sets As New List(Of String), tn = Lit(table), idt = IdentTable(table), tmp = If(table.StartsWith("#"), "TEMP ", "")
        For Each kv In Columns(table)
            Select Case kv.Value.Name
                Case "char", "nchar", "datetime", "smalldatetime", "date", "datetime2", "decimal", "numeric", "money", "smallmoney", "bit"
                    sets.Add($"{QuoteName(kv.Key)} = ss_cast({QuoteName(kv.Key)}, {Lit(kv.Value.Decl())})")
                Case "timestamp" : sets.Add($"{QuoteName(kv.Key)} = ss_rowversion()")
            End Select
        Next
        Exec($"DROP TRIGGER IF EXISTS {QuoteName("ss_i_" & table)}; DROP TRIGGER IF EXISTS {QuoteName("ss_u_" & table)}")
        Dim ident = IdentityCol(table), ins As New List(Of String)(sets), body = ""
        If ident IsNot Nothing Then
            Dim nc = "NEW." & QuoteName(ident)
            body = $"UPDATE {idt} SET last = CASE WHEN {nc} IS NULL THEN last + incr ELSE max(last, {nc}) END WHERE tbl = {tn}; "
            ins.Insert(0, $"{QuoteName(ident)} = coalesce({nc}, (SELECT last FROM {idt} WHERE tbl = {tn}))")
        End If
        If ins.Count > 0 Then Exec($"CREATE {tmp}TRIGGER {QuoteName("ss_i_" & table)} AFTER INSERT ON {QuoteName(table)} BEGIN {body}UPDATE {QuoteName(table)} SET {String.Join(", ", ins)} WHERE rowid = NEW.rowid; END")
        If sets.Count > 0 Then Exec($"CREATE {tmp}TRIGGER {QuoteName("ss_u_" & table)} AFTER UPDATE ON {QuoteName(table)} BEGIN UPDATE {QuoteName(table)} SET {String.Join(", ", sets)} WHERE rowid = NEW.rowid; END")
    End Sub

    Private Sub Ddl(t As List(Of Tok))
        Dim i = 2
        _cols.Clear()
        Select Case t(0).Up() & " " & t(1).Up()
            Case "CREATE TABLE" : CreateTable(t)
            Case "CREATE INDEX", "CREATE UNIQUE", "CREATE CLUSTERED", "CREATE NONCLUSTERED"
                While Not t(i - 1).IsW("INDEX") : i += 1 : End While
                Dim ix = ReadName(t, i)
                i += 1
                Dim tb = ReadName(t, i)
                ' The index is created as table_index. CLUSTERED or NONCLUSTERED and anything
                ' after the column list, such as INCLUDE or a WHERE filter, are not carried over,
                ' unlike SQL Server.
                Exec($"CREATE {If(t(1).IsW("UNIQUE"), "UNIQUE ", "")}INDEX {QuoteName(tb & "_" & ix)} ON {QuoteName(tb)} ({ColList(t, i)})")
            Case "ALTER TABLE"
                Dim tb = ReadName(t, i)
                If t(i).IsW("ADD") Then
                    For Each p In Split(t, i + 1, t.Count)
                        If p(0).IsW("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then Throw New SqlError(50000, "The stand-in cannot add constraints to an existing table; declare them in CREATE TABLE.")
                        Exec($"ALTER TABLE {QuoteName(tb)} ADD COLUMN {ColumnDef(p, Nothing, 0, 0, New List(Of String))}")
                    Next
                ElseIf t(i).IsW("DROP") Then
                    For Each p In Split(t, If(t(i + 1).IsW("COLUMN"), i + 2, i + 1), t.Count)
                        Exec($"ALTER TABLE {QuoteName(tb)} DROP COLUMN {QuoteName(p(0).Text)}")
                    Next
                Else
                    Throw New SqlError(50000, "The stand-in only runs ALTER TABLE ... ADD / DROP COLUMN.")
                End If
                BuildTriggers(tb)
            Case "DROP TABLE"
                Dim ifx = t(i).IsW("IF")
                If ifx Then i += 2
                For Each p In Split(t, i, t.Count)
                    Dim k = 0, tb = ReadName(p, k)
                    Exec($"DROP TABLE {If(ifx, "IF EXISTS ", "")}{QuoteName(tb)}")
                    Exec($"DELETE FROM {IdentTable(tb)} WHERE tbl = @p0", tb)
                Next
            Case "DROP PROC", "DROP PROCEDURE"
                Dim ifx = t(i).IsW("IF")
                If ifx Then i += 2
                For Each p In Split(t, i, t.Count)
                    Dim k = 0, pn = ReadName(p, k)
                    If Exec("DELETE FROM ss_procs WHERE name = @p0", pn) = 0 AndAlso Not ifx Then Throw New SqlError(3701, $"Cannot drop the procedure '{pn}', because it does not exist or you do not have permission.")
                    Exec("DELETE FROM ss_procparams WHERE proc = @p0", pn)
                Next
            Case "DROP INDEX"
                Dim ix = ReadName(t, i), tb = ""
                If i < t.Count AndAlso t(i).IsW("ON") Then i += 1 : tb = ReadName(t, i) Else tb = t(i - 3).Text
                Exec($"DROP INDEX {QuoteName(tb & "_" & ix)}")
            Case "TRUNCATE TABLE"
                Dim tb = ReadName(t, i)
                Exec($"DELETE FROM {QuoteName(tb)}")
                Exec($"UPDATE {IdentTable(tb)} SET last = seed - incr WHERE tbl = @p0", tb)
            Case Else
                Throw New SqlError(50000, $"The stand-in does not run {t(0).Text} {t(1).Text}.")
        End Select
        _cols.Clear()
    End Sub

    ''' <summary>The column names of "(a ASC, [b] DESC)" at i, quoted for SQLite.</summary>
    Private Shared Function ColList(t As List(Of Tok), i As Integer) As String
        Return String.Join(", ", t.GetRange(i + 1, Close(t, i) - i - 1).Where(Function(x) x.IsName AndAlso Not x.IsW("ASC", "DESC")).Select(Function(x) QuoteName(x.Text)))
    End Function

    Private Sub CreateTable(t As List(Of Tok))
        Dim i = 2, name = ReadName(t, i), defs As New List(Of String), ident As String = Nothing, seed = 1L, incr = 1L
        Dim cols As New List(Of String)
        For Each p In Split(t, i + 1, Close(t, i))
            ' A constraint's own name is dropped; the information-schema views here report a
            ' primary key as PK_ followed by the table name, not the name given.
            If p(0).IsW("CONSTRAINT") Then p = p.GetRange(2, p.Count - 2)
            If p(0).IsW("PRIMARY", "UNIQUE") Then
                defs.Add(If(p(0).IsW("PRIMARY"), "PRIMARY KEY", "UNIQUE") & " (" & ColList(p, p.FindIndex(Function(x) x.IsSym("("))) & ")")
            ElseIf Not p(0).IsW("FOREIGN", "CHECK", "INDEX") Then
                cols.Add(ColumnDef(p, ident, seed, incr, defs))
            End If
        Next
        defs.InsertRange(0, cols)
        Exec($"CREATE {If(name.StartsWith("#"), "TEMP ", "")}TABLE {QuoteName(name)} ({String.Join(", ", defs)})")
        If ident IsNot Nothing Then Exec($"INSERT OR REPLACE INTO {IdentTable(name)} VALUES (@p0, @p1, @p2, @p3, @p4)", name, ident, seed, incr, seed - incr)
        BuildTriggers(name)
    End Sub

    ''' <summary>One column: name, type, IDENTITY(seed, increment), [NOT] NULL, DEFAULT, PRIMARY KEY, UNIQUE;
    ''' a PRIMARY KEY/UNIQUE with a column list written after it (no comma) goes to tableDefs.</summary>
    Private Function ColumnDef(p As List(Of Tok), ByRef ident As String, ByRef seed As Long, ByRef incr As Long, tableDefs As List(Of String)) As String
        Dim j = 2
        If j < p.Count AndAlso p(j).IsSym("(") Then j = Close(p, j) + 1
        Dim sb As New StringBuilder(QuoteName(p(0).Text) & " " & ColDecl(SqlType.Parse(TypeText(p, 1, j)))), notNull = False, isIdent = False
        While j < p.Count
            Dim k = p(j)
            If k.IsW("IDENTITY") Then
                isIdent = True : ident = p(0).Text
                If j + 1 < p.Count AndAlso p(j + 1).IsSym("(") Then
                    Dim a = Split(p, j + 2, Close(p, j + 1))
                    seed = ToLng(Literal(a(0).Last(), a(0)(0).IsSym("-"))) : incr = ToLng(Literal(a(1).Last(), a(1)(0).IsSym("-")))
                    j = Close(p, j + 1)
                End If
            ElseIf k.IsW("NOT") Then
                notNull = True : j += 1
            ElseIf k.IsW("DEFAULT") Then
                Dim e = j + 1
                If p(e).IsSym("-") Then e += 1
                If p(e).IsSym("(") Then e = Close(p, e) Else If e + 1 < p.Count AndAlso p(e + 1).IsSym("(") Then e = Close(p, e + 1)
                sb.Append(" DEFAULT (" & Rewriter.Sql(p.GetRange(j + 1, e - j), Me, New HashSet(Of String)) & ")")
                j = e
            ElseIf k.IsW("PRIMARY", "UNIQUE") Then
                Dim o = j + If(k.IsW("PRIMARY"), 2, 1), what = If(k.IsW("PRIMARY"), " PRIMARY KEY", " UNIQUE")
                If o < p.Count AndAlso p(o).IsW("CLUSTERED", "NONCLUSTERED") Then o += 1
                If o < p.Count AndAlso p(o).IsSym("(") Then
                    tableDefs.Add(what & " (" & ColList(p, o) & ")")
                    j = Close(p, o)
                Else
                    sb.Append(what) : j = o - 1
                End If
            ElseIf k.IsW("CONSTRAINT", "COLLATE") Then
                ' A COLLATE clause is skipped together with its collation name, so every character
                ' column compares the same way whatever collation SQL Server would apply.
                j += 1
            ElseIf k.IsSym("(") Then
                j = Close(p, j)
            End If
            j += 1
        End While
        ' SQL Server never lets IDENTITY and rowversion columns hold NULL, but no NOT NULL is
        ' written for them here; the insert trigger fills them instead.
        If notNull AndAlso Not isIdent AndAlso Not p(1).IsW("TIMESTAMP", "ROWVERSION") Then sb.Append(" NOT NULL")
        Return sb.ToString()
    End Function
End Class
