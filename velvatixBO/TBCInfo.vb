' Loads column definitions for the current business-entity code from a shared reference table,
' turns them into read-only column records, and keeps them in a process-wide cache. Each record is
' built from a reference row: its key fields give the table code and column name, and its data
' field gives the type, size, key flags, regex rule and lookup name. The list class fetches all
' records once per business-entity code and refetches when that code changes. It also keeps a
' dictionary keyed by column name for fast lookup. Records produce SQL Server column and parameter
' fragments and validate DataRow values against their regex or lookup rule.
Imports System.Linq.Expressions
Imports Csla.Data
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Text
Imports velvatix.Helper
Imports System.ComponentModel

''' <summary>
''' One column definition. Every field is kept as the trimmed text read from the reference row and
''' is converted only when a property is read.
''' </summary>
<Serializable()> _
Public Class TBCInfo
    Inherits Csla.ReadOnlyBase(Of TBCInfo)
    Implements IComparable, IInfo
#Region " Buisness Methods "

    ''' <summary>
    ''' The table code; joined with _colName it forms the "table:column" identity used by GetIdValue
    ''' and CompareTo.
    ''' </summary>
    Dim _tbdCode As String = String.Empty
    Dim _colName As String = String.Empty
    Dim _colType As String = String.Empty
    ''' <summary>
    ''' The raw size text; Size uses it only for types that have no fixed width.
    ''' </summary>
    Dim _size As String = String.Empty
    ''' <summary>
    ''' Key flags are stored as text; only "Y" in any case reads as True, so an empty or other value
    ''' means False.
    ''' </summary>
    Dim _isPk As String = String.Empty
    Dim _autoPk As String = String.Empty
    Dim _regex As String = String.Empty
    Dim _lookUp As String = String.Empty

    Public ReadOnly Property TbdCode() As String
        Get
            Return _tbdCode
        End Get
    End Property

    Public ReadOnly Property ColName() As String
        Get
            Return _colName
        End Get
    End Property

    Public ReadOnly Property ColType() As String
        Get
            Return _colType
        End Get
    End Property

    ''' <summary>
    ''' The checks run in order and the first match wins. For example, type "Stime" gives 6, while a
    ''' type such as "String" falls through to the stored size, with 50 passed to Nz as the
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property Size() As Integer
        Get
            If _colType.MatchesRegExp("integer", True) Then
                Return 10
            ElseIf _colType.MatchesRegExp("Sdate", True) Then
                Return 8
            ElseIf _colType.MatchesRegExp("Speriod", True) Then
                Return 7
            ElseIf _colType.MatchesRegExp("Stime", True) Then
                Return 6
            ElseIf _colType.MatchesRegExp("Decimal", True) Then
                Return 18
            Else
                Return Nz(_size, 50).ToInteger
            End If
        End Get
    End Property


    Public ReadOnly Property IsPk() As Boolean
        Get
            Return _isPk.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property AutoPk() As Boolean
        Get
            Return _autoPk.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property Regex() As String
        Get
            Return _regex
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property


    ''' <summary>
    ''' For example, table "ORD " and column "QTY " give "ORD:QTY"; CompareTo parses this same
    ''' shape.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _tbdCode.Trim, _colName.Trim)
    End Function


    ''' <summary>
    ''' The regex yields the text before the first colon as match 0 and the text after a colon as
    ''' match 1. For "ORD:AMT", match 0 is "ORD" and match 1 is "AMT". The table code is compared
    ''' first and the column name only breaks ties, using VB string operators, so a record "ORD:QTY"
    ''' compared with "ORD:AMT" returns 1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sTemp = IDObject.ToString
        Dim matches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(sTemp, "(?<=[\:])[^\:]*|^[^\:]*")
        sTemp = matches(0).Value.Trim
        Dim sColName As String = matches(1).Value.Trim
        If _tbdCode.Trim < sTemp Then
            Return -1
        ElseIf _tbdCode.Trim > sTemp Then
            Return 1
        Else
            If _colName.Trim < sColName Then
                Return -1
            ElseIf _colName.Trim > sColName Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Code and Description both return the column name, so the list's dictionary and TransferOut's
    ''' range work on column names, not table codes.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _colName
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _colName
        End Get
    End Property
    ''' <summary>
    ''' Clears the shared list cache, which affects every record, not just this one.
    ''' </summary>
    Public Sub InvalidateCache()
        TBCInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Valid "

    Friend Shared Function GetTBCInfo(ByVal dr As velvatix_RFMSC) As TBCInfo
        Return New TBCInfo(dr)
    End Function

    ''' <summary>
    ''' A placeholder with only the table code set; lookups return it when nothing matches, so
    ''' callers get an object rather than Nothing.
    ''' </summary>
    Friend Shared Function EmptyTBCInfo(Optional ByVal pTbdCode As String = "") As TBCInfo
        Return New TBCInfo With {._tbdCode = pTbdCode}
    End Function

    ''' <summary>
    ''' Trailing padding is trimmed from every value, so the "Y" flag checks and the table-code
    ''' comparisons are not thrown off by fixed-width storage.
    ''' </summary>
    Private Sub New(ByVal _TBC As velvatix_RFMSC)
        'Set properties of Child object 
        _tbdCode = BusinessRules.ClassSchema(Of TBC).GetSubData("_tbdCode", _TBC.KEY_FIELDS).TrimEnd()
        _colName = BusinessRules.ClassSchema(Of TBC).GetSubData("_colName", _TBC.KEY_FIELDS).TrimEnd()
        Dim fldData = _TBC.PSM_DATA.TrimEnd()
        _colType = BusinessRules.ClassSchema(Of TBC).GetSubData("_colType", fldData).TrimEnd()

        _size = BusinessRules.ClassSchema(Of TBC).GetSubData("_size", fldData).TrimEnd()
        _isPk = BusinessRules.ClassSchema(Of TBC).GetSubData("_isPk", fldData).TrimEnd()
        _autoPk = BusinessRules.ClassSchema(Of TBC).GetSubData("_autoPk", fldData).TrimEnd()
        _regex = BusinessRules.ClassSchema(Of TBC).GetSubData("_regex", fldData).TrimEnd()
        _lookUp = BusinessRules.ClassSchema(Of TBC).GetSubData("_lookUp", fldData).TrimEnd()


    End Sub

    ''' <summary>
    ''' Used by EmptyTBCInfo's object initializer.
    ''' </summary>
    Private Sub New()
        ' require use of factory method 
    End Sub


    ''' <summary>
    ''' Builds a NOT NULL column definition for a table script. Unlike GetSPVariableScript, an empty
    ''' type matches "Lookup|^$" here and becomes char(Size). For example, column QTY of type
    ''' Integer gives "[QTY] [int] NOT NULL".
    ''' </summary>
    Friend Function GetColumnScript() As String
        If _colType.MatchesRegExp("String", True) Then
            Return String.Format("[{0}] [nvarchar]({1}) NOT NULL", _colName, Size)
        ElseIf _colType.MatchesRegExp("Lookup|^$", True) Then
            Return String.Format("[{0}] [char]({1}) NOT NULL", _colName, Size)
        ElseIf _colType.MatchesRegExp("Description", True) Then
            Return String.Format("[{0}] [nvarchar]({1}) NOT NULL", _colName, Size)
        ElseIf _colType.MatchesRegExp("Text", True) Then
            Return String.Format("[{0}] ntext NOT NULL", _colName)
        ElseIf _colType.MatchesRegExp("Decimal|Numeric", True) Then
            Return String.Format("[{0}] [Decimal](18, 5) NOT NULL", _colName)
        ElseIf _colType.MatchesRegExp("Integer", True) Then
            Return String.Format("[{0}] [int] NOT NULL", _colName)
        ElseIf _colType.MatchesRegExp("Sdate|SPeriod|STime", True) Then
            Return String.Format("[{0}] [varchar](8) NOT NULL", _colName)
        ElseIf _colType.MatchesRegExp("DateTime", True) Then
            Return String.Format("[{0}] [datetime] NOT NULL", _colName)
        Else
            Return String.Format("[{0}] [nvarchar](50) NOT NULL", _colName)
        End If
    End Function

    ''' <summary>
    ''' Builds the matching stored-procedure parameter declaration. Here an empty type is grouped
    ''' with String as nvarchar(Size), and decimals are declared Numeric(18, 5).
    ''' </summary>
    Friend Function GetSPVariableScript() As String
        If _colType.MatchesRegExp("String|^$", True) Then
            Return String.Format("@{0} nvarchar({1})", _colName, Size)
        ElseIf _colType.MatchesRegExp("Lookup", True) Then
            Return String.Format("@{0} char ({1})", _colName, Size)
        ElseIf _colType.MatchesRegExp("Description", True) Then
            Return String.Format("@{0} nvarchar ({1})", _colName, Size)
        ElseIf _colType.MatchesRegExp("Text", True) Then
            Return String.Format("@{0} ntext", _colName)
        ElseIf _colType.MatchesRegExp("Decimal|Numeric", True) Then
            Return String.Format("@{0} Numeric(18, 5)", _colName)
        ElseIf _colType.MatchesRegExp("Integer", True) Then
            Return String.Format("@{0} int", _colName)
        ElseIf _colType.MatchesRegExp("Sdate|SPeriod|STime", True) Then
            Return String.Format("@{0} varchar(8)", _colName)
        Else
            Return String.Format("@{0} nvarchar(50)", _colName)
        End If
    End Function

    Friend Function GetUpdatingScript() As String
        Return String.Format("[{0}] = @{0}", _colName)
    End Function


    Friend Function GetSPValues() As String
        Return String.Format("@{0}", _colName)
    End Function

    ''' <summary>
    ''' A regex rule takes precedence; the lookup is checked only when no regex is set, and a column
    ''' with neither always passes. Failures append to msg, so one string can collect messages
    ''' across many rows and columns. rowId is zero-based and reported one higher, so rowId 0 shows
    ''' as "Row 1".
    ''' </summary>
    Public Function Validate(row As DataRow, ByRef msg As String, rowId As Integer) As Boolean
        If msg Is Nothing Then msg = String.Empty
        If row Is Nothing Then Return True
        Dim val = DNz(row.Item(ColName), String.Empty)
        If Not String.IsNullOrEmpty(Regex) Then
            'Check constraint
            If val.MatchesRegExp(Regex, True) Then
                Return True
            Else
                msg &= String.Format(SatResourceProxy.ResStr("Row {0}: Value {1} does not match rule : {2}{3}"), _
                                     rowId + 1, val, Regex, Environment.NewLine)
                Return False
            End If
        ElseIf Not String.IsNullOrEmpty(LookUp) Then
            'LookUp
            Dim params As New Csla.Validation.RuleArgs("PropName", LookUp)
            If LKUInfoList.ContainsMappedCode(val, params) Then
                Return True
            Else
                msg &= String.Format(SatResourceProxy.ResStr("Row {0}: Value {1} is not valid: {2}{3}"), _
                                      rowId + 1, val, params.Description, Environment.NewLine)
                Return False
            End If
        Else
            Return True
        End If
    End Function

#End Region

End Class

''' <summary>
''' A process-wide cache of column definitions for the current business-entity code, shared by all
''' callers through static fields.
''' </summary>
<Serializable()> _
Public Class TBCInfoList
    Inherits Csla.ReadOnlyListBase(Of TBCInfoList, TBCInfo)
    ''' <summary>
    ''' The cached full list, the column-name index, and the list that index was built from.
    ''' </summary>
    Private Shared _list As TBCInfoList
    Private Shared _tbcDic As Dictionary(Of String, TBCInfo)
    Private Shared _tbcDicList As TBCInfoList

    ''' <summary>
    ''' The business-entity code the cache was loaded for; DataPortal_Fetch also filters on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object()

    ''' <summary>
    ''' Exports each column whose column name lies in the inclusive range Code_From to Code_To. It
    ''' loads the full TBC object for each one, drops the framework state columns, and writes every
    ''' value as an XML attribute. It returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim DT = New DataTable(GetType(TBC).ToString)
        Dim DA = New Csla.Data.ObjectAdapter
        For Each Info In GetTBCInfoList()
            If Info.Code < Code_From OrElse Info.Code > Code_To Then Continue For
            DA.Fill(DT, TBC.GetBO(Info.ToString))
        Next
        Try
            DT.Columns.Remove("IsNew")
            DT.Columns.Remove("IsValid")
            DT.Columns.Remove("IsSavable")
            DT.Columns.Remove("IsDeleted")
            DT.Columns.Remove("IsDirty")
            DT.Columns.Remove("BrokenRulesCollection")

        Catch ex As Exception

        End Try
        For Each c As DataColumn In DT.Columns
            ' Attribute mapping writes each row as one element with its values as attributes
            ' rather than child elements.
            c.ColumnMapping = MappingType.Attribute
        Next
        DT.WriteXml(FileName)
        Return DT.Rows.Count
    End Function
    ''' <summary>
    ''' Clears the cache first, so the report always reflects a fresh fetch. The result is one
    ''' DataTable shredded from the records.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim Items = GetTBCInfoList().ToList
        Dim DataShredder As New ObjectShredder(Of TBCInfo)
        Dim DTs As New List(Of DataTable)
        DTs.Add(DataShredder.Shred(Items, Nothing, LoadOption.OverwriteChanges))
        Return DTs
    End Function

    ''' <summary>
    ''' Carries no values; the filter comes from the shared _DTB.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' The data portal also creates instances through this constructor, so a change of
    ''' business-entity code clears the cache and updates _DTB before DataPortal_Fetch reads it.
    ''' </summary>
    Private Sub New()
        'require use of factory method 
        If _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then InvalidateCache()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' The argument is looked up as a column name in the dictionary. When nothing matches, the
    ''' result is a placeholder whose table code holds the argument.
    ''' </summary>
    Public Shared Function GetTBCInfo(ByVal pTbdCode As String) As TBCInfo
        Dim nf As TBCInfo = TBCInfo.EmptyTBCInfo(pTbdCode)
        ContainsCode(pTbdCode, nf)
        Return nf
    End Function

    Public Shared Function GetDescription(ByVal pTbdCode As String) As String
        Return GetTBCInfo(pTbdCode).Description
    End Function

    ''' <summary>
    ''' The match is an exact, case-sensitive comparison of trimmed table codes. The new list is
    ''' briefly made writable with change events muted, then locked again.
    ''' </summary>
    Public Shared Function GetTBCInfoListByTableCode(ByVal TableCode As String) As TBCInfoList
        If _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then InvalidateCache()
        Dim retList = New TBCInfoList
        retList.RaiseListChangedEvents = False
        retList.IsReadOnly = False
        For Each info As TBCInfo In GetTBCInfoList()
            If info.TbdCode.Trim.Equals(TableCode.Trim) Then retList.Add(info)
        Next
        retList.IsReadOnly = True
        retList.RaiseListChangedEvents = True
        Return retList
    End Function

    Public Shared Function EmptyTBCInfoList() As TBCInfoList
        Return New TBCInfoList
    End Function

    ''' <summary>
    ''' Refetches when nothing is cached or the business-entity code has changed since the last
    ''' load, recording the new code before the fetch uses it.
    ''' </summary>
    Public Shared Function GetTBCInfoList() As TBCInfoList
        If _list Is Nothing Or (_DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode()) Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
            _list = Csla.DataPortal.Fetch(Of TBCInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Leaving _tbcDicList set is harmless, because GetTBCDic rebuilds whenever _tbcDic is Nothing.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _tbcDic = Nothing
    End Sub

    ''' <summary>
    ''' RetInfo is assigned on every path, to the placeholder first. The key match is exact and
    ''' case-sensitive, so "qty" does not find "QTY".
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pTbdCode As String, Optional ByRef RetInfo As TBCInfo = Nothing) As Boolean
        RetInfo = TBCInfo.EmptyTBCInfo(pTbdCode)
        If Not GetTBCDic.ContainsKey(pTbdCode) Then
            Return False
        Else
            RetInfo = GetTBCDic()(pTbdCode)
            Return True
        End If
    End Function

    ''' <summary>
    ''' A linear scan that compares each record's "table:column" identity with ID, for example
    ''' "ORD:QTY".
    ''' </summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As TBCInfo = Nothing) As Boolean
        Dim nf = TBCInfo.EmptyTBCInfo("")
        Dim info = (From p In GetTBCInfoList() _
                    Where p.CompareTo(ID) = 0 _
                    Select p).FirstOrDefault()
        If info IsNot Nothing Then
            RetInfo = info
            Return True
        End If
        RetInfo = nf
        Return False
    End Function

    ''' <summary>
    ''' A validation rule that reads the named property through late binding. An empty value passes;
    ''' otherwise the value must be a known column name, or e.Description gets the "no such item"
    ''' message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim var As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(var) Then Return True
        If ContainsCode(var) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("TBC"), var)
        Return False
    End Function


    ''' <summary>
    ''' Runs under the shared lock and loads only reference rows for the cached business-entity code
    ''' whose table marker is "TBC", building one record per row.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        SyncLock _lockObj
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim qResult = From _TBC In ctx.DataContext.velvatix_RFMSCs _
                                    Where _TBC.VELVATIX_DB = _DTB AndAlso _TBC.VELVATIX_TB = "TBC"
                Dim inf As TBCInfo
                For Each pd As velvatix_RFMSC In qResult
                    inf = TBCInfo.GetTBCInfo(pd)
                    Me.Add(inf)
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End SyncLock
    End Sub

    Private Shared Function GetTBCDic() As Dictionary(Of String, TBCInfo)
        ' The dictionary is rebuilt whenever the list it was built from is replaced, so it never
        ' serves another entity's columns.
        Dim list As TBCInfoList = GetTBCInfoList()
        If _tbcDic Is Nothing OrElse _tbcDicList IsNot list Then
            _tbcDic = New Dictionary(Of String, TBCInfo)
            For Each info As TBCInfo In list
                ' The key is the column name alone. When two tables share a column name, the first
                ' one read is kept.
                If Not _tbcDic.ContainsKey(info.Code) Then _tbcDic.Add(info.Code, info)
            Next
            _tbcDicList = list
        End If
        Return _tbcDic
    End Function


End Class
