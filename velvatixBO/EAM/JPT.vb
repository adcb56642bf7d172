' Represents one tool line of a job-plan task, stored in velvatix_EAM_JOBTOOL and keyed by DTB,
' job-plan number, task and tool number, as an editable CSLA business object. The factory methods
' accept either the three keys or an ID string of the form "number:task:tool", split by the same
' regular expression used in CompareTo. Reads and deletes run SQL with parameters. Inserts and
' updates both call one stored procedure. Every save, and every server-side data portal call,
' clears the cached JPTInfoList, so lookups through Exists and myQueryList see the change.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.Action
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace EAM
#Region " JPT "

<Serializable()> _
Partial Public Class JPT
    Inherits BusinessBase(Of JPT)
    Implements IGenPartObject, IComparable

#Region " Business Properties and Methods "

    Private _DTB As String
    Private _jpNum As String
    Private _jpTask As String
    Private _toolNum As String
    ''' <summary>
    ''' Numeric fields are held in Helper smart types, exposed as text, and sent to the database
    ''' through DBValue.
    ''' </summary>
    Private _toolQty As Helper.SmartInt32
    Private _toolHrs As Helper.SmartFloat
    Private _jtDesc1 As String
    Private _jtDesc2 As String
    Private _jtDesc3 As String
    Private _jtValue1 As Helper.SmartFloat
    Private _jtValue2 As Helper.SmartFloat
    Private _jtValue3 As Helper.SmartFloat


    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property


    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property


    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ToolNum() As String
        Get
            Return _toolNum
        End Get
    End Property


    Public Property ToolQty() As String
        Get
            Return _toolQty.Text
        End Get
        Set(ByVal value As String)
            ' Each setter follows the same pattern. CanWriteProperty with True throws when writing
            ' is not allowed. Nothing becomes an empty string. PropertyHasChanged, which marks the
            ' object dirty and checks its rules, runs only when the value actually differs.
            CanWriteProperty("ToolQty", True)
            If value Is Nothing Then value = String.Empty
            If _toolQty.Equals(value) = False Then
                _toolQty.Text = value
                PropertyHasChanged("ToolQty")
            End If
        End Set
    End Property


    Public Property ToolHrs() As String
        Get
            Return _toolHrs.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ToolHrs", True)
            If value Is Nothing Then value = String.Empty
            If _toolHrs.Equals(value) = False Then
                _toolHrs.Text = value
                PropertyHasChanged("ToolHrs")
            End If
        End Set
    End Property


    Public Property JtDesc1() As String
        Get
            Return _jtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If _jtDesc1.Equals(value) = False Then
                _jtDesc1 = value
                PropertyHasChanged("JtDesc1")
            End If
        End Set
    End Property


    Public Property JtDesc2() As String
        Get
            Return _jtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If _jtDesc2.Equals(value) = False Then
                _jtDesc2 = value
                PropertyHasChanged("JtDesc2")
            End If
        End Set
    End Property


    Public Property JtDesc3() As String
        Get
            Return _jtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If _jtDesc3.Equals(value) = False Then
                _jtDesc3 = value
                PropertyHasChanged("JtDesc3")
            End If
        End Set
    End Property


    Public Property JtValue1() As String
        Get
            Return _jtValue1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtValue1", True)
            If value Is Nothing Then value = String.Empty
            If _jtValue1.Equals(value) = False Then
                _jtValue1.Text = value
                PropertyHasChanged("JtValue1")
            End If
        End Set
    End Property


    Public Property JtValue2() As String
        Get
            Return _jtValue2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtValue2", True)
            If value Is Nothing Then value = String.Empty
            If _jtValue2.Equals(value) = False Then
                _jtValue2.Text = value
                PropertyHasChanged("JtValue2")
            End If
        End Set
    End Property


    Public Property JtValue3() As String
        Get
            Return _jtValue3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JtValue3", True)
            If value Is Nothing Then value = String.Empty
            If _jtValue3.Equals(value) = False Then
                _jtValue3.Text = value
                PropertyHasChanged("JtValue3")
            End If
        End Set
    End Property


    Protected Overrides Function GetIdValue() As Object
        ' Builds the ID that the ID-based methods parse; for example keys "JP1 ", "10", "T5" give
        ' "JP1:10:T5".
        Return String.Format("{0}:{1}:{2}", _jpNum.Trim, _jpTask.Trim, _toolNum.Trim)
    End Function
    ''' <summary>
    ''' The regular expression matches the text before the first colon and the text after each
    ''' colon, so "JP1:10:T5" yields "JP1", "10", "T5" and "A::T" yields "A", "", "T". An ID with
    ''' fewer than two colons has no third match, so indexing throws. Keys are compared in the order
    ''' number, task, tool, each trimmed.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        Dim IDs As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim idJpNum As String = IDs(0).Value.Trim
        Dim idJpTask As String = IDs(1).Value.Trim
        Dim idToolNum As String = IDs(2).Value.Trim

        If _jpNum.Trim < idJpNum Then Return -1
        If _jpNum.Trim > idJpNum Then Return 1
        If (_jpTask.Trim < idJpTask) Then Return -1
        If (_jpTask.Trim > idJpTask) Then Return 1
        If (_toolNum.Trim < idToolNum) Then Return -1
        If (_toolNum.Trim > idToolNum) Then Return 1

        Return 0
    End Function
#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()

    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Rules come from the schema's field list: a required string check at priority 0, a
        ' pattern match at priority 1, and, for fields that CATMAPInfoList.ContainsCode reports,
        ' LKUInfoList.ContainsLiveCode at priority 2.
        For Each R In ClassSchema(Of JPT)._fieldList
            If R.Required Then Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, R.FieldName, 0)
            If Not String.IsNullOrEmpty(R.RegexPattern) Then Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(R.FieldName, R.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(R.FieldName, Nothing) Then _
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, R.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function BlankJPT() As JPT
        Return New JPT()
    End Function
    Public Shared Function NewJPT(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String) As JPT
        ' A key that already exists in the database is reported as a SecurityException built from
        ' the "NOACCESS" resource text, before any object is created.
        If KeyDuplicated(pJpNum, pJpTask, pToolNum) Then Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("JPT")))
        Return DataPortal.Create(Of JPT)(New Criteria(pJpNum, pJpTask, pToolNum))
    End Function
    ''' <summary>
    ''' Splits the ID into its three keys as in CompareTo, so the same "number:task:tool" format and
    ''' the same failure on too few colons apply.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As JPT
        Dim IDs As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _jpNum As String = IDs(0).Value.Trim
        Dim _jpTask As String = IDs(1).Value.Trim
        Dim _toolNum As String = IDs(2).Value.Trim

        Return NewJPT(_jpNum, _jpTask, _toolNum)
    End Function

    Public Shared Function GetJPT(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String) As JPT
        Return DataPortal.Fetch(Of JPT)(New Criteria(pJpNum, pJpTask, pToolNum))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As JPT
        Dim IDs As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _jpNum As String = IDs(0).Value.Trim
        Dim _jpTask As String = IDs(1).Value.Trim
        Dim _toolNum As String = IDs(2).Value.Trim

        Return GetJPT(_jpNum, _jpTask, _toolNum)
    End Function


    Public Shared Sub DeleteJPT(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String)
        DataPortal.Delete(New Criteria(pJpNum, pJpTask, pToolNum))
    End Sub

    ''' <summary>
    ''' Rejects an object that is unchanged or invalid, commits any pending edit level, and clears
    ''' the list cache before the base save decides between insert and update.
    ''' </summary>
    Public Overrides Function Save() As JPT
        If Not Me.IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("JPT")))
        Me.ApplyEdit()
        JPTInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneJPT(ByVal ID As String) As JPT
        Dim IDs As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _jpNum As String = IDs(0).Value.Trim
        Dim _jpTask As String = IDs(1).Value.Trim
        Dim _toolNum As String = IDs(2).Value.Trim

        Return CloneJPT(_jpNum, _jpTask, _toolNum)
    End Function

    ''' <summary>
    ''' The copy gets the new keys and is marked new, which in CSLA also marks it dirty, so Save
    ''' accepts it and sends it to DataPortal_Insert.
    ''' </summary>
    Public Function CloneJPT(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String) As JPT
        Dim SCOID As JPT = MyBase.Clone

        SCOID._jpNum = pJpNum
        SCOID._jpTask = pJpTask
        SCOID._toolNum = pToolNum

        SCOID.MarkNew()
        SCOID.ApplyEdit()

        Return SCOID
    End Function


#End Region

#Region " DataPortal Hooks "

    ''' <summary>
    ''' Runs on the client, so a new object only takes its keys and checks its rules, with no
    ''' database call.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _jpNum = criteria._jpNum
        _jpTask = criteria._jpTask
        _toolNum = criteria._toolNum
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager()
            Using cm = cn.Connection.CreateSQLCommand()
                cm.CommandText =
                <SqlText>
                  <![CDATA[SELECT * FROM velvatix_EAM_JOBTOOL WHERE DTB=@DTB]]>
                  <![CDATA[ AND JP_NUM =@JP_NUM]]>
                  <![CDATA[ AND JP_TASK =@JP_TASK]]>
                  <![CDATA[ AND TOOL_NUM = @TOOL_NUM]]>
                </SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@TOOL_NUM", If(criteria._toolNum, String.Empty))
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                    ' Only a found row is loaded and marked old. When no row matches, the object
                    ' stays new with its fields unset.
                    If dr.Read() Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)

        ' TrimEnd removes trailing padding from the stored text, so later key comparisons and IDs
        ' match the values users enter.
        _jpNum = dr.GetString("JP_NUM").TrimEnd
        _jpTask = dr.GetString("JP_TASK").TrimEnd
        _toolNum = dr.GetString("TOOL_NUM").TrimEnd
        _toolQty.Text = dr.GetInt32("TOOL_QTY")
        _toolHrs.Text = dr.GetDecimal("TOOL_HRS")
        _jtDesc1 = dr.GetString("JT_DESC1").TrimEnd
        _jtDesc2 = dr.GetString("JT_DESC2").TrimEnd
        _jtDesc3 = dr.GetString("JT_DESC3").TrimEnd
        _jtValue1.Text = dr.GetDecimal("JT_VALUE1")
        _jtValue2.Text = dr.GetDecimal("JT_VALUE2")
        _jtValue3.Text = dr.GetDecimal("JT_VALUE3")

    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' The shared lock stops two saves in this process from running the stored procedure at the
        ' same time.
        SyncLock (_lockObj)
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_EAM_JPT_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Private Shared _lockObj As New Object
    ''' <summary>
    ''' Key and description values are trimmed before they are sent, matching the trimmed keys used
    ''' by GetIdValue and CompareTo.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@JP_NUM", _jpNum.Trim)
        cm.Parameters.AddWithValue("@JP_TASK", _jpTask.Trim)
        cm.Parameters.AddWithValue("@TOOL_NUM", _toolNum.Trim)
        cm.Parameters.AddWithValue("@TOOL_QTY", _toolQty.DBValue)
        cm.Parameters.AddWithValue("@TOOL_HRS", _toolHrs.DBValue)
        cm.Parameters.AddWithValue("@JT_DESC1", _jtDesc1.Trim)
        cm.Parameters.AddWithValue("@JT_DESC2", _jtDesc2.Trim)
        cm.Parameters.AddWithValue("@JT_DESC3", _jtDesc3.Trim)
        cm.Parameters.AddWithValue("@JT_VALUE1", _jtValue1.DBValue)
        cm.Parameters.AddWithValue("@JT_VALUE2", _jtValue2.DBValue)
        cm.Parameters.AddWithValue("@JT_VALUE3", _jtValue3.DBValue)

    End Sub

    ''' <summary>
    ''' Both insert and update call the same insert-or-update stored procedure, so an object marked
    ''' new or old is written the same way.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub


    ''' <summary>
    ''' Deletes by this object's own current keys.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_jpNum, _jpTask, _toolNum))
    End Sub


    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm = cn.Connection.CreateSQLCommand()
                cm.CommandText =
                <SqlText>
                  <![CDATA[DELETE velvatix_EAM_JOBTOOL WHERE DTB=@DTB]]>
                  <![CDATA[ AND JP_NUM =@JP_NUM]]>
                  <![CDATA[ AND JP_TASK =@JP_TASK]]>
                  <![CDATA[ AND TOOL_NUM = @TOOL_NUM]]>
                </SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@TOOL_NUM", If(criteria._toolNum, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

#Region " DataPortal_OnDataPortalInvokeComplete "
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Runs after every data portal operation but clears the cache only on the server side, so
        ' the lists cached by the server process reflect each write.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            JPTInfoList.InvalidateCache()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Answered from the cached JPTInfoList, not from the database, so it can differ from
    ''' KeyDuplicated until the cache reloads.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Return JPTInfoList.ContainsID(ID)
    End Function

    Public Shared Function KeyDuplicated(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String) As Boolean

        ' Single quotes are doubled in each literal. The count is scoped to the current
        ' business-entity code, and any count above zero means the key is taken.
        Dim Sql As String =
       <SqlText>
         <![CDATA[SELECT COUNT(*) FROM velvatix_EAM_JOBTOOL WHERE DTB=']]><%= If(velvatixContext.CurrentBECode, "").Replace("'", "''") %><![CDATA[']]>
         <![CDATA[ AND JP_NUM =']]><%= If(pJpNum, "").Replace("'", "''") %><![CDATA[']]>
         <![CDATA[ AND JP_TASK =']]><%= If(pJpTask, "").Replace("'", "''") %><![CDATA[']]>
         <![CDATA[ AND TOOL_NUM = ']]><%= If(pToolNum, "").Replace("'", "''") %><![CDATA[']]>
       </SqlText>.Value.Trim

        Return SQLCommander.GetScalarInteger(Sql, "") > 0

    End Function

    ''' <summary>
    ''' These members let callers treat JPT as a generic part object; each one hands off to the
    ''' matching JPT or JPTInfoList method.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return Me.CloneJPT(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(JPT).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Returns the type's full name passed through the Leaf extension.
        Return GetType(JPT).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return JPTInfoList.GetJPTInfoList
    End Function

#Region " Criteria "

    ''' <summary>
    ''' Serializable so the three keys can travel through the data portal to DataPortal_Create,
    ''' Fetch and Delete.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _jpNum As String = String.Empty
        Public _jpTask As String = String.Empty
        Public _toolNum As String = String.Empty
        Public Sub New(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pToolNum As String)
            _jpNum = pJpNum
            _jpTask = pJpTask
            _toolNum = pToolNum
        End Sub
    End Class

#End Region

End Class

#End Region

End Namespace
