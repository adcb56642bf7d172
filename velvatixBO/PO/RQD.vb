' Holds one quotation detail line in memory, loads it by LINE_NO with a SELECT and writes it back
' through a single InsertUpdate stored procedure, with CSLA's DataPortal routing the factory calls
' to the DataPortal_ methods below. Property setters turn Nothing into an empty string, skip
' unchanged values and call PropertyHasChanged. After deserialization, Prd_PropertyChanged listens
' for those changes and recomputes the related quantity, price, amount and rate fields. Insert
' assigns the key itself as one more than the largest stored LINE_NO, inside a shared lock. Save
' and server-side portal calls clear the RQDInfoList cache so that read-only lists reload.
Imports velvatix.Helper
Imports Csla.Validation
Imports Csla
Imports velvatix.Helper.Action
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.Context
Imports velvatix.BO.LA
Imports System.ComponentModel
Namespace PO
''' <summary>
''' One line of a purchasing request for quotation, keyed by LINE_NO. Amounts are recalculated from
''' one another as fields change, and the line is read and written through the velvatix_PR_RFQDET
''' table and its InsertUpdate procedure.
''' </summary>
<Serializable()> Partial Public Class RQD : Inherits BusinessBase(Of RQD) : Implements IGenPartObject, IComparable
    Implements ICurrencyConvertable
    ''' <summary>
    ''' Shared by every instance in the process, so two inserts in the same process cannot
    ''' interleave between reading MAX(LINE_NO) and running the insert procedure.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

    ''' <summary>
    ''' The arguments mark LineNo for data-binding designers as the primary key and as not an
    ''' identity column.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            ' There is no setter; the key is assigned only by DataPortal_Create, FetchObject,
            ' DataPortal_Insert and CloneRQD.
            Return _lineNo
        End Get
    End Property

    ''' <summary>
    ''' Appended as a suffix to the table name in the fetch, insert and delete SQL and to the stored
    ''' procedure name, so it must match across all of them.
    ''' </summary>
    Private _DTB As String

    Private _lineNo As Integer

    Public Property RfqNo() As String
        Get
            Return _rfqNo
        End Get
        Set(ByVal Value As String)
            ' Passing True makes CSLA throw a security exception when the current user may not
            ' write this property, instead of returning False.
            CanWriteProperty("RfqNo", True)
            ' Normalising Nothing to empty keeps the Equals call below and the Trim calls in
            ' AddInsertParameters from meeting a null reference.
            If Value Is Nothing Then Value = String.Empty
            ' Skipping equal values avoids PropertyHasChanged, which would mark the object dirty,
            ' re-run this property's rules and raise PropertyChanged for no change.
            If Not _rfqNo.Equals(Value) Then
                _rfqNo = Value
                PropertyHasChanged("RfqNo")
            End If
        End Set
    End Property

    Public Property ItemNo() As String
        Get
            Return _itemNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemNo.Equals(Value) Then
                _itemNo = Value
                PropertyHasChanged("ItemNo")
            End If
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCode.Equals(Value) Then
                _itemCode = Value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    Public Property PartNo() As String
        Get
            Return _partNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PartNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _partNo.Equals(Value) Then
                _partNo = Value
                PropertyHasChanged("PartNo")
            End If
        End Set
    End Property

    Public Property ItemDesc() As String
        Get
            Return _itemDesc
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemDesc", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemDesc.Equals(Value) Then
                _itemDesc = Value
                PropertyHasChanged("ItemDesc")
            End If
        End Set
    End Property

    Public Property ItemNotes() As String
        Get
            Return _itemNotes
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemNotes", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemNotes.Equals(Value) Then
                _itemNotes = Value
                PropertyHasChanged("ItemNotes")
            End If
        End Set
    End Property

    Public Property Quantity() As String
        Get
            ' Returns the text form of the SmartFloat; arithmetic in Prd_PropertyChanged uses its
            ' Float form and the database write uses DBValue.
            Return _quantity.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Quantity", True)
            If Not _quantity.Equals(Value) Then
                ' Setting the text raises a Quantity change, which makes Prd_PropertyChanged
                ' recompute TxnAmount and Amount.
                _quantity.Text = Value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Public Property PrUnit() As String
        Get
            Return _prUnit
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PrUnit", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prUnit.Equals(Value) Then
                _prUnit = Value
                PropertyHasChanged("PrUnit")
            End If
        End Set
    End Property

    Public Property UnitPrice() As String
        Get
            Return _unitPrice.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("UnitPrice", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _unitPrice.Equals(Value) Then
                _unitPrice.Text = Value
                PropertyHasChanged("UnitPrice")
            End If
        End Set
    End Property

    Public Property TxnAmount() As String
        Get
            Return _txnAmount.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TxnAmount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _txnAmount.Equals(Value) Then
                _txnAmount.Text = Value
                PropertyHasChanged("TxnAmount")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _convCode.Equals(Value) Then
                _convCode = Value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Public Property ConvRate() As Decimal
        Get
            ' Unlike the amount fields, the rate is a plain Decimal that is read and written
            ' directly.
            Return _convRate
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("ConvRate", True)
            If Not _convRate.Equals(Value) Then
                _convRate = Value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    Public Property Amount() As String
        Get
            Return _amount.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Amount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                _amount.Text = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    Public Property Val0() As String
        Get
            Return _val0.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val0.Equals(Value) Then
                _val0.Text = Value
                PropertyHasChanged("Val0")
            End If
        End Set
    End Property

    Public Property Val1() As String
        Get
            Return _val1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val1.Equals(Value) Then
                _val1.Text = Value
                PropertyHasChanged("Val1")
            End If
        End Set
    End Property

    Public Property Val2() As String
        Get
            Return _val2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val2.Equals(Value) Then
                _val2.Text = Value
                PropertyHasChanged("Val2")
            End If
        End Set
    End Property

    Public Property Val3() As String
        Get
            Return _val3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val3.Equals(Value) Then
                _val3.Text = Value
                PropertyHasChanged("Val3")
            End If
        End Set
    End Property

    Public Property Val4() As String
        Get
            Return _val4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val4.Equals(Value) Then
                _val4.Text = Value
                PropertyHasChanged("Val4")
            End If
        End Set
    End Property

    Public Property Val5() As String
        Get
            Return _val5.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val5.Equals(Value) Then
                _val5.Text = Value
                PropertyHasChanged("Val5")
            End If
        End Set
    End Property

    Public Property Val6() As String
        Get
            Return _val6.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val6.Equals(Value) Then
                _val6.Text = Value
                PropertyHasChanged("Val6")
            End If
        End Set
    End Property

    Public Property Val7() As String
        Get
            Return _val7.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val7.Equals(Value) Then
                _val7.Text = Value
                PropertyHasChanged("Val7")
            End If
        End Set
    End Property

    Public Property Val8() As String
        Get
            Return _val8.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val8.Equals(Value) Then
                _val8.Text = Value
                PropertyHasChanged("Val8")
            End If
        End Set
    End Property

    Public Property Val9() As String
        Get
            Return _val9.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Val9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _val9.Equals(Value) Then
                _val9.Text = Value
                PropertyHasChanged("Val9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled only by FetchObject; each insert or update stamps the row with today's date and the
    ''' current user, whatever values were loaded here.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

#Region " Field Definition "
    Private _rfqNo As String
    Private _itemNo As String
    Private _itemCode As String
    Private _partNo As String
    Private _itemDesc As String
    Private _itemNotes As String
    ''' <summary>
    ''' Numeric columns are held as SmartFloat and exposed as strings; the same object serves text
    ''' binding (.Text), calculation (.Float) and persistence (.DBValue).
    ''' </summary>
    Private _quantity As SmartFloat
    Private _prUnit As String
    Private _unitPrice As SmartFloat
    Private _txnAmount As SmartFloat
    Private _convCode As String
    Private _convRate As Decimal
    Private _amount As SmartFloat
    Private _val0 As SmartFloat

    Private _val1 As SmartFloat
    Private _val2 As SmartFloat

    Private _val3 As SmartFloat
    Private _val4 As SmartFloat

    Private _val5 As SmartFloat
    Private _val6 As SmartFloat

    Private _val7 As SmartFloat

    Private _val8 As SmartFloat

    Private _val9 As SmartFloat

    ''' <summary>
    ''' Loaded from the integer UPDATED column through its Text property.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate
    Private _updatedBy As String
#End Region


#Region " Common Business Rules "
    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two RQD objects with the same line number
    ''' are treated as the same line.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim SKey As String = IDObject.ToString
        Dim OKey As Integer = SKey.ToInteger
        If _lineNo < OKey Then
            Return -1
        ElseIf _lineNo > OKey Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Intentionally empty hook that AddBusinessRules calls before adding the schema-driven rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from the field metadata in ClassSchema(Of RQD) rather than from code. Only the
    ''' Required rule uses Error severity, so only it can make IsValid false and block Save; regex
    ''' failures stay warnings and code lookups stay informational.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' add common rule
        AddSharedCommonRules()
        'Add your override changes 
        For Each FieldInfo As ClassField In ClassSchema(Of RQD)._fieldList
            If FieldInfo.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, FieldInfo.FieldName, RuleSeverity.Error)
            End If
            If Not String.IsNullOrEmpty(FieldInfo.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(FieldInfo.FieldName, FieldInfo.RegexPattern), _
                        RuleSeverity.Warning)
            End If
            ' A field whose name is listed in CATMAPInfoList is checked against the live lookup
            ' codes.
            If CATMAPInfoList.ContainsCode(FieldInfo.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, FieldInfo.FieldName, RuleSeverity.Information)
            End If
        Next
        MyBase.AddBusinessRules()
        ' has to excplicitly invoke this step
    End Sub

#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Bypasses the DataPortal, so DataPortal_Create does not run, LineNo stays 0 and no rules are
    ''' checked yet.
    ''' </summary>
    Public Shared Function BlankRQD() As RQD
        Return New RQD
    End Function

    Public Shared Function NewRQD(ByVal pLineNo As Integer) As RQD
        ' A line number that already exists in the table is refused with the NOACCESS message
        ' rather than being created a second time.
        If RQD.KeyDuplicated(pLineNo) Then Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("RQD")))
        ' The RunLocal attribute on DataPortal_Create makes this run in the calling process
        ' without a trip to the server.
        Return DataPortal.Create(Of RQD)(New Criteria(pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As RQD
        Dim PK As Integer
        ' CInt throws on non-numeric text, whereas GetBO converts with ToInteger instead.
        PK = CInt(ID.Trim())
        Return NewRQD(PK)
    End Function

    Public Shared Function GetRQD(ByVal pLineNo As Integer) As RQD
        Return DataPortal.Fetch(Of RQD)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As RQD
        Dim PK As Integer
        PK = ID.ToInteger
        Return GetRQD(PK)
    End Function

    Public Shared Sub DeleteRQD(ByVal pLineNo As Integer)
        ' The Criteria type routes this call to DataPortal_Delete(criteria), so the row is deleted
        ' without loading it first.
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Refuses to save an unchanged or invalid object. ApplyEdit commits any pending edit levels
    ''' first, and the cache is cleared before the base Save runs. The caller must use the returned
    ''' object, because the data portal hands back a new instance.
    ''' </summary>
    Public Overloads Overrides Function Save() As RQD
        If Not IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("RQD")))
        Me.ApplyEdit()
        RQDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneRQD(ByVal ID As String) As RQD
        Dim BData As RQD
        ' CSLA clones by serializing, so OnDeserialized runs on the copy and it gets its own
        ' change handler.
        BData = MyBase.Clone
        Dim PK As Integer = CInt(ID.Trim())
        ' The copy reports this line number until it is saved; DataPortal_Insert replaces it with
        ' MAX(LINE_NO)+1.
        BData._lineNo = PK
        ' Marking the copy new makes its next Save go to DataPortal_Insert rather than
        ' DataPortal_Update.
        BData.MarkNew()
        BData.ValidationRules.CheckRules()
        BData.ApplyEdit()
        Return BData
    End Function

    ''' <summary>
    ''' Sets the key and runs every rule, so required fields show as broken as soon as the object is
    ''' created.
    ''' </summary>
    <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            Using cn As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                cn.CommandType = System.Data.CommandType.Text
                cn.CommandText = _
                    <SqlText><![CDATA[SELECT * FROM velvatix_PR_RFQDET]]><%= _DTB %><![CDATA[ WHERE LINE_NO = ]]><%= criteria._lineNo %></SqlText>.Value.Trim
                Using dr As New Csla.Data.SafeDataReader(cn.ExecuteReader())
                    ' Only the first matching row is used; when there is none, the fields keep
                    ' their defaults and the object is not marked old.
                    If dr.Read() Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' SafeDataReader returns empty strings and zeros for database nulls, and TrimEnd removes
    ''' trailing spaces from the stored strings before they reach the setters' equality checks.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _rfqNo = dr.GetString("RFQ_NO").TrimEnd()
        _itemNo = dr.GetString("ITEM_NO").TrimEnd()
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd()
        _partNo = dr.GetString("PART_NO").TrimEnd()
        _itemDesc = dr.GetString("ITEM_DESC").TrimEnd()
        _itemNotes = dr.GetString("ITEM_NOTES").TrimEnd()
        ' Decimal column values are assigned to the SmartFloat through its Text property, so they
        ' pass through the string form.
        _quantity.Text = dr.GetDecimal("QUANTITY")
        _prUnit = dr.GetString("PR_UNIT").TrimEnd()
        _unitPrice.Text = dr.GetDecimal("UNIT_PRICE")
        _txnAmount.Text = dr.GetDecimal("TXN_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd()
        _convRate = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _val0.Text = dr.GetDecimal("VAL0")
        _val1.Text = dr.GetDecimal("VAL1")
        _val2.Text = dr.GetDecimal("VAL2")
        _val3.Text = dr.GetDecimal("VAL3")
        _val4.Text = dr.GetDecimal("VAL4")
        _val5.Text = dr.GetDecimal("VAL5")
        _val6.Text = dr.GetDecimal("VAL6")
        _val7.Text = dr.GetDecimal("VAL7")
        _val8.Text = dr.GetDecimal("VAL8")
        _val9.Text = dr.GetDecimal("VAL9")
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd()
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' The lock covers both the key query and the procedure call; it has no effect on inserts
        ' from other processes.
        SyncLock _lockObj
            Using ctx = ConnectionManager.GetManager()
                Using cn = ctx.Connection.CreateSQLCommand
                    cn.CommandType = System.Data.CommandType.Text
                    cn.CommandText = _
                        <SqlText><![CDATA[SELECT MAX(LINE_NO) FROM velvatix_PR_RFQDET]]><%= _DTB %></SqlText>.Value.Trim
                    ' DNz turns a null MAX (an empty table) into 0, so the first line inserted
                    ' gets number 1.
                    Dim DBValue As String = StrUtilities.DNz(cn.ExecuteScalar(), 0)
                    ' The string result is added to 1 numerically, so a MAX of "41" gives line
                    ' number 42.
                    _lineNo = CInt(DBValue + 1)
                End Using
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandType = System.Data.CommandType.StoredProcedure
                    ' Insert and update call the same procedure with the same parameters; only the
                    ' key chosen here differs.
                    cm.CommandText = String.Format("velvatix_RQD{0}_InsertUpdate", _DTB)
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shared by insert and update. String fields are sent trimmed and SmartFloat fields through
    ''' DBValue, and the audit columns are set from today's date and the current user code instead
    ''' of from _updated and _updatedBy.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@RFQ_NO", _rfqNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_NO", _itemNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@PART_NO", _partNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_DESC", _itemDesc.Trim)
        cm.Parameters.AddWithValue("@ITEM_NOTES", _itemNotes.Trim)
        cm.Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
        cm.Parameters.AddWithValue("@PR_UNIT", _prUnit.Trim)
        cm.Parameters.AddWithValue("@UNIT_PRICE", _unitPrice.DBValue)
        cm.Parameters.AddWithValue("@TXN_AMOUNT", _txnAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@VAL0", _val0.DBValue)
        cm.Parameters.AddWithValue("@VAL1", _val1.DBValue)
        cm.Parameters.AddWithValue("@VAL2", _val2.DBValue)
        cm.Parameters.AddWithValue("@VAL3", _val3.DBValue)
        cm.Parameters.AddWithValue("@VAL4", _val4.DBValue)
        cm.Parameters.AddWithValue("@VAL5", _val5.DBValue)
        cm.Parameters.AddWithValue("@VAL6", _val6.DBValue)
        cm.Parameters.AddWithValue("@VAL7", _val7.DBValue)
        cm.Parameters.AddWithValue("@VAL8", _val8.DBValue)
        cm.Parameters.AddWithValue("@VAL9", _val9.DBValue)
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode())
    End Sub

    ''' <summary>
    ''' Keeps the loaded LINE_NO, so the InsertUpdate procedure receives the existing key.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetManager()
            Using cm = ctx.Connection.CreateSQLCommand
                cm.CommandType = System.Data.CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_RQD{0}_InsertUpdate", _DTB)
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reuses the criteria-based delete with the current key, so immediate deletes and deferred
    ''' deletes run the same SQL.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            Using cn As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                cn.CommandType = System.Data.CommandType.Text
                ' The key is interpolated as an integer, so only digits reach the SQL text.
                cn.CommandText = _
                    <SqlText><![CDATA[DELETE velvatix_PR_RFQDET]]><%= _DTB %><![CDATA[ WHERE LINE_NO = ]]><%= criteria._lineNo %></SqlText>.Value.Trim
                cn.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data portal call. The cache is cleared only when running on the server; the
    ''' client-side clear happens in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            RQDInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Exists "

    ''' <summary>
    ''' Checks the cached RQDInfoList rather than the table, and CInt throws when the text is not
    ''' numeric.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return RQDInfoList.ContainsCode(CInt(pLineNo), Nothing)
    End Function

    ''' <summary>
    ''' Queries the table directly, with the suffix taken from velvatixContext.CurrentBECode rather
    ''' than from _DTB.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        Dim SQL As String
        SQL = _
            <SqlText><![CDATA[SELECT COUNT(*) FROM velvatix_PR_RFQDET]]><%= velvatixContext.CurrentBECode %><![CDATA[ WHERE LINE_NO = ]]><%= pLineNo %></SqlText>.Value.Trim
        Return (SQLCommander.GetScalarInteger(SQL) > 0)
    End Function

    ''' <summary>
    ''' Single quotes are doubled so that values stay inside their SQL literals; for example, A'B
    ''' becomes 'A''B'. Nothing is treated as an empty string.
    ''' </summary>
    Public Shared Function RFQLineExists(ByVal pRQH As String, ByVal pItemNo As String) As Boolean
        Dim SQL As String
        SQL = _
            <SqlText><![CDATA[SELECT COUNT(*) FROM velvatix_PR_RFQDET]]><%= velvatixContext.CurrentBECode %><![CDATA[ WHERE RFQ_NO=']]><%= If(pRQH, String.Empty).Replace("'", "''") %><![CDATA[' AND ITEM_NO = ']]><%= If(pItemNo, String.Empty).Replace("'", "''") %><![CDATA[']]></SqlText>.Value.Trim
        Return (SQLCommander.GetScalarInteger(SQL) > 0)
    End Function

#End Region

#Region " Clone and Copy "
    ''' <summary>
    ''' Delegates to CloneRQD, so the returned copy is new, validated and carries newId as its line
    ''' number.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneRQD(newId)
    End Function

#End Region

#Region " Not Yet Implemented "

    ''' <summary>
    ''' Delegates to the shared GetBO, so it loads a fresh object rather than returning this
    ''' instance.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return RQD.GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Uses the standard reference command set.
        Return StandardReferenceCommands()
    End Function

    Public Overloads Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(RQD).ToString
    End Function

    Public Overloads Function myName() As String Implements IGenPartObject.myName
        ' Returns the Leaf of the full type name given by myFullName.
        Return GetType(RQD).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Returns the list from RQDInfoList, the same list whose cache Save and the portal calls
        ' invalidate.
        Return RQDInfoList.GetRQDInfoList()
    End Function

#End Region

#Region " Import Key Exceptions "

    Friend Sub UpdateChildPrNoBeforeImporting(ByVal ref As String)
        ' Assigns the field directly, so no permission check runs, the object is not marked dirty
        ' and no PropertyChanged is raised.
        _rfqNo = ref ' update RQH
    End Sub
#End Region

#Region " Customization "

    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The handler is attached here, so it is present on objects that went through
        ' serialization, including clones and objects returned by the data portal.
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf Prd_PropertyChanged
    End Sub

    ''' <summary>
    ''' Writes go straight to the private fields (.Float and _convRate), so they raise no further
    ''' PropertyChanged events and cannot loop. The only exception is PrUnit, which goes through its
    ''' setter; its change event matches no case here.
    ''' </summary>
    Private Sub Prd_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ItemCode"
                ' The sale unit of the item looked up by the new ItemCode becomes the request
                ' unit.
                PrUnit = PB.IRInfoList.GetIRinfo(ItemCode).UnitSale
            Case "Quantity"
                ' For example, a quantity of 3 and a unit price of 2.5 give a transaction amount
                ' of 7.5, passed through RoundBV before being converted to the base amount.
                _txnAmount.Float = (_quantity.Float * _unitPrice.Float).RoundBV
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "UnitPrice"
                _txnAmount.Float = (_quantity.Float * _unitPrice.Float).RoundBV
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "TxnAmount"
                ' With a zero quantity the unit price is left unchanged instead of dividing by
                ' zero, but the base amount is still recomputed.
                If _quantity.Float <> 0 Then
                    _unitPrice.Float = _txnAmount.Float / _quantity.Float
                End If
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "ConvRate"
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "ConvCode"
                ' myConverter is built from the new ConvCode, so the rate resets to that
                ' converter's default before the base amount is recomputed.
                _convRate = myConverter.DefaultRate
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "Amount"
                ' Editing the base amount back-solves the rate from the base and transaction
                ' amounts instead of changing the transaction amount.
                _convRate = myConverter.SpotRate(_amount.Float, _txnAmount.Float)
        End Select
    End Sub

#End Region

#Region " Currency Conversion "

    ''' <summary>
    ''' Always returns an empty string, and the setter discards whatever value it is given.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Function SDate() As velvatix.Helper.SmartDate Implements ICurrencyConvertable.SDate
        ' Each call builds a new SmartDate from "T"; SPeriod builds its SmartPeriod from the same
        ' "T".
        Dim sd As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate("T")
        Return sd
    End Function

    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return New SmartPeriod("T")
    End Function

    Public Function myConverter() As ICurrencyConverter
        ' Looks the converter up on every call, using the current ConvCode and passing this object
        ' as the ICurrencyConvertable.
        Return CNInfoList.GetConverter(ConvCode, Me)
    End Function

#End Region

    ''' <summary>
    ''' Carries the line number to the DataPortal_ methods; it is serializable so that it can cross
    ''' to the server.
    ''' </summary>
    <Serializable()> Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub
    End Class

End Class
End Namespace
