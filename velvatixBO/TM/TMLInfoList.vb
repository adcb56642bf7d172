Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

Namespace TM

    ''' <summary>
    ''' One source row of a transfer as seen by the template mappings. A mapping is empty or "-"
    ''' (no value), "=expression" (evaluated with the row's columns as variables), "$period" (the
    ''' current period), "$today" (today), the name of a source column (its value), or else a
    ''' literal.
    ''' </summary>
    Friend Class TMRow
        Implements iVariableBag

        ''' <summary>
        ''' The source row whose columns GetVariable and Map read.
        ''' </summary>
        Private ReadOnly _row As DataRow
        ''' <summary>
        ''' FillSJI builds a new TMRow for every data row of every template line, so each evaluator
        ''' serves exactly one row.
        ''' </summary>
        Private ReadOnly _eval As New Evaluator(eParserSyntax.basic, False)

        Friend Sub New(ByVal row As DataRow)
            _row = row
            ' This registers the row as the evaluator's variable source, so names in "=expression"
            ' templates and in Meets conditions resolve through GetVariable to this row's columns.
            _eval.AddEnvironmentFunctions(Me)
        End Sub

        Public Function GetVariable(ByVal name As String) As iEvalValue Implements iVariableBag.GetVariable
            ' A name that is not a column of the row's table yields Nothing, and the evaluator
            ' decides what an unknown name means.
            If Not _row.Table.Columns.Contains(name) Then Return Nothing
            ' A DBNull cell reaches the expression as Nothing rather than as DBNull.
            Return New EvalVariable(If(Convert.IsDBNull(_row(name)), Nothing, _row(name)))
        End Function

        Friend Function Map(ByVal template As String) As String
            ' "-" behaves exactly like an empty mapping and gives empty text.
            If String.IsNullOrEmpty(template) OrElse template = "-" Then Return String.Empty
            ' The whole template, leading "=" included, goes to the parser. The result passes
            ' through DNz with an empty default and is trimmed.
            If template.StartsWith("=") Then Return DNz(_eval.Parse(template).Value, String.Empty).Trim
            ' The keywords are matched case-insensitively, so "$Today" works. They are tested
            ' before column names, so a column named "$period" is never read.
            Select Case template.ToLower
                Case "$period" : Return SmartPeriod.CurrentPeriod.toSunPeriod.ToString
                Case "$today" : Return Today.ToSunDate.ToString
            End Select
            ' A template naming a column gives that cell's trimmed text. Any other text comes back
            ' unchanged as a literal; for example, "GBP" with no such column gives "GBP".
            If _row.Table.Columns.Contains(template) Then Return DNz(_row(template), String.Empty).Trim
            Return template
        End Function

        Friend Function MapAmount(ByVal template As String) As Decimal
            ' Map's text goes through Nz with default 0 and then ToDecimal, so every mapping form
            ' can feed an amount.
            Return Nz(Map(template), 0).ToDecimal
        End Function

        ''' <summary>True when the condition is empty or evaluates to True.</summary>
        Friend Function Meets(ByVal condition As String) As Boolean
            ' An empty or null condition accepts every row.
            If String.IsNullOrEmpty(condition) Then Return True
            ' CBool turns a Nothing result into False. A result that cannot convert to Boolean
            ' throws and stops FillSJI.
            Return CBool(_eval.Parse(condition).Value)
        End Function

        ''' <summary>"R+n", "R-n" or "RAuto": a period or date relative to the one of the line.</summary>
        Friend Shared Function IsRelative(ByVal template As String) As Boolean
            ' The match is case-sensitive and must cover the whole text. "R+3", "R-1", "R12" and
            ' "RAuto" match; "r+3" and "R+" do not. Nothing is treated as empty and never matches.
            Return System.Text.RegularExpressions.Regex.IsMatch(If(template, String.Empty), "^R([+-]?\d+|Auto)$")
        End Function

    End Class

    ''' <summary>
    ''' Read-only transfer template line (velvatix_RFMSC rows of table TML): the mappings of one
    ''' journal line, kept by their stored element names (_period, _amount, _accntCode...).
    ''' Identity is "TmdCode:TmlCode".
    ''' </summary>
    <Serializable()> _
    Public Class TMLInfo
        Inherits ReadOnlyBase(Of TMLInfo)
        Implements IComparable, IInfo

        Private _tmdCode As String = String.Empty
        Private _tmlCode As String = String.Empty
        ''' <summary>
        ''' The mapping text of each element name, filled once from PSM_DATA in the constructor and
        ''' read through T.
        ''' </summary>
        Private ReadOnly _map As New Dictionary(Of String, String)

        Public ReadOnly Property TmdCode() As String
            Get
                Return _tmdCode
            End Get
        End Property
        Public ReadOnly Property TmlCode() As String
            Get
                Return _tmlCode
            End Get
        End Property
        Public ReadOnly Property AccntCode() As String
            Get
                Return T("_accntCode")
            End Get
        End Property
        Public ReadOnly Property Amount() As String
            Get
                Return T("_amount")
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                Return T("_descriptn")
            End Get
        End Property

        ''' <summary>The stored mapping of a field, empty when none.</summary>
        Friend Function T(ByVal field As String) As String
            Dim v As String = Nothing
            ' A missing element gives empty text, which Map treats as no value.
            Return If(_map.TryGetValue(field, v), v, String.Empty)
        End Function

        Protected Overrides Function GetIdValue() As Object
            ' Both codes are trimmed here, so the id carries no surrounding spaces even though the
            ' stored codes keep leading ones.
            Return String.Format("{0}:{1}", _tmdCode.Trim, _tmlCode.Trim)
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' The comparison is ordinal and case-sensitive against the argument's trimmed text.
            ' ContainsID treats 0 as a match.
            Return String.CompareOrdinal(ToString, IDObject.ToString.Trim)
        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _tmlCode
            End Get
        End Property
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _tmdCode
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return Descriptn
            End Get
        End Property

        ''' <summary>One journal line for the row, every field mapped from the row.</summary>
        Friend Function BuildLine(ByVal row As TMRow, ByVal importKey As String) As SJILine
            Dim s As New SJILine
            With s
                ._importkey = importKey
                ._ratioFilter = row.Map(T("_ratioFilter"))
                ._jrnalType = row.Map(T("_jrnalType"))
                If TMRow.IsRelative(T("_period")) Then ._relativePeriod = T("_period") Else ._period = row.Map(T("_period"))
                If TMRow.IsRelative(T("_transDate")) Then ._relativeTransDate = T("_transDate") Else ._transDate = row.Map(T("_transDate"))
                ._dueDate = row.Map(T("_dueDate"))
                ._treference = row.Map(T("_treference"))
                ._descriptn = row.Map(T("_descriptn"))
                ._accntCode = row.Map(T("_accntCode"))
                ._convCode = row.Map(T("_convCode"))
                ._dc = row.Map(T("_dC"))
                ._assetInd = row.Map(T("_assetInd"))
                ._assetCode = row.Map(T("_assetCode"))
                ._assetSub = row.Map(T("_assetSub"))
                ._analT0 = row.Map(T("_analT0")) : ._analT1 = row.Map(T("_analT1")) : ._analT2 = row.Map(T("_analT2"))
                ._analT3 = row.Map(T("_analT3")) : ._analT4 = row.Map(T("_analT4")) : ._analT5 = row.Map(T("_analT5"))
                ._analT6 = row.Map(T("_analT6")) : ._analT7 = row.Map(T("_analT7")) : ._analT8 = row.Map(T("_analT8"))
                ._analT9 = row.Map(T("_analT9"))
                ._extDate0 = row.Map(T("_extDate0")) : ._extDate1 = row.Map(T("_extDate1")) : ._extDate2 = row.Map(T("_extDate2"))
                ._extDate3 = row.Map(T("_extDate3")) : ._extDate4 = row.Map(T("_extDate4"))
                ._extDesc0 = row.Map(T("_extDesc0")) : ._extDesc1 = row.Map(T("_extDesc1")) : ._extDesc2 = row.Map(T("_extDesc2"))
                ._extDesc3 = row.Map(T("_extDesc3")) : ._extDesc4 = row.Map(T("_extDesc4"))
                ._docNumPref1 = row.Map(T("_docNumPref1")) : ._docNumPref2 = row.Map(T("_docNumPref2"))
                ._docNumPref3 = row.Map(T("_docNumPref3")) : ._docNumPref4 = row.Map(T("_docNumPref4"))
                ' Document numbers are mapped as text, then converted with ToInteger.
                ._docNumber1 = row.Map(T("_docNumber1")).ToInteger : ._docNumber2 = row.Map(T("_docNumber2")).ToInteger
                ._docNumber3 = row.Map(T("_docNumber3")).ToInteger : ._docNumber4 = row.Map(T("_docNumber4")).ToInteger
                ' The amounts go through MapAmount, so an empty or "-" mapping still yields a
                ' Decimal.
                .Amount = row.MapAmount(T("_amount"))
                .OtherAmt = row.MapAmount(T("_otherAmt"))
                .ReportAmt = row.MapAmount(T("_reportAmt"))
                .MemoAmt = row.MapAmount(T("_memoAmt"))
                .Cv4Amt = row.MapAmount(T("_cv4Amt"))
                .Cv5Amt = row.MapAmount(T("_cv5Amt"))
            End With
            Return s
        End Function

        Friend Shared Function GetTMLInfo(ByVal dr As velvatix_RFMSC) As TMLInfo
            Return New TMLInfo(dr)
        End Function

        Friend Shared Function EmptyTMLInfo() As TMLInfo
            Return New TMLInfo
        End Function

        Private Sub New()
        End Sub

        ''' <summary>Keys as TML stores them; the mappings from the XML data, trimmed.</summary>
        Private Sub New(ByVal dr As velvatix_RFMSC)
            ' The keys come out of KEY_FIELDS through TML's schema layout and lose only their
            ' trailing spaces.
            _tmdCode = ClassSchema(Of TML).GetSubData("_tmdCode", dr.KEY_FIELDS).TrimEnd
            _tmlCode = ClassSchema(Of TML).GetSubData("_tmlCode", dr.KEY_FIELDS).TrimEnd
            Try
                ' Each child element of the XML becomes a mapping, keyed by its local name. A
                ' repeated element name overwrites the earlier value.
                For Each el As XElement In XElement.Parse(dr.PSM_DATA).Elements
                    _map(el.Name.LocalName) = el.Value.Trim
                Next
            Catch ex As Exception
                ' Invalid XML is logged and swallowed, so the line still loads with an empty map
                ' and every field maps to empty.
                TextLogger.Log(ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Cached read-only list of the transfer template lines of the current business entity; the
    ''' lines of one template fill journal lines from the source rows.
    ''' </summary>
    <Serializable()> _
    Public Class TMLInfoList
        Inherits ReadOnlyListBase(Of TMLInfoList, TMLInfo)

        ''' <summary>
        ''' The VELVATIX_TB value that selects template lines in DataPortal_Fetch.
        ''' </summary>
        Private Const bcj As String = "TML"
        Private Shared _list As TMLInfoList
        ''' <summary>
        ''' The entity code the cached list was loaded for. DataPortal_Fetch also filters on it.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        Private Sub New()
            ' Every new instance, including the working list built by GetTMLInfoListByTmdCode,
            ' resets the shared _DTB to the current entity.
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetTMLInfoList() As TMLInfoList
            ' The cache reloads when it is empty or was loaded for a different business entity.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    ' _DTB is set on the line above because DataPortal_Fetch filters on it.
                    _list = DataPortal.Fetch(Of TMLInfoList)(New FilterCriteria)
                End SyncLock
            End If
            Return _list
        End Function

        ''' <summary>The lines of one template, in line-code order.</summary>
        Public Shared Function GetTMLInfoListByTmdCode(ByVal pTmdCode As String) As TMLInfoList
            Dim result As New TMLInfoList
            ' The read-only list is unlocked, with change events off, while the matching lines are
            ' added.
            result.RaiseListChangedEvents = False
            result.IsReadOnly = False
            ' The argument is trimmed and Nothing becomes empty. The cached codes are compared as
            ' stored.
            For Each info As TMLInfo In GetTMLInfoList().Where(Function(i) i.TmdCode = Nz(pTmdCode).Trim).OrderBy(Function(i) i.TmlCode)
                result.Add(info)
            Next
            result.IsReadOnly = True
            result.RaiseListChangedEvents = True
            Return result
        End Function

        Public Shared Sub InvalidateCache()
            ' The next GetTMLInfoList call fetches again.
            _list = Nothing
        End Sub

        ''' <summary>ID is "TmdCode:TmlCode"; RetInfo becomes an empty line on a miss.</summary>
        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As TMLInfo = Nothing) As Boolean
            For Each info As TMLInfo In GetTMLInfoList()
                ' Nz keeps a null ID from failing inside CompareTo.
                If info.CompareTo(Nz(ID)) = 0 Then
                    RetInfo = info
                    Return True
                End If
            Next
            ' On a miss RetInfo still gets an object, so callers can read its properties without a
            ' null check.
            RetInfo = TMLInfo.EmptyTMLInfo
            Return False
        End Function

        ''' <summary>
        ''' Adds to sji a journal line per source row and template line whose source condition the
        ''' row meets and whose import key is among keys (all rows when keys is empty). Lines of a
        ''' template line naming a ratio (TMR) are split by that ratio.
        ''' </summary>
        Public Sub FillSJI(ByVal sji As SJI, ByVal keys As IEnumerable(Of String), ByVal sourceData As DataTable)
            ' A null source table adds no lines to sji.
            If sourceData Is Nothing Then Return
            ' A null keys argument is the same as an empty one, meaning no key filter.
            Dim wanted As List(Of String) = If(keys, Enumerable.Empty(Of String)).ToList
            For Each line As TMLInfo In Me
                ' Each template line collects its own lines in part, so a ratio splits only that
                ' template line's output.
                Dim part As New SJI
                For Each dataRow As DataRow In sourceData.Rows
                    Dim row As New TMRow(dataRow)
                    ' The source condition is tested before the import key is mapped.
                    If Not row.Meets(line.T("_sourceCondition")) Then Continue For
                    Dim key As String = row.Map(line.T("_importKey"))
                    ' The mapped key must equal one of the wanted keys exactly, case included.
                    If wanted.Count > 0 AndAlso Not wanted.Contains(key) Then Continue For
                    part.Add(line.BuildLine(row, key))
                Next
                Dim ratio As TMRInfo = Nothing
                ' An unknown ratio code leaves the lines unsplit. ContainsCode still fills ratio
                ' on a miss, but ApplyRatio runs only on a hit.
                If part.Count > 0 AndAlso Not String.IsNullOrEmpty(line.T("_ratio")) AndAlso TMRInfoList.ContainsCode(line.T("_ratio"), ratio) Then ratio.ApplyRatio(part)
                ' sji receives the lines grouped by template line, then in source-row order.
                sji.AddRange(part)
            Next
        End Sub

        ''' <summary>
        ''' An empty criteria type that lets the data portal pick DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only rows of the cached entity and of table TML are loaded, ordered by
                ' KEY_FIELDS.
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs _
                                                  Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = bcj Order By r.KEY_FIELDS
                    Add(TMLInfo.GetTMLInfo(row))
                Next
            End Using
            ' The list is locked again once loading ends.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
