' Keeps one set of HR label strings for the current business unit as a CSLA editable singleton,
' stored as one reference row with table code ZHL whose unit code fills both the database and key
' columns. Property setters turn Nothing into an empty string and mark the object dirty only on a
' real change, and Save requires that. Fetch decompresses the row's payload, parses it as XML and
' copies each attribute into the field of the same name. Insert and Update both rebuild that XML
' from every field and send it compressed through one stored procedure. NewHRLabels refuses to
' create a set when ExistsCommand finds a row for the unit.
Imports Csla
Imports System.Security.Permissions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.spcExtensions
Imports System.Collections.Generic
Imports Csla.Validation
Imports velvatix.BO.CRUD
Imports velvatix.BO.REFCRUD
Imports System.Xml.Linq

Namespace HR

''' <summary>
''' Serializable lets the data portal carry the object across a process boundary, and every private
''' field goes with it, including the unit code and the last XML text. GetIdValue returns a
''' constant, so CSLA gives every instance the same identity whatever its unit.
''' </summary>
<Serializable()> _
Public Class HRLAB
    Inherits BusinessBase(Of HRLAB)
    Implements IGenPartObject, IComparable

    ''' <summary>
    ''' Table code stored in VELVATIX_TB. The same constant filters DataPortal_Fetch, is written by
    ''' DataPortal_Insert and filters ExistsCommand. Changing it in one place only would stop the
    ''' class from seeing rows saved under the old value.
    ''' </summary>
    Public Const ZHL = "ZHL"

#Region "Refernce"
    ''' <summary>
    ''' Unit code set in the constructor. DataPortal_Insert writes it as both the database code and
    ''' the key, and DataPortal_Fetch matches a row only when both columns hold it.
    ''' </summary>
    Private _DTB As String = String.Empty
#End Region
#Region "HRLabels Fields"
    ''' <summary>
    ''' Every label field starts as String.Empty rather than Nothing. The setters and Fetch keep it
    ''' non-null, and DataPortal_Insert calls Trim on each field with no null check, so a field
    ''' holding Nothing would make the save throw.
    ''' </summary>
    Private _cerExtDesc0 As String = String.Empty
    Private _cerExtDesc1 As String = String.Empty
    Private _cerExtDesc2 As String = String.Empty
    Private _cerExtDesc3 As String = String.Empty
    Private _cerExtDesc4 As String = String.Empty
    Private _cerExtDesc5 As String = String.Empty
    Private _cerExtDesc6 As String = String.Empty
    Private _cerExtDesc7 As String = String.Empty
    Private _cerExtDesc8 As String = String.Empty
    Private _cerExtDesc9 As String = String.Empty
    ''' <summary>
    ''' Insurance description, value and date slots are numbered 1 to 5, unlike the certificate and
    ''' contact groups, which run 0 to 9. All are plain strings, so no parsing happens when they are
    ''' set or saved.
    ''' </summary>
    Private _insExtDesc1 As String = String.Empty
    Private _insExtDesc2 As String = String.Empty
    Private _insExtDesc3 As String = String.Empty
    Private _insExtDesc4 As String = String.Empty
    Private _insExtDesc5 As String = String.Empty
    Private _insExtValue1 As String = String.Empty
    Private _insExtValue2 As String = String.Empty
    Private _insExtValue3 As String = String.Empty
    Private _insExtValue4 As String = String.Empty
    Private _insExtValue5 As String = String.Empty
    Private _insExtDate1 As String = String.Empty
    Private _insExtDate2 As String = String.Empty
    Private _insExtDate3 As String = String.Empty
    Private _insExtDate4 As String = String.Empty
    Private _insExtDate5 As String = String.Empty
    ''' <summary>
    ''' Contact value slots, numbered 0 to 9 and stored under attributes with the same names as
    ''' these fields.
    ''' </summary>
    Private _ctrValue0 As String = String.Empty
    Private _ctrValue1 As String = String.Empty
    Private _ctrValue2 As String = String.Empty
    Private _ctrValue3 As String = String.Empty
    Private _ctrValue4 As String = String.Empty
    Private _ctrValue5 As String = String.Empty
    Private _ctrValue6 As String = String.Empty
    Private _ctrValue7 As String = String.Empty
    Private _ctrValue8 As String = String.Empty
    Private _ctrValue9 As String = String.Empty
    Private _ctrExtDesc0 As String = String.Empty
    Private _ctrExtDesc1 As String = String.Empty
    Private _ctrExtDesc2 As String = String.Empty
    Private _ctrExtDesc3 As String = String.Empty
    Private _ctrExtDesc4 As String = String.Empty
    Private _ctrExtDesc5 As String = String.Empty
    Private _ctrExtDesc6 As String = String.Empty
    Private _ctrExtDesc7 As String = String.Empty
    Private _ctrExtDesc8 As String = String.Empty
    Private _ctrExtDesc9 As String = String.Empty
    ''' <summary>
    ''' Thirty payroll slots with two-digit, zero-padded numbers. The padding is part of each XML
    ''' attribute name, so code that builds a name from a slot number must pad it: slot 7 is
    ''' "_eprValue07", not "_eprValue7".
    ''' </summary>
    Private _eprValue01 As String = String.Empty
    Private _eprValue02 As String = String.Empty
    Private _eprValue03 As String = String.Empty
    Private _eprValue04 As String = String.Empty
    Private _eprValue05 As String = String.Empty
    Private _eprValue06 As String = String.Empty
    Private _eprValue07 As String = String.Empty
    Private _eprValue08 As String = String.Empty
    Private _eprValue09 As String = String.Empty
    Private _eprValue10 As String = String.Empty
    Private _eprValue11 As String = String.Empty
    Private _eprValue12 As String = String.Empty
    Private _eprValue13 As String = String.Empty
    Private _eprValue14 As String = String.Empty
    Private _eprValue15 As String = String.Empty
    Private _eprValue16 As String = String.Empty
    Private _eprValue17 As String = String.Empty
    Private _eprValue18 As String = String.Empty
    Private _eprValue19 As String = String.Empty
    Private _eprValue20 As String = String.Empty
    Private _eprValue21 As String = String.Empty
    Private _eprValue22 As String = String.Empty
    Private _eprValue23 As String = String.Empty
    Private _eprValue24 As String = String.Empty
    Private _eprValue25 As String = String.Empty
    Private _eprValue26 As String = String.Empty
    Private _eprValue27 As String = String.Empty
    Private _eprValue28 As String = String.Empty
    Private _eprValue29 As String = String.Empty
    Private _eprValue30 As String = String.Empty
    ''' <summary>
    ''' Employment date slots are text like the insurance dates, so whatever format a caller
    ''' supplies is stored and read back unchanged apart from trimming.
    ''' </summary>
    Private _eprExtDate1 As String = String.Empty
    Private _eprExtDate2 As String = String.Empty
    Private _eprExtDate3 As String = String.Empty
    Private _eprExtDate4 As String = String.Empty
    Private _eprExtDate5 As String = String.Empty
    Private _eprExtDesc1 As String = String.Empty
    Private _eprExtDesc2 As String = String.Empty
    Private _eprExtDesc3 As String = String.Empty
    Private _eprExtDesc4 As String = String.Empty
    Private _eprExtDesc5 As String = String.Empty
    ''' <summary>
    ''' Termination comment slots, numbered 1 to 5 and persisted like the other labels.
    ''' </summary>
    Private _tshValue1 As String = String.Empty
    Private _tshValue2 As String = String.Empty
    Private _tshValue3 As String = String.Empty
    Private _tshValue4 As String = String.Empty
    Private _tshValue5 As String = String.Empty
    ''' <summary>
    ''' The field spelling differs from its property, RecruitmentAdmin. Storage uses the field
    ''' spelling as the attribute name "_recruimentAdmin", while change notification uses the
    ''' property spelling. Renaming either side separately breaks either reading stored rows or
    ''' bindings.
    ''' </summary>
    Private _recruimentAdmin As String = String.Empty
    ''' <summary>
    ''' Recruitment description slots run only 1 to 4 and, like the certificate and contact
    ''' descriptions, their setters check write authorization.
    ''' </summary>
    Private _rcrExtDesc1 As String = String.Empty
    Private _rcrExtDesc2 As String = String.Empty
    Private _rcrExtDesc3 As String = String.Empty
    Private _rcrExtDesc4 As String = String.Empty

#End Region
#Region "Properties"

    ''' <summary>
    ''' Certificate Extra Description Value0
    ''' </summary>
    Public Property CerExtDesc0() As String
        Get
            ' Returns the in-memory field, so an unset label reads as String.Empty. Before a save
            ' it shows text exactly as set, and after GetLBL it shows the trimmed stored text.
            Return _cerExtDesc0
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws a SecurityException when the authorization rules
            ' deny writing this property, before anything changes. Only the CerExtDesc, CtrExtDesc
            ' and RcrExtDesc setters make this check.
            CanWriteProperty("CerExtDesc0", True)
            ' Turning Nothing into String.Empty keeps the Equals call below off a null reference.
            ' It also makes clearing a label with Nothing behave the same as clearing it with "".
            If value Is Nothing Then value = String.Empty
            ' String.Equals here is ordinal and case-sensitive. Setting "Permit" over "Permit"
            ' does nothing, but "permit" over "Permit" stores the new text and marks the object
            ' dirty.
            If Not _cerExtDesc0.Equals(value) Then
                _cerExtDesc0 = value
                ' PropertyHasChanged marks the object dirty, reruns the validation rules for this
                ' property name and raises change notification. The string must match the property
                ' name exactly, or bindings and rules keyed on the name miss the change.
                PropertyHasChanged("CerExtDesc0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value1
    ''' </summary>
    Public Property CerExtDesc1() As String
        Get
            Return _cerExtDesc1
        End Get
        Set(ByVal value As String)
            ' Authorization is checked under "CerExtDesc1". A rule registered under another name,
            ' such as "CerExtDesc0", does not cover this setter.
            CanWriteProperty("CerExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc1.Equals(value) Then
                _cerExtDesc1 = value
                PropertyHasChanged("CerExtDesc1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value2
    ''' </summary>
    Public Property CerExtDesc2() As String
        Get
            Return _cerExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            ' Example: the current value is "Expiry" and the new value is Nothing. The value
            ' becomes "", Equals fails, the field is cleared and the object turns dirty.
            If Not _cerExtDesc2.Equals(value) Then
                _cerExtDesc2 = value
                PropertyHasChanged("CerExtDesc2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value3
    ''' </summary>
    Public Property CerExtDesc3() As String
        Get
            Return _cerExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            ' Example: "First Aid" over "First Aid " differs only by a trailing space. It counts
            ' as a change even though both strings are saved as "First Aid".
            If Not _cerExtDesc3.Equals(value) Then
                _cerExtDesc3 = value
                PropertyHasChanged("CerExtDesc3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value4
    ''' </summary>
    Public Property CerExtDesc4() As String
        Get
            ' After a fetch this holds the trimmed attribute value. If the payload lacked
            ' _cerExtDesc4, it is String.Empty.
            Return _cerExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc4.Equals(value) Then
                _cerExtDesc4 = value
                PropertyHasChanged("CerExtDesc4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value5
    ''' </summary>
    Public Property CerExtDesc5() As String
        Get
            Return _cerExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc5.Equals(value) Then
                ' Stored with no trimming. Trimming happens only when DataPortal_Insert builds the
                ' XML and when DataPortal_Fetch reads it.
                _cerExtDesc5 = value
                PropertyHasChanged("CerExtDesc5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value6
    ''' </summary>
    Public Property CerExtDesc6() As String
        Get
            Return _cerExtDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc6.Equals(value) Then
                _cerExtDesc6 = value
                ' Raised only after the field holds the new text, so a PropertyChanged handler
                ' reading CerExtDesc6 sees the updated value.
                PropertyHasChanged("CerExtDesc6")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value7
    ''' </summary>
    Public Property CerExtDesc7() As String
        Get
            Return _cerExtDesc7
        End Get
        Set(ByVal value As String)
            ' When this check throws, the field and dirty state stay untouched, because it runs
            ' before the null handling and the comparison.
            CanWriteProperty("CerExtDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc7.Equals(value) Then
                _cerExtDesc7 = value
                PropertyHasChanged("CerExtDesc7")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value8
    ''' </summary>
    Public Property CerExtDesc8() As String
        Get
            ' Persisted as attribute _cerExtDesc8 of the dt element, which DataPortal_Fetch reads
            ' back by the same name.
            Return _cerExtDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc8.Equals(value) Then
                _cerExtDesc8 = value
                PropertyHasChanged("CerExtDesc8")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Certificate Extra Description Value9
    ''' </summary>
    Public Property CerExtDesc9() As String
        Get
            Return _cerExtDesc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc9.Equals(value) Then
                _cerExtDesc9 = value
                ' Last of the ten certificate slots, numbered 0 to 9. The insurance and employment
                ' groups start at 1 instead.
                PropertyHasChanged("CerExtDesc9")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Insurance Extra Description Value1
    ''' </summary>
    Public Property InsExtDesc1() As String
        Get
            Return _insExtDesc1
        End Get
        Set(ByVal value As String)
            ' No CanWriteProperty call comes first here. The insurance, contact value, payroll,
            ' termination and RecruitmentAdmin setters change state for any caller that reaches
            ' them.
            If value Is Nothing Then value = String.Empty
            If Not _insExtDesc1.Equals(value) Then
                _insExtDesc1 = value
                PropertyHasChanged("InsExtDesc1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Description Value2
    ''' </summary>
    Public Property InsExtDesc2() As String
        Get
            Return _insExtDesc2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Example: "Dental " over "" is a change and marks the object dirty. It is saved as
            ' "Dental", and after a later fetch the property returns "Dental".
            If Not _insExtDesc2.Equals(value) Then
                _insExtDesc2 = value
                PropertyHasChanged("InsExtDesc2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Description Value3
    ''' </summary>
    Public Property InsExtDesc3() As String
        Get
            ' Returns String.Empty when the stored payload had no _insExtDesc3 attribute, since
            ' Fetch falls back to String.Empty for a missing attribute.
            Return _insExtDesc3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDesc3.Equals(value) Then
                _insExtDesc3 = value
                PropertyHasChanged("InsExtDesc3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Description Value4
    ''' </summary>
    Public Property InsExtDesc4() As String
        Get
            Return _insExtDesc4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDesc4.Equals(value) Then
                _insExtDesc4 = value
                ' Notification uses the property name "InsExtDesc4", while storage uses
                ' "_insExtDesc4" with a leading underscore. The two names live in separate places
                ' and must each stay consistent there.
                PropertyHasChanged("InsExtDesc4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Insurance Extra Description Value5
    ''' </summary>
    Public Property InsExtDesc5() As String
        Get
            Return _insExtDesc5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDesc5.Equals(value) Then
                _insExtDesc5 = value
                PropertyHasChanged("InsExtDesc5")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Insurance Extra Value1
    ''' </summary>
    Public Property InsExtValue1() As String
        Get
            Return _insExtValue1
        End Get
        Set(ByVal value As String)
            ' A value slot typed as String. The setter stores "12,50" or "12.50" verbatim without
            ' parsing.
            If value Is Nothing Then value = String.Empty
            If Not _insExtValue1.Equals(value) Then
                _insExtValue1 = value
                PropertyHasChanged("InsExtValue1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Value2
    ''' </summary>
    Public Property InsExtValue2() As String
        Get
            Return _insExtValue2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtValue2.Equals(value) Then
                _insExtValue2 = value
                PropertyHasChanged("InsExtValue2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Value3
    ''' </summary>
    Public Property InsExtValue3() As String
        Get
            Return _insExtValue3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' The comparison is on characters, not on numeric meaning: "5" over "5.0" counts as a
            ' change and marks the object dirty.
            If Not _insExtValue3.Equals(value) Then
                _insExtValue3 = value
                PropertyHasChanged("InsExtValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Value4
    ''' </summary>
    Public Property InsExtValue4() As String
        Get
            Return _insExtValue4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtValue4.Equals(value) Then
                _insExtValue4 = value
                PropertyHasChanged("InsExtValue4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Insurance Extra Value5
    ''' </summary>
    Public Property InsExtValue5() As String
        Get
            Return _insExtValue5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtValue5.Equals(value) Then
                _insExtValue5 = value
                ' Like every setter here, assigning the same text twice raises notification only
                ' once, on the first assignment.
                PropertyHasChanged("InsExtValue5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Date1
    ''' </summary>
    Public Property InsExtDate1() As String
        Get
            Return _insExtDate1
        End Get
        Set(ByVal value As String)
            ' Date slot kept as text. The setter does no conversion, so the exact characters
            ' supplied are what gets stored.
            If value Is Nothing Then value = String.Empty
            If Not _insExtDate1.Equals(value) Then
                _insExtDate1 = value
                PropertyHasChanged("InsExtDate1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Date2
    ''' </summary>
    Public Property InsExtDate2() As String
        Get
            Return _insExtDate2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDate2.Equals(value) Then
                _insExtDate2 = value
                PropertyHasChanged("InsExtDate2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Date3
    ''' </summary>
    Public Property InsExtDate3() As String
        Get
            Return _insExtDate3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Example: "1" over "01" is a change, because the comparison works on characters, not
            ' on any date meaning.
            If Not _insExtDate3.Equals(value) Then
                _insExtDate3 = value
                PropertyHasChanged("InsExtDate3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Insurance Extra Date4
    ''' </summary>
    Public Property InsExtDate4() As String
        Get
            Return _insExtDate4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDate4.Equals(value) Then
                _insExtDate4 = value
                PropertyHasChanged("InsExtDate4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Insurance Extra Date5
    ''' </summary>
    Public Property InsExtDate5() As String
        Get
            Return _insExtDate5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _insExtDate5.Equals(value) Then
                _insExtDate5 = value
                PropertyHasChanged("InsExtDate5")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Contact Value0
    ''' </summary>
    Public Property CtrValue0() As String
        Get
            Return _ctrValue0
        End Get
        Set(ByVal value As String)
            ' Contact value slots have no write authorization check, unlike the contact
            ' description slots further down.
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue0.Equals(value) Then
                _ctrValue0 = value
                PropertyHasChanged("CtrValue0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value1
    ''' </summary>
    Public Property CtrValue1() As String
        Get
            Return _ctrValue1
        End Get
        Set(ByVal value As String)
            ' Example: Nothing over "" becomes "". Equals is then true, nothing changes and no
            ' notification is raised.
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue1.Equals(value) Then
                _ctrValue1 = value
                PropertyHasChanged("CtrValue1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value2
    ''' </summary>
    Public Property CtrValue2() As String
        Get
            Return _ctrValue2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue2.Equals(value) Then
                _ctrValue2 = value
                PropertyHasChanged("CtrValue2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value3
    ''' </summary>
    Public Property CtrValue3() As String
        Get
            Return _ctrValue3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue3.Equals(value) Then
                _ctrValue3 = value
                PropertyHasChanged("CtrValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value4
    ''' </summary>
    Public Property CtrValue4() As String
        Get
            Return _ctrValue4
        End Get
        Set(ByVal value As String)
            ' Saved together with every other label, because DataPortal_Insert always writes the
            ' whole set, never one field alone.
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue4.Equals(value) Then
                _ctrValue4 = value
                PropertyHasChanged("CtrValue4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Contact Value5
    ''' </summary>
    Public Property CtrValue5() As String
        Get
            Return _ctrValue5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue5.Equals(value) Then
                _ctrValue5 = value
                PropertyHasChanged("CtrValue5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value6
    ''' </summary>
    Public Property CtrValue6() As String
        Get
            Return _ctrValue6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue6.Equals(value) Then
                _ctrValue6 = value
                PropertyHasChanged("CtrValue6")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value7
    ''' </summary>
    Public Property CtrValue7() As String
        Get
            Return _ctrValue7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue7.Equals(value) Then
                _ctrValue7 = value
                PropertyHasChanged("CtrValue7")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Value8
    ''' </summary>
    Public Property CtrValue8() As String
        Get
            Return _ctrValue8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue8.Equals(value) Then
                _ctrValue8 = value
                PropertyHasChanged("CtrValue8")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Contact Value9
    ''' </summary>
    Public Property CtrValue9() As String
        Get
            Return _ctrValue9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _ctrValue9.Equals(value) Then
                _ctrValue9 = value
                ' Notification name "CtrValue9" matches the property; the storage attribute is
                ' "_ctrValue9".
                PropertyHasChanged("CtrValue9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description0
    ''' </summary>
    Public Property CtrExtDesc0() As String
        Get
            Return _ctrExtDesc0
        End Get
        Set(ByVal value As String)
            ' Authorization is checked under "CtrExtDesc0". If it is denied, a SecurityException
            ' reaches the caller before the field changes.
            CanWriteProperty("CtrExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc0.Equals(value) Then
                _ctrExtDesc0 = value
                PropertyHasChanged("CtrExtDesc0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description1
    ''' </summary>
    Public Property CtrExtDesc1() As String
        Get
            Return _ctrExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc1.Equals(value) Then
                _ctrExtDesc1 = value
                PropertyHasChanged("CtrExtDesc1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description2
    ''' </summary>
    Public Property CtrExtDesc2() As String
        Get
            Return _ctrExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc2.Equals(value) Then
                _ctrExtDesc2 = value
                PropertyHasChanged("CtrExtDesc2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description3
    ''' </summary>
    Public Property CtrExtDesc3() As String
        Get
            Return _ctrExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc3.Equals(value) Then
                _ctrExtDesc3 = value
                PropertyHasChanged("CtrExtDesc3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description4
    ''' </summary>
    Public Property CtrExtDesc4() As String
        Get
            Return _ctrExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc4", True)
            ' Example: "  Mobile" over "Mobile" passes authorization and the comparison, marks the
            ' object dirty, and is saved as "Mobile".
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc4.Equals(value) Then
                _ctrExtDesc4 = value
                PropertyHasChanged("CtrExtDesc4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description5
    ''' </summary>
    Public Property CtrExtDesc5() As String
        Get
            Return _ctrExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc5.Equals(value) Then
                _ctrExtDesc5 = value
                PropertyHasChanged("CtrExtDesc5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contact Extra Description6
    ''' </summary>
    Public Property CtrExtDesc6() As String
        Get
            Return _ctrExtDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc6.Equals(value) Then
                _ctrExtDesc6 = value
                PropertyHasChanged("CtrExtDesc6")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Contact Extra Description7
    ''' </summary>
    Public Property CtrExtDesc7() As String
        Get
            Return _ctrExtDesc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc7.Equals(value) Then
                _ctrExtDesc7 = value
                PropertyHasChanged("CtrExtDesc7")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Contact Extra Description8
    ''' </summary>
    Public Property CtrExtDesc8() As String
        Get
            Return _ctrExtDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CtrExtDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc8.Equals(value) Then
                _ctrExtDesc8 = value
                PropertyHasChanged("CtrExtDesc8")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Contact Extra Description9
    ''' </summary>
    Public Property CtrExtDesc9() As String
        Get
            Return _ctrExtDesc9
        End Get
        Set(ByVal value As String)
            ' Last contact description slot. Like the others in its group, it is checked for write
            ' permission under its own property name.
            CanWriteProperty("CtrExtDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrExtDesc9.Equals(value) Then
                _ctrExtDesc9 = value
                PropertyHasChanged("CtrExtDesc9")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Employment Agreement payroll work Value01
    ''' </summary>
    Public Property EprValue01() As String
        Get
            Return _eprValue01
        End Get
        Set(ByVal value As String)
            ' Example: setting "Overtime" here marks the object dirty. Save then writes it as
            ' attribute _eprValue01 along with every other label in one payload.
            If value Is Nothing Then value = String.Empty
            If Not _eprValue01.Equals(value) Then
                _eprValue01 = value
                PropertyHasChanged("EprValue01")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value02
    ''' </summary>
    Public Property EprValue02() As String
        Get
            Return _eprValue02
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue02.Equals(value) Then
                _eprValue02 = value
                PropertyHasChanged("EprValue02")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value03
    ''' </summary>
    Public Property EprValue03() As String
        Get
            Return _eprValue03
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue03.Equals(value) Then
                _eprValue03 = value
                PropertyHasChanged("EprValue03")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value04
    ''' </summary>
    Public Property EprValue04() As String
        Get
            Return _eprValue04
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue04.Equals(value) Then
                _eprValue04 = value
                PropertyHasChanged("EprValue04")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value05
    ''' </summary>
    Public Property EprValue05() As String
        Get
            Return _eprValue05
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue05.Equals(value) Then
                _eprValue05 = value
                PropertyHasChanged("EprValue05")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value06
    ''' </summary>
    Public Property EprValue06() As String
        Get
            Return _eprValue06
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue06.Equals(value) Then
                _eprValue06 = value
                PropertyHasChanged("EprValue06")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value07
    ''' </summary>
    Public Property EprValue07() As String
        Get
            Return _eprValue07
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue07.Equals(value) Then
                _eprValue07 = value
                PropertyHasChanged("EprValue07")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value08
    ''' </summary>
    Public Property EprValue08() As String
        Get
            Return _eprValue08
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue08.Equals(value) Then
                _eprValue08 = value
                PropertyHasChanged("EprValue08")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value09
    ''' </summary>
    Public Property EprValue09() As String
        Get
            Return _eprValue09
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue09.Equals(value) Then
                _eprValue09 = value
                PropertyHasChanged("EprValue09")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value10
    ''' </summary>
    Public Property EprValue10() As String
        Get
            Return _eprValue10
        End Get
        Set(ByVal value As String)
            ' From here on the two digits carry no leading zero. The property, field, attribute
            ' and notification name all end in "10".
            If value Is Nothing Then value = String.Empty
            If Not _eprValue10.Equals(value) Then
                _eprValue10 = value
                PropertyHasChanged("EprValue10")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value11
    ''' </summary>
    Public Property EprValue11() As String
        Get
            Return _eprValue11
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue11.Equals(value) Then
                _eprValue11 = value
                PropertyHasChanged("EprValue11")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value12
    ''' </summary>
    Public Property EprValue12() As String
        Get
            Return _eprValue12
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            ' Text is stored as given. Any meaning given to payroll slot 12 lies with the callers,
            ' not with this setter.
            If Not _eprValue12.Equals(value) Then
                _eprValue12 = value
                PropertyHasChanged("EprValue12")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value13
    ''' </summary>
    Public Property EprValue13() As String
        Get
            Return _eprValue13
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue13.Equals(value) Then
                _eprValue13 = value
                PropertyHasChanged("EprValue13")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value14
    ''' </summary>
    Public Property EprValue14() As String
        Get
            Return _eprValue14
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue14.Equals(value) Then
                _eprValue14 = value
                PropertyHasChanged("EprValue14")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value15
    ''' </summary>
    Public Property EprValue15() As String
        Get
            Return _eprValue15
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue15.Equals(value) Then
                _eprValue15 = value
                PropertyHasChanged("EprValue15")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value16
    ''' </summary>
    Public Property EprValue16() As String
        Get
            Return _eprValue16
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue16.Equals(value) Then
                _eprValue16 = value
                PropertyHasChanged("EprValue16")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value17
    ''' </summary>
    Public Property EprValue17() As String
        Get
            Return _eprValue17
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue17.Equals(value) Then
                _eprValue17 = value
                PropertyHasChanged("EprValue17")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value18
    ''' </summary>
    Public Property EprValue18() As String
        Get
            Return _eprValue18
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue18.Equals(value) Then
                _eprValue18 = value
                PropertyHasChanged("EprValue18")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value19
    ''' </summary>
    Public Property EprValue19() As String
        Get
            Return _eprValue19
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue19.Equals(value) Then
                _eprValue19 = value
                PropertyHasChanged("EprValue19")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value20
    ''' </summary>
    Public Property EprValue20() As String
        Get
            Return _eprValue20
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue20.Equals(value) Then
                _eprValue20 = value
                PropertyHasChanged("EprValue20")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value21
    ''' </summary>
    Public Property EprValue21() As String
        Get
            Return _eprValue21
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue21.Equals(value) Then
                _eprValue21 = value
                PropertyHasChanged("EprValue21")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value22
    ''' </summary>
    Public Property EprValue22() As String
        Get
            Return _eprValue22
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue22.Equals(value) Then
                _eprValue22 = value
                PropertyHasChanged("EprValue22")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value23
    ''' </summary>
    Public Property EprValue23() As String
        Get
            Return _eprValue23
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue23.Equals(value) Then
                _eprValue23 = value
                PropertyHasChanged("EprValue23")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value24
    ''' </summary>
    Public Property EprValue24() As String
        Get
            Return _eprValue24
        End Get
        Set(ByVal value As String)
            ' The comparison and the dirty marking work the same as in the certificate setters,
            ' but without the authorization step.
            If value Is Nothing Then value = String.Empty
            If Not _eprValue24.Equals(value) Then
                _eprValue24 = value
                PropertyHasChanged("EprValue24")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value25
    ''' </summary>
    Public Property EprValue25() As String
        Get
            Return _eprValue25
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue25.Equals(value) Then
                _eprValue25 = value
                PropertyHasChanged("EprValue25")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value26
    ''' </summary>
    Public Property EprValue26() As String
        Get
            Return _eprValue26
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue26.Equals(value) Then
                _eprValue26 = value
                PropertyHasChanged("EprValue26")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value27
    ''' </summary>
    Public Property EprValue27() As String
        Get
            Return _eprValue27
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue27.Equals(value) Then
                _eprValue27 = value
                PropertyHasChanged("EprValue27")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value28
    ''' </summary>
    Public Property EprValue28() As String
        Get
            Return _eprValue28
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue28.Equals(value) Then
                _eprValue28 = value
                PropertyHasChanged("EprValue28")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement payroll work Value29
    ''' </summary>
    Public Property EprValue29() As String
        Get
            Return _eprValue29
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprValue29.Equals(value) Then
                _eprValue29 = value
                PropertyHasChanged("EprValue29")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement payroll work Value30
    ''' </summary>
    Public Property EprValue30() As String
        Get
            Return _eprValue30
        End Get
        Set(ByVal value As String)
            ' Highest payroll slot. Adding a 31st would take a new field, a property, a read in
            ' DataPortal_Fetch and an attribute in the DataPortal_Insert literal, or the value
            ' would not survive a round trip.
            If value Is Nothing Then value = String.Empty
            If Not _eprValue30.Equals(value) Then
                _eprValue30 = value
                PropertyHasChanged("EprValue30")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Employment Agreement Extra Date1
    ''' </summary>
    Public Property EprExtDate1() As String
        Get
            Return _eprExtDate1
        End Get
        Set(ByVal value As String)
            ' Employment date slot. Any text is accepted and compared by characters, so a
            ' reformatted but equivalent date still counts as a change.
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDate1.Equals(value) Then
                _eprExtDate1 = value
                PropertyHasChanged("EprExtDate1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement Extra Date2
    ''' </summary>
    Public Property EprExtDate2() As String
        Get
            Return _eprExtDate2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDate2.Equals(value) Then
                _eprExtDate2 = value
                PropertyHasChanged("EprExtDate2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Date3
    ''' </summary>
    Public Property EprExtDate3() As String
        Get
            Return _eprExtDate3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDate3.Equals(value) Then
                _eprExtDate3 = value
                PropertyHasChanged("EprExtDate3")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Date4
    ''' </summary>
    Public Property EprExtDate4() As String
        Get
            Return _eprExtDate4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDate4.Equals(value) Then
                _eprExtDate4 = value
                PropertyHasChanged("EprExtDate4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Date5
    ''' </summary>
    Public Property EprExtDate5() As String
        Get
            Return _eprExtDate5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDate5.Equals(value) Then
                _eprExtDate5 = value
                PropertyHasChanged("EprExtDate5")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Employment Agreement Extra Description1
    ''' </summary>
    Public Property EprExtDesc1() As String
        Get
            Return _eprExtDesc1
        End Get
        Set(ByVal value As String)
            ' Employment description slots are read near the end of DataPortal_Fetch. Lookup is by
            ' attribute name, so that order does not have to match the order in the Insert
            ' literal.
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDesc1.Equals(value) Then
                _eprExtDesc1 = value
                PropertyHasChanged("EprExtDesc1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Employment Agreement Extra Description2
    ''' </summary>
    Public Property EprExtDesc2() As String
        Get
            Return _eprExtDesc2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDesc2.Equals(value) Then
                _eprExtDesc2 = value
                PropertyHasChanged("EprExtDesc2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Description3
    ''' </summary>
    Public Property EprExtDesc3() As String
        Get
            Return _eprExtDesc3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDesc3.Equals(value) Then
                _eprExtDesc3 = value
                PropertyHasChanged("EprExtDesc3")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Description4
    ''' </summary>
    Public Property EprExtDesc4() As String
        Get
            Return _eprExtDesc4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDesc4.Equals(value) Then
                _eprExtDesc4 = value
                PropertyHasChanged("EprExtDesc4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Employment Agreement Extra Description5
    ''' </summary>
    Public Property EprExtDesc5() As String
        Get
            Return _eprExtDesc5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _eprExtDesc5.Equals(value) Then
                _eprExtDesc5 = value
                PropertyHasChanged("EprExtDesc5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Termination Comments Value1
    ''' </summary>
    Public Property TshValue1() As String
        Get
            Return _tshValue1
        End Get
        Set(ByVal value As String)
            ' Termination comments are stored as attribute text. XML escaping in the Insert
            ' literal lets characters such as & and < round-trip unchanged.
            If value Is Nothing Then value = String.Empty
            If Not _tshValue1.Equals(value) Then
                _tshValue1 = value
                PropertyHasChanged("TshValue1")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Termination Comments Value2
    ''' </summary>
    Public Property TshValue2() As String
        Get
            Return _tshValue2
        End Get
        Set(ByVal value As String)
            ' Leading and trailing spaces in a comment are lost on save, because both writing and
            ' reading trim the value.
            If value Is Nothing Then value = String.Empty
            If Not _tshValue2.Equals(value) Then
                _tshValue2 = value
                PropertyHasChanged("TshValue2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Termination Comments Value3
    ''' </summary>
    Public Property TshValue3() As String
        Get
            Return _tshValue3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _tshValue3.Equals(value) Then
                _tshValue3 = value
                PropertyHasChanged("TshValue3")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Termination Comments Value4
    ''' </summary>
    Public Property TshValue4() As String
        Get
            Return _tshValue4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _tshValue4.Equals(value) Then
                _tshValue4 = value
                PropertyHasChanged("TshValue4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Termination Comments Value5
    ''' </summary>
    Public Property TshValue5() As String
        Get
            Return _tshValue5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _tshValue5.Equals(value) Then
                _tshValue5 = value
                PropertyHasChanged("TshValue5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Recruitment Admin recruimentAdmin
    ''' </summary>
    Public Property RecruitmentAdmin() As String
        Get
            Return _recruimentAdmin
        End Get
        Set(ByVal value As String)
            ' The property is spelled RecruitmentAdmin but writes the field _recruimentAdmin,
            ' which is also the stored attribute name.
            If value Is Nothing Then value = String.Empty
            If Not _recruimentAdmin.Equals(value) Then
                _recruimentAdmin = value
                ' Notification uses the property spelling "RecruitmentAdmin", so bindings on that
                ' name see the change.
                PropertyHasChanged("RecruitmentAdmin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Recruitment Admin Extra Value1
    ''' </summary>
    Public Property RcrExtDesc1() As String
        Get
            Return _rcrExtDesc1
        End Get
        Set(ByVal value As String)
            ' Write authorization is checked under "RcrExtDesc1". A denial throws before the null
            ' handling and comparison run.
            CanWriteProperty("RcrExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _rcrExtDesc1.Equals(value) Then
                _rcrExtDesc1 = value
                PropertyHasChanged("RcrExtDesc1")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Recruitment Admin Extra Value2
    ''' </summary>
    Public Property RcrExtDesc2() As String
        Get
            Return _rcrExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RcrExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _rcrExtDesc2.Equals(value) Then
                _rcrExtDesc2 = value
                PropertyHasChanged("RcrExtDesc2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Recruitment Admin Extra Value3
    ''' </summary>
    Public Property RcrExtDesc3() As String
        Get
            Return _rcrExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RcrExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _rcrExtDesc3.Equals(value) Then
                _rcrExtDesc3 = value
                PropertyHasChanged("RcrExtDesc3")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Recruitment Admin Extra Value4
    ''' </summary>
    Public Property RcrExtDesc4() As String
        Get
            Return _rcrExtDesc4
        End Get
        Set(ByVal value As String)
            ' Highest recruitment slot. The group runs 1 to 4, and the Insert literal and Fetch
            ' list the same four attributes.
            CanWriteProperty("RcrExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _rcrExtDesc4.Equals(value) Then
                _rcrExtDesc4 = value
                PropertyHasChanged("RcrExtDesc4")
            End If
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Holds XML text: Fetch stores the row's payload here and replaces it with the decompressed
    ''' text before parsing, and Insert stores the built XML here before compressing it.
    ''' </summary>
    Private _data As String = String.Empty

    ''' <summary>
    ''' Always the constant "HRLAB", whichever unit the object belongs to. CSLA uses this value as
    ''' the object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("HRLAB")
    End Function

    ''' <summary>
    ''' Returns 0 for every argument, so sorting a list of these objects treats all of them as
    ''' equal. IDObject.ToString throws a NullReferenceException when IDObject is Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim idText As String = IDObject.ToString
        Return 0
    End Function

    ''' <summary>
    ''' Private, so other code must go through the shared factories. The data portal builds
    ''' instances by reflection.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        ' For a save, this code travels inside the serialized object, so the write goes to the
        ' unit current when the object was built. For a fetch, the data portal builds the
        ' instance, so the code is read from velvatixContext at that point.
        _DTB = velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' Unlike NewHRLabels, this skips both the existence check and the data portal, so it runs no
    ''' query. The object holds empty labels and the unit code current at the call.
    ''' </summary>
    Public Shared Function BlankLBL() As HRLAB

        Dim item As HRLAB = New HRLAB()
        ' Runs every validation rule registered for the object, so IsValid is up to date before
        ' the caller gets the object.
        item.ValidationRules.CheckRules()
        Return item
    End Function

    ''' <summary>
    ''' Factory for a new label set. It succeeds only when ExistsCommand finds no row for the
    ''' current unit.
    ''' </summary>
    Public Shared Function NewHRLabels() As HRLAB

        ' KeyDuplicated queries the store through the data portal. If any ZHL row exists for the
        ' current unit, creation is refused with a SecurityException built from the NOACCESS
        ' resource and the HRLabels resource. A unit that already has a row must be loaded with
        ' GetLBL instead.
        If HRLAB.KeyDuplicated THEN _
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("HRLabels")))
        ' DataPortal.Create reaches DataPortal_Create, which is RunLocal and so runs on the
        ' client. The portal marks the result as new, so its first Save goes through
        ' DataPortal_Insert.
        Return DataPortal.Create(Of HRLAB)(New Criteria())

    End Function
    ''' <summary>
    ''' ID is ignored: the unit comes from context, so every ID gives the same outcome as
    ''' NewHRLabels.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As HRLAB

        Return HRLAB.NewHRLabels

    End Function

    ''' <summary>
    ''' Loads the current unit's labels. When no row matches, the portal still returns an object,
    ''' with every label empty. That object is not new, so a later Save goes through
    ''' DataPortal_Update, which writes with the same call as an insert.
    ''' </summary>
    Public Shared Function GetLBL() As HRLAB

        Return DataPortal.Fetch(Of HRLAB)(New Criteria())

    End Function
    ''' <summary>
    ''' ID is ignored; each call does a fresh fetch for the unit taken from context.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As HRLAB

        Return GetLBL()

    End Function

    ''' <summary>
    ''' The Criteria passed is empty, so this call carries no unit code or key of its own to the
    ''' data portal.
    ''' </summary>
    Public Shared Sub DeletePOLabels()

        DataPortal.Delete(New Criteria())

    End Sub

    ''' <summary>
    ''' Saves through the data portal after two checks. CSLA's Save returns a new instance, so
    ''' callers must keep using the returned object rather than this one.
    ''' </summary>
    Public Overrides Function Save() As HRLAB

        ' An unchanged object is rejected with a ValidationException built from the NOTDIRTY
        ' resource instead of being passed over. For example, calling GetLBL and then Save with no
        ' edits throws here.
        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ' IsSavable is false while validation rules are broken. The message is built from the
        ' INVALID resource filled with the HRLabels resource.
        If Not Me.IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("HRLabels")))

        ' ApplyEdit commits one level of n-level undo, because CSLA's Save refuses an object that
        ' is still in an edit. Nested BeginEdit calls beyond one level would still be open.
        ApplyEdit()

        ' The base Save routes to DataPortal_Insert when IsNew is true and to DataPortal_Update
        ' otherwise. Both end in the same stored procedure call.
        Return MyBase.Save()

    End Function

#Region "Criteria"

    ''' <summary>
    ''' Carries no data: the unit code travels in the business object or is read from context, so
    ''' every request looks the same to the portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal makes the create run in the client process, so no server round trip is needed for a
    ''' blank object.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        ' Validation runs here so the new object's IsValid reflects its empty labels when the
        ' portal returns it.
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Reads at most one row and copies its XML attributes into the fields. Fields are assigned
    ''' directly, so no authorization check, dirty flag or notification happens while loading.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Using releases the data context when the method ends, including when an exception leaves
        ' it.
        Using dbContext As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            ' A row must carry the unit code in both the database and key columns together with
            ' table code ZHL. Take 1 keeps only one row, and with no ordering the query does not
            ' fix which row that is if several match.
            Dim LocalLabImp = From _HRLab In dbContext.DataContext.velvatix_RFMSCs _
                              Where _HRLab.VELVATIX_DB = _DTB AndAlso _HRLab.VELVATIX_TB = ZHL AndAlso _HRLab.KEY_FIELDS = _DTB _
                              Take 1

            ' Runs zero or one time. With no matching row, every label stays String.Empty and the
            ' method returns without error.
            For Each LData As velvatix_RFMSC In LocalLabImp
                ' TrimEnd removes trailing white space stored with the payload before it reaches
                ' Decompress.
                _data = LData.PSM_DATA.TrimEnd()
                ' Decompress is outside the Try, so a failure here propagates to the caller of
                ' GetLBL instead of being logged.
                _data = Compressor.Decompress(_data)
                ' From here on a failure is logged and swallowed. Fields assigned before the
                ' failure keep their values, and the rest stay empty.
                Try
                    ' Parse throws an XmlException on malformed text. No attribute has been read
                    ' at that point, so every label stays empty.
                    Dim data As XElement = XElement.Parse(_data)
                    ' The attribute axis returns Nothing when the attribute is absent, Nz falls
                    ' back to String.Empty, and Trim drops surrounding spaces. A payload with
                    ' _cerExtDesc0="  Licence " gives "Licence", and one without that attribute
                    ' gives "".
                    _cerExtDesc0 = Nz(data.@_cerExtDesc0, String.Empty).Trim
                    _cerExtDesc1 = Nz(data.@_cerExtDesc1, String.Empty).Trim
                    _cerExtDesc2 = Nz(data.@_cerExtDesc2, String.Empty).Trim
                    _cerExtDesc3 = Nz(data.@_cerExtDesc3, String.Empty).Trim
                    _cerExtDesc4 = Nz(data.@_cerExtDesc4, String.Empty).Trim
                    _cerExtDesc5 = Nz(data.@_cerExtDesc5, String.Empty).Trim
                    _cerExtDesc6 = Nz(data.@_cerExtDesc6, String.Empty).Trim
                    _cerExtDesc7 = Nz(data.@_cerExtDesc7, String.Empty).Trim
                    _cerExtDesc8 = Nz(data.@_cerExtDesc8, String.Empty).Trim
                    _cerExtDesc9 = Nz(data.@_cerExtDesc9, String.Empty).Trim

                    ' Lookup is by attribute name, so the grouping and order of these reads need
                    ' not match the order of the attributes in the Insert literal.
                    _ctrExtDesc0 = Nz(data.@_ctrExtDesc0, String.Empty).Trim
                    _ctrExtDesc1 = Nz(data.@_ctrExtDesc1, String.Empty).Trim
                    _ctrExtDesc2 = Nz(data.@_ctrExtDesc2, String.Empty).Trim
                    _ctrExtDesc3 = Nz(data.@_ctrExtDesc3, String.Empty).Trim
                    _ctrExtDesc4 = Nz(data.@_ctrExtDesc4, String.Empty).Trim
                    _ctrExtDesc5 = Nz(data.@_ctrExtDesc5, String.Empty).Trim
                    _ctrExtDesc6 = Nz(data.@_ctrExtDesc6, String.Empty).Trim
                    _ctrExtDesc7 = Nz(data.@_ctrExtDesc7, String.Empty).Trim
                    _ctrExtDesc8 = Nz(data.@_ctrExtDesc8, String.Empty).Trim
                    _ctrExtDesc9 = Nz(data.@_ctrExtDesc9, String.Empty).Trim

                    ' Contact values use the same names as their fields, "_ctrValue0" to
                    ' "_ctrValue9".
                    _ctrValue0 = Nz(data.@_ctrValue0, String.Empty).Trim
                    _ctrValue1 = Nz(data.@_ctrValue1, String.Empty).Trim
                    _ctrValue2 = Nz(data.@_ctrValue2, String.Empty).Trim
                    _ctrValue3 = Nz(data.@_ctrValue3, String.Empty).Trim
                    _ctrValue4 = Nz(data.@_ctrValue4, String.Empty).Trim
                    _ctrValue5 = Nz(data.@_ctrValue5, String.Empty).Trim
                    _ctrValue6 = Nz(data.@_ctrValue6, String.Empty).Trim
                    _ctrValue7 = Nz(data.@_ctrValue7, String.Empty).Trim
                    _ctrValue8 = Nz(data.@_ctrValue8, String.Empty).Trim
                    _ctrValue9 = Nz(data.@_ctrValue9, String.Empty).Trim

                    ' The insurance slots are read by description, value and date, in the same
                    ' grouping as the field declarations.
                    _insExtDesc1 = Nz(data.@_insExtDesc1, String.Empty).Trim
                    _insExtDesc2 = Nz(data.@_insExtDesc2, String.Empty).Trim
                    _insExtDesc3 = Nz(data.@_insExtDesc3, String.Empty).Trim
                    _insExtDesc4 = Nz(data.@_insExtDesc4, String.Empty).Trim
                    _insExtDesc5 = Nz(data.@_insExtDesc5, String.Empty).Trim
                    _insExtValue1 = Nz(data.@_insExtValue1, String.Empty).Trim
                    _insExtValue2 = Nz(data.@_insExtValue2, String.Empty).Trim
                    _insExtValue3 = Nz(data.@_insExtValue3, String.Empty).Trim
                    _insExtValue4 = Nz(data.@_insExtValue4, String.Empty).Trim
                    _insExtValue5 = Nz(data.@_insExtValue5, String.Empty).Trim
                    _insExtDate1 = Nz(data.@_insExtDate1, String.Empty).Trim
                    _insExtDate2 = Nz(data.@_insExtDate2, String.Empty).Trim
                    _insExtDate3 = Nz(data.@_insExtDate3, String.Empty).Trim
                    _insExtDate4 = Nz(data.@_insExtDate4, String.Empty).Trim
                    _insExtDate5 = Nz(data.@_insExtDate5, String.Empty).Trim

                    ' Termination comments come back trimmed, so spaces at the start or end of a
                    ' comment are not kept across a save and reload.
                    _tshValue1 = Nz(data.@_tshValue1, String.Empty).Trim
                    _tshValue2 = Nz(data.@_tshValue2, String.Empty).Trim
                    _tshValue3 = Nz(data.@_tshValue3, String.Empty).Trim
                    _tshValue4 = Nz(data.@_tshValue4, String.Empty).Trim
                    _tshValue5 = Nz(data.@_tshValue5, String.Empty).Trim

                    ' Payroll attribute names keep the zero padding, such as "_eprValue01", so the
                    ' names here must match the Insert literal character for character.
                    _eprValue01 = Nz(data.@_eprValue01, String.Empty).Trim
                    _eprValue02 = Nz(data.@_eprValue02, String.Empty).Trim
                    _eprValue03 = Nz(data.@_eprValue03, String.Empty).Trim
                    _eprValue04 = Nz(data.@_eprValue04, String.Empty).Trim
                    _eprValue05 = Nz(data.@_eprValue05, String.Empty).Trim
                    _eprValue06 = Nz(data.@_eprValue06, String.Empty).Trim
                    _eprValue07 = Nz(data.@_eprValue07, String.Empty).Trim
                    _eprValue08 = Nz(data.@_eprValue08, String.Empty).Trim
                    _eprValue09 = Nz(data.@_eprValue09, String.Empty).Trim
                    _eprValue10 = Nz(data.@_eprValue10, String.Empty).Trim
                    _eprValue11 = Nz(data.@_eprValue11, String.Empty).Trim
                    _eprValue12 = Nz(data.@_eprValue12, String.Empty).Trim
                    _eprValue13 = Nz(data.@_eprValue13, String.Empty).Trim
                    _eprValue14 = Nz(data.@_eprValue14, String.Empty).Trim
                    _eprValue15 = Nz(data.@_eprValue15, String.Empty).Trim
                    _eprValue16 = Nz(data.@_eprValue16, String.Empty).Trim
                    _eprValue17 = Nz(data.@_eprValue17, String.Empty).Trim
                    _eprValue18 = Nz(data.@_eprValue18, String.Empty).Trim
                    _eprValue19 = Nz(data.@_eprValue19, String.Empty).Trim
                    _eprValue20 = Nz(data.@_eprValue20, String.Empty).Trim
                    _eprValue21 = Nz(data.@_eprValue21, String.Empty).Trim
                    _eprValue22 = Nz(data.@_eprValue22, String.Empty).Trim
                    _eprValue23 = Nz(data.@_eprValue23, String.Empty).Trim
                    _eprValue24 = Nz(data.@_eprValue24, String.Empty).Trim
                    _eprValue25 = Nz(data.@_eprValue25, String.Empty).Trim
                    _eprValue26 = Nz(data.@_eprValue26, String.Empty).Trim
                    _eprValue27 = Nz(data.@_eprValue27, String.Empty).Trim
                    _eprValue28 = Nz(data.@_eprValue28, String.Empty).Trim
                    _eprValue29 = Nz(data.@_eprValue29, String.Empty).Trim
                    _eprValue30 = Nz(data.@_eprValue30, String.Empty).Trim

                    ' Employment dates are read as plain text; nothing here parses or checks them.
                    _eprExtDate1 = Nz(data.@_eprExtDate1, String.Empty).Trim
                    _eprExtDate2 = Nz(data.@_eprExtDate2, String.Empty).Trim
                    _eprExtDate3 = Nz(data.@_eprExtDate3, String.Empty).Trim
                    _eprExtDate4 = Nz(data.@_eprExtDate4, String.Empty).Trim
                    _eprExtDate5 = Nz(data.@_eprExtDate5, String.Empty).Trim

                    ' Recruitment descriptions come before the employment descriptions here,
                    ' unlike the Insert literal, which is harmless because lookup is by name.
                    _rcrExtDesc1 = Nz(data.@_rcrExtDesc1, String.Empty).Trim
                    _rcrExtDesc2 = Nz(data.@_rcrExtDesc2, String.Empty).Trim
                    _rcrExtDesc3 = Nz(data.@_rcrExtDesc3, String.Empty).Trim
                    _rcrExtDesc4 = Nz(data.@_rcrExtDesc4, String.Empty).Trim

                    ' Employment descriptions are read by name, like every other attribute.
                    _eprExtDesc1 = Nz(data.@_eprExtDesc1, String.Empty).Trim
                    _eprExtDesc2 = Nz(data.@_eprExtDesc2, String.Empty).Trim
                    _eprExtDesc3 = Nz(data.@_eprExtDesc3, String.Empty).Trim
                    _eprExtDesc4 = Nz(data.@_eprExtDesc4, String.Empty).Trim
                    _eprExtDesc5 = Nz(data.@_eprExtDesc5, String.Empty).Trim
                    ' The attribute name uses the field spelling "_recruimentAdmin". Reading under
                    ' the property spelling would find no attribute and return "".
                    _recruimentAdmin = Nz(data.@_recruimentAdmin, String.Empty).Trim
                Catch e As Exception
                    ' The exception is only logged. The caller receives an object with empty or
                    ' partly filled labels and no sign that loading failed.
                    TextLogger.Log(e)
                End Try
            Next
        End Using


    End Sub

    ''' <summary>
    ''' Writes the whole label set as one compressed XML payload. DataPortal_Update also routes
    ''' here, so new and existing objects take the same path.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using dbContext As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

            ' The key is the unit code itself, matching the KEY_FIELDS filter in DataPortal_Fetch.
            Dim _KeyFld As String = _DTB
            ' The XML literal escapes embedded values automatically: "A & B" is written as
            ' _cerExtDesc0="A &amp; B", and Parse in Fetch turns it back into "A & B". Each value
            ' is trimmed here, so an empty label is still written as an empty attribute rather
            ' than left out.
            Dim data As XElement = <dt
                                       _cerExtDesc0=<%= _cerExtDesc0.Trim %>
                                       _cerExtDesc1=<%= _cerExtDesc1.Trim %>
                                       _cerExtDesc2=<%= _cerExtDesc2.Trim %>
                                       _cerExtDesc3=<%= _cerExtDesc3.Trim %>
                                       _cerExtDesc4=<%= _cerExtDesc4.Trim %>
                                       _cerExtDesc5=<%= _cerExtDesc5.Trim %>
                                       _cerExtDesc6=<%= _cerExtDesc6.Trim %>
                                       _cerExtDesc7=<%= _cerExtDesc7.Trim %>
                                       _cerExtDesc8=<%= _cerExtDesc8.Trim %>
                                       _cerExtDesc9=<%= _cerExtDesc9.Trim %>
                                       _ctrExtDesc0=<%= _ctrExtDesc0.Trim %>
                                       _ctrExtDesc1=<%= _ctrExtDesc1.Trim %>
                                       _ctrExtDesc2=<%= _ctrExtDesc2.Trim %>
                                       _ctrExtDesc3=<%= _ctrExtDesc3.Trim %>
                                       _ctrExtDesc4=<%= _ctrExtDesc4.Trim %>
                                       _ctrExtDesc5=<%= _ctrExtDesc5.Trim %>
                                       _ctrExtDesc6=<%= _ctrExtDesc6.Trim %>
                                       _ctrExtDesc7=<%= _ctrExtDesc7.Trim %>
                                       _ctrExtDesc8=<%= _ctrExtDesc8.Trim %>
                                       _ctrExtDesc9=<%= _ctrExtDesc9.Trim %>
                                       _ctrValue0=<%= _ctrValue0.Trim %>
                                       _ctrValue1=<%= _ctrValue1.Trim %>
                                       _ctrValue2=<%= _ctrValue2.Trim %>
                                       _ctrValue3=<%= _ctrValue3.Trim %>
                                       _ctrValue4=<%= _ctrValue4.Trim %>
                                       _ctrValue5=<%= _ctrValue5.Trim %>
                                       _ctrValue6=<%= _ctrValue6.Trim %>
                                       _ctrValue7=<%= _ctrValue7.Trim %>
                                       _ctrValue8=<%= _ctrValue8.Trim %>
                                       _ctrValue9=<%= _ctrValue9.Trim %>
                                       _insExtDesc1=<%= _insExtDesc1.Trim %>
                                       _insExtDesc2=<%= _insExtDesc2.Trim %>
                                       _insExtDesc3=<%= _insExtDesc3.Trim %>
                                       _insExtDesc4=<%= _insExtDesc4.Trim %>
                                       _insExtDesc5=<%= _insExtDesc5.Trim %>
                                       _insExtDate1=<%= _insExtDate1.Trim %>
                                       _insExtDate2=<%= _insExtDate2.Trim %>
                                       _insExtDate3=<%= _insExtDate3.Trim %>
                                       _insExtDate4=<%= _insExtDate4.Trim %>
                                       _insExtDate5=<%= _insExtDate5.Trim %>
                                       _insExtValue1=<%= _insExtValue1.Trim %>
                                       _insExtValue2=<%= _insExtValue2.Trim %>
                                       _insExtValue3=<%= _insExtValue3.Trim %>
                                       _insExtValue4=<%= _insExtValue4.Trim %>
                                       _insExtValue5=<%= _insExtValue5.Trim %>
                                       _tshValue1=<%= _tshValue1.Trim %>
                                       _tshValue2=<%= _tshValue2.Trim %>
                                       _tshValue3=<%= _tshValue3.Trim %>
                                       _tshValue4=<%= _tshValue4.Trim %>
                                       _tshValue5=<%= _tshValue5.Trim %>
                                       _eprValue01=<%= _eprValue01.Trim %>
                                       _eprValue02=<%= _eprValue02.Trim %>
                                       _eprValue03=<%= _eprValue03.Trim %>
                                       _eprValue04=<%= _eprValue04.Trim %>
                                       _eprValue05=<%= _eprValue05.Trim %>
                                       _eprValue06=<%= _eprValue06.Trim %>
                                       _eprValue07=<%= _eprValue07.Trim %>
                                       _eprValue08=<%= _eprValue08.Trim %>
                                       _eprValue09=<%= _eprValue09.Trim %>
                                       _eprValue10=<%= _eprValue10.Trim %>
                                       _eprValue11=<%= _eprValue11.Trim %>
                                       _eprValue12=<%= _eprValue12.Trim %>
                                       _eprValue13=<%= _eprValue13.Trim %>
                                       _eprValue14=<%= _eprValue14.Trim %>
                                       _eprValue15=<%= _eprValue15.Trim %>
                                       _eprValue16=<%= _eprValue16.Trim %>
                                       _eprValue17=<%= _eprValue17.Trim %>
                                       _eprValue18=<%= _eprValue18.Trim %>
                                       _eprValue19=<%= _eprValue19.Trim %>
                                       _eprValue20=<%= _eprValue20.Trim %>
                                       _eprValue21=<%= _eprValue21.Trim %>
                                       _eprValue22=<%= _eprValue22.Trim %>
                                       _eprValue23=<%= _eprValue23.Trim %>
                                       _eprValue24=<%= _eprValue24.Trim %>
                                       _eprValue25=<%= _eprValue25.Trim %>
                                       _eprValue26=<%= _eprValue26.Trim %>
                                       _eprValue27=<%= _eprValue27.Trim %>
                                       _eprValue28=<%= _eprValue28.Trim %>
                                       _eprValue29=<%= _eprValue29.Trim %>
                                       _eprValue30=<%= _eprValue30.Trim %>
                                       _eprExtDate1=<%= _eprExtDate1.Trim %>
                                       _eprExtDate2=<%= _eprExtDate2.Trim %>
                                       _eprExtDate3=<%= _eprExtDate3.Trim %>
                                       _eprExtDate4=<%= _eprExtDate4.Trim %>
                                       _eprExtDate5=<%= _eprExtDate5.Trim %>
                                       _eprExtDesc1=<%= _eprExtDesc1.Trim %>
                                       _eprExtDesc2=<%= _eprExtDesc2.Trim %>
                                       _eprExtDesc3=<%= _eprExtDesc3.Trim %>
                                       _eprExtDesc4=<%= _eprExtDesc4.Trim %>
                                       _eprExtDesc5=<%= _eprExtDesc5.Trim %>
                                       _rcrExtDesc1=<%= _rcrExtDesc1.Trim %>
                                       _rcrExtDesc2=<%= _rcrExtDesc2.Trim %>
                                       _rcrExtDesc3=<%= _rcrExtDesc3.Trim %>
                                       _rcrExtDesc4=<%= _rcrExtDesc4.Trim %>
                                       _recruimentAdmin=<%= _recruimentAdmin.Trim %>
                                   />

            ' ToString gives the XML text that Compress receives. Fetch reverses these steps with
            ' Decompress and XElement.Parse.
            _data = data.ToString
            ' Sends the unit code as database code, ZHL as table code, the key, String.Empty,
            ' today's date converted by ToSunDate, and the compressed XML. The same call runs for
            ' first and later saves.
            dbContext.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZHL, _KeyFld, String.Empty, Today.ToSunDate, Compressor.Compress(_data))
        End Using
    End Sub

    ''' <summary>
    ''' An update rewrites the entire payload through the insert path; no single attribute is
    ''' written on its own.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Immediate and deferred deletes are both sent through DataPortal_Delete with a fresh, empty
    ''' Criteria.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria())
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

    End Sub

#Region "Exists"

    ''' <summary>
    ''' Command run through the data portal to report whether any ZHL row exists for a unit.
    ''' KeyDuplicated executes it.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits Csla.CommandBase

        ''' <summary>
        ''' Public so its value is serialized with the command. It is set on the calling side and
        ''' read where DataPortal_Execute runs.
        ''' </summary>
        Public _DTB As String = String.Empty

        ''' <summary>
        ''' Set where the command executes and read from the copy the data portal returns.
        ''' </summary>
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        ''' <summary>
        ''' Takes the unit code at construction, on the caller's side, so the query uses the unit
        ''' current when the check was requested.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Queries the reference rows for the command's unit code and table code ZHL, then records
        ''' whether any were found.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using dbcontext As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Unlike DataPortal_Fetch, this does not filter on KEY_FIELDS. A ZHL row for the
                ' unit under a different key makes Exists true even though GetLBL would load
                ' nothing from it.
                Dim qr = From _row In dbcontext.DataContext.velvatix_RFMSCs _
                         Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = HRLAB.ZHL

                ' Count above zero means at least one matching row. With two matching rows the
                ' result is still True.
                mExists = qr.Count > 0
            End Using
        End Sub
    End Class

#End Region

#End Region

    ''' <summary>
    ''' Same result as KeyDuplicated; each call runs a new query through the data portal.
    ''' </summary>
    Public Shared Function Exists() As Boolean

        Return HRLAB.KeyDuplicated

    End Function

    ''' <summary>
    ''' Runs ExistsCommand and returns its flag. NewHRLabels uses this to block creating a second
    ''' set for a unit.
    ''' </summary>
    Public Shared Function KeyDuplicated() As Boolean

        ' DataPortal.Execute returns the executed command, which can be a different instance when
        ' the portal runs remotely. The flag must be read from the returned object, not from the
        ' one passed in.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
        Return cmd.Exists

    End Function


#Region "Code that should be in a CSLA Template but is missing"

    ''' <summary>
    ''' Clone the current object to one of a new kind 
    ''' </summary>
    ''' <param name="newId"></param>
    ''' <returns></returns>
    ''' <remarks>Clone not meaningful for a singleton class</remarks>
    Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        ' Returns this same instance, so changes made through the result also change the original.
        ' newId is ignored.
        Return Me
    End Function

    ''' <summary>
    ''' id is ignored; every call fetches the current unit's labels again through GetBO.
    ''' </summary>
    Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return HRLAB.GetBO(id)
    End Function

    Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        'Only a subset is accessible through this interface
        Dim cmds As String() = {"Amend"}
        ' A new array is built on each call, so a caller that changes it does not affect later
        ' calls.
        Return cmds
    End Function

    Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        ' Type.ToString gives the namespace-qualified name, ending in "HR.HRLAB".
        Return GetType(HRLAB).ToString
    End Function

    Function myName() As String Implements Helper.IGenPartObject.myName
        ' Starts from the same full type name as myFullName and passes it through the Leaf
        ' extension.
        Return GetType(HRLAB).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        ' Always Nothing, so callers of this interface member must check for Nothing before using
        ' the list.
        Return Nothing
    End Function
#End Region

End Class

End Namespace
