' Stands in for Microsoft SQL Server: its data types, value conversions and the TDS token stream.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>A SQL Server error raised to the client as a TDS ERROR token.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>A declared SQL Server type: name (lower case), length (-1 = max), precision and scale.</summary>
Friend Class SqlType
    Public Name As String
    Public Len As Integer
    Public Prec As Integer
    Public Scale As Integer

    ''' <summary>Reads "nvarchar(30)", "[decimal](18, 3)", "ss_char(3)" or a SQLite declared type.
    ''' Without a length, char/varchar take 30 in CAST/CONVERT and 1 elsewhere, as in SQL Server.</summary>
    Public Shared Function Parse(decl As String, Optional forCast As Boolean = False) As SqlType
        If String.IsNullOrWhiteSpace(decl) Then Return Nothing
        Dim s = decl.Trim().ToLowerInvariant().Replace("[", "").Replace("]", "")
        If s.StartsWith("ss_") Then s = s.Substring(3)
        Dim p = s.IndexOf("("c)
        Dim args As String() = {}
        If p >= 0 AndAlso s.IndexOf(")"c, p) > p Then args = s.Substring(p + 1, s.IndexOf(")"c, p) - p - 1).Split(","c)
        Dim t As New SqlType With {.Name = If(p >= 0, s.Substring(0, p), s).Trim().Split(" "c)(0)}
        Select Case t.Name
            Case "integer" : t.Name = "int"
            Case "rowversion" : t.Name = "timestamp"
            Case "dec" : t.Name = "decimal"
            Case "double" : t.Name = "float"
            Case "sysname" : t.Name = "nvarchar" : args = {"128"}
        End Select
        Dim a = Function(i As Integer, d As Integer) If(args.Length > i AndAlso args(i).Trim() <> "", If(args(i).Trim() = "max", -1, CInt(args(i).Trim())), d)
        Select Case t.Name
            Case "decimal", "numeric" : t.Prec = a(0, 18) : t.Scale = a(1, 0)
            Case "money" : t.Prec = 19 : t.Scale = 4
            Case "smallmoney" : t.Prec = 10 : t.Scale = 4
            Case "char", "nchar", "binary", "varchar", "nvarchar", "varbinary" : t.Len = a(0, If(forCast, 30, 1))
        End Select
        Return t
    End Function

    Public Function Decl() As String
        Select Case Name
            Case "decimal", "numeric" : Return $"{Name}({Prec},{Scale})"
            Case "char", "nchar", "binary", "varchar", "nvarchar", "varbinary" : Return $"{Name}({If(Len < 0, "max", Len.ToString())})"
        End Select
        Return Name
    End Function

    Public ReadOnly Property IsText As Boolean
        Get
            Return Name.EndsWith("char") OrElse Name.EndsWith("text") OrElse Name = "xml" OrElse Name = "uniqueidentifier"
        End Get
    End Property
End Class

''' <summary>Conversions between SQL Server types and the values SQLite stores (Long, Double, String, Byte(), DBNull).</summary>
Friend Module Conv
    Friend ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Friend ReadOnly Base1900 As New DateTime(1900, 1, 1)
    Private ReadOnly DateForms As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}

    Friend Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Friend Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    ''' <summary>A parameter value from the client as SQLite stores it.</summary>
    Friend Function ToStore(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is String, TypeOf v Is Double, TypeOf v Is Byte(), TypeOf v Is Long : Return v
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Decimal, TypeOf v Is Single : Return CDbl(v)
            Case TypeOf v Is DateTime : Return DateText(CDate(v))
            Case TypeOf v Is Guid : Return v.ToString().ToUpperInvariant()
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte : Return CLng(v)
        End Select
        Return v.ToString()
    End Function

    Friend Function ToLng(v As Object) As Long
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim(), n As Long
            If s = "" Then Return 0
            If Long.TryParse(s, NumberStyles.Integer, Inv, n) Then Return n
            Throw New SqlError(245, $"Conversion failed when converting the varchar value '{s}' to data type int.")
        End If
        Return CLng(Math.Truncate(ToDec(v)))
    End Function

    Friend Function ToDec(v As Object) As Decimal
        If TypeOf v Is Decimal Then Return CDec(v)
        If TypeOf v Is Double Then Return CDec(CDbl(v))
        If TypeOf v Is Long Then Return CDec(CLng(v))
        If TypeOf v Is String Then
            Dim d As Decimal
            If Decimal.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d) Then Return d
            Throw New SqlError(8114, "Error converting data type nvarchar to numeric.")
        End If
        Return Convert.ToDecimal(v, Inv)
    End Function

    Friend Function ToDbl(v As Object) As Double
        If TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is String Then
            Dim d As Double
            ' A blank string fails here with error 8114, while SQL Server converts an empty string
            ' to float as 0.
            If Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d) Then Return d
            Throw New SqlError(8114, "Error converting data type nvarchar to float.")
        End If
        Return Convert.ToDouble(v, Inv)
    End Function

    Friend Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is String Then
            Dim d As DateTime, s = CStr(v).Trim()
            ' An empty string raises error 241 here, while SQL Server converts an empty string to
            ' datetime as 1900-01-01 00:00:00.
            If DateTime.TryParseExact(s, DateForms, Inv, DateTimeStyles.None, d) OrElse DateTime.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
            Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
        End If
        Dim n = ToDbl(v)
        ' Whole numbers in this range are read as yyyyMMdd digits. SQL Server always counts a
        ' number as days from 1900-01-01, so a number this large overflows datetime there.
        If n >= 17530101 AndAlso n <= 99991231 AndAlso n = Math.Floor(n) Then Return DateTime.ParseExact(CLng(n).ToString(), "yyyyMMdd", Inv)
        Return Base1900.AddDays(n)
    End Function

    Friend Function ToStr(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        ' Doubles become text with round-trip digits, so 1.0/3 gives 0.3333333333333333. SQL
        ' Server's default float-to-text conversion keeps at most six significant digits and gives
        ' 0.333333.
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(DirectCast(v, Byte()))
        If TypeOf v Is DateTime Then Return DateText(CDate(v))
        Return Convert.ToString(v, Inv)
    End Function

    Friend Function ToBytes(v As Object) As Byte()
        If TypeOf v Is Byte() Then Return DirectCast(v, Byte())
        If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
        ' A number always becomes eight big-endian bytes of its Long value, so 1 gives 00 00 00 00
        ' 00 00 00 01. SQL Server casts an int to four bytes, 00 00 00 01.
        Dim b = BitConverter.GetBytes(ToLng(v))
        Array.Reverse(b)
        Return b
    End Function

    Friend Function ToBit(v As Object) As Long
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim().ToLowerInvariant()
            If s = "true" Then Return 1
            If s = "false" Then Return 0
        End If
        Return If(ToDbl(v) <> 0, 1L, 0L)
    End Function

    ''' <summary>Converts a value to a declared type, as SQL Server does on assignment and CAST
    ''' (char(n) padded, decimals rounded to their scale, dates in one text form).</summary>
    Friend Function Coerce(v As Object, t As SqlType) As Object
        If IsNull(v) Then Return DBNull.Value
        If t Is Nothing Then Return v
        Select Case t.Name
            ' No range is checked, so 300 stays 300 as a tinyint. SQL Server raises an arithmetic
            ' overflow error for a value outside the type's range.
            Case "tinyint", "smallint", "int", "bigint" : Return ToLng(v)
            Case "bit" : Return ToBit(v)
            ' Only the scale is applied. A value with more integer digits than the precision is
            ' kept, where SQL Server raises an overflow error. The result is a Double, so digits
            ' beyond about 15 significant ones are lost, unlike SQL Server's exact decimal.
            Case "decimal", "numeric", "money", "smallmoney" : Return CDbl(Math.Round(ToDec(v), t.Scale, MidpointRounding.AwayFromZero))
            Case "float", "real" : Return ToDbl(v)
            ' The text keeps milliseconds for all three types. A smalldatetime keeps its seconds,
            ' where SQL Server rounds to the minute. A datetime2 loses its digits below a
            ' millisecond, which SQL Server keeps to 100 ns.
            Case "datetime", "smalldatetime", "datetime2" : Return DateText(ToDate(v))
            Case "date" : Return DateText(ToDate(v).Date)
            Case "char", "nchar"
                Dim s = ToStr(v)
                Return If(s.Length >= t.Len, s.Substring(0, t.Len), s.PadRight(t.Len))
            Case "varchar", "nvarchar"
                Dim s = ToStr(v)
                Return If(t.Len > 0 AndAlso s.Length > t.Len, s.Substring(0, t.Len), s)
            Case "text", "ntext", "xml" : Return ToStr(v)
            Case "uniqueidentifier" : Return If(TypeOf v Is Byte(), New Guid(DirectCast(v, Byte())).ToString().ToUpperInvariant(), ToStr(v))
            Case "binary", "varbinary", "image", "timestamp" : Return ToBytes(v)
        End Select
        Return v
    End Function
End Module

''' <summary>Builds a TDS response (tokens) and sends it as packets.</summary>
Friend Class TdsOut
    Private ReadOnly _ms As New MemoryStream()
    Friend ReadOnly W As New BinaryWriter(_ms)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Ansi As Encoding = GetAnsi()

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Friend Shared Function BVar(s As String) As Byte()
        Dim b = Encoding.Unicode.GetBytes(s)
        Dim r(b.Length) As Byte
        r(0) = CByte(s.Length)
        b.CopyTo(r, 1)
        Return r
    End Function

    Friend Shared Function BBytes(b As Byte()) As Byte()
        Dim r(b.Length) As Byte
        r(0) = CByte(b.Length)
        b.CopyTo(r, 1)
        Return r
    End Function

    Friend Function Bytes() As Byte()
        Return _ms.ToArray()
    End Function

    Friend Sub Raw(b As Byte())
        W.Write(b)
    End Sub

    Friend Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
    End Sub

    Friend Sub Env(type As Byte, newValue As Byte(), oldValue As Byte())
        W.Write(CByte(&HE3)) : W.Write(CUShort(1 + newValue.Length + oldValue.Length)) : W.Write(type) : W.Write(newValue) : W.Write(oldValue)
    End Sub

    Friend Sub Err(number As Integer, message As String)
        Dim body As New MemoryStream(), b As New BinaryWriter(body)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        ' State and severity are fixed at 1 and 16, and the line number written below is always 1.
        ' SQL Server sends each error's own state and severity and the line of the failing
        ' statement.
        b.Write(number) : b.Write(CByte(1)) : b.Write(CByte(16))
        b.Write(CUShort(message.Length)) : b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(BVar("STANDIN")) : b.Write(CByte(0)) : b.Write(1)
        W.Write(CByte(&HAA)) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
    End Sub

    Friend Sub ColMeta(types As IList(Of SqlType), names As IList(Of String))
        W.Write(CByte(&H81)) : W.Write(CUShort(types.Count))
        For i = 0 To types.Count - 1
            ' The flags mark every column nullable, where SQL Server clears that bit for NOT NULL
            ' columns.
            W.Write(If(types(i).Name = "timestamp", 80, 0)) : W.Write(CUShort(&H9))
            TypeInfo(types(i))
            W.Write(BVar(names(i)))
        Next
    End Sub

    Friend Sub Row(types As IList(Of SqlType), values As Object())
        W.Write(CByte(&HD1))
        For i = 0 To types.Count - 1 : Value(types(i), values(i)) : Next
    End Sub

    Friend Sub ReturnStatus(status As Integer)
        W.Write(CByte(&H79)) : W.Write(status)
    End Sub

    Friend Sub ReturnValue(ordinal As Integer, name As String, t As SqlType, v As Object)
        W.Write(CByte(&HAC)) : W.Write(CUShort(ordinal)) : W.Write(BVar(name)) : W.Write(CByte(1)) : W.Write(0) : W.Write(CUShort(1))
        TypeInfo(t)
        Value(t, v)
    End Sub

    ''' <summary>Long strings and binaries go as partially length-prefixed (max) values.</summary>
    Private Shared Function Plp(t As SqlType) As Boolean
        Select Case t.Name
            Case "char", "nchar" : Return t.Len > 4000
            Case "varchar", "nvarchar" : Return t.Len < 0 OrElse t.Len > 4000
            Case "varbinary" : Return t.Len < 0 OrElse t.Len > 8000
            Case "image", "text", "ntext", "xml" : Return True
        End Select
        Return Not (t.Name.EndsWith("int") OrElse {"bit", "decimal", "numeric", "money", "smallmoney", "float", "real", "datetime", "datetime2", "smalldatetime", "date", "uniqueidentifier", "binary", "timestamp"}.Contains(t.Name))
    End Function

    Private Shared Function IntSize(t As SqlType) As Integer
        Return If(t.Name = "tinyint", 1, If(t.Name = "smallint", 2, If(t.Name = "bigint", 8, 4)))
    End Function

    Friend Sub TypeInfo(t As SqlType)
        Select Case t.Name
            Case "tinyint", "smallint", "int", "bigint" : W.Write(CByte(&H26)) : W.Write(CByte(IntSize(t)))
            Case "bit" : W.Write(CByte(&H68)) : W.Write(CByte(1))
            Case "decimal", "numeric", "money", "smallmoney"
                ' money and smallmoney are described as decimal with scale 4, so a client sees
                ' decimal columns. SQL Server describes them with its own money type.
                W.Write(CByte(If(t.Name = "numeric", &H6C, &H6A))) : W.Write(CByte(17)) : W.Write(CByte(Math.Min(38, Math.Max(1, t.Prec)))) : W.Write(CByte(t.Scale))
            Case "float", "real" : W.Write(CByte(&H6D)) : W.Write(CByte(If(t.Name = "real", 4, 8)))
            ' datetime2 goes out as an 8-byte datetime, so its values arrive in datetime's
            ' 1/300-second steps. SQL Server sends datetime2 with its own type and scale.
            Case "datetime", "datetime2", "smalldatetime" : W.Write(CByte(&H6F)) : W.Write(CByte(If(t.Name = "smalldatetime", 4, 8)))
            Case "date" : W.Write(CByte(&H28))
            Case "uniqueidentifier" : W.Write(CByte(&H24)) : W.Write(CByte(16))
            Case "binary", "timestamp" : W.Write(CByte(&HAD)) : W.Write(CUShort(If(t.Name = "timestamp", 8, t.Len)))
            Case "varbinary", "image" : W.Write(CByte(&HA5)) : W.Write(CUShort(If(Plp(t), &HFFFF, t.Len)))
            Case Else
                W.Write(CByte(If(Not Plp(t) AndAlso t.Name.EndsWith("char") AndAlso Not t.Name.Contains("var"), &HEF, &HE7)))
                W.Write(CUShort(If(Plp(t), &HFFFF, t.Len * 2)))
                W.Write(Collation)
        End Select
    End Sub

    Friend Sub Value(t As SqlType, v As Object)
        Dim nul = IsNull(v)
        Select Case t.Name
            Case "tinyint", "smallint", "int", "bigint"
                If nul Then W.Write(CByte(0)) : Return
                Dim n = ToLng(v), size = IntSize(t)
                W.Write(CByte(size))
                Select Case size
                    Case 1 : W.Write(CByte(n And 255))
                    Case 2 : W.Write(CShort(n))
                    Case 4 : W.Write(CInt(n))
                    Case Else : W.Write(n)
                End Select
            Case "bit"
                If nul Then W.Write(CByte(0)) Else W.Write(CByte(1)) : W.Write(CByte(ToBit(v)))
            Case "decimal", "numeric", "money", "smallmoney"
                If nul Then W.Write(CByte(0)) : Return
                Dim d = Math.Round(ToDec(v), t.Scale, MidpointRounding.AwayFromZero)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, t.Scale))))
                W.Write(CByte(17)) : W.Write(CByte(If(d < 0, 0, 1)))
                W.Write(bits(0)) : W.Write(bits(1)) : W.Write(bits(2)) : W.Write(0)
            Case "float", "real"
                If nul Then W.Write(CByte(0)) : Return
                If t.Name = "real" Then W.Write(CByte(4)) : W.Write(CSng(ToDbl(v))) Else W.Write(CByte(8)) : W.Write(ToDbl(v))
            Case "datetime", "datetime2", "smalldatetime"
                If nul Then W.Write(CByte(0)) : Return
                Dim d = ToDate(v), days = (d.Date - Base1900).Days
                If t.Name = "smalldatetime" Then
                    W.Write(CByte(4)) : W.Write(CUShort(days)) : W.Write(CUShort(d.Hour * 60 + d.Minute))
                Else
                    W.Write(CByte(8)) : W.Write(days) : W.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            Case "date"
                If nul Then W.Write(CByte(0)) : Return
                Dim days = (ToDate(v).Date - DateTime.MinValue).Days
                W.Write(CByte(3)) : W.Write(CByte(days And 255)) : W.Write(CByte((days >> 8) And 255)) : W.Write(CByte(days >> 16))
            Case "uniqueidentifier"
                If nul Then W.Write(CByte(0)) : Return
                W.Write(CByte(16))
                W.Write(If(TypeOf v Is Byte(), DirectCast(v, Byte()), Guid.Parse(ToStr(v)).ToByteArray()))
            Case "binary", "timestamp", "varbinary", "image"
                Dim b = If(nul, Nothing, ToBytes(v))
                If b IsNot Nothing AndAlso t.Name = "binary" AndAlso b.Length < t.Len Then Array.Resize(b, t.Len)
                Bytes(t, b)
            Case Else
                If nul Then Bytes(t, Nothing) : Return
                Dim s = ToStr(v)
                If t.Name.EndsWith("char") AndAlso Not t.Name.Contains("var") AndAlso s.Length < t.Len Then s = s.PadRight(t.Len)
                Bytes(t, Encoding.Unicode.GetBytes(s))
        End Select
    End Sub

    Private Sub Bytes(t As SqlType, b As Byte())
        If Not Plp(t) Then
            If b Is Nothing Then W.Write(&HFFFFUS) Else W.Write(CUShort(b.Length)) : W.Write(b)
        ElseIf b Is Nothing Then
            W.Write(&HFFFFFFFFFFFFFFFFUL)
        Else
            W.Write(CULng(b.Length))
            If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
            W.Write(0)
        End If
    End Sub

    ''' <summary>Sends the response as tabular-result packets of at most packetSize bytes.</summary>
    Friend Sub Send(s As Stream, packetSize As Integer)
        Dim data = _ms.ToArray(), pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos), last = pos + n >= data.Length
            s.Write({4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    ''' <summary>Reads one RPC parameter: name, status flags, declared type and value.</summary>
    Friend Shared Function ReadParam(r As BinaryReader, ByRef name As String, ByRef status As Byte, ByRef t As SqlType) As Object
        name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
        status = r.ReadByte()
        Dim tt = r.ReadByte()
        Select Case tt
            Case &H26, &H30, &H34, &H38, &H7F
                Dim size = If(tt = &H26, r.ReadByte(), If(tt = &H30, 1, If(tt = &H34, 2, If(tt = &H38, 4, 8))))
                t = SqlType.Parse({"", "tinyint", "smallint", "", "int", "", "", "", "bigint"}(size))
                Dim vl = If(tt = &H26, r.ReadByte(), CByte(size))
                Select Case vl
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H68, &H32
                t = SqlType.Parse("bit")
                If tt = &H68 AndAlso r.ReadByte() > 0 AndAlso r.ReadByte() = 0 Then Return DBNull.Value
                Return CLng(r.ReadByte())
            Case &H6A, &H6C
                r.ReadByte()
                t = SqlType.Parse($"decimal({r.ReadByte()},{r.ReadByte()})")
                Dim vl = r.ReadByte()
                If vl = 0 Then Return DBNull.Value
                Dim pos = r.ReadByte() = 1, mag = r.ReadBytes(vl - 1), w(3) As Integer
                For k = 0 To Math.Min(mag.Length, 16) - 1 : w(k \ 4) = w(k \ 4) Or (CInt(mag(k)) << ((k Mod 4) * 8)) : Next
                Return CDbl(New Decimal(w(0), w(1), w(2), Not pos, CByte(t.Scale)))
            Case &H6D, &H3B, &H3E
                Dim vl = If(tt = &H6D, r.ReadByte(), CByte(If(tt = &H3B, 4, 8)))
                If tt = &H6D Then vl = r.ReadByte()
                t = SqlType.Parse("float")
                If vl = 0 Then Return DBNull.Value
                Return If(vl = 4, CDbl(r.ReadSingle()), r.ReadDouble())
            Case &H6E, &H3C, &H7A
                Dim vl = If(tt = &H6E, r.ReadByte(), CByte(If(tt = &H3C, 8, 4)))
                If tt = &H6E Then vl = r.ReadByte()
                t = SqlType.Parse("money")
                If vl = 0 Then Return DBNull.Value
                If vl = 4 Then Return r.ReadInt32() / 10000.0
                Dim hi As Long = r.ReadInt32(), lo As Long = r.ReadUInt32()
                Return CDbl(CDec((hi << 32) Or lo) / 10000D)
            Case &H6F, &H3A, &H3D
                Dim vl = If(tt = &H6F, r.ReadByte(), CByte(If(tt = &H3A, 4, 8)))
                If tt = &H6F Then vl = r.ReadByte()
                t = SqlType.Parse("datetime")
                If vl = 0 Then Return DBNull.Value
                If vl = 4 Then Return DateText(Base1900.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()))
                Dim days = r.ReadInt32()
                Return DateText(Base1900.AddDays(days).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3)))
            Case &H28, &H29, &H2A, &H2B
                Dim scale = If(tt = &H28, 0, CInt(r.ReadByte())), vl = r.ReadByte()
                t = SqlType.Parse(If(tt = &H28, "date", "datetime"))
                If vl = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(vl), tlen = If(tt = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim ticks As Long = 0
                For k = tlen - 1 To 0 Step -1 : ticks = (ticks << 8) Or b(k) : Next
                Dim d = DateTime.MinValue.AddDays(b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16))
                Return DateText(d.AddTicks(ticks * CLng(Math.Pow(10, 7 - scale))))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLen = r.ReadUInt16(), uni = tt = &HE7 OrElse tt = &HEF, bin = tt = &HA5 OrElse tt = &HAD
                If Not bin Then r.ReadBytes(5)
                Dim n = If(maxLen = &HFFFF, -1, If(uni, maxLen \ 2, maxLen))
                t = SqlType.Parse($"{If(bin, If(tt = &HAD, "binary", "varbinary"), If(uni, "n", "") & If(tt = &HEF OrElse tt = &HAF, "char", "varchar"))}({If(n < 0, "max", n.ToString())})")
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim vl = r.ReadUInt16()
                    b = If(vl = &HFFFF, Nothing, r.ReadBytes(vl))
                End If
                If b Is Nothing Then Return DBNull.Value
                Return If(bin, CObj(b), If(uni, Encoding.Unicode.GetString(b), Ansi.GetString(b)))
            Case &H63, &H23, &H22
                r.ReadInt32()
                If tt <> &H22 Then r.ReadBytes(5)
                t = SqlType.Parse(If(tt = &H63, "ntext", If(tt = &H23, "text", "image")))
                Dim vl = r.ReadInt32()
                If vl < 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(vl)
                Return If(tt = &H22, CObj(b), If(tt = &H63, Encoding.Unicode.GetString(b), Ansi.GetString(b)))
            Case &H24
                r.ReadByte()
                t = SqlType.Parse("uniqueidentifier")
                Dim vl = r.ReadByte()
                Return If(vl = 0, CObj(DBNull.Value), New Guid(r.ReadBytes(16)).ToString().ToUpperInvariant())
        End Select
        Throw New SqlError(8016, $"The stand-in does not read parameter type 0x{tt:X2}.")
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Exit Do
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function
End Class
