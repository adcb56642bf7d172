' Defines Csla business objects for lines stored in a velvatix_EAM_WPT table, whose name gets a
' context code suffix, along with two child lists owned by a WO parent. WPT keeps one line's
' fields and validates them with rules built from ClassSchema field metadata. It saves through one
' _InsertUpdate stored procedure for both insert and update, and deletes with a plain DELETE
' statement. As a root object, WPT goes through DataPortal. As a child, a list's Fetch loads it
' row by row, and the list's Update saves it on the parent's connection, deleting removed lines
' first. Setting ToolNo triggers a lookup that fills in ToolName and Rate.
Option Explicit On
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace EAM
#Region "WPM List"
''' <summary>
''' Holds WPM lines for a WO parent, following the same load and save pattern as WPTList below.
''' </summary>
<Serializable()> _
Public Class WPMList
    Inherits BusinessListBase(Of WPMList, WPM)

    ''' <summary>
    ''' Owning object; AddNewCore checks it for Nothing, and AddNewLine reads WoNum from it, so
    ''' AddNewLine needs it set.
    ''' </summary>
    Friend _parent As WO = Nothing

#Region " Business Methods "

    ''' <summary>
    ''' When data binding asks for a new row and a parent exists, creates a child with line number
    ''' "0", stamps it through AddNewLine, then runs its rules so the new row shows any broken rules
    ''' at once; without a parent, the base behaviour applies.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        If _parent IsNot Nothing Then
            Dim oLine As WPM = WPM.NewChildWPM("0")
            Me.AddNewLine(oLine)
            oLine.CheckRules()
            Return oLine
        Else
            Return MyBase.AddNewCore()
        End If
    End Function

    Friend Sub AddNewLine(ByVal _line As WPM)
        If _line Is Nothing Then Return
        _line._woNum = _parent.WoNum
        ' Commits any pending edit on the parent before the line joins the list.
        _parent.ApplyEdit()
        Me.Add(_line)
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function NewWPMs(ByVal parent As WO) As WPMList
        Return New WPMList(parent)
    End Function

    Friend Shared Function GetWPMs(ByVal dr As SafeDataReader, ByVal parent As WO) As WPMList
        Return New WPMList(dr, parent)
    End Function

#End Region

#Region " Constructor "

    Private Sub New(ByVal parent As WO)
        ' prevent direct creation
        _parent = parent
        ' As a child, the list is saved only through its owner calling Update, never on its own.
        MarkAsChild()
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal parent As WO)
        ' prevent direct creation
        _parent = parent
        ' mark as a child object
        MarkAsChild()
        Fetch(dr)
    End Sub

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As SafeDataReader)
        ' Suppresses a ListChanged event for each row added while loading; switched back on once
        ' the reader is exhausted.
        RaiseListChangedEvents = False
        ' Passed as the second argument of the child factory.
        Dim auditable As Boolean = True
        While dr.Read()
            Add(WPM.GetChildWPM(dr, auditable))
        End While
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Deletions run before inserts and updates; the list's items are then saved in order on the
    ''' caller's connection.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As WO)
        RaiseListChangedEvents = False

        For Each line As WPM In DeletedList
            ' Stamps the parent's suffix and number before deleting, so the statement targets the
            ' parent's table.
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            line.DeleteSelf(cn)
        Next

        ' Clearing prevents the same deletions from running again on a later save.
        DeletedList.Clear()

        For Each line As WPM In Me
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            If line.IsNew Then
                line.Insert(cn)
            Else
                line.Update(cn)
            End If
        Next
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
#End Region

#Region "WPT"


''' <summary>
''' WPT Business Object
''' </summary>
<Serializable()> _
Partial Public Class WPT
    Inherits BusinessBase(Of WPT)
    Implements IComparable

#Region " Business Methods "
    ''' <summary>
    ''' Suffix appended to the table and stored procedure names; DataPortal_Create sets it from the
    ''' current context code, and the owning list sets it on child lines just before saving.
    ''' </summary>
    Friend _DTB As String
    ''' <summary>
    ''' Numeric key of the line; LineNo exposes it as text, and GetIdValue and the SQL statements
    ''' use it.
    ''' </summary>
    Private _lineNo As Integer
    Friend _woNum As String
    Private _taskNum As String
    Private _toolNo As String
    Private _toolName As String
    Private _quantity As Integer
    ''' <summary>
    ''' ToolHrs exposes this as text, while LineCost reads its numeric Float value.
    ''' </summary>
    Private _toolHrs As SmartFloat
    Private _rate As SmartFloat
    Private _wptDate1 As SmartDate
    Private _wptDate2 As SmartDate
    Private _wptExtDesc1 As String
    Private _wptExtDesc2 As String
    Private _wptValue1 As SmartFloat
    Private _wptValue2 As SmartFloat
    ''' <summary>
    ''' Shared by every WPT instance, so root inserts run one at a time within the process; the
    ''' child path through ExecuteInsert does not take this lock.
    ''' </summary>
    Private Shared _lockObj As Object = New Object()

    ''' <summary>
    ''' Marks LineNo as the primary key and not an identity column for data-binding designers.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return CStr(_lineNo)
        End Get
    End Property

    Public Property WoNum() As String
        Get
            Return _woNum
        End Get
        Set(ByVal value As String)
            ' Csla throws here when write authorization is denied, before the value is touched.
            CanWriteProperty(True)
            ' Nothing becomes an empty string, so the Equals call below has a value to compare and
            ' the field is never set to Nothing through this setter.
            If value Is Nothing Then value = String.Empty
            ' Only a real change raises PropertyHasChanged, so assigning the same value leaves the
            ' object clean; the other setters follow the same pattern.
            If Not _woNum.Equals(value) Then
                _woNum = value
                PropertyHasChanged("WoNum")
            End If
        End Set
    End Property

    Public Property TaskNum() As String
        Get
            Return _taskNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _taskNum.Equals(value) Then
                _taskNum = value
                PropertyHasChanged("TaskNum")
            End If
        End Set
    End Property

    Public Property ToolNo() As String
        Get
            Return _toolNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _toolNo.Equals(value) Then
                _toolNo = value
                PropertyHasChanged("ToolNo")
            End If
        End Set
    End Property

    Public Property ToolName() As String
        Get
            Return _toolName
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _toolName.Equals(value) Then
                _toolName = value
                PropertyHasChanged("ToolName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Integer value, so the setter has no Nothing normalisation.
    ''' </summary>
    Public Property Quantity() As Integer
        Get
            Return _quantity
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty(True)
            If Not _quantity.Equals(value) Then
                _quantity = value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Public Property ToolHrs() As String
        Get
            Return _toolHrs.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _toolHrs.Equals(value) Then
                ' Assigning Text hands the parsing of the input string to SmartFloat.
                _toolHrs.Text = value
                PropertyHasChanged("ToolHrs")
            End If
        End Set
    End Property

    Public Property Rate() As String
        Get
            Return _rate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _rate.Equals(value) Then
                _rate.Text = value
                PropertyHasChanged("Rate")
            End If
        End Set
    End Property

    Public Property WptDate1() As String
        Get
            Return _wptDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptDate1.Equals(value) Then
                _wptDate1.Text = value
                PropertyHasChanged("WptDate1")
            End If
        End Set
    End Property

    Public Property WptDate2() As String
        Get
            Return _wptDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptDate2.Equals(value) Then
                _wptDate2.Text = value
                PropertyHasChanged("WptDate2")
            End If
        End Set
    End Property

    Public Property WptExtDesc1() As String
        Get
            Return _wptExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptExtDesc1.Equals(value) Then
                _wptExtDesc1 = value
                PropertyHasChanged("WptExtDesc1")
            End If
        End Set
    End Property

    Public Property WptExtDesc2() As String
        Get
            Return _wptExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptExtDesc2.Equals(value) Then
                _wptExtDesc2 = value
                PropertyHasChanged("WptExtDesc2")
            End If
        End Set
    End Property

    Public Property WptValue1() As String
        Get
            Return _wptValue1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptValue1.Equals(value) Then
                _wptValue1.Text = value
                PropertyHasChanged("WptValue1")
            End If
        End Set
    End Property

    Public Property WptValue2() As String
        Get
            Return _wptValue2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wptValue2.Equals(value) Then
                _wptValue2.Text = value
                PropertyHasChanged("WptValue2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read and never stored or saved, e.g. hours 2.5 × rate 40 × quantity 3
    ''' gives 300, returned as SignedText.
    ''' </summary>
    Public ReadOnly Property LineCost() As String
        Get
            Dim C As New SmartFloat(_toolHrs.Float * _rate.Float * _quantity)
            Return C.SignedText
        End Get
    End Property

    ''' <summary>
    ''' Returns the numeric line number as the object's identity value for Csla.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDString As String = IDObject.ToString
        Dim MyID As String = CStr((IDString.Trim).ToInteger)
        If _lineNo < MyID Then
            Return -1
        ElseIf _lineNo > MyID Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Lets the lists run every rule right after creating a line, before the user edits anything.
    ''' </summary>
    Public Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Builds rules from ClassSchema field metadata. Required fields get StringRequired at priority
    ''' 0, fields with a pattern get RegExMatch at priority 1, and fields found in CATMAPInfoList
    ''' get a live-lookup check at priority 2. Lower priority numbers run first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each R As ClassField In ClassSchema(Of WPT)._fieldList
            If R.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, R.FieldName, 0)
            If Not String.IsNullOrEmpty(R.RegexPattern) Then _
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(R.FieldName, R.RegexPattern), 1)
            Dim catMap As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(R.FieldName, catMap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, R.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Calls the constructor directly without DataPortal_Create, so neither _DTB nor _lineNo is set
    ''' by this path.
    ''' </summary>
    Public Shared Function BlankWPT() As WPT
        Return New WPT()
    End Function

    ''' <summary>
    ''' Refuses a line number that already has a row in the current context's table, raising a
    ''' SecurityException with the NOACCESS message. Otherwise it creates the object through
    ''' DataPortal_Create.
    ''' </summary>
    Public Shared Function NewWPT(ByVal pLineNo As String) As WPT
        If KeyDuplicated(pLineNo) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WPT")))
        End If
        Return DataPortal.Create(Of WPT)(New Criteria(pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As WPT
        Dim cID As String = ID.Trim
        ' do whatever necessary to validate the ID for new BO
        Return NewWPT(cID)
    End Function

    ''' <summary>
    ''' Goes through DataPortal_Fetch; trimming of the ID is done by GetBO, not here.
    ''' </summary>
    Public Shared Function GetWPT(ByVal pLineNo As String) As WPT
        Return DataPortal.Fetch(Of WPT)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As WPT
        Dim cID As String = ID.Trim
        ' do whatever necessary to validate the ID for GetByID
        Return GetWPT(cID)
    End Function

    Public Shared Sub DeleteWPT(ByVal pLineNo As String)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Rejects an unchanged object with NOTDIRTY and an invalid one with INVALID. ApplyEdit then
    ''' commits any open edit level, such as one left by data binding, before the base save runs.
    ''' </summary>
    Public Overrides Function Save() As WPT
        If Not IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WPT")))
        End If

        ApplyEdit()
        Return MyBase.Save()
    End Function

#End Region

#Region "Clone"

    ''' <summary>
    ''' Clones the object, sets the key from the trimmed ID and marks the copy new, so its next save
    ''' inserts a row instead of updating the source line.
    ''' </summary>
    Public Function CloneWPT(ByVal ID As String) As WPT
        Dim brandNew As WPT = Clone()
        Dim cID As String = ID.Trim
        ' if key is identity and has to be unique, then
        brandNew._lineNo = cID
        ' do whatever necessary to validate the ID for clone (except for duplicate key validation)
        brandNew.MarkNew()
        brandNew.ApplyEdit()
        Return brandNew

    End Function

#End Region

#Region " Child Factory Methods "

    ''' <summary>
    ''' Builds a child without DataPortal; _DTB stays unset until the owning list stamps it at save
    ''' time.
    ''' </summary>
    Friend Shared Function NewChildWPT(Optional pLineNo As String = "0") As WPT
        Dim child As New WPT()
        child._lineNo = pLineNo.ToInteger
        child.MarkAsChild()
        Return child
    End Function

    Friend Shared Function GetChildWPT(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As WPT
        Return New WPT(dr, SuppressValidation)
    End Function

    ''' <summary>
    ''' Lets code in the assembly force the next save to insert.
    ''' </summary>
    Friend Sub SetAsNew()
        MarkNew()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal makes create run on the calling side, so the context code read below comes from the
    ''' caller's context.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _DTB = Context.velvatixContext.CurrentBECode
        _lineNo = criteria._lineNo
        ' omit the next line if you want Validate to be called 
        ' for new objects
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' If no row matches, the object is left as created and not marked old, so a later save would
    ''' insert.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' The XML literal's Value yields the statement text; the line number comes from
                ' Criteria as an integer.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_WPT<%= _DTB %> WHERE LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = <script>velvatix_EAM_WPT<%= _DTB %>_InsertUpdate</script>
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates reuse the insert path, since one stored procedure serves both.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = <SqlText>DELETE velvatix_EAM_WPT<%= _DTB %> WHERE LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return KeyDuplicated(pLineNo)
    End Function

    ''' <summary>
    ''' Counts rows with this line number in the current context's table, not in _DTB's, e.g. "12"
    ''' gives WHERE LINE_NO = 12; any count above zero means the key exists.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As String) As Boolean
        Dim stmt As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_WPT<%= Context.velvatixContext.CurrentBECode %> WHERE LINE_NO = <%= pLineNo.ToInteger %></SqlText>.Value.Trim
        Return (SQLCommander.GetScalarInteger(stmt, "") > 0)
    End Function

    ''' <summary>
    ''' Marking the object old after loading makes later saves go to Update instead of Insert.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    ''' <summary>
    ''' String columns lose trailing spaces, so setter comparisons and the trimmed values sent on
    ''' save line up with what was read.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _woNum = dr.GetString("WO_NUM").TrimEnd
        _taskNum = dr.GetString("TASK_NUM").TrimEnd
        _toolNo = dr.GetString("TOOL_NO").TrimEnd
        _toolName = dr.GetString("TOOL_NAME").TrimEnd
        _quantity = dr.GetInt32("QUANTITY")
        _toolHrs.Text = dr.GetDecimal("TOOL_HRS")
        _rate.Text = dr.GetDecimal("RATE")
        _wptDate1.Text = dr.GetInt32("WPT_DATE1")
        _wptDate2.Text = dr.GetInt32("WPT_DATE2")
        _wptExtDesc1 = dr.GetString("WPT_EXT_DESC1").TrimEnd
        _wptExtDesc2 = dr.GetString("WPT_EXT_DESC2").TrimEnd
        _wptValue1.Text = dr.GetDecimal("WPT_VALUE1")
        _wptValue2.Text = dr.GetDecimal("WPT_VALUE2")
    End Sub

    Friend Sub Insert(ByVal cn As SqlConnection)
        ' Unchanged lines are skipped, so saving the list leaves them untouched.
        If Not IsDirty Then Return

        ExecuteInsert(cn)
        ' After a successful insert the line counts as existing, so the list's next save routes it
        ' to Update.
        MarkOld()

    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = <script>velvatix_EAM_WPT<%= _DTB %>_InsertUpdate</script>
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' String fields are trimmed, and SmartFloat and SmartDate values are sent through DBValue
    ''' instead of Text; Insert and Update send the same parameter set.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        With cm
            .Parameters.AddWithValue("@LINE_NO", _lineNo)
            .Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
            .Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
            .Parameters.AddWithValue("@TOOL_NO", _toolNo.Trim)
            .Parameters.AddWithValue("@TOOL_NAME", _toolName.Trim)
            .Parameters.AddWithValue("@QUANTITY", _quantity)
            .Parameters.AddWithValue("@TOOL_HRS", _toolHrs.DBValue)
            .Parameters.AddWithValue("@RATE", _rate.DBValue)
            .Parameters.AddWithValue("@WPT_DATE1", _wptDate1.DBValue)
            .Parameters.AddWithValue("@WPT_DATE2", _wptDate2.DBValue)
            .Parameters.AddWithValue("@WPT_EXT_DESC1", _wptExtDesc1.Trim)
            .Parameters.AddWithValue("@WPT_EXT_DESC2", _wptExtDesc2.Trim)
            .Parameters.AddWithValue("@WPT_VALUE1", _wptValue1.DBValue)
            .Parameters.AddWithValue("@WPT_VALUE2", _wptValue2.DBValue)
        End With
    End Sub

    ''' <summary>
    ''' Routes through Insert, which checks IsDirty again and calls the same stored procedure.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        If Not IsDirty Then Return

        Insert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Returns without running SQL for a line that is not dirty, or that is new and so has no
    ''' stored row. After deleting, it marks the line new so it would be inserted if saved again.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        If Not IsDirty Then Return
        If IsNew Then Return

        Dim stmt As String =
            <Script>DELETE velvatix_EAM_WPT<%= _DTB %> WHERE LINE_NO=<%= _lineNo %></Script>.Value

        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = stmt.Trim
            cm.ExecuteNonQuery()
        End Using
        MarkNew()
    End Sub

#End Region

#Region "Notes"

    ''  calculate if nec.
    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
        ' This handler drives the tool lookup in WPL_PropertyChanged. It is attached once, before
        ' the base change notification runs.
        RemoveHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        AddHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        ' The base call raises PropertyChanged, which reaches WPL_PropertyChanged.
        MyBase.PropertyHasChanged(propertyName)
    End Sub


    ''' <summary>
    ''' When ToolNo changes and the code is found in TOOLInfoList, ToolName and Rate are filled
    ''' through their setters. Those setters raise their own notifications, which land here but
    ''' match no case. An unknown code leaves both fields unchanged. Errors are logged and not
    ''' rethrown, so a failed lookup does not undo the ToolNo change.
    ''' </summary>
    Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Select Case e.PropertyName
                Case "ToolNo"
                    Dim U As TOOLInfo = Nothing
                    If TOOLInfoList.ContainsCode(Me.ToolNo, U) Then
                        ToolName = U.ToolName
                        Rate = U.ToolRate
                    End If
            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Nothing is ignored. Otherwise the task number is copied, and ToolHrs gets the duration's
    ''' TotalHours as text, e.g. 1.5 for ninety minutes.
    ''' </summary>
    Public Sub CopyDataFromTask(ByVal task As TSK)
        If task IsNot Nothing Then
            TaskNum = task.TaskNum
            ToolHrs = CStr(task.SEstDuration.TotalHours)
        End If

    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so it can pass through the data portal; it carries only the integer line
    ''' number.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As String)
            _lineNo = pLineNo.ToInteger
        End Sub
    End Class

#End Region

End Class
#End Region

#Region "WPT List"
''' <summary>
''' Holds WPT lines for a WO parent. Lines are loaded from the reader passed in, created through
''' AddNewCore, and saved by Update on the parent's connection.
''' </summary>
<Serializable()> _
Public Class WPTList
    Inherits BusinessListBase(Of WPTList, WPT)

    Friend _parent As WO = Nothing

#Region " Business Methods "

    Protected Overrides Function AddNewCore() As Object
        If _parent IsNot Nothing Then
            Dim oLine As WPT = WPT.NewChildWPT("0")
            Me.AddNewLine(oLine)
            oLine.CheckRules()
            Return oLine
        Else
            Return MyBase.AddNewCore()
        End If
    End Function

    Friend Sub AddNewLine(ByVal _line As WPT)
        If _line Is Nothing Then Return
        ' Writes the field directly instead of using the WoNum setter, so no change notification
        ' is raised and the line's dirty state is not changed by this step.
        _line._woNum = _parent.WoNum
        _parent.ApplyEdit()
        Me.Add(_line)
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function NewWPTs(ByVal parent As WO) As WPTList
        Return New WPTList(parent)
    End Function

    Friend Shared Function GetWPTs(ByVal dr As SafeDataReader, ByVal parent As WO) As WPTList
        Return New WPTList(dr, parent)
    End Function

#End Region

#Region " Constructor "

    Private Sub New(ByVal parent As WO)
        ' prevent direct creation
        _parent = parent
        MarkAsChild()
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal parent As WO)
        ' prevent direct creation
        _parent = parent
        ' mark as a child object
        MarkAsChild()
        Fetch(dr)
    End Sub

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As SafeDataReader)
        RaiseListChangedEvents = False
        ' Passed as SuppressValidation to GetChildWPT for every loaded row.
        Dim auditable As Boolean = True
        While dr.Read()
            Add(WPT.GetChildWPT(dr, auditable))
        End While
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Deleted lines go first; because DELETE matches on LINE_NO alone, running it after the
    ''' inserts could remove a new row that reuses a removed line's number.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As WO)
        RaiseListChangedEvents = False

        For Each line As WPT In DeletedList
            ' The parent's suffix and number are stamped at save time, so a line's earlier values
            ' for these are overwritten.
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            line.DeleteSelf(cn)
        Next

        DeletedList.Clear()

        For Each line As WPT In Me
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            ' IsNew picks Insert or Update; both end in the same stored procedure, and both skip
            ' lines that are not dirty.
            If line.IsNew Then
                line.Insert(cn)
            Else
                line.Update(cn)
            End If
        Next
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
#End Region
End Namespace
