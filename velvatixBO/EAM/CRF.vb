' Keeps one row of velvatix_EAM_LABOR whose REC_TYPE is "C" as an editable CSLA business object
' keyed by database code and labor code. The shared factories pass a private Criteria holding the
' labor code to the CSLA DataPortal. The portal then calls the matching DataPortal_ method, which
' loads fields through FetchObject or writes them through AddInsertParameters and a stored
' procedure. Validation rules are registered per field from a class schema. Save and the
' server-side completion hook both clear the CRFInfoList cache so lookups reload after a change.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.BaseTypes
Imports velvatix.Helper.GlobalConst
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.Action
Imports velvatix.Helper.Language
Imports System.Collections
Imports System
Imports System.Linq.Enumerable
Imports System.Linq.Queryable

Namespace EAM
	<Serializable()> _
	Partial Public Class CRF : Inherits BusinessBase(Of CRF) : Implements IComparable, IGenPartObject
		Implements IDocLink
#Region " Business Methods "

		''' <summary>
		''' Shared by every instance in the process, so DataPortal_Insert, and through it
		''' DataPortal_Update, run one at a time per process.
		''' </summary>
		Private Shared _lockObj As New Object()
#Region " Private Fields "
		''' <summary>
		''' Database code sent with every query and insert; fetch and delete send an empty string
		''' when it is Nothing.
		''' </summary>
		Private _DTB As String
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
		''' The numeric and date fields are Smart types exposed as text, so the properties trade
		''' strings with callers while inserts send each field's DBValue.
		''' </summary>
		Private _quantity As New SmartInt32
		Private _payRate As New SmartFloat
		Private _otScale As New SmartFloat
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
		Private _labDate1 As New SmartDate
		Private _labDate2 As New SmartDate
		Private _updated As New SmartDate
		Private _updatedBy As String
		''' <summary>
		''' Every select, delete and insert filters on or stamps this value, so this class only sees
		''' rows of this record type in the shared labor table.
		''' </summary>
		Private Const _recType As String = "C"
#End Region

#Region " Public Properties "
		''' <summary>
		''' Marks the property as the key, not an identity column, for data-bound controls; it
		''' returns the labor code, not _craft, which is loaded and saved but has no property here.
		''' </summary>
		<System.ComponentModel.DataObjectField(True, False)> _
		Public ReadOnly Property Craft() As String
			Get
				Return _laborCode
			End Get
		End Property

		Public Property Descriptn() As String
			Get
				Return _descriptn
			End Get
			Set(ByVal Value As String)
				' Under CSLA authorization this throws when the current user may not write the
				' property, instead of returning False.
				CanWriteProperty(True)

				' Nothing is turned into an empty string, so the field holds a string after any
				' set.
				If Value Is Nothing Then Value = String.Empty
				' PropertyHasChanged runs only on a real change, so assigning the same text
				' neither marks the object dirty nor reruns its rules.
				If Not _descriptn.Equals(Value) Then
					_descriptn = Value
					PropertyHasChanged("Descriptn")
				End If
			End Set
		End Property

		Public Property OutSide() As String
			Get
				Return _outSide
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _outSide.Equals(Value) Then
					_outSide = Value
					PropertyHasChanged("OutSide")
				End If
			End Set
		End Property

		Public Property CalCode() As String
			Get
				Return _calCode
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _calCode.Equals(Value) Then
					_calCode = Value
					PropertyHasChanged("CalCode")
				End If
			End Set
		End Property

		''' <summary>
		''' The value goes in and out through the SmartInt32 Text property, so the quantity is
		''' handled as a string on both sides.
		''' </summary>
		Public Property Quantity() As String
			Get
				Return _quantity.Text
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _quantity.Equals(Value) Then
					_quantity.Text = Value
					PropertyHasChanged("Quantity")
				End If
			End Set
		End Property

		Public Property PayRate() As String
			Get
				Return _payRate.Text
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _payRate.Equals(Value) Then
					_payRate.Text = Value
					PropertyHasChanged("PayRate")
				End If
			End Set
		End Property

		Public Property OtScale() As String
			Get
				Return _otScale.Text
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _otScale.Equals(Value) Then
					_otScale.Text = Value
					PropertyHasChanged("OtScale")
				End If
			End Set
		End Property

		Public Property Suspend() As String
			Get
				Return _suspend
			End Get
			Set(ByVal Value As String)
				CanWriteProperty(True)

				If Value Is Nothing Then Value = String.Empty
				If Not _suspend.Equals(Value) Then
					_suspend = Value
					PropertyHasChanged("Suspend")
				End If
			End Set
		End Property

		''' <summary>
		''' Read-only because insert stamps the time and user itself; these show what was loaded
		''' from the last fetch.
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

#End Region
#End Region

#Region " Validation Rules "

		''' <summary>
		''' CSLA uses this labor code as the object's identity.
		''' </summary>
		Protected Overrides Function GetIDValue() As Object
			Return _laborCode
		End Function

		''' <summary>
		''' Both sides are trimmed before the VB string comparison, so " L1 " compared with "L1"
		''' returns 0; a Nothing argument is not handled.
		''' </summary>
		Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
			Dim lIDObject As String = IDObject.ToString, trimmedIDObject As String = lIDObject.Trim()
			If _laborCode.Trim() < trimmedIDObject Then
				Return -1
			ElseIf _laborCode.Trim() > trimmedIDObject Then
				Return 1
			Else
				Return 0
			End If
		End Function

		''' <summary>
		''' Defines the validation rules that are used for authorized or unauthorized users.
		''' </summary>
		Private Sub AddSharedCommonRules()
		End Sub
		''' <summary>
		''' Adds the business rules.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()

			AddSharedCommonRules()

			' Each schema field gets up to three rules: required (priority 0), regex match (1) and
			' live lookup code (2), so cheaper checks come first.
			For Each ele As ClassField In ClassSchema(Of CRF)._fieldList
				If ele.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, ele.FieldName, 0)
				If Not String.IsNullOrEmpty(ele.RegexPattern) Then
					ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(ele.FieldName, ele.RegexPattern), 1)
				End If

				' The lookup rule is added only for fields whose name is a code in CATMAPInfoList.
				If CATMAPInfoList.ContainsCode(ele.FieldName) Then
					ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, ele.FieldName, 2)
				End If
			Next

			MyBase.AddBusinessRules()
		End Sub

#End Region
#Region " Factory Methods "
		''' <summary>
		''' Builds the object without the DataPortal, so DataPortal_Create does not run and no rules
		''' are checked.
		''' </summary>
		Public Shared Function BlankCRF() As CRF
			Return New CRF
		End Function
		Public Shared Function NewCRF(ByVal pLaborCode As String) As CRF
			' A code that already exists in the current database, under any REC_TYPE, is refused
			' with a SecurityException that carries the NOACCESS message.
			If KeyDuplicated(pLaborCode) Then
				Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("CRF")))
			End If
			' DataPortal_Create runs locally and sets the key from this Criteria.
			Return DataPortal.Create(Of CRF)(New Criteria(pLaborCode))
		End Function

		''' <summary>
		''' Trims the id first; "  L1 " becomes "L1" before the duplicate check.
		''' </summary>
		Public Shared Function NewBO(ByVal ID As String) As CRF
			Dim id2 As String = ID.Trim
			Return NewCRF(id2)
		End Function
		''' <summary>
		''' Unlike GetBO, the code is passed untrimmed.
		''' </summary>
		Public Shared Function GetCRF(ByVal pLaborCode As String) As CRF
			Return DataPortal.Fetch(Of CRF)(New Criteria(pLaborCode))
		End Function

		Public Shared Function GetBO(ByVal ID As String) As CRF
			Dim id2 As String = ID.Trim
			Return GetCRF(id2)
		End Function
		Public Shared Sub DeleteCRF(ByVal pLaborCode As String)
			DataPortal.Delete(New Criteria(pLaborCode))
		End Sub
#End Region

#Region " Save "

		''' <summary>
		''' The dirty test comes before the validity test, so an unchanged object reports NOTDIRTY
		''' even when its rules are broken.
		''' </summary>
		Public Overrides Function Save() As CRF
			If Not Me.IsDirty Then
				Throw New ValidationException(ResStr("NOTDIRTY"))
			ElseIf Not Me.IsSavable Then
				Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("CRF")))
			End If
			' Commits any open edit level before the save is sent.
			Me.ApplyEdit()
			' Clears the cached lookup list on the calling side; the server side clears it again
			' in DataPortal_OnDataPortalInvokeComplete.
			CRFInfoList.InvalidateCache()
			Return MyBase.Save()
		End Function

		Public Function CloneCRF(ByVal ID As String) As CRF
			' CSLA Clone makes a deep copy through serialization, so the original is left
			' unchanged.
			Dim lclone As CRF = MyBase.Clone()
			Dim id2 As String = ID.Trim
			lclone._laborCode = id2
			' MarkNew makes the next save take the insert path under the new code.
			lclone.MarkNew()
			lclone.ApplyEdit()
			Return lclone
		End Function
		Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
			Return CloneCRF(newId)
		End Function

#End Region
#Region " Data Access "
#Region " Criteria "
		''' <summary>
		''' Serializable so it can cross to a remote data portal; it holds only the labor code.
		''' </summary>
		<Serializable()> _
		Private Class Criteria
			Public _laborCode As String = String.Empty

			Public Sub New(ByVal pLaborCode As String)
				_laborCode = pLaborCode
			End Sub
		End Class
#End Region

		''' <summary>
		''' RunLocal keeps creation on the client; CheckRules then flags the required fields that
		''' are still empty on the new object.
		''' </summary>
		<RunLocal()> _
		Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
			_laborCode = criteria._laborCode
			ValidationRules.CheckRules()
		End Sub


		Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
			Using cn As ConnectionManager = ConnectionManager.GetManager()
				Using cm As SqlCommand = cn.Connection.CreateSQLCommand
					' Matches on database code, record type and labor code, so at most the first
					' matching row is read.
					cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_LABOR WHERE DTB=@DTB AND REC_TYPE=@REC_TYPE AND LABOR_CODE=@LABOR_CODE</SqlText>.Value.Trim()
					cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
					cm.Parameters.AddWithValue("@REC_TYPE", _recType)
					cm.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))
					Using dr As New SafeDataReader(cm.ExecuteReader)
						' When no row matches, the fields keep their initial values.
						If dr.Read Then
							Call FetchObject(dr)
							MyBase.MarkOld()
						End If
					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' Trailing blanks are trimmed from every string column so the fields compare equal to
		''' trimmed keys.
		''' </summary>
		Private Sub FetchObject(ByVal dr As SafeDataReader)
			_laborCode = dr.GetString("LABOR_CODE").TrimEnd
			_descriptn = dr.GetString("DESCRIPTN").TrimEnd
			_craft = dr.GetString("CRAFT").TrimEnd
			_outSide = dr.GetString("OUT_SIDE").TrimEnd
			_labType = dr.GetString("LAB_TYPE").TrimEnd
			_calCode = dr.GetString("CAL_CODE").TrimEnd
			_address1 = dr.GetString("ADDRESS1").TrimEnd
			_address2 = dr.GetString("ADDRESS2").TrimEnd
			_address3 = dr.GetString("ADDRESS3").TrimEnd
			_homePhone = dr.GetString("HOME_PHONE").TrimEnd
			_workPhone = dr.GetString("WORK_PHONE").TrimEnd
			_cellPhone = dr.GetString("CELL_PHONE").TrimEnd
			_email = dr.GetString("EMAIL").TrimEnd
			' Numeric columns are assigned through the Smart types' Text property.
			_quantity.Text = dr.GetInt32("QUANTITY")
			_payRate.Text = dr.GetDecimal("PAY_RATE")
			_otScale.Text = dr.GetDecimal("OT_SCALE")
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
			' Date columns are read as integers and passed to SmartDate through Text.
			_labDate1.Text = dr.GetInt32("LAB_DATE1")
			_labDate2.Text = dr.GetInt32("LAB_DATE2")
			_updated.Text = dr.GetInt32("UPDATED")
			_updatedBy = dr.GetString("UPDATED_BY").TrimEnd
		End Sub
		''' <summary>
		''' The velvatix_LBO_InsertUpdate procedure serves both new and existing objects; the lock
		''' keeps concurrent saves in this process from overlapping.
		''' </summary>
		Protected Overrides Sub DataPortal_Insert()
			SyncLock _lockObj
				Using cn As ConnectionManager = ConnectionManager.GetManager()
					Using cm As SqlCommand = cn.Connection.CreateSQLCommand
						cm.CommandType = CommandType.StoredProcedure
						cm.CommandText = "velvatix_LBO_InsertUpdate"
						AddInsertParameters(cm)
						cm.ExecuteNonQuery()
					End Using
				End Using
			End SyncLock
		End Sub

		''' <summary>
		''' Strings are trimmed on the way out, matching the TrimEnd done by FetchObject.
		''' </summary>
		Private Sub AddInsertParameters(ByVal cm As SqlCommand)
			cm.Parameters.AddWithValue("@DTB", _DTB)
			cm.Parameters.AddWithValue("@LABOR_CODE", _laborCode.Trim())
			cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim())
			cm.Parameters.AddWithValue("@CRAFT", _craft.Trim())
			cm.Parameters.AddWithValue("@LAB_TYPE", _labType.Trim())
			cm.Parameters.AddWithValue("@OUT_SIDE", _outSide.Trim())
			cm.Parameters.AddWithValue("@CAL_CODE", _calCode.Trim())
			cm.Parameters.AddWithValue("@ADDRESS1", _address1.Trim())
			cm.Parameters.AddWithValue("@ADDRESS2", _address2.Trim())
			cm.Parameters.AddWithValue("@ADDRESS3", _address3.Trim())
			cm.Parameters.AddWithValue("@HOME_PHONE", _homePhone.Trim())
			cm.Parameters.AddWithValue("@WORK_PHONE", _workPhone.Trim())
			cm.Parameters.AddWithValue("@CELL_PHONE", _cellPhone.Trim())
			cm.Parameters.AddWithValue("@EMAIL", _email.Trim())
			cm.Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
			cm.Parameters.AddWithValue("@PAY_RATE", _payRate.DBValue)
			cm.Parameters.AddWithValue("@OT_SCALE", _otScale.DBValue)
			cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim())
			cm.Parameters.AddWithValue("@SUPERVISOR", _supervisor.Trim())
			cm.Parameters.AddWithValue("@CONTACT_CODE", _contactCode.Trim())
			cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim())
			cm.Parameters.AddWithValue("@WORK_LOC", _workLoc.Trim())
			cm.Parameters.AddWithValue("@STORE_LOC", _storeLoc.Trim())
			cm.Parameters.AddWithValue("@SUSPEND", _suspend)
			cm.Parameters.AddWithValue("@SKILLS", _skills.Trim())
			cm.Parameters.AddWithValue("@LAB_EXT_DESC1", _labExtDesc1.Trim())
			cm.Parameters.AddWithValue("@LAB_EXT_DESC2", _labExtDesc2.Trim())
			cm.Parameters.AddWithValue("@LAB_DATE1", _labDate1.DBValue)
			cm.Parameters.AddWithValue("@LAB_DATE2", _labDate2.DBValue)
			' The update time and user are taken from the clock and the current session at save
			' time, not from the fields.
			cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
			cm.Parameters.AddWithValue("@UPDATED_BY", CurrentUserCode())
			cm.Parameters.AddWithValue("@REC_TYPE", _recType)

		End Sub

		''' <summary>
		''' Updates go through the same procedure call as inserts.
		''' </summary>
		Protected Overrides Sub DataPortal_Update()
			DataPortal_Insert()
		End Sub

		''' <summary>
		''' Deletes by this object's current labor code through the same path as DeleteCRF.
		''' </summary>
		Protected Overrides Sub DataPortal_DeleteSelf()
			DataPortal_Delete(New Criteria(_laborCode))
		End Sub

		Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
			Using cn As ConnectionManager = ConnectionManager.GetManager()
				Using cm As SqlCommand = cn.Connection.CreateSQLCommand
					' Uses the same key filter as the fetch, so only the row with this record type
					' is removed.
					cm.CommandText = <SqlText>DELETE velvatix_EAM_LABOR WHERE DTB=@DTB AND REC_TYPE=@REC_TYPE AND LABOR_CODE=@LABOR_CODE</SqlText>.Value.Trim()
					cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
					cm.Parameters.AddWithValue("@REC_TYPE", _recType)
					cm.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))
					cm.ExecuteNonQuery()
				End Using
			End Using
		End Sub

		''' <summary>
		''' Runs after every portal operation; on the server it clears the lookup cache so the next
		''' list read reflects the change.
		''' </summary>
		Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
			If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
				CRFInfoList.InvalidateCache()
			End If
		End Sub

#End Region

#Region " Extension Methods "
		''' <summary>
		''' Answers from the cached CRFInfoList, while KeyDuplicated queries the database directly.
		''' </summary>
		Public Shared Function Exists(ByVal pLaborCode As String) As Boolean
			Return CRFInfoList.ContainsCode(pLaborCode)
		End Function
		Public Shared Function KeyDuplicated(ByVal pLaborCode As String) As Boolean
			' The code is embedded as a literal, with single quotes doubled so a quote in the code
			' stays inside the string; there is no REC_TYPE filter.
			Dim lSQLString As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_LABOR WHERE DTB='<%= CurrentBECode() %>' AND  LABOR_CODE='<%= If(pLaborCode, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
			Return SQLCommander.GetScalarInteger(lSQLString, "") > 0
		End Function

#End Region
		''' <summary>
		''' Goes through GetBO, so the id is trimmed before the fetch.
		''' </summary>
		Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
			Return GetBO(id)
		End Function
		Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
			Return StandardReferenceCommands()
		End Function
		Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
			Return GetType(CRF).ToString
		End Function
		Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
			Return GetType(CRF).ToString.Leaf
		End Function
		''' <summary>
		''' Supplies the cached summary list for generic query screens.
		''' </summary>
		Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
			Return CRFInfoList.GetCRFInfoList
		End Function

		''' <summary>
		''' The labor code serves as the document-link reference.
		''' </summary>
		Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
			Return Me._laborCode
		End Function

		Public Function Get_TransType() As String Implements IDocLink.Get_TransType
			Return String.Format(Me.GetType.ToString.Leaf)
		End Function


	End Class

End Namespace
