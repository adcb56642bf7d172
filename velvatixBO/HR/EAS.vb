' Holds one record that links an employee code to an asset code, with receiving and return dates
' and notes, stored in velvatix_HR_EMPL_ASSET and scoped by the DTB code taken from
' velvatixContext.CurrentBECode(). EAS is the editable object: its factory methods go through
' DataPortal, which calls the private DataPortal_Create, Fetch, Insert, Update and Delete
' routines. Save first checks that the object is dirty and savable, then commits pending edits
' before the base save runs. EASInfo is the read-only projection built from the same table rows,
' and EASInfoList caches those projections. Save, DeleteEAS and server-side data portal completion
' each clear that cache so later lookups reload.
Imports Csla
Imports System.Reflection.MethodBase
Imports Csla.Validation
Imports System.Security.Permissions
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.FA
Imports System.Xml.Linq
Imports velvatix.BO.BusinessRules
Imports System.Security
Imports System.Linq
Namespace HR
<Serializable()> Public Class EAS
  Inherits BusinessBase(Of EAS)
  Implements velvatix.Helper.IGenPartObject, IComparable, IDocLink


#Region "Business Properties and Methods"

#Region " Member Variables "

	''' <summary>
	''' Filled by the private constructor, so every instance, including those the data portal builds
	''' for fetch or delete, carries the context's current code; every query and command filters on
	''' it.
	''' </summary>
	Private _DTB As String = String.Empty
	''' <summary>
	''' Key within a DTB; DataPortal_Insert overwrites it with MAX(LINE_ID)+1, so the value given to
	''' NewEAS or CloneEAS is not the stored key.
	''' </summary>
	Private _lineId As Integer      ' Key
	Private _emplCode As String = String.Empty
	Private _assetCode As String = String.Empty
	Private _assetName As String = String.Empty
	''' <summary>
	''' SmartDate keeps the date as text for the string properties and supplies DBValue for the
	''' command parameters.
	''' </summary>
	Private _receivingDate As New Helper.SmartDate()
	Private _returnDate As New Helper.SmartDate()
	Private _notes As String = String.Empty
	Private _updated As Integer
	Private _updatedBy As String = String.Empty
#End Region


#Region " Business Properties "
	<System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property LineId() As Integer
		Get
			Return _lineId
		End Get
	End Property

	Public Property EmplCode As String
		Get
			Return _emplCode
		End Get
		Set(ByVal value As String)
			CanWriteProperty("EmplCode", True)

			' Nothing is turned into an empty string, so the field never holds Nothing and
			' PropertyHasChanged runs only on a real change, leaving the object clean when the
			' same value is assigned again.
			If value Is Nothing Then value = String.Empty
			If Not _emplCode.Equals(value) Then
				_emplCode = value
				PropertyHasChanged("EmplCode")
			End If
		End Set
	End Property

	Public Property AssetCode As String
		Get
			Return _assetCode
		End Get
		Set(ByVal value As String)
			CanWriteProperty("AssetCode", True)

			If value Is Nothing Then value = String.Empty
			If Not _assetCode.Equals(value) Then
				_assetCode = value
				PropertyHasChanged("AssetCode")
			End If
		End Set
	End Property

	Public Property AssetName As String
		Get
			Return _assetName
		End Get
		Set(ByVal value As String)
			CanWriteProperty("AssetName", True)

			If value Is Nothing Then value = String.Empty
			If Not _assetName.Equals(value) Then
				_assetName = value
				PropertyHasChanged("AssetName")
			End If
		End Set
	End Property

	''' <summary>
	''' Exposed as text; parsing is left to SmartDate.Text, and AddInsertParameters writes DBValue.
	''' </summary>
	Public Property ReceivingDate As String
		Get
			Return _receivingDate.Text
		End Get
		Set(ByVal value As String)
			CanWriteProperty("ReceivingDate", True)

			If value Is Nothing Then value = String.Empty
			If Not _receivingDate.Equals(value) Then
				_receivingDate.Text = value
				PropertyHasChanged("ReceivingDate")
			End If
		End Set

	End Property

	Public Property ReturnDate As String
		Get
			Return _returnDate.Text
		End Get
		Set(ByVal value As String)
			CanWriteProperty("ReturnDate", True)

			If value Is Nothing Then value = String.Empty
			If Not _returnDate.Equals(value) Then
				_returnDate.Text = value
				PropertyHasChanged("ReturnDate")
			End If
		End Set

	End Property

	Public Property Notes As String
		Get
			Return _notes
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Notes", True)

			If value Is Nothing Then value = String.Empty
			If Not _notes.Equals(value) Then
				_notes = value
				PropertyHasChanged("Notes")
			End If
		End Set
	End Property

	Public ReadOnly Property Updated As Integer
		Get
			Return _updated
		End Get
	End Property

	Public ReadOnly Property UpdatedBy As String
		Get
			Return _updatedBy
		End Get
	End Property

#End Region

	Protected Overrides Function GetIdValue() As Object
		Return _lineId
	End Function

	''' <summary>
	''' Compares by key only: the argument's text is trimmed and parsed, with Nz giving 0 for
	''' non-numeric text; e.g. " 7 " against LineId 5 returns -1.
	''' </summary>
	Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
		Dim IDObjectStr As String = IDObject.ToString().Trim()
		Dim IDObjectInt As Integer = StrUtilities.Nz(IDObjectStr, 0)

		If _lineId < IDObjectInt Then
			Return -1
		ElseIf _lineId > IDObjectInt Then
			Return 1
		Else
			Return 0
		End If
	End Function


	''' <summary>
	''' Reads the property late-bound through CallByName; a value starting with "-" passes without
	''' lookup, otherwise it must exist in ARInfoList, e.g. "A01" missing sets a NOSUCHITEM message
	''' naming AR and A01.
	''' </summary>
	Private Shared Function AssetCodeValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
		Dim value As String = CallByName(Target, e.PropertyName, CallType.Get)
		If value.StartsWith("-") Then Return True

		If ARInfoList.ContainsCode(value) Then
			Return True
		Else
			e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("AR"), value)
			Return False
		End If
	End Function

	Private Sub AddSharedCommonRules()
	End Sub


	''' <summary>
	''' Builds rules from the ClassSchema field list: required fields get StringRequired at priority
	''' 0, and fields with a pattern get RegExMatch at priority 1. A field mapped in CATMAPInfoList
	''' gets the LKUInfoList check at priority 2 instead of, never in addition to, the EmplCode or
	''' AssetCode checks.
	''' </summary>
	Protected Overrides Sub AddBusinessRules()

		AddSharedCommonRules()

		'standard classfield rules 
		For Each f As ClassField In ClassSchema(Of EAS)._fieldList
			If f.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, f.FieldName, 0)
			If Not String.IsNullOrEmpty(f.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)

			If CATMAPInfoList.ContainsCode(f) Then
				ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)

			ElseIf f.FieldName = "EmplCode" Then
				ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)

			ElseIf f.FieldName = "AssetCode" Then
				ValidationRules.AddRule(AddressOf AssetCodeValidator, "AssetCode", 1)
			End If
		Next

		MyBase.AddBusinessRules()
	End Sub

#End Region
#Region "Constructors"


	''' <summary>
	''' Private, so instances come only from the factories or the data portal.
	''' </summary>
	Private Sub New()
		_DTB = velvatixContext.CurrentBECode()
	End Sub

#End Region

#Region "Factory Methods"

	''' <summary>
	''' Skips the data portal; CheckRules runs at once so required-field rules are already broken on
	''' the empty object, whose LineId is 0.
	''' </summary>
	Public Shared Function BlankEAS() As EAS

		Dim EAS As New EAS()
		EAS.ValidationRules.CheckRules()
		Return EAS
	End Function

	''' <summary>
	''' Raises a SecurityException with the NOACCESS text when the key already exists for the
	''' current BE code; otherwise DataPortal_Create runs locally.
	''' </summary>
	Public Shared Function NewEAS(ByVal pLineId As Integer) As EAS

		If KeyDuplicated(pLineId) Then Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EAS")))
		Return DataPortal.Create(Of EAS)(New Criteria(pLineId))
	End Function

	Public Shared Function NewBO(ByVal ID As String) As EAS
		' Implicit String-to-Integer conversion: "12" becomes 12, while non-numeric text throws
		' instead of falling back to 0.
		Dim IDInteger As Integer = ID.Trim()
		Return NewEAS(IDInteger)
	End Function

	Public Shared Function GetEAS(ByVal pLineId As Integer) As EAS
		Return DataPortal.Fetch(Of EAS)(New Criteria(pLineId))
	End Function

	Public Shared Function GetBO(ByVal ID As String) As EAS
		Dim IDInteger As Integer = ID.Trim()
		' The conversion on the line above has already happened, so Nz only receives an integer.
		Return GetEAS(StrUtilities.Nz(IDInteger, 0))
	End Function

	''' <summary>
	''' Routes through the data portal to DataPortal_Delete, then clears the list cache on the
	''' caller's side.
	''' </summary>
	Public Shared Sub DeleteEAS(ByVal pLineId As Integer)
		DataPortal.Delete(New Criteria(pLineId))
		EASInfoList.InvalidateCache()
	End Sub

	''' <summary>
	''' Raises NOTDIRTY if nothing changed and INVALID if rules are broken. ApplyEdit commits the
	''' edit level before the base save, and the cache is cleared before the database call.
	''' </summary>
	Public Overrides Function Save() As EAS
		If Not IsDirty Then
			Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
		End If

		If Not IsSavable Then
			Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EAS")))
		End If
		Me.ApplyEdit()
		EASInfoList.InvalidateCache()
		Return MyBase.Save()
	End Function

	''' <summary>
	''' MarkNew makes the next Save run DataPortal_Insert, which assigns its own MAX+1 key in place
	''' of ID.
	''' </summary>
	Public Function CloneEAS(ByVal ID As String) As EAS
		Dim retval As EAS = MyBase.Clone()
		Dim IDInteger As Integer = ID.Trim()

		retval._lineId = IDInteger
		retval.MarkNew()
		retval.ApplyEdit()

		Return retval
	End Function

#End Region

#Region "Data Access Stuff"

	<Serializable()> _
	Private Class Criteria
		Public _lineId As Integer

		Public Sub New(ByVal pLineId As Integer)
			_lineId = pLineId


		End Sub
	End Class

	''' <summary>
	''' RunLocal keeps creation on the client; it only sets the key and evaluates rules, with no
	''' database access.
	''' </summary>
	<RunLocal()> _
	Private Sub DataPortal_Create(ByVal criteria As Criteria)

		_lineId = criteria._lineId

		ValidationRules.CheckRules()
	End Sub

	''' <summary>
	''' When no row matches DTB and LINE_ID, the loop body never runs and the object keeps its
	''' defaults, including LineId 0.
	''' </summary>
	Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

		Using dc = ContextManager(Of HRMDataContext).GetDataContext


			For Each asset As velvatix_HR_EMPL_ASSET In From _EAS In dc.DataContext.velvatix_HR_EMPL_ASSETs _
				Where _EAS.DTB = Me._DTB AndAlso _EAS.LINE_ID = criteria._lineId

				_lineId = asset.LINE_ID
				_emplCode = asset.EMPL_CODE.Trim
				_assetCode = asset.ASSET_CODE.Trim
				_assetName = asset.ASSET_NAME.Trim
				_receivingDate.Text = asset.RECEIVING_DATE
				_returnDate.Text = asset.RETURN_DATE
				_notes = asset.NOTES.Trim
				_updated = asset.UPDATED
				_updatedBy = asset.UPDATED_BY.Trim
			Next

		End Using
	End Sub

 ''' <summary>
 ''' Two commands share one managed connection: the first finds the highest LINE_ID for this DTB and
 ''' the second inserts through the stored procedure with the new key.
 ''' </summary>
 Protected Overrides Sub DataPortal_Insert()

    Using cnm = ConnectionManager.GetManager()
      Using cmdGetMax1 As SqlCommand = cnm.Connection.CreateSQLCommand

        cmdGetMax1.CommandType = CommandType.Text
        cmdGetMax1.CommandText = "SELECT MAX(LINE_ID) FROM velvatix_HR_EMPL_ASSET WHERE DTB=@DTB"
        cmdGetMax1.Parameters.AddWithValue("@DTB", _DTB)
        ' ExecuteScalar returns DBNull when the DTB has no rows; DNz maps it to 0, so the first
        ' row gets 1, and a maximum of 41 gives 42.
        Dim ss As String = StrUtilities.DNz(cmdGetMax1.ExecuteScalar, 0)
        _lineId = CType(ss, Double) + 1
      End Using

      Using cmd As SqlCommand = cnm.Connection.CreateSQLCommand

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "velvatix_EAS_InsertUpdate"

        AddInsertParameters(cmd)
        cmd.ExecuteNonQuery()

      End Using



    End Using
  End Sub

	''' <summary>
	''' Shared by insert and update, so both send identical parameters; UPDATED and UPDATED_BY are
	''' always stamped from Now.ToSunDate and the current user, never from the object's read-only
	''' fields.
	''' </summary>
	Private Sub AddInsertParameters(ByVal cm As SqlCommand)
		cm.Parameters.AddWithValue("@DTB", _DTB)
		cm.Parameters.AddWithValue("@LINE_ID", _lineId)
		cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
		cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
		cm.Parameters.AddWithValue("@ASSET_NAME", _assetName.Trim)
		cm.Parameters.AddWithValue("@RECEIVING_DATE", _receivingDate.DBValue)
		cm.Parameters.AddWithValue("@RETURN_DATE", _returnDate.DBValue)
		cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
		cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
		cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode())
	End Sub

 ''' <summary>
 ''' Sends the existing _lineId to the same procedure and parameter set as insert.
 ''' </summary>
 Protected Overrides Sub DataPortal_Update()

    Using cnm = ConnectionManager.GetManager()
      Using cmd As SqlCommand = cnm.Connection.CreateSQLCommand

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "velvatix_EAS_InsertUpdate"

        AddInsertParameters(cmd)
        cmd.ExecuteNonQuery()


      End Using
    End Using
  End Sub

	''' <summary>
	''' Wraps the object's own key in a Criteria and reuses DataPortal_Delete.
	''' </summary>
	Protected Overrides Sub DataPortal_DeleteSelf()
		DataPortal_Delete(New Criteria(_lineId))
	End Sub

 ''' <summary>
 ''' Runs as a text command; the DTB comes from the instance the data portal created for this call.
 ''' </summary>
 Private Sub DataPortal_Delete(ByVal criteria As Criteria)

    Using cnm = ConnectionManager.GetManager()

      Using cmd As SqlCommand = cnm.Connection.CreateSQLCommand

        cmd.CommandText = "DELETE velvatix_HR_EMPL_ASSET WHERE DTB=@DTB AND LINE_ID=@LINE_ID"
        cmd.Parameters.AddWithValue("@DTB", _DTB)
        cmd.Parameters.AddWithValue("@LINE_ID", criteria._lineId)
        cmd.ExecuteNonQuery()
      End Using
    End Using
  End Sub

 ''' <summary>
 ''' After any data portal call executed on the server, the list cache is cleared there too;
 ''' client-side copies rely on the explicit calls in Save and DeleteEAS.
 ''' </summary>
 Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      EASInfoList.InvalidateCache()
    End If
  End Sub

#End Region
#Region "Externally Added Methods"
	''' <summary>
	''' Checks the cached EASInfoList rather than the database; a non-numeric string becomes 0.
	''' </summary>
	Public Shared Function Exists(ByVal pLineId As String) As Boolean
		Dim lineIdInt As Integer = StrUtilities.Nz(pLineId.Trim, 0)
		Return EASInfoList.ContainsCode(lineIdInt)
	End Function
#End Region

#Region "IsExists"
	''' <summary>
	''' Queries the database directly. The XElement value concatenates the pieces into SQL text,
	''' with single quotes in the BE code doubled, so a code A'B becomes 'A''B'; returns True when
	''' the count is above zero.
	''' </summary>
	Public Shared Function KeyDuplicated(ByVal pLineId As Integer) As Boolean
		Dim sqlStr As String = New XElement("SqlText", _
			"SELECT COUNT(*) FROM velvatix_HR_EMPL_ASSET WHERE DTB='", Replace(velvatixContext.CurrentBECode(), "'", "''"), "' AND LINE_ID=", pLineId).Value.Trim
		Return SQLCommander.GetScalarInteger(sqlStr) > 0
	End Function
#End Region


#Region "IGenPartObject standard Part methods"


	''' <summary>
	''' Adapts the string-keyed IGenPartObject calls to the typed CloneEAS and GetBO.
	''' </summary>
	Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
		Return CloneEAS(newId)
	End Function

	Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
		Return GetBO(id)
	End Function


	Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
		Return Helper.Action.StandardReferenceCommands()
	End Function

	Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
		Return GetType(EAS).ToString
	End Function

	Public Function myName() As String Implements Helper.IGenPartObject.myName
		Return GetType(EAS).ToString.Leaf
	End Function


	Public Function myQueryList() As IList Implements Helper.IGenPartObject.myQueryList
		Return EASInfoList.GetEASInfoList
	End Function

#End Region

	''' <summary>
	''' Unique Reference
	''' </summary>
	''' <returns></returns>
	Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
		' Built from the type name's Leaf, "#" and _emplCode; LineId does not enter it.
		Return $"{Me.GetType.ToString.Leaf}#{_emplCode}"
	End Function

	''' <summary>
	''' Tên loại giao dịch
	''' </summary>
	''' <returns></returns>
	Public Function Get_TransType() As String Implements IDocLink.Get_TransType
		' String.Format with no arguments returns its input, so this yields the type name's Leaf.
		Return String.Format(Me.GetType.ToString.Leaf)
	End Function


End Class

''' <summary>
''' Read-only copy of a table row, created only through GetEASInfo or EmptyEASInfo. It formats the
''' dates as yyyy-MM-dd text and answers IInfo with the key, the employee code and the asset name.
''' </summary>
<Serializable()> _
Public Class EASInfo
	Inherits ReadOnlyBase(Of EASInfo)
	Implements IComparable, Helper.IInfo

#Region "Business Properties and Methods"

#Region " Member Variables "

	Private _lineId As Integer      ' Key
	Private _emplCode As String = String.Empty
	Private _assetCode As String = String.Empty
	Private _assetName As String = String.Empty
	Private _receivingDate As New Helper.SmartDate()
	Private _returnDate As New Helper.SmartDate()
	Private _notes As String = String.Empty
	Private _updated As Integer
	Private _updatedBy As String = String.Empty
#End Region


#Region " Business Properties "
	Public ReadOnly Property LineId() As Integer
		Get
			Return _lineId
		End Get
	End Property

	Public ReadOnly Property EmplCode As String
		Get
			Return _emplCode
		End Get
	End Property

	''' <summary>
	''' Not stored; looked up in EMPInfoList on each read.
	''' </summary>
	Public ReadOnly Property EmplName As String
		Get
			Return EMPInfoList.GetDescription(_emplCode)
		End Get
	End Property

	Public ReadOnly Property AssetCode As String
		Get
			Return _assetCode
		End Get
	End Property

	Public ReadOnly Property AssetName As String
		Get
			Return _assetName
		End Get
	End Property

	Public ReadOnly Property ReceivingDate As String
		Get
			Return _receivingDate.ToString("yyyy-MM-dd")
		End Get
	End Property

	Public ReadOnly Property ReturnDate As String
		Get
			Return _returnDate.ToString("yyyy-MM-dd")
		End Get
	End Property

	Public ReadOnly Property Notes As String
		Get
			Return _notes
		End Get
	End Property

	Public ReadOnly Property Updated As Integer
		Get
			Return _updated
		End Get
	End Property

	Public ReadOnly Property UpdatedBy As String
		Get
			Return _updatedBy
		End Get
	End Property

#End Region

	Protected Overrides Function GetIdValue() As Object
		Return _lineId
	End Function

	Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
		Dim IDObjectStr As String = IDObject.ToString().Trim()
		Dim IDObjectInt As Integer = StrUtilities.Nz(IDObjectStr, 0)

		If _lineId < IDObjectInt Then
			Return -1
		ElseIf _lineId > IDObjectInt Then
			Return 1
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' The integer key is converted implicitly to text, so 42 becomes "42".
	''' </summary>
	Public ReadOnly Property Code As String Implements Helper.IInfo.Code
		Get
			Return _lineId
		End Get
	End Property

	Public ReadOnly Property LookUp As String Implements Helper.IInfo.LookUp
		Get
			Return _emplCode
		End Get
	End Property

	Public ReadOnly Property Description As String Implements Helper.IInfo.Description
		Get
			Return _assetName
		End Get
	End Property


#End Region

	''' <summary>
	''' Instance entry point that clears the shared EASInfoList cache.
	''' </summary>
	Public Sub InvalidateCache()
		EASInfoList.InvalidateCache()
	End Sub

	Friend Overloads Shared Function GetEASInfo(ByVal dr As velvatix_HR_EMPL_ASSET) As EASInfo
		Return New EASInfo(dr)
	End Function


	''' <summary>
	''' Placeholder with only the key set and every other field at its default.
	''' </summary>
	Friend Overloads Shared Function EmptyEASInfo(Optional ByVal pLineId As Integer = 0) As EASInfo
		Return New EASInfo() With {._lineId = pLineId}
	End Function

	''' <summary>
	''' Copies a row, trimming the text columns and passing the date columns through SmartDate.Text.
	''' </summary>
	Private Sub New(ByVal _row As velvatix_HR_EMPL_ASSET)
		_lineId = _row.LINE_ID
		_emplCode = _row.EMPL_CODE.Trim
		_assetCode = _row.ASSET_CODE.Trim
		_assetName = _row.ASSET_NAME.Trim
		_receivingDate.Text = _row.RECEIVING_DATE
		_returnDate.Text = _row.RETURN_DATE
		_notes = _row.NOTES.Trim
		_updated = _row.UPDATED
		_updatedBy = _row.UPDATED_BY.Trim
	End Sub

	Private Sub New()
		' prevent direct creation
	End Sub
End Class

End Namespace
