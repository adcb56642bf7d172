' Turns a spreadsheet formula of the form =TT_VELSARIA_EB("body",cell,params) into a SQLBuilder
' query definition, runs it, and writes it back out as formula, tag, comment, user-table or XML
' text. Parsing splits the quoted body from the trailing arguments. It then reads the database and
' ledger codes out of the body and resolves {P}n placeholders against those arguments before
' XLF2QD builds the query. Extract resolves cell references through the _IsCellAddress delegate
' when it is set; neither constructor assigns it. Every Create function calls Header, Filters_Part
' and Output_Part in that order, and these share _write_params, so {P}n numbers follow that order
' and each call starts the list afresh.
Imports System.Data
Imports System.Linq
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Data.SqlClient

Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace Spread

<Serializable()>
Public Class TT_VELSARIA

    ''' <summary>
    ''' Matches each argument after the closing quote of the body: a run of characters other than
    ''' comma, semicolon or ')' preceded somewhere by a quote followed by a comma, pipe or
    ''' semicolon. SplitFormula discards the first match, which is the cell position.
    ''' </summary>
    Public Const RegexCellParams As String = "(?<=\""[\,|\;].*)[^\,\),\;,]+"

    Public Const STR_SUM As String = "SUM"
    Public Const STR_COUNT As String = "COUNT"
    Public Const STR_AVERAGE As String = "AVG"
    Public Const STR_MINIMUM As String = "MIN"
    Public Const STR_MAXIMUM As String = "MAX"
    Public Const STR_DISTINCTSUM As String = "DISTINCT SUM"
    Public Const STR_DISTINCTCOUNT As String = "DISTINCT COUNT"
    Public Const STR_DISTINCTAVERAGE As String = "DISTINCT AVG"
#Region "Properties"
    ''' <summary>
    ''' Public delegate used both as a test (its Boolean result decides whether a value is a cell
    ''' reference) and as a resolver writing into its ByRef second argument; when Nothing, Extract
    ''' resolves nothing and Header and Filters_Part only turn &lt;#...&gt; markers into
    ''' placeholders.
    ''' </summary>
    <NonSerialized()>
    Public _IsCellAddress As Delegation.IsCellAddress

    Private _formula As String = String.Empty
    ''' <summary>
    ''' Arguments that follow the cell position in the parsed text, in order; a {P}n placeholder
    ''' refers to entry n-1.
    ''' </summary>
    Private _params As New List(Of String)
    Private _Pos As String = "A1"
    Private _ws As String = String.Empty

    Private _QD As SQLBuilder.QD

    Private _DTB As String = String.Empty
    Private _LDG As String = "A"
    ''' <summary>
    ''' Original texts replaced by {P}n while writing; Header and Filters_Part append to it, so
    ''' entry n-1 is the value for {P}n.
    ''' </summary>
    Private _write_params As New List(Of String)

#End Region
#Region "Constructor & Evaluators"
    ''' <summary>
    ''' Order matters here: the body must be split before the codes are read, and placeholders must
    ''' be replaced before ParseQD stores DTB in the client context.
    ''' </summary>
    Public Sub New(ByVal FormularText As String, CellAddress As String, ws As String)

        _ws = ws
        _Pos = CellAddress
        _QD = SQLBuilder.QD.BlankQD("PXL")
        _QD.Descriptn = "PXL"

        ' Text without TT_VELSARIA_EB keeps the blank query. Only empty text picks up the current BE
        ' code; other text leaves DTB empty and LDG as "A".
        If FormularText.MatchesRegExp("TT_VELSARIA_EB", True) Then
            SplitFormula(FormularText)
            _DTB = GetDatabaseCode()
            _LDG = GetLedgerCode()

            ' A placeholder {P}n is replaced by trailing argument n, counted from 1: for
            ' =TT_VELSARIA_EB("0,2,{P}1,...",A1,C2), DTB becomes C2. n must not exceed the number
            ' of arguments.
            If _DTB.StartsWith("{P}") Then
                _DTB = _params(_DTB.Replace("{P}", String.Empty).ToInteger - 1)
            End If
            If _LDG.StartsWith("{P}") Then
                _LDG = _params(_LDG.Replace("{P}", String.Empty).ToInteger - 1)
            End If

            ParseQD(FormularText)
        Else
            If String.IsNullOrEmpty(FormularText) Then _DTB = Context.velvatixContext.CurrentBECode
        End If
    End Sub

    Private Sub SplitFormula(ParseString As String)
        ' The body is the text after the first double quote up to the next one, trimmed, so the
        ' leading =TT_VELSARIA_EB( is dropped.
        _formula = Regex.Match(ParseString, "(?<=[\""])[^\""]+").Value.Trim
        ' Match 0 is the cell position written after the body, so it is skipped; with nothing
        ' beyond it, _params stays empty.
        Dim vcoll As MatchCollection = Regex.Matches(ParseString, RegexCellParams)
        If vcoll.Count > 1 Then
            For i = 1 To vcoll.Count - 1
                _params.Add(vcoll(i).Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the database code between 0,2, and the next comma, the prefix Header writes; returns
    ''' empty if absent.
    ''' </summary>
    Private Function GetDatabaseCode() As String
        Dim pattern As String = "(?<=0\,2\,)[^\,]+"
        Return Regex.Match(_formula, pattern).Value.ToString
    End Function

    Private Function GetLedgerCode() As String
        ' Reads the ledger code between F= and the comma before K=\LA\Ledger, accepting forward or
        ' back slashes; Header writes the backslash form.
        Dim pattern As String = "(?<=F\=)[^\,]+(?=\,K\=\/LA\/Ledger)|(?<=F\=)[^\,]+(?=\,K\=\\LA\\Ledger)"
        Return Regex.Match(_formula, pattern).Value.ToString
    End Function
#End Region
#Region "Query Parsing"
    ''' <summary>
    ''' Parameters are registered with 1-based indices, matching the {P}n numbering the constructor
    ''' resolves.
    ''' </summary>
    Private Sub ParseQD(pFormula As String)
        Dim parser As New SQLBuilder.XLF2QD(pFormula)
        For i = 0 To _params.Count - 1
            parser.AddParameter(i + 1, _params(i))
        Next
        ' DTB is published in the client context before BuildQD runs.
        Csla.ApplicationContext.ClientContext("DTB") = _DTB
        _QD = parser.BuildQD
    End Sub
#End Region

    ''' <summary>
    ''' ParseXML replaces only the query, so DTB stays empty and LDG stays A even though ToXML
    ''' writes both as attributes. With Nothing, the blank query is kept and DTB takes the current
    ''' BE code.
    ''' </summary>
    Public Sub New(ele As XElement, CellAddress As String, ws As String)

        _ws = ws
        _Pos = CellAddress
        _QD = SQLBuilder.QD.BlankQD("PXL")
        _QD.Descriptn = "PXL"

        If Not ele Is Nothing Then
            ParseXML(ele)
        Else
            If ele Is Nothing Then
                _DTB = Context.velvatixContext.CurrentBECode
            End If
        End If
    End Sub

    Public Function MyCellAddress() As String
        If String.IsNullOrEmpty(_ws) Then
            Return _Pos
        Else
            Return String.Format("'{0}'!{1}", _ws, _Pos)
        End If
    End Function

#Region "Properties"
    Public Property Source As String
        Get
            Return _QD.AnalQ0
        End Get
        Set(ByVal value As String)
            _QD.AnalQ0 = value
        End Set
    End Property

    Public Property DTB As String
        Get
            Return _DTB
        End Get
        Set(ByVal value As String)
            _DTB = value
        End Set
    End Property

    Public Property LDG As String
        Get
            Return _LDG
        End Get
        Set(ByVal value As String)
            _LDG = value
        End Set
    End Property

    Public ReadOnly Property Filters As SQLBuilder.QDFields
        Get
            Return _QD.Filters
        End Get
    End Property

    Public ReadOnly Property Selected As SQLBuilder.QDFields
        Get
            Return _QD.Selected
        End Get
    End Property

    ''' <summary>
    ''' Recreates a blank PXL query if _QD has become Nothing, so callers always receive an object.
    ''' </summary>
    Public Function MyQD() As SQLBuilder.QD

        If _QD Is Nothing Then
            _QD = SQLBuilder.QD.BlankQD("PXL")
            _QD.Descriptn = "PXL"
        End If

        Return _QD
    End Function

    ''' <summary>
    ''' Turns a stored value into the value to use and writes it to the ByRef result; Extract
    ''' pre-loads result with the original value.
    ''' </summary>
    Private Sub ReadCellIfNeeded(Addr As String, ByRef result As String)

        Addr = Addr.Trim
        ' A leading apostrophe marks a literal, so 'X01 becomes X01. A sheet-qualified reference
        ' such as 'Data'!B3 also starts with an apostrophe, which is why the second test sends it
        ' to the delegate instead.
        If Addr.MatchesRegExp("^'", True) AndAlso Not Addr.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then
            result = Regex.Replace(Addr, "^'", String.Empty)
        ElseIf Addr.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then
            If String.IsNullOrEmpty(_ws) Then
                _IsCellAddress.Invoke(Addr, result)
            Else
                _IsCellAddress.Invoke(String.Format("'{0}'!{1}", _ws, Addr), result)
            End If
        Else
            ' Anything else, including sheet-qualified references and plain codes, goes to the
            ' delegate unchanged.
            _IsCellAddress.Invoke(Addr, result)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Without a delegate, the stored codes and filter bounds are used as they are.
    ''' </summary>
    Public Function Extract() As DataTable

        Dim qdx_DTB As String = DTB
        Dim qdx_LDG As String = LDG

        If Not _IsCellAddress Is Nothing Then

            ' The resolved database code is published to the client context right after
            ' resolution, ahead of the ledger, the filters and the query run.
            ReadCellIfNeeded(DTB, qdx_DTB)
            Csla.ApplicationContext.ClientContext("DTB") = qdx_DTB
            ReadCellIfNeeded(LDG, qdx_LDG)

            'filters..
            For Each fx As SQLBuilder.Field In Filters
                ' Bounds are written back onto the Field objects held by _QD, so after this call
                ' Filters hold resolved values rather than addresses, and a later Create call
                ' writes those values.
                Dim tmp As String = fx.FilterFrom
                If Not String.IsNullOrEmpty(fx.FilterFrom) Then
                    ReadCellIfNeeded(fx.FilterFrom, tmp)
                    fx.FilterFrom = Nz(tmp, "!")
                End If
                Dim tmpTo As String = fx.FilterTo
                If Not String.IsNullOrEmpty(fx.FilterTo) Then
                    ReadCellIfNeeded(fx.FilterTo, tmpTo)
                    fx.FilterTo = Nz(tmpTo, "!")
                End If
            Next

        End If

        ' The check runs on the live query after the filter bounds have been replaced, so it sees
        ' the resolved values.
        If Not MyQD.IsValidForSQL Then
            ExceptionThower.BusinessRuleStop("Query is not valid to run")
        End If
        ' The query runs on a clone, with every apostrophe removed from both codes: a code still
        ' reading 'X01 is passed as X01.
        Return MyQD.Clone().Extract(qdx_DTB.Replace("'", String.Empty), qdx_LDG.Replace("'", String.Empty))
    End Function

    ''' <summary>
    ''' The delegate field is NonSerialized, so it is assigned to the copy explicitly; the copy
    ''' shares the same delegate instance.
    ''' </summary>
    Public Function Clone() As TT_VELSARIA
        Dim cl As TT_VELSARIA = CloneObject(Me)
        cl._IsCellAddress = _IsCellAddress
        Return cl
    End Function

#Region "Create Functions"
    ''' <summary>
    ''' Writes =TT_VELSARIA_EB("body",pos[,params]), where body is header, filters (if any) and
    ''' outputs joined by commas. Parameters are appended as stored, unresolved, so parsing the
    ''' formula again maps each {P}n back to the same reference.
    ''' </summary>
    Public Function CreateFormular() As String
        _write_params = New List(Of String)
        Dim pars As New List(Of String)

        ' Header must run before Filters_Part so the database and ledger codes take the lowest {P}
        ' numbers; Output_Part adds none.
        pars.Add(Header)
        Dim fltrs As String = Filters_Part()
        If Not String.IsNullOrEmpty(fltrs) Then pars.Add(fltrs)
        pars.Add(Output_Part)
        Dim pst As String = String.Join(",", pars.ToArray)
        Dim sep As String = ","

        ' With DTB C2 reported as a cell, LDG A, Source GL, no filters and one SUM output on code
        ' AMT at A1, the result is
        ' =TT_VELSARIA_EB("0,2,{P}1,GL,V=4,F=A,K=\LA\Ledger,E=1,O=AMT,",A1,C2).
        If _write_params Is Nothing OrElse _write_params.Count = 0 Then

            ' XElement serves only to concatenate text: Value joins the added strings and Trim
            ' drops the line break and indent around them.
            Dim ele1 As New XElement("velsaria")
            ele1.Add("
                   =TT_VELSARIA_EB(""")
            ele1.Add(pst)
            ele1.Add("""")
            ele1.Add(sep)
            ele1.Add(_Pos)
            ele1.Add(")
               ")

            Return ele1.Value.Trim
        Else

            Dim ele As New XElement("velsaria")
            ele.Add("
                   =TT_VELSARIA_EB(""")
            ele.Add(pst)
            ele.Add("""")
            ele.Add(sep)
            ele.Add(_Pos)
            ele.Add(sep)
            ele.Add(String.Join(sep, _write_params.ToArray))
            ele.Add(")
               ")

            Return ele.Value.Trim
        End If
    End Function

    ''' <summary>
    ''' Tag form &lt;#TT_VELSARIA_EB("body";pos;params)&gt; uses semicolons, and each parameter is
    ''' written as the value the delegate gives for it; with no delegate, each is written empty.
    ''' </summary>
    Public Function CreateTag() As String

        _write_params = New List(Of String)
        Dim pars As New List(Of String)

        pars.Add(Header)
        Dim fltrs As String = Filters_Part()
        If Not String.IsNullOrEmpty(fltrs) Then pars.Add(fltrs)
        pars.Add(Output_Part)
        Dim pst As String = String.Join(",", pars.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then

            Dim ele As New XElement("velsaria")
            ele.Add("
                   <#TT_VELSARIA_EB(""")
            ele.Add(pst)
            ele.Add(""";")
            ele.Add(_Pos)
            ele.Add(")>
               ")

            Return ele.Value.Trim
        Else

            Dim tmp_params As New List(Of String)
            For Each s As String In _write_params
                Dim tmp As String = String.Empty
                If Not _IsCellAddress Is Nothing Then _IsCellAddress.Invoke(s, tmp)
                ' The M or $M test looks at the original parameter text; a match wraps the
                ' resolved value as <#value>.
                If s.MatchesRegExp("^M|^\$M", True) Then
                    tmp = String.Format("<#{0}>", tmp)
                End If
                ' A resolved value that itself looks like a cell address gets a leading
                ' apostrophe, so ReadCellIfNeeded later treats it as a literal instead of reading
                ' that cell.
                If tmp.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then tmp = "'" & tmp
                tmp_params.Add(tmp)
            Next

            Dim ele As New XElement("velsaria")
            ele.Add("
                   <#TT_VELSARIA_EB(""")
            ele.Add(pst)
            ele.Add(""";")
            ele.Add(_Pos)
            ele.Add(";")
            ele.Add(String.Join(";", tmp_params.ToArray))
            ele.Add(")>
               ")

            Return ele.Value.Trim
        End If
    End Function

    ''' <summary>
    ''' Like CreateFormular, but parameters are written resolved as in CreateTag, separated by
    ''' commas and without the M wrapping.
    ''' </summary>
    Public Function CreateComment() As String

        _write_params = New List(Of String)
        Dim pars As New List(Of String)

        pars.Add(Header)
        Dim fltrs As String = Filters_Part()
        If Not String.IsNullOrEmpty(fltrs) Then pars.Add(fltrs)
        pars.Add(Output_Part)
        Dim pst As String = String.Join(",", pars.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then

            Dim ele As New XElement("velsaria")
            ele.Add("
                   =TT_VELSARIA_EB(""")
            ele.Add(pst)
            ele.Add(""",")
            ele.Add(_Pos)
            ele.Add(")
               ")

            Return ele.Value.Trim
        Else

            Dim tmp_params As New List(Of String)
            For Each s As String In _write_params
                Dim tmp As String = String.Empty
                If Not _IsCellAddress Is Nothing Then _IsCellAddress.Invoke(s, tmp)
                If tmp.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then tmp = "'" & tmp
                tmp_params.Add(tmp)
            Next

            Dim ele As New XElement("velsaria")
            ele.Add("
                   =TT_VELSARIA_EB(""")
            ele.Add(pst)
            ele.Add(""",")
            ele.Add(_Pos)
            ele.Add(",")
            ele.Add(String.Join(",", tmp_params.ToArray))
            ele.Add(")
               ")

            Return ele.Value.Trim
        End If
    End Function

    ''' <summary>
    ''' Like CreateTag, including the M wrapping and apostrophe rule, but prefixed USER TABLE( and
    ''' closed with ) alone.
    ''' </summary>
    Public Function CreateUserTableTag() As String

        _write_params = New List(Of String)
        Dim pars As New List(Of String)

        pars.Add(Header)
        Dim fltrs As String = Filters_Part()
        If Not String.IsNullOrEmpty(fltrs) Then pars.Add(fltrs)
        pars.Add(Output_Part)
        Dim pst As String = String.Join(",", pars.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then

            Dim ele As New XElement("velsaria")
            ele.Add("
                   USER TABLE(""")
            ele.Add(pst)
            ele.Add(""";")
            ele.Add(_Pos)
            ele.Add(")
               ")

            Return ele.Value.Trim
        Else

            Dim tmp_params As New List(Of String)
            For Each s As String In _write_params
                Dim tmp As String = String.Empty
                If Not _IsCellAddress Is Nothing Then _IsCellAddress.Invoke(s, tmp)
                If s.MatchesRegExp("^M|^\$M", True) Then
                    tmp = String.Format("<#{0}>", tmp)
                End If
                If tmp.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then tmp = "'" & tmp
                tmp_params.Add(tmp)
            Next

            Dim ele As New XElement("velsaria")
            ele.Add("
                   USER TABLE(""")
            ele.Add(pst)
            ele.Add(""";")
            ele.Add(_Pos)
            ele.Add(";")
            ele.Add(String.Join(";", tmp_params.ToArray))
            ele.Add(")
               ")

            Return ele.Value.Trim
        End If
    End Function

    ''' <summary>
    ''' Uses the query's own XML form, with both string arguments empty.
    ''' </summary>
    Public Function CreateQDXML() As String
        Return MyQD.ToXElement("", "").ToString
    End Function

    Public Function ToXML() As String

        ' Code, Descriptn and AnalQ0 are fixed literals, so Source is not carried; for selections,
        ' the FilterFrom and FilterTo attributes hold SubFieldStart and SubFieldLen.
        Dim ele = <QD Code="PXL" Descriptn="PXL" AnalQ0="CJH" DTB=<%= DTB %> LDG=<%= LDG %>>
                      <%= From f In MyQD.Filters Select <Filter Code=<%= f.TreeCode %> Description=<%= f.Description %> FType=<%= f.FType %> FilterFrom=<%= f.FilterFrom %> FilterTo=<%= f.FilterTo %>/> %>
                      <%= From f In MyQD.Selected Select <Selection Code=<%= f.TreeCode %> Description=<%= f.Description %> FType=<%= f.FType %> FilterFrom=<%= f.SubFieldStart %> FilterTo=<%= f.SubFieldLen %> Agregate=<%= f.Agregate %> Expression=<%= f.Expression %>/> %>
                  </QD>

        Return ele.ToString
    End Function

    ''' <summary>
    ''' Replaces the whole query; DTB, LDG and _params are left as they are.
    ''' </summary>
    Public Sub ParseXML(ele As XElement)
        _QD = SQLBuilder.QD.GetQD(ele)
    End Sub

    ''' <summary>
    ''' Builds 0,2,&lt;db&gt;,&lt;source&gt;,V=4,F=&lt;ledger&gt;,K=\LA\Ledger, the layout
    ''' GetDatabaseCode and GetLedgerCode read back. A code holding a &lt;#...&gt; marker, or one
    ''' the delegate reports as a cell, moves into _write_params and is replaced by {P}n, n being
    ''' the new list length.
    ''' </summary>
    Private Function Header() As String

        Dim qdx_DTB As String = DTB
        If qdx_DTB.MatchesRegExp("<#.+>", True) Then
            _write_params.Add(qdx_DTB)
            qdx_DTB = "{P}" & _write_params.Count
        ElseIf Not _IsCellAddress Is Nothing AndAlso _IsCellAddress.Invoke(DTB, String.Empty) Then
            _write_params.Add(DTB)
            qdx_DTB = "{P}" & _write_params.Count
        End If

        Dim qdx_LDG As String = LDG
        If qdx_LDG.MatchesRegExp("<#.+>", True) Then
            _write_params.Add(qdx_LDG)
            qdx_LDG = "{P}" & _write_params.Count
        ElseIf Not _IsCellAddress Is Nothing AndAlso _IsCellAddress.Invoke(LDG, String.Empty) Then
            _write_params.Add(LDG)
            qdx_LDG = "{P}" & _write_params.Count
        End If

        Dim ele As New XElement("f")

        ele.Add("0,2,")
        ele.Add(qdx_DTB)
        ele.Add(",")
        ele.Add(Source)
        ele.Add(",V=4,F=")
        ele.Add(qdx_LDG)
        ele.Add(",K=\LA\Ledger")

        Return ele.Value.Trim

    End Function

    ''' <summary>
    ''' Writes one F=from,T=to,K=code entry per filter, highest FieldID first, continuing Header's
    ''' {P}n numbering.
    ''' </summary>
    Private Function Filters_Part() As String
        Dim fltrs As New List(Of String)
        For Each flt As SQLBuilder.Field In Filters.OrderByDescending(Function(flt1) flt1.FieldID).ToList
            Dim tmp_F As String = flt.FilterFrom
            ' The empty branch keeps a leading-apostrophe literal as written, apostrophe included,
            ' so it is taken for neither a marker nor a cell; a sheet-qualified address falls
            ' through to the later tests.
            If tmp_F.MatchesRegExp("^'", True) AndAlso Not tmp_F.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then
            ElseIf flt.FilterFrom.MatchesRegExp("<#.+>", True) Then
                _write_params.Add(flt.FilterFrom)
                tmp_F = "{P}" & _write_params.Count
            ElseIf Not _IsCellAddress Is Nothing AndAlso _IsCellAddress.Invoke(flt.FilterFrom, String.Empty) Then
                _write_params.Add(flt.FilterFrom)
                tmp_F = "{P}" & _write_params.Count
            End If

            Dim tmp_T As String = flt.FilterTo
            If tmp_T.MatchesRegExp("^'", True) AndAlso Not tmp_T.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$", True) Then
            ElseIf flt.FilterTo.MatchesRegExp("<#.+>", True) Then
                _write_params.Add(flt.FilterTo)
                tmp_T = "{P}" & _write_params.Count
            ElseIf Not String.IsNullOrEmpty(flt.FilterTo) AndAlso Not _IsCellAddress Is Nothing AndAlso _IsCellAddress.Invoke(tmp_T, String.Empty) Then
                _write_params.Add(flt.FilterTo)
                tmp_T = "{P}" & _write_params.Count
            End If

            Dim ele As New XElement("f")

            ele.Add("F=")
            ele.Add(tmp_F)
            ele.Add(",T=")
            ele.Add(tmp_T)
            ele.Add(",K=")
            ele.Add(flt.Code)

            fltrs.Add(ele.Value.Trim)
        Next

        Return String.Join(",", fltrs.ToArray)
    End Function

    ''' <summary>
    ''' Writes E=&lt;aggregate number&gt;,O=&lt;code&gt; per selected field, adding C=SSLL when
    ''' SubFieldStart is above zero.
    ''' </summary>
    Private Function Output_Part() As String

        Dim outputs As New List(Of String)

        For Each flt As SQLBuilder.Field In Selected

            ' Start and length are zero-padded to two digits each: start 3 and length 5 give
            ' C=0305; values above 99 produce more digits.
            If flt.SubFieldStart > 0 Then

                Dim ele As New XElement("o")

                ele.Add("E=")
                ele.Add(Aggregate2Number(flt.Agregate))
                ele.Add(",O=")
                ele.Add(flt.Code)
                ele.Add(",C=")
                ele.Add(String.Format("{0:00}{1:00}", flt.SubFieldStart, flt.SubFieldLen))

                outputs.Add(ele.Value.Trim)

            Else

                Dim ele As New XElement("o")

                ele.Add("E=")
                ele.Add(Aggregate2Number(flt.Agregate))
                ele.Add(",O=")
                ele.Add(flt.Code)

                outputs.Add(ele.Value.Trim)

            End If
        Next

        ' A trailing comma is always appended, so with no selections the result is a lone comma
        ' and the formula body always ends in one.
        Return String.Join(",", outputs.ToArray) & ","

    End Function

    ''' <summary>
    ''' Maps an aggregate name to 1 through 8 by matching it against the STR_ constants; the Integer
    ''' is returned as a String.
    ''' </summary>
    Private Shared Function Aggregate2Number(ByVal pAggr As String) As String
        Dim vAggr As String = pAggr

        Select Case vAggr
            Case STR_SUM, STR_SUM
                Return 1
            Case STR_COUNT, STR_COUNT
                Return 2
            Case STR_AVERAGE, STR_AVERAGE
                Return 3
            Case STR_MINIMUM, STR_MINIMUM
                Return 4
            Case STR_MAXIMUM, STR_MAXIMUM
                Return 5
            Case STR_DISTINCTSUM, STR_DISTINCTSUM
                Return 6
            Case STR_DISTINCTCOUNT, STR_DISTINCTCOUNT
                Return 7
            Case STR_DISTINCTAVERAGE, STR_DISTINCTAVERAGE
                Return 8
            ' Any other name, including Nothing, yields an empty string, written as E= with no
            ' number.
            Case Else
                Return String.Empty
        End Select
    End Function
#End Region

End Class

End Namespace
