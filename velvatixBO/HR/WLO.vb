' Holds one working-location record as an editable CSLA business object that can be created,
' fetched, validated, saved and deleted, with its queries scoped to the current business entity
' code. Shared factory methods go through the DataPortal, which routes to the private DataPortal_
' methods. Fetch and delete query the HR data context with LINQ, while insert and update both call
' one stored procedure. Every string setter keeps its field non-null and raises a change only on a
' real difference, and values are trimmed when loaded and when saved. Validation rules come from
' the class schema's field list, and the cached WLOInfoList is invalidated around saves and after
' server-side portal calls.
Imports Csla
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.Action

Imports velvatix.BO.BusinessRules

Namespace HR

#Region " Business Class "

	''' <summary>
	''' WLO Object
	''' </summary>
	<Serializable()> _
	Public Class WLO
		Inherits BusinessBase(Of WLO)
        Implements IGenPartObject
        Implements IComparable
        Implements IDocLink


        Private _DTB As String = String.Empty
#Region " Business Properties and Methods "

		' SPC Table Def
		'WLO_ID C 4
		'DESCRIPTN C 30
		'LOOKUP C 40
		'CLOSED C 1
		'NOTES M 10
		'SITE C 4
		'DEPARTMENT C 4
		'TEAM_ID C 4
		'GROUP_ID C 4
		'GL_ACCOUNT1 C 6
		'GL_ACCOUNT2 C 6
		'GL_ACCOUNT3 C 6
		'GL_ACCOUNT4 C 6
		'GL_ACCOUNT5 C 6
		'COST_CENTER C 6
		'ANAL_L0 C 6
		'ANAL_L1 C 6
		'ANAL_L2 C 6
		'ANAL_L3 C 6
		'ANAL_L4 C 6
		'ANAL_L5 C 6
		'ANAL_L6 C 6
		'ANAL_L7 C 6
		'ANAL_L8 C 6
		'ANAL_L9 C 6
		'UPDATED D 8
		'UPDATED_BY C 5


		' primary key field declaration 
		Private _wloId As String = String.Empty
		' Non primary key field declaration 
		Private _descriptn As String = String.Empty
		Private _lookup As String = String.Empty
		Private _closed As String = String.Empty
		Private _notes As String = String.Empty
		Private _site As String = String.Empty
		Private _department As String = String.Empty
		Private _teamId As String = String.Empty
		Private _groupId As String = String.Empty
		Private _glAccount1 As String = String.Empty
		Private _glAccount2 As String = String.Empty
		Private _glAccount3 As String = String.Empty
		Private _glAccount4 As String = String.Empty
		Private _glAccount5 As String = String.Empty
		Private _costCenter As String = String.Empty
		Private _analL0 As String = String.Empty
		Private _analL1 As String = String.Empty
		Private _analL2 As String = String.Empty
		Private _analL3 As String = String.Empty
		Private _analL4 As String = String.Empty
		Private _analL5 As String = String.Empty
		Private _analL6 As String = String.Empty
		Private _analL7 As String = String.Empty
		Private _analL8 As String = String.Empty
		Private _analL9 As String = String.Empty
		''' <summary>
		''' Stored as a SmartDate so the Updated property can take and return its value as text.
		''' </summary>
		Private _updated As SmartDate = New SmartDate
		Private _updatedBy As String = String.Empty


		' Primary key property 
		<System.ComponentModel.DataObjectField(True, False)> _
		Public ReadOnly Property WloId() As String
			Get
				Return _wloId
			End Get
		End Property


		' Non primary key properties
		Public Property Descriptn() As String
			Get
				Return _descriptn
			End Get
			Set(ByVal value As String)
				' CanWriteProperty with True raises an exception when the caller may not write
				' this property, so nothing below runs. A null value then becomes empty, which
				' keeps every field non-null for the Trim calls in fetch and insert. String.Equals
				' is ordinal and case-sensitive, so assigning "ab" over "ab" leaves the object
				' clean, while "AB" marks it dirty. Each string property below follows this same
				' pattern.
				CanWriteProperty("Descriptn", True)
				If value Is Nothing Then value = String.Empty
				If Not _descriptn.Equals(value) Then
					_descriptn = value
					PropertyHasChanged("Descriptn")
				End If
			End Set
		End Property

		Public Property Lookup() As String
			Get
				Return _lookup
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Lookup", True)
				If value Is Nothing Then value = String.Empty
				If Not _lookup.Equals(value) Then
					_lookup = value
					PropertyHasChanged("Lookup")
				End If
			End Set
		End Property

		Public Property Closed() As String
			Get
				Return _closed
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Closed", True)
				If value Is Nothing Then value = String.Empty
				If Not _closed.Equals(value) Then
					_closed = value
					PropertyHasChanged("Closed")
				End If
			End Set
		End Property

		Public Property Notes() As String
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

		Public Property Site() As String
			Get
				Return _site
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Site", True)
				If value Is Nothing Then value = String.Empty
				If Not _site.Equals(value) Then
					_site = value
					PropertyHasChanged("Site")
				End If
			End Set
		End Property

		Public Property Department() As String
			Get
				Return _department
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Department", True)
				If value Is Nothing Then value = String.Empty
				If Not _department.Equals(value) Then
					_department = value
					PropertyHasChanged("Department")
				End If
			End Set
		End Property

		Public Property TeamId() As String
			Get
				Return _teamId
			End Get
			Set(ByVal value As String)
				CanWriteProperty("TeamId", True)
				If value Is Nothing Then value = String.Empty
				If Not _teamId.Equals(value) Then
					_teamId = value
					PropertyHasChanged("TeamId")
				End If
			End Set
		End Property

		Public Property GroupId() As String
			Get
				Return _groupId
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GroupId", True)
				If value Is Nothing Then value = String.Empty
				If Not _groupId.Equals(value) Then
					_groupId = value
					PropertyHasChanged("GroupId")
				End If
			End Set
		End Property

		Public Property GlAccount1() As String
			Get
				Return _glAccount1
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GlAccount1", True)
				If value Is Nothing Then value = String.Empty
				If Not _glAccount1.Equals(value) Then
					_glAccount1 = value
					PropertyHasChanged("GlAccount1")
				End If
			End Set
		End Property

		Public Property GlAccount2() As String
			Get
				Return _glAccount2
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GlAccount2", True)
				If value Is Nothing Then value = String.Empty
				If Not _glAccount2.Equals(value) Then
					_glAccount2 = value
					PropertyHasChanged("GlAccount2")
				End If
			End Set
		End Property

		Public Property GlAccount3() As String
			Get
				Return _glAccount3
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GlAccount3", True)
				If value Is Nothing Then value = String.Empty
				If Not _glAccount3.Equals(value) Then
					_glAccount3 = value
					PropertyHasChanged("GlAccount3")
				End If
			End Set
		End Property

		Public Property GlAccount4() As String
			Get
				Return _glAccount4
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GlAccount4", True)
				If value Is Nothing Then value = String.Empty
				If Not _glAccount4.Equals(value) Then
					_glAccount4 = value
					PropertyHasChanged("GlAccount4")
				End If
			End Set
		End Property

		Public Property GlAccount5() As String
			Get
				Return _glAccount5
			End Get
			Set(ByVal value As String)
				CanWriteProperty("GlAccount5", True)
				If value Is Nothing Then value = String.Empty
				If Not _glAccount5.Equals(value) Then
					_glAccount5 = value
					PropertyHasChanged("GlAccount5")
				End If
			End Set
		End Property

		Public Property CostCenter() As String
			Get
				Return _costCenter
			End Get
			Set(ByVal value As String)
				CanWriteProperty("CostCenter", True)
				If value Is Nothing Then value = String.Empty
				If Not _costCenter.Equals(value) Then
					_costCenter = value
					PropertyHasChanged("CostCenter")
				End If
			End Set
		End Property

		Public Property AnalL0() As String
			Get
				Return _analL0
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL0", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL0.Equals(value) Then
					_analL0 = value
					PropertyHasChanged("AnalL0")
				End If
			End Set
		End Property


        ''' <summary>
        ''' Reads and writes the same field as AnalL0, so a change made through either property
        ''' shows in both. It reports the change under the name "ParentWloId" and makes no
        ''' CanWriteProperty check.
        ''' </summary>
        Public Property ParentWloId() As String
            Get
                Return _analL0
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analL0.Equals(value) Then
                    _analL0 = value
                    PropertyHasChanged("ParentWloId")
                End If
            End Set
        End Property


		Public Property AnalL1() As String
			Get
				Return _analL1
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL1", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL1.Equals(value) Then
					_analL1 = value
					PropertyHasChanged("AnalL1")
				End If
			End Set
		End Property

		Public Property AnalL2() As String
			Get
				Return _analL2
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL2", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL2.Equals(value) Then
					_analL2 = value
					PropertyHasChanged("AnalL2")
				End If
			End Set
		End Property

		Public Property AnalL3() As String
			Get
				Return _analL3
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL3", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL3.Equals(value) Then
					_analL3 = value
					PropertyHasChanged("AnalL3")
				End If
			End Set
		End Property

		Public Property AnalL4() As String
			Get
				Return _analL4
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL4", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL4.Equals(value) Then
					_analL4 = value
					PropertyHasChanged("AnalL4")
				End If
			End Set
		End Property

		Public Property AnalL5() As String
			Get
				Return _analL5
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL5", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL5.Equals(value) Then
					_analL5 = value
					PropertyHasChanged("AnalL5")
				End If
			End Set
		End Property

		Public Property AnalL6() As String
			Get
				Return _analL6
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL6", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL6.Equals(value) Then
					_analL6 = value
					PropertyHasChanged("AnalL6")
				End If
			End Set
		End Property

		Public Property AnalL7() As String
			Get
				Return _analL7
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL7", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL7.Equals(value) Then
					_analL7 = value
					PropertyHasChanged("AnalL7")
				End If
			End Set
		End Property

		Public Property AnalL8() As String
			Get
				Return _analL8
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL8", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL8.Equals(value) Then
					_analL8 = value
					PropertyHasChanged("AnalL8")
				End If
			End Set
		End Property

		Public Property AnalL9() As String
			Get
				Return _analL9
			End Get
			Set(ByVal value As String)
				CanWriteProperty("AnalL9", True)
				If value Is Nothing Then value = String.Empty
				If Not _analL9.Equals(value) Then
					_analL9 = value
					PropertyHasChanged("AnalL9")
				End If
			End Set
		End Property

		Public Property Updated() As String
			Get
				Return _updated.Text
			End Get
			Set(ByVal value As String)
				CanWriteProperty("Updated", True)
				If value Is Nothing Then value = String.Empty
				If Not _updated.Equals(value) Then
					_updated.Text = value
					PropertyHasChanged("Updated")
				End If
			End Set
		End Property

		''' <summary>
		''' Read-only. The only value it can hold is the one fetch loaded.
		''' </summary>
		Public ReadOnly Property UpdatedBy() As String
			Get
				Return _updatedBy
			End Get
		End Property

		''' <summary>
		''' Returns the WloId as the identity of the object, overrides the base GetIdValue
		''' </summary>
		''' <returns>WloId</returns>
		Protected Overrides Function GetIdValue() As Object
			' CSLA uses this value as the object's identity when comparing and tracking instances.
			Return _wloId
		End Function

        ''' <summary>
        ''' Compares this object's trimmed key with the trimmed ToString of the argument, using VB
        ''' string comparison. For example, "W01 " against "W01" returns 0, and "A1" against "B1"
        ''' returns -1. A Nothing argument raises NullReferenceException at ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim arg As String = IDObject.ToString
            Dim larg As String = arg.Trim
            If _wloId.Trim < larg Then
                Return -1
            ElseIf _wloId.Trim > larg Then
                Return 1
            Else
                Return 0
            End If
        End Function

#Region " SharedRules"
		''' <summary>
		''' Holds no rules, so AddBusinessRules currently gets only the schema-driven rules from it.
		''' </summary>
		Private Sub AddSharedCommonRules()

		End Sub
#End Region

		Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()


			' For each schema field, rules are added at rising priority: required check at 0,
			' regex match at 1, and live lookup-code check at 2 when CATMAPInfoList reports a
			' mapping for the field. CSLA runs lower priorities first.
			For Each field As ClassField In ClassSchema(Of WLO)._FieldList
				If field.Required Then _
				 ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, field.FieldName, 0)
				If Not field.RegexPattern = String.Empty Then _
				  ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
					New Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
				'FOR EACH CATMAP FIELDS (LKUP ADDED AS VELVATIX_CAT_DEFLT)
				If CATMAPInfoList.ContainsCode(field, Nothing) Then _
				   ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)

			Next
			MyBase.AddBusinessRules()
		End Sub

		''' <summary>
		''' Private, so instances come only from the shared factories, the DataPortal or Clone. Each
		''' construction takes the current business entity code at that moment.
		''' </summary>
		Private Sub New()
            _DTB = velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Builds an instance without the DataPortal, so the key and every field stay empty. Rules
        ''' are checked at once so that required-field breaks are visible straight away.
        ''' </summary>
        Public Shared Function BlankWLO() As WLO
            Dim WLO As New WLO
            WLO.ValidationRules.CheckRules()
            Return WLO
        End Function

		Public Shared Function NewWLO(ByVal pWloId As String) As WLO
			' KeyDuplicated queries the database through ExistsCommand. A key that already exists
			' for the current entity and site is rejected with a SecurityException carrying the
			' NOACCESS resource text.
			If KeyDuplicated(pWloId) Then _
			Throw New System.Security.SecurityException( _
			String.Format(SatResourceProxy.ResStr("NOACCESS"), _
			SatResourceProxy.ResStr("WLO")))
			' Leads to DataPortal_Create, which is marked RunLocal and so runs in the calling
			' process.
			Return DataPortal.Create(Of WLO)(New Criteria(pWloId))

		End Function

        ''' <summary>
        ''' Trims the id before delegating, so " W01 " creates "W01". A Nothing ID raises
        ''' NullReferenceException at Trim.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As WLO
            Dim id_ As String = ID.Trim
            Return NewWLO(id_)
        End Function
        ''' <summary>
        ''' Passes the key through untrimmed. GetBO is the variant that trims it first.
        ''' </summary>
        Public Shared Function GetWLO(ByVal pWloId As String) As WLO
            Return DataPortal.Fetch(Of WLO)(New Criteria(pWloId))

        End Function

        Public Shared Function GetBO(ByVal ID As String) As WLO
            Dim id_ As String = ID.Trim
            Return GetWLO(id_)
        End Function

        Public Shared Sub DeleteWLO(ByVal pWloId As String)

            ' Refuses the delete while any EAW assignment still references this location. Only
            ' when the count is zero does the DataPortal delete run.
            If EAWInfoList.GetEAWInfoListByWLO(pWloId).Count > 0 Then
                ExceptionThower.BusinessRuleStop("Can not delete a working location when there are users assigned to the location. User EAW - Employee assignment to unassign users first")
            Else
			DataPortal.Delete(New Criteria(pWloId))
			End If
        End Sub

        ''' <summary>
        ''' Not-dirty and not-savable objects are rejected before any data access. ApplyEdit commits
        ''' pending edit levels, and the list cache is invalidated here on the client.
        ''' DataPortal_OnDataPortalInvokeComplete invalidates it again on the server.
        ''' </summary>
        Public Overrides Function Save() As WLO
            If Not IsDirty Then _
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))

            If Not IsSavable Then _
            Throw New Validation.ValidationException( _
            String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WLO")))
            ApplyEdit()
            WLOInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneWLO(ByVal ID As String) As WLO
            ' The copy carries every field, including UpdatedBy. MarkNew then makes its next Save
            ' go down the insert path under the new trimmed key, and rules are rechecked against
            ' that key.
            Dim cloned_WLO As WLO = MyBase.Clone
            Dim id_ As String = ID.Trim
            cloned_WLO._wloId = id_
            cloned_WLO.MarkNew()
            cloned_WLO.ValidationRules.CheckRules()
            cloned_WLO.ApplyEdit()
            Return cloned_WLO
        End Function


#End Region

#Region " Data Access "


		''' <summary>
		''' Used by Shared Factory Methods to Initializes a new instance of the class. 
		''' </summary>
		<Serializable()> _
		Private Class Criteria

			''' <summary>
			''' Key carried from a factory method to the matching DataPortal_ method.
			''' </summary>
			Public _wloId As String = String.Empty

			''' <summary>
			''' Creates criteria
			''' </summary>
			Public Sub New(ByVal pWloId As String)

				_wloId = pWloId
			End Sub

		End Class

		''' <summary>
		''' Called from the FactoryMethod to provide default (New) values for the 
		''' Collection. 
		''' </summary>
		<RunLocal()> _
		Private Sub DataPortal_Create(ByVal criteria As Criteria)

			' Only the key is set. Every other field keeps its empty default until the caller sets
			' it.
			_wloId = criteria._wloId
			ValidationRules.CheckRules()
		End Sub

		''' <summary>
		''' Called from Factory method to fill this object with Data 
		''' </summary>
		''' <param name="criteria">The Criteria.</param>
		Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

			Using ctx As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext
				Dim rec As velvatix_HR_WLO
				' Each matching row is copied in turn, so if several rows match, the last one
				' wins. When none match, the fields keep their defaults, and WloId stays empty
				' rather than taking the requested key.
				For Each rec In (From _WLO In ctx.DataContext.velvatix_HR_WLOs Where _WLO.DTB = _DTB AndAlso _WLO.WLO_ID = criteria._wloId)
					_wloId = rec.WLO_ID.Trim
					_descriptn = rec.DESCRIPTN.Trim
					_lookup = rec.LOOKUP.Trim
					' CLOSED is copied as stored, without Trim, unlike the other character
					' columns.
					_closed = rec.CLOSED
					_notes = rec.NOTES.Trim
					_site = rec.SITE.Trim
					_department = rec.DEPARTMENT.Trim
					_teamId = rec.TEAM_ID.Trim
					_groupId = rec.GROUP_ID.Trim
					_glAccount1 = rec.GL_ACCOUNT1.Trim
					_glAccount2 = rec.GL_ACCOUNT2.Trim
					_glAccount3 = rec.GL_ACCOUNT3.Trim
					_glAccount4 = rec.GL_ACCOUNT4.Trim
					_glAccount5 = rec.GL_ACCOUNT5.Trim
					_costCenter = rec.COST_CENTER.Trim
					_analL0 = rec.ANAL_L0.Trim
					_analL1 = rec.ANAL_L1.Trim
					_analL2 = rec.ANAL_L2.Trim
					_analL3 = rec.ANAL_L3.Trim
					_analL4 = rec.ANAL_L4.Trim
					_analL5 = rec.ANAL_L5.Trim
					_analL6 = rec.ANAL_L6.Trim
					_analL7 = rec.ANAL_L7.Trim
					_analL8 = rec.ANAL_L8.Trim
					_analL9 = rec.ANAL_L9.Trim
					' Assigning Text makes the SmartDate parse the stored UPDATED value.
					_updated.Text = rec.UPDATED
					_updatedBy = rec.UPDATED_BY.Trim
				Next
			End Using
		End Sub

		''' <summary>
		''' Called from Factory Method to persist(Save()) a new object to the database 
		''' </summary>
		Protected Overrides Sub DataPortal_Insert()

			Using mgr As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand

                    cm.CommandType = CommandType.StoredProcedure
                    ' A single stored procedure handles both new and existing rows, because
                    ' DataPortal_Update calls this same method.
                    cm.CommandText = "velvatix_WLO_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        '''<summary>
        ''' Sets the Insert Parameters
		''' </summary>
		''' <param name="cm">The Sql Command to set the Parameters to.</param>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)


            ' Add Parameters To the Command Object
            cm.Parameters.AddWithValue("@DTB", _DTB)
            ' Values are trimmed before they are sent. Because every setter stores empty rather
            ' than Nothing, none of these Trim calls meets a null.
            cm.Parameters.AddWithValue("@WLO_ID", _wloId.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim)
            cm.Parameters.AddWithValue("@CLOSED", _closed.Trim)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
            cm.Parameters.AddWithValue("@SITE", _site.Trim)
            cm.Parameters.AddWithValue("@DEPARTMENT", _department.Trim)
            cm.Parameters.AddWithValue("@TEAM_ID", _teamId.Trim)
            cm.Parameters.AddWithValue("@GROUP_ID", _groupId.Trim)
            cm.Parameters.AddWithValue("@GL_ACCOUNT1", _glAccount1.Trim)
            cm.Parameters.AddWithValue("@GL_ACCOUNT2", _glAccount2.Trim)
            cm.Parameters.AddWithValue("@GL_ACCOUNT3", _glAccount3.Trim)
            cm.Parameters.AddWithValue("@GL_ACCOUNT4", _glAccount4.Trim)
            cm.Parameters.AddWithValue("@GL_ACCOUNT5", _glAccount5.Trim)
            cm.Parameters.AddWithValue("@COST_CENTER", _costCenter.Trim)
            cm.Parameters.AddWithValue("@ANAL_L0", _analL0.Trim)
            cm.Parameters.AddWithValue("@ANAL_L1", _analL1.Trim)
            cm.Parameters.AddWithValue("@ANAL_L2", _analL2.Trim)
            cm.Parameters.AddWithValue("@ANAL_L3", _analL3.Trim)
            cm.Parameters.AddWithValue("@ANAL_L4", _analL4.Trim)
            cm.Parameters.AddWithValue("@ANAL_L5", _analL5.Trim)
            cm.Parameters.AddWithValue("@ANAL_L6", _analL6.Trim)
            cm.Parameters.AddWithValue("@ANAL_L7", _analL7.Trim)
            cm.Parameters.AddWithValue("@ANAL_L8", _analL8.Trim)
            cm.Parameters.AddWithValue("@ANAL_L9", _analL9.Trim)
            ' The stamp always comes from today's date and the current user code, not from the
            ' Updated or UpdatedBy fields.
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)

		End Sub
		''' <summary>
		''' Called from Save() to persist(Save) to the database 
		''' </summary>
		Protected Overrides Sub DataPortal_Update()

			' Update reuses insert, so both send the full parameter set to the same stored
			' procedure.
			DataPortal_Insert()
		End Sub

		''' <summary>
		''' Delets Instance
		''' </summary>
		Protected Overrides Sub DataPortal_DeleteSelf()
			' Deletes by this instance's key. Since this instance has a loaded _site, the site
			' filter in DataPortal_Delete applies to it.
			DataPortal_Delete(New Criteria(_wloId))
		End Sub

		''' <summary>
		''' Deletes the Object from database
		''' </summary>
		''' <param name="criteria">The criteria.</param>
		Private Sub DataPortal_Delete(ByVal criteria As Criteria)
			Using cm As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext
                With cm.DataContext
                    ' Rows must match on business entity and on the code, and on this object's
                    ' _site when one is loaded. When DeleteWLO runs, this is a fresh instance whose
                    ' _site was never loaded, so the site is not filtered, as in fetch.
                    ' Every matching row is removed, and none are when nothing matches.
                    Dim del = From _WLO In .velvatix_HR_WLOs Where _WLO.DTB = _DTB AndAlso (_site = String.Empty OrElse _WLO.SITE = _site) AndAlso _WLO.WLO_ID = criteria._wloId
                    .velvatix_HR_WLOs.DeleteAllOnSubmit(del)
                    .SubmitChanges()
                End With
            End Using
        End Sub

		''' <summary>
		''' Runs after every DataPortal call. Only where the call executes on the server is the
		''' shared info list cache invalidated, so readers there reload it afterwards.
		''' </summary>
		Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
			If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
				WLOInfoList.InvalidateCache()
			End If
		End Sub

		''' <summary>
		''' Answers from WLOInfoList, not by a fresh query as KeyDuplicated does, so its result
		''' follows whatever that list holds.
		''' </summary>
		Public Shared Function Exists(ByVal pWloId As String) As Boolean
			Dim crit As String = pWloId
			Dim Ret As WLOInfo = Nothing
			Return WLOInfoList.ContainsCode(crit, Ret)
		End Function
		''' <summary>
		''' Runs ExistsCommand through the DataPortal and returns the flag it set during execution.
		''' </summary>
		Public Shared Function KeyDuplicated(ByVal pWloId As String) As Boolean
            Dim cm As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pWloId))
            Return cm.Exists
        End Function

		<Serializable()> _
		Private Class ExistsCommand
			Inherits CommandBase

            ''' <summary>
            ''' Captured in the constructor, so the business entity code is the caller's, even if
            ''' execution moves elsewhere.
            ''' </summary>
            Public _DTB As String = String.Empty
            Public _wloId As String = String.Empty
			Private mExists As Boolean

			Public ReadOnly Property Exists() As Boolean
				Get
					Return mExists
				End Get
			End Property

			Public Sub New(ByVal pWloId As String)
                _DTB = velvatixContext.CurrentBECode()
				_wloId = pWloId
			End Sub

            Protected Overrides Sub DataPortal_Execute()
                'do query here evaluate param value and set return value
                Using cm As ContextManager(Of HRMDataContext) = ContextManager(Of HRMDataContext).GetDataContext
                    With cm.DataContext
                        ' Unlike fetch, this check also requires the row's SITE to equal the
                        ' current context site. A key stored under another site therefore does not
                        ' count as a duplicate.
                        Dim q = From _WLO In .velvatix_HR_WLOs Where _WLO.DTB = _DTB AndAlso _WLO.SITE = velvatixContext.MySite AndAlso _WLO.WLO_ID = _wloId

                        mExists = q.Count > 0
                    End With
                End Using
            End Sub

        End Class

#End Region

#Region " Interface Implementation "

        ''' <summary>
        ''' These members expose the object to generic code through IGenPartObject: clone, fetch by
        ''' id, command list, type names and the info list used for queries.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneWLO(newId)
        End Function
		Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
			Return GetBO(id)
		End Function
		Public Function myCommands() As String() Implements IGenPartObject.myCommands
			Return StandardReferenceCommands()
		End Function
		Public Function myFullName() As String Implements IGenPartObject.myFullName
			Return GetType(HR.WLO).ToString
		End Function
		Public Function myName() As String Implements IGenPartObject.myName
			Return GetType(HR.WLO).ToString.Leaf
		End Function
		Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
			Return WLOInfoList.GetWLOInfoList
		End Function

#End Region


        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Builds a reference string from the Leaf of the type name and the key, joined by '#'.
            ' For key "W01" this gives Leaf of the type name, then "#W01".
            Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _wloId)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            ' The type-name Leaf is passed to String.Format as the format string itself, with no
            ' arguments.
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function
    End Class

#End Region
End Namespace
