' Stands in for Microsoft SQL Server: its comparison rules and built-in functions, as SQLite functions.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Friend Module SqliteFns
    Private _done As Boolean

    Friend Sub Register()
        If _done Then Return
        _done = True
        For Each t In GetType(SqliteFns).GetNestedTypes(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
            If t.IsSubclassOf(GetType(SqliteFunction)) Then SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    ''' <summary>A scalar function; an error goes back to SQLite as the statement's error ("[number] message").</summary>
    Public MustInherit Class Fn : Inherits SqliteFunction
        Public NotOverridable Overrides Function Invoke(args As Object()) As Object
            Try
                Return Calc(args)
            Catch ex As Exception
                Return New Exception($"[{If(TypeOf ex Is SqlError, DirectCast(ex, SqlError).Number, 50000)}] {ex.Message}")
            End Try
        End Function
        Protected MustOverride Function Calc(args As Object()) As Object
    End Class

    Private Function StrOrNull(v As Object) As String
        Return If(IsNull(v), Nothing, ToStr(v))
    End Function

    ''' <summary>SQL Server's default collation: case-insensitive, trailing blanks ignored.</summary>
    <SqliteFunction(Name:="ss_ci", FuncType:=FunctionType.Collation)>
    Public Class CiCollation : Inherits SqliteFunction
        Public Overrides Function Compare(a As String, b As String) As Integer
            Return String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), Inv, CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth)
        End Function
    End Class

    ''' <summary>T-SQL LIKE: %, _, [abc], [a-z], [^x], ESCAPE; case-insensitive; trailing blanks of the value ignored.</summary>
    <SqliteFunction(Name:="like", Arguments:=-1)>
    Public Class LikeFn : Inherits Fn
        Private Shared ReadOnly Cache As New Dictionary(Of String, Regex)
        Protected Overrides Function Calc(args As Object()) As Object
            Dim p = StrOrNull(args(0)), v = StrOrNull(args(1))
            If p Is Nothing OrElse v Is Nothing Then Return DBNull.Value
            Dim esc = If(args.Length > 2, StrOrNull(args(2)), Nothing), key = p & ChrW(0) & esc, rx As Regex = Nothing
            SyncLock Cache
                If Not Cache.TryGetValue(key, rx) Then
                    If Cache.Count > 500 Then Cache.Clear()
                    rx = New Regex("^" & Pattern(p, esc) & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                    Cache(key) = rx
                End If
            End SyncLock
            Return If(rx.IsMatch(v) OrElse rx.IsMatch(v.TrimEnd(" "c)), 1L, 0L)
        End Function

        Private Shared Function Pattern(p As String, esc As String) As String
            Dim sb As New StringBuilder(), i = 0
            While i < p.Length
                Dim c = p(i)
                If esc IsNot Nothing AndAlso esc.Length > 0 AndAlso c = esc(0) AndAlso i + 1 < p.Length Then
                    sb.Append(Regex.Escape(p(i + 1).ToString())) : i += 2 : Continue While
                End If
                Dim close = If(c = "["c, p.IndexOf("]"c, i + 2), -1)
                If c = "%"c Then
                    sb.Append(".*")
                ElseIf c = "_"c Then
                    sb.Append(".")
                ElseIf close > i Then
                    Dim body = p.Substring(i + 1, close - i - 1), neg = body.StartsWith("^")
                    If neg Then body = body.Substring(1)
                    sb.Append(If(neg, "[^", "["))
                    For k = 0 To body.Length - 1
                        sb.Append(If(body(k) = "-"c AndAlso k > 0 AndAlso k < body.Length - 1, "-", Regex.Escape(body(k).ToString()).Replace("]", "\]").Replace("-", "\-")))
                    Next
                    sb.Append("]") : i = close
                Else
                    sb.Append(Regex.Escape(c.ToString()))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>CAST/CONVERT and the column coercion done by the table triggers.</summary>
    <SqliteFunction(Name:="ss_cast", Arguments:=2)>
    Public Class CastFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            Return Coerce(args(0), SqlType.Parse(CStr(args(1)), True))
        End Function
    End Class

    <SqliteFunction(Name:="ss_len", Arguments:=1)>
    Public Class LenFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            Return If(IsNull(args(0)), DBNull.Value, CObj(CLng(StrOrNull(args(0)).TrimEnd(" "c).Length)))
        End Function
    End Class

    <SqliteFunction(Name:="ss_left", Arguments:=2)>
    Public Class LeftFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim v = StrOrNull(args(0)), n = CInt(Math.Max(0, ToLng(args(1))))
            Return If(n >= v.Length, v, v.Substring(0, n))
        End Function
    End Class

    <SqliteFunction(Name:="ss_right", Arguments:=2)>
    Public Class RightFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim v = StrOrNull(args(0)), n = CInt(Math.Max(0, ToLng(args(1))))
            Return If(n >= v.Length, v, v.Substring(v.Length - n))
        End Function
    End Class

    <SqliteFunction(Name:="upper", Arguments:=1)>
    Public Class UpperFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            Return If(IsNull(args(0)), DBNull.Value, CObj(StrOrNull(args(0)).ToUpperInvariant()))
        End Function
    End Class

    <SqliteFunction(Name:="lower", Arguments:=1)>
    Public Class LowerFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            Return If(IsNull(args(0)), DBNull.Value, CObj(StrOrNull(args(0)).ToLowerInvariant()))
        End Function
    End Class

    <SqliteFunction(Name:="ss_getdate", Arguments:=0)>
    Public Class GetDateFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            Return DateText(DateTime.Now)
        End Function
    End Class

    ''' <summary>Object names as OBJECT_ID takes them: brackets and schema removed.</summary>
    <SqliteFunction(Name:="ss_objname", Arguments:=1)>
    Public Class ObjNameFn : Inherits Fn
        Protected Overrides Function Calc(args As Object()) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim n = StrOrNull(args(0)).Trim()
            Dim parts = Regex.Matches(n, "\[((?:[^\]]|\]\])*)\]|""([^""]*)""|([^.\[\]""]+)")
            Dim last = parts(parts.Count - 1)
            Return If(last.Groups(1).Success, last.Groups(1).Value.Replace("]]", "]"), If(last.Groups(2).Success, last.Groups(2).Value, last.Groups(3).Value.Trim()))
        End Function
    End Class

    ''' <summary>rowversion: 8 bytes, rising across the server's life.</summary>
    <SqliteFunction(Name:="ss_rowversion", Arguments:=0)>
    Public Class RowVersionFn : Inherits SqliteFunction
        Private Shared _last As Long = DateTime.UtcNow.Ticks
        Public Overrides Function Invoke(args As Object()) As Object
            Dim b = BitConverter.GetBytes(Interlocked.Increment(_last))
            Array.Reverse(b)
            Return b
        End Function
    End Class

    ''' <summary>SUM in decimal arithmetic, so amounts add up exactly as in SQL Server.</summary>
    <SqliteFunction(Name:="sum", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Public Class SumFn : Inherits SqliteFunction
        Private Class Acc
            Public Total As Decimal, Count As Long, AllInt As Boolean = True, Err As Exception
        End Class
        Public Overrides Sub [Step](args As Object(), stepNumber As Integer, ByRef contextData As Object)
            If contextData Is Nothing Then contextData = New Acc()
            If IsNull(args(0)) Then Return
            Dim a = DirectCast(contextData, Acc)
            Try
                a.Total += ToDec(args(0)) : a.Count += 1
            Catch ex As Exception
                a.Err = New Exception("[8114] " & ex.Message)
            End Try
            If Not TypeOf args(0) Is Long Then a.AllInt = False
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            Dim a = TryCast(contextData, Acc)
            If a IsNot Nothing AndAlso a.Err IsNot Nothing Then Return a.Err
            If a Is Nothing OrElse a.Count = 0 Then Return DBNull.Value
            Return If(a.AllInt, CObj(CLng(a.Total)), CDbl(a.Total))
        End Function
    End Class
End Module
