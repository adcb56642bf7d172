' Loads, edits, validates and saves one job applicant row through the CSLA data portal. The
' factory methods send a Criteria key to DataPortal_Create, DataPortal_Fetch or DataPortal_Delete.
' FetchObject maps the selected columns into fields, and both insert and update pass every field
' to one stored procedure through AddInsertParameters. Save and the completion hook clear the
' CDDInfoList cache so lists are rebuilt after a change. MarkedAsHired and MarkedAsReject change
' the hiring state, tags and notes in one step and then save immediately. Validation rules come
' from the ClassSchema field list, not from fixed code.
#Region "Imports"


Imports System.Xml.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

#End Region

Namespace HR
''' <summary>
''' Business object for one job applicant row in velvatix_HR_CDD. Every read, write and delete is
''' scoped by _DTB and CDD_CODE. Hiring state is held in _hired ("H" hired, "R" rejected, empty
''' open), but a non-empty EmplCode also counts as hired.
''' </summary>
<Serializable()> _
Public Class CDD
    Inherits Csla.BusinessBase(Of CDD)
    Implements IGenPartObject, IComparable, IDocLink

#Region "Business Methods"

    ''' <summary>
    ''' Taken from velvatixContext.CurrentBECode() when the object is constructed. Fetch, save and
    ''' delete all filter on it, and it travels with clones.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _cddCode As String = String.Empty
    Private _cddName As String = String.Empty
    Private _firstName As String = String.Empty
    Private _midName As String = String.Empty
    Private _lastName As String = String.Empty
    Private _gender As String = String.Empty
    ''' <summary>
    ''' Held as SmartDate and exposed through Dob as text, so callers read and write a string while
    ''' the object keeps a date value that can give a database value (DBValue) on save.
    ''' </summary>
    Private _dob As SmartDate = New SmartDate()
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
    Private _agent As String = String.Empty
    Private _applyTo As String = String.Empty
    Private _notes As String = String.Empty
    Private _tags As String = String.Empty
    Private _emplCode As String = String.Empty
    Private _hired As String = String.Empty
    ''' <summary>
    ''' SmartPeriod, exposed through ApplyPeriod as text in the same way as the SmartDate fields.
    ''' </summary>
    Private _applyPeriod As SmartPeriod = New SmartPeriod()
    Private _applyDate As SmartDate = New SmartDate()
    Private _availableDate As SmartDate = New SmartDate()
    ''' <summary>
    ''' The ten NcCdd fields map one to one onto columns NC_CDD0 to NC_CDD9 and follow the same
    ''' plain string pattern as the other text fields.
    ''' </summary>
    Private _ncCdd0 As String = String.Empty
    Private _ncCdd1 As String = String.Empty
    Private _ncCdd2 As String = String.Empty
    Private _ncCdd3 As String = String.Empty
    Private _ncCdd4 As String = String.Empty
    Private _ncCdd5 As String = String.Empty
    Private _ncCdd6 As String = String.Empty
    Private _ncCdd7 As String = String.Empty
    Private _ncCdd8 As String = String.Empty
    Private _ncCdd9 As String = String.Empty
    ''' <summary>
    ''' Filled only by FetchObject and exposed read-only. AddInsertParameters sends it back as it
    ''' was fetched, and a new object sends the default.
    ''' </summary>
    Private _updated As SmartDate = New SmartDate()
    Private _updatedBy As String = String.Empty
    Private _dag As String = String.Empty

    ''' <summary>
    ''' Marks CddCode as the data key (True) and not an identity column (False) for data-bound
    ''' designers. The code can change only through DataPortal_Create, FetchObject or CloneCDD.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property CddCode() As String
        Get
            Return _cddCode
        End Get
    End Property

    Public Property CddName() As String
        Get
            Return _cddName
        End Get

        Set(ByVal value As String)
            ' CanWriteProperty with True throws when the current user may not write this property,
            ' so no field changes without permission. Every writable string property below follows
            ' this same pattern.
            CanWriteProperty("CddName", True)
            ' Nothing becomes an empty string, so fields never hold Nothing and the Equals call on
            ' the next line cannot fail on a null field.
            If value Is Nothing Then value = String.Empty

            ' PropertyHasChanged runs only when the value really differs, so setting the same
            ' value leaves IsDirty unchanged and does not rerun the rules for this property.
            If Not _cddName.Equals(value) Then
                _cddName = value
                PropertyHasChanged("CddName")
            End If
        End Set

    End Property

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

    Public Property MidName() As String
        Get
            Return _midName
        End Get

        Set(ByVal value As String)
            CanWriteProperty("MidName", True)
            If value Is Nothing Then value = String.Empty

            If Not _midName.Equals(value) Then
                _midName = value
                PropertyHasChanged("MidName")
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

    Public Property Gender() As String
        Get
            Return _gender
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Gender", True)
            If value Is Nothing Then value = String.Empty

            If Not _gender.Equals(value) Then
                _gender = value
                PropertyHasChanged("Gender")
            End If
        End Set

    End Property

    Public Property Dob() As String
        Get
            Return _dob.Text
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Dob", True)
            If value Is Nothing Then value = String.Empty

            ' Compares the SmartDate with the incoming text. When they differ, the text is parsed
            ' by SmartDate through its Text property, so the stored value may be normalised.
            If Not _dob.Equals(value) Then
                _dob.Text = value
                PropertyHasChanged("Dob")
            End If
        End Set

    End Property

    Public Property MaritalStatus() As String
        Get
            Return _maritalStatus
        End Get

        Set(ByVal value As String)
            CanWriteProperty("MaritalStatus", True)
            If value Is Nothing Then value = String.Empty

            If Not _maritalStatus.Equals(value) Then
                _maritalStatus = value
                PropertyHasChanged("MaritalStatus")
            End If
        End Set

    End Property

    Public Property Ethnic() As String
        Get
            Return _ethnic
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Ethnic", True)
            If value Is Nothing Then value = String.Empty

            If Not _ethnic.Equals(value) Then
                _ethnic = value
                PropertyHasChanged("Ethnic")
            End If
        End Set

    End Property

    Public Property Nationality() As String
        Get
            Return _nationality
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Nationality", True)
            If value Is Nothing Then value = String.Empty

            If Not _nationality.Equals(value) Then
                _nationality = value
                PropertyHasChanged("Nationality")
            End If
        End Set

    End Property

    Public Property IdCardNo() As String
        Get
            Return _idCardNo
        End Get

        Set(ByVal value As String)
            CanWriteProperty("IdCardNo", True)
            If value Is Nothing Then value = String.Empty

            If Not _idCardNo.Equals(value) Then
                _idCardNo = value
                PropertyHasChanged("IdCardNo")
            End If
        End Set

    End Property

    Public Property PassportNo() As String
        Get
            Return _passportNo
        End Get

        Set(ByVal value As String)
            CanWriteProperty("PassportNo", True)
            If value Is Nothing Then value = String.Empty

            If Not _passportNo.Equals(value) Then
                _passportNo = value
                PropertyHasChanged("PassportNo")
            End If
        End Set

    End Property

    Public Property CurrentAddr() As String
        Get
            Return _currentAddr
        End Get

        Set(ByVal value As String)
            CanWriteProperty("CurrentAddr", True)
            If value Is Nothing Then value = String.Empty

            If Not _currentAddr.Equals(value) Then
                _currentAddr = value
                PropertyHasChanged("CurrentAddr")
            End If
        End Set

    End Property

    Public Property CurrentCity() As String
        Get
            Return _currentCity
        End Get

        Set(ByVal value As String)
            CanWriteProperty("CurrentCity", True)
            If value Is Nothing Then value = String.Empty

            If Not _currentCity.Equals(value) Then
                _currentCity = value
                PropertyHasChanged("CurrentCity")
            End If
        End Set

    End Property

    Public Property PermanentAddr() As String
        Get
            Return _permanentAddr
        End Get

        Set(ByVal value As String)
            CanWriteProperty("PermanentAddr", True)
            If value Is Nothing Then value = String.Empty

            If Not _permanentAddr.Equals(value) Then
                _permanentAddr = value
                PropertyHasChanged("PermanentAddr")
            End If
        End Set

    End Property

    Public Property PermanentCity() As String
        Get
            Return _permanentCity
        End Get

        Set(ByVal value As String)
            CanWriteProperty("PermanentCity", True)
            If value Is Nothing Then value = String.Empty

            If Not _permanentCity.Equals(value) Then
                _permanentCity = value
                PropertyHasChanged("PermanentCity")
            End If
        End Set

    End Property

    Public Property HomeTel() As String
        Get
            Return _homeTel
        End Get

        Set(ByVal value As String)
            CanWriteProperty("HomeTel", True)
            If value Is Nothing Then value = String.Empty

            If Not _homeTel.Equals(value) Then
                _homeTel = value
                PropertyHasChanged("HomeTel")
            End If
        End Set

    End Property

    Public Property CellPhone() As String
        Get
            Return _cellPhone
        End Get

        Set(ByVal value As String)
            CanWriteProperty("CellPhone", True)
            If value Is Nothing Then value = String.Empty

            If Not _cellPhone.Equals(value) Then
                _cellPhone = value
                PropertyHasChanged("CellPhone")
            End If
        End Set

    End Property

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

    Public Property Agent() As String
        Get
            Return _agent
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Agent", True)
            If value Is Nothing Then value = String.Empty

            If Not _agent.Equals(value) Then
                _agent = value
                PropertyHasChanged("Agent")
            End If
        End Set

    End Property

    Public Property ApplyTo() As String
        Get
            Return _applyTo
        End Get

        Set(ByVal value As String)
            CanWriteProperty("ApplyTo", True)
            If value Is Nothing Then value = String.Empty

            If Not _applyTo.Equals(value) Then
                _applyTo = value
                PropertyHasChanged("ApplyTo")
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

    Public Property Tags() As String
        Get
            Return _tags
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Tags", True)
            If value Is Nothing Then value = String.Empty

            If Not _tags.Equals(value) Then
                _tags = value
                PropertyHasChanged("Tags")
            End If
        End Set

    End Property

    ''' <summary>
    ''' A non-empty EmplCode makes Hired return True, whatever _hired holds, and it blocks
    ''' MarkedAsHired and MarkedAsReject.
    ''' </summary>
    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get

        Set(ByVal value As String)
            CanWriteProperty("EmplCode", True)
            If value Is Nothing Then value = String.Empty

            If Not _emplCode.Equals(value) Then
                _emplCode = value
                PropertyHasChanged("EmplCode")
            End If
        End Set

    End Property

    Public Property Hired() As Boolean
        Get
            ' EmplCode takes precedence. For example, EmplCode "E01" with _hired empty gives True.
            ' With EmplCode empty, _hired "h" gives True through the case-insensitive test, and
            ' "R" gives False.
            If Not String.IsNullOrEmpty(_emplCode) Then Return True
            Return _hired.Equals("H", StringComparison.OrdinalIgnoreCase)
        End Get

        Set(ByVal value As Boolean)
            ' Not applies to the whole comparison, so nothing changes when the current "H" state
            ' already equals value. For example, _hired "R" with value False gives Not (False =
            ' False), which is False, so "R" is kept. Value True gives Not (False = True), which
            ' is True, so "H" is written.
            If Not _hired.Equals("H") = value Then
                If value Then
                    _hired = "H"
                Else
                    ' Clears only _hired. A non-empty EmplCode still makes the getter return True
                    ' afterwards.
                    _hired = String.Empty
                End If
                PropertyHasChanged("Hired")
            End If
        End Set

    End Property

    ''' <summary>
    ''' The period text goes through SmartPeriod.Text, so what is read back is SmartPeriod's own
    ''' text form.
    ''' </summary>
    Public Property ApplyPeriod() As String
        Get
            Return _applyPeriod.Text
        End Get

        Set(ByVal value As String)
            CanWriteProperty("ApplyPeriod", True)
            If value Is Nothing Then value = String.Empty

            If Not _applyPeriod.Equals(value) Then
                _applyPeriod.Text = value
                PropertyHasChanged("ApplyPeriod")
            End If
        End Set

    End Property

    Public Property ApplyDate() As String
        Get
            Return _applyDate.Text
        End Get

        Set(ByVal value As String)
            CanWriteProperty("ApplyDate", True)
            If value Is Nothing Then value = String.Empty

            If Not _applyDate.Equals(value) Then
                _applyDate.Text = value
                PropertyHasChanged("ApplyDate")
            End If
        End Set

    End Property

    Public Property AvailableDate() As String
        Get
            Return _availableDate.Text
        End Get

        Set(ByVal value As String)
            CanWriteProperty("AvailableDate", True)
            If value Is Nothing Then value = String.Empty

            If Not _availableDate.Equals(value) Then
                _availableDate.Text = value
                PropertyHasChanged("AvailableDate")
            End If
        End Set

    End Property

    Public Property NcCdd0() As String
        Get
            Return _ncCdd0
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd0", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd0.Equals(value) Then
                _ncCdd0 = value
                PropertyHasChanged("NcCdd0")
            End If
        End Set

    End Property

    Public Property NcCdd1() As String
        Get
            Return _ncCdd1
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd1", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd1.Equals(value) Then
                _ncCdd1 = value
                PropertyHasChanged("NcCdd1")
            End If
        End Set

    End Property

    Public Property NcCdd2() As String
        Get
            Return _ncCdd2
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd2", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd2.Equals(value) Then
                _ncCdd2 = value
                PropertyHasChanged("NcCdd2")
            End If
        End Set

    End Property

    Public Property NcCdd3() As String
        Get
            Return _ncCdd3
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd3", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd3.Equals(value) Then
                _ncCdd3 = value
                PropertyHasChanged("NcCdd3")
            End If
        End Set

    End Property

    Public Property NcCdd4() As String
        Get
            Return _ncCdd4
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd4", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd4.Equals(value) Then
                _ncCdd4 = value
                PropertyHasChanged("NcCdd4")
            End If
        End Set

    End Property

    Public Property NcCdd5() As String
        Get
            Return _ncCdd5
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd5", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd5.Equals(value) Then
                _ncCdd5 = value
                PropertyHasChanged("NcCdd5")
            End If
        End Set

    End Property

    Public Property NcCdd6() As String
        Get
            Return _ncCdd6
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd6", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd6.Equals(value) Then
                _ncCdd6 = value
                PropertyHasChanged("NcCdd6")
            End If
        End Set

    End Property

    Public Property NcCdd7() As String
        Get
            Return _ncCdd7
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd7", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd7.Equals(value) Then
                _ncCdd7 = value
                PropertyHasChanged("NcCdd7")
            End If
        End Set

    End Property

    Public Property NcCdd8() As String
        Get
            Return _ncCdd8
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd8", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd8.Equals(value) Then
                _ncCdd8 = value
                PropertyHasChanged("NcCdd8")
            End If
        End Set

    End Property

    Public Property NcCdd9() As String
        Get
            Return _ncCdd9
        End Get

        Set(ByVal value As String)
            CanWriteProperty("NcCdd9", True)
            If value Is Nothing Then value = String.Empty

            If Not _ncCdd9.Equals(value) Then
                _ncCdd9 = value
                PropertyHasChanged("NcCdd9")
            End If
        End Set

    End Property

    ''' <summary>
    ''' Read-only, because the value comes only from the database row.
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

    Public Property Dag() As String
        Get
            Return _dag
        End Get

        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty

            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set

    End Property

    ''' <summary>
    ''' Returns the primary key of the BO
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this value for object identity, so two CDD objects with the same code compare
        ' as equal.
        Return _cddCode
    End Function

    ''' <summary>
    ''' Compares the BO's key to an object
    ''' </summary>
    ''' <param name="IDObject">Object to compare with</param>
    ''' <returns>
    ''' 0 if items are equal, any other value the Left item is different from Right
    ''' </returns>
    Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed before the VB string comparison operators are used, so "A01 " and
        ' "A01" return 0. A Nothing argument fails on ToString.
        Dim IDString As String = IDObject.ToString()
        Dim RightSide As String = IDString.Trim
        ' The order follows VB string comparison, which depends on the project's Option Compare
        ' setting.
        If _cddCode.Trim < RightSide Then
            Return -1
        ElseIf _cddCode.Trim > RightSide Then
            Return 1
        End If

        Return 0
    End Function

    Protected Overrides Sub AddBusinessRules()
        ' One set of rules is built per field from the class schema. The priorities 0, 1 and 2
        ' order the required check before the pattern match, and the pattern match before the
        ' lookup code check.
        For Each cf As ClassField In ClassSchema(Of CDD)._fieldList
            If cf.Required Then
                ' Fields marked Required in the schema must hold a non-empty string.
                ValidationRules.AddRule(New Csla.Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.StringRequired), _
                cf.FieldName, 0)
            End If

            ' A pattern is added only when the schema gives one, so an empty pattern adds no rule.
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                new Csla.Validation.CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            End If

            ' When CATMAPInfoList reports a mapping for the field, LKUInfoList.ContainsLiveCode
            ' checks the field's value.
            If CATMAPInfoList.ContainsCode(cf, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
            End If
        Next

        ' Rules the base class adds run after the schema-driven rules are registered.
        MyBase.AddBusinessRules()
    End Sub


#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private, so outside code must use the factory methods. The data portal also goes through
    ''' this constructor, so each instance it builds takes its DTB from the current context on the
    ''' side where it runs.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Creates a new instance of an uninitialized BO.
    ''' </summary>
    ''' <remarks>It's up to the bo to map in explicit defaults from linked lookup 
    ''' objects or from the values in the ClassDefaultItem 
    ''' </remarks>
    Public Shared Function BlankCDD() As CDD
        ' No key is set, so CddCode stays empty until the object is replaced by one from NewCDD or
        ' CloneCDD.
        Dim obj As New CDD
        ' Runs all rules at once, so required fields show as broken on a blank form before any
        ' edit.
        obj.ValidationRules.CheckRules()
        Return obj
    End Function

    ''' <summary>
    ''' Creates a new instance of an initialized BO
    ''' </summary>
    ''' <param name="pCddCode">Primary key of the new BO</param>
    Public Shared Function NewCDD(ByVal pCddCode As String) As CDD
        ' Queries the database before creating anything. An existing code in the current DTB
        ' raises a SecurityException with a message built from resource strings, and no object is
        ' created.
        If KeyDuplicated(pCddCode) Then Throw New Security.SecurityException( String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CDD")))
        ' DataPortal_Create is marked RunLocal, so creation happens on the client without a server
        ' round trip.
        Return Csla.DataPortal.Create(Of CDD)(New Criteria(pCddCode))
    End Function

    Public Shared Function NewBO(ID As String) As CDD
        ' Trims the key before use. A Nothing ID fails here, because Trim is called on it
        ' directly.
        Dim pId As String = ID.Trim()
        Return NewCDD(pId)
    End Function
    ''' <summary>
    ''' Retrieves an instance of an existing BO
    ''' </summary>
    ''' <param name="pCddCode">Primary Key</param>
    Public Shared Function GetCDD(ByVal pCddCode As String) As CDD
        ' The key is used exactly as passed. GetBO trims it first, but this method does not.
        Return Csla.DataPortal.Fetch(Of CDD)(New Criteria(pCddCode))
    End Function

    Public Shared Function GetBO(ID As String) As CDD
        Dim pId As String = ID.Trim()
        Return GetCDD(pId)
    End Function


    ''' <summary>
    '''  Physically deletes the BO record.
    ''' </summary>
    Public Shared Sub DeleteCDD(ByVal pCddCode As String)
        ' The data portal builds a fresh instance to run DataPortal_Delete, and its constructor
        ' supplies the DTB filter.
        Csla.DataPortal.Delete(New Criteria(pCddCode))
    End Sub

    ''' <summary>
    ''' Saves the new or changed BO and invalidates the cache on CDDInfoList, so that the next access 
    ''' causes the list to be regenerated.
    ''' </summary>
    Public Overloads Overrides Function Save() As CDD
        ' IsDirty is tested before IsSavable, so an unchanged object always reports the not-dirty
        ' message even when its rules are broken.
        If Not IsDirty Then
            Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ElseIf Not IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CDD")))
        End If

        ' Commits any open n-level edit, so that the saved state is not undone by a later
        ' CancelEdit.
        ApplyEdit()
        ' The cache is cleared before the save runs, so it is cleared even if the save then fails.
        CDDInfoList.InvalidateCache()
        ' CSLA returns a new object from Save. Callers must keep the returned instance rather than
        ' the one they called Save on.
        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' A clone is a copy of the current BO turned to new. 
    ''' The values are retained, the key is reset - tags, hired flag and notes values are cleared. 
    ''' The user's only option is to save the clone, which triggers a regular insert. 
    ''' </summary>
    Public Function CloneCDD(ByVal ID As String) As CDD
        ' The CSLA Clone is a deep copy, so the clone also carries this object's DTB and all field
        ' values, including EmplCode.
        Dim newplan As CDD = Clone()
        Dim pId As String = ID.Trim()
        ' As in NewCDD, a key that already has a row is refused, since saving the clone would write over it.
        If KeyDuplicated(pId) Then Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CDD")))
        newplan._cddCode = pId
        ' Tags goes through its setter and raises a change notification. _hired and _notes are
        ' written directly, and MarkNew then marks the whole object as new and dirty.
        newplan.Tags = String.Empty
        newplan._hired = String.Empty
        newplan._notes = String.Empty
        ' With IsNew set, Save routes through DataPortal_Insert for the new key.
        newplan.MarkNew()
        ' Rules are rechecked for the new key and the cleared fields before the clone is returned
        ' with its edits applied.
        newplan.ValidationRules.CheckRules()
        newplan.ApplyEdit()
        Return newplan
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Criteria is a class that is nested in the BO class and is used solely to pass the selection 
    ''' criteria to guide the data retrieval process 
    ''' criteria class serves two purposes: Firstly, it enables to keep the BO 
    ''' and the criteria together in the same file; Secondly, the criteria may be
    '''  nested within the BO class to make it available for the client.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria 
        ''' <summary>
        ''' Public so the portal methods can read it, and the class is Serializable so it can travel
        ''' to a remote data portal.
        ''' </summary>
        Public _cddCode As String = String.Empty
        Public Sub New(ByVal pCddCode As String)
            _cddCode = pCddCode
        End Sub
    End Class

    ''' <summary>
    ''' Initializes a new BO with the key given in the criteria. 
    ''' </summary>
    ''' <param name="criteria">Object holding the key of the new BO</param>
    <Csla.RunLocalAttribute()> Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Only the key is set. All other fields keep their declared defaults, and DTB comes from
        ' the constructor.
        _cddCode = criteria._cddCode
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Called when a BO is requested for retrieval and retrieves actual data.
    ''' <param name="criteria">Object holding the retrieval criteria</param> 
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_HR_CDD WHERE DTB=@DTB AND CDD_CODE=@CDD_CODE"
                ' The DTB filter comes from the instance the portal built, not from the criteria,
                ' so a fetch only finds rows of the current context's DTB.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@CDD_CODE", If(criteria._cddCode, String.Empty))
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    ' When no row matches, FetchObject is skipped, but MarkOld still runs. The
                    ' caller then gets an object with default values, including an empty CddCode,
                    ' that is treated as existing.
                    If dr.Read() Then
                        FetchObject(dr)
                    End If
                    MarkOld()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' SafeDataReader turns database nulls into empty strings and zero. TrimEnd strips trailing
    ''' blanks, so setter comparisons and the "H" test in Hired match unpadded values.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _cddCode = dr.GetString("CDD_CODE").TrimEnd
        _cddName = dr.GetString("CDD_NAME").TrimEnd
        _firstName = dr.GetString("FIRST_NAME").TrimEnd
        _midName = dr.GetString("MID_NAME").TrimEnd
        _lastName = dr.GetString("LAST_NAME").TrimEnd
        _gender = dr.GetString("GENDER").TrimEnd
        ' The date column is read as an integer, converted to text by VB, and parsed by SmartDate
        ' through its Text property. APPLY_PERIOD, APPLY_DATE, AVAILABLE_DATE and UPDATED are read
        ' the same way.
        _dob.Text = dr.GetInt32("DOB")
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
        _agent = dr.GetString("AGENT").TrimEnd
        _applyTo = dr.GetString("APPLY_TO").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        _tags = dr.GetString("TAGS").TrimEnd
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _hired = dr.GetString("HIRED").TrimEnd
        _applyPeriod.Text = dr.GetInt32("APPLY_PERIOD")
        _applyDate.Text = dr.GetInt32("APPLY_DATE")
        _availableDate.Text = dr.GetInt32("AVAILABLE_DATE")
        _ncCdd0 = dr.GetString("NC_CDD0").TrimEnd
        _ncCdd1 = dr.GetString("NC_CDD1").TrimEnd
        _ncCdd2 = dr.GetString("NC_CDD2").TrimEnd
        _ncCdd3 = dr.GetString("NC_CDD3").TrimEnd
        _ncCdd4 = dr.GetString("NC_CDD4").TrimEnd
        _ncCdd5 = dr.GetString("NC_CDD5").TrimEnd
        _ncCdd6 = dr.GetString("NC_CDD6").TrimEnd
        _ncCdd7 = dr.GetString("NC_CDD7").TrimEnd
        _ncCdd8 = dr.GetString("NC_CDD8").TrimEnd
        _ncCdd9 = dr.GetString("NC_CDD9").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _dag = dr.GetString("DAG").TrimEnd
    End Sub

    ''' <summary>
    ''' Called when a new BO object is being saved. 
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                ' One stored procedure handles both new and existing rows, because
                ' DataPortal_Update calls this method too.
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_CDD_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' DTB comes from the instance and is sent untrimmed. The parameter set must match the
        ' stored procedure's parameters by name.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@CDD_CODE", _cddCode.Trim)
        cm.Parameters.AddWithValue("@CDD_NAME", _cddName.Trim)
        cm.Parameters.AddWithValue("@FIRST_NAME", _firstName.Trim)
        cm.Parameters.AddWithValue("@MID_NAME", _midName.Trim)
        cm.Parameters.AddWithValue("@LAST_NAME", _lastName.Trim)
        ' Most text values are trimmed at both ends before sending. GENDER, MARITAL_STATUS and
        ' HIRED are sent as held.
        cm.Parameters.AddWithValue("@GENDER", _gender)
        ' DBValue converts the SmartDate into the form passed to the database, and the SmartPeriod
        ' and other SmartDate fields below do the same.
        cm.Parameters.AddWithValue("@DOB", _dob.DBValue)
        cm.Parameters.AddWithValue("@MARITAL_STATUS", _maritalStatus)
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
        cm.Parameters.AddWithValue("@AGENT", _agent.Trim)
        cm.Parameters.AddWithValue("@APPLY_TO", _applyTo.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        cm.Parameters.AddWithValue("@TAGS", _tags.Trim)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@HIRED", _hired)
        cm.Parameters.AddWithValue("@APPLY_PERIOD", _applyPeriod.DBValue)
        cm.Parameters.AddWithValue("@APPLY_DATE", _applyDate.DBValue)
        cm.Parameters.AddWithValue("@AVAILABLE_DATE", _availableDate.DBValue)
        cm.Parameters.AddWithValue("@NC_CDD0", _ncCdd0.Trim)
        cm.Parameters.AddWithValue("@NC_CDD1", _ncCdd1.Trim)
        cm.Parameters.AddWithValue("@NC_CDD2", _ncCdd2.Trim)
        cm.Parameters.AddWithValue("@NC_CDD3", _ncCdd3.Trim)
        cm.Parameters.AddWithValue("@NC_CDD4", _ncCdd4.Trim)
        cm.Parameters.AddWithValue("@NC_CDD5", _ncCdd5.Trim)
        cm.Parameters.AddWithValue("@NC_CDD6", _ncCdd6.Trim)
        cm.Parameters.AddWithValue("@NC_CDD7", _ncCdd7.Trim)
        cm.Parameters.AddWithValue("@NC_CDD8", _ncCdd8.Trim)
        cm.Parameters.AddWithValue("@NC_CDD9", _ncCdd9.Trim)
        ' UPDATED and UPDATED_BY are sent back with the values from the fetch, because this class
        ' never changes them.
        cm.Parameters.AddWithValue("@UPDATED", _updated.DBValue)
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
        cm.Parameters.AddWithValue("@DAG", _dag.Trim)
    End Sub


    ''' <summary>
    ''' Called when an existing BO object is being saved.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' Reuses the insert path, so an update sends the full row with every parameter.
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Private version is called when a BO object is being deleted directly
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the current code. The DTB filter comes from this instance's own _DTB.
        DataPortal_Delete(New Criteria(_cddCode))
    End Sub


    ''' <summary>
    ''' Shared version is called when a BO object is deleting 
    ''' an existing BO object by primary key.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As CDD.Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                ' Filters on both DTB and code, so rows with the same code under another DTB are
                ' untouched.
                cm.CommandText = "DELETE velvatix_HR_CDD WHERE DTB=@DTB AND CDD_CODE = @CDD_CODE"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@CDD_CODE", If(criteria._cddCode, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Invalidates the CachedLists 
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' only invalidate cache if we're on the server
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            ' Runs after every portal call on the server, fetches included. When the call runs
            ' locally, such as a RunLocal create, the location is not Server and this step is
            ' skipped; only Save's own call clears the cache.
            CDDInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Utilities"

    ''' <summary>
    ''' Checks presence of a certain code in the CDDInfoList cache
    ''' </summary>
    Public Shared Function Exists(ByVal pCddCode As String) As Boolean
        ' Answers from the CDDInfoList cache without querying the table, so it can differ from
        ' KeyDuplicated until the cache is rebuilt.
        Return CDDInfoList.ContainsCode(pCddCode,Nothing)
    End Function


    ''' <summary>
    ''' Checks the uniqueness of the primary key
    ''' </summary>
    ''' <param name="pCddCode">Primary key</param>
    Public Shared Function KeyDuplicated(ByVal pCddCode As String) As Boolean
        ' Builds the SQL text by concatenating the pieces inside an XElement and reading back its
        ' Value. Single quotes in the code are doubled, so O'B becomes 'O''B' within the literal.
        ' A Nothing code is treated as empty.
        Dim sCmdTxtFmt As String = New XElement("SqlText", _
                                                "SELECT COUNT(*) FROM velvatix_HR_CDD WHERE DTB='", _
                                                velvatixContext.CurrentBECode(), "' AND CDD_CODE = '", If(pCddCode, String.Empty).Replace("'", "''"), "'"
                                                ).Value.Trim
        ' Any count above zero means the code already exists for the current DTB.
        Return SQLCommander.GetScalarInteger(sCmdTxtFmt, "") > 0
    End Function


#End Region

#Region "Interfaces"

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' The generic interface gives the same key check and reset as CloneCDD.
        Return CloneCDD(newId)
    End Function

    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
                        ' Goes through GetBO, so the id is trimmed before the fetch.
                        Return GetBO(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands()
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(CDD).ToString()
    End Function

    Function myName() As String Implements IGenPartObject.myName
        ' Uses the Leaf extension on the full type name, the same form Get_TransType returns.
        Return GetType(CDD).ToString().Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return CDDInfoList.GetCDDInfoList
    End Function

    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Joins the transaction type and the code with "#". For example, code "A01" gives
        ' Get_TransType's text followed by "#A01".
        Return String.Format("{0}#{1}", Get_TransType, _cddCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
         return Me.GetType.ToString().leaf
    End Function

#End Region

#Region "State Management"

    Public Sub MarkedAsHired(msg As String)
        ' Hired already returns True for a non-empty EmplCode, so the next check covers this case
        ' too. Both give the same message.
        If Not String.IsNullOrEmpty(_emplCode) Then ExceptionThower.BusinessRuleStop("Candidate has been hired")
        If Hired Then ExceptionThower.BusinessRuleStop("Candidate has been hired")
        ' The Hired setter writes "H" and raises the change itself, and the next line raises it a
        ' second time.
        Hired = True
        PropertyHasChanged("Hired")
        ' The message is appended to the notes without a separator, while MarkedAsReject adds a
        ' comma first.
        Notes &= msg
        SetTag("Hired")
        ApplyEdit()
        ' Save requires a dirty, valid object, so broken rules on any field stop the state change
        ' from being stored.
        Save()
    End Sub

    Public Sub MarkedAsReject(msg As String)
        If Not String.IsNullOrEmpty(_emplCode) Then ExceptionThower.BusinessRuleStop("Candidate has been hired")
        ' Only "H" or an EmplCode blocks this path, so a candidate already marked "R" can be
        ' rejected again, which appends to the notes once more.
        If Hired Then ExceptionThower.BusinessRuleStop("Candidate has been hired")

        ' Written directly, because the Hired setter can only store "H" or an empty string.
        _hired  = "R"
        PropertyHasChanged("Hired")
        ' Removes every "Hired" substring. For example, "Hired,Urgent" becomes ",Urgent", and
        ' SetTag then drops the empty entry and gives "Urgent,Rejected".
        Tags = Tags.Replace("Hired", String.Empty)
        Notes &= "," & msg
        SetTag("Rejected")
        ApplyEdit()
        Save()
    End Sub

    Private Sub SetTag(ByVal tag As String)
        ' Splits on commas, drops empty entries and removes duplicates, so stray commas left by
        ' earlier edits disappear when the tags are rebuilt.
        Dim lsTag As List(OF String) = (From t As String In _tags.Split(","c) _
                                        Where Not String.IsNullOrEmpty(t) _
                                        Select t).Distinct.ToList
        ' The match is exact and case-sensitive, so an existing tag returns early and Tags is not
        ' rewritten.
        If lsTag.Contains(tag) Then  _
            Return
        lsTag.Add(tag)
        ' Writing through the Tags property marks the object dirty, so the Save that follows in
        ' the callers has a change to store.
        Tags=String.Join(",", lsTag.ToArray())
        Tags = Tags.Replace(",,", ",")

    End Sub

#End Region

End Class
End Namespace
