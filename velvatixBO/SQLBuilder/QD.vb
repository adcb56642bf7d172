Imports System.IO
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' A query definition: a data source (AnalQ0, see QDA), the selected fields (aggregates,
    ''' aliases, order, expressions), the filters and the grid layout. Kept in velvatix_RFMSC
    ''' (table QDS, LOOKUP = DAG) as the XML of ToXElement, or built ad hoc. BuildSQL gives the
    ''' SELECT (source aliased by its code, a link by its path, e.g. [LA\CA]); Extract runs it.
    ''' </summary>
    <Serializable()>
    Public Class QD
        Inherits BusinessBase(Of QD)

        Friend Const TB As String = "QDS"

        Private _DTB As String = String.Empty
        Private _qdId As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _analQ0 As String = String.Empty
        Private _share As Boolean
        Private _dag As String = String.Empty
        Private _owner As String = String.Empty
        Private _layout As String = String.Empty
        Private ReadOnly _selected As New QDFields
        Private ReadOnly _filters As New QDFields
        ''' <summary>Output columns are named by the field descriptions instead of MyCode.</summary>
        Public _Description_As_Output_Alias As Boolean
        ''' <summary>GROUP BY the selected fields even without an aggregate.</summary>
        Public _doGrouping As Boolean
        ''' <summary>Entity and ledger written in the XML the query was read from.</summary>
        Public _XL_DTB As String = String.Empty
        Public _XL_LDG As String = String.Empty

#Region " Properties "

        Public ReadOnly Property QdId As String
            Get
                Return _qdId
            End Get
        End Property

        Public Property Descriptn As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                ' A null value becomes an empty string, but unlike AnalQ0, DAG and Owner the
                ' description is not trimmed.
                _descriptn = If(value, String.Empty)
                PropertyHasChanged("Descriptn")
            End Set
        End Property

        ''' <summary>
        ''' This is a read-only second name for the same field as Descriptn.
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return _descriptn
            End Get
        End Property

        ''' <summary>The data source code.</summary>
        Public Property AnalQ0 As String
            Get
                Return _analQ0
            End Get
            Set(ByVal value As String)
                ' The code is trimmed because it is looked up in QDAInfoList.GetSchema and also
                ' becomes the SQL alias of the main table.
                _analQ0 = If(value, String.Empty).Trim
                PropertyHasChanged("AnalQ0")
            End Set
        End Property

        ''' <summary>
        ''' SchemaId returns the same code as AnalQ0.
        ''' </summary>
        Public ReadOnly Property SchemaId As String
            Get
                Return _analQ0
            End Get
        End Property

        Public Property Share As Boolean
            Get
                Return _share
            End Get
            Set(ByVal value As Boolean)
                _share = value
                PropertyHasChanged("Share")
            End Set
        End Property

        Public Property DAG As String
            Get
                Return _dag
            End Get
            Set(ByVal value As String)
                _dag = If(value, String.Empty).Trim
                PropertyHasChanged("DAG")
            End Set
        End Property

        Public Property Owner As String
            Get
                Return _owner
            End Get
            Set(ByVal value As String)
                _owner = If(value, String.Empty).Trim
                PropertyHasChanged("Owner")
            End Set
        End Property

        ''' <summary>The saved grid layout, base64.</summary>
        Public Property Layout As String
            Get
                Return _layout
            End Get
            Set(ByVal value As String)
                _layout = If(value, String.Empty)
                PropertyHasChanged("Layout")
            End Set
        End Property

        Public ReadOnly Property Selected As QDFields
            Get
                Return _selected
            End Get
        End Property

        Public ReadOnly Property Filters As QDFields
            Get
                Return _filters
            End Get
        End Property

        ''' <summary>The connection of the data source when it has its own, else empty (the default one).</summary>
        Public ReadOnly Property MyDedicatedConStr As String
            Get
                ' An unknown source code also yields an empty string here, the same result as a
                ' source without its own connection.
                Dim q As QDA = QDAInfoList.GetSchema(_analQ0)
                Return If(q Is Nothing, String.Empty, q.ConStr)
            End Get
        End Property

        Public ReadOnly Property IsValidForSQL As Boolean
            Get
                ' Only the source code is checked, not the fields. SqlBuilder can infer a source
                ' from the field codes when AnalQ0 is empty, yet this property is False in that
                ' case.
                Return QDAInfoList.GetSchema(_analQ0) IsNot Nothing
            End Get
        End Property

        Public Function BrokenRules() As String
            Return BrokenRulesCollection.ToString
        End Function

        Protected Overrides Function GetIdValue() As Object
            Return _qdId
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' These rules are checked in the constructor and after reading XML, so a query read
            ' without an AnalQ0 attribute starts out broken.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "QdId")
            ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "AnalQ0")
        End Sub

#End Region

#Region " Fields "

        Public Sub AddSelectedField(ByVal pCode As String)
            AddSelectedField(New Field(String.Empty, pCode))
        End Sub

        Public Sub AddSelectedField(ByVal f As Field)
            ' MarkDirty is called because changing a collection does not go through
            ' PropertyHasChanged.
            _selected.AddField(f)
            MarkDirty()
        End Sub

        Public Sub AddSelectedAgregatedField(ByVal pAgregate As String, ByVal pCode As String)
            AddSelectedField(New Field(pAgregate, pCode))
        End Sub

        Public Sub AddFilter(ByVal f As Field)
            _filters.AddField(f)
            MarkDirty()
        End Sub

        Public Sub AddFilter(ByVal pCode As String, Optional ByVal FType As String = "", Optional ByVal FilterFrom As String = "", Optional ByVal FilterTo As String = "")
            Dim f As New Field(String.Empty, pCode, String.Empty, FType)
            ' Null bounds become empty strings, so WhereText and ToXElement never see Nothing.
            f.FilterFrom = If(FilterFrom, String.Empty)
            f.FilterTo = If(FilterTo, String.Empty)
            AddFilter(f)
        End Sub

        ''' <summary>
        ''' Adds a filter (value = FilterFrom) for each key that names a field of the data source,
        ''' with or without the source prefix and in any case; other keys are skipped.
        ''' </summary>
        Public Sub AddFilterDictionary(ByVal dic As Dictionary(Of String, String))
            If dic Is Nothing Then Return
            For Each kv In dic
                Dim f As Field = Nothing
                ' ContainsField resolves the key to the data source's own field, which gives the
                ' canonical code and type used for the filter; unmatched keys are ignored.
                If String.IsNullOrEmpty(kv.Key) OrElse Not SelectionList.ContainsField(_analQ0, kv.Key, f) Then Continue For
                ' The dictionary value becomes FilterFrom, and FilterTo stays empty.
                AddFilter(f.Code, f.FType, kv.Value)
            Next
        End Sub

        ''' <summary>
        ''' Puts the dictionary's values into the filters: "{KEY}" inside FilterFrom/FilterTo is
        ''' replaced, and a parameter filter named KEY (P1...) takes the value.
        ''' </summary>
        Public Sub DecorateFilters(ByVal dic As Dictionary(Of String, String))
            If dic Is Nothing Then Return
            For Each f In _filters
                For Each kv In dic
                    ' Regex.Escape makes the key literal. For example, key "A.B" gives the pattern
                    ' \{A\.B\}, and IgnoreCase lets "{a.b}" match too.
                    Dim token As String = "\{" & Regex.Escape(kv.Key) & "\}"
                    Dim v As String = If(kv.Value, String.Empty)
                    ' "$" is doubled because Regex.Replace reads it as a substitution; without
                    ' this, a value "$0" would put the matched "{KEY}" back instead of the text
                    ' "$0".
                    f.FilterFrom = Regex.Replace(If(f.FilterFrom, String.Empty), token, v.Replace("$", "$$"), RegexOptions.IgnoreCase)
                    f.FilterTo = Regex.Replace(If(f.FilterTo, String.Empty), token, v.Replace("$", "$$"), RegexOptions.IgnoreCase)
                    ' For a parameter filter whose column is named after the key, the whole
                    ' FilterFrom is overwritten, after the token substitution above.
                    If f.isUserDefinedParameter AndAlso f.ColumnPart.Equals(kv.Key, StringComparison.OrdinalIgnoreCase) Then f.FilterFrom = v
                Next
            Next
        End Sub

        ''' <summary>Makes this the receivable ledger query (see QDFactory.MakeUp_ARLedgerQuery).</summary>
        Public Sub MakeUp_ARLedgerQuery()
            QDFactory.MakeUp_ARLedgerQuery(Me)
        End Sub

        ''' <summary>The tokens ("@NAME") of the filters whose values are put into the SQL text.</summary>
        Public Function DetectAdhocParams() As List(Of String)
            ' Extract replaces each of these codes in the SQL text; WhereText leaves ad hoc
            ' filters out.
            Return _filters.Where(Function(f) f.isAdhoc).Select(Function(f) f.MyCode).Distinct(StringComparer.OrdinalIgnoreCase).ToList
        End Function

        ''' <summary>
        ''' The detail rows behind one row of this query (dic: output column name to value, "!" for
        ''' blank): each plain selected field becomes a fixed filter on its value, and the fields are
        ''' selected without aggregates or grouping.
        ''' </summary>
        Public Function GetDrillDownQD(ByVal dic As Dictionary(Of String, String)) As QD
            ' Clone copies the whole query, so the original filters stay in force and the
            ' drill-down filters are added to them.
            Dim q As QD = Clone()
            q._selected.Clear()
            q._doGrouping = False
            For Each f In _selected
                Dim v As String = Nothing
                ' Only a plain column can become a filter: no aggregate, no expression, not "*",
                ' present in dic under its output name, and not a substring starting after the
                ' first character.
                If f.Agregate = String.Empty AndAlso f.Expression = String.Empty AndAlso f.ColumnPart <> "*" AndAlso dic IsNot Nothing AndAlso dic.TryGetValue(OutName(f), v) AndAlso f.SubFieldStart <= 1 Then
                    Dim flt As New Field(String.Empty, f.Code, String.Empty, f.FType)
                    ' A null or empty cell becomes "!", the blank marker. Otherwise the value is
                    ' trimmed, so " 40 " becomes "40".
                    v = If(String.IsNullOrEmpty(v), "!", v.Trim)
                    ' When the selected column shows only its leading part (SubFieldStart 1), "^="
                    ' is prefixed. For example, "40" becomes "^=40", while "!" is left unchanged.
                    flt.FilterFrom = If(f.SubFieldStart = 1 AndAlso v <> "!", "^=" & v, v)
                    flt._IsFixFilter = True
                    ' Forced-AND filters are ANDed in WhereText whatever the grouping by code, so
                    ' a drill-down value cannot be widened by other filters on the same field.
                    flt._forcedAND = True
                    q.AddFilter(flt)
                End If
                ' Every selected field is copied, matched or not. Substring, expression and order
                ' are kept, but the aggregate and sign reversal are dropped, so the rows are
                ' details.
                Dim d As Field = f.CloneFilter
                d.Agregate = String.Empty
                d._reversedSum = False
                q._selected.AddField(d)
            Next
            Return q
        End Function

#End Region

#Region " SQL "

        ''' <summary>Output column name of a selected field.</summary>
        Private Function OutName(ByVal f As Field) As String
            ' SELECT aliases, ORDER BY, DecorateTable and the drill-down keys all use this name,
            ' so they agree. With the flag set and description "Amount", the column is [Amount].
            Return If(_Description_As_Output_Alias AndAlso Not String.IsNullOrEmpty(f.Description), f.Description, f.MyCode)
        End Function

        ''' <summary>An expression over output columns ("[A] * 2"), computed in the DataTable after the query.</summary>
        Private Shared Function IsFormula(ByVal f As Field) As Boolean
            ' Any "[" marks a formula. Formulas are left out of SELECT and ORDER BY and added by
            ' AddFormularColumns, and in filters the field's column is used instead of the
            ' expression.
            Return f.Expression.Contains("[")
        End Function

        ''' <summary>Table names with {XXX} (entity) and {LLL} (ledger, "A" read as "L") filled in.</summary>
        Friend Shared Function ResolveTable(ByVal lookup As String, ByVal dtb As String, ByVal ldg As String) As String
            ' For example, "T_{XXX}_{LLL}" with entity "ABC" and ledger "A" gives "T_ABC_L". Every
            ' "A" is replaced, so "BA" becomes "BL", and an empty ledger gives "L".
            Return lookup.Replace("{XXX}", dtb).Replace("{LLL}", If(String.IsNullOrEmpty(ldg), "L", ldg.Replace("A", "L")))
        End Function

        Public Function BuildSQL(Optional ByVal pDTB As String = "", Optional ByVal pLDG As String = "") As String
            ' A fresh builder is made for each call, so joins never carry over between calls.
            Return New SqlBuilder(Me, pDTB, pLDG).SelectText
        End Function

        ''' <summary>"WHERE ..." of the filters (source alias = its code), or "" without conditions.</summary>
        Public Function BuildWhere() As String
            ' Empty arguments make the builder fall back to the entity and ledger from the XML,
            ' then to the current context.
            Dim w As String = New SqlBuilder(Me, String.Empty, String.Empty).WhereText
            Return If(w = String.Empty, String.Empty, "WHERE " & w)
        End Function

        ''' <summary>Runs the query (on the data source's own connection when it has one).</summary>
        Public Function Extract(Optional ByVal pDTB As String = "", Optional ByVal pLDG As String = "") As DataTable
            Dim sql As String = BuildSQL(pDTB, pLDG)
            For Each p In DetectAdhocParams()
                ' The values of ad hoc filters reach the query only through these text
                ' replacements of their "@NAME" tokens in the built SQL.
                sql = sql.Replace(p, _filters.getFieldByCode(p, False).FilterFromDBValue)
            Next
            Dim dt As DataTable = SQLCommander.Extract(sql, MyDedicatedConStr, 0)
            ' Captions are set first. The formula columns are then added, and their expressions
            ' reference the output columns already in the table.
            DecorateTable(dt)
            AddFormularColumns(dt)
            Return dt
        End Function

        ''' <summary>Column captions from the field descriptions.</summary>
        Public Sub DecorateTable(ByVal dt As DataTable)
            For Each f In _selected
                ' Columns not found under the output name, such as those returned by a "*" field,
                ' keep their default captions.
                If dt.Columns.Contains(OutName(f)) Then dt.Columns(OutName(f)).Caption = f.Description
            Next
        End Sub

        ''' <summary>Adds the formula fields as computed columns (DataColumn expressions).</summary>
        Public Sub AddFormularColumns(ByVal dt As DataTable)
            For Each f In _selected.Where(AddressOf IsFormula)
                ' An existing column is skipped, so calling this twice does not fail on a
                ' duplicate name.
                If dt.Columns.Contains(f.MyCode) Then Continue For
                ' The type comes from the FType prefix: "N1..." gives Integer, any other "N..."
                ' (such as "N2") gives Decimal, and anything else gives String.
                Dim t As Type = If(f.FType.StartsWith("N1"), GetType(Integer), If(f.FType.StartsWith("N"), GetType(Decimal), GetType(String)))
                Try
                    ' An expression that DataTable rejects is logged, and the table is returned
                    ' without that column.
                    dt.Columns.Add(f.MyCode, t, f.Expression).Caption = f.Description
                Catch ex As Exception
                    TextLogger.Log(ex)
                End Try
            Next
        End Sub

        ''' <summary>Builds the SQL text of one query; links are joined as the fields need them.</summary>
        Private Class SqlBuilder
            Private ReadOnly _qd As QD
            Private ReadOnly _dtb As String
            Private ReadOnly _ldg As String
            Private ReadOnly _root As QDA
            ''' <summary>
            ''' Joins are kept in the order they were added. Column joins a parent link before its
            ''' child, so each ON clause refers only to aliases already in scope.
            ''' </summary>
            Private ReadOnly _joins As New List(Of String)
            ''' <summary>
            ''' The map is keyed by alias path, ignoring case, so "ROOT\la" and "ROOT\LA" share one
            ''' join. The main source is registered under its own code.
            ''' </summary>
            Private ReadOnly _aliases As New Dictionary(Of String, QDA)(StringComparer.OrdinalIgnoreCase)

            Public Sub New(ByVal pQD As QD, ByVal pDTB As String, ByVal pLDG As String)
                _qd = pQD
                ' The value is taken from the argument first, then from the XML, then from the
                ' context; FirstOf skips empty values and cell markers.
                _dtb = FirstOf(pDTB, pQD._XL_DTB, Context.velvatixContext.CurrentBECode)
                _ldg = FirstOf(pLDG, pQD._XL_LDG, Context.velvatixContext.CurrentLDG)
                Dim code As String = pQD._analQ0
                ' Without a source code, the first field whose leading code segment is a known
                ' source is used. For example, "CUST\NAME" yields "CUST".
                If code = String.Empty Then code = pQD._selected.Concat(pQD._filters).Select(Function(f) f.Code.Split("\"c)(0)).FirstOrDefault(Function(c) QDAInfoList.GetSchema(c) IsNot Nothing)
                _root = QDAInfoList.GetSchema(code)
                ' An unknown or undetermined source is reported through
                ' ExceptionThower.BusinessRuleStop, with both codes in the message.
                If _root Is Nothing Then ExceptionThower.BusinessRuleStop("Data source {0} of query {1} is not defined", code, pQD._qdId)
                _aliases(_root.Code) = _root
            End Sub

            ''' <summary>The first value that is set and is not a cell marker (&lt;#...&gt; or {P}n).</summary>
            Private Shared Function FirstOf(ByVal ParamArray values() As String) As String
                ' For example, ("", "<#B2>", " ABC ") gives "ABC", and values that are all empty
                ' or all markers give "".
                Return If(values.FirstOrDefault(Function(v) Not String.IsNullOrEmpty(v) AndAlso Not v.MatchesRegExp("^<#|^\{P\}")), String.Empty).Trim
            End Function

            Private Shared Function Quote(ByVal name As String) As String
                ' This uses T-SQL bracket quoting: "a]b" becomes "[a]]b]".
                Return "[" & name.Replace("]", "]]") & "]"
            End Function

            Private Function Table(ByVal q As QDA) As String
                Dim t As String = ResolveTable(q.LookUp, _dtb, _ldg).Trim
                ' A bare table name is used as it is, while a lookup containing spaces, such as a
                ' SELECT, is wrapped in parentheses as a derived table unless it already starts
                ' with "(".
                Return If(t.StartsWith("(") OrElse Not t.Contains(" "), t, "(" & t & ")")
            End Function

            Private Function ScopeCondition(ByVal q As QDA, ByVal aliasPath As String) As String
                ' When the source has a scope column, it must equal the current entity code,
                ' formatted by QDFilter.Text; otherwise there is no condition.
                Return If(String.IsNullOrEmpty(q.Scope), Nothing, Quote(aliasPath) & "." & Quote(q.Scope) & " = " & QDFilter.Text(_dtb))
            End Function

            ''' <summary>Joins link pLink of source q (alias parentPath) once; returns the link's alias path.</summary>
            Private Function JoinLink(ByVal q As QDA, ByVal parentPath As String, ByVal pLink As String, ByVal row As XElement, ByVal path As String) As QDA
                Dim target As QDA = Nothing
                ' A path that is already joined returns its cached source, so each link is joined
                ' only once per statement.
                If _aliases.TryGetValue(path, target) Then Return target
                target = If(row.@source Is Nothing, Nothing, QDAInfoList.GetSchema(row.@source))
                ' A link without a known source gets a table-only QDA from its lookup.
                If target Is Nothing Then target = QDA.ForTable(pLink, row.@lookup)
                Dim conds As New List(Of String)
                ' An overridden join takes precedence over the link's join attribute. Pairs are
                ' "parentCol=childCol;...", so "CUST=CODE" gives [ROOT\LA].[CODE] = [ROOT].[CUST].
                For Each pair In If(OverridenJoins.GetJoin(q.Code, pLink), If(row.@join, String.Empty)).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim p() As String = pair.Split("="c)
                    ' In a term without "=", p(0) and the last element are the same, so the column
                    ' is matched by the same name on both sides.
                    Dim parentCol As String = p(0).Trim
                    ' A quoted constant becomes a Unicode literal: "'X'=TYPE" gives [path].[TYPE]
                    ' = N'X'.
                    Dim parentSql As String = If(parentCol.StartsWith("'"), "N" & parentCol, Quote(parentPath) & "." & Quote(parentCol))
                    conds.Add(Quote(path) & "." & Quote(p(p.Length - 1).Trim) & " = " & parentSql)
                Next
                Dim sc As String = ScopeCondition(target, path)
                If sc IsNot Nothing Then conds.Add(sc)
                ' With no condition at all, "1 = 1" keeps the ON clause valid and joins every row.
                If conds.Count = 0 Then conds.Add("1 = 1")
                ' A LEFT OUTER JOIN keeps parent rows that have no linked row.
                _joins.Add("LEFT OUTER JOIN " & Table(target) & " " & Quote(path) & " ON " & String.Join(" AND ", conds))
                _aliases(path) = target
                Return target
            End Function

            ''' <summary>The SQL of a field's column (joining the links of its path); fType receives its type.</summary>
            Private Function Column(ByVal f As Field, ByRef fType As String) As String
                ' For example, field "ROOT\LA\CA\NAME" has path "ROOT\LA\CA" and column "NAME".
                Dim segs As New List(Of String)(If(f.PathPart = String.Empty, New String() {}, f.PathPart.Split("\"c)))
                ' A leading main-source code is optional, so "LA\CA" and "ROOT\LA\CA" resolve the
                ' same way.
                If segs.Count > 0 AndAlso segs(0).Equals(_root.Code, StringComparison.OrdinalIgnoreCase) Then segs.RemoveAt(0)
                Dim q As QDA = _root
                Dim path As String = _root.Code
                For Each s In segs
                    Dim row As XElement = Nothing
                    If Not q.Links.TryGetValue(s, row) Then ExceptionThower.BusinessRuleStop("{0} is not linked to data source {1} (field {2})", s, q.Code, f.Code)
                    ' Each segment is joined against its parent's alias, so the path grows from
                    ' ROOT to ROOT\LA to ROOT\LA\CA.
                    q = JoinLink(q, path, s, row, path & "\" & s)
                    path &= "\" & s
                Next
                Dim col As String = f.ColumnPart
                ' "*" selects every column of that alias.
                If col = "*" Then Return Quote(path) & ".*"
                Dim cols = SelectionList.Columns(q, q.LookUp)
                Dim known As Field = cols.FirstOrDefault(Function(c) c.Code.Equals(col, StringComparison.OrdinalIgnoreCase))
                ' Extension links are searched only when the source lists its columns and the name
                ' is not among them; a source without a column list is trusted as written.
                If known Is Nothing AndAlso cols.Count > 0 Then
                    For Each ext In q.Links.Where(Function(l) l.Value.@ext = "Y")
                        Dim extTarget As QDA = If(ext.Value.@source Is Nothing, Nothing, QDAInfoList.GetSchema(ext.Value.@source))
                        known = SelectionList.Columns(extTarget, If(extTarget Is Nothing, ext.Value.@lookup, extTarget.LookUp)).FirstOrDefault(Function(c) c.Code.Equals(col, StringComparison.OrdinalIgnoreCase))
                        If known IsNot Nothing Then
                            ' Extension aliases use "+", as in "ROOT+EXT", so they cannot clash
                            ' with path links, and the first extension having the column wins.
                            JoinLink(q, path, ext.Key, ext.Value, path & "+" & ext.Key)
                            path &= "+" & ext.Key
                            Exit For
                        End If
                    Next
                End If
                ' An explicit FType wins, then the known column's type; otherwise fType is empty.
                fType = If(f.FType <> String.Empty OrElse known Is Nothing, f.FType, known.FType)
                Return Quote(path) & "." & Quote(col)
            End Function

            Private Shared Function Aggregate(ByVal agg As String, ByVal expr As String) As String
                ' SUM, COUNT, AVG, MIN or MAX are accepted, optionally with "DISTINCT", in any
                ' case. For example, "distinct count" gives COUNT(DISTINCT expr).
                Dim m As Match = Regex.Match(agg.Trim.ToUpper, "^(DISTINCT\s+)?(SUM|COUNT|AVG|MIN|MAX)$")
                If Not m.Success Then ExceptionThower.BusinessRuleStop("Unknown aggregate {0}", agg)
                Return m.Groups(2).Value & "(" & If(m.Groups(1).Success, "DISTINCT ", "") & expr & ")"
            End Function

            Public Function WhereText() As String
                Dim andParts As New List(Of String), orParts As New List(Of String), forced As New List(Of String)
                ' Parameter-style filters are left out. The rest are grouped by code, ignoring
                ' case.
                For Each g In _qd._filters.Where(Function(f) Not (f.isAdhoc OrElse f.isUserDefinedParameter OrElse f.isScriptParameters)).GroupBy(Function(f) f.Code.ToUpper)
                    Dim alts As New List(Of String)
                    Dim all As Boolean = False
                    For Each f In g
                        Dim t As String = String.Empty
                        ' Column is called even when an expression replaces it, so the field's
                        ' links are still joined.
                        Dim col As String = Column(f, t)
                        If f.Expression <> String.Empty AndAlso Not IsFormula(f) Then col = "(" & f.Expression & ")"
                        ' A missing length becomes 4000: start 3 with length 0 gives
                        ' SUBSTRING(col, 3, 4000).
                        If f.SubFieldStart > 0 Then col = String.Format("SUBSTRING({0}, {1}, {2})", col, f.SubFieldStart, If(f.SubFieldLen > 0, f.SubFieldLen, 4000))
                        Dim c As String = QDFilter.Condition(f, col, t)
                        If f._forcedAND Then
                            If c IsNot Nothing Then forced.Add(c)
                        ElseIf f._forcedOR Then
                            If c IsNot Nothing Then orParts.Add(c)
                        ElseIf c Is Nothing Then
                            ' A plain filter with no condition makes its whole code group
                            ' unrestricted, so that group's alternatives are dropped.
                            all = True
                        Else
                            alts.Add(c)
                        End If
                    Next
                    ' Alternatives for the same code are ORed, and different codes are ANDed.
                    If Not all AndAlso alts.Count > 0 Then andParts.Add(If(alts.Count = 1, alts(0), "(" & String.Join(" OR ", alts) & ")"))
                Next
                Dim main As String = String.Join(" AND ", andParts)
                ' For example, AND parts A and B with OR part C give ((A AND B) OR C). The OR
                ' parts are added only when there is at least one AND part.
                If andParts.Count > 0 AndAlso orParts.Count > 0 Then main = "((" & main & ") OR " & String.Join(" OR ", orParts) & ")"
                Dim sc As String = ScopeCondition(_root, _root.Code)
                If sc IsNot Nothing Then forced.Insert(0, sc)
                If main <> String.Empty Then forced.Add(main)
                ' The result is the scope condition first, then the forced-AND conditions, then
                ' the main clause, all joined by AND; empty means no WHERE.
                Return String.Join(" AND ", forced)
            End Function

            Public Function SelectText() As String
                Dim items As New List(Of String), groupBy As New List(Of String)
                ' The grouping flag starts from _doGrouping, and any aggregate also turns it on.
                Dim aggregated As Boolean = _qd._doGrouping
                ' With no selected fields, the query selects "*" from the main source.
                Dim fields As IEnumerable(Of Field) = If(_qd._selected.Count = 0, {New Field(String.Empty, "*")}, _qd._selected)
                For Each f In fields.Where(Function(x) Not IsFormula(x))
                    Dim t As String = String.Empty
                    ' An expression is used as written in parentheses, and Column is not called
                    ' for it, so its links are not joined here.
                    Dim expr As String = If(f.Expression <> String.Empty, "(" & f.Expression & ")", Column(f, t))
                    ' A "*" field gets no alias and is not grouped.
                    If f.ColumnPart = "*" AndAlso f.Expression = String.Empty Then
                        items.Add(expr)
                        Continue For
                    End If
                    If f.SubFieldStart > 0 Then expr = String.Format("SUBSTRING({0}, {1}, {2})", expr, f.SubFieldStart, If(f.SubFieldLen > 0, f.SubFieldLen, 4000))
                    If f.Agregate <> String.Empty Then
                        ' A reversed sum is negated, as in -SUM(x).
                        expr = If(f._reversedSum, "-", "") & Aggregate(f.Agregate, expr)
                        aggregated = True
                    ElseIf f.Expression = String.Empty Then
                        ' Only plain columns go into GROUP BY; expression fields are not added.
                        groupBy.Add(expr)
                    End If
                    items.Add(expr & " AS " & Quote(_qd.OutName(f)))
                Next
                ' WhereText runs before the joins are written, so joins needed only by filters are
                ' included in the FROM part.
                Dim where As String = WhereText()
                Dim sql As New List(Of String) From {"SELECT " & String.Join(", ", items), "FROM " & Table(_root) & " " & Quote(_root.Code)}
                sql.AddRange(_joins)
                If where <> String.Empty Then sql.Add("WHERE " & where)
                ' GROUP BY is written only when aggregating and there is at least one plain column
                ' to group by.
                If aggregated AndAlso groupBy.Count > 0 Then sql.Add("GROUP BY " & String.Join(", ", groupBy))
                ' The sign of OrderBy gives the direction and its size gives the rank: A=2 and
                ' B=-1 give ORDER BY [B] DESC, [A].
                Dim order = _qd._selected.Where(Function(f) f.OrderBy <> 0 AndAlso Not IsFormula(f)).OrderBy(Function(f) Math.Abs(f.OrderBy)).ToList
                If order.Count > 0 Then sql.Add("ORDER BY " & String.Join(", ", order.Select(Function(f) Quote(_qd.OutName(f)) & If(f.OrderBy < 0, " DESC", "")).ToArray))
                Return String.Join(vbCrLf, sql)
            End Function
        End Class

#End Region

#Region " Layout "

        Public Function GridLayout() As Stream
            ' The layout is base64, and an empty layout gives an empty stream.
            Return New MemoryStream(Convert.FromBase64String(_layout))
        End Function

        ''' <summary>Keeps the layout and writes it to the stored query.</summary>
        Public Sub SaveLayout(ByVal ms As MemoryStream)
            _layout = Convert.ToBase64String(ms.ToArray)
            ' StoreLayout saves a freshly read copy, so only the layout is written; other unsaved
            ' edits on this instance are not.
            StoreLayout(_layout)
        End Sub

        Public Sub ResetLayout()
            ' The stored layout is cleared, but this instance keeps its own _layout.
            StoreLayout(String.Empty)
        End Sub

        Private Sub StoreLayout(ByVal value As String)
            ' The query must already be stored under _qdId.
            Dim stored As QD = GetQD(_qdId)
            stored._layout = value
            stored.MarkDirty()
            stored.Save()
        End Sub

#End Region

#Region " XML "

        Private Shared Function YN(ByVal b As Boolean) As String
            ' False is written as an empty string, and FromXml treats anything but "Y" as False.
            Return If(b, "Y", String.Empty)
        End Function

        Public Function ToXElement(Optional ByVal pDTB As String = "", Optional ByVal pLDG As String = "") As XElement
            ' DTB and LDG come from the arguments and are read back into _XL_DTB and _XL_LDG.
            ' Selection reuses FilterFrom and FilterTo for substring start and length, and Alias
            ' is written only when it differs from the column.
            Return <QD Code=<%= _qdId %> Descriptn=<%= _descriptn %> AnalQ0=<%= _analQ0 %> DTB=<%= If(pDTB, "") %> LDG=<%= If(pLDG, "") %>
                       Share=<%= YN(_share) %> DAG=<%= _dag %> Owner=<%= _owner %> Grouping=<%= YN(_doGrouping) %> DescAlias=<%= YN(_Description_As_Output_Alias) %>>
                       <%= From f In _filters Select <Filter Code=<%= f.Code %> Description=<%= f.Description %> FType=<%= f.FType %> FilterFrom=<%= f.FilterFrom %> FilterTo=<%= f.FilterTo %>
                                                         Fix=<%= YN(f._IsFixFilter) %> ForcedAND=<%= YN(f._forcedAND) %> ForcedOR=<%= YN(f._forcedOR) %>/> %>
                       <%= From f In _selected Select <Selection Code=<%= f.Code %> Alias=<%= If(f.MyCode = f.ColumnPart, "", f.MyCode) %> Description=<%= f.Description %> FType=<%= f.FType %>
                                                          FilterFrom=<%= f.SubFieldStart %> FilterTo=<%= f.SubFieldLen %> Agregate=<%= f.Agregate %> Expression=<%= f.Expression %>
                                                          OrderBy=<%= f.OrderBy %> Reversed=<%= YN(f._reversedSum) %>/> %>
                       <Layout><%= _layout %></Layout>
                   </QD>
        End Function

        Private Shared Function FromXml(ByVal ele As XElement) As QD
            Dim q As New QD(If(ele.@Code, String.Empty))
            q._descriptn = If(ele.@Descriptn, String.Empty)
            q._analQ0 = If(ele.@AnalQ0, String.Empty)
            q._XL_DTB = If(ele.@DTB, String.Empty)
            q._XL_LDG = If(ele.@LDG, String.Empty)
            q._share = ele.@Share = "Y"
            q._dag = If(ele.@DAG, String.Empty)
            ' When the Owner attribute is absent, the owner set by the constructor (the current
            ' user) is kept.
            If ele.@Owner IsNot Nothing Then q._owner = ele.@Owner
            q._doGrouping = ele.@Grouping = "Y"
            q._Description_As_Output_Alias = ele.@DescAlias = "Y"
            q._layout = If(ele.<Layout>.Value, String.Empty)
            For Each e In ele.<Filter>
                Dim f As New Field(String.Empty, e.@Code, String.Empty, e.@FType)
                f.DecorateDescriptn(e.@Description)
                f.FilterFrom = If(e.@FilterFrom, String.Empty)
                f.FilterTo = If(e.@FilterTo, String.Empty)
                f._IsFixFilter = e.@Fix = "Y"
                f._forcedAND = e.@ForcedAND = "Y"
                f._forcedOR = e.@ForcedOR = "Y"
                q._filters.AddField(f)
            Next
            For Each e In ele.<Selection>
                Dim f As New Field(e.@Agregate, e.@Code, e.@Alias, e.@FType, e.@Reversed = "Y")
                f.DecorateDescriptn(e.@Description)
                ' Val turns a missing or empty attribute into 0.
                f.SubFieldStart = CInt(Val(e.@FilterFrom))
                f.SubFieldLen = CInt(Val(e.@FilterTo))
                f.Expression = If(e.@Expression, String.Empty)
                f.OrderBy = CInt(Val(e.@OrderBy))
                q._selected.AddField(f)
            Next
            Return q
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Private Sub New(ByVal pQdId As String)
            ' A new query takes the current entity and user, and the rules are checked at once, so
            ' it is broken until AnalQ0 is set.
            _qdId = If(pQdId, String.Empty).Trim
            _DTB = Context.velvatixContext.CurrentBECode
            _owner = Context.velvatixContext.CurrentUserCode
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>A new query, to be saved under pQdId.</summary>
        Public Shared Function NewQD(ByVal pQdId As String) As QD
            Return New QD(pQdId)
        End Function

        ''' <summary>A new query read from its XML (see ToXElement).</summary>
        Public Shared Function NewQD(ByVal ele As XElement) As QD
            Dim q As QD = FromXml(ele)
            ' The query stays new, so Save inserts it.
            q.ValidationRules.CheckRules()
            Return q
        End Function

        ''' <summary>An empty ad hoc query.</summary>
        Public Shared Function BlankQD(ByVal pQdId As String) As QD
            Return New QD(pQdId)
        End Function

        ''' <summary>
        ''' A system query built in code: new each time, but the description, access group and
        ''' layout saved under the same id (if any) are kept.
        ''' </summary>
        Public Shared Function SysNewQD(ByVal pQdId As String) As QD
            Dim q As New QD(pQdId)
            ' Only these three stored settings are carried over; fields and filters come from the
            ' calling code.
            If Exists(pQdId) Then
                Dim stored As QD = GetQD(pQdId)
                q._descriptn = stored._descriptn
                q._dag = stored._dag
                q._layout = stored._layout
            End If
            Return q
        End Function

        Public Shared Function GetQD(ByVal pQdId As String) As QD
            ' The criteria capture the current entity, so only that entity's queries are found.
            Return DataPortal.Fetch(Of QD)(New Criteria(pQdId))
        End Function

        ''' <summary>The query held by the XML (read back, not new).</summary>
        Public Shared Function GetQD(ByVal ele As XElement) As QD
            Dim q As QD = FromXml(ele)
            ' MarkOld makes a later Save an update rather than an insert.
            q.MarkOld()
            q.ValidationRules.CheckRules()
            Return q
        End Function

        Public Shared Function Exists(ByVal pQdId As String) As Boolean
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' This needs an exact key match, whereas ExistsLike trims and ignores case.
                Return (From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = dtb AndAlso r.VELVATIX_TB = TB AndAlso r.KEY_FIELDS = pQdId).Any
            End Using
        End Function

        ''' <summary>Finds a stored query whose id matches pQdId ignoring case and blanks; ExactQName receives its id.</summary>
        Public Shared Function ExistsLike(ByVal pQdId As String, ByRef ExactQName As String) As Boolean
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            Dim wanted As String = If(pQdId, String.Empty).Trim
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Keys are compared in memory: stored "Sales  " matches wanted " sales", and
                ' ExactQName receives "Sales".
                ExactQName = (From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = dtb AndAlso r.VELVATIX_TB = TB Select r.KEY_FIELDS).
                    AsEnumerable.Select(Function(k) k.Trim).FirstOrDefault(Function(k) k.Equals(wanted, StringComparison.OrdinalIgnoreCase))
            End Using
            Return ExactQName IsNot Nothing
        End Function

        Public Function CloneQD(ByVal pQdId As String) As QD
            Dim q As QD = Clone()
            q._qdId = If(pQdId, String.Empty).Trim
            ' MarkNew makes the next Save insert under the new id.
            q.MarkNew()
            q.ValidationRules.CheckRules()
            Return q
        End Function

        ''' <summary>Writes the query (also when only its fields changed) and refreshes the query list.</summary>
        Public Overrides Function Save() As QD
            ' MarkDirty makes the save go through even when only the field collections changed.
            MarkDirty()
            Dim q As QD = MyBase.Save()
            QDInfoList.InvalidateCache()
            Return q
        End Function

#End Region

#Region " Data Access "

        <Serializable()>
        Private Class Criteria
            Public ReadOnly QdId As String
            ''' <summary>
            ''' The entity is taken from the context when the criteria are made and travels with
            ''' them through the data portal.
            ''' </summary>
            Public ReadOnly DTB As String = Context.velvatixContext.CurrentBECode
            Public Sub New(ByVal pQdId As String)
                QdId = If(pQdId, String.Empty).Trim
            End Sub
        End Class

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Dim data As String = Nothing
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                data = (From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = criteria.DTB AndAlso r.VELVATIX_TB = TB AndAlso r.KEY_FIELDS = criteria.QdId Select r.PSM_DATA).FirstOrDefault
            End Using
            If data Is Nothing Then ExceptionThower.BusinessRuleStop("Query {0} does not exist", criteria.QdId)
            ' The XML is parsed into a temporary query and copied into this instance, which the
            ' data portal fills.
            Dim q As QD = FromXml(XElement.Parse(data))
            _qdId = criteria.QdId
            _DTB = criteria.DTB
            _descriptn = q._descriptn : _analQ0 = q._analQ0 : _share = q._share : _dag = q._dag : _owner = q._owner
            _layout = q._layout : _doGrouping = q._doGrouping : _Description_As_Output_Alias = q._Description_As_Output_Alias
            ' AddRange appends, relying on this instance's collections being empty at fetch.
            _selected.AddRange(q._selected)
            _filters.AddRange(q._filters)
            MarkOld()
            ValidationRules.CheckRules()
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' ToXElement is called without arguments here, so the stored DTB and LDG
                ' attributes are empty.
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, TB, _qdId, _dag, Today.ToSunDate.ToString, ToXElement().ToString)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' The stored procedure inserts or updates, so an update is the same call as an insert.
            DataPortal_Insert()
        End Sub

#End Region

    End Class

End Namespace
