' Editable CSLA business object for one interview row in table velvatix_HR_INTERVIEW, keyed by a
' DTB value and an integer line number. Text fields are plain strings, while dates and numbers sit
' in SmartDate or SmartFloat wrappers that are exposed as text. Shared factories call DataPortal,
' which reaches the private DataPortal_Create, Fetch and Delete methods and the Insert and Update
' overrides; insert and update both send the same parameter set to one stored procedure. Save
' checks dirtiness and validity and clears the ITVInfoList cache before persisting. The finish and
' cancel methods set a status, add a tag to Notes and save this instance in place.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel
Imports velvatix.Helper.Context
Imports velvatix.BO.Security


Namespace HR

<Serializable()> _
Partial Public Class ITV
    Inherits BusinessBase(Of ITV)
    Implements IGenPartObject
    Implements IComparable
    Implements IDocLink


    ''' <summary>
    ''' The initialiser runs ClassSchema(Of ITV).GenerateRepository once during the type's shared
    ''' initialisation; the Boolean itself is never read in this class.
    ''' </summary>
    Private Shared r As Boolean = ClassSchema(Of ITV).GenerateRepository

#Region "Business Properties and Methods"

    Private _DTB As String
    Private _lineNo As Integer
   
    ''' <summary>
    ''' Marks LineNo as the primary key, not an identity column, for data-bound designers. It is
    ''' read-only here and changes only in create, fetch, insert, CloneITV and SaveAndRefresh.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer  
        Get
            Return _lineNo
        End Get
    End Property


    Private _ivType As String
    Public Property IvType() As String
        Get
            Return _ivType
        End Get
        Set(ByVal Value As String)
            ' Every setter follows the same steps: CanWriteProperty with True rejects a caller
            ' without write rights, Nothing becomes an empty string, and PropertyHasChanged runs
            ' only when the value differs, so assigning the same text leaves IsDirty unchanged.
            CanWriteProperty("IvType", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _ivType.Equals(Value) Then
                _ivType = Value
                PropertyHasChanged("IvType")
            End If
        End Set
    End Property

    Private _applyTo As String
    Public Property ApplyTo() As String
        Get
            Return _applyTo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ApplyTo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _applyTo.Equals(Value) Then
                _applyTo = Value
                PropertyHasChanged("ApplyTo")
            End If
        End Set
    End Property

    Private _cddCode As String
    Public Property CddCode() As String
        Get
            Return _cddCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("CddCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _cddCode.Equals(Value) Then
                _cddCode = Value
                PropertyHasChanged("CddCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looks up the candidate by the current code on every call; HiredCandidateCheck relies on it.
    ''' </summary>
    Public Function GetCddInfo() As CDDInfo
        Return CDDInfoList.GetCDDInfo(_cddCode)
    End Function


    ''' <summary>
    ''' The date is kept in a SmartDate and exposed only through its Text, so callers read and write
    ''' dates as strings.
    ''' </summary>
    Private _ivDate As New SmartDate()
    Public Property IvDate() As String
        Get
            Return _ivDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("IvDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _ivDate.Equals(Value) Then
                _ivDate.Text = Value
                PropertyHasChanged("IvDate")
            End If
        End Set
    End Property

    Private _ivTime As String
    Public Property IvTime() As String
        Get
            Return _ivTime
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("IvTime", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _ivTime.Equals(Value) Then
                _ivTime = Value
                PropertyHasChanged("IvTime")
            End If
        End Set
    End Property

    Private _ivPlace As String
    Public Property IvPlace() As String
        Get
            Return _ivPlace
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("IvPlace", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _ivPlace.Equals(Value) Then
                _ivPlace = Value
                PropertyHasChanged("IvPlace")
            End If
        End Set
    End Property

    Private _interviewer As String
    Public Property Interviewer() As String
        Get
            Return _interviewer
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Interviewer", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _interviewer.Equals(Value) Then
                _interviewer = Value
                PropertyHasChanged("Interviewer")
            End If
        End Set
    End Property

    Private _notes As String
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

    Private _ivStatus As String
    Public Property IvStatus() As String
        Get
            Return _ivStatus
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("IvStatus", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _ivStatus.Equals(Value) Then
                _ivStatus = Value
                PropertyHasChanged("IvStatus")
            End If
        End Set
    End Property

    Private _summary As String
    Public Property Summary() As String
        Get
            Return _summary
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Summary", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _summary.Equals(Value) Then
                _summary = Value
                PropertyHasChanged("Summary")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rate and Value1 to Value4 use SmartFloat wrappers with the same text-in, text-out pattern;
    ''' AddInsertParameters sends their DBValue rather than the text.
    ''' </summary>
    Private _rate As New SmartFloat
    Public Property Rate() As String
        Get
            Return _rate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Rate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _rate.Equals(Value) Then
                _rate.Text = Value
                PropertyHasChanged("Rate")
            End If
        End Set
    End Property

    Private _extDesc1 As String
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc1.Equals(Value) Then
                _extDesc1 = Value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Private _extDesc2 As String
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc2.Equals(Value) Then
                _extDesc2 = Value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Private _extDesc3 As String
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc3.Equals(Value) Then
                _extDesc3 = Value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Private _extDesc4 As String
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc4.Equals(Value) Then
                _extDesc4 = Value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property

    Private _value1 As New SmartFloat
    Public Property Value1() As String
        Get
            Return _value1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value1.Equals(Value) Then
                _value1.Text = Value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    Private _value2 As New SmartFloat
    Public Property Value2() As String
        Get
            Return _value2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value2.Equals(Value) Then
                _value2.Text = Value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property

    Private _value3 As New SmartFloat
    Public Property Value3() As String
        Get
            Return _value3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value3.Equals(Value) Then
                _value3.Text = Value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property

    Private _value4 As New SmartFloat
    Public Property Value4() As String
        Get
            Return _value4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value4.Equals(Value) Then
                _value4.Text = Value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property

    Private _extDate1 As New SmartDate()
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate1.Equals(Value) Then
                _extDate1.Text = Value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Private _extDate2 As New SmartDate()
    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate2.Equals(Value) Then
                _extDate2.Text = Value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Private _extDate3 As New SmartDate()
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate3.Equals(Value) Then
                _extDate3.Text = Value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Private _extDate4 As New SmartDate()
    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate4.Equals(Value) Then
                _extDate4.Text = Value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled only by fetch and shown as yyyy-MM-dd. Saving never sends this field;
    ''' AddInsertParameters stamps UPDATED with the current time instead.
    ''' </summary>
    Private _updated As New SmartDate
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property

    ''' <summary>
    ''' Filled only by fetch; every save sends the current user code as UPDATED_BY instead.
    ''' </summary>
    Private _updatedBy As String
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ' Used by CSLA.NETFramework
    Protected Overrides Function GetIdValue() As Object
        ' The line number is the identity value that CSLA's BusinessBase uses for equality and for
        ' its text form.
        Return _lineNo
    End Function

    Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim s As String = StrUtilities.Nz(IDObject.ToString, 0)
        Dim id As Integer = s.Trim
        If _lineNo < id Then
            Return -1
        ElseIf _lineNo > id Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Validation rule for CddCode. It fails, with a message naming both codes, when the
    ''' candidate's info already carries an employee code, which means the candidate was hired.
    ''' </summary>
    Private Shared Function HiredCandidateCheck(ByVal target As Object, _
         ByVal e As RuleArgs) As Boolean
        Dim info As ITV = target
        Dim cdd = info.GetCddInfo
        If Not String.IsNullOrEmpty(cdd.EmplCode) Then
            e.Description = String.Format(ResStr("Candidate {0} has been hired as employee {1}"), _
                             info.CddCode, cdd.EmplCode)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' CSLA runs lower priority numbers first. With the default ProcessThroughPriority of 0, a
    ''' failed rule stops the higher-numbered rules on that property, so the hired check runs only
    ''' for a code that ContainsCode accepted.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CDDInfoList.ContainsCode, "CddCode", 1)
        ValidationRules.AddRule(AddressOf HiredCandidateCheck, "CddCode", 2)

    End Sub
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Field rules come from the schema's field list in three tiers: required at 0, regex at 1
        ' and the live lookup at 2. A field left empty is therefore reported as missing, not also
        ' as a pattern or lookup failure.
        For Each cf As ClassField In ClassSchema(Of ITV)._fieldList
            If cf.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, cf.FieldName, 0)
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            ' The lookup rule is added only for field names that CATMAPInfoList knows.
            If CATMAPInfoList.ContainsCode(cf.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Builds an instance straight from the constructor, with no DataPortal and line number 0. It
    ''' then checks the rules so that broken rules show at once.
    ''' </summary>
    Public Shared Function BlankITV() As ITV
        Dim info As ITV = New ITV()
        info.ValidationRules.CheckRules()
        Return info
    End Function

    ''' <summary>
    ''' Refuses a line number that already has a row for the current business code, throwing a
    ''' SecurityException with the NOACCESS text. Otherwise the DataPortal runs DataPortal_Create.
    ''' </summary>
    Public Shared Function NewITV(ByVal pLineNo As Integer) As ITV
        If KeyDuplicated(pLineNo) Then Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("ITV")))
        Return DataPortal.Create(Of ITV)(New Criteria(pLineNo))
    End Function

    ''' <summary>
    ''' The ID text passes through DNz and Nz with 0 defaults and a trim before the implicit Integer
    ''' conversion, so it is more lenient than GetBO.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ITV
        Dim id1 As Integer = Nz(DNz(ID, 0).Trim, 0)
        Return NewITV(id1)
    End Function

    Public Shared Function GetITV(ByVal pLineNo As Integer) As ITV
        ' If no row matches, DataPortal_Fetch assigns nothing, and the returned object keeps
        ' LineNo 0 and its initial field values.
        Return DataPortal.Fetch(Of ITV)(New Criteria(pLineNo))
    End Function

    ''' <summary>
    ''' Trims and converts implicitly, so a Nothing ID throws NullReferenceException and text that
    ''' is not a number throws InvalidCastException.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As ITV
        Dim id1 As Integer = ID.Trim
        Return GetITV(id1)
    End Function

    Public Shared Sub DeleteITV(ByVal pLineNo As Integer)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' IsDirty is checked first, so the two failures report different messages. ApplyEdit commits
    ''' any open BeginEdit levels, because CSLA refuses to save while edits are pending. MyBase.Save
    ''' returns a new instance from the portal, and callers must keep that result.
    ''' </summary>
    Public Overrides Function Save() As ITV
        If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("ITV")))
        ApplyEdit()
        ' The cache is cleared on the calling side here, and again on the server in
        ' DataPortal_OnDataPortalInvokeComplete.
        ITVInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Clone gives a deep copy. The copy gets the new line number and a blank status, and MarkNew
    ''' makes its next save an insert. DataPortal_Insert then replaces the line number with MAX+1,
    ''' so the ID given here lasts only until that save.
    ''' </summary>
    Public Function CloneITV(ByVal ID As String) As ITV
        Dim obj As ITV = Clone()
        Dim id1 As Integer = ID.Trim
        obj._lineNo = id1
        obj._ivStatus = String.Empty
        obj.MarkNew()
        obj.ValidationRules.CheckRules()
        obj.ApplyEdit()
        Return obj
    End Function


#End Region
#Region "Data Access"

#Region "Criteria"

    ''' <summary>
    ''' Serializable because it travels through the data portal to the server side.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub
    End Class

#End Region

#Region "Create"

    ''' <summary>
    ''' RunLocal keeps creation in the calling process; create only records the line number and
    ''' checks the rules.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region "Fetch by Criteria"

    ''' <summary>
    ''' Copies the matching row into the fields and trims the string columns. If several rows
    ''' matched, the last one wins; if none matched, nothing is assigned.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using CTX = ContextManager(Of HRMDataContext).GetDataContext()
            Dim er = From b In CTX.DataContext.velvatix_HR_INTERVIEWs Where b.DTB = _DTB AndAlso _
                     b.LINE_NO = criteria._lineNo
            For Each b In er
                _lineNo = b.LINE_NO
                _ivType = b.IV_TYPE.Trim
                _applyTo = b.APPLY_TO.Trim
                _cddCode = b.CDD_CODE.Trim
                _ivDate.Text = b.IV_DATE
                _ivTime = b.IV_TIME.Trim
                _ivPlace = b.IV_PLACE.Trim
                _interviewer = b.INTERVIEWER.Trim
                _notes = b.NOTES.Trim
                _ivStatus = b.IV_STATUS.Trim
                _summary = b.SUMMARY.Trim
                _rate.Text = b.RATE
                _extDesc1 = b.EXT_DESC1.Trim
                _extDesc2 = b.EXT_DESC2.Trim
                _extDesc3 = b.EXT_DESC3.Trim
                _extDesc4 = b.EXT_DESC4.Trim
                _value1.Text = b.VALUE1
                _value2.Text = b.VALUE2
                _value3.Text = b.VALUE3
                _value4.Text = b.VALUE4
                _extDate1.Text = b.EXT_DATE1
                _extDate2.Text = b.EXT_DATE2
                _extDate3.Text = b.EXT_DATE3
                _extDate4.Text = b.EXT_DATE4
                _updated.Text = b.UPDATED
                _updatedBy = b.UPDATED_BY.Trim
            Next
        End Using
    End Sub

#End Region

#Region "Insert"

    ''' <summary>
    ''' Both commands share one ConnectionManager connection. The new line number is the highest
    ''' stored line for this DTB plus one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Dim max As String
            Using cm1 = cnn.Connection.CreateSQLCommand
                cm1.CommandType = CommandType.Text
                cm1.CommandText = "SELECT MAX(LINE_NO) FROM velvatix_HR_INTERVIEW WHERE DTB=@DTB"
                cm1.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                ' max is a String, and VB's + with a numeric operand converts it to a number
                ' instead of concatenating, so "41" + 1 gives 42.
                max = DNz(cm1.ExecuteScalar, 0)
                _lineNo = max + 1
            End Using

            ' Insert and update call the same procedure with the same parameters; insert differs
            ' only in assigning the line number first.
            Using cm = cnn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_ITV_InsertUpdate"
                AddInsertParameters(cm)
                Dim id = cm.ExecuteNonQuery
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Used by both insert and update. String fields are trimmed, and SmartDate and SmartFloat
    ''' fields send DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@IV_TYPE", _ivType.Trim)
        cm.Parameters.AddWithValue("@APPLY_TO", _applyTo.Trim)
        cm.Parameters.AddWithValue("@CDD_CODE", _cddCode.Trim)
        ' CSLA SmartDate.DBValue gives DBNull for an empty date, so a blank date is sent as NULL and stored
        ' by the procedure as 0, the empty date read back.
        cm.Parameters.AddWithValue("@IV_DATE", _ivDate.DBValue)
        cm.Parameters.AddWithValue("@IV_TIME", _ivTime.Trim)
        cm.Parameters.AddWithValue("@IV_PLACE", _ivPlace.Trim)
        cm.Parameters.AddWithValue("@INTERVIEWER", _interviewer.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        cm.Parameters.AddWithValue("@IV_STATUS", _ivStatus.Trim)
        cm.Parameters.AddWithValue("@SUMMARY", _summary.Trim)
        cm.Parameters.AddWithValue("@RATE", _rate.DBValue)
        cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
        cm.Parameters.AddWithValue("@VALUE1", _value1.DBValue)
        cm.Parameters.AddWithValue("@VALUE2", _value2.DBValue)
        cm.Parameters.AddWithValue("@VALUE3", _value3.DBValue)
        cm.Parameters.AddWithValue("@VALUE4", _value4.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
        ' The audit columns come from the current time and user on every save, never from _updated
        ' or _updatedBy.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)

    End Sub

#End Region

#Region "Update"

    Protected Overrides Sub DataPortal_Update()
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm = cnn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_ITV_InsertUpdate"
                AddInsertParameters(cm)
                Dim id = cm.ExecuteNonQuery
            End Using
        End Using
    End Sub

#End Region

#Region "Self Delete"

    ''' <summary>
    ''' CSLA calls this when an object marked for deletion is saved; it reuses the criteria delete
    ''' with this row's line number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

#End Region

#Region "Delete"
    ''' <summary>
    ''' CommandType is left at its default of Text, so the statement runs as plain SQL scoped by
    ''' both DTB and line number.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm = cnn.Connection.CreateSQLCommand
                cm.CommandText = "DELETE velvatix_HR_INTERVIEW WHERE DTB=@DTB AND LINE_NO=@LINE_NO"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

#Region "    Exists, Count, and Save Override"

    ''' <summary>
    ''' Runs after each portal operation. The cache is cleared only when executing on the server,
    ''' which complements the client-side clear in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ITVInfoList.InvalidateCache()
        End If
    End Sub


    ''' <summary>
    ''' Checks the cached ITVInfoList, not the table, so it reflects the table only as well as that
    ''' cache does.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return ITVInfoList.ContainsCode(pLineNo.ToInteger, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        Dim s As New XElement("SqlText", "SELECT COUNT(*) FROM velvatix_HR_INTERVIEW WHERE DTB='" _
            , velvatixContext.CurrentBECode _
            , "' AND LINE_NO = ", pLineNo)
        Dim cm As String = s.Value.Trim
        Return SQLCommander.GetScalarInteger(cm, "") > 0
    End Function

#End Region

#End Region

#Region "IGenPartObject"

    ''' <summary>
    ''' The IGenPartObject members route generic callers to CloneITV, GetBO and ITVInfoList.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneITV(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Reaches the shared GetBO through the instance method getBO1, so the interface call behaves
    ''' exactly like GetBO.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Extends the standard reference commands with a separator entry (spelled "Seperator"), the
    ''' finish action and "CancelInterview".
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim t As List(Of String) = StandardReferenceCommands.ToList
        t.Add("Seperator")
        t.Add(PCMAction._Finish)
        t.Add("CancelInterview")
        Return t.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(ITV).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(ITV).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return ITVInfoList.GetITVInfoList
    End Function


#End Region

#Region "IDolLink"
    ''' <summary>
    ''' Joins the transaction type, "#", and the candidate code, so the link is built from the
    ''' candidate type and code rather than from this interview's line number.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType, _cddCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(CDD).ToString.Leaf
    End Function
#End Region
#Region "BO Finish"

    ''' <summary>
    ''' The comparison is trimmed and case-insensitive, so " finished " counts. The status "Cancel"
    ''' does not count as finished.
    ''' </summary>
    Public Function IsFinished() As Boolean
        Return _ivStatus.Trim.Equals("Finished", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A finished interview is rejected through BusinessRuleStop. The status is set through the
    ''' property, so the write check and change notification apply. The message tag goes into Notes,
    ''' edits are committed, and the object is saved in place.
    ''' </summary>
    Public Sub MarkedAsFinished(ByVal msg As String)
        If IsFinished() Then velvatix.Helper.ExceptionThower.BusinessRuleStop("Interview has finished")
        IvStatus = "Finished"
        SetNotes(msg)
        ApplyEdit()
        SaveAndRefresh()
    End Sub

    ''' <summary>
    ''' Uses the same steps as MarkedAsFinished with status "Cancel"; because cancel is not
    ''' finished, a canceled interview can still be finished or canceled again.
    ''' </summary>
    Public Sub MarkedAsCanceled(ByVal msg As String)
        If IsFinished() Then velvatix.Helper.ExceptionThower.BusinessRuleStop("Interview has finished")
        IvStatus = "Cancel"
        SetNotes(msg)
        ApplyEdit()
        SaveAndRefresh()
    End Sub

    ''' <summary>
    ''' Save returns a different instance. This object takes only the line number that insert
    ''' assigned, and MarkOld makes its next save an update. Its other fields, such as the UPDATED
    ''' stamp, are not refreshed.
    ''' </summary>
    Private Sub SaveAndRefresh()
        Dim saved As ITV = Save()
        _lineNo = saved._lineNo
        MarkOld()
    End Sub

   
    ''' <summary>
    ''' Treats Notes as a comma-separated tag list: empty entries and duplicates are dropped, and
    ''' the tag is appended only if it is missing. For example, "a,,b,a" with tag "c" becomes
    ''' "a,b,c". If the tag is already present, Notes is left untouched.
    ''' </summary>
    Private Sub SetNotes(ByVal tag As String)
        Dim s As String = _notes
        Dim l As List(Of String) = s.Split(","c).Where(Function(s1) Not String.IsNullOrEmpty(s1)).Distinct.ToList
        If Not l.Contains(tag) Then
            l.Add(tag)
            Notes = String.Join(",", l.ToArray)
            Notes = Notes.Replace(",,", ",")
        End If
    End Sub
#End Region

End Class

End Namespace
