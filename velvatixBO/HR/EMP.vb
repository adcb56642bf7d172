Imports Csla
Imports Csla.Security
Imports System.ComponentModel

Imports velvatix
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.DM

Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.BusinessRules

Namespace HR
    ''' <summary>
    ''' Editable root for one employee, keyed by DTB plus EMPL_CODE. Personal fields live in
    ''' velvatix_HR_EMPL and extended fields in velvatix_HR_EMPL_EXT. Both are read by one join and
    ''' written by two stored procedures on each save.
    ''' </summary>
    <Serializable()> _
     Public Class EMP
        Inherits BusinessBase(Of EMP)
        Implements Helper.IGenPartObject, IComparable
        Implements IDocLink

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' The BE code, taken from the context. Every query and write is scoped by it.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Filled from Context.velvatixContext.MySite by the constructor and assigned nowhere else
        ''' in this class, so a clone keeps the source's value rather than the current context's.
        ''' </summary>
        Private _SITE As String = String.Empty
        ''' <summary>
        ''' Employee code and the object's identity. DataPortal_Create stores it as the criteria
        ''' carries it, Fetch stores it with trailing blanks removed, and CloneEMP stores it fully
        ''' trimmed. Inserts send it trimmed, while deletes through DataPortal_DeleteSelf send it as
        ''' held.
        ''' </summary>
        Private _emplCode As String = String.Empty
        ''' <summary>
        ''' Every string field starts as String.Empty, setters turn Nothing into empty, and Fetch
        ''' stores TrimEnd results of SafeDataReader strings. So none of them is ever Nothing, and
        ''' the .Trim calls in AddInsertParameters and AddInsertParameters_Extended cannot throw on
        ''' a null.
        ''' </summary>
        Private _firstName As String = String.Empty
        Private _midName As String = String.Empty
        Private _lastName As String = String.Empty
        Private _otherName As String = String.Empty
        Private _gender As String = String.Empty
        Private _pob As String = String.Empty
        Private _maritalStatus As String = String.Empty
        Private _ethnic As String = String.Empty
        Private _nationality As String = String.Empty
        Private _idCardNo As String = String.Empty
        Private _passportNo As String = String.Empty
        Private _currentAddr As String = String.Empty
        Private _currentCity As String = String.Empty
        Private _permanentAddr As String = String.Empty
        Private _permanentCity As String = String.Empty
        Private _homeTel As String = String.Empty
        Private _cellPhone As String = String.Empty
        Private _im As String = String.Empty
        Private _email As String = String.Empty
        Private _www As String = String.Empty
        Private _hobby As String = String.Empty
        Private _emergencyContact As String = String.Empty
        ''' <summary>
        ''' AnalE0 to AnalE9 map one-to-one onto columns ANAL_E0 to ANAL_E9. Rules come from the
        ''' class schema in AddBusinessRules, so any of them that CATMAPInfoList maps to a category
        ''' is checked against live codes in LKUInfoList.
        ''' </summary>
        Private _analE0 As String = String.Empty
        Private _analE1 As String = String.Empty
        Private _analE2 As String = String.Empty
        Private _analE3 As String = String.Empty
        Private _analE4 As String = String.Empty
        Private _analE5 As String = String.Empty
        Private _analE6 As String = String.Empty
        Private _analE7 As String = String.Empty
        Private _analE8 As String = String.Empty
        Private _analE9 As String = String.Empty
        Private _notes As String = String.Empty
        ''' <summary>
        ''' Holds the editor text unpacked from the UPDATED_BY column by GetSubData. It shares that
        ''' column with _suspend, so AddInsertParameters must pack both into the same string on
        ''' every save.
        ''' </summary>
        Private _updatedBy As String = String.Empty
        ''' <summary>
        ''' Suspend has no column of its own; it is stored inside UPDATED_BY.
        ''' </summary>
        Private _suspend As String = String.Empty
        ''' <summary>
        ''' Mapped to the DAG column. Its setter is the only one that trims on assignment; the other
        ''' string fields keep whatever spaces the caller gives until the save trims them.
        ''' </summary>
        Private _dag As String = String.Empty

        ''' <summary>
        ''' Marks EmplCode as the primary key and not an identity column. It is read-only and set
        ''' only by create, fetch and clone.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property EmplCode() As String
            Get
                ' Returns the code as held. A new object built by NewEMP("E01 ") reports "E01 "
                ' here, but its insert sends "E01". A fetched object has no trailing blanks.
                Return _emplCode
            End Get
        End Property

        ''' <summary>
        ''' Mapped to FIRST_NAME. The change test uses String.Equals, which is ordinal and
        ''' case-sensitive. Changing "Ann" to "ann" marks the object dirty and re-checks this
        ''' property's rules, while assigning "Ann" again does nothing.
        ''' </summary>
        Public Property FirstName() As String
            Get
                Return _firstName
            End Get
            Set(ByVal value As String)
                ' Throws if the current user may not write this property. The pattern below
                ' repeats in every setter.
                CanWriteProperty(True)
                ' Nothing is stored as empty, so the field is never null and later calls to Equals
                ' and Trim are safe.
                If value Is Nothing Then value = String.Empty
                ' Only a real change raises PropertyHasChanged. Assigning the same value does not
                ' mark the object dirty or re-run rules.
                If Not _firstName.Equals(value) Then
                    _firstName = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property MidName() As String
            Get
                Return _midName
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _midName.Equals(value) Then
                    _midName = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mapped to LAST_NAME. Assigning "Lee " when "Lee" is held counts as a change and marks
        ''' the object dirty, yet the save trims it and stores "Lee".
        ''' </summary>
        Public Property LastName() As String
            Get
                Return _lastName
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _lastName.Equals(value) Then
                    _lastName = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property OtherName() As String
            Get
                Return _otherName
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _otherName.Equals(value) Then
                    _otherName = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored as free text in GENDER. Any limit on allowed values can come only from the
        ''' schema-driven rules registered in AddBusinessRules.
        ''' </summary>
        Public Property Gender() As String
            Get
                Return _gender
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _gender.Equals(value) Then
                    _gender = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Date of birth held in a Helper.SmartDate. Fetch fills its Text from the integer DOB
        ''' column, the Dob property exposes Text, and AddInsertParameters sends DBValue.
        ''' </summary>
        Private _dob As New Helper.SmartDate
        Public Property Dob() As String
            Get
                Return _dob.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                ' The change test hands the raw string to SmartDate.Equals rather than comparing
                ' Text with it, so Helper.SmartDate decides whether an assignment counts as a
                ' change.
                If Not _dob.Equals(value) Then
                    _dob.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Pob() As String
            Get
                Return _pob
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _pob.Equals(value) Then
                    _pob = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property MaritalStatus() As String
            Get
                Return _maritalStatus
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _maritalStatus.Equals(value) Then
                    _maritalStatus = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Ethnic() As String
            Get
                Return _ethnic
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _ethnic.Equals(value) Then
                    _ethnic = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Nationality() As String
            Get
                Return _nationality
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _nationality.Equals(value) Then
                    _nationality = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' This property has no format check of its own. A pattern can only come from a
        ''' RegexPattern in the class schema, and it is then checked at priority 1, after the
        ''' required check.
        ''' </summary>
        Public Property IdCardNo() As String
            Get
                Return _idCardNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _idCardNo.Equals(value) Then
                    _idCardNo = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property PassportNo() As String
            Get
                Return _passportNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _passportNo.Equals(value) Then
                    _passportNo = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Current and permanent address are independent pairs of fields; nothing in this class
        ''' copies one into the other.
        ''' </summary>
        Public Property CurrentAddr() As String
            Get
                Return _currentAddr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _currentAddr.Equals(value) Then
                    _currentAddr = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property CurrentCity() As String
            Get
                Return _currentCity
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _currentCity.Equals(value) Then
                    _currentCity = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property PermanentAddr() As String
            Get
                Return _permanentAddr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _permanentAddr.Equals(value) Then
                    _permanentAddr = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property PermanentCity() As String
            Get
                Return _permanentCity
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _permanentCity.Equals(value) Then
                    _permanentCity = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property HomeTel() As String
            Get
                Return _homeTel
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _homeTel.Equals(value) Then
                    _homeTel = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property CellPhone() As String
            Get
                Return _cellPhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _cellPhone.Equals(value) Then
                    _cellPhone = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Im() As String
            Get
                Return _im
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _im.Equals(value) Then
                    _im = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' No email format is enforced in code. A schema RegexPattern for this field is the only
        ''' place such a check would be registered.
        ''' </summary>
        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _email.Equals(value) Then
                    _email = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Www() As String
            Get
                Return _www
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _www.Equals(value) Then
                    _www = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Hobby() As String
            Get
                Return _hobby
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _hobby.Equals(value) Then
                    _hobby = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmergencyContact() As String
            Get
                Return _emergencyContact
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _emergencyContact.Equals(value) Then
                    _emergencyContact = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE0() As String
            Get
                Return _analE0
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE0.Equals(value) Then
                    _analE0 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE1() As String
            Get
                Return _analE1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE1.Equals(value) Then
                    _analE1 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE2() As String
            Get
                Return _analE2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE2.Equals(value) Then
                    _analE2 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE3() As String
            Get
                Return _analE3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE3.Equals(value) Then
                    _analE3 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE4() As String
            Get
                Return _analE4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE4.Equals(value) Then
                    _analE4 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE5() As String
            Get
                Return _analE5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE5.Equals(value) Then
                    _analE5 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE6() As String
            Get
                Return _analE6
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE6.Equals(value) Then
                    _analE6 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE7() As String
            Get
                Return _analE7
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE7.Equals(value) Then
                    _analE7 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE8() As String
            Get
                Return _analE8
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE8.Equals(value) Then
                    _analE8 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalE9() As String
            Get
                Return _analE9
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analE9.Equals(value) Then
                    _analE9 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mapped to NOTES. Like the other text fields, it is saved with both ends trimmed.
        ''' </summary>
        Public Property Notes() As String
            Get
                Return _notes
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _notes.Equals(value) Then
                    _notes = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Private _updated As New Helper.SmartDate
        ''' <summary>
        ''' Editable, and an edit marks the object dirty, but the database gets the time stamped in
        ''' AddInsertParameters, not this text.
        ''' </summary>
        Public Property Updated() As String
            Get
                Return _updated.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Saved as one part of the packed UPDATED_BY string. Nothing in this class sets it to the
        ''' current user on save, so it holds whatever the caller last set or what was fetched.
        ''' </summary>
        Public Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _updatedBy.Equals(value) Then
                    _updatedBy = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Saved trimmed under the "_suspend" key of UPDATED_BY and trimmed again on fetch, so a
        ''' value such as " Y " comes back as "Y".
        ''' </summary>
        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _suspend.Equals(value) Then
                    _suspend = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mapped to the DAG column. Unlike the other setters, this one stores a trimmed value.
        ''' </summary>
        Public Property DataAccessGroup() As String
            Get
                Return _dag
            End Get
            Set(ByVal value As String)
                ' Like the other setters, this one calls CanWriteProperty.
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _dag.Equals(value) Then
                    ' The comparison uses the untrimmed value but stores the trimmed one. So if
                    ' _dag is "A", setting " A" still raises PropertyHasChanged while the stored
                    ' value stays "A".
                    _dag = value.Trim
                    PropertyHasChanged()
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' CSLA uses this value as the object's identity. It is the code as held, untrimmed.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _emplCode
        End Function

        ''' <summary>
        ''' Compares trimmed codes with VB string operators, so "E01 " against "E01" returns 0. A
        ''' Nothing argument throws on ToString. Any other object is compared through its ToString
        ''' text.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            ' ToString is called on whatever is passed, so a plain string such as "E05" compares
            ' directly. For another EMP, the result depends on what that object's ToString
            ' returns, not on its EmplCode property.
            Dim vStr As String = IDObject.ToString
            Dim myID As String = vStr.Trim
            ' The < and > operators on strings follow the project's Option Compare setting.
            ' Example with binary compare: this code is "E01" and the argument "E02 " trims to
            ' "E02", so the first test is true and -1 is returned.
            If _emplCode.Trim < myID Then
                Return -1
            ElseIf _emplCode.Trim > myID Then
                Return 1
            Else
                Return 0
            End If
        End Function

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' CSLA calls this to attach rules. They then run per property through PropertyHasChanged,
        ''' and for all fields through CheckRules, which BlankEMP, DataPortal_Create and CloneEMP
        ''' call.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Add your own business rules here
            AddSharedCommonRules()

            ' Rules come from the class schema field list, not from code here. A field that is
            ' required, has a pattern or is mapped to a category gets its rule automatically.
            For Each vInfo As ClassField In ClassSchema(Of EMP)._fieldList
                ' Rules are registered under vInfo.FieldName, while a setter's PropertyHasChanged
                ' re-checks only the rules of its own property name. So a schema field is
                ' re-checked on edit only when its FieldName matches a property name such as
                ' "FirstName".
                If vInfo.Required Then
                    ' Priorities order the checks: required is 0, pattern is 1, live lookup code
                    ' is 2. With CSLA's default ProcessThroughPriority of 0, the higher ones are
                    ' skipped once a lower rule for the same field is broken.
                    ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, vInfo.FieldName, 0)
                End If
                ' RegExMatch is added only when the schema supplies a non-empty pattern, so a
                ' field without one is never pattern-checked.
                If Not String.IsNullOrEmpty(vInfo.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(vInfo.FieldName, vInfo.RegexPattern), 1)
                End If
                ' Only fields mapped in CATMAPInfoList get the live-code check against
                ' LKUInfoList.
                If CATMAPInfoList.ContainsCode(vInfo, Nothing) Then
                    ' ContainsLiveCode is registered with the field name as its target. Fields
                    ' that CATMAPInfoList does not map get no lookup check at all.
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, vInfo.FieldName, 2)
                End If
            Next

            ' The base class rules are added after the schema-driven ones.
            MyBase.AddBusinessRules()
        End Sub

#End Region

        ''' <summary>
        ''' DTB and SITE are captured from the context when the object is constructed. Fetch, insert
        ''' and delete all filter or key on this _DTB, so an object keeps the BE code that was
        ''' current when the data portal built it.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods or DataPortal
            _DTB = Context.velvatixContext.CurrentBECode
            ' _SITE is read from the same context and at the same moment as _DTB, so both describe
            ' the context in force when this instance was built.
            _SITE = Context.velvatixContext.MySite
        End Sub

        ''' <summary>
        ''' Built without the data portal, so the code is empty. Rules are run at once so the blank
        ''' object reports its missing required fields.
        ''' </summary>
        Public Shared Function BlankEMP() As EMP
            ' Calls the private constructor directly, so no DataPortal_Create runs. The object
            ' stays new with an empty code, and no duplicate check is made.
            Dim result As EMP = New EMP
            result.ValidationRules.CheckRules()
            Return result
        End Function


        ''' <summary>
        ''' Checks the database directly, not the cache, before creating. An existing code raises a
        ''' SecurityException built from the NOACCESS message, not a validation error, so callers
        ''' must catch that type.
        ''' </summary>
        Public Shared Function NewEMP(ByVal pEmplCode As String) As EMP
            ' The code is checked exactly as passed. SQL Server ignores trailing spaces in =
            ' comparisons, so NewEMP("E01 ") still finds a stored "E01" and throws.
            If KeyDuplicated(pEmplCode) Then
                ' The message is the NOACCESS resource formatted with the EMPL resource as its
                ' argument.
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EMPL")))
            Else
                ' Goes through the data portal so that DataPortal_Create runs, and its RunLocal
                ' attribute keeps that step on the caller's side. The result is new, holds the
                ' untrimmed code and already lists broken rules for empty required fields.
                Return DataPortal.Create(Of EMP)(New Criteria(pEmplCode))
            End If
        End Function

        ''' <summary>
        ''' Trims the ID before the duplicate check. A null ID throws here, while NewEMP passes the
        ''' code through untrimmed.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As EMP
            ' NewBO(" E01 ") checks and creates "E01". NewEMP(" E01 ") would keep the spaces in
            ' memory until the save trims them.
            Dim myID As String = ID.Trim
            Return NewEMP(myID)
        End Function

        Public Shared Function GetEMP(ByVal pEmplCode As String) As EMP
            ' No trimming here. The fetch's = comparison ignores trailing spaces in SQL Server, so
            ' "E01  " still finds "E01", but " E01" with a leading space does not.
            Return DataPortal.Fetch(Of EMP)(New Criteria(pEmplCode))
        End Function

        ''' <summary>
        ''' Trims the ID before fetching. A null ID throws; GetEMP itself passes the code through
        ''' untrimmed.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As EMP
            Dim myID As String = ID.Trim
            Return GetEMP(myID)
        End Function

        Public Shared Sub DeleteEMP(ByVal pEmplCode As String)
            ' The data portal constructs a fresh instance to run DataPortal_Delete, so the delete
            ' uses the BE code current at that moment. The cache reset then comes from
            ' DataPortal_OnDataPortalInvokeComplete when it runs on the server.
            DataPortal.Delete(New Criteria(pEmplCode))
        End Sub

        ''' <summary>
        ''' Saving an unchanged object throws NOTDIRTY instead of returning itself. An invalid
        ''' object throws INVALID before anything reaches the database.
        ''' </summary>
        Public Overrides Function Save() As EMP
            ' CSLA's Delete also marks the object dirty, so a deleted object passes this test and
            ' reaches the base Save, which routes it to DataPortal_DeleteSelf.
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            ' IsSavable is false while any rule is broken, for example a required schema field
            ' left blank, so such an object never reaches the data portal.
            If Not IsSavable() Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EMPL")))
            End If
            ' ApplyEdit commits any open BeginEdit levels first, because the CSLA base Save
            ' refuses to save while the object is still being edited.
            ApplyEdit()
            ' Invalidate cache list before saving
            EMPInfoList.InvalidateCache()
            ' The base Save sends the object through the data portal and returns the saved copy,
            ' so callers must keep the returned object. New objects go to DataPortal_Insert,
            ' existing ones to DataPortal_Update and deleted ones to DataPortal_DeleteSelf.
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' The clone is a full copy: every personal and extended field, DTB, SITE, Updated and
        ''' UpdatedBy are carried over. Only the code changes. MarkNew makes it new and dirty so it
        ''' can be saved. No duplicate-key check is made here, unlike NewEMP.
        ''' </summary>
        Public Function CloneEMP(ByVal ID As String) As EMP
            ' The base Clone makes a deep copy by serialization, so the private constructor does
            ' not run and the copy keeps this object's _DTB and _SITE even if the context has
            ' changed since.
            Dim result As EMP = MyBase.Clone
            Dim myID As String = ID.Trim
            ' Trimmed, so "E02 " becomes "E02". A null ID throws before this line.
            result._emplCode = myID
            ' Without MarkNew, a copy of a fetched object would keep IsNew False and could fail
            ' Save's dirty check. Both save paths reach the same stored procedures anyway.
            result.MarkNew()

            ' Rules are re-run because the copy's broken-rule state came from the source object.
            result.ValidationRules.CheckRules()
            result.ApplyEdit()

            Return result
        End Function

#Region " Data Access "

#Region " DataPortal_Fetch "

        ''' <summary>
        ''' RunLocal creates the object on the calling side without touching the database. Only the
        ''' code is set, and rules are checked so required fields show as broken at once.
        ''' </summary>
        <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' No database access happens here, so nothing checks that the code is free. The
            ' KeyDuplicated call in NewEMP is the only guard before this point.
            _emplCode = criteria._emplCode
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' The connection comes from the ConnectionManager. The nested Using blocks dispose the
            ' reader and the command before the manager.
            Using ctx As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = CreateSQLCommand(ctx.Connection)

                    With cm
                        ' x.* comes before e.*, and both tables carry DTB and EMPL_CODE. The
                        ' reader's name lookup returns the first column with a given name, so
                        ' Fetch reads the main table's EMPL_CODE even when no extended row exists
                        ' and e.EMPL_CODE is NULL.
                        .CommandText = _
                            <Script>SELECT x.*,e.* FROM velvatix_HR_EMPL x LEFT OUTER JOIN velvatix_HR_EMPL_EXT e ON x.DTB = e.DTB AND x.EMPL_CODE = e.EMPL_CODE WHERE x.DTB=@DTB AND x.EMPL_CODE=@EMPL_CODE</Script>.Value.Trim
                        ' _DTB is the BE code captured by the constructor of the instance that the
                        ' data portal created for this fetch.
                        .Parameters.AddWithValue("@DTB", _DTB)
                        .Parameters.AddWithValue("@EMPL_CODE", criteria._emplCode)
                    End With

                    ' SafeDataReader returns empty strings and zero for NULL columns, so the
                    ' TrimEnd calls in Fetch cannot hit Nothing.
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                        ' When no row matches, nothing is loaded and MarkOld is not called. The
                        ' caller gets an object that is still new, with an empty EmplCode, rather
                        ' than an exception.
                        If dr.Read() Then
                            Fetch(dr)
                            ' MarkOld clears the new and dirty flags, so a fetched object counts
                            ' as unchanged, and calling Save on it without edits throws NOTDIRTY.
                            MarkOld()
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Copies one joined row straight into the fields, bypassing the setters. So a load runs no
        ''' CanWriteProperty check, raises no PropertyHasChanged and triggers no rule checks.
        ''' </summary>
        Private Overloads Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
            ' Only trailing spaces are stripped on load. Leading spaces survive a fetch, though
            ' Trim on save removes both.
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            _firstName = dr.GetString("FIRST_NAME").TrimEnd
            _midName = dr.GetString("MID_NAME").TrimEnd
            _lastName = dr.GetString("LAST_NAME").TrimEnd
            _otherName = dr.GetString("OTHER_NAME").TrimEnd
            _gender = dr.GetString("GENDER").TrimEnd
            ' Dates are stored as integers and assigned to the SmartDate text. A NULL column
            ' arrives as 0.
            _dob.Text = dr.GetInt32("DOB")
            _pob = dr.GetString("POB").TrimEnd
            _maritalStatus = dr.GetString("MARITAL_STATUS").TrimEnd
            _ethnic = dr.GetString("ETHNIC").TrimEnd
            _nationality = dr.GetString("NATIONALITY").TrimEnd
            _idCardNo = dr.GetString("ID_CARD_NO").TrimEnd
            _passportNo = dr.GetString("PASSPORT_NO").TrimEnd
            _currentAddr = dr.GetString("CURRENT_ADDR").TrimEnd
            _currentCity = dr.GetString("CURRENT_CITY").TrimEnd
            _permanentAddr = dr.GetString("PERMANENT_ADDR").TrimEnd
            _permanentCity = dr.GetString("PERMANENT_CITY").TrimEnd
            _homeTel = dr.GetString("HOME_TEL").TrimEnd
            _cellPhone = dr.GetString("CELL_PHONE").TrimEnd
            _im = dr.GetString("IM").TrimEnd
            _email = dr.GetString("EMAIL").TrimEnd
            _www = dr.GetString("WWW").TrimEnd
            _hobby = dr.GetString("HOBBY").TrimEnd
            _emergencyContact = dr.GetString("EMERGENCY_CONTACT").TrimEnd
            _analE0 = dr.GetString("ANAL_E0").TrimEnd
            _analE1 = dr.GetString("ANAL_E1").TrimEnd
            _analE2 = dr.GetString("ANAL_E2").TrimEnd
            _analE3 = dr.GetString("ANAL_E3").TrimEnd
            _analE4 = dr.GetString("ANAL_E4").TrimEnd
            _analE5 = dr.GetString("ANAL_E5").TrimEnd
            _analE6 = dr.GetString("ANAL_E6").TrimEnd
            _analE7 = dr.GetString("ANAL_E7").TrimEnd
            _analE8 = dr.GetString("ANAL_E8").TrimEnd
            _analE9 = dr.GetString("ANAL_E9").TrimEnd
            _notes = dr.GetString("NOTES").TrimEnd
            ' UPDATED is loaded the same way as DOB. Because every save stamps it, it shows the
            ' time of the last save.
            _updated.Text = dr.GetInt32("UPDATED")
            ' The raw column is read without trimming, so GetSubData sees the packed string
            ' exactly as stored.
            Dim _updatedByStr As String = dr.GetString("UPDATED_BY")
            ' UPDATED_BY holds two values: the editor and the suspend flag are packed into one
            ' column, and GetSubData pulls each out by key. The keys "_suspend" and "_updatedBy"
            ' must match the ones SetSubData uses in AddInsertParameters, or the flag and the
            ' editor read back empty.
            _suspend = BusinessRules.ClassSchema(Of EMP).GetSubData("_suspend", _updatedByStr).Trim
            _updatedBy = BusinessRules.ClassSchema(Of EMP).GetSubData("_updatedBy", _updatedByStr).Trim
            ' DAG is read with TrimEnd only; the setter and the save both trim fully.
            _dag = dr.GetString("DAG").TrimEnd

            ' Always called, even when no extended row exists; in that case all extended fields
            ' load as blanks.
            Fetch_ExtendedInfo(dr)
        End Sub

        ''' <summary>
        ''' Reads the columns that e.* supplies in the fetch join. Descriptions run 0 to 9, dates 0
        ''' to 9 and periods 0 to 4, while notes run 1 to 5; AddInsertParameters_Extended uses the
        ''' same numbering.
        ''' </summary>
        Private Overloads Sub Fetch_ExtendedInfo(ByVal dr As Csla.Data.SafeDataReader)

            _empDesc0 = dr.GetString("EMP_DESC0").TrimEnd
            _empDesc1 = dr.GetString("EMP_DESC1").TrimEnd
            _empDesc2 = dr.GetString("EMP_DESC2").TrimEnd
            _empDesc3 = dr.GetString("EMP_DESC3").TrimEnd
            _empDesc4 = dr.GetString("EMP_DESC4").TrimEnd
            _empDesc5 = dr.GetString("EMP_DESC5").TrimEnd
            _empDesc6 = dr.GetString("EMP_DESC6").TrimEnd
            _empDesc7 = dr.GetString("EMP_DESC7").TrimEnd
            _empDesc8 = dr.GetString("EMP_DESC8").TrimEnd
            _empDesc9 = dr.GetString("EMP_DESC9").TrimEnd
            _empDate0.Text = dr.GetInt32("EMP_DATE0")
            _empDate1.Text = dr.GetInt32("EMP_DATE1")
            _empDate2.Text = dr.GetInt32("EMP_DATE2")
            _empDate3.Text = dr.GetInt32("EMP_DATE3")
            _empDate4.Text = dr.GetInt32("EMP_DATE4")
            _empDate5.Text = dr.GetInt32("EMP_DATE5")
            _empDate6.Text = dr.GetInt32("EMP_DATE6")
            _empDate7.Text = dr.GetInt32("EMP_DATE7")
            _empDate8.Text = dr.GetInt32("EMP_DATE8")
            _empDate9.Text = dr.GetInt32("EMP_DATE9")
            ' Periods are held in SmartPeriod and filled from integer columns, as dates are. Their
            ' text form comes from SmartPeriod.
            _empPeriod0.Text = dr.GetInt32("EMP_PERIOD0")
            _empPeriod1.Text = dr.GetInt32("EMP_PERIOD1")
            _empPeriod2.Text = dr.GetInt32("EMP_PERIOD2")
            _empPeriod3.Text = dr.GetInt32("EMP_PERIOD3")
            _empPeriod4.Text = dr.GetInt32("EMP_PERIOD4")
            _empNote1 = dr.GetString("EMP_NOTE1").TrimEnd
            _empNote2 = dr.GetString("EMP_NOTE2").TrimEnd
            _empNote3 = dr.GetString("EMP_NOTE3").TrimEnd
            _empNote4 = dr.GetString("EMP_NOTE4").TrimEnd
            _empNote5 = dr.GetString("EMP_NOTE5").TrimEnd
        End Sub

#End Region

#Region " DataPortal_Insert "

        ''' <summary>
        ''' Writes the main row first, then the extended row, both on the connection held by one
        ''' ConnectionManager. Both commands run on every save, so every extended field is rewritten
        ''' even when only a main field changed.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            ' Both stored procedures run inside the one ConnectionManager scope, the main row
            ' first. If the first throws, the exception leaves the Using block and the extended
            ' procedure never runs.
            Using ctx As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = CreateSQLCommand(ctx.Connection)
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        ' The procedure binds parameters by name, so each name added in
                        ' AddInsertParameters must match one the procedure declares.
                        .CommandText = "velvatix_EMPL_InsertUpdate"
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()
                    End With
                End Using

                ' A separate command is created for the extended row, so its parameters are not
                ' mixed with the main row's.
                Using cmEEX As SqlClient.SqlCommand = CreateSQLCommand(ctx.Connection)
                    With cmEEX
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "velvatix_EEX_InsertUpdate"
                        AddInsertParameters_Extended(cmEEX)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Builds the full parameter list for the main row. Strings are sent with Trim, so both
        ''' ends are cut on every save, while Fetch cuts only trailing blanks: a value loaded as "
        ''' Ann" is saved back as "Ann".
        ''' </summary>
        Private Overloads Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

            ' _DTB is sent as the constructor captured it, without trimming, matching how the
            ' fetch and delete filter on it.
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
            cm.Parameters.AddWithValue("@FIRST_NAME", _firstName.Trim)
            cm.Parameters.AddWithValue("@MID_NAME", _midName.Trim)
            cm.Parameters.AddWithValue("@LAST_NAME", _lastName.Trim)
            cm.Parameters.AddWithValue("@OTHER_NAME", _otherName.Trim)
            cm.Parameters.AddWithValue("@GENDER", _gender.Trim)
            ' The DBValue of each SmartDate supplies the stored form, the counterpart of the
            ' integer that GetInt32 reads back in Fetch.
            cm.Parameters.AddWithValue("@DOB", _dob.DBValue)
            cm.Parameters.AddWithValue("@POB", _pob.Trim)
            cm.Parameters.AddWithValue("@MARITAL_STATUS", _maritalStatus.Trim)
            cm.Parameters.AddWithValue("@ETHNIC", _ethnic.Trim)
            cm.Parameters.AddWithValue("@NATIONALITY", _nationality.Trim)
            cm.Parameters.AddWithValue("@ID_CARD_NO", _idCardNo.Trim)
            cm.Parameters.AddWithValue("@PASSPORT_NO", _passportNo.Trim)
            cm.Parameters.AddWithValue("@CURRENT_ADDR", _currentAddr.Trim)
            cm.Parameters.AddWithValue("@CURRENT_CITY", _currentCity.Trim)
            cm.Parameters.AddWithValue("@PERMANENT_ADDR", _permanentAddr.Trim)
            cm.Parameters.AddWithValue("@PERMANENT_CITY", _permanentCity.Trim)
            cm.Parameters.AddWithValue("@HOME_TEL", _homeTel.Trim)
            cm.Parameters.AddWithValue("@CELL_PHONE", _cellPhone.Trim)
            cm.Parameters.AddWithValue("@IM", _im.Trim)
            cm.Parameters.AddWithValue("@EMAIL", _email.Trim)
            cm.Parameters.AddWithValue("@WWW", _www.Trim)
            cm.Parameters.AddWithValue("@HOBBY", _hobby.Trim)
            cm.Parameters.AddWithValue("@EMERGENCY_CONTACT", _emergencyContact.Trim)
            cm.Parameters.AddWithValue("@ANAL_E0", _analE0.Trim)
            cm.Parameters.AddWithValue("@ANAL_E1", _analE1.Trim)
            cm.Parameters.AddWithValue("@ANAL_E2", _analE2.Trim)
            cm.Parameters.AddWithValue("@ANAL_E3", _analE3.Trim)
            cm.Parameters.AddWithValue("@ANAL_E4", _analE4.Trim)
            cm.Parameters.AddWithValue("@ANAL_E5", _analE5.Trim)
            cm.Parameters.AddWithValue("@ANAL_E6", _analE6.Trim)
            cm.Parameters.AddWithValue("@ANAL_E7", _analE7.Trim)
            cm.Parameters.AddWithValue("@ANAL_E8", _analE8.Trim)
            cm.Parameters.AddWithValue("@ANAL_E9", _analE9.Trim)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
            ' UPDATED is always stamped with the current time on every insert or update. Whatever
            ' the Updated property holds is ignored here.
            cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
            ' Starts empty on each save, so UPDATED_BY ends up holding only the two keys packed
            ' below; nothing else from the fetched string is carried over.
            Dim _updatedByStr As String = String.Empty
            ' Packs the editor and the suspend flag into the one UPDATED_BY string, starting from
            ' empty. The keys must stay the same as the GetSubData calls in Fetch. Suspend has no
            ' column of its own, so it can only round-trip through this string.
            BusinessRules.ClassSchema(Of EMP).SetSubData("_updatedBy", _updatedBy, _updatedByStr)
            ' _updatedBy is packed as held while _suspend is packed trimmed. Fetch trims both on
            ' the way back.
            BusinessRules.ClassSchema(Of EMP).SetSubData("_suspend", _suspend.Trim, _updatedByStr)
            cm.Parameters.AddWithValue("@UPDATED_BY", _updatedByStr)
            ' Values loaded by Fetch keep any leading spaces until this point.
            cm.Parameters.AddWithValue("@DAG", _dag.Trim)

        End Sub

        ''' <summary>
        ''' Parameter names mirror the columns read in Fetch_ExtendedInfo. Adding an extended field
        ''' means touching the field, its property, that reader and this list.
        ''' </summary>
        Private Overloads Sub AddInsertParameters_Extended(ByVal cm As SqlClient.SqlCommand)

            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC0", _empDesc0.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC1", _empDesc1.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC2", _empDesc2.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC3", _empDesc3.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC4", _empDesc4.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC5", _empDesc5.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC6", _empDesc6.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC7", _empDesc7.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC8", _empDesc8.Trim)
            cm.Parameters.AddWithValue("@EMP_DESC9", _empDesc9.Trim)
            ' Each date and period goes out as DBValue, the counterpart of the integer that
            ' Fetch_ExtendedInfo reads.
            cm.Parameters.AddWithValue("@EMP_DATE0", _empDate0.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE1", _empDate1.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE2", _empDate2.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE3", _empDate3.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE4", _empDate4.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE5", _empDate5.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE6", _empDate6.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE7", _empDate7.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE8", _empDate8.DBValue)
            cm.Parameters.AddWithValue("@EMP_DATE9", _empDate9.DBValue)
            cm.Parameters.AddWithValue("@EMP_PERIOD0", _empPeriod0.DBValue)
            cm.Parameters.AddWithValue("@EMP_PERIOD1", _empPeriod1.DBValue)
            cm.Parameters.AddWithValue("@EMP_PERIOD2", _empPeriod2.DBValue)
            cm.Parameters.AddWithValue("@EMP_PERIOD3", _empPeriod3.DBValue)
            cm.Parameters.AddWithValue("@EMP_PERIOD4", _empPeriod4.DBValue)
            cm.Parameters.AddWithValue("@EMP_NOTE1", _empNote1.Trim)
            cm.Parameters.AddWithValue("@EMP_NOTE2", _empNote2.Trim)
            cm.Parameters.AddWithValue("@EMP_NOTE3", _empNote3.Trim)
            cm.Parameters.AddWithValue("@EMP_NOTE4", _empNote4.Trim)
            cm.Parameters.AddWithValue("@EMP_NOTE5", _empNote5.Trim)

        End Sub


#End Region

#Region " DataPortal_Update "

        ''' <summary>
        ''' Updates reuse the insert path. Both go through the same *_InsertUpdate stored procedures
        ''' with the full parameter set, so a new column only has to be added in AddInsertParameters
        ''' or AddInsertParameters_Extended.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

#End Region

#Region " DataPortal_DeleteSelf "

        ''' <summary>
        ''' Runs when Save is called after Delete. It goes through DataPortal_Delete on this same
        ''' object, so it uses this instance's _DTB, not the current context's.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deletes by the code as held in memory, without trimming.
            DataPortal_Delete(New Criteria(_emplCode))
        End Sub

#End Region

#Region " DataPortal_Delete "

        ''' <summary>
        ''' Deletes the main row and the extended row in one batch, keyed by this instance's _DTB.
        ''' For DeleteEMP, that is the BE code current when the data portal constructed the
        ''' instance.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = CreateSQLCommand(ctx.Connection)
                    With cm
                        ' Both DELETE statements run as one batch and share the two parameters.
                        ' The extended row is removed by the same key even if no main row exists.
                        .CommandText = _
                            <Script>DELETE velvatix_HR_EMPL WHERE DTB=@DTB AND EMPL_CODE=@EMPL_CODE
                        DELETE velvatix_HR_EMPL_EXT WHERE DTB=@DTB AND EMPL_CODE=@EMPL_CODE</Script>.Value.Trim
                        .Parameters.AddWithValue("@DTB", _DTB)
                        .Parameters.AddWithValue("@EMPL_CODE", criteria._emplCode)
                        ' The affected row count is not checked, so deleting a code that is not
                        ' present completes without error.
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

#End Region

        ''' <summary>
        ''' Runs after every server-side data portal call, including fetches, so both cached lists
        ''' reload after any read or write.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' The cache reset happens only when this runs on the server side of the data portal.
            ' Save also clears EMPInfoList on the calling side before it calls the portal.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                ' force reload CACHE list
                EMPInfoList.InvalidateCache()
                ' EEXInfoList is reset here as well, while Save on the calling side clears only
                ' EMPInfoList.
                EEXInfoList.InvalidateCache()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Answers from the cached EMPInfoList, so it can lag behind the database until the cache
        ''' is invalidated. KeyDuplicated queries the table instead.
        ''' </summary>
        Public Shared Function Exists(ByVal pEmplCode As String) As Boolean
            ' Example: a row that another session has just inserted stays invisible here until
            ' EMPInfoList is invalidated, while KeyDuplicated already counts it.
            Return EMPInfoList.ContainsCode(pEmplCode, Nothing)
        End Function

        Public Shared Function KeyDuplicated(ByVal pEmplCode As String) As Boolean
            ' Builds the SQL as literal text, with single quotes doubled and Nothing turned into
            ' empty. Unlike the other queries, it reads the BE code from the context, not from an
            ' instance's _DTB.
            Dim cmd As String = <Script>SELECT COUNT(*) FROM velvatix_HR_EMPL WHERE DTB='<%= If(Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND EMPL_CODE='<%= If(pEmplCode, String.Empty).Replace("'", "''") %>'</Script>.Value.Trim
            ' A count of one or more means the code is already taken under the current BE code,
            ' and NewEMP then throws. Zero lets it go on.
            Return SQLCommander.GetScalarInteger(cmd, "") > 0
        End Function

        ''' <summary>
        ''' Interface entry for copying. It goes through CloneEMP, so the new code is trimmed and no
        ''' duplicate check runs.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Return CloneEMP(newId)
        End Function

        ''' <summary>
        ''' Interface entry for loading by code. It goes through GetBO, which trims the id first.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            ' EMP offers the standard reference command set from Helper.Action.
            Return Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            ' GetType(EMP) names this class even when called on a derived type, unlike the
            ' Me.GetType used in Get_TransType.
            Return GetType(EMP).ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            ' Leaf is an extension from Helper.spcExtensions; myName and Get_TransType apply it to
            ' the same type name text.
            Return GetType(EMP).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            ' Without the <schema name>.ViewOtherEmployee permission, the list holds only the
            ' record for the current user's own employee code. With it, the full cached list is
            ' returned.
            If Not UsrMan.Permission.isPermited(String.Format("{0}.ViewOtherEmployee", Me.GetType.ToClassSchemaName)) Then
                Dim infoList As New List(Of EMPInfo)
                ' Looks up the employee code held in the context, not this object's code, so every
                ' EMP instance returns the same one-item list for a given user.
                Dim ownInfo As EMPInfo = EMPInfoList.GetEMPInfo(velvatix.Helper.Context.velvatixContext.EmplCode)
                infoList.Add(ownInfo)
                Return infoList
            Else
                Return EMPInfoList.GetEMPInfoList
            End If
        End Function

        ''' <summary>
        ''' Returns the fixed reference keys plus the generated ones, joined by "|". For code E01 it
        ''' starts "EMP#E01|CER#E01|EAS#E01|...", followed by any generated keys not already listed.
        ''' </summary>
        Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' The ten fixed prefixes are always added, so the result never has fewer than ten
            ' entries. With an empty code they are just "EMP#", "CER#" and so on.
            Dim addShortcut As List(Of String) = New List(Of String)
            addShortcut.Add("EMP#" & _emplCode)
            addShortcut.Add("CER#" & _emplCode)
            addShortcut.Add("EAS#" & _emplCode)
            addShortcut.Add("ECV#" & _emplCode)
            addShortcut.Add("EEV#" & _emplCode)
            addShortcut.Add("EHR#" & _emplCode)
            addShortcut.Add("ELC#" & _emplCode)
            addShortcut.Add("ESN#" & _emplCode)
            addShortcut.Add("INS#" & _emplCode)
            addShortcut.Add("EAH#" & _emplCode)

            ' Generated references come from DocLinkCreator for this instance. Union drops any
            ' that repeat a fixed key.
            Dim autoGenShortcut As List(Of String) = DocLinkCreator.Get_DOL_RefList(Me)

            ' Union keeps the fixed keys first and drops repeats. The aec filter removes null and
            ' blank entries, so an empty generated list adds nothing. Distinct then removes any
            ' repeats that remain.
            Dim lst As IEnumerable(Of String) = addShortcut.Union(autoGenShortcut).Where(AddressOf aec).Distinct
            ' The joined string has no leading or trailing separator. For code E01 with no
            ' generated keys, it ends with "INS#E01|EAH#E01".
            Return String.Join("|", lst.ToArray)
        End Function

        Function Get_TransType() As String Implements IDocLink.Get_TransType
            ' Returns the type name passed through Leaf. Format has no arguments here, so the name
            ' text is the format string.
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function

#Region " Extended Properties "

        ''' <summary>
        ''' Extended fields are loaded from and saved to velvatix_HR_EMPL_EXT, keyed by DTB and
        ''' EMPL_CODE like the main row.
        ''' </summary>
        Private _empDesc0 As String = String.Empty
        Private _empDesc1 As String = String.Empty
        Private _empDesc2 As String = String.Empty
        Private _empDesc3 As String = String.Empty
        Private _empDesc4 As String = String.Empty
        Private _empDesc5 As String = String.Empty
        Private _empDesc6 As String = String.Empty
        Private _empDesc7 As String = String.Empty
        Private _empDesc8 As String = String.Empty
        Private _empDesc9 As String = String.Empty
        ''' <summary>
        ''' The ten extended dates use Helper.SmartDate, like DOB, and EmpDate0 to EmpDate9 expose
        ''' them as text.
        ''' </summary>
        Private _empDate0 As New Helper.SmartDate
        Private _empDate1 As New Helper.SmartDate
        Private _empDate2 As New Helper.SmartDate
        Private _empDate3 As New Helper.SmartDate
        Private _empDate4 As New Helper.SmartDate
        Private _empDate5 As New Helper.SmartDate
        Private _empDate6 As New Helper.SmartDate
        Private _empDate7 As New Helper.SmartDate
        Private _empDate8 As New Helper.SmartDate
        Private _empDate9 As New Helper.SmartDate
        ''' <summary>
        ''' The five periods use SmartPeriod instead. Their properties and parameters follow the
        ''' same pattern as the dates: text in through the property, DBValue out to the database.
        ''' </summary>
        Private _empPeriod0 As New SmartPeriod
        Private _empPeriod1 As New SmartPeriod
        Private _empPeriod2 As New SmartPeriod
        Private _empPeriod3 As New SmartPeriod
        Private _empPeriod4 As New SmartPeriod
        ''' <summary>
        ''' The notes are numbered 1 to 5, matching columns EMP_NOTE1 to EMP_NOTE5.
        ''' </summary>
        Private _empNote1 As String = String.Empty
        Private _empNote2 As String = String.Empty
        Private _empNote3 As String = String.Empty
        Private _empNote4 As String = String.Empty
        Private _empNote5 As String = String.Empty

        ''' <summary>
        ''' Extended properties use the same setter pattern as the main ones. Because
        ''' DataPortal_Insert always runs both procedures, an edit here or in a main field rewrites
        ''' both rows.
        ''' </summary>
        Public Property EmpDesc0() As String
            Get
                Return _empDesc0
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc0.Equals(value) Then
                    _empDesc0 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc1() As String
            Get
                Return _empDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc1.Equals(value) Then
                    _empDesc1 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc2() As String
            Get
                Return _empDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc2.Equals(value) Then
                    _empDesc2 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc3() As String
            Get
                Return _empDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc3.Equals(value) Then
                    _empDesc3 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc4() As String
            Get
                Return _empDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc4.Equals(value) Then
                    _empDesc4 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc5() As String
            Get
                Return _empDesc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc5.Equals(value) Then
                    _empDesc5 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc6() As String
            Get
                Return _empDesc6
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc6.Equals(value) Then
                    _empDesc6 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc7() As String
            Get
                Return _empDesc7
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc7.Equals(value) Then
                    _empDesc7 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc8() As String
            Get
                Return _empDesc8
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc8.Equals(value) Then
                    _empDesc8 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDesc9() As String
            Get
                Return _empDesc9
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDesc9.Equals(value) Then
                    _empDesc9 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Uses the same SmartDate.Equals change test as Dob, so Helper.SmartDate decides whether
        ''' text for the same date counts as a change.
        ''' </summary>
        Public Property EmpDate0() As String
            Get
                Return _empDate0.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate0.Equals(value) Then
                    _empDate0.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate1() As String
            Get
                Return _empDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate1.Equals(value) Then
                    _empDate1.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate2() As String
            Get
                Return _empDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate2.Equals(value) Then
                    _empDate2.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate3() As String
            Get
                Return _empDate3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate3.Equals(value) Then
                    _empDate3.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate4() As String
            Get
                Return _empDate4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate4.Equals(value) Then
                    _empDate4.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate5() As String
            Get
                Return _empDate5.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate5.Equals(value) Then
                    _empDate5.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate6() As String
            Get
                Return _empDate6.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate6.Equals(value) Then
                    _empDate6.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate7() As String
            Get
                Return _empDate7.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate7.Equals(value) Then
                    _empDate7.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate8() As String
            Get
                Return _empDate8.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate8.Equals(value) Then
                    _empDate8.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpDate9() As String
            Get
                Return _empDate9.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empDate9.Equals(value) Then
                    _empDate9.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' SmartPeriod.Equals decides whether an assignment counts as a change, in the same way
        ''' SmartDate does for the dates.
        ''' </summary>
        Public Property EmpPeriod0() As String
            Get
                Return _empPeriod0.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empPeriod0.Equals(value) Then
                    _empPeriod0.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpPeriod1() As String
            Get
                Return _empPeriod1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empPeriod1.Equals(value) Then
                    _empPeriod1.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpPeriod2() As String
            Get
                Return _empPeriod2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empPeriod2.Equals(value) Then
                    _empPeriod2.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpPeriod3() As String
            Get
                Return _empPeriod3.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empPeriod3.Equals(value) Then
                    _empPeriod3.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpPeriod4() As String
            Get
                Return _empPeriod4.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empPeriod4.Equals(value) Then
                    _empPeriod4.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' There is no EmpNote0; the note properties start at 1.
        ''' </summary>
        Public Property EmpNote1() As String
            Get
                Return _empNote1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empNote1.Equals(value) Then
                    _empNote1 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpNote2() As String
            Get
                Return _empNote2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empNote2.Equals(value) Then
                    _empNote2 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpNote3() As String
            Get
                Return _empNote3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empNote3.Equals(value) Then
                    _empNote3 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpNote4() As String
            Get
                Return _empNote4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empNote4.Equals(value) Then
                    _empNote4 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EmpNote5() As String
            Get
                Return _empNote5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _empNote5.Equals(value) Then
                    _empNote5 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Serializable because it travels through the data portal. The code inside is used exactly
        ''' as passed, without trimming.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' A public field, so the data portal methods of EMP can read the code. It holds
            ''' Nothing if the caller passed Nothing, because the constructor overwrites the empty
            ''' default.
            ''' </summary>
            Public _emplCode As String = String.Empty
            Public Sub New(ByVal pEmplCode As String)
                _emplCode = pEmplCode
            End Sub
        End Class

        ''' <summary>
        ''' Keeps only references that are not Nothing, empty or whitespace.
        ''' </summary>
        Private Shared Function aec(ByVal itm As String) As Boolean
            ' Example: Nothing, "" and "   " return False, and "EMP#E01" returns True. Trim is
            ' reached only after the Nothing test, so it cannot throw.
            Return Not (itm Is Nothing OrElse itm.Trim = String.Empty)
        End Function
    End Class

End Namespace
