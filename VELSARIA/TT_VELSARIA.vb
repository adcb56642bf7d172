' Converts a query definition (QD) tied to one worksheet cell to and from text, and runs it.
' Parsing starts from either a TT_VELSARIA_EB formula or an XElement: formula arguments after the
' quoted string go into _params, and {P}n placeholders are resolved against them. Writing goes
' through Header, Filters_Part and Output_Part, which replace cell references with {P}n
' placeholders and collect the references in _write_params, so those parts must be built before
' the parameter list is joined. Extract resolves cell references through the _IsCellAddress
' delegate and runs a clone of the QD. The delegate is not serialized, so the caller must set it.
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports velvatix.Helper
Imports velvatix
Imports velvatix.BO
Imports velvatix.BO.SQLBuilder
Imports velvatix.Converter
Imports System.Xml
Imports System.Xml.Linq

Namespace Global.VELSARIA
''' <summary>
''' Converts between a TT_VELSARIA_EB spreadsheet formula (or XML) and a QD query, and runs the query.
''' Parameters are numbered {P}1, {P}2 and so on, both when parsing and when writing.
''' </summary>
<Serializable()> Public Class TT_VELSARIA

    ''' <summary>
    ''' The lookbehind needs a double quote followed by a separator before the match, so nothing
    ''' inside the quoted formula qualifies. Each match is a run of characters other than comma, ')'
    ''' and ';'. For =TT_VELSARIA_EB("…",A1,B2,C3) the matches are A1, B2 and C3.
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

    ''' <summary>
    ''' Used two ways. Header and Filters_Part use its Boolean result to test whether a text is a
    ''' cell reference. ReadCellIfNeeded and the Create methods use it to get a cell's value in the
    ''' second argument. Every caller checks it for Nothing except ReadCellIfNeeded, which relies on
    ''' Extract's check.
    ''' </summary>
    <NonSerialized()> Public _IsCellAddress As Delegation.IsCellAddress
    Dim _formula As String = String.Empty
    Dim _params As New List(Of String)
    ''' <summary>
    ''' Written back as the first argument after the quoted formula text, and used by MyCellAddress.
    ''' </summary>
    Dim _Pos As String = "A1"
    Dim _ws As String = String.Empty

    Dim _QD As velvatix.BO.SQLBuilder.QD
    Dim _DTB As String = String.Empty
    Dim _LDG As String = "A"

    ''' <summary>
    ''' Rebuilt at the start of each Create method. Header, then Filters_Part, append to it in
    ''' order, so the placeholder {P}n always refers to entry n, counting from 1.
    ''' </summary>
    Dim _write_params As New List(Of String)
#Region "Intialize"
    Public Sub New(ByVal FormularText As String, ByVal CellAddress As String, ByVal ws As String)
        _ws = ws
        _Pos = CellAddress
        ' Guarantees a QD exists even when the text is not parsed. ParseQD replaces it on the
        ' formula path.
        _QD = velvatix.BO.SQLBuilder.QD.BlankQD("PXL")
        _QD.Descriptn = "PXL"

        ' A non-empty text without TT_VELSARIA_EB is not parsed, so DTB stays empty and LDG stays "A".
        ' Only an empty text falls back to the current BE code.
        If FormularText.MatchesRegExp("TT_VELSARIA_EB", True) Then
            SplitFormula(FormularText)
            _DTB = GetDatabaseCode()
            _LDG = GetLedgerCode()
            ' {P}n is resolved to _params(n - 1). For example, {P}2 with _params = [B2, C3] gives
            ' C3. Here n must not exceed the number of formula arguments after the cell position.
            If _DTB.StartsWith("{P}") Then
                _DTB = _params((_DTB.Replace("{P}", String.Empty)).ToInteger() - 1)
            End If
            If _LDG.StartsWith("{P}") Then
                _LDG = _params((_LDG.Replace("{P}", String.Empty)).ToInteger() - 1)
            End If

            ' Runs after DTB is resolved, because ParseQD places _DTB in the client context before
            ' building the QD.
            ParseQD(FormularText)
        ElseIf String.IsNullOrEmpty(FormularText) Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End If
    End Sub
    Private Sub SplitFormula(ByVal ParseString As String)
        ' Keeps the text between the first double quote and the next one, trimmed. Later code
        ' reads the DTB and LDG codes from this text.
        _formula = Regex.Match(ParseString, "(?<=[\""])[^\""]+").Value.Trim
        Dim re_col As MatchCollection = Regex.Matches(ParseString, RegexCellParams)
        If 1 < re_col.Count Then
            ' Starts at 1 because the first match is the cell position, not a parameter. For
            ' ("…",A1,B2,C3) this leaves _params = [B2, C3], so {P}1 is B2.
            For i = 1 To re_col.Count - 1
                _params.Add(re_col(i).Value)
            Next
        End If
    End Sub
    Private Function GetDatabaseCode() As String
        ' The database code is the field right after "0,2,", which is where Header writes it.
        Dim strRegexDTB = "(?<=0\,2\,)[^\,]+"
        Return Regex.Match(_formula, strRegexDTB).Value
    End Function
    Private Function GetLedgerCode() As String
        ' Filter parts also contain F=…,K=, so only the F= value directly before the Ledger key is
        ' taken. Both slash forms are accepted, but Header writes the backslash form.
        Dim strRegexLDG = "(?<=F\=)[^\,]+(?=\,K\=\/LA\/Ledger)|(?<=F\=)[^\,]+(?=\,K\=\\LA\\Ledger)"
        Return Regex.Match(_formula, strRegexLDG).Value
    End Function
    Private Sub ParseQD(ByVal pFormula As String)
        Dim _bo As New velvatix.BO.SQLBuilder.XLF2QD(pFormula)
        ' XLF2QD receives the parameters numbered from 1, matching the {P}n numbering in the
        ' formula.
        For i = 0 To _params.Count - 1 Step 1
            _bo.AddParameter(i + 1, _params(i))
        Next
        Csla.ApplicationContext.ClientContext("DTB") = _DTB
        _QD = _bo.BuildQD()
    End Sub
    Public Sub New(ByVal ele As XElement, ByVal CellAddress As String, ByVal ws As String)
        _ws = ws
        _Pos = CellAddress

        ' Unlike the formula constructor, the blank QD's name includes the cell address.
        _QD = velvatix.BO.SQLBuilder.QD.BlankQD("PXL" & CellAddress)
        _QD.Descriptn = "PXL"

        ' A missing element falls back to the current BE code for DTB, while LDG keeps its default
        ' "A".
        If Not ele Is Nothing Then
            ParseXML(ele)
        ElseIf ele Is Nothing Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End If
    End Sub
#End Region


#Region "Properties"
    ''' <summary>
    ''' With _ws "Data" and _Pos "B3" the result is 'Data'!B3. With no worksheet it is just B3.
    ''' </summary>
    Public Function MyCellAddress() As String
        If String.IsNullOrEmpty(_ws) Then
            Return _Pos
        Else
            Return [String].Format("'{0}'!{1}", _ws, _Pos)
        End If
    End Function
    ''' <summary>
    ''' Maps to the QD's AnalQ0 value, which Header writes as the third field of the formula header.
    ''' </summary>
    Public Property Source() As String
        Get
            Return Me._QD.AnalQ0
        End Get
        Set(ByVal value As String)
            Me._QD.AnalQ0 = value
        End Set
    End Property
    Public Property DTB() As String
        Get
            Return _DTB
        End Get
        Set(ByVal value As String)
            _DTB = value
        End Set
    End Property
    Public Property LDG() As String
        Get
            Return _LDG
        End Get
        Set(ByVal value As String)
            _LDG = value
        End Set
    End Property
    Public ReadOnly Property Filters() As velvatix.BO.SQLBuilder.QDFields
        Get
            Return _QD.Filters
        End Get
    End Property
    Public ReadOnly Property Selected() As velvatix.BO.SQLBuilder.QDFields
        Get
            Return _QD.Selected
        End Get
    End Property

    ''' <summary>
    ''' Recreates a blank QD if _QD has been cleared, so callers never receive Nothing.
    ''' </summary>
    Public Function MyQD() As velvatix.BO.SQLBuilder.QD
        If _QD Is Nothing Then
            _QD = velvatix.BO.SQLBuilder.QD.BlankQD("PXL")
            _QD.Descriptn = "PXL"
        End If
        Return _QD
    End Function

#End Region

    ''' <summary>
    ''' Handles three cases. A text starting with an apostrophe that is not a sheet-qualified
    ''' address such as 'Data'!B3 is a literal: "'ABC" gives "ABC". A bare A1-style address
    ''' (optional $, 1 to 3 letters, 1 to 5 digits) is qualified with the worksheet: "$B$3" with _ws
    ''' "Data" becomes 'Data'!$B$3. Any other text goes to the delegate unchanged.
    ''' </summary>
    Private Sub ReadCellIfNeeded(ByVal Addr As String, ByRef result As String)
        Addr = Addr.Trim
        If Addr.MatchesRegExp("^'", True) _
            AndAlso Not Addr.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then
            result = Regex.Replace(Addr, "^'", String.Empty)
            Return
        End If
        If Addr.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then
            If String.IsNullOrEmpty(_ws) Then
                _IsCellAddress(Addr, result)
            Else
                _IsCellAddress(String.Format("'{0}'!{1}", _ws, Addr), result)
            End If

        Else
            _IsCellAddress(Addr, result)
        End If
    End Sub

#Region "Extract"
    Public Function Extract() As DataTable

        ' Works on copies, so resolving cells leaves the DTB and LDG properties holding their
        ' references.
        Dim DTBCode As String = DTB
        Dim LDGCode As String = LDG
        If Not Me._IsCellAddress Is Nothing Then
            ReadCellIfNeeded(DTB, DTBCode)
            ' The resolved database code goes into the client context before the query runs.
            Csla.ApplicationContext.ClientContext("DTB") = DTBCode
            ReadCellIfNeeded(LDG, LDGCode)

            ' Unlike DTB and LDG, filter values are written back into the QD's fields. After this
            ' loop they hold resolved values, not cell references.
            For Each fFil As velvatix.BO.SQLBuilder.Field In Me.Filters
                Dim v As String = fFil.FilterFrom
                If Not String.IsNullOrEmpty(fFil.FilterFrom) Then
                    ReadCellIfNeeded(fFil.FilterFrom, v)
                    fFil.FilterFrom = v.Nz("!")
                End If

                Dim v2 As String = fFil.FilterTo
                If Not String.IsNullOrEmpty(fFil.FilterTo) Then
                    ReadCellIfNeeded(fFil.FilterTo, v2)
                    fFil.FilterTo = v2.Nz("!")
                End If
            Next

        End If

        ' A QD that fails IsValidForSQL stops with a business rule exception instead of running.
        If Not Me.MyQD.IsValidForSQL Then

            ExceptionThower.BusinessRuleStop("Query is not valid to run")
        End If
        ' Runs on a CSLA clone, so the extraction does not touch the held QD. Apostrophes are
        ' stripped from both codes.
        Return CType(Me.MyQD, Csla.BusinessBase(Of velvatix.BO.SQLBuilder.QD)).Clone.Extract(DTBCode.Replace("'", ""), LDGCode.Replace("'", ""))

    End Function

    Public Function Clone() As TT_VELSARIA
        Dim cc As TT_VELSARIA = CloneObject(Me)
        ' The delegate field is marked NonSerialized, so it is copied to the clone explicitly to
        ' keep cell resolution working.
        cc._IsCellAddress = Me._IsCellAddress
        Return cc
    End Function
#End Region

#Region "Output"


    ''' <summary>
    ''' Builds =TT_VELSARIA_EB("header,filters,outputs,"&lt;sep&gt;&lt;pos&gt;[&lt;sep&gt;params]).
    ''' The XElement only concatenates the added strings: Value joins them, and Trim removes the
    ''' whitespace from the multi-line literals. Output_Part ends with a comma, so the quoted text
    ''' always ends with one. The separator falls back to "," when the setting is empty.
    ''' </summary>
    Public Function CreateFormular() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim xls As XName = NS.GetName("velsaria")

        ' Reset before Header runs. Otherwise placeholder numbers would continue from an earlier
        ' call.
        _write_params = New List(Of String)


        Dim ll As New List(Of String)
        ll.Add(Header())
        Dim substr As String = Filters_Part()
        If Not String.IsNullOrEmpty(substr) Then
            ll.Add(substr)
        End If
        ll.Add(Output_Part())

        ' The filters part is left out when there are no filters, so no empty item appears between
        ' the header and the outputs.
        Dim ff As String = String.Join(",", ll.ToArray)
        Dim _sepr As String = SettingsProvider._Variable_Seperator.Nz(",")

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then
            Dim FMX As XElement = New XElement(xls)
            FMX.Add("
                   =TT_VELSARIA_EB(""")
            FMX.Add(ff)
            FMX.Add("""")
            FMX.Add(_sepr)
            FMX.Add(_Pos)
            FMX.Add(")
               ")
            Return FMX.Value.Trim
        End If

        Dim PRM As XElement = New XElement(xls)
        PRM.Add("
                   =TT_VELSARIA_EB(""")
        PRM.Add(ff)
        PRM.Add("""")
        PRM.Add(_sepr)
        PRM.Add(_Pos)
        PRM.Add(_sepr)
        PRM.Add(String.Join(_sepr, _write_params.ToArray))
        PRM.Add(")
               ")

        Return PRM.Value.Trim
    End Function
    ''' <summary>
    ''' Same quoted text as CreateFormular, but wrapped as &lt;#TT_VELSARIA_EB(…)&gt; with ";"
    ''' separators. Each collected reference is replaced by the delegate's value. The value stays
    ''' empty when no delegate is set.
    ''' </summary>
    Public Function CreateTag() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim xls As XName = NS.GetName("velsaria")

        _write_params = New List(Of String)


        Dim ll As New List(Of String)
        ll.Add(Header())
        Dim substr As String = Filters_Part()
        If Not String.IsNullOrEmpty(substr) Then
            ll.Add(substr)
        End If
        ll.Add(Output_Part())
        Dim ff As String = String.Join(",", ll.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then
            Dim FMX As XElement = New XElement(xls)
            FMX.Add("
                   <#TT_VELSARIA_EB(""")
            FMX.Add(ff)
            FMX.Add(""";")
            FMX.Add(_Pos)
            FMX.Add(")>
               ")
            Return FMX.Value.Trim
        End If


        Dim cl As New List(Of String)

        For Each itm As String In _write_params
            Dim mn As String = String.Empty
            If Not _IsCellAddress Is Nothing Then _IsCellAddress(itm, mn)
            ' References starting with M or $M are marked as <#value>, the same marker that Header
            ' and Filters_Part turn back into a parameter.
            If itm.MatchesRegExp("^M|^\$M") Then mn = String.Format("<#{0}>", mn)
            ' An apostrophe before an address-like value makes ReadCellIfNeeded treat it as a
            ' literal later, instead of reading that cell.
            If mn.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then mn = "'" + mn
            cl.Add(mn)
        Next

        Dim FM As XElement = New XElement(xls)
        FM.Add("
                   <#TT_VELSARIA_EB(""")
        FM.Add(ff)
        FM.Add(""";")
        FM.Add(_Pos)
        FM.Add(";")
        FM.Add(String.Join(";", cl.ToArray))
        FM.Add(")>
               ")
        Return FM.Value.Trim
    End Function
    ''' <summary>
    ''' Uses "=" and "," like a formula, but substitutes the delegate's values for the references
    ''' and does not add &lt;#…&gt; markers for M references.
    ''' </summary>
    Public Function CreateComment() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim xls As XName = NS.GetName("velsaria")

        _write_params = New List(Of String)


        Dim ll As New List(Of String)
        ll.Add(Header())
        Dim substr As String = Filters_Part()
        If Not String.IsNullOrEmpty(substr) Then
            ll.Add(substr)
        End If
        ll.Add(Output_Part())
        Dim ff As String = String.Join(",", ll.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then
            Dim FMX As XElement = New XElement(xls)
            FMX.Add("
                   =TT_VELSARIA_EB(""")
            FMX.Add(ff)
            FMX.Add(""",")
            FMX.Add(_Pos)
            FMX.Add(")
               ")
            Return FMX.Value.Trim
        End If

        Dim cl As New List(Of String)

        For Each itm As String In _write_params
            Dim mn As String = String.Empty
            If Not _IsCellAddress Is Nothing Then _IsCellAddress(itm, mn)
            If mn.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then mn = "'" + mn
            cl.Add(mn)
        Next

        Dim FM As XElement = New XElement(xls)
        FM.Add("
                   =TT_VELSARIA_EB(""")
        FM.Add(ff)
        FM.Add(""",")
        FM.Add(_Pos)
        FM.Add(",")
        FM.Add(String.Join(",", cl.ToArray))
        FM.Add(")
               ")
        Return FM.Value.Trim
    End Function
    ''' <summary>
    ''' Same layout as CreateTag, with the USER TABLE( prefix in place of the &lt;#TT_VELSARIA_EB(
    ''' wrapper.
    ''' </summary>
    Public Function CreateUserTableTag() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim xls As XName = NS.GetName("velsaria")

        _write_params = New List(Of String)


        Dim ll As New List(Of String)
        ll.Add(Header())
        Dim substr As String = Filters_Part()
        If Not String.IsNullOrEmpty(substr) Then
            ll.Add(substr)
        End If
        ll.Add(Output_Part())
        Dim ff As String = String.Join(",", ll.ToArray)

        If _write_params Is Nothing OrElse _write_params.Count = 0 Then
            Dim FMX As XElement = New XElement(xls)
            FMX.Add("
                   USER TABLE(""")
            FMX.Add(ff)
            FMX.Add(""";")
            FMX.Add(_Pos)
            FMX.Add(")
               ")
            Return FMX.Value.Trim
        End If


        Dim cl As New List(Of String)

        For Each itm As String In _write_params
            Dim mn As String = String.Empty
            If Not _IsCellAddress Is Nothing Then _IsCellAddress(itm, mn)
            If itm.MatchesRegExp("^M|^\$M") Then mn = String.Format("<#{0}>", mn)
            If mn.MatchesRegExp("^\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then mn = "'" + mn
            cl.Add(mn)
        Next

        Dim FM As XElement = New XElement(xls)
        FM.Add("
                   USER TABLE(""")
        FM.Add(ff)
        FM.Add(""";")
        FM.Add(_Pos)
        FM.Add(";")
        FM.Add(String.Join(";", cl.ToArray))
        FM.Add(")
               ")
        Return FM.Value.Trim
    End Function
    ''' <summary>
    ''' Serializes the QD with DTB and LDG, then replaces each DTB, LDG, FilterFrom and FilterTo
    ''' attribute value that starts with M or $M with &lt;#value&gt; from the delegate. The patterns
    ''' only match values whose closing quote is followed by whitespace.
    ''' </summary>
    Public Function CreateQDXML() As String
        Dim re As String = Me.MyQD.ToXElement(Me.DTB, Me.LDG).ToString

        TextLogger.Debug("Create XML from Qd: {0}", re)

        Dim rex As String = Regex.Match(re, "(?<=\sDTB\=\"")[^\""]+(?=\""\s)", RegexOptions.IgnoreCase).Value
        If rex.MatchesRegExp("^M|^\$M") Then
            Dim mn = String.Empty
            If Not Me._IsCellAddress Is Nothing Then _IsCellAddress(rex, mn)
            re = Regex.Replace(re, "(?<=\sDTB\=\"")[^\""]+(?=\""\s)", String.Format("<#{0}>", mn))
        End If
        Dim rexLDG As String = Regex.Match(re, "(?<=\sLDG\=\"")[^\""]+(?=\""\s)", RegexOptions.IgnoreCase).Value
        If rexLDG.MatchesRegExp("^M|^\$M") Then
            Dim mn = String.Empty
            If Not Me._IsCellAddress Is Nothing Then _IsCellAddress(rexLDG, mn)
            re = Regex.Replace(re, "(?<=\sLDG\=\"")[^\""]+(?=\""\s)", String.Format("<#{0}>", mn))
        End If
        Dim col As MatchCollection = Regex.Matches(re, "(?<=\sFilterFrom\=\"")[^\""]+(?=\""\s)", RegexOptions.IgnoreCase)
        For Each m As Match In col
            If m.Value.MatchesRegExp("^M|^\$M") Then
                Dim mn = String.Empty
                If Not Me._IsCellAddress Is Nothing Then _IsCellAddress(m.Value, mn)
                TextLogger.Debug("Evaluate from value {0} = {1}", m.Value, mn)
                Dim mxs As String = String.Format("FilterFrom=""{0}""", m.Value)
                Dim mxsN As String = String.Format("FilterFrom=""<#{0}>""", mn)
                ' String.Replace changes every attribute with this exact value at once. A later
                ' match with the same value then finds nothing left to replace.
                re = re.Replace(mxs, mxsN)
            End If
        Next


        Dim cols As MatchCollection = Regex.Matches(re, "(?<=\sFilterTo\=\"")[^\""]+(?=\""\s)", RegexOptions.IgnoreCase)
        For Each m As Match In cols
            If m.Value.MatchesRegExp("^M|^\$M") Then
                Dim mn = String.Empty
                If Not Me._IsCellAddress Is Nothing Then _IsCellAddress(m.Value, mn)
                TextLogger.Debug("Evaluate to value {0} = {1}", m.Value)
                Dim mxs As String = String.Format("FilterTo=""{0}""", m.Value)
                Dim mxsN As String = String.Format("FilterTo=""<#{0}>""", mn)
                re = re.Replace(mxs, mxsN)
            End If
        Next

        ' XML serialization escaped the inserted markers. Unescaping makes them appear as <#…> in
        ' the returned text.
        re = Regex.Replace(re, "&lt;", "<")
        re = Regex.Replace(re, "&gt;", ">")

        TextLogger.Flush()
        Return re
    End Function
#End Region

#Region "Input"
    ''' <summary>
    ''' DTB and LDG are taken from the QD's own fields, replacing any earlier values.
    ''' </summary>
    Public Sub ParseXML(ByVal ele As XElement)
        Me._QD = velvatix.BO.SQLBuilder.QD.GetQD(ele)
        Me._DTB = Me._QD._XL_DTB
        Me._LDG = Me._QD._XL_LDG
    End Sub

#End Region
#Region "Create tag"
    ''' <summary>
    ''' Produces "0,2,&lt;DTB&gt;,&lt;Source&gt;,V=4,F=&lt;LDG&gt;,K=\LA\Ledger", the layout
    ''' GetDatabaseCode and GetLedgerCode read. For example, with DTB "B2" reported as a cell by the
    ''' delegate and LDG "A" not reported, the result is
    ''' "0,2,{P}1,&lt;Source&gt;,V=4,F=A,K=\LA\Ledger" and _write_params = [B2]. DTB is always
    ''' numbered before LDG.
    ''' </summary>
    Private Function Header() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim HD As XName = NS.GetName("f")
        Dim mDTB = DTB
        If mDTB.MatchesRegExp("<#.+>") Then
            _write_params.Add(mDTB)
            mDTB = "{P}" + _write_params.Count.ToString
        Else
            If Not _IsCellAddress Is Nothing Then
                If _IsCellAddress(DTB, String.Empty) Then
                    _write_params.Add(DTB)
                    mDTB = "{P}" + _write_params.Count.ToString
                End If
            End If
        End If
        Dim mLDG = LDG
        If mLDG.MatchesRegExp("<#.+>") Then
            _write_params.Add(mLDG)
            mLDG = "{P}" + _write_params.Count.ToString
        Else
            If Not _IsCellAddress Is Nothing Then
                If _IsCellAddress(LDG, String.Empty) Then
                    _write_params.Add(LDG)
                    mLDG = "{P}" + _write_params.Count.ToString
                End If
            End If
        End If

        Dim HE As XElement = New XElement(HD)
        HE.Add("0,2,")
        HE.Add(mDTB)
        HE.Add(",")
        HE.Add(Me.Source)
        HE.Add(",V=4,F=")
        HE.Add(mLDG)
        HE.Add(",K=\LA\Ledger")

        Return HE.Value.Trim
    End Function
    ''' <summary>
    ''' Filters are written in descending FieldID order as "F=from,T=to,K=code", joined by commas.
    ''' Numbering continues from Header: after a DTB parameter, a filter from C5 becomes {P}2.
    ''' </summary>
    Private Function Filters_Part() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim FF As XName = NS.GetName("f")

        Dim ll As New List(Of String)
        For Each flt As velvatix.BO.SQLBuilder.Field In Me.Filters.ToList.OrderByDescending(Function(flt1) flt1.FieldID)
            Dim fFrom As String = flt.FilterFrom
            ' An apostrophe literal that is not a sheet-qualified address is written as is and
            ' never becomes a parameter.
            If fFrom.MatchesRegExp("^'") AndAlso Not fFrom.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then
            Else
                If flt.FilterFrom.MatchesRegExp("<#.+>") Then
                    _write_params.Add(flt.FilterFrom)
                    fFrom = "{P}" + _write_params.Count.ToString
                Else
                    If Not _IsCellAddress Is Nothing Then
                        If _IsCellAddress(flt.FilterFrom, String.Empty) Then
                            _write_params.Add(flt.FilterFrom)
                            fFrom = "{P}" + _write_params.Count.ToString
                        End If
                    End If
                End If
            End If

            Dim fTo As String = flt.FilterTo
            If fTo.MatchesRegExp("^'") AndAlso Not fTo.MatchesRegExp("\'\!\${0,1}[A-Za-z]{1,3}\${0,1}[0-9]{1,5}$") Then
            Else
                If flt.FilterTo.MatchesRegExp("<#.+>") Then
                    _write_params.Add(flt.FilterTo)
                    fTo = "{P}" + _write_params.Count.ToString
                Else
                    ' FilterTo is tested only when non-empty, whereas FilterFrom is passed to the
                    ' delegate even when empty.
                    If Not String.IsNullOrEmpty(flt.FilterTo) AndAlso Not _IsCellAddress Is Nothing Then
                        If _IsCellAddress(fTo, String.Empty) Then
                            _write_params.Add(flt.FilterTo)
                            fTo = "{P}" + _write_params.Count.ToString
                        End If
                    End If
                End If
            End If

            ll.Add(New XElement(FF, "F=", fFrom, ",T=", fTo, ",K=", flt.Code).Value.Trim)

        Next
        Return String.Join(",", ll.ToArray)
    End Function
    ''' <summary>
    ''' Each selected field becomes "E=&lt;code&gt;,O=&lt;field&gt;", with ",C=SSLL" when a
    ''' sub-field start is set. For example, start 3 and length 12 give C=0312. A trailing comma is
    ''' always added, so with no selected fields the result is ",".
    ''' </summary>
    Private Function Output_Part() As String
        Dim NS As XNamespace = XNamespace.Get("")
        Dim [OF] As XName = NS.GetName("o")

        Dim ll As New List(Of String)
        For Each flt As velvatix.BO.SQLBuilder.Field In Me.Selected
            Dim Calculation As String = Aggregate2Number(flt.Agregate)
            If flt._reversedSum Then
                ' A reversed sum negates the aggregate code: SUM becomes "-1".
                Calculation = "-" + Calculation
            End If
            If 0 < flt.SubFieldStart Then
                ll.Add(New XElement([OF], "E=", Calculation, ",O=", flt.Code, ",C=", String.Format("{0:00}{1:00}", flt.SubFieldStart, flt.SubFieldLen)).Value.Trim)
            Else
                ll.Add(New XElement([OF], "E=", Calculation, ",O=", flt.Code).Value.Trim)
            End If
        Next

        Return String.Join(",", ll.ToArray) & ","
    End Function
    ''' <summary>
    ''' Maps SUM, COUNT, AVG, MIN, MAX and the three DISTINCT forms to 1 through 8. The integers
    ''' become strings through the function's String return type. Any other aggregate gives an empty
    ''' string, which leaves E= empty, or just "-" when the sum is reversed.
    ''' </summary>
    Private Shared Function Aggregate2Number(ByVal pAggr As String) As String
        Select Case pAggr
            Case STR_SUM
                Return 1
            Case STR_COUNT
                Return 2
            Case STR_AVERAGE
                Return 3
            Case STR_MINIMUM
                Return 4
            Case STR_MAXIMUM
                Return 5
            Case STR_DISTINCTSUM
                Return 6
            Case STR_DISTINCTCOUNT
                Return 7
            Case STR_DISTINCTAVERAGE
                Return 8
            Case Else
                Return String.Empty
        End Select
    End Function
#End Region

End Class
End Namespace
