' Represents one equipment row of the velvatix_EQUIPMENT table as an editable CSLA business
' object, keyed by equipment number within the business-entity code read when the object is built.
' Property setters normalise input and raise change notifications, and those notifications drive
' dirty tracking and the rules registered in AddBusinessRules, including a parent check that
' rejects loops in the equipment hierarchy. Factory methods go through the CSLA data portal to the
' DataPortal_ methods, which read and delete with parameterised SQL and write through one
' insert-or-update stored procedure. Save, DeleteEQU and ParentValidator keep the shared
' EQUInfoList cache in step with the table, and the IGenPartObject members expose cloning,
' fetching, commands and the query list to generic callers.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports Csla.Validation

Namespace EAM
''' <summary>
''' Serializable is required because CSLA copies the object by serialization in Clone, which
''' CloneEQU uses, and when it passes through the data portal.
''' </summary>
<Serializable()> _
Public Class EQU
    Inherits Csla.BusinessBase(Of EQU)
    Implements IGenPartObject, IComparable

    ''' <summary>
    ''' Business-entity code taken from the velvatix context in the constructor; it scopes every
    ''' fetch, insert and delete to that entity's rows, and Save hands it to
    ''' EQUInfoList.UpdateLatestRowVersion. An object keeps the code it was built under even if the
    ''' context changes later, and a clone carries it over. Fetch and delete fall back to an empty
    ''' string when it is Nothing, while AddInsertParameters passes it unchanged.
    ''' </summary>
    Private _DTB As String

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Key within the business entity. Only DataPortal_Create, FetchObject and CloneEQU assign it,
    ''' because EquNo has no setter.
    ''' </summary>
    Private _equNo As String

    ''' <summary>
    ''' DataObjectField(True, False) tells data-bound controls that EquNo is the primary key and not
    ''' an identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property EquNo() As String
        Get
            Return _equNo
        End Get
    End Property
    Private _descriptn As String
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Passing True makes CanWriteProperty throw when the current user may not write this
            ' property, so the assignment below never runs for such a caller. Most setters in this
            ' class follow the same pattern.
            CanWriteProperty("Descriptn", True)
            ' Nothing becomes an empty string so the field never holds Nothing; the Equals call on
            ' the stored value below and the Trim calls in AddInsertParameters rely on that.
            If value Is Nothing Then value = String.Empty
            ' Setting an equal value does nothing, so PropertyHasChanged, which reruns this
            ' property's rules and marks the object dirty, fires only on a real change. The
            ' comparison is case-sensitive, so replacing "abc" with "ABC" counts as a change.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only view of the same field as Descriptn, returned through the ToUnicode extension;
    ''' edits must go through Descriptn.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return _descriptn.ToUnicode
        End Get
    End Property

    Private _lookUp As String
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookUp", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookUp.Equals(value) Then
                _lookUp = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property

    Private _emplCode As String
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


    ''' <summary>
    ''' Every change reruns the rule added in AddSharedCommonRules that looks the code up in
    ''' LOCInfoList.
    ''' </summary>
    Private _location As String
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    Private _assetCode As String
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Private _status As String
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Status", True)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    Private _modelNumber As String
    Public Property ModelNumber() As String
        Get
            Return _modelNumber
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ModelNumber", True)
            If value Is Nothing Then value = String.Empty
            If Not _modelNumber.Equals(value) Then
                _modelNumber = value
                PropertyHasChanged("ModelNumber")
            End If
        End Set
    End Property

    Private _serialNumber As String
    Public Property SerialNumber() As String
        Get
            Return _serialNumber
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SerialNumber", True)
            If value Is Nothing Then value = String.Empty
            If Not _serialNumber.Equals(value) Then
                _serialNumber = value
                PropertyHasChanged("SerialNumber")
            End If
        End Set
    End Property

    Private _manufacturer As String
    Public Property Manufacturer() As String
        Get
            Return _manufacturer
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Manufacturer", True)
            If value Is Nothing Then value = String.Empty
            If Not _manufacturer.Equals(value) Then
                _manufacturer = value
                PropertyHasChanged("Manufacturer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date fields are held as SmartDate but exposed as its Text, so binding and editing work with
    ''' strings; the setter hands the text to SmartDate to interpret, and it passes an empty string
    ''' when Nothing arrives.
    ''' </summary>
    Private _dateAcquired As SmartDate
    Public Property DateAcquired() As String
        Get
            Return _dateAcquired.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DateAcquired", True)
            If value Is Nothing Then value = String.Empty
            ' Equals here compares the SmartDate with the incoming text, not with another
            ' SmartDate.
            If Not _dateAcquired.Equals(value) Then
                _dateAcquired.Text = value
                PropertyHasChanged("DateAcquired")
            End If
        End Set
    End Property

    Private _dateSold As SmartDate
    Public Property DateSold() As String
        Get
            Return _dateSold.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DateSold", True)
            If value Is Nothing Then value = String.Empty
            If Not _dateSold.Equals(value) Then
                _dateSold.Text = value
                PropertyHasChanged("DateSold")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money fields are held as SmartFloat values and exposed as text in the same way as the dates.
    ''' </summary>
    Private _purchasePrice As SmartFloat
    Public Property PurchasePrice() As String
        Get
            Return _purchasePrice.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchasePrice", True)
            ' Unlike the string setters, a missing value is passed through Nz with a default of 0
            ' instead of being replaced by an empty string.
            value = Nz(value, 0)
            If Not _purchasePrice.Equals(value) Then
                _purchasePrice.Text = value
                PropertyHasChanged("PurchasePrice")
            End If
        End Set
    End Property

    Private _salvageValue As SmartFloat
    Public Property SalvageValue() As String
        Get
            Return _salvageValue.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalvageValue", True)
            value = Nz(value, 0)
            If Not _salvageValue.Equals(value) Then
                _salvageValue.Text = value
                PropertyHasChanged("SalvageValue")
            End If
        End Set
    End Property


    Private _currentValue As SmartFloat
    Public Property CurrentValue() As String
        Get
            Return _currentValue.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CurrentValue", True)
            value = Nz(value, 0)
            If Not _currentValue.Equals(value) Then
                _currentValue.Text = value
                PropertyHasChanged("CurrentValue")
            End If
        End Set
    End Property

    Private _comments As String
    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comments", True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property

    Private _eq0 As String
    Public Property Eq0() As String
        Get
            Return _eq0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq0", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq0.Equals(value) Then
                _eq0 = value
                PropertyHasChanged("Eq0")
            End If
        End Set
    End Property


    Private _eq1 As String
    Public Property Eq1() As String
        Get
            Return _eq1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq1", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq1.Equals(value) Then
                _eq1 = value
                PropertyHasChanged("Eq1")
            End If
        End Set
    End Property

    Private _eq2 As String
    Public Property Eq2() As String
        Get
            Return _eq2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq2", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq2.Equals(value) Then
                _eq2 = value
                PropertyHasChanged("Eq2")
            End If
        End Set
    End Property

    Private _eq3 As String
    Public Property Eq3() As String
        Get
            Return _eq3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq3", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq3.Equals(value) Then
                _eq3 = value
                PropertyHasChanged("Eq3")
            End If
        End Set
    End Property

    Private _eq4 As String
    Public Property Eq4() As String
        Get
            Return _eq4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq4", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq4.Equals(value) Then
                _eq4 = value
                PropertyHasChanged("Eq4")
            End If
        End Set
    End Property


    Private _eq5 As String
    Public Property Eq5() As String
        Get
            Return _eq5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq5", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq5.Equals(value) Then
                _eq5 = value
                PropertyHasChanged("Eq5")
            End If
        End Set
    End Property


    Private _eq6 As String
    Public Property Eq6() As String
        Get
            Return _eq6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq6", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq6.Equals(value) Then
                _eq6 = value
                PropertyHasChanged("Eq6")
            End If
        End Set
    End Property

    Private _eq7 As String
    Public Property Eq7() As String
        Get
            Return _eq7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq7", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq7.Equals(value) Then
                _eq7 = value
                PropertyHasChanged("Eq7")
            End If
        End Set
    End Property

    Private _eq8 As String
    Public Property Eq8() As String
        Get
            Return _eq8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq8", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq8.Equals(value) Then
                _eq8 = value
                PropertyHasChanged("Eq8")
            End If
        End Set
    End Property

    Private _eq9 As String
    Public Property Eq9() As String
        Get
            Return _eq9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Eq9", True)
            If value Is Nothing Then value = String.Empty
            If Not _eq9.Equals(value) Then
                _eq9 = value
                PropertyHasChanged("Eq9")
            End If
        End Set
    End Property


    Private _nextSchedMaint As SmartDate
    Public Property NextSchedMaint() As String
        Get
            Return _nextSchedMaint.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextSchedMaint", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextSchedMaint.Equals(value) Then
                _nextSchedMaint.Text = value
                PropertyHasChanged("NextSchedMaint")
            End If
        End Set
    End Property

    Private _warrantyContract As String
    Public Property WarrantyContract() As String
        Get
            Return _warrantyContract
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WarrantyContract", True)
            If value Is Nothing Then value = String.Empty
            If Not _warrantyContract.Equals(value) Then
                _warrantyContract = value
                PropertyHasChanged("WarrantyContract")
            End If
        End Set
    End Property

    Private _warrantyExpiry As SmartDate
    Public Property WarrantyExpiry() As String
        Get
            Return _warrantyExpiry.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WarrantyExpiry", True)
            If value Is Nothing Then value = String.Empty
            If Not _warrantyExpiry.Equals(value) Then
                _warrantyExpiry.Text = value
                PropertyHasChanged("WarrantyExpiry")
            End If
        End Set
    End Property


    Private _warrantyNotes As String
    Public Property WarrantyNotes() As String
        Get
            Return _warrantyNotes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WarrantyNotes", True)
            If value Is Nothing Then value = String.Empty
            If Not _warrantyNotes.Equals(value) Then
                _warrantyNotes = value
                PropertyHasChanged("WarrantyNotes")
            End If
        End Set
    End Property

    Private _contractor As String
    Public Property Contractor() As String
        Get
            Return _contractor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Contractor", True)
            If value Is Nothing Then value = String.Empty
            If Not _contractor.Equals(value) Then
                _contractor = value
                PropertyHasChanged("Contractor")
            End If
        End Set
    End Property

    Private _vendor As String
    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Vendor", True)
            If value Is Nothing Then value = String.Empty
            If Not _vendor.Equals(value) Then
                _vendor = value
                PropertyHasChanged("Vendor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' GetMyBOM reads the bill of material for whatever value is held here, including an edit that
    ''' has not been saved.
    ''' </summary>
    Private _bomId As String
    Public Property BomId() As String
        Get
            Return _bomId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BomId", True)
            If value Is Nothing Then value = String.Empty
            If Not _bomId.Equals(value) Then
                _bomId = value
                PropertyHasChanged("BomId")
            End If
        End Set
    End Property

    Private _deptId As String
    Public Property DeptId() As String
        Get
            Return _deptId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DeptId", True)
            If value Is Nothing Then value = String.Empty
            If Not _deptId.Equals(value) Then
                _deptId = value
                PropertyHasChanged("DeptId")
            End If
        End Set
    End Property

    Private _failureCauseId As String
    Public Property FailureCauseId() As String
        Get
            Return _failureCauseId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FailureCauseId", True)
            If value Is Nothing Then value = String.Empty
            If Not _failureCauseId.Equals(value) Then
                _failureCauseId = value
                PropertyHasChanged("FailureCauseId")
            End If
        End Set
    End Property

    Private _criticality As String
    Public Property Criticality() As String
        Get
            Return _criticality
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Criticality", True)
            If value Is Nothing Then value = String.Empty
            If Not _criticality.Equals(value) Then
                _criticality = value
                PropertyHasChanged("Criticality")
            End If
        End Set
    End Property

    Private _dateDisposed As SmartDate
    Public Property DateDisposed() As String
        Get
            Return _dateDisposed.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DateDisposed", True)
            If value Is Nothing Then value = String.Empty
            If Not _dateDisposed.Equals(value) Then
                _dateDisposed.Text = value
                PropertyHasChanged("DateDisposed")
            End If
        End Set
    End Property

    Private _notesToTech As String
    Public Property NotesToTech() As String
        Get
            Return _notesToTech
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NotesToTech", True)
            If value Is Nothing Then value = String.Empty
            If Not _notesToTech.Equals(value) Then
                _notesToTech = value
                PropertyHasChanged("NotesToTech")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A change reruns both ParentEqu rules from AddSharedCommonRules, the plain existence check
    ''' and the loop check in ParentValidator.
    ''' </summary>
    Private _parentEqu As String
    Public Property ParentEqu() As String
        Get
            Return _parentEqu
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ParentEqu", True)
            If value Is Nothing Then value = String.Empty
            If Not _parentEqu.Equals(value) Then
                _parentEqu = value
                PropertyHasChanged("ParentEqu")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only property typed directly as Decimal; it has no null handling and is sent to the
    ''' database exactly as stored.
    ''' </summary>
    Private _currentCircHours As Decimal
    Public Property CurrentCircHours() As Decimal
        Get
            Return _currentCircHours
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("CurrentCircHours", True)
            If Not _currentCircHours.Equals(value) Then
                _currentCircHours = value
                PropertyHasChanged("CurrentCircHours")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigned only from the UPDATED column in FetchObject. Saving writes a new stamp to that
    ''' column but does not copy it into this field.
    ''' </summary>
    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
        Get
            Return _updated
        End Get
    End Property

    ''' <summary>
    ''' Loaded from UPDATED_BY and written back unchanged by AddInsertParameters; apart from the
    ''' empty default set in the constructor, nothing in this class gives it another value.
    ''' </summary>
    Private _updatedBy As String
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' Return the Business Object ID (for comparision).
    ''' </summary>
    ''' <returns>The Secondary Key of the Business Property</returns>
    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this value as the object's identity, so two instances holding the same
        ' equipment number are treated as the same object.
        Return _equNo
    End Function
    ''' <summary>
    ''' Compares this equipment number with the text of the argument, both trimmed, so callers can
    ''' pass a bare key string. For example "PUMP1 " against " PUMP2" becomes "PUMP1" versus "PUMP2"
    ''' and returns -1, and equal keys return 0. A Nothing argument fails at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim s As String = IDObject.ToString
        Dim c As String = s.Trim
        If _equNo.Trim < c Then
            Return -1
        ElseIf _equNo.Trim > c Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Rule handler for ParentEqu: it returns True to pass, and it sets e.Description before
    ''' returning False to fail.
    ''' </summary>
    Private Shared Function ParentValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim thisEqu As EQU = DirectCast(Target, EQU)
        ' An empty parent passes at once, so the lookups below run only when a parent code is
        ' given.
        If String.IsNullOrEmpty(thisEqu.ParentEqu) Then Return True
        Dim item As EQUInfo = Nothing
        ' A parent code that is not found fails with the NOSUCHITEM message, filled with the EQU
        ' caption and the code that was entered.
        If Not EQUInfoList.ContainsCode(thisEqu.ParentEqu, item) Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("EQU"), thisEqu.ParentEqu)
            Return False
        End If
        ' The cache is cleared after the existence check and before the parent and its ancestor
        ' list are read below.
        EQUInfoList.InvalidateCache()
        Dim parent As EQUInfo = EQUInfoList.GetEQUInfo(thisEqu.ParentEqu)
        ' Loop check: the rule fails when this item's number is in the list GetMyAncestor(False)
        ' returns for the proposed parent. For example, if the list returned for C contains A,
        ' setting ParentEqu of A to C is rejected, because the two would then point at each other.
        Dim allName As List(Of String) = parent.GetMyAncestor(False)
        If allName.Contains(thisEqu.EquNo) Then
            ' The English format string itself is passed to ResStr as the key; {0} receives the
            ' proposed parent and {1} this item's number.
            e.Description = String.Format(SatResourceProxy.ResStr("Equipment {0} can not be the parent of {1}. It's already one of {1} descendant"), thisEqu.ParentEqu, thisEqu.EquNo)
            Return False
        End If
        Return True
    End Function
#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Rules bound to named properties: Location must be a code in LOCInfoList, and ParentEqu gets
    ''' two rules, a plain lookup through EQUInfoList.ContainsCode followed by the loop check in
    ''' ParentValidator.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf LOCInfoList.ContainsCode, "Location")
        ValidationRules.AddRule(AddressOf EQUInfoList.ContainsCode, "ParentEqu")
        ValidationRules.AddRule(AddressOf ParentValidator, "ParentEqu")
    End Sub

    ''' <summary>
    ''' Apart from the fixed rules above, the rules come from the field list in ClassSchema(Of EQU),
    ''' so marking a field required, giving it a regex or mapping it to a lookup category there
    ''' changes validation without editing this class.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Any Mandatory Fields? - This is generated from ClassSchema:
        For Each _field As ClassField In ClassSchema(Of EQU)._fieldList
            ' Required fields get StringRequired at Error severity; a broken Error rule makes the
            ' object invalid, and Save then refuses it.
            If _field.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _field.FieldName, RuleSeverity.Error)
            End If
            If Not String.IsNullOrEmpty(_field.RegexPattern) Then
                ' A regex mismatch is registered only as a Warning, so it is reported to the user
                ' but does not make the object invalid.
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), RuleSeverity.Warning)
            End If
            '2008-08-29 Add Lookup validation support
            Dim info As CATMAPInfo = Nothing
            ' A field named in CATMAPInfoList is checked against LKUInfoList.ContainsLiveCode at
            ' Information severity, which reports an unknown code but never blocks saving.
            If CATMAPInfoList.ContainsCode(_field.FieldName, info) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _field.FieldName, RuleSeverity.Information)
            End If
        Next
        ' The base class adds its rules after this class's own.
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Factory Methods "

#Region " Constructors "
    ''' <summary>
    ''' Builds an instance without the data portal, so DataPortal_Create and its rule check do not
    ''' run and EquNo stays empty.
    ''' </summary>
    Public Shared Function BlankEQU() As EQU
        Return New EQU()
    End Function
#End Region

    ''' <summary>
    ''' Refuses a key that already exists for the current business entity. The refusal is a
    ''' SecurityException carrying the NOACCESS message rather than a validation error, so callers
    ''' must catch that type.
    ''' </summary>
    Public Shared Function NewEQU(ByVal pEquNo As String) As EQU
        If KeyDuplicated(pEquNo) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EQU")))
        End If

        ' The data portal builds a fresh instance, whose constructor reads the business-entity
        ' code, and then calls DataPortal_Create with this key.
        Return Csla.DataPortal.Create(Of EQU)(New Criteria(pEquNo))
    End Function
    ''' <summary>
    ''' Trims the ID before creating, so " P1 " and "P1" give the same key; a Nothing ID fails at
    ''' Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As EQU
        Dim pk As String = ID.Trim
        Return NewEQU(pk)
    End Function

    ''' <summary>
    ''' Passes the key untrimmed; GetBO is the entry point that trims first.
    ''' </summary>
    Public Shared Function GetEQU(ByVal pEquNo As String) As EQU
        Return Csla.DataPortal.Fetch(Of EQU)(New Criteria(pEquNo))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As EQU
        Dim pk As String = ID.Trim
        Return GetEQU(pk)
    End Function

    ''' <summary>
    ''' The row is removed under the business-entity code of the instance the data portal builds for
    ''' the delete, and the EQUInfoList cache is cleared afterwards, only if the delete did not
    ''' throw.
    ''' </summary>
    Public Shared Sub DeleteEQU(ByVal pEquNo As String)
        Csla.DataPortal.Delete(New Criteria(pEquNo))
        EQUInfoList.InvalidateCache()
    End Sub


    ''' <summary>
    ''' An unchanged object throws NOTDIRTY and one that is not savable, for example because an
    ''' Error rule is broken, throws INVALID; both are ValidationException, so the base Save never
    ''' sees these cases.
    ''' </summary>
    Public Overloads Overrides Function Save() As EQU
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EQU")))
        ' ApplyEdit commits any pending BeginEdit level so that the edited values are the ones
        ' saved.
        ApplyEdit()

        ' The base Save returns the saved object, which callers should keep using in place of this
        ' one.
        Dim ret As EQU = MyBase.Save
        ' The row version for this business entity is updated only after a save that did not
        ' throw.
        EQUInfoList.UpdateLatestRowVersion(_DTB)
        Return ret
    End Function

    ''' <summary>
    ''' Copies the whole object, including the business-entity code and every field value, under a
    ''' new key.
    ''' </summary>
    Public Function CloneEQU(ByVal ID As String) As EQU
        Dim bo As EQU = Clone()
        Dim pk As String = ID.Trim
        ' The new key is trimmed, so " P2" becomes "P2".
        bo._equNo = pk
        ' MarkNew makes a later save of the copy go to DataPortal_Insert.
        bo.MarkNew()

        ' Rules are rerun so the copy's broken-rule list matches its new key and state, and
        ' ApplyEdit then commits the edit level before the copy is returned.
        bo.ValidationRules.CheckRules()
        bo.ApplyEdit()

        Return bo
    End Function

    ''' <summary>
    ''' Private so instances come only from the factory methods, Clone or the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        ' Every string field starts empty because the setters call Equals on the stored value and
        ' AddInsertParameters calls Trim, both of which fail on Nothing.
        _equNo = String.Empty : _descriptn = String.Empty : _lookUp = String.Empty : _emplCode = String.Empty : _location = String.Empty : _assetCode = String.Empty
        _status = String.Empty : _modelNumber = String.Empty : _serialNumber = String.Empty : _manufacturer = String.Empty : _comments = String.Empty : _eq0 = String.Empty
        _eq1 = String.Empty : _eq2 = String.Empty : _eq3 = String.Empty : _eq4 = String.Empty : _eq5 = String.Empty : _eq6 = String.Empty
        _eq7 = String.Empty : _eq8 = String.Empty : _eq9 = String.Empty : _warrantyContract = String.Empty : _warrantyNotes = String.Empty : _contractor = String.Empty
        _vendor = String.Empty : _bomId = String.Empty : _deptId = String.Empty : _failureCauseId = String.Empty : _criticality = String.Empty : _notesToTech = String.Empty
        _parentEqu = String.Empty : _updatedBy = String.Empty : _isRunning = String.Empty : _itemCode = String.Empty : _meterLab = String.Empty : _meterUnit = String.Empty
        _inheritMeter = String.Empty : _meterLab2 = String.Empty : _meterUnit2 = String.Empty : _inheritMeter2 = String.Empty
    End Sub


#Region " Data Access "
    ''' <summary>
    ''' Carries the key through the data portal, which is why it is Serializable; being private, it
    ''' can be built only inside this class.
    ''' </summary>
    <Serializable()> _
        Private Class Criteria
        Public _equNo As String = String.Empty
        ''' single parameter criteria for single items
        Public Sub New(ByVal pEquNo As String)
            _equNo = pEquNo
        End Sub
    End Class


    ''' <summary>
    ''' RunLocal keeps creation on the calling side even when a remote data portal is configured,
    ''' since DataPortal_Create does no database work.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _equNo = criteria._equNo
        ' Checking all rules right away lets a new object report broken rules, such as empty
        ' required fields, before anything is edited.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads the row for this entity and key; when no row matches, FetchObject is skipped and the
    ''' returned object keeps the empty defaults from the constructor.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand
                ' The SqlText XML literal holds only the statement text; the values are bound as
                ' parameters below.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EQUIPMENT WHERE DTB=@DTB AND EQU_NO=@EQU_NO</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@EQU_NO", If(criteria._equNo, String.Empty))

                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    ' Only the first matching row is loaded.
                    If dr.Read Then
                        Me.FetchObject(dr)
                        ' MarkOld flags the object as existing and unchanged, so a later Save goes
                        ' to DataPortal_Update.
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Copies one row into the fields. SafeDataReader returns empty strings and zeros for database
    ''' nulls, so the TrimEnd calls do not fail, and removing trailing spaces lets the values
    ''' compare equal to typed input in the setters.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _equNo = dr.GetString("EQU_NO").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _lookUp = dr.GetString("LOOK_UP").TrimEnd
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        _modelNumber = dr.GetString("MODEL_NUMBER").TrimEnd
        _serialNumber = dr.GetString("SERIAL_NUMBER").TrimEnd
        _manufacturer = dr.GetString("MANUFACTURER").TrimEnd
        ' Date columns are read as integers and assigned to the SmartDate Text through implicit
        ' conversion, so how the stored number is interpreted depends on the SmartDate Text
        ' setter.
        _dateAcquired.Text = dr.GetInt32("DATE_ACQUIRED")
        _dateSold.Text = dr.GetInt32("DATE_SOLD")
        ' Money columns are read as Decimal and likewise handed to the SmartFloat Text.
        _purchasePrice.Text = dr.GetDecimal("PURCHASE_PRICE")
        _salvageValue.Text = dr.GetDecimal("SALVAGE_VALUE")
        _currentValue.Text = dr.GetDecimal("CURRENT_VALUE")
        _comments = dr.GetString("COMMENTS").TrimEnd
        _eq0 = dr.GetString("EQ0").TrimEnd
        _eq1 = dr.GetString("EQ1").TrimEnd
        _eq2 = dr.GetString("EQ2").TrimEnd
        _eq3 = dr.GetString("EQ3").TrimEnd
        _eq4 = dr.GetString("EQ4").TrimEnd
        _eq5 = dr.GetString("EQ5").TrimEnd
        _eq6 = dr.GetString("EQ6").TrimEnd
        _eq7 = dr.GetString("EQ7").TrimEnd
        _eq8 = dr.GetString("EQ8").TrimEnd
        _eq9 = dr.GetString("EQ9").TrimEnd
        _nextSchedMaint.Text = dr.GetInt32("NEXT_SCHED_MAINT")
        _warrantyContract = dr.GetString("WARRANTY_CONTRACT").TrimEnd
        _warrantyExpiry.Text = dr.GetInt32("WARRANTY_EXPIRY")
        _warrantyNotes = dr.GetString("WARRANTY_NOTES").TrimEnd
        _contractor = dr.GetString("CONTRACTOR").TrimEnd
        _vendor = dr.GetString("VENDOR").TrimEnd
        _bomId = dr.GetString("BOM_ID").TrimEnd
        _deptId = dr.GetString("DEPT_ID").TrimEnd
        _failureCauseId = dr.GetString("FAILURE_CAUSE_ID").TrimEnd
        _criticality = dr.GetString("CRITICALITY").TrimEnd
        _dateDisposed.Text = dr.GetInt32("DATE_DISPOSED")
        _notesToTech = dr.GetString("NOTES_TO_TECH").TrimEnd
        _parentEqu = dr.GetString("PARENT_EQU").TrimEnd
        _currentCircHours = dr.GetDecimal("CURRENT_CIRC_HOURS")
        _updated = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        ' The running flag stays as raw text here; IsRunning interprets it.
        _isRunning = dr.GetString("IS_RUNNING").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _meterLab = dr.GetString("METER_LAB").TrimEnd
        _meterUnit = dr.GetString("METER_UNIT").TrimEnd
        _meterWeightPrcnt.Text = dr.GetDecimal("METER_WEIGHT_PRCNT")
        _inheritMeter = dr.GetString("INHERIT_METER").TrimEnd
        _readingDate.Text = dr.GetInt32("READING_DATE")
        _rollOver1.Text = dr.GetDecimal("ROLL_OVER1")
        _meterReading.Text = dr.GetDecimal("METER_READING")
        _aveMeterUnit.Text = dr.GetDecimal("AVE_METER_UNIT")
        _meterLab2 = dr.GetString("METER_LAB2").TrimEnd
        _meterUnit2 = dr.GetString("METER_UNIT2").TrimEnd
        _meter2WeightPrcnt.Text = dr.GetDecimal("METER2_WEIGHT_PRCNT")
        _inheritMeter2 = dr.GetString("INHERIT_METER2").TrimEnd
        _readingDate2.Text = dr.GetInt32("READING_DATE2")
        _rollOver2.Text = dr.GetDecimal("ROLL_OVER2")
        _meterReading2.Text = dr.GetDecimal("METER_READING2")
        _aveMeterUnit2.Text = dr.GetDecimal("AVE_METER_UNIT2")

    End Sub

    ''' <summary>
    ''' One stored procedure serves both insert and update, because DataPortal_Update calls this
    ''' method; any difference between the two cases is handled inside the procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_EQU_InsertUpdate"

                Me.AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parameter names must match the procedure's parameters. Text values are trimmed at both ends
    ''' on the way out, whereas FetchObject trims only the end on the way in.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' Passed without the fallback to an empty string that fetch and delete apply.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@LOOK_UP", _lookUp.Trim)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        cm.Parameters.AddWithValue("@MODEL_NUMBER", _modelNumber.Trim)
        cm.Parameters.AddWithValue("@SERIAL_NUMBER", _serialNumber.Trim)
        cm.Parameters.AddWithValue("@MANUFACTURER", _manufacturer.Trim)
        cm.Parameters.AddWithValue("@DATE_ACQUIRED", _dateAcquired.DBValue)
        cm.Parameters.AddWithValue("@DATE_SOLD", _dateSold.DBValue)
        ' The three money fields are sent with DBZeroValue, while the meter values further down
        ' use DBValue.
        cm.Parameters.AddWithValue("@PURCHASE_PRICE", _purchasePrice.DBZeroValue)
        cm.Parameters.AddWithValue("@SALVAGE_VALUE", _salvageValue.DBZeroValue)
        cm.Parameters.AddWithValue("@CURRENT_VALUE", _currentValue.DBZeroValue)
        cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim)
        cm.Parameters.AddWithValue("@EQ0", _eq0.Trim)
        cm.Parameters.AddWithValue("@EQ1", _eq1.Trim)
        cm.Parameters.AddWithValue("@EQ2", _eq2.Trim)
        cm.Parameters.AddWithValue("@EQ3", _eq3.Trim)
        cm.Parameters.AddWithValue("@EQ4", _eq4.Trim)
        cm.Parameters.AddWithValue("@EQ5", _eq5.Trim)
        cm.Parameters.AddWithValue("@EQ6", _eq6.Trim)
        cm.Parameters.AddWithValue("@EQ7", _eq7.Trim)
        cm.Parameters.AddWithValue("@EQ8", _eq8.Trim)
        cm.Parameters.AddWithValue("@EQ9", _eq9.Trim)
        cm.Parameters.AddWithValue("@NEXT_SCHED_MAINT", _nextSchedMaint.DBValue)
        cm.Parameters.AddWithValue("@WARRANTY_CONTRACT", _warrantyContract.Trim)
        cm.Parameters.AddWithValue("@WARRANTY_EXPIRY", _warrantyExpiry.DBValue)
        cm.Parameters.AddWithValue("@WARRANTY_NOTES", _warrantyNotes.Trim)
        cm.Parameters.AddWithValue("@CONTRACTOR", _contractor.Trim)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@BOM_ID", _bomId.Trim)
        cm.Parameters.AddWithValue("@DEPT_ID", _deptId.Trim)
        cm.Parameters.AddWithValue("@FAILURE_CAUSE_ID", _failureCauseId.Trim)
        cm.Parameters.AddWithValue("@CRITICALITY", _criticality.Trim)
        cm.Parameters.AddWithValue("@DATE_DISPOSED", _dateDisposed.DBValue)
        cm.Parameters.AddWithValue("@NOTES_TO_TECH", _notesToTech.Trim)
        cm.Parameters.AddWithValue("@PARENT_EQU", _parentEqu.Trim)
        cm.Parameters.AddWithValue("@CURRENT_CIRC_HOURS", _currentCircHours)
        ' The stamp is computed at save time through the ToSunDate extension and is not taken from
        ' the Updated property.
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        ' Writes back the value loaded at fetch; this method does not set the updating user.
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
        ' IS_RUNNING, INHERIT_METER and INHERIT_METER2 are sent untrimmed, unlike the other text
        ' fields; the IsRunning setter itself writes only "Y" or an empty string.
        cm.Parameters.AddWithValue("@IS_RUNNING", _isRunning)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@METER_LAB", _meterLab.Trim)
        cm.Parameters.AddWithValue("@METER_UNIT", _meterUnit.Trim)
        cm.Parameters.AddWithValue("@METER_WEIGHT_PRCNT", _meterWeightPrcnt.DBValue)
        cm.Parameters.AddWithValue("@INHERIT_METER", _inheritMeter)
        cm.Parameters.AddWithValue("@READING_DATE", _readingDate.DBValue)
        cm.Parameters.AddWithValue("@ROLL_OVER1", _rollOver1.DBValue)
        cm.Parameters.AddWithValue("@METER_READING", _meterReading.DBValue)
        cm.Parameters.AddWithValue("@AVE_METER_UNIT", _aveMeterUnit.DBValue)
        cm.Parameters.AddWithValue("@METER_LAB2", _meterLab2.Trim)
        cm.Parameters.AddWithValue("@METER_UNIT2", _meterUnit2.Trim)
        cm.Parameters.AddWithValue("@METER2_WEIGHT_PRCNT", _meter2WeightPrcnt.DBValue)
        cm.Parameters.AddWithValue("@INHERIT_METER2", _inheritMeter2)
        cm.Parameters.AddWithValue("@READING_DATE2", _readingDate2.DBValue)
        cm.Parameters.AddWithValue("@ROLL_OVER2", _rollOver2.DBValue)
        cm.Parameters.AddWithValue("@METER_READING2", _meterReading2.DBValue)
        cm.Parameters.AddWithValue("@AVE_METER_UNIT2", _aveMeterUnit2.DBValue)
    End Sub

    ''' <summary>
    ''' Updates reuse the insert path, so a change to the saved columns needs to be made only in
    ''' AddInsertParameters.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Me.DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deleting an object marked for deletion reuses the criteria-based delete, keyed by the
    ''' current EquNo.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_equNo))
    End Sub

    ''' <summary>
    ''' Removes the row for this entity and key with parameterised SQL; this method does not clear
    ''' the EQUInfoList cache itself.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = mgr.Connection.CreateSQLCommand
                cm.CommandText = <SqlText>DELETE velvatix_EQUIPMENT WHERE DTB=@DTB AND EQU_NO=@EQU_NO</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@EQU_NO", If(criteria._equNo, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Answers from the EQUInfoList cache, whereas KeyDuplicated counts rows in the table directly,
    ''' so the two can disagree while the cache is out of date.
    ''' </summary>
    Public Shared Function Exists(ByVal pEquNo As String) As Boolean
        Dim item As EQUInfo = Nothing
        Return EQUInfoList.ContainsCode(pEquNo, item)
    End Function
    ''' <summary>
    ''' A Key duplicated BO can save but can not insert
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pEquNo As String) As Boolean
        ' Being Shared, it uses the business-entity code of the current context rather than an
        ' instance's _DTB. Single quotes are doubled before both values are placed inside the SQL
        ' string literals, so a key such as AB'C is written as AB''C.
        Dim beCode As String = If(Context.velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''")
        Dim equNo As String = If(pEquNo, String.Empty).Replace("'", "''")
        ' Values are embedded in the statement text here, unlike the parameterised fetch and
        ' delete.
        Dim sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_EQUIPMENT WHERE DTB='<%= beCode %>' AND EQU_NO='<%= equNo %>'</SqlText>.Value.Trim
        ' Any count above zero means the key is taken; an empty string is passed as the second
        ' argument of GetScalarInteger.
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

#End Region

#Region "Implements IGenPartObject"
    ''' <summary>
    ''' Generic callers clone through CloneEQU, so the key is trimmed and the copy is marked new.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneEQU(newId)
    End Function

    ''' <summary>
    ''' Instance wrapper over the Shared GetBO: it ignores the current object and fetches a fresh
    ''' one by the trimmed ID. The private IGenPartObject_GetBO below routes the interface call
    ''' through it.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return Me.getBO1(id)
    End Function

    ''' <summary>
    ''' Starts from StandardReferenceCommands and appends "Seperator" and then "Reset" at the end of
    ''' the list.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim cmdList As List(Of String) = StandardReferenceCommands().ToList
        cmdList.Add("Seperator")
        cmdList.Add("Reset")
        Return cmdList.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' Returns the namespace-qualified type name; myName passes the same text through the Leaf
        ' extension.
        Return GetType(EQU).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(EQU).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return EQUInfoList.GetEQUInfoList
    End Function
    ''' <summary>
    ''' Looks up the bill-of-material detail list by the BomId currently held in memory.
    ''' </summary>
    Public Function GetMyBOM() As BOMDETInfoList
        Return BOMDETInfoList.GetBOMDETInfoList_ByBomId(_bomId)
    End Function
#End Region

#Region "Custom Change History"
    ''' <summary>
    ''' Stored as text and exposed as Boolean: "Y" in either case reads True, and anything else,
    ''' including an empty string, reads False.
    ''' </summary>
    Private _isRunning As String
    Public Property IsRunning() As Boolean
        Get
            Return _isRunning.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' The comparison goes through the getter, so setting True while the stored text is "y"
            ' does nothing and leaves "y" in place; setting False stores an empty string.
            If Not IsRunning.Equals(value) Then
                _isRunning = If(value, "Y", String.Empty)
                PropertyHasChanged("IsRunning")
            End If
        End Set
    End Property

    Private _itemCode As String
    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    Private _meterLab As String
    Public Property MeterLab() As String
        Get
            Return _meterLab
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterLab", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterLab.Equals(value) Then
                _meterLab = value
                PropertyHasChanged("MeterLab")
            End If
        End Set
    End Property

    Private _meterUnit As String
    Public Property MeterUnit() As String
        Get
            Return _meterUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterUnit.Equals(value) Then
                _meterUnit = value
                PropertyHasChanged("MeterUnit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Meter fields follow the same text-over-SmartFloat and text-over-SmartDate pattern as the
    ''' earlier ones, but a missing value becomes an empty string here rather than going through Nz.
    ''' </summary>
    Private _meterWeightPrcnt As SmartFloat
    Public Property MeterWeightPrcnt() As String
        Get
            Return _meterWeightPrcnt.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterWeightPrcnt", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterWeightPrcnt.Equals(value) Then
                _meterWeightPrcnt.Text = value
                PropertyHasChanged("MeterWeightPrcnt")
            End If
        End Set
    End Property

    Private _inheritMeter As String
    Public Property InheritMeter() As String
        Get
            Return _inheritMeter
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InheritMeter", True)
            If value Is Nothing Then value = String.Empty
            If Not _inheritMeter.Equals(value) Then
                _inheritMeter = value
                PropertyHasChanged("InheritMeter")
            End If
        End Set
    End Property

    Private _readingDate As SmartDate
    Public Property ReadingDate() As String
        Get
            Return _readingDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReadingDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _readingDate.Equals(value) Then
                _readingDate.Text = value
                PropertyHasChanged("ReadingDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Friend access lets other code in this assembly write the field directly, and such writes
    ''' skip CanWriteProperty and PropertyHasChanged, so they neither mark the object dirty nor
    ''' rerun rules.
    ''' </summary>
    Friend _rollOver1 As SmartFloat
    Public Property RollOver1() As String
        Get
            Return _rollOver1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RollOver1", True)
            If value Is Nothing Then value = String.Empty
            If Not _rollOver1.Equals(value) Then
                _rollOver1.Text = value
                PropertyHasChanged("RollOver1")
            End If
        End Set
    End Property

    Private _meterReading As SmartFloat
    Public Property MeterReading() As String
        Get
            Return _meterReading.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterReading", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterReading.Equals(value) Then
                _meterReading.Text = value
                PropertyHasChanged("MeterReading")
            End If
        End Set
    End Property

    Private _aveMeterUnit As SmartFloat
    Public Property AveMeterUnit() As String
        Get
            Return _aveMeterUnit.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AveMeterUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _aveMeterUnit.Equals(value) Then
                _aveMeterUnit.Text = value
                PropertyHasChanged("AveMeterUnit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The second-meter fields mirror the first meter's one for one, with their own columns in
    ''' FetchObject and their own parameters in AddInsertParameters.
    ''' </summary>
    Private _meterLab2 As String
    Public Property MeterLab2() As String
        Get
            Return _meterLab2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterLab2", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterLab2.Equals(value) Then
                _meterLab2 = value
                PropertyHasChanged("MeterLab2")
            End If
        End Set
    End Property

    Private _meterUnit2 As String
    Public Property MeterUnit2() As String
        Get
            Return _meterUnit2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterUnit2", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterUnit2.Equals(value) Then
                _meterUnit2 = value
                PropertyHasChanged("MeterUnit2")
            End If
        End Set
    End Property

    Private _meter2WeightPrcnt As SmartFloat
    Public Property Meter2WeightPrcnt() As String
        Get
            Return _meter2WeightPrcnt.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Meter2WeightPrcnt", True)
            If value Is Nothing Then value = String.Empty
            If Not _meter2WeightPrcnt.Equals(value) Then
                _meter2WeightPrcnt.Text = value
                PropertyHasChanged("Meter2WeightPrcnt")
            End If
        End Set
    End Property

    Private _inheritMeter2 As String
    Public Property InheritMeter2() As String
        Get
            Return _inheritMeter2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InheritMeter2", True)
            If value Is Nothing Then value = String.Empty
            If Not _inheritMeter2.Equals(value) Then
                _inheritMeter2 = value
                PropertyHasChanged("InheritMeter2")
            End If
        End Set
    End Property

    Private _readingDate2 As SmartDate
    Public Property ReadingDate2() As String
        Get
            Return _readingDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReadingDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _readingDate2.Equals(value) Then
                _readingDate2.Text = value
                PropertyHasChanged("ReadingDate2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Friend like _rollOver1, with the same effect: direct writes bypass change tracking and
    ''' rules.
    ''' </summary>
    Friend _rollOver2 As SmartFloat
    Public Property RollOver2() As String
        Get
            Return _rollOver2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RollOver2", True)
            If value Is Nothing Then value = String.Empty
            If Not _rollOver2.Equals(value) Then
                _rollOver2.Text = value
                PropertyHasChanged("RollOver2")
            End If
        End Set
    End Property

    Private _meterReading2 As SmartFloat
    Public Property MeterReading2() As String
        Get
            Return _meterReading2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MeterReading2", True)
            If value Is Nothing Then value = String.Empty
            If Not _meterReading2.Equals(value) Then
                _meterReading2.Text = value
                PropertyHasChanged("MeterReading2")
            End If
        End Set
    End Property

    Private _aveMeterUnit2 As SmartFloat
    Public Property AveMeterUnit2() As String
        Get
            Return _aveMeterUnit2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AveMeterUnit2", True)
            If value Is Nothing Then value = String.Empty
            If Not _aveMeterUnit2.Equals(value) Then
                _aveMeterUnit2.Text = value
                PropertyHasChanged("AveMeterUnit2")
            End If
        End Set
    End Property


#End Region

End Class
End Namespace
