' Editable business object for one row of the SSRFMSC table, identified by an asset code and a
' page and scoped by SUN_DB and SUN_TB. Fetch splits the row's KEY_FIELDS and SUN_DATA text into
' typed properties through the field metadata of ClassSchema(Of AD). Insert rebuilds both strings
' from the properties and passes them to a single insert-or-update stored procedure, which Update
' also uses. Amounts are decimals in the object and digit strings of thousandths in the row.
' Shared factories route create, fetch and delete through the CSLA DataPortal, and the ID form
' "assetCode:page" links GetIdValue, the ID-based factories, Exists and CloneBO, while Save and
' DeleteAD invalidate the ADInfoList cache that Exists reads.
#Region " using "

Imports System
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlTypes

Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

#End Region

Namespace FA
	
	<Serializable()>
	Partial Public Class AD
		Inherits BusinessBase(Of AD)
		Implements IGenPartObject
		
		#Region " Business Methods "
		''' <summary>
		''' Value stored in SUN_TB for every row of this kind; Fetch filters on it, and Insert and
		''' Delete write or match it.
		''' </summary>
		Friend Const _SUNTB As String = "FDR"
		
		#End Region
		
		#Region " Business Properties "
		
		''' <summary>
		''' Matched against SUN_DB in Fetch and Delete and passed first to the insert-or-update
		''' procedure, so every read and write is scoped to it.
		''' </summary>
		Private _DTB As String
		''' <summary>
		''' Raw SUN_DATA text of the fetched row with trailing blanks removed; Insert writes the
		''' field values back into it before storing it.
		''' </summary>
		Private _data As String
		
		Private _assetCode As String
		''' <summary>
		''' DataObjectField(True, False) marks a primary-key field for data binding; with Page it
		''' forms the identity returned by GetIdValue.
		''' </summary>
		<DataObjectField(True, False)>
		Public ReadOnly Property AssetCode As String
			Get
				CanReadProperty("AssetCode", True)
				Return _assetCode
			End Get
		End Property
		
		Private _page As String
		<DataObjectField(True, False)>
		Public ReadOnly Property Page As String
			Get
				CanReadProperty("Page", True)
				Return _page
			End Get
		End Property
		
		Private _lookup As String = String.Empty
		Public Property Lookup As String
			Get
				CanReadProperty(True)
				Return _lookup
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				' Nothing becomes an empty string, so the field is never null and the Equals test
				' cannot throw; an unchanged value skips PropertyHasChanged, so the object is not
				' marked dirty. The other editable properties follow the same pattern.
				If Value Is Nothing Then Value = String.Empty
				If Not _lookup.Equals(value) Then
					_lookup = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _updated As String = String.Empty
		Public Property Updated As String
			Get
				CanReadProperty(True)
				Return _updated
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _updated.Equals(value) Then
					_updated = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _descriptn1 As String = String.Empty
		Public Property Descriptn1 As String
			Get
				CanReadProperty(True)
				Return _descriptn1
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _descriptn1.Equals(value) Then
					_descriptn1 = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _descriptn2 As String = String.Empty
		Public Property Descriptn2 As String
			Get
				CanReadProperty(True)
				Return _descriptn2
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _descriptn2.Equals(value) Then
					_descriptn2 = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _descriptn3 As String = String.Empty
		Public Property Descriptn3 As String
			Get
				CanReadProperty(True)
				Return _descriptn3
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _descriptn3.Equals(value) Then
					_descriptn3 = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _descriptn4 As String = String.Empty
		Public Property Descriptn4 As String
			Get
				CanReadProperty(True)
				Return _descriptn4
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _descriptn4.Equals(value) Then
					_descriptn4 = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _serialNo As String = String.Empty
		Public Property SerialNo As String
			Get
				CanReadProperty(True)
				Return _serialNo
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _serialNo.Equals(value) Then
					_serialNo = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _purchaseDate As SmartDate
		Public Property PurchaseDate As String
			Get
				CanReadProperty(True)
				' Dates are exposed and assigned as text through SmartDate.Text, so parsing of the
				' entered string is left to SmartDate.
				Return _purchaseDate.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _purchaseDate.Equals(value) Then
					_purchaseDate.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private ReadOnly Property DBPurchasePrice As String
			Get
				' Stored form of the price: twelve integer digits and three decimals with
				' separators removed, so the row holds thousandths as plain digits. For 1234.5 the
				' format gives 000000001234.500 and the result is 000000001234500; Fetch reverses
				' it by dividing by 1000. Commas are removed too, for cultures whose decimal
				' separator is a comma.
				Return String.Format("{0:000000000000.000}", _purchasePrice.Float.RoundBA).Replace(".","").Replace(",","")
			End Get
		End Property
		
		Private _purchasePrice As SmartFloat
		Public Property PurchasePrice As String
			Get
				CanReadProperty(True)
				Return _purchasePrice.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _purchasePrice.Equals(value) Then
					_purchasePrice.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _commissionDate As SmartDate
		Public Property CommissionDate As String
			Get
				CanReadProperty(True)
				Return _commissionDate.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _commissionDate.Equals(value) Then
					_commissionDate.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private ReadOnly Property DBInsureValue As String
			Get
				' Same thousandths encoding as DBPurchasePrice, applied to the insured value.
				Return String.Format("{0:000000000000.000}", _insureValue.Float.RoundBA).Replace(".","").Replace(",","")
			End Get
		End Property
		
		Private _insureValue As SmartFloat
		Public Property InsureValue As String
			Get
				CanReadProperty(True)
				Return _insureValue.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _insureValue.Equals(value) Then
					_insureValue.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _insureDuePrd As String = String.Empty
		Public Property InsureDuePrd As String
			Get
				CanReadProperty(True)
				Return _insureDuePrd
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _insureDuePrd.Equals(value) Then
					_insureDuePrd = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _insureDescr As String = String.Empty
		Public Property InsureDescr As String
			Get
				CanReadProperty(True)
				Return _insureDescr
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _insureDescr.Equals(value) Then
					_insureDescr = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _decommisionDate As SmartDate
		Public Property DecommisionDate As String
			Get
				CanReadProperty(True)
				Return _decommisionDate.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _decommisionDate.Equals(value) Then
					_decommisionDate.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _disposalDate As SmartDate
		Public Property DisposalDate As String
			Get
				CanReadProperty(True)
				Return _disposalDate.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _disposalDate.Equals(value) Then
					_disposalDate.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private ReadOnly Property DBDisposalPrice As String
			Get
				' Same thousandths encoding as DBPurchasePrice, applied to the disposal price.
				Return String.Format("{0:000000000000.000}", _disposalPrice.Float.RoundBA).Replace(".","").Replace(",","")
			End Get
		End Property
		
		Private _disposalPrice As SmartFloat
		Public Property DisposalPrice As String
			Get
				CanReadProperty(True)
				Return _disposalPrice.Text
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _disposalPrice.Equals(value) Then
					_disposalPrice.Text = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _disposalRef As String = String.Empty
		Public Property DisposalRef As String
			Get
				CanReadProperty(True)
				Return _disposalRef
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _disposalRef.Equals(value) Then
					_disposalRef = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _maintenanceFreq As String = String.Empty
		Public Property MaintenanceFreq As String
			Get
				CanReadProperty(True)
				Return _maintenanceFreq
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _maintenanceFreq.Equals(value) Then
					_maintenanceFreq = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Private _maintenanceDesc As String = String.Empty
		Public Property MaintenanceDesc As String
			Get
				CanReadProperty(True)
				Return _maintenanceDesc
			End Get
			Set (ByVal Value As String)
				CanWriteProperty(True)
				If Value Is Nothing Then Value = String.Empty
				If Not _maintenanceDesc.Equals(value) Then
					_maintenanceDesc = value
					PropertyHasChanged()
				End If
			End Set
		End Property
		
		Protected Overrides Function GetIdValue As Object
			
			' Identity is "assetCode:page", e.g. "A100:1"; GetBO and NewBO parse this form and
			' Exists builds it.
			Return string.Format("{0}:{1}",_assetCode,_page)
		End Function
		
		'''<summary>
		''' Add validation rules for properties
		''' based on metadata.
		'''</summary>
		Private Sub AddSharedCommonRules()
			Dim f As ClassField
			
			' Each required field gets a StringRequired rule and each field with a regex pattern
			' gets a RegExMatch rule, both keyed by the field name; a field with neither gets no
			' rule here.
			For Each f In ClassSchema(Of AD)._fieldList
				If f.Required Then
					ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName)
				End If
				If Not String.IsNullOrEmpty(f.RegexPattern) Then
					ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
					New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern))
				End If
			Next
		End Sub
		
		Protected Overrides Sub AddBusinessRules()
			AddSharedCommonRules()
			MyBase.AddBusinessRules()
		End Sub
		
		Protected Overrides Sub AddAuthorizationRules()
		End Sub
		
		#End Region
		
		#Region " Factory Methods "
		
		Public Shared Function BlankAD() As Object
			
			' Bypasses the DataPortal, so DataPortal_Create does not run: the key stays unset and
			' rules are not checked.
			Return New AD()
		End Function
		
		Public Shared Function NewBO(ByVal ID As String) As AD
			
			' The pattern matches either the text from the start up to the first colon or text
			' following a colon up to the next one. For "A100:1" the first match is "A100" and
			' NextMatch gives "1"; with no colon NextMatch fails and page becomes an empty string.
			' Neither part is trimmed here.
			Dim assetCode = Regex.Match(ID,"(?<=[\:])[^\:]*|^[^\:]*").ToString
			Dim page = Regex.Match(ID,"(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
			Return NewAD(assetCode,page)
		End Function
		
		Public Shared Function NewAD(ByVal assetCode As String, ByVal page As String) As AD
			
			' DataPortal_Create is RunLocal, so the new object is built on the calling side with
			' its key already set.
			Return DataPortal.Create(Of AD)(New Criteria(assetCode, page))
		End Function
		
		Public Shared Function GetBO(ByVal ID As String) As AD
			
			Dim assetCode = Regex.Match(ID,"(?<=[\:])[^\:]*|^[^\:]*").ToString
			Dim page = Regex.Match(ID,"(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
			Return GetAD(assetCode,page)
		End Function
		
		Public Shared Function GetAD(ByVal assetCode As String, ByVal page As String) As AD
			
			Return DataPortal.Fetch(Of AD)(New Criteria(assetCode, page))
		End Function
		
		Public Shared Sub DeleteAD(ByVal assetCode As String, ByVal page As String)
			
			DataPortal.Delete(New Criteria(assetCode, page))
			' The cache is cleared only after the delete call returns, so a failing delete leaves
			' it as it was.
			ADInfoList.InvalidateCache()
		End Sub
		
		Public Overrides Function Save() As AD
			
			' An unchanged object is rejected with an exception rather than treated as a no-op,
			' and an invalid one with a message naming the type through myName.
			If Not IsDirty Then
				Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
			End If
			If Not IsSavable() Then
				Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(myName)))
			End If
			' The cache is cleared before the base save runs, so it is cleared even if the save
			' then fails.
			ADInfoList.InvalidateCache()
			Return MyBase.Save()
		End Function
		
		Public Function CloneAD(ByVal assetCode As String, ByVal page As String) As AD
			
			' The copy keeps every field value, including the raw _data text; only the two key
			' fields are replaced.
			Dim obj As AD = MyBase.Clone
			obj._assetCode = assetCode
			obj._page = page
			' MarkNew makes the copy count as new, so its Save goes through DataPortal_Insert.
			obj.MarkNew
			' Rules are rerun because the new key may break required or pattern rules.
			obj.ValidationRules.CheckRules
			Return obj
		End Function
		
		<RunLocal()> _
		Private Sub DataPortal_Create(ByVal criteria As Criteria)
			
			_assetCode = criteria._AssetCode
			_page = criteria._Page
			ValidationRules.CheckRules()
		End Sub
		
		Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
			
			Using db = ContextManager(Of REF_DATADataContext).GetDataContext
				' KEY_FIELDS must equal Criteria.KeyFields exactly, padding included. Only the
				' first matching row is used (Exit For below); if none match, the body never runs
				' and every field keeps its initial value, with AssetCode and Page unset.
				For Each _AD In (From x In db.DataContext.SSRFMSCs _
					Where x.SUN_DB = _DTB _
					AndAlso x.SUN_TB = _SUNTB _
					AndAlso x.KEY_FIELDS = criteria.KeyFields() _
					Select x)
					' Trailing blanks are dropped from the whole data string before GetSubData
					' splits it into fields.
					_data = _AD.SUN_DATA.TrimEnd
					' Key parts are read back from the stored KEY_FIELDS, not copied from the
					' criteria.
					_assetCode = ClassSchema(Of AD).GetSubData("_assetCode",_AD.KEY_FIELDS).Trim
					_page = ClassSchema(Of AD).GetSubData("_page",_AD.KEY_FIELDS).Trim
					' Lookup and SerialNo use TrimEnd, so their leading spaces survive, while the
					' other text fields are trimmed on both sides.
					_lookup = _AD.LOOKUP.TrimEnd
					_updated = _AD.UPDATED.Trim
					_descriptn1 = ClassSchema(Of AD).GetSubData("_descriptn1",_data).Trim
					_descriptn2 = ClassSchema(Of AD).GetSubData("_descriptn2",_data).Trim
					_descriptn3 = ClassSchema(Of AD).GetSubData("_descriptn3",_data).Trim
					_descriptn4 = ClassSchema(Of AD).GetSubData("_descriptn4",_data).Trim
					_serialNo = ClassSchema(Of AD).GetSubData("_serialNo",_data).TrimEnd
					_purchaseDate.Text = ClassSchema(Of AD).GetSubData("_purchaseDate",_data).Trim
					_purchasePrice.Text = ClassSchema(Of AD).GetSubData("_purchasePrice",_data).Trim
					' The stored digits are thousandths with no decimal point, so the parsed value
					' is divided by 1000: 000000001234500 becomes 1234.5. The division must follow
					' the Text assignment, which would overwrite it.
					_purchasePrice.Float /= 1000
					_commissionDate.Text = ClassSchema(Of AD).GetSubData("_commissionDate",_data).Trim
					_insureValue.Text = ClassSchema(Of AD).GetSubData("_insureValue",_data).Trim
					_insureValue.Float /= 1000
					_insureDuePrd = ClassSchema(Of AD).GetSubData("_insureDuePrd",_data).Trim
					_insureDescr = ClassSchema(Of AD).GetSubData("_insureDescr",_data).Trim
					_decommisionDate.Text = ClassSchema(Of AD).GetSubData("_decommisionDate",_data).Trim
					_disposalDate.Text = ClassSchema(Of AD).GetSubData("_disposalDate",_data).Trim
					_disposalPrice.Text = ClassSchema(Of AD).GetSubData("_disposalPrice",_data).Trim
					_disposalPrice.Float /= 1000
					_disposalRef = ClassSchema(Of AD).GetSubData("_disposalRef",_data).Trim
					_maintenanceFreq = ClassSchema(Of AD).GetSubData("_maintenanceFreq",_data).Trim
					_maintenanceDesc = ClassSchema(Of AD).GetSubData("_maintenanceDesc",_data).Trim
					Exit For
				Next
			End Using
		End Sub
		
		Protected Overrides Sub DataPortal_Insert()
			
			Using db = ContextManager(Of REF_DATADataContext).GetDataContext
				' key starts empty and receives the two trimmed key parts through SetSubData; the
				' other fields go into _data, which for a fetched object still holds the fetched
				' text. Dates are written as SmartDate.DBValue and amounts in the thousandths form
				' of the DB properties.
				Dim key As String = String.Empty
				ClassSchema(Of AD).SetSubData("_assetCode",_assetCode.Trim,key)
				ClassSchema(Of AD).SetSubData("_page",_page.Trim,key)
				ClassSchema(Of AD).SetSubData("_descriptn1",_descriptn1,_data)
				ClassSchema(Of AD).SetSubData("_descriptn2",_descriptn2,_data)
				ClassSchema(Of AD).SetSubData("_descriptn3",_descriptn3,_data)
				ClassSchema(Of AD).SetSubData("_descriptn4",_descriptn4,_data)
				ClassSchema(Of AD).SetSubData("_serialNo",_serialNo,_data)
				ClassSchema(Of AD).SetSubData("_purchaseDate",_purchaseDate.DBValue,_data)
				ClassSchema(Of AD).SetSubData("_purchasePrice",DBPurchasePrice,_data)
				ClassSchema(Of AD).SetSubData("_commissionDate",_commissionDate.DBValue,_data)
				ClassSchema(Of AD).SetSubData("_insureValue",DBInsureValue,_data)
				ClassSchema(Of AD).SetSubData("_insureDuePrd",_insureDuePrd,_data)
				ClassSchema(Of AD).SetSubData("_insureDescr",_insureDescr,_data)
				ClassSchema(Of AD).SetSubData("_decommisionDate",_decommisionDate.DBValue,_data)
				ClassSchema(Of AD).SetSubData("_disposalDate",_disposalDate.DBValue,_data)
				ClassSchema(Of AD).SetSubData("_disposalPrice",DBDisposalPrice,_data)
				ClassSchema(Of AD).SetSubData("_disposalRef",_disposalRef,_data)
				ClassSchema(Of AD).SetSubData("_maintenanceFreq",_maintenanceFreq,_data)
				ClassSchema(Of AD).SetSubData("_maintenanceDesc",_maintenanceDesc,_data)
				' The updated stamp sent is today's date converted by ToSunDate, not the Updated
				' property.
				db.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB,_SUNTB,key,_lookup,Today.ToSunDate(),_data)
			End Using
		End Sub
		
		Protected Overrides Sub DataPortal_Update()
			
			' Update reuses DataPortal_Insert, so new and existing rows are written by the same
			' procedure call.
			DataPortal_Insert
		End Sub
		
		Protected Overrides Sub DataPortal_DeleteSelf()
			
			' Deletes by the object's current key through the same path as the shared DeleteAD.
			DataPortal_Delete(New Criteria(_assetCode, _page))
		End Sub
		
		Private Sub DataPortal_Delete(ByVal criteria As Criteria)
			
			Using cm As ConnectionManager = ConnectionManager.GetManager
				Using sqlcm As SqlCommand = cm.Connection.CreateSQLCommand
					With sqlcm
						' The SQL text comes from an XML literal, trimmed of surrounding
						' whitespace; all three values are passed as parameters, and KEY_FIELDS is
						' built by Criteria.KeyFields just as in Fetch.
						.CommandText = <Script>DELETE SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS</Script>.Value.Trim
						' Nothing is replaced by an empty string because ADO.NET treats a
						' parameter whose value is Nothing as not supplied.
						.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
						.Parameters.AddWithValue("@SUN_TB", _SUNTB)
						.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.KeyFields, String.Empty))
						.ExecuteNonQuery
					End With
				End Using
			End Using
		End Sub
		
		Public Shared Function Exists(ByVal ID As String) As Boolean
			
			Dim info As ADInfo = Nothing
			' Answers from ADInfoList.ContainsID rather than a database query, so it depends on
			' that list's cache, which Save and DeleteAD invalidate; info only receives what
			' ContainsID passes back and is discarded.
			Return ADInfoList.ContainsID(ID, info)
		End Function
		
		Public Shared Function Exists(ByVal assetCode As String, ByVal page As String) As Boolean
			
			' Builds the same "assetCode:page" form as GetIdValue.
			Return Exists(string.Format("{0}:{1}",assetCode,page))
		End Function
		
		Public Function CloneBO(ByVal newId As String) As Object
			
			' Same pattern as NewBO but through Matches, with each part trimmed. An id without a
			' colon yields one match, so reading p1(1) throws ArgumentOutOfRangeException.
			Dim p1 = Regex.Matches(newId,"(?<=[\:])[^\:]*|^[^\:]*")
			Dim assetCode As String = p1(0).Value.Trim()
			Dim page As String = p1(1).Value.Trim()
			Return CloneAD(assetCode,page)
		End Function
		
		Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
			
			' IGenPartObject access by ID string; GetBO parses the "assetCode:page" form.
			Return GetBO(id)
		End Function
		
		Public Function myCommands() As String()
			
			Return velvatix.Helper.Action.StandardReferenceCommands()
		End Function
		
		Public Function myFullName() As String
			
			Return Me.GetType().ToString()
		End Function
		
		Public Function myName() As String
			
			' Short type name through the Leaf extension; Save also uses it as a resource key in
			' the invalid-object message.
			Return Me.GetType.ToString.Leaf
		End Function
		
		Public Function myQueryList() As System.Collections.IList
			
			Return ADInfoList.GetADInfoList
		End Function
		
		#End Region
		
		#Region " Criteria "
		
		''' <summary>
		''' Carries the two key parts through the DataPortal, so it must be serializable; its fields
		''' are Friend so DataPortal_Create can copy them.
		''' </summary>
		<Serializable()> _
		Private Class Criteria
			
			Friend _AssetCode As String
			Friend _Page As String
			
			Public Sub New(ByVal assetCode As String, ByVal page As String)
				
				_AssetCode = assetCode
				_Page = page
			End Sub
			
			Public Function KeyFields() As String
				
				' Key text compared against KEY_FIELDS by Fetch and Delete: the asset code passed
				' to FitRight with width 10 and the page with width 5, both with a space fill. A
				' row stored by Insert through SetSubData is found again only if its key has this
				' same text.
				Return StrUtilities.FitRight(_AssetCode, 10, " "c) & StrUtilities.FitRight(_Page, 5, " "c)
			End Function
		End Class
		
		#End Region
		
	End Class
	
End Namespace
