' Holds one contact record in a CSLA business object, keyed by a contact id and scoped to the
' `_DTB` value captured from `velvatixContext` when the instance is constructed. Callers obtain
' instances through the shared factories, which route through `DataPortal` to the
' `DataPortal_Create`, `DataPortal_Fetch` and `DataPortal_Delete` handlers. Property setters turn
' null into empty and notify only on a real change. Validation rules are built from the class
' schema. `Save` checks the object, clears the `CNTInfoList` cache and hands off to CSLA, which
' runs one shared insert-or-update stored procedure for both new and existing objects. Any change
' to a name part rebuilds `DisplayName` in an order read from `HRBDInfo`.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace LA

    <Serializable()> _
    Public Class CNT
        Inherits BusinessBase(Of CNT)
        Implements IGenPartObject
        Implements IComparable
        Implements velvatix.BO.IDocLink
#Region " Business Methods "

#Region " Business & Validation Rules "
        ''' <summary>
        ''' Set in the constructor from `velvatixContext.CurrentBECode` and never changed
        ''' afterwards. It filters every SELECT and DELETE and is passed to the stored procedure, so
        ''' a record saved under one value cannot be read back under another.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty
        ''' <summary>
        ''' Key of the record, readable from outside but written only by `DataPortal_Create`,
        ''' `DataPortal_Fetch` and `CloneCNT`.
        ''' </summary>
        Private _contactId As String = String.Empty
        ''' <summary>
        ''' Every data field starts as `String.Empty` and stays non-null, because setters replace
        ''' Nothing with empty and fetch trims reader values. This lets setters and
        ''' `AddInsertParameters` call `Equals` and `Trim` without null checks.
        ''' </summary>
        Private _firstName As String = String.Empty
        Private _middleName As String = String.Empty
        Private _lastName As String = String.Empty
        Private _title As String = String.Empty
        Private _displayName As String = String.Empty
        Private _dearName As String = String.Empty
        Private _contactType As String = String.Empty
        Private _street As String = String.Empty
        Private _townCity As String = String.Empty
        Private _stateCountry As String = String.Empty
        Private _zipPostCode As String = String.Empty
        Private _country As String = String.Empty
        Private _hPhone As String = String.Empty
        Private _hFax As String = String.Empty
        Private _mobile As String = String.Empty
        Private _email As String = String.Empty
        Private _im As String = String.Empty
        Private _companyId As String = String.Empty
        Private _jobTitle As String = String.Empty
        Private _department As String = String.Empty
        Private _office As String = String.Empty
        Private _wPhone As String = String.Empty
        Private _wEmail As String = String.Empty
        Private _wFax As String = String.Empty
        Private _notes As String = String.Empty

        ''' <summary>
        ''' Marks `ContactId` as the primary key (not an identity column) for data-bound designers.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ContactId() As String
            Get
                Return _contactId
            End Get
        End Property

        ''' <summary>
        ''' All setters below follow this pattern. `CanWriteProperty` with True throws when the
        ''' current user may not write the property. The value is then normalised to non-null, and
        ''' `PropertyHasChanged`, which marks the object dirty, reruns its rules and raises
        ''' `PropertyChanged`, fires only for a real change. For the three name parts, that event
        ''' also rewrites `DisplayName` through `CNT_PropertyChanged`.
        ''' </summary>
        Public Property FirstName() As String
            Get
                Return _firstName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("FirstName", True)
                If value Is Nothing Then value = String.Empty
                If Not _firstName.Equals(value) Then
                    _firstName = value
                    PropertyHasChanged("FirstName")
                End If
            End Set
        End Property

        Public Property MiddleName() As String
            Get
                Return _middleName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MiddleName", True)
                If value Is Nothing Then value = String.Empty
                If Not _middleName.Equals(value) Then
                    _middleName = value
                    PropertyHasChanged("MiddleName")
                End If
            End Set
        End Property

        Public Property LastName() As String
            Get
                Return _lastName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LastName", True)
                If value Is Nothing Then value = String.Empty
                If Not _lastName.Equals(value) Then
                    _lastName = value
                    PropertyHasChanged("LastName")
                End If
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Title", True)
                If value Is Nothing Then value = String.Empty
                If Not _title.Equals(value) Then
                    _title = value
                    PropertyHasChanged("Title")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Callers may set this directly, but any later change to `FirstName`, `MiddleName` or
        ''' `LastName` overwrites it.
        ''' </summary>
        Public Property DisplayName() As String
            Get
                Return _displayName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DisplayName", True)
                If value Is Nothing Then value = String.Empty
                If Not _displayName.Equals(value) Then
                    _displayName = value
                    PropertyHasChanged("DisplayName")
                End If
            End Set
        End Property

        Public Property DearName() As String
            Get
                Return _dearName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DearName", True)
                If value Is Nothing Then value = String.Empty
                If Not _dearName.Equals(value) Then
                    _dearName = value
                    PropertyHasChanged("DearName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unless the schema maps this field to a `CATMAP` code, it is validated against the
        ''' `CONT_TYPE` system lookup in `AddBusinessRules`.
        ''' </summary>
        Public Property ContactType() As String
            Get
                Return _contactType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ContactType", True)
                If value Is Nothing Then value = String.Empty
                If Not _contactType.Equals(value) Then
                    _contactType = value
                    PropertyHasChanged("ContactType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' `Street`, `TownCity`, `Country` and `ZipPostCode` feed the map query in
        ''' `MyGooggelMapsURL` when `Im` is empty; `StateCountry` is not used there.
        ''' </summary>
        Public Property Street() As String
            Get
                Return _street
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Street", True)
                If value Is Nothing Then value = String.Empty
                If Not _street.Equals(value) Then
                    _street = value
                    PropertyHasChanged("Street")
                End If
            End Set
        End Property

        Public Property TownCity() As String
            Get
                Return _townCity
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TownCity", True)
                If value Is Nothing Then value = String.Empty
                If Not _townCity.Equals(value) Then
                    _townCity = value
                    PropertyHasChanged("TownCity")
                End If
            End Set
        End Property

        Public Property StateCountry() As String
            Get
                Return _stateCountry
            End Get
            Set(ByVal value As String)
                CanWriteProperty("StateCountry", True)
                If value Is Nothing Then value = String.Empty
                If Not _stateCountry.Equals(value) Then
                    _stateCountry = value
                    PropertyHasChanged("StateCountry")
                End If
            End Set
        End Property

        Public Property ZipPostCode() As String
            Get
                Return _zipPostCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ZipPostCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _zipPostCode.Equals(value) Then
                    _zipPostCode = value
                    PropertyHasChanged("ZipPostCode")
                End If
            End Set
        End Property

        Public Property Country() As String
            Get
                Return _country
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Country", True)
                If value Is Nothing Then value = String.Empty
                If Not _country.Equals(value) Then
                    _country = value
                    PropertyHasChanged("Country")
                End If
            End Set
        End Property

        Public Property HPhone() As String
            Get
                Return _hPhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty("HPhone", True)
                If value Is Nothing Then value = String.Empty
                If Not _hPhone.Equals(value) Then
                    _hPhone = value
                    PropertyHasChanged("HPhone")
                End If
            End Set
        End Property

        Public Property HFax() As String
            Get
                Return _hFax
            End Get
            Set(ByVal value As String)
                CanWriteProperty("HFax", True)
                If value Is Nothing Then value = String.Empty
                If Not _hFax.Equals(value) Then
                    _hFax = value
                    PropertyHasChanged("HFax")
                End If
            End Set
        End Property

        Public Property Mobile() As String
            Get
                Return _mobile
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Mobile", True)
                If value Is Nothing Then value = String.Empty
                If Not _mobile.Equals(value) Then
                    _mobile = value
                    PropertyHasChanged("Mobile")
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
        ''' When non-empty, this value replaces the address parts as the map query in
        ''' `MyGooggelMapsURL`.
        ''' </summary>
        Public Property Im() As String
            Get
                Return _im
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Im", True)
                If value Is Nothing Then value = String.Empty
                If Not _im.Equals(value) Then
                    _im = value
                    PropertyHasChanged("Im")
                End If
            End Set
        End Property

        Public Property CompanyId() As String
            Get
                Return _companyId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CompanyId", True)
                If value Is Nothing Then value = String.Empty
                If Not _companyId.Equals(value) Then
                    _companyId = value
                    PropertyHasChanged("CompanyId")
                End If
            End Set
        End Property

        Public Property JobTitle() As String
            Get
                Return _jobTitle
            End Get
            Set(ByVal value As String)
                CanWriteProperty("JobTitle", True)
                If value Is Nothing Then value = String.Empty
                If Not _jobTitle.Equals(value) Then
                    _jobTitle = value
                    PropertyHasChanged("JobTitle")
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

        Public Property Office() As String
            Get
                Return _office
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Office", True)
                If value Is Nothing Then value = String.Empty
                If Not _office.Equals(value) Then
                    _office = value
                    PropertyHasChanged("Office")
                End If
            End Set
        End Property

        Public Property WPhone() As String
            Get
                Return _wPhone
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WPhone", True)
                If value Is Nothing Then value = String.Empty
                If Not _wPhone.Equals(value) Then
                    _wPhone = value
                    PropertyHasChanged("WPhone")
                End If
            End Set
        End Property

        Public Property WEmail() As String
            Get
                Return _wEmail
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WEmail", True)
                If value Is Nothing Then value = String.Empty
                If Not _wEmail.Equals(value) Then
                    _wEmail = value
                    PropertyHasChanged("WEmail")
                End If
            End Set
        End Property

        Public Property WFax() As String
            Get
                Return _wFax
            End Get
            Set(ByVal value As String)
                CanWriteProperty("WFax", True)
                If value Is Nothing Then value = String.Empty
                If Not _wFax.Equals(value) Then
                    _wFax = value
                    PropertyHasChanged("WFax")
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

        ''' <summary>
        ''' Builds a Google Maps search URL. If `Im` has text, it is trimmed, escaped and used as
        ''' the whole query. Otherwise street, town, country and postcode are appended in that
        ''' order, each escaped and followed by ",+", with spaces in the first three turned into
        ''' "+". For example, street "1 High St", town "Leeds" and postcode "LS1" give
        ''' "...maps?q=1+High+St,+Leeds,+LS1,+". With every part empty, only the base URL is
        ''' returned.
        ''' </summary>
        Public Function MyGooggelMapsURL() As String
            Dim myUrl As String = "http://maps.google.com/maps?q="
            If Not String.IsNullOrEmpty(_im) Then
                ' Spaces stay as "%20" on this branch, because the "+" replacement is applied only
                ' to address parts.
                myUrl &= Uri.EscapeDataString(_im.Trim)
            Else
                Dim sb As New System.Text.StringBuilder
                sb.Append(myUrl)
                If Not String.IsNullOrEmpty(_street) Then sb.Append(Uri.EscapeDataString(_street).Replace("%20", "+") & ",+")
                If Not String.IsNullOrEmpty(_townCity) Then sb.Append(Uri.EscapeDataString(_townCity).Replace("%20", "+") & ",+")
                If Not String.IsNullOrEmpty(_country) Then sb.Append(Uri.EscapeDataString(_country).Replace("%20", "+") & ",+")
                If Not String.IsNullOrEmpty(_zipPostCode) Then sb.Append(Uri.EscapeDataString(_zipPostCode) & ",+")
                myUrl = sb.ToString
            End If
            Return myUrl
        End Function

        ''' <summary>
        ''' Return the object Id
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _contactId
        End Function

        ''' <summary>
        ''' Orders objects by trimmed contact id against the trimmed `ToString` of the argument,
        ''' using VB's string comparison operators. Under the default binary compare, "C10" sorts
        ''' before "C9". A Nothing argument throws on `ToString`.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim CompareToP1 As String = IDObject.ToString
            Dim CompareToP As String = CompareToP1.Trim
            If _contactId.Trim < CompareToP Then
                Return -1
            ElseIf _contactId.Trim > CompareToP Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' Builds validation rules from the `ClassSchema` field list. Each required field gets
        ''' `StringRequired` at priority 0, and each field with a pattern gets `RegExMatch` at
        ''' priority 1. A field found by `CATMAPInfoList.ContainsCode` gets the live-code check at
        ''' priority 2; otherwise `ContactType` alone gets the `CONT_TYPE` system-code check.
        ''' Lower-priority rules run first, so a required field left empty is reported before its
        ''' pattern is tested.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            'Common SQL and BO CS rules
            '1-Mandatory fields
            For Each MyField As BusinessRules.ClassField In ClassSchema(Of CNT)._fieldList
                'mandatory
                If MyField.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, MyField.FieldName, 0)
                End If
                'regex valid
                If Not String.IsNullOrEmpty(MyField.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(MyField.FieldName, MyField.RegexPattern), 1)
                End If
                'code rule
                Dim MyCatmapInfo As CATMAPInfo = Nothing
                If CATMAPInfoList.ContainsCode(MyField, MyCatmapInfo) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, MyField.FieldName, 2)
                ElseIf MyField.FieldName = "ContactType" Then
                    ' The priority argument is omitted here, so this rule takes CSLA's default
                    ' priority rather than 2.
                    ValidationRules.AddRule(Of CNT, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of CNT, AnalRuleArg), _
                                            New AnalRuleArg(MyField.FieldName, "CONT_TYPE"))

                End If
            Next
            ' The base rules are added after the schema rules.
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Data Access "

#Region " Fetch - Create "

        ''' <summary>
        ''' defines criteria
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Carries only the contact id across the data portal; `Serializable` lets it travel to
            ''' a remote portal.
            ''' </summary>
            Public _contactId As String = String.Empty
            Public Sub New(ByVal pContactId As String)
                _contactId = pContactId
            End Sub
        End Class

#Region " Private "
        ''' <summary>
        ''' Private so that instances come only from the shared factories, the data portal or
        ''' deserialization. The context values are read here, so a deserialized or cloned object
        ''' keeps the `_DTB` and `_SITE` of the instance it came from.
        ''' </summary>
        Private Sub New()
            MyBase.New()

            With Me
                _DTB = velvatixContext.CurrentBECode
                _SITE = velvatixContext.MySite
            End With
        End Sub
#End Region

#Region " Common "

        ''' <summary>
        ''' Creates an empty contact without going through the data portal and without a key. Rules
        ''' are checked at once, so required-field errors are already listed for display.
        ''' </summary>
        Public Shared Function BlankCNT() As CNT
            Dim NewCNT As New CNT
            NewCNT.ValidationRules.CheckRules()
            Return NewCNT
        End Function
#End Region

#Region " CSLA default "
        ''' <summary>
        ''' Refuses the id when `KeyDuplicated` finds a row for it under the current context code,
        ''' throwing a `SecurityException` with the localised `NOACCESS` text. Otherwise it creates
        ''' the object through the data portal, which runs the local `DataPortal_Create`.
        ''' </summary>
        Public Shared Function NewCNT(ByVal pContactId As String) As CNT
            If KeyDuplicated(pContactId) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CNT")))
            Return DataPortal.Create(Of CNT)(New Criteria(pContactId))
        End Function
#End Region

#Region " IGenPart "

        ''' <summary>
        ''' Trims the id before creating; a Nothing id throws on `Trim`.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As CNT
            Dim myOBo As CNT = NewCNT(ID.Trim)
            Return myOBo
        End Function

#End Region

#End Region
#Region " Fetch - Create: CSLA Default "
        ''' <summary>
        ''' Loads through `DataPortal_Fetch`. When no row matches, the returned object still exists
        ''' but has every field empty, `ContactId` included.
        ''' </summary>
        Public Shared Function GetCNT(ByVal pContactId As String) As CNT
            Return DataPortal.Fetch(Of CNT)(New Criteria(pContactId))
        End Function
#End Region

#Region " Fetch - Create: IGenPart "

        ''' <summary>
        ''' Trims the id before fetching; a Nothing id throws on `Trim`.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As CNT
            Dim myOBo As CNT = GetCNT(ID.Trim)
            Return myOBo
        End Function

#End Region

        ''' <summary>
        ''' Deletes directly by id, without loading the object; the row is matched on the id and on
        ''' `_DTB` of the instance the portal creates.
        ''' </summary>
        Public Shared Sub DeleteCNT(ByVal pContactId As String)
            DataPortal.Delete(New Criteria(pContactId))
        End Sub

#Region " Standard Save "

        ''' <summary>
        ''' The checks run in this order so that an unchanged object fails with `NOTDIRTY` before
        ''' validity is tested. `IsSavable` then rejects broken rules with the `INVALID` message.
        ''' `ApplyEdit` commits any pending n-level edit so the saved state is final. The list cache
        ''' is cleared before the base save, and cleared again on the server in
        ''' `DataPortal_OnDataPortalInvokeComplete`.
        ''' </summary>
        Public Overrides Function Save() As CNT
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CNT")))
            End If
            ApplyEdit()
            CNTInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

#End Region

#Region " Clone "

        ''' <summary>
        ''' Clones the object as a new object with the given Id
        ''' </summary>
        Public Function CloneCNT(ByVal ID As String) As CNT
            ' Copies the whole object through CSLA's `Clone`, gives the copy the trimmed new id,
            ' and marks it new so its next save goes through `DataPortal_Insert`. `ApplyEdit`
            ' commits the edit level of the copy. The source object is left unchanged.
            Dim TargetObject As CNT = MyBase.Clone
            Dim NewID As String = ID.Trim
            TargetObject._contactId = NewID
            TargetObject.MarkNew()
            TargetObject.ApplyEdit()
            Return TargetObject
        End Function

#End Region


#Region " Standard CSLA "

#Region "Create - fill the fields with default values"
        ''' <summary>
        ''' `RunLocal` keeps creation on the client, since it only copies the id and needs no
        ''' database.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            'Update the default values form the criteria
            _contactId = criteria._contactId
            ' Runs every rule once so that a fresh object shows its broken rules, such as empty
            ' required fields, before any property is set.
            ValidationRules.CheckRules()

        End Sub
#End Region

#Region " Data Access - Select "

        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using MyConnection As ConnectionManager = ConnectionManager.GetManager
                Using MyCommand As SqlClient.SqlCommand = MyConnection.Connection.CreateSQLCommand
                    ' Reads only the first matching row. Each string is trimmed, and
                    ' `SafeDataReader` returns empty for database nulls, so every field stays
                    ' non-null. Fields are set directly, so no change events fire and
                    ' `DisplayName` is not rebuilt on load.
                    MyCommand.CommandText = <Script>SELECT * FROM velvatix_CONTACT WHERE DTB=@DTB AND CONTACT_ID=@CONTACT_ID</Script>.Value.Trim
                    MyCommand.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    MyCommand.Parameters.AddWithValue("@CONTACT_ID", If(criteria._contactId, String.Empty))
                    Using dr As New Data.SafeDataReader(MyCommand.ExecuteReader)
                        If dr.Read Then
                            _contactId = dr.GetString("CONTACT_ID").Trim
                            _firstName = dr.GetString("FIRST_NAME").Trim
                            _middleName = dr.GetString("MIDDLE_NAME").Trim
                            _lastName = dr.GetString("LAST_NAME").Trim
                            _title = dr.GetString("TITLE").Trim
                            _displayName = dr.GetString("DISPLAY_NAME").Trim
                            _dearName = dr.GetString("DEAR_NAME").Trim
                            _contactType = dr.GetString("CONTACT_TYPE").Trim
                            _street = dr.GetString("STREET").Trim
                            _townCity = dr.GetString("TOWN_CITY").Trim
                            _stateCountry = dr.GetString("STATE_COUNTRY").Trim
                            _zipPostCode = dr.GetString("ZIP_POST_CODE").Trim
                            _country = dr.GetString("COUNTRY").Trim
                            _hPhone = dr.GetString("H_PHONE").Trim
                            _hFax = dr.GetString("H_FAX").Trim
                            _mobile = dr.GetString("MOBILE").Trim
                            _email = dr.GetString("EMAIL").Trim
                            _im = dr.GetString("IM").Trim
                            _companyId = dr.GetString("COMPANY_ID").Trim
                            _jobTitle = dr.GetString("JOB_TITLE").Trim
                            _department = dr.GetString("DEPARTMENT").Trim
                            _office = dr.GetString("OFFICE").Trim
                            _wPhone = dr.GetString("W_PHONE").Trim
                            _wEmail = dr.GetString("W_EMAIL").Trim
                            _wFax = dr.GetString("W_FAX").Trim
                            _notes = dr.GetString("NOTES").Trim


                        End If
                    End Using
                End Using
            End Using

        End Sub

#End Region

#Region " Data Access - Insert / Update "

        ''' <summary>
        ''' Inserts or updates the contact through a stored procedure
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            ' Both new and existing objects reach this one stored procedure, so whether a row is
            ' inserted or updated is decided in the database, not here.
            Using MyConnection As ConnectionManager = ConnectionManager.GetManager
                Using MyCommand As SqlClient.SqlCommand = MyConnection.Connection.CreateSQLCommand
                    MyCommand.CommandType = CommandType.StoredProcedure
                    MyCommand.CommandText = "velvatix_CNT_InsertUpdate"
                    AddInsertParameters(MyCommand)
                    MyCommand.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Adds every field as a named parameter. The parameter order therefore does not matter,
        ''' but each name must match the procedure's parameter list. Data fields are trimmed; `_DTB`
        ''' and `_SITE` are sent as stored.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

            'add sat params
            With cm
                .Parameters.AddWithValue("@DTB", _DTB)
                .Parameters.AddWithValue("@SITE", _SITE)
            End With

            'add custom params
            With cm
                .Parameters.AddWithValue("@CONTACT_ID", _contactId.Trim)
                .Parameters.AddWithValue("@FIRST_NAME", _firstName.Trim)
                .Parameters.AddWithValue("@MIDDLE_NAME", _middleName.Trim)
                .Parameters.AddWithValue("@LAST_NAME", _lastName.Trim)
                .Parameters.AddWithValue("@TITLE", _title.Trim)
                .Parameters.AddWithValue("@DISPLAY_NAME", _displayName.Trim)
                .Parameters.AddWithValue("@DEAR_NAME", _dearName.Trim)
                .Parameters.AddWithValue("@CONTACT_TYPE", _contactType.Trim)
                .Parameters.AddWithValue("@STREET", _street.Trim)
                .Parameters.AddWithValue("@TOWN_CITY", _townCity.Trim)
                .Parameters.AddWithValue("@STATE_COUNTRY", _stateCountry.Trim)
                .Parameters.AddWithValue("@ZIP_POST_CODE", _zipPostCode.Trim)
                .Parameters.AddWithValue("@COUNTRY", _country.Trim)
                .Parameters.AddWithValue("@H_PHONE", _hPhone.Trim)
                .Parameters.AddWithValue("@H_FAX", _hFax.Trim)
                .Parameters.AddWithValue("@MOBILE", _mobile.Trim)
                .Parameters.AddWithValue("@EMAIL", _email.Trim)
                .Parameters.AddWithValue("@IM", _im.Trim)
                .Parameters.AddWithValue("@COMPANY_ID", _companyId.Trim)
                .Parameters.AddWithValue("@JOB_TITLE", _jobTitle.Trim)
                .Parameters.AddWithValue("@DEPARTMENT", _department.Trim)
                .Parameters.AddWithValue("@OFFICE", _office.Trim)
                .Parameters.AddWithValue("@W_PHONE", _wPhone.Trim)
                .Parameters.AddWithValue("@W_EMAIL", _wEmail.Trim)
                .Parameters.AddWithValue("@W_FAX", _wFax.Trim)
                .Parameters.AddWithValue("@NOTES", _notes.Trim)

            End With

        End Sub

        ''' <summary>
        ''' Updates reuse the insert path because the one procedure handles both cases.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

#End Region

#Region " Data Access - Delete "

        ''' <summary>
        ''' CSLA calls this when an object marked for deletion is saved. It reuses the by-criteria
        ''' delete with the object's own id.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_contactId))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using MyConnection As ConnectionManager = ConnectionManager.GetManager
                Using MyCommand As SqlClient.SqlCommand = MyConnection.Connection.CreateSQLCommand
                    ' T-SQL accepts DELETE without FROM. Both `_DTB` and the id must match, so
                    ' rows under another context code are untouched.
                    MyCommand.CommandText = <Script>DELETE velvatix_CONTACT WHERE DTB=@DTB AND CONTACT_ID=@CONTACT_ID</Script>.Value.Trim
                    MyCommand.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    MyCommand.Parameters.AddWithValue("@CONTACT_ID", If(criteria._contactId, String.Empty))
                    MyCommand.ExecuteNonQuery()
                End Using
            End Using

        End Sub

#End Region

#End Region


#End Region

        ''' <summary>
        ''' Runs after every data portal call, fetches included. On the server, clearing the
        ''' `CNTInfoList` cache there keeps server-side lists in step with the change. On the
        ''' client, `Save` has already cleared the cache.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                CNTInfoList.InvalidateCache()
            End If
        End Sub
#Region " Exists - KeyDuplicated "

        ''' <summary>
        ''' Looks the id up in the cached `CNTInfoList` rather than the database. The matching info
        ''' object is discarded; only the found/not-found result is returned.
        ''' </summary>
        Public Shared Function Exists(ByVal pContactId As String) As Boolean
            Dim MyInfo As CNTInfo = Nothing
            Return CNTInfoList.ContainsCode(pContactId, MyInfo)

        End Function

        Public Shared Function KeyDuplicated(ByVal pContactId As String) As Boolean
            Dim SQLc As String
            ' Queries the database directly for the current context code and id, and embeds both
            ' as literals with each single quote doubled, so an id of `O'Neil` is sent as
            ' `'O''Neil'`. A null code or id is treated as empty. Any count above zero means the
            ' key is taken.
            SQLc = <Script>SELECT COUNT(CONTACT_ID) FROM velvatix_CONTACT WHERE DTB='<%= If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND CONTACT_ID='<%= If(pContactId, String.Empty).Replace("'", "''") %>'</Script>.Value.Trim
            Return SQLCommander.GetScalarInteger(SQLc, "") > 0
        End Function

#End Region


#End Region

#Region " IGen Part Object"

        ''' <summary>
        ''' Interface to clone BO  - IGenPartObject
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Exposes `CloneCNT` through `IGenPartObject`; the id is trimmed there.
            Return CloneCNT(newId)
        End Function

        ''' <summary>
        ''' Interface to get BO - IGenPartObject
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Routes to the shared `GetBO`, so the id is trimmed before the fetch.
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Returns the list of the custtom commands for this BO Instance
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' Adds a "|" entry and then a "GoogleMaps" command after the standard reference
            ' commands; callers receive a new array each time.
            Dim MyList As List(Of String) = Action.StandardReferenceCommands().ToList
            MyList.Add("|")
            MyList.Add("GoogleMaps")
            Return MyList.ToArray
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            ' Returns the namespace-qualified type name; `myName` passes the same string through
            ' `Leaf`.
            Return GetType(CNT).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(CNT).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Returns the contact info list, the same list whose cache `Save` and the data portal
            ' hook clear.
            Return CNTInfoList.GetCNTInfoList
        End Function

#End Region


        Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.OnDeserialized(context)
            ' Deserialization skips the constructor, which is where VB wires the `Handles` clause.
            ' Without this line, an object returned from a remote data portal or made by `Clone`
            ' would stop rebuilding `DisplayName` when a name part changes.
            AddHandler Me.PropertyChanged, AddressOf CNT_PropertyChanged

        End Sub

#Region " Events Handling "
        ''' <summary>
        ''' Rebuilds `DisplayName` from the three name parts in the order given by
        ''' `HRBDInfo.NameCombination`. "321" puts last, middle, first; "213" puts middle, first,
        ''' last; "231" puts middle, last, first; anything else puts first, middle, last. An empty
        ''' part still leaves its separating space, so "Ann", "" and "Lee" give "Ann  Lee". Setting
        ''' `DisplayName` raises this event again, but that name falls outside the Case and ends the
        ''' chain.
        ''' </summary>
        Private Sub CNT_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
            Select Case e.PropertyName
                Case "FirstName", "MiddleName", "LastName"
                    ' `HRBDInfo` is fetched on every name change, not cached on the object.
                    Dim myHRBD As velvatix.BO.HR.HRBDInfo = BO.HR.HRBDInfo.GetHRBDInfo
                    If myHRBD.NameCombination.MatchesRegExp("321", True) Then
                        DisplayName = String.Format("{0} {1} {2}", LastName, MiddleName, FirstName)
                    ElseIf myHRBD.NameCombination.MatchesRegExp("213", True) Then
                        DisplayName = String.Format("{0} {1} {2}", MiddleName, FirstName, LastName)
                    ElseIf myHRBD.NameCombination.MatchesRegExp("231", True) Then
                        DisplayName = String.Format("{0} {1} {2}", MiddleName, LastName, FirstName)
                    Else
                        DisplayName = String.Format("{0} {1} {2}", FirstName, MiddleName, LastName)
                    End If
            End Select
        End Sub
#End Region

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Joins the `Get_TransType` value, a "#" and the contact id. If that value is "CNT"
            ' and the id is "C001", the result is "CNT#C001".
            Return String.Format("{0}#{1}", Get_TransType, _contactId)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            ' Uses the runtime type, so a subclass would report its own name rather than `CNT`.
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function

    End Class

End Namespace
