' Holds one certificate record from the velvatix_HR_EMPL_CERTIFICATE table, keyed by the
' business-entity code (DTB) and the certificate number, as an editable CSLA object (CER) and a
' read-only snapshot (CERInfo). Static factories go through DataPortal: NewCER first checks for a
' duplicate key, GetCER reads one row, and DeleteCER removes one. Save validates, clears the
' CERInfoList cache and passes the object on to CSLA, which uses one stored procedure for both
' insert and update. Validation rules come from the field schema at run time. The entity code is
' captured once when the object is constructed, and later data calls reuse it.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.PopupController

Namespace HR

    ''' <summary>
    ''' Property setters never write to the database. Each one checks write permission, then marks
    ''' the object dirty and reruns the rules for that field. The DataPortal methods further down do
    ''' all the reading and writing.
    ''' </summary>
    <Serializable()> _
    Public Class CER
        Inherits BusinessBase(Of CER)
        Implements IGenPartObject
        Implements IComparable
        Implements IDocLink

#Region " Business Methods "
        ''' <summary>
        ''' Set from the current context in the private constructor and never changed after that.
        ''' Fetch, delete and save all scope their SQL to this value, so an object keeps pointing at
        ''' the entity it was created under.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _cerNo As String = String.Empty
		''' <summary>
		''' Read-only for callers. Only the create criteria, FetchObject and CloneCER assign it.
		''' </summary>
		<System.ComponentModel.DataObjectField(True, False)> _
Public ReadOnly Property CerNo() As String
			Get
				Return _cerNo
			End Get
		End Property
Private _cerType As String = String.Empty
		''' <summary>
		''' Each string setter follows the same pattern. CanWriteProperty with True throws when the
		''' user may not write the field. Nothing is stored as an empty string. PropertyHasChanged
		''' fires only when the value really differs, so setting the same text again leaves the
		''' object clean.
		''' </summary>
		Public Property CerType() As String
			Get
				Return _cerType
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("CerType", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _cerType.Equals(Value) then
					_cerType = Value
					PropertyHasChanged("CerType")
				End if
			End Set
		End Property
		''' <summary>
		''' Stored as a SmartDate but exposed as text, so callers set and read the date as a string
		''' and SmartDate parses and formats it.
		''' </summary>
		Private _issuedDate As SmartDate 
		Public Property IssuedDate As String 
			Get
				Return _issuedDate.Text
			End Get
			Set (ByVal Value as String)
				CanWriteProperty("IssuedDate", true)
				If Value Is Nothing Then Value = String.Empty
				' Compares the stored SmartDate with the incoming text. A change is flagged only
				' when they differ, and the Text assignment then parses the value.
				If Not _issuedDate.Equals(Value) then
					_issuedDate.Text = Value
					PropertyHasChanged("IssuedDate")
				End if
			End Set
		End Property
		Private _expiryDate As SmartDate 
		Public Property ExpiryDate As String 
			Get
				Return _expiryDate.Text
			End Get
			Set (ByVal Value as String)
				CanWriteProperty("ExpiryDate", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _expiryDate.Equals(Value) Then
					_expiryDate.Text = Value
					PropertyHasChanged("ExpiryDate")
				End if
			End Set
		End Property
		Private _cerStatus As String = String.Empty
		Public Property CerStatus() As String
			Get
				Return _cerStatus
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("CerStatus", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _cerStatus.Equals(Value) then
					_cerStatus = Value
					PropertyHasChanged("CerStatus")
				End if
			End Set
		End Property
		Private _issuedBy As String = String.Empty
		Public Property IssuedBy() As String
			Get
				Return _issuedBy
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("IssuedBy", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _issuedBy.Equals(Value) then
					_issuedBy = Value
					PropertyHasChanged("IssuedBy")
				End if
			End Set
		End Property
		''' <summary>
		''' The employee code is checked against EMPInfoList by a rule added in AddBusinessRules,
		''' unless the schema maps this field to a lookup category.
		''' </summary>
		Private _emplCode As String = String.Empty
		Public Property EmplCode() As String
			Get
				Return _emplCode
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("EmplCode", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _emplCode.Equals(Value) then
					_emplCode = Value
					PropertyHasChanged("EmplCode")
				End if
			End Set
		End Property
		''' <summary>
		''' The ten ExtDesc fields are generic text slots. They are trimmed at the end when loaded
		''' and fully trimmed when saved.
		''' </summary>
		Private _extDesc0 As String = String.Empty
		Public Property ExtDesc0() As String
			Get
				Return _extDesc0
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc0", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc0.Equals(Value) then
					_extDesc0 = Value
					PropertyHasChanged("ExtDesc0")
				End if
			End Set
		End Property
		Private _extDesc1 As String = String.Empty
		Public Property ExtDesc1() As String
			Get
				Return _extDesc1
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc1", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc1.Equals(Value) then
					_extDesc1 = Value
					PropertyHasChanged("ExtDesc1")
				End if
			End Set
		End Property
		Private _extDesc2 As String = String.Empty
		Public Property ExtDesc2() As String
			Get
				Return _extDesc2
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc2", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc2.Equals(Value) then
					_extDesc2 = Value
					PropertyHasChanged("ExtDesc2")
				End if
			End Set
		End Property
		Private _extDesc3 As String = String.Empty
		Public Property ExtDesc3() As String
			Get
				Return _extDesc3
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc3", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc3.Equals(Value) then
					_extDesc3 = Value
					PropertyHasChanged("ExtDesc3")
				End if
			End Set
		End Property
		Private _extDesc4 As String = String.Empty
		Public Property ExtDesc4() As String
			Get
				Return _extDesc4
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc4", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc4.Equals(Value) then
					_extDesc4 = Value
					PropertyHasChanged("ExtDesc4")
				End if
			End Set
		End Property
		Private _extDesc5 As String = String.Empty
		Public Property ExtDesc5() As String
			Get
				Return _extDesc5
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc5", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc5.Equals(Value) then
					_extDesc5 = Value
					PropertyHasChanged("ExtDesc5")
				End if
			End Set
		End Property
		Private _extDesc6 As String = String.Empty
		Public Property ExtDesc6() As String
			Get
				Return _extDesc6
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc6", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc6.Equals(Value) then
					_extDesc6 = Value
					PropertyHasChanged("ExtDesc6")
				End if
			End Set
		End Property
		Private _extDesc7 As String = String.Empty
		Public Property ExtDesc7() As String
			Get
				Return _extDesc7
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc7", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc7.Equals(Value) then
					_extDesc7 = Value
					PropertyHasChanged("ExtDesc7")
				End if
			End Set
		End Property
		Private _extDesc8 As String = String.Empty
		Public Property ExtDesc8() As String
			Get
				Return _extDesc8
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc8", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc8.Equals(Value) then
					_extDesc8 = Value
					PropertyHasChanged("ExtDesc8")
				End if
			End Set
		End Property
		Private _extDesc9 As String = String.Empty
		Public Property ExtDesc9() As String
			Get
				Return _extDesc9
			End Get
			Set (ByVal Value As String)
				CanWriteProperty("ExtDesc9", true)
				If Value Is Nothing Then Value = String.Empty
				If Not _extDesc9.Equals(Value) then
					_extDesc9 = Value
					PropertyHasChanged("ExtDesc9")
				End if
			End Set
		End Property
		''' <summary>
		''' Loaded from the UPDATED column on fetch. Saving writes a fresh stamp from the clock
		''' rather than this field, so this holds the last stamp that was read.
		''' </summary>
		Private _updated As Int32 
		Public ReadOnly Property Updated As Int32 
			Get
				Return _updated 
			End Get
		End Property
		Private _updateBy As String = String.Empty
		Public ReadOnly Property UpdateBy As String 
			Get
				Return _updateBy 
			End Get
		End Property
#End Region

#Region " Base Overrides "
		
		''' <summary>
		''' CSLA uses the certificate number as the object's identity for equality and lookups.
		''' </summary>
		Protected Overrides Function GetIdValue() As Object
			Return _cerNo
		End Function
''' <summary>
''' Compares the trimmed key with the trimmed text of the argument. For example, a key of "C01 "
''' against "C01" returns 0, and "C01" against "C02" returns -1. Callers can therefore sort or match
''' on a raw code string rather than on another CER.
''' </summary>
Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
			Dim ID As String = IDObject.ToString
			Dim aID As String = ID.Trim
			If _cerNo.Trim < aID Then
				Return -1
			ElseIf _cerNo.Trim > aID Then
				Return 1
			Else
				Return 0
			End If
		End Function
#End Region
		
#Region " Business Rules "
		''' <summary>
		''' Builds the rules from the CER field schema instead of hard-coding them. Priority 0 is
		''' the required check, priority 1 is the regex format or employee lookup, and priority 2 is
		''' the lookup-code check. CSLA runs lower priorities first, so an empty required field is
		''' reported before its format or code.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()
			For Each I As BusinessRules.ClassField In BusinessRules.ClassSchema(Of CER)._fieldList
				If I.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, I.FieldName, 0)
				If Not String.IsNullOrEmpty(I.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(I.FieldName, I.RegexPattern), 1)
				' Because of the ElseIf, EmplCode gets the employee-list check only when it is not
				' already mapped to a lookup category.
				If CATMAPInfoList.ContainsCode(I) Then
					ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, I.FieldName, 2)
				ElseIf I.FieldName = "EmplCode" Then
					ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
				End If
			Next
			MyBase.AddBusinessRules()
		End Sub
#End Region

#Region "Constructors"
	
		
		''' <summary>
		''' Private so that objects come only from the factories or DataPortal. DTB is read here, so
		''' the entity in context at construction decides which rows this instance can touch.
		''' </summary>
		Private Sub New()
				' require use of factory methods
			_DTB = velvatixContext.CurrentBECode
		End Sub
#End Region

#Region " Factory Methods "		
		''' <summary>
		''' Builds an instance directly, bypassing DataPortal and the duplicate check. CheckRules
		''' runs at once, so a bound form shows broken rules for empty required fields immediately.
		''' </summary>
		Public Shared Function BlankCER() As CER
			Dim BO As New CER
			BO.ValidationRules.CheckRules
			Return BO
		End Function

		''' <summary>
		''' Does not trim the key; NewBO does that for generic callers. The duplicate check queries
		''' the database before any object exists.
		''' </summary>
		Public Shared Function NewCER(ByVal pCerNo As String) As CER
			' A key that already exists for the current entity is reported as a SecurityException
			' carrying the localized no-access message, not as a validation error.
			If KeyDuplicated(pCerNo) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CER")))
			Return DataPortal.Create(Of CER)(New Criteria(pCerNo))
		End Function

		''' <summary>
		''' Trims the ID before handing it on, so " C01 " and "C01" create the same key.
		''' </summary>
		Public Shared Function NewBO(ByVal ID As String) As CER
			Dim aID As String = ID.Trim
			Return NewCER(aID)
		End Function

		''' <summary>
		''' No trimming here. If no row matches, the result still comes back with an empty key (see
		''' DataPortal_Fetch).
		''' </summary>
		Public Shared Function GetCER(ByVal pCerNo As String) As CER
			Return DataPortal.Fetch(Of CER)(New Criteria(pCerNo))
		End Function

		Public Shared Function GetBO(ByVal ID As String) As CER
			Dim aID As String = ID.Trim
			Return GetCER(aID)
		End Function

		Public Shared Sub DeleteCER(ByVal pCerNo As String)
			DataPortal.Delete(New Criteria(pCerNo))
		End Sub

		''' <summary>
		''' Refuses to save when nothing changed or when rules are broken, each with a localized
		''' message. On success, the returned object is the one CSLA gives back, which replaces this
		''' instance.
		''' </summary>
		Public Overrides Function Save() As CER
			If Not IsDirty Then
				Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
			End If
			If Not IsSavable Then
				Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CER")))
			End If
			' Commits any pending edit level so the saved state includes the changes made in the
			' current edit.
			ApplyEdit
			' Clears the list cache before the save goes out.
			' DataPortal_OnDataPortalInvokeComplete also clears it on the server side.
			CERInfoList.InvalidateCache
			Return MyBase.Save
		End Function

		''' <summary>
		''' Deep-copies this object through CSLA's Clone and gives the copy the new trimmed key. The
		''' copy keeps the original's DTB and every other field.
		''' </summary>
		Public Function CloneCER(ByVal ID As String) As CER
			Dim BO As CER = MyBase.Clone
			Dim aID As String = ID.Trim
			BO._cerNo = aID
			' Marking the copy new makes its save take the insert path. Rechecking the rules then
			' validates the copied values under the new key.
			BO.MarkNew
			BO.ValidationRules.CheckRules
			BO.ApplyEdit
			Return BO
		End Function
#End Region

#Region " DataPortal Methods "

		''' <summary>
		''' Carries only the certificate number across the data portal. The entity code comes from
		''' the object's own _DTB instead.
		''' </summary>
		<Serializable()> _
			Private Class Criteria
			Public _cerNo As String = String.Empty
			Public Sub New(ByVal pCerNo As String)
				_cerNo = pCerNo
			End Sub
		End Class
		
		''' <summary>
		''' RunLocal keeps creation on the client with no database call. It only sets the key and
		''' runs the rules.
		''' </summary>
		<RunLocal()> _
		Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
			_cerNo = criteria._cerNo
			ValidationRules.CheckRules
		End Sub
		

		''' <summary>
		''' Reads the row matching this object's DTB and the criteria key. A Nothing key or DTB is
		''' sent as an empty string.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
			Using ctx As ConnectionManager = ConnectionManager.GetManager
				Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
					cm.CommandText = <script>SELECT * FROM velvatix_HR_EMPL_CERTIFICATE WHERE DTB=@DTB AND CER_NO=@CER_NO</script>.Value.Trim
					cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
					cm.Parameters.AddWithValue("@CER_NO", If(criteria._cerNo, String.Empty))
					Using dr As New SafeDataReader(cm.ExecuteReader)
						If dr.Read Then
							FetchObject(dr)
						End If
						' MarkOld runs whether or not a row was read. When the key is not found,
						' the object is marked as existing with default field values and an empty
						' key.
						MarkOld
					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' Copies one reader row into the fields. String columns are trimmed at the end, which
		''' drops the padding of fixed-width columns.
		''' </summary>
		Private Sub FetchObject(ByVal dr As SafeDataReader)
			_cerNo = dr.GetString("CER_NO").TrimEnd()
			_cerType = dr.GetString("CER_TYPE").TrimEnd()
			_cerStatus = dr.GetString("CER_STATUS").TrimEnd()
			' The date columns are read as integers, and their digit text is assigned through
			' SmartDate.Text, so SmartDate's parsing decides the resulting date.
			_issuedDate.Text = CStr(dr.GetInt32("ISSUED_DATE"))
			_expiryDate.Text = CStr(dr.GetInt32("EXPIRY_DATE"))
			_issuedBy = dr.GetString("ISSUED_BY").TrimEnd()
			_emplCode = dr.GetString("EMPL_CODE").TrimEnd()
			_extDesc0 = dr.GetString("EXT_DESC0").TrimEnd()
			_extDesc1 = dr.GetString("EXT_DESC1").TrimEnd()
			_extDesc2 = dr.GetString("EXT_DESC2").TrimEnd()
			_extDesc3 = dr.GetString("EXT_DESC3").TrimEnd()
			_extDesc4 = dr.GetString("EXT_DESC4").TrimEnd()
			_extDesc5 = dr.GetString("EXT_DESC5").TrimEnd()
			_extDesc6 = dr.GetString("EXT_DESC6").TrimEnd()
			_extDesc7 = dr.GetString("EXT_DESC7").TrimEnd()
			_extDesc8 = dr.GetString("EXT_DESC8").TrimEnd()
			_extDesc9 = dr.GetString("EXT_DESC9").TrimEnd()
			_updated = dr.GetInt32("UPDATED")
			_updateBy = dr.GetString("UPDATE_BY").TrimEnd()
		End Sub

		''' <summary>
		''' Calls the stored procedure with every field as a parameter. DataPortal_Update calls this
		''' same method.
		''' </summary>
		Protected Overrides Sub DataPortal_Insert()
			Using ctx As ConnectionManager = ConnectionManager.GetManager
				Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
					cm.CommandType = CommandType.StoredProcedure
					cm.CommandText = "velvatix_CER1_InsertUpdate"
					AddInsertParameters(cm)
					cm.ExecuteNonQuery
				End Using
			End Using
		End Sub

		''' <summary>
		''' Strings are trimmed on both ends before saving. DTB is passed as captured. Dates go in
		''' as the SmartDate's database value.
		''' </summary>
		Private Sub AddInsertParameters(ByVal cm As SqlCommand)
			cm.Parameters.AddWithValue("@DTB", _DTB)
			cm.Parameters.AddWithValue("@CER_NO", _cerNo.Trim())
			cm.Parameters.AddWithValue("@CER_TYPE", _cerType.Trim())
			cm.Parameters.AddWithValue("@CER_STATUS", _cerStatus.Trim())
			cm.Parameters.AddWithValue("@ISSUED_DATE", _issuedDate.DBValue)
			cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
			cm.Parameters.AddWithValue("@ISSUED_BY", _issuedBy.Trim())
			cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC6", _extDesc6.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC7", _extDesc7.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC8", _extDesc8.Trim())
			cm.Parameters.AddWithValue("@EXT_DESC9", _extDesc9.Trim())
			' The update stamp and user come from the clock and the current context at save time,
			' not from the Updated and UpdateBy fields.
			cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
			cm.Parameters.AddWithValue("@UPDATE_BY", velvatixContext.CurrentUserCode)
		End Sub

		''' <summary>
		''' New and existing objects take the same path, so the stored procedure has to handle both
		''' inserting and updating a row.
		''' </summary>
		Protected Overrides Sub DataPortal_Update()
			DataPortal_Insert
		End Sub

		''' <summary>
		''' Deletes by the object's current key through the same code that DeleteCER reaches.
		''' </summary>
		Protected Overrides Sub DataPortal_DeleteSelf()
			DataPortal_Delete(New Criteria(_cerNo))
		End Sub

		Private Sub DataPortal_Delete(ByVal criteria As Criteria)
			Using ctx As  ConnectionManager = ConnectionManager.GetManager
				Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
					' Scoped by the entity code captured at construction, like fetch and save.
					cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_CERTIFICATE WHERE DTB=@DTB AND CER_NO=@CER_NO</SqlText>.Value.Trim
					cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
					cm.Parameters.AddWithValue("@CER_NO", If(criteria._cerNo, String.Empty))
					cm.ExecuteNonQuery
				End Using
			End Using
		End Sub

		''' <summary>
		''' Runs after every data portal call. When the call executed on the server, the shared list
		''' cache there is cleared so later list reads see the change.
		''' </summary>
		Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
			If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then CERInfoList.InvalidateCache
		End Sub

		''' <summary>
		''' Answers from CERInfoList rather than the database, so the result reflects whatever that
		''' list currently holds. The matching info object it finds is discarded.
		''' </summary>
		Public Shared Function Exists(ByVal pCerNo As String) As Boolean
			Dim CerCode As String = pCerNo
			Dim CERInf As CERInfo = Nothing
			Return CERInfoList.ContainsCode(CerCode, CERInf)
		End Function

		Public Shared Function KeyDuplicated(ByVal pCerNo As String) As Boolean
			' Counts rows for the current context's entity code and this key. Single quotes in the
			' key are doubled so it stays one SQL literal; for example, A'1 is sent as A''1. Any
			' count above zero means the key is already taken.
			Dim SQLStm As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_CERTIFICATE WHERE DTB=&apos;<%= velvatixContext.CurrentBECode %>&apos; AND CER_NO=&apos;<%= Replace(pCerNo, "'", "''") %>&apos;</SqlText>.Value.Trim
			Return SQLCommander.GetScalarInteger(SQLStm, String.Empty) > 0
		End Function

#End Region
#Region "IGenPartObject Members"
		''' <summary>
		''' Generic entry point that delegates to CloneCER, so the new ID is trimmed the same way.
		''' </summary>
		Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
			Return CloneCER(newId)
		End Function

		Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
			Return GetBO(id)
		End Function

		''' <summary>
		''' Returns the shared standard reference command set; CER adds no commands of its own.
		''' </summary>
		Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
			Return Action.StandardReferenceCommands()
		End Function

		Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
			Return GetType(CER).ToString
		End Function

		Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
			Return GetType(CER).ToString.Leaf
		End Function

		Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
			Return CERInfoList.GetCERInfoList
		End Function

#End Region
#Region "IDocLink Members"

		''' <summary>
		''' Builds the link reference from the type name and the employee code, not the certificate
		''' number. For type name X and employee E01 the result is "X#E01", so the link follows the
		''' employee.
		''' </summary>
		Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
			Return String.Format("{0}#{1}", Get_TransType, _emplCode)
		End Function

		Public Function Get_TransType() As String Implements IDocLink.Get_TransType
			Return String.Format(Me.GetType.ToString.Leaf)
		End Function

#End Region
	End Class

	''' <summary>
	''' Read-only row snapshot used for lists and lookups. It is created only from a reader row or
	''' as an empty placeholder, and its fields never change after construction.
	''' </summary>
	<Serializable()> _
	Public Class CERInfo
		Inherits ReadOnlyBase(Of CERInfo)
		Implements IComparable
		Implements IInfo
#Region " Business Methods "

		Private _cerNo As String = String.Empty
		Public ReadOnly Property CerNo As String 
			Get
				Return _cerNo
			End Get
		End Property
		Private _cerType As String = String.Empty
		Public ReadOnly Property CerType As String 
			Get
				Return _cerType
			End Get
		End Property
		Private _cerStatus As String = String.Empty
		Public ReadOnly Property CerStatus As String 
			Get
				Return _cerStatus
			End Get
		End Property
		Private _issuedDate As SmartDate 
		Public ReadOnly Property IssuedDate As String 
			Get
				Return _issuedDate.Text 
			End Get
		End Property
		Private _expiryDate As SmartDate 
		Public ReadOnly Property ExpiryDate As String 
			Get
				Return _expiryDate.Text 
			End Get
		End Property
		Private _issuedBy As String = String.Empty
		Public ReadOnly Property IssuedBy As String 
			Get
				Return _issuedBy
			End Get
		End Property
		Private _emplCode As String = String.Empty
		Public ReadOnly Property EmplCode As String 
			Get
				Return _emplCode
			End Get
		End Property
		''' <summary>
		''' Looked up from EMPInfoList on every read and never stored, so it follows the current
		''' state of that list.
		''' </summary>
		Public ReadOnly Property EmplName As String
			Get
				Return EMPInfoList.GetDescription(_emplCode)
			End Get
		End Property
		Private _extDesc0 As String = String.Empty
		Public ReadOnly Property ExtDesc0 As String 
			Get
				Return _extDesc0
			End Get
		End Property
		Private _extDesc1 As String = String.Empty
		Public ReadOnly Property ExtDesc1 As String 
			Get
				Return _extDesc1
			End Get
		End Property
		Private _extDesc2 As String = String.Empty
		Public ReadOnly Property ExtDesc2 As String 
			Get
				Return _extDesc2
			End Get
		End Property
		Private _extDesc3 As String = String.Empty
		Public ReadOnly Property ExtDesc3 As String 
			Get
				Return _extDesc3
			End Get
		End Property
		Private _extDesc4 As String = String.Empty
		Public ReadOnly Property ExtDesc4 As String 
			Get
				Return _extDesc4
			End Get
		End Property
		Private _extDesc5 As String = String.Empty
		Public ReadOnly Property ExtDesc5 As String 
			Get
				Return _extDesc5
			End Get
		End Property
		Private _extDesc6 As String = String.Empty
		Public ReadOnly Property ExtDesc6 As String 
			Get
				Return _extDesc6
			End Get
		End Property
		Private _extDesc7 As String = String.Empty
		Public ReadOnly Property ExtDesc7 As String 
			Get
				Return _extDesc7
			End Get
		End Property
		Private _extDesc8 As String = String.Empty
		Public ReadOnly Property ExtDesc8 As String 
			Get
				Return _extDesc8
			End Get
		End Property
		Private _extDesc9 As String = String.Empty
		Public ReadOnly Property ExtDesc9 As String 
			Get
				Return _extDesc9
			End Get
		End Property
		Private _updated As Int32 
		Public ReadOnly Property Updated As Int32 
			Get
				Return _updated 
			End Get
		End Property
		Private _updateBy As String = String.Empty
		Public ReadOnly Property UpdateBy As String 
			Get
				Return _updateBy 
			End Get
		End Property
#End Region
		
		''' <summary>
		''' The key is also this snapshot's identity, matching CER.GetIdValue.
		''' </summary>
		Protected Overrides Function GetIdValue() As Object
			Return _cerNo
		End Function
		
Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
			Dim ID As String = IDObject.ToString
			Dim aID As String = ID.Trim
			If _cerNo.Trim < aID Then
				Return -1
			ElseIf _cerNo.Trim > aID Then
				Return 1
			Else
				Return 0
			End If
		End Function

#Region "IInfo Members"

		''' <summary>
		''' The IInfo members expose the certificate number as the code, the type as the lookup
		''' value and the issuer as the description.
		''' </summary>
		ReadOnly Property Code() As String Implements IInfo.Code
			Get
				Return _cerNo
			End Get
		End Property

		ReadOnly Property LookUp() As String Implements IInfo.LookUp
			Get
				Return _cerType
			End Get
		End Property

		ReadOnly Property Description() As String Implements IInfo.Description
			Get
				Return _issuedBy
			End Get
		End Property

		''' <summary>
		''' Lets holders of a snapshot clear the list cache without referring to CERInfoList
		''' directly.
		''' </summary>
		Sub InvalidateCache()
			CERInfoList.InvalidateCache
		End Sub
#End Region
		
#Region " Factory Methods "
		Friend Shared Function GetCERInfo(ByVal dr As SafeDataReader) As CERInfo
			Return New CERInfo(dr)
		End Function
		
		''' <summary>
		''' Placeholder that carries only a key, which may be empty. Every other field stays empty
		''' and the dates stay default.
		''' </summary>
		Friend Shared Function EmptyCERInfo(Optional pCerNo As String = "") As CERInfo
			Return New CERInfo With {._cerNo = pCerNo}
		End Function
		
		''' <summary>
		''' Reads the same columns in the same way as CER.FetchObject, so a snapshot and a fetched
		''' object built from the same row hold the same values.
		''' </summary>
		Private Sub New(ByVal dr As SafeDataReader)
			_cerNo = dr.GetString("CER_NO").TrimEnd()
			_cerType = dr.GetString("CER_TYPE").TrimEnd()
			_cerStatus = dr.GetString("CER_STATUS").TrimEnd()
			_issuedDate.Text = CStr(dr.GetInt32("ISSUED_DATE"))
			_expiryDate.Text = CStr(dr.GetInt32("EXPIRY_DATE"))
			_issuedBy = dr.GetString("ISSUED_BY").TrimEnd()
			_emplCode = dr.GetString("EMPL_CODE").TrimEnd()
			_extDesc0 = dr.GetString("EXT_DESC0").TrimEnd()
			_extDesc1 = dr.GetString("EXT_DESC1").TrimEnd()
			_extDesc2 = dr.GetString("EXT_DESC2").TrimEnd()
			_extDesc3 = dr.GetString("EXT_DESC3").TrimEnd()
			_extDesc4 = dr.GetString("EXT_DESC4").TrimEnd()
			_extDesc5 = dr.GetString("EXT_DESC5").TrimEnd()
			_extDesc6 = dr.GetString("EXT_DESC6").TrimEnd()
			_extDesc7 = dr.GetString("EXT_DESC7").TrimEnd()
			_extDesc8 = dr.GetString("EXT_DESC8").TrimEnd()
			_extDesc9 = dr.GetString("EXT_DESC9").TrimEnd()
			_updated = dr.GetInt32("UPDATED")
			_updateBy = dr.GetString("UPDATE_BY").TrimEnd()
		End Sub

		''' <summary>
		''' Used only by EmptyCERInfo, so outside code cannot build a snapshot that skips the
		''' factories.
		''' </summary>
		Private Sub New()
				' prevent direct creation
		End Sub

#End Region

	End Class

End Namespace
