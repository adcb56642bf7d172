' Defines AB, a CSLA editable root object that holds one row of the SSRFFBR table. Each row is
' keyed by asset code and budget and scoped by the business-entity code captured when the instance
' is constructed. NewAB creates an instance through the data portal and seeds it from the ARInfo
' record for the asset. GetAB fetches the row with LINQ to SQL, and Save sends every field to one
' stored procedure that serves both insert and update. Composite IDs travel as "asset:budget"
' strings, built by GetIdValue and split by one regular expression in NewBO, GetBO, CompareTo and
' CloneBO. CreateFromAR and ResetAssetValue are batch helpers that create missing records for a
' ledger and recompute stored amounts, and ABInfoList's cache is invalidated on save, delete and
' bulk creation.
Imports Csla
Imports Csla.Serialization
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace FA
''' <summary>
''' Serializable so CSLA can clone the object and move it across the data portal; IComparable lets
''' lists of AB sort by the composite key.
''' </summary>
<Serializable()> Public Class AB
    Inherits Csla.BusinessBase(Of AB)
    Implements velvatix.Helper.IGenPartObject, IComparable

#Region "Business Properties and Methods"

    Private _DTB As String = String.Empty
    ''' <summary>
    ''' The asset code and budget together form the key; they are trimmed on fetch and trimmed again
    ''' in GetIdValue, so IDs never carry padding.
    ''' </summary>
    Private _assetCode As String = String.Empty
    Private _budget As String = String.Empty
    Private _lookup As String = String.Empty
    Private _name As String = String.Empty
    Private _updated As String = String.Empty
    Private _status As String = String.Empty
    ''' <summary>
    ''' Period values are held as SmartPeriod objects: properties expose Text, while
    ''' AddInsertParameters sends DBValue to the database.
    ''' </summary>
    Private _startPerd As New SmartPeriod
    Private _endPerd As New SmartPeriod
    Private _lastPerd As New SmartPeriod
    Private _dispPerd As New SmartPeriod
    Private _bsAc As String = String.Empty
    Private _plAc As String = String.Empty
    Private _disposed As String = String.Empty
    Private _transPres As String = String.Empty
    Private _lastTrans As String = String.Empty
    ''' <summary>
    ''' Gross, depreciation and net amounts have no setters; in this class they are only assigned in
    ''' DataPortal_Fetch and ResetAssetValue.
    ''' </summary>
    Private _baseGross As Decimal
    Private _baseDep As Decimal
    Private _baseNet As Decimal
    Private _baseMeth As String = String.Empty
    Private _basePerc As Decimal
    Private _baseFinal As Decimal
    Private _tableCode As String = String.Empty
    Private _tableCol As String = String.Empty
    Private _convCode As String = String.Empty
    Private _otherGros As Decimal
    Private _otherDep As Decimal
    Private _otherNet As Decimal
    Private _otherMeth As String = String.Empty
    Private _otherPerc As Decimal
    Private _otherFinl As Decimal
    Private _otherCode As String = String.Empty
    Private _otherCol As String = String.Empty
    Private _fvOver As String = String.Empty
    Private _baseDays1stPd As Integer
    Private _baseActiveDays As Integer
    Private _otherDays1stPd As Integer
    Private _otherActiveDays As Integer
    Private _lastDepAm As Decimal
    Private _lastDepOAm As Decimal
    Private _basePostFinVal As Decimal
    Private _otherPostFinVal As Decimal

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Budget() As String
        Get
            Return _budget
        End Get
    End Property

    Public ReadOnly Property Lookup() As String
        Get
            Return _lookup
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public Property Updated() As String
        Get
            Return _updated
        End Get
        Set(ByVal value As String)
            ' Every setter follows the same CSLA sequence: check write permission, normalise
            ' Nothing to an empty string so Equals cannot fail, and call PropertyHasChanged only
            ' on a real change, which marks the object dirty and reruns that property's rules.
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Equals(value) Then
                _updated = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    Public Property StartPerd() As String
        Get
            Return _startPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StartPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _startPerd.Equals(value) Then
                _startPerd.Text = value
                PropertyHasChanged("StartPerd")
            End If
        End Set
    End Property

    Public Property EndPerd() As String
        Get
            Return _endPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EndPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _endPerd.Equals(value) Then
                _endPerd.Text = value
                PropertyHasChanged("EndPerd")
            End If
        End Set
    End Property

    Public Property LastPerd() As String
        Get
            Return _lastPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LastPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _lastPerd.Equals(value) Then
                _lastPerd.Text = value
                PropertyHasChanged("LastPerd")
            End If
        End Set
    End Property

    Public Property DispPerd() As String
        Get
            Return _dispPerd.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DispPerd", True)
            If value Is Nothing Then value = String.Empty
            If Not _dispPerd.Equals(value) Then
                _dispPerd.Text = value
                PropertyHasChanged("DispPerd")
            End If
        End Set
    End Property

    Public Property BsAc() As String
        Get
            Return _bsAc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BsAc", True)
            If value Is Nothing Then value = String.Empty
            If Not _bsAc.Equals(value) Then
                _bsAc = value
                PropertyHasChanged("BsAc")
            End If
        End Set
    End Property

    Public Property PlAc() As String
        Get
            Return _plAc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PlAc", True)
            If value Is Nothing Then value = String.Empty
            If Not _plAc.Equals(value) Then
                _plAc = value
                PropertyHasChanged("PlAc")
            End If
        End Set
    End Property

    Public Property Disposed() As String
        Get
            Return _disposed
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Disposed", True)
            If value Is Nothing Then value = String.Empty
            If Not _disposed.Equals(value) Then
                _disposed = value
                PropertyHasChanged("Disposed")
            End If
        End Set
    End Property

    Public Property TransPres() As String
        Get
            Return _transPres
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TransPres", True)
            If value Is Nothing Then value = String.Empty
            If Not _transPres.Equals(value) Then
                _transPres = value
                PropertyHasChanged("TransPres")
            End If
        End Set
    End Property

    Public ReadOnly Property LastTrans() As String
        Get
            ' The raw stored string is wrapped in a new SmartDate on every read, so the displayed
            ' text follows SmartDate's formatting rather than the stored form.
            Dim _date As New velvatix.Helper.SmartDate(_lastTrans)
            Return _date.Text
        End Get
    End Property

    Public ReadOnly Property BaseGross() As String
        Get
            ' Base amounts are formatted with ToFinancialAmountStr, while the Other amounts
            ' further down use ToBusinessAmountStr, so the two sets may display differently.
            Return _baseGross.ToFinancialAmountStr
        End Get
    End Property

    Public ReadOnly Property BaseDep() As String
        Get
            Return _baseDep.ToFinancialAmountStr
        End Get
    End Property

    Public ReadOnly Property BaseNet() As String
        Get
            Return _baseNet.ToFinancialAmountStr
        End Get
    End Property

    Public Property BaseMeth() As String
        Get
            Return _baseMeth
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BaseMeth", True)
            If value Is Nothing Then value = String.Empty
            If Not _baseMeth.Equals(value) Then
                _baseMeth = value
                PropertyHasChanged("BaseMeth")
            End If
        End Set
    End Property

    Public Property BasePerc() As String
        Get
            ' Zero is shown as an empty string, so a blank field and an explicit 0 look the same
            ' to the UI.
            If _basePerc = 0 Then Return String.Empty Else Return CStr(_basePerc)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BasePerc", True)
            ' Empty or Nothing input is stored as 0. Other text goes through CDec, which uses the
            ' current culture and throws on non-numeric input. For example, "12.5" stores 12.5D,
            ' and setting "" stores 0, which the getter then returns as "".
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _basePerc.Equals(CDec(value)) Then
                _basePerc = CDec(value)
                PropertyHasChanged("BasePerc")
            End If
        End Set
    End Property

    Public Property BaseFinal() As Decimal
        Get
            Return _baseFinal
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("BaseFinal", True)
            If Not _baseFinal.Equals(value) Then
                _baseFinal = value
                PropertyHasChanged("BaseFinal")
            End If
        End Set
    End Property

    Public Property TableCode() As String
        Get
            Return _tableCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TableCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _tableCode.Equals(value) Then
                _tableCode = value
                PropertyHasChanged("TableCode")
            End If
        End Set
    End Property

    Public Property TableCol() As String
        Get
            Return _tableCol
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TableCol", True)
            If value Is Nothing Then value = String.Empty
            If Not _tableCol.Equals(value) Then
                _tableCol = value
                PropertyHasChanged("TableCol")
            End If
        End Set
    End Property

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

    Public ReadOnly Property OtherGros() As String
        Get
            Return _otherGros.ToBusinessAmountStr
        End Get
    End Property

    Public ReadOnly Property OtherDep() As String
        Get
            Return _otherDep.ToBusinessAmountStr
        End Get
    End Property

    Public ReadOnly Property OtherNet() As String
        Get
            Return _otherNet.ToBusinessAmountStr
        End Get
    End Property

    Public Property OtherMeth() As String
        Get
            Return _otherMeth
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherMeth", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherMeth.Equals(value) Then
                _otherMeth = value
                PropertyHasChanged("OtherMeth")
            End If
        End Set
    End Property

    Public Property OtherPerc() As String
        Get
            ' Same convention as BasePerc: a stored zero reads back as an empty string.
            If _otherPerc = 0 Then Return String.Empty Else Return CStr(_otherPerc)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherPerc", True)
            ' Mirrors BasePerc: blank becomes 0, and text that CDec cannot convert throws before
            ' any field changes.
            If String.IsNullOrEmpty(value) Then value = CStr(0)
            If Not _otherPerc.Equals(CDec(value)) Then
                _otherPerc = CDec(value)
                PropertyHasChanged("OtherPerc")
            End If
        End Set
    End Property

    Public Property OtherFinl() As Decimal
        Get
            Return _otherFinl
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("OtherFinl", True)
            If Not _otherFinl.Equals(value) Then
                _otherFinl = value
                PropertyHasChanged("OtherFinl")
            End If
        End Set
    End Property

    Public Property OtherCode() As String
        Get
            Return _otherCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherCode.Equals(value) Then
                _otherCode = value
                PropertyHasChanged("OtherCode")
            End If
        End Set
    End Property

    Public Property OtherCol() As String
        Get
            Return _otherCol
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherCol", True)
            If value Is Nothing Then value = String.Empty
            If Not _otherCol.Equals(value) Then
                _otherCol = value
                PropertyHasChanged("OtherCol")
            End If
        End Set
    End Property

    Public Property FvOver() As String
        Get
            Return _fvOver
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FvOver", True)
            If value Is Nothing Then value = String.Empty
            If Not _fvOver.Equals(value) Then
                _fvOver = value
                PropertyHasChanged("FvOver")
            End If
        End Set
    End Property

    Public Property BaseDays1stPd() As Integer
        Get
            Return _baseDays1stPd
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("BaseDays1stPd", True)
            If Not _baseDays1stPd.Equals(value) Then
                _baseDays1stPd = value
                PropertyHasChanged("BaseDays1stPd")
            End If
        End Set
    End Property

    Public Property BaseActiveDays() As Integer
        Get
            Return _baseActiveDays
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("BaseActiveDays", True)
            If Not _baseActiveDays.Equals(value) Then
                _baseActiveDays = value
                PropertyHasChanged("BaseActiveDays")
            End If
        End Set
    End Property

    Public Property OtherDays1stPd() As Integer
        Get
            Return _otherDays1stPd
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("OtherDays1stPd", True)
            If Not _otherDays1stPd.Equals(value) Then
                _otherDays1stPd = value
                PropertyHasChanged("OtherDays1stPd")
            End If
        End Set
    End Property

    Public Property OtherActiveDays() As Integer
        Get
            Return _otherActiveDays
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("OtherActiveDays", True)
            If Not _otherActiveDays.Equals(value) Then
                _otherActiveDays = value
                PropertyHasChanged("OtherActiveDays")
            End If
        End Set
    End Property

    Public Property LastDepAm() As Decimal
        Get
            Return _lastDepAm
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("LastDepAm", True)
            If Not _lastDepAm.Equals(value) Then
                _lastDepAm = value
                PropertyHasChanged("LastDepAm")
            End If
        End Set
    End Property

    Public Property LastDepOAm() As Decimal
        Get
            Return _lastDepOAm
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("LastDepOAm", True)
            If Not _lastDepOAm.Equals(value) Then
                _lastDepOAm = value
                PropertyHasChanged("LastDepOAm")
            End If
        End Set
    End Property

    Public Property BasePostFinVal() As Decimal
        Get
            Return _basePostFinVal
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("BasePostFinVal", True)
            If Not _basePostFinVal.Equals(value) Then
                _basePostFinVal = value
                PropertyHasChanged("BasePostFinVal")
            End If
        End Set
    End Property

    Public Property OtherPostFinVal() As Decimal
        Get
            Return _otherPostFinVal
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("OtherPostFinVal", True)
            If Not _otherPostFinVal.Equals(value) Then
                _otherPostFinVal = value
                PropertyHasChanged("OtherPostFinVal")
            End If
        End Set
    End Property

#End Region

#Region "Constructors and Factory Methods"

    ''' <summary>
    ''' Private so instances come only from the factory methods or the data portal; capturing the
    ''' entity code here scopes every later data access of this instance.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Use it to create a new blank instance of <see cref="AB"/>.
    ''' </summary>
    Public Shared Function BlankAB() As AB
        ' Returns an instance with no key and no data-portal initialisation, so validation rules
        ' have not been checked on it.
        Return New AB()
    End Function

    ''' <summary>
    ''' Use it to start the process of creating a new <see cref="AB"/> instance.
    ''' </summary>
    ''' <param name="pAssetCode">The primary key value.</param>
    ''' <param name="pBudget">The primary key value.</param>
    Public Shared Function NewAB(ByVal pAssetCode As String, ByVal pBudget As String) As AB
        Dim _newAb As AB
        ' DataPortal.Create runs DataPortal_Create locally, which stores the two keys and checks
        ' rules before the ARInfo defaults below are copied in.
        _newAb = Csla.DataPortal.Create(Of AB)(New Criteria(pAssetCode, pBudget))
        ' Defaults for the new record are taken from the asset's ARInfo entry. These writes go
        ' straight to fields, so no change notification or per-property rule check runs for them.
        Dim _info As ARInfo = ARInfoList.GetARInfo(pAssetCode)
        _newAb._disposed = _info.Disposed
        _newAb._status = _info.Status
        _newAb._baseActiveDays = _info.BaseActiveDays
        _newAb._baseDays1stPd = _info.BaseDays1stPd
        _newAb._baseMeth = _info.BaseMeth
        _newAb._basePerc = _info.BasePerc
        ' The start period is converted with toSunPeriod before being stored, whereas the end
        ' period is copied as it stands.
        _newAb._startPerd.Text = _info.SStartPerd.toSunPeriod
        _newAb._endPerd.Text = _info.EndPerd
        _newAb._otherActiveDays = _info.OtherActiveDays
        _newAb._otherDays1stPd = _info.OtherDays1stPd
        _newAb._otherMeth = _info.OtherMeth
        _newAb._otherPerc = _info.OtherPerc
        _newAb._bsAc = _info.BsAc
        _newAb._plAc = _info.PlAc
        Return _newAb
    End Function

    ''' <summary>
    ''' Use it to start the process of creating a new <see cref="AB"/> instance.
    ''' </summary>
    ''' <param name="ID">The combined primary key value.</param>
    Public Shared Function NewBO(ByVal ID As String) As AB
        ' The pattern yields the text before the first colon, then each segment after a colon.
        ' "A100:B1" gives "A100" and "B1". An ID without a colon yields a single match, so reading
        ' match(1) throws.
        Dim match = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pAssetCode As String = match(0).Value.Trim
        Dim pBudget As String = match(1).Value.Trim
        Return NewAB(pAssetCode, pBudget)
    End Function

    ''' <summary>
    ''' Use it to retrieve an existing <see cref="AB"/> object.
    ''' </summary>
    ''' <param name="pAssetCode">The primary key value.</param>
    ''' <param name="pBudget">The primary key value.</param>
    Public Shared Function GetAB(ByVal pAssetCode As String, ByVal pBudget As String) As AB
        Dim _ab As AB = Csla.DataPortal.Fetch(Of AB)(New Criteria(pAssetCode, pBudget))
        ' Status is always replaced by the asset's current ARInfo status after the fetch, so the
        ' stored column value is never what callers see. Assigning the field directly leaves the
        ' object clean.
        _ab._status = ARInfoList.GetARInfo(_ab._assetCode).Status
        Return _ab
    End Function

    ''' <summary>
    ''' Use it to retrieve an existing <see cref="AB"/> object.
    ''' </summary>
    ''' <param name="ID">The combined primary key value.</param>
    Public Shared Function GetBO(ByVal ID As String) As AB
        ' Same split as NewBO: the asset code comes first, then the budget.
        Dim match = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pAssetCode As String = match(0).Value.Trim
        Dim pBudget As String = match(1).Value.Trim
        Return GetAB(pAssetCode, pBudget)
    End Function

    ''' <summary>
    ''' Use it to delete existing <see cref="AB"/> object from database.
    ''' </summary>
    ''' <param name="pAssetCode">The primary key value.</param>
    ''' <param name="pBudget">The primary key value.</param>
    Public Shared Sub DeleteAB(ByVal pAssetCode As String, ByVal pBudget As String)
        ' The cache is invalidated before the delete runs, so a failed delete still forces the
        ' list to reload.
        ABInfoList.InvalidateCache()
        Csla.DataPortal.Delete(New Criteria(pAssetCode, pBudget))
    End Sub

    ''' <summary>
    ''' Use it to save the current changes.
    ''' </summary>
    Public Overrides Function Save() As AB
        ' Saving an unchanged object is refused with a NOTDIRTY message; invalid objects are
        ' refused with a formatted INVALID message naming AB.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("AB")))
        ' Lookup is refreshed from ARInfo on every save, so it always follows the asset's current
        ' lookup rather than any earlier value.
        _lookup = ARInfoList.GetARInfo(_assetCode).LookUp
        ' ApplyEdit commits any open BeginEdit levels, because CSLA refuses to save a root object
        ' that is still being edited.
        ApplyEdit()

        ABInfoList.InvalidateCache()
        ' The base Save may return a different instance from this one, so callers should keep the
        ' returned object.
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Use it to create a copy of this <see cref="AB"/> object with a new key.
    ''' </summary>
    ''' <param name="pAssetCode">The primary key value.</param>
    ''' <param name="pBudget">The primary key value.</param>
    Public Shadows Function CloneAB(ByVal pAssetCode As String, ByVal pBudget As String) As AB
        Dim objectClone As AB
        ' CSLA's Clone copies every field, including amounts, periods and lookup. Only the two key
        ' fields are replaced below.
        objectClone = MyBase.Clone()
        objectClone._assetCode = pAssetCode
        objectClone._budget = pBudget
        ' MarkNew makes the next save go through DataPortal_Insert. Because update also calls the
        ' same procedure, the marking chiefly affects CSLA's new/old state.
        objectClone.MarkNew()
        ' Rules are rechecked because the key fields changed without going through setters.
        objectClone.ValidationRules.CheckRules()
        objectClone.ApplyEdit()
        Return objectClone
    End Function

#End Region

#Region "More Object Methods"
    Protected Overrides Function GetIdValue() As Object
        ' Builds the "asset:budget" form that NewBO, GetBO, CompareTo and CloneBO all parse back
        ' with the same regular expression.
        Return String.Format("{0}:{1}", _assetCode.Trim, _budget.Trim)
    End Function

    'Implements IComparable: suppported for List<>.Sort()
    Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument's string form is expected to be "asset:budget". A value without a colon
        ' makes match(1) throw.
        Dim input As String = IDObject.ToString
        Dim match = Regex.Matches(input, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pAssetCode As String = match(0).Value.Trim
        Dim pBudget As String = match(1).Value.Trim

        ' The asset code is compared first and decides the order; the budget breaks ties. For
        ' example, this "A1:B1" against "A1:B2" gives equal assets, then B1 < B2, so the result is
        ' -1.
        If _assetCode.Trim < pAssetCode Then Return -1
        If _assetCode.Trim > pAssetCode Then Return 1
        If _budget.Trim < pBudget Then Return -1
        If _budget.Trim > pBudget Then Return 1
        Return 0
    End Function

#End Region


#Region "Validation Rules"

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Overrides Base Class's AddBusinessRules to Add some validate Rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' Rules come from the ClassSchema field list rather than being fixed here, so changing
        ' that schema changes validation without touching this class.
        For Each _field As velvatix.BO.BusinessRules.ClassField In velvatix.BO.BusinessRules.ClassSchema(Of AB)._fieldList
            ' Priority 0 for the required check and 1 for the pattern check make the required
            ' check run first for the same field.
            If _field.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, _field.FieldName, 0)
            If Not String.IsNullOrEmpty(_field.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)
        Next

        ' The base call runs last, so any rules it adds come after the schema-driven ones.
        MyBase.AddBusinessRules()

    End Sub

#End Region

    Public Shared Sub CreateFromAR(ByVal pLedger As String, ByRef Tracer As System.Text.StringBuilder)
        Dim _ledger As String = pLedger
        ' An empty ledger, "A" or "H" is rejected before any data is read.
        If String.IsNullOrEmpty(_ledger) OrElse _ledger.Equals("A") OrElse _ledger.Equals("H") Then
            ExceptionThower.BusinessRuleStop("Please select a valid asset ledger to create asset budget record")
        End If

        ' Tracer is ByRef so a caller passing Nothing still receives the created log.
        If Tracer Is Nothing Then Tracer = New System.Text.StringBuilder
        ' Both caches are invalidated so the key lists below are read fresh instead of from stale
        ' cached lists.
        ABInfoList.InvalidateCache()
        ARInfoList.InvalidateCache()
        Dim _arKeys = From info In ARInfoList.GetARInfoList _
                       Order By info.AssetCode Ascending _
                       Select info.AssetCode
        ' The budget match ignores case, but Except below compares asset codes with the default
        ' string comparer, which is case-sensitive.
        Dim _abKeys = From info In ABInfoList.GetABInfoList Where info.Budget.Equals(_ledger, StringComparison.OrdinalIgnoreCase) _
                    Order By info.Code Ascending _
                    Select info.Code
        ' Creates records only for asset codes with no AB row in this ledger, in the ascending
        ' order of the AR keys. For example, AR codes {A1, A2, A3} with only A2 already present
        ' give {A1, A3}, so two records are created. The query is deferred, so Count and the loop
        ' each evaluate it.
        Dim _diff = _arKeys.Except(_abKeys)
        If _diff.Count = 0 Then Tracer.AppendFormat(SatResourceProxy.ResStr("All Asset Record are existed in ledger {0}."), _ledger)
        Dim _count As Integer = 0
        For Each _key As String In _diff
            ' Each key is saved on its own inside Try, so one failure is logged and the loop
            ' carries on with the remaining keys.
            Try
                Dim _ndList As AB = NewAB(_key, _ledger)
                _ndList.Save()
                _count += 1
                Tracer.AppendFormat(SatResourceProxy.ResStr("Asset Budget Record {0} has been created"), _key)
                Tracer.AppendLine()
            Catch ex As Exception
                Tracer.AppendFormat(SatResourceProxy.ResStr("Failed to create Asset Budget Record {0}. {1}"), _key, ex.Message)
                Tracer.AppendLine()
            End Try
        Next
        ' The total is written only when at least one record was created; failures are not
        ' counted.
        If _count > 0 Then Tracer.AppendFormat(SatResourceProxy.ResStr(".:|Total {0} records have been created |:."), _count)
        ' A final invalidation makes sure readers see every record created in the loop.
        ABInfoList.InvalidateCache()
    End Sub

#Region "Data Access"

    ''' <summary>
    ''' Carries the two key values through the data portal, so it must be serializable as well.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _assetCode As String = String.Empty
        Public _budget As String = String.Empty

        Public Sub New(ByVal pAssetCode As String, ByVal pBudget As String)
            _assetCode = pAssetCode
            _budget = pBudget
        End Sub
    End Class

    ''' <summary>
    ''' The data access initialization method, setting the key values of a new instance.
    ''' </summary>
    ''' <param name="criteria">The Criteria object holding the key values</param>
    <RunLocal()> _
    Private Shadows Sub DataPortal_Create(ByVal criteria As Criteria)
        _assetCode = criteria._assetCode
        _budget = criteria._budget
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The data access method to fill this object with values previously saved to the database.
    ''' </summary>
    ''' <param name="criteria">Criteria object that contains the values to search for</param>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The query always filters on this instance's entity code as well as the two keys.
        Using _ContextManager As ContextManager(Of FADataContext) = ContextManager(Of FADataContext).GetDataContext
            Dim _LQuery As IQueryable(Of SSRFFBR) = _
            From _AB In _ContextManager.DataContext.SSRFFBRs _
            Where _AB.SUN_DB = _DTB _
            AndAlso _AB.ASSET_CODE = criteria._assetCode _
            AndAlso _AB.BUDGET = criteria._budget _
            Select _AB
            ' If no row matches, no field is assigned and the object keeps its blank defaults,
            ' including empty keys. If several rows match, the last one read wins.
            For Each _Row As SSRFFBR In _LQuery
                _assetCode = _Row.ASSET_CODE.Trim
                _budget = _Row.BUDGET.Trim
                _lookup = _Row.LOOKUP.Trim
                _updated = _Row.UPDATED.Trim
                _status = _Row.STATUS.Trim
                _startPerd.Text = _Row.START_PERD.Trim
                _endPerd.Text = _Row.END_PERD.Trim
                _lastPerd.Text = _Row.LAST_PERD.Trim
                _dispPerd.Text = _Row.DISP_PERD.Trim
                _bsAc = _Row.BS_AC.Trim
                _plAc = _Row.PL_AC.Trim
                _disposed = _Row.DISPOSED.Trim
                _transPres = _Row.TRANS_PRES.Trim
                _lastTrans = _Row.LAST_TRANS.Trim
                _baseGross = _Row.BASE_GROSS
                _baseDep = _Row.BASE_DEP
                _baseNet = _Row.BASE_NET
                _baseMeth = _Row.BASE_METH.Trim
                _basePerc = _Row.BASE_PERC
                _baseFinal = _Row.BASE_FINAL
                _tableCode = _Row.TABLE_CODE.Trim
                _tableCol = _Row.TABLE_COL.Trim
                _convCode = _Row.CONV_CODE.Trim
                _otherGros = _Row.OTHER_GROS
                _otherDep = _Row.OTHER_DEP
                _otherNet = _Row.OTHER_NET
                _otherMeth = _Row.OTHER_METH.Trim
                _otherPerc = _Row.OTHER_PERC
                _otherFinl = _Row.OTHER_FINL
                _otherCode = _Row.OTHER_CODE.Trim
                _otherCol = _Row.OTHER_COL.Trim
                _fvOver = _Row.FV_OVER.Trim
                _baseDays1stPd = _Row.BASE_DAYS_1ST_PD
                _baseActiveDays = _Row.BASE_ACTIVE_DAYS
                _otherDays1stPd = _Row.OTHER_DAYS_1ST_PD
                _otherActiveDays = _Row.OTHER_ACTIVE_DAYS
                _lastDepAm = _Row.LAST_DEP_AM
                _lastDepOAm = _Row.LAST_DEP_O_AM
                _basePostFinVal = _Row.BASE_POST_FIN_VAL
                _otherPostFinVal = _Row.OTHER_POST_FIN_VAL
            Next _Row
        End Using
    End Sub

    ''' <summary>
    ''' The data access method to create a new record in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' Writes every field through velvatix_AB_InsertUpdate. DataPortal_Update calls this same
        ' method, so new and existing records go through one procedure with identical parameters.
        Using cm As ConnectionManager = ConnectionManager.GetManager()
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "velvatix_AB_InsertUpdate"
                AddInsertParameters(cmd)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This function is called by the Insert and Update operations to add the 
    ''' various parameters to the SQL command object.
    ''' </summary>
    ''' <param name="cm">The SQL command object.</param>
    Private Sub AddInsertParameters(ByVal cm As System.Data.SqlClient.SqlCommand)
        ' Each parameter name matches a table column, and AddWithValue infers the SQL type from
        ' the .NET value. Decimal amounts, integer day counts and strings are passed as is;
        ' periods are passed as DBValue.
        cm.Parameters.AddWithValue("@SUN_DB", Me._DTB)
        cm.Parameters.AddWithValue("@ASSET_CODE", Me._assetCode)
        cm.Parameters.AddWithValue("@BUDGET", Me._budget)
        cm.Parameters.AddWithValue("@LOOKUP", Me._lookup)
        cm.Parameters.AddWithValue("@UPDATED", Me._updated)
        cm.Parameters.AddWithValue("@STATUS", Me._status)
        cm.Parameters.AddWithValue("@START_PERD", Me._startPerd.DBValue)
        cm.Parameters.AddWithValue("@END_PERD", Me._endPerd.DBValue)
        cm.Parameters.AddWithValue("@LAST_PERD", Me._lastPerd.DBValue)
        cm.Parameters.AddWithValue("@DISP_PERD", Me._dispPerd.DBValue)
        cm.Parameters.AddWithValue("@BS_AC", Me._bsAc)
        cm.Parameters.AddWithValue("@PL_AC", Me._plAc)
        cm.Parameters.AddWithValue("@DISPOSED", Me._disposed)
        cm.Parameters.AddWithValue("@TRANS_PRES", Me._transPres)
        cm.Parameters.AddWithValue("@LAST_TRANS", Me._lastTrans)
        cm.Parameters.AddWithValue("@BASE_GROSS", Me._baseGross)
        cm.Parameters.AddWithValue("@BASE_DEP", Me._baseDep)
        cm.Parameters.AddWithValue("@BASE_NET", Me._baseNet)
        cm.Parameters.AddWithValue("@BASE_METH", Me._baseMeth)
        cm.Parameters.AddWithValue("@BASE_PERC", Me._basePerc)
        cm.Parameters.AddWithValue("@BASE_FINAL", Me._baseFinal)
        cm.Parameters.AddWithValue("@TABLE_CODE", Me._tableCode)
        cm.Parameters.AddWithValue("@TABLE_COL", Me._tableCol)
        cm.Parameters.AddWithValue("@CONV_CODE", Me._convCode)
        cm.Parameters.AddWithValue("@OTHER_GROS", Me._otherGros)
        cm.Parameters.AddWithValue("@OTHER_DEP", Me._otherDep)
        cm.Parameters.AddWithValue("@OTHER_NET", Me._otherNet)
        cm.Parameters.AddWithValue("@OTHER_METH", Me._otherMeth)
        cm.Parameters.AddWithValue("@OTHER_PERC", Me._otherPerc)
        cm.Parameters.AddWithValue("@OTHER_FINL", Me._otherFinl)
        cm.Parameters.AddWithValue("@OTHER_CODE", Me._otherCode)
        cm.Parameters.AddWithValue("@OTHER_COL", Me._otherCol)
        cm.Parameters.AddWithValue("@FV_OVER", Me._fvOver)
        cm.Parameters.AddWithValue("@BASE_DAYS_1ST_PD", Me._baseDays1stPd)
        cm.Parameters.AddWithValue("@BASE_ACTIVE_DAYS", Me._baseActiveDays)
        cm.Parameters.AddWithValue("@OTHER_DAYS_1ST_PD", Me._otherDays1stPd)
        cm.Parameters.AddWithValue("@OTHER_ACTIVE_DAYS", Me._otherActiveDays)
        cm.Parameters.AddWithValue("@LAST_DEP_AM", Me._lastDepAm)
        cm.Parameters.AddWithValue("@LAST_DEP_O_AM", Me._lastDepOAm)
        cm.Parameters.AddWithValue("@BASE_POST_FIN_VAL", Me._basePostFinVal)
        cm.Parameters.AddWithValue("@OTHER_POST_FIN_VAL", Me._otherPostFinVal)
    End Sub

    ''' <summary>
    ''' The data access method to update an existing record in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' Update reuses the insert path, so both operations send the same full set of parameters.
        Me.DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' The data access method to delete an existing record in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deleting through the instance routes to the criteria-based delete using the current keys
        ' and the instance's entity code.
        Me.DataPortal_Delete(New Criteria(_assetCode, _budget))
    End Sub

    ''' <summary>
    ''' The data access method to delete an existing record in the database.
    ''' </summary>
    ''' <param name="criteria">Criteria object that contains the values to delete against</param>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using _ContextManager As ContextManager(Of FADataContext) = ContextManager(Of FADataContext).GetDataContext
            Dim _LQuery As IQueryable(Of SSRFFBR) = _
            From _AB In _ContextManager.DataContext.SSRFFBRs _
            Where _AB.SUN_DB = _DTB _
            AndAlso _AB.ASSET_CODE = criteria._assetCode _
            AndAlso _AB.BUDGET = criteria._budget _
            Select _AB
            ' All matching rows are queued for deletion and removed by SubmitChanges. When nothing
            ' matches, nothing is deleted and no error is raised.
            _ContextManager.DataContext.SSRFFBRs.DeleteAllOnSubmit(_LQuery)
            _ContextManager.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Handles CSLA DataPortal invocation events, updating
    ''' or invalidating cache data after DataPortal calls
    ''' as appropriate.
    ''' <example>Note: <c>e.ExecutionLocation</c> tests the DataPortal execution location,
    ''' <c>e.Operation</c> tests the DataPortal operation.</example>
    ''' </summary>
    ''' <param name="e">DataPortalEventArgs object providing
    ''' information about the current DataPortal event.</param>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' The invalidation runs only when the data portal executes on the server; client-side
        ' paths such as Save and DeleteAB invalidate the cache themselves.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ABInfoList.InvalidateCache()
        End If
    End Sub

    Public Shared Shadows Function Exists(ByVal ID As String) As Boolean
        Dim _key As String = ID
        Dim _info As ABInfo = Nothing
        ' Checks existence against the ABInfoList cache, not the database; the matched info
        ' returned by ContainsID is discarded.
        Return ABInfoList.ContainsID(_key, _info)
    End Function

    Public Shared Function KeyDuplicated(ByVal pAssetCode As String, ByVal pBudget As String) As Boolean
        ' Builds the COUNT query from an XML literal with embedded expressions. Nothing becomes an
        ' empty string and each single quote is doubled, so "O'K" is sent as 'O''K'. The entity
        ' code is read from the current context rather than from an instance.
        Dim _script As XElement = <Script>
SELECT COUNT(*) FROM SSRFFBR WHERE [SUN_DB] = '<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %>' AND [ASSET_CODE] = '<%= If(pAssetCode, String.Empty).Replace("'", "''") %>' AND [BUDGET] = '<%= If(pBudget, String.Empty).Replace("'", "''") %>'
                          </Script>
        ' Value returns the element's text, and Trim removes the surrounding whitespace the
        ' literal's layout adds.
        Dim _script1 = _script.Value.Trim
        ' Any count above zero means the key is already taken.
        Return SQLCommander.GetScalarInteger(_script1, "") > 0
    End Function

    Public Shadows Function CloneBO(ByVal ID As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        ' These locals shadow the instance fields of the same names, so the fields are untouched;
        ' only the new clone receives the parsed keys.
        Dim match = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _assetCode As String = match(0).Value.Trim
        Dim _budget As String = match(1).Value.Trim
        Return CloneAB(_assetCode, _budget)
    End Function

    ''' <summary>
    ''' Instance wrapper around the shared GetBO; the current instance's state is not used.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Implements the interface's GetBO by delegating to getBO1, which fetches a fresh object by
    ''' ID.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

#End Region

#Region "Standard Properties for Customization"

    ''' <summary>
    ''' Returns the command names offered for this object as a fixed eleven-entry array.
    ''' </summary>
    Public Function myCommands() As String()
        Dim _commands As List(Of String) = Action.StandardReferenceCommands.ToList
        _commands.Add("|")
        _commands.Add("SQ")
        Return {"Create", "Create.FromAR", "Amend", "Examine", "Delete", "Copy", "TransferIn", "TransferOut", "Document", "|", "SQ"}
    End Function

    Public Function myFullName() As String
        Return GetType(AB).ToString
    End Function

    Public Function myName() As String
        Return GetType(AB).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies ABInfoList's list as the query list for this object type.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList
        Return ABInfoList.GetABInfoList
    End Function

#End Region

#Region "Extented Operation Interface"
    Public Shared Sub ResetAssetValue(ByVal AssetCode As String, ByVal BudgetCode As String, ByRef msg As System.Text.StringBuilder)
        ' Returns without doing anything when ABInfoList has no record for this asset and budget,
        ' so no record is created here.
        If ABInfoList.ContainsCode(AssetCode, BudgetCode, Nothing) = False Then Exit Sub
        Dim _lqList As velvatix.BO.LA.LQList = velvatix.BO.LA.LQList.GetBudgetLQByAsset(AssetCode, BudgetCode)
        Dim _grossAmt As Decimal
        Dim _depAmt As Decimal
        Dim _othGrossAmt As Decimal
        Dim _othDepAmt As Decimal
        ' Amounts are summed by AssetInd, ignoring case. "I" and "V" add to the gross totals, "D"
        ' adds to the depreciation totals, and any other indicator is skipped.
        For Each _lq As velvatix.BO.LA.LQ In _lqList
            If _lq.AssetInd.Equals("I", StringComparison.OrdinalIgnoreCase) _
              OrElse _lq.AssetInd.Equals("V", StringComparison.OrdinalIgnoreCase) Then
                _grossAmt += _lq.Amount
                _othGrossAmt += _lq.OtherAmt
            ElseIf _lq.AssetInd.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                _depAmt += _lq.Amount
                _othDepAmt += _lq.OtherAmt
            End If
        Next

        ' The message is appended before the save below, so it appears even if that save later
        ' fails.
        If msg IsNot Nothing Then
            msg.AppendFormat(SatResourceProxy.ResStr("Recalculated asset budget values for :{0} in budget {1}{2}"), _
                            AssetCode, BudgetCode, Environment.NewLine)
        End If
        ' Net is the plain sum of the gross and depreciation totals. For example, I 1000, V 200
        ' and D -300 give gross 1200, dep -300 and net 900; the Other amounts follow the same
        ' rule.
        Dim _net As Decimal = _grossAmt + _depAmt
        Dim _othnet = _othGrossAmt + _othDepAmt

        ' The record is refetched so only the six amount fields change; every other stored value
        ' is kept as read.
        Dim _ab As AB = AB.GetAB(AssetCode, BudgetCode)
        _ab._baseGross = _grossAmt
        _ab._baseDep = _depAmt
        _ab._baseNet = _net

        _ab._otherGros = _othGrossAmt
        _ab._otherDep = _othDepAmt
        _ab._otherNet = _othnet
        ' Direct field writes do not mark the object dirty, and Save refuses clean objects, so
        ' MarkDirty is needed for the recalculation to persist.
        _ab.MarkDirty()
        ' Save also refreshes Lookup from ARInfo and invalidates the ABInfoList cache, then writes
        ' through the insert/update procedure.
        _ab.Save()
    End Sub


#End Region
End Class
End Namespace
