' Loads, edits, validates and stores one row of velvatix_EAM_EQU_CERTIFICATE. Its identity is the
' company code taken from the context when the object is built, plus the certificate number. The
' factory methods go through the CSLA data portal: creation runs locally after a direct database
' check for a duplicate key, fetch reads one row through FetchObject, and insert and update both
' send the full field set to one stored procedure. Validation rules are built from a per-class
' field schema. Save and the server-side completion hook clear the CERInfoList cache, which Exists
' and myQueryList read.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.CommonRules
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace EAM
    ''' <summary>
    ''' Editable certificate business object keyed by certificate number within the current company
    ''' code; its rows live in velvatix_EAM_EQU_CERTIFICATE.
    ''' </summary>
    <Serializable()> _
    Public Class CER
        Inherits BusinessBase(Of CER)
        Implements IGenPartObject
        Implements IComparable

        Implements IDocLink


        ' declare variables
        Private _DTB As String = String.Empty
        Private _cerNo As String = String.Empty
        Private _cerType As String = String.Empty
        Private _issuedDate As velvatix.Helper.SmartDate
        Private _expiryDate As velvatix.Helper.SmartDate
        Private _cerStatus As String = String.Empty
        Private _issuedBy As String = String.Empty
        Private _equCode As String = String.Empty
        Private _extDesc0 As String = String.Empty
        Private _extDesc1 As String = String.Empty
        Private _extDesc2 As String = String.Empty
        Private _extDesc3 As String = String.Empty
        Private _extDesc4 As String = String.Empty
        Private _extDesc5 As String = String.Empty
        Private _extDesc6 As String = String.Empty
        Private _extDesc7 As String = String.Empty
        Private _extDesc8 As String = String.Empty
        Private _extDesc9 As String = String.Empty
        Private _dag As String = String.Empty
        Private _extDate1 As velvatix.Helper.SmartDate
        Private _extDate2 As velvatix.Helper.SmartDate
        Private _extDate3 As velvatix.Helper.SmartDate
        Private _extDate4 As velvatix.Helper.SmartDate
        Private _extDate5 As velvatix.Helper.SmartDate
        ''' <summary>
        ''' Updated and UpdateBy are only read back from the row. On save, AddInsertParameters sends
        ''' the current time and user instead of these fields.
        ''' </summary>
        Private _updated As Integer
        Private _updateBy As String = String.Empty


        ' business properties

        <DataObjectField(True, False)> _
        Public ReadOnly Property CerNo() As String
            Get
                Return _cerNo
            End Get
        End Property

        Public Property CerType() As String
            Get
                Return _cerType
            End Get
            Set(ByVal value As String)
                ' Every setter follows the same pattern. The True argument makes CanWriteProperty
                ' throw if writing is not allowed. Nothing becomes an empty string so that Equals
                ' never runs on a null. PropertyHasChanged runs only on a real change, so
                ' assigning the same text again leaves the object clean and triggers no rules.
                CanWriteProperty("CerType", True)
                If value Is Nothing Then value = String.Empty
                If Not _cerType.Equals(value) Then
                    _cerType = value
                    PropertyHasChanged("CerType")
                End If
            End Set
        End Property

        Public Property IssuedDate() As String
            Get
                Return _issuedDate.Text
            End Get
            Set(ByVal value As String)
                ' Date properties store and return text through the SmartDate's Text, so callers
                ' work with strings. The change test passes the incoming string to
                ' SmartDate.Equals rather than comparing two strings.
                CanWriteProperty("IssuedDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _issuedDate.Equals(value) Then
                    _issuedDate.Text = value
                    PropertyHasChanged("IssuedDate")
                End If
            End Set
        End Property

        Public Property ExpiryDate() As String
            Get
                Return _expiryDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExpiryDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _expiryDate.Equals(value) Then
                    _expiryDate.Text = value
                    PropertyHasChanged("ExpiryDate")
                End If
            End Set
        End Property

        Public Property CerStatus() As String
            Get
                Return _cerStatus
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CerStatus", True)
                If value Is Nothing Then value = String.Empty
                If Not _cerStatus.Equals(value) Then
                    _cerStatus = value
                    PropertyHasChanged("CerStatus")
                End If
            End Set
        End Property

        Public Property IssuedBy() As String
            Get
                Return _issuedBy
            End Get
            Set(ByVal value As String)
                CanWriteProperty("IssuedBy", True)
                If value Is Nothing Then value = String.Empty
                If Not _issuedBy.Equals(value) Then
                    _issuedBy = value
                    PropertyHasChanged("IssuedBy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' EquCode is the only field that gets an equipment-code existence rule in
        ''' AddBusinessRules, unless the category map lists it as a lookup field.
        ''' </summary>
        Public Property EquCode() As String
            Get
                Return _equCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EquCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _equCode.Equals(value) Then
                    _equCode = value
                    PropertyHasChanged("EquCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExtDesc0 to ExtDesc9 map one to one onto the EXT_DESC0 to EXT_DESC9 columns in both
        ''' FetchObject and AddInsertParameters.
        ''' </summary>
        Public Property ExtDesc0() As String
            Get
                Return _extDesc0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc0", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc0.Equals(value) Then
                    _extDesc0 = value
                    PropertyHasChanged("ExtDesc0")
                End If
            End Set
        End Property

        Public Property ExtDesc1() As String
            Get
                Return _extDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc1.Equals(value) Then
                    _extDesc1 = value
                    PropertyHasChanged("ExtDesc1")
                End If
            End Set
        End Property

        Public Property ExtDesc2() As String
            Get
                Return _extDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc2.Equals(value) Then
                    _extDesc2 = value
                    PropertyHasChanged("ExtDesc2")
                End If
            End Set
        End Property

        Public Property ExtDesc3() As String
            Get
                Return _extDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc3.Equals(value) Then
                    _extDesc3 = value
                    PropertyHasChanged("ExtDesc3")
                End If
            End Set
        End Property

        Public Property ExtDesc4() As String
            Get
                Return _extDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc4.Equals(value) Then
                    _extDesc4 = value
                    PropertyHasChanged("ExtDesc4")
                End If
            End Set
        End Property

        Public Property ExtDesc5() As String
            Get
                Return _extDesc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc5", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc5.Equals(value) Then
                    _extDesc5 = value
                    PropertyHasChanged("ExtDesc5")
                End If
            End Set
        End Property

        Public Property ExtDesc6() As String
            Get
                Return _extDesc6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc6", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc6.Equals(value) Then
                    _extDesc6 = value
                    PropertyHasChanged("ExtDesc6")
                End If
            End Set
        End Property

        Public Property ExtDesc7() As String
            Get
                Return _extDesc7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc7", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc7.Equals(value) Then
                    _extDesc7 = value
                    PropertyHasChanged("ExtDesc7")
                End If
            End Set
        End Property

        Public Property ExtDesc8() As String
            Get
                Return _extDesc8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc8", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc8.Equals(value) Then
                    _extDesc8 = value
                    PropertyHasChanged("ExtDesc8")
                End If
            End Set
        End Property

        Public Property ExtDesc9() As String
            Get
                Return _extDesc9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc9", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc9.Equals(value) Then
                    _extDesc9 = value
                    PropertyHasChanged("ExtDesc9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored in _dag and written to the DAG column untrimmed, unlike most other text fields,
        ''' which are trimmed on insert.
        ''' </summary>
        Public Property DataAccessGroup() As String
            Get
                Return _dag
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DataAccessGroup", True)
                If value Is Nothing Then value = String.Empty
                If Not _dag.Equals(value) Then
                    _dag = value
                    PropertyHasChanged("DataAccessGroup")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExtDate1 to ExtDate5 behave like IssuedDate. Each is read from an integer column and
        ''' written back through DBValue.
        ''' </summary>
        Public Property ExtDate1() As String
            Get
                Return _extDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate1.Equals(value) Then
                    _extDate1.Text = value
                    PropertyHasChanged("ExtDate1")
                End If
            End Set
        End Property

        Public Property ExtDate2() As String
            Get
                Return _extDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate2.Equals(value) Then
                    _extDate2.Text = value
                    PropertyHasChanged("ExtDate2")
                End If
            End Set
        End Property

        Public Property ExtDate3() As String
            Get
                Return _extDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate3.Equals(value) Then
                    _extDate3.Text = value
                    PropertyHasChanged("ExtDate3")
                End If
            End Set
        End Property

        Public Property ExtDate4() As String
            Get
                Return _extDate4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate4.Equals(value) Then
                    _extDate4.Text = value
                    PropertyHasChanged("ExtDate4")
                End If
            End Set
        End Property

        Public Property ExtDate5() As String
            Get
                Return _extDate5.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDate5", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate5.Equals(value) Then
                    _extDate5.Text = value
                    PropertyHasChanged("ExtDate5")
                End If
            End Set
        End Property

        Public ReadOnly Property Updated() As Integer
            Get
                Return _updated
            End Get
        End Property

        Public ReadOnly Property UpdateBy() As String
            Get
                Return _updateBy
            End Get
        End Property

        ''' <summary>
        ''' Gives the framework the certificate number as this object's identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _cerNo
        End Function

        ''' <summary>
        ''' Trims both sides and compares them with the VB string operators. For example, a stored
        ''' number "A10 " against the argument "B1" compares "A10" with "B1" and returns -1. A
        ''' Nothing argument throws on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim tmp As String = IDObject.ToString()
            Dim intID As String = tmp.Trim()
            If _cerNo.Trim() < intID Then
                Return -1
            ElseIf _cerNo.Trim() > intID Then
                Return 1
            End If
            Return 0
        End Function

        ' 定义业务对象
        #Region "Validation Rules"

        ''' <summary>
        ''' Placeholder for rules shared by all instances. It is empty now but is called first so
        ''' that shared rules would be added before the schema-driven ones.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ' 缺省 Common Rule
        End Sub

        ''' <summary>
        ''' Builds the rules from the field list in ClassSchema(Of CER). Required fields get
        ''' StringRequired at priority 0. Fields with a pattern get RegExMatch at priority 1. Fields
        ''' known to the category map get the live lookup-code check at priority 2. Otherwise only
        ''' EquCode gets the equipment-code check, at the default priority. The numbers order the
        ''' checks so that presence is tested before format and lookups.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' 获取类的验证属性元素清单，并逐项进行验证
            Dim List As IEnumerator(Of BusinessRules.ClassField)
            Dim Field As BusinessRules.ClassField
            Try
                ' The enumerator is declared outside the Try so that the Finally block can dispose
                ' it even if reading the schema or adding a rule throws partway through.
                List = BusinessRules.ClassSchema(Of CER)._fieldList.GetEnumerator
                While List.MoveNext
                    Field = List.Current
                    ' 处理必填项目
                    If Field.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, Field.FieldName, 0)
                    ' 验证格式属性
                    If Not String.IsNullOrEmpty(Field.RegexPattern) Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(Field.FieldName, Field.RegexPattern), 1)
                    ' 针对特定字段，进行特殊处理
                    If CATMAPInfoList.ContainsCode(Field.FieldName, Nothing) Then
                        ' CATMAPInfoList.ContainsCode is called with the field name as the code
                        ' and Nothing as the second argument. A match switches the field to the
                        ' lookup-list rule, and EquCode then skips its equipment check.
                        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, Field.FieldName, 2)
                    Else
                        If Field.FieldName = "EquCode" Then ValidationRules.AddRule(AddressOf EQUInfoList.ContainsCode, Field.FieldName)
                    End If
                End While
            Finally
                If Not List Is Nothing Then List.Dispose()
            End Try

            ' The base call runs after the schema rules, so any rules it adds are registered last.
            MyBase.AddBusinessRules()
        End Sub

        #End Region


        #Region "Factory Methods"

        ' private constructor forces the use of factory methods
        Private Sub New()
            ' 获取公司信息 by 库中库
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Returns an object with an empty key, never checked against the database, with rules
        ''' already run so broken-rule state is available to the UI at once. It is not marked new by
        ''' this code beyond what construction gives it.
        ''' </summary>
        Public Shared Function BlankCER() As CER
            ' por prover a los usuarios de un objeto vacio para claws acelerar el desarrollo
            Dim newObject As New CER
            newObject.ValidationRules.CheckRules()
            Return newObject
        End Function

        ''' <summary>
        ''' Queries the database directly through KeyDuplicated. An existing row raises a
        ''' SecurityException with the NOACCESS message formatted with the CER resource text. The
        ''' key is used exactly as passed, so only NewBO trims it first. For example, NewCER(" C1")
        ''' checks " C1", while the insert later writes "C1".
        ''' </summary>
        Public Shared Function NewCER(ByVal pCerNo As String) As CER
            ' check the KEY
            If KeyDuplicated(pCerNo) Then
                Throw New System.Security.SecurityException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), velvatix.Helper.SatResourceProxy.ResStr("CER")))
            Else
                ' DataPortal_Create is marked RunLocal, so this runs in the caller's process
                ' without touching the database.
                Return DataPortal.Create(Of CER)(New Criteria(pCerNo))
            End If
        End Function

        ''' <summary>
        ''' Trims the ID before creating. A Nothing ID throws on Trim before any database work.
        ''' </summary>
        Public Overloads Shared Function NewBO(ByVal ID As String) As CER
            Dim key = ID.Trim
            Return NewCER(key)
        End Function

        ''' <summary>
        ''' Fetch goes through the data portal with the key untrimmed. GetBO is the trimming entry
        ''' point.
        ''' </summary>
        Public Shared Function GetCER(ByVal pCerNo As String) As CER
            Return DataPortal.Fetch(Of CER)(New Criteria(pCerNo))
        End Function

        Public Overloads Shared Function GetBO(ByVal ID As String) As CER
            Dim key = ID.Trim
            Return GetCER(key)
        End Function

        ''' <summary>
        ''' Immediate delete by key without loading the object. It reaches DataPortal_Delete with
        ''' the company code read from the current context.
        ''' </summary>
        Public Shared Sub DeleteCER(ByVal pCerNo As String)
            DataPortal.Delete(New Criteria(pCerNo))
        End Sub

        ''' <summary>
        ''' Rejects two cases before the portal is called. A clean object fails with NOTDIRTY, and
        ''' an object with broken rules fails with INVALID. ApplyEdit commits any open edit level so
        ''' that the base Save accepts the object.
        ''' </summary>
        Public Overrides Function Save() As CER
            ' 检查对象的 Dirty 选项
            If Not Me.IsDirty Then
                Throw New Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
            End If

            ' 检查对象的有效性
            If Not Me.IsSavable Then
                Throw New Validation.ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr("CER")))
            End If

            ' 刷新业务缓存
            ApplyEdit()
            ' The cache is cleared before the base save runs, so it is cleared even if the
            ' database call later fails. The next list read then reloads from the table.
            CERInfoList.InvalidateCache()
            Return MyBase.Save
        End Function

        ''' <summary>
        ''' Copies this object, gives the copy the trimmed new key and marks it new, so its Save
        ''' inserts a row instead of updating this one. It does not check that the new key is free,
        ''' unlike NewCER. For example, CloneCER(" C2 ") gives a copy keyed "C2" with all other
        ''' fields copied.
        ''' </summary>
        Public Overloads Function CloneCER(ByVal ID As String) As CER
            ' 先进行对象 Clone, 后赋值新的 ID 信息
            Dim newObj = Clone()
            Dim key = ID.Trim
            newObj._cerNo = key

            ' Mark the object as being a 'new' object
            newObj.MarkNew()
            ' Rules are re-run on the copy because the key changed after cloning. ApplyEdit then
            ' leaves the copy with no pending edit level.
            newObj.ValidationRules.CheckRules()
            newObj.ApplyEdit()  ' reset object state

            ' do not return any sub-objects, so that user must load by itself
            Return newObj
        End Function

        #End Region


        #Region "Data Access Portal"

        ''' <summary>
        ''' Runs in the calling process and only stores the requested key and runs the rules. The
        ''' database is not read, so every other field keeps its default empty value.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria) ' Create not fetch from DB, keep the original flag
            _cerNo = criteria._cerNo
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Reads the row for the constructor's company code and the given key. If no row matches,
        ''' the fields keep their defaults, including an empty _cerNo, yet the object is still
        ''' marked old, so a later Save goes down the update path.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ConnectionManager.GetManager()
                Using cm = ctx.Connection.CreateSQLCommand()
                    With cm
                        .CommandText = <script>SELECT * FROM velvatix_EAM_EQU_CERTIFICATE WHERE DTB=@DTB AND CER_NO=@CER_NO</script>.Value.Trim
                        ' Both parameters fall back to an empty string when their source is
                        ' Nothing, so the query runs and simply finds no row instead of failing on
                        ' a null parameter.
                        .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                        .Parameters.AddWithValue("@CER_NO", If(criteria._cerNo, String.Empty))
                        Using dr As New SafeDataReader(.ExecuteReader)
                            ' 'ManyToOne：Code ->BO Master Header
                            If dr.Read() Then
                                ' Header data
                                FetchObject(dr)
                            End If

                            ' Mark the object as old
                            MarkOld()
                        End Using
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Fills every field from the current row. Text columns lose trailing padding through
        ''' TrimEnd. Date columns are read as integers, turned into strings and handed to
        ''' SmartDate.Text. Any column missing from the result set makes the reader throw.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' header data
            _cerNo = dr.GetString("CER_NO").TrimEnd
            _cerType = dr.GetString("CER_TYPE").TrimEnd
            _cerStatus = dr.GetString("CER_STATUS").TrimEnd
            _issuedDate.Text = CStr(dr.GetInt32("ISSUED_DATE"))
            _expiryDate.Text = CStr(dr.GetInt32("EXPIRY_DATE"))
            _issuedBy = dr.GetString("ISSUED_BY").TrimEnd
            _equCode = dr.GetString("EQU_CODE").TrimEnd
            _extDesc0 = dr.GetString("EXT_DESC0").TrimEnd
            _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
            _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
            _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
            _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd
            _extDesc5 = dr.GetString("EXT_DESC5").TrimEnd
            _extDesc6 = dr.GetString("EXT_DESC6").TrimEnd
            _extDesc7 = dr.GetString("EXT_DESC7").TrimEnd
            _extDesc8 = dr.GetString("EXT_DESC8").TrimEnd
            _extDesc9 = dr.GetString("EXT_DESC9").TrimEnd
            ' UPDATED is read as an integer, matching the @UPDATED value produced by ToSunDate on
            ' save.
            _updated = dr.GetInt32("UPDATED")
            _updateBy = dr.GetString("UPDATE_BY").TrimEnd
            _dag = dr.GetString("DAG").TrimEnd
            _extDate1.Text = CStr(dr.GetInt32("EXT_DATE1"))
            _extDate2.Text = CStr(dr.GetInt32("EXT_DATE2"))
            _extDate3.Text = CStr(dr.GetInt32("EXT_DATE3"))
            _extDate4.Text = CStr(dr.GetInt32("EXT_DATE4"))
            _extDate5.Text = CStr(dr.GetInt32("EXT_DATE5"))
        End Sub

        ''' <summary>
        ''' Insert and update share this body. The stored procedure receives the full parameter set
        ''' from AddInsertParameters and decides for itself how to treat an existing key.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            '调用存储过程INSERT
            Using ctx = ConnectionManager.GetManager
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_EAM_CER_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Key and text fields are trimmed on both sides, while DTB and DAG are sent as stored.
        ''' Dates go through DBValue. The audit columns come from the current clock and context
        ''' user, not from _updated and _updateBy.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@CER_NO", _cerNo.Trim)
            cm.Parameters.AddWithValue("@CER_TYPE", _cerType.Trim)
            cm.Parameters.AddWithValue("@CER_STATUS", _cerStatus.Trim)
            cm.Parameters.AddWithValue("@ISSUED_DATE", _issuedDate.DBValue)
            cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
            cm.Parameters.AddWithValue("@ISSUED_BY", _issuedBy.Trim)
            cm.Parameters.AddWithValue("@EQU_CODE", _equCode.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC6", _extDesc6.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC7", _extDesc7.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC8", _extDesc8.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC9", _extDesc9.Trim)
            cm.Parameters.AddWithValue("@UPDATED", Now().ToSunDate)
            cm.Parameters.AddWithValue("@UPDATE_BY", Context.velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@DAG", _dag)
            cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
            cm.Parameters.AddWithValue("@EXT_DATE5", _extDate5.DBValue)
        End Sub

        ''' <summary>
        ''' Sends the same parameters to the same stored procedure as an insert, so a fetched object
        ''' and a new one are saved identically.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert() 'call the same method of insert
        End Sub

        ''' <summary>
        ''' Deferred delete, reached when a deleted object is saved. It reuses the criteria path
        ''' with this object's current key.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_cerNo))
        End Sub

        ''' <summary>
        ''' Removes the row matching the company code from the current context and the given key. No
        ''' row count is checked, so a missing key deletes nothing without an error.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ConnectionManager.GetManager
                Using cm = ctx.Connection.CreateSQLCommand
                    With cm
                        .CommandText = <SqlText>DELETE velvatix_EAM_EQU_CERTIFICATE WHERE DTB=@DTB AND CER_NO=@CER_NO</SqlText>.Value.Trim
                        .Parameters.AddWithValue("@DTB", If(Context.velvatixContext.CurrentBECode, String.Empty))
                        .Parameters.AddWithValue("@CER_NO", If(criteria._cerNo, String.Empty))
                    End With
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs after each portal call, including fetch. It clears the list cache only when
        ''' executing at the server location, which keeps the server's cache in step with the
        ''' client-side clearing done in Save.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' 在 local 模式下，需要释放 Cache，remote 模式，客户端
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                CERInfoList.InvalidateCache()
            End If
        End Sub

        ''' <summary>
        ''' Answers from the CERInfoList cache. It can therefore differ from KeyDuplicated, which
        ''' counts rows in the table directly.
        ''' </summary>
        Public Shared Function Exists(ByVal pCerNo As String) As Boolean
            Return CERInfoList.ContainsCode(pCerNo, Nothing)
        End Function

        ''' <summary>
        ''' Builds the SQL by embedding the company code and key in the text, doubling each single
        ''' quote so that a key such as O'B becomes O''B inside the literal. A count above zero
        ''' means the key already exists.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pCerNo As String) As Boolean
            Dim cmdText = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_EQU_CERTIFICATE WHERE DTB='<%= Replace(Context.velvatixContext.CurrentBECode, "'", "''") %>' AND CER_NO='<%= Replace(pCerNo, "'", "''") %>'</SqlText>.Value.Trim
            Dim row_existing As Integer = SQLCommander.GetScalarInteger(cmdText, "")
            Return (row_existing > 0)
        End Function

        #End Region
        '<生成 BO 标准模板结束>

        #Region "IGenPartObject Members"
        ''' <summary>
        ''' The IGenPartObject members let generic screens clone, load and list this type without
        ''' knowing the class. Each member delegates to the matching CER-specific method.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me.CloneCER(newId)
        End Function

        ''' <summary>
        ''' Calls the trimming GetBO, so generic callers get the same key handling as the typed
        ''' factory.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function

        ''' <summary>
        ''' Returns the fully qualified type name. myName passes it to Leaf to get the short form.
        ''' </summary>
        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(CER).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(CER).ToString.Leaf
        End Function

        ''' <summary>
        ''' Returns the list from CERInfoList, which Save and the completion hook clear on each
        ''' change.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return CERInfoList.GetCERInfoList()
        End Function
        #End Region


        #Region "IDocLink Members"

        ''' <summary>
        ''' Builds a document-link key from the transaction type text, a '#' and the certificate
        ''' number, so the type and the certificate together identify the linked record.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType, Me.CerNo)
        End Function

        ''' <summary>
        ''' String.Format with no placeholders returns the leaf of the runtime type name unchanged.
        ''' </summary>
        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function
        #End Region


        #Region "Criteria object"

        ''' <summary>
        ''' Serializable so that it can cross the data portal. It carries the key exactly as the
        ''' factory received it, with no trimming.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _cerNo As String = String.Empty

            Public Sub New(ByVal pCerNo As String)
                _cerNo = pCerNo
            End Sub

        End Class

        #End Region
    End Class
End Namespace
