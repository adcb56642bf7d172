' Represents one row of the velvatix_SO_PRICE_BOOK table, keyed by PB code and page number, as an
' editable CSLA business object. Callers create, fetch, clone or delete it through the shared
' factory methods, which go through the CSLA DataPortal to the DataPortal_ methods below: reads
' and deletes use SQL text, and both insert and update use the velvatix_PBK67_InsertUpdate stored
' procedure. GetIdValue produces an ID of the form "pbCode:pageNo", and CompareTo, NewBO, GetBO,
' ClonePBK and CloneBO split such IDs with the same regular expression. The three selection fields
' are copied from the PBDInfo for the PB code when an object is created and again on each Save,
' and the PBKInfoList cache is invalidated by Save and by data portal calls that run in the server
' location. Validation rules are built field by field from the class schema.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla.Validation
Imports Csla.Serialization
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports velvatix.Helper.spcExtensions
Imports System.Exception
Imports velvatix.Helper.Const
Imports Microsoft.VisualBasic
Imports velvatix.Helper.Context
Imports System.ComponentModel
Imports velvatix.BO.PB
Imports velvatix.BO.BusinessRules
Imports System.Reflection
Imports System.Xml.Linq
Imports velvatix.BO.DataAccess

Namespace PB
<Serializable()> _
Partial Public Class PBK
    Inherits BusinessBase(Of PBK)
    Implements IGenPartObject, IComparable


#Region "Business Properties"

    Private _DTB As String
    ''' <summary>
    ''' Together with _pageNo this forms the key; it changes only in DataPortal_Create, FetchObject
    ''' and ClonePBK, never through a property setter.
    ''' </summary>
    Private _pbCode As String
    Private _pageNo As String
    Private _descriptn As String
    Private _effectiveDate As velvatix.Helper.SmartDate
    Private _expiryDate As velvatix.Helper.SmartDate
    ''' <summary>
    ''' The three selection fields have read-only properties and are filled from PBDInfo in NewPBK
    ''' and Save, or from the row in FetchObject; they never raise PropertyHasChanged.
    ''' </summary>
    Private _selection1 As String
    Private _code1 As String
    Private _selection2 As String
    Private _code2 As String
    Private _selection3 As String
    Private _code3 As String
    Private _lookup As String
    ''' <summary>
    ''' Ten threshold, ten value and ten extended-value slots, numbered 0 to 9, each mapped one to
    ''' one onto the matching THRESH_n, VALUE_n and EXT_VALUE_n column.
    ''' </summary>
    Private _thresh0 As velvatix.Helper.SmartFloat
    Private _thresh1 As velvatix.Helper.SmartFloat
    Private _thresh2 As velvatix.Helper.SmartFloat
    Private _thresh3 As velvatix.Helper.SmartFloat
    Private _thresh4 As velvatix.Helper.SmartFloat
    Private _thresh5 As velvatix.Helper.SmartFloat
    Private _thresh6 As velvatix.Helper.SmartFloat
    Private _thresh7 As velvatix.Helper.SmartFloat
    Private _thresh8 As velvatix.Helper.SmartFloat
    Private _thresh9 As velvatix.Helper.SmartFloat
    Private _value0 As velvatix.Helper.SmartFloat
    Private _value1 As velvatix.Helper.SmartFloat
    Private _value2 As velvatix.Helper.SmartFloat
    Private _value3 As velvatix.Helper.SmartFloat
    Private _value4 As velvatix.Helper.SmartFloat
    Private _value5 As velvatix.Helper.SmartFloat
    Private _value6 As velvatix.Helper.SmartFloat
    Private _value7 As velvatix.Helper.SmartFloat
    Private _value8 As velvatix.Helper.SmartFloat
    Private _value9 As velvatix.Helper.SmartFloat
    Private _extValue0 As velvatix.Helper.SmartFloat
    Private _extValue1 As velvatix.Helper.SmartFloat
    Private _extValue2 As velvatix.Helper.SmartFloat
    Private _extValue3 As velvatix.Helper.SmartFloat
    Private _extValue4 As velvatix.Helper.SmartFloat
    Private _extValue5 As velvatix.Helper.SmartFloat
    Private _extValue6 As velvatix.Helper.SmartFloat
    Private _extValue7 As velvatix.Helper.SmartFloat
    Private _extValue8 As velvatix.Helper.SmartFloat
    Private _extValue9 As velvatix.Helper.SmartFloat
    Private _rangeOf As String
    Private _suspend As String
    Private _approvedBy As String
    Private _approvedDate As velvatix.Helper.SmartDate
    Private _updated As velvatix.Helper.SmartDate
    Private _updatedBy As String
    ''' <summary>
    ''' Shared by every instance, so DataPortal_Insert (and through it DataPortal_Update) runs one
    ''' write at a time within this process; it does not order writes coming from other processes.
    ''' </summary>
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' Marks the property as part of the primary key and not an identity column for data-binding
    ''' tools; with PageNo it makes up the composite key used in GetIdValue.
    ''' </summary>
    <DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property PbCode() As String
        Get
            Return _pbCode
        End Get
    End Property
    <DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property PageNo() As String
        Get
            Return _pageNo
        End Get
    End Property
    ''' <summary>
    ''' Each writable property follows one pattern: check write permission, turn Nothing into an
    ''' empty string, and raise PropertyHasChanged only when the value actually differs, so
    ''' assigning an identical value leaves IsDirty and the rule results untouched.
    ''' </summary>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' CSLA's CanWriteProperty with True throws a security exception when the current user
            ' is not allowed to write the property, so nothing below runs in that case.
            CanWriteProperty("Descriptn", True)
            ' Coercing Nothing means the stored string is never Nothing once a setter has run, and
            ' the Trim calls in AddInsertParameters can rely on that for values assigned here.
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged marks the object dirty and re-runs the validation rules
            ' registered for this property name, which is why the name string must match the
            ' property exactly.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Dates are kept in a SmartDate and exposed as text; the setter hands the string to the
    ''' SmartDate's Text, which decides how the text is interpreted.
    ''' </summary>
    Public Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EffectiveDate", True)
            If value Is Nothing Then value = String.Empty
            ' Equals here compares the SmartDate with the incoming string, so detecting an
            ' unchanged value depends on the helper's comparison rather than on string equality.
            If Not _effectiveDate.Equals(value) Then
                _effectiveDate.Text = value
                PropertyHasChanged("EffectiveDate")
            End If
        End Set
    End Property
    Public Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExpiryDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _expiryDate.Equals(value) Then
                _expiryDate.Text = value
                PropertyHasChanged("ExpiryDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only to callers; Save overwrites it from PBDInfo, so a value loaded from the row lasts
    ''' only until the next save.
    ''' </summary>
    Public ReadOnly Property Selection1() As String
        Get
            Return _selection1
        End Get
    End Property

    Public Property Code1() As String
        Get
            Return _code1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Code1", True)
            If value Is Nothing Then value = String.Empty
            If Not _code1.Equals(value) Then
                _code1 = value
                PropertyHasChanged("Code1")
            End If
        End Set
    End Property
    Public ReadOnly Property Selection2() As String
        Get
            Return _selection2
        End Get
    End Property

    Public Property Code2() As String
        Get
            Return _code2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Code2", True)
            If value Is Nothing Then value = String.Empty
            If Not _code2.Equals(value) Then
                _code2 = value
                PropertyHasChanged("Code2")
            End If
        End Set
    End Property
    Public ReadOnly Property Selection3() As String
        Get
            Return _selection3
        End Get
    End Property
    Public Property Code3() As String
        Get
            Return _code3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Code3", True)
            If value Is Nothing Then value = String.Empty
            If Not _code3.Equals(value) Then
                _code3 = value
                PropertyHasChanged("Code3")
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
    ''' <summary>
    ''' Numeric slots are held in SmartFloat and exposed as strings: the getter formats the float
    ''' with ToDec5Str and the setter passes the text to the SmartFloat's Text.
    ''' </summary>
    Public Property Thresh0() As String
        Get
            Return _thresh0.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh0", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh0.Equals(value) Then
                _thresh0.Text = value
                PropertyHasChanged("Thresh0")
            End If
        End Set
    End Property
    Public Property Thresh1() As String
        Get
            Return _thresh1.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh1", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh1.Equals(value) Then
                _thresh1.Text = value
                PropertyHasChanged("Thresh1")
            End If
        End Set
    End Property
    Public Property Thresh2() As String
        Get
            Return _thresh2.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh2", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh2.Equals(value) Then
                _thresh2.Text = value
                PropertyHasChanged("Thresh2")
            End If
        End Set
    End Property
    Public Property Thresh3() As String
        Get
            Return _thresh3.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh3", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh3.Equals(value) Then
                _thresh3.Text = value
                PropertyHasChanged("Thresh3")
            End If
        End Set
    End Property
    Public Property Thresh4() As String
        Get
            Return _thresh4.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh4", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh4.Equals(value) Then
                _thresh4.Text = value
                PropertyHasChanged("Thresh4")
            End If
        End Set
    End Property
    Public Property Thresh5() As String
        Get
            Return _thresh5.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh5", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh5.Equals(value) Then
                _thresh5.Text = value
                PropertyHasChanged("Thresh5")
            End If
        End Set
    End Property
    Public Property Thresh6() As String
        Get
            Return _thresh6.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh6", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh6.Equals(value) Then
                _thresh6.Text = value
                PropertyHasChanged("Thresh6")
            End If
        End Set
    End Property
    Public Property Thresh7() As String
        Get
            Return _thresh7.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh7", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh7.Equals(value) Then
                _thresh7.Text = value
                PropertyHasChanged("Thresh7")
            End If
        End Set
    End Property
    Public Property Thresh8() As String
        Get
            Return _thresh8.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh8", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh8.Equals(value) Then
                _thresh8.Text = value
                PropertyHasChanged("Thresh8")
            End If
        End Set
    End Property
    Public Property Thresh9() As String
        Get
            Return _thresh9.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Thresh9", True)
            If value Is Nothing Then value = String.Empty
            If Not _thresh9.Equals(value) Then
                _thresh9.Text = value
                PropertyHasChanged("Thresh9")
            End If
        End Set
    End Property
    Public Property Value0() As String
        Get
            Return _value0.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value0", True)
            If value Is Nothing Then value = String.Empty
            If Not _value0.Equals(value) Then
                _value0.Text = value
                PropertyHasChanged("Value0")
            End If
        End Set
    End Property
    Public Property Value1() As String
        Get
            Return _value1.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            If Not _value1.Equals(value) Then
                _value1.Text = value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property
    Public Property Value2() As String
        Get
            Return _value2.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2.Equals(value) Then
                _value2.Text = value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property
    Public Property Value3() As String
        Get
            Return _value3.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3.Equals(value) Then
                _value3.Text = value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property
    Public Property Value4() As String
        Get
            Return _value4.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4.Equals(value) Then
                _value4.Text = value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property
    Public Property Value5() As String
        Get
            Return _value5.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5.Equals(value) Then
                _value5.Text = value
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property
    Public Property Value6() As String
        Get
            Return _value6.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value6", True)
            If value Is Nothing Then value = String.Empty
            If Not _value6.Equals(value) Then
                _value6.Text = value
                PropertyHasChanged("Value6")
            End If
        End Set
    End Property
    Public Property Value7() As String
        Get
            Return _value7.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value7", True)
            If value Is Nothing Then value = String.Empty
            If Not _value7.Equals(value) Then
                _value7.Text = value
                PropertyHasChanged("Value7")
            End If
        End Set
    End Property
    Public Property Value8() As String
        Get
            Return _value8.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value8", True)
            If value Is Nothing Then value = String.Empty
            If Not _value8.Equals(value) Then
                _value8.Text = value
                PropertyHasChanged("Value8")
            End If
        End Set
    End Property
    Public Property Value9() As String
        Get
            Return _value9.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value9", True)
            If value Is Nothing Then value = String.Empty
            If Not _value9.Equals(value) Then
                _value9.Text = value
                PropertyHasChanged("Value9")
            End If
        End Set
    End Property
    Public Property ExtValue0() As String
        Get
            Return _extValue0.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue0", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue0.Equals(value) Then
                _extValue0.Text = value
                PropertyHasChanged("ExtValue0")
            End If
        End Set
    End Property
    Public Property ExtValue1() As String
        Get
            Return _extValue1.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue1.Equals(value) Then
                _extValue1.Text = value
                PropertyHasChanged("ExtValue1")
            End If
        End Set
    End Property
    Public Property ExtValue2() As String
        Get
            Return _extValue2.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue2.Equals(value) Then
                _extValue2.Text = value
                PropertyHasChanged("ExtValue2")
            End If
        End Set
    End Property
    Public Property ExtValue3() As String
        Get
            Return _extValue3.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue3.Equals(value) Then
                _extValue3.Text = value
                PropertyHasChanged("ExtValue3")
            End If
        End Set
    End Property
    Public Property ExtValue4() As String
        Get
            Return _extValue4.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue4.Equals(value) Then
                _extValue4.Text = value
                PropertyHasChanged("ExtValue4")
            End If
        End Set
    End Property
    Public Property ExtValue5() As String
        Get
            Return _extValue5.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue5.Equals(value) Then
                _extValue5.Text = value
                PropertyHasChanged("ExtValue5")
            End If
        End Set
    End Property
    Public Property ExtValue6() As String
        Get
            Return _extValue6.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue6", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue6.Equals(value) Then
                _extValue6.Text = value
                PropertyHasChanged("ExtValue6")
            End If
        End Set
    End Property
    Public Property ExtValue7() As String
        Get
            Return _extValue7.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue7", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue7.Equals(value) Then
                _extValue7.Text = value
                PropertyHasChanged("ExtValue7")
            End If
        End Set
    End Property
    Public Property ExtValue8() As String
        Get
            Return _extValue8.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue8", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue8.Equals(value) Then
                _extValue8.Text = value
                PropertyHasChanged("ExtValue8")
            End If
        End Set
    End Property
    Public Property ExtValue9() As String
        Get
            Return _extValue9.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtValue9", True)
            If value Is Nothing Then value = String.Empty
            If Not _extValue9.Equals(value) Then
                _extValue9.Text = value
                PropertyHasChanged("ExtValue9")
            End If
        End Set
    End Property
    Public Property RangeOf() As String
        Get
            Return _rangeOf
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RangeOf", True)
            If value Is Nothing Then value = String.Empty
            If Not _rangeOf.Equals(value) Then
                _rangeOf = value
                PropertyHasChanged("RangeOf")
            End If
        End Set
    End Property
    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Suspend", True)
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property
    Public Property ApprovedBy() As String
        Get
            Return _approvedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprovedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _approvedBy.Equals(value) Then
                _approvedBy = value
                PropertyHasChanged("ApprovedBy")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Cleared by ClonePBK through this property, so the clone gets a PropertyHasChanged
    ''' notification for it while ApprovedBy is cleared directly on the field.
    ''' </summary>
    Public Property ApprovedDate() As String
        Get
            Return _approvedDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ApprovedDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _approvedDate.Equals(value) Then
                _approvedDate.Text = value
                PropertyHasChanged("ApprovedDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Can be edited in memory, but the value written to the database always comes from
    ''' Now.ToSunDate in AddInsertParameters, not from this property.
    ''' </summary>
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
    ''' Like Updated, an edited value is replaced on write by velvatixContext.CurrentUserCode.
    ''' </summary>
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property
#End Region

#Region "Object Identity"

    ''' <summary>
    ''' Builds the ID from the trimmed keys, for example pbCode "AB " and pageNo " 3" give "AB:3";
    ''' the parsing code below splits exactly this form back into its two parts.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _pbCode.Trim, _pageNo.Trim)
    End Function

    ''' <summary>
    ''' Orders objects by PB code first, then page number, against an ID string rather than another
    ''' PBK; the argument is converted with ToString, so passing a PBK uses its ToString result.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim Matches As MatchCollection
        ' The first alternative matches text after a colon and the second matches text from the
        ' start up to the first colon, so "AB:3" yields "AB" then "3"; extra parts in "A:B:C" are
        ' ignored, and "AB:" yields an empty second match.
        Matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim idPbCode, idPageNo As String
        ' An ID without a colon produces only one match, so reading Matches(1) raises an
        ' ArgumentOutOfRangeException; the same holds in every other method that uses this
        ' pattern.
        idPbCode = Matches(0).Value.Trim
        idPageNo = Matches(1).Value.Trim

        ' Page numbers are compared as strings, not numbers: this object at "A:10" compared with
        ' "A:9" returns -1 because "1" sorts before "9".
        If _pbCode.Trim < idPbCode Then Return -1
        If _pbCode.Trim > idPbCode Then Return 1
        If _pageNo.Trim < idPageNo Then Return -1
        If _pageNo.Trim > idPageNo Then Return 1
        Return 0
    End Function

#End Region

    ''' <summary>
    ''' Called first by AddBusinessRules; its body is empty, so all rules come from the schema loop
    ''' that follows it.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' CSLA calls this once per type to register rules; each rule is bound to a field name taken
    ''' from the schema, so schema names must match the property names used in PropertyHasChanged.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' The rule kinds get priorities 0, 1 and 2, so for a field the required check runs before
        ' the pattern check, which runs before the lookup check; under CSLA's default
        ' ProcessThroughPriority of 0, a failing rule stops the higher-priority rules for that
        ' property from running.
        For Each fieldInfo In BusinessRules.ClassSchema(Of PBK)._fieldList
            If fieldInfo.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fieldInfo.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fieldInfo.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fieldInfo.FieldName, fieldInfo.RegexPattern), 1)
            End If
            ' The lookup rule is added only for fields whose name CATMAPInfoList knows as a code;
            ' other fields get only the required and pattern checks.
            If CATMAPInfoList.ContainsCode(fieldInfo.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fieldInfo.FieldName, 2)
            End If
        Next

        ' The base call comes after the schema loop, so its rules are registered after the field
        ' rules.
        MyBase.AddBusinessRules()
    End Sub


#Region "Factory"


    ''' <summary>
    ''' Returns a plain instance without going through the DataPortal: no keys are set, no rules are
    ''' checked, and the object is not created through DataPortal_Create.
    ''' </summary>
    Public Shared Function BlankPBK() As PBK
        Return New PBK
    End Function

    ''' <summary>
    ''' Creates a new, unsaved object for a key that must not already exist in the table.
    ''' </summary>
    Public Shared Function NewPBK(ByVal pPbCode As String, ByVal pPageNo As String) As PBK
        ' KeyDuplicated queries the table directly, so a key that exists in the database but not
        ' in any cached list is still rejected, with a SecurityException carrying the NOACCESS
        ' resource text.
        If PBK.KeyDuplicated(pPbCode, pPageNo) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PBK")))
        End If

        ' The DataPortal runs DataPortal_Create locally because of its RunLocal attribute, which
        ' sets the keys and checks the rules.
        Dim newObj As PBK = Csla.DataPortal.Create(Of PBK)(New Criteria(pPbCode, pPageNo))
        ' The selection labels are copied from the PBDInfo for the PB code after creation, so the
        ' new object starts with the same three selections as that code.
        Dim pbd As PBDInfo = PBDInfoList.GetPBDInfo(pPbCode)
        newObj._selection1 = pbd.Selection1
        newObj._selection2 = pbd.Selection2
        newObj._selection3 = pbd.Selection3
        Return newObj
    End Function

    ''' <summary>
    ''' Accepts an ID in the "pbCode:pageNo" form, for example "AB:3", and creates a new object for
    ''' that key through NewPBK, including its duplicate check.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As PBK
        Dim Matches As MatchCollection
        Matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim idPbCode, idPageNo As String
        idPbCode = Matches(0).Value.Trim
        idPageNo = Matches(1).Value.Trim

        Return PBK.NewPBK(idPbCode, idPageNo)
    End Function

    ''' <summary>
    ''' Fetches through the DataPortal; if no row matches, DataPortal_Fetch loads nothing and the
    ''' object is returned still marked new.
    ''' </summary>
    Public Shared Function GetPBK(ByVal pPbCode As String, ByVal pPageNo As String) As PBK
        Return Csla.DataPortal.Fetch(Of PBK)(New Criteria(pPbCode, pPageNo))
    End Function
    ''' <summary>
    ''' Same as GetPBK but takes a "pbCode:pageNo" ID; " AB : 3 " is split into "AB" and "3" because
    ''' each part is trimmed.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As PBK
        Dim Matches As MatchCollection
        Matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim idPbCode, idPageNo As String
        idPbCode = Matches(0).Value.Trim
        idPageNo = Matches(1).Value.Trim

        Return GetPBK(idPbCode, idPageNo)
    End Function

    ''' <summary>
    ''' Deletes the row immediately through DataPortal_Delete without loading the object first.
    ''' </summary>
    Public Shared Sub DeletePBK(ByVal pPbCode As String, ByVal pPageNo As String)
        Csla.DataPortal.Delete(New Criteria(pPbCode, pPageNo))
    End Sub

    ''' <summary>
    ''' Refuses to save when nothing changed or when the object is not savable, throwing
    ''' ValidationException with the NOTDIRTY or INVALID resource text.
    ''' </summary>
    Public Overrides Function Save() As PBK
        If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ' IsSavable is checked before the selections are refreshed below, so the rules see the
        ' selection values as they were before this call.
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PBK")))

        ' Copies the selections from the current PBDInfo for the PB code, so the stored SELECTION
        ' columns follow that code's definition at save time; the fields are set directly, so no
        ' rules run and no change notification is raised.
        Dim pbd As PBDInfo = PBDInfoList.GetPBDInfo(_pbCode)
        _selection1 = pbd.Selection1
        _selection2 = pbd.Selection2
        _selection3 = pbd.Selection3

        ' Commits any open edit levels before saving, as CSLA's Save expects no pending BeginEdit
        ' on a root object.
        Me.ApplyEdit()
        ' The list cache is dropped before the write, so a list built before this save is not
        ' reused.
        PBKInfoList.InvalidateCache()
        ' The base Save sends the object through the DataPortal, which calls DataPortal_Insert for
        ' a new object, DataPortal_Update for an existing one, or DataPortal_DeleteSelf for one
        ' marked deleted.
        Return MyBase.Save()
    End Function
    ''' <summary>
    ''' Copies this object under a new key as a new, unapproved record, validated and ready to save.
    ''' </summary>
    Public Function ClonePBK(ByVal pPbCode As String, ByVal pPageNo As String) As PBK
        ' CSLA's Clone makes a deep copy through serialization, so the clone shares no field
        ' values with this object.
        Dim cloned As PBK = MyBase.Clone

        cloned._pbCode = pPbCode
        cloned._pageNo = pPageNo
        ' Approval is cleared so the copy starts without the original's approval: the approver
        ' through the field directly, the approval date through the property.
        cloned._approvedBy = String.Empty
        cloned.ApprovedDate = String.Empty

        ' MarkNew makes the clone's Save go through DataPortal_Insert; since Update also calls
        ' Insert, both paths use the same stored procedure.
        cloned.MarkNew()
        ' Rules are re-run because the keys and approval fields were set directly, which triggers
        ' no validation by itself.
        cloned.ValidationRules.CheckRules()
        ' Commits the edit level so the clone can be saved without an open BeginEdit.
        cloned.ApplyEdit()
        Return cloned
    End Function
    ''' <summary>
    ''' Overload that takes a "pbCode:pageNo" ID and splits it the same way as GetBO.
    ''' </summary>
    Public Function ClonePBK(ByVal ID As String) As PBK
        Dim Matches As MatchCollection
        Matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim idPbCode, idPageNo As String
        idPbCode = Matches(0).Value.Trim
        idPageNo = Matches(1).Value.Trim

        Return ClonePBK(idPbCode, idPageNo)
    End Function
#Region "Data Access"


    ''' <summary>
    ''' RunLocal keeps creation on the calling side even with a remote data portal, since it only
    ''' sets the keys and checks rules without touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal crit As Criteria)
        ' The keys come straight from the criteria and may be Nothing if the caller passed
        ' Nothing.
        _pbCode = crit._pbCode
        _pageNo = crit._pageNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads at most one row: the query filters on DTB, PB code and page number, and only the first
    ''' row read is used.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal crit As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cmd = ctx.Connection.CreateSQLCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = "SELECT * FROM velvatix_SO_PRICE_BOOK WHERE DTB=@DTB AND PB_CODE=@PB_CODE AND PAGE_NO=@PAGE_NO"
                ' Nothing becomes an empty string for each parameter, because SqlClient does not
                ' send a parameter whose value is Nothing.
                cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cmd.Parameters.AddWithValue("@PB_CODE", If(crit._pbCode, String.Empty))
                cmd.Parameters.AddWithValue("@PAGE_NO", If(crit._pageNo, String.Empty))
                ' SafeDataReader returns empty values instead of DBNull, so null columns load as
                ' empty strings or zero rather than raising an exception.
                Using dr As New SafeDataReader(cmd.ExecuteReader)
                    ' When no row matches, FetchObject and MarkOld are skipped, so the returned
                    ' object keeps its unset fields and stays marked new; saving it would go
                    ' through Insert.
                    If dr.Read Then
                        FetchObject(dr)
                        ' MarkOld flags the object as existing and clean, so the next Save goes
                        ' through DataPortal_Update.
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps each column of the row to its field; string columns lose trailing spaces here, so the
    ''' setters' Equals checks and CompareTo compare trimmed text.
    ''' </summary>
    Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
        _pbCode = dr.GetString("PB_CODE").TrimEnd
        _pageNo = dr.GetString("PAGE_NO").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        ' Date columns are read as Int32 and assigned to the SmartDate through Text, relying on
        ' VB's implicit conversion of the integer to a string.
        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _selection1 = dr.GetString("SELECTION_1").TrimEnd
        _code1 = dr.GetString("CODE_1").TrimEnd
        _selection2 = dr.GetString("SELECTION_2").TrimEnd
        _code2 = dr.GetString("CODE_2").TrimEnd
        _selection3 = dr.GetString("SELECTION_3").TrimEnd
        _code3 = dr.GetString("CODE_3").TrimEnd
        _lookup = dr.GetString("LOOKUP").TrimEnd
        ' Decimal columns go into the SmartFloat Text the same way, converted implicitly from
        ' Decimal to String.
        _thresh0.Text = dr.GetDecimal("THRESH_0")
        _thresh1.Text = dr.GetDecimal("THRESH_1")
        _thresh2.Text = dr.GetDecimal("THRESH_2")
        _thresh3.Text = dr.GetDecimal("THRESH_3")
        _thresh4.Text = dr.GetDecimal("THRESH_4")
        _thresh5.Text = dr.GetDecimal("THRESH_5")
        _thresh6.Text = dr.GetDecimal("THRESH_6")
        _thresh7.Text = dr.GetDecimal("THRESH_7")
        _thresh8.Text = dr.GetDecimal("THRESH_8")
        _thresh9.Text = dr.GetDecimal("THRESH_9")

        _value0.Text = dr.GetDecimal("VALUE_0")
        _value1.Text = dr.GetDecimal("VALUE_1")
        _value2.Text = dr.GetDecimal("VALUE_2")
        _value3.Text = dr.GetDecimal("VALUE_3")
        _value4.Text = dr.GetDecimal("VALUE_4")
        _value5.Text = dr.GetDecimal("VALUE_5")
        _value6.Text = dr.GetDecimal("VALUE_6")
        _value7.Text = dr.GetDecimal("VALUE_7")
        _value8.Text = dr.GetDecimal("VALUE_8")
        _value9.Text = dr.GetDecimal("VALUE_9")
        _extValue0.Text = dr.GetDecimal("EXT_VALUE_0")
        _extValue1.Text = dr.GetDecimal("EXT_VALUE_1")
        _extValue2.Text = dr.GetDecimal("EXT_VALUE_2")
        _extValue3.Text = dr.GetDecimal("EXT_VALUE_3")
        _extValue4.Text = dr.GetDecimal("EXT_VALUE_4")
        _extValue5.Text = dr.GetDecimal("EXT_VALUE_5")
        _extValue6.Text = dr.GetDecimal("EXT_VALUE_6")
        _extValue7.Text = dr.GetDecimal("EXT_VALUE_7")
        _extValue8.Text = dr.GetDecimal("EXT_VALUE_8")
        _extValue9.Text = dr.GetDecimal("EXT_VALUE_9")
        _rangeOf = dr.GetString("RANGE_OF").TrimEnd
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _approvedBy = dr.GetString("APPROVED_BY").TrimEnd
        _approvedDate.Text = dr.GetInt32("APPROVED_DATE")
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub


    ''' <summary>
    ''' Used for both inserts and updates; the stored procedure is given every column and handles
    ''' both cases.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' The lock covers opening the connection, setting the parameters and running the
        ' procedure, so two writes from this process never overlap.
        SyncLock _lockObj
            Using ctx = ConnectionManager.GetManager
                Using cmd = ctx.Connection.CreateSQLCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The procedure name is fixed, and the parameter names must match its declared
                    ' parameters exactly.
                    cmd.CommandText = "velvatix_PBK67_InsertUpdate"
                    AddInsertParameters(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Strings are fully trimmed here, while FetchObject trims only their ends, so leading spaces
    ''' typed into a property are dropped when written.
    ''' </summary>
    Private Overloads Sub AddInsertParameters(ByVal cm As SqlCommand)
        ' Unlike Fetch and Delete, _DTB is passed without substituting an empty string.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@PB_CODE", _pbCode.Trim)
        cm.Parameters.AddWithValue("@PAGE_NO", _pageNo.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        ' SmartDate and SmartFloat values are written through DBValue, so their empty state is
        ' translated by the helper rather than sent as text.
        cm.Parameters.AddWithValue("@EFFECTIVE_DATE", _effectiveDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)

        cm.Parameters.AddWithValue("@SELECTION_1", _selection1.Trim)
        cm.Parameters.AddWithValue("@CODE_1", _code1.Trim)
        cm.Parameters.AddWithValue("@SELECTION_2", _selection2.Trim)
        cm.Parameters.AddWithValue("@CODE_2", _code2.Trim)
        cm.Parameters.AddWithValue("@SELECTION_3", _selection3.Trim)
        cm.Parameters.AddWithValue("@CODE_3", _code3.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim)
        cm.Parameters.AddWithValue("@THRESH_0", _thresh0.DBValue)
        cm.Parameters.AddWithValue("@THRESH_1", _thresh1.DBValue)
        cm.Parameters.AddWithValue("@THRESH_2", _thresh2.DBValue)
        cm.Parameters.AddWithValue("@THRESH_3", _thresh3.DBValue)
        cm.Parameters.AddWithValue("@THRESH_4", _thresh4.DBValue)
        cm.Parameters.AddWithValue("@THRESH_5", _thresh5.DBValue)
        cm.Parameters.AddWithValue("@THRESH_6", _thresh6.DBValue)
        cm.Parameters.AddWithValue("@THRESH_7", _thresh7.DBValue)
        cm.Parameters.AddWithValue("@THRESH_8", _thresh8.DBValue)
        cm.Parameters.AddWithValue("@THRESH_9", _thresh9.DBValue)

        cm.Parameters.AddWithValue("@VALUE_0", _value0.DBValue)
        cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
        cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
        cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
        cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
        cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
        cm.Parameters.AddWithValue("@VALUE_6", _value6.DBValue)
        cm.Parameters.AddWithValue("@VALUE_7", _value7.DBValue)
        cm.Parameters.AddWithValue("@VALUE_8", _value8.DBValue)
        cm.Parameters.AddWithValue("@VALUE_9", _value9.DBValue)
        cm.Parameters.AddWithValue("@RANGE_OF", _rangeOf.Trim)
        cm.Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
        cm.Parameters.AddWithValue("@APPROVED_BY", _approvedBy.Trim)
        cm.Parameters.AddWithValue("@APPROVED_DATE", _approvedDate.DBValue)
        ' The update stamp and user always come from the moment and user of the write, ignoring
        ' the Updated and UpdatedBy properties.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
        ' For a stored procedure SqlClient binds parameters by name, so adding the EXT_VALUE group
        ' after UPDATED_BY does not affect the call.
        cm.Parameters.AddWithValue("@EXT_VALUE_0", _extValue0.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_1", _extValue1.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_2", _extValue2.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_3", _extValue3.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_4", _extValue4.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_5", _extValue5.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_6", _extValue6.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_7", _extValue7.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_8", _extValue8.DBValue)
        cm.Parameters.AddWithValue("@EXT_VALUE_9", _extValue9.DBValue)
    End Sub

    ''' <summary>
    ''' Updating reuses the insert path, so an existing row and a new one go through the same
    ''' procedure and the same lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub
    ''' <summary>
    ''' Runs when a deleted object is saved; it builds criteria from the current keys so that one
    ''' DELETE statement serves both this path and DeletePBK.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_pbCode, _pageNo))
    End Sub

    ''' <summary>
    ''' Removes the row matching DTB, PB code and page number; running it when no row matches does
    ''' nothing and raises no error.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal crit As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cmd = ctx.Connection.CreateSQLCommand
                cmd.CommandType = CommandType.Text
                ' "DELETE table" without FROM is valid T-SQL and acts on the same three-part key
                ' as the SELECT in DataPortal_Fetch.
                cmd.CommandText = "DELETE velvatix_SO_PRICE_BOOK WHERE DTB=@DTB AND PB_CODE=@PB_CODE AND PAGE_NO=@PAGE_NO"
                cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cmd.Parameters.AddWithValue("@PB_CODE", If(crit._pbCode, String.Empty))
                cmd.Parameters.AddWithValue("@PAGE_NO", If(crit._pageNo, String.Empty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' CSLA calls this after each data portal operation on this object, reads included.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' The cache is cleared only when the code runs in the server location, so a remote server
        ' also drops its copy after a write made through it.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PBKInfoList.InvalidateCache()
        End If
    End Sub
#End Region

#End Region

#Region "Shared methods"

    ''' <summary>
    ''' Checks through PBKInfoList rather than querying the table, unlike KeyDuplicated, which runs
    ''' its own count query.
    ''' </summary>
    Public Shared Function [Exists](ByVal ID As String) As Boolean
        Return PBKInfoList.ContainsID(ID, Nothing)
    End Function
    ''' <summary>
    ''' Returns True when a row with this key exists for the current business entity code, counting
    ''' directly in the table.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pPbCode As String, ByVal pPageNo As String) As Boolean
        Dim sSql As String
        ' XElement here only joins the pieces: its Value returns the concatenated text content,
        ' giving a SQL string with the key values placed inside single quotes.
        sSql = New XElement("SqlText", "SELECT COUNT(*) FROM velvatix_SO_PRICE_BOOK WHERE " _
                             & "DTB='", velvatixContext.CurrentBECode, "' AND PB_CODE ='", If(pPbCode, String.Empty).Replace("'", "''"), _
                             "' AND PAGE_NO ='", If(pPageNo, String.Empty).Replace("'", "''"), "'").Value.Trim

        ' Any count above zero counts as a duplicate; for PB code O'B the literal becomes 'O''B'
        ' because of the quote doubling above, and a Nothing code becomes an empty literal.
        Return SQLCommander.GetScalarInteger(sSql, "") > 0
    End Function

#End Region

    ''' <summary>
    ''' Implements the interface's clone by splitting the new ID as "pbCode:pageNo" and delegating
    ''' to ClonePBK, so the result is a new, validated, unsaved copy.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Dim Matches As MatchCollection
        Matches = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim idPbCode, idPageNo As String
        idPbCode = Matches(0).Value.Trim
        idPageNo = Matches(1).Value.Trim

        Return ClonePBK(idPbCode, idPageNo)
    End Function

    ''' <summary>
    ''' Instance entry point for the interface that delegates to the shared GetBO, so the ID must
    ''' have the "pbCode:pageNo" form.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the result of StandardReferenceCommands for this type.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Returns the namespace-qualified name of the type; myName passes that same string through
    ''' Leaf.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(PBK).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(PBK).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the list from PBKInfoList, the same list whose cache Save and the server-side
    ''' invoke-complete handler invalidate.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return PBKInfoList.GetPBKInfoList
    End Function

#Region "Criteria"

    ''' <summary>
    ''' Serializable so it can travel to a remote data portal; Create, Fetch and Delete read its key
    ''' fields directly.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' The empty defaults are overwritten by the constructor even when it receives Nothing,
        ''' which is why Fetch and Delete substitute empty strings when building parameters.
        ''' </summary>
        Public _pbCode As String = String.Empty
        Public _pageNo As String = String.Empty
        Public Sub New(ByVal pPbCode As String, ByVal pPageNo As String)
            _pbCode = pPbCode
            _pageNo = pPageNo
        End Sub
    End Class
#End Region

End Class
End Namespace
