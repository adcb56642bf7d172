' Defines an editable stock-count header (PCH) and a read-only summary of it (PCHInfo), both
' persisted through CSLA data portal methods. A header keeps its selection criteria as XML in
' _pcCriteria; MyQD lazily parses that into a QD query object, and Save serialises the QD back
' into the same string before writing. GetDataTable and MyReportDataSet turn the header's QD and
' its stored rows into DataTables for extraction and reporting. _DTB is appended to table and
' stored procedure names and _SITE filters rows, so both must be set before any data portal call.
' Saving, deleting and server-side portal completion all clear the PCHInfoList cache so that lists
' reread the headers.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Csla
Imports System.Xml.Linq
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.SQLBuilder
Imports System.Data

Namespace PI
<Serializable()> _
Partial Public Class PCH
    Inherits BusinessBase(Of PCH)
    Implements IGenPartObject
    Implements IComparable
#Region " Business Methods "

    Private _DTB As String
    Private _SITE As String
    Private _pcNo As Integer
    Private _periodExtracted As SmartPeriod
    Private _pcCode As String
    Private _pcSeq As String
    Private _operatorId As String
    Private _pcDate As velvatix.Helper.SmartDate
    Private _endDate As velvatix.Helper.SmartDate
    Private _notes As String
    Private _pcCriteria As String
    ''' <summary>
    ''' Cached QD parsed from _pcCriteria; Nothing means it must be rebuilt on the next MyQD access.
    ''' </summary>
    Private _Qd As QD

#Region "Properties"
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PcNo() As Integer
        Get
            Return _pcNo
        End Get
    End Property

    ''' <summary>
    ''' Returns the period as text from SmartPeriod; PCHInfo formats the same field as "yyyy-ppp".
    ''' </summary>
    Public ReadOnly Property PeriodExtracted() As String
        Get
            Return _periodExtracted.Text
        End Get
    End Property

    Public ReadOnly Property PcCode() As String
        Get
            Return _pcCode
        End Get
    End Property
    ''' <summary>
    ''' Looks up the count definition for this header's code each time it is called; nothing is
    ''' cached here.
    ''' </summary>
    Public Function PcCodeInfo() As PCDInfo
        Return PCDInfoList.GetPCDInfo(_pcCode)
    End Function

    Public ReadOnly Property OperatorId() As String
        Get
            Return _operatorId
        End Get
    End Property

    ''' <summary>
    ''' The setter compares against the stored SmartDate, assigns the text and raises change
    ''' notification only when the value differs, so reassigning the same date leaves the object
    ''' clean.
    ''' </summary>
    Public Property PcDate() As String
        Get
            Return _pcDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PcDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _pcDate.Equals(Value) Then
                _pcDate.Text = Value
                PropertyHasChanged("PcDate")
            End If
        End Set
    End Property

    Public Property EndDate() As String
        Get
            Return _endDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EndDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _endDate.Equals(Value) Then
                _endDate.Text = Value
                PropertyHasChanged("EndDate")
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Notes", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _notes.Equals(Value) Then
                _notes = Value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters there is no CanWriteProperty check. Changing the criteria drops the
    ''' cached QD so that MyQD reparses the new XML on its next read.
    ''' </summary>
    Public Property PcCriteria() As String
        Get
            Return _pcCriteria
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _pcCriteria.Equals(Value) Then
                _pcCriteria = Value
                _Qd = Nothing
                PropertyHasChanged("PcCriteria")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parses _pcCriteria once and caches the result. Any exception (empty or malformed XML, or a
    ''' failure in QD.GetQD) falls back to a blank QD that selects every field. Every read, cached
    ''' or not, overwrites AnalQ0 and Descriptn, so callers cannot keep other values in those two
    ''' members.
    ''' </summary>
    Public ReadOnly Property MyQD() As QD
        Get
            If _Qd Is Nothing Then
                Try
                    Dim xx = XElement.Parse(_pcCriteria)
                    _Qd = QD.GetQD(xx)
                Catch ex As Exception
                    _Qd = BlankQD()
                    _Qd.Descriptn = _pcCode
                End Try
            End If
            _Qd.AnalQ0 = "_ME"  ' Force mainline from standard input file
            _Qd.Descriptn = _pcCode  ' description must be PCode to avoid confusion
            Return _Qd
        End Get
    End Property

    ''' <summary>
    ''' Builds the fallback QD used when the stored criteria cannot be parsed: "_ME" as the main
    ''' source, the count code as its description, and "*" as the only selected field.
    ''' </summary>
    Private Function BlankQD() As QD
        Dim QD1 = QD.BlankQD(_pcCode)
        QD1.Descriptn = _pcCode
        QD1.AnalQ0 = "_ME"  ' Force mainline from standard input file
        QD1.AddSelectedField("*")
        Return QD1
    End Function

    ''' <summary>
    ''' Clears whatever the QD selected and replaces it with a fixed column list: location, item,
    ''' item details, bin and the ten analysis codes. It ends with four SUM fields aliased QTY, STD,
    ''' LAT and AVE, so the rows come out grouped by the non-aggregated columns.
    ''' </summary>
    Public Shared Sub DecorateSourceData(ByRef pQD As QD)
        pQD.Selected.Clear()
        pQD.AddSelectedField("_ME\LOCATION")
        pQD.AddSelectedField("_ME\ITEM_CODE")
        pQD.AddSelectedField("_ME\IR\DESCRIPTN")
        pQD.AddSelectedField("_ME\IR\UNIT_STOCK")
        pQD.AddSelectedField("_ME\IR\COMMENTS")
        pQD.AddSelectedField("_ME\IB\BIN_NAME")
        pQD.AddSelectedField("_ME\IR\ANAL_I0")
        pQD.AddSelectedField("_ME\IR\ANAL_I1")
        pQD.AddSelectedField("_ME\IR\ANAL_I2")
        pQD.AddSelectedField("_ME\IR\ANAL_I3")
        pQD.AddSelectedField("_ME\IR\ANAL_I4")
        pQD.AddSelectedField("_ME\IR\ANAL_I5")
        pQD.AddSelectedField("_ME\IR\ANAL_I6")
        pQD.AddSelectedField("_ME\IR\ANAL_I7")
        pQD.AddSelectedField("_ME\IR\ANAL_I8")
        pQD.AddSelectedField("_ME\IR\ANAL_I9")
        pQD.AddSelectedField(New Field("SUM", "_ME\QUANTITY", "QTY", "N", False))
        pQD.AddSelectedField(New Field("SUM", "_ME\STD_VALUE", "STD", "N", False))
        pQD.AddSelectedField(New Field("SUM", "_ME\LAT_VALUE", "LAT", "N", False))
        pQD.AddSelectedField(New Field("SUM", "_ME\AVE_VALUE", "AVE", "N", False))
    End Sub

    ''' <summary>
    ''' Works on a clone so that the replacement column list from DecorateSourceData does not alter
    ''' the cached QD or mark it dirty.
    ''' </summary>
    Public Function GetDataTable() As DataTable
        Dim myQD1 = MyQD.Clone

        DecorateSourceData(myQD1)
        Dim mySql = myQD1.BuildSQL()
        Return SQLCommander.Extract(mySql, , 0)
    End Function
#End Region
#Region "Base Overrides"
    Protected Overrides Function GetIdValue() As Object
        Return _pcNo
    End Function
    ''' <summary>
    ''' Compares by count number. The argument is turned into a string, trimmed and converted with
    ''' CInt, with Nz supplying 0 as its fallback. For example, with _pcNo = 10 and an argument of "
    ''' 12 ", nID is 12 and the result is -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID = IDObject.ToString
        Dim nID = CInt(Nz(ID.Trim, 0))
        If _pcNo < nID Then
            Return -1
        ElseIf _pcNo > nID Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Reading this forces MyQD to be built, so checking dirtiness can parse the criteria XML.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse MyQD.IsDirty
        End Get
    End Property
    ''' <summary>
    ''' The object is valid only when the CSLA rules pass and the QD reports that it can produce
    ''' SQL.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso MyQD.IsValidForSQL
        End Get
    End Property
#End Region ' Base Overrides
#Region "Validation Rules & Shared Common Rules"
    Private Sub AddSharedCommonRules()
    End Sub
    ''' <summary>
    ''' Builds rules from the ClassSchema field list. Each field can get a required-string rule at
    ''' priority 0, a regex rule at priority 1 when it has a pattern, and a live-code lookup at
    ''' priority 2 when its name is in CATMAPInfoList. The CSLA base rules are added afterwards.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        Dim myFieldList = ClassSchema(Of PCH)._fieldList

        For Each field As ClassField In myFieldList
            If field.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(field.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub
#End Region


#End Region
#Region " Factory Methods "
    Public Shared Function BlankPCH() As PCH
        Return New PCH()
    End Function
    ''' <summary>
    ''' The data portal create step sets the code and sets the number to 0. The criteria are then
    ''' copied from the count definition's template by writing _pcCriteria directly, which skips
    ''' PropertyHasChanged and leaves _Qd unset so that the first MyQD read parses the template.
    ''' </summary>
    Public Shared Function NewPCH(ByVal pPcCode As String) As PCH
        Dim PCH1 = DataPortal.Create(Of PCH)(New Criteria(pPcCode))
        PCH1._pcCriteria = PCD.GetPCD(PCH1._pcCode).PcCriteria
        Return PCH1
    End Function
    Public Shared Function NewBO(ByVal pPcCode As String) As PCH
        Return NewPCH(pPcCode)
    End Function
    Public Shared Function GetPCH(ByVal pPcNo As Integer) As PCH
        Return DataPortal.Fetch(Of PCH)(New Criteria(pPcNo))
    End Function
    ''' <summary>
    ''' CInt throws on an ID that is not numeric. Only surrounding spaces are tolerated.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As PCH
        Dim pPcNo = CInt(ID.Trim)
        Return GetPCH(pPcNo)
    End Function
    ''' <summary>
    ''' The integer goes into Criteria's string constructor through the implicit conversion allowed
    ''' by Option Strict Off.
    ''' </summary>
    Public Shared Sub DeletePCH(ByVal pPcNo As Integer)
        DataPortal.Delete(New Criteria(pPcNo))
    End Sub
#End Region
#Region "Save"

    ''' <summary>
    ''' First replaces the cached QD with a clone under this code and stamps the description. Only
    ''' then are dirtiness and validity checked, and after that the QD is written back to
    ''' _pcCriteria as XML, so the stored criteria always match the QD that was checked. The cache
    ''' is cleared before the base Save runs.
    ''' </summary>
    Public Overrides Function Save() As PCH
        _Qd = MyQD.CloneQD(PcCode)     'Enforce consistency
        _Qd.Descriptn = _pcCode 'Force PcCode into description so that old name can be preserved
        If Not IsDirty Then
            Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
        ElseIf Not IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("PCH")))
        Else
            ' Going through MyQD here reapplies the "_ME" source and the code description before
            ' serialisation.
            _pcCriteria = MyQD.ToXElement.ToString
            ApplyEdit()
            PCHInfoList.InvalidateCache() ' must be cleared ALWAYS
            Return MyBase.Save()
        End If
    End Function

    ''' <summary>
    ''' Produces a copy through CSLA's Clone and marks it new, so the next Save inserts rather than
    ''' updates. DataPortal_Insert then assigns a fresh number with GetNextPcNo, replacing the ID
    ''' given here.
    ''' </summary>
    Public Function ClonePCH(ByVal ID As String) As PCH
        Dim PCH = MyBase.Clone
        Dim nID = CInt(Nz(ID.Trim, 0))
        PCH._pcNo = nID
        PCH.MarkNew()
        PCH.ApplyEdit()
        Return PCH
    End Function

#End Region

#Region "Flexcel Reports"

    ''' <summary>
    ''' Builds the report's tables in a fixed order: "header" from SMPCHDR, "data" from SMPCDET
    ''' sorted by LINE_NO, a parameters table derived from the header's QD, and then the
    ''' count-definition tables. The table name suffix comes from the current context's
    ''' CurrentBECode and the site from MySite.
    ''' </summary>
    Public Shared Function MyReportDataSet(ByVal pPcNo As Integer) As List(Of DataTable)

        Dim ReportSet As New List(Of DataTable)
        Dim mySql1 As String

        ' The SQL is built by placing text and values in an XElement and reading Value, which
        ' joins them as plain text, so pPcNo is inserted as its decimal digits.
        mySql1 = New XElement("script", _
                        "SELECT * FROM SMPCHDR", _
                        Context.velvatixContext.CurrentBECode, _
                        " WHERE SITE='", Context.velvatixContext.MySite, _
                        "' AND PC_NO=", pPcNo).Value.Trim

        Dim dtHeader = SQLCommander.Extract(mySql1)
        dtHeader.TableName = "header"
        ReportSet.Add(dtHeader)

        mySql1 = New XElement("script", _
                        "SELECT * FROM SMPCDET", _
                        Context.velvatixContext.CurrentBECode, _
                        " 
                WHERE SITE='", Context.velvatixContext.MySite, _
                        "' AND PC_NO=", pPcNo, _
                        "
                ORDER BY [LINE_NO]
            ").Value.Trim

        Dim dtData = SQLCommander.Extract(mySql1)
        dtData.TableName = "data"
        ReportSet.Add(dtData)

        ' The header is fetched again through the data portal so that its QD can be turned into
        ' report parameters.
        Dim PCH1 = PCH.GetPCH(pPcNo)

        Dim dtI0 = FlexelReporter.QD2Parameters(PCH1.MyQD)
        ReportSet.Add(dtI0)

        ReportSet.AddRange(PCDInfoList.GetMyReportDataset)

        Return ReportSet
    End Function

#End Region

#Region " Server-side DataAccess "
    ''' <summary>
    ''' A single string field carries either a count code (create) or a count number converted to
    ''' text (fetch and delete).
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _pcCode As String = String.Empty
        Public Sub New(ByVal pPcCode As String)
            _pcCode = pPcCode
        End Sub
    End Class

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _pcNo = 0
        _pcCode = criteria._pcCode
        Me.ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Reads SMPCHDR with the _DTB suffix, matching PC_NO against the criteria text. A Nothing site
    ''' is sent as an empty string.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandText = New XElement("Script", _
                    "SELECT * FROM SMPCHDR", _DTB, _
                    " WHERE PC_NO=@PC_NO", _
                    " AND SITE=@SITE").Value.Trim
                    .Parameters.AddWithValue("@PC_NO", criteria._pcCode)
                    .Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    Using dr As New SafeDataReader(.ExecuteReader)
                        FetchObject(dr)
                    End Using
                End With
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Uses only the first row and throws KeyNotFoundException when there is none. String columns
    ''' are right-trimmed. The two date columns are read as integers and given to SmartDate.Text
    ''' through implicit conversion.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        If Not dr.Read() Then Throw New KeyNotFoundException("Count header not found")
        _pcNo = dr.GetInt32("PC_NO")
        _periodExtracted.Text = dr.GetString("PERIOD_EXTRACTED").TrimEnd
        _pcCode = dr.GetString("PC_CODE").TrimEnd
        _pcSeq = dr.GetString("PC_SEQ").TrimEnd
        _operatorId = dr.GetString("OPERATOR_ID").TrimEnd
        _pcDate.Text = dr.GetInt32("PC_DATE")
        _endDate.Text = dr.GetInt32("END_DATE")
        _pcCriteria = dr.GetString("PC_CRITERIA").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
    End Sub
    ''' <summary>
    ''' Assigns the new count number before building the command, because AddInsertParameters sends
    ''' _pcNo. Insert and update call the same stored procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ConnectionManager.GetManager
            GetNextPcNo(ctx.Connection)
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandType = CommandType.StoredProcedure
                    ' For example, _DTB = "ABC" gives "velvatix_PCHABC_InsertUpdate".
                    .CommandText = "velvatix_PCH{XXX}_InsertUpdate".Replace("{XXX}", _DTB)
                    AddInsertParameters(cm)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Takes the larger of the header and detail maxima for the site, plus one, so the new number
    ''' is unused in either table. For example, a header maximum of 41 and a detail maximum of 45
    ''' give h = 42 and d = 46, so _pcNo = 46. The connection argument is not used; the queries go
    ''' through SQLCommander.
    ''' </summary>
    Private Sub GetNextPcNo(ByVal cn As SqlClient.SqlConnection)
        Dim mySql1 = New XElement("Script", "SELECT MAX(PC_NO) FROM SMPCHDR", _DTB, " WHERE SITE='", _SITE, "'").Value.Trim
        Dim h = SQLCommander.GetScalarInteger(mySql1) + 1
        Dim mySql2 = New XElement("Script", "SELECT MAX(PC_NO) FROM SMPCDET", _DTB, " WHERE SITE='", _SITE, "'").Value.Trim
        Dim d = SQLCommander.GetScalarInteger(mySql2) + 1
        _pcNo = Math.Max(h, d)
    End Sub
    ''' <summary>
    ''' Strings are trimmed and dates and period are sent as DBValue. Update uses the same list, so
    ''' the stored procedure receives the full row every time.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@PC_NO", _pcNo)
        cm.Parameters.AddWithValue("@PERIOD_EXTRACTED", _periodExtracted.DBValue)
        cm.Parameters.AddWithValue("@PC_CODE", _pcCode.Trim)
        cm.Parameters.AddWithValue("@PC_SEQ", _pcSeq.Trim)
        cm.Parameters.AddWithValue("@OPERATOR_ID", _operatorId.Trim)
        cm.Parameters.AddWithValue("@PC_DATE", _pcDate.DBValue)
        cm.Parameters.AddWithValue("@END_DATE", _endDate.DBValue)
        cm.Parameters.AddWithValue("@PC_CRITERIA", _pcCriteria.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)

    End Sub
    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "velvatix_PCH{XXX}_InsertUpdate".Replace("{XXX}", _DTB)
                    AddInsertParameters(cm)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Does nothing when the object is unchanged or has never been saved. Otherwise it deletes by
    ''' its own number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        If Not IsDirty Then Exit Sub
        If IsNew Then Exit Sub
        DataPortal_Delete(New Criteria(_pcNo))
    End Sub
    ''' <summary>
    ''' Only the SMPCHDR row for this site and number is deleted. The object is then marked new, so
    ''' a later Save would insert it again.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        'Supporting data has to be done on its own
        Using ctx = ConnectionManager.GetManager
            Dim myScript = New XElement("Script", _
                    "DELETE SMPCHDR", _DTB, _
                    " WHERE PC_NO=@PC_NO", _
                    " AND SITE=@SITE") _
            .Value
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandText = myScript.Trim
                    .Parameters.AddWithValue("@PC_NO", criteria._pcCode)
                    .Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    .ExecuteNonQuery()
                End With
            End Using
            MarkNew()
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data portal operation. The cache is cleared only when running on the
    ''' server, because Save has already cleared the client-side copy.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        '^^ Delete cache on Server Side after Saving
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PCHInfoList.InvalidateCache()
        End If
    End Sub
#End Region
#Region "Exists, ExistsLike" ' SLOW AND DIRTY BUT SIMPLE
    ''' <summary>
    ''' Converts the text with ToInteger and checks the cached PCHInfoList, without querying the
    ''' database.
    ''' </summary>
    Public Shared Function Exists(ByVal pPcNo As String) As Boolean

        Dim xPcNo = pPcNo.ToInteger

        Return PCHInfoList.ContainsCode(xPcNo)
    End Function
#End Region

#Region "KeyDuplicated"
    ''' <summary>
    ''' Counts SMPCHDR rows with this number. No SITE filter is applied, so a match at any site
    ''' counts as a duplicate.
    ''' </summary>
    Shared Function KeyDuplicated(ByVal pPcNo As Integer) As Boolean

        Dim mySql1 = New XElement("Script", _
                            "SELECT COUNT(PC_NO) FROM SMPCHDR", Context.velvatixContext.CurrentBECode, _
                            " WHERE PC_NO=", pPcNo).Value.Trim

        Dim nCount As Integer = SQLCommander.GetScalarInteger(mySql1)
        Return nCount > 0 ' Duplicated

    End Function
#End Region

#Region "IsClosed"
    ''' <summary>
    ''' A count is treated as closed as soon as any of its detail rows at the current site has
    ''' STATUS '8'.
    ''' </summary>
    Shared Function IsClosed(ByVal pPcNo As Integer) As Boolean

        Dim mySql1 = New XElement("Script", _
                      "
                              SELECT count(*) FROM SMPCDET", Context.velvatixContext.CurrentBECode, _
                              " 
                              WHERE [SITE]='", Context.velvatixContext.MySite, _
                            "' AND [PC_NO]=", pPcNo, " AND STATUS = '", 8, "'
                          ").Value

        Dim nCount As Integer = SQLCommander.GetScalarInteger(mySql1)
        Return nCount > 0

    End Function
#End Region


#Region "IGenPartObject"

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePCH(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

#End Region

#Region "True myXXX fn"
    ''' <summary>
    ''' The command names are returned in this order, with "|" as its own entry.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return {"Create", "Amend", "|", "Preview", "GenerateList"}
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(PCH).ToString
    End Function

    ''' <summary>
    ''' Leaf is applied to the full type name returned by myFullName.
    ''' </summary>
    Public Function myName() As String Implements IGenPartObject.myName
        Return Leaf(GetType(PCH).ToString)
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return PCHInfoList.GetPCHInfoList
    End Function

#End Region
End Class

<System.Serializable()> _
Partial Public Class PCHInfo
    Inherits ReadOnlyBase(Of PCHInfo)
    Implements IComparable
    Implements IInfo

#Region "Business Methods (not mutable)"
    ''' <summary>
    ''' Holds the same fields as PCH but read-only, and formats dates and period for display instead
    ''' of returning the raw SmartDate text.
    ''' </summary>
    Private _pcNo As Integer
    Public ReadOnly Property PcNo() As Integer
        Get
            Return _pcNo
        End Get
    End Property
    Private _periodExtracted As SmartPeriod
    Public ReadOnly Property PeriodExtracted() As String
        Get
            Return _periodExtracted.ToString("yyyy-ppp")
        End Get
    End Property
    Private _pcCode As String
    Public ReadOnly Property PcCode() As String
        Get
            Return _pcCode
        End Get
    End Property
    Private _pcSeq As String
    Public ReadOnly Property PcSeq() As String
        Get
            Return _pcSeq
        End Get
    End Property
    Private _operatorId As String
    Public ReadOnly Property OperatorId() As String
        Get
            Return _operatorId
        End Get
    End Property
    Private _pcDate As velvatix.Helper.SmartDate
    Public ReadOnly Property PcDate() As String
        Get
            ' Always formats the date, even when the SmartDate is empty. EndDate, by contrast,
            ' returns an empty string in that case.
            Return String.Format("{0:yyyy-MM-dd}", _pcDate.Date)
        End Get
    End Property
    Private _endDate As velvatix.Helper.SmartDate
    Public ReadOnly Property EndDate() As String
        Get
            If _endDate.IsEmpty Then
                Return String.Empty
            Else
                Return String.Format("{0:yyyy-MM-dd}", _endDate.Date)
            End If
        End Get
    End Property
    Private _notes As String
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Private _pcCriteria As String
    Public ReadOnly Property PcCriteria() As String
        Get
            Return _pcCriteria
        End Get
    End Property

#End Region ' Properties
#Region "Base Overrides"
    Protected Overrides Function GetIdValue() As Object
        Return _pcNo
    End Function

    ''' <summary>
    ''' Follows the same number-based comparison as PCH.CompareTo, so headers and their summaries
    ''' sort alike.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID = IDObject.ToString
        Dim nID = CInt(Nz(ID.Trim, 0))
        If _pcNo < nID Then
            Return -1
        ElseIf _pcNo > nID Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region ' Base Overrides

    ''' <summary>
    ''' Returns the integer count number, converted to text by implicit conversion.
    ''' </summary>
    ReadOnly Property Code As String Implements IInfo.Code
        Get
            Return _pcNo
        End Get
    End Property

    ReadOnly Property LookUp As String Implements IInfo.LookUp
        Get
            Return _pcCode
        End Get
    End Property

    ReadOnly Property Description As String Implements IInfo.Description
        Get
            ' Looks up the count definition's description on every read.
            Return PCDInfoList.GetPCDInfo(_pcCode).Descriptn
        End Get
    End Property

    Public Sub InvalidateCache()
        PCHInfoList.InvalidateCache()
    End Sub
#Region " Constructors "
    Friend Shared Function GetPCHInfo(ByVal dr As SafeDataReader) As PCHInfo
        Return New PCHInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder whose other fields stay unset. Its number defaults to -1 when none is
    ''' passed.
    ''' </summary>
    Friend Shared Function EmptyPCHInfo(Optional ByVal pPcNo As Integer = -1) As PCHInfo
        Dim PCHInfo1 = New PCHInfo
        With PCHInfo1
            ._pcNo = pPcNo
        End With
        Return PCHInfo1
    End Function
#End Region
End Class
End Namespace
