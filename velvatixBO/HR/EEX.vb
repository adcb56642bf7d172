' Loads, edits, validates and saves one row per EMPL_CODE in velvatix_HR_EMPL_EXT, scoped by a DTB
' value taken from the current context when each instance is built. Callers use the shared
' factories, which go through the CSLA DataPortal to DataPortal_Create, DataPortal_Fetch,
' DataPortal_Insert or Update, and DataPortal_Delete. Each statement the instance issues filters
' on both DTB and EMPL_CODE. Property setters keep every text field non-null and report changes,
' so CSLA tracks dirtiness and reruns the rules that AddBusinessRules builds from ClassSchema
' metadata. Save and the server-side completion hook invalidate the EEXInfoList cache that Exists
' reads, and the IGenPartObject and IDocLink members let generic code clone, fetch and list these
' objects and build document-link keys from the code.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.DM

Namespace HR


''' <summary>
''' Serializable so the data portal and Clone can copy it. The private constructor forces creation
''' through the shared factories, and IComparable orders instances by their trimmed code.
''' </summary>
<Serializable()> _
Public Class EEX
Inherits Csla.BusinessBase(Of EEX)
Implements IGenPartObject, IComparable, IDocLink

#Region " Constructors, Factory Methods (Shared) "

    ''' <summary>
    ''' Captures the context code once, at construction. Every fetch, insert and delete by this
    ''' instance filters on _DTB, so an object keeps the value it was built with even if the current
    ''' context changes later.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' Builds the object without the data portal, so DataPortal_Create does not run: the code stays
    ''' empty and no validation rules have been checked yet.
    ''' </summary>
    Public Shared Function BlankEEX() As EEX
        Return New EEX()

    End Function
    ''' <summary>
    ''' Refuses to create a second record for a code already stored under the current context code,
    ''' checking the table directly through KeyDuplicated. The exception carries the localized
    ''' NOACCESS text formatted with the EEX resource name. The code is passed on untrimmed, so
    ''' callers that need trimming go through NewBO.
    ''' </summary>
    Public Shared Function NewEEX(ByVal pEmplCode As String) As EEX

        If KeyDuplicated(pEmplCode) Then _
           Throw New Security.SecurityException( _
               String.Format(SatResourceProxy.ResStr("NOACCESS"), _
               SatResourceProxy.ResStr("EEX")))

        ' DataPortal.Create runs DataPortal_Create, locally because of RunLocal, with the code
        ' carried by Criteria.
        Return DataPortal.Create(Of EEX)(New Criteria(pEmplCode))
    End Function
    ''' <summary>
    ''' Trims the incoming ID before delegating, so " E7 " creates the record for "E7". ID must not
    ''' be Nothing, because Trim is called on it.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As EEX
		Dim vId as String = ID.Trim
		Return NewEEX(vID)
	End Function
    ''' <summary>
    ''' If no row matches, DataPortal_Fetch leaves every field at its default, including an empty
    ''' EmplCode, and returns that object instead of failing.
    ''' </summary>
    Public Shared Function GetEEX(ByVal pEmplCode As String) As EEX
        Return DataPortal.Fetch(Of EEX)(New Criteria(pEmplCode))
    End Function
    ''' <summary>
    ''' Same trimming as NewBO, then a fetch. The generic getBO1 reaches records through this path.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As EEX
		Dim vId as String = ID.Trim
		Return GetEEX(vID)
	End Function

    ''' <summary>
    ''' Deletes by code without loading the object first. The data portal runs DataPortal_Delete
    ''' with this Criteria on an instance whose _DTB comes from its constructor.
    ''' </summary>
    Public Shared Sub DeleteEEX(ByVal pEmplCode As String)
        DataPortal.Delete(New Criteria(pEmplCode))
    End Sub

#End Region

#Region " Propiedades "

''' <summary>
''' Context code used to filter every statement this instance issues. Only the constructor sets it,
''' and CloneEEX carries it over to the copy.
''' </summary>
Dim _DTB As String = String.Empty
 
''' <summary>
''' Record key, read-only from outside. It is written only by DataPortal_Create, FetchObject and
''' CloneEEX, and GetIdValue returns it.
''' </summary>
Dim _emplCode As String = String.Empty
''' <summary>
''' Marks EmplCode as the key, not an identity column, for data-source controls and designers that
''' read DataObjectField.
''' </summary>
<System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property

    ''' <summary>
    ''' All description and note fields start as String.Empty, and the setters turn Nothing into
    ''' String.Empty, so Trim, TrimEnd and Equals never run on a null.
    ''' </summary>
    Dim _empDesc0 As String = String.Empty
Public Property EmpDesc0() As String
        Get
            Return _empDesc0
        End Get
        Set(ByVal value As String)
            ' Passing True makes CanWriteProperty throw when the current user may not write this
            ' property, so nothing below it runs for that user.
            CanWriteProperty("EmpDesc0", True)
            If value Is Nothing Then value = String.Empty
            ' Assigning the same text again does nothing: no dirty flag, no rule run and no change
            ' event.
            If Not _empDesc0.Equals(value) Then
                _empDesc0 = value
                ' PropertyHasChanged marks the object dirty, rechecks the rules that
                ' AddBusinessRules attached under the name "EmpDesc0" and raises the change
                ' notification. Every other setter follows this pattern with its own name.
                PropertyHasChanged("EmpDesc0")
            End If
        End Set
    End Property
    
    Dim _empDesc1 As String = String.Empty
Public Property EmpDesc1() As String
        Get
            Return _empDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc1.Equals(value) Then
                _empDesc1 = value
                PropertyHasChanged("EmpDesc1")
            End If
        End Set
    End Property
    
    Dim _empDesc2 As String = String.Empty
Public Property EmpDesc2() As String
        Get
            Return _empDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc2.Equals(value) Then
                _empDesc2 = value
                PropertyHasChanged("EmpDesc2")
            End If
        End Set
    End Property
    
    Dim _empDesc3 As String = String.Empty
Public Property EmpDesc3() As String
        Get
            Return _empDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc3.Equals(value) Then
                _empDesc3 = value
                PropertyHasChanged("EmpDesc3")
            End If
        End Set
    End Property
    
    Dim _empDesc4 As String = String.Empty
Public Property EmpDesc4() As String
        Get
            Return _empDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc4.Equals(value) Then
                _empDesc4 = value
                PropertyHasChanged("EmpDesc4")
            End If
        End Set
    End Property
    
    Dim _empDesc5 As String = String.Empty
Public Property EmpDesc5() As String
        Get
            Return _empDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc5.Equals(value) Then
                _empDesc5 = value
                PropertyHasChanged("EmpDesc5")
            End If
        End Set
    End Property
    
    Dim _empDesc6 As String = String.Empty
Public Property EmpDesc6() As String
        Get
            Return _empDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc6.Equals(value) Then
                _empDesc6 = value
                PropertyHasChanged("EmpDesc6")
            End If
        End Set
    End Property
    
    Dim _empDesc7 As String = String.Empty
Public Property EmpDesc7() As String
        Get
            Return _empDesc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc7.Equals(value) Then
                _empDesc7 = value
                PropertyHasChanged("EmpDesc7")
            End If
        End Set
    End Property
    
    Dim _empDesc8 As String = String.Empty
Public Property EmpDesc8() As String
        Get
            Return _empDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc8.Equals(value) Then
                _empDesc8 = value
                PropertyHasChanged("EmpDesc8")
            End If
        End Set
    End Property
    
    Dim _empDesc9 As String = String.Empty
Public Property EmpDesc9() As String
        Get
            Return _empDesc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDesc9.Equals(value) Then
                _empDesc9 = value
                PropertyHasChanged("EmpDesc9")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Date fields are held as SmartDate and exposed as text. The getter returns Text and the
    ''' setter assigns Text, so SmartDate converts between the string and its stored value.
    ''' </summary>
    Dim _empDate0 As New SmartDate
Public Property EmpDate0() As String
        Get
            Return _empDate0.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate0", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate0.Equals(value) Then
                _empDate0.Text = value
                PropertyHasChanged("EmpDate0")
            End If
        End Set
    End Property
    
    Dim _empDate1 As New SmartDate
Public Property EmpDate1() As String
        Get
            Return _empDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate1.Equals(value) Then
                _empDate1.Text = value
                PropertyHasChanged("EmpDate1")
            End If
        End Set
    End Property
    
    Dim _empDate2 As New SmartDate
Public Property EmpDate2() As String
        Get
            Return _empDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate2.Equals(value) Then
                _empDate2.Text = value
                PropertyHasChanged("EmpDate2")
            End If
        End Set
    End Property
    
    Dim _empDate3 As New SmartDate
Public Property EmpDate3() As String
        Get
            Return _empDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate3.Equals(value) Then
                _empDate3.Text = value
                PropertyHasChanged("EmpDate3")
            End If
        End Set
    End Property
    
    Dim _empDate4 As New SmartDate
Public Property EmpDate4() As String
        Get
            Return _empDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate4.Equals(value) Then
                _empDate4.Text = value
                PropertyHasChanged("EmpDate4")
            End If
        End Set
    End Property
    
    Dim _empDate5 As New SmartDate
Public Property EmpDate5() As String
        Get
            Return _empDate5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate5", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate5.Equals(value) Then
                _empDate5.Text = value
                PropertyHasChanged("EmpDate5")
            End If
        End Set
    End Property
    
    Dim _empDate6 As New SmartDate
Public Property EmpDate6() As String
        Get
            Return _empDate6.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate6", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate6.Equals(value) Then
                _empDate6.Text = value
                PropertyHasChanged("EmpDate6")
            End If
        End Set
    End Property
    
    Dim _empDate7 As New SmartDate
Public Property EmpDate7() As String
        Get
            Return _empDate7.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate7", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate7.Equals(value) Then
                _empDate7.Text = value
                PropertyHasChanged("EmpDate7")
            End If
        End Set
    End Property
    
    Dim _empDate8 As New SmartDate
Public Property EmpDate8() As String
        Get
            Return _empDate8.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate8", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate8.Equals(value) Then
                _empDate8.Text = value
                PropertyHasChanged("EmpDate8")
            End If
        End Set
    End Property
    
    Dim _empDate9 As New SmartDate
Public Property EmpDate9() As String
        Get
            Return _empDate9.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpDate9", True)
            If value Is Nothing Then value = String.Empty
            If Not _empDate9.Equals(value) Then
                _empDate9.Text = value
                PropertyHasChanged("EmpDate9")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The five period fields follow the date pattern but use SmartPeriod. Its Text carries the
    ''' value between the string property and the integer column that FetchObject reads.
    ''' </summary>
    Dim _empPeriod0 As New SmartPeriod
Public Property EmpPeriod0() As String
        Get
            Return _empPeriod0.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpPeriod0", True)
            If value Is Nothing Then value = String.Empty
            If Not _empPeriod0.Equals(value) Then
                _empPeriod0.Text = value
                PropertyHasChanged("EmpPeriod0")
            End If
        End Set
    End Property
    
    Dim _empPeriod1 As New SmartPeriod
Public Property EmpPeriod1() As String
        Get
            Return _empPeriod1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpPeriod1", True)
            If value Is Nothing Then value = String.Empty
            If Not _empPeriod1.Equals(value) Then
                _empPeriod1.Text = value
                PropertyHasChanged("EmpPeriod1")
            End If
        End Set
    End Property
    
    Dim _empPeriod2 As New SmartPeriod
Public Property EmpPeriod2() As String
        Get
            Return _empPeriod2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpPeriod2", True)
            If value Is Nothing Then value = String.Empty
            If Not _empPeriod2.Equals(value) Then
                _empPeriod2.Text = value
                PropertyHasChanged("EmpPeriod2")
            End If
        End Set
    End Property
    
    Dim _empPeriod3 As New SmartPeriod
Public Property EmpPeriod3() As String
        Get
            Return _empPeriod3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpPeriod3", True)
            If value Is Nothing Then value = String.Empty
            If Not _empPeriod3.Equals(value) Then
                _empPeriod3.Text = value
                PropertyHasChanged("EmpPeriod3")
            End If
        End Set
    End Property
    
    Dim _empPeriod4 As New SmartPeriod
Public Property EmpPeriod4() As String
        Get
            Return _empPeriod4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpPeriod4", True)
            If value Is Nothing Then value = String.Empty
            If Not _empPeriod4.Equals(value) Then
                _empPeriod4.Text = value
                PropertyHasChanged("EmpPeriod4")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Note fields are numbered from 1, while descriptions and dates start at 0. The column and
    ''' parameter names in FetchObject and AddInsertParameters use the same numbering.
    ''' </summary>
    Dim _empNote1 As String = String.Empty
Public Property EmpNote1() As String
        Get
            Return _empNote1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpNote1", True)
            If value Is Nothing Then value = String.Empty
            If Not _empNote1.Equals(value) Then
                _empNote1 = value
                PropertyHasChanged("EmpNote1")
            End If
        End Set
    End Property
    
    Dim _empNote2 As String = String.Empty
Public Property EmpNote2() As String
        Get
            Return _empNote2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpNote2", True)
            If value Is Nothing Then value = String.Empty
            If Not _empNote2.Equals(value) Then
                _empNote2 = value
                PropertyHasChanged("EmpNote2")
            End If
        End Set
    End Property
    
    Dim _empNote3 As String = String.Empty
Public Property EmpNote3() As String
        Get
            Return _empNote3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpNote3", True)
            If value Is Nothing Then value = String.Empty
            If Not _empNote3.Equals(value) Then
                _empNote3 = value
                PropertyHasChanged("EmpNote3")
            End If
        End Set
    End Property
    
    Dim _empNote4 As String = String.Empty
Public Property EmpNote4() As String
        Get
            Return _empNote4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpNote4", True)
            If value Is Nothing Then value = String.Empty
            If Not _empNote4.Equals(value) Then
                _empNote4 = value
                PropertyHasChanged("EmpNote4")
            End If
        End Set
    End Property
    
    Dim _empNote5 As String = String.Empty
Public Property EmpNote5() As String
        Get
            Return _empNote5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmpNote5", True)
            If value Is Nothing Then value = String.Empty
            If Not _empNote5.Equals(value) Then
                _empNote5 = value
                PropertyHasChanged("EmpNote5")
            End If
        End Set
    End Property
    
#End Region

#Region " Clave "

    ''' <summary>
    ''' CSLA reads this value as the object's identity. The field is returned as stored, without
    ''' trimming.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _emplCode
    End Function

    ''' <summary>
    ''' Compares the trimmed code with the trimmed ToString of the argument, so any object whose
    ''' text equals the code matches. For example, code "E10 " against "E10" returns 0, and against
    ''' "E2" returns -1 because "1" sorts before "2". The argument must not be Nothing, since
    ''' ToString is called on it.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim strToCompare As String = IDObject.ToString
        Dim vStr As String = strToCompare.Trim()
        If _emplCode.Trim < vStr Then Return -1
        If _emplCode.Trim > vStr Then Return 1
        Return 0
    End Function
#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Builds the rule set from the field metadata in ClassSchema(Of EEX) instead of writing rules
    ''' per property. Each field can get up to three rules, and priorities 0, 1 and 2 order them:
    ''' required text, then regex match, then lookup code.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' Schema field names must match property names exactly, because rules are attached under
        ' these names and rechecked when PropertyHasChanged reports the same name.
        For Each field As BusinessRules.ClassField In ClassSchema(Of EEX)._fieldList
            If field.Required Then
                ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.StringRequired, _
                    field.FieldName, 0)
            End If
            ' A missing or empty pattern adds no regex rule. Otherwise RegExMatch checks the
            ' property's value against the pattern.
            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.RegExMatch, _
                    New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
            ' Fields found in CATMAPInfoList get a rule requiring their value to be accepted by
            ' LKUInfoList.ContainsLiveCode.
            If CATMAPInfoList.ContainsCode(field.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            End If
        Next

        ' Base-class rules are added after the schema-driven ones.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Data Access & Factory Methods "
    ''' <summary>
    ''' Serializable so the key can travel through the data portal. It carries only the code; the
    ''' context code comes from the _DTB of the instance doing the work.
    ''' </summary>
    <Serializable()> _
       Private Class Criteria
        Public _emplCode As String = String.Empty
        Public Sub New(ByVal pEmplCode As String)
            _emplCode = pEmplCode
        End Sub

    End Class

    ''' <summary>
    ''' Before any database work, throws a localized ValidationException when nothing has changed or
    ''' when the object is not savable, for example because rules are broken. ApplyEdit commits
    ''' pending edits so they are included. The cache is invalidated before the base Save runs the
    ''' data portal, which returns a new instance; callers must keep the returned object.
    ''' </summary>
    Public Overrides Function Save() As EEX
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(
                    String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EEX")))

        ApplyEdit()
        EEXInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

#Region " Call by Factory "

    ''' <summary>
    ''' Produces a new, unsaved copy under another code. Clone copies every field, including _DTB,
    ''' and the trimmed ID replaces the key. MarkNew makes a later Save treat the copy as new, and
    ''' the rules are rechecked so the copy's broken-rule state reflects its own values.
    ''' </summary>
    Public Function CloneEEX(ByVal ID As String) As EEX
        Dim vCopy As EEX = MyBase.Clone
		' vcopy and vCopy are the same variable, because VB names are case-insensitive.
		vcopy._emplCode = ID.Trim 
        vCopy.MarkNew()
        vCopy.ValidationRules.CheckRules()
        vCopy.ApplyEdit()
        Return vCopy
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client. Creation needs no database, only the key and a first
    ''' rule check, so a new object starts with its broken rules already known.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _emplCode = criteria._emplCode
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads at most one row matching the context code and the key. If none exists, FetchObject is
    ''' skipped and the object keeps its default values.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cnn.Connection.CreateSQLCommand()
                With cm
                    ' The XML literal holds the SQL text, and Value yields it as a string.
                    .CommandText = <Script>SELECT * FROM velvatix_HR_EMPL_EXT WHERE DTB=@DTB AND EMPL_CODE=@EMPL_CODE</Script>.Value
                    ' If(_DTB, String.Empty) guarantees AddWithValue never receives Nothing for
                    ' the parameter value.
                    .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    .Parameters.AddWithValue("@EMPL_CODE", If(criteria._emplCode, String.Empty))
                End With

                ' SafeDataReader returns empty strings and zeros for NULL columns, so FetchObject
                ' needs no null checks.
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then FetchObject(dr)
                End Using
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Loads from a reader already positioned on a row and marks the object as existing, so a later
    ''' Save goes to DataPortal_Update.
    ''' </summary>
    Private Overloads Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Each value is read by column name, so column order in the result does not matter. TrimEnd
    ''' strips trailing blanks from stored text, so a padded "E7  " arrives as "E7".
    ''' </summary>
    Private Overloads Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        With dr
            _emplCode = .GetString("EMPL_CODE").TrimEnd()
            _empDesc0 = .GetString("EMP_DESC0").TrimEnd()
            _empDesc1 = .GetString("EMP_DESC1").TrimEnd()
            _empDesc2 = .GetString("EMP_DESC2").TrimEnd()
            _empDesc3 = .GetString("EMP_DESC3").TrimEnd()
            _empDesc4 = .GetString("EMP_DESC4").TrimEnd()
            _empDesc5 = .GetString("EMP_DESC5").TrimEnd()
            _empDesc6 = .GetString("EMP_DESC6").TrimEnd()
            _empDesc7 = .GetString("EMP_DESC7").TrimEnd()
            _empDesc8 = .GetString("EMP_DESC8").TrimEnd()
            _empDesc9 = .GetString("EMP_DESC9").TrimEnd()

            ' Date and period columns are read as integers and converted to decimal text for Text.
            ' A NULL column, read as 0, therefore arrives as "0".
            _empDate0.Text = CStr(.GetInt32("EMP_DATE0"))
            _empDate1.Text = CStr(.GetInt32("EMP_DATE1"))
            _empDate2.Text = CStr(.GetInt32("EMP_DATE2"))
            _empDate3.Text = CStr(.GetInt32("EMP_DATE3"))
            _empDate4.Text = CStr(.GetInt32("EMP_DATE4"))
            _empDate5.Text = CStr(.GetInt32("EMP_DATE5"))
            _empDate6.Text = CStr(.GetInt32("EMP_DATE6"))
            _empDate7.Text = CStr(.GetInt32("EMP_DATE7"))
            _empDate8.Text = CStr(.GetInt32("EMP_DATE8"))
            _empDate9.Text = CStr(.GetInt32("EMP_DATE9"))
            _empPeriod0.Text = CStr(.GetInt32("EMP_PERIOD0"))
            _empPeriod1.Text = CStr(.GetInt32("EMP_PERIOD1"))
            _empPeriod2.Text = CStr(.GetInt32("EMP_PERIOD2"))
            _empPeriod3.Text = CStr(.GetInt32("EMP_PERIOD3"))
            _empPeriod4.Text = CStr(.GetInt32("EMP_PERIOD4"))
            _empNote1 = .GetString("EMP_NOTE1").TrimEnd()
            _empNote2 = .GetString("EMP_NOTE2").TrimEnd()
            _empNote3 = .GetString("EMP_NOTE3").TrimEnd()
            _empNote4 = .GetString("EMP_NOTE4").TrimEnd()
            _empNote5 = .GetString("EMP_NOTE5").TrimEnd()

	End With
    End Sub

    ''' <summary>
    ''' Runs the stored procedure velvatix_EEX_InsertUpdate with every field as a parameter.
    ''' DataPortal_Update calls this too, so new and existing records take the same path.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cnn.Connection.CreateSQLCommand
                With cm
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "velvatix_EEX_InsertUpdate"
                    AddInsertParameters(cm)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parameter names must match the procedure's. Text values are trimmed at both ends, dates and
    ''' periods go through DBValue, and _DTB is sent as held.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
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

    ''' <summary>
    ''' Existing records are written with the same procedure and parameters as new ones, so adding a
    ''' stored column only needs AddInsertParameters and FetchObject.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deleting a loaded object reuses the criteria path with its own code, so both delete routes
    ''' run the same statement.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_emplCode))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        ' Removes every row with this context code and key. The affected-row count is not checked,
        ' so a missing row raises no error.
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cnn.Connection.CreateSQLCommand()
                With cm
                    .CommandText = <SqlText>DELETE velvatix_HR_EMPL_EXT WHERE DTB=@DTB AND EMPL_CODE=@EMPL_CODE</SqlText>.Value.Trim()
                    .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    .Parameters.AddWithValue("@EMPL_CODE", If(criteria._emplCode, String.Empty))
                End With
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after each data portal operation. Only when executing on the server does it invalidate
    ''' the EEXInfoList cache, which covers deletes such as DeleteEEX that never pass through Save,
    ''' as well as fetches and saves run there.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete( _
        ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            EEXInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#End Region

#Region " Funciones Shared Utiles "

    ''' <summary>
    ''' Answers from the EEXInfoList query list, not the table, so the result is only as current as
    ''' that list, which Save and the completion hook invalidate.
    ''' </summary>
    Public Shared Function Exists(ByVal  pEmplCode As String) As Boolean

        Return EEXInfoList.ContainsCode(pEmplCode, Nothing)

    End Function

    ''' <summary>
    ''' Shared, so it reads the context code from Context rather than _DTB. It counts matching rows
    ''' directly in the table, doubling each single quote inside the literals, so a code O'K is sent
    ''' as 'O''K'. A count above zero means the key is taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pEmplCode As String) As Boolean

        Dim sqlStr As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_EXT WHERE DTB='<%= Replace(Context.velvatixContext.CurrentBECode, "'", "''") %>' AND EMPL_CODE='<%= Replace(pEmplCode, "'", "''") %>'</SqlText>.Value.Trim()
        Return SQLCommander.GetScalarInteger(sqlStr, "") > 0

    End Function

#End Region

#Region " IGenPartObject Interface "

    ''' <summary>
    ''' Generic clone entry point that returns the unsaved copy built by CloneEEX.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

        Return CloneEEX(newId)

    End Function

    ''' <summary>
    ''' Generic fetch entry point; GetBO trims the id before fetching.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO

        Return GetBO(id)

    End Function
    ''' <summary>
    ''' Commands offered for this type are the shared standard reference set.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands

        Return velvatix.Helper.Action.StandardReferenceCommands()

    End Function

    ''' <summary>
    ''' Full type name; myName below passes the same text through Leaf for the short form.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName

        Return GetType(EEX).ToString

    End Function

    Public Function myName() As String Implements IGenPartObject.myName

        Return GetType(EEX).ToString.Leaf()

    End Function

    ''' <summary>
    ''' Supplies EEXInfoList as the list that generic screens query.
    ''' </summary>
    Public Function myQueryList() As Collections.IList Implements IGenPartObject.myQueryList

        Return EEXInfoList.GetEEXInfoList()

    End Function

    ''' <summary>
    ''' Builds the "|"-separated document-link keys: ten fixed prefixes joined to the code, followed
    ''' by any entries DocLinkCreator returns for this object. Union keeps the first occurrence of
    ''' each value in order, and null or blank entries are dropped. For code E7 the result starts
    ''' EMP#E7|CER#E7 and has EAH#E7 before any extra entries. With an empty code the fixed keys
    ''' become "EMP#" and so on, which are not blank and are kept.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Dim references As New List(Of String)
        references.Add("EMP#" & _emplCode)
        references.Add("CER#" & _emplCode)
        references.Add("EAS#" & _emplCode)
        references.Add("ECV#" & _emplCode)
        references.Add("EEV#" & _emplCode)
        references.Add("EHR#" & _emplCode)
        references.Add("ELC#" & _emplCode)
        references.Add("ESN#" & _emplCode)
        references.Add("INS#" & _emplCode)
        references.Add("EAH#" & _emplCode)

        ' Union enumerates userList, so Get_DOL_RefList must return a list rather than Nothing.
        Dim userList As List(Of String) = DocLinkCreator.Get_DOL_RefList(Me)
        Dim res = references.Union(userList).
                    Where(Function(itm) itm IsNot Nothing AndAlso itm.Trim <> "").
                    Distinct()
        Return String.Join("|", res.ToArray)
    End Function
    ''' <summary>
    ''' Reports the Leaf of EMP's type name as the transaction type, so links made from this object
    ''' are filed under EMP's type. String.Format with no arguments returns the text as given.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return String.Format(GetType(EMP).ToString.Leaf())
    End Function

#End Region

End Class
End Namespace
