' Holds one employee insurance record as an editable Csla business object, loaded from and saved
' to the velvatix_HR_EMPL_INS table and keyed by the DTB code plus an integer LINE_NO. Callers get
' instances from the shared factories (NewINS, GetINS, BlankINS, or the string-ID interface
' versions), edit the string-typed properties, and call Save. Csla's data portal then routes the
' save to DataPortal_Insert, DataPortal_Update or DataPortal_DeleteSelf. Validation rules are
' built per field from ClassSchema metadata, so required, pattern and lookup checks come from the
' schema rather than being listed here. Insert and update share one stored procedure and one
' parameter builder, and each completed portal call on the server clears the INSInfoList cache.
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.Common
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Namespace HR
''' <summary>
''' Serializable is needed because Csla's data portal and Clone move the object by serialization, so
''' every field, including the captured DTB code, travels with it.
''' </summary>
<Serializable()> _
Public Class INS
  Inherits BusinessBase(Of INS)
  Implements IGenPartObject
  Implements IComparable
  Implements IDocLink

#Region " Business Properties "
  ''' <summary>
  ''' The business-entity code is captured when the instance is constructed and is used as the DTB
  ''' key in every query and write. A deserialized copy keeps the captured value and does not reread
  ''' the context.
  ''' </summary>
  Private _DTB As String = velvatixContext.CurrentBECode
  
  Private _lineNo As Integer
  ''' <summary>
  ''' Marks LineNo as the primary key but not an identity column for data-bound designers. The value
  ''' is assigned by DataPortal_Insert, not by the database.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property LineNo() As Integer
    Get
      Return _lineNo
    End Get
  End Property
  
  Private _insRegNo As String = String.Empty
  ''' <summary>
  ''' Each string property below follows one pattern: check write permission, turn Nothing into an
  ''' empty string, and call PropertyHasChanged only when the value really differs. Assigning the
  ''' same text therefore leaves IsDirty untouched and reruns no rules.
  ''' </summary>
  Public Property InsRegNo() As String
    Get
      Return _insRegNo
    End Get
    Set(ByVal value As String)
      ' Csla's CanWriteProperty(True) throws when the current user may not write this property, so
      ' the field is left unchanged in that case.
      Me.CanWriteProperty(True)
      ' Normalising Nothing to an empty string keeps the field non-null, so the Equals call on the
      ' next line and the Trim calls in AddInsertParameters cannot fail on a null field.
      If value Is Nothing Then value = String.Empty
      If Not _insRegNo.Equals(value) Then
        _insRegNo = value
        ' PropertyHasChanged marks the object dirty and reruns the validation rules registered for
        ' "InsRegNo" in AddBusinessRules.
        Me.PropertyHasChanged("InsRegNo")
      End If
    End Set
  End Property
  
  Private _insType As String = String.Empty
  Public Property InsType() As String
    Get
      Return _insType
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _insType.Equals(value) Then
        _insType = value
        Me.PropertyHasChanged("InsType")
      End If
    End Set
  End Property
  
  Private _insStatus As String = String.Empty
  Public Property InsStatus() As String
    Get
      Return _insStatus
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _insStatus.Equals(value) Then
        _insStatus = value
        Me.PropertyHasChanged("InsStatus")
      End If
    End Set
  End Property
  
  Private _issuedDate As Helper.SmartDate
  ''' <summary>
  ''' Date properties are exposed as text and stored in a Helper.SmartDate. The getter returns the
  ''' SmartDate's Text, and the setter assigns Text only when the incoming string differs from the
  ''' current value.
  ''' </summary>
  Public Property IssuedDate() As String
    Get
      Return _issuedDate.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _issuedDate.Equals(value) Then
        _issuedDate.Text = value
        Me.PropertyHasChanged("IssuedDate")
      End If
    End Set
  End Property
  
  Private _issuedBy As String = String.Empty
  Public Property IssuedBy() As String
    Get
      Return _issuedBy
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _issuedBy.Equals(value) Then
        _issuedBy = value
        Me.PropertyHasChanged("IssuedBy")
      End If
    End Set
  End Property
  
  Private _startDate As Helper.SmartDate
  Public Property StartDate() As String
    Get
      Return _startDate.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _startDate.Equals(value) Then
        _startDate.Text = value
        Me.PropertyHasChanged("StartDate")
      End If
    End Set
  End Property
  
  Private _expiryDate As Helper.SmartDate
  Public Property ExpiryDate() As String
    Get
      Return _expiryDate.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _expiryDate.Equals(value) Then
        _expiryDate.Text = value
        Me.PropertyHasChanged("ExpiryDate")
      End If
    End Set
  End Property
  
  Private _receivingDate As Helper.SmartDate
  Public Property ReceivingDate() As String
    Get
      Return _receivingDate.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _receivingDate.Equals(value) Then
        _receivingDate.Text = value
        Me.PropertyHasChanged("ReceivingDate")
      End If
    End Set
  End Property
  
  Private _returnDate As Helper.SmartDate
  Public Property ReturnDate() As String
    Get
      Return _returnDate.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _returnDate.Equals(value) Then
        _returnDate.Text = value
        Me.PropertyHasChanged("ReturnDate")
      End If
    End Set
  End Property
  
  Private _emplCode As String = String.Empty
  Public Property EmplCode() As String
    Get
      Return _emplCode
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _emplCode.Equals(value) Then
        _emplCode = value
        Me.PropertyHasChanged("EmplCode")
      End If
    End Set
  End Property
  
  ''' <summary>
  ''' Numeric properties use SmartFloat in the same way as the dates: text in and out, with DBValue
  ''' used when the value is written to the database.
  ''' </summary>
  Private _empPercent As SmartFloat
  Public Property EmpPercent() As String
    Get
      Return _empPercent.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _empPercent.Equals(value) Then
        _empPercent.Text = value
        Me.PropertyHasChanged("EmpPercent")
      End If
    End Set
  End Property
  
  Private _comPercent As SmartFloat
  Public Property ComPercent() As String
    Get
      Return _comPercent.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _comPercent.Equals(value) Then
        _comPercent.Text = value
        Me.PropertyHasChanged("ComPercent")
      End If
    End Set
  End Property
  
  Private _hospital As String = String.Empty
  Public Property Hospital() As String
    Get
      Return _hospital
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _hospital.Equals(value) Then
        _hospital = value
        Me.PropertyHasChanged("Hospital")
      End If
    End Set
  End Property
  
  Private _notes As String = String.Empty
  Public Property Notes() As String
    Get
      Return _notes
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _notes.Equals(value) Then
        _notes = value
        Me.PropertyHasChanged("Notes")
      End If
    End Set
  End Property
  
  Private _extValue1 As SmartFloat
  Public Property ExtValue1() As String
    Get
      Return _extValue1.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extValue1.Equals(value) Then
        _extValue1.Text = value
        Me.PropertyHasChanged("ExtValue1")
      End If
    End Set
  End Property
  
  Private _extValue2 As SmartFloat
  Public Property ExtValue2() As String
    Get
      Return _extValue2.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extValue2.Equals(value) Then
        _extValue2.Text = value
        Me.PropertyHasChanged("ExtValue2")
      End If
    End Set
  End Property
  
  Private _extValue3 As SmartFloat
  Public Property ExtValue3() As String
    Get
      Return _extValue3.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extValue3.Equals(value) Then
        _extValue3.Text = value
        Me.PropertyHasChanged("ExtValue3")
      End If
    End Set
  End Property
  
  Private _extValue4 As SmartFloat
  Public Property ExtValue4() As String
    Get
      Return _extValue4.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extValue4.Equals(value) Then
        _extValue4.Text = value
        Me.PropertyHasChanged("ExtValue4")
      End If
    End Set
  End Property
  
  Private _extValue5 As SmartFloat
  Public Property ExtValue5() As String
    Get
      Return _extValue5.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extValue5.Equals(value) Then
        _extValue5.Text = value
        Me.PropertyHasChanged("ExtValue5")
      End If
    End Set
  End Property
  
  Private _extDesc1 As String = String.Empty
  Public Property ExtDesc1() As String
    Get
      Return _extDesc1
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc1.Equals(value) Then
        _extDesc1 = value
        Me.PropertyHasChanged("ExtDesc1")
      End If
    End Set
  End Property
  
  Private _extDesc2 As String = String.Empty
  Public Property ExtDesc2() As String
    Get
      Return _extDesc2
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc2.Equals(value) Then
        _extDesc2 = value
        Me.PropertyHasChanged("ExtDesc2")
      End If
    End Set
  End Property
  
  Private _extDesc3 As String = String.Empty
  Public Property ExtDesc3() As String
    Get
      Return _extDesc3
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc3.Equals(value) Then
        _extDesc3 = value
        Me.PropertyHasChanged("ExtDesc3")
      End If
    End Set
  End Property
  
  Private _extDesc4 As String = String.Empty
  Public Property ExtDesc4() As String
    Get
      Return _extDesc4
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc4.Equals(value) Then
        _extDesc4 = value
        Me.PropertyHasChanged("ExtDesc4")
      End If
    End Set
  End Property
  
  Private _extDesc5 As String = String.Empty
  Public Property ExtDesc5() As String
    Get
      Return _extDesc5
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc5.Equals(value) Then
        _extDesc5 = value
        Me.PropertyHasChanged("ExtDesc5")
      End If
    End Set
  End Property
  
  Private _extDate1 As Helper.SmartDate
  Public Property ExtDate1() As String
    Get
      Return _extDate1.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDate1.Equals(value) Then
        _extDate1.Text = value
        Me.PropertyHasChanged("ExtDate1")
      End If
    End Set
  End Property
  
  Private _extDate2 As Helper.SmartDate
  Public Property ExtDate2() As String
    Get
      Return _extDate2.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDate2.Equals(value) Then
        _extDate2.Text = value
        Me.PropertyHasChanged("ExtDate2")
      End If
    End Set
  End Property
  
  Private _extDate3 As Helper.SmartDate
  Public Property ExtDate3() As String
    Get
      Return _extDate3.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDate3.Equals(value) Then
        _extDate3.Text = value
        Me.PropertyHasChanged("ExtDate3")
      End If
    End Set
  End Property
  
  Private _extDate4 As Helper.SmartDate
  Public Property ExtDate4() As String
    Get
      Return _extDate4.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDate4.Equals(value) Then
        _extDate4.Text = value
        Me.PropertyHasChanged("ExtDate4")
      End If
    End Set
  End Property
  
  Private _extDate5 As Helper.SmartDate
  Public Property ExtDate5() As String
    Get
      Return _extDate5.Text
    End Get
    Set(ByVal value As String)
      Me.CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDate5.Equals(value) Then
        _extDate5.Text = value
        Me.PropertyHasChanged("ExtDate5")
      End If
    End Set
  End Property
  
  ''' <summary>
  ''' Updated and UpdatedBy are only filled from the database in FetchObject. On save,
  ''' AddInsertParameters sends the current time and user instead, so these fields keep their old
  ''' values until the next fetch.
  ''' </summary>
  Private _updated As Integer
  Public ReadOnly Property Updated() As Integer
    Get
      Return _updated
    End Get
  End Property
  
  Private _updatedBy As String = String.Empty
  Public ReadOnly Property UpdatedBy() As String
    Get
      Return _updatedBy
    End Get
  End Property
  
#End Region
  ' optionally overload this for a more appropriate identifier
  Protected Overrides Function GetIdValue() As Object
    ' Csla uses this value as the object's identity for equality, so two instances with the same
    ' LineNo count as equal.
    Return _lineNo
  End Function
#Region " Shared Methods "
  ''' <summary>
  ''' Orders records by insurance registration number, with both sides trimmed. The other side is
  ''' another INS's registration number or, for any other object, its ToString.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer _
    Implements IComparable.CompareTo
    Dim strComparison As String = If(TypeOf IDObject Is INS, DirectCast(IDObject, INS)._insRegNo, IDObject.ToString)
    Dim stripped As String
    stripped = strComparison.Trim
    ' The text comparison uses the project's Option Compare setting. For example, " A01" against
    ' "A02" trims to "A01" < "A02" and returns -1.
    If _insRegNo.Trim < stripped Then Return -1
    If _insRegNo.Trim > stripped Then Return 1
    Return 0
  End Function
  ''' <summary>
  ''' Builds the rules from the schema field list instead of naming properties here. Csla runs lower
  ''' priority numbers first, so the required check (0) runs before the pattern and employee checks
  ''' (1) and the lookup check (2).
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    For Each fld As ClassField In ClassSchema(Of INS)._fieldList
      If fld.Required Then
        ValidationRules.AddRule( _
          AddressOf CommonRules.StringRequired, _
          fld.FieldName, 0)
      End If
      ' A pattern rule is added only for fields whose schema entry carries a non-empty regex.
      If Not String.IsNullOrEmpty(fld.RegexPattern) Then
        ValidationRules.AddRule( _
          AddressOf CommonRules.RegExMatch, _
          New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
      End If
      ' Fields mapped to a lookup category must hold a live lookup code. The EmplCode employee
      ' check in the ElseIf applies only when EmplCode itself is not category-mapped.
      If CATMAPInfoList.ContainsCode(fld) Then
        ValidationRules.AddRule( _
          AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
      ElseIf fld.FieldName = "EmplCode" Then
        ValidationRules.AddRule( _
          AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
      End If
    Next
    ' The base call comes last so that any rules it adds sit after the schema-driven ones.
    MyBase.AddBusinessRules()
  End Sub
  ''' <summary>
  ''' Creates an instance without the data portal and runs every rule at once, so a bound form shows
  ''' broken rules for empty required fields before the user types anything.
  ''' </summary>
  Public Shared Function BlankINS() As INS
    Dim aBlankINS As New INS
    aBlankINS.ValidationRules.CheckRules()
    Return aBlankINS
  End Function

  ''' <summary>
  ''' Takes the line number as a string. The Criteria constructor converts it with ToInteger.
  ''' </summary>
  Public Shared Function NewINS(ByVal pLineNo As String) As INS
    ' An existing row with the same DTB and LINE_NO is reported as a SecurityException carrying
    ' the NOACCESS resource text, not as a validation error.
    If KeyDuplicated(pLineNo) Then
      Throw New System.Security.SecurityException( _
        String.Format(SatResourceProxy.ResStr("NOACCESS"), _
          SatResourceProxy.ResStr("INS")))
    End If
    ' DataPortal_Create is RunLocal, so this runs on the client and only sets the line number and
    ' checks rules. The number given here is replaced by MAX(LINE_NO)+1 when DataPortal_Insert
    ' runs.
    Return DataPortal.Create(Of INS)(New Criteria(pLineNo))
  End Function

  ' Interface version  
  Public Shared Function NewBO(ByVal ID As String) As INS
    ' The ID goes through ToInteger and then back to a string, so NewINS receives the integer form
    ' of the ID.
    Return INS.NewINS(CStr(ID.ToInteger))
  End Function

  ''' <summary>
  ''' If no row matches, DataPortal_Fetch leaves the object at its default values, so the caller
  ''' gets an empty INS rather than an error.
  ''' </summary>
  Public Shared Function GetINS(ByVal pLineNo As String) As INS
    Return DataPortal.Fetch(Of INS)(New Criteria(pLineNo))
  End Function

  ' interface version
  Public Shared Function GetBO(ByVal ID As String) As INS
    Dim strID As String
    ' strID is a String, so the integer result of ToInteger is implicitly converted back to text
    ' before GetINS is called.
    strID = ID.ToInteger
    GetBO = GetINS(strID)
  End Function
  ''' <summary>
  ''' Deletes by criteria without loading the record. The portal creates a fresh instance whose DTB
  ''' comes from the current context.
  ''' </summary>
  Public Shared Sub DeleteINS(ByVal pLineNo As String)
    DataPortal.Delete(New Criteria(pLineNo))
  End Sub

  Public Overrides Function Save() As INS
    ' Saving an unchanged object is rejected with a NOTDIRTY ValidationException instead of being
    ' ignored silently.
    If Not IsDirty Then Throw New ValidationException( _
      SatResourceProxy.ResStr("NOTDIRTY"))
    ' IsSavable is false when any rule is broken (or the object is busy). The message formats the
    ' INVALID resource with the INS resource name.
    If Not IsSavable Then Throw New ValidationException( _
      String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("INS")))
    ' Commits any open BeginEdit levels, because Csla refuses to save a root object that is still
    ' being edited.
    ApplyEdit()
    ' The cached INSInfoList is cleared before the save is sent, in addition to the server-side
    ' clearing in DataPortal_OnDataPortalInvokeComplete.
    INSInfoList.InvalidateCache()
    Return MyBase.Save
  End Function
  ''' <summary>
  ''' Copies this record into a new unsaved object. The copy gets a fresh line number from
  ''' DataPortal_Insert when it is saved.
  ''' </summary>
  Public Function CloneINS(ByVal ID As String) As INS
    Dim newItem As INS
    ' Csla's Clone makes a deep copy through serialization, so the copy keeps this object's DTB
    ' and all field values.
    newItem = MyBase.Clone
    ' Nothing for an Integer is 0. The real line number is assigned by DataPortal_Insert on the
    ' first save.
    newItem._lineNo = Nothing
    newItem._insStatus = String.Empty
    ' MarkNew makes the next Save route to DataPortal_Insert rather than DataPortal_Update, which
    ' would otherwise overwrite the source row.
    newItem.MarkNew()
    newItem.ApplyEdit()
    Return newItem
  End Function
#End Region

#Region " Data Access "
  ' called to create a new object
  <RunLocal()> _
  Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    ' Only the key is set. Every other field keeps its initialiser value, which is String.Empty
    ' for the text fields.
    _lineNo = criteria._lineNo
    ' Running the rules here makes a new object start out invalid when schema-required fields are
    ' empty.
    ValidationRules.CheckRules()
  End Sub

  ' called to retrieve an existing object
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand
        ' Both parts of the composite key are bound as parameters, and at most one row is
        ' expected.
        cm.CommandText = <Script>SELECT * FROM velvatix_HR_EMPL_INS WHERE DTB=@DTB AND LINE_NO=@LINE_NO</Script>.Value.Trim
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
        Using dr As New SafeDataReader(cm.ExecuteReader)
          ' When no row is read, FetchObject is skipped and no exception is raised.
          If dr.Read Then
            FetchObject(dr)
          End If
        End Using
      End Using
    End Using
  End Sub
  ' load data to object
  Private Sub FetchObject(ByVal dr As SafeDataReader)
    ' Column names must match the table exactly, because the SafeDataReader is read by name after
    ' SELECT *.
    _lineNo = dr.GetInt32("LINE_NO")
    ' The registration number keeps its leading spaces (TrimEnd only), while the other text
    ' columns are fully trimmed. CompareTo trims again before it compares.
    _insRegNo = dr.GetString("INS_REG_NO").TrimEnd
    _insType = dr.GetString("INS_TYPE").Trim
    _insStatus = dr.GetString("INS_STATUS").Trim
    ' Dates are stored as integers in the table and assigned to SmartDate.Text.
    ' AddInsertParameters writes them back through DBValue.
    _issuedDate.Text = dr.GetInt32("ISSUED_DATE")
    _issuedBy = dr.GetString("ISSUED_BY").Trim
    _startDate.Text = dr.GetInt32("START_DATE")
    _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
    _receivingDate.Text = dr.GetInt32("RECEIVING_DATE")
    _returnDate.Text = dr.GetInt32("RETURN_DATE")
    _emplCode = dr.GetString("EMPL_CODE").Trim
    ' Decimal columns are loaded into SmartFloat through its Text property.
    _empPercent.Text = dr.GetDecimal("EMP_PERCENT")
    _comPercent.Text = dr.GetDecimal("COM_PERCENT")
    _hospital = dr.GetString("HOSPITAL").Trim
    _notes = dr.GetString("NOTES").Trim
    _extValue1.Text = dr.GetDecimal("EXT_VALUE1")
    _extValue2.Text = dr.GetDecimal("EXT_VALUE2")
    _extValue3.Text = dr.GetDecimal("EXT_VALUE3")
    _extValue4.Text = dr.GetDecimal("EXT_VALUE4")
    _extValue5.Text = dr.GetDecimal("EXT_VALUE5")
    _extDesc1 = dr.GetString("EXT_DESC1").Trim
    _extDesc2 = dr.GetString("EXT_DESC2").Trim
    _extDesc3 = dr.GetString("EXT_DESC3").Trim
    _extDesc4 = dr.GetString("EXT_DESC4").Trim
    _extDesc5 = dr.GetString("EXT_DESC5").Trim
    _extDate1.Text = dr.GetInt32("EXT_DATE1")
    _extDate2.Text = dr.GetInt32("EXT_DATE2")
    _extDate3.Text = dr.GetInt32("EXT_DATE3")
    _extDate4.Text = dr.GetInt32("EXT_DATE4")
    _extDate5.Text = dr.GetInt32("EXT_DATE5")
    ' The integer UPDATED column is read into _updated, the stamp that AddInsertParameters writes
    ' from Now.ToSunDate.
    _updated = dr.GetInt32("UPDATED")
    _updatedBy = dr.GetString("UPDATED_BY").Trim
  End Sub
  ' called to insert an object into the database
  Protected Overrides Sub DataPortal_Insert()
    ' Both commands use the same ConnectionManager, so the max lookup and the insert run on one
    ' connection.
    Using cn As ConnectionManager = ConnectionManager.GetManager
      Dim strMax As String
      ' get max line_no
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.Text
        ' The new line number is one higher than the largest existing LINE_NO within the current
        ' DTB only, so numbering is separate for each business-entity code.
        cm.CommandText = <SqlText>SELECT MAX(LINE_NO) FROM velvatix_HR_EMPL_INS WHERE DTB=@DTB</SqlText>.Value.Trim
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        ' MAX returns no value when the DTB has no rows. The "0" fallback passed to DNz then makes
        ' the first line number 1.
        strMax = DNz(cm.ExecuteScalar, CStr(0))
        _lineNo = CDbl(strMax) + 1
      End Using
      ' The insert uses the same stored procedure as DataPortal_Update and differs only in having
      ' just set _lineNo.
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_EMP_INS_InsertUpdate"
        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub
  ''' <summary>
  ''' Shared by insert, update and delete. Text values are trimmed and the smart types are sent
  ''' through DBValue, and every parameter name must match the stored procedure's parameters.
  ''' </summary>
  Private Sub AddInsertParameters(ByVal cm As SqlCommand)
    cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
    ' The DTB and LINE_NO sent here decide which row the stored procedure inserts or updates.
    cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
    cm.Parameters.AddWithValue("@INS_REG_NO", _insRegNo.Trim)
    cm.Parameters.AddWithValue("@INS_TYPE", _insType.Trim)
    cm.Parameters.AddWithValue("@INS_STATUS", _insStatus.Trim)
    cm.Parameters.AddWithValue("@ISSUED_DATE", _issuedDate.DBValue)
    cm.Parameters.AddWithValue("@ISSUED_BY", _issuedBy.Trim)
    cm.Parameters.AddWithValue("@START_DATE", _startDate.DBValue)
    cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
    cm.Parameters.AddWithValue("@RECEIVING_DATE", _receivingDate.DBValue)
    cm.Parameters.AddWithValue("@RETURN_DATE", _returnDate.DBValue)
    cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
    cm.Parameters.AddWithValue("@EMP_PERCENT", _empPercent.DBValue)
    cm.Parameters.AddWithValue("@COM_PERCENT", _comPercent.DBValue)
    cm.Parameters.AddWithValue("@HOSPITAL", _hospital.Trim)
    cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
    cm.Parameters.AddWithValue("@EXT_VALUE1", _extValue1.DBValue)
    cm.Parameters.AddWithValue("@EXT_VALUE2", _extValue2.DBValue)
    cm.Parameters.AddWithValue("@EXT_VALUE3", _extValue3.DBValue)
    cm.Parameters.AddWithValue("@EXT_VALUE4", _extValue4.DBValue)
    cm.Parameters.AddWithValue("@EXT_VALUE5", _extValue5.DBValue)
    cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim)
    cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
    cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
    cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
    cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
    cm.Parameters.AddWithValue("@EXT_DATE5", _extDate5.DBValue)
    ' The audit stamp always comes from the current time and user, not from the _updated and
    ' _updatedBy fields.
    cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
    cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
  End Sub

  ' called to update an object inside the database.
  Protected Overrides Sub DataPortal_Update()
    ' Updates go through the same stored procedure and parameters as inserts, and the row is
    ' identified by the object's own DTB and _lineNo.
    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_EMP_INS_InsertUpdate"
        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  ' called when the object should delete itself from the database.
  Protected Overrides Sub DataPortal_DeleteSelf()
    ' The Integer _lineNo is passed to a String parameter and converted back by ToInteger inside
    ' Criteria.
    DataPortal_Delete(New Criteria(_lineNo))
  End Sub

  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlCommand = cn.Connection.CreateSQLCommand
        ' The KEY_ parameter names used in the WHERE clause are separate from the ones added by
        ' AddInsertParameters.
        cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_INS WHERE DTB=@KEY_DTB AND LINE_NO=@KEY_LINE_NO</SqlText>.Value.Trim
        AddInsertParameters(cm)
        cm.Parameters.AddWithValue("@KEY_DTB", If(_DTB, String.Empty))
        ' The row comes from the criteria's line number, while DTB comes from this instance's
        ' captured business-entity code.
        cm.Parameters.AddWithValue("@KEY_LINE_NO", criteria._lineNo)
        cm.ExecuteNonQuery()
      End Using
    End Using

  End Sub
  ''' <summary>
  ''' Runs after each data portal call. Clearing only when executing on the server keeps the cache
  ''' drop next to the database change in a remote setup.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      INSInfoList.InvalidateCache()
    End If
  End Sub
#End Region
#Region " Validation Exists & Duplicated"
  ''' <summary>
  ''' Checks the cached INSInfoList rather than the database, so the answer is only as fresh as that
  ''' cache.
  ''' </summary>
  Public Shared Function Exists(ByVal pLineNo As String) As Boolean
    Dim objRtn As INSInfo = Nothing

    ' objRtn receives the matching info item from ContainsCode, but only the Boolean is returned.
    Return INSInfoList.ContainsCode(pLineNo, objRtn)
  End Function
  Public Shared Function KeyDuplicated(ByVal pLineNo As String) As Boolean
    ' An empty or null key is never treated as a duplicate, so NewINS with an empty line number
    ' always goes on to Create.
    If String.IsNullOrEmpty(pLineNo) Then
      Return False
    End If
    Dim strCommand As String

    ' The SQL is built as literal text. Single quotes in the BE code are doubled (A'B becomes
    ' 'A''B') and the line number is reduced through ToInteger before being embedded.
    strCommand = <Script>SELECT COUNT (*) FROM velvatix_HR_EMPL_INS WHERE DTB='<%= If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND LINE_NO='<%= pLineNo.ToInteger %>'</Script>.Value.Trim

    ' Any count above zero means the DTB and line number pair is already in use.
    Return SQLCommander.GetScalarInteger(strCommand, "") > 0
  End Function
#End Region
  ''' <summary>
  ''' Serializable so the criteria can cross the data portal. Its public field is read directly by
  ''' the data-access methods.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _lineNo As Integer
    Public Sub New(ByVal pLineNo As String)
      ' Every factory passes its key as a string, and the conversion to Integer happens here only.
      _lineNo = pLineNo.ToInteger
    End Sub
  End Class

#Region " Interface "

  ''' <summary>
  ''' Interface entry point for generic screens. It delegates to CloneINS, which returns a new,
  ''' unsaved copy.
  ''' </summary>
  Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
    Return Me.CloneINS(newId)
  End Function
  Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
    Return INS.GetBO(id)
  End Function
  ''' <summary>
  ''' Reports the standard reference command set for this object to the generic user interface.
  ''' </summary>
  Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
    Return Action.StandardReferenceCommands()
  End Function
  Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
    Return GetType(INS).ToString
  End Function
  Public Function myName() As String Implements Helper.IGenPartObject.myName
    ' The fully qualified type name is passed through the Leaf extension to give the short name.
    Return GetType(INS).ToString.Leaf
  End Function
  Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
    Return INSInfoList.GetINSInfoList
  End Function
  Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
    ' The document-link reference is the type name passed through Leaf, then '#', then the
    ' employee code. Records of the same employee therefore share one reference.
    Return String.Format("{0}#{1}", _
                         Me.GetType.ToString.Leaf, _
                         _emplCode)
  End Function
  Public Function Get_TransType() As String Implements IDocLink.Get_TransType
    ' The type name is used as the format string itself, so String.Format is called with no
    ' arguments.
    Return String.Format(Me.GetType.ToString.Leaf)
  End Function
#End Region

End Class
End Namespace
