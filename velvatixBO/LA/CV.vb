' Keeps one record, keyed by a code, a period and a from and to account, as a CSLA editable
' business object. Besides the key it holds a name, an operator, several rates and the Real and
' NonReal net, loss and gain accounts. Callers get instances from the shared factories, which go
' through the CSLA DataPortal into the DataPortal_ methods here; those open a connection through
' ConnectionManager and run the velvatix_CV_ stored procedures. The four key parts, joined with
' colons, form one id string that GetIdValue, Exists, NewBO, GetBO and CloneBO all share, so the
' IGenPartObject members can drive the class by id alone. Saving clears the CVInfoList cache that
' Exists and myQueryList read.
Option Strict Off

Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace LA
<Serializable()> _
Partial Public Class CV
    Inherits BusinessBase(Of CV)
    Implements IGenPartObject

#Region " Properties and Methods "
    Private _DTB As String

#Region "Public Properties"
    Private _code As String
    ''' <summary>
    ''' Code, Period, FromAcct and ToAcct are the four key properties. They are read-only, so only
    ''' DataPortal_Create, FetchObject and CloneCV set their fields.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            CanReadProperty("Code", True)
            Return _code
        End Get
    End Property
    ''' <summary>
    ''' Period is held as a SmartPeriod. Its Text feeds the Period property and the id string, while
    ''' its DBValue is what the stored procedures receive.
    ''' </summary>
    Private _period As New SmartPeriod
    <DataObjectField(True, False)> _
    Public ReadOnly Property Period() As String
        Get
            CanReadProperty("Period", True)
            Return _period.Text
        End Get
    End Property
    Private _fromAcct As String
    <DataObjectField(True, False)> _
    Public ReadOnly Property FromAcct() As String
        Get
            CanReadProperty("FromAcct", True)
            Return _fromAcct
        End Get
    End Property
    Private _toAcct As String
    <DataObjectField(True, False)> _
    Public ReadOnly Property ToAcct() As String
        Get
            CanReadProperty("ToAcct", True)
            Return _toAcct
        End Get
    End Property
    Private _lookup As String
    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Lookup", True)
            ' Nothing is turned into an empty string first, so clearing the value and setting it
            ' to "" count as the same change. Every string setter below follows this pattern.
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged marks the object dirty and re-checks this property's rules, so it
            ' is raised only when the text really differs. Assigning the same text leaves IsDirty
            ' as it was.
            If Not _lookup.Equals(Value) Then
                _lookup = Value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Filled from the UPDATED column when fetched. Saves never send this value; the insert and
    ''' update parameters stamp today's date instead.
    ''' </summary>
    Private _updated As New SmartDate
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
    Private _name As String
    Public Property Name() As String
        Get
            CanReadProperty("Name", True)
            Return _name
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Name", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _name.Equals(Value) Then
                _name = Value
                PropertyHasChanged("Name")
            End If
        End Set
    End Property
    Private _operator As String
    Public Property [Operator]() As String
        Get
            CanReadProperty("Operator", True)
            Return _operator
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Operator", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _operator.Equals(Value) Then
                _operator = Value
                PropertyHasChanged("Operator")
            End If
        End Set
    End Property
    Private _rate As Decimal
    Public Property Rate() As Decimal
        Get
            CanReadProperty("Rate", True)
            Return _rate
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("Rate", True)
            If Not _rate.Equals(Value) Then
                _rate = Value
                PropertyHasChanged("Rate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Held as text. The rule in AddSharedCommonRules accepts only an empty string or one digit.
    ''' </summary>
    Private _decPlaces As String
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
    Private _netAcctReal As String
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
    Private _lossAcctReal As String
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
    Private _gainAcctReal As String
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
    ''' <summary>
    ''' Rate2 to Rate6 keep a SmartFloat but are exposed as text. Setters parse the text through
    ''' SmartFloat.Text, fetch assigns Float, and saves send DBValue.
    ''' </summary>
    Private _rate2 As New SmartFloat
    Public Property Rate2() As String
        Get
            ' The pattern adds thousands separators and up to nine decimals without forcing any
            ' digit, so 1234.5 shows as "1,234.5" and 0.125 as ".125".
            Return String.Format("{0:#,###.#########}", _rate2.Float)
        End Get
        Set(ByVal Value As String)
            If Not _rate2.Equals(Value) Then
                _rate2.Text = Value
                PropertyHasChanged("Rate2")
            End If
        End Set
    End Property
    Private _rate3 As New SmartFloat
    Public Property Rate3() As String
        Get
            Return String.Format("{0:#,###.#########}", _rate3.Float)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Rate3", True)
            If Not _rate3.Equals(Value) Then
                _rate3.Text = Value
                PropertyHasChanged("Rate3")
            End If
        End Set
    End Property
    Private _rate4 As New SmartFloat
    Public Property Rate4() As String
        Get
            Return String.Format("{0:#,###.#########}", _rate4.Float)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Rate4", True)
            If Not _rate4.Equals(Value) Then
                _rate4.Text = Value
                PropertyHasChanged("Rate4")
            End If
        End Set
    End Property
    Private _rate5 As New SmartFloat
    Public Property Rate5() As String
        Get
            Return String.Format("{0:#,###.#########}", _rate5.Float)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Rate5", True)
            If Not _rate5.Equals(Value) Then
                _rate5.Text = Value
                PropertyHasChanged("Rate5")
            End If
        End Set
    End Property
    Private _rate6 As New SmartFloat
    Public Property Rate6() As String
        Get
            Return String.Format("{0:#,###.#########}", _rate6.Float)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Rate6", True)
            If Not _rate6.Equals(Value) Then
                _rate6.Text = Value
                PropertyHasChanged("Rate6")
            End If
        End Set
    End Property
    Private _currency As String
    Public Property Currency() As String
        Get
            CanReadProperty("Currency", True)
            Return _currency
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Currency", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _currency.Equals(Value) Then
                _currency = Value
                PropertyHasChanged("Currency")
            End If
        End Set
    End Property
    Private _netAcctNonReal As String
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
    Private _lossAcctNonReal As String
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
    Private _gainAcctNonReal As String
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
    Private _euroRate As Decimal
    Public Property EuroRate() As Decimal
        Get
            CanReadProperty("EuroRate", True)
            Return _euroRate
        End Get
        Set(ByVal Value As Decimal)
            CanWriteProperty("EuroRate", True)
            If Not _euroRate.Equals(Value) Then
                _euroRate = Value
                PropertyHasChanged("EuroRate")
            End If
        End Set
    End Property
#End Region

#Region " Compatibility Bridge "
    ''' <summary>
    ''' Exposes _euroRate as text. The getter relies on Option Strict Off to turn the Decimal into a
    ''' String, and the setter parses through SmartFloat and stores its Float. The change is raised
    ''' under the name ReportingRate, not EuroRate.
    ''' </summary>
    Public Property ReportingRate() As String
        Get
            Return _euroRate
        End Get
        Set(ByVal Value As String)
            Dim mySF As New SmartFloat(Value)
            If Not _euroRate.Equals(mySF.Float) Then
                _euroRate = mySF.Float
                PropertyHasChanged("ReportingRate")
            End If
        End Set
    End Property
#End Region

#Region " Identity "
    ''' <summary>
    ''' Joins the key as code:period:fromAcct:toAcct. For example, code "X1", period text "7" and
    ''' accounts "100" and "199" give "X1:7:100:199". CSLA uses this value for object equality, and
    ''' Exists and the id parsers rely on the same layout.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}", _code, _period.Text, _fromAcct, _toAcct)
    End Function
#End Region


    Private Sub AddSharedCommonRules()
#Region "applied common rules"

        ' Code must be non-empty and no longer than five characters.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Code")
        ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("Code", 5))

        ' Accepts "" or a single digit: "" and "4" pass, while "12" and "a" break the rule.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("DecPlaces", "^[0-9]{0,1}$"))

        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Operator")
        ' Operator must be exactly one character, * or /. Any longer string
        ' fails.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("Operator", "^[\*\/]$"))


#End Region
    End Sub

    ' Common rules for both Update and Insert
    Protected Overrides Sub AddBusinessRules()
        ' This class's rules are registered first, then the base class adds any of its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
    ''' <summary>
    ''' No authorization rules are added, so the CanReadProperty and CanWriteProperty calls in the
    ''' properties find no roles to enforce.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Builds an empty object without the data portal and runs every rule once, so its broken rules
    ''' are listed before any value is entered.
    ''' </summary>
    Public Shared Function BlankCV() As CV
        Dim myBO As New CV
        myBO.ValidationRules.CheckRules()
        Return myBO
    End Function

    ''' <summary>
    ''' DataPortal.Create reaches DataPortal_Create, which is marked RunLocal, so only the key is
    ''' set and the database is not read.
    ''' </summary>
    Public Shared Function NewCV( _
        ByVal code As String, ByVal period As String, _
        ByVal fromAcct As String, ByVal toAcct As String) As CV

        Return DataPortal.Create(Of CV)(New Criteria(code, period, fromAcct, toAcct))
    End Function

    ''' <summary>
    ''' Splits an id string into its four key parts and creates a new object with them. For example,
    ''' "X1:7:100:199" gives "X1", "7", "100" and "199". Parts are used untrimmed.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As CV
        Dim _code, _period, _fromAcct, _toAcct As String
        ' The first alternative, ^[^\:]*, matches the text before the first colon. Each later
        ' match is the text following a colon, which may be empty, so "X1::100:199" still yields
        ' four aligned parts with an empty period.
        _code = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        _period = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        _fromAcct = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
        _toAcct = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString

        Return CV.NewCV(_code, _period, _fromAcct, _toAcct)
    End Function

    ''' <summary>
    ''' Loads one record: DataPortal.Fetch runs DataPortal_Fetch, then ExecuteFetch, then
    ''' FetchObject.
    ''' </summary>
    Public Shared Function GetCV( _
        ByVal code As String, ByVal period As String, _
        ByVal fromAcct As String, ByVal toAcct As String) As CV

        Return DataPortal.Fetch(Of CV)(New Criteria(code, period, fromAcct, toAcct))
    End Function

    ''' <summary>
    ''' Splits the id the same way as NewBO, untrimmed, then fetches through GetCV.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As CV
        Dim _code, _period, _fromAcct, _toAcct As String
        _code = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        _period = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        _fromAcct = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
        _toAcct = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString

        Return CV.GetCV(_code, _period, _fromAcct, _toAcct)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object first; DataPortal.Delete routes the Criteria to
    ''' DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteCV( _
      ByVal code As String, ByVal period As String, _
      ByVal fromAcct As String, ByVal toAcct As String)

        DataPortal.Delete(New Criteria(code, period, fromAcct, toAcct))
    End Sub

    ''' <summary>
    ''' Refuses an unchanged object with the NOTDIRTY message, and an invalid one with the INVALID
    ''' message filled with the CV resource text. Only then does it hand over to the CSLA save,
    ''' which picks insert or update.
    ''' </summary>
    Public Overloads Overrides Function Save() As CV
        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException( _
          String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("CV")))

        ' The cache is cleared before MyBase.Save runs, so it is cleared even when the save then
        ' throws.
        CVInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this object under a new key and returns the copy as a new record. The next Save of
    ''' the copy inserts it and leaves the source row untouched.
    ''' </summary>
    Public Function CloneCV( _
        ByVal ConvCode As String, ByVal CloningPeriod As String, _
        ByVal fromAcct As String, ByVal toAcct As String) As CV

        ' Clone makes a full copy, including the Rate2 to Rate6 SmartFloat values and the period
        ' object, before the key fields are overwritten.
        Dim cloned As CV = Clone()
        cloned._code = ConvCode        ' critical for unique ID
        cloned._period.Text = CloningPeriod        ' critical for unique ID
        cloned._fromAcct = fromAcct
        cloned._toAcct = toAcct
        ' MarkNew flags the copy as new, and in CSLA also dirty. Its Save therefore passes the
        ' IsDirty check and goes to DataPortal_Insert.
        cloned.MarkNew()
        cloned.ApplyEdit()
        Return cloned
    End Function


#End Region
#Region "Criteria"
    ''' <summary>
    ''' Carries the four key parts through the data portal and must be serializable for that. It is
    ''' used by Create, Fetch and both Delete paths.
    ''' </summary>
    <Serializable()> _
       Private Class Criteria
        Public Code As String
        Public Period As New SmartPeriod
        Public FromAcct As String
        Public ToAcct As String
        Public Sub New(ByVal code As String, ByVal period As String, ByVal fromAcct As String, ByVal toAcct As String)
            Me.Code = code
            ' The period string passes through SmartPeriod.Text, so the Fetch and Delete paths can
            ' send Period.DBValue.
            Me.Period.Text = period
            Me.FromAcct = fromAcct
            Me.ToAcct = toAcct
        End Sub
    End Class
#End Region

#Region " Data Access Methods "
    ''' <summary>
    ''' RunLocal keeps this on the calling side; no database call is made here.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria.Code
        ' The object takes over the period held by the Criteria.
        _period = criteria.Period
        _fromAcct = criteria.FromAcct
        _toAcct = criteria.ToAcct
        ' Runs every rule at once, so the new object starts with its broken rules known.
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Each Using disposes its object on exit, in reverse order: first the connection, then the
        ' manager.
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = mgr.Connection
                ExecuteFetch(cn, criteria)
            End Using
        End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_CV_Select"
            ' The key goes out as four parameters, with the period in its DBValue form.
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@CODE", criteria.Code)
            cm.Parameters.AddWithValue("@PERIOD", criteria.Period.DBValue)
            cm.Parameters.AddWithValue("@FROM_ACCT", criteria.FromAcct)
            cm.Parameters.AddWithValue("@TO_ACCT", criteria.ToAcct)
            ' The reader is wrapped in SafeDataReader, which gives defaults such as "" or 0 for
            ' DBNull columns, so the Trim calls in FetchObject do not meet Nothing.
            Using dr As New SafeDataReader(cm.ExecuteReader())
                FetchObject(dr)
            End Using
            ' Rules are checked after loading, so a stored value that breaks a rule shows as
            ' broken at once. For example, DEC_PLACES "12" fails the one-digit rule.
            ValidationRules.CheckRules()
        End Using
    End Sub
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Reads only the first row. The key fields are then set from the row itself, not from the
        ' criteria.
        dr.Read()
        ' Trim removes surrounding spaces from every string column loaded here.
        _code = dr.GetString("CODE").Trim()
        ' PERIOD arrives as an integer and is assigned to Text; Option Strict Off makes that
        ' conversion implicit.
        _period.Text = dr.GetInt32("PERIOD")
        _fromAcct = dr.GetString("FROM_ACCT").Trim()
        _toAcct = dr.GetString("TO_ACCT").Trim()
        _lookup = dr.GetString("LOOKUP").Trim()
        _updated.Text = dr.GetString("UPDATED")
        _name = dr.GetString("NAME").Trim()
        _operator = dr.GetString("OPERATOR").Trim()
        _rate = dr.GetDecimal("RATE")
        _decPlaces = dr.GetString("DEC_PLACES").Trim()
        _netAcctReal = dr.GetString("NET_ACCT_REAL").Trim()
        _lossAcctReal = dr.GetString("LOSS_ACCT_REAL").Trim()
        _gainAcctReal = dr.GetString("GAIN_ACCT_REAL").Trim()
        ' The rates go in through Float, so Rate2 to Rate6 show them with the getters' formatting.
        _rate2.Float = dr.GetDecimal("RATE_2")
        _rate3.Float = dr.GetDecimal("RATE_3")
        _rate4.Float = dr.GetDecimal("RATE_4")
        _rate5.Float = dr.GetDecimal("RATE_5")
        _rate6.Float = dr.GetDecimal("RATE_6")
        _currency = dr.GetString("CURRENCY").Trim()
        _netAcctNonReal = dr.GetString("NET_ACCT_NON_REAL").Trim()
        _lossAcctNonReal = dr.GetString("LOSS_ACCT_NON_REAL").Trim()
        _gainAcctNonReal = dr.GetString("GAIN_ACCT_NON_REAL").Trim()
        _euroRate = dr.GetDecimal("EURO_RATE")
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = mgr.Connection
                ExecuteInsert(cn)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Insert and update both call velvatix_CV_InsertUpdate.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_CV_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lists the same parameters, in the same order, as AddUpdateParameters. A column added or
    ''' renamed here must be changed there too.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@CODE", _code)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@FROM_ACCT", _fromAcct)
        cm.Parameters.AddWithValue("@TO_ACCT", _toAcct)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        ' UPDATED is always today's date from ToSunDate, whatever the Updated property holds.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@NAME", _name)
        cm.Parameters.AddWithValue("@OPERATOR", _operator)
        cm.Parameters.AddWithValue("@RATE", _rate)
        cm.Parameters.AddWithValue("@DEC_PLACES", _decPlaces)
        cm.Parameters.AddWithValue("@NET_ACCT_REAL", _netAcctReal)
        cm.Parameters.AddWithValue("@LOSS_ACCT_REAL", _lossAcctReal)
        cm.Parameters.AddWithValue("@GAIN_ACCT_REAL", _gainAcctReal)
        ' Rates go out as SmartFloat DBValue, while RATE and EURO_RATE go out as plain Decimals.
        cm.Parameters.AddWithValue("@RATE_2", _rate2.DBValue)
        cm.Parameters.AddWithValue("@RATE_3", _rate3.DBValue)
        cm.Parameters.AddWithValue("@RATE_4", _rate4.DBValue)
        cm.Parameters.AddWithValue("@RATE_5", _rate5.DBValue)
        cm.Parameters.AddWithValue("@RATE_6", _rate6.DBValue)
        cm.Parameters.AddWithValue("@CURRENCY", _currency)
        cm.Parameters.AddWithValue("@NET_ACCT_NON_REAL", _netAcctNonReal)
        cm.Parameters.AddWithValue("@LOSS_ACCT_NON_REAL", _lossAcctNonReal)
        cm.Parameters.AddWithValue("@GAIN_ACCT_NON_REAL", _gainAcctNonReal)
        cm.Parameters.AddWithValue("@EURO_RATE", _euroRate)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = mgr.Connection
                ' Skips the stored procedure call when nothing has changed. Save already refuses a
                ' clean object, so this only matters for other callers of the portal.
                If IsDirty Then ExecuteUpdate(cn)
            End Using
        End Using
    End Sub

    Private Sub ExecuteUpdate(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_CV_InsertUpdate"
            AddUpdateParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddUpdateParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@CODE", _code)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@FROM_ACCT", _fromAcct)
        cm.Parameters.AddWithValue("@TO_ACCT", _toAcct)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@NAME", _name)
        cm.Parameters.AddWithValue("@OPERATOR", _operator)
        cm.Parameters.AddWithValue("@RATE", _rate)
        cm.Parameters.AddWithValue("@DEC_PLACES", _decPlaces)
        cm.Parameters.AddWithValue("@NET_ACCT_REAL", _netAcctReal)
        cm.Parameters.AddWithValue("@LOSS_ACCT_REAL", _lossAcctReal)
        cm.Parameters.AddWithValue("@GAIN_ACCT_REAL", _gainAcctReal)
        cm.Parameters.AddWithValue("@RATE_2", _rate2.DBValue)
        cm.Parameters.AddWithValue("@RATE_3", _rate3.DBValue)
        cm.Parameters.AddWithValue("@RATE_4", _rate4.DBValue)
        cm.Parameters.AddWithValue("@RATE_5", _rate5.DBValue)
        cm.Parameters.AddWithValue("@RATE_6", _rate6.DBValue)
        cm.Parameters.AddWithValue("@CURRENCY", _currency)
        cm.Parameters.AddWithValue("@NET_ACCT_NON_REAL", _netAcctNonReal)
        cm.Parameters.AddWithValue("@LOSS_ACCT_NON_REAL", _lossAcctNonReal)
        cm.Parameters.AddWithValue("@GAIN_ACCT_NON_REAL", _gainAcctNonReal)
        cm.Parameters.AddWithValue("@EURO_RATE", _euroRate)
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Rebuilds a Criteria from the current key. _period.DBValue is passed where a period
        ' string is expected, converted under Option Strict Off, and Criteria turns it back into a
        ' SmartPeriod through Text.
        DataPortal_Delete(New Criteria(_code, _period.DBValue, _fromAcct, _toAcct))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = mgr.Connection
                ExecuteDelete(cn, criteria)
            End Using
        End Using
    End Sub

    Private Overloads Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        ' Identified by the same four key parameters as the select; only the procedure differs.
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_CV_Delete"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@CODE", criteria.Code)
            cm.Parameters.AddWithValue("@PERIOD", criteria.Period.DBValue)
            cm.Parameters.AddWithValue("@FROM_ACCT", criteria.FromAcct)
            cm.Parameters.AddWithValue("@TO_ACCT", criteria.ToAcct)
            cm.ExecuteNonQuery()

        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Builds the same code:period:fromAcct:toAcct string as GetIdValue and checks it with the id
    ''' overload.
    ''' </summary>
    Public Shared Function Exists(ByVal code As String, ByVal period As String, ByVal fromAcct As String, ByVal toAcct As String) As Boolean
        Return Exists(String.Format("{0}:{1}:{2}:{3}", code, period, fromAcct, toAcct))
    End Function
    ''' <summary>
    ''' Answered from CVInfoList, not by a query in this class, so the result follows that list's
    ''' contents.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim item As CVInfo = Nothing
        ' ContainsCode also returns the matching CVInfo through item, which is discarded here.
        Return CVInfoList.ContainsCode(ID, item)
    End Function

    ''' <summary>
    ''' Splits newId with the same pattern as NewBO but trims each part, then clones through
    ''' CloneCV. An id with fewer than four parts throws when matchIDs(3) is read.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Dim matchIDs As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim code As String = matchIDs(0).Value.Trim
        Dim cloningPeriod As String = matchIDs(1).Value.Trim
        Dim fromAcct As String = matchIDs(2).Value.Trim
        Dim toAcct As String = matchIDs(3).Value.Trim
        Return CloneCV(code, cloningPeriod, fromAcct, toAcct)
    End Function
    ''' <summary>
    ''' Lets generic code fetch by id string; it delegates to GetBO.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.getBO
        Return CV.GetBO(id)
    End Function

    ''' <summary>
    ''' Reports the standard reference command set from Helper.Action.
    ''' </summary>
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Returns the runtime type's full name, so a subclass would report its own type.
    ''' </summary>
    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString

    End Function

    ''' <summary>
    ''' A fixed short name, the same text Save passes to ResStr for its INVALID message.
    ''' </summary>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return "CV"
    End Function

    ''' <summary>
    ''' Returns the cached list that Save invalidates and Exists searches.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return CVInfoList.GetCVInfoList
    End Function
End Class
End Namespace
