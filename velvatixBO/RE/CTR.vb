' Holds one contract record as a CSLA editable business object. Each column is exposed as a
' property whose setter checks write permission, turns Nothing into an empty string and reports
' only real changes, so CSLA can mark the object dirty and rerun that property's rules. Validation
' rules are built from the class field schema. The shared factory methods route creation, loading
' and deletion through the CSLA data portal to the private DataPortal_ methods, which read through
' a LINQ data context and write through a stored procedure. Save requires a dirty, valid object,
' refreshes the CTRInfoList cache and then lets PRO record the contract against its property.
' Loading and deleting are scoped by the _DTB and _SITE fields, while the duplicate check and the
' report queries take their scope from the current Context instead.
Imports System.Linq
Imports System.Linq.Dynamic
Imports System.Web
Imports Csla
Imports velvatix.BO.RE
Imports velvatix.BO.DataAccess
Imports velvatix.Helper

Namespace RE
<Serializable()> _
Partial Public Class CTR
    Inherits BusinessBase(Of CTR)
    Implements IComparable
    Implements IGenPartObject
    Implements IDocLink

    Friend _DTB As String
    Private _SITE As String

    ''' <summary>
    ''' Key of the record; only DataPortal_Create, DataPortal_Fetch and CloneCTR assign it, so it
    ''' has no setter and stays fixed while the object is edited.
    ''' </summary>
    Private _contractId As String
    ''' <summary>
    ''' Marks ContractId as the primary key, not an identity column, for System.ComponentModel data
    ''' binding.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ContractId() As String
        Get
            Return _contractId
        End Get
    End Property

    Private _title As String
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            ' Every setter in this class follows the same steps: CanWriteProperty with True throws
            ' when the current user may not write the property, Nothing is stored as an empty
            ' string so the later Equals and Trim calls have a string to work on, and
            ' PropertyHasChanged runs only on a real change, which marks the object dirty and
            ' rechecks that property's rules.
            CanWriteProperty("Title", True)
            If value Is Nothing Then value = String.Empty
            If Not _title.Equals(value) Then
                _title = value
                PropertyHasChanged("Title")
            End If
        End Set
    End Property

    Private _clientId As String
    Public Property ClientId() As String
        Get
            Return _clientId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClientId", True)
            If value Is Nothing Then value = String.Empty
            If Not _clientId.Equals(value) Then
                _clientId = value
                PropertyHasChanged("ClientId")
            End If
        End Set
    End Property

    Private _propertyId As String
    Public Property PropertyId() As String
        Get
            Return _propertyId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PropertyId", True)
            If value Is Nothing Then value = String.Empty
            If Not _propertyId.Equals(value) Then
                _propertyId = value
                PropertyHasChanged("PropertyId")
            End If
        End Set
    End Property

    Private _emplId As String
    Public Property EmplId() As String
        Get
            Return _emplId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmplId", True)
            If value Is Nothing Then value = String.Empty
            If Not _emplId.Equals(value) Then
                _emplId = value
                PropertyHasChanged("EmplId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored together with Dag in the single SIGNED_BY column: the first ten characters hold this
    ''' value and the next five hold Dag, as split in DataPortal_Fetch and joined in
    ''' AddInsertParameters.
    ''' </summary>
    Private _signedBy As String
    Public Property SignedBy() As String
        Get
            Return _signedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SignedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _signedBy.Equals(value) Then
                _signedBy = value
                PropertyHasChanged("SignedBy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second part of the SIGNED_BY column; see SignedBy for the layout.
    ''' </summary>
    Private _dag As String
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
    ''' Dates are kept in SmartDate and exposed as text; the setter assigns through Text so
    ''' SmartDate does the conversion from the string, and the Equals check against the incoming
    ''' string decides whether a change is reported.
    ''' </summary>
    Private _contrDate As SmartDate
    Public Property ContrDate() As String
        Get
            Return _contrDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContrDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _contrDate.Equals(value) Then
                _contrDate.Text = value
                PropertyHasChanged("ContrDate")
            End If
        End Set
    End Property

    Private _startDate As SmartDate
    Public Property StartDate() As String
        Get
            Return _startDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StartDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _startDate.Equals(value) Then
                _startDate.Text = value
                PropertyHasChanged("StartDate")
            End If
        End Set
    End Property

    Private _endDate As SmartDate
    Public Property EndDate() As String
        Get
            Return _endDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EndDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _endDate.Equals(value) Then
                _endDate.Text = value
                PropertyHasChanged("EndDate")
            End If
        End Set
    End Property

    Private _annualRevDate As SmartDate
    Public Property AnnualRevDate() As String
        Get
            Return _annualRevDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnnualRevDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _annualRevDate.Equals(value) Then
                _annualRevDate.Text = value
                PropertyHasChanged("AnnualRevDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as SmartInt32 and read and written through its Text, so the incoming string, empty or
    ''' not, is handed to that type to interpret rather than checked here.
    ''' </summary>
    Private _notifyDays As SmartInt32
    Public Property NotifyDays() As String
        Get
            Return _notifyDays.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NotifyDays", True)
            If value Is Nothing Then value = String.Empty
            If Not _notifyDays.Equals(value) Then
                _notifyDays.Text = value
                PropertyHasChanged("NotifyDays")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter work on different forms: reading formats the stored number with
    ''' Formating.ToOtherAmountString for the current ConvCode, while writing hands the text to
    ''' SmartFloat, so what is read back is the formatted form, not necessarily the text that was
    ''' set; changing ConvCode changes what this getter returns without touching the number.
    ''' </summary>
    Private _amount As SmartFloat
    Public Property Amount() As String
        Get
            Return Formating.ToOtherAmountString(_amount.Float, _convCode)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty
            If Not _amount.Equals(value) Then
                _amount.Text = value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the unformatted amount from SmartFloat.Float for calculations, free of the currency
    ''' formatting applied by Amount.
    ''' </summary>
    Public Function SAmount() As Decimal
        Return _amount.Float
    End Function

    Private _taxRate As String
    Public Property TaxRate() As String
        Get
            Return _taxRate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaxRate", True)
            If value Is Nothing Then value = String.Empty
            If Not _taxRate.Equals(value) Then
                _taxRate = value
                PropertyHasChanged("TaxRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides being checked by ConvCodeValidator, this code controls how Amount is formatted; it
    ''' is sent to the stored procedure without trimming.
    ''' </summary>
    Private _convCode As String
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Private _paymtTerms As String
    Public Property PaymtTerms() As String
        Get
            Return _paymtTerms
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PaymtTerms", True)
            If value Is Nothing Then value = String.Empty
            If Not _paymtTerms.Equals(value) Then
                _paymtTerms = value
                PropertyHasChanged("PaymtTerms")
            End If
        End Set
    End Property

    Private _paymtDesc As String
    Public Property PaymtDesc() As String
        Get
            Return _paymtDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PaymtDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _paymtDesc.Equals(value) Then
                _paymtDesc = value
                PropertyHasChanged("PaymtDesc")
            End If
        End Set
    End Property

    Private _contrTemplate As String
    Public Property ContrTemplate() As String
        Get
            Return _contrTemplate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContrTemplate", True)
            If value Is Nothing Then value = String.Empty
            If Not _contrTemplate.Equals(value) Then
                _contrTemplate = value
                PropertyHasChanged("ContrTemplate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum-typed, so unlike the string properties there is no Nothing check; DataPortal_Fetch
    ''' falls back to CTRStatus.Draft when the stored value is not a number, and CloneCTR resets it
    ''' to Draft.
    ''' </summary>
    Private _contrStatus As CTRStatus
    Public Property ContrStatus() As CTRStatus
        Get
            Return _contrStatus
        End Get
        Set(ByVal value As CTRStatus)
            CanWriteProperty("ContrStatus", True)
            If Not _contrStatus = value Then
                _contrStatus = value
                PropertyHasChanged("ContrStatus")
            End If
        End Set
    End Property

    Private _notes As String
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
    ''' AnalO0 to AnalO9 and ExtDesc01 to ExtDesc10 are plain text slots mapped one to one onto the
    ''' ANAL_O0 to ANAL_O9 and EXT_DESC01 to EXT_DESC10 columns, trimmed both when read and when
    ''' written.
    ''' </summary>
    Private _analO0 As String
    Public Property AnalO0() As String
        Get
            Return _analO0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO0.Equals(value) Then
                _analO0 = value
                PropertyHasChanged("AnalO0")
            End If
        End Set
    End Property

    Private _analO1 As String
    Public Property AnalO1() As String
        Get
            Return _analO1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO1.Equals(value) Then
                _analO1 = value
                PropertyHasChanged("AnalO1")
            End If
        End Set
    End Property

    Private _analO2 As String
    Public Property AnalO2() As String
        Get
            Return _analO2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO2.Equals(value) Then
                _analO2 = value
                PropertyHasChanged("AnalO2")
            End If
        End Set
    End Property

    Private _analO3 As String
    Public Property AnalO3() As String
        Get
            Return _analO3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO3.Equals(value) Then
                _analO3 = value
                PropertyHasChanged("AnalO3")
            End If
        End Set
    End Property

    Private _analO4 As String
    Public Property AnalO4() As String
        Get
            Return _analO4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO4.Equals(value) Then
                _analO4 = value
                PropertyHasChanged("AnalO4")
            End If
        End Set
    End Property

    Private _analO5 As String
    Public Property AnalO5() As String
        Get
            Return _analO5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO5.Equals(value) Then
                _analO5 = value
                PropertyHasChanged("AnalO5")
            End If
        End Set
    End Property

    Private _analO6 As String
    Public Property AnalO6() As String
        Get
            Return _analO6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO6.Equals(value) Then
                _analO6 = value
                PropertyHasChanged("AnalO6")
            End If
        End Set
    End Property

    Private _analO7 As String
    Public Property AnalO7() As String
        Get
            Return _analO7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO7.Equals(value) Then
                _analO7 = value
                PropertyHasChanged("AnalO7")
            End If
        End Set
    End Property

    Private _analO8 As String
    Public Property AnalO8() As String
        Get
            Return _analO8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO8.Equals(value) Then
                _analO8 = value
                PropertyHasChanged("AnalO8")
            End If
        End Set
    End Property

    Private _analO9 As String
    Public Property AnalO9() As String
        Get
            Return _analO9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalO9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analO9.Equals(value) Then
                _analO9 = value
                PropertyHasChanged("AnalO9")
            End If
        End Set
    End Property

    Private _extDesc01 As String
    Public Property ExtDesc01() As String
        Get
            Return _extDesc01
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc01", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc01.Equals(value) Then
                _extDesc01 = value
                PropertyHasChanged("ExtDesc01")
            End If
        End Set
    End Property

    Private _extDesc02 As String
    Public Property ExtDesc02() As String
        Get
            Return _extDesc02
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc02", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc02.Equals(value) Then
                _extDesc02 = value
                PropertyHasChanged("ExtDesc02")
            End If
        End Set
    End Property

    Private _extDesc03 As String
    Public Property ExtDesc03() As String
        Get
            Return _extDesc03
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc03", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc03.Equals(value) Then
                _extDesc03 = value
                PropertyHasChanged("ExtDesc03")
            End If
        End Set
    End Property

    Private _extDesc04 As String
    Public Property ExtDesc04() As String
        Get
            Return _extDesc04
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc04", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc04.Equals(value) Then
                _extDesc04 = value
                PropertyHasChanged("ExtDesc04")
            End If
        End Set
    End Property

    Private _extDesc05 As String
    Public Property ExtDesc05() As String
        Get
            Return _extDesc05
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc05", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc05.Equals(value) Then
                _extDesc05 = value
                PropertyHasChanged("ExtDesc05")
            End If
        End Set
    End Property

    Private _extDesc06 As String
    Public Property ExtDesc06() As String
        Get
            Return _extDesc06
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc06", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc06.Equals(value) Then
                _extDesc06 = value
                PropertyHasChanged("ExtDesc06")
            End If
        End Set
    End Property

    Private _extDesc07 As String
    Public Property ExtDesc07() As String
        Get
            Return _extDesc07
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc07", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc07.Equals(value) Then
                _extDesc07 = value
                PropertyHasChanged("ExtDesc07")
            End If
        End Set
    End Property

    Private _extDesc08 As String
    Public Property ExtDesc08() As String
        Get
            Return _extDesc08
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc08", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc08.Equals(value) Then
                _extDesc08 = value
                PropertyHasChanged("ExtDesc08")
            End If
        End Set
    End Property

    Private _extDesc09 As String
    Public Property ExtDesc09() As String
        Get
            Return _extDesc09
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc09", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc09.Equals(value) Then
                _extDesc09 = value
                PropertyHasChanged("ExtDesc09")
            End If
        End Set
    End Property

    Private _extDesc10 As String
    Public Property ExtDesc10() As String
        Get
            Return _extDesc10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc10", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc10.Equals(value) Then
                _extDesc10 = value
                PropertyHasChanged("ExtDesc10")
            End If
        End Set
    End Property

    Private _updated As Integer
    Public Property Updated() As Integer
        Get
            Return _updated
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("Updated", True)
            If Not _updated.Equals(value) Then
                _updated = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Likewise replaced on every insert or update by Context.CurrentUserCode(), so after a save
    ''' and reload it names the user who saved last.
    ''' </summary>
    Private _updatedBy As String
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

#Region "Identifications"
    ''' <summary>
    ''' Supplies ContractId as the identity value that CSLA's base class asks for.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _contractId
    End Function

    ''' <summary>
    ''' Trims both sides before comparing, so "C10 " and "C10" are equal and give 0; the VB &lt; and
    ''' &gt; operators follow the file's Option Compare setting, which under the default Binary
    ''' order puts "C10" before "C2" because '1' sorts before '2'. The argument is reduced to its
    ''' ToString text, so any object with a matching text form compares equal.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim idObjectString As String = IDObject.ToString
        Dim id As String = idObjectString.Trim
        If (_contractId.Trim < id) Then Return -1 Else If (_contractId.Trim > id) Then Return 1 Else Return 0
    End Function
#End Region

#Region "Validations"
    ''' <summary>
    ''' Fails when the chosen property already names a different contract. An empty PropertyId
    ''' passes without a lookup; otherwise the property is fetched with PRO.GetPRO on each check,
    ''' and the rule passes when its ContrNo is empty or equals this ContractId ignoring case.
    ''' Example: property P1 with ContrNo "C7" checked from contract "c7" passes, and from contract
    ''' "C9" fails with the message filled in with C7.
    ''' </summary>
    Private Shared Function UnOccupiedPropertyValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim contract As CTR = CType(Target, CTR)
        If String.IsNullOrEmpty(contract.PropertyId) Then Return True

        Dim propertyInfo As PRO
        propertyInfo = PRO.GetPRO(contract.PropertyId)
        If propertyInfo.ContrNo.Equals(contract.ContractId, StringComparison.OrdinalIgnoreCase) OrElse _
            String.IsNullOrEmpty(propertyInfo.ContrNo) Then Return True
        ' The resource lookup happens before {0} is filled, so the key passed to SatResourceProxy
        ' is the sentence with its placeholder still in it.
        e.Description = String.Format(SatResourceProxy.ResStr("This property has been signed in other contract#{0}"), propertyInfo.ContrNo)
        Return False
    End Function

    ''' <summary>
    ''' An empty currency passes; any other must be a known currency code.
    ''' </summary>
    Private Shared Function ConvCodeValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If String.IsNullOrEmpty(CType(Target, CTR).ConvCode) Then Return True
        Return LA.CNInfoList.ContainsCode(Target, e)
    End Function

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from BusinessRules.ClassSchema(Of CTR)._fieldList rather than being listed per
    ''' property, so adding a field to that schema adds its rules here. Priorities order the checks
    ''' within a property: required at 0, pattern at 1, lookup at 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        'Adding common rules
        For Each classField As BusinessRules.ClassField In BusinessRules.ClassSchema(Of CTR)._fieldList
            If classField.Required Then
                Me.ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, classField.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(classField.RegexPattern) Then
                Me.ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(classField.FieldName, classField.RegexPattern), 1)
            End If
            ' A field mapped in CATMAPInfoList gets only the lookup rule; the Select Case below is
            ' reached only for unmapped fields, so mapping EmplId, for example, would replace its
            ' employee check rather than add to it.
            If CATMAPInfoList.ContainsCode(classField.FieldName) Then
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, classField.FieldName, 2)
            Else
                Select Case classField.FieldName
                    ' These AddRule calls pass no priority, so they run at CSLA's default priority
                    ' 0 alongside the required check.
                    Case "EmplId"
                        Me.ValidationRules.AddRule(AddressOf HR.EMPInfoList.ContainsCode, "EmplId")
                    Case "ClientId"
                        Me.ValidationRules.AddRule(AddressOf LA.CLInfoList.ContainsCode, "ClientId")
                    Case "PaymtTerms"
                        Me.ValidationRules.AddRule(AddressOf PTDInfoList.ContainsCode, "PaymtTerms")
                    ' Existence is checked at priority 0 before the occupancy rule at priority 1;
                    ' with CSLA's default ProcessThroughPriority of 0, a failure at 0 keeps the
                    ' priority 1 rule from running, so PRO.GetPRO is not called for an unknown
                    ' PropertyId.
                    Case "PropertyId"
                        Me.ValidationRules.AddRule(AddressOf PROInfoList.ContainsCode, "PropertyId", 0)
                        Me.ValidationRules.AddRule(AddressOf UnOccupiedPropertyValidator, "PropertyId", 1)
                    Case "ConvCode"
                        Me.ValidationRules.AddRule(AddressOf ConvCodeValidator, "ConvCode", 0)
                End Select
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region "Create Methods"
    ''' <summary>
    ''' Builds an empty contract without the data portal and without a key, then runs every rule so
    ''' broken required fields show at once; Save refuses it until those rules pass.
    ''' </summary>
    Public Shared Function BlankCTR() As CTR
        Dim newContract As CTR = New CTR()
        newContract.ValidationRules.CheckRules()
        Return newContract
    End Function

    ''' <summary>
    ''' Refuses a key that is already stored, checked against the database through KeyDuplicated
    ''' rather than the cached list used by Exists, and reports it as a SecurityException carrying
    ''' the NOACCESS message. The key is passed on as given; NewBO is the entry point that trims it.
    ''' </summary>
    Public Shared Function NewCTR(ByVal pContractId As String) As CTR
        If KeyDuplicated(pContractId) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("CTR")))
        End If

        ' DataPortal_Create is marked RunLocal, so creation runs in the caller's process.
        Return DataPortal.Create(Of CTR)(New Criteria(pContractId))
    End Function

    ''' <summary>
    ''' Trims the id before creation; a Nothing ID throws at Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As CTR
        Dim _ID = ID.Trim
        Return NewCTR(_ID)
    End Function
#End Region

#Region "Retrieve Methods"
    ''' <summary>
    ''' DataPortal_Fetch compares the key exactly, and keys are trimmed on insert, so padded ids
    ''' should go through GetBO, which trims them. When no row matches, the returned object is not
    ''' filled from the database.
    ''' </summary>
    Public Shared Function GetCTR(ByVal pContractId As String) As CTR
        Return DataPortal.Fetch(Of CTR)(New Criteria(pContractId))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As CTR
        Dim _ID = ID.Trim
        Return GetCTR(_ID)
    End Function
#End Region

#Region "Delete Methods"
    ''' <summary>
    ''' CheckIfContractHaveTrans runs first, and the delete only happens if that call returns
    ''' without throwing; the row is then removed through DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteCTR(ByVal pContractId As String)
        CTRStateMachine.CheckIfContractHaveTrans(pContractId)
        DataPortal.Delete(New Criteria(pContractId))
    End Sub
#End Region

#Region "Save Methods"
    ''' <summary>
    ''' The order matters: reject a clean or invalid object, commit pending edits with ApplyEdit
    ''' because CSLA will not save an object still at an open edit level, save, then invalidate
    ''' CTRInfoList before GetCTRInfo so the lookup sees the saved row. The contract is written onto
    ''' its property only after that, and only when PropertyId is set and no newer contract exists.
    ''' Callers must keep the returned object, since MyBase.Save hands back the saved instance.
    ''' </summary>
    Public Overloads Overrides Function Save() As CTR
        If Not IsDirty Then
            Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CTR")))
        End If

        Me.ApplyEdit()
        Dim returnObject As CTR = MyBase.Save()
        CTRInfoList.InvalidateCache()
        Dim CTRInfo1 As CTRInfo = CTRInfoList.GetCTRInfo(returnObject.ContractId)
        If Not String.IsNullOrEmpty(returnObject.PropertyId) AndAlso _
            Not CTRInfo1.NewerContractExists Then PRO.UpdateContractInfo(returnObject)

        Return returnObject
    End Function
#End Region

#Region "Clone BO"
    ''' <summary>
    ''' Copies this contract through CSLA's Clone, gives the copy the trimmed new id and Draft
    ''' status, and marks it new so the data portal sends its save to DataPortal_Insert. Unlike
    ''' NewCTR, it does not check the new id for duplicates. Rules are rechecked with the new id in
    ''' place, so the occupancy rule compares against it: cloning C1, whose property lists ContrNo
    ''' C1, to C2 leaves the copy invalid with a message naming C1.
    ''' </summary>
    Public Function CloneCTR(ByVal ID As String) As CTR
        Dim new_CTR As CTR = MyBase.Clone()
        Dim _ID = ID.Trim
        new_CTR._contractId = _ID
        new_CTR.ContrStatus = CTRStatus.Draft
        new_CTR.MarkNew()
        new_CTR.ValidationRules.CheckRules()
        ' ApplyEdit is called so the copy carries no open edit level into Save.
        new_CTR.ApplyEdit()
        Return new_CTR
    End Function
#End Region

#Region "Data Access"

    ''' <summary>
    ''' Serializable so it can travel through the data portal; it carries only the contract id, and
    ''' each DataPortal_ method adds the _DTB and _SITE scope itself.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _contractId As String = String.Empty

        Public Sub New(ByVal pContractId As String)
            _contractId = pContractId
        End Sub
    End Class

    ''' <summary>
    ''' Sets only the key, leaving every other field at its initial value, and runs the rules so a
    ''' new object starts with its broken rules already listed.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _contractId = criteria._contractId
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Copies each row that matches scope and key, so if several matched, the last would win; if
    ''' none match, the fields keep their initial values and ContractId stays unset. Every string
    ''' column is trimmed, so trailing padding from the database never reaches the properties.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REDataContext) = ContextManager(Of REDataContext).GetDataContext
            Dim result = From _CTR In ctx.DataContext.velvatix_CONTRACTs _
                        Where _CTR.DTB = Me._DTB AndAlso _CTR.SITE = Me._SITE AndAlso _
                        _CTR.CONTRACT_ID = criteria._contractId

            For Each row As velvatix_CONTRACT In result
                _contractId = row.CONTRACT_ID.Trim
                _title = row.TITLE.Trim
                _clientId = row.CLIENT_ID.Trim
                _propertyId = row.PROPERTY_ID.Trim
                _emplId = row.EMPL_ID.Trim
                ' SIGNED_BY packs two values: characters 0 to 9 are SignedBy and 10 to 14 are Dag.
                ' Padding to 15 first keeps Substring from throwing on short values; for example
                ' "AB12      D1" gives SignedBy "AB12" and Dag "D1", and a bare "AB12" gives an
                ' empty Dag. Characters past the fifteenth are dropped.
                Dim bs As String = row.SIGNED_BY.PadRight(15)
                _signedBy = bs.Substring(0, 10).Trim
                _dag = bs.Substring(10, 5).Trim

                ' Dates and the notify count are assigned through Text, so conversion of the
                ' stored values is left to SmartDate and SmartInt32.
                _contrDate.Text = row.CONTR_DATE
                _startDate.Text = row.START_DATE
                _endDate.Text = row.END_DATE
                _annualRevDate.Text = row.ANNUAL_REV_DATE
                _notifyDays.Text = row.NOTIFY_DAYS

                _convCode = row.CONV_CODE.Trim
                _amount.Text = row.AMOUNT
                _taxRate = row.TAX_RATE.Trim
                _paymtTerms = row.PAYMT_TERMS.Trim
                _paymtDesc = row.PAYMT_DESC.Trim
                _contrTemplate = row.CONTR_TEMPLATE.Trim
                Dim status As Integer
                ' A numeric status is cast to CTRStatus as stored; anything TryParse rejects, such
                ' as an empty string, becomes Draft.
                If Integer.TryParse(row.CONTR_STATUS, status) Then _contrStatus = status Else _contrStatus = CTRStatus.Draft
                _notes = row.NOTES.Trim
                _analO0 = row.ANAL_O0.Trim()
                _analO1 = row.ANAL_O1.Trim()
                _analO2 = row.ANAL_O2.Trim()
                _analO3 = row.ANAL_O3.Trim()
                _analO4 = row.ANAL_O4.Trim()
                _analO5 = row.ANAL_O5.Trim()
                _analO6 = row.ANAL_O6.Trim()
                _analO7 = row.ANAL_O7.Trim()
                _analO8 = row.ANAL_O8.Trim()
                _analO9 = row.ANAL_O9.Trim()
                _extDesc01 = row.EXT_DESC01.Trim()
                _extDesc02 = row.EXT_DESC02.Trim()
                _extDesc03 = row.EXT_DESC03.Trim()
                _extDesc04 = row.EXT_DESC04.Trim()
                _extDesc05 = row.EXT_DESC05.Trim()
                _extDesc06 = row.EXT_DESC06.Trim()
                _extDesc07 = row.EXT_DESC07.Trim()
                _extDesc08 = row.EXT_DESC08.Trim()
                _extDesc09 = row.EXT_DESC09.Trim()
                _extDesc10 = row.EXT_DESC10.Trim()
                ' Kept as the stored value; the property applies no conversion.
                _updated = row.UPDATED
                _updatedBy = row.UPDATED_BY.Trim()
            Next

        End Using
    End Sub

    ''' <summary>
    ''' New and existing objects both go through this one stored procedure, since DataPortal_Update
    ''' calls this method; the procedure receives every column each time.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cnn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cnn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_CTR_InsertUpdate1"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@SITE", _SITE)

        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@TITLE", _title.Trim)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@EMPL_ID", _emplId.Trim)
        ' Joins SignedBy padded to ten and Dag padded to five, then trims the end so an empty Dag
        ' leaves no trailing spaces. Example: "AB12" and "D1" become "AB12", six spaces and "D1",
        ' 12 characters, which DataPortal_Fetch splits back apart.
        Dim signedByDag As String = _signedBy.PadRight(10) & _dag.PadRight(5)
        cm.Parameters.AddWithValue("@SIGNED_BY", signedByDag.TrimEnd)

        ' DBValue supplies each wrapper's database form of the value rather than its display text.
        cm.Parameters.AddWithValue("@CONTR_DATE", _contrDate.DBValue)
        cm.Parameters.AddWithValue("@START_DATE", _startDate.DBValue)
        cm.Parameters.AddWithValue("@END_DATE", _endDate.DBValue)
        cm.Parameters.AddWithValue("@ANNUAL_REV_DATE", _annualRevDate.DBValue)
        cm.Parameters.AddWithValue("@NOTIFY_DAYS", _notifyDays.DBValue)

        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@TAX_RATE", _taxRate)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode)

        cm.Parameters.AddWithValue("@PAYMT_TERMS", _paymtTerms.Trim())
        cm.Parameters.AddWithValue("@PAYMT_DESC", _paymtDesc.Trim())
        cm.Parameters.AddWithValue("@CONTR_TEMPLATE", _contrTemplate.Trim())
        ' Sent as the enum's integer, the same form DataPortal_Fetch parses back.
        cm.Parameters.AddWithValue("@CONTR_STATUS", CInt(_contrStatus))
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim())
        cm.Parameters.AddWithValue("@ANAL_O0", _analO0.Trim())
        cm.Parameters.AddWithValue("@ANAL_O1", _analO1.Trim())
        cm.Parameters.AddWithValue("@ANAL_O2", _analO2.Trim())
        cm.Parameters.AddWithValue("@ANAL_O3", _analO3.Trim())
        cm.Parameters.AddWithValue("@ANAL_O4", _analO4.Trim())
        cm.Parameters.AddWithValue("@ANAL_O5", _analO5.Trim())
        cm.Parameters.AddWithValue("@ANAL_O6", _analO6.Trim())
        cm.Parameters.AddWithValue("@ANAL_O7", _analO7.Trim())
        cm.Parameters.AddWithValue("@ANAL_O8", _analO8.Trim())
        cm.Parameters.AddWithValue("@ANAL_O9", _analO9.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC01", _extDesc01.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC02", _extDesc02.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC03", _extDesc03.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC04", _extDesc04.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC05", _extDesc05.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC06", _extDesc06.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC07", _extDesc07.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC08", _extDesc08.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC09", _extDesc09.Trim())
        cm.Parameters.AddWithValue("@EXT_DESC10", _extDesc10.Trim())
        ' ToSunDate converts today's date into the form stored in UPDATED, which DataPortal_Fetch
        ' reads into the Integer field behind Updated.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", Context.CurrentUserCode())
    End Sub

    ''' <summary>
    ''' Updates reuse the insert path, so the stored procedure must handle both new and existing
    ''' keys.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deleting an object loaded for editing goes through the same criteria-based delete, using its
    ''' own key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_contractId))
    End Sub

    ''' <summary>
    ''' DeleteAllOnSubmit queues every row matching scope and key, and SubmitChanges applies them in
    ''' one call; when nothing matches, nothing is deleted and no error is raised here.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REDataContext) = ContextManager(Of REDataContext).GetDataContext
            Dim result = From _CTR In ctx.DataContext.velvatix_CONTRACTs _
                        Where _CTR.DTB = Me._DTB _
                        AndAlso _CTR.SITE = Me._SITE _
                        AndAlso _CTR.CONTRACT_ID = criteria._contractId

            ctx.DataContext.velvatix_CONTRACTs.DeleteAllOnSubmit(result)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data portal call; the cache is cleared only when executing on the server
    ''' side, so the server's CTRInfoList does not keep serving rows from before the change. Save
    ''' clears it again on the caller's side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            CTRInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from CTRInfoList rather than the database, so the result depends on that cache;
    ''' KeyDuplicated queries the table directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pContractId As String) As Boolean
        Return CTRInfoList.ContainsCode(pContractId)
    End Function

    Public Shared Function KeyDuplicated(ByVal pContractId As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pContractId))
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Captured from Context.CurrentBECode in the constructor, so the check uses the caller's
        ''' context rather than any CTR object's _DTB.
        ''' </summary>
        Public _DTB As String = String.Empty
        Public _contractId As String = String.Empty

        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pContractId As String)
            _DTB = Context.CurrentBECode
            _contractId = pContractId
        End Sub

        ''' <summary>
        ''' The site comes from Context.MySite at execution time, on whichever side the portal runs;
        ''' a count above zero means the key is taken.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using ctx As ContextManager(Of REDataContext) = ContextManager(Of REDataContext).GetDataContext
                Dim result = From _row In ctx.DataContext.velvatix_CONTRACTs _
                    Where _row.DTB = Me._DTB _
                    AndAlso _row.SITE = Context.MySite _
                    AndAlso _row.CONTRACT_ID = Me._contractId

                mExists = result.Count > 0
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' IGenPartObject entry for copying; delegates to CloneCTR, which trims the id and marks the
    ''' copy new.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneCTR(newId)
    End Function

#End Region

#Region "Common Reference"
    ''' <summary>
    ''' IGenPartObject entry for loading; goes through GetBO, so the id is trimmed before the fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from the standard reference commands and appends two groups, each preceded by a "|"
    ''' entry, in the order shown: PreviewPlan and PaymentPlan, then Suspend and Transactions.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim commandList As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands().ToList
        commandList.Add("|")
        commandList.Add("PreviewPlan")
        commandList.Add("PaymentPlan")
        commandList.Add("|")
        commandList.Add("Suspend")
        commandList.Add("Transactions")
        Return commandList.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(CTR).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(CTR).ToString.Leaf()
    End Function

    ''' <summary>
    ''' Returns the full CTRInfoList, the same cached list that Exists consults.
    ''' </summary>
    Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
        Return CTRInfoList.GetCTRInfoList
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal; for example A'B
    ''' becomes A''B, and Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the report tables for this contract in a fixed order, CTR, PRO, PRF and PRR, each
    ''' named after its type, and then, when GetCLInfo is True, appends client tables. The scope
    ''' comes from Context.CurrentBECode and Context.MySite, not from _DTB and _SITE, and every
    ''' value placed in the SQL text goes through EscapeSql first.
    ''' </summary>
    Public Function GetMyReportDataset(Optional ByVal GetCLInfo As Boolean = True) As List(Of DataTable)
        Dim myDTB As String = Context.CurrentBECode
        Dim mySITE As String = Context.MySite
        Dim rtnData As New List(Of DataTable)
        Dim sqlScript As String = String.Empty
        Dim tableExtract As DataTable
        ' CTR Contract
        sqlScript = <script>
                        SELECT * FROM velvatix_CONTRACT WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND CONTRACT_ID='<%= EscapeSql(Me._contractId) %>'
                      </script>.Value.Trim()
        ' The SQL text comes from an XML literal with embedded expressions; Value returns its text
        ' content and Trim drops the surrounding indentation before it is passed to
        ' SecureSQLCommander.Extract with the type name.
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(CTR).ToString, "")
        tableExtract.TableName = "CTR"
        rtnData.Add(tableExtract)
        ' PRO property
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND PROPERTY_ID='<%= EscapeSql(Me._propertyId) %>'
                      </script>.Value.Trim()
        ' The property, features and rooms queries all key on this contract's PropertyId, so an
        ' empty PropertyId still adds all three tables, filtered by an empty key.
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRO).ToString, "")
        tableExtract.TableName = "PRO"
        rtnData.Add(tableExtract)
        ' PRF Property Features
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND PROPERTY_ID='<%= EscapeSql(Me._propertyId) %>'
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRF).ToString, "")
        tableExtract.TableName = "PRF"
        rtnData.Add(tableExtract)
        ' PRR rooms
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY_ROOMS WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND PROPERTY_ID='<%= EscapeSql(Me._propertyId) %>'
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRR).ToString, "")
        tableExtract.TableName = "PRR"
        rtnData.Add(tableExtract)

        ' When the client exists, its own report tables are appended; otherwise those from
        ' LA.CL.BlankCL are, so the list gets client tables either way.
        If GetCLInfo Then
            If LA.CL.Exists(Me._clientId) Then
                For Each rr As DataTable In LA.CL.GetCL(Me._clientId).GetMyReportDataset()
                    rtnData.Add(rr)
                Next
            Else
                For Each rr As DataTable In LA.CL.BlankCL.GetMyReportDataset
                    rtnData.Add(rr)
                Next
            End If
        End If

        Return rtnData
    End Function
    ''' <summary>
    ''' Shared batch form of the report: the same four tables in the same order for many contracts
    ''' at once, but without client tables. Property, feature and room rows are chosen through a
    ''' subquery on the contract table for the listed ids.
    ''' </summary>
    Public Shared Function GetReportDataset(ByVal pCtrs As IEnumerable(Of String)) As List(Of DataTable)

        Dim rtnData As New List(Of DataTable)
        Dim myDTB As String = Context.CurrentBECode
        Dim mySITE As String = Context.MySite
        ' Sorts the ids, quotes and escapes each one, drops duplicates and joins them with commas:
        ' {"C2", "C1", "C2"} becomes 'C1','C2'. pCtrs is enumerated more than once, here and in
        ' Count below.
        Dim strIDs As String = _
        String.Join(",", (From codeD As String In (From code As String In pCtrs Order By code) Select String.Format("'{0}'", EscapeSql(codeD))).Distinct.ToArray)
        ' An empty list would leave IN () as invalid SQL, so a single empty literal keeps the
        ' clause well-formed.
        If pCtrs.Count = 0 Then strIDs = "''"

        Dim sqlScript As String = String.Empty
        Dim tableExtract As DataTable
        ' CTR Contract
        sqlScript = <script>
                        SELECT * FROM velvatix_CONTRACT WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND CONTRACT_ID in (<%= strIDs %>)
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(CTR).ToString, "")
        tableExtract.TableName = "CTR"
        rtnData.Add(tableExtract)
        ' PRO property
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND 
                        PROPERTY_ID in (SELECT DISTINCT PROPERTY_ID FROM velvatix_CONTRACT WHERE CONTRACT_ID in (<%= strIDs %>))
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRO).ToString, "")
        tableExtract.TableName = "PRO"
        rtnData.Add(tableExtract)
        ' PRF Property Features
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND 
                        PROPERTY_ID in (SELECT DISTINCT PROPERTY_ID FROM velvatix_CONTRACT WHERE CONTRACT_ID in (<%= strIDs %>))
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRF).ToString, "")
        tableExtract.TableName = "PRF"
        rtnData.Add(tableExtract)
        ' PRR rooms
        sqlScript = <script>
                        SELECT * FROM velvatix_REM_PROPERTY_ROOMS WHERE DTB = '<%= EscapeSql(myDTB) %>' AND SITE='<%= EscapeSql(mySITE) %>' AND 
                        PROPERTY_ID in (SELECT DISTINCT PROPERTY_ID FROM velvatix_CONTRACT WHERE CONTRACT_ID in (<%= strIDs %>))
                      </script>.Value.Trim()
        tableExtract = SecureSQLCommander.Extract(sqlScript, GetType(PRR).ToString, "")
        tableExtract.TableName = "PRR"
        rtnData.Add(tableExtract)

        Return rtnData

    End Function
#End Region

#Region "IDOCLink Implementation"
    ''' <summary>
    ''' Get the DOL transaction reference of this contract.
    ''' </summary>
    ''' <returns>String representing DOL Transaction Reference</returns>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Example: contract C100 gives "CTR#C100"; the id is used as held, with no further
        ' trimming.
        Return String.Format("CTR#{0}", Me._contractId)
    End Function

    ''' <summary>
    ''' The same CTR tag that prefixes Get_DOL_Reference.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "CTR"
    End Function

#End Region

End Class
End Namespace
