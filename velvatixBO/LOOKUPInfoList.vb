' Keeps a read-only list of lookup items, shared caches built from it, and validation rules that
' check codes against it. DataPortal_Fetch loads every lookup row whose DTB equals the shared _DTB
' into _list. GetLOOKUPInfoList and ContainsID work on a copy of that list filtered by
' DAG.CanAccess. GetLUDicByCategory splits the list into per-category code dictionaries in _luDic,
' or builds query-based dictionaries in _luQdDic when the category's CATEGORYInfo names a query
' id. The validation functions read a property value by name, resolve its category and write any
' failure text into the rule argument's Description. TransferOut and TransferOutByCat export a
' range of codes to an XML file.
Option Strict On
Option Explicit On

Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports System.ComponentModel

''' <summary>
''' Read-only list of LOOKUPInfo items. The shared members cache the lookups of one business unit
''' (_DTB), and every reader drops the caches once velvatixContext.CurrentBECode differs from _DTB.
''' </summary>
<Serializable()> _
 Public Class LOOKUPInfoList
    Inherits ReadOnlyListBase(Of LOOKUPInfoList, LOOKUPInfo)

#Region " Shared Section "

    ''' <summary>
    ''' Unfiltered list for the business unit in _DTB, shared by all callers; GetLOOKUPInfoList_Full
    ''' fills it lazily.
    ''' </summary>
    Private Shared _list As LOOKUPInfoList
    ''' <summary>
    ''' Category of a list built by GetLOOKUPInfoList_ByCategory; it stays empty on other lists, and
    ''' GetDescription depends on it.
    ''' </summary>
    Private _listCategory As String = String.Empty
    ''' <summary>
    ''' Category name to (code to item) dictionaries built from _list, created one category at a
    ''' time on first request; no access filtering is applied here.
    ''' </summary>
    Private Shared _luDic As Dictionary(Of String, Dictionary(Of String, LOOKUPInfo))
    ''' <summary>
    ''' Query id to (code to item) dictionaries built from query extracts, for categories whose
    ''' InfoQdID is set.
    ''' </summary>
    Private Shared _luQdDic As Dictionary(Of String, Dictionary(Of String, LOOKUPInfo))
    ''' <summary>
    ''' Business unit code that the shared caches belong to; DataPortal_Fetch filters rows by it, so
    ''' it must be set before fetching.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Export all Lookups from Code_From to Code_To (inclusive) to file FileName
    ''' </summary>
    ''' <param name="Code_From"></param>
    ''' <param name="Code_To"></param>
    ''' <param name="FileName"></param>
    ''' <returns>Exported recors count></returns>
    ''' <remarks></remarks>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        ' The table is named after the LOOKUP type, and that name becomes the row element name in
        ' the XML.
        Dim dt = New DataTable(GetType(velvatix.BO.LOOKUP).ToString)
        Dim odp = New ObjectAdapter()

        ' Only items the current user may access are exported, because GetLOOKUPInfoList applies
        ' DAG.CanAccess.
        For Each li In LOOKUPInfoList.GetLOOKUPInfoList()
            ' This is a plain string comparison with both ends included: with Code_From "A" and
            ' Code_To "C", "B2" and "C" are exported but "C1" is not, because "C1" sorts after
            ' "C".
            If li.Code >= Code_From AndAlso li.Code <= Code_To Then
                ' Each matching item is loaded as a full LOOKUP business object, and its
                ' properties are added as a row.
                odp.Fill(dt, LOOKUP.GetBO(li.ToString))
            End If
        Next
        Try
            ' These CSLA state properties carry no lookup data. If any of these columns is absent,
            ' Remove throws, the Catch swallows the error, and the columns listed after it stay in
            ' the table.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each col As DataColumn In dt.Columns
            ' Attribute mapping makes WriteXml write each field as an attribute of the row element
            ' instead of as a child element.
            col.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)

        ' Returns the number of rows written, which is zero when no accessible code falls in the
        ' range.
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Export all Lookups from Code_From to Code_To (inclusive) to file FileName
    ''' </summary>
    ''' <param name="Code_From"></param>
    ''' <param name="Code_To"></param>
    ''' <param name="FileName"></param>
    ''' <returns>Exported recors count></returns>
    ''' <remarks></remarks>
    Public Shared Function TransferOutByCat(ByVal Cat As String, ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

        Dim dt = New DataTable(GetType(velvatix.BO.LOOKUP).ToString)
        Dim odp = New ObjectAdapter()

        For Each li In LOOKUPInfoList.GetLOOKUPInfoList()
            ' The category is matched ignoring case, but the code range still uses the
            ' case-sensitive string comparison described in TransferOut.
            If li.LookupCategory.Equals(Cat, StringComparison.OrdinalIgnoreCase) AndAlso
               li.Code >= Code_From AndAlso li.Code <= Code_To Then
                odp.Fill(dt, LOOKUP.GetBO(li.ToString))
            End If
        Next
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each col As DataColumn In dt.Columns
            col.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function
    ''' <summary>
    ''' Constructing any instance overwrites the shared _DTB with the current business unit, so
    ''' comparisons with _DTB must run before a new list is created.
    ''' </summary>
    Protected Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Never returns Nothing from this code path: an unknown code yields an empty placeholder that
    ''' carries the requested category and code. No DAG.CanAccess check is made.
    ''' </summary>
    Public Shared Function GetLOOKUPInfo(ByVal pCategory As String, ByVal pCode As String) As LOOKUPInfo
        Dim RetInfo As LOOKUPInfo = LOOKUPInfo.EmptyLOOKUPInfo(pCategory, pCode)
        ' The second GetLUDicByCategory call finds the dictionary that the first call cached.
        If GetLUDicByCategory(pCategory).ContainsKey(pCode) Then RetInfo = GetLUDicByCategory(pCategory)(pCode)
        Return RetInfo
    End Function

    Public Function GetDescription(ByVal pCode As String) As String
        ' Lists not produced by GetLOOKUPInfoList_ByCategory have no category, so their
        ' descriptions are always empty.
        If String.IsNullOrEmpty(_listCategory) Then Return String.Empty
        Return GetLOOKUPInfo(_listCategory, pCode).Description
    End Function

    ''' <summary>
    ''' Returns a new list on each call, holding the shared full-list items the user may access; the
    ''' shared _list itself is never handed out.
    ''' </summary>
    Public Shared Function GetLOOKUPInfoList() As LOOKUPInfoList
        Dim FullList As LOOKUPInfoList = GetLOOKUPInfoList_Full()
        Dim RetList As New LOOKUPInfoList
        ' Events are suppressed and the read-only flag is lifted only while adding, and both are
        ' restored before the list is returned.
        RetList.RaiseListChangedEvents = False
        RetList.IsReadOnly = False

        For Each li In FullList
            If DAG.CanAccess(li.DataAccessGroup) Then
                RetList.Add(li)
            End If
        Next

        RetList.RaiseListChangedEvents = True
        RetList.IsReadOnly = True
        Return RetList
    End Function

    Private Shared Function GetLOOKUPInfoList_Full() As LOOKUPInfoList
        ' The list is refetched when nothing is cached or when the business unit has changed. _DTB
        ' is set first so that DataPortal_Fetch filters on the new unit.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of LOOKUPInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Function GetLOOKUPInfoList_ByCategory(ByVal pCategory As String, _
       Optional ByVal Return_Nothing_If_Not_Found As Boolean = False) As LOOKUPInfoList
        ' This must run before New LOOKUPInfoList below, because the constructor sets _DTB to the
        ' current unit and would hide the change.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()

        Dim RetList As New LOOKUPInfoList
        RetList.RaiseListChangedEvents = False
        RetList.IsReadOnly = False
        RetList._listCategory = pCategory

        Dim info As CATEGORYInfo = Nothing

        ' The category is resolved by code first, then by system code; OrElse stops at the first
        ' match, and that match fills info.
        If CATEGORYInfoList.ContainsCode(pCategory, info) OrElse
           CATEGORYInfoList.ContainsSysCode(pCategory, info) Then
            ' Categories backed by a query take their items from the query extract, not from the
            ' lookup table.
            If Not String.IsNullOrEmpty(info.InfoQdID) Then
                ' Take items from QD
                For Each kvp In GetLUDicByQueryId(info)
                    If DAG.CanAccess(kvp.Value.DataAccessGroup) Then RetList.Add(kvp.Value)
                Next
            Else
                For Each kvp In GetLUDicByCategory(pCategory)
                    If DAG.CanAccess(kvp.Value.DataAccessGroup) Then RetList.Add(kvp.Value)
                Next
            End If
        ElseIf Return_Nothing_If_Not_Found Then
            ' An unknown category gives Nothing only when requested. Otherwise it gives an empty
            ' list that still carries the category, so GetDescription returns empty descriptions.
            Return Nothing
        End If

        RetList.RaiseListChangedEvents = True
        RetList.IsReadOnly = True
        Return RetList
    End Function

    ''' <summary>
    ''' Invalidate shared reference to get a newer copy from database.
    ''' </summary>
    Public Shared Sub InvalidateCache()

        ' set shared reference = Nothing is really better, I think
        _list = Nothing
        ' Only the caches are cleared, not _DTB; the next read refetches all of them for the same
        ' business unit.
        _luDic = Nothing
        _luQdDic = Nothing
    End Sub

    ''' <summary>
    ''' Like InvalidateCache but only clears lookups coming from QD
    ''' </summary>
    Public Shared Sub InvalidateQDCache()
        ' The full list and the category dictionaries are kept, so only categories backed by a
        ' query are rebuilt on the next access.
        _luQdDic = Nothing
    End Sub

    ''' <summary>
    ''' Does LOOKUPInfoList contain LOOKUPInfo ?
    ''' </summary>
    ''' <param name="pCategory">pCategory to check</param>
    ''' <param name="pCode">pCode to check</param>
    ''' <param name="RetInfo">LOOKUPInfo object that will be filled with LOOKUPInfo of Code if found.</param>
    ''' <returns>True if pCategory and pCode where found.</returns>
    ''' <remarks></remarks>
    Public Shared Function ContainsCode(ByVal pCategory As String, ByVal pCode As String, _
                                              Optional ByRef RetInfo As velvatix.BO.LOOKUPInfo = Nothing) As Boolean
        ' Neither argument may be Nothing, because TrimEnd runs on both before the empty check.
        ' The placeholder uses trimmed values, while the category lookup below uses pCategory as
        ' passed.
        Dim EmptyInfo As LOOKUPInfo = LOOKUPInfo.EmptyLOOKUPInfo(pCategory.TrimEnd, pCode.TrimEnd)
        If String.IsNullOrEmpty(pCategory) Then Return False
        ' The code is trimmed on both sides before lookup, so " 01 " is looked up as "01".
        pCode = pCode.Trim

        If GetLUDicByCategory(pCategory).ContainsKey(pCode) Then
            RetInfo = GetLUDicByCategory(pCategory)(pCode)
            Return True
        Else
            RetInfo = EmptyInfo
            Return False
        End If

    End Function

    Public Shared Function ContainsID(ByVal ID As String, _
                                            Optional ByRef RetInfo As velvatix.BO.LOOKUPInfo = Nothing) As Boolean
        Dim li = LOOKUPInfo.EmptyLOOKUPInfo("", "")
        Dim ReturnValue As Boolean
        ' This is a linear scan over a freshly filtered list; the first item whose CompareTo(ID)
        ' is 0 is returned.
        For Each k In GetLOOKUPInfoList().Where(Function(info) info.CompareTo(ID) = 0)
            RetInfo = k
            ReturnValue = True
            Return ReturnValue
        Next

        ' When nothing matches, RetInfo becomes a placeholder with blank category and code, and
        ' the result stays False.
        RetInfo = li
        Return ReturnValue

    End Function

    ''' <summary>
    ''' This validation rule accepts a blank property value and sends any other value to
    ''' ContainsLiveCode.
    ''' </summary>
    Public Shared Function LiveOrEmptyCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' The value is read late-bound through the property named in the rule argument, then
        ' trailing spaces are removed.
        Dim pCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get)).TrimEnd
        If String.IsNullOrEmpty(pCode) Then Return True
        If String.IsNullOrEmpty(pCode.Trim) Then Return True
        Return ContainsLiveCode(Target, e)

    End Function
    ''' <summary>
    ''' This validation rule finds the property's category through its CATMAP mapping, then checks
    ''' the value against the matching source. On failure it sets e.Description and returns False.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get)).TrimEnd
        Dim strCategory As String

        Dim info = CATMAPInfoList.GetCATMAPInfo(e.PropertyName)
        strCategory = info.LookupCategory
        ' Mappings flagged NonValidated accept any value without further checks.
        If info.NonValidated Then Return True

        Dim d As Date
        If strCategory.MatchesRegExp("^Calendar$", True) Then
            If Not Date.TryParse(pCode, d) Then
                e.Description = velvatix.Helper.ResStr("Please enter a valid date")
                Return False
            Else
                Return True
            End If
        ElseIf strCategory.MatchesRegExp("^Month$", True) Then
            ' Month needs exactly one separator (-, \, / or .) between a 4-digit year and a
            ' 3-digit period: "2024-001" passes and "2024001" fails.
            If pCode.MatchesRegExp("^[0-9]{4}[\-\\\/\.][0-9]{3}$", True) Then
                Return True
            Else
                e.Description = velvatix.Helper.ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        ElseIf strCategory.MatchesRegExp("^Period$", True) Then
            ' Period makes the separator optional, so both "2024-001" and "2024001" pass.
            If pCode.MatchesRegExp("^[0-9]{4}[\-\\\/\.]{0,1}[0-9]{3}$", True) Then
                Return True
            Else
                e.Description = velvatix.Helper.ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        End If

        Dim catInfo As CATEGORYInfo = Nothing
        If Not CATEGORYInfoList.ContainsCode(strCategory, catInfo) Then
            ' With no mapped category, the category is taken from the property name: "ANAL_T1"
            ' gives "T1", "AnalDescB3" gives "B3", and a whole name such as "NcCode1" is kept
            ' unchanged.
            If String.IsNullOrEmpty(strCategory) Then
                ' Try match TransMap
                strCategory = Text.RegularExpressions.Regex.Match(e.PropertyName, "(?<=ANAL_)[A-Z][0-9]|(?<=ANAL)[A-Z][0-9]|(?<=Anal)[A-Z][0-9]|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]").Value
            End If

            ' A letter followed by a digit names an analysis category, which is checked by
            ' NCInfoList; its message is copied back into this rule argument.
            If strCategory.MatchesRegExp("^[A-Z][0-9]$", True) Then
                Dim ana = New AnalRuleArg(e.PropertyName, strCategory)
                Dim ok = velvatix.BO.LA.NCInfoList.ContainsLiveCode(Target, ana)
                If Not ok Then e.Description = ana.Description
                Return ok
            Else
                ' Try look-up LinkSources
                Dim src = LinkSources.DetectInfoListBySourceCode(strCategory)

                ' A category that matches no known code source is accepted.
                If src Is Nothing Then Return True

                Dim CodeListSupportsStatus As Boolean = False
                ' Only the first element decides whether status is checked; later elements are
                ' assumed to be the same kind, and each element is cast to IInfo.
                For Each o In src
                    If TypeOf (o) Is IInfoStatus Then
                        CodeListSupportsStatus = True
                    End If
                    Exit For
                Next

                For Each iinf In src
                    If CodeListSupportsStatus Then
                        ' Codes are compared exactly, so case and leading spaces must match.
                        If CType(iinf, IInfo).Code.Equals(pCode) Then
                            Select Case CType(iinf, IInfoStatus).Status
                                Case DBStatus.Closed
                                    e.Description = String.Format(velvatix.Helper.ResStr("CLOSED"), velvatix.Helper.ResStr(strCategory), pCode)
                                    Return False
                                Case DBStatus.Suspended
                                    e.Description = String.Format(velvatix.Helper.ResStr("SUSPENDED"), velvatix.Helper.ResStr(strCategory), pCode)
                                    Return False
                                Case Else
                                    Return True
                            End Select
                        End If
                    Else
                        If DirectCast(iinf, IInfo).Code.Equals(pCode) Then Return True
                    End If
                Next
                ' The loop finished without a match, so the value is rejected as absent from the
                ' list.
                e.Description = String.Format(velvatix.Helper.ResStr("The list '{0}' doesn't contains value '{1}'"), strCategory, pCode)
                Return False
            End If
        End If

        ' Check
        If catInfo.NonValidated Then Return True

        If GetLUDicByCategory(strCategory).ContainsKey(pCode) Then
            Dim li = GetLUDicByCategory(strCategory)(pCode)
            ' An item the user may not access gets the same NOSUCHITEM message as a missing code,
            ' so it looks absent.
            If DAG.CanAccess(li.DataAccessGroup) Then
                ' Closed and Suspended items are rejected; any other status is accepted.
                Select Case li.Status
                    Case DBStatus.Closed
                        e.Description = String.Format(velvatix.Helper.ResStr("CLOSED"), catInfo.Descriptn, pCode)
                        Return False
                    Case DBStatus.Suspended
                        e.Description = String.Format(velvatix.Helper.ResStr("SUSPENDED"), catInfo.Descriptn, pCode)
                        Return False
                    Case Else
                        Return True
                End Select
            Else
                e.Description = String.Format(velvatix.Helper.ResStr("NOSUCHITEM"), catInfo.Descriptn, pCode)
                Return False
            End If
        Else
            e.Description = String.Format(velvatix.Helper.ResStr("NOSUCHITEM"), catInfo.Descriptn, pCode)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Works like ContainsLiveCode, but the category comes from e.AnalysisCategory instead of the
    ''' CATMAP mapping. The category is resolved only by code, not by system code, before the
    ''' dictionary check.
    ''' </summary>
    Public Shared Function ContainsMappedCode(ByVal Target As Object, ByVal e As AnalRuleArg) As Boolean
        Dim pCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get)).TrimEnd
        Dim strCategory As String

        strCategory = e.AnalysisCategory

        Dim d As Date
        ' These date and period checks match those in ContainsLiveCode: Month needs a separator
        ' and Period does not.
        If strCategory.MatchesRegExp("^Calendar$", True) Then
            If Not Date.TryParse(pCode, d) Then
                e.Description = velvatix.Helper.ResStr("Please enter a valid date")
                Return False
            Else
                Return True
            End If
        ElseIf strCategory.MatchesRegExp("^Month$", True) Then
            If pCode.MatchesRegExp("^[0-9]{4}[\-\\\/\.][0-9]{3}$", True) Then
                Return True
            Else
                e.Description = velvatix.Helper.ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        ElseIf strCategory.MatchesRegExp("^Period$", True) Then
            If pCode.MatchesRegExp("^[0-9]{4}[\-\\\/\.]{0,1}[0-9]{3}$", True) Then
                Return True
            Else
                e.Description = velvatix.Helper.ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        End If

        Dim catInfo As CATEGORYInfo = Nothing
        ' When the category is not a known lookup category, the value is checked against analysis
        ' codes or a link source instead.
        If Not CATEGORYInfoList.ContainsCode(strCategory, catInfo) Then

            If String.IsNullOrEmpty(strCategory) Then
                ' Try match TransMap
                strCategory = Text.RegularExpressions.Regex.Match(e.PropertyName, "(?<=ANAL_)[A-Z][0-9]|(?<=ANAL)[A-Z][0-9]|(?<=Anal)[A-Z][0-9]|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]").Value
            End If

            If strCategory.MatchesRegExp("^[A-Z][0-9]$", True) Then
                Dim ana = New AnalRuleArg(e.PropertyName, strCategory)
                Dim ok = velvatix.BO.LA.NCInfoList.ContainsLiveCode(Target, ana)
                If Not ok Then e.Description = ana.Description
                Return ok
            Else
                ' Try look-up LinkSources
                Dim src = LinkSources.DetectInfoListBySourceCode(strCategory)

                ' A category with no detected code source is accepted.
                If src Is Nothing Then Return True

                Dim CodeListSupportsStatus As Boolean = False
                ' The first element decides whether status is checked, as in ContainsLiveCode.
                For Each o In src
                    If TypeOf (o) Is IInfoStatus Then
                        CodeListSupportsStatus = True
                    End If
                    Exit For
                Next

                For Each iinf In src
                    If CodeListSupportsStatus Then
                        If CType(iinf, IInfo).Code.Equals(pCode) Then
                            Select Case CType(iinf, IInfoStatus).Status
                                Case DBStatus.Closed
                                    e.Description = String.Format(velvatix.Helper.ResStr("CLOSED"), velvatix.Helper.ResStr(strCategory), pCode)
                                    Return False
                                Case DBStatus.Suspended
                                    e.Description = String.Format(velvatix.Helper.ResStr("SUSPENDED"), velvatix.Helper.ResStr(strCategory), pCode)
                                    Return False
                                Case Else
                                    Return True
                            End Select
                        End If
                    Else
                        If DirectCast(iinf, IInfo).Code.Equals(pCode) Then Return True

                    End If
                Next
                ' No code in the source matched, so the value is rejected.
                e.Description = String.Format(velvatix.Helper.ResStr("The list '{0}' doesn't contains value '{1}'"), strCategory, pCode)
                Return False

            End If
        End If

        ' Check
        If catInfo.NonValidated Then Return True

        If GetLUDicByCategory(strCategory).ContainsKey(pCode) Then
            Dim li = GetLUDicByCategory(strCategory)(pCode)
            ' Items outside the user's access groups are reported as missing, not as closed or
            ' suspended.
            If DAG.CanAccess(li.DataAccessGroup) Then
                Select Case li.Status
                    Case DBStatus.Closed
                        e.Description = String.Format(velvatix.Helper.ResStr("CLOSED"), catInfo.Descriptn, pCode)
                        Return False
                    Case DBStatus.Suspended
                        e.Description = String.Format(velvatix.Helper.ResStr("SUSPENDED"), catInfo.Descriptn, pCode)
                        Return False
                    Case Else
                        Return True
                End Select
            Else
                e.Description = String.Format(velvatix.Helper.ResStr("NOSUCHITEM"), catInfo.Descriptn, pCode)
                Return False
            End If
        Else
            e.Description = String.Format(velvatix.Helper.ResStr("NOSUCHITEM"), catInfo.Descriptn, pCode)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Return True if a user-defined code is present in LOOKUP (but not LIERN...)
    ''' </summary>
    ''' <typeparam name="T">Business Object to checke with</typeparam>
    ''' <typeparam name="R">Rules Arg containing:
    '''             <list>
    '''             <item>The LookupCategory to find in</item>
    '''             <item>The Lookup Code to find.</item>
    '''             </list>
    ''' </typeparam>
    ''' <param name="Target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ContainsSysCode(Of T, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        ' The value is read late-bound through the property named in the rule argument, then
        ' trailing spaces are removed.
        Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get)).TrimEnd
        Dim LuCat As String = e.AnalysisCategory

        ' Allow entry of empty values, if property ALWAYS_VERIFY is not
        ' activated in CATEGORYSYS table
        Dim c As CATEGORYInfo = Nothing

        If CATEGORYInfoList.ContainsCode(LuCat, c) Then
            ' The NonValidated flag applies only when the category is found by code; otherwise
            ' validation continues.
            If c.NonValidated Then Return True
        End If

        ' Scans the access-filtered list. Categories are compared after trimming both sides, and
        ' codes are compared exactly.
        Dim v = From info In GetLOOKUPInfoList()
                Where info.LookupCategory.Trim.Equals(LuCat.Trim) AndAlso info.Code.Equals(Code)

        If v.Count > 0 Then
            Return True
        Else
            ' The message uses the category description looked up by code.
            e.Description = String.Format(velvatix.Helper.ResStr("NOSUCHITEM"), CATEGORYInfoList.GetDescription(LuCat), Code)
            Return False
        End If

    End Function
#End Region

#Region " Data Access "

#Region " Criteria "

    ''' <summary>
    ''' This empty criteria type lets the data portal route the fetch to DataPortal_Fetch; it is
    ''' serializable because criteria are passed through the portal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

#End Region

    ''' <summary>
    ''' Fills this instance with every lookup row of the business unit in the shared _DTB,
    ''' converting each row with LOOKUPInfo.GetLOOKUPInfo.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False

        ' The data context is disposed when the Using block ends, including when the query throws.
        Using ctx = ContextManager(Of LOOKUPsDataContext).GetDataContext
            Dim q = From row In ctx.DataContext.velvatix_LOOKUPs _
                        Where row.DTB = _DTB _
                        Select row
            For Each row In q
                Dim info As LOOKUPInfo = LOOKUPInfo.GetLOOKUPInfo(row)
                Me.Add(info)
            Next

        End Using
        ' The list is locked again only after all rows are added, and list-changed events resume
        ' after that.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Returns the code dictionary for a category. Categories with a query id are delegated to
    ''' GetLUDicByQueryId, and all others are built from the full list.
    ''' </summary>
    Protected Shared Function GetLUDicByCategory(ByVal pCategory As String) As Dictionary(Of String, LOOKUPInfo)
        Dim row As CATEGORYInfo = CATEGORYInfoList.GetCATEGORYInfo(pCategory)
        Dim qdId As String = row.InfoQdID

        If String.IsNullOrEmpty(qdId) Then
            ' A change of business unit discards only the category dictionaries here; the full
            ' list refreshes itself in GetLOOKUPInfoList_Full.
            If _luDic Is Nothing OrElse
               _DTB <> velvatixContext.CurrentBECode Then _luDic = New Dictionary(Of String, Dictionary(Of String, LOOKUPInfo))

            If Not _luDic.ContainsKey(pCategory) Then
                Dim dict As New Dictionary(Of String, LOOKUPInfo)
                Dim FullList As LOOKUPInfoList = GetLOOKUPInfoList_Full()
                ' The dictionary is cached before it is filled. If Add throws on a duplicate code,
                ' the partly filled dictionary stays cached.
                _luDic.Add(pCategory, dict)

                ' Category names must match exactly, including case, and items are added in code
                ' order.
                For Each li In From info In FullList _
                               Where info.LookupCategory.Equals(pCategory) _
                               Order By info.Code

                    ' Each code must be unique within a category, or Add throws.
                    dict.Add(li.Code, li)
                Next
                Return dict
            Else
                Return _luDic(pCategory)
            End If
        Else
            Return GetLUDicByQueryId(row)
        End If
    End Function

    Private Shared Function GetLUDicByQueryId(ByVal CatInfo As CATEGORYInfo) As Dictionary(Of String, LOOKUPInfo)
        Dim qdId As String = CatInfo.InfoQdID
        Dim RetDict As Dictionary(Of String, LOOKUPInfo)

        ' A change of business unit discards all query-based dictionaries.
        If _luQdDic Is Nothing OrElse _
           _DTB <> velvatixContext.CurrentBECode Then _luQdDic = New Dictionary(Of String, Dictionary(Of String, LOOKUPInfo))

        ' An empty query id returns a new empty dictionary that is not cached.
        If String.IsNullOrEmpty(qdId) Then Return New Dictionary(Of String, LOOKUPInfo)

        If Not _luQdDic.ContainsKey(qdId) Then
            RetDict = New Dictionary(Of String, LOOKUPInfo)
            ' The dictionary is cached before the query runs, so a query id that does not exist
            ' stays cached as empty until InvalidateQDCache or InvalidateCache.
            _luQdDic.Add(qdId, RetDict)
            If SQLBuilder.QD.Exists(qdId) Then

                Dim theQD = SQLBuilder.QD.GetQD(qdId)
                Dim dt = theQD.Extract("", "")
                Dim colHeaders As Dictionary(Of String, Integer) = dt.MyColumnHeaders
                Dim RqColName As String = String.Empty

                ' Extract columns whose names match the last part of a field mapped in
                ' CATEGORYInfo are renamed to the standard names that LOOKUPInfo.GetLOOKUPInfo
                ' reads.
                For Each kvp In colHeaders
                    RqColName = CatInfo.InfoCode.Leaf
                    If Not String.IsNullOrEmpty(RqColName) AndAlso
                       kvp.Key = RqColName Then
                        dt.Columns(kvp.Value).ColumnName = "Code"
                    End If
                    RqColName = CatInfo.InfoDescriptn.Leaf
                    If Not String.IsNullOrEmpty(RqColName) AndAlso
                       kvp.Key = RqColName Then
                        dt.Columns(kvp.Value).ColumnName = "Descriptn"
                    End If
                    RqColName = CatInfo.InfoDescriptn1.Leaf
                    If Not String.IsNullOrEmpty(RqColName) AndAlso
                       kvp.Key = RqColName Then
                        dt.Columns(kvp.Value).ColumnName = "Descriptn1"
                    End If
                    RqColName = CatInfo.InfoLookupAlt.Leaf
                    If Not String.IsNullOrEmpty(RqColName) AndAlso
                       kvp.Key = RqColName Then
                        dt.Columns(kvp.Value).ColumnName = "LookupAlt"
                    End If
                    RqColName = CatInfo.InfoStatus.Leaf
                    If Not String.IsNullOrEmpty(RqColName) AndAlso
                       kvp.Key = RqColName Then
                        dt.Columns(kvp.Value).ColumnName = "Status"
                    End If
                Next

                ' The header map is built again because the renames changed the column names.
                colHeaders = DataTableExtensions.MyColumnHeaders(dt)
                For Each row As DataRow In dt.Rows
                    Dim li = LOOKUPInfo.GetLOOKUPInfo(CatInfo, row, colHeaders)
                    ' Only the first row for each code is kept; if two rows both have code "X",
                    ' the later one is skipped.
                    If Not RetDict.ContainsKey(li.Code) Then
                        RetDict.Add(li.Code, li)
                    End If
                Next

            End If
            Return RetDict
        Else
            Return _luQdDic(qdId)
        End If
    End Function


#End Region


End Class
