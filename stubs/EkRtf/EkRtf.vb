' Stand-in for the "Ek" RTF report engine (not served): a plain merge of markers in RTF text. Syntax it understands:
'   <#Name>              a variable (CreateVar), or inside a band a column of the current row; <#Table.Column> names the table
'                        (outside its band: the table's first row)
'   <#Func(a;b;...)>     a registered UDF; each argument is "quoted text" ("" for a quote), a nested call, a name as above,
'                        or else the text as written
'   <#Each Table> ... <#EndEach>   repeats the RTF between once per row of ReportData "Table" (bands nest); put the markers
'                        in paragraphs of their own around whole table rows
' Markers must be one run of plain text in the RTF (no formatting inside); names are not case-sensitive; an unknown name
' leaves its marker as it is. Values are written RTF-escaped (\uN? for non-ASCII).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports EkRtfBase
Imports EkRtfFunc

Namespace EkRtfCons
    Public Enum EkUDFResultType
        eurString
    End Enum
End Namespace

Namespace EkRtfBase
    Public Class EkReportVariable
        Public Property Value As String
        Public Property AsString As String
            Get
                Return Value
            End Get
            Set(v As String)
                Value = v
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class EkVarList
        Inherits Dictionary(Of String, EkReportVariable)
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class
End Namespace

Namespace EkRtfFunc
    Public Class EkUDFEventArgs
        Inherits EventArgs
        Public ReadOnly Property Args As EkReportVariable()
        Public ReadOnly Property UDFResult As New EkReportVariable
        Public Sub New(args As EkReportVariable())
            Me.Args = args
        End Sub
    End Class

    Public Class EkUDF
        Public Property ArgMaxCount As Integer
        Public Property ArgMinCount As Integer
        Public Property FunctionName As String
        Public Property ResultType As EkRtfCons.EkUDFResultType
        Public Event OnCalculate(Sender As Object, e As EkUDFEventArgs)

        Friend Function Calculate(args As EkReportVariable()) As String
            If args.Length < ArgMinCount OrElse args.Length > ArgMaxCount Then
                Throw New ArgumentException(String.Format("{0} takes {1} to {2} arguments, not {3}", FunctionName, ArgMinCount, ArgMaxCount, args.Length))
            End If
            Dim e As New EkUDFEventArgs(args)
            RaiseEvent OnCalculate(Me, e)
            Return If(e.UDFResult.AsString, String.Empty)
        End Function
    End Class

    Public Class EkUDFList
        Public ReadOnly Property Functions As New List(Of EkUDF)
    End Class
End Namespace

Namespace EkRtfReport
    Public Class EkReportDataList
        Friend ReadOnly Tables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        Public Sub Add(table As DataTable, name As String)
            Tables(name) = table
        End Sub
    End Class

    Public Class EkRtf
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private Shared ReadOnly CallRx As New Regex("^(\w+)\s*\((.*)\)$", RegexOptions.Singleline)
        Private _template As Byte()
        Public Property UDFList As New EkUDFList
        Public ReadOnly Property VarList As New EkVarList
        Public ReadOnly Property ReportData As New EkReportDataList
        Public Property OutFile As String

        Public Function CreateVar(name As String, value As Object) As EkReportVariable
            Dim v As New EkReportVariable With {.Value = If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())}
            VarList(name) = v
            Return v
        End Function

        Public Sub SetTemplateBuffer(buffer As Byte(), length As Integer)
            _template = New Byte(length - 1) {}
            Array.Copy(buffer, _template, length)
        End Sub

        Public Sub Execute()
            If String.IsNullOrEmpty(OutFile) Then Throw New InvalidOperationException("OutFile is not set")
            File.WriteAllBytes(OutFile, Render())
        End Sub

        Public Sub ExecuteStream(output As Stream)
            Dim bytes = Render()
            output.Write(bytes, 0, bytes.Length)
        End Sub

        Private Function Render() As Byte()
            If _template Is Nothing Then Throw New InvalidOperationException("No template was set")
            Return Latin1.GetBytes(Merge(Latin1.GetString(_template), New List(Of KeyValuePair(Of String, DataRow))))
        End Function

        ''' <summary>rows: the current row of each open band, innermost last.</summary>
        Private Function Merge(text As String, rows As List(Of KeyValuePair(Of String, DataRow))) As String
            Dim sb As New StringBuilder, pos = 0
            Do
                Dim i = text.IndexOf("<#", pos, StringComparison.Ordinal)
                Dim j = If(i < 0, -1, MarkerEnd(text, i))
                If j < 0 Then Return sb.Append(text, pos, text.Length - pos).ToString()
                sb.Append(text, pos, i - pos)
                Dim inner = Unescape(text.Substring(i + 2, j - i - 2))
                If inner.StartsWith("Each ", StringComparison.OrdinalIgnoreCase) Then
                    Dim name = inner.Substring(5).Trim(), depth = 1, k = j, bodyEnd = -1
                    Do While depth > 0
                        Dim s = text.IndexOf("<#", k + 1, StringComparison.Ordinal)
                        k = If(s < 0, -1, MarkerEnd(text, s))
                        If k < 0 Then Throw New FormatException("<#Each " & name & "> has no <#EndEach>")
                        Dim m = Unescape(text.Substring(s + 2, k - s - 2))
                        If m.StartsWith("Each ", StringComparison.OrdinalIgnoreCase) Then depth += 1
                        If m.Equals("EndEach", StringComparison.OrdinalIgnoreCase) Then depth -= 1 : bodyEnd = s
                    Loop
                    Dim body = text.Substring(j + 1, bodyEnd - j - 1)
                    If ReportData.Tables.ContainsKey(name) Then
                        For Each r As DataRow In ReportData.Tables(name).Rows
                            sb.Append(Merge(body, New List(Of KeyValuePair(Of String, DataRow))(rows) From {New KeyValuePair(Of String, DataRow)(name, r)}))
                        Next
                    End If
                    pos = k + 1
                Else
                    Dim v = Evaluate(inner, rows)
                    sb.Append(If(v Is Nothing, text.Substring(i, j - i + 1), Escape(v)))
                    pos = j + 1
                End If
            Loop
        End Function

        ''' <summary>Index of the "&gt;" closing the marker at start, outside quotes; -1 if none.</summary>
        Private Shared Function MarkerEnd(text As String, start As Integer) As Integer
            Dim quoted = False
            For i = start + 2 To text.Length - 1
                If text(i) = """"c Then quoted = Not quoted
                If text(i) = ">"c AndAlso Not quoted Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Value of a name or call; Nothing when the name is unknown.</summary>
        Private Function Evaluate(expr As String, rows As List(Of KeyValuePair(Of String, DataRow))) As String
            expr = expr.Trim()
            Dim m = CallRx.Match(expr)
            If Not m.Success Then Return Resolve(expr, rows)
            Dim udf = UDFList.Functions.FirstOrDefault(Function(f) String.Equals(f.FunctionName, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
            If udf Is Nothing Then Return Nothing
            Dim args As New List(Of EkReportVariable)
            For Each a In SplitArgs(m.Groups(2).Value)
                a = a.Trim()
                Dim v As String
                If a.Length >= 2 AndAlso a.StartsWith("""") AndAlso a.EndsWith("""") Then
                    v = a.Substring(1, a.Length - 2).Replace("""""", """")
                Else
                    v = If(Evaluate(a, rows), a)
                End If
                args.Add(New EkReportVariable With {.Value = v})
            Next
            Return udf.Calculate(args.ToArray())
        End Function

        Private Shared Function SplitArgs(s As String) As List(Of String)
            Dim parts As New List(Of String), depth = 0, quoted = False, start = 0
            If s.Trim().Length = 0 Then Return parts
            For i = 0 To s.Length - 1
                Select Case s(i)
                    Case """"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c : If Not quoted Then depth -= 1
                    Case ";"c
                        If Not quoted AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start)) : start = i + 1
                End Select
            Next
            parts.Add(s.Substring(start))
            Return parts
        End Function

        Private Function Resolve(name As String, rows As List(Of KeyValuePair(Of String, DataRow))) As String
            Dim dot = name.LastIndexOf("."c)
            If dot > 0 Then
                Dim table = name.Substring(0, dot), col = name.Substring(dot + 1)
                Dim row = rows.LastOrDefault(Function(r) String.Equals(r.Key, table, StringComparison.OrdinalIgnoreCase)).Value
                If row Is Nothing AndAlso ReportData.Tables.ContainsKey(table) AndAlso ReportData.Tables(table).Rows.Count > 0 Then row = ReportData.Tables(table).Rows(0)
                If row IsNot Nothing AndAlso row.Table.Columns.Contains(col) Then Return Convert.ToString(row(col))
            Else
                For i = rows.Count - 1 To 0 Step -1
                    If rows(i).Value.Table.Columns.Contains(name) Then Return Convert.ToString(rows(i).Value(name))
                Next
            End If
            If VarList.ContainsKey(name) Then Return If(VarList(name).Value, String.Empty)
            Return Nothing
        End Function

        ''' <summary>Marker text as typed: line breaks of the RTF source dropped, \{ \} \\ \'hh \uN decoded.</summary>
        Private Shared Function Unescape(s As String) As String
            s = s.Replace(vbCr, "").Replace(vbLf, "")
            Return Regex.Replace(s, "\\([{}\\])|\\'([0-9a-fA-F]{2})|\\u(-?\d+) ?\??",
                Function(m) If(m.Groups(1).Success, m.Groups(1).Value,
                    If(m.Groups(2).Success, ChrW(Convert.ToInt32(m.Groups(2).Value, 16)).ToString(), ChrW(CInt(m.Groups(3).Value) And &HFFFF).ToString())))
        End Function

        Private Shared Function Escape(s As String) As String
            Dim sb As New StringBuilder
            For Each c In s.Replace(vbCrLf, vbLf)
                Select Case c
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(c)
                    Case ChrW(10), ChrW(13) : sb.Append("\line ")
                    Case ChrW(9) : sb.Append("\tab ")
                    Case Else
                        If AscW(c) < 128 Then sb.Append(c) Else sb.Append("\u").Append(CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0))).Append("?"c)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
