' Keeps one employee contract as a CSLA business object: a row of the main contract table joined
' to its row in the extension table, with every column exposed to callers as a text property. The
' stored contract number holds a 23-character contract part and a two-character version, and the
' status column holds the release status and the suspend flag. FetchObject splits these packed
' columns, and AddInsertParameters and GetFullStatus put them back together. The shared factories
' go through the data portal to DataPortal_Create, DataPortal_Fetch or DataPortal_Delete, and Save
' reaches DataPortal_Insert whether the object is new or existing. Approve and NewVersion write
' status and version changes with their own SQL. NewVersion and SwitchSuspend then call Save,
' while fetch, delete, the existence check and the status updates match on the 23-character
' prefix.
Option Strict On
Option Explicit On

Imports Csla
Imports Csla.Validation
Imports System.Text
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.Data.SQL
Imports velvatix.BO.PS
Imports velvatix.Helper.Action
Imports velvatix.Helper.Context
Imports velvatix.Helper.Data.Table
Imports velvatix.BO.vbExtensions

Namespace HR
<Serializable()> _
Partial Public Class ELC
  Inherits BusinessBase(Of ELC)
  Implements IGenPartObject
  Implements IComparable, IDocLink
  Implements ILockable


#Region " Business Methods "

  ''' <summary>
  ''' This value is spliced as text into the DTB filter of every instance query. KeyDuplicated
  ''' filters on velvatixContext.CurrentBECode instead.
  ''' </summary>
  Private _DTB As String
  ''' <summary>
  ''' Contract number without its version. GetIdValue returns it, and every prefix match on CTR_NO
  ''' is built from it or from the Criteria value.
  ''' </summary>
  Private _ctrNo As String
  ''' <summary>
  ''' Two-digit version text that shares the CTR_NO column with _ctrNo. FetchObject splits it out,
  ''' CloneELC resets it to "01", and NewVersion raises it by one, capped at 99.
  ''' </summary>
  Private _version As String
  Private _emplCode As String
  Private _ctrType As String
  ''' <summary>
  ''' The date fields are read from integer columns, and callers exchange them with the object only
  ''' as text.
  ''' </summary>
  Private _issuedDate As velvatix.Helper.SmartDate
  Private _effectiveDate As velvatix.Helper.SmartDate
  Private _expiryDate As velvatix.Helper.SmartDate
  ''' <summary>
  ''' Release status, stored in the CTR_STATUS column together with _suspend. IsReleased treats any
  ''' value that begins with "Released" as released.
  ''' </summary>
  Private _ctrStatus As String
  ''' <summary>
  ''' Suspend flag; SwitchSuspend sets it to "S" or to an empty string. It is packed into CTR_STATUS
  ''' beside _ctrStatus and is split out again by FetchObject.
  ''' </summary>
  Private _suspend As String
  ''' <summary>
  ''' BASE_SALARY and VALUE0 to VALUE9 are decimal columns of the main table. They are read into
  ''' float wrappers through CStr and sent back through DBValue.
  ''' </summary>
  Private _baseSalary As SmartFloat
  Private _convCode As String
  Private _value0 As SmartFloat
  Private _value1 As SmartFloat
  Private _value2 As SmartFloat
  Private _value3 As SmartFloat
  Private _value4 As SmartFloat
  Private _value5 As SmartFloat
  Private _value6 As SmartFloat
  Private _value7 As SmartFloat
  Private _value8 As SmartFloat
  Private _value9 As SmartFloat
  ''' <summary>
  ''' Bank details, notes and ten free descriptions are plain text columns of the main table. Reads
  ''' remove only trailing spaces, while saves trim both ends.
  ''' </summary>
  Private _bankAcc As String
  Private _beneficiary As String
  Private _bankName As String
  Private _bankBranch As String
  Private _bankSortCode As String
  Private _notes As String
  Private _extDesc0 As String
  Private _extDesc1 As String
  Private _extDesc2 As String
  Private _extDesc3 As String
  Private _extDesc4 As String
  Private _extDesc5 As String
  Private _extDesc6 As String
  Private _extDesc7 As String
  Private _extDesc8 As String
  Private _extDesc9 As String
  Private _updatedBy As String
  ''' <summary>
  ''' The extension values are numbered 01 to 39, with no 00. FetchObject_Extended loads them and
  ''' AddInsertParameters_Extended saves them to the extension table.
  ''' </summary>
  Private _elcValue01 As SmartFloat
  Private _elcValue02 As SmartFloat
  Private _elcValue03 As SmartFloat
  Private _elcValue04 As SmartFloat
  Private _elcValue05 As SmartFloat
  Private _elcValue06 As SmartFloat
  Private _elcValue07 As SmartFloat
  Private _elcValue08 As SmartFloat
  Private _elcValue09 As SmartFloat
  Private _elcValue10 As SmartFloat
  Private _elcValue11 As SmartFloat
  Private _elcValue12 As SmartFloat
  Private _elcValue13 As SmartFloat
  Private _elcValue14 As SmartFloat
  Private _elcValue15 As SmartFloat
  Private _elcValue16 As SmartFloat
  Private _elcValue17 As SmartFloat
  Private _elcValue18 As SmartFloat
  Private _elcValue19 As SmartFloat
  Private _elcValue20 As SmartFloat
  Private _elcValue21 As SmartFloat
  Private _elcValue22 As SmartFloat
  Private _elcValue23 As SmartFloat
  Private _elcValue24 As SmartFloat
  Private _elcValue25 As SmartFloat
  Private _elcValue26 As SmartFloat
  Private _elcValue27 As SmartFloat
  Private _elcValue28 As SmartFloat
  Private _elcValue29 As SmartFloat
  Private _elcValue30 As SmartFloat
  Private _elcValue31 As SmartFloat
  Private _elcValue32 As SmartFloat
  Private _elcValue33 As SmartFloat
  Private _elcValue34 As SmartFloat
  Private _elcValue35 As SmartFloat
  Private _elcValue36 As SmartFloat
  Private _elcValue37 As SmartFloat
  Private _elcValue38 As SmartFloat
  Private _elcValue39 As SmartFloat
  ''' <summary>
  ''' Ten extension-table dates, numbered 0 to 9, read from integer columns like the main dates.
  ''' </summary>
  Private _elcDate0 As velvatix.Helper.SmartDate
  Private _elcDate1 As velvatix.Helper.SmartDate
  Private _elcDate2 As velvatix.Helper.SmartDate
  Private _elcDate3 As velvatix.Helper.SmartDate
  Private _elcDate4 As velvatix.Helper.SmartDate
  Private _elcDate5 As velvatix.Helper.SmartDate
  Private _elcDate6 As velvatix.Helper.SmartDate
  Private _elcDate7 As velvatix.Helper.SmartDate
  Private _elcDate8 As velvatix.Helper.SmartDate
  Private _elcDate9 As velvatix.Helper.SmartDate
  ''' <summary>
  ''' Five extension-table periods, numbered 1 to 5, loaded from integer columns through the period
  ''' wrapper's text.
  ''' </summary>
  Private _elcPeriod1 As SmartPeriod
  Private _elcPeriod2 As SmartPeriod
  Private _elcPeriod3 As SmartPeriod
  Private _elcPeriod4 As SmartPeriod
  Private _elcPeriod5 As SmartPeriod
  ''' <summary>
  ''' Ten extension-table text columns, numbered 0 to 9, trimmed at the end on read and at both ends
  ''' on save.
  ''' </summary>
  Private _ncElc0 As String
  Private _ncElc1 As String
  Private _ncElc2 As String
  Private _ncElc3 As String
  Private _ncElc4 As String
  Private _ncElc5 As String
  Private _ncElc6 As String
  Private _ncElc7 As String
  Private _ncElc8 As String
  Private _ncElc9 As String

  ''' <summary>
  ''' Marks CtrNo as the primary key and not an identity column for data binding. It is read-only
  ''' because the number is set only by the factories, CloneELC and FetchObject.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property CtrNo() As String
    Get
      Return _ctrNo
    End Get
  End Property

  ''' <summary>
  ''' Read-only. _version is changed only by FetchObject, CloneELC and NewVersion; the properties
  ''' give no way to set it.
  ''' </summary>
  Public ReadOnly Property Version() As String
    Get
      Return _version
    End Get
  End Property

  ''' <summary>
  ''' Every setter in this class follows this shape. CanWriteProperty(True) checks write permission
  ''' for the property and throws when it is denied. Nothing becomes an empty string. Only a real
  ''' change calls PropertyHasChanged, which marks the object dirty, reruns that property's rules
  ''' and raises change notification.
  ''' </summary>
  Public Property EmplCode() As String
    Get
      Return _emplCode
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      ' String.Equals is ordinal and case-sensitive, so a change in letter case alone still counts
      ' as a change and dirties the object.
      If Not _emplCode.Equals(value) Then
        _emplCode = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property CtrType() As String
    Get
      Return _ctrType
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ctrType.Equals(value) Then
        _ctrType = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' IssuedDate, EffectiveDate and ExpiryDate exchange text with callers. The setter compares the
  ''' incoming string with the date object before replacing its text, so entering the same text
  ''' again leaves the object clean.
  ''' </summary>
  Public Property IssuedDate() As String
    Get
      Return _issuedDate.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _issuedDate.Equals(value) Then
        _issuedDate.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property EffectiveDate() As String
    Get
      Return _effectiveDate.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _effectiveDate.Equals(value) Then
        _effectiveDate.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExpiryDate() As String
    Get
      Return _expiryDate.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _expiryDate.Equals(value) Then
        _expiryDate.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' This setter changes only memory and goes through the normal save. Approve and NewVersion also
  ''' set the field, but they write CTR_STATUS straight to the database with their own SQL.
  ''' </summary>
  Public Property CtrStatus() As String
    Get
      Return _ctrStatus
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ctrStatus.Equals(value) Then
        _ctrStatus = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Any text is accepted here. SwitchSuspend only ever sets "S" or an empty string, and it tests
  ''' the current value with a regex for "S".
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
  ''' The getter reads through SignedText and the setter writes through Text, so the float wrapper
  ''' does its own formatting and parsing.
  ''' </summary>
  Public Property BaseSalary() As String
    Get
      Return _baseSalary.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _baseSalary.Equals(value) Then
        _baseSalary.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ConvCode() As String
    Get
      Return _convCode
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _convCode.Equals(value) Then
        _convCode = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Value0 to Value9 repeat this pattern for VALUE0 to VALUE9 of the main table.
  ''' </summary>
  Public Property Value0() As String
    Get
      Return _value0.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value0.Equals(value) Then
        _value0.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value1() As String
    Get
      Return _value1.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value1.Equals(value) Then
        _value1.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value2() As String
    Get
      Return _value2.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value2.Equals(value) Then
        _value2.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value3() As String
    Get
      Return _value3.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value3.Equals(value) Then
        _value3.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value4() As String
    Get
      Return _value4.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value4.Equals(value) Then
        _value4.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value5() As String
    Get
      Return _value5.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value5.Equals(value) Then
        _value5.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value6() As String
    Get
      Return _value6.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value6.Equals(value) Then
        _value6.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value7() As String
    Get
      Return _value7.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value7.Equals(value) Then
        _value7.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value8() As String
    Get
      Return _value8.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value8.Equals(value) Then
        _value8.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Value9() As String
    Get
      Return _value9.SignedText
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _value9.Equals(value) Then
        _value9.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The bank fields are plain strings. Any format check comes from the RegexPattern the field has
  ''' in the class schema, which AddBusinessRules turns into a rule.
  ''' </summary>
  Public Property BankAcc() As String
    Get
      Return _bankAcc
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _bankAcc.Equals(value) Then
        _bankAcc = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property Beneficiary() As String
    Get
      Return _beneficiary
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _beneficiary.Equals(value) Then
        _beneficiary = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property BankName() As String
    Get
      Return _bankName
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _bankName.Equals(value) Then
        _bankName = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property BankBranch() As String
    Get
      Return _bankBranch
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _bankBranch.Equals(value) Then
        _bankBranch = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property BankSortCode() As String
    Get
      Return _bankSortCode
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _bankSortCode.Equals(value) Then
        _bankSortCode = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' SwitchSuspend prepends its lock stamps through this setter. Approve prepends to NOTES in the
  ''' database without changing this field.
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

  ''' <summary>
  ''' ExtDesc0 to ExtDesc9 are free descriptions stored as EXT_DESC0 to EXT_DESC9 of the main table.
  ''' </summary>
  Public Property ExtDesc0() As String
    Get
      Return _extDesc0
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc0.Equals(value) Then
        _extDesc0 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc1() As String
    Get
      Return _extDesc1
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc1.Equals(value) Then
        _extDesc1 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc2() As String
    Get
      Return _extDesc2
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc2.Equals(value) Then
        _extDesc2 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc3() As String
    Get
      Return _extDesc3
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc3.Equals(value) Then
        _extDesc3 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc4() As String
    Get
      Return _extDesc4
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc4.Equals(value) Then
        _extDesc4 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc5() As String
    Get
      Return _extDesc5
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc5.Equals(value) Then
        _extDesc5 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc6() As String
    Get
      Return _extDesc6
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc6.Equals(value) Then
        _extDesc6 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc7() As String
    Get
      Return _extDesc7
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc7.Equals(value) Then
        _extDesc7 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc8() As String
    Get
      Return _extDesc8
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc8.Equals(value) Then
        _extDesc8 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ExtDesc9() As String
    Get
      Return _extDesc9
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _extDesc9.Equals(value) Then
        _extDesc9 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public ReadOnly Property UpdatedBy() As String
    Get
      Return _updatedBy
    End Get
  End Property


  ''' <summary>
  ''' CSLA takes this as the object's identity, which is the contract number alone, without the
  ''' version.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object

    Return _ctrNo

  End Function

  ''' <summary>
  ''' Compares the trimmed contract number with the trimmed text of the argument, using VB's string
  ''' relational operators. The version plays no part, so "C-1 " against " C-1" gives 0. A Nothing
  ''' argument throws when ToString is called.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

    Dim ID As String = IDObject.ToString
    Dim s As String = ID.Trim
    If _ctrNo.Trim < s Then
      Return -1
    ElseIf _ctrNo.Trim > s Then
      Return 1
    Else
      Return 0
    End If

  End Function

  ''' <summary>
  ''' Builds the validation rules from the class schema instead of a fixed list. Changing a field's
  ''' Required flag, RegexPattern or lookup mapping in the schema changes validation here without
  ''' editing this method.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()

    For Each aCf As ClassField In ClassSchema(Of ELC)._fieldList
      ' The last argument is the rule priority, and CSLA runs lower priorities first: required
      ' (0), then regex and employee code (1), then the lookup check (2). With CSLA's default
      ' settings a failure stops the rules of later priorities for that field.
      If aCf.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, aCf.FieldName, 0)
      If Not String.IsNullOrEmpty(aCf.RegexPattern) Then _
      ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(aCf.FieldName, aCf.RegexPattern), 1)
      ' A field named in CATMAPInfoList is checked against live codes in LKUInfoList. Because of
      ' the ElseIf, EmplCode gets the employee-code rule only when it is not such a field.
      If CATMAPInfoList.ContainsCode(aCf.FieldName) Then
        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, aCf.FieldName, 2)
      ElseIf aCf.FieldName = "EmplCode" Then
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
      End If
    Next
    MyBase.AddBusinessRules()
  End Sub

  ''' <summary>
  ''' Builds an instance with New rather than through the data portal, so no number is assigned and
  ''' no existence check runs. CheckRules makes broken rules visible before any edit.
  ''' </summary>
  Public Shared Function BlankELC() As ELC
    Dim aELC As ELC = New ELC
    aELC.ValidationRules.CheckRules()
    Return aELC
  End Function

  Public Shared Function NewELC(ByVal pCtrNo As String) As ELC

    ' Any stored row whose first 23 characters match blocks creation, whatever its version. The
    ' refusal is a SecurityException carrying the NOACCESS text, not a validation error.
    If KeyDuplicated(pCtrNo) Then Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("ELC")))
    ' The data portal then calls DataPortal_Create. It is marked RunLocal, so it executes on the
    ' calling side.
    Return DataPortal.Create(Of ELC)(New Criteria(pCtrNo))

  End Function

  ''' <summary>
  ''' Trims both ends and then calls NewELC. NewELC passes the number to Criteria untrimmed, and
  ''' KeyDuplicated trims only the end. A Nothing ID throws on Trim.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As ELC

    Dim s As String = ID.Trim
    Return NewELC(s)

  End Function

  ''' <summary>
  ''' The number is used as given. A value longer than 23 characters, ignoring trailing spaces,
  ''' cannot match, because the query compares it with a 23-character substring.
  ''' </summary>
  Public Shared Function GetELC(ByVal pCtrNo As String) As ELC

    Return DataPortal.Fetch(Of ELC)(New Criteria(pCtrNo))

  End Function

  ''' <summary>
  ''' Trims the ID before fetching. GetBO1 in the generic interface comes here, so its IDs are
  ''' trimmed too.
  ''' </summary>
  Public Shared Function GetBO(ByVal ID As String) As ELC

    Dim s As String = ID.Trim
    Return GetELC(s)

  End Function

  ''' <summary>
  ''' Deletes every version of the contract from both tables without loading the object first.
  ''' </summary>
  Public Shared Sub DeleteELC(ByVal pCtrNo As String)

    DataPortal.Delete(New Criteria(pCtrNo))

  End Sub

  Public Overrides Function Save() As ELC

    ' Saving an unchanged object is an error, not a no-op. Setting a property to its current value
    ' leaves the object clean, so a save after that gets NOTDIRTY.
    If Not Me.IsDirty Then
      Throw New ValidationException(ResStr("NOTDIRTY"))
    End If
    ' IsSavable also requires the object to be valid, so any broken schema rule stops the save
    ' here with the INVALID text.
    If Not Me.IsSavable Then
      Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("ELC")))
    End If
    ' ApplyEdit commits any open BeginEdit levels, so no undo snapshot is carried into the save.
    ApplyEdit()
    ' The cached list is cleared on the calling side before the save.
    ' DataPortal_OnDataPortalInvokeComplete clears it again on the server.
    ELCInfoList.InvalidateCache()
    ' CSLA returns the saved object from the data portal, and it can be a different instance from
    ' Me.
    Return MyBase.Save

  End Function

  ''' <summary>
  ''' Copies every field through CSLA's clone, then turns the copy into a new contract with the
  ''' trimmed number, an empty status and version "01". The suspend flag, notes, updater and all
  ''' values carry over. Unlike NewELC, no existence check runs.
  ''' </summary>
  Public Function CloneELC(ByVal ID As String) As ELC

    Dim aELC As ELC = MyBase.Clone()
    Dim s As String = ID.Trim
    aELC._ctrNo = s
    aELC._ctrStatus = String.Empty
    aELC._version = "01"
    ' MarkNew sends the next Save to DataPortal_Insert. It also marks the object dirty, so Save
    ' does not reject the copy with NOTDIRTY.
    aELC.MarkNew()
    ' Rules are checked again because the number and status were changed on the fields directly,
    ' not through the setters.
    aELC.ValidationRules.CheckRules()
    aELC.ApplyEdit()
    Return aELC

  End Function

  ''' <summary>
  ''' Only the number is set. Every other field keeps the value it was initialised with, and that
  ''' includes _version.
  ''' </summary>
  <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)

    _ctrNo = criteria._ctrNo
    ValidationRules.CheckRules()

  End Sub

  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

    Using ctx As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
        ' The join matches the full CTR_NO, version included, while the filter compares only the
        ' first 23 characters. SQL Server ignores trailing spaces in = comparisons, so a parameter
        ' C-100 matches a stored prefix of C-100 padded with spaces to 23 characters.
        cm.CommandText = "SELECT c.*, e.* FROM velvatix_HR_EMPL_CONTRACT c LEFT OUTER JOIN velvatix_HR_EMPL_CONTRACT_EXT e ON c.DTB = e.DTB AND c.CTR_NO = e.CTR_NO " & vbLf &
     " WHERE c.DTB='" & _DTB & "' AND substring(c.CTR_NO,1,23) = @CTR_NO "
        ' A Nothing number is sent as an empty string, not DBNull. It can then match only a prefix
        ' made entirely of spaces.
        cm.Parameters.AddWithValue("@CTR_NO", If(criteria._ctrNo, String.Empty))
        Using dr As New SafeDataReader(cm.ExecuteReader)
          ' Only the first row returned is loaded. Both fetch helpers read that same row. Because
          ' c.* comes before e.*, a column name shared by both tables, such as CTR_NO, resolves to
          ' the main table's column.
          If dr.Read Then
            Me.FetchObject(dr) : FetchObject_Extended(dr)
          End If
          ' MarkOld runs even when no row was read. The object then counts as existing, and a
          ' later Save goes to DataPortal_Update.
          MarkOld()
        End Using

      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Copies the main-table columns of the current row into the fields and splits the two packed
  ''' columns. Each text column loses its trailing spaces, so later setter comparisons are not
  ''' thrown off by padding.
  ''' </summary>
  Private Sub FetchObject(ByVal dr As SafeDataReader)

    ' CTR_NO holds the contract part and the version together. GetSubData takes each part out
    ' using the schema's layout, the same layout SetSubData uses when saving.
    Dim s As String = dr.GetString("CTR_NO")
    _ctrNo = ClassSchema(Of ELC).GetSubData("_ctrNo", s).Trim
    _version = ClassSchema(Of ELC).GetSubData("_version", s).Trim
    _emplCode = dr.GetString("EMPL_CODE").TrimEnd
    _ctrType = dr.GetString("CTR_TYPE").TrimEnd
    ' Date columns are integers. Their text form is handed to the date object, which interprets
    ' it.
    _issuedDate.Text = CStr(dr.GetInt32("ISSUED_DATE"))
    _expiryDate.Text = CStr(dr.GetInt32("EXPIRY_DATE"))
    ' CTR_STATUS packs the release status and the suspend flag. They are split here and recombined
    ' by SetSubData on save and by GetFullStatus in Approve.
    s = dr.GetString("CTR_STATUS")
    _ctrStatus = ClassSchema(Of ELC).GetSubData("_ctrStatus", s).Trim
    _suspend = ClassSchema(Of ELC).GetSubData("_suspend", s).Trim
    ' CStr formats decimals with the current culture, so the float wrapper receives
    ' culture-formatted text.
    _baseSalary.Text = CStr(dr.GetDecimal("BASE_SALARY"))
    _convCode = dr.GetString("CONV_CODE").TrimEnd
    _value0.Text = CStr(dr.GetDecimal("VALUE0"))
    _value1.Text = CStr(dr.GetDecimal("VALUE1"))
    _value2.Text = CStr(dr.GetDecimal("VALUE2"))
    _value3.Text = CStr(dr.GetDecimal("VALUE3"))
    _value4.Text = CStr(dr.GetDecimal("VALUE4"))
    _value5.Text = CStr(dr.GetDecimal("VALUE5"))
    _value6.Text = CStr(dr.GetDecimal("VALUE6"))
    _value7.Text = CStr(dr.GetDecimal("VALUE7"))
    _value8.Text = CStr(dr.GetDecimal("VALUE8"))
    _value9.Text = CStr(dr.GetDecimal("VALUE9"))
    _bankAcc = dr.GetString("BANK_ACC").TrimEnd
    _beneficiary = dr.GetString("BENEFICIARY").TrimEnd
    _bankName = dr.GetString("BANK_NAME").TrimEnd
    _bankBranch = dr.GetString("BANK_BRANCH").TrimEnd
    _bankSortCode = dr.GetString("BANK_SORT_CODE").TrimEnd
    _notes = dr.GetString("NOTES").TrimEnd
    _extDesc0 = dr.GetString("EXT_DESC0").TrimEnd
    _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
    _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
    _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
    _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd
    _extDesc5 = dr.GetString("EXT_DESC5").TrimEnd
    _extDesc6 = dr.GetString("EXT_DESC6").TrimEnd
    _extDesc7 = dr.GetString("EXT_DESC7").TrimEnd
    _extDesc8 = dr.GetString("EXT_DESC8").TrimEnd
    _extDesc9 = dr.GetString("EXT_DESC9").TrimEnd
    ' EffectiveDate is loaded from UPDATED, the same column AddInsertParameters writes it back to.
    _effectiveDate.Text = CStr(dr.GetInt32("UPDATED"))
    _updatedBy = dr.GetString("UPDATED_BY").TrimEnd

  End Sub

  ''' <summary>
  ''' Reads the extension columns of the same joined row. When no extension row exists, the outer
  ''' join yields NULLs, and SafeDataReader turns these into 0 and empty strings. The object still
  ''' loads, and the next save sends zeros and blanks for those columns.
  ''' </summary>
  Private Sub FetchObject_Extended(ByVal dr As SafeDataReader)

    _elcValue01.Text = CStr(dr.GetDecimal("ELC_VALUE01"))
    _elcValue02.Text = CStr(dr.GetDecimal("ELC_VALUE02"))
    _elcValue03.Text = CStr(dr.GetDecimal("ELC_VALUE03"))
    _elcValue04.Text = CStr(dr.GetDecimal("ELC_VALUE04"))
    _elcValue05.Text = CStr(dr.GetDecimal("ELC_VALUE05"))
    _elcValue06.Text = CStr(dr.GetDecimal("ELC_VALUE06"))
    _elcValue07.Text = CStr(dr.GetDecimal("ELC_VALUE07"))
    _elcValue08.Text = CStr(dr.GetDecimal("ELC_VALUE08"))
    _elcValue09.Text = CStr(dr.GetDecimal("ELC_VALUE09"))
    _elcValue10.Text = CStr(dr.GetDecimal("ELC_VALUE10"))
    _elcValue11.Text = CStr(dr.GetDecimal("ELC_VALUE11"))
    _elcValue12.Text = CStr(dr.GetDecimal("ELC_VALUE12"))
    _elcValue13.Text = CStr(dr.GetDecimal("ELC_VALUE13"))
    _elcValue14.Text = CStr(dr.GetDecimal("ELC_VALUE14"))
    _elcValue15.Text = CStr(dr.GetDecimal("ELC_VALUE15"))
    _elcValue16.Text = CStr(dr.GetDecimal("ELC_VALUE16"))
    _elcValue17.Text = CStr(dr.GetDecimal("ELC_VALUE17"))
    _elcValue18.Text = CStr(dr.GetDecimal("ELC_VALUE18"))
    _elcValue19.Text = CStr(dr.GetDecimal("ELC_VALUE19"))
    _elcValue20.Text = CStr(dr.GetDecimal("ELC_VALUE20"))
    _elcValue21.Text = CStr(dr.GetDecimal("ELC_VALUE21"))
    _elcValue22.Text = CStr(dr.GetDecimal("ELC_VALUE22"))
    _elcValue23.Text = CStr(dr.GetDecimal("ELC_VALUE23"))
    _elcValue24.Text = CStr(dr.GetDecimal("ELC_VALUE24"))
    _elcValue25.Text = CStr(dr.GetDecimal("ELC_VALUE25"))
    _elcValue26.Text = CStr(dr.GetDecimal("ELC_VALUE26"))
    _elcValue27.Text = CStr(dr.GetDecimal("ELC_VALUE27"))
    _elcValue28.Text = CStr(dr.GetDecimal("ELC_VALUE28"))
    _elcValue29.Text = CStr(dr.GetDecimal("ELC_VALUE29"))
    _elcValue30.Text = CStr(dr.GetDecimal("ELC_VALUE30"))
    _elcValue31.Text = CStr(dr.GetDecimal("ELC_VALUE31"))
    _elcValue32.Text = CStr(dr.GetDecimal("ELC_VALUE32"))
    _elcValue33.Text = CStr(dr.GetDecimal("ELC_VALUE33"))
    _elcValue34.Text = CStr(dr.GetDecimal("ELC_VALUE34"))
    _elcValue35.Text = CStr(dr.GetDecimal("ELC_VALUE35"))
    _elcValue36.Text = CStr(dr.GetDecimal("ELC_VALUE36"))
    _elcValue37.Text = CStr(dr.GetDecimal("ELC_VALUE37"))
    _elcValue38.Text = CStr(dr.GetDecimal("ELC_VALUE38"))
    _elcValue39.Text = CStr(dr.GetDecimal("ELC_VALUE39"))
    ' Extension dates are integers as well and reach the date objects as text.
    _elcDate0.Text = CStr(dr.GetInt32("ELC_DATE0"))
    _elcDate1.Text = CStr(dr.GetInt32("ELC_DATE1"))
    _elcDate2.Text = CStr(dr.GetInt32("ELC_DATE2"))
    _elcDate3.Text = CStr(dr.GetInt32("ELC_DATE3"))
    _elcDate4.Text = CStr(dr.GetInt32("ELC_DATE4"))
    _elcDate5.Text = CStr(dr.GetInt32("ELC_DATE5"))
    _elcDate6.Text = CStr(dr.GetInt32("ELC_DATE6"))
    _elcDate7.Text = CStr(dr.GetInt32("ELC_DATE7"))
    _elcDate8.Text = CStr(dr.GetInt32("ELC_DATE8"))
    _elcDate9.Text = CStr(dr.GetInt32("ELC_DATE9"))
    _elcPeriod1.Text = CStr(dr.GetInt32("ELC_PERIOD1"))
    _elcPeriod2.Text = CStr(dr.GetInt32("ELC_PERIOD2"))
    _elcPeriod3.Text = CStr(dr.GetInt32("ELC_PERIOD3"))
    _elcPeriod4.Text = CStr(dr.GetInt32("ELC_PERIOD4"))
    _elcPeriod5.Text = CStr(dr.GetInt32("ELC_PERIOD5"))
    _ncElc0 = dr.GetString("NC_ELC0").TrimEnd
    _ncElc1 = dr.GetString("NC_ELC1").TrimEnd
    _ncElc2 = dr.GetString("NC_ELC2").TrimEnd
    _ncElc3 = dr.GetString("NC_ELC3").TrimEnd
    _ncElc4 = dr.GetString("NC_ELC4").TrimEnd
    _ncElc5 = dr.GetString("NC_ELC5").TrimEnd
    _ncElc6 = dr.GetString("NC_ELC6").TrimEnd
    _ncElc7 = dr.GetString("NC_ELC7").TrimEnd
    _ncElc8 = dr.GetString("NC_ELC8").TrimEnd
    _ncElc9 = dr.GetString("NC_ELC9").TrimEnd

  End Sub

  Protected Overrides Sub DataPortal_Insert()

    Using ctx As ConnectionManager = ConnectionManager.GetManager
      ' Both commands come from the same ConnectionManager, so the two procedures run on one
      ' connection. The main row is written first, then the extension row.
      Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_ELC_InsertUpdate"
        AddInsertParameters(cm)
        ' If this call throws, the exception leaves the method before the extension procedure
        ' runs.
        cm.ExecuteNonQuery()
      End Using
      Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_ECE_InsertUpdate"
        AddInsertParameters_Extended(cm)
        cm.ExecuteNonQuery()
      End Using

    End Using

  End Sub

  ''' <summary>
  ''' The CTR_NO parameter uses the same SubData layout that FetchObject splits. Objects from
  ''' DataPortal_Create have an empty _version, which Nz also guards before SetSubData.
  ''' </summary>
  Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

    ' _DTB is passed as a parameter here, while the fetch, delete and status queries put it into
    ' the SQL text.
    cm.Parameters.AddWithValue("@DTB", _DTB)
    ' s starts empty, and SetSubData writes the contract part and then the version into it to form
    ' the full stored number.
    Dim s As String = String.Empty
    ClassSchema(Of ELC).SetSubData("_ctrNo", _ctrNo, s)
    ClassSchema(Of ELC).SetSubData("_version", Nz(_version, String.Empty), s)
    cm.Parameters.AddWithValue("@CTR_NO", s)
    ' Strings are trimmed at both ends when saved, whereas FetchObject trims only the end, so
    ' leading spaces a user types are dropped on save.
    cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
    cm.Parameters.AddWithValue("@CTR_TYPE", _ctrType.Trim)
    cm.Parameters.AddWithValue("@ISSUED_DATE", _issuedDate.DBValue)
    cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
    ' s is reset so the status is packed from an empty string, not on top of the contract number
    ' built above.
    s = String.Empty
    ClassSchema(Of ELC).SetSubData("_ctrStatus", _ctrStatus, s)
    ClassSchema(Of ELC).SetSubData("_suspend", _suspend, s)
    cm.Parameters.AddWithValue("@CTR_STATUS", s)
    cm.Parameters.AddWithValue("@BASE_SALARY", _baseSalary.DBValue)
    cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
    cm.Parameters.AddWithValue("@VALUE0", _value0.DBValue)
    cm.Parameters.AddWithValue("@VALUE1", _value1.DBValue)
    cm.Parameters.AddWithValue("@VALUE2", _value2.DBValue)
    cm.Parameters.AddWithValue("@VALUE3", _value3.DBValue)
    cm.Parameters.AddWithValue("@VALUE4", _value4.DBValue)
    cm.Parameters.AddWithValue("@VALUE5", _value5.DBValue)
    cm.Parameters.AddWithValue("@VALUE6", _value6.DBValue)
    cm.Parameters.AddWithValue("@VALUE7", _value7.DBValue)
    cm.Parameters.AddWithValue("@VALUE8", _value8.DBValue)
    cm.Parameters.AddWithValue("@VALUE9", _value9.DBValue)
    cm.Parameters.AddWithValue("@BANK_ACC", _bankAcc.Trim)
    cm.Parameters.AddWithValue("@BENEFICIARY", _beneficiary.Trim)
    cm.Parameters.AddWithValue("@BANK_NAME", _bankName.Trim)
    cm.Parameters.AddWithValue("@BANK_BRANCH", _bankBranch.Trim)
    cm.Parameters.AddWithValue("@BANK_SORT_CODE", _bankSortCode.Trim)
    cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC6", _extDesc6.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC7", _extDesc7.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC8", _extDesc8.Trim)
    cm.Parameters.AddWithValue("@EXT_DESC9", _extDesc9.Trim)
    ' UPDATED_BY always gets the current user code, never the loaded _updatedBy, so every save
    ' records the saving user.
    cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
    ' @UPDATED carries EffectiveDate.
    cm.Parameters.AddWithValue("@UPDATED", _effectiveDate.DBValue)

  End Sub

  ''' <summary>
  ''' Sends the key, the employee code and every extension value. The key is packed exactly as in
  ''' AddInsertParameters, so both rows get the same CTR_NO and the fetch join finds them again.
  ''' </summary>
  Private Sub AddInsertParameters_Extended(ByVal cm As SqlClient.SqlCommand)

    cm.Parameters.AddWithValue("@DTB", _DTB)
    Dim s As String = String.Empty
    ClassSchema(Of ELC).SetSubData("_ctrNo", _ctrNo, s)
    ClassSchema(Of ELC).SetSubData("_version", Nz(_version, String.Empty), s)
    cm.Parameters.AddWithValue("@CTR_NO", s)
    cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
    ' ELC_VALUE01 to ELC_VALUE39, ELC_DATE0 to ELC_DATE9, ELC_PERIOD1 to ELC_PERIOD5 and NC_ELC0
    ' to NC_ELC9 follow in field order.
    cm.Parameters.AddWithValue("@ELC_VALUE01", _elcValue01.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE02", _elcValue02.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE03", _elcValue03.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE04", _elcValue04.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE05", _elcValue05.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE06", _elcValue06.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE07", _elcValue07.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE08", _elcValue08.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE09", _elcValue09.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE10", _elcValue10.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE11", _elcValue11.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE12", _elcValue12.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE13", _elcValue13.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE14", _elcValue14.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE15", _elcValue15.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE16", _elcValue16.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE17", _elcValue17.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE18", _elcValue18.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE19", _elcValue19.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE20", _elcValue20.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE21", _elcValue21.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE22", _elcValue22.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE23", _elcValue23.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE24", _elcValue24.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE25", _elcValue25.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE26", _elcValue26.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE27", _elcValue27.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE28", _elcValue28.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE29", _elcValue29.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE30", _elcValue30.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE31", _elcValue31.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE32", _elcValue32.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE33", _elcValue33.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE34", _elcValue34.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE35", _elcValue35.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE36", _elcValue36.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE37", _elcValue37.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE38", _elcValue38.DBValue)
    cm.Parameters.AddWithValue("@ELC_VALUE39", _elcValue39.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE0", _elcDate0.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE1", _elcDate1.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE2", _elcDate2.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE3", _elcDate3.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE4", _elcDate4.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE5", _elcDate5.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE6", _elcDate6.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE7", _elcDate7.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE8", _elcDate8.DBValue)
    cm.Parameters.AddWithValue("@ELC_DATE9", _elcDate9.DBValue)
    cm.Parameters.AddWithValue("@ELC_PERIOD1", _elcPeriod1.DBValue)
    cm.Parameters.AddWithValue("@ELC_PERIOD2", _elcPeriod2.DBValue)
    cm.Parameters.AddWithValue("@ELC_PERIOD3", _elcPeriod3.DBValue)
    cm.Parameters.AddWithValue("@ELC_PERIOD4", _elcPeriod4.DBValue)
    cm.Parameters.AddWithValue("@ELC_PERIOD5", _elcPeriod5.DBValue)
    cm.Parameters.AddWithValue("@NC_ELC0", _ncElc0.Trim)
    cm.Parameters.AddWithValue("@NC_ELC1", _ncElc1.Trim)
    cm.Parameters.AddWithValue("@NC_ELC2", _ncElc2.Trim)
    cm.Parameters.AddWithValue("@NC_ELC3", _ncElc3.Trim)
    cm.Parameters.AddWithValue("@NC_ELC4", _ncElc4.Trim)
    cm.Parameters.AddWithValue("@NC_ELC5", _ncElc5.Trim)
    cm.Parameters.AddWithValue("@NC_ELC6", _ncElc6.Trim)
    cm.Parameters.AddWithValue("@NC_ELC7", _ncElc7.Trim)
    cm.Parameters.AddWithValue("@NC_ELC8", _ncElc8.Trim)
    cm.Parameters.AddWithValue("@NC_ELC9", _ncElc9.Trim)

  End Sub

  Protected Overrides Sub DataPortal_Update()

    ' Updates take the same path as inserts. Both stored procedures receive the full parameter set
    ' whether or not the object is new.
    DataPortal_Insert()

  End Sub

  Protected Overrides Sub DataPortal_DeleteSelf()

    ' Deletes by contract number only, so every version is removed, not just the loaded one.
    DataPortal_Delete(New Criteria(_ctrNo))

  End Sub

  ''' <summary>
  ''' The batch deletes every version of the contract from the main table because it matches on the
  ''' 23-character prefix. The extension rows are matched on the same prefix, taken from the
  ''' criteria.
  ''' </summary>
  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using ctx As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
        ' The XML literal is used as a multi-line string. Values in <%= %> become part of the SQL
        ' text, while @CTR_NO is a real parameter.
        cm.CommandText = <SqlText>DELETE velvatix_HR_EMPL_CONTRACT WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=@CTR_NO 
DELETE velvatix_HR_EMPL_CONTRACT_EXT WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=@CTR_NO
</SqlText>.Value.Trim
        ' As in the fetch, a Nothing number becomes an empty string, and trailing spaces are
        ' ignored when it is compared with the 23-character prefix.
        cm.Parameters.AddWithValue("@CTR_NO", If(criteria._ctrNo, String.Empty))
        ' Both DELETE statements run as one batch on this one command, main table first.
        cm.ExecuteNonQuery()

      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Runs at the end of every data portal call, fetches included.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

    ' Only the server side clears the cache here. On a client this does nothing, and Save clears
    ' the cache there before calling out.
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      ELCInfoList.InvalidateCache()
    End If

  End Sub

  Public Shared Function Exists(ByVal pCtrNo As String) As Boolean

    ' Performs the same prefix check that NewELC uses before creating, so Exists is true for any
    ' version of the number.
    Return KeyDuplicated(pCtrNo)

  End Function

  ''' <summary>
  ''' Any version counts as a duplicate because only the 23-character prefix is compared. The filter
  ''' is on velvatixContext.CurrentBECode, not on _DTB. Only trailing spaces are removed, so leading
  ''' spaces stay in the number. A Nothing argument throws.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pCtrNo As String) As Boolean

    pCtrNo = pCtrNo.TrimEnd
    ' Single quotes are doubled, so a number such as AB'C-1 becomes N'AB''C-1' in the text. The N
    ' prefix makes it a Unicode literal.
    Dim scp As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_CONTRACT WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND  substring(CTR_NO,1,23)=N'<%= Replace(pCtrNo, "'", "''") %>'</SqlText>.Value.Trim
    ' Any count above zero is a duplicate, so the number of matching rows matters only past zero.
    Return SQLCommander.GetScalarInteger(scp) > 0

  End Function

  Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

    ' Lets the generic part framework clone through CloneELC, which trims the new ID and resets
    ' status and version.
    Return CloneELC(newId)

  End Function

  Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO

    ' Returns Object for the generic interface and goes through GetBO, so the ID is trimmed before
    ' fetching.
    Return GetBO(id)

  End Function

  Public Function myCommands() As String() Implements IGenPartObject.myCommands

    ' Adds this contract's commands after the standard reference commands. The strings are
    ' returned exactly as written, including the spelling "Seperator", so any caller matching on
    ' them must use the same text.
    Dim cmds As List(Of String) = StandardReferenceCommands.ToList
    cmds.Add("Seperator")
    cmds.Add("Release")
    cmds.Add("Lock")
    cmds.Add("NewRevision")
    Return cmds.ToArray

  End Function

  Public Function myFullName() As String Implements IGenPartObject.myFullName

    ' Namespace-qualified name of the ELC type.
    Return GetType(ELC).ToString

  End Function

  Public Function myName() As String Implements IGenPartObject.myName

    ' Leaf is applied to the qualified type name. Get_DOL_Reference and Get_TransType build on the
    ' same call.
    Return GetType(ELC).ToString.Leaf

  End Function

  Public Function myQueryList() As IList Implements IGenPartObject.myQueryList

    Return ELCInfoList.GetELCInfoList

  End Function

  Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

    ' Joins the short type name, '#', and the contract number without its version. With a short
    ' name of ELC and number C-100, this gives ELC#C-100.
    Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _ctrNo)

  End Function

  Public Function Get_TransType() As String Implements IDocLink.Get_TransType

    ' String.Format with only a format string returns that text, so the result is the short type
    ' name.
    Return String.Format(Me.GetType.ToString.Leaf)

  End Function

#End Region

#Region " ILockable"

  Public Function isLocked() As Boolean Implements ILockable.isLocked

    ' The lock state follows the release status only: a released contract reports locked.
    Return IsReleased()

  End Function

  Public Function isLockedBy() As String Implements ILockable.isLockedBy

    ' Reports the user who last saved the contract, as loaded from UPDATED_BY.
    Return _updatedBy

  End Function

  Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily

    ' No family lock state is kept, so the answer is always False.
    Return False

  End Function

  Public Function LockingMessage() As String Implements ILockable.LockingMessage

    ' The English sentence is the ResStr key. CheckStatusBeforeEditing and Approve show this text
    ' when a contract is already released.
    Return ResStr("This contract has been released, no further editing")

  End Function

  Public Function LockMe() As Boolean Implements ILockable.LockMe

    ' Reports success without changing anything; isLocked depends only on the release status.
    Return True

  End Function

  Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily

    ' Also reports success without changing anything.
    Return True

  End Function

  ''' <summary>
  ''' Toggles the suspend flag and prepends a stamp to the notes, then saves and writes an audit
  ''' entry when contract auditing is on. The stamp holds the user code, "lock" or "unlock", and the
  ''' day, month and two-digit year. Going through the properties rather than the fields marks the
  ''' object dirty, so Save does not throw NOTDIRTY.
  ''' </summary>
  Public Sub SwitchSuspend()
    ' Any _suspend text that matches the regex "S" counts as suspended and is cleared. Any other
    ' value becomes "S".
    If _suspend.MatchesRegExp("S", True) Then
      Suspend = ""
      ' The stamp goes in front of the old notes and ends with a comma, so the newest stamp comes
      ' first.
      Notes = String.Format("{0} unlock {1:dd/MM/yy},", velvatixContext.CurrentUserCode, Today) & _notes
    Else
      Suspend = "S"
      Notes = String.Format("{0} lock {1:dd/MM/yy},", velvatixContext.CurrentUserCode, Today) & _notes
    End If
    ' Save throws when a schema rule is broken, and in that case no audit entry is written.
    Save()
    ' In this one-line form the Else belongs to the inner If. With auditing on, the entry is Lock
    ' when the flag is now "S" and UnLock otherwise.
    If AUDInfo.GetAUDInfo.AudELC Then If Suspend = "S" Then ALOG.Log(Me, "Lock") Else ALOG.Log(Me, "UnLock")
  End Sub

#End Region


  ''' <summary>
  ''' Reads format the float with "#,###.#####": group separators, up to five decimals and no forced
  ''' digits. So 1234.5 shows as 1,234.5, 1.234567 as 1.23457, 0.5 as .5 and zero as an empty
  ''' string, with separators from the current culture. Writes go through Text.
  ''' </summary>
  Public Property ElcValue01() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue01.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue01.Equals(value) Then
        _elcValue01.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' ElcValue02 to ElcValue39 repeat the ElcValue01 pattern, each for its own extension column.
  ''' </summary>
  Public Property ElcValue02() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue02.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue02.Equals(value) Then
        _elcValue02.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue03() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue03.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue03.Equals(value) Then
        _elcValue03.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue04() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue04.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue04.Equals(value) Then
        _elcValue04.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue05() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue05.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue05.Equals(value) Then
        _elcValue05.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue06() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue06.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue06.Equals(value) Then
        _elcValue06.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue07() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue07.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue07.Equals(value) Then
        _elcValue07.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue08() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue08.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue08.Equals(value) Then
        _elcValue08.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue09() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue09.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue09.Equals(value) Then
        _elcValue09.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue10() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue10.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue10.Equals(value) Then
        _elcValue10.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue11() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue11.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue11.Equals(value) Then
        _elcValue11.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue12() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue12.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue12.Equals(value) Then
        _elcValue12.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue13() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue13.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue13.Equals(value) Then
        _elcValue13.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue14() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue14.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue14.Equals(value) Then
        _elcValue14.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue15() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue15.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue15.Equals(value) Then
        _elcValue15.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue16() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue16.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue16.Equals(value) Then
        _elcValue16.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue17() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue17.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue17.Equals(value) Then
        _elcValue17.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue18() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue18.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue18.Equals(value) Then
        _elcValue18.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue19() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue19.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue19.Equals(value) Then
        _elcValue19.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue20() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue20.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue20.Equals(value) Then
        _elcValue20.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue21() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue21.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue21.Equals(value) Then
        _elcValue21.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue22() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue22.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue22.Equals(value) Then
        _elcValue22.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue23() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue23.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue23.Equals(value) Then
        _elcValue23.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue24() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue24.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue24.Equals(value) Then
        _elcValue24.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue25() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue25.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue25.Equals(value) Then
        _elcValue25.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue26() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue26.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue26.Equals(value) Then
        _elcValue26.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue27() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue27.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue27.Equals(value) Then
        _elcValue27.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue28() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue28.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue28.Equals(value) Then
        _elcValue28.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue29() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue29.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue29.Equals(value) Then
        _elcValue29.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue30() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue30.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue30.Equals(value) Then
        _elcValue30.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue31() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue31.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue31.Equals(value) Then
        _elcValue31.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue32() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue32.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue32.Equals(value) Then
        _elcValue32.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue33() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue33.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue33.Equals(value) Then
        _elcValue33.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue34() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue34.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue34.Equals(value) Then
        _elcValue34.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue35() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue35.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue35.Equals(value) Then
        _elcValue35.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue36() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue36.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue36.Equals(value) Then
        _elcValue36.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue37() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue37.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue37.Equals(value) Then
        _elcValue37.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue38() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue38.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue38.Equals(value) Then
        _elcValue38.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcValue39() As String
    Get
      Return String.Format("{0:#,###.#####}", _elcValue39.Float)
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcValue39.Equals(value) Then
        _elcValue39.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The extension dates exchange text the same way IssuedDate does, with the same no-change check
  ''' before assigning.
  ''' </summary>
  Public Property ElcDate0() As String
    Get
      Return _elcDate0.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate0.Equals(value) Then
        _elcDate0.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate1() As String
    Get
      Return _elcDate1.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate1.Equals(value) Then
        _elcDate1.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate2() As String
    Get
      Return _elcDate2.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate2.Equals(value) Then
        _elcDate2.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate3() As String
    Get
      Return _elcDate3.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate3.Equals(value) Then
        _elcDate3.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate4() As String
    Get
      Return _elcDate4.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate4.Equals(value) Then
        _elcDate4.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate5() As String
    Get
      Return _elcDate5.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate5.Equals(value) Then
        _elcDate5.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate6() As String
    Get
      Return _elcDate6.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate6.Equals(value) Then
        _elcDate6.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate7() As String
    Get
      Return _elcDate7.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate7.Equals(value) Then
        _elcDate7.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate8() As String
    Get
      Return _elcDate8.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate8.Equals(value) Then
        _elcDate8.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcDate9() As String
    Get
      Return _elcDate9.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcDate9.Equals(value) Then
        _elcDate9.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Periods use the period wrapper's text for both reading and writing. FetchObject_Extended fills
  ''' them from integer columns.
  ''' </summary>
  Public Property ElcPeriod1() As String
    Get
      Return _elcPeriod1.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcPeriod1.Equals(value) Then
        _elcPeriod1.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcPeriod2() As String
    Get
      Return _elcPeriod2.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcPeriod2.Equals(value) Then
        _elcPeriod2.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcPeriod3() As String
    Get
      Return _elcPeriod3.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcPeriod3.Equals(value) Then
        _elcPeriod3.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcPeriod4() As String
    Get
      Return _elcPeriod4.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcPeriod4.Equals(value) Then
        _elcPeriod4.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property ElcPeriod5() As String
    Get
      Return _elcPeriod5.Text
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _elcPeriod5.Equals(value) Then
        _elcPeriod5.Text = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' NcElc0 to NcElc9 are plain extension text columns, trimmed at the end on read and at both ends
  ''' on save.
  ''' </summary>
  Public Property NcElc0() As String
    Get
      Return _ncElc0
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc0.Equals(value) Then
        _ncElc0 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc1() As String
    Get
      Return _ncElc1
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc1.Equals(value) Then
        _ncElc1 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc2() As String
    Get
      Return _ncElc2
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc2.Equals(value) Then
        _ncElc2 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc3() As String
    Get
      Return _ncElc3
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc3.Equals(value) Then
        _ncElc3 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc4() As String
    Get
      Return _ncElc4
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc4.Equals(value) Then
        _ncElc4 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc5() As String
    Get
      Return _ncElc5
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc5.Equals(value) Then
        _ncElc5 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc6() As String
    Get
      Return _ncElc6
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc6.Equals(value) Then
        _ncElc6 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc7() As String
    Get
      Return _ncElc7
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc7.Equals(value) Then
        _ncElc7 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc8() As String
    Get
      Return _ncElc8
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc8.Equals(value) Then
        _ncElc8 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  Public Property NcElc9() As String
    Get
      Return _ncElc9
    End Get
    Set(ByVal value As String)
      CanWriteProperty(True)
      If value Is Nothing Then value = String.Empty
      If Not _ncElc9.Equals(value) Then
        _ncElc9 = value
        PropertyHasChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Builds the full stored number. FitRight is applied to _ctrNo with width 23 and a space fill,
  ''' and the version follows as two digits. With _version "7" the suffix is 07, so the number lines
  ''' up with the substring(1,23) and substring(24,2) split used by the report queries.
  ''' </summary>
  Private Function ContractNo() As String
    Dim n As Integer = _version.ToInteger
    ' A version of zero returns the bare contract number with no version suffix.
    If n = 0 Then
      Return _ctrNo
    Else
      Return FitRight(_ctrNo, 23, " "c) & String.Format("{0:00}", _version.ToInteger)
    End If
  End Function

  ''' <summary>
  ''' Archives the live row and moves it to the next version, then returns the new two-digit
  ''' version. It removes any archive row under the old full number and copies every main row with
  ''' this prefix into the version table. It then raises the version, rewrites the live row's
  ''' number, status and updater, and saves the object.
  ''' </summary>
  Public Function NewVersion() As String

    ' The old full number is read before _version changes, because it identifies the archive row
    ' to replace.
    Dim oldCode As String = ContractNo()
    Dim Statment As String
    Try
      ' The delete comes before the insert, so the archive does not gain a second row under the
      ' old number.
      Statment = <Script>
DELETE velvatix_HR_EMPL_CONTRACT_VER WHERE DTB='<%= _DTB %>' AND CTR_NO=N'<%= Replace(oldCode, "'", "''") %>'

INSERT INTO velvatix_HR_EMPL_CONTRACT_VER SELECT * FROM velvatix_HR_EMPL_CONTRACT WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=N'<%= Replace(_ctrNo, "'", "''") %>'
                         </Script>.Value.Trim
      ' The archive runs first. If it throws, the exception propagates, and neither the version
      ' nor the live row changes.
      SQLCommander.RunInsertUpdate(Statment, "")
    Catch ex As Exception
      Throw
    End Try
    ' The version rises by one and stops at 99, so 01 becomes 02 and 99 stays 99.
    _version = String.Format("{0:00}", (Math.Min(_version.ToInteger + 1, 99)))
    Dim newCode As String = ContractNo()
    ' Renames the live row to the new full number and clears its status in the database.
    ' IsReleased is then false, so a released contract can be edited again at the new version.
    Statment = <Script>UPDATE velvatix_HR_EMPL_CONTRACT SET CTR_STATUS='', UPDATED_BY='<%= velvatixContext.CurrentUserCode %>', CTR_NO=N'<%= Replace(newCode, "'", "''") %>' FROM velvatix_HR_EMPL_CONTRACT WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=N'<%= Replace(_ctrNo, "'", "''") %>'</Script>.Value.Trim
    SQLCommander.RunInsertUpdate(Statment, "")
    ' The field is cleared to match the database, and the object is marked dirty so Save accepts
    ' it. Save then goes through DataPortal_Update, which sends every field to both stored
    ' procedures.
    _ctrStatus = String.Empty
    MarkDirty()
    Save()
    Return _version
  End Function

  Public Sub CheckStatusBeforeEditing()

    ' Callers use this before editing, so a released contract stops with the locking message.
    If IsReleased() Then ExceptionThower.BusinessRuleStop(LockingMessage)

  End Sub

  Public Function IsReleased() As Boolean

    ' The regex is anchored, so only a status that begins with "Released" counts: "Released"
    ' matches, but "Not Released" does not.
    Return _ctrStatus.MatchesRegExp("^Released", True)

  End Function

  ''' <summary>
  ''' Packs the status and the suspend flag into one string, the way AddInsertParameters builds
  ''' CTR_STATUS, and trims it. Approve puts the result straight into its SQL.
  ''' </summary>
  Private Function GetFullStatus() As String

    Dim s As String = String.Empty
    ClassSchema(Of ELC).SetSubData("_ctrStatus", _ctrStatus, s)
    ClassSchema(Of ELC).SetSubData("_suspend", _suspend, s)
    Return s.Trim

  End Function

  ''' <summary>
  ''' Releases the contract. A contract already released stops with the locking message. Otherwise
  ''' it proceeds only when LOCK.LockObject returns True, sets the status in memory, and writes
  ''' status, current user and notes to every main row with this prefix. The object is not marked
  ''' dirty and _notes is not changed.
  ''' </summary>
  Public Sub Approve(ByVal pNotes As String) ' Release
    If IsReleased() Then
      ExceptionThower.BusinessRuleStop(LockingMessage)
    Else
      Dim msg As String = String.Empty
      ' msg is passed to LOCK.LockObject and then shown in the stop message when the call returns
      ' False.
      If LOCK.LockObject(Me, msg) Then
        ' The status is set before the SQL is built, because GetFullStatus reads this field.
        _ctrStatus = "Released"
        ' Notes become pNotes, a comma and the old notes, cut to 1000 characters before quotes are
        ' doubled, so pNotes ok and old notes x give ok,x. The final condition skips rows that
        ' already hold the same full status, so a repeated call changes nothing.
        Dim stm As String = <Script>UPDATE velvatix_HR_EMPL_CONTRACT SET CTR_STATUS='<%= GetFullStatus() %>', UPDATED_BY='<%= velvatixContext.CurrentUserCode %>', NOTES='<%= Replace(Left(pNotes & "," & _notes, 1000), "'", "''") %>' WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=N'<%= Replace(_ctrNo, "'", "''") %>' AND NOT CTR_STATUS ='<%= GetFullStatus() %>'</Script>.Value.Trim
        Try
          SQLCommander.RunInsertUpdate(stm, "")
        Finally
          ' The lock is released even when the update throws.
          LOCK.UnLock(Me)
        End Try
      Else
        ExceptionThower.BusinessRuleStop("Contract is locked for editing by {0}. Please wait until he/she finish", msg)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Builds four tables for a report, in this order: header, EMP, CTR and Revisions. Only the
  ''' header query matches the full stored number from ContractNo. The other contract queries match
  ''' the 23-character prefix and split CTR_NO back into CTR_NO and VERSION columns.
  ''' </summary>
  Public Function GetMyReportDataset() As List(Of DataTable)
    Dim l As New List(Of DataTable)
    Dim oldCode As String = ContractNo()
    ' DISTINCT over the exact full number gives one header row when the live row is found and none
    ' otherwise.
    Dim stm As String = <Script>SELECT DISTINCT [CTR_NO] FROM velvatix_HR_EMPL_CONTRACT WHERE DTB='<%= _DTB %>' AND CTR_NO='<%= Replace(oldCode, "'", "''") %>'</Script>.Value.Trim
    Dim headerTable As DataTable = SQLCommander.Extract(stm, "")
    headerTable.TableName = "header"
    l.Add(headerTable)

    ' Fetches the employee row by the contract's employee code. The EMP type name is passed to the
    ' extractor together with the query.
    Dim Statment As String = <script>SELECT * FROM velvatix_HR_EMPL WHERE DTB = '<%= _DTB %>' AND EMPL_CODE='<%= Replace(_emplCode, "'", "''") %>'
                      </script>.Value.Trim
    Dim EMA As DataTable = SecureSQLCommander.Extract(Statment, GetType(EMP).ToString, "")
    EMA.TableName = "EMP"
    l.Add(EMA)

    ' EFFECTIVE_DATE is an alias of UPDATED, which matches how EffectiveDate is stored. c.* and
    ' x.* follow, so shared column names appear more than once in the result.
    stm = <Script>SELECT substring(c.CTR_NO,1,23) as CTR_NO,substring(c.CTR_NO,24,2) as VERSION, c.UPDATED as EFFECTIVE_DATE, c.* , x.* FROM velvatix_HR_EMPL_CONTRACT c LEFT OUTER JOIN velvatix_HR_EMPL_CONTRACT_EXT x ON c.DTB = x.DTB AND c.CTR_NO = x.CTR_NO WHERE c.DTB='<%= _DTB %>' AND substring(c.CTR_NO,1,23)=N'<%= Replace(_ctrNo, "'", "''") %>'</Script>.Value.Trim
    Dim CTR As DataTable = SecureSQLCommander.Extract(stm, GetType(ELC).ToString, "")
    CTR.TableName = "CTR"
    l.Add(CTR)
    ' Reads the revisions that NewVersion archived into the version table, split the same way as
    ' the live row.
    stm = <Script>SELECT substring(CTR_NO,1,23) as CTR_NO,substring(CTR_NO,24,2) as VERSION, UPDATED as EFFECTIVE_DATE, * FROM velvatix_HR_EMPL_CONTRACT_VER WHERE DTB='<%= _DTB %>' AND substring(CTR_NO,1,23)=N'<%= Replace(_ctrNo, "'", "''") %>'</Script>.Value.Trim
    Dim Rev As DataTable = SecureSQLCommander.Extract(stm, GetType(ELC).ToString, "")
    Rev.TableName = "Revisions"
    l.Add(Rev)
    Return l
  End Function

  ''' <summary>
  ''' Serializable so it can travel through the data portal. It carries the number exactly as given,
  ''' without trimming.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _ctrNo As String = String.Empty

    Public Sub New(ByVal pCtrNo As String)
      _ctrNo = pCtrNo
    End Sub
  End Class

End Class

End Namespace
