' Holds one tool line of a work order (tool, hours, rate, quantity, cost, currency and free
' date/value fields) as a CSLA editable object keyed by an integer line number. Property setters
' record changes, and a PropertyChanged handler recomputes line cost, base amount and conversion
' rate from each other through the currency converter. Persistence reads and deletes with inline
' SQL against a table whose name gets a code suffix, and writes through one InsertUpdate stored
' procedure for both inserts and updates. Root objects go through DataPortal; child objects use
' the Insert/Update/DeleteSelf methods with a connection supplied by the parent.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.TextLogger
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.Context
Imports velvatix.BO.LA
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.CATMAPInfo


Namespace EAM
<Serializable> _
Partial Public Class WAT
    Inherits BusinessBase(Of WAT)
    Implements IComparable

    Implements ICurrencyConvertable

#Region " Attributes "

    ''' <summary>
    ''' Suffix appended to the table and stored procedure names in the fetch, insert and portal
    ''' delete paths; the shared lookups and child delete use the current context code instead.
    ''' </summary>
    Friend _DTB As String

    ''' <summary>
    ''' Primary key of the line; GetIdValue, CompareTo, the criteria and every SQL WHERE clause use
    ''' it.
    ''' </summary>
    Private _lineNo As Integer = 0
    Friend _woNum As String = String.Empty
    Private _taskNum As String = String.Empty
    Private _toolNo As String = String.Empty
    Private _toolName As String = String.Empty
    ''' <summary>
    ''' Smart wrappers keep both a text form for binding and a typed value (Float, Int) that the
    ''' cost handler calculates with, and DBValue for parameters.
    ''' </summary>
    Private _toolRate As New SmartFloat
    Private _equNo As String = String.Empty
    ''' <summary>
    ''' Read as .Int in the line cost product, so quantity acts as a whole-number multiplier.
    ''' </summary>
    Private _quantity As New SmartInt32
    Private _toolHrs As New SmartFloat
    Private _lineCost As New SmartFloat
    Private _accntCode As String = String.Empty
    Private _vendor As String = String.Empty
    ''' <summary>
    ''' Period and transaction date are loaded from integer columns and are handed to the currency
    ''' converter through SPeriod and SDate.
    ''' </summary>
    Private _period As New SmartPeriod
    Private _transDate As New SmartDate
    Private _location As String = String.Empty
    Private _lineCost2 As New SmartFloat
    Private _convCode As String = String.Empty
    Private _convRate As New SmartFloat
    Private _amount As New SmartFloat
    Private _watDate1 As New SmartDate
    Private _watDate2 As New SmartDate
    Private _watDate3 As New SmartDate
    Private _watExtDesc1 As String = String.Empty
    Private _watExtDesc2 As String = String.Empty
    Private _watValue1 As New SmartFloat
    Private _watValue2 As New SmartFloat

    ''' <summary>
    ''' Local Currency information
    ''' </summary>
    ''' <remarks></remarks>
    Private _converter As ICurrencyConverter

    ''' <summary>
    ''' To prevent multi-thread SQL insert issue
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _lockObj As New Object()

#End Region

#Region " Properties "

    ''' <summary>
    ''' Marks LineNo as the primary key and not an identity column for data binding tools; it can
    ''' only be set by the factories, the fetch, and CloneWAT.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property

    ''' <summary>
    ''' Every setter below follows one pattern: check write permission, turn Nothing into an empty
    ''' string, and only assign and raise PropertyHasChanged when the value differs, so an unchanged
    ''' value neither dirties the object nor starts the cost handler.
    ''' </summary>
    Public Property WoNum() As String
        Get
            Return _woNum
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WoNum", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _woNum.Equals(Value) Then
                _woNum = Value
                PropertyHasChanged("WoNum")
            End If
        End Set
    End Property

    Public Property TaskNum() As String
        Get
            Return _taskNum
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TaskNum", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _taskNum.Equals(Value) Then
                _taskNum = Value
                PropertyHasChanged("TaskNum")
            End If
        End Set
    End Property

    Public Property ToolNo() As String
        Get
            Return _toolNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ToolNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _toolNo.Equals(Value) Then
                _toolNo = Value
                PropertyHasChanged("ToolNo")
            End If
        End Set
    End Property

    Public Property ToolName() As String
        Get
            Return _toolName
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ToolName", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _toolName.Equals(Value) Then
                _toolName = Value
                PropertyHasChanged("ToolName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Getter returns the raw text, while ToolHrs, LineCost, LineCost2 and Amount return the float
    ''' formatted by ToFormatedStr, so round-tripped strings may differ in shape between these
    ''' properties.
    ''' </summary>
    Public Property ToolRate() As String
        Get
            Return _toolRate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ToolRate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _toolRate.Equals(Value) Then
                _toolRate.Text = Value
                PropertyHasChanged("ToolRate")
            End If
        End Set
    End Property

    Public Property EquNo() As String
        Get
            Return _equNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EquNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _equNo.Equals(Value) Then
                _equNo = Value
                PropertyHasChanged("EquNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, Nothing is not replaced by String.Empty here; the value goes
    ''' through Nz with 0 before it reaches the wrapper.
    ''' </summary>
    Public Property Quantity() As String
        Get
            Return _quantity.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Quantity", True)
            If Not _quantity.Equals(Value) Then
                _quantity.Text = Nz(Value, 0)
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Public Property ToolHrs() As String
        Get
            Return _toolHrs.Float.ToFormatedStr()
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ToolHrs", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _toolHrs.Equals(Value) Then
                _toolHrs.Text = Value
                PropertyHasChanged("ToolHrs")
            End If
        End Set
    End Property

    Public Property LineCost() As String
        Get
            Return _lineCost.Float.ToFormatedStr()
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LineCost", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _lineCost.Equals(Value) Then
                _lineCost.Text = Value
                PropertyHasChanged("LineCost")
            End If
        End Set
    End Property

    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode.Equals(Value) Then
                _accntCode = Value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Period", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _period.Equals(Value) Then
                _period.Text = Value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TransDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _transDate.Equals(Value) Then
                _transDate.Text = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Location", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _location.Equals(Value) Then
                _location = Value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    Public Property LineCost2() As String
        Get
            Return _lineCost2.Float.ToFormatedStr()
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LineCost2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _lineCost2.Equals(Value) Then
                _lineCost2.Text = Value
                PropertyHasChanged("LineCost2")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _convCode.Equals(Value) Then
                _convCode = Value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shown with five decimals via ToDec5Str, which is finer than the formatted money amounts.
    ''' </summary>
    Public Property ConvRate() As String
        Get
            Return _convRate.Float.ToDec5Str
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvRate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _convRate.Equals(Value) Then
                _convRate.Text = Value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    Public Property Amount() As String
        Get
            Return _amount.Float.ToFormatedStr()
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Amount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                _amount.Text = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Vendor", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vendor.Equals(Value) Then
                _vendor = Value
                PropertyHasChanged("Vendor")
            End If
        End Set
    End Property

    Public Property WatDate1() As String
        Get
            Return _watDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watDate1.Equals(Value) Then
                _watDate1.Text = Value
                PropertyHasChanged("WatDate1")
            End If
        End Set
    End Property

    Public Property WatDate2() As String
        Get
            Return _watDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watDate2.Equals(Value) Then
                _watDate2.Text = Value
                PropertyHasChanged("WatDate2")
            End If
        End Set
    End Property

    Public Property WatDate3() As String
        Get
            Return _watDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watDate3.Equals(Value) Then
                _watDate3.Text = Value
                PropertyHasChanged("WatDate3")
            End If
        End Set
    End Property

    Public Property WatExtDesc1() As String
        Get
            Return _watExtDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatExtDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watExtDesc1.Equals(Value) Then
                _watExtDesc1 = Value
                PropertyHasChanged("WatExtDesc1")
            End If
        End Set
    End Property

    Public Property WatExtDesc2() As String
        Get
            Return _watExtDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatExtDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watExtDesc2.Equals(Value) Then
                _watExtDesc2 = Value
                PropertyHasChanged("WatExtDesc2")
            End If
        End Set
    End Property

    Public Property WatValue1() As String
        Get
            Return _watValue1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatValue1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watValue1.Equals(Value) Then
                _watValue1.Text = Value
                PropertyHasChanged("WatValue1")
            End If
        End Set
    End Property

    Public Property WatValue2() As String
        Get
            Return _watValue2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WatValue2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _watValue2.Equals(Value) Then
                _watValue2.Text = Value
                PropertyHasChanged("WatValue2")
            End If
        End Set
    End Property
#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' CSLA uses this value for object identity and equality, so two instances with the same line
    ''' number are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    ''' <summary>
    ''' Works on the argument's string form, trimmed and turned into an integer, so it accepts an
    ''' int or a numeric string; with _lineNo 5 and argument " 7 ", v is 7 and the result is -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim str1 As String = IDObject.ToString
        Dim v As Integer = str1.Trim.ToInteger
        If _lineNo < v Then
            Return -1
        ElseIf _lineNo > v Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " Validation Rules "

    Public Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Builds the rules from the schema field list rather than from hard-coded properties; priority
    ''' 0 holds required checks, 1 regex checks and 2 code lookups, so lookups are ordered after
    ''' format checks.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each fld As ClassField In ClassSchema(Of WAT)._fieldList
            ' Required fields get the StringRequired rule, which works on the property's string
            ' value.
            If fld.Required Then ValidationRules.AddRule(AddressOf StringRequired, fld.FieldName, 0)

            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf RegExMatch, New RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
            ' A field found as a category code is checked against live lookup codes; otherwise
            ' only a field named LaborCode gets the labor list check, and any other field gets no
            ' lookup rule.
            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            ElseIf fld.FieldName = "LaborCode" Then
                ValidationRules.AddRule(AddressOf LBOInfoList.ContainsCode, fld.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Object Factory Methods "

    ''' <summary>
    ''' Plain constructor call with no DataPortal, no line number and no rule check, so the line
    ''' number stays 0.
    ''' </summary>
    Public Shared Function BlankWAT() As WAT
        Return New WAT
    End Function


    ''' <summary>
    ''' Refuses a line number that already has a row in the context table, reporting it as a
    ''' missing-access SecurityException rather than a validation error.
    ''' </summary>
    Public Shared Function NewWAT(ByVal pLineNo As Integer) As WAT
        If KeyDuplicated(pLineNo) Then Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("WAT")))
        Return DataPortal.Create(Of WAT)(New Criteria(pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As WAT
        Dim v As Integer = ID.Trim.ToInteger
        Return NewWAT(v)
    End Function

    ''' <summary>
    ''' If no row matches, the fetch leaves the object new with default field values instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function GetWAT(ByVal pLineNo As Integer) As WAT
        Return DataPortal.Fetch(Of WAT)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As WAT
        Dim v As Integer = ID.Trim.ToInteger
        Return GetWAT(v)
    End Function

    ''' <summary>
    ''' Deletes by line number through the portal without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteWAT(ByVal pLineNo As Integer)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Both checks throw instead of returning the unsaved object, so callers must catch
    ''' ValidationException for a clean or invalid object.
    ''' </summary>
    Public Overloads Overrides Function Save() As WAT
        If Not IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("WAT")))
        ' Commits any open edit level before the base Save, so pending BeginEdit changes are saved
        ' and not left in an edit snapshot.
        Me.ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies all values into a new instance under another line number and marks it new, so its
    ''' next save inserts a row; ApplyEdit closes any edit level taken over with the clone.
    ''' </summary>
    Public Function CloneWAT(ByVal ID As String) As WAT
        Dim aWAT = MyBase.Clone()
        ' CInt throws on non-numeric text, while the other string-to-key paths use ToInteger.
        Dim v As Integer = CInt(ID.Trim)
        aWAT._lineNo = v
        aWAT.MarkNew()
        aWAT.ApplyEdit()
        Return aWAT
    End Function

    ''' <summary>
    ''' Child instance with no line number and no rule check; its parent saves it through Insert,
    ''' Update and DeleteSelf.
    ''' </summary>
    Friend Shared Function NewChildWAT() As WAT
        Dim acct As New WAT
        acct.MarkAsChild()
        Return acct
    End Function

    ''' <summary>
    ''' Builds a child straight from the current reader row; the flag decides whether validation
    ''' runs for the loaded values.
    ''' </summary>
    Friend Shared Function GetChildWAT(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As WAT
        Return New WAT(dr, SuppressValidation)
    End Function

    ''' <summary>
    ''' Lets the owning collection force the next save to be treated as a new row.
    ''' </summary>
    Friend Sub SetAsNew()
        MarkNew()
    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries only the line number through the DataPortal; it must be serializable because the
    ''' portal may send it to a remote server.
    ''' </summary>
    <Serializable()> _
        Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub
    End Class

#Region " Data Access - Create "

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only sets the key and runs the rules without
    ''' touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Data Access - Fetch "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Dim cn As ConnectionManager = ConnectionManager.GetManager
        Using cn
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' The table name ends with _DTB. DeleteSelf and KeyDuplicated take the suffix from
                ' velvatixContext.CurrentBECode() instead, so both must name the same table for
                ' these paths to agree.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_WAT<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></SqlText>.Value.Trim
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' Only the first matching row is read; MarkOld is skipped when nothing
                    ' matches, so a later save inserts.
                    If dr.Read() Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region " Insert and update methods "

    ''' <summary>
    ''' Stored procedure handles both insert and update, so this path also serves DataPortal_Update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' Shared lock makes concurrent inserts from threads in this process run one at a time; it
        ' has no effect across processes.
        SyncLock _lockObj
            Dim cn As ConnectionManager = ConnectionManager.GetManager
            Using cn
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = <script>velvatix_EAM_WAT<%= _DTB %>_InsertUpdate</script>
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Update just reruns the InsertUpdate procedure, which is given the same full set of
    ''' parameters.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by the object's current line number using the _DTB suffix, unlike the child
    ''' DeleteSelf.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    ''' <summary>
    ''' The line number is an Integer, so the WHERE clause always receives a plain number.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Dim cn As ConnectionManager = ConnectionManager.GetManager
        Dim sql As String = <Script>DELETE velvatix_EAM_WAT<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></Script>.Value
        Using cn
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = sql.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Reader-based load that also marks the object as persisted, matching what DataPortal_Fetch
    ''' does on a hit.
    ''' </summary>
    Private Overloads Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Column names must match the table exactly; the reader throws on a missing column. Numeric,
    ''' date and period columns are written through the wrappers' Text, so the typed values come
    ''' from those wrappers' own parsing.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        With dr
            _lineNo = .GetInt32("LINE_NO")
            ' Only trailing spaces are removed on read, while AddInsertParameters trims both ends
            ' on write.
            _woNum = .GetString("WO_NUM").TrimEnd
            _taskNum = .GetString("TASK_NUM").TrimEnd
            _toolNo = .GetString("TOOL_NO").TrimEnd
            _toolName = .GetString("TOOL_NAME").TrimEnd
            _toolRate.Text = .GetDecimal("TOOL_RATE")
            _equNo = .GetString("EQU_NO").TrimEnd
            _quantity.Text = .GetInt32("QUANTITY")
            _toolHrs.Text = .GetDecimal("TOOL_HRS")
            _lineCost.Text = .GetDecimal("LINE_COST")
            _accntCode = .GetString("ACCNT_CODE").TrimEnd
            _vendor = .GetString("VENDOR").TrimEnd
            _period.Text = .GetInt32("PERIOD")
            _transDate.Text = .GetInt32("TRANS_DATE")
            _location = .GetString("LOCATION").TrimEnd
            _lineCost2.Text = .GetDecimal("LINE_COST2")
            _convCode = .GetString("CONV_CODE").TrimEnd
            _convRate.Text = .GetDecimal("CONV_RATE")
            _amount.Text = .GetDecimal("AMOUNT")
            _watDate1.Text = .GetInt32("WAT_DATE1")
            _watDate2.Text = .GetInt32("WAT_DATE2")
            _watDate3.Text = .GetInt32("WAT_DATE3")
            _watExtDesc1 = .GetString("WAT_EXT_DESC1").TrimEnd
            _watExtDesc2 = .GetString("WAT_EXT_DESC2").TrimEnd
            _watValue1.Text = .GetDecimal("WAT_VALUE1")
            _watValue2.Text = .GetDecimal("WAT_VALUE2")
        End With
    End Sub

#Region " Insert and update methods "

    ''' <summary>
    ''' Child save path on the parent's connection; it is a no-op for a clean object, and MarkOld
    ''' makes the next change go through Update.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection)
        If Not IsDirty Then Return

        ExecuteInsert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Same procedure and parameters as DataPortal_Insert, but without the shared lock and on the
    ''' caller's connection.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        With cn
            Using cm = .CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = <script>velvatix_EAM_WAT<%= _DTB %>_InsertUpdate</script>
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Sends every column on each call, so the procedure always receives the full row.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        With cm
            .Parameters.AddWithValue("@LINE_NO", _lineNo)
            ' Strings are trimmed on both ends before saving; smart numeric, date and period
            ' values are passed as DBValue.
            .Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
            .Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
            .Parameters.AddWithValue("@TOOL_NO", _toolNo.Trim)
            .Parameters.AddWithValue("@TOOL_NAME", _toolName.Trim)
            .Parameters.AddWithValue("@TOOL_RATE", _toolRate.DBValue)
            .Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
            .Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
            .Parameters.AddWithValue("@TOOL_HRS", _toolHrs.DBValue)
            .Parameters.AddWithValue("@LINE_COST", _lineCost.DBValue)
            .Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
            .Parameters.AddWithValue("@VENDOR", _vendor.Trim)
            .Parameters.AddWithValue("@PERIOD", _period.DBValue)
            .Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
            .Parameters.AddWithValue("@LOCATION", _location.Trim)
            .Parameters.AddWithValue("@LINE_COST2", _lineCost2.DBValue)
            .Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            .Parameters.AddWithValue("@CONV_RATE", _convRate.DBValue)
            .Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
            .Parameters.AddWithValue("@WAT_DATE1", _watDate1.DBValue)
            .Parameters.AddWithValue("@WAT_DATE2", _watDate2.DBValue)
            .Parameters.AddWithValue("@WAT_DATE3", _watDate3.DBValue)
            .Parameters.AddWithValue("@WAT_EXT_DESC1", _watExtDesc1.Trim)
            .Parameters.AddWithValue("@WAT_EXT_DESC2", _watExtDesc2.Trim)
            .Parameters.AddWithValue("@WAT_VALUE1", _watValue1.DBValue)
            .Parameters.AddWithValue("@WAT_VALUE2", _watValue2.DBValue)
        End With
    End Sub

    ''' <summary>
    ''' Because the procedure does insert or update, Update forwards to Insert, which already checks
    ''' dirtiness and marks the object old.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        If Not IsDirty Then Return

        Insert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Deletes only rows that were loaded or saved and have since changed; a clean or new object
    ''' returns without running any SQL.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        ' if we're not dirty then don't update the database
        If Not IsDirty Then Return

        ' if we're new then don't update the database
        If Me.IsNew Then Return

        ' tell the database to delete us
        Dim cmdText As String
        ' Table suffix comes from the current context here, not from _DTB, so both must agree for
        ' the delete to hit the fetched row.
        Dim DTB As String = velvatixContext.CurrentBECode()
        cmdText = <Script>DELETE velvatix_EAM_WAT<%= DTB %> WHERE LINE_NO=<%= _lineNo %></Script>.Value

        Using cm = cn.CreateSQLCommand
            cm.CommandText = cmdText.Trim
            cm.ExecuteNonQuery()
        End Using

        ' After the row is gone the object is marked new, so saving it again inserts a fresh row.
        MarkNew()

    End Sub

#End Region

    ''' <summary>
    ''' CType throws on text that is not a whole number, so Exists is stricter about input than
    ''' NewBO or GetBO.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return KeyDuplicated(CType(pLineNo, Integer))
    End Function

    ''' <summary>
    ''' Counts rows with this line number in the context-suffixed table; any count above zero means
    ''' taken, e.g. 1 gives True and 0 gives False.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        Dim sqlCmd As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_WAT<%= velvatixContext.CurrentBECode() %> WHERE LINE_NO = <%= pLineNo %></SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(sqlCmd, "") > 0
    End Function

#End Region

#Region "Currency"

    ''' <summary>
    ''' Gets a converter on first use and again whenever the trimmed ConvCode differs from the
    ''' cached converter's currency code, so changing currency gives a new converter on next access.
    ''' </summary>
    Public ReadOnly Property CurrencyConverter() As ICurrencyConverter
        Get
            ' Me is passed so the converter can read AccntCode, SDate and SPeriod through
            ' ICurrencyConvertable.
            If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then _converter = CNInfoList.GetConverter(_convCode, Me)
            Return _converter
        End Get
    End Property

    ''' <summary>
    ''' Gives the converter the transaction date and the period, both as loaded from their integer
    ''' columns.
    ''' </summary>
    Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _transDate
    End Function

    Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function

    ''' <summary>
    ''' Removing the handler before adding it keeps exactly one subscription however often
    ''' properties change, so WPL_PropertyChanged runs once per change.
    ''' </summary>
    Protected Overloads Overrides Sub PropertyHasChanged(ByVal propertyName As String)
        RemoveHandler PropertyChanged, AddressOf WPL_PropertyChanged
        AddHandler PropertyChanged, AddressOf WPL_PropertyChanged
        MyBase.PropertyHasChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Keeps tool, cost, amount and rate consistent after each change; writes go straight to fields
    ''' where no further events are wanted, and through properties where they should cascade.
    ''' </summary>
    Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Select Case e.PropertyName
                Case "ToolNo"
                    Dim tool As TOOLInfo = Nothing
                    ' Only a known tool code fills name and rate; setting ToolRate through the
                    ' property raises ToolRate again, which recomputes line cost and amount.
                    If TOOLInfoList.ContainsCode(ToolNo, tool) Then
                        ToolName = tool.ToolName
                        ToolRate = tool.ToolRate
                    End If
                Case "ToolHrs", "ToolRate", "Quantity"
                    ' Line cost is hours times rate times quantity; with 2.5 hours, rate 40 and
                    ' quantity 3 it becomes 300.
                    _lineCost.Float = _toolHrs.Float * _toolRate.Float * _quantity.Int
                    ' Base amount is recomputed from the new line cost and the current rate, both
                    ' written to fields so no further change events fire.
                    _amount.Float = CurrencyConverter.Convert2BaseAmount(_lineCost.Float, _convRate.Float)
                Case "ConvCode"
                    ' A new currency resets the rate to the absolute value of the converter's
                    ' default rate, and the amount is redone only when that rate actually differs.
                    If _convRate.Float <> Math.Abs(CurrencyConverter.DefaultRate) Then
                        _convRate.Float = Math.Abs(CurrencyConverter.DefaultRate)
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_lineCost.Float, _convRate.Float)
                    End If
                Case "LineCost", "ConvRate"
                    ' Uses the Amount property, so the change cascades into the Amount case below,
                    ' which recomputes the rate from the new amount and line cost.
                    Amount = CurrencyConverter.Convert2BaseAmount(_lineCost.Float, _convRate.Float)
                Case "Amount"
                    ' Entering an amount directly makes the rate follow it, leaving line cost
                    ' unchanged.
                    _convRate.Float = CurrencyConverter.SpotRate(_amount.Float, _lineCost.Float)
            End Select
        Catch ex As Exception
            ' Any exception is logged and not rethrown, so a failed lookup or conversion can leave
            ' cost, amount and rate partly updated.
            Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing happens for a null task; setting through properties starts the cost recalculation.
    ''' </summary>
    Public Sub CopyDataFromTask(ByVal task As TSK)
        If task IsNot Nothing Then
            Me.TaskNum = task.TaskNum
            ' Duration is converted to hours, so a 90-minute estimate gives ToolHrs 1.5.
            Me.ToolHrs = task.SEstDuration.TotalHours
        End If
    End Sub

    ''' <summary>
    ''' Copies a planned tool line; a null plan leaves the object unchanged.
    ''' </summary>
    Public Sub CopyDataFromWPT(ByVal plan As WPT)

        If plan IsNot Nothing Then
            Me.TaskNum = plan.TaskNum
            ' ToolNo is set first, so the tool lookup it starts is then overwritten by the plan's
            ' own name and rate on the next two lines.
            Me.ToolNo = plan.ToolNo
            Me.ToolName = plan.ToolName
            Me.ToolHrs = plan.ToolHrs
            Me.ToolRate = plan.Rate
            ' Quantity is fixed at 1, so the recomputed line cost equals hours times rate.
            Me.Quantity = 1
        End If
    End Sub
#End Region

End Class
End Namespace
