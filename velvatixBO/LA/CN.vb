' Represents one currency record as a CSLA editable business object keyed by a code of at most
' five characters. Factory methods go through the CSLA data portal to the DataPortal_ methods,
' which open a connection from ConnectionManager and call the velvatix_CN_Select,
' velvatix_CN_InsertUpdate or velvatix_CN_Delete stored procedure, each passing _DTB as @SUN_DB.
' Setters report real changes through PropertyHasChanged, so IsDirty decides whether Save writes
' anything. Save clears the CNInfoList cache before the base save, and the IGenPartObject members
' give generic callers cloning, fetching by code and a command list.
Imports Csla
Imports Csla.Validation
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.AccountPlan
Imports Csla.Data

Namespace LA

  ''' <summary>
  ''' One currency record, keyed by Code. It loads, inserts, updates and deletes itself through the
  ''' velvatix_CN stored procedures. Only a single record is held at a time; listing goes through
  ''' CNInfoList.
  ''' </summary>
  <Serializable()> _
  Partial Public Class CN
      Inherits BusinessBase(Of CN)
      Implements IGenPartObject


#Region "Property declarations"

      Private _DTB As String
      Private _code As String
      Private _lookup As String
      ''' <summary>
      ''' Kept as a SmartDate so the Updated property can read and write it as text; it starts at
      ''' the construction time.
      ''' </summary>
      Private _updated As New Helper.SmartDate(Now)
      Private _convName As String
      Private _currName As String
      ''' <summary>
      ''' Raw flag as stored in the database; only the exact string "Y" counts as true in UseDaily.
      ''' </summary>
      Private _useDaily As String
      ''' <summary>
      ''' Read with GetInt32, so the DAY_LIMIT column must hold an integer for a fetch to succeed.
      ''' </summary>
      Private _dayLimit As Integer
      Private _netAcctReal As String
      Private _lossAcctReal As String
      Private _gainAcctReal As String
      Private _netAcctNonReal As String
      Private _lossAcctNonReal As String
      Private _gainAcctNonReal As String
      Private _paymentAc As String
      Private _debitAc As String
      Private _decPlaces As String
      Private _currUnitName As String
      Private _currGender As String
      Private _euroZeroTol As String

#End Region

#Region "Properties and Methods"

#Region "Properties"

      ''' <summary>
      ''' DataObjectField(True, False) marks Code as the key column and not an identity column for
      ''' data-bound designers. There is no setter: the code is set only by DataPortal_Create, by a
      ''' fetch or by CloneCN.
      ''' </summary>
      <System.ComponentModel.DataObjectField(True, False)> _
      Public ReadOnly Property Code() As String
          Get
              CanReadProperty("Code", True)
              Return _code
          End Get
      End Property

      ''' <summary>
      ''' Shows the pattern shared by the string setters below: Nothing becomes an empty string, and
      ''' the field changes and PropertyHasChanged fires only when the new value differs. Assigning
      ''' the same value again therefore leaves IsDirty and the validation state untouched.
      ''' </summary>
      Public Property Lookup() As String
          Get
              CanReadProperty("Lookup", True)
              Return _lookup
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("Lookup", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _lookup.Equals(Value) Then
                  _lookup = Value
                  PropertyHasChanged("Lookup")
              End If
          End Set
      End Property

      Public Property Updated() As String
          Get
              CanReadProperty("Updated", True)
              Return _updated.Text
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("Updated", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _updated.Text.Equals(Value) Then
                  _updated.Text = Value
                  PropertyHasChanged("Updated")
              End If
          End Set
      End Property

      Public Property ConvName() As String
          Get
              CanReadProperty("ConvName", True)
              Return _convName
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("ConvName", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _convName.Equals(Value) Then
                  _convName = Value
                  PropertyHasChanged("ConvName")
              End If
          End Set
      End Property

      Public Property CurrName() As String
          Get
              CanReadProperty("CurrName", True)
              Return _currName
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("CurrName", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _currName.Equals(Value) Then
                  _currName = Value
                  PropertyHasChanged("CurrName")
              End If
          End Set
      End Property

      ''' <summary>
      ''' Maps the string flag to a Boolean. A loaded "Y" reads as True; "N" or "" reads as False.
      ''' Setting True stores "Y" and setting False stores an empty string. Setting False on a
      ''' loaded "N" finds no change, so "N" is kept.
      ''' </summary>
      Public Property UseDaily() As Boolean
          Get
              CanReadProperty("UseDaily", True)
              Return (_useDaily = "Y")
          End Get
          Set(ByVal Value As Boolean)
              CanWriteProperty("UseDaily", True)
              If Not (_useDaily = "Y").Equals(Value) Then
                  If Value = True Then
                      _useDaily = "Y"
                  Else
                      _useDaily = String.Empty
                  End If
                  PropertyHasChanged("UseDaily")
              End If
          End Set
      End Property

      ''' <summary>
      ''' Integer equality decides the change, so assigning the current limit again does not mark
      ''' the object dirty.
      ''' </summary>
      Public Property DayLimit() As Integer
          Get
              CanReadProperty("DayLimit", True)
              Return _dayLimit
          End Get
          Set(ByVal Value As Integer)
              CanWriteProperty("DayLimit", True)
              If Not _dayLimit.Equals(Value) Then
                  _dayLimit = Value
                  PropertyHasChanged("DayLimit")
              End If
          End Set
      End Property

      Public Property NetAcctReal() As String
          Get
              CanReadProperty("NetAcctReal", True)
              Return _netAcctReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("NetAcctReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _netAcctReal.Equals(Value) Then
                  _netAcctReal = Value
                  PropertyHasChanged("NetAcctReal")
              End If
          End Set
      End Property

      Public Property LossAcctReal() As String
          Get
              CanReadProperty("LossAcctReal", True)
              Return _lossAcctReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("LossAcctReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _lossAcctReal.Equals(Value) Then
                  _lossAcctReal = Value
                  PropertyHasChanged("LossAcctReal")
              End If
          End Set
      End Property

      Public Property GainAcctReal() As String
          Get
              CanReadProperty("GainAcctReal", True)
              Return _gainAcctReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("GainAcctReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _gainAcctReal.Equals(Value) Then
                  _gainAcctReal = Value
                  PropertyHasChanged("GainAcctReal")
              End If
          End Set
      End Property

      Public Property NetAcctNonReal() As String
          Get
              CanReadProperty("NetAcctNonReal", True)
              Return _netAcctNonReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("NetAcctNonReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _netAcctNonReal.Equals(Value) Then
                  _netAcctNonReal = Value
                  PropertyHasChanged("NetAcctNonReal")
              End If
          End Set
      End Property

      Public Property LossAcctNonReal() As String
          Get
              CanReadProperty("LossAcctNonReal", True)
              Return _lossAcctNonReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("LossAcctNonReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _lossAcctNonReal.Equals(Value) Then
                  _lossAcctNonReal = Value
                  PropertyHasChanged("LossAcctNonReal")
              End If
          End Set
      End Property

      Public Property GainAcctNonReal() As String
          Get
              CanReadProperty("GainAcctNonReal", True)
              Return _gainAcctNonReal
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("GainAcctNonReal", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _gainAcctNonReal.Equals(Value) Then
                  _gainAcctNonReal = Value
                  PropertyHasChanged("GainAcctNonReal")
              End If
          End Set
      End Property

      Public Property PaymentAc() As String
          Get
              CanReadProperty("PaymentAc", True)
              Return _paymentAc
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("PaymentAc", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _paymentAc.Equals(Value) Then
                  _paymentAc = Value
                  PropertyHasChanged("PaymentAc")
              End If
          End Set
      End Property

      Public Property DebitAc() As String
          Get
              CanReadProperty("DebitAc", True)
              Return _debitAc
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("DebitAc", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _debitAc.Equals(Value) Then
                  _debitAc = Value
                  PropertyHasChanged("DebitAc")
              End If
          End Set
      End Property

      ''' <summary>
      ''' Kept as a string. The rule added in AddSharedCommonRules allows only an empty value or a
      ''' single digit here.
      ''' </summary>
      Public Property DecPlaces() As String
          Get
              CanReadProperty("DecPlaces", True)
              Return _decPlaces
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("DecPlaces", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _decPlaces.Equals(Value) Then
                  _decPlaces = Value
                  PropertyHasChanged("DecPlaces")
              End If
          End Set
      End Property

      Public Property CurrUnitName() As String
          Get
              CanReadProperty("CurrUnitName", True)
              Return _currUnitName
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("CurrUnitName", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _currUnitName.Equals(Value) Then
                  _currUnitName = Value
                  PropertyHasChanged("CurrUnitName")
              End If
          End Set
      End Property

      Public Property CurrGender() As String
          Get
              CanReadProperty("CurrGender", True)
              Return _currGender
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("CurrGender", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _currGender.Equals(Value) Then
                  _currGender = Value
                  PropertyHasChanged("CurrGender")
              End If
          End Set
      End Property

      Public Property EuroZeroTol() As String
          Get
              CanReadProperty("EuroZeroTol", True)
              Return _euroZeroTol
          End Get
          Set(ByVal Value As String)
              CanWriteProperty("EuroZeroTol", True)
              If Value Is Nothing Then Value = String.Empty
              If Not _euroZeroTol.Equals(Value) Then
                  _euroZeroTol = Value
                  PropertyHasChanged("EuroZeroTol")
              End If
          End Set
      End Property


#End Region

#Region "Validation Rules"

      ''' <summary>
      ''' CSLA uses this value for object identity and equality, so two CN instances with the same
      ''' code count as the same object.
      ''' </summary>
      Protected Overrides Function GetIdValue() As Object
          Return _code
      End Function

      ''' <summary>
      ''' Currently empty. Per-instance rules added here run from AddInstanceBusinessRules.
      ''' </summary>
      Private Overloads Sub AddCustomRules()
          ' Put custom validation rules here
      End Sub

      Private Overloads Sub AddSharedCustomRules()
          ' Put custom shared validation rules here
      End Sub

      ''' <summary>
      ''' Runs once for each instance: first the instance custom rules, then the base business-rule
      ''' setup.
      ''' </summary>
      Protected Overrides Sub AddInstanceBusinessRules()
          ' Add our custom validation
          AddCustomRules()
          MyBase.AddBusinessRules()
      End Sub

      ''' <summary>
      ''' Code is required and may hold at most 5 characters. DecPlaces must match ^[0-9]{0,1}$. For
      ''' example, "2" and "" pass, while "12" or "a" break the rule and make IsSavable false.
      ''' </summary>
      Private Overloads Sub AddSharedCommonRules()
          ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Code")
          ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, _
                                  New CommonRules.MaxLengthRuleArgs("Code", 5))
          ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                  New CommonRules.RegExRuleArgs("DecPlaces", "^[0-9]{0,1}$"))
      End Sub

      ''' <summary>
      ''' Adds the common shared rules first, then the shared custom rules, and then calls the base
      ''' setup. CheckRules evaluates all of them.
      ''' </summary>
      Protected Overrides Sub AddBusinessRules()
          ' Add validation rules for properties setup through the ValidationRules object
          AddSharedCommonRules()
          AddSharedCustomRules()
          MyBase.AddBusinessRules()
      End Sub

      Protected Overrides Sub AddAuthorizationRules()
          ' Add per-property read/write security settings through the AuthorizationRules object
      End Sub

#End Region

#End Region

#Region "Factory Methods"

      ''' <summary>
      ''' Builds an instance directly, without the data portal. CheckRules runs at once, so the
      ''' unset Code already breaks StringRequired and the object is not savable.
      ''' </summary>
      Public Overloads Shared Function BlankCN() As CN
          Dim c As New CN
          c.ValidationRules.CheckRules()
          Return c
      End Function

      ''' <summary>
      ''' RunLocal on DataPortal_Create means this only sets the code and validates it. It does not
      ''' check whether the code already exists; use Exists for that.
      ''' </summary>
      Public Overloads Shared Function NewCN(ByVal code As String) As CN
          Return DataPortal.Create(Of CN)(New Criteria(code))
      End Function

      Public Overloads Shared Function NewBO(ByVal code As String) As CN
          Return CN.NewCN(code)
      End Function

      'Can get only one CN record at a time. No list of CN records is maintained.
      Public Overloads Shared Function GetCN(ByVal code As String) As CN
          ' Throws when no row matches, because FetchObject raises InvalidOperationException if
          ' the reader has no row.
          Return DataPortal.Fetch(Of CN)(New Criteria(code))
      End Function

      Public Overloads Shared Function GetBO(ByVal code As String) As CN
          Return CN.GetCN(code)
      End Function

      ''' <summary>
      ''' Deletes by code straight away through DataPortal_Delete, with no object loaded first and
      ''' no CNInfoList cache invalidation.
      ''' </summary>
      Public Overloads Shared Sub DeleteCN(ByVal code As String)
          DataPortal.Delete(New Criteria(code))
      End Sub

      ''' <summary>
      ''' Refuses to save a clean object and reports an invalid one with the localized "INVALID"
      ''' message, formatted with the "CN" resource. The cache is cleared before MyBase.Save, so the
      ''' next list request reloads even when the save itself then fails.
      ''' </summary>
      Public Overrides Function Save() As CN
          If Not Me.IsDirty Then
              Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
          End If
          If Not Me.IsSavable Then
              Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), _
                                                             SatResourceProxy.ResStr("CN")))
          End If
          CNInfoList.InvalidateCache()
          Return MyBase.Save()
      End Function

      ''' <summary>
      ''' Clone gives an independent copy. The new code goes straight into the field because Code
      ''' has no setter. MarkNew makes the next Save insert instead of update. CheckRules
      ''' re-validates the new code, so a code of six characters leaves the clone unsavable.
      ''' ApplyEdit commits the edit level.
      ''' </summary>
      Public Function CloneCN(ByVal CloningCode As String) As CN
          Dim cloned As CN
          cloned = Clone()
          cloned._code = CloningCode
          cloned.MarkNew()
          cloned.ValidationRules.CheckRules()
          cloned.ApplyEdit()
          Return cloned
      End Function

#End Region

#Region "Public Function to get validation format"
      ''' <summary>
      ''' Delegates to CNInfo, so callers can get the format string for a code without loading a
      ''' full CN.
      ''' </summary>
      Public Shared Function GetFormatString(ByVal pConvCode As String) As String
          Return CNInfo.getFormatString(pConvCode)
      End Function
#End Region


#Region "Server-side code"

#Region "Data access"

#Region "Create"
      ''' <summary>
      ''' RunLocal keeps creation on the client with no database call: it only takes the code from
      ''' the criteria and evaluates the rules.
      ''' </summary>
      <RunLocal()> _
      Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
          _code = criteria.Code
          ValidationRules.CheckRules()
      End Sub
#End Region

#Region "Fetch when Csla can select a single object"
      ''' <summary>
      ''' The connection comes from ConnectionManager and is disposed together with the manager when
      ''' the fetch ends.
      ''' </summary>
      Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
          Using mgr As ConnectionManager = ConnectionManager.GetManager
              Using cn As SqlClient.SqlConnection = mgr.Connection
                  ExecuteFetch(cn, criteria)
              End Using
          End Using
      End Sub

      Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, _
                                         ByVal criteria As Criteria)
          ' Runs velvatix_CN_Select with the code and the database name, reads one row, and then
          ' re-checks rules so the broken-rule state matches the loaded values.
          Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_CN_Select"
              cm.Parameters.AddWithValue("@CODE", criteria.Code)
              cm.Parameters.AddWithValue("@SUN_DB", _DTB)

              Using dr As New SafeDataReader(cm.ExecuteReader)
                  FetchObject(dr)
              End Using
              ValidationRules.CheckRules()
          End Using
      End Sub


      ''' <summary>
      ''' Reads only the first row. Every string column is trimmed, so padded values such as "USD  "
      ''' load as "USD" and do not count as changes later.
      ''' </summary>
      Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
          With dr
              If Not .Read() Then
                  Throw New InvalidOperationException("Currency record not found.")
              End If
              _code = .GetString("CODE").Trim
              _lookup = .GetString("LOOKUP").Trim
              _updated.Text = .GetString("UPDATED").Trim
              _convName = .GetString("CONV_NAME").Trim
              _currName = .GetString("CURR_NAME").Trim
              _useDaily = .GetString("USE_DAILY").Trim
              _dayLimit = .GetInt32("DAY_LIMIT")
              _netAcctReal = .GetString("NET_ACCT_REAL").Trim
              _lossAcctReal = .GetString("LOSS_ACCT_REAL").Trim
              _gainAcctReal = .GetString("GAIN_ACCT_REAL").Trim
              _netAcctNonReal = .GetString("NET_ACCT_NON_REAL").Trim
              _lossAcctNonReal = .GetString("LOSS_ACCT_NON_REAL").Trim
              _gainAcctNonReal = .GetString("GAIN_ACCT_NON_REAL").Trim
              _paymentAc = .GetString("PAYMENT_AC").Trim
              _debitAc = .GetString("DEBIT_AC").Trim
              _decPlaces = .GetString("DEC_PLACES").Trim
              _currUnitName = .GetString("CURR_UNIT_NAME").Trim
              _currGender = .GetString("CURR_GENDER").Trim
              _euroZeroTol = .GetString("EURO_ZERO_TOL").Trim
          End With
      End Sub

#End Region

#Region "Insert"
      ''' <summary>
      ''' Called by the data portal when Save runs on a new object, including clones marked new by
      ''' CloneCN.
      ''' </summary>
      Protected Overrides Sub DataPortal_Insert()
          Using mgr As ConnectionManager = ConnectionManager.GetManager()
              Using cn As SqlClient.SqlConnection = mgr.Connection
                  ExecuteInsert(cn)
              End Using
          End Using
      End Sub

      ''' <summary>
      ''' Uses the same InsertUpdate procedure as updates; only the way the parameters are built
      ''' differs.
      ''' </summary>
      Private Overloads Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
          Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_CN_InsertUpdate"
              AddInsertParameters(cm)
              cm.ExecuteNonQuery()
          End Using
      End Sub

      Private Overloads Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
          cm.Parameters.AddWithValue("@SUN_DB", _DTB)
          cm.Parameters.AddWithValue("@CODE", _code.Trim)
          cm.Parameters.AddWithValue("@LOOKUP", _lookup)
          cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)

          cm.Parameters.AddWithValue("@CONV_NAME", _convName)
          cm.Parameters.AddWithValue("@CURR_NAME", _currName)
          cm.Parameters.AddWithValue("@USE_DAILY", _useDaily)
          cm.Parameters.AddWithValue("@DAY_LIMIT", _dayLimit)
          cm.Parameters.AddWithValue("@NET_ACCT_REAL", _netAcctReal)
          cm.Parameters.AddWithValue("@LOSS_ACCT_REAL", _lossAcctReal)
          cm.Parameters.AddWithValue("@GAIN_ACCT_REAL", _gainAcctReal)
          cm.Parameters.AddWithValue("@NET_ACCT_NON_REAL", _netAcctNonReal)
          cm.Parameters.AddWithValue("@LOSS_ACCT_NON_REAL", _lossAcctNonReal)
          cm.Parameters.AddWithValue("@GAIN_ACCT_NON_REAL", _gainAcctNonReal)
          cm.Parameters.AddWithValue("@PAYMENT_AC", _paymentAc)
          cm.Parameters.AddWithValue("@DEBIT_AC", _debitAc)
          cm.Parameters.AddWithValue("@DEC_PLACES", _decPlaces)
          cm.Parameters.AddWithValue("@CURR_UNIT_NAME", _currUnitName)
          cm.Parameters.AddWithValue("@CURR_GENDER", _currGender)
          cm.Parameters.AddWithValue("@EURO_ZERO_TOL", _euroZeroTol)
      End Sub

#End Region

#Region "Update"

      ''' <summary>
      ''' Skips the database call when nothing has changed. Save already throws for a clean object,
      ''' so this mainly matters when the data portal is called directly.
      ''' </summary>
      Protected Overrides Sub DataPortal_Update()
          Using mgr As ConnectionManager = ConnectionManager.GetManager
              Using cn As SqlClient.SqlConnection = mgr.Connection
                  If MyBase.IsDirty Then ExecuteUpdate(cn)
              End Using
          End Using
      End Sub

      Private Overloads Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
          Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_CN_InsertUpdate"
              AddUpdateParameters(cm)
              cm.ExecuteNonQuery()
          End Using
      End Sub

      ''' <summary>
      ''' Sends the same parameter set as inserts, with the code as held in the field. That code is
      ''' already trimmed when the object came from a fetch.
      ''' </summary>
      Private Overloads Sub AddUpdateParameters(ByVal cm As SqlClient.SqlCommand)
          cm.Parameters.AddWithValue("@SUN_DB", _DTB)
          cm.Parameters.AddWithValue("@CODE", _code)
          cm.Parameters.AddWithValue("@LOOKUP", _lookup)
          cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)

          cm.Parameters.AddWithValue("@CONV_NAME", _convName)
          cm.Parameters.AddWithValue("@CURR_NAME", _currName)
          cm.Parameters.AddWithValue("@USE_DAILY", _useDaily)
          cm.Parameters.AddWithValue("@DAY_LIMIT", _dayLimit)
          cm.Parameters.AddWithValue("@NET_ACCT_REAL", _netAcctReal)
          cm.Parameters.AddWithValue("@LOSS_ACCT_REAL", _lossAcctReal)
          cm.Parameters.AddWithValue("@GAIN_ACCT_REAL", _gainAcctReal)
          cm.Parameters.AddWithValue("@NET_ACCT_NON_REAL", _netAcctNonReal)
          cm.Parameters.AddWithValue("@LOSS_ACCT_NON_REAL", _lossAcctNonReal)
          cm.Parameters.AddWithValue("@GAIN_ACCT_NON_REAL", _gainAcctNonReal)
          cm.Parameters.AddWithValue("@PAYMENT_AC", _paymentAc)
          cm.Parameters.AddWithValue("@DEBIT_AC", _debitAc)
          cm.Parameters.AddWithValue("@DEC_PLACES", _decPlaces)
          cm.Parameters.AddWithValue("@CURR_UNIT_NAME", _currUnitName)
          cm.Parameters.AddWithValue("@CURR_GENDER", _currGender)
          cm.Parameters.AddWithValue("@EURO_ZERO_TOL", _euroZeroTol)
      End Sub

#End Region

#Region "Self Delete"
      ''' <summary>
      ''' Called when a deleted object is saved; reuses the immediate-delete path with this object's
      ''' code.
      ''' </summary>
      Protected Overrides Sub DataPortal_DeleteSelf()
          DataPortal_Delete(New Criteria(_code))
      End Sub
#End Region

#Region "Delete Immediate"
      ''' <summary>
      ''' Also reached from DeleteCN; passes _DTB from the instance the data portal created,
      ''' together with the code from the criteria.
      ''' </summary>
      Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
          Using mgr As ConnectionManager = ConnectionManager.GetManager
              Using cn As SqlClient.SqlConnection = mgr.Connection
                  ExecuteDelete(cn, criteria)
              End Using
          End Using
      End Sub

      Private Overloads Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, _
                                          ByVal criteria As Criteria)
          Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_CN_Delete"
              cm.Parameters.AddWithValue("@CODE", criteria.Code)
              cm.Parameters.AddWithValue("@SUN_DB", _DTB)
              cm.ExecuteNonQuery()

          End Using
      End Sub
#End Region

#End Region

#End Region

#Region "Criteria"

      ''' <summary>
      ''' Serializable so the criteria can cross the data portal boundary; it carries only the code.
      ''' </summary>
      <Serializable()> _
      Private Class Criteria
          Public Code As String
          Public Sub New(ByVal code As String)
              Me.Code = code
          End Sub
      End Class

      ''' <summary>
      ''' Answers from CNInfoList.ContainsCode and not from a direct query on this class; the second
      ''' argument is passed as Nothing.
      ''' </summary>
      Public Shared Function Exists(ByVal code As String) As Boolean
          Return CNInfoList.ContainsCode(code, Nothing)
      End Function

#End Region

#Region "Implement IGenPartObject generic interface (for Part-CRUD)"
      ' Invariants:
      ' (1) CN does not inherit IGenObject (for CRUD)
      ' (2) CNList does not implement IGenObjectList (for CRUD)

      Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
          ' Lets generic part-CRUD callers clone through the interface; the result is a new,
          ' unsaved CN under newId.
          Return CloneCN(newId)
      End Function

      ''' <summary>
      ''' Fetches a fresh record by id; the current instance's state plays no part.
      ''' </summary>
      Public Function getBO1(ByVal id As String) As Object
          Return CN.GetCN(id)
      End Function

      ''' <summary>
      ''' Private implementation of IGenPartObject.GetBO, so the interface member is reached only
      ''' through an IGenPartObject reference.
      ''' </summary>
      Private Function GetBOPart(ByVal id As String) As Object Implements IGenPartObject.GetBO
          Return Me.getBO1(id)
      End Function
      ''' <summary>
      ''' Copies the standard reference commands, then adds a divider and two rate commands. VB
      ''' arrays take an upper bound, so Dim commands(noCmds + 2) has noCmds + 3 slots. For example,
      ''' with 4 standard commands, slots 0 to 3 hold them, 4 holds "|", 5 "ConvRate" and 6
      ''' "DailyRate".
      ''' </summary>
      Public Function myCommands() As String()
          'must implement ordinary reference commands followed by
          'report commands  and suffix any new report names with "Report"
          Dim noCmds As Integer = Action.StandardReferenceCommands.Length
          Dim commands(noCmds + 2) As String
          For i = 0 To noCmds - 1
              commands(i) = Action.StandardReferenceCommands(i)
          Next
          commands(noCmds) = "|"  'can also insert "|" to draw a horizontal divider line
          'and they can appear in any order you want
          commands(noCmds + 1) = "ConvRate"
          commands(noCmds + 2) = "DailyRate"
          Return commands
      End Function
      ''' <summary>
      ''' Returns the namespace-qualified runtime type name, for example one ending in "LA.CN".
      ''' </summary>
      Public Function myFullName() As String
          Return Me.GetType.ToString
      End Function
      Public Function myName() As String
          Return "CN"
      End Function
      ''' <summary>
      ''' Gives generic callers the list of currency records, since CN itself loads only one record
      ''' at a time.
      ''' </summary>
      Public Function myQueryList() As IList
          Return CNInfoList.GetCNInfoList
      End Function
#End Region

  End Class

End Namespace
