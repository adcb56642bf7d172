' Represents one labor record of the velvatix_EAM_LABOR table, keyed by the DTB value and the
' labor code, as a CSLA editable business object. Shared factory methods wrap the code in a
' Criteria and hand it to the CSLA data portal, which calls back into the matching
' DataPortal_Create, DataPortal_Fetch or DataPortal_Delete method. Save checks that the object is
' dirty and valid, clears the LBOInfoList cache and lets the base class route to insert or update,
' and both of those run the same stored procedure. Validation rules are built from the class
' schema's field list, with lookup checks against other info lists. All editable properties share
' one setter pattern, and a change handler cascades edits: a vendor sets the outside flag, and a
' craft copies its calendar code, pay rate and overtime scale.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.Action
Imports velvatix.BO.DataAccess
Imports Csla

Namespace EAM
    <Serializable()> _
    Partial Public Class LBO : Inherits Csla.BusinessBase(Of LBO) : Implements IGenPartObject, IComparable, BO.IDocLink
#Region " Priv  "
        'Class Members
        Private _DTB As String
        ''' <summary>
        ''' Primary key of the record. LaborCode has no setter, so this field is set only from
        ''' Criteria in DataPortal_Create, from the LABOR_CODE column on fetch, or by CloneLBO.
        ''' </summary>
        Private _laborCode As String
        Private _descriptn As String
        Private _craft As String
        Private _labType As String
        Private _outSide As String
        Private _calCode As String
        Private _address1 As String
        Private _address2 As String
        Private _address3 As String
        Private _homePhone As String
        Private _workPhone As String
        Private _cellPhone As String
        Private _email As String
        ''' <summary>
        ''' Loaded from QUANTITY and written back through DBValue, but no property here exposes it,
        ''' so it is only carried from fetch to save.
        ''' </summary>
        Private _quantity As SmartInt32
        ''' <summary>
        ''' Numeric values kept in helper types. The PayRate and OtScale properties read and write
        ''' their Text, and the database receives their DBValue.
        ''' </summary>
        Private _payRate As SmartFloat
        Private _otScale As SmartFloat
        Private _emplCode As String
        Private _supervisor As String
        Private _contactCode As String
        Private _vendor As String
        Private _workLoc As String
        Private _storeLoc As String
        Private _suspend As String
        Private _skills As String
        Private _labExtDesc1 As String
        Private _labExtDesc2 As String
        ''' <summary>
        ''' Read from integer columns, converted to strings and assigned through Text. They are
        ''' saved through DBValue.
        ''' </summary>
        Private _labDate1 As SmartDate
        Private _labDate2 As SmartDate
        ''' <summary>
        ''' Change stamp as it was read from the database. Saving sends the current time and user
        ''' instead, and the in-memory values of these two fields are left as they were.
        ''' </summary>
        Private _updated As SmartDate
        Private _updatedBy As String

        Private Const _recType As String = "L"
#End Region
#Region "  Overridden Functions"
        ''' <summary>
        ''' Shared by all LBO instances in the process, so DataPortal_Insert, and DataPortal_Update
        ''' through it, run one stored-procedure call at a time.
        ''' </summary>
        Private Shared _lockObj As New Object
        ''' <summary>
        ''' Marks LaborCode as the primary key, and not an identity column, for data-binding
        ''' designers.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property LaborCode() As String
            Get
                Return _laborCode
            End Get
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                ' Passing True makes the base class throw when the current user may not write this
                ' property, so an unauthorized edit fails before anything changes.
                CanWriteProperty("Descriptn", True)
                ' Nothing is turned into an empty string, so Nothing and empty count as the same
                ' value, and this setter never stores Nothing.
                If value Is Nothing Then value = String.Empty
                ' An unchanged value returns without calling PropertyHasChanged. The object is
                ' then not marked dirty, its rules are not rechecked and no change event reaches
                ' WPL_PropertyChanged.
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting a non-empty craft makes WPL_PropertyChanged overwrite CalCode, PayRate and
        ''' OtScale from that craft's info record. Clearing the craft leaves those three as they
        ''' were.
        ''' </summary>
        Public Property Craft() As String
            Get
                Return _craft
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Craft", True)
                If value Is Nothing Then value = String.Empty
                If Not _craft.Equals(value) Then
                    _craft = value
                    PropertyHasChanged("Craft")
                End If
            End Set
        End Property

        Public Property LabType() As String
            Get
                Return _labType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LabType", True)
                If value Is Nothing Then value = String.Empty
                If Not _labType.Equals(value) Then
                    _labType = value
                    PropertyHasChanged("LabType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' WPL_PropertyChanged also sets this whenever Vendor changes, so a value typed here is
        ''' replaced on the next vendor edit.
        ''' </summary>
        Public Property OutSide() As String
            Get
                Return _outSide
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OutSide", True)
                If value Is Nothing Then value = String.Empty
                If Not _outSide.Equals(value) Then
                    _outSide = value
                    PropertyHasChanged("OutSide")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Besides direct edits, this is filled in from the craft record when Craft changes.
        ''' </summary>
        Public Property CalCode() As String
            Get
                Return _calCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CalCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _calCode.Equals(value) Then
                    _calCode = value
                    PropertyHasChanged("CalCode")
                End If
            End Set
        End Property

        Public Property Address1() As String
            Get
                Return _address1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Address1", True)
                If value Is Nothing Then value = String.Empty
                If Not _address1.Equals(value) Then
                    _address1 = value
                    PropertyHasChanged("Address1")
                End If
            End Set
        End Property

        Public Property Address2() As String
            Get
                Return _address2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Address2", True)
                If value Is Nothing Then value = String.Empty
                If Not _address2.Equals(value) Then
                    _address2 = value
                    PropertyHasChanged("Address2")
                End If
            End Set
        End Property

        Public Property Address3() As String
            Get
                Return _address3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Address3", True)
                If value Is Nothing Then value = String.Empty
                If Not _address3.Equals(value) Then
                    _address3 = value
                    PropertyHasChanged("Address3")
                End If
            End Set
        End Property

        Public Property HomePhone() As String
            Get
                Return _homePhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty("HomePhone", True)
                If value Is Nothing Then value = String.Empty
                If Not _homePhone.Equals(value) Then
                    _homePhone = value
                    PropertyHasChanged("HomePhone")
                End If
            End Set
        End Property

        Public Property WorkPhone() As String
            Get
                Return _workPhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WorkPhone", True)
                If value Is Nothing Then value = String.Empty
                If Not _workPhone.Equals(value) Then
                    _workPhone = value
                    PropertyHasChanged("WorkPhone")
                End If
            End Set
        End Property

        Public Property CellPhone() As String
            Get
                Return _cellPhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CellPhone", True)
                If value Is Nothing Then value = String.Empty
                If Not _cellPhone.Equals(value) Then
                    _cellPhone = value
                    PropertyHasChanged("CellPhone")
                End If
            End Set
        End Property

        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Email", True)
                If value Is Nothing Then value = String.Empty
                If Not _email.Equals(value) Then
                    _email = value
                    PropertyHasChanged("Email")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text view of the SmartFloat. The setter hands the string to its Text for conversion, and
        ''' a later craft change can overwrite the value.
        ''' </summary>
        Public Property PayRate() As String
            Get
                Return _payRate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("PayRate", True)
                If value Is Nothing Then value = String.Empty
                If Not _payRate.Equals(value) Then
                    _payRate.Text = value
                    PropertyHasChanged("PayRate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as PayRate, and also overwritten from the craft record when Craft changes.
        ''' </summary>
        Public Property OtScale() As String
            Get
                Return _otScale.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OtScale", True)
                If value Is Nothing Then value = String.Empty
                If Not _otScale.Equals(value) Then
                    _otScale.Text = value
                    PropertyHasChanged("OtScale")
                End If
            End Set
        End Property

        ''' <summary>
        ''' When the schema lists EmplCode and CATMAPInfoList does not map it, AddBusinessRules
        ''' checks it with HR.EMPInfoList.ContainsLiveCode.
        ''' </summary>
        Public Property EmplCode() As String
            Get
                Return _emplCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EmplCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _emplCode.Equals(value) Then
                    _emplCode = value
                    PropertyHasChanged("EmplCode")
                End If
            End Set
        End Property

        Public Property Supervisor() As String
            Get
                Return _supervisor
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Supervisor", True)
                If value Is Nothing Then value = String.Empty
                If Not _supervisor.Equals(value) Then
                    _supervisor = value
                    PropertyHasChanged("Supervisor")
                End If
            End Set
        End Property

        Public Property ContactCode() As String
            Get
                Return _contactCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ContactCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _contactCode.Equals(value) Then
                    _contactCode = value
                    PropertyHasChanged("ContactCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing the vendor drives OutSide through WPL_PropertyChanged. When the schema lists
        ''' this field, it is also checked against LA.CLInfoList.
        ''' </summary>
        Public Property Vendor() As String
            Get
                Return _vendor
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Vendor", True)
                If value Is Nothing Then value = String.Empty
                If Not _vendor.Equals(value) Then
                    _vendor = value
                    PropertyHasChanged("Vendor")
                End If
            End Set
        End Property

        Public Property WorkLoc() As String
            Get
                Return _workLoc
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WorkLoc", True)
                If value Is Nothing Then value = String.Empty
                If Not _workLoc.Equals(value) Then
                    _workLoc = value
                    PropertyHasChanged("WorkLoc")
                End If
            End Set
        End Property

        Public Property StoreLoc() As String
            Get
                Return _storeLoc
            End Get
            Set(ByVal value As String)
                CanWriteProperty("StoreLoc", True)
                If value Is Nothing Then value = String.Empty
                If Not _storeLoc.Equals(value) Then
                    _storeLoc = value
                    PropertyHasChanged("StoreLoc")
                End If
            End Set
        End Property

        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Suspend", True)
                If value Is Nothing Then value = String.Empty
                If Not _suspend.Equals(value) Then
                    _suspend = value
                    PropertyHasChanged("Suspend")
                End If
            End Set
        End Property

        Public Property Skills() As String
            Get
                Return _skills
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Skills", True)
                If value Is Nothing Then value = String.Empty
                If Not _skills.Equals(value) Then
                    _skills = value
                    PropertyHasChanged("Skills")
                End If
            End Set
        End Property

        Public Property LabExtDesc1() As String
            Get
                Return _labExtDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LabExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _labExtDesc1.Equals(value) Then
                    _labExtDesc1 = value
                    PropertyHasChanged("LabExtDesc1")
                End If
            End Set
        End Property

        Public Property LabExtDesc2() As String
            Get
                Return _labExtDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LabExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _labExtDesc2.Equals(value) Then
                    _labExtDesc2 = value
                    PropertyHasChanged("LabExtDesc2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text form of the SmartDate loaded from the integer LAB_DATE1 column. The setter relies
        ''' on SmartDate to parse the string.
        ''' </summary>
        Public Property LabDate1() As String
            Get
                Return _labDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LabDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _labDate1.Equals(value) Then
                    _labDate1.Text = value
                    PropertyHasChanged("LabDate1")
                End If
            End Set
        End Property

        Public Property LabDate2() As String
            Get
                Return _labDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LabDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _labDate2.Equals(value) Then
                    _labDate2.Text = value
                    PropertyHasChanged("LabDate2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only. It shows the stamp as fetched and has no way to be edited from outside.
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

        ''' <summary>
        ''' Identity value the CSLA base class uses for this object. Here it is the labor code.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _laborCode
        End Function

        ''' <summary>
        ''' Compares the trimmed labor code with the trimmed string form of any object, using VB
        ''' string operators. For example, the code "A1  " against "A2" compares "A1" with "A2" and
        ''' returns -1. A Nothing argument fails on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim IDString As String = IDObject.ToString
            Dim BOIDString As String = IDString.Trim
            If _laborCode.Trim < BOIDString Then
                Return -1
            ElseIf _laborCode.Trim > BOIDString Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' Builds validation rules from the field list of BusinessRules.ClassSchema(Of LBO),
        ''' attaching each rule by field name. Required fields get priority 0, regular-expression
        ''' checks priority 1 and lookup checks priority 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each B As BusinessRules.ClassField In BusinessRules.ClassSchema(Of LBO)._fieldList
                If B.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, B.FieldName, 0)
                If Not String.IsNullOrEmpty(B.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(B.FieldName, B.RegexPattern), 1)
                'Miscellaneous Rule
                Dim mapInfo As CATMAPInfo = Nothing
                ' The CATMAPInfoList test runs first, so a field mapped there gets the generic
                ' LKUInfoList check even when its name matches a specific case below. For example,
                ' a mapped "Vendor" field would not be checked against LA.CLInfoList.
                If CATMAPInfoList.ContainsCode(B.FieldName, mapInfo) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, B.FieldName, 2)
                ElseIf B.FieldName = "EmplCode" Then
                    ValidationRules.AddRule(AddressOf HR.EMPInfoList.ContainsLiveCode, B.FieldName, 2)
                ElseIf B.FieldName = "Vendor" Then
                    ValidationRules.AddRule(AddressOf LA.CLInfoList.ContainsCode, B.FieldName, 2)
                ElseIf B.FieldName = "WorkLoc" Then
                    ValidationRules.AddRule(AddressOf HR.WLOInfoList.ContainsCode, B.FieldName, 2)
                ElseIf B.FieldName = "StoreLoc" Then
                    ValidationRules.AddRule(AddressOf LOCInfoList.ContainsCode, B.FieldName, 2)
                ElseIf B.FieldName = "ContactCode" Then
                    ValidationRules.AddRule(AddressOf LA.CNTInfoList.ContainsCode, B.FieldName, 2)
                End If
            Next

            ' Base rules are added after the schema-driven ones.
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Returns an object from the default constructor without going through the data portal, so
        ''' no key check runs and no rules are checked.
        ''' </summary>
        Public Shared Function BlankLBO() As LBO
            Return New LBO
        End Function

        ''' <summary>
        ''' Refuses a labor code that already has a row for the current BE code, raising a
        ''' SecurityException with the NOACCESS text. Otherwise the data portal runs
        ''' DataPortal_Create with the code.
        ''' </summary>
        Public Shared Function NewLBO(ByVal pLaborCode As String) As LBO
            If KeyDuplicated(pLaborCode) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LBO")))
            Return DataPortal.Create(Of LBO)(New Criteria(pLaborCode))
        End Function

        ''' <summary>
        ''' Trims the incoming ID before delegating, so " L1 " becomes "L1". A Nothing ID fails on
        ''' Trim.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As LBO
            Dim BOID As String = ID.Trim
            Return NewLBO(BOID)
        End Function

        ''' <summary>
        ''' Fetches through the data portal. When no row matches, the returned object keeps its new
        ''' state, because MarkOld is called only after a row is read.
        ''' </summary>
        Public Shared Function GetLBO(ByVal pLaborCode As String) As LBO
            Return DataPortal.Fetch(Of LBO)(New Criteria(pLaborCode))
        End Function

        ''' <summary>
        ''' Same trimming as NewBO, so a key padded with spaces still matches the row.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As LBO
            Dim BOID As String = ID.Trim
            Return GetLBO(BOID)
        End Function

        ''' <summary>
        ''' Deletes directly through DataPortal_Delete without loading the object. The server-side
        ''' cache is cleared in DataPortal_OnDataPortalInvokeComplete.
        ''' </summary>
        Public Shared Sub DeleteLBO(ByVal pLaborCode As String)
            DataPortal.Delete(New Criteria(pLaborCode))
        End Sub

        ''' <summary>
        ''' Rejects an unchanged object and an unsavable one with localized ValidationExceptions,
        ''' and commits pending edit levels with ApplyEdit. It then clears the LBOInfoList cache and
        ''' lets the base class call insert, update or DeleteSelf. As with any CSLA save, the caller
        ''' must use the returned instance.
        ''' </summary>
        Public Overrides Function Save() As LBO
            If Not MyBase.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not MyBase.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LBO")))
            MyBase.ApplyEdit()
            LBOInfoList.InvalidateCache()
            Return MyBase.Save
        End Function

        ''' <summary>
        ''' Makes a deep copy through the base Clone and gives it the trimmed new code. The copy is
        ''' marked new, so saving it runs the insert procedure under the new key. Rules are not
        ''' rechecked for the copy.
        ''' </summary>
        Public Function CloneLBO(ByVal ID As String) As LBO
            Dim BOInfo As LBO = MyBase.Clone
            Dim BOID As String = ID.Trim
            BOInfo._laborCode = BOID
            ' MarkNew also marks the copy dirty, which Save requires before it will proceed.
            BOInfo.MarkNew()
            BOInfo.ApplyEdit()
            Return BOInfo
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the caller's side, since it needs no database. CheckRules
        ''' runs every rule, so a new object reports broken rules such as empty required fields
        ''' right away.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _laborCode = criteria._laborCode
            MyBase.ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using sqlCommand As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    ' The SQL is kept in an XML literal, and Value.Trim yields the plain
                    ' statement. Both keys go in as parameters, with Nothing replaced by an empty
                    ' string.
                    sqlCommand.CommandText = <SqlText>SELECT * FROM velvatix_EAM_LABOR WHERE DTB=@DTB AND LABOR_CODE=@LABOR_CODE</SqlText>.Value.Trim
                    sqlCommand.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))
                    ' SafeDataReader returns default values for NULL columns, so FetchObject gets
                    ' empty strings and zeros instead of DBNull.
                    Using dr As New Csla.Data.SafeDataReader(sqlCommand.ExecuteReader)
                        ' Only the first row is read. MarkOld clears the new and dirty flags, so a
                        ' later Save goes down the update path.
                        If dr.Read Then FetchObject(dr) : MarkOld()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies one row into the fields. Text columns are TrimEnd'ed to drop trailing padding, so
        ''' a value read back compares equal to the same value typed without spaces.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            _laborCode = dr.GetString("LABOR_CODE").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _craft = dr.GetString("CRAFT").TrimEnd
            _labType = dr.GetString("LAB_TYPE").TrimEnd
            _outSide = dr.GetString("OUT_SIDE").TrimEnd
            _calCode = dr.GetString("CAL_CODE").TrimEnd
            _address1 = dr.GetString("ADDRESS1").TrimEnd
            _address2 = dr.GetString("ADDRESS2").TrimEnd
            _address3 = dr.GetString("ADDRESS3").TrimEnd
            _homePhone = dr.GetString("HOME_PHONE").TrimEnd
            _workPhone = dr.GetString("WORK_PHONE").TrimEnd
            _cellPhone = dr.GetString("CELL_PHONE").TrimEnd
            _email = dr.GetString("EMAIL").TrimEnd
            ' Numeric and integer-date columns are turned into strings and assigned through Text,
            ' so the helper types parse them the same way they parse user input.
            _quantity.Text = CStr(dr.GetInt32("QUANTITY"))
            _payRate.Text = CStr(dr.GetDecimal("PAY_RATE"))
            _otScale.Text = CStr(dr.GetDecimal("OT_SCALE"))
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            _supervisor = dr.GetString("SUPERVISOR").TrimEnd
            _contactCode = dr.GetString("CONTACT_CODE").TrimEnd
            _vendor = dr.GetString("VENDOR").TrimEnd
            _workLoc = dr.GetString("WORK_LOC").TrimEnd
            _storeLoc = dr.GetString("STORE_LOC").TrimEnd
            _suspend = dr.GetString("SUSPEND").TrimEnd
            _skills = dr.GetString("SKILLS").TrimEnd
            _labExtDesc1 = dr.GetString("LAB_EXT_DESC1").TrimEnd
            _labExtDesc2 = dr.GetString("LAB_EXT_DESC2").TrimEnd
            _labDate1.Text = CStr(dr.GetInt32("LAB_DATE1"))
            _labDate2.Text = CStr(dr.GetInt32("LAB_DATE2"))
            _updated.Text = CStr(dr.GetInt32("UPDATED"))
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        End Sub

        ''' <summary>
        ''' Runs the insert-or-update stored procedure inside the shared lock. The connection and
        ''' command are disposed by the Using blocks when the call ends.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            SyncLock _lockObj
                Using cm As ConnectionManager = ConnectionManager.GetManager
                    Using sqlCommand As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                        sqlCommand.CommandType = CommandType.StoredProcedure
                        sqlCommand.CommandText = "velvatix_LBO_InsertUpdate"
                        AddInsertParameters(sqlCommand)
                        sqlCommand.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds one parameter per column. Strings are trimmed at both ends, numeric and date fields
        ''' send DBValue, and the update stamp is always the current time and the current user from
        ''' velvatixContext rather than the values held in the object.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@LABOR_CODE", _laborCode.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@CRAFT", _craft.Trim)
            cm.Parameters.AddWithValue("@LAB_TYPE", _labType.Trim)
            cm.Parameters.AddWithValue("@OUT_SIDE", _outSide.Trim)
            cm.Parameters.AddWithValue("@CAL_CODE", _calCode.Trim)
            cm.Parameters.AddWithValue("@ADDRESS1", _address1.Trim)
            cm.Parameters.AddWithValue("@ADDRESS2", _address2.Trim)
            cm.Parameters.AddWithValue("@ADDRESS3", _address3.Trim)
            cm.Parameters.AddWithValue("@HOME_PHONE", _homePhone.Trim)
            cm.Parameters.AddWithValue("@WORK_PHONE", _workPhone.Trim)
            cm.Parameters.AddWithValue("@CELL_PHONE", _cellPhone.Trim)
            cm.Parameters.AddWithValue("@EMAIL", _email.Trim)
            cm.Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
            cm.Parameters.AddWithValue("@PAY_RATE", _payRate.DBValue)
            cm.Parameters.AddWithValue("@OT_SCALE", _otScale.DBValue)
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
            cm.Parameters.AddWithValue("@SUPERVISOR", _supervisor.Trim)
            cm.Parameters.AddWithValue("@CONTACT_CODE", _contactCode.Trim)
            cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
            cm.Parameters.AddWithValue("@WORK_LOC", _workLoc.Trim)
            cm.Parameters.AddWithValue("@STORE_LOC", _storeLoc.Trim)
            cm.Parameters.AddWithValue("@SUSPEND", _suspend)
            cm.Parameters.AddWithValue("@SKILLS", _skills.Trim)
            cm.Parameters.AddWithValue("@LAB_EXT_DESC1", _labExtDesc1.Trim)
            cm.Parameters.AddWithValue("@LAB_EXT_DESC2", _labExtDesc2.Trim)
            cm.Parameters.AddWithValue("@LAB_DATE1", _labDate1.DBValue)
            cm.Parameters.AddWithValue("@LAB_DATE2", _labDate2.DBValue)
            cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
            cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@REC_TYPE", _recType)
        End Sub

        ''' <summary>
        ''' Updates reuse the insert path, so the stored procedure decides whether a row already
        ''' exists.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' The base Save calls this when the object was marked for deletion. It deletes by the
        ''' object's own code.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_laborCode))
        End Sub

        ''' <summary>
        ''' Deletes by DTB and labor code using parameters. A code with no matching row affects no
        ''' rows and raises nothing.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using sqlCommand As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    sqlCommand.CommandText = <SqlText>DELETE velvatix_EAM_LABOR WHERE DTB=@DTB AND LABOR_CODE=@LABOR_CODE</SqlText>.Value.Trim
                    sqlCommand.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))
                    sqlCommand.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' The cache is cleared only when running on the server, after every data portal
            ' operation on this type. Save clears the caller's copy itself.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then LBOInfoList.InvalidateCache()
        End Sub

        ''' <summary>
        ''' Answers from the cached LBOInfoList, not from the database, unlike KeyDuplicated.
        ''' </summary>
        Public Shared Function Exists(ByVal pLaborCode As String) As Boolean
            Dim ClassInfo As LBOInfo = Nothing
            Return LBOInfoList.ContainsCode(pLaborCode, ClassInfo)
        End Function

        Public Shared Function KeyDuplicated(ByVal pLaborCode As String) As Boolean
            ' Builds the query as text. The BE code comes from velvatixContext and single quotes
            ' in the labor code are doubled, so O'NEIL becomes 'O''NEIL'. Nothing is treated as an
            ' empty code, and any count above zero means the key is taken.
            Dim sqlText As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_LABOR WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND  LABOR_CODE='<%= If(pLaborCode, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
            Return SQLCommander.GetScalarInteger(sqlText, "") > 0
        End Function

#End Region

#Region "IGenPartObject"
        ''' <summary>
        ''' Gives generic callers CloneLBO's behaviour, returned as Object.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneLBO(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Private explicit implementation. Interface callers reach GetBO through getBO1, which
        ''' trims the id.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        ''' <summary>
        ''' The command list is whatever StandardReferenceCommands returns.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(LBO).ToString
        End Function

        ''' <summary>
        ''' The full type name, passed through the Leaf extension.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(LBO).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Returns the LBOInfoList as the list used for queries over this type.
            Return LBOInfoList.GetLBOInfoList
        End Function
#End Region
#Region "IDocLink"
        ''' <summary>
        ''' The labor code serves as this record's document-link reference.
        ''' </summary>
        Public Function Get_DOL_Reference() As System.String Implements IDocLink.Get_DOL_Reference
            Return _laborCode
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            ' String.Format with only a format string returns that text, here the type name passed
            ' through Leaf.
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function
#End Region

        ''' <summary>
        ''' Every property change lands here before the base notification, and the handler for
        ''' WPL_PropertyChanged is attached once. The dependent-field rules below therefore run
        ''' through this event rather than from each setter.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            ' Removing first makes the add idempotent. The subscription is made here, on the first
            ' change, rather than at construction or after fetch.
            RemoveHandler PropertyChanged, AddressOf WPL_PropertyChanged
            AddHandler PropertyChanged, AddressOf WPL_PropertyChanged
            ' The base call comes after the handler is attached, so even the first change raises
            ' PropertyChanged with WPL_PropertyChanged already listening.
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Values are written through the public setters, so each cascaded edit is authorized,
        ''' marks the object dirty and raises its own event. No property set here is handled by this
        ''' Select, so the cascade stops after one step.
        ''' </summary>
        Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case "Vendor"
                    ' Any non-empty vendor, for example "V100", sets OutSide to "Y". Clearing the
                    ' vendor clears OutSide.
                    If Not String.IsNullOrEmpty(_vendor) Then
                        OutSide = "Y"
                    Else
                        OutSide = String.Empty
                    End If
                Case "Craft"
                    If Not String.IsNullOrEmpty(Craft) Then
                        ' Looks up the craft's info record and copies its calendar code, pay rate
                        ' and overtime scale, each through its own setter.
                        Dim crf As CRFInfo = CRFInfoList.GetCRFInfo(Craft)
                        CalCode = crf.CalCode
                        PayRate = crf.PayRate
                        OtScale = crf.OtScale
                    End If
            End Select
        End Sub


#Region "  Criteria  "
        ''' <summary>
        ''' Serializable so the data portal can pass it to a remote server. It carries only the
        ''' labor code; DTB comes from the object's own field.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _laborCode As String = String.Empty
            Public Sub New(ByVal pLaborCode As String)
                _laborCode = pLaborCode
            End Sub
        End Class

#End Region
    End Class
End Namespace
