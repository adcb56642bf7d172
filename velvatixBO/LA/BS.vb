' Handles budget records keyed by an account code plus two analysis code/value pairs, storing each
' amount as signed, zero-padded text in thousandths. BS is the editable object: its shared factory
' methods go through the CSLA data portal to stored procedures for select, insert/update and
' delete, and its save, delete and reset paths all clear the shared BSInfoList cache. BSInfo is a
' read-only row built from the same columns with the same scaling. BSInfoList keeps one cached
' list of those rows for the current CurrentBECode and refetches it when the cache is cleared or
' that code changes. Reset and override rights are checked through UsrMan permissions built from
' the type name.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Namespace LA
<Serializable()> _
Public Class BS : Inherits Csla.BusinessBase(Of BS)

#Region "Manual code part"
    Private Const STR_ACB As String = "ACB"
#End Region

#Region " Business Methods "
    ''' <summary>
    ''' The five key properties are read-only and set only by DataPortal_Create or FetchObject;
    ''' together they form the identity returned by GetIdValue.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BudAccnt() As String
        Get
            Return _budAccnt
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal1() As String
        Get
            Return _anal1
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal1Value() As String
        Get
            Return _anal1Value
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal2() As String
        Get
            Return _anal2
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal2Value() As String
        Get
            Return _anal2Value
        End Get
    End Property

    ''' <summary>
    ''' The stored text holds thousandths, e.g. "+000000000000012500" parses to 12500 and reads back
    ''' as 12.5.
    ''' </summary>
    Public Property Actual() As Decimal
        Get
            Return CDbl(Nz(_actual, "0")) / 1000
        End Get
        Set(ByVal value As Decimal)
            ' The value is compared after scaling, so assigning the current amount again raises no
            ' PropertyHasChanged and leaves the object clean.
            If Not CDbl(Nz(_actual, 0)) / 1000 = CDbl(value) Then
                ' The two format sections give an explicit sign and 18 digits: 12.5 becomes
                ' "+000000000000012500" and -3.25 becomes "-000000000000003250"; since no decimal
                ' places are formatted, anything finer than thousandths is rounded away when
                ' stored.
                _actual = String.Format("{0:+000000000000000000;-000000000000000000}", CDbl(value) * 1000)
                PropertyHasChanged("Actual")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same thousandths text scheme as Actual.
    ''' </summary>
    Public Property Budget() As Decimal
        Get
            Return CDbl(Nz(_budget, 0)) / 1000
        End Get
        Set(ByVal value As Decimal)
            If Not CDbl(Nz(_budget, 0)) / 1000 = CDbl(value) Then
                _budget = String.Format("{0:+000000000000000000;-000000000000000000}", CDbl(value) * 1000)
                PropertyHasChanged("Budget")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same thousandths text scheme as Actual.
    ''' </summary>
    Public Property Commitment() As Decimal
        Get
            Return CDbl(Nz(_commitment, 0)) / 1000
        End Get
        Set(ByVal value As Decimal)
            If Not CDbl(Nz(_commitment, 0)) / 1000 = CDbl(value) Then
                _commitment = String.Format("{0:+000000000000000000;-000000000000000000}", CDbl(value) * 1000)
                PropertyHasChanged("Commitment")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "S" on a new object.
    ''' </summary>
    Public Property BudgetType() As String
        Get
            Return _budgetType
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string, which keeps the field non-null for the Equals
            ' test on later sets.
            If Value Is Nothing Then Value = String.Empty
            If _budgetType.Equals(Value) = False Then
                _budgetType = Value
                PropertyHasChanged("BudgetType")
            End If
        End Set
    End Property

#End Region

#Region " Overloads definitions "
    ''' <summary>
    ''' The five key fields are joined by colons, e.g. "4000:A1:X:A2:Y"; GetBO splits this same
    ''' shape back apart.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}:{4}", _budAccnt, _anal1, _anal1Value, _anal2, _anal2Value)
    End Function

#End Region

#Region " Shared Methods "
    ''' <summary>
    ''' Fetches the record and returns |Budget| minus |Actual| rounded by RoundBA, so signs are
    ''' ignored: budget 1000 and actual -250 give 750. When no row matches, the fetched object keeps
    ''' its zero defaults and the result is 0.
    ''' </summary>
    Public Shared Function AccountBudgetRemain(ByVal AccountCode As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2value As String) As Decimal
        Dim bud As BS = GetBS(AccountCode, anal1, anal1Value, anal2, anal2value)
        Return (Math.Abs(bud.Budget) - Math.Abs(bud.Actual)).RoundBA
    End Function

    ''' <summary>
    ''' The permission key is the full type name followed by ".OVERRIDEBC".
    ''' </summary>
    Public Shared Function CanOverrideBudgetChecking() As Boolean
        Return UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(BS).ToString(), "OverrideBC".ToUpper))
    End Function

    '''<summary>
    '''Can user initiate reset budget command?
    '''</summary>
    '''<returns></returns>
    Public Shared Function CanResetBudget() As Boolean
        ' The permission key is the full type name followed by ".RESET"; ResetBudget checks this
        ' before running the reset.
        Return UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(BS).ToString(), "Reset".ToUpper))
    End Function

#End Region
#Region " Business and Validation Rules "

    ''' <summary>
    ''' No rules are registered here, so the CheckRules calls in create and fetch run only what the
    ''' base class adds.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Data Access & Factory Methods "
    Dim _DTB As String = String.Empty
    Dim _budAccnt As String = String.Empty
    Dim _anal1 As String = String.Empty
    Dim _anal1Value As String = String.Empty
    Dim _anal2 As String = String.Empty
    Dim _anal2Value As String = String.Empty
    ''' <summary>
    ''' Amounts default to a signed zero in the stored format, so a new or unmatched record reads 0.
    ''' </summary>
    Dim _actual As String = "+000000000000000000"
    Dim _budget As String = "+000000000000000000"
    Dim _commitment As String = "+000000000000000000"
    Dim _budgetType As String = "S"
    Dim _dec As Integer = 0
    '''<summary>
    '''Initialize constructor
    '''</summary>
    Private Sub New()
        ' The constructor is private, so instances come only from the factory methods and the data
        ' portal.
        _DTB = Context.velvatixContext.CurrentBECode
        _dec = Context.velvatixContext.DecimalPlaces
    End Sub

    ''' <summary>
    ''' Returns an instance without going through the data portal: its key fields stay empty and no
    ''' rules are checked.
    ''' </summary>
    Public Shared Function BlankBS() As Object
        Return New BS
    End Function

    ''' <summary>
    ''' DataPortal_Create is marked RunLocal and only copies the key and checks rules; nothing is
    ''' read from the database, and the object is new, so a later Save inserts it.
    ''' </summary>
    Public Shared Function NewBS(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String) As BS
        Return Csla.DataPortal.Create(Of BS)(New Criteria(budAccnt, anal1, anal1Value, anal2, anal2Value))
    End Function

    ''' <summary>
    ''' If no row matches, FetchObject sets nothing, so the returned object has empty key fields and
    ''' zero amounts rather than the requested key.
    ''' </summary>
    Public Shared Function GetBS(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String) As BS
        Return Csla.DataPortal.Fetch(Of BS)(New Criteria(budAccnt, anal1, anal1Value, anal2, anal2Value))
    End Function

    ''' <summary>
    ''' Reverses GetIdValue: "4000:A1:X:A2:Y" yields "4000", "A1", "X", "A2" and "Y". An empty
    ''' segment such as in "4000::X::Y" still matches as an empty string, but a value containing a
    ''' colon would split into extra segments and shift the later fields.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As BS
        Dim v1 As String
        Dim v2 As String
        Dim v3 As String
        Dim v4 As String
        Dim v5 As String
        ' The pattern matches either the run before the first colon or the run after any colon.
        ' Each of the five lines reruns it from the start and steps NextMatch one more time to
        ' reach segments one to five.
        v1 = Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        v2 = Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        v3 = Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
        v4 = Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString
        v5 = Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.NextMatch.ToString
        Return GetBS(v1, v2, v3, v4, v5)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object first, then clears the list cache so the next
    ''' GetBSInfoList call refetches.
    ''' </summary>
    Public Shared Sub DeleteBS(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String)
        Csla.DataPortal.Delete(New Criteria(budAccnt, anal1, anal1Value, anal2, anal2Value))
        BSInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' ApplyEdit commits pending edits before the base save. The cache is cleared before the save
    ''' runs, so a failing save clears it too. Callers must use the returned object, because the
    ''' CSLA data portal returns the saved copy.
    ''' </summary>
    Public Overrides Function Save() As BS
        ApplyEdit()
        BSInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the calling side, since it needs no database.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _budAccnt = criteria.BudAccnt
        _anal1 = criteria.Anal1
        _anal1Value = criteria.Anal1Value
        _anal2 = criteria.Anal2
        _anal2Value = criteria.Anal2Value
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Each fetch opens and closes its own connection.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_BS_Select"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@BUD_ACCNT", criteria.BudAccnt)
            cm.Parameters.AddWithValue("@ANAL_1", criteria.Anal1)
            cm.Parameters.AddWithValue("@ANAL_1_VALUE", criteria.Anal1Value)
            cm.Parameters.AddWithValue("@ANAL_2", criteria.Anal2)
            cm.Parameters.AddWithValue("@ANAL_2_VALUE", criteria.Anal2Value)
            ' CheckRules runs after FetchObject, so the rules see the loaded values;
            ' SafeDataReader turns database nulls into empty strings.
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                FetchObject(dr)
                ValidationRules.CheckRules()
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        ' Only the first row is read.
        If dr.Read Then
            'initialize the class with parameters from database
            With dr
                _budAccnt = .GetString("BUD_ACCNT").Trim
                _anal1 = .GetString("ANAL_1").Trim
                _anal1Value = .GetString("ANAL_1_VALUE").Trim
                _anal2 = .GetString("ANAL_2").Trim
                _anal2Value = .GetString("ANAL_2_VALUE").Trim
                ' Amounts are kept as the trimmed database text and parsed only in the property
                ' getters.
                _actual = .GetString("ACTUAL").Trim
                _budget = .GetString("BUDGET").Trim
                _commitment = .GetString("COMMITMENT").Trim
                _budgetType = .GetString("BUDGET_TYPE").Trim
            End With
        End If
    End Sub


    ''' <summary>
    ''' Insert and update send identical parameters to the same procedure, so both paths produce the
    ''' same call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteInsert(cn)
        End Using
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@SUN_TB", STR_ACB)
        ' @LOOKUP is always empty, and @UPDATED is today's date from SmartDate.DBValue.
        cm.Parameters.AddWithValue("@LOOKUP", String.Empty)
        cm.Parameters.AddWithValue("@UPDATED", New SmartDate(Today).DBValue)
        Dim x As String = String.Empty
        ClassSchema(Of BS).SetSubData("_budAccnt", _budAccnt, x)
        ClassSchema(Of BS).SetSubData("_anal1", _anal1, x)
        ClassSchema(Of BS).SetSubData("_anal1Value", _anal1Value, x)
        ClassSchema(Of BS).SetSubData("_anal2", _anal2, x)
        ClassSchema(Of BS).SetSubData("_anal2Value", _anal2Value, x)
        cm.Parameters.AddWithValue("@KEY_FIELDS", x)
        Dim d As String = String.Empty
        ClassSchema(Of BS).SetSubData("_actual", _actual, d)
        ClassSchema(Of BS).SetSubData("_budget", _budget, d)
        ClassSchema(Of BS).SetSubData("_commitment", _commitment, d)
        ClassSchema(Of BS).SetSubData("_budgetType", _budgetType, d)
        cm.Parameters.AddWithValue("@SUN_DATA", d)

    End Sub

    ''' <summary>
    ''' The data portal routes existing objects here; the database is written only when IsDirty,
    ''' though the connection is opened either way.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            If Me.IsDirty Then
                ExecuteUpdate(cn)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Friend, so other types in the assembly can run the write on a connection they already hold;
    ''' it does not check IsDirty itself.
    ''' </summary>
    Friend Sub ExecuteUpdate(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reached when an object marked deleted is saved; it reuses the criteria delete with the
    ''' object's own key fields.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_budAccnt, _anal1, _anal1Value, _anal2, _anal2Value))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same key parameters as the select, under the object's own _DTB.
    ''' </summary>
    Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_BS_Delete"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@BUD_ACCNT", criteria.BudAccnt)
            cm.Parameters.AddWithValue("@ANAL_1", criteria.Anal1)
            cm.Parameters.AddWithValue("@ANAL_1_VALUE", criteria.Anal1Value)
            cm.Parameters.AddWithValue("@ANAL_2", criteria.Anal2)
            cm.Parameters.AddWithValue("@ANAL_2_VALUE", criteria.Anal2Value)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Carries the five key values through the data portal and is serializable so it can cross a
    ''' remote portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public BudAccnt As String
        Public Anal1 As String
        Public Anal1Value As String
        Public Anal2 As String
        Public Anal2Value As String
        Public Sub New(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String)
            Me.BudAccnt = budAccnt
            Me.Anal1 = anal1
            Me.Anal1Value = anal1Value
            Me.Anal2 = anal2
            Me.Anal2Value = anal2Value
        End Sub
    End Class

#Region " Command Objects "
    ''' <summary>
    ''' Checks whether a key exists without loading a BS.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand : Inherits Csla.CommandBase
        '/// Fields
        Public BudAccnt As String
        Public Anal1 As String
        Public Anal1Value As String
        Public Anal2 As String
        Public Anal2Value As String

        ' this is a result
        Private mExists As Boolean
        ''' <summary>
        ''' Set from CurrentBECode when the command is constructed, before the data portal executes
        ''' it.
        ''' </summary>
        Private _DTB As String = String.Empty
        '/// Properties
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        '/// Methods
        Public Sub New(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String)
            Me.BudAccnt = budAccnt
            Me.Anal1 = anal1
            Me.Anal1Value = anal1Value
            Me.Anal2 = anal2
            Me.Anal2Value = anal2Value
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = cn.CreateSQLCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_BS_Exists"
                    cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                    cm.Parameters.AddWithValue("@BUD_ACCNT", Me.BudAccnt)
                    cm.Parameters.AddWithValue("@ANAL_1", Me.Anal1)
                    cm.Parameters.AddWithValue("@ANAL_1_VALUE", Me.Anal1Value)
                    cm.Parameters.AddWithValue("@ANAL_2", Me.Anal2)
                    cm.Parameters.AddWithValue("@ANAL_2_VALUE", Me.Anal2Value)
                    ' A scalar result of Nothing converts to 0 through CInt and so reads as not
                    ' existing; any count above 0 means the key exists.
                    Dim c As Integer = CInt(cm.ExecuteScalar)
                    mExists = (c) > 0
                End Using
            End Using
        End Sub
    End Class
#End Region

#Region "Indirect IO"
    ''' <summary>
    ''' Runs ExistsCommand through the data portal and returns only its flag.
    ''' </summary>
    Public Shared Function Exists(ByVal budAccnt As String, ByVal anal1 As String, ByVal anal1Value As String, ByVal anal2 As String, ByVal anal2Value As String) As Boolean
        Dim c As ExistsCommand = Csla.DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(budAccnt, anal1, anal1Value, anal2, anal2Value))
        Return c.Exists
    End Function
#End Region
#End Region

#Region " Commands "
    ''' <summary>
    ''' Takes a commit of changes and reset the budget as if it empty
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Private Class ResetCommand : Inherits Csla.CommandBase
        ''' <summary>
        ''' Holds the row count from velvatix_BSs_Delete; it is public so ResetBudget can read it
        ''' from the command returned by Execute.
        ''' </summary>
        Public _affected As Integer
        Private _DTB As String = String.Empty
        Private _LDG As String = String.Empty
        Public Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' The connection comes from ConnectionManager.GetManager instead of a new SqlConnection,
        ''' and this method does not open it.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using etm = ConnectionManager.GetManager
                Using cn As SqlConnection = etm.Connection
                    Using cm = cn.CreateSQLCommand
                        cm.CommandType = CommandType.StoredProcedure
                        ' Only @SUN_DB is passed, so the delete covers every record for the
                        ' current CurrentBECode.
                        cm.CommandText = "velvatix_BSs_Delete"
                        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                        ' ExecuteNonQuery returns the affected row count, or -1 when the procedure
                        ' suppresses row counts.
                        _affected = cm.ExecuteNonQuery()
                    End Using
                End Using
            End Using
        End Sub
    End Class

#End Region

#Region "Misc commands"
    ''' <summary>
    ''' Throws with a localized message when the RESET permission is missing, and touches no data in
    ''' that case. Otherwise it clears the cache after the delete and returns the affected count.
    ''' </summary>
    Public Shared Function ResetBudget() As Integer
        If Not CanResetBudget() Then
            Throw New Exception(SatResourceProxy.ResStr("ResetBudgetNotAllowed"))
        End If
        Dim z As ResetCommand = Csla.DataPortal.Execute(Of ResetCommand)((New ResetCommand))
        BSInfoList.InvalidateCache()
        Return z._affected
    End Function

#End Region
End Class
#Region "Info Object"
''' <summary>
''' A read-only row filled by BSInfoList with the same column mapping and thousandths scaling as BS.
''' Description and Code both return the account code, and LookUp returns the budget type for IInfo.
''' </summary>
<Serializable()> _
Public Class BSInfo
    Inherits Csla.ReadOnlyBase(Of BSInfo) : Implements IInfo
#Region " Business Methods "
    Dim _DTB As String = String.Empty
    Dim _budAccnt As String = String.Empty
    Dim _anal1 As String = String.Empty
    Dim _anal1Value As String = String.Empty
    Dim _anal2 As String = String.Empty
    Dim _anal2Value As String = String.Empty
    ''' <summary>
    ''' Unlike BS, amounts start as empty strings; they are always overwritten from a row in
    ''' FetchObject.
    ''' </summary>
    Dim _actual As String = String.Empty
    Dim _budget As String = String.Empty
    Dim _commitment As String = String.Empty
    Dim _budgetType As String = String.Empty

    ''' <summary>
    ''' The BudAccnt Property is the item key
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BudAccnt() As String
        Get
            Return _budAccnt
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _budAccnt
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _budAccnt
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal1() As String
        Get
            Return _anal1
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal1Value() As String
        Get
            Return _anal1Value
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal2() As String
        Get
            Return _anal2
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Anal2Value() As String
        Get
            Return _anal2Value
        End Get
    End Property

    ''' <summary>
    ''' Parses the stored thousandths the same way as BS.Actual, e.g. "+000000000000012500" gives
    ''' 12.5.
    ''' </summary>
    Public ReadOnly Property Actual() As Decimal
        Get
            Return CDbl(Nz(_actual, 0)) / 1000
        End Get
    End Property

    Public ReadOnly Property Budget() As Decimal
        Get
            Return CDbl(Nz(_budget, 0)) / 1000
        End Get
    End Property

    Public ReadOnly Property Commitment() As Decimal
        Get
            Return CDbl(Nz(_commitment, 0)) / 1000
        End Get
    End Property

    ''' <summary>
    ''' Exposes the budget type through IInfo.LookUp.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _budgetType
        End Get
    End Property

#End Region
#Region " Overloads definitions "
    ''' <summary>
    ''' Uses the same id format as BS, so a list item's id can be passed to BS.GetBO.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}:{4}", _budAccnt, _anal1, _anal1Value, _anal2, _anal2Value)
    End Function


    ''' <summary>
    ''' Clears the shared list for every caller, not only the list holding this item.
    ''' </summary>
    Public Sub InvalidateCache()
        BSInfoList.InvalidateCache()
    End Sub
#End Region

#Region " Data Access & Factory Methods "
    ''' <summary>
    ''' Called by BSInfoList once per row; the reader must already be positioned on a row, because
    ''' this path never calls Read.
    ''' </summary>
    Friend Shared Function GetBSInfo(ByVal dr As Csla.Data.SafeDataReader) As BSInfo
        Return New BSInfo(dr)
    End Function

    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
        Fetch(dr)
    End Sub

    Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
        FetchObject(dr)
    End Sub
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        With dr
            _budAccnt = .GetString("BUD_ACCNT").Trim
            _anal1 = .GetString("ANAL_1").Trim
            _anal1Value = .GetString("ANAL_1_VALUE").Trim
            _anal2 = .GetString("ANAL_2").Trim
            _anal2Value = .GetString("ANAL_2_VALUE").Trim
            _actual = .GetString("ACTUAL").Trim
            _budget = .GetString("BUDGET").Trim
            _commitment = .GetString("COMMITMENT").Trim
            _budgetType = .GetString("BUDGET_TYPE").Trim
        End With
    End Sub


#End Region
End Class
#End Region

#Region " ReadOnly List and Factory "
<Serializable()> _
Public Class BSInfoList
    Inherits Csla.ReadOnlyListBase(Of BSInfoList, BSInfo)
    ''' <summary>
    ''' One list for the whole process, shared by all callers.
    ''' </summary>
    Private Shared _list As BSInfoList
    ''' <summary>
    ''' Shared: the constructor overwrites it whenever an instance is created, and GetBSInfoList
    ''' compares against it to detect a changed CurrentBECode.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
#Region " Factory Methods "
    Public Shared Function GetBSInfoList() As BSInfoList
        ' Locking on the type makes the cache check and refetch happen one caller at a time;
        ' InvalidateCache does not take this lock.
        SyncLock GetType(BSInfoList)
            ' The list is refetched when it has been cleared or the code differs. With code A
            ' cached, switching to B refetches, and switching back to A refetches again, because
            ' only one list is kept.
            If _list Is Nothing OrElse Not _DTB = Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of BSInfoList)(New FilterCriteria)
            End If
            Return _list
        End SyncLock
    End Function
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
#End Region

#Region "Data Access Methods"
#Region "Data Portals"
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events are turned off and the list is made writable so Add works during loading;
        ' both are restored afterwards.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Using etm = ConnectionManager.GetManager
            Using cn As SqlConnection = etm.Connection
                ExecuteFetch(cn, criteria)
            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub
    Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)

        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_BSs_Select"
            ' Only @SUN_DB is sent, so the list holds every record for the current code.
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                Do While dr.Read
                    ' Each row becomes a BSInfo through GetBSInfo, which reads from the current
                    ' reader position.
                    Me.Add(BSInfo.GetBSInfo(dr))
                Loop
            End Using
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' Has no fields; its type lets DataPortal.Fetch pick the matching DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Public Sub New()

        End Sub
    End Class
#End Region
End Class
#End Region
End Namespace
