Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Wraps one value: the result of Parse and what a variable bag returns for a name.
''' </summary>
Public Interface iEvalValue
    ReadOnly Property Value As Object
End Interface

''' <summary>An object whose values an expression can name.</summary>
Public Interface iVariableBag
    ''' <summary>The value of a variable, or Nothing when the bag does not know it.</summary>
    Function GetVariable(name As String) As iEvalValue
End Interface

''' <summary>
''' Holds a value, converted once at construction to the type it is given.
''' </summary>
Public Class EvalVariable
    Implements iEvalValue

    Private ReadOnly _value As Object
    Private ReadOnly _type As Type

    ''' <summary>
    ''' Without valueType the type is the value's own (Object for Nothing); with one, a value not
    ''' already of it is converted invariantly, so New EvalVariable("12", GetType(Integer)) holds 12
    ''' as an Integer.
    ''' </summary>
    Public Sub New(value As Object, Optional valueType As Type = Nothing)
        _type = If(valueType, If(value Is Nothing, GetType(Object), value.GetType))
        _value = If(value Is Nothing OrElse _type Is GetType(Object) OrElse _type.IsInstanceOfType(value), value, Convert.ChangeType(value, _type, CultureInfo.InvariantCulture))
    End Sub

    Public ReadOnly Property Value As Object Implements iEvalValue.Value
        Get
            Return _value
        End Get
    End Property
End Class

Public Enum eParserSyntax
    VB_Syntax
    VB
    JS
    CSharp
    basic
    CommandLine
    OpenOffice
    Natural
End Enum

''' <summary>
''' Evaluates an expression over the objects added with AddEnvironmentFunctions. One grammar
''' serves every syntax: numbers, "text" or 'text', True/False, ( ), ^ * / \ Mod % + - &amp;,
''' comparisons (= == &lt;&gt; != &lt; &lt;= &gt; &gt;=), And/AndAlso/&amp;&amp;, Or/OrElse/||,
''' Not/!, and function calls. A leading "=" is ignored. A name is a variable of the most recently
''' added environment (iVariableBag.GetVariable, else a public property or field); a call is a
''' built-in function (IIf, Left, Right, Mid, Len, Trim, UCase, LCase, Abs, Round, Int, Min, Max,
''' Year, Month, Day, Today, Now, Format, CStr, CDec, CDbl, CInt, Val) or a public method of an
''' environment. Names may be dotted to reach members of a value.
''' </summary>
Public Class Evaluator

    ''' <summary>
    ''' Applies only to names looked up in the environments; keywords and built-in functions always
    ''' match ignoring case.
    ''' </summary>
    Private ReadOnly _caseSensitive As Boolean
    Private ReadOnly _environments As New List(Of Object)
    ''' <summary>
    ''' Parse keeps its tokens and position in these fields, so one instance runs one Parse at a
    ''' time.
    ''' </summary>
    Private _tokens As List(Of String)
    Private _pos As Integer

    ''' <summary>All syntaxes share the grammar above.</summary>
    Public Sub New(syntax As eParserSyntax, caseSensitive As Boolean)
        _caseSensitive = caseSensitive
    End Sub

    ''' <summary>
    ''' Nothing is ignored; a later environment is searched before earlier ones, so its names hide
    ''' theirs.
    ''' </summary>
    Public Sub AddEnvironmentFunctions(environment As Object)
        If environment IsNot Nothing Then _environments.Add(environment)
    End Sub

    Public Sub RemoveEnvironmentFunctions(environment As Object)
        _environments.Remove(environment)
    End Sub

    Public Function Parse(expression As String) As iEvalValue
        Dim s As String = If(expression, "").Trim
        ' A leading "=" as in "=A+1" is stripped to "A+1", while "==" stays as an operator.
        If s.StartsWith("=") AndAlso Not s.StartsWith("==") Then s = s.Substring(1)
        ' Tokens are quoted strings (doubled "" allowed inside double quotes), numbers with
        ' optional fraction and exponent, names that may contain dots, two-character operators, or
        ' else any single non-space character; "Order" is one name token, so it is never taken for
        ' Or.
        _tokens = Regex.Matches(s, "\s*(""(?:[^""]|"""")*""|'[^']*'|\d+(?:\.\d+)?(?:[eE][-+]?\d+)?|[A-Za-z_][A-Za-z0-9_.]*|<=|>=|<>|==|!=|&&|\|\||\S)").
            Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        _pos = 0
        ' Precedence from lowest: Or, And, Not, comparisons, &, + and -, * / \ Mod, unary sign,
        ' then ^.
        Dim result As Object = ParseOr()
        If _pos < _tokens.Count Then Throw New SyntaxErrorException(String.Format("Unexpected '{0}' in expression {1}", _tokens(_pos), s))
        Return New EvalVariable(result)
    End Function

    Private Function Peek() As String
        Return If(_pos < _tokens.Count, _tokens(_pos), "")
    End Function

    ''' <summary>
    ''' Returns the spelling from ops, not the token, so "or" and "OR" both come back as "Or";
    ''' Nothing when the token matches none.
    ''' </summary>
    Private Function Accept(ParamArray ops() As String) As String
        Dim t As String = Peek()
        For Each op In ops
            If String.Equals(t, op, StringComparison.OrdinalIgnoreCase) Then _pos += 1 : Return op
        Next
        Return Nothing
    End Function

    Private Function ParseOr() As Object
        Dim a As Object = ParseAnd()
        While Accept("Or", "OrElse", "||") IsNot Nothing
            Dim b As Object = ParseAnd()
            ' Both sides are already evaluated here, so a function call on the right runs even
            ' when the left side is True.
            a = CBool(a) OrElse CBool(b)
        End While
        Return a
    End Function

    Private Function ParseAnd() As Object
        Dim a As Object = ParseNot()
        While Accept("And", "AndAlso", "&&") IsNot Nothing
            Dim b As Object = ParseNot()
            a = CBool(a) AndAlso CBool(b)
        End While
        Return a
    End Function

    Private Function ParseNot() As Object
        If Accept("Not", "!") IsNot Nothing Then Return Not CBool(ParseNot())
        Return ParseCompare()
    End Function

    Private Function ParseCompare() As Object
        Dim a As Object = ParseConcat()
        Do
            Dim op As String = Accept("=", "==", "<>", "!=", "<=", ">=", "<", ">")
            If op Is Nothing Then Return a
            ' Comparisons chain left to right on the Boolean result: 1 = 1 = True compares True
            ' with True and gives True.
            Dim c As Integer = Compare(a, ParseConcat())
            Select Case op
                Case "=", "==" : a = c = 0
                Case "<>", "!=" : a = c <> 0
                Case "<=" : a = c <= 0
                Case ">=" : a = c >= 0
                Case "<" : a = c < 0
                Case Else : a = c > 0
            End Select
        Loop
    End Function

    Private Shared Function Compare(a As Object, b As Object) As Integer
        ' Numbers, including text that parses as one, compare by value, so "10" > "9" is True;
        ' Dates and Booleans compare in their own order; anything else as ordinal text, so case
        ' matters.
        If IsNumber(a) AndAlso IsNumber(b) Then Return ToNumber(a).CompareTo(ToNumber(b))
        If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
        If TypeOf a Is Boolean AndAlso TypeOf b Is Boolean Then Return CBool(a).CompareTo(CBool(b))
        Return String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' &amp; binds looser than + and -, so "a" &amp; 1 + 2 gives "a3".
    ''' </summary>
    Private Function ParseConcat() As Object
        Dim a As Object = ParseAdd()
        While Accept("&") IsNot Nothing
            a = Convert.ToString(a) & Convert.ToString(ParseAdd())
        End While
        Return a
    End Function

    Private Function ParseAdd() As Object
        Dim a As Object = ParseMul()
        Do
            Dim op As String = Accept("+", "-")
            If op Is Nothing Then Return a
            Dim b As Object = ParseMul()
            ' + adds only when both sides are numbers and otherwise joins text: "1" + "2" gives 3,
            ' "a" + 1 gives "a1", and True + 1 gives "True1" since Booleans do not count as
            ' numbers here.
            If op = "+" AndAlso Not (IsNumber(a) AndAlso IsNumber(b)) Then
                a = Convert.ToString(a) & Convert.ToString(b)
            Else
                a = If(op = "+", ToNumber(a) + ToNumber(b), ToNumber(a) - ToNumber(b))
            End If
        Loop
    End Function

    Private Function ParseMul() As Object
        Dim a As Object = ParseUnary()
        Do
            Dim op As String = Accept("*", "/", "\", "Mod", "%")
            If op Is Nothing Then Return a
            Dim x As Decimal = ToNumber(a), y As Decimal = ToNumber(ParseUnary())
            Select Case op
                Case "*" : a = x * y
                Case "/" : a = x / y
                ' \ truncates toward zero, so -7 \ 2 is -3.5 cut to -3; Mod keeps the sign of the
                ' left side, so -7 Mod 2 is -1.
                Case "\" : a = Decimal.Truncate(x / y)
                Case Else : a = x Mod y
            End Select
        Loop
    End Function

    Private Function ParseUnary() As Object
        ' The sign is applied after ^ is evaluated, so -2 ^ 2 is -(2 ^ 2) = -4.
        If Accept("-") IsNot Nothing Then Return -ToNumber(ParseUnary())
        If Accept("+") IsNot Nothing Then Return ToNumber(ParseUnary())
        Dim a As Object = ParsePrimary()
        ' The exponent is parsed as a unary expression, making ^ right-associative: 2 ^ 3 ^ 2 is 2
        ' ^ 9 = 512; it is computed in Double, and a result outside Decimal's range throws
        ' OverflowException.
        If Accept("^") IsNot Nothing Then Return CDec(Math.Pow(CDbl(ToNumber(a)), CDbl(ToNumber(ParseUnary()))))
        Return a
    End Function

    Private Function ParsePrimary() As Object
        Dim t As String = Peek()
        If t = "" Then Throw New SyntaxErrorException("Unexpected end of expression")
        _pos += 1
        If t = "(" Then
            Dim v As Object = ParseOr()
            If Accept(")") Is Nothing Then Throw New SyntaxErrorException("Missing )")
            Return v
        End If
        ' Double-quoted text turns doubled quotes into one, so "say ""hi""" gives say "hi";
        ' single-quoted text has no escape.
        If t.StartsWith("""") Then Return t.Substring(1, t.Length - 2).Replace("""""", """")
        If t.StartsWith("'") Then Return t.Substring(1, t.Length - 2)
        If Char.IsDigit(t(0)) Then Return Decimal.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture)
        If Not (Char.IsLetter(t(0)) OrElse t(0) = "_"c) Then Throw New SyntaxErrorException(String.Format("Unexpected '{0}'", t))
        If t.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return True
        If t.Equals("False", StringComparison.OrdinalIgnoreCase) Then Return False
        ' A name directly followed by ( is a call; arguments split on a comma or a semicolon, and
        ' () gives none.
        If Accept("(") IsNot Nothing Then
            Dim args As New List(Of Object)
            If Accept(")") Is Nothing Then
                Do
                    args.Add(ParseOr())
                Loop While Accept(",", ";") IsNot Nothing
                If Accept(")") Is Nothing Then Throw New SyntaxErrorException("Missing ) after arguments of " & t)
            End If
            Return CallFunction(t, args.ToArray)
        End If
        Return Resolve(t)
    End Function

    ''' <summary>A name, possibly dotted: the first part from the environments, the rest as members.</summary>
    Private Function Resolve(name As String) As Object
        Dim parts As String() = name.Split("."c)
        Dim value As Object = Nothing
        Dim found As Boolean = False
        ' The newest environment first; within one, its iVariableBag answer comes before its
        ' public members.
        For i As Integer = _environments.Count - 1 To 0 Step -1
            Dim env As Object = _environments(i)
            Dim bag = TryCast(env, iVariableBag)
            Dim v As iEvalValue = If(bag Is Nothing, Nothing, bag.GetVariable(parts(0)))
            If v IsNot Nothing Then
                value = v.Value : found = True : Exit For
            End If
            If TryMember(env, parts(0), value) Then found = True : Exit For
        Next
        If Not found Then
            If parts(0).Equals("Nothing", StringComparison.OrdinalIgnoreCase) OrElse parts(0).Equals("null", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If parts.Length = 1 AndAlso Regex.IsMatch(name, "^(Today|Now)$", RegexOptions.IgnoreCase) Then Return CallFunction(name, {})
            Throw New MissingMemberException(String.Format("Unknown name '{0}'", parts(0)))
        End If
        ' Each further part is a member of the value so far, as in Customer.Address.City; a
        ' Nothing value or an unknown member throws.
        For i As Integer = 1 To parts.Length - 1
            If value Is Nothing OrElse Not TryMember(value, parts(i), value) Then Throw New MissingMemberException(String.Format("Unknown name '{0}'", name))
        Next
        Return value
    End Function

    Private Function Flags() As BindingFlags
        Return BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or If(_caseSensitive, BindingFlags.Default, BindingFlags.IgnoreCase)
    End Function

    Private Function TryMember(target As Object, name As String, ByRef value As Object) As Boolean
        Dim t As Type = target.GetType
        ' Indexed properties such as Item are skipped; a property wins over a field of the same
        ' name.
        Dim p As PropertyInfo = t.GetProperties(Flags).FirstOrDefault(Function(x) x.GetIndexParameters.Length = 0 AndAlso String.Equals(x.Name, name, If(_caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)))
        If p IsNot Nothing Then value = p.GetValue(target, Nothing) : Return True
        Dim f As FieldInfo = t.GetField(name, Flags)
        If f IsNot Nothing Then value = f.GetValue(target) : Return True
        Return False
    End Function

    Private Function CallFunction(name As String, args As Object()) As Object
        Dim n As Integer = args.Length
        Select Case name.ToUpperInvariant
            ' Built-in names always match ignoring case and hide environment methods of the same
            ' name; IIf receives both branches already evaluated.
            Case "IIF", "IF" : Return If(CBool(args(0)), args(1), args(2))
            ' Left and Right clamp the count to the text length, so Left("abc", 5) is "abc" and
            ' Right("abcdef", 2) is "ef".
            Case "LEFT" : Dim s As String = Convert.ToString(args(0)) : Return s.Substring(0, Math.Min(s.Length, CInt(ToNumber(args(1)))))
            Case "RIGHT" : Dim s As String = Convert.ToString(args(0)) : Dim k As Integer = Math.Min(s.Length, CInt(ToNumber(args(1)))) : Return s.Substring(s.Length - k)
            ' Mid is 1-based and takes the rest when no length is given: Mid("abcdef", 2, 3) is
            ' "bcd".
            Case "MID" : Return Mid(Convert.ToString(args(0)), CInt(ToNumber(args(1))), If(n > 2, CInt(ToNumber(args(2))), Integer.MaxValue))
            Case "LEN" : Return CDec(Convert.ToString(args(0)).Length)
            Case "TRIM" : Return Convert.ToString(args(0)).Trim
            Case "UCASE", "UPPER" : Return Convert.ToString(args(0)).ToUpper
            Case "LCASE", "LOWER" : Return Convert.ToString(args(0)).ToLower
            Case "ABS" : Return Math.Abs(ToNumber(args(0)))
            ' Halves round away from zero: Round(2.5) is 3, and Round(1.235, 2) is 1.24.
            Case "ROUND" : Return Math.Round(ToNumber(args(0)), If(n > 1, CInt(ToNumber(args(1))), 0), MidpointRounding.AwayFromZero)
            Case "INT" : Return Decimal.Floor(ToNumber(args(0)))
            ' Min and Max compare all arguments as Decimal; a call without arguments throws.
            Case "MIN" : Return args.Select(AddressOf ToNumber).Min
            Case "MAX" : Return args.Select(AddressOf ToNumber).Max
            Case "YEAR" : Return CDec(ToDate(args(0)).Year)
            Case "MONTH" : Return CDec(ToDate(args(0)).Month)
            Case "DAY" : Return CDec(ToDate(args(0)).Day)
            Case "TODAY" : Return Today
            Case "NOW" : Return Now
            ' The second argument becomes the format part of a composite format, so Format(1234.5,
            ' "N2") gives 1,234.50 in an English culture.
            Case "FORMAT" : Return String.Format("{0:" & Convert.ToString(args(1)) & "}", args(0))
            Case "CSTR" : Return Convert.ToString(args(0))
            Case "CDEC", "CDBL", "VAL" : Return ToNumber(args(0))
            ' CInt rounds halves to even and returns a Decimal: CInt(2.5) is 2, and CInt(3.5) is
            ' 4.
            Case "CINT" : Return Math.Round(ToNumber(args(0)))
        End Select
        For i As Integer = _environments.Count - 1 To 0 Step -1
            Dim env As Object = _environments(i)
            ' The first public method with the right name and number of parameters is taken;
            ' overloads are not weighed by type.
            Dim m As MethodInfo = env.GetType.GetMethods(Flags).FirstOrDefault(Function(x) x.GetParameters.Length = n AndAlso String.Equals(x.Name, name, If(_caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)))
            If m IsNot Nothing Then
                Dim ps = m.GetParameters
                ' Arguments are converted to the parameter types invariantly, Nothing passes as
                ' is, and a static method is invoked without a target.
                Dim converted As Object() = Enumerable.Range(0, n).Select(Function(k) If(args(k) Is Nothing, Nothing, Convert.ChangeType(args(k), ps(k).ParameterType, CultureInfo.InvariantCulture))).ToArray
                Return m.Invoke(If(m.IsStatic, Nothing, env), converted)
            End If
        Next
        Throw New MissingMethodException(String.Format("Unknown function '{0}'", name))
    End Function

    ''' <summary>
    ''' Text counts as a number when it parses invariantly as Decimal, so "1,000" does not; Booleans
    ''' and Dates never do.
    ''' </summary>
    Private Shared Function IsNumber(v As Object) As Boolean
        If TypeOf v Is String Then
            Dim d As Decimal
            Return Decimal.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d)
        End If
        Return TypeOf v Is Decimal OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Double OrElse
               TypeOf v Is Single OrElse TypeOf v Is Short OrElse TypeOf v Is Byte
    End Function

    Private Shared Function ToNumber(v As Object) As Decimal
        ' Nothing, DBNull and blank text count as 0 and True as 1, so True * 2 is 2; other text
        ' must parse invariantly or a FormatException follows.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        If TypeOf v Is String Then
            Dim s As String = CStr(v).Trim
            If s = "" Then Return 0
            Return Decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>
    ''' A Date is kept as it is; any other value goes through SmartDate.
    ''' </summary>
    Private Shared Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        Return New SmartDate(v).Date
    End Function

End Class

''' <summary>What the expression builder shows as help.</summary>
Public NotInheritable Class EvalFunctions
    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The two heading lines go through ResStr, while the operator and function lines are fixed
    ''' text; all are joined with the platform's line break.
    ''' </summary>
    Public Shared Function GetHelpText() As String
        Return String.Join(Environment.NewLine, {
            SatResourceProxy.ResStr("Expressions combine fields, numbers and ""text"" with:"),
            "  + - * / \ Mod ^   &   = <> < <= > >=   And Or Not   ( )",
            SatResourceProxy.ResStr("Functions:"),
            "  IIf(test, a, b)  Left(s, n)  Right(s, n)  Mid(s, start[, n])  Len(s)  Trim(s)  UCase(s)  LCase(s)",
            "  Abs(x)  Round(x[, n])  Int(x)  Min(x, ...)  Max(x, ...)  Val(s)  CStr(x)  CDec(x)  CInt(x)",
            "  Year(d)  Month(d)  Day(d)  Today()  Now()  Format(x, ""format"")"})
    End Function
End Class
