' Keeps one record keyed by AdbCode as a CSLA editable business object. Factory methods create,
' fetch, clone or delete it through the data portal, which calls the DataPortal_ methods; these
' run the stored procedures velvatix_CL_Select, velvatix_CL_InsertUpdate and velvatix_CL_Delete
' with _DTB and the key. Payment terms, discount days and discount rate have no column of their
' own: they are unpacked from _analC9 on fetch and packed back into it just before insert or
' update. Save refuses clean or invalid objects and clears the CLInfoList and NAInfoList caches
' before saving. The class also implements IGenPartObject and IDocLink and builds a four-table
' report dataset from SQL text.
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Attributes
Imports velvatix.BO.DataAccess
Imports Csla
Imports velvatix.BO.BusinessRules

Namespace LA
  <Serializable()> _
  Partial Public Class CL
    Inherits BusinessBase(Of CL)
    Implements IGenPartObject
    Implements velvatix.BO.IDocLink

#Region " Business Methods "
    Private _DTB As String
    ''' <summary>
    ''' Primary key of the record; GetIdValue returns it, Criteria carries it, and only
    ''' DataPortal_Create, FetchObject and CloneCL assign it, which is why AdbCode has no setter.
    ''' </summary>
    Private _adbCode As String

    ''' <summary>
    ''' Marks AdbCode as the key field for data-binding tools that read DataObjectField (primary key
    ''' = True, identity = False).
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AdbCode() As String
      Get
        CanReadProperty("AdbCode", True)
        Return _adbCode
      End Get
    End Property

    Private _lookup As String
    ''' <summary>
    ''' Most string properties below follow this pattern: an authorization check, Nothing turned
    ''' into an empty string, and PropertyHasChanged only when the value really differs, so
    ''' assigning the same text again leaves IsDirty and the rules untouched.
    ''' </summary>
    Public Property Lookup() As String
      Get
        CanReadProperty("Lookup", True)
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
    ''' Loaded from the UPDATED column as text; on every insert or update the stored procedure is
    ''' given Today.ToSunDate instead of this value.
    ''' </summary>
    Private _updated As SmartDate
    Public ReadOnly Property Updated() As String
      Get
        CanReadProperty("Updated", True)
        Return _updated.Text
      End Get
    End Property

    Private _address1 As String
    Public Property Address1() As String
      Get
        CanReadProperty("Address1", True)
        Return _address1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Address1", True)
        If value Is Nothing Then value = String.Empty
        If Not _address1.Equals(value) Then
          _address1 = value
          PropertyHasChanged("Address1")
        End If
      End Set
    End Property

    Private _accntCode As String
    Public Property AccntCode() As String
      Get
        CanReadProperty("AccntCode", True)
        Return _accntCode
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AccntCode", True)
        If value Is Nothing Then value = String.Empty
        If Not _accntCode.Equals(value) Then
          _accntCode = value
          PropertyHasChanged("AccntCode")
        End If
      End Set
    End Property

    Private _analAddr As String
    Public Property AnalAddr() As String
      Get
        CanReadProperty("AnalAddr", True)
        Return _analAddr
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalAddr", True)
        If value Is Nothing Then value = String.Empty
        If Not _analAddr.Equals(value) Then
          _analAddr = value
          PropertyHasChanged("AnalAddr")
        End If
      End Set
    End Property

    Private _pickMeth As String
    Public Property PickMeth() As String
      Get
        CanReadProperty("PickMeth", True)
        Return _pickMeth
      End Get
      Set(ByVal value As String)
        CanWriteProperty("PickMeth", True)
        If value Is Nothing Then value = String.Empty
        If Not _pickMeth.Equals(value) Then
          _pickMeth = value
          PropertyHasChanged("PickMeth")
        End If
      End Set
    End Property

    Private _priority As String
    Public Property Priority() As String
      Get
        CanReadProperty("Priority", True)
        Return _priority
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Priority", True)
        If value Is Nothing Then value = String.Empty
        If Not _priority.Equals(value) Then
          _priority = value
          PropertyHasChanged("Priority")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Stored as a SmartFloat: FetchObject fills it from the decimal MIN_ORDER column, the setter
    ''' assigns text, and the insert/update parameters send its DBValue.
    ''' </summary>
    Private _minOrder As SmartFloat
    Public Property CreditLimit() As String
      Get
        ' The getter makes no CanReadProperty call, unlike the other readable properties, and
        ' formats the number with ToBusinessAmountStr.
        Return _minOrder.Float.ToBusinessAmountStr
      End Get
      Set(ByVal value As String)
        CanWriteProperty("CreditLimit", True)
        If Not _minOrder.Equals(value) Then
          _minOrder.Text = value
          PropertyHasChanged("CreditLimit")
        End If
      End Set
    End Property

    Private _lastTran As String
    Public Property LastTran() As String
      Get
        CanReadProperty("LastTran", True)
        Return _lastTran
      End Get
      Set(ByVal value As String)
        CanWriteProperty("LastTran", True)
        If value Is Nothing Then value = String.Empty
        If Not _lastTran.Equals(value) Then
          _lastTran = value
          PropertyHasChanged("LastTran")
        End If
      End Set
    End Property

    Private _tranPres As String
    Public Property TranPres() As String
      Get
        CanReadProperty("TranPres", True)
        Return _tranPres
      End Get
      Set(ByVal value As String)
        CanWriteProperty("TranPres", True)
        If value Is Nothing Then value = String.Empty
        If Not _tranPres.Equals(value) Then
          _tranPres = value
          PropertyHasChanged("TranPres")
        End If
      End Set
    End Property

    Private _analC0 As String
    Public Property AnalC0() As String
      Get
        CanReadProperty("AnalC0", True)
        Return _analC0
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC0", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC0.Equals(value) Then
          _analC0 = value
          PropertyHasChanged("AnalC0")
        End If
      End Set
    End Property

    Private _analC1 As String
    Public Property AnalC1() As String
      Get
        CanReadProperty("AnalC1", True)
        Return _analC1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC1", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC1.Equals(value) Then
          _analC1 = value
          PropertyHasChanged("AnalC1")
        End If
      End Set
    End Property


    Private _analC2 As String
    Public Property AnalC2() As String
      Get
        CanReadProperty("AnalC2", True)
        Return _analC2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC2", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC2.Equals(value) Then
          _analC2 = value
          PropertyHasChanged("AnalC2")
        End If
      End Set
    End Property

    Private _analC3 As String
    Public Property AnalC3() As String
      Get
        CanReadProperty("AnalC3", True)
        Return _analC3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC3", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC3.Equals(value) Then
          _analC3 = value
          PropertyHasChanged("AnalC3")
        End If
      End Set
    End Property

    Private _analC4 As String
    Public Property AnalC4() As String
      Get
        CanReadProperty("AnalC4", True)
        Return _analC4
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC4", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC4.Equals(value) Then
          _analC4 = value
          PropertyHasChanged("AnalC4")
        End If
      End Set
    End Property

    Private _analC5 As String
    Public Property AnalC5() As String
      Get
        CanReadProperty("AnalC5", True)
        Return _analC5
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC5", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC5.Equals(value) Then
          _analC5 = value
          PropertyHasChanged("AnalC5")
        End If
      End Set
    End Property

    Private _analC6 As String
    Public Property AnalC6() As String
      Get
        CanReadProperty("AnalC6", True)
        Return _analC6
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC6", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC6.Equals(value) Then
          _analC6 = value
          PropertyHasChanged("AnalC6")
        End If
      End Set
    End Property

    Private _analC7 As String
    Public Property AnalC7() As String
      Get
        CanReadProperty("AnalC7", True)
        Return _analC7
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC7", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC7.Equals(value) Then
          _analC7 = value
          PropertyHasChanged("AnalC7")
        End If
      End Set
    End Property

    Private _analC8 As String
    Public Property AnalC8() As String
      Get
        CanReadProperty("AnalC8", True)
        Return _analC8
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AnalC8", True)
        If value Is Nothing Then value = String.Empty
        If Not _analC8.Equals(value) Then
          _analC8 = value
          PropertyHasChanged("AnalC8")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Holds the packed text from which PaymentTerms, DiscountDays and DiscountRate are taken on
    ''' fetch and into which they are written back before saving, so it is exposed read-only with no
    ''' setter.
    ''' </summary>
    Private _analC9 As String
    Public ReadOnly Property AnalC9() As String
      Get
        Return _analC9
      End Get
    End Property


    ''' <summary>
    ''' PaymentTerms, DiscountDays and DiscountRate make no CanReadProperty/CanWriteProperty calls;
    ''' they live only in memory until AddInsertParameters or AddUpdateParameters folds them into
    ''' _analC9.
    ''' </summary>
    Private _paymentTerms As String
    Public Property PaymentTerms() As String
      Get
        Return _paymentTerms
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _paymentTerms.Equals(value) Then
          _paymentTerms = value
          PropertyHasChanged("PaymentTerms")
        End If
      End Set
    End Property

    Private _discountDays As String
    Public Property DiscountDays() As String
      Get
        Return _discountDays
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _discountDays.Equals(value) Then
          _discountDays = value
          PropertyHasChanged("DiscountDays")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Kept as text; DiscountPercentValidator converts it with ToDecimal when the rules run.
    ''' </summary>
    Private _discountRate As String
    Public Property DiscountRate() As String
      Get
        Return _discountRate
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _discountRate.Equals(value) Then
          _discountRate = value
          PropertyHasChanged("DiscountRate")
        End If
      End Set
    End Property

    Private _credLimBlock As String
    Public Property CredLimBlock() As String
      Get
        CanReadProperty("CredLimBlock", True)
        Return _credLimBlock
      End Get
      Set(ByVal value As String)
        CanWriteProperty("CredLimBlock", True)
        If value Is Nothing Then value = String.Empty
        If Not _credLimBlock.Equals(value) Then
          _credLimBlock = value
          PropertyHasChanged("CredLimBlock")
        End If
      End Set
    End Property

    Private _defPodType As String
    Public Property DefPodType() As String
      Get
        CanReadProperty("DefPodType", True)
        Return _defPodType
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DefPodType", True)
        If value Is Nothing Then value = String.Empty
        If Not _defPodType.Equals(value) Then
          _defPodType = value
          PropertyHasChanged("DefPodType")
        End If
      End Set
    End Property

    Private _bankSubcode As String
    Public Property BankSubcode() As String
      Get
        CanReadProperty("BankSubcode", True)
        Return _bankSubcode
      End Get
      Set(ByVal value As String)
        CanWriteProperty("BankSubcode", True)
        If value Is Nothing Then value = String.Empty
        If Not _bankSubcode.Equals(value) Then
          _bankSubcode = value
          PropertyHasChanged("BankSubcode")
        End If
      End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for the object's identity, so two instances with the same AdbCode count
    ''' as the same record.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

      Return _adbCode

    End Function

    ''' <summary>
    ''' Fails when DiscountRate converts to 100 or more: "100" or "150" fails with the resource text
    ''' for "Discount Rate must &lt; 100%", while "99.5" passes.
    ''' </summary>
    Private Shared Function DiscountPercentValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
      Dim target1 As CL = CType(Target, CL)

      If target1.DiscountRate.ToDecimal >= 100D Then
        e.Description = ResStr("Discount Rate must < 100%")
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Registers the rules that do not depend on the schema field list; AddBusinessRules calls it
    ''' first.
    ''' </summary>
    Private Sub AddSharedCommonRules()
      ValidationRules.AddRule(AddressOf DiscountPercentValidator, "DiscountRate")
    End Sub

    Protected Overrides Sub AddBusinessRules()
      AddSharedCommonRules()
      ' Walks the field list from ClassSchema(Of CL). Required fields get StringRequired at
      ' priority 0, fields with a regex pattern get RegExMatch at priority 1, and a field found by
      ' CATMAPInfoList.ContainsCode gets LKUInfoList.ContainsLiveCode at priority 2; CSLA orders a
      ' property's rules by these priorities.
      For Each fld As BO.BusinessRules.ClassField In ClassSchema(Of CL)._fieldList
        If fld.Required Then
          ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, fld.FieldName, 0)
        End If
        If Not String.IsNullOrEmpty(fld.RegexPattern) Then
          ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
        End If
        'if the value is in the CATMAP: select as the Lkcode
        Dim fldx As ClassField = fld
        Dim x As BO.CATMAPInfo = Nothing
        If CATMAPInfoList.ContainsCode(fldx, x) Then
          ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
        Else
          ' Only when the account code field is not covered by the category map does it fall back
          ' to a live-code check against CAInfoList.
          If fld.FieldName = "AccntCode" Then
            ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "AccntCode")
          End If
        End If
      Next
      MyBase.AddBusinessRules()
    End Sub

    Protected Overrides Sub AddAuthorizationRules()
    End Sub
#End Region

#Region " Validation Rules "
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Builds a plain new instance without the data portal and runs every rule at once, so the
    ''' broken rules of an empty object are known straight away.
    ''' </summary>
    Public Shared Function BlankCL() As CL
      Dim rv As New CL
      rv.ValidationRules.CheckRules()
      Return rv
    End Function

    ''' <summary>
    ''' DataPortal.Create runs DataPortal_Create locally, which sets the key and checks the rules.
    ''' When NA.KeyDuplicated reports the same code, Address1 is pre-filled from that entry's
    ''' description, and this assignment itself marks the property changed.
    ''' </summary>
    Public Shared Function NewCL(ByVal pAdbCode As String) As CL
      Dim rv As CL = DataPortal.Create(Of CL)(New Criteria(pAdbCode))
      If NA.KeyDuplicated(pAdbCode) Then
        rv.Address1 = NAInfoList.GetNAInfo(pAdbCode).Description
      End If
      Return rv
    End Function

    Public Shared Function NewBO(ByVal AdbCode As String) As CL
      Return NewCL(AdbCode)
    End Function

    ''' <summary>
    ''' Loads the record through DataPortal_Fetch; the object is returned as an existing, clean
    ''' record.
    ''' </summary>
    Public Shared Function GetCL(ByVal adbCode As String) As CL
      Return DataPortal.Fetch(Of CL)(New Criteria(adbCode))
    End Function

    Public Shared Function GetBO(ByVal adbCode As String) As CL
      Return GetCL(adbCode)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object first, then clears the CLInfoList cache so later
    ''' lookups and Exists calls do not see the removed code.
    ''' </summary>
    Public Shared Sub DeleteCL(ByVal adbCode As String)
      DataPortal.Delete(New Criteria(adbCode))
      CLInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Throws when nothing has changed ("NOTDIRTY") or when rules are broken ("INVALID" formatted
    ''' with "CL"). Both caches are cleared before MyBase.Save runs, so they are cleared even if the
    ''' database call then fails. The caller must use the returned object, as with any CSLA save.
    ''' </summary>
    Public Overrides Function Save() As CL
      If Not Me.IsDirty Then
        Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
      End If
      If Not Me.IsSavable Then
        Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("CL")))
      End If
      CLInfoList.InvalidateCache()
      NAInfoList.InvalidateCache()
      Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies the whole object, gives the copy the new key, and may fill Address1 from NAInfoList
    ''' as NewCL does. MarkNew makes the next save insert rather than update; the rules are then
    ''' rechecked for the copy.
    ''' </summary>
    Public Function CloneCL(ByVal pAdbCode As String) As CL
      Dim bk As CL = Me.Clone
      bk._adbCode = pAdbCode
      If NA.KeyDuplicated(pAdbCode) Then
        bk.Address1 = NAInfoList.GetNAInfo(pAdbCode).Description
      End If
      bk.MarkNew()
      bk.ValidationRules.CheckRules()
      Return bk
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
      Public AdbCode As String
      Public Sub New(ByVal adbCode As String)
        Me.AdbCode = adbCode
      End Sub
    End Class

#Region " Create "

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only sets the key and checks rules with no
    ''' database work.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
      _adbCode = criteria.AdbCode
      ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Fetch "

    ''' <summary>
    ''' The ConnectionManager and the connection are both disposed when the fetch ends.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using mngr As ConnectionManager = ConnectionManager.GetManager()
        Using cn As SqlClient.SqlConnection = mngr.Connection
          ExecuteFetch(cn, criteria)
        End Using
      End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
      ' Runs velvatix_CL_Select with @SUN_DB and @ADB_CODE; SafeDataReader returns empty values in
      ' place of database nulls, which keeps the later Trim calls from hitting Nothing.
      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_CL_Select"
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ADB_CODE", criteria.AdbCode)
        Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
          FetchObject(dr)
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Reads only the first row from the reader and copies each column into its field, trimming
    ''' string columns; assignments go to the fields, so no property change is raised and the
    ''' fetched object stays clean.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
      ' Load the object's fields and properties here.
      dr.Read()
      _adbCode = dr.GetString("ADB_CODE").Trim
      _lookup = dr.GetString("LOOKUP").Trim
      _updated.Text = dr.GetString("UPDATED")
      _address1 = dr.GetString("ADDRESS_1").Trim
      _accntCode = dr.GetString("ACCNT_CODE").Trim
      _analAddr = dr.GetString("ANAL_ADDR").Trim
      _pickMeth = dr.GetString("PICK_METH").Trim
      _priority = dr.GetString("PRIORITY").Trim
      _minOrder.Float = dr.GetDecimal("MIN_ORDER")
      _lastTran = dr.GetString("LAST_TRAN").Trim
      _tranPres = dr.GetString("TRAN_PRES").Trim
      _analC0 = dr.GetString("ANAL_C0").Trim
      _analC1 = dr.GetString("ANAL_C1").Trim
      _analC2 = dr.GetString("ANAL_C2").Trim
      _analC3 = dr.GetString("ANAL_C3").Trim
      _analC4 = dr.GetString("ANAL_C4").Trim
      _analC5 = dr.GetString("ANAL_C5").Trim
      _analC6 = dr.GetString("ANAL_C6").Trim
      _analC7 = dr.GetString("ANAL_C7").Trim
      _analC8 = dr.GetString("ANAL_C8").Trim
      _analC9 = dr.GetString("ANAL_C9").Trim
      _credLimBlock = dr.GetString("CRED_LIM_BLOCK").Trim
      _defPodType = dr.GetString("DEF_POD_TYPE").Trim
      _bankSubcode = dr.GetString("BANK_SUBCODE").Trim
      ' The three derived values are taken from the just-loaded _analC9 by ClassSchema.GetSubData,
      ' keyed by the field name, so they must come after the ANAL_C9 read above.
      _paymentTerms = ClassSchema(Of CL).GetSubData("_paymentTerms", _analC9).Trim

      _discountDays = ClassSchema(Of CL).GetSubData("_discountDays", _analC9).Trim
      _discountRate = ClassSchema(Of CL).GetSubData("_discountRate", _analC9).Trim
    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' Insert and update use the same stored procedure, velvatix_CL_InsertUpdate, with the same
    ''' parameter set.
    ''' </summary>
    Protected Overloads Overrides Sub DataPortal_Insert()
      Using mngr As ConnectionManager = ConnectionManager.GetManager()
        ExecuteInsert(mngr.Connection)
      End Using
    End Sub

    Private Overloads Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
      ' Insert the main object's data into the
      ' database.

      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_CL_InsertUpdate"
        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
      End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
      cm.Parameters.AddWithValue("@SUN_DB", _DTB)
      cm.Parameters.AddWithValue("@ADB_CODE", _adbCode)
      cm.Parameters.AddWithValue("@LOOKUP", _lookup)
      cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
      cm.Parameters.AddWithValue("@ADDRESS_1", _address1)
      cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode)
      cm.Parameters.AddWithValue("@ANAL_ADDR", _analAddr)
      cm.Parameters.AddWithValue("@PICK_METH", _pickMeth)
      cm.Parameters.AddWithValue("@PRIORITY", _priority)
      cm.Parameters.AddWithValue("@MIN_ORDER", _minOrder.DBValue)
      cm.Parameters.AddWithValue("@LAST_TRAN", _lastTran)
      cm.Parameters.AddWithValue("@TRAN_PRES", _tranPres)
      cm.Parameters.AddWithValue("@ANAL_C0", _analC0)
      cm.Parameters.AddWithValue("@ANAL_C1", _analC1)
      cm.Parameters.AddWithValue("@ANAL_C2", _analC2)
      cm.Parameters.AddWithValue("@ANAL_C3", _analC3)
      cm.Parameters.AddWithValue("@ANAL_C4", _analC4)
      cm.Parameters.AddWithValue("@ANAL_C5", _analC5)
      cm.Parameters.AddWithValue("@ANAL_C6", _analC6)
      cm.Parameters.AddWithValue("@ANAL_C7", _analC7)
      cm.Parameters.AddWithValue("@ANAL_C8", _analC8)

      'update payment term / discount day / discount rate to analC9 to store in DB

      ClassSchema(Of CL).SetSubData("_paymentTerms", _paymentTerms, _analC9)
      ' These SetSubData calls come before @ANAL_C9 is added, because AddWithValue takes the value
      ' _analC9 holds at that moment; moving them after the parameter would send the old packed
      ' text.
      ClassSchema(Of CL).SetSubData("_discountDays", _discountDays, _analC9)
      ClassSchema(Of CL).SetSubData("_discountRate", _discountRate, _analC9)


      ' Sent after the three SetSubData calls above, so it carries whatever _analC9 holds once
      ' they have run.
      cm.Parameters.AddWithValue("@ANAL_C9", _analC9)
      cm.Parameters.AddWithValue("@CRED_LIM_BLOCK", _credLimBlock)
      cm.Parameters.AddWithValue("@DEF_POD_TYPE", _defPodType)
      cm.Parameters.AddWithValue("@BANK_SUBCODE", _bankSubcode)
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' Skips the database when nothing has changed; Save has already refused clean objects, so this
    ''' guards only direct data portal calls.
    ''' </summary>
    Protected Overloads Overrides Sub DataPortal_Update()
      If Me.IsDirty Then
        Using mngr As ConnectionManager = ConnectionManager.GetManager()
          ExecuteUpdate(mngr.Connection)
        End Using
      End If
    End Sub

    Private Overloads Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
      ' Update the main object's data.
      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_CL_InsertUpdate"
        AddUpdateParameters(cm)
        cm.ExecuteNonQuery()
      End Using

    End Sub

    Private Sub AddUpdateParameters(ByVal cm As SqlClient.SqlCommand)
      cm.Parameters.AddWithValue("@SUN_DB", _DTB)
      cm.Parameters.AddWithValue("@ADB_CODE", _adbCode)
      cm.Parameters.AddWithValue("@LOOKUP", _lookup)
      cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
      cm.Parameters.AddWithValue("@ADDRESS_1", _address1)
      cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode)
      cm.Parameters.AddWithValue("@ANAL_ADDR", _analAddr)
      cm.Parameters.AddWithValue("@PICK_METH", _pickMeth)
      cm.Parameters.AddWithValue("@PRIORITY", _priority)
      cm.Parameters.AddWithValue("@MIN_ORDER", _minOrder.DBValue)
      cm.Parameters.AddWithValue("@LAST_TRAN", _lastTran)
      cm.Parameters.AddWithValue("@TRAN_PRES", _tranPres)
      cm.Parameters.AddWithValue("@ANAL_C0", _analC0)
      cm.Parameters.AddWithValue("@ANAL_C1", _analC1)
      cm.Parameters.AddWithValue("@ANAL_C2", _analC2)
      cm.Parameters.AddWithValue("@ANAL_C3", _analC3)
      cm.Parameters.AddWithValue("@ANAL_C4", _analC4)
      cm.Parameters.AddWithValue("@ANAL_C5", _analC5)
      cm.Parameters.AddWithValue("@ANAL_C6", _analC6)
      cm.Parameters.AddWithValue("@ANAL_C7", _analC7)
      cm.Parameters.AddWithValue("@ANAL_C8", _analC8)

      'update payment term / discount day / discount rate to analC9 to store in DB

      ClassSchema(Of CL).SetSubData("_paymentTerms", _paymentTerms, _analC9)
      ClassSchema(Of CL).SetSubData("_discountDays", _discountDays, _analC9)
      ClassSchema(Of CL).SetSubData("_discountRate", _discountRate, _analC9)

      cm.Parameters.AddWithValue("@ANAL_C9", _analC9)

      cm.Parameters.AddWithValue("@CRED_LIM_BLOCK", _credLimBlock)
      cm.Parameters.AddWithValue("@DEF_POD_TYPE", _defPodType)
      cm.Parameters.AddWithValue("@BANK_SUBCODE", _bankSubcode)
    End Sub

#End Region

#Region " DeleteSelf "

    ''' <summary>
    ''' Deletion of a loaded object reuses the key-based delete, so both paths run the same stored
    ''' procedure.
    ''' </summary>
    Protected Overloads Overrides Sub DataPortal_DeleteSelf()
      DataPortal_Delete(New Criteria(_adbCode))
    End Sub

#End Region

#Region " Delete "

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
      Using mngr As ConnectionManager = ConnectionManager.GetManager
        Using cn As SqlClient.SqlConnection = mngr.Connection
          ExecuteDelete(cn, criteria)
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Calls velvatix_CL_Delete for the key only; as noted, related child data is not removed from
    ''' here.
    ''' </summary>
    Private Overloads Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)

      ' Do not cascade delete Child information.

      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "velvatix_CL_Delete"
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ADB_CODE", criteria.AdbCode)
        cm.ExecuteNonQuery()
      End Using

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Answers from the cached CLInfoList rather than the database, which is why DeleteCL and Save
    ''' clear that cache.
    ''' </summary>
    Public Shared Function Exists(ByVal adbCode As String) As Boolean
      Dim info As CLInfo = Nothing
      Exists = CLInfoList.ContainsCode(adbCode, info)
    End Function


#Region " IGenPartObject "

    ''' <summary>
    ''' Interface entry point for copying; delegates to CloneCL, so the copy is marked new and
    ''' rechecked.
    ''' </summary>
    Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
      Return CloneCL(newId)
    End Function

    ''' <summary>
    ''' The chain getBO1 → GetBO → GetCL ends in a data portal fetch of the given id, not in a
    ''' lookup on this instance.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
      Return Me.getBO1(id)
    End Function

#End Region

    Function getBO1(ByVal id As String) As Object
      Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the shared standard reference command set from Action.StandardReferenceCommands.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
      Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Returns the runtime type name, so a subclass reports its own name, while myName always
    ''' returns the fixed text "CL".
    ''' </summary>
    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
      Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
      Return "CL"
    End Function

    ''' <summary>
    ''' Supplies the list used for querying this type, taken from CLInfoList.GetCLInfoList.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
      Return CLInfoList.GetCLInfoList()
    End Function

    ''' <summary>
    ''' Builds the report tables for this record alone by passing its key as a one-element list.
    ''' </summary>
    Public Function GetMyReportDataset() As List(Of System.Data.DataTable)
      Return GetReportDataset({_adbCode})
    End Function

    Public Shared Function GetReportDataset(ByVal pClientIds As IEnumerable(Of String)) As List(Of System.Data.DataTable)
      ' Sorts the codes, turns Nothing into an empty string, doubles each single quote, quotes
      ' each code and removes duplicates before joining: {"B","A","A"} becomes 'A','B', and O'N
      ' becomes 'O''N'.
      Dim clntCodeArray = String.Join(",", pClientIds.OrderBy(Function(code) code).Select(Function(code) String.Format("'{0}'", If(code, String.Empty).Replace("'", "''"))).Distinct.ToArray)
      ' With no codes the IN list would be empty SQL, so '' is used in its place and the queries
      ' return rows only for an empty code.
      If pClientIds.Count = 0 Then clntCodeArray = "''"
      ' The current BE code from velvatixContext, escaped the same way, fills the SUN_DB condition
      ' in all four queries; Nothing becomes an empty string.
      Dim vDtb = If(velvatix.Helper.Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''")
      Dim result As New List(Of System.Data.DataTable)

      ' The XML literal holds multi-line SQL with embedded values; .Value gives its text and Trim
      ' removes the surrounding line breaks.
      Dim clText = <script>
SELECT * FROM SSRFADB WHERE SUN_DB = '<%= vDtb %>' AND ADB_CODE in (<%= clntCodeArray %>)
                      </script>.Value.Trim
      ' Each query runs through SecureSQLCommander.Extract with a type name, and the table is
      ' named for the report: ADB here, then ADD, AC and BK.
      Dim vTb = velvatix.BO.SecureSQLCommander.Extract(clText, GetType(CL).ToString, "")
      vTb.TableName = "ADB"
      result.Add(vTb)

      Dim adlText = <script>
SELECT * FROM SSRFADD WHERE SUN_DB = '<%= vDtb %>' AND ADD_CODE in (<%= clntCodeArray %>)
                      </script>.Value.Trim
      vTb = velvatix.BO.SecureSQLCommander.Extract(adlText, GetType(NA).ToString, "")
      vTb.TableName = "ADD"
      result.Add(vTb)

      ' Account rows are picked through the ACCNT_CODE values of the matching SSRFADB records, not
      ' directly by the given codes.
      Dim accText = <script>
SELECT * FROM SSRFACC WHERE SUN_DB = '<%= vDtb %>' AND ACCNT_CODE in (SELECT DISTINCT ACCNT_CODE FROM SSRFADB WHERE SUN_DB = '<%= vDtb %>' AND ADB_CODE in (<%= clntCodeArray %>))
                      </script>.Value.Trim
      vTb = velvatix.BO.SecureSQLCommander.Extract(accText, GetType(CA).ToString, "")
      vTb.TableName = "AC"
      result.Add(vTb)

      ' Selects SSRFBKA rows whose BANK_CODE appears among the ACCNT_CODE values of the matching
      ' SSRFADB records.
      Dim bkText = <script>
SELECT * FROM SSRFBKA WHERE SUN_DB = '<%= vDtb %>' AND BANK_CODE in (SELECT DISTINCT ACCNT_CODE FROM SSRFADB WHERE SUN_DB = '<%= vDtb %>' AND ADB_CODE in (<%= clntCodeArray %>))
                      </script>.Value.Trim
      vTb = velvatix.BO.SecureSQLCommander.Extract(bkText, GetType(BK).ToString, "")
      vTb.TableName = "BK"
      result.Add(vTb)

      Return result
    End Function

    ''' <summary>
    ''' Joins the transaction type and the key with "#", so a record with key X001 gives the
    ''' Get_TransType text, then "#X001".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
      Return String.Format("{0}#{1}", Get_TransType(), _adbCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
      ' Derived from CL's full type name through the Leaf extension, so the type name, not the
      ' runtime subclass, decides the text.
      Return GetType(CL).ToString.Leaf
    End Function
  End Class
End Namespace
