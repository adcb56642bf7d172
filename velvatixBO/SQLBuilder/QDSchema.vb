Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' A data source of the query builder (schema): its table, the links a field path can follow
    ''' ("LA\CA\ACCNT_NAME" follows link CA of LA) and, optionally, its field list. Stored in
    ''' velvatix_RFMSC under table code QDA; FieldText lists the fields as rows (node = column, name,
    ''' type), FromText is a VELVATIX_SCHEMA element whose first row
    ''' names the table (fromcode, lookup, scope = column holding the entity code, con = dedicated
    ''' connection) and whose further rows are links (fromcode = link name, source = target data
    ''' source, else lookup = table; join = "parent=child;..." columns; ext="Y" merges the link's
    ''' columns into this source). Tokens {XXX} and {LLL} in a lookup stand for entity and ledger (as in Required_Reference_DBO).
    ''' </summary>
    <Serializable()>
    Public Class QDA
        ''' <summary>
        ''' Table code under which stored definitions live in velvatix_RFMSC; Exists, Save and
        ''' QDAInfoList.GetDic all filter on it.
        ''' </summary>
        Friend Const TB As String = "QDA"

        Public Code As String = String.Empty
        Public Descriptn As String = String.Empty
        ''' <summary>
        ''' FieldText and FromText hold XML as text and are parsed again on every access by Rows,
        ''' LookUp, Links and DeclaredFields.
        ''' </summary>
        Public FieldText As String = String.Empty
        Public FromText As String = String.Empty

        Private Sub New(ByVal pCode As String)
            Code = pCode
        End Sub

        Public Shared Function NewQDA(ByVal pCode As String) As QDA
            Return New QDA(pCode)
        End Function

        ''' <summary>A plain table reached through a link that names no data source.</summary>
        Friend Shared Function ForTable(ByVal pCode As String, ByVal pLookUp As String) As QDA
            ' Builds a one-row schema. LookUp then returns pLookUp, Scope is empty and Links is
            ' empty. The If supplies empty text because an XAttribute needs a non-null value.
            Dim q As New QDA(pCode)
            q.FromText = New XElement("VELVATIX_SCHEMA", New XElement("row", New XAttribute("fromcode", pCode), New XAttribute("lookup", If(pLookUp, String.Empty)))).ToString
            Return q
        End Function

        Friend Shared Function FromXml(ByVal pCode As String, ByVal data As XElement) As QDA
            Dim q As New QDA(pCode)
            q.Descriptn = If(data.@Descriptn, String.Empty)
            ' Keeps the first child of the From element as text, or Nothing when there is none.
            ' Rows treats Nothing like empty.
            q.FromText = data.<From>.Elements.Select(Function(e) e.ToString).FirstOrDefault
            q.FieldText = data.<Fields>.Elements.Select(Function(e) e.ToString).FirstOrDefault
            Return q
        End Function

        ''' <summary>True when a definition with this code is stored for the current entity.</summary>
        Public Shared Function Exists(ByVal pCode As String) As Boolean
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Looks only at stored rows of the current entity. A built-in code that was never
                ' saved returns False.
                Return (From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = dtb AndAlso r.VELVATIX_TB = TB AndAlso r.KEY_FIELDS = pCode).Any
            End Using
        End Function

        Public Function Save() As QDA
            ' Wraps the two texts in From and Fields elements, the shape FromXml reads back.
            ' XElement.Parse throws on malformed text before anything is written.
            Dim data As New XElement("QDA", New XAttribute("Descriptn", If(Descriptn, String.Empty)))
            If Not String.IsNullOrEmpty(FromText) Then data.Add(New XElement("From", XElement.Parse(FromText)))
            If Not String.IsNullOrEmpty(FieldText) Then data.Add(New XElement("Fields", XElement.Parse(FieldText)))
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Inserts or updates the row keyed by current entity, table code and Code,
                ' stamping today's date.
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(Context.velvatixContext.CurrentBECode, TB, Code, String.Empty, Today.ToSunDate.ToString, data.ToString)
            End Using
            ' Dropping the schema cache makes the next lookup reload stored sources, so the saved
            ' definition replaces a built-in of the same code.
            QDAInfoList.InvalidateCache()
            Return Me
        End Function

        Private ReadOnly Property Rows As List(Of XElement)
            Get
                ' Without FromText there are no rows, so LookUp, Scope and ConStr fall back to
                ' Nothing or empty and Links is empty.
                If String.IsNullOrEmpty(FromText) Then Return New List(Of XElement)
                Return XElement.Parse(FromText).Elements("row").ToList
            End Get
        End Property

        ''' <summary>Table, view or SQL text of the source (first row's lookup).</summary>
        Public ReadOnly Property LookUp As String
            Get
                ' Nothing when there are no rows; empty when the first row has no lookup
                ' attribute.
                Return Rows.Select(Function(r) If(r.@lookup, String.Empty)).FirstOrDefault
            End Get
        End Property

        Friend ReadOnly Property Scope As String
            Get
                Return Rows.Select(Function(r) If(r.@scope, String.Empty)).FirstOrDefault
            End Get
        End Property

        Friend ReadOnly Property ConStr As String
            Get
                ' Unlike LookUp and Scope, the coalescing comes after FirstOrDefault, so this
                ' returns empty both when there are no rows and when the con attribute is missing.
                Return If(Rows.Select(Function(r) r.@con).FirstOrDefault, String.Empty)
            End Get
        End Property

        ''' <summary>The link rows, by link name.</summary>
        Friend Function Links() As Dictionary(Of String, XElement)
            Dim d As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
            ' The first row describes the source's own table, so it is skipped. Of link rows
            ' sharing a name, the first one kept wins, compared case-insensitively.
            For Each r In Rows.Skip(1)
                If Not d.ContainsKey(r.@fromcode) Then d.Add(r.@fromcode, r)
            Next
            Return d
        End Function

        ''' <summary>The declared fields (rows with node, name, type); empty when columns are read from the table.</summary>
        Friend Function DeclaredFields() As List(Of QDAField)
            If String.IsNullOrEmpty(FieldText) Then Return New List(Of QDAField)
            ' Rows without a node attribute are ignored. Name and Type stay Nothing when their
            ' attributes are missing. Each field is tagged with this source's code as Schema.
            Return XElement.Parse(FieldText).Elements("row").Where(Function(e) e.@node IsNot Nothing).Select(Function(e) New QDAField(Code) With {.Node = e.@node, .Name = e.@name, .Type = e.@type}).ToList
        End Function

    End Class

    <Serializable()>
    Public Class QDAField
        ''' <summary>
        ''' Code of the data source the field belongs to; BuildXML writes it as the table attribute.
        ''' </summary>
        Public Schema As String
        ''' <summary>Column name.</summary>
        Public Node As String = String.Empty
        Public Name As String = String.Empty
        ''' <summary>uni (text), N, N1 (integer), SD, SP, ST, Date.</summary>
        Public Type As String = String.Empty

        Public Sub New(ByVal pSchema As String)
            Schema = pSchema
        End Sub
    End Class

    <Serializable()>
    Public Class QDAFields
        Inherits List(Of QDAField)

        Public Function BuildXML() As XElement
            ' Writes one row per field. Missing name or type become empty text, while node and
            ' table are written as they stand.
            Return <VELVATIX_SCHEMA><%= From f In Me Select <row table=<%= f.Schema %> node=<%= f.Node %> name=<%= If(f.Name, "") %> type=<%= If(f.Type, "") %>/> %></VELVATIX_SCHEMA>
        End Function
    End Class

    ''' <summary>
    ''' The data sources: the built-in ones below and those stored (QDA) for the current entity,
    ''' a stored one replacing a built-in one of the same code.
    ''' </summary>
    Public NotInheritable Class QDAInfoList
        Private Shared _DTB As String
        Private Shared _dic As Dictionary(Of String, QDA)
        ''' <summary>
        ''' Guards building and clearing _dic in GetDic and InvalidateCache.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        ' One row per source: code|description|table|scope|links (name[:source or table]=joins, "+" marks ext).
        Private Const BuiltIn As String =
            "LA|Ledger|SA{LLL}FLDG{XXX}||+EXT:SA{LLL}FLDG{XXX}_EXT=JRNAL_NO;JRNAL_LINE,CA=ACCNT_CODE" & vbLf &
            "LAS|Ledger (actual)|SALFLDG{XXX}||CA=ACCNT_CODE" & vbLf &
            "CA|Accounts|SSRFACC|SUN_DB|NA=ACCNT_CODE=ADD_CODE,BK=ACCNT_CODE=BANK_CODE" & vbLf &
            "NA|Addresses|SSRFADD|SUN_DB|" & vbLf &
            "BK|Bank details|SSRFBKA|SUN_DB|" & vbLf &
            "CL|Clients|SSRFADB|SUN_DB|" & vbLf &
            "AR|Assets|SSRFFVR|SUN_DB|" & vbLf &
            "IR|Items|SSRFITM|SUN_DB|" & vbLf &
            "_ME|Movements|SMMFMOV{XXX}||MEX:SMMFMOV{XXX}_EXT=MVMNT_REF;MVMNT_LINE,IR=ITEM_CODE,AR=ASSET_CODE" & vbLf &
            "ARJ|Receivable ledger|velvatix_ARLDG{XXX}||+EXT:velvatix_ARLDG{XXX}_EXT=JRNAL_NO;JRNAL_LINE,CA=ACCNT_CODE" & vbLf &
            "EMP|Employees|velvatix_HR_EMPL|DTB|EEX:velvatix_HR_EMPL_EXT=EMPL_CODE;DTB" & vbLf &
            "TSH|Timesheets|velvatix_HR_TIMESHEET{XXX}||EMP=EMPL_CODE" & vbLf &
            "EPR|Payroll|velvatix_HR_PAYROLL{XXX}||EMP=EMPL_CODE" & vbLf &
            "EEV|Employee events|velvatix_HR_EVENT|DTB|EMP=EMPL_CODE" & vbLf &
            "ADH|Advances|velvatix_HR_ADVHDR|DTB|" & vbLf &
            "PFD|Form data|velvatix_FORM_DATA{XXX}||" & vbLf &
            "WFT|Workflow tasks|velvatix_WF_TSK{XXX}||PFD=WORKFLOW_ITEM=FORM_DATA_ID" & vbLf &
            "DOL|Document links|velvatix_DOCLINK|DTB|" & vbLf &
            "PRO|Properties|velvatix_REM_PROPERTY|DTB|" & vbLf &
            "PEV|Property events|velvatix_REM_EVENT|DTB|PRO=PROPERTY_ID" & vbLf &
            "WO|Work orders|velvatix_EAM_WO{XXX}||" & vbLf &
            "WOR|Work orders|velvatix_EAM_WO{XXX}||" & vbLf &
            "WPL|Work order labour|velvatix_EAM_WPL{XXX}||" & vbLf &
            "WPM|Work order materials|velvatix_EAM_WPM{XXX}||" & vbLf &
            "WPT|Work order tools|velvatix_EAM_WPT{XXX}||" & vbLf &
            "WAL|Work order actual labour|velvatix_EAM_WAL{XXX}||" & vbLf &
            "WAT|Work order actual tools|velvatix_EAM_WAT{XXX}||" & vbLf &
            "PM|Preventive maintenance|velvatix_EAM_PM|DTB|" & vbLf &
            "EQU|Equipment|velvatix_EQUIPMENT|DTB|" & vbLf &
            "METER|Meters|velvatix_EAM_METER{XXX}||" & vbLf &
            "TSK|Tasks|velvatix_TASK|DTB|" & vbLf &
            "SOH|Sales orders|velvatix_SO_HDR{XXX}||" & vbLf &
            "SOD|Sales order lines|velvatix_SO_DET{XXX}||SOH=ORDER_NO" & vbLf &
            "POD|Purchase order lines|SPMFDET{XXX}||" & vbLf &
            "RQH|Requisitions|velvatix_PR_RFQHDR{XXX}||" & vbLf &
            "RQD|Requisition lines|velvatix_PR_RFQDET{XXX}||RQH=RFQ_NO" & vbLf &
            "LTN|Loan transactions|velvatix_LOAN_TXN{XXX}||" & vbLf &
            "HIERARCHY|Hierarchies|velvatix_HIERARCHY{XXX}||"

        ''' <summary>Builds the VELVATIX_SCHEMA rows of one built-in line.</summary>
        Private Shared Function BuiltInSchema(ByVal line As String) As QDA
            ' A line splits into code, description, table, scope and link list; every built-in
            ' line ends in a (possibly empty) fifth part.
            Dim p() As String = line.Split("|"c)
            ' The first row carries the source's own table and scope; links follow as further
            ' rows.
            Dim root As New XElement("VELVATIX_SCHEMA", New XElement("row", New XAttribute("fromcode", p(0)), New XAttribute("lookup", p(2)), New XAttribute("scope", p(3))))
            ' RemoveEmptyEntries makes an empty link part produce no link rows.
            For Each lnk In p(4).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                ' Groups: 1 is an optional "+", 2 the link name, 3 an optional ":table", 4 the
                ' join. For example, "+X:T=A;B" gives name X, table T, join "A;B" and ext.
                ' "NA=ACCNT_CODE=ADD_CODE" gives name NA and join "ACCNT_CODE=ADD_CODE", since
                ' group 2 stops at the first "=".
                Dim m As Match = Regex.Match(lnk, "^(\+?)([^:=]+)(?::([^=]+))?=(.+)$")
                Dim row As New XElement("row", New XAttribute("fromcode", m.Groups(2).Value), New XAttribute("join", m.Groups(4).Value))
                ' Without a table the link points to the data source whose code equals the link
                ' name; with one it points to that plain table.
                If m.Groups(3).Success Then row.Add(New XAttribute("lookup", m.Groups(3).Value)) Else row.Add(New XAttribute("source", m.Groups(2).Value))
                If m.Groups(1).Value = "+" Then row.Add(New XAttribute("ext", "Y"))
                root.Add(row)
            Next
            Dim q As QDA = QDA.NewQDA(p(0))
            q.Descriptn = p(1)
            q.FromText = root.ToString
            Return q
        End Function

        Private Shared Function GetDic() As Dictionary(Of String, QDA)
            SyncLock _lock
                Dim dtb As String = Context.velvatixContext.CurrentBECode
                ' Rebuilt on first use, after InvalidateCache, or when the current entity changes;
                ' the whole check and build run under the lock.
                If _dic Is Nothing OrElse _DTB <> dtb Then
                    Dim d As New Dictionary(Of String, QDA)(StringComparer.OrdinalIgnoreCase)
                    For Each line In BuiltIn.Split(CChar(vbLf))
                        Dim q = BuiltInSchema(line)
                        ' Built-ins go in first so that stored rows loaded next overwrite them by
                        ' code, case-insensitively.
                        d(q.Code) = q
                    Next
                    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                        For Each r In From x In ctx.DataContext.velvatix_RFMSCs Where x.VELVATIX_DB = dtb AndAlso x.VELVATIX_TB = QDA.TB
                            Try
                                Dim q = QDA.FromXml(r.KEY_FIELDS.Trim, XElement.Parse(r.PSM_DATA))
                                d(q.Code) = q
                            Catch ex As Exception
                                TextLogger.Log(ex)
                            End Try
                        Next
                    End Using
                    ' The field is assigned only after the dictionary is complete.
                    _dic = d
                    _DTB = dtb
                End If
                Return _dic
            End SyncLock
        End Function

        Public Shared Function GetSchema(ByVal pCode As String) As QDA
            Dim q As QDA = Nothing
            ' A Nothing or blank code finds nothing, so GetSchema returns Nothing.
            GetDic.TryGetValue(If(pCode, String.Empty).Trim, q)
            Return q
        End Function

        Friend Shared Function GetSchemas() As List(Of QDA)
            ' Dictionary order, not sorted; TableInfoList sorts by code itself.
            Return GetDic.Values.ToList
        End Function

        Public Shared Sub InvalidateCache()
            SyncLock _lock
                _dic = Nothing
            End SyncLock
            ' The table list and selection list are built from these schemas, so they are cleared
            ' along with them.
            TableInfoList.ClearList()
            SelectionList.InvalidateCache()
        End Sub
    End Class

    ''' <summary>
    ''' Joins set for the current entity that replace a link's join: velvatix_RFMSC rows of table
    ''' QDJ keyed "source\link", holding "parent->child;..." column pairs.
    ''' </summary>
    Public NotInheritable Class OverridenJoins
        Private Shared _DTB As String
        Private Shared _dic As Dictionary(Of String, String)

        Private Sub New()
        End Sub

        ''' <summary>The join of link pLink of source pSource as "parent=child;...", or Nothing.</summary>
        Friend Shared Function GetJoin(ByVal pSource As String, ByVal pLink As String) As String
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            ' _dic is read once into d, so the lookup below uses one dictionary even if
            ' InvalidateCache clears the field meanwhile.
            Dim d = _dic
            If d Is Nothing OrElse _DTB <> dtb Then
                d = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                    For Each r In From x In ctx.DataContext.velvatix_RFMSCs Where x.VELVATIX_DB = dtb AndAlso x.VELVATIX_TB = "QDJ"
                        ' Stored pairs use "->"; converting them to "=" gives the same
                        ' "parent=child" form as a link's join attribute.
                        d(r.KEY_FIELDS.Trim) = r.PSM_DATA.Trim.Replace("->", "=")
                    Next
                End Using
                _dic = d
                _DTB = dtb
            End If
            Dim j As String = Nothing
            ' The key is "source\link", compared case-insensitively. For example, GetJoin("CA",
            ' "NA") looks up "CA\NA" and returns Nothing when no override is stored.
            d.TryGetValue(pSource & "\" & pLink, j)
            Return j
        End Function

        Public Shared Sub InvalidateCache()
            _dic = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The data access group of each data source (velvatix_RFMSC table DSD: key = source code,
    ''' LOOKUP = group); a source without one is open to everybody.
    ''' </summary>
    Public NotInheritable Class DSDAGInfoList
        Private Shared _DTB As String
        Private Shared _dic As Dictionary(Of String, String)

        Private Sub New()
        End Sub

        Friend Shared Function GetDAG(ByVal pSource As String) As String
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            Dim d = _dic
            If d Is Nothing OrElse _DTB <> dtb Then
                d = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                    For Each r In From x In ctx.DataContext.velvatix_RFMSCs Where x.VELVATIX_DB = dtb AndAlso x.VELVATIX_TB = "DSD"
                        ' A Nothing LOOKUP is stored as empty, the same value returned below for a
                        ' source with no row.
                        d(r.KEY_FIELDS.Trim) = If(r.LOOKUP, String.Empty).Trim
                    Next
                End Using
                _dic = d
                _DTB = dtb
            End If
            Dim g As String = String.Empty
            d.TryGetValue(pSource, g)
            Return g
        End Function

        Public Shared Sub InvalidateCache()
            _dic = Nothing
            ' TableInfoList filters sources by these groups, so its cached list is dropped too.
            TableInfoList.ClearList()
        End Sub
    End Class

    <Serializable()>
    Public Class TableInfo
        Implements IInfo

        Private ReadOnly _code As String
        Private ReadOnly _description As String
        Private ReadOnly _lookup As String

        Friend Sub New(ByVal q As QDA)
            _code = q.Code
            ' The description is looked up as a resource key once, when the list is built.
            _description = SatResourceProxy.ResStr(q.Descriptn)
            _lookup = q.LookUp
        End Sub

        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>The table (or SQL text) behind the source.</summary>
        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _lookup
            End Get
        End Property

    End Class

    ''' <summary>The data sources the current user may query (their DSDAG is accessible), by code.</summary>
    <Serializable()>
    Public Class TableInfoList
        Inherits List(Of TableInfo)

        Private Shared _list As TableInfoList
        Private Shared _DTB As String

        Public Shared Function GetTableInfoList() As TableInfoList
            Dim dtb As String = Context.velvatixContext.CurrentBECode
            ' Rebuilt on first use, after ClearList, or when the current entity changes.
            If _list Is Nothing OrElse _DTB <> dtb Then
                Dim l As New TableInfoList
                ' Each source is kept only if the current user can access its group from
                ' DSDAGInfoList; the result is sorted by code.
                l.AddRange(From q In QDAInfoList.GetSchemas Where UsrMan.DAG.CanAccess(DSDAGInfoList.GetDAG(q.Code)) Order By q.Code Select New TableInfo(q))
                _list = l
                _DTB = dtb
            End If
            Return _list
        End Function

        Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As TableInfo = Nothing) As Boolean
            ' The code is trimmed and compared case-insensitively. A Nothing code is treated as
            ' empty and finds nothing.
            RetInfo = GetTableInfoList.FirstOrDefault(Function(t) String.Equals(t.Code, If(pCode, String.Empty).Trim, StringComparison.OrdinalIgnoreCase))
            Return RetInfo IsNot Nothing
        End Function

        Friend Shared Sub ClearList()
            ' Only drops this list. InvalidateCache goes through QDAInfoList, which drops the
            ' schemas as well and calls back here.
            _list = Nothing
        End Sub

        Public Shared Sub InvalidateCache()
            QDAInfoList.InvalidateCache()
        End Sub
    End Class

End Namespace
