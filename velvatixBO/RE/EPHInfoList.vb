' Read-only view of records loaded from the velvatix_RFMSC reference table, cached per business
' entity code. EPHInfoList.GetEPHInfoList_Full fetches the rows once through the CSLA data portal,
' and EPHInfo's constructor unpacks each row into key and attribute fields. GetEPHInfoList then
' copies only the entries whose Dag passes DAG.CanAccess, and every lookup scans that filtered
' copy. An EPHInfo evaluates its EPD mapping rules against a PEVInfo to build a one-row DataTable.
' It then either returns that table or passes it to an importer chosen by TargetObj.
Imports System
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports System.Linq
Imports velvatix.BO.BusinessRules

Namespace RE
''' <summary>
''' Immutable entry identified by "code:sub"; GetIdValue and CompareTo must agree on that trimmed
''' form for lookups to match.
''' </summary>
<Serializable()> _
Public Class EPHInfo
	Inherits ReadOnlyBase(Of EPHInfo)
	Implements IComparable
	Implements velvatix.Helper.IInfo

	''' <summary>
	''' Key parts unpacked from KEY_FIELDS with trailing spaces removed; they are set directly by
	''' EmptyEPHInfo for placeholders.
	''' </summary>
	Dim _ephCode As String = String.Empty
	Dim _ephSub As String = String.Empty

    ''' <summary>
    ''' Attribute values unpacked from PSM_DATA; _dag instead comes from the LOOKUP column.
    ''' </summary>
    Dim _descriptn As String = String.Empty
    Dim _dag As String = String.Empty
    Dim _eventType As String = String.Empty
    Dim _editMode As String = String.Empty
    Dim _autoKey As String = String.Empty
    Dim _suspend As String = String.Empty
    Dim _targetObj As String = String.Empty

    Public ReadOnly Property EphCode() As String
        Get
            Return _ephCode
        End Get
    End Property

    Public ReadOnly Property EphSub() As String
        Get
            Return _ephSub
        End Get
    End Property

    ''' <summary>
    ''' Composes the id from code and sub through the EPH class schema rather than by plain
    ''' concatenation, so its layout follows that schema; Code and GetMappingRules both rely on it.
    ''' </summary>
    Public ReadOnly Property EphId() As String
        Get
            Dim _id As String = _ephCode
            ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, _id)
            Return _id.TrimEnd
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
		Get
			Return _descriptn
		End Get
	End Property

	Public ReadOnly Property Dag() As String
		Get
			Return _dag
		End Get
    End Property

    Public ReadOnly Property EventType() As String
        Get
            ' Strips every "<<", so a stored "<<Save" reads as "Save".
            Return _eventType.Replace("<<", String.Empty)
        End Get
    End Property

    Public ReadOnly Property EditMode() As String
        Get
            ' Passes "IU" to Nz as the fallback for the stored edit mode; Process forwards this
            ' value as the "mode" option.
            Return Nz(_editMode, "IU")
        End Get
    End Property

    Public ReadOnly Property AutoKey() As String
        Get
            Return _autoKey
        End Get
    End Property

    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property

    Public ReadOnly Property TargetObj() As String
        Get
            Return _targetObj
        End Get
    End Property

    ''' <summary>
    ''' Yields "code:sub" with both parts trimmed, e.g. "A1 " and " 02" give "A1:02"; CSLA's
    ''' ToString returns this text, which GetEPHInfo hands to ContainsID.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _ephCode.Trim, _ephSub.Trim)
    End Function

    ''' <summary>
    ''' Orders against an object whose text has the "code:sub" form, comparing code first and then
    ''' sub.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim _tmp As String = IDObject.ToString
        Dim _coll As MatchCollection

        ' The second alternative matches text before the first colon and the first alternative
        ' matches text after a colon, so "A1:02" yields "A1" and "02", and ":" yields two empty
        ' matches; text without a colon yields one match, so the second index needs a colon.
        _coll = Regex.Matches(_tmp, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim _class As String = _coll(0).Value.Trim
        Dim _instance As String = _coll(1).Value.Trim

        If _ephCode.Trim < _class Then
            Return -1
        ElseIf _ephCode.Trim > _class Then
            Return 1
        Else
            If _ephSub.Trim < _instance Then
                Return -1
            ElseIf _ephSub.Trim > _instance Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return EphId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _ephSub
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

	''' <summary>
	''' Clears the shared cache so the next list call refetches from the database.
	''' </summary>
	Public Sub InvalidateCache()
		EPHInfoList.InvalidateCache()
    End Sub
#Region "Factory Methods"
    Friend Shared Function GetEPHInfo(ByVal dr As velvatix_RFMSC) As EPHInfo
        Return New EPHInfo(dr)
    End Function

    ''' <summary>
    ''' Placeholder that holds only the key parts, with every attribute empty; lookups hand it back
    ''' when nothing matches.
    ''' </summary>
    Friend Shared Function EmptyEPHInfo(Optional ByVal pEphCode As String = "", Optional ByVal pEphSub As String = "") As EPHInfo
		Return New EPHInfo() With {._ephCode = pEphCode, ._ephSub = pEphSub}
	End Function
#End Region

#Region "Private Data And Methods"
    ''' <summary>
    ''' Row constructor used by DataPortal_Fetch: KEY_FIELDS packs code and sub, PSM_DATA packs the
    ''' attributes, and each value is unpacked by field name through the EPH class schema.
    ''' </summary>
    Private Sub New(ByVal _row As velvatix_RFMSC)
        Dim _PC As String
        Dim _PSM As String

        _PC = _row.KEY_FIELDS.Trim
        _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _PC).TrimEnd
        _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _PC).TrimEnd

        _dag = _row.LOOKUP.Trim

        _PSM = _row.PSM_DATA.TrimEnd
        _descriptn = ClassSchema(Of EPH).GetSubData("_descriptn", _PSM).TrimEnd
        _eventType = ClassSchema(Of EPH).GetSubData("_eventType", _PSM).TrimEnd
        _editMode = ClassSchema(Of EPH).GetSubData("_editMode", _PSM).TrimEnd
        _autoKey = ClassSchema(Of EPH).GetSubData("_autoKey", _PSM).TrimEnd
        _suspend = ClassSchema(Of EPH).GetSubData("_suspend", _PSM).TrimEnd
        _targetObj = ClassSchema(Of EPH).GetSubData("_targetObj", _PSM).TrimEnd
    End Sub

    Private Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Maps each EPD target to its source expression for this EphId; when two EPD rows share a
    ''' target, the first one listed wins.
    ''' </summary>
    Public Function GetMappingRules() As Dictionary(Of String, String)
        Dim _result As New Dictionary(Of String, String)

        For Each _info As EPDInfo In EPDInfoList.GetEPDInfoListByEPH_ID(EphId)
            If Not _result.ContainsKey(_info.Target) Then
                _result.Add(_info.Target, _info.Source)
            End If
        Next

        Return _result
    End Function

    ''' <summary>
    ''' When TargetObj equals the ARJILine type name, the table is imported as an ARJI and posted
    ''' with both flags False; any other target goes to RefDataImporter with "mode" and "keys"
    ''' options.
    ''' </summary>
    Private Sub Process(ByVal pSourceDate As DataTable)
        If _targetObj = GetType(ARJILine).ToString Then
            Dim _ARJI As ARJI = ARJI.Import(pSourceDate)

            _ARJI.PostRough(False, False)
        Else
            Dim _Dic As New Dictionary(Of String, String)
            _Dic.Add("mode", EditMode)
            _Dic.Add("keys", _autoKey)

            RefDataImporter.Import(_targetObj, pSourceDate, _Dic)
        End If
    End Sub

    ''' <summary>
    ''' Builds the same one-row table as Transform, then imports it through the private Process; a
    ''' Nothing argument does nothing.
    ''' </summary>
    Public Sub Process(ByVal pPEVInfo As PEVInfo)
        If pPEVInfo Is Nothing Then Return
        ' 轉換下列兩個參數 : 
        '  1. 來源物件值 : 以回傳值 IInfo 的 Property 為主
        '  2. 目標物件 mapping 規則 : 以 EPD 為主

        Dim dic As Dictionary(Of String, String)
        Dim rule As Dictionary(Of String, String)

        dic = BOFactory.Obj2Dictionary(pPEVInfo)
        rule = GetMappingRules()

        Dim _DataTable As New DataTable(pPEVInfo.GetType.ToClassSchemaName)
        Dim _DataRow As DataRow

        ' While rule expressions are parsed, the evaluator sees the PEVInfo's members as
        ' functions; they are removed once the row exists.
        Dim _Evaluator As New Evaluator(eParserSyntax.VB, False)

        _Evaluator.AddEnvironmentFunctions(pPEVInfo)

        For Each _RuleItem As KeyValuePair(Of String, String) In rule
            Dim _DataColumn As New DataColumn(_RuleItem.Key, GetType(String))

            ' Each expression is evaluated once and stored as the column default, and the row
            ' created after the loop takes these defaults, so columns must exist before NewRow.
            _DataColumn.DefaultValue = _Evaluator.Parse(_RuleItem.Value).value.ToString

            _DataTable.Columns.Add(_DataColumn)
        Next

        _DataRow = _DataTable.NewRow
        _DataTable.Rows.Add(_DataRow)

        _Evaluator.RemoveEnvironmentFunctions(pPEVInfo)

        Me.Process(_DataTable)
    End Sub

    ''' <summary>
    ''' Returns the evaluated one-row table without importing it; a Nothing argument gives an empty
    ''' table, and no rules give one row with no columns.
    ''' </summary>
    Public Function Transform(ByVal pPEVInfo As PEVInfo) As DataTable
        If pPEVInfo Is Nothing Then Return New DataTable
        ' 轉換下列兩個參數 : 
        '  1. 來源物件值 : 以回傳值 IInfo 的 Property 為主
        '  2. 目標物件 mapping 規則 : 以 EPD 為主

        Dim dic As Dictionary(Of String, String)
        Dim rule As Dictionary(Of String, String)

        dic = BOFactory.Obj2Dictionary(pPEVInfo)
        rule = GetMappingRules()

        Dim _DataTable As New DataTable(pPEVInfo.GetType.ToClassSchemaName)
        Dim _DataRow As DataRow

        Dim _Evaluator As New Evaluator(eParserSyntax.VB, False)

        _Evaluator.AddEnvironmentFunctions(pPEVInfo)

        For Each _RuleItem As KeyValuePair(Of String, String) In rule
            Dim _DataColumn As New DataColumn(_RuleItem.Key, GetType(String))

            _DataColumn.DefaultValue = _Evaluator.Parse(_RuleItem.Value).value.ToString

            _DataTable.Columns.Add(_DataColumn)
        Next

        _DataRow = _DataTable.NewRow
        _DataTable.Rows.Add(_DataRow)

        _Evaluator.RemoveEnvironmentFunctions(pPEVInfo)

        Return _DataTable
    End Function

End Class

''' <summary>
''' List cached per business entity code; each list returned to callers is a filtered copy that
''' shares the cached EPHInfo objects.
''' </summary>
<Serializable()> _
Public Class EPHInfoList
    Inherits ReadOnlyListBase(Of EPHInfoList, EPHInfo)

    ''' <summary>
    ''' Empty criteria type whose only job is to route DataPortal.Fetch to DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Const _SUNTB As String = "EPH"
#Region "Shared Methods"

    ''' <summary>
    ''' _list holds the unfiltered cache and _DTB the entity code it was loaded for;
    ''' DataPortal_Fetch filters on _DTB.
    ''' </summary>
    Private Shared _list As EPHInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As Object = New Object

    ''' <summary>
    ''' Writes each accessible entry whose Code lies in the inclusive string range
    ''' Code_From..Code_To to an XML file, one row each, and returns the row count; because the
    ''' range compares strings, "A".."C" includes "B7" but not "C1".
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' 2. Get the selected regulations
        Dim _Regu As New Data.DataTable(GetType(EPH).ToString)
        Dim _ODS As New ObjectAdapter

        For Each item As EPHInfo In GetEPHInfoList()
            If item.Code >= Code_From AndAlso item.Code <= Code_To Then
                ' Loads each selected entry's full business object by its "code:sub" id and
                ' appends it as a row.
                _ODS.Fill(_Regu, EPH.GetBO(item.ToString))
            End If
        Next
        '3 : 消除 Regu 上不必要的欄位
        Try
            ' Drops the CSLA status columns; if one is absent, Remove throws, the removals after
            ' it are skipped, and the export continues.
            _Regu.Columns.Remove("IsNew")
            _Regu.Columns.Remove("IsValid")
            _Regu.Columns.Remove("IsSavable")
            _Regu.Columns.Remove("IsDeleted")
            _Regu.Columns.Remove("IsDirty")
            _Regu.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        'Model is Attribute
        For Each _column As Data.DataColumn In _Regu.Columns
            ' Attribute mapping writes each value as an attribute of the row element.
            _column.ColumnMapping = Data.MappingType.Attribute
        Next

        '4, 回存
        _Regu.WriteXml(FileName)

        Return _Regu.Rows.Count

    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Forces a reload so the report shows current data.
        InvalidateCache()

        Dim _list As List(Of EPHInfo) = GetEPHInfoList().ToList

        Dim _ObjectShredder As New ObjectShredder(Of EPHInfo)
        Dim dtList As New List(Of DataTable)

        dtList.Add(_ObjectShredder.Shred(_list, Nothing, LoadOption.OverwriteChanges))

        Return dtList
    End Function

	Private Sub New()
		' The data portal creates the list through this constructor, so _DTB matches the current
		' entity code when DataPortal_Fetch runs.
		_DTB = velvatixContext.CurrentBECode
	End Sub

    Public Shared Function GetEventProcessors(ByVal pEphCode As String) As List(Of EPHInfo)
        ' Keeps accessible, unsuspended entries whose EphCode appears anywhere inside pEphCode, so
        ' "AB,CD" matches code "CD"; an entry with an empty code matches any input.
        Return GetEPHInfoList().Where(Function(info) info.Suspend = String.Empty AndAlso pEphCode.Contains(info.EphCode)).ToList
    End Function

    Public Shared Function GetEPHInfo(ByVal pEphCode As String, ByVal pEphSub As String) As EPHInfo

        Dim ID As String
        Dim itm As EPHInfo = EPHInfo.EmptyEPHInfo(pEphCode, pEphSub)

        ' On no match, the placeholder built from the given key is returned.
        ID = itm.ToString
        ContainsID(ID, itm)

        Return itm

    End Function

    Public Shared Function GetEPHInfoByID(ByVal pId As String) As EPHInfo
        Dim itm As EPHInfo = EPHInfo.EmptyEPHInfo("", "")
        ContainsID(pId, itm)
        Return itm
    End Function

    Public Shared Function GetDescription(ByVal pId As String) As String
        Dim itm As EPHInfo = EPHInfo.EmptyEPHInfo("", "")
        ContainsID(pId, itm)
        Return itm.Description
    End Function

    ''' <summary>
    ''' Toggles read-only and change events around the adds; the shared cache itself stays
    ''' unaltered.
    ''' </summary>
    Public Shared Function GetEPHInfoList() As EPHInfoList

        Dim _list = GetEPHInfoList_Full()
        Dim result As New EPHInfoList
        result.RaiseListChangedEvents = False
        result.IsReadOnly = False

        For Each itm In _list
            If DAG.CanAccess(itm.Dag) Then result.Add(itm)
        Next
        result.RaiseListChangedEvents = True
        result.IsReadOnly = True

        Return result

    End Function

    Public Shared Function GetEPHInfoList_Full() As EPHInfoList

		' Reloads when the cache was cleared or the entity changed; _DTB is updated first because
		' the fetch query reads it.
		If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then

			_DTB = velvatixContext.CurrentBECode
			_list = DataPortal.Fetch(Of EPHInfoList)(New FilterCriteria())

		End If

		Return _list

	End Function

	Public Shared Sub InvalidateCache()
		_list = Nothing
    End Sub

    ''' <summary>
    ''' Compares code and sub with trailing spaces trimmed on both sides; on no match, RetInfo gets
    ''' a placeholder carrying the given key and the function returns its default, False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pEphCode As String, ByVal pEphSub As String, Optional ByRef RetInfo As EPHInfo = Nothing) As Boolean
        Dim _Info = EPHInfo.EmptyEPHInfo(pEphCode, pEphSub)
        Dim _result = GetEPHInfoList.Where(Function(info) info.EphCode.TrimEnd = pEphCode.TrimEnd AndAlso info.EphSub.TrimEnd = pEphSub.TrimEnd)

        For Each item As EPHInfo In _result
            RetInfo = item
            Return True
        Next

        RetInfo = _Info
    End Function

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As EPHInfo = Nothing) As Boolean
        ' With ":" as the Nz fallback, a missing id parses into two empty parts, so it can match
        ' only an entry with an empty code and sub.
        ID = Nz(ID, ":")
        Dim _Info = EPHInfo.EmptyEPHInfo("", "")
        Dim _result = GetEPHInfoList.Where(Function(info) info.CompareTo(ID) = 0)

        For Each item As EPHInfo In _result
            RetInfo = item
            Return True
        Next

        ' On no match, RetInfo gets an empty placeholder and the result stays False.
        RetInfo = _Info

    End Function
#End Region

#Region "Data Access"

	''' <summary>
	''' Fills the list from rows with the current entity code and VELVATIX_TB "PEH"; the shared lock
	''' keeps concurrent fetches from interleaving their adds.
	''' </summary>
	Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
		SyncLock _lockObj
			RaiseListChangedEvents = False
			IsReadOnly = False

			Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
				Dim _Query As IQueryable(Of velvatix_RFMSC) = From _EPH In ctx.DataContext.velvatix_RFMSCs Where _EPH.VELVATIX_DB = _DTB AndAlso _EPH.VELVATIX_TB = "PEH"

				For Each _Row As velvatix_RFMSC In _Query
					Dim item As EPHInfo = EPHInfo.GetEPHInfo(_Row)
					Me.Add(item)
				Next
			End Using

			IsReadOnly = True
			RaiseListChangedEvents = True
		End SyncLock
	End Sub

#End Region

End Class
End Namespace
