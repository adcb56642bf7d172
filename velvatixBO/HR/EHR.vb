' Holds one health check-up page for a staff member as an editable CSLA business object, loaded,
' inserted, updated and deleted through the data portal. Fetch, insert and delete all scope their
' rows by the `_DTB` field together with the page number. A new page gets its real page number
' only on insert, as one more than the highest page stored for that `_DTB`; the number passed to
' the factory is provisional. Validation rules come from a field schema. `Save` refuses objects
' that are unchanged or invalid, and the cached info list is invalidated both on save and after
' each server-side portal call.
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports Csla
Imports Csla.Core
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace HR
	''' <summary>
	''' One health check-up page of a staff member, keyed by database and page number and stored in
	''' velvatix_HR_EMPL_HEALTH.
	''' </summary>
	<Serializable> _
	Partial Public Class EHR
		Inherits BusinessBase(Of EHR)
		Implements IGenPartObject
		Implements IComparable
		Implements IDocLink

#Region " Business Methods "
		' Fields
		Private _DTB As String
		Private _SITE As String

		' FIELD DEFINITIONS 	
		<System.ComponentModel.DataObjectField(True, False)> _
		Public ReadOnly Property PageNo() As Integer
			Get
				' The page number is the object's key. `DataObjectField(True, False)` marks it as
				' a primary key that is not an identity column, because the number is computed in
				' `DataPortal_Insert`.
				Return _pageNo
			End Get
		End Property
		''' <summary>
		''' Written only by `DataPortal_Create`, `DataPortal_Fetch`, `DataPortal_Insert` (max + 1)
		''' and `CloneEHR` (0); it has no public setter.
		''' </summary>
		Private _pageNo As Integer

		''' <summary>
		''' Every string property below follows the same setter pattern. It calls `CanWriteProperty`
		''' with `True`, turns Nothing into an empty string, and raises `PropertyHasChanged` only
		''' when the value really differs. So assigning the current value again leaves `IsDirty` and
		''' the validation state untouched.
		''' </summary>
		Public Property EmplCode() As String
			Get
				Return _emplCode
			End Get
			Set(ByVal value As String)
				CanWriteProperty("EmplCode", True)
				If (value Is Nothing) Then value = String.Empty
				' Comparing before assigning is what keeps a same-value assignment from marking
				' the object dirty.
				If Not _emplCode.Equals(value) Then
					_emplCode = value
					PropertyHasChanged("EmplCode")
				End If
			End Set
		End Property
		Private _emplCode As String

		Public Property DoctorName() As String
			Get
				Return _doctorName
			End Get
			Set(ByVal value As String)
				CanWriteProperty("DoctorName", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _doctorName.Equals(value) Then
					_doctorName = value
					PropertyHasChanged("DoctorName")
				End If
			End Set
		End Property
		Private _doctorName As String

		Public Property DoctorContact() As String
			Get
				Return _doctorContact
			End Get
			Set(ByVal value As String)
				CanWriteProperty("DoctorContact", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _doctorContact.Equals(value) Then
					_doctorContact = value
					PropertyHasChanged("DoctorContact")
				End If
			End Set
		End Property
		Private _doctorContact As String

		''' <summary>
		''' Height is stored as text in a `SmartFloat`. The getter returns its `Text`, and the
		''' database receives its `DBValue` in `AddInsertParameters`.
		''' </summary>
		Public Property Height() As String
			Get
				Return _height.Text
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Height", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _height.Equals(value) Then
					_height.Text = value
					PropertyHasChanged("Height")
				End If
			End Set
		End Property
		Private _height As SmartFloat

		''' <summary>
		''' Weight uses the same `SmartFloat` text round-trip as Height.
		''' </summary>
		Public Property Weight() As String
			Get
				Return _weight.Text
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Weight", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _weight.Equals(value) Then
					_weight.Text = value
					PropertyHasChanged("Weight")
				End If
			End Set
		End Property
		Private _weight As SmartFloat

		Public Property ThoraxAspiration() As String
			Get
				Return _thoraxAspiration
			End Get
			Set(ByVal value As String)
				CanWriteProperty("ThoraxAspiration", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _thoraxAspiration.Equals(value) Then
					_thoraxAspiration = value
					PropertyHasChanged("ThoraxAspiration")
				End If
			End Set
		End Property
		Private _thoraxAspiration As String

		Public Property ThoraxExhale() As String
			Get
				Return _thoraxExhale
			End Get
			Set(ByVal value As String)
				CanWriteProperty("ThoraxExhale", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _thoraxExhale.Equals(value) Then
					_thoraxExhale = value
					PropertyHasChanged("ThoraxExhale")
				End If
			End Set
		End Property
		Private _thoraxExhale As String

		Public Property ThoraxAverage() As String
			Get
				Return _thoraxAverage
			End Get
			Set(ByVal value As String)
				CanWriteProperty("ThoraxAverage", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _thoraxAverage.Equals(value) Then
					_thoraxAverage = value
					PropertyHasChanged("ThoraxAverage")
				End If
			End Set
		End Property
		Private _thoraxAverage As String

		Public Property BloodGroup() As String
			Get
				Return _bloodGroup
			End Get
			Set(ByVal value As String)
				CanWriteProperty("BloodGroup", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _bloodGroup.Equals(value) Then
					_bloodGroup = value
					PropertyHasChanged("BloodGroup")
				End If
			End Set
		End Property
		Private _bloodGroup As String

		Public Property BloodPressure() As String
			Get
				Return _bloodPressure
			End Get
			Set(ByVal value As String)
				CanWriteProperty("BloodPressure", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _bloodPressure.Equals(value) Then
					_bloodPressure = value
					PropertyHasChanged("BloodPressure")
				End If
			End Set
		End Property
		Private _bloodPressure As String

		Public Property TensionOfPulse() As String
			Get
				Return _tensionOfPulse
			End Get
			Set(ByVal value As String)
				CanWriteProperty("TensionOfPulse", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _tensionOfPulse.Equals(value) Then
					_tensionOfPulse = value
					PropertyHasChanged("TensionOfPulse")
				End If
			End Set
		End Property
		Private _tensionOfPulse As String

		Public Property Heart() As String
			Get
				Return _heart
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Heart", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _heart.Equals(value) Then
					_heart = value
					PropertyHasChanged("Heart")
				End If
			End Set
		End Property
		Private _heart As String

		Public Property OpticLeftEye() As String
			Get
				Return _opticLeftEye
			End Get
			Set(ByVal value As String)
				CanWriteProperty("OpticLeftEye", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _opticLeftEye.Equals(value) Then
					_opticLeftEye = value
					PropertyHasChanged("OpticLeftEye")
				End If
			End Set
		End Property
		Private _opticLeftEye As String

		Public Property OpticRightEye() As String
			Get
				Return _opticRightEye
			End Get
			Set(ByVal value As String)
				CanWriteProperty("OpticRightEye", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _opticRightEye.Equals(value) Then
					_opticRightEye = value
					PropertyHasChanged("OpticRightEye")
				End If
			End Set
		End Property
		Private _opticRightEye As String

		Public Property Lung() As String
			Get
				Return _lung
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Lung", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _lung.Equals(value) Then
					_lung = value
					PropertyHasChanged("Lung")
				End If
			End Set
		End Property
		Private _lung As String

		Public Property Digest() As String
			Get
				Return _digest
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Digest", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _digest.Equals(value) Then
					_digest = value
					PropertyHasChanged("Digest")
				End If
			End Set
		End Property
		Private _digest As String

		Public Property Nervous() As String
			Get
				Return _nervous
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Nervous", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _nervous.Equals(value) Then
					_nervous = value
					PropertyHasChanged("Nervous")
				End If
			End Set
		End Property
		Private _nervous As String

		Public Property Reproduction() As String
			Get
				Return _reproduction
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Reproduction", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _reproduction.Equals(value) Then
					_reproduction = value
					PropertyHasChanged("Reproduction")
				End If
			End Set
		End Property
		Private _reproduction As String

		Public Property Urethra() As String
			Get
				Return _urethra
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Urethra", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _urethra.Equals(value) Then
					_urethra = value
					PropertyHasChanged("Urethra")
				End If
			End Set
		End Property
		Private _urethra As String

		Public Property Dermal() As String
			Get
				Return _dermal
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Dermal", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _dermal.Equals(value) Then
					_dermal = value
					PropertyHasChanged("Dermal")
				End If
			End Set
		End Property
		Private _dermal As String

		Public Property Ear() As String
			Get
				Return _ear
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Ear", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _ear.Equals(value) Then
					_ear = value
					PropertyHasChanged("Ear")
				End If
			End Set
		End Property
		Private _ear As String

		Public Property Nose() As String
			Get
				Return _nose
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Nose", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _nose.Equals(value) Then
					_nose = value
					PropertyHasChanged("Nose")
				End If
			End Set
		End Property
		Private _nose As String

		Public Property Throat() As String
			Get
				Return _throat
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Throat", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _throat.Equals(value) Then
					_throat = value
					PropertyHasChanged("Throat")
				End If
			End Set
		End Property
		Private _throat As String

		Public Property Tooth() As String
			Get
				Return _tooth
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Tooth", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _tooth.Equals(value) Then
					_tooth = value
					PropertyHasChanged("Tooth")
				End If
			End Set
		End Property
		Private _tooth As String

		Public Property Disability() As String
			Get
				Return _disability
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Disability", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _disability.Equals(value) Then
					_disability = value
					PropertyHasChanged("Disability")
				End If
			End Set
		End Property
		Private _disability As String

		Public Property Allergy() As String
			Get
				Return _allergy
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Allergy", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _allergy.Equals(value) Then
					_allergy = value
					PropertyHasChanged("Allergy")
				End If
			End Set
		End Property
		Private _allergy As String

		Public Property Notes() As String
			Get
				Return _notes
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Notes", True)
				If (value Is Nothing) Then value = String.Empty
				If Not _notes.Equals(value) Then
					_notes = value
					PropertyHasChanged("Notes")
				End If
			End Set
		End Property
		Private _notes As String

		''' <summary>
		''' Unlike the other editable properties, this setter does not call `CanWriteProperty`
		''' before changing the value.
		''' </summary>
		Public Property Updated() As String
			Get
				Return _updated.Text
			End Get
			Set(ByVal value As String)
				If (value Is Nothing) Then value = String.Empty
				If Not _updated.Equals(value) Then
					_updated.Text = value
					PropertyHasChanged("Updated")
				End If
			End Set
		End Property
		''' <summary>
		''' `SmartDate` holds the update stamp. Its `Text` is exchanged with callers, and its
		''' `DBValue` is passed to the stored procedure.
		''' </summary>
		Private _updated As SmartDate

		''' <summary>
		''' Filled only by `DataPortal_Fetch`. Inserts and updates send the current user code from
		''' the context instead of this field.
		''' </summary>
		Public ReadOnly Property UpdatedBy() As String
			Get
				Return _updatedBy
			End Get
		End Property
		Private _updatedBy As String


#End Region

		' Methods.

		Protected Overrides Function GetIdValue() As Object
			' CSLA uses this value for the object's identity. Only the page number is returned,
			' not `_DTB`.
			Return _pageNo
		End Function
#Region " Xtra methods --------------------------------------------------------- "

		''' <summary>
		''' Orders pages by page number against any object whose trimmed `ToString` converts to an
		''' integer. For example, page 5 compared with "7" gives -1 and with "5" gives 0. A Nothing
		''' argument fails on `ToString` before any comparison.
		''' </summary>
		Public Function CompareTo(ByVal IDObject As Object) As Integer _
			Implements System.IComparable.CompareTo
			' --------------------------------------------------------------------------
			Dim strCandidateID As String = IDObject.ToString.Trim
			Dim intCandidateID As Integer = Nz(strCandidateID, 0)
			If PageNo < intCandidateID Then
				Return -1
			ElseIf PageNo > intCandidateID Then
				Return 1
			Else
				Return 0
			End If
		End Function
#End Region

		''' <summary>
		''' Builds the validation rules from the schema's field list, one pass per field. Priorities
		''' run from 0 to 2, so the required check comes first, then the regex and employee checks,
		''' then the lookup check.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()
			' --------------------------------------------------------------------------

			For Each _fld As ClassField In BusinessRules.ClassSchema(Of EHR)._fieldList
				' Add a check for required fields
				If _fld.Required Then
					' A required field gets the string-required rule at the lowest priority, so
					' emptiness is reported before any format or lookup check.
					ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _fld.FieldName, 0)
				End If

				' Add a check for regex matching
				If Not String.IsNullOrEmpty(_fld.RegexPattern) Then
					' The regex pattern comes from the schema, and the field is checked against it
					' at priority 1.
					ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
						New CommonRules.RegExRuleArgs(_fld.FieldName, _fld.RegexPattern), 1)
				End If

				' Check FromCategoryList -----------------------------------------------------------
				Dim actualCat As CATMAPInfo = Nothing
				' `ContainsCode` fills `actualCat` by reference when the field is mapped to a
				' category. Mapped fields are then checked against live lookup codes.
				If CATMAPInfoList.ContainsCode(_fld, actualCat) Then
					ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _fld.FieldName, 2)
				Else
					' The employee-code existence check is added only when `EmplCode` is not
					' category-mapped, so the field never gets both checks.
					If _fld.FieldName = "EmplCode" Then ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
				End If

			Next

			' The base rules are added after the schema-driven ones.
			MyBase.AddBusinessRules()
		End Sub

#Region " Factory Methods "
		' --------------------------------------------------------------------------
		Public Shared Function BlankEHR() As EHR
			' Built directly with New rather than through the data portal, so no criteria are
			' applied and `PageNo` stays 0. `CheckRules` runs at once so required-field errors
			' show on the blank form.
			Dim r As EHR = New EHR
			r.ValidationRules.CheckRules()
			Return r
		End Function

		''' <summary>
		''' Refuses a page number already stored for the current business entity code by throwing a
		''' `SecurityException` with the NOACCESS text. Otherwise it creates the object through the
		''' data portal.
		''' </summary>
		Public Shared Function NewEHR(ByVal pPageNo As Integer) As EHR
			' --------------------------------------------------------------------------

			If KeyDuplicated(pPageNo) Then
				' The message is NOACCESS formatted with the EHR resource name, both read from
				' `SatResourceProxy`.
				Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EHR")))
			Else
				' `DataPortal_Create` runs locally because of `RunLocal`. The page number given
				' here is provisional: on `Save`, `DataPortal_Insert` replaces it. For example,
				' `NewEHR(3)` with a stored maximum of 10 is saved as page 11.
				Dim r As EHR = Csla.DataPortal.Create(Of EHR)(New Criteria(pPageNo))
				Return r
			End If

		End Function

		Public Shared Function NewBO(ByVal ID As String) As EHR
			' -------------------------------------------------------------------------
			Dim intID As Integer = CType(ID.Trim, Integer)
			Return NewEHR(intID)

		End Function

		''' <summary>
		''' Fetches through the data portal. If no row matches, the fetch loop never runs, and the
		''' object keeps its default field values.
		''' </summary>
		Public Shared Function GetEHR(ByVal pPageNo As Integer) As EHR
			' --------------------------------------------------------------------

			Dim c As Criteria = New Criteria(pPageNo)
			' `DataPortal.Fetch` routes to the private `DataPortal_Fetch` overload that takes
			' `Criteria`.
			Return DataPortal.Fetch(Of EHR)(c)
		End Function

		Public Shared Function GetBO(ByVal ID As String) As EHR
			' --------------------------------------------------------------------------
			Dim intKEY As Integer = ID.Trim
			Return GetEHR(Nz(intKEY, 0))
		End Function

		''' <summary>
		''' Deletes by page number without loading the object. `DataPortal.Delete` routes to the
		''' private `DataPortal_Delete` overload.
		''' </summary>
		Public Shared Sub DeleteEHR(ByVal pPageNo As Integer)
			' -------------------------------------------------------------------------------------------

			DataPortal.Delete(New Criteria(pPageNo))
		End Sub
#End Region

		''' <summary>
		''' Guards the base `Save` with two explicit checks, each producing a localized
		''' `ValidationException`.
		''' </summary>
		Public Overrides Function Save() As EHR
			' -----------------------------------------------------------------------------

			If Not Me.IsDirty Then
				' Saving an unchanged object is treated as an error rather than a silent no-op.
				Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
			End If
			' `IsSavable` is false while any validation rule is broken. The message names the EHR
			' object through the INVALID resource format.
			If Not Me.IsSavable Then
				Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EHR")))
			End If
			' `ApplyEdit` commits any open edit level before the base `Save` runs, so pending
			' edits are kept rather than left in an undo state.
			ApplyEdit()
			' Clears the cached info list on the calling side.
			' `DataPortal_OnDataPortalInvokeComplete` does the same on the server.
			EHRInfoList.InvalidateCache()
			Return MyBase.Save()


		End Function

		''' <summary>
		''' Returns a copy of this page that saves as a new row.
		''' </summary>
		Public Function CloneEHR(ByVal ID As String) As EHR
			' -----------------------------------------------------------------------------

			Dim _newBO As EHR

			' CSLA `Clone` makes a deep copy of the object, including its field values and `_DTB`.
			_newBO = Me.Clone
			_newBO._pageNo = 0 ' this value will be ignored
			' `MarkNew` makes the next `Save` call `DataPortal_Insert`, which assigns a fresh page
			' number as max + 1.
			_newBO.MarkNew()
			' Commits the copy's edit level so it can be saved straight away.
			_newBO.ApplyEdit()
			Return _newBO

		End Function


#Region " Data Access "
		' ---------------------------------------------------------
#Region " Criteria "
		' ---------------------------------------------------------
		<Serializable> _
		Private Class Criteria
			''' <summary>
			''' The page number carried through the data portal. The class is Serializable so it can
			''' travel to a remote portal.
			''' </summary>
			Public _pageNo As Integer
			Public Sub New(ByVal pPageNo As Integer)
				' ----------------------------------------------------------------------

				_pageNo = pPageNo
			End Sub
		End Class
#End Region

		''' <summary>
		''' `RunLocal` keeps creation on the client with no server round trip. `CheckRules` marks
		''' required fields as broken from the start.
		''' </summary>
		<RunLocal()> _
		Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
			' -----------------------------------------------------------------------
			_pageNo = criteria._pageNo
			ValidationRules.CheckRules()
		End Sub

		''' <summary>
		''' Reads the page matching `_DTB` and the page number through the LINQ data context. Each
		''' column is copied straight into its field, bypassing the property setters, so nothing is
		''' marked as changed.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
			' ----------------------------------------------------------------

			Using ctx = ContextManager(Of HRMDataContext).GetDataContext

				' The query is filtered by both `_DTB` and page number, so the same page number
				' can exist under a different `_DTB`.
				Dim EHRResult = From _EHR In ctx.DataContext.velvatix_HR_EHRs _
												Where _EHR.DTB = Me._DTB _
												AndAlso _EHR.PAGE_NO = criteria._pageNo

				' ------------------------------------------------------------------------------------------------------------------------------------

				For Each _EHR In EHRResult
					' Text columns are trimmed as they are read. Height, weight and the update
					' date go through the `Text` of their Smart types, which handles the
					' conversion.
					_pageNo = _EHR.PAGE_NO
					_emplCode = _EHR.EMPL_CODE.Trim
					_doctorName = _EHR.DOCTOR_NAME.Trim
					_doctorContact = _EHR.DOCTOR_CONTACT.Trim
					_height.Text = _EHR.HEIGHT
					_weight.Text = _EHR.WEIGHT
					_thoraxAspiration = _EHR.THORAX_ASPIRATION.Trim
					_thoraxExhale = _EHR.THORAX_EXHALE.Trim
					_thoraxAverage = _EHR.THORAX_AVERAGE.Trim
					_bloodGroup = _EHR.BLOOD_GROUP.Trim
					_bloodPressure = _EHR.BLOOD_PRESSURE.Trim
					_tensionOfPulse = _EHR.TENSION_OF_PULSE.Trim
					_heart = _EHR.HEART.Trim
					_opticLeftEye = _EHR.OPTIC_LEFT_EYE.Trim
					_opticRightEye = _EHR.OPTIC_RIGHT_EYE.Trim
					_lung = _EHR.LUNG.Trim
					_digest = _EHR.DIGEST.Trim
					_nervous = _EHR.NERVOUS.Trim
					_reproduction = _EHR.REPORODUCTION.Trim
					_urethra = _EHR.URETHRA.Trim
					_dermal = _EHR.DERMAL.Trim
					_ear = _EHR.EAR.Trim
					_nose = _EHR.NOSE.Trim
					_throat = _EHR.THROAT.Trim
					_tooth = _EHR.TOOTH.Trim
					_disability = _EHR.DISABILITY.Trim
					_allergy = _EHR.ALLERGY.Trim
					_notes = _EHR.NOTES.Trim
					_updated.Text = _EHR.UPDATED
					_updatedBy = _EHR.UPDATED_BY.Trim

				Next
			End Using

		End Sub


		''' <summary>
		''' Inserts the page using two commands on one connection manager: first it computes the
		''' next page number, then it runs the stored procedure with that number.
		''' </summary>
		Protected Overrides Sub DataPortal_Insert()
			' -----------------------------------------------------------------------

			Using cn As ConnectionManager = ConnectionManager.GetManager
				Dim sID As String
				' Set PK_ID: StandardID number for EHR (DEFINED HERE) ------------------------
				Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
					cm.CommandType = CommandType.Text
					' Numbering is per `_DTB`. The highest existing page under the same value
					' decides the next page number.
					cm.CommandText = <SqlText>SELECT MAX(PAGE_NO) FROM velvatix_HR_EMPL_HEALTH WHERE DTB=@DTB</SqlText>.Value.Trim
					cm.Parameters.AddWithValue("@DTB", _DTB)
					' `DNz` supplies 0 when `MAX` returns no value. The first page under an empty
					' `_DTB` is therefore numbered 1.
					sID = DNz(cm.ExecuteScalar, 0)
					' `sID` is a String, and adding 1 converts it numerically. For example, "41" +
					' 1 gives 42, which becomes the new key.
					_pageNo = sID + 1
				End Using

				' Finally ExecuteNonQuery ----------------------------------------------------------------
				Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
					cm.CommandType = CommandType.StoredProcedure
					' Insert and update call the same stored procedure with the same full
					' parameter set.
					cm.CommandText = "velvatix_EHR_InsertUpdate"
					AddInsertParameters(cm)
					cm.ExecuteNonQuery()
				End Using
			End Using
		End Sub
		''' <summary>
		''' Sends every column as a named parameter, so the order of the `AddWithValue` calls does
		''' not matter. String fields are trimmed, and the Smart types supply their `DBValue`.
		''' </summary>
		Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

			cm.Parameters.AddWithValue("@DTB", _DTB)
			cm.Parameters.AddWithValue("@PAGE_NO", _pageNo)
			cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim())
			cm.Parameters.AddWithValue("@DOCTOR_NAME", _doctorName.Trim())
			cm.Parameters.AddWithValue("@DOCTOR_CONTACT", _doctorContact.Trim())
			cm.Parameters.AddWithValue("@HEIGHT", _height.DBValue)
			cm.Parameters.AddWithValue("@WEIGHT", _weight.DBValue)
			cm.Parameters.AddWithValue("@THORAX_ASPIRATION", _thoraxAspiration.Trim())
			cm.Parameters.AddWithValue("@THORAX_EXHALE", _thoraxExhale.Trim())
			cm.Parameters.AddWithValue("@THORAX_AVERAGE", _thoraxAverage.Trim())
			cm.Parameters.AddWithValue("@BLOOD_GROUP", _bloodGroup.Trim())
			cm.Parameters.AddWithValue("@BLOOD_PRESSURE", _bloodPressure.Trim())
			cm.Parameters.AddWithValue("@TENSION_OF_PULSE", _tensionOfPulse.Trim())
			cm.Parameters.AddWithValue("@HEART", _heart.Trim())
			cm.Parameters.AddWithValue("@OPTIC_LEFT_EYE", _opticLeftEye.Trim())
			cm.Parameters.AddWithValue("@OPTIC_RIGHT_EYE", _opticRightEye.Trim())
			cm.Parameters.AddWithValue("@LUNG", _lung.Trim())
			cm.Parameters.AddWithValue("@DIGEST", _digest.Trim())
			cm.Parameters.AddWithValue("@NERVOUS", _nervous.Trim())
			cm.Parameters.AddWithValue("@REPORODUCTION", _reproduction.Trim())
			cm.Parameters.AddWithValue("@URETHRA", _urethra.Trim())
			cm.Parameters.AddWithValue("@DERMAL", _dermal.Trim())
			cm.Parameters.AddWithValue("@EAR", _ear.Trim())
			cm.Parameters.AddWithValue("@NOSE", _nose.Trim())
			cm.Parameters.AddWithValue("@THROAT", _throat.Trim())
			cm.Parameters.AddWithValue("@TOOTH", _tooth.Trim())
			cm.Parameters.AddWithValue("@DISABILITY", _disability.Trim())
			cm.Parameters.AddWithValue("@ALLERGY", _allergy.Trim())
			cm.Parameters.AddWithValue("@NOTES", _notes.Trim())
			cm.Parameters.AddWithValue("@UPDATED", _updated.DBValue)
			' The update author is always the current user from the context, never the loaded
			' `_updatedBy`.
			cm.Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode)

		End Sub

		''' <summary>
		''' Rewrites the whole row through the shared procedure, keyed by the current `_DTB` and
		''' `_pageNo`.
		''' </summary>
		Protected Overrides Sub DataPortal_Update()
			' -----------------------------------------------------------------------

			Using cn As ConnectionManager = ConnectionManager.GetManager
				Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
					cm.CommandType = CommandType.StoredProcedure
					cm.CommandText = "velvatix_EHR_InsertUpdate"
					AddInsertParameters(cm)
					cm.ExecuteNonQuery()
				End Using
			End Using

		End Sub

		''' <summary>
		''' Deletes this object's own row by reusing the criteria-based delete with its page number.
		''' </summary>
		Protected Overrides Sub DataPortal_DeleteSelf()
			' -------------------------------------------------------------------------------

			DataPortal_Delete(New Criteria(_pageNo))
		End Sub

		''' <summary>
		''' Deletes the row matching this object's `_DTB` and the criteria page number.
		''' </summary>
		Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
			' --------------------------------------------------------------------------
			Using cn As ConnectionManager = ConnectionManager.GetManager
				Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
					' No `CommandType` is set, so the command runs as plain text, which is the
					' default.
					cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_HEALTH WHERE DTB=@DTB AND PAGE_NO=@PAGE_NO</SqlText>.Value.Trim
					cm.Parameters.AddWithValue("@DTB", _DTB)
					cm.Parameters.AddWithValue("@PAGE_NO", criteria._pageNo)
					cm.ExecuteNonQuery()
				End Using
			End Using


		End Sub

		''' <summary>
		''' Invalidates the info list cache only when the portal call ran on the server. The client
		''' side is handled in `Save`.
		''' </summary>
		Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
			' -------------------------------------------------------------------------------------

			If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
				EHRInfoList.InvalidateCache()
			End If
		End Sub

		''' <summary>
		''' Looks for the page number in the cached info list rather than querying the database
		''' directly.
		''' </summary>
		Public Shared Function Exists(ByVal pPageNo As String) As Boolean
			' -----------------------------------------------------------------------

			Dim intKey As Integer = pPageNo.ToInteger
			Dim oInfo As EHRInfo = Nothing
			Return EHRInfoList.ContainsCode(intKey, oInfo)

		End Function

		''' <summary>
		''' Counts stored rows with this page number under the current business entity code, taken
		''' from the context rather than from `_DTB`. Any count above zero counts as a duplicate.
		''' </summary>
		Public Shared Function KeyDuplicated(ByVal pPageNo As Integer) As Boolean
			' --------------------------------------------------------------------------------

			Dim strSQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_HEALTH WHERE DTB='<%= Context.velvatixContext.CurrentBECode.Replace("'", "''") %>' AND PAGE_NO=<%= pPageNo %></SqlText>.Value.Trim
			Return (SQLCommander.GetScalarInteger(strSQL, "") > 0)

		End Function
#End Region

#Region " Cross reference to Help & Docs "
		' -----------------------------------
#Region " BO_Command_WEB END POINTS "

		''' <summary>
		''' The interface endpoint delegates to `CloneEHR`.
		''' </summary>
		Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
			' --------------------------------------------------------------------------------------
			Return CloneEHR(newId)

		End Function

		''' <summary>
		''' The interface endpoint delegates to the shared `GetBO`, so the id string must convert to
		''' an integer.
		''' </summary>
		Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
			' ----------------------------------------------------------------------------------

			Return GetBO(id)
		End Function
#End Region

		''' <summary>
		''' Returns the shared standard reference command set from `Helper.Action`.
		''' </summary>
		Public Function myCommands() As String() Implements IGenPartObject.myCommands
			' -----------------------------------------------------------------------------

			Return Helper.Action.StandardReferenceCommands
		End Function

		''' <summary>
		''' Returns the fully qualified type name.
		''' </summary>
		Public Function myFullName() As String Implements IGenPartObject.myFullName
			' ----------------------------------------------------------------------

			Return GetType(EHR).ToString
		End Function

		''' <summary>
		''' Returns the type name after it passes through `Leaf`.
		''' </summary>
		Public Function myName() As String Implements IGenPartObject.myName
			' --------------------------------------------------------------

			Return GetType(EHR).ToString.Leaf
		End Function

		''' <summary>
		''' The query list for this object is the full EHR info list.
		''' </summary>
		Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
			' ---------------------------------------------------------------------------------------------

			Return EHRInfoList.GetEHRInfoList
		End Function
#End Region

#Region " Interface IDocLink "
		''' <summary>
		''' The document reference is the type name from `Leaf`, then "#", then the employee code,
		''' not the page number. Every page of one employee therefore shares the same reference.
		''' </summary>
		Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
			' --------------------------------------------------------------------------------
			Return String.Format("{0}#{1}", Me.GetType().ToString.Leaf, _emplCode)
		End Function
		''' <summary>
		''' `String.Format` with no arguments returns the type name from `Leaf` as the transaction
		''' type.
		''' </summary>
		Public Function Get_TransType() As String Implements IDocLink.Get_TransType
			' --------------------------------------------------------------------------------
			Return String.Format(Me.GetType().ToString.Leaf)
		End Function
#End Region

	End Class
End Namespace
